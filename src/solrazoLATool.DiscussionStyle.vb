Partial Module solrazoLATool

    ''' <summary>
    ''' Styles the two tables of the DiscussionForum sheet like their header rows (thin borders in
    ''' theme colour 1): the author table A:L and the forum table N:R, from row 14 + top, with
    ''' author_post and forum_post rows. posts_block and words_block are Data_df_byauthor's
    ''' posts-per-day and average-words-per-day blocks, one row per author row here; they become
    ''' the line sparklines of G ("No. of posts each day") and F ("Average word count per post
    ''' each day"), one per author row. Works on the active sheet, so DiscussionForum stays active.
    ''' </summary>
    Private Sub setStyle_Discussion(ByVal author_post As Integer, ByVal forum_post As Integer, ByVal posts_block As String, ByVal words_block As String, ByVal top As Integer)
        ' A table with no rows would give a reversed range such as A17:L16, so it is left out.
        Dim tables As String() = {"", ""}
        If forum_post > 0 Then tables(1) = "N" & (14 + top) & ":R" & (14 + top + forum_post - 1)
        If author_post > 0 Then
            tables(0) = "A" & (14 + top) & ":L" & (14 + top + author_post - 1)
            With Globals.Application.ActiveSheet
                .Range("G" & (14 + top) & ":G" & (14 + top + author_post - 1)).SparklineGroups.Add(Type:=Microsoft.Office.Interop.Excel.XlSparkType.xlSparkLine, SourceData:="Data_df_byauthor!" & posts_block)
                .Range("F" & (14 + top) & ":F" & (14 + top + author_post - 1)).SparklineGroups.Add(Type:=Microsoft.Office.Interop.Excel.XlSparkType.xlSparkLine, SourceData:="Data_df_byauthor!" & words_block)
            End With
        End If

        Dim edges As Object() = {Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft, Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop,
                                 Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom, Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight,
                                 Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical, Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal}
        For Each table As String In tables
            If table = "" Then Continue For
            With Globals.Application.ActiveSheet.Range(table)
                For Each edge In edges
                    With .Borders(edge)
                        .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                        .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                        .TintAndShade = 0
                        .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
                    End With
                Next
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlTop
            End With
        Next
    End Sub

End Module
