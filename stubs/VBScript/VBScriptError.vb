' Stand-in for the Windows VBScript engine (vbscript.dll), which cannot be had here: the error
' that VBScriptEngine raises for a script that does not parse or fails while it runs.
Namespace VBScript
    <Serializable>
    Public Class VBScriptError
        Inherits Exception

        Public Sub New(number As Integer, description As String, line As Integer, column As Integer, text As String, isCompileError As Boolean, Optional innerException As Exception = Nothing)
            MyBase.New(description, innerException)
            Me.Number = number
            Me.Description = description
            Me.Line = line
            Me.Column = column
            Me.Text = text
            Me.IsCompileError = isCompileError
        End Sub

        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Description As String
        Public ReadOnly Property Line As Integer
        Public ReadOnly Property Column As Integer
        Public ReadOnly Property Text As String
        Public ReadOnly Property IsCompileError As Boolean
    End Class
End Namespace
