' Stand-in for Microsoft Excel: the worksheet. (placeholder, completed by the core part)
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
    End Class
End Namespace
