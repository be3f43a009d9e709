' Stand-in for Microsoft Excel: Application.WorksheetFunction, the worksheet functions called from
' code. Arguments are Ranges or arrays of any lower bounds; array results are 1-based, and a
' one-row result comes back as a 1-D array, as Excel hands arrays to code. Errors raise Excel's
' "Unable to get the … property of the WorksheetFunction class". Matrices and the t distribution
' come from MathNet.Numerics.
Imports System.Globalization
Imports MathNet.Numerics.Distributions
Imports MathNet.Numerics.LinearAlgebra

Namespace Microsoft.Office.Interop.Excel

    Public Class WorksheetFunction
        Friend Sub New()
        End Sub

        Private Shared Function Fail(name As String) As Exception
            Return Application.Failure("Unable to get the " & name & " property of the WorksheetFunction class")
        End Function

        ''' <summary>The number of non-empty cells or values (a formula giving "" counts).</summary>
        Public Function CountA(ParamArray args As Object()) As Double
            Dim n As Integer = 0
            For Each arg In args
                Dim rng As Range = TryCast(arg, Range)
                If rng IsNot Nothing Then
                    For Each rc In rng.UsedCells()
                        Dim cell As Cell = rng.Sheet.CellAt(rc.Item1, rc.Item2, False)
                        If cell IsNot Nothing AndAlso Not cell.IsEmpty Then n += 1
                    Next
                ElseIf TypeOf arg Is Array Then
                    For Each v In DirectCast(arg, Array)
                        If v IsNot Nothing Then n += 1
                    Next
                ElseIf arg IsNot Nothing Then
                    n += 1
                End If
            Next
            Return n
        End Function

        Public Function Sum(ParamArray args As Object()) As Double
            Return Numbers(args, "Sum").Sum()
        End Function

        ''' <summary>The sample standard deviation.</summary>
        Public Function StDev(ParamArray args As Object()) As Double
            Dim values As List(Of Double) = Numbers(args, "StDev")
            If values.Count < 2 Then Throw Fail("StDev")
            Return MathNet.Numerics.Statistics.Statistics.StandardDeviation(values)
        End Function

        ''' <summary>The two-tailed inverse of Student's t distribution.</summary>
        Public Function TInv(Arg1 As Object, Arg2 As Object) As Double
            Dim p As Double, df As Double
            Try
                p = CDbl(Arg1)
                df = Math.Truncate(CDbl(Arg2))
            Catch ex As InvalidCastException
                Throw Fail("TInv")
            End Try
            If p <= 0 OrElse p > 1 OrElse df < 1 OrElse df > 10000000000.0 Then Throw Fail("TInv")
            Return StudentT.InvCDF(0, 1, df, 1 - p / 2)
        End Function

        ''' <summary>The array turned over: n×1 gives a 1-D array of n, 1-D n gives n×1, r×c gives c×r.</summary>
        Public Function Transpose(Arg1 As Object) As Object
            Dim grid As Object(,) = ToGrid(Arg1, "Transpose")
            Dim rows As Integer = grid.GetLength(0), cols As Integer = grid.GetLength(1)
            Dim result(cols - 1, rows - 1) As Object
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    result(j, i) = grid(i, j)
                Next
            Next
            Return Result1(result)
        End Function

        Public Function MMult(Arg1 As Object, Arg2 As Object) As Object
            Dim a As Matrix(Of Double) = ToMatrix(Arg1, "MMult"), b As Matrix(Of Double) = ToMatrix(Arg2, "MMult")
            If a.ColumnCount <> b.RowCount Then Throw Fail("MMult")
            Return Result1(a * b)
        End Function

        Public Function MInverse(Arg1 As Object) As Object
            Dim a As Matrix(Of Double) = ToMatrix(Arg1, "MInverse")
            If a.RowCount <> a.ColumnCount OrElse a.Determinant() = 0 Then Throw Fail("MInverse")
            Dim inv As Matrix(Of Double) = a.Inverse()
            If inv.Enumerate().Any(Function(x) Double.IsNaN(x) OrElse Double.IsInfinity(x)) Then Throw Fail("MInverse")
            Return Result1(inv)
        End Function

        Public Function MDeterm(Arg1 As Object) As Double
            Dim a As Matrix(Of Double) = ToMatrix(Arg1, "MDeterm")
            If a.RowCount <> a.ColumnCount Then Throw Fail("MDeterm")
            Return a.Determinant()
        End Function

        ''' <summary>
        ''' The value at (row, column) of the array, counted from 1 whatever its lower bounds; row 0
        ''' gives the whole column (n×1), column 0 the whole row.
        ''' </summary>
        Public Function Index(Arg1 As Object, Arg2 As Object, Optional Arg3 As Object = Nothing) As Object
            ' Unlike Excel, where Index given a Range returns a Range reference to the chosen
            ' cell, row or column, this stub turns the Range into its values first, so only the
            ' value or an array of values comes back.
            Dim grid As Object(,) = ToGrid(Arg1, "Index")
            Dim rows As Integer = grid.GetLength(0), cols As Integer = grid.GetLength(1)
            Dim r As Integer = CInt(Arg2), c As Integer = If(Arg3 Is Nothing, 0, CInt(Arg3))
            If Arg3 Is Nothing AndAlso rows = 1 Then
                c = r : r = 1
            ElseIf Arg3 Is Nothing AndAlso cols = 1 Then
                c = 1
            End If
            If r < 0 OrElse r > rows OrElse c < 0 OrElse c > cols Then Throw Fail("Index")
            If r > 0 AndAlso c > 0 Then Return grid(r - 1, c - 1)
            Dim outRows As Integer = If(r = 0, rows, 1), outCols As Integer = If(c = 0, cols, 1)
            Dim result(outRows - 1, outCols - 1) As Object
            For i As Integer = 0 To outRows - 1
                For j As Integer = 0 To outCols - 1
                    result(i, j) = grid(If(r = 0, i, r - 1), If(c = 0, j, c - 1))
                Next
            Next
            Return Result1(result)
        End Function

        ' ---- argument and result shapes ----

        ''' <summary>A Range's values, an array (1-D as one row, any lower bounds) or a scalar as a 0-based grid.</summary>
        Private Shared Function ToGrid(arg As Object, name As String) As Object(,)
            Dim rng As Range = TryCast(arg, Range)
            If rng IsNot Nothing Then arg = rng.Value
            Dim arr As Array = TryCast(arg, Array)
            If arr Is Nothing Then Return New Object(0, 0) {{arg}}
            If arr.Rank = 1 Then
                Dim result(0, arr.GetLength(0) - 1) As Object
                For j As Integer = 0 To arr.GetLength(0) - 1
                    result(0, j) = arr.GetValue(arr.GetLowerBound(0) + j)
                Next
                Return result
            End If
            If arr.Rank <> 2 Then Throw Fail(name)
            Dim g(arr.GetLength(0) - 1, arr.GetLength(1) - 1) As Object
            For i As Integer = 0 To arr.GetLength(0) - 1
                For j As Integer = 0 To arr.GetLength(1) - 1
                    g(i, j) = arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j)
                Next
            Next
            Return g
        End Function

        Private Shared Function ToMatrix(arg As Object, name As String) As Matrix(Of Double)
            Dim g As Object(,) = ToGrid(arg, name)
            If g.Length = 0 Then Throw Fail(name)
            Dim m(g.GetLength(0) - 1, g.GetLength(1) - 1) As Double
            For i As Integer = 0 To g.GetLength(0) - 1
                For j As Integer = 0 To g.GetLength(1) - 1
                    Dim d As Double
                    If Not ToNumber(g(i, j), d) Then Throw Fail(name)
                    m(i, j) = d
                Next
            Next
            Return Matrix(Of Double).Build.DenseOfArray(m)
        End Function

        Private Shared Function ToNumber(v As Object, ByRef d As Double) As Boolean
            If v Is Nothing OrElse TypeOf v Is Boolean Then Return False
            If TypeOf v Is Date Then
                d = CDate(v).ToOADate()
                Return True
            End If
            If TypeOf v Is String Then
                Return Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d)
            End If
            If TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single OrElse TypeOf v Is Short OrElse
               TypeOf v Is Decimal OrElse TypeOf v Is Byte OrElse TypeOf v Is [Enum] Then
                d = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Return True
            End If
            Return False
        End Function

        ''' <summary>The numbers among the arguments: numeric cells of Ranges, numeric elements of arrays, numeric scalars.</summary>
        Private Shared Function Numbers(args As Object(), name As String) As List(Of Double)
            Dim values As New List(Of Double)
            For Each arg In args
                Dim rng As Range = TryCast(arg, Range)
                If rng IsNot Nothing Then
                    For Each rc In rng.UsedCells()
                        Dim v As Object = rng.Sheet.CellValue(rc.Item1, rc.Item2)
                        If TypeOf v Is ExcelError Then Throw Fail(name)
                        If TypeOf v Is Double Then values.Add(CDbl(v))
                        If TypeOf v Is Date Then values.Add(CDate(v).ToOADate())
                    Next
                ElseIf TypeOf arg Is Array Then
                    For Each v In DirectCast(arg, Array)
                        Dim d As Double
                        If Not (TypeOf v Is String) AndAlso ToNumber(v, d) Then values.Add(d)
                    Next
                ElseIf arg IsNot Nothing Then
                    Dim d As Double
                    If Not ToNumber(arg, d) Then
                        If Not (TypeOf arg Is Boolean) Then Throw Fail(name)
                        d = If(CBool(arg), 1, 0)
                    End If
                    values.Add(d)
                End If
            Next
            Return values
        End Function

        Private Shared Function Result1(m As Matrix(Of Double)) As Object
            Dim g(m.RowCount - 1, m.ColumnCount - 1) As Object
            For i As Integer = 0 To m.RowCount - 1
                For j As Integer = 0 To m.ColumnCount - 1
                    g(i, j) = m(i, j)
                Next
            Next
            Return Result1(g)
        End Function

        ''' <summary>A 0-based grid as Excel hands it to code: 1-based 2-D, or 1-based 1-D when it is one row.</summary>
        Private Shared Function Result1(g As Object(,)) As Object
            Dim rows As Integer = g.GetLength(0), cols As Integer = g.GetLength(1)
            ' Numbers come back as Double, as Excel holds them.
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    Dim v As Object = g(i, j)
                    If v IsNot Nothing AndAlso Not TypeOf v Is Double AndAlso Not TypeOf v Is Boolean AndAlso Not TypeOf v Is String AndAlso
                       Not TypeOf v Is Date AndAlso (TypeOf v Is [Enum] OrElse TypeOf v Is IConvertible AndAlso IsNumeric(v)) Then
                        g(i, j) = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    End If
                Next
            Next
            If rows = 1 Then
                ' A 1-based 1-D array is an Object[*], as the interop hands it too.
                Dim row As Array = Array.CreateInstance(GetType(Object), {cols}, {1})
                For j As Integer = 0 To cols - 1
                    row.SetValue(g(0, j), j + 1)
                Next
                Return row
            End If
            Dim result As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1}), Object(,))
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    result(i + 1, j + 1) = g(i, j)
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
