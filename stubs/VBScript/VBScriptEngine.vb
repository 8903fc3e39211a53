' Stand-in for the Windows VBScript engine (vbscript.dll), which cannot be had here. It runs the
' VBScript that VELTADOR's script host hands it: expressions (scoring keys, conditionals and
' variables over the objects added as globals) and scripts of Functions and Subs with Dim, ReDim,
' If, For, For Each, Do, While, Select Case, With, Exit and On Error Resume Next. Members of host
' objects are reached late-bound and without regard to case, as through IDispatch; missing trailing
' optional arguments take their defaults.
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

Namespace VBScript

    Public Class VBScriptEngine

        Private ReadOnly mobjGlobals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mobjProcedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mobjErr As New ErrObject
        Private mobjRandom As New Random()

        ''' <summary>
        ''' Makes a host object a global of the script under <paramref name="name"/>.
        ''' </summary>
        Public Sub AddObject(name As String, value As Object)
            mobjGlobals(name) = value
        End Sub

        ''' <summary>
        ''' Parses the code, keeps its Functions and Subs and runs its global statements.
        ''' </summary>
        Public Sub AddCode(code As String)
            Dim objParser As New Parser(code)
            Dim lstBody As List(Of Statement) = objParser.ParseProgram(mobjProcedures)
            ExecuteBlock(lstBody, New Frame(Nothing))
        End Sub

        ''' <summary>
        ''' Calls a Function or Sub of the code and returns its result (Nothing for a Sub).
        ''' </summary>
        Public Function Run(name As String, args As Object()) As Object
            Dim objProc As Procedure = Nothing
            If Not mobjProcedures.TryGetValue(name, objProc) Then
                Throw New VBScriptError(13, "Type mismatch: '" & name & "'", 0, 0, String.Empty, False)
            End If
            Return Invoke(objProc, If(args, New Object() {}))
        End Function

        ''' <summary>
        ''' Evaluates one expression and returns its value.
        ''' </summary>
        Public Function Eval(expression As String) As Object
            Dim objParser As New Parser(expression)
            Dim objExpr As Expr = objParser.ParseExpressionOnly()
            Try
                Return Evaluate(objExpr, New Frame(Nothing))
            Catch ex As VBScriptError
                Throw
            Catch ex As Exception
                Throw RuntimeError(ex, 1, 1, expression)
            End Try
        End Function

#Region "Frames and errors"

        Private Class Frame
            Public ReadOnly Procedure As Procedure
            Public ReadOnly Locals As Dictionary(Of String, Object)
            Public ResumeNext As Boolean
            Public ExitKind As String
            Public ReadOnly WithTargets As New Stack(Of Object)

            Public Sub New(procedure As Procedure)
                Me.Procedure = procedure
                If procedure IsNot Nothing Then Locals = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End Sub
        End Class

        ''' <summary>
        ''' The Err object of the script.
        ''' </summary>
        Public Class ErrObject
            Public Property Number As Integer
            Public Property Description As String = String.Empty
            Public Property Source As String = String.Empty

            Public Sub Clear()
                Number = 0
                Description = String.Empty
                Source = String.Empty
            End Sub

            Public Sub Raise(number As Integer, Optional source As String = "", Optional description As String = "")
                ' The source argument is ignored, and a caught error always gets the fixed runtime
                ' Source. VBScript's Err.Raise keeps the source given.
                Throw New VBScriptError(number, If(String.IsNullOrEmpty(description), "Unknown runtime error", description), 0, 0, String.Empty, False)
            End Sub
        End Class

        Private Shared Function RuntimeError(ex As Exception, line As Integer, column As Integer, text As String) As VBScriptError
            Dim objInner As Exception = ex
            While TypeOf objInner Is TargetInvocationException AndAlso objInner.InnerException IsNot Nothing
                objInner = objInner.InnerException
            End While
            If TypeOf objInner Is VBScriptError Then
                Dim objScriptError As VBScriptError = DirectCast(objInner, VBScriptError)
                If objScriptError.Line > 0 Then Return objScriptError
                Return New VBScriptError(objScriptError.Number, objScriptError.Description, line, column, text, False, objScriptError.InnerException)
            End If
            Dim intNumber As Integer = 5
            If TypeOf objInner Is MissingMemberException Then intNumber = 438
            If TypeOf objInner Is InvalidCastException OrElse TypeOf objInner Is FormatException Then intNumber = 13
            If TypeOf objInner Is DivideByZeroException Then intNumber = 11
            If TypeOf objInner Is OverflowException Then intNumber = 6
            If TypeOf objInner Is IndexOutOfRangeException Then intNumber = 9
            Return New VBScriptError(intNumber, objInner.Message, line, column, text, False, objInner)
        End Function

#End Region

#Region "Statements"

        Private Function Invoke(procedure As Procedure, args As Object()) As Object
            Dim objFrame As New Frame(procedure)
            For i As Integer = 0 To procedure.Parameters.Count - 1
                ' Arguments are copied into locals, so assigning to a parameter never reaches the
                ' caller's variable, unlike VBScript's default ByRef. Too few arguments are filled
                ' with Nothing and extra ones are ignored, where VBScript raises "Wrong number of
                ' arguments".
                objFrame.Locals(procedure.Parameters(i)) = If(i < args.Length, args(i), Nothing)
            Next
            objFrame.Locals(procedure.Name) = Nothing
            ExecuteBlock(procedure.Body, objFrame)
            Return objFrame.Locals(procedure.Name)
        End Function

        ''' <summary>
        ''' Runs the statements; returns False when an Exit left the block.
        ''' </summary>
        Private Function ExecuteBlock(statements As List(Of Statement), frame As Frame) As Boolean
            If statements Is Nothing Then Return True
            For Each objStatement As Statement In statements
                Try
                    Execute(objStatement, frame)
                Catch ex As Exception When frame.ResumeNext AndAlso Not TypeOf ex Is StackOverflowException
                    Dim objError As VBScriptError = RuntimeError(ex, objStatement.Line, objStatement.Column, objStatement.Text)
                    mobjErr.Number = objError.Number
                    mobjErr.Description = objError.Description
                    mobjErr.Source = "Microsoft VBScript runtime error"
                Catch ex As Exception
                    Throw RuntimeError(ex, objStatement.Line, objStatement.Column, objStatement.Text)
                End Try
                If frame.ExitKind IsNot Nothing Then Return False
            Next
            Return True
        End Function

        Private Sub Execute(statement As Statement, frame As Frame)
            Select Case True
                Case TypeOf statement Is AssignStatement
                    Dim objAssign As AssignStatement = DirectCast(statement, AssignStatement)
                    Assign(objAssign.Target, Evaluate(objAssign.Value, frame), frame)

                Case TypeOf statement Is CallStatement
                    Dim objTarget As Expr = DirectCast(statement, CallStatement).Target
                    If TypeOf objTarget Is CallExpr Then
                        Evaluate(objTarget, frame)
                    Else
                        Evaluate(New CallExpr With {.Target = objTarget}, frame)
                    End If

                Case TypeOf statement Is DimStatement
                    Dim objDim As DimStatement = DirectCast(statement, DimStatement)
                    For i As Integer = 0 To objDim.Names.Count - 1
                        Dim objValue As Object = Nothing
                        If objDim.Bounds(i) IsNot Nothing AndAlso objDim.Bounds(i).Count > 0 Then
                            Dim arrLengths As Integer() = objDim.Bounds(i).Select(Function(b) Conversions.ToInteger(Evaluate(b, frame)) + 1).ToArray()
                            objValue = Array.CreateInstance(GetType(Object), arrLengths)
                            Dim objOld As Array = TryCast(GetVariable(objDim.Names(i), frame), Array)
                            ' Contents are kept only for one-dimensional arrays. A
                            ' multi-dimensional ReDim Preserve here starts empty, while VBScript
                            ' keeps the data when only the last dimension changes.
                            If objDim.Preserve AndAlso objOld IsNot Nothing AndAlso objOld.Rank = 1 AndAlso arrLengths.Length = 1 Then
                                Array.Copy(objOld, DirectCast(objValue, Array), Math.Min(objOld.Length, arrLengths(0)))
                            End If
                        ElseIf objDim.Bounds(i) IsNot Nothing Then
                            objValue = New Object() {}
                        End If
                        If objDim.IsReDim Then
                            SetVariable(objDim.Names(i), objValue, frame)
                        ElseIf frame.Locals IsNot Nothing Then
                            frame.Locals(objDim.Names(i)) = objValue
                        Else
                            mobjGlobals(objDim.Names(i)) = objValue
                        End If
                    Next

                Case TypeOf statement Is IfStatement
                    Dim objIf As IfStatement = DirectCast(statement, IfStatement)
                    For Each objBranch In objIf.Branches
                        If Conversions.ToBoolean(Evaluate(objBranch.Item1, frame)) Then
                            ExecuteBlock(objBranch.Item2, frame)
                            Return
                        End If
                    Next
                    ExecuteBlock(objIf.ElseBody, frame)

                Case TypeOf statement Is ForStatement
                    Dim objFor As ForStatement = DirectCast(statement, ForStatement)
                    Dim dblFrom As Double = Conversions.ToDouble(Evaluate(objFor.From, frame))
                    Dim dblTo As Double = Conversions.ToDouble(Evaluate(objFor.To_, frame))
                    Dim dblStep As Double = If(objFor.Step_ Is Nothing, 1.0, Conversions.ToDouble(Evaluate(objFor.Step_, frame)))
                    Dim dblValue As Double = dblFrom
                    While If(dblStep >= 0, dblValue <= dblTo, dblValue >= dblTo)
                        SetVariable(objFor.Variable, NumberValue(dblValue), frame)
                        If Not ExecuteBlock(objFor.Body, frame) Then
                            If frame.ExitKind = "for" Then frame.ExitKind = Nothing
                            Return
                        End If
                        dblValue = Conversions.ToDouble(GetVariable(objFor.Variable, frame)) + dblStep
                    End While
                    SetVariable(objFor.Variable, NumberValue(dblValue), frame)

                Case TypeOf statement Is ForEachStatement
                    Dim objEach As ForEachStatement = DirectCast(statement, ForEachStatement)
                    For Each objItem As Object In DirectCast(Evaluate(objEach.Collection, frame), IEnumerable)
                        SetVariable(objEach.Variable, objItem, frame)
                        If Not ExecuteBlock(objEach.Body, frame) Then
                            If frame.ExitKind = "for" Then frame.ExitKind = Nothing
                            Return
                        End If
                    Next

                Case TypeOf statement Is DoStatement
                    Dim objDo As DoStatement = DirectCast(statement, DoStatement)
                    Do
                        If objDo.PreCondition IsNot Nothing AndAlso Conversions.ToBoolean(Evaluate(objDo.PreCondition, frame)) = objDo.IsUntil Then Exit Do
                        If Not ExecuteBlock(objDo.Body, frame) Then
                            If frame.ExitKind = "do" OrElse frame.ExitKind = "while" Then frame.ExitKind = Nothing
                            Return
                        End If
                        If objDo.PostCondition IsNot Nothing AndAlso Conversions.ToBoolean(Evaluate(objDo.PostCondition, frame)) = objDo.IsUntil Then Exit Do
                    Loop

                Case TypeOf statement Is SelectStatement
                    Dim objSelect As SelectStatement = DirectCast(statement, SelectStatement)
                    Dim objSubject As Object = Evaluate(objSelect.Subject, frame)
                    For Each objCase In objSelect.Cases
                        For Each objValue As Expr In objCase.Item1
                            If CaseMatches(objSubject, objValue, frame) Then
                                ExecuteBlock(objCase.Item2, frame)
                                Return
                            End If
                        Next
                    Next
                    ExecuteBlock(objSelect.ElseBody, frame)

                Case TypeOf statement Is WithStatement
                    Dim objWith As WithStatement = DirectCast(statement, WithStatement)
                    frame.WithTargets.Push(Evaluate(objWith.Target, frame))
                    Try
                        ExecuteBlock(objWith.Body, frame)
                    Finally
                        frame.WithTargets.Pop()
                    End Try

                Case TypeOf statement Is ExitStatement
                    frame.ExitKind = DirectCast(statement, ExitStatement).Kind

                Case TypeOf statement Is OnErrorStatement
                    frame.ResumeNext = DirectCast(statement, OnErrorStatement).ResumeNext
                    mobjErr.Clear()
            End Select
        End Sub

        ''' <summary>
        ''' A Case item: a value (equal), "a To b" (within) or "Is op value".
        ''' </summary>
        Private Function CaseMatches(subject As Object, item As Expr, frame As Frame) As Boolean
            ' Case ranges (a To b) and Case Is comparisons are accepted here. VBScript's Select
            ' Case takes only a list of values.
            Dim objRange As BinaryExpr = TryCast(item, BinaryExpr)
            If objRange IsNot Nothing AndAlso objRange.Op = "to" Then
                Return Conversions.ToBoolean(Binary(">=", subject, Evaluate(objRange.Left, frame))) AndAlso
                       Conversions.ToBoolean(Binary("<=", subject, Evaluate(objRange.Right, frame)))
            End If
            If objRange IsNot Nothing AndAlso objRange.Left Is Nothing Then
                Return Conversions.ToBoolean(Binary(objRange.Op, subject, Evaluate(objRange.Right, frame)))
            End If
            Return Conversions.ToBoolean(Operators.CompareObjectEqual(subject, Evaluate(item, frame), False))
        End Function

        Private Shared Function NumberValue(value As Double) As Object
            If value = Math.Floor(value) AndAlso Math.Abs(value) <= Integer.MaxValue Then Return CInt(value)
            Return value
        End Function

        Private Function GetVariable(name As String, frame As Frame) As Object
            If frame.Locals IsNot Nothing AndAlso frame.Locals.ContainsKey(name) Then Return frame.Locals(name)
            Return If(mobjGlobals.ContainsKey(name), mobjGlobals(name), Nothing)
        End Function

        Private Sub SetVariable(name As String, value As Object, frame As Frame)
            If frame.Locals IsNot Nothing AndAlso (frame.Locals.ContainsKey(name) OrElse Not mobjGlobals.ContainsKey(name)) Then
                frame.Locals(name) = value
            Else
                mobjGlobals(name) = value
            End If
        End Sub

        Private Sub Assign(target As Expr, value As Object, frame As Frame)
            If TypeOf target Is NameExpr Then
                SetVariable(DirectCast(target, NameExpr).Name, value, frame)
            ElseIf TypeOf target Is MemberExpr Then
                Dim objMember As MemberExpr = DirectCast(target, MemberExpr)
                NewLateBinding.LateSet(Evaluate(objMember.Target, frame), Nothing, objMember.Name, New Object() {value}, Nothing, Nothing)
            ElseIf TypeOf target Is CallExpr Then
                Dim objCall As CallExpr = DirectCast(target, CallExpr)
                Dim arrArgs As Object() = EvaluateArgs(objCall, frame)
                Dim arrSetArgs As Object() = arrArgs.Concat(New Object() {value}).ToArray()
                If TypeOf objCall.Target Is MemberExpr Then
                    Dim objMember As MemberExpr = DirectCast(objCall.Target, MemberExpr)
                    NewLateBinding.LateSet(Evaluate(objMember.Target, frame), Nothing, objMember.Name, arrSetArgs, Nothing, Nothing)
                Else
                    Dim objArray As Object = Evaluate(objCall.Target, frame)
                    If TypeOf objArray Is Array Then
                        DirectCast(objArray, Array).SetValue(value, arrArgs.Select(Function(a) Conversions.ToInteger(a)).ToArray())
                    Else
                        NewLateBinding.LateIndexSet(objArray, arrSetArgs, Nothing)
                    End If
                End If
            Else
                Throw New VBScriptError(424, "Object required", 0, 0, String.Empty, False)
            End If
        End Sub

#End Region

#Region "Expressions"

        Private Function EvaluateArgs(callExpr As CallExpr, frame As Frame) As Object()
            Return callExpr.Args.Select(Function(a) If(a Is Nothing, Type.Missing, Evaluate(a, frame))).ToArray()
        End Function

        Private Function Evaluate(expr As Expr, frame As Frame) As Object
            Select Case True
                Case TypeOf expr Is WithTargetExpr
                    Return frame.WithTargets.Peek()

                Case TypeOf expr Is LiteralExpr
                    Return DirectCast(expr, LiteralExpr).Value

                Case TypeOf expr Is NameExpr
                    Return EvaluateName(DirectCast(expr, NameExpr).Name, New Object() {}, False, frame)

                Case TypeOf expr Is MemberExpr
                    Dim objMember As MemberExpr = DirectCast(expr, MemberExpr)
                    Return NewLateBinding.LateGet(Evaluate(objMember.Target, frame), Nothing, objMember.Name, New Object() {}, Nothing, Nothing, Nothing)

                Case TypeOf expr Is CallExpr
                    Dim objCall As CallExpr = DirectCast(expr, CallExpr)
                    Dim arrArgs As Object() = EvaluateArgs(objCall, frame)
                    If TypeOf objCall.Target Is NameExpr Then
                        Return EvaluateName(DirectCast(objCall.Target, NameExpr).Name, arrArgs, True, frame)
                    ElseIf TypeOf objCall.Target Is MemberExpr Then
                        Dim objMember As MemberExpr = DirectCast(objCall.Target, MemberExpr)
                        Return NewLateBinding.LateGet(Evaluate(objMember.Target, frame), Nothing, objMember.Name, arrArgs, Nothing, Nothing, Nothing)
                    End If
                    Return Index(Evaluate(objCall.Target, frame), arrArgs)

                Case TypeOf expr Is UnaryExpr
                    Dim objUnary As UnaryExpr = DirectCast(expr, UnaryExpr)
                    Dim objOperand As Object = Evaluate(objUnary.Operand, frame)
                    If objUnary.Op = "not" Then Return Operators.NotObject(objOperand)
                    Return Operators.NegateObject(If(objOperand, 0))

                Case Else
                    Dim objBinary As BinaryExpr = DirectCast(expr, BinaryExpr)
                    Dim objLeft As Object = Evaluate(objBinary.Left, frame)
                    Dim objRight As Object = Evaluate(objBinary.Right, frame)
                    Return Binary(objBinary.Op, objLeft, objRight)
            End Select
        End Function

        Private Shared Function Binary(op As String, left As Object, right As Object) As Object
            If op <> "is" AndAlso op <> "&" AndAlso (left Is DBNull.Value OrElse right Is DBNull.Value) Then Return DBNull.Value
            Select Case op
                Case "+" : Return Operators.AddObject(If(left, 0), If(right, 0))
                Case "-" : Return Operators.SubtractObject(If(left, 0), If(right, 0))
                Case "*" : Return Operators.MultiplyObject(If(left, 0), If(right, 0))
                Case "/", "\", "mod"
                    If Conversions.ToDouble(If(right, 0)) = 0 Then Throw New VBScriptError(11, "Division by zero", 0, 0, String.Empty, False)
                    If op = "/" Then Return Operators.DivideObject(If(left, 0), right)
                    If op = "\" Then Return Operators.IntDivideObject(If(left, 0), right)
                    Return Operators.ModObject(If(left, 0), right)
                Case "^" : Return Operators.ExponentObject(If(left, 0), If(right, 0))
                Case "&" : Return Conversions.ToString(If(left Is DBNull.Value, Nothing, left)) & Conversions.ToString(If(right Is DBNull.Value, Nothing, right))
                Case "=" : Return Operators.CompareObjectEqual(left, right, False)
                Case "<>" : Return Operators.CompareObjectNotEqual(left, right, False)
                Case "<" : Return Operators.CompareObjectLess(left, right, False)
                Case ">" : Return Operators.CompareObjectGreater(left, right, False)
                Case "<=" : Return Operators.CompareObjectLessEqual(left, right, False)
                Case ">=" : Return Operators.CompareObjectGreaterEqual(left, right, False)
                Case "is" : Return left Is right
                Case "and" : Return Operators.AndObject(If(left, 0), If(right, 0))
                Case "or" : Return Operators.OrObject(If(left, 0), If(right, 0))
                Case "xor" : Return Operators.XorObject(If(left, 0), If(right, 0))
                Case "eqv" : Return Operators.NotObject(Operators.XorObject(If(left, 0), If(right, 0)))
                Case "imp" : Return Operators.OrObject(Operators.NotObject(If(left, 0)), If(right, 0))
            End Select
            Throw New VBScriptError(5, "Invalid procedure call or argument", 0, 0, String.Empty, False)
        End Function

        Private Shared Function Index(target As Object, args As Object()) As Object
            If args.Length = 0 Then Return target
            If TypeOf target Is Array Then
                Return DirectCast(target, Array).GetValue(args.Select(Function(a) Conversions.ToInteger(a)).ToArray())
            End If
            Return NewLateBinding.LateIndexGet(target, args, Nothing)
        End Function

        ''' <summary>
        ''' A name is, in this order: a variable or argument, the current function's result, a
        ''' host object, a Function or Sub of the script, Err, or a built-in function or constant.
        ''' </summary>
        Private Function EvaluateName(name As String, args As Object(), hasArgs As Boolean, frame As Frame) As Object
            If frame.Locals IsNot Nothing AndAlso frame.Locals.ContainsKey(name) AndAlso
               Not (hasArgs AndAlso String.Equals(name, frame.Procedure.Name, StringComparison.OrdinalIgnoreCase)) Then
                Return Index(frame.Locals(name), args)
            End If
            If mobjGlobals.ContainsKey(name) Then Return Index(mobjGlobals(name), args)
            Dim objProc As Procedure = Nothing
            If mobjProcedures.TryGetValue(name, objProc) Then Return Invoke(objProc, args)
            If String.Equals(name, "Err", StringComparison.OrdinalIgnoreCase) Then Return mobjErr
            Return BuiltIn(name, args)
        End Function

        Private Function BuiltIn(name As String, a As Object()) As Object
            Select Case name.ToLowerInvariant()
                Case "true" : Return True
                Case "false" : Return False
                ' Nothing and Empty are the same value here, so IsEmpty(Nothing) is True and
                ' TypeName(Nothing) gives "Empty". In VBScript the two differ.
                Case "nothing", "empty" : Return Nothing
                Case "null" : Return DBNull.Value
                Case "vbcrlf", "vbnewline" : Return vbCrLf
                Case "vbcr" : Return vbCr
                Case "vblf" : Return vbLf
                Case "vbtab" : Return vbTab
                Case "vbnullstring" : Return String.Empty
                Case "vbbinarycompare" : Return 0
                Case "vbtextcompare" : Return 1
                Case "cstr" : Return Conversions.ToString(a(0))
                Case "cint" : Return Conversions.ToShort(a(0))
                Case "clng" : Return Conversions.ToInteger(a(0))
                Case "cdbl" : Return Conversions.ToDouble(a(0))
                Case "csng" : Return Conversions.ToSingle(a(0))
                Case "ccur" : Return Conversions.ToDecimal(a(0))
                Case "cbyte" : Return Conversions.ToByte(a(0))
                Case "cbool" : Return Conversions.ToBoolean(a(0))
                Case "cdate" : Return Conversions.ToDate(a(0))
                Case "len" : Return Conversions.ToString(a(0)).Length
                Case "left" : Return Strings.Left(Conversions.ToString(a(0)), Conversions.ToInteger(a(1)))
                Case "right" : Return Strings.Right(Conversions.ToString(a(0)), Conversions.ToInteger(a(1)))
                Case "mid"
                    If a.Length > 2 Then Return Strings.Mid(Conversions.ToString(a(0)), Conversions.ToInteger(a(1)), Conversions.ToInteger(a(2)))
                    Return Strings.Mid(Conversions.ToString(a(0)), Conversions.ToInteger(a(1)))
                Case "instr"
                    If a.Length >= 3 Then Return Strings.InStr(Conversions.ToInteger(a(0)), Conversions.ToString(a(1)), Conversions.ToString(a(2)), If(a.Length > 3 AndAlso Conversions.ToInteger(a(3)) = 1, CompareMethod.Text, CompareMethod.Binary))
                    Return Strings.InStr(Conversions.ToString(a(0)), Conversions.ToString(a(1)))
                Case "instrrev" : Return Strings.InStrRev(Conversions.ToString(a(0)), Conversions.ToString(a(1)), If(a.Length > 2, Conversions.ToInteger(a(2)), -1))
                ' The start and count arguments are ignored, so the whole string is always
                ' searched and returned. VBScript returns the text from start on and stops after
                ' count replacements.
                Case "replace" : Return Strings.Replace(Conversions.ToString(a(0)), Conversions.ToString(a(1)), Conversions.ToString(a(2)), 1, -1, If(a.Length > 5 AndAlso Conversions.ToInteger(a(5)) = 1, CompareMethod.Text, CompareMethod.Binary))
                Case "trim" : Return Conversions.ToString(a(0)).Trim(" "c)
                Case "ltrim" : Return Conversions.ToString(a(0)).TrimStart(" "c)
                Case "rtrim" : Return Conversions.ToString(a(0)).TrimEnd(" "c)
                Case "ucase" : Return Conversions.ToString(a(0)).ToUpperInvariant()
                Case "lcase" : Return Conversions.ToString(a(0)).ToLowerInvariant()
                Case "space" : Return New String(" "c, Conversions.ToInteger(a(0)))
                ' The character is taken as the first character of the argument's text, so
                ' String(3, 65) gives "666". VBScript treats a number as a character code and
                ' gives "AAA".
                Case "string" : Return New String(Conversions.ToString(a(1))(0), Conversions.ToInteger(a(0)))
                Case "strreverse" : Return StrReverse(Conversions.ToString(a(0)))
                Case "strcomp" : Return Strings.StrComp(Conversions.ToString(a(0)), Conversions.ToString(a(1)), If(a.Length > 2 AndAlso Conversions.ToInteger(a(2)) = 1, CompareMethod.Text, CompareMethod.Binary))
                ' Split("") gives a one-element array holding an empty string, where VBScript
                ' gives an empty array. The count and compare arguments are ignored.
                Case "split" : Return Conversions.ToString(a(0)).Split(New String() {If(a.Length > 1, Conversions.ToString(a(1)), " ")}, StringSplitOptions.None).Cast(Of Object).ToArray()
                Case "join" : Return String.Join(If(a.Length > 1, Conversions.ToString(a(1)), " "), DirectCast(a(0), IEnumerable).Cast(Of Object).Select(Function(o) Conversions.ToString(o)))
                Case "array" : Return a.ToArray()
                Case "ubound" : Return DirectCast(a(0), Array).GetUpperBound(If(a.Length > 1, Conversions.ToInteger(a(1)) - 1, 0))
                Case "lbound" : Return 0
                Case "isnumeric" : Return a(0) IsNot Nothing AndAlso Information.IsNumeric(a(0))
                Case "isempty" : Return a(0) Is Nothing
                Case "isnull" : Return a(0) Is DBNull.Value
                ' DateTime, Decimal, DBNull and arrays count as objects here, and Nothing does
                ' not. VBScript's IsObject is True only for object references, including Nothing.
                Case "isobject" : Return a(0) IsNot Nothing AndAlso Not a(0).GetType().IsPrimitive AndAlso Not TypeOf a(0) Is String
                Case "isarray" : Return TypeOf a(0) Is Array
                Case "isdate" : Return Information.IsDate(a(0))
                ' The result is always a Double, whereas VBScript's Abs keeps the argument's
                ' subtype.
                Case "abs" : Return Math.Abs(Conversions.ToDouble(a(0)))
                ' A whole result within Integer range comes back as Integer. VBScript's Int keeps
                ' the argument's subtype, giving a Double for a Double.
                Case "int" : Return NumberValue(Math.Floor(Conversions.ToDouble(a(0))))
                Case "fix" : Return NumberValue(Math.Truncate(Conversions.ToDouble(a(0))))
                Case "round" : Return Math.Round(Conversions.ToDouble(a(0)), If(a.Length > 1, Conversions.ToInteger(a(1)), 0), MidpointRounding.ToEven)
                Case "sqr" : Return Math.Sqrt(Conversions.ToDouble(a(0)))
                Case "sgn" : Return Math.Sign(Conversions.ToDouble(a(0)))
                Case "exp" : Return Math.Exp(Conversions.ToDouble(a(0)))
                Case "log" : Return Math.Log(Conversions.ToDouble(a(0)))
                ' Chr is treated as ChrW, so codes 128 to 255 give Unicode characters rather than
                ' the ANSI code page's characters that VBScript's Chr gives.
                Case "chr", "chrw" : Return ChrW(Conversions.ToInteger(a(0))).ToString()
                Case "asc", "ascw" : Return AscW(Conversions.ToString(a(0)))
                Case "hex" : Return Conversion.Hex(a(0))
                Case "oct" : Return Conversion.Oct(a(0))
                Case "now" : Return DateTime.Now
                Case "date" : Return DateTime.Today
                Case "time" : Return New DateTime(1899, 12, 30).Add(DateTime.Now.TimeOfDay)
                Case "timer" : Return DateTime.Now.TimeOfDay.TotalSeconds
                Case "year" : Return Conversions.ToDate(a(0)).Year
                Case "month" : Return Conversions.ToDate(a(0)).Month
                Case "day" : Return Conversions.ToDate(a(0)).Day
                Case "hour" : Return Conversions.ToDate(a(0)).Hour
                Case "minute" : Return Conversions.ToDate(a(0)).Minute
                Case "second" : Return Conversions.ToDate(a(0)).Second
                ' The firstdayofweek argument is ignored, so Sunday is always 1.
                Case "weekday" : Return CInt(Conversions.ToDate(a(0)).DayOfWeek) + 1
                Case "dateserial" : Return New DateTime(Conversions.ToInteger(a(0)), 1, 1).AddMonths(Conversions.ToInteger(a(1)) - 1).AddDays(Conversions.ToInteger(a(2)) - 1)
                Case "dateadd" : Return DateAndTime.DateAdd(Conversions.ToString(a(0)), Conversions.ToDouble(a(1)), Conversions.ToDate(a(2)))
                Case "datediff" : Return DateAndTime.DateDiff(Conversions.ToString(a(0)), Conversions.ToDate(a(1)), Conversions.ToDate(a(2)))
                Case "formatnumber" : Return Conversions.ToDouble(a(0)).ToString("N" & If(a.Length > 1 AndAlso a(1) IsNot Type.Missing, Conversions.ToInteger(a(1)), 2), CultureInfo.CurrentCulture)
                Case "formatpercent" : Return (Conversions.ToDouble(a(0)) * 100).ToString("N" & If(a.Length > 1 AndAlso a(1) IsNot Type.Missing, Conversions.ToInteger(a(1)), 2), CultureInfo.CurrentCulture) & "%"
                Case "typename" : Return If(a(0) Is Nothing, "Empty", If(a(0) Is DBNull.Value, "Null", Information.TypeName(a(0))))
                ' VarType(Nothing) gives 9 (Object) here, where VBScript gives 0 for Empty.
                Case "vartype" : Return CInt(Information.VarType(a(0)))
                ' The argument is ignored. VBScript's Rnd repeats the last number for 0 and
                ' reseeds for a negative argument.
                Case "rnd" : Return mobjRandom.NextDouble()
                Case "randomize"
                    ' Any seed argument is ignored and a new time-seeded generator is made, so no
                    ' sequence can be repeated.
                    mobjRandom = New Random()
                    Return Nothing
                Case "eval" : Return Eval(Conversions.ToString(a(0)))
                Case "createobject", "getobject"
                    ' No COM object is ever created; these calls always raise error 429, unlike
                    ' VBScript.
                    Throw New VBScriptError(429, "ActiveX component can't create object", 0, 0, String.Empty, False)
            End Select
            ' An undeclared variable (Option Explicit is not enforced) is Empty.
            If a.Length = 0 Then Return Nothing
            Throw New VBScriptError(13, "Type mismatch: '" & name & "'", 0, 0, String.Empty, False)
        End Function

#End Region

    End Class

End Namespace
