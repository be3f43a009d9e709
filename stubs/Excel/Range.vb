' Stand-in for Microsoft Excel: the Range (cells, rows or columns of one sheet, in one or more
' areas). Values are read and written with Excel's shapes: one cell gives a scalar, several a 1-based
' 2-D array; text written is entered as Excel enters typed text ("=…" a formula, "12" a number,
' "2020-01-31" a date, "TRUE" a Boolean). Also addresses, offsets, End, deleting rows, removing
' duplicates, merging, sizes and positions, number formats and styles.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>What a Range counts and indexes by: cells, or whole rows or columns of it (Rows, Columns).</summary>
    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    Partial Public Class Range
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(sheet As Worksheet, areas As List(Of Area), kind As RangeKind)
            Me.New(sheet, areas)
            Me.Kind = kind
        End Sub

        Private Function Area1() As Area
            Return Areas(0)
        End Function

        ''' <summary>The smallest rectangle holding all areas.</summary>
        Friend Function Bounds() As Area
            Dim r1 = Areas.Min(Function(a) a.Row1), c1 = Areas.Min(Function(a) a.Col1)
            Dim r2 = Areas.Max(Function(a) a.Row2), c2 = Areas.Max(Function(a) a.Col2)
            Return New Area(r1, c1, r2, c2)
        End Function

        Private Shared Function Single1(sheet As Worksheet, row As Integer, col As Integer) As Range
            Return New Range(sheet, New List(Of Area) From {New Area(row, col, row, col)})
        End Function

        ''' <summary>The area cut to the used part of the sheet when it runs over whole rows or columns.</summary>
        Friend Function Clip(a As Area) As Area?
            Dim r2 As Integer = a.Row2, c2 As Integer = a.Col2
            If a.Row1 = 1 AndAlso a.Row2 = MaxRows Then r2 = Sheet.MaxRow
            If a.Col1 = 1 AndAlso a.Col2 = MaxColumns Then c2 = Sheet.MaxCol
            If r2 < a.Row1 OrElse c2 < a.Col1 Then Return Nothing
            Return New Area(a.Row1, a.Col1, r2, c2)
        End Function

        ''' <summary>Each (row, column) of the range, whole rows and columns cut to the used part.</summary>
        Friend Iterator Function UsedCells() As IEnumerable(Of Tuple(Of Integer, Integer))
            For Each a In Areas
                Dim r2 As Integer = If(a.Row1 = 1 AndAlso a.Row2 = MaxRows, Sheet.MaxRow, a.Row2)
                Dim c2 As Integer = If(a.Col1 = 1 AndAlso a.Col2 = MaxColumns, Sheet.MaxCol, a.Col2)
                For r As Integer = a.Row1 To r2
                    For c As Integer = a.Col1 To c2
                        Yield Tuple.Create(r, c)
                    Next
                Next
            Next
        End Function

        ' ---- values ----

        ''' <summary>
        ''' One cell: its value (Nothing when empty; Date in a date-formatted cell; an error as its Int32
        ''' code). Several cells: a 1-based 2-D Object array of the first area. Setting takes a scalar
        ''' (fills the range), a 1-D array (a row, repeated down the rows) or a 2-D array of any lower
        ''' bounds (cut to the range; a single row or column repeats, other missing places get #N/A).
        ''' </summary>
        Public Property Value As Object
            Get
                Dim a As Area = Area1()
                If a.Row1 = a.Row2 AndAlso a.Col1 = a.Col2 Then Return Entry.Read(Sheet, a.Row1, a.Col1)
                Dim result As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), {a.Row2 - a.Row1 + 1, a.Col2 - a.Col1 + 1}, {1, 1}), Object(,))
                For r As Integer = a.Row1 To a.Row2
                    For c As Integer = a.Col1 To a.Col2
                        result(r - a.Row1 + 1, c - a.Col1 + 1) = Entry.Read(Sheet, r, c)
                    Next
                Next
                Return result
            End Get
            Set(value As Object)
                Write(value)
            End Set
        End Property

        Private Sub Write(value As Object)
            Dim source As Range = TryCast(value, Range)
            If source IsNot Nothing Then value = source.Value
            For Each a In Areas
                Dim arr As Array = TryCast(value, Array)
                If arr Is Nothing Then
                    Dim clipped As Area? = Clip(a)
                    If Not clipped.HasValue Then Continue For
                    Dim c As Area = clipped.Value
                    For r As Integer = c.Row1 To c.Row2
                        For col As Integer = c.Col1 To c.Col2
                            Entry.Enter(Sheet, r, col, value)
                        Next
                    Next
                    Continue For
                End If
                Dim rowsA As Integer, colsA As Integer
                If arr.Rank = 1 Then
                    rowsA = 1 : colsA = arr.GetLength(0)
                ElseIf arr.Rank = 2 Then
                    rowsA = arr.GetLength(0) : colsA = arr.GetLength(1)
                Else
                    Throw Application.Failure("Application-defined or object-defined error")
                End If
                Dim r2 As Integer = a.Row2, c2 As Integer = a.Col2
                If a.Row1 = 1 AndAlso a.Row2 = MaxRows Then r2 = Math.Max(rowsA, 1)
                If a.Col1 = 1 AndAlso a.Col2 = MaxColumns Then c2 = Math.Max(colsA, 1)
                For r As Integer = a.Row1 To r2
                    For col As Integer = a.Col1 To c2
                        Dim i As Integer = If(rowsA = 1, 0, r - a.Row1), j As Integer = If(colsA = 1, 0, col - a.Col1)
                        Dim v As Object
                        If i >= rowsA OrElse j >= colsA Then
                            v = ExcelError.NA
                        ElseIf arr.Rank = 1 Then
                            v = arr.GetValue(arr.GetLowerBound(0) + j)
                        Else
                            v = arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j)
                        End If
                        Entry.Enter(Sheet, r, col, v)
                    Next
                Next
            Next
            Touch()
        End Sub

        ''' <summary>The formula of one cell ("=…", or the constant as text), a 2-D array of them for several; set as Value.</summary>
        Public Property Formula As Object
            Get
                Dim a As Area = Area1()
                If a.Row1 = a.Row2 AndAlso a.Col1 = a.Col2 Then Return Entry.FormulaText(Sheet, a.Row1, a.Col1)
                Dim result As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), {a.Row2 - a.Row1 + 1, a.Col2 - a.Col1 + 1}, {1, 1}), Object(,))
                For r As Integer = a.Row1 To a.Row2
                    For c As Integer = a.Col1 To a.Col2
                        result(r - a.Row1 + 1, c - a.Col1 + 1) = Entry.FormulaText(Sheet, r, c)
                    Next
                Next
                Return result
            End Get
            Set(value As Object)
                Write(value)
            End Set
        End Property

        ''' <summary>An array formula (as entered with Ctrl+Shift+Enter) over the range.</summary>
        Public Property FormulaArray As Object
            Get
                Dim a As Area = Area1()
                Dim cell As Cell = Sheet.CellAt(a.Row1, a.Col1, False)
                If cell IsNot Nothing AndAlso cell.Formula IsNot Nothing Then Return cell.Formula
                Return Entry.FormulaText(Sheet, a.Row1, a.Col1)
            End Get
            Set(value As Object)
                Dim text As String = CStr(value)
                If Not text.StartsWith("=") Then
                    Write(text)
                    Return
                End If
                For Each a In Areas
                    For r As Integer = a.Row1 To a.Row2
                        For c As Integer = a.Col1 To a.Col2
                            Dim cell As Cell = Sheet.CellAt(r, c, True)
                            cell.Value = Nothing
                            cell.Formula = text
                            cell.IsArray = True
                        Next
                    Next
                Next
                Touch()
            End Set
        End Property

        ''' <summary>Cell (RowIndex, ColumnIndex) counted from the range's top-left; with one index, the n-th cell, row or column.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim a As Area = Area1()
                Dim n As Integer = CInt(RowIndex)
                If ColumnIndex IsNot Nothing Then Return At(a.Row1 + n - 1, a.Col1 + CInt(ColumnIndex) - 1)
                Select Case Kind
                    Case RangeKind.Rows
                        Dim r As Integer = a.Row1 + n - 1
                        CheckInside(r, a.Col1)
                        Return New Range(Sheet, New List(Of Area) From {New Area(r, a.Col1, r, a.Col2)}, RangeKind.Rows)
                    Case RangeKind.Columns
                        Dim c As Integer = a.Col1 + n - 1
                        CheckInside(a.Row1, c)
                        Return New Range(Sheet, New List(Of Area) From {New Area(a.Row1, c, a.Row2, c)}, RangeKind.Columns)
                    Case Else
                        Dim width As Integer = a.Col2 - a.Col1 + 1
                        Return At(a.Row1 + (n - 1) \ width, a.Col1 + (n - 1) Mod width)
                End Select
            End Get
        End Property

        Private Sub CheckInside(row As Integer, col As Integer)
            If row < 1 OrElse row > MaxRows OrElse col < 1 OrElse col > MaxColumns Then
                Throw Application.Failure("Application-defined or object-defined error")
            End If
        End Sub

        Private Function At(row As Integer, col As Integer) As Range
            CheckInside(row, col)
            Return Single1(Sheet, row, col)
        End Function

        ' ---- position and shape ----

        Public ReadOnly Property Row As Integer
            Get
                Return Area1().Row1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Area1().Col1
            End Get
        End Property

        ''' <summary>The number of cells (rows for a Rows range, columns for a Columns range) in all areas.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Dim total As Long = 0
                For Each a In Areas
                    Dim rows As Long = a.Row2 - a.Row1 + 1, cols As Long = a.Col2 - a.Col1 + 1
                    Select Case Kind
                        Case RangeKind.Rows : total += rows
                        Case RangeKind.Columns : total += cols
                        Case Else : total += rows * cols
                    End Select
                Next
                If total > Integer.MaxValue Then Throw New OverflowException()
                Return CInt(total)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Areas)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Areas, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Areas, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(a.Row1, 1, a.Row2, MaxColumns)).ToList(), RangeKind.Rows)
            End Get
        End Property

        ''' <summary>"$A$1:$B$3" (one cell "$A$1", whole columns "$A:$A", whole rows "$1:$1"), areas joined by ",".</summary>
        Public ReadOnly Property Address As String
            Get
                Return String.Join(",", Areas.Select(Function(a) A1.Format(a, True, True)))
            End Get
        End Property

        ''' <summary>The range moved by the offsets (negative moves up or left); off the sheet raises.</summary>
        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr As Integer = If(RowOffset Is Nothing, 0, CInt(RowOffset)), dc As Integer = If(ColumnOffset Is Nothing, 0, CInt(ColumnOffset))
                Dim moved As New List(Of Area)
                For Each a In Areas
                    CheckInside(a.Row1 + dr, a.Col1 + dc)
                    CheckInside(a.Row2 + dr, a.Col2 + dc)
                    moved.Add(New Area(a.Row1 + dr, a.Col1 + dc, a.Row2 + dr, a.Col2 + dc))
                Next
                Return New Range(Sheet, moved, Kind)
            End Get
        End Property

        ''' <summary>
        ''' Where Ctrl+arrow goes from the top-left cell: from a non-empty cell whose neighbour is
        ''' non-empty, the last cell of that run; else the next non-empty cell; else the sheet's edge.
        ''' </summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim dr As Integer = 0, dc As Integer = 0
                Select Case CInt(Direction)
                    Case XlDirection.xlToRight : dc = 1
                    Case XlDirection.xlToLeft : dc = -1
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlUp : dr = -1
                    Case Else : Throw Application.Failure("Application-defined or object-defined error")
                End Select
                Dim r As Integer = Area1().Row1, c As Integer = Area1().Col1
                Dim filled = Function(rr As Integer, cc As Integer) As Boolean
                                 Dim cell As Cell = Sheet.CellAt(rr, cc, False)
                                 Return cell IsNot Nothing AndAlso Not cell.IsEmpty
                             End Function
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso rr <= MaxRows AndAlso cc >= 1 AndAlso cc <= MaxColumns
                If Not inside(r + dr, c + dc) Then Return Single1(Sheet, r, c)
                If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                    Do While inside(r + dr, c + dc) AndAlso filled(r + dr, c + dc)
                        r += dr : c += dc
                    Loop
                    Return Single1(Sheet, r, c)
                End If
                ' Past the used part of the sheet nothing follows: go straight to the edge.
                Dim lastRow As Integer = Sheet.MaxRow, lastCol As Integer = Sheet.MaxCol
                Do
                    r += dr : c += dc
                    If filled(r, c) Then Return Single1(Sheet, r, c)
                    If (dr > 0 AndAlso r >= lastRow) OrElse (dc > 0 AndAlso c >= lastCol) Then
                        Return Single1(Sheet, If(dr > 0, MaxRows, r), If(dc > 0, MaxColumns, c))
                    End If
                Loop While inside(r + dr, c + dc)
                Return Single1(Sheet, r, c)
            End Get
        End Property

        ''' <summary>Left edge in points from the sheet's left edge.</summary>
        Public ReadOnly Property Left As Double
            Get
                Return Sheet.LeftOf(Bounds().Col1)
            End Get
        End Property

        ''' <summary>Top edge in points from the sheet's top edge.</summary>
        Public ReadOnly Property Top As Double
            Get
                Return Sheet.TopOf(Bounds().Row1)
            End Get
        End Property

        ' ---- changing cells ----

        ''' <summary>Selects the range: its sheet (and book) become active, it becomes Selection and its top-left cell ActiveCell.</summary>
        Public Function [Select]() As Object
            Sheet.SelectedRange = Me
            Sheet.Book.Activate(Sheet)
            Return True
        End Function

        ''' <summary>
        ''' Deletes the cells: whole rows move the rows below up, whole columns move the columns to the
        ''' right left; other cells move up or left (Shift, else up when the range is wider than tall).
        ''' </summary>
        Public Function Delete() As Object
            ' The add-in deletes only whole rows: the cells below move up.
            For Each a In Areas.OrderByDescending(Function(x) x.Row1)
                Sheet.DeleteRows(a.Row1, a.Row2, a.Col1, a.Col2)
            Next
            Return True
        End Function

        ''' <summary>Clears contents, formats, styles and merges of the cells.</summary>
        Public Function Clear() As Object
            For Each a In Areas
                For Each kv In Sheet.AllCells().ToList()
                    Dim k As Area = kv.Key
                    If k.Row1 >= a.Row1 AndAlso k.Row1 <= a.Row2 AndAlso k.Col1 >= a.Col1 AndAlso k.Col1 <= a.Col2 Then Sheet.RemoveCell(k.Row1, k.Col1)
                Next
                For Each key In Sheet.Styles.Keys.ToList()
                    If key.Item1 >= a.Row1 AndAlso key.Item1 <= a.Row2 AndAlso key.Item2 >= a.Col1 AndAlso key.Item2 <= a.Col2 Then Sheet.Styles.Remove(key)
                Next
                Sheet.Merges.RemoveAll(Function(m) m.Row1 >= a.Row1 AndAlso m.Row2 <= a.Row2 AndAlso m.Col1 >= a.Col1 AndAlso m.Col2 <= a.Col2)
            Next
            Touch()
            Return True
        End Function

        ''' <summary>
        ''' Removes the rows of the range whose values in the given columns (1-based within the range,
        ''' one number or an array of them) repeat an earlier row's; the rows below move up within the range.
        ''' </summary>
        Public Sub RemoveDuplicates(Columns As Object, Optional Header As Object = Nothing)
            Dim clipped As Area? = Clip(Area1())
            If Not clipped.HasValue Then Return
            Dim a As Area = clipped.Value
            Dim keys As New List(Of Integer)
            If TypeOf Columns Is Array Then
                For Each k In DirectCast(Columns, Array)
                    keys.Add(CInt(k))
                Next
            Else
                keys.Add(CInt(Columns))
            End If
            For Each k In keys
                If k < 1 OrElse k > a.Col2 - a.Col1 + 1 Then Throw Application.Failure("RemoveDuplicates method of Range class failed")
            Next
            Dim first As Integer = a.Row1
            If Header IsNot Nothing AndAlso CInt(Header) = XlYesNoGuess.xlYes Then first += 1
            Dim seen As New HashSet(Of String)
            Dim target As Integer = first
            For r As Integer = first To a.Row2
                Dim row As Integer = r
                Dim key As String = String.Join(ChrW(1), keys.Select(Function(k) Entry.CompareKey(Sheet.CellValue(row, a.Col1 + k - 1))))
                If Not seen.Add(key) Then Continue For
                If target <> r Then
                    For c As Integer = a.Col1 To a.Col2
                        Sheet.MoveCell(r, c, target, c)
                    Next
                End If
                target += 1
            Next
            For r As Integer = target To a.Row2
                For c As Integer = a.Col1 To a.Col2
                    If Sheet.CellAt(r, c, False) IsNot Nothing Then Sheet.RemoveCell(r, c)
                Next
            Next
            Touch()
        End Sub

        ' ---- merging ----

        ''' <summary>Merges each area into one cell (each row of it with Across); only the top-left value stays.</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            Dim acrossRows As Boolean = Across IsNot Nothing AndAlso CBool(Across)
            For Each a In Areas
                Dim parts As New List(Of Area)
                If acrossRows Then
                    For r As Integer = a.Row1 To a.Row2
                        parts.Add(New Area(r, a.Col1, r, a.Col2))
                    Next
                Else
                    parts.Add(a)
                End If
                For Each part In parts
                    Dim p As Area = part
                    If p.Row1 = p.Row2 AndAlso p.Col1 = p.Col2 Then Continue For
                    Sheet.Merges.RemoveAll(Function(m) Overlaps(m, p))
                    Sheet.Merges.Add(p)
                    For Each kv In Sheet.AllCells().ToList()
                        Dim k As Area = kv.Key
                        If k.Row1 >= p.Row1 AndAlso k.Row1 <= p.Row2 AndAlso k.Col1 >= p.Col1 AndAlso k.Col1 <= p.Col2 AndAlso
                           Not (k.Row1 = p.Row1 AndAlso k.Col1 = p.Col1) Then
                            kv.Value.Value = Nothing : kv.Value.Formula = Nothing : kv.Value.IsArray = False
                        End If
                    Next
                Next
            Next
            Touch()
        End Sub

        Private Sub UnMerge()
            For Each area In Areas
                Dim a As Area = area
                Sheet.Merges.RemoveAll(Function(m) Overlaps(m, a))
            Next
        End Sub

        Private Shared Function Overlaps(x As Area, y As Area) As Boolean
            Return x.Row1 <= y.Row2 AndAlso y.Row1 <= x.Row2 AndAlso x.Col1 <= y.Col2 AndAlso y.Col1 <= x.Col2
        End Function

        ''' <summary>True when the range lies in merged areas, False when none of it does (Nothing when mixed); setting merges or unmerges.</summary>
        Public Property MergeCells As Object
            Get
                Dim any As Boolean = False, all As Boolean = True
                For Each a In Areas
                    For r As Integer = a.Row1 To Math.Min(a.Row2, a.Row1 + 10000)
                        For c As Integer = a.Col1 To Math.Min(a.Col2, a.Col1 + 1000)
                            If Sheet.MergeAreaOf(r, c).HasValue Then any = True Else all = False
                        Next
                    Next
                Next
                If all Then Return True
                If Not any Then Return False
                Return Nothing
            End Get
            Set(value As Object)
                If CBool(value) Then Merge() Else UnMerge()
            End Set
        End Property

        ' ---- formats ----

        ''' <summary>Row height in points (Nothing when the rows differ); setting sets every row of the range.</summary>
        Public Property RowHeight As Object
            Get
                Dim a As Area = Bounds()
                Dim h As Double = Sheet.RowHeightOf(a.Row1)
                ' Rows past the last changed one all have the default height: checking one of them is enough.
                Dim last As Integer = Math.Min(a.Row2, If(Sheet.RowHeights.Count = 0, a.Row1, Math.Max(a.Row1, Sheet.RowHeights.Keys.Max() + 1)))
                For r As Integer = a.Row1 To last
                    If Sheet.RowHeightOf(r) <> h Then Return Nothing
                Next
                Return h
            End Get
            Set(value As Object)
                Dim h As Double = CDbl(value)
                If h < 0 OrElse h > 409 Then Throw Application.Failure("Unable to set the RowHeight property of the Range class")
                For Each a In Areas
                    If a.Row1 = 1 AndAlso a.Row2 = MaxRows Then
                        Sheet.DefaultRowHeight = h
                        Sheet.RowHeights.Clear()
                        Continue For
                    End If
                    For r As Integer = a.Row1 To a.Row2
                        Sheet.RowHeights(r) = h
                    Next
                Next
            End Set
        End Property

        ''' <summary>Column width in characters (Nothing when the columns differ); setting sets every column of the range.</summary>
        Public Property ColumnWidth As Object
            Get
                Dim a As Area = Bounds()
                Dim w As Double = Sheet.ColumnWidthOf(a.Col1)
                For c As Integer = a.Col1 To a.Col2
                    If Sheet.ColumnWidthOf(c) <> w Then Return Nothing
                Next
                Return w
            End Get
            Set(value As Object)
                Dim w As Double = CDbl(value)
                If w < 0 OrElse w > 255 Then Throw Application.Failure("Unable to set the ColumnWidth property of the Range class")
                For Each a In Areas
                    If a.Col1 = 1 AndAlso a.Col2 = MaxColumns Then
                        Sheet.DefaultColumnWidth = w
                        Sheet.ColumnWidths.Clear()
                        Continue For
                    End If
                    For c As Integer = a.Col1 To a.Col2
                        Sheet.ColumnWidths(c) = w
                    Next
                Next
            End Set
        End Property

        ''' <summary>The number format of the cells ("General" by default; Nothing when they differ).</summary>
        Public Property NumberFormat As Object
            Get
                Dim result As String = Nothing
                For Each rc In UsedCellsOrFirst()
                    Dim cell As Cell = Sheet.CellAt(rc.Item1, rc.Item2, False)
                    Dim nf As String = If(cell Is Nothing, "General", cell.NumberFormat)
                    If result Is Nothing Then
                        result = nf
                    ElseIf result <> nf Then
                        Return Nothing
                    End If
                Next
                Return If(result, "General")
            End Get
            Set(value As Object)
                Dim nf As String = CStr(value)
                For Each rc In UsedCellsOrFirst()
                    Sheet.CellAt(rc.Item1, rc.Item2, True).NumberFormat = nf
                Next
                Touch()
            End Set
        End Property

        ''' <summary>Cells of the range (whole rows/columns cut to the used part), at least the top-left one.</summary>
        Private Function UsedCellsOrFirst() As List(Of Tuple(Of Integer, Integer))
            Dim list = UsedCells().ToList()
            If list.Count = 0 Then list.Add(Tuple.Create(Area1().Row1, Area1().Col1))
            Return list
        End Function

        ''' <summary>The cell style's name ("Normal" by default); setting "Percent" also sets the number format "0%", as Excel's style does.</summary>
        Public Property Style As Object
            Get
                Dim s As String = Nothing
                Dim a As Area = Area1()
                If Sheet.Styles.TryGetValue(Tuple.Create(a.Row1, a.Col1), s) Then Return s
                Return "Normal"
            End Get
            Set(value As Object)
                Dim name As String = CStr(value)
                For Each rc In UsedCellsOrFirst()
                    Sheet.Styles(rc) = name
                    If String.Equals(name, "Percent", StringComparison.OrdinalIgnoreCase) Then
                        Sheet.CellAt(rc.Item1, rc.Item2, True).NumberFormat = "0%"
                    End If
                Next
                Touch()
            End Set
        End Property
    End Class

    ''' <summary>Entering and reading cell content as Excel does.</summary>
    Friend Module Entry
        Private ReadOnly DateFormats As String() = {"yyyy-MM-dd", "yyyy-M-d", "yyyy/MM/dd", "yyyy/M/d", "M/d/yyyy"}
        Private ReadOnly DateTimeFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd H:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd H:mm",
                                                        "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd HH:mm", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm"}
        Private ReadOnly dateFormatCache As New Dictionary(Of String, Boolean)

        ''' <summary>Puts a value into a cell as Excel enters it (Nothing or "" empties the cell, keeping its format).</summary>
        Sub Enter(ws As Worksheet, row As Integer, col As Integer, value As Object)
            Dim m As Area? = ws.MergeAreaOf(row, col)
            If m.HasValue AndAlso Not (m.Value.Row1 = row AndAlso m.Value.Col1 = col) Then Return
            Dim formula As String = Nothing
            Dim constant As Object = Nothing
            Dim format As String = Nothing
            If value Is Nothing OrElse TypeOf value Is DBNull Then
            ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                ParseText(CStr(value), formula, constant, format)
            ElseIf TypeOf value Is Boolean OrElse TypeOf value Is Double OrElse TypeOf value Is ExcelError Then
                constant = value
            ElseIf TypeOf value Is Date Then
                constant = value
                format = If(CDate(value).TimeOfDay = TimeSpan.Zero, "m/d/yyyy", "m/d/yyyy h:mm")
            ElseIf TypeOf value Is [Enum] OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is Short OrElse
                   TypeOf value Is UShort OrElse TypeOf value Is Integer OrElse TypeOf value Is UInteger OrElse TypeOf value Is Long OrElse
                   TypeOf value Is ULong OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                constant = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Else
                ParseText(value.ToString(), formula, constant, format)
            End If
            Dim current As Cell = ws.CellAt(row, col, False)
            If current IsNot Nothing AndAlso current.NumberFormat = "@" AndAlso TypeOf value Is String AndAlso CStr(value).Length > 0 Then
                ' A text-formatted cell takes typed text as it is.
                formula = Nothing : constant = CStr(value) : format = Nothing
            End If
            If formula Is Nothing AndAlso constant Is Nothing Then
                Dim existing As Cell = ws.CellAt(row, col, False)
                If existing Is Nothing Then Return
                If existing.NumberFormat = "General" Then
                    ws.RemoveCell(row, col)
                Else
                    existing.Value = Nothing : existing.Formula = Nothing : existing.IsArray = False
                    Touch()
                End If
                Return
            End If
            Dim cell As Cell = ws.CellAt(row, col, True)
            cell.Formula = formula
            cell.Value = constant
            cell.IsArray = False
            If format IsNot Nothing AndAlso cell.NumberFormat = "General" Then cell.NumberFormat = format
            Touch()
        End Sub

        ''' <summary>Typed text: "=…" a formula, "'…" text, a number (also "50%"), TRUE/FALSE, a date or date-time, else text.</summary>
        Private Sub ParseText(text As String, ByRef formula As String, ByRef constant As Object, ByRef format As String)
            If text.Length = 0 Then Return
            If text.Length > 1 AndAlso text(0) = "="c Then
                formula = text
                Return
            End If
            If text(0) = "'"c Then
                If text.Length > 1 Then constant = text.Substring(1)
                Return
            End If
            Dim t As String = text.Trim()
            Dim d As Double
            If Number(t, d) Then
                constant = d
                Return
            End If
            If t.EndsWith("%") AndAlso Number(t.Substring(0, t.Length - 1).TrimEnd(), d) Then
                constant = d / 100
                format = If(t.Contains("."), "0.00%", "0%")
                Return
            End If
            If String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) Then
                constant = True
                Return
            End If
            If String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                constant = False
                Return
            End If
            Dim dt As Date
            If Date.TryParseExact(t, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                constant = dt
                format = If(t.Contains("/"), "m/d/yyyy", "yyyy-mm-dd")
                Return
            End If
            If Date.TryParseExact(t, DateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                constant = dt
                format = If(t.Contains("/"), "m/d/yyyy h:mm", "yyyy-mm-dd hh:mm:ss")
                Return
            End If
            constant = text
        End Sub

        Private Function Number(t As String, ByRef d As Double) As Boolean
            If t.Length = 0 OrElse Not t.Any(Function(ch) Char.IsDigit(ch)) Then Return False
            If Not Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return False
            Return Not (Double.IsNaN(d) OrElse Double.IsInfinity(d))
        End Function

        ''' <summary>True for a number format that shows a date or time (y, m, d, h, s codes outside quotes and brackets).</summary>
        Function IsDateFormat(nf As String) As Boolean
            If nf Is Nothing OrElse nf = "General" Then Return False
            Dim result As Boolean
            If dateFormatCache.TryGetValue(nf, result) Then Return result
            Dim plain As String = Regex.Replace(nf, """[^""]*""|\[[^\]]*\]|\\.|_.|\*.", "")
            result = Regex.IsMatch(plain, "[ymdhsYMDHS]") AndAlso Not Regex.IsMatch(plain, "^[^;]*[Ee][+-]")
            dateFormatCache(nf) = result
            Return result
        End Function

        ''' <summary>A cell's value as Range.Value gives it: Date in date-formatted cells, errors as their Int32 codes.</summary>
        Function Read(ws As Worksheet, row As Integer, col As Integer) As Object
            Dim v As Object = ws.CellValue(row, col)
            If v Is Nothing Then Return Nothing
            If TypeOf v Is ExcelError Then Return DirectCast(v, ExcelError).Code
            If TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal Then
                Dim d As Double = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Dim cell As Cell = ws.CellAt(row, col, False)
                If cell IsNot Nothing AndAlso IsDateFormat(cell.NumberFormat) AndAlso d >= 0 AndAlso d < 2958466 Then Return Date.FromOADate(d)
                Return d
            End If
            Return v
        End Function

        ''' <summary>The formula of a cell, or its constant as text ("" when empty).</summary>
        Function FormulaText(ws As Worksheet, row As Integer, col As Integer) As String
            Dim cell As Cell = ws.CellAt(row, col, False)
            If cell Is Nothing Then Return ""
            If cell.Formula IsNot Nothing Then Return cell.Formula
            Dim v As Object = cell.Value
            If v Is Nothing Then Return ""
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("M/d/yyyy", CultureInfo.InvariantCulture), d.ToString("M/d/yyyy H:mm:ss", CultureInfo.InvariantCulture))
            End If
            Return v.ToString()
        End Function

        ''' <summary>A value as compared by RemoveDuplicates: text without case, dates as their serial numbers.</summary>
        Function CompareKey(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Date Then Return "n" & CDate(v).ToOADate().ToString("R", CultureInfo.InvariantCulture)
            If TypeOf v Is Double Then Return "n" & CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return "b" & v.ToString()
            If TypeOf v Is ExcelError Then Return "e" & v.ToString()
            Return "s" & v.ToString().ToUpperInvariant()
        End Function
    End Module

    ''' <summary>A1-style references: column letters and area text.</summary>
    Friend Module A1
        Private ReadOnly RefPattern As New Regex("^(?<c>[A-Za-z]{1,3})?(?<r>[0-9]{1,7})?$")

        Function ColumnName(col As Integer) As String
            Dim s As String = ""
            Do While col > 0
                Dim m As Integer = (col - 1) Mod 26
                s = ChrW(AscW("A"c) + m) & s
                col = (col - 1) \ 26
            Loop
            Return s
        End Function

        Function ColumnNumber(letters As String) As Integer
            Dim n As Integer = 0
            For Each ch In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n
        End Function

        ''' <summary>The areas of "A1", "A1:B3", "$A$1", "A:C", "1:3", "G2: H9" or "F26:N26,H25:N25"; Nothing when the text is no reference.</summary>
        Function ParseAreas(text As String) As List(Of Area)
            Dim areas As New List(Of Area)
            For Each part In text.Split(","c)
                Dim a As Area? = ParseArea(part)
                If Not a.HasValue Then Return Nothing
                areas.Add(a.Value)
            Next
            Return areas
        End Function

        Private Function ParseArea(part As String) As Area?
            Dim p As String = Regex.Replace(part, "\s|\$", "")
            Dim ends As String() = p.Split(":"c)
            If ends.Length > 2 OrElse p.Length = 0 Then Return Nothing
            Dim m1 As Match = RefPattern.Match(ends(0))
            Dim m2 As Match = RefPattern.Match(ends(ends.Length - 1))
            If Not m1.Success OrElse Not m2.Success Then Return Nothing
            Dim hasC1 = m1.Groups("c").Success, hasR1 = m1.Groups("r").Success
            Dim hasC2 = m2.Groups("c").Success, hasR2 = m2.Groups("r").Success
            If hasC1 <> hasC2 OrElse hasR1 <> hasR2 OrElse Not (hasC1 OrElse hasR1) Then Return Nothing
            If ends.Length = 1 AndAlso Not (hasC1 AndAlso hasR1) Then Return Nothing
            Dim c1 As Integer = If(hasC1, ColumnNumber(m1.Groups("c").Value), 1)
            Dim c2 As Integer = If(hasC2, ColumnNumber(m2.Groups("c").Value), MaxColumns)
            Dim r1 As Integer = If(hasR1, Integer.Parse(m1.Groups("r").Value), 1)
            Dim r2 As Integer = If(hasR2, Integer.Parse(m2.Groups("r").Value), MaxRows)
            For Each v In {c1, c2}
                If v < 1 OrElse v > MaxColumns Then Return Nothing
            Next
            For Each v In {r1, r2}
                If v < 1 OrElse v > MaxRows Then Return Nothing
            Next
            Return New Area(r1, c1, r2, c2)
        End Function

        ''' <summary>"$A$1", "$A$1:$B$3", "$A:$A" or "$1:$1".</summary>
        Function Format(a As Area, rowAbs As Boolean, colAbs As Boolean) As String
            Dim cd As String = If(colAbs, "$", ""), rd As String = If(rowAbs, "$", "")
            If a.Row1 = 1 AndAlso a.Row2 = MaxRows Then Return cd & ColumnName(a.Col1) & ":" & cd & ColumnName(a.Col2)
            If a.Col1 = 1 AndAlso a.Col2 = MaxColumns Then Return rd & a.Row1 & ":" & rd & a.Row2
            Dim first As String = cd & ColumnName(a.Col1) & rd & a.Row1
            If a.Row1 = a.Row2 AndAlso a.Col1 = a.Col2 Then Return first
            Return first & ":" & cd & ColumnName(a.Col2) & rd & a.Row2
        End Function
    End Module

End Namespace
