' Stand-in for Microsoft Excel's calculation: it evaluates the formulas the add-in writes into cells,
' with Excel's operators, precedence, error values and array semantics (what FormulaArray and
' Excel's array-aware functions give), reading other cells through the cell model (Model.vb).
' Inside a formula a Date is its serial number; whole columns (C:C) end at the sheet's last used row.
Imports System.Globalization

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>An array of values met inside a formula (0-based; Nothing for an empty cell).</summary>
    Friend NotInheritable Class FArray
        Public ReadOnly Rows As Integer, Cols As Integer
        Public ReadOnly Items As Object(,)
        ''' <summary>The numbers of the array sorted descending, kept for LARGE once asked for.</summary>
        Public SortedNumbers As List(Of Double)

        Public Sub New(rows As Integer, cols As Integer)
            Me.Rows = rows : Me.Cols = cols
            ReDim Items(rows - 1, cols - 1)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Rows * Cols
            End Get
        End Property

        ''' <summary>The k-th value, row by row.</summary>
        Public Function At(k As Integer) As Object
            Return Items(k \ Cols, k Mod Cols)
        End Function
    End Class

    ''' <summary>A reference to a rectangle of cells on one sheet, as an operand inside a formula.</summary>
    Friend NotInheritable Class FRef
        Public ReadOnly Sheet As Worksheet
        Public ReadOnly Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer
        Public ReadOnly WholeColumns As Boolean, Cacheable As Boolean

        Public Sub New(sheet As Worksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, wholeColumns As Boolean, cacheable As Boolean)
            Me.Sheet = sheet
            Me.Row1 = row1 : Me.Col1 = col1 : Me.Row2 = row2 : Me.Col2 = col2
            Me.WholeColumns = wholeColumns : Me.Cacheable = cacheable
        End Sub

        Public ReadOnly Property Rows As Integer
            Get
                Return Row2 - Row1 + 1
            End Get
        End Property

        Public ReadOnly Property Cols As Integer
            Get
                Return Col2 - Col1 + 1
            End Get
        End Property

        ''' <summary>The value at offset (i, j) from the top-left cell.</summary>
        Public Function Cell(i As Integer, j As Integer) As Object
            Return Formulas.Normalize(Sheet.CellValue(Row1 + i, Col1 + j))
        End Function

        ''' <summary>The k-th value, row by row.</summary>
        Public Function At(k As Integer) As Object
            Return Cell(k \ Cols, k Mod Cols)
        End Function

        Public Function ToArray() As FArray
            Return Formulas.RangeArray(Me)
        End Function
    End Class

    Friend Module Formulas
        Private ReadOnly parsed As New Dictionary(Of String, FNode)
        Private ReadOnly rangeCache As New Dictionary(Of Worksheet, Dictionary(Of String, FArray))(New SameSheet())
        Private rangeCacheGeneration As Long = -1

        Private NotInheritable Class SameSheet
            Implements IEqualityComparer(Of Worksheet)

            Public Overloads Function Equals(x As Worksheet, y As Worksheet) As Boolean Implements IEqualityComparer(Of Worksheet).Equals
                Return x Is y
            End Function

            Public Overloads Function GetHashCode(obj As Worksheet) As Integer Implements IEqualityComparer(Of Worksheet).GetHashCode
                Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class

        ''' <summary>
        ''' The value of the formula text entered in ws at (row, col): Double, String, Boolean or
        ''' ExcelError; the top-left value when the result is an array.
        ''' </summary>
        Function EvaluateCell(ws As Worksheet, row As Integer, col As Integer, formula As String) As Object
            Dim node As FNode = Nothing
            If Not parsed.TryGetValue(formula, node) Then
                node = FormulaParser.Parse(formula)
                parsed(formula) = node
            End If
            If node Is Nothing Then Return ExcelError.Name
            Dim v As Object = node.Eval(New FContext(ws, row, col))
            Dim r As FRef = TryCast(v, FRef)
            If r IsNot Nothing Then
                v = r.Cell(0, 0)
            Else
                v = TopLeft(v)
            End If
            If v Is Nothing Then Return 0.0 ' a reference to an empty cell shows 0
            If TypeOf v Is Double AndAlso (Double.IsNaN(CDbl(v)) OrElse Double.IsInfinity(CDbl(v))) Then Return ExcelError.Num
            Return v
        End Function

        ''' <summary>The values of a reference, read once per generation of writes when the reference is cacheable.</summary>
        Friend Function RangeArray(r As FRef) As FArray
            Dim key As String = Nothing
            Dim bySheet As Dictionary(Of String, FArray) = Nothing
            If r.Cacheable Then
                If rangeCacheGeneration <> Generation Then
                    rangeCache.Clear()
                    rangeCacheGeneration = Generation
                End If
                If Not rangeCache.TryGetValue(r.Sheet, bySheet) Then
                    bySheet = New Dictionary(Of String, FArray)
                    rangeCache(r.Sheet) = bySheet
                End If
                key = r.Row1 & "," & r.Col1 & "," & r.Row2 & "," & r.Col2
                Dim hit As FArray = Nothing
                If bySheet.TryGetValue(key, hit) Then Return hit
            End If
            Dim a As New FArray(r.Rows, r.Cols)
            Dim keep As Boolean = r.Cacheable
            For i As Integer = 0 To r.Rows - 1
                For j As Integer = 0 To r.Cols - 1
                    Dim c As Cell = r.Sheet.CellAt(r.Row1 + i, r.Col1 + j, False)
                    If c Is Nothing Then Continue For
                    ' A cell still being evaluated reads as 0 (a circular reference); such a read is not kept.
                    If c.Formula IsNot Nothing AndAlso c.Evaluating Then keep = False
                    a.Items(i, j) = Normalize(r.Sheet.CellValue(r.Row1 + i, r.Col1 + j))
                Next
            Next
            ' Reading formula cells may have started a new generation only if something wrote; then don't keep.
            If keep AndAlso rangeCacheGeneration = Generation Then bySheet(key) = a
            Return a
        End Function

        ''' <summary>A cell value as formulas see it: Date as its serial number, any number as Double.</summary>
        Friend Function Normalize(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is Double OrElse TypeOf v Is String OrElse TypeOf v Is Boolean OrElse TypeOf v Is ExcelError Then Return v
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            If TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Single OrElse
               TypeOf v Is Decimal OrElse TypeOf v Is Byte Then Return CDbl(v)
            Return v.ToString()
        End Function

        ''' <summary>A reference read as a value: one cell gives a scalar, more give an FArray.</summary>
        Friend Function Deref(v As Object) As Object
            Dim r As FRef = TryCast(v, FRef)
            If r Is Nothing Then Return v
            If r.Rows = 1 AndAlso r.Cols = 1 Then Return r.Cell(0, 0)
            Return r.ToArray()
        End Function

        Friend Function TopLeft(v As Object) As Object
            Dim a As FArray = TryCast(v, FArray)
            Return If(a Is Nothing, v, a.Items(0, 0))
        End Function

        ''' <summary>The value as one scalar: a reference's or array's top-left value.</summary>
        Friend Function Scalar(v As Object) As Object
            Dim r As FRef = TryCast(v, FRef)
            If r IsNot Nothing Then Return r.Cell(0, 0)
            Return TopLeft(v)
        End Function

        ' ---- Broadcasting: a scalar, a single row or a single column stretches over the other operand. ----

        Friend Function Elem(v As Object, i As Integer, j As Integer) As Object
            Dim a As FArray = TryCast(v, FArray)
            If a Is Nothing Then Return v
            Dim ri As Integer = If(a.Rows = 1, 0, i), cj As Integer = If(a.Cols = 1, 0, j)
            If ri >= a.Rows OrElse cj >= a.Cols Then Return ExcelError.NA
            Return a.Items(ri, cj)
        End Function

        Friend Function Map1(v As Object, f As Func(Of Object, Object)) As Object
            Dim a As FArray = TryCast(v, FArray)
            If a Is Nothing Then Return f(v)
            Dim r As New FArray(a.Rows, a.Cols)
            For i As Integer = 0 To a.Rows - 1
                For j As Integer = 0 To a.Cols - 1
                    r.Items(i, j) = f(a.Items(i, j))
                Next
            Next
            Return r
        End Function

        Friend Function Map2(x As Object, y As Object, f As Func(Of Object, Object, Object)) As Object
            Dim a As FArray = TryCast(x, FArray), b As FArray = TryCast(y, FArray)
            If a Is Nothing AndAlso b Is Nothing Then Return f(x, y)
            Dim rows As Integer = Math.Max(If(a Is Nothing, 1, a.Rows), If(b Is Nothing, 1, b.Rows))
            Dim cols As Integer = Math.Max(If(a Is Nothing, 1, a.Cols), If(b Is Nothing, 1, b.Cols))
            Dim r As New FArray(rows, cols)
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    r.Items(i, j) = f(Elem(x, i, j), Elem(y, i, j))
                Next
            Next
            Return r
        End Function

        ' ---- Conversions ----

        ''' <summary>Text read as a number the way Excel coerces it: numbers, percentages, dates.</summary>
        Friend Function TryParseNumber(text As String, ByRef d As Double) As Boolean
            Dim t As String = text.Trim()
            If t.Length = 0 Then Return False
            Dim c0 As Char = t(0)
            If Not (Char.IsDigit(c0) OrElse c0 = "."c OrElse c0 = "-"c OrElse c0 = "+"c) Then Return False
            Dim percent As Boolean = t.EndsWith("%")
            If percent Then t = t.Substring(0, t.Length - 1).TrimEnd()
            ' Thousands separators only in their places ("1,234.5"), as Excel reads typed numbers.
            If t.IndexOf(","c) >= 0 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(t, "^[+-]?\d{1,3}(,\d{3})+(\.\d*)?$") Then Return False
            If Double.TryParse(t, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then
                If percent Then d /= 100
                Return True
            End If
            If percent OrElse t.IndexOfAny({"-"c, "/"c}, 1) < 0 Then Return False
            Dim dt As Date
            If Date.TryParseExact(t, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd H:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd H:mm",
                                      "yyyy/M/d", "yyyy/M/d H:mm:ss", "yyyy/M/d H:mm", "M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm"},
                                  CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                d = dt.ToOADate()
                Return True
            End If
            Return False
        End Function

        ''' <summary>A Double, or the ExcelError that stands instead.</summary>
        Friend Function ToNumber(v As Object) As Object
            If v Is Nothing Then Return 0.0
            If TypeOf v Is Double OrElse TypeOf v Is ExcelError Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            If TypeOf v Is String Then
                Dim d As Double
                If TryParseNumber(CStr(v), d) Then Return d
            End If
            Return ExcelError.Value
        End Function

        ''' <summary>A Boolean, or the ExcelError that stands instead.</summary>
        Friend Function ToBool(v As Object) As Object
            If v Is Nothing Then Return False
            If TypeOf v Is Boolean OrElse TypeOf v Is ExcelError Then Return v
            If TypeOf v Is Double Then Return CDbl(v) <> 0
            Dim t As String = CStr(v).Trim()
            If String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
            Return ExcelError.Value
        End Function

        ''' <summary>A String, or the ExcelError that stands instead.</summary>
        Friend Function ToText(v As Object) As Object
            If v Is Nothing Then Return ""
            If TypeOf v Is String OrElse TypeOf v Is ExcelError Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            Return NumberToText(CDbl(v))
        End Function

        ''' <summary>A number as text, as Excel's General format gives it (up to 15 significant digits).</summary>
        Friend Function NumberToText(d As Double) As String
            If d = Math.Floor(d) AndAlso Math.Abs(d) < 1.0E+15 Then Return d.ToString("0", CultureInfo.InvariantCulture)
            Dim t As String = d.ToString("G15", CultureInfo.InvariantCulture)
            If t.Contains("E") AndAlso Math.Abs(d) >= 0.000000001 AndAlso Math.Abs(d) < 1.0E+15 Then
                t = CDec(d).ToString(CultureInfo.InvariantCulture)
            End If
            Return t
        End Function

        ' ---- Operators on scalars ----

        Friend Function Arith(op As Char, a As Object, b As Object) As Object
            Dim x As Object = ToNumber(a)
            If TypeOf x Is ExcelError Then Return x
            Dim y As Object = ToNumber(b)
            If TypeOf y Is ExcelError Then Return y
            Dim p As Double = CDbl(x), q As Double = CDbl(y), r As Double
            Select Case op
                Case "+"c : r = p + q
                Case "-"c : r = p - q
                Case "*"c : r = p * q
                Case "/"c
                    If q = 0 Then Return ExcelError.Div0
                    r = p / q
                Case "^"c
                    If p = 0 AndAlso q = 0 Then Return ExcelError.Num
                    If p = 0 AndAlso q < 0 Then Return ExcelError.Div0
                    r = Math.Pow(p, q)
                Case Else : Return ExcelError.Value
            End Select
            If Double.IsNaN(r) OrElse Double.IsInfinity(r) Then Return ExcelError.Num
            Return r
        End Function

        Friend Function Concat(a As Object, b As Object) As Object
            Dim x As Object = ToText(a)
            If TypeOf x Is ExcelError Then Return x
            Dim y As Object = ToText(b)
            If TypeOf y Is ExcelError Then Return y
            Return CStr(x) & CStr(y)
        End Function

        ''' <summary>The comparison operators, in the order of their codes.</summary>
        Friend ReadOnly ComparisonOperators As String() = {"=", "<>", "<", "<=", ">", ">="}

        ''' <summary>Whether a comparison result c (-1, 0, 1) satisfies the operator with that code.</summary>
        Friend Function Satisfies(op As Integer, c As Integer) As Boolean
            Select Case op
                Case 0 : Return c = 0
                Case 1 : Return c <> 0
                Case 2 : Return c < 0
                Case 3 : Return c <= 0
                Case 4 : Return c > 0
                Case Else : Return c >= 0
            End Select
        End Function

        Friend Function CompareOp(op As Integer, a As Object, b As Object) As Object
            If TypeOf a Is ExcelError Then Return a
            If TypeOf b Is ExcelError Then Return b
            Return Satisfies(op, CompareValues(a, b))
        End Function

        ''' <summary>Excel's order: numbers, then text (case-insensitive), then FALSE, TRUE; an empty cell takes the other side's kind.</summary>
        Friend Function CompareValues(a As Object, b As Object) As Integer
            If a Is Nothing AndAlso b Is Nothing Then Return 0
            If a Is Nothing Then a = EmptyLike(b)
            If b Is Nothing Then b = EmptyLike(a)
            Dim ka As Integer = Kind(a), kb As Integer = Kind(b)
            If ka <> kb Then Return ka.CompareTo(kb)
            Select Case ka
                Case 0 : Return CompareNumbers(CDbl(a), CDbl(b))
                Case 1 : Return CompareText(CStr(a), CStr(b))
                Case Else : Return CBool(a).CompareTo(CBool(b))
            End Select
        End Function

        Private Function EmptyLike(v As Object) As Object
            If TypeOf v Is String Then Return ""
            If TypeOf v Is Boolean Then Return False
            Return 0.0
        End Function

        Private Function Kind(v As Object) As Integer
            If TypeOf v Is String Then Return 1
            If TypeOf v Is Boolean Then Return 2
            Return 0
        End Function

        Friend Function CompareText(a As String, b As String) As Integer
            If String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then Return 0
            Dim c As Integer = String.Compare(a, b, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
            If c = 0 Then c = String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
            Return Math.Sign(c)
        End Function

        ''' <summary>Numbers compared as Excel does, to 15 significant digits.</summary>
        Friend Function CompareNumbers(x As Double, y As Double) As Integer
            If x = y Then Return 0
            If Math.Abs(x - y) <= Math.Max(Math.Abs(x), Math.Abs(y)) * 0.00000000000001 Then
                Dim rx As Double = Double.Parse(x.ToString("G15", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Dim ry As Double = Double.Parse(y.ToString("G15", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                If rx = ry Then Return 0
            End If
            Return If(x < y, -1, 1)
        End Function

    End Module

End Namespace
