' Sets up the predictive-model form and exports discussion-forum posts from the analysis workbook,
' after checking that the required sheets exist. prediction_form fills the form's list boxes from
' header rows on "Stud_Usage" and "GradeCenter", then appends timing rows to "Data_info".
' exportDFData copies post data from the hidden "Data_df_bypost" sheet into a new workbook saved
' under a user-chosen name. It unprotects and reveals that sheet for the copy, then hides and
' protects it again on both the normal and the error path.
Imports System.Data.OleDb
Imports System.Math
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Partial Module solrazoLATool


    Sub prediction_form()
        ' A null ActiveSheet means no workbook is open, so none of the sheet lookups below can
        ' work.
        If Globals.Application.ActiveSheet Is Nothing Then
            MsgBox("Please import data first", , "Import data first")
            Exit Sub
        End If

        Dim check_gradeC As Boolean = False
        Dim check_ES As Boolean = False

        ' Both required sheet names are checked up front so the user sees one specific message
        ' before any form is created.
        For shtN As Integer = 1 To Globals.Application.Worksheets.Count
            Select Case Globals.Application.Worksheets(shtN).Name
                Case "GradeCenter"
                    check_gradeC = True
                Case "Overview"
                    check_ES = True
            End Select
        Next

        If check_gradeC = False Then
            MsgBox("To do prediction, please import marks and grades first.", , "Grade Center")
            Exit Sub
        End If

        If check_ES = False Then
            MsgBox("Please import data first", , "Import data first")
            Exit Sub
        End If

        Dim timestart As Date = Date.Now ' <--- "Time started" will be this

        ' The form is created here but shown only after an "Overview" sheet is found by the loop
        ' below.
        Dim frm_predict As New predictForm
        Dim oneSht As Object
        For Each oneSht In Globals.Application.Sheets
            If oneSht.name = "Overview" Then
                frm_predict.Show()

                Dim myarray_ES As Object(,) = Globals.Application.Worksheets("Stud_Usage").Range("C4:S4").value
                ' The header row runs from T4 rightward, but its extent is taken from row 6 with
                ' an xlToRight jump from T6.
                Dim myarray_ES2 As Object(,) = Globals.Application.Worksheets("Stud_Usage").Range("T4:" & ColumnLetter(Globals.Application.Worksheets("Stud_Usage").Range("T6").[end](Microsoft.Office.Interop.Excel.XlDirection.xlToRight).column) & "4").value
                ' Row 3 of GradeCenter has two leading cells before the grade headers, so 5
                ' non-empty cells give Hcount = 3, covering C3 through column 2 + 3 = 5.
                Dim Hcount As Double = Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("GradeCenter").rows(3)) - 2

                If Hcount < 1 Then
                    MsgBox("No grade/mark is found", , "Predictive model")
                    frm_predict.Close()
                    Exit Sub
                End If

                Dim myarray_GC As Object(,)
                ' A one-cell Range.Value returns a single value rather than a 2-D array, so a
                ' 1-based slot (1,1) is filled by hand. The loop below then reads it like the
                ' multi-cell case.
                If Hcount = 1 Then
                    ReDim myarray_GC(1, 1)
                    myarray_GC(1, 1) = Globals.Application.Worksheets("GradeCenter").Range("C3").value
                Else
                    myarray_GC = Globals.Application.Worksheets("GradeCenter").Range("C3:" & ColumnLetter(2 + Hcount) & "3").value
                End If


                ' The "1_", "2_" and "3_" prefixes record which header row each predictor came
                ' from. The outcome list takes grade headers with only their index.
                For c1 As Integer = 1 To UBound(myarray_ES, 2)
                    frm_predict.ListBox_IV1.Items.Add("1_" & c1 & ": " & myarray_ES(1, c1))
                Next
                For c2 As Integer = 1 To UBound(myarray_ES2, 2)
                    frm_predict.ListBox_IV2.Items.Add("2_" & c2 & ": " & myarray_ES2(1, c2))
                Next
                For c3 As Integer = 1 To UBound(myarray_GC, 2)
                    frm_predict.ListBox_dv.Items.Add(c3 & ": " & myarray_GC(1, c3))
                    frm_predict.ListBox_IV3.Items.Add("3_" & c3 & ": " & myarray_GC(1, c3))
                Next

                frm.Hide()

                Dim timeend As Date = Date.Now '<--- "Time ended" will be this.
                Dim totalTime As TimeSpan = timeend - timestart
                Globals.Application.ScreenUpdating = True
                With Globals.Application.Worksheets("Data_info")
                    ' New rows are appended below the last filled cell, assuming column A has no
                    ' gaps: 10 entries put the labels in A11:A13 and the values in B11:B13.
                    Dim rowi As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A"))
                    .Range("A" & rowi + 1 & ":A" & rowi + 3).Value = {{"Total time used"}, {"Starting time"}, {"Ending time"}}
                    .Range("B" & rowi + 1 & ":B" & rowi + 3).Value = {{totalTime.ToString("hh\:mm\:ss")}, {timestart.ToString("yyyy-MM-dd HH\:mm\:ss")}, {timeend.ToString("yyyy-MM-dd HH\:mm\:ss")}}
                End With
                Exit Sub
            End If
        Next
        ' This is reached only when no sheet, chart sheets included, is named "Overview".
        MsgBox("Please click the import icon first.", , "Run Import first")
    End Sub
    Sub exportDFData()
        If Globals.Application.ActiveSheet Is Nothing Then
            MsgBox("Please import data first", , "Import data first")
            Exit Sub
        End If
        Dim rowi As Integer
        Dim checkDF As Boolean = False
        Dim checkOverview As Boolean = False

        For shtN As Integer = 1 To Globals.Application.Worksheets.Count
            Select Case Globals.Application.Worksheets(shtN).Name
                Case "Overview"
                    checkOverview = True
                Case "DiscussionForum"
                    checkDF = True
                Case Else
                    'do nothing
            End Select
        Next

        If checkOverview = False Then
            MsgBox("Please import data first first", , "Import data first")
            Exit Sub
        End If

        If checkDF = False Then
            MsgBox("Please generate forum report first.", , "DF report")
            Exit Sub
        End If
        Globals.Application.ScreenUpdating = False
        Dim outputfn As Object
        Dim newBook As Object = Nothing
        On Error GoTo ErrorHandler
        ' If the dialog is cancelled it returns the Boolean False, and Len of a Boolean gives 2,
        ' so that length is treated as cancel.
        outputfn = Globals.Application.GetSaveAsFilename(InitialFileName:="Discussion forum data.xlsx", FileFilter:="Excel Files (*.xlsx), *.xlsx", Title:="Enter your file name")
        If Len(outputfn) = 2 Then
            Globals.Application.ScreenUpdating = True
            Exit Sub
        End If
        unprotectwb()

        ' The sheet is made visible because a hidden sheet cannot be selected.
        Globals.Application.Worksheets("Data_df_bypost").Visible = True
        Globals.Application.Worksheets("Data_df_bypost").Select()
        ' The header row in column C is excluded, so 51 filled cells give rowi = 50 and copy
        ' D1:N51 (header plus 50 posts).
        rowi = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("C:C")) - 1

        ' With no post rows, nothing is exported and the code falls through to re-hide and
        ' re-protect.
        If rowi < 1 Then
        Else
            Globals.Application.ActiveSheet.Range("D1:N" & rowi + 1).Select()

            Dim myArray As Object(,) = Globals.Application.Selection.value 'get the data with specific range and copy into an array, automatically define the array
            Globals.Application.Workbooks().Add()
            newBook = Globals.Application.ActiveWorkbook
            ' Eleven source columns D to N land in A to K of the new workbook's first sheet.
            Globals.Application.ActiveSheet.Range("A1:K" & rowi + 1).Value = myArray

            With Globals.Application.ActiveWorkbook
                .SaveAs(outputfn, FileFormat:=XlFileFormat.xlOpenXMLWorkbook)
                .Close(SaveChanges:=False)
            End With
            ' Clearing the reference stops the error handler from closing an already closed
            ' workbook.
            newBook = Nothing
            MsgBox("The posts from discusson forum have been exported successfully.", , "DF report")
        End If
        Globals.Application.Worksheets("DiscussionForum").Select()
        Globals.Application.Worksheets("Data_df_bypost").Visible = False
        protectwb()
        Globals.Application.ScreenUpdating = True
        Exit Sub

' On any error, a new export workbook is closed unsaved, sheets are hidden again, protection is
' restored, and screen updating is turned back on.
ErrorHandler:
        MsgBox("Error occured.")
        If newBook IsNot Nothing Then newBook.Close(SaveChanges:=False)
        step_1_5_1_hideworksheets()
        protectwb()
        Globals.Application.ScreenUpdating = True
    End Sub



    ' sub to open the About Me form
    Sub aboutMe_fun()
        Dim aboutForm As New aboutMe
        ' Show is modeless, so this returns as soon as the form appears.
        aboutForm.Show()
    End Sub


End Module
