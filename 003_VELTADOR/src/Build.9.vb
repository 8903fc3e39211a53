' Turns stored item and frame markup into delivery HTML or XML by feeding it through a TagParser
' whose TagHandler is configured from this Build's state, then copying the handler's output,
' counters and flags back onto Build. Exhibit items are fetched from storage and go through
' string-resource inlining, conditional-tag removal, tag parsing and ITS protocol resolution,
' bracketed by ConfigureExhibit and FinalizeExhibit on BuildGenerate. Every handler receives the
' "%querystringdata%" placeholder rather than real data, so FixQueryStringData must run on the
' finished HTML to substitute it. Tooltip, image and zoom-image counters are handed into each
' parse and read back afterwards, so numbering continues across successive parses in one build.
' Flags such as mblnHasSecuredLinks, mblnHasUncachables, mblnHasLaTeX and mblnHasMathML are only
' ever set to True here, so they accumulate over all parsed content.
Imports System.Text
Imports System.Web
Imports System.Xml
Imports VELTADOR.Storage
Imports ITS.TagParsing
Imports BRIDATOR.Utilities


Partial Public Class Build

#Region " Member Variables "

	' *********************************************************************************
	' Member variables, moved from TagHandler
	' *********************************************************************************

#End Region

#Region " Constants "

#End Region

#Region " Methods "

	''' <summary>
	''' Loads the item for urid in mstrLanguage and returns its head, body and body attribute
	''' through the ByRef parameters. ConfigureExhibit is called before any parsing and
	''' FinalizeExhibit only after the body has reached its final form, so BuildGenerate sees the
	''' whole exhibit between the two calls.
	''' </summary>
	Private Sub ProcessExhibitItem(urid As String, ByRef head As String, ByRef body As String, ByRef bodyAttribute As String)

		Dim strItemSrc As String
		Dim customID As String = String.Empty
		Dim strItemSolutionCount As String = String.Empty
		Dim strItemType As String
		Dim blnSetOrigItemType As Boolean
		Dim strItemAnswer As String = String.Empty

		' Retrieve Item XML.
		Dim doc As XmlDocument = mobjStorage.GetItem(urid, mstrLanguage)
		' The item markup is stored as the text content of the XML root element, while the item
		' type comes from the root's ItemType attribute.
		strItemSrc = doc.DocumentElement.InnerText
		strItemType = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(doc.DocumentElement, "ItemType", "")

		If ShowItemTooltips AndAlso Not String.IsNullOrEmpty(urid) Then
			' Takes the text after the first backslash, and looks for a forward slash only when
			' there is no backslash; for example "bank\42" gives "42", "bank/sub/42" gives
			' "sub/42", and "42" stays "42".
			Dim lastSlash As Integer = urid.IndexOf("\", StringComparison.Ordinal)
			If lastSlash = -1 Then
				lastSlash = urid.IndexOf("/", StringComparison.Ordinal)
			End If
			If lastSlash <> -1 Then
				customID = urid.Substring(lastSlash + 1)
			Else
				customID = urid
			End If
		End If

		' A missing or empty ItemType attribute is treated as "Display" before the exhibit is
		' configured.
		If String.IsNullOrEmpty(strItemType) Then
			strItemType = "Display"
		End If

		BuildGenerate.ConfigureExhibit(strItemType)

		' Remove STRINGRESOURCE instances.
		strItemSrc = ParseStrings(strItemSrc)

		' Remove conditional Html/Presentation elements
		Utility.ParseConditionalHtmlPresentationTags(strItemSrc, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)
		' The seven-argument ParseTags overload does the full parse; only head, body and
		' bodyAttribute are used afterwards in this method.
		ParseTags(strItemSrc, head, body, bodyAttribute, strItemSolutionCount, blnSetOrigItemType, strItemAnswer)

		' Remove STRINGRESOURCE instances for head.
		head = ParseStrings(head)
		' The head produced by the tag parse goes through the string-resource and conditional
		' passes again before ITS protocol resolution; the body only gets ITS protocol resolution.
		Utility.ParseConditionalHtmlPresentationTags(head, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)
		' The cache key is built from the same option set passed to the conditional-tag pass, so
		' ITS protocol results are keyed by the conditions that shaped the markup.
		Dim conditionalCacheKey As String = Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)
		head = ParseITSProtocol(head, conditionalCacheKey)
		body = ParseITSProtocol(body, conditionalCacheKey)
		If ShowItemTooltips Then
			' Wraps the body in a span whose mouse handlers show and hide a hidden span with id
			' "tt_" plus customID; with urid "bank\42" the id is "tt_42" and the tooltip text is
			' "42".
			body = "<span onmouseover=""showItemTooltip('tt_" & customID & "');"" onmouseout=""hideItemTooltip('tt_" & customID & "')"">" & body & "<span class=""tooltip"" style=""display:none;"" id=""tt_" & customID & """>" & customID & "</span></span>"
		End If

		BuildGenerate.FinalizeExhibit()

	End Sub

	''' <summary>
	''' Splits full item HTML into the inner text of head and body. Searches run on a lowercased
	''' copy so tag case does not matter, and the offsets found there are applied to the original
	''' string. The source must contain "&lt;head&gt;", "&lt;/head&gt;", "&lt;body" with a closing
	''' "&gt;", and "&lt;/body&gt;"; if any is missing, IndexOf returns -1 and the following IndexOf
	''' or Substring call throws.
	''' </summary>
	Private Sub ParseReviewItem(strItemSrc As String, ByRef strItemHead As String, ByRef strItemBody As String)
		Dim strLCItemSrc As String = strItemSrc.ToLowerInvariant()
		Dim intStartIndex, intEndIndex As Integer

		' Parse Item Head.
		intStartIndex = strLCItemSrc.IndexOf("<head>", StringComparison.Ordinal)
		intEndIndex = strLCItemSrc.IndexOf("</head>", intStartIndex, StringComparison.Ordinal)
		' The value 6 is the length of "<head>"; for "<head>X</head>" the start is 0 and the end
		' is 7, so Substring(6, 1) yields "X".
		strItemHead = strItemSrc.Substring(intStartIndex + 6, (intEndIndex - intStartIndex) - 6)

		' Parse Item Body.
		intStartIndex = strLCItemSrc.IndexOf("<body", StringComparison.Ordinal)
		' Moves to the ">" that closes the body start tag, so body attributes are skipped and the
		' result starts right after it.
		intStartIndex = strLCItemSrc.IndexOf(">", intStartIndex, StringComparison.Ordinal)
		intEndIndex = strLCItemSrc.IndexOf("</body>", intStartIndex, StringComparison.Ordinal)
		strItemBody = strItemSrc.Substring(intStartIndex + 1, (intEndIndex - intStartIndex) - 1)
	End Sub

	' Remove STRINGRESOURCE instances because Word cannot handle them
	Private Function ParseStrings(strItemSrc As String) As String

		' Optimized String manipulation for better performance
		If strItemSrc IsNot Nothing Then

			' strStringSrc and strResultSrc point to the same builder, so appends through either
			' name end up in the returned text.
			Dim strResultSrc As New StringBuilder()
			Dim strStringSrc As StringBuilder = strResultSrc

			Dim intStartIndex As Integer = strItemSrc.IndexOf("<STRINGRESOURCE", StringComparison.Ordinal)
			Dim intFinishIndex As Integer
			Dim intLastParsedIndex As Integer

			Do While (intStartIndex <> -1)
				If (intStartIndex - intLastParsedIndex > 0) Then
					strStringSrc.Append(strItemSrc.Substring(intLastParsedIndex, (intStartIndex - intLastParsedIndex)))
				End If
				' The tag ends at the first ">" after its start; a tag that is never closed makes
				' this -1, and the following Substring throws.
				intFinishIndex = strItemSrc.IndexOf(">", intStartIndex, StringComparison.Ordinal)

				Dim strItsProtocol As String = strItemSrc.Substring(intStartIndex, (intFinishIndex - intStartIndex) + 1)
				' The search starts at offset 15, the length of "<STRINGRESOURCE", so only the
				' tag's attributes are examined.
				Dim intProtocolIndex As Integer = strItsProtocol.IndexOf("its://", 15, StringComparison.OrdinalIgnoreCase)
				If intProtocolIndex >= 0 Then
					Dim strURID As String = strItsProtocol.Substring(intProtocolIndex + 6, (strItsProtocol.Length - intProtocolIndex) - 8)
					' The fetched string is parsed again, so resources that contain further
					' STRINGRESOURCE tags are expanded recursively.
					strStringSrc.Append(ParseStrings(mobjStorage.GetString(strURID, mstrLanguage)))
				End If

				intLastParsedIndex = intFinishIndex + 1
				intStartIndex = strItemSrc.IndexOf("<STRINGRESOURCE", intLastParsedIndex, StringComparison.Ordinal)
			Loop

			' Complete
			If strStringSrc.Length = 0 Then
				ParseStrings = strItemSrc
			Else
				' Appends whatever follows the last resource tag.
				If (intLastParsedIndex > -1) AndAlso (intLastParsedIndex < strItemSrc.Length) Then
					strStringSrc.Append(strItemSrc.Substring(intLastParsedIndex))
				End If
				ParseStrings = strResultSrc.ToString()
			End If

		Else
			ParseStrings = strItemSrc
		End If

	End Function

	' Replace %securedlink% codes
	Friend Function ParseSecuredLinks(strHTML As String, lngResultID As Long) As String
		Const TAG As String = "%securedlink "
		Const TAGCLOSING As String = "%"
		Dim objSecurity As BRIDATOR.Utilities.Security
		Dim strItsProtocol As String
		Dim strCode As String

		Dim intStart As Integer = strHTML.IndexOf(TAG, StringComparison.Ordinal)
		If intStart <> -1 Then
			Dim endLoc1 As Integer
			Dim strResult As New System.Text.StringBuilder()
			objSecurity = New BRIDATOR.Utilities.Security
			' One Security instance with one key, built from the two parts "Secured" and "Links",
			' serves every link in this call; only its string and number inputs change per link.
			objSecurity.EncryptionKey = BRIDATOR.Data.EncryptionHelper.GetMultiPartEncryptionKey(New String() {"Secured", "Links"})
			With strResult
				Dim lastLoc As Integer
				Dim strWork As String
				Dim strGUID As String
				Dim objGUID As System.Guid
				Do While intStart <> -1
					' append everything leading up to the TAG
					If (intStart - lastLoc) > 0 Then
						.Append(strHTML.Substring(lastLoc, intStart - lastLoc))
					End If

					' Beginning of the %securedlink% tag
					intStart += 13
					endLoc1 = strHTML.IndexOf(TAGCLOSING, intStart, StringComparison.Ordinal)
					strItsProtocol = strHTML.Substring(intStart, endLoc1 - intStart)

					' Create a "secured" ITS protocol link
					objGUID = Guid.NewGuid()
					strGUID = objGUID.ToString()

					With objSecurity
						.string1 = strItsProtocol
						.string2 = mstrLanguage
						.string3 = strGUID

						If (lngResultID <> 0) Then 'Modify the encription key when there is Result Id
							.Number1 = lngResultID
						Else
							' With no result id, a random number feeds the code instead, and it is
							' appended after "/" below so the value used is carried in the link.
							.Number1 = VELTADOR.Storage.VELTADORUtility.rndGen.Next
						End If

						' Minimum factor load
						.Factor1 = 0.25
						.Factor2 = 1.25

						strCode = .GenerateCode()
					End With

					' Append the link data
					.Append(Utility.EncodeHtmlAttribute(strItsProtocol))
					.Append("&guid=")
					.Append(Utility.EncodeHtmlAttribute(strGUID))

					'Improve Security on Extended Assessment iPad App - IPV
					.Append("&code=")
					.Append(Utility.EncodeHtmlAttribute(strCode))

					'Add Security Links to Assessment iPad App
					'Appending Result ID to the security link
					If lngResultID = 0 Then
						.Append("/")
						.Append(objSecurity.Number1)
					End If
					' Prepare for next iteration
					lastLoc = endLoc1 + 1
					intStart = strHTML.IndexOf(TAG, lastLoc, StringComparison.Ordinal)
				Loop

				' Complete
				If (lastLoc > -1) AndAlso (lastLoc < strHTML.Length) Then
					.Append(strHTML.Substring(lastLoc))
				End If

				Return .ToString()
			End With
		Else
			Return strHTML
		End If
	End Function

#End Region

#Region " Properties "

#Region " Member Variables "

	''' <summary>
	''' Passed on as Generate.Scramble when ParseTags creates its own Generate, and included in the
	''' query string data.
	''' </summary>
	Public Property Scrambled() As Boolean  ' required from Flash for ScramblePrefix
		Get
			Return Me.mblnScrambled
		End Get
		Set(Value As Boolean)
			Me.mblnScrambled = Value
		End Set
	End Property

	Public Property QueryOptions() As Long
		Get
			Return Me.mlngQueryOptions
		End Get
		Set(Value As Long)
			Me.mlngQueryOptions = Value
		End Set
	End Property

	Public Property TestOverrides() As Long
		Get
			Return Me.mlngTestOverrides
		End Get
		Set(Value As Long)
			Me.mlngTestOverrides = Value
		End Set
	End Property

	''' <summary>
	''' Once the navigator has a result loaded, the getter returns the navigator's delivery modes
	''' and ignores the local field; the setter only writes the local field, so values set after
	''' loading are not read back.
	''' </summary>
	Public Property DeliveryModes() As Long
		Get
			If (mobjNavigator IsNot Nothing) AndAlso mobjNavigator.IsResultLoaded Then
				Return mobjNavigator.DeliveryModes
			Else
				Return mlngDeliveryModes
			End If
		End Get
		Set(Value As Long)
			Me.mlngDeliveryModes = Value
		End Set
	End Property

	Public Property ConfiguredTools() As Long
		Get
			Return Me.mlngConfiguredTools
		End Get
		Set(Value As Long)
			Me.mlngConfiguredTools = Value
		End Set
	End Property

	Public Property UsesAdminPassword() As Boolean
		Get
			Return Me.mblnUsesAdminPassword
		End Get
		Set(Value As Boolean)
			Me.mblnUsesAdminPassword = Value
		End Set
	End Property

#End Region

#End Region

	''' <summary>
	''' Builds the query string data from the current properties and substitutes it for the
	''' placeholder that every tag handler inserted. The plain "%querystringdata%" gets the raw
	''' data, and the URL-encoded form "%25querystringdata%25" gets the HTML-attribute-encoded data.
	''' It has to run after all parsing, because the parses only insert the placeholder.
	''' </summary>
	Friend Function FixQueryStringData(strHtml As String) As String
		' Encode html at the time the query string data is being inserted and removing the HtmlAttributeEncode()
		' call from the SecureQueryString class.
		Dim encodedData As String = SecureQueryString.BuildQueryStringData(Me.ResultID, Me.ProgramID, Me.Language, Me.ValidationGuid, Me.MediaUrlOverride, Me.TestOptions, Me.FormID, Me.Flags, Me.CustomOptions, Me.ErrorUrl, Me.UIStyle, Me.ContainerVersion, Me.Html5Strict, Me.MetaIE, Me.Scrambled, Me.QueryOptions, Me.UsesAdminPassword, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.ExtendableQueryString)
		Dim encodedHtml As String = HttpUtility.HtmlAttributeEncode(encodedData)
		Return strHtml.Replace("%querystringdata%", encodedData).Replace("%25querystringdata%25", encodedHtml)
	End Function

	''' <summary>
	''' Every handler and frame URL receives this placeholder, so the real data is computed once, in
	''' FixQueryStringData, from the state at that time.
	''' </summary>
	Private Function GetQueryStringData() As String
		' Return the query string code instead of doing any encoding
		Return "%querystringdata%"
	End Function

	''' <summary>
	''' Parses item markup with the XML target and returns the handler's ItemBody as the XML output.
	''' Counters and zoom-image state are passed in and read back so numbering continues from
	''' earlier parses. Unlike the ParseTags function, the result gets no ITS protocol resolution.
	''' </summary>
	Private Sub ParseTagsForXML(ByRef strItemSrc As String, ByRef strOutputXML As String)
		Dim objParser As New TagParser
		Dim objTagHandler As New TagHandler
		With objTagHandler
			.UserAgent = mstrUserAgent
			.Browser = mudtBrowserType
			.BrowserVersion = mdecBrowserVersion
			.Language = mstrLanguage
			.Target = Generate.TargetType.EnumXML
			.GenerateObject = Me.BuildGenerate
			.NavigatorObject = mobjNavigator
			.StorageObject = mobjStorage
			.IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
			.QueryStringData = GetQueryStringData()
			.IgnoreEssayBlock = Me.IgnoreEssayBlock
			.VELTADORPromptsXml = VELTADORPromptsXml()
			.UIStyle() = Me.UIStyle
			.ForPDF = Me.ForPDF
			.QueryOptions = Me.QueryOptions
			.ItemType = mstrItemType
			.TooltipCount = mintTooltipCount
			.ImageCount = mintImageCount
			.ZoomImageCount = Me.ZoomImageCount
			.ZoomImageJavascriptArray = Me.ZoomImageJavascriptArray
		End With
		objParser.TagHandler = objTagHandler
		objParser.ParseData = strItemSrc
		objParser.Start()

		If objTagHandler.EssayEntryType <> Generate.EssayEntry.None Then mblnEssayIsHtml = (objTagHandler.EssayEntryType = Generate.EssayEntry.HTML)
		strOutputXML = objTagHandler.ItemBody
		mintTooltipCount = objTagHandler.TooltipCount
		mintImageCount = objTagHandler.ImageCount
		Me.ZoomImageCount = objTagHandler.ZoomImageCount
		Me.ZoomImageJavascriptArray = objTagHandler.ZoomImageJavascriptArray
	End Sub

	''' <summary>
	''' Parses markup into body HTML and resolves its ITS protocol references. When BuildGenerate is
	''' Nothing, a new Generate is configured from this Build's browser, options, UI style,
	''' scrambling and cut/copy/paste settings.
	''' </summary>
	Private Function ParseTags(strItemSrc As String, Optional onlyProcessCacheables As Boolean = True) As String
		Dim strItemSolutionCount As String = string.Empty
		Dim objParser As New TagParser
		Dim objTagHandler As New TagHandler
		With objTagHandler
			.UserAgent = mstrUserAgent
			.Browser = mudtBrowserType
			.BrowserVersion = mdecBrowserVersion
			.Language = mstrLanguage
			.QueryStringData = GetQueryStringData()
			.VELTADORPromptsXml = VELTADORPromptsXml()
			.ForPDF = Me.ForPDF
			.QueryOptions = Me.QueryOptions
			.ItemType = mstrItemType

			' We don't necessarily overwrite every tag parser property in the Flash VELTADOR implementation
			Dim objGenerate As Generate
			If Not Me.BuildGenerate Is Nothing Then
				objGenerate = Me.BuildGenerate
			Else
				objGenerate = New Generate
				With objGenerate
					.Browser = mudtBrowserType
					.BrowserVersion = mdecBrowserVersion
					.TestOptions = Me.TestOptions
					.UIStyle = Me.UIStyle
					.Scramble = Me.Scrambled
					.QueryOptions = Me.QueryOptions
					.EnableCutCopyPaste = Me.EnableCutCopyPaste
				End With
			End If
			.GenerateObject = objGenerate

			.TooltipCount = mintTooltipCount
			.ImageCount = mintImageCount
			.NavigatorObject = mobjNavigator
			.StorageObject = mobjStorage
			.CursorLoc = TagHandler.CursorLocation.EnumBody
			.IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
			.IgnoreEssayBlock = Me.IgnoreEssayBlock
			.UIStyle = Me.UIStyle
			.OnlyProcessCachables = onlyProcessCacheables
			' With onlyProcessCacheables True, uncachables are never ignored; with False, whether
			' they are ignored follows mblnCachePotential.
			If Not onlyProcessCacheables Then
				.IgnoreUncachables = mblnCachePotential
			Else
				.IgnoreUncachables = False
			End If
			.IgnoreNavigateTags = mblnExcludeNavigationTags
			.ZoomImageCount = Me.ZoomImageCount
			.ZoomImageJavascriptArray = Me.ZoomImageJavascriptArray
		End With
		objParser.TagHandler = objTagHandler
		objParser.ParseData = strItemSrc
		objParser.Start()

		mintTooltipCount = objTagHandler.TooltipCount
		mintImageCount = objTagHandler.ImageCount
		mstrLinkedSection = objTagHandler.LinkedToSection
		If objTagHandler.EssayEntryType <> Generate.EssayEntry.None Then
			mblnEssayIsHtml = (objTagHandler.EssayEntryType = Generate.EssayEntry.HTML)
		End If

		' These flags are only set to True and never cleared here, so one item with secured links,
		' read-only state, uncachables, LaTeX or MathML marks the whole build.
		If objTagHandler.HasSecuredLinks Then mblnHasSecuredLinks = True


		If objTagHandler.SetToReadOnly Then mblnSetToReadOnly = True

		' Set a global indicator if the item has any uncachable structures in it
		If objTagHandler.HasUncachables Then mblnHasUncachables = True
		If objTagHandler.HasLaTeX Then mblnHasLaTeX = True
		If objTagHandler.HasMathML Then mblnHasMathML = True
		' The multimedia flag is only recorded on BuildGenerate; a Generate created locally above
		' is discarded, so the flag is lost in that case.
		If objTagHandler.HasHtml5MultimediaTag AndAlso Not BuildGenerate Is Nothing Then BuildGenerate.HasHtml5MultimediaTag = True
		Me.ZoomImageCount = objTagHandler.ZoomImageCount
		Me.ZoomImageJavascriptArray = objTagHandler.ZoomImageJavascriptArray

		' Resolve ITS Protocol references which were introduced by an essay type response
		Dim strResults As String = ParseITSProtocol(objTagHandler.ItemBody, Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools))
		Return strResults

	End Function


	''' <summary>
	''' Full parse with OnlyProcessCachables False, returning head, body, body attribute, solution
	''' count (as a string), the correct-answer flag and the answer through ByRef parameters. No ITS
	''' protocol resolution happens here; ProcessExhibitItem does that afterwards for head and body.
	''' </summary>
	Private Sub ParseTags(ByRef strItemSrc As String, ByRef strItemHead As String, ByRef strItemBody As String, ByRef strBodyAttribute As String, ByRef strItemSolutionCount As String, ByRef blnSetCorrectAnswer As Boolean, ByRef strItemAnswer As String)

		Dim objParser As New TagParser
		Dim objTagHandler As New TagHandler
		With objTagHandler
			.UserAgent = mstrUserAgent
			.Browser = mudtBrowserType
			.BrowserVersion = mdecBrowserVersion
			.Language = mstrLanguage
			.GenerateObject = Me.BuildGenerate
			.NavigatorObject = mobjNavigator
			.StorageObject = mobjStorage
			.IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
			.QueryStringData = GetQueryStringData()
			.UIStyle = Me.UIStyle
			.VELTADORPromptsXml = VELTADORPromptsXml()
			.ForPDF = Me.ForPDF
			.QueryOptions = Me.QueryOptions
			.ItemType = mstrItemType
			.TooltipCount = mintTooltipCount
			.ImageCount = mintImageCount
			.OnlyProcessCachables = False
			.IgnoreUncachables = mblnCachePotential
			.IgnoreNavigateTags = mblnExcludeNavigationTags
			.IgnoreEssayBlock = IgnoreEssayBlock
			.ZoomImageCount = Me.ZoomImageCount
			.ZoomImageJavascriptArray = Me.ZoomImageJavascriptArray
		End With
		objParser.TagHandler = objTagHandler
		objParser.ParseData = strItemSrc
		objParser.Start()

		strItemHead = objTagHandler.ItemHead
		strItemBody = objTagHandler.ItemBody
		strBodyAttribute = objTagHandler.BodyAttribute
		strItemSolutionCount = objTagHandler.ItemSolutionCount.ToString
		blnSetCorrectAnswer = objTagHandler.CorrectAnswerSet
		strItemAnswer = objTagHandler.ItemAnswer
		mstrLinkedSection = objTagHandler.LinkedToSection
		mintTooltipCount = objTagHandler.TooltipCount
		mintImageCount = objTagHandler.ImageCount
		Me.ZoomImageCount = objTagHandler.ZoomImageCount
		Me.ZoomImageJavascriptArray = objTagHandler.ZoomImageJavascriptArray

		If objTagHandler.EssayEntryType <> Generate.EssayEntry.None Then mblnEssayIsHtml = (objTagHandler.EssayEntryType = Generate.EssayEntry.HTML)
		If objTagHandler.HasLaTeX Then mblnHasLaTeX = True
		If objTagHandler.HasMathML Then mblnHasMathML = True
		If objTagHandler.HasSecuredLinks Then mblnHasSecuredLinks = True

		If objTagHandler.SetToReadOnly Then mblnSetToReadOnly = True

		If objTagHandler.HasUncachables Then mblnHasUncachables = True
		If objTagHandler.HasHtml5MultimediaTag AndAlso Not BuildGenerate Is Nothing Then BuildGenerate.HasHtml5MultimediaTag = True

	End Sub

	''' <summary>
	''' Turned on by the parse methods when a handler reports read-only content; the setter is the
	''' only way to turn it off again.
	''' </summary>
	Friend Property SetToReadOnly() As Boolean 'Special handling.
		Get
			Return Me.mblnSetToReadOnly
		End Get
		Set(blnSet As Boolean)
			Me.mblnSetToReadOnly = blnSet
		End Set
	End Property


	''' <summary>
	''' A lighter parse: the handler gets no GenerateObject, no zoom-image state and no cachable
	''' settings. Only head, body, body attribute, the two counters, the essay type and the
	''' secured-link and multimedia flags are read back.
	''' </summary>
	Private Sub ParseSimuTags(ByRef strItemSrc As String, ByRef strItemHead As String, ByRef strItemBody As String, ByRef strBodyAttribute As String)
		Dim objParser As New TagParser
		Dim objTagHandler As New TagHandler
		With objTagHandler
			.UserAgent = mstrUserAgent
			.Browser = mudtBrowserType
			.BrowserVersion = mdecBrowserVersion
			.Language = mstrLanguage
			.NavigatorObject = mobjNavigator
			.StorageObject = mobjStorage
			.IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
			.QueryStringData = GetQueryStringData()
			.IgnoreEssayBlock = Me.IgnoreEssayBlock
			.UIStyle = Me.UIStyle
			.VELTADORPromptsXml = VELTADORPromptsXml()
			.ForPDF = Me.ForPDF
			.QueryOptions = Me.QueryOptions
			.ItemType = mstrItemType
			.TooltipCount = mintTooltipCount
			.ImageCount = mintImageCount
		End With
		objParser.TagHandler = objTagHandler
		objParser.ParseData = strItemSrc
		objParser.Start()

		strItemHead = objTagHandler.ItemHead
		strItemBody = objTagHandler.ItemBody
		strBodyAttribute = objTagHandler.BodyAttribute
		mintTooltipCount = objTagHandler.TooltipCount
		mintImageCount = objTagHandler.ImageCount

		If objTagHandler.EssayEntryType <> Generate.EssayEntry.None Then mblnEssayIsHtml = (objTagHandler.EssayEntryType = Generate.EssayEntry.HTML)
		If objTagHandler.HasSecuredLinks Then mblnHasSecuredLinks = True
		If objTagHandler.HasHtml5MultimediaTag AndAlso Not BuildGenerate Is Nothing Then BuildGenerate.HasHtml5MultimediaTag = True

	End Sub

	''' <summary>
	''' Fills URL placeholders for the navigator's current page, which must exist. %URL% points to
	''' the frame command when the page has a frame and is not in review, and to the item command
	''' otherwise. %PASSAGE% is only replaced when the page has a passage; otherwise the placeholder
	''' stays. Each URL carries the query string placeholder for FixQueryStringData to fill.
	''' </summary>
	Private Function ParseFrameURL(strFrameHTML As String) As String

		Dim strResults As New StringBuilder(strFrameHTML)

		Dim objPage As Page = mobjNavigator.CurrentPage

		' Perform VELTADOR Frame Redirection
		If (objPage.Frame.Length <> 0) AndAlso (Not objPage.IsReview) Then
			strResults.Replace("%URL%", $"{FRAME_COMMAND_TEXT}{objPage.Frame}&data={GetQueryStringData()}&language={Language}")
		Else
			' just item display
			strResults.Replace("%URL%", $"{ITEM_COMMAND_TEXT}&data={GetQueryStringData()}&language={Language}")
		End If

		' Passage Control
		If (objPage.Passage.Length <> 0) Then
			strResults.Replace("%PASSAGE%", $"veltador.aspx?cmd=display&data={GetQueryStringData()}&language={mstrLanguage}&urid={objPage.Passage}")
		End If

		Return strResults.ToString
	End Function

	' Resolving frames via ITS Protocol
	Private Function ParseFrame(strFrameHTML As String, Optional URID As String = "", Optional blnIgnoreURLParse As Boolean = False) As String
		Dim objParser As New TagParser
		Dim objTagHandler As New FrameTagHandler

		'remove navigation conditional html/presentation tags
		Utility.ParseConditionalHtmlPresentationTags(strFrameHTML, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

		With objTagHandler
			.UserAgent = UserAgent
			.FrameURID = mobjNavigator.CurrentPage.Frame
			.PassageURID = mobjNavigator.CurrentPage.Passage
			.IgnoreURLParse = blnIgnoreURLParse
			.IsReview = mobjNavigator.CurrentPage.IsReview
			.ProctorFrameURID = mobjNavigator.ProctorFrameURID
			.Language = mstrLanguage
			.URID = URID
			.QueryStringData = GetQueryStringData()
			.IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
			.StorageObject = mobjStorage
			.NavigatorObject = mobjNavigator
			.TestOptions = TestOptions
			.ContainerVersion = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "Version", "")
		End With
		objParser.TagHandler = objTagHandler
		objParser.ParseData = strFrameHTML
		objParser.Start()

		If Not Me.IgnoreITSProtocolParsing Then
			Return ParseITSProtocol(objTagHandler.ParsedFrame, Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools))
		Else
			Return objTagHandler.ParsedFrame
		End If
	End Function


	Friend Function GetItemTypeScriptLink(ItemTypes As String, ScriptNames As String) As String
		'parse Item types to check if at least one of them appear in the delivery
		Dim arrItemTypes As String() = ItemTypes.Split(",".ToCharArray())

		Dim strXPath As New StringBuilder
		For Each strItemType As String In arrItemTypes
			If strXPath.Length > 0 Then strXPath.Append(" or ")
			strXPath.Append("@ItemType='")
			strXPath.Append(strItemType)
			strXPath.Append("'")
		Next
		strXPath.Insert(0, "Result/Props/Item[")
		strXPath.Append("]")

		If mobjNavigator.TestXml.SelectSingleNode(strXPath.ToString) IsNot Nothing Then
			'got at least one instance of Item type in result

			Dim arrScriptNames As String() = ScriptNames.Split(",".ToCharArray())

			Dim strScriptLinks As New StringBuilder
			For Each strScript As String In arrScriptNames
				strScriptLinks.Append(Utility.CreateDynamicScriptTag("scripts/" & strScript & ".js", Me.IgnoreCache))
				strScriptLinks.Append(Utility.NewLine)
			Next
			Return strScriptLinks.ToString
		End If

		Return String.Empty
	End Function


	''' <summary>
	''' Unlike GetItemTypeScriptLink, this does not check test content: it always emits the same
	''' four script tags in a fixed order, with XmlHttp first, each followed by a newline and each
	''' honouring IgnoreCache.
	''' </summary>
	Friend Function BuildItemTypeScriptLinks() As String
		' Returns HTML links to all VELTADOR-required JavaScript source files
		' (these used to be included in master page header/footer ascx files - in VELTADOR-6).

		' Note that this code will be unnecessary once items work 100% within a native XML
		' container.

		' ************************************************************************************
		' This code must be maintained at the same time as the JavaScript ItemTypes
		' definition in the Item iframe (render.aspx).
		' ************************************************************************************

		Dim strScriptLinks As New StringBuilder

		' Now build HTML links to all VELTADOR-required JavaScript source files

		' Everything uses these
		strScriptLinks.Append(Utility.CreateDynamicScriptTag("scripts/XmlHttp.js", Me.IgnoreCache))
		strScriptLinks.Append(Utility.NewLine)

		' Now all those with specialized requires
		strScriptLinks.Append(Utility.CreateDynamicScriptTag("scripts/PointClick.js", Me.IgnoreCache))
		strScriptLinks.Append(Utility.NewLine)

		strScriptLinks.Append(Utility.CreateDynamicScriptTag("scripts/InputAnswer.js", Me.IgnoreCache))
		strScriptLinks.Append(Utility.NewLine)

		strScriptLinks.Append(Utility.CreateDynamicScriptTag("scripts/Essay.js", Me.IgnoreCache))
		strScriptLinks.Append(Utility.NewLine)

		Return strScriptLinks.ToString
	End Function

End Class
