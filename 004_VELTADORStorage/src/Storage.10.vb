' Creates the result record and the start record for a newly started test session and returns the
' new result id. The storage mode held in ResultsType picks one of two paths, and both of them
' write into the caller's resultXml. In file mode, the item HTML is compressed into the XML's
' Local element, and the work is then handed to CreateResultRecord and SaveStartRecord; the shared
' mblnCalledFromCreate flag is raised only while SaveStartRecord runs. In database mode,
' bookkeeping attributes are stamped on the Local element first, 85 SqlParameters are built, and
' one stored procedure creates both rows and returns the id through the last parameter. In both
' modes the XML must be changed before it is handed on or serialized.
Imports System.Data.SqlClient
Imports System.Xml
Imports BRIDATOR.Data
Imports Newtonsoft.Json
Imports System.Web.HttpContext


Partial Public Class Storage
    Inherits IStorage

    Public Overrides Function CreateStartRecord(ByVal candidateId As Long, ByVal formId As Long, ByVal language As String, _
                                 ByVal registrationId As Long, ByVal registrationTestId As Long, ByVal appointmentId As Long, _
                                 ByVal centerUserId As Long, ByVal orderProductId As Long, ByVal demoResult As Boolean, _
                                 ByVal scoreReport As Boolean, ByVal deliveryOptionsXml As String, ByVal browser As String, ByVal browserVersion As String, _
                                 ByVal systemLanguage As String, ByVal operatingSystem As String, ByVal videoResolution As String, _
                                 ByVal numberColors As Short, ByVal memory As String, ByVal ipAddress As String, ByVal stationNumber As String, _
                                 ByVal resultXml As System.Xml.XmlDocument, ByVal itemHtml As String, ByVal testType As Integer, _
                                 ByVal custom As Boolean, ByVal validationGuid As String, _
                                 ByVal institutionId As Long, ByVal options As Long, ByVal testOverrides As Long, ByVal timeFactor As Double, _
                                 ByVal breakFactor As Double, ByVal userId As Long, ByVal cohortId As Long, _
                                 ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, _
                                 ByVal startErrorCode As Integer, ByVal driverId As Long, ByVal numQuestions As Integer, _
                                 ByVal eventId As Long, ByVal eventCandidateProductId As Long, _
                                 ByVal configurableTools As Long, ByVal enabledTools As Long, ByVal questionDate As Date, _
                                 ByVal secureBrowserVersion As String, ByVal secureBrowserIdentifier As String, _
                                 ByVal errorLine As Integer, ByVal errorUrl As String, ByVal errorMessage As String, _
                                 ByVal startGuid As String, _
                                 ByVal externalCenterID As String, ByVal externalRegistrationID As String, ByVal resultMethodId As Long, _
                                 ByVal deliveryModelId As Long, ByVal propertiesXml As String, ByVal answers As String, _
                                 ByVal startTypeId As Long, ByVal minutesRemaining As Integer, _
                                 ByVal localServerId As Long, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), _
                                 ByVal formSetActive As Integer, ByVal formSetNumber As Integer, ByVal wireless As Boolean, _
                                 ByVal proctorStudentIdentifier As String, ByVal errorSeen As Boolean, ByVal errorItems As String, _
                                 ByVal errorLocation As String, ByVal mediaOverride As String, ByVal country As String, _
                                 ByVal region As String, ByVal city As String, ByVal postal As String, ByVal programSiteId As Long, _
                                 ByVal containerXml As XmlDocument, ByVal scrambled As Boolean, ByVal eventClassAssignmentId As Long, _
                                 ByVal administrationId As Long, ByVal classAssignmentId As Long, ByVal isSecure As Boolean, _
                                 ByVal isRemoteDesktopEnabled As Boolean, ByVal activeSessionId As Long, ByVal candidateDetailId As Long, ByVal externalScoring As Boolean) As Long
        '********************************************************************************************
        'Description:  This accepts StartSession data and creates Result and Start records, returning
        '              the ResultId
        '********************************************************************************************
        'update to CreateStartRecord now need to set the calledfromcreate variable first
        Dim lngResultId As Long
        ' These buffers hold compressed XML and HTML only until each one is wrapped in a parameter
        ' or an attribute. They are set to Nothing right after use, so large payloads are not kept
        ' referenced for the rest of the method.
        Dim arrCompressedBytes(), arrCompressedBytesHtml() As Byte
        Dim prmArray(84) As SqlParameter
        ' The XPath "Local" is relative to the root, so this finds only a direct child of the root
        ' element named Local. A deeper Local element is not matched, and a new one would be
        ' appended below.
        Dim localElement As XmlElement = resultXml.DocumentElement.SelectSingleNode("Local")
        ' There is no Case Else. For any other storage location, neither record is created and the
        ' function returns the Long default of 0.
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ' The Local element is created if it is missing, so the attribute writes below
                ' always have a target. The element is appended to the caller's document, so the
                ' caller sees it after the call returns.
                If localElement Is Nothing Then
                    localElement = resultXml.CreateElement("Local")
                    resultXml.DocumentElement.AppendChild(localElement)
                End If
                ' File mode has no binary column, so the item HTML is compressed with the
                ' instance's CompressionMethod and stored as Base64 text in the IC attribute. When
                ' the HTML is null or empty, any IC left over from an earlier save is removed, so
                ' stale HTML is not kept with the new result.
                If Not String.IsNullOrEmpty(itemHtml) Then
                    arrCompressedBytesHtml = VELTADORUtility.CompressString(itemHtml, CompressionMethod)
                    VELTADORUtility.SetAttributeValue(localElement, "IC", Convert.ToBase64String(arrCompressedBytesHtml))
                    arrCompressedBytesHtml = Nothing
                Else
                    If localElement.HasAttribute("IC") Then
                        localElement.RemoveAttribute("IC")
                    End If
                End If
                ' ICU is set to "0" on every create, whether or not IC was written above.
                VELTADORUtility.SetAttributeValue(localElement, "ICU", "0")
                'Create result record

                lngResultId = CreateResultRecord(candidateId, language, formId, registrationId, registrationTestId, appointmentId, centerUserId, _
                                                demoResult, scoreReport, deliveryOptionsXml, resultXml, orderProductId, custom, validationGuid, institutionId, _
                                                options, testOverrides, timeFactor, breakFactor, userId, cohortId, _
                                                 containerDateTime, veltadorVersion, agentString, startErrorCode, driverId, numQuestions, eventId, eventCandidateProductId, _
                                                configurableTools, enabledTools, questionDate, externalCenterID, externalRegistrationID, resultMethodId, _
                                                 deliveryModelId, answers, minutesRemaining, dynamicTestXml, dynamicReportData, proctorStudentIdentifier, programSiteId, scrambled, _
                                                eventClassAssignmentId, administrationId, classAssignmentId, candidateDetailId, externalScoring)

                'Create start record
                'Create our new start record
                mblnCalledFromCreate = True
                ' The new result id from CreateResultRecord links the start record to the result.
                ' startTypeId is passed twice: once narrowed with Convert.ToInt32, which throws
                ' OverflowException for values outside the Int32 range, and once as the original
                ' Long further along the argument list.
                SaveStartRecord(lngResultId, 1, browser, browserVersion, operatingSystem, _
                         videoResolution, numberColors, language, memory, ipAddress, stationNumber, _
                          centerUserId, resultXml, itemHtml, Convert.ToInt32(startTypeId), validationGuid, False, False, containerDateTime, veltadorVersion, agentString, _
                           startErrorCode, "START", secureBrowserVersion, secureBrowserIdentifier, _
                           errorLine, errorUrl, errorMessage, startGuid, resultMethodId, propertiesXml, answers, "", "", startTypeId, minutesRemaining, 0, userId, localServerId, _
                           wireless, errorSeen, errorItems, errorLocation, mediaOverride, country, region, city, postal, formId, containerXml, isSecure, isRemoteDesktopEnabled, activeSessionId)
                ' The flag is lowered straight after the call, so SaveStartRecord calls made from
                ' outside this method see False again.
                mblnCalledFromCreate = False

                'Exit, return result id
                CreateStartRecord = lngResultId

            ' Database mode does the whole create in one stored procedure call rather than going
            ' through CreateResultRecord and SaveStartRecord.
            Case IStorage.EnumStorageLocation.slDatabase
                If localElement Is Nothing Then
                    localElement = resultXml.CreateElement("Local")
                    resultXml.DocumentElement.AppendChild(localElement)
                End If

                ' strReturnPage is assigned only inside the hybrid block below, and is used only
                ' to build the ReturnPage attribute.
                Dim strReturnPage As String
                VELTADORUtility.SetAttributeValue(localElement, "LastValidationGuid", "")
                If Not String.IsNullOrEmpty(validationGuid) Then
                    VELTADORUtility.SetAttributeValue(localElement, "ValidationGuid", validationGuid)
                Else
                    VELTADORUtility.SetAttributeValue(localElement, "ValidationGuid", "")
                End If
                If Not String.IsNullOrEmpty(startGuid) Then
                    VELTADORUtility.SetAttributeValue(localElement, "StartGuid", startGuid)
                Else
                    VELTADORUtility.SetAttributeValue(localElement, "StartGuid", "")
                End If
                ' ReturnPage is cleared first, so a value left in the XML by an earlier save does
                ' not survive. Only the hybrid block below can fill it again.
                VELTADORUtility.SetAttributeValue(localElement, "ReturnPage", "")


                ' The return page is computed only when resultMethodId is 5 and a live HTTP
                ' request exists. Calls made without an HttpContext, such as background work, keep
                ' ReturnPage empty. The check on IsRemoteServer narrows this further.
                If resultMethodId = 5 AndAlso Not System.Web.HttpContext.Current Is Nothing Then
                    'Primary Hybrid Only
                    If Not VELTADORUtility.IsRemoteServer Then
                        Dim url As System.Uri
                        Dim strAbsUrl As String
                        Dim strAbsPath As String
                        Dim intIndex, intLastDirIndex As Integer

                        ' The request URL is taken from the current HttpContext, which the
                        ' condition above has already checked is not Nothing.
                        url = System.Web.HttpContext.Current.Request.Url
                        strAbsUrl = url.AbsoluteUri
                        strAbsPath = url.AbsolutePath
                        'Strip off page only
                        strReturnPage = ""
                        ' Example: AbsolutePath is /app/Test/Start.aspx (20 characters) and it
                        ' starts at index 12 of an AbsoluteUri that ends in ?x=1. intIndex becomes
                        ' 12 + 20 = 32, the first character after Start.aspx. When the path is not
                        ' found, intIndex is -1 and ReturnPage stays empty.
                        intIndex = strAbsUrl.IndexOf(strAbsPath)
                        If intIndex >= 0 Then
                            intIndex += strAbsPath.Length
                            ' LastIndexOf searches backward from intIndex. In the example it finds
                            ' the slash before Start.aspx at index 21. Substring(0, 22) keeps
                            ' everything through /app/Test/, and Hybrid/ReturnForScoring.aspx is
                            ' then appended, so the page is resolved next to the current page's
                            ' folder.
                            intLastDirIndex = strAbsUrl.LastIndexOf("/", intIndex)
                            strReturnPage = strAbsUrl.Substring(0, (intLastDirIndex + 1)) + "Hybrid/ReturnForScoring.aspx"
                            VELTADORUtility.SetAttributeValue(localElement, "ReturnPage", strReturnPage)
                        End If
                    End If
                End If
                'Set up parameters
                If candidateId > 0 Then
                    ' Id parameters checked with > 0 send zero or negative ids as NULL rather than
                    ' as a value. The later ids checked with <> 0 differ: for those, a negative id
                    ' is sent as is.
                    prmArray(0) = SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, candidateId)
                Else
                    prmArray(0) = SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                prmArray(1) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                ' The Char parameter is sized to the actual language length, so a two-character
                ' code is sent as two characters. A Nothing language throws here.
                prmArray(2) = SqlHelper.MakeParam("@Language", SqlDbType.Char, language.Length, language)
                If registrationId > 0 Then
                    prmArray(3) = SqlHelper.MakeParam("@RegistrationID", SqlDbType.BigInt, 8, registrationId)
                Else
                    prmArray(3) = SqlHelper.MakeParam("@RegistrationID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If registrationTestId > 0 Then
                    prmArray(4) = SqlHelper.MakeParam("@RegistrationTestID", SqlDbType.BigInt, 8, registrationTestId)
                Else
                    prmArray(4) = SqlHelper.MakeParam("@RegistrationTestID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If appointmentId > 0 Then
                    prmArray(5) = SqlHelper.MakeParam("@AppointmentID", SqlDbType.BigInt, 8, appointmentId)
                Else
                    prmArray(5) = SqlHelper.MakeParam("@AppointmentID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If centerUserId > 0 Then
                    prmArray(6) = SqlHelper.MakeParam("@CenterUserID", SqlDbType.BigInt, 8, centerUserId)
                Else
                    prmArray(6) = SqlHelper.MakeParam("@CenterUserID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' The Bit parameters take the Boolean directly; only their sizes differ between
                ' calls (4 here, 1 later).
                prmArray(7) = SqlHelper.MakeParam("@DemoResult", SqlDbType.Bit, 4, demoResult)
                prmArray(8) = SqlHelper.MakeParam("@ScoreReport", SqlDbType.Bit, 4, scoreReport)
                If Not deliveryOptionsXml Is Nothing Then
                    ' In this first block of strings, from @DeliveryOptionsXML to @StationNumber,
                    ' a Nothing value is sent as an empty string with size 0, not as NULL. An
                    ' empty input passes through as an empty string too, so these columns never
                    ' receive NULL from this method.
                    prmArray(9) = SqlHelper.MakeParam("@DeliveryOptionsXML", SqlDbType.VarChar, deliveryOptionsXml.Length, deliveryOptionsXml)
                Else
                    prmArray(9) = SqlHelper.MakeParam("@DeliveryOptionsXML", SqlDbType.VarChar, 0, "")
                End If
                If Not browser Is Nothing Then
                    prmArray(10) = SqlHelper.MakeParam("@Browser", SqlDbType.VarChar, browser.Length, browser)
                Else
                    prmArray(10) = SqlHelper.MakeParam("@Browser", SqlDbType.VarChar, 0, "")
                End If
                If Not browserVersion Is Nothing Then
                    prmArray(11) = SqlHelper.MakeParam("@BrowserVersion", SqlDbType.VarChar, browserVersion.Length, browserVersion)
                Else
                    prmArray(11) = SqlHelper.MakeParam("@BrowserVersion", SqlDbType.VarChar, 0, "")
                End If
                If Not systemLanguage Is Nothing Then
                    prmArray(12) = SqlHelper.MakeParam("@SystemLanguage", SqlDbType.VarChar, systemLanguage.Length, systemLanguage)
                Else
                    prmArray(12) = SqlHelper.MakeParam("@SystemLanguage", SqlDbType.VarChar, 0, "")
                End If
                If Not operatingSystem Is Nothing Then
                    prmArray(13) = SqlHelper.MakeParam("@OperatingSystem", SqlDbType.VarChar, operatingSystem.Length, operatingSystem)
                Else
                    prmArray(13) = SqlHelper.MakeParam("@OperatingSystem", SqlDbType.VarChar, 0, "")
                End If
                If Not videoResolution Is Nothing Then
                    prmArray(14) = SqlHelper.MakeParam("@VideoResolution", SqlDbType.VarChar, videoResolution.Length, videoResolution)
                Else
                    prmArray(14) = SqlHelper.MakeParam("@VideoResolution", SqlDbType.VarChar, 0, "")
                End If
                ' The Short colour count widens to Int without loss.
                prmArray(15) = SqlHelper.MakeParam("@NumberColors", SqlDbType.Int, 4, numberColors)
                If Not memory Is Nothing Then
                    prmArray(16) = SqlHelper.MakeParam("@Memory", SqlDbType.VarChar, memory.Length, memory)
                Else
                    prmArray(16) = SqlHelper.MakeParam("@Memory", SqlDbType.VarChar, 0, "")
                End If
                If Not ipAddress Is Nothing Then
                    prmArray(17) = SqlHelper.MakeParam("@IPAddress", SqlDbType.VarChar, ipAddress.Length, ipAddress)
                Else
                    prmArray(17) = SqlHelper.MakeParam("@IPAddress", SqlDbType.VarChar, 0, "")
                End If
                If Not stationNumber Is Nothing Then
                    prmArray(18) = SqlHelper.MakeParam("@StationNumber", SqlDbType.VarChar, stationNumber.Length, stationNumber)
                Else
                    prmArray(18) = SqlHelper.MakeParam("@StationNumber", SqlDbType.VarChar, 0, "")
                End If

                ' The whole result document, including the Local attributes set above, is
                ' compressed with CompressionMethod and sent as binary. Changes to resultXml after
                ' this line would not reach the database.
                arrCompressedBytes = VELTADORUtility.GetResultXMLByteArray(resultXml, CompressionMethod)
                prmArray(19) = SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, arrCompressedBytes.Length, arrCompressedBytes)
                arrCompressedBytes = Nothing

                ' Here the item HTML goes into its own binary column instead of the IC attribute
                ' used in file mode, and the IC/ICU attributes are not touched on this path. A
                ' null or empty HTML string sends NULL.
                If Not String.IsNullOrEmpty(itemHtml) Then
                    arrCompressedBytesHtml = VELTADORUtility.CompressString(itemHtml, CompressionMethod)
                    prmArray(20) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, arrCompressedBytesHtml.Length, arrCompressedBytesHtml)
                    arrCompressedBytesHtml = Nothing
                Else
                    prmArray(20) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, 0, DBNull.Value)
                End If

                ' testType is sent as given, with no zero-to-NULL mapping.
                prmArray(21) = SqlHelper.MakeParam("@TestType", SqlDbType.Int, 4, testType)
                If orderProductId > 0 Then
                    prmArray(22) = SqlHelper.MakeParam("@OrderProductID", SqlDbType.BigInt, 8, orderProductId)
                Else
                    prmArray(22) = SqlHelper.MakeParam("@OrderProductID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                prmArray(23) = SqlHelper.MakeParam("@Custom", SqlDbType.Bit, 1, custom)
                If Not String.IsNullOrEmpty(validationGuid) Then
                    prmArray(24) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, validationGuid.Length, validationGuid)
                Else
                    prmArray(24) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                Dim strTempVer As String
                ' GetAttribute returns an empty string when the root has no Version attribute, so
                ' @Version is then sent as an empty string with size 0, not NULL.
                strTempVer = resultXml.DocumentElement.GetAttribute("Version")
                prmArray(25) = SqlHelper.MakeParam("@Version", SqlDbType.VarChar, strTempVer.Length, strTempVer)
                If institutionId > 0 Then
                    prmArray(26) = SqlHelper.MakeParam("@institutionId", SqlDbType.BigInt, 8, institutionId)
                Else
                    prmArray(26) = SqlHelper.MakeParam("@institutionId", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' For options and testOverrides, zero or negative becomes NULL, so a caller cannot
                ' store an explicit 0 in these columns.
                If options > 0 Then
                    prmArray(27) = SqlHelper.MakeParam("@Options", SqlDbType.BigInt, 8, options)
                Else
                    prmArray(27) = SqlHelper.MakeParam("@Options", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If testOverrides > 0 Then
                    prmArray(28) = SqlHelper.MakeParam("@Overrides", SqlDbType.BigInt, 8, testOverrides)
                Else
                    prmArray(28) = SqlHelper.MakeParam("@Overrides", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' This parameter is built by hand rather than through MakeParam so that Precision
                ' 18 and Scale 2 can be set for a decimal column. timeFactor uses >= 0, so 0 is
                ' stored as 0.00 and only negative values become NULL.
                prmArray(29) = New SqlParameter
                With prmArray(29)
                    .ParameterName = "@TimeFactor"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 2
                    .Direction = ParameterDirection.Input
                    If timeFactor >= 0 Then
                        .Value = timeFactor
                    Else
                        .Value = DBNull.Value
                    End If
                End With
                prmArray(30) = New SqlParameter
                With prmArray(30)
                    .ParameterName = "@BreakFactor"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 2
                    .Direction = ParameterDirection.Input
                    ' breakFactor uses > 0, unlike timeFactor. A breakFactor of 0 is stored as
                    ' NULL, while 1.5 is stored as 1.50.
                    If breakFactor > 0 Then
                        .Value = breakFactor
                    Else
                        .Value = DBNull.Value
                    End If
                End With

                If userId > 0 Then
                    prmArray(31) = SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, userId)
                Else
                    prmArray(31) = SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If cohortId > 0 Then
                    prmArray(32) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, cohortId)
                Else
                    prmArray(32) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' CDate(Nothing) is Date.MinValue, the Date default. A containerDateTime the
                ' caller never set is therefore sent as NULL instead of that date.
                If containerDateTime <> CDate(Nothing) Then
                    prmArray(33) = SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, containerDateTime)
                Else
                    prmArray(33) = SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(veltadorVersion) Then
                    prmArray(34) = SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, veltadorVersion.Length, veltadorVersion)
                Else
                    prmArray(34) = SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(agentString) Then
                    prmArray(35) = SqlHelper.MakeParam("@AgentString", SqlDbType.VarChar, agentString.Length, agentString)
                Else
                    prmArray(35) = SqlHelper.MakeParam("@AgentString", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' startErrorCode is always sent as a value; it also controls @ErrorSeen further
                ' down.
                prmArray(36) = SqlHelper.MakeParam("@StartErrorCode", SqlDbType.Int, 4, startErrorCode)
                If driverId > 0 Then
                    prmArray(37) = SqlHelper.MakeParam("@DriverId", SqlDbType.BigInt, 8, driverId)
                Else
                    prmArray(37) = SqlHelper.MakeParam("@DriverId", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                prmArray(38) = SqlHelper.MakeParam("@NumQuestions", SqlDbType.Int, 4, numQuestions)
                If eventId > 0 Then
                    prmArray(39) = SqlHelper.MakeParam("@EventId", SqlDbType.BigInt, 8, eventId)
                Else
                    prmArray(39) = SqlHelper.MakeParam("@EventId", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If eventCandidateProductId > 0 Then
                    prmArray(40) = SqlHelper.MakeParam("@EventCandidateProductId", SqlDbType.BigInt, 8, eventCandidateProductId)
                Else
                    prmArray(40) = SqlHelper.MakeParam("@EventCandidateProductId", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' Both tool values are sent even when 0; they get no NULL mapping, unlike most
                ' BigInt parameters here.
                prmArray(41) = SqlHelper.MakeParam("@ConfigurableTools", SqlDbType.BigInt, 8, configurableTools)
                prmArray(42) = SqlHelper.MakeParam("@EnabledTools", SqlDbType.BigInt, 8, enabledTools)
                ' This is the same Date.MinValue test as above, written the other way round: a
                ' default questionDate becomes NULL.
                If questionDate = CDate(Nothing) Then
                    prmArray(43) = SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 0, DBNull.Value)
                Else
                    prmArray(43) = SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 8, questionDate)
                End If
                ' From here on, string parameters use IsNullOrEmpty, so both Nothing and an empty
                ' string become NULL. This differs from the first block, which sends an empty
                ' string.
                If Not String.IsNullOrEmpty(secureBrowserVersion) Then
                    prmArray(44) = SqlHelper.MakeParam("@SecureBrowserVersion", SqlDbType.VarChar, secureBrowserVersion.Length, secureBrowserVersion)
                Else
                    prmArray(44) = SqlHelper.MakeParam("@SecureBrowserVersion", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(secureBrowserIdentifier) Then
                    prmArray(45) = SqlHelper.MakeParam("@SecureBrowserIdentifier", SqlDbType.VarChar, secureBrowserIdentifier.Length, secureBrowserIdentifier)
                Else
                    prmArray(45) = SqlHelper.MakeParam("@SecureBrowserIdentifier", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' errorLine is always sent, including 0. The error URL and message beside it
                ' become NULL when empty.
                prmArray(46) = SqlHelper.MakeParam("@ErrorLine", SqlDbType.Int, 4, errorLine)
                If Not String.IsNullOrEmpty(errorUrl) Then
                    prmArray(47) = SqlHelper.MakeParam("@ErrorUrl", SqlDbType.VarChar, errorUrl.Length, errorUrl)
                Else
                    prmArray(47) = SqlHelper.MakeParam("@ErrorUrl", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    prmArray(48) = SqlHelper.MakeParam("@ErrorMsg", SqlDbType.VarChar, errorMessage.Length, errorMessage)
                Else
                    prmArray(48) = SqlHelper.MakeParam("@ErrorMsg", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(startGuid) Then
                    ' startGuid is both written to the XML above and sent as its own column; in
                    ' the column an empty value becomes NULL, while the attribute holds an empty
                    ' string.
                    prmArray(49) = SqlHelper.MakeParam("@StartGuid", SqlDbType.VarChar, startGuid.Length, startGuid)
                Else
                    prmArray(49) = SqlHelper.MakeParam("@StartGuid", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(externalCenterID) Then
                    prmArray(50) = SqlHelper.MakeParam("@ExternalCenterID", SqlDbType.VarChar, externalCenterID.Length, externalCenterID)
                Else
                    prmArray(50) = SqlHelper.MakeParam("@ExternalCenterID", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(externalRegistrationID) Then
                    prmArray(51) = SqlHelper.MakeParam("@ExternalRegistrationID", SqlDbType.VarChar, externalRegistrationID.Length, externalRegistrationID)
                Else
                    prmArray(51) = SqlHelper.MakeParam("@ExternalRegistrationID", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' The ids tested with <> 0 store negative values as they are; only exactly 0
                ' becomes NULL.
                If resultMethodId <> 0 Then
                    prmArray(52) = SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, resultMethodId)
                Else
                    prmArray(52) = SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(propertiesXml) Then
                    ' PropertiesXml and Answers use NVarChar, so non-ASCII text is kept. Their
                    ' size is the character count.
                    prmArray(53) = SqlHelper.MakeParam("@PropertiesXml", SqlDbType.NVarChar, propertiesXml.Length, propertiesXml)
                Else
                    prmArray(53) = SqlHelper.MakeParam("@PropertiesXml", SqlDbType.NVarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(answers) Then
                    prmArray(54) = SqlHelper.MakeParam("@Answers", SqlDbType.NVarChar, answers.Length, answers)
                Else
                    prmArray(54) = SqlHelper.MakeParam("@Answers", SqlDbType.NVarChar, 0, DBNull.Value)
                End If
                ' startTypeId is sent here as the full Long. In file mode it was also narrowed to
                ' Int32 for SaveStartRecord.
                If startTypeId <> 0 Then
                    prmArray(55) = SqlHelper.MakeParam("@StartTypeID", SqlDbType.BigInt, 8, startTypeId)
                Else
                    prmArray(55) = SqlHelper.MakeParam("@StartTypeID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If dynamicTestXml Is Nothing Then
                    prmArray(56) = SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    ' Dynamic test XML goes through the same compression helper as the result XML.
                    ' dynamicReportData, on the next branch, is already bytes and is sent as
                    ' given.
                    arrCompressedBytes = VELTADORUtility.GetResultXMLByteArray(dynamicTestXml, CompressionMethod)
                    prmArray(56) = SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, arrCompressedBytes.Length, arrCompressedBytes)
                    arrCompressedBytes = Nothing
                End If
                If dynamicReportData Is Nothing Then
                    prmArray(57) = SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    prmArray(57) = SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, dynamicReportData.Length, dynamicReportData)
                End If
                ' minutesRemaining of 0 is stored as 0. Any negative value, for example -1,
                ' becomes NULL.
                If minutesRemaining >= 0 Then
                    prmArray(58) = SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 4, minutesRemaining)
                Else
                    prmArray(58) = SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 0, DBNull.Value)
                End If
                If deliveryModelId <> 0 Then
                    prmArray(59) = SqlHelper.MakeParam("@DeliveryModelID", SqlDbType.BigInt, 8, deliveryModelId)
                Else
                    prmArray(59) = SqlHelper.MakeParam("@DeliveryModelID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If localServerId <> 0 Then
                    prmArray(60) = SqlHelper.MakeParam("@VELTADORLocalServerID", SqlDbType.BigInt, 8, localServerId)
                Else
                    prmArray(60) = SqlHelper.MakeParam("@VELTADORLocalServerID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                'add formset columns
                If formSetActive <> 0 Then
                    ' The Integer form-set values are widened to BigInt; 0 becomes NULL.
                    prmArray(61) = SqlHelper.MakeParam("@FormSetActive", SqlDbType.BigInt, 8, formSetActive)
                Else
                    prmArray(61) = SqlHelper.MakeParam("@FormSetActive", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If formSetNumber <> 0 Then
                    prmArray(62) = SqlHelper.MakeParam("@FormSetNumber", SqlDbType.BigInt, 8, formSetNumber)
                Else
                    prmArray(62) = SqlHelper.MakeParam("@FormSetNumber", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' wireless is always sent as a bit value.
                prmArray(63) = SqlHelper.MakeParam("@Wireless", SqlDbType.Bit, 1, wireless)

                If String.IsNullOrEmpty(proctorStudentIdentifier) Then
                    ' A missing proctor student identifier is sent as NULL rather than an empty
                    ' string.
                    prmArray(64) = SqlHelper.MakeParam("@ProctorStudentIdentifier", SqlDbType.VarChar, 0, DBNull.Value)
                Else
                    prmArray(64) = SqlHelper.MakeParam("@ProctorStudentIdentifier", SqlDbType.VarChar, proctorStudentIdentifier.Length, proctorStudentIdentifier)
                End If

                ' ErrorSeen is forced to 0 when there was no start error (startErrorCode 0),
                ' whatever errorSeen says. Only a non-zero error code lets the caller's flag
                ' through.
                If startErrorCode = 0 Then
                    prmArray(65) = SqlHelper.MakeParam("@ErrorSeen", SqlDbType.Bit, 1, 0)
                Else
                    prmArray(65) = SqlHelper.MakeParam("@ErrorSeen", SqlDbType.Bit, 1, errorSeen)
                End If
                If Not String.IsNullOrEmpty(errorItems) Then
                    prmArray(66) = SqlHelper.MakeParam("@ErrorItems", SqlDbType.VarChar, errorItems.Length, errorItems)
                Else
                    prmArray(66) = SqlHelper.MakeParam("@ErrorItems", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(errorLocation) Then
                    prmArray(67) = SqlHelper.MakeParam("@ErrorLocation", SqlDbType.VarChar, errorLocation.Length, errorLocation)
                Else
                    prmArray(67) = SqlHelper.MakeParam("@ErrorLocation", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                'media override
                If Not String.IsNullOrEmpty(mediaOverride) Then
                    ' When mediaOverride parses as an absolute URI, only its host name is stored.
                    ' Text that is not an absolute URI makes the Uri constructor throw, and the
                    ' Catch keeps the original string. A URI that parses but has an empty host
                    ' also keeps the full string.
                    Dim strAddress As String = mediaOverride
                    Try
                        Dim uri As New Uri(strAddress)
                        Dim strHost As String = uri.Host
                        If Not String.IsNullOrEmpty(strHost) Then
                            strAddress = strHost
                        End If
                    Catch
                        strAddress = mediaOverride
                    End Try
                    prmArray(68) = SqlHelper.MakeParam("@MediaOverride", SqlDbType.VarChar, strAddress.Length, strAddress)
                Else
                    prmArray(68) = SqlHelper.MakeParam("@MediaOverride", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                'geo-location
                If Not String.IsNullOrEmpty(country) Then
                    ' Location strings follow the same rule as the other later strings: an empty
                    ' value becomes NULL.
                    prmArray(69) = SqlHelper.MakeParam("@Country", SqlDbType.VarChar, country.Length, country)
                Else
                    prmArray(69) = SqlHelper.MakeParam("@Country", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(region) Then
                    prmArray(70) = SqlHelper.MakeParam("@Region", SqlDbType.VarChar, region.Length, region)
                Else
                    prmArray(70) = SqlHelper.MakeParam("@Region", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(city) Then
                    prmArray(71) = SqlHelper.MakeParam("@City", SqlDbType.VarChar, city.Length, city)
                Else
                    prmArray(71) = SqlHelper.MakeParam("@City", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(postal) Then
                    prmArray(72) = SqlHelper.MakeParam("@Postal", SqlDbType.VarChar, postal.Length, postal)
                Else
                    prmArray(72) = SqlHelper.MakeParam("@Postal", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If programSiteId <> 0 Then
                    ' programSiteId uses <> 0, so negative values are stored.
                    prmArray(73) = SqlHelper.MakeParam("@ProgramSiteID", SqlDbType.BigInt, 8, programSiteId)
                Else
                    prmArray(73) = SqlHelper.MakeParam("@ProgramSiteID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If Not containerXml Is Nothing Then
                    ' Container XML is stored as uncompressed OuterXml text, unlike the result XML
                    ' and dynamic test XML, which are compressed to binary.
                    Dim containerXmlString As String = containerXml.OuterXml
                    prmArray(74) = SqlHelper.MakeParam("@ContainerXML", SqlDbType.VarChar, containerXmlString.Length, containerXmlString)
                Else
                    prmArray(74) = SqlHelper.MakeParam("@ContainerXML", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                'scrambled flag
                prmArray(75) = SqlHelper.MakeParam("@Scrambled", SqlDbType.Bit, 1, scrambled)
                'assignment ids
                If eventClassAssignmentId <> 0 Then
                    prmArray(76) = SqlHelper.MakeParam("@EventClassAssignmentID", SqlDbType.BigInt, 8, eventClassAssignmentId)
                Else
                    prmArray(76) = SqlHelper.MakeParam("@EventClassAssignmentID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If administrationId <> 0 Then
                    prmArray(77) = SqlHelper.MakeParam("@AdministrationID", SqlDbType.BigInt, 8, administrationId)
                Else
                    prmArray(77) = SqlHelper.MakeParam("@AdministrationID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If classAssignmentId <> 0 Then
                    prmArray(78) = SqlHelper.MakeParam("@ClassAssignmentID", SqlDbType.BigInt, 8, classAssignmentId)
                Else
                    prmArray(78) = SqlHelper.MakeParam("@ClassAssignmentID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                ' Both security flags are always sent; they have no NULL case.
                prmArray(79) = SqlHelper.MakeParam("@IsSecure", SqlDbType.Bit, 1, isSecure)
                prmArray(80) = SqlHelper.MakeParam("@IsRemoteDesktopEnabled", SqlDbType.Bit, 1, isRemoteDesktopEnabled)
                'activeSessionId
                If activeSessionId = 0 Then
                    ' For a NULL id the size is given as 0 rather than 8, the same as for
                    ' @CandidateDetailId below. The value is NULL in either case.
                    prmArray(81) = SqlHelper.MakeParam("@ActiveSessionId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    prmArray(81) = SqlHelper.MakeParam("@ActiveSessionId", SqlDbType.BigInt, 8, activeSessionId)
                End If
                'candidateDetailId
                If candidateDetailId = 0 Then
                    prmArray(82) = SqlHelper.MakeParam("@CandidateDetailId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    prmArray(82) = SqlHelper.MakeParam("@CandidateDetailId", SqlDbType.BigInt, 8, candidateDetailId)
                End If
                'external scoring
                prmArray(83) = SqlHelper.MakeParam("@ExternalScoring", SqlDbType.Bit, 1, externalScoring)

                'Output ID
                prmArray(84) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8)
                ' ResultsLocation serves as the connection for this call. The procedure receives
                ' all 85 parameters in one call and is expected to set @ResultID.
                SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Start_CreateResultAndStart_19", prmArray)
                ' The id comes back through the output slot. If the procedure leaves it NULL,
                ' Convert.ToInt64 on DBNull throws InvalidCastException instead of returning 0.
                CreateStartRecord = Convert.ToInt64(prmArray(84).Value)
        End Select
    End Function

End Class
