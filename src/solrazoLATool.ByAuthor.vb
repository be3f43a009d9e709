' Builds the Data_df_byauthor sheet with one row per student author in each discussion forum.
' Non-group forums take every STUDENT from Data_userTable, and group forums take the Data_group
' members whose checkrole result is STUDENT. Rows are first collected field-by-row in an array and
' written as A:K. Formulas in M:Z then re-list the same rows ordered by post count and add first
' and last post dates, views and period counts. Later blocks add activity and participation labels
' in AE:AI and per-date post counts and shares from AK onward, then log the elapsed time to
' Data_info.
Imports System.IO
Imports excel = Microsoft.Office.Interop.Excel

Partial Module solrazoLATool
    Private Sub step_3_3_8_DF_byauthor()
        ' Start time, used only for the elapsed time logged to Data_info at the end.
        Dim tt As Date = DateTime.Now
        'select all_dataTable
        Globals.Application.Worksheets("Data_group").select()
        'output all_dataTable: roleType=student, a dataframe with row = group-author; column= group ID, Forum ID, AuthorID, stdID, authorname; number of post at the beginning, 2/3 points in middle; number of post at the end
        'get number of users
        Dim t_g2u1 As Integer, d_nframe As Object(,), d_nframe2 As Object(,), d_nfR As Integer
        ' Counts the group-member rows below the header in column G; on zero the group table is
        ' never read and group forums produce no rows.
        t_g2u1 = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("G:G")) - 1

        If t_g2u1 > 0 Then
            ' Two columns per member: column 1 (sheet F) is matched against a forum's group value,
            ' and column 2 (sheet G) goes to checkrole and becomes the course membership ID.
            d_nframe2 = Globals.Application.ActiveSheet.Range("F2:G" & t_g2u1 + 1).Value
        End If
        'get user table
        Dim d_u As Integer
        d_u = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").range("A:A")) - 1

        If d_u = 0 Then
            MsgBox("No user is found.")
            Exit Sub
        Else
            ' Column 4 of this table (sheet D) is tested against "STUDENT", and column 1 (sheet A)
            ' is written as the author NetID for non-group forums.
            d_nframe = Globals.Application.Worksheets("Data_userTable").Range("A2:E" & d_u + 1).Value

            'get discussion forum information that students have take(take the post records in cluded in data file into consideration)
            Dim all_f As Integer, all_nframe As Object(,)

            Globals.Application.Worksheets("Data_df_byforum").select()
            all_f = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("E:E")) - 1
            If all_f = 0 Then
                MsgBox("No discussion forum is found.")
                Exit Sub
            Else
                all_nframe = Globals.Application.ActiveSheet.Range("D2:I" & all_f + 1).value
                d_nfR = 0
                'write the title
                Dim k As Object
                Globals.Application.Worksheets("Data_df_byauthor").select()
                k = Globals.Application.ActiveSheet
                k.Range("A1:K1").Value = New String() {"Group ID", "Forum ID", "Course membership ID", "Group Name", "Forum Name", "Author NetID", "ForumName+authorNetID", "No. of Post", "Number of posts at the beginning", "Number of posts in the middle", "Number of posts at the end"}
                k.Range("M1:Z1").value = New String() {"Forum ID", "Rank", "ForumName+authorNetID", "Forum Name (sorted)", "Author NetID (sorted)", "No. of Post (sorted)", "Date of First Post", "Date of Last Post", "Average days among posts", "number of views", "number of posts+views", "Number of posts at the beginning", "Number of posts in the middle", "Number of posts at the end"}
                'control progress bar: set up value
                k = Nothing
                Dim d_narr(10, 0) As Object

                Dim progmes As String = ""
                Dim basetext As String = frm.Label1.Text
                Dim i0 As Integer = 0

                Dim i As Integer
                For i = 0 To (all_f - 1)
                    ' "-" in the byforum G column marks a forum without groups; it gets one row
                    ' per STUDENT in the user table, with "-" as its course membership ID.
                    If all_nframe(i + 1, 4) = "-" Then
                        For ii As Object = 0 To all_nframe(i + 1, 6) - 1
                            ReDim Preserve d_narr(10, i0)
                            If d_nframe(ii + 1, 4) = "STUDENT" Then
                                d_narr(2, i0) = "-"
                                d_narr(5, i0) = d_nframe(ii + 1, 1)
                                ' Output starts at row 2, so row i0 refers to sheet row i0+2.
                                ' Group ID and group name are looked up from Data_df_byforum by
                                ' the forum ID in column B.
                                d_narr(0, i0) = "=INDEX(Data_df_byforum!G:G,MATCH(B" & i0 + 2 & ",Data_df_byforum!E:E,0))"
                                d_narr(1, i0) = all_nframe(i + 1, 2)
                                d_narr(3, i0) = "=INDEX(Data_df_byforum!H:H,MATCH(B" & i0 + 2 & ",Data_df_byforum!E:E,0))"
                                d_narr(4, i0) = all_nframe(i + 1, 3)
                                d_narr(6, i0) = "=E" & i0 + 2 & "&" & "F" & i0 + 2
                                ' Counts the author's posts in this forum; the next three formulas
                                ' count the same posts where Data_df_bypost columns P, Q and R are
                                ' at least 1, giving the beginning, middle and end counts.
                                d_narr(7, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!O:O," & Chr(34) & ">=1" & Chr(34) & ")"
                                d_narr(8, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!P:P," & Chr(34) & ">=1" & Chr(34) & ")"
                                d_narr(9, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!Q:Q," & Chr(34) & ">=1" & Chr(34) & ")"
                                d_narr(10, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!R:R," & Chr(34) & ">=1" & Chr(34) & ")"
                                i0 = i0 + 1
                            End If
                        Next
                    Else     'group assignment
                        If t_g2u1 > 0 Then
                            For k0 As Integer = 0 To t_g2u1 - 1
                                ' A member becomes a row only if checkrole returns STUDENT and the
                                ' member's group value (sheet F) equals this forum's group value,
                                ' so one member can add rows for several forums.
                                If checkrole(d_nframe, d_nframe2(k0 + 1, 2)) = "STUDENT" Then
                                    If all_nframe(i + 1, 4) = d_nframe2(k0 + 1, 1) Then
                                        ReDim Preserve d_narr(10, i0)
                                        d_narr(2, i0) = d_nframe2(k0 + 1, 2)
                                        ' The NetID is looked up by course membership ID in
                                        ' Data_userTable column E, and the formula falls back to
                                        ' Data_courseMember when there is no match there.
                                        d_narr(5, i0) = "=IF(ISNA(MATCH(C" & i0 + 2 & ",Data_userTable!E:E,0))," & "INDEX(Data_courseMember!A:A,MATCH(C" & i0 + 2 & ",Data_courseMember!C:C,0)),INDEX(Data_userTable!A:A,MATCH(C" & i0 + 2 & ",Data_userTable!E:E,0)))"
                                        d_narr(0, i0) = "=INDEX(Data_df_byforum!G:G,MATCH(B" & i0 + 2 & ",Data_df_byforum!E:E,0))"
                                        d_narr(1, i0) = all_nframe(i + 1, 2)
                                        d_narr(3, i0) = "=INDEX(Data_df_byforum!H:H,MATCH(B" & i0 + 2 & ",Data_df_byforum!E:E,0))"
                                        d_narr(4, i0) = all_nframe(i + 1, 3)
                                        d_narr(6, i0) = "=E" & i0 + 2 & "&" & "F" & i0 + 2
                                        d_narr(7, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!O:O," & Chr(34) & ">=1" & Chr(34) & ")"
                                        d_narr(8, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!P:P," & Chr(34) & ">=1" & Chr(34) & ")"
                                        d_narr(9, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!Q:Q," & Chr(34) & ">=1" & Chr(34) & ")"
                                        d_narr(10, i0) = "=COUNTIFS(" & "Data_df_bypost!B:B,B" & i0 + 2 & ",Data_df_bypost!H:H,F" & i0 + 2 & ",Data_df_bypost!R:R," & Chr(34) & ">=1" & Chr(34) & ")"
                                        i0 = i0 + 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
                d_nfR = i0  'the end row is the final counting numbers of the i.
                ' The group table has been fully used, so the variable is reused as the 14-column
                ' M:Z block, one row per output row.
                ReDim d_nframe2(d_nfR - 1, 13)
                For i = 0 To d_nfR - 1
                    d_nframe2(i, 0) = "=INDEX(B:B,MATCH(O" & i + 2 & ",G:G,0))" 'groupID
                    ' Ranks the post count in R against the column. The range starts at R1, which
                    ' holds the header text.
                    d_nframe2(i, 1) = "=RANK(R" & i + 2 & ",R$1:R$" & d_nfR + 1 & ",0)"  'rank 
                    ' Picks the key with the k-th largest post count, where k is the row's
                    ' position, skipping keys already listed above it. For example, H values 5,3,5
                    ' on keys a,b,c give a, then c (a is already listed), then b.
                    d_nframe2(i, 2) = "=INDEX($G$2:$G$" & d_nfR + 1 & ",MATCH(1,INDEX((" & "$H$2:$H$" & d_nfR + 1 & "=LARGE($H$2:$H$" & d_nfR + 1 & ",ROWS($O$1:O" & i + 1 & ")))*(COUNTIF($O$1:O" & i + 1 & ",$G$2:$G$" & d_nfR + 1 & ")=0),),0))"
                    d_nframe2(i, 3) = "=INDEX(E:E,MATCH(O" & i + 2 & ",G:G,0))" 'ForumName
                    d_nframe2(i, 4) = "=INDEX(F:F,MATCH(O" & i + 2 & ",G:G,0))" 'AuthorName
                    d_nframe2(i, 5) = "=INDEX(H:H,MATCH(O" & i + 2 & ",G:G,0))" 'Number of post
                    d_nframe2(i, 6) = ""
                    d_nframe2(i, 7) = ""
                    ' Average gap in days: with a first post on day 1, a last post on day 7 and 3
                    ' posts, (7-1)/3 = 2. It gives 0 when both dates are equal, including the 0/0
                    ' written for authors with no posts.
                    d_nframe2(i, 8) = "=IF(S" & i + 2 & "=T" & i + 2 & ",0,(T" & i + 2 & "-S" & i + 2 & ")/R" & i + 2 & ")"
                    ' Counts Data_accTable rows for this author and forum whose J date lies
                    ' between Data_df_bydate B2 and B5.
                    d_nframe2(i, 9) = "=COUNTIFS(Data_accTable!C:C,Data_df_byauthor!Q" & i + 2 & ",Data_accTable!F:F,Data_df_byauthor!M" & i + 2 & ",Data_accTable!J:J," & Chr(34) & ">=" & Chr(34) & "&Data_df_bydate!B2,Data_accTable!J:J," & Chr(34) & "<=" & Chr(34) & "&Data_df_bydate!B5)"
                    ' W, posts plus views, drives the percentile thresholds in AC2:AC3.
                    d_nframe2(i, 10) = "=V" & (i + 2) & "+R" & (i + 2)
                    d_nframe2(i, 11) = "=INDEX(I:I,MATCH(O" & i + 2 & ",G:G,0))"
                    d_nframe2(i, 12) = "=INDEX(J:J,MATCH(O" & i + 2 & ",G:G,0))"
                    d_nframe2(i, 13) = "=INDEX(K:K,MATCH(O" & i + 2 & ",G:G,0))"
                Next

                Dim kk As Object
                kk = Globals.Application.ActiveSheet
                kk.Range("A2:K" & d_nfR + 1).value = Globals.Application.WorksheetFunction.Transpose(d_narr)
                ' This block fills M:Z exactly, with 14 columns.
                kk.Range("M2:Z" & d_nfR + 1).value = d_nframe2
                kk = Nothing
                'progress bar
                For i = 0 To d_nfR - 1
                    ' Only authors with posts get the array formulas for their earliest and latest
                    ' post dates from Data_df_bypost column S. The others get 0 in both cells.
                    If Globals.Application.ActiveSheet.range("R" & i + 2).value > 0 Then
                        Globals.Application.ActiveSheet.range("S" & i + 2).FormulaArray = "=MIN(IF(Data_df_bypost!C:C=O" & i + 2 & ",Data_df_bypost!S:S))"
                        Globals.Application.ActiveSheet.range("T" & i + 2).FormulaArray = "=MAX(IF(Data_df_bypost!C:C=O" & i + 2 & ",Data_df_bypost!S:S))"
                    Else
                        Globals.Application.ActiveSheet.range("S" & i + 2).value = "0"
                        Globals.Application.ActiveSheet.range("T" & i + 2).value = "0"
                    End If
                    ' The dot count cycles from 0 to 9 with the row index, so the label visibly
                    ' changes while rows are processed.
                    Select Case i Mod 10
                        Case 0

                            progmes = ""
                        Case 1

                            progmes = "."
                        Case 2

                            progmes = ".."
                        Case 3

                            progmes = "..."
                        Case 4

                            progmes = "...."
                        Case 5

                            progmes = "....."
                        Case 6

                            progmes = "......"
                        Case 7

                            progmes = "......."
                        Case 8

                            progmes = "........"
                        Case 9

                            progmes = "........."
                    End Select
                    frm.Label1.Text = basetext & progmes
                    frm.Update()

                Next

                Globals.Application.ActiveSheet.Range("S2:T" & d_nfR + 1).NumberFormat = "yyyy-mm-dd"

                'active period related
                With Globals.Application.ActiveSheet
                    ' AC2 and AC3 hold the 80th and 10th percentiles of W, the thresholds used by
                    ' the participation labels in column AI.
                    .Range("AB2:AB3").value = New String(,) {{"Top 20%"}, {"Bottom 10%"}}
                    .Range("AC1").value = New String() {"Total posts and views"}
                    .Range("AC2").value = "=PERCENTILE.INC(W:W,80%)"
                    .Range("AC3").value = "=PERCENTILE.INC(W:W,10%)"
                End With
                With Globals.Application.ActiveSheet
                    .Range("AE1:AI1").value = New String() {"Active at the beginning", "Active in the middle", "Active at the end", "active period", "Student participation types"}
                End With
                Dim i1 As Integer, d_nfa(d_nfR - 1, 4) As Object
                For i1 = 0 To d_nfR - 1
                    d_nfa(i1, 0) = "=X" & i1 + 2 & ">0"
                    d_nfa(i1, 1) = "=Y" & i1 + 2 & ">0"
                    d_nfa(i1, 2) = "=Z" & i1 + 2 & ">0"
                    ' "##" is replaced by the row number. Only the four listed patterns get a
                    ' label, so for example TRUE, FALSE, TRUE in AE:AG yields an empty string.
                    d_nfa(i1, 3) = Replace("=IF(AND(AE##,AF##,AG##),""Active in all periods"",IF(AND(AE##=TRUE,AF##=FALSE,AG##=FALSE),""Active at the beginning"",IF(AND(AE##=FALSE,AF##=FALSE,AG##=TRUE),""Active at the end"",IF(AND(AE##=FALSE,AF##=TRUE,AG##=FALSE),""Active in the middle"",""""))))", "##", i1 + 2)
                    ' Authors with no posts are "Read only" if they have views and "No show" if
                    ' they have none. Authors with posts are labelled only above the 80th or below
                    ' the 10th percentile of W.
                    d_nfa(i1, 4) = Replace("=IF(R##=0,IF(V##=0,""No show"",""Read only""),IF(W##>AC2,""Top 20% active"",IF(W##<AC3,""Bottom 10% inactive"","""")))", "##", i1 + 2)
                Next
                Dim a_sheet As Object
                a_sheet = Globals.Application.ActiveSheet
                a_sheet.Range("AE2:AI" & d_nfR + 1).value = d_nfa
                a_sheet = Nothing

                'add forumCounting information which can be used to check data_proc
                Dim stColNo, d_nD As Integer, d_dates As Object(,)
                ' Data_df_bydate B6 gives d_nD, and d_nD+1 dates are read from D2 downward.
                d_nD = CInt(Globals.Application.Worksheets("Data_df_bydate").Range("B6").value)
                ' Both date blocks are placed by offsets from AJ's column number.
                stColNo = Globals.Application.ActiveSheet.Range("AJ1").column
                If d_nD = 0 Then
                    ' With d_nD = 0 the single date heads the first column, and the copy starts
                    ' two columns further on, leaving one empty column between the blocks.
                    Globals.Application.ActiveSheet.Range(ColumnLetter(stColNo + 1) & "1").Value = Globals.Application.Worksheets("Data_df_bydate").Range("D2").value
                    Globals.Application.ActiveSheet.Range(ColumnLetter(stColNo + 1 + 2) & "1").Value = Globals.Application.ActiveSheet.Range(ColumnLetter(stColNo + 1) & "1").Value
                Else
                    d_dates = Globals.Application.Worksheets("Data_df_bydate").Range("D2:D" & d_nD + 2).value
                    ' The dates are transposed into a header row. The second copy starts at offset
                    ' d_nD+3, so with d_nD = 2 the blocks take three columns each with one gap
                    ' column between them.
                    Globals.Application.ActiveSheet.Range(ColumnLetter(stColNo + 1) & "1:" & ColumnLetter(stColNo + d_nD + 1) & "1").value = Globals.Application.WorksheetFunction.Transpose(d_dates)
                    Globals.Application.ActiveSheet.Range(ColumnLetter(stColNo + d_nD + 3) & "1:" & ColumnLetter(stColNo + d_nD + d_nD + 3) & "1") = Globals.Application.WorksheetFunction.Transpose(d_dates)
                End If
                ' Both arrays are rows by d_nD+1 columns, matching the date headers written above.
                Dim arr1(d_nfR - 1, d_nD), arr2(d_nfR - 1, d_nD) As Object
                Dim i2, i5 As Integer
                For i2 = 0 To d_nD
                    For i5 = 0 To d_nfR - 1
                        ' Counts the row's posts, matched by the key in O against Data_df_bypost
                        ' C, whose date in column S equals this column's date header.
                        arr1(i5, i2) = "=COUNTIFS(Data_df_bypost!$C:$C,$O" & i5 + 2 & ",Data_df_bypost!$S:$S," & ColumnLetter(stColNo + 1 + i2) & "$1)"
                        Dim s_cond As String = ColumnLetter(stColNo + i2 + 1) & i5 + 2 & "=0"
                        ' Sums Data_df_bypost column T over the same posts and divides by the
                        ' count. It references the count cell in the first block's column at the
                        ' same offset and is placed in the second block.
                        Dim s_share As String = "SUMIFS(Data_df_bypost!$T:$T,Data_df_bypost!$S:$S," & ColumnLetter(stColNo + i2 + 1) & "$1,Data_df_bypost!$C:$C,$O" & i5 + 2 & ")/" & ColumnLetter(stColNo + i2 + 1) & i5 + 2
                        ' Gives a share of 0 when the author has no post on that date, so the cell
                        ' avoids a division by zero.
                        arr2(i5, i2) = "=If(" & s_cond & ",0," & s_share & ")"
                        'change /0! to 0 since there is no post thus this user(forum-Role) do not get any share.

                        Select Case i5 Mod 10
                            Case 0

                                progmes = ""
                            Case 1

                                progmes = "."
                            Case 2

                                progmes = ".."
                            Case 3

                                progmes = "..."
                            Case 4

                                progmes = "...."
                            Case 5

                                progmes = "....."
                            Case 6

                                progmes = "......"
                            Case 7

                                progmes = "......."
                            Case 8

                                progmes = "........"
                            Case 9

                                progmes = "........."
                        End Select
                    Next
                    ' The label is updated once per date column, using the dot pattern left by
                    ' that column's last row.
                    frm.Label1.Text = basetext & progmes
                    frm.Update()
                Next
                Dim targetR1, targetR2 As String
                ' The bottom row 1+d_nfR matches the rows written in A:K.
                targetR1 = ColumnLetter(stColNo + 1) & "2:" & ColumnLetter(stColNo + d_nD + 1) & 1 + d_nfR
                Globals.Application.ActiveSheet.Range(targetR1).value = arr1
                targetR2 = ColumnLetter(stColNo + d_nD + 3) & "2:" & ColumnLetter(stColNo + d_nD + d_nD + 3) & 1 + d_nfR
                Globals.Application.ActiveSheet.Range(targetR2).value = arr2

                With Globals.Application.Worksheets("Data_info")
                    ' CountA of column A gives the last filled row when the column has no gaps, so
                    ' the log entry goes on the row after it.
                    i = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
                    ' Logs this method's name and its run time in hh:mm:ss.
                    .Range("A" & i & ":B" & i).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, (DateTime.Now - tt).ToString("hh\:mm\:ss")}
                End With
            End If
        End If
    End Sub
End Module
