' Holds the declared state of the Generate class: string constants that name review columns and
' relative image paths, a large set of private fields for item data, display settings and
' once-only flags, StringBuilder buffers, XML documents, and ten public events. Because the class
' is marked Partial, these members belong to one Generate type together with any other Partial
' Generate declaration in the same assembly and namespace. No method appears here, so the only
' behaviour is initialization. When an instance is created, every field gets its initializer or
' its Visual Basic default of False, 0 or Nothing.
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Text
Imports BRIDATOR.Data.AccessLayer
Imports BRIDATOR.Utilities

Public Partial Class Generate

    ''' <summary>
    ''' This is the only Friend field and every other field is Private, so it is the one field that
    ''' code elsewhere in the same assembly can read or assign directly.
    ''' </summary>
    Friend GetVELTADORPrompt As VELTADORPromptRetriever

    ''' <summary>
    ''' Being Const, the value is fixed at compile time and copied into each place that uses it; it
    ''' matches the class name exactly.
    ''' </summary>
    Private Const MODULE_NAME As String = "Generate"


    ''' <summary>
    ''' The 24 review column keys below are all distinct lower-case strings, and compound keys join
    ''' words with hyphens, as in incomplete-mark-combo. Under the default binary string comparison,
    ''' any string meant to match one must use the same spelling, case and hyphens.
    ''' </summary>
    Private Const REVIEW_COLUMN_INCOMPLETE As String = "incomplete"
    Private Const REVIEW_COLUMN_MARK As String = "mark"
    Private Const REVIEW_COLUMN_MARKUNMARK As String = "mark-unmark"
    Private Const REVIEW_COLUMN_COMBO As String = "incomplete-mark-combo"
    Private Const REVIEW_COLUMN_SUPERCOMBO As String = "completion-mark-combo"
    Private Const REVIEW_COLUMN_SEQ As String = "seq"
    Private Const REVIEW_COLUMN_NAME As String = "name"
    Private Const REVIEW_COLUMN_CORRECT As String = "correct"
    Private Const REVIEW_COLUMN_DIAGNOSTIC As String = "diagnostic"
    Private Const REVIEW_COLUMN_SCORE As String = "score"
    Private Const REVIEW_COLUMN_ANSWER As String = "answer"
    Private Const REVIEW_COLUMN_ANSWERINCOMP As String = "answer-incomplete-combo"
    Private Const REVIEW_COLUMN_DESCRIPTION As String = "description"
    Private Const REVIEW_COLUMN_REVIEWDESCRIPTION As String = "reviewdescription"
    Private Const REVIEW_COLUMN_STATUS As String = "status"
    Private Const REVIEW_COLUMN_STATUSCOMBO As String = "status-combo"
    Private Const REVIEW_COLUMN_MARKTEXT As String = "mark-text"
    Private Const REVIEW_COLUMN_INCOMPLETETEXT As String = "incomplete-text"
    Private Const REVIEW_COLUMN_COMPLETETEXT As String = "complete-text"
    Private Const REVIEW_COLUMN_ANSWERNUMBER As String = "answernumber"
    Private Const REVIEW_COLUMN_ANSWERNUMBERINCOMP As String = "answernumber-incomplete-combo"
    Private Const REVIEW_COLUMN_MARKCOMMENTGRAPHIC As String = "mark-comment-graphic"
    Private Const REVIEW_COLUMN_INCOMPLETEGRAPHIC As String = "incomplete-graphic"
    Private Const REVIEW_COLUMN_COMPLETEGRAPHIC As String = "complete-graphic"

    ''' <summary>
    ''' Every image path is relative, starts with VELTADOR/ and has no leading slash, so the final
    ''' location depends on the base path or URL it is resolved against.
    ''' </summary>
    Private Const IMG_CHECKED_PATH As String = "VELTADOR/checked.gif"
    Private Const IMG_UNCHECKED_PATH As String = "VELTADOR/unchecked.gif"
    Private Const IMG_CHECKMARK_PATH As String = "VELTADOR/checkmark.gif"
    Private Const IMG_OVAL_CHECKED_PATH As String = "VELTADOR/circlechecked.gif"
    Private Const IMG_OVAL_UNCHECKED_PATH As String = "VELTADOR/circleunchecked.gif"
    Private Const IMG_BOX_CHECKED_PATH As String = "VELTADOR/boxchecked.gif"
    Private Const IMG_BOX_UNCHECKED_PATH As String = "VELTADOR/boxunchecked.gif"
    Private Const IMG_ICON_ARROW As String = "VELTADOR/iconarrow.gif"
    Private Const IMG_ICON_BLOCK As String = "VELTADOR/iconblock.gif"
    ''' <summary>
    ''' The letter and number variants share the same checked image, bubble_checked.gif; only their
    ''' unchecked images differ.
    ''' </summary>
    Private Const IMG_CIRCLE_LETTER_CHECKED_PATH As String = "VELTADOR/bubble_checked.gif"
    ''' <summary>
    ''' The path holds the literal token %letter%, so it names no real file as written; replacing
    ''' the token with a value such as b would give VELTADOR/b_unchecked.gif.
    ''' </summary>
    Private Const IMG_CIRCLE_LETTER_UNCHECKED_PATH As String = "VELTADOR/%letter%_unchecked.gif"
    Private Const IMG_CIRCLE_NUMBER_CHECKED_PATH As String = "VELTADOR/bubble_checked.gif"
    ''' <summary>
    ''' Follows the same pattern as the letter path but uses the token %number%; replacing it with 3
    ''' would give VELTADOR/3_unchecked.gif.
    ''' </summary>
    Private Const IMG_CIRCLE_NUMBER_UNCHECKED_PATH As String = "VELTADOR/%number%_unchecked.gif"

    Private Const IMG_BIGRADIO_CHECKED_PATH As String = "VELTADOR/bigradiochecked.gif"
    Private Const IMG_BIGRADIO_UNCHECKED_PATH As String = "VELTADOR/bigradiounchecked.gif"

    Private Const IMG_RADIO_CHECKED_PATH As String = "VELTADOR/radiochecked.gif"
    Private Const IMG_RADIO_UNCHECKED_PATH As String = "VELTADOR/radiounchecked.gif"
    ''' <summary>
    ''' Three separate image files share the listen base name: the plain one and the _over and _down
    ''' variants.
    ''' </summary>
    Private Const IMG_TTSPLAY As String = "VELTADOR/listen.gif"
    Private Const IMG_TTSPLAY_OVER As String = "VELTADOR/listen_over.gif"
    Private Const IMG_TTSPLAY_DOWN As String = "VELTADOR/listen_down.gif"

    Private mudtTarget As TargetType
    Private mudtBrowserType As BrowserType
    Private mdecBrowserVersion As Decimal
    ''' <summary>
    ''' Initialized to String.Empty, so it can be read as a string at once; String fields here with
    ''' no initializer, such as mstrMarkText below, start as Nothing instead.
    ''' </summary>
    Private mstrUIStyle As String = String.Empty
    Private mblnGroupedItems As Boolean
    Private mblnAllowMark As Boolean
    Private mblnDisableOptionNumbers As Boolean
    Private mstrMarkText As String
    Private mstrMarkTooltip As String
    ''' <summary>
    ''' Both distances default to 15 and are Decimal, so fractional pixel values can be stored
    ''' without rounding.
    ''' </summary>
    Private mdecPointClickPixelWidthFromCenter As Decimal = 15
    Private mdecPointClickPixelHeightFromCenter As Decimal = 15
    ''' <summary>
    ''' A Long initialized to 0. Not every field with an mlng prefix is Long: mlngOptionCount,
    ''' mlngMinGroups, mlngItemNumber and several others below are declared Integer.
    ''' </summary>
    Private mlngPresentationOptions As Long = 0
    Private mblnHasMCRow As Boolean = False
    Private mintLastAnswerID As Integer
    Private mblnAllowDiagnostic As Boolean
    Private mstrDiagnosticText As String
    Private mblnDiagnosticDisplay As Boolean
    Private mblnMarkCorrectAnswer As Boolean
    Private mstrEssayPrefill As String
    ''' <summary>
    ''' Declared Integer despite the mlng prefix, so it holds only values up to 2,147,483,647.
    ''' </summary>
    Private mlngOptionCount As Integer
    Private mblnAllowSolution As Boolean
    Private mblnHasMediaPlayer As Boolean = False
    Private mblnHasHtml5MultimediaTag As Boolean = False
    Private mblnHasAudioFile As Boolean = False
    Private mblnHtml5MultimediaScriptAdded As Boolean = False
    Private mblnMediaScriptAdded As Boolean = False
    Private mstrSolutionIcon As String
    Private mstrSolutionText As String
    Private mstrSolutionToolTip As String
    Private mblnSolutionDisplay As Boolean
    Private mstrIDList As String
    Private mstrItemPartCloseTag As String
    Private mblnWordCountShown As Boolean
    Private mblnCharCountShown As Boolean
    Private mintTabIndex As Integer = 0
    Private mintTabIndexForItemShell As Integer = 0
    Private mstrSavedStrikeoutHtml As String = String.Empty
    Private mstrSavedStatsHtml As String = String.Empty
    Private mblnHasMediaGallery As Boolean = False
    Private mblnMediaGalleryScriptAdded As Boolean = False
    Private mblnHasAutoLinks As Boolean = False
    Private mblnCorrectness As Boolean
    Private mstrCorrectIcon As String
    Private mstrIncorrectIcon As String
    Private mblnCorrectDisplay As Boolean
    Private mblnOutputHiddenInput As Boolean
    Private mblnOutputHiddenOptionValue As Boolean

    Private mblnOutputHiddenStrikeout As Boolean
    Private mstrTestMaster As String
    Private mblnPageReadOnly As Boolean = False
    Private mblnHasItemList As Boolean = False

    Private mdirCurrentDirective As ItemDirective = ItemDirective.None

    Private mblnMCOptionIsVertical As Boolean

    ''' <summary>
    ''' Starts as Nothing, unlike the builders created with New further down. It must be given a new
    ''' StringBuilder before any Append or ToString call, which would otherwise throw a
    ''' NullReferenceException.
    ''' </summary>
    Private msbMCVerticalFooter As System.Text.StringBuilder = Nothing
    Private mblnLearningContentDisplayed As Boolean = False

    ''' <summary>
    ''' The same rule applies to these two builders, which are Nothing until assigned; the Integer
    ''' column span and Boolean beside them start at 0 and False.
    ''' </summary>
    Private msbMCSolution As System.Text.StringBuilder = Nothing
    Private msbMCDomcButtons As System.Text.StringBuilder = Nothing
    Private mintMCSolutionColSpan As Integer = 0
    Private mblnHasMCSolution As Boolean = False

    ''' <summary>
    ''' The work area and source area builders also start as Nothing and need a New StringBuilder
    ''' before use.
    ''' </summary>
    Private msbWorkArea As System.Text.StringBuilder = Nothing
    Private msbSourceArea As System.Text.StringBuilder = Nothing

    Private mstrMCRowType As String = String.Empty
    ''' <summary>
    ''' Defaults to td, the HTML table data cell element name, while the row type string above it
    ''' starts empty.
    ''' </summary>
    Private mstrMCColElement As String = "td"
    Private mintMCStartingColumn As Integer = 0
    Private mintMCColumn As Integer = 0

    ''' <summary>
    ''' Both XmlElement references start as Nothing, so member access on either one before
    ''' assignment throws a NullReferenceException.
    ''' </summary>
    Private mResultItemElement As XmlElement = Nothing
    Private mTestItemElement As XmlElement = Nothing
    Private mlngMinGroups As Integer

    Private mstrItemName As String
    Private mstrItemType As String = String.Empty
    ''' <summary>
    ''' Created with New, so Add can be called on it straight away; it starts with zero entries.
    ''' </summary>
    Private mlistItemTypes As New List(Of String)
    Private mstrOriginalItemType As String
    Private mlngItemNumber As Integer
    Private mlngItemSequence As Integer
    Private mblnItemIsCorrect As Boolean
    Private mblnItemIsMarked As Boolean
    Private mblnItemIsMarkedForComment As Boolean
    Private mlngItemDiagnosticCode As Integer
    Private mstrItemAnswer As String
    Private mstrItemPassageHighlights As String
    ''' <summary>
    ''' Declared without bounds, so the array is Nothing, not a zero-length array, until it is
    ''' assigned or dimensioned; reading its Length before then throws.
    ''' </summary>
    Private mstrItemAnswers() As String
    Private mstrItemOptionValue As String
    Private mstrItemData As String

    Private mstrRandomOptionOrder As String
    Private mstrRandomDistractorOrder As String
    Private mstrRandomOptionKey As String
    Private mintInstructionCount As Integer = 0

    Private mreviewConfiguration As ReviewConfiguration

    Private mstrCorrectStyle As String
    Private mblnCorrectStyleSet As Boolean

    Private mblnAddPassageHighlightScript As Boolean

    ''' <summary>
    ''' From here through the ES options, most settings have a Boolean of the same name ending in
    ''' Set declared beside them. Before any assignment, each value holds its type default and each
    ''' Set flag is False.
    ''' </summary>
    Private mudtStemSequence As StemSequenceFormat
    Private mudtStemLayout As StemSequenceLayout
    Private mstrItemSequenceFormat As String
    Private mblnStemSequenceSet As Boolean

    Private mudtMCOptionLabel As MCOptionLabelText
    Private mblnMCOptionLabelSet As Boolean

    Private mudtMCRowLabel As MCOptionLabelText
    Private mblnMCRowLabelSet As Boolean

    Private mudtMCOptionMarkerSingle As MCOptionMarker
    Private mudtMCOptionStrikeoutLocation As MCOptionStrikeoutLocation

    Private mblnMCOptionMarkerSingleSet As Boolean
    Private mblnMCOptionStrikeoutLocationSet As Boolean
    Private mudtMCOptionMarkerMultiple As MCOptionMarker
    Private mblnMCOptionMarkerMultipleSet As Boolean
    Private mstrMCOptionLabelSeparator As String
    Private mblnMCOptionLabelSeparatorSet As Boolean
    Private mstrMCRowLabelSeparator As String
    Private mblnMCRowLabelSeparatorSet As Boolean

    Private mblnMCCustomCircle As Boolean

    Private mblnlMCCustomSelector As Boolean
    Private mblnMCCustomSelectorSet As Boolean

    Private mblnMCOptionMarkerDeselectSet As Boolean
    Private mblnMCOptionMarkerDeselect As Boolean

    Private mudtESOptionLabel As MCOptionLabelText
    Private mblnESOptionLabelSet As Boolean
    Private mudtESOptionMarkerSingle As MCOptionMarker
    Private mblnESOptionMarkerSingleSet As Boolean
    Private mudtESOptionMarkerMultiple As MCOptionMarker
    Private mblnESOptionMarkerMultipleSet As Boolean
    Private mstrESOptionLabelSeparator As String
    Private mblnESOptionLabelSeparatorSet As Boolean
    Private mblnESCustomCircle As Boolean
    Private mblnESCustomCircleSet As Boolean

    Private mstrITSSeparator As String
    Private mblnITSSeparatorSet As Boolean

    Private mlngItemTotalCount As Integer

    ''' <summary>
    ''' Both start as empty strings rather than Nothing.
    ''' </summary>
    Private mstrHitOrMiss As String = ""
    Private mstrSolutionKeys As String = ""
    Private mlngMaximumAnswersAllowed As Integer
    Private mblnStemNumbering As Boolean

    ' This StringBuilder accumulates the javascript for the page load function
    Private mstrPageLoadScript As New System.Text.StringBuilder
    Private msbPrependToPageScript As New System.Text.StringBuilder
    ''' <summary>
    ''' Despite the mstr prefix, this field and mstrPageResponses are StringBuilder objects created
    ''' with New. They accept Append straight away and give their text only through ToString.
    ''' </summary>
    Private mstrOnJQueryReadyScript As New System.Text.StringBuilder
    Private mstrCurrentKey As String
    Private mstrPageResponses As New System.Text.StringBuilder

    ''' <summary>
    ''' Declared without bounds, so the ItemPartType array is Nothing until it is dimensioned; the
    ''' Integer counter beside it starts at 0.
    ''' </summary>
    Private mudtItemPartStack() As ItemPartType
    Private mlngItemPartCounter As Integer

    Private mblnAllowStrikeOut As Boolean
    Private mstrStrikeoutList As String
    Private mstrStrikeoutListSearch As String
    Private mblnMCItemExist As Boolean
    Private mblnOptionSelectExist As Boolean
    Private mblnPointClickExist As Boolean
    Private mblnHotAreaExists As Boolean
    Private mblnActiveAreaExists As Boolean
    Private mblnDragDropExists As Boolean
    Private mblnActiveScreenExists As Boolean
    Private mblnProgrammingExists As Boolean
    Private mblnBuildListExists As Boolean

    Private mblnEnableDragDrop As Boolean
    Private mblnEnableDragDropSet As Boolean
    Private mblnEnableScrollStatus As Boolean
    Private mblnEnableScrollStatusSet As Boolean

    Private mblnEssaySelectExist As Boolean
    Private meetEssayEntryType As EssayEntry = EssayEntry.None

    Private mstrID As String
    Private mlngTestOptions As Long = 0
    Private mblnIsMatchingTarget As Boolean = False

    Private mstrKeyboardLayoutStart As String = String.Empty
    Private mblnHasAudioFiles As Boolean = False

    ''' <summary>
    ''' The 25 flags from here to mblnAudioFileScriptAppended have no initializer, so each one
    ''' starts False for a new instance.
    ''' </summary>
    Private mblnEssayScriptAppended As Boolean
    Private mblnQuestionScriptAppended As Boolean
    Private mblnMapHighlightScriptAppended As Boolean
    Private mblnLabScriptAppended As Boolean
    Private mblnCustomItemScriptAppended As Boolean
    Private mblnHotAreaScriptAppended As Boolean
    Private mblnAudioCaptureScriptAppended As Boolean
    Private mblnActiveAreaScriptAppended As Boolean
    Private mblnLiveApplicationScriptAppended As Boolean
    Private mblnDragDropScriptAppended As Boolean
    Private mblnProgrammingScriptAppended As Boolean
    Private mblnInputNumberScriptAppended As Boolean
    Private mblnBuildListScriptAppended As Boolean
    Private mblnRangyInputsScriptAppended As Boolean
    Private mblnActiveScreenScriptAppended As Boolean
    Private mblnInterlinearScriptAppended As Boolean
    Private mblnWordSelectScriptAppended As Boolean
    Private mblnGriddedResponseScriptAppended As Boolean
    Private mblnSequencingScriptAppended As Boolean
    Private mblnJQueryUIScriptAppended As Boolean
    Private mblnVariableScriptAppended As Boolean
    Private mblnLineScriptAppended As Boolean
    Private mblnJumpScriptAppended As Boolean
    Private mblnSolutionsScriptAppended As Boolean
    Private mblnAudioFileScriptAppended As Boolean

    ''' <summary>
    ''' Unlike the flags above, these two are set to False explicitly, which gives the same starting
    ''' value.
    ''' </summary>
    Private mblnAddedJQXCore As Boolean = False
    Private mblnAddedJQXBase As Boolean = False

    Private mblnTooltipOptionsSet As Boolean = False
    Private mstrTooltipOptions As String = String.Empty
    Private mdblRawScore As Double = 0

    Private mblnRandomOptions As Boolean = False

    ''' <summary>
    ''' This builder is left as Nothing, like the ArrayList of random exceptions below, so both need
    ''' an instance assigned before use.
    ''' </summary>
    Private msbEssayScript As System.Text.StringBuilder = Nothing
    Private mblnIsAnswerLock As Boolean = False
    Private mintItemVisits As Integer = 0
    Private mblnItemReadOnly As Boolean = False
    Private mstrAnswerLockHeader As String = ""
    Private mstrAnswerLockPlaceholder As String = ""
    Private mstrAnswerLockFooter As String = ""
    ''' <summary>
    ''' The only Boolean field in the class initialized to True; every other Boolean starts False.
    ''' </summary>
    Private mblnPreviousItemVisible As Boolean = True
    Private mintNumDistractors As Integer = 0
    Private mintNumAnswers As Integer = 0
    Private malRandomExceptions As ArrayList = Nothing

    ''' <summary>
    ''' The three XmlDocument fields start as Nothing, so no document exists until one is assigned.
    ''' </summary>
    Private mxmlWorkArea As XmlDocument = Nothing
    Private mxmlSourceArea As XmlDocument = Nothing
    Private mxmlGroups As XmlDocument = Nothing
    Private mblnUseSprite As Boolean = False

    Private mblnItemPreviewMode As Boolean = False

    Private mblnIsMCRow As Boolean = False
    Private mintMCGroupNumber As Integer = 0
    Private mblnMCHasCustomLabel As Boolean = False
    ''' <summary>
    ''' Created with New, like the sequencing builder below, so both accept Append at once.
    ''' </summary>
    Private msbHtmlAttributes As New System.Text.StringBuilder

    Private mintSplitterLocation As Integer = 0

    Private msbSequencingData As New System.Text.StringBuilder
    Private mblnAddedTile As Boolean = False

    Private mblnScramble As Boolean = False
    Private mlngQueryOptions As Long = 0
    Private mlngTestOverrides As Long = 0
    Private mlngDeliveryModes As Long = 0
    Private mlngConfiguredTools As Long = 0

    ' Global flags for domc operations
    Private mblnDomc As Boolean = False

    Private mblnDomcShowOptionsCreated As Boolean = False
    ''' <summary>
    ''' The only Decimal field with a non-integer default, 0.5.
    ''' </summary>
    Private mdecDomcRandom As Decimal = 0.5

    ' Domc option is used to calculate the current option and name it for highlight
    Private mintDomcCurrentOption As Integer = 0
    Private mintNumOptionsToSelect As Integer = 0


    ''' <summary>
    ''' A Long starting at 0, like the other option Long fields above.
    ''' </summary>
    Private mlngEnableCutCopyPaste As Long = 0

    Private mblnShowStats As Boolean = False

    Private mstrAllowedLanguageFormats As String = ""


    ''' <summary>
    ''' Each of these ten events uses a named handler delegate type. RaiseEvent on an event with no
    ''' handler attached does nothing, so any value a handler would supply is simply not produced.
    ''' </summary>
    Public Event AddTextToSpeechString As AddTextToSpeechStringEventHandler
    Public Event GetListItems As GetListItemsEventHandler
    Public Event GetImageInformation As GetImageInformationEventHandler
    Public Event BuildWorkArea As BuildWorkAreaEventHandler
    Public Event GetDragDropPrompts As GetDragDropPromptsEventHandler
    Public Event GetImageUrl As GetImageUrlEventHandler
    Public Event GetStringResource As GetStringResourceEventHandler
    Public Event FixQueryStrings As FixQueryStringsEventHandler
    Public Event GetVariable As GetVariableEventHandler
    Public Event GetLanguage As GetLanguageEventHandler

End Class
