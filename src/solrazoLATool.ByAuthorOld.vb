' Builds the Data_df_byauthor sheet with one row per student per discussion forum, mostly as Excel
' formulas rather than computed values. It reads the group membership, user table and forum
' summary sheets into arrays and fills columns A:K with the per-forum-per-author rows. Columns M:Z
' hold the same rows re-sorted by post count, joined with first and last post dates and view
' counts. It then adds participation labels in AE:AI and per-date counts and averages from AK
' onward, and logs the run time to Data_info. Sheets are activated with Select and then addressed
' through ActiveSheet, so the order of the Select calls decides which sheet each block writes to.
Imports System.Environment

Partial Module solrazoLATool

    Private Sub step_3_3_8_DF_byauthor_old()

        ' The start time is paired with the end time taken at the bottom to give the elapsed time
        ' written to Data_info.
        Dim theTime1 = DateTime.Now
        Application.Worksheets("Data_group").select
        ' CountA over the whole column minus one for the header gives the number of data rows.
        ' This assumes column G has no gaps and no other non-empty cells.
        Dim cnt As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("G:G")) - 1

        ' Range.Value returns 1-based two-dimensional arrays, which is why every read below adds 1
        ' to the loop index.
        Dim dataArrGrp(,), data_userTable(,), dataArrForum(,) As Object

        ' When there are no group rows, dataArrGrp stays Nothing, and the group branch below is
        ' guarded by the same cnt > 0 test.
        If cnt > 0 Then
            With Application.ActiveSheet
                dataArrGrp = .Range("F2:G" & cnt + 1).Value
            End With
        End If

        Dim row_userTable As Integer = Application.WorksheetFunction.CountA(Application.Worksheets("Data_userTable").range("A:A")) - 1
        If row_userTable = 0 Then
            MsgBox("No user is found.")
            Exit Sub
        Else
            ' Columns A:E of the user table. Column 4 (D) is compared with "STUDENT" and column 1
            ' (A) supplies the author NetID.
            data_userTable = Application.Worksheets("Data_userTable").Range("A2:E" & row_userTable + 1).Value
        End If

        Application.Worksheets("Data_df_byforum").select
        Dim row_forum As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("E:E")) - 1
        If row_forum = 0 Then
            MsgBox("No discussion forum is found.")
            Exit Sub
        Else
            ' Columns D:I, so index 2 is the forum ID (E), 3 the forum name (F), 4 the group
            ' marker (G) and 6 the count in column I.
            dataArrForum = Application.ActiveSheet.Range("D2:I" & row_forum + 1).Value
        End If


        Dim total_num_authorPost As Double = Application.WorksheetFunction.Sum(Application.ActiveSheet.range("I2:I" & row_forum + 1))

        Application.Worksheets("Data_df_byauthor").select
        With Application.ActiveSheet
            .Range("A1:K1").Value = {"Group ID", "Forum ID", "Course membership ID", "Group Name", "Forum Name", "Author NetID", "ForumName+authorNetID", "No. of Post", "Number of posts at the beginning", "Number of posts in the middle", "Number of posts at the end"}
            .Range("M1:Z1").value = {"Forum ID", "Rank", "ForumName+authorNetID", "Forum Name (sorted)", "Author NetID (sorted)", "No. of Post (sorted)", "Date of First Post", "Date of Last Post", "Average days among posts", "number of views", "number of posts+views", "Number of posts at the beginning", "Number of posts in the middle", "Number of posts at the end"}
        End With

        ' Columns 0..10 map to sheet columns A..K. Rows left unfilled are written as blank cells.
        Dim resArr(total_num_authorPost - 1, 10) As Object
        Dim resArr2(total_num_authorPost - 1, 13) As Object

        Dim labeltext As String = ""
        ' The original label text is kept so the progress dots replace the previous dots instead
        ' of piling up.
        Dim MsgText As String = frm.Label1.Text

        Dim cnt2 As Integer = 0
        For i As Integer = 0 To row_forum - 1
            ' A "-" in column G marks a forum with no group, so candidate authors come straight
            ' from the user table instead of group membership.
            If dataArrForum(i + 1, 4) = "-" Then
                For j = 0 To dataArrForum(i + 1, 6) - 1
                    If data_userTable(j + 1, 4) = "STUDENT" Then
                        resArr(cnt2, 2) = "-"
                        resArr(cnt2, 5) = data_userTable(j + 1, 1)
                        ' cnt2 + 2 is the sheet row this array row lands on, because row 1 holds
                        ' the headers. For example, cnt2 = 0 makes the formula refer to B2.
                        resArr(cnt2, 0) = "=INDEX(Data_df_byforum!G:G,MATCH(B" & cnt2 + 2 & ",Data_df_byforum!E:E,0))"
                        resArr(cnt2, 1) = dataArrForum(i + 1, 2)
                        resArr(cnt2, 3) = "=INDEX(Data_df_byforum!H:H,MATCH(B" & cnt2 + 2 & ",Data_df_byforum!E:E,0))"
                        resArr(cnt2, 4) = dataArrForum(i + 1, 3)
                        resArr(cnt2, 6) = "=E" & cnt2 + 2 & "&F" & cnt2 + 2
                        ' Counts the author's posts in this forum that have a value of at least 1
                        ' in bypost column O. Columns P, Q and R in the next lines give the
                        ' beginning, middle and end counts.
                        resArr(cnt2, 7) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!O:O,"">=1"")"
                        resArr(cnt2, 8) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!P:P,"">=1"")"
                        resArr(cnt2, 9) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!Q:Q,"">=1"")"
                        resArr(cnt2, 10) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!R:R,"">=1"")"
                        cnt2 = cnt2 + 1
                    End If
                Next
            Else
                If cnt > 0 Then
                    For k = 0 To cnt - 1
                        ' Only members for whom checkrole returns STUDENT are kept, and only for
                        ' groups whose ID in column F matches the forum's group in column G.
                        If checkrole(data_userTable, dataArrGrp(k + 1, 2)) = "STUDENT" Then
                            If dataArrForum(i + 1, 4) = dataArrGrp(k + 1, 1) Then
                                resArr(cnt2, 2) = dataArrGrp(k + 1, 2)
                                ' Finds the NetID by matching the course membership ID in
                                ' Data_userTable column E. If that match fails, it falls back to
                                ' Data_courseMember column C and returns that sheet's column A.
                                resArr(cnt2, 5) = "=IF(ISNA(MATCH(C" & cnt2 + 2 & ",Data_userTable!E:E,0)),INDEX(Data_courseMember!A:A,MATCH(C" & cnt2 + 2 & ",Data_courseMember!C:C,0)),INDEX(Data_userTable!A:A,MATCH(C" & cnt2 + 2 & ",Data_userTable!E:E,0)))"
                                resArr(cnt2, 0) = "=INDEX(Data_df_byforum!G:G,MATCH(B" & cnt2 + 2 & ",Data_df_byforum!E:E,0))"
                                resArr(cnt2, 1) = dataArrForum(i + 1, 2)
                                resArr(cnt2, 3) = "=INDEX(Data_df_byforum!H:H,MATCH(B" & cnt2 + 2 & ",Data_df_byforum!E:E,0))"
                                resArr(cnt2, 4) = dataArrForum(i + 1, 3)
                                resArr(cnt2, 6) = "=E" & cnt2 + 2 & "&F" & cnt2 + 2
                                resArr(cnt2, 7) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!O:O,"">=1"")"
                                resArr(cnt2, 8) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!P:P,"">=1"")"
                                resArr(cnt2, 9) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!Q:Q,"">=1"")"
                                resArr(cnt2, 10) = "=COUNTIFS(Data_df_bypost!B:B,B" & cnt2 + 2 & ",Data_df_bypost!H:H,F" & cnt2 + 2 & ",Data_df_bypost!R:R,"">=1"")"
                                cnt2 = cnt2 + 1

                            End If
                        End If
                    Next
                End If

            End If

        Next


        ' This is the last zero-based row index, so the While loops below cover all
        ' total_num_authorPost rows.
        Dim total_num_auth As Integer = total_num_authorPost - 1
        cnt2 = 0

        While (cnt2 <= total_num_auth)

            resArr2(cnt2, 0) = "=INDEX(B:B,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            ' Ranks the post count in R descending within the block, so the author with the most
            ' posts gets rank 1.
            resArr2(cnt2, 1) = "=RANK(R" & cnt2 + 2 & ",R$1:R$" & total_num_authorPost + 1 & ",0)"
            ' Builds a descending sort by post count in H. Row r takes the G key whose H equals
            ' the r-th largest value and that is not already listed above in O. With tied counts
            ' of 5, 5 and 3, the first two rows get the two distinct 5-keys and the third row gets
            ' the 3-key.
            resArr2(cnt2, 2) = "=INDEX($G$2:$G$" & total_num_authorPost + 1 & ",MATCH(1,INDEX(($H$2:$H$" & total_num_authorPost + 1 & "=LARGE($H$2:$H$" & total_num_authorPost + 1 & ",ROWS($O$1:O" & cnt2 + 1 & ")))*(COUNTIF($O$1:O" & cnt2 + 1 & ",$G$2:$G$" & total_num_authorPost + 1 & ")=0),),0))"
            resArr2(cnt2, 3) = "=INDEX(E:E,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            resArr2(cnt2, 4) = "=INDEX(F:F,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            resArr2(cnt2, 5) = "=INDEX(H:H,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            ' First and last post dates (S, T) start empty and get array formulas in the next
            ' loop.
            resArr2(cnt2, 6) = ""
            resArr2(cnt2, 7) = ""
            ' Average days between posts is (last - first) / posts. It is 0 when both dates are
            ' equal, which covers single posts and the "0" placeholders.
            resArr2(cnt2, 8) = "=IF(S" & cnt2 + 2 & "=T" & cnt2 + 2 & ",0,(T" & cnt2 + 2 & "-S" & cnt2 + 2 & ")/R" & cnt2 + 2 & ")"
            ' Views are counted from Data_accTable where column C matches this row's author (Q)
            ' and column F matches its forum ID (M).
            resArr2(cnt2, 9) = "=COUNTIFS(Data_accTable!C:C,Data_df_byauthor!Q" & cnt2 + 2 & ",Data_accTable!F:F,Data_df_byauthor!M" & cnt2 + 2 & ")"
            resArr2(cnt2, 10) = "=V" & cnt2 + 2 & "+R" & cnt2 + 2
            resArr2(cnt2, 11) = "=INDEX(I:I,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            resArr2(cnt2, 12) = "=INDEX(J:J,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            resArr2(cnt2, 13) = "=INDEX(K:K,MATCH(O" & cnt2 + 2 & ",G:G,0))"
            cnt2 = cnt2 + 1

        End While

        With Application.ActiveSheet
            .Range("A2:K" & total_num_authorPost + 1).Value = resArr
            .Range("M2:Z" & total_num_authorPost + 1).Value = resArr2
        End With

        cnt2 = 0
        While (cnt2 <= total_num_auth)
            ' Reads the displayed post count back from R. Rows with posts get MIN/MAX array
            ' formulas over bypost dates in column S, and rows without posts get literal zeros.
            If Application.ActiveSheet.range("R" & cnt2 + 2).value > 0 Then
                ' FormulaArray makes Excel evaluate the IF across the whole column as an array
                ' instead of a single cell.
                Application.ActiveSheet.range("S" & cnt2 + 2).FormulaArray = "=MIN(IF(Data_df_bypost!C:C=O" & cnt2 + 2 & ",Data_df_bypost!S:S))"
                Application.ActiveSheet.range("T" & cnt2 + 2).FormulaArray = "=MAX(IF(Data_df_bypost!C:C=O" & cnt2 + 2 & ",Data_df_bypost!S:S))"
            Else
                Application.ActiveSheet.range("S" & cnt2 + 2).value = "0"
                Application.ActiveSheet.range("T" & cnt2 + 2).value = "0"
            End If

            ' The progress label shows 0 to 9 dots, cycling every ten rows.
            Select Case cnt2 Mod 10
                Case Is = 0 : labeltext = ""
                Case Is = 1 : labeltext = "."
                Case Is = 2 : labeltext = ".."
                Case Is = 3 : labeltext = "..."
                Case Is = 4 : labeltext = "...."
                Case Is = 5 : labeltext = "....."
                Case Is = 6 : labeltext = "......"
                Case Is = 7 : labeltext = "......."
                Case Is = 8 : labeltext = "........"
                Case Is = 9 : labeltext = "........."
            End Select

            frm.Label1.Text = MsgText & labeltext
            frm.Update()


            cnt2 = cnt2 + 1
        End While

        With Application.ActiveSheet
            .Range("S2:T" & total_num_authorPost + 1).NumberFormat = "yyyy-mm-dd"
        End With


        With Application.ActiveSheet
            ' AC2 and AC3 hold the 80th and 10th percentiles of posts plus views (column W). They
            ' are the thresholds the AI classification compares against.
            .Range("AB2:AB3").value = {{"Top 20%"}, {"Bottom 10%"}}
            .Range("AC1").value = {"Total posts and views"}
            .Range("AC2").value = "=PERCENTILE.INC(W:W,80%)"
            .Range("AC3").value = "=PERCENTILE.INC(W:W,10%)"
        End With

        With Application.ActiveSheet
            .Range("AE1:AI1").value = {"Active at the beginning", "Active in the middle", "Active at the end", "active period", "Student participation types"}
        End With

        Dim arr3(total_num_authorPost - 1, 4) As Object

        For i As Double = 0 To total_num_authorPost - 1
            ' Each period flag is TRUE when the matching beginning, middle or end count in X, Y or
            ' Z is positive.
            arr3(i, 0) = "=X" & (i + 2) & ">0"
            arr3(i, 1) = "=Y" & (i + 2) & ">0"
            arr3(i, 2) = "=Z" & (i + 2) & ">0"
            ' "##" is replaced by the sheet row. Only the all-three, beginning-only, middle-only
            ' and end-only patterns get a label, and every other mix yields an empty string.
            arr3(i, 3) = Replace("=IF(AND(AE##,AF##,AG##),""Active in all periods"",IF(AND(AE##=TRUE,AF##=FALSE,AG##=FALSE),""Active at the beginning"",IF(AND(AE##=FALSE,AF##=FALSE,AG##=TRUE),""Active at the end"",IF(AND(AE##=FALSE,AF##=TRUE,AG##=FALSE),""Active in the middle"",""""))))", "##", i + 2)
            ' Zero posts with views gives "Read only" and zero posts without views gives "No
            ' show". Otherwise W above AC2 is top, below AC3 is bottom, and anything else is
            ' empty.
            arr3(i, 4) = Replace("=IF(R##=0,IF(V##=0,""No show"",""Read only""),IF(W##>AC2,""Top 20% active"",IF(W##<AC3,""Bottom 10% inactive"",""""" & ")))", "##", i + 2)
        Next

        With Application.ActiveSheet
            .Range("AE2:AI" & total_num_authorPost + 1).value = arr3
        End With

        ' B6 sets the date count: the date header takes dates+1 entries from D2 downward. When
        ' it is 0, a single date is written.
        Dim dates As Integer = Application.Worksheets("Data_df_bydate").Range("B6").value

        ' col is the number of column AJ, and both date blocks are placed relative to it.
        Dim col As Integer = Application.ActiveSheet.Range("AJ1").column
        If dates = 0 Then
            ' With dates = 0 only D2 is used: the count block is the single column AK and the
            ' average block the single column AM, with AL left blank.
            Application.ActiveSheet.Range(ColumnLetter(col + 1) & "1").Value = Application.Worksheets("Data_df_bydate").Range("D2").value
            Application.ActiveSheet.Range(ColumnLetter(col + 1 + 2) & "1").Value = Application.ActiveSheet.Range(ColumnLetter(col + 1) & "1").Value
        Else
            Dim tmpArray1(,) As Object = Application.Worksheets("Data_df_bydate").Range("D2:D" & dates + 2).value
            Application.ActiveSheet.Range(ColumnLetter(col + 1) & "1:" & ColumnLetter(col + dates + 1) & "1").value = Application.WorksheetFunction.Transpose(tmpArray1)
            ' The second block starts dates+2 columns after the first, leaving one blank
            ' column. For example, dates=3 puts counts in AK:AN and averages in AP:AS.
            Application.ActiveSheet.Range(ColumnLetter(col + dates + 3) & "1:" & ColumnLetter(col + dates + dates + 3) & "1") = Application.WorksheetFunction.Transpose(tmpArray1)
        End If

        ' Both arrays have dates+1 columns, one for each date in the header.
        Dim resArr4(total_num_authorPost - 1, dates), resArr5(total_num_authorPost - 1, dates) As Object

        ' The outer loop runs over date columns and the inner loop over author rows, so each
        ' formula pairs row i's key in O with date header j.
        For j As Integer = 0 To dates
            For i As Double = 0 To total_num_authorPost - 1
                ' Counts this author's posts in this forum dated on header date j.
                resArr4(i, j) = "=COUNTIFS(Data_df_bypost!$C:$C,$O" & i + 2 & ",Data_df_bypost!$S:$S," & ColumnLetter(col + 1 + j) & "$1)"

                Dim repCond As String = ColumnLetter(col + j + 1) & i + 2 & "=0"
                Dim repStr As String = "SUMIFS(Data_df_bypost!$T:$T,Data_df_bypost!$S:$S," & ColumnLetter(col + j + 1) & "$1,Data_df_bypost!$C:$C,$O" & i + 2 & ")/" & ColumnLetter(col + j + 1) & i + 2

                ' The average of bypost column T over the day's posts is the SUMIFS total divided
                ' by the count cell of the same row and date. The If returns 0 first when the
                ' count is 0, which avoids a division by zero.
                resArr5(i, j) = "=If(" & repCond & ",0," & repStr & ")"
                Select Case i Mod 10
                    Case Is = 0 : labeltext = ""
                    Case Is = 1 : labeltext = "."
                    Case Is = 2 : labeltext = ".."
                    Case Is = 3 : labeltext = "..."
                    Case Is = 4 : labeltext = "...."
                    Case Is = 5 : labeltext = "....."
                    Case Is = 6 : labeltext = "......"
                    Case Is = 7 : labeltext = "......."
                    Case Is = 8 : labeltext = "........"
                    Case Is = 9 : labeltext = "........."
                End Select
            Next
            ' The label is updated once per date column, using the dots left from the last row of
            ' the inner loop.
            frm.Label1.Text = MsgText & labeltext
            frm.Update()
        Next


        ' The target ranges match the arrays: dates + 1 columns starting at AK, and
        ' total_num_authorPost rows from row 2.
        Dim rng2 As String = ColumnLetter(col + 1) & "2:" & ColumnLetter(col + dates + 1) & 1 + total_num_authorPost

        Application.ActiveSheet.Range(rng2).value = resArr4

        Dim rng3 As String = ColumnLetter(col + dates + 3) & "2:" & ColumnLetter(col + dates + dates + 3) & 1 + total_num_authorPost

        Application.ActiveSheet.Range(rng3).value = resArr5

        With Application.Worksheets("Data_info")
            ' The next free row in Data_info is one past the non-empty cells in column A.
            Dim row As Integer = Application.WorksheetFunction.CountA(.range("A:A")) + 1

            Dim theTime2 = DateTime.Now
            Dim ts As TimeSpan = theTime2 - theTime1

            ' Logs this method's name and the elapsed time as hh:mm:ss.
            .Range("A" & row & ":B" & row).Value = {System.Reflection.MethodInfo.GetCurrentMethod().Name, ts.ToString("hh\:mm\:ss")}
        End With

    End Sub

End Module
