' Builds a correlation table on the Correlation sheet, pairing each grade column of GradeCenter
' with each of 17 usage columns of Stud_Usage, then formats it and logs its run time. Grade
' headers come from row 3 of GradeCenter starting at column C, and the user count from
' Data_userTable sets the length of every formula range. One CORREL formula per pair is written
' from B5 onward and coloured on a -1 to 1 scale. All work goes through Select, ActiveSheet and
' Selection, so each formatting block acts on whatever the previous Select left selected, and the
' order of steps matters.
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel


Partial Module solrazoLATool

    Private Sub step_2_4_3_printCorrelation()
        ' The start time is taken first so the logged duration covers the whole build, formatting
        ' included.
        Dim timeStart As DateTime = DateTime.Now

        Dim matrix(,) As Object
        Dim xStartFrom As Integer
        Dim yStartFrom As Integer


        Globals.Application.Worksheets("GradeCenter").Select()
        xStartFrom = 3
        yStartFrom = 3
        Globals.Application.ActiveSheet.Cells(yStartFrom, xStartFrom).Select()
        ' Exits before touching the Correlation sheet when C3, the first grade header, is empty.
        If Globals.Application.ActiveSheet.Cells(yStartFrom, xStartFrom).Value = "" Then Exit Sub

        ' Counts the nonblank cells in row 3 and subtracts 2 for the cells assumed to be in
        ' columns A and B, so 5 filled cells give 3 grade headers.
        Dim numRec As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.rows(3)) - 2

        ' A single cell's Value comes back as a scalar, not an array, so the one-header case
        ' builds a 2-D array by hand. After ReDim(1,1) its upper bound in dimension 2 is 1, which
        ' matches the 1-based array that a multi-cell read returns.
        If numRec = 1 Then
            ReDim matrix(1, 1)
            matrix(1, 1) = Globals.Application.ActiveSheet.Range(ColumnLetter(xStartFrom) & yStartFrom).value
        Else
            ' Reads from C3 rightward to the last cell before the first blank, giving a 1-by-n
            ' array of header names indexed from 1.
            matrix = Globals.Application.ActiveSheet.Range(ColumnLetter(xStartFrom) & yStartFrom, Globals.Application.Selection.End(XlDirection.xlToRight)).value

        End If


        ' Subtracts the header row of Data_userTable column A. This count sets how many rows each
        ' CORREL range spans.
        numUser_UT = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").range("A:A")) - 1


        Globals.Application.Worksheets("Correlation").Select()
        Dim x As Integer = 2
        Dim y As Integer = 5
        Dim xUsage As Integer = 3
        Dim yUsage As Integer = 5

        ' Selecting A5 makes it the ActiveCell that the loop offsets from, so header i lands in
        ' column A, row 4+i.
        Globals.Application.ActiveSheet.Cells(y, 1).Select()

        ' Rows are indexed 0 to n-1, one per header, and line up with rows 5 onward of the target
        ' range.
        Dim valuesArray(UBound(matrix, 2) - 1, 17) As Object
        For i As Integer = 1 To UBound(matrix, 2)

            Globals.Application.ActiveCell.Offset(i - 1, 0).Value = matrix(1, i)

            For j As Integer = 1 To 17

                ' Usage column j+2 runs from C to S. With 30 users, j=1 gives Stud_Usage!C5:C34.
                Dim range_X As String = "Stud_Usage!" & ColumnLetter(j + 2) & yUsage & ":" & ColumnLetter(j + 2) & yUsage - 1 + numUser_UT
                ' Grade data starts one row below the header row. With 30 users, i=1 gives
                ' GradeCenter!C4:C33, the same length as the usage range, as CORREL needs.
                Dim range_Y As String = "GradeCenter!" & ColumnLetter(i + 2) & yStartFrom + 1 & ":" & ColumnLetter(i + 2) & yStartFrom + 1 - 1 + numUser_UT

                Dim tmpFormula As String = "CORREL(" & range_X & "," & range_Y & ")"
                ' IFERROR turns any CORREL error, such as a column with no variation, into an
                ' empty result. The doubled quotes produce "" in the formula text.
                valuesArray(i - 1, j - 1) = "=IFERROR(" & tmpFormula & ", """" )"
            Next
        Next

        ' Writes all formulas in one assignment, from B5 to column R (2-1+17=18) and row 4+n.
        ' Strings that begin with "=" become formulas.
        Globals.Application.ActiveSheet.Range(ColumnLetter(x) & y, ColumnLetter(x - 1 + 17) & y - 1 + UBound(matrix, 2)).value = valuesArray
        Globals.Application.ActiveSheet.Range(ColumnLetter(x) & y, ColumnLetter(x - 1 + 17) & y - 1 + UBound(matrix, 2)).Select()

        Globals.Application.Selection.NumberFormat = "0.000"
        With Globals.Application.Selection
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .WrapText = False
            .Orientation = 0
            .AddIndent = False
            .IndentLevel = 0
            .ShrinkToFit = False
            .ReadingOrder = ClassConstant.UnclassifiedConstants.xlContext
            .MergeCells = False
        End With


        ' SetFirstPriority moves the newly added scale, last in the collection, to index 1. That
        ' is why the next blocks address FormatConditions(1).
        Globals.Application.Selection.FormatConditions.AddColorScale(ColorScaleType:=3)
        Globals.Application.Selection.FormatConditions(Globals.Application.Selection.FormatConditions.Count).SetFirstPriority()
        ' The three stops are fixed at -1, 0 and 1 rather than the data's min, mid and max, so
        ' colours are comparable between runs. The middle stop uses the light theme colour.
        With Globals.Application.Selection.FormatConditions(1).ColorScaleCriteria(1)
            .Type = ClassConstant.XlConditionValueTypes.xlConditionValueNumber
            .Value = -1
            With .FormatColor
                .Color = 7039480
                .TintAndShade = 0
            End With
        End With

        With Globals.Application.Selection.FormatConditions(1).ColorScaleCriteria(2)
            .Type = ClassConstant.XlConditionValueTypes.xlConditionValueNumber
            .Value = 0
            With .FormatColor
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
            End With
        End With

        With Globals.Application.Selection.FormatConditions(1).ColorScaleCriteria(3)
            .Type = ClassConstant.XlConditionValueTypes.xlConditionValueNumber
            .Value = 1
            With .FormatColor
                .Color = 8109667
                .TintAndShade = 0
            End With
        End With


        ' A4, the corner above the row labels, gets the same darkened fill as the label column
        ' shaded below.
        Globals.Application.ActiveSheet.Range("A4").Select()
        With Globals.Application.Selection.Interior
            .pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = -0.149998474074526
            .PatternTintAndShade = 0
        End With
        Globals.Application.ActiveSheet.Range(ColumnLetter(x - 1) & y, ColumnLetter(x - 1) & y - 1 + UBound(matrix, 2)).Select()

        With Globals.Application.Selection
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlBottom
            .WrapText = False
            .Orientation = 0
            .AddIndent = False
            .IndentLevel = 0
            .ShrinkToFit = False
            .ReadingOrder = ClassConstant.UnclassifiedConstants.xlContext
            .MergeCells = False
        End With

        With Globals.Application.Selection.Interior
            .pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = -0.149998474074526
            .PatternTintAndShade = 0
        End With


        ' Draws a thin grid from A3 to the last formula cell, covering header rows 3 and 4, and
        ' clears any diagonal lines.
        Globals.Application.ActiveSheet.Range("A3", ColumnLetter(x - 1 + 17) & y - 1 + UBound(matrix, 2)).Select()
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With
        With Globals.Application.Selection.Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
        End With


        Globals.Application.ActiveSheet.Range("A1").select()

        ' Finding the next free log row assumes column A of Data_info is filled without gaps from
        ' row 1. With 4 entries, it writes to row 5.
        Dim numRecord2 As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_info").range("A:A")) + 1
        Dim timeEnd As Date = DateTime.Now
        Dim interval As TimeSpan = timeEnd - timeStart
        ' Logs this method's name with the elapsed time, so 65 seconds is written as 00:01:05.
        Globals.Application.Worksheets("Data_info").Range("A" & numRecord2 & ":B" & numRecord2).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, interval.ToString("hh\:mm\:ss")}

    End Sub


End Module
