' Stand-in for Microsoft Excel: conditional formats (icon sets, data bars, colour scales). Nothing is
' drawn; the rules keep what is set. They are kept per sheet in priority order, each with the cells
' it applies to; a range's FormatConditions are the rules that touch the range.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>What every conditional-format rule has: the sheet that holds it and the cells it applies to.</summary>
    Public MustInherit Class ConditionRule
        Private ReadOnly sheet As Worksheet
        Friend ReadOnly AppliesTo As List(Of Area)

        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            Me.sheet = sheet
            AppliesTo = areas.ToList()
        End Sub

        Public Sub SetFirstPriority()
            sheet.MakeFirstPriority(Me)
        End Sub
    End Class

    ''' <summary>Rectangle arithmetic for the cells a rule applies to.</summary>
    Friend Module AreaMath
        Function Intersects(a As Area, b As Area) As Boolean
            Return a.Row1 <= b.Row2 AndAlso b.Row1 <= a.Row2 AndAlso a.Col1 <= b.Col2 AndAlso b.Col1 <= a.Col2
        End Function

        Function Intersects(a As List(Of Area), b As List(Of Area)) As Boolean
            Return a.Any(Function(x) b.Any(Function(y) Intersects(x, y)))
        End Function

        ''' <summary>The parts of a that lie outside b, as up to four rectangles.</summary>
        Function Subtract(a As Area, b As Area) As List(Of Area)
            Dim result As New List(Of Area)
            If Not Intersects(a, b) Then
                result.Add(a)
                Return result
            End If
            If a.Row1 < b.Row1 Then result.Add(New Area(a.Row1, a.Col1, b.Row1 - 1, a.Col2))
            If a.Row2 > b.Row2 Then result.Add(New Area(b.Row2 + 1, a.Col1, a.Row2, a.Col2))
            Dim r1 As Integer = Math.Max(a.Row1, b.Row1), r2 As Integer = Math.Min(a.Row2, b.Row2)
            If a.Col1 < b.Col1 Then result.Add(New Area(r1, a.Col1, r2, b.Col1 - 1))
            If a.Col2 > b.Col2 Then result.Add(New Area(r1, b.Col2 + 1, r2, a.Col2))
            Return result
        End Function
    End Module

    Partial Public Class Worksheet
        ''' <summary>The sheet's conditional-format rules, first priority first.</summary>
        Friend ReadOnly ConditionRules As New List(Of ConditionRule)

        ''' <summary>Moves a rule to the top of the sheet's priority order.</summary>
        Friend Sub MakeFirstPriority(rule As ConditionRule)
            ConditionRules.Remove(rule)
            ConditionRules.Insert(0, rule)
        End Sub
    End Class

    Partial Public Class Range
        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Sheet, Areas)
            End Get
        End Property
    End Class

    ''' <summary>The conditional-format rules that touch a range, in priority order.</summary>
    Public Class FormatConditions
        Private ReadOnly sheet As Worksheet
        Private ReadOnly areas As List(Of Area)

        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            Me.sheet = sheet
            Me.areas = areas
        End Sub

        Private Function Touching() As List(Of ConditionRule)
            Return sheet.ConditionRules.Where(Function(r) AreaMath.Intersects(r.AppliesTo, areas)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Touching().Count
            End Get
        End Property

        ''' <summary>The rule at that 1-based position: an IconSetCondition, Databar or ColorScale.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim rules = Touching()
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > rules.Count Then
                    Throw New System.Runtime.InteropServices.COMException("Unable to get the Item property of the FormatConditions class")
                End If
                Return rules(i - 1)
            End Get
        End Property

        ''' <summary>Removes the rules from the range's cells; a rule left with no cells is dropped.</summary>
        Public Sub Delete()
            For Each rule In Touching()
                Dim left As List(Of Area) = rule.AppliesTo.ToList()
                For Each cut In areas
                    left = left.SelectMany(Function(a) AreaMath.Subtract(a, cut)).ToList()
                Next
                rule.AppliesTo.Clear()
                rule.AppliesTo.AddRange(left)
                If left.Count = 0 Then sheet.ConditionRules.Remove(rule)
            Next
        End Sub

        Private Function Added(rule As ConditionRule) As Object
            sheet.ConditionRules.Add(rule)
            Return rule
        End Function

        ''' <summary>Adds an icon-set rule (Excel's default: three traffic lights) after the others.</summary>
        Public Function AddIconSetCondition() As Object
            Return Added(New IconSetCondition(sheet, areas))
        End Function

        ''' <summary>Adds a data-bar rule after the others.</summary>
        Public Function AddDatabar() As Object
            Return Added(New Databar(sheet, areas))
        End Function

        ''' <summary>Adds a two- or three-colour scale after the others.</summary>
        Public Function AddColorScale(ColorScaleType As Object) As Object
            Dim n As Integer = CInt(ColorScaleType)
            If n <> 2 AndAlso n <> 3 Then
                Throw New System.Runtime.InteropServices.COMException("Unable to get the AddColorScale property of the FormatConditions class")
            End If
            Return Added(New ColorScale(sheet, areas, n))
        End Function
    End Class

    ''' <summary>An icon-set rule.</summary>
    Public Class IconSetCondition
        Inherits ConditionRule

        Private _iconSet As Object
        Private ReadOnly _criteria As New IconCriteria()

        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            MyBase.New(sheet, areas)
            IconSet = 4 ' xl3TrafficLights1
        End Sub


        Public Property ReverseOrder As Object = False
        Public Property ShowIconOnly As Object = False

        ''' <summary>The XlIconSet number; it fixes how many criteria the rule has (3, 4 or 5).</summary>
        Public Property IconSet As Object
            Get
                Return _iconSet
            End Get
            Set(value As Object)
                Dim n As Integer = CInt(value)
                Dim icons As Integer
                Select Case n
                    Case 1 To 8, 18, 19 : icons = 3
                    Case 9 To 13 : icons = 4
                    Case 14 To 17, 20 : icons = 5
                    Case Else
                        Throw New System.Runtime.InteropServices.COMException("Unable to set the IconSet property of the IconSetCondition class")
                End Select
                _iconSet = value
                _criteria.Resize(icons)
            End Set
        End Property

        Public ReadOnly Property IconCriteria As IconCriteria
            Get
                Return _criteria
            End Get
        End Property
    End Class

    ''' <summary>The thresholds of an icon-set rule, one per icon.</summary>
    Public Class IconCriteria
        Private ReadOnly items As New List(Of IconCriterion)

        Friend Sub Resize(icons As Integer)
            ' Excel's defaults: equal percent steps, each "greater than or equal".
            items.Clear()
            For k As Integer = 1 To icons
                Dim c As New IconCriterion()
                If k > 1 Then
                    c.Type = 3 ' xlConditionValuePercent
                    c.Value = CInt(Math.Round(100.0 * (k - 1) / icons))
                    c.Operator = 7 ' xlGreaterEqual
                End If
                items.Add(c)
            Next
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As IconCriterion
            Get
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > items.Count Then
                    Throw New System.Runtime.InteropServices.COMException("Unable to get the Item property of the IconCriteria class")
                End If
                Return items(i - 1)
            End Get
        End Property
    End Class

    Public Class IconCriterion
        Public Property Type As Object
        Public Property Value As Object
        Public Property [Operator] As Object
        Public Property Icon As Object
    End Class

    ''' <summary>A data-bar rule.</summary>
    Public Class Databar
        Inherits ConditionRule


        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            MyBase.New(sheet, areas)
        End Sub


        Public Property ShowValue As Object = True
        ''' <summary>Shortest bar: xlConditionValueAutomaticMin until modified.</summary>
        Public ReadOnly Property MinPoint As New ConditionValue(6)
        ''' <summary>Longest bar: xlConditionValueAutomaticMax until modified.</summary>
        Public ReadOnly Property MaxPoint As New ConditionValue(7)
        Public ReadOnly Property BarColor As New FormatColor()
        Public Property BarFillType As Object = 1 ' xlDataBarFillGradient
        Public Property Direction As Object = -5002 ' xlContext
        Public ReadOnly Property NegativeBarFormat As New NegativeBarFormat()
        Public ReadOnly Property BarBorder As New DataBarBorder()
        Public ReadOnly Property AxisColor As New FormatColor()
    End Class

    ''' <summary>One end of a data bar: a value type (XlConditionValueTypes) and a value.</summary>
    Public Class ConditionValue
        Private _type As Object, _value As Object

        Friend Sub New(type As Object)
            _type = type
        End Sub

        Public Sub Modify(newtype As Object, newvalue As Object)
            _type = newtype
            _value = newvalue
        End Sub

        Friend ReadOnly Property Type As Object
            Get
                Return _type
            End Get
        End Property

        Friend ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property
    End Class

    Public Class FormatColor
        Public Property Color As Object
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object = 0
    End Class

    Public Class NegativeBarFormat
        Public Property ColorType As Object = 0 ' xlDataBarColor
    End Class

    Public Class DataBarBorder
        Public Property Type As Object = 1 ' xlDataBarBorderSolid
    End Class

    ''' <summary>A two- or three-colour scale rule.</summary>
    Public Class ColorScale
        Inherits ConditionRule

        Private ReadOnly _criteria As ColorScaleCriteria

        Friend Sub New(sheet As Worksheet, areas As List(Of Area), colors As Integer)
            MyBase.New(sheet, areas)
            _criteria = New ColorScaleCriteria(colors)
        End Sub


        Public ReadOnly Property ColorScaleCriteria As ColorScaleCriteria
            Get
                Return _criteria
            End Get
        End Property
    End Class

    ''' <summary>The points of a colour scale, lowest first.</summary>
    Public Class ColorScaleCriteria
        Private ReadOnly items As New List(Of ColorScaleCriterion)

        Friend Sub New(colors As Integer)
            ' Excel's defaults: lowest value red, (50th percentile yellow,) highest value green.
            items.Add(New ColorScaleCriterion(1, Nothing, 7039480))
            If colors = 3 Then items.Add(New ColorScaleCriterion(5, 50, 8711167))
            items.Add(New ColorScaleCriterion(2, Nothing, 8109667))
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As ColorScaleCriterion
            Get
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > items.Count Then
                    Throw New System.Runtime.InteropServices.COMException("Unable to get the Item property of the ColorScaleCriteria class")
                End If
                Return items(i - 1)
            End Get
        End Property
    End Class

    Public Class ColorScaleCriterion
        Friend Sub New(type As Object, value As Object, color As Integer)
            Me.Type = type
            Me.Value = value
            FormatColor.Color = color
        End Sub

        Public Property Type As Object
        Public Property Value As Object
        Public ReadOnly Property FormatColor As New FormatColor()
    End Class

End Namespace
