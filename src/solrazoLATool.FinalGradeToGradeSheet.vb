' Builds a grid on the GradeCenter sheet with one row per user and one column per distinct item
' name, then fills it with final grades taken from the Data_grades sheet. User IDs and a second
' column come from Data_userTable. Name, user and grade triples come from columns L, M and N of
' Data_grades, and column S serves as scratch space for finding the distinct names. Each triple is
' placed by looking up its name's position among the distinct names and its user ID's position
' among the user IDs. The grid is then written in one range assignment, shaded and bordered, and
' the run time is appended to Data_info.
Imports LAtool2_3.ClassConstant
Imports LAtool2_3.ClassConstant.UnclassifiedConstants
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module solrazoLATool
    ''' <summary>
    ''' Stops before touching GradeCenter when L2 of Data_grades is empty. From the lookup step
    ''' onward, any error jumps to e0, which skips the grid write and the Data_info row.
    ''' </summary>
    Private Sub step_2_3_2_fGradeToGradeSheet()
        ' Transfer the Final Grades to Grade Sheet
        Dim i, i_drive, i_user, i_name, i_grade, i_des As Integer
        Dim VDRow, VDCol, VDRowD, VDColD, VCol As Integer
        Dim v_FinalGrade, v_GradeCenter(,), v_DraftGrade(,), v_LastItems, v_Compare, v_LoopData(,) As Object
        Dim v_NameFromBBmatching(,), v_UserIDFromBBmatching(,), v_finalGradeFromBBmatching(,), v_Blank(,), v_grades, v_BbColumnData, v_BbRowData As Object
        Dim v_DraftFinalGrade As Object
        Dim i_test1, i_test2, i_test3, i_setOfTestNum, i_NumOfTests As Integer
        Dim i_draftColumn, i_finalColumn, i_GradeColumn, i_blankGradeColumn As Integer
        Dim t_timeStartMacro As DateTime = Date.Now

        'calculations
        i_user = 4
        ' The grid starts in column 3, and columns i_draftColumn - 2 and - 1 (1 and 2) hold the
        ' user columns.
        i_draftColumn = 3
        i_GradeColumn = 1
        VDCol = 12 ' L

        '2. declare data range from table
        With Application.Worksheets("Data_userTable")
            ' CountA includes the header and assumes no gaps, so a header plus 10 IDs gives 10
            ' users and the range A2:A11.
            numUser_UT = Application.WorksheetFunction.CountA(.range("A:A")) - 1
            v_DraftGrade = rangeValueArray(.Range("A2", "A" & numUser_UT + 1))
            v_GradeCenter = rangeValueArray(.Range("C2", "C" & numUser_UT + 1))
        End With

        '3. Go to "NameFromBBmatching "
        Application.Worksheets("Data_grades").Select()


        ' Two or more names are read as ranges. A single name takes the ElseIf branch because a
        ' one-cell Range.Value returns a scalar rather than an array.
        If Application.ActiveSheet.range("L2").value <> "" And Application.ActiveSheet.range("L3").value <> "" Then
            ' The count includes the L1 header, so with names in L2:L11 the count 11 is also the
            ' last filled row.
            i_blankGradeColumn = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("L:L"))
            v_NameFromBBmatching = Application.ActiveSheet.range("L2:L" & i_blankGradeColumn).value
            v_UserIDFromBBmatching = Application.ActiveSheet.range("M2:M" & i_blankGradeColumn).value
            v_finalGradeFromBBmatching = Application.ActiveSheet.range("N2:N" & i_blankGradeColumn).value
            Application.ActiveSheet.range("S2:S" & i_blankGradeColumn).value = v_NameFromBBmatching
            ' RemoveDuplicates keeps the first occurrence of each name, so S ends up with the
            ' distinct names in first-seen order below the header.
            Application.ActiveSheet.Range("S1:S" & i_blankGradeColumn).RemoveDuplicates(Columns:=1, Header:=Excel.XlYesNoGuess.xlYes)
            i_blankGradeColumn = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("S:S"))
            ' A recount of 1 goes through the one-cell path, so v_Blank is built as an array
            ' instead of reading a scalar.
            If (i_blankGradeColumn = 1) Then
                v_Blank = New Object(1, 1) {}
                v_Blank(1, 1) = Application.ActiveSheet.range("S2").value
            Else
                v_Blank = Application.ActiveSheet.range("S2:S" & i_blankGradeColumn + 1).value
            End If
        ElseIf Application.ActiveSheet.range("L2").value <> "" Then
            ' New Object(1, 1) has upper bound 1, so later UBound arithmetic treats each array as
            ' holding one item at index (1, 1). The one item name is also the one distinct name.
            i_blankGradeColumn = 1
            v_NameFromBBmatching = New Object(1, 1) {}
            v_Blank = New Object(1, 1) {}
            v_UserIDFromBBmatching = New Object(1, 1) {}
            v_finalGradeFromBBmatching = New Object(1, 1) {}
            v_NameFromBBmatching(1, 1) = Application.ActiveSheet.range("L2").value
            v_Blank(1, 1) = Application.ActiveSheet.range("L2").value
            v_UserIDFromBBmatching(1, 1) = Application.ActiveSheet.range("M2").value
            v_finalGradeFromBBmatching(1, 1) = Application.ActiveSheet.range("N2").value

        Else
            ' Neither L2 nor L3 holds a name, so there is nothing to transfer.
            Exit Sub
        End If

        '4. Write Draft grade
        '4.2 Write values to "DraftGrade" and "GradeCenter" Column
        Application.Worksheets("GradeCenter").Select()
        Application.ActiveSheet.Range("A1").Select()
        ' Both columns are sized from v_DraftGrade, so they always span the same rows, e.g. 10
        ' users fill rows 4 to 13.
        Application.ActiveSheet.Range(ColumnLetter(i_draftColumn - 2) & i_user & ":" & ColumnLetter(i_draftColumn - 2) & i_user + UBound(v_DraftGrade) - 1).value = v_DraftGrade
        Application.ActiveSheet.Range(ColumnLetter(i_draftColumn - 1) & i_user & ":" & ColumnLetter(i_draftColumn - 1) & i_user + UBound(v_DraftGrade) - 1).value = v_GradeCenter
        'color 

        With Application.ActiveSheet.Range(ColumnLetter(i_draftColumn - 2) & i_user - 1 & ":" & ColumnLetter(i_draftColumn - 1) & i_user + UBound(v_DraftGrade) - 1).Interior
            ' The grey shading also covers header row 3 above the two user columns.
            .pattern = XlPattern.xlPatternSolid
            .PatternColorIndex = xlAutomatic
            .ThemeColor = XlThemeColor.xlThemeColorDark1
            .TintAndShade = -0.149998474074526
            .PatternTintAndShade = 0
        End With


        '4.4 Write values to Draft header,"v_NameFromBBmatching" 
        If (i_blankGradeColumn = 1) Then
            ' With one name, the scalar goes into the single header cell. Otherwise Transpose
            ' turns the vertical list into a row, e.g. 3 names fill columns 3 to 5 of row 3.
            Application.ActiveSheet.Range(ColumnLetter(i_draftColumn) & i_user - 1 & ":" & ColumnLetter(i_draftColumn + UBound(v_Blank) - 1) & i_user - 1).value = v_Blank(1, 1)
        Else
            Application.ActiveSheet.Range(ColumnLetter(i_draftColumn) & i_user - 1 & ":" & ColumnLetter(i_draftColumn + UBound(v_Blank) - 1) & i_user - 1).value = Application.WorksheetFunction.Transpose(v_Blank)
        End If


        With Application.ActiveSheet.Range(ColumnLetter(i_draftColumn) & i_user - 1 & ":" & ColumnLetter(i_draftColumn + UBound(v_Blank) - 1) & i_user - 1)
            With .Interior
                .Pattern = XlPattern.xlPatternSolid
                .PatternColorIndex = xlAutomatic
                .ThemeColor = XlThemeColor.xlThemeColorAccent1
                .TintAndShade = 0.799981688894314
                .PatternTintAndShade = 0
            End With
            .VerticalAlignment = xlTop
            .WrapText = True
        End With
        'center name
        With Application.ActiveSheet.Range("A3:B3")
            .VerticalAlignment = xlTop
            .HorizontalAlignment = xlCenter
        End With

        'create table temp storage for output5
        ReDim v_LoopData(UBound(v_DraftGrade) - 1, UBound(v_Blank) - 1)
        Dim i_Temp_forloop_x, i_Temp_forloop_y As Integer
        ' The zero-based grid has one row per user and one column per distinct name. It is
        ' prefilled with "" so that cells with no matching triple come out empty when the array is
        ' written.
        For i_Temp_forloop_x = 0 To UBound(v_DraftGrade) - 1
            For i_Temp_forloop_y = 0 To UBound(v_Blank) - 1
                v_LoopData(i_Temp_forloop_x, i_Temp_forloop_y) = ""
            Next
        Next

        '5. Find match column and row to paste
        Dim i_tempI, i_tempU As Integer
        i_tempI = 0
        i_tempU = 0
        ' From here, any runtime error, such as an unmatched name giving index -1, jumps to e0.
        On Error GoTo e0
        For i_Temp_forloop_x = 1 To UBound(v_NameFromBBmatching)
            ' Positions returned by returnPositionArray1 are 1-based, hence the - 1 when indexing
            ' the zero-based grid.
            i_tempU = returnPositionArray1(v_Blank, v_NameFromBBmatching(i_Temp_forloop_x, 1))
            i_tempI = returnPositionArray1(v_DraftGrade, v_UserIDFromBBmatching(i_Temp_forloop_x, 1))
            ' Only positive user positions are written. If a later triple has the same name and
            ' user, it overwrites the earlier one. Example: 2nd name, 5th user gives v_LoopData(4,
            ' 1), which lands on sheet row 8, column 4.
            If i_tempI > 0 Then
                v_LoopData(i_tempI - 1, i_tempU - 1) = v_finalGradeFromBBmatching(i_Temp_forloop_x, 1)
            End If
        Next
        i_tempI = i_tempI
        '6. write to user table
        Application.ActiveSheet.Range(ColumnLetter(i_draftColumn) & i_user & ":" & ColumnLetter(i_draftColumn + UBound(v_Blank) - 1) & i_user + UBound(v_DraftGrade) - 1).value = v_LoopData

        '7. Select
        '8.Boarder
        Application.ActiveSheet.Range("A" & i_user - 1 & ":" & ColumnLetter(i_draftColumn + UBound(v_Blank) - 1) & i_user + UBound(v_DraftGrade) - 1).select()
        ' The selection spans header row 3 and column 1 through the last name column, so these
        ' borders frame the user columns, the headers and the grid together.
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlInsideHorizontal)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlThin
        End With
        'center header
        Application.Selection.HorizontalAlignment = xlCenter
        Application.ActiveSheet.range("A3:B3").value = New String() {"User ID", "User name"}

        'Alignment text to left in User and username
        Application.ActiveSheet.Range("A4:B" & i_user + UBound(v_DraftGrade) - 1).HorizontalAlignment = xlLeft

        ' Selecting A1 replaces the large bordered selection left on the sheet.
        Application.ActiveSheet.range("A1").select()

        'info table
        Dim t_timeEndMacro As DateTime
        Dim u_timeSpan As TimeSpan
        Dim i_Info_Row_From As Integer
        With Application.Worksheets("Data_info")
            ' The next free row in column A, assuming that column has no gaps.
            i_Info_Row_From = Application.WorksheetFunction.CountA(.range("A:A")) + 1
            t_timeEndMacro = Date.Now
            u_timeSpan = t_timeEndMacro - t_timeStartMacro
            ' The row records this method's name and the elapsed time. The hh format shows only
            ' the hours part, so any whole days are not shown.
            .Range("A" & i_Info_Row_From & ":" & "B" & i_Info_Row_From).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, u_timeSpan.ToString("hh\:mm\:ss")}
        End With
        ' Keeps a normal run from falling through into the e0 handler.
        Exit Sub
e0:
        ' Shows the last user position and name position found before the error. The grid and the
        ' Data_info row are not written on this path.
        MsgBox("i = " & i_tempI & "   j = " & i_tempU)
    End Sub
End Module
