Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports System.Runtime.InteropServices
Partial Module solrazoLATool
    ''' <summary>
    ''' One progress form is shared by both macros and shown or hidden rather than recreated.
    ''' </summary>
    Dim frm As progressBox = New progressBox
    Dim zipName As String = ""
    Dim progressBaseText As String
    '===========================================================STARTING
    ' ==========================================================STEP 1: Import data
    Sub importData()
        'Start macro 
        Dim separatorSetting As Boolean = Application.UseSystemSeparators
        ' The user's separator setting is saved here and every exit path below restores it,
        ' including the early exits and trapp.
        Application.UseSystemSeparators = False
        'I) PREPARATION WORK
        '1) Creating a new book if there is no book open

        If Application.ActiveSheet Is Nothing Then
            Application.Workbooks.Add()
        End If

        '2) Checking whether the course archive has been imported.
        Dim imported As Boolean = False
        ' An existing Overview sheet marks a workbook that already holds an imported course, so a
        ' second import is refused.
        For x As Integer = 1 To Application.Worksheets.Count
            If Application.Worksheets(x).Name = "Overview" Then imported = True
        Next
        If imported Then
            MsgBox("The LMS data has already imported. To analyise the data of another course, please open a new worksheet to import data.", , "Reminder")
            Application.UseSystemSeparators = separatorSetting
            Exit Sub
        End If

        ' From here any runtime error jumps to trapp, which re-hides the worksheets, protects the
        ' workbook and restores screen updating and the separator setting.
        On Error GoTo trapp
        Application.ScreenUpdating = False

        'Reset the start time and end time
        Dim startTime As DateTime = DateTime.Now

        'Open the form of process bar in which the activities are listed
        frm.Show()
        ' Each later phase appends " - Done" and a new line to this label, so the form lists
        ' finished steps in order.
        frm.Label1.Text = "Unzipping"
        '1) Select and unzip the file
        '1.1 Select and unzip the file)
        step_1_1_1_Unzip()

        '2) If the unzip part returns no file or wrong archives, end the process

        '3) If the files are correctly archived, start the process of adding data and exporting data
        Dim unzippedfile As String = Application.Worksheets("Data_info").Range("B2").Value
        ' step_1_1_1_Unzip leaves the unzipped folder path in Data_info!B2. An empty value means
        ' nothing was unpacked, so the Data_info sheet is dropped and the run ends without
        ' messages.
        If unzippedfile = "" Then
            Application.Worksheets("Data_info").Delete()
            Application.ScreenUpdating = True
            frm.Hide()
            Application.UseSystemSeparators = separatorSetting
            Exit Sub
        Else
            ' Dir with the Directory attribute returns an empty string when the folder does not
            ' exist.
            If Len(Dir(unzippedfile, FileAttribute.Directory)) < 1 Then
                Application.Worksheets("Data_info").Delete()
                Application.ScreenUpdating = True
                frm.Hide()
                Application.UseSystemSeparators = separatorSetting
                Exit Sub
            Else
                ' The archive is accepted only if imsmanifest.xml sits at the top of the unzipped
                ' folder. Otherwise the Else branch removes Data_info and reports a wrong archive.
                If Len(Dir(unzippedfile & "\imsmanifest.xml", FileAttribute.Normal)) > 1 Then
                    '2) Create all worksheets & print full name of course
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Creating worksheets"
                    step_1_1_2_createPages()

                    'II) STEP 1: EXPORT DATA FROM unzippedfile FILES and CREATING DATA TABLES
                    '1) Retriving data from the manifest file.
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Loading data"
                    step_1_1_3_read_imsmanifest()

                    '2) Retriving data from all learning objects
                    '2.1) Exporting data from peopleSoft
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Exporting data"
                    ' Keeps the progress text as it stood at the start of this phase.
                    progressBaseText = frm.Label1.Text
                    step_1_2_1_userTable()

                    '2.2) Exporting data from course members file
                    step_1_2_2_courseMember()

                    '2.3) Retriving data from contents file
                    step_1_2_3_read_contentTable()

                    '2.4) Adding course member data to user table
                    step_1_3_1_combine_userTable()

                    '2.5) Retriving data from accUsage file 
                    step_1_2_4_accTable()

                    '3) Processing data
                    '3.1) Create usage table columns in content table
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Processing data"
                    progressBaseText = frm.Label1.Text
                    step_1_3_2_contentTable_usageTable()

                    '3.2) Extracting login 
                    step_1_3_3_login()

                    'III Printing charts and table
                    '1) Printing course login time
                    frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Printing charts and tables"
                    progressBaseText = frm.Label1.Text
                    step_1_4_1_printCourseLogin()

                    '2) Printing indicators of Course Activities, Assessment and Interactivity
                    step_1_4_2_printIndicators()

                    '3) Printing content tables for course activities, Assessment and Interactivity
                    step_1_4_3_printContentTable4Graph()

                    '4) Printing descriptive statistics
                    step_1_4_4_printDescStat()

                    '5) Hide all worksheets except Dataextraction and Analytical_report
                    step_1_5_1_hideworksheets()

                    'Select the overview worksheet and cell A2
                    Application.Worksheets("Overview").select()
                    Application.ActiveSheet.range("A2").select()

                    'Reset the end time after completing the import
                    Dim endTime As DateTime = DateTime.Now

                    'Calculate the duration 
                    Dim timeUsed As TimeSpan = endTime - startTime
                    ' The workbook is protected only after every sheet has been written. runGrades
                    ' unprotects it again before adding its own sheets.
                    protectwb()
                    frm.Label1.Text = frm.Label1.Text & " - Done"
                    MsgBox("The data extraction has been completed. " & vbCrLf &
                           "Processing time: " & timeUsed.ToString("hh\:mm\:ss") & "s.", ,
                           "Data extraction")

                    With Application.Worksheets("Data_info")
                        ' CountA counts the non-blank cells in column A. When the column has no
                        ' gaps, this equals the last used row. For example, if A1:A5 are filled,
                        ' it returns 5 and the three labels go to A6:A8.
                        Dim rowCount As Integer = Application.WorksheetFunction.CountA(.range("A:A")) 'Last Row + 1
                        ' A nested array of three one-element rows forms a 3x1 block matching the
                        ' vertical range, so each label lands in its own row.
                        .Range("A" & rowCount + 1 & ":A" & rowCount + 3).Value =
                            {{"Total time used"},
                            {"Starting time"},
                            {"Ending time"}}
                        .Range("B" & rowCount + 1 & ":B" & rowCount + 3).Value = {
                            {timeUsed.ToString("hh\:mm\:ss")},
                            {startTime.ToString("yyyy-MM-dd HH\:mm\:ss")},
                            {endTime.ToString("yyyy-MM-dd HH\:mm\:ss")}}
                    End With
                Else
                    ' DisplayAlerts is switched off so Excel's delete confirmation does not stop
                    ' the macro.
                    Application.DisplayAlerts = False
                    Application.Worksheets("Data_info").Delete()
                    Application.DisplayAlerts = True
                    MsgBox("The file you select is not a standard Blackboard course archive. Pleaes check.", , "Wrong archive")
                End If
            End If
        End If
        Application.ScreenUpdating = True
        frm.Hide()
        Application.UseSystemSeparators = separatorSetting
        Exit Sub
' After an error the progress form is not hidden here, and the partly built sheets stay in the
' workbook.
trapp:
        MsgBox("Error encountered. Restart the tool and try again. If problem still occurs, please contact support@mail.example")
        step_1_5_1_hideworksheets()
        protectwb()
        Application.ScreenUpdating = True
        Application.UseSystemSeparators = separatorSetting
        Exit Sub

    End Sub
    '===========================================================STEP 2: GRADES
    Sub runGrades()
        If Application.ActiveSheet Is Nothing Then
            MsgBox("Please import data first", , "Import data first")
            Exit Sub
        End If

        Dim gradescenter As Boolean = False
        Dim overview As Boolean = False
        ' A GradeCenter sheet means grades were already imported. An Overview sheet is the sign
        ' that course data exists.
        For x As Integer = 1 To Application.Worksheets.Count
            Select Case Application.Worksheets(x).Name
                Case "GradeCenter"
                    gradescenter = True
                Case "Overview"
                    overview = True
                Case Else

            End Select
        Next
        ' This check comes before the Overview check, so a repeated run only reselects the
        ' existing Grade Center sheet.
        If gradescenter Then
            MsgBox("Marks and grades have been imported from the Grade Center.", , "Grade Center")
            Application.Worksheets("GradeCenter").select()
            Exit Sub
        End If
        If Not overview Then
            MsgBox("Please import data first", , "Import data first")
            Exit Sub
        End If
        Application.ScreenUpdating = False

        'Reset the start time and end time
        Dim startTime As DateTime = DateTime.Now

        frm.Label1.Text = "Creating worksheets"
        frm.Show()
        ' Needed because importData ends with protectwb, which would block creating and filling
        ' the grade sheets.
        unprotectwb()
        'create gradecenter sheet
        step_2_1_2_creatingsheet2()


        frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Extracting grade column"
        'extract grade columns
        step_2_2_1_gradeCenter()

        frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Calculating the final grade of each column"
        'includes: calculation final grade, copy to grade sheet,
        step_2_3_1_finalGrade()

        frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Displaying the Grade Center"
        step_2_3_2_fGradeToGradeSheet()

        'final grade correlation
        frm.Label1.Text = frm.Label1.Text & " - Done" & vbCrLf & "Calulating the correction"
        step_2_4_3_printCorrelation()

        frm.Label1.Text = frm.Label1.Text & " - Done"
        'Hide all worksheets except Dataextraction and Analytical_report
        step_1_5_1_hideworksheets()
        protectwb()
        frm.Hide()

        'Reset the end time after completing the grade import
        Dim endTime As DateTime = DateTime.Now

        'Calculate the duration 
        Dim timeUsed As TimeSpan = endTime - startTime

        Application.ScreenUpdating = True
        With Application.Worksheets("Data_info")
            Dim rowCount As Integer = Application.WorksheetFunction.CountA(.range("A:A")) 'Last Row + 1
            .Range("A" & rowCount + 1 & ":A" & rowCount + 3).Value = {
                {"Total time used"},
                {"Starting time"},
                {"Ending time"}}
            .Range("B" & rowCount + 1 & ":B" & rowCount + 3).Value = {
                {timeUsed.ToString("hh\:mm\:ss")},
                {startTime.ToString("yyyy-MM-dd HH\:mm\:ss")},
                {endTime.ToString("yyyy-MM-dd HH\:mm\:ss")}}
        End With
    End Sub
End Module
