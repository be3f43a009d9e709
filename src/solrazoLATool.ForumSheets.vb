' Adds six analysis sheets to the end of the active workbook, then lays out "DiscussionForum", the
' last of them, as an overview template. The template has row heights, column widths, labels for
' the period and summary cells, and two bordered header rows: an author table in A16:L16 and a
' forum table in N16:R16. Only labels and formatting are written; no data rows are filled here.
' The layout steps work through ActiveSheet, so selecting DiscussionForum must come before them.
' Finally a row is appended to the existing "Data_info" sheet, recording this routine's name and
' how long it ran.
Imports LAtool2_3.ClassConstant
Imports LAtool2_3.ClassConstant.UnclassifiedConstants
Imports LAtool2_3.ClassString
Imports LAtool2_3.ClassSub
Imports LAtool2_3.Module1
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel.XlBordersIndex
Imports Microsoft.Office.Interop.Excel.XlBorderWeight
Imports Microsoft.Office.Interop.Excel.XlLineStyle
Imports Microsoft.Office.Interop.Excel.XlUnderlineStyle

Partial Module solrazoLATool

    ''' <summary>
    ''' Meant to run once per workbook. Adding a sheet and then naming it raises an error when a
    ''' sheet of that name already exists, so a second run stops partway through the loop.
    ''' </summary>
    Sub step_3_1_2_creatingsheet3()
        ' Captured before any sheet is added, so the duration logged at the end covers both sheet
        ' creation and formatting.
        Dim startTime As DateTime = DateTime.Now
        ' The array order sets the tab order. Each sheet is placed after the current last sheet,
        ' so the tabs appear left to right as listed, with DiscussionForum last.
        Dim ss As Object() = {"Data_df_byforum", "Data_df_bypost", "Data_df_bydate", "Data_df_byauthor", "Data_group", "DiscussionForum"}
        Dim hh As Object()
        Dim ww As Object()
        Dim t As Integer
        Dim ii As Integer

        'create sheet for df
        For ii = 0 To UBound(ss)
            ' Worksheets.Count is read again on each pass, so every new sheet lands after the one
            ' added just before it.
            Application.ActiveWorkbook.Worksheets.Add(After:=Application.ActiveWorkbook.Worksheets(Application.ActiveWorkbook.Worksheets.Count)).Name = ss(ii)
        Next
        ' Makes DiscussionForum the ActiveSheet. Every ActiveSheet reference below depends on this
        ' selection.
        Application.Worksheets("DiscussionForum").Select()
        ' change the geometry

        hh = {21, 15, 45.75}
        ' The index is shifted by one to map the zero-based array onto one-based rows. t runs from
        ' 1 to 3, so row 1 gets 21 points, row 2 gets 15 and row 3 gets 45.75.
        For t = 1 To UBound(hh) + 1
            Application.ActiveSheet.cells(t, 1).RowHeight = hh(t - 1)
        Next
        ' There are 19 widths, for columns A through S, using the same one-off shift. For example,
        ' column 13 (M) reads ww(12) = 8, a narrow gap between the author table ending at L and
        ' the forum table starting at N.
        ww = {15, 25, 25, 25, 25, 25, 25, 15, 15, 15, 25, 15, 8, 25, 15, 15, 15, 15, 15}
        For t = 1 To UBound(ww) + 1
            Application.ActiveSheet.cells(1, t).ColumnWidth = ww(t - 1)
        Next
        ' writing word
        With Application.ActiveSheet
            .Range("A1").value = "Discussion forum - Overview"
            .Range("A1").Font.Underline = xlUnderlineStyleSingle
            .Range("A1").Font.size = 16
            ' A one-dimensional array fills one row, so "From" goes to C4 and "To" to D4. These
            ' head the two period cells in row 5.
            .range("C4:D4").value = {"From", "To"}
            .range("B5").value = "Period:"

            ' B8:B10 is vertical, so each label is wrapped as a one-element row. A flat array
            ' assigned to a vertical range would repeat its first element down every cell.
            .range("B8:B10").value = {{"Forums:"}, {"Posts"}, {"Reference Date(Ref.date)"}}
            ' The twelve headings match the twelve columns A to L one for one. Changing the list
            ' without changing the range leaves #N/A in the extra cells or drops headings.
            .range("A16:L16").value = {"Rank (Top Authors)", "Forums", "Authors (User ID)", "No. of views", "No. of posts", _
                                     "Average word count per post each day", "No. of posts each day", "Day of First Post", _
                                     "Date of Last Post", "No. of days since last post (as of ref. date)", "Types of behaviours", "Types of Authors"}
            ' Five headings for the forum table in N to R. It shares row 16 with the author table,
            ' separated by the narrow column M.
            .range("N16:R16").value = {"Forum title", "No. of posts", "Date of Last Post", "No. of days since last post (as of ref. date)", "Number of unique users"}

            ' The block spanning the From/To labels and period cells gets a bold Dark2 fill. It
            ' also gets thin continuous Dark1 lines on every outer edge and between cells. The
            ' same style is repeated below for each labelled block.
            With .range("B4:D5")
                .Font.Bold = True
                .Interior.ThemeColor = XlThemeColor.xlThemeColorDark2
                With .Borders(xlEdgeLeft)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeTop)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeBottom)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeRight)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideVertical)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideHorizontal)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                .HorizontalAlignment = xlCenter
            End With
            ' The same block style is applied to the three labels in column B and their value
            ' cells in column C.
            With .range("B8:C10")
                .Font.Bold = True
                .Interior.ThemeColor = XlThemeColor.xlThemeColorDark2
                With .Borders(xlEdgeLeft)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeTop)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeBottom)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeRight)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideVertical)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideHorizontal)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                .HorizontalAlignment = xlCenter
            End With

            ' Besides the shared block style, the author header is top-aligned with text wrapping.
            ' This lets long headings break within the column widths set earlier instead of
            ' spilling into the next cell.
            With .range("A16:L16")
                .Font.Bold = True
                .Interior.ThemeColor = XlThemeColor.xlThemeColorDark2
                With .Borders(xlEdgeLeft)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeTop)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeBottom)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeRight)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideVertical)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideHorizontal)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                .HorizontalAlignment = xlCenter
                .VerticalAlignment = xlTop
                .WrapText = True
            End With
            ' The forum header row gets the same treatment as the author header so the two tables
            ' look alike.
            With .range("N16:R16")
                .Font.Bold = True
                .Interior.ThemeColor = XlThemeColor.xlThemeColorDark2
                With .Borders(xlEdgeLeft)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeTop)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeBottom)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeRight)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideVertical)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideHorizontal)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                .HorizontalAlignment = xlCenter
                .VerticalAlignment = xlTop
                .WrapText = True

            End With
            ' Applying a named cell style replaces the cell's font and other formatting with the
            ' style's own. That is why bold is set on these cells only after the styles are
            ' assigned.
            .Range("C5").style = "bad"
            .Range("D5").style = "bad"
            .Range("C10").style = "Input"
            .Range("C5:D5").Font.Bold = True
            .Range("C10").Font.Bold = True

            ' C10 is outlined again after its style is applied, because the style assignment
            ' replaces any borders the cell had from the B8:C10 block.
            With .range("C10")
                With .Borders(xlEdgeLeft)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeTop)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeBottom)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlEdgeRight)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideVertical)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
                With .Borders(xlInsideHorizontal)
                    .LineStyle = xlContinuous
                    .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                    .TintAndShade = 0
                    .Weight = xlThin
                End With
            End With
            .Range("B8:B10").HorizontalAlignment = xlCenter

        End With
        ' Data_info is not among the sheets created above. It must already exist in the active
        ' workbook, or this lookup fails.
        With Application.Worksheets("Data_info")
            ' CountA counts the non-empty cells in column A, and one more gives the next free row,
            ' as long as the column is filled from row 1 without gaps. With four rows already
            ' logged, ii becomes 5.
            ii = Application.WorksheetFunction.CountA(.range("A:A")) + 1
            ' The row holds this routine's name, obtained by reflection, and the elapsed TimeSpan.
            ' The colons in the format are escaped because custom TimeSpan formats require literal
            ' characters to be escaped. A run of 1 minute 5 seconds is written as "00:01:05". The
            ' hh field shows hours within a day only, so whole days are not shown.
            .Range("A" & ii & ":B" & ii).Value = {System.Reflection.MethodInfo.GetCurrentMethod.Name, (Date.Now - startTime).ToString("hh\:mm\:ss")}
        End With
    End Sub


End Module
