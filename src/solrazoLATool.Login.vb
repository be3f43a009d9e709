' Builds the Data_Login sheet from the user and access tables. It copies each access record's user
' id, name and calendar date, removes repeat logins by the same user on the same day, and writes
' formulas that count logins overall and within the Overview period. It then lays out one row per
' day from the earliest to the latest login date, with per-day counts. Finally it logs the
' routine's name and run time to Data_info. All reads and writes go through the active sheet, so
' each Select must come before the ranges used after it.
Option Compare Text

Imports Microsoft.Office.Interop

Partial Module solrazoLATool

    Private Sub step_1_3_3_login()
        ' 3.3.1 create login table raw
        Dim t_start As DateTime = Date.Now
        Application.Worksheets("Data_userTable").Select()
        ' CountA counts non-blank cells, so Find_end is the last used row, header included, only
        ' while column A has no gaps.
        Dim Find_end As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("A:A")) '--> this code only works on contiguous blocks of SelectionContain
        Dim user_id As Object(,) = Application.ActiveSheet.Range("A1", "A" & Find_end).value

        Application.Worksheets("Data_accTable").Select()
        Dim Find_end2 As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("A:A")) '--> this code only works on contiguous blocks of SelectionContain
        Dim user_id_acc As Object(,) = Application.ActiveSheet.Range("C1:C" & Find_end2).value
        Dim user_name As Object(,) = Application.ActiveSheet.Range("I1:I" & Find_end2).value
        Dim timestamp As Object(,) = Application.ActiveSheet.Range("J1:J" & Find_end2).value
        ' One slot per data row, with the header skipped: for example, Find_end2 = 5 gives slots
        ' 0..3 for sheet rows 2..5.
        Dim timestamp_list(Find_end2 - 2, 0) As Object
        For i = 1 To (Find_end2 - 1)
            ' DateValue drops the time of day, so two logins on the same day become equal text and
            ' are caught by the RemoveDuplicates below.
            timestamp_list(i - 1, 0) = Format(DateValue(timestamp(i + 1, 1)), "yyyy-MM-dd")
        Next

        Application.Worksheets("Data_Login").Select()
        Application.ActiveSheet.Range("A1:A" & Find_end2) = user_id_acc
        Application.ActiveSheet.Range("B1:B" & Find_end2) = user_name
        Application.ActiveSheet.Range("C1").Value = "timestamp"
        Application.ActiveSheet.Range("C2:C" & Find_end2) = timestamp_list

        ' removed the duplicate login record for the same user in the same date
        Application.ActiveSheet.range("A1:C" & Find_end2).Select()
        ' A row is removed only when id, name and date all match, and xlYes keeps row 1 as the
        ' header.
        Application.ActiveSheet.range("A1:C" & Find_end2).RemoveDuplicates(New Object() {1, 2, 3}, Header:=Excel.XlYesNoGuess.xlYes)

        Application.ActiveSheet.Range("D1").Value = "counts in the period"
        ' The row count is taken again because removing duplicates shrinks the block.
        Dim Find_end3 As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("A:A")) '--> this code only works on contiguous blocks of SelectionContain
        Dim count_period(Find_end3 - 1, 0) As Object
        For i = 1 To (Find_end3 - 1)
            ' ISNA(MATCH) is 1 when the id is absent from Stud_Usage rows 5 to 4+numUser_UT, so
            ' the product becomes 0 for those users.
            count_period(i - 1, 0) = "=COUNTIF(Data_accTable!L:L,B" & (i + 1) & ")*(1-ISNA(MATCH(A" & (i + 1) & ",Stud_Usage!A5:A" & (4 + numUser_UT) & ",0)))"
        Next
        Application.ActiveSheet.Range("D2:D" & Find_end3).value = count_period

        ' update info table
        Dim Data_login_sum(Find_end - 1, 0) As Object
        Dim Data_login_sum_period(Find_end - 1, 0) As Object

        ' F1 keeps the copied header, and rows 2 onward are overwritten by the formulas written
        ' next.
        Application.ActiveSheet.Range("F1", "F" & Find_end).value = user_id
        For i = 1 To (Find_end - 1)
            Data_login_sum(i - 1, 0) = "=if(Stud_Usage!A" & (4 + i) & "<>" & Chr(34) & Chr(34) & ",Stud_Usage!A" & (4 + i) & "," & Chr(34) & Chr(34) & ")"
            ' This counts access rows whose column J lies between Overview B4 and C4 inclusive and
            ' whose column C equals this row's id in column F.
            Data_login_sum_period(i - 1, 0) = "=COUNTIFS(Data_accTable!J:J,"">=""&Overview!$B$4,Data_accTable!J:J,""<=""&Overview!$C$4,Data_accTable!C:C, F" & (i + 1) & ")"
        Next
        Application.ActiveSheet.Range("F2:F" & Find_end).value = Data_login_sum
        Application.ActiveSheet.Range("G2:G" & Find_end).value = Data_login_sum_period

        ' Number of login each day
        Application.ActiveSheet.Range("I1").Value = "Date"
        Application.ActiveSheet.Range("J1").Value = "Number of login"
        Application.ActiveSheet.Range("K1").Value = "Date in the period"
        Application.ActiveSheet.Range("L1").Value = "Number of login in the period"

        ' get min and max date
        Application.ActiveSheet.Range("H2").Value = "=min(C:C)"
        ' H2 and H3 are scratch cells: they are read back as dates below and cleared afterwards.
        Application.ActiveSheet.Range("H3").Value = "=max(C:C)"

        Application.ActiveSheet.Range("H2").NumberFormat = "yyyy-mm-dd"
        Application.ActiveSheet.Range("H3").NumberFormat = "yyyy-mm-dd"

        Dim td As Date = Application.ActiveSheet.Range("H3").Value
        Dim std As Date = Application.ActiveSheet.Range("H2").Value

        ' generate the number of login each day for display
        Dim date_count As Integer = 0
        If td >= std Then
            ' Both ends are included, so dates three days apart give date_count = 3 and four rows,
            ' I2:I5.
            date_count = DateDiff("d", std, td)
            Dim display_date(date_count, 0) As Object
            Dim display_count_login_eachday(date_count, 0) As Object
            Dim display_date_period(date_count, 0) As Object
            Dim display_count_login_eachday_period(date_count, 0) As Object
            For i = 0 To date_count
                display_date(i, 0) = DateAdd("d", i, std)
                ' Only rows whose column D count is exactly 1 are tallied for that date.
                display_count_login_eachday(i, 0) = "=COUNTIFS(C:C,I" & (2 + i) & ",D:D,1)"
                ' Dates up to one day outside the Overview period still show; all other dates
                ' become #N/A.
                display_date_period(i, 0) = "=IF(AND(Overview!$B$4<=I" & (2 + i) & "+1,Overview!$C$4>=I" & (2 + i) & "-1),I" & (2 + i) & ",NA())"
                display_count_login_eachday_period(i, 0) = "=IF(AND(Overview!$B$4<=I" & (2 + i) & "+1,Overview!$C$4>=I" & (2 + i) & "-1),J" & (2 + i) & ",NA())"
            Next
            Application.ActiveSheet.Range("I2", "I" & (2 + date_count)).value = display_date
            Application.ActiveSheet.Range("I2", "I" & (2 + date_count)).NumberFormat = "yyyy-mm-dd"
            Application.ActiveSheet.Range("J2", "J" & (2 + date_count)).value = display_count_login_eachday
            Application.ActiveSheet.Range("K2", "K" & (2 + date_count)).value = display_date_period
            Application.ActiveSheet.Range("K2", "K" & (2 + date_count)).NumberFormat = "yyyy-mm-dd"
            Application.ActiveSheet.Range("L2", "L" & (2 + date_count)).value = display_count_login_eachday_period
        End If
        Application.ActiveSheet.Range("H2:H3").Clear()
        Dim Data_info As Object = Application.Worksheets("Data_info")
        ' The log goes to the first row after the contiguous entries in Data_info column A.
        Dim Data_login_row As Integer = Application.WorksheetFunction.CountA(Data_info.range("A:A")) + 1
        Dim t_end As DateTime = Date.Now
        Dim lapsed_time As TimeSpan = (t_end - t_start)
        ' Elapsed time is written as hh:mm:ss beside the routine's own name.
        Data_info.Range("A" & Data_login_row & ":B" & Data_login_row).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, lapsed_time.ToString("hh\:mm\:ss")}
        Data_info = Nothing

    End Sub

End Module
