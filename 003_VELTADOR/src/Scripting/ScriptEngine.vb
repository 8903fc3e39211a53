Imports Jint
Imports Jint.Runtime.Interop

Namespace Global.ITS.Scripting
    ''' <summary>
    ''' The script host of VELTADOR. It runs content scripts in the language the content names:
    ''' JScript ("javascript", "jscript") on Jint, VBScript ("vbscript") on the VBScript stand-in
    ''' (stubs/VBScript). Objects handed in with SetGlobalItem are reached from script by name, and
    ''' their members case-insensitively, as the COM-visible objects were under Active Scripting.
    ''' Any error raised while a script runs comes back as a ScriptException.
    ''' </summary>
    Public Class ScriptEngine
        Implements IDisposable

        Private mobjJScript As Engine
        Private mobjVBScript As VBScript.VBScriptEngine
        Private mstrSource As String

        Public Sub New(language As String)
            Select Case If(language, String.Empty).Trim().ToLowerInvariant()
                Case "javascript", "jscript", "ecmascript"
                    mstrSource = "Microsoft JScript"
                    mobjJScript = New Engine(Sub(options) options.Interop.TypeResolver = New TypeResolver With {
                        .MemberNameComparer = StringComparer.OrdinalIgnoreCase,
                        .MemberFilter = Function(member) Not IsPropertyWithParameters(member),
                        .MemberNameCreator = AddressOf MemberNames})
                Case "vbscript"
                    mstrSource = "Microsoft VBScript"
                    mobjVBScript = New VBScript.VBScriptEngine()
                Case Else
                    Throw New ScriptException(429, "ITS.Scripting", "Unknown script language: " & language, 0, 0, String.Empty, Nothing)
            End Select
        End Sub

        ''' <summary>
        ''' Properties with parameters (an Item's default Properties(name), ScriptVariables.Report(key))
        ''' are left out of Jint's member lookup, which would otherwise try such an indexer before
        ''' the named members. Script calls them like functions through their getters, as JScript
        ''' called such properties of COM objects.
        ''' </summary>
        Private Shared Function IsPropertyWithParameters(member As Reflection.MemberInfo) As Boolean
            Return TypeOf member Is Reflection.PropertyInfo AndAlso DirectCast(member, Reflection.PropertyInfo).GetIndexParameters().Length > 0
        End Function

        Private Shared Iterator Function MemberNames(member As Reflection.MemberInfo) As IEnumerable(Of String)
            Yield member.Name
            Dim objMethod As Reflection.MethodInfo = TryCast(member, Reflection.MethodInfo)
            If objMethod IsNot Nothing AndAlso objMethod.IsSpecialName AndAlso objMethod.Name.StartsWith("get_", StringComparison.Ordinal) AndAlso objMethod.GetParameters().Length > 0 Then
                Yield objMethod.Name.Substring(4)
            End If
        End Function

        ''' <summary>
        ''' Makes <paramref name="value"/> a global of the script under <paramref name="name"/>.
        ''' </summary>
        Public Sub SetGlobalItem(name As String, value As Object)
            If mobjJScript IsNot Nothing Then
                mobjJScript.SetValue(name, value)
            Else
                mobjVBScript.AddObject(name, value)
            End If
        End Sub

        ''' <summary>
        ''' Loads the code and runs its global statements; its functions can then be called.
        ''' </summary>
        Public Function Parse(code As String) As Script
            Run(code, Function()
                          If mobjJScript IsNot Nothing Then
                              Dim objPrepared As Prepared(Of Acornima.Ast.Script) = Engine.PrepareScript(code)
                              mobjJScript.Execute(objPrepared)
                          Else
                              mobjVBScript.AddCode(code)
                          End If
                          Return Nothing
                      End Function)
            Return New Script(Me, code)
        End Function

        ''' <summary>
        ''' Evaluates an expression and returns its value.
        ''' </summary>
        Public Function Eval(expression As String) As Object
            Return Run(expression, Function()
                                       If mobjJScript IsNot Nothing Then
                                           Return mobjJScript.Evaluate(expression).ToObject()
                                       End If
                                       Return mobjVBScript.Eval(expression)
                                   End Function)
        End Function

        Friend Function CallFunction(code As String, name As String, args As Object()) As Object
            Return Run(code, Function()
                                 If mobjJScript IsNot Nothing Then
                                     Return mobjJScript.Invoke(name, If(args, New Object() {})).ToObject()
                                 End If
                                 Return mobjVBScript.Run(name, If(args, New Object() {}))
                             End Function)
        End Function

        ''' <summary>
        ''' Runs a step of the script and turns its errors into a ScriptException.
        ''' </summary>
        Private Function Run(code As String, work As Func(Of Object)) As Object
            Try
                Return work()
            Catch ex As ScriptException
                Throw
            Catch ex As VBScript.VBScriptError
                Throw New ScriptException(ex.Number, mstrSource & If(ex.IsCompileError, " compilation error", " runtime error"), ex.Description, ex.Line, ex.Column, ex.Text, ex)
            Catch ex As Exception
                Dim objParseError As Exception = ex
                While objParseError IsNot Nothing AndAlso Not TypeOf objParseError Is Acornima.ParseErrorException
                    objParseError = objParseError.InnerException
                End While
                If objParseError IsNot Nothing Then
                    With DirectCast(objParseError, Acornima.ParseErrorException)
                        Throw New ScriptException(.HResult, mstrSource & " compilation error", .Description, .LineNumber, .Column, ScriptException.LineText(code, .LineNumber), ex)
                    End With
                End If
                Dim objLocation As Acornima.SourceLocation
                Dim intLine As Integer = 0
                Dim intColumn As Integer = 0
                If JintException.TryGetJavaScriptLocation(ex, objLocation) Then
                    intLine = objLocation.Start.Line
                    intColumn = objLocation.Start.Column
                End If
                Dim objInner As Exception = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Throw New ScriptException(objInner.HResult, mstrSource & " runtime error", objInner.Message, intLine, intColumn, ScriptException.LineText(code, intLine), ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mobjJScript IsNot Nothing Then
                mobjJScript.Dispose()
                mobjJScript = Nothing
            End If
            mobjVBScript = Nothing
        End Sub
    End Class
End Namespace
