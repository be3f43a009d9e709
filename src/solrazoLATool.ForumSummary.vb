Partial Module solrazoLATool

    '20150702step_3_3_4_DF_byforum start
    Private Sub step_3_3_4_DF_byforum()
        Dim starttime As DateTime
        starttime = DateTime.Now

        '2015 10 18 discussion forum ids list by post
        Application.Worksheets("Data_df_byforum").select()
        ' Columns D to J label the forum-to-group table filled below, K is left blank as a gap,
        ' and L to P label a second per-forum table.
        Application.ActiveSheet.Range("D1:P1").Value = {"Conference ID", "Discussion forum ID", "Discussion forum title", _
                                            "Group ID", "Group title", "Number of students", "Forum Post count", "", _
                                            "Discussion forum ID", "Discussion forum title", "Number of students", "Forum Post count", "Last post date in the forum"}

        ' CountA minus 1 drops the header, so both counts assume columns A and E have no gaps
        ' below it.
        Dim df_count As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("A:A")) - 1
        Dim forum_count As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("E:E")) - 1

        Dim str_array(0 To df_count - 1, 1) As Object
        Dim forum_group_array(0 To forum_count - 1, 2) As Object
        ' Range.Value returns a 1-based array, so entry i matches sheet row i + 1, and the bounds
        ' declared above are replaced.
        str_array = Application.ActiveSheet.range("A2:B" & df_count + 1).value
        Dim i As Integer

        For i = 1 To df_count
            ' A forum with no group in column B gets "-", which the formulas below test for,
            ' instead of an empty cell that INDEX would turn into 0.
            If str_array(i, 2) Is Nothing Then
                Application.ActiveSheet.range("B" & (i + 1)).value = "-"
            End If
        Next i

        For i = 0 To forum_count - 1
            ' Column G looks up the forum ID in column D against the A:B pairs to get its group
            ' ID.
            forum_group_array(i, 0) = "=INDEX(B:B,MATCH(D" & (i + 2) & ",A:A,0))"
            ' Column H shows the group title from Data_group, falls back to the ID itself if the
            ' group is not listed, and passes "-" through.
            forum_group_array(i, 1) = Replace("=IF(G##<>""-"",IF(ISNA(INDEX(Data_group!B:B,MATCH(G##,Data_group!A:A,0))),G##,INDEX(Data_group!B:B,MATCH(G##,Data_group!A:A,0))),G##)", "##", i + 2)
            forum_group_array(i, 2) = Replace("=IF(G##<>""-"",IF(ISNA(INDEX(Data_group!C:C,MATCH(G##,Data_group!A:A,0))),0,INDEX(Data_group!C:C,MATCH(G##,Data_group!A:A,0))),COUNTA(Data_userTable!A:A)-1)", "##", i + 2)
        Next i

        With Application.ActiveSheet
            ' The three formula columns are written in one block, and Excel evaluates them on the
            ' sheet.
            .Range("G2:I" & forum_count + 1).value = forum_group_array
        End With

        Dim info_row As Integer = Application.WorksheetFunction.CountA(Application.Worksheets("Data_info").range("A:A")) + 1      'by_code

        Dim endtime As DateTime = DateTime.Now
        Dim span As TimeSpan = endtime - starttime

        Application.Worksheets("Data_info").Range("A" & info_row & ":B" & info_row).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, span.ToString("hh\:mm\:ss")}
    End Sub
    '20150702step_3_3_4_DF_byforum end

    '15012103step_3_3_5_DiscussionForum start
    Private Sub step_3_3_5_DiscussionForum()
        Dim starttime As DateTime
        starttime = DateTime.Now
        Dim defined_row As Integer = 5

        With Application.Worksheets("DiscussionForum")
            .Range("C" & defined_row).value = "=min(Data_df_bypost!F:F)"
            .Range("D" & defined_row).value = "=max(Data_df_bypost!F:F)"
            ' Each formula is replaced by its own result, so the earliest and latest post times
            ' stay fixed.
            .Range("C" & defined_row).value = Application.Worksheets("DiscussionForum").Range("C" & defined_row).Value
            .Range("D" & defined_row).value = Application.Worksheets("DiscussionForum").Range("D" & defined_row).Value
            .Range("C" & defined_row).NumberFormat = "yyyy-mm-dd hh:mm:ss"
            .Range("D" & defined_row).NumberFormat = "yyyy-mm-dd hh:mm:ss"

            .range("C" & defined_row + 3) = "=COUNTA(" & "Data_df_byforum!" & "D:D)-1"

            ' INT drops the time of day, so a serial value of 42187.6 becomes 42187, and it is
            ' then frozen as a value.
            .Range("C" & defined_row + 5).value = "=int(D" & defined_row & ")"
            .Range("C" & defined_row + 5).NumberFormat = "yyyy-mm-dd"
            .Range("C" & defined_row + 5).Value = Application.Worksheets("DiscussionForum").Range("C" & defined_row + 5).Value
        End With

        Dim info_row As Integer = Application.WorksheetFunction.CountA(Application.Worksheets("Data_info").range("A:A")) + 1      'by_code

        Dim endtime As DateTime = DateTime.Now
        Dim span As TimeSpan = endtime - starttime

        Application.Worksheets("Data_info").Range("A" & info_row & ":B" & info_row).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, span.ToString("hh\:mm\:ss")}
    End Sub
    '15012103step_3_3_5_DiscussionForum end

End Module
