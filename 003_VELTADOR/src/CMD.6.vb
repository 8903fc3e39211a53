' Handles a group of CMD commands that each produce output for one request: the score report page,
' survey item XML, media and string resources, script-generated images, the candidate picture, the
' start of a test session and background saves of posted form data. Most of them share the
' navigator in mobjNavigator, which holds the result XML and test state, and the Build object in
' mobjBuild, which turns that state into HTML or XML. Some methods create the Build object only
' when none exists, while GetSurveyResultsXML always replaces it. The start and score-report paths
' call CheckSolutionFlag first so the result carries a Solutions attribute, and set
' mblnLocalFinalSave whenever they score and complete the test. The resource methods reset
' mblnHasUncachables and then set it from the Build object, reporting whether parts of the output
' were flagged uncachable.
Imports BRIDATOR.Utilities
Imports System.Web
Imports System.Xml
Imports FACETS
Imports System.Text.RegularExpressions
Imports BRIDATOR.Data.TypeInfo
Imports System.Collections.Specialized
Imports System.Web.HttpContext
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings
Imports VELTADOR.Storage

Imports System.Security.Cryptography
Imports System.Drawing

Partial Public Class CMD

#Region "Declaration"

#Region "Local variables"

#End Region


#End Region

#Region "ProcessScoreReportCommand"
    ''' <summary>
    ''' Calls the two-argument overload with error suppression off, so a view-only request maps to
    ''' COMMAND_SCOREREPORT and any other request maps to COMMAND_SCOREREPORTRESTART.
    ''' </summary>
    Public Function ProcessScoreReportCommand(ByVal blnViewOnly As Boolean) As String
        Return ProcessScoreReportCommand(blnViewOnly, False)
    End Function

    ''' <summary>
    ''' Maps the two flags to a command string: not view-only gives the restart command, view-only
    ''' gives the plain score report, and view-only with suppressed errors gives the view command
    ''' that returns displays with the report.
    ''' </summary>
    Public Function ProcessScoreReportCommand(ByVal blnViewOnly As Boolean, blnViewOnlySuppressErrors As Boolean) As String
        If (Not blnViewOnly) Then
            Return ProcessScoreReportCommand(COMMAND_SCOREREPORTRESTART)
        ElseIf (Not blnViewOnlySuppressErrors) Then
            Return ProcessScoreReportCommand(COMMAND_SCOREREPORT)
        Else
            Return ProcessScoreReportCommand(COMMAND_VIEWSCOREREPORT)
        End If
    End Function

    ''' <summary>
    ''' Processes the Score Report, or Restart Score Report command.
    ''' </summary>
    ''' <returns>A String containing the Score Report/Restart Score Report Command's JavaScript result.</returns>
    Public Function ProcessScoreReportCommand(ByVal scoreReportCommand As String) As String

        Dim resultWasActive As Boolean = False
        ' Both flags start False, so a command string matching none of the three cases below
        ' renders like COMMAND_SCOREREPORTRESTART.
        Dim includeDisplaysWithScoreReport As Boolean = False
        Dim scoreReportRestart As Boolean = False

        Dim skinHTML As String = Nothing
        Dim itemBuild As String = Nothing

        Dim scoreTest As Boolean = False

        ' Runs before any navigation so the result XML has its Solutions attribute; it does
        ' nothing when no navigator is loaded.
        CheckSolutionFlag()

        Select Case scoreReportCommand
            Case COMMAND_SCOREREPORTRESTART
                ' The restart command leaves scoreReportRestart False, despite its name, which
                ' later keeps the navigator in normal test mode and lets the test be scored.
                scoreReportRestart = False
                includeDisplaysWithScoreReport = False

            Case COMMAND_SCOREREPORT
                ' The read-only review path is taken here only when the request is a start; an
                ' in-session request behaves like the restart command.
                scoreReportRestart = Me.IsStart
                includeDisplaysWithScoreReport = False

            Case COMMAND_VIEWSCOREREPORT
                ' The view command always uses read-only review, returns the report together with
                ' the item displays, and suppresses errors in the returned HTML at the end.
                scoreReportRestart = True
                includeDisplaysWithScoreReport = True
        End Select

        With mobjNavigator

            ' Token checks and answer updates apply only to in-session requests; a start request
            ' goes straight to building the page.
            If (Not Me.IsStart) Then
                'Re-enabling guid check using result stored guid
                If .GuidValidated(True) Then
                    Me.ValidationGuid = .ValidationGuid
                    ' The report page must carry the new token too, or the next request is refused.
                    Me.mobjBuild.ValidationGuid = .ValidationGuid
                    ''Only update the result if the current page is not marked read only
                    ''Answers may be sent for a read only page during scoring
                    If (Not .CurrentPageIsReadOnly OrElse .CommentMode OrElse .IsComplete) Then

                        ' Captured once and reused by both checks below, so the read-only marking
                        ' before UpdateResult and the attribute writes after it rely on the same
                        ' value.
                        Dim hasRetried As Boolean = .CurrentPageHasRetries

                        'specified item navigation - Mark as read only
                        If (hasRetried AndAlso .SpecifiedItemsNavigation AndAlso Not .IgnoreReviewDeliveryMode) Then
                            ' Tells UpdateResult to treat this page as read only when it had
                            ' retries under specified item navigation and review delivery mode is
                            ' not ignored.
                            .ProcessMarkReadOnlyCommand = True
                        Else
                            .ProcessMarkReadOnlyCommand = False
                        End If

                        Dim isTimed As Boolean = .IsTimed
                        .UpdateResult(False, False, False, False, False)

                        'Ignore Review Delivery Mode check added in the following if block:
                        If (hasRetried AndAlso .SpecifiedItemsNavigation AndAlso Not .IgnoreReviewDeliveryMode) Then
                            'New UpdateResult overload was called
                            'the overload calls the ProcessLogic() method which 
                            'recalculates the test so set the property to false because it
                            'is getting recalculated below.
                            .ProcessMarkReadOnlyCommand = False

                            'score any tests with successive umarking of read only rather than
                            'checking to see if the last item didn't have answers (when marking an item read only
                            'answers are automatically cleared in 'UnAppliedAnswers' - if they existed, this check 
                            'would never work.
                            VELTADORUtility.SetCascadingAttribute(.CurrentPage.XMLResultElement, "ronly", "True")
                            ' Stores the review-only delivery option as its integer value in the
                            ' page's Del attribute, next to the cascaded ronly flag.
                            VELTADORUtility.SetAttributeValue(.CurrentPage.XMLResultElement, "Del", Convert.ToString(CInt(Navigator.DeliverableOptions.delvOnlyReviewAllowed)))
                        End If
                    Else

                        ' A read-only page outside comment mode and outside a completed test gets
                        ' only the read-only update.
                        .UpdateReadOnlyResult(False, False, False, False)

                    End If

                    'Close the test if irregularity was triggered
                    If (.TriggeredIrregularityId > 0) Then
                        ' Only a normal-mode test is scored and flagged complete here; in every
                        ' mode skinHTML is set, which skips the page rebuild below.
                        If (.TestMode = Navigator.EnumTestMode.etmNormal) Then
                            ' CompleteClose selects the overload that takes True as a second
                            ' argument.
                            If (.CompleteClose) Then
                                .ScoreTestAndSetCompleteFlag(True, True)
                            Else
                                .ScoreTestAndSetCompleteFlag(True)
                            End If
                            mblnLocalFinalSave = True
                        End If
                        skinHTML = GetCloseBrowserScript("IRREGULARITY")
                    End If
                Else


                    ' Grace path for a failed check: if the token sent equals the last one issued
                    ' and the result changed under five minutes ago, the request is treated as a
                    ' refresh. Example: a second score report request 30 seconds after the first
                    ' restores the result's stored token and returns an auto-refresh script
                    ' instead of closing the browser.
                    If .LastValidationGuid = .ValidationGuid Then
                        If (DateTime.Now - .ResultLastModified).TotalMinutes < 5 Then
                            .ValidationGuid = .ResultValidationGuid
                            Me.ValidationGuid = .ResultValidationGuid
                            mobjBuild.ValidationGuid = .ResultValidationGuid
                            'When two invocations of a score report happen close together, you may get a validation data indicator
                            'this code treats the score report command execution as a refresh-refresh the guid then continue as normal
                            'if the guid doesn't validate for some other reason (the timestamp fails or the guid values really don't match because
                            'something did change on the navigator, the close browser command occurs on its own
                            mblnGuidInvalid = True
                            skinHTML = GetAutoRefreshScript(String.Empty)
                            ' Jumps over the close-browser script and the guid violation log;
                            ' skinHTML is already set, so no page is rebuilt either.
                            GoTo NO_INVALID_GUID_PROCESSING
                        End If
                    End If
                    ' Reached when the token fails and the grace path does not apply, including
                    ' when the result was last modified five or more minutes ago.
                    mblnGuidInvalid = True
                    'Guid validation false, display close browser script
                    skinHTML = GetInvalidGuidCloseScript()

                    Utility.LogMessage(ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & ResultID.ToString() & ", but was stopped due to an invalid security Guid.")

                End If


            End If


' Every path rejoins here; a non-empty skinHTML from the irregularity, grace or invalid-token
' branches is returned as it stands.
NO_INVALID_GUID_PROCESSING:


            'Only rebuild the page if a previous invalid guid processing was not applied
            If (String.IsNullOrEmpty(skinHTML)) Then
                'set navigator print/view only mode
                .IncludeDisplaysWithScoreReport = includeDisplaysWithScoreReport



                'set final save
                scoreTest = (Not ((Me.IsStart OrElse scoreReportRestart) AndAlso (scoreReportRestart OrElse .IsComplete OrElse .TestMode <> Navigator.EnumTestMode.etmNormal))) OrElse
                      (.RestartInstruction = Navigator.EnumRestartInstruction.LeaveComplete AndAlso .RequestObject.IsPost)

                If (scoreReportRestart) Then
                    'set the test mode
                    .TestMode = Navigator.EnumTestMode.etmReadOnlyReview
                    ' Read-only review also sets IgnoreHideScoreReport on the navigator, so the
                    ' report is shown in review.
                    .IgnoreHideScoreReport = True
                    'If performing an end of test restart, perform a restart command
                    If (scoreTest AndAlso StartTypeID <= 4) Then
                        'arrived via end of test restart
                        StartTypeID = 6
                    End If
                Else
                    'set the test mode
                    .TestMode = Navigator.EnumTestMode.etmNormal
                    ' In normal mode a StartTypeID of 4 or less becomes 6 whether or not this
                    ' request scores; in the review branch above it changes only when scoreTest is
                    ' True.
                    If (StartTypeID <= 4) Then
                        'arrived via end of test restart
                        StartTypeID = 6
                    End If
                End If

                ' Moves the navigator to the score report page; the skin and item built afterwards
                ' read from this page.
                .GoToScoreReport(scoreReportRestart)

                If Not scoreReportRestart Then
                    ' The SRO attribute on the result root decides navigation tags: 0 or 1 hides
                    ' them only on a start request, any other number shows them, and a missing or
                    ' non-numeric value leaves the Build object's current setting.
                    Dim dot As String = VELTADORUtility.GetAttributeValue(.ResultXml.DocumentElement, "SRO", "")
                    If Not String.IsNullOrEmpty(dot) AndAlso Utility.IsStringNumeric(dot, Nothing) Then
                        Dim scoreReportOption As Integer = Convert.ToInt32(dot)
                        If scoreReportOption = 0 OrElse scoreReportOption = 1 Then
                            mobjBuild.IgnoreNavigationTags = Me.IsStart
                        Else
                            mobjBuild.IgnoreNavigationTags = False
                        End If
                    End If
                Else
                    ' Review always hides navigation tags.
                    mobjBuild.IgnoreNavigationTags = True
                End If
                'set output options
                mobjBuild.IgnoreCache = IgnoreCache
                mobjBuild.TestOptions = TestOptions
                mobjBuild.TestOverrides = TestOverrides
                mobjBuild.CustomOptions = CustomOptions
                mobjBuild.UIStyle = UIStyle
                mobjBuild.ContainerVersion = ContainerVersion
                mobjBuild.ErrorUrl = ErrorUrl
                mobjBuild.FormID = FormID
                mobjBuild.Flags = Flags
                ' UI and zoom are disabled only in read-only review.
                mobjBuild.DisableUIAndZoom = scoreReportRestart
                mobjBuild.DeliveryModes = DeliveryModes

                'Suppress regular skin and build the score report only prompt


                If (Not includeDisplaysWithScoreReport) Then
                    ' In the view path no skin is built; the report item itself becomes the
                    ' returned HTML below.
                    skinHTML = mobjBuild.BuildSkin()
                End If

                If Not (.CurrentPage.Items Is Nothing) AndAlso (.CurrentPage.Items.Count > 0) Then
                    'Build the score report prompt.
                    itemBuild = mobjBuild.BuildItem()
                Else
                    ' With no items on the report page, a no-score-report script takes the place
                    ' of the item HTML.
                    itemBuild = GetNoScoreReportScript()
                End If

                'if displayed with score report we've generated two prompts, one for score report (this item) and another for the last item (skinHTML)
                'when run together, score report is skinHTML, prompts are appended.
                If (includeDisplaysWithScoreReport) Then
                    skinHTML = itemBuild
                    itemBuild = String.Empty
                    'For whatever reason, Scoring a Test, moving to Score Report with a Comment, and then deleting the Comment causes state issues 
                    'if we leave IncludeDisplaysWithScoreReport set to True for Comment related requests that may follow.
                    .IncludeDisplaysWithScoreReport = False
                End If

                ' Captured before scoring so the saves below receive the active state as it was
                ' before ScoreTestAndSetCompleteFlag ran.
                resultWasActive = .ResultIsActive

                'score test if applicable
                If scoreTest Then

                    .ScoreTestAndSetCompleteFlag(False)

                    ' Set whenever this request has scored the test, as in the irregularity path
                    ' above and the start-close path.
                    mblnLocalFinalSave = True

                End If

                'Update the answers, scoring, etc.

                If Me.IsStart Then
                    ' Only start requests save here, each with 99 as the third argument;
                    ' in-session requests get no save in this method beyond the UpdateResult call
                    ' above. The view path skips the save and only suppresses errors in the
                    ' returned HTML.
                    If scoreReportRestart Then
                        If Not includeDisplaysWithScoreReport Then
                            .Save("Viewing Score Report", resultWasActive, 99, itemBuild, False, False, False, _
                                  ValidationGuid, "", False)
                        Else
                            skinHTML = Utility.SuppressErrors(skinHTML)
                        End If
                    Else
                        ' The restart save passes scoreTest as the seventh argument, where the
                        ' review save passes False.
                        .Save("Restarting Score Report", resultWasActive, 99, itemBuild, False, False, scoreTest, _
                              ValidationGuid, "", False)
                    End If
                Else
                    If scoreReportRestart AndAlso includeDisplaysWithScoreReport Then
                        ' In-session view requests also have errors suppressed, but nothing is
                        ' saved.
                        skinHTML = Utility.SuppressErrors(skinHTML)
                    End If
                End If
            End If
        End With

        ' Holds the rebuilt page, or the close, refresh or irregularity script set earlier.
        Return skinHTML

    End Function
#End Region

#Region "GetSurveyResultsXML"
    ''' <summary>
    ''' Processes the GetSurveyResultsXML command.
    ''' </summary>
    ''' <returns>A Xml String with Survey Data.</returns>
    ''' 

    Public Function GetSurveyResultsXML() As String

        Dim prefix As String = Nothing
        Dim suffix As Short
        Dim scope As String = Nothing
        Dim itemId As String = ""
        ' Only the prefix from the split URID is used, to build the item URIDs below.
        VELTADORUtility.SplitURID(Me.URID, prefix, suffix, scope, itemId)

        Dim Items As String = Nothing
        Dim uridPrefix As String = prefix & "/"


        Dim responses As DataSet = Me.Storage.GetSurveyItemsBySurveyId(SurveyID)
        ' A missing or empty result set yields an empty Survey element, so the Remove call below
        ' never runs on a list that was never started.
        If (responses Is Nothing OrElse responses.Tables(0).Rows.Count = 0) Then
            Return "<Survey />"
        End If

        For Each row As DataRow In responses.Tables(0).Rows
            ' Items starts as Nothing, which the & operator treats as an empty string, so the list
            ' gains a leading semicolon. Example: prefix ABC and rows 10 and 11 give
            ' ;ABC/10;ABC/11, and the Remove below drops the first character to leave
            ' ABC/10;ABC/11.
            Items = Items & ";" & uridPrefix & row.Item(0).ToString()
        Next

        Items = Items.Remove(0, 1)

        ' A new Build object replaces any existing one, so settings from an earlier command on
        ' this instance are not carried over; no navigator is attached to it.
        mobjBuild = New Build
        With mobjBuild
            .UserAgent = Me.UserAgent
            .StorageObject = Me.Storage
            .Language = Me.Language
            .IgnoreCache = IgnoreCache
            .IgnoreITSProtocolParsing = IgnoreITSProtocolParsing
            .TestOptions = TestOptions
            .TestOverrides = TestOverrides
            .CustomOptions = CustomOptions
            .UIStyle = UIStyle
            .ContainerVersion = ContainerVersion
            .ErrorUrl = Me.ErrorUrl
            .ProgramID = Me.ProgramID
            .ResultID = Me.ResultID
            .FormID = Me.FormID
            .Flags = Flags
            .DeliveryModes = DeliveryModes
            .ValidationGuid = ValidationGuid
            .MediaUrlOverride = MediaUrlOverride
            .OverrideCheckStatusInterval = OverrideCheckStatusInterval
            .Html5Strict = Html5Strict
            .MetaIE = MetaIE
            .Scrambled = Scrambled
            .QueryOptions = QueryOptions
            .EnableCutCopyPaste = EnableCutCopyPaste
            .UsesAdminPassword = UsesAdminPassword
            .ExtendableQueryString = ExtendableQueryString
        End With

        ' The XML built for all listed items is wrapped in a single Survey element.
        Return "<Survey>" & mobjBuild.BuildXML(Items) & "</Survey>"

    End Function

#End Region

#Region "ProcessMedia"

    ''' <summary>
    ''' AllowsUnsecuredCaching goes to the storage lookup by reference; IsStringData tells the
    ''' caller whether the returned bytes are text produced by this method.
    ''' </summary>
    Public Function ProcessMedia(
           Optional ByRef AllowsUnsecuredCaching As Boolean = False,
           Optional ByRef IsStringData As Boolean = False) As Byte()
        Dim data As Byte() = Storage.GetResourceData(Me.URID, Me.Language, AllowsUnsecuredCaching)

        ' Element resources are rendered from the result, string resources are text with
        ' placeholders, and any other type is returned as the raw stored bytes.
        mblnIsElementResource = (Storage.ResourceType = EnumResourceTypes.rtElement)
        IsStringData = (mblnIsElementResource OrElse (Storage.ResourceType = EnumResourceTypes.rtStringResource))

        ' Text processing runs only when the lookup returned data; otherwise Nothing is returned
        ' with IsStringData still describing the resource type.
        If (IsStringData AndAlso Not data Is Nothing) Then

            ' An existing Build object is reused with all its settings; a new one takes Scrambled
            ' from the URID's content type.
            If (mobjBuild Is Nothing) Then
                'Create Build Object
                mobjBuild = New Build
                With mobjBuild
                    .UserAgent = Me.UserAgent
                    .StorageObject = Me.Storage
                    .Language = Me.Language
                    .IgnoreITSProtocolParsing = IgnoreITSProtocolParsing
                    .IgnoreCache = IgnoreCache
                    .TestOptions = TestOptions
                    .TestOverrides = TestOverrides
                    .CustomOptions = CustomOptions
                    .ErrorUrl = ErrorUrl
                    .UIStyle = UIStyle
                    .ContainerVersion = ContainerVersion
                    .ProgramID = ProgramID
                    .ResultID = ResultID
                    .FormID = FormID
                    .Flags = Flags
                    .DeliveryModes = mlngDeliveryModes
                    .ValidationGuid = ValidationGuid
                    .MediaUrlOverride = MediaUrlOverride
                    .OverrideCheckStatusInterval = OverrideCheckStatusInterval
                    .Html5Strict = Html5Strict
                    .MetaIE = MetaIE
                    .UsesAdminPassword = UsesAdminPassword
                    .ExtendableQueryString = ExtendableQueryString

                    'set scramble data to false for script files (i.e., javascript, vbscript, css).
                    Select Case Utility.GetContentType(Me.URID)

                        ' Script and stylesheet content types are never scrambled, whatever this
                        ' request's Scrambled setting is.
                        Case "application/olescript", "application/postscript", "application/x-javascript", "text/scriptlet", "text/css"
                            .Scrambled = False
                        Case Else
                            .Scrambled = Me.Scrambled

                    End Select

                    .QueryOptions = QueryOptions
                    .EnableCutCopyPaste = EnableCutCopyPaste
                End With
            End If
            mblnHasUncachables = False
            Dim stringData As String = String.Empty
            If (Not mblnIsElementResource) Then
                ' String resources are decoded as UTF-16 (Encoding.Unicode) and completed for this
                ' result before query strings are fixed; the output below is encoded as UTF-8.
                stringData = mobjBuild.FixQueryStringData(mobjBuild.GetCompletedString(Encoding.Unicode.GetString(data), ResultID))
            Else
                'make sure we have an instance of the current result so we can build the results from the elements.

                'create new empty navigator
                CreateNavigator(False)

                'set the navigator on the build object 
                mobjBuild.NavigatorObject = mobjNavigator

                'get data for element.
                stringData = mobjBuild.FixQueryStringData(mobjBuild.BuildDisplay(Me.URID))
            End If


            'guids should never be specified as cachable cookies.
            data = System.Text.Encoding.UTF8.GetBytes(stringData.Replace("%resultid%", Me.ResultID.ToString()).Replace("%restart%", Utility.EncodeURIComponent(
                SecureQueryString.BuildTimeBasedSecurityData(Me, 8))))

            ' Read after all building, so an uncachable part found while rendering either kind of
            ' resource is reported.
            mblnHasUncachables = mobjBuild.HasUncachables
        End If

        If (Not IsStringData) Then
            IsStringData = mblnIsElementResource
        End If

        ' Text resources come back UTF-8 encoded with %resultid% and %restart% replaced; other
        ' resources come back unchanged.
        Return data
    End Function
#End Region

#Region "ProcessImageScript"

    ''' <summary>
    ''' Runs the stored script's GetImage function against a fresh navigator and returns the bytes
    ''' it produces.
    ''' </summary>
    Public Function ProcessImageScript() As Byte()

        Dim scriptText As String
        Dim data As Byte()
        Dim scriptBlock As ITS.Scripting.Script
        Dim engine As ITS.Scripting.ScriptEngine = Nothing

        Try

            'create new empty navigator

            CreateNavigator(False)

            'get script text
            scriptText = Me.Storage.GetString(Me.URID, "ENU")

            'create script engine
            engine = New ITS.Scripting.ScriptEngine(Me.ScriptLanguage.ToLowerInvariant)
            ' The script sees the navigator and its ScriptingObject as the globals Navigator and
            ' ScriptVariables; the script text is always read with ENU as the language, and the
            ' engine's language name is lowercased with the invariant culture.
            engine.SetGlobalItem("ScriptVariables", mobjNavigator.ScriptingObject)
            engine.SetGlobalItem("Navigator", mobjNavigator)

            'get the script block
            scriptBlock = engine.Parse(scriptText)

            'run "GetImage" script function
            data = scriptBlock.CallMethod("GetImage", Me.Parameters)

        Catch ex As ITS.Scripting.ScriptException

            ' Script errors are rewrapped as a plain Exception whose message lists number, source,
            ' description, line, column and text, each on its own tab-indented line, with the
            ' script error kept as the inner exception.
            Dim message As New StringBuilder

            message.Append("ProcessImageScript Script Error")
            message.Append(Utility.NewLine)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Number: ")
            message.Append(ex.Number)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Source: ")
            message.Append(ex.Source)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Description: ")
            message.Append(ex.Description)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Line: ")
            message.Append(ex.Line)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Column: ")
            message.Append(ex.Column)
            message.Append(Utility.NewLine)
            message.Append(Utility.TabChar)
            message.Append("Text: ")
            message.Append(ex.Text)
            message.Append(Utility.NewLine)

            Throw New Exception(message.ToString, ex)

        Catch ex2 As Exception
            ' Any other exception propagates unchanged.
            Throw

        Finally

            'destroy engine
            If Not engine Is Nothing Then
                ' The engine is disposed on every path, including both rethrows.
                engine.Dispose()
            End If

        End Try

        ' Only reached when the script call succeeded, so data is assigned here.
        Return data

    End Function

#End Region


#Region "ProcessCandidatePicture"
    Public Function ProcessCandidatePicture() As Byte()
        Dim extension As String = ""
        ' The picture is resized to fit Width by Height while keeping its aspect ratio. Arguments
        ' are evaluated left to right, so extension is read after the inner call and any value the
        ' lookup writes into it reaches the resizer.
        Dim data As Byte() = Pictures.GetSizedPictureMaintainRatio(Me.Storage.GetCandidatePicture(ResultID, extension), extension, Width, Height)
        ' The content type is derived from a made-up file name; an extension of png gives
        ' image.png.
        SetContentTypeFromURID("image." & extension)
        Return data
    End Function
#End Region


#Region "ProcessString"
    Public Function ProcessString() As String
        Dim result As String = String.Empty
        ' The navigator is created only together with a new Build object; when a Build object
        ' already exists, neither is replaced.
        If (mobjBuild Is Nothing) Then

            'create new empty navigator
            CreateNavigator(False)

            'Create Build Object
            mobjBuild = New Build
            With mobjBuild
                .UserAgent = Me.UserAgent
                .StorageObject = Me.Storage
                .Language = Me.Language
                .NavigatorObject = mobjNavigator
                .IgnoreITSProtocolParsing = IgnoreITSProtocolParsing
                .IgnoreCache = IgnoreCache
                .TestOptions = TestOptions
                .TestOverrides = TestOverrides
                .CustomOptions = CustomOptions
                .ErrorUrl = ErrorUrl
                .UIStyle = UIStyle
                .ContainerVersion = ContainerVersion
                .ProgramID = ProgramID
                .ResultID = ResultID
                .FormID = FormID
                .Flags = Flags
                .DeliveryModes = mlngDeliveryModes
                .ValidationGuid = ValidationGuid
                .MediaUrlOverride = MediaUrlOverride
                .OverrideCheckStatusInterval = OverrideCheckStatusInterval
                .Html5Strict = Html5Strict
                .MetaIE = MetaIE
                .Scrambled = Scrambled
                .QueryOptions = QueryOptions
                .EnableCutCopyPaste = EnableCutCopyPaste
                .UsesAdminPassword = UsesAdminPassword
                .ExtendableQueryString = ExtendableQueryString
            End With
        End If
        ' Reset before the pipeline; both the presentation-tag step and the Build object can set
        ' it again.
        mblnHasUncachables = False
        ' Pipeline from the inside out: load the string for URID and Language, resolve ITS
        ' protocol references using cache keys built from the request's options, secure links for
        ' ResultID, fix query strings, then apply conditional presentation tags.
        Dim stringData As String = Me.GetHtmlParsedPresentationTags(mobjBuild.FixQueryStringData(mobjBuild.ParseSecuredLinks(mobjBuild.ParseITSProtocol(Me.Storage.GetString(URID, Language), Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)), ResultID)))
        mblnHasUncachables = mblnHasUncachables OrElse mobjBuild.HasUncachables

        ' Placeholders are replaced after all parsing, so their values never pass through the tag
        ' parser.
        Return stringData.Replace("%resultid%", Me.ResultID.ToString()).Replace("%restart%", Utility.EncodeURIComponent(SecureQueryString.BuildTimeBasedSecurityData(Me, 8)))
    End Function
    Private Function GetHtmlParsedPresentationTags(html As String) As String

        ' Detects whether conditional tags changed the HTML by comparing hash codes before and
        ' after; since strings are immutable, a different hash means the call replaced html
        ' through a ByRef parameter. A change marks the output uncachable because it then depends
        ' on the request's style, options and navigator.
        Dim preHash As Integer = html.GetHashCode()

        Utility.ParseConditionalHtmlPresentationTags(html, Me.UIStyle, Me.TestOptions, Me.UserAgent, False, Me.QueryOptions, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.mobjNavigator)

        If (preHash <> html.GetHashCode()) Then
            mblnHasUncachables = True
        End If
        Return html
    End Function
#End Region

#Region "ProcessStartNoLaunch"
    ''' <summary>
    ''' Records a start without rendering anything: the solutions flag is set and the start record
    ''' is created with no item HTML.
    ''' </summary>
    Private Sub ProcessStartNoLaunchCommand()
        CheckSolutionFlag()
        CreateStartData(Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the result's Solutions attribute unless SolutionsOverride already has a value. With
    ''' solutions allowed, the value comes from WhenSolution on the root Props group of the test
    ''' XML, so WhenSolution="2" gives Solutions="2" and a missing attribute gives 0; otherwise
    ''' Solutions is 0.
    ''' </summary>
    Private Sub CheckSolutionFlag()
        ' Without a navigator there is no result XML to change.
        If (Me.mobjNavigator Is Nothing) Then
            Return
        End If

        Dim resultElement As XmlElement = mobjNavigator.ResultXml.DocumentElement
        If (String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(resultElement, "SolutionsOverride", ""))) Then
            If Me.AllowSolutions Then
                Dim Props As XmlElement = CType(Me.mobjNavigator.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
                Dim defaultPreference As Int32 = 0
                Dim whenSolution As XmlAttribute = Props.GetAttributeNode("WhenSolution")
                If (Not whenSolution Is Nothing) Then
                    ' Parsed as Int16 and widened, so a value outside the Int16 range throws.
                    defaultPreference = Convert.ToInt16(whenSolution.Value)
                End If
                VELTADORUtility.SetAttributeValue(resultElement, "Solutions", defaultPreference.ToString())
            Else
                VELTADORUtility.SetAttributeValue(resultElement, "Solutions", "0")
            End If
        End If
    End Sub

#Region "ProcessStartCommand"
    ''' <summary>
    ''' Positions the navigator for a start or restart, renders the skin and first item, and records
    ''' the start, returning the startup HTML or a close script. createResult chooses between
    ''' creating a new result and saving a start record for an existing one; isStartMediaCache
    ''' selects a pass that checks the token and saves state but records no start.
    ''' </summary>
    Private Function ProcessStartCommand(ByVal createResult As Boolean, ByVal isStartMediaCache As Boolean) As String
        Dim vbrStartupScript As String = String.Empty
        Dim ItemHTML As String = String.Empty
        Dim doScoreTest As Boolean
        Dim mainProcessingNumber As Short
        Dim isTotalAdaptiveTest As Boolean = False
        Dim currentLocation As String = String.Empty
        Dim itemObjectType As Long = 0
        Dim completeStatePaused As Boolean = False

        With Me.mobjNavigator
            ' Default the start current number to the first location. In case it is changed due to Start Here.

            mainProcessingNumber = .ResultStartNumber
            .SessionPaused = False


            CheckSolutionFlag()

            If (mainProcessingNumber > 1) AndAlso (.CurrentPageIsInAIRAdaptiveSection) Then

                ''  so restartAIRAdaptiveSection always exits to the same page
                ''       which is not necessarily the current page
                ''       hence the call to restart will always call a nav to Next
                ''
                ''  in order for the first page to be rendered, MoveToFirstItem
                ''     cannot be called, but instead the call to .Restart() internally calls
                ''     MoveToPageInsideAdaptiveSection to move the navigation pointer
                ''     to the current page.

                ''get the next available page which allows access
                .RestartAIRAdaptiveSection(menumStartNavigation)

                If (Not .CurrentPage.Items Is Nothing) AndAlso (.CurrentPage.Items.Count > 0) Then
                    ' Items is indexed from 1. An object type of 16 or 8 on the first item of an
                    ' incomplete normal-mode test marks the test as total adaptive, which later
                    ' scores it instead of saving a start record.
                    itemObjectType = CType(.CurrentPage.Items.Item(1), Item).ObjectType
                End If
                If (Not .IsComplete) AndAlso (.TestMode = Navigator.EnumTestMode.etmNormal) AndAlso (itemObjectType = 16 OrElse itemObjectType = 8) Then
                    isTotalAdaptiveTest = True
                End If
            Else
                ''get the next available page with items

                If (TestMode = Navigator.EnumTestMode.etmNormal) Then

                    .TestMode = Navigator.EnumTestMode.etmNormal

                    If (Not .CompleteClose) Then

                        ' A finished session resumes on its last item; otherwise the navigator
                        ' moves in the requested start direction.
                        If .SessionComplete() Then
                            .MoveToLastItem()
                        Else
                            .Navigate(menumStartNavigation, "", Navigator.EnumReviewToCaller.Normal)
                        End If

                    Else
                        ' With CompleteClose set, navigation is skipped and the test is closed
                        ' below.
                        completeStatePaused = True
                    End If
                Else

                    .TestMode = Navigator.EnumTestMode.etmReadOnlyReview

                    If (Not .CompleteClose) Then
                        If .SessionComplete() Then
                            .MoveToLastItem()
                        Else
                            .Navigate(menumStartNavigation, "", Navigator.EnumReviewToCaller.Normal)
                        End If
                    Else
                        completeStatePaused = True
                    End If

                End If

            End If

            If (Not completeStatePaused) AndAlso (Not .CurrentPage.Items Is Nothing) AndAlso (.CurrentPage.Items.Count > 0) Then

                ' Media-cache pass with a failing token returns the close script; a normal pass
                ' with a MediaCheckFile returns the local cache setup HTML in place of the skin;
                ' otherwise the skin and item are built.
                If (isStartMediaCache AndAlso Not .GuidValidated(True)) Then
                    vbrStartupScript = GetInvalidGuidCloseScript()
                ElseIf (Not isStartMediaCache AndAlso Not String.IsNullOrEmpty(Me.MediaCheckFile)) Then
                    vbrStartupScript = GetSetLocalCacheUrlHtml()
                Else
                    'get skin HTML
                    vbrStartupScript = mobjBuild.BuildSkin()

                    ' Item HTML is built when a result exists, or when none of the bits in that
                    ' option mask are set in the navigator's test options.
                    If (.ResultID <> 0 OrElse (mobjNavigator.TestOptions And 167772160L) = 0) Then

                        'get navigation or review display
                        If ((Not .CurrentPage.IsReview)) Then
                            ItemHTML = mobjBuild.BuildItem()
                        Else
                            ItemHTML = mobjBuild.BuildReview()
                        End If
                    End If

                    If isStartMediaCache Then
                        'save state of start... ResultID is 0 until start is completed.
                        doScoreTest = .ResultIsActive
                        currentLocation = mobjBuild.CurrentLocation
                        ' This save passes the Build object's current number and True as the
                        ' seventh argument.
                        .Save(currentLocation, doScoreTest, 99, ItemHTML, False, False, True, .ValidationGuid, mobjBuild.CurrentNumber, False)
                    End If

                End If

                If Not isStartMediaCache Then
                    doScoreTest = .ResultIsActive
                    currentLocation = mobjBuild.CurrentLocation
                    If (mainProcessingNumber > 1) Then
                        ' Counts the restart on the page the navigator landed on.
                        .CurrentPage.IncrementRestartCount()
                    End If
                End If

            Else

                'Close the test
                If .TestMode = Navigator.EnumTestMode.etmNormal Then
                    ' Pages without items, or a CompleteClose, end the session: normal mode scores
                    ' and flags the test complete, then the close script is returned and no start
                    ' record is written.
                    If (Not .CompleteClose) Then
                        .ScoreTestAndSetCompleteFlag(True)
                    Else
                        .ScoreTestAndSetCompleteFlag(True, True)
                    End If
                    mblnLocalFinalSave = True
                End If
                vbrStartupScript = GetCloseBrowserScript(COMMAND_START)
                ' Skips all start-record code.
                GoTo FUNCTION_EXIT
            End If
        End With


        If Not isStartMediaCache Then
            If (createResult) Then

                ' New results are created through CreateStartData, which runs at most once per
                ' instance.
                CreateStartData(ItemHTML)

            Else

                ' The resource date comes from the template URID when the test XML names one,
                ' otherwise from the test URID.
                Dim templateUrid As String = VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "TemplateUrid", "")
                Dim hasTemplateUrid As Boolean = Not String.IsNullOrEmpty(templateUrid)
                Dim resourceDate As DateTime = DateTime.MinValue

                If (Not hasTemplateUrid) Then
                    resourceDate = Storage.GetResourceDateTimeFromURID(mobjNavigator.TestURID)
                Else
                    resourceDate = Storage.GetResourceDateTimeFromURID(templateUrid)
                End If


                Dim MinutesRemaining As Integer = -1

                If (mobjNavigator.IsTimed) Then
                    MinutesRemaining = mobjNavigator.TimeRemaining
                    ' The two integer divisions equal one division by 60000 with truncation:
                    ' 150000 becomes 2500 and then 2. An untimed test records -1.
                    MinutesRemaining = MinutesRemaining \ 60
                    MinutesRemaining = MinutesRemaining \ 1000
                End If

                If Not isTotalAdaptiveTest Then

                    ' A zero ResultID takes the local result ID when one is set.
                    If LocalResultID <> 0 AndAlso ResultID = 0 Then
                        'A Local ResultID was specified.  Set the ResultID to the local ResultID
                        ResultID = LocalResultID
                    End If


                    ' Setting new guid for a new start here

                    Dim Guid As String = Nothing
                    ' A fresh uppercase guid is recorded only for an error-free start; with a
                    ' start error Nothing is passed.
                    If (StartError = 0) Then
                        Guid = System.Guid.NewGuid.ToString.ToUpperInvariant()
                    End If

                    'do start state
                    Storage.SaveStartRecord(ResultID, mobjNavigator.ResultStartNumber, mstrBrowser, mstrBrowserVersion, _
                            mstrOperatingSystem, VideoResolution, Colors, BrowserLanguage, "", IPAddress, mstrStationNumber, _
                            0, mobjNavigator.ResultXml, ItemHTML, TestType, ValidationGuid, False, False, resourceDate, _
                            VELTADORVersion, UserAgent, StartError, currentLocation, mstrSecureBrowserVersion, _
                            mstrSecureBrowserIdentifier, mintJavascriptErrorLine, mstrJavascriptErrorUrl, _
                            mstrJavascriptErrorMsg, Guid, mlngResultMethodID, _
                            mstrPropertiesXml, mobjNavigator.Answers, mobjBuild.CurrentNumber, _
                            mobjNavigator.CurrentNavigation, StartTypeID, MinutesRemaining, mobjNavigator.LastModificationApplied, _
                            UserID, LocalServerID, Wireless, ErrorSeen, ErrorItems, ErrorLocation, MediaUrlOverride, Country, _
                            Region, City, Postal, FormID, mobjNavigator.TestXml, IsSecure, IsRemoteDesktopEnabled, mobjNavigator.ActiveSessionID)

                Else


                    ' A total adaptive start saves no start record; the test is scored and flagged
                    ' complete at once.
                    mobjNavigator.ScoreTestAndSetCompleteFlag(True)
                    mblnLocalFinalSave = True

                End If

            End If

        End If
FUNCTION_EXIT:
        Return vbrStartupScript

    End Function
#End Region

#Region "CreateStartData"
    ''' <summary>
    ''' Creates the result record once per CMD instance from the navigator's state and the request
    ''' details, then points the navigator and Build object at the new ResultID. itemHtml may be
    ''' Nothing, as when called from ProcessStartNoLaunchCommand.
    ''' </summary>
    Private Sub CreateStartData(itemHtml As String)
        If (mblnCreateStartDataCalled = False) Then

            ' Set before any work, so a later call returns at once even if this one throws.
            mblnCreateStartDataCalled = True
            Dim templateUrid As String = VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "TemplateUrid", "")
            Dim hasTemplateUrid As Boolean = Not String.IsNullOrEmpty(templateUrid)
            Dim resourceDate As DateTime = DateTime.MinValue

            If (Not hasTemplateUrid) Then
                ' The fallback here is this command's URID, where ProcessStartCommand uses the
                ' test URID.
                resourceDate = Storage.GetResourceDateTimeFromURID(URID)
            Else
                resourceDate = Storage.GetResourceDateTimeFromURID(templateUrid)
            End If

            Dim MinutesRemaining As Integer = -1

            If (mobjNavigator.IsTimed) Then
                MinutesRemaining = mobjNavigator.TimeRemaining
                MinutesRemaining = MinutesRemaining \ 60
                MinutesRemaining = MinutesRemaining \ 1000
            End If

            ' Nothing for a DateTime is DateTime.MinValue, which is what is sent when the first
            ' question is not to be stamped.
            Dim FirstQuestionSeenOnStart As DateTime = Nothing
            ' These counts start at 0 and are filled by GetFormStatistics.
            Dim currentPageLoadCount As Int32 = Nothing
            Dim currentItemLoadCount As Int32 = Nothing
            Dim currentRetryCount As Int32 = Nothing
            mobjNavigator.GetFormStatistics(currentPageLoadCount, currentItemLoadCount, currentRetryCount)
            If mobjNavigator.SetFirstQuestionSeenOnStart Then
                FirstQuestionSeenOnStart = DateTime.Now
            End If

            Dim dynamicTestXml As XmlDocument = Nothing
            Dim reportingGroupData As Byte() = Nothing

            ' Dynamic test XML and reporting group data are sent only when the navigator asks for
            ' them; the flag is cleared once the record exists.
            If (mobjNavigator.UpdateDynamicTestXml) Then
                dynamicTestXml = mobjNavigator.TestXml
                reportingGroupData = mobjNavigator.Scoring.GetReportingGroupData()
            End If

            ' Make sure the LocalResultID is set before calling in to create the result
            Storage.LocalResultID = LocalResultID

            'do start state
            Me.ResultID = Storage.CreateStartRecord(mlngCandidateID, mlngFormID, mstrLanguage, mlngRegistrationID, _
                mlngRegistrationTestID, mlngAppointmentID, mlngCenterUserID, mlngOrderProductID, mblnDemoResult, _
                mblnScoreReport, XMLInformation, mstrBrowser, mstrBrowserVersion, BrowserLanguage, mstrOperatingSystem, _
                VideoResolution, Colors, "", IPAddress, mstrStationNumber, mobjNavigator.ResultXml, itemHtml, TestType, _
                mblnCustom, ValidationGuid, mlngInstitutionID, mlngOptions, mlngOverrides, mdblTimeFactor, mdblBreakFactor, _
                mlngUserID, mlngCohortID, resourceDate, VELTADORVersion, UserAgent, StartError, mlngDriverID, currentPageLoadCount, _
                mlngEventID, mlngEventCandidateProductID, mlngConfigurableTools, mlngEnabledTools, FirstQuestionSeenOnStart, mstrSecureBrowserVersion, _
                mstrSecureBrowserIdentifier, mintJavascriptErrorLine, mstrJavascriptErrorUrl, mstrJavascriptErrorMsg, _
                Guid.NewGuid.ToString.ToUpperInvariant(), mstrExternalCenterID, mstrExternalRegistrationID, mlngResultMethodID, _
                mlngDeliveryModelId, mstrPropertiesXml, mobjNavigator.Answers, StartTypeID, _
                MinutesRemaining, LocalServerID, dynamicTestXml, reportingGroupData, mintFormSetActive, mintFormSetNumber, Wireless, mobjNavigator.ProctorStudentIdentifier, ErrorSeen, _
                ErrorItems, ErrorLocation, MediaUrlOverride, Country, Region, City, Postal, mobjNavigator.ProgramSiteID, mobjNavigator.TestXml, _
                mobjNavigator.Scrambled, mobjNavigator.EventClassAssignmentID, mobjNavigator.AdministrationID, mobjNavigator.ClassAssignmentID, IsSecure, IsRemoteDesktopEnabled, mobjNavigator.ActiveSessionID, mlngCandidateDetailID, mobjNavigator.ExternalScoring)

            mobjNavigator.UpdateDynamicTestXml = False

            mlngTestOptions = mlngOptions
            mlngTestOverrides = mlngOverrides
            ' Only tools that are both configurable and enabled count: 7 And 5 gives 5.
            mlngConfiguredTools = mlngConfigurableTools And mlngEnabledTools

            mobjNavigator.ResultID = ResultID

            ' After saving the start, mark that the results are saved
            ' we need to do this so change counts are not returned for navigations
            ' done by the first call since the start.
            mobjNavigator.ResetLastLoaded()

            If (IgnoreInitializeResultAnswers = False) Then
                'apply dynamic language in to test
                ' This must be done here because it will create imbedded response value nodes 
                ' which any answers will need when being added to the result.
                mobjNavigator.InitializeFormativeItems()
            End If

            'update result id in the build object
            mobjBuild.ResultID = Me.ResultID
            mobjBuild.ValidationGuid = ValidationGuid
        End If
    End Sub

    ''' <summary>
    ''' Stores a background save of the posted form for the current result and returns the storage
    ''' layer's response; returns "0" when there is no result or no form source.
    ''' </summary>
    Private Function ProcessSaveCommand() As String

        If (Me.ResultID <> 0) Then

            ' Form data comes from mobjFormVars when set, otherwise from the current HTTP
            ' request's form.
            If ((System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Request IsNot Nothing) OrElse mobjFormVars IsNot Nothing) Then
                Dim context As NameValueCollection = Nothing
                Dim capturedText As New StringBuilder
                Dim MySW As System.IO.StringWriter = Nothing
                Dim xmlWriter As XmlWriter = Nothing
                Dim pc As Boolean = False

                Try

                    If (mobjFormVars IsNot Nothing) Then
                        context = mobjFormVars
                    ElseIf (System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Request IsNot Nothing) Then
                        context = System.Web.HttpContext.Current.Request.Form
                    End If

                    ' A request without CurrentItems is rejected with an exception, which the
                    ' Catch rethrows.
                    If (String.IsNullOrEmpty(context("CurrentItems"))) Then
                        Throw New Exception("Invalid request data!")
                    End If

                    Dim itemIds As String() = context("CurrentItems").Split(",".ToCharArray())

                    'build a collection of items requiring updating
                    Dim saveType As String = context("MarkPage")
                    Dim markAllItems As Boolean = False
                    If (Not saveType Is Nothing AndAlso saveType.Length <> 0) Then
                        ' Convert.ToBoolean accepts True or False in any letter case; any other
                        ' text throws.
                        markAllItems = Convert.ToBoolean(context("MarkPage"))
                    End If
                    Dim xmlBuilder As New StringBuilder("<update>")
                    Dim ithNumber As Integer = 0
                    For Each itemID As String In itemIds

                        ithNumber = ithNumber + 1

                        Dim mark As Integer = 0

                        If Not markAllItems Then
                            ' Answer fields are named C1, C2 and so on by the item's 1-based
                            ' position in CurrentItems. Example: CurrentItems A,B with C1 filled,
                            ' C2 empty and no MarkPage gives <item name="A" mark="1" /><item
                            ' name="B" mark="0" />.
                            Dim ithAnswer As String = context(String.Format("C{0}", ithNumber))
                            If Not String.IsNullOrEmpty(ithAnswer) Then
                                mark = 1
                            End If
                        Else
                            mark = 1
                        End If

                        ' Item IDs are XML-escaped because they are placed inside attribute
                        ' values.
                        xmlBuilder.Append(String.Format("<item name=""{0}"" mark=""{1}"" />", System.Security.SecurityElement.Escape(itemID), mark))

                    Next

                    xmlBuilder.Append("</update>")


                    MySW = New IO.StringWriter(capturedText)
                    xmlWriter = New XmlTextWriter(MySW)


                    xmlWriter.WriteStartDocument()
                    xmlWriter.WriteStartElement("BackgroundSave")

                    ' PC equal to 1 flags the save; any other value leaves the flag False.
                    If (context("PC").Equals("1", StringComparison.Ordinal)) Then
                        pc = True
                    End If

                    Dim allKeys As String() = context.AllKeys
                    allKeys.GetUpperBound(0)

                    For i As Integer = 0 To allKeys.GetUpperBound(0)
                        ' Every form field, including CurrentItems and the answer fields, is
                        ' copied under BackgroundSave as an element named after its key.
                        xmlWriter.WriteElementString(allKeys(i), context.Item(allKeys(i)))
                    Next
                    xmlWriter.WriteEndElement()
                    xmlWriter.WriteEndDocument()

                    ' Returns from inside the Try, so the Finally closes the XML writer and
                    ' disposes the string writer after the storage call.
                    Return Storage.SaveBackgroundData(ResultID, ValidationGuid, SaveCounter, capturedText.ToString(), CheckSessionStatus, pc, xmlBuilder.ToString())

                Catch ex As Exception
                    Throw

                Finally
                    If Not (xmlWriter Is Nothing) Then
                        xmlWriter.Close()
                    End If

                    If Not (MySW Is Nothing) Then
                        MySW.Dispose()
                    End If
                End Try
            End If

        End If

        Return "0"

    End Function

#End Region

End Class
