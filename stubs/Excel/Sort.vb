' Stand-in for Microsoft Excel: a worksheet's Sort object. The options are kept; Apply really
' reorders the rows of the set range by its sort fields, as Excel's Data > Sort does.
Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Worksheet
        Private _sort As Sort

        ''' <summary>The sheet's one Sort object; its fields and options last between calls.</summary>
        Public ReadOnly Property Sort As Sort
            Get
                If _sort Is Nothing Then _sort = New Sort(Me)
                Return _sort
            End Get
        End Property
    End Class

    Public Class Sort
        Private ReadOnly sheet As Worksheet
        Private ReadOnly _fields As New SortFields()
        Private rng As Range

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public ReadOnly Property SortFields As SortFields
            Get
                Return _fields
            End Get
        End Property

        Public Sub SetRange(Rng As Range)
            Me.rng = Rng
        End Sub

        ''' <summary>XlYesNoGuess: xlYes (1) keeps the first row of the range in place as a header.</summary>
        Public Property Header As Object = 2 ' xlNo
        Public Property MatchCase As Object = False
        ''' <summary>XlSortOrientation: xlTopToBottom (1) reorders rows, the only one supported.</summary>
        Public Property Orientation As Object = 1
        Public Property SortMethod As Object = 1 ' xlPinYin

        ''' <summary>Reorders the rows of the set range by the fields, first field first; equal rows keep their order.</summary>
        Public Sub Apply()
            If rng Is Nothing OrElse _fields.Items.Count = 0 Then
                Throw New System.Runtime.InteropServices.COMException("The sort reference is not valid. Make sure that it's within the data you want to sort, and the first Sort By box isn't the same or blank.")
            End If
            If CInt(Orientation) <> 1 Then Throw New NotSupportedException("Only top-to-bottom sorting (xlTopToBottom) is supported.")
            Dim a As Area = rng.Areas(0)
            Dim first As Integer = a.Row1 + If(CInt(Header) = 1, 1, 0)
            ' Rows below the sheet's last used row are empty and stay last, so a whole-column range ends there.
            Dim last As Integer = Math.Min(a.Row2, rng.Sheet.MaxRow)
            Dim n As Integer = last - first + 1
            If n < 2 Then Return

            Dim keyCols As New List(Of Integer)
            For Each f In _fields.Items
                Dim col As Integer = f.Key.Areas(0).Col1
                If col < a.Col1 OrElse col > a.Col2 OrElse f.Key.Sheet IsNot rng.Sheet Then
                    Throw New System.Runtime.InteropServices.COMException("The sort reference is not valid. Make sure that it's within the data you want to sort, and the first Sort By box isn't the same or blank.")
                End If
                keyCols.Add(col)
            Next
            Dim ws As Worksheet = rng.Sheet
            Dim keys(n - 1)() As Object
            For i As Integer = 0 To n - 1
                Dim row As Integer = first + i
                keys(i) = keyCols.Select(Function(c) ws.CellValue(row, c)).ToArray()
            Next
            Dim ignoreCase As Boolean = Not CBool(MatchCase)
            ' OrderBy is stable, so rows with equal keys keep their order.
            Dim order As Integer() = Enumerable.Range(0, n).OrderBy(Function(i) i, Comparer(Of Integer).Create(
                Function(x, y)
                    For k As Integer = 0 To keyCols.Count - 1
                        Dim d As Integer = CompareKeys(keys(x)(k), keys(y)(k), CInt(_fields.Items(k).Order) = 2, ignoreCase)
                        If d <> 0 Then Return d
                    Next
                    Return 0
                End Function)).ToArray()

            ' order(t) is the row (0-based) that moves to row t; follow each cycle through one spare row
            ' below everything on the sheet.
            Dim spare As Integer = ws.MaxRow + 1
            Dim done(n - 1) As Boolean
            For start As Integer = 0 To n - 1
                If done(start) OrElse order(start) = start Then Continue For
                MoveRow(ws, first + start, spare, a)
                Dim t As Integer = start
                Do
                    done(t) = True
                    Dim s As Integer = order(t)
                    If s = start Then
                        MoveRow(ws, spare, first + t, a)
                        Exit Do
                    End If
                    MoveRow(ws, first + s, first + t, a)
                    t = s
                Loop
            Next
            Touch()
        End Sub

        Private Shared Sub MoveRow(ws As Worksheet, fromRow As Integer, toRow As Integer, a As Area)
            For c As Integer = a.Col1 To a.Col2
                ws.MoveCell(fromRow, c, toRow, c)
            Next
        End Sub

        ''' <summary>
        ''' Excel's sort order: numbers (dates too), then text, then logical values, then errors; blanks
        ''' come last whichever the direction.
        ''' </summary>
        Private Shared Function CompareKeys(x As Object, y As Object, descending As Boolean, ignoreCase As Boolean) As Integer
            Dim bx As Boolean = IsBlank(x), by As Boolean = IsBlank(y)
            If bx OrElse by Then Return If(bx, 1, 0) - If(by, 1, 0)
            Dim rx As Integer = Rank(x), ry As Integer = Rank(y)
            Dim d As Integer
            If rx <> ry Then
                d = rx.CompareTo(ry)
            Else
                Select Case rx
                    Case 0 : d = AsNumber(x).CompareTo(AsNumber(y))
                    Case 1 : d = String.Compare(CStr(x), CStr(y), If(ignoreCase, StringComparison.CurrentCultureIgnoreCase, StringComparison.CurrentCulture))
                    Case 2 : d = If(CBool(x), 1, 0).CompareTo(If(CBool(y), 1, 0))
                    Case Else : d = 0
                End Select
            End If
            Return If(descending, -d, d)
        End Function

        Private Shared Function IsBlank(v As Object) As Boolean
            Return v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "")
        End Function

        Private Shared Function Rank(v As Object) As Integer
            If TypeOf v Is Double OrElse TypeOf v Is Date OrElse TypeOf v Is Integer Then Return 0
            If TypeOf v Is String Then Return 1
            If TypeOf v Is Boolean Then Return 2
            Return 3
        End Function

        Private Shared Function AsNumber(v As Object) As Double
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            Return CDbl(v)
        End Function
    End Class

    ''' <summary>The keys a Sort orders by, first key first.</summary>
    Public Class SortFields
        Friend ReadOnly Items As New List(Of SortField)

        Public Sub Clear()
            Items.Clear()
        End Sub

        ''' <summary>Adds a key: the column of Key, SortOn xlSortOnValues (0), Order xlAscending (1) or xlDescending (2).</summary>
        Public Function Add(Key As Range, SortOn As Object, Order As Object, DataOption As Object) As SortField
            Dim f As New SortField(Key, SortOn, Order, DataOption)
            Items.Add(f)
            Return f
        End Function
    End Class

    ''' <summary>One sort key.</summary>
    Public Class SortField
        Friend ReadOnly Key As Range, SortOn As Object, Order As Object, DataOption As Object

        Friend Sub New(key As Range, sortOn As Object, order As Object, dataOption As Object)
            Me.Key = key
            Me.SortOn = sortOn
            Me.Order = order
            Me.DataOption = dataOption
        End Sub
    End Class

End Namespace
