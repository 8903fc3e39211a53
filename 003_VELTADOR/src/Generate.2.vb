' Holds the page-level and item-level state that the Generate class reads while it writes item
' markup. It also exposes that state through properties and resets it at page and item boundaries.
' ConfigurePage sets the page flags, and ConfigureItem reads one of them (the solution-display
' flag), so the page must be configured before its items. Each item is framed by ConfigureItem and
' FinalizeItem, and each exhibit by ConfigureExhibit and FinalizeExhibit. Across those calls the
' class keeps running strings of per-item correctness and solution keys, plus sticky "exists"
' flags for the item types it has seen. The TestMaster setter clears cached "...Set" flags, so
' values taken from a new test master are looked up again.
Option Explicit On
Option Strict On

Imports System.Configuration
Imports System.Text
Imports System.Text.RegularExpressions
Imports BRIDATOR.Utilities
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports BRIDATOR.Utilities.IO

Partial Public Class Generate

    '+------------------------------------------------------------------------------+
    '|                             Member variables                                 |
    '+------------------------------------------------------------------------------+

    '  row should be displayed per group

    'Begin code related to generating response feedback
    'End code related to generating response feedback

    '-- start setting variables ONLY ONCE at Page Level --
    '-- end setting variables ONLY ONCE at Page Level --

    'end of the list to guarantee a match

    ' Options Reference class.
    ' a label (e.g. A, B, C).


    '+------------------------------------------------------------------------------+
    '|                              Public  members                                 |
    '+------------------------------------------------------------------------------+

    ''' <summary>
    ''' Adds a string to the list of allowed language formats
    ''' </summary>
    ''' <param name="languageFormats"></param>
    Friend Sub AddAllowedLanguageFormats(ByVal languageFormats As String)
        ' Splits both comma lists, drops empty entries and merges them with Union, which keeps the
        ' first-seen order and removes duplicates. For example, "en,fr" merged with "fr,,de" gives
        ' "en,fr,de". The stored list must not be Nothing, because Split is called on it.
        mstrAllowedLanguageFormats = String.Join(",", mstrAllowedLanguageFormats.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries) _
                        .Union(languageFormats.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)).ToArray())
    End Sub
    ''' <summary>
    ''' Allowed language formats for prompts in language.txt
    ''' </summary>
    Private Property AllowedLanguageFormats() As String
        Get
            Return mstrAllowedLanguageFormats
        End Get
        Set(ByVal value As String)
            mstrAllowedLanguageFormats = value
        End Set
    End Property

    Friend Property EnableCutCopyPaste() As Long
        Get
            Return mlngEnableCutCopyPaste
        End Get
        Set(ByVal value As Long)
            mlngEnableCutCopyPaste = value
        End Set
    End Property

    Friend Property AllowMark() As Boolean
        Get
            Return mblnAllowMark
        End Get
        Set(ByVal value As Boolean)
            mblnAllowMark = value
        End Set
    End Property

    Friend Property Scramble() As Boolean
        Get
            Return mblnScramble
        End Get
        Set(ByVal value As Boolean)
            mblnScramble = value
        End Set
    End Property

    Friend Property QueryOptions() As Long
        Get
            Return mlngQueryOptions
        End Get
        Set(ByVal value As Long)
            mlngQueryOptions = value
        End Set
    End Property

    Friend Property TestOverrides() As Long
        Get
            Return mlngTestOverrides
        End Get
        Set(ByVal value As Long)
            mlngTestOverrides = value
        End Set
    End Property

    Friend Property DeliveryModes() As Long
        Get
            Return mlngDeliveryModes
        End Get
        Set(ByVal value As Long)
            mlngDeliveryModes = value
        End Set
    End Property

    Friend Property ConfiguredTools() As Long
        Get
            Return mlngConfiguredTools
        End Get
        Set(ByVal value As Long)
            mlngConfiguredTools = value
        End Set
    End Property

    Friend ReadOnly Property HtmlAttributes() As String
        Get
            ' Returns a snapshot of the builder's text, so later AddHtmlAttribute calls do not
            ' change a string already handed out.
            Return msbHtmlAttributes.ToString
        End Get
    End Property

    Friend Sub AddHtmlAttribute(ByVal attributeString As String)
        ' The leading space lets the whole result follow a tag name directly. Adding "a=1" and
        ' then "b=2" gives " a=1 b=2".
        msbHtmlAttributes.Append(" ")
        msbHtmlAttributes.Append(attributeString)
    End Sub

    Friend Sub AppendToPageScript(ByVal scriptToAppend As String)
        ' Appends the text exactly as given, with no separator, so each caller supplies its own
        ' statement ending.
        mstrPageLoadScript.Append(scriptToAppend)
    End Sub

    Friend Property UIStyle() As String
        Get
            Return mstrUIStyle
        End Get
        Set(ByVal value As String)
            mstrUIStyle = value
        End Set
    End Property

    Friend Property ItemPreviewMode() As Boolean
        Get
            Return mblnItemPreviewMode
        End Get
        Set(ByVal value As Boolean)
            mblnItemPreviewMode = value
        End Set
    End Property

    Friend Property UseSprite() As Boolean
        Get
            Return mblnUseSprite
        End Get
        Set(ByVal value As Boolean)
            mblnUseSprite = value
        End Set
    End Property

    Friend ReadOnly Property RandomExceptions() As ArrayList
        Get
            ' Returns the live list. ConfigureItem replaces it with a new ArrayList, so a
            ' reference taken earlier keeps the previous item's values.
            Return malRandomExceptions
        End Get
    End Property

    Friend WriteOnly Property EssayPrefill() As String
        Set(ByVal Value As String)
            mstrEssayPrefill = Value
        End Set
    End Property

    Friend ReadOnly Property EssayEntryType() As EssayEntry
        Get
            Return meetEssayEntryType
        End Get
    End Property

    Friend ReadOnly Property HasMCRow() As Boolean
        Get
            Return mblnHasMCRow
        End Get
    End Property

    Friend ReadOnly Property HasItemList() As Boolean
        Get
            Return mblnHasItemList
        End Get
    End Property

    Public ReadOnly Property IsPassageHighlight As Boolean
        Get
            Return mblnAddPassageHighlightScript
        End Get
    End Property

    Public ReadOnly Property NumDistractors() As Integer
        Get
            Return mintNumDistractors
        End Get
    End Property
    Public ReadOnly Property NumAnswers() As Integer
        Get
            Return mintNumAnswers
        End Get
    End Property
    Public ReadOnly Property NumOptionsToSelect() As Integer
        Get
            Return mintNumOptionsToSelect
        End Get
    End Property

    Public ReadOnly Property NumOptions As Integer
        Get
            Return mlngOptionCount
        End Get
    End Property
    Public ReadOnly Property RandomOptions() As Boolean
        Get
            Return mblnRandomOptions
        End Get
    End Property

    ''' <summary>
    ''' The randomized solution key
    ''' </summary>
    Public Property RandomOptionKey() As String
        Get
            Return mstrRandomOptionKey
        End Get

        Set(ByVal value As String)
            mstrRandomOptionKey = value
        End Set
    End Property

    ''' <summary>
    ''' The randomized order of item options
    ''' </summary>
    Public Property RandomOptionOrder() As String
        Get
            Return mstrRandomOptionOrder
        End Get

        Set(ByVal value As String)
            mstrRandomOptionOrder = value
        End Set
    End Property

    ''' <summary>
    ''' The randomized order of item distractors if distractors are present
    ''' </summary>
    Public Property RandomDistractorOrder() As String
        Get
            Return mstrRandomDistractorOrder
        End Get

        Set(ByVal value As String)
            mstrRandomDistractorOrder = value
        End Set
    End Property

    Public Sub CreateRandomOptionKey()
        ' RandomOptionOrder must already hold the order for this item, because both the key and
        ' the answer are remapped through it.
        Me.RandomOptionKey = Utility.ConvertKeyToRandomOptionKey(mstrCurrentKey, Me.RandomOptionOrder)
        Me.SetRandomOptionKeyAsCurrent()
    End Sub

    Public Sub SetRandomOptionKeyAsCurrent()
        ' Keeps the key and the stored answer in the same randomized numbering. Each call converts
        ' whatever answer is stored, so a second call converts an answer that was already
        ' converted.
        mstrCurrentKey = Me.RandomOptionKey
        mstrItemAnswer = Utility.ConvertResponseToRandomOptionResponse(mstrItemAnswer, Me.RandomOptionOrder)
        mstrItemAnswers = mstrItemAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
    End Sub

    Public Property TestOptions() As Long
        Get
            Return mlngTestOptions
        End Get
        Set(ByVal value As Long)
            mlngTestOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Solution Key for the Current Item
    ''' </summary>
    Public ReadOnly Property CurrentKey() As String
        Get
            Return mstrCurrentKey
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the student is allowed to use the Right Click Context Menu, false otherwise.
    ''' </summary>
    Public ReadOnly Property AllowRightClickMenu() As Boolean
        Get
            ' Each flag property ANDs TestOptions with one enum bit. Any nonzero result converts
            ' to True, and zero converts to False.
            Return CBool(TestOptions And CUInt(TestOptionsType.AllowRightClickMenu))
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the ruby tag is enabled for the test, false otherwise.
    ''' </summary>
    Public ReadOnly Property DisplayRubies() As Boolean
        Get
            Return CBool(TestOptions And CLng(DeliveryOptions.EnumTestOptions.EnableRubies))
        End Get
    End Property

    ''' <summary>
    ''' Returns true if tooltips are allowed for the test, false otherwise.
    ''' </summary>
    Public ReadOnly Property ShowItemTooltips() As Boolean
        Get
            Return CBool(TestOptions And CUInt(DeliveryOptions.EnumTestOptions.EnableItemTooltips))
        End Get
    End Property

    ''' <summary>
    ''' Returns true if text to speech is enabled for the test, false otherwise.
    ''' </summary>
    Public ReadOnly Property EnableTextToSpeech() As Boolean
        Get
            Return CBool(TestOptions And CUInt(DeliveryOptions.EnumTestOptions.EnableTextToSpeech))
        End Get
    End Property

    ''' <summary>
    ''' Returns true if read always is enabled for the test, false otherwise.
    ''' </summary>
    Public ReadOnly Property AutoReadAlways() As Boolean
        Get
            Return CBool(TestOptions And CUInt(DeliveryOptions.EnumTestOptions.AutoReadAlways))
        End Get
    End Property

    ''' <summary>
    ''' Returns true if readAlwaysInitialOnly is enabled for the test, false otherwise.
    ''' </summary>
    Public ReadOnly Property AutoReadInitialOnly() As Boolean
        Get
            Return CBool(TestOptions And CUInt(DeliveryOptions.EnumTestOptions.AutoReadInitialOnly))
        End Get
    End Property

    Public ReadOnly Property DisplaySolutions() As Boolean
        Get
            Return mblnSolutionDisplay
        End Get
    End Property

    Public ReadOnly Property AllowSolutions() As Boolean
        Get
            Return mblnAllowSolution
        End Get
    End Property

    Public Property Browser() As BrowserType
        Get
            Return mudtBrowserType
        End Get
        Set(value As BrowserType)
            mudtBrowserType = value
        End Set
    End Property

    Public Property BrowserVersion() As Decimal
        Get
            Return mdecBrowserVersion
        End Get
        Set(value As Decimal)
            mdecBrowserVersion = value
        End Set
    End Property

    ''' <summary>
    ''' ConfigureItem and ConfigurePage both check this value for TargetType.EnumPP, so it has to be
    ''' set before they run for the overrides to apply.
    ''' </summary>
    Public Property Target() As TargetType
        Get
            Return mudtTarget
        End Get
        Set(value As TargetType)
            mudtTarget = value
        End Set
    End Property

    Public WriteOnly Property TestMaster() As String
        Set(ByVal Value As String)
            ' Each "...Set" flag marks a value already read from the current test master. Clearing
            ' them when a new master is assigned makes the next reads fetch fresh values instead
            ' of reusing the old ones.
            mstrTestMaster = Value
            mblnCorrectStyleSet = False
            mblnMCCustomSelectorSet = False
            mblnMCOptionLabelSet = False
            mblnMCOptionLabelSeparatorSet = False
            mblnMCOptionMarkerMultipleSet = False
            mblnMCOptionMarkerSingleSet = False
            mblnMCOptionStrikeoutLocationSet = False
            mblnESCustomCircleSet = False
            mblnESOptionLabelSet = False
            mblnESOptionLabelSeparatorSet = False
            mblnESOptionMarkerMultipleSet = False
            mblnESOptionMarkerSingleSet = False
            mblnESCustomCircleSet = False
            mblnMCOptionMarkerDeselectSet = False
            mblnStemSequenceSet = False
            mblnITSSeparatorSet = False
            mblnEnableDragDropSet = False
            mblnEnableScrollStatusSet = False
            mblnTooltipOptionsSet = False
        End Set
    End Property

    Friend ReadOnly Property MCGroupTotal() As Integer
        Get
            Return mintMCGroupNumber
        End Get
    End Property

    Friend ReadOnly Property MCHasCustomLabel() As Boolean
        Get
            Return mblnMCHasCustomLabel
        End Get
    End Property

    Friend ReadOnly Property ResultItemElement() As XmlElement
        Get
            Return mResultItemElement
        End Get
    End Property

    Friend Sub ShowStats()
        mblnShowStats = True
    End Sub
    '+------------------------------------------------------------------------------+
    '|                          ConfigureItem() Sub                                 |
    '+------------------------------------------------------------------------------+
    '
    'Description:
    '    Stores item information.
    'Parameters:
    '    ItemType        Item type
    '    ItemSequence    Item visit number
    '    Key             Solution keys (1;2;3)
    '    Marked          Has this item been marked?
    '    Right           Has this item been answered correctly?
    '    Diagnostic      Item diagnostic code
    '    Answer          Current response
    '    AllowStrikeout  Does current item allow strikeout markers?
    '
    Public Sub ConfigureItem(ByVal ItemType As String, Optional ByVal UseSpriteForImages As Boolean = False, Optional ByVal ItemSequence As Integer = 0, Optional ByVal ItemName As String = "", Optional ByVal ItemNumber As Integer = 0, Optional ByVal Key As String = "", Optional ByVal MinAnswersRequired As Integer = 0, Optional ByVal MaxAnswersAllowed As Integer = 1, Optional ByVal IsMarked As Boolean = False, Optional ByVal IsMarkedForComment As Boolean = False, Optional ByVal IsCorrect As Boolean = False, Optional ByVal Diagnostic As Integer = 0, Optional ByVal Answer As String = "", Optional ByVal AllowStrikeout As Boolean = False, Optional ByVal MarkCorrectAnswer As Boolean = False, Optional ByVal MinGroups As Integer = 0, Optional ByVal OptionValue As String = "", Optional ByVal ItemData As String = "", Optional ByVal StrikeoutList As String = "", Optional ByVal RandomizeOptions As Boolean = False, Optional ByVal RandomOptionOrder As String = "", Optional ByVal RandomOptionKey As String = "", Optional ByVal IsAnswerLock As Boolean = False, Optional ByVal ItemVisits As Integer = 0, Optional ByVal ItemReadOnly As Boolean = False, Optional ByVal AnswerLockHeader As String = "", Optional ByVal AnswerLockPlaceholder As String = "", Optional ByVal AnswerLockFooter As String = "", Optional ByVal PreviousItemVisible As Boolean = True, Optional ByVal DistractorCount As Integer = 0, Optional ByVal AnswerCount As Integer = 0, Optional ByVal RandomExceptions As String = "", Optional ByVal workAreaXml As XmlDocument = Nothing, Optional ByVal sourceAreaXml As XmlDocument = Nothing, Optional ByVal groupsXml As XmlDocument = Nothing, Optional ByVal ItemPassageHighlights As String = "", Optional ByVal domc As Boolean = False, Optional ByVal domcRandom As Decimal = 0.5D, Optional ByVal domcCurrentOption As Integer = 0, Optional ByVal numOptionsToSelect As Integer = 0, Optional ByVal itemTestElement As XmlElement = Nothing, Optional ByVal itemResultElement As XmlElement = Nothing)

        'save item data to module level variables
        mstrItemName = ItemName
        ' Per-item flags for learning content and statistics start off each time. ShowStats turns
        ' the stats flag on again for the current item only.
        mblnUseSprite = UseSpriteForImages
        mstrItemType = ItemType
        mblnLearningContentDisplayed = False
        mblnShowStats = False
        mResultItemElement = itemResultElement
        mTestItemElement = itemTestElement

        ' The type list is not cleared here, so it collects each distinct item type once across
        ' every item and exhibit configured on this instance.
        If Not mlistItemTypes.Contains(ItemType) Then mlistItemTypes.Add(ItemType)


        mlngItemNumber = ItemNumber
        mlngItemSequence = ItemSequence

        ' mblnItemIsMarked has different meanings depending upon item type
        ' For Multiple choice items:
        '    mblnItemIsMarked = the user has marked the item correct
        ' For Essay items:
        '    mblnItemIsMarked = the user has marked the item for comment
        mblnItemIsMarked = IsMarked
        mblnItemIsMarkedForComment = IsMarkedForComment
        mblnItemIsCorrect = IsCorrect
        ' The option count starts at zero for every item and is read back through NumOptions.
        mlngOptionCount = 0

        mxmlWorkArea = workAreaXml
        mxmlSourceArea = sourceAreaXml
        mxmlGroups = groupsXml

        mlngItemDiagnosticCode = Diagnostic
        mstrItemAnswer = Answer
        mstrItemPassageHighlights = ItemPassageHighlights

        ' Remote items keep the raw answer text in mstrItemAnswer, but their answer array is
        ' empty. Splitting an empty string with RemoveEmptyEntries yields zero elements. For other
        ' types, an answer of "2,,4" gives {"2","4"}.
        If Not ItemType.Equals("RemoteItem", StringComparison.OrdinalIgnoreCase) Then
            mstrItemAnswers = mstrItemAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Else
            mstrItemAnswers = String.Empty.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        End If

        mstrItemPartCloseTag = String.Empty

        mstrItemOptionValue = OptionValue
        mblnMarkCorrectAnswer = MarkCorrectAnswer            'Mark canned text for diagnostic

        mlngMaximumAnswersAllowed = MaxAnswersAllowed

        mlngMinGroups = MinGroups

        ' Diagnostics show only for an incorrect item when solution display is on.
        ' mblnSolutionDisplay comes from ConfigurePage, so calling this method before
        ' ConfigurePage uses the previous page's value.
        mblnDiagnosticDisplay = (Not mblnItemIsCorrect) And mblnSolutionDisplay

        mstrItemData = ItemData

        mblnRandomOptions = RandomizeOptions
        mstrRandomOptionOrder = RandomOptionOrder
        mstrRandomOptionKey = RandomOptionKey

        mintNumDistractors = DistractorCount
        mintNumAnswers = AnswerCount

        ' This split keeps empty entries, unlike the answer split. "1,,3" gives "1", "", "3", and
        ' an empty argument gives a list holding one empty string.
        malRandomExceptions = New ArrayList(RandomExceptions.Split(",".ToCharArray))

        mintLastAnswerID = 0

        mintTabIndexForItemShell = 0

        mblnIsAnswerLock = IsAnswerLock
        mintItemVisits = ItemVisits
        mblnItemReadOnly = ItemReadOnly
        mstrAnswerLockHeader = AnswerLockHeader
        mstrAnswerLockPlaceholder = AnswerLockPlaceholder
        mstrAnswerLockFooter = AnswerLockFooter
        mblnPreviousItemVisible = PreviousItemVisible

        mblnWordCountShown = False
        mblnCharCountShown = False

        mintMCGroupNumber = 0
        mblnMCHasCustomLabel = False

        'reset the following values so that they are recalculated from new item setting in this file
        Select Case mstrItemType?.ToLowerInvariant()

            Case "multiplechoice"
                mblnMCItemExist = True

            Case "optionselect"
                mblnOptionSelectExist = True

            Case "pointclick"
                mblnPointClickExist = True

            Case "matrix"
                mblnOptionSelectExist = True

            Case "essayselect"
                mblnEssaySelectExist = True

            Case "activearea"
                mblnActiveAreaExists = True

            Case "hotarea"
                mblnHotAreaExists = True

            Case "dragdrop"
                mblnDragDropExists = True

            Case "activescreen"
                mblnDragDropExists = True
                mblnActiveScreenExists = True

            Case "buildlist"
                mblnBuildListExists = True

            Case "programming"
                mblnProgrammingExists = True

            Case "insertsentence"

            Case "matching"

        End Select


        ' This runs after the Select above, so if this item or an earlier one has set
        ' mblnEssaySelectExist, DOMC is turned off here even when requested.
        mblnDomc = (domc AndAlso (Not mblnEssaySelectExist))
        mdecDomcRandom = domcRandom
        mintDomcCurrentOption = domcCurrentOption
        ' Zero or a negative count falls back to answers plus distractors. With 2 answers, 3
        ' distractors and numOptionsToSelect = 0, the result is 5.
        If (numOptionsToSelect > 0) Then
            mintNumOptionsToSelect = numOptionsToSelect
        Else
            mintNumOptionsToSelect = mintNumAnswers + mintNumDistractors
        End If
        'Strikeout is not supported in test mode with DOMC
        mblnAllowStrikeOut = If(mblnDomc, False, AllowStrikeout)
        mstrStrikeoutList = StrikeoutList
        ' Wrapping the list in commas lets a lookup of ",n," match whole entries only. "1,13"
        ' becomes ",1,13,", which contains ",1," and ",13," but not ",3,".
        mstrStrikeoutListSearch = "," + mstrStrikeoutList + ","

        'correct display property is disabled for pp targets
        'It is set here to always correct the case if the tagging engine for pp changes
        'Aslo overvrite any "correct" property
        If mudtTarget = TargetType.EnumPP Then
            mblnItemIsCorrect = False
            mblnItemIsMarked = False
        End If

        ' The key is stored as given. CreateRandomOptionKey later rewrites it when options are
        ' randomized.
        mstrCurrentKey = Key
        'add "Y" or N" based on item result info
        If (mblnItemIsCorrect) Then
            mstrHitOrMiss += ",'Y'"
        Else
            mstrHitOrMiss += ",'N'"
        End If
        ' Counts every configured item. ConfigureExhibit does not increment it.
        mlngItemTotalCount += 1

        'reset to original state
        mblnOutputHiddenInput = True
        ' The hidden-output flags are re-armed for each item. The strikeout flag follows
        ' mblnAllowStrikeOut, which is already forced off when DOMC is on.
        mblnOutputHiddenOptionValue = True
        mblnOutputHiddenStrikeout = mblnAllowStrikeOut

    End Sub

    '+------------------------------------------------------------------------------+
    '|                             ConfigureExhibit Sub                             |
    '+------------------------------------------------------------------------------+
    Public Sub ConfigureExhibit(ByVal ItemType As String)
        mstrItemName = ItemName
        ' The current type is saved so FinalizeExhibit can restore it. Calling ConfigureExhibit
        ' twice without FinalizeExhibit overwrites the saved type with the first exhibit's type.
        mstrOriginalItemType = mstrItemType
        mstrItemType = ItemType

        If Not mlistItemTypes.Contains(ItemType) Then mlistItemTypes.Add(ItemType)


        'Store item data in module level variables
        mlngItemNumber = 0
        mlngItemSequence = 0
        mblnItemIsMarked = False
        mblnItemIsCorrect = False
        mlngItemDiagnosticCode = 0
        mstrItemAnswer = ""
        mstrItemPassageHighlights = ""
        ' Splitting the empty answer gives an empty array, so exhibits report no selected answers.
        mstrItemAnswers = mstrItemAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        mstrItemOptionValue = ""
        ' Exhibits always allow strikeout. This also re-arms the hidden strikeout output below.
        mblnAllowStrikeOut = True
        mstrStrikeoutList = ""
        mstrStrikeoutListSearch = "," + mstrStrikeoutList + ","

        mblnMarkCorrectAnswer = False

        mlngMaximumAnswersAllowed = 0

        mlngMinGroups = 0

        mblnDiagnosticDisplay = False

        mstrItemData = ""

        ' Fields not assigned in this method, such as the DOMC settings, distractor and answer
        ' counts and mblnRandomOptions, keep the values from the last ConfigureItem call.
        mstrRandomOptionOrder = ""
        mstrRandomDistractorOrder = ""
        mstrRandomOptionKey = ""

        mintLastAnswerID = 0

        mblnIsAnswerLock = False
        mintItemVisits = 0
        mblnItemReadOnly = False
        mstrAnswerLockHeader = ""
        mstrAnswerLockPlaceholder = ""
        mstrAnswerLockFooter = ""
        mblnPreviousItemVisible = True

        'reset the following values so that they are recalculated from new item setting in this file
        Select Case mstrItemType?.ToLowerInvariant()

            Case "multiplechoice"
                mblnMCItemExist = True

            Case "optionselect"
                mblnOptionSelectExist = True

            Case "pointclick"
                mblnPointClickExist = True

            Case "matrix"
                mblnOptionSelectExist = True

            Case "essayselect"
                mblnEssaySelectExist = True

            Case "activearea"
                mblnActiveAreaExists = True

            Case "hotarea"
                mblnHotAreaExists = True

            Case "dragdrop"
                mblnDragDropExists = True

            Case "activescreen"
                mblnDragDropExists = True
                mblnActiveScreenExists = True

            Case "buildlist"
                mblnBuildListExists = True

            Case "programming"
                mblnProgrammingExists = True

            Case "insertsentence"

            Case "matching"

        End Select

        ' Exhibits never contribute to mstrHitOrMiss or mstrSolutionKeys, so the per-item lists
        ' stay aligned with ConfigureItem calls only.
        mblnItemIsCorrect = False
        mblnItemIsMarked = False
        mblnOutputHiddenInput = True
        mblnOutputHiddenOptionValue = True
        mblnOutputHiddenStrikeout = mblnAllowStrikeOut

    End Sub

    Public Sub FinalizeItem()

        ' Adds one quoted entry per item, with an empty key written as ''. A key "1;2" adds
        ' ",'1;2'". Calling this once per ConfigureItem keeps the list in step with mstrHitOrMiss.
        If Not String.IsNullOrEmpty(mstrCurrentKey) Then
            mstrSolutionKeys += ",'" + mstrCurrentKey + "'"
        Else
            mstrSolutionKeys += ",''"
        End If

    End Sub

    Public Sub FinalizeExhibit()
        ' Puts back the item type that ConfigureExhibit saved, so code after the exhibit sees the
        ' surrounding item's type again.
        mstrItemType = mstrOriginalItemType
    End Sub

    Public Sub SetHasItemList()
        ' An item list also makes the whole page read-only, and nothing in this class clears that
        ' again until ConfigurePage sets mblnPageReadOnly.
        mblnHasItemList = True
        SetReadOnly()
    End Sub

    Public ReadOnly Property PageReadOnly() As Boolean
        Get
            Return mblnPageReadOnly
        End Get
    End Property

    Public Sub SetReadOnly()
        mblnPageReadOnly = True
    End Sub

    Public ReadOnly Property ItemAnswer() As String
        Get
            Return mstrItemAnswer
        End Get
    End Property

    Public ReadOnly Property ItemVisitCount() As Integer
        Get
            Return mintItemVisits
        End Get
    End Property

    Public Function SetAsCorrect() As Boolean

        ' This only works before the item has been visited; on any later visit nothing changes and
        ' the method returns False.
        If (mintItemVisits = 0) Then
            mblnItemIsCorrect = True
            ' The check is an ordinal, case-sensitive comparison, unlike the lower-cased Select in
            ' ConfigureItem, so "multiplechoice" in another case is not filled in.
            If mstrItemType.Equals("MultipleChoice", StringComparison.Ordinal) Then
                Dim strAnswerString As String = String.Empty
                If Not String.IsNullOrEmpty(mstrCurrentKey) Then
                    ' Alternative keys are separated by ";" and the first one becomes the answer.
                    ' A key "2,3;4" gives the answer "2,3" and the answers {"2","3"}. With an
                    ' empty key, the existing answer is kept and split again.
                    Dim arrKeys() As String = mstrCurrentKey.Split(";".ToCharArray)
                    mstrItemAnswer = arrKeys(0)
                End If
                mstrItemAnswers = mstrItemAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            End If
            Return True
        Else
            Return False
        End If

    End Function

    Public Function GetTabIndexAttribute(Optional isItemShell As Boolean = False) As String
        ' The attribute is returned only when TestOptions masked with the first constant equals
        ' exactly the second. Otherwise the method returns an empty string, so callers can
        ' concatenate the result unconditionally. The isItemShell argument does not affect the
        ' result.
        If ((Me.TestOptions And 72057594038452256L) = 524288L) Then
            Return " tabindex=""0"""
        End If
        Return String.Empty
    End Function
    '+------------------------------------------------------------------------------+
    '|                              ConfigPage() Sub                                |
    '+------------------------------------------------------------------------------+
    '
    'Description:
    '    Configures basic Page settings
    'Parameters:
    '    Grouped           Are there Grouped items on the page?
    '    Mark              Is Allow MArking turned on for Multiple choice items?
    '    Diag              Is Allow Diagnostics turned on for Multiple choice items?
    '    Solution          Is Allow Solution turned on for Multiple choice items?
    '    SolutionDisplay   Is Display solution on the Result screen turned on?
    '
    '+------------------------------------------------------------------------------+
    Public Sub ConfigurePage(ByVal GroupedItems As Boolean, ByVal Mark As Boolean, ByVal MarkText As String, ByVal MarkTooltip As String, ByVal Diagnostics As Boolean, ByVal DiagnosticText As String, ByVal Solution As Boolean, ByVal SolutionIcon As String, ByVal SolutionText As String, ByVal SolutionToolTip As String, ByVal SolutionDisplay As Boolean, ByVal Correctness As Boolean, ByVal CorrectDisplay As Boolean, ByVal CorrectIcon As String, ByVal IncorrectIcon As String, ByVal IsReadOnly As Boolean, Optional ByVal DisableOptionNumbers As Boolean = False, Optional ByVal PresentationOptions As Long = 0, Optional ByVal RawScore As Double = 0)
        ' Each page starts with the one-time script flags cleared and the essay script builder
        ' dropped, so scripts are appended again for the new page.
        mblnHasAutoLinks = False
        mblnGroupedItems = GroupedItems
        mblnAllowMark = Mark
        mstrMarkText = MarkText
        mstrMarkTooltip = MarkTooltip
        mlngPresentationOptions = PresentationOptions
        mblnAllowDiagnostic = Diagnostics
        mstrDiagnosticText = DiagnosticText
        mblnAllowSolution = Solution
        mstrSolutionIcon = SolutionIcon
        mstrSolutionText = SolutionText
        mstrSolutionToolTip = SolutionToolTip
        mblnSolutionDisplay = SolutionDisplay
        mblnCorrectness = Correctness
        mblnCorrectDisplay = CorrectDisplay
        mstrCorrectIcon = CorrectIcon
        mstrIncorrectIcon = IncorrectIcon
        mblnPageReadOnly = IsReadOnly
        mblnDisableOptionNumbers = DisableOptionNumbers

        mblnEssayScriptAppended = False
        mblnQuestionScriptAppended = False
        mblnVariableScriptAppended = False
        mblnLineScriptAppended = False
        mblnJumpScriptAppended = False
        msbEssayScript = Nothing

        ' The MC-row flag and the running tab index are reset per page, while the item-level state
        ' is left for ConfigureItem.
        mdblRawScore = RawScore
        mblnHasMCRow = False
        mintTabIndex = 0

        'certain settings are disabled for pp targets
        'This code is not needed since mblnAllowMark, mblnAllowDiagnostic,
        'mblnAllowSolution, and mblnDiagnosticAllowed are set before being
        'passed here but it is added just in case
        If mudtTarget = TargetType.EnumPP Then
            ' PP targets lose marking, diagnostics, solutions and correctness display, and the
            ' page is forced read-only whatever the arguments say.
            mblnAllowMark = False
            mblnAllowDiagnostic = False
            mblnAllowSolution = False
            mblnSolutionDisplay = False
            mblnCorrectDisplay = False
            mblnCorrectness = False
            mblnPageReadOnly = True
        End If

    End Sub

    Public Sub ConfigureReview(ByRef reviewConfig As ReviewConfiguration)
        mreviewConfiguration = reviewConfig
        ' This overwrites the presentation options set by ConfigurePage. Whichever of the two
        ' methods runs last decides the value.
        mlngPresentationOptions = reviewConfig.PresentationOptions
    End Sub

End Class
