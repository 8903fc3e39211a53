Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Turns the web addresses written in rationale text into links that go through an outside
''' page (TagHandler, for a result with EXURL).
''' </summary>
Friend Module LinkExtension

    ' Whole anchors and other tags are kept as they are; only addresses in the text are linked.
    Private ReadOnly mobjPattern As New Regex("(<a\b[^>]*>.*?</a>)|(<[^>]*>)|((?:https?|ftp)://[^\s<>""']+|www\.[^\s<>""']+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' Each address in text becomes a link to urlPrefix followed by the encoded address, opened
    ''' in target (no target attribute when target is empty).
    ''' </summary>
    Public Function Linkify(ByVal text As String, ByVal target As String, ByVal urlPrefix As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        Return mobjPattern.Replace(text,
            Function(m As Match)
                If Not m.Groups(3).Success Then Return m.Value
                Dim strLink As New System.Text.StringBuilder("<a href=""")
                strLink.Append(HttpUtility.HtmlAttributeEncode(urlPrefix & PublicUtility.JavascriptEncodeURI(m.Value)))
                If Not String.IsNullOrEmpty(target) Then
                    strLink.Append(""" target=""")
                    strLink.Append(HttpUtility.HtmlAttributeEncode(target))
                End If
                strLink.Append(""">")
                strLink.Append(m.Value)
                strLink.Append("</a>")
                Return strLink.ToString()
            End Function)
    End Function

End Module
