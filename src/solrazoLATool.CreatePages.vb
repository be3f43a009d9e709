' Builds an empty report layout of headings, fills and borders. It appends seven worksheets,
' records the input folder name on the existing Data_info sheet, and then lays out the Overview
' dashboard and the Stud_Usage header rows. Almost every write goes through ActiveSheet or
' Selection, so each block depends on the Select call before it having made the right sheet
' active. The feature grouping (five course-oriented, four communication, five tool and three
' admin features) and its four fill colours appear on both sheets, and the two copies must be kept
' in step by hand. When the layout is done, the procedure appends its own run time as a row on
' Data_info.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ExcelDna

Partial Module solrazoLATool
    ''' <summary>
    ''' Takes no arguments and returns nothing. It needs an active workbook that already holds a
    ''' sheet named Data_info with a folder path in B2. None of the seven new sheet names may exist
    ''' yet, because Excel rejects a duplicate sheet name when the new sheet is renamed.
    ''' </summary>
    Private Sub step_1_1_2_createPages()
        '----------------------------------------------------------------
        'Add new worksheets and draw the LMS Usage, courseMember, courseUser table
        '----------------------------------------------------------------
        'get start time
        Dim startTime As DateTime = DateTime.Now
        '----------------------------------------------------------------
        'Add new worksheets
        '----------------------------------------------------------------
        Dim sheetNames As Object() = {"Overview", "Stud_Usage", "Data_userTable", "Data_accTable", "Data_courseMember", "Data_contentTable", "Data_Login"}
        ' Each Add places the new sheet after the current last sheet, so the seven sheets end up
        ' at the end of the workbook in the array's order. Add also makes each new sheet active,
        ' which is why Data_info has to be selected explicitly next.
        For i As Integer = 0 To UBound(sheetNames)
            'add new worksheet and rename it
            Globals.Application.ActiveWorkbook.Worksheets.Add(After:=Globals.Application.ActiveWorkbook.Worksheets(Globals.Application.ActiveWorkbook.Worksheets.Count)).Name = sheetNames(i)
        Next
        'draw the Data_info in the first sheet
        'Checkpoint - input folder path
        Globals.Application.Worksheets("Data_info").Select()
        ' Data_info is selected so that ActiveSheet in this block refers to it; without the
        ' Select, these writes would land on the last sheet added above.
        With Globals.Application.ActiveSheet
            ' Assigning a one-dimensional array to a one-row range writes one element per cell
            ' from left to right; the rows below use the same pattern.
            .Range("A1:B1").Value = {"Title", "Data"}
            '----------------------------------------------------------------
            'get foldername string, split again "\" and get UBound
            Dim pathStr As String = .Range("B2").Value
            ' UBound of the split array is the index of the last path segment. For example,
            ' "C:\in\course01" splits into three parts, so UBound is 2 and part 2 is "course01". A
            ' path without any backslash gives UBound 0 and the whole string.
            Dim pathSplitNo As Integer = UBound(Split(pathStr, "\"))
            '----------------------------------------------------------------
            .Range("A3:B3").Value = {"Folder name", Split(pathStr, "\")(pathSplitNo)}
            ' The Course ID label gets an empty value in B4; this procedure does not fill it.
            .Range("A4:B4").Value = {"Course ID", ""}
        End With
        '------------------------------------------------------------------------

        '----------------------------------------------------------------
        'go to the Overview sheet
        Globals.Application.Worksheets("Overview").Select()
        'adjust the row heights and column widths
        Dim pageHeightArr As Object() = {21, 15, 15.75, 15.75, 15, 13.5, 21.75, 15, 15, 15, 15, 15, 15, 15, 15, 15, 15, 45, 36, 19.25, 21.75, 18.5, 18.5, 15, 17.5, 36, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5, 17.5}
        ' Row i receives element i-1, so the 43 heights cover rows 1 to 43, exactly the depth of
        ' the bottom panels that end on row 43. Setting RowHeight on a single cell sets it for the
        ' whole row, so column 1 is enough.
        For i As Integer = 1 To UBound(pageHeightArr) + 1
            Globals.Application.ActiveSheet.cells(i, 1).RowHeight = pageHeightArr(i - 1)
        Next
        ' Fifteen widths cover columns A to O. The narrow 4.57 in column D is the gap between the
        ' left panels (A:C) and the right panels (E:N).
        Dim pageWidthArr As Object() = {19.71, 20.86, 21.29, 4.57, 23, 16, 24.57, 12.57, 9.57, 9.57, 10, 10, 10, 10, 10}
        For i As Integer = 1 To UBound(pageWidthArr) + 1
            Globals.Application.ActiveSheet.cells(1, i).ColumnWidth = pageWidthArr(i - 1)
        Next
        ' Overview is now the active sheet, so every range in this block belongs to it.
        With Globals.Application.ActiveSheet
            '-----------------------------------------------------------
            'draw the Dashboard Overview part
            .Range("A1").value = "Dashboard - Overview"
            ' The underline and 16-point size apply only to the title cell A1.
            .Range("A1").Font.Underline = Excel.XlUnderlineStyle.xlUnderlineStyleSingle
            .Range("A1").Font.size = 16
            '-----------------------------------------------------------
            'set cell A4 value to "Period:"
            .Range("A4").Value = "Period:"
            ' The From/To labels sit above B4:C4, which stay empty here. The grey block A3:C4
            ' formatted below frames this period box.
            .Range("B3:C3").Value = {"From", "To"}
            '-----------------------------------------------------------
            .Range("E3").Value = "Total Student Enrollment in LMS course"
            ' The text goes into E3 before the merge. Merging keeps only the upper-left value, and
            ' E4 is empty, so nothing is lost.
            .Range("E3:E4").Merge()
            '-----------------------------------------------------------
            .Range("F3:F4").Merge()
            '-----------------------------------------------------------
            .Range("A7").Value = "% of student who has logged in within the period"
            ' The bold is applied to A7 before the merge, and the size is then set on the whole
            ' merged A7:C7, so the title spans the three left-panel columns.
            .Range("A7").Font.Bold = True
            .Range("A7:C7").Merge()
            .Range("A7:C7").Font.size = 16
            '-----------------------------------------------------------
            .Range("E7").Value = "Total Course login over the period"
            .Range("E7").Font.Bold = True
            ' E7:N7 spans the ten right-panel columns, mirroring the A:C title on the left.
            .Range("E7:N7").Merge()
            .Range("E7:N7").Font.size = 16
            '-----------------------------------------------------------
            .Range("A21").Value = "Course materials in content area"
            ' The left bottom panel title on row 21 uses the same bold, merge and 16-point pattern
            ' as row 7.
            .Range("A21").Font.Bold = True
            .Range("A21:C21").Merge()
            .Range("A21:C21").Font.size = 16
            '-----------------------------------------------------------
            .Range("E21").Value = "Feature Usage"
            .Range("E21").Font.Bold = True
            .Range("E21:N21").Merge()
            .Range("E21:N21").Font.size = 16
            '-----------------------------------------------------------
            .Range("A22").Value = "Top 10 materials in content area with highest click during the period"
            ' The caption is merged over rows 22 and 23, each 18.5 high, and wrapped, giving the
            ' long sentence two rows of space.
            .Range("A22:C23").Merge()
            .Range("A22").WrapText = True
            '-----------------------------------------------------------
            .Range("E22").Value = "This table shows the percentage of students accessing a feature at least once. The mean, standard deviation and percentiles for clicks for different features are also shown."
            ' The right caption is merged across E:N and over two rows, so its wrapped text has
            ' ten columns of width.
            .Range("E22:N23").Merge()
            .Range("E22").WrapText = True
            '-----------------------------------------------------------
            'setting Range("A3:C4").Interior
            With .Range("A3:C4").Interior
                .pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                ' A TintAndShade of about -0.15 darkens the first background theme colour by
                ' roughly 15 percent, giving a light grey. The feature table headers F26:N26 and
                ' H25:N25 reuse the same grey.
                .TintAndShade = -0.149998474074526
                .PatternTintAndShade = 0
            End With
            ' Inside borders only draw the lines between cells of the block, so the grey period
            ' box is divided in the background colour without touching its outer edge.
            With .Range("A3:C4").Borders(XlBordersIndex.xlInsideVertical)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
            With .Range("A3:C4").Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
            With .Range("E3:F4").Interior
                .pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = -0.149998474074526
                .PatternTintAndShade = 0
            End With
            ' E3:F4 gets the same grey fill and inner lines. Because E3:E4 and F3:F4 are each
            ' merged, only the vertical line between E and F is visible.
            With .Range("E3:F4").Borders(XlBordersIndex.xlInsideVertical)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
            With .Range("E3:F4").Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With

            '-----------------------------------------------------------
            'setting horizontalAlignment
            'A19:C19
            .Range("A19:C19").Merge()
            ' A19:C19 is merged, top-left aligned and wrapped. Row 19 is 36 high, which leaves
            ' room for two lines of text.
            With .Range("A19:C19")
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
                .WrapText = True
            End With
            'A22
            With .Range("A22")
                ' The merged captions in A22 and E22 are pinned to the top left, so their wrapped
                ' text starts at the top of the two-row area.
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
            End With
            'E22
            With .Range("E22")
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
            End With
            'B3:C4
            With .Range("B3:C4")
                ' B3:C4 holds the From/To labels and the two empty period cells; it is centred and
                ' not wrapped.
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .WrapText = False
            End With
            'E3
            With .Range("E3")
                ' E3 wraps because its long label must fit in column E, which is 23 wide, across
                ' the merged rows 3 and 4.
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .WrapText = True
                ' Removes any underline and sets the font to the theme text colour, so these cells
                ' do not inherit other formatting.
                .font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleNone
                .font.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorLight1
            End With
            'F3:
            With .Range("F3")
                ' F3 is the merged F3:F4 cell next to the enrollment label; it is centred and left
                ' without a value here.
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .WrapText = False
                .font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleNone
                .font.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorLight1
            End With
            'A3:C4
            With .Range("A3:C4")
                .font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleNone
                .font.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorLight1
            End With
            '-----------------------------------------------------------
            'set Interior of A8:C18 ; E8:N19
            .Range("A8:C18").Select()
            ' The fill is set through Selection, which is valid only because Overview is the
            ' active sheet. A TintAndShade of 0 gives the plain background colour rather than the
            ' grey used for header blocks.
            With Globals.Application.Selection
                .Interior.Pattern = ClassConstant.XlPattern.xlPatternSolid
                .Interior.PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .Interior.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1 'set to white
                .Interior.TintAndShade = 0
                .Interior.PatternTintAndShade = 0
            End With
            '-----------------------------------------------------------
            .Range("A8:A9").Select()
            ' A8:A9 is aligned top-left and unwrapped, then merged and set to 24 points, giving
            ' one large cell at the top of the left panel.
            With Globals.Application.Selection
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
                .WrapText = False
                .Orientation = 0
                .AddIndent = False
                .IndentLevel = 0
                .ShrinkToFit = False
                .ReadingOrder = ClassConstant.UnclassifiedConstants.xlContext
                ' The merge comes after the alignment settings, and the resulting merged cell
                ' keeps them.
                .Merge()
                .Font.Size = 24
            End With
            '-----------------------------------------------------------
            'setting Range("E8:N19").Interior
            .Range("E8:N19").Select()
            ' The right panel body E8:N19 gets the same plain background fill as the left body.
            With Globals.Application.Selection
                .Interior.Pattern = ClassConstant.XlPattern.xlPatternSolid
                .Interior.PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .Interior.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .Interior.TintAndShade = 0
                .Interior.PatternTintAndShade = 0
            End With
        End With

        ''2015-08-17 Here comes the function to draw border to range("A7:C7") in page Overview
        drawBorder("A7:C7")
        ''2015-08-18 this is used to print the eight border-list of range("A8:C19")
        drawBorder("A8:C19")
        ''2015-08-18 this is used to print the Five border-list of range("E7:N7")
        drawBorder("E7:N7")
        ''2015-08-21 this one is used to check tableGo
        drawBorder("E8:N19")
        ''2015-08-21 draw the A21:C21 
        drawBorder("A21:C21")
        ''2015-08-26 draw the A22:C43 E21:N43
        drawBorder("A22:C43")
        ' The ranges passed to drawBorder are the title rows (7 and 21) and the bodies (rows 8 to
        ' 19 and 22 to 43) of the left and right halves laid out above.
        drawBorder("E21:N21")
        drawBorder("E22:N43")
        '----------------------------------------------------------------
        'add border to the A22:C43
        With Globals.Application.ActiveSheet.Range("A22:C43")
            'inside vertical border
            With .Borders(XlBordersIndex.xlInsideVertical)
                ' Besides the drawBorder call for this range, A22:C43 gets inside grid lines in
                ' the background colour, so every row and column of the content panel is
                ' separated.
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
            'inside horizontal border
            With .Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
        End With
        '-----------------------------------------------------------
        'draw the Count of student in different feature part
        Globals.Application.ActiveSheet.Range("F26").value = "Feature"
        ' F26 is the column heading. Rows 27 to 43 list 17 features in the same order as the
        ' Stud_Usage header C4:S4, where Turnitin is labelled "Turnitin Assignments".
        Globals.Application.ActiveSheet.Range("F27").value = "Content"
        Globals.Application.ActiveSheet.Range("F28").value = "Grade Center"
        Globals.Application.ActiveSheet.Range("F29").value = "Groups"
        Globals.Application.ActiveSheet.Range("F30").value = "Assignment"
        Globals.Application.ActiveSheet.Range("F31").value = "Test/survey"
        Globals.Application.ActiveSheet.Range("F32").value = "Announcement"
        Globals.Application.ActiveSheet.Range("F33").value = "Email"
        Globals.Application.ActiveSheet.Range("F34").value = "Message"
        Globals.Application.ActiveSheet.Range("F35").value = "Discussion Forum"
        Globals.Application.ActiveSheet.Range("F36").value = "Journals"
        Globals.Application.ActiveSheet.Range("F37").value = "Blogs"
        Globals.Application.ActiveSheet.Range("F38").value = "Wikis"
        Globals.Application.ActiveSheet.Range("F39").value = "Turnitin"
        Globals.Application.ActiveSheet.Range("F40").value = "Glossary"
        Globals.Application.ActiveSheet.Range("F41").value = "Calendar"
        Globals.Application.ActiveSheet.Range("F42").value = "Roster"
        Globals.Application.ActiveSheet.Range("F43").value = "Contacts"
        '------------------------------------------------------------
        'draw two units in the Count of student in different feature part
        Globals.Application.ActiveSheet.Range("E27:E31").Merge()
        ' Each group label is merged down the rows of its features: 27 to 31 hold five, 32 to 35
        ' four, 36 to 40 five, and 41 to 43 three. These counts match C3:G3, H3:K3, L3:P3 and
        ' Q3:S3 on Stud_Usage.
        Globals.Application.ActiveSheet.Range("E27:E31").value = "Course-oriented"

        Globals.Application.ActiveSheet.Range("E32:E35").Merge()
        Globals.Application.ActiveSheet.Range("E32:E35").value = "Communication"

        Globals.Application.ActiveSheet.Range("E36:E40").Merge()
        Globals.Application.ActiveSheet.Range("E36:E40").value = "Tools"

        Globals.Application.ActiveSheet.Range("E41:E43").Merge()
        Globals.Application.ActiveSheet.Range("E41:E43").value = "Admin"
        '------------------------------------------------------------
        'set the font to center
        With Globals.Application.ActiveSheet.Range("E27:E43")
            ' Centres the four merged group labels both ways within their tall cells.
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
        End With
        '------------------------------------------------------------
        Globals.Application.ActiveSheet.Range("G26").value = "% of Students who have accessed the feature"
        ' G26 heads the percentage column, and H26:N26 head the seven click statistics that the
        ' merged H25:N25 label groups together.
        Globals.Application.ActiveSheet.Range("H26").value = "Mean"
        Globals.Application.ActiveSheet.Range("I26").value = "SD"
        Globals.Application.ActiveSheet.Range("J26").value = "Median"
        Globals.Application.ActiveSheet.Range("K26").value = "5th percentile"
        Globals.Application.ActiveSheet.Range("L26").value = "25th percentile"
        Globals.Application.ActiveSheet.Range("M26").value = "75th percentile"
        Globals.Application.ActiveSheet.Range("N26").value = "95th percentile"
        '------------------------------------------------------------
        With Globals.Application.ActiveSheet.Range("H25:N25")
            ' H25:N25 covers exactly the seven statistic columns. G is left out because its figure
            ' is a percentage of students, not a click count.
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlBottom
            .Merge()
        End With
        Globals.Application.ActiveSheet.Range("H25").value = "Number of clicks"
        '------------------------------------------------------------
        'Interior 
        With Globals.Application.ActiveSheet.Range("F26:N26,H25:N25").Interior
            ' The comma in the address makes a two-area range, so both header rows get the grey
            ' fill in one call.
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
            .TintAndShade = -0.149998474074526
            .PatternTintAndShade = 0
        End With
        'Range("E27:N31")
        With Globals.Application.ActiveSheet.Range("E27:N31").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            ' Each group's fill runs from E to N, so a feature's whole row shares the group
            ' colour. A positive TintAndShade lightens the accent colour toward white.
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent1
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With
        'Range("E32:E35") 
        With Globals.Application.ActiveSheet.Range("E32:N35").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent5
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With
        'Range("E36:E40")
        With Globals.Application.ActiveSheet.Range("E36:N40").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With
        'Range("E41:E43")
        With Globals.Application.ActiveSheet.Range("E41:N43").Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            ' Admin differs from Tools only by tint (0.6 against 0.8 of the same accent). The same
            ' four colour and tint pairs are repeated on the Stud_Usage group headings.
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With
        'set the header row of the feature table to center
        With Globals.Application.ActiveSheet.Range("F26:N26")
            ' The header row wraps its text; row 26 is 36 high, which leaves room for the long
            ' percentage heading.
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .WrapText = True
        End With
        'set the column feature
        With Globals.Application.ActiveSheet.Range("F27:F43")
            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
        End With

        'Draw the inside table vertical and horizontal part here
        With Globals.Application.ActiveSheet.Range("E22:N43")
            'InsideVertical border
            With .Borders(XlBordersIndex.xlInsideVertical)
                ' Inside grid lines cover E22:N43, including the merged captions and group labels,
                ' whose interior lines merging hides.
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
            'InsideHorizontal border
            With .Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = XlBorderWeight.xlThin
            End With
        End With

        ''Set the student_usage page
        '----------------------------------------------------------------
        'go to the Stud_Usage sheet
        Globals.Application.Worksheets("Stud_Usage").Select()
        'adjust the row heights and column widths
        pageHeightArr = {21, 15, 15, 45}
        ' Stud_Usage gets four row heights. Row 4 is 45 high so the wrapped feature names in the
        ' header fit.
        For i As Integer = 1 To UBound(pageHeightArr) + 1
            Globals.Application.ActiveSheet.cells(i, 1).RowHeight = pageHeightArr(i - 1)
        Next
        ' Widths for A (User ID), B (User Name) and C; the loop below overwrites C with the same
        ' value.
        pageWidthArr = {23.57, 30, 12.43}
        For i As Integer = 1 To UBound(pageWidthArr) + 1
            Globals.Application.ActiveSheet.cells(1, i).ColumnWidth = pageWidthArr(i - 1)
        Next
        ' Cells(1, i + 2) runs from column C (3) to column S (19), giving all 17 feature columns
        ' one width.
        For i As Integer = 1 To 17
            Globals.Application.ActiveSheet.Cells(1, i + 2).ColumnWidth = 12.43
        Next
        With Globals.Application.ActiveSheet
            .Range("A1").value = "Student Usage on Blackboard features and course materials"
            .Range("A1").Font.Underline = Excel.XlUnderlineStyle.xlUnderlineStyleSingle
            .Range("A1").Font.size = 16

            ' The merges span the same group sizes as on Overview: C:G five, H:K four, L:P five
            ' and Q:S three columns. Only the upper-left cell of each merge gets a label.
            .range("C3:G3").merge()
            .range("H3:K3").merge()
            .range("L3:P3").merge()
            .range("Q3:S3").merge()
            .range("C3").value = "Course-oriented"
            .range("H3").value = "Communication"
            .range("L3").value = "Tools"
            .range("Q3").value = "Admin"
            ' The array holds 19 values for the 19 columns A to S, so adding a feature means
            ' widening this range, the merges above and the Overview table together.
            .range("A4:S4").value = {"User ID", "User Name", "Content", "Grade Center", "Groups", "Assignment", "Test/survey", "Announcement", "Email", "Message", "Discussion Forum", "Journals", "Blogs", "Wikis", "Turnitin Assignments", "Glossary", "Calendar", "Roster", "Contacts"}
            'make it align to center 
            With .Range("A3:S4")
                ' Top alignment with wrapping keeps the two header rows readable in the 12.43-wide
                ' feature columns.
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
                .WrapText = True
            End With
            'setting interlior
            With .Range("C3:G4").Interior
                ' Each group's header fill uses the same theme colour and tint as its rows in the
                ' Overview feature table.
                .Pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent1
                .TintAndShade = 0.799981688894314
                .PatternTintAndShade = 0
            End With
            'setting interlior
            With .Range("H3:K4").Interior
                .Pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent5
                .TintAndShade = 0.599993896298105
                .PatternTintAndShade = 0
            End With
            'setting interlior
            With .Range("L3:P4").Interior
                .Pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
                .TintAndShade = 0.799981688894314
                .PatternTintAndShade = 0
            End With
            'setting interlior
            With .Range("Q3:S4").Interior
                .Pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
                .TintAndShade = 0.599993896298105
                .PatternTintAndShade = 0
            End With
        End With
        '----------------------------------------------------------------------------------
        'log the elapsed time in the Data_info sheet
        Dim wsData_info As Object = Globals.Application.Worksheets("Data_info")
        'perform the action that row number + 1
        Dim rowNumberInt As Integer = Globals.Application.WorksheetFunction.CountA(wsData_info.range("A:A")) + 1

        'end time
        Dim endTime As DateTime = DateTime.Now
        ' Subtracting two DateTime values gives a TimeSpan. The custom format escapes the colons,
        ' so 75 seconds prints as 00:01:15. hh shows only the hours part (0 to 23), so a run of 25
        ' hours would show 01.
        Dim deltaTime = endTime - startTime
        ' The log row is the CountA of column A plus one, which is the next free row only while
        ' column A has no blanks above its last entry; with A1 to A4 filled, the row is 5. Column
        ' A gets the running method's name, so the log names this procedure without a hard-coded
        ' string.
        wsData_info.Range("A" & rowNumberInt & ":B" & rowNumberInt).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, deltaTime.ToString("hh\:mm\:ss")}
    End Sub
End Module
