' Stand-in for Microsoft Excel: the worksheet. Ranges by A1 text, Cells/Rows/Columns, selecting,
' deleting, hiding and renaming (the last three blocked while the workbook's structure is
' protected), and what the stand-in keeps per sheet besides cells: row heights, column widths,
' merged areas, cell styles and the remembered selection.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Worksheet
        Private _name As String
        Private _visibility As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Private _selected As Range
        ''' <summary>Row heights in points that differ from the default.</summary>
        Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
        ''' <summary>Column widths in characters that differ from the default.</summary>
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        Friend DefaultRowHeight As Double = 15
        Friend DefaultColumnWidth As Double = 8.43
        Friend ReadOnly Merges As New List(Of Area)
        ''' <summary>Cell style names ("Good", "Percent", …) by (row, column).</summary>
        Friend ReadOnly Styles As New Dictionary(Of Tuple(Of Integer, Integer), String)

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If String.Equals(value, _name, StringComparison.Ordinal) Then Return
                Book.CheckStructure("Unable to set the Name property of the Worksheet class")
                Dim other As Worksheet = Book.SheetByName(value)
                If value Is Nothing OrElse value.Trim().Length = 0 OrElse value.Length > 31 OrElse
                   value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 OrElse value.StartsWith("'") OrElse value.EndsWith("'") OrElse
                   (other IsNot Nothing AndAlso other IsNot Me) Then
                    Throw Application.Failure("Unable to set the Name property of the Worksheet class")
                End If
                _name = value
                Touch()
            End Set
        End Property

        ''' <summary>
        ''' A range by A1 text ("A1", "A1:B3", "A:A", "1:3", "$A$1", "F26:N26,H25:N25"), by two corners
        ''' (text or Range), or from a Range. Assigning to it (ws.Range("A1") = x) sets the Value, as
        ''' Excel's property put does.
        ''' </summary>
        Public Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Object
            Get
                Return GetRange(Cell1, Cell2)
            End Get
            Set(value As Object)
                GetRange(Cell1, Cell2).Value = value
            End Set
        End Property

        Friend Function GetRange(cell1 As Object, cell2 As Object) As Range
            Dim r1 As Range = ToRange(cell1)
            If cell2 Is Nothing Then Return r1
            Dim r2 As Range = ToRange(cell2)
            Dim a As Area = r1.Bounds(), b As Area = r2.Bounds()
            Return New Range(Me, New List(Of Area) From {
                New Area(Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2))})
        End Function

        Private Function ToRange(cell As Object) As Range
            Dim r As Range = TryCast(cell, Range)
            If r IsNot Nothing Then
                If r.Sheet IsNot Me Then Throw Application.Failure("Method 'Range' of object '_Worksheet' failed")
                Return r
            End If
            Dim text As String = TryCast(cell, String)
            If text Is Nothing Then Throw Application.Failure("Method 'Range' of object '_Worksheet' failed")
            Dim bang As Integer = text.LastIndexOf("!"c)
            If bang >= 0 Then
                Dim sheetName As String = text.Substring(0, bang).Trim().Trim("'"c)
                If Not String.Equals(sheetName, _name, StringComparison.OrdinalIgnoreCase) Then
                    Throw Application.Failure("Method 'Range' of object '_Worksheet' failed")
                End If
                text = text.Substring(bang + 1)
            End If
            Dim areas As List(Of Area) = A1.ParseAreas(text)
            If areas Is Nothing Then Throw Application.Failure("Method 'Range' of object '_Worksheet' failed")
            Return New Range(Me, areas)
        End Function

        ''' <summary>All cells of the sheet; Cells(row, column) is one of them.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxColumns)})
            End Get
        End Property

        ''' <summary>All rows of the sheet; Rows(n) is row n.</summary>
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxColumns)}, RangeKind.Rows)
            End Get
        End Property

        ''' <summary>All columns of the sheet; Columns(n) is column n.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxColumns)}, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>The range selected on this sheet (A1 until something else is selected).</summary>
        Friend Property SelectedRange As Range
            Get
                If _selected Is Nothing Then _selected = New Range(Me, New List(Of Area) From {New Area(1, 1, 1, 1)})
                Return _selected
            End Get
            Set(value As Range)
                _selected = value
            End Set
        End Property

        ''' <summary>Makes this the active sheet (and its book the active book), with its selection.</summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            ' Replace is ignored. In Excel, Replace False adds the sheet to the group of selected
            ' sheets; here the sheet is only activated, as if Replace were True.
            If Not IsVisible Then Throw Application.Failure("Select method of Worksheet class failed")
            Book.Activate(Me)
        End Sub

        Friend ReadOnly Property IsVisible As Boolean
            Get
                Return _visibility = XlSheetVisibility.xlSheetVisible
            End Get
        End Property

        Public Sub Delete()
            ' No confirmation is asked. Excel prompts before deleting a sheet while
            ' Application.DisplayAlerts is True.
            Book.CheckStructure("Delete method of Worksheet class failed")
            If IsVisible AndAlso Book.SheetList.Where(Function(s) s.IsVisible).Count() = 1 Then
                Throw Application.Failure("Delete method of Worksheet class failed")
            End If
            Dim i As Integer = Book.SheetList.IndexOf(Me)
            Book.SheetList.Remove(Me)
            Touch()
            If Book.ActiveSheetObject Is Me Then Book.Activate(NextVisible(i))
        End Sub

        ''' <summary>The first visible sheet from position i on, else the last visible one before it.</summary>
        Private Function NextVisible(i As Integer) As Worksheet
            For k As Integer = i To Book.SheetList.Count - 1
                If Book.SheetList(k).IsVisible AndAlso Book.SheetList(k) IsNot Me Then Return Book.SheetList(k)
            Next
            For k As Integer = Math.Min(i, Book.SheetList.Count) - 1 To 0 Step -1
                If Book.SheetList(k).IsVisible AndAlso Book.SheetList(k) IsNot Me Then Return Book.SheetList(k)
            Next
            Return Nothing
        End Function

        ''' <summary>True, False, or an XlSheetVisibility (xlSheetVisible -1, xlSheetHidden 0, xlSheetVeryHidden 2).</summary>
        Public Property Visible As Object
            Get
                Return _visibility
            End Get
            Set(value As Object)
                Dim v As XlSheetVisibility
                If TypeOf value Is Boolean Then
                    v = If(CBool(value), XlSheetVisibility.xlSheetVisible, XlSheetVisibility.xlSheetHidden)
                Else
                    Select Case CInt(value)
                        Case XlSheetVisibility.xlSheetHidden : v = XlSheetVisibility.xlSheetHidden
                        Case XlSheetVisibility.xlSheetVeryHidden : v = XlSheetVisibility.xlSheetVeryHidden
                        Case Else : v = XlSheetVisibility.xlSheetVisible
                    End Select
                End If
                If v = _visibility Then Return
                Book.CheckStructure("Unable to set the Visible property of the Worksheet class")
                If v <> XlSheetVisibility.xlSheetVisible AndAlso Book.SheetList.Where(Function(s) s.IsVisible AndAlso s IsNot Me).Count() = 0 Then
                    Throw Application.Failure("Unable to set the Visible property of the Worksheet class")
                End If
                _visibility = v
                If v <> XlSheetVisibility.xlSheetVisible AndAlso Book.ActiveSheetObject Is Me Then
                    Book.ActiveSheetObject = NextVisible(Book.SheetList.IndexOf(Me) + 1)
                    If Book.App.ActiveWorkbook Is Book Then Book.App.SelectionObject = Book.ActiveSheetObject.SelectedRange
                End If
            End Set
        End Property

        ' ---- sizes in points ----

        Friend Function RowHeightOf(row As Integer) As Double
            Dim h As Double
            If RowHeights.TryGetValue(row, h) Then Return h
            Return DefaultRowHeight
        End Function

        Friend Function ColumnWidthOf(col As Integer) As Double
            Dim w As Double
            If ColumnWidths.TryGetValue(col, w) Then Return w
            Return DefaultColumnWidth
        End Function

        ''' <summary>A column width in characters as points: Calibri 11's 7-pixel digits plus 5 pixels of padding, 0.75 point a pixel.</summary>
        Friend Shared Function WidthToPoints(width As Double) As Double
            ' The width is always measured against fixed Calibri 11 digits, whatever the
            ' workbook's font. In Excel the width unit follows the font of the Normal style.
            If width <= 0 Then Return 0
            Dim pixels As Double = If(width < 1, Math.Truncate(width * 12 + 0.5), Math.Truncate(width * 7 + 5 + 0.5))
            Return pixels * 0.75
        End Function

        ''' <summary>Distance in points from the sheet's top edge to the top of the row.</summary>
        Friend Function TopOf(row As Integer) As Double
            Dim total As Double = (row - 1) * DefaultRowHeight
            For Each kv In RowHeights
                If kv.Key < row Then total += kv.Value - DefaultRowHeight
            Next
            Return total
        End Function

        ''' <summary>Distance in points from the sheet's left edge to the left of the column.</summary>
        Friend Function LeftOf(col As Integer) As Double
            Dim total As Double = (col - 1) * WidthToPoints(DefaultColumnWidth)
            For Each kv In ColumnWidths
                If kv.Key < col Then total += WidthToPoints(kv.Value) - WidthToPoints(DefaultColumnWidth)
            Next
            Return total
        End Function

        ' ---- structure changes ----

        ''' <summary>Deletes the rows from row1 to row2 (within columns col1..col2), moving the cells below up.</summary>
        Friend Sub DeleteRows(row1 As Integer, row2 As Integer, col1 As Integer, col2 As Integer)
            Dim n As Integer = row2 - row1 + 1
            Dim entire As Boolean = col1 = 1 AndAlso col2 = MaxColumns
            Dim cells = AllCells().Where(Function(kv) kv.Key.Col1 >= col1 AndAlso kv.Key.Col1 <= col2 AndAlso kv.Key.Row1 >= row1).
                                   OrderBy(Function(kv) kv.Key.Row1).ToList()
            For Each kv In cells
                If kv.Key.Row1 <= row2 Then RemoveCell(kv.Key.Row1, kv.Key.Col1)
            Next
            For Each kv In cells
                If kv.Key.Row1 > row2 Then MoveCell(kv.Key.Row1, kv.Key.Col1, kv.Key.Row1 - n, kv.Key.Col1)
            Next
            ShiftStyles(Function(r, c) If(c < col1 OrElse c > col2 OrElse r < row1, Tuple.Create(r, c),
                                          If(r <= row2, Nothing, Tuple.Create(r - n, c))))
            If entire Then
                Dim heights = RowHeights.ToList()
                RowHeights.Clear()
                For Each kv In heights
                    If kv.Key < row1 Then
                        RowHeights(kv.Key) = kv.Value
                    ElseIf kv.Key > row2 Then
                        RowHeights(kv.Key - n) = kv.Value
                    End If
                Next
            End If
            For i As Integer = Merges.Count - 1 To 0 Step -1
                Dim m As Area = Merges(i)
                If m.Col2 < col1 OrElse m.Col1 > col2 OrElse m.Row2 < row1 Then Continue For
                If m.Row1 > row2 AndAlso m.Col1 >= col1 AndAlso m.Col2 <= col2 Then
                    Merges(i) = New Area(m.Row1 - n, m.Col1, m.Row2 - n, m.Col2)
                Else
                    Merges.RemoveAt(i)
                End If
            Next
            Touch()
        End Sub

        Private Sub ShiftStyles(move As Func(Of Integer, Integer, Tuple(Of Integer, Integer)))
            If Styles.Count = 0 Then Return
            Dim old = Styles.ToList()
            Styles.Clear()
            For Each kv In old
                Dim target = move(kv.Key.Item1, kv.Key.Item2)
                If target IsNot Nothing Then Styles(target) = kv.Value
            Next
        End Sub

        ''' <summary>The merged area that holds the cell, if any.</summary>
        Friend Function MergeAreaOf(row As Integer, col As Integer) As Area?
            For Each m In Merges
                If row >= m.Row1 AndAlso row <= m.Row2 AndAlso col >= m.Col1 AndAlso col <= m.Col2 Then Return m
            Next
            Return Nothing
        End Function

        ' ---- saving ----

        ''' <summary>Writes the sheet's values, number formats, merges, sizes and visibility to a ClosedXML sheet.</summary>
        Friend Sub WriteTo(xl As IXLWorksheet)
            ' Only what the loops below write is saved, so the Styles names and the sheet's
            ' sparkline groups are left out. Excel's own save keeps both.
            For Each kv In AllCells()
                Dim r As Integer = kv.Key.Row1, c As Integer = kv.Key.Col1
                Dim cell As Cell = kv.Value
                Dim target As IXLCell = xl.Cell(r, c)
                Dim v As Object = CellValue(r, c)
                If TypeOf v Is Double Then
                    target.Value = CDbl(v)
                ElseIf TypeOf v Is String Then
                    Dim s As String = CStr(v)
                    If s.Length > 32767 Then s = s.Substring(0, 32767)
                    target.Value = s
                ElseIf TypeOf v Is Boolean Then
                    target.Value = CBool(v)
                ElseIf TypeOf v Is Date Then
                    target.Value = CDate(v)
                ElseIf TypeOf v Is ExcelError Then
                    target.Value = ToXLError(DirectCast(v, ExcelError))
                ElseIf v IsNot Nothing AndAlso IsNumeric(v) Then
                    target.Value = CDbl(v)
                End If
                If cell.NumberFormat IsNot Nothing AndAlso cell.NumberFormat <> "General" Then
                    target.Style.NumberFormat.Format = cell.NumberFormat
                ElseIf TypeOf v Is Date Then
                    target.Style.NumberFormat.Format = "yyyy-mm-dd hh:mm:ss"
                End If
            Next
            For Each m In Merges
                xl.Range(m.Row1, m.Col1, m.Row2, m.Col2).Merge()
            Next
            For Each kv In RowHeights
                xl.Row(kv.Key).Height = kv.Value
            Next
            For Each kv In ColumnWidths
                xl.Column(kv.Key).Width = kv.Value
            Next
            Select Case _visibility
                Case XlSheetVisibility.xlSheetHidden : xl.Visibility = XLWorksheetVisibility.Hidden
                Case XlSheetVisibility.xlSheetVeryHidden : xl.Visibility = XLWorksheetVisibility.VeryHidden
            End Select
        End Sub

        Private Shared Function ToXLError(e As ExcelError) As XLError
            If e Is ExcelError.Div0 Then Return XLError.DivisionByZero
            If e Is ExcelError.Value Then Return XLError.IncompatibleValue
            If e Is ExcelError.Num Then Return XLError.NumberInvalid
            If e Is ExcelError.Ref Then Return XLError.CellReference
            If e Is ExcelError.Name Then Return XLError.NameNotRecognized
            ' Every other ExcelError is written as #N/A, whereas Excel saves each error value as
            ' itself.
            Return XLError.NoValueAvailable
        End Function
    End Class

End Namespace
