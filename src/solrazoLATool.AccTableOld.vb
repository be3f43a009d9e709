' Reads a delimited tracking-event log whose name and folder come from the Data_info sheet. It
' keeps only records from month "2017-07" that belong to a user listed in Data_userTable, have a
' session and are not a bare handler payload. Each kept record becomes one row of Data_accTable:
' twelve copied or cleaned fields in A:L and seventeen 0/1 category flags in M:AC. Afterwards it
' fixes the earliest and latest timestamps into Overview B4:C4, blanks columns K and L, and logs
' the run time to Data_info. All reads and writes go through ActiveSheet, so each sheet is
' selected before it is used, and Data_accTable stays active from the header row to the clearing
' loop.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.IO


Partial Module solrazoLATool
    Private Sub step_1_2_4_accTable_old()

        ' The start time is kept so that the elapsed time can be logged to Data_info when the run
        ' finishes.
        Dim startDatetime As DateTime
        startDatetime = DateTime.Now

        Globals.Application.Worksheets("Data_info").Select()
        ' Cell B2 of Data_info holds the folder that the log file is read from.
        Dim strFolder As String = Globals.Application.ActiveSheet.range("B2").value

        Dim fileName As String = ""



        ' CountA counts the non-empty cells in column E, and rows 1 to that count are scanned for
        ' the tracking-event entry.
        Dim numItems As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("E:E"))

        For i As Integer = 1 To numItems
            ' If several rows match, the last match gives fileName.
            If Globals.Application.ActiveSheet.range("E" & i).value = "course/x-bb-trackingevent" Then fileName = CStr(Globals.Application.ActiveSheet.range("F" & i).value)
        Next


' From here on, any runtime error jumps to ErrHandler, which closes the file and passes the error on
' to the caller; the date range and the run time are not written.
On Error GoTo ErrHandler

        Globals.Application.Worksheets("Data_userTable").Select()

        Dim sortList_userID As Object(,)
        Dim sortList_userPK As Object(,)

        ' The value of a multi-cell range is a 1-based two-dimensional array, so a matched user is
        ' read later as sortList_userID(userNO, 1).
        sortList_userID = rangeValueArray(Globals.Application.ActiveSheet.Range("A2", "A" & (numUser_UT + 1)))
        ' numUser_UT is a module-level count of users, so rows 2 to numUser_UT+1 hold the user IDs
        ' (column A) and PKs (column B) side by side, with matching positions.
        sortList_userPK = rangeValueArray(Globals.Application.ActiveSheet.Range("B2", "B" & (numUser_UT + 1)))

        '############################結構➊
        'sorTable是一個一維表格，作用是為dataTable的欄目標題

        Globals.Application.Worksheets("Data_accTable").Select()


        Dim v_filePath As String
        ' The log file is expected at <folder>\<fileName>.dat.
        v_filePath = strFolder & "\" & fileName & ".dat"

        Dim strLine As String

        Dim sorTable(27) As Object
        ' Split yields 29 names, and their order fixes the column layout: positions 0–11 are A:L
        ' and positions 12–28 are the flag columns M:AC.
        sorTable = Split("event type,data,user pk,course id,content id,discussion id,group id,internal handle,session id,timestamp,session id in the period,session id in the period (no duplicate),Content,Grade Center,Groups,Assignment,Test/survey,Announcement,Email,Message,Discussion Board,Journals,Blogs,Wikis,Turnitin Assignments,Glossary,Calendar,Roster,Contacts", ",")

        Globals.Application.ActiveSheet.Cells(1, 1).Select()
        ' Writes the header row A1:AC1 by stepping right from A1.
        For v_column As Integer = 1 To UBound(sorTable) + 1
            Globals.Application.ActiveCell.Offset(0, v_column - 1).value = sorTable(v_column - 1)
        Next

        Dim v_loopLine As Long

        Dim v_oneLine_acc() As Object
        ' Holds one output row for A:L. Index 1 is data, 5 is discussion id, 6 is group id and 7
        ' is internal handle, which the sorNO_ lookups below read back.
        Dim v_oneLine_acc1(0, 11) As Object
        Dim v_loopItem As Integer = 1

        ' Holds the seventeen 0/1 flags written to M:AC. Every slot is set on each kept record, so
        ' no value carries over from the previous one.
        Dim v_oneLine_acc2(0, 16) As Object

        Dim stringData As String = ""
        Dim stringDiscussionID As String = ""
        Dim stringGroupID As String = ""
        Dim stringInternalHandle As String = ""
        Dim vTitle As String = ""


        Dim sorNO_data As Integer = returnPositionArray(sorTable, "data")
        Dim sorNO_discussionID As Integer = returnPositionArray(sorTable, "discussion id")
        Dim sorNO_groupID As Integer = returnPositionArray(sorTable, "group id")
        Dim sorNO_internalHandle As Integer = returnPositionArray(sorTable, "internal handle")



        progressBaseText = frm.Label1.Text


        ' The reader opens only after On Error is set, so ErrHandler can close it if any later
        ' step fails.
        Dim sr As StreamReader = New StreamReader(v_filePath)

        Dim userNO As Integer

        Dim v_yearMonth As String
        Dim v_user_pk As String
        Dim v_checkIFUserID As Boolean
        Dim v_checkIFSession As Boolean
        Dim v_data As String
        Dim v_internalHandle As String
        Dim v_checkIFNotHandler As Boolean
        Dim v_cond1 As Boolean
        Dim v_cond2 As Boolean
        Dim v_cond3 As Boolean
        Dim v_cond4 As Boolean
        Dim v_cond5 As Boolean

        Do

            strLine = sr.ReadLine()

            ' At end of file ReadLine returns Nothing, so reading stops here. A blank line inside
            ' the file is skipped.
            If strLine Is Nothing Then
                Exit Do
            End If
            If strLine = "" Then Continue Do

            v_loopItem = v_loopItem + 1
            ' Removes the wrapping tags so that the first and last fields split cleanly on the
            ' "|+%=|" delimiter.
            strLine = Replace(Replace(strLine, "<TRACKINGEVENT>", ""), "</TRACKINGEVENT>", "")

            v_oneLine_acc = Split(strLine, "|+%=|")
            ' Field 11 is the timestamp. Its first seven characters are compared with "2017-07",
            ' so only that month is kept.
            v_yearMonth = Left(v_oneLine_acc(11), 7)

            If v_yearMonth = "2017-07" Then

                v_user_pk = v_oneLine_acc(2)

                ' returnPositionArray1 gives 0 when the PK is not in the list. Otherwise the
                ' position indexes the matching user ID in the 1-based array.
                userNO = returnPositionArray1(sortList_userPK, v_user_pk)
                '檢查User存在不存在 (機構內)
                v_checkIFUserID = userNO <> 0

                ' A session field of "-1" drops the record.
                v_checkIFSession = CStr(v_oneLine_acc(8)) <> "-1"


                v_data = v_oneLine_acc(1)

                v_internalHandle = v_oneLine_acc(7)
                ' VB evaluates And before Or, so the record passes if data does not start with the
                ' handler prefix, or if it ends in neither synthetic suffix, or if the internal
                ' handle is non-empty.
                v_checkIFNotHandler = (Left(v_data, 12) <> "{""handler"":""") Or (Right(v_data, 20) <> """,""synthetic"":false}") And (Right(v_data, 19) <> """,""synthetic"":true}") Or v_internalHandle <> ""

                If v_checkIFUserID And v_checkIFSession And v_checkIFNotHandler Then
                    v_oneLine_acc1(0, 0) = v_oneLine_acc(0)
                    v_oneLine_acc1(0, 1) = v_oneLine_acc(1)
                    v_oneLine_acc1(0, 2) = sortList_userID(userNO, 1)
                    v_oneLine_acc1(0, 3) = v_oneLine_acc(3)
                    ' The "{unset id}" placeholder in content, discussion and group id becomes an
                    ' empty string, and the later tests compare these against "".
                    v_oneLine_acc1(0, 4) = Replace(CStr(v_oneLine_acc(4)), "{unset id}", "")
                    v_oneLine_acc1(0, 5) = Replace(CStr(v_oneLine_acc(5)), "{unset id}", "")
                    v_oneLine_acc1(0, 6) = Replace(CStr(v_oneLine_acc(6)), "{unset id}", "")
                    v_oneLine_acc1(0, 7) = v_oneLine_acc(7)
                    v_oneLine_acc1(0, 8) = v_oneLine_acc(10)
                    ' Strips the EST, EDT and CST zone suffixes from the timestamp stored in
                    ' column J.
                    v_oneLine_acc1(0, 9) = Replace(Replace(Replace(CStr(v_oneLine_acc(11)), " EST", ""), " EDT", ""), " CST", "")
                    v_oneLine_acc1(0, 10) = ""
                    v_oneLine_acc1(0, 11) = ""

                    '#################以下為另一個表格orderTable
                    '定義Assignment -> 1
                    '###########################################---------Start-----------############################
                    stringData = v_oneLine_acc1(0, sorNO_data)
                    ' The fields are read back by their header position, so these reads depend on
                    ' v_oneLine_acc1 keeping the sorTable column order.
                    stringDiscussionID = v_oneLine_acc1(0, sorNO_discussionID)
                    stringGroupID = v_oneLine_acc1(0, sorNO_groupID)
                    stringInternalHandle = v_oneLine_acc1(0, sorNO_internalHandle)

                    '第一部分Assignment定義######################################################################################################################################################################################
                    '部分變數定義
                    vTitle = "Content"
                    v_cond1 = stringInternalHandle = "content"
                    v_cond2 = stringInternalHandle = ""
                    v_cond3 = stringData = "/webapps/blackboard/execute/displayLearningUnit"

                    ' And binds tighter than Or, so this is content handle, or (empty handle and
                    ' the learning-unit page).
                    If v_cond1 Or v_cond2 And v_cond3 Then

                        ' The offset of 12 maps a header position onto a flag slot: "Content" at
                        ' 12 lands in slot 0, and "Contacts" at 28 lands in slot 16, the last of
                        ' the 17 slots. Because every block looks up its slot by name, the order
                        ' of the blocks below does not have to follow the column order.
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Grade Center"
                    If stringInternalHandle = "check_grade" Or stringInternalHandle = "view_attempts" Then
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Groups"
                    ' A non-empty group id alone is enough to set Groups, so a group discussion
                    ' sets Groups but not Discussion Board (see below).
                    If stringGroupID <> "" Or Left(stringInternalHandle, 8) = "cp_group" Or stringInternalHandle = "groups" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Announcement"
                    If stringInternalHandle = "my_announcements" Or stringInternalHandle = "announcements_entry" Or stringInternalHandle = "announcements" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Message"
                    If stringInternalHandle = "message_manager" Or stringInternalHandle = "messages" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Discussion Board"
                    ' Discussion Board counts only discussions outside a group.
                    v_cond1 = stringGroupID = "" And stringDiscussionID <> ""

                    If v_cond1 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Email"
                    v_cond1 = stringGroupID = ""
                    ' Matches either the exact handle or any handle with the "email_" prefix, and
                    ' only when no group id is set.
                    v_cond2 = stringInternalHandle = "send_email" Or Left(stringInternalHandle, 6) = "email_"
                    If v_cond1 And v_cond2 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Roster"
                    If stringInternalHandle = "student_roster" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Contacts"
                    If stringInternalHandle = "staff_information" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Journals"
                    v_cond1 = stringInternalHandle = "journal"
                    v_cond2 = stringInternalHandle = "journal_view"
                    v_cond3 = stringInternalHandle = "add_journal_entry"
                    v_cond4 = stringInternalHandle = "edit_journal_entry"
                    v_cond5 = stringInternalHandle = "view_draft_journal_entry"
                    If v_cond1 Or v_cond2 Or v_cond3 Or v_cond4 Or v_cond5 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Blogs"
                    v_cond1 = stringInternalHandle = "blogs"
                    v_cond2 = stringInternalHandle = "blog_view"
                    v_cond3 = stringInternalHandle = "add_blog_entry"
                    v_cond4 = stringInternalHandle = "edit_blog_entry"
                    v_cond5 = stringInternalHandle = "view_draft_blog_entry"
                    If v_cond1 Or v_cond2 Or v_cond3 Or v_cond4 Or v_cond5 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Glossary"
                    ' Any handle that begins with "glossary" counts.
                    v_cond1 = Left(stringInternalHandle, 8) = "glossary"
                    If v_cond1 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Assignment"
                    ' Assignment and Wikis both require an empty group id, as Email and Discussion
                    ' Board do.
                    If stringGroupID = "" And Left(stringData, 20) = "/webapps/assignment/" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If


                    vTitle = "Test/survey"
                    ' Only these four exact assessment pages count. Other pages under the same
                    ' path leave the flag at 0.
                    If stringData = "/webapps/assessment/take/launchAssessment.jsp" Or stringData = "/webapps/assessment/take/launch.jsp" Or stringData = "/webapps/assessment/take/submitted.jsp" Or stringData = "/webapps/assessment/review/review.jsp" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Calendar"

                    If Left(stringData, 18) = "/webapps/calendar/" Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Wikis"
                    v_cond1 = stringGroupID = ""
                    v_cond2 = Left(stringData, 25) = "/webapps/Bb-wiki-BBLEARN/"
                    If v_cond1 And v_cond2 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    vTitle = "Turnitin Assignments"
                    v_cond1 = Left(stringData, 31) = "/webapps/turn-plgnhndl-BBLEARN/"
                    If v_cond1 Then

                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 1
                    Else
                        v_oneLine_acc2(0, returnPositionArray(sorTable, vTitle) - 12) = 0
                    End If
                    ' Clears the working strings after the flags for this record are set.
                    stringData = ""
                    stringDiscussionID = ""
                    stringGroupID = ""
                    stringInternalHandle = ""
                    '###########################################---------End-----------############################
                    'orderTable定義完畢

                    If v_loopLine Mod 100000 = 0 Then
                        Globals.Application.ActiveSheet.Range("A" & v_loopLine + 1).select()
                        frm.Update()
                    End If
                    v_loopLine = v_loopLine + 1

                    ' After the increment, record n goes to row n+1, so the first kept record
                    ' lands in row 2 below the header.
                    Globals.Application.ActiveSheet.Range("A" & v_loopLine + 1 & ":L" & v_loopLine + 1) = v_oneLine_acc1
                    Globals.Application.ActiveSheet.Range("M" & v_loopLine + 1 & ":AC" & v_loopLine + 1).value = v_oneLine_acc2
                End If
            End If

        Loop Until strLine Is Nothing
        sr.Close()

        'end 寫入excel
        'end 寫入excel
        'end 寫入excel
        'end 寫入excel


        With Globals.Application.Worksheets("Overview")
            ' Each formula is written first and then replaced by its own value, so B4 and C4 keep
            ' fixed results after Data_accTable changes. Only the Overview cells are addressed,
            ' and ActiveSheet stays on Data_accTable.
            .Cells(4, 2).Value = "=min(Data_accTable!J:J)"
            .Cells(4, 3).Value = "=max(Data_accTable!J:J)"
            .Cells(4, 2).Value = .Cells(4, 2).Value
            .Cells(4, 3).Value = .Cells(4, 3).Value
            .Cells(4, 2).NumberFormat = "yyyy-mm-dd hh:mm:ss"
            .Cells(4, 3).NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End With


        ' CountA over column A minus one for the header gives the number of data rows. For
        ' example, 501 filled cells means rows 2–501 are cleared in K and L.
        Dim endRow As Long = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("A:A")) - 1


        For f As Long = 0 To endRow - 1
            Globals.Application.ActiveSheet.range("K" & (f + 2)).value = ""
            Globals.Application.ActiveSheet.range("L" & (f + 2)).value = ""
        Next

        ' The next empty row below the filled cells of Data_info column A receives the log entry.
        Dim infoRow As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_info").range("A:A")) + 1


        Dim endDatetime As DateTime
        endDatetime = DateTime.Now

        Dim procTime As TimeSpan = endDatetime - startDatetime
        With Globals.Application.Worksheets("Data_info")
            ' Writes the method's own name to column A and the elapsed time as hh:mm:ss to column
            ' B.
            .Range("A" & infoRow & ":B" & infoRow).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod.Name, procTime.ToString("hh\:mm\:ss")}
        End With

        Exit Sub

ErrHandler:
        ' sr is Nothing when the failure happens before the file is opened, for instance in the
        ' user-table read.
        If sr IsNot Nothing Then sr.Close()
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

End Module
