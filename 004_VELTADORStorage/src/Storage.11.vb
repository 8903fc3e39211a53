' Persists and retrieves test-result data for one Storage object, taking either a file path or a
' SQL Server stored-procedure path depending on ResultsType, with ResultsLocation serving as a
' folder prefix in file mode and as the connection string in database mode. File mode names each
' result's files by concatenating ResultsLocation, ResultsPrefix, the result id and an extension
' (.result, .dyntest, .dynreport, .background), so the methods that write and delete those files
' must agree on that scheme. CompleteResult stamps counters, timing and validation attributes into
' the result's Local element before saving or compressing it. SaveBackgroundData writes interim
' data that RemoveBackgroundSave later discards, and CheckStatus reads status back only from the
' database. The adaptive-testing methods always go to the database through ResultsLocation,
' whatever ResultsType is.
Imports VELTADOR.Storage.Tracking
Imports System.Xml
Imports System
Imports System.Reflection
Imports BRIDATOR.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports System.IO


Partial Public Class Storage
    Inherits IStorage

#Region "Archive Data"

    ''' <summary>
    ''' Used for archiving results from the database.  If the result is recreated (pulled back into the system) 
    ''' then the register table is updated.  If the result is purged the reregister block is replaced with a
    ''' synopsis of the result.
    ''' </summary>
    ''' <param name="resultId">The result to archive</param>
    ''' <param name="userId">The user archiving (for auditing via register)</param>
    ''' <param name="reason">The reason for purging/recreate</param>
    ''' <param name="deleteResult">True is the result is to be purged</param>
    Public Overrides Function ArchiveResult(ByVal resultId As Long, ByVal userId As Long,
     ByVal reason As String, ByVal deleteResult As Boolean) As Boolean
        ' Stays False for any ResultsType other than the two handled below, so the caller only
        ' sees True when the database call returned without throwing or when in file mode.
        Dim succeeded As Boolean
        Dim params(4) As SqlParameter
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slDatabase
                params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                ' A zero user id is sent as NULL instead of 0, so the register audit records no
                ' user rather than user 0.
                If userId <> 0 Then
                    params(1) = SqlHelper.MakeParam("@UserID", SqlDbType.BigInt, 8, userId)
                Else
                    params(1) = SqlHelper.MakeParam("@UserID", SqlDbType.BigInt, 0, DBNull.Value)
                End If
                If Not [String].IsNullOrEmpty(reason) Then
                    ' The declared size is one more than the text length; an empty or null reason
                    ' is sent as NULL below.
                    params(2) = SqlHelper.MakeParam("@Reason", SqlDbType.VarChar, reason.Length + 1, reason)
                Else
                    params(2) = SqlHelper.MakeParam("@Reason", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                params(3) = SqlHelper.MakeParam("@DeleteResult ", SqlDbType.Bit, 1, deleteResult)
                ' Made with no value; nothing in this method reads it back after the call.
                params(4) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
                ' Any exception from the stored procedure propagates to the caller, so succeeded
                ' is only set True after a call that did not throw.
                SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure,
                 "dbo.ArchiveResult", params)
                succeeded = True
            Case IStorage.EnumStorageLocation.slFiles
                'File based system does not archive
                'Set succeeded to true so client code will react as appropriate
                succeeded = True
        End Select
        Return succeeded
    End Function

#End Region

#Region "Save Implementation"

    ''' <summary>
    ''' Spawns a new thread to save the custom answers
    ''' </summary>
    ''' <param name="resultId">The resultId of the result owning the answers</param>
    ''' <param name="customAnswerXml">The xml block containing the answers (in standard save format)</param>
    Public Overrides Function SaveCustomAnswers(ByVal resultId As Long, ByVal customAnswerXml As String) As Boolean
        ' Copies every resource and result setting of this instance into a separate
        ' ThreadedStorage object, so the save works from its own copy of the settings and the
        ' target result id and XML.
        Dim storage As New ThreadedStorage()
        storage.ResourceLocation = ResourcesLocation
        storage.ResourcePrefix = ResourcesPrefix
        storage.ResourceType = ResourcesType
        storage.ResultLocation = ResultsLocation
        storage.ResultPrefix = ResultsPrefix
        storage.ResultType = ResultsType
        storage.ResultID = resultId
        storage.XML = customAnswerXml
        Try
            ' Any exception raised while handing the work to ThreadedStorage is swallowed and
            ' reported as False; True only means the hand-off itself did not throw.
            ThreadedStorage.SaveCustomAnswers(storage)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Spawns a new thread to complete the manual items
    ''' </summary>
    ''' <param name="resultId">The resultId of the result owning the manual items</param>
    ''' <param name="manualItemXml">The xml block containing the manual item data ready for database save</param>
    Public Overrides Function CompleteManualItems(ByVal resultId As Long, ByVal manualItemXml As String) As Boolean
        ' Builds the same ThreadedStorage settings as SaveCustomAnswers, with the manual-item XML
        ' in place of the custom answers.
        Dim storage As New ThreadedStorage()
        storage.ResourceLocation = ResourcesLocation
        storage.ResourcePrefix = ResourcesPrefix
        storage.ResourceType = ResourcesType
        storage.ResultLocation = ResultsLocation
        storage.ResultPrefix = ResultsPrefix
        storage.ResultType = ResultsType
        storage.ResultID = resultId
        storage.XML = manualItemXml
        ' Unlike SaveCustomAnswers there is no Try here, so an exception from this call reaches
        ' the caller instead of becoming a False return.
        ThreadedStorage.CompleteManualItems(storage)
        Return True
    End Function

    ''' Description: Sets the status of the result
    Public Overrides Function CompleteResult(ByVal resultId As Long, ByVal resultXml As XmlDocument, _
     ByVal setInactiveFlag As Boolean, ByVal validationGuid As String, ByVal forceClose As Boolean, _
     ByVal navigateTo As String, ByVal currentNavigate As String, ByVal currentAnswered As Boolean, _
     ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), ByVal answers As String, _
     ByVal navigationTime As Long, ByVal numSecondsQuestion As Long, ByVal numSecondsTest As Long, _
     ByVal setTrueEndOfTest As Boolean, ByVal SaveRawAndPercent As Boolean, ByVal rawScore As Decimal, _
     ByVal percentScore As Decimal, ByVal externalScoring As Boolean, ByVal irregularityId As Short, ByVal numQuestions As Integer, _
     ByVal numComplete As Integer, ByVal numQuestionsVisited As Integer) As Boolean

        ' Stays False if ResultsType is neither files nor database.
        Dim succeeded As Boolean
        Dim resultCounter As XmlElement
        Dim compressedXML As Byte()

        'ResultXML may get passed in as a blank string if background saving. That's OK, we'll let SaveBackgroundData update the record.
        'Don't set the Active flag if background saving. That's only done when we can assure the client it can refresh during announcements.
        ' A blank document (no root) gets a Local element of its own that is stored nowhere.
        resultCounter = If(resultXml.DocumentElement Is Nothing, resultXml.CreateElement("Local"), DirectCast(resultXml.DocumentElement.SelectSingleNode("Local"), XmlElement))
        ' A document with a root but no Local element gets one appended, so the attributes set
        ' below are saved with the result in both storage modes.
        If resultCounter Is Nothing Then
            resultCounter = resultXml.CreateElement("Local")
            resultXml.DocumentElement.AppendChild(resultCounter)
        End If
        'Leave the old GUID in place for a while.
        VELTADORUtility.SetAttributeValue(resultCounter, "LastValidationGuid", VELTADORUtility.GetAttributeValue(resultCounter, "ValidationGuid", ""))
        ' An empty or missing validationGuid clears the stored attribute to an empty string rather
        ' than keeping the old one.
        If Not [String].IsNullOrEmpty(validationGuid) Then
            VELTADORUtility.SetAttributeValue(resultCounter, "ValidationGuid", validationGuid)
        Else
            VELTADORUtility.SetAttributeValue(resultCounter, "ValidationGuid", "")
        End If

        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                'ResultXML and ValidationGuid are automatically handled.
                If (setInactiveFlag) Then
                    VELTADORUtility.SetAttributeValue(resultCounter, "Active", Convert.ToString(Convert.ToInt32(False)))
                End If
                ' A missing SaveCounter is read as 1, so the first save writes 2; a stored 5
                ' becomes 6.
                Dim saveCounter As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultCounter, "SaveCounter", "1"))
                VELTADORUtility.SetAttributeValue(resultCounter, "SaveCounter", (saveCounter + 1).ToString())
                VELTADORUtility.SetAttributeValue(resultCounter, "NumQuestions", Convert.ToString(numQuestions))
                VELTADORUtility.SetAttributeValue(resultCounter, "NumCompleted", Convert.ToString(numComplete))
                VELTADORUtility.SetAttributeValue(resultCounter, "NumVisited", Convert.ToString(numQuestionsVisited))
                'Here's where the time INCREASES, rather than being a total value. 
                'When background saving, CompleteResult only gets some of the "time since".
                VELTADORUtility.SetAttributeValue(resultCounter, "NumSeconds", Convert.ToString(Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultCounter, "NumSeconds", "0")) + numSecondsQuestion))
                'The same is true for total test time (used to be computed from the UTCO vs the current time)
                VELTADORUtility.SetAttributeValue(resultCounter, "NumSecondsTest", Convert.ToString(Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultCounter, "NumSecondsTest", "0")) + numSecondsTest))
                'Here's where the time REPLACES the saved value in the Local node.
                VELTADORUtility.SetAttributeValue(resultCounter, "NavigationTime", Convert.ToString(Convert.ToInt64(navigationTime)))
                ' UpdateDateModified, SCS and Completed are all written as 1, the Int32 form of
                ' True, while Active above is written as 0 when setInactiveFlag is set.
                VELTADORUtility.SetAttributeValue(resultCounter, "UpdateDateModified", Convert.ToString(Convert.ToInt32(True)))
                ' The modification time is written in XML UTC form so it reads back the same
                ' regardless of the server's time zone.
                VELTADORUtility.SetAttributeValue(resultCounter, "TestModify", Xml.XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))
                VELTADORUtility.SetAttributeValue(resultCounter, "SCS", Convert.ToString(Convert.ToInt32(True)))
                VELTADORUtility.SetAttributeValue(resultCounter, "Completed", Convert.ToString(Convert.ToInt32(True)))
                ' Scores are only written when SaveRawAndPercent is True; otherwise SaveRawPercent
                ' is 0 and any RawScore or PercentScore already on the element is left unchanged.
                If SaveRawAndPercent = True Then
                    VELTADORUtility.SetAttributeValue(resultCounter, "SaveRawPercent", "1")
                    VELTADORUtility.SetAttributeValue(resultCounter, "RawScore", Convert.ToString(rawScore))
                    VELTADORUtility.SetAttributeValue(resultCounter, "PercentScore", Convert.ToString(percentScore))
                Else
                    VELTADORUtility.SetAttributeValue(resultCounter, "SaveRawPercent", "0")
                End If

                ' The path is plain concatenation, so ResultsLocation must already end with a
                ' separator. Example: "Results\", "R" and 42 give "Results\R42.result". A blank
                ' document leaves the result file as it is.
                If resultXml.DocumentElement IsNot Nothing Then VELTADORUtility.SaveSecureResultXmlFile(resultXml, ResultsLocation & ResultsPrefix & resultId.ToString & ".result")
                ' The dynamic test and dynamic report are saved next to the result file with the
                ' same name stem, and are only written when supplied.
                If (Not (dynamicTestXml) Is Nothing) Then
                    VELTADORUtility.SaveSecureResultXmlFile(dynamicTestXml, ResultsLocation & ResultsPrefix & resultId.ToString & ".dyntest")
                End If
                If dynamicReportData IsNot Nothing Then
                    VELTADORUtility.SaveSecureBinaryFile(dynamicReportData, ResultsLocation & ResultsPrefix & resultId.ToString & ".dynreport")
                End If

                ' Reaching here means all the file writes returned without throwing.
                succeeded = True

            Case IStorage.EnumStorageLocation.slDatabase

                ' Holds indexes 0 to 24; when rescoring, the array is replaced by one with an
                ' extra slot 25 for @RescoreResultID, which is filled just before the rescore
                ' procedure is called.
                Dim params(24) As SqlParameter
                Dim utc As New Nullable(Of Int32)
                If RescoreResultID > 0 Then
                    params = New SqlParameter(25) {}
                End If
                utc = Nothing
                Dim ut As String = String.Empty
                'Format with UTC dates
                ut = VELTADORUtility.GetAttributeValue(resultXml.DocumentElement, "UTCO", "")
                If Not String.IsNullOrEmpty(ut) AndAlso VELTADORUtility.IsStringNumeric(ut) Then
                    utc = Convert.ToInt32(ut)
                End If
                ' Compression happens after the Local element was updated above, so the stored
                ' bytes include the new ValidationGuid and LastValidationGuid.
                If resultXml.DocumentElement IsNot Nothing Then compressedXML = VELTADORUtility.GetResultXMLByteArray(resultXml, Me.CompressionMethod)

                params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                ' When setInactiveFlag is False, @Active is NULL rather than 1.
                If setInactiveFlag Then
                    params(1) = SqlHelper.MakeParam("@Active", SqlDbType.Bit, 1, 0)
                Else
                    params(1) = SqlHelper.MakeParam("@Active", SqlDbType.Bit, 0, DBNull.Value)
                End If
                Dim s As String
                ' The UIRF attribute on the root sets @UseInReportsFlag when it is numeric; a
                ' missing or non-numeric value defaults the flag to 1.
                If resultXml IsNot Nothing AndAlso resultXml.DocumentElement IsNot Nothing AndAlso resultXml.DocumentElement.GetAttributeNode("UIRF") IsNot Nothing Then
                    s = resultXml.DocumentElement.GetAttribute("UIRF")
                    If VELTADORUtility.IsStringNumeric(s) Then
                        params(2) = SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, Convert.ToInt16(s))
                    Else
                        params(2) = SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, 1)
                    End If
                Else
                    params(2) = SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, 1)
                End If
                ' A blank document sends @ResultXML as NULL.
                If compressedXML Is Nothing Then
                    params(3) = SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, 0, DBNull.Value)
                Else
                    params(3) = SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, compressedXML.Length, compressedXML)
                End If
                ' The buffer is cleared so the variable can be reused for the dynamic test XML
                ' below.
                compressedXML = Nothing
                If Not [String].IsNullOrEmpty(validationGuid) Then
                    ' As with the reason in ArchiveResult, the size is one more than the text
                    ' length; navigateTo and currentNavigate below use the exact length.
                    params(4) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, validationGuid.Length + 1, validationGuid)
                Else
                    params(4) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                params(5) = SqlHelper.MakeParam("@AutoClose", SqlDbType.Bit, 1, forceClose)
                If Not utc.HasValue Then
                    params(6) = SqlHelper.MakeParam("@CompleteDateOffset", SqlDbType.Int, 0, DBNull.Value)
                Else
                    params(6) = SqlHelper.MakeParam("@CompleteDateOffset", SqlDbType.Int, 4, utc)
                End If
                If Not [String].IsNullOrEmpty(navigateTo) Then
                    params(7) = SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, navigateTo.Length, navigateTo)
                Else
                    params(7) = SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                If Not [String].IsNullOrEmpty(currentNavigate) Then
                    params(8) = SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, currentNavigate.Length, currentNavigate)
                Else
                    params(8) = SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                params(9) = SqlHelper.MakeParam("@CurrentAnswered", SqlDbType.Bit, 1, currentAnswered)
                If dynamicTestXml Is Nothing Then
                    params(10) = SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    ' The dynamic test is compressed with the same CompressionMethod as the result
                    ' XML, then the buffer is cleared again.
                    compressedXML = VELTADORUtility.GetResultXMLByteArray(dynamicTestXml, Me.CompressionMethod)
                    params(10) = SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, compressedXML.Length, compressedXML)
                    compressedXML = Nothing
                End If
                If dynamicReportData Is Nothing Then
                    params(11) = SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    params(11) = SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, dynamicReportData.Length, dynamicReportData)
                End If
                ' Only Nothing is sent as NULL here; an empty answers string is passed as an empty
                ' value.
                If answers Is Nothing Then
                    params(12) = SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, 0, DBNull.Value)
                Else
                    params(12) = SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, answers.Length, answers)
                End If
                ' Zero is treated as no navigation time and sent as NULL, so a real time of 0
                ' cannot be stored.
                If navigationTime = 0 Then
                    params(13) = SqlHelper.MakeParam("@NavigationTime", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    params(13) = SqlHelper.MakeParam("@NavigationTime", SqlDbType.BigInt, 8, navigationTime)
                End If
                ' Unlike file mode, the question and test seconds are sent as given, leaving any
                ' accumulation to the stored procedure.
                params(14) = SqlHelper.MakeParam("@NumSecondsQuestion", SqlDbType.BigInt, 8, numSecondsQuestion)
                params(15) = SqlHelper.MakeParam("@NumSecondsTest", SqlDbType.BigInt, 8, numSecondsTest)
                ' The UIRI attribute on the root sets @UseInReportIssues when it is numeric; a
                ' missing or non-numeric value sends 0.
                If resultXml IsNot Nothing AndAlso resultXml.DocumentElement IsNot Nothing AndAlso resultXml.DocumentElement.GetAttributeNode("UIRI") IsNot Nothing Then
                    s = resultXml.DocumentElement.GetAttribute("UIRI")
                    If VELTADORUtility.IsStringNumeric(s) Then
                        params(16) = SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, Convert.ToInt16(s))
                    Else
                        params(16) = SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, 0)
                    End If
                Else
                    params(16) = SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, 0)
                End If

                'pass through the boolean as sent from the spawning routine.
                params(17) = SqlHelper.MakeParam("@SaveEndOfTestUTC", SqlDbType.Bit, 8, setTrueEndOfTest)

                ' For decimal 'null' support
                '      This allows 0 as a valid value which seems correct for raw/percentage value
                ' Raw Score
                params(18) = New SqlParameter
                With params(18)
                    .ParameterName = "@RawScore"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 10
                    .Direction = ParameterDirection.Input
                    If SaveRawAndPercent = True Then
                        .Value = rawScore
                    Else
                        .Value = DBNull.Value
                    End If
                End With
                ' Percent Score
                params(19) = New SqlParameter
                With params(19)
                    .ParameterName = "@PercentScore"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 10
                    .Direction = ParameterDirection.Input
                    If SaveRawAndPercent = True Then
                        .Value = percentScore
                    Else
                        .Value = DBNull.Value
                    End If
                End With

                params(20) = SqlHelper.MakeParam("@ExternalScoring", SqlDbType.Bit, 1, externalScoring)
                ' An irregularity id of 0 means none and is sent as NULL.
                If (irregularityId <> 0) Then
                    params(21) = SqlHelper.MakeParam("@VELTADORIrregularityID", SqlDbType.SmallInt, 2, irregularityId)
                Else
                    params(21) = SqlHelper.MakeParam("@VELTADORIrregularityID", SqlDbType.SmallInt, 0, DBNull.Value)
                End If
                params(22) = SqlHelper.MakeParam("@NumQuestions", SqlDbType.Int, 4, numQuestions)
                params(23) = SqlHelper.MakeParam("@NumComplete", SqlDbType.Int, 4, numComplete)
                params(24) = SqlHelper.MakeParam("@NumQuestionsVisited", SqlDbType.Int, 4, numQuestionsVisited)
                ' A positive RescoreResultID on this instance switches to the rescore procedure
                ' and appends it as the 26th parameter.
                If RescoreResultID <= 0 Then
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_Complete_10", params)
                Else
                    params(25) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, RescoreResultID)
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_Complete_06", params)
                End If
                ' Reaching here means the stored procedure returned without throwing.
                succeeded = True
        End Select

        Return succeeded

    End Function

    ''' Performs a background save to the database
    Public Overrides Function SaveBackgroundData(ByVal resultId As Long, ByVal validationGuid As String, ByVal saveCounter As Integer, ByVal backgroundSaveXml As String, ByVal checkSessionStatus As Boolean, ByVal currentAnswered As Boolean, ByVal updateXml As String) As String

        ' "0" is the result whenever no status row is read, including file mode and calls that do
        ' not check the session status.
        Dim retValue As [String] = "0"
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                Dim saveDoc As New XmlDocument()
                ' The incoming XML must parse; LoadXml throws on empty or malformed input in file
                ' mode.
                saveDoc.LoadXml(backgroundSaveXml)
                ' The result id, validation guid and save counter are stamped on the root so the
                ' background file carries them along with its data.
                VELTADORUtility.SetAttributeValue(saveDoc.DocumentElement, "ResultID", resultId.ToString())
                VELTADORUtility.SetAttributeValue(saveDoc.DocumentElement, "ValidationGuid", validationGuid)
                VELTADORUtility.SetAttributeValue(saveDoc.DocumentElement, "SaveCounter", saveCounter.ToString())
                'Save the doc
                VELTADORUtility.SaveSecureResultXmlFile(saveDoc, ResultsLocation & ResultsPrefix & resultId.ToString & ".background")

            Case IStorage.EnumStorageLocation.slDatabase
                Dim params(6) As SqlParameter
                ' An empty or missing background XML skips the database entirely and returns "0".
                If backgroundSaveXml IsNot Nothing AndAlso backgroundSaveXml.Length > 0 Then

                    params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                    If Not [String].IsNullOrEmpty(validationGuid) Then
                        ' The validation guid must be in a form Guid accepts, otherwise the
                        ' constructor throws before any database call.
                        params(1) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 16, New Guid(validationGuid))
                    Else
                        params(1) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 0, DBNull.Value)
                    End If
                    params(2) = SqlHelper.MakeParam("@SaveCounter", SqlDbType.VarChar, 4, saveCounter)
                    params(3) = SqlHelper.MakeParam("@BackgroundSaveXml", SqlDbType.NText, backgroundSaveXml.Length + 1, backgroundSaveXml)
                    params(4) = SqlHelper.MakeParam("@CheckSessionStatus", SqlDbType.Bit, 1, checkSessionStatus)
                    params(5) = SqlHelper.MakeParam("@CurrentAnswered", SqlDbType.Bit, 1, currentAnswered)
                    params(6) = SqlHelper.MakeParam("@UpdateXml", SqlDbType.Xml, updateXml.Length, updateXml)
                    ' The same procedure is used either way; only when checkSessionStatus is True
                    ' is its first result set read, and the first column of its first row becomes
                    ' the return value.
                    If Not checkSessionStatus Then
                        SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveBackgroundData_01", params)
                    Else
                        Dim ds As DataSet = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveBackgroundData_01", params)
                        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                            retValue = Convert.ToString(ds.Tables(0).Rows(0)(0))
                        End If
                    End If
                End If
                Return retValue
        End Select

        Return retValue

    End Function

#End Region

#Region "Adaptive Testing"
    Public Overrides Function CheckStatus(ByVal resultId As Long) As String
        ' In file mode, or when the procedure returns no row, the status is always "0".
        If Me.ResultsType = IStorage.EnumStorageLocation.slDatabase Then
            Dim params(0) As SqlParameter

            params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
            Dim ds As DataSet = SqlHelper.ExecuteDataset _
                 (Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_CheckStatus_01", params)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' Returns the first column of the first row as a string, the same shape
                ' SaveBackgroundData returns when it checks session status.
                Return Convert.ToString(ds.Tables(0).Rows(0)(0))
            End If
        End If
        Return ("0")

    End Function

    Public Overrides Sub RemoveBackgroundSave(ByVal resultId As Long)
        Dim params(0) As SqlParameter
        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                ' Removes the .background file named the same way SaveBackgroundData builds it, so
                ' the two methods must share the location, prefix and extension.
                VELTADORUtility.DeleteSecureResultXmlFile(ResultsLocation & ResultsPrefix & resultId.ToString & ".background")

            Case IStorage.EnumStorageLocation.slDatabase
                ' The database path needs only the result id; any other ResultsType does nothing.
                params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, _
                  "dbo.VELTADOR51_0_RemoveBackgroundSave", params)


        End Select

    End Sub

    ''' <summary>
    ''' Presently Only Dataset Version
    ''' </summary>
    Public Overrides Function GetAdaptiveData(ByVal formId As Int64, ByVal language As String, ByVal version As Integer) As DataSet

        ' Runs against ResultsLocation as a connection string regardless of ResultsType, as do the
        ' other adaptive methods below.
        Dim params(2) As SqlParameter
        params(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
        params(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)
        params(2) = SqlHelper.MakeParam("@Version", SqlDbType.Int, 4, version)

        Return SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetData_03", params)

    End Function

    Public Overrides Function GetAdaptiveExamData(ByVal formId As Int64, ByVal language As String, ByVal version As Integer) As DataSet

        Dim params(2) As SqlParameter
        params(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
        params(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)
        params(2) = SqlHelper.MakeParam("@Version", SqlDbType.Int, 4, version)

        Return SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetExamData_02", params)

    End Function


    Public Overrides Function GetAdaptiveStrengthsAndWeaknesses(ByVal itemXml As String) As DataSet
        Dim params(0) As SqlParameter
        ' Sent as NVarChar here, while UpdateAdaptiveItems and SaveExamineeItems send their item
        ' XML as VarChar.
        params(0) = SqlHelper.MakeParam("@ItemXml", SqlDbType.NVarChar, itemXml.Length, itemXml)
        Return SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR60_0_GetStrengthsAndWeaknesses", params)
    End Function

    Public Overrides Sub UpdateAdaptiveItems(ByVal itemXml As String)
        Dim params(0) As SqlParameter
        params(0) = SqlHelper.MakeParam("@ItemXML", SqlDbType.VarChar, itemXml.Length, itemXml)
        SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_UpdateAdaptiveItems_01", params)
    End Sub

    Public Overrides Sub UpdateAdaptiveForm(ByVal formId As Long, ByVal language As String, ByVal version As Integer,
                                            ByVal formXml As String,
                                            ByVal reportData As Byte())
        Dim params(4) As SqlParameter
        params(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
        params(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)
        params(2) = SqlHelper.MakeParam("@Version", SqlDbType.Int, 4, version)
        params(3) = SqlHelper.MakeParam("@FormXML", SqlDbType.VarChar, formXml.Length, formXml)
        ' A null or zero-length report array is sent as NULL, so an empty report cannot be stored
        ' as an empty value.
        If reportData Is Nothing OrElse reportData.Length = 0 Then
            params(4) = SqlHelper.MakeParam("@ReportData", SqlDbType.VarBinary, 0, DBNull.Value)
        Else
            params(4) = SqlHelper.MakeParam("@ReportData", SqlDbType.VarBinary, reportData.Length, reportData)
        End If

        SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR44_0_UpdateAdaptiveForm", params)

    End Sub


    ''' <summary>
    ''' Reads the candidate's history for this form through the adaptive history procedure and
    ''' returns it unchanged as a DataSet.
    ''' </summary>
    Public Overrides Function GetCandidateEnemies(ByVal candidateId As Long, ByVal formId As Long) As DataSet

        Dim params(1) As SqlParameter
        params(0) = SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, candidateId)
        params(1) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)

        Return SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetCandidateHistory_01", params)

    End Function

    Public Overrides Sub SaveExamineeItems(ByVal resultId As Long, ByVal itemXml As String)

        Dim params(1) As SqlParameter
        params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
        params(1) = SqlHelper.MakeParam("@itemXML", SqlDbType.VarChar, itemXml.Length, itemXml)

        SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, _
            "dbo.VELTADOR_Adaptive_SaveExamineeItems_01", params)

    End Sub

#End Region


    ''' <summary>
    ''' Returns the result's start guid in upper case, or an empty string when the database row
    ''' holds NULL.
    ''' </summary>
    Public Overrides Function GetStartGuid(ByVal resultId As Long) As String

        Dim retValue As String = ""
        Dim newGuid As Guid

        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ' The .result file must exist and have a Local element under its root; the file
                ' path uses the same naming as CompleteResult.
                Dim resultCounter As XmlElement = CType(VELTADORUtility.GetSecureResultXmlFile(ResultsLocation & ResultsPrefix & resultId.ToString & ".result").DocumentElement.SelectSingleNode("Local"), XmlElement)
                newGuid = New Guid()
                ' When the Local element has no StartGuid attribute, the default Guid built on the
                ' line before is returned in upper case.
                newGuid = New Guid(VELTADORUtility.GetAttributeValue(resultCounter, "StartGuid", newGuid.ToString))
                retValue = newGuid.ToString.ToUpperInvariant
            Case IStorage.EnumStorageLocation.slDatabase

                Dim strConn As String = Me.ResultsLocation

                ' Both the connection and the command are disposed when the block ends, even when
                ' one of the exceptions below is thrown.
                Using sqlConn As New SqlConnection(strConn), selectCommand As New SqlCommand
                    ' PrepareCommand attaches the connection, the procedure name and the single
                    ' @resultId parameter to the command before it is executed.
                    SqlHelper.PrepareCommand(selectCommand, sqlConn, Nothing, _
                        CommandType.StoredProcedure, "dbo.VELTADOR46_0_GetStartGuid", _
                        New SqlParameter() {SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)})
                    Using reader As SqlDataReader = selectCommand.ExecuteReader
                        If reader IsNot Nothing Then
                            ' A missing row is an error here, unlike a NULL StartGuid, which gives
                            ' an empty string.
                            If reader.HasRows AndAlso reader.Read Then
                                ' The column is looked up by the name StartGuid, so the
                                ' procedure's result set must contain a column of that name.
                                Dim ordinal As Int32 = reader.GetOrdinal("StartGuid")
                                If Not reader.IsDBNull(ordinal) Then
                                    newGuid = reader.GetGuid(ordinal)
                                    retValue = newGuid.ToString.ToUpperInvariant
                                Else
                                    retValue = ""
                                End If
                            Else
                                Throw New Exception("resultId: " + resultId.ToString() + " Storage.GetStartGuid - No result record exists from VELTADOR46_0_GetStartGuid.")
                            End If
                        Else
                            Throw New Exception("resultId: " + resultId.ToString() + " Storage.GetStartGuid - No data returned from VELTADOR46_0_GetStartGuid.")
                        End If
                    End Using
                End Using
        End Select

        ' Stays empty for any ResultsType other than files or database.
        Return retValue

    End Function

    ''' <summary>
    ''' Deletes each listed path, with the extension appended when one is given; for example "R42"
    ''' with ".background" deletes "R42.background".
    ''' </summary>
    Private Shared Function deleteFiles(ByVal sourceFiles As [String](), ByVal [extension] As String) As Boolean
        Dim succeeded As Boolean = True
        Dim sourceFile As String = Nothing

        If Not sourceFiles Is Nothing Then
            For i As Int32 = 0 To sourceFiles.Length - 1
                ' A null or empty extension uses each path as given.
                If [String].IsNullOrEmpty([extension]) Then
                    sourceFile = sourceFiles(i)
                Else
                    sourceFile = sourceFiles(i) & [extension]
                End If
                Try
                    ' Paths that do not exist are skipped without affecting the result.
                    If File.Exists(sourceFile) Then
                        File.Delete(sourceFile)
                    End If
                Catch ex As Exception
                    'No exceptions thrown, if the Archive routine has been completed, all good.
                    'This could happen if multiple sweeps of the folders hit the same result.
                    succeeded = False
                End Try

            Next
        End If
        ' True when every delete that was tried succeeded or the list was Nothing; one failure
        ' makes it False, but the loop still goes on to the remaining paths.
        Return succeeded
    End Function

End Class
