' Imports one tracking-event dump into the Data_accTable sheet, one row per kept event. The
' procedure finds the dump's file name in Data_info and loads user ids and user pks from
' Data_userTable for lookup. It then streams the file line by line. Each line is split into fields
' and filtered, then given a user id and a time-zone-adjusted timestamp, written to columns A to L
' and flagged with 1 in the matching category columns. Afterwards it stores the earliest and
' latest timestamps on Overview as the period, fills columns K and L with formulas that pick
' session ids inside that period and their first occurrences, and logs its run time in Data_info.
Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions

Partial Module solrazoLATool
    ''' <summary>
    ''' Ranges below go through ActiveSheet, so each Select call decides which sheet is read or
    ''' written, and the sheets must be selected in the order shown.
    ''' </summary>
    Private Sub step_1_2_4_accTable()
        Dim st As DateTime = DateTime.Now

        'check if a event table exist
        Globals.Application.Worksheets("Data_info").Select()
        ' Folder holding the dump files; the full path is built as this folder, a backslash, the
        ' file name and .dat.
        Dim path As String = Globals.Application.ActiveSheet.range("B2").value
        Dim fileName As String = ""

        ' CountA gives the number of non-empty cells in column E, so the scan assumes the list
        ' starts at row 1 without gaps. The loop does not stop at a match, so when several rows
        ' carry the tracking-event type the file name comes from the last one; with none, fileName
        ' stays empty and opening the file fails later.
        For jj As Integer = 1 To Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("E:E"))
            If Globals.Application.ActiveSheet.range("E" & jj).value = "course/x-bb-trackingevent" Then
                fileName = Globals.Application.ActiveSheet.range("F" & jj).value
            End If
        Next

        ' From here on, any runtime error jumps to the end, which closes the file and passes the
        ' error on to the caller. This covers a missing file, a line with fewer than 12 fields or
        ' an unparsable date. The Overview period and the timing row are then not written.
        On Error GoTo nofile:

        Globals.Application.Worksheets("Data_userTable").Select()
        ' Two parallel arrays of the first numUser_UT rows of Data_userTable below the header:
        ' user ids from column A and user pks from column B.
        Dim uid_all As Object(,) = rangeValueArray(Globals.Application.ActiveSheet.Range("A2", "A" & numUser_UT + 1))
        Dim uid_pk_all As Object(,) = rangeValueArray(Globals.Application.ActiveSheet.Range("B2", "B" & numUser_UT + 1))

        Globals.Application.Worksheets("Data_accTable").Select()

        Dim comFilePath As String = path & "\" & fileName & ".dat"

        '*** get the column header online (for the main part) and then add the header on the spreadsheet

        Dim col_header() As Object = New Object(27) {}
        ' The first 12 of the 29 names match the 12 values written per row (columns A to L); the
        ' other 17 are category columns from M onward that receive a 1 flag. Columns are found by
        ' these names below, so renaming or reordering a header moves where values land.
        col_header = Split("event type," &
                            "data," &
                            "user pk," &
                            "course id," &
                            "content id," &
                            "discussion id," &
                            "group id," &
                            "internal handle," &
                            "session id," &
                            "timestamp," &
                            "session id in the period," &
                            "session id in the period (no duplicate)," &
                            "Content," &
                            "Grade Center," &
                            "Groups," &
                            "Assignment," &
                            "Test/survey," &
                            "Announcement," &
                            "Email," &
                            "Message," &
                            "Discussion Forum," &
                            "Journals," &
                            "Blogs," &
                            "Wikis," &
                            "Turnitin Assignments," &
                            "Glossary," &
                            "Calendar," &
                            "Roster," &
                            "Contacts", ",")

        Globals.Application.ActiveSheet.range("A1").select
        ' UBound is 28 for the 29 names, so the header fills row 1 from A through the 29th column.
        Globals.Application.ActiveSheet.range("A1:" & ColumnLetter(UBound(col_header) + 1) & "1").value = col_header

        '*** catch each line of data, add one row at a time

        Dim aLine_c As String = ""
        Dim R_acc_num As Long = 0
        ' One-row buffer for columns A to L, reused for every kept line and written to the sheet
        ' in one range assignment.
        Dim data_acc_all(0, 11) As Object
        Dim iii As Integer = 1
        Dim event_type_acc As String = ""
        Dim discussion_id_acc As String = ""
        Dim group_id_acc As String = ""
        Dim internal_handle_acc As String = ""
        Dim event_category As String = ""

        ' Zero-based header positions used as column indexes into data_acc_all, which works
        ' because the first 12 headers follow the buffer's column order: data gives 1, discussion
        ' id 5, group id 6, internal handle 7. The category tests below therefore read
        ' event_type_acc from column B, not column A.
        Dim position_eventType As Integer = returnPositionArray(col_header, "data")
        Dim position_discussionId As Integer = returnPositionArray(col_header, "discussion id")
        Dim position_groupId As Integer = returnPositionArray(col_header, "group id")
        Dim position_handle As Integer = returnPositionArray(col_header, "internal handle")

        progressBaseText = frm.Label1.Text

        Dim sr As New StreamReader(comFilePath)
        Do
            aLine_c = sr.ReadLine()
            ' ReadLine returns Nothing at end of file, which ends the import; a blank line is
            ' skipped.
            If aLine_c Is Nothing Then
                Exit Do
            End If
            If aLine_c = "" Then Continue Do
            iii = iii + 1
            ' Only the wrapping tags are removed; the rest is split on the five-character marker
            ' |+%=| into zero-based fields, of which 1 to 8, 10 and 11 are read below.
            aLine_c = Replace(Replace(aLine_c, "<TRACKINGEVENT>", ""), "</TRACKINGEVENT>", "")

            Dim split_aLine_c() As Object = Split(aLine_c, "|+%=|")

            Dim condi_1_2_3_4_6 As Boolean = True
            If condi_1_2_3_4_6 = True Then
                Dim uid_pk_c As String = split_aLine_c(2)
                ' A position of 0 means the pk is not in the user table, and condi_1 then drops
                ' the line.
                Dim position_uid As Integer = returnPositionArray1(uid_pk_all, uid_pk_c)
                Dim condi_1 As Boolean = position_uid <> 0
                Dim session_c As String = split_aLine_c(8)
                Dim condi_2 As Boolean = session_c <> "-1"
                Dim eventType_c As String = split_aLine_c(1)
                Dim internalHandle_c As String = split_aLine_c(7)
                ' And binds tighter than Or, so this reads A Or (B And C) Or D. A line is dropped
                ' only when the data field starts with {"handler":", ends with either synthetic
                ' suffix, and the internal handle is empty. Example: data
                ' {"handler":"x","synthetic":true} with no handle gives A False, B True, C False,
                ' D False, so condi_3 is False and the line is skipped.
                Dim condi_3 As Boolean = (Left(eventType_c, 12) <> "{""handler"":""") Or (Right(eventType_c, 20) <> """,""synthetic"":false}") And (Right(eventType_c, 19) <> """,""synthetic"":true}") Or (internalHandle_c <> "")

                If condi_1 = True And condi_2 = True And condi_3 = True Then

                    data_acc_all(0, 0) = split_aLine_c(0)
                    data_acc_all(0, 1) = split_aLine_c(1)
                    ' position_uid is used as the row of uid_all, so columns A and B of
                    ' Data_userTable must stay row-aligned.
                    data_acc_all(0, 2) = uid_all(position_uid, 1)
                    data_acc_all(0, 3) = split_aLine_c(3)

                    ' The {unset id} placeholder becomes an empty string, so the emptiness tests
                    ' on discussion and group ids below treat unset ids as absent.
                    Dim content_id_c As String = Replace(split_aLine_c(4), "{unset id}", "")  '23/6/2015
                    Dim discussion_id_c As String = Replace(split_aLine_c(5), "{unset id}", "")
                    Dim group_id_c As String = Replace(split_aLine_c(6), "{unset id}", "")

                    data_acc_all(0, 4) = content_id_c
                    data_acc_all(0, 5) = discussion_id_c
                    data_acc_all(0, 6) = group_id_c
                    data_acc_all(0, 7) = split_aLine_c(7)
                    data_acc_all(0, 8) = split_aLine_c(10)

                    'timezone adjust
                    Dim timezone_time As String = ""
                    ' The last three characters are taken as the zone code; a timestamp shorter
                    ' than three characters raises an error and ends the import through the
                    ' handler.
                    timezone_time = split_aLine_c(11).Substring(split_aLine_c(11).Length - 3)
                    Dim add_hour As Integer
                    ' Hours added: CST 14, EST 13, EDT 12; HKT and any unlisted code add 0.
                    Select Case timezone_time
                        Case "CST"
                            add_hour = 14
                        Case "EST"
                            add_hour = 13
                        Case "EDT"
                            add_hour = 12
                        Case "HKT"
                            add_hour = 0
                        Case Else
                            add_hour = 0
                    End Select
                    ' Only the four listed suffixes, with their leading space, are stripped before
                    ' CDate, which parses with the current culture; an unparsable result goes to
                    ' the handler. Example: 08:00:00 EDT is stored in column J as 20:00:00 the
                    ' same day, and 23:00:00 CST becomes 13:00:00 on the next day.
                    Dim date_test As Date = CDate(Replace(Replace(Replace(Replace(split_aLine_c(11), " HKT", ""), " EDT", ""), " CST", ""), " EST", ""))
                    data_acc_all(0, 9) = DateAdd("h", add_hour, date_test)
                    data_acc_all(0, 10) = ""    '*** it will be assigned again in the following sub
                    data_acc_all(0, 11) = ""    '*** it will be assigned again in the following sub

                    event_type_acc = data_acc_all(0, position_eventType)
                    discussion_id_acc = data_acc_all(0, position_discussionId)
                    group_id_acc = data_acc_all(0, position_groupId)
                    internal_handle_acc = data_acc_all(0, position_handle)

                    ' R_acc_num counts kept lines only; the current line goes to sheet row
                    ' R_acc_num + 1 because row 1 holds the header, so the first kept line lands
                    ' on row 2.
                    R_acc_num = R_acc_num + 1
                    'refine event_type into component
                    event_category = "Content"

                    ' Each category block below is tested on its own, so one line may get a 1 in
                    ' several columns, and unmatched categories leave their cell empty. The column
                    ' number is the header position plus 1, so Content at position 12 goes to
                    ' column 13, M. Content needs the handle content, or no handle together with
                    ' the learning-unit display path.
                    Dim cc1 As Boolean = internal_handle_acc = "content"
                    Dim cc2 As Boolean = internal_handle_acc = ""
                    Dim cc3 As Boolean = event_type_acc = "/webapps/blackboard/execute/displayLearningUnit"
                    Dim condi_4_1 As Boolean = cc1 Or (cc2 And cc3)
                    If condi_4_1 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Grade Center"
                    If internal_handle_acc = "check_grade" Or internal_handle_acc = "view_attempts" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Groups"
                    ' Unlike Discussion Forum, Email, Assignment and Wikis, Groups does not
                    ' require an empty group id: any non-empty group id flags it.
                    If group_id_acc <> "" Or Left(internal_handle_acc, 8) = "cp_group" Or internal_handle_acc = "groups" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Announcement"
                    If internal_handle_acc = "my_announcements" Or internal_handle_acc = "announcements_entry" Or internal_handle_acc = "announcements" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    'newCat started
                    event_category = "Message"
                    If internal_handle_acc = "message_manager" Or internal_handle_acc = "messages" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Discussion Forum"
                    ' A discussion id counts here only outside groups; the same line with a group
                    ' id is flagged under Groups instead.
                    Dim enterDiscussion As Boolean = (group_id_acc = "") And (discussion_id_acc <> "")
                    If enterDiscussion = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Email"
                    Dim useEmail As Boolean = (group_id_acc = "")
                    ' Both the exact handle send_email and any handle starting with email_ count.
                    Dim useEmail2 As Boolean = (internal_handle_acc = "send_email") Or (Left(internal_handle_acc, 6) = "email_")
                    If useEmail = True And useEmail2 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Roster"
                    If internal_handle_acc = "student_roster" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Contacts"
                    If internal_handle_acc = "staff_information" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Journals"
                    Dim jc1 As Boolean = internal_handle_acc = "journal"
                    Dim jc2 As Boolean = internal_handle_acc = "journal_view"
                    Dim jc3 As Boolean = internal_handle_acc = "add_journal_entry"
                    Dim jc4 As Boolean = internal_handle_acc = "edit_journal_entry"
                    Dim jc5 As Boolean = internal_handle_acc = "view_draft_journal_entry"
                    If jc1 = True Or jc2 = True Or jc3 = True Or jc4 = True Or jc5 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Blogs"
                    Dim bc1 As Boolean = internal_handle_acc = "blogs"
                    Dim bc2 As Boolean = internal_handle_acc = "blog_view"
                    Dim bc3 As Boolean = internal_handle_acc = "add_blog_entry"
                    Dim bc4 As Boolean = internal_handle_acc = "edit_blog_entry"
                    Dim bc5 As Boolean = internal_handle_acc = "view_draft_blog_entry"
                    If bc1 = True Or bc2 = True Or bc3 = True Or bc4 = True Or bc5 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Glossary"
                    ' Any handle beginning with glossary counts, not only the exact word.
                    If Left(internal_handle_acc, 8) = "glossary" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Assignment"
                    Dim as1 As Boolean = group_id_acc = ""
                    ' Each prefix test compares the first N characters with a literal of exactly N
                    ' characters (20 here, then 18, 25 and 31 below), so changing a literal
                    ' requires changing its count.
                    Dim as2 As Boolean = Left(event_type_acc, 20) = "/webapps/assignment/"
                    If as1 = True And as2 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Test/survey"
                    ' Only these four exact assessment pages count; other paths under the
                    ' assessment area are not flagged.
                    If event_type_acc = "/webapps/assessment/take/launchAssessment.jsp" Or _
                       event_type_acc = "/webapps/assessment/take/launch.jsp" Or _
                       event_type_acc = "/webapps/assessment/take/submitted.jsp" Or _
                       event_type_acc = "/webapps/assessment/review/review.jsp" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    'newCat ended

                    'new category started
                    event_category = "Calendar"
                    If Left(event_type_acc, 18) = "/webapps/calendar/" Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Wikis"
                    Dim wc1 As Boolean = group_id_acc = ""
                    Dim wc2 As Boolean = Left(event_type_acc, 25) = "/webapps/Bb-wiki-BBLEARN/"
                    If wc1 = True And wc2 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    event_category = "Turnitin Assignments"
                    Dim tu1 As Boolean = Left(event_type_acc, 31) = "/webapps/turn-plgnhndl-BBLEARN/"
                    If tu1 = True Then
                        Globals.Application.ActiveSheet.Range(ColumnLetter(returnPositionArray(col_header, event_category) + 1) & (R_acc_num + 1)).Value = 1
                    End If

                    'newCat ended

                    event_type_acc = ""
                    discussion_id_acc = ""
                    group_id_acc = ""
                    internal_handle_acc = ""

                    ' Every 100,000 kept rows the current row is selected and the progress form is
                    ' redrawn.
                    If (R_acc_num Mod 100000 = 0) Then
                        Globals.Application.ActiveSheet.Range("A" & (R_acc_num + 1)).Select()
                        frm.Update()
                    End If

                    ' The 1-by-12 buffer fills A to L of the current row at once; K and L are
                    ' written empty here and replaced by formulas after the loop.
                    Globals.Application.ActiveSheet.Range("A" & (R_acc_num + 1) & ":L" & (R_acc_num + 1)) = data_acc_all
                End If
            End If
        Loop While aLine_c IsNot Nothing
        ' Reached only through Exit Do at end of file, since a Nothing line leaves the loop before
        ' the Loop While test.
        sr.Close()

        With Globals.Application.Worksheets("Overview")
            ' Formulas compute the earliest and latest column J timestamps; each cell is then set
            ' to its own value, so the period is kept as fixed numbers rather than live formulas.
            .Cells(4, 2).Value = "=min(Data_accTable!J:J)"
            .Cells(4, 3).Value = "=max(Data_accTable!J:J)"
            .Cells(4, 2).Value = .Cells(4, 2).Value
            .Cells(4, 3).Value = .Cells(4, 3).Value
            .Cells(4, 2).NumberFormat = "yyyy-mm-dd hh:mm:ss"
            .Cells(4, 3).NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End With

        ' Overview is reached through With, not Select, so ActiveSheet is still Data_accTable;
        ' subtracting the header gives the data row count, e.g. 501 filled cells in A give 500.
        ' With no data rows the loop below does not run.
        Dim num_rows As Long = _
            Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("A:A")) - 1
        Dim session_ft(num_rows - 1, 1) As Object

        For ii As Long = 0 To num_rows - 1
            session_ft(ii, 0) = "=IF(AND(Overview!$B$4<=J" & (ii + 2) & _
                                ",Overview!$C$4>=J" & (ii + 2) & _
                                "),I" & (ii + 2) & ",""" & """)"
            ' Column L keeps a K value only at its first appearance: the MATCH range grows from K1
            ' to the row above, so row 5 searches K1:K4, and a value already found there becomes
            ' an empty string.
            session_ft(ii, 1) = "=IF(ISNA(MATCH(K" & (ii + 2) & ",$K$1:K" & (ii + 1) & _
                ",0)),K" & (ii + 2) & ",""" & """)"
            Globals.Application.ActiveSheet.range("K" & (ii + 2)).value = session_ft(ii, 0)
            Globals.Application.ActiveSheet.range("L" & (ii + 2)).value = session_ft(ii, 1)
        Next

        '*** execution time
        With Globals.Application.Worksheets("Data_info")
            ' Next free row in Data_info column A, assuming column A is filled from row 1 without
            ' gaps.
            Dim lastRow As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim et As DateTime = DateTime.Now
            Dim elapsedTime As TimeSpan = et - st
            ' Logs the procedure's own name with the elapsed time formatted as hours, minutes and
            ' seconds.
            .Range("A" & lastRow & ":B" & lastRow).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                            elapsedTime.ToString("hh\:mm\:ss")}
        End With

        ' The normal path leaves here so the handler below runs only after an error.
        Exit Sub
nofile:
        ' sr is still Nothing when the failure comes before or while opening the file, such as a
        ' missing file or an empty file name, so only an opened reader is closed.
        If sr IsNot Nothing Then sr.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

End Module
