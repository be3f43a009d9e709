' Fills two Excel worksheets with formulas through the Interop Application object.
' step_3_3_6_DF_bypost adds per-post columns to Data_df_bypost. These columns look up forum data,
' mark each published post that falls in the whole period or in one of three equal thirds, and
' derive its day, word count and age. step_3_3_7_DF_bydate writes the period boundaries in
' Data_df_bydate B2:B5, which those formulas read, and a daily table that counts the marked posts.
' Each step appends its method name and elapsed time to the next empty row of Data_info.
Imports Microsoft.Office.Interop.Excel
Imports System.Threading

Partial Module solrazoLATool
    Private Sub step_3_3_6_DF_bypost()
        Dim start_proc As DateTime
        start_proc = DateTime.Now


        Application.Worksheets("Data_df_bypost").select

        Application.ActiveSheet.Range("A1:U1").Value = New String() {"Group ID", "Forum ID", "ForumName+AuthorNetID", "Group Name", "Forum name", "Published Date", "Author name", "Author netID", "Thread title", "Post id", "Parent post id", "content", "content (without HTML tags)", "post status", "Postpk within the period", "Number of posts at the beginning", "Number of posts in the middle", "Number of posts at the end", "postdate", "PostWordCount", "number of days before the reference day"}
        Dim msgLabel As String
        msgLabel = ""

        ' The header was just written to B1, so subtracting one leaves the number of post rows,
        ' assuming column B has no gaps; a header plus 50 posts gives 50, filling rows 2 to 51.
        Dim lastrow As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("B:B")) - 1

        ' Upper bound lastrow-1 gives exactly lastrow rows to match the target ranges, and each
        ' array is written in one assignment instead of cell by cell.
        Dim A2values(lastrow - 1, 0) As Object
        Dim CDvalues(lastrow - 1, 1) As Object
        Dim OUvalues(lastrow - 1, 6) As Object
        Dim tempbasestr As String = frm.Label1.Text

        For i = 0 To lastrow - 1
            A2values(i, 0) = "=INDEX(Data_df_byforum!G:G,MATCH(B" & i + 2 & ",Data_df_byforum!E:E,0))"
            ' Column C joins forum name and author netID only when column O holds a number, that
            ' is, when the post counts for the whole period.
            CDvalues(i, 0) = "=IF(COUNT(O" & i + 2 & "),E" & i + 2 & "&H" & i + 2 & ","""")"
            CDvalues(i, 1) = "=INDEX(Data_df_byforum!H:H,MATCH(B" & i + 2 & ",Data_df_byforum!E:E,0))"
            ' The bounds are inclusive, so a post dated exactly on B3 or B4 satisfies two of the
            ' third-period tests below and appears in both.
            OUvalues(i, 0) = "=IF(AND(N" & i + 2 & "=""PUBLISHED"",M" & i + 2 & "<>"""",Data_df_bydate!$B$2<=F" & i + 2 & ",Data_df_bydate!$B$5>=F" & i + 2 & "),J" & i + 2 & ","""")"
            OUvalues(i, 1) = "=IF(AND(N" & i + 2 & "=""PUBLISHED"",M" & i + 2 & "<>"""",Data_df_bydate!$B$2<=F" & i + 2 & ",Data_df_bydate!$B$3>=F" & i + 2 & "),J" & i + 2 & ","""")"
            OUvalues(i, 2) = "=IF(AND(N" & i + 2 & "=""PUBLISHED"",M" & i + 2 & "<>"""",Data_df_bydate!$B$3<=F" & i + 2 & ",Data_df_bydate!$B$4>=F" & i + 2 & "),J" & i + 2 & ","""")"
            OUvalues(i, 3) = "=IF(AND(N" & i + 2 & "=""PUBLISHED"",M" & i + 2 & "<>"""",Data_df_bydate!$B$4<=F" & i + 2 & ",Data_df_bydate!$B$5>=F" & i + 2 & "),J" & i + 2 & ","""")"
            OUvalues(i, 4) = "=INT(F" & i + 2 & ")"
            ' Computed now rather than as a formula, so column M must already be filled. It splits
            ' on single spaces, so repeated spaces add words, and an empty cell still yields 1.
            OUvalues(i, 5) = UBound(Split(CStr(Application.ActiveSheet.range("M" & i + 2).value), " ")) + 1
            ' Whole days from the reference date in DiscussionForum C10 back to the post's day in
            ' column S.
            OUvalues(i, 6) = "=INT(DiscussionForum!$C$10-S" & i + 2 & ")"

            ' Cycles zero to nine progress dots; row index 23 shows three.
            Select Case i Mod 10

                Case 0
                    msgLabel = ""
                Case 1
                    msgLabel = "."
                Case 2
                    msgLabel = ".."
                Case 3
                    msgLabel = "..."
                Case 4
                    msgLabel = "...."
                Case 5
                    msgLabel = "....."
                Case 6
                    msgLabel = "......"
                Case 7
                    msgLabel = "......."
                Case 8
                    msgLabel = "........"
                Case 9
                    msgLabel = "........."
            End Select

            frm.Label1.Text = tempbasestr & msgLabel
            frm.Update()

        Next i
        With Application.ActiveSheet
            .Range("A2:A" & lastrow + 1).value = A2values
            .Range("C2:D" & lastrow + 1).value = CDvalues
            .Range("O2:U" & lastrow + 1).value = OUvalues
            .Range("S2:S" & lastrow + 1).NumberFormat = "yyyy-mm-dd"
            .Range("U2:Y" & lastrow + 1).NumberFormat = "0"
        End With
        Dim sht As Object
        sht = Application.Worksheets("Data_info")
        ' Next free row in Data_info column A, assuming no gaps.
        Dim lastempty_info As Integer = Application.WorksheetFunction.CountA(sht.range("A:A")) + 1

        Dim end_proc As DateTime
        end_proc = DateTime.Now
        Dim proctime As TimeSpan
        proctime = end_proc - start_proc

        sht.Range("A" & lastempty_info & ":" & "B" & lastempty_info).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod.Name, proctime.ToString("hh\:mm\:ss")}
        sht = Nothing

    End Sub

    Private Sub step_3_3_7_DF_bydate()
        Dim start_proc As DateTime
        start_proc = DateTime.Now
        Dim lastrow As Integer
        Application.Worksheets("Data_df_bydate").select

        With Application.ActiveSheet
            .Range("D1:H1").Value = New String() {"Date", "Number of Post", "", "Date within the period", "Number of Post within the period"}
            .Range("A2:A5").Value = New String(,) {{"Starting"}, {"end of first period"}, {"end of second period"}, {"end date"}}
            .Range("B2").Value = "=DiscussionForum!C5"
            ' Splits start to end into equal thirds; a start of day 0 and an end of day 30 give
            ' day 10 and day 20.
            .Range("B3").Value = "=B2+(B5-B2)/3"
            .Range("B4").Value = "=B2+(B5-B2)*2/3"
            .Range("B5").Value = "=DiscussionForum!D5"
            .Range("B6").Value = "=int(B5)-int(B2)"
            .Range("B7").Value = "=int(B2)"

            .Range("B2:B5").NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End With

        ' Takes the computed day span. March 1 to March 31 gives 30, so the arrays hold 31 rows, i
        ' from 0 to 30, covering D2:D32.
        lastrow = Application.ActiveSheet.Range("B6").Value
        Dim Dvalues(lastrow, 0) As Object
        Dim Evalues(lastrow, 0) As Object
        Dim Gvalues(lastrow, 0) As Object
        Dim Hvalues(lastrow, 0) As Object
        If lastrow >= 0 Then
            For i = 0 To lastrow
                Dvalues(i, 0) = "=int(B2)+" & i
                ' Counts posts whose day in column S equals this row's date and whose column O
                ' value is at least 1.
                Evalues(i, 0) = "=COUNTIFS(Data_df_bypost!S:S,D" & i + 2 & ",Data_df_bypost!O:O,"">=1"")"
                ' Shows the date, or the count in column H, only when B2 is at most one day after
                ' D2 and B5 is at least one day before this row's date; otherwise the cell shows
                ' #N/A.
                Gvalues(i, 0) = "=IF(AND(B2<=D2+1,B5>=D" & i + 2 & "-1),D" & i + 2 & ",NA())"
                Hvalues(i, 0) = "=IF(AND(B2<=D2+1,B5>=D" & i + 2 & "-1),E" & i + 2 & ",NA())"
            Next i
        End If

        With Application.ActiveSheet
            .Range("D2:D" & lastrow + 2) = Dvalues
            .Range("E2:E" & lastrow + 2) = Evalues
            .Range("G2:G" & lastrow + 2) = Gvalues
            .Range("H2:H" & lastrow + 2) = Hvalues

            .Range("D2:D" & lastrow + 2).NumberFormat = "yyyy-mm-dd"
            .Range("G2:G" & lastrow + 2).NumberFormat = "yyyy-mm-dd"
        End With

        Dim sht As Object

        sht = Application.Worksheets("Data_info")
        Dim lastempty_info As Integer = Application.WorksheetFunction.CountA(sht.range("A:A")) + 1

        Dim end_proc As DateTime
        end_proc = DateTime.Now
        Dim proctime As TimeSpan
        proctime = end_proc - start_proc

        sht.Range("A" & lastempty_info & ":" & "B" & lastempty_info).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod.Name, proctime.ToString("hh\:mm\:ss")}
        sht = Nothing
    End Sub


End Module
