Partial Module solrazoLATool

    ''' <summary>
    ''' Fills Data_group from the group, group-membership and available-group-tool files: A:D one
    ''' row per group (A group id, B title, C number of members whose role is STUDENT, D the tools
    ''' available to the group), F:G one row per membership (F group id, G course membership id).
    ''' step_3_3_4 looks groups up in A:C by MATCH and step_3_3_8 reads F:G with CountA(G:G).
    ''' </summary>
    Private Sub step_3_2_1_Group(ByVal filepath As String, ByVal fileName_group As String, ByVal fileName_groupMember As String, ByVal fileName_groupTool As String)
        Dim d1 As System.DateTime = Date.Now

        ' Roles come from Data_userTable, whose E holds the course membership id and D the role,
        ' as checkrole reads them.
        Dim n_user As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").range("A:A")) - 1
        Dim userTable As Object(,) = Nothing
        If n_user > 0 Then
            userTable = Globals.Application.Worksheets("Data_userTable").Range("A2:E" & n_user + 1).Value
        End If

        Globals.Application.Worksheets("Data_group").Select()
        Globals.Application.ActiveSheet.range("A1:D1").value = New String() {"Group ID", "Group title", "Number of students", "Tools available"}
        Globals.Application.ActiveSheet.range("F1:G1").value = New String() {"Group ID", "Course membership ID"}

        Dim xmlDoc As Object
        Dim root As Object
        Dim c As Integer
        Dim k As Integer

        '----- group membership: GROUPID and COURSEMEMBERSHIPID of each record
        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(filepath & "\" & fileName_groupMember & ".dat")
        root = xmlDoc.DocumentElement
        Dim m_length As Integer = root.ChildNodes.length
        Dim member_array(m_length - 1, 1) As Object
        For c = 0 To m_length - 1
            For Each field In root.ChildNodes.item(c).ChildNodes
                If field.baseName = "GROUPID" Then member_array(c, 0) = field.attributes.item(0).text
                If field.baseName = "COURSEMEMBERSHIPID" Then member_array(c, 1) = field.attributes.item(0).text
            Next
        Next
        xmlDoc = Nothing

        '----- available group tools: GROUPID and TOOLHANDLE of each record
        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(filepath & "\" & fileName_groupTool & ".dat")
        root = xmlDoc.DocumentElement
        Dim t_length As Integer = root.ChildNodes.length
        Dim tool_array(t_length - 1, 1) As Object
        For c = 0 To t_length - 1
            For Each field In root.ChildNodes.item(c).ChildNodes
                If field.baseName = "GROUPID" Then tool_array(c, 0) = field.attributes.item(0).text
                If field.baseName = "TOOLHANDLE" Then tool_array(c, 1) = field.attributes.item(0).text
            Next
        Next
        xmlDoc = Nothing

        '----- groups: the record's first attribute is the group id, TITLE its title
        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(filepath & "\" & fileName_group & ".dat")
        root = xmlDoc.DocumentElement
        Dim g_length As Integer = root.ChildNodes.length
        Dim group_array(g_length - 1, 3) As Object
        For c = 0 To g_length - 1
            group_array(c, 0) = root.ChildNodes.item(c).attributes.item(0).text
            For Each field In root.ChildNodes.item(c).ChildNodes
                If field.baseName = "TITLE" Then group_array(c, 1) = field.attributes.item(0).text
            Next
            ' Only members with the STUDENT role count, as in a course forum, where the number
            ' of students is the number of rows of Data_userTable.
            Dim n_student As Integer = 0
            For k = 0 To m_length - 1
                If member_array(k, 0) = group_array(c, 0) And n_user > 0 Then
                    If checkrole(userTable, member_array(k, 1)) = "STUDENT" Then n_student = n_student + 1
                End If
            Next
            group_array(c, 2) = n_student
            ' The tools of one group are listed in file order, e.g. "discussion_board, email".
            Dim str_tools As String = ""
            For k = 0 To t_length - 1
                If tool_array(k, 0) = group_array(c, 0) Then
                    If str_tools <> "" Then str_tools = str_tools & ", "
                    str_tools = str_tools & tool_array(k, 1)
                End If
            Next
            group_array(c, 3) = str_tools
        Next
        xmlDoc = Nothing

        With Globals.Application.ActiveSheet
            If g_length > 0 Then .Range("A2:D" & g_length + 1).value = group_array
            If m_length > 0 Then .Range("F2:G" & m_length + 1).value = member_array
        End With

        Dim info_row As Integer
        With Globals.Application.Worksheets("Data_info")
            ' Takes the row after the last filled one, which assumes column A has no gaps.
            info_row = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim d2 As System.DateTime = Date.Now
            Dim used_time As System.TimeSpan
            used_time = d2 - d1
            .Range("A" & info_row & ":B" & info_row).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, used_time.ToString("hh\:mm\:ss")}
        End With
    End Sub

    ''' <summary>
    ''' Writes one row of Data_df_bypost per post, from row 2, forum by forum in the order given
    ''' and, within a forum, in document order of the MSG openings (a reply follows its parent).
    ''' B forum id; E:N forum title, published date, author name, author user id, thread title,
    ''' post id, parent post id, content, content without HTML tags, post status. step_3_3_6
    ''' writes the header and the formulas of the other columns.
    ''' </summary>
    Private Sub step_3_2_3_DF_bypost(ByVal filepath As String, ByVal filename_DF As Object)
        Dim d1 As System.DateTime = Date.Now

        ' Data_userTable G:I keep user id, user pk and name of every user (A:C before the
        ' non-students were deleted), so instructors' posts get their user id too.
        Dim n_user As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").range("G:G")) - 1
        Dim user_array As Object(,) = Nothing
        If n_user > 0 Then
            user_array = Globals.Application.Worksheets("Data_userTable").Range("G2:I" & n_user + 1).Value
        End If

        Globals.Application.Worksheets("Data_df_bypost").Select()
        Dim tempbasestr As String = frm.Label1.Text
        Dim row_post As Integer = 2

        Dim xmlDoc As Object
        Dim root As Object
        Dim n As Integer
        For n = 0 To UBound(filename_DF)
            xmlDoc = CreateObject("MSXML2.DOMDocument")
            xmlDoc.async = False
            xmlDoc.validateOnParse = False
            xmlDoc.resolveExternals = False
            xmlDoc.Load(filepath & "\" & filename_DF(n) & ".dat")
            root = xmlDoc.DocumentElement
            ' Same positions as step_3_2_2: the root's attribute is the forum id, the second child's
            ' attribute the forum title.
            Dim forum_ID As String = root.attributes.item(0).text
            Dim forum_title As String = root.ChildNodes.item(1).attributes.item(0).text
            Dim wholeXML As String = root.XML

            Dim msg_nodes() As Object = Nothing
            Dim msg_count As Integer = 0
            collectMSG(root, msg_nodes, msg_count)

            If msg_count > 0 Then
                ' Fields by posts, 0-based, as fun_countPreviousMsg expects (row 5 = post id):
                ' 0 forum title, 1 published date, 2 author name, 3 author user id, 4 thread title,
                ' 5 post id, 6 parent post id, 7 content, 8 content without tags, 9 status.
                Dim arrayDF(9, msg_count - 1) As Object
                Dim i As Integer
                For i = 0 To msg_count - 1
                    Dim msg As Object = msg_nodes(i)
                    Dim str_title As String = ""
                    Dim str_text As String = ""
                    Dim str_userpk As String = ""
                    Dim str_posted As String = ""
                    Dim str_status As String = ""
                    For Each field In msg.ChildNodes
                        If field.baseName = "TITLE" Then str_title = field.attributes.item(0).text
                        If field.baseName = "TEXT" Then str_text = field.text
                        If field.baseName = "USERID" Then str_userpk = field.attributes.item(0).text
                        If field.baseName = "POSTED" Then str_posted = field.attributes.item(0).text
                        If field.baseName = "MSGSTATUS" Then str_status = field.attributes.item(0).text
                    Next

                    arrayDF(0, i) = forum_title

                    ' The last three characters are the zone, shifted to HKT as the tracking and
                    ' gradebook readers do; only these four suffixes are stripped before CDate.
                    Dim add_hour As Integer
                    Select Case Right(str_posted, 3)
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
                    Dim date_posted As Date = CDate(Replace(Replace(Replace(Replace(str_posted, " HKT", ""), " EDT", ""), " CST", ""), " EST", ""))
                    arrayDF(1, i) = DateAdd("h", add_hour, date_posted)

                    ' The author's user pk is looked up in H; an unknown pk stays as it is.
                    arrayDF(2, i) = ""
                    arrayDF(3, i) = str_userpk
                    If n_user > 0 Then
                        For k As Integer = 1 To UBound(user_array, 1)
                            If user_array(k, 2) = str_userpk Then
                                arrayDF(2, i) = user_array(k, 3)
                                arrayDF(3, i) = user_array(k, 1)
                                Exit For
                            End If
                        Next
                    End If

                    ' "_41_1" gives the post id 41.
                    arrayDF(5, i) = CLng(Split(msg.attributes.item(0).text, "_")(1))

                    ' A post nested in another MSG is a reply: its parent is the earlier post
                    ' found by fun_countPreviousMsg, which returns the number of posts closed
                    ' between the parent and this one, so the parent is that many + 1 columns back.
                    ' A thread's first post has no parent and gives the thread its title.
                    arrayDF(4, i) = str_title
                    arrayDF(6, i) = "-"
                    If msg.ParentNode.baseName = "MSG" Then
                        Dim closed As Integer = fun_countPreviousMsg(wholeXML, arrayDF, i)
                        If closed >= 0 Then
                            arrayDF(4, i) = arrayDF(4, i - closed - 1)
                            arrayDF(6, i) = arrayDF(5, i - closed - 1)
                        End If
                    End If

                    arrayDF(7, i) = str_text
                    arrayDF(8, i) = RemoveHTMLtag(str_text)
                    arrayDF(9, i) = str_status

                    frm.Label1.Text = tempbasestr & StrDup(i Mod 10, ".")
                    frm.Update()
                Next i

                ' fun_transpose turns the fields x posts array into one row per post, so the
                ' forum's posts are written in one go, e.g. 6 posts from row 2 fill E2:N7.
                With Globals.Application.ActiveSheet
                    .Range("B" & row_post & ":B" & row_post + msg_count - 1).value = forum_ID
                    .Range("E" & row_post & ":N" & row_post + msg_count - 1).value = fun_transpose(arrayDF)
                End With
                row_post = row_post + msg_count
            End If
            xmlDoc = Nothing
        Next n

        If row_post > 2 Then
            Globals.Application.ActiveSheet.Range("F2:F" & row_post - 1).NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End If

        Dim info_row As Integer
        With Globals.Application.Worksheets("Data_info")
            ' Takes the row after the last filled one, which assumes column A has no gaps.
            info_row = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim d2 As System.DateTime = Date.Now
            Dim used_time As System.TimeSpan
            used_time = d2 - d1
            .Range("A" & info_row & ":B" & info_row).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, used_time.ToString("hh\:mm\:ss")}
        End With
    End Sub

    ''' <summary>
    ''' Appends the MSG elements below node to msg_nodes in document order of their openings: a
    ''' post first, then the replies nested in it.
    ''' </summary>
    Private Sub collectMSG(ByVal node As Object, ByRef msg_nodes() As Object, ByRef msg_count As Integer)
        For Each child In node.ChildNodes
            If child.baseName = "MSG" Then
                ReDim Preserve msg_nodes(msg_count)
                msg_nodes(msg_count) = child
                msg_count = msg_count + 1
            End If
            ' Posts sit in the MESSAGES element or inside their parent post; the fields of a
            ' post (TITLE, TEXT, ...) hold no posts and are not searched.
            If child.baseName = "MSG" Or child.baseName = "MESSAGES" Then collectMSG(child, msg_nodes, msg_count)
        Next
    End Sub

End Module
