Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool
    ''' <summary>
    ''' Reads content and material codes from Data_contentTable, appends the kept codes as headers
    ''' on Data_accTable, writes the materials block onto row 4 of Stud_Usage, formats it, and logs
    ''' the run time to Data_info.
    ''' </summary>
    Private Sub step_1_3_2_contentTable_usageTable_old()
        Dim startTime As DateTime = DateTime.Now
        ' Any error jumps to the message box, and whatever was already written to the sheets
        ' stays.
        On Error GoTo err_handle

        '''''get data of materials used by each content
        Globals.Application.Worksheets("Data_contentTable").Select()

        ' Counts the header too, so the data rows are 2 to cNum. For example, a header plus 5 rows
        ' gives cNum = 6 and indexes 0 to 4.
        Dim cNum As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("A:A"))

        Dim mats(0 To 0, 0 To cNum - 2) As Object '''''names of materials
        Dim knowledgeElements(0 To cNum - 2) As Object '''''names of contents
        Dim contentCodes(0 To cNum - 2, 0 To 0) As Object '''''''''''codes of contents
        '''''codes: to store name of content cells and material cells
        Dim codes(0 To cNum - 2, 0 To 0) As Object
        ' Value of a multi-cell range returns a 1-based 2-D array in place of the declared one, so
        ' the loop below starts at 1.
        codes = rangeValueArray(Globals.Application.ActiveSheet.Range("C2", "C" & cNum)) '''''column 1 to store codes of materials
        contentCodes = rangeValueArray(Globals.Application.ActiveSheet.Range("D2", "D" & cNum)) '''''column 1 to store codes of materials

        Dim cnt As Integer = 0 '''''number of new items
        '''''check columns of cells that have materials
        '''''get array of knowledgeElements, and array of mats
        For i As Integer = 1 To UBound(codes, 1)
            ' Rows with an empty code in column C are skipped, so cnt counts only kept rows and
            ' the arrays shrink to fit them.
            If codes(i, 1) <> "" Then
                '''''in case a cell has more than 1 materials,each 1 cell in 1 column, but check codes of knowledgeElements
                ReDim Preserve knowledgeElements(0 To cnt)
                ' mats stays one row high because ReDim Preserve can only resize the last
                ' dimension, and one row pastes across a single row of cells.
                ReDim Preserve mats(0 To 0, 0 To cnt)
                knowledgeElements(cnt) = codes(i, 1)
                mats(0, cnt) = contentCodes(i, 1)
                cnt += 1
            End If
        Next
        '''''get data of actual usage of materials by students
        Globals.Application.Worksheets("Data_accTable").Select()
        Dim rNum As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Range("A:A"))

        Dim sNum As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Rows(1))
        Dim newCode_col_a As String
        Dim newCode_col_b As String
        newCode_col_a = ColumnLetter(1 + sNum)
        ' New headers start after the last filled header. For example, 4 headers and 3 kept codes
        ' fill columns 5 to 7.
        newCode_col_b = ColumnLetter(1 + sNum + UBound(knowledgeElements, 1))
        Globals.Application.ActiveSheet.Range(newCode_col_a & "1", newCode_col_b & "1").value = knowledgeElements

        '''''get raw data of usage of student (studID,accessDate,materials used)
        Globals.Application.ActiveSheet.Range("A2").Select()

        '''''set temporary table to store usage table of each studID/accessDate
        Dim usage_tmp(0 To rNum - 2, 0 To UBound(knowledgeElements, 1)) As Object
        Dim ind As Integer = 0

        Dim oldCodes_tmp As String = ""
        ' The base label is kept once, so each pass replaces the dots instead of adding to them.
        Dim label_txt As String = frm.Label1.Text
        Dim txt_tmp As String = ""

        Dim pp As Integer
        '''''set transpose of material table
        ''''' use index of usage table for loop
        For g As Integer = 0 To rNum - 2
            '''''use new index for usage_tmp table
            For pp = 0 To UBound(knowledgeElements, 1)
                ind = g + 1 + 1
                '''''set old codes of material (codes of material col have 3 rows, therefore +1)
                oldCodes_tmp = ColumnLetter(1 + sNum + pp)
            Next

            ' Shows 0 to 9 dots, cycling every 10 rows.
            Select Case g Mod 10
                Case 0
                    txt_tmp = ""
                Case 1
                    txt_tmp = "."
                Case 2
                    txt_tmp = ".."
                Case 3
                    txt_tmp = "..."
                Case 4
                    txt_tmp = "...."
                Case 5
                    txt_tmp = "....."
                Case 6
                    txt_tmp = "......"
                Case 7
                    txt_tmp = "......."
                Case 8
                    txt_tmp = "........"
                Case 9
                    txt_tmp = "........."
            End Select
            frm.Label1.Text = label_txt & txt_tmp
            ' Repaints the form now, because this loop holds the UI thread.
            frm.Update()
        Next
        '''''paste to usage table
        Globals.Application.Worksheets("Stud_Usage").Select()
        Globals.Application.ActiveSheet.Range("A4").Select()

        ' lastCol is the column of the last filled cell to the right of A4, and headerRow is row
        ' 4. The block starts just right of lastCol.
        Dim lastCol As Integer = Globals.Application.ActiveCell.End(XlDirection.xlToRight).Column
        Dim headerRow As Integer = Globals.Application.ActiveCell.Row
        Globals.Application.ActiveSheet.Range(ColumnLetter(1 + lastCol) & headerRow, ColumnLetter(1 + lastCol + UBound(knowledgeElements, 1)) & headerRow).value = mats
        '''''set color
        Globals.Application.ActiveSheet.Range(ColumnLetter(lastCol + 1) & headerRow - 1, ColumnLetter(1 + lastCol + UBound(mats, 2)) & headerRow).Select()
        With Globals.Application.Selection.Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = 10
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With

        ' Wrap and borders cover rows 3 to 4 from column C to the end of the new block.
        Globals.Application.ActiveSheet.Range("C3:" & ColumnLetter(1 + lastCol + UBound(mats, 2)) & headerRow).Select()

        With Globals.Application.Selection
            .VerticalAlignment = XlVAlign.xlVAlignTop
            .WrapText = True
            .Orientation = 0
            .AddIndent = False
            .IndentLevel = 0
            .ShrinkToFit = False
            .ReadingOrder = ClassConstant.UnclassifiedConstants.xlContext
        End With

        Globals.Application.Selection.Borders(XlBordersIndex.xlDiagonalDown).LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        Globals.Application.Selection.Borders(XlBordersIndex.xlDiagonalUp).LineStyle = ClassConstant.UnclassifiedConstants.xlNone

        With Globals.Application.Selection.Borders(XlBordersIndex.xlEdgeLeft)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        With Globals.Application.Selection.Borders(XlBordersIndex.xlEdgeTop)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        With Globals.Application.Selection.Borders(XlBordersIndex.xlEdgeBottom)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        With Globals.Application.Selection.Borders(XlBordersIndex.xlEdgeRight)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        With Globals.Application.Selection.Borders(XlBordersIndex.xlInsideVertical)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        With Globals.Application.Selection.Borders(XlBordersIndex.xlInsideHorizontal)
            .LineStyle = XlLineStyle.xlContinuous
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = 0
            .Weight = XlBorderWeight.xlThin
        End With

        Globals.Application.ActiveSheet.Range(ColumnLetter(lastCol + 1) & headerRow - 1, ColumnLetter(lastCol + UBound(mats, 2) + 1) & headerRow - 1).Merge()
        Globals.Application.ActiveSheet.Range(ColumnLetter(lastCol + 1) & headerRow - 1).Value = "Materials in content area"
        Globals.Application.ActiveSheet.Range(ColumnLetter(lastCol + 1) & headerRow - 1).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
        Globals.Application.ActiveSheet.Range(ColumnLetter(lastCol + 1) & headerRow - 1).VerticalAlignment = ClassConstant.UnclassifiedConstants.xlBottom

        ' The tall row lets wrapped material names show.
        Globals.Application.ActiveSheet.Range("A4").RowHeight = 45

        With Globals.Application.Worksheets("Data_info")
            ' The next row after the count of filled cells in column A, which is the first empty
            ' row only if that column has no gaps.
            Dim infoRowval As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1

            Dim endTime As DateTime = DateTime.Now
            Dim runTime As TimeSpan = endTime - startTime

            ' hh is the hours part only, so days are dropped. For example, 75 seconds logs as
            ' 00:01:15.
            .Range("A" & infoRowval & ":B" & infoRowval).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, runTime.ToString("hh\:mm\:ss")}
        End With

        ' Keeps the normal path out of the error handler.
        Exit Sub
err_handle:
        MsgBox("Problem occurred when loading course content information.", , "Problem occurred")
        Exit Sub

    End Sub

End Module
