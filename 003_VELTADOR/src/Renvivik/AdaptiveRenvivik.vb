' Picks the next question for one adaptive section of a test by rebuilding the selection engine's
' whole state from the XML result document on every call. SelectNext reads grade, alignment guide
' and option flags from the result root. It gets an item pool from GetItemPool (cached per request
' context when an HTTP cache exists) and a skill list from LoadSkills (kept as JSON inside the
' result document). It replays the answered items into section and whole-test ability estimates,
' then builds a Session and AdaptiveTestletParameters from test-group attributes and calls
' AssessmentEngine.GetNextItem. A chosen item is inserted into the result tree and stamped with
' ability, error and information values; when nothing is chosen, the group gets its final figures
' instead. The LKS and CurAbil attributes written at the end of one call are what the next call
' reads back.
Imports VELTADOR.Storage
Imports System.Collections.Generic
Imports System.Xml
Imports System.Globalization
Imports VELTADOR.Storage.VELTADORUtility
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Caching
Imports System.Threading
Imports System.Text.RegularExpressions
Imports VELTADOR.ImportPlugin
Imports VELTADOR.Validator
Imports VELTADOR.Scoring
Imports ITS.TagParsing

Imports Newtonsoft.Json

Namespace Renvivik
''' <summary>
''' Holds only settings fixed at construction; answers, abilities and history are read again from
''' the XML on each SelectNext call, so one instance carries no test progress between calls.
''' </summary>
Public Class AdaptiveRenvivik
	''' <summary>
	''' Part of the pool cache key and passed to the trial item finder.
	''' </summary>
	Private _ProgramID As Long
	''' <summary>
	''' Used only in the pool cache key, so pools for differently named forms are cached apart.
	''' </summary>
	Private _FormName As String
	''' <summary>
	''' Passed to storage when loading selection data and skills, and to the helper that inserts
	''' items into the result tree.
	''' </summary>
	Private _FormID As Long
	''' <summary>
	''' Separates this section from the whole test: answered items whose AdSecId equals it feed the
	''' section estimate, and it keys the cache, the testlet state and the testlet parameters.
	''' </summary>
	Private _AdaptiveSectionID As Long
	Private _Language As String
	''' <summary>
	''' Supplies selection data, skills and the resource path used as a cache dependency, and is
	''' handed on to trial item finding, item insertion and item saving.
	''' </summary>
	Private _Storage As IStorage
	Private _IgnoreCache As Boolean
	''' <summary>
	''' Passed through unchanged to TrialItemFinder.
	''' </summary>
	Private _InvalidSelectionOptions As Long

	''' <summary>
	''' Only stores its arguments; no storage or cache work happens until SelectNext is called.
	''' </summary>
	Public Sub New(ByVal ProgramID As Long, ByVal FormName As String, ByVal FormID As Long, ByVal StorageObject As IStorage, ByVal IgnoreCache As Boolean, ByVal Language As String, ByVal InvalidSelectionOptions As Long, ByVal AdaptiveSectionID As Long)
		_ProgramID = ProgramID
		_FormName = FormName
		_FormID = FormID
		_Storage = StorageObject
		_IgnoreCache = IgnoreCache
		_Language = Language
		_InvalidSelectionOptions = InvalidSelectionOptions
		_AdaptiveSectionID = AdaptiveSectionID
	End Sub
	''' <summary>
	''' Returns the pool for this program, form, section, language and alignment settings. It uses
	''' the ASP.NET cache when one is reachable and otherwise builds the pool from storage. If
	''' storage returns fewer than three tables, the result is a pool holding only its difficulty
	''' bounds and Id, and that pool is not cached.
	''' </summary>
	Private Function GetItemPool(ByVal testGroup As XmlElement, _
								 ByVal resultGroup As XmlElement, _
										 ByVal curriculumAlignmentGuideId As Int64, _
										 ByVal grade As Integer, _
										 ByVal gradeLevelRange As Integer, _
										 ByVal useAlignmentGradeLevel As Boolean, _
										 ByVal showOnlySkillsInStandard As Boolean) As ItemPool

		Dim pool As ItemPool = Nothing
		Dim webCache As System.Web.Caching.Cache = Nothing
		' Alignment part of the key. For example, guide 42, grade 3, range 1, True, False gives
		' "|42:3:1:True:False".
		Dim cagKey As String = String.Format("|{0}:{1}:{2}:{3}:{4}", curriculumAlignmentGuideId, grade, gradeLevelRange, useAlignmentGradeLevel, showOnlySkillsInStandard)
		' Uppercased with the invariant culture so casing differences in form name or language hit
		' the same entry. For example, program 7, form "Read", section 2, language "en" and the
		' alignment part above give "7|READ|2|RENVIVIKADAPTIVE|EN|42:3:1:TRUE:FALSE".
		Dim key As String = String.Format("{0}|{1}|{2}|RENVIVIKADAPTIVE|{3}{4}", _ProgramID.ToString(), _FormName, _AdaptiveSectionID.ToString(), _Language, cagKey).ToUpperInvariant()
		Dim itemPoolObject As Object
		' Outside an HTTP request there is no cache, so every call builds a fresh pool from
		' storage.
		If (Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Cache Is Nothing) Then
			webCache = HttpContext.Current.Cache
			itemPoolObject = webCache(key)
			' Only the Insert further down stores an ItemPool under this key, so the cast matches
			' what was cached.
			If Not itemPoolObject Is Nothing Then pool = CType(itemPoolObject, ItemPool)
		End If

		' A cache miss builds a new pool; the storage load below runs under a lock object obtained
		' per key from Utility.GetLockObject.
		If (pool Is Nothing) Then
			'create the item pool instance
			pool = New ItemPool()
			' Bounds come from the result group's adjusted ability attributes, defaulting to -10
			' and 10 logits; SelectNext later clips the section's search ability into this range.
			pool.AdjustedMinimumDifficulty = New Logit(Convert.ToDecimal(GetAttributeValue(resultGroup, "AdjustedMinimumAbility", "-10")))
			pool.AdjustedMaximumDifficulty = New Logit(Convert.ToDecimal(GetAttributeValue(resultGroup, "AdjustedMaximumAbility", "10")))
			' Matches the ItemPoolId of 1 set in the testlet parameters built in SelectNext.
			pool.Id = 1

			'lock while we load the selection data
			SyncLock Utility.GetLockObject(key)
				' Expected layout: table 0 passages, table 1 items, table 2 starting ability.
				' Anything with fewer tables leaves the pool empty.
				Dim selectionData As DataSet = _Storage.GetRenvivikAdaptiveSelectionData(_FormID, _Language, _AdaptiveSectionID, grade, curriculumAlignmentGuideId, gradeLevelRange, useAlignmentGradeLevel, showOnlySkillsInStandard)

				If Not selectionData Is Nothing AndAlso selectionData.Tables.Count >= 3 Then
					Dim passageCount As Integer = selectionData.Tables(0).Rows.Count
					Dim itemCount As Integer = selectionData.Tables(1).Rows.Count
					' A row count despite the name; it only guards the read of row 0 below.
					Dim startingAbility As Integer = selectionData.Tables(2).Rows.Count
					Dim passageStructs As List(Of AdaptivePassageStruct) = New List(Of AdaptivePassageStruct)()
					Dim itemStructs As List(Of AdaptiveItemStruct) = New List(Of AdaptiveItemStruct)()

					If passageCount > 0 Then
						'load the passages
						For Each passageRow As DataRow In selectionData.Tables(0).Rows
							' Each passage takes its ID, entry point and difficulty bounds from
							' the row, with 0 as the second argument and False as the last.
							' SelectNext passes True there for a trial passage that is not in the
							' pool.
							passageStructs.Add(New AdaptivePassageStruct(Convert.ToInt64(passageRow.Item("ID")), _
																		 0, _
																		 Convert.ToDecimal(passageRow.Item("EntryPoint")), _
																		 Convert.ToDecimal(passageRow.Item("MinDifficulty")), _
																		 Convert.ToDecimal(passageRow.Item("MaxDifficulty")), _
																		 False))
						Next
						'apply the passages 
						pool.AddPassages(passageStructs)
					End If

					If itemCount > 0 Then
						'load the items
						For Each itemRow As DataRow In selectionData.Tables(1).Rows
							' Every column is converted directly, so a DBNull value throws and
							' aborts the load before anything is cached. IsPassageItem is set by
							' the object initializer after the constructor runs.
							itemStructs.Add(New AdaptiveItemStruct(Convert.ToInt64(itemRow.Item("ID")), _
																   1, _
																   Convert.ToInt64(itemRow.Item("PassageID")), _
																   Convert.ToInt64(itemRow.Item("SkillID")), _
																   Convert.ToDecimal(itemRow.Item("Difficulty")), _
																   Convert.ToDecimal(itemRow.Item("ExposureShift")), _
																   EItemTypes.Unspecified, _
																   Convert.ToBoolean(itemRow.Item("AudioEnabled")), _
																   New GradeLevel(Convert.ToInt16(itemRow.Item("GradeLevel"))), Convert.ToBoolean(itemRow.Item("ScreenAudioExcluded")), Convert.ToBoolean(itemRow.Item("BraileExcluded"))) With {.IsPassageItem = Convert.ToBoolean(itemRow.Item("IsPassageItem"))})
						Next

						'apply the items
						pool.AddItems(itemStructs)
					End If

					If startingAbility > 0 Then
						' Only the first row is read and extra rows are ignored; with an empty
						' table StartingAbility keeps no value, which SelectNext checks through
						' HasValue.
						pool.StartingAbility = Convert.ToDecimal(selectionData.Tables(2).Rows(0).Item("StartingAbility"))
					End If

					'add to the cache
					If Not webCache Is Nothing Then
						' The entry is dropped when the executing assembly file or the resource
						' file for the document's URID changes, or after the sliding expiration
						' lapses unused. NotRemovable keeps it from being evicted under memory
						' pressure, and Utility.RemovedCallback runs on removal.
						webCache.Insert(key, pool, New CacheDependency(New String() {VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly()), _Storage.GetResourceLocationFromURID(GetAttributeValue(resultGroup.OwnerDocument.DocumentElement, "URID", ""))}), System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration()), System.Web.Caching.CacheItemPriority.NotRemovable, New System.Web.Caching.CacheItemRemovedCallback(AddressOf Utility.RemovedCallback))
					End If
				End If
			End SyncLock
		End If

		' May be an empty pool when storage returned too few tables.
		Return pool
	End Function

	''' <summary>
	''' The first call for a result document queries storage and appends the list as JSON in a
	''' Skills child of the root. Later calls deserialize that element instead. Once stored, the
	''' list is reused even if the grade or alignment arguments differ.
	''' </summary>
	Private Function LoadSkills(ByVal resultDocumentElement As XmlElement, ByVal curriculumAlignmentGuideId As Int64, ByVal gradeLevel As Integer, ByVal gradeLevelRange As Integer, ByVal useAlignmentGradeLevel As Boolean, ByVal showOnlySkillsInStandard As Boolean) As AdaptiveSkillCollection
		' SelectSingleNode returns XmlNode; assigning it to XmlElement relies on implicit
		' narrowing, which compiles only with Option Strict Off.
		Dim skillCache As XmlElement = resultDocumentElement.SelectSingleNode("Skills")
		Dim skillCollection As AdaptiveSkillCollection = Nothing

		If Not skillCache Is Nothing Then
			'we already have the skillCache loaded, so let's populate the collection from the cache to avoid having to go to the database
			skillCollection = JsonConvert.DeserializeObject(Of AdaptiveSkillCollection)(skillCache.InnerText)
		Else
			''if we don't have the skill cache, we need to load the list of skills from the database
			Dim skillData As DataSet = _Storage.GetRenvivikAdaptiveSkills(_FormID, _Language, gradeLevel, curriculumAlignmentGuideId, gradeLevelRange, useAlignmentGradeLevel, showOnlySkillsInStandard)

			'load the skill data
			skillCollection = New AdaptiveSkillCollection()

			' Requires exactly one table with at least one row; anything else throws, so a session
			' is never built with an empty skill list.
			If skillData.Tables.Count = 1 AndAlso skillData.Tables(0).Rows.Count > 0 Then
				' db schema
				' SkillID	int
				' SkillInStandard	bit

				For Each skillRow As DataRow In skillData.Tables(0).Rows
					' SkillInStandard goes through Int32 first so a bit column stored as 0 or 1
					' converts; any nonzero value becomes True.
					skillCollection.Add(New AdaptiveSkillStruct(Convert.ToInt64(skillRow.Item("SkillID")), Convert.ToBoolean(Convert.ToInt32(skillRow.Item("SkillInStandard")))))
				Next
			Else
				' The message carries every lookup parameter so the failing configuration can be
				' found.
				Throw New Exception(String.Format("No renvivik adaptive skills were found for this configuration: formid {0}, language {1}, grade {2}, cagId {3}, gradeRange {4}, useCagGrade {5}, showOnlyStandardSkills {6}", _FormID, _Language, gradeLevel, curriculumAlignmentGuideId, gradeLevelRange, useAlignmentGradeLevel, showOnlySkillsInStandard))
			End If

			'save the skill cache to the resultDocumentElement so we don't have to do another SP call the next time 
			skillCache = resultDocumentElement.OwnerDocument.CreateElement("Skills")
			' Serialized only after a successful load, so a thrown lookup never leaves a Skills
			' element behind.
			skillCache.InnerText = JsonConvert.SerializeObject(skillCollection)
			' Appended to the result document root, so it is saved with the result and the next
			' SelectNext call finds it.
			resultDocumentElement.AppendChild(skillCache)
		End If

		' Returns the deserialized or freshly loaded list; a loaded list always holds at least one
		' skill.
		Return skillCollection
	End Function

	''' <summary>
	''' Turns a comma-separated id list such as "12,34,56" into a history collection. Null, empty or
	''' whitespace input gives an empty collection.
	''' </summary>
	Private Function StringListToItemHistory(ByVal stringList As String) As ItemHistoryCollection
		Dim historyCollection As ItemHistoryCollection = New ItemHistoryCollection()

		If Not String.IsNullOrWhiteSpace(stringList) Then
			' Int64.Parse tolerates spaces around entries such as "12, 34", but an empty entry
			' from "12,,34" or a trailing comma throws FormatException.
			Dim idStrings As String() = stringList.Split(",".ToCharArray())
			Dim ids As List(Of Int64) = idStrings.Select(Function(val) Int64.Parse(val)).ToList()

			For Each id As Int64 In ids
				historyCollection.Add(id)
			Next
		End If

		Return historyCollection
	End Function

	''' <summary>
	''' Returns the element for the newly chosen item, or Nothing when the engine stops selecting.
	''' updateDynamicTestXml is only ever set to True here, never cleared, so the caller must
	''' initialize it. testGroup and resultGroup may be either a section's groups or a passage's
	''' groups nested one level deeper.
	''' </summary>
	Public Function SelectNext(testGroup As XmlElement, resultGroup As XmlElement, resultId As Long, scoring As Report, ByRef updateDynamicTestXml As Boolean) As XmlElement
		'Get the test and result documents
		Dim testGroupDoc As XmlDocument = testGroup.OwnerDocument
		' Both documents are captured before the passage adjustment below reassigns testGroup and
		' resultGroup.
		Dim resultGroupDoc As XmlDocument = resultGroup.OwnerDocument

		' Props items, the Exclude list, CurAbil and the Skills cache all live under this root
		' rather than under the section group.
		Dim resultDocumentElement As XmlElement = resultGroupDoc.DocumentElement

		'Get the grade level
		Dim grade As Short = Convert.ToInt16(GetAttributeValue(resultDocumentElement, "TG", "0"), CultureInfo.InvariantCulture)

		'Get the national grade level
		Dim nationalGradeLevel As Integer = Convert.ToInt32(GetAttributeValue(resultDocumentElement, "NGL", "0"), CultureInfo.InvariantCulture)

		'Get the curriculum alignment guide id
		Dim curriculumAlignmentGuideId As Int64 = Convert.ToInt64(GetAttributeValue(resultDocumentElement, "CAGID", "0"), CultureInfo.InvariantCulture)

		' A missing DOptn attribute reads as 0, which leaves every flag below off.
		Dim selectionDesignOptions As Long = Convert.ToInt64(GetAttributeValue(resultDocumentElement, "DOptn", "0"), CultureInfo.InvariantCulture)
		' Each mask is a single bit, so a flag is True only when that bit is set in DOptn.
		Dim allowCrossGrade As Boolean = (selectionDesignOptions And 549755813888L) = 549755813888L
		Dim showOnlySkillsInStandard As Boolean = (selectionDesignOptions And 68719476736L) = 68719476736L

		'Look under the result for a list of items that cannot be delivered
		Dim excludeListElement As XmlElement = resultDocumentElement.SelectSingleNode("Exclude")

		'Get the "enemies" from the exclude list
		Dim enemies As String = GetElementValue(excludeListElement, "Enemies", "")

		'Get the "enemy passages" from the exclude list
		Dim enemyPassages As String = GetElementValue(excludeListElement, "EnemyPassages", "")

		' These hold Nothing until the response replay below fills them in.
		Dim entireTestAbility As Logit = Nothing, entireTestError As StandardError = Nothing, testletAbility As Logit = Nothing, testletError As StandardError = Nothing, searchAbility As Logit = Nothing
		Dim currentItem As AdaptiveItemStruct = Nothing
		Dim currentPassage As AdaptivePassageStruct = Nothing
		' entryPoint counts the items already under a passage that is still in progress; it stays
		' 0 otherwise.
		Dim entryPoint As Integer = 0, itemResponses As AdaptiveItemResponseCollection = Nothing, testletItemResponses As AdaptiveItemResponseCollection = Nothing, entireTestItemsHistory As ItemHistoryCollection = Nothing, testletItemsHistory As ItemHistoryCollection = Nothing, passageGroup As XmlElement = Nothing
		' A value of "1" means the call came in with a passage's groups. The method then climbs to
		' the enclosing groups for selection and keeps passageGroup for inserting the next
		' question inside the passage.
		Dim passageFlag As Boolean = GetAttributeValue(resultGroup, "Passage", "0").Equals("1")
		' These flags go into the testlet state and are written back only when they turn from off
		' to on at the end.
		Dim doneWithItems As Boolean = GetAttributeValue(resultGroup, "DoneWithItems", "0").Equals("1")
		Dim doneWithTrialItems As Boolean = GetAttributeValue(resultGroup, "DoneWithTrialItems", "0").Equals("1")

		' When this option bit is clear, the grade range passed to GetItemPool and LoadSkills is
		' forced to 0 whatever NGL holds.
		If ((selectionDesignOptions And 274877906944L) = 0L) Then
			nationalGradeLevel = 0
		End If

		' All four collections start empty on each call and are filled only from the XML below.
		itemResponses = New AdaptiveItemResponseCollection()
		testletItemResponses = New AdaptiveItemResponseCollection()
		entireTestItemsHistory = New ItemHistoryCollection()
		testletItemsHistory = New ItemHistoryCollection()

		'If we're in a passage, move up to the enclosing groups
		If passageFlag = True Then
			'Keep the passage result group
			passageGroup = resultGroup

			''First, get the Result group because that's where we keep our itemgroups
			resultGroup = GetParentElement(resultGroup)

			''Now get the TestItem or Testlet element
			testGroup = GetParentElement(testGroup)
		End If

		'Get the key of the last item selected
		Dim lastKeySelected As Int64 = Convert.ToInt64(GetAttributeValue(resultGroup, "LKS", "0"), CultureInfo.InvariantCulture)

		'Get the number of deleted items for this testlet
		Dim numDeleted As Integer = Convert.ToInt32(GetAttributeValue(resultGroup, "NumDel", "0"), CultureInfo.InvariantCulture)

		'Get the item corresponding to the last key selected
		Dim lastKeySelectedChild As XmlElement = resultDocumentElement.SelectSingleNode(String.Format("Props/Item[@Key='{0}']", CStr(lastKeySelected)))

		' get the last answered correct status
		Dim lastAnsweredCorrect As Boolean = False

		'Get the pool
		Dim selectionPool As IItemPool = GetItemPool(testGroup, resultGroup, curriculumAlignmentGuideId, grade, nationalGradeLevel, allowCrossGrade, showOnlySkillsInStandard)

		' With no matching Props/Item (for example LKS missing, so 0), currentItem and
		' currentPassage stay Nothing and the engine starts without a current item.
		If Not lastKeySelectedChild Is Nothing Then

			' A PT value other than "1" marks an operational item that exists in the pool; the
			' Else branch handles trial items, which may not be in the pool.
			If Not GetAttributeValue(lastKeySelectedChild, "PT", "0").Equals("1") Then
				'load the last answered item object 
				currentItem = selectionPool.RetrieveItem(lastKeySelected)

				' Only a passage item pulls its passage from the pool, so a standalone item leaves
				' currentPassage as Nothing.
				If currentItem.IsPassageItem Then
					'load the last answered item's passage
					currentPassage = selectionPool.GetPassage(currentItem.PassageId)

				End If

				' Get the last answered correct status
				lastAnsweredCorrect = Convert.ToBoolean(Convert.ToInt32(GetAttributeValue(lastKeySelectedChild, "Correct", "0")))

				'if passage selection is done, unset the current passage
				If Not currentPassage Is Nothing AndAlso GetAttributeValue(GetParentElement(lastKeySelectedChild), "SelectionComplete", "0").Equals("1", StringComparison.Ordinal) Then
					' A passage whose group is marked SelectionComplete is dropped, so the engine
					' will not add more questions to it and may open a new passage.
					currentPassage = Nothing
				End If

				' Counts the items already delivered under this passage through their Parent
				' attribute; two delivered items give 2. The count is handed to the engine as
				' PassageItems and must fit in a byte.
				If Not currentPassage Is Nothing Then
					'Grab the element at the insertion point
					entryPoint = resultDocumentElement.SelectNodes(String.Format("Props/Item[@Parent='{0}']", currentPassage.Id)).Count
				End If

			Else
				'grabbing the skill id from the last answered trial item
				Dim curSkillID As Int64 = Convert.ToInt64(GetAttributeValue(lastKeySelectedChild, "SkillID", "0"))

				'grabbing the parent element of the last answered trial item
				Dim lastKeySelectedElement As XmlElement = GetParentElement(lastKeySelectedChild)

				' Stays 0 for a trial item that does not sit inside a passage group.
				Dim newPassageId As Int64 = 0
				If GetAttributeValue(lastKeySelectedElement, "Passage", "0").Equals("1") Then
					' The passage key comes from the trial item's parent group.
					newPassageId = Convert.ToInt64(GetAttributeValue(lastKeySelectedElement, "Key", "0"))

					'check if the passage is aleady in the pool
					If selectionPool.GetPassage(newPassageId) Is Nothing Then
						' A trial passage absent from the pool gets a placeholder with zero bounds
						' and True as the last flag; if the pool already has it, currentPassage
						' stays Nothing.
						currentPassage = New AdaptivePassageStruct(newPassageId, 0, 0, 0, 0, True)
					End If
				End If

				'making the current item struct to pop up at the top of selection engine's pool
				currentItem = New AdaptiveItemStruct(lastKeySelected, newPassageId, curSkillID, lastKeySelected)
			End If
		End If

		'select items answered so far
		Dim itemElements As XmlNodeList = resultDocumentElement.SelectNodes("Props/Item[@Diff and (not(@PT) or @PT=0) and @ans]")

		' Only items with a difficulty, an answer and no PT=1 flag are replayed, so trial items
		' never affect ability estimates.
		For Each answeredElement As XmlElement In itemElements
			'collect the information from the element node
			Dim adaptiveSectionId As Int64 = Convert.ToInt64(GetAttributeValue(answeredElement, "AdSecId", "0"))
			Dim key As Int64 = Convert.ToInt64(GetAttributeValue(answeredElement, "Key", "0"))
			Dim itemDifficulty As Decimal = Convert.ToDecimal(GetAttributeValue(answeredElement, "Diff", "0"))
			' Correct is read through Int32, so "1" counts as correct and a missing attribute as
			' incorrect.
			Dim isCorrect As Boolean = Convert.ToBoolean((Convert.ToInt32(GetAttributeValue(answeredElement, "Correct", "0"))))

			'add it to the ability finder response history
			entireTestItemsHistory.Add(key)

			'add it to the ability finder response list
			itemResponses.Add(New AdaptiveItemResponse(New Logit(itemDifficulty), isCorrect), False)

			' Every answered item feeds the whole-test estimate; only items tagged with this
			' section's id also feed the section estimate.
			If adaptiveSectionId = _AdaptiveSectionID Then
				testletItemResponses.Add(New AdaptiveItemResponse(New Logit(itemDifficulty), isCorrect), False)
			End If

		Next


		'Now calculate items properties
		testletItemResponses.CalculateProperties()
		'Now calculate all items properties
		itemResponses.CalculateProperties()

		' When there are responses but the collection cannot produce an ability,
		' SpeculativeAbility supplies the estimate. Otherwise, including when there are no
		' responses, the collection's own values are used.
		If Not itemResponses.CanCalculateAbility AndAlso itemResponses.Count > 0 Then
			Dim specAbility As SpeculativeAbility = New SpeculativeAbility(itemResponses)
			entireTestAbility = specAbility.Proficiency
			entireTestError = specAbility.StandardError
		Else
			entireTestAbility = itemResponses.Proficiency
			entireTestError = itemResponses.StandardError
		End If

		' Same choice as above, made for this section's responses only.
		If Not testletItemResponses.CanCalculateAbility AndAlso testletItemResponses.Count > 0 Then
			Dim specAbility As SpeculativeAbility = New SpeculativeAbility(testletItemResponses)
			testletAbility = specAbility.Proficiency
			testletError = specAbility.StandardError
		Else
			testletAbility = testletItemResponses.Proficiency
			testletError = testletItemResponses.StandardError
		End If

		' CurAbil is rewritten near the end of every call, so after the first call the stored
		' value takes precedence in the chain below.
		Dim currentAbilityString As String = GetAttributeValue(resultDocumentElement, "CurAbil", "")

		' Order of preference: the stored CurAbil when it is numeric, then the pool's starting
		' ability, then the test group's StartAbility when there is no usable test ability.
		If Utility.IsStringNumeric(currentAbilityString, Nothing) Then
			'use what is already in the result if it is good
			searchAbility = New Logit(Convert.ToDecimal(currentAbilityString))
		ElseIf selectionPool.StartingAbility.HasValue Then
			'if we have a valid starting ability specified by the pool use that
			searchAbility = New Logit(selectionPool.StartingAbility.Value)
		ElseIf itemResponses.Count = 0 OrElse itemResponses.Proficiency.IsMeaningless Then
			'if we can't calculate the ability for the test and there are no known starting abilities in the pool use the test's starting ability
			searchAbility = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "StartAbility", "0")))
		End If

		' if there are no testlet responses, use the ability the testlet should start with
		If testletItemResponses.Count = 0 Then
			' At the start of a section, a meaningful whole-test ability replaces the search
			' ability before the shift is applied. For example, test ability 0.8 with
			' ProficiencyShift -0.3 gives 0.5 before clipping.
			If Not entireTestAbility.IsMeaningless Then
				searchAbility = entireTestAbility
			End If

			searchAbility += New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ProficiencyShift", "0")))

			'adjust the ability and make sure it is clipped inside the item pools range
			searchAbility = selectionPool.AdjustProficiency(searchAbility)

			' StAbil records the section's starting ability and is written only while the section
			' has no responses.
			SetAttributeValue(resultGroup, "StAbil", searchAbility.ToString())
		End If
		' Every passage group delivered so far goes into the current passage history, so the
		' engine knows which passages this test has already used.
		Dim groupElement As XmlNodeList = resultDocumentElement.SelectNodes("Props/Group[@Passage='1']")

		For Each thisPassageElement As XmlElement In groupElement
			Dim key As Int64 = Convert.ToInt64(GetAttributeValue(thisPassageElement, "Key", "0"))

			'add it to the passage history
			testletItemsHistory.Add(key)
		Next

		' Most identifiers are fixed at 1 because the engine only needs one active session built
		' from the XML. The current item history comes from the answered items, while the past
		' item and past passage histories come from the Exclude lists. Convert.ToByte throws
		' OverflowException if either trial-item count exceeds 255.
		Dim testSession As ISession = New Session() With {
			.ActualGradeLevel = New GradeLevel(grade),
			.AdaptiveContentBuildId = 1,
			.AdaptiveTestDefinitionId = 1,
			.AdaptiveTestInstanceId = 1,
			.AdaptiveTestInstanceSessionId = 1,
			.AreaId = Convert.ToInt32(GetAttributeValue(testGroup, "AreaID", "1"), CultureInfo.InvariantCulture),
			.CurrentSegment = PSSegmentType.Assessment,
			.CurriculumAlignmentGuideId = curriculumAlignmentGuideId,
			.DisplayTrialItems = True,
			.HasNationalCag = False,
			.IrregularityDetectionOption = IrregularityDetectionOption.DoNotDetect,
			.IsAccommodated = False,
			.IsContentViewer = False,
			.IsCourseAccommodated = False,
			.IsDemo = False,
			.RecordEvents = False,
			.ScreenAccommodation = ScreenAccommodationType.None,
			.Skills = LoadSkills(resultDocumentElement, curriculumAlignmentGuideId, grade, nationalGradeLevel, allowCrossGrade, showOnlySkillsInStandard),
			.SpoilReason = AssessmentSpoilReason.NotSpoiled,
			.ShowOnlySkillsInStandard = showOnlySkillsInStandard,
			.StartingGradeLevel = New GradeLevel(grade),
			.Status = AssessmentSessionStatus.Active,
			.StudentId = 1,
			.WatchedTutorial = True,
			.TrialItemFinder = New TrialItemFinder(_Storage, _ProgramID, resultId, _AdaptiveSectionID, _Language, grade, curriculumAlignmentGuideId, allowCrossGrade, showOnlySkillsInStandard, _InvalidSelectionOptions),
			.State = New SessionState(IrregularityDetectionOption.DoNotDetect) With {
				.AssessmentStatus = AssessmentStatus.DisplayNextItem,
				.CompletedTestlets = New List(Of ITestletState)(),
				.CurrentTestItems = entireTestItemsHistory,
				.PastTestItems = StringListToItemHistory(enemies),
				.CurrentTestPassages = testletItemsHistory,
				.PastTestPassages = StringListToItemHistory(enemyPassages),
				.CurrentTestlet = New TestletState(_AdaptiveSectionID) With {
					.DoneWithItems = doneWithItems,
					.DoneWithTrialItems = doneWithTrialItems,
					.Responses = testletItemResponses,
					.Outcome = TestletOutcome.Undetermined,
					.PassageItems = Convert.ToByte(entryPoint),
					.CurrentItem = currentItem,
					.CurrentPassage = currentPassage,
					.IsSaved = False,
					.PassageReadTimes = New ItemHistoryCollection(),
					.PassageWordCounts = New ItemHistoryCollection(),
					.TestletTrialItemsSeen = Convert.ToByte(CountChildElementsMatchingQuery(resultGroup, "Result/Props/Item[@Parent='%parent%' and @PT=1]"))
					},
				.IrregularityDetectionOption = IrregularityDetectionOption.DoNotDetect,
				.EntireTest = itemResponses,
				.TaintedScore = False,
				.SearchProficiency = New Logit(searchAbility.ToDecimal()),
				.EaseAdjustment = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftEasier", "0"), CultureInfo.InvariantCulture)),
				.SpoilReason = AssessmentSpoilReason.NotSpoiled,
				.RandomWobble = New Logit(0),
				.TestTrialItemsSeen = Convert.ToByte(resultDocumentElement.SelectNodes("Props/Item[@PT=1]").Count)
				}
			}

		' A missing attribute defaults to 1, and a 0 value is replaced below so later calculations
		' never divide by zero.
		Dim testStandardError As Decimal = Convert.ToDecimal(GetAttributeValue(testGroup, "StdError", "1"), CultureInfo.InvariantCulture)
		Dim testTestStandardError As Decimal = Convert.ToDecimal(GetAttributeValue(testGroup, "TestStdError", "1"), CultureInfo.InvariantCulture)

		'if we don't have a test error coming in, assign something to avoid divisions by zero
		If testStandardError = 0 Then testStandardError = 1
		' The whole-test target falls back to the section target. StdError 0.3 with TestStdError 0
		' gives 0.3 for both; StdError 0 gives 1.
		If testTestStandardError = 0 Then testTestStandardError = testStandardError

		' All tuning values come from test-group attributes and default to 0 when missing.
		' SearchByPassage is True only when the pool holds passages.
		Dim testletParameters As AdaptiveTestletParameters = New AdaptiveTestletParameters() With {
			.AdaptiveTestletId = _AdaptiveSectionID,
			.DesiredStandardError = New StandardError(testStandardError),
			.DesiredTestStandardError = New StandardError(testTestStandardError),
			.EasierItems = Convert.ToInt32(GetAttributeValue(testGroup, "NumEasier", "0")),
			.EasierProficiencyShift = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftEasier", "0"), CultureInfo.InvariantCulture)),
			.ExistingPassageTrialItemProbability = Convert.ToDecimal(GetAttributeValue(testGroup, "PretestExistingPassageProbability", "0"), CultureInfo.InvariantCulture),
			.ItemFindParameters = New ItemFindParameters() With {
				.HeavyItemUsageShift = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftHeavyUsage", "0"), CultureInfo.InvariantCulture)),
				.ItemInPastTestShift = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftItemDeliveredPreviously", "0"), CultureInfo.InvariantCulture)),
				.MaximumPassageSearchRange = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "MaximumPassageSearchRange", "0"), CultureInfo.InvariantCulture)),
				.MaximumSearchRange = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "MaximumSearchRange", "0"), CultureInfo.InvariantCulture)),
				.NotInStandardsShift = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftNotInCAG", "0"), CultureInfo.InvariantCulture))
											},
			.ItemPoolId = 1,
			.MaxExistingPassageTrialItems = Convert.ToInt32(GetAttributeValue(testGroup, "PretestMaxSetItems", "0"), CultureInfo.InvariantCulture),
			.MaxFirstTestGradeRange = Convert.ToInt32(GetAttributeValue(testGroup, "MaxFirstTestGradeRange", "0"), CultureInfo.InvariantCulture),
			.MaxNumberOfItems = Convert.ToInt32(GetAttributeValue(testGroup, "MaxItems", "0"), CultureInfo.InvariantCulture),
			.MaxNumberOfPassageItems = Convert.ToInt32(GetAttributeValue(testGroup, "MaxSetItems", "0"), CultureInfo.InvariantCulture),
			.MaxTrialItems = Convert.ToInt32(GetAttributeValue(testGroup, "PretestMax", "0"), CultureInfo.InvariantCulture),
			.MinFirstTestAudioItems = Convert.ToInt32(GetAttributeValue(testGroup, "MinFirstTestAudioItems", "0"), CultureInfo.InvariantCulture),
			.MinFirstTestGradeRestrictedItems = Convert.ToInt32(GetAttributeValue(testGroup, "MinFirstTestGradeRestrictedItems", "0"), CultureInfo.InvariantCulture),
			.MinNumberOfItems = Convert.ToInt32(GetAttributeValue(testGroup, "MinItems", "0"), CultureInfo.InvariantCulture),
			.MinNumberOfPassageItems = Convert.ToInt32(GetAttributeValue(testGroup, "MinSetItems", "0"), CultureInfo.InvariantCulture),
			.PassageInPastTestShift = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftPassageDeliveredPreviously", "0"), CultureInfo.InvariantCulture)),
			.ProficiencyRandomRadius = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftRadius", "0"), CultureInfo.InvariantCulture)),
			.ProficiencyShiftWhenCorrect = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftCorrect", "0"), CultureInfo.InvariantCulture)),
			.ProficiencyShiftWhenIncorrect = New Logit(Convert.ToDecimal(GetAttributeValue(testGroup, "ShiftIncorrect", "0"), CultureInfo.InvariantCulture)),
			.RandomItems = Convert.ToInt32(GetAttributeValue(testGroup, "NumToShift", "0"), CultureInfo.InvariantCulture),
			.SearchByPassage = selectionPool.HasPassages,
			.TrialItemProbability = Convert.ToDecimal(GetAttributeValue(testGroup, "PretestProbability", "0"), CultureInfo.InvariantCulture)}

		' check to see if items have been delivered
		If itemResponses.CanCalculateAbility Then
			' if the items have been answered, jump
			testSession.State.SearchProficiency = AssessmentEngine.DetermineSearchProficiencyJump(testSession.State.SearchProficiency, testSession.State.EntireTest.Proficiency)
		ElseIf testletItemResponses.Count > 0 AndAlso Not currentItem Is Nothing AndAlso Not currentItem.IsTrial Then
			' Reached when the ability cannot be computed yet, the section has responses and the
			' last item was operational. The search moves past the hardest or easiest response: a
			' maximum of 1.2 with ShiftCorrect 0.5 gives 1.7, and a minimum of -0.4 with
			' ShiftIncorrect 0.5 gives -0.9.
			If lastAnsweredCorrect Then
				testSession.State.SearchProficiency = testSession.State.CurrentTestlet.Responses.MaximumDifficulty + testletParameters.ProficiencyShiftWhenCorrect
			Else
				testSession.State.SearchProficiency = testSession.State.CurrentTestlet.Responses.MinimumDifficulty - testletParameters.ProficiencyShiftWhenIncorrect
			End If
		End If

		' Saved before selection so the next call starts from this value through the CurAbil check
		' above.
		SetAttributeValue(resultDocumentElement, "CurAbil", testSession.State.SearchProficiency.ToString())

		' try and get the next item for the session, and item pool with the given testlet parameters
		If AssessmentEngine.GetNextItem(testSession, selectionPool, testletParameters) Then
			' itemNode stays Nothing on the path that opens a new passage from a passage group.
			Dim itemNode As XmlElement = Nothing

			' get the new information
			Dim newPassage As AdaptivePassageStruct = testSession.State.CurrentTestlet.CurrentPassage
			' The engine leaves its choice on the testlet state as the current item and passage.
			Dim newItem As AdaptiveItemStruct = testSession.State.CurrentTestlet.CurrentItem

			' insert a new item above the last one
			If Not newPassage Is Nothing AndAlso (currentPassage Is Nothing OrElse currentPassage.Id <> newPassage.Id) Then
				' have a new passage, insert it and the question
				If passageFlag Then
					' A new passage chosen while inside a passage is inserted under the enclosing
					' section group, not under the old passage.
					Utility.AddRenvivikAdaptive(_Storage, testGroupDoc, resultGroupDoc, resultGroup, newPassage.Id.ToString(), newItem.Id.ToString(), _FormID, _AdaptiveSectionID.ToString(), _Language, numDeleted, newItem.IsTrial, newItem.IsPassageItem, newItem.Grade.Value, newItem.AdaptiveSkillId, scoring)
				Else
					' The passage key and the question key are both passed, so the helper inserts
					' the passage together with its first question.
					itemNode = Utility.AddRenvivikAdaptive(_Storage, testGroupDoc, resultGroupDoc, resultGroup, newPassage.Id.ToString(), newItem.Id.ToString(), _FormID, _AdaptiveSectionID.ToString(), _Language, numDeleted, newItem.IsTrial, newItem.IsPassageItem, newItem.Grade.Value, newItem.AdaptiveSkillId, scoring)
				End If
				' Any insertion changes the dynamic test XML, so the caller is told to refresh it.
				updateDynamicTestXml = True
			Else
				' have a new question or question within a passage
				If passageFlag Then
					' Continuing the same passage appends the question under the passage group
					' kept at the start.
					itemNode = Utility.AddRenvivikAdaptive(_Storage, testGroupDoc, resultGroupDoc, passageGroup, newItem.Id.ToString(), Nothing, _FormID, _AdaptiveSectionID.ToString(), _Language, numDeleted, newItem.IsTrial, newItem.IsPassageItem, newItem.Grade.Value, newItem.AdaptiveSkillId, scoring)
					updateDynamicTestXml = True

				Else
					' A standalone question is inserted directly under the section group with no
					' parent key.
					itemNode = Utility.AddRenvivikAdaptive(_Storage, testGroupDoc, resultGroupDoc, resultGroup, newItem.Id.ToString(), Nothing, _FormID, _AdaptiveSectionID.ToString(), _Language, numDeleted, newItem.IsTrial, newItem.IsPassageItem, newItem.Grade.Value, newItem.AdaptiveSkillId, scoring)
					updateDynamicTestXml = True

				End If
			End If

			' get the element corresponding to the current item
			Dim itemElement As XmlElement = resultGroupDoc.DocumentElement.SelectSingleNode(String.Format("Props/Item[@Key='{0}']", CStr(newItem.Id)))

			' set the ability into the item tree
			SetAttributeValue(itemElement, "Abil", testSession.State.SearchProficiency.ToString())

			' Information is 1 divided by the squared standard error; an error of 0.5 gives 4.
			' Without a meaningful error, every value written is 1.
			If Not testletError.IsMeaningless Then
				Dim info As Decimal = Convert.ToDecimal(1 / Math.Pow(CDbl(testletError.ToDecimal()), 2.0))
				SetAttributeValue(itemElement, "Info", info.ToString())
				SetAttributeValue(itemElement, "StdErr", testletError.ToString())
				SetAttributeValue(resultGroup, "Info", info.ToString())
			Else
				SetAttributeValue(itemElement, "Info", "1")
				SetAttributeValue(itemElement, "StdErr", "1")
				SetAttributeValue(resultGroup, "Info", "1")
			End If

			' Same formula for the whole test; an error of 0.25 gives TestInfo 16.
			If Not entireTestError.IsMeaningless Then
				SetAttributeValue(itemElement, "TestStdErr", entireTestError.ToString())
				SetAttributeValue(resultGroup, "TestStdErr", entireTestError.ToString())
				SetAttributeValue(resultGroup, "TestInfo", (1 / (Math.Pow(CDbl(entireTestError.ToDecimal()), 2.0))).ToString())
			Else
				SetAttributeValue(itemElement, "TestStdErr", "1")
				SetAttributeValue(resultGroup, "TestStdErr", "1")
				SetAttributeValue(resultGroup, "TestInfo", "1")
			End If

			' Abilities are written only when meaningful, so otherwise the values from an earlier
			' call remain in place.
			If Not testletAbility.IsMeaningless Then
				SetAttributeValue(resultGroup, "Abil", testletAbility.ToString())
				SetAttributeValue(itemElement, "SecAbil", testletAbility.ToString())
			End If

			If Not entireTestAbility.IsMeaningless Then
				SetAttributeValue(resultGroup, "TestAbil", entireTestAbility.ToString())
				SetAttributeValue(itemElement, "TestAbil", entireTestAbility.ToString())
			End If

			' The next SelectNext call reads LKS to find this item as its starting point.
			SetAttributeValue(resultGroup, "LKS", newItem.Id.ToString())

			'save the last key selected to the examinee items
			If Not newItem Is Nothing Then
				' Only the newly inserted item's element is sent to storage.
				Utility.SaveExamineeItems(_Storage, resultId, resultGroupDoc.DocumentElement.SelectNodes(String.Format("Props/Item[@Key='{0}']", CStr(newItem.Id))))
			End If

			' May be Nothing when a new passage was opened from inside a passage.
			Return itemNode
		Else
			'no need to create an XmlElement of the current result group if we're done

			'the result tree holds the numbers from the last item, so that's ok to be passed back in
			If Not passageFlag Then
				' if the test completed, save the test total ability info
				If Not testletError.IsMeaningless Then
					' When selection ends, the section group receives its final figures; a call
					' made from inside a passage skips this block.
					SetAttributeValue(resultGroup, "Info", (1 / Math.Pow(CDbl(testletError.ToDecimal()), 2.0)).ToString())
					SetAttributeValue(resultGroup, "StdErr", testletError.ToString())
				Else
					SetAttributeValue(resultGroup, "Info", "1")
					SetAttributeValue(resultGroup, "StdErr", "1")
				End If

				' Whole-test information uses 1 over the squared error, the same as the section
				' value.
				If Not entireTestError.IsMeaningless Then
					SetAttributeValue(resultGroup, "TestInfo", (1 / Math.Pow(CDbl(entireTestError.ToDecimal()), 2.0)).ToString())
					SetAttributeValue(resultGroup, "TestStdErr", entireTestError.ToString())
				Else
					SetAttributeValue(resultGroup, "TestInfo", "1")
					SetAttributeValue(resultGroup, "TestStdErr", "1")
				End If

				' A meaningless estimate leaves any earlier Abil value as it was.
				If Not testletAbility.IsMeaningless Then
					SetAttributeValue(resultGroup, "Abil", testletAbility.ToString())
				End If

				If Not entireTestAbility.IsMeaningless Then
					SetAttributeValue(resultGroup, "TestAbil", entireTestAbility.ToString())
				End If
			End If
			' The done flags only ever turn from off to on here; they are never cleared.
			If Not doneWithItems AndAlso testSession.State.CurrentTestlet.DoneWithItems Then SetAttributeValue(resultGroup, "DoneWithItems", "1")
			If Not doneWithTrialItems AndAlso testSession.State.CurrentTestlet.DoneWithTrialItems Then SetAttributeValue(resultGroup, "DoneWithTrialItems", "1")

			' Nothing tells the caller that this section has no further item to deliver.
			Return Nothing
		End If

	End Function

End Class
End Namespace
