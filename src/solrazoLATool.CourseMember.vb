' Loads a course-membership XML data file and copies three attribute values per member into
' columns A to C of the Data_courseMember sheet. The folder comes from Data_info cell B2, and the
' file name from column F of the first row whose column E holds the membership type. For each
' child of the root, it takes the first attribute of its first child, the first attribute of its
' second child, and its own first attribute. Finally it logs the method name and elapsed time to
' Data_info, while numUser_CM keeps the member count.
Partial Module solrazoLATool
    Dim numUser_CM As Integer

    Private Sub step_1_2_2_courseMember()
        Dim time_start As Date = Date.Now

        Application.Worksheets("Data_info").Select()
        Dim folder_CourseMembership As String = Application.ActiveSheet.Range("B2").value

        Dim fileName As String = ""
        ' The scan covers rows 1 to the count of nonblank cells in column E.
        Dim rowCount As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("E:E"))
        For i As Integer = 1 To rowCount
            If Application.ActiveSheet.Range("E" & i).value = "membership/x-bb-coursemembership" Then
                fileName = Application.ActiveSheet.Range("F" & i).value
                Exit For
            End If
        Next


        Application.Worksheets("Data_courseMember").Select()

        Dim xmlDoc, root
        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False

        xmlDoc.Load(folder_CourseMembership & "\" & fileName & ".dat")
        root = xmlDoc.DocumentElement
        Dim memberIndex As Integer = 1
        numUser_CM = root.ChildNodes.Length

        ' Bounds are upper indexes, so each array has Length+1 rows and one column; with 3 members
        ' only rows 0 to 2 are filled and written to rows 2 to 4.
        Dim userPK(root.ChildNodes.Length, 0), userRole(root.ChildNodes.Length, 0), userMembershipID(root.ChildNodes.Length, 0)
        For memberIndex = 0 To numUser_CM - 1
            ' Attributes and child nodes are taken by position, not by name.
            userPK(memberIndex, 0) = root.ChildNodes.item(memberIndex).ChildNodes.item(0).Attributes.Item(0).Value
            userRole(memberIndex, 0) = root.ChildNodes.item(memberIndex).ChildNodes.item(1).Attributes.Item(0).Value
            userMembershipID(memberIndex, 0) = root.ChildNodes.item(memberIndex).Attributes.Item(0).Value
        Next memberIndex
        xmlDoc = Nothing

        Dim intItemCount As Integer = root.ChildNodes.length

        Application.ActiveSheet.Range("A1:C1").Value = (New String() {"user pk", "user role", "user membership ID"})
        Application.ActiveSheet.Range("A2:A" & intItemCount + 1).Value = userPK
        Application.ActiveSheet.Range("B2:B" & intItemCount + 1).Value = userRole
        Application.ActiveSheet.Range("C2:C" & intItemCount + 1).Value = userMembershipID

        ' save time used to run STEP 1.2.2
        With Application.Worksheets("Data_info")
            ' The log goes one row past the count of nonblank cells in column A.
            Dim nextRow As Integer = Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim time_end As Date = Date.Now
            Dim time_span As TimeSpan = time_end - time_start
            .Range("A" & nextRow & ":B" & nextRow).Value = (New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, time_span.ToString("hh\:mm\:ss")})
        End With
    End Sub
End Module
