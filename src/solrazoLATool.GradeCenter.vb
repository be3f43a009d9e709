' Reads a gradebook export into the Data_grades worksheet. It looks up the export's file name in
' Data_info, loads that XML file, and walks every outcome definition, building one row per
' override grade and one per attempt. Membership IDs in each outcome are matched against the user
' table to get student names, and attempt times are shifted by a fixed number of hours chosen from
' their time zone suffix. Rows are collected in a fields-by-rows array; every row goes to columns
' U:AD, while rows whose status is neither "In Progress" nor "Needs Grading" go to A:J. The run
' time is appended to Data_info, and the progress label on frm is refreshed while parsing.
Partial Module solrazoLATool
    Private Sub step_2_2_1_gradeCenter()
        Dim t1 As Date = Date.Now
        Dim UpdatedDate As Date
        ' CountA counts the non-blank cells in column A, so subtracting one for the header gives
        ' the user count, as long as the column has no gaps. The result goes into a module-level
        ' variable that other steps can read. Names (column A) and IDs (column E) are read over
        ' the same rows, so a position in userID points at the matching name.
        numUser_UT = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").Range("A:A")) - 1
        Dim userName As Object(,) = rangeValueArray(Globals.Application.Worksheets("Data_userTable").Range("A2", "A" & numUser_UT + 1))
        Dim userID As Object(,) = rangeValueArray(Globals.Application.Worksheets("Data_userTable").Range("E2", "E" & numUser_UT + 1))
        Globals.Application.Worksheets("Data_grades").Select()

        ' Both header blocks match: A:J later holds the filtered rows and U:AD holds every parsed
        ' row.
        Globals.Application.ActiveSheet.Range("A1:J1").value = {"Grade Title", "Student Name", "Grade", "Score", "Possible grades", "Aggregation", "Datetime(attempt)", "Status", "Exempt", "Override"}
        Globals.Application.ActiveSheet.Range("U1:AD1").value = {"Grade Title", "Student Name", "Grade", "Score", "Possible grades", "Aggregation", "Datetime(attempt)", "Status", "Exempt", "Override"}
        Dim Target_folder As String = Globals.Application.Worksheets("Data_info").range("B2").value
        Dim Target_extractData = ""
        Dim LastRow As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_info").range("E:E"))

        ' Every row of Data_info column E is checked, and the last one labelled
        ' "course/x-bb-gradebook" wins. If none matches, the name stays empty and the path becomes
        ' just the folder plus ".dat".
        For i = 1 To LastRow
            If Globals.Application.Worksheets("Data_info").range("E" & i).value = "course/x-bb-gradebook" Then Target_extractData = Globals.Application.Worksheets("Data_info").range("F" & i).value
        Next i

        'Create object to XMLfile
        Dim xmlDoc = CreateObject("MSXML2.DOMDocument")
        ' Synchronous loading makes DocumentElement usable as soon as Load returns; no validation
        ' or external resolution is done.
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(Target_folder & "\" & Target_extractData & ".dat")
        Dim rootElement = xmlDoc.DocumentElement

        Dim count = 0
        Dim position = 0
        ' Finds the index of the OUTCOMEDEFINITIONS child. If none matches, position stays 0 and
        ' the first child is walked instead.
        For Each childNode In rootElement.ChildNodes
            If childNode.BaseName = "OUTCOMEDEFINITIONS" Then
                position = count
                Exit For
            End If
            count = count + 1
        Next
        Dim LastRow1 As Integer = 1
        ' The field index is the first dimension and the row the second, because ReDim Preserve
        ' can only grow the last dimension. Each new row extends the array by one, and Transpose
        ' later turns it into sheet rows. LastRow1 is always one past the last filled row.
        Dim gradeArray(9, 0) As Object
        Dim p1 As String = ""
        ' progressBaseText keeps the label text from before parsing, so the dots added below
        ' replace the previous ones rather than piling onto them.
        progressBaseText = frm.Label1.Text
        Dim count1 As Integer = 0
        ' From here on, any runtime error jumps to ERR_, which shows a message and skips whatever
        ' writes remain, including the timing row. Examples are a missing attribute or sibling, or
        ' a date that won't convert.
        On Error GoTo ERR_:
        For Each definitionNode In rootElement.ChildNodes.Item(position).ChildNodes
            Dim valueName = ""
            Dim displayName As String = ""
            Dim AGGREGATIONMODEL = ""
            Dim POINTSPOSSIBLE = ""
            Dim membershipID As String = ""
            Dim grade As String = ""
            Dim score As String = ""
            Dim status As String = ""
            Dim exempt As String = ""
            ' Children are read in document order, so a non-empty DISPLAY_TITLE only replaces the
            ' title when it comes after TITLE.
            For Each nn In definitionNode.ChildNodes
                If nn.BaseName = "TITLE" Then
                    valueName = nn.Attributes.Item(0).value
                    count1 = count1 + 1
                End If
                If nn.BaseName = "DISPLAY_TITLE" Then
                    displayName = nn.Attributes.Item(0).value
                    If displayName <> "" Then
                        valueName = displayName
                    End If
                End If
                If nn.BaseName = "AGGREGATIONMODEL" Then AGGREGATIONMODEL = nn.Attributes.Item(0).Value
                If nn.BaseName = "POINTSPOSSIBLE" Then POINTSPOSSIBLE = nn.Attributes.Item(0).Value
                If nn.BaseName = "OUTCOMES" And nn.ChildNodes.Length >= 1 Then
                    For Each outcomeNode In nn.ChildNodes
                        For ck = 0 To outcomeNode.ChildNodes.Length - 1
                            ' membershipID carries over between outcomes and only changes when a
                            ' COURSEMEMBERSHIPID child is met, so it must come before the
                            ' OVERRIDE_GRADE and ATTEMPTS children of its outcome.
                            If outcomeNode.ChildNodes.Item(ck).BaseName = "COURSEMEMBERSHIPID" Then membershipID = outcomeNode.ChildNodes.Item(ck).Attributes.Item(0).Value
                            If outcomeNode.ChildNodes.Item(ck).BaseName = "OVERRIDE_GRADE" Then
                                ' Override rows take their fields from fixed neighbours: grade
                                ' from this element's text, score from the next sibling's text,
                                ' the date from the attribute of the sibling two ahead, and exempt
                                ' from the sibling just before. The code depends on that element
                                ' order.
                                ReDim Preserve gradeArray(9, LastRow1 - 1)
                                ' Turns any "&amp;" still left in the title after parsing into
                                ' "&".
                                gradeArray(0, LastRow1 - 1) = Replace(valueName, "&amp;", "&")
                                ' A position of 0 is treated as no match, and the name column gets
                                ' "no ID". Otherwise the position indexes the 1-based name array.
                                If returnPositionArray1(userID, membershipID) = 0 Then
                                    gradeArray(1, LastRow1 - 1) = "no ID"
                                Else
                                    gradeArray(1, LastRow1 - 1) = userName(returnPositionArray1(userID, membershipID), 1)
                                End If
                                gradeArray(2, LastRow1 - 1) = outcomeNode.ChildNodes.Item(ck).text
                                gradeArray(3, LastRow1 - 1) = outcomeNode.ChildNodes.Item(ck + 1).text
                                gradeArray(4, LastRow1 - 1) = POINTSPOSSIBLE
                                gradeArray(5, LastRow1 - 1) = AGGREGATIONMODEL
                                'Above is sudo Attempt
                                Dim zoneTag As String = ""
                                ' The last three characters of the date attribute pick the hour
                                ' shift. For example, a value ending "09:00:00 EST" gives 13: the
                                ' suffix is stripped and the stored time becomes 22:00 on the same
                                ' day. HKT and any unknown suffix add nothing.
                                zoneTag = outcomeNode.ChildNodes.Item(ck + 2).Attributes.Item(0).value.Substring(outcomeNode.ChildNodes.Item(ck + 2).Attributes.Item(0).value.Length - 3)
                                Dim zoneHours As Integer
                                Select Case zoneTag
                                    Case Is = "CST"
                                        zoneHours = 14
                                    Case Is = "EST"
                                        zoneHours = 13
                                    Case Is = "EDT"
                                        zoneHours = 12
                                    Case Is = "HKT"
                                        zoneHours = 0
                                    Case Else
                                        zoneHours = 0
                                End Select
                                ' The implicit string-to-Date conversion follows the current
                                ' culture's date format, so a string it can't read raises an error
                                ' that goes to ERR_.
                                Dim dateAttempted_sudo As Date = Replace(Replace(Replace(Replace(outcomeNode.ChildNodes.Item(ck + 2).Attributes.Item(0).value, " HKT", ""), " EDT", ""), " CST", ""), " EST", "")
                                gradeArray(6, LastRow1 - 1) = DateAdd("h", zoneHours, dateAttempted_sudo)
                                ' Override rows get an empty status, so the status filter below
                                ' always keeps them.
                                gradeArray(7, LastRow1 - 1) = ""
                                gradeArray(8, LastRow1 - 1) = outcomeNode.ChildNodes.Item(ck - 1).Attributes.Item(0).value
                                gradeArray(9, LastRow1 - 1) = "Override"
                                LastRow1 = LastRow1 + 1
                            End If

                            'Attempt
                            If outcomeNode.ChildNodes.Item(ck).BaseName = "ATTEMPTS" And outcomeNode.ChildNodes.Item(ck).ChildNodes.Length >= 1 Then
                                For Each attemptNode In outcomeNode.ChildNodes.Item(ck).ChildNodes
                                    If attemptNode.BaseName = "ATTEMPT" Then
                                        ' A field this attempt lacks stays empty rather than
                                        ' keeping an earlier attempt's value.
                                        score = "" : grade = "" : status = "" : exempt = ""
                                        ' Move to next layer (ATTEMPT->SCORE)
                                        For Each attemptField In attemptNode.ChildNodes
                                            ' UpdatedDate lives at method level and is not reset
                                            ' per attempt, so an attempt with no DATEATTEMPTED
                                            ' child reuses the previous attempt's date.
                                            If attemptField.BaseName = "SCORE" Then score = attemptField.Attributes.Item(0).Value
                                            If attemptField.BaseName = "GRADE" Then grade = attemptField.Attributes.Item(0).Value
                                            If attemptField.BaseName = "STATUS" Then status = attemptField.Attributes.Item(0).Value
                                            If attemptField.BaseName = "EXEMPT" Then exempt = attemptField.Attributes.Item(0).Value
                                            If attemptField.BaseName = "DATEATTEMPTED" Then
                                                Dim zoneTag As String = ""
                                                zoneTag = attemptField.Attributes.Item(0).Value.Substring(attemptField.Attributes.Item(0).Value.Length - 3)
                                                Dim zoneHours As Integer
                                                Select Case zoneTag
                                                    Case Is = "CST"
                                                        zoneHours = 14
                                                    Case Is = "EST"
                                                        zoneHours = 13
                                                    Case Is = "EDT"
                                                        zoneHours = 12
                                                    Case Is = "HKT"
                                                        zoneHours = 0
                                                    Case Else
                                                        zoneHours = 0
                                                End Select

                                                UpdatedDate = Replace(Replace(Replace(Replace(attemptField.Attributes.Item(0).Value, " HKT", ""), " EDT", ""), " CST", ""), " EST", "")
                                                UpdatedDate = DateAdd("h", zoneHours, UpdatedDate)
                                            End If

                                            ' A row is emitted when the current field has the same
                                            ' name as the attempt's last child. That normally
                                            ' happens once, after every field has been read; if
                                            ' several children share that name, one row is written
                                            ' for each.
                                            If attemptField.Basename = attemptNode.LastChild.Basename Then
                                                ReDim Preserve gradeArray(9, LastRow1 - 1)
                                                gradeArray(0, LastRow1 - 1) = Replace(valueName, "&amp;", "&")
                                                If returnPositionArray1(userID, membershipID) = 0 Then
                                                    gradeArray(1, LastRow1 - 1) = "no ID"
                                                Else
                                                    gradeArray(1, LastRow1 - 1) = userName(returnPositionArray1(userID, membershipID), 1)
                                                End If
                                                gradeArray(2, LastRow1 - 1) = grade
                                                gradeArray(3, LastRow1 - 1) = score
                                                gradeArray(4, LastRow1 - 1) = POINTSPOSSIBLE
                                                gradeArray(5, LastRow1 - 1) = AGGREGATIONMODEL
                                                gradeArray(6, LastRow1 - 1) = UpdatedDate
                                                gradeArray(7, LastRow1 - 1) = status
                                                gradeArray(8, LastRow1 - 1) = exempt
                                                gradeArray(9, LastRow1 - 1) = ""
                                                LastRow1 = LastRow1 + 1
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If

                ' Runs once per child of a definition. LastRow1 Mod 10 sets 0 to 9 dots (23 gives
                ' "..."), and frm.update repaints the label during the long loop.
                Select Case LastRow1 Mod 10
                    Case Is = 0
                        p1 = ""
                    Case Is = 1
                        p1 = "."
                    Case Is = 2
                        p1 = ".."
                    Case Is = 3
                        p1 = "..."
                    Case Is = 4
                        p1 = "...."
                    Case Is = 5
                        p1 = "....."
                    Case Is = 6
                        p1 = "......"
                    Case Is = 7
                        p1 = "......."
                    Case Is = 8
                        p1 = "........"
                    Case Is = 9
                        p1 = "........."
                End Select
                frm.Label1.Text = progressBaseText & p1
                frm.update()
            Next
        Next
        ' Turns the one-past-the-end index into a row count. With no rows it becomes 0, and only
        ' the headers stay on the sheet.
        LastRow1 = LastRow1 - 1
        xmlDoc = Nothing
        If LastRow1 > 0 Then
            Dim LastRowKept As Integer = 0
            Dim keptArray(9, 0) As Object
            For count = 0 To LastRow1 - 1 Step 1
                ' Attempts marked "In Progress" or "Needs Grading" are left out of A:J but still
                ' appear in U:AD.
                If gradeArray(7, count) <> "In Progress" And gradeArray(7, count) <> "Needs Grading" Then
                    ReDim Preserve keptArray(9, LastRowKept)
                    For field = 0 To UBound(gradeArray, 1)
                        keptArray(field, LastRowKept) = gradeArray(field, count)
                    Next
                    LastRowKept = LastRowKept + 1
                End If
            Next
            ' Transpose turns the fields-by-rows arrays into rows of ten cells. Ranges start at
            ' row 2 below the headers, so n rows end at row n+1.
            If LastRowKept > 0 Then Globals.Application.ActiveSheet.range("A2:J" & LastRowKept + 1).value = Globals.Application.WorksheetFunction.Transpose(keptArray)
            Globals.Application.ActiveSheet.range("U2:AD" & LastRow1 + 1).value = Globals.Application.WorksheetFunction.Transpose(gradeArray)
            ' Columns G and AA hold the shifted attempt times.
            Globals.Application.ActiveSheet.range("G:G").NumberFormat = "yyyy-mm-dd hh:mm:ss"
            Globals.Application.ActiveSheet.range("AA:AA").NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End If
        With Globals.Application.Worksheets("Data_info")
            ' The next free row comes from the count of filled cells in column A, which assumes no
            ' gaps. Column A gets the method name and column B the time elapsed since t1,
            ' formatted hh:mm:ss.
            Dim LastRowInfo As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim t2 As DateTime = Date.Now
            Dim t_diff As TimeSpan = t2 - t1
            .Range("A" & LastRowInfo & ":B" & LastRowInfo).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, t_diff.ToString("hh\:mm\:ss")}
        End With
        ' Exit Sub keeps normal runs from falling into the error handler.
        Exit Sub
ERR_:
        MsgBox("Error occured when extracting the data in Grade Center", , "Error occur")
    End Sub
End Module
