' Stand-in for Microsoft Excel: cell formatting (font, fill, borders, alignment). Nothing is drawn;
' each holder keeps what is set and gives it back. The holders live on the sheet, keyed by the
' range's areas, so that Range objects made anew for the same address share them.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Everything set on one range's formatting, kept by its sheet.</summary>
    Friend Class RangeFormat
        Public ReadOnly Font As New Font()
        Public ReadOnly Interior As New Interior()
        Public ReadOnly Borders As New Borders()
        ' Excel's defaults: xlGeneral, xlBottom, xlHorizontal, xlContext.
        Public HorizontalAlignment As Object = 1
        Public VerticalAlignment As Object = -4107
        Public WrapText As Object = False
        Public Orientation As Object = -4128
        Public AddIndent As Object = False
        Public IndentLevel As Object = 0
        Public ShrinkToFit As Object = False
        Public ReadingOrder As Object = -5002
    End Class

    Partial Public Class Worksheet
        Private ReadOnly rangeFormats As New Dictionary(Of String, RangeFormat)

        ''' <summary>The formatting holder of the range with these areas, made on first use.</summary>
        Friend Function FormatOf(areas As List(Of Area)) As RangeFormat
            Dim key As String = String.Join(";", areas.Select(Function(a) a.Row1 & "," & a.Col1 & "," & a.Row2 & "," & a.Col2))
            Dim f As RangeFormat = Nothing
            If Not rangeFormats.TryGetValue(key, f) Then
                f = New RangeFormat()
                rangeFormats(key) = f
            End If
            Return f
        End Function
    End Class

    Partial Public Class Range
        Private ReadOnly Property FormatHolder As RangeFormat
            Get
                Return Sheet.FormatOf(Areas)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return FormatHolder.Font
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return FormatHolder.Interior
            End Get
        End Property

        ''' <summary>The range's borders; <c>Borders(XlBordersIndex)</c> gives one edge.</summary>
        Public ReadOnly Property Borders As Borders
            Get
                Return FormatHolder.Borders
            End Get
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return FormatHolder.HorizontalAlignment
            End Get
            Set(value As Object)
                FormatHolder.HorizontalAlignment = value
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return FormatHolder.VerticalAlignment
            End Get
            Set(value As Object)
                FormatHolder.VerticalAlignment = value
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return FormatHolder.WrapText
            End Get
            Set(value As Object)
                FormatHolder.WrapText = value
            End Set
        End Property

        Public Property Orientation As Object
            Get
                Return FormatHolder.Orientation
            End Get
            Set(value As Object)
                FormatHolder.Orientation = value
            End Set
        End Property

        Public Property AddIndent As Object
            Get
                Return FormatHolder.AddIndent
            End Get
            Set(value As Object)
                FormatHolder.AddIndent = value
            End Set
        End Property

        Public Property IndentLevel As Object
            Get
                Return FormatHolder.IndentLevel
            End Get
            Set(value As Object)
                FormatHolder.IndentLevel = value
            End Set
        End Property

        Public Property ShrinkToFit As Object
            Get
                Return FormatHolder.ShrinkToFit
            End Get
            Set(value As Object)
                FormatHolder.ShrinkToFit = value
            End Set
        End Property

        Public Property ReadingOrder As Object
            Get
                Return FormatHolder.ReadingOrder
            End Get
            Set(value As Object)
                FormatHolder.ReadingOrder = value
            End Set
        End Property
    End Class

    ''' <summary>A range's font (defaults as Excel's Normal style: not bold, 11 points, no underline, Text 1).</summary>
    Public Class Font
        Public Property Bold As Object = False
        Public Property Size As Object = 11
        Public Property Underline As Object = -4142
        Public Property ThemeColor As Object = 2
    End Class

    ''' <summary>A range's fill (default: no fill, white).</summary>
    Public Class Interior
        Public Property Pattern As Object = -4142
        Public Property PatternColorIndex As Object = -4105
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object = 0
        Public Property PatternTintAndShade As Object = 0
        Public Property Color As Object = 16777215
    End Class

    ''' <summary>A range's borders, one per XlBordersIndex value (xlDiagonalDown 5 to xlInsideHorizontal 12).</summary>
    Public Class Borders
        Private ReadOnly edges As New Dictionary(Of Integer, Border)

        Default Public ReadOnly Property Item(Index As Object) As Border
            Get
                Dim i As Integer = CInt(Index)
                If i < 5 OrElse i > 12 Then
                    Throw New System.Runtime.InteropServices.COMException("Unable to get the Item property of the Borders class")
                End If
                Dim b As Border = Nothing
                If Not edges.TryGetValue(i, b) Then
                    b = New Border()
                    edges(i) = b
                End If
                Return b
            End Get
        End Property
    End Class

    ''' <summary>One border line (default: none, thin, automatic colour).</summary>
    Public Class Border
        Public Property LineStyle As Object = -4142
        Public Property Weight As Object = 2
        Public Property ColorIndex As Object = -4105
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object = 0
    End Class

End Namespace
