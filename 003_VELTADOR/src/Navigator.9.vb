' Builds the result state for one attempt at a test. Setup merges forced and test-level delivery
' options into a DeliveryOptions object, generates the result XML from the test, and writes many
' delivery settings into that XML. It then creates the stored result record. Many option values go
' back to the caller through ByRef parameters, and the language, form, flags and tool masks are
' also kept on the instance. Setup expects the test XML, storage and forced options to be set
' before it runs, and it leaves mobjResultXml, mstrAnswers and mlngResultID for later navigation.
' The Friend helpers at the end reset the last-loaded result ID or move the current element,
' either directly or by item name.
Imports VELTADOR.Storage
Imports System.Globalization
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports System.Configuration
Imports BRIDATOR.Utilities
Imports FACETS

Partial Public Class Navigator

#Region "Private Variables"

#End Region

#Region "Public Functions"

    ''' <param name="candidateDetailId">CandidateDetailId related to candidate and registration (if additional registration were allowed)</param>
    Public Function Setup(ByVal objXMLInformation As XPathNavigator,
                      ByVal strXMLInformation As String,
                      ByVal objXPathTest As XPathNavigator,
                      Optional ByVal lngResultID As Long = 0,
                      Optional ByRef lngCandidateID As Long = 0,
                      Optional ByRef strLanguage As String = "ENU",
                      Optional ByRef lngFormID As Long = 0,
                      Optional ByRef lngRegistrationID As Long = 0,
                      Optional ByRef lngRegistrationTestID As Long = 0,
                      Optional ByRef lngAppointmentID As Long = 0,
                      Optional ByRef lngCenterUserID As Long = 0,
                      Optional ByRef blnDemoResult As Boolean = False,
                      Optional ByRef blnScoreReport As Boolean = False,
                      Optional ByRef blnCreateResult As Boolean = True,
                      Optional ByRef lngOrderProductID As Long = 0,
                      Optional ByRef blnCustom As Boolean = False,
                      Optional ByRef lngInstitutionID As Long = 0,
                      Optional ByRef lngOptions As Long = 0,
                      Optional ByRef lngOverrides As Long = 0,
                      Optional ByRef dblTimeFactor As Double = 0,
                      Optional ByRef dblBreakFactor As Double = 0,
                      Optional ByRef lngUserID As Long = 0,
                      Optional ByRef lngCohortID As Long = 0,
                      Optional ByRef strVELTADORVersion As String = "", Optional ByRef strAgentString As String = "",
                      Optional ByRef intStartErrorCode As Integer = 0,
                      Optional ByRef intDriverId As Long = 0,
                      Optional ByRef lngEventId As Long = 0,
                      Optional ByRef lngEventCandidateProductId As Long = 0,
                      Optional ByRef lngConfigurableTools As Long = 0,
                      Optional ByRef lngEnabledTools As Long = 0,
                      Optional ByRef lngFlags As Long = 0,
                      Optional ByRef strExternalCenterId As String = "",
                      Optional ByRef strExternalRegistrationId As String = "",
                      Optional ByRef lngResultMethodId As Long = 0,
                      Optional ByRef lngDeliveryModelId As Long = 0,
                      Optional ByRef intFormSetActive As Integer = 0,
                      Optional ByRef intFormSetNumber As Integer = 0,
                      Optional ByVal blnProgramAllowsSolutions As Boolean = False,
                      Optional ByVal strCompleteStoredProcedure As String = "",
                      Optional ByVal mappingXml As Xml.XmlDocument = Nothing,
                      Optional ByRef candidateDetailId As Long = 0,
                      Optional ByVal ignoreInitializeResultAnswers As Boolean = False) As Long

        ' will hold the delivery options
        Dim objDeliveryOptions As DeliveryOptions = Nothing

        ' get the delivery options
        objDeliveryOptions = New DeliveryOptions(mlngForcedTestOptions Or Convert.ToInt64(GetAttributeValue(mobjTestXml.DocumentElement, "DeliveryOptions", "0")),
                                                 mlngForcedTestOverrides Or Convert.ToInt64(GetAttributeValue(mobjTestXml.DocumentElement, "DeliveryOverrides", "0")))

        ' initialize
        mintPostedSaveCounter = 1
        ' Both save counters restart at 1 for every Setup call, so a new or reloaded result begins
        ' its save numbering fresh.
        mintDatabaseSaveCounter = 1
        ' lngFlags is rebuilt from scratch as a bit set below: 1 for review print, 2 for
        ' highlighting disabled, 4 for notepads disabled. Any value the caller passed in is
        ' discarded.
        lngFlags = 0

        ' if we have not been passed in an VELTADOR Version.
        If String.IsNullOrEmpty(strVELTADORVersion) Then
            ' The version string is filled only when the caller left it empty; it is passed on to
            ' CreateResultRecord.
            strVELTADORVersion = VELTADORVersion
        End If

        ' pass the delivery options xml
        objDeliveryOptions.DeliveryOptionsXML = objXMLInformation

        ' do we have a urid to decide upon
        ' setup u/r/ids
        Dim URID As String = objDeliveryOptions.URID
        Dim strVersionID As String = Nothing
        Dim chrVersionStatus As Short = Nothing
        Dim strTestID As String = Nothing

        Dim strCSPUrid As String = ""
        ' SplitURID fills the test ID, version status, version ID and CSP part through its ByRef
        ' arguments. Only URID itself is used later in this method.
        VELTADORUtility.SplitURID(URID, strTestID, chrVersionStatus, strVersionID, strCSPUrid)

        ' create a new XML Document
        mobjResultXml = New Xml.XmlDocument()

        ' Language must be supported by the test
        strLanguage = objDeliveryOptions.Language
        ' When the delivery options name no language, the first entry of the test's
        ' comma-separated LanguagesSupported list is used. For example, "FRA,ENU" gives "FRA". The
        ' chosen value goes back to the caller through strLanguage.
        If String.IsNullOrEmpty(strLanguage) Then
            ' "ENU" is the default only when the attribute is absent. An attribute that is present
            ' but empty yields an empty first entry.
            Dim arLanguages As String() = GetAttributeValue(mobjTestXml.DocumentElement, "LanguagesSupported", "ENU").Split(",".ToCharArray)
            If arLanguages.Length > 0 Then
                strLanguage = arLanguages(0)
            Else
                strLanguage = "ENU"
            End If
        End If

        ' if we're doing proctored start list, the mstrLanguage will be "" and we will get an error.
        If mstrLanguage <> strLanguage Then
            ' The Language property is assigned only when the value differs from the stored field,
            ' so the switch runs once per change and not on every Setup.
            Me.Language = strLanguage
        End If

        ' will hold our excluded items
        Dim strExcludedItems As String = Nothing
        Dim strPoolSettings As String = Nothing
        Dim blnDisableRandom As Boolean = Nothing
        Dim blnShowAllItems As Boolean = Nothing
        Dim strTimingSettings As String = Nothing
        Dim intNumBreaks As Integer

        ' now get the information for XML creation
        strExcludedItems = objDeliveryOptions.ExcludedItems
        blnDisableRandom = objDeliveryOptions.DisableRandom
        blnShowAllItems = objDeliveryOptions.ShowAllItems
        dblTimeFactor = objDeliveryOptions.TimeFactor
        strTimingSettings = objDeliveryOptions.TimeMinutes
        dblBreakFactor = objDeliveryOptions.BreakFactor
        intNumBreaks = objDeliveryOptions.NumBreaks
        lngOptions = objDeliveryOptions.Options
        ' The test's DeliveryOverrides attribute is ORed in again on top of the options object's
        ' overrides, so no override bit set on the test can be lost here.
        lngOverrides = objDeliveryOptions.DeliveryOverrides Or Convert.ToInt64(GetAttributeValue(mobjTestXml.DocumentElement, "DeliveryOverrides", "0"))
        intFormSetActive = objDeliveryOptions.FormSetActive
        intFormSetNumber = objDeliveryOptions.FormSetNumber

        ' The candidate IDs are taken from the delivery options before CreateResultXml, because
        ' that call receives lngCandidateID.
        lngCandidateID = objDeliveryOptions.CandidateID
        candidateDetailId = objDeliveryOptions.CandidateDetailID

        ' create the xml for the result form
        CreateResultXml(objXPathTest, mobjResultXml, mobjStorage, URID, strLanguage, strExcludedItems, _
                        dblTimeFactor, dblBreakFactor, blnDisableRandom, objDeliveryOptions.Aliases, _
                        lngOptions, lngCandidateID, lngOverrides, FormID,
                        objDeliveryOptions.EventID, mappingXml, 0, 0, objDeliveryOptions.TimingDefaults)
        ' The options object must hold the result document before any SetDeliveryOptionIntoResult
        ' call below, since every one of those calls writes into this document.
        objDeliveryOptions.ResultXML = mobjResultXml

        ' A DTX value of "1" on the generated result marks a dynamic test. The test document is
        ' then rebuilt as a deep import of its root into a new XmlDocument, and
        ' UpdateDynamicTestXml makes CreateResultRecord store that test XML.
        If VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "DTX", "") = "1" Then
            UpdateDynamicTestXml = True
            Dim obj As New Xml.XmlDocument()
            obj.AppendChild(obj.ImportNode(TestXml.DocumentElement, True))
            mobjTestXml = obj
        End If

        ' A time factor of exactly 0 means the attempt is untimed. Any other value, such as 1.5,
        ' writes Timing="True" and TF="1.5".
        Select Case dblTimeFactor
            Case 0
                objDeliveryOptions.SetDeliveryOptionIntoResult("Timing", "False")
            Case Else
                objDeliveryOptions.SetDeliveryOptionIntoResult("Timing", "True")
                objDeliveryOptions.SetDeliveryOptionIntoResult("TF", dblTimeFactor.ToString)
        End Select

        ' NB is written only when there is at least one break, while DOptn and DOvrd are always
        ' written.
        If intNumBreaks > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("NB", intNumBreaks.ToString)
        End If
        objDeliveryOptions.SetDeliveryOptionIntoResult("DOptn", Convert.ToString(lngOptions))
        If blnShowAllItems Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SAI", "1")
        End If
        objDeliveryOptions.SetDeliveryOptionIntoResult("DOvrd", Convert.ToString(lngOverrides))
        objDeliveryOptions.SetDeliveryOptionIntoResult("TD", objDeliveryOptions.TimingDefaults)
        objDeliveryOptions.SetDeliveryOptionIntoResult("AllowDiagnostics", objDeliveryOptions.AllowErrorAnalysis)
        objDeliveryOptions.SetDeliveryOptionIntoResult("Cur", "")
        objDeliveryOptions.SetDeliveryOptionIntoResult("UIType", "")
        objDeliveryOptions.SetDeliveryOptionIntoResult("UIName", "")
        objDeliveryOptions.SetDeliveryOptionIntoResult("RGFI", "")
        ' The candidate, candidate detail and language values written here are the ones resolved
        ' earlier in Setup, not the raw parameters the caller passed in.
        objDeliveryOptions.SetDeliveryOptionIntoResult("CID", lngCandidateID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("CDID", candidateDetailId.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("SL", strLanguage)
        ' Save the skip custom questions flag into the result.  Like Nav, we always init the value.
        objDeliveryOptions.SetDeliveryOptionIntoResult("SCQ", Convert.ToString(objDeliveryOptions.SkipCustomQuestions))
        objDeliveryOptions.SetDeliveryOptionIntoResult("ScoreDialog", Convert.ToString(objDeliveryOptions.ScoreDialog))
        objDeliveryOptions.SetDeliveryOptionIntoResult("ContinuousPlay", Convert.ToString(objDeliveryOptions.ContinuousPlay))
        objDeliveryOptions.SetDeliveryOptionIntoResult("EVS", Convert.ToString(objDeliveryOptions.EnableViewSource))
        objDeliveryOptions.SetDeliveryOptionIntoResult("ER", Convert.ToString(objDeliveryOptions.EnableRubies))
        objDeliveryOptions.SetDeliveryOptionIntoResult("EIT", Convert.ToString(objDeliveryOptions.EnableItemTooltips))
        objDeliveryOptions.SetDeliveryOptionIntoResult("EID", Convert.ToString(objDeliveryOptions.EventID))
        objDeliveryOptions.SetDeliveryOptionIntoResult("IID", Convert.ToString(objDeliveryOptions.IrregularityID))

        ' Curriculum guide, grade-level count and testing grade are written only when nonzero, so
        ' a 0 leaves the setting absent instead of storing "0".
        Dim lngCurriculumAlignmentGuideID As Long = objDeliveryOptions.CurriculumAlignmentGuideID
        If lngCurriculumAlignmentGuideID <> 0L Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("CAGID", Convert.ToString(lngCurriculumAlignmentGuideID))
        End If

        Dim intNumberGradeLevels As Integer = objDeliveryOptions.NumberGradeLevels
        If intNumberGradeLevels <> 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("NGL", Convert.ToString(intNumberGradeLevels))
        End If

        Dim intTestingGrade As Integer = objDeliveryOptions.TestingGrade
        If intTestingGrade <> 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("TG", Convert.ToString(intTestingGrade))
        End If

        Dim strLearningContentURL As String = objDeliveryOptions.LearningContentURL
        If Not String.IsNullOrEmpty(strLearningContentURL) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("LCURL", strLearningContentURL)
        End If

        ' Retry count and score are always written, even when 0.
        Dim intRetryCount As Integer = objDeliveryOptions.RetryCount
        Dim intRetryScore As Integer = objDeliveryOptions.RetryScore
        objDeliveryOptions.SetDeliveryOptionIntoResult("RC", Convert.ToString(intRetryCount))
        objDeliveryOptions.SetDeliveryOptionIntoResult("RS", Convert.ToString(intRetryScore))

        ' A starting ability seeds both the starting ability (StAbil) and the current ability
        ' (CurAbil), so the first ability read matches the starting one.
        Dim dblStartingAbility As Decimal? = objDeliveryOptions.StartingAbility
        If dblStartingAbility.HasValue Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("StAbil", Convert.ToString(dblStartingAbility))
            objDeliveryOptions.SetDeliveryOptionIntoResult("CurAbil", Convert.ToString(dblStartingAbility))
        End If

        If Not String.IsNullOrEmpty(objDeliveryOptions.ReplacementUI) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("DORUI", objDeliveryOptions.ReplacementUI)
        End If

        If objDeliveryOptions.ProgramSiteID > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("PSID", objDeliveryOptions.ProgramSiteID.ToString())
        End If

        Dim strSimulationID As String = objDeliveryOptions.SimulationID
        If Not String.IsNullOrEmpty(strSimulationID) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SID", strSimulationID)
        End If

        Dim lngActiveSessionID As Long = objDeliveryOptions.ActiveSessionID
        If lngActiveSessionID > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("ASID", lngActiveSessionID.ToString())
        End If

        ' Works out the session part of the proctored session name. For example, ActiveSessionID
        ' 42 gives "AS-42". Otherwise the simulation ID is used, and when that is empty the cohort
        ' ID is used.
        Dim strSessionID As String = strSimulationID
        If lngActiveSessionID > 0 Then
            strSessionID = String.Format("AS-{0}", lngActiveSessionID)
        Else
            ' If simulationid is not specified, use cohort id
            If String.IsNullOrEmpty(strSimulationID) Then
                strSessionID = objDeliveryOptions.CohortID.ToString()
            End If
        End If

        Dim strCompleteStoredProcedureTmp As String = objDeliveryOptions.CompleteStoredProcedure

        ' A completion stored procedure in the delivery options takes precedence over the
        ' strCompleteStoredProcedure parameter. When neither is set, no CSP setting is written.
        If Not String.IsNullOrEmpty(strCompleteStoredProcedureTmp) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("CSP", strCompleteStoredProcedureTmp)
        ElseIf Not String.IsNullOrEmpty(strCompleteStoredProcedure) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("CSP", strCompleteStoredProcedure)
        End If

        ' Save the proctorStudentIdentifier in the delivery options
        If objDeliveryOptions.ProctorStudentIdentifier.Length > 0 Then
            ' An explicit proctor student identifier wins. Otherwise, if either bit of the
            ' &HA000000L mask is set in lngOptions, the candidate ID is used instead.
            objDeliveryOptions.SetDeliveryOptionIntoResult("PSI", objDeliveryOptions.ProctorStudentIdentifier)
        ElseIf (lngOptions And &HA000000L) <> 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("PSI", objDeliveryOptions.CandidateID.ToString)
        End If

        If objDeliveryOptions.ProctorSessionName.Length > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("PSN", objDeliveryOptions.ProctorSessionName)
        ElseIf (lngOptions And &HA040000L) <> 0 Then
            ' The proctored session name gets the Environment app setting as a prefix only when an
            ' HTTP context exists and the setting is non-empty. For example, with ProgramID 12 and
            ' session "AS-42" and no prefix, the name is "proctorled-12-AS-42".
            If (Current IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConfigurationManager.AppSettings.Item("Environment"))) Then
                objDeliveryOptions.SetDeliveryOptionIntoResult("PSN", ConfigurationManager.AppSettings.Item("Environment") & "-proctorled-" & ProgramID.ToString & "-" & strSessionID)
            Else
                objDeliveryOptions.SetDeliveryOptionIntoResult("PSN", "proctorled-" & ProgramID.ToString & "-" & strSessionID)
            End If
        End If

        If ((lngOptions And &HA040000L) <> 0) Then
            ' SMI is built from the instance's ProctorStudentIdentifier property, not from the
            ' options object. It is written whenever any bit of &HA040000L is set.
            objDeliveryOptions.SetDeliveryOptionIntoResult("SMI", ConfigurationManager.AppSettings.Item("Environment") & "-student-" & ProgramID.ToString & "-" & ProctorStudentIdentifier)
        End If

        If objDeliveryOptions.SetCorrectOnNavigation Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SCON", "1")
        End If

        ' The text-to-speech mode is a single level. 3 (read always) outranks 2 (read initial
        ' only), and 1 means enabled without auto-read. Nothing is written when text-to-speech is
        ' off.
        If objDeliveryOptions.EnableTextToSpeech Then
            If objDeliveryOptions.AutoReadAlways Then
                objDeliveryOptions.SetDeliveryOptionIntoResult("ETTS", "3")
            ElseIf objDeliveryOptions.AutoReadInitialOnly Then
                objDeliveryOptions.SetDeliveryOptionIntoResult("ETTS", "2")
            Else
                objDeliveryOptions.SetDeliveryOptionIntoResult("ETTS", "1")
            End If
        End If

        ' will hold the resut form's root Properties node
        Dim ndResultProperties As Xml.XmlElement
        ' get the result's root Properties node
        ndResultProperties = CType(TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), Xml.XmlElement)

        ' automatically write responses for live data feed programs
        If (lngOptions And 2147483648L) = 2147483648L Then
            ' 2147483648L is bit 31, so the test passes only when that exact bit is set in
            ' lngOptions. WR is written onto the root Props group of the test XML, not onto the
            ' result document. This group must exist, because its attributes are read without a
            ' null check.
            SetAttributeValue(ndResultProperties, "WR", "1")
        End If

        Dim ndCurrentAttribute As Xml.XmlAttribute
        ' check for review print
        ndCurrentAttribute = ndResultProperties.GetAttributeNode("RPPrint")
        ' Review print sets flag bit 1 only when RPPrint is numeric and exactly "1".
        If Not ndCurrentAttribute Is Nothing Then
            If Utility.IsStringNumeric(ndCurrentAttribute.Value) Then
                If ndCurrentAttribute.Value = "1" Then
                    lngFlags = lngFlags Or 1
                End If
            End If
        End If

        Dim intWhenSolution As Int16 = Nothing
        intWhenSolution = 0
        ndCurrentAttribute = ndResultProperties.GetAttributeNode("WhenSolution")
        If Not ndCurrentAttribute Is Nothing Then
            ' WhenSolution is converted without a numeric check, unlike RPPrint and
            ' AllowStrikeout.
            intWhenSolution = Convert.ToInt16(ndCurrentAttribute.Value)
        End If

        ' get the solutions override
        Dim strSolutions As String = Nothing
        strSolutions = objDeliveryOptions.Solutions
        ' A non-empty solutions override is stored twice: as SolutionsOverride and as the
        ' effective Solutions value. Without an override, the test's WhenSolution is used only if
        ' the program allows solutions; otherwise Solutions is "0".
        If strSolutions.Length > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SolutionsOverride", strSolutions)
            objDeliveryOptions.SetDeliveryOptionIntoResult("Solutions", strSolutions)
        Else
            If blnProgramAllowsSolutions Then
                objDeliveryOptions.SetDeliveryOptionIntoResult("Solutions", intWhenSolution.ToString())
            Else
                objDeliveryOptions.SetDeliveryOptionIntoResult("Solutions", "0")
            End If
        End If


        If Not String.IsNullOrEmpty(objDeliveryOptions.SetSelectionGroup) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SSG",
                                                        objDeliveryOptions.SetSelectionGroup)
        End If

        If objDeliveryOptions.SetSelectionDate <> Nothing Then
            ' The set-selection values are formatted with the invariant culture, so the stored
            ' text does not depend on the server's culture settings.
            objDeliveryOptions.SetDeliveryOptionIntoResult("SSD",
                                                           Convert.ToString(objDeliveryOptions.SetSelectionDate, CultureInfo.InvariantCulture))
        End If

        If objDeliveryOptions.SetSelectionEventID <> 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SSE",
                                                           Convert.ToString(objDeliveryOptions.SetSelectionEventID, CultureInfo.InvariantCulture))
        End If

        If objDeliveryOptions.SetSelectionInstitutionID <> 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SSI",
                                                           Convert.ToString(objDeliveryOptions.SetSelectionInstitutionID, CultureInfo.InvariantCulture))
        End If

        Dim intAllowStrikeout As Int16 = Nothing
        intAllowStrikeout = 0

        ' Check for disabling of strikeout
        ndCurrentAttribute = ndResultProperties.GetAttributeNode("AllowStrikeout")
        ' DS is written only when the test itself allows strikeout (a numeric, nonzero
        ' AllowStrikeout) and the delivery options ask to disable it.
        If Not ndCurrentAttribute Is Nothing AndAlso Utility.IsStringNumeric(ndCurrentAttribute.Value) Then
            intAllowStrikeout = Convert.ToInt16(ndCurrentAttribute.Value)
        End If
        If intAllowStrikeout <> 0 Then
            If (objDeliveryOptions.DisableStrikeout) Then
                objDeliveryOptions.SetDeliveryOptionIntoResult("DS", "1")
            End If
        End If


        Dim blnDisableHighlighting As Boolean = False
        Dim blnDisableNotes As Boolean = False

        blnDisableHighlighting = objDeliveryOptions.DisableHighlighting
        blnDisableNotes = objDeliveryOptions.DisableNotes
        ' if both HL and N are disabled put the DA flag in the Result table
        If (blnDisableHighlighting And blnDisableNotes) Then
            ' When both highlighting and notes are disabled, the single DA marker replaces DH and
            ' DN, while lngFlags still gets both bits, 2 and 4.
            objDeliveryOptions.SetDeliveryOptionIntoResult("DA", "1")
            lngFlags = lngFlags Or 2 Or 4 ' indicate both highlighting and expandnotepads disabled.
        ElseIf (blnDisableHighlighting) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("DH", "1")
            lngFlags = lngFlags Or 2 ' indicate disablehighlighting.
        ElseIf (blnDisableNotes) Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("DN", "1")
            lngFlags = lngFlags Or 4 ' disable expandnotepads.
        End If
        ' A tool that is configurable but not enabled is also treated as disabled. For example,
        ' ConfigurableTools=12 and EnabledTools=8 sets flag 2, because tool bit 4 is configurable
        ' but off. Tool bit 8 maps to flag 4 in the same way.
        If (lngFlags And 2) = 0 Then
            If (objDeliveryOptions.ConfigurableTools And 4) = 4 Then
                If (objDeliveryOptions.EnabledTools And 4) = 0 Then
                    lngFlags = lngFlags Or 2
                End If
            End If
        End If
        If (lngFlags And 4) = 0 Then
            If (objDeliveryOptions.ConfigurableTools And 8) = 8 Then
                If (objDeliveryOptions.EnabledTools And 8) = 0 Then
                    lngFlags = lngFlags Or 4
                End If
            End If
        End If

        ' See if disabled guess has been selected
        If objDeliveryOptions.DisableGuess Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("DG", "1")
        End If

        If objDeliveryOptions.HideScoreReport Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("HS", "1")
        End If

        If objDeliveryOptions.ScoreReportRestart.Length > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SRR", objDeliveryOptions.ScoreReportRestart)
        End If

        If objDeliveryOptions.DisableScoreReportTiming.Length > 0 Then
            objDeliveryOptions.SetDeliveryOptionIntoResult("SROT", objDeliveryOptions.DisableScoreReportTiming)
        End If

        ' The form ID comes from the delivery options, is copied to the FormID property and the
        ' ByRef parameter, and is written into the result.
        lngFormID = objDeliveryOptions.FormID
        FormID = lngFormID
        objDeliveryOptions.SetDeliveryOptionIntoResult("FormID", Convert.ToString(lngFormID))
        objDeliveryOptions.SetDeliveryOptionIntoResult("Language", strLanguage)
        ' The final flag set is stored on the instance and in the result before any of the
        ' remaining values are copied out to the caller.
        Flags = lngFlags
        objDeliveryOptions.SetDeliveryOptionIntoResult("Flags", Convert.ToString(lngFlags))
        objDeliveryOptions.SetDeliveryOptionIntoResult("FV", "1")
        strExternalCenterId = objDeliveryOptions.ExternalCenterID
        strExternalRegistrationId = objDeliveryOptions.ExternalRegistrationID
        lngRegistrationID = objDeliveryOptions.RegistrationID
        lngRegistrationTestID = objDeliveryOptions.RegistrationTestID
        lngAppointmentID = objDeliveryOptions.AppointmentID
        lngCenterUserID = objDeliveryOptions.CenterUserID
        blnCustom = objDeliveryOptions.CustomTest
        lngInstitutionID = objDeliveryOptions.InstitutionID
        lngCohortID = objDeliveryOptions.CohortID
        lngUserID = objDeliveryOptions.UserID
        lngOrderProductID = objDeliveryOptions.OrderProductID
        blnDemoResult = objDeliveryOptions.DemoResult
        intDriverId = objDeliveryOptions.DriverID
        lngEventId = objDeliveryOptions.EventID
        lngEventCandidateProductId = objDeliveryOptions.EventCandidateProductID
        lngDeliveryModelId = objDeliveryOptions.DeliveryModelID
        lngConfigurableTools = objDeliveryOptions.ConfigurableTools
        lngEnabledTools = objDeliveryOptions.EnabledTools
        ' The tool masks are kept on the instance as well as returned, so code running after Setup
        ' can consult them.
        mlngConfigurableTools = lngConfigurableTools
        mlngEnabledTools = lngEnabledTools

        objDeliveryOptions.SetDeliveryOptionIntoResult("UID", lngUserID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("CHID", lngCohortID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("ECID", strExternalCenterId)
        objDeliveryOptions.SetDeliveryOptionIntoResult("ERID", strExternalRegistrationId)
        objDeliveryOptions.SetDeliveryOptionIntoResult("INID", lngInstitutionID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("ECAID", objDeliveryOptions.EventClassAssignmentID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("CAID", objDeliveryOptions.ClassAssignmentID.ToString())
        objDeliveryOptions.SetDeliveryOptionIntoResult("AID", objDeliveryOptions.AdministrationID.ToString())

        ' mobjResultXml is re-read from the options object, so the record created below and later
        ' queries use the document that received all the settings above.
        mobjResultXml = objDeliveryOptions.ResultXML

        Dim ndsGroups As Xml.XmlNodeList
        ' get the groups that need to be assigned.
        ndsGroups = mobjResultXml.DocumentElement.SelectNodes("Props/Item[@OT=30]")
        ' Group items with OT=30 depend on cohort questions. If storage reports none for this
        ' cohort, event and institution, each one is marked with the delvNoCohortQuestions
        ' deliverable value.
        If ndsGroups.Count > 0 AndAlso Not mobjStorage.GroupQuestionsExist(lngCohortID, lngEventId, lngInstitutionID) Then
            Dim ndGrp As Xml.XmlElement
            For Each ndGrp In ndsGroups
                SetAttributeValue(ndGrp, "Del", Convert.ToString(CInt(DeliverableOptions.delvNoCohortQuestions)))
            Next
        End If

        ' Adaptive results get the candidate's enemy items added for this form before the record
        ' is created.
        If Convert.ToInt32(GetAttributeValue(mobjResultXml.DocumentElement, "Adaptive", "0")) = 1 Then
            AddCandidateEnemies(lngCandidateID, lngFormID)
        End If

        ' blnScoreReport is only ever set to True here. A caller that passes True keeps True even
        ' when the test has no score report item.
        If (TestXml.SelectSingleNode("Result/Props/Item[@OT = " & CShort(ObjectType.Item_ScoreReport) & "]") IsNot Nothing) Then
            blnScoreReport = True
        End If

        ' Builds the initial answer string: one run of spaces per reporting group that has a CGI,
        ' each as long as that group's LastSeq, joined by "|". For example, LastSeq values 3 and 2
        ' give "   |  ".
        Dim nlReportingGroups As Xml.XmlNodeList = ResultXml.DocumentElement.SelectNodes("Props/Group[@CGI]")
        Dim lastSeqs As System.Text.StringBuilder = New System.Text.StringBuilder()
        For Each group As Xml.XmlElement In nlReportingGroups
            Dim qcnt As Integer = Convert.ToInt32(GetAttributeValue(group, "LastSeq", "0"))
            If lastSeqs.Length > 0 Then
                lastSeqs.Append("|")
            End If
            lastSeqs.Append(New String(" "c, qcnt))
        Next
        ' mstrAnswers is stored on the instance and also passed to CreateResultRecord when a new
        ' record is made.
        mstrAnswers = lastSeqs.ToString()

        Dim formVersionId As Integer
        Dim sectionId As Integer
        Dim formStructureId As Integer

        ' A record is created only for a new attempt (lngResultID 0) with blnCreateResult set. A
        ' nonzero lngResultID skips creation and is simply adopted below.
        If lngResultID = 0 Then
            ' we are creating from a new test, so make sure we want to write
            ' a result table record
            If blnCreateResult Then
                ' check for a template urid
                Dim strTemplateURID As String
                ' When the test names a template URID, the creation date comes from that
                ' template's resource instead of from this test's URID.
                strTemplateURID = GetAttributeValue(TestXml.DocumentElement, "TemplateUrid", "")

                Dim blnUseTemplate As Boolean
                blnUseTemplate = Not String.IsNullOrEmpty(strTemplateURID)

                Dim dtmCreationDateTime As DateTime

                Dim objUpdatedTestXml As Xml.XmlDocument = Nothing
                Dim objReportingGroupBytes As Byte() = Nothing

                ' GetFormStatistics fills the form version, section and structure IDs through its
                ' ByRef arguments. Only formVersionId reaches the record.
                GetFormStatistics(formVersionId, sectionId, formStructureId)

                ' With SetFirstQuestionSeenOnStart, the first question counts as seen at record
                ' creation, and that time is stored with the result.
                If SetFirstQuestionSeenOnStart Then
                    mdtmQuestionSeenDate = Date.Now
                End If

                If Not blnUseTemplate Then
                    dtmCreationDateTime = StorageObject.GetResourceDateTimeFromURID(URID)
                Else
                    dtmCreationDateTime = StorageObject.GetResourceDateTimeFromURID(strTemplateURID)
                End If

                ' For dynamic tests, the updated test XML and the scoring reporting-group data are
                ' stored with the new record. Otherwise both stay Nothing.
                If UpdateDynamicTestXml Then
                    objUpdatedTestXml = Me.TestXml
                    objReportingGroupBytes = Me.Scoring.GetReportingGroupData()
                End If

                ' Get the remaining validity of the first test section, in minutes
                Dim minutesRemaining As Integer = -1
                ' An untimed test stores -1. Otherwise TimeRemaining is divided by 60 and then by
                ' 1000 using integer division, so 150000 gives 2500 and then 2.
                If Me.IsTimed Then
                    minutesRemaining = Me.TimeRemaining
                    ' Integer division truncates, so partial minutes are dropped.
                    minutesRemaining = minutesRemaining \ 60
                    minutesRemaining = minutesRemaining \ 1000
                End If

                ' create the result record
                lngResultID = mobjStorage.CreateResultRecord(lngCandidateID, strLanguage, lngFormID, lngRegistrationID, lngRegistrationTestID, lngAppointmentID, lngCenterUserID, blnDemoResult, blnScoreReport, strXMLInformation, mobjResultXml, lngOrderProductID, blnCustom, ValidationGuid, lngInstitutionID, lngOptions, lngOverrides, dblTimeFactor, dblBreakFactor, lngUserID, lngCohortID, dtmCreationDateTime, strVELTADORVersion, strAgentString, intStartErrorCode, intDriverId, formVersionId, lngEventId, lngEventCandidateProductId, lngConfigurableTools, lngEnabledTools, mdtmQuestionSeenDate, strExternalCenterId, strExternalRegistrationId, lngResultMethodId, lngDeliveryModelId, mstrAnswers, minutesRemaining, objUpdatedTestXml, objReportingGroupBytes, ProctorStudentIdentifier, ProgramSiteID, Me.Scrambled, EventClassAssignmentID, AdministrationID, ClassAssignmentID, candidateDetailId, Me.ExternalScoring)

                ' Always turn off UpdateDynamicTestXml -- we only want to update it on externally loaded results (by result ID).
                UpdateDynamicTestXml = False
            End If
        End If

        ' if we are successful creating a result
        If lngResultID > 0 Then
            ' save the validation code
            mlngResultID = lngResultID
            ' Both the current and last-loaded result IDs are set to the same value, which is the
            ' state ResetLastLoaded restores later.
            mlngLastLoadedResultID = lngResultID
            ' Formative items are initialized only for results set up with blnCreateResult, and
            ' ignoreInitializeResultAnswers can suppress this step.
            If blnCreateResult AndAlso Not ignoreInitializeResultAnswers Then
                InitializeFormativeItems()
            End If
        End If

        ' return our result ID
        Return mlngResultID
    End Function

    ''' <summary>
    ''' Makes the last-loaded result ID match the current one again, the same pairing Setup
    ''' establishes after a successful load or create.
    ''' </summary>
    Friend Sub ResetLastLoaded()
        mlngLastLoadedResultID = mlngResultID
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Allows you to forcibly reset the current element (used for APIs like SetXmlString)
    ''' </summary>
    ''' <param name="currentElement"></param>
    ''' -----------------------------------------------------------------------------
    Friend Sub ResetCurrentElement(currentElement As Xml.XmlElement)
        ' The given element is mapped to its counterpart in the result XML, creating it if needed,
        ' and that element becomes current.
        GoToElement(GetResultElement(currentElement, ResultXml, True))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load a named object into place
    ''' </summary>
    ''' <param name="objectName"></param>
    ''' -----------------------------------------------------------------------------
    Friend Function LoadNamedObjectAsCurrentElement(objectName As String) As Xml.XmlElement
        ' there could be more than one item with a particular name.  We will only
        ' do the first one that is also a result element
        Dim ndNames As Xml.XmlNodeList = TestXml.DocumentElement.SelectNodes("Props/Item[@Name = '" & objectName & "']")
        ' Items sharing the name are tried in document order. The first one that maps to a result
        ' element wins, and later matches are ignored.
        Dim enmCurrentResult As System.Collections.IEnumerator = ndNames.GetEnumerator()
        Dim ndTest As Xml.XmlElement = Nothing
        Dim ndResult As Xml.XmlElement = Nothing
        Dim ndReturnValue As Xml.XmlElement = mobjCurrentXMLElement
        ' When no match maps to a result element, ndTest ends as Nothing, either from the last
        ' failed lookup or from its initial value.
        While enmCurrentResult.MoveNext()
            Dim objCurrentName As Xml.XmlElement = CType(enmCurrentResult.Current, Xml.XmlElement)
            If objCurrentName IsNot Nothing Then
                ndTest = GetResultElement(objCurrentName, ResultXml, True)
                If ndTest IsNot Nothing Then
                    ndResult = ndTest
                    Exit While
                End If
            End If
        End While
        ' GoToElement may settle on a different element than the one requested. When it does, the
        ' current test element is re-derived from the element actually reached.
        ndTest = GoToElement(ndTest)
        If ndTest IsNot ndResult Then
            mobjCurrentXMLElement = GetTestElement(ndTest, TestXml, True)
        End If
        ' Returns the element that was current before the move, not the element that was loaded.
        Return ndReturnValue
    End Function

#End Region

End Class
