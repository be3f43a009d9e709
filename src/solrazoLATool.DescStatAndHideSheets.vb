' Fills the Overview sheet with live descriptive-statistics formulas over the Stud_Usage columns
' and formats them, and separately hides a fixed set of helper worksheets. Each routine timestamps
' its start, does its work through the running Excel application, then appends its own name and
' elapsed time to the next free row of column A on Data_info. The statistics routine relies on
' numUser_UT already being set, since it sizes every formula range.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

    'userDefined Variables

#Region "common tasks"
    Private Sub step_1_4_4_printDescStat()
        Dim startTime_print As DateTime = DateTime.Now
        Globals.Application.Worksheets("Overview").Select()

        ' Stud_Usage data starts on row 5, so each formula covers rows 5 through 4 + numUser_UT;
        ' with 100 users that is rows 5 to 104.
        Dim startRow As Integer = 5
        Dim startCol As Integer = 3

        Globals.Application.ActiveSheet.Range("G27").Select()

        ' Assign values to the dataset which are specified in "Data Quality Checklist"
        Dim dataSet(17, 7) As Object
        ' i runs 1 to 17, so array rows 0 to 16 fill Overview rows 27 to 43, and source columns go
        ' from ColumnLetter(3) upward.
        For i As Integer = 1 To 18 - 1
            ' Share of users with a value above zero in that column, divided by Overview cell F3;
            ' column G is later shown as a percentage.
            dataSet(i - 1, 0) = "=COUNTIF(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ",""" & ">0" _
            & """)/F3"
            dataSet(i - 1, 1) = "=average(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ")"
            dataSet(i - 1, 2) = "=STDEV.S(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ")"
            dataSet(i - 1, 3) = "=MEDIAN(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ")"
            ' Columns K to N hold the 5th, 25th, 75th and 95th percentiles of the same range.
            dataSet(i - 1, 4) = "=PERCENTILE.INC(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ",0.05)"
            dataSet(i - 1, 5) = "=PERCENTILE.INC(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ",0.25)"
            dataSet(i - 1, 6) = "=PERCENTILE.INC(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ",0.75)"
            dataSet(i - 1, 7) = "=PERCENTILE.INC(Stud_Usage!" & ColumnLetter(i + 2) _
            & startRow & ":" & ColumnLetter(i + 2) _
            & (startRow - 1 + numUser_UT) & ",0.95)"

        Next
        With Globals.Application.ActiveSheet
            ' Assigning the 2-D array writes all 17 by 8 formulas in one call instead of cell by
            ' cell.
            .Range("G27", "N43").value = dataSet
            .Range("G27", "G43").NumberFormat = "0.0%"
            .Range("H27", "N43").NumberFormat = "0.00"
            With .Range("H27", "N43")
                .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
            End With
            'format conditional 
            With .Range("G27", "G43")

                ' The new data bar is appended as the last condition, so it is read through Count
                ' and then moved to first priority.
                .FormatConditions.AddDatabar()

                With .FormatConditions(.FormatConditions.Count)
                    .ShowValue = True
                End With

                With .FormatConditions(.FormatConditions.Count)
                    .SetFirstPriority()
                End With

                ' After SetFirstPriority the data bar is condition 1, which is why every setting
                ' below addresses index 1.
                With .FormatConditions(1)
                    With .MinPoint
                        .Modify(newtype:=ClassConstant.XlConditionValueTypes.xlConditionValueNumber, newvalue:=0)
                    End With
                    With .MaxPoint
                        ' Adding 0.5 to the column maximum keeps bars short of the cell edge; if
                        ' the top share is 0.8, the bar scale ends at 1.3.
                        .Modify(newtype:=ClassConstant.XlConditionValueTypes.xlConditionValueFormula, newvalue:="=MAX(Overview!$G$27:$G$43)+0.5")
                    End With

                End With


                With .FormatConditions(1).BarColor
                    .Color = 13012579
                    .TintAndShade = 0
                End With
                .FormatConditions(1).BarFillType = ClassConstant.XlDataBarFillType.xlDataBarFillSolid
                .FormatConditions(1).Direction = ClassConstant.UnclassifiedConstants.xlContext
                .FormatConditions(1).NegativeBarFormat.ColorType = _
                ClassConstant.XlDataBarNegativeColorType.xlDataBarSameAsPositive
                .FormatConditions(1).BarBorder.Type = ClassConstant.XlDataBarBorderType.xlDataBarBorderNone
                With .FormatConditions(1).AxisColor
                    .Color = 0
                    .TintAndShade = 0
                End With
            End With
        End With

        ' B4 and C4 get the built-in "Good" style in bold.
        Globals.Application.ActiveSheet.Range("B4").Style = "Good"
        Globals.Application.ActiveSheet.Range("B4").Font.Bold = True
        Globals.Application.ActiveSheet.Range("C4").Style = "Good"
        Globals.Application.ActiveSheet.Range("C4").Font.Bold = True

        'write the running time of this function to Data_info
        Dim ws As Object = Globals.Application.Worksheets("Data_info")
        ' CountA of column A plus one gives the next empty row only while column A has no gaps;
        ' three filled cells give row 4.
        Dim rowNum As Integer = Globals.Application.WorksheetFunction.CountA(ws.range("A:A")) + 1
        Dim timeNeeded As TimeSpan = DateTime.Now - startTime_print
        ' Writes the method name and elapsed time as hh:mm:ss into columns A and B of that row.
        ws.Range("A" & rowNum & ":B" & rowNum).Value = New String() {Reflection.MethodBase.GetCurrentMethod().Name, timeNeeded.ToString("hh\:mm\:ss")}
    End Sub
    Private Sub step_1_5_1_hideworksheets()

        Dim startTime_print As DateTime = DateTime.Now
        ' Only sheets named here are hidden; any sheet not on this list keeps its current
        ' visibility.
        Dim arrWSName() As Object = {"Sheet1", "Sheet2", "Sheet3", "Data_info", "Data_userTable", _
                                    "Data_accTable", "Data_courseMember", "Data_contentTable", _
                                    "Data_Login", "Data_grades", "Data_df_byforum", "Data_df_bypost", _
                                    "Data_df_bydate", "Data_df_byauthor", "Data_group"}


        ' Worksheets is indexed from 1; returnPositionArray gives -1 when the name is not in the
        ' list.
        For i As Integer = 1 To Globals.Application.Worksheets.Count
            If returnPositionArray(arrWSName, Globals.Application.Worksheets(i).name) <> -1 Then
                ' xlSheetHidden leaves the sheet unhideable from the Excel interface.
                Globals.Application.Worksheets(i).Visible = Excel.XlSheetVisibility.xlSheetHidden
            End If
        Next


        'write the running time of this function to Data_info
        Dim ws As Object = Globals.Application.Worksheets("Data_info")
        Dim rowNum As Integer = Globals.Application.WorksheetFunction.CountA(ws.range("A:A")) + 1
        Dim timeNeeded As TimeSpan = DateTime.Now - startTime_print
        ws.Range("A" & rowNum & ":B" & rowNum).Value = New String() {Reflection.MethodBase.GetCurrentMethod().Name, timeNeeded.ToString("hh\:mm\:ss")}

    End Sub
#End Region

End Module
