Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities

''' <summary>
''' Shared entry points for the test delivery code. The encoding, content-type and random-option
''' helpers pass straight through to Utility, while the language conversions and the XML
''' property readers are implemented here.
''' </summary>
Public Class PublicUtility
    ''' <summary>
    ''' 	Determines whether or not the string represents an integer or real number.
    ''' </summary>
    ''' <param name="stringToCheck">string to check</param>
    ''' <param name="numericCulture">
    '''  CultureInfo to use in conversion, thereby determining the 
    '''  numeric format (IFormatProvider used for conversion by default)
    ''' </param>
    Public Shared Function IsStringNumeric(stringToCheck As String, Optional numericCulture As CultureInfo = Nothing) As Boolean
        Return Utility.IsStringNumeric(stringToCheck, numericCulture)
    End Function

    ''' <summary>
    ''' 	Returns true if the string is a date (DateTime)
    ''' </summary>
    ''' <param name="stringToCheck">string to check</param>
    ''' <param name="dateCulture">CultureInfo to use in conversion (CultureInfo used by default)</param>
    ''' <remarks>The "en" culture handles dates in the "mm/dd/yyyy" format</remarks>
    Public Shared Function IsStringDate(stringToCheck As String, Optional dateCulture As CultureInfo = Nothing) As Boolean
        Return Utility.IsStringDate(stringToCheck, dateCulture)
    End Function

    ''' <summary>
    ''' The JavaScript encodeURI function.
    ''' </summary>
    ''' <param name="unencodedString">String containing reserved, unreserved and number sign characters.</param>
    ''' <returns>String where reserved and unreserved characters remain 
    ''' the same, and character sequences that could represent previously encoded
    ''' reserved or unreserved characters are encoded</returns>
    ''' <remarks>Number sign characters are not escaped</remarks>
    Public Shared Function JavascriptEncodeURI(unencodedString As String) As String
        Return Utility.EncodeURI(unencodedString)
    End Function

    ''' <summary>
    ''' Inverse of the JavaScript encodeURI function
    ''' </summary>
    ''' <param name="encodedString">String containing reserved, unreserved and numbers sign character sequences.</param>
    ''' <returns>String where Javascript-style escape sequences have been decoded</returns>
    Public Shared Function JavascriptDecodeURI(encodedString As String) As String
        Return Utility.DecodeURI(encodedString)
    End Function

    ''' <summary>
    ''' Encodes the argument for use in the URL path as per the official JavaScript 
    ''' encodeURIComponent function.
    ''' </summary>
    ''' <param name="unencodedString">Unencoded string to encode.</param>
    ''' <returns>String where reserved and unreserved characters remain 
    ''' the same, and character sequences that could represent previously encoded
    ''' reserved or unreserved characters are encoded</returns>
    ''' <remarks>Number sign characters are escaped</remarks>
    Public Shared Function JavascriptEncodeURIComponent(unencodedString As String) As String
        Return Utility.EncodeURIComponent(unencodedString)
    End Function

    ''' <summary>
    ''' Inverse of the JavaScript encodeURIComponent function
    ''' </summary>
    ''' <param name="encodedString">String containing reserved, unreserved and number sign character sequences.</param>
    ''' <returns>String where Javascript-style escape sequences have been decoded</returns>
    Public Shared Function JavascriptDecodeURIComponent(encodedString As String) As String
        Return Utility.DecodeURIComponent(encodedString)
    End Function

    ''' <summary>
    ''' The JavaScript escape function
    ''' </summary>
    ''' <param name="unescapedString">String containing characters needing escape sequences.</param>
    ''' <returns>String where single-byte characters are replaced with their escape
    ''' sequence and double byte characters are encoded using %uXXXX syntax.</returns>
    Public Shared Function JavascriptEscape(unescapedString As String) As String
        Return Utility.Escape(unescapedString)
    End Function

    ''' <summary>
    ''' The JavaScript unescape function.
    ''' </summary>
    ''' <param name="escapedString">The script-encoded string to be decoded.</param>
    ''' <returns>String where Javascript escape sequences have been decoded to their 
    ''' equivalent ANSI or Unicode character.</returns>
    Public Shared Function JavascriptUnescape(escapedString As String) As String
        Return Utility.Unescape(escapedString)
    End Function

    ''' <summary>
    ''' Returns the media type (also know as MIME type and content type) based on the filename extension.
    ''' </summary>
    ''' <param name="filenameOrExtension">The file name or just the extension whose content type is desired.</param>
    ''' <returns>The content type of the file.</returns>
    Public Shared Function GetContentType(filenameOrExtension As String) As String
        Return Utility.GetContentType(filenameOrExtension)
    End Function

    ''' <summary>
    ''' Takes a response xml and converts it to the appropriate
    '''	random option response given the random option order.
    ''' </summary>
    ''' <param name="currentResponse">The non-randomized response xml.</param>
    ''' <param name="randomOptionOrder">Comma delimited string options are in now</param>
    ''' <returns>The converted response.</returns>
    Public Shared Function ConvertResponseToRandomOptionResponse(currentResponse As String, randomOptionOrder As String) As String
        Return Utility.ConvertResponseToRandomOptionResponse(currentResponse, randomOptionOrder)
    End Function

    ''' <summary>
    '''	Takes a key and converts it to the random option key.
    ''' </summary>
    ''' <param name="currentKey">key to convert</param>
    ''' <param name="randomOptionOrder">Comma delimited string representing options sequence</param>
    ''' <returns>The random option key.</returns>
    Public Shared Function ConvertKeyToRandomOptionKey(currentKey As String, randomOptionOrder As String) As String
        Return Utility.ConvertKeyToRandomOptionKey(currentKey, randomOptionOrder)
    End Function

    ''' <summary>
    ''' Converts the Three Letter Language (TLL) codes to a browser language string,
    ''' the most common of which is RFC 4646.
    ''' </summary>
    ''' <param name="name">The three letter language code.</param>
    ''' <returns>The browser (RFC 4646) style language, or the default browser language (en-US).</returns>
    Public Shared Function ConvertThreeLetterLanguageToBrowserLanguage(name As String) As String
        ' A null name throws NullReferenceException here. Only a wrong length raises
        ' ArgumentException; an unknown three-letter code falls through to the en-US default.
        If name.Length <> 3 Then
            Throw New ArgumentException("name must be three letters.")
        End If

        ' convert three letter language name to upper for comparison
        name = name.ToUpperInvariant()

        ' special cases
        Select Case name
            Case "ESP"
                Return "es-ES"
            Case "RUE"
                Return "ru-EE"
            Case "VIE"
                Return "vi-VN"
            Case Else
                Exit Select
        End Select

        ' this works on a general case, except for those languages
        ' that do not follow a purely neutral culture to specific culture
        ' correspondence, hence, the special cases above.
        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            If ci.ThreeLetterWindowsLanguageName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Dim ri As New RegionInfo(ci.LCID)
                Return ci.TwoLetterISOLanguageName + "-" + ri.TwoLetterISORegionName
            End If
        Next

        ' We have exhausted our possibilities, let's just return en-US
        Return "en-US"
    End Function

    ''' <summary>
    ''' Converts the Three Letter Language (TLL) codes to two letter ISO language name codes.
    ''' </summary>
    ''' <param name="name">The TLL name to convert</param>
    ''' <returns>The two letter ISO language name code.</returns>
    Public Shared Function ConvertThreeLetterLanguageToTwoLetterISOLanguageName(name As String) As String
        ' A null name throws NullReferenceException. An unrecognized code of the right length
        ' returns "en" rather than throwing.
        If name.Length <> 3 Then
            Throw New ArgumentException("name must be three letters.")
        End If

        ' Convert three letter language name to upper case for comparison
        name = name.ToUpperInvariant()

        ' Special cases
        Select Case name
            ' These codes are mapped directly before the culture search, matching the special
            ' cases of the browser-language conversion.
            Case "ESP"
                Return "es"
            Case "RUE"
                Return "ru"
            Case "VIE"
                Return "vi"
            Case Else
                Exit Select
        End Select

        ' The first matching specific culture decides the result, and all cultures of one
        ' language share the two-letter name.
        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            If ci.ThreeLetterWindowsLanguageName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Dim ri As New RegionInfo(ci.LCID)
                Return ci.TwoLetterISOLanguageName
            End If
        Next

        ' We have exhausted our possibilities, let's just return en
        Return "en"
    End Function

    ''' <summary>
    ''' Converts the Three Letter Language (TLL) codes to three letter ISO language name codes.
    ''' </summary>
    ''' <param name="name">The TLL name to convert</param>
    ''' <returns>The three letter ISO language name code.</returns>
    Public Shared Function ConvertThreeLetterLanguageToThreeLetterISOLanguageName(name As String) As String
        ' A null name throws NullReferenceException. An unrecognized code of the right length
        ' returns "eng" rather than throwing.
        If name.Length <> 3 Then
            Throw New ArgumentException("name must be three letters.")
        End If

        ' Convert three letter language name to upper case for comparison
        name = name.ToUpperInvariant()

        ' Special cases
        Select Case name
            ' Fixed mappings for the same three codes handled specially in the other
            ' conversions, checked before the culture search.
            Case "ESP"
                Return "spa"
            Case "RUE"
                Return "rus"
            Case "VIE"
                Return "vie"
            Case Else
                Exit Select
        End Select

        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            If ci.ThreeLetterWindowsLanguageName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Dim ri As New RegionInfo(ci.LCID)
                Return ci.ThreeLetterISOLanguageName
            End If
        Next

        ' We have exhausted our possibilities, let's just return eng
        Return "eng"
    End Function

    Public Shared Sub ProcessNavigatorProperties(propertiesXml As String, veltadorNavigator As Navigator)
        ' Only Nothing is screened here. An empty string reaches the parser, fails, and the
        ' error is passed on to the caller by the catch below.
        If propertiesXml IsNot Nothing Then
            ' Any failure, including malformed XML or an empty string, ends processing
            ' and reaches the caller. Values applied before the failing element stay on the navigator, and
            ' the later ones, including the variables, are skipped.
            Try
                Dim properties As XPathNavigator = New XPathDocument(New StringReader(propertiesXml)).CreateNavigator()
                Dim nodes As XPathNodeIterator = properties.Select("Properties")

                ' When the document element is not named Properties, the lookups below run
                ' from the document root. They then match only a document element with that
                ' exact name, so normally nothing is set.
                If nodes.MoveNext() Then
                    properties = nodes.Current
                End If

                nodes = properties.Select("TestMode")

                If nodes.MoveNext() Then
                    ' The cast does not check the value against the enum, so an undefined
                    ' number is stored as is. A non-numeric value throws and stops processing.
                    veltadorNavigator.TestMode = CType(Convert.ToInt32(nodes.Current.Value), Navigator.EnumTestMode)
                End If

                nodes = properties.Select("RemoveHideScoreReport")

                If nodes.MoveNext() Then
                    ' "0" gives False and any other integer gives True. A non-integer such as
                    ' "true" throws and stops processing of the remaining properties.
                    veltadorNavigator.RemoveHideScoreReport = Convert.ToBoolean(Convert.ToInt32(nodes.Current.Value))
                End If

                nodes = properties.Select("TestOptions")

                If nodes.MoveNext() Then
                    veltadorNavigator.TestOptions = Convert.ToInt64(nodes.Current.Value)
                End If

                nodes = properties.Select("TestOverrides")

                If nodes.MoveNext() Then
                    veltadorNavigator.TestOverrides = Convert.ToInt64(nodes.Current.Value)
                End If

                nodes = properties.Select("CustomOptions")

                If nodes.MoveNext() Then
                    veltadorNavigator.CustomOptions = Convert.ToInt64(nodes.Current.Value)
                End If

                nodes = properties.Select("ErrorURL")

                If nodes.MoveNext() Then
                    veltadorNavigator.ErrorUrl = nodes.Current.Value
                End If

                nodes = properties.Select("ResultMethodID")

                If nodes.MoveNext() Then
                    veltadorNavigator.ResultMethodID = Convert.ToInt64(nodes.Current.Value)
                End If

                nodes = properties.Select("ScoreReportOption")

                If nodes.MoveNext() Then
                    ' The score report option is written to the result XML as the SRO
                    ' attribute of its document element, not onto a navigator property.
                    VELTADORUtility.SetAttributeValue(veltadorNavigator.ResultXml.DocumentElement, "SRO", nodes.Current.Value)
                End If

                ' Process property settable variables
                ProcessPropertyVariables(properties, veltadorNavigator.ResultXml)
            Catch e As Exception
                ' Shameful Catch...
                Throw
            End Try
        End If
    End Sub

    Public Shared Sub ProcessCommandProperties(propertiesXml As String, veltadorCmd As CMD)
        ' Both Nothing and an empty string leave the command unchanged.
        If Not String.IsNullOrEmpty(propertiesXml) Then
            With veltadorCmd
                ' Properties are applied in the order below. The first parse or conversion
                ' error ends processing, and settings already applied stay on the command, so
                ' moving a block changes which settings survive bad input.
                Try
                    Dim properties As XPathNavigator = New XPathDocument(New StringReader(propertiesXml)).CreateNavigator()
                    Dim nodes As XPathNodeIterator = properties.Select("Properties")

                    If nodes.MoveNext() Then
                        properties = nodes.Current
                    End If

                    nodes = properties.Select("StartNavigation")

                    If nodes.MoveNext() Then
                        ' The integer is cast to the navigation enum without range checking.
                        .StartNavigation = CType(Convert.ToInt32(nodes.Current.Value), Navigator.EnumNavigation)
                    End If

                    nodes = properties.Select("TestMode")

                    If nodes.MoveNext() Then
                        .TestMode = CType(Convert.ToInt32(nodes.Current.Value), Navigator.EnumTestMode)
                    End If

                    nodes = properties.Select("Country")

                    If nodes.MoveNext() Then
                        .Country = nodes.Current.Value
                    End If

                    nodes = properties.Select("Region")

                    If nodes.MoveNext() Then
                        .Region = nodes.Current.Value
                    End If

                    nodes = properties.Select("City")

                    If nodes.MoveNext() Then
                        .City = nodes.Current.Value
                    End If

                    nodes = properties.Select("Postal")

                    If nodes.MoveNext() Then
                        .Postal = nodes.Current.Value
                    End If

                    nodes = properties.Select("RemoveHideScoreReport")

                    If nodes.MoveNext() Then
                        .RemoveHideScoreReport = Convert.ToBoolean(Convert.ToInt32(nodes.Current.Value))
                    End If

                    nodes = properties.Select("TestOptions")

                    If nodes.MoveNext() Then
                        .TestOptions = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("TestOverrides")

                    If nodes.MoveNext() Then
                        .TestOverrides = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("DeliveryModes")

                    If nodes.MoveNext() Then
                        .DeliveryModes = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("ConfiguredTools")

                    If nodes.MoveNext() Then
                        .ConfiguredTools = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("MediaPath")

                    If nodes.MoveNext() Then
                        .MediaUrlOverride = nodes.Current.Value
                    End If

                    nodes = properties.Select("CheckFile")

                    If nodes.MoveNext() Then
                        .MediaCheckFile = nodes.Current.Value
                    End If

                    nodes = properties.Select("CustomOptions")

                    If nodes.MoveNext() Then
                        .CustomOptions = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("CompleteURL")

                    If nodes.MoveNext() Then
                        .CompleteUrl = nodes.Current.Value
                    End If

                    nodes = properties.Select("Wireless")

                    If nodes.MoveNext() Then

                        ' Only an exact "1" means true; "true", " 1" or "01" all set False.
                        ' The same rule holds for IsSecure and IsRemoteDesktopEnabled.
                        If nodes.Current.Value.Equals("1", StringComparison.Ordinal) Then
                            .Wireless = True
                        Else
                            .Wireless = False
                        End If
                    End If

                    nodes = properties.Select("ContinueURL")

                    If nodes.MoveNext() Then
                        .ContinueUrl = nodes.Current.Value
                    End If

                    nodes = properties.Select("PauseURL")

                    If nodes.MoveNext() Then
                        .PauseUrl = nodes.Current.Value
                    End If

                    nodes = properties.Select("ErrorURL")

                    If nodes.MoveNext() Then
                        .ErrorUrl = nodes.Current.Value
                    End If

                    nodes = properties.Select("ResultMethodID")

                    If nodes.MoveNext() Then
                        .ResultMethodID = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("UserID")

                    If nodes.MoveNext() Then
                        .UserID = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("CohortID")

                    If nodes.MoveNext() Then
                        .CohortID = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("ActiveSessionID")

                    If nodes.MoveNext() Then
                        .ActiveSessionID = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("ProctorSessionName")

                    If nodes.MoveNext() Then
                        .ProctorSessionName = nodes.Current.Value
                    End If

                    nodes = properties.Select("IsSecure")

                    If nodes.MoveNext() Then

                        If nodes.Current.Value.Equals("1", StringComparison.Ordinal) Then
                            .IsSecure = True
                        Else
                            .IsSecure = False
                        End If
                    End If

                    nodes = properties.Select("IsRemoteDesktopEnabled")

                    If nodes.MoveNext() Then

                        If nodes.Current.Value.Equals("1", StringComparison.Ordinal) Then
                            .IsRemoteDesktopEnabled = True
                        Else
                            .IsRemoteDesktopEnabled = False
                        End If
                    End If

                    nodes = properties.Select("UIStyle")

                    If nodes.MoveNext() Then
                        .UIStyle = nodes.Current.Value
                    End If

                    nodes = properties.Select("Flags")

                    If nodes.MoveNext() Then
                        .Flags = Convert.ToInt64(nodes.Current.Value)
                    End If

                    nodes = properties.Select("ScoreReportOption")

                    ' This and the following blocks are skipped when the command has no
                    ' navigator. That includes Html5Strict, MetaIE, Scrambled and
                    ' QueryOptions, even though those are set on the command itself.
                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "SRO", nodes.Current.Value)
                    End If

                    nodes = properties.Select("LearningContentURL")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "LCURL", nodes.Current.Value)
                    End If

                    nodes = properties.Select("ItemStatsURL")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "ISURL", nodes.Current.Value)
                    End If

                    nodes = properties.Select("ExternalLinkURL")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "EXURL", nodes.Current.Value)
                    End If

                    nodes = properties.Select("ProctorHostURL")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        ' The proctor host URL is normalized here and stored in two forms: PHU
                        ' and PHUA.
                        Dim phu As String = nodes.Current.Value

                        ' allow the user to erroneously append/signalr and strip it off here
                        If phu.EndsWith("/signalr", StringComparison.OrdinalIgnoreCase) Then
                            ' remove the trailing /signalr which is added by the client library invocation of the principal hub.
                            phu = phu.Substring(0, phu.Length - (8 - 1))
                        End If

                        If phu.StartsWith("http:", StringComparison.Ordinal) OrElse phu.StartsWith("https:", StringComparison.Ordinal) Then
                            VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "PHU", phu.Substring(phu.IndexOf(":"c) + 1))
                            ' save off the original url with the protocol
                            VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "PHUA", phu)
                        Else
                            VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "PHU", phu)
                            ' save off the original url with the protocol, hard coded to http for now
                            VELTADORUtility.SetAttributeValue(.Nav.ResultXml.DocumentElement, "PHUA", String.Format("http:{0}", phu))
                        End If
                    End If

                    nodes = properties.Select("HtmlStrict")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        .Html5Strict = nodes.Current.Value
                    End If

                    nodes = properties.Select("MetaIE")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        .MetaIE = nodes.Current.Value
                    End If

                    nodes = properties.Select("Scrambled")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then

                        ' Only an exact "1" sets Scrambled; any other value leaves the current
                        ' setting unchanged rather than clearing it.
                        If nodes.Current.Value.Equals("1", StringComparison.Ordinal) Then
                            .Scrambled = True
                        End If
                    End If

                    nodes = properties.Select("QueryOptions")

                    If nodes.MoveNext() AndAlso .Nav IsNot Nothing Then
                        .QueryOptions = Convert.ToInt64(nodes.Current.Value)
                    End If

                    ' Variables are written only when a navigator is present, since they go
                    ' into its result XML.
                    If .Nav IsNot Nothing Then
                        ' Process property settable variables
                        ProcessPropertyVariables(properties, .Nav.ResultXml)
                    End If
                Catch e As Exception
                    ' Shameful Catch...
                    Throw
                End Try
            End With
        End If
    End Sub

    Public Shared Function GetRemoteServer(propertiesXml As String) As String
        ' Only Nothing is screened here. As in the Process methods, errors from an empty
        ' string or malformed XML reach the caller.
        If propertiesXml IsNot Nothing Then
            Dim properties As XPathNavigator = New XPathDocument(New StringReader(propertiesXml)).CreateNavigator()
            Dim nodes As XPathNodeIterator = properties.Select("Properties")

            If nodes.MoveNext() Then
                properties = nodes.Current
            End If

            nodes = properties.Select("RemoteServer")

            If nodes.MoveNext() Then
                Return nodes.Current.Value
            End If
        End If

        ' Returned both when no XML is given and when there is no RemoteServer element.
        Return Nothing
    End Function

    ''' <summary>
    ''' Parse errors are not caught here and reach the caller. The same root handling as the
    ''' Process methods applies before the variables are merged.
    ''' </summary>
    Friend Shared Sub ProcessPropertyVariables(propertiesXml As String, resultXml As XmlDocument)
        Dim properties As XPathNavigator = New XPathDocument(New StringReader(propertiesXml)).CreateNavigator()
        Dim nodes As XPathNodeIterator = properties.Select("Properties")

        If nodes.MoveNext() Then
            properties = nodes.Current
        End If

        ProcessPropertyVariables(properties, resultXml)
    End Sub

    ''' <summary>
    ''' Merges each Variable child of the properties into the Variables element of the result
    ''' document, keyed by its Name attribute. Variables already stored under other keys are
    ''' kept. If the same Name appears twice, the last value wins.
    ''' </summary>
    Private Shared Sub ProcessPropertyVariables(propertiesNavigator As XPathNavigator, resultXml As XmlDocument)
        ' The result document must have a document element; otherwise the lookup below throws.
        Dim resultElement As XmlElement = resultXml.DocumentElement
        Dim properties As XPathNodeIterator = propertiesNavigator.Select("Variable")
        ' Properties of property settable variables
        Dim variables As XmlElement = DirectCast(resultElement.SelectSingleNode("Variables"), XmlElement)

        While properties.MoveNext()

            ' Variables is created only when at least one Variable property exists, so results
            ' without settable variables get no empty element.
            If variables Is Nothing Then
                variables = resultXml.CreateElement("Variables")
                resultElement.AppendChild(variables)
            End If

            Dim name As String = properties.Current.GetAttribute("Name", "")
            ' Value is the concatenated text of the element and all of its descendants.
            Dim value As String = properties.Current.Value
            Dim variable As XmlElement = Nothing

            ' Only elements that already carry a Key attribute can match; a Variable without
            ' Key is never reused.
            For Each candidate As XmlNode In variables.SelectNodes("Variable")
                Dim candidateElement As XmlElement = TryCast(candidate, XmlElement)
                If candidateElement IsNot Nothing AndAlso candidateElement.HasAttribute("Key") AndAlso candidateElement.GetAttribute("Key") = name Then
                    variable = candidateElement
                    Exit For
                End If
            Next

            ' A new Variable gets its Key once at creation; an existing one keeps its Key and
            ' only has its Value replaced.
            If variable Is Nothing Then
                variable = resultXml.CreateElement("Variable")
                variables.AppendChild(variable)
                VELTADORUtility.SetAttributeValue(variable, "Key", name)
            End If

            VELTADORUtility.SetAttributeValue(variable, "Value", value)
        End While
    End Sub
End Class
