' Builds a multiple linear regression for a chosen grade column, using student click counts and
' other grade columns in the active Excel workbook as factors, and reports it on new worksheets.
' The list-box handlers let the user assemble the factor list. Each factor item's text encodes a
' type digit and a column number, which the run handler parses back out. The run handler reads the
' source sheets, drops incomplete rows and solves the normal equations with WorksheetFunction
' matrix calls. It then writes a visible report sheet with two charts and a hidden data sheet.
' Each sheet add, delete or hide sits between unprotectwb and protectwb, because the workbook is
' otherwise left structure-protected.
Option Explicit On
Imports Excel = Microsoft.Office.Interop.Excel

Public Class predictForm

#Region "Functions"

    'Protect the workbook structure
    Private Sub protectwb()
        ' Structure protection blocks adding, deleting, renaming and hiding sheets, so callers
        ' re-apply it after each such change. Windows:=False leaves window arrangement free. The
        ' password must match the one unprotectwb uses.
        Dim pw As String
        pw = "<workbook-password>" 'password
        Globals.Application.ActiveWorkbook.Protect(Password:=pw, Structure:=True, Windows:=False)
    End Sub

    'Unprotect the workbook
    Private Sub unprotectwb()
        ' Unprotect raises an error if this password differs from the one protectwb applied.
        Dim pw As String
        pw = "<workbook-password>"
        Globals.Application.ActiveWorkbook.Unprotect(Password:=pw)
    End Sub

    'Convert column number to column letter
    Private Function ColumnLetter(ByVal ColumnNumber As Long) As String
        ' Builds the letters right to left in base 26 with no zero digit, where 1 is A and 26 is
        ' Z. Each pass takes the lowest letter and strips it from n. The result goes into address
        ' strings such as "T5:" & ColumnLetter(lastCol).
        Dim n As Long
        Dim c As Byte
        Dim s As String

        s = ""
        n = ColumnNumber
        Do
            ' Worked case for 28: c = 27 Mod 26 = 1 gives "B", and n = (28 - 1) \ 26 = 1. Next c =
            ' 0 gives "A" in front, and n = 0, so the result is "AB". For 52: c = 25 gives "Z", n
            ' = 1, then "A", so "AZ". Subtracting c before the division keeps exact multiples of
            ' 26 from yielding a zero digit.
            c = ((n - 1) Mod 26)
            s = Chr(c + 65) & s
            n = (n - c) \ 26
        Loop While n > 0
        ColumnLetter = s

    End Function

#End Region

    Private Sub btn_selectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_selectall.Click
        ' Marks every item in the first factor list as selected, ready for btn_add_iv1 to copy
        ' them.
        For i As Integer = 0 To ListBox_IV1.Items.Count - 1
            ListBox_IV1.SetSelected(i, True)
        Next
    End Sub

    Private Sub btn_deselect_iv1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_deselect_iv1.Click
        ' Clears only the selection; the items stay in the list.
        ListBox_IV1.ClearSelected()
    End Sub

    Private Sub btn_deselect_iv2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_deselect_iv2.Click
        ListBox_IV2.ClearSelected()
    End Sub

    Private Sub btn_deselect_iv3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_deselect_iv3.Click
        ListBox_IV3.ClearSelected()
    End Sub

    Private Sub btn_deselect_all2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_deselect_all2.Click
        ' Unlike the other deselect buttons, this removes every item from the chosen factor list,
        ' not just its selection.
        ListBox_IV_final.Items.Clear()
    End Sub

    Private Sub btn_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        ' Only hides the form, so the instance and its list contents remain for the next time it
        ' is shown.
        Me.Visible = False
    End Sub

    Private Sub btn_runprediction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_runprediction.Click
        ' Screen updating stays off while the sheets are read, built and formatted. The exit paths
        ' after the data checks switch it back on.
        Globals.Application.ScreenUpdating = False
        If ListBox_dv.SelectedItems.Count = 0 Then
            MsgBox("Please choose a item as the dependent variable.", MsgBoxStyle.OkOnly, "Reminder")
        Else
            If ListBox_IV_final.Items.Count < 1 Then
                MsgBox("Please choose at least 1 factor(s) as the independent variable(s).", MsgBoxStyle.OkOnly, "Reminder")
            Else
                Dim nFactors As Integer = ListBox_IV_final.Items.Count
                ' The student count is the number of non-empty cells in column 1 of Data_userTable
                ' less one. It sets the row span of every source range below, which start at row 5
                ' on Stud_Usage and row 4 on GradeCenter.
                Dim nStudents As Integer = CInt(Globals.Application.WorksheetFunction.CountA(Globals.Application.Worksheets("Data_userTable").Columns(1)) - 1)
                ' Range.Value returns a 1-based 2D array, hence the i + 1 row and column 1
                ' indexing in the loops.
                Dim studentIDs As Object(,) = Globals.Application.Worksheets("Stud_Usage").Range("A5:A" & (5 + nStudents - 1)).value
                ' End(xlToRight) from T4 stops at the last filled cell of the contiguous block to
                ' its right, so content click columns run from T to that column.
                Dim lastCol As Integer = CInt(Globals.Application.Worksheets("Stud_Usage").Range("T4").End(ClassConstant.XlDirection.xlToRight).column)
                ' Factor type 1 indexes into C:S, so its column number 1 means column C.
                Dim bbClicks As Object(,) = Globals.Application.Worksheets("Stud_Usage").Range("C5:S" & (4 + nStudents)).value
                Dim contentClicks As Object(,) = Globals.Application.Worksheets("Stud_Usage").Range("T5:" & ColumnLetter(lastCol) & (4 + nStudents)).value
                ' Grade columns start at C, so dvCol and a type 3 column number of 1 both mean
                ' column C. The block is as wide as the dependent-variable list has items.
                Dim grades As Object(,) = Globals.Application.Worksheets("GradeCenter").Range("C4:" & ColumnLetter(2 + ListBox_dv.Items.Count) & (3 + nStudents)).value
                Dim valid(nStudents - 1) As Object
                Dim idx As Integer = 0
                ' Dependent-variable item text starts with its grade column number before a colon.
                ' For an item "4:..." dvCol is 4. Every such item therefore needs a colon after
                ' the number.
                Dim dvCol As Integer = CInt(Mid(CStr(ListBox_dv.SelectedItem), 1, InStr(CStr(ListBox_dv.SelectedItem), ":") - 1))
                Dim nValid As Integer
                Dim yArr(,), studArr(,), xArr(,) As Object
                Dim notNumeric As Boolean
                Dim factorTypes(,) As Object
                Dim predNum As Integer
                Dim xtx(,), xtxInv(,) As Object
                Dim det As Double
                Dim xty(,), beta(,) As Object
                Dim stdBeta() As Object
                Dim yCol(,) As Object
                Dim sdY, sst As Double
                Dim yPred(,) As Object
                Dim sse, rSquare As Double
                Dim tStat(,) As Double
                Dim sig(,) As String
                Dim tCrit As Double
                Dim bArr(,), stdBArr(,), sigArr(,), factorNames(,), rankArr(,) As Object
                Dim rowHeights, colWidths As Object
                Dim leftPos, topPos, rightPos, bottomPos As Integer
                Dim xAxis, yAxis As Excel.Axis

                ' A row is dropped when its student ID or dependent grade is empty or any chosen
                ' grade factor is empty. Click factors are not checked here. valid holds 1 or 0 so
                ' that Sum gives the count of rows kept.
                For i As Integer = 0 To nStudents - 1
                    valid(i) = 1
                    If studentIDs(i + 1, 1) <> "" Then
                        If grades(i + 1, dvCol) Is Nothing Then
                            valid(i) = 0
                        Else
                            For j As Integer = 0 To nFactors - 1
                                ' Factor item text has the type digit at position 1, a separator
                                ' at position 2, and the column number from position 3 up to the
                                ' colon. For "3_12:..." InStr gives 5, so Mid(s, 3, 2) yields "12"
                                ' and the type is 3. Type 1 reads bbClicks, 2 reads contentClicks
                                ' and 3 reads grades.
                                Dim ivType As Integer = CInt(Mid(CStr(ListBox_IV_final.Items(j)), 1, 1))
                                Dim ivCol As Integer = CInt(Mid(CStr(ListBox_IV_final.Items(j)), 3, InStr(CStr(ListBox_IV_final.Items(j)), ":") - 3))
                                If ivType = 3 Then
                                    If grades(i + 1, ivCol) Is Nothing Then
                                        valid(i) = 0
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Else
                        valid(i) = 0
                    End If
                Next

                nValid = CInt(Globals.Application.WorksheetFunction.Sum(valid))
                ' Both count checks exit before any sheet is created, so nothing has to be undone.
                If nValid = 0 Then
                    MsgBox("No valid marks found. The prediction model cannot be built. Please check.", MsgBoxStyle.OkOnly, "Reminder")
                    Globals.Application.ScreenUpdating = True
                    Exit Sub
                End If
                If nValid = 1 Then
                    MsgBox("Only 1 student has marks. The prediction model cannot be built. Please check.", MsgBoxStyle.OkOnly, "Reminder")
                    Globals.Application.ScreenUpdating = True
                    Exit Sub
                End If

                ReDim yArr(nValid - 1, 0)
                ReDim studArr(nValid - 1, 0)
                ' xArr has nFactors + 1 columns. Column 0 holds the constant 1 so the fit includes
                ' an intercept, and factor j sits in column j + 1.
                ReDim xArr(nValid - 1, ListBox_IV_final.Items.Count)
                notNumeric = False
                idx = 0
                ' One label per factor in a single column; it is later transposed into a header
                ' row on the data sheet.
                ReDim factorTypes(nFactors - 1, 0)
                For i As Integer = 0 To nStudents - 1
                    If valid(i) = 1 Then
                        ' IsNumeric accepts numbers and numeric text. A letter grade ends the run
                        ' here, before any sheet is added.
                        notNumeric = Not IsNumeric(grades(i + 1, dvCol))
                        If notNumeric Then
                            MsgBox("The selected grade column contains letter which is not valid for this analysis. Please select another column or change the letter grade to numeric scores.", MsgBoxStyle.OkOnly)
                            Globals.Application.ScreenUpdating = True
                            Exit Sub
                        End If
                        ' idx advances only for kept rows. This keeps yArr, studArr and xArr
                        ' aligned row for row, in source order, with no gaps.
                        yArr(idx, 0) = grades(i + 1, dvCol)
                        studArr(idx, 0) = studentIDs(i + 1, 1)
                        xArr(idx, 0) = 1
                        For j As Integer = 0 To nFactors - 1
                            Dim ivType As Integer = CInt(Mid(CStr(ListBox_IV_final.Items(j)), 1, 1))
                            Dim ivCol As Integer = CInt(Mid(CStr(ListBox_IV_final.Items(j)), 3, InStr(CStr(ListBox_IV_final.Items(j)), ":") - 3))
                            Select Case ivType
                                Case 1
                                    factorTypes(j, 0) = "Clicks in Bb features"
                                    xArr(idx, j + 1) = bbClicks(i + 1, ivCol)
                                Case 2
                                    factorTypes(j, 0) = "Clicks in Content Materials"
                                    xArr(idx, j + 1) = contentClicks(i + 1, ivCol)
                                Case 3
                                    xArr(idx, j + 1) = grades(i + 1, ivCol)
                                    factorTypes(j, 0) = "Grades in Grade Center"
                                ' Any type digit other than 1, 2 or 3 aborts the run.
                                Case Else
                                    MsgBox("A problem occured.", MsgBoxStyle.OkOnly)
                                    Globals.Application.ScreenUpdating = True
                                    Exit Sub
                            End Select
                            ' Each factor value gets the same numeric check as the dependent
                            ' value, including click counts, which the earlier filter did not look
                            ' at.
                            notNumeric = Not IsNumeric(xArr(idx, j + 1))
                            If notNumeric Then
                                MsgBox("The selected grade column contains letter which is not valid for this analysis. Please select another column or change the letter grade to numeric scores.", MsgBoxStyle.OkOnly)
                                Globals.Application.ScreenUpdating = True
                                Exit Sub
                            End If
                        Next
                        idx = idx + 1
                    End If
                Next

                ' Sheets are scanned once in workbook order, and the candidate number is bumped
                ' each time its name is met. With "Predict (1)" then "Predict (2)" present,
                ' predNum ends at 3, and the same number names both new sheets.
                predNum = 1
                For Each sh As Object In Globals.Application.Sheets
                    If sh.name = "Predict (" & predNum & ")" Then
                        predNum = predNum + 1
                    End If
                Next

                unprotectwb()
                ' Structure protection has to be off to add sheets. Both go after the last
                ' worksheet, the report sheet first. Worksheets.Add activates each new sheet, so
                ' the data sheet is active until the next select.
                Globals.Application.ActiveWorkbook.Worksheets.Add(After:=Globals.Application.ActiveWorkbook.Worksheets(Globals.Application.ActiveWorkbook.Worksheets.Count)).Name = "Predict (" & predNum & ")"
                Globals.Application.ActiveWorkbook.Worksheets.Add(After:=Globals.Application.ActiveWorkbook.Worksheets(Globals.Application.ActiveWorkbook.Worksheets.Count)).Name = "Data_Pred_" & predNum
                protectwb()
                ' Makes the report sheet active. The row heights, column widths and headings below
                ' write through ActiveSheet and depend on this.
                Globals.Application.Worksheets("Predict (" & predNum & ")").select()

                With Globals.Application.Worksheets("Data_Pred_" & predNum)
                    ' UBound(studArr, 1) is nValid - 1, so M3:M(nValid + 2) holds exactly nValid
                    ' IDs.
                    .Range("M3:M" & (UBound(studArr, 1) + 3)).value = studArr
                    ' Column P is number 16 and xArr's last column index is nFactors, so the
                    ' factor block spans P to column 16 + nFactors. With 2 factors that is P:R:
                    ' the type labels go in Q1:R1 above the factor columns, and P holds the
                    ' intercept ones.
                    .Range("Q1:" & ColumnLetter(UBound(xArr, 2) + 16) & "1").Value = Globals.Application.WorksheetFunction.Transpose(factorTypes)
                    .range("P3:" & ColumnLetter(UBound(xArr, 2) + 16) & (nValid + 2)).value = xArr
                End With

                ' X'X is square with side nFactors + 1. A zero determinant means MInverse cannot
                ' invert it, so this branch stops before any coefficient is computed.
                xtx = Globals.Application.WorksheetFunction.MMult(Globals.Application.WorksheetFunction.Transpose(xArr), xArr)
                det = Globals.Application.WorksheetFunction.MDeterm(xtx)
                If det = 0 Then
                    Dim msg As String = "The following selected factor(s) may need to be removed:"
                    Dim zeroFactors As String = ""
                    ' Names only factor columns whose values sum to zero, such as a column of
                    ' all-zero clicks. If none qualifies, the generic message is shown instead.
                    For idx = 1 To UBound(xArr, 2)
                        Dim colSum As Double = 0
                        For j As Integer = 0 To UBound(xArr, 1)
                            colSum = colSum + xArr(j, idx)
                        Next
                        If colSum = 0 Then
                            zeroFactors = zeroFactors & "- " & ListBox_IV_final.Items(idx - 1) & vbCrLf
                        End If
                    Next
                    msg = msg & vbCrLf & zeroFactors & vbCrLf & vbCrLf & "Possible reason: unvalid data"
                    If zeroFactors = "" Then
                        MsgBox("Cannot find the beta. Please check the selected factor(s)", MsgBoxStyle.OkOnly, "Reminder")
                    Else
                        MsgBox(msg, MsgBoxStyle.OkOnly, "Reminder")
                    End If
                    ' No model is built, so the two sheets added for it go again.
                    unprotectwb()
                    ' DisplayAlerts off suppresses Excel's confirmation prompt for each sheet
                    ' delete.
                    Globals.Application.DisplayAlerts = False
                    Globals.Application.Worksheets("Predict (" & predNum & ")").Delete()
                    Globals.Application.Worksheets("Data_Pred_" & predNum).Delete()
                    Globals.Application.DisplayAlerts = True
                    protectwb()
                    Globals.Application.ScreenUpdating = True
                Else
                    ' Solves beta = (X'X)^-1 X'y. The results are 1-based, so beta(1, 1) is the
                    ' intercept and beta(k + 1, 1) belongs to factor k.
                    xtxInv = Globals.Application.WorksheetFunction.MInverse(xtx)
                    xty = Globals.Application.WorksheetFunction.MMult(Globals.Application.WorksheetFunction.Transpose(xArr), yArr)
                    beta = Globals.Application.WorksheetFunction.MMult(xtxInv, xty)
                    ' The handler only covers the steps from here on. Errors earlier in this Sub
                    ' are not routed to ErrHandler.
                    On Error GoTo ErrHandler
                    ReDim stdBeta(nFactors - 1)
                    ' Index with row 0 returns the whole first column as a 1-based 2D array. StDev
                    ' reads it, and the sse loop indexes it as yCol(i, 1).
                    yCol = Globals.Application.WorksheetFunction.Index(yArr, 0, 1)
                    sdY = Globals.Application.WorksheetFunction.StDev(yCol)
                    Dim xCol(,) As Object
                    Dim sdX As Double
                    For idx = 1 To nFactors
                        xCol = Globals.Application.WorksheetFunction.Index(xArr, 0, idx + 1)
                        sdX = Globals.Application.WorksheetFunction.StDev(xCol)
                        ' Rescales each coefficient by sdX / sdY. For example, b = 2, sdX = 3 and
                        ' sdY = 12 give a standardised beta of 0.5. stdBeta is 0-based, so factor
                        ' idx lands at idx - 1.
                        stdBeta(idx - 1) = beta(idx + 1, 1) * sdX / sdY
                    Next
                    ' (n - 1) times the sample variance equals the sum of squared deviations of y
                    ' from its mean, which is the total sum of squares.
                    sst = (nValid - 1) * sdY ^ 2
                    yPred = Globals.Application.WorksheetFunction.MMult(xArr, beta)
                    sse = 0
                    For i As Integer = 1 To nValid
                        sse = sse + (yPred(i, 1) - yCol(i, 1)) ^ 2
                    Next
                    ' With sse 20 and sst 80, rSquare is 1 - 20 / 80 = 0.75.
                    rSquare = 1 - sse / sst

                    With Globals.Application.Worksheets("Data_Pred_" & predNum)
                        ' yPred and yCol have nValid rows from index 1, so N3 and O3 onward line
                        ' up with the student IDs in column M.
                        .Range("N3:N" & (UBound(yPred, 1) + 2)).value = yPred
                        .Range("O3:O" & (UBound(yCol, 1) + 2)).value = yCol
                    End With

                    ' One row per coefficient: row 0 is the intercept and row k is factor k,
                    ' matching beta(k + 1, 1) and xtxInv(k + 1, k + 1).
                    ReDim tStat(nFactors, 0)
                    ReDim sig(nFactors, 0)
                    ' WorksheetFunction.TInv is two-tailed, so the 0.025 probability is split
                    ' across both tails. The degrees of freedom are n - p - 1. When nValid is at
                    ' most nFactors + 1 this is zero or negative, the call raises an error, and
                    ' execution goes to ErrHandler.
                    tCrit = Globals.Application.WorksheetFunction.TInv(0.025, nValid - nFactors - 1)
                    For i As Integer = 0 To nFactors
                        If xtxInv(i + 1, i + 1) <> 0 Then
                            ' t = b / sqrt(s^2 * diagonal of (X'X)^-1), where s^2 = sse / (n - p -
                            ' 1). A coefficient is flagged when |t| exceeds tCrit.
                            tStat(i, 0) = beta(i + 1, 1) / ((sse / (nValid - nFactors - 1)) * xtxInv(i + 1, i + 1)) ^ 0.5
                            If tStat(i, 0) > tCrit Or tStat(i, 0) < -tCrit Then
                                sig(i, 0) = "Significant"
                            Else
                                sig(i, 0) = ""
                            End If
                        Else
                            MsgBox("One of the factor contains too many 0.", MsgBoxStyle.OkOnly, "Reminder")
                            Globals.Application.ScreenUpdating = True
                            Exit Sub
                        End If
                    Next

                    ReDim bArr(nFactors - 1, 0)
                    ReDim stdBArr(nFactors - 1, 0)
                    ReDim sigArr(nFactors - 1, 0)
                    ReDim factorNames(nFactors - 1, 0)
                    ReDim rankArr(nFactors - 1, 0)
                    For i As Integer = 0 To nFactors - 1
                        ' The offsets skip the intercept row: factor i takes beta(i + 2, 1) and
                        ' sig(i + 1, 0).
                        bArr(i, 0) = beta(i + 2, 1)
                        stdBArr(i, 0) = stdBeta(i)
                        sigArr(i, 0) = sig(i + 1, 0)
                        ' Among rows marked Significant, the rank is one plus the count of
                        ' significant rows with a larger standardised beta in column D. Other rows
                        ' get an empty string. With significant betas 0.5, 0.8 and 0.3, the ranks
                        ' are 2, 1 and 3. The comparison uses signed values, so a large negative
                        ' beta ranks low.
                        rankArr(i, 0) = "=IF($E" & (i + 8) & "=""Significant"",SUMPRODUCT(($E$8:$E$" & (nFactors + 8 - 1) & "=""Significant"")*($D$8:$D$" & (nFactors + 8 - 1) & ">D" & (i + 8) & "))+1,"""")"
                        factorNames(i, 0) = ListBox_IV_final.Items(i)
                    Next

                    With Globals.Application.Worksheets("Data_Pred_" & predNum)
                        ' Factor names go in row 2, under the type labels in row 1 and above the
                        ' factor values that start at row 3.
                        .Range("Q2:" & ColumnLetter(UBound(xArr, 2) + 16) & "2").Value = Globals.Application.WorksheetFunction.Transpose(factorNames)
                    End With

                    ' Sets the heights of rows 1 to 4 and the widths of columns A to H on the
                    ' active report sheet.
                    rowHeights = New Double() {21, 15, 32.25, 32.25}
                    For rowIdx As Integer = 1 To UBound(rowHeights, 1) + 1
                        Globals.Application.ActiveSheet.cells(rowIdx, 1).RowHeight = rowHeights(rowIdx - 1)
                    Next
                    colWidths = New Double() {24.86, 41, 18.43, 14.71, 14.71, 14.71, 14.71, 8.43}
                    For colIdx As Integer = 1 To UBound(colWidths, 1) + 1
                        Globals.Application.ActiveSheet.cells(1, colIdx).ColumnWidth = colWidths(colIdx - 1)
                    Next

                    With Globals.Application.ActiveSheet
                        ' Report layout: the title in A1, the summary in rows 3 to 5 with values
                        ' in C, the header in row 7, and one factor per row from row 8 to nFactors
                        ' + 7.
                        .range("A1").value = "Prediction analysis (Model " & predNum & ")"
                        .Range("A1").Font.Underline = ClassConstant.XlUnderlineStyle.xlUnderlineStyleSingle
                        .Range("A1").Font.size = 16
                        .range("A3:B3").merge()
                        .range("A4:B4").merge()
                        .range("A5:B5").merge()
                        .range("A7:B7").merge()
                        .range("A3").value = "Dependent Variable (i.e., what you are predicting) ="
                        .range("A4").value = "Variance in students' performance explained by these factors (R-square) ="
                        .range("A5").value = "Number of students included in the analysis ="
                        .range("A7").value = "Factors affecting dependent variable"
                        .range("C7").value = "Unstandardised Beta (B)"
                        .range("D7").value = "Standardised Beta (beta)"
                        .range("E7").value = "Significant Factors"
                        .range("F7").value = "Importance (Rank)"
                    End With

                    With Globals.Application.Worksheets("Predict (" & predNum & ")")
                        ' Assigning a 2D array to a Range stores each element as cell content. The
                        ' "=IF(..." strings in rankArr therefore become live formulas in column F.
                        .Range("C8:C" & (nFactors + 8 - 1)) = bArr
                        .Range("D8:D" & (nFactors + 8 - 1)) = stdBArr
                        .Range("E8:E" & (nFactors + 8 - 1)) = sigArr
                        .Range("F8:F" & (nFactors + 8 - 1)) = rankArr
                        .Range("C4").Value = rSquare
                        .Range("C3").Value = ListBox_dv.SelectedItem
                        .Range("B8:B" & (nFactors + 8 - 1)).Value = factorNames
                        .Range("A8:A" & (nFactors + 8 - 1)).Value = factorTypes
                        With .Range("A5:B5")
                            .HorizontalAlignment = 1
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                        With .Range("C3:C5")
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                        With .Range("A3:B5")
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlLeft
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                        With .Range("C4")
                            .Style = "Neutral"
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .Style = "Percent"
                            .NumberFormat = "0.0%"
                        End With
                        With .Range("A7:F7")
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .Font.Bold = True
                            .Interior.ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark2
                            .WrapText = True
                            With .Borders(ClassConstant.XlBordersIndex.xlEdgeLeft)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                            With .Borders(ClassConstant.XlBordersIndex.xlEdgeTop)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                            With .Borders(ClassConstant.XlBordersIndex.xlEdgeBottom)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                            With .Borders(ClassConstant.XlBordersIndex.xlEdgeRight)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                            With .Borders(ClassConstant.XlBordersIndex.xlInsideVertical)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                            With .Borders(ClassConstant.XlBordersIndex.xlInsideHorizontal)
                                .LineStyle = ClassConstant.XlLineStyle.xlContinuous
                                .ThemeColor = ClassConstant.XlThemeColor.xlThemeColorDark1
                                .TintAndShade = 0
                                .Weight = ClassConstant.XlBorderWeight.xlThin
                            End With
                        End With
                        With .Range("A8:B" & (nFactors + 8 - 1))
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlBelow
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                        With .Range("C8:D" & (nFactors + 8 - 1))
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .NumberFormat = "0.00"
                        End With
                        With .Range("E8:E" & (nFactors + 8 - 1))
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                        With .Range("F8:F" & (nFactors + 8 - 1))
                            .HorizontalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                            .VerticalAlignment = ClassConstant.UnclassifiedConstants.xlCenter
                        End With
                    End With

                    ' Reselects the report sheet so that the position reads and AddChart below act
                    ' on it.
                    Globals.Application.Worksheets("Predict (" & predNum & ")").select()
                    ' Chart 1 spans from column A to column C, rows nFactors + 9 to nFactors + 29,
                    ' leaving one blank row below the last factor row. With 3 factors that is rows
                    ' 12 to 32. The AddChart call insets it by 2 points on each side.
                    With Globals.Application.ActiveSheet.Range("A" & (nFactors + 8 - 1 + 2))
                        leftPos = .Left
                        topPos = .Top
                    End With
                    With Globals.Application.ActiveSheet.Range("C" & (nFactors + 8 - 1 + 2 + 20))
                        rightPos = .Left
                        bottomPos = .Top
                    End With

                    With Globals.Application.Worksheets("Data_Pred_" & predNum)
                        ' The data sheet's A:C block holds student, predicted and actual values
                        ' from row 2. It is sorted on actual value ascending with row 1 as the
                        ' header, so each student's three cells move together.
                        .Range("A1:C1").value = New String() {"Student", "Predicted value", "Actual value"}
                        .Range("A2:A" & (UBound(studArr, 1) + 2)).value = studArr
                        .Range("B2:B" & (UBound(yPred, 1) + 1)).value = yPred
                        .Range("C2:C" & (UBound(yCol, 1) + 1)).value = yCol
                        .Sort.SortFields.Clear()
                        .Sort.SortFields.Add(Key:=.Range("C2:C" & (UBound(yCol, 1) + 1)), SortOn:=0, Order:=ClassConstant.XlSortOrder.xlAscending, DataOption:=ClassConstant.XlSortDataOption.xlSortNormal)
                        With .Sort
                            .SetRange(Globals.Application.Worksheets("Data_Pred_" & predNum).Range("A1:C" & (UBound(studArr, 1) + 2)))
                            .Header = ClassConstant.XlYesNoGuess.xlYes
                            .MatchCase = False
                            .Orientation = ClassConstant.UnclassifiedConstants.xlBelow
                            .SortMethod = ClassConstant.XlSortMethod.xlPinYin
                            .Apply()
                        End With
                        ' Helper cells for chart 2. Columns E and F are x and y pairs. Rows 2 to 3
                        ' run from (max predicted, max actual) to their negatives. Rows 6 to 7
                        ' shift y up by F5, the sample SD of actual values, and rows 10 to 11
                        ' shift it down by F5. E13 is the larger of the two maxima. MAX and
                        ' STDEV.S over whole columns skip the header text.
                        .Range("E2").value = "=max(B:B)"
                        .Range("F2").value = "=max(C:C)"
                        .Range("E3").value = "=-E2"
                        .Range("F3").value = "=-F2"
                        .Range("E5").value = "0"
                        .Range("E6").value = "=E2+E5"
                        .Range("E7").value = "=E3+E5"
                        .Range("F5").value = "=STDEV.S(C:C)"
                        .Range("F6").value = "=F2+F5"
                        ' Worked case: max predicted 80, max actual 90, SD 10. The reference line
                        ' runs from (-80, -90) to (80, 90). The upper line runs from (-80, -80) to
                        ' (80, 100), the lower line from (-80, -100) to (80, 80), and E13 is 90.
                        .Range("F7").value = "=F3+F5"
                        .Range("E9").value = "0"
                        .Range("E10").value = "=E2+E9"
                        .Range("E11").value = "=E3+E9"
                        .Range("F9").value = "=-F5"
                        .Range("F10").value = "=F2+F9"
                        .Range("F11").value = "=F3+F9"
                        .Range("E13").value = "=max(E2,F2)"
                        .Range("F13").value = "=-E13"
                    End With

                    ' The new chart is selected so that ActiveChart refers to it in the following
                    ' calls.
                    Globals.Application.ActiveSheet.Shapes.AddChart(ClassConstant.XlChartType.xlXYScatterSmooth, leftPos + 2, topPos + 2, rightPos - leftPos - 4, bottomPos - topPos - 4).select()
                    Globals.Application.ActiveChart.SetSourceData(Globals.Application.Worksheets("Data_Pred_" & predNum).Range("A1: C" & (UBound(studArr, 1) + 2)), Excel.XlRowCol.xlColumns)
                    With Globals.Application.ActiveChart
                        ' Parent is the chart's container shape. Including predNum keeps each
                        ' model's chart names distinct.
                        .Parent.Name = "Pred_1_" & predNum
                        .SetElement(104)
                        ' The category axis spans 1 to nValid in steps of 1, one position per
                        ' sorted student.
                        .Axes(ClassConstant.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MajorUnit = 1
                        .Axes(ClassConstant.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MinimumScale = 1
                        .Axes(ClassConstant.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MaximumScale = nValid
                    End With
                    xAxis = Globals.Application.ActiveChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
                    xAxis.HasTitle = True
                    xAxis.AxisTitle.Text = "Students (sorted in ascending order of the dependent variable)"
                    yAxis = Globals.Application.ActiveChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
                    yAxis.HasTitle = True
                    yAxis.AxisTitle.Text = "Dependent Variable"
                    Globals.Application.ActiveChart.SetElement(2)
                    Globals.Application.ActiveChart.ChartTitle.Text = "Comparison between the predicted and the actual values of the dependent variable"

                    ' Chart 2 covers the same rows from column C to G, to the right of chart 1's
                    ' starting column.
                    With Globals.Application.ActiveSheet.Range("C" & (nFactors + 8 - 1 + 2))
                        leftPos = .Left
                        topPos = .Top
                    End With
                    With Globals.Application.ActiveSheet.Range("G" & (nFactors + 8 - 1 + 2 + 20))
                        rightPos = .Left
                        bottomPos = .Top
                    End With

                    Globals.Application.ActiveSheet.Shapes.AddChart(ClassConstant.XlChartType.xlXYScatter, leftPos + 2, topPos + 2, rightPos - leftPos - 4, bottomPos - topPos - 4).select()
                    ' Source B:C plots predicted values as x and actual values as y, one point per
                    ' student.
                    Globals.Application.ActiveChart.SetSourceData(Globals.Application.Worksheets("Data_Pred_" & predNum).Range("B1: C" & (UBound(studArr, 1) + 2)), Excel.XlRowCol.xlColumns)
                    With Globals.Application.ActiveChart
                        .Parent.Name = "Pred_2_" & predNum
                    End With
                    With Globals.Application.ActiveChart
                        .FullSeriesCollection(1).Name = "=""each student"""
                        ' Each added series is a two-point line drawn from the helper cells,
                        ' turned into lines without markers below.
                        .SeriesCollection.NewSeries()
                        .FullSeriesCollection(2).Name = "=""Ref. line"""
                        .FullSeriesCollection(2).XValues = "=Data_Pred_" & predNum & "!$E$2:$E$3"
                        .FullSeriesCollection(2).Values = "=Data_Pred_" & predNum & "!$F$2:$F$3"
                        .SeriesCollection.NewSeries()
                        .FullSeriesCollection(3).Name = "=""Upper"""
                        .FullSeriesCollection(3).XValues = "=Data_Pred_" & predNum & "!$E$6:$E$7"
                        .FullSeriesCollection(3).Values = "=Data_Pred_" & predNum & "!$F$6:$F$7"
                        .SeriesCollection.NewSeries()
                        .FullSeriesCollection(4).Name = "=""Lower"""
                        .FullSeriesCollection(4).XValues = "=Data_Pred_" & predNum & "!$E$10:$E$11"
                        .FullSeriesCollection(4).Values = "=Data_Pred_" & predNum & "!$F$10:$F$11"
                        .FullSeriesCollection(4).Select()
                        .FullSeriesCollection(4).ChartType = ClassConstant.XlChartType.xlXYScatterLinesNoMarkers
                        .FullSeriesCollection(3).ChartType = ClassConstant.XlChartType.xlXYScatterLinesNoMarkers
                        .FullSeriesCollection(2).ChartType = ClassConstant.XlChartType.xlXYScatterLinesNoMarkers
                        .FullSeriesCollection(2).Format.Line.ForeColor.RGB = RGB(112, 48, 160)
                        .FullSeriesCollection(3).Format.Line.DashStyle = 10
                        .FullSeriesCollection(3).Format.Line.ForeColor.ObjectThemeColor = 10
                        .FullSeriesCollection(3).Format.Line.ForeColor.Brightness = -0.25
                        .FullSeriesCollection(4).Format.Line.DashStyle = 10
                        .FullSeriesCollection(4).Format.Line.ForeColor.ObjectThemeColor = 10
                        .FullSeriesCollection(4).Format.Line.ForeColor.Brightness = 0.6
                        ' Both axes run from 0 to E13, so x and y share one scale. The helper
                        ' lines' negative ends fall outside the visible area.
                        .Axes(ClassConstant.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale = 0
                        .Axes(ClassConstant.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = Globals.Application.Worksheets("Data_Pred_" & predNum).range("E13").value
                        .Axes(ClassConstant.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MinimumScale = 0
                        .Axes(ClassConstant.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MaximumScale = Globals.Application.Worksheets("Data_Pred_" & predNum).range("E13").value
                    End With
                    xAxis = Globals.Application.ActiveChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
                    xAxis.HasTitle = True
                    xAxis.AxisTitle.Text = "Predicted values"
                    yAxis = Globals.Application.ActiveChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
                    yAxis.HasTitle = True
                    yAxis.AxisTitle.Text = "Actual values"
                    Globals.Application.ActiveChart.SetElement(2)
                    Globals.Application.ActiveChart.ChartTitle.Text = "Scatter plot of the actual values against predicted values"

                    With Globals.Application.Worksheets("Data_Pred_" & predNum)
                        ' H3:H(nFactors + 3) receives nFactors + 1 t values, intercept first. K2
                        ' receives the residual variance sse / (n - p - 1).
                        .Range("H3:H" & (nFactors + 4 - 1)) = tStat
                        .Range("H2").value = "test statistics"
                        .Range("J2").Value = "Sigma (= SSE/(n-p-1))"
                        .Range("K2").Value = sse / (nValid - nFactors - 1)
                    End With

                    ' C5 reports how many student rows entered the model.
                    Globals.Application.Worksheets("Predict (" & predNum & ")").range("C5").value = nValid
                    unprotectwb()
                    ' Hiding a sheet also needs structure protection off. The data sheet stays in
                    ' the workbook because the chart series and axis scale refer to it.
                    Globals.Application.Worksheets("Data_Pred_" & predNum).Visible = ClassConstant.XlSheetVisibility.xlSheetHidden
                    protectwb()
                    Globals.Application.ScreenUpdating = True
                    ' Leaves the Sub before the label, so the normal path never runs the error
                    ' block.
                    Exit Sub
ErrHandler:
                    ' Restores screen updating and re-applies protection, because the error may
                    ' occur after unprotectwb has run.
                    Globals.Application.ScreenUpdating = True
                    protectwb()
                    MsgBox("A problem occured.", MsgBoxStyle.OkOnly, "A problem occured")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies each selected first-list item that is not already in the final list. Items are
    ''' compared with =, so a factor appears at most once.
    ''' </summary>
    Private Sub btn_add_iv1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_add_iv1.Click
        If ListBox_IV1.Items.Count > 0 Then
            For i As Integer = 0 To ListBox_IV1.Items.Count - 1
                If ListBox_IV1.GetSelected(i) Then
                    Dim found As Boolean = False
                    For j As Integer = 0 To ListBox_IV_final.Items.Count - 1
                        If ListBox_IV_final.Items(j) = ListBox_IV1.Items(i) Then found = True
                    Next
                    If Not found Then ListBox_IV_final.Items.Add(ListBox_IV1.Items(i))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same copy rule as btn_add_iv1_Click, applied to the second factor list.
    ''' </summary>
    Private Sub btn_add_iv2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_add_iv2.Click
        If ListBox_IV2.Items.Count > 0 Then
            For i As Integer = 0 To ListBox_IV2.Items.Count - 1
                If ListBox_IV2.GetSelected(i) Then
                    Dim found As Boolean = False
                    For j As Integer = 0 To ListBox_IV_final.Items.Count - 1
                        If ListBox_IV_final.Items(j) = ListBox_IV2.Items(i) Then found = True
                    Next
                    If Not found Then ListBox_IV_final.Items.Add(ListBox_IV2.Items(i))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same copy rule, but it also refuses the grade chosen as the dependent variable. Third-list
    ''' items are the dependent-variable item text prefixed with "3_", so the check builds that
    ''' string from the current selection.
    ''' </summary>
    Private Sub btn_add_iv3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_add_iv3.Click
        If ListBox_IV3.Items.Count > 0 Then
            For i As Integer = 0 To ListBox_IV3.Items.Count - 1
                If ListBox_IV3.GetSelected(i) Then
                    Dim found As Boolean = False
                    For j As Integer = 0 To ListBox_IV_final.Items.Count - 1
                        If ListBox_IV_final.Items(j) = ListBox_IV3.Items(i) Then found = True
                    Next
                    If Not ListBox_dv.SelectedItems.Count < 1 Then
                        If "3_" & ListBox_dv.SelectedItem = ListBox_IV3.Items(i) Then found = True
                    End If
                    If Not found Then ListBox_IV_final.Items.Add(ListBox_IV3.Items(i))
                End If
            Next
        End If
    End Sub

    Private Sub btn_remove_iv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_remove_iv.Click
        If Not ListBox_IV_final.Items.Count < 1 Then
            If ListBox_IV_final.SelectedItem IsNot Nothing Then
                ' Walks backwards because each Remove shrinks SelectedItems. Going forwards, the
                ' index would run past the remaining selections and skip some.
                For i As Integer = ListBox_IV_final.SelectedItems.Count - 1 To 0 Step -1
                    ListBox_IV_final.Items.Remove(ListBox_IV_final.SelectedItems(i))
                Next
            End If
        End If
    End Sub

    Private Sub ListBox_dv_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox_dv.SelectedIndexChanged
        If Not ListBox_IV_final.Items.Count < 1 Then
            ' When the dependent variable changes, drops the matching "3_" grade factor from the
            ' final list, so one grade column is never both the predicted value and a predictor.
            ListBox_IV_final.Items.Remove("3_" & ListBox_dv.SelectedItem)
        End If
    End Sub

End Class
