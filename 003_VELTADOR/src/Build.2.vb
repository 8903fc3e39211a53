' Builds two kinds of HTML page as strings: a score dialog, and the markup for the navigator's
' current item page. BuildScoreDialogPartial writes a self-contained page. For review or
' content-block pages it shows the root reporting group's scores through MakeScoreDialogTableRow,
' and otherwise it shows an item/key listing. BuildItem sends simulations to ProcessSimulation.
' Otherwise it sets review-icon flags, looks for the page in the ASP.NET cache, configures a fresh
' Generate from add-in properties and page settings, renders through ProcessPage and stores the
' HTML with companion flag entries. Both public builders finish in ApplyMetaAndStrict, which may
' prepend a DOCTYPE and always puts meta tags at the start of the head. State is shared with the
' rest of the class through fields such as mobjNavigator, mobjStorage, mstrMarkText and the
' cache-related mbln flags.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Text
Imports VELTADOR.Storage
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.HttpUtility
Imports System.Web.Caching
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Reflection

Partial Public Class Build


#Region "VELTADOR For Standard"

  ''' <summary>
  ''' Returns a complete HTML document. The lang attribute is the two-letter ISO form of
  ''' mstrLanguage and the html class comes from GetHtmlUIClass, so the dialog follows the current
  ''' language and UI style.
  ''' </summary>
  Public Function BuildScoreDialogPartial() As String

    Dim objHTML As New StringBuilder
    Dim objItem As Item
    Dim objPage As Page
    Dim objGroupNode As XmlElement
    Dim objDoc As XmlDocument
    Dim lngIndex, lngItemCount As Integer

    objHTML.AppendFormat("<html lang=""{0}"" class=""{1}""><head>", PublicUtility.ConvertThreeLetterLanguageToTwoLetterISOLanguageName(mstrLanguage), GetHtmlUIClass())
    objHTML.Append(Utility.NewLine)
    objHTML.Append("<meta name=""format-detection"" content=""telephone=no"" />")
    objHTML.Append(Utility.NewLine)
    objHTML.Append("<title>Score Dialog</title>")
    objHTML.Append("<style type='text/css'>")
    objHTML.Append("td { text-align:center;font:10pt arial }")
    objHTML.Append("td.content { background:#EFEFDB; border:solid black 1px;border-right:none;border-top:none }")
    objHTML.Append("td.green   { background:#5A572C }")
    objHTML.Append("td.blue   { background:#032e5b }")
    objHTML.Append("td.white  { background:#ffffff }")
    objHTML.Append("td.head { background:#003065; border:solid black 1px;border-right:none; font-weight:bold;color:#EBEFDB }")
    objHTML.Append("td.title { font-weight:bold;color:#003065;text-align:left }")
    objHTML.Append(".close   { cursor:hand;cursor:pointer;background:#5a572c;color:white;border:solid black 1px;width:90px;font-weight:bold }")
    objHTML.Append("</style>")
    ' The three script functions restyle the element whose id is 'close' on hover, leave and
    ' press. They only work while the button written at the end keeps that id.
    objHTML.Append("<script>")
    objHTML.Append("function closeOver() { ")
    objHTML.Append("document.getElementById('close').style.background='#EFEFD6'; ")
    objHTML.Append("document.getElementById('close').style.color='#032e5b'; }")
    objHTML.Append(Utility.NewLine)
    objHTML.Append("function closeOut() {")
    objHTML.Append("document.getElementById('close').style.background='#5A572C'; ")
    objHTML.Append("document.getElementById('close').style.color='#ffffff'; }")
    objHTML.Append(Utility.NewLine)
    objHTML.Append("function closeDown() {")
    objHTML.Append("document.getElementById('close').style.background='#EFEFD6'; ")
    objHTML.Append("document.getElementById('close').style.color='#5A572C'; }")
    objHTML.Append("</script>")
    objHTML.Append(Utility.NewLine)
    objHTML.Append("</head>")

    ' Now start the body
    If mobjNavigator.CurrentPage.Items.Count > 10 Then
      ' With more than ten objects on the current page the body may scroll; with ten or fewer,
      ' overflow is hidden so no scroll bar appears. For example, 11 items give a scrollable body
      ' and 10 do not.
      objHTML.Append("<body style='margin-top:0px;margin-left:0px;margin-right:0px;margin-bottom:0px'>")
    Else
      objHTML.Append("<body style='margin-top:0px;margin-left:0px;margin-right:0px;margin-bottom:0px;overflow:hidden'>")
    End If

    ' The header stuff
    objHTML.Append("<table border='0' cellpadding='0' cellspacing='0' width='100%' height='92%'>")
    ' The 23-pixel blue, 1-pixel white and 5-pixel green strips form a top band, which the closing
    ' table mirrors in reverse order below the content.
    objHTML.Append("<tr><td width='100%' class='blue' height='23' valign='top' align='left'></td></tr>")
    objHTML.Append("<tr><td width='100%' class='white' height='1' valign='top' align='left'></td></tr>")
    objHTML.Append("<tr><td width='100%' class='green' height='5' valign='top' align='left'></td></tr>")
    ' This content cell stays open across both branches and is only closed after the table has
    ' been written.
    objHTML.Append("<tr><td valign='middle'>")
    objHTML.Append("<center>")

    '------------------------------
    ' OK Let's get going ...
    '-----------------------------

    objPage = mobjNavigator.CurrentPage

    ' Items is indexed from 1, and Items(1) is read without a count check, so the page must hold
    ' at least one object. Review pages, and pages whose first object is a content block, get the
    ' score table; every other page gets the item/key table.
    If objPage.IsReview OrElse CType(objPage.Items(1), Item).ObjectType = ObjectType.otContentBlock Then

      ' Scores come from the navigator's XML document rather than from the Item objects.
      objDoc = mobjNavigator.XMLDoc

      objHTML.Append("<table style='border-color:black;border-collapse:collapse;' width='70%' border='1' cellspacing='0' cellpadding='2' bordercolor='black'>")

      objHTML.Append("<tr><td class='head'><font color='white'><b>Reporting Group Description</b></font></td></td>")
      objHTML.Append("<td class='head'><font color='white'><b>Raw Score</b></font></td>")
      objHTML.Append("<td class='head'><font color='white'><b>Scaled Score</b></font></td>")
      objHTML.Append("<td class='head'><font color='white'><b>Percent Score</b></font></td></tr>")

      ' The XPath selects the first Group under Result/Props that has no Parent attribute, which
      ' is the top-level group, so exactly one score row is written and child groups are not
      ' listed. If no such group exists, SelectSingleNode yields Nothing and the table keeps only
      ' its header row.
      objGroupNode = CType(objDoc.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
      MakeScoreDialogTableRow(objGroupNode, objHTML)

      objHTML.Append("</table>")

    Else

      objHTML.Append("<table style='border-color:Black;border-collapse:collapse;' width='70%' border='1' cellspacing='0' cellpadding='2' bordercolor='black'>")

      objHTML.Append("<tr><td class='head'><font color='white'><b>Item Name</b></font></td>")
      objHTML.Append("<td class='head'><font color='white'><b>Key</b></font></td></tr>")

      ' The loop runs from 1 to Count inclusive, matching the one-based Items indexing. Each row
      ' writes ItemID and Key directly into the cells as text.
      lngItemCount = objPage.Items.Count

      For lngIndex = 1 To lngItemCount
        objItem = CType(objPage.Items(lngIndex), Item)
        objHTML.Append("<tr><td class='content'>")
        objHTML.Append(objItem.ItemID)
        objHTML.Append("</td><td>")
        objHTML.Append(objItem.Key)
        objHTML.Append("</td></tr>")

        objItem = Nothing
      Next

      objHTML.Append("</table>")

    End If

    objPage = Nothing

    With objHTML
      .Append("</center>")
      .Append("</td></tr>")
      ' The close button carries the id 'close', which closeOver, closeOut and closeDown look up.
      ' On mouse down it restyles itself and then calls veltador.close().
      .Append("<tr><td><input type='button' value ='close' id='close' class='close' onmouseover='closeOver()' onmouseout='closeOut()' onmousedown='closeDown();veltador.close()'></td></tr>")
      .Append("</table>")

      ' Close off the surrounding table
      .Append("<table border='0' cellpadding='0' cellspacing='0' width='100%' height='29'>")
      .Append("<tr><td width='100%' class='green' height='5' valign='top' align='left'></td></tr>")
      .Append("<tr><td width='100%' class='white' height='1' valign='top' align='left'></td></tr>")
      .Append("<tr><td width='100%' class='blue' height='23' valign='top' align='left'></td></tr>")
      .Append("</table>")

      ' Close off the html

      .Append("</body>")
      .Append("</html>")
      ' isFrame is passed as False, so when a strict DOCTYPE is applied to this dialog it is
      ' always the plain HTML5 one.
      Return ApplyMetaAndStrict(.ToString, False)
    End With

  End Function

  ''' <summary>
  ''' Writes one four-cell row from the group element's Description, RawScore, ScaledScore and
  ''' PercentScore attributes, in the same order as the header columns. Values are appended exactly
  ''' as stored. When objGroupNode is Nothing, nothing at all is appended.
  ''' </summary>
  Private Sub MakeScoreDialogTableRow(ByRef objGroupNode As XmlElement, ByRef objHTML As StringBuilder)

    Dim objAttribute As XmlAttribute

    If Not objGroupNode Is Nothing Then
      With objHTML
        .Append("<tr>")

        ' Description
        objAttribute = objGroupNode.GetAttributeNode("Description")
        ' Every missing attribute is replaced by a placeholder cell, so a row always has four
        ' cells and stays aligned under the four header columns.
        If Not objAttribute Is Nothing Then
          .Append("<td class='content'>")
          .Append(objAttribute.Value)
          .Append("</td>")
        Else
          ' Append non-breaking space to keep table cell from collapsing.
          .Append("<td class='content'>&nbsp;</td>")
        End If

        ' Raw Score
        objAttribute = objGroupNode.GetAttributeNode("RawScore")
        If Not objAttribute Is Nothing Then
          .Append("<td class='content'>")
          .Append(objAttribute.Value)
          .Append("</td>")
        Else
          ' Append non-breaking space to keep table cell from collapsing.
          .Append("<td class='content'>&nbsp;</td>")
        End If

        ' Scaled Score
        objAttribute = objGroupNode.GetAttributeNode("ScaledScore")
        If Not objAttribute Is Nothing Then
          .Append("<td class='content'>")
          .Append(objAttribute.Value)
          .Append("</td>")
        Else
          ' Append non-breaking space to keep table cell from collapsing.
          .Append("<td class='content'>&nbsp;</td>")
        End If

        ' Percent Score
        objAttribute = objGroupNode.GetAttributeNode("PercentScore")
        If Not objAttribute Is Nothing Then
          .Append("<td class='content'>")
          .Append(objAttribute.Value)
          .Append("</td>")
        Else
          ' Append non-breaking space to keep table cell from collapsing.
          .Append("<td class='content'>&nbsp;</td>")
        End If

        .Append("</tr>")
      End With
    End If

  End Sub

  ''' <summary>
  ''' Works in two fixed steps: first the optional DOCTYPE, then meta tags inserted into the head
  ''' through Utility.AddToStartOfHtmlHead. The DOCTYPE is added only when Html5Strict is exactly
  ''' "1" by ordinal comparison; "true" or " 1" add nothing. For example, with Html5Strict "1",
  ''' isFrame True and markup containing "&lt;FRAMESET", the HTML 4.01 Frameset DOCTYPE is chosen.
  ''' With isFrame False, the result starts with "&lt;!DOCTYPE html&gt;".
  ''' </summary>
  Private Function ApplyMetaAndStrict(ByVal html As String, ByVal isFrame As Boolean) As String

    Dim strHTML = html

    'DOCTYPE First.  This has to be the very first non-whitespace thing in the document as it forces rendering to Standards Mode
    If Not String.IsNullOrEmpty(Me.Html5Strict) AndAlso Me.Html5Strict.Equals("1", StringComparison.Ordinal) Then
      ' The search ignores case and matches any substring, so "<frame", "<FRAME" and "<frameset"
      ' all select the Frameset DOCTYPE, but only when the caller also passes isFrame True.
      If isFrame AndAlso strHTML.IndexOf("<frame", StringComparison.OrdinalIgnoreCase) >= 0 Then
        strHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Frameset//EN"" ""http://www.w3.org/TR/html4/frameset.dtd"">" & Utility.NewLine & strHTML
      Else
        strHTML = "<!DOCTYPE html>" & Utility.NewLine & strHTML
      End If
    End If

    'Meta Tags Second.
    If Not String.IsNullOrEmpty(Me.MetaIE) Then
      ' When MetaIE has a value, an X-UA-Compatible meta tag with content "IE=" plus that value is
      ' placed before the notranslate tag. Otherwise only the notranslate tag is added. Both forms
      ' are wrapped in newlines.
      Return Utility.AddToStartOfHtmlHead(strHTML, String.Format("{0}<meta http-equiv=""X-UA-Compatible"" content=""IE={1}"" />{0}<meta name=""google"" content=""notranslate"" />{0}", Utility.NewLine, Me.MetaIE))
    Else
      Return Utility.AddToStartOfHtmlHead(strHTML, String.Format("{0}<meta name=""google"" content=""notranslate"" />{0}", Utility.NewLine))
    End If

  End Function

  ''' <summary>
  ''' Returns the HTML for the current page. Simulations return early. Other pages go through survey
  ''' detection, review-flag setup for a lone content block, a cache lookup, Generate configuration,
  ''' rendering and storage on a miss, then per-request steps: uncachable tags, remote variables,
  ''' annotations, zoom, secured links, header variables, context-menu script and DOCTYPE/meta.
  ''' </summary>
  Public Function BuildItem() As String

    Dim objPage As Page
    Dim objCurrentItem As Item
    Dim objCache As Cache = Nothing
    Dim strCacheKeyPrefix As String = Nothing
    Dim strItemLanguage As String = Nothing
    Dim strItemHTML As String = Nothing
    Dim blnGroupBefore As Boolean
    Dim blnMarkingAllowed As Boolean
    Dim strItemTooltip As String = Nothing

    Dim enumMarkType As Page.EnumMarkType

    Dim strBaseCodeBehindName As String
    Dim blnAllowAnswerReview As Boolean
    Dim blnAllowSolution As Boolean
    Dim blnDisplaySolution As Boolean
    Dim blnDisplaySolutionButton As Boolean
    Dim blnAllowOverrideSolutionDisplayDeclarations As Boolean
    Dim blnAllowDiagnostics As Boolean
    Dim strDiagnosticString As String
    Dim blnExcludeNavigationTags As Boolean
    Dim lngPresentationOptions As Long = mobjNavigator.PresentationOptions
    Dim dblScore As Double = 0.0#

    Dim strSolutionIcon As String
    Dim strCorrectIcon As String
    Dim strIncorrectIcon As String
    Dim strSolutionText As String
    Dim strSolutionTooltip As String
    Dim strCorrectIconAlt As String
    Dim strIncorrectIconAlt As String
    Dim strSolutionIconAlt As String
    ' The UI style is captured once so that the same value feeds the cache key.
    Dim strConfiguredUIStyle As String = UIStyle
    Dim strItemId As String = String.Empty
    Dim blnRemoteItem As Boolean = False
    Dim blnSurveyItem As Boolean = False

    objCurrentItem = CType(mobjNavigator.CurrentPage.Items(1), Item)

    ' The first object's ItemType picks the path. HTMLSimulation calls ProcessSimulation(False)
    ' and SimulationHost calls ProcessSimulation(True). In both cases that result is the return
    ' value, and none of the later steps, including ApplyMetaAndStrict, run.
    If objCurrentItem.ItemType.Equals("HTMLSimulation", StringComparison.Ordinal) Then
      BuildItem = ProcessSimulation(False)
    ElseIf objCurrentItem.ItemType.Equals("SimulationHost", StringComparison.Ordinal) Then
      BuildItem = ProcessSimulation(True)
    Else
      If objCurrentItem.ItemType.Equals("RemoteItem", StringComparison.Ordinal) Then
        blnRemoteItem = True
      End If

      ' Tell the buildItemPrep function to ignore the mobjItemIndex
      mudtPageCaller = EnumPageCaller.EnumBuildItem

      ' Assume the item hasn't been built yet, and cannot be built from the cache
      mblnBuildItemFromCache = False

      With mobjNavigator.CurrentPage.Items

        ' Survey detection goes through the objects in order. A survey item sets the flag. The
        ' first non-survey object of type otItem or otBrowser clears it and stops the scan. The
        ' flag therefore ends True only when at least one survey item exists and no such
        ' non-survey object does. For example, [content block, survey item] gives True, while
        ' [survey item, plain item] gives False.
        For lngItemCount As Integer = 1 To .Count

          Dim objItemForSurveyCheck = CType(.Item(lngItemCount), Item)

          If objItemForSurveyCheck.IsSurveyItem() Then
            blnSurveyItem = True
          ElseIf objItemForSurveyCheck.ObjectType = ObjectType.otItem OrElse objItemForSurveyCheck.ObjectType = ObjectType.otBrowser Then
            blnSurveyItem = False
            Exit For
          End If
        Next

        ' The review flags and the cache are used only for a page holding exactly one object that
        ' is neither an item nor a browser. For every other page objCache stays Nothing, so the
        ' HTML is rendered fresh and never stored.
        If .Count = 1 Then
          Dim objPageItem = CType(.Item(1), Item)
          If objPageItem.ObjectType <> ObjectType.otItem AndAlso objPageItem.ObjectType <> ObjectType.otBrowser Then

            ' The review-icon flags are computed only for a content block, and only when the
            ' mblnExcludeNavigationTags field is off. Each query keeps a literal %parent% token in
            ' its Parent test and is passed, together with the root group element, to
            ' AnyChildElementMatchesQuery, whose Boolean result becomes the flag.
            If Not mblnExcludeNavigationTags AndAlso objPageItem.ObjectType = ObjectType.otContentBlock Then
              Dim strQuery As String
              With mobjNavigator
                Dim objRootGroup As XmlElement = CType(.ResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
                'Check if there are marked items.
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and (@Marked='1')" &
                             " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))",
                              " and (@OT='" & ObjectType.otItem & "')",
                              "]")
                ' Every query leaves out tutorial and survey items, where a missing Tut or Svy
                ' attribute counts as '0', and keeps only objects whose OT equals otItem. Marked
                ' means Marked='1'.
                mblnReviewMarkedAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                'Check unanswered items presence to enable the display of the review unanswered icon.
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and ((@Complete='0') or not(@Complete))" &
                              " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))",
                              " and (@OT='" & ObjectType.otItem & "')",
                              "]")
                ' An item counts as unanswered when Complete is '0' or missing entirely, so an
                ' item that was never touched still makes the icon appear.
                mblnReviewUnansweredAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                'Check incorrect items presence to enable the display of the review incorrect icon.
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and ((@RawScore='0') or not(@RawScore))" &
                              " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))",
                              " and (@OT='" & ObjectType.otItem & "')",
                              "]")
                ' Incorrect is judged from RawScore being '0' or missing, not from a Correct
                ' attribute. Essay items are also excluded here, as they are for the correct and
                ' marked-and-correct checks.
                mblnReviewIncorrectAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                'Check correct items presence to enable the display of the review correct icon.
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and (@Correct='1')" &
                              " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))",
                              " and (@OT='" & ObjectType.otItem & "')",
                              "]")
                mblnReviewCorrectAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                'Check if there is any marked for comment items.
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and (@Comark='1')" &
                              " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))",
                              " and (@OT='" & ObjectType.otItem & "')",
                              "]")
                mblnReviewMarkedForCommentAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                strQuery = String.Concat("Result/Props/Item[(@Parent='%parent%') and (@Correct='1') and (@Marked='1')" &
                            " and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))",
                            " and (@OT='" & ObjectType.otItem & "')",
                            "]")
                ' This flag needs both Correct='1' and Marked='1' on the same item, with the same
                ' tutorial, survey and essay exclusions as above.
                mblnReviewMarkedAndCorrectAllowed = .AnyChildElementMatchesQuery(objRootGroup, strQuery)
                ' This local flag becomes True only on this content-block path, and it later tells
                ' GetHeaderVariables to leave out navigation tags.
                blnExcludeNavigationTags = True
              End With
            End If

            ' Check for this item in the cache
            objCache = VELTADORUtility.GetCache(IgnoreCache)
            ' The URID is kept for AnnotatePage. On pages that skip this block it stays
            ' String.Empty.
            strItemId = objPageItem.URID
            If objCache IsNot Nothing Then

              ' The key is ProgramID, FormID, URID with backslashes turned into slashes, the
              ' literal BUILDITEM, Scrambled as 0 or 1, language and the conditional HTML keys,
              ' joined with "|" and upper-cased invariantly. For example, Scrambled True
              ' contributes "1". Every setting that changes the rendered HTML has to be part of
              ' this key, or another request will be served HTML built under different settings.
              strCacheKeyPrefix = String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}|BUILDITEM|{3}|{4}|{5}", ProgramID, FormID, objPageItem.URID.Replace("\"c, "/"c),
                                        Convert.ToInt32(Scrambled), mstrLanguage, Utility.GetConditionalHtmlCacheKeys(TestOptions,
                                                                                                                      strConfiguredUIStyle,
                                                                                                                      Me.UserAgent,
                                                                                                                      QueryOptions,
                                                                                                                      TestOverrides,
                                                                                                                      DeliveryModes,
                                                                                                                      ConfiguredTools)).ToUpperInvariant()

              ' CStr of a missing entry gives Nothing, so a cache miss leaves strItemHTML as
              ' Nothing, which selects the render path below.
              strItemHTML = CStr(objCache.Item(strCacheKeyPrefix))

              ' This is set on hits and misses alike whenever a cache is available. It later
              ' decides whether uncachable tags are parsed.
              mblnCachePotential = True

              ' On a miss, the item's resource location is recorded and becomes a file dependency
              ' of every entry stored later. On a hit, the side properties are restored from
              ' companion keys that share this prefix.
              If strItemHTML Is Nothing Then
                ' This item is not yet cached.
                strItemLanguage = mobjStorage.GetResourceLocationFromURID(objPageItem.URID)
              Else

                ' This item is already cached - recover cached properties
                mstrItemType = CStr(objCache.Item(strCacheKeyPrefix & "|ItemType"))
                mblnBuildItemFromCache = True

                ' Only the presence of a companion entry matters. This method only ever sets these
                ' two flags True, to match the store step, which writes them only when they are
                ' True.
                If objCache.Item(strCacheKeyPrefix & "|HasSecuredLinks") IsNot Nothing Then
                  mblnHasSecuredLinks = True
                End If

                If objCache.Item(strCacheKeyPrefix & "|HasUncachables") IsNot Nothing Then
                  mblnHasUncachables = True
                End If

                If objCache.Item(strCacheKeyPrefix & "|EnableAnnotations") IsNot Nothing Then
                  mintEnableAnnotations = CInt(objCache.Item(strCacheKeyPrefix & "|EnableAnnotations"))
                Else
                  ' The annotations entry is written only for nonzero values, so its absence means
                  ' 0.
                  mintEnableAnnotations = 0
                End If

              End If
            End If
          End If
          objPageItem = Nothing
        End If
      End With

      ' A new Generate is created on every call and copies the browser, options and the prompt
      ' delegate from this instance. It is set back to Nothing after the cache and uncachable
      ' steps.
      BuildGenerate = New Generate

      With BuildGenerate
        .Browser = mudtBrowserType
        .BrowserVersion = mdecBrowserVersion
        .TestOptions = Me.TestOptions
        .ItemPreviewMode = ItemPreviewMode
        .UIStyle = UIStyle
        .GetVELTADORPrompt = New Generate.VELTADORPromptRetriever(AddressOf GetVELTADORPrompt)
        .Scramble = Scrambled
        .QueryOptions = QueryOptions
        .TestOverrides = TestOverrides
        .DeliveryModes = DeliveryModes
        .ConfiguredTools = ConfiguredTools
        .EnableCutCopyPaste = EnableCutCopyPaste
      End With

      ' On a miss, the page's add-in is loaded first, because every GetAddinProperty call below
      ' reads from it for the current language.
      If strItemHTML Is Nothing Then

        strBaseCodeBehindName = mobjNavigator.CurrentPage.UIName

        mobjStorage.LoadAddin(strBaseCodeBehindName, mstrLanguage)

        objPage = mobjNavigator.CurrentPage

        enumMarkType = objPage.MarkType

        ' Guess types read the Guess texts, with "Guess" as the default mark text, and Mark types
        ' read the Mark texts, with "Mark" as the default. Any other mark type leaves mstrMarkText
        ' unchanged and the tooltip as Nothing.
        Select Case enumMarkType
          Case Page.EnumMarkType.mtGuess, Page.EnumMarkType.mtGuessPage
            strItemTooltip = mobjStorage.GetAddinProperty("GuessTooltip", mstrLanguage)
            mstrMarkText = mobjStorage.GetAddinProperty("GuessText", mstrLanguage)
            If mstrMarkText Is Nothing OrElse mstrMarkText = "" Then mstrMarkText = "Guess"
          Case Page.EnumMarkType.mtMark, Page.EnumMarkType.mtMarkPage
            strItemTooltip = mobjStorage.GetAddinProperty("MarkTooltip", mstrLanguage)
            mstrMarkText = mobjStorage.GetAddinProperty("MarkText", mstrLanguage)
            If mstrMarkText Is Nothing OrElse mstrMarkText = String.Empty Then mstrMarkText = "Mark"
        End Select

        strSolutionIcon = mobjStorage.GetAddinProperty("SolutionIcon", mstrLanguage)
        strCorrectIcon = mobjStorage.GetAddinProperty("CorrectIcon", mstrLanguage)
        strIncorrectIcon = mobjStorage.GetAddinProperty("IncorrectIcon", mstrLanguage)
        strSolutionText = mobjStorage.GetAddinProperty("SolutionText", mstrLanguage)
        strSolutionTooltip = mobjStorage.GetAddinProperty("SolutionTooltip", mstrLanguage)
        ' Alt texts fall back to "Correct" and "Incorrect". The solution alt text falls back to
        ' SolutionText first and then to "Display Solutions".
        strCorrectIconAlt = Utility.DefaultIfNullOrEmpty(mobjStorage.GetAddinProperty("CorrectIconAlt", mstrLanguage), "Correct")
        strIncorrectIconAlt = Utility.DefaultIfNullOrEmpty(mobjStorage.GetAddinProperty("IncorrectIconAlt", mstrLanguage), "Incorrect")
        strSolutionIconAlt = Utility.DefaultIfNullOrEmpty(mobjStorage.GetAddinProperty("SolutionIconAlt", mstrLanguage), Utility.DefaultIfNullOrEmpty(strSolutionText, "Display Solutions"))

        mstrQuitMessage = mobjStorage.GetAddinProperty("QuitMessage", mstrLanguage)

        With mobjNavigator.CurrentPage
          blnGroupBefore = .IsGrouped
          ' Marking is offered only for mtGuess and mtMark. The page-level variants mtGuessPage
          ' and mtMarkPage still get mark text above, but marking stays off.
          blnMarkingAllowed = (.AllowMarking AndAlso _
                  ((.MarkType = Page.EnumMarkType.mtGuess) OrElse (.MarkType = Page.EnumMarkType.mtMark)))
          strDiagnosticString = .DiagnosticString
          ' In ReadWrite mode, review is allowed when alternative languages are read-only and the
          ' current language differs from the startup language, or when the page is not a survey
          ' and is read-only or in comment review mode. For example, a read-only survey page in
          ' the startup language gives False. Every other test mode always allows review.
          If mobjNavigator.TestMode = Navigator.EnumTestMode.ReadWrite Then
            blnAllowAnswerReview = (mobjNavigator.AlternativeLanguagesReadOnly AndAlso Not (Me.Language.Equals(mobjNavigator.StartupLanguage, StringComparison.Ordinal))) OrElse (Not blnSurveyItem AndAlso (.IsReadOnly OrElse Me.IsCommentReviewMode))
          Else
            blnAllowAnswerReview = True
          End If

          blnAllowSolution = .AllowSolution
          blnDisplaySolutionButton = False
          ' The button starts hidden, and blnDisplaySolution keeps its default of False unless one
          ' of the two checks below sets it.
          blnAllowOverrideSolutionDisplayDeclarations = blnAllowSolution

          ' If we first come to the page, we hide the solutions until the user clicks the solutions button.
          ' If this is a subsequent trip to this page, we check the Navigator.ItemPreviewMode property.
          ' If it is True, we display the value of the ItemReviewMode property.
          ' If Navigator.ItemPreviewMode is False, we show the solutions if the Page.AllowSolution property is True.
          If Me.ItemPreviewMode = True AndAlso Me.ItemReviewMode = False Then
            ' In preview without review mode, the button and the displayed solutions both follow
            ' AllowSolution.
            blnDisplaySolutionButton = blnAllowSolution
            blnDisplaySolution = blnAllowOverrideSolutionDisplayDeclarations
          End If

          ' If the test is complete, override all the "ItemReviewMode" declarations above
          If mobjNavigator.IsComplete Then
            ' A completed test always displays solutions, even when AllowSolution is False, while
            ' the button still follows AllowSolution.
            blnDisplaySolution = True
            blnDisplaySolutionButton = blnAllowSolution
          End If

          ' Diagnostics need a non-empty string and the page's AllowDiagnostics. Length is read
          ' directly, so DiagnosticString must not be Nothing.
          If strDiagnosticString.Length > 0 Then
            blnAllowDiagnostics = .AllowDiagnostics
          End If
        End With

        ' The add-in image values are turned into icon tags together with their alt texts. The
        ' solution icon passes "button" as its last argument, while the correct and incorrect
        ' icons pass an empty string.
        strSolutionIcon = CreateImageIconTag(strSolutionIcon, strSolutionIconAlt, "ITSSolutionIcon", "button")
        strCorrectIcon = CreateImageIconTag(strCorrectIcon, strCorrectIconAlt, "ITSCorrectIcon", "")
        strIncorrectIcon = CreateImageIconTag(strIncorrectIcon, strIncorrectIconAlt, "ITSIncorrectIcon", "")

        If blnAllowSolution Then
          ' The raw score is read only when solutions are allowed; otherwise 0.0 is passed on.
          dblScore = System.Convert.ToDouble(mobjNavigator.Scoring.ReportingGroup("!!!").RawScore)
        End If

        With BuildGenerate
          ' All arguments are positional, so their order must match ConfigurePage. The literal
          ' False between the answer-review flag and the presentation options is fixed for this
          ' caller.
          .ConfigurePage(blnGroupBefore, _
                         blnMarkingAllowed, _
                         mstrMarkText, strItemTooltip, _
                         blnAllowDiagnostics, _
                         strDiagnosticString, _
                         blnAllowSolution, _
                         strSolutionIcon,
                         strSolutionText, strSolutionTooltip,
                         blnDisplaySolutionButton, blnAllowOverrideSolutionDisplayDeclarations, blnDisplaySolution, _
                         strCorrectIcon, _
                         strIncorrectIcon, _
                         blnAllowAnswerReview, _
                         False, _
                         lngPresentationOptions, _
                         dblScore)
        End With

        ' The page is rendered whether or not a cache exists. Only when both a cache and a key are
        ' available are the HTML and its side flags stored.
        If (objCache Is Nothing) OrElse (strCacheKeyPrefix Is Nothing) Then
          strItemHTML = ProcessPage("", "", "", Nothing, False)
        Else
          strItemHTML = ProcessPage("", "", "", Nothing, False)

          ' Collects the keys of the companion entries, separated by commas. The HTML entry
          ' depends on those keys, so evicting any companion also removes the HTML entry, and a
          ' hit never restores HTML without its flags. Every entry also depends on the item
          ' resource and the executing assembly file, and uses the configured sliding expiration
          ' in milliseconds.
          Dim objCacheDependencies As New StringBuilder(String.Concat(strCacheKeyPrefix, "|ItemType"))

          ' Save properties
          objCache.Insert(String.Concat(strCacheKeyPrefix, "|ItemType"), mstrItemType,
                          New CacheDependency({strItemLanguage, VELTADORUtility.GetAssemblyLocation(Assembly.GetExecutingAssembly)}),
                          Cache.NoAbsoluteExpiration,
                          TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration))

          ' The optional flags are stored only when set, which matches the hit path that treats a
          ' present entry as True.
          If mblnHasSecuredLinks Then
            objCache.Insert(String.Concat(strCacheKeyPrefix, "|HasSecuredLinks"), True,
                            New CacheDependency({strItemLanguage, VELTADORUtility.GetAssemblyLocation(Assembly.GetExecutingAssembly)}),
                            Cache.NoAbsoluteExpiration,
                            TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration))
            objCacheDependencies.Append(",")
            objCacheDependencies.Append(strCacheKeyPrefix)
            objCacheDependencies.Append("|HasSecuredLinks")
          End If

          If mblnHasUncachables Then
            objCache.Insert(String.Concat(strCacheKeyPrefix, "|HasUncachables"), True,
                            New CacheDependency({strItemLanguage, VELTADORUtility.GetAssemblyLocation(Assembly.GetExecutingAssembly)}),
                            Cache.NoAbsoluteExpiration,
                            TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration))
            objCacheDependencies.Append(",")
            objCacheDependencies.Append(strCacheKeyPrefix)
            objCacheDependencies.Append("|HasUncachables")
          End If

          ' Only a nonzero annotation setting is stored; on a hit, the missing entry falls back to
          ' 0.
          If mintEnableAnnotations <> 0 Then
            objCache.Insert(String.Concat(strCacheKeyPrefix, "|EnableAnnotations"), mintEnableAnnotations,
                            New CacheDependency({strItemLanguage, VELTADORUtility.GetAssemblyLocation(Assembly.GetExecutingAssembly)}),
                            Cache.NoAbsoluteExpiration,
                            TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration))
            objCacheDependencies.Append(",")
            objCacheDependencies.Append(strCacheKeyPrefix)
            objCacheDependencies.Append("|EnableAnnotations")
          End If

          ' Save the html
          objCache.Insert(strCacheKeyPrefix, strItemHTML,
                          New CacheDependency({strItemLanguage, VELTADORUtility.GetAssemblyLocation(Assembly.GetExecutingAssembly)},
                                              objCacheDependencies.ToString.Split(",".ToCharArray)),
                          Cache.NoAbsoluteExpiration,
                          TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration))
        End If

      Else

        ' On a hit, the add-in is still loaded so that the mark text and quit message fields are
        ' filled for this request. Tooltips, icons and solution flags are not re-read because the
        ' cached HTML already contains their effect.
        strBaseCodeBehindName = mobjNavigator.CurrentPage.UIName

        mobjStorage.LoadAddin(strBaseCodeBehindName, mstrLanguage)

        Select Case mobjNavigator.CurrentPage.MarkType
          Case Page.EnumMarkType.mtGuess, Page.EnumMarkType.mtGuessPage
            mstrMarkText = mobjStorage.GetAddinProperty("GuessText", mstrLanguage)
            If mstrMarkText Is Nothing OrElse mstrMarkText = "" Then
              mstrMarkText = "Guess"
            End If
          Case Page.EnumMarkType.mtMark, Page.EnumMarkType.mtMarkPage
            mstrMarkText = mobjStorage.GetAddinProperty("MarkText", mstrLanguage)
            If mstrMarkText Is Nothing OrElse mstrMarkText = String.Empty Then
              mstrMarkText = "Mark"
            End If
        End Select
        mstrQuitMessage = mobjStorage.GetAddinProperty("QuitMessage", mstrLanguage)
      End If

      ' Tags that must not be cached are parsed only when caching applied and the item was
      ' flagged, whether the HTML was just rendered or came from the cache.
      If mblnCachePotential AndAlso mblnHasUncachables Then

        ' Parse variables that must not be cached
        strItemHTML = ParseTags(strItemHTML, True)

        If ZoomImageCount > 0 Then
          ' Every "</head>" is replaced with the zoom-image script. The counter and array are then
          ' reset so that a later call does not inject the same script again.
          strItemHTML = strItemHTML.Replace("</head>", String.Concat(Constants.vbCrLf, "<script>", Constants.vbCrLf, ZoomImageJavascriptArray.ToString(), "</script>", Constants.vbCrLf, "</head>"))
          ZoomImageCount = 0
          ZoomImageJavascriptArray = Nothing
        End If
      End If

      If blnRemoteItem Then
        ' Remote item variables are replaced after the store, so the cached HTML never contains
        ' their per-request values.
        strItemHTML = ParseRemoteItemVariables(strItemHTML)
      End If

      BuildGenerate = Nothing

      ' Now, check if artefact annotation is turned on, and act accordingly
      If mintEnableAnnotations <> 0 Then
        ' strItemId is empty unless the single-object path set it.
        strItemHTML = AnnotatePage(strItemHTML, strItemId)
      End If

      If CanApplyZoomFactor() Then
        strItemHTML = ApplyZoomFactor(strItemHTML)
      End If

      ' Handle secured links (if any)
      If mblnHasSecuredLinks Then
        Return ApplyMetaAndStrict(ParseSecuredLinks(Utility.AddAsFirstScriptInHead(strItemHTML, GetHeaderVariables(blnExcludeNavigationTags)), mobjNavigator.ResultID).Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(Me.AllowRightClickMenu, False)), False)
      Else
        ' This is the same sequence without secured-link parsing.
        Return ApplyMetaAndStrict(Utility.AddAsFirstScriptInHead(strItemHTML, GetHeaderVariables(blnExcludeNavigationTags)).Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(Me.AllowRightClickMenu, False)), False)
      End If
    End If
  End Function

#End Region 'VELTADOR For Standard

End Class
