' Builds the DiscussionForum report sheet. It counts posts, draws a line chart of posts per date
' from Data_df_bydate, and writes formula tables that link rows on the per-author and per-forum
' data sheets. It then passes the table sizes and two block addresses to setStyle_Discussion,
' formats the tables, and logs the run time to Data_info. Every ActiveSheet call depends on
' DiscussionForum staying active after the first Select. tempsub1 shows the current culture's name
' and list separator in message boxes.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module solrazoLATool
    Private Sub step_3_4_1_DF_print()
        Dim start_time As Date
        start_time = Date.Now()
        '============setting basic variables=========
        Globals.Application.Worksheets("DiscussionForum").Select()
        Dim top As Integer = 3
        ' With top = 3 this is cell C9, which counts the numeric cells in column O of
        ' Data_df_bypost.
        Globals.Application.ActiveSheet.range("C" & top + 6).value = "=COUNT(Data_df_bypost!O:O)"
        ' The number of dates read here sets how many rows the chart plots and how wide the two
        ' blocks given to setStyle_Discussion are.
        Dim dates As Integer = Globals.Application.Worksheets("Data_df_bydate").range("B6").value
        '===========================basic settings===========================
        '==================set position for the chart================================
        Globals.Application.ActiveSheet.Range("F" & top).select
        ' The Left/Top positions of F3 and K14, in points, mark the box that the chart fills.
        Dim sel_left As Integer = Globals.Application.Selection.Left
        Dim sel_top As Integer = Globals.Application.Selection.Top
        Globals.Application.ActiveSheet.Range("K" & top + 11).select
        Dim sel_right As Integer = Globals.Application.Selection.Left
        Dim sel_bottom As Integer = Globals.Application.Selection.Top
        ' Each edge is inset by 2 points, so the width and height are shrunk by 4 to keep a
        ' 2-point margin on both sides.
        Globals.Application.ActiveSheet.Shapes.AddChart(XlChartType.xlLineMarkers, sel_left + 2, sel_top + 2, sel_right - sel_left - 4, sel_bottom - sel_top - 4).select
        ' The source rows run from G2 to H(dates + 2), with one series per column.
        Globals.Application.ActiveChart.SetSourceData(Globals.Application.Worksheets("Data_df_bydate").Range("G2: H" & dates + 2), XlRowCol.xlColumns)
        With Globals.Application.ActiveChart
            ' This renames the ChartObject that holds the chart, not the chart itself.
            .Parent.Name = "ADB_chart"
            .Legend.Delete()
        End With
        Dim chart_1_vaxis As Excel.Axis = Globals.Application.ActiveChart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary)
        chart_1_vaxis.HasTitle = True
        chart_1_vaxis.AxisTitle.Text = "Number of posts"
        '=============================================================table 1================================================================
        Dim author_post As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_df_byauthor").range("F:F")) - 1
        Dim forum_post As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_df_byforum").range("E:E")) - 1
        '================================================define the 2 arrays=======================================================================
        Dim author_array(0 To author_post - 1, 0 To 11) As Object
        Dim forum_array(0 To forum_post - 1, 0 To 4) As Object
        '================================================append to 2 arrays=========================================================================
        '=================author contri and replies part==========================
        For i_array = 0 To author_post - 1
            ' Array row i links to source row i + 2 and is written to sheet row i + 17, so the
            ' first author reads row 2 into row 17.
            author_array(i_array, 0) = "=Data_df_byauthor!N" & i_array + 2
            author_array(i_array, 1) = "=Data_df_byauthor!P" & i_array + 2
            author_array(i_array, 2) = "=Data_df_byauthor!Q" & i_array + 2
            author_array(i_array, 3) = "=Data_df_byauthor!V" & i_array + 2
            author_array(i_array, 4) = "=Data_df_byauthor!R" & i_array + 2
            ' Columns F and G of each author row are cleared.
            author_array(i_array, 5) = ""
            author_array(i_array, 6) = ""
            author_array(i_array, 7) = "=IF(Data_df_byauthor!S" & i_array + 2 & "=0,""""," & "Data_df_byauthor!S" & i_array + 2 & ")"
            author_array(i_array, 8) = "=IF(Data_df_byauthor!T" & i_array + 2 & "=0,""""," & "Data_df_byauthor!T" & i_array + 2 & ")"
            ' Column J is blank when I (date of last post) on the same sheet row is blank, otherwise
            ' C10 minus I. That row is i_array + 14 + top, so the first author row checks I17.
            author_array(i_array, 9) = "=IF(I" & i_array + 14 + top & "="""",""""," & "$C$" & top + 7 & "-I" & i_array + 14 + top & ")"
            author_array(i_array, 10) = "=Data_df_byauthor!AH" & i_array + 2
            author_array(i_array, 11) = "=Data_df_byauthor!AI" & i_array + 2
        Next
        ' A single assignment of the 2-D array writes every formula at once. The target
        ' A17:L(author_post + 16) has the same shape as the array.
        Globals.Application.ActiveSheet.range("A" & (14 + top) & ":" & "L" & author_post + 14 + top - 1).value = author_array
        '=================forum contri and replies part==========================
        For f_array = 0 To forum_post - 1
            forum_array(f_array, 0) = "=Data_df_byforum!M" & f_array + 2
            forum_array(f_array, 1) = "=Data_df_byforum!O" & f_array + 2
            ' Column P is blank when the source value is 0, for the same reason as columns H and
            ' I.
            forum_array(f_array, 2) = "=IF(Data_df_byforum!P" & f_array + 2 & "=0,""""," & "Data_df_byforum!P" & f_array + 2 & ")"
            ' Column Q is blank when P on the same row is blank, otherwise it is C10 minus P, like
            ' column J for authors.
            forum_array(f_array, 3) = "=IF(P" & f_array + 14 + top & "="""",""""," & "$C$" & top + 7 & "-P" & f_array + 14 + top & ")"
            forum_array(f_array, 4) = "=Data_df_byforum!N" & f_array + 2
        Next
        Globals.Application.ActiveSheet.range("N" & (14 + top) & ":" & "R" & forum_post + 14 + top - 1).value = forum_array
        '======================================================start to create graphs for the first time===========================================================
        Dim datesheets_column As Integer = Globals.Application.ActiveSheet.range("AK" & top).column
        ' posts_block spans dates + 1 columns starting at AK (column 37), and words_block starts
        ' one blank column after it. With dates = 30, posts_block covers columns 37 to 67 and
        ' words_block covers columns 69 to 99. Both span rows top - 1 to author_post + top - 2.
        Dim posts_block As String = ColumnLetter(datesheets_column) & top - 1 & ":" & ColumnLetter(datesheets_column + dates) & author_post + top - 2
        Dim words_block As String = ColumnLetter(datesheets_column + dates + 2) & top - 1 & ":" & ColumnLetter(datesheets_column + dates + dates + 2) & author_post + top - 2
        setStyle_Discussion(author_post, forum_post, posts_block, words_block, top)
        '=================================================setting cell format===============================
        With Globals.Application.ActiveSheet
            .Range("H" & (14 + top) & ":" & "I" & 14 + top - 1 + author_post).NumberFormat = "yyyy-mm-dd"
            .Range("A" & (14 + top) & ":" & "A" & 14 + top - 1 + author_post).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .Range("J" & (14 + top) & ":" & "J" & 14 + top - 1 + author_post).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .Range("Q" & (14 + top) & ":" & "Q" & forum_post + 14 + top - 1).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .Range("P" & (14 + top) & ":" & "R" & forum_post + 14 + top - 1).HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            .Range("P" & (14 + top) & ":" & "P" & forum_post + 14 + top - 1).NumberFormat = "yyyy-mm-dd"
        End With
        '================updating infos================
        With Globals.Application.Worksheets("Data_info")
            ' This is the first empty row of Data_info, found by counting non-blank cells in
            ' column A, so it assumes that column has no gaps.
            Dim next_row As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim end_time As Date = Date.Now()
            Dim period As TimeSpan = end_time - start_time
            ' The log records the method name and the elapsed time. The colons are escaped because
            ' TimeSpan custom formats need that, and "hh" shows only the hours part, dropping
            ' whole days.
            .Range("A" & next_row & ":B" & next_row).Value = New String() {Reflection.MethodBase.GetCurrentMethod().Name, period.ToString("hh\:mm\:ss")}
        End With
    End Sub

    ''' <summary>
    ''' Shows two message boxes: the current culture's name, then its list separator.
    ''' </summary>
    Public Sub tempsub1()
        Dim temp_culture = Globalization.CultureInfo.CurrentCulture
        MsgBox(temp_culture.Name)
        MsgBox(temp_culture.TextInfo.ListSeparator)
    End Sub

End Module
