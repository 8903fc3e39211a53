Imports System.Web
Imports BRIDATOR.Data
Imports BRIDATOR.BrowserInformation
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities
Imports System.Xml

Partial Public Class CMD

#Region "Member Variables"

  'JavaScript Error Tracking

  ' explicitly track if we did this or not

  ' Track Security Exceptions

  ' Track Validation Guid mismatches

#End Region

#Region "NavigationCommand Constants"

  ' Use AUTOREFRESH on timers that fire in conjunction with javascript flags.

#End Region

#Region "Objects"

#End Region

#Region "ProcessFunctions"

#Region "Quit"

  ''' <summary>
  ''' Processes the quit command.
  ''' </summary>
  ''' <param name="cmd"></param>
  ''' <returns>A String containing the Javascript to close the browser window.</returns>
  Private Function ProcessQuitCommand(cmd As String) As String

    ' Updated to work on a local navigator instance, rather than mobjButLocal
    With Me.mobjNavigator

      If Not .GuidValidated(True) Then

        ' This is a grace window for a stale token. If the token last checked still equals the
        ' current one and the result was modified less than 5 minutes ago, all three holders take
        ' the stored result guid and the page refreshes instead of closing. For example, a change
        ' 3 minutes ago refreshes, but one 6 minutes ago closes the window. Nothing is saved on
        ' this path.
        If .LastValidationGuid = .ValidationGuid AndAlso (DateTime.Now - .ResultLastModified).TotalMinutes < 5 Then

          .ValidationGuid = .ResultValidationGuid
          Me.ValidationGuid = .ResultValidationGuid
          Me.mobjBuild.ValidationGuid = .ResultValidationGuid

          Me.mblnGuidInvalid = True

          Return Me.GetAutoRefreshScript("")

        End If

        Me.mblnGuidInvalid = True

        Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")

        Return Me.GetInvalidGuidCloseScript()

      End If

      ' We shouldnt call update result unless we have a current item
      ' if we have no current items we are sitting at the Review page
      Dim UpdateResultWorked As Boolean = True

      ' As per RT, we should now be calling ReadOnly Update for QUIT
#Region "Old Quit Updates"

      ' Editable pages, comment mode and completed tests take a full update unless the test runs
      ' in read-only review. Read-only pages take the read-only update.
      If Not .CurrentPageIsReadOnly OrElse .CommentMode OrElse .IsComplete Then
        'Do not call UpdateReadOnlyResult if in special proctor mark as readonly mode

        ' Changed this from a regular update if not read-only, to a read-only update if not testmode readonly review.

        If .TestMode = Navigator.EnumTestMode.etmReadOnlyReview Then
          UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
        Else
          UpdateResultWorked = .UpdateResult(False, False, False, False, False)
        End If

      Else
        ' A read-only page outside comment mode and outside a completed test only gets the
        ' read-only update.
        UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
      End If
#End Region

      ' EXTERNALURL scores and closes the test even when the update above failed. Every other
      ' command saves only after a successful update.
      If cmd.Equals(COMMAND_EXTERNALURL, StringComparison.Ordinal) Then

        ' Set our Exit Count on this page.
        .IncrementCurrentPageExitCount()
        .ScoreTestAndSetCompleteFlag(True)
        ' This tells the rest of the request that the final save was done here.
        Me.mblnLocalFinalSave = True

      ElseIf UpdateResultWorked Then

        ' Removed the calls to oResCache.LogTime stuff.

        ' if we are not forced complete then set the tests stupid time
        Dim status As String = Nothing

        Dim quitForced As Boolean = False

        If Not .IsComplete Then
          status = "Paused"
        Else
          status = "Complete"
          ' Quit is forced only when the test is already complete and the command is QUIT,
          ' compared ignoring case. NAVIGATEANDQUIT and EXTERNALURL never set it.
          If cmd.Equals("Quit", StringComparison.OrdinalIgnoreCase) Then
            quitForced = True
          End If
        End If

        ' Set our Exit Count on this page.
        .IncrementCurrentPageExitCount()

        ' Both abandon instructions score and close the test. Any other instruction saves with
        ' status "Paused" or "Complete" and leaves scoring for later.
        If .RestartInstruction = Navigator.EnumRestartInstruction.PartialAsAbandon OrElse
           .RestartInstruction = Navigator.EnumRestartInstruction.Abandon Then

          .ScoreTestAndSetCompleteFlag(True, False, quitForced)

        Else

          .Save(status, False, 99, "", False, False, True, Nothing, "", quitForced)

        End If

        Me.mblnLocalFinalSave = True

      End If

    End With

    ' Was setting start error to 0, no longer needed.
    Return Me.GetCloseBrowserScript(cmd)

  End Function

#End Region

#Region "Mark Complete"

  ''' <summary>
  ''' Processes the Mark Complete command.
  ''' </summary>
  ''' <returns>A String containing the Javascript required to closed the browser window.</returns>
  ''' <remarks>
  ''' This is essentially QUIT, without closing the test configured.  It was created to handle WSE.
  ''' Essentially, WSE wants to do a final save without being complete.  
  ''' </remarks>
  Private Function ProcessMarkCompleteCommand() As String

    ' Updated to work on a local navigator instance, rather than mobjButLocal
    With Me.mobjNavigator

      ' Mark complete has no 5-minute grace window. Any invalid token closes the window.
      If Not .GuidValidated(True) Then

        Me.mblnGuidInvalid = True

        Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")

        Return Me.GetInvalidGuidCloseScript()

      End If

      ' We shouldnt call update result unless we have a current item
      ' if we have no current items we are sitting at the Review page
      Dim UpdateResultWorked As Boolean = True

      ' As per RT, we should now be calling ReadOnly Update for QUIT

      If Not .CurrentPageIsReadOnly OrElse .IsComplete Then

        ' Changed this from a regular update if not read-only, to a read-only update if not testmode readonly review.

        If .TestMode = Navigator.EnumTestMode.etmReadOnlyReview Then
          UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
        Else
          UpdateResultWorked = .UpdateResult(False, False, False, False, False)
        End If

      Else
        UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
      End If

      If UpdateResultWorked Then

        ' Set our Exit Count on this page.
        .IncrementCurrentPageExitCount()
        ' The test is scored and closed whether or not it was complete. A failed update leaves it
        ' unscored but still returns the close script.
        .ScoreTestAndSetCompleteFlag(True)

        ' Make sure our final-final save tags this as final.
        Me.mblnLocalFinalSave = True

      End If

    End With

    Return Me.GetCloseBrowserScript(COMMAND_MARKCOMPLETE)

  End Function

  ''' <summary>
  ''' This marks the current page read-only without navigating. It returns an empty string on
  ''' success and the close script on an invalid token.
  ''' </summary>
  Private Function ProcessMarkReadOnlyCommand() As String

    ' Updated to work on a local navigator instance, rather than mobjButLocal
    With Me.mobjNavigator

      If Not .GuidValidated(True) Then
        Me.mblnGuidInvalid = True
        Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")
        Return Me.GetInvalidGuidCloseScript()
      End If

      ' We shouldnt call update result unless we have a current item
      ' if we have no current items we are sitting at the Review page
      Dim UpdateResultWorked As Boolean = True

      If Not .CurrentPageIsReadOnly OrElse .CommentMode OrElse .IsComplete Then
        If .TestMode = Navigator.EnumTestMode.etmReadOnlyReview Then
          UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
        Else
          ' The flag is raised only for the duration of UpdateResult and is cleared right after
          ' it.
          .ProcessMarkReadOnlyCommand = True
          UpdateResultWorked = .UpdateResult(False, False, False, False, False)
          .ProcessMarkReadOnlyCommand = False
          ' The read-only attribute cascades from the page's result element only after the full
          ' update has run.
          VELTADOR.Storage.VELTADORUtility.SetCascadingAttribute(.CurrentPage.XMLResultElement, "ronly", "True")
        End If
      Else
        UpdateResultWorked = .UpdateReadOnlyResult(False, False, False, False)
      End If

      If UpdateResultWorked Then
        ' The save happens only when the update succeeded, and passes an empty status with True as
        ' the second argument.
        .Save("", True, 99, "", False, False, True, Nothing, "", False)
      End If

    End With

    Return ""

  End Function

#End Region

#Region "Refresh, Autorefresh and BrowserRefresh"

  ''' <summary>
  ''' Process the cross-browser refresh command.
  ''' </summary>
  ''' <param name="strCommand">The command that initiated this call (Refresh or AutoRefresh).</param>
  ''' <returns>A String containing the Javascript that issues the browser refresh.</returns>
  ''' <remarks></remarks>
  Private Function ProcessRefreshCommand(ByVal strCommand As String) As String

    Dim retValue As String
    Dim simhtml As String = Nothing

    Try
      With mobjNavigator

        ' Make sure we're dealing with the correct data.
        If .GuidValidated(True) Then

          ' Reset our validation guid.
          .ValidationGuid = .ResultValidationGuid
          Me.ValidationGuid = .ValidationGuid
          ' Only a page with items is rebuilt. A page with no items gets the close script for the
          ' command.
          If .CurrentPage.Items IsNot Nothing AndAlso .CurrentPage.Items.Count > 0 Then

            ' Only rebuild if we are not in a session paused situation.
            If Not .SessionPaused Then

              ' build skin, and simulation html (if needed)
              retValue = mobjBuild.BuildSkin()

              If mobjBuild.HasSimulationHtml Then
                simhtml = mobjBuild.SimulationHtml
              End If

            Else

              ' A paused session gets the close script first and is then saved with status
              ' "Paused" and the current validation guid.
              retValue = GetSessionPausedCloseScript()
              .Save("Paused", False, 99, "", False, False, True, .ValidationGuid, "", False)

            End If

            If strCommand.Equals(COMMAND_AUTOREFRESH, StringComparison.Ordinal) Then

              ' The resource date comes from the TemplateUrid attribute when it is present and
              ' non-empty, and otherwise from the test URID.
              Dim templateUrid As String = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(Me.mobjNavigator.TestXml.DocumentElement, "TemplateUrid", "")
              Dim templateSpecified As Boolean = Not String.IsNullOrEmpty(templateUrid)

              Dim resDateTime As DateTime = DateTime.MinValue
              If Not templateSpecified Then
                resDateTime = Me.Storage.GetResourceDateTimeFromURID(Me.mobjNavigator.TestURID)
              Else
                resDateTime = Me.Storage.GetResourceDateTimeFromURID(templateUrid)
              End If

              Dim remainingMinutes As Integer = -1
              If Me.mobjNavigator.IsTimed Then
                ' TimeRemaining is in milliseconds, and the two integer divisions below turn it
                ' into whole minutes, rounding down. For example, 150000 ms \ 60 = 2500, then \
                ' 1000 = 2 minutes, while 59999 ms gives 0. An untimed test keeps -1.
                remainingMinutes = Me.mobjNavigator.TimeRemaining ' we have milliseconds, but we need the number of minutes
                remainingMinutes = remainingMinutes \ 60
                remainingMinutes = remainingMinutes \ 1000
              End If

              Me.Storage.SaveStartRecord(
                Me.ResultID,
                Me.mobjNavigator.ResultStartNumber,
                Me.mstrBrowser,
                Me.mstrBrowserVersion,
                Me.mstrOperatingSystem,
                Me.VideoResolution,
                Me.Colors,
                Me.BrowserLanguage, "", Me.IPAddress,
                Me.mstrStationNumber,
                0,
                Me.mobjNavigator.ResultXml,
                simhtml,
                Me.TestType,
                Me.ValidationGuid,
                False,
                False,
                resDateTime,
                Me.VELTADORVersion,
                Me.UserAgent,
                Me.StartError,
                Me.mobjBuild.CurrentLocation,
                Me.mstrSecureBrowserVersion,
                Me.mstrSecureBrowserIdentifier,
                Me.mintJavascriptErrorLine,
                Me.mstrJavascriptErrorUrl,
                Me.mstrJavascriptErrorMsg, Nothing,
                Me.mlngResultMethodID,
                Me.mstrPropertiesXml,
                Me.mobjNavigator.Answers,
                Me.mobjBuild.CurrentNumber,
                Me.mobjNavigator.CurrentNavigation,
                Me.StartTypeID,
                remainingMinutes,
                Me.mobjNavigator.LastModificationApplied,
                Me.UserID,
                Me.LocalServerID,
                Me.Wireless,
                Me.ErrorSeen, Me.ErrorItems, Me.ErrorLocation,
                Me.MediaUrlOverride,
                Me.Country,
                Me.Region,
                Me.City,
                Me.Postal,
                Me.FormID,
                Me.mobjNavigator.TestXml,
                Me.IsSecure,
                Me.IsRemoteDesktopEnabled,
                Me.mobjNavigator.ActiveSessionID)

            End If
          Else
            retValue = GetCloseBrowserScript(strCommand)
          End If
        Else

          ' This uses the same 5-minute grace window as quit. A result modified under 5 minutes
          ' ago with a matching last token is resynchronised and refreshed, and anything older is
          ' logged as a guid violation and closed.
          If .LastValidationGuid = .ValidationGuid AndAlso (DateTime.Now - .ResultLastModified).TotalMinutes < 5 Then

            .ValidationGuid = .ResultValidationGuid
            Me.ValidationGuid = .ResultValidationGuid
            Me.mobjBuild.ValidationGuid = .ResultValidationGuid

            Me.mblnGuidInvalid = True

            retValue = Me.GetAutoRefreshScript("")

          Else

            Me.mblnGuidInvalid = True
            retValue = GetInvalidGuidCloseScript()
            Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")

          End If

        End If

      End With

      Return retValue

    Catch ex As Exception
      ' Track Security Exceptions
      If mobjNavigator.SecurityViolation Then
        ' The flag is set before rethrowing so the caller can report a security exception. Throw
        ' keeps the original stack trace.
        mblnSecurityException = True
      End If
      Throw
    End Try
  End Function

#End Region

#Region "Navigation Commands"

  ''' <summary>
  ''' Processes the Next, Previous, and GoTo commands.
  ''' </summary>
  ''' <param name="strCommand">The command.</param>
  ''' <param name="strTarget">The target of the GoTo navigation call.</param>
  ''' <returns>Javascript to move to the next page.</returns>
  ''' <remarks>
  ''' This trusts that we know what we are doing and can perform this command.
  ''' </remarks>
  Private Function ProcessNavigationCommand(
      strCommand As String,
      Optional strTarget As String = "",
      Optional rtcReturnCaller As Navigator.EnumReviewToCaller = Navigator.EnumReviewToCaller.Normal,
      Optional blnMarkCorrect As Boolean = False) As String

    Dim retVal As String
    Dim simHtml As String = Nothing
    Dim deliveryType As Integer
    ' True only for the two language swap commands. It is passed to the update so a swap is
    ' treated differently from an answer change.
    Dim isSwap As Boolean = False
    ' Set when the navigator was already in a complete close. It stops Navigate from running and
    ' stops an item from being built.
    Dim wasCompleteClose As Boolean = False

    Try
      With Me.mobjNavigator

        ' Unlike refresh, this copies the navigator's token to this object and does not reset it
        ' from the stored result.
        If .GuidValidated(True) Then

          Me.ValidationGuid = .ValidationGuid
          ' The page built below must carry the new token too, or the next request is refused.
          Me.mobjBuild.ValidationGuid = .ValidationGuid

          ' if we are in ReadOnlyReview and the Result.RestartInstruction is UpdateReadOnly OR if we are still in complete mode
          ' and the current item is readonly AND we are in a commentMode then do the update else dont
          ' adding in check for complete close
          If Not .CurrentPageIsReadOnly OrElse .CommentMode OrElse .IsComplete Then

            ' Ouch. We are in here when running with exit algorithm enabled.  As we are tracking change events
            ' for exit algorithm performance improvements, this needs to be changed to track when we are dealing with checkbox
            ' elements in browsers that dont support onChange  BUT the checkboxQuery code needs to run in order to set the exit
            ' algorithm performance improvements.

            ' Set our change tracking variable.
            If String.Compare(strCommand, COMMAND_SWAPCONTENTLANGUAGE, StringComparison.OrdinalIgnoreCase) = 0 OrElse
                 String.Compare(strCommand, COMMAND_SWAPLANGUAGE, StringComparison.OrdinalIgnoreCase) = 0 Then
              isSwap = True
            End If
            ' The retries flag is read once before the update, and both mark-read-only checks use
            ' this value. The other two conditions are read again at each check.
            Dim CurrentPageHasRetries As Boolean = .CurrentPageHasRetries
            ' ProcessMarkReadOnlyCommand is set only around UpdateResult. The same condition below
            ' clears it again and marks the page read-only, so the two checks must stay identical.
            If strCommand.Equals(COMMAND_MARKREADONLYNONAV) OrElse (CurrentPageHasRetries AndAlso .SpecifiedItemsNavigation AndAlso Not .IgnoreReviewDeliveryMode) Then
              'These flags ensure Item Retries are handled when Mark Items Read Only Without Clicking The Next Button After Discarding Any Changes Is Selected
              .ProcessMarkReadOnlyCommand = True
            Else
              .ProcessMarkReadOnlyCommand = False
            End If
            ' Whether the page is timed is captured before UpdateResult, so the check after the
            ' update can tell whether timing ended during it.
            Dim CurrentPageHasTiming As Boolean = .IsTimed
            'If Its a Swap language, Mark as Copied flag will be unset
            .UpdateResult(False, blnMarkCorrect, isSwap, False, False)

            ' A page that was timed before the update and is no longer timed after it ran out of
            ' time. The command becomes TIMEOUT so the client is told, unless the timeout action
            ' is ContinueAndDisableTiming or the command is MARKREADONLYNONAV.
            If Not strCommand.Equals(COMMAND_MARKREADONLYNONAV) AndAlso CurrentPageHasTiming AndAlso Not .IsTimed AndAlso Not mobjNavigator.RequestObject.TimeoutAction = VELTADORRequest.EnumTimeoutActions.ContinueAndDisableTiming Then
              'this is the case when timed out and test contains Continue-and-disable-timing. A save with new command timeout is made and now
              'we changed the command from nav command of next or previous to intimate client.
              strCommand = COMMAND_TIMEOUT
            End If

            ' This must match the condition that set ProcessMarkReadOnlyCommand above; otherwise
            ' the flag stays set after this request. The page is marked read-only and its delivery
            ' mode is switched to review.
            If strCommand.Equals(COMMAND_MARKREADONLYNONAV) OrElse (CurrentPageHasRetries AndAlso .SpecifiedItemsNavigation AndAlso Not .IgnoreReviewDeliveryMode) Then
              .ProcessMarkReadOnlyCommand = False
              VELTADOR.Storage.VELTADORUtility.SetCascadingAttribute(.CurrentPage.XMLResultElement, "ronly", "True")
              'When Mark Items Read Only Without Clicking The Next Button After Discarding Any Changes Is Selected The Delivery For The Question Is Changed To Review
              VELTADOR.Storage.VELTADORUtility.SetAttributeValue(.CurrentPage.XMLResultElement, "Del", Convert.ToString(CInt(Navigator.DeliverableOptions.delvOnlyReviewAllowed)))
            End If

            ' Let Irregularity (DKT) have priority over Audio Capture (WSE)

            If .TriggeredIrregularityId <> 0 Then

              ' An irregularity outranks audio capture: the command becomes QUIT and the audio
              ' capture flag is left untouched.
              strCommand = COMMAND_QUIT

            Else
              ' With Audio Capture, we only reload if the page was requiring audio capture.

              Select Case .AudioCaptureRequiredFlagTriggered

                Case Navigator.AudioCaptureFlag.SinglePageRequired, Navigator.AudioCaptureFlag.GlobalPageRequired

                  ' First order of business is to determine if we should ignore audio capture and not reload.
                  If String.Compare(strCommand, COMMAND_NEXT, StringComparison.OrdinalIgnoreCase) = 0 OrElse
                      String.Compare(strCommand, COMMAND_PREVIOUS, StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' Need to reload the page
                    strCommand = COMMAND_RELOAD
                    ' Leaving the Select here skips the clearing below, so the audio capture flag
                    ' stays set for the reload that follows.
                    Exit Select
                  Else
                    .AudioCaptureRequiredFlagTriggered = Navigator.AudioCaptureFlag.None ' Property is a static, so clear it out now.
                  End If

                ' When audio capture is not required for the page, only NEXT forces a reload. BACK
                ' and every other command just clear the flag.
                Case Navigator.AudioCaptureFlag.GlobalPageNotRequired
                  If String.Compare(strCommand, COMMAND_NEXT, StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' Need to reload the page
                    strCommand = COMMAND_RELOAD
                    Exit Select
                  Else
                    .AudioCaptureRequiredFlagTriggered = Navigator.AudioCaptureFlag.None ' Property is a static, so clear it out now.
                  End If

                ' ForceReload reloads on every command and never clears the flag here.
                Case Navigator.AudioCaptureFlag.ForceReload
                  ' With audio capture, if we stop training and start the test for a normal (no document locking)
                  ' test, then the reload functionality does not work as it checks that the enabled state has changed.
                  ' But for WSE and RPL, we need to reload with every page.
                  strCommand = COMMAND_RELOAD
              End Select

            End If

          Else
            ' We Shouldnt Call Update Result in readonly mode
            ' With ReadOnlyReview we should be updating in UpdateResult mode only on the last page during the final save 
            'UpdateReadOnlyResult returns true if result is update-able else false

            .UpdateReadOnlyResult(False, blnMarkCorrect, isSwap, False)

            If strCommand.Equals(COMMAND_MARKREADONLYNONAV) Then
              VELTADOR.Storage.VELTADORUtility.SetAttributeValue(.CurrentPage.XMLResultElement, "Del", Convert.ToString(CInt(Navigator.DeliverableOptions.delvOnlyReviewAllowed)))
            End If

          End If

          'Move Navigation code after update result 
          ' setting csim results to 4 should only occur when 
          ' you navigate, not when you quit.

          If String.Compare(strCommand, COMMAND_SWAPCONTENTLANGUAGE, StringComparison.OrdinalIgnoreCase) = 0 OrElse
             String.Compare(strCommand, COMMAND_SWAPLANGUAGE, StringComparison.OrdinalIgnoreCase) = 0 OrElse
             String.Compare(strCommand, COMMAND_BROWSERREFRESH, StringComparison.OrdinalIgnoreCase) = 0 OrElse
             String.Compare(strCommand, COMMAND_AUTOREFRESH, StringComparison.OrdinalIgnoreCase) = 0 Then

          Else

            ' reset the RGFI back to nothing before moving away from a current page to avoid fat fingered RF reviewing results.
            If String.Compare(strCommand, COMMAND_REFRESH, StringComparison.OrdinalIgnoreCase) = 0 Then
              VELTADORUtility.SetAttributeValue(.ResultXml.DocumentElement, "RGFI", "")
            End If

            ' Commands other than the two language swaps, browser refresh and auto refresh reach
            ' this point, and only they move the navigator. Those four rebuild the current page in
            ' place. CompleteClose is checked first so Navigate is never called, and
            ' wasCompleteClose later skips building an item.
            If .CompleteClose Then
              ' Prevents error in Class.Navigator.Navigate() when .SessionComplete is true
              wasCompleteClose = True
            ' When the session is complete, the current item moves to the last item instead of
            ' navigating, and later steps handle what follows it.
            ElseIf .SessionComplete Then
              'While Using QUIT From Review Screen JS Error Displayed And Subsequent CarryOver Question Displayed
              'So the Question That Would Carryover Is DIsplayed To The Candidate. This Is Happening When The Candidate Is At The 
              'End ( Last Question) Of The Test And Clicks The Quit Button . So The NavigatorSub NavigateToLastCarryoverItem Is
              'Going To Be Called, Let Me Know If You Find Out Any Othe Issue. 
              ' we should just set the current item to be the last item and let the rest of the logic
              ' handle the literally last element insertion.
              .MoveToLastItem()
            ElseIf String.Compare(strCommand, COMMAND_NAVIGATEANDQUIT, StringComparison.OrdinalIgnoreCase) = 0 Then
              ' NAVIGATEANDQUIT always moves forward, whatever the target. The close script and
              ' final save come later, when the page is built.
              .Navigate(Navigator.EnumNavigation.enNext, strTarget, rtcReturnCaller)
            Else
              .Navigate(Me.ConvertCommandToEnum(strCommand), strTarget, rtcReturnCaller)
            End If

          End If

          ' This takes only a positive irregularity id. The window always closes with the
          ' IRREGULARITY script, but the test is scored and flagged as final-saved only in
          ' continue mode.
          If .TriggeredIrregularityId > 0 Then

            ' Only continue mode scores here. The second argument is True only for a complete
            ' close.
            If .TestMode = Navigator.EnumTestMode.etmContinue Then
              If .CompleteClose = False Then
                .ScoreTestAndSetCompleteFlag(True)
              Else
                ' Score test and mark results as complete.
                .ScoreTestAndSetCompleteFlag(True, True)
              End If
              Me.mblnLocalFinalSave = True
            End If
            ' The irregularity close script is returned in every mode, whether or not the test was
            ' scored.
            retVal = GetCloseBrowserScript("IRREGULARITY")

          Else

            ' Removed the calls to oResCache.LogTime. stuff.

            ' Only build an item if we are not in a completeclose situation
            If Not wasCompleteClose AndAlso .CurrentPage.Items IsNot Nothing AndAlso .CurrentPage.Items.Count > 0 Then

              ' deliveryType is set only in this branch and is read again further down in the same
              ' branch. Object types 8 and 16 end the test in continue mode.
              deliveryType = CType(.CurrentPage.Items(1), Item).ObjectType

              ' if the deliveryMode is a subtest then complete the navigator.
              ' only do this in continue mode
              If .TestMode = Navigator.EnumTestMode.etmContinue Then
                If (deliveryType = 16) OrElse (deliveryType = 8) Then
                  .IsComplete = True
                End If
              End If

              ' Build the item now
              ' Check for critical sections
              If .CriticalSectionFailed AndAlso .CriticalFailureMessage.Length > 0 Then

                retVal = GetAutoRefreshScript(.CriticalFailureMessage)
                simHtml = ""

              ElseIf Not .SessionPaused Then

                Select Case strCommand

                  Case COMMAND_REFRESH, COMMAND_SWAPLANGUAGE

                    retVal = mobjBuild.BuildSkin()

                  Case COMMAND_NAVIGATEANDQUIT

                    ' Create close script for Navigate And Quit Commands
                    retVal = GetCloseBrowserScript(COMMAND_NAVIGATEANDQUIT)

                    ' Only do the final save if this was not a critical section failure
                    Me.mblnLocalFinalSave = True

                  Case COMMAND_SWAPCONTENTLANGUAGE

                    ' A non-empty frame name is converted to True. The frame becomes the main
                    ' markup and the item travels as simulation markup.
                    If .CurrentPage.Frame.Length Then
                      retVal = mobjBuild.BuildFrame(.CurrentPage.Frame)
                      simHtml = mobjBuild.BuildItem()
                    Else
                      retVal = mobjBuild.BuildItem()
                    End If

                  Case Else

                    If .CurrentPage.IsReview Then
                      mblnIsReview = True
                    End If

                    If .IsNewUI OrElse .IsStart Then
                      ' We can start by delivering the shell
                      retVal = mobjBuild.BuildSkin()
                    ElseIf .IsNewFrame OrElse strCommand.Equals(COMMAND_PROCTORNAV, StringComparison.Ordinal) Then
                      ' We can start by delivering the inside of the Frame
                      If .CurrentPage.Frame.Length Then
                        retVal = mobjBuild.BuildFrame(.CurrentPage.Frame)
                        'If review, put the review here
                        If .IsReview Then
                          simHtml = mobjBuild.BuildReview()
                        Else
                          simHtml = mobjBuild.BuildItem()
                        End If
                      Else
                        If .IsReview Then
                          retVal = mobjBuild.BuildReview()
                        Else
                          retVal = mobjBuild.BuildItem()
                        End If
                      End If
                    ElseIf .IsReview Then
                      ' They navigated to Review statistics
                      retVal = mobjBuild.BuildReview()
                    Else
                      retVal = mobjBuild.BuildItem()
                    End If

                End Select

                ' Simulation markup from the builder replaces any simHtml set in the Select above,
                ' including the item markup from a frame build.
                If mobjBuild.HasSimulationHtml Then
                  simHtml = mobjBuild.SimulationHtml
                End If

              Else
                retVal = Me.GetSessionPausedCloseScript()

              End If

              ' onyly do these actions in continue mode
              If .TestMode = Navigator.EnumTestMode.etmContinue Then
                ' Test-ending object types score the test and return early, so none of the saves
                ' below run for this request.
                If (deliveryType = 16) OrElse (deliveryType = 8) Then
                  ' treat this as we just scored the item as we are just finishing a test
                  If .CompleteClose = False Then
                    .ScoreTestAndSetCompleteFlag(False)
                  Else
                    ' Score test and mark results as complete.
                    .ScoreTestAndSetCompleteFlag(False, True)
                  End If
                  Me.mblnLocalFinalSave = True
                  Return retVal
                End If
              End If

              ' A restart writes a full start record instead of a plain Save. The
              ' remaining-minutes and resource-date rules match the auto refresh path.
              If Not .RestartTest Then

                If .SessionPaused Then

                  ' A paused session saves with status "Paused" and the current item number.
                  .Save("Paused", False, 99, simHtml, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)

                ' Closing saves, for a complete session or NAVIGATEANDQUIT, pass False as the
                ' second Save argument. Only an ordinary move below passes True.
                ElseIf .SessionComplete OrElse strCommand.Equals(COMMAND_NAVIGATEANDQUIT, StringComparison.Ordinal) Then

                  ' Need to update since we just navigated away
                  ' This Quit forced is true if the session is complete or 
                  ' if we performed a NAVIGATEANDQUIT command
                  .Save(Me.mobjBuild.CurrentLocation, False, 99, simHtml, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)

                Else
                  .Save(Me.mobjBuild.CurrentLocation, True, 99, simHtml, False, False, True, .ValidationGuid, Me.mobjBuild.CurrentNumber, False)

                End If
              Else

                ' Handle Save more inline with inline calls for other requests.

                Dim templateUrid As String = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(Me.mobjNavigator.TestXml.DocumentElement, "TemplateUrid", "")
                Dim templateSpecified As Boolean = Not String.IsNullOrEmpty(templateUrid)

                Dim resDateTime As DateTime = DateTime.MinValue
                If Not templateSpecified Then
                  resDateTime = Me.Storage.GetResourceDateTimeFromURID(Me.mobjNavigator.TestURID)
                Else
                  resDateTime = Me.Storage.GetResourceDateTimeFromURID(templateUrid)
                End If

                Dim remainingMinutes As Integer = -1
                If Me.mobjNavigator.IsTimed Then
                  ' Milliseconds become whole minutes by two integer divisions, so 150000 ms gives
                  ' 2 and anything under 60000 ms gives 0. An untimed test records -1.
                  remainingMinutes = Me.mobjNavigator.TimeRemaining ' we have milliseconds, but we need the number of minutes
                  remainingMinutes = remainingMinutes \ 60
                  remainingMinutes = remainingMinutes \ 1000
                End If

                Me.Storage.SaveStartRecord(
                  Me.ResultID,
                  .ResultStartNumber,
                  Me.Browser,
                  Me.mstrBrowserVersion,
                  Me.mstrOperatingSystem,
                  Me.VideoResolution,
                  Me.Colors,
                  Me.Language, "", Me.IPAddress,
                  Me.mstrStationNumber,
                  0,
                  Me.mobjNavigator.ResultXml,
                  simHtml,
                  Me.TestType,
                  Me.ValidationGuid,
                  False,
                  False,
                  resDateTime,
                  Me.VELTADORVersion,
                  Me.UserAgent,
                  Me.StartError,
                  Me.mobjBuild.CurrentLocation,
                  Me.mstrSecureBrowserVersion,
                  Me.mstrSecureBrowserIdentifier,
                  Me.mintJavascriptErrorLine,
                  Me.mstrJavascriptErrorUrl,
                  Me.mstrJavascriptErrorMsg, Nothing,
                  Me.mlngResultMethodID,
                  Me.mstrPropertiesXml,
                  .Answers,
                  Me.mobjBuild.CurrentNumber,
                  .CurrentNavigation,
                  Me.StartTypeID,
                  remainingMinutes,
                  .LastModificationApplied,
                  Me.UserID,
                  Me.LocalServerID,
                  Me.Wireless,
                  Me.ErrorSeen, Me.ErrorItems, Me.ErrorLocation,
                  Me.MediaUrlOverride,
                  Me.Country,
                  Me.Region,
                  Me.City,
                  Me.Postal,
                  Me.FormID,
                  Me.mobjNavigator.TestXml,
                  Me.IsSecure,
                  Me.IsRemoteDesktopEnabled,
                  Me.mobjNavigator.ActiveSessionID)

              End If

            Else

              ' Finish the navigator
              If .TestMode = Navigator.EnumTestMode.etmContinue Then
                ' No items on the new page, or a complete close, ends the test. In continue mode
                ' the test is scored and flagged as the final save, and the close script always
                ' carries the command.
                If Not .CompleteClose = True Then
                  .ScoreTestAndSetCompleteFlag(True)
                Else
                  ' Score test and mark results as complete.
                  .ScoreTestAndSetCompleteFlag(True, True)
                End If
                Me.mblnLocalFinalSave = True
              End If

              retVal = Me.GetCloseBrowserScript(strCommand)

            End If

          End If

        Else

          ' This uses the same 5-minute grace window. Inside it, the navigator, this object and
          ' the builder all take the stored result guid and the client gets an auto refresh;
          ' outside it, the window closes.
          If .LastValidationGuid = .ValidationGuid AndAlso (DateTime.Now - .ResultLastModified).TotalMinutes < 5 Then

            .ValidationGuid = .ResultValidationGuid
            Me.ValidationGuid = .ResultValidationGuid
            Me.mobjBuild.ValidationGuid = .ResultValidationGuid

            Me.mblnGuidInvalid = True

            retVal = Me.GetAutoRefreshScript("")

          Else

            Me.mblnGuidInvalid = True
            retVal = Me.GetInvalidGuidCloseScript()
            Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")

          End If

        End If

      End With

      Return retVal

    Catch ex As Exception
      ' Track Security Exceptions
      If mobjNavigator.SecurityViolation Then
        ' This records a security violation before rethrowing. Throw keeps the original exception
        ' and stack trace.
        mblnSecurityException = True
      End If
      Throw
    End Try

  End Function

#End Region

#Region "Domc"

  ''' <summary>
  ''' Process a DOMC command. Returns a string indicating the result of the Javascript call required
  ''' to handle this response accurately.
  ''' </summary>
  ''' <returns>String with the result of the js call.</returns>
  Private Function ProcessDomcCommand() As String

    Dim retVal As String

    Try

      With mobjNavigator

        If .GuidValidated(True) Then

          ' Here the navigator takes this object's token, the opposite direction from refresh.
          .ValidationGuid = Me.ValidationGuid

          If Not .CurrentPageIsReadOnly OrElse .IsComplete Then
            .UpdateResult(False, False, False, False, False)
          Else
            .UpdateReadOnlyResult(False, False, False, False)
          End If

          ' The save runs whether or not the update succeeded.
          .Save("", True, 99, "", False, False, True, Nothing, "", False)

          ' Cases are tried in order, and the first true one wins. A complete close or complete
          ' session returns "0"; otherwise the navigator's DOMC value is returned.
          Select Case True
            Case .CompleteClose
              retVal = "0"

              ' Handle SessionComplete flag
            Case .SessionComplete
              retVal = "0"

            Case Else
              retVal = .DomcReturn

          End Select

        Else

          ' This uses the same 5-minute grace window as the other commands. Here the refresh
          ' script replaces the DOMC return value, so the caller receives markup instead of "0" or
          ' DomcReturn.
          If .LastValidationGuid = .ValidationGuid AndAlso (DateTime.Now - .ResultLastModified).TotalMinutes < 5 Then

            .ValidationGuid = .ResultValidationGuid
            Me.ValidationGuid = .ResultValidationGuid
            Me.mobjBuild.ValidationGuid = .ResultValidationGuid

            Me.mblnGuidInvalid = True

            retVal = Me.GetAutoRefreshScript("")

          Else

            Me.mblnGuidInvalid = True
            retVal = Me.GetInvalidGuidCloseScript()
            Utility.LogMessage(Me.ProgramID, 2, "Guid Violation", "An attempt was made to navigate an exam in VELTADOR for ResultID " & Me.ResultID.ToString & ", but was stopped due to an invalid security Guid.")

          End If

        End If

      End With

      Return retVal

    Catch ex As Exception
      ' Track Security Exceptions
      If mobjNavigator.SecurityViolation Then
        ' This records a security violation before rethrowing. Throw keeps the original exception
        ' and stack trace.
        mblnSecurityException = True
      End If
      Throw
    End Try

  End Function

#End Region

#Region "Score Preview"

  ''' <summary>
  ''' Process the Score Preview command. WCairo-only command.  Not sure why it is supported in NO-WCAIRO
  ''' builds since we don't have a control panel in that version and this command is used to monitor
  ''' changes in content of visible controls since the last request was rendered.
  ''' </summary>
  ''' <returns>A String containing the Javascript required to handle this call.</returns>
  Private Function ProcessScorePreviewCommand() As String

    ' Need to update result so the answer is correct.
    mobjNavigator.UpdateResult(False, False, False, False, False)

    ' The update above sits outside the Try, so its failures reach the caller. Only failures while
    ' reading the item yield an empty string.
    Try

      Dim itmCurrent As Item = CType(mobjNavigator.CurrentPage.Items(1), Item)
      Dim sbResponse As New System.Text.StringBuilder()

      ' The reply is three fields, each wrapped in "|~" and "~|" and joined by "~|~": score,
      ' correct or incorrect, then the answer. For example, a score of 1 and answer B give
      ' "|~1~|~correct~|~B~|".
      sbResponse.Append("|~")
      sbResponse.Append(itmCurrent.Score)
      sbResponse.Append("~|~")

      If itmCurrent.IsCorrect Then
        sbResponse.Append("correct")
      Else
        sbResponse.Append("incorrect")
      End If

      sbResponse.Append("~|~")
      sbResponse.Append(itmCurrent.Answer)
      sbResponse.Append("~|")

      Return sbResponse.ToString

    Catch

      ' Not sure what to do with errors, for now just return gibberish.
      Return ""

    End Try

  End Function

#End Region

#Region "User Preview (Item will be read-only)"

  ''' <summary>
  ''' Builds an item for preview from either results or items.
  ''' </summary>
  ''' <param name="updateResult">
  ''' Specifies whether or not to include updated response data from the client.
  ''' Specify False to show the response data from the client (allowing the reviewer
  ''' to revert back to the last-saved state).
  ''' Specify True to leave response data intact.
  ''' </param>
  ''' <returns>A String representing the skin for the result.</returns>
  ''' <remarks>
  ''' Allow for show original comparison in preview results.  This should only work
  ''' for VELTADOR and shouldnt get wired into the Browser Integration stuff.
  ''' Removed domains and passed in resultID to LogoutResult
  ''' </remarks>
  Private Function ProcessItemReviewCommand(updateResult As Boolean) As String

    Dim simhtml As String = String.Empty

    ' Both builder and local preview flags are raised before any navigator work and are lowered
    ' together at the end.
    mobjBuild.ItemReviewMode = True
    ItemPreviewMode = True

    ' First we need to reload the Result
    ' Since the ResultID is already loaded into the XML Result document we will need to clear out
    ' all of the Responses that we already have

    With mobjNavigator

      ' Set reviewMode to true so we don't have to encrypt everything here.
      ' Just encrypt the item before returning it.

      If Not .GuidValidated(False) Then
        Me.mblnGuidInvalid = True
      Else

        .ValidationGuid = Me.ValidationGuid

        ' Update the current page with the POSTed data (unless a show original view was requested).
        If updateResult AndAlso HttpContext.Current IsNot Nothing AndAlso
           HttpContext.Current.Request IsNot Nothing AndAlso
           HttpContext.Current.Request.HttpMethod.Equals("POST", StringComparison.OrdinalIgnoreCase) Then

          Dim CurrentPageKey As String = .RequestObject.CurrentItems

          ' The client element is captured before the update so it can be restored afterwards on
          ' both branches.
          Dim ClientElement As XmlElement = .LoadNamedObjectAsCurrentElement(CurrentPageKey)

          If .UpdateReadOnlyResult(False, False, False, False) Then

            ' Force the database save counter to -1, LINQ will assume it's a new result,
            ' since this will cause the TestXml to be sent over as well, replacing the original.
            .PostedSaveCounter = .DatabaseSaveCounter
            .DatabaseSaveCounter = -1
            .ResetCurrentElement(ClientElement)

            .Save("", True, 99, "", False, False, True, Nothing, "", False) ' Need to hit the database as well, not just update Storage object.

          Else
            .ResetCurrentElement(ClientElement)
          End If

        End If

        ' If our target isn't nothing or "", then this is a call to view an item only.
        If Not String.IsNullOrEmpty(Me.Target) Then

          .UnsetReviewMode()

          .GoToItem(Me.Target, False, True, Navigator.ReviewNavigationModes.reviewItem)

          mobjBuild.GoToItemID = Me.Target
          ' PS-7 VELTADOR: Need to make sure when going to a particular item for review, all previously set ITEM MODIFICATION ( Pos + Change )settings are honored )
          mobjNavigator.DeliveryModes = (mlngDeliveryModes And 15) Or (.DeliveryModes And 112)
          mobjBuild.DeliveryModes = mobjNavigator.DeliveryModes

          ' Build our item
          simhtml = Utility.SuppressErrors(mobjBuild.BuildItem())

        End If

        ' Added check for DM_NOLOGOUT
        If (mobjNavigator.TestOverrides And 268435456) = 0 Then
          Storage.LogoutResult(Me.ResultID)
        End If

      End If

    End With

    ' Both preview flags are cleared on every path that returns here, including an invalid token.
    ItemPreviewMode = False
    mobjBuild.ItemPreviewMode = False
    mobjBuild.ItemReviewMode = False

    Return simhtml

  End Function

#End Region

#Region "Return/Get current Item"

  ''' <summary>
  ''' Process a GetItem reques, returns the current item.
  ''' </summary>
  ''' <returns>String containing the item.</returns>
  Private Function ProcessItemCommand() As String

    ' now tracking if we have set the flag for html being delivered and only want to build once
    Dim blnItemHTMLUsed As Boolean = mobjNavigator.ItemHtmlUsed

    ' Don't build the item now, if it was already built and cached.
    ' Make sure we don't build the item more than once
    Dim mstrItem As String = mobjNavigator.CachedItem

    ' The repeat check comes before the cache, so a second GetItem gets the used-item script even
    ' when a cached item exists.
    If blnItemHTMLUsed Then
      With mobjNavigator
        Utility.LogError(.ProgramID, 6001, "GetItem called more than once", "GetItem was called more than once for result id " & .ResultID.ToString)
      End With
      Return GetItemHtmlUsedScript()
    ElseIf mstrItem.Length Then
      Return mstrItem
    ElseIf mobjNavigator.CurrentPage.IsReview Then
      ' Implement the ability of LEP to request an item review via the engines normal item rendering process.
      Return mobjBuild.BuildReview()
    Else
      ' added call to BuildSimulationHTML so that we can determine if we need to actually do this or not
      Return mobjBuild.BuildItem()

    End If

  End Function

#End Region

#Region "ScoreDialog and ScoreDialogPartial"

  ''' <summary>
  ''' Process a ScoreDialog command.
  ''' </summary>
  ''' <param name="strCommand">String indicating which command to run.</param>
  ''' <returns>A string containing the result of the skin build.</returns>
  Private Function ProcessScoreDialogCommand(ByVal strCommand As String) As String

    ' Upper-casing makes the match ignore case. Any other command returns an empty string.
    Select Case strCommand.ToUpperInvariant
      Case COMMAND_SCOREDIALOG
        Return mobjBuild.BuildScoreDialog()
      Case COMMAND_SCOREDIALOGPARTIAL
        Return mobjBuild.BuildScoreDialogPartial()
      Case Else
        ' should never get here
        Return ""
    End Select

  End Function

#End Region

#Region "Display Only"

  ''' <summary>
  ''' Process a Display Only request (no navigator).
  ''' </summary>
  ''' <returns>String containing the text to display.</returns>
  ''' <remarks>
  ''' 1/31/2007 WCAIRO Moved for Non-com compatability
  ''' new delegated classes for Build and Storage
  ''' </remarks>
  Private Function ProcessDisplayCommand() As String

    'since we are not in the Navigator we do not need to create one and because
    'this is not an ZItem URID we cannot use the generic Build.GetItemSource method
    'so we need to simulate it here
    'CMD objects built without a Navigator no longer need to create a Data Services object
    Return mobjBuild.BuildDisplay(Me.URID)

  End Function

#End Region

#Region "Stand Alone Item"

  ''' <summary>
  ''' Process a Stand-alone Item command.  Renders an item, let VELTADOR determine which is desired
  ''' instruction, simulation, or item.
  ''' </summary>
  ''' <returns>String containing the item, simulation, or instruction.</returns>
  ''' <remarks>This is used only through Web Services on VELTADOR's portion.</remarks>
  Private Function ProcessStandAloneItemCommand() As String

    ' Leave this at build local. This should be the only place we don't use mobjButLocal aside from where we call it through ServiceInterfaceGateway
    Return mobjBuild.BuildStandAloneItem(Me.URID)

  End Function

#End Region

#Region "Instruction"

  ''' <summary>
  ''' Process a request for an Instruction item.  Used by Gateway Service, not active in VELTADOR.
  ''' </summary>
  ''' <returns>String containing the instruction.</returns>
  ''' <remarks>
  ''' 1/31/2007 WCAIRO Moved for Non-com compatability
  ''' new delegated classes for Build and Storage
  ''' </remarks>
  Private Function ProcessInstructionCommand() As String

    'since we are not in the Navigator we do not need to create one and because
    'this is not an ZItem URID we can use the generic Build.GetItemSource method
    'if we continue to create a Data Services object, we should destroy it
    'Build no longer creates a Data Services by default
    'but we still need one to pass to GetItemSource
    ' 04/04/07 - WCAIRO: use ItemLocalize.GetItemSourceFromURID instead of Build.GetItemSource
    ' new delegated classes for Build and Storage
    Return mobjBuild.BuildInstructions(Me.URID)

  End Function

#End Region

#Region "Simulation"

  ''' <summary>
  ''' Process a request for a Simulation item.  Used by Gateway Service, not active in VELTADOR.
  ''' </summary>
  ''' <returns>String containing the simulation.</returns>
  ''' <remarks>
  ''' 1/31/2007 WCAIRO Moved for Non-com compatability
  ''' new delegated classes for Build and Storage
  ''' </remarks>
  Private Function ProcessSimulationCommand() As String

    'since we are not in the Navigator we do not need to create one and because
    'this is not an ZItem URID we can use the generic Build.GetItemSource method
    'if we continue to create a Data Services object, we should destroy it
    'Build no longer creates a Data Services by default
    'but we still need one to pass to GetItemSource
    ' 04/04/07 - WCAIRO: use ItemLocalize.GetItemSourceFromURID instead of Build.GetItemSource
    ' new delegated classes for Build and Storage
    Return mobjBuild.BuildSimulation(Me.URID)

  End Function

#End Region

#Region "Frame"

  ''' <summary>
  ''' Process a request for a Frame item.  Used by Gateway Service, not active in VELTADOR.
  ''' </summary>
  ''' <returns>String containind the Frame.</returns>
  ''' <remarks>
  ''' 1/31/2007 WCAIRO Moved for Non-com compatability
  ''' new delegated classes for Build and Storage
  ''' </remarks>
  Private Function ProcessFrameCommand() As String

    Dim retVal As String

    'since we are not in the Navigator we do not need to create one and because
    'this is not an ZItem URID we can use the generic Build.GetItemSource method
    'if we continue to create a Data Services object, we should destroy it
    'Build no longer creates a Data Services by default
    'but we still need one to pass to GetItemSource
    ' 04/04/07 - WCAIRO: use ItemLocalize.GetItemSourceFromURID instead of Build.GetItemSource
    ' new delegated classes for Build and Storage

    ' the Service must use a frame here to avoid having to reload the item every time the user moves
    retVal = mobjBuild.BuildFrame(Me.URID)

    ' An empty frame result falls back to building the item.
    If retVal.Length = 0 Then

      ' No frame found, so just build the item instead.
      retVal = mobjBuild.BuildItem()

    End If

    Return retVal

  End Function

#End Region

#Region "Skin"

  ''' <summary>
  ''' Process a request for a Skin item.  Used by Gateway Service, not active in VELTADOR.
  ''' </summary>
  ''' <returns>String containing the Skin.</returns>
  ''' <remarks>
  ''' 1/31/2007 WCAIRO Moved for Non-com compatability
  ''' new delegated classes for Build and Storage
  ''' </remarks>
  Private Function ProcessSkinCommand() As String

    ' the Service must use a frame here to avoid having to reload the item every time the user moves
    Return mobjBuild.BuildSkin()

  End Function

#End Region

#Region "GoToKey and GoTo"

  ''' <summary>
  ''' Process a GoToKey command.
  ''' </summary>
  ''' <param name="ItemID">String containing the Key to the item to display.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Used by Gateway Services and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToKeyCommand(ByVal ItemID As String) As String
    ' Setting views only parameter to False
    Return ProcessGoToCommand(ItemID, False, False, String.Empty, True)

  End Function

  ''' <summary>
  ''' Process a GoToKey command.
  ''' </summary>
  ''' <param name="ItemID">String containing the Key to the item to display.</param>
  ''' <param name="ViewOnlySuppressErrors">Boolean indicating whether to supress view errors and save failures.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Used by Gateway Services and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToKeyCommand(ByVal ItemID As String, ByVal ViewOnlySuppressErrors As Boolean) As String
    ' Setting views only parameter to False
    Return ProcessGoToCommand(ItemID, ViewOnlySuppressErrors, False, String.Empty, True)
  End Function

  ''' <summary>
  ''' Process a GoToKey command.
  ''' </summary>
  ''' <param name="ItemID">String containing the Key to the item to display.</param>
  ''' <param name="ViewOnlySuppressErrors">Boolean indicating whether to supress view errors and save failures.</param>
  ''' <param name="InReviewMode">Boolean indicating whether or not the user is in review mode.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Used by Gateway Services and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToKeyCommand(ByVal ItemID As String,
                                         ByVal ViewOnlySuppressErrors As Boolean,
                                         ByVal InReviewMode As Boolean) As String
    ' Setting views only parameter to False
    Return ProcessGoToCommand(ItemID, ViewOnlySuppressErrors, InReviewMode, String.Empty, True)
  End Function

  ''' <summary>
  ''' Process a GoToKey command.
  ''' </summary>
  ''' <param name="ItemID">String containing the Key to the item to display.</param>
  ''' <param name="ViewOnlySuppressErrors">Boolean indicating whether to supress view errors and save failures.</param>
  ''' <param name="InReviewMode">Boolean indicating whether or not the user is in review mode.</param>
  ''' <param name="ReviewModeNavigationCommand">String indicating the first command executed before invoking this request.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Used by Gateway Services and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToKeyCommand(ByVal ItemID As String,
                                         ByVal ViewOnlySuppressErrors As Boolean,
                                         ByVal InReviewMode As Boolean,
                                         ByVal ReviewModeNavigationCommand As String) As String
    ' Setting views only parameter to False
    Return ProcessGoToCommand(ItemID, ViewOnlySuppressErrors, InReviewMode, ReviewModeNavigationCommand, True)
  End Function

  ''' <summary>
  ''' Process a GoTo command.
  ''' </summary>
  ''' <param name="ItemID">String containing the sort key of the item to display.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Called by the THREDDS web portal and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToCommand(ByVal ItemID As String, Optional idIsKey As Boolean = False) As String

    ' Setting works only parameter to False
    Return ProcessGoToCommand(ItemID, False, False, String.Empty, idIsKey)

  End Function

  ''' <summary>
  ''' Process a GoTo command.
  ''' </summary>
  ''' <param name="ItemID">String containing the sort key of the item to display.</param>
  ''' <param name="ViewOnlySuppressErrors">Boolean indicating whether to supress view errors and save failures.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Called by the THREDDS web portal and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToCommand(ByVal ItemID As String, ByVal ViewOnlySuppressErrors As Boolean, Optional idIsKey As Boolean = False) As String

    ' Setting works only parameter to False
    Return ProcessGoToCommand(ItemID, ViewOnlySuppressErrors, False, String.Empty, idIsKey)

  End Function

  ''' <summary>
  ''' Process a GoTo command.
  ''' </summary>
  ''' <param name="ItemID">String containing the sort key of the item to display.</param>
  ''' <param name="ViewOnlySuppressErrors">Boolean indicating whether to supress view errors and save failures.</param>
  ''' <param name="InReviewMode">Boolean indicating whether or not the user is in review mode.</param>
  ''' <returns>A string containing the JS or HTML required to accurately handle this request.</returns>
  ''' <remarks>Called by the THREDDS web portal and can redirect the User from the normal flow.</remarks>
  Private Function ProcessGoToCommand(ByVal ItemID As String, ByVal ViewOnlySuppressErrors As Boolean,
                                       ByVal InReviewMode As Boolean, Optional idIsKey As Boolean = False) As String

    ' Setting works only parameter to False
    Return ProcessGoToCommand(ItemID, ViewOnlySuppressErrors, InReviewMode, String.Empty, idIsKey)

  End Function


#End Region

#End Region

End Class
