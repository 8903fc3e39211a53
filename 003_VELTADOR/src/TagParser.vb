Imports System.Text

Namespace Global.ITS.TagParsing

    ''' <summary>
    ''' Receives the events of a TagParser run: BeginDocument, then BeginTag / EndTag for each tag
    ''' named in TagsToParse (end tags arrive as "/NAME") and Characters for everything else,
    ''' passed on verbatim, then EndDocument.
    ''' </summary>
    Public Interface ITagHandler
        ''' <summary>
        ''' Start calls this once, before any other event of the run.
        ''' </summary>
        Sub BeginDocument()
        ''' <summary>
        ''' strTagname is the name as written in the data, and strHTML is the raw markup from "&lt;"
        ''' through "&gt;". The parser's Attribute members describe this tag only while this call
        ''' runs.
        ''' </summary>
        Sub BeginTag(ByVal strTagname As String, ByVal strHTML As String)
        ''' <summary>
        ''' The name is "/" plus the name as written, so "&lt;/p&gt;" arrives as "/p". No attributes
        ''' are read for end tags.
        ''' </summary>
        Sub EndTag(ByVal strTagname As String, ByVal strHTML As String)
        ''' <summary>
        ''' Consecutive text, including unreported tags and comments, arrives joined in one call.
        ''' FlushText never sends an empty string.
        ''' </summary>
        Sub Characters(ByVal strCharacters As String)
        ''' <summary>
        ''' Sent after the last text is flushed and after the attribute lists are cleared.
        ''' </summary>
        Sub EndDocument()
        ''' <summary>Set by the parser when the handler is assigned; handlers set TagsToParse here.</summary>
        WriteOnly Property TagParserReference() As TagParser
    End Interface

    ''' <summary>
    ''' Streaming HTML scan over ParseData. Tags whose names are in TagsToParse (a comma list of
    ''' opening names, matched without regard to case; an empty list means every tag) go to the
    ''' handler's BeginTag / EndTag with their raw markup; all other text, other tags and comments
    ''' included, goes to Characters unchanged. The content of SCRIPT and STYLE is passed as text up
    ''' to its closing tag. While BeginTag runs, the attributes of that tag are read through
    ''' AttributeCount, AttributeName, AttributeValue, AttributeHTML and AttributePresent
    ''' (indexes from 1).
    ''' </summary>
    Public Class TagParser

        ''' <summary>
        ''' Start calls the handler without checking it, so a handler must be assigned before Start
        ''' runs.
        ''' </summary>
        Private mobjTagHandler As ITagHandler
        Private mstrParseData As String
        Private mstrTagsToParse As String = String.Empty
        ''' <summary>
        ''' The TagsToParse setter replaces this set each time it runs. An empty set means every tag
        ''' is reported.
        ''' </summary>
        Private mobjTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' These three lists run in parallel, one index per attribute. ReadAttributes fills them
        ''' only for reported start tags, so during an EndTag they still hold the last start tag's
        ''' attributes.
        ''' </summary>
        Private ReadOnly mobjNames As New List(Of String)
        Private ReadOnly mobjValues As New List(Of String)
        Private ReadOnly mobjHTML As New List(Of String)

        Public Property TagHandler() As ITagHandler
            Get
                Return mobjTagHandler
            End Get
            Set(ByVal Value As ITagHandler)
                mobjTagHandler = Value
                ' The back-reference lets the handler set TagsToParse and read the attributes of
                ' the current tag from inside BeginTag.
                If Value IsNot Nothing Then Value.TagParserReference = Me
            End Set
        End Property

        Public Property ParseData() As String
            Get
                Return mstrParseData
            End Get
            Set(ByVal Value As String)
                mstrParseData = Value
            End Set
        End Property

        Public Property TagsToParse() As String
            Get
                Return mstrTagsToParse
            End Get
            Set(ByVal Value As String)
                ' Nothing is stored as an empty string, so the Split below always has a string to
                ' work on.
                mstrTagsToParse = If(Value, String.Empty)
                mobjTags = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' For " b, I ,,span" this gives {"b", "I", "span"}. Blank entries are dropped, and
                ' later duplicates differing only in case are ignored by the set.
                For Each strName As String In mstrTagsToParse.Split(","c)
                    If strName.Trim.Length > 0 Then mobjTags.Add(strName.Trim)
                Next
            End Set
        End Property

#Region " Attributes of the current tag "

        Public ReadOnly Property AttributeCount() As Integer
            Get
                Return mobjNames.Count
            End Get
        End Property

        ''' <summary>
        ''' The index is 1-based. 0, or a value above AttributeCount, makes the List indexer throw.
        ''' </summary>
        Public Function AttributeName(ByVal intIndex As Integer) As String
            Return mobjNames(intIndex - 1)
        End Function

        Public Function AttributeValue(ByVal intIndex As Integer) As String
            Return mobjValues(intIndex - 1)
        End Function

        ''' <summary>
        ''' Looks up the first attribute with that name, ignoring case. A missing attribute gives
        ''' "", the same as one written without a value; AttributePresent tells the two apart.
        ''' </summary>
        Public Function AttributeValue(ByVal strName As String) As String
            Dim intIndex As Integer = IndexOfAttribute(strName)
            If intIndex < 0 Then Return String.Empty
            Return mobjValues(intIndex)
        End Function

        ''' <summary>
        ''' The raw markup of the attribute, from its name through its value and closing quote, e.g.
        ''' `title = "a b"`.
        ''' </summary>
        Public Function AttributeHTML(ByVal intIndex As Integer) As String
            Return mobjHTML(intIndex - 1)
        End Function

        Public Function AttributeHTML(ByVal strName As String) As String
            Dim intIndex As Integer = IndexOfAttribute(strName)
            If intIndex < 0 Then Return String.Empty
            Return mobjHTML(intIndex)
        End Function

        Public Function AttributePresent(ByVal strName As String) As Boolean
            Return IndexOfAttribute(strName) >= 0
        End Function

        ''' <summary>
        ''' Returns a 0-based index, unlike the 1-based public accessors.
        ''' </summary>
        Private Function IndexOfAttribute(ByVal strName As String) As Integer
            For intIndex As Integer = 0 To mobjNames.Count - 1
                If String.Equals(mobjNames(intIndex), strName, StringComparison.OrdinalIgnoreCase) Then Return intIndex
            Next
            Return -1
        End Function

#End Region

        ''' <summary>Scans ParseData from start to end, raising the handler's events.</summary>
        Public Sub Start()
            ' A Nothing ParseData scans as empty, so the handler gets only BeginDocument and
            ' EndDocument.
            Dim strData As String = If(mstrParseData, String.Empty)
            Dim sbText As New StringBuilder
            Dim intPos As Integer = 0
            Dim intLength As Integer = strData.Length

            mobjTagHandler.BeginDocument()
            While intPos < intLength
                ' Text before the next "<" is buffered rather than sent. It is flushed only before
                ' a reported tag or at the end.
                Dim intLt As Integer = strData.IndexOf("<"c, intPos)
                If intLt < 0 Then
                    sbText.Append(strData, intPos, intLength - intPos)
                    Exit While
                End If
                sbText.Append(strData, intPos, intLt - intPos)
                intPos = intLt

                ' Comments are text, whatever they hold.
                If String.CompareOrdinal(strData, intPos, "<!--", 0, 4) = 0 Then
                    ' A comment with no "-->" runs as text to the end of the data.
                    Dim intEnd As Integer = strData.IndexOf("-->", intPos + 4, StringComparison.Ordinal)
                    intEnd = If(intEnd < 0, intLength, intEnd + 3)
                    sbText.Append(strData, intPos, intEnd - intPos)
                    intPos = intEnd
                    Continue While
                End If

                Dim blnEndTag As Boolean = intPos + 1 < intLength AndAlso strData(intPos + 1) = "/"c
                Dim intNameStart As Integer = intPos + If(blnEndTag, 2, 1)
                Dim intNameEnd As Integer = intNameStart
                ' A name must start with a letter. "<!DOCTYPE", "< p" and "<1" fail here, so only
                ' their "<" is emitted and the rest is scanned again as ordinary text.
                If intNameEnd < intLength AndAlso Char.IsLetter(strData(intNameEnd)) Then
                    While intNameEnd < intLength AndAlso IsNameChar(strData(intNameEnd))
                        intNameEnd += 1
                    End While
                End If
                ' FindTagEnd starts just after the name, so quoted attribute values containing ">"
                ' do not end the tag.
                Dim intClose As Integer = If(intNameEnd > intNameStart, FindTagEnd(strData, intNameEnd), -1)
                ' When no ">" comes before another "<" or the end of the data, the text after this
                ' "<" is rescanned rather than dropped, so the markup still reaches Characters
                ' verbatim.
                If intClose < 0 Then
                    ' Not a tag: a lone "<" or markup left open at the end of the data.
                    sbText.Append("<"c)
                    intPos += 1
                    Continue While
                End If

                Dim strName As String = strData.Substring(intNameStart, intNameEnd - intNameStart)
                Dim strHTML As String = strData.Substring(intPos, intClose + 1 - intPos)
                intPos = intClose + 1
                ' With TagsToParse "p", both "<P>" and "</p>" are reported, because the set
                ' ignores case.
                Dim blnReport As Boolean = mobjTags.Count = 0 OrElse mobjTags.Contains(strName)

                If blnReport Then
                    ' Flushing first keeps Characters and BeginTag/EndTag in document order.
                    FlushText(sbText)
                    If blnEndTag Then
                        mobjTagHandler.EndTag("/" & strName, strHTML)
                    Else
                        ' Attributes are parsed from just after the name up to the ">" at
                        ' intClose.
                        ReadAttributes(strData, intNameEnd, intClose)
                        mobjTagHandler.BeginTag(strName, strHTML)
                    End If
                Else
                    sbText.Append(strHTML)
                End If

                ' Script and style bodies are text up to their own closing tag.
                If Not blnEndTag AndAlso Not strHTML.EndsWith("/>", StringComparison.Ordinal) AndAlso
                   (strName.Equals("SCRIPT", StringComparison.OrdinalIgnoreCase) OrElse strName.Equals("STYLE", StringComparison.OrdinalIgnoreCase)) Then
                    ' This runs whether or not the tag was reported. For "<script>if (a<b)
                    ' x()</script>", the text "if (a<b) x()" is buffered and the scan resumes at
                    ' "</script>", which is handled as a normal end tag. A script tag with no
                    ' closing tag makes the rest of the data text.
                    Dim intEnd As Integer = strData.IndexOf("</" & strName, intPos, StringComparison.OrdinalIgnoreCase)
                    If intEnd < 0 Then intEnd = intLength
                    sbText.Append(strData, intPos, intEnd - intPos)
                    intPos = intEnd
                End If
            End While
            ' Text after the last reported tag is sent here.
            FlushText(sbText)
            ' Clearing the lists means the attribute accessors report no attributes once the run
            ' has ended.
            mobjNames.Clear()
            mobjValues.Clear()
            mobjHTML.Clear()
            mobjTagHandler.EndDocument()
        End Sub

        Private Sub FlushText(ByVal sbText As StringBuilder)
            If sbText.Length > 0 Then
                ' Setting Length to 0 empties the builder so it can be reused for the next stretch
                ' of text.
                mobjTagHandler.Characters(sbText.ToString)
                sbText.Length = 0
            End If
        End Sub

        Private Shared Function IsNameChar(ByVal chrValue As Char) As Boolean
            ' ":" and "." count as name characters, so "<o:p>" has the name "o:p".
            Return Char.IsLetterOrDigit(chrValue) OrElse chrValue = "-"c OrElse chrValue = "_"c OrElse chrValue = ":"c OrElse chrValue = "."c
        End Function

        ''' <summary>Index of the "&gt;" that ends the tag, skipping quoted values; -1 when there is none.</summary>
        Private Shared Function FindTagEnd(ByVal strData As String, ByVal intPos As Integer) As Integer
            ' Nothing as a Char is ChrW(0), which stands for "not inside a quoted value".
            Dim chrQuote As Char = Nothing
            For intIndex As Integer = intPos To strData.Length - 1
                Dim chrValue As Char = strData(intIndex)
                ' Inside a quoted value, "<" and ">" are ignored until the same quote character
                ' appears again.
                If chrQuote <> Nothing Then
                    If chrValue = chrQuote Then chrQuote = Nothing
                ElseIf chrValue = """"c OrElse chrValue = "'"c Then
                    ' A quote opens a value only right after "=" (spaces allowed between).
                    Dim intBack As Integer = intIndex - 1
                    ' The walk back stops at intPos, so it never looks before the first character
                    ' after the tag name.
                    While intBack > intPos AndAlso Char.IsWhiteSpace(strData(intBack))
                        intBack -= 1
                    End While
                    ' For `<a title=">">` the first ">" is skipped as part of a value. For `<b
                    ' it's>` the apostrophe does not follow "=", so it opens no value.
                    If strData(intBack) = "="c Then chrQuote = chrValue
                ElseIf chrValue = ">"c Then
                    Return intIndex
                ElseIf chrValue = "<"c Then
                    ' A "<" outside quotes means this tag was never closed. For "<p <b>" the first
                    ' "<" becomes text and "<b>" is then parsed as a tag.
                    Return -1
                End If
            Next
            Return -1
        End Function

        ''' <summary>Fills the attribute lists from the markup between the tag name and its "&gt;".</summary>
        Private Sub ReadAttributes(ByVal strData As String, ByVal intPos As Integer, ByVal intClose As Integer)
            ' Clearing first means no attribute from an earlier tag is left in the lists.
            mobjNames.Clear()
            mobjValues.Clear()
            mobjHTML.Clear()
            While intPos < intClose
                Dim chrValue As Char = strData(intPos)
                ' The "/" of a self-closing "/>" is skipped here and never becomes an attribute.
                If Char.IsWhiteSpace(chrValue) OrElse chrValue = "/"c Then
                    intPos += 1
                    Continue While
                End If
                Dim intStart As Integer = intPos
                ' A name ends at whitespace, at "=", or at a "/" that sits right before ">".
                While intPos < intClose AndAlso Not Char.IsWhiteSpace(strData(intPos)) AndAlso strData(intPos) <> "="c AndAlso
                      Not (strData(intPos) = "/"c AndAlso intPos + 1 = intClose)
                    intPos += 1
                End While
                Dim strName As String = strData.Substring(intStart, intPos - intStart)
                Dim strValue As String = String.Empty
                Dim intAfterName As Integer = intPos
                While intPos < intClose AndAlso Char.IsWhiteSpace(strData(intPos))
                    intPos += 1
                End While
                ' Without "=", the value is "" and intPos returns to just after the name, so the
                ' attribute's HTML excludes the spaces that follow it.
                If intPos < intClose AndAlso strData(intPos) = "="c Then
                    intPos += 1
                    While intPos < intClose AndAlso Char.IsWhiteSpace(strData(intPos))
                        intPos += 1
                    End While
                    If intPos < intClose AndAlso (strData(intPos) = """"c OrElse strData(intPos) = "'"c) Then
                        ' A value with no closing quote before ">" is cut off at intClose.
                        Dim intEnd As Integer = strData.IndexOf(strData(intPos), intPos + 1)
                        If intEnd < 0 OrElse intEnd > intClose Then intEnd = intClose
                        strValue = strData.Substring(intPos + 1, intEnd - intPos - 1)
                        intPos = Math.Min(intEnd + 1, intClose)
                    Else
                        Dim intValueStart As Integer = intPos
                        ' An unquoted value ends only at whitespace or ">", so in `<img src=x/>`
                        ' the value is "x/".
                        While intPos < intClose AndAlso Not Char.IsWhiteSpace(strData(intPos))
                            intPos += 1
                        End While
                        strValue = strData.Substring(intValueStart, intPos - intValueStart)
                    End If
                Else
                    intPos = intAfterName
                End If
                ' A stray "=" with no name, as in `<p =x>`, consumes its value but adds no
                ' attribute.
                If strName.Length > 0 Then
                    mobjNames.Add(strName)
                    mobjValues.Add(strValue)
                    ' The recorded HTML spans from the start of the name to where parsing of the
                    ' attribute stopped.
                    mobjHTML.Add(strData.Substring(intStart, intPos - intStart))
                End If
            End While
        End Sub

    End Class

End Namespace
