' Reads delivery settings for one test session from an XPath navigator, and writes chosen values
' back as attributes on a result document's root element. Assigning DeliveryOptionsXML records
' @Version, builds the Options and Overrides bit masks on top of the forced values given to the
' constructor, and loads the two tool masks. The mask-backed getters test single bits of those
' cached masks, while the other getters query the navigator again on every read. The cached
' version number picks between element paths and older attribute paths in several getters.
' DeliveryOptionsXML must be assigned before any navigator-reading getter, and ResultXML before
' SetDeliveryOptionIntoResult.
Option Explicit On

Imports VELTADOR.Storage
Imports System.Globalization
Imports System.Xml.XPath
Imports System.Web.HttpContext
Imports System.Xml

''' <summary>
''' Holds one navigator and one result document at a time. The version number and the four Int64
''' masks are the only values cached between calls, and all of them are rebuilt together whenever
''' DeliveryOptionsXML is set.
''' </summary>
Public Class DeliveryOptions
    ''' <summary>
    ''' The forced values are stored here, not applied. Each time DeliveryOptionsXML is set they
    ''' become the starting masks, so a bit given here stays on whatever the XML holds. For example,
    ''' ForcedTestOptions 1 with an Options element of "6" yields Options 7. This is the only
    ''' constructor, so every instance carries forced values, with 0 meaning none.
    ''' </summary>
    Public Sub New(ByVal ForcedTestOptions As Int64, ByVal ForcedTestOverrides As Int64)
        mlngForcedOptions = ForcedTestOptions
        mlngForcedOverrides = ForcedTestOverrides
    End Sub
    Private mdblVersion As Double = 0.0 'default version
    Private mlngOptions As Int64 = 0   '/* options accumulation */
    Private mlngForcedOptions As Int64 = 0  '/* passed as parameter to each option query */
    Private mlngForcedOverrides As Int64 = 0
    Private mlngOverrides As Int64 = 0 '/* overrides accumulation */
    ''' <summary>
    ''' The tool masks are taken as they are, with no forced bits merged in, and they fall back to 0
    ''' when their elements are missing.
    ''' </summary>
    Private mlngConfigurableTools As Int64 = 0
    Private mlngEnabledTools As Int64 = 0

    ''' <summary>
    ''' Every uncached getter runs Select on this navigator, so it has to be set through
    ''' DeliveryOptionsXML first. The expressions are evaluated relative to the node the navigator
    ''' is positioned on when it is assigned.
    ''' </summary>
    Private mobjXMLInformation As XPathNavigator
    Private mobjResultXML As XmlDocument
    ''' <summary>
    ''' Root element of ResultXML, cached by its setter so that SetDeliveryOptionIntoResult writes
    ''' onto it without looking it up each time.
    ''' </summary>
    Private mobjResult As XmlElement

    Public Property DeliveryOptionsXML() As XPathNavigator
        Get
            Return mobjXMLInformation

        End Get
        Set(ByVal value As XPathNavigator)
            ' Replacing the navigator rebuilds every cached value below, so masks from an earlier
            ' document never carry over to the next one. The getters that query the navigator see
            ' the new document at once.
            mobjXMLInformation = value
            ' Each of these four steps needs only the navigator stored above, and none reads
            ' another's result. Their order matters only in that all of them must follow the
            ' assignment.
            SetDeliveryOptionXMLVersion()
            InitializeOverridesBitFlag()
            InitializeOptionsBitFlag()
            InitializeTools()
        End Set
    End Property

    Public Property ResultXML() As XmlDocument
        Get
            Return mobjResultXML
        End Get
        Set(ByVal value As XmlDocument)
            mobjResultXML = value
            ' Cached once here. If the caller later replaces the document's root, attributes still
            ' go to the element captured here until ResultXML is assigned again. A document
            ' without a root element leaves this Nothing.
            mobjResult = mobjResultXML.DocumentElement
        End Set
    End Property

    ''' <summary>
    ''' Creates the attribute through the result document so that document owns it, then attaches it
    ''' to the cached root. SetAttributeNode replaces an existing attribute with the same name, so
    ''' writing the same name twice keeps only the second value. ResultXML must have been set before
    ''' this is called.
    ''' </summary>
    Public Sub SetDeliveryOptionIntoResult(ByVal AttributeName As String, ByVal AttributeValue As String)
        Dim objCreatedAttribute As XmlAttribute = Nothing
        objCreatedAttribute = mobjResultXML.CreateAttribute(AttributeName)
        mobjResult.SetAttributeNode(objCreatedAttribute)
        ' The value can be set after attaching because the node object is the same one now held by
        ' the element.
        objCreatedAttribute.Value = AttributeValue
    End Sub

    Private Sub SetDeliveryOptionXMLVersion()

        Dim objNodes As XPathNodeIterator

        mdblVersion = 0.0
        ' Select evaluates the expression from VELTADORUtility.GetXPathExpression for this key and
        ' default path. Only the first match is used.
        objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Version_XPR", "@Version", mobjXMLInformation))
        If objNodes.MoveNext = True Then
            mdblVersion = Convert.ToDouble(objNodes.Current.Value)
        End If
    End Sub

    ''' <summary>
    ''' Starts from the forced bits and ORs in the first Options match, so the XML can add options
    ''' but never clear a forced one. Example: forced 8 with Options text "3" gives 8 Or 3 = 11,
    ''' which turns on ContinuousPlay, DemoResult and MultiMediaChipmunk. A missing Options element
    ''' leaves just the forced bits. Text that is not an integer makes Convert.ToInt64 throw, which
    ''' stops the DeliveryOptionsXML setter partway.
    ''' </summary>
    Private Sub InitializeOptionsBitFlag()
        Dim objNodes As XPathNodeIterator
        Dim strSearchXPath As String


        mlngOptions = mlngForcedOptions


        strSearchXPath = VELTADORUtility.GetXPathExpression("Options_XPR", "Options", mobjXMLInformation)

        objNodes = mobjXMLInformation.Select(strSearchXPath)
        If objNodes.MoveNext Then
            mlngOptions = mlngOptions Or Convert.ToInt64(objNodes.Current.Value)
        End If


    End Sub

    ''' <summary>
    ''' Works the same way as the options mask, but starts from the forced overrides. Example:
    ''' forced 0 with Overrides "72" gives 64 Or 8, so on versioned documents DisableGuess (the
    ''' DisableMark bit) and DisableRandom both report True.
    ''' </summary>
    Private Sub InitializeOverridesBitFlag()
        Dim objNodes As XPathNodeIterator

        mlngOverrides = mlngForcedOverrides
        objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Overrides_XPR", "Overrides", mobjXMLInformation))
        If objNodes.MoveNext Then
            mlngOverrides = mlngOverrides Or Convert.ToInt64(objNodes.Current.Value)
        End If

    End Sub

    ''' <summary>
    ''' Clears both tool masks first, so a new document without these elements reports 0 rather than
    ''' the previous document's values. Unlike the option masks, nothing forced is merged in; the
    ''' first match is converted as a whole.
    ''' </summary>
    Private Sub InitializeTools()
        Dim objNodes As XPathNodeIterator

        mlngConfigurableTools = 0
        mlngEnabledTools = 0
        objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ConfigurableTools_XPR", "ConfigurableTools", mobjXMLInformation))
        If objNodes.MoveNext Then
            mlngConfigurableTools = Convert.ToInt64(objNodes.Current.Value)
        End If

        objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EnabledTools_XPR", "EnabledTools", mobjXMLInformation))
        If objNodes.MoveNext Then
            mlngEnabledTools = Convert.ToInt64(objNodes.Current.Value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the mask cached at the last navigator assignment; the XML is not read again.
    ''' </summary>
    Public ReadOnly Property ConfigurableTools() As Int64
        Get
            Return mlngConfigurableTools
        End Get
    End Property

    Public ReadOnly Property EnabledTools() As Int64
        Get
            Return mlngEnabledTools
        End Get
    End Property

    '--- bit options

    Public ReadOnly Property DeliveryOverrides() As Int64
        Get
            ' Same value as TestOverrides: the cached overrides mask, including the forced bits.
            Return mlngOverrides
        End Get
    End Property

    ''' <summary>
    ''' Same mask as the Options property: the forced options ORed with the document's Options
    ''' value.
    ''' </summary>
    Public ReadOnly Property DeliverOptions() As Int64
        Get
            Return mlngOptions
        End Get
    End Property

#Region "Bit options"
    ''' <summary>
    ''' Single-bit flags for the low 31 bits of the options mask, from 1 (2^0) up to 1073741824
    ''' (2^30). A getter tests one flag by masking. With Options 5, ContinuousPlay (1) and
    ''' ScoreDialog (4) are on and DemoResult (2) is off.
    ''' </summary>
    Public Enum EnumTestOptions As Int64
        ContinuousPlay = 1
        DemoResult = 2
        ScoreDialog = 4
        MultiMediaChipmunk = 8
        MultiMediaEscape = 16
        EnhancedAccessibility = 32
        EnableViewSource = 64
        EnableZoomOld = 128
        EnableRubies = 256
        EnableItemTooltips = 512
        EnableTextToSpeech = 1024
        AutoReadInitialOnly = 2048
        AutoReadAlways = 4096
        EnableComments = 8192
        SetCorrectOnNavigation = 16384
        NoValue = 32768
        EnableColorSchemes = 65536
        EnableZoom = 131072
        ProctorLedNavigation = 262144
        EnableAccessibility = 524288
        SelfPaced = 1048576 '// for TS and II - allow the user to change the UI to the this version from any other delivery version
        EnableCalculator = 2097152
        EnableVerboseMessaging = 4194304
        EnableRuler = 8388608
        EnableProtractor = 16777216
        ProctorLedStudentNavigation = 33554432
        ShowRandomOption = 67108864
        EnableSignalR = 134217728
        PreventArrowKeysOnOptions = 268435456
        BatteryTestContinue = 536870912
        BatteryTestComplete = 1073741824
    End Enum
    ''' <summary>
    ''' Continues the same mask from bit 31 (2147483648) up to bit 59 (576460752303423488), so these
    ''' flags fit only in the Int64 fields. This enum is marked not visible to COM; the other enums
    ''' are not.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)> Public Enum EnumTestOptionsExtended As Int64
        EnableReview = 2147483648
        Formative = 4294967296
        AutoHold = 8589934592
        EnableHighlighting = 17179869184
        EnableStrikeout = 34359738368

        AdaptiveSkillDisfavoring = 68719476736
        AdaptiveIntelligentRestarts = 137438953472
        AdaptiveGradeLevelLimiting = 274877906944
        AdaptiveGradeLevelOverride = 549755813888
        EnableRefreshButton = 1099511627776
        RetrieveUserNotes = 2199023255552
        CritiqueModeShowQuestion = 4398046511104
        CritiqueModeShowCorrect = 8796093022208
        ReviewModeShowQuestion = 17592186044416
        ReviewModeShowCorrect = 35184372088832
        PreQuestionShowTiming = 70368744177664
        PreQuestionShowDescription = 140737488355328
        PreQuestionShowMedia = 281474976710656
        PreQuestionShowQuestionType = 562949953421312
        PreQuestionShowArticleLink = 1125899906842624
        PostSurveyShowConfidence = 2251799813685248
        PostSurveyShowRelevance = 4503599627370496
        PostSurveyShowTiming = 9007199254740992
        PostSurveySubSpecialty = 18014398509481984
        EnableDetailedExamineeAudits = 36028797018963968
        EnableAccessibilityMode3 = 72057594037927936
        EnableSpellcheckInEssays = 144115188075855872
        ReviewModeItemLevelStats = 288230376151711744
        PostSurveyShowFrequency = 576460752303423488
    End Enum
    ''' <summary>
    ''' Repeats the extended flag names from Formative onward, renumbered to start at bit 0. Each
    ''' value equals its extended counterpart shifted right by 32. EnableReview has no entry here.
    ''' Example: Formative is 4294967296 (2^32) in the extended enum and 1 here; RetrieveUserNotes
    ''' is 2^41 there and 512 (2^9) here.
    ''' </summary>
    Public Enum EnumTestOptionsOverflow As Int64
        Formative = 1
        AutoHold = 2
        EnableHighlighting = 4
        EnableStrikeout = 8

        AdaptiveSkillDisfavoring = 16
        AdaptiveIntelligentRestarts = 32
        AdaptiveGradeLevelLimiting = 64
        AdaptiveGradeLevelOverride = 128
        EnableRefreshButton = 256
        RetrieveUserNotes = 512
        ''' <summary>
        ''' From here on each value is written as a shift. 1048576 &gt;&gt; 10 is 1024 (2^10), which
        ''' matches CritiqueModeShowQuestion's 4398046511104 (2^42) shifted right by 32.
        ''' </summary>
        CritiqueModeShowQuestion = 1048576 >> 10
        CritiqueModeShowCorrect = 2097152 >> 10
        ReviewModeShowQuestion = 4194304 >> 10
        ReviewModeShowCorrect = 8388608 >> 10
        PreQuestionShowTiming = 16777216 >> 10
        PreQuestionShowDescription = 33554432 >> 10
        PreQuestionShowMedia = 67108864 >> 10
        PreQuestionShowQuestionType = 134217728 >> 10
        PreQuestionShowArticleLink = 268435456 >> 10
        PostSurveyShowConfidence = 536870912 >> 10
        PostSurveyShowRelevance = 1073741824 >> 10
        PostSurveyShowTiming = 2147483648 >> 10
        PostSurveySubSpecialty = 4294967296 >> 10
        EnableDetailedExamineeAudits = 8589934592 >> 10
        EnableAccessibilityMode3 = 17179869184 >> 10
        EnableSpellcheckInEssays = 34359738368 >> 10
        ReviewModeItemLevelStats = 68719476736 >> 10
        ''' <summary>
        ''' 137438953472 &gt;&gt; 10 is 134217728 (2^27), which is the extended value
        ''' 576460752303423488 (2^59) shifted right by 32.
        ''' </summary>
        PostSurveyShowFrequency = 137438953472 >> 10
    End Enum
#End Region

#Region "Bit overrides"
    ''' <summary>
    ''' Bit flags for the overrides mask, from 1 (2^0) through 536870912 (2^29). Only some of them
    ''' have named getters in this class. DisableMark is the bit that DisableGuess reads.
    ''' </summary>
    Public Enum EnumTestOverrides As Int64
        DisableErrorAnalysis = 1
        DisableHighlighting = 2
        DisableNotes = 4
        DisableRandom = 8
        DisableSearch = 16
        DisableStrikeout = 32
        DisableMark = 64
        Unassigned1 = 128
        ShowAllItems = 256
        HideScoreReport = 512
        SkipCustomQuestions = 1024
        DisableFileCheckAndCopy = 2048
        HidePause = 4096
        HideTutorial = 8192
        HideSurvey = 16384
        DisableRequiredAnswer = 32768
        DisableLiveApplications = 65536
        DisableScramble = 131072
        EnableDebugMode = 262144
        IgnoreSectionDescriptionForCurrentLocation = 524288 'this flag is to control whether the delivery should show/hide the section description when a user navigates to a question from the review mode or gotoquestion option in the RightClick menu
        HidePretest = 1048576
        CompleteTimedOutAndReadOnlyItems = 2097152
        SelectFormAccessibleGroupsNonVELTADOR = 4194304
        SelectAccessibleQuestionsOnly = 8388608
        ExcludeIncompleteQuestionsWhenScoring = 16777216
        RetrieveComments = 33554432
        UseActualTimeForRestarts = 67108864
        DisableScoringObserverMode = 134217728
        IgnoreResettingValidationGuidOnReview = 268435456
        DoNotCountBackgroundSaveAnswer = 536870912
    End Enum
#End Region


#Region "IDN options (as a whole)"
    ''' <summary>
    ''' Shows the lookup pattern most getters below share. Take the first match, treat empty text as
    ''' absent, convert the text, and otherwise return a neutral default. The string Length serves
    ''' directly as the condition, so zero characters counts as false. AndAlso keeps Current from
    ''' being read when nothing matched. Text that is present but not an integer makes
    ''' Convert.ToInt64 throw rather than fall back to 0.
    ''' </summary>
    Public ReadOnly Property AppointmentID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("AppointmentID_XPR", "AppointmentID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Same pattern as above. A missing element and an empty one both give 0, so callers cannot
    ''' tell the two apart.
    ''' </summary>
    Public ReadOnly Property SetSelectionEventID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("SetSelectionEventID_XPR", "SetSelectionEventID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no match exists or the match is empty.
    ''' </summary>
    Public ReadOnly Property SetSelectionInstitutionID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("SetSelectionInstitutionID_XPR", "SetSelectionInstitutionID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' String form of the pattern. It returns the text unchanged, including any surrounding spaces,
    ''' and "" when the element is absent or empty.
    ''' </summary>
    Public ReadOnly Property SetSelectionGroup() As String
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("SetSelectionGroup_XPR", "SetSelectionGroup", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parses with the invariant culture, so the result does not depend on the server's regional
    ''' settings. Date.MinValue marks absence, so callers should compare against it.
    ''' </summary>
    Public ReadOnly Property SetSelectionDate() As Date
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("SetSelectionDate_XPR", "SetSelectionDate", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToDateTime(objNodes.Current.Value, CultureInfo.InvariantCulture)
            Else
                Return Date.MinValue
            End If
        End Get
    End Property

#End Region
#Region "--- IDN options (primary) ---"

    Public ReadOnly Property DriverID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Whole-number text is converted to Int64; empty or missing text gives 0.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DriverID_XPR", "DriverID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property EventID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Same pattern; 0 when there is no EventID text.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EventID_XPR", "EventID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ' IrregularityID is a smallint column in the itdirregularities table, so a 16 bit value is adequate
    Public ReadOnly Property IrregularityID() As Int16
        Get
            Dim objNodes As XPathNodeIterator

            ' The element read is VELTADORIrregularityID, not IrregularityID. Convert.ToInt16
            ' accepts only -32768 to 32767 and throws OverflowException for text such as "40000".
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("VELTADORIrregularityID_XPR", "VELTADORIrregularityID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt16(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property DeliveryModelID() As Int64
        Get

            Dim objNodes As XPathNodeIterator

            ' 0 stands for both a missing DeliveryModelID and an empty one.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DeliveryModelID_XPR", "DeliveryModelID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Narrowed to Int32, so text above 2147483647 throws OverflowException instead of being
    ''' clipped.
    ''' </summary>
    Public ReadOnly Property RetryCount() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("RetryCount_XPR", "RetryCount", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Integer text only. A value such as "85.5" makes Convert.ToInt32 throw FormatException rather
    ''' than round.
    ''' </summary>
    Public ReadOnly Property RetryScore() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("RetryScore_XPR", "RetryScore", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property EventCandidateProductID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' First match converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EventCandidateProductID_XPR", "EventCandidateProductID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the lookup finds nothing or the match is empty.
    ''' </summary>
    Public ReadOnly Property EventClassAssignmentID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EventClassAssignmentID _XPR", "EventClassAssignmentID ", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the lookup finds nothing or the match is empty.
    ''' </summary>
    Public ReadOnly Property ClassAssignmentID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ClassAssignmentID _XPR", "ClassAssignmentID ", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the lookup finds nothing or the match is empty.
    ''' </summary>
    Public ReadOnly Property AdministrationID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("AdministrationID _XPR", "AdministrationID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property CandidateID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion > 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CandidateID_XPR", "CandidateID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CandidateID_XPR", "Candidate/Properties/CandidateID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same version split as CandidateID: a direct child element above version 0,
    ''' otherwise under Candidate/Properties.
    ''' </summary>
    Public ReadOnly Property CandidateDetailID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion > 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CandidateDetailID_XPR", "CandidateDetailID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CandidateDetailID_XPR", "Candidate/Properties/CandidateDetailID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the navigator positioned on the first Aliases match rather than its text, and only
    ''' when that node has children. An empty Aliases element, a missing one, or any document at
    ''' version 0 or below all give Nothing. Callers should check for Nothing before walking the
    ''' children.
    ''' </summary>
    Public ReadOnly Property Aliases() As XPathNavigator
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion > 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Aliases_XPR", "Aliases", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current IsNot Nothing AndAlso objNodes.Current.HasChildren Then
                    Return objNodes.Current
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property FormID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("FormID_XPR", "FormID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Language() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Returned verbatim as text; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Language_XPR", "Language", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ProgramID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ProgramID_XPR", "ProgramID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property URID() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Kept as text with no conversion; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("URID_XPR", "URID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Falls back in order: TimingDefaults text first, then TimingOverrides text, then "". A
    ''' document that carries both returns only the TimingDefaults value.
    ''' </summary>
    Public ReadOnly Property TimingDefaults() As String
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TimingDefaults_XPR", "TimingDefaults", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TimingOverrides_XPR", "TimingOverrides", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""

        End Get
    End Property

    Public ReadOnly Property ReplacementUI() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Returned verbatim; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ReplacementUI_XPR", "ReplacementUI", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            Else
                Return ""
            End If
        End Get
    End Property


    '--- DEVELOPMENT
    Public ReadOnly Property CustomTest() As Boolean
        Get
            Dim objNodes As XPathNodeIterator

            ' Uses the same ExcludeItems lookup as ExcludedItems. The result is True only when the
            ' text contains something besides whitespace, so "  " gives False. When no
            ' ExcludeItems node exists, the getter ends without a Return and yields the Boolean
            ' default, False.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ExcludeItems_XPR", "ExcludeItems", mobjXMLInformation))

            If objNodes.MoveNext Then
                If objNodes.Current.Value.Trim.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Trims the match before returning it, so "  12,14 " comes back as "12,14". The list is
    ''' neither split nor checked here, and a missing node gives "".
    ''' </summary>
    Public ReadOnly Property ExcludedItems() As String
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ExcludeItems_XPR", "ExcludeItems", mobjXMLInformation))

            If objNodes.MoveNext Then
                Return objNodes.Current.Value.Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property InstitutionID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("InstitutionID_XPR", "InstitutionID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property CohortID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CohortID_XPR", "CohortID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property CurriculumAlignmentGuideID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CurriculumAlignmentGuideID_XPR", "CurriculumAlignmentGuideID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property NumberGradeLevels() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int32; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("NumberGradeLevels_XPR", "NumberGradeLevels", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Declared Nullable so that absence can be told apart from a real 0 ability. The Nothing
    ''' branch yields an empty Nullable(Of Decimal). Convert.ToDecimal uses the current culture for
    ''' the decimal separator.
    ''' </summary>
    Public ReadOnly Property StartingAbility() As Nullable(Of Decimal)
        Get
            Dim objNodes As XPathNodeIterator


            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("StartingAbility_XPR", "StartingAbility", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToDecimal(objNodes.Current.Value)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public ReadOnly Property TestingGrade() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int32; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TestingGrade_XPR", "TestingGrade", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

#End Region

#Region "Option properties"
    ''' <summary>
    ''' Uses an early Return instead of Else, with the same outcome: the value when present,
    ''' otherwise 0.
    ''' </summary>
    Public ReadOnly Property ActiveSessionID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ActiveSessionID_XPR", "ActiveSessionID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property SimulationID() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Kept as text; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("SimulationID_XPR", "SimulationID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property CompleteStoredProcedure() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Returns the configured text verbatim. This class neither checks it nor runs it.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CompleteStoredProcedure_XPR", "CompleteStoredProcedure", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same value as DeliverOptions: the cached mask after the forced bits were ORed in.
    ''' </summary>
    Public ReadOnly Property Options() As Int64
        Get
            Return mlngOptions
        End Get
    End Property

    Public ReadOnly Property OrderProductID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion > 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("OrderProductID_XPR", "OrderProductID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("OrderProductID_XPR", "@OrderProductID", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToInt64(objNodes.Current.Value)
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same value as DeliveryOverrides.
    ''' </summary>
    Public ReadOnly Property TestOverrides() As Int64
        Get
            Return mlngOverrides
        End Get
    End Property

    Public ReadOnly Property RegistrationID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("RegistrationID_XPR", "RegistrationID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ProgramSiteID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ProgramSiteID_XPR", "ProgramSiteID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property RegistrationTestID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Early-return form of the pattern: the value when present, otherwise 0.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("RegistrationTestID_XPR", "RegistrationTestID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property StationNumber() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Kept as text, so a value such as "007" keeps its leading zeros.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("StationNumber_XPR", "StationNumber", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Only documents with a nonzero version are read; version 0 always gives 0. Integer.TryParse
    ''' writes into breakCount, so "3" returns 3. Unparsable text such as "two" makes TryParse fail,
    ''' and the value is forced back to 0. A missing element leaves the initial 0. Empty text needs
    ''' no separate check because TryParse fails on it.
    ''' </summary>
    Public ReadOnly Property NumBreaks() As Integer
        Get
            Dim NumBreaksNodes As XPathNodeIterator
            Dim breakCount As Integer = 0

            If mdblVersion <> 0 Then
                NumBreaksNodes = mobjXMLInformation.Select(
                    VELTADORUtility.GetXPathExpression("NumBreaks_XPR", "NumBreaks",
                                                  mobjXMLInformation))

                ' This explicit reset repeats what a failed TryParse already stores. It keeps the
                ' 0 default visible in the code.
                If NumBreaksNodes.MoveNext AndAlso
                    (Not Integer.TryParse(NumBreaksNodes.Current.Value, breakCount)) Then
                    breakCount = 0
                End If
            End If

            Return breakCount
        End Get
    End Property

    Public ReadOnly Property TimeFactor() As Double
        Get
            Dim objNodes As XPathNodeIterator
            Dim dbl As Double
            Dim blnActive As Boolean

            If mdblVersion = 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Timing_ATT_XPR", "@Timing", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    ' Convert.ToBoolean accepts only "True" or "False" text, in any letter case.
                    ' Numeric text such as "1" throws FormatException.
                    blnActive = Convert.ToBoolean(objNodes.Current.Value)
                Else
                    blnActive = True ' backwards compatibility
                End If
            Else
                blnActive = True
            End If

            If blnActive = False Then
                Return 0
            End If

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TimeFactor_XPR", "TimeFactor", mobjXMLInformation))
            If objNodes.MoveNext Then
                dbl = Convert.ToDouble(objNodes.Current.Value)
                ' The Select Case compares Double values. Case 0 catches exactly 0.0, and Case Is
                ' < 0 maps negative factors to the neutral value 1.
                Select Case dbl
                    Case 0
                        Return 0
                    Case Is < 0
                        Return 1
                    Case Else
                        Return dbl
                End Select
            Else
                Return 1
            End If

        End Get
    End Property

    Public ReadOnly Property BreakFactor() As Double
        Get
            Dim objNodes As XPathNodeIterator
            Dim dbl As Double

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("BreakFactor_XPR", "BreakFactor", mobjXMLInformation))
            If objNodes.MoveNext Then
                dbl = Convert.ToDouble(objNodes.Current.Value)
                Select Case dbl
                    Case 0
                        Return 0
                    Case Is < 0
                        Return 1
                    Case Else
                        Return dbl
                End Select
            Else
                Return 1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when there is no usable TimeMinutes text, which keeps it distinct from an
    ''' explicit "0". Fractions are kept, so "45.5" returns 45.5.
    ''' </summary>
    Public ReadOnly Property TimeMinutes() As Double
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TimeMinutes_XPR", "TimeMinutes", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToDouble(objNodes.Current.Value)
            End If

            Return -1
        End Get
    End Property

    Public ReadOnly Property FormSetActive() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int32; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("FormSetActive_XPR", "FormSetActive", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property FormSetNumber() As Int32
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int32; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("FormSetNumber_XPR", "FormSetNumber", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt32(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property UserID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("UserID_XPR", "UserID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property CenterUserID() As Int64
        Get
            Dim objNodes As XPathNodeIterator

            ' Converted to Int64; 0 when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("CenterUserID_XPR", "CenterUserID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToInt64(objNodes.Current.Value)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property ExternalCenterID() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Kept as text without conversion; String.Empty when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ExternalCenterID_XPR", "ExternalCenterID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ExternalRegistrationID() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Kept as text without conversion; String.Empty when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ExternalRegistrationID_XPR", "ExternalRegistrationID", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Solutions() As String
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion = 0 Then
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Solutions_ATT_XPR", "@Solutions", mobjXMLInformation))
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Solutions_ATT_XPR", "Solutions", mobjXMLInformation))
            End If

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property ScoreReportRestart() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Raw element text; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ScoreReportRestart_ATT_XPR", "ScoreReportRestart", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""

        End Get
    End Property

    ''' <summary>
    ''' Read from an attribute regardless of version. Convert.ToBoolean accepts "true" or "False" in
    ''' any letter case, while numeric "1" throws FormatException. An absent or empty attribute
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property IsSecure() As Boolean
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("IsSecure_XPR", "@IsSecure", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToBoolean(objNodes.Current.Value)
            End If

            Return False
        End Get
    End Property

    ' we added a property for screen reader
    Public ReadOnly Property EnableHighlighting() As Boolean
        Get
            Dim objNodes As XPathNodeIterator

            ' Reads only the @EnableHighlighting attribute. It does not consult the
            ' EnableHighlighting bit of EnumTestOptionsExtended in the options mask.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EnableHighlighting_XPR", "@EnableHighlighting", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToBoolean(objNodes.Current.Value)
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' Like EnableHighlighting, this reads only its attribute and ignores the EnableStrikeout bit
    ''' in the options mask. An absent or empty attribute gives False.
    ''' </summary>
    Public ReadOnly Property EnableStrikeout() As Boolean
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("EnableStrikeout_XPR", "@EnableStrikeout", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToBoolean(objNodes.Current.Value)
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsRemoteDesktopEnabled() As Boolean
        Get
            Dim objNodes As XPathNodeIterator

            ' Attribute read as "True" or "False" text; False when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("IsRemoteDesktopEnabled_XPR", "@IsRemoteDesktopEnabled", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return Convert.ToBoolean(objNodes.Current.Value)
            End If

            Return False
        End Get
    End Property
#End Region
#Region "--- Option Names (Scattered) ---"

    Public ReadOnly Property ContinuousPlay() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOptions > 0 Then
                    ' Masking keeps only the tested bit, and comparing the result with the flag
                    ' itself gives True only when that bit is set. For example, 3 And 1 = 1 gives
                    ' True, while 2 And 1 = 0 gives False.
                    If EnumTestOptions.ContinuousPlay = (mlngOptions And EnumTestOptions.ContinuousPlay) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ContinuousPlay_ATT_XPR", "@ContinuousPlay", mobjXMLInformation))

                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToBoolean(objNodes.Current.Value)
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bit 2 on versioned documents. The legacy branch reads a DemoResult element rather than an
    ''' attribute, unlike ContinuousPlay and ScoreDialog.
    ''' </summary>
    Public ReadOnly Property DemoResult() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOptions > 0 Then
                    If EnumTestOptions.DemoResult = (mlngOptions And EnumTestOptions.DemoResult) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DemoResult_XPR", "DemoResult", mobjXMLInformation))

                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToBoolean(objNodes.Current.Value)
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property ScoreDialog() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOptions > 0 Then
                    If EnumTestOptions.ScoreDialog = (mlngOptions And EnumTestOptions.ScoreDialog) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ScoreDialog_ATT_XPR", "@ScoreDialog", mobjXMLInformation))

                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToBoolean(objNodes.Current.Value)
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    'Adding ASI 3.0 PCM functionality
    Public ReadOnly Property MultimediaChipmunk() As Boolean
        Get
            ' There is no version branch: the cached mask is always tested, even for version 0
            ' documents, where it still holds the forced bits and any Options element. A
            ' non-positive mask returns the default False.
            If mlngOptions > 0 Then
                If EnumTestOptions.MultiMediaChipmunk = (mlngOptions And EnumTestOptions.MultiMediaChipmunk) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property MultimediaEscape() As Boolean
        Get
            ' Bit 16 of the options mask; False when the mask is not positive.
            If mlngOptions > 0 Then
                If EnumTestOptions.MultiMediaEscape = (mlngOptions And EnumTestOptions.MultiMediaEscape) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property EnableViewSource() As Boolean
        Get
            ' Bit 64 of the options mask; False when the mask is not positive.
            If mlngOptions > 0 Then
                If EnumTestOptions.EnableViewSource = (mlngOptions And EnumTestOptions.EnableViewSource) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property EnableRubies() As Boolean
        Get
            ' Bit 256 of the options mask; False when the mask is not positive.
            If mlngOptions > 0 Then
                If EnumTestOptions.EnableRubies = (mlngOptions And EnumTestOptions.EnableRubies) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property EnableItemTooltips() As Boolean
        Get
            ' Bit 512 of the options mask; False when the mask is not positive.
            If mlngOptions > 0 Then
                If EnumTestOptions.EnableItemTooltips = (mlngOptions And EnumTestOptions.EnableItemTooltips) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property EnableTextToSpeech() As Boolean
        Get
            ' Bit 1024 of the options mask, tested whatever the version number.
            If mlngOptions > 0 Then
                If EnumTestOptions.EnableTextToSpeech = (mlngOptions And EnumTestOptions.EnableTextToSpeech) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property AutoReadInitialOnly() As Boolean
        Get
            ' Bit 2048. Nothing here stops AutoReadAlways from also being set.
            If mlngOptions > 0 Then
                If EnumTestOptions.AutoReadInitialOnly = (mlngOptions And EnumTestOptions.AutoReadInitialOnly) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property AutoReadAlways() As Boolean
        Get
            ' Bit 4096, tested independently of AutoReadInitialOnly. Both getters report True when
            ' both bits are set, since nothing here chooses between them.
            If mlngOptions > 0 Then
                If EnumTestOptions.AutoReadAlways = (mlngOptions And EnumTestOptions.AutoReadAlways) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property SetCorrectOnNavigation() As Boolean
        Get
            ' Bit 16384 of the options mask; False when the mask is not positive.
            If mlngOptions > 0 Then
                If EnumTestOptions.SetCorrectOnNavigation = (mlngOptions And EnumTestOptions.SetCorrectOnNavigation) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

#End Region

#Region "--- Override Names (Scattered) ---"
    Public ReadOnly Property AllowErrorAnalysis() As String
        Get
            Dim objNodes As XPathNodeIterator

            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableErrorAnalysis = (mlngOverrides And EnumTestOverrides.DisableErrorAnalysis) Then
                        Return "False"
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ErrorAnalysis_ATT_XPR", "@ErrorAnalysis", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return objNodes.Current.Value
                Else
                    Return ""
                End If
            End If

        End Get
    End Property

    Public ReadOnly Property DisableGuess() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            Dim strTemp As String

            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableMark = (mlngOverrides And EnumTestOverrides.DisableMark) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DisableGuess_ATT_XPR", "@DisableGuess", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    strTemp = objNodes.Current.Value
                    ' AndAlso makes Convert.ToInt16 run only on text that Utility.IsStringNumeric
                    ' has accepted.
                    If Utility.IsStringNumeric(strTemp, Nothing) AndAlso Convert.ToInt16(strTemp) = 1 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property DisableHighlighting() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableHighlighting = (mlngOverrides And EnumTestOverrides.DisableHighlighting) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DisableHighlights_ATT_XPR", "@DisableHighlights", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToBoolean(Convert.ToInt16(objNodes.Current.Value))
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property DisableNotes() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableNotes = (mlngOverrides And EnumTestOverrides.DisableNotes) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DisableNotes_ATT_XPR", "@DisableNotes", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Return Convert.ToBoolean(Convert.ToInt16(objNodes.Current.Value))
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property DisableRandom() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableRandom = (mlngOverrides And EnumTestOverrides.DisableRandom) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DeliveryMethod_ATT_XPR", "@DeliveryMethod", mobjXMLInformation))
                If objNodes.MoveNext Then
                    ' A True comparison converts to 1 and False to 0. Abs leaves both unchanged,
                    ' so the test for above 0 reproduces the comparison: "sequential" gives True
                    ' and "Random" gives False. Empty text is not excluded, but it compares
                    ' unequal and gives False.
                    Return Math.Abs(Convert.ToInt32((String.Compare(objNodes.Current.Value, "Sequential", StringComparison.OrdinalIgnoreCase) = 0))) > 0
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property DisableSearch() As Boolean
        Get
            ' No version branch. Bit 16 of the overrides mask decides, with the default False when
            ' the mask is not positive.
            If mlngOverrides > 0 Then
                If EnumTestOverrides.DisableSearch = (mlngOverrides And EnumTestOverrides.DisableSearch) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property SkipCustomQuestions() As Boolean
        Get
            ' Bit 1024 of the overrides mask, tested whatever the version number.
            If mlngOverrides > 0 Then
                If EnumTestOverrides.SkipCustomQuestions = (mlngOverrides And EnumTestOverrides.SkipCustomQuestions) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property


    ''' <summary>
    ''' The legacy rule matches DisableGuess: only numeric 1 gives True. This differs from
    ''' DisableHighlighting, where any nonzero number counts. Versioned documents use bit 32.
    ''' </summary>
    Public ReadOnly Property DisableStrikeout() As Boolean
        Get
            Dim objNodes As XPathNodeIterator
            If mdblVersion > 0 Then
                If mlngOverrides > 0 Then
                    If EnumTestOverrides.DisableStrikeout = (mlngOverrides And EnumTestOverrides.DisableStrikeout) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DisableStrikeout_ATT_XPR", "@DisableStrikeout", mobjXMLInformation))
                If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                    Dim strValue As String
                    strValue = objNodes.Current.Value
                    If Utility.IsStringNumeric(strValue, Nothing) AndAlso Convert.ToInt16(strValue) = 1 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property ShowAllItems() As Boolean
        Get

            ' Bit 256 of the overrides mask; False when the mask is not positive.
            If mlngOverrides > 0 Then
                If EnumTestOverrides.ShowAllItems = (mlngOverrides And EnumTestOverrides.ShowAllItems) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property HideScoreReport() As Boolean
        Get

            ' Bit 512 of the overrides mask; False when the mask is not positive.
            If mlngOverrides > 0 Then
                If EnumTestOverrides.HideScoreReport = (mlngOverrides And EnumTestOverrides.HideScoreReport) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returned as raw element text rather than a Boolean, and "" when absent. The key contains
    ''' _ATT_, but the default path names an element.
    ''' </summary>
    Public ReadOnly Property DisableScoreReportTiming() As String
        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DisableScoreReportTiming_ATT_XPR", "DisableScoreReportTiming", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If
            Return ""
        End Get
    End Property
#End Region

#Region "Proctor properties"

    '/* proctor values */
    Public ReadOnly Property ProctorStudentIdentifier() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Returned verbatim; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ProctorStudentIdentifier_ATT_XPR", "ProctorStudentIdentifier", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If
            Return ""

        End Get
    End Property

    Public ReadOnly Property ProctorSessionName() As String
        Get
            Dim objNodes As XPathNodeIterator

            ' Returned verbatim; "" when absent or empty.
            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ProctorSessionName_ATT_XPR", "ProctorSessionName", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If
            Return ""

        End Get
    End Property

#End Region
#Region "Remote learning properties"
    ''' <summary>
    ''' Returned as stored. No URL parsing or checking happens here, and the result is "" when
    ''' absent or empty.
    ''' </summary>
    Public ReadOnly Property LearningContentURL() As String

        Get
            Dim objNodes As XPathNodeIterator

            objNodes = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("LearningContentURL_ATT_XPR", "LearningContentURL", mobjXMLInformation))

            If objNodes.MoveNext AndAlso objNodes.Current.Value.Length Then
                Return objNodes.Current.Value
            End If

            Return ""

        End Get
    End Property

#End Region



End Class
