' Persists and reads a test session's result state. Save gathers timing, restart and break
' positions, form statistics, annotations and optional external scores, then hands them to the
' storage object in one SaveResultXml call and clears the one-shot values it sent. For tests with
' the content-alignment scoring option, InitializeFormativeItems builds an item list for the
' storage layer before answers exist, and SaveFormativeItemAnswers later writes one answer row per
' scorable item of the current page. Most properties read or write attributes on the result XML
' root, several caching the value after the first read or after a setter call. The IsAttempted
' pair walks result groups recursively to decide whether enough questions were attempted,
' recording failure reasons as bits.
Imports VELTADOR.Caching
Imports VELTADOR.Storage
Imports System.Text
Imports System.Web
Imports System.Xml
Imports BRIDATOR.Data
Imports FACETS

Partial Public Class Navigator

#Region " Member Variables "

#End Region

#Region " Save "
    ''' <summary>
    ''' Writes the current result to storage only when the result ID is positive and the result XML
    ''' is loaded; otherwise the call does nothing. StartType picks the restart bookkeeping: 0 for
    ''' an exit, 1 for a break, and anything else, including the default 99, for a plain save that
    ''' zeroes the three start numbers. Every other value sent comes from the navigator's state at
    ''' the time of the call.
    ''' </summary>
    Public Sub Save(Optional CurrentLocation As String = "", Optional Active As Boolean = True, Optional StartType As Int16 = 99, Optional ItemHTML As String = "", Optional SaveCompleted As Boolean = False, Optional Completed As Boolean = False, Optional UpdateDateModified As Boolean = True, Optional ValidationGuid As String = Nothing, Optional CurrentNumber As String = "", Optional SetEndOfTestTrue As Boolean = False)

        ' Both positions stay 0 unless StartType is 0 or 1, and at most one of them is set
        ' non-zero per call.
        Dim shtStartPosition As Short
        Dim shtBreakStartPosition As Short

        If mlngResultID > 0 AndAlso Not mobjResultXml Is Nothing Then
            Me.InternalLoad()

            Dim intTimeLeft As Integer

            ' Untimed tests send -1. Timed tests send TimeRemaining integer-divided by 60 and then
            ' by 1000, which is a truncating division by 60000 overall: 185000 gives 3083 and then
            ' 3.
            If Me.IsTimed Then
                intTimeLeft = Me.TimeRemaining
                intTimeLeft \= 60
                intTimeLeft \= 1000
            Else
                intTimeLeft = -1
            End If

            'Code added to correctly save breaks,exits, restarts
            Select Case StartType
                Case 0 'exit
                    ' An exit resumes one past the stored CBT start number: mintCBTStartNumber 4
                    ' saves a start position of 5, and the break position is cleared.
                    shtStartPosition = CShort(Convert.ToInt16(mintCBTStartNumber) + 1)
                    shtBreakStartPosition = 0
                Case 1
                    ' shtBreakStartPosition is still 0 at this point, so a break always saves a
                    ' break position of 1 with a start position of 0.
                    shtBreakStartPosition += 1S
                    shtStartPosition = 0
                Case Else
                    ' A plain save keeps both positions at 0 and resets the stored start numbers,
                    ' so mintResultStartNumber is sent as 0 in the save call below.
                    mintResultStartNumber = 0
                    mintCBTStartNumber = 0
                    mintPPStartNumber = 0
            End Select


            'save out form statistics
            Dim intItemVisits As Integer
            Dim intItemTime As Integer
            Dim intNumVisits As Integer
            ' GetFormStatistics fills the three counters through ByRef arguments, and they are
            ' passed on unchanged to storage.
            Me.GetFormStatistics(intItemVisits, intItemTime, intNumVisits)

            ' Annotations count as present whenever mstrSaveAnnotations holds any text; the string
            ' itself is sent alongside the flag.
            Dim blnContainsAnnotations As Boolean = Not String.IsNullOrEmpty(mstrSaveAnnotations)
            Dim strCurrentNavigation As String = CurrentNavigation

            ' Defaults to answered when there is no current page, so a save outside a page never
            ' reports skipped items.
            Dim blnIsItemAnswered As Boolean = True
            Dim objTestXml As XmlDocument = Nothing
            Dim byDynamicReportingGroups() As Byte = Nothing

            Dim RawScore As Decimal
            Dim PercentScore As Decimal

            ' Tests the ContentAlignmentScoring bit of TestOptions; only then are the form's
            ' reporting-group raw and percent scores read. Otherwise both scores are sent as 0,
            ' the Decimal default.
            Dim blnExternallyScored As Boolean = ((TestOptions And ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L) = ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L)

            If blnExternallyScored = True Then
                Dim objReportingGroup As Report.ReportingGroupType = Scoring.ReportingGroupForm
                RawScore = objReportingGroup.RawScore
                PercentScore = objReportingGroup.PercentScore
            End If


            ' Runs before the save call, which passes mstrNavigateTo; that field is cleared again
            ' once the save returns.
            Me.SetNavigateToValue()

            If Not CurrentPage Is Nothing Then
                blnIsItemAnswered = Not CurrentPage.SkippedItemsExist
            End If


            ' The test XML and the reporting-group bytes are sent only when UpdateDynamicTestXml
            ' is set; otherwise both go as Nothing.
            If UpdateDynamicTestXml Then
                objTestXml = TestXml
                byDynamicReportingGroups = Scoring.GetReportingGroupData()
            End If

            'Save
            Me.mobjStorage.SaveResultXml(Me.mlngResultID, mobjResultXml, ItemHTML, intTimeLeft, CurrentLocation, Active, Me.mintResultStartNumber, shtStartPosition, shtBreakStartPosition, blnContainsAnnotations, mstrSaveAnnotations, SaveCompleted, Completed, UpdateDateModified, ValidationGuid, SaveCounter, intItemVisits, intItemTime, intNumVisits, mlngSecondsQuestion, mdtmQuestionSeenDate, mblnResetResult, mdblAppliedTimeFactor, mstrAnswers, CurrentNumber, mstrNavigateTo, strCurrentNavigation, blnIsItemAnswered, objTestXml, byDynamicReportingGroups, mlngLastModificationApplied, NavigationTime, mlngSecondsTest, SetEndOfTestTrue, blnExternallyScored, RawScore, PercentScore, ExternalScoring, TriggeredIrregularityId)

            ' These three values are one-shot: clearing them after the save keeps the next Save
            ' from resending the test XML, the navigate-to target or the reset request.
            UpdateDynamicTestXml = False
            mstrNavigateTo = String.Empty
            mblnResetResult = False
        End If

    End Sub

#End Region

#Region " SaveFormativeItemAnswers "

    ''' <summary>
    ''' Initialize result_Answer table data for a formative test.
    ''' This allows us to upload item response data for each index in ResponseDataXML
    ''' Note: This method does not insert Result_Answer records.
    ''' </summary>
    Friend Sub InitializeFormativeItems()

        ' Runs only for tests with the ContentAlignmentScoring option. It builds one item element
        ' per scorable item (not a tutorial item, ObjectType 4) under an items root and passes the
        ' markup to InitializeResultAnswers in a single call; with no qualifying items an empty
        ' items element is still sent.
        If (Me.TestOptions And ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L) = ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L Then
            Dim doc As XmlDocument = New XmlDocument
            doc.LoadXml("<items />")
            ' A temporary Page bound to the result XML and to the test's root group (the Group
            ' without a Parent attribute) supplies the item list; it holds only a weak reference
            ' back to this navigator.
            Dim objPage As New Page With {
                .IncludeDisplaysWithScoreReport = Me.IncludeDisplaysWithScoreReport,
                .IncludedItems = Nothing,
                .WeakNavigator = New WeakReference(Me),
                .XMLResult = Me.mobjResultXml,
                .XMLTestElement = DirectCast(mobjTestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
            }

            'format data for test attributes
            For Each oItem As Item In objPage.Items
                'make sure it isn't a tutorial item or stimulus
                If Not oItem.IsTutorialItem() AndAlso oItem.ObjectType = 4 Then

                    Dim intDiagnosticCode As Short = 0
                    Dim intUsedOn As Short = 1
                    Dim strScenario As String = String.Empty
                    Dim lngScenarioID As Long = 0
                    Dim intScenarioSequence As Short = 0
                    Dim intScenarioSequenceDelivered As Short = 0

                    Dim strSection As String = String.Empty
                    Dim lngSectionID As Long = 0
                    Dim intSectionSequence As Short = 0
                    Dim intSectionSequenceDelivered As Short = 0


                    Short.TryParse(oItem.DiagnosticCode, intDiagnosticCode)

                    ' usedon is 1 for ordinary items and 3 for survey items.
                    If oItem.IsSurveyItem Then
                        intUsedOn = 3
                    End If

                    ' Scenario details are read only when the ID parses to a positive number; a
                    ' missing or non-numeric ID leaves them empty and 0, and the matching
                    ' attributes are omitted below. Sections follow the same rule.
                    Long.TryParse(oItem.ScenarioID, lngScenarioID)
                    If lngScenarioID > 0 Then
                        strScenario = oItem.Scenario
                        Short.TryParse(oItem.ScenarioSequence, intScenarioSequence)
                        Short.TryParse(oItem.ScenarioSequenceDelivered, intScenarioSequenceDelivered)
                    End If

                    Long.TryParse(oItem.SectionID, lngSectionID)
                    If lngSectionID > 0 Then
                        strSection = oItem.Section
                        Short.TryParse(oItem.SectionSequence, intSectionSequence)
                        Short.TryParse(oItem.SectionSequenceDelivered, intSectionSequenceDelivered)
                    End If


                    'create and append element to xml document
                    Dim elm As XmlElement = doc.CreateElement("item")
                    ' Numbers are written with the invariant culture so the XML does not depend on
                    ' the server's locale.
                    VELTADORUtility.SetAttributeValue(elm, "itemtype", VELTADORUtility.GetItemTypeValue(oItem.ItemType).ToString(System.Globalization.CultureInfo.InvariantCulture))
                    VELTADORUtility.SetAttributeValue(elm, "key", oItem.Key)
                    VELTADORUtility.SetAttributeValue(elm, "maxscore", oItem.MaxScore.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    VELTADORUtility.SetAttributeValue(elm, "minscore", oItem.MinScore.ToString(System.Globalization.CultureInfo.InvariantCulture))

                    VELTADORUtility.SetAttributeValue(elm, "name", oItem.ItemID)
                    If oItem.IsPretest Then
                        VELTADORUtility.SetAttributeValue(elm, "pretest", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "pretest", "0")
                    End If
                    VELTADORUtility.SetAttributeValue(elm, "reportinggroups", oItem.ReportingGroups)

                    ' A Required value of "3" is the only one written as required=0; any other
                    ' string, including an empty one, gives required=1.
                    If Not oItem.Required.Equals("3", StringComparison.Ordinal) Then
                        VELTADORUtility.SetAttributeValue(elm, "required", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "required", "0")
                    End If

                    ' The ID is parsed again with the same result as above, so the scenario
                    ' attributes appear exactly when their values were collected; the section
                    ' block works the same way.
                    Long.TryParse(oItem.ScenarioID, lngScenarioID)
                    If lngScenarioID > 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "scenario", strScenario)
                        VELTADORUtility.SetAttributeValue(elm, "scenarioid", lngScenarioID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        VELTADORUtility.SetAttributeValue(elm, "scenarioseq", intScenarioSequence.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        VELTADORUtility.SetAttributeValue(elm, "scenarioseqdelivered", intScenarioSequenceDelivered.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    Long.TryParse(oItem.SectionID, lngSectionID)
                    If lngSectionID > 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "section", strSection)
                        VELTADORUtility.SetAttributeValue(elm, "sectionid", lngSectionID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        VELTADORUtility.SetAttributeValue(elm, "sectionseq", intSectionSequence.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        VELTADORUtility.SetAttributeValue(elm, "sectionseqdelivered", intSectionSequenceDelivered.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    ' seq carries the item's ItemSequence as given, while seqdelivered carries its
                    ' delivered Sequence.
                    VELTADORUtility.SetAttributeValue(elm, "seq", oItem.ItemSequence)
                    VELTADORUtility.SetAttributeValue(elm, "seqdelivered", oItem.Sequence.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    If oItem.IsUnscored Then
                        VELTADORUtility.SetAttributeValue(elm, "unscored", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "unscored", "0")
                    End If
                    VELTADORUtility.SetAttributeValue(elm, "usedon", intUsedOn.ToString(System.Globalization.CultureInfo.InvariantCulture))

                    ' Zero IDs are left off rather than written as 0; formquestionid and
                    ' testblockid below follow the same rule.
                    If oItem.IWBankID <> 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "iwbankid", oItem.IWBankID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    If oItem.IWItemID <> 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "iwitemid", oItem.IWItemID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    'Transform to ItemActionType (object_type) + ItemType (item_type)
                    VELTADORUtility.SetAttributeValue(elm, "itemtypecode", oItem.IWItemType)


                    If Not oItem.Clone Then
                        VELTADORUtility.SetAttributeValue(elm, "clone", "0")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "clone", "1")
                    End If

                    VELTADORUtility.SetAttributeValue(elm, "clonefamily", oItem.CloneFamily)

                    If oItem.FormQuestionID <> 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "formquestionid", oItem.FormQuestionID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    If oItem.TestBlockID <> 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "testblockid", oItem.TestBlockID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    End If

                    If oItem.Retry Then
                        VELTADORUtility.SetAttributeValue(elm, "retry", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "retry", "0")
                    End If

                    If oItem.Primary Then
                        VELTADORUtility.SetAttributeValue(elm, "primary", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "primary", "0")
                    End If

                    If oItem.Rollover Then
                        VELTADORUtility.SetAttributeValue(elm, "rollover", "1")
                    Else
                        VELTADORUtility.SetAttributeValue(elm, "rollover", "0")
                    End If

                    ' An empty Version leaves the attribute off.
                    If oItem.Version.Length > 0 Then
                        VELTADORUtility.SetAttributeValue(elm, "version", oItem.Version)
                    End If

                    doc.DocumentElement.AppendChild(elm)

                End If


            Next

            ' Only the root element's outer XML is sent, without an XML declaration.
            Me.mobjStorage.InitializeResultAnswers(Me.mlngResultID, doc.DocumentElement.OuterXml)

        End If

    End Sub

    ''' <summary>
    ''' Save Formative Item answer and additional attempt data
    ''' Record item response and attempt information.
    ''' </summary>
    Private Sub SaveFormativeItemAnswers()


        ' Writes one SaveItemResultAnswer call per scorable item on the current page, and only for
        ' tests with the ContentAlignmentScoring option. Items are filtered as in
        ' InitializeFormativeItems; exit and restart counts, completion and timing are worked out
        ' per item here.
        If (Me.TestOptions And ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L) = ValueTypes.TestOptions1.ContentAlignmentScoring_4294967296L Then

            'check to see if the test is being reviewed since data not available.
            Dim blnIsReview As New Boolean
            ' IsReview must hold the text True or False, since Convert.ToBoolean parses a string;
            ' when it is absent it defaults to False. A review session saves nothing.
            blnIsReview = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "IsReview", "False"))
            If blnIsReview Then

                Exit Sub

            End If

            Dim numExits As Short = 0
            Dim intNumRestarts As Short = 0

            Dim isGrouped As Boolean = Me.CurrentPage.IsGrouped
            Dim blnTestComplete As Boolean = Me.IsComplete 'check if test is complete as a whole

            ' Grouped pages share the page's exit and restart counts across all their items;
            ' otherwise each item's own counts are read inside the loop.
            If isGrouped Then
                numExits = Convert.ToInt16(Me.CurrentPage.NumExits)
                intNumRestarts = Convert.ToInt16(Me.CurrentPage.NumRestarts)
            End If

            For Each omItem As Item In Me.CurrentPage.Items

                'make sure it isn't a tutorial item or stimulus
                If Not omItem.IsTutorialItem() AndAlso omItem.ObjectType = 4 Then

                    Dim intDiagnosticCode As Short = 0
                    Dim intUsedOn As Short = 1
                    Dim strScenario As String = String.Empty
                    Dim lngScenarioID As Long = 0
                    Dim shtScenarioSequence As Short = 0
                    Dim shtScenarioSequenceDelivered As Short = 0

                    Dim strSection As String = String.Empty
                    Dim lngSectionID As Long = 0
                    Dim shtSectionSequence As Short = 0
                    Dim shtSectionSequenceDelivered As Short = 0

                    Short.TryParse(omItem.DiagnosticCode, intDiagnosticCode)

                    If omItem.IsSurveyItem Then
                        intUsedOn = 3
                    End If

                    If Not isGrouped Then
                        numExits = Convert.ToInt16(omItem.NumExits)
                        intNumRestarts = Convert.ToInt16(omItem.NumRestarts)
                    End If

                    Long.TryParse(omItem.ScenarioID, lngScenarioID)
                    If lngScenarioID > 0 Then
                        strScenario = omItem.Scenario
                        Short.TryParse(omItem.ScenarioSequence, shtScenarioSequence)
                        Short.TryParse(omItem.ScenarioSequenceDelivered, shtScenarioSequenceDelivered)
                    End If

                    Long.TryParse(omItem.SectionID, lngSectionID)
                    If lngSectionID > 0 Then
                        strSection = omItem.Section
                        Short.TryParse(omItem.SectionSequence, shtSectionSequence)
                        Short.TryParse(omItem.SectionSequenceDelivered, shtSectionSequenceDelivered)
                    End If

                    ' Completion starts from the item. It is saved as incomplete when four things
                    ' hold: the item is still editable (the test is not finished with a restart
                    ' instruction other than SetIncomplete, the item is not read-only, and no
                    ' mark-read-only command is being processed), it has no retries, and
                    ' timed-out/read-only completion or specified-items navigation is on. Example:
                    ' IsComplete True, test unfinished, NumRetries 0 and
                    ' CompleteTimedOutAndReadOnlyItems True give incomplete.
                    Dim blnItemComplete As Boolean = omItem.IsComplete

                    If Not ((blnTestComplete AndAlso (RestartInstruction <> EnumRestartInstruction.SetIncomplete)) OrElse omItem.IsReadOnly _
                        OrElse ProcessMarkReadOnlyCommand) Then
                        If omItem.NumRetries = 0 AndAlso (CompleteTimedOutAndReadOnlyItems OrElse Me.SpecifiedItemsNavigation) Then
                            blnItemComplete = False
                        End If
                    End If

                    ' Any retry overrides the rule above and forces the item to complete.
                    If omItem.NumRetries > 0 Then
                        blnItemComplete = True
                    End If

                    ' The fifth argument is the negation of completion, so True stores the item as
                    ' incomplete. Visit and rationale times are integer-divided by 1000, so 4500
                    ' becomes 4. Required is sent as true unless the value is "3".
                    Me.mobjStorage.SaveItemResultAnswer(Me.mlngResultID, omItem.OriginalAnswer, omItem.IsOriginalCorrect, intDiagnosticCode, Not blnItemComplete, omItem.ItemType, omItem.Key, omItem.IsMarked, omItem.MaxScore, omItem.MinScore, omItem.ItemID, numExits, intNumRestarts, Convert.ToInt16(omItem.NumVisits), omItem.IsPretest, omItem.ReportingGroups, Not omItem.Required.Equals("3", StringComparison.Ordinal), strScenario, lngScenarioID, shtScenarioSequence, shtScenarioSequenceDelivered, omItem.OriginalScore, omItem.VisitTime \ 1000, strSection, lngSectionID, shtSectionSequence, shtSectionSequenceDelivered, Convert.ToInt16(omItem.ItemSequence), Convert.ToInt16(omItem.Sequence), omItem.IsUnscored, intUsedOn, -1S, omItem.ItemData, omItem.IWBankID, omItem.IWItemID, omItem.IWItemType, omItem.GetQSurveyAnswerList, omItem.NumRetries, omItem.IsTimedOut, omItem.RationaleTime \ 1000, omItem.OriginalAnswerDateUTC, omItem.Clone, omItem.CloneFamily, omItem.FormQuestionID, omItem.TestBlockID, omItem.Retry, omItem.Primary, omItem.Rollover, omItem.Version)
                End If
           Next

        End If

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Reads the root attribute SCQ on every call; the text must parse as True or False, and an
    ''' absent attribute gives False.
    ''' </summary>
    Public ReadOnly Property SkipCustomQuestions As Boolean
        Get
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "SCQ", "False"))
        End Get
    End Property

    ''' <summary>
    ''' The proctor host URL properties store plain strings in the root attributes PHU, PHUA and
    ''' PHUI, returning an empty string when the attribute is absent; nothing is cached, so each get
    ''' reads the XML.
    ''' </summary>
    Public Property ProctorHostUrl As String
        Get
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PHU", "")
        End Get
        Set(value As String)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "PHU", value)
        End Set
    End Property

    Public Property ProctorHostUrlAlternate As String
        Get
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PHUA", "")
        End Get
        Set(value As String)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "PHUA", value)
        End Set
    End Property

    Public Property ProctorHostUrlInternal As String
        Get
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PHUI", "")
        End Get
        Set(value As String)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "PHUI", value)
        End Set
    End Property

    ''' <summary>
    ''' Until the setter is called, each get reads DOptn from the result XML and returns it when it
    ''' is numeric; a missing or non-numeric value falls back to mlngTestOptions. After the setter
    ''' runs, the stored field wins and DOptn is ignored. The setter never writes to the XML.
    ''' </summary>
    Public Property TestOptions() As Long
        Get
            If Not mblnTestOptionsSet Then
                Dim strTestOptions As String = Me.ResultXml.DocumentElement.GetAttribute("DOptn")
                If Utility.IsStringNumeric(strTestOptions, Nothing) Then
                    Return Convert.ToInt64(strTestOptions)
                End If
            End If
            Return mlngTestOptions
        End Get
        Set(ByVal lngTestOptions As Long)
            mlngTestOptions = lngTestOptions
            mblnTestOptionsSet = True
        End Set
    End Property

    ''' <summary>
    ''' RC and RS are read on each get with a default of 0 and written with the invariant culture;
    ''' Convert.ToInt32 requires the attribute text to be an integer.
    ''' </summary>
    Public Property RetryCount() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "RC", "0"))
        End Get
        Set(value As Integer)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "RC", value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property
    Public Property RetryScore() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "RS", "0"))
        End Get
        Set(value As Integer)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "RS", value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    ''' <summary>
    ''' Reads CID on every call, giving 0 when it is absent.
    ''' </summary>
    Public ReadOnly Property CandidateID() As Long
        Get
            Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CID", "0"))
        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern as TestOptions, using the DOvrd attribute and mlngTestOverrides.
    ''' </summary>
    Public Property TestOverrides() As Long
        Get
            If Not mblnTestOverridesSet Then
                Dim strTestOverrides As String = Me.ResultXml.DocumentElement.GetAttribute("DOvrd")
                If Utility.IsStringNumeric(strTestOverrides, Nothing) Then
                    Return Convert.ToInt64(strTestOverrides)
                End If
            End If
            Return mlngTestOverrides
        End Get
        Set(ByVal lngTestOverrides As Long)
            mlngTestOverrides = lngTestOverrides
            mblnTestOverridesSet = True
        End Set
    End Property

    ''' <summary>
    ''' Returns the value for the Delivery Modes that the ITS system will be serving.
    ''' </summary>
    ''' <value>0 = None, 1 = OTC, 2 = Consolidated, 3 = OTC &amp; Consolidated</value>
    Public Property DeliveryModes() As Long
        Get
            ' A missing or non-numeric DM gives 0. Nothing is cached, so a value written by the
            ' setter is seen by the next get.
            Dim strDeliveryModesValue As String = Me.ResultXml.DocumentElement.GetAttribute("DM")

            If Utility.IsStringNumeric(strDeliveryModesValue, Nothing) Then
                Return Convert.ToInt64(strDeliveryModesValue)
            End If
            Return 0
        End Get
        Set(ByVal value As Long)
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "DM", value.ToString)
        End Set
    End Property

    Public Property ConfiguredTools() As Long
        Get
            ' Until set explicitly, the value is the bitwise AND of the configurable and enabled
            ' tool masks, worked out on each get. For example, configurable 12 and enabled 4 give
            ' 4, so only tools that are both configurable and enabled count.
            If Not mblnConfiguredToolsSet Then
                Return Me.ConfigurableTools And Me.EnabledTools
            End If
            Return mlngConfiguredTools
        End Get
        Set(ByVal lngTools As Long)
            mlngConfiguredTools = lngTools
            mblnConfiguredToolsSet = True
        End Set
    End Property

    Public Property TimeFactor() As Double
        Get
            ' TF is read once, defaulting to 0, and then cached, so later changes to the attribute
            ' are not seen. The setter updates only the cache, not the XML.
            If Not mblnTimeFactorSet Then
                mdblTimeFactor = Convert.ToDouble(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TF", "0"))
                mblnTimeFactorSet = True
            End If
            Return mdblTimeFactor
        End Get
        Set(ByVal value As Double)
            mdblTimeFactor = value
            mblnTimeFactorSet = True
        End Set
    End Property

    Public Property NumBreaks() As Integer
        Get
            ' NB follows the same read-once pattern as TimeFactor.
            If Not mblnNumBreaksSet Then
                mintNumBreaks = Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NB", "0"))
                mblnNumBreaksSet = True
            End If
            Return mintNumBreaks
        End Get
        Set(ByVal value As Integer)
            mintNumBreaks = value
            mblnNumBreaksSet = True
        End Set
    End Property

    Public Property Flags() As Long
        Get
            ' Computed once per navigator. FV records whether Flags has already been converted:
            ' any FV other than 1 triggers the conversion below, which writes Flags and FV=1 back
            ' to the XML so later loads skip it.
            If Not mblnFlagsSet Then
                Dim intFV As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "FV", "0"))
                Dim strFlags As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "Flags", "0")

                ' Address potential numeric overflow attempting to convert a long 
                ' value that has not yet been migrated to a string value.
                If ((strFlags IsNot Nothing) AndAlso Utility.IsStringNumeric(strFlags, Nothing)) Then
                    mlngFlags = Convert.ToInt64(strFlags)
                Else
                    mlngFlags = 0
                End If

                If intFV <> 1 Then
                    'Retrofitting Flags
                    If Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "DA", "0"))) Then
                        mlngFlags = mlngFlags Or ValueTypes.Flags.DenyReview_2L Or ValueTypes.Flags.DenyAnswerChoiceElimination_4L
                    Else
                        ' The highlighter is denied when DH is set, or when the highlighter is
                        ' configurable but not enabled. For example, ConfigurableTools with bit 4
                        ' set and EnabledTools without it adds DenyHL. The notes check below works
                        ' the same way with bit 8.
                        If Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "DH", "0"))) OrElse ((Me.ConfigurableTools And ValueTypes.Tools.Highlighter_4L) = ValueTypes.Tools.Highlighter_4L AndAlso (Me.EnabledTools And ValueTypes.Tools.Highlighter_4L) = 0L) Then
                            mlngFlags = mlngFlags Or ValueTypes.Flags.DenyHL_2L
                        End If

                        If Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "DN", "0"))) OrElse ((Me.ConfigurableTools And ValueTypes.Tools.Notes_8L) = ValueTypes.Tools.Notes_8L AndAlso (Me.EnabledTools And ValueTypes.Tools.Notes_8L) = 0L) Then
                            mlngFlags = mlngFlags Or ValueTypes.Flags.DenyN_4L
                        End If
                    End If

                    VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "Flags", mlngFlags.ToString)
                    VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "FV", "1")
                End If
                mblnFlagsSet = True
            End If
            Return mlngFlags
        End Get
        Set(ByVal value As Long)
            ' The setter updates only the cached value; the Flags and FV attributes in the XML are
            ' left as they are.
            mlngFlags = value
            mblnFlagsSet = True
        End Set
    End Property


    Public ReadOnly Property EnableViewSource() As Boolean
        Get
            ' When TestOptions was never set explicitly, a legacy per-option attribute decides
            ' (here EVS, read as True/False text); once it is set, the matching TestOptions bit
            ' decides. The option properties that follow use the same split.
            If Not mblnTestOptionsSet Then
                Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "EVS", "False"))
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.CanViewPageContentSource_64L) = ValueTypes.TestOptions1.CanViewPageContentSource_64L)
        End Get
    End Property

    Public ReadOnly Property EnableRubies() As Boolean
        Get
            If Not mblnTestOptionsSet Then
                Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ER", "False"))
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.EnableRubies_256L) = ValueTypes.TestOptions1.EnableRubies_256L)
        End Get
    End Property

    Public ReadOnly Property EnableItemTooltips() As Boolean
        Get
            If Not mblnTestOptionsSet Then
                Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "EIT", "False"))
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.CanViewAnswerInstructions_512L) = ValueTypes.TestOptions1.CanViewAnswerInstructions_512L)
        End Get
    End Property

    Public ReadOnly Property EnableTextToSpeech As Boolean
        Get
            If Not mblnTestOptionsSet Then
                ' ETTS is numeric: any non-zero value enables text-to-speech, and the values 2 and
                ' 3 also select the auto-read modes below. Example: ETTS 2 gives
                ' EnableTextToSpeech True, AutoReadInitialOnly True and AutoReadAlways False.
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ETTS", "0")) <> 0
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.CanReadAloud_1024L) = ValueTypes.TestOptions1.CanReadAloud_1024L)
        End Get
    End Property

    Public ReadOnly Property AutoReadInitialOnly As Boolean
        Get
            If Not mblnTestOptionsSet Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ETTS", "0")) = 2
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.AutoReadInitialOnly_2048L) = ValueTypes.TestOptions1.AutoReadInitialOnly_2048L)
        End Get
    End Property

    Public ReadOnly Property AutoReadAlways As Boolean
        Get
            If Not mblnTestOptionsSet Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ETTS", "0")) = 3
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.AutoReadAlways_4096L) = ValueTypes.TestOptions1.AutoReadAlways_4096L)
        End Get
    End Property

    ''' <summary>
    '''  Checking only the Set Correct On Navigation (setcorrectonnavigation)  value from the database.
    ''' </summary>
    ''' <value>Boolean value True if the test allows setting correct answer, False if the test does not allow setting correct answer.</value>
    ''' <remarks>set from form/opp new field in tblTestOptions4.</remarks>
    Public ReadOnly Property SetCorrectOnNavigation() As Boolean
        Get
            ' The legacy SCON attribute must equal 1 exactly; any other number gives False.
            If Not mblnTestOptionsSet Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "SCON", "0")) = 1
            End If
            Return ((Me.TestOptions And ValueTypes.TestOptions1.SetAnswerCorrectOnNavigation_16384L) = ValueTypes.TestOptions1.SetAnswerCorrectOnNavigation_16384L)
        End Get
    End Property

#End Region

    Private Sub StoreGroupResults()

        'Submit any reporting group raw and percent scores still in the result XML to the database
        Me.Scoring.SubmitReportingGroups()

    End Sub

    ''' <summary>
    ''' Builds a Codes XML of item counts per diagnostic code for the current result and passes it
    ''' to SaveDiagnosticCodes; nothing is saved when the current element inherits no
    ''' DiagnosticString.
    ''' </summary>
    Private Sub StoreErrorAnalysisResults()
        Me.InternalLoad()
        ' The total question count comes from the root result group's TotalQuestions attribute,
        ' defaulting to 0.
        Dim intTotalQuestions As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement), "TotalQuestions", "0"))

        Dim intGroupCount As Integer
        Dim intTotalCodeCount As Integer = 0
        Dim intCodeCount As Integer
        Dim arrCodeValues() As String
        Dim arrTotalCodeValues() As String
        Dim strDiagnosticString As String = VELTADORUtility.GetInheritedAttribute(mobjCurrentXMLElement, "DiagnosticString")
        Dim sbSQL As New System.Text.StringBuilder
        If strDiagnosticString.Length > 0 Then
            With sbSQL
                .Append("<Codes ResultID='")
                .Append(mlngResultID)
                .Append("' Total = '")
                .Append(intTotalQuestions)
                .Append("'>")
                ' The diagnostic string is split on ';', and each entry on '|' into a code and a
                ' description. Entry 0 and the last entry are skipped, entries 2 through the
                ' second-to-last are counted codes, and entry 1 is the remainder code written
                ' after the loop. Example: "h;N|None;A|Alpha;B|Beta;" splits into five parts, so A
                ' and B are counted and N comes last.
                arrTotalCodeValues = strDiagnosticString.Split(";".ToCharArray)
                For intGroupCount = 2 To arrTotalCodeValues.GetUpperBound(0) - 1
                    arrCodeValues = arrTotalCodeValues(intGroupCount).Split("|".ToCharArray)
                    ' Counts the Item elements directly under Result/Props whose DiagnosticCode
                    ' equals the trimmed code, and adds each count to the running total.
                    intCodeCount = mobjResultXml.SelectNodes("Result/Props/Item[@DiagnosticCode='" & VELTADORUtility.TrimNonPrintChar(arrCodeValues.GetValue(0).ToString) & "']").Count
                    intTotalCodeCount += intCodeCount
                    .Append("<Code Code='")
                    .Append(VELTADORUtility.TrimNonPrintChar(arrCodeValues.GetValue(0).ToString))
                    .Append("' Description='")
                    ' Descriptions are escaped for use in an XML attribute; codes are only trimmed
                    ' of non-printing characters.
                    .Append(System.Security.SecurityElement.Escape(arrCodeValues.GetValue(1).ToString))
                    .Append("' Count='")
                    .Append(intCodeCount)
                    .Append("'/>")
                Next
                ' The remainder code gets the questions not counted above: TotalQuestions 10 with
                ' counts 3 and 2 gives 5.
                arrCodeValues = arrTotalCodeValues(1).Split("|".ToCharArray)
                .Append("<Code Code='")
                .Append(VELTADORUtility.TrimNonPrintChar(arrCodeValues.GetValue(0).ToString))
                .Append("' Description='")
                .Append(System.Security.SecurityElement.Escape(arrCodeValues.GetValue(1).ToString))
                .Append("' Count='")
                .Append(intTotalQuestions - intTotalCodeCount)
                .Append("'/>")
                .Append("</Codes>")
                mobjStorage.SaveDiagnosticCodes(mlngResultID, .ToString)
            End With
        End If
    End Sub

#Region " IgnoreHideScoreReport "
    ''' <summary>
    ''' A plain field-backed flag that is not stored in the result XML.
    ''' </summary>
    Public Property IgnoreHideScoreReport() As Boolean
        Get
            Return mblnIgnoreHideScoreReport
        End Get
        Set(ByVal Value As Boolean)
            mblnIgnoreHideScoreReport = Value
        End Set
    End Property

    ''' <summary>
    ''' Recursively walks a result group and returns whether enough questions were attempted. Counts
    ''' are kept only inside an attemptable scope: a group whose element carries ATT=1 starts fresh
    ''' totals, and everything beneath it inherits that scope. Running attempted and total counts
    ''' flow down into child groups through ByRef arguments and come back only from non-attemptable
    ''' children that pass, so each attemptable group judges its own questions. Failure reasons are
    ''' ORed into useInReportsIssues as the bits 8, 512, 32 and 256.
    ''' </summary>
    Private Function IsAttempted(parentElement As XmlElement, minimumAttempted As Integer, ofFirstQuestions As Integer, percentAttempted As Double, roundDirection As Integer, requireAll As Boolean, inAttemptableParent As Boolean, skipItems As Boolean, ByRef attempted As Integer, ByRef totalquestions As Integer, ByRef minimumAttemptedOfFirstQuestionsChecked As Boolean, ByRef minimumAttemptedOfFirstQuestionsSatisfied As Boolean, ByRef useInReportsIssues As Long) As Boolean

        'used by APIP markers, to determine if an inner section / report is attempted enough 
        'relative to our export parent for us to consider exporting it

        'parent element is the parent of the group we are checking.  For all parents or parents not marked as 
        'Attemptable parents it is the same, for Attemptable Parent Inner Sections it is the Section's Parent element.

        'incoming values skipitems/attempted/totalquestions passed on to children

        'actual questions and their parents do not have attempted/total questions  state set until after check has determined
        'that they ought to be.

        'attempted values and total questions cumulative as we evaluate them

        Dim blnAttemptableParent As Boolean = (Convert.ToInt32(VELTADORUtility.GetAttributeValue(parentElement, "ATT", "0")) = 1)
        ' Local copies of the ByRef counters, copied back at the end only on success.
        Dim intTotalQuestions As Integer = totalquestions
        Dim intAttempted As Integer = attempted
        Dim inAttemptableParent_current As Boolean = inAttemptableParent OrElse blnAttemptableParent
        Dim pass As Boolean = True 'assume pass
        Dim skipItems_current As Boolean = skipItems
        ' MinAttempted is read from the test-definition element that matches parentElement; the
        ' default of 0 means no minimum.
        Dim intMinTested As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetTestElement(parentElement, TestXml, True), "MinAttempted", "0"))
        Dim minimumattemptedofchildquestions As Boolean = minimumAttemptedOfFirstQuestionsChecked
        Dim minimumattemptedofchildquestionssatisfied As Boolean = minimumAttemptedOfFirstQuestionsSatisfied
        ' Counts only the attempts inside this group's subtree, unlike intAttempted, which may
        ' start from an outer running total.
        Dim intSelfChildAttempted As Integer = 0


        ' An attemptable group restarts its tallies and first-questions window and turns skipping
        ' off, which isolates it from any outer count.
        If blnAttemptableParent Then
            intTotalQuestions = 0
            intAttempted = 0
            skipItems_current = False
            minimumattemptedofchildquestions = False
            minimumattemptedofchildquestionssatisfied = False
        End If

        ' Tutorial and survey groups (Tut or Svy non-zero) are skipped entirely.
        For Each childNode As XmlElement In VELTADORUtility.GetChildren(parentElement)
            If (childNode.Name.Equals("Group", StringComparison.Ordinal)) Then
                If (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "Tut", "0")) = 0) _
                    AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "Svy", "0")) = 0) Then

                    ' A snapshot taken before recursion; the difference afterwards is what the
                    ' child added, which is zero when the child is itself attemptable, since it
                    ' does not write back.
                    Dim intChildAttempted As Integer = intAttempted

                    ' One failing child fails this group at once and stops the walk; any bits the
                    ' child set stay in useInReportsIssues.
                    If Not IsAttempted(childNode, minimumAttempted, ofFirstQuestions, percentAttempted, roundDirection, requireAll, inAttemptableParent_current, skipItems_current, intAttempted, intTotalQuestions, minimumattemptedofchildquestions, minimumattemptedofchildquestionssatisfied, useInReportsIssues) Then
                        pass = False
                        Exit For
                    End If

                    'track those questions affecting test
                    intSelfChildAttempted += intAttempted - intChildAttempted

                    ' After each child, the first-questions window is closed if it has now been
                    ' reached, and whether the minimum was met is recorded once.
                    If ofFirstQuestions > 0 Then
                        If inAttemptableParent_current AndAlso (intTotalQuestions >= ofFirstQuestions OrElse intAttempted >= minimumAttempted) AndAlso Not minimumattemptedofchildquestions Then
                            minimumattemptedofchildquestions = True
                            minimumattemptedofchildquestionssatisfied = (intAttempted >= minimumAttempted)
                        End If
                    End If
                End If
            Else
                ' An item is counted only inside an attemptable scope, when skipping is off, and
                ' when it is an objItem with Tut, Svy, PT and US all 0; a non-zero Complete also
                ' counts it as attempted.
                If inAttemptableParent_current AndAlso Not skipItems_current AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "OT", "0")) = ObjectType.objItem) AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "Tut", "0")) = 0) AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "Svy", "0")) = 0) AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "PT", "0")) = 0) AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "US", "0")) = 0) Then
                    'only count attempts of items within our attemptable set

                    intTotalQuestions += 1

                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(childNode, "Complete", "0")) <> 0 Then
                        intAttempted += 1
                        intSelfChildAttempted += 1
                    End If

                    ' The window closes at the first point where either ofFirstQuestions items
                    ' have been seen or minimumAttempted attempts have been made, and later items
                    ' cannot change the outcome. Example: a minimum of 3 of the first 5, with
                    ' items complete, no, complete, no, no, closes at the fifth item unsatisfied
                    ' (2 < 3); complete, complete, complete closes at the third, satisfied.
                    If ofFirstQuestions > 0 Then
                        If intTotalQuestions >= ofFirstQuestions OrElse intAttempted >= minimumAttempted Then
                            If Not minimumattemptedofchildquestions Then
                                minimumattemptedofchildquestions = True
                                minimumattemptedofchildquestionssatisfied = (intAttempted >= minimumAttempted)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If pass Then
            ' The percentage rule is checked only on an attemptable group that has questions.
            ' roundDirection 0 rounds the required count up, 1 rounds it down, and any other value
            ' requires 0. Example: 7 questions at 0.5 need 4 when rounding up or 3 when rounding
            ' down. Failing sets bit 512, plus bit 8 when parentElement has a Parent attribute.
            If blnAttemptableParent AndAlso (percentAttempted > 0) AndAlso (intTotalQuestions > 0) Then
                'if attempted percentage needed to avoid exclusion, check
                Dim intQuestionsRequired As Integer = 0
                Select Case roundDirection
                    Case 0                 'Round up
                        intQuestionsRequired = Convert.ToInt32(Math.Ceiling(Convert.ToDouble(intTotalQuestions) * percentAttempted))
                    Case 1                 'Round Down
                        intQuestionsRequired = Convert.ToInt32(Math.Floor(Convert.ToDouble(intTotalQuestions) * percentAttempted))
                End Select
                If intAttempted < intQuestionsRequired Then
                    pass = False
                    If VELTADORUtility.GetAttributeValue(parentElement, "Parent", "").Length > 0 Then
                        useInReportsIssues = useInReportsIssues Or 8L
                    End If
                    useInReportsIssues = useInReportsIssues Or 512L
                End If
            End If

            ' The MinAttempted rule fails with bit 32 when there are no questions, or when this
            ' subtree has fewer than min(MinAttempted, total) attempts. Exit Function then returns
            ' False, the default result, and skips the later checks and the write-back.
            If intMinTested > 0 Then
                If intTotalQuestions = 0 OrElse intSelfChildAttempted < Math.Min(intMinTested, intTotalQuestions) Then
                    'For the Questions included in score (min tested) not all questions attempted
                    pass = False
                    useInReportsIssues = useInReportsIssues Or 32L
                    Exit Function
                End If
            End If

            ' The minimum-attempted rule applies on an attemptable group with questions, or
            ' wherever the total reaches ofFirstQuestions, which is always the case when
            ' ofFirstQuestions is 0. It fails with bit 256 when the window never closed and
            ' attempts are below min(minimumAttempted, total), or when it closed unsatisfied.
            ' Example: minimumAttempted 3 with only 2 questions, both attempted, passes, since
            ' min(3, 2) is 2.
            If (blnAttemptableParent AndAlso (intTotalQuestions > 0)) OrElse (intTotalQuestions >= ofFirstQuestions) Then
                If (minimumattemptedofchildquestions = False AndAlso intAttempted < Math.Min(minimumAttempted, intTotalQuestions)) OrElse (minimumattemptedofchildquestions AndAlso minimumattemptedofchildquestionssatisfied = False) Then
                    pass = False
                    useInReportsIssues = useInReportsIssues Or 256L
                End If
            End If

        End If

        If pass Then
            ' Only a passing group that sits inside an attemptable scope, without being
            ' attemptable itself, hands its running counts and window state back to the caller.
            If inAttemptableParent AndAlso Not blnAttemptableParent Then
                attempted = intAttempted
                totalquestions = intTotalQuestions
                minimumAttemptedOfFirstQuestionsChecked = minimumattemptedofchildquestions
                minimumAttemptedOfFirstQuestionsSatisfied = minimumattemptedofchildquestionssatisfied

            End If
        End If

        Return pass

    End Function

    ''' <summary>
    ''' The whole-test entry point starts at the result's root group with no attemptable scope,
    ''' skipping off and zeroed counters, so items are counted only beneath groups marked ATT=1. The
    ''' literal counters are discarded; only the pass result and useInReportsIssues reach the
    ''' caller.
    ''' </summary>
    Private Function IsAttempted(minimumAttempted As Integer, ofFirstQuestions As Integer, percentAttempted As Double, roundDirection As Integer, requireAll As Boolean, ByRef useInReportsIssues As Long) As Boolean
        'used by APIP marks, to determine if the test as a whole should be exported
        Return IsAttempted(DirectCast(Me.ResultXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), minimumAttempted, ofFirstQuestions,
           percentAttempted, roundDirection, requireAll, False, False, 0, 0, False, False, useInReportsIssues)

    End Function

#End Region

End Class
