' Builds SUMIFS formulas that total each Data_accTable value column per user on Stud_Usage,
' counting only rows whose column J date lies between Overview!B4 and Overview!C4. It then adds a
' column-total row, applies icon-set formatting and logs the run time to Data_info. Formulas are
' collected into arrays and written to each range in one assignment.
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

    Private Sub step_1_4_2_printIndicators()

        Dim timestartsub As Date
        timestartsub = Now

        '' print the count of AUDs based on accTable

        Globals.Application.Worksheets("Data_accTable").Select()
        ' The loop adds 17 back and offsets by 12, so it covers column M through the last header
        ' in row 1. For example, a last header in column 40 gives 11 here, ii runs 1 to 28, and
        ' columns 13 to 40 are used.
        Dim numCols_accTable As Integer : numCols_accTable = Globals.Application.ActiveSheet.Range("A1").End(XlDirection.xlToRight).Column - 10 - 2 - 17
        Globals.Application.Worksheets("Stud_Usage").Select()
        Globals.Application.ActiveSheet.Range("C5").Select()
        ' This is always 5 because C5 was just selected. numUser_UT comes from module state.
        Dim rowUser_UT As Integer : rowUser_UT = Globals.Application.ActiveCell.Row ''rowPilot+1 = 5
        Dim array_countUserPerTable(numUser_UT - 1, 17 + numCols_accTable - 1) As Object
        Dim array_countUserPerCol(0, 17 + numCols_accTable - 1) As Object
        Dim temp_col As String
        Dim temp_accTable As String, temp_acc As String, temp_user As String
        Dim temp_tstart As String, temp_tend As String

        For i As Integer = 1 To numUser_UT
            For ii As Integer = 1 To (17 + numCols_accTable)
                temp_col = ColumnLetter(ii + 10 + 2)
                temp_accTable = "Data_accTable!" & temp_col & ":" & temp_col
                temp_acc = "Data_accTable!C:C"
                temp_user = "Stud_Usage!A" & rowUser_UT - 1 + i
                temp_tstart = "Data_accTable!J:J,"">=""&Overview!B4"
                temp_tend = "Data_accTable!J:J,""<=""&Overview!C4"
                array_countUserPerTable(i - 1, ii - 1) = "=SUMIFS(" & temp_accTable & "," & temp_acc & "," & temp_user & "," & temp_tstart & "," & temp_tend & ")"

                ' This is rewritten with the same formula for every user. Column 2+ii matches
                ' where the user formulas land.
                array_countUserPerCol(0, ii - 1) = "=sum(" & ColumnLetter(2 + ii) & rowUser_UT & ":" & ColumnLetter(2 + ii) & rowUser_UT + numUser_UT - 1 & ")"
            Next
        Next

        ' The range spans 17+numCols columns from C, which must equal the array width.
        Globals.Application.ActiveSheet.Range("C5:" & ColumnLetter(19 + numCols_accTable) & rowUser_UT + numUser_UT - 1).Select()
        Globals.Application.Selection.HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
        Globals.Application.Selection.value = array_countUserPerTable


        ''add a column total in the bottom of the table
        Globals.Application.ActiveSheet.Range("B" & rowUser_UT + numUser_UT - 1 + 2).Value = "Column Total:"
        ' One blank row is left below the last user.
        Globals.Application.ActiveSheet.Range("C" & rowUser_UT + numUser_UT - 1 + 2 & ":" & ColumnLetter(19 + numCols_accTable) & rowUser_UT + numUser_UT - 1 + 2).Select()
        Globals.Application.Selection.HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
        Globals.Application.Selection.value = array_countUserPerCol


        Call ApplyIconSetCF_StudUsage()

        Dim sh As Object
        sh = Globals.Application.Worksheets("Data_info")
        Dim rowTime4 As Integer
        ' CountA+1 finds the next free row only if column A has no gaps.
        rowTime4 = Globals.Application.WorksheetFunction.CountA(sh.range("A:A")) + 1
        Dim timeend_sub As Date : timeend_sub = Now
        Dim sub_length As TimeSpan : sub_length = timeend_sub - timestartsub
        sh.Range("A" & rowTime4 & ":B" & rowTime4).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod.Name, sub_length.ToString("hh\:mm\:ss")}
        sh = Nothing


    End Sub


End Module
