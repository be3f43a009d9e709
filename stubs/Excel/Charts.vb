' Stand-in for Microsoft Excel: embedded charts (shapes, chart objects, charts, axes, series and
' their formats). Nothing is drawn; every holder keeps what is set. Selecting a chart's shape makes
' it the Application's ActiveChart, and SetSourceData makes the series from the source range.
Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Application
        Friend ActiveChartValue As Chart

        ''' <summary>The chart last selected through its Shape or ChartObject.</summary>
        Public ReadOnly Property ActiveChart As Chart
            Get
                Return ActiveChartValue
            End Get
        End Property
    End Class

    Partial Public Class Worksheet
        Private _shapes As Shapes

        ''' <summary>The sheet's shapes (here: embedded charts), in creation order.</summary>
        Public ReadOnly Property Shapes As Shapes
            Get
                If _shapes Is Nothing Then _shapes = New Shapes(Me)
                Return _shapes
            End Get
        End Property

        ''' <summary>The embedded chart at that 1-based position in creation order, or of that name.</summary>
        Public Function ChartObjects(Index As Object) As ChartObject
            Return Shapes.Item(Index).ChartObject
        End Function
    End Class

    Public Class Shapes
        Private ReadOnly sheet As Worksheet
        Private ReadOnly list As New List(Of Shape)
        Private made As Integer

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        ''' <summary>Adds an embedded chart of that XlChartType at that place and size (points); named "Chart n".</summary>
        Public Function AddChart(XlChartType As Object, Left As Object, Top As Object, Width As Object, Height As Object) As Shape
            made += 1
            Dim co As New ChartObject(sheet, "Chart " & made, XlChartType)
            co.Left = CDbl(Left)
            co.Top = CDbl(Top)
            co.Width = CDbl(Width)
            co.Height = CDbl(Height)
            list.Add(co.Shape)
            Return co.Shape
        End Function

        ''' <summary>The shape at that 1-based position, or of that name (compared as Excel does, ignoring case).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                If TypeOf Index Is String Then
                    For Each s In list
                        If String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return s
                    Next
                    Throw New ArgumentException("The item with the specified name wasn't found.")
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > list.Count Then Throw New ArgumentException("The index into the specified collection is out of bounds.")
                Return list(i - 1)
            End Get
        End Property
    End Class

    ''' <summary>The shape that holds an embedded chart; its name is its ChartObject's.</summary>
    Public Class Shape
        Friend ReadOnly ChartObject As ChartObject

        Friend Sub New(chartObject As ChartObject)
            Me.ChartObject = chartObject
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return ChartObject.Name
            End Get
        End Property

        ''' <summary>The shape's background.</summary>
        Public ReadOnly Property Fill As New FillFormat()
        ''' <summary>The shape's outline.</summary>
        Public ReadOnly Property Line As New LineFormat()

        ''' <summary>Selects the shape: its chart becomes the ActiveChart.</summary>
        Public Sub [Select]()
            ChartObject.Select()
        End Sub
    End Class

    ''' <summary>An embedded chart on a sheet (a chart's Parent).</summary>
    Public Class ChartObject
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Shape As Shape
        Friend ReadOnly Chart As Chart
        Friend Left As Double, Top As Double, Width As Double, Height As Double

        Friend Sub New(sheet As Worksheet, name As String, chartType As Object)
            Me.Sheet = sheet
            Me.Name = name
            Shape = New Shape(Me)
            Chart = New Chart(Me, chartType)
        End Sub

        Public Property Name As String

        ''' <summary>Selects the chart: it becomes the ActiveChart.</summary>
        Public Sub [Select]()
            Application.Instance.ActiveChartValue = Chart
        End Sub
    End Class

    Public Class Chart
        Private ReadOnly _parent As ChartObject
        Private ReadOnly seriesList As New List(Of Series)
        Private ReadOnly axesByKey As New Dictionary(Of String, Axis)
        Private ReadOnly _seriesCollection As Global.Microsoft.Office.Interop.Excel.SeriesCollection
        Friend ChartType As Object
        Friend HasLegend As Boolean = True
        Friend LegendPosition As Integer = -4152 ' xlLegendPositionRight
        Friend HasTitle As Boolean

        Friend Sub New(parent As ChartObject, chartType As Object)
            _parent = parent
            Me.ChartType = chartType
            _seriesCollection = New Global.Microsoft.Office.Interop.Excel.SeriesCollection(Me, seriesList)
        End Sub

        ''' <summary>The ChartObject that holds the chart.</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return _parent
            End Get
        End Property

        Friend ReadOnly Property IsScatter As Boolean
            Get
                Dim t As Integer = CInt(ChartType)
                Return t = -4169 OrElse (t >= 72 AndAlso t <= 75)
            End Get
        End Property

        ''' <summary>
        ''' Plots the source range: PlotBy xlColumns (2) makes one series per column, xlRows (1) one
        ''' per row. A first
        ''' row whose cells hold text names the series; a first column holding no numbers gives the
        ''' categories; on an XY scatter chart the first column gives the X values.
        ''' </summary>
        Public Sub SetSourceData(Source As Range, PlotBy As Object)
            Dim a As Area = Source.Areas(0)
            Dim ws As Worksheet = Source.Sheet
            Dim byColumns As Boolean = CInt(PlotBy) = 2
            ' Lines are the columns (or rows) that become series; each line's cells are its points.
            Dim lines As Integer = If(byColumns, a.Col2 - a.Col1 + 1, a.Row2 - a.Row1 + 1)
            Dim length As Integer = If(byColumns, a.Row2 - a.Row1 + 1, a.Col2 - a.Col1 + 1)
            Dim cellOf = Function(line As Integer, pos As Integer) If(byColumns, New Area(a.Row1 + pos, a.Col1 + line, a.Row1 + pos, a.Col1 + line),
                                                                            New Area(a.Row1 + line, a.Col1 + pos, a.Row1 + line, a.Col1 + pos))
            Dim valueAt = Function(line As Integer, pos As Integer) As Object
                              Dim c As Area = cellOf(line, pos)
                              Return ws.CellValue(c.Row1, c.Col1)
                          End Function
            Dim isNumber = Function(v As Object) TypeOf v Is Double

            ' Names: the first cell of every line is text (or the corner is empty) and more cells follow.
            Dim named As Boolean = length > 1 AndAlso (valueAt(0, 0) Is Nothing OrElse
                Enumerable.Range(0, lines).All(Function(l) valueAt(l, 0) Is Nothing OrElse TypeOf valueAt(l, 0) Is String))
            Dim start As Integer = If(named, 1, 0)
            ' Categories (X values on a scatter chart): the first line, when others follow.
            Dim labelled As Boolean = lines > 1 AndAlso (IsScatter OrElse (named AndAlso valueAt(0, 0) Is Nothing) OrElse
                Enumerable.Range(start, length - start).All(Function(p) Not isNumber(valueAt(0, p))))
            Dim span = Function(line As Integer, from As Integer) As Range
                           Dim c1 As Area = cellOf(line, from), c2 As Area = cellOf(line, length - 1)
                           Return New Range(ws, New List(Of Area) From {New Area(c1.Row1, c1.Col1, c2.Row2, c2.Col2)})
                       End Function

            seriesList.Clear()
            For l As Integer = If(labelled, 1, 0) To lines - 1
                Dim s As New Series(Me)
                s.Values = span(l, start)
                If labelled Then s.XValues = span(0, start)
                If named Then
                    Dim c As Area = cellOf(l, 0)
                    s.Name = CStr(If(ws.CellValue(c.Row1, c.Col1), ""))
                Else
                    s.Name = "Series" & (seriesList.Count + 1)
                End If
                seriesList.Add(s)
            Next
            HasTitle = seriesList.Count = 1 ' Excel titles a one-series chart with the series' name
        End Sub

        Public ReadOnly Property Legend As New Legend(Me)

        Public ReadOnly Property ChartTitle As New ChartTitle(Me)

        ''' <summary>
        ''' Shows or hides a chart element (MsoChartElementType): 0-2 the title (none, centred
        ''' overlay, above the chart), 100-106 the legend (none, right, top, left, bottom, overlays).
        ''' </summary>
        Public Sub SetElement(Element As Object)
            Dim e As Integer = CInt(Element)
            Select Case e
                Case 0 : HasTitle = False
                Case 1, 2 : HasTitle = True
                Case 100 : HasLegend = False
                Case 101, 105 : HasLegend = True : LegendPosition = -4152
                Case 102 : HasLegend = True : LegendPosition = -4160
                Case 103, 106 : HasLegend = True : LegendPosition = -4131
                Case 104 : HasLegend = True : LegendPosition = -4107
                Case Else : Throw New NotSupportedException("Chart element " & e & " is not supported by this stand-in.")
            End Select
        End Sub

        ''' <summary>The axis of that XlAxisType (xlCategory 1, xlValue 2) in that XlAxisGroup (xlPrimary 1).</summary>
        Public Function Axes(Type As Object, Optional AxisGroup As Object = 1) As Axis
            Dim key As String = CInt(Type) & "/" & CInt(If(AxisGroup, 1))
            Dim ax As Axis = Nothing
            If Not axesByKey.TryGetValue(key, ax) Then
                ax = New Axis()
                axesByKey(key) = ax
            End If
            Return ax
        End Function

        ''' <summary>With no index the chart's SeriesCollection; with a 1-based index that Series.</summary>
        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return _seriesCollection
            Return _seriesCollection.Item(Index)
        End Function

        ''' <summary>The series at that 1-based position (hidden ones included; none are hidden here).</summary>
        Public Function FullSeriesCollection(Index As Object) As Series
            Return _seriesCollection.Item(Index)
        End Function
    End Class

    Public Class SeriesCollection
        Private ReadOnly chart As Chart
        Private ReadOnly list As List(Of Series)

        Friend Sub New(chart As Chart, list As List(Of Series))
            Me.chart = chart
            Me.list = list
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Series
            Get
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > list.Count Then Throw New System.Runtime.InteropServices.COMException("Invalid Parameter")
                Return list(i - 1)
            End Get
        End Property

        ''' <summary>Adds an empty series at the end, named "Series n" as Excel does.</summary>
        Public Function NewSeries() As Series
            Dim s As New Series(chart)
            s.Name = "Series" & (list.Count + 1)
            list.Add(s)
            Return s
        End Function
    End Class

    Public Class Series
        Private ReadOnly chart As Chart
        Private ReadOnly pointsByIndex As New Dictionary(Of Integer, Point)
        Private _chartType As Object

        Friend Sub New(chart As Chart)
            Me.chart = chart
        End Sub

        ''' <summary>The name as set: text, or a formula such as <c>="each student"</c>.</summary>
        Public Property Name As String
        ''' <summary>The values: the source Range, or what was set (e.g. <c>"=Sheet!$F$2:$F$3"</c>).</summary>
        Public Property Values As Object
        ''' <summary>The categories or X values: a Range, or what was set.</summary>
        Public Property XValues As Object
        Public Property Explosion As Object = 0
        Public ReadOnly Property Format As New ChartFormat()

        ''' <summary>The series' own XlChartType; the chart's until set.</summary>
        Public Property ChartType As Object
            Get
                Return If(_chartType, chart.ChartType)
            End Get
            Set(value As Object)
                _chartType = value
            End Set
        End Property

        ''' <summary>Selects the series: it becomes the Application's Selection.</summary>
        Public Sub [Select]()
            Application.Instance.SelectionObject = Me
        End Sub

        ''' <summary>The data point at that 1-based position; it must lie within the values' range.</summary>
        Public Function Points(Index As Object) As Point
            Dim i As Integer = CInt(Index)
            Dim count As Integer = Integer.MaxValue
            If TypeOf Values Is Range Then
                count = CType(Values, Range).Areas.Sum(Function(a) (a.Row2 - a.Row1 + 1) * (a.Col2 - a.Col1 + 1))
            End If
            If i < 1 OrElse i > count Then Throw New System.Runtime.InteropServices.COMException("Invalid Parameter")
            Dim p As Point = Nothing
            If Not pointsByIndex.TryGetValue(i, p) Then
                p = New Point()
                pointsByIndex(i) = p
            End If
            Return p
        End Function
    End Class

    Public Class Point
        Public ReadOnly Property Format As New ChartFormat()

        ''' <summary>Selects the point: it becomes the Application's Selection.</summary>
        Public Sub [Select]()
            Application.Instance.SelectionObject = Me
        End Sub
    End Class

    Public Class Legend
        Private ReadOnly chart As Chart

        Friend Sub New(chart As Chart)
            Me.chart = chart
        End Sub

        Public Sub Delete()
            chart.HasLegend = False
        End Sub
    End Class

    Public Class ChartTitle
        Private ReadOnly chart As Chart
        Private _text As String

        Friend Sub New(chart As Chart)
            Me.chart = chart
        End Sub

        ''' <summary>Setting the text shows the title.</summary>
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                chart.HasTitle = True
            End Set
        End Property

        Public Sub Delete()
            chart.HasTitle = False
        End Sub
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public ReadOnly Property AxisTitle As New AxisTitle()
        Public ReadOnly Property TickLabels As New TickLabels()
        Public Property ReversePlotOrder As Boolean
        Public Property MajorUnit As Double
        Public Property MinimumScale As Double
        Public Property MaximumScale As Double
    End Class

    Public Class AxisTitle
        Public Property Text As String
    End Class

    Public Class TickLabels
        Public Property Alignment As Object = -4108 ' xlCenter
        Public Property Offset As Object = 100
        Public Property ReadingOrder As Object = -5002 ' xlContext
        Public Property Orientation As Object = -4105 ' xlTickLabelOrientationAutomatic
    End Class

    ''' <summary>The format of a series or a data point.</summary>
    Public Class ChartFormat
        Public ReadOnly Property Fill As New FillFormat()
        Public ReadOnly Property Line As New LineFormat()
    End Class

    ''' <summary>A fill (of a shape or a data point). Visible is an MsoTriState (msoTrue -1, msoFalse 0).</summary>
    Public Class FillFormat
        Public Property Visible As Object = -1
        Public ReadOnly Property ForeColor As New ColorFormat()
        Public Property Transparency As Object = 0
        Friend IsSolid As Boolean

        Public Sub Solid()
            IsSolid = True
            Visible = -1
        End Sub
    End Class

    ''' <summary>A line (a shape's outline or a series' line). DashStyle is an MsoLineDashStyle.</summary>
    Public Class LineFormat
        Public Property Visible As Object = -1
        Public Property DashStyle As Object = 1 ' msoLineSolid
        Public ReadOnly Property ForeColor As New ColorFormat()
    End Class

    ''' <summary>A colour: RGB, or a theme colour (MsoThemeColorIndex) with brightness and tint.</summary>
    Public Class ColorFormat
        Public Property RGB As Object
        Public Property ObjectThemeColor As Object
        Public Property Brightness As Object = 0
        Public Property TintAndShade As Object = 0
    End Class

End Namespace
