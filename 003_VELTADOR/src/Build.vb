' Holds the settings and running state used to build delivery pages, and turns them into markup.
' Callers set it up through properties, mainly StorageObject, NavigatorObject, Language, Browser,
' BrowserVersion and the option bit fields. Many getters prefer the Navigator's values once one is
' attached: some only after its result is loaded, others only when IsStart is also set. Otherwise
' they fall back to the values stored here. Prompt text is read from storage once per container
' and cached, and is supplied to Generate through a delegate during BuildXML. Page text can also
' have bracketed variables replaced, and a framed score dialog page can be produced.
Imports System.Text
Imports BRIDATOR.Utilities
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities.SharedClasses
Imports BRIDATOR.BrowserInformation

Partial Public Class Build
   Private Const MODULE_NAME As String = "Build"

   ''' <summary>
   ''' Created fresh for each BuildXML call and set back to Nothing afterwards. Because it is
   ''' declared WithEvents, assigning Nothing also detaches any event handlers bound to it.
   ''' </summary>
   Private WithEvents BuildGenerate As Generate

   Private mstrHtml5Strict As String
   Private mstrMetaIE As String
   ''' <summary>
   ''' Used together with mintTextToSpeechCounter.
   ''' </summary>
   Private mobjTextToSpeechStrings As StringBuilder = Nothing
   Private mintTextToSpeechCounter As Integer = 0

   ''' <summary>
   ''' Returns script tags for jQuery, then jQuery Migrate, then Prototypes.js, each followed by a
   ''' newline. Migrate has to come after jQuery because it patches the jQuery object already
   ''' loaded. IgnoreCache is passed to every tag, so a MediaUrlOverride changes how all three are
   ''' emitted.
   ''' </summary>
   Friend Function JQueryScript() As String
      Dim sb As New StringBuilder

      sb.Append(Utility.CreateDynamicScriptTag("scripts/jquery-3.4.1.min.js", IgnoreCache))
      sb.Append(Utility.NewLine)

      sb.Append(Utility.CreateDynamicScriptTag("scripts/jquery-migrate-3.0.1.min.js", IgnoreCache))
      sb.Append(Utility.NewLine)

      sb.Append(Utility.CreateDynamicScriptTag("scripts/Prototypes.js", IgnoreCache))
      sb.Append(Utility.NewLine)

      Return sb.ToString()
   End Function

   Private mlngProgramID As Long
   Private mlngResultID As Long
   Private mobjNavigator As Navigator
   Private mobjStorage As IStorage
   Private mblnIsStart As Boolean = False

   Private mblnMarkPage As Boolean
   Private mblnProcessedPage As Boolean = False
   Private mblnProcessedItems As Boolean = False
   Private mstrItemType As String
   Private mstrLanguage As String
   Private mstrMarkText As String
   Private mstrCurrentLocation As String = String.Empty
   Private mstrPageNumber As String = String.Empty
   Private mstrCurrentNumber As String = String.Empty
   Private mstrCurrentMaxNumber As String = String.Empty
   Private mstrQuitMessage As String
   Private mstrItemAnswerRequired As String
   Private mstrCompleteExitMessage As String
   Private mstrItemMaximumAllowed As String
   Private mstrItemMinimumSelection As String
   Private mstrIncompleteExitMessage As String
   Private mstrUserAgent As String
   Private mstrAnnotationUrid As String = String.Empty
   Private mblnScrambled As Boolean = False
   Private mblnUsesAdminPassword As Boolean = False
   Private mlngQueryOptions As Long = 0
   Private mlngTestOverrides As Long = 0
   Private mlngDeliveryModes As Long = 0
   Private mlngConfiguredTools As Long = 0

   ''' <summary>
   ''' Reads the Navigator's CommentMode and reports False while no Navigator has been assigned.
   ''' </summary>
   Friend ReadOnly Property IsCommentReviewMode As Boolean
      Get
         If Not mobjNavigator Is Nothing Then
            Return mobjNavigator.CommentMode
         Else
            Return False
         End If

      End Get
   End Property

   Private mstrAudioCaptureRequiredEnum As String = "3"
   Private mblnBuildItemFromCache As Boolean = False
   Private mstrErrorUrl As String = String.Empty
   Private mstrUIStyle As String = String.Empty
   Private mstrContainerVersion As String = String.Empty
   Private msbAnnotationSetupScript As StringBuilder
   Private mintAnnotatedItemCount As Integer
   Private mstrPageKeys As String = String.Empty
   Private mstrPageKeyWeights As String = String.Empty
   Private mstrPageMinScores As String = String.Empty
   Private mstrPageMaxScores As String = String.Empty
   Private mstrPageCutScores As String = String.Empty
   Private mstrPageScoringMethods As String = String.Empty
   Private mstrItemNumGroups As String
   Private mblnHasSecuredLinks As Boolean
   Private mblnHasUncachables As Boolean
   Private mblnCachePotential As Boolean
   Private mblnExcludeNavigationTags As Boolean
   Private mudtBrowserType As Generate.BrowserType
   Private mdecBrowserVersion As Decimal
   Private mblnHasLaTeX As Boolean = False
   Private mblnHasMathML As Boolean = False
   Private mblnBreakItem As Boolean
   Private mblnEnableSearch As Boolean
   Private mintDisableAnnotations As Short = -1
   Private mintEnableAnnotations As Integer
   Private mblnReviewMarkedAllowed As Boolean
   Private mblnReviewMarkedForCommentAllowed As Boolean
   Private mblnReviewIncorrectAllowed As Boolean
   Private mblnReviewCorrectAllowed As Boolean
   Private mblnReviewUnansweredAllowed As Boolean
   Private mblnReviewMarkedAndCorrectAllowed As Boolean
   Private mblnIgnoreITSProtocolParsing As Boolean = False
   Private mblnIgnoreCache As Boolean = False
   Private mblnHasSimulationHtml As Boolean = False
   Private mstrSimulationHtml As String = String.Empty
   Private mstrGoToItemID As String = String.Empty
   Private mintTooltipCount As Integer = 0
   Private mintImageCount As Integer = 0
   Private mblnStartError As Boolean = False
   Private mblnSkinJson2ScriptUsed As Boolean = False
   Private mblnSetExamineesIncomplete As Boolean = False
   Private mblnCheckedExamineesIncomplete As Boolean = False
   Private mlngTestOptions As Long = 0
   Private mlngFlags As Long = 0
   Private mlngFormID As Long = 0
   Private mstrMediaUrlOverride As String = String.Empty
   Private mstrValidationGuid As String = String.Empty
   Private mlngCurrentItem As Long = Nothing
   Private mstrScrollItemName As String = String.Empty
   Private mlngExhibitsSeen As Long = 0
   Private mblnSetToReadOnly As Boolean = False
   Private mblnIsPassageHighlight As Boolean = False
   Private mblnItemPreviewMode As Boolean = False
   Private mblnItemReviewMode As Boolean = False
   Private mlngCustomOptions As Long = 0
   Private mblnEssayIsHtml As Boolean = False
   Private mblnDisableUIAndZoom As Boolean = False
   Private mblnIgnoreEssayBlock As Boolean = False
   Private mintZoomImageCount As Integer = 0
   ''' <summary>
   ''' Created lazily by the ZoomImageJavascriptArray getter, so it can start as Nothing.
   ''' </summary>
   Private msbZoomImageJavascriptArray As StringBuilder = Nothing
   Private msbSpriteImages As New StringBuilder
   Private mlngOverrideCheckStatusInterval As Long = 0
   ''' <summary>
   ''' Retains the current VELTADOR prompts document. This can be re-access repeatedly without causing
   ''' unnecessary access.
   ''' </summary>
   ''' <remarks></remarks>
   Private mxmlVELTADORPrompts As Xml.XmlDocument = Nothing
   ''' <summary>
   ''' Compared with VELTADORPromptsContainer to detect when the cached prompts document belongs to a
   ''' different container.
   ''' </summary>
   Private mstrLastVELTADORPromptsContainer As String = String.Empty
   ''' <summary>
   ''' Set through VELTADORPromptsContainer. It selects which storage container VELTADORPromptsXml
   ''' reads from, and a change of value drops the cached document.
   ''' </summary>
   Private mstrVELTADORPromptsContainer As String = String.Empty
   Private mintWorkAreaItemAnswerCount As Integer = 0
   Private mintDragDropSourceCount As Integer = 0
   Private msbHeaderVariables As StringBuilder = Nothing
   Private mstrLiveAppScripts() As String = Nothing
   Private mintLiveScriptItemIndex() As Integer = Nothing
   Private mstrLiveAppContainer() As String = Nothing
   Private mstrApplicationType As String = Nothing
   Private mblnProcessedLiveApp As Boolean = False
   Private mblnForPdf As Boolean = False

   Private mintMCGroupTotal() As Integer = Nothing
   Private mblnMCHasCustomLabel() As Boolean = Nothing

   ''' <summary>
   ''' Plain pass-through to mstrExtendableQueryString, which starts as an empty string rather than
   ''' Nothing.
   ''' </summary>
   Friend Property ExtendableQueryString() As String
      Get
         Return mstrExtendableQueryString
      End Get
      Set(value As String)
         mstrExtendableQueryString = value
      End Set
   End Property

   Private mstrExtendableQueryString As String = String.Empty
   Private msbHeaderScript As New StringBuilder

   Private mstrLinkedSection As String = String.Empty
   ''' <summary>
   ''' Prefix for frame URLs; the urid value is meant to be appended directly after the trailing
   ''' equals sign.
   ''' </summary>
   Private Const FRAME_COMMAND_TEXT As String = "veltador.aspx?cmd=frame&urid="
   Private Const ITEM_COMMAND_TEXT As String = "veltador.aspx?cmd=item"

   Private Const OBJECT_TYPE_DISPLAY As Short = 7
   Private Const OBJECT_TYPE_SCORABLE As Short = 4
   Private Const OBJECT_TYPE_SCORABLE_REMOTE As Short = 30

   Private malTextToSpeech As ArrayList
   Private mcolAnnontationData As Collection = Nothing
   Private mlngEnableCutCopyPaste As Long = 0
   Private Const ASCII_NUM As Integer = 64

   Private mudtPageCaller As EnumPageCaller

   Friend Property EnableCutCopyPaste() As Long
      Get
         Return mlngEnableCutCopyPaste
      End Get
      Set(value As Long)
         mlngEnableCutCopyPaste = value
      End Set
   End Property

   ''' <summary>
   ''' Replaces tokens of the form [!name!] in the page with values, working through the matches in
   ''' order and copying the text between them. Only letters are allowed in the name, so [!id2!] is
   ''' left as it is. Known keys are programid, programsiteid and uicategory. Unknown keys, and the
   ''' two Navigator keys when no Navigator is set, leave the token unchanged. For example
   ''' "id=[!ProgramID!];" with ProgramID 42 becomes "id=42;".
   ''' </summary>
   Friend Function ParsePageVariables(page As String) As String
      Dim strPattern As String = "\[![a-zA-Z]+!\]"
      Dim colMatches As MatchCollection = Regex.Matches(page, strPattern, RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)

      If colMatches IsNot Nothing AndAlso colMatches.Count > 0 Then
         Dim intLastIndex As Integer = 0
         Dim sbResult As New StringBuilder

         For Each objMatch As Match In colMatches
            ' Strips the two-character "[!" and "!]" delimiters and lowercases the name. For
            ' example "[!UICategory!]" gives the key "uicategory", which makes matching
            ' case-insensitive.
            Dim strKey As String = objMatch.Value.Substring(2, objMatch.Value.Length - 4).ToLowerInvariant()
            Dim strValue As String = Nothing

            ' Copies the literal text from the end of the previous match up to the start of this
            ' one. intLastIndex then moves past the token so the next copy starts after it.
            sbResult.Append(page.Substring(intLastIndex, objMatch.Index - intLastIndex))
            intLastIndex = objMatch.Index + objMatch.Length

            Select Case strKey
               Case "programid"
                  strValue = ProgramID.ToString()
               Case "programsiteid"
                  If mobjNavigator IsNot Nothing Then
                     ' Reads the PSID attribute from the root of the Navigator's result XML.
                     strValue = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PSID", "")
                  End If
               Case "uicategory"
                  If mobjNavigator IsNot Nothing Then
                     strValue = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "UICat", "")
                  End If
            End Select

            ' A value that is not Nothing replaces the token even when it is an empty string.
            ' Nothing means the key was not handled, so the original token text is kept.
            If strValue IsNot Nothing Then
               sbResult.Append(strValue)
            Else
               sbResult.Append(objMatch.Value)
            End If
         Next

         ' Appends whatever follows the last token; when the page ends with a token, nothing is
         ' added.
         If intLastIndex < page.Length Then
            sbResult.Append(page.Substring(intLastIndex))
         End If

         Return sbResult.ToString()
      Else
         ' With no tokens the input string is returned unchanged and no builder is created.
         Return page
      End If
   End Function

   Friend Property ForPDF() As Boolean
      Get
         Return mblnForPdf
      End Get
      Set(value As Boolean)
         mblnForPdf = value
      End Set
   End Property

   Friend Property VELTADORPromptsContainer() As String
      Get
         Return mstrVELTADORPromptsContainer
      End Get
      Set(value As String)
         mstrVELTADORPromptsContainer = value
      End Set
   End Property

   ''' <summary>
   ''' Returns the prompts document for VELTADORPromptsContainer, loading it once per container and
   ''' reusing it until the container name changes. With an empty container nothing is loaded and
   ''' the currently cached document, possibly Nothing, is returned.
   ''' </summary>
   Friend Function VELTADORPromptsXml() As Xml.XmlDocument
      If VELTADORPromptsContainer.Length > 0 Then
         ' A new container name discards the cached document, so prompts from one container are
         ' never served for another. The comparison is ordinal, so names differing only by case
         ' count as different containers.
         If Not VELTADORPromptsContainer.Equals(mstrLastVELTADORPromptsContainer, StringComparison.Ordinal) Then
            mxmlVELTADORPrompts = Nothing
         End If

         If mxmlVELTADORPrompts Is Nothing Then
            Dim strPrompts As String

            Try
               ' The storage key is the container name followed by "/_VELTADORPrompts", looked up
               ' for the current Language.
               strPrompts = mobjStorage.GetString(VELTADORPromptsContainer & "/_VELTADORPrompts", Language)
            Catch ex As Exception
               ' Any storage failure, like an empty result below, is replaced with an empty
               ' Prompts root. The document then still has a DocumentElement, so lookups simply
               ' find no Prompt and use their defaults.
               strPrompts = "<Prompts />"
            End Try

            If String.IsNullOrEmpty(strPrompts) Then
               strPrompts = "<Prompts />"
            End If

            ' Remembers which container the cached document belongs to, so later calls with the
            ' same name reuse it without reading storage again.
            mstrLastVELTADORPromptsContainer = VELTADORPromptsContainer
            mxmlVELTADORPrompts = New Xml.XmlDocument()
            mxmlVELTADORPrompts.LoadXml(strPrompts)
         End If
      End If

      Return mxmlVELTADORPrompts
   End Function

   ''' <summary>
   ''' Expects NavigatorObject to have been set, because PresentationOptions is read first. When bit
   ''' 131072 is set, every prompt comes back empty whatever the identifier or default. Otherwise it
   ''' looks for the Prompt element whose Identifier attribute equals the argument.
   ''' </summary>
   Friend Function GetVELTADORPrompt(identfier As String, defaultValue As String) As String
      If (mobjNavigator.PresentationOptions And 131072L) = 0L Then
         Dim xmlPrompts As Xml.XmlDocument = VELTADORPromptsXml()

         If xmlPrompts IsNot Nothing Then
            Dim xmlPrompt As Xml.XmlElement = DirectCast(xmlPrompts.DocumentElement.SelectSingleNode("Prompt[@Identifier=""" & identfier & """]"), Xml.XmlElement)

            If xmlPrompt IsNot Nothing Then
               ' Found text and the default both pass through ScrambleText, so callers get the
               ' same treatment whichever source supplied the prompt.
               Return ScrambleText(xmlPrompt.InnerText)
            End If
         End If

         Return ScrambleText(defaultValue)
      Else
         Return String.Empty
      End If
   End Function

   Public Property Html5Strict() As String
      Get
         Return mstrHtml5Strict
      End Get
      Set(value As String)
         mstrHtml5Strict = value
      End Set
   End Property

   Public Property MetaIE() As String
      Get
         Return mstrMetaIE
      End Get
      Set(value As String)
         mstrMetaIE = value
      End Set
   End Property

   Public Property OverrideCheckStatusInterval() As Long
      Get
         Return mlngOverrideCheckStatusInterval
      End Get
      Set(value As Long)
         mlngOverrideCheckStatusInterval = value
      End Set
   End Property

   Public Property ZoomImageCount() As Integer
      Get
         Return mintZoomImageCount
      End Get
      Set(value As Integer)
         mintZoomImageCount = value
      End Set
   End Property

   Public Property StartError() As Boolean
      Get
         Return mblnStartError
      End Get
      Set(value As Boolean)
         mblnStartError = value
      End Set
   End Property

   ''' <summary>
   ''' Never returns Nothing; a builder is created on first read if none has been assigned.
   ''' Assigning Nothing makes the next read start a new, empty builder.
   ''' </summary>
   Public Property ZoomImageJavascriptArray() As StringBuilder
      Get
         If msbZoomImageJavascriptArray Is Nothing Then
            msbZoomImageJavascriptArray = New StringBuilder
         End If
         Return msbZoomImageJavascriptArray
      End Get
      Set(value As StringBuilder)
         msbZoomImageJavascriptArray = value
      End Set
   End Property

   Public Property UserAgent() As String
      Get
         Return mstrUserAgent
      End Get
      Set(value As String)
         mstrUserAgent = value
      End Set
   End Property

   Public ReadOnly Property EssayIsHtml() As Boolean
      Get
         Return mblnEssayIsHtml
      End Get
   End Property

   Friend Property IgnoreEssayBlock() As Boolean
      Get
         Return mblnIgnoreEssayBlock
      End Get
      Set(value As Boolean)
         mblnIgnoreEssayBlock = value
      End Set
   End Property

   Friend Property CustomOptions() As Long
      Get
         Return mlngCustomOptions
      End Get
      Set(value As Long)
         mlngCustomOptions = value
      End Set
   End Property

   Friend Property SetExamineesIncomplete() As Boolean
      Get
         Return mblnSetExamineesIncomplete
      End Get
      Set(value As Boolean)
         mblnSetExamineesIncomplete = value
      End Set
   End Property

   Friend Property CheckedExamineesIncomplete() As Boolean
      Get
         Return mblnCheckedExamineesIncomplete
      End Get
      Set(value As Boolean)
         mblnCheckedExamineesIncomplete = value
      End Set
   End Property

   ''' <summary>
   ''' Returns an empty string whenever DisableUIAndZoom is set. Otherwise it gives the Navigator's
   ''' style once a result is loaded, and the value set here before that. The setter only changes
   ''' that fallback, so it has no visible effect while a loaded result is present.
   ''' </summary>
   Friend Property UIStyle() As String
      Get
         If Not DisableUIAndZoom Then
            If mobjNavigator IsNot Nothing AndAlso mobjNavigator.IsResultLoaded Then
               Return mobjNavigator.UIStyle
            Else
               Return mstrUIStyle
            End If
         Else
            Return String.Empty
         End If
      End Get
      Set(value As String)
         mstrUIStyle = value
      End Set
   End Property

   Friend Property ContainerVersion() As String
      Get
         ' Same pattern as UIStyle without the DisableUIAndZoom check: the Navigator's version
         ' wins once its result is loaded.
         If mobjNavigator IsNot Nothing AndAlso mobjNavigator.IsResultLoaded Then
            Return mobjNavigator.ContainerVersion
         Else
            Return mstrContainerVersion
         End If
      End Get
      Set(value As String)
         mstrContainerVersion = value
      End Set
   End Property

   Friend Property ErrorUrl() As String
      Get
         Return mstrErrorUrl
      End Get
      Set(value As String)
         mstrErrorUrl = value
      End Set
   End Property

   Public Property ItemPreviewMode() As Boolean
      Get
         Return mblnItemPreviewMode
      End Get
      Set(value As Boolean)
         mblnItemPreviewMode = value
      End Set
   End Property

   Public Property ItemReviewMode() As Boolean
      Get
         Return mblnItemReviewMode
      End Get
      Set(value As Boolean)
         ' Turning review mode on also turns preview mode on. Turning it off leaves
         ' ItemPreviewMode as it was, so clearing review does not clear preview.
         mblnItemReviewMode = value
         If value Then
            ItemPreviewMode = True
         End If
      End Set
   End Property

   Public Property IsStart() As Boolean
      Get
         Return mblnIsStart
      End Get
      Set(value As Boolean)
         mblnIsStart = value
      End Set
   End Property

   Public ReadOnly Property HasSimulationHtml() As Boolean
      Get
         Return mblnHasSimulationHtml
      End Get
   End Property

   Public ReadOnly Property SimulationHtml() As String
      Get
         Return mstrSimulationHtml
      End Get
   End Property

   Public Property GoToItemID() As String
      Get
         Return mstrGoToItemID
      End Get
      Set(value As String)
         mstrGoToItemID = value
      End Set
   End Property

   Public Property TestOptions() As Long
      Get
         Return mlngTestOptions
      End Get
      Set(value As Long)
         mlngTestOptions = value
      End Set
   End Property

   Public Property Flags() As Long
      Get
         Return mlngFlags
      End Get
      Set(value As Long)
         mlngFlags = value
      End Set
   End Property

   ''' <summary>
   ''' Tests bit 1 of Flags. At start time, with a Navigator, the Navigator's Flags bit 1 can also
   ''' turn it on. For example, local Flags 0 and Navigator Flags 1 give True only while IsStart is
   ''' set.
   ''' </summary>
   Public ReadOnly Property AddReadingPassagePrintButton() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngFlags And 1L) = 1L OrElse (mobjNavigator.Flags And 1L) = 1L
         Else
            Return (mlngFlags And 1L) = 1L
         End If
      End Get
   End Property

   ''' <summary>
   ''' Each of these option getters works the same way. The local TestOptions bit is always
   ''' honoured, and the Navigator setting is ORed in only when IsStart is set and a Navigator
   ''' exists. For example, TestOptions 64 gives True whatever the Navigator says, while TestOptions
   ''' 0 depends on EnableViewSource only at start.
   ''' </summary>
   Public ReadOnly Property AllowRightClickMenu() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 64L) = 64L OrElse mobjNavigator.EnableViewSource
         Else
            Return (mlngTestOptions And 64L) = 64L
         End If
      End Get
   End Property

   Public ReadOnly Property DisplayRubies() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 256L) = 256L OrElse mobjNavigator.EnableRubies
         Else
            Return (mlngTestOptions And 256L) = 256L
         End If
      End Get
   End Property

   Public ReadOnly Property ShowItemTooltips() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 512L) = 512L OrElse mobjNavigator.EnableItemTooltips
         Else
            Return (mlngTestOptions And 512L) = 512L
         End If
      End Get
   End Property

   Public ReadOnly Property EnableTextToSpeech() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 1024L) = 1024L OrElse mobjNavigator.EnableTextToSpeech
         Else
            Return (mlngTestOptions And 1024L) = 1024L
         End If
      End Get
   End Property

   Public ReadOnly Property AutoReadInitialOnly() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 2048L) = 2048L OrElse mobjNavigator.AutoReadInitialOnly
         Else
            Return (mlngTestOptions And 2048L) = 2048L
         End If
      End Get
   End Property

   Public ReadOnly Property AutoReadAlways() As Boolean
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            Return (mlngTestOptions And 4096L) = 4096L OrElse mobjNavigator.AutoReadAlways
         Else
            Return (mlngTestOptions And 4096L) = 4096L
         End If
      End Get
   End Property

   ''' <summary>
   ''' A non-zero locally set FormID always wins. Zero falls back to the Navigator's FormID, but
   ''' only at start time with a Navigator present; otherwise zero is returned as it is.
   ''' </summary>
   Public Property FormID() As Long
      Get
         If IsStart AndAlso mobjNavigator IsNot Nothing Then
            If mlngFormID <> 0L Then
               Return mlngFormID
            Else
               Return mobjNavigator.FormID
            End If
         Else
            Return mlngFormID
         End If
      End Get
      Set(value As Long)
         mlngFormID = value
      End Set
   End Property

   ''' <summary>
   ''' Forced to True whenever MediaUrlOverride is non-empty, regardless of the stored flag.
   ''' </summary>
   Public Property IgnoreCache() As Boolean
      Get
         If Not String.IsNullOrEmpty(MediaUrlOverride) Then
            Return True
         Else
            Return mblnIgnoreCache
         End If
      End Get
      Set(value As Boolean)
         mblnIgnoreCache = value
      End Set
   End Property

   Public Property IgnoreITSProtocolParsing() As Boolean
      Get
         Return mblnIgnoreITSProtocolParsing
      End Get
      Set(value As Boolean)
         mblnIgnoreITSProtocolParsing = value
      End Set
   End Property

   Public Property ProgramID() As Long
      Get
         Return mlngProgramID
      End Get
      Set(value As Long)
         mlngProgramID = value
      End Set
   End Property

   ''' <summary>
   ''' Reads the Navigator's ResultID whenever a Navigator is attached, so the locally stored value
   ''' is visible only without one.
   ''' </summary>
   Public Property ResultID() As Long
      Get
         If mobjNavigator Is Nothing Then
            Return mlngResultID
         Else
            Return mobjNavigator.ResultID
         End If
      End Get
      Set(value As Long)
         mlngResultID = value
         ' Pushes the value into the Navigator only when its ResultID is still 0, so an existing
         ' Navigator result ID is never overwritten. In that case the getter keeps returning the
         ' Navigator's value, not the one just set.
         If mobjNavigator IsNot Nothing AndAlso mobjNavigator.ResultID = 0L Then
            mobjNavigator.ResultID = mlngResultID
         End If
      End Set
   End Property

   ''' <summary>
   ''' Reads the Navigator directly, so it needs NavigatorObject to be set first.
   ''' </summary>
   Private ReadOnly Property ReviewToCaller() As Boolean
      Get
         Return mobjNavigator.ReviewToCaller
      End Get
   End Property

   Public WriteOnly Property StorageObject() As IStorage
      Set(value As IStorage)
         mobjStorage = value
      End Set
   End Property

   Public WriteOnly Property NavigatorObject() As Navigator
      Set(value As Navigator)
         mobjNavigator = value
      End Set
   End Property

   Public Property Language() As String
      Get
         Return mstrLanguage
      End Get
      Set(value As String)
         mstrLanguage = value
      End Set
   End Property

   ''' <summary>
   ''' Maps the browser names listed here to a Generate.BrowserType. Several aliases share one type,
   ''' for example "MSIE" and "Internet Explorer". Any other string, including an empty one, becomes
   ''' EnumUnknown.
   ''' </summary>
   Public WriteOnly Property Browser() As String
      Set(value As String)
         Select Case value
            Case "Netscape", "Mozilla"
               mudtBrowserType = Generate.BrowserType.EnumNetscape
            Case "IE", "MSIE", "Microsoft Internet Explorer", "Internet Explorer"
               mudtBrowserType = Generate.BrowserType.EnumInternetExplorer
            Case "MAC Internet Explorer"
               mudtBrowserType = Generate.BrowserType.EnumIE5MAC
            Case "Firefox"
               mudtBrowserType = Generate.BrowserType.EnumFirefox
            Case "Safari", "AppleMAC-Safari", "AppleWebKit"
               mudtBrowserType = Generate.BrowserType.EnumSafari
            Case "Chrome"
               mudtBrowserType = Generate.BrowserType.EnumChrome
            Case Else
               mudtBrowserType = Generate.BrowserType.EnumUnknown
         End Select
      End Set
   End Property

   Public WriteOnly Property BrowserVersion() As String
      Set(value As String)
         ' Unparseable text such as "abc" leaves the version at 1, while "11" is stored as 11.
         ' Decimal.TryParse uses the current culture, so the decimal separator follows the
         ' server's culture settings.
         If Not Decimal.TryParse(value, mdecBrowserVersion) Then
            mdecBrowserVersion = 1D
         End If
      End Set
   End Property

   ''' <summary>
   ''' Each of these three getters calls GetPageNumber first, so the fields are refreshed before
   ''' being returned rather than read as they were cached.
   ''' </summary>
   Public ReadOnly Property CurrentLocation() As String
      Get
         GetPageNumber()
         Return mstrCurrentLocation
      End Get
   End Property

   Public ReadOnly Property CurrentNumber() As String
      Get
         GetPageNumber()
         Return mstrCurrentNumber
      End Get
   End Property

   Public ReadOnly Property CurrentMaxNumber() As String
      Get
         GetPageNumber()
         Return mstrCurrentMaxNumber
      End Get
   End Property

   ''' <summary>
   ''' Configures a new Generate from this object's current state before building. It copies browser
   ''' data, options, UI style and scramble setting, and wires GetVELTADORPrompt in as the prompt
   ''' callback so generated markup draws on the cached prompts. Properties must therefore be set
   ''' before calling. The Finally block releases the Generate even when ProcessXMLPage throws, so a
   ''' failed build does not leave it attached.
   ''' </summary>
   Public Function BuildXML(URIDList As String) As String
      Try
         BuildGenerate = New Generate With {.Browser = mudtBrowserType, .BrowserVersion = mdecBrowserVersion, .Target = Generate.TargetType.EnumXML, .TestOptions = TestOptions, .UIStyle = UIStyle, .GetVELTADORPrompt = New Generate.VELTADORPromptRetriever(AddressOf GetVELTADORPrompt), .Scramble = Scrambled, .QueryOptions = QueryOptions, .TestOverrides = TestOverrides, .DeliveryModes = DeliveryModes, .ConfiguredTools = ConfiguredTools, .EnableCutCopyPaste = EnableCutCopyPaste}
         Return ProcessXMLPage(URIDList)
      Finally
         BuildGenerate = Nothing
      End Try
   End Function

   ''' <summary>
   ''' Falls back to "default" when UIStyle is empty, which includes every case where
   ''' DisableUIAndZoom is set. The html element therefore always gets a class.
   ''' </summary>
   Private Function GetHtmlUIClass() As String
      Dim strClass As String = UIStyle
      If String.IsNullOrEmpty(strClass) Then
         strClass = "default"
      End If
      Return strClass
   End Function

   ''' <summary>
   ''' Builds a frameset page whose single frame loads the scoredialogpartial command, passing
   ''' GetQueryStringData and the language in the URL. The html lang attribute uses the two-letter
   ''' form of the language, while the query string passes Language as stored. The finished markup
   ''' then goes through ApplyMetaAndStrict before being returned.
   ''' </summary>
   Public Function BuildScoreDialog() As String
      Dim sb As New StringBuilder

      sb.AppendFormat("<html lang=""{0}"" class=""{1}""><head>", PublicUtility.ConvertThreeLetterLanguageToTwoLetterISOLanguageName(mstrLanguage), GetHtmlUIClass())
      sb.Append(Utility.NewLine)
      sb.Append("<meta name=""format-detection"" content=""telephone=no"" />")
      sb.Append(Utility.NewLine)
      sb.Append("<title>Score Dialog</title>")
      sb.Append(GetScoreDialogScript())
      sb.Append("</head>")
      sb.Append("<frameset rows='100%'><frame name='content' scrolling='yes' src='")
      sb.Append("veltador.aspx")
      sb.Append("?cmd=scoredialogpartial&data=")
      sb.Append(GetQueryStringData())
      sb.Append("&language=")
      sb.Append(Language)
      sb.Append("'></frameset>")
      sb.Append("</html>")

      Return ApplyMetaAndStrict(sb.ToString(), True)
   End Function

End Class
