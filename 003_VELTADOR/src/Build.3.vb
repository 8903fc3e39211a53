' Builds the HTML pages for simulation items and the instructions page. ProcessSimulation resolves
' the current item and, for a non-host item, the simulation document its SimulationURID attribute
' points to. It calls BuildSimulation for the full page, then either returns that page or stores
' it in mstrSimulationHtml and wraps it in a frameset through ParseFrame. BuildSimulation
' assembles the head, scripts, XML data blocks, hidden form fields and body, and fills three
' placeholders only at the very end, after any zoom factor is applied. BuildInstructions renders
' the item's Instructions text through ProcessPage and caches the HTML together with side entries
' for its flags. The methods share member state (mblnHasSecuredLinks, mstrItemType,
' mudtPageCaller, BuildGenerate), so when a flag is reset or set decides how the final output is
' post-processed.
Imports System.Text
Imports System.Xml
Imports System.Web.Caching
Imports System.Web.UI
Imports VELTADOR.Data.Cache
Imports ITS.Retrieval.Common
Imports ITS.AsyncResults
Imports ITS.Retrieval.Common.ResultsGenerationUtility
Imports ITS.TagParsing
Imports System.Collections.Generic

Imports ITS.Tools


Partial Public Class Build

#Region "Fields..."

#End Region

#Region "Build Functions..."

  ''' <summary>
  ''' Create the HTML code for simulations
  ''' </summary>
  ''' <param name="URID"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function BuildSimulation(URID As String) As String

    Dim objItem As Item
    Dim strSimulationURID As String
    Dim objSimuDoc As XmlDocument
    Dim objItemDoc As XmlDocument
    Dim strScript As String
    Dim strScoringScript As String
    Dim strScoringScriptLanguage As String
    Dim strVariables As String
    Dim strQstring As String
    Dim strQstrings() As String
    Dim intCount As Integer
    Dim strVELTADORReadLoad As String = Nothing
    Dim strVELTADORTop As String = Nothing
    Dim strClientScript As String = Nothing
    Dim strElementInfoXML As String
    Dim blnIsSimulationHost As Boolean = False
    Dim htmlBuilder As String = Nothing
    Dim strVELTADORMarkTooltip As String = Nothing
    Dim strVELTADORDiagnosticText As String = Nothing
    Dim blnShowDiagnostic As Boolean = Nothing
    Dim blnAllowMarking As Boolean
    Dim blnIsGrouped As Boolean
    Dim blnAllowSolution As Boolean
    Dim strVELTADORSolutionIcon As String
    Dim strVELTADORSolutionText As String
    Dim strVELTADORSolutionTooltip As String
    Dim blnDisplaySolutionInDisplayMode As Boolean
    Dim blnDisplaySolutionInPreviewMode As Boolean
    Dim strVELTADORCorrectIcon As String
    Dim strVELTADORIncorrectIcon As String
    Dim blnResultAvailable As Boolean
    Dim strVELTADORSolutionAlt As String
    Dim strVELTADORCorrectAlt As String
    Dim strVELTADORIncorrectAlt As String
    Dim blnIsReadOnly As Boolean
    Dim lngPresentationOptions As Long

    ' The presentation options are read once here and passed unchanged as the second-to-last
    ' argument of ConfigurePage.
    lngPresentationOptions = mobjNavigator.PresentationOptions

    VELTADOR.Storage.VELTADORUtility.GetCache(IgnoreCache)

    'initialize output
    mstrItemType = "HTMLSimulation"

    ' The page is treated as holding a single item: only the item at index 1 of the current page
    ' is rendered, and its ItemType decides whether it is the simulation host.
    objItem = CType(mobjNavigator.CurrentPage.Items(1), Item)
    ' The comparison is ordinal and case-sensitive, so "simulationhost" does not count as a host.
    If objItem.ItemType.Equals("SimulationHost", StringComparison.Ordinal) Then blnIsSimulationHost = True

    ' This records that the page is being produced through the item build path; BuildInstructions
    ' sets EnumBuildDisplay instead before calling ProcessPage.
    mudtPageCaller = EnumPageCaller.EnumBuildItem

    'Get the HTML to be displayed
    If String.IsNullOrEmpty(htmlBuilder) Then

      ' compose HTML. This consists of several parts
      BuildGenerate = New Generate()
      BuildGenerate.Browser = mudtBrowserType
      BuildGenerate.BrowserVersion = mdecBrowserVersion
      BuildGenerate.TestOptions = Me.TestOptions
      BuildGenerate.ItemPreviewMode = Me.ItemPreviewMode
      BuildGenerate.UIStyle = Me.UIStyle
      BuildGenerate.GetVELTADORPrompt = AddressOf GetVELTADORPrompt
      BuildGenerate.Scramble = Me.Scrambled
      BuildGenerate.QueryOptions = Me.QueryOptions
      BuildGenerate.TestOverrides = Me.TestOverrides
      BuildGenerate.DeliveryModes = Me.DeliveryModes
      BuildGenerate.ConfiguredTools = Me.ConfiguredTools
      BuildGenerate.EnableCutCopyPaste = EnableCutCopyPaste

      'Get the button icons and texts
      With mobjStorage
        Dim strTheme As String

        strTheme = mobjNavigator.CurrentPage.UIName

        ' The add-in for the page's UI name and language must be loaded before any
        ' GetAddinProperty call below, because all the icon, text and tooltip lookups read from
        ' it.
        .LoadAddin(strTheme, mstrLanguage)

        ' set marking tooltip and text
        Select Case mobjNavigator.CurrentPage.MarkType
          ' Both the item-level and page-level variants of Guess and Mark pick the tooltip and
          ' text here. Any other mark type leaves mstrMarkText unchanged and the tooltip Nothing.
          Case Page.EnumMarkType.mtGuess, Page.EnumMarkType.mtGuessPage
            strVELTADORMarkTooltip = .GetAddinProperty("GuessTooltip", mstrLanguage)
            mstrMarkText = .GetAddinProperty("GuessText", mstrLanguage)
            If String.IsNullOrEmpty(mstrMarkText) Then
              ' The literal fallback applies when the add-in has no GuessText, or has an empty
              ' one.
              mstrMarkText = "Guess"
            End If
          Case Page.EnumMarkType.mtMark, Page.EnumMarkType.mtMarkPage
            strVELTADORMarkTooltip = .GetAddinProperty("MarkTooltip", mstrLanguage)
            mstrMarkText = .GetAddinProperty("MarkText", mstrLanguage)
            If String.IsNullOrEmpty(mstrMarkText) Then
              mstrMarkText = "Mark"
            End If
        End Select


        strVELTADORSolutionIcon = .GetAddinProperty("SolutionIcon", mstrLanguage)
        strVELTADORCorrectIcon = .GetAddinProperty("CorrectIcon", mstrLanguage)
        strVELTADORIncorrectIcon = .GetAddinProperty("IncorrectIcon", mstrLanguage)
        strVELTADORSolutionText = .GetAddinProperty("SolutionText", mstrLanguage)
        strVELTADORSolutionTooltip = .GetAddinProperty("SolutionTooltip", mstrLanguage)

        ' Alt texts always end up non-empty. The solution alt falls back first to SolutionText and
        ' then to "Display Solutions"; for example, with SolutionIconAlt and SolutionText both
        ' empty, the alt is "Display Solutions".
        strVELTADORCorrectAlt = Utility.DefaultIfNullOrEmpty(.GetAddinProperty("CorrectIconAlt", mstrLanguage), "Correct")
        strVELTADORIncorrectAlt = Utility.DefaultIfNullOrEmpty(.GetAddinProperty("IncorrectIconAlt", mstrLanguage), "Incorrect")
        strVELTADORSolutionAlt = Utility.DefaultIfNullOrEmpty(.GetAddinProperty("SolutionIconAlt", mstrLanguage), Utility.DefaultIfNullOrEmpty(strVELTADORSolutionText, "Display Solutions"))

        ' mstrQuitMessage is a member, so this value outlives the call.
        mstrQuitMessage = .GetAddinProperty("QuitMessage", mstrLanguage)

      End With

      'Get the page variables needed by the page object

      With mobjNavigator.CurrentPage
        blnIsGrouped = .IsGrouped
        ' Marking is offered only for the item-level mtGuess and mtMark types. A page whose
        ' MarkType is mtMarkPage gets blnAllowMarking = False even when AllowMarking is true.
        blnAllowMarking = .AllowMarking AndAlso (.MarkType = Page.EnumMarkType.mtGuess OrElse .MarkType = Page.EnumMarkType.mtMark)
        strVELTADORDiagnosticText = .DiagnosticString
        ' In normal test mode the page's own settings decide read-only and solution display, and
        ' solutions appear in preview only once the navigator reports the test complete. In every
        ' other mode the page is forced to read-only with results and solutions shown.
        If mobjNavigator.TestMode = Navigator.EnumTestMode.etmNormal Then
          blnIsReadOnly = .IsReadOnly
          blnAllowSolution = .AllowSolution
          blnDisplaySolutionInPreviewMode = False
          blnDisplaySolutionInDisplayMode = blnAllowSolution
          If mobjNavigator.IsComplete Then
            blnResultAvailable = True
            blnDisplaySolutionInPreviewMode = blnAllowSolution
          End If
          ' Length is converted to Boolean here, so any non-empty diagnostic string counts as
          ' True. Only then is AllowDiagnostics copied; otherwise blnShowDiagnostic keeps the
          ' False it got from Nothing.
          If strVELTADORDiagnosticText.Length Then blnShowDiagnostic = .AllowDiagnostics
        Else
          blnIsReadOnly = True
          blnAllowSolution = True
          blnDisplaySolutionInDisplayMode = True
          blnResultAvailable = True
          blnDisplaySolutionInPreviewMode = True
          If strVELTADORDiagnosticText.Length Then blnShowDiagnostic = .AllowDiagnostics
        End If


      End With
      'Create the icon html text that will be needed to display the icons onthe page
      strVELTADORSolutionIcon = CreateImageIconTag(strVELTADORSolutionIcon, strVELTADORSolutionAlt, "ITSSolutionIcon", "button")
      ' The raw icon values from the add-in are replaced by full image tags. The solution icon
      ' passes "button" as its last argument, while the correct and incorrect icons pass an empty
      ' string.
      strVELTADORCorrectIcon = CreateImageIconTag(strVELTADORCorrectIcon, strVELTADORCorrectAlt, "ITSCorrectIcon", "")
      strVELTADORIncorrectIcon = CreateImageIconTag(strVELTADORIncorrectIcon, strVELTADORIncorrectAlt, "ITSIncorrectIcon", "")


      ' generate the html for the page
      BuildGenerate = New Generate()
      BuildGenerate.Browser = mudtBrowserType
      BuildGenerate.BrowserVersion = mdecBrowserVersion
      BuildGenerate.TestOptions = Me.TestOptions
      BuildGenerate.ItemPreviewMode = Me.ItemPreviewMode
      BuildGenerate.UIStyle = Me.UIStyle
      BuildGenerate.GetVELTADORPrompt = AddressOf GetVELTADORPrompt
      BuildGenerate.Scramble = Me.Scrambled
      BuildGenerate.QueryOptions = Me.QueryOptions
      BuildGenerate.TestOverrides = Me.TestOverrides
      BuildGenerate.DeliveryModes = Me.DeliveryModes
      BuildGenerate.ConfiguredTools = Me.ConfiguredTools
      BuildGenerate.EnableCutCopyPaste = EnableCutCopyPaste

      ' ConfigurePage receives the flags and icon tags computed above. A change to how any of them
      ' is derived changes what PageScript emits further down.
      BuildGenerate.ConfigurePage(blnIsGrouped, blnAllowMarking, mstrMarkText, strVELTADORMarkTooltip, blnShowDiagnostic, _
            strVELTADORDiagnosticText, blnAllowSolution, strVELTADORSolutionIcon, strVELTADORSolutionText, strVELTADORSolutionTooltip, _
            blnDisplaySolutionInPreviewMode, blnDisplaySolutionInDisplayMode, blnResultAvailable, strVELTADORCorrectIcon, _
            strVELTADORIncorrectIcon, blnIsReadOnly, False, lngPresentationOptions, 0D)

      Dim intSequence As Integer
      Dim intScore As Integer

      intSequence = objItem.Sequence
      ' A sequence of 0 is sent to ConfigureItem as 1, so an unsequenced item is numbered as the
      ' first.
      If intSequence = 0 Then intSequence = 1

      ' DiagnosticCode becomes the score only when it is numeric. For example, "3" gives 3, while
      ' "abc" or an empty code gives 0.
      If Utility.IsStringNumeric(objItem.DiagnosticCode, Nothing) Then
        intScore = Convert.ToInt32(objItem.DiagnosticCode)
      Else
        intScore = 0
      End If

      BuildGenerate.ConfigureItem("HTMLSimulation", False, 1, objItem.ItemID, intSequence, "", 0, 1, objItem.IsMarked, objItem.IsMarkedForComment, objItem.IsCorrect, _
            intScore, "", False, False, 0, "", "", "", False, "", "", False, 0, False, "", "", "", True, 0, 0, "", _
            Nothing, Nothing, Nothing, "", False, 0.5D, 0, 0, objItem.ItemElement, objItem.ResultItemElement)

      Dim rstrHTML As New StringBuilder()
      ' The buffer is pre-sized to 64000 characters so that appending the large script blocks
      ' rarely forces a reallocation.
      rstrHTML.Capacity = 64000


      ' retrieving the handle of the Item XML document
      objItemDoc = mobjStorage.GetItem(URID, mstrLanguage)
      ' The XML attribute names a resource for the reporting-item XML block. Backslashes become
      ' forward slashes, so "a\b.xml" is looked up as "a/b.xml"; an empty value skips that block
      ' later on.
      strElementInfoXML = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(objItemDoc.DocumentElement, "XML", "").Replace("\"c, "/"c)

      ' determine whether or not the invokee is the simulation item or the simulation host item
      If Not blnIsSimulationHost Then

        ' current page is not the simulation host

        ' retrieve the URID of the simulation item
        strSimulationURID = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(objItemDoc.DocumentElement, "SimulationURID", "").Replace("\"c, "/"c)

        ' retrieve handle of the simulation host XML document
        objSimuDoc = mobjStorage.GetItem(strSimulationURID, mstrLanguage)
      Else

        ' current page is the simulation host itself

        ' set simulation item URID to the current item URID
        strSimulationURID = URID

        ' set simulation item XML document to the current document
        objSimuDoc = objItemDoc
      End If

      ' parse instructions for string substitution, images and multiple language support
      strScript = ParseStrings(objSimuDoc.DocumentElement.InnerText)

      ' process conditional presentation tags
      Utility.ParseConditionalHtmlPresentationTags(strScript, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

      ' This key string describes the test options, UI style, user agent and delivery settings in
      ' effect. It is passed to ParseITSProtocol for both extracted script parts.
      Dim strConditionalHtmlCacheKeys As String = Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)


      ' parse and process <VELTADORItemSimuScript> and <VELTADORItemSimuScriptOnLoad> tags
      ParseSimuTags(strScript, strVELTADORReadLoad, strVELTADORTop, strClientScript)

      ' process backend script variables
      strVELTADORReadLoad = ParseITSProtocol(strVELTADORReadLoad, strConditionalHtmlCacheKeys)
      ' After ParseSimuTags the script text is split into three parts, each with its own place in
      ' the page. The on-load part goes at the end of the head, the top part after the form just
      ' before </body>, and the client script inside the opening body tag.
      strVELTADORTop = ParseITSProtocol(strVELTADORTop, strConditionalHtmlCacheKeys)

      ' add head (placing VELTADOR variables and JavaScript functions)
      rstrHTML.AppendFormat("<html lang=""{0}"" class=""{1}""><head>", PublicUtility.ConvertThreeLetterLanguageToTwoLetterISOLanguageName(mstrLanguage), GetHtmlUIClass())
      ' The html element carries the two-letter ISO code converted from the three-letter
      ' mstrLanguage, plus the class from GetHtmlUIClass.
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append("<meta name=""format-detection"" content=""telephone=no"" />")
      rstrHTML.Append(Utility.NewLine)

      ' Add a meta tag to switch to UTF-8
      If mstrLanguage.Equals("JPN", StringComparison.Ordinal) Then
        ' The explicit UTF-8 meta tag is added only for "JPN" (ordinal, case-sensitive); every
        ' other language relies on the response headers.
        rstrHTML.Append("<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />")
        rstrHTML.Append(Utility.NewLine)
      End If

      'add the CSS Normalize decleration to the head of the HTML text to be generated
      If mobjNavigator.NormalizeCSS Then
        ' The Normalize stylesheet is linked before any other script or style, so that rules
        ' emitted later in the head can override it.
        rstrHTML.Append(Utility.CreateDynamicCSSTag("styles/Normalize.css", IgnoreCache, ""))
        rstrHTML.Append(Utility.NewLine)
      End If

      ' This array is declared before the jQuery and FirstScripts tags, so it already exists when
      ' those and all later scripts run.
      rstrHTML.Append("<script>var vFailedScripts = new Array();</script>") ' to report broken scripts
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append(JQueryScript())
      rstrHTML.Append(Utility.NewLine)

      ' specify the base FACETS cross page script reference
      rstrHTML.Append(Utility.CreateDynamicScriptTag("scripts/FirstScripts.js", IgnoreCache))
      ' jQuery is emitted before FirstScripts.js; keep that order when adding scripts that depend
      ' on either.
      rstrHTML.Append(Utility.NewLine)

      ' add XML block from simulation item
      strQstring = mobjStorage.GetString(strSimulationURID & "_XML", mstrLanguage)
      ' Simulation XML is stored as a string under the simulation URID plus "_XML". For example, a
      ' simulation "Sims/Bank" reads key "Sims/Bank_XML", and an empty result omits the simxml
      ' block.
      If Not String.IsNullOrEmpty(strQstring) Then
        rstrHTML.Append("<xml id=""simxml"">")
        rstrHTML.Append(strQstring)
        rstrHTML.Append("</xml>")
        rstrHTML.Append(Utility.NewLine)
      End If
      Dim bytebuffer As Byte()

      If Not String.IsNullOrEmpty(strElementInfoXML) Then
        bytebuffer = mobjStorage.GetResourceData(strElementInfoXML, mstrLanguage, False)
        ' add XML block from Current Reporting item
        If bytebuffer IsNot Nothing AndAlso bytebuffer.Length <> 0 Then
          ' The resource bytes are decoded as UTF-16 (Encoding.Unicode), so the stored resource
          ' must be in that encoding. The decoded text goes through GetCompletedString together
          ' with the current ResultID before it is embedded.
          strQstring = GetCompletedString(System.Text.Encoding.Unicode.GetString(bytebuffer), mobjNavigator.ResultID)
          If Not String.IsNullOrEmpty(strQstring) Then
            rstrHTML.Append("<xml id=""simitemxml"">")
            rstrHTML.Append(strQstring)
            rstrHTML.Append("</xml>")
            rstrHTML.Append(Utility.NewLine)
          End If
        End If
        ' The buffer is released as soon as its XML has been appended.
        bytebuffer = Nothing
      End If

      ' add header variable block
      rstrHTML.Append("%HEADERVARIABLES%")
      ' The %HEADERVARIABLES% marker is replaced with GetHeaderVariables(False) only in the final
      ' Return, after the zoom factor has been applied.
      rstrHTML.Append(Utility.NewLine)

      Dim strContainerPath As String
      Dim lngSlash As Integer

      ' page item container path
      strContainerPath = objItem.URID.Replace("\"c, "/"c)
      lngSlash = strContainerPath.LastIndexOf("/", StringComparison.Ordinal)
      ' The container is the item URID minus its last segment. For example, "Tests\Sim\Item1"
      ' becomes "Tests/Sim/Item1", the last slash is at index 9, and the result is "Tests/Sim". A
      ' URID with no slash or backslash gives -1 here, and Substring then throws.
      strContainerPath = strContainerPath.Substring(0, lngSlash)

      ' add container variable block
      rstrHTML.Append("<script>var vContainer='")
      rstrHTML.Append(strContainerPath)
      rstrHTML.Append("'; function VELTADORDynamicOnLoad() { /*ITDONLOADCODE*/ }</script>")
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append(GetSimulationScript())
      rstrHTML.Append(Utility.NewLine)

      ' add the page script
      rstrHTML.Append(BuildGenerate.PageScript(False, False))
      ' PageScript is emitted after GetSimulationScript and before the Qstrings block and scoring
      ' script, so those later blocks run after both.
      rstrHTML.Append(Utility.NewLine)

      ' generate simulation variables

      ' retrieve list of variables
      strVariables = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objSimuDoc.DocumentElement, "Variables", "", mobjStorage, mstrLanguage)
      ' Variables holds a comma-separated list of names; Length is converted to Boolean, so an
      ' empty list skips the whole Qstrings block.
      If strVariables.Length Then

        ' build simulation variable statements
        strQstrings = strVariables.Split(",".ToCharArray)
        rstrHTML.Append("<script>")
        rstrHTML.Append(Utility.NewLine)
        rstrHTML.Append("var Qstrings = new Array();")
        rstrHTML.Append(Utility.NewLine)
        For intCount = 0 To strQstrings.GetUpperBound(0)
          rstrHTML.Append("Qstrings['")
          rstrHTML.Append(strQstrings(intCount))
          rstrHTML.Append("']='")
          ' Each value is read from storage under simulation URID + "_VAR_" + name and escaped for
          ' a single-quoted JavaScript string. Backslashes must be doubled before quotes are
          ' escaped: it's becomes it\'s, and a\b becomes a\\b. In the reverse order, the backslash
          ' added for the quote would itself be doubled (it\\'s), which ends the string early.
          rstrHTML.Append(mobjStorage.GetString(strSimulationURID & "_VAR_" & strQstrings(intCount), mstrLanguage).Replace("\", "\\").Replace("'", "\'"))
          rstrHTML.Append("';")
          rstrHTML.Append(Utility.NewLine)
        Next
        rstrHTML.Append("</script>")
        rstrHTML.Append(Utility.NewLine)

      End If

      strScoringScript = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objItemDoc.DocumentElement, "ScoringScript", "", mobjStorage, mstrLanguage)
      ' Both values are read from the current item document, not the simulation document, so in a
      ' non-host page the scoring script belongs to the invoking item.
      strScoringScriptLanguage = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objItemDoc.DocumentElement, "ScoringScriptLanguage", "", mobjStorage, mstrLanguage)

      If Not String.IsNullOrWhiteSpace(strScoringScript) Then

        ' Parse descriptions and variables out
        strScoringScript = ParseStrings(strScoringScript)

        ' A language such as "javascript" produces <script type="text/javascript">; an empty or
        ' whitespace language gives a plain script tag.
        If Not String.IsNullOrWhiteSpace(strScoringScriptLanguage) Then
          rstrHTML.Append("<script type=""text/")
          rstrHTML.Append(strScoringScriptLanguage)
          rstrHTML.Append(""">")
          rstrHTML.Append(Utility.NewLine)
        Else
          rstrHTML.Append("<script>")
          rstrHTML.Append(Utility.NewLine)
        End If

        rstrHTML.Append(strScoringScript)
        rstrHTML.Append(Utility.NewLine)
        rstrHTML.Append("</script>")
      End If

      rstrHTML.Append(Utility.NewLine)

      ' The page script, key-block script and then the on-load simulation content close out the
      ' head, in that order, so the simulation content can use everything defined before it.
      rstrHTML.Append(GetPageScript())
      rstrHTML.Append(Utility.NewLine)

      ' Get keyblock script and add it
      rstrHTML.Append(GetKeyBlockScript())
      rstrHTML.Append(Utility.NewLine)

      ' add the <VELTADORItemSimuScriptOnLoad> tag content
      rstrHTML.Append(strVELTADORReadLoad)
      rstrHTML.Append(Utility.NewLine)

      ' complete head
      rstrHTML.Append("</head>")
      rstrHTML.Append(Utility.NewLine)

      ' VELTADORFirstAction runs on body load. strClientScript is inserted verbatim as extra body
      ' attributes.
      rstrHTML.Append("<body onload=""VELTADORFirstAction()"" ")

      ' strClientScript is inserted verbatim into the body tag, after the fixed onload attribute.
      If Not String.IsNullOrEmpty(strClientScript) Then
        rstrHTML.Append(" ")
        rstrHTML.Append(strClientScript)
      End If

      ' complete opening body tag
      rstrHTML.Append(">")
      rstrHTML.Append(Utility.NewLine)

      ' add needed form elements
      rstrHTML.Append("<form id=""VELTADOR-ITEM"" name=""VELTADOR-ITEM"" method=""post"" autocomplete=""off"" target=""ElementDisplayFrame""")
      ' The role attribute is written only when the NoScreenReaderAccessibility bit is clear in
      ' TestOptions; any value with that bit set omits it.
      If (TestOptions And ITSTestOptions.NoScreenReaderAccessibility) = 0 Then
        rstrHTML.Append(" role=""application""")
      End If
      rstrHTML.Append(">")

      rstrHTML.Append(Utility.NewLine)
      ' R1 carries the saved answer. Its %SIMULATIONANSWER% marker is replaced in the final Return
      ' with objItem.Answer, attribute-encoded because it sits inside value="".
      rstrHTML.Append("<input type=""hidden"" id=""R1"" name=""R1"" value=""%SIMULATIONANSWER%"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<span style=""display:none;""><input id=""C1"" name=""C1"" type=""checkbox"" value=""true""")
      ' The hidden C1 checkbox is pre-checked when the item is already marked, so the mark state
      ' is posted back with the form.
      If objItem.IsMarked Then
        rstrHTML.Append(" checked")
      End If
      rstrHTML.Append("></span>")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""D1"" name=""D1"" type=""hidden"" value="""">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""S1"" name=""S1"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""CurrentItems"" name=""CurrentItems"" type=""hidden"" value=""")
      ' CurrentItems, CurrentIWItems and CurrentItemKeys identify the single item rendered on this
      ' page.
      rstrHTML.Append(objItem.ItemID)
      rstrHTML.Append(""">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""CurrentIWItems"" name=""CurrentIWItems"" type=""hidden"" value=""")
      rstrHTML.Append(objItem.IWItemDescription)
      rstrHTML.Append(""">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""CurrentItemKeys"" name=""CurrentItemKeys"" type=""hidden"" value=""")
      rstrHTML.Append(objItem.ID)
      rstrHTML.Append(""">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""Variables"" name=""Variables"" type=""hidden"" value="""">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""NavigationTime"" name=""NavigationTime"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""NavigationCMD"" name=""NavigationCMD"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""TimeToPageStart"" name=""TimeToPageStart"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""TimeToPageEnd"" name=""TimeToPageEnd"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""TimeSpentOnObject"" name=""TimeSpentOnObject"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""RationaleTimeSpent"" name=""RationaleTimeSpent"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""SaveCounter"" name=""SaveCounter"" type=""hidden"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""TimeoutAction"" name=""TimeoutAction"" type=""hidden"" value=""0"">")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("<input id=""UTCO"" name=""UTCO"" type=""hidden"" value="""">")
      rstrHTML.Append(Utility.NewLine)

      ' PC posts 0 for an incomplete item and 1 for a complete one.
      If objItem.IsComplete = False Then
        'If the item is not complete set the ProcessComplete flag to 0
        rstrHTML.Append("<input id=""PC"" name=""PC"" type=""hidden"" value=""0"">")
      Else
        'If the item is complete set the ProcessComplete flag to 1
        rstrHTML.Append("<input id=""PC"" name=""PC"" type=""hidden"" value=""1"">")
      End If
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append("<input name=""MarkPage"" type=""hidden""  value=""")
      rstrHTML.Append(mblnMarkPage)
      rstrHTML.Append(""">")
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append("<input id=""Actions"" name=""Actions"" type=""hidden"" value="""">")
      rstrHTML.Append(Utility.NewLine)

      rstrHTML.Append("</form>")
      rstrHTML.Append(Utility.NewLine)

      ' complete page
      rstrHTML.Append(strVELTADORTop)
      ' The top section from ParseSimuTags is placed after the form, so its content renders below
      ' the hidden fields.
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("</body>")
      rstrHTML.Append(Utility.NewLine)
      rstrHTML.Append("</html>")
      rstrHTML.Append(Utility.NewLine)

      ' retrieve string from string builder
      htmlBuilder = rstrHTML.ToString

      ' The builder is dropped here; only the finished string is used from now on.
      rstrHTML = Nothing

    End If

    ' The zoom factor is applied to the text while it still holds the three placeholders. The
    ' values substituted afterwards are therefore never passed through ApplyZoomFactor.
    If CanApplyZoomFactor() Then
      htmlBuilder = ApplyZoomFactor(htmlBuilder)
    End If

    ' complete the header variables
    If mblnHasSecuredLinks Then
      ' With secured links, the placeholders for header variables and answer are filled first,
      ' then ParseSecuredLinks runs with the current ResultID, then the on-load placeholder is
      ' filled. ApplyMetaAndStrict and ParsePageVariables always run last. The other branch
      ' differs only in skipping ParseSecuredLinks.
      Return ParsePageVariables(ApplyMetaAndStrict(ParseSecuredLinks(htmlBuilder.Replace("%HEADERVARIABLES%", GetHeaderVariables(False)).Replace("%SIMULATIONANSWER%", System.Web.HttpUtility.HtmlAttributeEncode(objItem.Answer)), mobjNavigator.ResultID).Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(AllowRightClickMenu, False)), False))
    Else
      Return ParsePageVariables(ApplyMetaAndStrict(htmlBuilder.Replace("%HEADERVARIABLES%", GetHeaderVariables(False)).Replace("%SIMULATIONANSWER%", System.Web.HttpUtility.HtmlAttributeEncode(objItem.Answer)).Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(AllowRightClickMenu, False)), False))
    End If

  End Function

  ''' <summary>
  ''' A cached copy of the rendered instructions is used when one exists. Otherwise the item
  ''' document is rendered and stored, and then the per-request steps (uncachable tags, annotations,
  ''' zoom, secured links) run on either result.
  ''' </summary>
  Friend Function BuildInstructions(URID As String) As String

    Dim htmlBuilder As String = Nothing
    Dim objItemDoc As XmlDocument
    Dim objCache As Cache
    Dim strKey As String = Nothing
    Dim location As String = Nothing
    Dim strUIStyle As String = UIStyle

    ' Without a cache, strKey stays Nothing and mblnCachePotential is not set here, so the page is
    ' built fresh and the uncachable re-parse further down is skipped unless that flag was already
    ' set.
    objCache = VELTADOR.Storage.VELTADORUtility.GetCache(IgnoreCache)
    If objCache IsNot Nothing Then
      ' The key joins program, form, URID with forward slashes, scramble flag, language and
      ' conditional-HTML keys, then upper-cases it all. For example, P1, F1, "a\b", Scrambled True
      ' and ENG give "P1|F1|A/B|BUILDINSTRUCTIONS|1|ENG|" followed by the upper-cased conditional
      ' keys.
      strKey = String.Format("{0}|{1}|{2}|BUILDINSTRUCTIONS|{3}|{4}|{5}", ProgramID, FormID, URID.Replace("\"c, "/"c), Convert.ToInt32(Scrambled), mstrLanguage, Utility.GetConditionalHtmlCacheKeys(TestOptions, strUIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)).ToUpperInvariant()
      htmlBuilder = CType(objCache(strKey), String)
      ' This is set whenever a cache exists, hit or miss, so the uncachable re-parse below runs
      ' for both cached and fresh HTML.
      mblnCachePotential = True

      If htmlBuilder Is Nothing Then
        ' On a miss, the resource file location is kept so each cache entry written below can
        ' depend on that file.
        location = mobjStorage.GetResourceLocationFromURID(URID)
      Else
        ' On a hit, the item type and flags come from the side entries written with the HTML. The
        ' secured-link and uncachable flags count as set when their entry merely exists; when it
        ' is absent, the member keeps its current value. The annotation setting takes the stored
        ' number, or 0 when there is none.
        mstrItemType = CType(objCache(strKey & "|ItemType"), String)
        If objCache(strKey & "|HasSecuredLinks") IsNot Nothing Then
          mblnHasSecuredLinks = True
        End If
        If objCache(strKey & "|HasUncachables") IsNot Nothing Then
          mblnHasUncachables = True
        End If
        If objCache(strKey & "|EnableAnnotations") IsNot Nothing Then
          mintEnableAnnotations = Convert.ToInt32(objCache(strKey & "|EnableAnnotations"))
        Else
          mintEnableAnnotations = 0
        End If

      End If
    End If

    If htmlBuilder Is Nothing Then
      ' compose HTML. This consists of several parts
      Try
        'create a new instance of  BuildGenerate
        BuildGenerate = New Generate()
        BuildGenerate.Browser = mudtBrowserType
        BuildGenerate.BrowserVersion = mdecBrowserVersion
        BuildGenerate.TestOptions = Me.TestOptions
        BuildGenerate.ItemPreviewMode = Me.ItemPreviewMode
        BuildGenerate.UIStyle = Me.UIStyle
        BuildGenerate.GetVELTADORPrompt = AddressOf GetVELTADORPrompt
        BuildGenerate.Scramble = Me.Scrambled
        BuildGenerate.QueryOptions = Me.QueryOptions
        BuildGenerate.TestOverrides = Me.TestOverrides
        BuildGenerate.DeliveryModes = Me.DeliveryModes
        BuildGenerate.ConfiguredTools = Me.ConfiguredTools
        BuildGenerate.EnableCutCopyPaste = EnableCutCopyPaste

        ' retrieve the handle of the Item XML document
        objItemDoc = CType(mobjStorage.GetItem((CType(mobjNavigator.CurrentPage.Items(1), Item)).URID, mstrLanguage).Clone(), XmlDocument)
        ' The whole body of the clone becomes the language-specific Instructions attribute value;
        ' an empty value renders an empty page.
        objItemDoc.DocumentElement.InnerText = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objItemDoc.DocumentElement, "Instructions", "", mobjStorage, mstrLanguage)

        ' set page caller flag
        mudtPageCaller = EnumPageCaller.EnumBuildDisplay
        ' Both branches render the same way; the second also stores the result, because only there
        ' do a cache and a key exist.
        If objCache Is Nothing OrElse strKey Is Nothing Then
          htmlBuilder = ProcessPage(URID, "", "", objItemDoc, False)
        Else

          htmlBuilder = ProcessPage(URID, "", "", objItemDoc, False)

          ' This collects the side-entry keys as a comma-separated list that starts with the
          ' ItemType key. For example, with secured links and annotations it becomes
          ' "KEY|ItemType,KEY|HasSecuredLinks,KEY|EnableAnnotations".
          Dim strDependency As New StringBuilder(strKey & "|ItemType")

          ' Every entry depends on the resource file and on the executing assembly's file, so a
          ' change to either evicts it. Each entry also has a sliding expiration of
          ' GetSlidingExpiration() milliseconds and no absolute expiry.
          objCache.Insert(strKey & "|ItemType", mstrItemType, New CacheDependency(New String() {location, VELTADOR.Storage.VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADOR.Storage.VELTADORUtility.GetSlidingExpiration()))

          If mblnHasSecuredLinks Then

            ' Flag entries are written only when the flag is set, which matches the read path,
            ' where presence alone means True.
            objCache.Insert(strKey & "|HasSecuredLinks", True, New CacheDependency(New String() {location, VELTADOR.Storage.VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADOR.Storage.VELTADORUtility.GetSlidingExpiration()))
            strDependency.Append(",")
            strDependency.Append(strKey)
            strDependency.Append("|HasSecuredLinks")

          End If
          If mblnHasUncachables Then
            objCache.Insert(strKey & "|HasUncachables", True, New CacheDependency(New String() {location, VELTADOR.Storage.VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADOR.Storage.VELTADORUtility.GetSlidingExpiration()))
            strDependency.Append(",")
            strDependency.Append(strKey)
            strDependency.Append("|HasUncachables")
          End If

          If mintEnableAnnotations <> 0 Then
            ' The annotation value is stored only when it is non-zero; a missing entry is read
            ' back as 0.
            objCache.Insert(strKey & "|EnableAnnotations", mintEnableAnnotations, New CacheDependency(New String() {location, VELTADOR.Storage.VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADOR.Storage.VELTADORUtility.GetSlidingExpiration()))
            strDependency.Append(",")
            strDependency.Append(strKey)
            strDependency.Append("|EnableAnnotations")
          End If

          ' The HTML entry is inserted last and also depends on every side-entry key collected
          ' above. It is evicted together with them, so a cached page is never read back without
          ' its flags.
          objCache.Insert(strKey, htmlBuilder, New CacheDependency(New String() {location, VELTADOR.Storage.VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}, strDependency.ToString().Split(",".ToCharArray())), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADOR.Storage.VELTADORUtility.GetSlidingExpiration()))

        End If
      Finally
        ' BuildGenerate is cleared even when ProcessPage throws, so a later build never reuses
        ' this configured instance.
        BuildGenerate = Nothing
      End Try
    End If

    If mblnCachePotential AndAlso mblnHasUncachables Then
      ' When uncachable content was found, ParseTags runs again on each request, whether the HTML
      ' came from the cache or was just built.
      htmlBuilder = ParseTags(htmlBuilder, True)

      ' A zoom image script is written just before </head>. The count and array are then reset, so
      ' the same script is not inserted again by a later call.
      If ZoomImageCount > 0 Then
        ' Cached Zoom script has to be re-inserted

        htmlBuilder = htmlBuilder.Replace("</head>", vbNewLine & "<script>" & vbNewLine & ZoomImageJavascriptArray.ToString() & "</script>" & vbNewLine & "</head>")

        ZoomImageCount = 0
        ZoomImageJavascriptArray = Nothing
      End If
    End If

    If mintEnableAnnotations <> 0 Then
      ' Annotations are applied after the uncachable re-parse and before the zoom factor.
      htmlBuilder = AnnotatePage(htmlBuilder, URID)
    End If

    If CanApplyZoomFactor() Then
      htmlBuilder = ApplyZoomFactor(htmlBuilder)
    End If


    If mblnHasSecuredLinks Then

      ' Secured links are resolved with the current ResultID before the on-load placeholder is
      ' filled, and ApplyMetaAndStrict is always the final step.
      Return ApplyMetaAndStrict(ParseSecuredLinks(htmlBuilder, mobjNavigator.ResultID).Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(AllowRightClickMenu, False)), False)
    Else

      Return ApplyMetaAndStrict(htmlBuilder.Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(AllowRightClickMenu, False)), False)

    End If


  End Function

  ''' <summary>
  ''' Builds simulation
  ''' </summary>
  ''' <param name="IsSimulationHost">Called on a simulation item or team item</param>
  Private Function ProcessSimulation(IsSimulationHost As Boolean) As String

    Dim strHTML As String
    Dim strFrame As String
    Dim strItemDisplayURID As String
    Dim objItemDoc As XmlDocument
    Dim strSimulationURID As String
    Dim objSimuDoc As XmlDocument

    ' mstrSimulationHtml is cleared and mblnHasSecuredLinks reset before BuildSimulation runs,
    ' because BuildSimulation's final step branches on that flag.
    strHTML = Nothing

    ' initialize output
    mstrSimulationHtml = String.Empty

    ' Reset the flags before processing the secured objects
    mblnHasSecuredLinks = False

    ' get URID of the item to display
    strItemDisplayURID = (CType(mobjNavigator.CurrentPage.Items(1), Item)).URID

    ' retrieving the handle of the Item XML document
    objItemDoc = mobjStorage.GetItem(strItemDisplayURID, mstrLanguage)

    ' determine whether or not the invokee is the simulation item or a test xe/host item
    If Not IsSimulationHost Then

      ' invokee is not the simulation host

      ' retrieve URID of the simulation item
      strSimulationURID = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(objItemDoc.DocumentElement, "SimulationURID", "").Replace("\"c, "/"c)

      ' retrieve handle of the simulation host XML document
      objSimuDoc = mobjStorage.GetItem(strSimulationURID, mstrLanguage)
    Else

      ' invokee is the simulation host

      ' set simulation document as the current document (Item document)
      objSimuDoc = objItemDoc
    End If

    ' retrieve frameset definition from the simulation host XML document
    strFrame = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objSimuDoc.DocumentElement, "Frameset", "", mobjStorage, mstrLanguage)


    strHTML = BuildSimulation(strItemDisplayURID)

    ' determine whether or not simulation definition includes a frameset
    If String.IsNullOrEmpty(strFrame) Then
      ' this is the default javascript function that will place the page in the correct location within the frameset
      strFrame = GetDefaultSimulationFrameset().Replace("/* setitdtop */", VELTADOR.Storage.Resources.GetResource("SetVELTADORTop"))
    ElseIf strFrame.Equals("None", StringComparison.Ordinal) Then
      ' simulation does not make use of a frameset => return the simulation host document
      Return strHTML
    End If

    ' store simulation HTML so it can be returned with the correct frameset
    mstrSimulationHtml = strHTML
    ' Only the framed outcomes reach this point: the page is kept in mstrSimulationHtml and the
    ' secured-link flag is set before ParseFrame runs. The item URID has its spaces encoded as %20
    ' when passed.
    mblnHasSecuredLinks = True

    ' process simulation host document on the special simulation mode
    Return ParseFrame(strFrame, strItemDisplayURID.Replace(" ", "%20"), False)

  End Function
#End Region

End Class
