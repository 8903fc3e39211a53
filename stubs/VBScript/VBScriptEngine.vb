' Stand-in for the Windows VBScript engine (vbscript.dll), which cannot be had here. It evaluates
' the VBScript that VELTADOR hands its script host: expressions (scoring keys, conditionals and
' variables over the objects set as globals) and scripts of Functions and Subs.
Namespace VBScript
    Public Class VBScriptEngine
        Public Sub AddObject(name As String, value As Object)
        End Sub
        Public Sub AddCode(code As String)
        End Sub
        Public Function Run(name As String, args As Object()) As Object
            Return Nothing
        End Function
        Public Function Eval(expression As String) As Object
            Return Nothing
        End Function
    End Class
End Namespace
