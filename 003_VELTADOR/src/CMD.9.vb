' Builds the HTML and script pages the client receives when a session closes, pauses, transfers,
' or hits an error, and expands %name% variables inside exit URLs. GetCloseBrowserScript is the
' main path. It picks a resource template by command and fills its %...% tokens. It passes the
' result through FixForRemoteServer and then FixCordovaScriptPath. It works out a close action and
' URL from the navigator's settings and injects generated JavaScript variables into the template's
' placeholders. The smaller Get...Script functions share the same token and path handling through
' ReplaceScriptVariablesAndTop. CohortObject loads cohort XML from storage on first property read,
' once a storage object and a nonzero result ID have been set.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports VELTADOR.Storage
Imports System.Runtime.InteropServices
Imports System.Xml

Partial Public Class CMD

#Region "Constants for the merging of the resource strings..."

#End Region

	''' <summary>
	''' Funtion to get the Candidate Close browser script
	''' </summary>
	''' <returns>String.</returns>
	Private Function GetCloseBrowserScript(ByVal cmd As String) As String
		Dim strOut As String = ""
		Dim closeOption As Integer = 0
        Dim strUrl As String = ""
        Dim custom As String = String.Empty
        Dim objArray As New StringBuilder
        Dim objArray2 As New StringBuilder
        Dim resultsRequired As Boolean = True

        ' this will create the navigator and set all properties needed to for a close script.
        CreateNavigator(False)

        ' Only bit 1 of CustomOptions matters here: when it is set, %custom% becomes "1";
        ' otherwise the token is replaced with an empty string.
        If (Me.CustomOptions And 1) = 1 Then
            custom = "1"
        End If

        ' This first Select only chooses and fills the template. Each filled template goes through
        ' FixForRemoteServer first and FixCordovaScriptPath second.
        Select Case cmd
            Case "LOCALFINALSAVEFAILED"
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("LocalFinalSaveFailed").Replace("%message%", "SAVELocalFail").Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
            Case "LOCALFINALSAVETRANSFER"
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("LocalFinalSaveTransfer").Replace("%returnurl%", Utility.EncodeURIComponent(Me.GetReturnPageUrl)).Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
                ' The two transfer commands clear resultsRequired, so the
                ' InformProctorThatStudentIsFinished call at the end is skipped for them only.
                resultsRequired = False
            Case "LOCALSTARTTRANSFER"
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("LocalStartTransfer").Replace("%starttransferurl%", Utility.EncodeURIComponent(Me.GetStartTransferUrl)).Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
            Case "LOCALTRANSFER"
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("LocalTransfer").Replace("%transferurl%", Utility.EncodeURIComponent(Me.GetTransferUrl)).Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
                resultsRequired = False
            Case "SESSIONPAUSED"
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("SessionPaused").Replace("%message%", "SESSIONPaused").Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
            Case "IRREGULARITY"
                ' The proctor is notified before the page is built. The SessionPaused template is
                ' reused, with a different message key in place of %message%.
                mobjNavigator.InformProctorThatStudentSpoiled()
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("SessionPaused").Replace("%message%", "SESSIONSpoiled").Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
            Case Else
                ' The CloseBrowser template gets no token replacement here, so any %language%,
                ' %programid% or %custom% tokens in it stay as they are.
                strOut = FixCordovaScriptPath(FixForRemoteServer(VELTADOR.Storage.Resources.GetResource("CloseBrowser")))
        End Select

        ' Get the close option
		Select Case cmd

            ' This second Select sets closeOption. Every branch that fills strUrl also leaves
            ' closeOption at 4, and any navigator exit option that returns 4 pulls its matching
            ' custom URL. Other values are passed through unchanged to vCloseAction with no URL.
            Case COMMAND_EXTERNALURL
                closeOption = 4
                strUrl = mstrExternalUrl

                Exit Select

            Case COMMAND_CONTINUEURL
                closeOption = 4
                strUrl = mobjNavigator.ContinueUrl

                Exit Select

            Case COMMAND_INACTIVITYTIMEOUT
                closeOption = mobjNavigator.ExitInactivityTimeout

                If closeOption = 4 Then
                    strUrl = mobjNavigator.ExitInactivityTimeoutCustomUrl
                End If

                Exit Select

            ' SESSIONPAUSED shares the pause rules. A non-empty PauseUrl overrides the configured
            ' exit options. For example, if PauseUrl is empty and IsComplete is true,
            ' ExitPauseWhenComplete decides; if that returns 4, ExitPauseWhenCompleteCustomUrl
            ' becomes the URL.
            Case COMMAND_PAUSE, "SESSIONPAUSED"
                Dim strPauseUrl As String = mobjNavigator.PauseUrl
                If String.IsNullOrEmpty(strPauseUrl) Then
                    If mobjNavigator.IsComplete Then
                        closeOption = mobjNavigator.ExitPauseWhenComplete
                        If closeOption = 4 Then
                            strUrl = mobjNavigator.ExitPauseWhenCompleteCustomUrl
                        End If
                    Else
                        closeOption = mobjNavigator.ExitPauseWhenIncomplete
                        If closeOption = 4 Then
                            strUrl = mobjNavigator.ExitPauseWhenIncompleteCustomUrl
                        End If
                    End If
                Else
                    closeOption = 4
                    strUrl = strPauseUrl
                End If
                Exit Select

            ' A complete test prefers CompleteUrl over ExitTestComplete. An incomplete test
            ' follows the pause URL rules but, unlike the pause branch, never consults
            ' ExitPauseWhenComplete.
            Case Else
                ' Note: This code assumes that the scores were finalized by now.
                ' So it doesn't do the following steps as in exitTestProcedure for
                ' javascript command
                If mobjNavigator.IsComplete Then
                    Dim completeUrl As String = mobjNavigator.CompleteUrl
                    If String.IsNullOrEmpty(completeUrl) Then
                        closeOption = mobjNavigator.ExitTestComplete
                        If closeOption = 4 Then
                            strUrl = mobjNavigator.ExitTestCompleteCustomUrl
                        End If
                    Else
                        closeOption = 4
                        strUrl = completeUrl
                    End If
                Else
                    Dim strPauseUrl As String = mobjNavigator.PauseUrl
                    If String.IsNullOrEmpty(strPauseUrl) Then
                        closeOption = mobjNavigator.ExitPauseWhenIncomplete
                        If closeOption = 4 Then
                            strUrl = mobjNavigator.ExitPauseWhenIncompleteCustomUrl
                        End If
                    Else
                        closeOption = 4
                        strUrl = strPauseUrl
                    End If
                End If
                Exit Select
        End Select

        ' Variables are expanded for every branch, but the result is only written out when
        ' closeOption is 4.
        strUrl = ParseUrlVariables(strUrl)

        'Get Complete status and save in a variable to be used.
        'These variables are use in setting result complete and continueprocesing
        Dim blnComplete As Boolean = mobjNavigator.IsComplete
        ' Both flags are read once so the emitted variables and the SaveLocal check below use the
        ' same snapshot.
        Dim blnWasComplete As Boolean = mobjNavigator.WasComplete

        objArray.Append(vbTab)
        objArray.Append("var vCloseAction = ")
        objArray.Append(closeOption.ToString)
        objArray.Append(";")
        objArray.Append(Utility.NewLine)
        objArray.Append(vbTab)
        objArray.Append("var vTestComplete = ")
        objArray.Append(blnComplete.ToString.ToLowerInvariant)
        objArray.Append(";")
        objArray.Append(Utility.NewLine)
        objArray.Append(vbTab)
        objArray.Append("var vWasComplete = ")
        objArray.Append(blnWasComplete.ToString.ToLowerInvariant)
        objArray.Append(";")
        objArray.Append(Utility.NewLine)
        objArray.Append(vbTab)
        objArray.Append("var vResultId = ")
        objArray.Append(mobjNavigator.ResultID.ToString())
        objArray.Append(";")
        objArray.Append(Utility.NewLine)
        objArray.Append(vbTab)
        objArray.Append("var vDeliveryOptions = ")
        objArray.Append(mobjNavigator.TestOptions.ToString)
        objArray.Append(";")
        objArray.Append(Utility.NewLine)
        objArray.Append("var vCloseUrl = ")

        If closeOption = 4 Then
            ' The URL is written percent-encoded and decoded in the browser. Quotes or line breaks
            ' inside it therefore stay inside the string literal.
            objArray.Append("decodeURIComponent(""")
            objArray.Append(Utility.EncodeURIComponent(strUrl))
            objArray.Append(""");")
        Else
            objArray.Append("null;")
        End If
        objArray.Append(Utility.NewLine)

        ' SaveLocal
        If Not blnWasComplete Then
            ' The extra scripts are added only when the test has just become complete (it was not
            ' complete before but is now) and TestOptions has a bit of this mask set. CreateBuild
            ' must run first because mobjBuild.JQueryScript is read from it, and vFailedScripts is
            ' declared before the scripts that follow.
            If blnComplete AndAlso (mobjNavigator.TestOptions And 167772160L) <> 0 Then
                CreateBuild()
                objArray2.Append("<script>var vFailedScripts = new Array();</script>")
                objArray2.Append(Utility.NewLine)
                objArray2.Append(mobjBuild.JQueryScript)
                objArray2.Append(Utility.CreateDynamicScriptTag("scripts/TickTimers.js", IgnoreCache))
                objArray2.Append(Utility.NewLine)
                objArray2.Append(Utility.BuildProctorLedScript(mobjNavigator, IgnoreCache, False))
            End If
        End If

        ' This runs after all navigator reads. Afterwards, the variables, the SetVELTADORTop
        ' resource and the extra scripts replace three placeholders in the template; a template
        ' lacking a placeholder simply omits that part.
        If resultsRequired Then
            mobjNavigator.InformProctorThatStudentIsFinished()
        End If

        ' reuse global resource for close script but replace the script variable tags with specific values to be used for the tablet and set the html top section
        Return Me.GetHtmlParsedPresentationTags(strOut.Replace("/* variables */", objArray.ToString).Replace("/* setitdtop */", VELTADOR.Storage.Resources.GetResource("SetVELTADORTop")).Replace("<!-- other scripts -->", objArray2.ToString))
    End Function

    ''' <summary>
    ''' This function will replace URL variables with the correct value.
    ''' </summary>
    ''' <param name="url">URL with variables to be replaced</param>
    ''' <returns></returns>
    Friend Function ParseUrlVariables(url As String) As String
        ' Parse out the url variables
        Dim pattern As String = "%[a-zA-Z]+%"
        ' The pattern matches a run of letters between percent signs. For example,
        ' "?c=%CandidateID%&t=%foo%" yields two matches: "%CandidateID%" and "%foo%".
        Dim matches As MatchCollection = Regex.Matches(url, pattern, RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        Dim newUrl As String
        ' With no matches, the URL is returned exactly as given.
        If matches IsNot Nothing AndAlso matches.Count > 0 Then
            Dim index As Integer = 0
            Dim queryStringData As New StringBuilder
            Dim newUrlBuilder As New StringBuilder
            For Each match As Match In matches
                ' The surrounding percent signs are stripped and the name is lowercased, so
                ' "%ResultID%" selects the "resultid" case.
                Dim varName As String = match.Value.Substring(1, match.Value.Length - 2).ToLowerInvariant
                Dim varValue As String = Nothing
                ' This copies the literal text between the previous match and this one, then moves
                ' index past the match.
                newUrlBuilder.Append(url.Substring(index, match.Index - index))
                index = match.Index + match.Length

                Select Case varName
                    Case "candidateid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.Candidate.CandidateID
                        End If
                    Case "datetime"
                        ' The current UTC time is serialized in XML form. Everything from the last
                        ' dot on, including the fractional seconds, is then dropped.
                        varValue = XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc)
                        Dim ix As Integer = varValue.LastIndexOf(".", StringComparison.Ordinal)
                        If ix >= 0 Then varValue = varValue.Substring(0, ix)
                    Case "externalcenterid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ExternalCenterID
                        End If
                    Case "guid"
                        varValue = Guid.NewGuid.ToString.ToLowerInvariant()
                    Case "programcandidateid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.Candidate.ProgramCandidateID
                        End If
                    Case "programregistrationid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.TestEvent.ProgramRegistrationID
                        End If
                    Case "programinstitutionid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.TestEvent.ProgramInstitutionID
                        End If
                    Case "language"
                        ' Language and resultid fall back to the command's own values when there
                        ' is no navigator. Most other variables stay unreplaced in that case.
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.Language
                        Else
                            varValue = Me.Language
                        End If
                    Case "languageiso"
                        If mobjNavigator IsNot Nothing Then
                            varValue = PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(mobjNavigator.Language)
                        Else
                            varValue = PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(Me.Language)
                        End If
                    Case "programid"
                        varValue = Me.ProgramID.ToString
                    Case "registrationid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.TestEvent.RegistrationID
                        End If
                    Case "resultid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ResultID.ToString
                        Else
                            varValue = Me.ResultID.ToString
                        End If
                    Case "programsessionid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.TestEvent.ProgramSessionID
                        End If
                    Case "vendorprogramid"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.TestEvent.VendorProgramID
                        End If
                    Case "formname"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.Test.FormNamePW
                        End If
                    Case "testname"
                        If mobjNavigator IsNot Nothing Then
                            varValue = mobjNavigator.ScriptingObject.Test.NamePW
                        End If
                    Case "securitycode"
                        If mobjNavigator IsNot Nothing Then
                            ' The hash covers the raw values of the variables replaced before this
                            ' one, joined by "|". For example,
                            ' "?c=%candidateid%&l=%language%&s=%securitycode%" hashes "C1|ENU"
                            ' with the test event's encryption key. Exit For means any text after
                            ' this match is appended by the remainder step unexpanded and
                            ' unhashed. Without a navigator, the token is left literally.
                            varValue = Utility.GetSHA256Code(mobjNavigator.ScriptingObject.TestEvent.EncryptionKey, queryStringData.ToString)
                            newUrlBuilder.Append(HttpUtility.UrlEncode(varValue))
                            Exit For
                        End If
                    Case Else
                        ' Unknown variables are left in the url as they are.
                End Select

                ' Replaced values go URL-encoded into the URL but unencoded into queryStringData.
                ' Unknown names are copied back unchanged and do not contribute to the hash.
                If varValue IsNot Nothing Then
                    newUrlBuilder.Append(HttpUtility.UrlEncode(varValue))
                    If queryStringData.Length > 0 Then queryStringData.Append("|")
                    queryStringData.Append(varValue)
                Else
                    newUrlBuilder.Append(match.Value)
                End If
            Next match
            ' This appends whatever follows the last processed match.
            If index < url.Length Then newUrlBuilder.Append(url.Substring(index))
            newUrl = newUrlBuilder.ToString()
        Else
            newUrl = url
        End If
        Return newUrl
    End Function

    Private Function FixCordovaScriptPath(ByVal html As String) As String
        Dim strOut As String

        ' The version string from the user agent is parsed with System.Version, which throws
        ' unless it is in a dotted numeric form.
        Dim cordovaVersion As String = Utility.GetCordovaVersion(Me.UserAgent)
        Dim cdVersion As New Version(cordovaVersion)
        Dim minCDVersion As New Version("4.0.0")
        ' For example, version "4.1.0" compares at or above "4.0.0", so "scripts/iOS/" becomes
        ' "scripts/iOS/4.1.0/". A version of "3.9" leaves the HTML unchanged.
        If cdVersion.CompareTo(minCDVersion) >= 0 Then
            strOut = html.Replace("scripts/iOS/", "scripts/iOS/" & cordovaVersion & "/") _
                .Replace("scripts/Android/", "scripts/Android/" & cordovaVersion & "/")
        Else
            strOut = html
        End If

        Return strOut
    End Function

    ''' <summary>
    ''' This script will close the browser when the session is paused.
    ''' </summary>
    ''' <returns>Html string script.</returns>
    Private Function GetSessionPausedCloseScript() As String
        ' The paused page uses the shared close logic, so it gets the pause close-option rules and
        ' also notifies the proctor that the student is finished.
        Return GetCloseBrowserScript("SESSIONPAUSED")
    End Function

	''' <summary>
	''' This will create html script tag that contains the variables
	''' </summary>
	''' <returns>Script tag.</returns>
	Private Function GetSetLocalCacheUrlHtml() As String
		Dim strAdminmode As String = String.Empty
		Dim strRcId As String = String.Empty
		Dim lngREID As Short = 0
        Dim strUserName As String = ""

		' The command's own URID takes precedence over the navigator's TestURID. Of the values
		' SplitURID returns, only the admin mode is used below.
		If Not String.IsNullOrEmpty(Me.URID) Then
			VELTADOR.Storage.VELTADORUtility.SplitURID(Me.URID, strAdminmode, lngREID, strRcId, strUserName)
		Else
			VELTADOR.Storage.VELTADORUtility.SplitURID(Me.mobjNavigator.TestURID, strAdminmode, lngREID, strRcId, strUserName)
		End If

        ' "%querystringdata%" is passed as literal text, so that token appears inside the returned
        ' media URL. The whole URL is then encoded for the template.
        Return VELTADOR.Storage.Resources.GetResource("SetLocalCacheUrl").Replace("%mediacacheurl%", Utility.EncodeURIComponent(Me.mobjStorage.GetMediaUrl(Me.Language, "%querystringdata%", strAdminmode, Me.FormID, Me.ContainerVersion, ""))).Replace("%cachedfilename%", Utility.EncodeURIComponent(Me.MediaCheckFile))
	End Function

	''' <summary>
	''' This function will be used to replace variables in a cord close script
	''' </summary>
	''' <param name="html">Html to parse</param>
	''' <returns>Parsed html</returns>
	Private Function ReplaceScriptVariablesAndTop(ByVal html As String) As String
		Dim strOut As String
		Dim custom As String = String.Empty

		If (Me.CustomOptions And 1) = 1 Then
			custom = "1"
		End If
        ' The same three tokens as GetCloseBrowserScript are replaced before FixForRemoteServer
        ' and FixCordovaScriptPath run, in the same order.
        Dim returnHtml As String = FixCordovaScriptPath(FixForRemoteServer(html.Replace("%language%", Me.Language).Replace("%programid%", Me.ProgramID.ToString).Replace("%custom%", custom)))
        ' With an error URL, only the variables placeholder is filled; the top section and
        ' GetHtmlParsedPresentationTags are not applied. Without one, the variables placeholder is
        ' left in the HTML.
        If Not String.IsNullOrEmpty(mstrErrorUrl) Then
            strOut = returnHtml.Replace("/* variables */", String.Concat("var vErrorUrl = decodeURIComponent(""", Utility.EncodeURIComponent(mstrErrorUrl), """);", Utility.NewLine))
        Else
            strOut = Me.GetHtmlParsedPresentationTags(returnHtml.Replace("/* setitdtop */", VELTADOR.Storage.Resources.GetResource("SetVELTADORTop")))
        End If

		Return strOut
	End Function

    ''' <summary>
    ''' Funtion to get the close browser script in invalid GUID
    ''' </summary>
    ''' <returns>String.</returns>
    Private Function GetInvalidGuidCloseScript() As String
        Return ReplaceScriptVariablesAndTop(VELTADOR.Storage.Resources.GetResource("CloseInvalidGuid"))
    End Function

    Private Function GetAutoRefreshScript(Optional ByVal message As String = "") As String
        ' %message% is replaced before the other tokens, so a message containing %language%,
        ' %programid% or %custom% is expanded as well.
        Return ReplaceScriptVariablesAndTop(VELTADOR.Storage.Resources.GetResource("AutoRefresh").Replace("%message%", message))
    End Function

    Private Function GetItemHtmlUsedScript() As String
        Return ReplaceScriptVariablesAndTop(VELTADOR.Storage.Resources.GetResource("ItemHtmlUsed"))
    End Function

    Private Function GetNoScoreReportScript() As String
        Return ReplaceScriptVariablesAndTop(VELTADOR.Storage.Resources.GetResource("NoScoreReport"))
    End Function

	Private Function GetHiddenFrameHTML() As String
		' The resource is returned as is, with no token replacement or script path rewriting.
		Return VELTADOR.Storage.Resources.GetResource("HiddenFrame")
	End Function


End Class

''' <summary>
''' These attributes make the class visible to COM without an automatically generated class
''' interface.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class CohortObject
	''' <summary>
	''' This holds the root element of the cohort document, or Nothing until loaded or when storage
	''' returns no document.
	''' </summary>
	Private mobjCohort As XmlElement
	Private mlngResultID As Long
	Private mobjStorage As IStorage
	''' <summary>
	''' This flag makes the storage lookup happen at most once per instance.
	''' </summary>
	Private mblnCohortLoaded As Boolean = False

	Public ReadOnly Property Number As String
		Get
			' Every property read goes through the lazy loader, so StorageObject must be set
			' before the first read whenever ResultID is nonzero.
			Me.InitializeCohortObject()
            Return VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjCohort, "CohortNumber", "")
        End Get
	End Property

	Public ReadOnly Property Description As String
		Get
			Me.InitializeCohortObject()
            Return VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjCohort, "CohortDescription", "")
        End Get
	End Property

	Public WriteOnly Property StorageObject As IStorage
		Set(value As IStorage)
			mobjStorage = value
		End Set
	End Property

	Public WriteOnly Property ResultID As Long
		Set(value As Long)
			mlngResultID = value
		End Set
	End Property

	Private Sub InitializeCohortObject()
		' With a ResultID of 0, nothing is loaded and the flag stays false, so a later read
		' retries once a nonzero ID has been set. After a load, changing ResultID does not reload.
		If Not mblnCohortLoaded AndAlso mlngResultID <> 0 Then
			Dim cohortDoc As XmlDocument = mobjStorage.GetCohortInfo(mlngResultID)
			If cohortDoc IsNot Nothing Then
				mobjCohort = cohortDoc.DocumentElement
			End If
			' The flag is set even when no document came back, so a missing cohort is not
			' requested again.
			mblnCohortLoaded = True
		End If
	End Sub

End Class
