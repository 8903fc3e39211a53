Imports System.Xml
Imports VELTADOR.Storage

Partial Public Class Navigator

	'whether to compare the reporting groups between the items (used for candidate review page)

	'whether to compare the actual item list between the items (used for reviewing a particular pageset)

	''' <summary>
	''' Gets the required enum of the current group
	''' </summary>
	Public ReadOnly Property CurrentPageRequiredEnum() As Integer
		Get
			InternalLoad()
			Dim strRequired As String
			Dim intReturn As Integer

			' Required is looked up on the current element or inherited from an ancestor. A
			' missing or non-numeric value gives 0.
			strRequired = VELTADORUtility.GetInheritedAttribute(mobjCurrentXMLElement, "Required")
			If (Not strRequired Is Nothing) AndAlso (Utility.IsStringNumeric(strRequired, Nothing)) Then
				intReturn = Convert.ToInt32(strRequired)
			Else
				intReturn = 0
			End If

			Return intReturn
		End Get
	End Property

	''' <summary>
	''' A Nothing element counts as complete. For a group, both its direct items and all nested
	''' child groups are checked recursively.
	''' </summary>
	Private Function ElementIsComplete(ByVal objElement As XmlElement) As Boolean
		If (Not objElement Is Nothing) Then
			If objElement.Name.Equals("Item", StringComparison.Ordinal) Then
				Dim objResultItem As XmlElement = VELTADORUtility.GetResultElement(objElement, ResultXml, True)
				' An item is incomplete only when OT is 4 and Complete is 0 or missing. Items of
				' any other OT always count as complete here.
				If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultItem, "OT", "0")) = ObjectType.objItem AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultItem, "Complete", "0")) = 0 Then
					Return False
				End If
			Else
				' Look for any item under this item that is a manually scored question not yet scored
				Dim objNodes As XmlNodeList = ResultXml.DocumentElement.SelectNodes("Props/Item[@Parent = '" & objElement.GetAttribute("Key") & "' and @OT = 4 and (not(@Complete) or (@Complete = 0))]")
				If objNodes.Count <> 0 Then
					Return False
				End If
				' Check child groups
				objNodes = ResultXml.DocumentElement.SelectNodes("Props/Group[@Parent = '" & objElement.GetAttribute("Key") & "']")
				If (Not objNodes Is Nothing) Then
					' Does this group have any children groups ?
					Dim objGroup As XmlElement
					For Each objGroup In objNodes
						If (Not Me.ElementIsComplete(objGroup)) Then
							Return False
						End If
					Next
				End If
			End If
		End If

		' This element is complete
		Return True
	End Function

	''' <summary>
	''' A Nothing element counts as having no response. A single manually scored item (OT 4) with a
	''' non-empty ans anywhere below the group makes the result False.
	''' </summary>
	Private Function ElementHasNoResponse(ByVal objElement As XmlElement) As Boolean
		If (Not objElement Is Nothing) Then
			If objElement.Name.Equals("Item", StringComparison.Ordinal) Then
				Dim objResultItem As XmlElement = VELTADORUtility.GetResultElement(objElement, ResultXml, True)
				If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultItem, "OT", "0")) = ObjectType.objItem AndAlso VELTADORUtility.GetAttributeValue(objResultItem, "ans", "").Length > 0 Then
					Return False
				End If
			Else
				' Look for any item under this item that is a manually scored question with a response
				Dim objNodes As XmlNodeList = ResultXml.DocumentElement.SelectNodes("Props/Item[@Parent = '" & objElement.GetAttribute("Key") & "' and @OT = 4 and string-length(@ans) > 0]")
				If objNodes.Count <> 0 Then
					Return False
				End If
				' Check child groups
				objNodes = ResultXml.DocumentElement.SelectNodes("Props/Group[@Parent = '" & objElement.GetAttribute("Key") & "']")
				If (Not objNodes Is Nothing) Then
					' Does this group have any children groups ?
					Dim objGroup As XmlElement
					For Each objGroup In objNodes
						If (Not Me.ElementHasNoResponse(objGroup)) Then
							Return False
						End If
					Next
				End If
			End If
		End If

		' This element has no response
		Return True
	End Function

	''' <summary>
	''' Return TRUE if the current group (page) has all of its items completed
	''' </summary>
	Public ReadOnly Property CurrentPageIsComplete() As Boolean
		Get
			InternalLoad()
			Return Me.ElementIsComplete(mobjCurrentXMLElement)
		End Get
	End Property


	''' <summary>
	''' Returns TRUE if no manually scored item on the current page has a response
	''' </summary>
	Public ReadOnly Property CurrentPageHasNoResponse() As Boolean
		Get
			InternalLoad()
			Return Me.ElementHasNoResponse(mobjCurrentXMLElement)
		End Get
	End Property


	''' <summary>
	''' Returns TRUE if the current page is in an AIR adaptive section
	''' and the result was not modified within the last 20 minutes
	''' </summary>
	Public ReadOnly Property CurrentPageIsInAIRAdaptiveSection() As Boolean
		Get
			InternalLoad()
			Dim blnResult As Boolean
			' A result modified less than 20 minutes ago always reports False, whatever its
			' section. Example: a result modified 5 minutes ago returns False even inside an AIR
			' section.
			If (DateTime.Now - ResultLastModified).TotalMinutes < 20.00# Then
				Return False
			Else
				Dim objTestAdaptiveSection As XmlElement = VELTADORUtility.GetElementWithInheritedAttributeValue(Me.mobjCurrentXMLElement, "Adaptive", "1", True, False)
				If (Not objTestAdaptiveSection Is Nothing) Then
					' The section found through the inherited Adaptive="1" must have a
					' SelectionType exactly equal to "AIR", with ordinal case.
					blnResult = VELTADORUtility.GetAttributeValue(objTestAdaptiveSection, "SelectionType", "").Equals("AIR", StringComparison.Ordinal)
				Else
					blnResult = False
				End If
			End If
			Return blnResult
		End Get
	End Property

	''' <summary>
	''' Used by AIR Adaptive processing to remove items up to the first group to restart the section.
	'''   Gets all the delivered items from the adaptive section and removes the items
	'''   This method sets up the current item as well.
	''' </summary>
	''' <remarks>
	''' mobjCurrentXMLElement is expected to be set to the first deliverered item from the adaptive group
	''' </remarks>
	Friend Sub RestartAIRAdaptiveSection(ByVal startNavigation As EnumNavigation)

		Dim objResultItem As XmlElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, ResultXml, True)
		Dim objAdaptiveResultSection As XmlElement = VELTADORUtility.GetElementWithInheritedAttributeValue(objResultItem, "IRT", "1", True, False)
		' Delete all items from the adaptive section and remove them from the results
		If Not objAdaptiveResultSection Is Nothing Then
			' To avoid repeated deletions as clicking "Last" repeatedly to refresh view task, reset the current item to the last of the section, if its not already
			Dim xlObjects As XmlNodeList = ResultXml.SelectNodes("Result/Props/*[@Parent='" & VELTADORUtility.GetAttributeValue(objAdaptiveResultSection, "Key", "") & "']")
			If xlObjects.Count > 0 Then
				' Lets reset the current element to the last of the section to avoid repeated load
				objResultItem = CType(xlObjects.Item(xlObjects.Count - 1), XmlElement)
				mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objResultItem, TestXml, True)
				' Mark the section's children as deleted, but keep the section itself

				VELTADORUtility.SetCascadingAttribute(objAdaptiveResultSection, "Del", Convert.ToString(CInt(DeliverableOptions.delvNoAIRAdaptiveRestart)))
				VELTADORUtility.SetAttributeValue(objAdaptiveResultSection, "Del", Convert.ToString(CInt(DeliverableOptions.delvYes)))
				' Check whether the result is in review
				Dim blnIsReview As Boolean = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "IsReview", "False"))
				' Outside review, a last child with GFD=2 is restored and navigation continues
				' from it with the caller's direction. This path returns before the NumDel and
				' MaxItems check.
				If Not blnIsReview AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultItem, "GFD", "0")) = 2 Then
					' Restore the current item and navigate from it
					VELTADORUtility.SetCascadingAttribute(objResultItem, "Del", Convert.ToString(CInt(DeliverableOptions.delvYes)))
					SetCurrentElementToParent(objAdaptiveResultSection, objResultItem)
					SetTestCurrent(objResultItem)
					Navigate(startNavigation, "", EnumReviewToCaller.Normal)
					Return
				End If
				' Remove the current page if it is not complete
				If Not CurrentPageIsComplete Then
					ReplaceCurrentAIRAdaptivePage(objResultItem, objAdaptiveResultSection)
				End If

				' NumDel is read after the incomplete page has been removed, so it already
				' reflects the decrement. Example: NumDel 10, a removed page of 3 items gives 7.
				Dim intNumRestarts As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objAdaptiveResultSection, "NumDel", "0"))

				Dim maxItems As Integer = Convert.ToInt32(VELTADORUtility.GetUpdateableTestAttribute(objAdaptiveResultSection, VELTADORUtility.GetTestElement(objAdaptiveResultSection, TestXml, True), "MaxItems", "0"))

				' In review, or when the maximum number of items is reached, delete the section and leave review mode
				If blnIsReview OrElse (maxItems > 0 AndAlso (intNumRestarts >= maxItems)) Then
					VELTADORUtility.SetAttributeValue(objAdaptiveResultSection, "Del", Convert.ToString(CInt(DeliverableOptions.delvNoAIRAdaptiveRestart)))
					UnsetReviewMode()
				End If
				' This runs on every path that reaches here, whether or not the section was
				' deleted.
				Navigate(EnumNavigation.enNext, "", EnumReviewToCaller.Normal)
			End If
		End If
	End Sub

	''' <summary>
	''' Recursively removes the elements in an AIR section that should be removed for a restart
	''' </summary>
	Private Sub RemoveResultElement(ByVal objResultElement As XmlElement)

		' Result elements form a flat list under Props, linked by Parent key. Children have to be
		' removed one by one, because removing only the group would leave its items behind under
		' Props.
		If objResultElement.Name.Equals("Group", StringComparison.Ordinal) Then
			Dim nodes As XmlNodeList = ResultXml.SelectNodes("Result/Props/*[@Parent='" & VELTADORUtility.GetAttributeValue(objResultElement, "Key", "") & "']")
			Dim children As New List(Of XmlElement)
			For Each objResult As XmlElement In nodes
				children.Add(objResult)
			Next
			For Each objResult As XmlElement In children
				RemoveResultElement(objResult)
			Next
		End If
		' The element must still be attached to the document, because removal goes through its
		' ParentNode.
		objResultElement.ParentNode.RemoveChild(objResultElement)
	End Sub

	Private Sub ReplaceCurrentAIRAdaptivePage(ByVal objResultItem As XmlElement, ByVal objAdaptiveResultSection As XmlElement)
		Dim intNumItemsToDecrement As Integer
		' Reset the number of delivered items to reflect the page you are leaving
		If objAdaptiveResultSection Is Nothing Then Return
		If objResultItem.Name.Equals("Group", StringComparison.Ordinal) Then
			' The items are counted before the page is removed. Counting after the removal below
			' would find none and leave NumDel unchanged.
			intNumItemsToDecrement = VELTADORUtility.CountChildElementsMatchingQuery(objResultItem, "Result/Props/Item[@Parent='%parent%']")
		Else
			'A single item counts as one delivered item
			intNumItemsToDecrement = 1
		End If
		' No lower bound is applied. A missing NumDel with a single item writes -1. Example:
		' NumDel 12 and a page of 3 items give 9.
		VELTADORUtility.SetAttributeValue(objAdaptiveResultSection, "NumDel", Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objAdaptiveResultSection, "NumDel", "0")) - intNumItemsToDecrement))
		Me.RemoveResultElement(objResultItem)
		' Make the adaptive section the current element
		Me.SetCurrentElementToParent(VELTADORUtility.GetParentElement(objAdaptiveResultSection), objAdaptiveResultSection)
		Me.SetTestCurrent(objAdaptiveResultSection)
		' Change the current item to the AIR Adaptive section Item
		mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objAdaptiveResultSection, TestXml, True)
	End Sub

	Friend Sub UncompleteTest()
		' Mark the test as not complete
		Me.ResultXml.DocumentElement.SetAttribute("Complete", "0")
	End Sub

	Friend ReadOnly Property IsResultLoaded() As Boolean
		Get
			' A result counts as loaded only when the document exists, the ID is not 0, and the ID
			' matches the last one loaded.
			If Me.mobjResultXml Is Nothing OrElse Me.mlngResultID = 0 OrElse Me.mlngLastLoadedResultID <> Me.mlngResultID Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Public ReadOnly Property WasComplete() As Boolean
		Get
			Return Me.mblnWasComplete
		End Get
	End Property

	Public Property IsComplete() As Boolean
		Get
			Dim blnComplete As Boolean = False

			With Me.ResultXml.DocumentElement
				If (Not .GetAttributeNode("Complete") Is Nothing) Then
					' Complete must hold numeric text such as "0" or "1". Any non-zero number
					' reads as complete.
					blnComplete = Convert.ToBoolean(Convert.ToInt32(.GetAttribute("Complete")))
				Else
					blnComplete = False
				End If
			End With

			' Save the first complete state
			If Me.mblnCheckedIsComplete = False Then
				Me.mblnCheckedIsComplete = True
				Me.mblnWasComplete = blnComplete
			End If

			Return blnComplete
		End Get
		Friend Set(value As Boolean)
			' Reading the getter first records the stored state in WasComplete before the new
			' value overwrites it.
			If Me.mblnCheckedIsComplete = False Then
				Dim blnComplete As Boolean = Me.IsComplete
			End If
			' Convert.ToInt32 of True is 1, so the attribute is always written as "1" or "0",
			' which the getter can parse back.
			VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "Complete", Math.Abs(Convert.ToInt32(value)).ToString())
		End Set
	End Property


	''' <summary>
	''' Ignore review delivery mode (IRM)
	''' </summary>
	Public Property IgnoreReviewDeliveryMode() As Boolean
		Get
			Dim blnIgnore As Boolean = False

			With Me.ResultXml.DocumentElement
				If (Not .GetAttributeNode("IRM") Is Nothing) Then
					blnIgnore = Convert.ToBoolean(Convert.ToInt32(.GetAttribute("IRM")))
				Else
					blnIgnore = False
				End If
			End With

			Return blnIgnore
		End Get
		Friend Set(value As Boolean)
			' Like Complete, IRM is stored as "1" or "0" so that the getter's integer parse
			' succeeds.
			VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "IRM", Math.Abs(Convert.ToInt32(value)).ToString())
		End Set
	End Property


	''' <summary>
	''' Returns TRUE if the current result has skipped items
	''' If Group.TotalQuestions > Group.TotalCompleted thnen
	'''   there are skipped items
	''' Else
	'''   There are no skipped items
	''' </summary>
	Public ReadOnly Property SkippedItemsExist() As Boolean
		Get
			Dim objResultGroup As XmlElement
			Dim lngTotalQuestions As Integer
			Dim lngTotalCompleted As Integer

			objResultGroup = CType(ResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)

			lngTotalQuestions = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultGroup, "TotalQuestions", "0"))
			lngTotalCompleted = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultGroup, "TotalCompleted", "0"))

			' Missing totals read as 0, and a negative difference also gives False. Example:
			' TotalQuestions 20 and TotalCompleted 18 give True.
			If lngTotalQuestions - lngTotalCompleted > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	''' <summary>
	''' Returns the current mode used to naviagate the XML during review (Next/Prev Changed/Incomplete/ToComment)
	''' </summary>
	Public ReadOnly Property CurrentMode() As ReviewNavigationModes
		Get
			Return CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ReviewMode", "0")), ReviewNavigationModes)
		End Get
	End Property


	Public Property TestMode() As EnumTestMode
		Get
			Dim objTestMode As XmlAttribute

			objTestMode = ResultXml.DocumentElement.GetAttributeNode("Mode")
			If (Not objTestMode Is Nothing) Then
				Return CType(Convert.ToInt32(objTestMode.Value), EnumTestMode)
			Else
				Return EnumTestMode.etmNormal
			End If
		End Get
		Set(value As EnumTestMode)
			Dim objTestMode As XmlAttribute

			objTestMode = ResultXml.DocumentElement.GetAttributeNode("Mode")
			' Only Normal and ReadOnlyReview are handled; any other value leaves Mode unchanged.
			' Normal removes the attribute, and the getter treats a missing attribute as Normal.
			Select Case CType(value, EnumTestMode)
				Case EnumTestMode.etmNormal
					If (Not objTestMode Is Nothing) Then
						objTestMode = ResultXml.DocumentElement.RemoveAttributeNode(objTestMode)
					End If
				Case EnumTestMode.etmReadOnlyReview
					If (Not objTestMode Is Nothing) Then
						objTestMode.Value = "1"
					Else
						ResultXml.DocumentElement.SetAttribute("Mode", "1")
					End If
			End Select
		End Set
	End Property

	''' <summary>
	''' Returns the simulation score report, if one exists
	''' </summary>
	''' <returns>The html string for the score report if one exists.  Otherwise, returns a string indicating no score report</returns>
	Public Function GetSimulationScoreReport() As String
		Dim objBuild As New Build()
		' These calls change the navigator's state before the build. The result stays in read-only
		' review, positioned on the score report.
		TestMode = EnumTestMode.etmReadOnlyReview
		IgnoreHideScoreReport = True
		GoToScoreReport(True)
		objBuild.NavigatorObject = Me
		objBuild.StorageObject = StorageObject
		objBuild.ResultID = ResultID
		objBuild.Language = Language
		objBuild.Browser = ""
		objBuild.IgnoreITSProtocolParsing = False
		objBuild.IsStart = False
		objBuild.ProgramID = ProgramID
		objBuild.TestOptions = TestOptions
		objBuild.TestOverrides = TestOverrides
		objBuild.FormID = FormID
		objBuild.Flags = Flags
		objBuild.ValidationGuid = ValidationGuid
		objBuild.IgnoreNavigationTags = True
		objBuild.IgnoreCache = True
		' When the score report page has no items, a fixed message is returned instead of built
		' HTML.
		If CurrentPage.Items IsNot Nothing AndAlso CurrentPage.Items.Count > 0 Then
			Return objBuild.BuildItem
		End If
		Return "This test does not have a score report."
	End Function

	Public Function CreateSimulationStartRecord(ByVal candidateId As Long, ByVal language As String, ByVal registrationId As Long, ByVal registrationTestId As Long, ByVal appointmentId As Long, ByVal centerUserId As Long, ByVal orderProductID As Long, ByVal demoResult As Boolean, ByVal scoreReport As Boolean, ByVal deliveryOptions As String, ByVal institutionID As Long, ByVal testOptions As Long, ByVal testOverrides As Long, ByVal timeFactor As Double, ByVal breakFactor As Double, ByVal userID As Long, ByVal cohortID As Long, ByVal dtmContainerDate As Date, ByVal veltadorVersion As String, ByVal userAgent As String, ByVal startError As Integer, ByVal driverID As Long, ByVal totalQuestions As Integer, ByVal eventID As Long, ByVal eventCandidateProductID As Long, ByVal configurableTools As Long, ByVal enabledTools As Long, ByVal dtmFirstQuestionDate As Date, ByVal externalCenterID As String, ByVal externalRegistrationID As String, ByVal resultMethodID As Long, ByVal deliveryModelId As Long, ByVal propertiesXml As String, ByVal startTypeId As Long, ByVal timeRemaining As Integer, ByVal localServerID As Long, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData() As Byte, ByVal formSetActive As Integer, ByVal formSetNumber As Integer, ByVal wireless As Boolean, ByVal proctorStudentIdentifier As String) As Long
		' The new result ID is stored before InitializeFormativeItems runs, so that call works
		' against the record just created. Every call generates a new upper-case GUID.
		mlngResultID = mobjStorage.CreateStartRecord(candidateId, FormID, language, registrationId, registrationTestId, appointmentId, centerUserId, orderProductID, demoResult, scoreReport, deliveryOptions, "", "", "", "", "", 0S, "", "", "", ResultXml, "", 1, False, ValidationGuid, institutionID, testOptions, testOverrides, timeFactor, breakFactor, userID, cohortID, dtmContainerDate, veltadorVersion, userAgent, startError, driverID, totalQuestions, eventID, eventCandidateProductID, configurableTools, enabledTools, dtmFirstQuestionDate, "", "", 0, "", "", Guid.NewGuid().ToString.ToUpper(), externalCenterID, externalRegistrationID, resultMethodID, deliveryModelId, propertiesXml, Me.Answers, startTypeId, timeRemaining, localServerID, dynamicTestXml, dynamicReportData, formSetActive, formSetNumber, wireless, proctorStudentIdentifier,False, "", "", "", "", "", "", "", 0, Me.TestXml, False, 0, 0, 0,False,False,Me.ActiveSessionID,0,False)
		Me.InitializeFormativeItems()
		Return Me.mlngResultID
	End Function

	Function GetResourceLocationFromURID(ByVal urid As String) As String
		' Without a storage object the location is an empty string.
		If Me.mobjStorage IsNot Nothing Then
			Return Me.mobjStorage.GetResourceLocationFromURID(urid)
		End If
		Return String.Empty
	End Function

	Public Property IsAdaptiveSimulation As Boolean
		Get
			' Without a storage object this reads False, and the setter does nothing.
			If Me.mobjStorage IsNot Nothing Then
				Return Me.mobjStorage.IsAdaptiveSimulation
			End If
			Return False
		End Get
		Set(value As Boolean)
			If Me.mobjStorage IsNot Nothing Then
				Me.mobjStorage.IsAdaptiveSimulation = value
			End If
		End Set
	End Property

	''' <summary>
	''' the storage object to be used by the navigator in retrieving files
	''' </summary>
	Public Property StorageObject As VELTADOR.Storage.IStorage
		Friend Get
			Return Me.mobjStorage
		End Get
		Set(value As VELTADOR.Storage.IStorage)
			Me.mobjStorage = value.ShallowCopy()
			' The value must not be Nothing. ExternalKey is set on the object returned by
			' ShallowCopy, not on the argument itself.
			mobjStorage.ExternalKey = Utility.GEK()
		End Set
	End Property

	''' <summary>
	''' Retrieve Annotations ?
	''' </summary>
	Public Property RetrieveAnnotations() As Boolean
		Get
			Return Me.mblnRetrieveAnnotations
		End Get
		Set(value As Boolean)
			Me.mblnRetrieveAnnotations = value
		End Set
	End Property


	''' <summary>
	''' Returns the VELTADORRequest object associated with this navigator
	''' This object can be used to check for any VELTADOR-specific settings (TestOptions)
	''' </summary>
	Public Property RequestObject As VELTADORRequest
		Get
			' The request is built from TestOptions on first read. Later changes to TestOptions do
			' not reach an existing request.
			If Me.mobjRequest Is Nothing Then
				Me.mobjRequest = New VELTADORRequest(TestOptions)
			End If
			Return Me.mobjRequest
		End Get
		Set(value As VELTADORRequest)
			Me.mobjRequest = value
		End Set
	End Property


	''' <summary>
	''' Determines if the frames functionality should proceed
	''' </summary>
	Public ReadOnly Property IsNewFrame() As Boolean
		Get
			Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NewFrame", "0")))
		End Get
	End Property

	''' <summary>
	''' Determines if the new UI should be used for the current test.
	''' This value is stored on the result record, so that once a result record has started on old or new UI, it will stay there.
	''' </summary>
	Public ReadOnly Property IsNewUI() As Boolean
		Get
			Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NewUI", "0")))
		End Get
	End Property

	''' <summary>
	''' Determines if the new UI should be used to show review groups for items within pages.
	''' </summary>
	Public ReadOnly Property IsNewReviewGroupForItems() As Boolean
		Get
			Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NewRGFI", "0")))
		End Get
	End Property


	''' <summary>
	''' whether an newly adaptively selected adaptive has occurred
	''' </summary>
	Public ReadOnly Property IsNewAdaptiveSelection As Boolean
		Get
			Return Me.mblnNewAdaptiveSelection
		End Get
	End Property

	''' <summary>
	''' the newly selected element for an adaptive selection
	''' </summary>
	Public ReadOnly Property NewAdaptiveSelection As XmlElement
		Get
			Return Me.mxmlNewAdaptiveSelection
		End Get
	End Property


	''' <summary>
	''' true if item html was used (for ET)
	''' </summary>
	Public ReadOnly Property ItemHtmlUsed As Boolean
		Get
			' The cache load runs first so the flag reflects the cached item.
			InternalCacheLoad()
			Return Me.mblnItemHtmlUsed
		End Get
	End Property

	''' <summary>
	''' the cached item
	''' </summary>
	Public ReadOnly Property CachedItem As String
		Get
			' The cache is loaded before the field is returned.
			Me.InternalCacheLoad()
			Return Me.mstrCachedItem
		End Get
	End Property


	''' <summary>
	''' Removes the Cur attribute from the group and from its current child groups down the tree
	''' </summary>
	Private Sub RemoveCurrentElementToChild(ByVal objGroup As XmlElement)
		Dim strKey As String = String.Empty

		If (Not objGroup Is Nothing) Then
			strKey = objGroup.GetAttribute("Cur")
			' The walk stops at any group without Cur. Descendants are cleared before the group
			' itself.
			If (Not String.IsNullOrEmpty(strKey)) Then
				Dim objChild As XmlElement

				objChild = CType(ResultXml.DocumentElement.SelectSingleNode("Props/*[@Key='" & strKey & "']"), XmlElement)
				If (Not objChild Is Nothing) AndAlso objChild.Name.Equals("Group", StringComparison.Ordinal) Then
					' This child is a group, so call this method again for that child
					RemoveCurrentElementToChild(objChild)
				End If

				RemoveCurrent(objGroup)
			End If
		End If
	End Sub


	''' <summary>
	''' Removes the Cur attribute on the Group Node
	''' </summary>
	Private Sub RemoveCurrent(ByVal objGroup As XmlElement)
		Dim objAttribute As XmlAttribute

		If (Not objGroup Is Nothing) Then
			objAttribute = objGroup.GetAttributeNode("Cur")
			If (Not objAttribute Is Nothing) Then
				objGroup.RemoveAttributeNode(objAttribute)
			End If
		End If
	End Sub

	Private Sub RemoveAllCurrentNodes()
		' Only children of Props are cleared. The Cur attribute on the Result root is left as it
		' is.
		Dim objElements As XmlNodeList = ResultXml.SelectNodes("Result/Props/*[@Cur]")
		Dim objNode As XmlElement
		For Each objNode In objElements
			objNode.RemoveAttribute("Cur")
		Next
	End Sub


	Private Sub SetCurrent(ByVal objGroup As XmlElement, ByVal objElement As XmlElement)
		Dim objAttribute As XmlAttribute

		' Pointing a group at itself, or at Nothing, clears its Cur instead of setting it.
		If (objGroup Is objElement) OrElse (objElement Is Nothing) Then
			RemoveCurrent(objGroup)
		Else
			objAttribute = objGroup.GetAttributeNode("Cur")
			' Create attribute if necessary
			If (objAttribute Is Nothing) Then
				objAttribute = mobjResultXml.CreateAttribute("Cur")
				objGroup.SetAttributeNode(objAttribute)
			End If

			objAttribute.Value = objElement.GetAttribute("Key")

			' RNV defaults to 1, so only an explicit 0 marks the group Del=4. When both RNV=0 and
			' RNO=1 are set, RNV takes precedence.
			If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "RNV", "1")) = 0 Then
				VELTADORUtility.SetAttributeValue(objGroup, "Del", Convert.ToString(CInt(DeliverableOptions.delvNoNoNavigation)))
			ElseIf Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "RNO", "0")) = 1 Then
				VELTADORUtility.SetAttributeValue(objGroup, "Del", Convert.ToString(CInt(DeliverableOptions.delvReviewNavigateOnce)))
				VELTADORUtility.SetAttributeValue(objGroup, "NRN", "1")
			End If
		End If
	End Sub

	Private Sub SetCurrentElementToParent(ByVal objGroup As XmlElement, ByVal objCurrent As XmlElement)
		If objGroup IsNot Nothing Then
			SetCurrent(objGroup, objCurrent)
			' Passing Nothing clears Cur on every ancestor. Otherwise each ancestor's Cur points
			' to the child directly below it.
			If objCurrent Is Nothing Then
				SetCurrentElementToParent(VELTADORUtility.GetParentElement(objGroup), Nothing)
			Else
				SetCurrentElementToParent(VELTADORUtility.GetParentElement(objGroup), objGroup)
			End If
		End If
	End Sub

	''' <summary>
	''' Sets the Cur attribute on the ResultXml.DocumentElement node
	''' </summary>
	Private Sub SetTestCurrent(ByVal objElement As XmlElement)

		Dim objAttribute As XmlAttribute
		' The root Cur stores an XPath expression to the element, built from its name and Key, not
		' the key alone.
		Dim strCur As String = "Result/Props/" & objElement.Name & "[@Key = '" & objElement.GetAttribute("Key") & "']"
		objAttribute = mobjResultXml.DocumentElement.GetAttributeNode("Cur")

		' Create attribute if necessary
		If (objAttribute Is Nothing) Then
			objAttribute = mobjResultXml.CreateAttribute("Cur")
			mobjResultXml.DocumentElement.SetAttributeNode(objAttribute)
		End If
		objAttribute.Value = strCur
	End Sub


	''' <summary>
	''' Finds the first ancestor of the current object (including itself)
	''' that defines the review group (WR)
	''' </summary>
	Private Function GetReviewElement(ByVal objGroup As XmlElement) As XmlElement
		If objGroup Is Nothing Then Return Nothing
		' WR=0 defers to the parent. WR=5 is returned only in comment mode during review
		' navigation; otherwise the search climbs past it. Reaching the top returns Nothing.
		Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WR", "0"))
			Case 0
				Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))

			Case 5
				If (Me.CommentMode) AndAlso (Me.mreviewMode <> ReviewNavigationModes.reviewNone) Then
					' This group is normally skipped for review, but since we are in REVIEW/CHANGED mode,
					'   we really only want the last response.
					Return objGroup
				Else
					Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))
				End If
		End Select

		' For any other non-zero WR, comment mode during review navigation keeps climbing, so an
		' enclosing review group wins.
		If Me.CommentMode AndAlso Me.mreviewMode <> ReviewNavigationModes.reviewNone Then
			Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))
		Else
			Return objGroup
		End If


	End Function

	''' <summary>
	''' Common code for each of the GoTo methods
	''' </summary>
	Private Sub PerformGoToNavigation(ByVal ItemID As String, ByVal TestItem As XmlElement, ByVal ResultItem As XmlElement, ByVal InReviewMode As Boolean, ByVal FromProcessCommand As Boolean, ByVal ReviewNavigation As ReviewNavigationModes)
		Dim objResultRoot As XmlElement 'RESULT/Root Group
		Dim objResultReviewGroup As XmlElement = Nothing 'If review mode, holds the current review
		Dim objOldElement As XmlElement		'current group before navigation

		objResultRoot = ResultXml.DocumentElement
		objOldElement = mobjCurrentXMLElement

		' Was the ITEM set to another ITEM ?
		If Not String.IsNullOrEmpty(mstrNavigateTo) Then
			If FromProcessCommand Then
				mblnIsReview = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultRoot, "IsReview", "False"))
				mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "RTC", "0")), EnumReviewToCaller)
				mreviewMode = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "ReviewMode", "0")), ReviewNavigationModes)
				If mreviewMode <> ReviewNavigationModes.reviewNone Then
					If (Not mobjCurrentXMLElement Is Nothing) Then
						objResultReviewGroup = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, ResultXml, True)
					End If
					' Moving to an item under a different review group ends review mode. Two
					' Nothing results compare as the same group.
					If GetReviewElement(objResultReviewGroup) IsNot GetReviewElement(ResultItem) Then
						UnsetReviewMode()
					End If
				End If
			End If

			GoToElementByKey(mstrNavigateTo)
			Return
		End If

		' Process the Test Element if it was set 
		If (Not TestItem Is Nothing) Then
			If FromProcessCommand Then
				' Get current state information
				mblnIsReview = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultRoot, "IsReview", "False"))
				mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "RTC", "0")), EnumReviewToCaller)
				mreviewMode = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "ReviewMode", "0")), ReviewNavigationModes)
				If mreviewMode <> ReviewNavigationModes.reviewNone Then
					If (Not mobjCurrentXMLElement Is Nothing) Then
						objResultReviewGroup = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, ResultXml, True)
					End If
					If GetReviewElement(objResultReviewGroup) IsNot GetReviewElement(ResultItem) Then
						UnsetReviewMode()
					End If
				End If
			End If

			' Unlike the reads above, IsReview is read here without a default, so the root must
			' already carry it as "True" or "False".
			If (Convert.ToBoolean(objResultRoot.GetAttribute("IsReview"))) Then
				If (Not InReviewMode) Then
					' If not in review mode, set back to not being in review
					UnsetReviewMode()
				Else
					' Set review to non-review mode
					mblnIsReview = False
					mrtcReviewToCaller = EnumReviewToCaller.Normal
					mreviewMode = ReviewNavigation
					mblnCompareReportingGroups = False
					mblnCompareItemList = False

					objResultRoot.SetAttribute("IsReview", "False")
					objResultRoot.SetAttribute("ReviewMode", Convert.ToString(CType(mreviewMode, Integer)))
					objResultRoot.SetAttribute("Caller", "")
					objResultRoot.SetAttribute("LNI", "")
					objResultRoot.SetAttribute("RTC", "0")
					objResultRoot.SetAttribute("RR", "")
					objResultRoot.SetAttribute("RD", "")
					objResultRoot.SetAttribute("CPRI", "")
				End If
			End If
		End If

		' objOldElement was captured before this assignment. The two checks below compare the old
		' element with the new one, so this order is required.
		mobjCurrentXMLElement = TestItem


		CheckCriticalSectionFailure(objOldElement, mobjCurrentXMLElement)

		CheckCompleteManualItems(objOldElement, mobjCurrentXMLElement)
		If Not mobjCurrentXMLElement Is Nothing Then
			' Set comment mode
			Me.SetCommentMode()

			' Set the "Allow Previous" attribute for the GUI
			If Not MovePrevious(ResultItem, True, False) Is Nothing Then
				If Me.mreviewMode = ReviewNavigationModes.reviewNone Then
					objResultRoot.SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "AP", "True"))
				Else
					' When in review mode, always allow previous
					objResultRoot.SetAttribute("AllowPrevious", "True")
				End If
			Else
				objResultRoot.SetAttribute("AllowPrevious", "False")
			End If
		Else
			objResultRoot.SetAttribute("AllowPrevious", "False")
		End If

		' Set the CPRI in the review root
		If Me.mreviewMode <> ReviewNavigationModes.reviewNone Then
			objResultRoot.SetAttribute("CPRI", ItemID)

			objResultRoot.SetAttribute("CPRI", Me.CurrentPage.CurrentItems)
		End If

		' Initialize variables that may change in a navigator by each process
		mstrPreviousFrame = ""
		mstrPreviousPassage = ""

		' Set up the currently selected UI
		Me.SetUI()

		' Set any targeting variables after item navigation is complete
		Me.SetTargetVariables()

		' Indicate when the current item is seen
		Me.SetQuestionSeenDate()
	End Sub


	''' <summary>
	''' Navigate to a specific item based on ItemKey
	''' </summary>
	Public Sub GoToItemKey(ItemKey As String)
		Me.GoToItemKey(ItemKey, False, False, ReviewNavigationModes.reviewNone)
	End Sub

	''' <summary>
	''' Navigates to a specific item based on sequence number
	''' </summary>
	Friend Sub GoToItemSeq(ItemSeq As String, InReviewMode As Boolean, FromProcessCommand As Boolean, ReviewNavigation As ReviewNavigationModes)
		Dim objTestItem As XmlElement = Nothing
		Dim objResultNew As XmlElement = Nothing
		Dim objResultCurrentItem As XmlElement = Nothing
		Dim objResultRoot As XmlElement
		Dim objResultItem As XmlElement = Nothing
		Dim objResultSection As XmlElement = Nothing
		Dim strTestID As String = ""

		Me.InternalLoad()

		objResultRoot = Me.mobjResultXml.DocumentElement

		objResultItem = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, Me.mobjResultXml, True)
		objResultSection = VELTADORUtility.GetSectionElement(objResultItem)
		' The item is searched first within the current section, so a sequence number repeated in
		' other sections resolves locally. Otherwise the first match in the whole result is used.
		Dim strNameCheck As String = "Result/Props/Item[(@Parent='%parent%') and (@Seq = '" & ItemSeq & "')]"
		objTestItem = VELTADORUtility.GetTestElement(Me.FirstChildElementMatchingQuery(objResultSection, strNameCheck), Me.TestXml, True)
		If objTestItem Is Nothing Then
			objTestItem = VELTADORUtility.GetTestElement(CType(ResultXml.DocumentElement.SelectSingleNode("Props/Item[@Seq = '" & ItemSeq & "']"), XmlElement), TestXml, True)
		End If
		If objTestItem IsNot Nothing Then
			strTestID = VELTADORUtility.GetAttributeValue(objTestItem, "Name", "")
			objResultNew = VELTADORUtility.GetResultElement(objTestItem, ResultXml, True)
			If Not objResultNew Is Nothing Then
				objResultCurrentItem = objResultNew
			End If
		End If


		' GoToElement may return a different element than the one asked for. The test element is
		' then resolved again to match it.
		objResultNew = GoToElement(objResultNew)
		If objResultNew IsNot objResultCurrentItem Then
			objTestItem = VELTADORUtility.GetTestElement(objResultNew, TestXml, True)
		End If

		objResultCurrentItem = Nothing

		' If comment mode, update review mode and ensure we are returning to the proper section.
		If objResultItem IsNot Nothing AndAlso objResultNew IsNot Nothing AndAlso VELTADORUtility.GetAttributeValue(objResultItem, "WR", "0").Equals("5", StringComparison.Ordinal) AndAlso VELTADORUtility.GetInheritedElement(objResultNew, "WR", "5", True, False) Is objResultItem Then
			Me.mreviewMode = ReviewNavigationModes.reviewForComment
			ReviewNavigation = Me.mreviewMode
			InReviewMode = True
			VELTADORUtility.SetAttributeValue(mobjResultXml.DocumentElement, "ReviewMode", Convert.ToInt32(ReviewNavigationModes.reviewForComment).ToString())
		End If

		PerformGoToNavigation(strTestID, objTestItem, objResultNew, InReviewMode, FromProcessCommand, ReviewNavigation)
	End Sub


	''' <summary>
	''' Navigates to a specific item based on ItemKey that is optionally part of a review.
	''' called from the GO action in a test.
	''' </summary>
	''' <param name="ItemKey">the key of the item to navigate to</param>
	''' <param name="InReviewMode">true if an item in a review currently has the focus</param>
	''' <param name="FromProcessCommand">true if this function is being called from the process commands function</param>
	Friend Sub GoToItemKey(ItemKey As String, InReviewMode As Boolean, FromProcessCommand As Boolean, ReviewNavigation As ReviewNavigationModes)
		Dim objTestItem As XmlElement = Nothing
		Dim objResultNew As XmlElement = Nothing
		Dim objResultCurrentItem As XmlElement = Nothing
		Dim objResultRoot As XmlElement
		Dim objResultItem As XmlElement = Nothing
		Dim strTestID As String = ""

		Me.InternalLoad()

		objResultRoot = Me.mobjResultXml.DocumentElement

		objResultItem = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, Me.mobjResultXml, True)

		objTestItem = VELTADORUtility.GetTestElement(CType(ResultXml.DocumentElement.SelectSingleNode("Props/Item[@Key = '" & ItemKey & "']"), XmlElement), TestXml, True)
		If objTestItem IsNot Nothing Then
			strTestID = VELTADORUtility.GetAttributeValue(objTestItem, "Name", "")
			objResultNew = VELTADORUtility.GetResultElement(objTestItem, ResultXml, True)
			If Not objResultNew Is Nothing Then
				objResultCurrentItem = objResultNew
			End If
		End If


		objResultNew = GoToElement(objResultNew)
		If objResultNew IsNot objResultCurrentItem Then
			objTestItem = VELTADORUtility.GetTestElement(objResultNew, TestXml, True)
		End If

		objResultCurrentItem = Nothing

		' If comment mode, update review mode and ensure we are returning to the proper section.
		If objResultItem IsNot Nothing AndAlso objResultNew IsNot Nothing AndAlso VELTADORUtility.GetAttributeValue(objResultItem, "WR", "0").Equals("5", StringComparison.Ordinal) AndAlso VELTADORUtility.GetInheritedElement(objResultNew, "WR", "5", True, False) Is objResultItem Then
			Me.mreviewMode = ReviewNavigationModes.reviewForComment
			ReviewNavigation = Me.mreviewMode
			InReviewMode = True
			VELTADORUtility.SetAttributeValue(mobjResultXml.DocumentElement, "ReviewMode", Convert.ToInt32(ReviewNavigationModes.reviewForComment).ToString())
		End If

		PerformGoToNavigation(strTestID, objTestItem, objResultNew, InReviewMode, FromProcessCommand, ReviewNavigation)
	End Sub

	''' <summary>
	''' Navigate to a specific item based on name
	''' </summary>
	Public Sub GoToItem(ItemID As String)
		Me.GoToItem(ItemID, False, False, ReviewNavigationModes.reviewNone)
	End Sub

	Friend Sub GoToItem(ItemID As String, InReviewMode As Boolean, FromProcessCommand As Boolean, ReviewNavigation As ReviewNavigationModes)
		Dim objTestElement As XmlElement = Nothing
		Dim objResultNew As XmlElement = Nothing
		Dim objResultCurrentItem As XmlElement = Nothing

		Me.InternalLoad()

		' Several test items may share a Name. The first one that has a result element is used.
		For Each objTestElement In Me.TestXml.DocumentElement.SelectNodes("Props/Item[@Name = '" & ItemID & "']")
			If Not objTestElement Is Nothing Then
				' Get the first element we find
				objResultNew = VELTADORUtility.GetResultElement(objTestElement, Me.ResultXml, True)
				If Not objResultNew Is Nothing Then
					objResultCurrentItem = objResultNew
					Exit For
				End If
			End If
		Next

		objResultNew = Me.GoToElement(objResultNew)
		If objResultNew IsNot objResultCurrentItem Then
			objTestElement = VELTADORUtility.GetTestElement(objResultNew, Me.TestXml, True)
		End If
		PerformGoToNavigation(ItemID, objTestElement, objResultNew, InReviewMode, FromProcessCommand, ReviewNavigation)
	End Sub

End Class
