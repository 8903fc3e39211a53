' Declares the delegate shapes, enumerations and option-bit enums that Generate uses when it turns
' items into HTML, and holds the page-level output helpers. Style-driven settings are read through
' GetStyleAttribute once and then cached in paired value and "Set" flag fields. These settings are
' the option markers, the correct-answer highlight, drag and drop, and scroll status. The
' point-click indicator property returns an IMG tag, and in its hidden form it also stores the
' pixel offsets that ScriptExecuteAfterPageLoad later writes into page script, so
' GetHiddenItemElements has to run first. ScriptExecuteAfterPageLoad wraps the accumulated ready
' and load script text into one script block, and GetResponseHiddenVariables returns the
' accumulated response text.
Option Strict Off
Imports BRIDATOR.BrowserInformation
Imports ITS.TagParsing
Imports System.Web
Imports System.Drawing
Imports BRIDATOR.Exception
Imports ITS.Scripting
Imports System.IO
Imports System.Xml

Imports System.Xml.XPath
Imports System.Text

Partial Public Class Generate

#Region " Declarations "

#Region "Events"
    ''' <summary>
    ''' In these delegates the ByRef parameters are how a handler passes a value back to the code
    ''' that raised the event; the ByVal parameters are inputs only.
    ''' </summary>
    Public Delegate Sub AddTextToSpeechStringEventHandler(ByVal textToSpeakUrid As String, ByVal isOption As Boolean, ByVal optionSequence As Integer, ByRef stringPart As String, ByVal itemIndex As Integer)
    ''' <summary>
    ''' Passes the item's XML documents and two StringBuilder objects, so a handler can append
    ''' script variables and ready-time script in place; workArea and imageCount come back through
    ''' ByRef.
    ''' </summary>
    Public Delegate Sub BuildWorkAreaEventHandler(ByVal itemType As String, ByVal itemSequence As Integer, ByVal itemAnswer As String, ByVal itemAnswers As String(), _
                                                            ByVal workAreaXml As XmlDocument, ByVal sourceAreaXml As XmlDocument, ByVal groupsXml As XmlDocument, _
                                                            ByVal scriptVariables As System.Text.StringBuilder, ByVal jQueryOnReadyScript As System.Text.StringBuilder, ByVal testOptions As Long, ByRef workArea As String, ByRef imageCount As Integer)

    Public Delegate Sub FixQueryStringsEventHandler(ByRef html As String)
    Public Delegate Sub GetStringResourceEventHandler(ByVal urid As String, ByRef stringValue As String)
    Public Delegate Sub GetImageUrlEventHandler(ByVal urid As String, ByRef url As String)
    ''' <summary>
    ''' ITSPointClickIndicatorImage raises this with width and height at 0; if no handler sets both
    ''' above zero, that property falls back to the built-in indicator image.
    ''' </summary>
    Public Delegate Sub GetImageInformationEventHandler(ByVal urid As String, ByRef width As Integer, ByRef height As Integer)
    Public Delegate Sub GetVariableEventHandler(ByVal variable As String, ByRef value As String)
    Public Delegate Sub GetListItemsEventHandler(ByVal params As KeyValue, ByRef listItemsHtml As String)
    Public Delegate Sub GetLanguageEventHandler(ByRef language As String)
    Public Delegate Sub GetDragDropPromptsEventHandler(ByRef replacePrompt As String, ByRef replacedMessage As String)

    ''' <summary>
    ''' Unlike the event delegates, this returns its result directly rather than through a ByRef
    ''' parameter.
    ''' </summary>
    Public Delegate Function VELTADORPromptRetriever(ByVal identfier As String, ByVal defaultValue As String) As String

#End Region

    

#Region "Enumerations"

    ''' <summary>
    ''' Several names are aliases: EnumIE and IE both equal EnumInternetExplorer (0), and Other
    ''' equals EnumUnknown (6), so once a value is stored these names cannot be told apart.
    ''' </summary>
    Public Enum BrowserType
        EnumInternetExplorer = 0
        EnumNetscape = 1
        EnumIE5MAC = 2
        EnumFirefox = 3
        EnumSafari = 4
        EnumChrome = 5
        EnumUnknown = 6
        EnumIE = EnumInternetExplorer
        IE = EnumInternetExplorer
        ''' <summary>
        ''' EnumIE7 and EnumIE8 sit numerically after EnumUnknown, so a range test such as value
        ''' &lt; EnumUnknown does not include them.
        ''' </summary>
        EnumIE7 = 7
        EnumIE8 = 8
        Other = EnumUnknown
    End Enum

    Public Enum ClosingTagType
        EnumItemPartTag = 0
        EnumSolutionTag = 1
        EnumCSolutionTag = 2
        EnumPageLinkTag = 3
        EnumPassageTag = 4
        EnumGroupOptionTag = 5
        EnumSignTag = 6
    End Enum

    ''' <summary>
    ''' EnumNotSpecified is the same value as None (0), which is also what an uninitialised
    ''' EssayEntry field holds.
    ''' </summary>
    Public Enum EssayEntry
        None = 0
        Text = 1
        HTML = 2
        File = 3
        ETSEquation = 4
        ETSGraph = 5
        TinyMCE = 6
        EnumMath = 7
        EnumChemistry = 8
        EnumNotSpecified = None
    End Enum

    ''' <summary>
    ''' Values run from 0 to 48 with no gaps or aliases; EnumNotFound (9) sits inside the range, not
    ''' at its end, so it cannot serve as an upper bound.
    ''' </summary>
    Public Enum ItemPartType
        EnumGroupForDisplayHeader = 0
        EnumStem = 1
        EnumMCOption = 2
        EnumEssay = 3
        EnumShortAnswer = 4
        EnumPassage = 5
        EnumPointClick = 6
        EnumMatchStem = 7
        EnumMatchOption = 8
        EnumNotFound = 9
        EnumOptionInput = 10
        EnumComment = 11
        EnumPageLink = 12
        EnumGroupOption = 13
        EnumMatrix = 14
        EnumTDL = 15
        EnumTDS = 16
        EnumMatching = 17
        EnumSource = 18
        EnumTarget = 19
        EnumInputAnswer = 20
        EnumAnswer = 21
        EnumInsertSentence = 22
        EnumPassageSelect = 23
        EnumIllustration = 24
        EnumDirection = 25
        EnumSign = 26
        EnumText = 27
        EnumConditional = 28
        EnumMultipleChoiceRow = 29
        EnumListItems = 30
        EnumEssayButton = 31
        EnumEssayWordCount = 32
        EnumEssayCharacterCount = 33
        EnumEssayDownload = 34
        EnumMCTable = 35
        EnumMCTableRow = 36
        EnumMCTableCol = 37
        EnumMCOptionGroup = 38
        EnumInstruction = 39
        EnumSplitter = 40
        EnumNoSplitter = 41
        EnumInterlinearSelect = 42
        EnumInterlinearOption = 43
        EnumWordSelectCorrect = 44
        EnumWordSelectIncorrect = 45
        EnumGrid = 46
        EnumSequencing = 47
        EnumTile = 48
    End Enum
#End Region

#Region "Structures"

    ''' <summary>
    ''' A value type: assigning it or passing it ByVal copies every field, so changes made to a copy
    ''' do not reach the original. String fields start as Nothing and numeric fields as 0 until set.
    ''' </summary>
    Public Structure ReviewConfiguration
        Public Columns As String
        Public MarkedGraphic As String
        Public MarkedGraphicTTS As String
        Public UnmarkedGraphic As String
        Public UnmarkedGraphicTTS As String
        Public CorrectGraphic As String
        Public CorrectGraphicTTS As String
        Public IncorrectGraphic As String
        Public IncorrectGraphicTTS As String
        Public IncompleteGraphic As String
        Public IncompleteGraphicTTS As String
        Public CompleteGraphic As String
        Public CompleteGraphicTTS As String
        Public MarkedIncompleteGraphic As String
        Public MarkedIncompleteGraphicTTS As String
        Public MarkedCommentGraphic As String
        Public MarkedCommentGraphicTTS As String
        Public IncompleteHeader As String
        Public MarkHeader As String
        Public IncompleteMarkHeader As String
        Public CompletionMarkHeader As String
        Public SeqHeader As String
        Public NameHeader As String
        Public CorrectHeader As String
        Public DiagnosticHeader As String
        Public ScoreHeader As String
        Public AnswerHeader As String
        Public AnswerIncompleteHeader As String
        Public StatusHeader As String
        Public DescriptionHeader As String
        Public UseCustomScript As Boolean
        Public StatusComboHeader As String
        Public MarkTextHeader As String
        Public IncompleteTextHeader As String
        Public CompleteTextHeader As String
        Public AnswerNumberHeader As String
        Public AnswerNumberIncompleteHeader As String
        Public ReviewDescriptionHeader As String
        Public ReviewDescriptionLength As Integer
        Public MarkCommentHeader As String
        Public CompleteGraphicHeader As String
        Public IncompleteGraphicHeader As String
        Public ColumnNumber As Integer
        Public ItemIndex As Integer
        Public TotalColumns As Integer
        Public UnvisitedOddRowClass As String
        Public UnvisitedEvenRowClass As String
        Public VisitedOddRowClass As String
        Public VisitedEvenRowClass As String
        Public StatusHTML As String
        Public Counter As Integer
        Public InputTextAnswer As String
        Public MatchingAnswer As String
        Public EssayAnswer As String
        Public SimulationAnswer As String
        Public LiveApplicationAnswer As String
        Public LabAnswer As String
        Public CustomItemAnswer As String
        Public ExternalAnswer As String
        Public ReviewFilter As String
        Public MatrixAnswer As String
        Public ReviewTableClass As String
        Public PresentationOptions As Long
    End Structure

#End Region

#Region "Private"

    ''' <summary>
    ''' None (0) is what an unset directive field holds.
    ''' </summary>
    Private Enum ItemDirective
        None = 0
        Matrix = 1
        MultipleChoiceRow = 2
    End Enum

    ''' <summary>
    ''' EnumIndividual is an alias of EnumItem (0), so both names select the same numbering.
    ''' </summary>
    Private Enum StemSequenceFormat
        EnumItem = 0
        EnumGroup = 1
        EnumNoSequence = 2
        EnumIndividual = EnumItem
    End Enum

    Private Enum MCOptionLabelText
        Letter = 0
        Number = 1
        Icon = 2
        NoLabel = 3
    End Enum

    ''' <summary>
    ''' None of the marker properties in this file ever return EnumNotSet, WindowOption, WindowCheck
    ''' or BigCheckbox. EnumNotSet is -1, so it stays distinct from the zero default, Circle.
    ''' </summary>
    Private Enum MCOptionMarker
        Circle = 0
        Oval = 1
        Box = 2
        Button = 3
        WindowOption = 4
        WindowCheck = 5
        CircleLetter = 6
        CircleNumber = 7
        BigRadio = 8
        Radio = 9
        Checkbox = 10
        BigCheckbox = 11
        EnumNotSet = -1
    End Enum

    ''' <summary>
    ''' EnumDisabled aliases None (0), so a zero-initialised value means no strikeout.
    ''' </summary>
    Private Enum MCOptionStrikeoutLocation
        None = 0
        BeforeSelector = 1
        AfterSelector = 2
        BeforeText = 3
        AfterText = 4
        EnumDisabled = None
    End Enum

    ''' <summary>
    ''' Bits of the test options word (TestOptions) that DeliveryOptions does not name. Where a
    ''' DeliveryOptions bit means the same, it is used; the others take bits no option uses
    ''' (128 and 32768 are the retired EnableZoomOld and NoValue, 2^60 and up are unassigned).
    ''' </summary>
    Private Enum TestOptionsType As Long
        AllowRightClickMenu = 128
        TableFree = 1152921504606846976
        MCRowTextEnabled = 2305843009213693952
        MCOptionsEnabled = 4611686018427387904
        SpellCheckEnabled = DeliveryOptions.EnumTestOptionsExtended.EnableSpellcheckInEssays
    End Enum

    ''' <summary>
    ''' Three members reuse DeliveryOptions bits, so the same options word can be tested under
    ''' either name.
    ''' </summary>
    Private Enum ItemDeliveryOptions As Long
        HTML5AccessibilityRole = DeliveryOptions.EnumTestOptions.EnableAccessibility
        HTML5AccessibilityLandmarkDescriptions = DeliveryOptions.EnumTestOptions.EnhancedAccessibility
        OutsourcedItemAccessibility = DeliveryOptions.EnumTestOptionsExtended.EnableAccessibilityMode3
        IgnoreTabNavigationMechanisms = 32768
        ''' <summary>
        ''' &amp;H8000000000000000L is the sign bit of a Long, so this member is negative
        ''' (Long.MinValue). Test it with And and compare against the member, because a &gt; 0 test
        ''' on the options word reads a set bit as false.
        ''' </summary>
        DesktopManager = &H8000000000000000L
    End Enum

    ''' <summary>
    ''' Read only by the table-role code, so it shares the bit of MCOptionsEnabled.
    ''' </summary>
    Private Enum TestEngineOptions As Long
        AccessibilityReviewOff = TestOptionsType.MCOptionsEnabled
    End Enum

    ''' <summary>
    ''' Layout bits of the presentation options word beyond Navigator.EnumPresentationOptions.
    ''' </summary>
    Private Enum PresentationOptions As Long
        ''' <summary>
        ''' 262144 and 524288 are the single bits 2^18 and 2^19, so both can be set in the same
        ''' presentation options word without clashing.
        ''' </summary>
        FormWithTables = 262144
        NoTable = 524288
    End Enum

#End Region

#End Region

#Region " Methods "

#Region " Public "

#Region "Properties"


    ''' <summary>
    ''' Read once from the option-selector attribute of the ITSMCOptionMarker style (default
    ''' "circle") and cached with mblnMCOptionMarkerSingleSet. Later reads return the cached value
    ''' even if the style changes. Lower-casing first makes the match case-insensitive, so "Oval"
    ''' gives Oval, and any unrecognised value falls back to Circle.
    ''' </summary>
    Private ReadOnly Property ITSMCOptionMarkerSingle As MCOptionMarker
        Get
            If (Not mblnMCOptionMarkerSingleSet) Then
                Dim strAttributeValue As String = Me.GetStyleAttribute("ITSMCOptionMarker", "option-selector", "circle").ToLowerInvariant()
                Select Case strAttributeValue
                    Case "circle-letter"
                        mudtMCOptionMarkerSingle = MCOptionMarker.CircleLetter
                    Case "circle-number"
                        mudtMCOptionMarkerSingle = MCOptionMarker.CircleNumber
                    Case "circle"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Circle
                    Case "oval"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Oval
                    Case "box"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Box
                    Case "button"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Button
                    Case "bigradio"
                        mudtMCOptionMarkerSingle = MCOptionMarker.BigRadio
                    Case "radio"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Radio
                    Case "checkbox"
                        mudtMCOptionMarkerSingle = MCOptionMarker.Box
                    Case Else
                        mudtMCOptionMarkerSingle = MCOptionMarker.Circle
                End Select

                mblnMCOptionMarkerSingleSet = True
            End If
            Return mudtMCOptionMarkerSingle
        End Get
    End Property

    ''' <summary>
    ''' Same lookup and caching as ITSMCOptionMarkerSingle, but reads the ITSESOptionMarker style
    ''' and keeps its own cache fields, so the two markers can differ.
    ''' </summary>
    Private ReadOnly Property ITSESOptionMarkerSingle As MCOptionMarker
        Get
            If (Not mblnESOptionMarkerSingleSet) Then
                Dim strAttributeValue As String = Me.GetStyleAttribute("ITSESOptionMarker", "option-selector", "circle").ToLowerInvariant()
                Select Case strAttributeValue
                    Case "circle-letter"
                        mudtESOptionMarkerSingle = MCOptionMarker.CircleLetter
                    Case "circle-number"
                        mudtESOptionMarkerSingle = MCOptionMarker.CircleNumber
                    Case "circle"
                        mudtESOptionMarkerSingle = MCOptionMarker.Circle
                    Case "oval"
                        mudtESOptionMarkerSingle = MCOptionMarker.Oval
                    Case "box"
                        mudtESOptionMarkerSingle = MCOptionMarker.Box
                    Case "button"
                        mudtESOptionMarkerSingle = MCOptionMarker.Button
                    Case "bigradio"
                        mudtESOptionMarkerSingle = MCOptionMarker.BigRadio
                    Case "radio"
                        mudtESOptionMarkerSingle = MCOptionMarker.Radio
                    Case "checkbox"
                        mudtESOptionMarkerSingle = MCOptionMarker.Box
                    Case Else
                        mudtESOptionMarkerSingle = MCOptionMarker.Circle
                End Select

                mblnESOptionMarkerSingleSet = True
            End If
            Return mudtESOptionMarkerSingle
        End Get
    End Property

    ''' <summary>
    ''' Cached highlight style for correct options. When the COption style has no highlight-style
    ''' attribute, the inline CSS text background-color:yellow is returned.
    ''' </summary>
    Private ReadOnly Property CorrectStyle As String
        Get
            If (Not mblnCorrectStyleSet) Then
                mstrCorrectStyle = Me.GetStyleAttribute("COption", "highlight-style", "background-color:yellow")
                mblnCorrectStyleSet = True
            End If
            Return mstrCorrectStyle
        End Get
    End Property

    ''' <summary>
    ''' Multiple-select marker from multiple-option-selector (default "box"), cached on first read.
    ''' Here both "circle" and "radio" give Radio, and anything unrecognised, including an empty
    ''' value, gives Box.
    ''' </summary>
    Private ReadOnly Property ITSMCOptionMarkerMultiple As MCOptionMarker
        Get
            If (Not mblnMCOptionMarkerMultipleSet) Then
                Dim strAttributeValue As String = Me.GetStyleAttribute("ITSMCOptionMarker", "multiple-option-selector", "box").ToLowerInvariant()
                Select Case strAttributeValue
                    Case "circle-letter"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.CircleLetter
                    Case "circle-number"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.CircleNumber
                    Case "oval"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.Oval
                    Case "button"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.Button
                    Case "bigradio"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.BigRadio
                    Case "circle", "radio"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.Radio
                    Case "checkbox"
                        mudtMCOptionMarkerMultiple = MCOptionMarker.Checkbox
                    Case Else
                        mudtMCOptionMarkerMultiple = MCOptionMarker.Box
                End Select
                mblnMCOptionMarkerMultipleSet = True
            End If
            Return mudtMCOptionMarkerMultiple
        End Get
    End Property

    ''' <summary>
    ''' Being the Default property, Me(False) also reaches it. Builds the click-indicator IMG tag
    ''' from the click-indicator attribute of ITSPointClick. With blnShow False it returns the
    ''' hidden, ID-bearing copy and records the half-size offsets; with True it returns a plain
    ''' visible tag and leaves the offsets untouched.
    ''' </summary>
    Friend Default ReadOnly Property ITSPointClickIndicatorImage(ByVal blnShow As Boolean) As String
        Get
            Dim tagText As String
            ' Trim removes surrounding whitespace, so a padded attribute still passes the url
            ' prefix check below.
            Dim Picture As String = GetStyleAttribute("ITSPointClick", "click-indicator", "").Trim
            Dim veltadorImagePath As String = String.Empty
            Dim imageHeight As Integer = 0
            Dim imageWidth As Integer = 0

            ' Accepts CSS url() syntax: the text between the first ( and the last ) is kept, and
            ' one pair of matching single or double quotes is stripped. For example,
            ' url('veltador%2Fa.png') becomes veltador%2Fa.png. Without both brackets in order,
            ' the value is used as it stands.
            If (Picture.StartsWith("url", StringComparison.OrdinalIgnoreCase)) Then
                Dim intStart As Integer = Picture.IndexOf("(", StringComparison.Ordinal)
                Dim intEnd As Integer = Picture.LastIndexOf(")", StringComparison.Ordinal)

                If (intStart >= 0 AndAlso intEnd > intStart) Then
                    Picture = Picture.Substring(intStart + 1, intEnd - intStart - 1).Trim()
                    If (Picture.StartsWith("""", StringComparison.Ordinal) AndAlso Picture.EndsWith("""", StringComparison.Ordinal)) OrElse (Picture.StartsWith("'", StringComparison.Ordinal) AndAlso Picture.EndsWith("'", StringComparison.Ordinal)) Then
                        Picture = Picture.Substring(1, Picture.Length - 2)
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(Picture) Then
                ' Values that start with veltador, in any case, are URL-decoded. The decoded form is
                ' used both for the lookup and in SRC.
                If (Picture.StartsWith("veltador", StringComparison.OrdinalIgnoreCase)) Then
                    Picture = HttpUtility.UrlDecode(Picture)
                End If

                ' Handlers fill width and height through ByRef; both stay 0 if nothing handles the
                ' event.
                RaiseEvent GetImageInformation(Picture, imageWidth, imageHeight)
            End If

            ' A custom picture is used only when it is non-empty and both sizes are positive;
            ' otherwise the 32 by 32 built-in indicator is emitted.
            If (Not String.IsNullOrEmpty(Picture) AndAlso imageWidth > 0 AndAlso imageHeight > 0) Then
                If Not blnShow Then
                    ' Offsets are half the size minus one, kept as Decimal. For example, a 40 by
                    ' 25 image gives a width offset of 19 and a height offset of 11.5.
                    mdecPointClickPixelHeightFromCenter = Convert.ToDecimal(imageHeight) / 2 - 1
                    mdecPointClickPixelWidthFromCenter = Convert.ToDecimal(imageWidth) / 2 - 1
                    ' Only the hidden form carries the clickspotindicator ID and NAME. Both forms
                    ' block dragging and pass load failures to VELTADORStaticImageError.
                    tagText = "<IMG STYLE='display:none' ID='clickspotindicator' NAME='clickspotindicator' SRC='" & Picture & "' WIDTH='" & imageWidth.ToString & "px' HEIGHT='" & imageHeight.ToString & "px' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">"
                Else
                    tagText = "<IMG SRC='" & Picture & "' WIDTH='" & imageWidth.ToString & "px' HEIGHT='" & imageHeight.ToString & "px' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">"
                End If
            Else
                If Not blnShow Then
                    ' 15 follows the same half-size-minus-one rule for the 32 pixel built-in image
                    ' (32 / 2 - 1).
                    mdecPointClickPixelHeightFromCenter = 15
                    mdecPointClickPixelWidthFromCenter = 15
                    tagText = "<IMG STYLE='display:none' ID='clickspotindicator' NAME='clickspotindicator' SRC='images/PointClick/indicator.gif' WIDTH='32px' HEIGHT='32px' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">"
                Else
                    tagText = "<IMG SRC='images/PointClick/indicator.gif' WIDTH='32px' HEIGHT='32px' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">"
                End If
            End If

            Return tagText
        End Get
    End Property

    Private ReadOnly Property ITSESOptionMarkerMultiple As MCOptionMarker
        Get
            If (Not mblnESOptionMarkerMultipleSet) Then
                Dim strAttributeValue As String = Me.GetStyleAttribute("ITSESOptionMarker", "multiple-option-selector", "box").ToLowerInvariant()
                Select Case strAttributeValue
                    Case "circle-letter"
                        mudtESOptionMarkerMultiple = MCOptionMarker.CircleLetter
                    Case "circle-number"
                        mudtESOptionMarkerMultiple = MCOptionMarker.CircleNumber
                    Case "oval"
                        mudtESOptionMarkerMultiple = MCOptionMarker.Oval
                    Case "button"
                        mudtESOptionMarkerMultiple = MCOptionMarker.Button
                    Case "bigradio"
                        mudtESOptionMarkerMultiple = MCOptionMarker.BigRadio
                    Case "circle", "radio"
                        mudtESOptionMarkerMultiple = MCOptionMarker.Radio
                    Case "checkbox"
                        mudtESOptionMarkerMultiple = MCOptionMarker.Checkbox
                    Case Else
                        mudtESOptionMarkerMultiple = MCOptionMarker.Box
                End Select
                mblnESOptionMarkerMultipleSet = True
            End If
            Return mudtESOptionMarkerMultiple
        End Get
    End Property

    ''' <summary>
    ''' Cached on first read. Only the exact lower-case text "true" in the enabledrag attribute of
    ''' ITSMatching turns drag and drop on, because the comparison is ordinal with no lower-casing.
    ''' </summary>
    Private ReadOnly Property EnableDragDrop As Boolean
        Get
            If (Not mblnEnableDragDropSet) Then
                mblnEnableDragDrop = False
                Dim dragdropAttr As String = Me.GetStyleAttribute("ITSMatching", "enabledrag", "")
                If Not String.IsNullOrEmpty(dragdropAttr) AndAlso dragdropAttr.Equals("true", StringComparison.Ordinal) Then
                    mblnEnableDragDrop = True
                End If
                mblnEnableDragDropSet = True
            End If
            Return mblnEnableDragDrop
        End Get
    End Property

    ''' <summary>
    ''' Not cached: it tests bit value 2 of mlngPresentationOptions on every read, so a change to
    ''' that word takes effect at once.
    ''' </summary>
    Private ReadOnly Property ClickSelectorOnly As Boolean
        Get
            If ((mlngPresentationOptions And 2L) = 2L) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cached on first read. The enablestatus attribute of ITSReadingPassage is lower-cased before
    ''' the check, so "TRUE" or "True" also enables it, while an empty or absent attribute leaves it
    ''' False.
    ''' </summary>
    Private ReadOnly Property EnableScrollStatus As Boolean
        Get
            If (Not mblnEnableScrollStatusSet) Then
                mblnEnableScrollStatus = False
                Dim strScrollStatusStyle As String = GetStyleAttribute("ITSReadingPassage", "enablestatus", "")
                If (Not String.IsNullOrEmpty(strScrollStatusStyle)) Then
                    strScrollStatusStyle = strScrollStatusStyle.ToLowerInvariant()
                    If (strScrollStatusStyle.Equals("true", StringComparison.Ordinal)) Then
                        mblnEnableScrollStatus = True
                    End If
                End If
                mblnEnableScrollStatusSet = True
            End If
            Return mblnEnableScrollStatus
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Trims control characters 0 to 31 and spaces from both ends, then turns each control
    ''' character left inside into a space; inner spaces are kept. For example, tab, "A", line feed,
    ''' "B", space becomes "A B".
    ''' </summary>
    Private Function RemoveAllNonPrintChar(ByVal strInputString As String) As String
        Dim arNonPrintChar() As Char = {Convert.ToChar(0), Convert.ToChar(1), Convert.ToChar(2), Convert.ToChar(3), _
                                        Convert.ToChar(4), Convert.ToChar(5), Convert.ToChar(6), Convert.ToChar(7), _
                                        Convert.ToChar(8), Convert.ToChar(9), Convert.ToChar(10), Convert.ToChar(11), _
                                        Convert.ToChar(12), Convert.ToChar(13), Convert.ToChar(14), Convert.ToChar(15), _
                                        Convert.ToChar(16), Convert.ToChar(17), Convert.ToChar(18), Convert.ToChar(19), _
                                        Convert.ToChar(20), Convert.ToChar(21), Convert.ToChar(22), Convert.ToChar(23), _
                                        Convert.ToChar(24), Convert.ToChar(25), Convert.ToChar(26), Convert.ToChar(27), _
                                        Convert.ToChar(28), Convert.ToChar(29), Convert.ToChar(30), Convert.ToChar(31), " "c}
        Dim nIndex As Integer
        Dim ch As Char
        Dim arControlChar(31) As Char
        ' arControlChar takes only the first 32 entries and leaves out the space, so the loop
        ' below does not keep finding the spaces it has just written.
        Array.Copy(arNonPrintChar, arControlChar, 32)

        ' A Nothing input fails here at the Trim call.
        strInputString = strInputString.Trim(arNonPrintChar)
        ' Each pass replaces every occurrence of the first control character found, so the loop
        ' runs at most once per distinct control character, plus one final pass that finds none.
        Do
            nIndex = strInputString.IndexOfAny(arControlChar)
            If nIndex <> -1 Then
                ch = strInputString(nIndex)
                strInputString = strInputString.Replace(ch, " "c)
            End If
        Loop While nIndex <> -1
        Return strInputString

    End Function

    Private Sub AppendPageJumpScript()
    End Sub

    ''' <summary>
    ''' Returns an empty string when the page has no point-click items.
    ''' </summary>
    Public Function GetHiddenItemElements() As String
        Dim html As New StringBuilder

        ' This call is the only place in this class that fills the point-click offsets. Call this
        ' method before ScriptExecuteAfterPageLoad, or veltadorPCAdjustHeight and veltadorPCAdjustWidth are
        ' written as 0.
        If (mblnPointClickExist) Then
            html.Append(ITSPointClickIndicatorImage(False))
            html.Append(Utility.NewLine)
        End If
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Emits one script block in a fixed order: page-level variables, then JQueryReadyScript when
    ''' ready script exists, then PageLoadScript. PageLoadScript calls JQueryReadyScript before
    ''' running the accumulated load script and the point-click and auto-link initialisers. Nothing
    ''' in this block calls PageLoadScript itself.
    ''' </summary>
    Public Function ScriptExecuteAfterPageLoad() As String
        Dim strScriptCode As New System.Text.StringBuilder

        strScriptCode.Append(Utility.NewLine)
        strScriptCode.Append("<script>")
        strScriptCode.Append(Utility.NewLine)
        ' Declared at top level, so they exist before any function in the block runs.
        If mblnHasAutoLinks Then
            strScriptCode.Append("var veltadorPassageClear = true;")
            strScriptCode.Append(Utility.NewLine)
            strScriptCode.Append("var veltadorPassagesAutoLinked = false;")
            strScriptCode.Append(Utility.NewLine)
        End If
        ' Written from the offsets recorded by ITSPointClickIndicatorImage(False), for example 15
        ' for the built-in 32 pixel image; they stay 0 if that call has not happened yet.
        If mblnPointClickExist Then
            strScriptCode.Append("var veltadorPCAdjustHeight = ")
            strScriptCode.Append(mdecPointClickPixelHeightFromCenter)
            strScriptCode.Append(";")
            strScriptCode.Append(Utility.NewLine)
            strScriptCode.Append("var veltadorPCAdjustWidth = ")
            strScriptCode.Append(mdecPointClickPixelWidthFromCenter)
            strScriptCode.Append(";")
            strScriptCode.Append(Utility.NewLine)
        End If

        If mstrOnJQueryReadyScript.Length > 0 Then
            strScriptCode.Append("function JQueryReadyScript() {")
            strScriptCode.Append(Utility.NewLine)

            ' The match ignores case and searches the whole script text, so any mention of
            ' veltadorSplitterPane1 switches to the deferred form.
            If (mstrOnJQueryReadyScript.ToString().IndexOf("veltadorSplitterPane1", StringComparison.OrdinalIgnoreCase) >= 0) Then

                ' In the deferred form the ready script runs only once veltadorSplitterPane1 is
                ' visible. Otherwise it retries every 100 ms by rerunning the whole function,
                ' keeping the timer handle in vJQueryReadyScriptTimer. Without a match, the script
                ' runs at once.
                strScriptCode.Append("vJQueryReadyScriptTimer = null;")
                strScriptCode.Append(Utility.NewLine)
                strScriptCode.Append("if($(""#veltadorSplitterPane1"").is("":visible"")) {")
                strScriptCode.Append(Utility.NewLine)
                strScriptCode.Append(mstrOnJQueryReadyScript)
                strScriptCode.Append(Utility.NewLine)
                strScriptCode.Append("} else { vJQueryReadyScriptTimer = window.setTimeout(function() { JQueryReadyScript(); }, 100); }")
                strScriptCode.Append(Utility.NewLine)
            Else
                strScriptCode.Append(mstrOnJQueryReadyScript)
            End If

            strScriptCode.Append(Utility.NewLine)
            strScriptCode.Append("}")
            strScriptCode.Append(Utility.NewLine)
        End If

        strScriptCode.Append("function PageLoadScript() {")
        strScriptCode.Append(Utility.NewLine)
        ' JQueryReadyScript is defined only when ready script exists, so the call is guarded by
        ' the same Length test.
        If mstrOnJQueryReadyScript.Length > 0 Then
            strScriptCode.Append("JQueryReadyScript();")
            strScriptCode.Append(Utility.NewLine)
        End If

        ' Appended with no separator before the statements that follow, so the accumulated load
        ' script has to end with a complete statement and its own line break.
        strScriptCode.Append(mstrPageLoadScript)
        If mblnPointClickExist Then
            strScriptCode.Append("veltador.initializePointClickItems();")
            strScriptCode.Append(Utility.NewLine)
        End If
        If mblnHasAutoLinks Then
            strScriptCode.Append("veltador.autoLinkPassages();")
            strScriptCode.Append(Utility.NewLine)
        End If
        ' The closing brace of PageLoadScript and the end tag are written together, so the block
        ' is closed even when no load script was added.
        strScriptCode.Append("}</script>")
        Return strScriptCode.ToString
    End Function

    ''' <summary>
    ''' Returns the response text accumulated so far without clearing it, so a later call returns
    ''' the same text plus anything added since.
    ''' </summary>
    Public Function GetResponseHiddenVariables() As String
        Return mstrPageResponses.ToString
    End Function

#End Region

#End Region

End Class
