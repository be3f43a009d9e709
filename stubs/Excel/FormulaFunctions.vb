' Stand-in for Microsoft Excel's calculation: the worksheet functions the add-in's formulas use,
' with Excel's rules on what each reads from ranges, its criteria syntax and its error values.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Text compared as Excel compares it in MATCH, VLOOKUP and criteria: case-insensitive, with * ? ~ wildcards.</summary>
    Friend NotInheritable Class FTextMatcher
        Private ReadOnly plain As String
        Private ReadOnly pattern As Regex

        Public Sub New(text As String)
            If text.IndexOfAny({"*"c, "?"c, "~"c}) < 0 Then
                plain = text
                Return
            End If
            Dim sb As New System.Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                If c = "~"c AndAlso i + 1 < text.Length AndAlso (text(i + 1) = "*"c OrElse text(i + 1) = "?"c OrElse text(i + 1) = "~"c) Then
                    sb.Append(Regex.Escape(text(i + 1).ToString())) : i += 2 : Continue While
                End If
                If c = "*"c Then
                    sb.Append(".*")
                ElseIf c = "?"c Then
                    sb.Append(".")
                Else
                    sb.Append(Regex.Escape(c.ToString()))
                End If
                i += 1
            End While
            sb.Append("$")
            pattern = New Regex(sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        End Sub

        Public Function Matches(s As String) As Boolean
            If plain IsNot Nothing Then Return String.Equals(s, plain, StringComparison.OrdinalIgnoreCase)
            Return pattern.IsMatch(s)
        End Function
    End Class

    ''' <summary>
    ''' One criterion of COUNTIF, COUNTIFS, SUMIFS and AVERAGEIFS, as Excel reads it: a value, or text
    ''' with an optional leading operator (= &lt;&gt; &lt; &lt;= &gt; &gt;=) whose rest is read as a
    ''' number, a date, TRUE/FALSE, an error value or else text (wildcards with = and &lt;&gt;).
    ''' </summary>
    Friend NotInheritable Class FCriterion
        Private Const KNumber As Integer = 0, KText As Integer = 1, KBool As Integer = 2, KError As Integer = 3
        Private Const KBlank As Integer = 4, KBlankOrEmpty As Integer = 5, KNonBlank As Integer = 6
        Private Const OpEq As Integer = 0, OpNe As Integer = 1
        Private op As Integer ' a code of Formulas.ComparisonOperators; 0 is "="
        Private kind As Integer
        Private num As Double, bool As Boolean, err As ExcelError
        Private text As String, matcher As FTextMatcher

        Public Shared Function Make(v As Object) As FCriterion
            Dim c As New FCriterion()
            If v Is Nothing Then
                c.kind = KNumber ' an empty cell as criterion counts as 0
            ElseIf TypeOf v Is Double Then
                c.kind = KNumber : c.num = CDbl(v)
            ElseIf TypeOf v Is Boolean Then
                c.kind = KBool : c.bool = CBool(v)
            ElseIf TypeOf v Is ExcelError Then
                c.kind = KError : c.err = DirectCast(v, ExcelError)
            Else
                Dim s As String = CStr(v)
                Dim explicitOp As Boolean = False
                If s.Length > 0 AndAlso (s(0) = "<"c OrElse s(0) = ">"c OrElse s(0) = "="c) Then
                    Dim o As String = If(s.Length > 1 AndAlso (s(1) = "="c OrElse (s(0) = "<"c AndAlso s(1) = ">"c)), s.Substring(0, 2), s.Substring(0, 1))
                    If Array.IndexOf(Formulas.ComparisonOperators, o) < 0 Then o = s.Substring(0, 1)
                    c.op = Array.IndexOf(Formulas.ComparisonOperators, o) : explicitOp = True
                    s = s.Substring(o.Length)
                End If
                Dim d As Double, t As String = s.Trim()
                If s.Length = 0 AndAlso (Not explicitOp OrElse c.op = OpEq OrElse c.op = OpNe) Then
                    c.kind = If(Not explicitOp, KBlankOrEmpty, If(c.op = OpEq, KBlank, KNonBlank))
                ElseIf Formulas.TryParseNumber(s, d) Then
                    c.kind = KNumber : c.num = d
                ElseIf String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                    c.kind = KBool : c.bool = String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase)
                Else
                    c.kind = KText : c.text = s
                    For Each e In {ExcelError.NA, ExcelError.Div0, ExcelError.Value, ExcelError.Num, ExcelError.Ref, ExcelError.Name}
                        If String.Equals(t, e.Text, StringComparison.OrdinalIgnoreCase) Then c.kind = KError : c.err = e
                    Next
                    If c.kind = KText Then c.matcher = New FTextMatcher(s)
                End If
            End If
            Return c
        End Function

        ''' <summary>The text when the value, as a criterion, is plain equality with text (no wildcard), else Nothing.</summary>
        Public Shared Function PlainTextOf(v As Object) As String
            Dim s As String = TryCast(v, String)
            If s Is Nothing OrElse s.Length = 0 Then Return Nothing
            Dim c0 As Char = s(0)
            If c0 = "<"c OrElse c0 = ">"c OrElse c0 = "="c OrElse c0 = "#"c OrElse s.IndexOfAny(Wildcards) >= 0 Then Return Nothing
            Dim d As Double
            If Formulas.TryParseNumber(s, d) Then Return Nothing
            Dim t As String = s.Trim()
            If String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return s
        End Function

        Private Shared ReadOnly Wildcards As Char() = {"*"c, "?"c, "~"c}

        Private Function ByOp(c As Integer) As Boolean
            Return Formulas.Satisfies(op, c)
        End Function

        Public Function Matches(v As Object) As Boolean
            Select Case kind
                Case KNumber
                    If TypeOf v Is Double Then Return ByOp(Formulas.CompareNumbers(CDbl(v), num))
                    If op <> OpEq AndAlso op <> OpNe Then Return False
                    ' Equality also takes text that reads as the same number, as Excel's criteria do.
                    Dim d As Double
                    Dim eq As Boolean = TypeOf v Is String AndAlso Formulas.TryParseNumber(CStr(v), d) AndAlso Formulas.CompareNumbers(d, num) = 0
                    Return If(op = OpEq, eq, Not eq)
                Case KText
                    If op = OpEq OrElse op = OpNe Then
                        Dim eq As Boolean = TypeOf v Is String AndAlso matcher.Matches(CStr(v))
                        Return If(op = OpEq, eq, Not eq)
                    End If
                    Return TypeOf v Is String AndAlso ByOp(Formulas.CompareText(CStr(v), text))
                Case KBool
                    If TypeOf v Is Boolean Then Return ByOp(CBool(v).CompareTo(bool))
                    Return op = OpNe
                Case KError
                    If op = OpEq Then Return v Is err
                    If op = OpNe Then Return v IsNot err
                    Return False
                Case KBlank
                    Return v Is Nothing
                Case KBlankOrEmpty
                    Return v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v).Length = 0)
                Case Else
                    Return v IsNot Nothing
            End Select
        End Function
    End Class

    Friend Module FormulaFunctions

        ''' <summary>Calls the worksheet function of that name (upper case); an unknown name gives #NAME?.</summary>
        Function CallFunction(name As String, args As FNode(), ctx As FContext) As Object
            If name.StartsWith("_XLFN.") Then name = name.Substring(6)
            Dim n As Integer = args.Length
            ' Each case checks its argument count and gives #VALUE! when the count is out of
            ' range. Excel, by contrast, does not accept a formula that has too few or too many
            ' arguments for a function.
            Select Case name
                Case "IF" : If n < 1 OrElse n > 3 Then Return ExcelError.Value
                    Return FnIf(args, ctx)
                Case "AND" : If n < 1 Then Return ExcelError.Value
                    Return FnAnd(args, ctx)
                Case "ISNA" : If n <> 1 Then Return ExcelError.Value
                    Return Formulas.Map1(Value(args(0), ctx), Function(v) v Is ExcelError.NA)
                Case "NA" : Return ExcelError.NA
                Case "IFERROR" : If n <> 2 Then Return ExcelError.Value
                    Return FnIfError(args, ctx)
                Case "INDEX" : If n < 1 OrElse n > 3 Then Return ExcelError.Value
                    Return FnIndex(args, ctx)
                Case "MATCH" : If n < 2 OrElse n > 3 Then Return ExcelError.Value
                    Return FnMatch(args, ctx)
                Case "VLOOKUP" : If n < 3 OrElse n > 4 Then Return ExcelError.Value
                    Return FnVLookup(args, ctx)
                Case "LARGE" : If n <> 2 Then Return ExcelError.Value
                    Return FnLarge(args, ctx)
                Case "ROWS" : If n <> 1 Then Return ExcelError.Value
                    Dim raw As Object = args(0).Eval(ctx)
                    If TypeOf raw Is FRef Then Return CDbl(DirectCast(raw, FRef).Rows)
                    If TypeOf raw Is FArray Then Return CDbl(DirectCast(raw, FArray).Rows)
                    If TypeOf raw Is ExcelError Then Return raw
                    Return 1.0
                Case "RANK" : If n < 2 OrElse n > 3 Then Return ExcelError.Value
                    Return FnRank(args, ctx)
                Case "COUNT", "COUNTA" : If n < 1 Then Return ExcelError.Value
                    Return FnCount(name = "COUNTA", args, ctx)
                Case "COUNTIF" : If n <> 2 Then Return ExcelError.Value
                    Return FnCountIf(args, ctx)
                Case "COUNTIFS" : If n < 2 OrElse n Mod 2 <> 0 Then Return ExcelError.Value
                    Return FnIfs(name, args, ctx)
                Case "SUMIFS", "AVERAGEIFS" : If n < 3 OrElse n Mod 2 <> 1 Then Return ExcelError.Value
                    Return FnIfs(name, args, ctx)
                Case "SUM", "MIN", "MAX", "AVERAGE", "MEDIAN", "STDEV.S" : If n < 1 Then Return ExcelError.Value
                    Return FnAggregate(name, args, ctx)
                Case "SUMPRODUCT" : If n < 1 Then Return ExcelError.Value
                    Return FnSumProduct(args, ctx)
                Case "PERCENTILE.INC" : If n <> 2 Then Return ExcelError.Value
                    Return FnPercentile(args, ctx)
                Case "CORREL" : If n <> 2 Then Return ExcelError.Value
                    Return FnCorrel(args, ctx)
                Case "INT" : If n <> 1 Then Return ExcelError.Value
                    Return Formulas.Map1(Value(args(0), ctx), AddressOf IntOf)
                Case "ROUND" : If n <> 2 Then Return ExcelError.Value
                    Return Formulas.Map2(Value(args(0), ctx), Value(args(1), ctx), AddressOf RoundOf)
                Case Else
                    ' This stub knows only the function names in the cases above. Any other name
                    ' gives #NAME? here, including worksheet functions that Excel provides, such
                    ' as SMALL or COUNTBLANK, which Excel would evaluate.
                    Return ExcelError.Name
            End Select
        End Function

        ' ---- Argument helpers ----

        Private Function Given(args As FNode(), i As Integer) As Boolean
            Return i < args.Length AndAlso Not TypeOf args(i) Is FMissing
        End Function

        ''' <summary>The argument's value: a reference read into a scalar or an FArray.</summary>
        Private Function Value(node As FNode, ctx As FContext) As Object
            Return Formulas.Deref(node.Eval(ctx))
        End Function

        ''' <summary>Any operand as an FArray (a scalar as 1×1).</summary>
        Private Function AsArray(v As Object) As FArray
            If TypeOf v Is FRef Then Return DirectCast(v, FRef).ToArray()
            If TypeOf v Is FArray Then Return DirectCast(v, FArray)
            Dim a As New FArray(1, 1)
            a.Items(0, 0) = v
            Return a
        End Function

        Private Function IsRange(v As Object) As Boolean
            Return TypeOf v Is FRef OrElse TypeOf v Is FArray
        End Function

        ''' <summary>
        ''' Adds the numbers of one argument as SUM, MIN, MAX and the like take them: from a range or
        ''' array only numbers (text, logical values and empty cells ignored); a value typed as an
        ''' argument is converted (TRUE = 1, numeric text), else #VALUE!. Gives the first error met.
        ''' </summary>
        Private Function AddNumbers(raw As Object, list As List(Of Double)) As ExcelError
            If IsRange(raw) Then
                For Each v In AsArray(raw).Items
                    If TypeOf v Is Double Then
                        list.Add(CDbl(v))
                    ElseIf TypeOf v Is ExcelError Then
                        Return DirectCast(v, ExcelError)
                    End If
                Next
                Return Nothing
            End If
            If raw Is Nothing Then Return Nothing
            Dim x As Object = Formulas.ToNumber(raw)
            If TypeOf x Is ExcelError Then Return DirectCast(x, ExcelError)
            list.Add(CDbl(x))
            Return Nothing
        End Function

        Private Function CollectNumbers(args As FNode(), first As Integer, last As Integer, ctx As FContext, list As List(Of Double)) As ExcelError
            For k As Integer = first To last
                If TypeOf args(k) Is FMissing Then
                    list.Add(0.0)
                    Continue For
                End If
                Dim e As ExcelError = AddNumbers(args(k).Eval(ctx), list)
                If e IsNot Nothing Then Return e
            Next
            Return Nothing
        End Function

        ' ---- Logical and error functions ----

        Private Function FnIf(args As FNode(), ctx As FContext) As Object
            Dim cond As Object = Value(args(0), ctx)
            Dim branch = Function(i As Integer) As Object
                             If i >= args.Length Then Return If(i = 2, CObj(False), CObj(0.0))
                             If TypeOf args(i) Is FMissing Then Return 0.0
                             Return Value(args(i), ctx)
                         End Function
            Dim ca As FArray = TryCast(cond, FArray)
            If ca Is Nothing Then
                Dim b As Object = Formulas.ToBool(cond)
                If TypeOf b Is ExcelError Then Return b
                Return branch(If(CBool(b), 1, 2))
            End If
            ' An array condition picks element by element, both branches stretched to its shape.
            Dim t As Object = branch(1), f As Object = branch(2)
            Dim rows As Integer = ca.Rows, cols As Integer = ca.Cols
            For Each v In {t, f}
                Dim a As FArray = TryCast(v, FArray)
                If a IsNot Nothing Then rows = Math.Max(rows, a.Rows) : cols = Math.Max(cols, a.Cols)
            Next
            Dim r As New FArray(rows, cols)
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To cols - 1
                    Dim b As Object = Formulas.ToBool(Formulas.Elem(ca, i, j))
                    r.Items(i, j) = If(TypeOf b Is ExcelError, b, Formulas.Elem(If(CBool(b), t, f), i, j))
                Next
            Next
            Return r
        End Function

        Private Function FnAnd(args As FNode(), ctx As FContext) As Object
            Dim any As Boolean = False, result As Boolean = True
            For Each node In args
                If TypeOf node Is FMissing Then Continue For
                Dim raw As Object = node.Eval(ctx)
                If IsRange(raw) Then
                    ' From ranges and arrays only logical values and numbers count; text and empty cells are ignored.
                    For Each v In AsArray(raw).Items
                        If TypeOf v Is ExcelError Then Return v
                        If TypeOf v Is Boolean Then
                            any = True : result = result AndAlso CBool(v)
                        ElseIf TypeOf v Is Double Then
                            any = True : result = result AndAlso CDbl(v) <> 0
                        End If
                    Next
                ElseIf raw IsNot Nothing Then
                    Dim b As Object = Formulas.ToBool(raw)
                    If TypeOf b Is ExcelError Then Return b
                    any = True : result = result AndAlso CBool(b)
                End If
            Next
            If Not any Then Return ExcelError.Value
            Return result
        End Function

        Private Function FnIfError(args As FNode(), ctx As FContext) As Object
            Dim v As Object = Value(args(0), ctx)
            Dim alt = Function() As Object
                          If Not Given(args, 1) Then Return 0.0
                          Return Value(args(1), ctx)
                      End Function
            If TypeOf v Is FArray Then
                Dim a As Object = alt()
                Return Formulas.Map2(v, a, Function(x, y) If(TypeOf x Is ExcelError, y, x))
            End If
            If TypeOf v Is ExcelError Then Return alt()
            Return v
        End Function

        ' ---- Lookup ----

        ''' <summary>A row or column number argument: truncated; 0 when left empty.</summary>
        Private Function IndexNumber(args As FNode(), i As Integer, ctx As FContext, ByRef n As Integer) As ExcelError
            n = 0
            If Not Given(args, i) Then Return Nothing
            Dim x As Object = Formulas.ToNumber(Formulas.Scalar(args(i).Eval(ctx)))
            If TypeOf x Is ExcelError Then Return DirectCast(x, ExcelError)
            If CDbl(x) < 0 Then Return ExcelError.Value
            n = CInt(Math.Floor(CDbl(x)))
            Return Nothing
        End Function

        Private Function FnIndex(args As FNode(), ctx As FContext) As Object
            Dim raw As Object = args(0).Eval(ctx)
            If TypeOf raw Is ExcelError Then Return raw
            Dim rows As Integer = 1, cols As Integer = 1
            Dim ref As FRef = TryCast(raw, FRef), arr As FArray = TryCast(raw, FArray)
            If ref IsNot Nothing Then rows = ref.Rows : cols = ref.Cols
            If arr IsNot Nothing Then rows = arr.Rows : cols = arr.Cols
            Dim rn, cn As Integer
            Dim e As ExcelError = IndexNumber(args, 1, ctx, rn)
            If e IsNot Nothing Then Return e
            If args.Length >= 3 Then
                e = IndexNumber(args, 2, ctx, cn)
                If e IsNot Nothing Then Return e
            ElseIf rows = 1 AndAlso cols > 1 Then
                ' One row: the number given counts along it.
                cn = rn : rn = 0
            End If
            If rn > rows OrElse cn > cols Then Return ExcelError.Ref
            If rn = 0 AndAlso cn = 0 Then Return raw
            Dim r1 As Integer = If(rn = 0, 0, rn - 1), nr As Integer = If(rn = 0, rows, 1)
            Dim c1 As Integer = If(cn = 0, 0, cn - 1), nc As Integer = If(cn = 0, cols, 1)
            If ref IsNot Nothing Then
                Return New FRef(ref.Sheet, ref.Row1 + r1, ref.Col1 + c1, ref.Row1 + r1 + nr - 1, ref.Col1 + c1 + nc - 1, False, False)
            End If
            If arr Is Nothing Then Return raw
            If nr = 1 AndAlso nc = 1 Then Return arr.Items(r1, c1)
            Dim sub1 As New FArray(nr, nc)
            For i As Integer = 0 To nr - 1
                For j As Integer = 0 To nc - 1
                    sub1.Items(i, j) = arr.Items(r1 + i, c1 + j)
                Next
            Next
            Return sub1
        End Function

        ''' <summary>Whether a value in a lookup range equals the lookup value, as MATCH type 0 and VLOOKUP FALSE compare.</summary>
        Private Function LookupEquals(look As Object, matcher As FTextMatcher, v As Object) As Boolean
            If TypeOf look Is Double Then Return TypeOf v Is Double AndAlso Formulas.CompareNumbers(CDbl(look), CDbl(v)) = 0
            If TypeOf look Is Boolean Then Return TypeOf v Is Boolean AndAlso CBool(v) = CBool(look)
            Return TypeOf v Is String AndAlso matcher.Matches(CStr(v))
        End Function

        ''' <summary>
        ''' The 0-based position of the lookup value among count values given by item: type 0 the first
        ''' equal one; type 1 the last not above it, type -1 the last not below it (sorted data assumed); -1 when none.
        ''' </summary>
        Private Function Find(look As Object, count As Integer, item As Func(Of Integer, Object), matchType As Integer) As Integer
            If matchType = 0 Then
                Dim matcher As FTextMatcher = If(TypeOf look Is String, New FTextMatcher(CStr(look)), Nothing)
                For k As Integer = 0 To count - 1
                    If LookupEquals(look, matcher, item(k)) Then Return k
                Next
                Return -1
            End If
            ' With match type 1 or -1, this scan runs from the start, skips empty cells, errors
            ' and values of another type, and stops at the first value past the lookup value. On
            ' sorted data that gives Excel's answer. On unsorted data it can pick a different
            ' position than Excel's binary search would.
            Dim found As Integer = -1
            For k As Integer = 0 To count - 1
                Dim v As Object = item(k)
                If v Is Nothing OrElse TypeOf v Is ExcelError OrElse v.GetType() IsNot look.GetType() Then Continue For
                Dim c As Integer = Formulas.CompareValues(v, look)
                If (matchType > 0 AndAlso c <= 0) OrElse (matchType < 0 AndAlso c >= 0) Then
                    found = k
                Else
                    Exit For
                End If
            Next
            Return found
        End Function

        ''' <summary>The lookup value: a scalar; an empty cell finds nothing.</summary>
        Private Function LookupValue(node As FNode, ctx As FContext) As Object
            Dim look As Object = Formulas.Scalar(node.Eval(ctx))
            If look Is Nothing Then Return ExcelError.NA
            Return look
        End Function

        Private Function FnMatch(args As FNode(), ctx As FContext) As Object
            Dim look As Object = LookupValue(args(0), ctx)
            If TypeOf look Is ExcelError Then Return look
            Dim raw As Object = args(1).Eval(ctx)
            If TypeOf raw Is ExcelError Then Return raw
            Dim matchType As Integer = 1
            If Given(args, 2) Then
                Dim t As Object = Formulas.ToNumber(Formulas.Scalar(args(2).Eval(ctx)))
                If TypeOf t Is ExcelError Then Return t
                matchType = Math.Sign(CDbl(t))
            End If
            Dim count As Integer, item As Func(Of Integer, Object)
            Dim ref As FRef = TryCast(raw, FRef)
            If ref IsNot Nothing AndAlso Not ref.Cacheable Then
                ' Read cell by cell: growing ranges such as $K$1:K2 are met once each.
                If ref.Rows > 1 AndAlso ref.Cols > 1 Then Return ExcelError.NA
                count = ref.Rows * ref.Cols
                item = AddressOf ref.At
            Else
                Dim a As FArray = AsArray(raw)
                If a.Rows > 1 AndAlso a.Cols > 1 Then Return ExcelError.NA
                count = a.Count
                item = AddressOf a.At
            End If
            Dim k As Integer = Find(look, count, item, matchType)
            If k < 0 Then Return ExcelError.NA
            Return CDbl(k + 1)
        End Function

        Private Function FnVLookup(args As FNode(), ctx As FContext) As Object
            Dim look As Object = LookupValue(args(0), ctx)
            If TypeOf look Is ExcelError Then Return look
            Dim raw As Object = args(1).Eval(ctx)
            If TypeOf raw Is ExcelError Then Return raw
            Dim colArg As Object = Formulas.ToNumber(Formulas.Scalar(args(2).Eval(ctx)))
            If TypeOf colArg Is ExcelError Then Return colArg
            Dim col As Integer = CInt(Math.Floor(CDbl(colArg)))
            Dim approximate As Boolean = True
            If Given(args, 3) Then
                Dim b As Object = Formulas.ToBool(Formulas.Scalar(args(3).Eval(ctx)))
                If TypeOf b Is ExcelError Then Return b
                approximate = CBool(b)
            End If
            Dim ref As FRef = TryCast(raw, FRef)
            Dim rows As Integer, cols As Integer
            Dim firstCol As Func(Of Integer, Object)
            If ref IsNot Nothing Then
                rows = ref.Rows : cols = ref.Cols
                Dim colRef As New FRef(ref.Sheet, ref.Row1, ref.Col1, ref.Row2, ref.Col1, ref.WholeColumns, ref.Cacheable)
                If colRef.Cacheable Then
                    Dim a As FArray = colRef.ToArray()
                    firstCol = AddressOf a.At
                Else
                    firstCol = AddressOf colRef.At
                End If
            Else
                Dim a As FArray = AsArray(raw)
                rows = a.Rows : cols = a.Cols
                firstCol = Function(k) a.Items(k, 0)
            End If
            If col < 1 Then Return ExcelError.Value
            If col > cols Then Return ExcelError.Ref
            Dim found As Integer = Find(look, rows, firstCol, If(approximate, 1, 0))
            If found < 0 Then Return ExcelError.NA
            If ref IsNot Nothing Then Return ref.Cell(found, col - 1)
            Return AsArray(raw).Items(found, col - 1)
        End Function

        ' ---- Statistics ----

        Private Function FnAggregate(name As String, args As FNode(), ctx As FContext) As Object
            Dim list As New List(Of Double)
            Dim e As ExcelError = CollectNumbers(args, 0, args.Length - 1, ctx, list)
            If e IsNot Nothing Then Return e
            Select Case name
                Case "SUM"
                    Dim s As Double = 0
                    For Each x In list
                        s += x
                    Next
                    Return s
                Case "MIN" : Return If(list.Count = 0, 0.0, list.Min())
                Case "MAX" : Return If(list.Count = 0, 0.0, list.Max())
                Case "AVERAGE"
                    If list.Count = 0 Then Return ExcelError.Div0
                    Return list.Sum() / list.Count
                Case "MEDIAN"
                    If list.Count = 0 Then Return ExcelError.Num
                    list.Sort()
                    Dim m As Integer = list.Count \ 2
                    Return If(list.Count Mod 2 = 1, list(m), (list(m - 1) + list(m)) / 2)
                Case Else ' STDEV.S
                    If list.Count < 2 Then Return ExcelError.Div0
                    Dim mean As Double = list.Sum() / list.Count, ss As Double = 0
                    For Each x In list
                        ss += (x - mean) * (x - mean)
                    Next
                    Return Math.Sqrt(ss / (list.Count - 1))
            End Select
        End Function

        Private Function FnLarge(args As FNode(), ctx As FContext) As Object
            Dim raw As Object = args(0).Eval(ctx)
            Dim sorted As List(Of Double) = Nothing
            Dim a As FArray = If(IsRange(raw), AsArray(raw), Nothing)
            If a IsNot Nothing AndAlso a.SortedNumbers IsNot Nothing Then
                sorted = a.SortedNumbers
            Else
                sorted = New List(Of Double)
                Dim e As ExcelError = AddNumbers(If(a, raw), sorted)
                If e IsNot Nothing Then Return e
                sorted.Sort()
                sorted.Reverse()
                If a IsNot Nothing Then a.SortedNumbers = sorted
            End If
            Return Formulas.Map1(Value(args(1), ctx),
                Function(kv)
                    Dim k As Object = Formulas.ToNumber(kv)
                    If TypeOf k Is ExcelError Then Return k
                    Dim i As Double = Math.Ceiling(CDbl(k))
                    If i < 1 OrElse i > sorted.Count Then Return ExcelError.Num
                    Return sorted(CInt(i) - 1)
                End Function)
        End Function

        Private Function FnPercentile(args As FNode(), ctx As FContext) As Object
            Dim list As New List(Of Double)
            Dim e As ExcelError = AddNumbers(args(0).Eval(ctx), list)
            If e IsNot Nothing Then Return e
            list.Sort()
            Return Formulas.Map1(Value(args(1), ctx),
                Function(kv)
                    Dim k As Object = Formulas.ToNumber(kv)
                    If TypeOf k Is ExcelError Then Return k
                    Dim p As Double = CDbl(k)
                    If list.Count = 0 OrElse p < 0 OrElse p > 1 Then Return ExcelError.Num
                    Dim pos As Double = p * (list.Count - 1)
                    Dim lo As Integer = CInt(Math.Floor(pos))
                    If lo >= list.Count - 1 Then Return list(list.Count - 1)
                    Return list(lo) + (pos - lo) * (list(lo + 1) - list(lo))
                End Function)
        End Function

        Private Function FnRank(args As FNode(), ctx As FContext) As Object
            Dim x As Object = Formulas.ToNumber(Formulas.Scalar(args(0).Eval(ctx)))
            If TypeOf x Is ExcelError Then Return x
            Dim raw As Object = args(1).Eval(ctx)
            If TypeOf raw Is ExcelError Then Return raw
            If Not IsRange(raw) Then Return ExcelError.Value
            Dim list As New List(Of Double)
            Dim e As ExcelError = AddNumbers(raw, list)
            If e IsNot Nothing Then Return e
            Dim ascending As Boolean = False
            If Given(args, 2) Then
                Dim o As Object = Formulas.ToNumber(Formulas.Scalar(args(2).Eval(ctx)))
                If TypeOf o Is ExcelError Then Return o
                ascending = CDbl(o) <> 0
            End If
            Dim number As Double = CDbl(x), found As Boolean = False, before As Integer = 0
            For Each v In list
                Dim c As Integer = Formulas.CompareNumbers(v, number)
                If c = 0 Then found = True
                If (c > 0 AndAlso Not ascending) OrElse (c < 0 AndAlso ascending) Then before += 1
            Next
            If Not found Then Return ExcelError.NA
            Return CDbl(before + 1)
        End Function

        Private Function FnCorrel(args As FNode(), ctx As FContext) As Object
            Dim a As Object = Value(args(0), ctx), b As Object = Value(args(1), ctx)
            If TypeOf a Is ExcelError Then Return a
            If TypeOf b Is ExcelError Then Return b
            Dim xa As FArray = AsArray(a), xb As FArray = AsArray(b)
            If xa.Count <> xb.Count Then Return ExcelError.NA
            Dim xs As New List(Of Double), ys As New List(Of Double)
            For k As Integer = 0 To xa.Count - 1
                Dim u As Object = xa.At(k), v As Object = xb.At(k)
                If TypeOf u Is ExcelError Then Return u
                If TypeOf v Is ExcelError Then Return v
                ' Only pairs where both values are numbers count.
                If TypeOf u Is Double AndAlso TypeOf v Is Double Then xs.Add(CDbl(u)) : ys.Add(CDbl(v))
            Next
            If xs.Count = 0 Then Return ExcelError.Div0
            Dim mx As Double = xs.Average(), my As Double = ys.Average()
            Dim sxy As Double = 0, sxx As Double = 0, syy As Double = 0
            For k As Integer = 0 To xs.Count - 1
                sxy += (xs(k) - mx) * (ys(k) - my)
                sxx += (xs(k) - mx) * (xs(k) - mx)
                syy += (ys(k) - my) * (ys(k) - my)
            Next
            If sxx = 0 OrElse syy = 0 Then Return ExcelError.Div0
            Return sxy / Math.Sqrt(sxx * syy)
        End Function

        Private Function FnSumProduct(args As FNode(), ctx As FContext) As Object
            Dim arrays As New List(Of FArray)
            For Each node In args
                Dim v As Object = Value(node, ctx)
                If TypeOf v Is ExcelError Then Return v
                Dim a As FArray = AsArray(v)
                If arrays.Count > 0 AndAlso (a.Rows <> arrays(0).Rows OrElse a.Cols <> arrays(0).Cols) Then Return ExcelError.Value
                arrays.Add(a)
            Next
            Dim sum As Double = 0
            For k As Integer = 0 To arrays(0).Count - 1
                Dim p As Double = 1
                For Each a In arrays
                    Dim v As Object = a.At(k)
                    If TypeOf v Is ExcelError Then Return v
                    ' Anything but a number counts as 0.
                    p *= If(TypeOf v Is Double, CDbl(v), 0.0)
                Next
                sum += p
            Next
            Return sum
        End Function

        Private Function FnCount(all As Boolean, args As FNode(), ctx As FContext) As Object
            Dim n As Integer = 0
            For Each node In args
                If TypeOf node Is FMissing Then Continue For
                Dim raw As Object = node.Eval(ctx)
                If IsRange(raw) Then
                    For Each v In AsArray(raw).Items
                        ' COUNTA counts every cell that is not empty, "" from a formula included.
                        If If(all, v IsNot Nothing, TypeOf v Is Double) Then n += 1
                    Next
                ElseIf all Then
                    If raw IsNot Nothing Then n += 1
                ElseIf raw IsNot Nothing AndAlso Not TypeOf raw Is ExcelError AndAlso Not TypeOf Formulas.ToNumber(raw) Is ExcelError Then
                    n += 1
                End If
            Next
            Return CDbl(n)
        End Function

        ' ---- Criteria ----

        Private Function FnCountIf(args As FNode(), ctx As FContext) As Object
            Dim raw As Object = args(0).Eval(ctx)
            If TypeOf raw Is ExcelError Then Return raw
            ' This stub accepts an array here as well as a cell reference. Excel takes only a
            ' reference for COUNTIF's range argument and rejects an array constant there.
            If Not IsRange(raw) Then Return ExcelError.Value
            Dim values As FArray = AsArray(raw)
            Dim crit As Object = Value(args(1), ctx)
            Dim ca As FArray = TryCast(crit, FArray)
            If ca Is Nothing Then Return CDbl(CountMatches(values, FCriterion.Make(crit)))
            ' Several criteria give an array of counts, one per criterion.
            Dim index As Dictionary(Of String, Integer) = Nothing
            If ca.Count * values.Count > 4096 Then
                index = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For Each v In values.Items
                    If TypeOf v Is String Then
                        Dim c As Integer = 0
                        index.TryGetValue(CStr(v), c)
                        index(CStr(v)) = c + 1
                    End If
                Next
            End If
            Dim r As New FArray(ca.Rows, ca.Cols)
            For i As Integer = 0 To ca.Rows - 1
                For j As Integer = 0 To ca.Cols - 1
                    Dim plain As String = If(index Is Nothing, Nothing, FCriterion.PlainTextOf(ca.Items(i, j)))
                    If plain IsNot Nothing Then
                        Dim hits As Integer = 0
                        index.TryGetValue(plain, hits)
                        r.Items(i, j) = CDbl(hits)
                    Else
                        r.Items(i, j) = CDbl(CountMatches(values, FCriterion.Make(ca.Items(i, j))))
                    End If
                Next
            Next
            Return r
        End Function

        Private Function CountMatches(values As FArray, c As FCriterion) As Integer
            Dim n As Integer = 0
            For Each v In values.Items
                If c.Matches(v) Then n += 1
            Next
            Return n
        End Function

        ''' <summary>COUNTIFS (range, criteria pairs), SUMIFS and AVERAGEIFS (a values range first).</summary>
        Private Function FnIfs(name As String, args As FNode(), ctx As FContext) As Object
            Dim first As Integer = If(name = "COUNTIFS", 0, 1)
            Dim ranges As New List(Of Object)
            For k As Integer = 0 To args.Length - 1
                If k >= first AndAlso (k - first) Mod 2 = 1 Then Continue For
                Dim raw As Object = args(k).Eval(ctx)
                If TypeOf raw Is ExcelError Then Return raw
                ' As in COUNTIF, arrays pass this check here, although Excel takes only references
                ' for the range arguments of COUNTIFS, SUMIFS and AVERAGEIFS.
                If Not IsRange(raw) Then Return ExcelError.Value
                ranges.Add(raw)
            Next
            ' Whole columns on different sheets end at the same row, as they all run to the sheet's end in Excel.
            Dim lastRow As Integer = 0
            For Each r In ranges
                Dim ref As FRef = TryCast(r, FRef)
                If ref IsNot Nothing AndAlso ref.WholeColumns Then lastRow = Math.Max(lastRow, ref.Row2)
            Next
            Dim arrays As New List(Of FArray)
            For Each r In ranges
                Dim ref As FRef = TryCast(r, FRef)
                If ref IsNot Nothing AndAlso ref.WholeColumns AndAlso ref.Row2 <> lastRow Then
                    ref = New FRef(ref.Sheet, 1, ref.Col1, lastRow, ref.Col2, True, True)
                    r = ref
                End If
                Dim a As FArray = AsArray(r)
                If arrays.Count > 0 AndAlso (a.Rows <> arrays(0).Rows OrElse a.Cols <> arrays(0).Cols) Then Return ExcelError.Value
                arrays.Add(a)
            Next
            Dim crits As New List(Of FCriterion)
            For k As Integer = first + 1 To args.Length - 1 Step 2
                ' Each criterion is reduced to one value by Formulas.Scalar, so these functions
                ' give a single result. Excel, given an array of criteria, returns an array with
                ' one result per criterion, as COUNTIF does above.
                Dim c As Object = Formulas.Scalar(args(k).Eval(ctx))
                crits.Add(FCriterion.Make(c))
            Next
            Dim critArrays As List(Of FArray) = If(first = 0, arrays, arrays.GetRange(1, arrays.Count - 1))
            Dim count As Integer = 0, sum As Double = 0, numbers As Integer = 0
            For k As Integer = 0 To arrays(0).Count - 1
                Dim ok As Boolean = True
                For m As Integer = 0 To crits.Count - 1
                    If Not crits(m).Matches(critArrays(m).At(k)) Then ok = False : Exit For
                Next
                If Not ok Then Continue For
                count += 1
                If first = 1 Then
                    Dim v As Object = arrays(0).At(k)
                    If TypeOf v Is ExcelError Then Return v
                    If TypeOf v Is Double Then sum += CDbl(v) : numbers += 1
                End If
            Next
            Select Case name
                Case "COUNTIFS" : Return CDbl(count)
                Case "SUMIFS" : Return sum
                Case Else
                    If numbers = 0 Then Return ExcelError.Div0
                    Return sum / numbers
            End Select
        End Function

        ' ---- Math ----

        Private Function IntOf(v As Object) As Object
            Dim x As Object = Formulas.ToNumber(v)
            If TypeOf x Is ExcelError Then Return x
            Return Math.Floor(CDbl(x))
        End Function

        ''' <summary>ROUND: half away from zero, on the value as Excel holds it (15 significant digits).</summary>
        Private Function RoundOf(v As Object, d As Object) As Object
            Dim x As Object = Formulas.ToNumber(v)
            If TypeOf x Is ExcelError Then Return x
            Dim y As Object = Formulas.ToNumber(d)
            If TypeOf y Is ExcelError Then Return y
            Dim digits As Integer = CInt(Math.Truncate(CDbl(y)))
            Dim value As Double = CDbl(x)
            Try
                If digits >= 0 Then
                    Return CDbl(Math.Round(CDec(value), Math.Min(digits, 28), MidpointRounding.AwayFromZero))
                End If
                Dim f As Decimal = CDec(Math.Pow(10, -digits))
                Return CDbl(Math.Round(CDec(value) / f, 0, MidpointRounding.AwayFromZero) * f)
            Catch ex As OverflowException
                Return value
            End Try
        End Function

    End Module

End Namespace
