' Stand-in for Microsoft Excel: charts. (placeholder, completed by the charts part)
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Chart
    End Class

    Partial Public Class Axis
    End Class

    Partial Public Class Application
        Private _activeChart As Chart
        Public ReadOnly Property ActiveChart As Chart
            Get
                Return _activeChart
            End Get
        End Property
    End Class
End Namespace
