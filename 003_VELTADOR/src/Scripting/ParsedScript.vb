Namespace Global.ITS.Scripting
    ''' <summary>
    ''' Script code that ScriptEngine.Parse has loaded and run; CallMethod calls one of the
    ''' functions it defines.
    ''' </summary>
    Public Class ParsedScript
        Private ReadOnly mobjEngine As ScriptEngine
        Private ReadOnly mstrCode As String

        Friend Sub New(engine As ScriptEngine, code As String)
            mobjEngine = engine
            mstrCode = code
        End Sub

        ''' <summary>
        ''' Calls the script function <paramref name="name"/> with the arguments and returns its
        ''' result as a CLR value (Nothing when the function returns nothing).
        ''' </summary>
        Public Function CallMethod(name As String, ParamArray args As Object()) As Object
            Return mobjEngine.CallFunction(mstrCode, name, args)
        End Function
    End Class

    ''' <summary>
    ''' The name CMD.6 gives the parsed script; the same type as ParsedScript.
    ''' </summary>
    Public Class Script
        Inherits ParsedScript

        Friend Sub New(engine As ScriptEngine, code As String)
            MyBase.New(engine, code)
        End Sub
    End Class
End Namespace
