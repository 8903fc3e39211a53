Option Strict On
Option Explicit On

Imports VELTADOR.Storage
Imports System.Web
Imports System.Web.UI
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports ITS.Scripting

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Partial Public Class Navigator

	Private Const MCAT_RESULT_TABLE As String = "tblResults"
	Private Const RESULT_TABLE As String = "Results"

#Region " Fields "

  '  ======================================================================================================
  '  Data Fields 
  '  ======================================================================================================
  Private mstrHtml5Strict As String
  Private mstrMetaIE As String
  Private mblnTestOptionsSet As Boolean = False
  Private mlngTestOptions As Long = 0
  Private mblnTestOverridesSet As Boolean = False
  Private mlngTestOverrides As Long = 0    ' TestOverrides 
  Private mblnSpecifiedItemsNavigation As Boolean = False
  Private mblnDeliveryModesSet As Boolean = False
  Private mlngDeliveryModes As Long = 0
  Private mshtDefintionXmlVersion As Short = 0
  Private mshtRescoreDefintionXmlVersion As Short = 0
  Private mblnConfiguredToolsSet As Boolean = False
  Private mlngConfiguredTools As Long = 0
  Private mblnFlagsSet As Boolean = False
  Private mlngFlags As Long = 0
  Private mblnFormIDSet As Boolean = False
  Private mlngFormID As Long = 0
  Private mblnEventIDSet As Boolean = False
  Private mlngEventID As Long = 0
  Private mblnIgnoreHideScoreReport As Boolean  ' When true we do not look at score report hiding

  ' Cache if Novus Adaptive Selection OR MSA Block selection is new
  Private mblnNewAdaptiveSelection As Boolean = False
  Private mxmlNewAdaptiveSelection As Xml.XmlElement = Nothing

  Private mlngCustomOptions As Long = 0

  Private mblnNavigated As Boolean
  Private mblnForcedLoad As Boolean
  Private menumRestartInstruction As EnumRestartInstruction
  Private mblnRestartDisableTiming As Boolean
  Private mblnSecurityViolation As Boolean

  ' Whether the result xml has been persisted/updated after navigating back to a previous item/passage
  Private mblnRestartTest As Boolean

  ' Changes the Language Attribute of the Result
  Private mblnSwappingLanguage As Boolean = False
  Private mstrSwapLanguage As String = String.Empty
  Private mstrLanguage As String = String.Empty

  ' This flag determines whether the Background Save (if any) should be checked
  '   during this Navigator's Load() -- subsequent calls to Load() will not
  '   perform a Background Save check
  Private mblnCheckBackgroundSave As Boolean = True

  ' A flag that will be used to see if a test changes from completed to incomplete
  Private mblnWasComplete As Boolean = False
  Private mblnCheckedIsComplete As Boolean = False

  ' Keep this dynamic test xml around so we can redo the scoring when WeakNavigator is Nothing
  Private mbytSavedDynamicTestXml As Byte() = Nothing
  Private mblnUpdateDynamicTestXml As Boolean = False

  ' This is used for annotative remediation - it's the ID of the passage/item that the solution is attached to
  '  and is used to set the solution as seen
  Private mstrOriginalUrid As String = String.Empty

  ' Used in response to IndicateAddDisplay(); the value set here is placed into the element where the
  '   irregularity is triggered, and is then used by DOMC to locate which node is to be deleted
  ' Formerly (before the 20.x release) this held a Form number, but it does not need to do that and
  '   the value is an ItemOrDisplay/@ID to find which node should be deleted (altho it could be any long string)
  Private mshtTriggeredIrregularityId As Short = 0
  Private mobjScriptVariables As ScriptVariables

  Private mstrPreviousUI As String
  Private mstrPreviousFrame As String
  Private mstrPreviousPassage As String

  Private mobjCurrentXMLElement As Xml.XmlElement

  ' The scripting engine to use to execute scripts.
  Private mobjScriptingEngine As ScriptEngine

  ' The amount of time factor applied after the last time factor mod scriptlet has been executed.
  ' NOTE: A value of -1 representing that the time factor has not yet been applied
  Private mdblAppliedTimeFactor As Double = -1

  Private mblnIncludeDisplaysWithScoreReport As Boolean = False

  ' For CBT, if an item has a response condition (for audio response capture), the triggered flag must
  '   be set to this value so question responses can be trimmed for the desired duration prior to 
  '   invoking new passage/item HTML.  A value of "3" means AFTER_CLOSE.  This is because response
  '   must be truncated after closing of stimulus presentation and before item display.
  Private mintAudioCaptureRequiredFlagTriggered As Integer = 3

  Private mlngConfigurableTools As Long
  Private mlngEnabledTools As Long

  Private mblnReloadingResult As Boolean = False
  Private mblnIsNewAdaptiveSelection As Boolean = False
  Private mblnIsReview As Boolean
  Private mblnTargetIsReview As Boolean
  Private mrtcReviewToCaller As EnumReviewToCaller

  Private mlngResultID As Long
  Private mlngLocalResultID As Long = 0
  Private mlngLastLoadedResultID As Long = 0
  Private mlngProgramID As Long
  Private mobjCurrentPage As Page
  Private mobjAlternateCurrentPage As Page
  Private mobjStorage As IStorage
  Private mobjRequest As VELTADORRequest
  Private mobjResultXml As Xml.XmlDocument
  Private mobjTestXml As Xml.XmlDocument
  Private mobjXPathTest As XPathNavigator
  Private mobjReport As Report

  ' DOMC Default "0" or time remaining in seconds
  Private mstrDomcReturn As String = "0"

  ' This was put in here to store either the Alias if it exists, or the first name, last name in ()
  Private mstrUserName As String

  ' The title of the exam
  Private mstrExamTitle As String

  Private mreviewMode As ReviewNavigationModes
  Private mstrReviewCaller As String
  Private mstrReviewDelivery As String
  Private mstrReviewReports() As String
  Private mstrReviewItems() As String
  Private mstrRestrictedConnection As String = String.Empty
  Private mlngPresentationOptions As Long = 0
  Private mblnPresentationOptionsSet As Boolean = False
  Private mstrUserAgent As String
  Private mblnReviewGroupForItemsChanged As Boolean = False

  Private mblnSessionComplete As Boolean
  Private mblnSessionPaused As Boolean

  Private mblnResultIsActive As Boolean
  Private mdtmTestModify As Date
  Private mintResultStartNumber As Short
  Private mintCBTStartNumber As Short
  Private mintPPStartNumber As Short
  Private mintPostedSaveCounter As Integer = -1
  Private mintDatabaseSaveCounter As Integer = -1
  Private mblnRetrieveAnnotations As Boolean
  Private mblnScoreReportViewOnly As Boolean

  Private mblnProctorNavErrorOccurred As Boolean = False

  Private mstrCachedItem As String
  Private mstrErrorLogMachineName As String = "."

  Private mstrValidationGuid As String = String.Empty

  ' The Initial ValidationGuid used to populate ResultXml (added to the result xml)
  '  This is distinct from ValidationGuid since ValidationGuid can be overridden by the value
  '  contained in the execution parameters of the Container
  Private mstrResultValidationGuid As String = String.Empty

  Private mstrBackgroundSaveXml As String = Nothing

  Private mlngNumber As Integer
  Private mstrSource As String
  Private mstrDescription As String
  Private mstrAnnotations As String
  Private mstrSaveAnnotations As String

  Private mcolTerminationScriptsCalled As Hashtable

  ' Informational Flag (for logging purposes only) to indicate 
  ' whether the Reporting Groups were checked in SaveReport()
  Private mblnCompareReportingGroups As Boolean
  Private mblnCompareItemList As Boolean

  ' Recordset of Survey Items to be returned from VDS
  Private mrsSurveyItems As DataSet

  ' Used to ModifyTest for Survey
  Private mlngSurveyResultID As Long
  Private mstrTestURID As String = String.Empty
  Private mblnGuidValidated As Boolean = False

  ' Used to allow DOMC to override the media url used to serve qti.xml
  '   This is used to handle creating multiple url's to better parallelize
  '   the asset loading in the browser
  Private mstrMediaUrlOverride As String = String.Empty

  ' For pausing cp proctor sessions
  Private mblnIgnoreUpdateResult As Boolean = False
  Private mblnRemoveHideScoreReport As Boolean = False
  Private mblnIsStart As Boolean = False
  Private mblnIsStartError As Boolean = False

  ' An accessor to mlngMethodID
  Private mlngResultMethodID As Long = 0

  ' These are written to the result xml element and should maintain how long the
  ' test taker has been on that item
  Private mlngSecondsQuestion As Long = 0
  Private mlngSecondsTest As Long = 0

  ' This indicates if a question has been seen
  Private mdtmQuestionSeenDate As Date = Date.MinValue

  ' This is set every time a test is loaded so other classes can see which test, language
  '	is still in the DB cache
  Private mstrLastLoadedTestURID As String = String.Empty
  Private mstrLastLoadedTestLanguage As String = String.Empty
  ''' <remarks>
  ''' This is set from the GUIDs that are in the Post to the Container. These were added
  ''' in DEX 01.07.02 so Containers would have the ability to be able to detect missed
  ''' screens at the Container level and detect if a screen was being viewed again from
  ''' local storage. Adding test specific Guids did allow us to see if a series of tests
  ''' is all from the same student and not being taken again in a PWA.
  ''' </remarks>
  Private mstrStartGuid As String = String.Empty
  Private mstrLastValidationGuid As String = String.Empty

  ' For resetting a result
  Private mblnResetResult As Boolean = False

  Private mstrErrorUrl As String = String.Empty
  Private mstrUIStyle As String = String.Empty
  Private mstrContainerVersion As String = String.Empty

  ' This was put in here to store a time factor based on the accommodation condition
  '   codes assigned to my test result
  Private mdblTimeFactor As Double = 1.0
  Private mblnTimeFactorSet As Boolean = False

  ' This was put in here to store a time factor that has been modifed by the script engine
  Private mdblModifiedTimeFactor As Double = -1

  ' True if we should disable navigation rules and perform non-terminating navigation
  Private mblnCompleteClose As Boolean = False

  Private mintNumBreaks As Integer = 0
  Private mblnNumBreaksSet As Boolean = False

  Private mstrAnswers As String = String.Empty
  Private mstrNavigateTo As String = String.Empty
  Private mstrCurrentNavigationOverride As String = String.Empty
  Private mblnIsCohortCommand As Boolean = False

  Private mlngLastModificationApplied As Long = 0
  Private mblnResolvingBackgroundSave As Boolean = False
  Private mblnIsDynamicTest As Boolean = False
  Private mblnFailedCriticalSection As Boolean = False
  Private mstrCriticalFailureMessage As String = String.Empty
  Private mlngNavigationTime As Long = 0
  Private mlngForcedTestOptions As Long = 0
  Private mlngForcedTestOverrides As Long = 0

  ' True if we should load the item html for the current item as opposed to the item that follows it
  Private mblnItemHtmlUsed As Boolean = False

  Private mblnInternalCacheLoaded As Boolean = False

  ' For Replacement UI
  Private mstrReplacementUI As String = String.Empty
  Private mblnReplacementUISet As Boolean = False
  Private mblnScrambledSet As Boolean = False
  Private mblnScrambled As Boolean = False

  ' A flag that marks whether to process MarkReadOnly Navigation Command
  Private mblnProcessMarkReadOnlyCommand As Boolean = False

  Private mblnUsesAdminPassword As Boolean = False

  Private mlngQueryOptions As Long = 0

  Private mAdditionalActions As New List(Of ActionData)

  Private mstrExtendableQueryString As String = String.Empty

  ' NOTE: Thease are never set anymore
  ' Fields to store the number of questions, completed questions and visited questions
  Private mblnRanFormStatistics As Boolean = False
  Private mintTotalQuestions As Integer = 0
  Private mintTotalCompleted As Integer = 0
  Private mintTotalVisited As Integer = 0

#End Region

  Public Sub New()
    MyBase.New()
  End Sub


  ''' <summary>
  ''' Initialize ALL of the cached fields in the Navigator
  ''' Should be called from the ResultId property Set method ONLY
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub InitializeAfterResultIDChange()
    ' Puts each per-result field back to its starting value so state from one result does not
    ' carry into the next; a field added to the class needs a matching line here. Not reset here:
    ' the result and program ids, ValidationGuid and ResultValidationGuid, MediaUrlOverride,
    ' Html5Strict, MetaIE, UserAgent, ErrorLogMachineName, TriggeredIrregularityId,
    ' ProctorNavErrorOccurred, the storage and alternate page references, the background-save
    ' fields, and the completion-check flags.
    mblnInternalCacheLoaded = False
    mstrStartGuid = String.Empty
    mstrLastValidationGuid = String.Empty
    mobjResultXml = Nothing
    mblnIgnoreHideScoreReport = False
    mblnNavigated = False
    mblnForcedLoad = False
    menumRestartInstruction = EnumRestartInstruction.None
    mblnIncludeDisplaysWithScoreReport = False
    mblnRestartDisableTiming = False
    mblnSecurityViolation = False
    mblnRestartTest = False
    mblnSwappingLanguage = False
    mblnUpdateDynamicTestXml = False
    mbytSavedDynamicTestXml = Nothing
    mstrSwapLanguage = String.Empty
    mobjScriptVariables = Nothing
    mstrPreviousUI = String.Empty
    mstrPreviousFrame = String.Empty
    mstrPreviousPassage = String.Empty
    mobjCurrentXMLElement = Nothing
    ReleaseScriptControl()
    mblnResetResult = False
    mblnReloadingResult = False
    mblnResolvingBackgroundSave = False
    mblnIsReview = False
    mblnTargetIsReview = False
    mrtcReviewToCaller = EnumReviewToCaller.Normal
    mobjCurrentPage = Nothing
    mobjRequest = Nothing
    mobjTestXml = Nothing
    mobjXPathTest = Nothing
    mobjReport = Nothing
    mstrUserName = String.Empty
    mstrExamTitle = String.Empty
    mreviewMode = ReviewNavigationModes.reviewNone
    mstrReviewCaller = String.Empty
    mstrReviewDelivery = String.Empty
    mstrReviewReports = Nothing
    mstrReviewItems = Nothing
    mstrRestrictedConnection = String.Empty
    mblnSessionComplete = False
    mblnSessionPaused = False
    mblnResultIsActive = False
    mdtmTestModify = Date.MinValue
    mintResultStartNumber = 0
    mintCBTStartNumber = 0
    mintPPStartNumber = 0
    mintDatabaseSaveCounter = -1
    mintPostedSaveCounter = -1
    ' Both time factor fields return to -1, the not-yet-applied marker, rather than 0 or 1.
    mdblAppliedTimeFactor = -1
    mdblModifiedTimeFactor = -1
    mblnRetrieveAnnotations = False
    mblnScoreReportViewOnly = False
    mblnNewAdaptiveSelection = False
    mxmlNewAdaptiveSelection = Nothing
    mstrCachedItem = String.Empty
    mlngNumber = 0
    mstrSource = String.Empty
    mstrDescription = String.Empty
    mstrAnnotations = String.Empty
    mstrSaveAnnotations = String.Empty
    mcolTerminationScriptsCalled = Nothing
    mblnCompareItemList = False
    mblnCompareReportingGroups = False
    mblnCompleteClose = False
    mblnIsNewAdaptiveSelection = False
    mrsSurveyItems = Nothing
    mlngSurveyResultID = 0
    mstrLanguage = String.Empty
    mstrTestURID = String.Empty
    mblnGuidValidated = False
    mblnIgnoreUpdateResult = False
    mblnRemoveHideScoreReport = False
    mblnIsStart = False
    mblnIsStartError = False
    mblnReviewGroupForItemsChanged = False
    mlngSecondsQuestion = 0
    mlngSecondsTest = 0
    mdtmQuestionSeenDate = Date.MinValue
    mstrLastLoadedTestURID = String.Empty
    mstrLastLoadedTestLanguage = String.Empty

    '======================================================================================================
    ' Cached Navigation fields
    '======================================================================================================
    mblnTestOptionsSet = False
    mlngTestOptions = 0
    mblnTestOverridesSet = False
    mlngTestOverrides = 0
    mblnDeliveryModesSet = False
    mlngDeliveryModes = 0
    mblnConfiguredToolsSet = False
    mlngConfiguredTools = 0
    mlngFormID = 0
    mblnFormIDSet = False
    mlngEventID = 0
    mblnEventIDSet = False
    mlngFlags = 0
    mblnFlagsSet = False
    ' 3 matches the field's declared default (AFTER_CLOSE per the field comment), not 0.
    mintAudioCaptureRequiredFlagTriggered = 3
    mlngConfigurableTools = 0
    mlngEnabledTools = 0
    mlngPresentationOptions = 0
    mlngCustomOptions = 0
    mlngResultMethodID = 0
    mblnPresentationOptionsSet = False
    mdblTimeFactor = 1.0
    mblnTimeFactorSet = False
    mintNumBreaks = 0
    mblnNumBreaksSet = False
    ' Clearing these three makes ErrorUrl, UIStyle and ContainerVersion reread their attributes
    ' from the next result's XML on first access.
    mstrErrorUrl = String.Empty
    mstrUIStyle = String.Empty
    mstrContainerVersion = String.Empty
    mstrAnswers = String.Empty
    mstrNavigateTo = String.Empty
    mstrCurrentNavigationOverride = String.Empty
    mblnIsCohortCommand = False
    mlngLastModificationApplied = 0
    mblnIsDynamicTest = False
    mblnFailedCriticalSection = False
    mstrCriticalFailureMessage = String.Empty
    mlngNavigationTime = 0
    mlngForcedTestOptions = 0
    mlngForcedTestOverrides = 0
    mblnItemHtmlUsed = False
    mstrReplacementUI = String.Empty
    mblnReplacementUISet = False
    ' "0" is the declared DOMC default, not an empty string.
    mstrDomcReturn = "0"
    mblnScrambled = False
    mblnScrambledSet = False
    mblnUsesAdminPassword = False
    mblnSpecifiedItemsNavigation = False
    mlngQueryOptions = 0
    mshtDefintionXmlVersion = 0
    mshtRescoreDefintionXmlVersion = 0
    mstrOriginalUrid = ""
    mblnProcessMarkReadOnlyCommand = False
    mstrExtendableQueryString = ""
    ' A new list is assigned rather than clearing the old one, so a list obtained for the previous
    ' result keeps its entries.
    mAdditionalActions = New List(Of ActionData)
  End Sub

#Region " Navigator position and History properties "

  Public Property ExtendableQueryString() As String
    Get
      Return mstrExtendableQueryString
    End Get
    Set(value As String)
      mstrExtendableQueryString = value
    End Set
  End Property

  Friend Property SpecifiedItemsNavigation As Boolean
    Get
      Return mblnSpecifiedItemsNavigation
    End Get
    Set(ByVal Value As Boolean)
      mblnSpecifiedItemsNavigation = Value
    End Set
  End Property

  Public Property DefinitionXmlVersion As Short
    Get
      Return mshtDefintionXmlVersion
    End Get
    Set(ByVal Value As Short)
      mshtDefintionXmlVersion = Value
    End Set
  End Property

  Public Property RescoreDefinitionXmlVersion As Short
    Get
      Return mshtRescoreDefintionXmlVersion
    End Get
    Set(ByVal Value As Short)
      mshtRescoreDefintionXmlVersion = Value
    End Set
  End Property

  Friend Property AudioCaptureRequiredFlagTriggered As Integer
    Get
      Return mintAudioCaptureRequiredFlagTriggered
    End Get
    Set(ByVal Value As Integer)
      mintAudioCaptureRequiredFlagTriggered = Value
    End Set
  End Property

  Friend ReadOnly Property DomcReturn As String
    Get
      Return mstrDomcReturn
    End Get
  End Property

  Friend ReadOnly Property TriggeredIrregularityId As Short
    Get
      Return mshtTriggeredIrregularityId
    End Get
  End Property

  Friend Property CommentMode As Boolean
    Get
      ' Stored as "1" or "0". On reading, any nonzero integer gives True, a missing attribute
      ' gives False, and a non-numeric value throws FormatException.
      Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CM", "0")))
    End Get
    Set(ByVal value As Boolean)
      If value Then
        VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "CM", "1")
      Else
        VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "CM", "0")
      End If
    End Set
  End Property

  Friend Property ForcedTestOptions As Long
    Get
      Return mlngForcedTestOptions
    End Get
    Set(ByVal Value As Long)
      mlngForcedTestOptions = Value
    End Set
  End Property

  Friend Property ForcedTestOverrides As Long
    Get
      Return mlngForcedTestOverrides
    End Get
    Set(ByVal Value As Long)
      mlngForcedTestOverrides = Value
    End Set
  End Property

  Public Property Html5Strict() As String
    Get
      Return mstrHtml5Strict
    End Get
    Set(ByVal Value As String)
      mstrHtml5Strict = Value
    End Set
  End Property

  Public Property MetaIE() As String
    Get
      Return mstrMetaIE
    End Get
    Set(ByVal value As String)
      mstrMetaIE = value
    End Set
  End Property

  Public Property NavigationTime As Long
    Get
      Return mlngNavigationTime
    End Get
    Set(ByVal Value As Long)
      mlngNavigationTime = Value
    End Set
  End Property

  Public ReadOnly Property IsDynamicTest As Boolean
    Get
      Return mblnIsDynamicTest
    End Get
  End Property

  Friend ReadOnly Property CriticalSectionFailed As Boolean
    Get
      Return mblnFailedCriticalSection
    End Get
  End Property

  Friend ReadOnly Property CriticalFailureMessage As String
    Get
      Return mstrCriticalFailureMessage
    End Get
  End Property

  Friend ReadOnly Property StartGuid As String
    Get
      Return mstrStartGuid
    End Get
  End Property

  Public Property NavigateTo() As String
    Get
      Return mstrNavigateTo
    End Get
    Set(ByVal Value As String)
      mstrNavigateTo = Value
    End Set
  End Property

  Public Property UserAgent() As String
    Get
      Return mstrUserAgent
    End Get
    Set(ByVal Value As String)
      mstrUserAgent = Value
    End Set
  End Property

  Public Property Answers() As String
    Get
      Return mstrAnswers
    End Get
    Set(ByVal Value As String)
      mstrAnswers = Value
    End Set
  End Property

  Friend Property CurrentNavigation As String
    Get
      ' A non-empty override takes precedence. Setting Nothing or an empty string falls back to
      ' the Key attribute of the current element.
      If (String.IsNullOrEmpty(mstrCurrentNavigationOverride)) Then
        Return VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "Key", "")
      End If

      Return mstrCurrentNavigationOverride
    End Get
    Set(ByVal Value As String)
      mstrCurrentNavigationOverride = Value
    End Set
  End Property

  Friend Property IsCohortCommand As Boolean
    Get
      Return mblnIsCohortCommand
    End Get
    Set(ByVal value As Boolean)
      mblnIsCohortCommand = value
    End Set
  End Property

  ''' <summary>
  ''' Accessor for whether displays should be included in the score report
  ''' </summary>
  ''' <remarks>Controls whether displays should be included in the score report</remarks>
  Public Property IncludeDisplaysWithScoreReport() As Boolean
    Get
      Return mblnIncludeDisplaysWithScoreReport
    End Get
    Set(ByVal value As Boolean)
      mblnIncludeDisplaysWithScoreReport = value
    End Set
  End Property

#End Region

#Region " ResultId properties "

  Public Property ResultMethodID() As Long
    Get
      Return mlngResultMethodID
    End Get
    Set(ByVal Value As Long)
      mlngResultMethodID = Value
    End Set
  End Property

  Public Property CustomOptions() As Long
    Get
      Return mlngCustomOptions
    End Get
    Set(ByVal Value As Long)
      mlngCustomOptions = Value
    End Set
  End Property


  ' For Dynamic Test navigation top forms
  Public Property UpdateDynamicTestXml() As Boolean
    Get
      Return Me.mblnUpdateDynamicTestXml
    End Get
    Set(ByVal Value As Boolean)
      Me.mblnUpdateDynamicTestXml = Value
      ' Setting True also marks the test as dynamic. Setting False leaves IsDynamicTest as it was,
      ' so this setter can only turn that flag on.
      If mblnUpdateDynamicTestXml Then mblnIsDynamicTest = True
    End Set
  End Property

  Public Property ErrorUrl() As String
    Get
      ' Empty doubles as "not cached". If the result has no EU attribute, every get rereads the
      ' XML, and setting an empty string forces a reread. The setter changes only the cached
      ' value, never the EU attribute.
      If String.IsNullOrEmpty(mstrErrorUrl) Then
        mstrErrorUrl = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "EU", "")
      End If
      Return mstrErrorUrl
    End Get
    Set(Value As String)
      mstrErrorUrl = Value
    End Set
  End Property

  Public Property UIStyle() As String
    Get
      ' Same caching rule as ErrorUrl, using the UIS attribute; the setter does not write to the
      ' XML.
      If String.IsNullOrEmpty(mstrUIStyle) Then
        mstrUIStyle = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "UIS", "")
      End If
      Return mstrUIStyle
    End Get
    Set(ByVal Value As String)
      mstrUIStyle = Value
    End Set
  End Property

  Public Property ContainerVersion() As String
    Get
      ' Same caching rule as ErrorUrl, using the Version attribute; the setter does not write to
      ' the XML.
      If String.IsNullOrEmpty(mstrContainerVersion) Then
        mstrContainerVersion = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "Version", "")
      End If
      Return mstrContainerVersion
    End Get
    Set(ByVal Value As String)
      mstrContainerVersion = Value
    End Set
  End Property

  Public ReadOnly Property CompleteUrl() As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CU", "")
    End Get
  End Property

  Public ReadOnly Property ContinueUrl() As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CNU", "")
    End Get
  End Property

  Public ReadOnly Property PauseUrl() As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PU", "")
    End Get
  End Property

  Friend ReadOnly Property ResultValidationGuid As String
    Get
      Return Me.mstrResultValidationGuid
    End Get
  End Property

  Public Property IsStart() As Boolean
    Get
      Return mblnIsStart
    End Get
    Set(ByVal Value As Boolean)
      mblnIsStart = Value
    End Set
  End Property

  Public Property IsStartError() As Boolean
    Get
      Return mblnIsStartError
    End Get
    Set(ByVal Value As Boolean)
      mblnIsStartError = Value
    End Set
  End Property

  Public Property RemoveHideScoreReport() As Boolean
    Get
      Return mblnRemoveHideScoreReport
    End Get
    Set(ByVal Value As Boolean)
      mblnRemoveHideScoreReport = Value
    End Set
  End Property

  Public Property NotEquated As Boolean
    Get
      ' Same encoding and parsing as CommentMode, on the NEQ attribute.
      Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NEQ", "0")))
    End Get
    Set(ByVal value As Boolean)
      If value Then
        VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "NEQ", "1")
      Else
        VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "NEQ", "0")
      End If
    End Set
  End Property

  Friend Property MediaUrlOverride() As String
    Get
      Return mstrMediaUrlOverride
    End Get
    Set(ByVal Value As String)
      mstrMediaUrlOverride = Value
    End Set
  End Property

  Public Property SessionComplete() As Boolean
    Get
      Return mblnSessionComplete
    End Get

    Friend Set(ByVal Value As Boolean)
      ' The getter is public, but only code in this assembly can mark the session complete.
      mblnSessionComplete = Value
    End Set
  End Property

  Public Property CompleteClose() As Boolean
    Get
      Return mblnCompleteClose
    End Get

    Friend Set(ByVal Value As Boolean)
      mblnCompleteClose = Value
    End Set
  End Property

  Public Property SessionPaused() As Boolean
    Get
      SessionPaused = mblnSessionPaused
    End Get
    Set(ByVal value As Boolean)
      mblnSessionPaused = value
    End Set
  End Property

  Friend ReadOnly Property RestartTest() As Boolean
    Get
      Return mblnRestartTest
    End Get
  End Property

  Public WriteOnly Property ErrorLogMachineName() As String
    Set(ByVal value As String)
      ' Null or empty resets to ".", the same value the field starts with.
      If Not String.IsNullOrEmpty(value) Then
        mstrErrorLogMachineName = value
      Else
        mstrErrorLogMachineName = "."
      End If
    End Set
  End Property


  Public Property RestrictedConnection() As String
    Friend Get
      Return mstrRestrictedConnection
    End Get
    Set(ByVal value As String)
      mstrRestrictedConnection = value
    End Set
  End Property

  Public Property ValidationGuid() As String
    Get
      If mstrValidationGuid Is Nothing Then Return Nothing
      ' Returned upper-cased with the invariant culture while the stored value keeps its original
      ' case, so callers comparing against it need upper-case or case-insensitive input.
      Return mstrValidationGuid.ToUpperInvariant
    End Get
    Set(ByVal value As String)
      ' Null or empty input is ignored, so a stored ValidationGuid cannot be cleared through this
      ' property, and an earlier value survives a later source that supplies none.
      If Not String.IsNullOrEmpty(value) Then mstrValidationGuid = value
    End Set
  End Property

  Public ReadOnly Property LastValidationGuid() As String
    Get
      ' No saved ValidationGuid means we can't do log osync
      If String.IsNullOrEmpty(mstrValidationGuid) Then Return Nothing

      Return mstrLastValidationGuid.ToUpperInvariant
    End Get

  End Property

  Public Property RestartInstruction() As EnumRestartInstruction
    Get
      'Check if this has already been loaded, if not we may
      'be attempting to set a destroy form action which would
      'be overwritten in LoadCurrentLocation()
      If Not mblnNavigated AndAlso Not mblnForcedLoad Then
        ' Reading this property can trigger a full InternalLoad when the result has been neither
        ' navigated nor force-loaded. Setting mblnForcedLoad afterwards makes later gets of this
        ' property and of RestartDisableTiming reuse the loaded state.
        InternalLoad()
        ' RTC is parsed with Convert.ToInt32, so a non-numeric value throws FormatException and a
        ' missing one reads as 0. It is only read on this first-load path; later gets reuse
        ' whatever mrtcReviewToCaller already holds.
        mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "RTC", "0")), EnumReviewToCaller)
        ' Prevent save result from being called again if did not call InternalLoad here
        mblnForcedLoad = True
      End If

      'We don't ever allow resume from a Pending Review.  If we have a pending review then
      'we are constantly in a complete state
      If (mrtcReviewToCaller <> EnumReviewToCaller.Normal OrElse Me.IsComplete) Then

        'Retrieve Restart Instruction saved from Navigator/Feedback/List or default to LeaveCompleteAndSetReadOnly (2)
        'If this has already been set then use what was passed in
        ' A non-None stored SRR wins over the value set here; otherwise the value set on this
        ' Navigator is kept, and with nothing set a completed or pending-review result gets
        ' LeaveCompleteAndSetReadOnly. A non-numeric SRR throws FormatException.
        Dim eri As EnumRestartInstruction = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "SRR", "0")), EnumRestartInstruction)
        If menumRestartInstruction <> EnumRestartInstruction.None Then
          ' Inside a Get, assigning to the property name sets the return value and does not run
          ' the Set. Every path of this getter therefore leaves menumRestartInstruction unchanged.
          RestartInstruction = If(eri <> EnumRestartInstruction.None, eri, menumRestartInstruction)
        Else
          RestartInstruction = If(eri <> EnumRestartInstruction.None, eri, EnumRestartInstruction.LeaveCompleteAndSetReadOnly)
        End If
      Else
        ' A result that is in the Normal review state and not complete never reports a restart
        ' instruction, whatever was set.
        RestartInstruction = EnumRestartInstruction.None
      End If
    End Get

    Set(ByVal Value As EnumRestartInstruction)
      menumRestartInstruction = Value
    End Set
  End Property

  Public Property RestartDisableTiming() As Boolean
    Get
      'Check if this has already been loaded, if not we may
      'be attempting to set a destroy form action which would
      'be overwritten in LoadCurrentLocation()
      If Not mblnNavigated AndAlso Not mblnForcedLoad Then
        ' Same first-load path as RestartInstruction; whichever of the two getters runs first pays
        ' for InternalLoad.
        InternalLoad()
        mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "RTC", "0")), EnumReviewToCaller)
        ' Prevent save result from being called again if did not call InternalLoad here
        mblnForcedLoad = True
      End If

      ' Only a completed result in a non-Normal review state can report True. A non-Normal but
      ' incomplete result leaves the getter without a Return, and VB then returns False.
      If (mrtcReviewToCaller <> EnumReviewToCaller.Normal) Then
        If (Me.IsComplete) Then
          ' An SROT value of 1 inverts the stored flag. Any other number, or a missing attribute,
          ' returns the flag as set. A non-numeric SROT throws FormatException.
          If (Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "SROT", "0")) = 1) Then
            Return Not mblnRestartDisableTiming
          Else
            Return mblnRestartDisableTiming
          End If
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal Value As Boolean)
      mblnRestartDisableTiming = Value
    End Set
  End Property

  Friend ReadOnly Property SecurityViolation() As Boolean
    Get
      Return mblnSecurityViolation
    End Get
  End Property

#End Region


#Region " Data access properties "

  Public Sub ResetScoring()
    If (mobjReport IsNot Nothing) Then
      If UpdateDynamicTestXml Then
        ' Reporting-group data is read through Scoring while mobjReport still holds the current
        ' report; after the assignment below, Scoring would return the new report instead. The
        ' bytes are kept in mbytSavedDynamicTestXml for rebuilding the scoring later.
        mbytSavedDynamicTestXml = Scoring.GetReportingGroupData()
        mobjReport = New Report()
        ' The report holds this Navigator only through a WeakReference, so the report by itself
        ' does not keep the Navigator alive.
        mobjReport.WeakNavigator = New WeakReference(Me)
        mobjReport.SetReportingData(mbytSavedDynamicTestXml)
      Else
        ' For a non-dynamic test the report is dropped, and the next Scoring access runs
        ' InitializeReport before returning the field. When no report exists yet, ResetScoring
        ' does nothing.
        mobjReport = Nothing
      End If
    End If

  End Sub

  Public ReadOnly Property Scoring() As Report
    Get
      InitializeReport()
      Return mobjReport
    End Get
  End Property

  Public Property ProgramID() As Long
    Get
      Return mlngProgramID
    End Get
    Set(ByVal Value As Long)
      mlngProgramID = Value
    End Set
  End Property

  Public ReadOnly Property UseStoredProcedureScoring() As Boolean
    Get
      ' Only the exact string "1" enables stored-procedure scoring. Unlike CommentMode, "2" or "
      ' 1" reads as False, and a non-numeric value gives False instead of an exception.
      If (VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "SprocScoring", "0").Equals("1", StringComparison.Ordinal)) Then
        Return True
      End If
      Return False
    End Get
  End Property

  Public Property ResultID() As Long
    Get
      Return mlngResultID
    End Get
    Set(ByVal Value As Long)
      ' The id is stored before the reload check, so InternalLoad runs with the new value already
      ' in mlngResultID. A reload happens only when a different result was loaded before. While
      ' mlngLastLoadedResultID is still 0, or when the same id is set again, nothing is loaded
      ' here.
      mlngResultID = Value

      ' We have new resultID so set to initial values regardless of 
      ' whether the internalload should be called
      If (mlngLastLoadedResultID <> mlngResultID AndAlso _
          mlngLastLoadedResultID <> 0) Then
        InternalLoad()
      End If
    End Set
  End Property

  Public Property LocalResultID() As Long
    Get
      Return mlngLocalResultID
    End Get
    Set(ByVal Value As Long)
      ' All three ids get the same value, so a later ResultID set to this id loads nothing, while
      ' a different id reloads. Example: LocalResultID = 42, then ResultID = 42 skips
      ' InternalLoad; ResultID = 43 calls it.
      mlngLocalResultID = Value
      mlngResultID = Value
      mlngLastLoadedResultID = Value
    End Set
  End Property

  Public ReadOnly Property ExternalCenterID() As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ECID", "")
    End Get
  End Property

  Public Property CohortID() As Long
    Get
      ' Parsed with Convert.ToInt64, so a missing CHID reads as 0 and a non-numeric value throws
      ' FormatException. ActiveSessionID and UserID follow the same rule.
      Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CHID", "0"))
    End Get
    Friend Set(ByVal value As Long)
      ' The setter is Friend, so code outside this assembly can only read the cohort id.
      VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "CHID", value.ToString())
    End Set
  End Property

  Public Property ActiveSessionID() As Long
    Get
      Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ASID", "0"))
    End Get
    Friend Set(value As Long)
      VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "ASID", value.ToString())
    End Set
  End Property

  Public Property UserID() As Long
    Get
      Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "UID", "0"))
    End Get
    Friend Set(value As Long)
      VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "UID", value.ToString())
    End Set
  End Property

  Public Property SimulationID As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "SID", "")
    End Get
    Set(value As String)
      VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "SID", value)
    End Set
  End Property

  Public ReadOnly Property ProctorNavErrorOccurred As Boolean
    Get
      Return mblnProctorNavErrorOccurred
    End Get
  End Property

  Public Property ProctorSessionName As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PSN", "")
    End Get
    Friend Set(value As String)
      VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "PSN", value)
    End Set
  End Property

  Public ReadOnly Property ProctorStudentIdentifier As String
    Get
      Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PSI", "")
    End Get
  End Property

#End Region


End Class
