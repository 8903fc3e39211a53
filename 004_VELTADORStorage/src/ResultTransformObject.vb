Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

Imports ITS.Retriever.Common

''' <summary>
''' Per-delivery state shared by the delivery transform: a stack of pushed selections, nested
''' sequence counters, question tallies and mode flags. Enemy keys and reporting-group totals
''' accumulate for the life of the instance. Flag queries return 1 or 0 as Double.
''' </summary>
Public Class ResultTransformObject

	'---------------------------
	' Private member variables
	'---------------------------
	Private iTotalItems As Integer = 0
	Private iTotalQuestions As Integer = 0
	Private iEssayQuestions As Integer = 0
	Private iTutorialQuestions As Integer = 0
	Private iSurveyQuestions As Integer = 0
	Private iPretestQuestions As Integer = 0

	Private iTotalScriptSelected As Integer = 0
	Private iTotalCountingGroups As Integer = 0

	Private iOverallSequence As Integer = 0

	Private reportingGroupCounts As New Dictionary(Of String, Integer)()
	''' <summary>
	''' Keyed by reporting group name. Filled only by getElementSequence and read by
	''' pushNumToSelect to shrink the quota for a LimitingReportingGroup. The points map gains a
	''' key exactly when the counts map does.
	''' </summary>
	Private reportingGroupPoints As New Dictionary(Of String, Decimal)()

	''' <summary>
	''' Stack of selection arrays, one per open pushNumToSelect, each sorted by Key.
	''' </summary>
	Private aSequenceSelection As New ArrayList()
	Private aSequence As New ArrayList()
	''' <summary>
	''' Each counter list below holds one more entry than its count. Index 0 is the base slot
	''' added by InitializeArrayLists, and the count is the index of the current top.
	''' </summary>
	Private iSeqCount As Integer = 0
	Private aSecSequence As New ArrayList()
	Private iSecSeqCount As Integer = 0
	Private aScenSequence As New ArrayList()
	Private iScenSeqCount As Integer = 0
	Private aISecSequence As New ArrayList()
	Private iISecSeqCount As Integer = 0
	Private iAnswerLockSeq As Integer = 0
	Private bInAnswerLock As Boolean = False
	Private bEssay As Boolean = False
	Private bNoNav As Boolean = False
	Private bUnderTutorial As Boolean = False
	Private bUnderSurvey As Boolean = False
	Private bUnderSet As Boolean = False
	Private bReviewNavigateOnce As Boolean = False
	Private bSkippedFirstReviewNavigateOnce As Boolean = False
	Private iForceSequential As Integer = 0
	Private sExcludedItems() As String

	''' <summary>
	''' Enemy keys gathered from every item picked through this instance; never cleared.
	''' </summary>
	Private enemyKeys As New SortedList(Of String, String)()

	''' <summary>
	''' One child element seen during selection. Key is the sort and search key for the
	''' comparers below.
	''' </summary>
	Private Structure SequencingData
		Dim Key As String
		Dim Name As String
		Dim SelectionWeight As Decimal
		Dim Sequence As Integer
		Dim ObjectType As Integer
		Dim SelectionGroupParent As String
		Dim Enemies As String
		Dim IsBlockedSelection As Boolean

		Dim ReportingGroups As String

		' BaseItemAssessor 
		Dim RawMaxScore As Decimal
	End Structure

	''' <summary>
	''' One selection group. Count is how many to pick and TotalAvailable how many members
	''' exist; TotalSelected and SelectionAttempts are tallies kept during the draw.
	''' </summary>
	Private Structure SelectionGroupData
		Dim Key As String
		Dim Count As Integer

		' BaseItemAssessor
		Dim TotalAvailable As Integer
		Dim TotalSelected As Integer
		Dim SelectionAttempts As Integer
	End Structure

	Friend Class SequencingSort
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			Return String.Compare(DirectCast(x, SequencingData).Key, DirectCast(y, SequencingData).Key, StringComparison.Ordinal)

		End Function
	End Class


	''' <summary>
	''' Compares an entry with a bare key string so BinarySearch can take a Key directly. Its
	''' ordering must match SequencingSort, or searches miss.
	''' </summary>
	Friend Class SequencingSearch
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			Return String.Compare(DirectCast(x, SequencingData).Key, CStr(y), StringComparison.Ordinal)

		End Function
	End Class

	Friend Class SelectionGroupDataSort
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			Return String.Compare(DirectCast(x, SelectionGroupData).Key, DirectCast(y, SelectionGroupData).Key, StringComparison.Ordinal)

		End Function
	End Class


	''' <summary>
	''' Same contract as SequencingSearch, for selection groups.
	''' </summary>
	Friend Class SelectionGroupDataSearch
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			Return String.Compare(DirectCast(x, SelectionGroupData).Key, CStr(y), StringComparison.Ordinal)

		End Function
	End Class

	Private sKey As String = Nothing
	Private sUrid As String = String.Empty
	Private lTestOptions As Long = 0
	Private lTestOverrides As Long = 0


	Private mobjStorage As IStorage


	Private ReadOnly mlngCandidateId As Long
	Private ReadOnly mlngFormId As Long
	Private ReadOnly mlngEventId As Long

	' Used to pass in the test's mapping object to use for active/inactive details
	Private mxmlMapping As XmlDocument = Nothing
	Private ReadOnly isIncorrectRedeliver As Boolean = False

	' stores the default time for discrete items
	Private lDefaultDiscreteItemTime As Long = 0

	' stores the default time for sets
	Private lDefaultSetItemTime As Long = 0

	' True if the TDC is in Proctor mode
	Private isProctor As Boolean = False

	' True if the test requires showing all the items whether they are configured as active or inactive
	Private showAllItems As Boolean = False


	''' <summary>
	''' Called from the constructor. Calling it again would add a second base slot and break the
	''' link between count and index.
	''' </summary>
	Public Sub InitializeArrayLists()
		aSequence.Add(0)
		aSecSequence.Add(0)
		aScenSequence.Add(0)
		aISecSequence.Add(0)
	End Sub

	Public Sub New(ByVal strExcludedItems As String, ByVal intForceSequential As Integer, ByVal strKey As String, ByVal strUrid As String, ByVal lngTestOptions As Long, ByVal candidateId As Long, ByVal objStorage As IStorage, ByVal lngTestOverrides As Long, ByVal formId As Long, ByVal eventId As Long, ByVal mappingXml As XmlDocument, ByVal timingDefaults As String)
		Me.SequentialOnly = intForceSequential
		Me.ExcludedItems = strExcludedItems
		Me.Key = strKey
		Me.URID = strUrid
		Me.TestOptions = lngTestOptions
		Me.TestOverrides = lngTestOverrides
		mobjStorage = objStorage
		mlngCandidateId = candidateId
		mlngFormId = formId
		mlngEventId = eventId
		mxmlMapping = mappingXml

		' parse the time default values
		Dim timeDefaults() As String = timingDefaults.Split("|".ToCharArray)

		' timingDefaults is "discrete|set" in seconds and must not be Nothing; non-numeric
		' parts throw.
		If (timeDefaults IsNot Nothing) AndAlso (timeDefaults.Length > 0) Then
			' discrete
			If (Not String.IsNullOrEmpty(timeDefaults(0))) Then
				' Stored in milliseconds: "30|120" gives 30000 and 120000.
				Me.lDefaultDiscreteItemTime = Convert.ToInt64(timeDefaults(0)) * 1000
			End If
			' set
			If (timeDefaults.Length > 1) AndAlso (Not String.IsNullOrEmpty(timeDefaults(1))) Then
				Me.lDefaultSetItemTime = Convert.ToInt64(timeDefaults(1)) * 1000
			End If
		End If ' If (timeDefaults IsNot Nothing) AndAlso (timeDefaults.Length > 0)

		' A flag counts as set only when all its bits are present in the options.
		Me.isProctor = ((lngTestOptions And CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_SHOW_IF_PROCTOR)) = CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_SHOW_IF_PROCTOR))

		Me.showAllItems = (lngTestOptions And CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_SHOW_ALL_ITEMS)) = CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_SHOW_ALL_ITEMS)

		If (Me.mxmlMapping IsNot Nothing) Then
			' IncorrectRedeliver="1" on the mapping root allows random reselection even though
			' a prior mapping exists.
			If VELTADORUtility.GetAttributeValue(Me.mxmlMapping.DocumentElement, "IncorrectRedeliver", "0").Equals("1", StringComparison.Ordinal) Then
				Me.isIncorrectRedeliver = True
			End If
		End If

		InitializeArrayLists()
	End Sub


	''' <summary>
	''' Returns 1 when a mapping from a prior delivery was supplied.
	''' </summary>
	Public Function hasMappingXml() As Double

		If Me.mxmlMapping IsNot Nothing Then
			Return 1
		Else
			Return 0
		End If

	End Function

	' Performs the modified logic to "number to select" where selections are
	' performed at random rather than simply tabulated based on the sets we
	' currently store.  Note that selections can cross Selection Group lines
	Public Function pushNumToSelect(ByVal parentElement As XPathNodeIterator, ByVal childElements As XPathNodeIterator) As Double

		' Builds the selected set for one parent element and pushes it onto
		' aSequenceSelection. Random drawing happens only on a first delivery or an incorrect
		' redelivery, with sequential mode off and Selector equal to RANDOM in any case;
		' otherwise all active children are kept. Only the first node of parentElement is
		' read. Decimal locals declared as Nothing start at 0. Always returns 0.
		Dim iNumToSelect As Integer = 0
		Dim numToSelectPts As Decimal = Nothing
		Dim sSelector As String = String.Empty
		Dim sSelectionGroups As String = String.Empty
		Dim aSelectionGroups() As String = Nothing
		Dim aSeqSelectionData() As SelectionGroupData = Nothing  ' List of selection groups eligible for top level selection
		Dim aSeq() As SequencingData = Nothing
		Dim aSeqForcedElements() As SequencingData = Nothing
		Dim aSeqItems() As SequencingData = Nothing
		Dim aSeqScenarios() As SequencingData = Nothing
		Dim bGlobalRandom As Boolean = False
		Dim sType As String = String.Empty
		Dim sSelectionWeight As String = String.Empty
		Dim cGroupTotalWeight As Decimal = Nothing
		Dim bGroupWeighted As Boolean = False

		' BA Item Selection Block
		Dim blockSelect As Boolean = False
		Dim blockSelection() As String = Nothing
		Dim selName As String = String.Empty
		Dim availableItems As Integer = 0
		Dim limitingReportingGroup As String = ""
		Dim tdsSelection As Boolean = True
		Dim tdsNumberToSelect As String = String.Empty
		Dim tdsPointsToSelect As String = String.Empty
		Dim isPointsSelection As Boolean = False

		If parentElement.MoveNext Then

			' The presence of a non-null value in LimitingReportingGroup will tell
			' the selection engine to track the reportingGroupCounts for each of the reporting
			' groups including the current RP in the RPs at this level.
			limitingReportingGroup = parentElement.Current.GetAttribute("LimitingReportingGroup", "")

			sSelector = parentElement.Current.GetAttribute("Selector", "")
			sSelectionGroups = parentElement.Current.GetAttribute("SG", "")

			' Under showAllItems both targets stay 0, which later means NumToSelect and
			' PointsToSelect impose no limit.
			If Not Me.showAllItems Then
				' DualTerm: Raw Score Selection
				tdsNumberToSelect = parentElement.Current.GetAttribute("NumToSelect", "")
				tdsPointsToSelect = parentElement.Current.GetAttribute("PointsToSelect", "")

				If VELTADORUtility.IsStringNumeric(tdsNumberToSelect) Then
					iNumToSelect = Convert.ToInt32(tdsNumberToSelect)
				End If

				If VELTADORUtility.IsStringNumeric(tdsPointsToSelect) Then
					numToSelectPts = Convert.ToDecimal(tdsPointsToSelect, CultureInfo.InvariantCulture)

					If numToSelectPts > 0 Then
						isPointsSelection = True
					End If
				End If

				' Raise error if both PointsToSelect AND NumToSelect are specified and valid (> 0)
				If (numToSelectPts > 0) AndAlso (iNumToSelect > 0) Then
					' Only one of NumToSelect and PointsToSelect may be above zero. A zero or
					' non-numeric value in either counts as absent.
					Throw New Exception("Both PointsToSelect and NumToSelect were specified. These two properties are mutually exclusive.")
				End If

				' BA Item Selection Block: Possibility that BA will remove status tracking; will 
				' need to go another route for determing "lock in"
				' ignore SB for points selection
				If (iNumToSelect > 0) AndAlso (mlngCandidateId <> 0) AndAlso (parentElement.Current.GetAttribute("SB", "").Equals("1", StringComparison.Ordinal)) Then
					blockSelect = True
					selName = parentElement.Current.GetAttribute("Name", "")
				End If ' If (iNumToSelect > 0) AndAlso (mlngCandidateId <> 0) AndAlso ...
			End If ' If Not Me.showAllItems Then

		End If ' If parentElement.MoveNext Then

		' Only random selection if this is the first time delivering this test and it is
		' not in sequential mode
		bGlobalRandom = (Me.mxmlMapping Is Nothing OrElse Me.isIncorrectRedeliver) AndAlso (Me.iForceSequential = 0) AndAlso (sSelector.Equals("RANDOM", StringComparison.OrdinalIgnoreCase))

		' BA Item Selection Block: Determine the minimum items available 
		' for randomizing (used later for determining the number sets, items and scenarios to choose)
		If (bGlobalRandom AndAlso (Not String.IsNullOrEmpty(sSelectionGroups))) Then

			' Parse through the selection groups and determine the groups available for selection
			aSelectionGroups = sSelectionGroups.Split(",;".ToCharArray)
			' SG holds triples of key, number to select and number available, separated by
			' commas or semicolons. A trailing incomplete triple is ignored, and non-numeric
			' counts throw. For example, "A,2,5;B,1,3" gives A (Count 2, TotalAvailable 5) and
			' B (Count 1, TotalAvailable 3), and availableItems becomes (5 - 2) + (3 - 1) = 5.
			' The groups are then sorted by key so parent lookups can use BinarySearch.
			Dim iLen As Integer = aSelectionGroups.Length

			If (iLen > 0) Then
				ReDim aSeqSelectionData(iLen \ 3 - 1)

				For i As Integer = 0 To iLen - 3 Step 3
					Dim idx As Integer = i \ 3

					Dim itemsAvailable As Integer = Convert.ToInt32(aSelectionGroups(i + 2))

					aSeqSelectionData(idx).Key = aSelectionGroups(i)
					aSeqSelectionData(idx).Count = Convert.ToInt32(aSelectionGroups(i + 1))

					' set initial values that will be used when determining selections
					aSeqSelectionData(idx).TotalSelected = 0
					aSeqSelectionData(idx).TotalAvailable = itemsAvailable

					' increment total available and subtract total to select
					availableItems += (itemsAvailable - aSeqSelectionData(idx).Count)

					' set to zero for initial selections
					aSeqSelectionData(idx).SelectionAttempts = 0
				Next

				' Sort the selection groups for parent lookup
				Array.Sort(aSeqSelectionData, New SelectionGroupDataSort())
			End If ' If (iLen > 0)
		End If ' If (bGlobalRandom AndAlso (Not String.IsNullOrEmpty(sSelectionGroups)))

		Dim numRandItems As Integer = 0, numItems As Integer = 0, numScenarios As Integer = 0, numAttachedItems As Integer = 0
		Dim numUnavailable As Integer = 0

		' Size the temp arrays to the number of child elements
		ReDim aSeq(childElements.Count - 1)

		' 10.2 BA ------
		If bGlobalRandom Then
			ReDim aSeqItems(childElements.Count - 1)
			ReDim aSeqScenarios(childElements.Count - 1)
			ReDim aSeqForcedElements(childElements.Count - 1)
		End If

		' BA Item Selection Block
		If (blockSelect) Then
			' The stored list is comma separated and is sorted so the search below can use
			' BinarySearch.
			blockSelection = mobjStorage.GetBlockedSelections(mlngCandidateId, selName).Split(",".ToCharArray())

			' sort the selected items for faster look ups
			Array.Sort(Of String)(blockSelection, StringComparer.OrdinalIgnoreCase)
		End If ' If (blockSelect)

		While childElements.MoveNext

			Dim cSelectionWeight As Decimal = 0
			Dim objectTotal As Integer = 0
			Dim sElementKey As String = childElements.Current.GetAttribute("Key", "")
			Dim sElementName As String = childElements.Current.GetAttribute("Name", "")

			' BA Support (3rd party compliance)
			Dim sBAProctor As String = childElements.Current.GetAttribute("PT", "")
			Dim proctorMode As String = childElements.Current.GetAttribute("ProctorMode", "")
			Dim isBAProctorMode As Boolean = (Not String.IsNullOrEmpty(sBAProctor)) AndAlso (sBAProctor.Equals("1", StringComparison.Ordinal))

			Dim existingElement As XmlElement = Nothing
			Dim existingSequence As Integer = 0
			Dim proctorModeFlag As Integer = -1

			' A ProctorMode of -1 (absent) matches both proctor and non-proctor delivery. A
			' non-numeric value throws.
			If (Not String.IsNullOrEmpty(proctorMode)) Then
				proctorModeFlag = Convert.ToInt32(proctorMode)
			End If ' If (Not String.IsNullOrEmpty(proctorMode))

			sType = childElements.Current.GetAttribute("OT", "")

			If (VELTADORUtility.IsStringNumeric(sType)) Then
				objectTotal = Convert.ToInt32(sType)
			End If

			' Only Active="0" makes a child inactive; a missing attribute counts as active.
			Dim active As Boolean = Not childElements.Current.GetAttribute("Active", "").Equals("0", StringComparison.Ordinal)

			If Me.mxmlMapping IsNot Nothing Then
				' Mapping entries are found by Key, then by Name. Both are placed inside a
				' single-quoted XPath literal, so they must not contain a single quote.
				existingElement = DirectCast(Me.mxmlMapping.DocumentElement.SelectSingleNode("*[@Key='" & sElementKey & "']"), XmlElement)
				If (existingElement Is Nothing) Then
					existingElement = DirectCast(Me.mxmlMapping.DocumentElement.SelectSingleNode("*[@Name='" & sElementName & "']"), XmlElement)
				End If ' End If (existingElement Is Nothing)
			End If ' If Me.mxmlMapping IsNot Nothing

			' Grouping objects and showAllItems bypass these rules. Otherwise an active child
			' is dropped when a mapping exists and an Item is missing from it (on incorrect
			' redelivery only discrete items are dropped this way). It is also dropped when it
			' is an essay or responsive-math object and the matching override flag is set,
			' when PT="1" and the audio-check override is set, or when its ProctorMode of 0 or
			' 1 does not match the proctor setting.
			If (active) AndAlso (objectTotal <> CInt(DeliveryConstants.ObjectTypes.OBJ_NUMBER_GROUPING)) AndAlso (objectTotal <> CInt(DeliveryConstants.ObjectTypes.OBJ_RATIONALE_GROUPING)) AndAlso (Not Me.showAllItems) Then
				If ((Me.mxmlMapping IsNot Nothing) AndAlso (childElements.Current.Name.Equals("Item", StringComparison.Ordinal)) AndAlso ((objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_ITEM_DISCRETE)) OrElse (Not Me.isIncorrectRedeliver)) AndAlso (existingElement Is Nothing)) OrElse
					((objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_ESSAY)) AndAlso ((Me.lTestOverrides And CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_INCLUDE_ESSAY_ITEMS)) = CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_INCLUDE_ESSAY_ITEMS))) OrElse
					((objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_RESPONSIVE_MATH)) AndAlso ((Me.lTestOverrides And CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_INCLUDE_EE)) = CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_INCLUDE_EE))) OrElse
					((isBAProctorMode) AndAlso ((Me.lTestOverrides And CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_AUDIO_CHECK)) = CInt(DeliveryConstants.TestOverridesFlags.TDELIVER_OVERRIDE_AUDIO_CHECK))) OrElse
					((Me.isProctor) AndAlso (proctorModeFlag = 0)) OrElse
					((Not Me.isProctor) AndAlso (proctorModeFlag = 1)) Then
					active = False
				End If
			End If ' End If (active AndAlso (objectTotal <> CInt(ObjectTypes.OBJ_NUMBER_GROUPING)) AndAlso (objectTotal <> CInt(ObjectTypes.OBJ_RATIONALE_GROUPING)))

			If (active) Then

				If (existingElement IsNot Nothing) Then
					existingSequence = Convert.ToInt32(VELTADORUtility.GetAttributeValue(existingElement, "Order", "0"))
				End If ' If (existingElement IsNot Nothing)

				' Begin 10.2 BA ------
				If (bGlobalRandom) AndAlso ((objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_ITEM_SET_TOP_LEVEL)) OrElse (objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_SCENARIO_TOP_LEVEL))) Then
					' Under random selection, top-level sets and scenarios are not drawn;
					' every active one is kept. Sets are placed first, and scenarios are
					' appended after all drawn and forced elements.
					If (objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_ITEM_SET_TOP_LEVEL)) Then
						aSeqItems(numItems).Key = childElements.Current.GetAttribute("Key", "")
						aSeqItems(numItems).ObjectType = objectTotal
						' MTS - Handle reporting groups for item sets.
						aSeqItems(numItems).SelectionWeight = 0
						aSeqItems(numItems).RawMaxScore = 0
						If Not Me.isIncorrectRedeliver AndAlso Me.mxmlMapping Is Nothing Then
							aSeqItems(numItems).Sequence = numItems + 1
						Else
							aSeqItems(numItems).Sequence = existingSequence
						End If

						aSeqItems(numItems).SelectionGroupParent = childElements.Current.GetAttribute("SGP", "")

						' MTS - Place the reporting group attribute on the selected object
						aSeqItems(numItems).ReportingGroups = childElements.Current.GetAttribute("RP", "")
						aSeqItems(numItems).IsBlockedSelection = False
						numItems += 1

					ElseIf (objectTotal = CInt(DeliveryConstants.ObjectTypes.OBJ_SCENARIO_TOP_LEVEL)) Then
						aSeqScenarios(numScenarios).Key = childElements.Current.GetAttribute("Key", "")
						aSeqScenarios(numScenarios).ObjectType = objectTotal
						' MTS - Handle reporting groups for scenarios.
						aSeqScenarios(numScenarios).SelectionWeight = 0
						aSeqScenarios(numScenarios).Sequence = 0
						aSeqScenarios(numScenarios).RawMaxScore = 0
						aSeqScenarios(numScenarios).SelectionGroupParent = childElements.Current.GetAttribute("SGP", "")
						' MTS - Place the reporting group attribute on the selected object
						aSeqScenarios(numScenarios).ReportingGroups = childElements.Current.GetAttribute("RP", "")
						aSeqScenarios(numScenarios).IsBlockedSelection = False
						numScenarios += 1
					End If ' If (objectTotal = OBJ_ITEM_SET_TOP_LEVEL) ElseIf (objectTotal = OBJ_SCENARIO_TOP_LEVEL)

				ElseIf (bGlobalRandom) AndAlso (childElements.Current.GetAttribute("SR", "").Equals("1", StringComparison.Ordinal)) AndAlso (mxmlMapping Is Nothing) Then
					' SR="1" on a first delivery marks an element that is always included. It
					' is counted against its parent selection group before drawing, so draws
					' see that group as partly filled.
					aSeqForcedElements(numAttachedItems).Key = childElements.Current.GetAttribute("Key", "")
					aSeqForcedElements(numAttachedItems).ObjectType = objectTotal
					aSeqForcedElements(numAttachedItems).SelectionGroupParent = childElements.Current.GetAttribute("SGP", "")
					aSeqForcedElements(numAttachedItems).IsBlockedSelection = False

					' MTS - Include the reporting groups with the raw item
					aSeqForcedElements(numAttachedItems).ReportingGroups = childElements.Current.GetAttribute("RP", "")

					' BA Item Assessor
					aSeqForcedElements(numAttachedItems).RawMaxScore = 1

					Dim rawMaxScore As String = childElements.Current.GetAttribute("RawMaxScore", "")

					If (VELTADORUtility.IsStringNumeric(rawMaxScore)) Then
						aSeqForcedElements(numAttachedItems).RawMaxScore = Convert.ToDecimal(rawMaxScore, CultureInfo.InvariantCulture)
					End If ' If (IsStringNumeric(rawMaxScore))

					' Increment the selection attempts and selections of the parent group
					If (aSeqSelectionData IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(aSeqForcedElements(numAttachedItems).SelectionGroupParent)) Then
						Dim idxSD As Integer = Array.BinarySearch(aSeqSelectionData, aSeqForcedElements(numAttachedItems).SelectionGroupParent, New SelectionGroupDataSearch())

						If (idxSD >= 0) Then
							aSeqSelectionData(idxSD).SelectionAttempts += 1
							aSeqSelectionData(idxSD).TotalSelected += 1
						End If ' If (idxSD >= 0)
					End If

					numAttachedItems += 1

				Else
					aSeq(numRandItems).Key = childElements.Current.GetAttribute("Key", "")
					aSeq(numRandItems).ObjectType = objectTotal
					aSeq(numRandItems).Enemies = childElements.Current.GetAttribute("Enemies", "")
					' MTS - Configure the RP attribute by tracking in the parent object
					aSeq(numRandItems).ReportingGroups = childElements.Current.GetAttribute("RP", "")

					' BA Item Assessor
					aSeq(numRandItems).RawMaxScore = 1

					Dim sRawMaxScore As String = childElements.Current.GetAttribute("RawMaxScore", "")

					If (VELTADORUtility.IsStringNumeric(sRawMaxScore)) Then
						aSeq(numRandItems).RawMaxScore = Convert.ToDecimal(sRawMaxScore, CultureInfo.InvariantCulture)
					End If ' If (IsStringNumeric(sRawMaxScore))

					' Once a candidate with a positive SW is seen, a later one without a
					' positive weight throws. The running total may not pass 100, and under
					' random selection it must end at exactly 100.
					sSelectionWeight = childElements.Current.GetAttribute("SW", "")

					If (VELTADORUtility.IsStringNumeric(sSelectionWeight)) Then
						cSelectionWeight = Convert.ToDecimal(sSelectionWeight, CultureInfo.InvariantCulture)
					End If ' If (IsStringNumeric(sSelectionWeight))

					If (cSelectionWeight > 0) Then
						aSeq(numRandItems).SelectionWeight = cSelectionWeight
						cGroupTotalWeight += cSelectionWeight
						bGroupWeighted = True

						If (cGroupTotalWeight > 100) Then
							Throw New Exception("Selection weights exceed 100%.")

						End If ' If (cGroupTotalWeight > 100)
					Else
						If (bGroupWeighted) Then
							Throw New Exception("Not all selectable groups have a selection weight.")

						End If ' If (bGroupWeighted)

						aSeq(numRandItems).SelectionWeight = 0

					End If ' If (cSelectionWeight > 0)

					aSeq(numRandItems).SelectionGroupParent = childElements.Current.GetAttribute("SGP", "")

					' Sequence comes from the mapping's Order when a prior delivery is
					' replayed, and from document position when selection is not random. Under
					' random selection it stays 0 until the candidate is drawn.
					If (Not Me.isIncorrectRedeliver) AndAlso (Me.mxmlMapping IsNot Nothing) Then
						aSeq(numRandItems).Sequence = existingSequence

					ElseIf (Not bGlobalRandom) Then
						aSeq(numRandItems).Sequence = numRandItems + 1

					End If

					' With block selection on, item candidates whose Name is in the
					' candidate's stored list are marked. numUnavailable counts them for the
					' reuse allowance.
					If (blockSelect) AndAlso (objectTotal <> CInt(DeliveryConstants.ObjectTypes.OBJ_ITEM_SET_TOP_LEVEL)) AndAlso (objectTotal <> CInt(DeliveryConstants.ObjectTypes.OBJ_SCENARIO_TOP_LEVEL)) Then
						' block selection
						Dim itemName As String = childElements.Current.GetAttribute("Name", "")
						aSeq(numRandItems).Name = itemName

						' Uses the same case-insensitive comparer as the sort; a different
						' comparer would make BinarySearch miss names.
						If (Array.BinarySearch(Of String)(blockSelection, itemName, StringComparer.OrdinalIgnoreCase) >= 0) Then
							aSeq(numRandItems).IsBlockedSelection = True
							numUnavailable += 1
						Else
							aSeq(numRandItems).IsBlockedSelection = False
						End If ' If (Array.BinarySearch(Of String)(blockSelection, itemName, StringComparer.OrdinalIgnoreCase) >= 0)
					Else
						aSeq(numRandItems).IsBlockedSelection = False
					End If ' If (blockSelect) AndAlso (objectTotal <> OBJ_ITEM_SET_TOP_LEVEL) AndAlso (objectTotal <> OBJ_SCENARIO_TOP_LEVEL)

					numRandItems += 1

				End If
			End If ' If (active)

		End While ' While childElements.MoveNext

		' With a mapping present, unless this is a random redelivery, every active child is
		' kept with its mapped Order instead of being drawn. An empty pool yields an empty
		' array.
		If ((Not Me.isIncorrectRedeliver) OrElse (Not bGlobalRandom)) AndAlso (Me.mxmlMapping IsNot Nothing) Then
			' If a map, copy sequence into aSeqItems
			ReDim Preserve aSeq(numRandItems - 1)
			aSeqItems = aSeq

		ElseIf (bGlobalRandom) Then
			' BA item selection
			' Begin 10.2 BA ------
			Dim numPreselected As Integer = numItems
			' numPreselected is the number of top-level sets already placed in aSeqItems. They
			' keep the sequences given during the scan.
			Dim numSelected As Integer = 0

			ReDim Preserve aSeq(numRandItems - 1)
			ReDim Preserve aSeqForcedElements(numAttachedItems - 1)

			If (bGroupWeighted) Then
				If (cGroupTotalWeight < 100) Then
					Throw New Exception("Selection does not equal 100%.")
				End If ' If (cGroupTotalWeight < 100)
			End If

			If (iNumToSelect = 0) AndAlso (numToSelectPts = 0) Then
				tdsSelection = False
			End If

			' Forced elements count toward the quota, and availableItems (the group members
			' the selection groups leave out) is subtracted. For example, 8 candidates, 2
			' forced elements and availableItems 3 allow at most 7: the draw loop picks 5 and
			' the forced elements supply 2. With neither NumToSelect nor PointsToSelect set,
			' the quota becomes this full amount.
			If ((iNumToSelect = 0) AndAlso (numToSelectPts = 0)) OrElse (iNumToSelect > (aSeq.Length + aSeqForcedElements.Length - availableItems)) Then
				iNumToSelect = aSeq.Length + aSeqForcedElements.Length - availableItems
			End If

			' If the top level (or Question Pool level) selection already
			' includes being larger than the number to select, do not select more items.
			If reportingGroupCounts.ContainsKey(limitingReportingGroup) Then
				' reportingGroupCounts only gains keys from getElementSequence, which drops
				' empty names, so a missing LimitingReportingGroup never reduces the quota.
				' Otherwise items or points already counted for that group are subtracted; for
				' example, NumToSelect 10 with 4 already counted leaves 6. The points map
				' always has the key when the counts map does.
				If (numToSelectPts = 0) Then
					iNumToSelect = Math.Max(0, iNumToSelect - reportingGroupCounts(limitingReportingGroup))
				Else
					numToSelectPts = Math.Max(0, numToSelectPts - reportingGroupPoints(limitingReportingGroup))
				End If
			End If ' If reportingGroupCounts.ContainsKey(limitingReportingGroup)

			' Number of previously delivered (blocked) candidates that may still be drawn: the
			' quota plus the blocked count minus all candidates, floored at zero. For example,
			' selecting 5 of 8 candidates with 4 blocked gives 5 + 4 - 8 = 1, so one blocked
			' item can be reused because only 4 unblocked ones exist.
			Dim numSeqElements As Integer = iNumToSelect + numUnavailable - aSeq.Length

			' Begin BA item block selection --------
			Dim sbSelectionName As New StringBuilder()

			If (numSeqElements < 0) Then
				numSeqElements = 0
			End If ' If (numSeqElements < 0)

			' Draws continue until the candidates run out or the target is met. In points mode
			' that means while points remain; otherwise it means while the quota exceeds the
			' forced elements, which are added after the loop.
			While (aSeq.Length > 0) AndAlso ((numToSelectPts > 0) OrElse (iNumToSelect > numAttachedItems))
				' This is the random element selection chosen
				Dim randValue As Integer

				If Not bGroupWeighted OrElse aSeq.Length = 1 Then
					randValue = VELTADORUtility.rndGen.Next(0, aSeq.Length)
				Else
					Dim groupWeight As Decimal = 0
					' Weighted roulette draw. A point is chosen in [0, remaining total
					' weight), and the first candidate whose running weight reaches it wins.
					' For example, weights 50, 30 and 20 with a random 0.6 give 60, which
					' lands on the second candidate (running totals 50, 80). The total then
					' drops to 70, so later draws span only the remaining weights.
					Dim sumWeight As Decimal = Convert.ToDecimal(
						(VELTADORUtility.rndGen.NextDouble() * Convert.ToDouble(cGroupTotalWeight, CultureInfo.InvariantCulture)),
						CultureInfo.InvariantCulture)

					' Caps the point at the total in case the Double to Decimal conversion
					' rounds it above.
					If sumWeight > cGroupTotalWeight Then
						sumWeight = cGroupTotalWeight
					End If

					For s As Integer = 0 To aSeq.Length - 1

						groupWeight += aSeq(s).SelectionWeight

						' Once we approach a weight, minus the weight from the total and
						' move on to the next randomly selected element
						If sumWeight <= groupWeight Then
							cGroupTotalWeight -= aSeq(s).SelectionWeight
							randValue = s
							Exit For
						End If
					Next
				End If

				' Track the selection of the group level and increment the number selected
				Dim selected As Boolean = True

				Dim selectionGroupParent As Integer = -1

				Dim selectingGroupParent As Boolean = False

				' BA Item Assessor
				' This is now no longer a reset everything, so need to check to see if group has already been maxed out due to Item selection
				If (selected) AndAlso (aSeqSelectionData IsNot Nothing) Then
					' A pick is accepted only while its parent group is under its Count and
					' has had fewer attempts than TotalAvailable, and every pick counts as an
					' attempt. TotalSelected is raised here and lowered again below if an
					' enemy or block check rejects the pick.
					If (Not String.IsNullOrEmpty(aSeq(randValue).SelectionGroupParent)) Then
						selectionGroupParent = Array.BinarySearch(aSeqSelectionData, aSeq(randValue).SelectionGroupParent, New SelectionGroupDataSearch())

						If (selectionGroupParent >= 0) Then
							If (aSeqSelectionData(selectionGroupParent).TotalSelected < aSeqSelectionData(selectionGroupParent).Count) AndAlso (aSeqSelectionData(selectionGroupParent).SelectionAttempts < aSeqSelectionData(selectionGroupParent).TotalAvailable) Then
								aSeqSelectionData(selectionGroupParent).TotalSelected += 1
								selectingGroupParent = True
							Else
								selected = False
							End If

							aSeqSelectionData(selectionGroupParent).SelectionAttempts += 1
						End If
					End If
				End If

				' Remove from aSeq if enemies are already selected
				If tdsSelection AndAlso enemyKeys.Count > 0 AndAlso enemyKeys.IndexOfKey(aSeq(randValue).Key) >= 0 Then
					' Enemy exclusion applies only when a count or points target was given.
					' enemyKeys lives as long as the instance, so enemies of items picked in
					' earlier pools also keep items out of later pools.
					selected = False
				End If

				' Begin BA block item selection - This should only occur when blockSelect = True
				' Scenarios or Item Sets need no special processing for block selection
				If (selected) AndAlso (blockSelect) Then
					If (aSeq(randValue).IsBlockedSelection) Then
						' checked whether it is the final one, if it is already the final one and cannot find
						' an available one, exit the while loop and redeal
						If (numSeqElements = 0) Then
							' A blocked item is usable only while the reuse allowance computed
							' before the loop is above zero, and each reuse uses one up.
							selected = False
						Else
							numSeqElements -= 1
						End If ' If (numSeqElements = 0)
					End If ' If (aSeq(randValue).IsBlockedSelection)

					' If the item is selected/obtained, indicate the add to 
					' blockSelectItems to be updated in ResultProxyTransform 
					If (selected) Then

						' Names of picked items, including reused blocked ones, are collected
						' as a comma list. After the loop they are stored, so later deliveries
						' to this candidate treat them as blocked.
						If (sbSelectionName.Length > 0) Then
							sbSelectionName.Append(",")
						End If ' If (sbSelectionName.Length > 0)

						sbSelectionName.Append(aSeq(randValue).Name)

					End If ' If (selected)
				End If ' If (selected) AndAlso (blockSelect)
				' End BA block item selection

				' decrement if selection is not selected for any parental limitations
				If (selectingGroupParent) AndAlso (Not selected) Then
					aSeqSelectionData(selectionGroupParent).TotalSelected -= 1
				End If ' (selectingGroupParent) AndAlso (Not selected)

				' In points mode a pick is kept only if its RawMaxScore fits in the remaining
				' points. The last candidate is the exception and is kept even if it
				' overshoots: 3 points left and a final candidate worth 4 leaves -1, which
				' ends the loop.
				If selected Then

					' DualTerm -- Only include items that do not exceed the points to select
					If (Not isPointsSelection) OrElse (aSeq.Length = 1) OrElse (aSeq(randValue).RawMaxScore <= numToSelectPts) Then
						' Ensure that the number to select value is honored regardless of whether or not the number of available
						' items remaining may be greater than the number that can be obtained if all remaining items are chosen
						aSeqItems(numItems).Key = aSeq(randValue).Key
						aSeqItems(numItems).ObjectType = aSeq(randValue).ObjectType

						' Include the RP data from the child since RP data will be included at the leaf level
						aSeqItems(numItems).ReportingGroups = aSeq(randValue).ReportingGroups


						' Provisional sequence; the shuffle below rewrites it when forced
						' elements exist.
						aSeqItems(numItems).Sequence = numItems + 1

						Dim strEnemies As String = aSeq(randValue).Enemies

						numItems += 1
						numSelected += 1

						If Not isPointsSelection Then
							iNumToSelect -= 1
						Else
							numToSelectPts -= aSeq(randValue).RawMaxScore
						End If

						' Add the selected item's enemies to the enemiesKeys
						If Not String.IsNullOrWhiteSpace(strEnemies) Then
							' Only the whole list is trimmed, not each entry, so each entry
							' must match a Key exactly.
							Dim asEnemies() As String = strEnemies.Trim().Split(",".ToCharArray)
							For Each enemyKey As String In asEnemies
								If Not enemyKeys.ContainsKey(enemyKey) Then
									enemyKeys.Add(enemyKey, enemyKey)
								End If
							Next
						End If
					End If
				End If

				' Rebuild the array with the randValue removed

				Dim list As New List(Of SequencingData)(aSeq)
				' Every drawn candidate is removed whether kept or not, so each is tried once.
				' The loop therefore ends after at most as many rounds as there were
				' candidates.
				list.RemoveAt(randValue)

				aSeq = list.ToArray()

			End While

			' Exception thrown if the number to select cannot be met by the items available
			If (Not isPointsSelection) AndAlso (iNumToSelect > numAttachedItems) Then
				' A count shortfall throws. In points mode, falling short of the points is not
				' an error.
				Throw New Exception("Unable to successfully select all required items.  Test configuration may need to be examined or updated to properly configure item enemies.")
			End If ' If (Not isPointsSelection) AndAlso (iNumToSelect > numAttachedItems)


			' End 10.2 BA ------

			For iCount As Integer = 0 To numAttachedItems - 1

				' Forced elements follow the drawn items and are counted in numSelected, so
				' the shuffle below mixes them in among the drawn items.
				aSeqItems(numItems).Key = aSeqForcedElements(iCount).Key
				aSeqItems(numItems).ObjectType = aSeqForcedElements(iCount).ObjectType
				aSeqItems(numItems).ReportingGroups = aSeqForcedElements(iCount).ReportingGroups
				aSeqItems(numItems).Sequence = numItems + 1
				numSelected += 1
				numItems += 1

			Next

			' Scenarios go last and are not counted in numSelected, so the shuffle leaves them
			' at the end.
			For iCount As Integer = 0 To numScenarios - 1

				aSeqItems(numItems).Key = aSeqScenarios(iCount).Key
				aSeqItems(numItems).ObjectType = aSeqScenarios(iCount).ObjectType
				aSeqItems(numItems).ReportingGroups = aSeqScenarios(iCount).ReportingGroups
				aSeqItems(numItems).Sequence = numItems + 1
				numItems += 1

			Next

			' End 10.2 BA ------
			ReDim Preserve aSeqItems(numItems - 1)

			' Begin 10.2 BA ------
			' Assign random sequence to the selected items because attached items are forced.
			If (numAttachedItems > 0) Then

				' The shuffle covers only positions after the preselected sets. For example, 2
				' sets and 3 selected elements give the values 3, 4 and 5 in a random order;
				' the values stay unique because only swaps are made. Without forced elements
				' the draw order is already random and no shuffle is done.
				Dim seqArray(numSelected - 1) As Integer
				Dim randInt As Integer = 0
				Dim temp As Integer = 0

				For i As Integer = 0 To numSelected - 1

					seqArray(i) = numPreselected + i + 1

				Next

				For i As Integer = 0 To numSelected - 1

					randInt = VELTADORUtility.rndGen.Next(i, seqArray.Length)
					temp = seqArray(i)
					seqArray(i) = seqArray(randInt)
					seqArray(randInt) = temp

				Next

				For i As Integer = 0 To numSelected - 1

					aSeqItems(numPreselected + i).Sequence = seqArray(i)

				Next

			End If
			' End 10.2 BA ------

			' Block selected items to prevent multiple selections
			If blockSelect AndAlso (sbSelectionName.Length > 0) Then
				mobjStorage.UpdateBlockedSelections(mlngCandidateId, mlngFormId, mlngEventId, selName, sbSelectionName.ToString())
			End If ' If (blockSelect) AndAlso (sbSelectionName.Length > 0)

		Else
			' With no mapping and no random selection, all active candidates are kept in
			' document order.
			aSeqItems = aSeq
		End If

		' Place the result on the stack
		Array.Sort(aSeqItems, New SequencingSort())
		' Sorted by Key with ordinal comparison because selectElement and getElementSequence
		' find entries with BinarySearch using the same ordering. Each push must be matched by
		' one popNumToSelect.
		aSequenceSelection.Add(aSeqItems)

		Return 0

	End Function


	' Performs cleanup after a num to select
	' Removes the top of the array list
	Public Function popNumToSelect() As Double

		' Throws when nothing is pushed; each call must match one pushNumToSelect.
		aSequenceSelection.RemoveAt(aSequenceSelection.Count - 1)
		Return 0

	End Function

	' Starts the answer option locking sequence
	Public Function enterAnswerLock() As Double

		bInAnswerLock = True
		iAnswerLockSeq = 0
		Return Convert.ToDouble(bInAnswerLock)

	End Function

	' Increments the answer option locking sequence index
	Public Function incAnswerLockSequence() As Double

		iAnswerLockSeq += 1
		Return CDbl(iAnswerLockSeq)

	End Function

	' Retrieves the answer option locking sequence index
	Public Function getAnswerLockSequence() As Double

		Return CDbl(iAnswerLockSeq)

	End Function

	' Indicates whether answer option locking is in place
	Public Function inAnswerLock() As Double

		If (bInAnswerLock) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	' Disables answer locking until explicitly enabled again
	Public Function exitAnswerLock() As Double

		bInAnswerLock = False
		iAnswerLockSeq = 0
		Return Convert.ToDouble(bInAnswerLock)

	End Function

	' Adds a new sequence to track
	Public Function pushSequence() As Double

		' Opens a nested counter at 0. Pops must match pushes: popping the base slot leaves
		' the count at -1, and the next access throws.
		aSequence.Add(0)
		iSeqCount += 1
		Return iSeqCount

	End Function

	' Increments the current sequence
	Public Function incSequence() As Double

		' The list holds boxed Integers, so the value is converted before adding.
		aSequence(iSeqCount) = Convert.ToInt32(aSequence(iSeqCount)) + 1
		Return CDbl(aSequence(iSeqCount))

	End Function

	' Increments the current overall sequence
	Public Function incOverallSequence() As Double

		iOverallSequence += 1
		Return CDbl(iOverallSequence)

	End Function

	' Sets the current sequence
	Public Sub setSequence(ByVal sequence As Integer)

		aSequence(iSeqCount) = sequence

	End Sub

	' Sets the current overall sequence
	Public Sub setOverallSequence(ByVal sequence As Integer)
		iOverallSequence = sequence
	End Sub

	' Returns the current sequence
	Public Function getSequence() As Double

		Return CDbl(aSequence(iSeqCount))

	End Function

	' Returns the current overall sequence
	Public Function getOverallSequence() As Double
		Return CDbl(iOverallSequence)
	End Function

	' Returns an index for the counting group used to gather per group scoring data
	Public Function getCountingGroupIndex() As Double

		' Indexes start at 1, and every call yields a new one.
		iTotalCountingGroups += 1
		Return CDbl(iTotalCountingGroups)

	End Function

	' Performs cleanup of a sequence
	' Removes the top of the array list and decrements the array count
	Public Function popSequence() As Double

		' Returns the closed counter's final value.
		Dim nTemp As Integer = Convert.ToInt32(aSequence(iSeqCount))

		aSequence.RemoveAt(iSeqCount)
		iSeqCount -= 1
		Return CDbl(nTemp)

	End Function

	' Adds a new secondary sequence to track
	Public Function pushSecSequence() As Double
		aSecSequence.Add(0)
		iSecSeqCount += 1
		Return CDbl(iSecSeqCount)
	End Function

	' Increments the current secondary sequence
	Public Function incSecSequence() As Double
		aSecSequence(iSecSeqCount) = Convert.ToInt32(aSecSequence(iSecSeqCount)) + 1
		Return CDbl(aSecSequence(iSecSeqCount))
	End Function

	' Returns the current secondary sequence
	Public Function getSecSequence() As Double
		Return CDbl(aSecSequence(iSecSeqCount))
	End Function

	' Performs cleanup of a secondary sequence
	' Removes the top of the array list and decrements the array count
	Public Function popSecSequence() As Double
		Dim nTemp As Integer
		nTemp = Convert.ToInt32(aSecSequence(iSecSeqCount))
		aSecSequence.RemoveAt(iSecSeqCount)
		iSecSeqCount -= 1
		Return CDbl(nTemp)
	End Function

	' Adds a new sequence for scenario to track
	Public Function pushScenSequence() As Double

		aScenSequence.Add(0)
		iScenSeqCount += 1
		Return CDbl(iScenSeqCount)

	End Function

	' Increments the current scenario sequence
	Public Function incScenSequence() As Double

		aScenSequence(iScenSeqCount) = Convert.ToInt32(aScenSequence(iScenSeqCount)) + 1
		Return CDbl(aScenSequence(iScenSeqCount))

	End Function

	' Returns the current scenario sequence
	Public Function getScenSequence() As Double

		Return CDbl(aScenSequence(iScenSeqCount))

	End Function

	' Performs cleanup of a scenario sequence
	' Removes the top of the array list and decrements the array count
	Public Function popScenSequence() As Double

		Dim nTemp As Integer = Convert.ToInt32(aScenSequence(iScenSeqCount))

		aScenSequence.RemoveAt(iScenSeqCount)
		iScenSeqCount -= 1
		Return CDbl(nTemp)

	End Function

	' Adds a new inner secondary sequence to track
	Public Function pushInSecSequence() As Double
		aISecSequence.Add(0)
		iISecSeqCount += 1
		Return CDbl(iISecSeqCount)
	End Function

	' Increments the current inner secondary sequence
	Public Function incInSecSequence() As Double
		aISecSequence(iISecSeqCount) = Convert.ToInt32(aISecSequence(iISecSeqCount)) + 1
		Return CDbl(aISecSequence(iISecSeqCount))
	End Function

	' Returns the current inner secondary sequence
	Public Function getInSecSequence() As Double
		Return CDbl(aISecSequence(iISecSeqCount))
	End Function

	' Performs cleanup of an inner secondary sequence
	' Removes the top of the array list and decrements the array count
	Public Function popInSecSequence() As Double
		Dim nTemp As Integer
		nTemp = Convert.ToInt32(aISecSequence(iISecSeqCount))
		aISecSequence.RemoveAt(iISecSeqCount)
		iISecSeqCount -= 1
		Return CDbl(nTemp)
	End Function

	' Returns the sequence for a given element
	Public Function getElementSequence(ByVal key As String, ByVal rawMaxScore As Double) As Double

		' Returns the element's sequence from the most recent pushed selection, or 0 when its
		' Key is not there; a selection must already be pushed. Each call for a selected key
		' adds to that key's reporting-group totals, so calling it twice for one element
		' counts it twice. These totals reduce later LimitingReportingGroup quotas.
		Dim dblSequence As Double = 0

		Dim secElementIndex As Integer
		Dim primaryCount As Integer

		primaryCount = aSequenceSelection.Count - 1
		Dim secondary() As SequencingData = DirectCast(aSequenceSelection(primaryCount), SequencingData())

		' A NaN score is counted as 1 point.
		If (Double.IsNaN(rawMaxScore)) Then
			rawMaxScore = 1
		End If

		If (secondary IsNot Nothing) Then
			secElementIndex = Array.BinarySearch(secondary, key, New SequencingSearch())

			If (secElementIndex >= 0) Then

				dblSequence = secondary(secElementIndex).Sequence

				' RP lists reporting groups separated by "~~"; empty names are dropped. Each
				' listed group gains 1 count and rawMaxScore points.
				Dim rps As String() = secondary(secElementIndex).ReportingGroups.Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)

				For Each reportingGroup As String In rps

					If reportingGroupCounts.ContainsKey(reportingGroup) Then
						reportingGroupCounts(reportingGroup) += 1
					Else
						reportingGroupCounts.Add(reportingGroup, 1)
					End If

					If reportingGroupPoints.ContainsKey(reportingGroup) Then
						reportingGroupPoints(reportingGroup) += Convert.ToDecimal(rawMaxScore)
					Else
						reportingGroupPoints.Add(reportingGroup, Convert.ToDecimal(rawMaxScore))
					End If

				Next
			End If

		End If

		Return dblSequence

	End Function

	' Increments the total number of scripted sets selected during delivery
	Public Function incTotalScriptSelected() As Double

		iTotalScriptSelected += 1
		Return CDbl(iTotalScriptSelected)

	End Function

	Public Function incTotalItems(ByVal dblObjectType As Double, ByVal dblPretest As Double) As Double

		' Every call counts toward total items; only discrete items are classified. Tutorial
		' takes precedence over survey. Otherwise items outside NoNav count as questions, and
		' the essay and pretest counts are subsets of those. A NaN or zero pretest value is
		' not pretest.
		If (dblObjectType = CDbl(DeliveryConstants.ObjectTypes.OBJ_ITEM_DISCRETE)) Then

			' item
			If (bUnderTutorial) Then
				iTutorialQuestions += 1
			Else
				If (bUnderSurvey) Then
					iSurveyQuestions += 1
				Else
					If Not bNoNav Then
						iTotalQuestions += 1
						If bEssay Then
							iEssayQuestions += 1
						End If
						If Not Double.IsNaN(dblPretest) AndAlso dblPretest <> 0 Then
							iPretestQuestions += 1
						End If
					End If
				End If
			End If

		End If
		iTotalItems += 1
		Return CDbl(iTotalItems)

	End Function

	' Return the number of scripted sets selected during delivery
	Public Function getTotalScriptSelected() As Double

		Return CDbl(iTotalScriptSelected)

	End Function

	Public Function getTotalItems() As Double

		Return CDbl(iTotalItems)

	End Function

	Public Function getTotalQuestions() As Double

		Return CDbl(iTotalQuestions)

	End Function

	Public Function getEssayQuestions() As Double

		Return CDbl(iEssayQuestions)

	End Function

	Public Function getTutorialQuestions() As Double

		Return CDbl(iTutorialQuestions)

	End Function

	Public Function getSurveyQuestions() As Double

		Return CDbl(iSurveyQuestions)

	End Function

	Public Function getPretestQuestions() As Double

		Return CDbl(iPretestQuestions)

	End Function

	Public Function setNoNav() As Double

		' Items counted while NoNav is set stay out of the question totals but still count as
		' items.
		bNoNav = True
		Return Convert.ToDouble(bNoNav)

	End Function

	Public Function unsetNoNav() As Double

		bNoNav = False
		Return Convert.ToDouble(bNoNav)

	End Function

	Public Function setEssay() As Double

		bEssay = True
		Return Convert.ToDouble(bEssay)

	End Function

	Public Function unsetEssay() As Double

		bEssay = False
		Return Convert.ToDouble(bEssay)

	End Function

	Public Function enterTutorial() As Double

		bUnderTutorial = True
		Return Convert.ToDouble(bUnderTutorial)

	End Function

	Public Function inTutorial() As Double

		If (bUnderTutorial) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	Public Function exitTutorial() As Double

		bUnderTutorial = False
		Return Convert.ToDouble(bUnderTutorial)

	End Function

	Public Function enterSurvey() As Double

		bUnderSurvey = True
		Return Convert.ToDouble(bUnderSurvey)

	End Function

	Public Function inSurvey() As Double

		If (bUnderSurvey) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	Public Function exitSurvey() As Double

		bUnderSurvey = False
		Return Convert.ToDouble(bUnderSurvey)

	End Function

	Public Function enterSet() As Double

		bUnderSet = True
		Return Convert.ToDouble(bUnderSet)

	End Function

	' set and discrete item timing
	Public Function defaultDiscreteItemTime() As Double

		Return CDbl(Me.lDefaultDiscreteItemTime)

	End Function

	Public Function defaultSetItemTime() As Double

		Return CDbl(Me.lDefaultSetItemTime)

	End Function

	Public Function inSet() As Double

		If (bUnderSet) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	Public Function exitSet() As Double

		bUnderSet = False
		Return Convert.ToDouble(bUnderSet)

	End Function

	Public Function enterReviewNavigateOnce() As Double

		' After entering, the first inReviewNavigateOnce call returns 0, and later calls
		' return 1 until exit.
		bReviewNavigateOnce = True
		bSkippedFirstReviewNavigateOnce = False
		Return Convert.ToDouble(bReviewNavigateOnce)

	End Function

	Public Function inReviewNavigateOnce() As Double

		If (bReviewNavigateOnce) Then
			If (Not bSkippedFirstReviewNavigateOnce) Then
				bSkippedFirstReviewNavigateOnce = True
				Return 0
			Else
				Return 1
			End If
		Else
			Return 0
		End If

	End Function

	Public Function exitReviewNavigateOnce() As Double

		bReviewNavigateOnce = False
		Return Convert.ToDouble(bReviewNavigateOnce)

	End Function

	Friend WriteOnly Property Key() As String
		Set(ByVal Value As String)
			sKey = Value
		End Set
	End Property

	Friend WriteOnly Property URID() As String
		Set(ByVal Value As String)
			sUrid = Value
		End Set
	End Property

	Friend WriteOnly Property TestOptions() As Long
		Set(ByVal Value As Long)
			lTestOptions = Value
		End Set
	End Property

	Friend WriteOnly Property TestOverrides() As Long
		Set(ByVal Value As Long)
			lTestOverrides = Value
		End Set
	End Property

	Public Function testURID() As String
		Return sUrid
	End Function

	Friend WriteOnly Property ExcludedItems() As String
		Set(ByVal Value As String)

			' Nothing or an empty value leaves any earlier list in place. Names are split on
			' commas without trimming.
			If (Value IsNot Nothing) AndAlso (Value.Length <> 0) Then
				sExcludedItems = Value.Split(",".ToCharArray)

				If (sExcludedItems IsNot Nothing) AndAlso (sExcludedItems.Length <> 0) Then
					' Sorted with the default comparer, which includeItem's BinarySearch also
					' uses; the two must stay the same.
					Array.Sort(sExcludedItems)
				End If
			End If

		End Set
	End Property

	Friend WriteOnly Property SequentialOnly() As Integer
		Set(ByVal Value As Integer)
			iForceSequential = Value
		End Set
	End Property

	''' <summary>
	''' Returns the raw value; any nonzero value disables random selection.
	''' </summary>
	Public Function forceSequential() As Double
		Return iForceSequential
	End Function

	Public Function redelivering() As Double

		If (Me.isIncorrectRedeliver) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	Public Function skipOnSelfPace() As Double

		If ((Me.lTestOptions And CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_BA_SELF_PACED)) = CInt(DeliveryConstants.TestOptionFlags.TDELIVER_OPTION_BA_SELF_PACED)) Then
			Return 1
		Else
			Return 0
		End If

	End Function

	' Initiates the parsing for a given transform
	Public Function getTopElement(ByVal xpathResultNodes As XPathNodeIterator) As XPathNodeIterator

		' Parse each original element in the document and detect any children with Assessor Data subscripts

		If (xpathResultNodes.MoveNext) Then

			' Apply specific query when a number to select tag is encountered
			Dim iXPathNodeIterator As XPathNodeIterator

			' Without a key, the root Group elements that have no Parent are returned.
			If String.IsNullOrEmpty(sKey) Then
				iXPathNodeIterator = xpathResultNodes.Current.Select("Group" & "[not(@Parent)]")

				If (iXPathNodeIterator.Count <> 0) Then
					Return iXPathNodeIterator
				End If
			Else
				' The key is inserted without quotes, so it is evaluated as an XPath
				' expression and a numeric key compares as a number. Nothing is returned when
				' no element matches.
				iXPathNodeIterator = xpathResultNodes.Current.Select("*[@Key=" & sKey & "]")
				If (iXPathNodeIterator.Count <> 0) Then
					Return iXPathNodeIterator
				End If
			End If

		End If

		Return Nothing

	End Function

	' Selects an element based on a prior number to select selection
	Public Function selectElement(ByVal element As XPathNodeIterator) As Double

		' Decides whether an element is delivered. Top-level sets and scenarios are delivered
		' unless their ProctorMode conflicts with the proctor setting (ignored under
		' showAllItems), mirroring the rule in pushNumToSelect. Other elements are delivered
		' only if their Key is in the most recent pushed selection; with no selection pushed
		' the answer is 1.
		Dim objType As Integer = 0
		Dim sKey As String = String.Empty
		Dim sType As String

		If (element.MoveNext) Then
			sType = element.Current.GetAttribute("OT", "")
			sKey = element.Current.GetAttribute("Key", "")

			If (VELTADORUtility.IsStringNumeric(sType)) Then
				objType = Convert.ToInt32(sType)
			End If
		End If

		Select Case objType
			Case CInt(DeliveryConstants.ObjectTypes.OBJ_ITEM_SET_TOP_LEVEL), CInt(DeliveryConstants.ObjectTypes.OBJ_SCENARIO_TOP_LEVEL)
				Dim proctorMode As String = element.Current.GetAttribute("ProctorMode", "")
				Dim proctorModeFlag As Integer = -1

				If (Not String.IsNullOrEmpty(proctorMode)) Then
					proctorModeFlag = Convert.ToInt32(proctorMode)
				End If ' If (Not String.IsNullOrEmpty(proctorMode))

				If (Not Me.showAllItems) AndAlso (((isProctor) AndAlso (proctorModeFlag = 0)) OrElse ((Not isProctor) AndAlso (proctorModeFlag = 1))) Then
					Return 0
				End If
			Case Else
				Dim aSelected() As SequencingData = Nothing
				Dim iIndex As Integer

				iIndex = aSequenceSelection.Count - 1

				If iIndex >= 0 Then
					aSelected = DirectCast(aSequenceSelection(iIndex), SequencingData())

					If (aSelected IsNot Nothing) Then
						Return If(Array.BinarySearch(aSelected, sKey, New SequencingSearch()) >= 0, 1, 0)
					Else
						Return 0
					End If
				End If
		End Select

		Return 1

	End Function

	Public Function includeItem(ByVal ItemName As String) As Double

		If sExcludedItems IsNot Nothing AndAlso (sExcludedItems.Length <> 0) Then
			' Returns 0 only for an exact match in the excluded list.
			If (Array.BinarySearch(sExcludedItems, ItemName) >= 0) Then
				Return 0
			End If
		End If

		Return 1
	End Function

	Public Function checkExcludedItems() As Double

		If (sExcludedItems Is Nothing) OrElse (sExcludedItems.Length = 0) Then
			Return 0
		End If

		Return 1

	End Function

End Class
