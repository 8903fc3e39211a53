' Turns exam navigation requests (jump to an item, jump to a section, expiry of the time limit)
' into the HTML or script returned to the browser, and builds the return and transfer links used
' to move a session elsewhere. Each command handler first checks the navigator's validation token
' and copies the renewed token into both this object and the page builder. It then calls
' UpdateResult, moves the navigator, picks a page-building or closing script, and finally scores
' or saves the result. The page builder comes from CreateBuild and must exist before any handler
' runs, because every handler writes to it. A rejected token leads to a plain refresh only when
' the stored result changed within the last five minutes; otherwise the browser is closed and the
' violation is logged.
Imports System.Globalization
Imports System.Web
Imports BRIDATOR.BrowserInformation
Imports BRIDATOR.Data
Imports BRIDATOR.Exception
Imports ITS.Scripting
Imports ITS.TagParsing
Imports BRIDATOR.Utilities
Imports System.Xml
Imports VELTADOR.Storage

Partial Public Class CMD
#Region " Constants "
#End Region

#Region " Objects "
#End Region

    ''' <summary>
    ''' Navigates to the item named by ItemID and returns the page content. ItemID may carry a
    ''' "seq:", "key:" or "item:" prefix; without one, idIsKey decides whether it is treated as a
    ''' key or as an item ID. With ViewOnlySuppressErrors the item is only rendered, with no
    ''' completion, scoring or saving. ReviewModeNavigationCommand chooses the review mode passed to
    ''' the navigator, and an empty value means reviewItem.
    ''' </summary>
    Private Function ProcessGoToCommand(ByVal ItemID As String, ByVal ViewOnlySuppressErrors As Boolean, ByVal InReviewMode As Boolean, ByVal ReviewModeNavigationCommand As String, Optional ByVal idIsKey As Boolean = False) As String
        Dim strContent As String = Nothing
        Dim strUpdatePageData As String = Nothing
        Dim lngItemType As Long
        Dim eReviewMode As Navigator.ReviewNavigationModes
        With mobjNavigator
            If .GuidValidated() Then
                Me.ValidationGuid = .ValidationGuid
                ' The page built below must carry the new token too, or the next request is refused.
                mobjBuild.ValidationGuid = .ValidationGuid
                ' UpdateResult is skipped in item preview mode; on every other path it must run
                ' before CompleteClose is read, since it can set that flag.
                If Not mblnItemPreviewMode Then
                    .UpdateResult(False, False, False, False, False)
                End If
                If Not .CompleteClose Then
                    If .TriggeredIrregularityId = 0 Then
                        If Not String.IsNullOrEmpty(ReviewModeNavigationCommand) Then
                            ' The review mode is the navigation constant minus 20, so each review
                            ' command's constant must sit exactly 20 above its review mode. When
                            ' an irregularity has been triggered this block is skipped and
                            ' eReviewMode keeps its default zero value. An unrecognised command
                            ' converts to zero, which gives -20 here.
                            eReviewMode = CType(ConvertCommandToEnum(ReviewModeNavigationCommand) - 20, Navigator.ReviewNavigationModes)
                        Else
                            eReviewMode = Navigator.ReviewNavigationModes.reviewItem
                        End If
                    End If
                    'Need to handle goto (keyid:, seq:, item:prefix as well as pure id to be key with all keys.
                    If ItemID.StartsWith("seq:", System.StringComparison.OrdinalIgnoreCase) Then
                        ' Prefixes are stripped by fixed offsets: "seq:12" passes "12", and
                        ' "item:" needs 5 characters. Matching is ordinal and ignores case, so
                        ' "SEQ:12" takes the same branch.
                        .GoToItemSeq(ItemID.Substring(4), InReviewMode, True, eReviewMode)
                    ElseIf ItemID.StartsWith("key:", System.StringComparison.OrdinalIgnoreCase) Then
                        .GoToItemKey(ItemID.Substring(4), InReviewMode, True, eReviewMode)
                    ElseIf ItemID.StartsWith("item:", System.StringComparison.OrdinalIgnoreCase) Then
                        .GoToItem(ItemID.Substring(5), InReviewMode, True, eReviewMode)
                    ElseIf idIsKey Then
                        .GoToItemKey(ItemID, InReviewMode, True, eReviewMode)
                    Else
                        .GoToItem(ItemID, InReviewMode, True, eReviewMode)
                    End If
                    ' The builder receives ItemID exactly as given, prefix included, not the
                    ' stripped value.
                    mobjBuild.GoToItemID = ItemID
                    If Not ViewOnlySuppressErrors Then
                        ' The item type is read from the entry at index 1 of the page's items.
                        ' When the page has no items, lngItemType stays 0, which matches neither
                        ' 16 nor 8, so the test is neither marked complete nor scored below.
                        If (Not (.CurrentPage.Items) Is Nothing) AndAlso .CurrentPage.Items.Count > 0 Then
                            lngItemType = CType(.CurrentPage.Items(1), VELTADOR.Item).ObjectType
                        End If
                        ' If it's the end of the test, mark it as complete
                        If .TestMode = Navigator.EnumTestMode.enNormal Then
                            If lngItemType = 16 Or lngItemType = 8 Then
                                .IsComplete = True
                            End If
                        End If
                        ' A critical section failure takes precedence over every other outcome:
                        ' the page refreshes with the failure message, and the save gets no second
                        ' frame payload.
                        If .CriticalSectionFailed AndAlso .CriticalFailureMessage.Length > 0 Then
                            strContent = GetAutoRefreshScript(.CriticalFailureMessage)
                            strUpdatePageData = ""
                        Else
                            If .TriggeredIrregularityId > 0 Then
                                strContent = GetCloseBrowserScript("IRREGULARITY")
                            Else
                                ' Choice order: a start request or the new UI always gets the full
                                ' skin. A new frame with a non-empty frame name gets the frame as
                                ' content and the item as strUpdatePageData, which is then handed
                                ' to Save. Any other case builds only the item. A paused session
                                ' gets the paused close script instead.
                                If Not .SessionPaused Then
                                    ' New UI Skin
                                    If Me.IsStart OrElse mobjNavigator.IsNewUI Then
                                        strContent = mobjBuild.BuildSkin
                                    ElseIf (.IsNewFrame) Then
                                        ' Frame.Length is used as a Boolean here, so any non-zero
                                        ' length counts as true.
                                        If .CurrentPage.Frame.Length Then
                                            strContent = mobjBuild.BuildFrame(.CurrentPage.Frame)
                                            strUpdatePageData = mobjBuild.BuildItem()
                                        Else
                                            strContent = mobjBuild.BuildItem()
                                        End If
                                    Else
                                        strContent = mobjBuild.BuildItem()
                                    End If
                                Else
                                    strContent = GetSessionPausedCloseScript()
                                End If
                            End If
                        End If
                        'Always end the test when on END or RUBRIC in test mode
                        If .TestMode = Navigator.EnumTestMode.enNormal AndAlso (lngItemType = 16 Or lngItemType = 8) Then
                            ' Reaching type 16 or 8 in normal test mode scores with False and sets
                            ' mblnLocalFinalSave instead of calling Save.
                            .ScoreTestAndSetCompleteFlag(False)
                            'Use updatepagedata to end the test.
                            mblnLocalFinalSave = True
                        ' A triggered irregularity scores with True and also bypasses the regular
                        ' Save.
                        ElseIf .TriggeredIrregularityId > 0 Then
                            .ScoreTestAndSetCompleteFlag(True)
                            mblnLocalFinalSave = True
                        ' The three saves differ only in location and second flag. A paused
                        ' session saves under "Paused" with False, a complete session saves at the
                        ' builder's current location with False, and any other session saves at
                        ' the current location with True.
                        ElseIf .SessionPaused Then
                            .Save("Paused", False, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                        ElseIf .SessionComplete Then
                            .Save(Me.mobjBuild.CurrentLocation, False, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                        Else
                            .Save(Me.mobjBuild.CurrentLocation, True, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                        End If
                    Else
                        ' View-only rendering passes the built item through Utility.SuppressErrors
                        ' and leaves completion, scoring and saving untouched.
                        strContent = Utility.SuppressErrors(mobjBuild.BuildItem())
                    End If
                Else
                    ' UpdateResult sets this flag when user answers last question, but this page will close (in autoadvance mode)
                    ' so if the current page is closing then process it right away
                    If .TestMode = Navigator.EnumTestMode.enNormal Then
                        If Not .CompleteClose Then
                            .ScoreTestAndSetCompleteFlag(False)
                        Else
                            .ScoreTestAndSetCompleteFlag(False, True)
                        End If
                        mblnLocalFinalSave = True
                    End If
                    If idIsKey Then
                        strContent = GetCloseBrowserScript(COMMAND_GOTOKEY)
                    Else
                        strContent = GetCloseBrowserScript(COMMAND_GOTO)
                    End If
                End If
            Else
                ' Token rejected. If the last token seen equals the current one and the stored
                ' result changed less than five minutes ago by the local clock, the result's token
                ' is adopted by the navigator, this object and the builder, and a bare refresh
                ' script is returned. A repeated request therefore reloads the page instead of
                ' ending the test. Example: a result modified 3 minutes ago gives a refresh, while
                ' one modified 6 minutes ago falls through to the close script.
                If .LastValidationGuid = .ValidationGuid Then
                    If DateTime.Now.Subtract(.ResultLastModified).TotalMinutes < 5 Then
                        .ValidationGuid = .ResultValidationGuid
                        Me.ValidationGuid = .ResultValidationGuid
                        mobjBuild.ValidationGuid = .ResultValidationGuid
                        'Set the flag that command has been processed
                        Me.mblnGuidInvalid = True
                        strContent = GetAutoRefreshScript("")
                        Return strContent
                    End If
                End If
                ' mblnGuidInvalid is set on both rejection outcomes; on this one the browser is
                ' closed and the event is logged with the result ID.
                Me.mblnGuidInvalid = True
                strContent = GetInvalidGuidCloseScript()
                Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")
            End If
        End With
        Return strContent
    End Function

    ''' <summary>
    ''' Follows the same flow as ProcessGoToCommand, but for a named section. UpdateResult always
    ''' runs, there is no irregularity or view-only handling, and the skin is chosen only for the
    ''' new UI, never because of a start request.
    ''' </summary>
    Private Function ProcessGoToSectionCommand(ByVal SectionName As String) As String
        Dim strContent As String = Nothing
        Dim strUpdatePageData As String = Nothing
        Dim lngItemType As Integer
        With mobjNavigator
            If .GuidValidated() Then
                Me.ValidationGuid = .ValidationGuid
                ' The page built below must carry the new token too, or the next request is refused.
                mobjBuild.ValidationGuid = .ValidationGuid
                .UpdateResult(False, False, False, False, False)
                If Not .CompleteClose Then
                    ' Only the section name is passed, so the review mode rules of the item
                    ' command do not apply here.
                    .GoToSection(SectionName)
                    If (Not (.CurrentPage.Items) Is Nothing) AndAlso .CurrentPage.Items.Count > 0 Then
                        lngItemType = CType(.CurrentPage.Items(1), VELTADOR.Item).ObjectType
                    End If
                    ' If it's the end of the test, mark it as complete
                    If .TestMode = Navigator.EnumTestMode.enNormal Then
                        If lngItemType = 16 Or lngItemType = 8 Then
                            .IsComplete = True
                        End If
                    End If
                    If .CriticalSectionFailed AndAlso .CriticalFailureMessage.Length > 0 Then
                        strContent = GetAutoRefreshScript(.CriticalFailureMessage)
                        strUpdatePageData = ""
                    ElseIf Not .SessionPaused Then
                        If mobjNavigator.IsNewUI Then
                            strContent = mobjBuild.BuildSkin
                        ElseIf (.IsNewFrame) Then
                            If .CurrentPage.Frame.Length Then
                                strContent = mobjBuild.BuildFrame(.CurrentPage.Frame)
                                strUpdatePageData = mobjBuild.BuildItem()
                            Else
                                strContent = mobjBuild.BuildItem()
                            End If
                        Else
                            strContent = mobjBuild.BuildItem()
                        End If
                    Else
                        strContent = GetSessionPausedCloseScript()
                    End If
                    ' Always end the test when on END or RUBRIC in test mode
                    If .TestMode = Navigator.EnumTestMode.enNormal AndAlso (lngItemType = 16 Or lngItemType = 8) Then
                        .ScoreTestAndSetCompleteFlag(False)
                        'Use updatepagedata to end the test.
                        mblnLocalFinalSave = True
                    ElseIf .SessionPaused Then
                        .Save("Paused", False, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                    ElseIf .SessionComplete Then
                        .Save(Me.mobjBuild.CurrentLocation, False, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                    Else
                        .Save(Me.mobjBuild.CurrentLocation, True, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                    End If
                Else
                    ' UpdateResult sets this flag when user answers last question, but this page will close (in autoadvance mode)
                    ' so if the current page is closing then process it right away
                    If .TestMode = Navigator.EnumTestMode.enNormal Then
                        If Not .CompleteClose Then
                            .ScoreTestAndSetCompleteFlag(False)
                        Else
                            .ScoreTestAndSetCompleteFlag(False, True)
                        End If
                        mblnLocalFinalSave = True
                    End If
                    strContent = GetCloseBrowserScript(COMMAND_GOTO_SECTION)
                End If
            Else
                If .LastValidationGuid = .ValidationGuid Then
                    If DateTime.Now.Subtract(.ResultLastModified).TotalMinutes < 5 Then
                        .ValidationGuid = .ResultValidationGuid
                        Me.ValidationGuid = .ResultValidationGuid
                        mobjBuild.ValidationGuid = .ResultValidationGuid
                        'Set the flag that command has been processed
                        Me.mblnGuidInvalid = True
                        strContent = GetAutoRefreshScript("")
                        Return strContent
                    End If
                End If
                Me.mblnGuidInvalid = True
                strContent = GetInvalidGuidCloseScript()
                Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")
            End If
        End With
        Return strContent
    End Function

    ''' <summary>
    ''' Handles expiry of the time limit. UpdateResult is called with its fourth flag set, which the
    ''' other handlers leave False. A complete session jumps to the last item, and any other session
    ''' makes an enTimeout move. Unlike the go-to handlers, this one can build a review page, and
    ''' end-of-test scoring always passes True.
    ''' </summary>
    Private Function ProcessTimeOutCommand() As String
        Dim strContent As String = Nothing
        Dim strUpdatePageData As String = Nothing
        Dim lngItemType As Integer
        Dim blnCloseBrowser As Boolean = False
        With mobjNavigator
            If .GuidValidated() Then
                Me.ValidationGuid = .ValidationGuid
                ' The page built below must carry the new token too, or the next request is refused.
                mobjBuild.ValidationGuid = .ValidationGuid
                .UpdateResult(False, False, False, True, False)
                ' CompleteClose is captured in blnCloseBrowser right after UpdateResult, so no
                ' page is built when closing, even if the current page still has items.
                If .CompleteClose Then
                    blnCloseBrowser = True
                Else
                    If .SessionComplete Then
                        .MoveToLastItem()
                    Else
                        .Navigate(Navigator.EnumNavigation.enTimeout, "", Navigator.EnumReviewToCaller.Normal)
                    End If
                End If

                ' A page is built only when not closing and the page has items; the item type is
                ' read only inside this branch.
                If Not blnCloseBrowser AndAlso (Not (.CurrentPage.Items) Is Nothing) AndAlso .CurrentPage.Items.Count > 0 Then
                    lngItemType = CType(.CurrentPage.Items(1), VELTADOR.Item).ObjectType
                    ' If it's the end of the test, mark it as complete
                    If .TestMode = Navigator.EnumTestMode.enNormal Then
                        If lngItemType = 16 Or lngItemType = 8 Then
                            .IsComplete = True
                        End If
                    End If
                    If .CriticalSectionFailed AndAlso .CriticalFailureMessage.Length > 0 Then
                        strContent = GetAutoRefreshScript(.CriticalFailureMessage)
                        strUpdatePageData = ""
                    ' Review pages are tested before the skin, so a review page is built with
                    ' BuildReview even under the new UI.
                    ElseIf .CurrentPage.IsReview Then
                        strContent = mobjBuild.BuildReview()
                    ElseIf mobjNavigator.IsNewUI Then
                        strContent = mobjBuild.BuildSkin()
                    ElseIf (.IsNewFrame) Then
                        If .CurrentPage.Frame.Length Then
                            strContent = mobjBuild.BuildFrame(.CurrentPage.Frame)
                            strUpdatePageData = mobjBuild.BuildItem()
                        Else
                            strContent = mobjBuild.BuildItem()
                        End If
                    Else
                        strContent = mobjBuild.BuildItem()
                    End If
                    ' If it's the end of the test, mark it as complete
                    If .TestMode = Navigator.EnumTestMode.enNormal AndAlso (lngItemType = 16 Or lngItemType = 8) Then
                        ' Reaching type 16 or 8 scores with True here. Any other page is saved at
                        ' the current location with the second flag True, whatever the pause or
                        ' completion state.
                        .ScoreTestAndSetCompleteFlag(True)
                        mblnLocalFinalSave = True
                    Else
                        .Save(Me.mobjBuild.CurrentLocation, True, 99, strUpdatePageData, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)
                    End If
                ' This branch covers closing, or a page without items. In normal test mode the
                ' test is scored with True and the browser is closed. In other test modes
                ' strContent stays Nothing, and that value is returned.
                ElseIf .TestMode = Navigator.EnumTestMode.enNormal Then
                    If Not .CompleteClose Then
                        .ScoreTestAndSetCompleteFlag(True)
                    Else
                        .ScoreTestAndSetCompleteFlag(True, True)
                    End If
                    mblnLocalFinalSave = True
                    strContent = GetCloseBrowserScript(COMMAND_TIMEOUT)
                End If
            Else
                If .LastValidationGuid = .ValidationGuid Then
                    If DateTime.Now.Subtract(.ResultLastModified).TotalMinutes < 5 Then
                        .ValidationGuid = .ResultValidationGuid
                        Me.ValidationGuid = .ResultValidationGuid
                        mobjBuild.ValidationGuid = .ResultValidationGuid
                        'Set the flag that command has been processed
                        Me.mblnGuidInvalid = True
                        strContent = GetAutoRefreshScript("")
                        Return strContent
                    End If
                End If
                Me.mblnGuidInvalid = True
                strContent = GetInvalidGuidCloseScript()
                Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")
            End If
        End With
        Return strContent
    End Function

    ''' <summary>
    ''' Convert VELTADOR commands to Navigator Constants
    ''' </summary>
    Private Function ConvertCommandToEnum(ByVal strCommand As String) As Navigator.EnumNavigation
        ' Matching uses an invariant upper-cased copy, so "next" and "NEXT" reach the same case.
        ' This only matches if the COMMAND_ constants are themselves upper case.
        Dim strNewCommand As String
        strNewCommand = strCommand.ToUpperInvariant
        Select Case strNewCommand
            Case Is = COMMAND_START
                Return Navigator.EnumNavigation.enStart
            Case Is = COMMAND_RETURN
                Return Navigator.EnumNavigation.enReturn
            Case Is = COMMAND_NEXT
                Return Navigator.EnumNavigation.enNext
            Case Is = COMMAND_PREVIOUS
                Return Navigator.EnumNavigation.enPrevious
            Case Is = COMMAND_REVIEW
                Return Navigator.EnumNavigation.enReview
            Case Is = COMMAND_ALLITEMS
                Return Navigator.EnumNavigation.enReviewAll
            Case Is = COMMAND_UNANSWERED
                Return Navigator.EnumNavigation.enReviewIncomplete
            Case Is = COMMAND_INCORRECT
                Return Navigator.EnumNavigation.enReviewIncorrect
            Case Is = COMMAND_CORRECT
                Return Navigator.EnumNavigation.enReviewCorrect
            Case Is = COMMAND_REVIEWANSWERED
                Return Navigator.EnumNavigation.enReviewComplete
            Case Is = COMMAND_MARKED
                Return Navigator.EnumNavigation.enReviewMarked
            Case Is = COMMAND_MARKEDCOMMENT
                Return Navigator.EnumNavigation.enReviewMarkedForComment
            Case Is = COMMAND_FORCOMMENT
                Return Navigator.EnumNavigation.enReviewForComment
            Case Is = COMMAND_EXITSECTION
                Return Navigator.EnumNavigation.enExitSection
            Case Is = COMMAND_MARKEDCORRECT
                Return Navigator.EnumNavigation.enReviewMarkedAndCorrect
            Case Is = COMMAND_MARKEDINCORRECT
                Return Navigator.EnumNavigation.enReviewMarkedAndIncorrect
            Case Is = COMMAND_BEGINNINGOFSECTION
                Return Navigator.EnumNavigation.enBeginningOfSection
            Case Is = COMMAND_REFRESH
                Return Navigator.EnumNavigation.enRefresh
            ' Reload, adjust time, proctor navigation, test options and read-only no-navigation
            ' all map to the same enReload value.
            Case Is = COMMAND_RELOAD
                Return Navigator.EnumNavigation.enReload
            Case Is = COMMAND_ADJUSTTIME
                Return Navigator.EnumNavigation.enReload
            Case Is = COMMAND_PROCTORNAV
                Return Navigator.EnumNavigation.enReload
            Case Is = COMMAND_TESTOPTIONS
                Return Navigator.EnumNavigation.enReload
            Case Is = COMMAND_MARKREADONLYNONAV
                Return Navigator.EnumNavigation.enReload
            Case Is = COMMAND_RETRY
                Return Navigator.EnumNavigation.enRetry
            Case Is = COMMAND_TIMEOUT
                Return Navigator.EnumNavigation.enTimeout
            ' An unknown command returns Nothing, which for an enum is its zero value.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' On a remote server, every occurrence of the translations page name in the HTML is replaced
    ''' with the remote translations page; elsewhere the HTML comes back unchanged.
    ''' </summary>
    Private Function FixForRemoteServer(ByVal html As String) As String
        If VELTADORUtility.IsRemoteServer() Then
            html = html.Replace("VELTADORTranslations.aspx", "VELTADORRemoteTranslations.aspx")
        End If
        Return html
    End Function

    ''' <summary>
    ''' Each of these four wraps GetCloseBrowserScript with a fixed marker string naming the local
    ''' save or transfer outcome.
    ''' </summary>
    Public Function GetLocalFinalSaveFailedScript() As String
        Return GetCloseBrowserScript("LOCALFINALSAVEFAILED")
    End Function
    Public Function GetLocalFinalSaveTransferScript() As String
        Return GetCloseBrowserScript("LOCALFINALSAVETRANSFER")
    End Function
    Public Function GetLocalStartTransferScript() As String
        Return GetCloseBrowserScript("LOCALSTARTTRANSFER")
    End Function
    Public Function GetLocalTransferScript() As String
        Return GetCloseBrowserScript("LOCALTRANSFER")
    End Function
    ''' <summary>
    ''' Builds the link back to the return page stored with the result. ReturnPage and StartGuid are
    ''' read from the Local child of the result XML's root element, and an empty value for either
    ''' gives an empty string. Otherwise the URL carries the session settings packed by
    ''' SecureQueryString.BuildQueryStringData as data, with the encoded start GUID as ref.
    ''' </summary>
    Private Function GetReturnPageUrl() As String
        Dim objLocalNode As XmlElement
        Dim strResponse As String
        Dim strGuid As String
        objLocalNode = mobjNavigator.ResultXml.DocumentElement.SelectSingleNode("Local")
        strResponse = VELTADORUtility.GetAttributeValue(objLocalNode, "ReturnPage", "")
        strGuid = VELTADORUtility.GetAttributeValue(objLocalNode, "StartGuid", Guid.Empty.ToString)
        If (Not String.IsNullOrEmpty(strResponse) AndAlso Not String.IsNullOrEmpty(strGuid)) Then
            ' Must clear out the plus that is URL encoded.
            strGuid = SecureQueryString.QueryStringEncode(strGuid)
            ' Re-direct to the return page with the data object.
            strResponse = String.Format("{0}?data={1}&ref={2}", strResponse, SecureQueryString.BuildQueryStringData(Me.ResultID, Me.ProgramID, Me.Language, Me.ValidationGuid, Me.MediaUrlOverride, Me.TestOptions, Me.FormID, Me.Flags, Me.CustomOptions, Me.ErrorUrl, Me.UIStyle, Me.ContainerVersion, Me.Html5Strict, Me.MetaIE, Me.Scrambled, Me.QueryOptions, Me.UsesAdminPassword, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.ExtendableQueryString), strGuid)
        Else
            strResponse = ""
        End If
        Return strResponse
    End Function

    ''' <summary>
    ''' Builds an absolute link to VELTADORStartTransfer.aspx on the current host. Scheme, host and
    ''' port come from the request URL, and trailing slashes are trimmed from the application path.
    ''' A root path "/" therefore becomes empty, and the page name follows the host after a single
    ''' slash. Outside an HTTP request the result is an empty string.
    ''' </summary>
    Private Function GetStartTransferUrl() As String
        Dim objRequest As HttpRequest
        Dim strUtcNow As String
        Dim strResponse As String

        If HttpContext.Current IsNot Nothing Then
            objRequest = HttpContext.Current.Request
            ' ref is the current UTC time formatted with the invariant culture and then encoded,
            ' and IsReferenceVerified parses this value back. The invariant general format keeps
            ' whole seconds only, so fractions of a second are lost.
            strUtcNow = SecureQueryString.QueryStringEncode(DateTime.UtcNow.ToString(CultureInfo.InvariantCulture))
            strResponse = String.Format("{0}{1}/VELTADORStartTransfer.aspx?data={2}&ref={3}", objRequest.Url.GetLeftPart(UriPartial.Authority), objRequest.ApplicationPath.TrimEnd("/"c), SecureQueryString.BuildQueryStringData(Me.ResultID, Me.ProgramID, Me.Language, Me.ValidationGuid, Me.MediaUrlOverride, Me.TestOptions, Me.FormID, Me.Flags, Me.CustomOptions, Me.ErrorUrl, Me.UIStyle, Me.ContainerVersion, Me.Html5Strict, Me.MetaIE, Me.Scrambled, Me.QueryOptions, Me.UsesAdminPassword, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.ExtendableQueryString), strUtcNow)
        Else
            strResponse = ""
        End If
        Return strResponse
    End Function

    ''' <summary>
    ''' Accepts a reference only if it is a timestamp from the last ten seconds. The decoded value
    ''' is parsed as UTC and subtracted from the current UTC time, and the seconds are rounded half
    ''' away from zero. Examples: 9.4 seconds rounds to 9 and passes, 9.5 rounds to 10 and fails,
    ''' and a time 0.6 seconds in the future rounds to -1 and fails. A value that cannot be parsed
    ''' makes DateTime.Parse throw instead of returning False.
    ''' </summary>
    Public Function IsReferenceVerified(ByVal reference As String) As Boolean

        ' AssumeUniversal together with AdjustToUniversal treats a string without zone information
        ' as UTC and keeps the result in UTC, which matches the time written by the transfer link
        ' builders.
        Dim datePageTime As DateTime = DateTime.Parse(SecureQueryString.QueryStringDecode(reference), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
        Dim dateNow As DateTime = DateTime.UtcNow
        Dim timeDiff As TimeSpan = dateNow.Subtract(datePageTime)
        Dim nwhole As Double = Math.Round(timeDiff.TotalSeconds, 0, MidpointRounding.AwayFromZero)

        If nwhole >= 0 AndAlso nwhole < 10 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Outside an HTTP request the result is an empty string. The timestamp in ref passes
    ''' IsReferenceVerified only for about ten seconds after the link is built.
    ''' </summary>
    Private Function GetTransferUrl() As String
        Dim objRequest As HttpRequest
        Dim strUtcNow As String
        Dim strResponse As String

        If HttpContext.Current IsNot Nothing Then
            objRequest = HttpContext.Current.Request
            strUtcNow = SecureQueryString.QueryStringEncode(DateTime.UtcNow.ToString(CultureInfo.InvariantCulture))
            ' This builds the same data and timestamp as the start transfer link, but for
            ' VELTADORTransfer.aspx.
            strResponse = String.Format("{0}{1}/VELTADORTransfer.aspx?data={2}&ref={3}", objRequest.Url.GetLeftPart(UriPartial.Authority), objRequest.ApplicationPath.TrimEnd("/"c), SecureQueryString.BuildQueryStringData(Me.ResultID, Me.ProgramID, Me.Language, Me.ValidationGuid, Me.MediaUrlOverride, Me.TestOptions, Me.FormID, Me.Flags, Me.CustomOptions, Me.ErrorUrl, Me.UIStyle, Me.ContainerVersion, Me.Html5Strict, Me.MetaIE, Me.Scrambled, Me.QueryOptions, Me.UsesAdminPassword, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.ExtendableQueryString), strUtcNow)
        Else
            strResponse = ""
        End If
        Return strResponse
    End Function


#Region " Subs and Methods Below--All Responsible for Handling Each Command "
    ''' <summary>
    ''' Creates the page builder once and copies this object's session settings into it. Later calls
    ''' do nothing while mobjBuild exists, so settings changed afterwards are not copied across. The
    ''' navigator is attached only if it already exists at that moment, so a builder created before
    ''' the navigator is left without NavigatorObject by this method.
    ''' </summary>
    Private Sub CreateBuild()
        If mobjBuild Is Nothing Then
            mobjBuild = New Build
            With mobjBuild
                .UserAgent = Me.UserAgent
                .StorageObject = Me.Storage
                .Language = Me.Language
                .IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
                .IgnoreCache = Me.IgnoreCache
                .TestOptions = Me.TestOptions
                .TestOverrides = Me.TestOverrides
                .CustomOptions = Me.CustomOptions
                .ErrorUrl = Me.ErrorUrl
                .UIStyle = Me.UIStyle
                .ContainerVersion = ContainerVersion
                .ProgramID = Me.ProgramID
                .ResultID = Me.ResultID
                .FormID = Me.FormID
                .Flags = Me.Flags
                .ValidationGuid = Me.ValidationGuid
                .MediaUrlOverride = Me.MediaUrlOverride
                .OverrideCheckStatusInterval = Me.OverrideCheckStatusInterval
                .Html5Strict = Me.Html5Strict
                .MetaIE = Me.MetaIE
                .UsesAdminPassword = Me.UsesAdminPassword
                .ExtendableQueryString = Me.ExtendableQueryString
                ' Content that Utility.GetContentType reports as script or stylesheet for URID is
                ' never scrambled; every other type follows this object's Scrambled setting.
                Select Case Utility.GetContentType(Me.URID)
                    Case "application/olescript", _
                      "application/postscript", _
                      "application/x-javascript", _
                      "text/scriptlet", _
                      "text/css"
                        .Scrambled = False
                    Case Else
                        .Scrambled = Me.Scrambled
                End Select
                .QueryOptions = Me.QueryOptions
                .EnableCutCopyPaste = Me.EnableCutCopyPaste
                ' The browser name and version come from the live request when there is one, and
                ' from the stored values otherwise.
                If HttpContext.Current IsNot Nothing Then
                    .Browser = HttpContext.Current.Request.Browser.Browser
                    .BrowserVersion = HttpContext.Current.Request.Browser.Version
                Else
                    .Browser = Me.Browser
                    .BrowserVersion = mstrBrowserVersion
                End If
                If (Not mobjNavigator Is Nothing) Then
                    .NavigatorObject = mobjNavigator
                End If
            End With
        End If
    End Sub
#End Region

End Class
