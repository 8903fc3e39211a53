Imports BRIDATOR.Data.DataAbstractionLayer

Imports System.Web
Imports System.Xml
Imports System.Linq

Imports System.Xml.XPath
Imports System.Configuration

Imports VELTADOR.CMDUtility
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class CMD

#Region "ProcessCmd"
    ''' <summary>
    ''' Runs one candidate command. It sets up the navigator and result attributes, resolves proctor
    ''' or special navigation into a final command, dispatches it and returns the page HTML or an
    ''' error page.
    ''' </summary>
    Public Function ProcessCmd(strCommand As String) As String
        Dim strUpcase As String
        Dim strError As String
        Dim blnIsStart As Boolean
        Dim strResult As String
        Dim objRequest As VELTADORRequest
        Dim oBrowser As BRIDATOR.BrowserInformation.BrowserInformation

        strError = Nothing
        blnIsStart = False
        ' An empty StartErrorString or "0" means no start error. Any other value is passed to
        ' Build as a start error.
        Dim blnStartError As Boolean = Not String.IsNullOrEmpty(StartErrorString) AndAlso Not StartErrorString.Equals("0", StringComparison.Ordinal)
        ' All command comparisons below are ordinal against the upper-cased command.
        strUpcase = strCommand.ToUpperInvariant

        Dim blnReExamineeCheck As Boolean = False

        ' create the navigator object
        CreateNavigator(CheckBackgroundSave(strUpcase))

        mobjBuild = New Build()

        Dim strNav As String
        With mobjNavigator

            'requesting specific items on the proctor side nav page
            If strUpcase.Equals(COMMAND_PROCTORNAV, StringComparison.Ordinal) Then
                ' Only the "specificitems" form of review-all turns on specified-items navigation.
                If ProctorNavCommand.StartsWith("~~REVIEW-ALL|specificitems|", StringComparison.Ordinal) Then
                    .SpecifiedItemsNavigation = True
                End If
            End If

            ' manage result IDs
            If ResultID = 0 AndAlso (strUpcase.Equals(COMMAND_START, StringComparison.Ordinal) Or strUpcase.Equals(COMMAND_START_NOLAUNCH, StringComparison.Ordinal)) Then
                blnIsStart = True

                ' A start may adopt a result ID supplied locally instead of creating one.
                If LocalResultID <> 0 Then
                    ' local result ID passed in
                    ResultID = LocalResultID
                    .LocalResultID = LocalResultID
                End If
            ElseIf ResultID <> 0 Then
                ' Every command except a start must carry a ResultID. Otherwise the exception
                ' below is thrown, with the user agent included.
                .ResultID = ResultID
            Else
                ' all commands MUST come with a ResultID, prevent descuring exceptions
                Throw New Exception("ResultID is passed in as blank. User Agent: " & UserAgent)
            End If

            If blnIsStart Then
                ' setup the navigator object
                Dim blnSpecialStart As Boolean = False

                ' Setup runs only for a fresh start, where ResultID was 0 on entry. Existing
                ' results take their options from the navigator below.
                .Setup(mobjXMLInformation, XMLInformation, mobjXPathTest, 0, mlngCandidateID,
                    mstrLanguage, mlngFormID, mlngRegistrationID, mlngRegistrationTestID, mlngAppointmentID,
                    mlngCenterUserID, mblnDemoResult, mblnScoreReport, blnSpecialStart,
                    mlngOrderProductID, mblnCustom, mlngInstitutionID,
                    mlngOptions, mlngOverrides,
                    mdblTimeFactor, mdblBreakFactor, mlngUserID, mlngCohortID, VELTADORVersion,
                    mstrUserAgent, mintStartError,
                    mlngDriverID, mlngEventID, mlngEventCandidateProductID,
                    mlngConfigurableTools, mlngEnabledTools, mlngFlags,
                    mstrExternalCenterID, mstrExternalRegistrationID, mlngResultMethodID, mlngDeliveryModelId,
                    mintFormSetActive, mintFormSetNumber,
                    AllowSolutions, CompleteStoredProcedure, Nothing,
                    mlngCandidateDetailID,
                    IgnoreInitializeResultAnswers)

                ' From here on, the options and overrides for a fresh start come from mlngOptions
                ' and mlngOverrides.
                mlngTestOptions = mlngOptions
                mlngTestOverrides = mlngOverrides

                ' Only tools that are both configurable and enabled are kept. Configurable 6 and
                ' enabled 3 give 2.
                mlngConfiguredTools = mlngConfigurableTools And mlngEnabledTools

                'Check if Password was Passed this will be applied to the results for any generation
                If Not String.IsNullOrEmpty(ContainerPassword) Then
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "FAP", ContainerPassword)
                End If

                blnReExamineeCheck = True
            ElseIf ResultID <> 0 Then
                ' retrieve testoptions, saved testoptions
                If IsStart OrElse strUpcase.StartsWith(COMMAND_ITEMREVIEW) Then
                    mlngTestOptions = mobjNavigator.TestOptions
                    mlngTestOverrides = mobjNavigator.TestOverrides

                    If Not strUpcase.StartsWith(COMMAND_ITEMREVIEW) Then
                        mlngDeliveryModes = mobjNavigator.DeliveryModes
                    End If

                    ' get tool state information
                    mlngConfiguredTools = mobjNavigator.ConfiguredTools
                    mlngFlags = mobjNavigator.Flags
                End If
            End If

            ' NotEquated is pushed only when it was explicitly set, so an unset value does not
            ' overwrite the navigator's.
            If mblnNotEquatedSet Then
                mobjNavigator.NotEquated = NotEquated
            End If

            If IsStart Then
                ' Runs after the result is established, so properties can be refreshed from the
                ' result XML.
                If blnReExamineeCheck Then
                    ' after the result has been established, we go back to update things with information from the XML
                    PublicUtility.ProcessCommandProperties(PropertiesXml, Me)
                End If

                ' The HtmlStrict and MetaIE attributes on the result root override the passed
                ' values only when present.
                Dim HtmlStrictAttr As XmlAttribute = mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("HtmlStrict")

                If HtmlStrictAttr IsNot Nothing Then
                    Html5Strict = HtmlStrictAttr.Value
                    mobjNavigator.Html5Strict = Html5Strict
                End If

                Dim MetaIEAttr As XmlAttribute = mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("MetaIE")

                If MetaIEAttr IsNot Nothing Then
                    MetaIE = MetaIEAttr.Value
                    mobjNavigator.MetaIE = MetaIE
                End If

                Dim NormalizeCSSAttr As XmlAttribute = mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("NormalizeCSS")

                If NormalizeCSSAttr IsNot Nothing Then
                    ' Only "1" enables NormalizeCSS. Any other value present disables it, and an
                    ' absent attribute leaves it unchanged.
                    If NormalizeCSSAttr.Value.Equals("1", StringComparison.Ordinal) Then NormalizeCSS = True Else NormalizeCSS = False
                End If

                VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "UICat", UICategory)
                ' NCSS is always written as "1" or "0".
                VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "NCSS", Math.Abs(Convert.ToInt32(NormalizeCSS)).ToString())

                ' A DORUI value stored on the result takes precedence over the ReplacementUI
                ' passed in.
                Dim strResultReplacementUI = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "DORUI", "")
                If Not String.IsNullOrEmpty(strResultReplacementUI) Then
                    ReplacementUI = strResultReplacementUI
                End If

                ' An empty value removes the stored attribute, so a value from an earlier start is
                ' not carried forward. SSR, CU, CNU, PU and EU follow the same rule.
                If String.IsNullOrEmpty(ReplacementUI) Then
                    If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("RUI") IsNot Nothing Then
                        mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("RUI")
                    End If
                Else
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RUI", ReplacementUI)
                End If

                If String.IsNullOrEmpty(SaveScoreReport) Then
                    If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("SSR") IsNot Nothing Then
                        mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("SSR")
                    End If
                Else
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "SSR", SaveScoreReport)
                End If

                ' grab the scrambled flag
                mblnScrambled = mobjNavigator.Scrambled

                ' grab the query options
                mlngQueryOptions = mobjNavigator.QueryOptions

                If Not IsRemoteStart Then
                    If String.IsNullOrEmpty(CompleteUrl) Then
                        If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("CU") IsNot Nothing Then
                            mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("CU")
                        End If
                    Else
                        VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "CU", CompleteUrl)
                    End If
                    If String.IsNullOrEmpty(ContinueUrl) Then
                        If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("CNU") IsNot Nothing Then
                            mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("CNU")
                        End If
                    Else
                        VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "CNU", ContinueUrl)
                    End If
                    If String.IsNullOrEmpty(PauseUrl) Then
                        If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("PU") IsNot Nothing Then
                            mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("PU")
                        End If
                    Else
                        VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PU", PauseUrl)
                    End If
                    If String.IsNullOrEmpty(ErrorUrl) Then
                        If mobjNavigator.ResultXml.DocumentElement.GetAttributeNode("EU") IsNot Nothing Then
                            mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("EU")
                        End If
                    Else
                        VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "EU", ErrorUrl)
                    End If

                    ' The proctor block runs only when TestOptions shares at least one bit with
                    ' this mask. Remote starts skip it, along with the URL attributes above.
                    If (mobjNavigator.TestOptions And 168034304L) <> 0L Then
                        Dim strProctorHostName As String = ""
                        Dim strProctorImageHostName As String = ""
                        Dim strProctorNavUrl As String = ""
                        Dim shtIteration As Int16 = 0

                        If mblnProctorSessionNamePassedIn AndAlso Not String.IsNullOrEmpty(ProctorSessionName) Then
                            'Set ProctorSessionName based on input from calling application
                            mobjNavigator.ProctorSessionName = ProctorSessionName
                        End If

                        ' Changing the active session resets PLS to "0", so the iteration from the
                        ' new session's server is compared from zero. A command is not skipped
                        ' because of the old session's higher count.
                        If mblnActiveSessionIDPassedIn AndAlso mobjNavigator.ActiveSessionID <> ActiveSessionID Then

                            ' reset the proctor command sequence
                            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PLS", "0")

                            'Set Active SessionID based on input from calling application
                            mobjNavigator.ActiveSessionID = ActiveSessionID

                            'Check For Ses
                            If Not mblnProctorSessionNamePassedIn AndAlso mobjNavigator.ProctorSessionName.IndexOf("proctorled-", StringComparison.Ordinal) >= 0 Then

                                If HttpContext.Current IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConfigurationManager.AppSettings("Environment")) Then
                                    ' Renames the session only when no name was passed in and the
                                    ' current name already contains "proctorled-". For Environment
                                    ' "qa", ProgramID 12 and ActiveSessionID 345 the name is
                                    ' "qa-proctorled-12-AS-345". Without the setting it is
                                    ' "proctorled-12-AS-345".
                                    mobjNavigator.ProctorSessionName = ConfigurationManager.AppSettings("Environment") & "-proctorled-" & ProgramID.ToString & "-AS-" & mobjNavigator.ActiveSessionID.ToString
                                Else
                                    mobjNavigator.ProctorSessionName = "proctorled-" & ProgramID.ToString & "-AS-" & mobjNavigator.ActiveSessionID.ToString
                                End If
                            End If
                        ElseIf mblnCohortIDPassedIn AndAlso mobjNavigator.CohortID <> CohortID Then

                            ' reset the proctor command sequence
                            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PLS", "0")

                            'Set CohortID based on input from calling application
                            'This should happen for regular Proctor Tests as well as Review All 
                            'cases where the cohortID has not been set and a proctor session name
                            'has not be provided when proctor check is turned on
                            mobjNavigator.CohortID = CohortID

                            'Check For Ses
                            If Not mblnProctorSessionNamePassedIn AndAlso mobjNavigator.ProctorSessionName.IndexOf("proctorled-", StringComparison.Ordinal) >= 0 Then

                                If HttpContext.Current IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConfigurationManager.AppSettings("Environment")) Then
                                    ' Cohort form of the same name. ProgramID 12 and CohortID 678
                                    ' give "qa-proctorled-12-678". This branch is reached only
                                    ' when the active-session branch above did not apply.
                                    mobjNavigator.ProctorSessionName = ConfigurationManager.AppSettings("Environment") & "-proctorled-" & ProgramID.ToString & "-" & mobjNavigator.CohortID.ToString
                                Else
                                    mobjNavigator.ProctorSessionName = "proctorled-" & ProgramID.ToString & "-" & mobjNavigator.CohortID.ToString
                                End If
                            End If
                        End If

                        Storage.GetProctorMessageServer(mobjNavigator.ProgramID, mobjNavigator.CohortID, mobjNavigator.ProctorSessionName, mobjNavigator.SimulationID, mobjNavigator.ActiveSessionID,
                            strProctorHostName,
                            strProctorImageHostName,
                            strProctorNavUrl,
                            shtIteration)

                        ' if we are "live" proctored, check for proctor navigation
                        If (mobjNavigator.TestOptions And 33554432L) <> 0L AndAlso shtIteration > Convert.ToInt16(VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PLS", "0")) Then

                            ' no change if we are complete (yet)
                            If Not mobjNavigator.IsComplete OrElse strProctorNavUrl.StartsWith("~~", StringComparison.Ordinal) Then

                                ' navigate as per proctor
                                mobjNavigator.NavigateTo = strProctorNavUrl
                            End If
                        End If

                        ' PLS records the last proctor iteration already applied. With PLS "3" and
                        ' iteration 4, the navigation is applied and "4" is stored. On the next
                        ' start 4 > 4 is false, so the same proctor command is not replayed.
                        VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PLS", shtIteration.ToString)

                        ' save the proctor host name / image host name on the root element
                        If String.IsNullOrEmpty(PropertiesXml) OrElse PropertiesXml.IndexOf("ErrorRestart=""1""", StringComparison.Ordinal) < 0 AndAlso PropertiesXml.IndexOf("<ProctorHostURL", StringComparison.Ordinal) < 0 Then
                            ' PHU is protocol-relative. PHUA and PHUI are written with an explicit
                            ' http scheme.
                            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PHU", "//" & strProctorHostName & "/")
                            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PHUA", "http://" & strProctorHostName & "/")
                            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PHUI", "http://" & strProctorImageHostName & "/")
                        End If
                    End If
                End If

            End If

        End With

        ' The request comes from the live HTTP request, from posted form variables, or from
        ' neither. Without an HTTP request the browser is recorded as "Application".
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
            ' create a request object
            objRequest = New VELTADORRequest(TestOptions)

            ' attach the request object
            objRequest.RequestObject = HttpContext.Current.Request

            mobjNavigator.RequestObject = objRequest

            If IsStart Then
                ' read the start values
                oBrowser = New BRIDATOR.BrowserInformation.BrowserInformation

                mstrBrowser = oBrowser.Browser
                mstrBrowserVersion = oBrowser.BrowserVersion
                mstrOperatingSystem = oBrowser.Platform
                mstrSecureBrowserIdentifier = oBrowser.SecureBrowserIdentifier
                mstrSecureBrowserVersion = oBrowser.SecureBrowserVersion

                mstrVideoResolution = oBrowser.Resolution


                ' The colour count is stored only when numeric; otherwise mshtColors keeps its
                ' previous value.
                If Utility.IsStringNumeric(oBrowser.NumberOfColors) Then
                    mshtColors = Convert.ToInt16(oBrowser.NumberOfColors)
                End If
            End If

        ElseIf mobjFormVars IsNot Nothing Then
            ' create a request object
            objRequest = New VELTADORRequest(TestOptions)

            ' attach the request object
            objRequest.FormVars = mobjFormVars

            mobjNavigator.RequestObject = objRequest

            If IsStart Then
                mstrBrowser = "Application"
                mstrBrowserVersion = "1.0"
                mstrSecureBrowserVersion = Nothing
                mstrSecureBrowserIdentifier = Nothing
                mstrOperatingSystem = Environment.OSVersion.ToString()
            End If
        Else
            If IsStart Then
                mstrBrowser = "Application"
                mstrBrowserVersion = "1.0"
                mstrSecureBrowserVersion = Nothing
                mstrSecureBrowserIdentifier = Nothing
                mstrOperatingSystem = Environment.OSVersion.ToString()
            End If
        End If

        ' Navigation commands may restore the startup language. A restart of an existing result
        ' takes the navigator's language. Otherwise the caller's language is pushed to the
        ' navigator.
        If IsNavigationCommand(strUpcase) AndAlso mobjNavigator.ReturnToStartupLanguage Then
            ' swap back to the language
            mobjNavigator.SwapToStartupLanguage()
            Language = mobjNavigator.Language
        ElseIf IsStart AndAlso Not blnIsStart Then
            Language = mobjNavigator.Language
        Else
            mobjNavigator.Language = Language
        End If


        ' then setup the build object
        With mobjBuild
            .UserAgent = UserAgent
            .NavigatorObject = mobjNavigator
            .StorageObject = Storage
            If HttpContext.Current IsNot Nothing Then
                ' With an HTTP context, Build gets the browser from the ASP.NET request, not from
                ' the browser details read at start.
                .Browser = HttpContext.Current.Request.Browser.Browser
                .BrowserVersion = HttpContext.Current.Request.Browser.Version
            Else
                .Browser = Browser
                .BrowserVersion = mstrBrowserVersion
            End If

            .IgnoreITSProtocolParsing = IgnoreITSProtocolParsing

            .IgnoreCache = IgnoreCache

            .IsStart = IsStart
            .TestOptions = TestOptions
            .TestOverrides = TestOverrides
            .CustomOptions = CustomOptions
            .ErrorUrl = ErrorUrl
            .Scrambled = Scrambled
            .QueryOptions = QueryOptions
            .EnableCutCopyPaste = EnableCutCopyPaste
            .UsesAdminPassword = UsesAdminPassword
            .ExtendableQueryString = ExtendableQueryString
            .Html5Strict = Html5Strict
            .MetaIE = MetaIE
            ' Non-start commands always pass UIStyle. A start uses UIStyle if non-empty, else the
            ' navigator's style when mlngResultID is non-zero, else "".
            If Not .IsStart OrElse UIStyle.Length > 0 Then
                .UIStyle = UIStyle
            ElseIf mlngResultID <> 0 Then
                .UIStyle = mobjNavigator.UIStyle
            Else
                .UIStyle = ""
            End If
            .ContainerVersion = ContainerVersion

            .ProgramID = ProgramID
            .FormID = FormID
            .Flags = Flags
            .ItemPreviewMode = ItemPreviewMode

            .IgnoreEssayBlock = IgnoreEssayBlock

            .StartError = blnStartError


            .OverrideCheckStatusInterval = OverrideCheckStatusInterval

            ' Caller delivery modes are used only on POST. Item review leaves Build's delivery
            ' modes untouched.
            If System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Request IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.HttpMethod.Equals("POST", StringComparison.OrdinalIgnoreCase) AndAlso Not strUpcase.StartsWith(COMMAND_ITEMREVIEW) Then
                .DeliveryModes = DeliveryModes
            ElseIf Not strUpcase.StartsWith(COMMAND_ITEMREVIEW) Then
                .DeliveryModes = mlngDeliveryModes
            End If

            ' set the language
            If Language.Length <> 0 AndAlso mblnLanguageSetFromOutside Then
                ' The outside language wins only when flagged and non-empty. Otherwise the
                ' navigator's language is also copied back into Language.
                .Language = Language
            Else
                Language = mobjNavigator.Language
                .Language = mobjNavigator.Language
            End If

            ' and the resultID
            .ResultID = ResultID

            .ValidationGuid = ValidationGuid

            ' Build should not change the underlying media URL.
            ' It should check to see if it has been overridden.
            ' In the case of the WCF Metadata being retrieved within the custom container, the restricted URL might not be used so 
            ' this is handled here.
            .MediaUrlOverride = MediaUrlOverride

            ' check to see if we ignore navigation tags on the build object
            Dim strIgnoreNavigationTags As String = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "SRO", "")
            ' SRO 0 or 1 ignores navigation tags, and other numbers do not. An absent or
            ' non-numeric SRO leaves the Build default.
            If Not String.IsNullOrEmpty(strIgnoreNavigationTags) AndAlso Utility.IsStringNumeric(strIgnoreNavigationTags) Then
                Select Case Convert.ToInt32(strIgnoreNavigationTags)
                    Case 0, 1
                        .IgnoreNavigationTags = True
                    Case Else
                        .IgnoreNavigationTags = False
                End Select
            End If
        End With
        ' The override is also applied to Storage and the navigator, not only to Build.
        If Not String.IsNullOrEmpty(MediaUrlOverride) Then
            ' Build should not change the underlying media URL.
            ' It should check to see if it has been overridden.
            ' In the case of the WCF Metadata being retrieved within the custom container, the restricted URL might not be used so 
            ' this is handled here.
            Storage.MediaUrl = MediaUrlOverride
            mobjNavigator.MediaUrlOverride = MediaUrlOverride
        End If
        ' check to see if we need to check if any are incomplete
        If Not strUpcase.Equals(COMMAND_CHECKCOMPLETE, StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(CheckComplete) AndAlso ResultID <> 0 Then
            Dim blnExamineesIncomplete As Boolean = AreExamineesIncomplete()
            mobjBuild.CheckedExamineesIncomplete = True
            If blnExamineesIncomplete Then
                strUpcase = COMMAND_RELOAD
                IsCohortCommand = False
                mobjNavigator.IsCohortCommand = False
                mobjBuild.SetExamineesIncomplete = True
            End If
        End If

        ' check to see if there is a proctor command for the command
        If strUpcase.Equals(COMMAND_PROCTORNAV, StringComparison.Ordinal) AndAlso ProctorNavCommand.Length > 0 Then
            mobjNavigator.NavigateTo = ProctorNavCommand

            ' Stores the sequence of the proctor command just applied in PLS, so a later start
            ' skips it when comparing iterations.
            VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "PLS", ProctorCommandSequence.ToString)
        End If

        ' post process test of navigator object to see if navigation was requested
        strNav = mobjNavigator.NavigateTo
        ' NavigateTo is checked after the check-complete step, so a proctor or "~~" navigation can
        ' still replace the RELOAD forced there. Every branch clears NavigateTo so the same
        ' navigation is not repeated on the next request.
        If Not String.IsNullOrEmpty(strNav) Then
            If strNav.StartsWith("~~", StringComparison.Ordinal) Then
                ' check for special navigation now 
                Dim intPipePos = strNav.IndexOf("|", StringComparison.Ordinal)
                Dim strTarget As String = String.Empty
                If intPipePos >= 0 Then
                    strTarget = strNav.Substring(intPipePos + 1)
                    strNav = strNav.Substring(0, intPipePos)
                End If

                ' do we have something strange? then just Take action
                Select Case strNav.Substring(2)
                    Case COMMAND_RELOAD
                        ' do nothing, command is already set and just a normal reload
                        mobjNavigator.NavigateTo = String.Empty
                    Case COMMAND_RETRY
                        mobjNavigator.NavigateTo = String.Empty
                    ' A missing or non-numeric target applies no time change, but NavigateTo is
                    ' still cleared.
                    Case "EXTENDTIME"
                        Dim prepareTimeExtend As Long = 0
                        If Not String.IsNullOrEmpty(strTarget) Then
                            If Long.TryParse(strTarget, prepareTimeExtend) Then
                                mobjNavigator.ApplyTimeChange(prepareTimeExtend)
                            End If
                        End If
                        mobjNavigator.NavigateTo = String.Empty
                    Case COMMAND_ALLITEMS
                        'All Items Navigation and Command are ALLITEMS
                        strUpcase = COMMAND_ALLITEMS
                        mobjNavigator.NavigateTo = String.Empty
                        'This flag sets that we are doing allitems from the proctor navigate menu instead of filters at the top of review-all
                        mobjNavigator.CurrentNavigation = strNav

                        Dim ignoreReviewDeliveryMode As Boolean = False

                        intPipePos = strTarget.IndexOf("|", StringComparison.Ordinal)
                        If intPipePos < 0 Then Exit Select
                        mstrTargetType = strTarget.Substring(0, intPipePos)
                        strTarget = strTarget.Substring(intPipePos + 1)

                        intPipePos = strTarget.IndexOf("|", StringComparison.Ordinal)
                        If intPipePos < 0 Then Exit Select
                        mstrCode = strTarget.Substring(0, intPipePos)
                        strTarget = strTarget.Substring(intPipePos + 1)

                        intPipePos = strTarget.IndexOf("|", StringComparison.Ordinal)
                        If intPipePos >= 0 Then
                            mstrTarget = strTarget.Substring(0, intPipePos)
                            If strTarget.Substring(intPipePos + 1).Trim.Equals("1") Then ignoreReviewDeliveryMode = True
                        Else
                            mstrTarget = strTarget
                        End If

                        mobjNavigator.IgnoreReviewDeliveryMode = ignoreReviewDeliveryMode

                    ' The text after "~~" becomes the command. If it matches no case in the Select
                    ' below, strError stays empty and the generic error page is returned.
                    Case Else
                        ' for now all special navigation will just execute the command requested
                        strUpcase = strNav.Substring(2)

                        ' we still have to "instruct" the navigation. This is used to "mark" that we really want something special,
                        ' more specific to required then next presented. For example taking an exam, and during the exam we would
                        ' just want a specific item on the proctor "shepherd"
                        mobjNavigator.CurrentNavigation = strNav
                        mobjNavigator.NavigateTo = String.Empty
                End Select
            ElseIf strNav.StartsWith("url:", StringComparison.OrdinalIgnoreCase) Then
                strUpcase = COMMAND_EXTERNALURL
                ' Drops the four-character prefix, so "url:/page" gives "/page".
                mstrExternalUrl = strNav.Substring(4)

                ' we still have to "instruct" the navigation. This is used to "mark" that we really want something special,
                ' more specific to required then next presented. For example taking an exam, and during the exam we would
                ' just want a specific item on the proctor "shepherd"
                mobjNavigator.CurrentNavigation = strNav
                mobjNavigator.NavigateTo = String.Empty
            ElseIf strNav.StartsWith("seq:", StringComparison.OrdinalIgnoreCase) Then
                strUpcase = COMMAND_GOTOSEQ
                ' The seq, key and item forms keep their prefix in mstrTarget and clear any
                ' incoming target type.
                mstrTarget = strNav
                mstrTargetType = ""

                ' we still have to "instruct" the navigation. This is used to "mark" that we really want something special,
                ' more specific to required then next presented. For example taking an exam, and during the exam we would
                ' just want a specific item on the proctor "shepherd"
                mobjNavigator.CurrentNavigation = strNav
                mobjNavigator.NavigateTo = String.Empty
            ElseIf strNav.StartsWith("key:", StringComparison.OrdinalIgnoreCase) Then
                strUpcase = COMMAND_GOTOKEY
                mstrTarget = strNav
                mstrTargetType = ""

                ' we still have to "instruct" the navigation. This is used to "mark" that we really want something special,
                ' more specific to required then next presented. For example taking an exam, and during the exam we would
                ' just want a specific item on the proctor "shepherd"
                mobjNavigator.CurrentNavigation = strNav
                mobjNavigator.NavigateTo = String.Empty
            ElseIf strNav.StartsWith("item:", StringComparison.OrdinalIgnoreCase) Then
                strUpcase = COMMAND_GOTO
                mstrTarget = strNav
                ' note that here we are overriding the incoming definition of targettype
                mstrTargetType = ""

                ' we still have to "instruct" the navigation. This is used to "mark" that we really want something special,
                ' more specific to required then next presented. For example taking an exam, and during the exam we would
                ' just want a specific item on the proctor "shepherd"
                mobjNavigator.CurrentNavigation = strNav
                mobjNavigator.NavigateTo = String.Empty
            End If
        End If

        If mobjNavigator.ResultXml.DocumentElement.HasAttribute("CC") Then
            mobjNavigator.ResultXml.DocumentElement.RemoveAttribute("CC")
        End If

        ' depending on the query, we can store the returning HTML in either strError or strResult
        Select Case strUpcase
            Case COMMAND_CHECKCOMPLETE
                ' check the statuses of the people meeting a particular lookup

                If AreExamineesIncomplete() Then
                    ' The body is "1" or "0" for the caller to read, served under URID
                    ' "Check/Complete.txt".
                    strError = "1"
                Else
                    strError = "0"
                End If
                URID = "Check/Complete.txt"
            Case COMMAND_SCOREDIALOG, COMMAND_SCOREDIALOGPARTIAL
                strError = ProcessScoreDialogCommand(strUpcase)
            Case COMMAND_REFRESH
                strError = ProcessNavigationCommand(COMMAND_REFRESH)
            Case COMMAND_COMPLETECLOSE
                mobjNavigator.CompleteClose = True
                strError = ProcessNavigationCommand(COMMAND_COMPLETECLOSE)
            Case COMMAND_COMPLETESESSION
                mobjNavigator.SessionComplete = True
                strError = ProcessNavigationCommand(COMMAND_REFRESH)
            Case COMMAND_PAUSESESSION
                mobjNavigator.SessionPaused = True
                strError = ProcessNavigationCommand(COMMAND_REFRESH)
            Case COMMAND_PROCTORNAV
                strError = ProcessNavigationCommand(COMMAND_PROCTORNAV)
            Case COMMAND_AUTOREFRESH, COMMAND_BROWSERREFRESH
                strError = ProcessRefreshCommand(strUpcase)
            Case COMMAND_SCOREPREVIEW
                strError = ProcessScorePreviewCommand()
            Case COMMAND_TESTOPTIONS
                ' save the document options in the result properties
                VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "DOptn", TestOptions.ToString())
                strError = ProcessNavigationCommand(COMMAND_RELOAD)
            Case COMMAND_RELOAD
                strError = ProcessNavigationCommand(COMMAND_RELOAD)
            Case COMMAND_RETRY
                strError = ProcessNavigationCommand(COMMAND_RETRY)
            Case COMMAND_ADJUSTTIME
                strError = ProcessNavigationCommand(COMMAND_ADJUSTTIME)
            Case COMMAND_SWAPCONTENTLANGUAGE
                mobjNavigator.SwapLanguage(Language)
                strError = ProcessNavigationCommand(COMMAND_SWAPCONTENTLANGUAGE)
            Case COMMAND_SWAPLANGUAGE
                mobjNavigator.SwapLanguage(Language)
                strError = ProcessNavigationCommand(COMMAND_SWAPLANGUAGE)
            Case COMMAND_START
                strError = ProcessStartCommand(blnIsStart, False)
            Case COMMAND_STARTMEDIACACHE
                ' A media-cache start clears blnIsStart, so no start data row is written.
                strError = ProcessStartCommand(False, True)
                blnIsStart = False
            Case COMMAND_RETURN
                strError = ProcessNavigationCommand(COMMAND_RETURN)
            Case COMMAND_NEXT
                strError = ProcessNavigationCommand(COMMAND_NEXT)
            Case COMMAND_DOMC
                ' DOMC, START_NOLAUNCH and MARKREADONLY return early. They skip start data, the
                ' proctor error script and placeholder replacement.
                strResult = ProcessDomcCommand()
                Return strResult
            Case COMMAND_MARKREADONLYNONAV
                'We make use of this command so that it can be skipped in the list
                'For the ReceiptXML
                strError = ProcessNavigationCommand(COMMAND_MARKREADONLYNONAV)
            Case COMMAND_NEXTMARKCORRECT
                strError = ProcessNavigationCommand(COMMAND_NEXT, , , True)
            Case COMMAND_SETITEMCORRECT
                strError = ProcessNavigationCommand(COMMAND_RELOAD, , , True)
            Case COMMAND_PREVIOUS
                strError = ProcessNavigationCommand(COMMAND_PREVIOUS)
            Case COMMAND_QUIT, COMMAND_PAUSE, COMMAND_CONTINUEURL, COMMAND_EXTERNALURL
                If IsCohortCommand Then
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "CC", strUpcase)
                End If
                strError = ProcessQuitCommand(strUpcase)
            Case COMMAND_INACTIVITYTIMEOUT
                strError = ProcessQuitCommand(strUpcase)
            Case COMMAND_NAVIGATEANDQUIT
                strError = ProcessNavigationCommand(COMMAND_NAVIGATEANDQUIT)
            Case COMMAND_ITEM
                strError = ProcessItemCommand()
            Case COMMAND_STANDALONEITEM
                strError = ProcessStandAloneItemCommand()
            Case COMMAND_DISPLAY
                strError = ProcessDisplayCommand()
            Case COMMAND_INSTRUCTION
                strError = ProcessInstructionCommand()
            Case COMMAND_SIMULATION
                strError = ProcessSimulationCommand()
            Case COMMAND_FRAME
                strError = ProcessFrameCommand()
            Case COMMAND_SKIN
                strError = ProcessSkinCommand()
            Case COMMAND_REVIEW
                strError = ProcessNavigationCommand(COMMAND_REVIEW)
            Case COMMAND_ALLITEMS, COMMAND_UNANSWERED, COMMAND_INCORRECT, COMMAND_MARKED, COMMAND_FORCOMMENT, COMMAND_MARKEDCOMMENT, COMMAND_CORRECT, COMMAND_MARKEDCORRECT, COMMAND_REVIEWANSWERED, COMMAND_MARKEDINCORRECT
                Dim strNavParameters As String = Nothing
                Dim enReviewToCaller As Navigator.EnumReviewToCaller
                GetNavigateParameters(strNavParameters, enReviewToCaller)
                strError = ProcessNavigationCommand(strUpcase, strNavParameters, enReviewToCaller)
            Case COMMAND_GOTO, COMMAND_NAVTO, COMMAND_GOTOSEQ
                ' With a target type, the navigation target comes from GetNavigateParameters;
                ' otherwise Target is used as given.
                If TargetType.Length <> 0 Then
                    Dim strNewValue As String = Nothing
                    Dim enReviewToCaller As Navigator.EnumReviewToCaller
                    GetNavigateParameters(strNewValue, enReviewToCaller)
                    strError = ProcessGoToCommand(strNewValue)
                Else
                    strError = ProcessGoToCommand(Target)
                End If
            Case COMMAND_GOTOKEY, COMMAND_NAVTOKEY
                If TargetType.Length <> 0 Then
                    Dim strNewValue As String = Nothing
                    Dim enReviewToCaller As Navigator.EnumReviewToCaller
                    GetNavigateParameters(strNewValue, enReviewToCaller)
                    strError = ProcessGoToKeyCommand(strNewValue)
                Else
                    strError = ProcessGoToKeyCommand(Target)
                End If
            Case COMMAND_GOTO_SECTION
                If TargetType.Length <> 0 Then
                    Dim strNewValue As String = Nothing
                    Dim enReviewToCaller As Navigator.EnumReviewToCaller
                    GetNavigateParameters(strNewValue, enReviewToCaller)
                    strError = ProcessGoToSectionCommand(strNewValue)
                Else
                    strError = ProcessGoToSectionCommand(Target)
                End If
            Case COMMAND_ITEMREVIEW, COMMAND_ITEMREVIEWUPDATE
                strError = ProcessItemReviewCommand(strUpcase.Equals(COMMAND_ITEMREVIEWUPDATE))
            Case COMMAND_REVIEWITEM
                strError = ProcessGoToKeyCommand(Target, False, True, ReviewMode)
            Case COMMAND_VIEWITEM
                strError = ProcessGoToCommand(Target, True)
            Case COMMAND_TIMEOUT
                strError = ProcessTimeOutCommand()
            Case COMMAND_MARKCOMPLETE
                strError = ProcessMarkCompleteCommand()
            Case COMMAND_HIDDEN
                strError = GetHiddenFrameHTML()
            Case COMMAND_VIEWSCOREREPORT, COMMAND_SCOREREPORT, COMMAND_SCOREREPORTRESTART
                strError = ProcessScoreReportCommand(strUpcase)
            Case COMMAND_RESTARTSURVEY
            Case COMMAND_EXITSECTION
                strError = ProcessNavigationCommand(COMMAND_EXITSECTION)
            Case COMMAND_BEGINNINGOFSECTION
                strError = ProcessNavigationCommand(COMMAND_BEGINNINGOFSECTION)
            Case COMMAND_RESTARTSECTION
            Case COMMAND_START_NOLAUNCH
                ProcessStartNoLaunchCommand()
                strResult = ""
                Return strResult
            Case COMMAND_MARKREADONLY
                strResult = ProcessMarkReadOnlyCommand()
                Return strResult
        End Select


        ' save an entry into the startdata table
        If blnIsStart Then
            ' A start data row is written only for a fresh start.
            CreateStartData(Nothing)
        End If

        If mobjBuild.EssayIsHtml Then
            mblnEssayIsHtml = True
        End If

        If mobjNavigator.ProctorNavErrorOccurred Then
            ' The flag script is placed first in the head so it exists before other scripts run.
            strError = Utility.AddAsFirstScriptInHead(strError, Utility.NewLine +
                                              "<script>var vServerNavigationError = 1;</script>" +
                                              Utility.NewLine)
        End If


        If Not String.IsNullOrEmpty(strError) Then
            ' Replaces %resultid% and %restart% in the page. %restart% gets URI-encoded,
            ' time-based security data.
            strResult = mobjBuild.FixQueryStringData(strError).Replace("%resultid%", ResultID.ToString).Replace("%restart%", Utility.EncodeURIComponent(VELTADOR.Storage.SecureQueryString.BuildTimeBasedSecurityData(Me, 8L)))
        ElseIf strUpcase.StartsWith(COMMAND_ITEMREVIEW) Then
            ' Item review commands may return an empty body without the error page.
            strResult = ""
        Else
            ' The fallback still sets veltadorPageValidation to "loaded" so the page reports as loaded.
            strResult = "<script>var veltadorPageValidation = ""loaded"";</script>" + "An error occurred while processing this page. Please click F5 to refresh your browser."
        End If

        Return strResult

    End Function

#End Region
End Class
