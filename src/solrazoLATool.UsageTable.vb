' Builds usage columns for course content. Each content row that has an outcome becomes a new
' header column on the accumulation data sheet, and each data row gets a 1 in the column that
' matches its column E name. The matching topics are then added as headers on the student usage
' sheet, that block is shaded and bordered, and the run time is logged. Every range call goes
' through ActiveSheet, so each worksheet Select decides which sheet the following lines read and
' write; reordering these steps would point ranges at the wrong sheet.
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

#Region "Updating"

    ''' <summary>
    ''' Any error jumps to err_, which shows a message and ends the routine. Values already written
    ''' to the sheets stay in place.
    ''' </summary>
    Private Sub step_1_3_2_contentTable_usageTable()
        Dim startTime As Date = Date.Now

        'Error handling
        On Error GoTo err_

        Globals.Application.Worksheets("Data_contentTable").Select()

        'Get the number of content in the content table
        Dim maxRowContentTable% = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("A:A"))

        'Get the header of usage table, outcome table
        Dim usageTable_h(0, maxRowContentTable - 2) As Object 'header for usage table
        ' usageTable_h is kept 2-D with a single row so that only its last dimension grows under
        ' ReDim Preserve, the only dimension Preserve may resize.
        Dim usageCT(maxRowContentTable - 2) As Object
        Dim topic(maxRowContentTable - 2, 0) As Object
        Dim outcome(maxRowContentTable - 2, 0) As Object

        ' The loop below reads these arrays from index 1 in both dimensions, so array row r
        ' corresponds to sheet row r+1.
        outcome = rangeValueArray(Globals.Application.ActiveSheet.Range("C2", "C" & maxRowContentTable))
        topic = rangeValueArray(Globals.Application.ActiveSheet.Range("D2", "D" & maxRowContentTable))

        Dim countTemp% = 0
        Dim row%
        ' Rows with an empty outcome are skipped, so index k of usageCT and usageTable_h holds the
        ' k-th non-empty outcome and its topic. For example, outcomes "A", "", "B" in C2:C4 give
        ' usageCT = {A, B}.
        For row = 1 To UBound(outcome)
            If outcome(row, 1) <> "" Then
                'add header and add topic
                ReDim Preserve usageCT(countTemp)
                ReDim Preserve usageTable_h(0, countTemp)
                usageCT(countTemp) = outcome(row, 1)
                usageTable_h(0, countTemp) = topic(row, 1)
                countTemp += 1
            End If
        Next

        Globals.Application.Worksheets("Data_accTable").Select()

        'Put header to usage table
        Dim maxRowDataUsage% = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Range("A:A"))
        ' The new outcome columns start right after the filled header cells in row 1, assuming
        ' that header has no gaps. For example, 5 headers and 2 outcomes give CT1 = column 6 (F)
        ' and CTn = 1+5+1 = column 7 (G).
        Dim maxColDataUsage% = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Rows(1))
        Dim CT1$ = ColumnLetter(1 + maxColDataUsage)
        Dim CTn$ = ColumnLetter(1 + maxColDataUsage + UBound(usageCT))
        Globals.Application.ActiveSheet.Range(CT1 & "1", CTn & "1").value = usageCT

        'Write content name to usage table from A2

        Globals.Application.ActiveSheet.Range("A2").select()
        Dim usage(maxRowDataUsage - 2, UBound(usageCT)) As Object 'row 1 in excel is usage header from content table
        Dim row_usage% = 0
        Dim tempCTName_usage$ = ""
        Dim ctstate_usage$ = frm.Label1.Text
        Dim ctdot_usage$ = ""
        ' maxRowDataUsage counts column A including the header, so i = 0 to n-2 maps to sheet rows
        ' 2 to n.
        For i = 0 To maxRowDataUsage - 2
            row_usage = i + 1 + 1 'Row 0 for header ,row 1 or i=0 for name. set start at i=1
            tempCTName_usage = Globals.Application.ActiveSheet.Range("E" & row_usage).value

            ' A negative index is treated as no match. A matched name gets a 1 under the header at
            ' the same offset; rows with an empty or unmatched name stay unmarked.
            Dim arrayIndex% = returnPositionArray(usageCT, tempCTName_usage)
            If tempCTName_usage <> "" And arrayIndex >= 0 Then
                Dim tempCol2_usage$ = ColumnLetter(1 + maxColDataUsage + arrayIndex)
                Globals.Application.ActiveSheet.range(tempCol2_usage & row_usage).Value = 1
            End If

            'state of class
            Select Case i Mod 10
                Case 0
                    ctdot_usage = ""
                Case 1
                    ctdot_usage = "."
                Case 2
                    ctdot_usage = ".."
                Case 3
                    ctdot_usage = "..."
                Case 4
                    ctdot_usage = "...."
                Case 5
                    ctdot_usage = "....."
                Case 6
                    ctdot_usage = "......"
                Case 7
                    ctdot_usage = "......."
                Case 8
                    ctdot_usage = "........"
                Case 9
                    ctdot_usage = "........."
            End Select
            ' The label shows its pre-loop text plus 0 to 9 dots cycling with i Mod 10, so row i =
            ' 13 shows three dots. Update repaints the form so the change is visible while the
            ' loop runs.
            frm.Label1.Text = ctstate_usage & ctdot_usage
            frm.Update()
        Next

        'Write Usage table usage_
        'Merge
        Globals.Application.Worksheets("Stud_Usage").Select()
        Globals.Application.ActiveSheet.Range("A4").Select() 'Start from A4
        ' End(xlToRight) from A4 stops before the first blank in row 4, so the topics go just past
        ' the existing header block. A gap in row 4 would place them earlier and overwrite cells.
        Dim exColumnE% = Globals.Application.ActiveCell.End(XlDirection.xlToRight).Column
        Dim exRow% = Globals.Application.ActiveCell.Row
        Globals.Application.ActiveSheet.Range(ColumnLetter(1 + exColumnE) & exRow, ColumnLetter(1 + exColumnE + UBound(usageCT)) & exRow).value = usageTable_h
        ' Rows 3 and 4 over the new topic columns get the fill; row 3 later becomes the merged
        ' title above them.
        Globals.Application.ActiveSheet.Range(ColumnLetter(exColumnE + 1) & exRow - 1, ColumnLetter(1 + exColumnE + UBound(usageTable_h, 2)) & exRow).Select()

        With Globals.Application.Selection.Interior
            .pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = 10
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With

        ' Alignment and borders cover C3 through the last new column in row 4, spanning the
        ' existing header from column C as well as the new block.
        Globals.Application.ActiveSheet.Range("C3:" & ColumnLetter(1 + exColumnE + UBound(usageTable_h, 2)) & exRow).Select()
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

        ' Only row 3 over the new columns is merged. The title is written to its first cell, which
        ' holds the merged cell's value.
        Globals.Application.ActiveSheet.Range(ColumnLetter(exColumnE + 1) & exRow - 1, ColumnLetter(exColumnE + UBound(usageTable_h, 2) + 1) & exRow - 1).Merge()
        Globals.Application.ActiveSheet.Range(ColumnLetter(exColumnE + 1) & exRow - 1).Value = "Materials in content area"
        Globals.Application.ActiveSheet.Range(ColumnLetter(exColumnE + 1) & exRow - 1).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
        Globals.Application.ActiveSheet.Range(ColumnLetter(exColumnE + 1) & exRow - 1).VerticalAlignment = ClassConstant.UnclassifiedConstants.xlBottom
        ' RowHeight set through A4 applies to all of row 4 and gives the wrapped topic headers
        ' room.
        Globals.Application.ActiveSheet.Range("A4").RowHeight = 45


        'test run time
        With Globals.Application.Worksheets("Data_info")
            ' CountA + 1 is the next free row in column A, so each run appends one log line
            ' holding the method name and the elapsed time.
            Dim firstRow As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim afterTime = Date.Now
            Dim runTime = afterTime - startTime

            .Range("A" & firstRow & ":B" & firstRow).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, runTime.ToString("hh\:mm\:ss")}
        End With

        Exit Sub
' The message is the only sign of failure; callers are not told the step stopped early.
err_:   MsgBox("Problem occurred when loading course content information.", MsgBoxStyle.OkOnly, "Problem occurred")
    End Sub
#End Region

End Module
