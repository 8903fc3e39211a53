' Records one start of a test session for a result, in one of two stores chosen by ResultsType:
' XML files under ResultsLocation, or a stored procedure reached through SqlHelper. Both paths
' first refresh the Local element of the caller's result XML, unless mblnCalledFromCreate is set,
' and then branch. The file path rewrites the .result file and appends a Start element to a
' per-result .starts document. The database path finishes editing Local, compresses the whole
' result XML and sends it with 55 positional parameters. The caller's resultXml is edited in
' place, so the caller sees the changed Local element afterwards.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports BRIDATOR.Data

Partial Public Class Storage
    Inherits IStorage

    ''' <summary>
    ''' Records one start of a test session for a result. With file storage it updates the Local
    ''' element, rewrites the .result file and appends a Start element to the .starts file. With
    ''' database storage it passes the start and the compressed result XML to
    ''' dbo.VELTADOR_Start_SaveStart_11.
    ''' </summary>
    Public Overrides Sub SaveStartRecord(resultId As Long, startNumber As Short, browser As String, browserVersion As String, operatingSystem As String, _
                                videoResolution As String, numberColors As Short, language As String, memory As String, _
                                ipAddress As String, stationNumber As String, _
                                centerUserId As Long, resultXml As XmlDocument, itemHtml As String, startType As Integer, _
                                validationGuid As String, setCompleteFlag As Boolean, completeFlag As Boolean, containerDateTime As DateTime, _
                                veltadorVersion As String, agentString As String, startErrorCode As Integer, currentLocation As String, _
                                secureBrowserVersion As String, secureBrowserIdentifier As String, errorLine As Integer, errorUrl As String, errorMessage As String, _
                                startGuid As String, resultMethodId As Long, propertiesXml As String, answers As String, currentNumber As String, currentNavigate As String, startTypeId As Long, _
                                minutesRemaining As Integer, lastModificationApplied As Long, userId As Long, localServerId As Long, wireless As Boolean, errorSeen As Boolean, _
                                errorItems As String, errorLocation As String, mediaOverride As String, country As String, region As String, city As String, _
                                postal As String, formId As Long, containerXml As XmlDocument, isSecure As Boolean, isRemoteDesktopEnabled As Boolean, activeSessionId As Long)
        ' Scratch buffers for compressed payloads. Each is released with Erase as soon as its
        ' bytes have been handed to an attribute or a parameter, so the large arrays are not held
        ' for the rest of the call.
        Dim bytes() As Byte
        Dim compressed() As Byte

        ' An upper bound of 54 gives 55 slots, index 0 to 54, and the database branch fills every
        ' one of them before the call. Adding a procedure parameter means raising this bound and
        ' assigning the new slot. Only the database branch uses the array.
        Dim params(54) As SqlParameter
        Dim veltadorLocal As XmlElement
        ' Stays Nothing when mblnCalledFromCreate is True, since the lookup and creation below are
        ' then skipped.
        veltadorLocal = Nothing

        If mblnCalledFromCreate = False Then
            ' If called from the create method there is no need to do this
            veltadorLocal = resultXml.DocumentElement.SelectSingleNode("Local")
            ' When Local is absent it is created and appended under the root element, so the
            ' attribute writes below have an element to target.
            If veltadorLocal Is Nothing Then
                veltadorLocal = resultXml.CreateElement("Local")
                resultXml.DocumentElement.AppendChild(veltadorLocal)
            End If

            ' The old ValidationGuid is copied to LastValidationGuid before it is overwritten, so
            ' one previous value is kept. Example: if Local holds guid A and the call passes B,
            ' the result is LastValidationGuid A and ValidationGuid B. A later call with an empty
            ' or Nothing guid then gives LastValidationGuid B and ValidationGuid empty. A missing
            ' attribute reads as the "" default passed to GetAttributeValue.
            VELTADORUtility.SetAttributeValue(veltadorLocal, "LastValidationGuid", VELTADORUtility.GetAttributeValue(veltadorLocal, "ValidationGuid", ""))
            If Not String.IsNullOrEmpty(validationGuid) Then
                VELTADORUtility.SetAttributeValue(veltadorLocal, "ValidationGuid", validationGuid)
            Else
                VELTADORUtility.SetAttributeValue(veltadorLocal, "ValidationGuid", "")
            End If
        End If

        ' Only the two storage kinds below are handled. Any other ResultsType value falls through
        ' the Select with nothing written, apart from the Local edits already made.
        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                If mblnCalledFromCreate = False Then
                    ' Unlike the Start element further down, Local takes this value even when it
                    ' is negative, so -1 is stored here as the text -1.
                    VELTADORUtility.SetAttributeValue(veltadorLocal, "MinutesRemaining", System.Convert.ToString(minutesRemaining))
                    VELTADORUtility.SetAttributeValue(veltadorLocal, "CurrentLocation", currentLocation)
                    ' Item HTML is stored in the IC attribute as Base64 of the compressed bytes,
                    ' so it can live as attribute text. When no HTML is passed, the attribute is
                    ' removed, which keeps an earlier start's HTML from being read back for this
                    ' one.
                    If Not String.IsNullOrEmpty(itemHtml) Then
                        compressed = VELTADORUtility.CompressString(itemHtml, CompressionMethod)
                        VELTADORUtility.SetAttributeValue(veltadorLocal, "IC", System.Convert.ToBase64String(compressed))
                        Erase compressed
                    ElseIf veltadorLocal.HasAttribute("IC") Then
                        veltadorLocal.RemoveAttribute("IC")
                    End If
                    ' ICU is reset to 0 on every file-mode start that passes through this block.
                    VELTADORUtility.SetAttributeValue(veltadorLocal, "ICU", "0")
                    ' The .result file is written before the .starts file is touched, so if
                    ' loading or saving the starts document throws, the result file already
                    ' carries the new Local values. Paths are plain string joins with no separator
                    ' added. For example, resultId 42 gives ResultsLocation & ResultsPrefix &
                    ' "42.result".
                    VELTADORUtility.SaveSecureResultXmlFile(resultXml, ResultsLocation & ResultsPrefix & resultId.ToString & ".result")
                End If

                Dim document As XmlDocument
                document = Nothing
                Dim startsFile As String = ResultsLocation & ResultsPrefix & resultId.ToString & ".starts"
                ' An existing starts file is loaded through the same secure helper that saves it.
                ' On the first start for a result, a fresh document with an empty Starts root is
                ' built instead.
                If File.Exists(startsFile) Then
                    document = VELTADORUtility.GetSecureResultXmlFile(startsFile)
                Else
                    document = New XmlDocument
                    document.LoadXml("<Starts />")
                End If

                'clean up any old starts that may have failed to make it into the file
                Dim startCount As Short
                ' The start number is raised, never lowered, to one past the count of Start
                ' elements already in the file, so it cannot repeat a number that is already
                ' recorded. Example: with three Start elements and a caller passing 2, startCount
                ' is 4 and StartNumber becomes 4; a caller passing 7 keeps 7. Once the count
                ' reaches 32767 or more, the Int16 conversion or the Short addition throws
                ' OverflowException.
                startCount = Convert.ToInt16(document.DocumentElement.SelectNodes("Start").Count) + 1
                If startCount > startNumber Then
                    startNumber = startCount
                End If

                Dim start As XmlElement
                ' The element is created by the starts document, not the result document, so it
                ' can be appended to that document's root.
                start = document.CreateElement("Start")

                VELTADORUtility.SetAttributeValue(start, "ResultID", resultId.ToString)
                VELTADORUtility.SetAttributeValue(start, "StartNumber", startNumber.ToString)
                ' The timestamp is the server's current time in UTC, written in XML date-time
                ' form. The database branch sends local server time instead.
                VELTADORUtility.SetAttributeValue(start, "DateTimeUTC", XmlConvert.ToString(Date.UtcNow, System.Xml.XmlDateTimeSerializationMode.Utc))
                ' From here on, text attributes are written only when non-empty, so a reader must
                ' treat a missing attribute as no value. Numeric fields such as NumberColors,
                ' StartType, StartErrorCode and ErrorLine are always written, even when 0.
                If Not String.IsNullOrEmpty(browser) Then
                    VELTADORUtility.SetAttributeValue(start, "Browser", browser)
                End If
                If Not String.IsNullOrEmpty(browserVersion) Then
                    VELTADORUtility.SetAttributeValue(start, "BrowserVersion", browserVersion)
                End If
                If Not String.IsNullOrEmpty(operatingSystem) Then
                    VELTADORUtility.SetAttributeValue(start, "OperatingSystem", operatingSystem)
                End If
                If Not String.IsNullOrEmpty(videoResolution) Then
                    VELTADORUtility.SetAttributeValue(start, "VideoResolution", videoResolution)
                End If
                VELTADORUtility.SetAttributeValue(start, "NumberColors", numberColors.ToString)
                If Not String.IsNullOrEmpty(language) Then
                    VELTADORUtility.SetAttributeValue(start, "Language", language)
                End If
                If Not String.IsNullOrEmpty(memory) Then
                    VELTADORUtility.SetAttributeValue(start, "Memory", memory)
                End If
                If Not String.IsNullOrEmpty(ipAddress) Then
                    VELTADORUtility.SetAttributeValue(start, "IPAddress", ipAddress)
                End If
                If Not String.IsNullOrEmpty(stationNumber) Then
                    VELTADORUtility.SetAttributeValue(start, "StationNumber", stationNumber)
                End If
                ' Only positive ids are written; 0 or a negative id leaves CenterUserID absent.
                If centerUserId > 0 Then
                    VELTADORUtility.SetAttributeValue(start, "CenterUserID", centerUserId.ToString)
                End If

                VELTADORUtility.SetAttributeValue(start, "StartType", startType.ToString)
                If Not String.IsNullOrEmpty(validationGuid) Then
                    VELTADORUtility.SetAttributeValue(start, "ValidationGuid", validationGuid)
                End If
                ' Booleans are stored as 1 or 0 through Convert.ToInt32, with True giving 1.
                ' SetComplete and Complete are always present.
                VELTADORUtility.SetAttributeValue(start, "SetComplete", Convert.ToInt32(setCompleteFlag).ToString)
                VELTADORUtility.SetAttributeValue(start, "Complete", Convert.ToInt32(completeFlag).ToString)
                ' Comparing a Date with Nothing tests against the default DateTime value. So the
                ' default date means no container time was supplied, and the attribute is left
                ' out.
                If containerDateTime <> Nothing Then
                    VELTADORUtility.SetAttributeValue(start, "ContainerDateTime", XmlConvert.ToString(containerDateTime, System.Xml.XmlDateTimeSerializationMode.Utc))
                End If
                Dim containerVersion As String
                ' GetAttribute returns an empty string when Version is missing, so
                ' ContainerVersion is always written, possibly empty.
                containerVersion = resultXml.DocumentElement.GetAttribute("Version")
                VELTADORUtility.SetAttributeValue(start, "ContainerVersion", containerVersion)
                If Not String.IsNullOrEmpty(veltadorVersion) Then
                    VELTADORUtility.SetAttributeValue(start, "VELTADORVersion", veltadorVersion)
                End If
                If Not String.IsNullOrEmpty(agentString) Then
                    VELTADORUtility.SetAttributeValue(start, "AgentString", agentString)
                End If

                VELTADORUtility.SetAttributeValue(start, "StartErrorCode", startErrorCode.ToString)
                If Not String.IsNullOrEmpty(currentLocation) Then
                    VELTADORUtility.SetAttributeValue(start, "CurrentLocation", currentLocation)
                End If
                If Not String.IsNullOrEmpty(secureBrowserVersion) Then
                    VELTADORUtility.SetAttributeValue(start, "SecureBrowserVersion", secureBrowserVersion)
                End If
                If Not String.IsNullOrEmpty(secureBrowserIdentifier) Then
                    VELTADORUtility.SetAttributeValue(start, "SecureBrowserIdentifier", secureBrowserIdentifier)
                End If
                VELTADORUtility.SetAttributeValue(start, "ErrorLine", errorLine.ToString)
                If Not String.IsNullOrEmpty(errorUrl) Then
                    VELTADORUtility.SetAttributeValue(start, "ErrorUrl", errorUrl)
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    VELTADORUtility.SetAttributeValue(start, "ErrorMessage", errorMessage)
                End If
                If Not String.IsNullOrEmpty(startGuid) Then
                    VELTADORUtility.SetAttributeValue(start, "StartGuid", startGuid)
                End If

                ' Id fields use 0 as no value. A zero resultMethodId, startTypeId,
                ' lastModificationApplied, userId, localServerId, activeSessionId or formId leaves
                ' its attribute out; negative ids are still written.
                If resultMethodId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "ResultMethodId", resultMethodId.ToString)
                End If
                If Not String.IsNullOrEmpty(propertiesXml) Then
                    VELTADORUtility.SetAttributeValue(start, "PropertiesXml", propertiesXml)
                End If

                If Not String.IsNullOrEmpty(answers) Then
                    VELTADORUtility.SetAttributeValue(start, "Answers", answers)
                End If
                If Not String.IsNullOrEmpty(currentNumber) Then
                    VELTADORUtility.SetAttributeValue(start, "CurrentNumber", currentNumber)
                End If
                If Not String.IsNullOrEmpty(currentNavigate) Then
                    VELTADORUtility.SetAttributeValue(start, "CurrentNavigate", currentNavigate)
                End If

                If startTypeId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "StartTypeID", startTypeId.ToString)
                End If

                ' Add in virtual machine detection
                If Not String.IsNullOrEmpty(agentString) AndAlso agentString.IndexOf(" VM;", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' Reached when the agent string contains " VM;" in any letter case, with both
                    ' the leading space and the trailing semicolon required. An agent of the form
                    ' "(A; vm; B)" gives 1, while "xVM;" with no space gives 0. VirtualMachine is
                    ' always written, and the database branch sends no such flag.
                    VELTADORUtility.SetAttributeValue(start, "VirtualMachine", "1")
                Else
                    VELTADORUtility.SetAttributeValue(start, "VirtualMachine", "0")
                End If


                ' A negative minute count means unknown here and leaves MinutesRemaining out of
                ' the Start element; 0 is still written.
                If minutesRemaining >= 0 Then
                    VELTADORUtility.SetAttributeValue(start, "MinutesRemaining", minutesRemaining.ToString())
                End If

                If lastModificationApplied <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "LastModificationApplied", lastModificationApplied.ToString())
                End If

                If userId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "UserID", userId.ToString())
                End If

                If localServerId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "LocalServerId", localServerId.ToString())
                End If
                If activeSessionId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "ActiveSessionID", activeSessionId.ToString())
                End If
                ' Wireless, IsSecure and IsRemoteDesktopEnabled appear only as 1 when true and are
                ' absent when false. SetComplete and Complete differ: they always carry 1 or 0.
                If wireless Then
                    VELTADORUtility.SetAttributeValue(start, "Wireless", "1")
                End If

                ' Add in Secure flag
                If isSecure Then
                    VELTADORUtility.SetAttributeValue(start, "IsSecure", "1")
                End If

                ' Add flag for remote desktop enabled
                If isRemoteDesktopEnabled Then
                    VELTADORUtility.SetAttributeValue(start, "IsRemoteDesktopEnabled", "1")
                End If

                ' ErrorSeen follows the caller's flag only when a start error code is present.
                ' Example: startErrorCode 0 with errorSeen True stores 0, while startErrorCode 12
                ' with errorSeen True stores 1.
                If startErrorCode <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "ErrorSeen", Convert.ToInt32(errorSeen).ToString())
                Else
                    VELTADORUtility.SetAttributeValue(start, "ErrorSeen", "0")
                End If
                If Not String.IsNullOrEmpty(errorItems) Then
                    VELTADORUtility.SetAttributeValue(start, "ErrorItems", errorItems)
                End If

                If Not String.IsNullOrEmpty(errorLocation) Then
                    VELTADORUtility.SetAttributeValue(start, "ErrorLocation", errorLocation)
                End If

                If Not String.IsNullOrEmpty(mediaOverride) Then
                    VELTADORUtility.SetAttributeValue(start, "MediaOverride", mediaOverride)
                End If

                ' Add Country, Region, City, and Postal
                If Not String.IsNullOrEmpty(country) Then
                    VELTADORUtility.SetAttributeValue(start, "Country", country)
                End If
                If Not String.IsNullOrEmpty(region) Then
                    VELTADORUtility.SetAttributeValue(start, "Region", region)
                End If
                If Not String.IsNullOrEmpty(city) Then
                    VELTADORUtility.SetAttributeValue(start, "City", city)
                End If
                If Not String.IsNullOrEmpty(postal) Then
                    VELTADORUtility.SetAttributeValue(start, "Postal", postal)
                End If

                ' Add FormId
                If formId <> 0 Then
                    VELTADORUtility.SetAttributeValue(start, "FormId", formId.ToString())
                End If

                ' Add Container XML
                If Not containerXml Is Nothing Then
                    ' The container document is kept as its serialized markup inside an attribute
                    ' value. That markup is escaped whenever the document is serialized, so a
                    ' reader gets it back as a string to parse again.
                    Dim containerXmlString As String = containerXml.OuterXml

                    VELTADORUtility.SetAttributeValue(start, "ContainerXML", containerXmlString)
                End If

                ' New starts are appended after the existing ones, so document order matches the
                ' order in which starts were saved.
                document.DocumentElement.AppendChild(start)

                ' The whole starts document is rewritten on each call. Nothing reaches this file
                ' until this line, so an exception while building the Start element leaves the
                ' file as it was.
                VELTADORUtility.SaveSecureResultXmlFile(document, startsFile)

            Case IStorage.EnumStorageLocation.slDatabase
                ' In database mode, StartGuid and ReturnPage are written into Local before the
                ' result XML is serialized further down, so they travel inside @ResultXML. Moving
                ' these edits after GetResultXMLByteArray would drop them from what the database
                ' receives. An empty guid stores an empty attribute rather than removing it.
                If Not String.IsNullOrEmpty(startGuid) Then
                    VELTADORUtility.SetAttributeValue(veltadorLocal, "StartGuid", startGuid)
                Else
                    VELTADORUtility.SetAttributeValue(veltadorLocal, "StartGuid", "")
                End If

                ' ReturnPage is cleared first, so a page from an earlier start does not linger
                ' when this start is not a proxy browser response or no page can be built.
                VELTADORUtility.SetAttributeValue(veltadorLocal, "ReturnPage", "")
                ' Set the return page if this is a Proxy Browser response
                If resultMethodId = 5 Then
                    ' Needs a live HTTP request and is skipped when VELTADORUtility.IsRemoteServer
                    ' reports true, leaving ReturnPage empty.
                    If Not System.Web.HttpContext.Current Is Nothing Then
                        If Not VELTADORUtility.IsRemoteServer() Then
                            ' The base is taken from the current request's own URL. The code finds
                            ' the absolute path inside the full URI, moves to its end, then
                            ' searches back for the last slash, which drops the page name and any
                            ' query. Example: a URI ending in /app/Test/Start.aspx?x=1 keeps
                            ' everything up to /app/Test/ and appends
                            ' Hybrid/ReturnForScoring.aspx. If the path is not found, ReturnPage
                            ' stays empty.
                            Dim uriReferer As System.Uri = System.Web.HttpContext.Current.Request.Url
                            Dim absoluteUri As String = uriReferer.AbsoluteUri
                            Dim absolutePath As String = uriReferer.AbsolutePath
                            Dim returnPage As String = ""
                            Dim intIndex As Integer = absoluteUri.IndexOf(absolutePath)
                            If intIndex >= 0 Then
                                intIndex += absolutePath.Length
                                Dim intSlash As Integer = absoluteUri.LastIndexOf("/", intIndex)
                                returnPage = absoluteUri.Substring(0, intSlash + 1) + "Hybrid/ReturnForScoring.aspx"
                                VELTADORUtility.SetAttributeValue(veltadorLocal, "ReturnPage", returnPage)
                            End If
                        End If
                    End If
                End If

                'save the start information, stored locally in the VELTADOR_Start table
                params(0) = SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                ' The start number is sent as given, because the file branch's raise-to-count step
                ' does not run in database mode. VarChar sizes in this block are the value length,
                ' sometimes plus 1.
                params(1) = SqlHelper.MakeParam("@StartNumber", SqlDbType.VarChar, startNumber.ToString.Length + 1, startNumber)
                ' This is local server time, not UTC, unlike DateTimeUTC in the file branch.
                params(2) = SqlHelper.MakeParam("@DateTime", SqlDbType.DateTime, 8, Date.Now)
                ' For browser through station number, a Nothing string becomes an empty string of
                ' size 1, so the procedure never receives NULL for these. Most optional strings
                ' from the validation guid onward are sent as DBNull when empty or Nothing
                ' instead.
                If Not browser Is Nothing Then
                    params(3) = SqlHelper.MakeParam("@Browser", SqlDbType.VarChar, browser.Length + 1, browser)
                Else
                    params(3) = SqlHelper.MakeParam("@Browser", SqlDbType.VarChar, 1, "")
                End If
                If Not browserVersion Is Nothing Then
                    params(4) = SqlHelper.MakeParam("@BrowserVersion", SqlDbType.VarChar, browserVersion.Length + 1, browserVersion)
                Else
                    params(4) = SqlHelper.MakeParam("@BrowserVersion", SqlDbType.VarChar, 1, "")
                End If

                If Not operatingSystem Is Nothing Then
                    params(5) = SqlHelper.MakeParam("@OperatingSystem", SqlDbType.VarChar, operatingSystem.Length + 1, operatingSystem)
                Else
                    params(5) = SqlHelper.MakeParam("@OperatingSystem", SqlDbType.VarChar, 1, "")
                End If

                If Not videoResolution Is Nothing Then
                    params(6) = SqlHelper.MakeParam("@VideoResolution", SqlDbType.VarChar, videoResolution.Length + 1, videoResolution)
                Else
                    params(6) = SqlHelper.MakeParam("@VideoResolution", SqlDbType.VarChar, 1, "")
                End If
                params(7) = SqlHelper.MakeParam("@NumberColors", SqlDbType.Int, 4, numberColors)
                If Not language Is Nothing Then
                    params(8) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length + 1, language)
                Else
                    params(8) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, 1, "")
                End If
                If Not memory Is Nothing Then
                    params(9) = SqlHelper.MakeParam("@Memory", SqlDbType.VarChar, memory.Length + 1, memory)
                Else
                    params(9) = SqlHelper.MakeParam("@Memory", SqlDbType.VarChar, 1, "")
                End If

                If Not ipAddress Is Nothing Then
                    params(10) = SqlHelper.MakeParam("@IPAddress", SqlDbType.VarChar, ipAddress.Length + 1, ipAddress)
                Else
                    params(10) = SqlHelper.MakeParam("@IPAddress", SqlDbType.VarChar, 1, "")
                End If
                If Not stationNumber Is Nothing Then
                    params(11) = SqlHelper.MakeParam("@StationNumber", SqlDbType.VarChar, stationNumber.Length + 1, stationNumber)
                Else
                    params(11) = SqlHelper.MakeParam("@StationNumber", SqlDbType.VarChar, 1, "")
                End If
                params(12) = SqlHelper.MakeParam("@CenterUserID", SqlDbType.BigInt, 8, centerUserId)
                ' Serialization happens only after every Local edit in this call, including
                ' ValidationGuid, StartGuid and ReturnPage, so the stored result XML reflects
                ' them.
                bytes = VELTADORUtility.GetResultXMLByteArray(resultXml, CompressionMethod)

                ' The Image size is the compressed byte count. Item HTML uses the same compression
                ' method and is sent as NULL when empty.
                params(13) = SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, bytes.Length, bytes)
                Erase bytes
                If Not String.IsNullOrEmpty(itemHtml) Then
                    compressed = VELTADORUtility.CompressString(itemHtml, CompressionMethod)
                    params(14) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, compressed.Length, compressed)
                    Erase compressed
                Else
                    params(14) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, 0, DBNull.Value)
                End If
                params(15) = SqlHelper.MakeParam("@TestType", SqlDbType.Int, 4, startType)
                If Not String.IsNullOrEmpty(validationGuid) Then
                    params(16) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, validationGuid.Length + 1, validationGuid)
                Else
                    params(16) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                Dim containerVersion As String
                containerVersion = resultXml.DocumentElement.GetAttribute("Version")
                ' containerVersion is empty when the root has no Version attribute, which gives a
                ' size of 1.
                params(17) = SqlHelper.MakeParam("@Version", SqlDbType.VarChar, containerVersion.Length + 1, containerVersion)
                params(18) = SqlHelper.MakeParam("@SetComplete", SqlDbType.Bit, 1, setCompleteFlag)
                params(19) = SqlHelper.MakeParam("@Complete", SqlDbType.Bit, 1, completeFlag)
                ' The default Date value is sent as NULL, which corresponds to the file branch
                ' leaving the attribute out.
                If containerDateTime <> Nothing Then
                    params(20) = SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, containerDateTime)
                Else
                    params(20) = SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(veltadorVersion) Then
                    params(21) = SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, veltadorVersion.Length, veltadorVersion)
                Else
                    params(21) = SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(agentString) Then
                    params(22) = SqlHelper.MakeParam("@AgentString", SqlDbType.VarChar, agentString.Length, agentString)
                Else
                    params(22) = SqlHelper.MakeParam("@AgentString", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                params(23) = SqlHelper.MakeParam("@StartErrorCode", SqlDbType.Int, 4, startErrorCode)
                If Not String.IsNullOrEmpty(currentLocation) Then
                    params(24) = SqlHelper.MakeParam("@CurrentLocation", SqlDbType.VarChar, currentLocation.Length, currentLocation)
                Else
                    params(24) = SqlHelper.MakeParam("@CurrentLocation", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(secureBrowserVersion) Then
                    params(25) = SqlHelper.MakeParam("@SecureBrowserVersion", SqlDbType.VarChar, secureBrowserVersion.Length + 1, secureBrowserVersion)
                Else
                    params(25) = SqlHelper.MakeParam("@SecureBrowserVersion", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(secureBrowserIdentifier) Then
                    params(26) = SqlHelper.MakeParam("@SecureBrowserIdentifier", SqlDbType.VarChar, secureBrowserIdentifier.Length + 1, secureBrowserIdentifier)
                Else
                    params(26) = SqlHelper.MakeParam("@SecureBrowserIdentifier", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                params(27) = SqlHelper.MakeParam("@ErrorLine", SqlDbType.Int, 4, errorLine)
                If Not String.IsNullOrEmpty(errorUrl) Then
                    params(28) = SqlHelper.MakeParam("@ErrorUrl", SqlDbType.VarChar, errorUrl.Length + 1, errorUrl)
                Else
                    params(28) = SqlHelper.MakeParam("@ErrorUrl", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    params(29) = SqlHelper.MakeParam("@ErrorMsg", SqlDbType.VarChar, errorMessage.Length + 1, errorMessage)
                Else
                    params(29) = SqlHelper.MakeParam("@ErrorMsg", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(startGuid) Then
                    params(30) = SqlHelper.MakeParam("@StartGuid", SqlDbType.VarChar, startGuid.Length + 1, startGuid)
                Else
                    params(30) = SqlHelper.MakeParam("@StartGuid", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' The file branch's zero-means-absent rule holds here as SQL NULL, so zero ids
                ' become DBNull. MinutesRemaining becomes NULL only when it is negative.
                If resultMethodId <> 0 Then
                    params(31) = SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, resultMethodId)
                Else
                    params(31) = SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(propertiesXml) Then
                    params(32) = SqlHelper.MakeParam("@PropertiesXml", SqlDbType.VarChar, propertiesXml.Length + 1, propertiesXml)
                Else
                    params(32) = SqlHelper.MakeParam("@PropertiesXml", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(answers) Then
                    params(33) = SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, answers.Length, answers)
                Else
                    params(33) = SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not String.IsNullOrEmpty(currentNumber) Then
                    params(34) = SqlHelper.MakeParam("@CurrentNumber", SqlDbType.VarChar, currentNumber.Length, currentNumber)
                Else
                    ' Unlike its neighbours, an empty current number is sent as an empty string,
                    ' not as NULL.
                    params(34) = SqlHelper.MakeParam("@CurrentNumber", SqlDbType.VarChar, 0, "")
                End If
                If Not String.IsNullOrEmpty(currentNavigate) Then
                    params(35) = SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, currentNavigate.Length, currentNavigate)
                Else
                    params(35) = SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If startTypeId <> 0 Then
                    params(36) = SqlHelper.MakeParam("@StartTypeID", SqlDbType.BigInt, 8, startTypeId)
                Else
                    params(36) = SqlHelper.MakeParam("@StartTypeID", SqlDbType.BigInt, 8, DBNull.Value)
                End If

                If minutesRemaining >= 0 Then
                    params(37) = SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 4, minutesRemaining)
                Else
                    params(37) = SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 0, DBNull.Value)
                End If

                If lastModificationApplied = 0 Then
                    params(38) = SqlHelper.MakeParam("@LastModification", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(38) = SqlHelper.MakeParam("@LastModification", SqlDbType.BigInt, 8, lastModificationApplied)
                End If

                If userId = 0 Then
                    params(39) = SqlHelper.MakeParam("@UserID", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(39) = SqlHelper.MakeParam("@UserID", SqlDbType.BigInt, 8, userId)
                End If

                If localServerId = 0 Then
                    params(40) = SqlHelper.MakeParam("@VELTADORLocalServerId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(40) = SqlHelper.MakeParam("@VELTADORLocalServerId", SqlDbType.BigInt, 8, localServerId)
                End If

                params(41) = SqlHelper.MakeParam("@Wireless", SqlDbType.Bit, 1, wireless)
                ' This follows the same rule as the file branch: ErrorSeen is forced to 0 when
                ' there is no start error code.
                If startErrorCode = 0 Then
                    params(42) = SqlHelper.MakeParam("@ErrorSeen", SqlDbType.Bit, 1, 0)
                Else
                    params(42) = SqlHelper.MakeParam("@ErrorSeen", SqlDbType.Bit, 1, errorSeen)
                End If
                If Not String.IsNullOrEmpty(errorItems) Then
                    params(43) = SqlHelper.MakeParam("@ErrorItems", SqlDbType.VarChar, errorItems.Length, errorItems)
                Else
                    params(43) = SqlHelper.MakeParam("@ErrorItems", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(errorLocation) Then
                    params(44) = SqlHelper.MakeParam("@ErrorLocation", SqlDbType.VarChar, errorLocation.Length, errorLocation)
                Else
                    params(44) = SqlHelper.MakeParam("@ErrorLocation", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(mediaOverride) Then
                    Dim mediaOverrideTemp As String = mediaOverride
                    Try
                        Dim uriReferer As New System.Uri(mediaOverrideTemp)
                        Dim hostName As String = uriReferer.Host
                        If Not String.IsNullOrEmpty(hostName) Then
                            mediaOverrideTemp = hostName
                        End If
                    Catch
                        mediaOverrideTemp = mediaOverride
                    End Try

                    params(45) = SqlHelper.MakeParam("@MediaOverride", SqlDbType.VarChar, mediaOverrideTemp.Length, mediaOverrideTemp)
                Else
                    params(45) = SqlHelper.MakeParam("@MediaOverride", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(country) Then
                    params(46) = SqlHelper.MakeParam("@Country", SqlDbType.VarChar, country.Length, country)
                Else
                    params(46) = SqlHelper.MakeParam("@Country", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(region) Then
                    params(47) = SqlHelper.MakeParam("@Region", SqlDbType.VarChar, region.Length, region)
                Else
                    params(47) = SqlHelper.MakeParam("@Region", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(city) Then
                    params(48) = SqlHelper.MakeParam("@City", SqlDbType.VarChar, city.Length, city)
                Else
                    params(48) = SqlHelper.MakeParam("@City", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(postal) Then
                    params(49) = SqlHelper.MakeParam("@Postal", SqlDbType.VarChar, postal.Length, postal)
                Else
                    params(49) = SqlHelper.MakeParam("@Postal", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If formId = 0 Then
                    params(50) = SqlHelper.MakeParam("@FormId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(50) = SqlHelper.MakeParam("@FormId", SqlDbType.BigInt, 8, formId)
                End If

                ' The container document is sent as its serialized markup, sized to its character
                ' count.
                If Not containerXml Is Nothing Then
                    Dim containerXmlString As String = containerXml.OuterXml

                    params(51) = SqlHelper.MakeParam("@ContainerXML", SqlDbType.VarChar, containerXmlString.Length, containerXmlString)
                Else
                    params(51) = SqlHelper.MakeParam("@ContainerXML", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                ' Bit parameters take the Booleans directly. Wireless, IsSecure and
                ' IsRemoteDesktopEnabled are always sent here as 1 or 0, whereas the file branch
                ' writes them only when true.
                params(52) = SqlHelper.MakeParam("@IsSecure", SqlDbType.Bit, 1, isSecure)
                params(53) = SqlHelper.MakeParam("@IsRemoteDesktopEnabled", SqlDbType.Bit, 1, isRemoteDesktopEnabled)

                If activeSessionId = 0 Then
                    params(54) = SqlHelper.MakeParam("@ActiveSessionId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(54) = SqlHelper.MakeParam("@ActiveSessionId", SqlDbType.BigInt, 8, activeSessionId)
                End If

                ' The same ResultsLocation that names a folder in file mode is the first argument
                ' to SqlHelper here. The call runs only after all 55 slots are set, and its return
                ' value is not read.
                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, _
                    "dbo.VELTADOR_Start_SaveStart_11", params)
        End Select

    End Sub

End Class
