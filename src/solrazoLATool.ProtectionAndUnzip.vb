' Asks the user for a zip file and extracts it with Shell32 into a folder next to it that has the
' same name without ".zip", and stores that base name in the module-level zipName. It logs the
' folder path, a version label and the elapsed time to a new "Data_info" sheet. If the folder
' already exists, extraction is skipped but the same log rows are still written. It also protects
' or unprotects the active workbook with one fixed password.
Partial Module solrazoLATool

#Region "initialization"
    ''' <summary>
    ''' Protect(password, True, False) locks the workbook structure but not its windows.
    ''' </summary>
    Private Sub protectwb()
        Dim strPass As String
        strPass = "a#%ds*&f%!b"
        Application.ActiveWorkbook.Protect(strPass, True, False)
    End Sub
    Private Sub unprotectwb()
        Dim strPass As String
        strPass = "a#%ds*&f%!b"
        Application.ActiveWorkbook.Unprotect(strPass)
    End Sub
#End Region
    Private Sub step_1_1_1_Unzip()
        Dim strt_t As DateTime = Date.Now

        ' This runs before the error handler is set, so a failure here is not routed to the
        ' problem label.
        Application.ActiveWorkbook.Worksheets.Add(, Application.ActiveWorkbook.Worksheets(Application.ActiveWorkbook.Worksheets.Count)).Name = "Data_info"

        On Error GoTo problem
        Dim zipPath As Object
        zipPath = Application.GetOpenFilename(FileFilter:="Zip Files (*.zip), *.zip")

        ' GetOpenFilename returns Boolean False on cancel, whose text is "False".
        If zipPath.ToString = "False" Then Exit Sub

        Dim delim As Integer
        ' Counts the backslashes, e.g. "C:\data\x.zip" has 2, so element 2 of the split is "x.zip"
        ' and zipName becomes "x".
        delim = Len(zipPath) - Len(Replace(zipPath, "\", ""))

        Dim extsn As String
        extsn = Right(zipPath, 4)
        If delim <= 0 Or LCase(extsn) <> ".zip" Then
            MsgBox("Error: Incorrect zip path.", Title:="Invalid zip")
            Exit Sub
        End If
        zipName = Split(zipPath, "\")(delim)
        zipName = Left(zipName, Len(zipName) - 4)
        Dim folderPath As String
        folderPath = Left(zipPath, Len(zipPath) - 4)

        ' Only the folder's existence is checked, not its contents.
        If Dir(folderPath, vbDirectory) <> "" Then
            frm.Label1.Text = frm.Label1.Text & " - The zip has already been unzipped."

            With Application.Worksheets("Data_info")
                .Range("A2:B2").Value = New String() {"Folder path", folderPath}
                Dim end_t As DateTime = Date.Now
                Dim duration As TimeSpan
                duration = end_t - strt_t
                Dim j As Integer
                j = 4
                ' With j at 4, the version goes to row 5 and the method name with its hh:mm:ss
                ' duration goes to row 6.
                .Range("A" & j + 1 & ":B" & j + 1).Value = New String() {"version", "xll 2.1"}
                .Range("A" & j + 2 & ":B" & j + 2).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, duration.ToString("hh\:mm\:ss")}
            End With

            Exit Sub
        End If

        Dim objShell As Shell32.Shell
        objShell = New Shell32.Shell

        MkDir(folderPath)

        Dim objTarget As Shell32.Folder
        objTarget = objShell.NameSpace(folderPath)

        Dim objSource As Shell32.Folder
        objSource = objShell.NameSpace(zipPath)

        ' Option 4 suppresses the Shell copy progress dialog.
        objTarget.CopyHere(objSource.Items, 4)

        With Application.Worksheets("Data_info")
            .Range("A2:B2").Value = New String() {"Folder path", folderPath}
            Dim end_t As DateTime = Date.Now
            Dim duration As New TimeSpan
            duration = end_t - strt_t


            Dim j As Integer
            j = 4
            .Range("A" & j + 1 & ":B" & j + 1).Value = New String() {"version", "xll 2.1"}
            .Range("A" & j + 2 & ":B" & j + 2).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, duration.ToString("hh\:mm\:ss")}
        End With

        Exit Sub
problem:
        ' folderPath is still empty if the error happened before it was assigned.
        MsgBox("Problem occurred in unzipping the archive." & vbCrLf & "file path: " & folderPath & vbCrLf & "zip file: " & zipPath)

        MsgBox("Problem occurred in unzipping")
    End Sub
End Module
