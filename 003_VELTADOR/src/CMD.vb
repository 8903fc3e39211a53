' Holds the state of one command object: the per-session fields, the fixed command names, and the
' properties through which callers load values in and read results out. Most properties simply
' wrap a field. The String-typed companions (ResultIDString, NavigationTimeString and the like)
' parse numeric text into the matching Long or Integer field and store 0 for Nothing or
' non-numeric input. A few getters do more than return a field. IsCohortCommand and CheckComplete
' only expose their value when TestOptions has bit &H40000 set. Language and CompleteUrl fill in
' an empty field on first read, either with a default or from the Navigator, and write it back.
Imports System.Xml
Imports System.Xml.XPath
Imports BRIDATOR.Utilities
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports System.Web
Imports ITS.TagParsing
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class CMD

#Region " Member Variables "

    ''' <summary>
    ''' XML document and XPath navigator held together as instance state; nothing in this file
    ''' assigns or reads them.
    ''' </summary>
    Private mobjXMLTest As XmlDocument
    Private mobjXPathTest As XPath.XPathNavigator
    ''' <summary>
    ''' Flags the review and string-data paths; they default to False because no initializer is
    ''' given.
    ''' </summary>
    Private mblnIsReview As Boolean
    Private mblnIsStringData As Boolean

    Private mstrHtml5Strict As String
    Private mstrMetaIE As String

    ''' <summary>
    ''' Forced options and overrides are Long bit sets. They are written either directly or through
    ''' the String companions ForcedTestOptionsString and ForcedTestOverridesString.
    ''' </summary>
    Private mlngForcedTestOptions As Long
    Private mlngForcedTestOverrides As Long

    ''' <summary>
    ''' Omitted options and overrides sit beside the forced pair as separate Long bit sets. This
    ''' file only reads and writes them through OmittedOptions and OmittedOverrides.
    ''' </summary>
    Private mlngOmittedOptions As Long
    Private mlngOmittedOverrides As Long

    Private mintTestType As Integer

    Private mstrProctorNavCommand As String
    Private mintProctorCommandSequence As Integer

    Private mlngUserID As Long
    Private mlngOptions As Long
    Private mlngResultID As Long
    ''' <summary>
    ''' The local result id starts at 0 and is kept apart from mlngResultID, so a local id and a
    ''' server id can be held at the same time.
    ''' </summary>
    Private mlngLocalResultID As Long = 0
    Private mlngSurveyID As Long
    Private mlngProgramID As Long
    Private mlngOverrides As Long
    Private mintStartError As Integer

    ' Proctor Station login fields
    Private mlngInstitutionID As Long
    ''' <summary>
    ''' Cohort, session and session name each have a matching PassedIn flag below.
    ''' </summary>
    Private mlngCohortID As Long
    Private mlngActiveSessionID As Long
    Private mstrProctorSessionName As String
    ''' <summary>
    ''' These three flags turn True only inside the setters of CohortID, ActiveSessionID and
    ''' ProctorSessionName, and nothing here resets them. They therefore record that the setter ran,
    ''' even when it stored 0 or Nothing, which a check of the value alone could not tell apart from
    ''' the default.
    ''' </summary>
    Private mblnCohortIDPassedIn As Boolean = False
    Private mblnActiveSessionIDPassedIn As Boolean = False
    Private mblnProctorSessionNamePassedIn As Boolean = False

    ' Deployed Level Timing
    Private mdblTimeFactor As Double
    Private mdblBreakFactor As Double

    ' The textual form variables submitted to the query string
    Private mobjFormVars As NameValueCollection = Nothing

    ''' <summary>
    ''' The start type id defaults to 0 and is exposed through StartTypeID;
    ''' mblnCreateStartDataCalled starts False.
    ''' </summary>
    Private mlngStartTypeId As Long = 0
    Private mblnCreateStartDataCalled As Boolean = False

    ' Additional Properties Xml
    Private mstrPropertiesXml As String = ""

    ' Remote Server (when part of cluster offload process
    Private mstrRemoteServer As String = ""

    ''' <summary>
    ''' The check-status flag defaults to False and is exposed through CheckSessionStatus.
    ''' </summary>
    Private mblnCheckSessionStatus As Boolean = False
    Private mintFormSetActive As Integer
    Private mintFormSetNumber As Integer

    Private mblnIgnoreCache As Boolean = False

    ' This current resource is an ITS Element, and the access is being made by proxy
    Private mstrBrowser As String = ""
    Private mstrBrowserVersion As String = ""
    Private mstrBrowserLanguage As String = ""
    Private mstrSecureBrowserVersion As String = ""
    Private mstrSecureBrowserIdentifier As String = ""
    Private mstrOperatingSystem As String = ""

    Private mstrLanguage As String = ""
    Private mstrURID As String = ""
    Private mstrScriptLanguage As String = ""

    ''' <summary>
    ''' The annotations flag has no initializer and so defaults to False.
    ''' </summary>
    Private mblnGetAnnotations As Boolean

    Private mstrTarget As String = ""
    Private mstrTargetType As String = ""
    Private mstrMode As String = ""
    ''' <summary>
    ''' Colors is stored as Int16, so any value assigned to it must fit -32768 to 32767.
    ''' </summary>
    Private mshtColors As Int16 = 0
    Private mstrVideoResolution As String = ""

    Private mstrCode As String = ""
    Private mstrCodeGUID As String = ""
    Private mstrUserAgent As String = ""
    ' Defaults to non-element resource
    Private mstrContentType As String = ""
    Private mblnIsElementResource As Boolean = False

    ''' <summary>
    ''' The IP address starts as an empty string.
    ''' </summary>
    Private mstrIPAddress As String = ""

    Private mstrErrorLogMachineName As String = "."

    ' Logging this information for input into a tracking spreadsheet
    Private mstrStationNumber As String = ""

    ' Determine the relationship between the container and the html page that is being loaded
    Private mstrContainerMapping As String = ""
    Private mstrMediaOverrideUrl As String = ""
    Private mstrMediaCheckFile As String = ""

    ' CompleteUrl should reflect where to navigate to when the test completes = may be different than EXITSECTION call from item pages
    Private mstrCompleteUrl As String = ""
    Private mstrCompleteSP As String = ""
    Private mstrProctorHostUrl As String = ""

    ' ContinueUrl should reflect where to navigate to when the test is paused
    Private mstrContinueUrl As String = ""
    Private mstrPauseUrl As String = ""
    Private mstrErrorUrl As String = ""
    Private mstrUIStyle As String = ""

    ' Set an initial value for the validation GUID so we can test for an empty GUID
    Private mstrValidationGuid As String = Nothing
    ''' <summary>
    ''' These three Longs default to 0. ResultMethodID, LocalServerID and
    ''' OverrideCheckStatusInterval store whatever they are given without validation.
    ''' </summary>
    Private mlngResultMethodID As Long = 0
    Private mlngLocalServerID As Long = 0
    Private mlngOverrideCheckStatusInterval As Long = 0

    ' The external Url to navigate to for an external proxy call
    Private mstrExternalUrl As String = ""

    ' The version of the container received from the container
    Private mstrContainerVersion As String = ""

    ' The JavaScript error message from the container's containerHost
    Private mstrJavascriptErrorMsg As String = String.Empty

    ' The URL on the resource hosting the JavaScript error
    Private mstrJavascriptErrorUrl As String = String.Empty

    ' The line number of the resource hosting the JavaScript error
    Private mintJavascriptErrorLine As Integer = 0

    ''' <summary>
    ''' Starts True, so ErrorSeen reports True until something sets it False.
    ''' </summary>
    Private mblnErrorSeen As Boolean = True

    ' The location where the error occured
    Private mstrErrorLocation As String = String.Empty

    ' The items being entered which caused the error
    Private mstrErrorItems As String = String.Empty

    ''' <summary>
    ''' Defaults applied to a completed result on restart: timing disabled, and the Navigator
    ''' instruction LeaveCompleteAndSetReadOnly.
    ''' </summary>
    Private mblnCompletedRestartDisableTiming As Boolean = True
    Private menumCompletedRestartInstruction As Navigator.EnumRestartInstruction = Navigator.EnumRestartInstruction.LeaveCompleteAndSetReadOnly

    ' Determine the test mode
    Private menumTestMode As Navigator.EnumTestMode = Navigator.EnumTestMode.etmNormal

    ''' <summary>
    ''' Start navigation defaults to Navigator.EnumNavigation.enStart.
    ''' </summary>
    Private menumStartNavigation As Navigator.EnumNavigation = Navigator.EnumNavigation.enStart

    ' GeoLocation attributes
    Private mstrCountry As String = ""
    Private mstrRegion As String = ""
    Private mstrCity As String = ""
    Private mstrPostal As String = ""

    ''' <summary>
    ''' The save-score-report text starts empty and is exposed through SaveScoreReport.
    ''' </summary>
    Private mstrSaveScoreReport As String = ""

    ' Define the resource Locations and Prefixes
    Private mstrResourceLocation As String = ""
    Private mstrResourcePrefix As String = ""

    Private mstrResultLocation As String = ""
    Private mstrResultPrefix As String = ""

    ' The Support System that will return information to the container
    Private mstrSupportPath As String = ""

    ' Is this a restricted connection (and therefore queue up ItemResponse and send it at the end - or close to the end)
    Private mstrRestrictedConnection As String = ""

    ' XML Information from results
    Private mstrXMLInformation As String = ""
    ''' <summary>
    ''' Navigator form of the XML information, kept beside the raw string mstrXMLInformation.
    ''' </summary>
    Private mobjXMLInformation As XPathNavigator

    ''' <summary>
    ''' Starts as String.Empty. ContainerPassword has a Private getter, so outside code can set this
    ''' value but never read it back.
    ''' </summary>
    Private mstrContainerPassword As String = String.Empty

    ' Are we on a wireless connection and therefore need to group PageNavigation or use RESTART
    Private mblnWireless As Boolean

    ' Is the test connection via a secured connection (SSL/HTTPS)
    Private mblnIsSecure As Boolean

    ' Is the test connection via a remote desktop enabled
    Private mblnIsRemoteDesktopEnabled As Boolean

    ' Binary data stream
    Private mbytBinaryData() As Byte

    ' String data stream
    Private mstrStringData As String

    ' True if storage is set to local and the final save has been completed
    Private mblnLocalFinalSave As Boolean = False

    ''' <summary>
    ''' Caching security for binary and string data are kept separately.
    ''' mblnStringCachingSecuritySet starts False, which keeps "not set" distinct from the enum's
    ''' default value.
    ''' </summary>
    Private menumCachingSecurity As VELTADOR.Storage.IStorage.EnumCachingSecurity
    Private menumStringCachingSecurity As VELTADOR.Storage.IStorage.EnumCachingSecurity
    Private menumResourceType As VELTADOR.Storage.IStorage.EnumStorageLocation
    Private menumResultType As VELTADOR.Storage.IStorage.EnumStorageLocation
    ''' <summary>
    ''' The maximum media size is a Long with no initializer, so it defaults to 0.
    ''' </summary>
    Private mlngMaxMediaSize As Long
    Private mblnStringCachingSecuritySet As Boolean = False

    ''' <summary>
    ''' The save counter starts at -1 rather than 0.
    ''' </summary>
    Private mintSaveCounter As Integer = -1

    ''' <summary>
    ''' Custom-form and candidate fields. mlngCustomOptions is exposed through CustomOptions and
    ''' defaults to 0; mblnScrambled starts False.
    ''' </summary>
    Private mblnCustom As Boolean
    Private mlngCustomOptions As Long = 0
    Private mlngCandidateID As Long
    Private mlngCandidateDetailID As Long
    Private mlngFormID As Long
    Private mlngFlags As Long
    Private mblnScrambled As Boolean = False

    ''' <summary>
    ''' The admin-password flag defaults to False.
    ''' </summary>
    Private mblnUsesAdminPassword As Boolean = False

    Private mlngQueryOptions As Long = 0

    ' Overrides
    Private mlngTestOverrides As Long = 0

    ' Client WebClient tools at time of launch
    Private mlngDeliveryModes As Long = 0
    Private mlngConfiguredTools As Long = 0
    ' Determines whether the client tools are scraped from the
    ' registry at container initialization
    Private mblnIgnoreITSProtocolParsing As Boolean = False
    Private mblnAllowRightClickMenu As Boolean = False
    Private mblnDisplayRubies As Boolean = False

    ' Does the test contain uncachable resources
    Private mblnHasUncachables As Boolean = False

    ''' <summary>
    ''' Becomes True whenever the Language setter runs, including when it is given Nothing.
    ''' </summary>
    Private mblnLanguageSetFromOutside As Boolean = False
    ''' <summary>
    ''' Exposed read-only through GuidInvalid; it stays False unless set inside the class.
    ''' </summary>
    Private mblnGuidInvalid As Boolean = False

    ' 2/14/06 -- Support for MTS testing
    Private mlngDriverID As Long
    Private mlngEventID As Long
    Private mlngEventCandidateProductID As Long
    Private mlngDeliveryModelId As Long

    ''' <summary>
    ''' Registration and appointment ids default to 0; the two external ids are Strings that default
    ''' to Nothing.
    ''' </summary>
    Private mlngRegistrationID As Long
    Private mlngRegistrationTestID As Long
    Private mlngAppointmentID As Long
    Private mlngCenterUserID As Long
    Private mstrExternalCenterID As String
    Private mstrExternalRegistrationID As String
    Private mlngOrderProductID As Long

    ' Options used to store tools and overrides that can be configured on the client (from WebClient
    ' apps registry) or on the server.
    Private mlngConfigurableTools As Long
    Private mlngEnabledTools As Long
    ' HA Status for potential retry
    Private mblnDemoResult As Boolean
    Private mblnScoreReport As Boolean

    Private mblnSecurityException As Boolean

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' The test options bit set starts at 0, so with no options set, bit &amp;H40000 is clear and
    ''' IsCohortCommand and CheckComplete return their empty answers.
    ''' </summary>
    Private mlngTestOptions As Long = 0

    'BZ (4555)
    Private mblnIgnoreEssayBlock As Boolean = False

    ' Whether or not the result is not equated
    Private mblnNotEquated As Boolean = False
    ' Whether or not EnumNotEquated has been set for a navigator
    Private mblnNotEquatedSet As Boolean = False
    ' Used to determine when to remove HideScoreReport style from score report
    Private mblnRemoveHideScoreReport As Boolean = False


#End Region

#Region " Command-Related Variables "

    ' Initiate New form structures
    ' These properties are used to help pass temporary information to the front end

    Private mblnIsStart As Boolean = False
    ''' <summary>
    ''' Remote start, item preview, HTML essay and cohort flags all start False. Only the cohort
    ''' flag is gated on TestOptions when it is read.
    ''' </summary>
    Private mblnIsRemoteStart As Boolean = False
    Private mblnItemPreviewMode As Boolean = False
    Private mblnEssayIsHtml As Boolean = False
    Private mblnIsCohortCommand As Boolean = False
    ''' <summary>
    ''' Both start as String.Empty. CheckComplete returns mstrCheckComplete only while TestOptions
    ''' bit &amp;H40000 is set.
    ''' </summary>
    Private mstrCheckComplete As String = String.Empty
    Private mstrReplacementUI As String = String.Empty
    Private mblnAllowSolutions As Boolean = False

    ' Determine if normalized CSS styls should be disabled for this page
    Private mstrUICategory As String = String.Empty
    ''' <summary>
    ''' Normalization flag and page size default to False and 0.
    ''' </summary>
    Private mblnNormalizeCSS As Boolean = False
    Private mintHeight As Integer = 0
    Private mintWidth As Integer = 0

    ''' <summary>
    ''' The review mode starts as String.Empty.
    ''' </summary>
    Private mstrReviewMode As String = String.Empty

    ' The number of breaks specified by the test
    Private mintNumBreaks As Integer = 0

    ' As soon as navigation occurs, remember the time at which it occured
    ' This value is used to track leaving the previous page in all cases
    ' unless the previous page (ignore time) is specified at which point
    ' this value is ignored.
    Private mlngNavigationTime As Long = 0
    ''' <summary>
    ''' Held as a Long rather than a Boolean and exposed through EnableCutCopyPaste without any
    ''' range check.
    ''' </summary>
    Private mlngEnableCutCopyPaste As Long = 0
#End Region

#Region " Constants "

    ''' <summary>
    ''' Command names are upper-case strings. Review variants share the "REVIEW-" prefix, so each
    ''' variant is a distinct full string rather than a suffix on "REVIEW".
    ''' </summary>
    Private Const COMMAND_START As String = "START"
    Private Const COMMAND_STARTMEDIACACHE As String = "STARTMEDIACACHE"

    'Used for MTS start case
    Private Const COMMAND_START_NOLAUNCH As String = "START-NOLAUNCH"

    ''' <summary>
    ''' Quit and pause command names.
    ''' </summary>
    Private Const COMMAND_QUIT As String = "QUIT"
    Private Const COMMAND_PAUSE As String = "PAUSE"

    ''' <summary>
    ''' Step commands: the previous-step command is spelled "BACK", not "PREVIOUS".
    ''' </summary>
    Private Const COMMAND_NEXT As String = "NEXT"
    Private Const COMMAND_NEXTMARKCORRECT As String = "NEXTMARKCORRECT"
    Private Const COMMAND_SETITEMCORRECT As String = "SETITEMCORRECT"
    Private Const COMMAND_PREVIOUS As String = "BACK"

    ''' <summary>
    ''' Resource-fetch command names.
    ''' </summary>
    Private Const COMMAND_ITEM As String = "ITEM"
    Private Const COMMAND_DISPLAY As String = "DISPLAY"
    Private Const COMMAND_MEDIA As String = "MEDIA"
    Private Const COMMAND_CANDIDATEPICTURE As String = "CPIC"
    Private Const COMMAND_STRING As String = "STRING"
    Private Const COMMAND_FRAME As String = "FRAME"
    Private Const COMMAND_SKIN As String = "SKIN"

    ''' <summary>
    ''' The plain review command and its filtered variants.
    ''' </summary>
    Private Const COMMAND_REVIEW As String = "REVIEW"
    Private Const COMMAND_ALLITEMS As String = "REVIEW-ALL"
    Private Const COMMAND_UNANSWERED As String = "REVIEW-UNANSWERED"
    Private Const COMMAND_INCORRECT As String = "REVIEW-INCORRECT"
    Private Const COMMAND_CORRECT As String = "REVIEW-CORRECT"
    Private Const COMMAND_MARKEDCORRECT As String = "REVIEW-MARKEDCORRECT"
    Private Const COMMAND_MARKEDINCORRECT As String = "REVIEW-MARKEDINCORRECT"
    Private Const COMMAND_MARKED As String = "REVIEW-MARKED"
    Private Const COMMAND_MARKEDCOMMENT As String = "REVIEW-MARKEDCOMMENT"
    Private Const COMMAND_FORCOMMENT As String = "REVIEW-FORCOMMENT"

    ''' <summary>
    ''' Two similar names, "REVIEW-ITEM" and "ITEM-REVIEW", are separate constants with different
    ''' text, so they must not be swapped.
    ''' </summary>
    Private Const COMMAND_REVIEWITEM As String = "REVIEW-ITEM"
    Private Const COMMAND_ITEMREVIEW As String = "ITEM-REVIEW"
    Private Const COMMAND_ITEMREVIEWUPDATE As String = "ITEM-REVIEWUPDATE"
    Private Const COMMAND_REVIEWANSWERED As String = "REVIEW-ANSWERED"

    ''' <summary>
    ''' Jump commands to an item or a section.
    ''' </summary>
    Private Const COMMAND_GOTO As String = "GOTOITEM"
    Private Const COMMAND_GOTO_SECTION As String = "GOTOSECTION"
    Private Const COMMAND_NAVTO As String = "NAVTOITEM"

    ''' <summary>
    ''' Timeout command name.
    ''' </summary>
    Private Const COMMAND_TIMEOUT As String = "TIMEOUT"

    ''' <summary>
    ''' Completion, save and auxiliary page command names.
    ''' </summary>
    Private Const COMMAND_MARKCOMPLETE As String = "MARKCOMPLETE"
    Private Const COMMAND_SAVE As String = "SAVE"
    Private Const COMMAND_HIDDEN As String = "HIDDEN"
    Private Const COMMAND_PRINT As String = "PRINT"
    Private Const COMMAND_INSTRUCTION As String = "INSTRUCTION"
    Private Const COMMAND_SIMULATION As String = "SIMULATION"

    ''' <summary>
    ''' Score and script command names.
    ''' </summary>
    Private Const COMMAND_SCOREREPORT As String = "SCOREREPORT"
    Private Const COMMAND_SCOREITEM As String = "SCOREITEM"
    Private Const COMMAND_IMGSCRIPT As String = "IMGSCRIPT"

    ''' <summary>
    ''' Section and refresh commands. "REFRESH" and "BROWSERREFRESH" are separate commands.
    ''' </summary>
    Private Const COMMAND_BEGINNINGOFSECTION As String = "BEGINNINGOFSECTION"
    Private Const COMMAND_EXITSECTION As String = "EXITSECTION"
    Private Const COMMAND_RESTARTSECTION As String = "RESTARTSECTION"
    Private Const COMMAND_HELP As String = "HELP"
    Private Const COMMAND_STANDALONEITEM As String = "STANDALONEITEM"
    Private Const COMMAND_ALERTADMIN As String = "ALERTADMIN"
    Private Const COMMAND_REFRESH As String = "REFRESH"
    Private Const COMMAND_BROWSERREFRESH As String = "BROWSERREFRESH"

    ' 2/7/06 -- General support for SCOREDIALOG, replacing PARSCOREDIALOG
    Private Const COMMAND_SCOREDIALOG As String = "SCOREDIALOG"
    ''' <summary>
    ''' Partial-score and survey-result dialog command names.
    ''' </summary>
    Private Const COMMAND_SCOREDIALOGPARTIAL As String = "SCOREDIALOGPARTIAL"
    Private Const COMMAND_SURVEYRESULTS As String = "SURVEYRESULTS"

    ''' <summary>
    ''' Restart commands tied to the score report and to surveys.
    ''' </summary>
    Private Const COMMAND_SCOREREPORTRESTART As String = "SCOREREPORTRESTART"
    Private Const COMMAND_RESTARTSURVEY As String = "RESTARTSURVEY"

    ''' <summary>
    ''' Return, navigate-and-quit and reload command names.
    ''' </summary>
    Private Const COMMAND_RETURN As String = "RETURN"
    Private Const COMMAND_NAVIGATEANDQUIT As String = "NAVIGATEANDQUIT"
    Private Const COMMAND_RELOAD As String = "RELOAD"

    ''' <summary>
    ''' Language commands: content-language and interface-language swaps are separate names.
    ''' </summary>
    Private Const COMMAND_SWAPCONTENTLANGUAGE As String = "SWAPCONTENTLANGUAGE"

    ''' <summary>
    ''' Interface language, inactivity and read-only command names; the NONAV variant is its own
    ''' string.
    ''' </summary>
    Private Const COMMAND_SWAPLANGUAGE As String = "SWAPLANGUAGE"
    Private Const COMMAND_INACTIVITYTIMEOUT As String = "INACTIVITYTIMEOUT"
    Private Const COMMAND_MARKREADONLY As String = "MARKREADONLY"
    Private Const COMMAND_MARKREADONLYNONAV As String = "MARKREADONLYNONAV"
    ' 1/20/2006 Use SCOREDIALOG, not RETRY
    Private Const COMMAND_RETRY As String = "RETRY"

    ' 1/20/2006 Used with SCOREDIALOG
    Private Const COMMAND_COMPLETESESSION As String = "COMPLETESESSION"
    ''' <summary>
    ''' Pause, close and score-view command names.
    ''' </summary>
    Private Const COMMAND_PAUSESESSION As String = "PAUSESESSION"
    Private Const COMMAND_COMPLETECLOSE As String = "COMPLETECLOSE"
    Private Const COMMAND_VIEWSCOREREPORT As String = "VIEWSCOREREPORT"
    ''' <summary>
    ''' Item view and score preview command names.
    ''' </summary>
    Private Const COMMAND_VIEWITEM As String = "VIEWITEM"
    Private Const COMMAND_SCOREPREVIEW As String = "SCOREPREVIEW"

    ''' <summary>
    ''' Auto-refresh command name.
    ''' </summary>
    Private Const COMMAND_AUTOREFRESH As String = "AUTOREFRESH"

    ' 1/20/2006 This might be set using either STRING or FRAME
    Private Const COMMAND_ADJUSTTIME As String = "ADJUSTTIME"

    ' 1/26/07 PROCTORNAV Support
    Private Const COMMAND_PROCTORNAV As String = "PROCTORNAV"

    ' 4/3/07 DOMC Support
    ' 10/18/07 Added DOMC to pause set
    Private Const COMMAND_DOMC As String = "DOMC"

    ' 1/3/08 Do final Check Complete portion of Restart or Retry
    Private Const COMMAND_CHECKCOMPLETE As String = "CHECKCOMPLETE"

    ' Replacement UI Operability
    Private Const COMMAND_CONTINUEURL As String = "CONTINUEURL"
    ''' <summary>
    ''' External-URL command name, alongside the continue-URL command.
    ''' </summary>
    Private Const COMMAND_EXTERNALURL As String = "EXTERNALURL"

    ' Verify Tests (DEV only)
    Private Const COMMAND_GOTOSEQ As String = "GOTOSEQ"

    ' Generic Test Navigation (Strike out and additional commands)
    Private Const COMMAND_TESTOPTIONS As String = "TESTOPTIONS"
    ''' <summary>
    ''' Key-based jump commands, counterparts of GOTOITEM and NAVTOITEM.
    ''' </summary>
    Private Const COMMAND_GOTOKEY As String = "GOTOKEY"
    Private Const COMMAND_NAVTOKEY As String = "NAVTOKEY"

    ' Frame URL Keyword
    Private Const FRAME_URL_TEXT As String = "veltador.aspx?cmd=frame&urid="
    ''' <summary>
    ''' Item page URL with only the cmd parameter set.
    ''' </summary>
    Private Const ITEM_URL_TEXT As String = "veltador.aspx?cmd=item"

#End Region

#Region " Member Classes "

    ''' <summary>
    ''' Navigator and storage objects. Nav and Store return them as they are, so both may be Nothing
    ''' until assigned.
    ''' </summary>
    Private mobjNavigator As Navigator
    Private mobjStorage As VELTADOR.Storage.IStorage

    ' This object exposes special, non-string build methods
    Private mobjBuild As Build

    ''' <summary>
    ''' A 56-element Byte array. ReadOnly fixes only which array the field refers to; the elements
    ''' themselves can still be written.
    ''' </summary>
    Private ReadOnly fk_priv As Byte() = New Byte(55) {}

#End Region

#Region "Definition Xml Version and Extendable QueryString"

    ''' <summary>
    ''' Backing field for DefinitionXmlVersion, starting at 0.
    ''' </summary>
    Private mshtDefintionXmlVersion As Int16 = 0

    ''' <summary>
    ''' Plain Int16 wrapper, also used by ExtendableQueryString.
    ''' </summary>
    Public Property DefinitionXmlVersion() As Int16
        Get
            Return mshtDefintionXmlVersion
        End Get
        Set(ByVal Value As Int16)
            mshtDefintionXmlVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter renders the version as decimal text, so 3 becomes "3". The setter changes the
    ''' version only for numeric text and otherwise keeps the previous value; this differs from the
    ''' *String properties below, which reset to 0. Convert.ToInt16 throws an OverflowException for
    ''' numeric text outside the Int16 range, such as "40000".
    ''' </summary>
    Public Property ExtendableQueryString() As String
        Get
            Return String.Format("{0}", DefinitionXmlVersion)
        End Get
        Set(ByVal Value As String)
            If Utility.IsStringNumeric(Value, Nothing) Then
                DefinitionXmlVersion = Convert.ToInt16(Value)
            End If
        End Set
    End Property

    ' Command String for this object
    Public Property Parameters As String = ""
    Public Property IgnoreInitializeResultAnswers As Boolean = False

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Does nothing; all initial state comes from the field initializers and from property sets
    ''' made after construction.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns mobjNavigator unchanged, so it can be Nothing. ResultIsComplete and CompleteUrl
    ''' check for that before using it.
    ''' </summary>
    Public ReadOnly Property Nav() As Navigator
        Get
            Return mobjNavigator
        End Get
    End Property

    ''' <summary>
    ''' Friend, so storage is reachable only from within the same assembly.
    ''' </summary>
    Friend ReadOnly Property Store() As VELTADOR.Storage.IStorage
        Get
            Return mobjStorage
        End Get
    End Property

    Public Property EnableCutCopyPaste() As Long
        Get
            Return mlngEnableCutCopyPaste
        End Get
        Set(ByVal Value As Long)
            mlngEnableCutCopyPaste = Value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites mstrContentType with whatever Utility.GetContentType derives from the URID,
    ''' replacing any earlier value.
    ''' </summary>
    Private Sub SetContentTypeFromURID(ByVal URID As String)
        mstrContentType = Utility.GetContentType(URID)
    End Sub

    ''' <summary>
    ''' The getter is Private, so outside code can only write this value.
    ''' </summary>
    Public Property ContainerPassword() As String
        Private Get
            Return mstrContainerPassword
        End Get
        Set(ByVal Value As String)
            mstrContainerPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Friend, so connection flags can be set only from within the assembly.
    ''' </summary>
    Friend Property Wireless() As Boolean
        Get
            Return mblnWireless
        End Get
        Set(ByVal Value As Boolean)
            mblnWireless = Value
        End Set
    End Property

    Friend Property IsSecure() As Boolean
        Get
            Return mblnIsSecure
        End Get
        Set(ByVal Value As Boolean)
            mblnIsSecure = Value
        End Set
    End Property

    Friend Property IsRemoteDesktopEnabled() As Boolean
        Get
            Return mblnIsRemoteDesktopEnabled
        End Get
        Set(ByVal Value As Boolean)
            mblnIsRemoteDesktopEnabled = Value
        End Set
    End Property

    Public Property AllowSolutions() As Boolean
        Get
            Return mblnAllowSolutions
        End Get
        Set(ByVal Value As Boolean)
            mblnAllowSolutions = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the text as given, including Nothing.
    ''' </summary>
    Public Property SaveScoreReport() As String
        Get
            Return mstrSaveScoreReport
        End Get
        Set(ByVal Value As String)
            mstrSaveScoreReport = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; 0 is the default.
    ''' </summary>
    Public Property OverrideCheckStatusInterval() As Long
        Get
            Return mlngOverrideCheckStatusInterval
        End Get
        Set(ByVal Value As Long)
            mlngOverrideCheckStatusInterval = Value
        End Set
    End Property

    ''' <summary>
    ''' The replacement UI string is stored without any normalization.
    ''' </summary>
    Public Property ReplacementUI() As String
        Get
            Return mstrReplacementUI
        End Get
        Set(ByVal Value As String)
            mstrReplacementUI = Value
        End Set
    End Property

    Public Property NormalizeCSS() As Boolean
        Get
            Return mblnNormalizeCSS
        End Get
        Set(ByVal Value As Boolean)
            mblnNormalizeCSS = Value
        End Set
    End Property

    Public Property UICategory() As String
        Get
            Return mstrUICategory
        End Get
        Set(ByVal Value As String)
            mstrUICategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Html5Strict and MetaIE start as Nothing because their fields have no initializer, unlike
    ''' most string fields here.
    ''' </summary>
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
        Set(ByVal Value As String)
            mstrMetaIE = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain wrapper over the omitted options bit set.
    ''' </summary>
    Public Property OmittedOptions() As Long
        Get
            Return mlngOmittedOptions
        End Get
        Set(ByVal Value As Long)
            mlngOmittedOptions = Value
        End Set
    End Property

    Public Property OmittedOverrides() As Long
        Get
            Return mlngOmittedOverrides
        End Get
        Set(ByVal Value As Long)
            mlngOmittedOverrides = Value
        End Set
    End Property

    ''' <summary>
    ''' Direct Long access. ForcedTestOptionsString writes the same field.
    ''' </summary>
    Public Property ForcedTestOptions() As Long
        Get
            Return mlngForcedTestOptions
        End Get
        Set(ByVal Value As Long)
            mlngForcedTestOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting "12" stores 12, while Nothing or "abc" stores 0. The getter returns decimal text, so
    ''' a value round-trips. Convert.ToInt64 still throws for numeric text beyond the Int64 range.
    ''' </summary>
    Public Property ForcedTestOptionsString() As String
        Get
            Return mlngForcedTestOptions.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mlngForcedTestOptions = Convert.ToInt64(Value)
            Else
                mlngForcedTestOptions = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Direct Long access to the forced overrides bit set.
    ''' </summary>
    Public Property ForcedTestOverrides() As Long
        Get
            Return mlngForcedTestOverrides
        End Get
        Set(ByVal Value As Long)
            mlngForcedTestOverrides = Value
        End Set
    End Property

    ''' <summary>
    ''' Same parsing rule as ForcedTestOptionsString, applied to the overrides field.
    ''' </summary>
    Public Property ForcedTestOverridesString() As String
        Get
            Return mlngForcedTestOverrides.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mlngForcedTestOverrides = Convert.ToInt64(Value)
            Else
                mlngForcedTestOverrides = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns False when no navigator exists yet, rather than throwing.
    ''' </summary>
    Public ReadOnly Property ResultIsComplete() As Boolean
        Get
            If mobjNavigator IsNot Nothing Then
                Return mobjNavigator.IsComplete
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Height and Width default to 0 and are stored without range checks.
    ''' </summary>
    Public Property Height() As Integer
        Get
            Return mintHeight
        End Get
        Set(ByVal Value As Integer)
            mintHeight = Value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return mintWidth
        End Get
        Set(ByVal Value As Integer)
            mintWidth = Value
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

    ''' <summary>
    ''' Read-only, so the HTML-essay flag can only be changed inside the class.
    ''' </summary>
    Public ReadOnly Property EssayIsHtml() As Boolean
        Get
            Return mblnEssayIsHtml
        End Get
    End Property

    ''' <summary>
    ''' Bit &amp;H40000 (262144) of TestOptions gates the read. With TestOptions = &amp;H40001 the
    ''' stored flag is returned; with &amp;H1 the result is False whatever was stored. The setter
    ''' always stores the value, so a flag set early becomes visible once the bit is on.
    ''' </summary>
    Public Property IsCohortCommand() As Boolean
        Get
            If (TestOptions And &H40000L) = &H40000L Then
                Return mblnIsCohortCommand
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            mblnIsCohortCommand = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated on the same &amp;H40000 bit as IsCohortCommand. When the bit is clear, String.Empty is
    ''' returned while the stored text is kept.
    ''' </summary>
    Public Property CheckComplete() As String
        Get
            If (TestOptions And &H40000L) = &H40000L Then
                Return mstrCheckComplete
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            mstrCheckComplete = Value
        End Set
    End Property

    Public ReadOnly Property VELTADORVersion() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Write-only; the collection reference is stored as given, and Nothing clears it.
    ''' </summary>
    Public WriteOnly Property FormVars() As NameValueCollection
        Set(ByVal Value As NameValueCollection)
            mobjFormVars = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the array reference itself, so a caller that changes its elements changes this
    ''' object's data.
    ''' </summary>
    Public ReadOnly Property BinaryData() As Byte()
        Get
            Return mbytBinaryData
        End Get
    End Property

    ''' <summary>
    ''' The string data is Nothing until the class assigns it.
    ''' </summary>
    Public ReadOnly Property StringData() As String
        Get
            Return mstrStringData
        End Get
    End Property

    Public Property IgnoreEssayBlock() As Boolean
        Get
            Return mblnIgnoreEssayBlock
        End Get
        Set(ByVal Value As Boolean)
            mblnIgnoreEssayBlock = Value
        End Set
    End Property

    Public ReadOnly Property GuidInvalid() As Boolean
        Get
            Return mblnGuidInvalid
        End Get
    End Property

    ''' <summary>
    ''' Proctor sequence and command are plain wrappers with no validation.
    ''' </summary>
    Public Property ProctorCommandSequence() As Integer
        Get
            Return mintProctorCommandSequence
        End Get
        Set(ByVal Value As Integer)
            mintProctorCommandSequence = Value
        End Set
    End Property

    Public Property ProctorNavCommand() As String
        Get
            Return mstrProctorNavCommand
        End Get
        Set(ByVal Value As String)
            mstrProctorNavCommand = Value
        End Set
    End Property

    Public Property CheckSessionStatus() As Boolean
        Get
            Return mblnCheckSessionStatus
        End Get
        Set(ByVal Value As Boolean)
            mblnCheckSessionStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' IsStart and IsRemoteStart are independent flags, both starting False.
    ''' </summary>
    Public Property IsStart() As Boolean
        Get
            Return mblnIsStart
        End Get
        Set(ByVal Value As Boolean)
            mblnIsStart = Value
        End Set
    End Property

    Public Property IsRemoteStart() As Boolean
        Get
            Return mblnIsRemoteStart
        End Get
        Set(ByVal Value As Boolean)
            mblnIsRemoteStart = Value
        End Set
    End Property

    ''' <summary>
    ''' Direct Long access. ResultIDString writes the same field.
    ''' </summary>
    Public Property ResultID() As Long
        Get
            Return mlngResultID
        End Get
        Set(ByVal Value As Long)
            mlngResultID = Value
        End Set
    End Property

    Public Property LocalResultID() As Long
        Get
            Return mlngLocalResultID
        End Get
        Set(ByVal Value As Long)
            mlngLocalResultID = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or non-numeric text stores 0, so "abc" and "0" give the same result. "42" stores 42
    ''' and reads back as "42".
    ''' </summary>
    Public Property ResultIDString() As String
        Get
            Return mlngResultID.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mlngResultID = Convert.ToInt64(Value)
            Else
                mlngResultID = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the navigation timestamp as a Long with no unit conversion.
    ''' </summary>
    Public Property NavigationTime() As Long
        Get
            Return mlngNavigationTime
        End Get
        Set(ByVal Value As Long)
            mlngNavigationTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Same parse-or-zero rule as ResultIDString, applied to the navigation time.
    ''' </summary>
    Public Property NavigationTimeString() As String
        Get
            Return mlngNavigationTime.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mlngNavigationTime = Convert.ToInt64(Value)
            Else
                mlngNavigationTime = 0
            End If
        End Set
    End Property

    Public Property SurveyID() As Long
        Get
            Return mlngSurveyID
        End Get
        Set(ByVal Value As Long)
            mlngSurveyID = Value
        End Set
    End Property

    Public Property ProgramID() As Long
        Get
            Return mlngProgramID
        End Get
        Set(ByVal Value As Long)
            mlngProgramID = Value
        End Set
    End Property

    ''' <summary>
    ''' The program id follows the same rule: numeric text is parsed with Convert.ToInt64, and
    ''' anything else stores 0.
    ''' </summary>
    Public Property ProgramIDString() As String
        Get
            Return mlngProgramID.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mlngProgramID = Convert.ToInt64(Value)
            Else
                mlngProgramID = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, so setting Nothing replaces the "" default with Nothing.
    ''' </summary>
    Public Property PropertiesXml() As String
        Get
            Return mstrPropertiesXml
        End Get
        Set(ByVal Value As String)
            mstrPropertiesXml = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; empty means no remote server is set.
    ''' </summary>
    Public Property RemoteServer() As String
        Get
            Return mstrRemoteServer
        End Get
        Set(ByVal Value As String)
            mstrRemoteServer = Value
        End Set
    End Property

    Public Property StartTypeID() As Long
        Get
            Return mlngStartTypeId
        End Get
        Set(ByVal Value As Long)
            mlngStartTypeId = Value
        End Set
    End Property

    Public Property ResultMethodID() As Long
        Get
            Return mlngResultMethodID
        End Get
        Set(ByVal Value As Long)
            mlngResultMethodID = Value
        End Set
    End Property

    Public Property LocalServerID() As Long
        Get
            Return mlngLocalServerID
        End Get
        Set(ByVal Value As Long)
            mlngLocalServerID = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter marks the cohort as passed in even when the value is 0.
    ''' </summary>
    Friend Property CohortID() As Long
        Get
            Return mlngCohortID
        End Get
        Set(ByVal Value As Long)
            mlngCohortID = Value
            mblnCohortIDPassedIn = True
        End Set
    End Property

    ''' <summary>
    ''' The setter marks the session as passed in for any value, 0 included.
    ''' </summary>
    Friend Property ActiveSessionID() As Long
        Get
            Return mlngActiveSessionID
        End Get
        Set(ByVal Value As Long)
            mlngActiveSessionID = Value
            mblnActiveSessionIDPassedIn = True
        End Set
    End Property

    ''' <summary>
    ''' The setter marks the name as passed in even when it is Nothing.
    ''' </summary>
    Friend Property ProctorSessionName() As String
        Get
            Return mstrProctorSessionName
        End Get
        Set(ByVal Value As String)
            mstrProctorSessionName = Value
            mblnProctorSessionNamePassedIn = True
        End Set
    End Property

    Public Property UserID() As Long
        Get
            Return mlngUserID
        End Get
        Set(ByVal Value As Long)
            mlngUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Direct Integer access. StartErrorString writes the same field.
    ''' </summary>
    Public Property StartError() As Integer
        Get
            Return mintStartError
        End Get
        Set(ByVal Value As Integer)
            mintStartError = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses Convert.ToInt32, so numeric text beyond the Int32 range such as "3000000000" throws
    ''' rather than falling back to 0.
    ''' </summary>
    Public Property StartErrorString() As String
        Get
            Return mintStartError.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mintStartError = Convert.ToInt32(Value)
            Else
                mintStartError = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The six JavaScript-named functions that follow forward directly to Utility, giving instance
    ''' access to its URI encode and decode and its escape and unescape routines. Each returns the
    ''' Utility result unchanged.
    ''' </summary>
    Public Function JavascriptEncodeURI(ByVal unencodedString As String) As String
        Return Utility.EncodeURI(unencodedString)
    End Function

    Public Function JavascriptDecodeURI(ByVal encodedString As String) As String
        Return Utility.DecodeURI(encodedString)
    End Function

    Public Function JavascriptEncodeURIComponent(ByVal unencodedString As String) As String
        Return Utility.EncodeURIComponent(unencodedString)
    End Function

    Public Function JavascriptDecodeURIComponent(ByVal encodedString As String) As String
        Return Utility.DecodeURIComponent(encodedString)
    End Function

    Public Function JavascriptEscape(ByVal unescapedString As String) As String
        Return Utility.Escape(unescapedString)
    End Function

    Public Function JavascriptUnescape(ByVal escapedString As String) As String
        Return Utility.Unescape(escapedString)
    End Function

    ''' <summary>
    ''' Direct Integer access. JavascriptErrorLineString writes the same field.
    ''' </summary>
    Public Property JavascriptErrorLine() As Integer
        Get
            Return mintJavascriptErrorLine
        End Get
        Set(ByVal Value As Integer)
            mintJavascriptErrorLine = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or non-numeric text stores 0, and 0 is also the field's default.
    ''' </summary>
    Public Property JavascriptErrorLineString() As String
        Get
            Return mintJavascriptErrorLine.ToString()
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing AndAlso Utility.IsStringNumeric(Value, Nothing) Then
                mintJavascriptErrorLine = Convert.ToInt32(Value)
            Else
                mintJavascriptErrorLine = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing and "" both become String.Empty, so the getter never returns Nothing.
    ''' </summary>
    Public Property JavascriptErrorUrl() As String
        Get
            Return mstrJavascriptErrorUrl
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                mstrJavascriptErrorUrl = Value
            Else
                mstrJavascriptErrorUrl = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Normalizes Nothing to String.Empty in the same way as JavascriptErrorUrl.
    ''' </summary>
    Public Property JavascriptErrorMsg() As String
        Get
            Return mstrJavascriptErrorMsg
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                mstrJavascriptErrorMsg = Value
            Else
                mstrJavascriptErrorMsg = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True through the field initializer.
    ''' </summary>
    Public Property ErrorSeen() As Boolean
        Get
            Return mblnErrorSeen
        End Get
        Set(ByVal Value As Boolean)
            mblnErrorSeen = Value
        End Set
    End Property

    ''' <summary>
    ''' ErrorItems and ErrorLocation store values as given, without the empty-string normalization
    ''' used by the JavaScript error properties.
    ''' </summary>
    Public Property ErrorItems() As String
        Get
            Return mstrErrorItems
        End Get
        Set(ByVal Value As String)
            mstrErrorItems = Value
        End Set
    End Property

    Public Property ErrorLocation() As String
        Get
            Return mstrErrorLocation
        End Get
        Set(ByVal Value As String)
            mstrErrorLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing becomes "", but "" is kept, so the getter never returns Nothing.
    ''' </summary>
    Public Property URID() As String
        Get
            Return mstrURID
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                mstrURID = Value
            Else
                mstrURID = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter writes "ENU" back into the field when it is Nothing or "". The setter maps only
    ''' Nothing to "ENU", so setting "" stores "" and the next read turns it into "ENU". Every set
    ''' marks the language as set from outside, whatever the value.
    ''' </summary>
    Public Property Language() As String
        Get
            If String.IsNullOrEmpty(mstrLanguage) Then
                mstrLanguage = "ENU"
            End If
            Return mstrLanguage
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                mstrLanguage = Value
            Else
                mstrLanguage = "ENU"
            End If
            mblnLanguageSetFromOutside = True
        End Set
    End Property

    ''' <summary>
    ''' Nothing and "" both store "".
    ''' </summary>
    Public Property MediaUrlOverride() As String
        Get
            Return mstrMediaOverrideUrl
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                mstrMediaOverrideUrl = Value
            Else
                mstrMediaOverrideUrl = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing becomes ""; any other value, including whitespace, is stored as given.
    ''' </summary>
    Public Property MediaCheckFile() As String
        Get
            Return mstrMediaCheckFile
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                mstrMediaCheckFile = Value
            Else
                mstrMediaCheckFile = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' While the field is empty and a navigator with a loaded result exists, the getter copies
    ''' Navigator.CompleteUrl into the field and keeps it. Later reads return that cached copy until
    ''' the field is set to "" or Nothing, both of which store "". If the navigator's value is
    ''' itself empty, the copy is tried again on every read.
    ''' </summary>
    Public Property CompleteUrl() As String
        Get
            If String.IsNullOrEmpty(mstrCompleteUrl) AndAlso mobjNavigator IsNot Nothing AndAlso mobjNavigator.IsResultLoaded Then
                mstrCompleteUrl = mobjNavigator.CompleteUrl
            End If
            Return mstrCompleteUrl
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                mstrCompleteUrl = Value
            Else
                mstrCompleteUrl = ""
            End If
        End Set
    End Property

#End Region

End Class
