Imports Microsoft.Office.Interop

Partial Module solrazoLATool


    '****************
    'Discussion forum 
    Sub runDFData()
        'check if the entire sheet has been imported or not.
        If Globals.Application.ActiveSheet Is Nothing Then
            MsgBox("Please import data first", vbOKOnly, "Import data first")
            Exit Sub
        End If

        Dim complete_data = False
        Dim DF = False
        ' An "Overview" sheet shows the data was imported, and a "DiscussionForum" sheet shows the
        ' report already exists.
        For i = 1 To Globals.Application.Worksheets.Count
            Select Case Globals.Application.Worksheets(i).Name
                Case "Overview"
                    complete_data = True
                Case "DiscussionForum"
                    DF = True
                Case Else
            End Select
        Next

        If complete_data = False Then
            MsgBox("Please import data first", vbOKOnly, "Import data first")
        Else
            'Run DF if it's not already
            If DF = True Then
                ' An existing report is only selected, never rebuilt.
                Globals.Application.Worksheets("DiscussionForum").select()
                MsgBox("The discussion forum report has been generated.", vbOKOnly, "DF report")
            Else
                'The report needs to be generated
                Globals.Application.ScreenUpdating = False 'Turning this off will prevent chart from automatically changing to workbook size.
                Dim starttime As DateTime = DateTime.Now

                'show progress bar
                frm.Label1.Text = "Creating worksheets"
                frm.Show()

                'Now run all the necessary modules
                Call unprotectwb()

                Call step_3_1_2_creatingsheet3()


                'enable next page
                Dim forum_group As String = ""
                Dim forum_groupMember As String = ""
                Dim forum_avai As String = ""
                Dim forum_conf As String = ""

                Dim forum_boards As Object
                Dim totalf As Integer = 0
                ' CountA counts non-empty cells, so the loop only reaches every record if column E
                ' has no blank rows above the last one.
                Dim usedrow_Datainfo As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_info").range("E:E"))
                For row As Integer = 1 To usedrow_Datainfo
                    If Globals.Application.Worksheets("Data_info").range("E" & row).value = "course/x-bb-group" Then
                        ' When several rows carry the same type, the last one read wins. The same
                        ' holds for the membership, availability and conference ids.
                        forum_group = Globals.Application.Worksheets("Data_info").range("F" & row).value 'This stores the id for group (enable next page button).
                    End If
                    If Globals.Application.Worksheets("Data_info").range("E" & row).value = "membership/x-bb-groupmembership" Then
                        forum_groupMember = Globals.Application.Worksheets("Data_info").range("F" & row).value
                    End If
                    If Globals.Application.Worksheets("Data_info").range("E" & row).value = "course/x-bb-availgrouptool" Then
                        forum_avai = Globals.Application.Worksheets("Data_info").range("F" & row).value
                    End If
                    'filter(s) for discussion data list:
                    If Globals.Application.Worksheets("Data_info").range("E" & row).value = "resource/x-bb-discussionboard" And Globals.Application.Worksheets("Data_info").range("G" & row).value = "-" Then
                        ' The array grows by one slot per matching row. For three matches it holds
                        ' indices 0 to 2 and totalf ends at 3.
                        ReDim Preserve forum_boards(totalf)
                        forum_boards(totalf) = Globals.Application.Worksheets("Data_info").range("F" & row).value
                        totalf += 1
                    End If
                    If Globals.Application.Worksheets("Data_info").range("E" & row).value = "resource/x-bb-conference" Then
                        forum_conf = Globals.Application.Worksheets("Data_info").range("F" & row).value
                    End If
                Next

                Dim folderPath As String = Globals.Application.Worksheets("Data_info").range("B2").value



                ' The group page needs all three ids, so it is built only when every one was
                ' found.
                If forum_group <> "" And forum_groupMember <> "" And forum_avai <> "" Then
                    'This specifies it's the first page imported.

                    'create Group page
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbNewLine & "Extracting group information"
                    Call step_3_2_1_Group(folderPath, forum_group, forum_groupMember, forum_avai)

                End If

                ' forum_boards is Nothing when no discussion board row passed the filter, so the
                ' whole post pipeline is skipped.
                If Not forum_boards Is Nothing Then 'Discussion forum is present in the course
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbNewLine & "Extracting post data"
                    'extract discussion board
                    Call step_3_2_2_DF_byforum(folderPath, forum_conf, forum_boards)

                    'extract data into DF_bypost page
                    Call step_3_2_3_DF_bypost(folderPath, forum_boards)

                    'create conclusion sheet
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbNewLine & "Summarising the data"
                    ' The summary steps run only after both extraction calls above have filled
                    ' their sheets.
                    Call step_3_3_4_DF_byforum()
                    Call step_3_3_5_DiscussionForum() 'Create the conversation column
                    Call step_3_3_6_DF_bypost()
                    Call step_3_3_7_DF_bydate()
                    Call step_3_3_8_DF_byauthor()
                    Call step_3_3_9_DF_byforum2()

                    'DF
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbNewLine & "Plotting graphs and creating tables"
                    Call step_3_4_1_DF_print()

                End If

                frm.Label1.Text = frm.Label1.Text & " - Done"
                Call step_1_5_1_hideworksheets()
                'protect worksheet
                Call protectwb()

                'close progress bar
                frm.Hide()

                Dim endtime As DateTime = DateTime.Now
                Dim duration As TimeSpan = endtime - starttime
                Globals.Application.ScreenUpdating = True
                ' The "hh" TimeSpan format shows only the hour part, so a run of 1 day 2 hours
                ' prints as 02:00:00.
                MsgBox("The discussion forum report has been generated. " & vbNewLine & "Processing time: " & duration.ToString("hh\:mm\:ss") & "s.", vbOKOnly, "DF report")

                'fill in timestamps
                With Globals.Application.Worksheets("Data_info")
                    ' The three timestamp rows are appended just below the count of filled cells
                    ' in column A. With 10 filled cells they land in rows 11 to 13.
                    Dim usedrow_TimeStamp As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A"))
                    ' The 3×1 two-dimensional array matches the shape of the three-row, one-column
                    ' range.
                    .Range("A" & usedrow_TimeStamp + 1 & ":A" & usedrow_TimeStamp + 3).Value = New String(,) _
                    {{"Total time used"}, {"Starting time"}, {"Ending time"}}

                    .Range("B" & usedrow_TimeStamp + 1 & ":B" & usedrow_TimeStamp + 3).Value = New String(,) _
                    {{duration.ToString("hh\:mm\:ss")}, {starttime.ToString("yyyy-MM-dd HH\:mm\:ss")}, {endtime.ToString("yyyy-MM-dd HH\:mm\:ss")}}
                End With
            End If
        End If
    End Sub


End Module
