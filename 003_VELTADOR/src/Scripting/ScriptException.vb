Namespace Global.ITS.Scripting
    ''' <summary>
    ''' A compile or run-time error raised by a script run through ScriptEngine: the error number,
    ''' its description, the 1-based line and column in the script and the text of that line.
    ''' Source names the engine and the kind of error, as the scripting engines report it.
    ''' </summary>
    <Serializable>
    Public Class ScriptException
        Inherits Exception

        Public Sub New(number As Integer, source As String, description As String, line As Integer, column As Integer, text As String, innerException As Exception)
            MyBase.New(description, innerException)
            Me.Number = number
            Me.Source = source
            Me.Description = description
            Me.Line = line
            Me.Column = column
            Me.Text = text
        End Sub

        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Description As String
        Public ReadOnly Property Line As Integer
        Public ReadOnly Property Column As Integer
        Public ReadOnly Property Text As String

        ''' <summary>
        ''' The text of the 1-based line of code, or "" when there is no such line.
        ''' </summary>
        Friend Shared Function LineText(code As String, line As Integer) As String
            If code Is Nothing OrElse line < 1 Then
                Return String.Empty
            End If
            Dim lines As String() = code.Replace(vbCrLf, vbLf).Split(ControlChars.Lf, ControlChars.Cr)
            Return If(line <= lines.Length, lines(line - 1), String.Empty)
        End Function
    End Class
End Namespace
