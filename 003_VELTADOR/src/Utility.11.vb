Imports VELTADOR.Storage

Partial Module Utility

    Friend Function InternalParseITSProtocol(ByVal strItemSrc As String, _
                                             ByVal Language As String, _
                                             ByVal ProgramID As Long, _
                                             ByVal FormID As Long, _
                                             ByVal StorageObject As IStorage, _
                                             ByRef HasSecuredLinks As Boolean, _
                                             ByVal containerVersion As String, _
                                             ByVal cachingKey As String) As String

        ' A Nothing source comes straight back; an empty one falls through the loop and returns an
        ' empty string.
        If strItemSrc Is Nothing Then Return strItemSrc

        Dim sb As New Text.StringBuilder(strItemSrc)

        Dim ProtocolCharBuffer As Text.StringBuilder = Nothing
        Dim VELTADORIdentifier As String = Nothing
        Dim VELTADORDescriptor As String = Nothing
        Dim VELTADORParams As String = Nothing
        Dim strProtocolChars() As Char = "its://".ToCharArray()
        Dim ProtocolSeekPhase As Boolean = False
        Dim iProtocolBufferStart As Integer
        Dim i As Integer = 0
        Dim iCurrentCharIndex As Integer = 0
        Dim iBreakChar As Char = " "c
        Dim bCheckReplacement As Boolean
        Dim NewUrl As String

        ' The caching security level is read once, so StorageObject must not be Nothing even when
        ' the markup holds no links.
        Dim enuCachingSecurity As IStorage.EnumCachingSecurity = StorageObject.CachingSecurity

        While i < sb.Length
            ' A link ends at the quote or ')' recorded as iBreakChar when it was opened that way,
            ' otherwise at whitespace or ')'; '?' and '&' always end it, and so does the last
            ' character of the string.
            If ProtocolSeekPhase Then
                If (bCheckReplacement AndAlso sb(i) = iBreakChar) OrElse _
                   (Not bCheckReplacement AndAlso _
                    (Char.IsWhiteSpace(sb(i)) OrElse _
                     sb(i) = ")"c)) OrElse _
                    sb(i) = "?"c OrElse _
                    sb(i) = "&"c _
                    OrElse i = sb.Length - 1 Then
                    ' Only the end-of-string case arrives here on a non-terminator, so that final
                    ' character still belongs to the link name.
                    If Not ((bCheckReplacement AndAlso sb(i) = iBreakChar) OrElse _
                            (Not bCheckReplacement AndAlso _
                             (Char.IsWhiteSpace(sb(i)) OrElse _
                              sb(i) = ")"c)) OrElse _
                             sb(i) = "?"c OrElse _
                             sb(i) = "&"c) Then
                        ProtocolCharBuffer.Append(sb(i))
                    End If

                    Dim mediafilename As String = ProtocolCharBuffer.ToString()

                    If mediafilename.Trim.Length > 0 Then

                        ' The identifier, descriptor and parameter parts used below come from
                        ' SplitURID; only the parameter part decides between a media URL and a
                        ' veltador.aspx request.
                        VELTADORUtility.SplitURID(mediafilename, _
                            VELTADORIdentifier, _
                            VELTADORDescriptor, _
                            VELTADORParams)

                        Dim bPrintFlag As Boolean = False
                        ' Without parameters the link names a media file; with parameters it
                        ' becomes an veltador.aspx request.
                        If String.IsNullOrWhiteSpace(VELTADORParams) Then
                            ' Checking if the image belongs to Workshop
                            If Not mediafilename.Replace("\"c, "/"c).StartsWith("Workshop/", StringComparison.Ordinal) Then
                                ' Outside the Workshop folder the flag comes from the storage
                                ' object's media attribute lookup for this file and language;
                                ' Workshop paths, compared after turning backslashes into slashes,
                                ' are treated as flagged.
                                StorageObject.GetMediaAttribute(mediafilename, Language, bPrintFlag)
                            Else
                                bPrintFlag = True
                            End If

                            ' Three outcomes: flagged media or Unsecure caching gets a complete
                            ' URL with the program id filled in; levels other than High keep the
                            ' %querystringdata% placeholder; High keeps it and also wraps the
                            ' descriptor in a %securedlink ...% marker.
                            If bPrintFlag OrElse _
                               enuCachingSecurity = IStorage.EnumCachingSecurity.Unsecure Then

                                ' The placeholder is passed in and then replaced by the program id
                                ' plus &AUC=1, so ProgramID 42 yields 42&AUC=1 wherever
                                ' GetMediaUrl put the placeholder.
                                NewUrl = StorageObject.GetMediaUrl(Language, _
                                                "%querystringdata%", _
                                                VELTADORIdentifier, _
                                                FormID, containerVersion, cachingKey) _
                                                .Replace("%querystringdata%", _
                                                ProgramID.ToString & "&AUC=1")

                                ' URLs starting with file, in any case, get the descriptor
                                ' HTML-attribute-encoded instead of URL-encoded; the next branch
                                ' makes the same choice.
                                If Not NewUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                                    NewUrl += Web.HttpUtility.UrlEncode(VELTADORDescriptor)
                                Else
                                    NewUrl += Web.HttpUtility.HtmlAttributeEncode(VELTADORDescriptor)
                                End If
                            ElseIf enuCachingSecurity <> IStorage.EnumCachingSecurity.High Then
                                ' Same URL as above, but the %querystringdata% placeholder stays
                                ' in the returned markup.
                                NewUrl = StorageObject.GetMediaUrl(Language, _
                                                "%querystringdata%", _
                                                VELTADORIdentifier, _
                                                FormID, containerVersion, cachingKey)
                                If Not NewUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                                    NewUrl += Web.HttpUtility.UrlEncode(VELTADORDescriptor)
                                Else
                                    NewUrl += Web.HttpUtility.HtmlAttributeEncode(VELTADORDescriptor)
                                End If
                            Else
                                ' Here the descriptor goes into the marker raw rather than
                                ' encoded, and HasSecuredLinks is set only to True, so the
                                ' caller's initial value survives when no secured link occurs.
                                NewUrl = StorageObject.GetMediaUrl(Language, _
                                                "%querystringdata%", _
                                                VELTADORIdentifier, _
                                                FormID, containerVersion, cachingKey) + "%securedlink " + VELTADORDescriptor + "%"

                                ' Set the flag that this container has secured links..
                                HasSecuredLinks = True
                            End If
                        Else
                            ' Requesting for a User Object..
                            NewUrl = String.Format("{0}?{1}&data=%querystringdata%&language={2}&urid={3}/{4}", "veltador.aspx", VELTADORParams, Language, VELTADORIdentifier, VELTADORDescriptor)
                        End If
                    Else
                        NewUrl = ""
                    End If

                    ' When the loop stopped on a real terminator, i stays on it so the terminator
                    ' is kept; in the end-of-string case i moves one past so the last character is
                    ' removed with the link.
                    If Not ((bCheckReplacement AndAlso sb(i) = iBreakChar) OrElse _
                            (Not bCheckReplacement AndAlso _
                             (Char.IsWhiteSpace(sb(i)) OrElse _
                              sb(i) = ")"c)) OrElse _
                             sb(i) = "?"c OrElse _
                             sb(i) = "&"c) Then
                        i += 1
                    End If

                    sb.Remove(iProtocolBufferStart, i - iProtocolBufferStart)
                    sb.Insert(iProtocolBufferStart, NewUrl)
                    i += NewUrl.Length - (i - iProtocolBufferStart)

                    ProtocolSeekPhase = False
                Else
                    ProtocolCharBuffer.Append(sb(i))
                End If
            Else
                If sb(i) = strProtocolChars(iCurrentCharIndex) Then
                    iCurrentCharIndex += 1
                    If iCurrentCharIndex = strProtocolChars.Length Then
                        iProtocolBufferStart = i - 5

                        ' WARNING :: We want to know if the its:// found is followed or occurs inside
                        ' a pair of quotes of parenthesis.
                        Dim possibleDelimiter As Integer = iProtocolBufferStart - 1
                        ' The character before the link picks the terminator. A double or single
                        ' quote makes that quote the only break character besides '?' and '&', so
                        ' spaces inside a quoted link are kept. '(' makes ')' the break character,
                        ' and anything else uses whitespace or ')'.
                        If possibleDelimiter >= 0 AndAlso (sb((possibleDelimiter)) = """"c OrElse sb(possibleDelimiter) = "'"c) Then
                            iBreakChar = sb(possibleDelimiter)
                            bCheckReplacement = True
                        Else
                            ' Added support to check for pervious char to be "(" meaning the only breaking character
                            ' that should be used is ")", where as for normal access, the breaking characters are
                            ' space, new line and tabs.
                            If possibleDelimiter >= 0 AndAlso (sb((possibleDelimiter)) = "("c) Then
                                iBreakChar = ")"c
                                bCheckReplacement = True
                            Else
                                bCheckReplacement = False
                            End If
                        End If

                        ' Each link gets a fresh buffer, and the match counter is reset for the
                        ' next search.
                        ProtocolCharBuffer = New Text.StringBuilder()
                        ProtocolSeekPhase = True
                        iCurrentCharIndex = 0
                    End If
                Else
                    If iCurrentCharIndex > 0 Then iCurrentCharIndex = 0
                End If
            End If
            i += 1
        End While

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Inserts value right after the '&gt;' closing the first &lt;head tag, found
    ''' case-insensitively; with no &lt;head, or no '&gt;' after it, value goes at the very start.
    ''' For '&lt;html&gt;&lt;head&gt;' and value X the result is '&lt;html&gt;&lt;head&gt;X'.
    ''' </summary>
    Public Function AddToStartOfHtmlHead(ByVal html As String, ByVal value As String) As String
        Dim builder As New Text.StringBuilder(html)
        Dim _startingIndex As Integer = html.IndexOf("<head", StringComparison.OrdinalIgnoreCase)
        If _startingIndex >= 0 Then
            _startingIndex = html.IndexOf(">", _startingIndex, StringComparison.Ordinal)
        End If

        If _startingIndex = -1 Then
            _startingIndex = 0
        Else
            _startingIndex += 1
        End If

        builder.Insert(_startingIndex, value)

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Puts script before the first &lt;script tag anywhere in the document, which may be in the
    ''' body. Otherwise it goes right after the opening head tag, adding an empty head, or a whole
    ''' html and head wrapper, when none exists.
    ''' </summary>
    Public Function AddAsFirstScriptInHead(ByVal html As String, ByVal script As String) As String
        Dim builder As New Text.StringBuilder(html)
        Dim _startingIndex As Integer = html.IndexOf("<script", StringComparison.OrdinalIgnoreCase)
        If _startingIndex = -1 Then
            _startingIndex = html.IndexOf("<head", StringComparison.OrdinalIgnoreCase)
            If _startingIndex >= 0 Then _startingIndex = html.IndexOf(">", _startingIndex, StringComparison.Ordinal)
            ' If the head section is missing!
            If _startingIndex = -1 Then
                _startingIndex = html.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
                If _startingIndex = -1 Then
                    builder = New Text.StringBuilder(String.Format("<html><head></head>{0}</html>", html))
                    ' 12 is the length of '<html><head>', so the script lands inside the new head.
                    _startingIndex = 12
                Else
                    _startingIndex = html.IndexOf(">", _startingIndex, StringComparison.Ordinal)
                    If _startingIndex >= 0 Then
                        _startingIndex += 1
                        builder.Insert(_startingIndex, "<head></head>")
                        ' After '<head></head>' is inserted at the old index, adding 6, the length
                        ' of '<head>', points between the two tags.
                        _startingIndex += 6
                    Else
                        ' An <html without a following '>' gets the script at the very start, with
                        ' no head added.
                        _startingIndex = 0
                    End If
                End If
            Else
                _startingIndex += 1
            End If
        End If
        builder.Insert(_startingIndex, script)

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Suppresses the JavaScript Errors present in the Html Content.
    ''' </summary>
    ''' <param name="html">String containing the Html Content from which JavaScript Errors should be suppressed.</param>
    ''' <returns>String containing the Html Content with the Error Suppression Script is added in the Header section..</returns>
    ''' <remarks>This function will add an error supression script right before first occurance of the opening Script tag
    ''' or before the closing  head tag, in cases where the html does not contain any script tag.</remarks>
    Public Function SuppressErrors(ByVal html As String) As String

        Dim _builder As New Text.StringBuilder(html)
        Dim _scriptBuilder As New Text.StringBuilder()
        Dim _startingIndex As Integer
        Dim _lengthAdded As Integer = 0

        ' Enclose the script in a  <script></script> pair
        ' and insert into the html.

        _startingIndex = html.IndexOf("<script", StringComparison.OrdinalIgnoreCase)
        ' If there are no scripts at all then insert the error suppression script before the closing HEAD tag
        If _startingIndex = -1 _
         Then _startingIndex = html.IndexOf("</head", StringComparison.OrdinalIgnoreCase)

        ' When the markup has neither <script nor </head, the html comes back unchanged.
        If _startingIndex >= 0 Then
            Dim _scriptIndex As Integer = _startingIndex

            With _scriptBuilder
                .Append("<script>")
                .Append(NewLine)
                .Append("function stopError() {")
                .Append(NewLine)
                .Append("return true;")
                .Append(NewLine)
                .Append("}")
                .Append(NewLine)
                .Append("window.onerror = stopError;")
                .Append(NewLine)
                .Append("</script>")

                ' The added length is kept because the second insertion point is searched in the
                ' original html, not in the builder.
                _lengthAdded = .Length
                _builder.Insert(_startingIndex, _scriptBuilder.ToString())
            End With

            ' Insert call to the suppresserror script at the very end of the html
            _startingIndex = html.IndexOf("</head", StringComparison.OrdinalIgnoreCase)
            ' If there are no head tag then insert the script before the closing BODY tag
            If _startingIndex = -1 _
             Then _startingIndex = html.IndexOf("</body", StringComparison.OrdinalIgnoreCase)

            If _startingIndex >= 0 Then
                ' Indices come from the original string, so a point at or after the first
                ' insertion shifts by its length: a block of length 80 inserted at 6 moves a
                ' </head found at 40 to 120. Re-assigning window.onerror there, after the page's
                ' head scripts, overrides any handler they set.
                If _startingIndex >= _scriptIndex Then _startingIndex += _lengthAdded
                _builder.Insert(_startingIndex, NewLine + "<script>window.onerror=stopError;</script>" + NewLine)
            Else
                ' Without </head or </body the re-assignment is appended at the end of the html.
                _builder.Append(NewLine)
                _builder.Append("<script>window.onerror=stopError;</script>")
            End If
        End If

        Return _builder.ToString
    End Function

    ''' <summary>
    ''' Only Nothing and the empty string fall back; whitespace such as ' ' is returned as given.
    ''' </summary>
    Public Function DefaultIfNullOrEmpty(ByVal originalString As String, ByVal defaultString As String) As String
        If Not String.IsNullOrEmpty(originalString) Then
            DefaultIfNullOrEmpty = originalString
        Else
            DefaultIfNullOrEmpty = defaultString
        End If
    End Function

    ''' <summary>
    ''' Computes and returns the SHA256 Code of the given string.
    ''' </summary>
    ''' <param name="key"> String that is to be hashed.</param>
    ''' <param name="url">String that is combined with the key before hashing.</param>
    ''' <returns>A string that represents the SHA256 code of the actual string.</returns>
    ''' <remarks></remarks>
    Friend Function GetSHA256Code(ByVal key As String, ByVal url As String) As String

        ' The url comes first, joined to the key with '|', and the text is UTF-8 encoded, so
        ' GetSHA256Code(k, u) hashes u|k and swapping the arguments gives a different code.
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(url + "|" + key)
        Dim SHA256 = New Security.Cryptography.SHA256Managed()
        Dim hash = SHA256.ComputeHash(bytes)
        ' The 32-byte digest becomes 64 lowercase hex characters.
        Return GetAsHexaDecimal(hash)

    End Function

    ''' <summary>
    ''' Converts a byte array to Hexa Decimal string.
    ''' </summary>
    ''' <param name="bytes">Array of bytes to be converted.</param>
    ''' <returns>String that represents the actual array of bytes converted to Hexadecimal string.</returns>
    ''' <remarks></remarks>
    Public Function GetAsHexaDecimal(ByVal bytes() As Byte) As String
        Dim retV As New System.Text.StringBuilder()

        ' The format pads each byte to width 2 with a space, which Replace turns into 0, so 10
        ' becomes '0a' and 255 'ff'; an empty array gives an empty string.
        Dim max As Integer = bytes.Length - 1
        For i As Integer = 0 To max
            ' 1. Format each byte in bytes array from decimal to hexadecimal equivalent.
            ' 2. Append it to the string builder.
            retV.Append(String.Format("{0,2:x}", bytes(i)).Replace(" ", "0"))
        Next

        Return retV.ToString()
    End Function

    ''' <summary>
    ''' Looks for a Prompt child of the root element whose Identifier attribute equals the given
    ''' identifier and returns its text; with no document or no match the default is returned.
    ''' </summary>
    Friend Function GetVELTADORPrompt(ByVal identfier As String, ByVal defaultValue As String, ByVal promptsXml As Xml.XmlDocument) As String
        If promptsXml IsNot Nothing Then
            Dim node As Xml.XmlElement = promptsXml.DocumentElement.SelectSingleNode("Prompt[@Identifier=""" + identfier + """]")
            If node IsNot Nothing Then
                Return node.InnerText
            End If
        End If

        Return defaultValue
    End Function

    ''' <summary>
    ''' Writes a title attribute, with a leading space, into the builder rather than an alt
    ''' attribute. Text over 20 characters is cut to its first 20, trimmed and followed by a
    ''' keyboard hint prompt, so 25 characters keep 20. Null or empty alt text appends nothing.
    ''' </summary>
    Public Sub AppendAltTextTag(ByVal imageBuilder As Text.StringBuilder, ByVal altText As String, ByVal userAgent As String, ByVal promptsXml As Xml.XmlDocument)
        If Not String.IsNullOrEmpty(altText) Then
            Dim modifiedAltText As String
            modifiedAltText = altText
            'Adding the shortcut key informations following the first 20 characters of alt text.
            'The displaying limit of 20 characters was fixed in UI1.
            If modifiedAltText.Length > 20 Then
                ' The case-sensitive Macintosh test picks the Command-key hint over the Ctrl-key
                ' hint; userAgent must be non-null once the text is longer than 20 characters.
                If userAgent.IndexOf("Macintosh", StringComparison.Ordinal) >= 0 Then
                    modifiedAltText = modifiedAltText.Substring(0, 20).Trim() + GetVELTADORPrompt("img-macaltkeys", "... Press Command + Shift + A to see the remaining description.", promptsXml)
                Else
                    modifiedAltText = modifiedAltText.Substring(0, 20).Trim() + GetVELTADORPrompt("img-altkeys", "... Press Ctrl + Shift + A to see the remaining description.", promptsXml)
                End If
            End If

            ' The final text, hint included, is attribute-encoded before it is quoted.
            imageBuilder.Append(" title=""")
            imageBuilder.Append(Web.HttpUtility.HtmlAttributeEncode(modifiedAltText))
            imageBuilder.Append("""")
        End If

    End Sub

    ''' <summary>
    ''' Returns a script tag whose src carries a ?dtm= stamp from the file's last write time, so
    ''' browsers fetch it again after the file changes; tags are memoised in the ASP.NET cache.
    ''' </summary>
    Public Function CreateDynamicScriptTag(ByVal scriptPath As String, Optional ByVal ignoreCache As Boolean = False) As String
        Dim cache As Web.Caching.Cache = VELTADORUtility.GetCache(False)
        Dim cacheKey As String = Nothing
        Dim cacheValue As String = Nothing
        Dim value As Object
        Dim html As New System.Text.StringBuilder()
        Dim createdAt As Date
        Dim fileName As String = String.Empty

        cacheKey = Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString() + "_" + scriptPath.Replace("/", "_")

        ' ignoreCache skips only the read; the freshly built tag is still written back below.
        If cache IsNot Nothing AndAlso Not ignoreCache Then
            value = cache.Item(cacheKey)
            If value IsNot Nothing Then
                html.Append(Convert.ToString(value))
            End If
        End If

        If html.Length = 0 Then
            cacheValue = String.Empty
            createdAt = DateTime.UtcNow

            ' Outside an HTTP request no file path is resolved and the stamp is the current UTC
            ' time.
            If Web.HttpContext.Current IsNot Nothing Then
                fileName = IO.Path.Combine(Web.HttpRuntime.AppDomainAppPath, scriptPath.Replace("/", IO.Path.DirectorySeparatorChar))

                createdAt = My.Computer.FileSystem.GetFileInfo(fileName).LastWriteTimeUtc
            End If

            With html
                .Append("<script src=""")
                .Append(scriptPath)
                .Append("?dtm=")
                .Append(createdAt.ToBinary)
                ' A failed load pushes the path onto the page's vFailedScripts array, which has to
                ' exist before this tag runs.
                .Append(""" onerror=""vFailedScripts.push('")
                .Append(scriptPath)
                .Append("');""></script>")
            End With

            ' The entry drops out when the script file or the assembly file changes, or after the
            ' sliding expiration, given in milliseconds.
            If cache IsNot Nothing Then cache.Insert(cacheKey, html.ToString(), _
                                                     New Web.Caching.CacheDependency(New String() {fileName, VELTADORUtility.GetAssemblyLocation(Nothing)}), _
                                                     Web.Caching.Cache.NoAbsoluteExpiration, _
                                                     TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
        End If

        Return html.ToString

    End Function

    ''' <summary>
    ''' Builds one inline script that registers a numeral.js locale for each comma-separated
    ''' language code, then declares vAllowedKeyCodes, the sorted distinct key codes of the
    ''' separators used. Empty entries are dropped; an empty list yields only the wrapper and an
    ''' empty array.
    ''' </summary>
    Public Function CreateNumericFormatScript(ByVal languageFormats As String) As String
        Dim html As New System.Text.StringBuilder()
        Dim formats As String() = languageFormats.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim formatKeyCodes As Integer() = New Integer() {}
        Dim cultureInfo As Globalization.CultureInfo
        Dim keyCodes As Integer()
        Dim bFirstElementSet As Boolean = False

        ' The wrapper reaches numeral through AMD define, CommonJS require or the global numeral
        ' object, whichever exists.
        html.Append("<script>(function(global,factory){if(typeof define==='function'&&define.amd){define(['numeral'],factory)}else if(typeof module==='object'&&module.exports){factory(require('./numeral'))}else{factory(global.numeral)}}(this,function(numeral){")
        For Each item As String In formats
            cultureInfo = GetCultureInfoByThreeLetterWindowsLanguageName(item)
            html.Append("(function(){numeral.register('locale','")
            html.Append(item)
            html.Append("',{delimiters:{thousands:'")

            ' An apostrophe is escaped for the single-quoted JavaScript string, and ordinary and
            ' no-break spaces (32 and 160) are both written as a plain space.
            Select Case cultureInfo.NumberFormat.CurrencyGroupSeparator
                Case "'"
                    html.Append("\'")
                Case Convert.ToChar(32), Convert.ToChar(160)
                    html.Append(" ")
                Case Else
                    html.Append(cultureInfo.NumberFormat.CurrencyGroupSeparator)
            End Select
            html.Append("',decimal:'")

            If Not cultureInfo.NumberFormat.CurrencyDecimalSeparator.Equals("'", StringComparison.Ordinal) Then
                html.Append(cultureInfo.NumberFormat.CurrencyDecimalSeparator)
            Else
                html.Append("\'")
            End If

            ' Abbreviations are blanked and ordinal returns '.'; the currency symbol is written
            ' without escaping.
            html.Append("'},abbreviations:{thousand:'',million:'',billion:'',trillion:''},ordinal:function(number){return'.'},currency:{symbol:'")
            html.Append(cultureInfo.NumberFormat.CurrencySymbol)
            html.Append("'}})})();")

            keyCodes = Nothing

            ' Each listed separator maps to the browser key codes of the keys that type it, such
            ' as 188 for a comma and both 110 (keypad) and 190 for a period; Union drops
            ' duplicates, so group ',' with decimal '.' adds 188, 110 and 190.
            Select Case cultureInfo.NumberFormat.CurrencyGroupSeparator
                Case Convert.ToChar(160), Convert.ToChar(32)
                    keyCodes = New Integer() {32}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case ","
                    keyCodes = New Integer() {188}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "."
                    keyCodes = New Integer() {110, 190}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "`"
                    keyCodes = New Integer() {192}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "'"
                    keyCodes = New Integer() {222}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
            End Select
            Select Case cultureInfo.NumberFormat.CurrencyDecimalSeparator
                Case ","
                    keyCodes = New Integer() {188}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "."
                    keyCodes = New Integer() {110, 190}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "/"
                    keyCodes = New Integer() {111, 191}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "`"
                    keyCodes = New Integer() {192}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
                Case "$"
                    keyCodes = New Integer() {52}
                    formatKeyCodes = formatKeyCodes.Union(keyCodes).ToArray
            End Select
        Next

        ' Sorting makes the output independent of culture order; {188, 110, 190} prints as
        ' 110,188,190.
        System.Array.Sort(Of Integer)(formatKeyCodes)
        html.Append("}));")

        html.Append("var vAllowedKeyCodes = new Array(")
        bFirstElementSet = False
        For Each keyCode As Integer In formatKeyCodes
            If bFirstElementSet Then
                html.Append(",")
            Else
                bFirstElementSet = True
            End If
            html.Append(keyCode)
        Next
        html.Append(");")
        html.Append("</script>")

        Return html.ToString()
    End Function

    ''' <summary>
    ''' Works like CreateDynamicScriptTag but emits a stylesheet link with an optional media
    ''' attribute, using the same key scheme of assembly version plus path.
    ''' </summary>
    Public Function CreateDynamicCSSTag(ByVal cssPath As String, Optional ByVal ignoreCache As Boolean = False, Optional ByVal media As String = "") As String
        Dim cache As Web.Caching.Cache = VELTADORUtility.GetCache(False)
        Dim cacheKey As String = Nothing
        Dim cacheValue As String = Nothing
        Dim value As Object
        Dim html As New System.Text.StringBuilder()
        Dim createdAt As Date
        Dim fileName As String = String.Empty

        cacheKey = Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString() + "_" + cssPath.Replace("/", "_")

        If cache IsNot Nothing AndAlso Not ignoreCache Then
            value = cache.Item(cacheKey)
            If value IsNot Nothing Then
                html.Append(Convert.ToString(value))
            End If
        End If

        If html.Length = 0 Then
            cacheValue = String.Empty
            createdAt = DateTime.UtcNow

            If Web.HttpContext.Current IsNot Nothing Then
                fileName = IO.Path.Combine(Web.HttpRuntime.AppDomainAppPath, cssPath.Replace("/", IO.Path.DirectorySeparatorChar))

                createdAt = My.Computer.FileSystem.GetFileInfo(fileName).LastWriteTimeUtc
            End If

            With html
                .Append("<link rel=""stylesheet"" type=""text/css"" href=""")
                .Append(cssPath)
                .Append("?dtm=")
                .Append(createdAt.ToBinary)
                .Append("""")

                ' A non-empty media value is written verbatim inside quotes.
                If Not String.IsNullOrEmpty(media) Then
                    .Append(" media=""")
                    .Append(media)
                    .Append("""")
                End If

                .Append(" />")
            End With

            If cache IsNot Nothing Then cache.Insert(cacheKey, html.ToString(), _
                                                     New Web.Caching.CacheDependency(New String() {fileName, VELTADORUtility.GetAssemblyLocation(Nothing)}), _
                                                     Web.Caching.Cache.NoAbsoluteExpiration, _
                                                     TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
        End If

        Return html.ToString
    End Function

    ''' <summary>
    ''' The Static array is filled once, and each call returns a new String built from it.
    ''' </summary>
    Friend Function GEK() As String
        Static _char() As Char = "REPLACE_WITH_ENCRYPTION_KEY".ToCharArray()
        Return New String(_char)
    End Function

    ''' <summary>
    ''' Holds the flags of known, cacheable test options.
    ''' </summary>
    ''' <returns></returns>
    Friend Function CacheableTestOptionFlags() As Long
        ' Used as a bit mask: GetConditionalHtmlCacheKeys ANDs the test options with it, so only
        ' these bits affect the cache key.
        Return 108081993012216608L
    End Function

    ''' <summary>
    ''' Joins non-empty parts with '_' in a fixed order: UI style, masked test options, mobile
    ''' device name, MOBILE, ITSAPP, then QO, OVR, DM and CT, each followed by its number; zeros are
    ''' skipped. Style Kiosk with queryOptions 5, all else zero and no mobile match, gives
    ''' Kiosk_QO5. Reordering changes every key.
    ''' </summary>
    Friend Function GetConditionalHtmlCacheKeys(ByVal testOptions As Long, ByVal uiStyle As String, ByVal userAgent As String, _
        ByVal queryOptions As Long, ByVal testOverrides As Long, ByVal deliveryModes As Long, ByVal configuredTools As Long) As String
        Dim sCacheData As New System.Text.StringBuilder()
        Dim mobileDevice As String = GetMobileDevice(userAgent)
        ' Add UI style first (if there isn't one it's either not web, or a default web view (not iPhone))
        If (uiStyle IsNot Nothing AndAlso String.Compare(uiStyle, "Default", StringComparison.OrdinalIgnoreCase) <> 0) Then
            ' A null style, or 'Default' in any case, adds nothing.
            sCacheData.Append(uiStyle)
        End If

        Dim displayOptions As Long = testOptions And CacheableTestOptionFlags()
        If (displayOptions <> 0) Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append(displayOptions)
        End If

        If Not String.IsNullOrEmpty(mobileDevice) Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append(mobileDevice)
        End If

        ' Add mobile (ITS App Version or "regular" mobile site -- they use the same HTML)
        If IsMobileDevice(userAgent) Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("MOBILE")
        End If

        If IsITSMobile(userAgent) Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("ITSAPP")
        End If

        If queryOptions <> 0 Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("QO")
            sCacheData.Append(queryOptions)
        End If

        If testOverrides <> 0 Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("OVR")
            sCacheData.Append(testOverrides)
        End If

        If deliveryModes <> 0 Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("DM")
            sCacheData.Append(deliveryModes)
        End If

        If configuredTools <> 0 Then
            If (sCacheData.Length > 0) Then sCacheData.Append("_")
            sCacheData.Append("CT")
            sCacheData.Append(configuredTools)
        End If

        ' With nothing to add, the key is an empty string.
        Return sCacheData.ToString()

    End Function

    ''' <summary>
    ''' Builds an xml list of the items that carry a "Diff" attribute and saves it for the given result.
    ''' </summary>
    ''' <param name="storageObject"></param>
    ''' <param name="resultId"></param>
    ''' <param name="itemList"></param>
    Public Sub SaveExamineeItems(ByVal storageObject As IStorage, ByVal resultId As Long, ByVal itemList As Xml.XmlNodeList)
        ' Writes each element with a non-empty Diff attribute as an Item with ResourceID from Key,
        ' Correct (default 0) and Answer from ans, in single-quoted attributes. The storage object
        ' is called only when at least one item qualified.
        Dim itemNode As Xml.XmlElement = Nothing
        Dim xmlBuilder As System.Text.StringBuilder = Nothing
        Dim itemEnumerator As System.Collections.IEnumerator = Nothing
        Dim hasData As Boolean = False

        ' Insert the XML data
        xmlBuilder = New System.Text.StringBuilder("<Items>")
        itemEnumerator = itemList.GetEnumerator()
        While itemEnumerator.MoveNext()
            ' Each node is cast to XmlElement, so the list must hold only elements.
            itemNode = CType(itemEnumerator.Current, Xml.XmlElement)

            If Not String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(itemNode, "Diff", "")) Then
                With xmlBuilder
                    .Append("<Item ")
                    .Append("ResourceID='")
                    ' SecurityElement.Escape also escapes apostrophes, so values cannot break out
                    ' of the single-quoted attributes.
                    .Append(System.Security.SecurityElement.Escape(VELTADORUtility.GetAttributeValue(itemNode, "Key", "")))
                    .Append("' Correct='")
                    .Append(System.Security.SecurityElement.Escape(VELTADORUtility.GetAttributeValue(itemNode, "Correct", "0")))
                    .Append("' Answer='")
                    .Append(System.Security.SecurityElement.Escape(VELTADORUtility.GetAttributeValue(itemNode, "ans", "")))
                    .Append("' />")
                End With
                hasData = True
            End If
        End While

        ' The closing tag is added only when saving, so a list with no Diff items writes nothing.
        If hasData Then
            xmlBuilder.Append("</Items>")
            storageObject.SaveExamineeItems(resultId, xmlBuilder.ToString())
        End If

    End Sub

    ''' <summary>
    ''' Gets the given string builder, optionally appends a specified delimiter and finally appends a specified string to the content inside the StringBuilder.
    ''' </summary>
    ''' <param name="StringBuilderString"></param>
    ''' <param name="StringToAppend"></param>
    ''' <param name="Delimiter"></param>
    ''' <remarks>Use this method to combine strings, preventting duplicate delimiters</remarks>
    Public Sub AppendToStringBuilderWithDelimiter(ByVal StringBuilderString As System.Text.StringBuilder, ByVal StringToAppend As String, ByVal Delimiter As String)
        ' The delimiter goes in only when the builder already has text, so appending a and b with
        ' ',' to an empty builder gives a,b; an empty string still adds a delimiter after existing
        ' text.
        If StringBuilderString.Length > 0 Then StringBuilderString.Append(Delimiter)
        StringBuilderString.Append(StringToAppend)
    End Sub

End Module
