' Finishes, rescores, reopens and repositions a test result held as XML, working on the test
' document (TestXml) and the result document (mobjResultXml/ResultXml) that the rest of Navigator
' shares. ScoreTestAndSetCompleteFlag loads the result and marks it Complete. It then stores group
' and error-analysis results, completes manual items, saves adaptive examinee items and derives
' the UIRF/UIRI reporting attributes, and only then hands everything to the storage object and
' builds a view-only score report. RescoreTest archives and reloads a result, possibly from a
' background save, calls Rescore and then either stores or clears the group and analysis rows.
' GoToSection and ResetClosedResult move the shared current element (mobjCurrentXMLElement) and
' the review-mode fields, set AllowPrevious on the result root, and end with SetUI,
' SetTargetVariables and SetQuestionSeenDate in that order.
Imports System.Globalization
Imports System.Xml
Imports VELTADOR.Storage


Partial Public Class Navigator
#Region " Private Class Level Variables "

#End Region

#Region " Save Methods "

#Region " Use In Reports Logic "

    ''' <summary>
    ''' Sets the use in reports flag and the irregularity flags on the result,
    ''' based on the reporting requirements of the current test.
    ''' </summary>
    Public Sub SetUseInReportsFlag()
        ' intForm is what gets written as UIRF and stays 0 unless a rule below sets it to 1.
        ' intIrregularity is a bit mask written as UIRI, and each failed minimum ORs in its own
        ' bit. When the result is not complete, both are still written, as 0 and 0.
        Dim intForm As Integer = 0
        Dim intIrregularity As Long = 0

        ' The block runs only for a complete result. Otherwise every requirement check is skipped.
        If IsComplete Then
            Dim blnRequirementsExist As Boolean = False
            Dim blnShowIrregularities As Boolean = False
            ' These three flags drive two modes. With ReportRequireAll on, blnIsAttempted starts
            ' True, any failed check clears it, and UIRF becomes 1 at the end only if it survived.
            ' With ReportRequireAll off, any single passing check sets intForm to 1 directly, and
            ' failures only add bits.
            Dim blnIsAttempted As Boolean = True
            ' First check if the group-level requirements have been met
            blnShowIrregularities = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "ReportRequireAll", "0")), CultureInfo.InvariantCulture)
            ' Now check the group-level requirements
            Dim objGroupTestElement As XmlElement
            ' Thresholds and Use flags are always read from rgtParentGroup, while the measured
            ' values (counts, scores, time) come from rgtCurrentGroup.
            Dim rgtParentGroup, rgtCurrentGroup As Report.ReportingGroupType
            ' Matches the root group only when it carries at least one ReportMin attribute.
            ' Without one, all five minimum checks below are skipped and blnRequirementsExist
            ' stays False for now.
            objGroupTestElement = CType(TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent) and (@ReportMinCompleted or @ReportMinRawScore or " & _
                                                                                  "@ReportMinScaledScore or @ReportMinTotalItems or @ReportMinTime)]"),  _
                                        XmlElement)
            If Not (objGroupTestElement Is Nothing) Then
                ' There are group-level requirements
                blnRequirementsExist = True
                rgtParentGroup = Scoring.ReportingGroup("!!!")

                ' A root IW attribute of exactly "1" makes the form's reporting group supply the
                ' measured values. Any other value, or no attribute, compares the parent group
                ' against its own thresholds.
                If VELTADORUtility.GetAttributeValue(mobjTestXml.DocumentElement, _
                        "IW", "0").Equals("1", StringComparison.Ordinal) Then
                    rgtCurrentGroup = Scoring.ReportingGroup(Scoring.GetFormReportingGroupIndex)
                Else
                    rgtCurrentGroup = rgtParentGroup
                End If

                ' Each minimum check passes on equality. For example, ReportMinTotalItems 20 with
                ' TotalScorable 20 passes, while 18 sets bit 64 and, in require-all mode, clears
                ' blnIsAttempted.
                If rgtParentGroup.UseReportMinTotalItems Then
                    If rgtCurrentGroup.TotalScorable >= rgtParentGroup.ReportMinTotalItems Then
                        If Not blnShowIrregularities Then intForm = 1
                    Else
                        ' Bits used in this method: 64 total items, 16 completed, 2 raw score, 4
                        ' scaled score, 128 time and 1024 identical answers. Failing both
                        ' completed and time, for example, gives 16 Or 128 = 144.
                        intIrregularity = intIrregularity Or 64L
                        If blnShowIrregularities Then blnIsAttempted = False
                    End If
                End If

                ' Same pattern for the number of scorable items completed, with bit 16 on failure.
                If rgtParentGroup.UseReportMinCompleted Then
                    If rgtCurrentGroup.TotalScorableCompleted >= rgtParentGroup.ReportMinCompleted Then
                        If Not blnShowIrregularities Then intForm = 1
                    Else
                        intIrregularity = intIrregularity Or 16L
                        If blnShowIrregularities Then blnIsAttempted = False
                    End If
                End If

                ' Same pattern for raw score, with bit 2 on failure.
                If rgtParentGroup.UseReportMinRawScore Then
                    If rgtCurrentGroup.RawScore >= rgtParentGroup.ReportMinRawScore Then
                        If Not blnShowIrregularities Then intForm = 1
                    Else
                        intIrregularity = intIrregularity Or 2L
                        If blnShowIrregularities Then blnIsAttempted = False
                    End If
                End If

                ' Same pattern for scaled score, with bit 4 on failure.
                If rgtParentGroup.UseReportMinScaledScore Then
                    If rgtCurrentGroup.ScaledScore >= rgtParentGroup.ReportMinScaledScore Then
                        If Not blnShowIrregularities Then intForm = 1
                    Else
                        intIrregularity = intIrregularity Or 4L
                        If blnShowIrregularities Then blnIsAttempted = False
                    End If
                End If

                ' Same pattern for the group's visit time against ReportMinTime, with bit 128 on
                ' failure.
                If rgtParentGroup.UseReportMinTime Then
                    If rgtCurrentGroup.VisitTime >= rgtParentGroup.ReportMinTime Then
                        If Not blnShowIrregularities Then intForm = 1
                    Else
                        intIrregularity = intIrregularity Or 128L
                        If blnShowIrregularities Then blnIsAttempted = False
                    End If
                End If
            End If

            ' Now check the alternate requirements
            Dim intAlternateRequirements1, intAlternateRequirements2, intAlternateRequirements4 As Integer
            Dim dblAlternateRequirements3 As Double
            Dim objGroupElement As XmlElement
            ' Alternate requirements count only as pairs. Both 1 and 2, or both 3 and 4, must be
            ' present on the root group, so a lone attribute of a pair does not trigger this
            ' block.
            objGroupElement = CType(TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent) and " & _
                                                                             "((@AlternateRequirements1 and @AlternateRequirements2) or " & _
                                                                             "(@AlternateRequirements3 and @AlternateRequirements4))]"),  _
                                    XmlElement)
            If Not (objGroupElement Is Nothing) Then
                ' There are alternate requirements
                blnRequirementsExist = True
                ' A missing attribute reads as "0", so an absent half of the unused pair is passed
                ' on as zero.
                intAlternateRequirements1 = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupElement, "AlternateRequirements1", "0"))
                intAlternateRequirements2 = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupElement, "AlternateRequirements2", "0"))
                dblAlternateRequirements3 = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupElement, "AlternateRequirements3", "0"))
                intAlternateRequirements4 = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupElement, "AlternateRequirements4", "0"))

                ' The third value is treated as a percentage and turned into a fraction, so 75
                ' becomes 0.75. Zero or negative values are left unchanged.
                If dblAlternateRequirements3 > 0 Then dblAlternateRequirements3 = dblAlternateRequirements3 / 100

                ' IsAttempted decides the outcome and also receives the mode and the current
                ' irregularity mask. In the non-require-all mode a failure here leaves intForm as
                ' the earlier checks set it.
                If IsAttempted(intAlternateRequirements1, intAlternateRequirements2, dblAlternateRequirements3, intAlternateRequirements4, blnShowIrregularities, intIrregularity) Then
                    If Not blnShowIrregularities Then intForm = 1
                ElseIf blnShowIrregularities Then
                    blnIsAttempted = False
                End If
            End If

            ' Check the add'l requirement that all multiple choice item answers match (if multiple choice items exist)
            If blnShowIrregularities AndAlso Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement), "VerifyAnswers", "0")), CultureInfo.InvariantCulture) Then
                ' This verification runs only in require-all mode and only when VerifyAnswers is
                ' 1. Because it sets blnRequirementsExist, the final "no requirements" rule cannot
                ' force UIRF to 1 afterwards.
                Dim objItemResultElement As XmlElement = Nothing
                Dim objItemResultEnumerator As IEnumerator = Nothing
                Dim strItemAnswer As String = String.Empty
                Dim strCurrentAnswer As String = String.Empty
                Dim blnShowScore As Boolean = True

                blnRequirementsExist = True
                ' Candidates are completed items with OT 4 that are not flagged PT, US, Svy or
                ' Tut.
                objItemResultEnumerator = ResultXml.SelectNodes("Result/Props/Item[@OT=4 and @Complete=1 and (not(@PT) or @PT=0) and (not(@US) or @US=0) " & _
                                                                                      "and (not(@Svy) or @Svy=0) and (not(@Tut) or @Tut=0)]").GetEnumerator

                ' The loop stops at the first answer that differs from the first recorded one,
                ' because a single mismatch is enough to keep the score.
                While blnShowScore AndAlso objItemResultEnumerator.MoveNext
                    objItemResultElement = DirectCast(objItemResultEnumerator.Current, XmlElement)

                    ' Only items whose test element reports ItemType MultipleChoice for the
                    ' current language are compared. An item with no such attribute counts as
                    ' MultipleChoice through the default.
                    If VELTADORUtility.GetAttributeValueByLanguageCode(VELTADORUtility.GetTestElement(objItemResultElement, TestXml, True), _
                                                                  "ItemType", Language, "MultipleChoice").Equals("MultipleChoice", StringComparison.Ordinal) Then

                        ' An empty answer never becomes the reference. While strItemAnswer is
                        ' still empty, each later item's answer is taken as the new reference
                        ' instead of being compared.
                        If strItemAnswer.Length = 0 Then
                            strItemAnswer = VELTADORUtility.GetAttributeValue(objItemResultElement, "ans", "")
                        ElseIf String.Compare(strItemAnswer, VELTADORUtility.GetAttributeValue(objItemResultElement, "ans", ""), StringComparison.OrdinalIgnoreCase) <> 0 Then
                            blnShowScore = False
                        End If
                    End If
                End While

                ' Example: three multiple choice answers "C", "c", "C" leave blnShowScore True and
                ' strItemAnswer "C", so UIRF is 0, bit 1024 is added and blnIsAttempted is
                ' cleared. If no multiple choice item had a non-empty answer, nothing changes.
                If blnShowScore AndAlso strItemAnswer.Length > 0 Then
                    ' Identical answers were found on all MC items
                    intForm = 0
                    intIrregularity = intIrregularity Or 1024L
                    blnIsAttempted = False
                End If
            End If

            ' UIRF becomes 1 in two cases: when no requirement of any kind applied, or in
            ' require-all mode when every check passed. The 1024 case cannot reach here, because
            ' it cleared blnIsAttempted.
            If Not blnRequirementsExist OrElse (blnShowIrregularities AndAlso blnIsAttempted) Then
                intForm = 1
            End If
        End If

        ' Both attributes are written on the result root on every call, overwriting any earlier
        ' values.
        VELTADORUtility.SetAttributeValue(ResultXml.DocumentElement, "UIRF", intForm.ToString(CultureInfo.InvariantCulture))
        VELTADORUtility.SetAttributeValue(ResultXml.DocumentElement, "UIRI", intIrregularity.ToString(CultureInfo.InvariantCulture))

    End Sub

    ''' <summary>
    ''' Runs only when the result root's Adaptive attribute is 1. The items passed have OT 4 and are
    ''' not Tut, Svy or US; unlike the answer check above, completion and PT are not filtered.
    ''' </summary>
    Private Sub SaveExamineeItems()

        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "Adaptive", "0")) = 1 Then
            Utility.SaveExamineeItems(StorageObject,
                                      ResultID,
                                      ResultXml.SelectNodes("Result/Props/Item[@OT=4 and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and (not(@US) or @US=0)]"))
        End If

    End Sub

    ''' <summary>
    ''' Build and save a static view only score report for view only test results.
    ''' </summary>
    Private Sub SaveViewOnlyScoreReport()

        ' A report is built only when SSR is "1" and the result holds at least one display item.
        ' Otherwise nothing is saved.
        If VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "SSR", "0").Equals("1", StringComparison.Ordinal) _
                AndAlso ResultXml.DocumentElement.SelectSingleNode("Props/Item[@OT = " & ObjectType.DisplayItem & "]") IsNot Nothing Then

            ' This fallback HTML is saved when no display item can be navigated to, or when the
            ' current page has no items.
            Dim strViewOnlyScoreReport As String = "<html><head></head><body>This test does not have a score report.</body></html>"
            Dim objBuild As New Build
            ' GoToScoreReport and BuildItem change navigation state, so the page, review fields,
            ' current element, test mode, the hide flag and a serialized copy of the result XML
            ' are captured here and restored below.
            Dim objCurrentPage As Page = Me.mobjCurrentPage
            Dim rbmReviewMode As ReviewNavigationModes = Me.mreviewMode
            Dim blnIsReview As Boolean = Me.mblnIsReview
            Dim rtcReviewToCaller As EnumReviewToCaller = Me.mrtcReviewToCaller
            Dim objCurrentXMLElement As XmlElement = Me.mobjCurrentXMLElement
            Dim etmTestMode As EnumTestMode = Me.TestMode
            Dim blnIgnoreHideScoreReport As Boolean = Me.IgnoreHideScoreReport
            Dim strPreviousResultXml As String = Me.mobjResultXml.OuterXml

            ' These three settings must be in place before GoToScoreReport so that it positions on
            ' the display items in read-only review while ignoring any hide-score-report setting.
            Me.IncludeDisplaysWithScoreReport = True
            Me.TestMode = EnumTestMode.etmReadOnlyReview
            Me.IgnoreHideScoreReport = True
            Me.GoToScoreReport(True)

            If Me.mobjCurrentXMLElement Is Nothing Then
                ' No display items were found to show, return the dummy view only report.
            Else
                ' The builder copies this navigator's options and identity, targets PDF output,
                ' bypasses the cache and drops navigation tags and UI. It is given this navigator
                ' as NavigatorObject so it renders the position GoToScoreReport just set.
                With objBuild
                    .UserAgent = Me.UserAgent
                    .StorageObject = Me.StorageObject
                    .Language = Me.Language
                    .IgnoreCache = True
                    .ForPDF = True
                    .QueryOptions = Me.QueryOptions
                    .IgnoreITSProtocolParsing = False
                    .TestOptions = Me.TestOptions
                    .TestOverrides = Me.TestOverrides
                    .CustomOptions = Me.CustomOptions
                    .UIStyle = Me.UIStyle
                    .ContainerVersion = Me.ContainerVersion
                    .ErrorUrl = Me.ErrorUrl
                    .ProgramID = Me.ProgramID
                    .ResultID = Me.ResultID
                    .FormID = Me.FormID
                    .Flags = Flags
                    .ValidationGuid = Me.ValidationGuid
                    .MediaUrlOverride = Me.MediaUrlOverride
                    .IgnoreNavigationTags = True
                    .DisableUIAndZoom = True
                    .NavigatorObject = Me

                    ' Checked if the current page has items and suppress any errors. The error messages may be specific to the view only score report.
                    If Me.CurrentPage.Items IsNot Nothing AndAlso Me.CurrentPage.Items.Count > 0 Then
                        ' The output of BuildItem goes through Utility.SuppressErrors before
                        ' replacing the fallback HTML.
                        strViewOnlyScoreReport = Utility.SuppressErrors(.BuildItem)
                    End If

                    Me.IncludeDisplaysWithScoreReport = False
                End With
            End If

            Me.mobjCurrentPage = objCurrentPage
            Me.mreviewMode = rbmReviewMode
            Me.mblnIsReview = blnIsReview
            Me.mrtcReviewToCaller = rtcReviewToCaller
            Me.mobjCurrentXMLElement = objCurrentXMLElement
            Me.TestMode = etmTestMode
            Me.IgnoreHideScoreReport = blnIgnoreHideScoreReport

            ' LoadXml refills the same XmlDocument from the snapshot, which discards every change
            ' made while positioning on the score report and keeps the existing references to
            ' mobjResultXml valid.
            Me.mobjResultXml.LoadXml(strPreviousResultXml)

            ' The saved text is either the built report or the fallback HTML.
            StorageObject.SaveScoreReport(ResultID, strViewOnlyScoreReport)

        End If

    End Sub

#End Region

#Region " Complete Result "

    ''' <summary>
    ''' Score the result document and mark it complete.
    ''' </summary>
    Public Sub ScoreTestAndSetCompleteFlag(ByVal SetInactiveFlag As Boolean)
        ' Delegates with ForceClose False, which then chains to SetEndOfTestTrue False.
        ScoreTestAndSetCompleteFlag(SetInactiveFlag, False)

    End Sub

    ''' <summary>
    ''' Score the result document and mark it complete.
    ''' </summary>
    Public Sub ScoreTestAndSetCompleteFlag(ByVal SetInactiveFlag As Boolean,
                                           ByVal ForceClose As Boolean)
        ' Delegates with SetEndOfTestTrue False.
        ScoreTestAndSetCompleteFlag(SetInactiveFlag, ForceClose, False)

    End Sub

    ''' <summary>
    ''' Score the result document and mark it complete.
    ''' </summary>
    ''' <param name="SetEndOfTestTrue">Flag to indicate if the EOT flag should be turned on.</param>
    Public Sub ScoreTestAndSetCompleteFlag(ByVal SetInactiveFlag As Boolean, _
                                           ByVal ForceClose As Boolean, _
                                           ByVal SetEndOfTestTrue As Boolean)

        ' The result is loaded before anything is scored, because every later step reads and
        ' writes mobjResultXml.
        Me.InternalLoad()

        ' The IsComplete property is read only for its side effect, and only when it has not
        ' already been checked. The local variable is never used.
        If Not Me.mblnCheckedIsComplete Then
            'This needs to be called in order to set countForms appropriately
            Dim intisComplete As Boolean = Me.IsComplete
        End If
        ' Complete is set to "1" before group results, manual items and reporting flags are
        ' processed, so the document handed to storage carries it.
        VELTADORUtility.SetAttributeValue(Me.mobjResultXml.DocumentElement, "Complete", "1")

        'store group results for regular grouping and error analysis grouping
        Me.StoreGroupResults()
        Me.StoreErrorAnalysisResults()

        ' Manual items are completed starting from the root group of the result.
        Me.CompleteManualItems(CType(Me.mobjResultXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement))

        'If the result is from an adaptive test, save examinee items here.
        Me.SaveExamineeItems()

        'Set the use in reports flag.
        Me.SetUseInReportsFlag()

        Dim strCurrentNavigation As String = CurrentNavigation
        Dim blnShowResults As Boolean = True
        Dim strPostResultMessage As String = ""
        Dim objUpdatedTestXml As XmlDocument = Nothing
        Dim bytFilteredContentData As Byte() = Nothing
        ' Bit test on TestOptions. The IRT values below stay at Decimal zero for non-adaptive
        ' tests.
        Dim blnIsAdaptive As Boolean = (Me.TestOptions And CLng(TestOps.isAdaptive)) = CLng(TestOps.isAdaptive)
        Dim sngIRTScore, sngIRTStdErr As Decimal

        If blnIsAdaptive Then
            ' For adaptive tests, the form reporting group's RawScore and PercentScore are passed
            ' on as the IRT score and standard error.
            With Me.Scoring.ReportingGroupForm
                sngIRTScore = .RawScore
                sngIRTStdErr = .PercentScore
            End With
        End If

        ' Results are shown unless the current page has skipped items. With no current page,
        ' blnShowResults stays True.
        If Me.CurrentPage IsNot Nothing Then
            blnShowResults = Not Me.CurrentPage.SkippedItemsExist
        End If

        ' strCurrentNavigation was captured before this call, so storage receives the navigation
        ' value as it was before SetNavigateToValue ran.
        Me.SetNavigateToValue()

        ' The updated test XML and reporting group data are sent only when UpdateDynamicTestXml is
        ' set; otherwise both go as Nothing. The flag is cleared after the storage call.
        If Me.UpdateDynamicTestXml Then
            objUpdatedTestXml = Me.TestXml
            bytFilteredContentData = Me.Scoring.GetReportingGroupData
        End If

        Dim intTotalItems, intTotalCompleted, intTotalMissing As Integer
        ' Fills the total, completed and missing counts that are passed as the last three
        ' arguments of CompleteResult.
        Me.GetFormStatistics(intTotalItems, intTotalCompleted, intTotalMissing)
        Me.mobjStorage.CompleteResult(Me.mlngResultID,
                                      Me.mobjResultXml,
                                      SetInactiveFlag,
                                      Me.ValidationGuid,
                                      ForceClose,
                                      strPostResultMessage,
                                      strCurrentNavigation,
                                      blnShowResults,
                                      objUpdatedTestXml,
                                      bytFilteredContentData,
                                      Me.mstrAnswers,
                                      Me.NavigationTime,
                                      Me.mlngSecondsQuestion,
                                      Me.mlngSecondsTest,
                                      SetEndOfTestTrue,
                                      blnIsAdaptive,
                                      sngIRTScore,
                                      sngIRTStdErr,
                                      Me.ExternalScoring,
                                      Me.TriggeredIrregularityId,
                                      intTotalItems, intTotalCompleted, intTotalMissing)

        Me.UpdateDynamicTestXml = False


        Dim strCustomCompleteStoredProcedure As String = Me.CompleteStoredProcedure
        ' An optional custom stored procedure runs after the result is completed in storage and
        ' receives only the ResultID.
        If Not String.IsNullOrEmpty(strCustomCompleteStoredProcedure) Then

            Me.mobjStorage.CustomStoredProcedure(strCustomCompleteStoredProcedure, Me.ResultID)

        End If

        ' The view-only report is built last, after completion has been stored, and it restores
        ' navigation state when done.
        Me.SaveViewOnlyScoreReport()

    End Sub

#End Region

#End Region

#Region " Rescore "

    ''' <summary>
    ''' On the first rescore, RescoreResultID is 0 and the result is archived and reloaded before
    ''' Rescore runs. Afterwards, saveStatus decides how much is stored: SaveAll stores group and
    ''' error-analysis rows, other statuses except SaveNone store group rows only, and a failed
    ''' rescore clears them.
    ''' </summary>
    Public Sub RescoreTest(Optional ByVal forceCompletion As Boolean = False, _
                           Optional ByVal preserveStatus As Boolean = True, _
                           Optional ByVal copyScoresByItemTypeList As String = "HTMLSimulation,Essay,EssaySelect", _
                           Optional saveStatus As RescoreSaveStatus = RescoreSaveStatus.SaveAll, _
                           Optional ByVal mappingXml As XmlDocument = Nothing)

        ' blnResultOK stays True when no archive is attempted, so with a status other than SaveAll
        ' the rescore always proceeds.
        Dim blnResultOK As Boolean = True
        ' If the result is being rescored for the first time,
        ' archive the result.
        If Me.mobjStorage.RescoreResultID = 0 Then
            ' Only a first rescore with SaveAll archives, and the archive call's result decides
            ' whether anything below runs.
            If saveStatus = RescoreSaveStatus.SaveAll Then
                ' Check to see if the result is still open (meaning it passed the rescore conditions)
                ' and save the result XML and score report.
                blnResultOK = Me.StorageObject.ArchiveResult(Me.ResultID, 0, "Rescore Result", False)
            End If
        Else
            blnResultOK = True
        End If

        ' If the result is still open, save the items and response history.
        If blnResultOK Then
            ' Delete any prior background saves so that the latest state of the response history and result XML (minus
            ' the group summaries and analysis) can be used for the rescore.
            If saveStatus = RescoreSaveStatus.SaveAll Then
                Try
                    ' Don't remove the background save until all results have been rescored successfully
                    ' Attempt a background load to get the latest response history and result XML (in case of
                    ' a crash in the original result processing).  If background save doesn't exist or isn't newer
                    ' than the archive version, no exception will be thrown and no changes will be made to the result.
                    Me.CheckBackgroundSave = True
                    Me.InternalLoad()
                Catch
                    ' Background save was older than or the same as the archive table, so just reload the archive version
                    Me.StorageObject.RemoveBackgroundSave(Me.ResultID)
                    ' State is reset before the second load so it reads the archived result
                    ' cleanly, with the background check turned off.
                    Me.InitializeAfterResultIDChange()
                    Me.CheckBackgroundSave = False
                    Me.InternalLoad()
                End Try
            Else
                ' Statuses other than SaveAll never consult the background save.
                Me.CheckBackgroundSave = False
                Me.InternalLoad()
            End If

            If Me.Rescore(forceCompletion, preserveStatus, copyScoresByItemTypeList, saveStatus, mappingXml) Then
                ' Group and analysis rows are written only on a first rescore (RescoreResultID 0).
                ' SaveNone writes nothing, and only SaveAll adds error analysis.
                If Me.mobjStorage.RescoreResultID = 0 Then
                    If saveStatus <> RescoreSaveStatus.SaveNone Then
                        ' Insert the new result group and error analysis information
                        Me.StoreGroupResults()
                    End If
                    If saveStatus = RescoreSaveStatus.SaveAll Then
                        ' Insert the new diagnostic (error analysis) information
                        Me.StoreErrorAnalysisResults()
                    End If
                End If
            Else
                ' If the rescore failed, delete all new calculations.
                If Me.mobjStorage.RescoreResultID = 0 AndAlso saveStatus <> RescoreSaveStatus.SaveNone Then
                    Me.RemoveResultGroupsAndAnalysis()
                End If
            End If
            ' The background save is removed here only when the load path above left background
            ' checking on. The Catch path has already removed it and turned the check off.
            If Me.mobjStorage.RescoreResultID = 0 AndAlso Me.mblnCheckBackgroundSave Then
                ' Delete the background save (because the rescore may have made changes to the response history and result XML
                ' that may be different in structure than the version in the background save).
                Me.StorageObject.RemoveBackgroundSave(Me.ResultID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Used after a failed rescore and after a closed result is reset, both of which must not leave
    ''' stale group scores or diagnostics behind.
    ''' </summary>
    Private Sub RemoveResultGroupsAndAnalysis()

        ' Remove the group-based scores and error analysis rows from the result and database (if applicable)
        StorageObject.ClearResultGroupsAndDiagnostics(mlngResultID)

    End Sub


#End Region

#Region  " Command Buttons "

    Public Sub GoToSection(ByVal SectionName As String)
        ' Candidate sections are section groups in the test XML whose Name equals SectionName, in
        ' document order.
        Dim objAllNodes As IEnumerator = Me.TestXml.DocumentElement.SelectNodes("Props/Group[@Name = '" & SectionName & "' and @OT=" & CType(ObjectType.Section, Integer).ToString(CultureInfo.InvariantCulture) & "]").GetEnumerator
        Dim objNextSection As XmlElement = Nothing
        Dim objOriginalElement As XmlElement = mobjCurrentXMLElement
        Dim objOriginalResultElement As XmlElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, mobjResultXml, True)
        Dim strOriginalUI As String = String.Empty
        Dim strOriginalPassage As String = String.Empty
        Dim strOriginalFrame As String = String.Empty
        ' The current UI, frame and passage are captured first and become the previous values only
        ' if a target question is found. A missing UIName falls back to the default interface
        ' path.
        If Not (objOriginalElement Is Nothing) Then
            strOriginalUI = VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "UIName", "")
            If strOriginalUI.Length = 0 Then
                strOriginalUI = "DefaultUserInterface\DefaultUserInterface"
            End If
            ' In review mode the frame and passage stay empty.
            If Not Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "IsReview", "False")) Then
                ' For an Item, URID and PassageURID are inherited from its parent's result
                ' element; for anything else, from the element itself. Backslashes become forward
                ' slashes.
                If objOriginalElement.Name.Equals("Item", StringComparison.Ordinal) Then
                    strOriginalFrame = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objOriginalResultElement), "URID").Replace("\"c, "/"c)
                Else
                    strOriginalFrame = VELTADORUtility.GetInheritedAttribute(objOriginalResultElement, "URID").Replace("\"c, "/"c)
                End If
                If objOriginalElement.Name.Equals("Item", StringComparison.Ordinal) Then
                    strOriginalPassage = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objOriginalResultElement), "PassageURID").Replace("\"c, "/"c)
                Else
                    strOriginalPassage = VELTADORUtility.GetInheritedAttribute(objOriginalResultElement, "PassageURID").Replace("\"c, "/"c)
                End If
            End If
        Else
            strOriginalUI = ""
            strOriginalFrame = ""
            strOriginalPassage = ""
        End If
        ' The first matching section that also has a result element wins.
        While objAllNodes.MoveNext
            Dim objCurrentSectionTestElement As XmlElement = CType(objAllNodes.Current, XmlElement)
            If Not objCurrentSectionTestElement Is Nothing Then
                objNextSection = VELTADORUtility.GetResultElement(objCurrentSectionTestElement, Me.ResultXml, True)
                If Not objNextSection Is Nothing Then
                    Exit While
                End If
            End If
        End While
        Dim objNextFirstQuestion As XmlElement = Me.MoveToStart(objNextSection)
        Dim objResultRoot As XmlElement = Me.ResultXml.DocumentElement
        If Not (objNextFirstQuestion Is Nothing) Then
            mstrPreviousUI = strOriginalUI
            mstrPreviousFrame = strOriginalFrame
            mstrPreviousPassage = strOriginalPassage

            ' When the first question sits in a parent whose GFD equals Format.Group, navigation
            ' targets that parent. When it equals Format.Display, navigation targets the
            ' grandparent.
            If objNextFirstQuestion.Name.Equals("Item", StringComparison.Ordinal) Then
                Dim objParentNode As XmlElement = VELTADORUtility.GetParentElement(objNextFirstQuestion)
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objParentNode, "GFD", "0")) = CType(Format.Group, Integer) Then
                    objNextFirstQuestion = objParentNode
                ElseIf Convert.ToInt32(VELTADORUtility.GetAttributeValue(objParentNode, "GFD", "0")) = CType(Format.Display, Integer) Then
                    objNextFirstQuestion = VELTADORUtility.GetParentElement(objParentNode)
                End If
            End If
            If Not (objNextFirstQuestion Is Nothing) Then
                Me.RemoveAllCurrentNodes()
                ' Review state is re-read from the result root. Review mode is then dropped when
                ' the target's review element is not the same object as the original element's.
                Me.mblnIsReview = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultRoot, "IsReview", "False"))
                Me.mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "RTC", "0")), EnumReviewToCaller)
                mreviewMode = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultRoot, "ReviewMode", "0")), ReviewNavigationModes)
                If mreviewMode <> ReviewNavigationModes.reviewNone Then
                    If Not (GetReviewElement(objNextFirstQuestion) Is GetReviewElement(objOriginalElement)) Then
                        Me.UnsetReviewMode()
                    End If
                End If
            End If
            ' A result in review is taken fully out of review: both the fields and the root
            ' attributes are reset, including Caller, LNI, RTC, RR, RD and CPRI.
            If Convert.ToBoolean([objResultRoot].GetAttribute("IsReview")) Then
                Me.mblnIsReview = False
                Me.mrtcReviewToCaller = EnumReviewToCaller.Normal
                mreviewMode = ReviewNavigationModes.reviewNone
                mblnCompareReportingGroups = False
                mblnCompareItemList = False
                [objResultRoot].SetAttribute("IsReview", "False")
                [objResultRoot].SetAttribute("ReviewMode", Convert.ToString(CType(mreviewMode, Integer)))
                [objResultRoot].SetAttribute("Caller", "")
                [objResultRoot].SetAttribute("LNI", "")
                [objResultRoot].SetAttribute("RTC", "0")
                [objResultRoot].SetAttribute("RR", "")
                [objResultRoot].SetAttribute("RD", "")
                [objResultRoot].SetAttribute("CPRI", "")
            End If
        End If

        ' From here on mobjCurrentXMLElement is the test element matching the target result
        ' element.
        Me.mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objNextFirstQuestion, Me.TestXml, True)

        ' Remove all groups from the current nodes collection if they were skipped (prior to the current group).
        Me.CheckCriticalSectionFailure(objOriginalElement, Me.mobjCurrentXMLElement)

        ' Remove any "complete manual" groups that were skipped
        Me.CheckCompleteManualItems(objOriginalElement, Me.mobjCurrentXMLElement)

        ' AllowPrevious is "False" when there is no current element or no previous one. Otherwise
        ' it copies the element's AP (default "True") outside review mode and is always "True" in
        ' review.
        If Not Me.mobjCurrentXMLElement Is Nothing Then
            Me.SetCommentMode()
            Me.SetCurrentElementToParent(VELTADORUtility.GetParentElement(objNextFirstQuestion), objNextFirstQuestion)
            Me.SetTestCurrent(objNextFirstQuestion)
            If Not (Me.MovePrevious(objNextFirstQuestion, True, False) Is Nothing) Then
                If mreviewMode = ReviewNavigationModes.reviewNone Then
                    [objResultRoot].SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(Me.mobjCurrentXMLElement, "AP", "True"))
                Else
                    [objResultRoot].SetAttribute("AllowPrevious", "True")
                End If
            Else
                [objResultRoot].SetAttribute("AllowPrevious", "False")
            End If
        Else
            [objResultRoot].SetAttribute("AllowPrevious", "False")
        End If

        ' These three calls end every reposition here, as they do in ResetClosedResult.
        Me.SetUI()
        Me.SetTargetVariables()
        Me.SetQuestionSeenDate()
    End Sub

    Public Function ResetClosedResult() As Boolean

        Me.InternalLoad()

        ' Returns False without changes, apart from the load, when the result is neither complete
        ' nor session complete.
        If (Not IsComplete) AndAlso (Not SessionComplete) Then
            Return False
        End If

        mblnSessionComplete = False
        Me.UncompleteTest()

        ' Previous frame and passage are cleared so the reopened result has no stale prior layout.
        mstrPreviousFrame = ""
        mstrPreviousPassage = ""

        RemoveAllCurrentNodes()

        Dim redResultRoot As XmlElement = ResultXml.DocumentElement


        ' ronly flags are removed from every Props child only while the
        ' ResetClosedResultClearsReadOnly bit is clear in TestOverrides. With the bit set, they
        ' stay.
        If (TestOverrides And CLng(TestOverrideValues.ResetClosedResultClearsReadOnly)) = 0 Then
            Dim nlReadOnlyElements As XmlNodeList = redResultRoot.SelectNodes("Props/*[@ronly='True']")
            For Each elReadOnlyElement As XmlElement In nlReadOnlyElements
                elReadOnlyElement.RemoveAttribute("ronly")
            Next
        End If


        ' Picks the last visited, non-tutorial, non-survey OT 4 item in document order as the
        ' anchor for where to resume.
        Dim objCurrentElement As XmlElement = DirectCast(redResultRoot.SelectSingleNode("(Props/Item[(@Visits and @Visits != 0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and @OT=4])[position()=last()]"), XmlElement)

        If (Not objCurrentElement Is Nothing) Then
            ' The resume point is the first incomplete item in the anchor's section, falling back
            ' to the section's first item of any status.
            Dim strParentKey As String = VELTADORUtility.GetAttributeFromInheritedObjectType(objCurrentElement, "Key", ObjectType.Section)
            objCurrentElement = Nothing

            If (Not String.IsNullOrEmpty(strParentKey)) Then
                objCurrentElement = VELTADORUtility.GetFirstChildElementsMatchingQuery(DirectCast(redResultRoot.SelectSingleNode("Props/Group[@Key=""" & strParentKey & """]"), XmlElement), "Result/Props/Item[@Parent='%parent%' and (not(@Complete) or @Complete=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and @OT=4]")
                If (objCurrentElement Is Nothing) Then
                    objCurrentElement = VELTADORUtility.GetFirstChildElementsMatchingQuery(DirectCast(redResultRoot.SelectSingleNode("Props/Group[@Key=""" & strParentKey & """]"), XmlElement), "Result/Props/Item[@Parent='%parent%' and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and @OT=4]")
                End If
            End If
        End If

        ' With no visited item, or no match in its section, the first question of the root group
        ' is used.
        If (objCurrentElement Is Nothing) Then objCurrentElement = Me.MoveToFirstQuestion(DirectCast(redResultRoot.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement))
        objCurrentElement = Me.GoToElement(objCurrentElement)


        ' Review mode is dropped only when a resume element was found and the root is in review.
        If (Not objCurrentElement Is Nothing) AndAlso _
            Convert.ToBoolean(redResultRoot.GetAttribute("IsReview")) Then

            Me.UnsetReviewMode()

        End If

        Me.mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objCurrentElement, Me.TestXml, True)

        If Not Me.mobjCurrentXMLElement Is Nothing Then
            Me.SetCommentMode()
            If Not (Me.MovePrevious(objCurrentElement, True, False) Is Nothing) Then
                If mreviewMode = ReviewNavigationModes.reviewNone Then
                    redResultRoot.SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(Me.mobjCurrentXMLElement, "AP", "True"))
                Else
                    redResultRoot.SetAttribute("AllowPrevious", "True")
                End If
            Else
                redResultRoot.SetAttribute("AllowPrevious", "False")
            End If
        Else
            redResultRoot.SetAttribute("AllowPrevious", "False")
        End If

        Me.SetUI()
        Me.SetTargetVariables()
        Me.SetQuestionSeenDate()
        ' The reset flag is set before Save so that this save is recorded as a reset.
        Me.mblnResetResult = True

        Me.Save("Reset Closed Result", False, 99, "", True, False, True, Nothing, "", False)

        ' Group and analysis rows are cleared after the save, because the reopened result will be
        ' scored again when it completes.
        RemoveResultGroupsAndAnalysis()

        Return True

    End Function

    Private Function NewRescore(ByVal forceCompletion As Boolean, _
                                ByVal preserveStatus As Boolean, _
                                ByVal copyScoresByItemTypeList As String) As Boolean

    End Function

    ''' <summary>
    ''' Recursively removes any groups those do not contain any item elements.
    ''' Also removes any nested child groups those do not contain any item
    ''' elements.
    ''' </summary>
    ''' <param name="propsElement">Parent Props element that contains all groups and items.</param>
    ''' <param name="group">Group element to analyze.</param>
    ''' <returns>True if the group is empty.</returns>
    Private Function RemoveEmptyGroups(propsElement As XmlElement, group As XmlElement) As Boolean
        ' Works depth first. A group is empty only if no Item names its Key as Parent and every
        ' child group is itself empty. Example: group A has no items and child B has two, so B is
        ' kept and A returns False. If B had no items either, B would be removed and A would
        ' return True, leaving A's removal to the caller.
        Dim key As String = VELTADORUtility.GetAttributeValue(group, "Key", String.Empty)
        ' Look for items that belong to this group (children)
        Dim isEmptyGroup As Boolean = (propsElement.SelectNodes("Item[@Parent='" & key & "']").Count = 0)
        ' Empty children are collected during the loop and removed afterwards, so the node list
        ' being iterated does not change while it is read.
        Dim emptyGroups As New ArrayList
        ' Look for child groups
        For Each groupElement As XmlElement In propsElement.SelectNodes("Group[@Parent='" & key & "']")
            ' If the child group is empty, include it in the list to remove
            ' Also, look for any children of the child group
            If RemoveEmptyGroups(propsElement, groupElement) Then
                emptyGroups.Add(groupElement)
            Else
                isEmptyGroup = False
            End If
        Next
        For Each emptyGroup As XmlElement In emptyGroups
            propsElement.RemoveChild(emptyGroup)
        Next
        Return isEmptyGroup

    End Function

#End Region

End Class
