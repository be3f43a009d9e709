' Adds three worksheets to the end of the active workbook, then lays out two of them as report
' templates: GradeCenter gets a title and fixed row and column sizes, and Correlation gets a
' title, sizes, and a colored two-row header of 17 feature columns grouped under four merged
' captions. All formatting goes through ActiveSheet, so each block depends on the Select call just
' before it. At the end, the elapsed run time is logged to a Data_info sheet, which must already
' exist, as must none of the three new sheet names.
Option Explicit On
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Drawing
Imports ExcelDna.Integration

Partial Module solrazoLATool


    Public Sub step_2_1_2_creatingsheet2()

        ' Captured first so the logged duration covers sheet creation and all formatting.
        Dim start_time As DateTime = DateTime.Now

        Dim SheetArrayCaption = New Object() {"Data_grades", "GradeCenter", "Correlation"}  'sheet name for LAtool

        Dim iheightsheet As Object()
        Dim iWidthsheet As Object()

        Dim isheetcount As Integer

        Dim newrow As Integer
        Dim newcol As Integer

        For isheetcount = 0 To UBound(SheetArrayCaption)
            ' Each new sheet is added after whatever sheet is last at that moment, since Count is
            ' re-read on every pass, so the three end up at the end of the workbook in array
            ' order; renaming to a name already in use raises an Excel error.
            Globals.Application.ActiveWorkbook.Worksheets.Add(, Globals.Application.ActiveWorkbook.Worksheets(Globals.Application.ActiveWorkbook.Worksheets.Count)).Name = SheetArrayCaption(isheetcount)
        Next

        ' Selecting makes GradeCenter the ActiveSheet, which every following ActiveSheet call
        ' formats until Correlation is selected.
        Globals.Application.Worksheets("GradeCenter").Select()


        ' Heights for rows 1 to 3; setting RowHeight through the column-A cell resizes the whole
        ' row.
        iheightsheet = New Object() {21, 15, 44.25}

        ' The array is zero-based and rows are one-based, so row n takes element n-1, for example
        ' row 3 gets 44.25.
        For newrow = 1 To UBound(iheightsheet) + 1


            Globals.Application.ActiveSheet.cells(newrow, 1).RowHeight = iheightsheet(newrow - 1)


        Next

        ' Widths for columns A to C, applied through row-1 cells the same way.
        iWidthsheet = New Object() {23.57, 18.81, 12.57}


        For newcol = 1 To UBound(iWidthsheet) + 1


            Globals.Application.ActiveSheet.cells(1, newcol).ColumnWidth = iWidthsheet(newcol - 1)


        Next

        With Globals.Application.ActiveSheet

            .Range("A1").value = "Marks and grades from Grade Center"

            .Range("A1").Font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleSingle
            .Range("A1").Font.size = 16

        End With

        'set up correlation data sheet




        Globals.Application.Worksheets("Correlation").Select()

        ' Heights for rows 1 to 5 of the Correlation sheet.
        iheightsheet = New Object() {21, 15, 15.57, 30, 15}

        For newrow = 1 To UBound(iheightsheet) + 1


            Globals.Application.ActiveSheet.cells(newrow, 1).RowHeight = iheightsheet(newrow - 1)


        Next

        iWidthsheet = New Object() {28.29, 11}


        For newcol = 1 To UBound(iWidthsheet) + 1


            Globals.Application.ActiveSheet.cells(1, newcol).ColumnWidth = iWidthsheet(newcol - 1)


        Next

        ' Columns 2 to 18, B through R, all get width 11, which also overwrites the width set for
        ' B just above.
        For i = 1 To 17

            Globals.Application.ActiveSheet.cells(1, i + 1).ColumnWidth = 11

        Next


        With Globals.Application.ActiveSheet

            .Range("A1").value = "Correlation between clicks on features and assessment grades"

            .Range("A1").Font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleSingle
            .Range("A1").Font.size = 16
            ' The merged spans are B–F (5 columns), G–J (4), K–O (5) and P–R (3), giving 17
            ' columns that line up with the 17 labels written to B4:R4.
            .range("B3:F3").merge() 'merge cell 
            .range("G3:J3").merge() 'merge cell 
            .range("K3:O3").merge() 'merge cell 
            .range("P3:R3").merge() 'merge cell 
            .range("B3").value = "Course-oriented"
            .range("G3").value = "Communication"
            .range("K3").value = "Tools"
            .range("P3").value = "Admin"
            .range("A4").value = "Grade Center Items"

            With .range("B3:P3")
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter

                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            End With


            With .range("B4:R4")

                ' New String(16) declares indices 0 to 16, so 17 elements; a one-dimensional array
                ' assigned to a single-row range fills one cell per column.
                .value = New String(16) {"Content", "Grade Center", "Groups", "Assignment", "Test/survey", "Announcement", "Email", "Message", "Discussion Forum", "Journals", "Blogs", "Wikis", "Turnitin Assignments", "Glossary", "Calendar", "Roster", "Contacts"}
            End With

            With .Range("A3:R4")

                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                ' Applied after the B3:P3 block, so the vertical alignment that remains on rows 3
                ' and 4 is top.
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
                .WrapText = True

            End With
        End With

        ' Each caption group and its labels share one theme accent lightened by TintAndShade; K–O
        ' and P–R both use Accent2 and differ only in tint.
        With Globals.Application.ActiveSheet.Range("B3:F4").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent1
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With
        With Globals.Application.ActiveSheet.Range("G3:J4").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent5
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With
        With Globals.Application.ActiveSheet.Range("K3:O4").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With

        With Globals.Application.ActiveSheet.Range("P3:R4").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With


        With Globals.Application.Worksheets("Data_info")

            ' CountA counts filled cells in column A, so with rows 1 to 4 filled the log goes to
            ' row 5; this holds only while column A has no gaps.
            Dim irowdatainfo As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim endtime As DateTime = DateTime.Now
            Dim timediff As TimeSpan = endtime - start_time
            ' The backslash escapes each colon in the custom TimeSpan format, giving hours,
            ' minutes and seconds beside the method's own name.
            .Range("A" & irowdatainfo & ":B" & irowdatainfo).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, timediff.ToString("hh\:mm\:ss")}


        End With


    End Sub


End Module
