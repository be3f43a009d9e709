Imports System.Windows.Forms
Imports LAtool2_3

Public Class PredictionTests
    ''' <summary>The prediction form opened on the sample with grades imported.</summary>
    Private Shared Function OpenForm() As Form
        ' Grades are imported first because the prediction form draws its items from GradeCenter;
        ' the messages from both presses are discarded.
        ImportTests.Import()
        Answering(Sub() Call New Ribbon().EDCLAToolButton2(Nothing))
        Answering(Sub() Call New Ribbon().EDCLAToolButton4(Nothing))
        Return System.Windows.Forms.Application.OpenForms.OfType(Of predictForm).Single()
    End Function

    ''' <summary>
    ''' Searches nested containers by name; Single fails if no control, or more than one, has that
    ''' name.
    ''' </summary>
    Private Shared Function Control(Of T As System.Windows.Forms.Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Least-squares fit of y on the columns of x with an intercept: the betas and R-square.</summary>
    Private Shared Function Fit(y As Double(), x As Double()()) As Tuple(Of Double(), Double)
        ' k counts the factors plus the intercept. The augmented matrix a has k rows and k+1
        ' columns, and its last column collects X'y.
        Dim k As Integer = x.Length + 1, n As Integer = y.Length
        ' row(i) is the design row {1, x1(i), x2(i), ...}, where the leading 1 carries the
        ' intercept.
        Dim row = Function(i As Integer) (New Double() {1.0}).Concat(x.Select(Function(c) c(i))).ToArray()
        Dim a(k - 1, k) As Double
        ' Accumulates the normal equations X'X and X'y over all n observations.
        For i = 0 To n - 1
            Dim r = row(i)
            For p = 0 To k - 1
                For q = 0 To k - 1
                    a(p, q) += r(p) * r(q)
                Next
                a(p, k) += r(p) * y(i)
            Next
        Next
        ' Gauss-Jordan elimination with no pivoting: each pivot row p clears column p from every
        ' other row. The diagonal entries must stay non-zero, that is, the factors must not be
        ' collinear.
        For p = 0 To k - 1
            For q = 0 To k - 1
                If q <> p Then
                    Dim f As Double = a(q, p) / a(p, p)
                    ' c starts at p because the entries of row p left of column p are already
                    ' zero.
                    For c = p To k
                        a(q, c) -= f * a(p, c)
                    Next
                End If
            Next
        Next
        ' After elimination a is diagonal, so each beta is its right-hand side divided by the
        ' diagonal entry.
        Dim beta = Enumerable.Range(0, k).Select(Function(p) a(p, k) / a(p, p)).ToArray()
        Dim mean As Double = y.Average()
        Dim sse As Double = Enumerable.Range(0, n).Sum(Function(i) (y(i) - row(i).Zip(beta, Function(u, b) u * b).Sum()) ^ 2)
        Dim sst As Double = y.Sum(Function(v) (v - mean) ^ 2)
        ' R-square is 1 - SSE/SST; for example y = {1,2,3} fitted on x = {1,2,3} gives betas
        ' {0,1}, SSE 0 and R-square 1.
        Return Tuple.Create(beta, 1 - sse / sst)
    End Function

    <Fact>
    Public Sub PredictionFitsTheChosenGradeOnTheChosenFactors()
        OnUiThread(Sub()
                       Dim form = OpenForm()
                       ' Index 0 is Quiz 1, which is why the expected fit uses GradeCenter column
                       ' 1 as y.
                       Control(Of ListBox)(form, "ListBox_dv").SelectedIndex = 0
                       Dim factors = Control(Of ListBox)(form, "ListBox_IV3")
                       ' Entries 1 and 4 of this list correspond to GradeCenter columns 2 and 5
                       ' (Quiz 2 and Quiz 5) in the expected fit.
                       factors.SetSelected(1, True)
                       factors.SetSelected(4, True)
                       Control(Of Button)(form, "btn_add_iv3").PerformClick()
                       Dim shown = Answering(Sub() Control(Of Button)(form, "btn_runprediction").PerformClick())
                       Assert.Empty(shown)
                       ' The array is 1-based, so column(c) reads rows 1 to 4, the four students,
                       ' in column c.
                       Dim grades As Object(,) = Excel.Worksheets("GradeCenter").Range("C4:G7").Value
                       Dim column = Function(c As Integer) Enumerable.Range(1, 4).Select(Function(s) CDbl(grades(s, c))).ToArray()
                       Dim expected = Fit(column(1), {column(2), column(5)})
                       Dim predict = Excel.Worksheets("Predict (1)")
                       Assert.Equal("Predict (1)", Excel.ActiveSheet.Name)
                       ' R-square sits in C4 and the two factor betas in C8 and C9; the intercept,
                       ' Item1(0), is not checked. Each is compared to 9 decimal places.
                       Assert.Equal(expected.Item2, CDbl(predict.Range("C4").Value), 9)
                       Assert.Equal(expected.Item1(1), CDbl(predict.Range("C8").Value), 9)
                       Assert.Equal(expected.Item1(2), CDbl(predict.Range("C9").Value), 9)
                       ' C5 holds 4, equal to the four student rows that were fitted.
                       Assert.Equal(4.0, CDbl(predict.Range("C5").Value))
                   End Sub)
    End Sub

    <Fact>
    Public Sub PredictionOnAFactorThatIsAllZeroNamesItAndLeavesNoSheets()
        OnUiThread(Sub()
                       Dim form = OpenForm()
                       Control(Of ListBox)(form, "ListBox_dv").SelectedIndex = 0
                       ' Entry 9 is the factor named in the reminder, and by this test's premise
                       ' it is all zero.
                       Control(Of ListBox)(form, "ListBox_IV1").SetSelected(9, True)
                       Control(Of Button)(form, "btn_add_iv1").PerformClick()
                       Dim shown = Answering(Sub() Control(Of Button)(form, "btn_runprediction").PerformClick())
                       Assert.StartsWith("Reminder: The following selected factor(s) may need to be removed:" & vbCrLf & "- 1_10: Journals", Assert.Single(shown))
                       ' Neither the result sheet nor its data sheet is left behind, and screen
                       ' updating is restored.
                       Assert.DoesNotContain("Predict (1)", ImportTests.SheetNames())
                       Assert.DoesNotContain("Data_Pred_1", ImportTests.SheetNames())
                       Assert.True(Excel.ScreenUpdating)
                   End Sub)
    End Sub

    <Fact>
    Public Sub PredictionWithoutADependentVariableRemindsToChooseOne()
        OnUiThread(Sub()
                       Dim form = OpenForm()
                       ' No dependent variable has been chosen, so the run stops at the reminder
                       ' before making any sheet.
                       Dim shown = Answering(Sub() Control(Of Button)(form, "btn_runprediction").PerformClick())
                       Assert.Equal({"Reminder: Please choose a item as the dependent variable."}, shown)
                       Assert.DoesNotContain("Predict (1)", ImportTests.SheetNames())
                   End Sub)
    End Sub
End Class
