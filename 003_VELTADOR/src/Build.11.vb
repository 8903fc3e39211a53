' Builds the header markup for a delivery page: one script block that declares the page, item,
' timing, review, navigation and tool variables the client script reads, returned as a single
' string. GetHeaderVariables first copies state from the navigator, its result XML and the current
' page into locals. It then walks the page's items once to build parallel client arrays, each with
' a placeholder at index 0 so that item j sits at index j. Along the way it writes back instance
' fields shared with the rest of Build: mlngCurrentItem, mstrScrollItemName, mblnMarkPage and the
' comma-separated minimum, maximum, required and group lists. The output therefore depends on
' mblnProcessedPage and mblnProcessedItems having been set by earlier processing. In item preview
' mode, further script links and preview scripts follow the closing script tag.
Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.Globalization

Imports BRIDATOR.Utilities
Imports VELTADOR.Storage

Partial Public Class Build

#Region " BuildItem Methods "

	''' <summary>
	''' Defines the values and stores them in a string; These are variables which should stay with the header
	''' </summary>
	''' <returns>String containing the header script</returns>
	Private Function GetHeaderVariables(Optional ByVal blnForceReviewHeaders As Boolean = False) As String
		' Returns the whole header markup as one string. blnForceReviewHeaders makes the block of
		' review-permission variables be written even when the current page is not a review page.
		' SINGLE_QUOTE wraps each entry of the client item type list.
		Const SINGLE_QUOTE As String = "'"

		Dim blnDisableNotes As Boolean
		Dim blnDisableHighlighting As Boolean

		Dim objItem As Item = Nothing
		Dim objFirstItem As Item = Nothing
		' objItem is reused as the loop variable in the later item loops. objItemSelect keeps the
		' item chosen for the page, because its retry count is still needed after those loops have
		' moved objItem on.
		Dim objItemSelect As Item = Nothing
		Dim colPageItems As Collection = Nothing
		Dim blnIsTimed As Boolean
		Dim strCurrentNumber As String = Nothing
		Dim strExitMessage As String = Nothing
		Dim sbReady As System.Text.StringBuilder = Nothing

		Dim blnIsReview As Boolean
		Dim blnReviewAllowed As Boolean
		Dim blnSolutionsAllowed As Boolean
		Dim blnMarkingAllowed As Boolean

		Dim strAnswerScore As String = Nothing

		' When used, these three arrays get one slot more than the page item count; slot 0 holds a
		' placeholder so the 1-based item position j indexes them directly.
		Dim astrItemMaximumAllowed() As String = Nothing
		Dim astrItemMinimumSelection() As String = Nothing
		Dim astrItemTypeList() As String = Nothing

		Dim strCurrentSection As String = Nothing

		Dim intPageTotal As Integer
		Dim intItemTotal As Integer = 0
		Dim intNewItemTotal As Integer = 0

		' j is the 1-based position of the item being processed in the main item loop.
		' intWhenReview stays zero for display and score report item types.
		Dim intTotalItems, j, intWhenReview As Integer

		Dim lngProgramID As Long = 0
		Dim lngResultID As Long = 0

		Dim intAdjustedSeq As Integer
		Dim intAdjustedOverallSeq As Integer

		Dim strScenarioSequence As String = Nothing
		Dim sEffectiveUIType As String = Nothing
		Dim blnExcludeFromParentTiming As Boolean
		Dim blnResultComplete As Boolean
		Dim blnReviewed As Boolean

		' Timing values copied from the navigator and emitted unchanged as vVisitTime,
		' vMaxTimeAllowed, vMaxTime, vMinTime and vMaxOverallTimeAllowed.
		Dim intVisitTime, intTimeRemaining, intTotalTime, intMinTime, intOverallTimeRemaining As Integer

		Dim strTestName As String = Nothing
		Dim strExamTitle As String = Nothing
		Dim blnSkippedItemsExist As Boolean
		Dim strTimeOutMessage As String = Nothing
		Dim strSectionDescription As String = Nothing
		Dim intRequired As Integer
		Dim blnAllowPrevious As Boolean
		Dim blnContinuousPlay As Boolean
		Dim blnScoreDialog As Boolean
		Dim strTargetNext As String = Nothing
		Dim strTargetPrev As String = Nothing
		Dim blnTutorialItem As Boolean
		Dim blnSurveyItem As Boolean

		Dim strCurItemID As String = Nothing
		Dim strIWItemDescription As String = Nothing
		Dim strCurItemKey As String = Nothing
		Dim strCurItemType As String = Nothing
		Dim strSectionSequence As String = Nothing
		Dim strPassageName As String = Nothing

		Dim blnIsMatching As Boolean
		Dim blnConfirmAnswer As Boolean
		Dim blnItemReadOnly As Boolean
		Dim blnDisableReviewQTools As Boolean
		Dim blnContainsHotSpots As Boolean

		Dim sbHotSpots As System.Text.StringBuilder = Nothing
		Dim sbClickRegions As System.Text.StringBuilder = Nothing
		Dim sbCurrentPoints As System.Text.StringBuilder = Nothing
		Dim sbClickPoints As System.Text.StringBuilder = Nothing
		Dim sbItemIds As System.Text.StringBuilder = Nothing
		Dim sbItemIdsWithQuote As System.Text.StringBuilder = Nothing
		Dim sbItemLanguageFormats As System.Text.StringBuilder = Nothing
		Dim sbItemClassifications As System.Text.StringBuilder = Nothing

		' Hold the delivery options and overrides as decimal strings, a masked part and a shifted
		' part, emitted later as the four vDelivery variables.
		Dim strTestOpts, strTestOptionsLo, strTestOverrides, strTestOverridesLo As String

		Dim blnIsReviewMode As Boolean
		Dim intReviewStatus, intReviewTotal, intReviewComplete As Integer

		Dim lngPrevTimeSpent As Long = 0
		Dim blnIsReviewGroupForItems As Boolean = False
		Dim blnProcessAnswers As Boolean = False
		Dim blnReviewGroupForItems As Boolean = False
		Dim blnDisplayInTabs As Boolean = False
		Dim blnDisplayInAccordion As Boolean = False
		Dim xmlTestElement As System.Xml.XmlElement = Nothing
		Dim sbReviewGroupForItems As System.Text.StringBuilder = Nothing

		Dim enumReviewMode As Navigator.ReviewNavigationModes

		Dim enabledTools As Long = 0
		Dim configTools As Long = 0

		Dim blnIsAnswerLock As Boolean = False
		Dim intAnswerLockCount As Integer = 0
		Dim intALLastIndex As Integer = 0

		Dim blnHasInputNumber As Boolean = False
		Dim blnComment As Boolean = False
		Dim blnPreviousIsReview As Boolean = False
		Dim xmlNewAdaptiveSelection As System.Xml.XmlElement = Nothing

		Dim intOverallTotalItems As Integer = 0
		Dim intNumFormQuestionsComplete As Integer = 0
		Dim intNumFormQuestionsVisited As Integer = 0
		Dim intTotalFormQuestions As Integer = 0
		Dim lngFormID As Long = 0
		' The default of -1 comes back when the TimingEnabled attribute is absent; only an
		' explicit 0 makes vIsTimingAllowed false.
		Dim intTimingEnabled As Integer = -1

		Dim strArticleDescription As String = String.Empty
		Dim strArticleURL As String = String.Empty
		Dim strFormSetID As String = String.Empty
		Dim strQSurveyAnswers As String = String.Empty
		Dim astrTDConfiguration() As String = Nothing
		Dim intRetryCount As Integer = 0

		' Starts empty and is replaced by an array opener only when retries are configured and the
		' page is read-only; in every other case it is never written out.
		Dim sbAttScript As New System.Text.StringBuilder

		Dim xmlClassificationData As System.Xml.XmlDocument
		Dim objCurrentPage As Page
		Dim strCurrentItemClassification As String
		Dim intItemNewAttempts As Integer
		Dim intGroupIndex As Integer

		sbReady = New System.Text.StringBuilder

		Dim objNavigator As Navigator = Me.mobjNavigator

		'/////////////////////////////////////////////////
		'  Set Local Variables with Global Values
		'/////////////////////////////////////////////////
		With objNavigator
			blnResultComplete = .IsComplete
			blnComment = .CommentMode
			enabledTools = .EnabledTools
			configTools = .ConfigurableTools
			blnIsTimed = .IsTimed

			' PreviousIsReview counts as set only when the root attribute is exactly "1"; a
			' missing attribute falls back to "0".
			blnPreviousIsReview = VELTADORUtility.GetAttributeValue(.ResultXml.DocumentElement, "PreviousIsReview", "0").Equals("1", StringComparison.Ordinal)
			' TD is pipe-separated and only element 4 is read later, for post-question timing. A
			' missing attribute yields a one-element array, which the later length check rejects.
			astrTDConfiguration = VELTADORUtility.GetAttributeValue(.ResultXml.DocumentElement, "TD", "").Split("|".ToCharArray())
			' OverallLastSeq is read from the Group under Props that has no Parent attribute,
			' defaulting to "0". The value becomes vOverallTotalItems.
			intOverallTotalItems = Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(.ResultXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), System.Xml.XmlElement), "OverallLastSeq", "0"))

			enumReviewMode = .CurrentMode
			' Any navigation mode other than reviewNone counts as review mode, for the item
			' selection below and for vInReviewMode.
			blnIsReviewMode = enumReviewMode <> Navigator.ReviewNavigationModes.reviewNone

			blnReviewed = .Reviewed
			blnProcessAnswers = .IsNewAdaptiveSelection
			xmlNewAdaptiveSelection = .NewAdaptiveSelection
			blnReviewGroupForItems = .ShowReviewGroupItems
			' The review-group list must be rebuilt either when the navigator reports a new review
			' group, or when group display is on while in any review mode.
			blnIsReviewGroupForItems = .IsNewReviewGroupForItems OrElse (blnReviewGroupForItems AndAlso blnIsReviewMode)

			intTimeRemaining = .TimeRemaining
			intMinTime = .MinTime
			intTotalTime = .MaxTime
			intOverallTimeRemaining = .OverallTimeRemaining
			strTestName = .UserName
			strExamTitle = .ExamDescription

			Dim enabledOpts = .TestOptions
			Dim enabledOverrides = .TestOverrides
			' Each 64-bit value is split in two: the value ANDed with the constant, and the value
			' shifted right by 32 bits. Both parts are written to the page as quoted strings.
			strTestOpts = (enabledOpts And 4503599627370495).ToString
			strTestOverrides = (enabledOverrides And 4503599627370495).ToString
			strTestOptionsLo = (enabledOpts >> 32).ToString
			strTestOverridesLo = (enabledOverrides >> 32).ToString

			lngFormID = .FormID

			intRetryCount = .RetryCount
			' The three counters are handed to GetFormStatistics; their values are later emitted
			' as vTotalQuestions, vNumComplete and vNumQuestionsVisited.
			.GetFormStatistics(intTotalFormQuestions, intNumFormQuestionsComplete, intNumFormQuestionsVisited)
			With .ResultXml
				' DA holds 0 or 1 as text. When it is set, the highlighting and notes flags stay
				' False, and vDisableHighlights and vDisableNotes are not written at all.
				blnDisableReviewQTools = Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(.DocumentElement, "DA", "0")))

				If Not blnDisableReviewQTools Then
					' Highlighting is off if DH is set, or if tool bit 4 is configurable but not
					' enabled. For example, configTools 12 and enabledTools 8 disables
					' highlighting, because bit 4 is configurable and clear. Notes stay on,
					' because bit 8 is enabled.
					blnDisableHighlighting = Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(.DocumentElement, "DH", "0"))) OrElse
						((configTools And 4) = 4 AndAlso (enabledTools And 4) = 0)
					blnDisableNotes = Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(.DocumentElement, "DN", "0"))) OrElse
						((configTools And 8) = 8 AndAlso (enabledTools And 8) = 0)
				End If

				intTimingEnabled = Convert.ToInt32(VELTADORUtility.GetAttributeValue(.DocumentElement, "TimingEnabled", "-1"))
			End With

			lngProgramID = .ProgramID
			lngResultID = .ResultID
		End With  'objNavigator
		'/////////////////////////////////////////////////

		'////////////////////////////////////////////////
		With mobjNavigator.CurrentPage
			' The page is read-only if this Build was forced read-only, if the page itself is
			' read-only, or if the navigator is in read-only review test mode. This one flag
			' drives vReadOnlyMode, the attempts array and the retry variables.
			blnItemReadOnly = Me.mblnSetToReadOnly OrElse .IsReadOnly OrElse mobjNavigator.TestMode = Navigator.EnumTestMode.etmReadOnlyReview

			intVisitTime = .VisitTime
			colPageItems = .Items
			blnDisplayInTabs = .DisplayInTabs
			blnDisplayInAccordion = .DisplayInAccordion

			strArticleDescription = .ArticleDescription
			strArticleURL = .ArticleURL
			strFormSetID = .FormSetID

			' The mark state is restored from the page's saved marking type only on the first
			' processing of the page. The item loop may then clear it again.
			If Not Me.mblnProcessedPage Then
				'11/29/05 mblnMarkPage must be set to true from the page's saved setting.
				Select Case .MarkType
					Case Page.EnumMarkType.emtUserMarking, Page.EnumMarkType.emtUserMarkingFixedMode
						Me.mblnMarkPage = True
				End Select
			End If

			' Collection indexes here are 1-based, and the first item is read unconditionally, so
			' the page must hold at least one item.
			objFirstItem = colPageItems.Item(1)
			intPageTotal = colPageItems.Count
			' On a page with several items, the second item supplies the sequence numbers, the
			' CountMe flag, the matrix check, the QSurvey answers and the retry count. A
			' single-item page uses its only item. objFirstItem still supplies the section,
			' identity and tutorial/survey flags.
			If intPageTotal > 1 Then
				objItem = colPageItems.Item(2)
			Else
				objItem = objFirstItem
			End If

			objItemSelect = objItem

			intAdjustedSeq = objItem.Sequence
			intAdjustedOverallSeq = objItem.OverallSequence

			' CountMe is text parsed as an integer; any nonzero value means the item counts.
			Dim blnCountMe As Boolean = Convert.ToBoolean(Convert.ToInt32(objItem.CountMe))
			blnIsMatching = objItem.ObjectType = Item.EnumITSItem.matrix

			strQSurveyAnswers = objItem.QSurveyAnswers
			strPassageName = .PassageName
			blnIsReview = .IsReview

			' Hotspot arrays are only built for pages that are not review pages.
			blnContainsHotSpots = Not blnIsReview AndAlso .ContainsHotspots

			blnExcludeFromParentTiming = .ExcludeFromParentTiming
			sEffectiveUIType = .UIType
			blnSkippedItemsExist = .SkippedItemsExist
			strTimeOutMessage = .TimeOutMessage
			strSectionDescription = .SectionDescription
			intRequired = .RequiredEnum
			blnAllowPrevious = .AllowPrevious
			blnContinuousPlay = .ContinuousPlay
			blnScoreDialog = .ScoreDialog
			strTargetNext = .TargetNext
			strTargetPrev = .TargetPrev
			blnConfirmAnswer = .ConfirmAnswer

			' Answer locking is ignored on review pages. When it is active, the last lock index is
			' simply the page's item count.
			blnIsAnswerLock = Not blnIsReview AndAlso .IsAnswerLock
			If blnIsAnswerLock Then
				intAnswerLockCount = .AnswerLockCount
				intALLastIndex = .Items.Count
			End If

			'////////////////////////////////////////////////
			'   Resume any Review Process
			'////////////////////////////////////////////////
			intReviewTotal = .ReviewTotal
			intReviewComplete = .ReviewComplete
			intReviewStatus = .ReviewStatus

			'///////////////////////////////////////////////////
			'   Building the ReviewGroupItems variable
			'///////////////////////////////////////////////////
			If blnReviewGroupForItems Then
				sbReviewGroupForItems = New System.Text.StringBuilder
			End If

			' Display and score report item types never allow solutions, review or marking,
			' whatever the page says.
			If (String.Compare(Me.mstrItemType, "display", StringComparison.OrdinalIgnoreCase) = 0 OrElse
					String.Compare(Me.mstrItemType, "scorereport", StringComparison.OrdinalIgnoreCase) = 0) Then
				blnSolutionsAllowed = False
				blnReviewAllowed = False
				blnMarkingAllowed = False
				intWhenReview = Nothing
			Else
				blnSolutionsAllowed = .AllowSolution
				blnReviewAllowed = .AllowReview
				intWhenReview = .WhenReview
				' Marking is never offered on a review page, even when the page allows marking.
				blnMarkingAllowed = Not .IsReview AndAlso .AllowMarking
			End If
			intTotalItems = Convert.ToInt32(.ItemTotalNumber)
			' The page number computed here is emitted as vQuestionNumber.
			strCurrentNumber = Me.GetPageNumber()

			'12/29/2009 - fix for mixed mc options and custom instructions
			If blnCountMe Then

				If blnReviewGroupForItems Then
					' Each counted item adds one VELTADORUpdateReviewGroupItem call with its item
					' ID, a status, its marked flag, its visit count and its key. Status rules:
					' complete gives Answered; otherwise a non-empty answer gives Partial;
					' otherwise Unanswered. These calls are placed at the end of the
					' VELTADORElementInitReviewGroupItems function emitted later.
					For Each objItem In colPageItems
						If Convert.ToBoolean(Convert.ToInt32(objItem.CountMe)) Then
							sbReviewGroupForItems.Append("veltador.VELTADORUpdateReviewGroupItem('")
							sbReviewGroupForItems.Append(HttpUtility.JavaScriptStringEncode(objItem.ItemID))
							sbReviewGroupForItems.Append("','")
							If objItem.IsComplete Then
								sbReviewGroupForItems.Append("Answered")
							Else
								If Not String.IsNullOrEmpty(objItem.Answer) Then
									sbReviewGroupForItems.Append("Partial")
								Else
									sbReviewGroupForItems.Append("Unanswered")
								End If
							End If
							sbReviewGroupForItems.Append("',")
							sbReviewGroupForItems.Append(objItem.IsMarked.ToString.ToLowerInvariant())
							sbReviewGroupForItems.Append(",")
							'we have to add one to the number of visits since this is done Before the visit is counted.
							sbReviewGroupForItems.Append(objItem.NumVisits + 1)
							sbReviewGroupForItems.Append(",")
							sbReviewGroupForItems.Append(objItem.ID)
							sbReviewGroupForItems.Append(");")
							sbReviewGroupForItems.Append(Utility.NewLine())
						End If
					Next
				End If
			End If
		End With  'CurrentPage

		' The first item's identity feeds vItemName, vItemDescription, vPublishingKey and
		' vItemType, plus the section and scenario sequence variables.
		With objFirstItem
			blnTutorialItem = .IsTutorialItem()
			blnSurveyItem = .IsSurveyItem()
			strCurrentSection = .OptionalSectionName
			strSectionSequence = .SectionSequence
			strScenarioSequence = .ScenarioSequence
			strCurItemID = .ItemID
			strIWItemDescription = .IWItemDescription
			strCurItemKey = .ID.ToString()
			strCurItemType = .ItemType
			' The review group element is only read when group display is on, because only the
			' function built under that flag uses it.
			If blnReviewGroupForItems Then
				xmlTestElement = .ReviewGroupForItems
			End If
		End With

		With sbReady
			' When HasLITA is "1", PanelWindow.js is loaded ahead of the script block, honouring
			' IgnoreCache.
			If VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "HasLITA", "0").Equals("1", StringComparison.InvariantCulture) Then
				.Append(Utility.CreateDynamicScriptTag("scripts/PanelWindow.js", Me.IgnoreCache))
				.Append(Utility.NewLine())
			End If
			.Append("<script>")
			.Append(Utility.NewLine())

			' The generic top script and msbHeaderScript come before every variable declaration
			' written below.
			.Append(GetGenericVELTADORTopScript())

			'/////////////////////////////////////////////////////////////////////
			' Note: GenericScript not depicted below (but included in generation)
			.Append(Me.msbHeaderScript)
			'/////////////////////////////////////////////////////////////////////

			.Append("var vIsTimingAllowed = ")
			' Only an explicit 0 disables timing; the absent-attribute default of -1 counts as
			' allowed.
			If intTimingEnabled = 0 Then
				.Append("false;")
			Else
				.Append("true;")
			End If
			.Append(Utility.NewLine())

			' Only result variables flagged Send=1 are written. Removing the flag changes the
			' result XML, so once that change is kept the same query no longer selects them. Keys
			' are JavaScript-escaped; values are URI-encoded here and decoded on the client.
			Dim nodeList As XmlNodeList = mobjNavigator.ResultXml.DocumentElement.SelectNodes("Variables/Variable[@Send=1]")
			For Each node As XmlElement In nodeList
				node.RemoveAttribute("Send")
				Dim key As String = VELTADORUtility.GetAttributeValue(node, "Key", "")
				Dim value As String = VELTADORUtility.GetAttributeValue(node, "Value", "")
				.Append($"veltador.veltadorVariables[""{HttpUtility.JavaScriptStringEncode(key)}""] = decodeURIComponent(""{Utility.EncodeURIComponent(value)}"");{Utility.NewLine}")
			Next
			.Append($"var vConfigurableTools = {mobjNavigator.ConfigurableTools};{Utility.NewLine()}")
			.Append($"var vEnabledTools = {mobjNavigator.EnabledTools};{Utility.NewLine()}")

			' Preview mode declares an annotation data array, the highlight-persistence flag, the
			' test and template names, the preview and review flags, and the save counter script.
			' Outside preview, only the two flags are written, both false.
			If ItemPreviewMode Then
				.Append("var veltadorANData = new Array();")
				.Append(Utility.NewLine())
				If mobjNavigator.DisablePersistingHighlighting Then
					.Append("var vSaveHL=false;")
					.Append(Utility.NewLine())
				Else
					.Append("var vSaveHL=true;")
					.Append(Utility.NewLine())
				End If
				.Append("var vTestName = '")
				.Append(HttpUtility.JavaScriptStringEncode(mobjNavigator.TestName))
				.Append("';")
				.Append(Utility.NewLine())
				.Append("var vTemplateName = '")
				.Append(HttpUtility.JavaScriptStringEncode(mobjNavigator.TemplateName))
				.Append("';")
				.Append(Utility.NewLine())

				.Append("var vItemPreview = true;")
				.Append(Utility.NewLine())

				If ItemReviewMode Then
					.Append("var vItemReview = true;")
					.Append(Utility.NewLine())
				Else
					.Append("var vItemReview = false;")
					.Append(Utility.NewLine())
				End If

				.Append(GetSaveCounterScript())

			Else
				.Append("var vItemPreview = false;")
				.Append(Utility.NewLine())

				.Append("var vItemReview = false;")
				.Append(Utility.NewLine())
			End If

			' vLinkedToSection carries mstrLinkedSection, escaped as a JavaScript string.
			.Append($"var vLinkedToSection = ""{HttpUtility.JavaScriptStringEncode(Me.mstrLinkedSection)}"";{Utility.NewLine()}")

			' The emitted function first optionally reinitialises and reloads the full group list,
			' then runs the per-item update calls collected earlier.
			If blnReviewGroupForItems Then
				.Append("function VELTADORElementInitReviewGroupItems() {")
				.Append(Utility.NewLine())
				'Review group is not giving skip warning
				If blnIsReviewGroupForItems OrElse blnProcessAnswers Then
					If (Not (xmlTestElement Is Nothing)) Then
						objCurrentPage = Nothing
						' A temporary Page is built over the navigator's result XML. Its test
						' element is resolved either from the review-group element or from the new
						' adaptive selection, and its Items collection supplies the complete group
						' list.
						objCurrentPage = New Page()
						objCurrentPage.WeakNavigator = New WeakReference(mobjNavigator)
						objCurrentPage.XMLResult = mobjNavigator.ResultXml
						If blnIsReviewGroupForItems Then
							objCurrentPage.XMLTestElement = VELTADORUtility.GetTestElement(xmlTestElement, mobjNavigator.TestXml, True)
						Else
							objCurrentPage.XMLTestElement = VELTADORUtility.GetTestElement(xmlNewAdaptiveSelection, mobjNavigator.TestXml, True)
						End If
						Dim objCol As Collection = objCurrentPage.Items
						If objCol.Count > 0 Then
							' The adaptive-selection path adds items without calling
							' VELTADORInitializeReviewGroupItems first.
							If blnIsReviewGroupForItems Then
								.Append("veltador.VELTADORInitializeReviewGroupItems(true);")
								.Append(Utility.NewLine())
							End If
							' Add calls pass the raw NumVisits and the item's sequence, unlike the
							' update calls built earlier, which add one to the visit count. The
							' item ID is URI-encoded and decoded on the client.
							For Each objItem In objCol
								If Convert.ToBoolean(Convert.ToInt32(objItem.CountMe)) Then
									.Append("veltador.VELTADORAddReviewGroupItem(decodeURIComponent('")
									.Append(Utility.EncodeURIComponent(objItem.ItemID))
									.Append("'),'")
									If objItem.IsComplete Then
										.Append("Answered")
									Else
										If Not String.IsNullOrEmpty(objItem.Answer) Then
											.Append("Partial")
										Else
											.Append("Unanswered")
										End If

									End If
									.Append("',")
									.Append(objItem.IsMarked.ToString.ToLowerInvariant())
									.Append(",")
									.Append(objItem.NumVisits)
									.Append(",")
									.Append(objItem.Sequence)
									.Append(",")
									.Append(objItem.ID)
									.Append(");")
									.Append(Utility.NewLine())
								End If
							Next
						Else
							' An empty group is reinitialised with false only on the review-group
							' path; the adaptive path emits nothing.
							If blnIsReviewGroupForItems Then
								.Append("veltador.VELTADORInitializeReviewGroupItems(false);")
								.Append(Utility.NewLine())
							End If
						End If
					Else
						' Without a review group element, the client group is always reinitialised
						' with false.
						.Append("veltador.VELTADORInitializeReviewGroupItems(false);")
						.Append(Utility.NewLine())
					End If

				End If

				' sbReviewGroupForItems was created under the same flag that guards this block, so
				' it is never Nothing here.
				.Append(sbReviewGroupForItems.ToString)
				.Append("}")
				.Append(Utility.NewLine())
			End If

			' True when the minimum-selection and answer-required lists already exist from earlier
			' processing of this Build.
			Dim blnItemMinimumSelection As Boolean =
			((Not String.IsNullOrEmpty(Me.mstrItemMinimumSelection)) AndAlso (Not String.IsNullOrEmpty(Me.mstrItemAnswerRequired)))
			' True when the page or its items have not been processed yet. In that case the comma
			' lists are cleared below and rebuilt inside the item loop.
			Dim blnSetMinimumAnswerSelectionData As Boolean = (Not (Me.mblnProcessedPage) OrElse Not (Me.mblnProcessedItems))
			If blnItemMinimumSelection OrElse blnSetMinimumAnswerSelectionData Then
				' ReDim with the item count gives Count+1 slots; three items give indexes 0 to 3.
				ReDim astrItemMinimumSelection(colPageItems.Count)
				ReDim astrItemMaximumAllowed(colPageItems.Count)
				ReDim astrItemTypeList(colPageItems.Count)
			End If

			If blnSetMinimumAnswerSelectionData Then
				Me.mstrItemMinimumSelection = ""
				Me.mstrItemMaximumAllowed = ""
				Me.mstrItemAnswerRequired = ""
				Me.mstrItemNumGroups = ""
			End If

			If blnContainsHotSpots Then
				' Each hotspot array opens with null so that entry j lines up with item j.
				sbClickRegions = New StringBuilder("var vClickRegions = new Array(null")
				sbClickPoints = New StringBuilder("var vClickPoints = new Array(null")
				sbCurrentPoints = New StringBuilder("var vCurrentPoints = new Array(null")
				sbHotSpots = New StringBuilder("var vHotSpots = new Array(null")
			End If

			If blnItemMinimumSelection OrElse blnSetMinimumAnswerSelectionData Then
				astrItemMinimumSelection(0) = "0"
				astrItemMaximumAllowed(0) = "0"
				astrItemTypeList(0) = SINGLE_QUOTE & "0" & SINGLE_QUOTE
			End If

			If intRetryCount > 0 Then
				If blnItemReadOnly Then
					sbAttScript = New StringBuilder("var vAttempts = new Array(null")
				End If
			End If
			' vItemIds opens with an empty entry at index 0. sbItemIdsWithQuote collects the bare
			' ItemIDs, comma-joined, for the comments query.
			sbItemIds = New StringBuilder("var vItemIds = new Array(''")
			sbItemIdsWithQuote = New StringBuilder()
			sbItemLanguageFormats = New StringBuilder("var vAllowedLanguageFormats = new Array(''")
			sbItemClassifications = New StringBuilder("var vItemClassifications = new Array(null")
			j = 0 'Script written here starts with the array element 1 
			' Resetting the current item to 0 lets the selection logic in the loop take the first
			' matching item.
			mlngCurrentItem = 0
			' The classification XML is loaded once and reused for every item's descriptions.
			xmlClassificationData = Utility.GetClassificationsXml(mobjStorage, mobjNavigator.TestURID, Me.ProgramID, Me.Language)


			Dim intMinHeight As Integer = 0
			Dim intMinWidth As Integer = 0
			Dim blnNotTouch As Boolean = False

			For Each objItem In colPageItems
				j += 1
				' The sum of the items' visit times becomes vPreviousTimeSpent.
				lngPrevTimeSpent += Convert.ToInt64(objItem.VisitTime)

				Dim intItemMinHeight As Integer = objItem.MinHeight
				Dim intItemMinWidth As Integer = objItem.MinWidth

				' The page's minimum size is the largest minimum height and width of any item.
				' NotTouch becomes true if any item sets it.
				If intItemMinHeight > intMinHeight Then
					intMinHeight = intItemMinHeight
				End If
				If intItemMinWidth > intMinWidth Then
					intMinWidth = intItemMinWidth
				End If
				blnNotTouch = blnNotTouch OrElse objItem.NotTouch

				' Totals count only items whose CountMe is exactly "1". intNewItemTotal also
				' leaves out survey and tutorial items; the two totals size the sequence ranges
				' emitted later.
				If objItem.CountMe.Equals("1", StringComparison.Ordinal) Then
					intItemTotal += 1
					If Not objItem.IsSurveyItem AndAlso Not objItem.IsTutorialItem Then
						intNewItemTotal += 1
					End If
				End If

				' Numeric input items on non-review pages get the union of their allowed formats
				' and the page languages, without duplicates and with the item's own entries
				' first. For example, "a,b" with "b,c" gives "a,b,c". Every other item gets an
				' empty entry so indexes stay aligned.
				If Not blnIsReview AndAlso (objItem.ItemType = "InputNumber" OrElse objItem.ItemType = "InputFraction") Then
					blnHasInputNumber = True
					sbItemLanguageFormats.Append(",'")
					sbItemLanguageFormats.Append(String.Join(",", objItem.AllowedLanguageFormats.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Union(Me.Language.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)).ToArray()))
					sbItemLanguageFormats.Append("'")
				Else
					sbItemLanguageFormats.Append(",''")
				End If

				' For a read-only page with retries, each item gets a nested array of its stored
				' attempts, matched by the item key in Attempts/Item.
				If intRetryCount > 0 Then
					If blnItemReadOnly Then
						sbAttScript.Append(",new Array(")
						Dim nList As XmlNodeList = mobjNavigator.ResultXml.DocumentElement.SelectNodes(String.Format("Attempts/Item[@Key=""{0}""]", objItem.ID))
						Dim strSeparator As String = ""

						For Each nItem As XmlElement In nList
							Dim strCorrect As String = "false"

							If VELTADORUtility.GetAttributeValue(nItem, "AttemptCorrect", "0").Equals("1") Then
								strCorrect = "true"
							End If
							' Each attempt becomes an object holding the attempt number (default
							' "1"), the URI-encoded answer and a correct flag. The flag is true
							' only when AttemptCorrect is "1". strSeparator puts commas between
							' objects but not before the first one.
							sbAttScript.AppendFormat("{0}{{attempt:Number(""{1}""), answer:decodeURIComponent(""{2}""), correct:{3}}}", _
								strSeparator, HttpUtility.JavaScriptStringEncode(VELTADORUtility.GetAttributeValue(nItem, "Attempt", "1")), PublicUtility.JavascriptEncodeURIComponent(VELTADORUtility.GetAttributeValue(nItem, "ans", "")), strCorrect)
							strSeparator = ","
						Next
						sbAttScript.Append(")")
						sbAttScript.Append(Utility.NewLine)
					End If
				End If

				sbItemIds.Append(",'")
				sbItemIds.Append(HttpUtility.JavaScriptStringEncode(objItem.ItemID))
				sbItemIds.Append("'")

				If sbItemIdsWithQuote.Length > 0 Then
					sbItemIdsWithQuote.Append(",")
				End If
				sbItemIdsWithQuote.Append(objItem.ItemID)

				' The Classifications attribute is semicolon-separated. Each entry is parsed by
				' ItemClassification into a name, values and index codes. Items without
				' classifications emit null at their index.
				strCurrentItemClassification = VELTADORUtility.GetAttributeValue(objItem.ItemElement, "Classifications", "")
				If Not String.IsNullOrEmpty(strCurrentItemClassification) Then
					Dim aryClassifications As String() = strCurrentItemClassification.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
					sbItemClassifications.Append(", new Array(")
					Dim blnSeparator As Boolean = False
					For Each strClassName As String In aryClassifications
						Dim objClass As ItemClassification
						objClass = New ItemClassification(strClassName)
						If blnSeparator Then
							sbItemClassifications.Append(",")
						Else
							blnSeparator = True
						End If
						sbItemClassifications.Append("{name: decodeURIComponent(""")
						sbItemClassifications.Append(PublicUtility.JavascriptEncodeURIComponent(objClass.Name))
						sbItemClassifications.Append("""), description: decodeURIComponent(""")


						sbItemClassifications.Append(PublicUtility.JavascriptEncodeURIComponent(Utility.GetClassificationDescription(xmlClassificationData, objClass.Name)))
						sbItemClassifications.Append("""), values: new Array(")
						Dim blnInnerSeparator As Boolean = False
						For Each classVal As String In objClass.Values
							If blnInnerSeparator Then
								sbItemClassifications.Append(",")
							Else
								blnInnerSeparator = True
							End If
							sbItemClassifications.Append("decodeURIComponent(""")
							sbItemClassifications.Append(PublicUtility.JavascriptEncodeURIComponent(classVal))
							sbItemClassifications.Append(""")")
						Next
						blnInnerSeparator = False
						sbItemClassifications.Append("), codes: new Array(")
						' Each code object repeats the index code text as its description.
						For Each strIndexCode As String In objClass.IndexCodes

							If blnInnerSeparator Then
								sbItemClassifications.Append(",")
							Else
								blnInnerSeparator = True
							End If
							sbItemClassifications.Append("{ code:decodeURIComponent(""")
							sbItemClassifications.Append(PublicUtility.JavascriptEncodeURIComponent(strIndexCode))
							sbItemClassifications.Append("""), description:decodeURIComponent(""")
							sbItemClassifications.Append(PublicUtility.JavascriptEncodeURIComponent(strIndexCode))

							sbItemClassifications.Append(""")}")
						Next
						sbItemClassifications.Append(")}")
					Next

					sbItemClassifications.Append(")")
				Else
					sbItemClassifications.Append(", null")
				End If

				' PointClick items get empty arrays and a click record with zero points; other
				' items get null so that indexes stay aligned.
				If blnContainsHotSpots Then
					If objItem.ItemType.Equals("PointClick", StringComparison.Ordinal) Then
						sbClickRegions.Append(",new Array()")
						sbClickPoints.Append(",{ totalPoints:0, indicator:null }")
						sbCurrentPoints.Append(",new Array()")
						sbHotSpots.Append(",new Array()")
					Else
						sbClickRegions.Append(",null")
						sbClickPoints.Append(",null")
						sbCurrentPoints.Append(",null")
						sbHotSpots.Append(",null")
					End If

				End If

				'Changing lngcurrentitem number to correspond to the question being viewed, not always simply the j loop incrementor
				If mlngCurrentItem = 0 AndAlso Not blnIsReview AndAlso intPageTotal > 1 AndAlso _
					(objItem.ObjectType = Item.EnumITSItem.matrix OrElse ((blnDisplayInTabs OrElse blnDisplayInAccordion) AndAlso enumReviewMode = Navigator.ReviewNavigationModes.reviewNone)) Then
					' This runs only while no current item has been chosen, on a non-review page
					' with several items, where the item is a matrix or the page uses tabs or
					' accordion outside review mode. Under answer lock, the first item with a lock
					' sequence of at least 1 that is either writable or at its final lock step
					' becomes the current item.
					If blnIsAnswerLock Then
						'This is where we get the current item for the Answer Lock Test, resume from last saved lock.
						If objItem.AnswerLockSequence >= 1 AndAlso (Not objItem.IsReadOnly OrElse objItem.AnswerLockSequence = objItem.AnswerLockCount) Then
							mlngCurrentItem = j
						End If
					Else
						' In review modes, the first visible item meeting the mode's test becomes
						' the current item and the scroll target. The marked-for-comment mode only
						' sets the scroll target, so the current item stays 0 and each later match
						' overwrites the target; the last match wins.
						Select Case enumReviewMode
							Case Navigator.ReviewNavigationModes.reviewMarked
								If objItem.IsMarked AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If
							Case Navigator.ReviewNavigationModes.reviewMarkedForComment
								If objItem.IsMarkedForComment AndAlso objItem.IsVisible Then
									Me.mstrScrollItemName = objItem.ItemID
								End If
							Case Navigator.ReviewNavigationModes.reviewIncomplete
								If Not objItem.IsComplete AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If
							Case Navigator.ReviewNavigationModes.reviewIncorrect
								If Not objItem.IsCorrect AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If
							Case Navigator.ReviewNavigationModes.reviewCorrect
								If objItem.IsCorrect AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If

							Case Navigator.ReviewNavigationModes.reviewComplete
								If objItem.IsComplete AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If
							Case Navigator.ReviewNavigationModes.reviewMarkedAndCorrect
								If objItem.IsCorrect AndAlso objItem.IsMarked AndAlso objItem.IsVisible Then
									mlngCurrentItem = j
									Me.mstrScrollItemName = objItem.ItemID
								End If
							' Outside the listed modes, the item whose key equals GoToItemID
							' becomes current. Without a GoToItemID, the first visible item does.
							Case Else
								If Not String.IsNullOrEmpty(GoToItemID) Then
									If GoToItemID.Equals(objItem.ID.ToString, System.StringComparison.Ordinal) Then
										Me.mstrScrollItemName = objItem.ItemID
										mlngCurrentItem = j
									End If
								Else
									If String.IsNullOrEmpty(GoToItemID) AndAlso mlngCurrentItem = 0 AndAlso objItem.IsVisible Then
										mlngCurrentItem = j
									End If
								End If
						End Select
					End If

				End If

				' The lists grow comma-separated in item order and are later emitted after a
				' leading 0. For example, required values 1, 0 and 2 produce new Array(0,1,0,2).
				If blnSetMinimumAnswerSelectionData Then
					If mstrItemAnswerRequired.Length <> 0 Then
						Me.mstrItemAnswerRequired = Me.mstrItemAnswerRequired & "," & objItem.Required
					Else
						Me.mstrItemAnswerRequired = objItem.Required
					End If

					' Once cleared, the mark-page flag stays false, so it survives only if every
					' item on the page is marked.
					If Me.mblnMarkPage Then
						If Not objItem.IsMarked Then Me.mblnMarkPage = False
					End If

					If Not String.IsNullOrEmpty(Me.mstrItemMinimumSelection) Then
						Me.mstrItemMinimumSelection = Me.mstrItemMinimumSelection & "," & objItem.MinimumAnswersRequired.ToString
					Else
						Me.mstrItemMinimumSelection = objItem.MinimumAnswersRequired.ToString
					End If

					If Not String.IsNullOrEmpty(Me.mstrItemMaximumAllowed) Then
						Me.mstrItemMaximumAllowed = Me.mstrItemMaximumAllowed & "," & objItem.MaximumAnswersAllowed.ToString
					Else
						Me.mstrItemMaximumAllowed = objItem.MaximumAnswersAllowed.ToString
					End If
					If Not String.IsNullOrEmpty(Me.mstrItemNumGroups) Then
						Me.mstrItemNumGroups = Me.mstrItemNumGroups & "," & objItem.MinimumGroups.ToString
					Else
						Me.mstrItemNumGroups = objItem.MinimumGroups.ToString
					End If
				End If

				If blnItemMinimumSelection OrElse blnSetMinimumAnswerSelectionData Then
					' The answer count is taken from the stored answer. For "A,B,,C", empty
					' entries are dropped, giving "3"; for "B" it gives "1"; for an empty answer
					' it gives "0". The matching maximum slot is always "0".
					If objItem.Answer.IndexOf(",", System.StringComparison.Ordinal) <> -1 Then
						strAnswerScore = objItem.Answer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries).Length.ToString
					ElseIf objItem.Answer.Length <> 0 Then
						strAnswerScore = "1"
					Else
						strAnswerScore = "0"
					End If
					astrItemMinimumSelection(j) = strAnswerScore
					astrItemMaximumAllowed(j) = "0"
					' SimulationHost items are reported to the client as HTMLSimulation, the same
					' mapping used for vItemType.
					If Not objItem.ItemType.Equals("SimulationHost", System.StringComparison.Ordinal) Then
						astrItemTypeList(j) = SINGLE_QUOTE & HttpUtility.JavaScriptStringEncode(objItem.ItemType) & SINGLE_QUOTE
					Else
						astrItemTypeList(j) = SINGLE_QUOTE & "HTMLSimulation" & SINGLE_QUOTE
					End If
				End If

			Next

			' The per-item arrays are closed only after the loop, so each holds the placeholder
			' followed by one entry per item.
			If intRetryCount > 0 Then
				If blnItemReadOnly Then
					sbAttScript.Append(");")
				End If
			End If
			sbItemIds.Append(");")
			sbItemLanguageFormats.Append(");")
			sbItemClassifications.Append(");")
			.Append(sbItemIds.ToString)
			.Append(Utility.NewLine)
			.Append(sbItemLanguageFormats.ToString)
			.Append(Utility.NewLine)
			.Append(sbItemClassifications.ToString)
			.Append(Utility.NewLine)

			If intRetryCount > 0 Then
				If blnItemReadOnly Then
					.Append(sbAttScript.ToString())
					.Append(Utility.NewLine)
				End If
			End If

			' vMCGroup pairs mintMCGroupTotal with mblnMCHasCustomLabel by index. When no group
			' totals exist, an empty array is written.
			.Append("var vMCGroup = [")
			If Not (mintMCGroupTotal Is Nothing) Then
				For intGroupIndex = 0 To mintMCGroupTotal.Length - 1
					If intGroupIndex > 0 Then
						.Append(",")
					End If
					.Append("{ total:")
					.Append(mintMCGroupTotal(intGroupIndex))
					.Append(", custom:")
					.Append(mblnMCHasCustomLabel(intGroupIndex).ToString.ToLowerInvariant())
					.Append("}")
				Next
			End If

			.Append("];")
			.Append(Utility.NewLine)

			'//Adding hotspot info for new and legacy hotspots
			If blnContainsHotSpots Then
				sbClickRegions.Append(");")
				sbClickPoints.Append(");")
				sbCurrentPoints.Append(");")
				sbHotSpots.Append(");")

				.Append("var vCurrentCpId = 0;")
				.Append(Utility.NewLine)
				.Append(sbClickRegions.ToString)
				.Append(Utility.NewLine)

				.Append(sbClickPoints.ToString)
				.Append(Utility.NewLine)

				.Append(sbCurrentPoints.ToString)
				.Append(Utility.NewLine)

				.Append(sbHotSpots.ToString)
				.Append(Utility.NewLine)

			End If

			' Extra header variables gathered elsewhere in Build are appended only when there are
			' any.
			If Not (Me.msbHeaderVariables Is Nothing) AndAlso Me.msbHeaderVariables.Length > 0 Then
				.Append(Me.msbHeaderVariables)
			End If

			' When neither selection case applies, the three arrays are declared without values.
			If blnItemMinimumSelection OrElse blnSetMinimumAnswerSelectionData Then
				.Append("var answerSelection = new Array(")
				.Append(String.Join(",", astrItemMinimumSelection))
				.Append(");")
				.Append(Utility.NewLine)

				.Append("var navigatePermission = new Array(")
				.Append(String.Join(",", astrItemMaximumAllowed))
				.Append(");")
				.Append(Utility.NewLine)

				.Append("var vItemTypeList = new Array(")
				.Append(String.Join(",", astrItemTypeList))
				.Append(");")
				.Append(Utility.NewLine)
			Else
				.Append("var answerSelection;")
				.Append(Utility.NewLine)
				.Append("var vItemTypeList;")
				.Append(Utility.NewLine)
				.Append("var navigatePermission;")
				.Append(Utility.NewLine)
			End If


			' Review-permission variables are written for review pages, or when the caller forces
			' them.
			If blnForceReviewHeaders OrElse blnIsReview Then
				.Append("var vReviewIncorrectAllowed = ")
				' Reviewing incorrect, correct and marked-and-correct items is only offered once
				' the result is complete.
				If mblnReviewIncorrectAllowed AndAlso blnResultComplete Then
					.Append("true")
				Else
					.Append("false")
				End If
				.Append(";")
				.Append(Utility.NewLine)

				.Append("var vReviewCorrectAllowed = ")
				If mblnReviewCorrectAllowed AndAlso blnResultComplete Then
					.Append("true")
				Else
					.Append("false")
				End If
				.Append(";")
				.Append(Utility.NewLine)

				.Append("var vReviewMarkedAndCorrectAllowed = ")
				If mblnReviewMarkedAndCorrectAllowed AndAlso blnResultComplete Then
					.Append("true")
				Else
					.Append("false")
				End If
				.Append(";")
				.Append(Utility.NewLine)

				.Append("var vReviewMarkedAllowed = ")
				.Append(mblnReviewMarkedAllowed.ToString.ToLowerInvariant())
				.Append(";")
				.Append(Utility.NewLine)

				.Append("var vReviewUnansweredAllowed = ")
				.Append(Me.mblnReviewUnansweredAllowed.ToString.ToLowerInvariant)
				.Append(";")
				.Append(Utility.NewLine)

				.Append("var vReviewMarkedForCommentAllowed = ")
				.Append(Me.mblnReviewMarkedForCommentAllowed.ToString.ToLowerInvariant())
				.Append(";")
				.Append(Utility.NewLine)

				'//Loads exit message based on time remaining, and if item review is allowed to go through unanswered items. - 1/24/2006
				If (intTimeRemaining > 0 AndAlso Me.mblnReviewUnansweredAllowed) Then
					' The incomplete exit message is preferred when time remains and unanswered
					' items may be reviewed; otherwise, or when it is empty, the complete message
					' is used.
					If Not String.IsNullOrEmpty(Me.mstrIncompleteExitMessage) Then
						strExitMessage = Me.mstrIncompleteExitMessage
					Else
						strExitMessage = Me.mstrCompleteExitMessage
					End If
				Else
					strExitMessage = Me.mstrCompleteExitMessage
				End If


				'Item Review Allowed
				If Not String.IsNullOrEmpty(strExitMessage) Then
					.Append("var vExitMessage = decodeURIComponent(""")
					.Append(Utility.EncodeURIComponent(strExitMessage))
					.Append(""");")
					.Append(Utility.NewLine)
				End If


				' vTotalItems is written as a quoted string, not a number.
				.Append("var vTotalItems = """)
				.Append(intTotalItems)
				.Append(""";")
				.Append(Utility.NewLine)

			End If

			'Quit Message Allowed
			If Not String.IsNullOrEmpty(Me.mstrQuitMessage) Then
				' The quit message is declared only when one exists, escaped for a single-quoted
				' string.
				.Append("var vQuitMessage = '")
				.Append(HttpUtility.JavaScriptStringEncode(Me.mstrQuitMessage))
				.Append("';")
				.Append(Utility.NewLine)
			End If

			If Not blnDisableReviewQTools Then
				' Written as quoted strings, so the client receives 'true' or 'false' as text.
				.Append("var vDisableHighlights = '")
				.Append(blnDisableHighlighting.ToString.ToLowerInvariant)
				.Append("';")
				.Append(Utility.NewLine)

				.Append("var vDisableNotes = '")
				.Append(blnDisableNotes.ToString.ToLowerInvariant)
				.Append("';")
				.Append(Utility.NewLine)

			End If

			'///////////////////////////////////////////
			'This code communicates to the veltadorLib Openitem().
			'The flag has to be set to 1 for CaptureAudio failure
			'9/1/2009 - added check for moduleless launching
			'///////////////////////////////////////////
			Dim intAudioCaptureFailed As Integer = mobjNavigator.AudioCaptureRequiredFlagTriggered
			' Any of these four audio capture states marks capture as failed on the client.
			If intAudioCaptureFailed = Navigator.EnumAudioCaptureRequiredFlagTriggered.AudioCaptureRequiredH3Integration OrElse
					intAudioCaptureFailed = Navigator.EnumAudioCaptureRequiredFlagTriggered.AudioCaptureRequiredH3ModuleLess OrElse
					intAudioCaptureFailed = Navigator.EnumAudioCaptureRequiredFlagTriggered.AudioCaptureUploadRequiredModuleLess OrElse
					intAudioCaptureFailed = Navigator.EnumAudioCaptureRequiredFlagTriggered.AudioCaptureUploadRequiredH3Integration Then
				.Append("var vAudioCaptureFailed = true;")
				.Append(Utility.NewLine())
			Else
				.Append("var vAudioCaptureFailed = false;")
				.Append(Utility.NewLine())
			End If
			'///////////////////////////////////////////

			Dim CurrentCultureInfo As CultureInfo = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(mobjNavigator.Language)

			' Direction comes from the culture looked up from the navigator's three-letter
			' language name.
			.Append("var vIsRightToLeft = ")
			.Append(CurrentCultureInfo.TextInfo.IsRightToLeft.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine())
			.Append("var vCurItemSeq = 0;")
			.Append(Utility.NewLine())

			.Append("var vOverallItemSequence = '';")
			.Append(Utility.NewLine())

			.AppendFormat("var vItemMinHeight = {0};", intMinHeight)
			.Append(Utility.NewLine)

			.AppendFormat("var vItemMinWidth = {0};", intMinWidth)
			.Append(Utility.NewLine)

			.AppendFormat("var vItemNotTouch = {0};", blnNotTouch.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.Append("var vComplete = ")
			.Append((Not blnSkippedItemsExist).ToString.ToLowerInvariant)      ' Convert the current calculated boolean value of SkippedItemsExist to an actual boolean for js
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vNumComplete = ")
			.Append(intNumFormQuestionsComplete.ToString())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vNumQuestionsVisited = ")
			.Append(intNumFormQuestionsVisited.ToString())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vCommentMode = ")
			.Append(blnComment.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)
			.Append("var vPreviousTimeSpent = ")
			.Append(lngPrevTimeSpent.ToString())
			.Append(";")
			.Append(Utility.NewLine)
			.Append(Utility.NewLine)

			' vIncompleteExaminees is only declared when the incomplete-examinee check has run.
			If Me.CheckedExamineesIncomplete Then
				.Append("var vCheckedIncompleteExaminees = true;")
				.Append(Utility.NewLine())
				.Append("var vIncompleteExaminees = ")
				.Append(Me.SetExamineesIncomplete.ToString.ToLowerInvariant)
				.Append(";")
				.Append(Utility.NewLine())
			Else
				.Append("var vCheckedIncompleteExaminees = false;")
				.Append(Utility.NewLine())
			End If

			.Append("var vHasInputNumber = ")
			.Append(blnHasInputNumber.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vIsAnswerLock = ")
			.Append(blnIsAnswerLock.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)
			' Lock count and last index are declared only while answer lock is active.
			If blnIsAnswerLock Then
				.Append("var vAnswerLockCount = ")
				.Append(intAnswerLockCount.ToString)
				.Append(";")
				.Append(Utility.NewLine)
				.Append("var vALLastIndex = ")
				.Append(intALLastIndex.ToString)
				.Append(";")
				.Append(Utility.NewLine)

			End If

			.Append("var vReviewStatus = ")
			.Append(intReviewStatus)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vReviewTotal = ")
			.Append(intReviewTotal)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vReviewComplete = ")
			.Append(intReviewComplete)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vTestComplete = ")
			.Append(blnResultComplete.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vReviewed = ")
			.Append(blnReviewed.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)

			' The timeout message is URI-encoded and declared only when present.
			If Not String.IsNullOrEmpty(strTimeOutMessage) Then
				.Append("var vTimeOutMessage = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strTimeOutMessage))
				.Append(""");")
				.Append(Utility.NewLine)
			End If
			' Break items suppress the alert on timeout.
			If Me.mblnBreakItem Then
				.Append("var vNoAlertOnTimeout = ")
				.Append("true")
				.Append(";")
				.Append(Utility.NewLine)
			Else
				.Append("var vNoAlertOnTimeout = ")
				.Append("false")
				.Append(";")
				.Append(Utility.NewLine)
			End If
			.Append("var vUIType = '")
			.Append(HttpUtility.JavaScriptStringEncode(sEffectiveUIType))
			.Append("';")
			.Append(Utility.NewLine())

			.AppendFormat("var vVisitTime = {0};", intVisitTime)
			.Append(Utility.NewLine())

			'//Pass the post question timing value from our stored DB values (if any) to JScript, for
			'//    use in the calculations that will determine the options with which to call the Timing Process.

			If Not (astrTDConfiguration Is Nothing) AndAlso astrTDConfiguration.Length > 4 AndAlso _
			Not String.IsNullOrEmpty(astrTDConfiguration(4)) Then
				' Element 4 of the TD configuration is passed through Number(); when it is absent
				' or empty, 0 is written.
				.AppendFormat("var vTimingPostQuestion = Number(""{0}"");", HttpUtility.JavaScriptStringEncode(astrTDConfiguration(4)))
				.Append(Utility.NewLine())
			Else
				.Append("var vTimingPostQuestion = 0;")
				.Append(Utility.NewLine())
			End If

			.Append("var vDisplayInTabs = ")
			.Append(blnDisplayInTabs.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine())

			.Append("var vDisplayInAccordion = ")
			.Append(blnDisplayInAccordion.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vPreviousIsReview = ")
			.Append(blnPreviousIsReview.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMaxTimeAllowed = ")
			.Append(intTimeRemaining)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMaxTime = ")
			.Append(intTotalTime)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMinTime = ")
			.Append(intMinTime)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMaxOverallTimeAllowed = ")
			.Append(intOverallTimeRemaining)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vExcludeFromParentTiming = ")
			.Append(blnExcludeFromParentTiming.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			' Free text such as the user name is URI-encoded and decoded on the client; empty
			' values become empty strings.
			If Not String.IsNullOrEmpty(strTestName) Then
				.Append("var vUserName = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strTestName))
				.Append(""");")
			Else
				.Append("var vUserName = '';")
			End If
			.Append(Utility.NewLine)

			' No line break follows the article and form-set declarations, so they share a line
			' with vExamTitle.
			If Not String.IsNullOrEmpty(strArticleDescription) Then
				.Append("var vArticleDescription = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strArticleDescription))
				.Append(""");")
			Else
				.Append("var vArticleDescription = """";")
			End If

			If Not String.IsNullOrEmpty(strArticleURL) Then
				.Append("var vArticleURL = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strArticleURL))
				.Append(""");")
			Else
				.Append("var vArticleURL = """";")
			End If

			' vFormSetID is written without quotes, as a bare token; an empty value becomes 0.
			If Not String.IsNullOrEmpty(strFormSetID) Then
				.Append("var vFormSetID = ")
				.Append(Utility.EncodeURIComponent(strFormSetID))
				.Append(";")
			Else
				.Append("var vFormSetID = 0;")
			End If

			If Not String.IsNullOrEmpty(strExamTitle) Then
				.Append("var vExamTitle = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strExamTitle))
				.Append(""");")
			Else
				.Append("var vExamTitle = """";")
			End If
			.Append(Utility.NewLine)

			If Not String.IsNullOrEmpty(strSectionDescription) Then
				.Append("var vSectionName = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strSectionDescription))
				.Append(""");")
			Else
				.Append("var vSectionName = '';")
			End If
			.Append(Utility.NewLine)

			' Only Nothing selects the empty fallback; an empty section name still emits
			' decodeURIComponent("").
			If strCurrentSection IsNot Nothing Then
				.Append("var vCurrentSection = decodeURIComponent(""")
				.Append(Utility.EncodeURIComponent(strCurrentSection))
				.Append(""");")
			Else
				.Append("var vCurrentSection = '';")
			End If
			.Append(Utility.NewLine)

			.Append("var vSectionSequence = '")
			.Append(HttpUtility.JavaScriptStringEncode(strSectionSequence))
			.Append("';")
			.Append(Utility.NewLine)

			.Append("var vScenarioSequence = '")
			.Append(HttpUtility.JavaScriptStringEncode(strScenarioSequence))
			.Append("';")
			.Append(Utility.NewLine)

			.Append("var vQuestionNumber = '")
			.Append(HttpUtility.JavaScriptStringEncode(strCurrentNumber))
			.Append("';")
			.Append(Utility.NewLine)

			.Append("var vCurrentLocation = decodeURIComponent(""")
			.Append(Utility.EncodeURIComponent(mstrCurrentLocation))
			.Append(""");")
			.Append(Utility.NewLine)

			.Append("var vCurrentNumber = """)
			.Append(HttpUtility.JavaScriptStringEncode(Me.mstrCurrentNumber))
			.Append(""";")
			.Append(Utility.NewLine)

			.Append("var vCurrentMaxNumber = """)
			.Append(HttpUtility.JavaScriptStringEncode(Me.mstrCurrentMaxNumber))
			.Append(""";")
			.Append(Utility.NewLine)

			.Append("var vTotalQuestions = """)
			.Append(intTotalFormQuestions)
			.Append(""";")
			.Append(Utility.NewLine)

			.Append("var vRequired = ")
			.Append(intRequired)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vReviewAllowed = ")
			.Append(blnReviewAllowed.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vWhenReview = ")
			.Append(intWhenReview.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vAllowPrevious = ")
			.Append(blnAllowPrevious.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vSolutionsAllowed = ")
			.Append(blnSolutionsAllowed.ToString.ToLowerInvariant())
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMarkingAllowed = ")
			.Append(blnMarkingAllowed.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vMarkPage = ")
			.Append(Me.mblnMarkPage.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			If blnMarkingAllowed Then
				If Not String.IsNullOrEmpty(Me.mstrMarkText) Then
					.Append("var vMarkText = decodeURIComponent(""")
					.Append(Utility.EncodeURIComponent(mstrMarkText))
					.Append(""");")
					.Append(Utility.NewLine)
				Else
					.Append("var vMarkText = '';")
				End If
			End If


			.Append("var vIsReview = ")
			.Append(blnIsReview.ToString.ToLowerInvariant)
			.Append(";")
			.Append(Utility.NewLine)

			.Append("var vOverallTotalItems = ")
			.Append(intOverallTotalItems)
			.Append(";")
			.Append(Utility.NewLine)

			' On a non-review page with several items, the sequence is a range from the selected
			' item to the end of the counted items. For example, sequence 5 with 3 counted items
			' gives "5-7". A sequence of 0 is written as "0".
			If Not blnIsReview AndAlso intPageTotal > 1 Then
				If intAdjustedSeq = 0 Then
					.AppendFormat("var vSequence = ""{0}"";", intAdjustedSeq)
					.Append(Utility.NewLine)
				Else
					If blnIsReview Then
						.AppendFormat("var vSequence = ""{0}"";", HttpUtility.JavaScriptStringEncode(mstrCurrentLocation))
						.Append(Utility.NewLine)
					Else
						.AppendFormat("var vSequence = ""{0}-{1}"";", intAdjustedSeq, intAdjustedSeq + intItemTotal - 1)
						.Append(Utility.NewLine)
					End If
				End If

				' The overall range counts only non-survey, non-tutorial items. For example,
				' overall sequence 20 with 3 such items gives "20-22".
				If intAdjustedOverallSeq = 0 Then
					.AppendFormat("var vOverallSequence = ""{0}"";", intAdjustedOverallSeq)
					.Append(Utility.NewLine)

				Else
					If blnIsReview Then
						.AppendFormat("var vOverallSequence = ""{0}"";", HttpUtility.JavaScriptStringEncode(mstrCurrentLocation.ToLowerInvariant))
						.Append(Utility.NewLine)
					Else
						.AppendFormat("var vOverallSequence = ""{0}-{1}"";", intAdjustedOverallSeq, intAdjustedOverallSeq + intNewItemTotal - 1)
						.Append(Utility.NewLine)
					End If

				End If
			Else
				' Review pages and single-item pages write the plain sequence numbers, with no
				' range.
				.AppendFormat("var vSequence = ""{0}"";", intAdjustedSeq)
				.Append(Utility.NewLine)
				.AppendFormat("var vOverallSequence = ""{0}"";", intAdjustedOverallSeq)
				.Append(Utility.NewLine)
			End If

			.AppendFormat("var vInTutorial = {0};", blnTutorialItem.ToString.ToLowerInvariant())
			.Append(Utility.NewLine)

			.AppendFormat("var vInSurvey = {0};", blnSurveyItem.ToString.ToLowerInvariant())
			.Append(Utility.NewLine)

			.AppendFormat("var vContinuousPlay = {0};", blnContinuousPlay.ToString.ToLowerInvariant())
			.Append(Utility.NewLine)

			' The masked and shifted option parts are passed as strings.
			.AppendFormat("var vDeliveryOptions = ""{0}"";", strTestOpts)
			.Append(Utility.NewLine)
			.AppendFormat("var vDeliveryOverrides = ""{0}"";", strTestOverrides)
			.Append(Utility.NewLine)
			.AppendFormat("var vDeliveryOptionsOverflow = ""{0}"";", strTestOptionsLo)
			.Append(Utility.NewLine)
			.AppendFormat("var vDeliveryOverridesOverflow = ""{0}"";", strTestOverridesLo)
			.Append(Utility.NewLine)

			.AppendFormat("var vInReviewMode = {0};", blnIsReviewMode.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("var vScoreDialog = {0};", blnScoreDialog.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("var vTimingEnabled = {0};", blnIsTimed.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("var vTargetNext = ""{0}"";", HttpUtility.JavaScriptStringEncode(strTargetNext))
			.Append(Utility.NewLine)

			.AppendFormat("var vTargetPrev = ""{0}"";", HttpUtility.JavaScriptStringEncode(strTargetPrev))
			.Append(Utility.NewLine)

			.AppendFormat("var vLanguage = ""{0}"";", HttpUtility.JavaScriptStringEncode(mstrLanguage))
			.Append(Utility.NewLine)

			.AppendFormat("var vPassageName = ""{0}"";", HttpUtility.JavaScriptStringEncode(strPassageName))
			.Append(Utility.NewLine)

			.AppendFormat("var vItemName = ""{0}"";", HttpUtility.JavaScriptStringEncode(strCurItemID))
			.Append(Utility.NewLine)

			.AppendFormat("var vItemDescription = ""{0}"";", HttpUtility.JavaScriptStringEncode(strIWItemDescription))
			.Append(Utility.NewLine)

			.AppendFormat("var vPublishingKey = ""{0}"";", HttpUtility.JavaScriptStringEncode(strCurItemKey))
			.Append(Utility.NewLine)

			' The client sees HTMLSimulation in place of SimulationHost, matching the entries in
			' vItemTypeList.
			Dim sType As String = strCurItemType
			If strCurItemType.Equals("SimulationHost", System.StringComparison.Ordinal) Then sType = "HTMLSimulation"
			.AppendFormat("var vItemType = ""{0}"";", HttpUtility.JavaScriptStringEncode(sType))
			.Append(Utility.NewLine)

			.AppendFormat("var vProgramId = ""{0}"";", lngProgramID)
			.Append(Utility.NewLine)

			.AppendFormat("var vResultId = ""{0}"";", lngResultID)
			.Append(Utility.NewLine)

			.AppendFormat("var vFormId = ""{0}"";", lngFormID)
			.Append(Utility.NewLine)

			.AppendFormat("var vQueryStringData = ""{0}"";", HttpUtility.JavaScriptStringEncode(GetQueryStringData()))
			.Append(Utility.NewLine)

			' Outside preview, the query string data and the session-complete flag are also copied
			' onto the veltador object.
			If Not ItemPreviewMode Then
				.Append("veltador.vQueryStringData = vQueryStringData;")
				.Append(Utility.NewLine)

				.AppendFormat("veltador.vSessionComplete = {0};", mobjNavigator.SessionComplete.ToString.ToLowerInvariant)
				.Append(Utility.NewLine)
			End If

			Dim objGuid As Guid
			' A new GUID is made on every build. It goes into the security code together with the
			' item ID, the language and the result ID, and the GUID and the code are both written
			' to the page.
			objGuid = Guid.NewGuid
			Dim strGuid As String = objGuid.ToString

			Dim objSecurity As New BRIDATOR.Utilities.Security()
			Dim strCode As String = String.Empty

			objSecurity.string1 = strCurItemID
			objSecurity.string2 = mstrLanguage
			objSecurity.string3 = strGuid
			objSecurity.Number1 = lngResultID

			objSecurity.Factor1 = 0.25
			objSecurity.Factor2 = 1.25

			strCode = objSecurity.GenerateCode()

			.AppendFormat("var vGuid = ""{0}"";", strGuid)
			.Append(Utility.NewLine)

			.AppendFormat("var vCode = ""{0}"";", strCode)
			.Append(Utility.NewLine)

			' vIsScorable is true only when the selected item is a matrix.
			.AppendFormat("vIsScorable = {0};", blnIsMatching.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("vConfirmAnswer = {0};", blnConfirmAnswer.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("vReviewToCaller = {0};", ReviewToCaller.ToString.ToLowerInvariant)
			.Append(Utility.NewLine)

			.AppendFormat("vReviewToCallerMode = {0};", Convert.ToInt32(mobjNavigator.ReviewToCallerMode).ToString)
			.Append(Utility.NewLine)

			.Append("var vIsLastReviewToCallerItem =")
			' LNI holds an XPath into the result XML. The Key of the node it selects is looked up
			' in the page's current item keys, with commas wrapped around both. For example,
			' ",11," is found in ",10,11,12,", while "1" cannot falsely match "11".
			If mobjNavigator.ReviewToCallerMode = Navigator.EnumReviewToCaller.Specified Then
				Dim strXPath As String = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "LNI", "")
				Dim lastNavigatedItemXml As XmlElement = CType(mobjNavigator.ResultXml.SelectSingleNode(strXPath), XmlElement)
				If Not (lastNavigatedItemXml Is Nothing) Then
					Dim strLNIKey As String = VELTADORUtility.GetAttributeValue(lastNavigatedItemXml, "Key", "")
					.Append((String.Format(",{0},", mobjNavigator.CurrentPage.CurrentItemKeys).IndexOf(String.Format(",{0},", strLNIKey)) >= 0) _
					  .ToString.ToLowerInvariant)
				Else
					.Append("false")
				End If
			Else
				.Append("false")
			End If
			.Append(";")
			.Append(Utility.NewLine)

			' Each list is emitted after a leading 0, so item j's value sits at index j; an empty
			' list leaves the variable undefined.
			If Not String.IsNullOrEmpty(Me.mstrItemMinimumSelection) Then
				.Append("var vItemMinimumSelection = new Array(0,")
				.Append(Me.mstrItemMinimumSelection)
				.Append(");")
				.Append(Utility.NewLine)
			Else
				.Append("var vItemMinimumSelection;")
				.Append(Utility.NewLine)
			End If


			If Not String.IsNullOrEmpty(Me.mstrItemMaximumAllowed) Then
				.Append("var vItemMaximumAllowed = new Array(0,")
				.Append(Me.mstrItemMaximumAllowed)
				.Append(");")
				.Append(Utility.NewLine)
			Else
				.Append("var vItemMaximumAllowed;")
				.Append(Utility.NewLine)

			End If

			'1/5/2010 - added for preparing numer of groups for mc items
			If Not String.IsNullOrEmpty(Me.mstrItemNumGroups) Then
				.Append("var vNumGroups = new Array(0,")
				.Append(Me.mstrItemNumGroups)
				.Append(");")
				.Append(Utility.NewLine)
			Else
				.Append("var vNumGroups;")
				.Append(Utility.NewLine)

			End If

			If Not String.IsNullOrEmpty(Me.mstrItemAnswerRequired) Then
				.Append("var vItemAnswerRequired = new Array(0,")
				.Append(Me.mstrItemAnswerRequired)
				.Append(");")
				.Append(Utility.NewLine)
			Else
				.Append("var vItemAnswerRequired;")
				.Append(Utility.NewLine)

			End If

			' The retry count comes from the item chosen for the page, not from the last item of
			' the loop.
			intItemNewAttempts = objItemSelect.NumRetries

			If blnItemReadOnly Then
				.Append("var vReadOnlyMode = true;")
				.Append(Utility.NewLine)
				.Append("var vIsRetry = false;")
				.Append(Utility.NewLine)
				' The remaining count is the test's retry count minus the item's retries used; for
				' example, 3 and 1 give 2.
				Dim intNumRetriesRemaining As Integer = mobjNavigator.RetryCount - intItemNewAttempts
				.AppendFormat("var vNumRetriesRemaining = {0};", intNumRetriesRemaining)
				.Append(Utility.NewLine())
			Else
				.Append("var vReadOnlyMode = false;")
				.Append(Utility.NewLine)
				' Writable pages flag a retry whenever the item has already been retried at least
				' once.
				If (objItemSelect.NumRetries > 0) Then
					.Append("var vIsRetry = true;")
				Else
					.Append("var vIsRetry = false;")
				End If
				.Append(Utility.NewLine)
				.AppendFormat("var vRetryNumber = {0};", intItemNewAttempts)
				.Append(Utility.NewLine())
			End If

			' QSurvey and item comments are written only for non-review pages.
			If Not blnIsReview Then
				If String.IsNullOrEmpty(strQSurveyAnswers) Then
					.Append("var QSurvey = {};")
					.Append(Utility.NewLine())
				Else
					.Append("var QSurvey = {")
					' The answers are pipe-separated key=value pairs; "a=1|b=2" becomes
					' {"a":"1","b":"2"}. Entries without both a key and a value are skipped, and
					' needSeparator keeps commas only between pairs that were written.
					Dim answerScoreArray As String() = strQSurveyAnswers.Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
					If Not answerScoreArray Is Nothing AndAlso answerScoreArray.Length > 0 Then
						Dim needSeparator As Boolean = False
						For Each answerScore As String In answerScoreArray
							Dim keyValuePair As String() = answerScore.Split("=".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
							If Not keyValuePair Is Nothing AndAlso keyValuePair.Length > 1 Then
								If needSeparator Then .Append(",")
								.Append("""")
								.Append(HttpUtility.JavaScriptStringEncode(keyValuePair(0)))
								.Append(""":""")
								.Append(HttpUtility.JavaScriptStringEncode(keyValuePair(1)))
								.Append("""")
								needSeparator = True
							End If
						Next
					End If
					.Append("};")
					.Append(Utility.NewLine())
				End If

				' Item comments are loaded only when this override bit is set; the bare ItemID
				' list built in the item loop selects them.
				If (mobjNavigator.TestOverrides And &H2000000) <> 0 Then
					.Append("var Comments = [];")
					.Append(Utility.NewLine())
					Dim i As Integer
					Dim ds As DataSet
					Dim objDR As DataRow
					Dim itemKey As Long
					i = 0


					ds = mobjStorage.GetItemComments(Me.ResultID, sbItemIdsWithQuote.ToString)

					' Rows are used only when the result holds exactly one table with at least one
					' row. Each row becomes Comments[i], with i counting up from 0.
					If Not ds Is Nothing AndAlso
						ds.Tables.Count = 1 AndAlso
						ds.Tables(0).Rows.Count > 0 Then
						For Each objDR In ds.Tables(0).Rows
							itemKey = 0
							' A null PublishingKey is written as 0.
							If Not (objDR.IsNull("PublishingKey")) Then itemKey = Convert.ToInt64(objDR("PublishingKey"))
							.AppendFormat("Comments[{0}] = {{ResultID: {1}, ItemName: ""{2}"", PublishingKey: {3}, Comment: decodeURIComponent(""{4}"") }};", _
							i, Convert.ToInt64(objDR("ResultID")), HttpUtility.JavaScriptStringEncode(Convert.ToString(objDR("ItemName"))), itemKey, Utility.EncodeURIComponent(Convert.ToString(objDR("Comment"))))
							.Append(Utility.NewLine())
							i += 1
						Next
					End If
				End If

			End If

			' In item review mode, skin variables are appended inside the script block, before it
			' closes.
			If ItemReviewMode Then
				BuildSkinVariables(sbReady)
			End If
			.Append("</script>")
			.Append(Utility.NewLine())

			' Preview pages get the item type script links, the frameset skin script, the preview
			' script, the review script when reviewing, and the dynamic skin script, all after the
			' closing script tag.
			If Me.ItemPreviewMode Then
				.Append(Me.BuildItemTypeScriptLinks())
				.Append(Utility.NewLine)

				.Append(Me.GetFramesetSkinScript())
				.Append(Utility.NewLine)

				.Append(Me.GetItemPreviewScript)
				.Append(Utility.NewLine)

				If ItemReviewMode Then
					.Append(GetItemReviewScript())
					.Append(Utility.NewLine)
				End If

				.Append(Me.GetDynamicFramesetSkinScript())

			End If

			' The returned string holds everything appended to sbReady, in the order written
			' above.
			Return .ToString
		End With 'sbReady

	End Function


#End Region

End Class
