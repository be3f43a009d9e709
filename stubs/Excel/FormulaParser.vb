' Stand-in for Microsoft Excel's calculation: reading formula text ("=…", English function names,
' "," separators, A1 references) into a tree that Formulas evaluates.
Imports System.Globalization

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>One part of a parsed formula.</summary>
    Friend MustInherit Class FNode
        ''' <summary>A scalar (Nothing, Double, String, Boolean, ExcelError), an FArray or an FRef.</summary>
        Public MustOverride Function Eval(ctx As FContext) As Object
    End Class

    ''' <summary>The cell whose formula is being evaluated.</summary>
    Friend NotInheritable Class FContext
        Public ReadOnly Sheet As Worksheet, Row As Integer, Col As Integer

        Public Sub New(sheet As Worksheet, row As Integer, col As Integer)
            Me.Sheet = sheet : Me.Row = row : Me.Col = col
        End Sub
    End Class

    Friend NotInheritable Class FConst
        Inherits FNode
        Public ReadOnly Value As Object

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Overrides Function Eval(ctx As FContext) As Object
            Return Value
        End Function
    End Class

    ''' <summary>An argument left empty, as in INDEX(x,) or IF(c,,y).</summary>
    Friend NotInheritable Class FMissing
        Inherits FNode

        Public Overrides Function Eval(ctx As FContext) As Object
            Return Nothing
        End Function
    End Class

    ''' <summary>A cell, a rectangle or whole columns, on the formula's sheet or a named one.</summary>
    Friend NotInheritable Class FRefNode
        Inherits FNode
        Public SheetName As String
        Public Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer
        Public WholeColumns As Boolean
        ''' <summary>Whole columns or a rectangle with both rows absolute: worth keeping per write generation.</summary>
        Public Cacheable As Boolean

        Public Overrides Function Eval(ctx As FContext) As Object
            Dim sh As Worksheet = ctx.Sheet
            If SheetName IsNot Nothing Then
                sh = If(ctx.Sheet.Book Is Nothing, Nothing, ctx.Sheet.Book.SheetByName(SheetName))
                If sh Is Nothing Then Return ExcelError.Ref
            End If
            ' Whole-column references stop at Math.Max(1, sh.MaxRow) here, while in Excel C:C
            ' spans every row of the sheet, so a column function over C:C sees only rows down to
            ' that point.
            If WholeColumns Then Return New FRef(sh, 1, Col1, Math.Max(1, sh.MaxRow), Col2, True, True)
            Return New FRef(sh, Row1, Col1, Row2, Col2, False, Cacheable)
        End Function
    End Class

    Friend NotInheritable Class FUnary
        Inherits FNode
        Public ReadOnly Op As Char, Operand As FNode

        Public Sub New(op As Char, operand As FNode)
            Me.Op = op : Me.Operand = operand
        End Sub

        Public Overrides Function Eval(ctx As FContext) As Object
            Dim v As Object = Formulas.Deref(Operand.Eval(ctx))
            Select Case Op
                Case "-"c : Return Formulas.Map1(v, Function(x) Formulas.Arith("-"c, 0.0, x))
                Case "%"c : Return Formulas.Map1(v, Function(x) Formulas.Arith("/"c, x, 100.0))
                Case Else : Return v ' unary plus leaves the operand as it is
            End Select
        End Function
    End Class

    Friend NotInheritable Class FBinary
        Inherits FNode
        Public ReadOnly Op As String, Left As FNode, Right As FNode

        Public Sub New(op As String, left As FNode, right As FNode)
            Me.Op = op : Me.Left = left : Me.Right = right
        End Sub

        Public Overrides Function Eval(ctx As FContext) As Object
            Dim a As Object = Formulas.Deref(Left.Eval(ctx))
            Dim b As Object = Formulas.Deref(Right.Eval(ctx))
            If Op = "&" Then Return Formulas.Map2(a, b, AddressOf Formulas.Concat)
            Dim code As Integer = Array.IndexOf(Formulas.ComparisonOperators, Op)
            If code >= 0 Then Return Formulas.Map2(a, b, Function(x, y) Formulas.CompareOp(code, x, y))
            Dim c As Char = Op(0)
            Return Formulas.Map2(a, b, Function(x, y) Formulas.Arith(c, x, y))
        End Function
    End Class

    Friend NotInheritable Class FCall
        Inherits FNode
        Public ReadOnly Name As String, Args As FNode()

        Public Sub New(name As String, args As FNode())
            Me.Name = name : Me.Args = args
        End Sub

        Public Overrides Function Eval(ctx As FContext) As Object
            Return FormulaFunctions.CallFunction(Name, Args, ctx)
        End Function
    End Class

    ''' <summary>Recursive-descent reader of formula text, with Excel's operator precedence.</summary>
    Friend NotInheritable Class FormulaParser
        Private ReadOnly s As String
        Private p As Integer

        Private Sub New(text As String)
            s = text
        End Sub

        ''' <summary>The tree of the formula ("=" optional), or Nothing when the text is not a formula Excel reads.</summary>
        Public Shared Function Parse(formula As String) As FNode
            Dim text As String = formula.Trim()
            If text.StartsWith("=") Then text = text.Substring(1)
            Dim ps As New FormulaParser(text)
            Try
                Dim n As FNode = ps.Comparison()
                ps.SkipSpaces()
                If ps.p <> ps.s.Length Then Return Nothing
                Return n
            Catch ex As FormatException
                ' Excel refuses text like this when the formula is entered. Here the text is
                ' accepted, and its failure only shows later as a Nothing tree when it is parsed.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Spaces between tokens are skipped rather than read as Excel's intersection operator. So
        ''' text such as A1:C3 B2:D4, which Excel accepts, leaves input unread, and Parse gives
        ''' Nothing.
        ''' </summary>
        Private Sub SkipSpaces()
            While p < s.Length AndAlso Char.IsWhiteSpace(s(p))
                p += 1
            End While
        End Sub

        Private Function Peek() As Char
            SkipSpaces()
            Return If(p < s.Length, s(p), ChrW(0))
        End Function

        Private Function TakeIf(tok As String) As Boolean
            SkipSpaces()
            If String.CompareOrdinal(s, p, tok, 0, tok.Length) = 0 Then
                p += tok.Length
                Return True
            End If
            Return False
        End Function

        Private Shared Function Fail() As Exception
            Return New FormatException("not a formula")
        End Function

        ' Precedence, lowest first: comparison, &, + -, * /, ^, unary minus, %, then operands.
        Private Function Comparison() As FNode
            Dim n As FNode = Concatenation()
            Do
                Dim op As String = Nothing
                For Each o In {"<>", "<=", ">=", "=", "<", ">"}
                    If TakeIf(o) Then op = o : Exit For
                Next
                If op Is Nothing Then Return n
                n = New FBinary(op, n, Concatenation())
            Loop
        End Function

        Private Function Concatenation() As FNode
            Dim n As FNode = Additive()
            While TakeIf("&")
                n = New FBinary("&", n, Additive())
            End While
            Return n
        End Function

        Private Function Additive() As FNode
            Dim n As FNode = Multiplicative()
            Do
                Dim c As Char = Peek()
                If c <> "+"c AndAlso c <> "-"c Then Return n
                p += 1
                n = New FBinary(c.ToString(), n, Multiplicative())
            Loop
        End Function

        Private Function Multiplicative() As FNode
            Dim n As FNode = Power()
            Do
                Dim c As Char = Peek()
                If c <> "*"c AndAlso c <> "/"c Then Return n
                p += 1
                n = New FBinary(c.ToString(), n, Power())
            Loop
        End Function

        Private Function Power() As FNode
            Dim n As FNode = Unary()
            While TakeIf("^")
                n = New FBinary("^", n, Unary())
            End While
            Return n
        End Function

        Private Function Unary() As FNode
            Dim c As Char = Peek()
            If c = "-"c OrElse c = "+"c Then
                p += 1
                Return New FUnary(c, Unary())
            End If
            Dim n As FNode = Operand()
            While TakeIf("%")
                n = New FUnary("%"c, n)
            End While
            Return n
        End Function

        Private Function Operand() As FNode
            Dim c As Char = Peek()
            If c = "("c Then
                p += 1
                Dim n As FNode = Comparison()
                If Not TakeIf(")") Then Throw Fail()
                Return n
            End If
            If c = """"c Then Return New FConst(ReadString())
            ' A whole-row reference such as 1:1 or $2:$5, valid in Excel, is read here as the
            ' number 1. The ':' left over then makes Parse give Nothing.
            If Char.IsDigit(c) OrElse c = "."c Then Return New FConst(ReadNumber())
            If c = "#"c Then
                ' Only these six error values are recognised as literals. #NULL!, which Excel
                ' accepts in a formula, reaches Fail and makes the parse give Nothing.
                For Each e In {ExcelError.NA, ExcelError.Div0, ExcelError.Value, ExcelError.Num, ExcelError.Ref, ExcelError.Name}
                    If String.Compare(s, p, e.Text, 0, e.Text.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                        p += e.Text.Length
                        Return New FConst(e)
                    End If
                Next
                Throw Fail()
            End If
            If c = "'"c Then
                Dim sheetName As String = ReadQuotedSheet()
                If Not TakeIf("!") Then Throw Fail()
                Return ReadReference(sheetName, ReadWord())
            End If
            Dim word As String = ReadWord()
            ' Array constants such as {1,2;3,4}, which Excel accepts, arrive here with an empty
            ' word and fail. The same happens to 3D references like Sheet1:Sheet3!A1, because the
            ' ':' after the sheet name is left unread.
            If word.Length = 0 Then Throw Fail()
            If p < s.Length AndAlso s(p) = "!"c Then
                p += 1
                Return ReadReference(word, ReadWord())
            End If
            If Peek() = "("c Then
                p += 1
                Return New FCall(word.ToUpperInvariant(), ReadArguments())
            End If
            Dim up As String = word.ToUpperInvariant()
            If up = "TRUE" Then Return New FConst(True)
            If up = "FALSE" Then Return New FConst(False)
            Return ReadReference(Nothing, word)
        End Function

        Private Function ReadArguments() As FNode()
            Dim args As New List(Of FNode)
            If TakeIf(")") Then Return args.ToArray()
            Do
                Dim c As Char = Peek()
                If c = ","c OrElse c = ")"c Then
                    args.Add(New FMissing())
                Else
                    args.Add(Comparison())
                End If
                If TakeIf(",") Then Continue Do
                If TakeIf(")") Then Return args.ToArray()
                Throw Fail()
            Loop
        End Function

        Private Function ReadString() As String
            Dim sb As New System.Text.StringBuilder()
            p += 1
            Do
                If p >= s.Length Then Throw Fail()
                If s(p) = """"c Then
                    If p + 1 < s.Length AndAlso s(p + 1) = """"c Then
                        sb.Append(""""c) : p += 2
                    Else
                        p += 1
                        Return sb.ToString()
                    End If
                Else
                    sb.Append(s(p)) : p += 1
                End If
            Loop
        End Function

        Private Function ReadNumber() As Double
            Dim start As Integer = p
            While p < s.Length AndAlso (Char.IsDigit(s(p)) OrElse s(p) = "."c)
                p += 1
            End While
            If p < s.Length AndAlso (s(p) = "E"c OrElse s(p) = "e"c) Then
                Dim q As Integer = p + 1
                If q < s.Length AndAlso (s(q) = "+"c OrElse s(q) = "-"c) Then q += 1
                If q < s.Length AndAlso Char.IsDigit(s(q)) Then
                    p = q
                    While p < s.Length AndAlso Char.IsDigit(s(p))
                        p += 1
                    End While
                End If
            End If
            Dim d As Double
            If Not Double.TryParse(s.Substring(start, p - start), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Throw Fail()
            Return d
        End Function

        Private Function ReadQuotedSheet() As String
            Dim sb As New System.Text.StringBuilder()
            p += 1
            Do
                If p >= s.Length Then Throw Fail()
                If s(p) = "'"c Then
                    If p + 1 < s.Length AndAlso s(p + 1) = "'"c Then
                        sb.Append("'"c) : p += 2
                    Else
                        p += 1
                        Return sb.ToString()
                    End If
                Else
                    sb.Append(s(p)) : p += 1
                End If
            Loop
        End Function

        ''' <summary>Letters, digits, "_", "." and "$": a name, a sheet name or one end of a reference.</summary>
        Private Function ReadWord() As String
            SkipSpaces()
            Dim start As Integer = p
            While p < s.Length AndAlso (Char.IsLetterOrDigit(s(p)) OrElse s(p) = "_"c OrElse s(p) = "."c OrElse s(p) = "$"c)
                p += 1
            End While
            Return s.Substring(start, p - start)
        End Function

        ''' <summary>A1, $A$1, A1:B5 or whole columns C:C / $C:$D, after an optional sheet prefix.</summary>
        Private Function ReadReference(sheetName As String, first As String) As FNode
            Dim r1, c1, r2, c2 As Integer, abs1, abs2 As Boolean
            Dim n As New FRefNode With {.SheetName = sheetName}
            If ParseCell(first, r1, c1, abs1) Then
                r2 = r1 : c2 = c1 : abs2 = abs1
                If p < s.Length AndAlso s(p) = ":"c Then
                    p += 1
                    If Not ParseCell(ReadWord(), r2, c2, abs2) Then Throw Fail()
                End If
                n.Row1 = Math.Min(r1, r2) : n.Row2 = Math.Max(r1, r2)
                n.Col1 = Math.Min(c1, c2) : n.Col2 = Math.Max(c1, c2)
                n.Cacheable = abs1 AndAlso abs2 AndAlso (n.Row1 <> n.Row2 OrElse n.Col1 <> n.Col2)
                Return n
            End If
            If ParseColumn(first, c1) AndAlso p < s.Length AndAlso s(p) = ":"c Then
                p += 1
                If Not ParseColumn(ReadWord(), c2) Then Throw Fail()
                n.Col1 = Math.Min(c1, c2) : n.Col2 = Math.Max(c1, c2)
                n.WholeColumns = True
                n.Cacheable = True
                Return n
            End If
            ' A name that is neither a reference nor a function: Excel shows #NAME?.
            Return New FConst(ExcelError.Name)
        End Function

        Private Shared Function ParseColumn(w As String, ByRef col As Integer) As Boolean
            Dim i As Integer = 0
            If i < w.Length AndAlso w(i) = "$"c Then i += 1
            If w.Length - i < 1 OrElse w.Length - i > 3 Then Return False
            col = 0
            For k As Integer = i To w.Length - 1
                Dim ch As Char = Char.ToUpperInvariant(w(k))
                If ch < "A"c OrElse ch > "Z"c Then Return False
                col = col * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return col <= MaxColumns
        End Function

        Private Shared Function ParseCell(w As String, ByRef row As Integer, ByRef col As Integer, ByRef rowAbsolute As Boolean) As Boolean
            Dim i As Integer = 0
            If i < w.Length AndAlso w(i) = "$"c Then i += 1
            Dim letters As Integer = i
            While letters < w.Length AndAlso Char.IsLetter(w(letters))
                letters += 1
            End While
            If letters = i OrElse Not ParseColumn(w.Substring(i, letters - i), col) Then Return False
            Dim j As Integer = letters
            rowAbsolute = j < w.Length AndAlso w(j) = "$"c
            If rowAbsolute Then j += 1
            If j >= w.Length Then Return False
            For k As Integer = j To w.Length - 1
                If Not Char.IsDigit(w(k)) Then Return False
            Next
            If Not Integer.TryParse(w.Substring(j), row) Then Return False
            Return row >= 1 AndAlso row <= MaxRows
        End Function
    End Class

End Namespace
