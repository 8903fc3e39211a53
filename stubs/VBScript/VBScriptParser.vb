' Stand-in for the Windows VBScript engine (vbscript.dll), which cannot be had here: the tokenizer
' and parser. They turn VBScript source into statements and expressions (VBScriptNodes.vb) for
' VBScriptEngine to run.
Imports System.Globalization
Imports System.Text

Namespace VBScript

    Friend Enum TokenKind
        Identifier
        Number
        Text
        DateValue
        Op
        EndOfStatement
        EndOfCode
    End Enum

    Friend Class Token
        Public Kind As TokenKind
        Public Text As String
        Public Value As Object
        Public Line As Integer
        Public Column As Integer

        Public Function Is_(word As String) As Boolean
            Return (Kind = TokenKind.Identifier OrElse Kind = TokenKind.Op) AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend Class Parser
        Private ReadOnly mstrCode As String
        Private ReadOnly mlstTokens As New List(Of Token)
        Private mintPos As Integer

        Public Sub New(code As String)
            mstrCode = If(code, String.Empty)
            Tokenize()
        End Sub

#Region "Tokens"

        Private Sub Tokenize()
            Dim i As Integer = 0
            Dim intLine As Integer = 1
            Dim intLineStart As Integer = 0
            Dim s As String = mstrCode
            While i < s.Length
                Dim c As Char = s(i)
                Dim intCol As Integer = i - intLineStart + 1
                If c = " "c OrElse c = ControlChars.Tab Then
                    i += 1
                ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                    If c = ControlChars.Cr AndAlso i + 1 < s.Length AndAlso s(i + 1) = ControlChars.Lf Then i += 1
                    Add(TokenKind.EndOfStatement, vbLf, Nothing, intLine, intCol)
                    i += 1
                    intLine += 1
                    intLineStart = i
                ElseIf c = ":"c Then
                    Add(TokenKind.EndOfStatement, ":", Nothing, intLine, intCol)
                    i += 1
                ElseIf c = "'"c Then
                    While i < s.Length AndAlso s(i) <> ControlChars.Cr AndAlso s(i) <> ControlChars.Lf
                        i += 1
                    End While
                ElseIf c = "_"c AndAlso RestOfLineIsBlank(i + 1) Then
                    ' Line continuation: skip to the start of the next line.
                    i += 1
                    While i < s.Length AndAlso s(i) <> ControlChars.Cr AndAlso s(i) <> ControlChars.Lf
                        i += 1
                    End While
                    If i < s.Length AndAlso s(i) = ControlChars.Cr Then i += 1
                    If i < s.Length AndAlso s(i) = ControlChars.Lf Then i += 1
                    intLine += 1
                    intLineStart = i
                ElseIf c = """"c Then
                    Dim sb As New StringBuilder
                    i += 1
                    Do
                        If i >= s.Length OrElse s(i) = ControlChars.Cr OrElse s(i) = ControlChars.Lf Then
                            Throw New VBScriptError(1033, "Unterminated string constant", intLine, intCol, LineText(intLine), True)
                        End If
                        If s(i) = """"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = """"c Then
                                sb.Append(""""c)
                                i += 2
                                Continue Do
                            End If
                            i += 1
                            Exit Do
                        End If
                        sb.Append(s(i))
                        i += 1
                    Loop
                    Add(TokenKind.Text, sb.ToString(), sb.ToString(), intLine, intCol)
                ElseIf c = "#"c Then
                    Dim intEnd As Integer = s.IndexOf("#"c, i + 1)
                    If intEnd < 0 Then Throw New VBScriptError(1002, "Syntax error", intLine, intCol, LineText(intLine), True)
                    Dim strDate As String = s.Substring(i + 1, intEnd - i - 1)
                    Add(TokenKind.DateValue, strDate, DateTime.Parse(strDate, CultureInfo.InvariantCulture), intLine, intCol)
                    i = intEnd + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim intStart As Integer = i
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                        i += 1
                    End While
                    If i < s.Length AndAlso (s(i) = "e"c OrElse s(i) = "E"c) Then
                        i += 1
                        If i < s.Length AndAlso (s(i) = "+"c OrElse s(i) = "-"c) Then i += 1
                        While i < s.Length AndAlso Char.IsDigit(s(i))
                            i += 1
                        End While
                    End If
                    Dim strNum As String = s.Substring(intStart, i - intStart)
                    Dim intValue As Integer
                    Dim objValue As Object
                    ' Any literal up to Int32.MaxValue becomes a 32-bit Integer here. VBScript
                    ' makes a literal up to 32767 an Integer and a larger one up to 2147483647 a
                    ' Long, which TypeName and VarType show; for example, 40000 gives Long in
                    ' VBScript.
                    If Integer.TryParse(strNum, NumberStyles.None, CultureInfo.InvariantCulture, intValue) Then
                        objValue = intValue
                    Else
                        objValue = Double.Parse(strNum, NumberStyles.Float, CultureInfo.InvariantCulture)
                    End If
                    Add(TokenKind.Number, strNum, objValue, intLine, intCol)
                ElseIf c = "&"c AndAlso i + 1 < s.Length AndAlso (s(i + 1) = "H"c OrElse s(i + 1) = "h"c) Then
                    Dim intStart As Integer = i + 2
                    i = intStart
                    While i < s.Length AndAlso Uri.IsHexDigit(s(i))
                        i += 1
                    End While
                    If i < s.Length AndAlso s(i) = "&"c Then i += 1
                    ' Convert.ToInt32 reads the digits as a 32-bit value, so &HFFFF gives 65535 in
                    ' this stub. VBScript reads a hex literal of up to four digits as a 16-bit
                    ' Integer, so &HFFFF is -1 there and only &HFFFF& gives 65535.
                    Add(TokenKind.Number, s.Substring(intStart - 2, i - intStart + 2), Convert.ToInt32(s.Substring(intStart, i - intStart).TrimEnd("&"c), 16), intLine, intCol)
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim intStart As Integer = i
                    While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c)
                        i += 1
                    End While
                    Dim strWord As String = s.Substring(intStart, i - intStart)
                    If strWord.Equals("Rem", StringComparison.OrdinalIgnoreCase) Then
                        While i < s.Length AndAlso s(i) <> ControlChars.Cr AndAlso s(i) <> ControlChars.Lf
                            i += 1
                        End While
                    Else
                        Add(TokenKind.Identifier, strWord, Nothing, intLine, intCol)
                    End If
                ElseIf c = "["c Then
                    ' When no "]" follows, IndexOf gives -1 and Substring throws an
                    ' ArgumentOutOfRangeException. That is unlike vbscript.dll, which reports an
                    ' unclosed bracketed name as a script compile error.
                    Dim intEnd As Integer = s.IndexOf("]"c, i)
                    Add(TokenKind.Identifier, s.Substring(i + 1, intEnd - i - 1), Nothing, intLine, intCol)
                    i = intEnd + 1
                Else
                    Dim strTwo As String = If(i + 1 < s.Length, s.Substring(i, 2), String.Empty)
                    If strTwo = "<>" OrElse strTwo = "<=" OrElse strTwo = ">=" OrElse strTwo = "=<" OrElse strTwo = "=>" Then
                        Add(TokenKind.Op, If(strTwo = "=<", "<=", If(strTwo = "=>", ">=", strTwo)), Nothing, intLine, intCol)
                        i += 2
                    ElseIf "+-*/\^&=<>(),.".IndexOf(c) >= 0 Then
                        Add(TokenKind.Op, c.ToString(), Nothing, intLine, intCol)
                        i += 1
                    Else
                        Throw New VBScriptError(1032, "Invalid character", intLine, intCol, LineText(intLine), True)
                    End If
                End If
            End While
            Add(TokenKind.EndOfStatement, vbLf, Nothing, intLine, s.Length - intLineStart + 1)
            Add(TokenKind.EndOfCode, String.Empty, Nothing, intLine, s.Length - intLineStart + 1)
        End Sub

        Private Function RestOfLineIsBlank(i As Integer) As Boolean
            While i < mstrCode.Length AndAlso mstrCode(i) <> ControlChars.Cr AndAlso mstrCode(i) <> ControlChars.Lf
                If mstrCode(i) <> " "c AndAlso mstrCode(i) <> ControlChars.Tab Then Return False
                i += 1
            End While
            Return True
        End Function

        Private Sub Add(kind As TokenKind, text As String, value As Object, line As Integer, column As Integer)
            mlstTokens.Add(New Token With {.Kind = kind, .Text = text, .Value = value, .Line = line, .Column = column})
        End Sub

        Friend Function LineText(line As Integer) As String
            Dim arrLines As String() = mstrCode.Replace(vbCrLf, vbLf).Split(ControlChars.Lf, ControlChars.Cr)
            Return If(line >= 1 AndAlso line <= arrLines.Length, arrLines(line - 1), String.Empty)
        End Function

        Private ReadOnly Property Current As Token
            Get
                Return mlstTokens(mintPos)
            End Get
        End Property

        Private Function PeekIs(word As String, Optional offset As Integer = 0) As Boolean
            Return mintPos + offset < mlstTokens.Count AndAlso mlstTokens(mintPos + offset).Is_(word)
        End Function

        Private Function Accept(word As String) As Boolean
            If Current.Is_(word) Then
                mintPos += 1
                Return True
            End If
            Return False
        End Function

        Private Sub Expect(word As String)
            If Not Accept(word) Then Throw SyntaxError("Expected '" & word & "'")
        End Sub

        Private Function ExpectName() As String
            If Current.Kind <> TokenKind.Identifier Then Throw SyntaxError("Expected identifier")
            Dim strName As String = Current.Text
            mintPos += 1
            Return strName
        End Function

        Private Function AtEndOfStatement() As Boolean
            Return Current.Kind = TokenKind.EndOfStatement OrElse Current.Kind = TokenKind.EndOfCode
        End Function

        Private Sub SkipEndOfStatements()
            While Current.Kind = TokenKind.EndOfStatement
                mintPos += 1
            End While
        End Sub

        ''' <summary>
        ''' Every parse error here carries 1002 with the detail added to the text. vbscript.dll
        ''' gives many of these cases their own numbers, such as 1010 for "Expected identifier" and
        ''' 1006 for "Expected ')'".
        ''' </summary>
        Private Function SyntaxError(message As String) As VBScriptError
            Return New VBScriptError(1002, "Syntax error: " & message, Current.Line, Current.Column, LineText(Current.Line), True)
        End Function

#End Region

#Region "Statements"

        ''' <summary>
        ''' Parses the whole code; procedures go to <paramref name="procedures"/>.
        ''' </summary>
        Public Function ParseProgram(procedures As Dictionary(Of String, Procedure)) As List(Of Statement)
            Dim lstBody As List(Of Statement) = ParseBlock(procedures)
            If Current.Kind <> TokenKind.EndOfCode Then Throw SyntaxError("Unexpected '" & Current.Text & "'")
            Return lstBody
        End Function

        Public Function ParseExpressionOnly() As Expr
            SkipEndOfStatements()
            Dim objExpr As Expr = ParseExpression()
            SkipEndOfStatements()
            If Current.Kind <> TokenKind.EndOfCode Then Throw SyntaxError("Expected end of expression")
            Return objExpr
        End Function

        Private Shared ReadOnly BlockEnds As String() = {"End", "Else", "ElseIf", "Next", "Loop", "Wend", "Case"}

        Private Function ParseBlock(procedures As Dictionary(Of String, Procedure)) As List(Of Statement)
            Dim lstStatements As New List(Of Statement)
            Do
                SkipEndOfStatements()
                If Current.Kind = TokenKind.EndOfCode Then Exit Do
                If Current.Kind = TokenKind.Identifier AndAlso BlockEnds.Any(Function(w) Current.Is_(w)) Then Exit Do
                Dim objStatement As Statement = ParseStatement(procedures)
                If objStatement IsNot Nothing Then lstStatements.Add(objStatement)
            Loop
            Return lstStatements
        End Function

        Private Function ParseStatement(procedures As Dictionary(Of String, Procedure)) As Statement
            Dim objStart As Token = Current
            Dim objStatement As Statement = ParseStatementCore(procedures)
            If objStatement IsNot Nothing Then
                objStatement.Line = objStart.Line
                objStatement.Column = objStart.Column
                objStatement.Text = LineText(objStart.Line)
            End If
            Return objStatement
        End Function

        Private Function ParseStatementCore(procedures As Dictionary(Of String, Procedure)) As Statement
            ' Public and Private act here only as modifiers that are skipped. In VBScript,
            ' "Private x" at script level declares x like Dim, but in this stub it falls through
            ' to the call case and becomes a CallStatement on x.
            Accept("Public")
            Accept("Private")
            ' The whole Option line is skipped and leaves no statement behind. In VBScript, Option
            ' Explicit makes any use of an undeclared variable an error.
            If Current.Is_("Option") Then
                While Not AtEndOfStatement()
                    mintPos += 1
                End While
                Return Nothing
            End If
            If Current.Is_("Function") OrElse Current.Is_("Sub") Then
                Dim objProc As Procedure = ParseProcedure(procedures)
                procedures(objProc.Name) = objProc
                Return Nothing
            End If
            Dim blnReDim As Boolean = Current.Is_("ReDim")
            If Accept("Dim") OrElse Accept("ReDim") Then
                Dim objDim As New DimStatement With {.IsReDim = blnReDim, .Preserve = Accept("Preserve")}
                Do
                    Dim strName As String = ExpectName()
                    Dim lstBounds As List(Of Expr) = Nothing
                    If Accept("(") Then
                        lstBounds = New List(Of Expr)
                        If Not Current.Is_(")") Then
                            Do
                                lstBounds.Add(ParseExpression())
                            Loop While Accept(",")
                        End If
                        Expect(")")
                    End If
                    objDim.Names.Add(strName)
                    objDim.Bounds.Add(lstBounds)
                Loop While Accept(",")
                Return objDim
            End If
            ' Const becomes a plain AssignStatement, so nothing marks the name as constant.
            ' VBScript refuses a later assignment to a name declared with Const.
            If Accept("Const") Then
                Dim strName As String = ExpectName()
                Expect("=")
                Return New AssignStatement With {.Target = New NameExpr With {.Name = strName}, .Value = ParseExpression()}
            End If
            If Accept("Set") Then
                Dim objTarget As Expr = ParsePostfix()
                Expect("=")
                Return New AssignStatement With {.Target = objTarget, .Value = ParseExpression(), .IsSet = True}
            End If
            If Accept("If") Then Return ParseIf(procedures)
            If Accept("For") Then Return ParseFor(procedures)
            If Accept("Do") Then Return ParseDo(procedures)
            If Accept("While") Then
                Dim objLoop As New DoStatement With {.PreCondition = ParseExpression(), .IsUntil = False}
                objLoop.Body = ParseBlock(procedures)
                Expect("Wend")
                Return objLoop
            End If
            If Accept("Select") Then Return ParseSelect(procedures)
            If Accept("With") Then
                Dim objWith As New WithStatement With {.Target = ParseExpression()}
                objWith.Body = ParseBlock(procedures)
                Expect("End")
                Expect("With")
                Return objWith
            End If
            If Accept("Exit") Then
                Dim strKind As String = ExpectName()
                Return New ExitStatement With {.Kind = strKind.ToLowerInvariant()}
            End If
            If Accept("On") Then
                Expect("Error")
                If Accept("Resume") Then
                    Expect("Next")
                    Return New OnErrorStatement With {.ResumeNext = True}
                End If
                ' Any single token after GoTo is skipped, and the statement becomes ResumeNext =
                ' False. VBScript accepts only "On Error GoTo 0" and reports a syntax error for a
                ' label.
                Expect("GoTo")
                mintPos += 1
                Return New OnErrorStatement With {.ResumeNext = False}
            End If
            If Accept("Call") Then
                Return New CallStatement With {.Target = ParsePostfix()}
            End If
            If Accept("Randomize") Then
                ' The seed expression is parsed for syntax and then dropped, so this stub calls
                ' Randomize without it. In VBScript, a number given to Randomize seeds the
                ' generator.
                If Not AtEndOfStatement() Then ParseExpression()
                Return New CallStatement With {.Target = New CallExpr With {.Target = New NameExpr With {.Name = "Randomize"}}}
            End If

            ' An assignment or a call of a Sub with its arguments not in parentheses.
            Dim objLeft As Expr = ParsePostfix()
            If Accept("=") Then
                Return New AssignStatement With {.Target = objLeft, .Value = ParseExpression()}
            End If
            If AtEndOfStatement() OrElse Current.Is_("Else") Then
                Return New CallStatement With {.Target = objLeft}
            End If
            Dim objCall As New CallExpr With {.Target = objLeft}
            Do
                objCall.Args.Add(ParseExpression())
            Loop While Accept(",")
            Return New CallStatement With {.Target = objCall}
        End Function

        Private Function ParseProcedure(procedures As Dictionary(Of String, Procedure)) As Procedure
            Dim objProc As New Procedure With {.IsFunction = Current.Is_("Function")}
            mintPos += 1
            objProc.Name = ExpectName()
            If Accept("(") Then
                If Not Current.Is_(")") Then
                    Do
                        Accept("ByVal")
                        Accept("ByRef")
                        objProc.Parameters.Add(ExpectName())
                        If Accept("(") Then Expect(")")
                    Loop While Accept(",")
                End If
                Expect(")")
            End If
            objProc.Body = ParseBlock(procedures)
            Expect("End")
            If Not (Accept("Function") OrElse Accept("Sub")) Then Throw SyntaxError("Expected 'Function' or 'Sub'")
            Return objProc
        End Function

        Private Function ParseIf(procedures As Dictionary(Of String, Procedure)) As Statement
            Dim objIf As New IfStatement
            Dim objCondition As Expr = ParseExpression()
            Expect("Then")
            If Not AtEndOfStatement() Then
                ' Single-line If: statements up to Else or the end of the line.
                objIf.Branches.Add(Tuple.Create(objCondition, ParseLineStatements(procedures)))
                If Accept("Else") Then objIf.ElseBody = ParseLineStatements(procedures)
                Accept("End")
                Accept("If")
                Return objIf
            End If
            objIf.Branches.Add(Tuple.Create(objCondition, ParseBlock(procedures)))
            Do
                If Accept("ElseIf") Then
                    Dim objElseIf As Expr = ParseExpression()
                    Expect("Then")
                    objIf.Branches.Add(Tuple.Create(objElseIf, ParseBlock(procedures)))
                ElseIf Accept("Else") Then
                    If Accept("If") Then
                        Dim objElseIf As Expr = ParseExpression()
                        Expect("Then")
                        objIf.Branches.Add(Tuple.Create(objElseIf, ParseBlock(procedures)))
                    Else
                        objIf.ElseBody = ParseBlock(procedures)
                    End If
                Else
                    Exit Do
                End If
            Loop
            Expect("End")
            Expect("If")
            Return objIf
        End Function

        Private Function ParseLineStatements(procedures As Dictionary(Of String, Procedure)) As List(Of Statement)
            Dim lstStatements As New List(Of Statement)
            Do
                If Current.Kind = TokenKind.EndOfStatement AndAlso Current.Text = ":" Then
                    mintPos += 1
                    Continue Do
                End If
                If AtEndOfStatement() OrElse Current.Is_("Else") OrElse Current.Is_("End") Then Exit Do
                Dim objStatement As Statement = ParseStatement(procedures)
                If objStatement IsNot Nothing Then lstStatements.Add(objStatement)
            Loop
            Return lstStatements
        End Function

        Private Function ParseFor(procedures As Dictionary(Of String, Procedure)) As Statement
            If Accept("Each") Then
                Dim objEach As New ForEachStatement With {.Variable = ExpectName()}
                Expect("In")
                objEach.Collection = ParseExpression()
                objEach.Body = ParseBlock(procedures)
                Expect("Next")
                If Current.Kind = TokenKind.Identifier Then mintPos += 1
                Return objEach
            End If
            Dim objFor As New ForStatement With {.Variable = ExpectName()}
            Expect("=")
            objFor.From = ParseExpression()
            Expect("To")
            objFor.To_ = ParseExpression()
            If Accept("Step") Then objFor.Step_ = ParseExpression()
            objFor.Body = ParseBlock(procedures)
            Expect("Next")
            If Current.Kind = TokenKind.Identifier Then mintPos += 1
            Return objFor
        End Function

        Private Function ParseDo(procedures As Dictionary(Of String, Procedure)) As Statement
            Dim objLoop As New DoStatement
            If Accept("While") Then
                objLoop.PreCondition = ParseExpression()
            ElseIf Accept("Until") Then
                objLoop.PreCondition = ParseExpression()
                objLoop.IsUntil = True
            End If
            objLoop.Body = ParseBlock(procedures)
            Expect("Loop")
            If Accept("While") Then
                objLoop.PostCondition = ParseExpression()
            ElseIf Accept("Until") Then
                objLoop.PostCondition = ParseExpression()
                objLoop.IsUntil = True
            End If
            Return objLoop
        End Function

        Private Function ParseSelect(procedures As Dictionary(Of String, Procedure)) As Statement
            Expect("Case")
            Dim objSelect As New SelectStatement With {.Subject = ParseExpression()}
            SkipEndOfStatements()
            While Accept("Case")
                If Accept("Else") Then
                    objSelect.ElseBody = ParseBlock(procedures)
                Else
                    Dim lstValues As New List(Of Expr)
                    Do
                        If Accept("Is") Then
                            ' Case Is > 5: the subject is the left operand.
                            Dim strOp As String = Current.Text
                            mintPos += 1
                            lstValues.Add(New BinaryExpr With {.Op = strOp, .Right = ParseExpression()})
                        Else
                            Dim objValue As Expr = ParseExpression()
                            If Accept("To") Then objValue = New BinaryExpr With {.Op = "to", .Left = objValue, .Right = ParseExpression()}
                            lstValues.Add(objValue)
                        End If
                    Loop While Accept(",")
                    objSelect.Cases.Add(Tuple.Create(lstValues, ParseBlock(procedures)))
                End If
            End While
            Expect("End")
            Expect("Select")
            Return objSelect
        End Function

#End Region

#Region "Expressions"

        ' Precedence, lowest first: Imp, Eqv, Xor, Or, And, Not, comparison, &, + -, Mod, \, * /, unary -, ^.
        Public Function ParseExpression() As Expr
            Return ParseLevel(LogicalLevels, 0, AddressOf ParseNot)
        End Function

        Private Shared ReadOnly LogicalLevels As String()() = {
            New String() {"Imp"}, New String() {"Eqv"}, New String() {"Xor"}, New String() {"Or"}, New String() {"And"}}

        Private Shared ReadOnly ArithmeticLevels As String()() = {
            New String() {"=", "<>", "<", ">", "<=", ">=", "Is"}, New String() {"&"}, New String() {"+", "-"},
            New String() {"Mod"}, New String() {"\"}, New String() {"*", "/"}}

        ''' <summary>
        ''' Left-associative binary operators of levels(level) and above, over operands that
        ''' <paramref name="operand"/> parses.
        ''' </summary>
        Private Function ParseLevel(levels As String()(), level As Integer, operand As Func(Of Expr)) As Expr
            If level >= levels.Length Then Return operand()
            Dim objLeft As Expr = ParseLevel(levels, level + 1, operand)
            While levels(level).Any(Function(op) Current.Is_(op))
                Dim strOp As String = Current.Text.ToLowerInvariant()
                mintPos += 1
                objLeft = New BinaryExpr With {.Op = strOp, .Left = objLeft, .Right = ParseLevel(levels, level + 1, operand)}
            End While
            Return objLeft
        End Function

        Private Function ParseNot() As Expr
            If Accept("Not") Then Return New UnaryExpr With {.Op = "not", .Operand = ParseNot()}
            Return ParseLevel(ArithmeticLevels, 0, AddressOf ParseUnary)
        End Function

        Private Function ParseUnary() As Expr
            If Accept("-") Then Return New UnaryExpr With {.Op = "-", .Operand = ParseUnary()}
            If Accept("+") Then Return ParseUnary()
            Return ParsePower()
        End Function

        Private Function ParsePower() As Expr
            Dim objLeft As Expr = ParsePostfix()
            While Current.Is_("^")
                mintPos += 1
                Dim objRight As Expr
                If Accept("-") Then
                    objRight = New UnaryExpr With {.Op = "-", .Operand = ParsePostfix()}
                Else
                    objRight = ParsePostfix()
                End If
                objLeft = New BinaryExpr With {.Op = "^", .Left = objLeft, .Right = objRight}
            End While
            Return objLeft
        End Function

        Friend Function ParsePostfix() As Expr
            Dim objExpr As Expr = ParsePrimary()
            Do
                If Current.Is_(".") Then
                    mintPos += 1
                    objExpr = New MemberExpr With {.Target = objExpr, .Name = ExpectName()}
                ElseIf Current.Is_("(") Then
                    mintPos += 1
                    Dim objCall As New CallExpr With {.Target = objExpr, .HasParentheses = True}
                    If Not Current.Is_(")") Then
                        Do
                            If Current.Is_(",") Then
                                objCall.Args.Add(Nothing)
                            Else
                                objCall.Args.Add(ParseExpression())
                            End If
                        Loop While Accept(",")
                    End If
                    Expect(")")
                    objExpr = objCall
                Else
                    Exit Do
                End If
            Loop
            Return objExpr
        End Function

        Private Function ParsePrimary() As Expr
            Dim objToken As Token = Current
            Select Case objToken.Kind
                Case TokenKind.Number, TokenKind.Text, TokenKind.DateValue
                    mintPos += 1
                    Return New LiteralExpr With {.Value = objToken.Value}
                Case TokenKind.Identifier
                    mintPos += 1
                    Return New NameExpr With {.Name = objToken.Text}
            End Select
            If Current.Is_(".") Then
                ' .Member inside a With block.
                Return New WithTargetExpr
            End If
            If Accept("(") Then
                Dim objInner As Expr = ParseExpression()
                Expect(")")
                Return objInner
            End If
            Throw SyntaxError(If(objToken.Kind = TokenKind.EndOfStatement OrElse objToken.Kind = TokenKind.EndOfCode, "Unexpected end of statement", "Unexpected '" & objToken.Text & "'"))
        End Function

#End Region

    End Class

End Namespace
