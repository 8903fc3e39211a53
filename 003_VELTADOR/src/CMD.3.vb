' Handles one client request: it copies the cache flag to storage and checks the admin password,
' then reads optional delivery XML into fields and loads the test, then dispatches on the
' uppercased command. Binary results go to mbytBinaryData and text results go to mstrStringData,
' and the return code tells the caller which one to read. Any failure is logged, as FailureAudit
' if a security violation was flagged and as Error otherwise, and then rethrown. The script
' control is released in every case. GetNavigateParameters checks a signed link code and maps the
' target type to a review mode, and IsNavigationCommand sorts commands into navigation and
' non-navigation.
Imports System.IO
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Xml
Imports System.Xml.XPath


Imports VELTADOR.Storage

Imports ITS.Scripting
Imports BRIDATOR.Utilities

Imports Microsoft.ApplicationServer.Caching

Imports Navigator = VELTADOR.Storage.Navigator


Partial Public Class CMD

#Region "Public Methods"
    ''' <summary>
    ''' Process the request from the client.
    ''' </summary>
    ''' <param name="strCMD">Command passed on the query string</param>
    Public Function ProcessRequest(Optional strCMD As String = "") As Long

        ' Return code 1 means text in mstrStringData. The media, image script, candidate picture
        ' and string commands set 2 for bytes in mbytBinaryData, and item review commands set 3
        ' when they produce no text.
        Dim lngReturn As Long = 1

        ' These stay Nothing when no XML is supplied, so the existing Language and URID are left
        ' unchanged further down.
        Dim strLanguage As String = Nothing
        Dim strURID As String = Nothing
        Dim strUnitOfTime As String = Nothing

        Try

            ' Set before GetTest or any command handler touches storage, so those reads follow the
            ' request's cache flag.
            Me.Storage.IgnoreCache = Me.IgnoreCache

            ' Check to see that the admin password is correct.
            '
            Me.CheckAdminPassword(Me.CheckBackgroundSave(strCMD.ToUpperInvariant))

            ' With empty XMLInformation, all parsing and the GetTest call are skipped, so
            ' mobjXMLTest and mobjXPathTest are not assigned in this call.
            If Me.XMLInformation.Length <> 0 Then

                'Load the XML data into an XPathDocument instance.
                mobjXMLInformation = New XPathDocument(New StringReader(XMLInformation)).CreateNavigator()

                Dim xpNavigator As XPathNodeIterator

                ' If a DeliveryOptions node matches, the navigator is moved onto it, so every
                ' later lookup is evaluated from that node and not from the document root.
                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DeliveryOptions_XPR", "DeliveryOptions", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mobjXMLInformation = xpNavigator.Current
                End If

                ' Each lookup uses only the first match, and a missing node leaves the target
                ' variable or field at its previous value.
                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("URID_XPR", "URID", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    strURID = xpNavigator.Current.Value
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Language_XPR", "Language", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    strLanguage = xpNavigator.Current.Value
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Options_XPR", "Options", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    ' Non-numeric text makes Convert throw, which lands in the Catch and is logged
                    ' under this command before being rethrown.
                    mlngTestOptions = Convert.ToInt64(xpNavigator.Current.Value)
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("Overrides_XPR", "Overrides", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mlngTestOverrides = Convert.ToInt64(xpNavigator.Current.Value)
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("DeliveryModes_XPR", "DeliveryModes", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mlngDeliveryModes = Convert.ToInt64(xpNavigator.Current.Value)
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("ConfiguredTools_XPR", "ConfiguredTools", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mlngConfiguredTools = Convert.ToInt64(xpNavigator.Current.Value)
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("TimeFactor_XPR", "TimeFactor", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mdblTimeFactor = Convert.ToDouble(xpNavigator.Current.Value)
                End If

                xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("NumBreaks_XPR", "NumBreaks", mobjXMLInformation))
                If xpNavigator.MoveNext Then
                    mintNumBreaks = Convert.ToInt32(xpNavigator.Current.Value)
                End If

                ' A non-zero FormID already on the instance takes precedence, and the XML FormID
                ' is read only when none is set.
                If Me.FormID = 0 Then
                    xpNavigator = mobjXMLInformation.Select(VELTADORUtility.GetXPathExpression("FormID_XPR", "FormID", mobjXMLInformation))
                    If xpNavigator.MoveNext Then
                        Me.FormID = Convert.ToInt64(xpNavigator.Current.Value)
                    End If
                End If

                strUnitOfTime = strURID

                ' ReplacementUI is passed into GetTest through this object and not as its own
                ' argument.
                Dim objConditionalResultLoad As New ConditionalResultLoad() With {.ReplacementUI = ReplacementUI}
                '
                ' Load the information about the test, including the requested language.
                '
                mobjXMLTest = GetTest(Me.Storage, strURID, Me.ProgramID, objConditionalResultLoad, Me.DefinitionXmlVersion, strLanguage, Nothing, Me.MediaUrlOverride, Me.TestOptions, Me.FormID, Me.Flags, mdblTimeFactor, mintNumBreaks)
                ' GetTest must return an object here, because a Nothing result would throw on
                ' CreateNavigator and go to the Catch.
                mobjXPathTest = mobjXMLTest.CreateNavigator()

            End If

            ' Only a non-empty value from the XML overwrites Language, so an empty Language
            ' element keeps the current setting.
            If Not String.IsNullOrEmpty(strLanguage) Then
                Me.Language = strLanguage
            End If
            If Not String.IsNullOrEmpty(strUnitOfTime) Then
                Me.URID = strUnitOfTime
            End If
            ' The earlier uppercase copy was only passed to CheckBackgroundSave, so strCMD is
            ' uppercased here for the Select and for ProcessCmd. Failures before this line are
            ' logged with the command in its original case.
            strCMD = strCMD.ToUpperInvariant()
            Select Case strCMD
                Case COMMAND_MEDIA

                    lngReturn = 2
                    ' Unlike the other branches, media leaves CachingSecurity and the content type
                    ' as they were.
                    mbytBinaryData = Me.ProcessMedia(False, False)

                Case COMMAND_IMGSCRIPT

                    lngReturn = 2
                    mbytBinaryData = Me.ProcessImageScript()
                    Me.CachingSecurity = IStorage.EnumCachingSecurity.High
                    Me.SetContentTypeFromURID(URID)

                Case COMMAND_CANDIDATEPICTURE

                    lngReturn = 2
                    mbytBinaryData = Me.ProcessCandidatePicture()
                    Me.CachingSecurity = IStorage.EnumCachingSecurity.High

                Case COMMAND_STRING

                    lngReturn = 2
                    ' ProcessString runs before mblnHasUncachables is tested below, and the flag
                    ' reflects whatever that run set.
                    mbytBinaryData = Encoding.UTF8.GetBytes(ProcessString)

                    'Do not cache server side calculations
                    '
                    If mblnHasUncachables Then
                        Me.CachingSecurity = IStorage.EnumCachingSecurity.High
                    Else
                        Me.CachingSecurity = Me.StringCachingSecurity
                    End If
                    Me.SetContentTypeFromURID(URID)

                Case COMMAND_SAVE

                    mstrStringData = Me.ProcessSaveCommand
                    Me.CachingSecurity = IStorage.EnumCachingSecurity.High
                    Me.SetContentTypeFromURID(URID)

                Case COMMAND_ITEMREVIEW, COMMAND_ITEMREVIEWUPDATE

                    mstrStringData = Me.ProcessCmd(strCMD)
                    ' Nothing and empty output both give return code 3, so the caller can tell
                    ' that there is no text to send.
                    If String.IsNullOrEmpty(mstrStringData) Then
                        lngReturn = 3
                    End If
                    Me.CachingSecurity = IStorage.EnumCachingSecurity.High
                    Me.SetContentTypeFromURID(URID)

                Case Else

                    mstrStringData = Me.ProcessCmd(strCMD)
                    Me.CachingSecurity = IStorage.EnumCachingSecurity.High
                    Me.SetContentTypeFromURID(URID)

            End Select

            Return lngReturn


        Catch ex As Exception

            ' A violation recorded by the navigator, or one set earlier by GetNavigateParameters,
            ' makes the log entry a FailureAudit.
            If Me.mobjNavigator IsNot Nothing AndAlso Me.mobjNavigator.SecurityViolation Then
                mblnSecurityException = True
            End If

            If Not Me.mblnSecurityException Then
                LogException("ProcessRequest (" & strCMD & ")", ex, EventLogEntryType.Error, 1001, Me.mstrErrorLogMachineName)
            Else
                LogException("ProcessRequest (" & strCMD & ")", ex, EventLogEntryType.FailureAudit, 1001, Me.mstrErrorLogMachineName)
            End If

            ' A bare Throw rethrows the original exception with its stack trace unchanged.
            Throw

        Finally

            ' This runs after success and after the rethrow alike, so the navigator's script
            ' control is released on every path once a navigator exists.
            If Me.mobjNavigator IsNot Nothing Then

                Me.mobjNavigator.ReleaseScriptControl()

            End If

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Gets the string or object associated with the command line passed in the query string.
    ''' </summary>
    Private Sub GetNavigateParameters(ByRef strTarget As String, ByRef rtcReviewCaller As Navigator.EnumReviewToCaller)

        ' A missing Code is validated as an empty string and not as Nothing.
        Dim strCode As String

        strCode = Me.Code
        If strCode Is Nothing Then strCode = ""

        Dim strTargetType As String = Me.TargetType
        ' With no TargetType nothing is validated, and both ByRef arguments keep the values the
        ' caller passed in.
        If Not String.IsNullOrEmpty(strTargetType) Then

            strTarget = Me.Target
            If strTarget Is Nothing Then strTarget = ""

            ' The code is checked against the target type, the target and ResultID together, so
            ' changing any one of them in the link makes validation fail. The two factors and the
            ' 240 are passed to ValidateCode as given.
            Dim objSecurity As New Security
            objSecurity.EncryptionKey = BRIDATOR.Data.EncryptionHelper.GetMultiPartEncryptionKey("Secured", "Links")
            objSecurity.string1 = strTargetType
            objSecurity.string2 = strTarget
            objSecurity.Number1 = Me.ResultID
            objSecurity.Factor1 = 0.25
            objSecurity.Factor2 = 1.25

            ' The flag is set before throwing so that ProcessRequest's Catch logs this as a
            ' FailureAudit and not as an Error.
            If Not objSecurity.ValidateCode(strCode, 240) Then
                mblnSecurityException = True
                Throw New Exception("Security Violation from IP Address " & Me.IPAddress)
            End If

            ' The match ignores case, so "ReportingGroup" gives Reporting, and any unlisted type
            ' falls back to Normal.
            Select Case strTargetType.ToLowerInvariant()

                Case "deliverysection"

                    rtcReviewCaller = Navigator.EnumReviewToCaller.Delivery

                Case "reportinggroup"

                    rtcReviewCaller = Navigator.EnumReviewToCaller.Reporting

                Case "specificitems"

                    rtcReviewCaller = Navigator.EnumReviewToCaller.Specified

                Case Else

                    rtcReviewCaller = Navigator.EnumReviewToCaller.Normal

            End Select

            objSecurity = Nothing

        End If

    End Sub

    ''' <summary>
    ''' The match ignores case, and any command not listed returns True, so a new command that is
    ''' not navigation must be added explicitly with False.
    ''' </summary>
    Private Function IsNavigationCommand(strCommand As String) As Boolean

        Select Case strCommand.ToUpperInvariant()

            Case COMMAND_START

                Return True

            ' Of the start commands, only the media-cache start is classed as not navigation.
            Case COMMAND_STARTMEDIACACHE

                Return False

            Case COMMAND_RETURN

                Return True

            Case COMMAND_NEXT

                Return True

            Case COMMAND_NEXTMARKCORRECT

                Return True

            Case COMMAND_PREVIOUS

                Return True

            Case COMMAND_QUIT

                Return True

            Case COMMAND_CONTINUEURL

                Return True

            Case COMMAND_EXTERNALURL

                Return True

            Case COMMAND_INACTIVITYTIMEOUT

                Return True

            Case COMMAND_PAUSE

                Return True

            Case COMMAND_NAVIGATEANDQUIT

                Return True

            Case COMMAND_REVIEW, COMMAND_ALLITEMS, COMMAND_UNANSWERED, COMMAND_INCORRECT, COMMAND_MARKED, COMMAND_MARKEDCOMMENT, COMMAND_FORCOMMENT

                Return True

            Case COMMAND_GOTO, COMMAND_NAVTO, COMMAND_GOTOKEY, COMMAND_NAVTOKEY

                Return True

            Case COMMAND_REVIEWITEM

                Return True

            Case COMMAND_ITEMREVIEW, COMMAND_ITEMREVIEWUPDATE

                Return True

            Case COMMAND_VIEWITEM

                Return True

            Case COMMAND_TIMEOUT

                Return True

            Case COMMAND_MARKCOMPLETE

                Return True

            Case COMMAND_COMPLETESESSION

                Return True

            Case COMMAND_PAUSESESSION

                Return True

            Case COMMAND_VIEWSCOREREPORT

                Return True

            Case COMMAND_SCOREREPORT

                Return True

            Case COMMAND_SCOREREPORTRESTART

                Return True

            Case COMMAND_RESTARTSURVEY

                Return True

            Case COMMAND_EXITSECTION

                Return True

            Case COMMAND_BEGINNINGOFSECTION

                Return True

            Case COMMAND_RESTARTSECTION

                Return True

            Case COMMAND_START_NOLAUNCH

                Return True

            Case COMMAND_PROCTORNAV

                Return True


            ' This case and the ones after it return False for the item, display, frame, refresh,
            ' language and time commands listed below.
            Case COMMAND_ITEM

                Return False

            Case COMMAND_STANDALONEITEM

                Return False

            Case COMMAND_DISPLAY

                Return False

            Case COMMAND_INSTRUCTION

                Return False

            Case COMMAND_SIMULATION

                Return False

            Case COMMAND_FRAME

                Return False

            Case COMMAND_SKIN

                Return False


            Case COMMAND_HIDDEN

                Return False

            Case COMMAND_SCOREDIALOG

                Return False

            Case COMMAND_SCOREDIALOGPARTIAL

                Return False

            Case COMMAND_REFRESH

                Return False

            Case COMMAND_CHECKCOMPLETE

                Return False

            Case COMMAND_AUTOREFRESH

                Return False

            Case COMMAND_BROWSERREFRESH

                Return False

            Case COMMAND_RELOAD

                Return False

            Case COMMAND_RETRY

                Return False

            Case COMMAND_TESTOPTIONS

                Return False

            Case COMMAND_SWAPCONTENTLANGUAGE

                Return False


            Case COMMAND_SWAPLANGUAGE

                Return False

            Case COMMAND_ADJUSTTIME

                Return False

            Case COMMAND_DOMC

                Return False

            ' Any command not listed above, including unknown text, is treated as navigation.
            Case Else

                Return True

        End Select

    End Function

End Class
