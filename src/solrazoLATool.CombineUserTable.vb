' Merges course-membership data into the user table, keeps only students, and lays out the student
' usage sheet. Each user's role and membership id are looked up in Data_courseMember and written
' into Data_userTable columns D and E. Non-student rows are then deleted, and the module-level
' count numUser_UT is reduced to match, so code that runs later sees only students. Student names
' are copied to Stud_Usage from row 5, with colour bands and borders drawn over the rows they
' fill. The run time is appended to Data_info, and numUser_CM and numUser_UT must already hold the
' data row counts of each sheet.
Imports ExcelDna.Integration
Imports LAtool2_3.ClassConstant
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

    Private Sub step_1_3_1_combine_userTable()
        ' Start time for the duration log written at the end.
        Dim t_st As Date = Date.Now

        Application.Worksheets("Data_courseMember").Select
        Dim arr_uID_CM(,) As Object
        Dim arr_userRole(,) As Object
        Dim arr_userCourseMembershipId(,) As Object
        ' Each Value comes back as a 2D array indexed from 1, where array row k is sheet row k+1.
        ' The index found for an id is used directly in the role and membership arrays, so the
        ' three columns must stay row-aligned.
        arr_uID_CM = Application.ActiveSheet.Range("A2", "A" & numUser_CM + 1).Value 'link ID
        arr_userRole = Application.ActiveSheet.Range("B2", "B" & numUser_CM + 1).Value 'user status
        arr_userCourseMembershipId = Application.ActiveSheet.Range("C2", "C" & numUser_CM + 1).Value
        Application.Worksheets("Data_userTable").Select
        ' B2 anchors every offset below. User ids are read from column B, Offset(-1,2) is D1 and
        ' Offset(-1,3) is E1.
        Application.Cells(2, 2).Select
        'add columns
        Application.ActiveCell.Offset(-1, 2).Value = "user role"
        Application.ActiveCell.Offset(-1, 3).Value = "user course membership id"
        Dim uID_UT As String
        Dim uResult_UT As Integer = 0
        Dim userRole As String
        Dim uCMID As String
        For i As Integer = 1 To numUser_UT
            ' Reads sheet row i+1, column B.
            uID_UT = Application.ActiveCell.Offset(i - 1, 0).Value
            uResult_UT = returnPositionArray1(arr_uID_CM, uID_UT)
            ' A position of 0 is treated as no match.
            If uResult_UT = 0 Then 'not found in the arr_uID_CM
                Application.ActiveCell.Offset(i - 1, 2).Value = "unknown" 'userRole
                Application.ActiveCell.Offset(i - 1, 3).Value = "unknown" 'userCourseMembershipId
            Else 'found, add to arr_userRole userCourseMembershipId
                userRole = arr_userRole(uResult_UT, 1)
                uCMID = arr_userCourseMembershipId(uResult_UT, 1)
                Application.ActiveCell.Offset(i - 1, 2).Value = userRole
                Application.ActiveCell.Offset(i - 1, 3).Value = uCMID
            End If
        Next
        Application.Worksheets("Data_userTable").Select
        Dim arr_userInfo(,) As Object
        ' Snapshot of A1:C including row 1, taken before any deletion, so it still holds every
        ' user.
        arr_userInfo = Application.ActiveSheet.range("A1:C" & numUser_UT + 1).value
        Dim numNon_Student As Integer = 0
        Dim uPos As Integer = 0
        ' Walks rows bottom-up. For 3 users, uPos is 2, 1, 0, checking rows 4, 3, 2. Deleting a
        ' row shifts only rows below it, and those have already been checked.
        For i As Integer = 1 To numUser_UT
            uPos = numUser_UT - i
            ' Exact text comparison, so rows marked "unknown" are deleted too.
            If Application.ActiveSheet.Cells(uPos + 2, 4).Value <> "STUDENT" Then
                Application.ActiveSheet.Rows(uPos + 2).EntireRow.Delete
                numNon_Student = numNon_Student + 1
            End If
        Next
        'add "last name, first name" to user table > G
        Application.ActiveSheet.range("G1:I" & numUser_UT + 1).value = arr_userInfo
        ' numUser_UT is shared module state, and from here on it counts only students.
        numUser_UT = numUser_UT - numNon_Student
        Dim arr_userName_UT(,) As Object
        Dim arr_fullName_UT(,) As Object
        ' A single-cell Range.Value returns a scalar rather than an array, hence the 1x1 holder in
        ' the other branch.
        If numUser_UT > 1 Then
            arr_userName_UT = Application.ActiveSheet.range("A2:A" & numUser_UT + 1).value
            arr_fullName_UT = Application.ActiveSheet.range("C2:C" & numUser_UT + 1).value
        Else
            ReDim arr_userName_UT(0, 0)
            ReDim arr_fullName_UT(0, 0)
            arr_userName_UT(0, 0) = Application.ActiveSheet.range("A2").value
            arr_fullName_UT(0, 0) = Application.ActiveSheet.range("C2").value
        End If

        Application.Worksheets("Stud_Usage").Select
        Application.ActiveSheet.Cells(1, 1).Select 'reset select
        ' With n students this fills rows 5 to n+4.
        Application.ActiveSheet.Range("A5:A" & 5 + numUser_UT - 1).value = arr_userName_UT
        Application.ActiveSheet.Range("B5:B" & 5 + numUser_UT - 1).value = arr_fullName_UT

        'border format
        With Application.ActiveSheet.Range("A4", "B" & numUser_UT + 3 + 2 - 1)
            ' numUser_UT + 3 + 2 - 1 is n + 4, the last name row. For example, 10 students give
            ' A4:B14, covering row 4 and name rows 5 to 14.
            With .Interior
                .pattern = ClassConstant.XlPattern.xlPatternSolid
                .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                ' A negative tint darkens the theme colour by about 15%.
                .TintAndShade = -0.149998474074526
                .PatternTintAndShade = 0
            End With
            With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical)
                .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
            End With
            With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal)
                .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
            End With
        End With

        ' The colour bands C:G, H:K, L:P and Q:S start at row 3, one row above the A:B block, and
        ' end at the same last row n+4.
        With Application.ActiveSheet.Range("C3:G" & numUser_UT + 3 + 2 - 1).Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent1
            ' Positive tints lighten the accent colour. Values near 0.8 are paler than the 0.6
            ' bands.
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With

        With Application.ActiveSheet.Range("H3:K" & numUser_UT + 3 + 2 - 1).Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent5
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With

        With Application.ActiveSheet.Range("L3:P" & numUser_UT + 3 + 2 - 1).Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.799981688894314
            .PatternTintAndShade = 0
        End With

        With Application.ActiveSheet.Range("Q3:S" & numUser_UT + 3 + 2 - 1).Interior
            .Pattern = ClassConstant.XlPattern.xlPatternSolid
            .PatternColorIndex = ClassConstant.UnclassifiedConstants.xlAutomatic
            .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorAccent2
            .TintAndShade = 0.599993896298105
            .PatternTintAndShade = 0
        End With

        ' data border
        With Application.ActiveSheet.Range("A3", "S" & numUser_UT + 3 + 2 - 1)
            ' Inside borders across the whole A3:S block overlap the A4:B borders drawn earlier.
            With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical)
                .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
            End With
            With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal)
                .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                .TintAndShade = 0
                .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
            End With
        End With
        Dim ws_info As Object = Application.Worksheets("Data_info")
        ' CountA over column A plus 1 gives the next empty row, provided column A has no gaps.
        Dim pos_row As Integer = Globals.Application.WorksheetFunction.CountA(ws_info.range("A:A")) + 1
        Dim t_ed As Date = Date.Now()
        Dim t_elapsed As TimeSpan = t_ed - t_st
        ' Logs the method name and elapsed time. "hh" is the hours component only, so any whole
        ' days are not shown.
        ws_info.Range("A" & pos_row & ":B" & pos_row).Value =
    New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, t_elapsed.ToString("hh\:mm\:ss")}
    End Sub 'step_1_3_1_combine_userTable

End Module
