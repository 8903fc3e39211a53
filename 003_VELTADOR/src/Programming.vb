Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Turns the code a candidate typed into a Programming item into the list of choices it holds,
''' so that MultiKeyExpression keys can score it like a selection.
''' </summary>
Public Class Programming

    ''' <summary>
    ''' Returns the AnswerValue of every Choice whose Text is in the answer, comma separated in
    ''' choice order. Both are compared without comments and with runs of white space made one
    ''' space; TSQL, SQL and VB compare without case. For example, with choices A "SELECT *" and
    ''' B "WHERE id = 1", the TSQL answer "select  *  from t -- all" gives "A".
    ''' </summary>
    Public Function ParseAnswer(answer As String, choiceNodes As XmlNodeList, Optional language As String = "TSQL") As String
        Dim blnIgnoreCase As Boolean = IsCaseInsensitive(language)
        Dim strAnswer As String = Normalize(If(answer, String.Empty), language, blnIgnoreCase)
        Dim lstFound As New List(Of String)

        If choiceNodes IsNot Nothing Then
            For Each objChoice As XmlElement In choiceNodes
                Dim objText As XmlNode = objChoice.SelectSingleNode("Text")
                Dim strChoice As String = Normalize(If(objText IsNot Nothing, objText.InnerText, objChoice.InnerText), language, blnIgnoreCase)
                If strChoice.Length > 0 AndAlso strAnswer.IndexOf(strChoice, StringComparison.Ordinal) >= 0 Then
                    lstFound.Add(objChoice.GetAttribute("AnswerValue"))
                End If
            Next
        End If

        Return String.Join(",", lstFound)
    End Function

    Private Shared Function IsCaseInsensitive(language As String) As Boolean
        Select Case If(language, String.Empty).ToUpperInvariant()
            Case "TSQL", "SQL", "PLSQL", "VB", "VBNET", "VBSCRIPT"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Drops the language's comments and collapses white space.
    ''' </summary>
    Private Shared Function Normalize(code As String, language As String, ignoreCase As Boolean) As String
        Dim strCode As String = code
        Select Case If(language, String.Empty).ToUpperInvariant()
            Case "TSQL", "SQL", "PLSQL"
                strCode = Regex.Replace(strCode, "/\*.*?\*/|--[^\r\n]*", " ", RegexOptions.Singleline)
            Case "VB", "VBNET", "VBSCRIPT"
                strCode = Regex.Replace(strCode, "'[^\r\n]*", " ")
            Case Else
                strCode = Regex.Replace(strCode, "/\*.*?\*/|//[^\r\n]*", " ", RegexOptions.Singleline)
        End Select
        strCode = Regex.Replace(strCode, "\s+", " ").Trim()
        Return If(ignoreCase, strCode.ToUpperInvariant(), strCode)
    End Function

End Class
