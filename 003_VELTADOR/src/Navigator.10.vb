Option Explicit On
Imports VELTADOR.Storage, BRIDATOR.Utilities, ITS.Scripting, BRIDATOR.BrowserInformation
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Web.Caching
Imports System.Xml
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR.Client
Imports System.Configuration


Partial Public Class Navigator

#Region "Member Variables"
    'Used by internal load algorithm

    'reset for each item


#End Region

#Region "Internal Load Algorithm"
    Private Sub InternalLoad()

        'Internal Load is made up of two main units of work:
        '1) Load the result document
        '2) Apply the modification XML

        'Load
        '-----------
        'Load the Test Result and Test Session variables
        'Load ResultXml for the student result.
        ' - Ensure that the ResultXml is nut null before starting.
        ' - If we already loaded the ResultID don't reload it (note that we may have deleted the current one)

        If ((mobjResultXml Is Nothing) AndAlso (mlngResultID <> 0)) OrElse (Not mlngLastLoadedResultID = mlngResultID) Then

            'Kick a reset if the ResultID changes in a legacy app.
            If mlngLastLoadedResultID <> mlngResultID AndAlso mlngLastLoadedResultID <> 0 Then 'So this is not the first load as well...
                ' Runs only when switching from one loaded nonzero ID to another. The first load
                ' skips it.
                InitializeAfterResultIDChange()
            End If

            'Normal Internal Load.
            Dim objTestXml As XmlDocument = Nothing
            Dim reportingData As Byte() = Nothing
            Dim objModificationXml As XmlDocument = Nothing
            Dim blnMultiEventForm As Boolean = False
            mobjResultXml = mobjStorage.GetResult(mlngResultID, mblnResultIsActive, mintResultStartNumber, mintCBTStartNumber, mintPPStartNumber, mblnRetrieveAnnotations, mstrAnnotations, mblnSessionComplete, mstrResultValidationGuid, mblnCheckBackgroundSave, mintDatabaseSaveCounter, mstrBackgroundSaveXml, mlngConfigurableTools, mlngEnabledTools, mdtmTestModify, mstrStartGuid, mstrLastValidationGuid, mblnSessionPaused, mstrAnswers, mstrNavigateTo, objTestXml, reportingData, mdblModifiedTimeFactor, objModificationXml, mblnCompleteClose, blnMultiEventForm)
            If blnMultiEventForm Then
                ' Bit 1 of QueryOptions mirrors the multi-event flag. The And Not mask clears only
                ' that bit and keeps the others.
                QueryOptions = QueryOptions Or 1
            Else
                QueryOptions = QueryOptions And (Not CLng(1))
            End If

            If Not mstrResultValidationGuid Is Nothing Then
                ' Upper-cased so it compares equal to GUIDs generated in this class, which are
                ' also upper case.
                mstrResultValidationGuid = mstrResultValidationGuid.ToUpperInvariant()
            End If

            'If the event form has an administrative password set, make sure to use that for the session storage
            Dim adminPassword As String = If(mobjResultXml Is Nothing, "", VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "FAP", ""))
            ' A password already set on storage is kept. FAP only fills it in when none is set.
            If Not String.IsNullOrEmpty(adminPassword) AndAlso Not mobjStorage.IsAdminPasswordSet Then
                mobjStorage.AdminPassword = adminPassword
                UsesAdminPassword = True
            End If

            'keep track of the last loaded result ID
            mlngLastLoadedResultID = mlngResultID

            ' Only a test document delivered with the result marks the test dynamic. Otherwise
            ' this method leaves the flag and cached test values as they were.
            If Not objTestXml Is Nothing Then
                mblnIsDynamicTest = True
                mobjTestXml = objTestXml
                mstrTestURID = String.Empty
                mstrLastLoadedTestURID = TestURID
                mstrLastLoadedTestLanguage = Language
            End If
            'Build new report object for the current result
            If Not reportingData Is Nothing Then
                mobjReport = New Report()
                ' Held weakly so the report does not keep this navigator alive.
                mobjReport.WeakNavigator = New WeakReference(Me)
                mobjReport.SetReportingData(reportingData)
            End If
            ' Incremented on every load, including the nested reload below.
            mintResultStartNumber += 1

            If mobjResultXml IsNot Nothing Then
                Dim strCurrent As String = String.Empty
                If mobjResultXml.DocumentElement.GetAttributeNode("Cur") IsNot Nothing Then
                    strCurrent = mobjResultXml.DocumentElement.GetAttribute("Cur")
                End If

                ' Cur holds an XPath into the result document. An empty value, or one that matches
                ' nothing, leaves no current element.
                If strCurrent.Length = 0 Then
                    mobjCurrentXMLElement = Nothing
                Else
                    Dim objSearchElement As XmlElement = mobjResultXml.SelectSingleNode(strCurrent)
                    If objSearchElement IsNot Nothing Then
                        'Get the original element and match it to the result element
                        mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objSearchElement, TestXml, True)
                    Else
                        mobjCurrentXMLElement = Nothing
                    End If
                End If

                'If the student has posted at this save counter that means that even though no database activity is required
                '(maybe because the activity involved returning back to the same item) the student's background save is good.
                If Me.PostedSaveCounter <> -1 AndAlso Me.PostedSaveCounter <= Me.DatabaseSaveCounter Then
                    mblnIgnoreUpdateResult = True
                End If

                ' HS is removed at most once per request flag, which is then cleared.
                If mblnRemoveHideScoreReport Then
                    If mobjResultXml.DocumentElement.GetAttributeNode("HS") IsNot Nothing Then
                        mobjResultXml.DocumentElement.RemoveAttribute("HS")
                    End If
                    mblnRemoveHideScoreReport = False
                End If

                'Handle background saving
                If Me.PostedSaveCounter < Me.DatabaseSaveCounter Then
                    If Not String.IsNullOrEmpty(mstrBackgroundSaveXml) Then 'Background save was done
                        'background save has been processed.


                        If Me.IsStart OrElse Me.GuidValidated(True) Then

                            ' The XML is handed to the request object and the member cleared, so
                            ' the stored save is replayed at most once per load.
                            Me.RequestObject.BackgroundSaveXml = mstrBackgroundSaveXml 'process background save xml
                            mstrBackgroundSaveXml = Nothing
                            ' Decided before the save is applied. Only a start request on a timed
                            ' test with a current element can time out, and only when the time
                            ' spent on it reaches or passes the time remaining for its result
                            ' element.
                            Dim shouldTimeOut As Boolean = Me.IsStart AndAlso mobjCurrentXMLElement IsNot Nothing AndAlso Me.IsTimed AndAlso (Me.RequestObject.TimeSpentOnObject >= Me.GetTimeRemaining(VELTADORUtility.GetResultElement(mobjCurrentXMLElement, mobjResultXml, True), -1)) 'Handle a background save with a time out.

                            ' UpdateResult has to run here, so the skip flag is cleared first.
                            ' mblnResolvingBackgroundSave is raised only for the duration of this
                            ' save.
                            mblnIgnoreUpdateResult = False
                            mblnResolvingBackgroundSave = True 'Indicate that this save done by the system away from the CSU.
                            UpdateResult(True, False, False, False, False) 'do complete save
                            mblnResolvingBackgroundSave = False
                            If Me.PostedSaveCounter <> -1 Then
                                mblnIgnoreUpdateResult = True
                            End If 'Don't store anything if we get a background save and a save in the background save xml.

                            Me.RequestObject.ResetFormToRequest()
                            ' Setting the posted counter one past the database counter makes both
                            ' counter checks above false for the rest of this load. Example:
                            ' database counter 7 gives posted 8, and neither 8 <= 7 nor 8 < 7
                            ' holds.
                            mintPostedSaveCounter = mintDatabaseSaveCounter + 1
                            If Me.IsStart Then
                                mblnGuidValidated = True
                                ' A start request always leaves with a validation GUID, generated
                                ' upper case when none exists.
                                If String.IsNullOrEmpty(Me.ValidationGuid) Then Me.ValidationGuid = Guid.NewGuid().ToString().ToUpperInvariant()

                                If shouldTimeOut Then
                                    Navigate(EnumNavigation.enTimeout, "", EnumReviewToCaller.Normal)
                                Else
                                    'If the current navigation element is an item, check if the result is not deleted
                                    'If The item is deleted call the navigator to load the next available item/section
                                    If mobjCurrentXMLElement IsNot Nothing AndAlso mobjCurrentXMLElement.Name.Equals("Item") Then
                                        Dim resultElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, mobjResultXml, True)
                                        Dim Deleted As String = VELTADORUtility.GetAttributeValue(resultElement, "Del", "0")

                                        ' Only the exact Del value 9 moves on to the next item.
                                        ' Any other value leaves the current item in place.
                                        If Deleted.Equals("9", StringComparison.Ordinal) Then
                                            Navigate(EnumNavigation.enNext, "", EnumReviewToCaller.Normal)
                                        End If
                                    End If
                                End If
                            End If
                            ' The pending navigation is cleared around this Save and restored only
                            ' when there is no internal proctor URL. When there is one, the stored
                            ' navigation is gone after the save.
                            Dim savedNavigation As String = mstrNavigateTo
                            mstrNavigateTo = ""
                            Save("", True, 99, "", False, False, True, ValidationGuid, "", False)
                            If ProctorHostUrlInternal.Length = 0 Then
                                mstrNavigateTo = savedNavigation
                            End If

                            'Reload the result if we have saved annotations
                            If Not mblnReloadingResult AndAlso Not String.IsNullOrEmpty(mstrSaveAnnotations) Then
                                mobjResultXml = Nothing  'Unload so we will reload the result
                                mblnReloadingResult = True
                                InternalLoad()
                            End If

                        End If
                    End If
                End If

            End If

            'Should take care of things like bookmark jump and request back to where you were
            ApplyModificationXml(objModificationXml)
        End If

    End Sub

    ''' <summary>
    ''' Applies Modification XML changes.
    ''' </summary>
    ''' <param name="modificationXml">The XML document containing the modifications for the event.</param>
    Friend Sub ApplyModificationXml(modificationXml As XmlDocument)

        'Apply Modification XML
        '----------------------
        'Some algorithmic entries should be applied during this phase - bookmark jump, request back to where you were aka state jump
        If modificationXml IsNot Nothing Then
            ' Only mod elements directly under the root are read. A Nothing document applies
            ' nothing.
            Dim modificationNodes = modificationXml.DocumentElement.SelectNodes("mod")

            For Each modNode As XmlElement In modificationNodes

                Dim modificationApplied As Boolean = False
                Dim changeTime As Int64 = 0
                Dim changeTimeString = VELTADORUtility.GetAttributeValue(modNode, "changeTime", String.Empty)

                ' A mod is applied only when changeTime parses as Int64. An empty or non-numeric
                ' value skips that mod without error.
                If Not String.IsNullOrEmpty(changeTimeString) AndAlso Int64.TryParse(changeTimeString, changeTime) Then
                    ApplyTimeChange(changeTime)
                    modificationApplied = True
                End If

                If modificationApplied Then
                    ' Convert.ToInt64 throws on a non-numeric modID. When several mods apply, the
                    ' last one in document order is kept.
                    mlngLastModificationApplied = Convert.ToInt64(VELTADORUtility.GetAttributeValue(modNode, "modID", "0")) 'mod key "0" should be a noop...
                End If
            Next

        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sends a navigation command to the proctor hub and returns the command sequence used. Returns
    ''' 0 when the GUID checks, the hub URLs, an empty command or option bit 262144 rule it out.
    ''' </summary>
    Public Function IssueProctorCommand(proctorCommand As String) As Int16
        'Issues the proctor command without navigating.  Be certain to have realized the mstrlastvalidationGuid first before calling this method
        If GuidValidated(True) OrElse (LastValidationGuid = ValidationGuid AndAlso (Date.Now - ResultLastModified).TotalMinutes < 5) Then
            If ProctorHostUrlInternal.Length > 0 OrElse ProctorHostUrlAlternate.Length > 0 Then
                If Not String.IsNullOrEmpty(proctorCommand) AndAlso (TestOptions And 262144) Then
                    Dim sessionIdentifier As String = "its-" + ProctorSessionName
                    Dim navCommandSequence As Int16 = 0
                    Dim connection As HubConnection = Nothing
                    Dim useAlternateServerStage As Boolean = False  'This is a redundancy measure in case the webserver environment loses connectivity with the alternate server used for scaling when on a different subnet.  Because of that, every navigation (in case of proctor) will attempt to use the configured alternate server for scaling.
                    Dim ProctorMsKey As String = ProctorHostUrlInternal
                    ' The alternate URL is used when there is no internal one, or on a remote
                    ' server that has an alternate.
                    If ProctorHostUrlInternal.Length = 0 OrElse (VELTADORUtility.IsRemoteServer() AndAlso (Not String.IsNullOrEmpty(ProctorHostUrlAlternate))) Then
                        'This should never be necessary because the ProcotorHostAlternate will not be populated unless the user is remote.
                        ProctorMsKey = ProctorHostUrlAlternate
                    End If
                    ' Cleared because the hub now carries the command.
                    mstrNavigateTo = String.Empty
                    StorageObject.SetProctorNavigation(ResultID, ProgramID, CohortID, proctorCommand, navCommandSequence, SimulationID, ActiveSessionID)

                    Dim connectionTime As Stopwatch = Stopwatch.StartNew()
                    ' At most two attempts. A failure switches to the alternate URL only when it
                    ' differs from the URL just tried. A second failure, or an alternate equal to
                    ' the first URL, ends in a logged error and sets mblnProctorNavErrorOccurred.
                    Do
                        useAlternateServerStage = False
                        Try
                            connection = New HubConnection(ProctorMsKey)
                            ' Each attempt waits at most five seconds for the transport to
                            ' connect.
                            connection.TransportConnectTimeout = TimeSpan.FromSeconds(5)

                            Dim proctorLedHubProxy As IHubProxy = connection.CreateHubProxy("ProctorLedHub")
                            If Not VELTADORUtility.IsRemoteServer() Then
                                ' Start is waited on synchronously. Remote servers use long
                                ' polling instead of WebSockets.
                                connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.WebSocketTransport).Wait()
                            Else
                                connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.LongPollingTransport).Wait()
                            End If
                            ' The invoke is not awaited. Its continuation only observes the task.
                            proctorLedHubProxy.Invoke("navigateStudents", sessionIdentifier, proctorCommand, navCommandSequence).ContinueWith(Sub(myTask)
                                                                                                                                                               If myTask.IsFaulted Then
                                                                                                                                                                   'We need other failover logic and perhaps to detect when the proctor is disconnected.
                                                                                                                                                               End If
                                                                                                                                                           End Sub)
                        Catch e As Exception
                            If Not ProctorHostUrlAlternate.Equals(ProctorMsKey, StringComparison.Ordinal) Then
                                'If the primary attempt of using HostUrlInternal fails, and the alternate is different and then fallback on the HostUrlAlternate if they are different
                                useAlternateServerStage = True
                                ProctorMsKey = ProctorHostUrlAlternate
                            Else
                                Utility.LogError(ProgramID, 2100, "Unable to send proctor navigation command", String.Format("Unable to send proctor navigation commmand ""{0}"" with a command sequence of ""{1}"". Message: {2}", proctorCommand, navCommandSequence, e.Message))
                                mblnProctorNavErrorOccurred = True
                            End If
                        Finally
                            If connection IsNot Nothing Then
                                ' Stop and Dispose run after every attempt, successful or not,
                                ' before any retry.
                                connection.Stop()
                                connection.Dispose()
                            End If
                        End Try
                    Loop While useAlternateServerStage
                    ' The time covers both attempts, so a slow failover alone can cross the
                    ' threshold.
                    connectionTime.Stop()

                    Dim signalRThresholdConfigValue As String = ConfigurationManager.AppSettings("SignalRSendThreshold")
                    Dim signalRThreshold As Int64 = 5000
                    ' SignalRSendThreshold overrides the 5000 ms default only when it is numeric.
                    ' A missing or non-numeric value keeps 5000.
                    If Not String.IsNullOrEmpty(signalRThresholdConfigValue) AndAlso Utility.IsStringNumeric(signalRThresholdConfigValue, Nothing) Then signalRThreshold = Convert.ToInt64(signalRThresholdConfigValue)

                    ' Crossing the threshold is only logged. Nothing is resent.
                    If connectionTime.ElapsedMilliseconds >= signalRThreshold Then
                        'Defined constants will need to be coordinated with protected defined constants in the AssessmentAdmin solution when we can find a better way to consolidate them.
                        Utility.LogError(ProgramID, 9101, "Proctor SignalR Exceeds Threshold", String.Format("Proctor result {0} send time of {1} millisecond(s) exceeds the {2} millsecond(s) threshold time.", ResultID, connectionTime.ElapsedMilliseconds, signalRThreshold))
                    End If

                    Return navCommandSequence
                End If
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Works out the student navigation command and sends it through the proctor hub when a hub URL
    ''' exists. Otherwise the command stays in mstrNavigateTo.
    ''' </summary>
    Private Sub SetNavigateToValue()
        Dim ProctorCommand As String = CurrentNavigation
        Dim NavigationCommand As String = VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "CC", "")
        Dim StudentCommand As String = String.Empty
        Dim SetHubCommandSequence As Boolean = True
        ' Non-cohort requests produce an empty command, which ends up clearing mstrNavigateTo.
        If IsCohortCommand Then
            If String.IsNullOrEmpty(NavigationCommand) Then
                StudentCommand = ProctorCommand
            Else
                ' A pending CC command is prefixed with ~~ and removed from the result so it is
                ' sent once. Its sequence then comes from PLS instead of storage.
                StudentCommand = "~~" + NavigationCommand
                ResultXml.DocumentElement.RemoveAttribute("CC")
                SetHubCommandSequence = False
            End If
        Else
            StudentCommand = String.Empty
        End If
        If ProctorHostUrlInternal.Length > 0 OrElse ProctorHostUrlAlternate.Length > 0 Then
            If Not String.IsNullOrEmpty(StudentCommand) Then
                Dim sessionIdentifier As String = "its-" + ProctorSessionName
                Dim navCommandSequence As Int16 = 0
                Dim connection As HubConnection = Nothing
                Dim useAlternateServerStage As Boolean = False  'This is a redundancy measure in case the webserver environment loses connectivity with the alternate server used for scaling when on a different subnet.  Because of that, every navigation (in case of proctor) will attempt to use the configured alternate server for scaling.
                Dim ProctorMsKey As String = ProctorHostUrlInternal
                If ProctorHostUrlInternal.Length = 0 OrElse (VELTADORUtility.IsRemoteServer() AndAlso (Not String.IsNullOrEmpty(ProctorHostUrlAlternate))) Then
                    'This should never be necessary because the ProcotorHostAlternate will not be populated unless the user is remote.
                    ProctorMsKey = ProctorHostUrlAlternate
                End If
                mstrNavigateTo = String.Empty
                If SetHubCommandSequence Then
                    StorageObject.SetProctorNavigation(ResultID, ProgramID, CohortID, StudentCommand, navCommandSequence, SimulationID, ActiveSessionID)
                Else
                    ' Example: PLS 4 gives sequence 5, and a missing PLS gives 1. PLS must stay
                    ' below 32767 for the sum to fit Int16.
                    navCommandSequence = Convert.ToInt16(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "PLS", "0")) + 1
                End If
                ' PLS always records the sequence just used, so the next CC command continues from
                ' it.
                VELTADORUtility.SetAttributeValue(ResultXml.DocumentElement, "PLS", navCommandSequence.ToString)

                Dim connectionTime As Stopwatch = Stopwatch.StartNew()
                Do
                    useAlternateServerStage = False
                    Try
                        connection = New HubConnection(ProctorMsKey)
                        connection.TransportConnectTimeout = TimeSpan.FromSeconds(5)

                        Dim proctorLedHubProxy As IHubProxy = connection.CreateHubProxy("ProctorLedHub")
                        If Not VELTADORUtility.IsRemoteServer() Then 'Do not call a constant IsRemoteServer = False or the compiler will get intelligent and we will need to rethink a few things.
                            connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.WebSocketTransport).Wait()
                        Else
                            connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.LongPollingTransport).Wait()
                        End If
                        proctorLedHubProxy.Invoke("navigateStudents", sessionIdentifier, StudentCommand, navCommandSequence).ContinueWith(Sub(myTask)
                                                                                                                                              If myTask.IsFaulted Then
                                                                                                                                                  'We need other failover logic and perhaps to detect when the proctor is disconnected.
                                                                                                                                              End If
                                                                                                                                          End Sub)
                    Catch e As Exception
                        If Not ProctorHostUrlAlternate.Equals(ProctorMsKey, StringComparison.Ordinal) Then
                            'If the primary attempt of using HostUrlInternal fails, and the alternate is different and then fallback on the HostUrlAlternate if they are different
                            useAlternateServerStage = True
                            ProctorMsKey = ProctorHostUrlAlternate
                        Else
                            Utility.LogError(ProgramID, 2000, "Unable to send proctor navigation command", String.Format("Unable to send proctor navigation commmand ""{0}"" with a command sequence of ""{1}"". Message: {2}", StudentCommand, navCommandSequence, e.Message))
                            mblnProctorNavErrorOccurred = True
                        End If
                    Finally
                        If connection IsNot Nothing Then
                            connection.Stop()
                            connection.Dispose()
                        End If
                    End Try
                Loop While useAlternateServerStage
                connectionTime.Stop()

                Dim signalRThresholdConfigValue As String = ConfigurationManager.AppSettings("SignalRSendThreshold")
                Dim signalRThreshold As Int64 = 5000
                If Not String.IsNullOrEmpty(signalRThresholdConfigValue) AndAlso Utility.IsStringNumeric(signalRThresholdConfigValue, Nothing) Then signalRThreshold = Convert.ToInt64(signalRThresholdConfigValue)

                If connectionTime.ElapsedMilliseconds >= signalRThreshold Then
                    'Defined constants will need to be coordinated with protected defined constants in the AssessmentAdmin solution when we can find a better way to consolidate them.
                    Utility.LogError(ProgramID, 9001, "Proctor SignalR Exceeds Threshold", String.Format("Proctor result {0} send time of {1} millisecond(s) exceeds the {2} millsecond(s) threshold time.", ResultID, connectionTime.ElapsedMilliseconds, signalRThreshold))
                End If

            Else
                ' With no command, nothing is sent and mstrNavigateTo is cleared.
                mstrNavigateTo = StudentCommand
            End If
        Else
            ' With no hub URL, the command, possibly empty, is kept in mstrNavigateTo.
            mstrNavigateTo = StudentCommand
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background work item. Tells the hub the student finished, sending IsComplete as
    ''' "true" or "false". It uses the same single fallback to the alternate URL and sets
    ''' mblnProctorNavErrorOccurred from this thread when both attempts fail.
    ''' </summary>
    Friend Sub ThreadedInformProctorThatStudentIsFinished(proctorUrl As String)
        ' Read once so both attempts and the error log use the same values.
        Dim sessionName As String = ProctorSessionName
        Dim studentIdentifier As String = ProctorStudentIdentifier
        Dim connection As HubConnection = Nothing
        Dim useAlternateServerStage As Boolean = False
        Dim signalRThresholdConfigValue As String = ConfigurationManager.AppSettings("SignalRSendThreshold")
        Dim signalRThreshold As Int64 = 5000
        If Not String.IsNullOrEmpty(signalRThresholdConfigValue) AndAlso Utility.IsStringNumeric(signalRThresholdConfigValue, Nothing) Then signalRThreshold = Convert.ToInt64(signalRThresholdConfigValue)

        Dim connectionTime As Stopwatch = Stopwatch.StartNew()
        Do
            useAlternateServerStage = False
            Try
                connection = New HubConnection(proctorUrl)
                connection.TransportConnectTimeout = TimeSpan.FromSeconds(5)
                Dim proctorLedHubProxy As IHubProxy = connection.CreateHubProxy("ProctorLedHub")
                If Not VELTADORUtility.IsRemoteServer() Then
                    connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.WebSocketTransport).Wait()
                Else
                    connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.LongPollingTransport).Wait()
                End If
                proctorLedHubProxy.Invoke("finished", sessionName, studentIdentifier, IsComplete.ToString.ToLowerInvariant).ContinueWith(Sub(myTask)
                                                                                                                                             If myTask.IsFaulted Then
                                                                                                                                                 'We need other failover logic and perhaps to detect when the proctor is disconnected.
                                                                                                                                             End If
                                                                                                                                         End Sub)
            Catch e As Exception
                ' proctorUrl is reassigned on fallback, so a second failure compares equal and
                ' ends the loop.
                If Not ProctorHostUrlAlternate.Equals(proctorUrl, StringComparison.Ordinal) Then
                    'If the primary attempt of using HostUrlInternal fails, and the alternate is different and then fallback on the HostUrlAlternate if they are different
                    useAlternateServerStage = True
                    proctorUrl = ProctorHostUrlAlternate
                Else
                    Utility.LogError(ProgramID, 2021, "Unable to send finished message to the proctor", String.Format("Unable to send finished message to the proctor.  Proctor: {0}, Student: {1}, Message: {2}", sessionName, studentIdentifier, e.Message))
                    mblnProctorNavErrorOccurred = True
                End If
            Finally
                If connection IsNot Nothing Then
                    connection.Stop()
                    connection.Dispose()
                End If
            End Try
        Loop While useAlternateServerStage
        connectionTime.Stop()

        If connectionTime.ElapsedMilliseconds >= signalRThreshold Then
            'Defined constants will need to be coordinated with protected defined constants in the AssessmentAdmin solution when we can find a better way to consolidate them.
            Utility.LogError(ProgramID, 9002, "Student SignalR Exceeds Threshold", String.Format("Student result {0} send time of {1} millisecond(s) exceeds the {2} millsecond(s) threshold time.", ResultID, connectionTime.ElapsedMilliseconds, signalRThreshold))
        End If

    End Sub

    Friend Sub InformProctorThatStudentIsFinished()
        ' helps server scale by not hanging a singleton
        ' also fast failover mode on primary fail over to backup will not hang student
        ' If there is a failover caused by net split, it does not take so long for buddy to return
        ' as it would if they send a request.
        If (TestOptions And 167772160L) <> 0 Then
            Dim ProctorCommand As String = CurrentNavigation 'Declaration of variables are split to mirror the declaration of variables that would be required to subdivide this function further into an asynchronous workflow.
            Dim ProctorMsKey As String = ProctorHostUrlInternal
            Dim callBackGuid As String
            Dim alternateProctorUrl As String
            Dim resultPort As Int16
            ' The URL is the alternate on a remote server, else the cached internal URL, else one
            ' looked up from storage and cached in ProctorHostUrlInternal for later calls.
            If VELTADORUtility.IsRemoteServer() AndAlso (Not String.IsNullOrEmpty(ProctorHostUrlAlternate)) Then
                ProctorMsKey = ProctorHostUrlAlternate
            ElseIf String.IsNullOrEmpty(ProctorMsKey) Then
                callBackGuid = String.Empty
                alternateProctorUrl = String.Empty
                StorageObject.GetProctorMessageServer(ProgramID, CohortID, ProctorSessionName, SimulationID, ActiveSessionID, callBackGuid, alternateProctorUrl, String.Empty, resultPort)
                If Not String.IsNullOrEmpty(alternateProctorUrl) Then
                    ProctorHostUrlInternal = String.Format("http://{0}/", alternateProctorUrl)
                Else
                    If Not ProctorHostUrl.StartsWith("http", StringComparison.Ordinal) Then
                        ProctorHostUrlInternal = String.Format("http:{0}", ProctorHostUrl)
                    Else
                        ProctorHostUrlInternal = ProctorHostUrl
                    End If
                End If
                ProctorMsKey = ProctorHostUrlInternal
            End If

            ' An empty URL sends nothing.
            If ProctorMsKey.Length > 0 Then
                ' QueueBackgroundWorkItem lets the request finish without waiting for the hub,
                ' while ASP.NET keeps track of the work item. ProctorMsKey is captured by the
                ' closure.
                System.Web.Hosting.HostingEnvironment.QueueBackgroundWorkItem(Function(ct) Task.Factory.StartNew(Sub() ThreadedInformProctorThatStudentIsFinished(ProctorMsKey)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the finished message, but invokes spoiled with only the session name and
    ''' student identifier. Failures log 2022, and slow sends log 9003.
    ''' </summary>
    Friend Sub ThreadedInformProctorThatStudentSpoiled(proctorUrl As String)
        Dim sessionName As String = ProctorSessionName
        Dim studentIdentifier As String = ProctorStudentIdentifier
        Dim connection As HubConnection = Nothing
        Dim useAlternateServerStage As Boolean = False
        Dim signalRThresholdConfigValue As String = ConfigurationManager.AppSettings("SignalRSendThreshold")
        Dim signalRThreshold As Int64 = 5000
        If Not String.IsNullOrEmpty(signalRThresholdConfigValue) AndAlso Utility.IsStringNumeric(signalRThresholdConfigValue, Nothing) Then signalRThreshold = Convert.ToInt64(signalRThresholdConfigValue)

        Dim connectionTime As Stopwatch = Stopwatch.StartNew()
        Do
            useAlternateServerStage = False
            Try
                connection = New HubConnection(proctorUrl)
                connection.TransportConnectTimeout = TimeSpan.FromSeconds(5)
                Dim proctorLedHubProxy As IHubProxy = connection.CreateHubProxy("ProctorLedHub")
                If Not VELTADORUtility.IsRemoteServer() Then
                    connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.WebSocketTransport).Wait()
                Else
                    connection.Start(New Microsoft.AspNet.SignalR.Client.Transports.LongPollingTransport).Wait()
                End If
                proctorLedHubProxy.Invoke("spoiled", sessionName, studentIdentifier).ContinueWith(Sub(myTask)
                                                                                                      If myTask.IsFaulted Then
                                                                                                          'We need other failover logic and perhaps to detect when the proctor is disconnected.
                                                                                                      End If
                                                                                                  End Sub)
            Catch e As Exception
                If Not ProctorHostUrlAlternate.Equals(proctorUrl, StringComparison.Ordinal) Then
                    'If the primary attempt of using HostUrlInternal fails, and the alternate is different and then fallback on the HostUrlAlternate if they are different
                    useAlternateServerStage = True
                    proctorUrl = ProctorHostUrlAlternate
                Else
                    Utility.LogError(ProgramID, 2022, "Unable to send irregularity message to the proctor", String.Format("Unable to send irregularity message to the proctor.  Proctor: {0}, Student: {1}, Message: {2}", sessionName, studentIdentifier, e.Message))
                    mblnProctorNavErrorOccurred = True
                End If
            Finally
                If connection IsNot Nothing Then
                    connection.Stop()
                    connection.Dispose()
                End If
            End Try
        Loop While useAlternateServerStage
        connectionTime.Stop()

        If connectionTime.ElapsedMilliseconds >= signalRThreshold Then
            'Defined constants will need to be coordinated with protected defined constants in the AssessmentAdmin solution when we can find a better way to consolidate them.
            Utility.LogError(ProgramID, 9003, "Spoiled SignalR Exceeds Threshold", String.Format("Student spoiled result {0} send time of {1} millisecond(s) exceeds the {2} millsecond(s) threshold time.", ResultID, connectionTime.ElapsedMilliseconds, signalRThreshold))
        End If

    End Sub

    Friend Sub InformProctorThatStudentSpoiled()
        ' helps server scale by not hanging a singleton
        ' also fast failover mode on primary fail over to backup will not hang student
        ' If there is a failover caused by net split, it does not take so long for buddy to return
        ' as it would if they send a request.
        If (TestOptions And 167772160L) <> 0 Then
            Dim ProctorCommand As String = CurrentNavigation 'Declaration of variables are split to mirror the declaration of variables that would be required to subdivide this function further into an asynchronous workflow.
            Dim ProctorMsKey As String = ProctorHostUrlInternal
            Dim callBackGuid As String
            Dim alternateProctorUrl As String
            Dim resultPort As Int16
            If VELTADORUtility.IsRemoteServer() AndAlso (Not String.IsNullOrEmpty(ProctorHostUrlAlternate)) Then
                ProctorMsKey = ProctorHostUrlAlternate
            ElseIf String.IsNullOrEmpty(ProctorMsKey) Then
                callBackGuid = String.Empty
                alternateProctorUrl = String.Empty
                StorageObject.GetProctorMessageServer(ProgramID, CohortID, ProctorSessionName, SimulationID, ActiveSessionID, callBackGuid, alternateProctorUrl, String.Empty, resultPort)
                If Not String.IsNullOrEmpty(alternateProctorUrl) Then
                    ProctorHostUrlInternal = String.Format("http://{0}/", alternateProctorUrl)
                Else
                    If Not ProctorHostUrl.StartsWith("http", StringComparison.Ordinal) Then
                        ProctorHostUrlInternal = String.Format("http:{0}", ProctorHostUrl)
                    Else
                        ProctorHostUrlInternal = ProctorHostUrl
                    End If
                End If
                ProctorMsKey = ProctorHostUrlInternal
            End If
            If ProctorMsKey.Length > 0 Then
                System.Web.Hosting.HostingEnvironment.QueueBackgroundWorkItem(Function(ct) Task.Factory.StartNew(Sub() ThreadedInformProctorThatStudentSpoiled(ProctorMsKey)))
            End If
        End If
    End Sub

    ' Totals the number of questions, the completed items and the visited items
    Public Sub GetFormStatistics(ByRef totalQuestions As Int32, ByRef totalCompleted As Int32, ByRef totalVisited As Int32)
        'Set totals if they haven't yet been configured
        If Not mblnRanFormStatistics Then
            ' Totals are computed once and cached. Later calls return the cache and do not see
            ' later changes to ResultXml.
            Dim objCurrentElement As XmlElement

            ' Adaptive must be numeric, and any nonzero value turns on the group totals below.
            Dim irtEnabled As Boolean = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "Adaptive", "0")))
            totalQuestions = 0
            totalCompleted = 0
            totalVisited = 0
            ' Counted items have OT 4 and a Seq, with Tut and Svy absent or 0.
            Dim itemList As XmlNodeList = ResultXml.SelectNodes("Result/Props/Item[@OT='4' and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and @Seq]")

            For Each objCurrentElement In itemList
                ' When Adaptive is set, items carrying Diff are left out of the question count
                ' because the group totals below add them instead. They still count toward
                ' completed and visited.
                If (Not irtEnabled) OrElse String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(objCurrentElement, "Diff", "")) Then
                    totalQuestions += 1
                End If
                ' Abs makes a Complete of -1 count as 1.
                totalCompleted += Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentElement, "Complete", "0")))
                ' An item with any visits counts once.
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentElement, "Visits", "0")) > 0 Then
                    totalVisited += 1
                End If
            Next

            'check for IRT group length
            If irtEnabled Then

                Dim irtGroupNodes As XmlNodeList = ResultXml.DocumentElement.SelectNodes("Props/Group[@IRT=1]")
                Dim ResultXPathNav As System.Xml.XPath.XPathNavigator = ResultXml.DocumentElement.SelectSingleNode("Props").CreateNavigator()

                Dim maxQuestions As Integer = 0
                Dim minQuestions As Integer = 0
                For Each groupNode As XmlElement In irtGroupNodes

                    ' Min and max are summed over every IRT group. Example: two groups of 5 to 10
                    ' give 10 and 20.
                    minQuestions += Convert.ToInt32(VELTADORUtility.GetUpdateableTestAttribute(groupNode, VELTADORUtility.GetTestElement(groupNode, TestXml, True), "MinItems", "0"))
                    maxQuestions += Convert.ToInt32(VELTADORUtility.GetUpdateableTestAttribute(groupNode, VELTADORUtility.GetTestElement(groupNode, TestXml, True), "MaxItems", "0"))
                Next

                ' A sum over no groups is 0.
                Dim totalIRTDelivered As Integer = Convert.ToInt32(ResultXPathNav.Evaluate("sum(Group[@IRT=1]/@NumDel)"))

                ' In adaptive forms the IRT group sums stand in for items that carry Diff. With
                ' MinItems 10 and MaxItems 20, 4 delivered adds 10 and 15 delivered adds 15.
                ' MinItems equal to MaxItems, say 8, adds 8 whatever was delivered. MinItems 0
                ' with MaxItems 12 adds 12. Both sums 0 with 3 delivered adds 3.
                If totalIRTDelivered < minQuestions OrElse (minQuestions > 0 AndAlso minQuestions = maxQuestions) Then
                    totalQuestions += minQuestions

                ElseIf minQuestions = 0 AndAlso maxQuestions > 0 Then
                    totalQuestions += maxQuestions

                ElseIf totalIRTDelivered >= minQuestions Then
                    If totalIRTDelivered <= maxQuestions OrElse maxQuestions = 0 Then
                        totalQuestions += totalIRTDelivered
                    End If
                End If
            End If

            mblnRanFormStatistics = True
            mintTotalQuestions = totalQuestions
            mintTotalCompleted = totalCompleted
            mintTotalVisited = totalVisited
        Else
            totalQuestions = mintTotalQuestions
            totalCompleted = mintTotalCompleted
            totalVisited = mintTotalVisited
        End If
    End Sub

End Class 'Navigator
