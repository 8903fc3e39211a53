Imports System.Xml
Imports System.Web
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Web.Caching
Imports BRIDATOR.Data.TypeInfo
Imports Newtonsoft.Json




Partial Public Class Storage
  Inherits IStorage

#Region "CreateResultRecord"

  ''' <summary>
  ''' Creates a result record and returns its ID.
  ''' </summary>
  ''' <param name="candidateId">ID of the candidate taking the test, or null.</param>
  ''' <param name="language">Culture for the test (2 uppercase chars, 1 underscore, 2 uppercase chars, e.g., "EN_US".</param>
  ''' <param name="formId">ID of the test being taken.</param>
  ''' <param name="registrationId">ID of the reg for the test, or null.</param>
  ''' <param name="registrationTestId">ID of the preg test for the test, or null.</param>
  ''' <param name="appointmentId">ID of the appt for the test, or null.</param>
  ''' <param name="centerUserId">ID of the center user who scheduled the test, or null.</param>
  ''' <param name="demoResult">Is this a demo/practice result?</param>
  ''' <param name="scoreReport">Is this result score report</param>
  ''' <param name="deliveryOptionsXml">XML of the test's delivery options.</param>
  ''' <param name="resultXml">The XML to be stored.</param>
  ''' <param name="orderProductId">ID of the order product, or null.</param>
  ''' <param name="custom">Is this a custom test?</param>
  ''' <param name="ValidationGuid">GUID used to look up test answers on the Ceres App Server.</param>
  ''' <param name="institutionId">If not null, restricts results availability to supervisors at this institution.</param>
  ''' <param name="options">Bitwise options bestowed by a supervisor at the time a registration is ordered.</param>
  ''' <param name="testOverrides">TestTakingOptions enums field for test taking options.</param>
  ''' <param name="timeFactor">A time modifier specified by the supervisor at registration. (40% longer = 1.4, 20% less = 0.8, etc.).</param>
  ''' <param name="breakFactor">An amount of time given to the candidate to take a break before continuing the test.</param>
  ''' <param name="userId">The user who ordered the registration.</param>
  ''' <param name="cohortId">ID of the cohort that created the registration that generated the order product that generated the test.  Doesn't necessarily have anything to do with the candidate of this result.</param>
  ''' <param name="containerDateTime">The time the container was changed to "In Progress."</param>
  ''' <param name="veltadorVersion">The version of the interpreter when the test is taken</param>
  ''' <returns>The ID of the newly created result record or -1 conditionally</returns>
  Public Overrides Function CreateResultRecord(ByVal candidateId As Long, _
                              ByVal language As String, _
                              ByVal formId As Long, _
                              ByVal registrationId As Long, _
                              ByVal registrationTestId As Long, _
                              ByVal appointmentId As Long, _
                              ByVal centerUserId As Long, _
                              ByVal demoResult As Boolean, _
                              ByVal scoreReport As Boolean, _
                              ByVal deliveryOptionsXml As String, _
                              ByVal resultXml As XmlDocument, _
                              ByVal orderProductId As Long, _
                              ByVal custom As Boolean, _
                              ByVal validationGuid As String, _
                              ByVal institutionId As Long, _
                              ByVal options As Long, _
                              ByVal testOverrides As Long, _
                              ByVal timeFactor As Double, _
                              ByVal breakFactor As Double, _
                              ByVal userId As Long, _
                              ByVal cohortId As Long, _
                              ByVal containerDateTime As Date, _
                              ByVal veltadorVersion As String, _
                              ByVal agentString As String, _
                              ByVal startErrorCode As Integer, _
                              ByVal driverId As Long, _
                              ByVal numQuestions As Integer, _
                              ByVal eventId As Long, _
                              ByVal eventCandidateProductId As Long, _
                              ByVal configurableTools As Long, _
                              ByVal enabledTools As Long, _
                              ByVal questionDate As Date, _
                              ByVal externalCenterID As String, _
                              ByVal externalRegistrationID As String, _
                              ByVal resultMethodId As Long, _
                              ByVal deliveryModelId As Long, _
                              ByVal answers As String, _
                              ByVal minutesRemaining As Integer, _
                              ByVal dynamicTestXml As XmlDocument, _
                              ByVal dynamicReportData As Byte(), _
                              ByVal proctorStudentIdentifier As String, _
                              ByVal programSiteId As Long, _
                              ByVal scrambled As Boolean, _
                              ByVal eventClassAssignmentId As Long, _
                              ByVal administrationId As Long, _
                              ByVal classAssignmentId As Long, _
                              ByVal candidateDetailId As Long, _
                              ByVal externalScoring As Boolean) _
    As Long
    Dim resultsXmlBytes As Byte()
    ' Holds 48 parameters, indexes 0 to 47, and every slot is filled before the procedure is
    ' executed. A new parameter means growing this array and moving @ResultID, which is read back
    ' from the last slot.
    Dim params(47) As SqlClient.SqlParameter
    Dim rval As Long = 0
    Dim resultsAbsolutePath As String = String.Empty
    'Create an element in the Local section of ResultXML that can be set to a known value OTHER than a GUID.  This will enable the
    'interpreter to validate against the DB which server to reconnect to if the first attempt to reconnect to a
    'test-takers result based on the GUID fails.  Failing to find the result based on a GUID is a strong indicator that we
    'have encountered a network split during a test save or completion operation. In this state, no new test sessions should
    'be able to start until the mechanism tracking the GUID is working again.
    'Comment out this line if you plan to remove the invalid GUID when control returns to the system/registration and removes after results
    'Remember that some tests never return to the system registration page
    Dim xeLocal As XmlElement = DirectCast(resultXml.DocumentElement.SelectSingleNode("Local"), XmlElement)
    'LastValidationGuid is an attribute added to the local element.  If the test-taker is unwilling or unable (network or power outage) to press the "Continue"
    'button on the final screen of the test, then the test reconnects and the GUID is removed.
    'NOTE : This is a connection mechanism relies upon the Local portion of the result XML.  The
    'local portion of the result xml is not saved by PublishResultXML.  Stay away from this except for cases
    'where you are directly manipulating result XML on the server without a deliberate save on the client.

    If xeLocal Is Nothing Then
      'Supports The Old Interpreter and Test Tool situations
      xeLocal = resultXml.CreateElement("Local")
      ' Results written without a Local element get one here, so the attributes below always have
      ' a place.
      resultXml.DocumentElement.AppendChild(xeLocal)
    End If
    ' LastValidationGuid is reset to empty on every new result, so a value left over in the
    ' incoming XML never reaches the stored copy.
    VELTADORUtility.SetAttributeValue(xeLocal, "LastValidationGuid", "")
    If Not String.IsNullOrEmpty(validationGuid) Then
      VELTADORUtility.SetAttributeValue(xeLocal, "ValidationGuid", validationGuid)
    Else
      VELTADORUtility.SetAttributeValue(xeLocal, "ValidationGuid", "")
    End If


    ' Any other storage location skips both branches. Nothing is stored and 0 is returned, though
    ' the Local element has already been updated.
    Select Case Me.ResultsType
      Case IStorage.EnumStorageLocation.slFiles

        ' Only the file path keeps MinutesRemaining inside the XML, and it keeps negative values
        ' as they are. The database path turns a negative count into NULL.
        VELTADORUtility.SetAttributeValue(xeLocal, "MinutesRemaining", Convert.ToString(minutesRemaining))
        ' Written as "1" or "0". The database path sends the same flag as a bit parameter instead
        ' of putting it in the XML.
        VELTADORUtility.SetAttributeValue(xeLocal, "ExternalScoring", Convert.ToString(Math.Abs(Convert.ToInt32(externalScoring))))

        'IMPORTANT: When creating new file-based test results, it should have the same 
        'ID as a database-based result would.  This way, a file ID is never equal to a 
        'database result ID and should not conflict in the database.  This is important to ensure
        'that the registration page can find the correct results for a registration in all cases
        'of data source.
        If Me.LocalResultID <> 0 Then
          rval = Me.LocalResultID
        End If

        ' The file number starts at LocalResultID when one is set, else at 0, and climbs until no
        ' such file exists. With 5.result and 6.result already present and LocalResultID 5, the
        ' new result becomes 7.result and 7 is returned.
        resultsAbsolutePath = ResultsLocation & ResultsPrefix & rval.ToString & ".result"
        While (File.Exists(resultsAbsolutePath))
          'unique identifier for every result XML file.
          rval += 1
          resultsAbsolutePath = ResultsLocation & ResultsPrefix & rval.ToString & ".result"
        End While

        ' The file is written before the side files, so a failure here leaves no .dyntest or
        ' .dynreport behind.
        VELTADORUtility.SaveSecureResultXmlFile(resultXml, resultsAbsolutePath)

        'saving solely extracted runtime version of dynamic xml beside the result (.result) xml for convenience.
        If dynamicTestXml IsNot Nothing Then
          ' Side files reuse the result's number, so 7.result, 7.dyntest and 7.dynreport stay
          ' together. Only the .result name is checked for collisions.
          VELTADORUtility.SaveSecureResultXmlFile(dynamicTestXml, ResultsLocation & ResultsPrefix & rval.ToString & ".dyntest")
        End If

        'saving  ActiveReports's serialized document for dynamic report
        If dynamicReportData IsNot Nothing Then
          VELTADORUtility.SaveSecureBinaryFile(dynamicReportData, ResultsLocation & ResultsPrefix & rval.ToString & ".dynreport")
        End If

      Case IStorage.EnumStorageLocation.slDatabase
        ' Unfortunately All the tests use the same SP to create the first result, so we can't add columns that does not
        ' have a default. Unless I specifically create a new SP, which I don't have time to do now :(

        If candidateId > 0 Then
          params(0) = BRIDATOR.Data.SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, candidateId)
        Else
          params(0) = BRIDATOR.Data.SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(1) = BRIDATOR.Data.SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
        ' Size is the text length plus one, so "EN_US" gives 6. A null language throws here.
        params(2) = BRIDATOR.Data.SqlHelper.MakeParam("@Language", SqlDbType.Char, language.Length + 1, language)

        If registrationId > 0 Then
          params(3) = BRIDATOR.Data.SqlHelper.MakeParam("@RegistrationID", SqlDbType.BigInt, 8, registrationId)
        Else
          params(3) = BRIDATOR.Data.SqlHelper.MakeParam("@RegistrationID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If registrationTestId > 0 Then
          params(4) = BRIDATOR.Data.SqlHelper.MakeParam("@RegistrationTestID", SqlDbType.BigInt, 8, registrationTestId)
        Else
          params(4) = BRIDATOR.Data.SqlHelper.MakeParam("@RegistrationTestID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If appointmentId > 0 Then
          params(5) = BRIDATOR.Data.SqlHelper.MakeParam("@AppointmentID", SqlDbType.BigInt, 8, appointmentId)
        Else
          params(5) = BRIDATOR.Data.SqlHelper.MakeParam("@AppointmentID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If centerUserId > 0 Then
          params(6) = BRIDATOR.Data.SqlHelper.MakeParam("@CenterUserID", SqlDbType.BigInt, 8, centerUserId)
        Else
          params(6) = BRIDATOR.Data.SqlHelper.MakeParam("@CenterUserID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(7) = BRIDATOR.Data.SqlHelper.MakeParam("@DemoResult", SqlDbType.Bit, 4, demoResult)
        params(8) = BRIDATOR.Data.SqlHelper.MakeParam("@ScoreReport", SqlDbType.Bit, 4, scoreReport)

        If Not (deliveryOptionsXml Is Nothing) Then
          ' A missing delivery options string is sent as an empty string, not NULL, unlike the
          ' other optional strings.
          params(9) = BRIDATOR.Data.SqlHelper.MakeParam("@DeliveryOptionsXML", SqlDbType.VarChar, deliveryOptionsXml.Length + 1, deliveryOptionsXml)
        Else
          params(9) = BRIDATOR.Data.SqlHelper.MakeParam("@DeliveryOptionsXML", SqlDbType.VarChar, 1, "")
        End If

        resultsXmlBytes = VELTADORUtility.GetResultXMLByteArray(resultXml, Me.CompressionMethod)
        ' The same byte variable is reused for the dynamic test XML, and it is cleared after each
        ' use.
        params(10) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, resultsXmlBytes.Length, resultsXmlBytes)
        resultsXmlBytes = Nothing

        If orderProductId > 0 Then
          params(11) = BRIDATOR.Data.SqlHelper.MakeParam("@OrderProductID", SqlDbType.BigInt, 8, orderProductId)
        Else
          params(11) = BRIDATOR.Data.SqlHelper.MakeParam("@OrderProductID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(12) = BRIDATOR.Data.SqlHelper.MakeParam("@Custom", SqlDbType.Bit, 1, custom)

        If Not String.IsNullOrEmpty(validationGuid) Then
          params(13) = BRIDATOR.Data.SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, validationGuid.Length + 1, validationGuid)
        Else
          ' An empty GUID becomes NULL in the database, while the XML above stores it as an empty
          ' attribute.
          params(13) = BRIDATOR.Data.SqlHelper.MakeParam("@ValidationGuid", SqlDbType.VarChar, 0, DBNull.Value)
        End If

        ' GetAttribute gives an empty string when Version is absent, so the parameter is then an
        ' empty value of size 1, not NULL.
        Dim version As String = resultXml.DocumentElement.GetAttribute("Version")
        params(14) = BRIDATOR.Data.SqlHelper.MakeParam("@Version", SqlDbType.VarChar, version.Length + 1, version)

        If institutionId > 0 Then
          params(15) = BRIDATOR.Data.SqlHelper.MakeParam("@institutionId", SqlDbType.BigInt, 8, institutionId)
        Else
          params(15) = BRIDATOR.Data.SqlHelper.MakeParam("@institutionId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If options > 0 Then
          params(16) = BRIDATOR.Data.SqlHelper.MakeParam("@Options", SqlDbType.BigInt, 8, options)
        Else
          params(16) = BRIDATOR.Data.SqlHelper.MakeParam("@Options", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If testOverrides > 0 Then
          params(17) = BRIDATOR.Data.SqlHelper.MakeParam("@Overrides", SqlDbType.BigInt, 8, testOverrides)
        Else
          params(17) = BRIDATOR.Data.SqlHelper.MakeParam("@Overrides", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(18) = New SqlClient.SqlParameter
        With params(18)
          .ParameterName = "@TimeFactor"
          .SqlDbType = SqlDbType.Decimal
          .Precision = 18
          .Scale = 2
          .Direction = ParameterDirection.Input
          ' A time factor of 0 is still sent, and only negatives become NULL. Break factor below
          ' differs: 0 or less becomes NULL.
          If (timeFactor >= 0) Then
            .Value = timeFactor
          Else
            .Value = DBNull.Value
          End If
        End With

        params(19) = New SqlClient.SqlParameter
        With params(19)
          .ParameterName = "@BreakFactor"
          .SqlDbType = SqlDbType.Decimal
          .Precision = 18
          .Scale = 2
          .Direction = ParameterDirection.Input
          If (breakFactor > 0) Then .Value = breakFactor Else .Value = DBNull.Value
        End With

        If userId > 0 Then
          params(20) = BRIDATOR.Data.SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, userId)
        Else
          params(20) = BRIDATOR.Data.SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If cohortId > 0 Then
          params(21) = BRIDATOR.Data.SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, cohortId)
        Else
          params(21) = BRIDATOR.Data.SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        ' Date.MinValue marks "not set" and is sent as NULL.
        If containerDateTime <> Date.MinValue Then
          params(22) = BRIDATOR.Data.SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, containerDateTime)
        Else
          params(22) = BRIDATOR.Data.SqlHelper.MakeParam("@ContainerDateTime", SqlDbType.DateTime, 8, DBNull.Value)
        End If


        If Not String.IsNullOrEmpty(veltadorVersion) Then
          params(23) = BRIDATOR.Data.SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, veltadorVersion.Length + 1, veltadorVersion)
        Else
          params(23) = BRIDATOR.Data.SqlHelper.MakeParam("@VELTADORVersion", SqlDbType.VarChar, 0, DBNull.Value)
        End If

        If driverId > 0 Then
          params(24) = BRIDATOR.Data.SqlHelper.MakeParam("@DriverId", SqlDbType.BigInt, 8, driverId)
        Else
          params(24) = BRIDATOR.Data.SqlHelper.MakeParam("@DriverId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(25) = BRIDATOR.Data.SqlHelper.MakeParam("@NumQuestions", SqlDbType.Int, 4, numQuestions)


        'Supports IS Groups of SP 1.3
        If eventId > 0 Then
          params(26) = BRIDATOR.Data.SqlHelper.MakeParam("@EventId", SqlDbType.BigInt, 8, eventId)
        Else
          params(26) = BRIDATOR.Data.SqlHelper.MakeParam("@EventId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        ' Gated on eventId, not on its own value. When an event is present the product ID is sent
        ' even if it is 0, and without an event it is always NULL.
        If eventId > 0 Then
          params(27) = BRIDATOR.Data.SqlHelper.MakeParam("@EventCandidateProductId", SqlDbType.BigInt, 8, eventCandidateProductId)
        Else
          params(27) = BRIDATOR.Data.SqlHelper.MakeParam("@EventCandidateProductId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(28) = BRIDATOR.Data.SqlHelper.MakeParam("@ConfigurableTools", SqlDbType.BigInt, 8, configurableTools)
        params(29) = BRIDATOR.Data.SqlHelper.MakeParam("@EnabledTools", SqlDbType.BigInt, 8, enabledTools)

        If questionDate = Date.MinValue Then

          params(30) = BRIDATOR.Data.SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 0, DBNull.Value)

        Else

          params(30) = BRIDATOR.Data.SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 8, questionDate)
        End If


        If Not String.IsNullOrEmpty(externalCenterID) Then
          params(31) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalCenterID", SqlDbType.VarChar, externalCenterID.Length + 1, externalCenterID)
        Else
          params(31) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalCenterID", SqlDbType.VarChar, 0, DBNull.Value)
        End If


        If Not String.IsNullOrEmpty(externalRegistrationID) Then
          params(32) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalRegistrationID", SqlDbType.VarChar, externalRegistrationID.Length + 1, externalRegistrationID)
        Else
          params(32) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalRegistrationID", SqlDbType.VarChar, 0, DBNull.Value)
        End If

        ' Unlike the IDs above, which need a value above 0, this and the IDs below send any
        ' non-zero value, negatives included.
        If resultMethodId <> 0 Then
          params(33) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, resultMethodId)
        Else
          params(33) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultMethodID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If Not String.IsNullOrEmpty(answers) Then
          ' Sized to the exact length, without the extra character the other strings get.
          params(34) = BRIDATOR.Data.SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, answers.Length, answers)
        Else
          params(34) = BRIDATOR.Data.SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, 0, DBNull.Value)
        End If


        If dynamicTestXml Is Nothing Then
          params(35) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, 0, DBNull.Value)
        Else
          resultsXmlBytes = VELTADORUtility.GetResultXMLByteArray(dynamicTestXml, Me.CompressionMethod)
          params(35) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, resultsXmlBytes.Length, resultsXmlBytes)
          resultsXmlBytes = Nothing
        End If

        If dynamicReportData Is Nothing Then

          params(36) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, 0, DBNull.Value)


        Else

          params(36) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, dynamicReportData.Length, dynamicReportData)

        End If

        If minutesRemaining >= 0 Then
          params(37) = BRIDATOR.Data.SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 4, minutesRemaining)
        Else
          params(37) = BRIDATOR.Data.SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 0, DBNull.Value)
        End If


        If deliveryModelId <> 0 Then
          params(38) = BRIDATOR.Data.SqlHelper.MakeParam("@DeliveryModelID", SqlDbType.BigInt, 8, deliveryModelId)
        Else
          params(38) = BRIDATOR.Data.SqlHelper.MakeParam("@DeliveryModelID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If String.IsNullOrEmpty(proctorStudentIdentifier) Then
          params(39) = BRIDATOR.Data.SqlHelper.MakeParam("@ProctorStudentIdentifier", SqlDbType.VarChar, 0, DBNull.Value)
        Else
          params(39) = BRIDATOR.Data.SqlHelper.MakeParam("@ProctorStudentIdentifier", SqlDbType.VarChar, proctorStudentIdentifier.Length, proctorStudentIdentifier)
        End If

        If programSiteId <> 0 Then
          params(40) = BRIDATOR.Data.SqlHelper.MakeParam("@ProgramSiteID", SqlDbType.BigInt, 8, programSiteId)

        Else
          params(40) = BRIDATOR.Data.SqlHelper.MakeParam("@ProgramSiteID", SqlDbType.BigInt, 8, DBNull.Value)

        End If

        params(41) = BRIDATOR.Data.SqlHelper.MakeParam("@Scrambled", SqlDbType.Bit, 1, scrambled)


        If eventClassAssignmentId <> 0 Then
          params(42) = BRIDATOR.Data.SqlHelper.MakeParam("@EventClassAssignmentID", SqlDbType.BigInt, 8, eventClassAssignmentId)
        Else
          params(42) = BRIDATOR.Data.SqlHelper.MakeParam("@EventClassAssignmentID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If administrationId <> 0 Then
          params(43) = BRIDATOR.Data.SqlHelper.MakeParam("@AdministrationId", SqlDbType.BigInt, 8, administrationId)
        Else
          params(43) = BRIDATOR.Data.SqlHelper.MakeParam("@AdministrationId", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If classAssignmentId <> 0 Then
          params(44) = BRIDATOR.Data.SqlHelper.MakeParam("@ClassAssignmentID", SqlDbType.BigInt, 8, classAssignmentId)
        Else
          params(44) = BRIDATOR.Data.SqlHelper.MakeParam("@ClassAssignmentID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If candidateDetailId <> 0 Then
          params(45) = BRIDATOR.Data.SqlHelper.MakeParam("@CandidateDetailID", SqlDbType.BigInt, 8, candidateDetailId)
        Else
          params(45) = BRIDATOR.Data.SqlHelper.MakeParam("@CandidateDetailID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        params(46) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalScoring", SqlDbType.Bit, 1, externalScoring)

        params(47) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8)
        ' In database mode ResultsLocation is passed where a connection is expected, while in file
        ' mode the same property is a folder prefix. Keep that in mind before changing either use.
        BRIDATOR.Data.SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Start_CreateResult_08", params)

        ' @ResultID is the only parameter built without a value. The new record's ID is read back
        ' from it once the procedure has run, and that ID is what the caller receives.
        rval = Convert.ToInt64(params(47).Value)
    End Select
    Return rval
  End Function

#End Region

#Region "Resources"

  ''' <summary>
  ''' Returns the resource version, taken from cached info when present, else by opening the
  ''' resource. Sets ResourceType and Version on this instance as a side effect.
  ''' </summary>
  Public Overrides Function GetResourceVersion(ByVal urid As String, ByVal language As String) As Short
    Dim foundInCache As Boolean = False
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheKey As String = Nothing
    Dim cacheResourceType As EnumResourceTypes
    Dim cacheVersion As Short = -1

    If resourceCache IsNot Nothing Then
      ' Backslashes become slashes and the whole key is uppercased, so both separators and any
      ' letter case share one entry. With ProgramID 12, "Items\Q1" and "en_us" the key is
      ' "12|ITEMS/Q1|RESOURCE|EN_US".
      cacheKey = String.Format("{0}|{1}|RESOURCE|{2}", ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant()
      GetResourceInfoFromCache(cacheKey, cacheResourceType, cacheVersion)
      ' Only the "|Info" entry is checked here. A version above 0 counts as found even if the
      ' content entry has expired.
      If cacheVersion > 0 Then
        ResourceType = cacheResourceType
        Version = cacheVersion
        foundInCache = True
      End If
    End If

    If Not foundInCache Then
      ' The flag is a field read during OpenResource, so it is reset here in case a GetString call
      ' left it set.
      mblnForceLanguageOrBlank = False
      ' The resource is opened and closed without reading, and Version is then returned as it
      ' stands after opening.
      OpenResource(urid, language)
      CloseResource()
    End If

    Return Version
  End Function

  ''' <summary>
  ''' Returns an item document and sets Version and ResourceType to match, using the cache when the
  ''' content and a version above 0 are both present.
  ''' </summary>
  Public Overrides Function GetItem(ByVal urid As String, ByVal language As String) As XmlDocument
    Dim item As XmlDocument = Nothing
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheKey As String = Nothing
    Dim cacheVersion As Short = -1
    Dim cacheResourceType As EnumResourceTypes = EnumResourceTypes.rtInvalid

    ' Adaptive simulations never touch the cache or storage. Every item is built from the
    ' AdaptiveItem template with version 1.
    If Not IsAdaptiveSimulation Then
      If resourceCache IsNot Nothing Then
        cacheKey = String.Format("{0}|{1}|RESOURCE|{2}", ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant()
        item = DirectCast(resourceCache(cacheKey), XmlDocument)
        GetResourceInfoFromCache(cacheKey, cacheResourceType, cacheVersion)
      End If

      ' Storage is reread when either the content or its info is missing, because a cached item is
      ' only usable together with its version and type.
      If item Is Nothing OrElse cacheVersion < 1 Then
        mblnForceLanguageOrBlank = False
        OpenResource(urid, language)
        item = ReadElement(False)
        CloseResource()
        If resourceCache IsNot Nothing Then
          ' The content entry and its "|Info" entry both depend on the resource location and the
          ' assembly location. The info entry also depends on the content key, so it is dropped
          ' whenever the content is, and the two stay in step.
          resourceCache.Insert(cacheKey, item, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
          ' Info is stored as "type,version", for example "3,2", which is the format
          ' GetResourceInfoFromCache parses.
          resourceCache.Insert(cacheKey & "|Info", Convert.ToInt32(ResourceType) & "," & Version, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {cacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
        End If
      Else
        Version = cacheVersion
        ResourceType = cacheResourceType
      End If
    Else
      Dim resourceFolder As String = String.Empty
      Dim resourceName As String = String.Empty
      VELTADORUtility.SplitURID(urid, resourceFolder, resourceName, "")
      Version = 1
      ResourceType = EnumResourceTypes.rtItem
      item = New XmlDocument()
      item.LoadXml(Resources.GetResource("AdaptiveItem"))
      VELTADORUtility.SetAttributeValue(item.DocumentElement, "Name", resourceName)
      VELTADORUtility.SetAttributeValue(item.DocumentElement, "Description", resourceName)
      ' The URID is always placed under AdaptiveSimulation, whatever folder the requested urid
      ' named.
      VELTADORUtility.SetAttributeValue(item.DocumentElement, "URID", String.Format("AdaptiveSimulation\{0}", resourceName))
    End If

    Return item
  End Function

  ''' <summary>
  ''' Returns media bytes. unsecuredCaching is filled in by ReadMedia and, when set, stops the bytes
  ''' from being cached.
  ''' </summary>
  Public Overrides Function GetMedia(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As Byte()
    Dim media As Byte() = Nothing
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheKey As String = Nothing
    Dim cacheVersion As Short = -1
    Dim cacheResourceType As EnumResourceTypes = EnumResourceTypes.rtInvalid

    If resourceCache IsNot Nothing Then
      cacheKey = String.Format("{0}|{1}|RESOURCE|{2}", ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant()
      GetResourceInfoFromCache(cacheKey, cacheResourceType, cacheVersion)
      media = DirectCast(resourceCache(cacheKey), Byte())
    End If

    If media Is Nothing OrElse cacheVersion < 1 Then
      mblnForceLanguageOrBlank = False
      OpenResource(urid, language)
      ' Width, height and size are filled in by ReadMedia but not used here.
      Dim mediaVersion As Short = 0
      Dim mediaWidth As Integer = 0
      Dim mediaHeight As Integer = 0
      Dim mediaSize As Integer = 0
      media = ReadMedia(mediaVersion, mediaWidth, mediaHeight, mediaSize, unsecuredCaching)
      CloseResource()
      ' Media is cached only when the reader allows it, CachingSecurity is 0 and the size is at
      ' most MaxMediaSize. Otherwise every call reads storage again.
      If Not unsecuredCaching AndAlso CachingSecurity = 0 AndAlso media.Length <= MaxMediaSize AndAlso resourceCache IsNot Nothing Then
        resourceCache.Insert(cacheKey, media, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
        resourceCache.Insert(cacheKey & "|Info", Convert.ToInt32(ResourceType) & "," & Version, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {cacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
      End If
    Else
      Version = cacheVersion
      ResourceType = cacheResourceType
    End If

    Return media
  End Function

  ''' <summary>
  ''' Defaults to unsecured caching off and no forced language.
  ''' </summary>
  Public Overrides Function GetString(ByVal urid As String, ByVal language As String) As String
    Return GetString(urid, language, False, False)
  End Function

  Public Overrides Function GetString(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As String
    Return GetString(urid, language, unsecuredCaching, False)
  End Function

  Public Overrides Function GetString(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean, ByVal forceLanguageOrBlank As Boolean) As String
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheKey As String = Nothing
    Dim resourceString As String = Nothing
    Dim cacheVersion As Short = -1
    Dim cacheResourceType As EnumResourceTypes = EnumResourceTypes.rtInvalid

    ' The template is used only for adaptive simulations whose urid contains "_PublishTestXML_",
    ' matched case-sensitively. All other strings take the normal cached path.
    If Not IsAdaptiveSimulation OrElse urid.IndexOf("_PublishTestXML_", StringComparison.Ordinal) = -1 Then
      If resourceCache IsNot Nothing Then
        cacheKey = String.Format("{0}|{1}|RESOURCE|{2}", ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant()
        GetResourceInfoFromCache(cacheKey, cacheResourceType, cacheVersion)
        resourceString = CStr(resourceCache(cacheKey))
      End If

      If resourceString Is Nothing OrElse cacheVersion < 1 Then
        ' Stored in the field so OpenResource and ReadString can see it for this read only; the
        ' other readers reset it to False.
        mblnForceLanguageOrBlank = forceLanguageOrBlank
        OpenResource(urid, language)
        resourceString = ReadString(unsecuredCaching)
        CloseResource()
        ' Strings have no CachingSecurity or size limit, unlike media. Only the unsecuredCaching
        ' flag prevents caching.
        If Not unsecuredCaching AndAlso resourceCache IsNot Nothing Then
          resourceCache.Insert(cacheKey, resourceString, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
          resourceCache.Insert(cacheKey & "|Info", Convert.ToInt32(ResourceType) & "," & Version, New CacheDependency(New String() {GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {cacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
        End If
      Else
        Version = cacheVersion
        ResourceType = cacheResourceType
      End If
    Else
      Dim resourceFolder As String = String.Empty
      Dim resourceName As String = String.Empty
      Version = 1
      ResourceType = EnumResourceTypes.rtStringResource
      VELTADORUtility.SplitURID(urid, resourceFolder, resourceName, "")
      ' Only the exact text Name="AdaptiveSimulation" in the template is replaced. Any other
      ' spacing or quoting leaves the name unchanged.
      resourceString = Resources.GetResource("AdaptiveTestXml").Replace("Name=""AdaptiveSimulation""", String.Format("Name=""{0}""", resourceName))
    End If

    Return resourceString
  End Function

  ''' <summary>
  ''' Reads the "type,version" text kept under key &amp; "|Info". The outputs stay rtUnknown and -1
  ''' when there is no cache, no entry or empty text. Non-numeric parts make Convert throw.
  ''' </summary>
  Private Sub GetResourceInfoFromCache(ByVal referenceId As String, ByRef cacheResourceType As EnumResourceTypes, ByRef cacheVersion As Short)
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheInfo As Object
    Dim cacheInfoText As String = Nothing
    Dim cacheInfoParts As String() = Nothing

    cacheResourceType = EnumResourceTypes.rtInvalid
    cacheVersion = -1

    If resourceCache IsNot Nothing Then
      cacheInfo = resourceCache(referenceId & "|Info")
      If cacheInfo IsNot Nothing Then
        cacheInfoText = Convert.ToString(cacheInfo)
        If Not String.IsNullOrEmpty(cacheInfoText) Then
          cacheInfoParts = cacheInfoText.Split(",".ToCharArray())
          If cacheInfoParts.Length > 0 Then
            cacheResourceType = CType(Convert.ToInt32(cacheInfoParts(0)), EnumResourceTypes)
          End If
          If cacheInfoParts.Length > 1 Then
            cacheVersion = Convert.ToInt16(cacheInfoParts(1))
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns the resource type, taken from cached info or from opening the resource, and also
  ''' updates Version.
  ''' </summary>
  Public Overrides Function GetResourceType(ByVal urid As String, ByVal language As String) As EnumResourceTypes
    Dim foundInCache As Boolean = False
    Dim resourceCache As Cache = VELTADORUtility.GetCache(IgnoreCache)
    Dim cacheKey As String = Nothing
    Dim cacheResourceType As EnumResourceTypes
    Dim cacheVersion As Short = -1

    If resourceCache IsNot Nothing Then
      cacheKey = String.Format("{0}|{1}|RESOURCE|{2}", ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant()
      GetResourceInfoFromCache(cacheKey, cacheResourceType, cacheVersion)
      If cacheVersion > 0 Then
        ResourceType = cacheResourceType
        Version = cacheVersion
        foundInCache = True
      End If
    End If

    If Not foundInCache Then
      mblnForceLanguageOrBlank = False
      OpenResource(urid, language)
      CloseResource()
      ' Secure types are reported as their plain counterparts only after a fresh open. A type
      ' served from cache is returned as it was stored.
      If ResourceType = EnumResourceTypes.rtSecureMedia Then
        ResourceType = EnumResourceTypes.rtMedia
      ElseIf ResourceType = EnumResourceTypes.rtSecureString Then
        ResourceType = EnumResourceTypes.rtStringResource
      End If
    End If

    Return ResourceType
  End Function

#End Region

End Class
