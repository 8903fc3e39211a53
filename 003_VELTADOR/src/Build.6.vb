' Builds the complete HTML document for one test page and returns it after page-variable parsing.
' ProcessPage first resets the class-level buffers and counters that item building fills. It then
' either renders a single item (review and display callers) or passes every item of the
' navigator's current page through ProcessItem, wrapping each one in a tab, accordion or hidden
' container. ConfigureTestMaster has to run on the first item's XML so the master head exists, and
' the page-script placeholder written early into the head is filled only once the item solutions
' are known. The rest of the method assembles head scripts and styles, the body tag, an optional
' case-study menu, hidden form fields, exhibits and form closings, all in one builder.
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports BRIDATOR.Utilities
Imports ITS.Scripting
Imports VELTADOR.Storage
Imports [Shared] = VELTADOR.Storage.[Shared]
Imports System.Text.RegularExpressions

Partial Public Class Build

#Region "Private Functions"

	''' <summary>
	''' strURID and objItem are read only on the review/display path, and objItem wins over a
	''' storage lookup when both are given. On the item path strURID is overwritten with each item's
	''' URID. strScript1 and strScript2 are copied verbatim into the head when non-empty.
	''' blnIncludeItemsOnly forces the item path and returns early with just the item markup, with
	''' no head, form or exhibits.
	''' </summary>
	Private Function ProcessPage(Optional ByVal strURID As String = "", _
								 Optional ByVal strScript1 As String = "", _
								 Optional ByVal strScript2 As String = "", _
								 Optional ByVal objItem As XmlDocument = Nothing, _
								 Optional ByVal blnIncludeItemsOnly As Boolean = False) As String

		' Set to BuildGenerate.ItemSeparator when the first item is processed. On plain layouts it
		' is emitted before every visible item after the first, so it is still Nothing whenever it
		' could not be used.
		Dim vStimulusVars As String = Nothing
		' Created only on the item path. It collects each item's wrapper markup and body, and it
		' becomes the page body only when the caller field is EnumBuildItem.
		Dim vbBuildWork As StringBuilder = Nothing
		' vGroupHead, vMarkScript, vBodyTag and vPageEnd are handed to ProcessItem. Whatever they
		' hold afterwards is what the page uses: vGroupHead goes into the head, vMarkScript
		' becomes body content, vBodyTag shapes the body tag and vPageEnd follows the form fields.
		Dim vPageHead As String = Nothing
		Dim vGroupHead As String = Nothing
		Dim vMarkScript As String = Nothing
		Dim vBodyTag As String = Nothing
		Dim vPageEnd As String = Nothing
		Dim vPageVariables As String = Nothing
		Dim vFormEnd As String = Nothing
		Dim vScript As String = Nothing
		Dim vTempItem As Item
		Dim vItemIndex As Integer
		Dim vItemXML As Xml.XmlDocument
		Dim vTotalItems As Integer
		Dim iItCount As Integer
		Dim vItemSolution As String
		Dim vMultiItemGroup As Boolean
		' Accumulates the group head markup returned for every item. It is emitted in the head
		' after all library and page scripts.
		Dim sb As New StringBuilder()
		' Builds the element list of the JavaScript itemSolutionCount array, one quoted solution
		' per item followed by a comma. Two items with solutions 1 and 2 give '1','2', before the
		' trailing comma is trimmed.
		Dim vItemSolutionCount As New StringBuilder()
		Dim vReadingPassagePrint As Boolean = False
		Dim vItemAllowStrikeout As Boolean = False
		' A local copy of the caller so that blnIncludeItemsOnly can redirect only the branch
		' choice below. Later decisions read mudtPageCaller, which keeps the real caller.
		Dim vEnumPageCaller As EnumPageCaller = mudtPageCaller
		Dim blnShowExhibitBar As Boolean = False
		' Shared across all items of the page, so the exhibits of every item end up in one list
		' for ProcessExhibits.
		Dim vItemsWithExhibits As New ArrayList
		Dim vItemTabIndex As String = BuildGenerate.GetTabIndexAttribute(True)
		' Handed to ProcessItem. If it is non-Nothing afterwards, the page gains the case-study
		' script, the left-hand menu and the right-hand content columns.
		Dim xmlCaseStudy As XmlDocument = Nothing
		Dim sbCaseStudyContent As StringBuilder = Nothing

		' Holds how many exhibit entries the item being processed added to vItemsWithExhibits.
		' ProcessItem receives this value.
		Dim vExhibitItemCount As Integer = 0
		' Despite its name, this holds the per-item TimeSpent and Visits hidden inputs and the
		' CountTimeSpent total for tab and accordion layouts. It is copied into the form only for
		' non-display callers.
		Dim sbHiddenExhibitAnchors As New StringBuilder()

		' These class-level buffers and counters are filled while items are built and are read
		' near the end of this method. Resetting them here keeps data from a previous call out of
		' this page.
		mstrLinkedSection = String.Empty
		msbSpriteImages = New StringBuilder()
		msbHeaderVariables = New StringBuilder()
		msbAnnotationSetupScript = New StringBuilder()
		mobjTextToSpeechStrings = New StringBuilder()
		malTextToSpeech = New ArrayList()
		mintTextToSpeechCounter = 0
		mintEnableAnnotations = 0
		mintAnnotatedItemCount = 0
		' Forces the item-group branch below even when the real caller is review or display.
		If (blnIncludeItemsOnly) Then vEnumPageCaller = EnumPageCaller.EnumBuildItem
		' Item processing can set these flags. Either one adds the MathJax setup to the head and
		' hides the body until typesetting ends.
		mblnHasLaTeX = False
		mblnHasMathML = False

		' For non-review pages, a ReadingPassageTTS attribute is looked up on the current page's
		' test element, possibly inherited from an ancestor. Its language-specific value is
		' registered as the first text-to-speech string with a leading "~", so it joins the TTS
		' scripts emitted later.
		If (EnableTextToSpeech) AndAlso (vEnumPageCaller <> EnumPageCaller.EnumBuildReview) Then
			Dim vENode As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(mobjNavigator.CurrentPage.XMLTestElement, "ReadingPassageTTS")
			If vENode IsNot Nothing Then
				Dim vText As String = VELTADORUtility.GetLanguageAttributeValue(vENode, "ReadingPassageTTS", "", mobjStorage, Language)
				If String.IsNullOrEmpty(vText) = False Then
					Dim vScriptString As String = String.Empty
					Me.BuildGenerate_AddTextToSpeechString("~" & vText, False, -1, vScriptString, 0)
				End If
			End If
		End If

		Dim vDisplayInTabs As Boolean = mobjNavigator.CurrentPage.DisplayInTabs
		Dim vDisplayInAccordion As Boolean = mobjNavigator.CurrentPage.DisplayInAccordion
		' Read from the root group, the Props/Group element without a Parent attribute, with "0"
		' as the default. Parsing with the invariant culture keeps a value such as "12.5" valid
		' whatever the server culture is.
		Dim decAppWindowPercentage As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(DirectCast(mobjNavigator.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "ApplicationWindowPercentage", "0"), Globalization.CultureInfo.InvariantCulture)
		Dim vExhibitPosition As Integer = mobjNavigator.CurrentPage.ExhibitPosition
		BuildGenerate.AddAllowedLanguageFormats(Language)

		Select Case vEnumPageCaller
			Case EnumPageCaller.EnumBuildReview, EnumPageCaller.EnumBuildDisplay

				' On review pages with a positive percentage and the 65536 bit of TestOverrides
				' clear, the script calls SetupApplicationWindow with 0 on whichever host object
				' is present.
				If decAppWindowPercentage > 0 AndAlso vEnumPageCaller = EnumPageCaller.EnumBuildReview AndAlso (mobjNavigator.TestOverrides And 65536) = 0 Then
					BuildGenerate.AppendToPageScript("if(typeof(veltador.vApplicationBrowser) == ""undefined"" || !veltador.vApplicationBrowser) { if(typeof(external.SetupApplicationWindow) != ""undefined"") external.SetupApplicationWindow(0); } else {if(typeof(panelWindow.SetupApplicationWindow) != ""undefined"") panelWindow.SetupApplicationWindow(0);}")
					BuildGenerate.AppendToPageScript(Utility.NewLine)
				End If

				' Exactly one item: ReDim with upper bound 1 gives slots 0 and 1. Slot 0 holds the
				' group-level table count and custom-label flag, and slot 1 holds those of the
				' single item.
				vMultiItemGroup = False
				vTotalItems = 1
				' initialize the item group counts array
				ReDim mintMCGroupTotal(vTotalItems)
				' initialize the item group custom label array
				ReDim mblnMCHasCustomLabel(vTotalItems)

				' zero the group-level master table count
				mintMCGroupTotal(0) = 0
				mblnMCHasCustomLabel(0) = False

				' zero the item-level master table count
				mintMCGroupTotal(1) = 0
				mblnMCHasCustomLabel(1) = False

				' A document passed in by the caller takes precedence. Otherwise the item is
				' loaded from storage in the page language.
				If objItem IsNot Nothing Then
					vItemXML = objItem
				Else
					vItemXML = mobjStorage.GetItem(strURID, mstrLanguage)
				End If

				'If we are displaying exhibits with the groupseq then we need to add the exhibit info to the page for all questions
				If vExhibitPosition <> 4 Then
					' Counting before and after AddItemExhibits gives the number of entries this
					' item added. For example, 3 entries before and 5 after pass 2 to ProcessItem.
					' When the exhibit position is 4, nothing is collected here and the count
					' stays 0.
					vExhibitItemCount = vItemsWithExhibits.Count
					AddItemExhibits(vItemXML, vItemsWithExhibits)
					vExhibitItemCount = vItemsWithExhibits.Count - vExhibitItemCount
				End If

				'Generate the master
				vPageHead = ConfigureTestMaster(vItemXML)

				' Annotation data for this page is keyed by the single item's URID.
				mstrAnnotationUrid = strURID

				' build the item at index 0 (there will only be one)
				vItemSolution = ProcessItem(vMultiItemGroup, vGroupHead, vMarkScript, vBodyTag, vPageEnd, vItemXML, 0, False, strURID, xmlCaseStudy, vExhibitItemCount, True, vExhibitPosition)

				' mstrItemType is read after ProcessItem has run. The print button appears only
				' for a ReadingPassage item when AddReadingPassagePrintButton is on.
				If (mstrItemType.Equals("ReadingPassage", StringComparison.Ordinal) AndAlso Me.AddReadingPassagePrintButton) Then
					vReadingPassagePrint = True
				End If

				' page head
				sb.Append(vGroupHead)
				' A solution of 4 becomes '4', in the array list.
				vItemSolutionCount.Append("'")
				vItemSolutionCount.Append(vItemSolution)
				vItemSolutionCount.Append("',")

			' Item path: renders every item of the navigator's current page, hidden ones included.
			Case Else

				' build item group
				Dim vIsGrouped As Boolean
				Dim vHasLiveApplication As Boolean = False
				vIsGrouped = mobjNavigator.CurrentPage.IsGrouped
				' Cleared so that the first item of the loop decides the annotation key.
				mstrAnnotationUrid = String.Empty

				Dim colCVItems As Collection = mobjNavigator.CurrentPage.Items
				vTotalItems = colCVItems.Count
				Dim objEnumerator As IEnumerator = colCVItems.GetEnumerator
				vbBuildWork = New StringBuilder
				' Reserves 32000 characters per item. Three items reserve 96000, so most pages
				' fill the buffer without repeated growth. The builder still grows past that if
				' needed.
				vbBuildWork.Capacity = vTotalItems * 32000 ' allocate capacity up front as large as 32KB times the number of items

				' This container stays open across all items and is closed once after the body, in
				' the exhibit handling or its fallback.
				If vDisplayInTabs Then
					vbBuildWork.Append("<div id=""veltadorTabDiv"" class=""itdtab"">")
				ElseIf vDisplayInAccordion Then
					vbBuildWork.Append("<div id=""veltadorAccordionDiv"" class=""itdaccordion"">")
				End If

				'Generate markpage button
				Select Case mobjNavigator.CurrentPage.MarkType
					' The flag starts true only for these mark types. The loop clears it as soon
					' as an otItem is unmarked, so it ends true only when every such item is
					' marked. For other mark types the field is left as it was.
					Case Page.EnumMarkType.Check, Page.EnumMarkType.Highlight
						mblnMarkPage = True
				End Select

				vItemAllowStrikeout = mobjNavigator.CurrentPage.AllowStrikeout

				' Contains all of the minimum selections on the page
				mstrItemMinimumSelection = ""
				' These comma-separated page lists end up in hidden inputs. mstrItemAnswerRequired
				' is built in the loop below.
				mstrItemMaximumAllowed = ""
				mstrItemAnswerRequired = ""
				mstrItemNumGroups = ""

				' initialize the item group counts array
				ReDim mintMCGroupTotal(vTotalItems)

				' initialize the item group custom label array
				ReDim mblnMCHasCustomLabel(vTotalItems)

				' zero the group-level master table count
				mintMCGroupTotal(0) = 0
				' Slot 0 is the group-level count. Items use slots 1 through vTotalItems, matching
				' the 1-based vItemIndex passed to ProcessItem.
				mblnMCHasCustomLabel(0) = False

				' vTotalGroupSeq counts visible items. vGroupSeq counts visible questions, or
				' visible queryable items when the page holds no questions, and its text fills
				' %groupseq% in tab titles.
				Dim vTotalGroupSeq As Integer = 0
				Dim vGroupSeq As Integer = 0
				Dim vGroupSeqStr As String = ""
				Dim vContainsQuestions As Boolean = mobjNavigator.CurrentPage.ContainsQuestions
				Dim vTotalQuestions As Integer = mobjNavigator.CurrentPage.TotalQuestions
				vItemIndex = 0
				While objEnumerator.MoveNext
					vTempItem = objEnumerator.Current
					' Only the first item sets the key. Ungrouped pages use that item's URID.
					' Grouped pages join the group part of the URID and the Key attribute of the
					' page's result element with "/".
					If String.IsNullOrWhiteSpace(mstrAnnotationUrid) Then
						If (Not vIsGrouped) Then
							mstrAnnotationUrid = vTempItem.URID
						Else
							Dim vGroupID As String = String.Empty
							Dim vFormID As String = String.Empty
							VELTADORUtility.SplitURID(vTempItem.URID, vGroupID, vFormID, "")
							mstrAnnotationUrid = vGroupID & "/" & VELTADORUtility.GetAttributeValue(mobjNavigator.CurrentPage.XMLResultElement, "Key", "")
						End If
					End If
					' Incremented before use, so item ids and ProcessItem indexes run from 1.
					' After the loop it equals the item count.
					vItemIndex += 1
					If (vHasLiveApplication = False) AndAlso (vTempItem.ItemType.Equals("LiveApplication", StringComparison.Ordinal)) Then
						vHasLiveApplication = True
					End If
					'Add hidden fields for the time spent for each Tab
					'set to 0 to avoid undefined issue with time spent on submit page
					'newly added tabs/items will still work
					If (vDisplayInTabs OrElse vDisplayInAccordion) Then
						' The second item gets TimeSpent2 and Visits2, matching the itditemtab2 id
						' used for its tab.
						sbHiddenExhibitAnchors.Append(String.Format("<input type=""hidden"" name=""TimeSpent{0}"" id=""TimeSpent{1}"" value=""0"">", vItemIndex, vItemIndex))
						sbHiddenExhibitAnchors.Append(Utility.NewLine)
						sbHiddenExhibitAnchors.Append(String.Format("<input type=""hidden"" name=""Visits{0}"" id=""Visits{1}"" value=""0"">", vItemIndex, vItemIndex))
						sbHiddenExhibitAnchors.Append(Utility.NewLine)
					End If

					' Trace on a page with questions whose items are a visible question, a hidden
					' item, a visible non-question and a visible question. vGroupSeqStr becomes
					' "1", "", "" and "2", and vTotalGroupSeq becomes 1, 1, 2 and 3.
					If (vTempItem.IsVisible) Then
						vTotalGroupSeq += 1
						If ((vContainsQuestions AndAlso vTempItem.IsQuestion()) OrElse (vContainsQuestions = False AndAlso vTempItem.IsQueryable())) Then
							vGroupSeq += 1
							vGroupSeqStr = vGroupSeq.ToString
						Else
							vGroupSeqStr = ""
						End If
					Else
						vGroupSeqStr = ""
					End If

					' Hidden items still render, inside visually hidden wrappers. The accordion
					' version keeps an empty title so the title/content pairs stay aligned. The
					' wrapper is closed after the item body.
					If (vTempItem.IsVisible = False) Then
						If vDisplayInAccordion Then
							vbBuildWork.Append("<div class=""itdaccordiontitle its-item-visually-hidden""></div>")
							vbBuildWork.Append(Utility.NewLine)
							vbBuildWork.Append("<div class=""itdaccordioncontent its-item-visually-hidden"" >")
							vbBuildWork.Append(Utility.NewLine)
						Else
							vbBuildWork.Append("<div class=""its-item-visually-hidden"">")
						End If
					ElseIf vDisplayInTabs Then
						' Classes record state for the tab script. Lab items count as complete
						' only when marked complete. The first visible item is always shown as
						' visited even with no recorded visits.
						vbBuildWork.Append(String.Format("<div id=""itditemtab{0}"" class=""itdtabtab", vItemIndex))
						Dim vIsComplete As Boolean = vTempItem.IsComplete
						If vTempItem.ItemType.Equals("Lab") Then vIsComplete = vTempItem.IsMarkedComplete
						If vIsComplete Then vbBuildWork.Append(" itdtabcomplete")
						If vTempItem.NumVisits > 0 OrElse vTotalGroupSeq = 1 Then vbBuildWork.Append(" itdtabvisited")
						If vTempItem.IsMarked Then vbBuildWork.Append(" itdtabmarkreview")
						If vTempItem.IsMarkedForComment Then vbBuildWork.Append(" itdtabmarkcomment")
						If (vTempItem.IsVisible = False) Then vbBuildWork.Append(" itdtabtabhide")
						vbBuildWork.Append("""")
						vbBuildWork.Append(">")
						vbBuildWork.Append("<h2>")
						' Placeholders are replaced in this order: %groupseq% with the question
						' sequence, %groupcount% with the page's question total, %count% with
						' ItemTotalNumber and %seq% with the item's Sequence. For example,
						' "Question %groupseq% of %groupcount%" for the second question of five
						' reads "Question 2 of 5".
						vbBuildWork.Append(vTempItem.TabTitle.Replace("%groupseq%", vGroupSeqStr).Replace("%groupcount%", vTotalQuestions.ToString).Replace("%count%", mobjNavigator.CurrentPage.ItemTotalNumber.ToString).Replace("%seq%", vTempItem.Sequence.ToString))
						vbBuildWork.Append("</h2>")
						vbBuildWork.Append(Utility.NewLine)
					ElseIf vDisplayInAccordion Then
						' Each accordion item gets a title div followed by a content div. The
						' content div is left open for the item body and closed after it.
						vbBuildWork.Append("<div class=""itdaccordiontitle")
						Dim vIsComplete As Boolean = vTempItem.IsComplete
						If vTempItem.ItemType.Equals("Lab") Then vIsComplete = vTempItem.IsMarkedComplete
						If vIsComplete Then vbBuildWork.Append(" itdaccordioncomplete")
						If vTempItem.NumVisits > 0 OrElse vTotalGroupSeq = 1 Then vbBuildWork.Append(" itdaccordionvisited")
						If vTempItem.IsMarked Then vbBuildWork.Append(" itdaccordionmarkreview")
						If vTempItem.IsMarkedForComment Then vbBuildWork.Append(" itdaccordionmarkcomment")

						vbBuildWork.Append("""")
						If (vTempItem.IsVisible = False) Then vbBuildWork.Append(" style=""display:none;""")
						vbBuildWork.Append(">")
						vbBuildWork.Append(vTempItem.TabTitle.Replace("%groupseq%", vGroupSeqStr).Replace("%groupcount%", vTotalQuestions.ToString).Replace("%count%", mobjNavigator.CurrentPage.ItemTotalNumber.ToString).Replace("%seq%", vTempItem.Sequence.ToString))
						vbBuildWork.Append("</div>")
						vbBuildWork.Append(Utility.NewLine)
						vbBuildWork.Append("<div class=""itdaccordioncontent"" >")
						vbBuildWork.Append(Utility.NewLine)
					Else
						' On plain layouts the separator goes before each visible item except the
						' first. A leading hidden item does not count, because vTotalGroupSeq only
						' advances for visible items.
						If (vTotalGroupSeq > 1) Then
							vbBuildWork.Append(vStimulusVars)
						End If
					End If

					' The non-zero Length converts to True. The result is each item's Required
					' value joined with commas in page order, for example "True,False,True".
					If mstrItemAnswerRequired.Length Then
						mstrItemAnswerRequired = mstrItemAnswerRequired & "," & vTempItem.Required
					Else
						mstrItemAnswerRequired = vTempItem.Required
					End If

					' One unmarked otItem is enough to clear the page-level mark flag.
					If vTempItem.IsMarked = False AndAlso vTempItem.ObjectType = ObjectType.otItem Then
						mblnMarkPage = False
					End If

					' The parameter is reused as the current item's URID, which ProcessItem and
					' the exhibit collection receive.
					strURID = vTempItem.URID
					vItemXML = mobjStorage.GetItem(strURID, mstrLanguage)

					If vExhibitPosition <> 4 Then
						vExhibitItemCount = vItemsWithExhibits.Count
						AddItemExhibits(vItemXML, vItemsWithExhibits)
						vExhibitItemCount = vItemsWithExhibits.Count - vExhibitItemCount
					End If

					' Set per item. The value left by the last item also decides whether the
					' search flag is emitted later.
					If vTempItem.ObjectType = ObjectType.otItem OrElse vTempItem.ObjectType = ObjectType.otBrowser Then
						vMultiItemGroup = True
					Else
						vMultiItemGroup = False
					End If

					'Get the first items scripts for the master page
					If vItemIndex = 1 Then
						' The master head comes from the first item's XML only, and later items do
						' not change it. The separator is captured at the same point, before any
						' visible item could need it.
						vPageHead = ConfigureTestMaster(vItemXML)
						vStimulusVars = BuildGenerate.ItemSeparator
					End If

					'generate item if all options are not set
					vItemSolution = ProcessItem(vMultiItemGroup, vGroupHead, vMarkScript, vBodyTag, vPageEnd, vItemXML, vItemIndex, (vTotalItems > 1), strURID, xmlCaseStudy, vExhibitItemCount, vTempItem.IsVisible, vExhibitPosition)

					' Solutions are appended in the same order as the items, so array position
					' matches item position. The call above passes whether the page holds more
					' than one item and whether this item is visible.
					vItemSolutionCount.Append("'")
					vItemSolutionCount.Append(vItemSolution)
					vItemSolutionCount.Append("',")

					sb.Append(vGroupHead)

					' vMarkScript, as left by ProcessItem, is what becomes the item body inside
					' its wrapper.
					vbBuildWork.Append(vMarkScript)

					' Closes whatever wrapper this item opened: the tab div, the accordion content
					' div or the hidden div. Visible items on plain layouts have no wrapper.
					If vDisplayInTabs OrElse vDisplayInAccordion OrElse (vTempItem.IsVisible = False) Then
						vbBuildWork.Append("</div>")
						vbBuildWork.Append(Utility.NewLine)
					End If
				End While

				'if the page contains the liveapp script (or not...) add the script
				'to set the height and with and position of the app window
				If decAppWindowPercentage > 0 Then
					' With a setting of 40 and a LiveApplication item, the script passes 40. With
					' no such item it still runs but passes 0. The 65536 override bit suppresses
					' it entirely.
					If vHasLiveApplication = False Then decAppWindowPercentage = 0
					If (mobjNavigator.TestOverrides And 65536) = 0 Then
						BuildGenerate.AppendToPageScript("if(typeof(veltador.vApplicationBrowser) == ""undefined"" || !veltador.vApplicationBrowser) {if(typeof(external.SetupApplicationWindow) != ""undefined"") external.SetupApplicationWindow(")
						BuildGenerate.AppendToPageScript(decAppWindowPercentage.ToString)
						BuildGenerate.AppendToPageScript("); } else {if(typeof(panelWindow.SetupApplicationWindow) != ""undefined"") panelWindow.SetupApplicationWindow(")
						BuildGenerate.AppendToPageScript(decAppWindowPercentage.ToString)
						BuildGenerate.AppendToPageScript(");}")
						BuildGenerate.AppendToPageScript(Utility.NewLine)
					End If
				End If

				If vDisplayInTabs OrElse vDisplayInAccordion Then
					' The count equals the number of items, hidden ones included, so it matches
					' the highest TimeSpentN index.
					sbHiddenExhibitAnchors.Append("<input type=""hidden"" name=""CountTimeSpent"" id=""CountTimeSpent"" value=""")
					sbHiddenExhibitAnchors.Append(vItemIndex)
					sbHiddenExhibitAnchors.Append(""">")
					sbHiddenExhibitAnchors.Append(Utility.NewLine)
				End If

				If blnIncludeItemsOnly Then
					' Early return for include-items requests: only the items' markup, after
					' page-variable parsing.
					Return ParsePageVariables(vbBuildWork.ToString())
				End If

		End Select

		'Showing the add annotations on instructions
		If ((mintEnableAnnotations <> EnumEnableAnnotation.None) AndAlso (BuildGenerate.InstructionCount > 0)) Then
			' Each instruction block, numbered from 1, becomes an annotation target
			' itminstruction1, itminstruction2 and so on under the page's annotation key.
			Dim _intindex As Integer
			For _intindex = 1 To BuildGenerate.InstructionCount
				AddAnnotationPageData(mstrAnnotationUrid, "itminstruction" & _intindex.ToString, mintEnableAnnotations)
			Next
		End If

		Dim strExhibits As String = String.Empty
		Dim intExhibitCount As Integer = vItemsWithExhibits.Count
		Dim strExhibitTitle As String = String.Empty
		Dim sbExhibit As New StringBuilder()
		' The accordion layout takes precedence and loads the jqx navigation bar scripts. Tab
		' layouts, or exhibits shown at position 0, load the tab script and stylesheet instead.
		' The builder goes into the head later.
		If vDisplayInAccordion Then
			sbExhibit.Append(BuildGenerate.GetJQXBase())
			sbExhibit.Append(BuildGenerate.GetJQXCore())
			sbExhibit.Append(Utility.CreateDynamicScriptTag("jqwidgets/jqxnavigationbar.js", False))
			sbExhibit.Append(Utility.NewLine)
			sbExhibit.Append(Utility.CreateDynamicScriptTag("scripts/Accordion.js", False))
			sbExhibit.Append(Utility.NewLine)

		ElseIf vDisplayInTabs OrElse (intExhibitCount > 0 AndAlso vExhibitPosition = 0) Then
			sbExhibit.Append(Utility.CreateDynamicScriptTag("scripts/Tabs.js", IgnoreCache))
			sbExhibit.Append(Utility.NewLine)
			'adding in the mobile support for tabs
			sbExhibit.Append(Utility.CreateDynamicCSSTag("styles/Tabs.css", False, "screen"))
			sbExhibit.Append(Utility.NewLine)
		End If

		'Process the exhibit windows
		'If we are hiding this or putting it where they click an anchor it is on the VELTADORAdditionalExhibits.htm template
		If (intExhibitCount > 0) Then

			' Exhibit position 0 shows an exhibit bar with a title. Positions 1 and 2 also set
			' ExhibitsSeen to the full count. Positions 3 and 4 add nothing here, because
			' ProcessItem handles those exhibits.
			Select Case vExhibitPosition

				Case 0
					' ProcessExhibits receives the head buffer sb as well. The bar is shown only
					' when it returns non-empty markup.
					strExhibits = ProcessExhibits(vItemsWithExhibits, sb)
					blnShowExhibitBar = (strExhibits.Length > 0)
					mobjNavigator.CurrentPage.ExhibitCount = intExhibitCount

					'If the group size is two or more then the item is grouped and each row in the box with have a title
					'Otherwise there is no border around the exhibit bar so no title is needed
					If (vTotalItems > 1) Then
						strExhibitTitle = mobjNavigator.CurrentPage.ExhibitTabGroupTitle
					Else
						strExhibitTitle = mobjNavigator.CurrentPage.ExhibitTabItemTitle
					End If

				Case 1, 2
					strExhibits = ProcessExhibits(vItemsWithExhibits, sb)
					blnShowExhibitBar = (strExhibits.Length > 0)
					mobjNavigator.CurrentPage.ExhibitCount = intExhibitCount
					mobjNavigator.CurrentPage.ExhibitsSeen = intExhibitCount

				Case 3, 4
					'We do not want to place anything before the items if we are showing the exhibits in a box
					'when seen.  Everything gets done in the processitem call instead.

			End Select

		End If
		'end of VELTADORAdditionalExhibits.htm template settings


		If (mudtPageCaller <> EnumPageCaller.EnumBuildDisplay) Then
			' Display pages get no form: vPageVariables and vFormEnd stay Nothing and append
			' nothing. Every other caller wraps the page in the VELTADOR-ITEM form with its
			' tracking inputs.
			Dim sbPageVariables As New StringBuilder()
			sbPageVariables.Append("<form id=""VELTADOR-ITEM"" name=""VELTADOR-ITEM"" method=""post"" target=""ElementDisplayFrame"" autocomplete=""off"" onsubmit=""return false""")
			' File-based essay entry needs a multipart encoding so the form can carry uploads.
			If (BuildGenerate.EssayEntryType = Generate.EssayEntry.File) Then
				sbPageVariables.Append(" enctype=""multipart/form-data""")
			End If
			sbPageVariables.Append(">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input type=""hidden"" name=""TimeSpentOnObject"" id=""TimeSpentOnObject"">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input type=""hidden"" name=""RationaleTimeSpent"" id=""RationaleTimeSpent"">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input type=""hidden"" name=""TimeoutAction"" id=""TimeoutAction"">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append(sbHiddenExhibitAnchors)
			sbPageVariables.Append("<input type=""hidden"" id=""UTCO"" name=""UTCO"" value="""">")
			sbPageVariables.Append(Utility.NewLine)
			' PC is "0" when the page has skipped items and "1" otherwise.
			If mobjNavigator.CurrentPage.SkippedItemsExist Then
				sbPageVariables.Append("<input id=""PC"" name=""PC"" type=""hidden"" value=""0"">")
			Else
				sbPageVariables.Append("<input id=""PC"" name=""PC"" type=""hidden"" value=""1"">")
			End If
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input type=""hidden"" name=""SaveCounter"" id=""SaveCounter"">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input type=""hidden"" name=""CheckAudioCapture"" id=""CheckAudioCapture"" value=""" + mstrAudioCaptureRequiredEnum + """>")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.Append("<input id=""Actions"" name=""Actions"" type=""hidden"" value="""">")
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.AppendFormat("<input id=""ExhibitsSeen"" name=""ExhibitsSeen"" type=""hidden"" value=""{0}"">", mobjNavigator.CurrentPage.ExhibitsSeen)
			sbPageVariables.Append(Utility.NewLine)
			sbPageVariables.AppendFormat("<input id=""ExhibitList"" name=""ExhibitList"" type=""hidden"" value=""{0}"">", mobjNavigator.CurrentPage.ExhibitList)
			sbPageVariables.Append(Utility.NewLine)
			' %servertime% is left as a literal placeholder in the input value.
			sbPageVariables.Append("<input id=""ServerTime"" name=""ServerTime"" type=""hidden"" value=""%servertime%"">")
			sbPageVariables.Append(Utility.NewLine)
			vPageVariables = sbPageVariables.ToString()
			sbPageVariables = Nothing
			vFormEnd = "</form>"
		End If


		'--- Begin Writing to the Curr_sb ---
		Dim Curr_sb As New StringBuilder
		Curr_sb.Capacity = 32000
		' The flag is only ever set here, never cleared by this method.
		If (vPageHead.IndexOf("%securedlink ", StringComparison.Ordinal) <> -1) Then
			mblnHasSecuredLinks = True
		End If


		' Each annotation style is added only if its feature is enabled and the master head does
		' not already define that class (a case-insensitive search). A test's own definition
		' therefore takes precedence. Touch highlights depend on the same Highlight bit as
		' ordinary highlights.
		Dim blnEnableStrikeOuts As Boolean = (vItemAllowStrikeout AndAlso (vPageHead.IndexOf(".itdstrikeout", StringComparison.OrdinalIgnoreCase) = -1))
		Dim blnEnableHighlights As Boolean = ((mintEnableAnnotations And EnumEnableAnnotation.Highlight) = EnumEnableAnnotation.Highlight AndAlso (vPageHead.IndexOf(".itdhilite", StringComparison.OrdinalIgnoreCase) = -1))
		Dim blnEnableTouchHighlights As Boolean = ((mintEnableAnnotations And EnumEnableAnnotation.Highlight) = EnumEnableAnnotation.Highlight AndAlso (vPageHead.IndexOf(".itdtouchhilite", StringComparison.OrdinalIgnoreCase) = -1))
		Dim blnEnableNotes As Boolean = ((mintEnableAnnotations And EnumEnableAnnotation.NotepadAndText) = EnumEnableAnnotation.NotepadAndText AndAlso (vPageHead.IndexOf(".itdnote", StringComparison.OrdinalIgnoreCase) = -1))
		Dim blnEnableImageNotes As Boolean = ((mintEnableAnnotations And EnumEnableAnnotation.NotepadAndText) = EnumEnableAnnotation.NotepadAndText AndAlso (vPageHead.IndexOf(".itdimgnote", StringComparison.OrdinalIgnoreCase) = -1))
		Dim blnEnableMCRowLabelSeparator As Boolean = False
		Dim blnEnableMCRowLabelText As Boolean = False

		' MC row label rules apply only when the page has MC row content, and each is skipped if
		' the head already styles it.
		If BuildGenerate.HasMCRow Then
			blnEnableMCRowLabelSeparator = (vPageHead.IndexOf(".itsmcrowlabelseparator", StringComparison.OrdinalIgnoreCase) = -1)
			blnEnableMCRowLabelText = (vPageHead.IndexOf(".itsmcrowlabeltext", StringComparison.OrdinalIgnoreCase) = -1)
		End If

		If blnEnableStrikeOuts OrElse blnEnableHighlights OrElse blnEnableNotes OrElse blnEnableImageNotes OrElse blnEnableMCRowLabelSeparator OrElse blnEnableMCRowLabelText OrElse blnEnableTouchHighlights Then
			Dim _annotationsb As New StringBuilder()
			If blnEnableStrikeOuts Then
				_annotationsb.Append(Utility.NewLine)
				_annotationsb.Append(".itdstrikeout {text-decoration:line-through; } .itdstrikeout img {opacity:0.25;-moz-opacity:0.25;filter:alpha(opacity=25)}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableHighlights Then
				' A newline is written before a rule only when the builder is still empty, so the
				' block starts with exactly one newline whichever rule comes first.
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".itdhilite {background-color: #FFFF00; cursor:hand; cursor:pointer;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableTouchHighlights Then
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".itdtouchhilite {background-color: blue; color: white; cursor:hand; cursor:pointer;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableNotes Then
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".itdnote {background-color: #FFC0CB; cursor:hand; cursor: pointer;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableImageNotes Then
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".itdimgnote {cursor:hand; cursor: pointer;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableMCRowLabelText Then
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".ITSMCRowLabelText {display:none;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			If blnEnableMCRowLabelSeparator Then
				If (_annotationsb.Length = 0) Then
					_annotationsb.Append(Utility.NewLine)
				End If
				_annotationsb.Append(".ITSMCRowLabelSeparator {display:none;}")
				_annotationsb.Append(Utility.NewLine)
			End If
			' The rules are inserted before the last "</style" in the master head. If the head has
			' no style element, they are not added.
			Dim vIndex As Integer = vPageHead.LastIndexOf("</style", StringComparison.OrdinalIgnoreCase)
			If vIndex <> -1 Then
				vPageHead = vPageHead.Insert(vIndex, _annotationsb.ToString())
			End If
		End If


		' The language attribute comes from converting the three-letter page language to its
		' two-letter ISO name.
		Curr_sb.AppendFormat("<html lang=""{0}"" class=""{1}""{2}><head>", PublicUtility.ConvertThreeLetterLanguageToTwoLetterISOLanguageName(mstrLanguage), GetHtmlUIClass(), BuildGenerate.HtmlAttributes)
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("<meta http-equiv=""imagetoolbar"" content=""no"" />")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("<meta name=""format-detection"" content=""telephone=no"" />")
		Curr_sb.Append(Utility.NewLine)

		If mobjNavigator.NormalizeCSS Then
			Curr_sb.Append(Utility.CreateDynamicCSSTag("styles/Normalize.css", IgnoreCache, ""))
			Curr_sb.Append(Utility.NewLine)
		End If

		' vFailedScripts is declared before jQuery and the first shared script load, so later
		' scripts can record load failures into it.
		Curr_sb.Append("<script>var vFailedScripts = new Array();</script>")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append(JQueryScript())
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append(Utility.CreateDynamicScriptTag("scripts/FirstScripts.js", IgnoreCache))
		Curr_sb.Append(Utility.NewLine)

		If xmlCaseStudy IsNot Nothing Then
			Curr_sb.Append(Utility.CreateDynamicScriptTag("scripts/CaseStudy.js", IgnoreCache))
			Curr_sb.Append(Utility.NewLine)
		End If
		If (sbExhibit.Length > 0) Then
			Curr_sb.Append(sbExhibit)
		End If

		' MathJax is loaded only when item content contains LaTeX or MathML. Its message frames
		' are moved off screen, and the End signal makes the body visible again. This pairs with
		' the hidden body style added to the body tag below.
		If (mblnHasLaTeX OrElse mblnHasMathML) Then
			Curr_sb.Append("<script src=""//mathjax.cdn.example/MathJax/2.7.1/MathJax.js?config=TeX-MML-AM_CHTML-full""></script>")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<script>")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("MathJax.Hub.Config({")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("styles: {")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("""#MathJax_Message"": {left:""-999px""},")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("""#MathJax_MSIE_Frame"": {left:""-999px""}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("});")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("var MathJaxIsReady = false;")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("MathJax.Hub.Startup.signal.Interest(function (message) {if(message == 'End') {document.body.style.visibility=""visible""; MathJaxIsReady = true;}});")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("</script>")
			Curr_sb.Append(Utility.NewLine)
		End If

		Curr_sb.Append("<script>")
		Curr_sb.Append(Utility.NewLine)
		If (mudtPageCaller = EnumPageCaller.EnumBuildDisplay) Then
			Curr_sb.Append(GetGenericVELTADORTopScript())
		End If
		If (mudtPageCaller = EnumPageCaller.EnumBuildItem) Then
			Curr_sb.Append("if(typeof veltador.loadStartTime != ""undefined"") veltador.loadStartTime = veltador.VELTADORGetTickTime();")
			Curr_sb.Append(Utility.NewLine)
		End If
		' The onload function holds only a marker comment as its body.
		Curr_sb.Append("function VELTADORDynamicOnLoad() { /*ITDONLOADCODE*/ }</script>")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append(GetKeyBlockScript())
		Curr_sb.Append(Utility.NewLine)

		' This placeholder reserves a spot ahead of the master head. The item solution array and
		' page script are substituted into it once built.
		Curr_sb.Append("%ITDPAGESCRIPT%")
		Curr_sb.Append(vPageHead)
		Curr_sb.Append(Utility.NewLine)

		'Make sure that the tooltips js code come before any other page level javascript so that global variables will be defined
		If ShowItemTooltips Then
			' The functions place a tooltip at the current scroll offset. The document.all branch
			' reads the offset from the body element in browsers that expose document.all.
			Curr_sb.Append("<script>")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("function showItemTooltip(id) {")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("var vElm = document.getElementById(id);")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("var vTop = 0;")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("var vLeft = 0;")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("if( vElm ) {")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("if( document.all ) {vTop = document.body.scrollTop; vLeft = document.body.scrollLeft;}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("else {vTop = window.pageYOffset; vLeft = window.pageXOffset;}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("vElm.style.top = (vTop + 'px');")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("vElm.style.left = (vLeft + 'px');")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("vElm.style.display='block';")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("function hideItemTooltip(id) {")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("var vElm = document.getElementById(id);")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("if( vElm ) {")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("vElm.style.display='none';")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("}")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("</script>")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<style type=""text/css"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("span.tooltip { position: absolute; display: block; top: 0; border: 1px solid black; padding: 0.5em; text-decoration: none; color: #000; font-size: 11px; background-color:FFFFE7; text-align:left; white-space:nowrap; font-weight:normal }")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("</style>")
			Curr_sb.Append(Utility.NewLine)
		End If

		' Images are always made non-selectable and non-draggable. On iOS without highlighting,
		' selection is disabled everywhere except text entry fields.
		Curr_sb.Append("<style type=""text/css"">")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("img {")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-webkit-touch-callout: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-webkit-user-select: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-khtml-user-select: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-moz-user-select: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-ms-user-select: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("user-select: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("-webkit-user-drag: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("user-drag: none;")
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("}")
		Curr_sb.Append(Utility.NewLine)
		If Utility.IsiOSDevice(UserAgent) AndAlso ((mintEnableAnnotations And EnumEnableAnnotation.Highlight) <> EnumEnableAnnotation.Highlight) Then
			Curr_sb.Append("* { -webkit-user-select: none; -webkit-tap-highlight-color: rgba(0,0,0,0); }")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("::selection { background: transparent;color:inherit; }")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("::-webkit-selection { background: transparent;color:inherit; }")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("input[type='text'], input[type='email'], input[type='search'], input[type='password'], input[type='number'], input[type='tel'], textarea { -webkit-user-select: text; }")
			Curr_sb.Append(Utility.NewLine)
		End If
		Curr_sb.Append("</style>")
		Curr_sb.Append(Utility.NewLine)

		'this script needs to go before the other functions for proper loading of global variables
		If (mudtPageCaller = EnumPageCaller.EnumBuildDisplay) Then
			Curr_sb.Append(GetDisplayScript())
		End If

		' Caller-supplied scripts come after the display script and the style rules, so they can
		' use what those define.
		If Not String.IsNullOrEmpty(strScript1) Then
			Curr_sb.Append(strScript1)
			Curr_sb.Append(Utility.NewLine)
		End If
		If Not String.IsNullOrEmpty(strScript2) Then
			Curr_sb.Append(strScript2)
			Curr_sb.Append(Utility.NewLine)
		End If



		If (vReadingPassagePrint = True) Then
			Curr_sb.Append(GetReadingPassageScript())
			Curr_sb.Append(Utility.NewLine)
		End If

		' Non-display pages get the navigation script. Display pages instead get vItemType:
		' SimulationHost maps to HTMLSimulation and every other type is written as is.
		If (mudtPageCaller <> EnumPageCaller.EnumBuildDisplay) Then
			Curr_sb.Append(GetNavigationScript())
			Curr_sb.Append(Utility.NewLine)
		Else
			Curr_sb.Append("<script>var vItemType = '")
			If (Not mstrItemType.Equals("SimulationHost", StringComparison.Ordinal)) Then
				Curr_sb.Append(mstrItemType)
			Else 'Only simulation host is handled by simulation renderer, all other items go through the veltador.DisplayItem method, which expects the type HTMLSimulation
				Curr_sb.Append("HTMLSimulation")
			End If
			Curr_sb.Append("';</script>")
			Curr_sb.Append(Utility.NewLine)
		End If

		' The raw score comes from the reporting group of the current form and is exposed to
		' solution and score dialogs.
		If ((mobjNavigator.CurrentPage.AllowSolution) OrElse (mobjNavigator.CurrentPage.ScoreDialog)) Then
			Dim objRG As Report.ReportingGroupType = mobjNavigator.Scoring.ReportingGroup(mobjNavigator.Scoring.GetFormReportingGroupIndex())
			Curr_sb.Append("<script>var vRawScore = ")
			Curr_sb.Append(objRG.RawScore)
			Curr_sb.Append(";</script>")
		End If


		' Text-to-speech scripts are emitted only when strings were registered. With more than one
		' entry, a vTTSOrder array of index values is also emitted.
		If (EnableTextToSpeech) AndAlso (mintTextToSpeechCounter > 0) Then
			Dim vIdx As Integer = 0
			Dim vOptionStart As Integer = -1
			Curr_sb.Append("<script>")
			Curr_sb.Append(mobjTextToSpeechStrings.ToString())

			If malTextToSpeech.Count > 1 Then
				Curr_sb.Append("var vTTSOrder = new Array(")
				While vIdx < malTextToSpeech.Count
					Dim vTestItem As TextToSpeechOrdering = DirectCast(malTextToSpeech(vIdx), TextToSpeechOrdering)
					' Each run of consecutive option entries is sorted by TextToSpeechSort, and
					' non-option entries keep their place. For entries Q, O, O, Q, O, the run at
					' positions 1 and 2 is sorted when position 3 ends it. The run starting at 4
					' is sorted after the loop.
					If (vOptionStart >= 0) AndAlso (vTestItem.IsOption = False) Then
						malTextToSpeech.Sort(vOptionStart, (vIdx - vOptionStart), New TextToSpeechSort())
						vOptionStart = -1
					ElseIf (vOptionStart = -1) AndAlso vTestItem.IsOption Then
						vOptionStart = vIdx
					End If
					vIdx += 1
				End While

				If vOptionStart >= 0 Then
					malTextToSpeech.Sort(vOptionStart, (malTextToSpeech.Count - vOptionStart), New TextToSpeechSort())
				End If

				vIdx = 0
				While vIdx < malTextToSpeech.Count
					Dim vTestItem As TextToSpeechOrdering = DirectCast(malTextToSpeech(vIdx), TextToSpeechOrdering)
					If vIdx > 0 Then
						Curr_sb.Append(",")
					End If
					Curr_sb.Append(vTestItem.IndexValue)
					vIdx += 1
				End While
				Curr_sb.Append(");")
				Curr_sb.Append(Utility.NewLine)
			End If
			Curr_sb.Append("</script>")
		End If


		' Annotations get a marker comment only when enabled and an item type is known. Otherwise
		' highlighting is disabled by script. Passage-highlight items get no script, but both
		' paths zero mintEnableAnnotations, which also turns off the case-study annotation ids
		' below.
		If Not mblnIsPassageHighlight Then
			If mintEnableAnnotations <> EnumEnableAnnotation.None AndAlso mstrItemType IsNot Nothing Then
				'annotation scripts go here
				Curr_sb.Append("<!-- PAGE_ANNOTATION_SCRIPT -->")
			Else
				Curr_sb.Append(GetDisableHighlightingScript())
				'Sept 3, 2014- changing mintenableannotation to zero if the annotations not done for the cracked item
				mintEnableAnnotations = EnumEnableAnnotation.None
			End If
			Curr_sb.Append(Utility.NewLine)
		Else
			'Sept 3, 2014- changing mintenableannotation to zero if item is passage highlight
			mintEnableAnnotations = EnumEnableAnnotation.None
		End If


		' The search flag depends on the vMultiItemGroup value left by the last item processed.
		If (mblnEnableSearch = True AndAlso vMultiItemGroup = False) Then
			Curr_sb.Append("<script>var searchMe='y';</script>")
			Curr_sb.Append(Utility.NewLine)
		End If

		' Group heads go last in the head so they can rely on everything loaded above.
		Curr_sb.Append(sb.ToString)
		Curr_sb.Append(Utility.NewLine)

		If Not (mstrItemType Is Nothing) AndAlso String.Compare(mstrItemType, "readingpassage", StringComparison.OrdinalIgnoreCase) = 0 Then
			Curr_sb.Append(BuildGenerate.CreateScriptForLineNumber())
		End If

		Dim strTooltipScript As String = String.Empty
		If (mintTooltipCount > 0) Then
			strTooltipScript = Utility.CreateDynamicScriptTag("scripts/Tooltip.js", IgnoreCache)
		End If

		' Content with LaTeX or MathML hides the body until MathJax finishes. An empty tag gets a
		' new STYLE attribute, and a tag without STYLE gets one appended. A tag with STYLE has
		' ";visibility:hidden" spliced into the existing value.
		If mblnHasLaTeX OrElse mblnHasMathML Then
			If String.IsNullOrEmpty(vBodyTag) Then
				vBodyTag = "STYLE=""visibility:hidden;"""
			Else
				Dim vIdx As Integer = vBodyTag.IndexOf("STYLE", StringComparison.OrdinalIgnoreCase)
				If vIdx = -1 Then
					vBodyTag = vBodyTag & " STYLE=""visibility:hidden;"""
				Else
					' Searching for "=" starts after the five letters of STYLE. If no "=" follows,
					' the tag is left unchanged.
					vIdx = vBodyTag.IndexOf("=", vIdx + 5, StringComparison.Ordinal)
					If vIdx >= 0 Then
						Dim vValStart As Integer = -1
						Dim vValEnd As Integer = -1
						Dim vStartedTrimming As Boolean = False
						' A quoted value ends at its matching quote: STYLE="color:red" becomes
						' STYLE="color:red;visibility:hidden". An unquoted value ends at the first
						' tab, vertical tab, CR, LF, form feed or backspace after its first other
						' character. If neither end is found, the text is appended at the end of
						' the tag.
						For vIndex As Integer = (vIdx + 1) To vBodyTag.Length - 1
							Dim vChar As String = vBodyTag.Substring(vIndex, 1)
							Select Case vChar
								Case """", "'"
									vValStart = vIndex + 1
									vValEnd = vBodyTag.IndexOf(vChar, vValStart, StringComparison.Ordinal)
									Exit For
								Case ControlChars.Tab, ControlChars.VerticalTab, ControlChars.Cr, ControlChars.Lf, ControlChars.FormFeed, ControlChars.Back
									If vStartedTrimming Then
										vValEnd = vIndex
										Exit For
									End If
								Case Else
									If vStartedTrimming = False Then
										vValStart = vIndex
										vStartedTrimming = True
									End If
							End Select
						Next
						If vValEnd >= 0 Then
							vBodyTag = vBodyTag.Insert(vValEnd, ";visibility:hidden")
						Else
							vBodyTag = vBodyTag & ";visibility:hidden"
						End If
					End If
				End If
			End If
		End If

		' Review and display pages also get the page script here. For every caller the body tag is
		' built from vBodyTag, followed by the tooltip script when tooltips exist.
		Select Case mudtPageCaller
			Case EnumPageCaller.EnumBuildReview, EnumPageCaller.EnumBuildDisplay	'REV or DIS
				Curr_sb.Append(GetPageScript())
				vScript = BuildGenerate.BodyTag(vBodyTag) + strTooltipScript
			Case Else												'ITEM
				vScript = BuildGenerate.BodyTag(vBodyTag) + strTooltipScript
		End Select

		Curr_sb.Append(Utility.CreateDynamicScriptTag("scripts/jquery.waitforimages.js", IgnoreCache))
		Curr_sb.Append(Utility.NewLine)
		Curr_sb.Append("<script>if(typeof(veltador.updateUI) == ""function"") veltador.updateUI();</script>")
		Curr_sb.Append(Utility.NewLine)

		Curr_sb.Append("</head>")
		Curr_sb.Append(Utility.NewLine)

		' The body tag markup passes through ParseITSProtocol with cache keys built from the test
		' options, UI style, user agent and other delivery settings.
		vScript = ParseITSProtocol(vScript, Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools))

		Curr_sb.Append(vScript)

		' Each Level node is one menu entry, numbered from 1 by vMenuItemCounter. Content divs
		' share that number, so a content div's menuItem matches its menu entry even when some
		' levels have no HTML. Only levels with HTML add content and count toward vChildCount.
		If xmlCaseStudy IsNot Nothing Then
			Dim vLevel As Integer = 0
			Dim vMenuItemCounter As Integer = 0
			Dim vParentCounter As Integer = 0
			Dim vLevelNodes As XmlNodeList = xmlCaseStudy.DocumentElement.SelectNodes("Level")
			Dim sbCaseStudyMenu As New StringBuilder()
			Dim blnIsFirstLevel As Boolean = True
			Dim vChildCount As Integer = 0
			sbCaseStudyContent = New StringBuilder()
			For Each objCaseStudyLevel As XmlElement In vLevelNodes
				Dim vText As String = VELTADORUtility.GetElementValue(objCaseStudyLevel, "HTML", "")
				vMenuItemCounter += 1

				vLevel = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCaseStudyLevel, "Number", "0"))
				If Not (String.IsNullOrEmpty(vText)) Then
					sbCaseStudyContent.Append("<div class=""ITSCSContent"" menuItem=""")
					sbCaseStudyContent.Append(vMenuItemCounter)
					' When annotations remain enabled and the navigator allows case-study
					' highlighting, the content div gets an itscasestudyN id registered as an
					' annotation target.
					If ((mintEnableAnnotations <> EnumEnableAnnotation.None) AndAlso (mobjNavigator.AllowHighlightingInCaseStudies)) Then
						sbCaseStudyContent.Append(""" id=""itscasestudy")
						sbCaseStudyContent.Append(vMenuItemCounter)
						AddAnnotationPageData(mstrAnnotationUrid, "itscasestudy" & vMenuItemCounter.ToString(), mintEnableAnnotations)
					End If
					sbCaseStudyContent.Append(""" style=""display:none;"" tabindex=""0"">")
					sbCaseStudyContent.Append(vText)
					sbCaseStudyContent.Append("</div>")
					sbCaseStudyContent.Append(Utility.NewLine)
					vChildCount += 1
				End If
				' Level 1 adds a top-level entry carrying a %treenode% placeholder. Level 2 adds a
				' child linked through menuParent to the latest top-level entry. Other numbers
				' produce content but no menu entry.
				Select Case vLevel
					Case 1
						' blnIsFirstLevel records whether the latest top-level placeholder is
						' already resolved. For levels 1, 2, 2, 1, the first child gives entry 1
						' the plus/minus toggle, the second child changes nothing, and entry 4's
						' placeholder is blanked after the loop.
						If blnIsFirstLevel = False Then
							blnIsFirstLevel = True
							sbCaseStudyMenu.Replace("%treenode%", "")
						End If

						vParentCounter = vMenuItemCounter
						blnIsFirstLevel = False
						sbCaseStudyMenu.Append("<div class=""ITSCSTopLevel"" menuItem=""")
						sbCaseStudyMenu.Append(vMenuItemCounter)
						sbCaseStudyMenu.Append(""" tabindex=""0"">%treenode%<div class=""ITSCSTopLevelText"">")
						sbCaseStudyMenu.Append(ScrambleText(VELTADORUtility.GetElementValue(objCaseStudyLevel, "Header", "")))
						sbCaseStudyMenu.Append("</div></div>")
						sbCaseStudyMenu.Append(Utility.NewLine)
					Case 2

						If blnIsFirstLevel = False Then
							blnIsFirstLevel = True
							sbCaseStudyMenu.Replace("%treenode%", "<div class=""ITSCSPlusMinus ITSCSTopLevelClosed"">&nbsp;</div>")
						End If

						sbCaseStudyMenu.Append("<div class=""ITSCSChildLevel"" style=""display:none;"" menuItem=""")
						sbCaseStudyMenu.Append(vMenuItemCounter)
						sbCaseStudyMenu.Append(""" menuParent=""")
						sbCaseStudyMenu.Append(vParentCounter)
						sbCaseStudyMenu.Append(""" tabindex=""0""><div class=""ITSCSChildLevelText"">")
						sbCaseStudyMenu.Append(ScrambleText(VELTADORUtility.GetElementValue(objCaseStudyLevel, "Header", "")))
						sbCaseStudyMenu.Append("</div></div>")
						sbCaseStudyMenu.Append(Utility.NewLine)
				End Select
			Next
			' Tag parsing runs once over all collected content, after the loop.
			sbCaseStudyContent = New StringBuilder(ParseTags(sbCaseStudyContent.ToString(), False))

			If Not (blnIsFirstLevel) Then
				blnIsFirstLevel = True
				sbCaseStudyMenu.Replace("%treenode%", "")
			End If
			Curr_sb.Append("<div class=""ITSCSContentLeft"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<label id=""veltadorCSQuestionTextLabel"" for=""veltadorCSQuestionText"" style=""display:none;"">")
			' The intro prompt's %topics% becomes the number of levels that had content.
			Curr_sb.Append(GetVELTADORPrompt("cs-intro", "This is a traditional case study that presents information you need to answer questions. There are %topics% topics in this case study. You can return to" & ChrW(160) & " previously answered questions in the case study until you move to the next section in the exam.").Replace("%topics%", vChildCount.ToString()))
			Curr_sb.Append("</label>")
			Curr_sb.Append("<div id=""veltadorCSQuestionText"" aria-labelledby=""veltadorCSQuestionTextLabel"" class=""ITSCSQuestionText"" tabindex=""0"" menuItem=""0""><div>")
			Curr_sb.Append(GetVELTADORPrompt("cs-question", "Overview"))
			Curr_sb.Append("</div></div>")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append(sbCaseStudyMenu)
			Curr_sb.Append("</div>")
			Curr_sb.Append(Utility.NewLine)

			Curr_sb.Append("<div class=""ITSCSContentRight"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append(sbCaseStudyContent)
			' This question container and the right-hand column stay open around the form and item
			' body. Both are closed after the hidden item elements.
			Curr_sb.Append("<div class=""ITSCSQuestion"" menuItem=""0"">")
			Curr_sb.Append(Utility.NewLine)
		End If


		Dim vItemScript As New StringBuilder()
		If mudtPageCaller <> EnumPageCaller.EnumBuildDisplay Then

			' Removes the trailing comma, so "'1','2'," becomes "'1','2'" inside the array
			' constructor.
			If (vItemSolutionCount(vItemSolutionCount.Length - 1) = ","c) Then
				vItemSolutionCount.Remove(vItemSolutionCount.Length - 1, 1)
			End If

			vItemScript.Append(Utility.NewLine)
			vItemScript.Append("<script>var itemSolutionCount=new Array(")
			vItemScript.Append(vItemSolutionCount.ToString)
			vItemScript.Append(")</script>")
			vItemScript.Append(Utility.NewLine)
			'Figure out where to put this page script, above the navigation script

			vItemScript.Append(BuildGenerate.PageScript(mobjNavigator.CurrentPage.IsReview, BuildGenerate.HasItemList))
			vItemScript.Append(Utility.NewLine)

		ElseIf String.Compare(mstrItemType, "readingpassage", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(mstrItemType, "externalapplication", StringComparison.OrdinalIgnoreCase) = 0 Then
			vItemScript.Append(BuildGenerate.PageScript(mobjNavigator.CurrentPage.IsReview, BuildGenerate.HasItemList))
			vItemScript.Append(Utility.NewLine)
		End If
		Curr_sb.Replace("%ITDPAGESCRIPT%", vItemScript.ToString)

		' The same TestOptions mask test opens this wrapper here and closes it after the hidden
		' item elements. Review and display pages mark it as the main region.
		If (TestOptions And 72057594038452256) = 512 * 1024 Then
			Curr_sb.Append("<div class=""ITSAccessibilityDiv""")
			Select Case mudtPageCaller
				Case EnumPageCaller.EnumBuildReview, EnumPageCaller.EnumBuildDisplay
					Curr_sb.Append(" role=""main""")
			End Select
			Curr_sb.Append(vItemTabIndex)
			Curr_sb.Append(">")
			Curr_sb.Append(Utility.NewLine)
		End If

		If vReadingPassagePrint = True Then
			Curr_sb.Append(Resources.GetResource("ReadingPassagePrint"))
			Curr_sb.Append(Utility.NewLine)
		End If


		' The form opening and hidden inputs come before vPageEnd, which follows them as the
		' existing comment notes.
		Curr_sb.Append(vPageVariables)
		Curr_sb.Append(Utility.NewLine)

		'similarly the vPageEnd is going at the end
		Curr_sb.Append(vPageEnd)

		'--- Begin Writing to the Calling sb ---
		If (mudtPageCaller = EnumPageCaller.EnumBuildItem) Then
			' Item pages add response and navigation tracking inputs, plus the current item lists
			' and keys from the navigator.
			Curr_sb.Append(BuildGenerate.GetResponseHiddenVariables())
			Curr_sb.Append(Utility.NewLine)

			Curr_sb.Append("<input name=""Annotations"" type=""hidden""  value="""">")
			Curr_sb.Append(Utility.NewLine)

			'theser lines added for include item feature
			Curr_sb.Append("<input id=""CurrentItems"" name=""CurrentItems"" type=""hidden""  value=""")
			Curr_sb.Append(mobjNavigator.CurrentPage.CurrentItems)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

			Curr_sb.Append("<input id=""CurrentIWItems"" name=""CurrentIWItems"" type=""hidden""  value=""")
			Curr_sb.Append(mobjNavigator.CurrentPage.CurrentIWItemDescriptions)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

			Curr_sb.Append("<input id=""CurrentItemKeys"" name=""CurrentItemKeys"" type=""hidden""  value=""")
			Curr_sb.Append(mobjNavigator.CurrentPage.CurrentItemKeys)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

			Curr_sb.Append("<input id=""Variables"" name=""Variables"" type=""hidden"" value="""">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""NavigationTime"" name=""NavigationTime"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""NavigationCMD"" name=""NavigationCMD"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""TimeToPageStart"" name=""TimeToPageStart"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""TimeToPageEnd"" name=""TimeToPageEnd"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)

			' action to take at page end
			If mobjNavigator.CurrentPage.AllowSolution OrElse mobjNavigator.CurrentPage.ScoreDialog Then

				' split any compound elements
				Dim arrKey() As String = mstrPageKeys.Split(New String() {"~|~"}, StringSplitOptions.None)
				' Each page-level string is split on "~|~". "A~|~B" yields Key1=A and Key2=B. The
				' other five lists are indexed with the same counter, so each must have at least
				' as many parts as the key list. A single part is written whole as the "1" inputs.
				Dim arrKeyWeight() As String = mstrPageKeyWeights.Split(New String() {"~|~"}, StringSplitOptions.None)
				Dim arrMinScore() As String = mstrPageMinScores.Split(New String() {"~|~"}, StringSplitOptions.None)
				Dim arrMaxScore() As String = mstrPageMaxScores.Split(New String() {"~|~"}, StringSplitOptions.None)
				Dim arrCutScore() As String = mstrPageCutScores.Split(New String() {"~|~"}, StringSplitOptions.None)
				Dim arrScoringMethod() As String = mstrPageScoringMethods.Split(New String() {"~|~"}, StringSplitOptions.None)

				Dim vUpperBound As Integer = arrKey.GetUpperBound(0)
				If vUpperBound > 0 Then
					Dim intInputCounter As Integer
					For intInputCounter = 0 To vUpperBound
						Curr_sb.Append("<input name=""Key")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrKey(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)

						Curr_sb.Append("<input name=""KeyWeight")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrKeyWeight(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)

						Curr_sb.Append("<input name=""MinScore")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrMinScore(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)

						Curr_sb.Append("<input name=""MaxScore")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrMaxScore(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)

						Curr_sb.Append("<input name=""CutScore")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrCutScore(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)

						Curr_sb.Append("<input name=""ScoringMethod")
						Curr_sb.Append(intInputCounter + 1)
						Curr_sb.Append(""" type=""hidden"" ")
						Curr_sb.Append(" value=""")
						Curr_sb.Append(arrScoringMethod(intInputCounter))
						Curr_sb.Append(""">")
						Curr_sb.Append(Utility.NewLine)
					Next
				Else
					Curr_sb.Append("<input name=""Key1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageKeys)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)

					Curr_sb.Append("<input name=""KeyWeight1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageKeyWeights)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)

					Curr_sb.Append("<input name=""MinScore1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageMinScores)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)

					Curr_sb.Append("<input name=""MaxScore1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageMaxScores)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)

					Curr_sb.Append("<input name=""CutScore1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageCutScores)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)

					Curr_sb.Append("<input name=""ScoringMethod1"" type=""hidden"" ")
					Curr_sb.Append(" value=""")
					Curr_sb.Append(mstrPageScoringMethods)
					Curr_sb.Append(""">")
					Curr_sb.Append(Utility.NewLine)
				End If

			End If

			' Add minimum selection to page
			Curr_sb.Append("<input name=""MinSelectionRequired"" type=""hidden"" ")
			' These carry the comma lists built during item processing, and MarkPage carries the
			' Boolean as "True" or "False".
			Curr_sb.Append(" value=""")
			Curr_sb.Append(mstrItemMinimumSelection)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

			' Add maximum selections to page
			Curr_sb.Append("<input name=""MaxSelectionAllowed"" type=""hidden"" ")
			Curr_sb.Append(" value=""")
			Curr_sb.Append(mstrItemMaximumAllowed)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

			' Add mark page status values
			Curr_sb.Append("<input name=""MarkPage"" type=""hidden"" ")
			Curr_sb.Append(" value=""")
			Curr_sb.Append(mblnMarkPage)
			Curr_sb.Append(""">")
			Curr_sb.Append(Utility.NewLine)

		ElseIf mudtPageCaller = EnumPageCaller.EnumBuildReview Then

			' Review pages fill the item-tracking inputs with the literal "Review" instead of page
			' data.
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""CurrentItems"" name=""CurrentItems"" type=""hidden"" value=""Review"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""CurrentIWItems"" name=""CurrentIWItems"" type=""hidden"" value=""Review"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""CurrentItemKeys"" name=""CurrentItemKeys"" type=""hidden"" value=""Review"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""Variables"" name=""Variables"" type=""hidden"" value="""">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""NavigationTime"" name=""NavigationTime"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""NavigationCMD"" name=""NavigationCMD"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""TimeToPageStart"" name=""TimeToPageStart"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
			Curr_sb.Append("<input id=""TimeToPageEnd"" name=""TimeToPageEnd"" type=""hidden"" value=""0"">")
			Curr_sb.Append(Utility.NewLine)
		End If
		'--- End Writing to the sb ---

		If (blnShowExhibitBar) Then
			' At position 0 on plain layouts, a tab container and a page tab titled from the
			' exhibit bar title are opened before the body. At position 1 the exhibits are placed
			' before the body.
			Select Case vExhibitPosition
				Case 0

					If (vDisplayInTabs = False AndAlso vDisplayInAccordion = False) Then
						Curr_sb.Append("<div id=""veltadorTabDiv"" class=""itdtab"">")
						Curr_sb.Append("<div id=""itdpagetab"" class=""itdtabtab"">")
						Curr_sb.Append("<h2>")
						Curr_sb.Append(strExhibitTitle)
						Curr_sb.Append("</h2>")
					End If

				Case 1

					Curr_sb.Append(strExhibits)

			End Select
		End If


		' Review and display pages use the single item's body. Item pages use the combined wrapped
		' markup of all items.
		Select Case mudtPageCaller
			Case EnumPageCaller.EnumBuildReview, EnumPageCaller.EnumBuildDisplay
				Curr_sb.Append(vMarkScript)
			Case EnumPageCaller.EnumBuildItem
				Curr_sb.Append(vbBuildWork.ToString)
		End Select

		If (blnShowExhibitBar) Then
			Select Case vExhibitPosition
				Case 0

					' This closes itdpagetab on plain layouts. The exhibit tabs then follow inside
					' veltadorTabDiv, and the close at 1215 ends veltadorTabDiv. On tab or accordion
					' layouts, that close ends the container opened at 155.
					If (vDisplayInTabs = False AndAlso vDisplayInAccordion = False) Then
						Curr_sb.Append("</div>")
					End If

					Curr_sb.Append(strExhibits)

					'done with the itdpagetab div
					Curr_sb.Append("</div>")

				' The exhibits already went before the body, so only the tab or accordion
				' container is closed here.
				Case 1

					If (vDisplayInTabs OrElse vDisplayInAccordion) Then
						Curr_sb.Append("</div>")
					End If

				' At position 2 the layout container is closed first, and the exhibits follow the
				' body.
				Case 2

					If (vDisplayInTabs OrElse vDisplayInAccordion) Then
						Curr_sb.Append("</div>")
					End If

					Curr_sb.Append(strExhibits)
			End Select
		ElseIf (vDisplayInTabs OrElse vDisplayInAccordion) Then
			' With no exhibit bar, this closes the tab or accordion container opened before the
			' items.
			Curr_sb.Append("</div>")
		End If

		'Add the group level page variables to the Calling sb
		Dim sbCurrent As StringBuilder = Curr_sb
		' sbCurrent is the same builder as Curr_sb. The lowercased copy is used only to find
		' positions, and the edits go into the real builder.
		Dim sSbCurrent As String = sbCurrent.ToString.ToLowerInvariant()
		Dim idx As Integer = 0

		' The search skips past the main VELTADOR-ITEM form opening and looks for a second "<form"
		' after it. The lowercased copy makes both this search and the "<formend>" search below
		' case-insensitive. If VELTADOR-ITEM is not found, IndexOf gives -1 and the search starts at
		' 22, so any "<form" in the page counts.
		iItCount = sSbCurrent.IndexOf("<form id=""veltador-item""", StringComparison.Ordinal)
		iItCount += 23
		iItCount = sSbCurrent.IndexOf("<form", iItCount, StringComparison.Ordinal)

		' Once a second form is found, every "<formend>" from that point on becomes "</form>" in
		' the real builder.
		If iItCount >= 0 Then
			' replace all other <formend> tags (in sections) with </form>
			While iItCount >= 0

				iItCount = sSbCurrent.IndexOf("<formend>", iItCount, StringComparison.Ordinal)

				If iItCount >= 0 Then
					' "<formend>" is 9 characters and "</form>" is 7, so each replacement moves
					' later text 2 to the left of its position in the unchanged copy. idx keeps
					' that offset: a second match at copy index 500 is edited at builder index
					' 498.
					sbCurrent.Remove(iItCount + idx, 9)
					sbCurrent.Insert(iItCount + idx, "</form>")

					idx -= 2
					iItCount += 9

				End If

			End While

		Else
			' If no form is found, tag the final </form>

			sbCurrent.Append(Utility.NewLine)
			' This is reached only when no second form exists. It closes VELTADOR-ITEM here. vFormEnd
			' is Nothing for display pages, so nothing is appended for them.
			sbCurrent.Append(vFormEnd)
			sbCurrent.Append(Utility.NewLine)

		End If

		' Reading passages end with an endpos marker div.
		If (Not Me.mstrItemType Is Nothing) AndAlso String.Compare(mstrItemType, "readingpassage", StringComparison.OrdinalIgnoreCase) = 0 Then
			sbCurrent.Append("<div id=""endpos"">&nbsp;</div>")
		End If

		sbCurrent.Append(BuildGenerate.GetHiddenItemElements())

		If (TestOptions And 72057594038452256) = 512 * 1024 Then
			sbCurrent.Append("</div>")
			sbCurrent.Append(Utility.NewLine)
		End If

		' Closes the question container and the right-hand case-study column opened before the
		' form.
		If xmlCaseStudy IsNot Nothing Then
			sbCurrent.Append("</div>")
			sbCurrent.Append(Utility.NewLine)
			sbCurrent.Append("</div>")
			sbCurrent.Append(Utility.NewLine)
		End If

		' The script block holds the sprite image script when there is one. If only an HTML5
		' multimedia tag triggered it, the script element is empty.
		If (msbSpriteImages.Length > 0) OrElse ((BuildGenerate IsNot Nothing) AndAlso (BuildGenerate.HasHtml5MultimediaTag)) Then
			sbCurrent.Append("<script>")
			sbCurrent.Append(Utility.NewLine)
			If (msbSpriteImages.Length > 0) Then
				sbCurrent.Append(msbSpriteImages.ToString())
				sbCurrent.Append(Utility.NewLine)
			End If
			sbCurrent.Append("</script>")
			sbCurrent.Append(Utility.NewLine)
		End If

		sbCurrent.Append("</body>")
		' The after-load script is placed just before the head closes. When zoom images exist,
		' their JavaScript array is written ahead of it.
		If ZoomImageCount = 0 Then
			sbCurrent.Replace("</head>", BuildGenerate.ScriptExecuteAfterPageLoad() + "</head>")
		Else
			sbCurrent.Replace("</head>", vbCrLf + "<script>" + vbCrLf + ZoomImageJavascriptArray.ToString + "</script>" + vbCrLf + BuildGenerate.ScriptExecuteAfterPageLoad() + "</head>")
			'Reset ZoomImageCount and ZoomImageJavascriptArray for the next processpage call
			ZoomImageCount = 0
			ZoomImageJavascriptArray = Nothing
		End If

		' For item pages outside preview, the load end time is recorded after the closing html
		' tag, pairing with the load start time set at the top of the head.
		sbCurrent.Append("</html>")
		sbCurrent.Append(Utility.NewLine)

		If (Not ItemPreviewMode) AndAlso (mudtPageCaller = EnumPageCaller.EnumBuildItem) Then
			sbCurrent.Append("<script>if(typeof veltador.loadEndTime != ""undefined"") veltador.loadEndTime = veltador.VELTADORGetTickTime();</script>")
			sbCurrent.Append(Utility.NewLine)
		End If
		' Marks that a full page has been produced. The include-items early return never sets
		' this.
		mblnProcessedPage = True

		' The finished page passes through ParsePageVariables before it is returned.
		Return ParsePageVariables(sbCurrent.ToString())

	End Function

#End Region

End Class
