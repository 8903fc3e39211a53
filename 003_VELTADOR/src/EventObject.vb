' Exposes one test event's record, fetched from an IStorage by result ID, as read-only string and
' flag properties. Callers assign StorageObject and ResultID first, plus ResultXML if they read
' UserName. The first property read then runs InitializeEventObject, which fetches the event
' document once and keeps its root element for every later read. Most properties return one
' attribute of that element through VELTADORUtility.GetAttributeValue, with an empty-string
' default. Date properties split ISO-style values at the "T", check them with Utility.IsStringDate
' and substitute the current time when the check fails. One property instead emits a browser
' script that renders the completion date in the viewer's locale.
Imports System.Xml
Imports VELTADOR.Storage
Imports System.Linq
Imports System.Text
''' <summary>
''' Visible to COM; ClassInterfaceType.None tells the runtime not to generate a class interface from
''' the public members.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class EventObject
    ''' <summary>
    ''' Root element of the event document; stays Nothing until a getter triggers the load, and also
    ''' stays Nothing if storage returned no document.
    ''' </summary>
    Private mobjEvent As XmlElement
    ''' <summary>
    ''' Key handed to IStorage.GetEventInfo; zero means not yet assigned, and then
    ''' InitializeEventObject loads nothing.
    ''' </summary>
    Private mlngResultID As Long
    Private mobjStorage As IStorage
    ''' <summary>
    ''' Set once the event document has been requested and never cleared, so assigning a different
    ''' ResultID after the first read does not reload the event.
    ''' </summary>
    Private mblnEventLoaded As Boolean = False
    ''' <summary>
    ''' Result document used only by UserName, which both reads it and writes a UserName attribute
    ''' back into it.
    ''' </summary>
    Private mobjResultXml As XmlDocument

    Friend WriteOnly Property ResultXML() As XmlDocument
        Set(ByVal value As XmlDocument)
            ' Must be assigned before UserName is read, because that getter dereferences this
            ' document without a check.
            mobjResultXml = value
        End Set
    End Property

    Public ReadOnly Property ID() As String
        Get
            ' Runs the one-time load; if ResultID is still zero at this point nothing is fetched
            ' and the loaded flag stays clear, so a later read tries again.
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "EventID", "")
        End Get
    End Property

    Public ReadOnly Property DeliveryVendor() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "Vendor", "")
        End Get
    End Property

    ''' <summary>
    ''' ID given to the test by the Delivery Vendor
    ''' </summary>
    Public ReadOnly Property VendorProgramID() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "VendorProgramID", "")
        End Get
    End Property

    Public ReadOnly Property ProgramRegistrationID() As String
        Get
            InitializeEventObject()
            Return VELTADOR.Storage.VELTADORUtility.GetAttributeValue(mobjEvent, "ProgramRegistrationID", "")
        End Get
    End Property

    Public ReadOnly Property ProgramSessionID() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "ProgramSessionID", "")
        End Get
    End Property

    ''' <summary>
    ''' ID given to test by Facets
    ''' </summary>
    Public ReadOnly Property RegistrationID() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "RegistrationID", "")
        End Get
    End Property

    Friend ReadOnly Property EncryptionKey() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "EncryptionKey", "")
        End Get
    End Property

    ''' <summary>
    ''' Person at the client who paid for the event.
    ''' </summary>
    Public ReadOnly Property TestSponsor() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "Sponsor", "")
        End Get
    End Property

    Public ReadOnly Property Invalid() As Boolean
        Get
            InitializeEventObject()

            Dim blnInvalid As Boolean
            ' Any non-empty InvalidationCandidateAuditID marks the event invalid; the ID's value
            ' itself is not inspected.
            If String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(mobjEvent, "InvalidationCandidateAuditID", "")) Then
                blnInvalid = False
            Else
                blnInvalid = True
            End If

            Return blnInvalid

        End Get
    End Property
    Public ReadOnly Property InstitutionName() As String
        Get
            InitializeEventObject()
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InstitutionName", "")
        End Get
    End Property

    ''' <summary>        
    ''' Current Institution Group name
    ''' </summary>
    Public ReadOnly Property InstitutionGroupName() As String
        Get
            InitializeEventObject()
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InstitutionGroupName", "")
        End Get
    End Property

    ''' <summary>        
    ''' Parent Institution name
    ''' </summary>
    Public ReadOnly Property InstitutionParentName() As String
        Get
            InitializeEventObject()
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InstitutionParentName", "")
        End Get
    End Property

    Public ReadOnly Property InstitutionCity() As String
        Get
            InitializeEventObject()
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InstitutionCity", "")
        End Get
    End Property

    Public ReadOnly Property InstitutionState() As String
        Get
            InitializeEventObject()
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InstitutionState", "")
        End Get
    End Property

    Public ReadOnly Property ProgramInstitutionID() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "ProgramInstitutionID", "")
        End Get
    End Property

    Public ReadOnly Property OrderAuthorization() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "OrderAuthorization", "")
        End Get
    End Property

    Public ReadOnly Property ScheduledDate() As String
        Get
            InitializeEventObject()
            Dim returnValue As String

            Dim strScheduledDate As String = VELTADORUtility.GetAttributeValue(mobjEvent, "ScheduledDate", "")

            ' Keeps only the text before the first "T", so "2018-10-06T13:19:02" becomes
            ' "2018-10-06"; a value with no "T" is kept whole.
            Dim intTInDate As Integer = strScheduledDate.IndexOf("T", StringComparison.Ordinal)
            If intTInDate >= 0 Then strScheduledDate = strScheduledDate.Substring(0, intTInDate)

            If Utility.IsStringDate(strScheduledDate, Nothing) Then
                returnValue = strScheduledDate
            Else
                ' The fallback is the current date and time in the current culture's default
                ' format, so a missing or unrecognized value reads as now rather than as empty.
                returnValue = Date.Now.ToString
            End If

            Return returnValue

        End Get
    End Property

    Public ReadOnly Property ScheduledTime() As String
        Get
            InitializeEventObject()
            Dim returnValue As String

            Dim strScheduledTime As String = VELTADORUtility.GetAttributeValue(mobjEvent, "ScheduledDate", "")
            Dim intTInTime As Integer = strScheduledTime.IndexOf("T", StringComparison.Ordinal)
            ' Keeps the text after the first "T", so "2018-10-06T13:19:02" becomes "13:19:02"; a
            ' value with no "T" is checked whole.
            If intTInTime >= 0 Then strScheduledTime = strScheduledTime.Substring(intTInTime + 1)

            If Utility.IsStringDate(strScheduledTime, Nothing) Then
                returnValue = strScheduledTime
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    Public ReadOnly Property StartDate() As String
        Get
            InitializeEventObject()
            Dim returnValue As String

            Dim strStartDate As String = VELTADORUtility.GetAttributeValue(mobjEvent, "StartDate", "")
            ' Same split as ScheduledDate: only the date part before the first "T" is returned.
            Dim intTInDate As Integer = strStartDate.IndexOf("T", StringComparison.Ordinal)
            If intTInDate >= 0 Then strStartDate = strStartDate.Substring(0, intTInDate)

            If Utility.IsStringDate(strStartDate, Nothing) Then
                returnValue = strStartDate
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    Public ReadOnly Property LastModifiedDate() As String
        Get
            InitializeEventObject()
            Dim returnValue As String

            Dim strLastModified As String = VELTADORUtility.GetAttributeValue(mobjEvent, "LastModifiedDate", "")
            ' Date part only; the time of the last change is dropped.
            Dim intTInDate As Integer = strLastModified.IndexOf("T", StringComparison.Ordinal)
            If intTInDate >= 0 Then strLastModified = strLastModified.Substring(0, intTInDate)

            If Utility.IsStringDate(strLastModified, Nothing) Then
                returnValue = strLastModified
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    Friend ReadOnly Property CompleteDateTime() As Date
        Get
            InitializeEventObject()

            Dim dtmCompleteDateTime As DateTime

            Dim strComplete As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDate", "")

            Try
                ' XmlDateTimeSerializationMode.Local converts the parsed value to local time, so a
                ' value carrying a UTC or offset marker comes back shifted; any parse failure
                ' falls back to the current local time instead of throwing.
                dtmCompleteDateTime = System.Xml.XmlConvert.ToDateTime(strComplete, XmlDateTimeSerializationMode.Local)
            Catch ex As Exception
                dtmCompleteDateTime = Date.Now
            End Try

            Return dtmCompleteDateTime

        End Get
    End Property

    ''' Start date from local test server (tablet time) when event was completed
    ''' Example: "2018-10-06T13:19:02"
    Public ReadOnly Property CompleteDate() As String
        Get
            InitializeEventObject()
            Dim returnValue As String

            Dim strComplete As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDate", "")

            ' Unlike CompleteDateTime, this returns only the date part as text, with no time-zone
            ' conversion.
            Dim intTInDate As Integer = strComplete.IndexOf("T", StringComparison.Ordinal)
            If intTInDate >= 0 Then strComplete = strComplete.Substring(0, intTInDate)

            If Utility.IsStringDate(strComplete, Nothing) Then
                returnValue = strComplete
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Start date from local test server (tablet time) when event was completed converted to UTC time
    ''' </summary>
    Public ReadOnly Property CompleteDateUTC() As String
        Get
            InitializeEventObject()
            Dim returnValue As String
            Dim strComplete As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDateUTC", "")
            If Utility.IsStringDate(strComplete, Nothing) Then
                ' Only reformats: every "T" becomes a space, so "2018-10-06T13:19:02" becomes
                ' "2018-10-06 13:19:02"; no time-zone conversion happens here.
                returnValue = strComplete.Replace("T", " ")
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    Public ReadOnly Property IsExternalScoringComplete() As Boolean
        Get
            InitializeEventObject()

            Dim completed As Boolean
            Dim strScoringComplete As String = VELTADORUtility.GetAttributeValue(mobjEvent, "ScoringCompleteUTC", "")
            ' True exactly when ScoringCompleteUTC below would return the attribute instead of its
            ' fallback, since both run the same check on the same attribute.
            If Utility.IsStringDate(strScoringComplete, Nothing) Then
                completed = True
            Else
                completed = False
            End If

            Return completed
        End Get
    End Property

    Public ReadOnly Property ScoringCompleteUTC() As String
        Get
            InitializeEventObject()
            Dim returnValue As String
            Dim strScoringComplete As String = VELTADORUtility.GetAttributeValue(mobjEvent, "ScoringCompleteUTC", "")
            If Utility.IsStringDate(strScoringComplete, Nothing) Then
                returnValue = strScoringComplete.Replace("T", " ")
            Else
                ' Unlike the other date properties, the fallback is Date.MinValue rather than now,
                ' so a missing scoring time never looks recent.
                returnValue = Date.MinValue.ToString
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Start date from local test server (tablet time) when event was started converted to UTC time
    ''' </summary>
    Public ReadOnly Property StartDateUTC() As String
        Get
            InitializeEventObject()
            Dim returnValue As String
            Dim strStartDate As String = VELTADORUtility.GetAttributeValue(mobjEvent, "StartDateUTC", "")
            If Utility.IsStringDate(strStartDate, Nothing) Then
                ' Same reformatting as CompleteDateUTC, applied to StartDateUTC.
                returnValue = strStartDate.Replace("T", " ")
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Start date from local test server (tablet time) when event was completed converted to local time
    ''' </summary>
    Public ReadOnly Property CompleteLocalDateTime() As String
        Get
            InitializeEventObject()
            Dim returnValue As String
            Dim strCompleteLocal As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDateLocal", "")
            If Utility.IsStringDate(strCompleteLocal, Nothing) Then
                ' Keeps date and time joined by a space, whereas CompleteDateLocal below keeps
                ' only the date part.
                returnValue = strCompleteLocal.Replace("T", " ")
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Start date from local test server (tablet time) when event was completed converted to local time
    ''' </summary>
    Public ReadOnly Property CompleteDateLocal() As String
        Get

            InitializeEventObject()
            Dim returnValue As String

            Dim strCompleteLocal As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDateLocal", "")
            Dim intTInDate As Integer = strCompleteLocal.IndexOf("T", StringComparison.Ordinal)
            ' Date part only: "2018-10-06T13:19:02" becomes "2018-10-06".
            If intTInDate >= 0 Then strCompleteLocal = strCompleteLocal.Substring(0, intTInDate)

            If Utility.IsStringDate(strCompleteLocal, Nothing) Then
                returnValue = strCompleteLocal
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property
    ''' <summary>
    ''' Start date from local test server (tablet time) when event was completed converted to a local date using a script.
    ''' </summary>
    Public ReadOnly Property CompleteDateUTCToLocaleScript() As String
        Get

            InitializeEventObject()

            ' Prefers CompleteDateLocal, cut to its date part, because that value is already local
            ' and needs no conversion in the browser.
            Dim strDateTime As String = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDateLocal", "")
            Dim intTInDate As Integer = strDateTime.IndexOf("T", StringComparison.Ordinal)
            If intTInDate >= 0 Then strDateTime = strDateTime.Substring(0, intTInDate)

            Dim dtmCompleteDate As DateTime
            Dim sbCompleteDate As New StringBuilder

            ' Both checks must pass: IsStringDate gates the format and TryParse supplies the
            ' DateTime whose fields are written into the script; since only the date part is
            ' parsed, hour, minute, second and millisecond come out as zero.
            If Utility.IsStringDate(strDateTime, Nothing) AndAlso Date.TryParse(strDateTime, dtmCompleteDate) Then
                'since completed local is available, we will use this as the basis for our calculation
                sbCompleteDate.Append("<script>")
                ' The script builds a browser Date from the local fields one at a time, so the
                ' browser prints the same calendar date in its own locale format.
                sbCompleteDate.Append("var locCompDate = new Date();")
                sbCompleteDate.Append("locCompDate.setYear(")
                sbCompleteDate.Append(dtmCompleteDate.Year)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setMonth(")
                ' JavaScript months run from 0 to 11, so October (10) is written as 9.
                sbCompleteDate.Append(dtmCompleteDate.Month - 1)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setDate(")
                sbCompleteDate.Append(dtmCompleteDate.Day)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setHours(")
                sbCompleteDate.Append(dtmCompleteDate.Hour)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setMinutes(")
                sbCompleteDate.Append(dtmCompleteDate.Minute)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setSeconds(")
                sbCompleteDate.Append(dtmCompleteDate.Second)
                sbCompleteDate.Append(");")
                sbCompleteDate.Append("locCompDate.setMilliseconds(")
                sbCompleteDate.Append(dtmCompleteDate.Millisecond)
                sbCompleteDate.Append(");")
                ' document.write means the returned text only works when embedded in an HTML page
                ' where inline script runs.
                sbCompleteDate.Append("document.write(locCompDate.toLocaleDateString());")
                sbCompleteDate.Append("</script>")
            Else
                ' Fallback path: uses CompleteDate, treated as local server time, and lets the
                ' browser convert it from UTC to the viewer's own zone.
                strDateTime = VELTADORUtility.GetAttributeValue(mobjEvent, "CompleteDate", "")

                intTInDate = strDateTime.IndexOf("T", StringComparison.Ordinal)
                If intTInDate > -1 Then
                    ' Replaces only the first "T" with a space so Date.TryParse sees "2018-10-06
                    ' 13:19:02".
                    strDateTime = strDateTime.Substring(0, intTInDate) & " " & strDateTime.Substring(intTInDate + 1)
                End If

                If Utility.IsStringDate(strDateTime, Nothing) AndAlso Date.TryParse(strDateTime, dtmCompleteDate) Then
                    ' The parsed value has no zone, so ToUniversalTime treats it as the server's
                    ' local time when converting to UTC.
                    dtmCompleteDate = dtmCompleteDate.ToUniversalTime
                Else
                    ' If CompleteDate is also unusable, the current UTC time is used so the script
                    ' always produces a date.
                    dtmCompleteDate = Date.UtcNow
                End If

                'write out javascript to convert UTC datetime to local
                sbCompleteDate.Append("<script>")
                ' Date.UTC builds the instant from UTC fields; toLocaleDateString then shows it in
                ' the viewer's zone, so the displayed day can differ from the server's day near
                ' midnight.
                sbCompleteDate.Append("var utcCompDate = new Date(Date.UTC(")

                sbCompleteDate.Append(dtmCompleteDate.Year)
                sbCompleteDate.Append(",")
                ' Month is again reduced by one for JavaScript, e.g. Date.UTC(2018,9,6,...) for 6
                ' October 2018.
                sbCompleteDate.Append(dtmCompleteDate.Month - 1)
                sbCompleteDate.Append(",")
                sbCompleteDate.Append(dtmCompleteDate.Day)
                sbCompleteDate.Append(",")
                sbCompleteDate.Append(dtmCompleteDate.Hour)
                sbCompleteDate.Append(",")
                sbCompleteDate.Append(dtmCompleteDate.Minute)
                sbCompleteDate.Append(",")
                sbCompleteDate.Append(dtmCompleteDate.Second)
                sbCompleteDate.Append(",")
                sbCompleteDate.Append(dtmCompleteDate.Millisecond)
                sbCompleteDate.Append("));")
                sbCompleteDate.Append("document.write(utcCompDate.toLocaleDateString());")
                sbCompleteDate.Append("</script>")
            End If

            ' Returns either of the two script forms; the caller receives markup, not a plain date
            ' string.
            Return sbCompleteDate.ToString
        End Get
    End Property

    Public ReadOnly Property StartTime() As String
        Get

            InitializeEventObject()

            Dim returnValue As String
            Dim strStartTime As String = VELTADORUtility.GetAttributeValue(mobjEvent, "StartDate", "")
            Dim intTInTime As Integer = strStartTime.IndexOf("T", StringComparison.Ordinal)
            ' Takes the time part after the first "T" of StartDate, e.g. "13:19:02" from
            ' "2018-10-06T13:19:02".
            If intTInTime >= 0 Then strStartTime = strStartTime.Substring(intTInTime + 1)

            If Utility.IsStringDate(strStartTime, Nothing) Then
                returnValue = strStartTime
            Else
                returnValue = Date.Now.ToString
            End If

            Return returnValue
        End Get
    End Property

    Public ReadOnly Property Duration() As String
        Get
            InitializeEventObject()

            ' Returned exactly as stored; no numeric or time-span parsing is done.
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "Duration", "")
        End Get
    End Property

    Public ReadOnly Property NumRestarts() As String
        Get
            InitializeEventObject()

            ' Reads the NumStarts attribute as stored, unparsed.
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "NumStarts", "")
        End Get
    End Property
    Public ReadOnly Property TestURID() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "TestURID", "")
        End Get
    End Property
    Public ReadOnly Property TestDescription() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "TestDescription", "")
        End Get
    End Property
    Public ReadOnly Property FormDescription() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "FormDescription", "")
        End Get
    End Property
    Public ReadOnly Property DefaultLanguage() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "DefaultLanguage", "")
        End Get
    End Property
    Public ReadOnly Property LanguagesSupported() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "LanguagesSupported", "")
        End Get
    End Property

    Public ReadOnly Property InitialLanguage() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "InitialLanguage", "")
        End Get
    End Property

    Public ReadOnly Property AmountCurrency() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "AmountCurrency", "")
        End Get
    End Property

    Public ReadOnly Property AmountCost() As String
        Get
            InitializeEventObject()

            ' The amount properties return the stored text unchanged; no currency or numeric
            ' conversion happens here.
            Return VELTADORUtility.GetAttributeValue(mobjEvent, "AmountCost", "")
        End Get
    End Property
    Public ReadOnly Property AmountPaid() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "AmountPaid", "")
        End Get
    End Property
    Public ReadOnly Property AmountOwed() As String
        Get
            InitializeEventObject()

            Return VELTADORUtility.GetAttributeValue(mobjEvent, "AmountOwed", "")
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Dim strUserName As String

            ' Reads from the result document rather than the event element, and does not trigger
            ' the event load.
            strUserName = VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "UserName", Nothing)

            If strUserName Is Nothing Then
                ' A missing UID defaults to "0"; a non-numeric UID makes Convert.ToInt64 throw.
                Dim lngUID As Long = Convert.ToInt64(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "UID", "0"))

                strUserName = String.Empty
                ' Storage is only consulted for a positive UID, so zero or negative UIDs yield an
                ' empty name without a storage call.
                If lngUID > 0 Then
                    strUserName = mobjStorage.GetUserName(lngUID)
                End If

                ' Writes the name, even an empty one, back onto the result document so later reads
                ' find the attribute and skip the lookup.
                VELTADORUtility.SetAttributeValue(mobjResultXml.DocumentElement, "UserName", strUserName)
            End If

            Return strUserName
        End Get
    End Property
    Public WriteOnly Property StorageObject() As IStorage
        Set(ByVal value As IStorage)
            ' Required before the first getter runs with a non-zero ResultID, and before UserName
            ' resolves a positive UID, since both call this object without a null check.
            mobjStorage = value
        End Set
    End Property

    Public WriteOnly Property ResultID() As Long
        Set(ByVal value As Long)
            ' Only affects loading if assigned before the first successful load.
            mlngResultID = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the event document lazily and at most once per instance; every event getter calls this
    ''' before reading mobjEvent.
    ''' </summary>
    Private Sub InitializeEventObject()
        If mblnEventLoaded Then Return

        ' Returning without setting the flag leaves the object unloaded, so a later read retries
        ' once ResultID has been assigned.
        If mlngResultID = 0 Then Return

        Dim xmlEvent As XmlDocument = mobjStorage.GetEventInfo(mlngResultID)
        ' A Nothing result from storage leaves mobjEvent as Nothing, but the flag below is still
        ' set, so the lookup is not repeated.
        If Not xmlEvent Is Nothing Then mobjEvent = xmlEvent.DocumentElement
        mblnEventLoaded = True
    End Sub

End Class
