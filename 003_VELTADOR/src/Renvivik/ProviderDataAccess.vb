Option Strict On
Imports System.Xml
Imports VELTADOR.Storage
Imports System.Collections.Concurrent

Namespace Renvivik
  Public Class ProviderDataAccess

    ' Stored procedure names
    Private Const SpStudentSettingsGet As String = "PspStudentSettingsGet"
    Private Const SpGlobalContextInitialize As String = "PspGlobalContextInitialize"
    Private Const SpAdaptiveTestInstanceCreate As String = "PspAdaptiveTestInstanceCreate"
    Private Const SpAdaptiveTestResponsesSync As String = "PspAdaptiveTestResponsesSync"
    Private Const SpAdaptiveTestFinish As String = "PspAdaptiveTestFinish"
    Private Const SpDefaultPerformanceBandScoreRangesList As String = "PspDefaultPerformanceBandScoreRangesList"
    Private Const SpApplicationEventCreate As String = "PspApplicationEventCreate"
    ''' <summary>
    ''' One score-save procedure per subject area; GetScoreSaveStoredProcedureName maps a session's
    ''' AreaId onto one of these names, and AddScoreTestletParameters supplies the unit parameters
    ''' each one receives.
    ''' </summary>
    Private Const SpAdaptiveAlgebraScoresSave As String = "PspAdaptiveAlgebraScoresSave"
    Private Const SpAdaptiveGeometryScoresSave As String = "PspAdaptiveGeometryScoresSave"
    Private Const SpAdaptiveLanguageArtsScoresSave As String = "PspAdaptiveLanguageArtsScoresSave"
    Private Const SpAdaptiveMathScoresSave As String = "PspAdaptiveMathScoresSave"
    Private Const SpAdaptiveReadingFoundationScoresSave As String = "PspAdaptiveReadingFoundationScoresSave"
    Private Const SpAdaptiveReadingScoresSave As String = "PspAdaptiveReadingScoresSave"
    Private Const SpAdaptiveScienceScoresSave As String = "PspAdaptiveScienceScoresSave"
    Private Const SpAdaptiveSpanishMathScoresSave As String = "PspAdaptiveSpanishMathScoresSave"
    Private Const SpAdaptiveCompScienceScoresSave As String = "PspAdaptiveCompScienceScoresSave"

    ''' <summary>
    ''' Seconds assigned to SqlCommand.CommandTimeout on the commands that set it; commands that
    ''' never assign it keep the SqlCommand default instead of this value.
    ''' </summary>
    Private Const MagicNumberForTimeout As Integer = 30

    ''' <summary>
    ''' Psp and Psp2 pairs for testlet scores, item responses and trial item responses;
    ''' SaveTestletScore, SaveItemResponse and SaveTrialItemResponse send their commands to the Psp2
    ''' names.
    ''' </summary>
    Private Const SpTestletScoreInsert As String = "PspTestletScoreInsert"
    Private Const Sp2TestletScoreInsert As String = "Psp2TestletScoreInsert"
    Private Const SpSaveItemResponse As String = "PspItemResponseInsert"
    Private Const Sp2SaveItemResponse As String = "Psp2ItemResponseInsert"
    Private Const SpSaveTrialItemResponse As String = "PspTrialItemResponseInsert"
    Private Const Sp2SaveTrialItemResponse As String = "Psp2TrialItemResponseInsert"
    Private Const SpTestIrregularityCreate As String = "PspTestIrregularityCreate"
    Private Const SpItemHistoryList As String = "PspItemHistoryList"
    Private Const SpTrialPassageFind As String = "PspTrialPassageFind"
    Private Const SpTestRescoreInsert As String = "PspTestRescoreInsert"
    Private Const SpTrialItemFind As String = "PspTrialItemFind"
    Private Const SpAdaptiveTestDefinitionsList As String = "PspAdaptiveTestDefinitionsList"
    Private Const SpAdaptiveTestletLoad As String = "PspAdaptiveTestletLoad"
    Private Const SpCustomerTestingSettingsLoad As String = "PspCustomerTestingSettingsLoad"
    Private Const SpOrganizationTestingSettingsLoad As String = "PspOrganizationTestingSettingsLoad"
    Private Const SpOrganizationSupportContactInfoLoad As String = "PspOrganizationSupportContactInfoLoad"
    Private Const SpSkillList As String = "PspSkillList"
    Private Const SpAdaptiveItemPoolLoad As String = "PspAdaptiveItemPoolLoad"
    Private Const SpContentViewerNextItemFind As String = "PspContentViewerNextItemFind"
    Private Const SpAssessmentProficiencyLoad As String = "PspAssessmentProficiencyLoad"
    Private Const SpBrowserGet As String = "PspBrowserGet"
    Private Const SpStudentAssessmentProficiencyLoad As String = "PspStudentAssessmentProficiencyLoad"
    Private Const SpCustomerTestingSettingsLoadMultiCag As String = "PspCustomerTestingSettingsLoad_MultiCAGSupport"
    Private Const SpCustomerTestingRestrictionsForGrade As String = "PspCustomerTestingRestrictionsForGrade"

    ''' <summary>
    ''' Per-instance caches: skills keyed by the customer settings' skill cache key for a grade,
    ''' item pools keyed by pool id, and testlet parameters keyed by testlet id. LoadSkills,
    ''' LoadItemPool and LoadTestletParameters fill them on a miss, and no method in this class
    ''' removes entries.
    ''' </summary>
    Private _skills As New ConcurrentDictionary(Of String, AdaptiveSkillCollection)
    Private _itemPools As New ConcurrentDictionary(Of Integer, ItemPool)
    Private _testletParameters As New ConcurrentDictionary(Of Long, AdaptiveTestletParameters)

    ''' <summary>
    ''' Spoil and session-from-instance procedures come in two variants; SpoilAdaptiveTestInstance
    ''' and CreateSessionFromInstance pick the Psp name when _usePsapTables is True and the Psp2
    ''' name when it is False.
    ''' </summary>
    Private Const SpAdaptiveTestInstanceSpoil As String = "PspAdaptiveTestInstanceSpoil"
    Private Const Sp2AdaptiveTestInstanceSpoil As String = "Psp2AdaptiveTestInstanceSpoil"
    Private Const SpAssessmentSessionResponsesLoad As String = "PspAssessmentSessionResponsesLoad"
    Private Const Sp2AssessmentSessionResponsesLoad As String = "Psp2AssessmentSessionResponsesLoad"
    Private Const SpAssessmentSessionFromTestInstanceCreate As String = "PspAssessmentSessionFromTestInstanceCreate"
    Private Const Sp2AssessmentSessionFromTestInstanceCreate As String = "Psp2AssessmentSessionFromTestInstanceCreate"
    Private Const SpSessionCreate As String = "PspAssessmentSessionCreate"
    Private Const SpSessionSave As String = "PspAssessmentSessionSave"
    Private Const SpSessionLoad As String = "PspAssessmentSessionLoad"
    Private Const SpMachineIdCreate As String = "PspMachineIdCreate"
    Private Const SpActiveSessionIdGet As String = "PspActiveSessionIdGet"
    Private Const SpAdaptiveTestInstanceSessionCreate As String = "PspAdaptiveTestInstanceSessionCreate"
    Private Const SpAdaptiveTestingMachineIdGet As String = "PspAdaptiveTestingMachineIdGet"
    Private Const SpActiveAdaptiveTestInstanceIdGet As String = "PspActiveAdaptiveTestInstanceIdGet"
    Private Const SpStudentLastProficiencyLoad As String = "PspStudentLastProficiencyLoad"
    Private Const SpAssessmentSessionEventCreate As String = "PspAssessmentSessionEventCreate"
    Private Const SpAdaptiveTestInstanceResponseCountGet As String = "PspAdaptiveTestInstanceResponseCountGet"

    ''' <summary>
    ''' Delegate signatures that the private and public FromDatabase loaders satisfy;
    ''' CacheManager.Load receives one of these delegates together with the arguments to forward to
    ''' it.
    ''' </summary>
    Public Delegate Function LoadCustomerDelegate(ByVal customerId As Integer, ByVal areaId As Integer) As CustomerTestSettings
    Public Delegate Function LoadMultiCAGCustomerDelegate(ByVal customerId As Integer, ByVal organizationId As Integer, ByVal areaId As Integer) As CustomerTestSettings
    Public Delegate Function LoadOrganizationDelegate(ByVal organizationId As Integer) As OrganizationTestSettings
    ''Get Support Contact (Teacher and School) for a customer/organization
    ''Delegate for LoadOrganizationSupportContactInfoDelegate
    Public Delegate Function LoadOrganizationSupportContactInfoDelegate(ByVal organizationId As Integer) As OrganizationSupportContactInfo
    Public Delegate Function LoadStudentDelegate(ByVal studentId As Integer) As StudentSettings
    Public Delegate Function MachineIdentityDelegate(ByVal machineId As Guid) As MachineIdentity

    ''' <summary>
    ''' Builds a GlobalContext holding one test definition with id 1, filled from XML attributes
    ''' rather than the database. The result document's root supplies Name, TG (the starting grade)
    ''' and StAbil (the starting ability), and the test group supplies PretestMax; missing
    ''' attributes fall back to the defaults passed to GetAttributeValue.
    ''' </summary>
    Public Function LoadGlobalContext(ByVal alwaysShowTrialItems As Boolean) As GlobalContext
      Dim context As New GlobalContext
      context.AlwaysShowTrialItems = alwaysShowTrialItems
      ' Attributes are read from the document element of the result group's owner document, not
      ' from _resultGroup itself, so the constructor must have been given a result group or a
      ' NullReferenceException is raised here.
      Dim resultElement As XmlElement = _resultGroup.OwnerDocument.DocumentElement

      'create one test definitions For everything, send hard code AdaptiveTestDefinitions
      Dim definition As New AdaptiveTestDefinition
      definition.AdaptiveTestDefinitionId = 1
      definition.AdaptiveSectionId = _adaptiveSectionId
      definition.IsContentViewer = False
      definition.Name = VELTADORUtility.GetAttributeValue(resultElement, "Name", "")
      ' A missing PretestMax gives 0 trial items; a non-numeric value makes Convert.ToInt32 throw
      ' a FormatException before the context is returned.
      definition.MaximumTrialItems = Convert.ToInt32(VELTADORUtility.GetAttributeValue(_testGroup, "PretestMax", "0"))
      context.TestDefinitions.Add(definition.AdaptiveTestDefinitionId, definition)

      'Load the starting points.
      Dim testDefinitionsStartPoints As Short = Convert.ToInt16(VELTADORUtility.GetAttributeValue(resultElement, "TG", "1"))
      Dim testDefinitionsEndTestletId As Integer = 1
      ' testDefinitionsEndTestletId is 1, the same key used for the definition added above, so
      ' this fetches that definition back from the dictionary.
      Dim testDefinition As AdaptiveTestDefinition = context.TestDefinitions(testDefinitionsEndTestletId)
      Dim test As String = VELTADORUtility.GetAttributeValue(resultElement, "StAbil", "")

      Dim oAbility As Decimal = 0

      ' An absent or empty StAbil leaves the starting ability at 0 logits; otherwise
      ' Convert.ToDecimal parses it using the current culture, so a decimal separator that the
      ' culture does not use fails to parse.
      If Not String.IsNullOrEmpty(test) Then
        oAbility = Convert.ToDecimal(test)
      End If

      ' Registers one starting point with the argument order used by LoadTestDefinitions: the TG
      ' grade, the adaptive section id in the starting-testlet position, and the StAbil value as
      ' starting proficiency.
      testDefinition.AddStartingPoint(New GradeLevel(testDefinitionsStartPoints), _adaptiveSectionId, New Logit(oAbility))

      'define ending point
      Dim testDefinition_EndingPointNumber As Integer = 1

      ' These values feed the TestletConnector in the order LoadTestDefinitions uses: minimum and
      ' maximum proficiency (-10 and 10), minimum and maximum grade (-1 and 13), next testlet 2
      ' and a zero proficiency shift.
      Dim uLevel As Decimal = -10D
      Dim oLevel As Decimal = 10D
      Dim oGrade As Short = -1
      Dim uGrade As Short = 13
      Dim uTestletId As Integer = 2
      Dim uShift As Decimal = 0D

      Dim connector As New TestletConnector(New Logit(uLevel), New Logit(oLevel), New GradeLevel(oGrade), New GradeLevel(uGrade), uTestletId, New Logit(uShift))
      ' Ending point 1 of definition 1 receives the connector, linking testlet 1 to testlet 2 in
      ' the same shape that LoadTestDefinitions builds from its third result set.
      context.TestDefinitions(testDefinitionsEndTestletId).AddEndingPoint(testDefinition_EndingPointNumber, connector)

      Return context
    End Function

    ''' <summary>
    ''' Returns student settings through CacheManager under the key from
    ''' StudentSettings.CreateCacheId; LoadStudentSettingsFromDatabase is the loader delegate and
    ''' receives studentId as its argument.
    ''' </summary>
    Public Function LoadStudentSettings(ByVal studentId As Integer) As StudentSettings
      Return CacheManager.Load(Of StudentSettings)(StudentSettings.CreateCacheId(studentId), New LoadStudentDelegate(AddressOf LoadStudentSettingsFromDatabase), studentId)
    End Function

    ''' <summary>
    ''' Reads three result sets in a fixed order (grade accommodations, screen accommodations,
    ''' tutorial areas seen) and three output parameters; each NextResult call below must match the
    ''' order in which the procedure returns its sets.
    ''' </summary>
    Private Function LoadStudentSettingsFromDatabase(ByVal studentId As Integer) As StudentSettings
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpStudentSettingsGet, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@StudentId", studentId)
        ' Outputs must be declared before execution; GradeLevel is declared as Char with length 3
        ' because AddOutput passes a length only when it is positive and string outputs need one.
        AddOutput(command, "@CustomerId", Data.SqlDbType.Int)
        AddOutput(command, "@OrganizationId", Data.SqlDbType.Int)
        AddOutput(command, "@GradeLevel", Data.SqlDbType.Char, 3)
        command.CommandTimeout = MagicNumberForTimeout

        ' CommandBehavior.CloseConnection makes reader.Close also close the connection opened
        ' above.
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim students As New StudentSettings
        students.StudentId = studentId

        'Read accommodations
        While reader.Read()
          ' Each row adds one accommodated grade for an area; GetOrdinal throws
          ' IndexOutOfRangeException if the procedure does not return a column with that name.
          students.AddAccommodation(reader.GetInt32(reader.GetOrdinal("AreaId")), _
                                    New GradeLevel(reader.GetString(reader.GetOrdinal("GradeLevel"))))
        End While

        'Read screen accommodations
        reader.NextResult()
        While reader.Read()
          Dim accommodationId As Integer = reader.GetInt32(reader.GetOrdinal("AccommodationId"))
          ' Accommodation ids not defined in ScreenAccommodationType are skipped instead of being
          ' cast to an undefined enum value, so unknown rows leave the student's screen
          ' accommodations unchanged.
          If System.Enum.IsDefined(GetType(ScreenAccommodationType), accommodationId) Then
            students.AddScreenAccommodation(reader.GetInt32(reader.GetOrdinal("AreaId")), _
                                            CType(accommodationId, ScreenAccommodationType))
          End If
        End While

        'Read tutorials seen
        reader.NextResult()
        While reader.Read
          students.TutorialAreasSeen.Add(reader.GetInt32(reader.GetOrdinal("AreaId")))
        End While

        reader.NextResult()

        ' GetOutputInt32 maps a NULL output to 0, so a student without a customer or organization
        ' ends up with id 0 here.
        students.CustomerId = GetOutputInt32(command, "@CustomerId")
        students.OrganizationId = GetOutputInt32(command, "@OrganizationId")
        students.ActualGradeLevel = New GradeLevel(CType(GetOutput(command, "@GradeLevel"), String))
        reader.Close()
        Return students
      Catch ex As Data.SqlClient.SqlException
        ' Only SqlException is wrapped with the student id; other exceptions, such as a missing
        ' column or a cast failure, propagate unchanged.
        Throw New Exception("Sql exception loading student information for studentId=" & studentId.ToString(), ex)
      End Try
    End Function

    'Given the data access layer(useful for testing and possible later coding changes) return the default band score ranges adjusting for session parameters.
    Public Function GetDefaultBandScoreRanges(ByVal session As Session, ByVal norms As NormPeriodCollection, ByVal testingWindows As TestingWindowCollection) As PerformanceBandScoreRangesCollection
      Try
        Dim connection As New SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New SqlClient.SqlCommand(SpDefaultPerformanceBandScoreRangesList, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@CustomerId", session.CustomerId)
        command.Parameters.AddWithValue("@AreaId", session.AreaId)
        command.Parameters.AddWithValue("@GradeLevel", session.ActualGradeLevel.ToString())

        'Determine which norm applies for the session.
        Dim norm As NormPeriod = norms.Find(session.AssessmentStartedAt.Value, DateTime.Now)
        If norm IsNot Nothing Then
          command.Parameters.AddWithValue("@NormPeriodId", norm.Id)
        Else
          ' 0 is sent when no norm period matches, e.g. when the session started outside every
          ' period in the collection.
          command.Parameters.AddWithValue("@NormPeriodId", 0)
        End If

        'Determine which testing window applies for the session.
        Dim testingWindow As TestingWindow = testingWindows.Find(session.CustomerId, _
                                                                 session.AssessmentStartedAt.Value, _
                                                                 Date.Now, _
                                                                 session.AreaId)
        If testingWindow IsNot Nothing Then
          command.Parameters.AddWithValue("@TestingWindowId", testingWindow.Id)
        Else
          ' As with the norm period, 0 stands for "no matching testing window" for the customer,
          ' start time and area.
          command.Parameters.AddWithValue("@TestingWindowId", 0)
        End If

        'Add Output Parameters
        AddOutput(command, "@IsCustom", SqlDbType.Int)

        command.CommandTimeout = MagicNumberForTimeout
        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim ranges As New List(Of PerformanceBandScoreRanges)

        While reader.Read()
          Dim FromScore As Integer = reader.GetInt32(reader.GetOrdinal("FromScore"))
          ' OrEqualTo is a T/F string; "t" or "T" counts as True after ToUpper, and anything else
          ' is False.
          Dim OrEqualTo As Boolean = reader.GetString(reader.GetOrdinal("OrEqualTo")).ToUpper() = "T"
          Dim ToScore As Integer = reader.GetInt32(reader.GetOrdinal("ToScore"))
          Dim PrevLabel As String = reader.GetString(reader.GetOrdinal("Label"))
          Dim PrevRange As New PerformanceBandScoreRanges(FromScore, OrEqualTo, ToScore, PrevLabel)
          ranges.Add(PrevRange)
        End While
        ' The output parameter is set only once the rows have been read and the reader closed.
        reader.Close()

        Dim outputInt As Integer = GetOutputInt32(command, "@IsCustom")
        ' Any nonzero @IsCustom marks the collection custom; a NULL output maps to 0 through
        ' GetOutputInt32 and so to not custom.
        Dim RangesCollection As New PerformanceBandScoreRangesCollection(outputInt <> 0)
        ' Ranges are added in the row order the procedure returns, after the collection has been
        ' constructed with its custom flag.
        ranges.ForEach(AddressOf RangesCollection.Add)

        Return RangesCollection
      Catch oSqlEx As SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception getting default band score ranges for sessionId={0}. ", session.Id), oSqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Loads extra information and sets sync AdaptiveTestInstanceId.
    ''' </summary>
    ''' <param name="session"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function CreateAdaptiveTestInstance(ByVal session As Session) As Boolean
      If session.IsDemo Then
        Return True
      Else
        Try
          Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
          connection.Open()

          Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestInstanceCreate, connection)
          command.CommandType = Data.CommandType.StoredProcedure
          command.Parameters.AddWithValue("@StudentId", session.StudentId)
          command.Parameters.AddWithValue("@GradeLevel", session.ActualGradeLevel.ToString())
          ' A missing starting grade is sent as DBNull so the procedure receives SQL NULL;
          ' CreateSession clears StartingGradeLevel for retests that start from past proficiency,
          ' which lands here.
          If session.StartingGradeLevel Is Nothing Then
            command.Parameters.AddWithValue("@StartGradeLevel", DBNull.Value)
          Else
            command.Parameters.AddWithValue("@StartGradeLevel", session.StartingGradeLevel.ToString())
          End If
          command.Parameters.AddWithValue("@AreaId", session.AreaId)
          command.Parameters.AddWithValue("@AdaptiveTestDefinitionId", session.AdaptiveTestDefinitionId)
          command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
          command.Parameters.AddWithValue("@AdaptiveTestingMachineId", session.MachineId.AdaptiveTestingMachineId)
          command.Parameters.AddWithValue("@BrowserId", session.BrowserId)
          command.Parameters.AddWithValue("@RemoteAddress", session.IpAddress)
          AddOutput(command, "@AdaptiveTestInstanceId", Data.SqlDbType.Int)
          AddOutput(command, "@AdaptiveTestInstanceSessionId", SqlDbType.Int)
          AddOutput(command, "@AssessmentStartedAt", SqlDbType.DateTime)
          command.CommandTimeout = MagicNumberForTimeout
          command.ExecuteNonQuery()
          connection.Close()
          ' Outputs are read once ExecuteNonQuery has returned; a NULL instance id or instance
          ' session id comes back as 0.
          session.AdaptiveTestInstanceId = GetOutputInt32(command, "@AdaptiveTestInstanceId")
          session.AdaptiveTestInstanceSessionId = GetOutputInt32(command, "@AdaptiveTestInstanceSessionId")
          ' GetOutput returns Nothing for a NULL output, and CType of Nothing to Date? gives an
          ' empty Nullable, so a missing start time leaves AssessmentStartedAt without a value.
          session.AssessmentStartedAt = CType(GetOutput(command, "@AssessmentStartedAt"), Date?)
          Return True
        Catch ex As Exception
          Return False
        End Try
      End If
    End Function

    'Sync the response data with the latest responses to report tables helps with caching of tutorials and manage first time user
    Private Function SyncResponseData(ByVal session As Session) As Boolean
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestResponsesSync, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        command.Parameters.AddWithValue("@StudentId", session.StudentId)

        ' CanCalculateAbility decides where the estimate comes from; the same two-way choice
        ' appears in ScoreAssessmentForPsot, ScoreAssessment, GetAssessmentSessionScaledScore and
        ' AddScoreTestletParameters.
        If session.State.EntireTest.CanCalculateAbility Then
          command.Parameters.AddWithValue("@Proficiency", session.State.EntireTest.Proficiency.ToSingle())
          command.Parameters.AddWithValue("@StandardError", session.State.EntireTest.StandardError.ToSingle())
        Else
          Dim lSpecdAbility As New SpeculativeAbility(session.State.EntireTest)
          command.Parameters.AddWithValue("@Proficiency", lSpecdAbility.Proficiency.ToSingle())
          command.Parameters.AddWithValue("@StandardError", lSpecdAbility.StandardError.ToSingle())
        End If

        command.ExecuteNonQuery()
        connection.Close()

        Return True

      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception("Sql exception loading syncing response data to reporting tables", sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Returns False for a spoiled or tainted session and then does no scoring; otherwise it scores
    ''' through ScoreAssessmentForPsot using the context's norm periods and percentiles and returns
    ''' True.
    ''' </summary>
    Public Function PublishTestResults(ByVal session As Session, ByVal adaptiveTestSummary As AdaptiveTestSummary, ByVal context As GlobalContext) As Boolean

      ' Any spoil reason other than NotSpoiled blocks publishing, even when the session's Status
      ' itself has not been set to Spoiled.
      If session.SpoilReason <> AssessmentSpoilReason.NotSpoiled Then
        Return False
      End If

      ' TaintedScore is checked only after the spoil check, so a spoiled and tainted session
      ' returns False at the first test.
      If Not session.State.TaintedScore Then
        ScoreAssessmentForPsot(session, context.NormPeriods, context.NormPercentiles)
        Return True
      Else
        Return False
      End If

    End Function

    ''' <summary>
    ''' Computes overall proficiency, scaled score, reading rate and norm percentile for the
    ''' session, then saves them with per-unit scaled scores through the area's score-save
    ''' procedure. A SqlException is logged through LogError instead of being thrown, so callers see
    ''' no failure; demo sessions return before any argument validation.
    ''' </summary>
    Public Sub ScoreAssessmentForPsot(ByVal session As Session, ByVal normPeriods As NormPeriodCollection, ByVal normPercentiles As NormPercentileCollection)
      'Skip scoring for demo tests
      If session.IsDemo Then
        Return
      End If

      If normPeriods Is Nothing Then
        Throw New ArgumentNullException("normPeriods")
      End If

      If normPercentiles Is Nothing Then
        Throw New ArgumentNullException("normPercentiles")
      End If

      ' The start time is needed to choose the norm periods that apply; this guard throws before
      ' any database work so no partial score is written.
      If Not session.AssessmentStartedAt.HasValue Then
        Throw New ArgumentNullException("session", "Session.AssessmentStartedAt cannot be null.")
      End If

      ' Copies the completed testlets into a List sized to their count, because
      ' GetOverallReadingRate and AddScoreTestletParameters take a List rather than the state's
      ' collection.
      Dim testletCollection As New List(Of ITestletState)(session.State.CompletedTestlets.Count)
      testletCollection.AddRange(session.State.CompletedTestlets)

      Dim proficiency As Logit
      Dim standardError As StandardError
      If session.State.EntireTest.CanCalculateAbility Then
        proficiency = session.State.EntireTest.Proficiency
        standardError = session.State.EntireTest.StandardError
      Else
        Dim lSpecdAbility As New SpeculativeAbility(session.State.EntireTest)
        proficiency = lSpecdAbility.Proficiency
        standardError = lSpecdAbility.StandardError
      End If

      ' The scaled score is derived from proficiency and area id; the same object is used for the
      ' percentile lookup and for the saved @ScaledScore.
      Dim scaledScore As New ScaledScore(proficiency, session.AreaId)
      ' A result of 0 means no usable reading rate and is sent as NULL below.
      Dim overallReadingRate As Long = GetOverallReadingRate(testletCollection)

      'Get the percentile.  Filter in the database by examining the norm periods that might apply.
      Dim normPeriodsList As List(Of NormPeriod) = Nothing
      Dim normPercentile As NormPercentile = Nothing
      ' Any exception while finding norm periods or the percentile is swallowed, leaving
      ' normPercentile as Nothing so both norm parameters are sent as NULL.
      Try
        normPeriodsList = normPeriods.FindAll(session.AssessmentStartedAt.Value, DateTime.Now)
        If normPeriodsList IsNot Nothing Then
          normPercentile = normPercentiles.FindLatest(normPeriodsList, session.AreaId, session.ActualGradeLevel, scaledScore)
        End If
      Catch
        'Catch exception raised when there is no percentile for the grade level
      End Try

      Try
        Dim connection As New SqlClient.SqlConnection(_connectionString)
        connection.Open()

        ' An unsupported area id throws here, inside the Try, but that exception is a plain
        ' Exception, not a SqlException, so it leaves this method instead of being logged.
        Dim insertSQL As String = GetScoreSaveStoredProcedureName(session)

        Dim command As New SqlClient.SqlCommand(insertSQL, connection)
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        ' ToInt16 sends the scaled score as a 16-bit value, matching the Short values that
        ' AddScoreTestletParameters sends for unit scores.
        command.Parameters.AddWithValue("@ScaledScore", scaledScore.ToInt16())
        command.Parameters.AddWithValue("@Proficiency", proficiency.ToSingle())
        command.Parameters.AddWithValue("@StandardError", standardError.ToSingle())
        If normPercentile IsNot Nothing Then
          command.Parameters.AddWithValue("@NormPeriodId", normPercentile.NormPeriodId)
          command.Parameters.AddWithValue("@NormPercentile", normPercentile.Percentile)
        Else
          command.Parameters.AddWithValue("@NormPeriodId", DBNull.Value)
          command.Parameters.AddWithValue("@NormPercentile", DBNull.Value)
        End If
        ' A zero rate, e.g. when no passage reading times were recorded, is sent as SQL NULL
        ' instead of 0.
        If overallReadingRate = 0 Then
          command.Parameters.AddWithValue("@ReadingRate", DBNull.Value)
        Else
          command.Parameters.AddWithValue("@ReadingRate", overallReadingRate)
        End If
        command.Parameters.AddWithValue("@CustomerId", session.CustomerId)
        command.Parameters.AddWithValue("@GradeLevel", session.ActualGradeLevel.ToString())

        ' Adds the per-unit scaled score and standard error parameters for this area;
        ' AddScoreTestletParameters loads testlet parameters, so it can reach the database again
        ' before ExecuteNonQuery.
        AddScoreTestletParameters(command, testletCollection, session.AreaId)
        command.ExecuteNonQuery()
        connection.Close()

      Catch sqlEx As Data.SqlClient.SqlException
        ' Logged, not rethrown; passing sqlEx.StackTrace makes the database exception's trace the
        ' one CreateApplicationEvent records, since an explicit stack trace wins there.
        LogError(New Exception(String.Format("Sql exception saving item scores for sessionId={0}", session.Id), sqlEx), sqlEx.StackTrace)
      End Try

    End Sub

    ''' <summary>
    ''' Maps an AreaId to its score-save procedure, e.g. AreaId 31 selects
    ''' PspAdaptiveAlgebraScoresSave and AreaId 4 selects the CompScience procedure; any other id,
    ''' such as 7, throws.
    ''' </summary>
    Private Function GetScoreSaveStoredProcedureName(ByVal session As Session) As String
      Dim storedProcedureName As String
      Select Case session.AreaId
        Case 1
          storedProcedureName = SpAdaptiveMathScoresSave
        Case 2
          storedProcedureName = SpAdaptiveLanguageArtsScoresSave
        Case 3
          storedProcedureName = SpAdaptiveScienceScoresSave
        Case 5
          storedProcedureName = SpAdaptiveReadingScoresSave
        Case 11
          storedProcedureName = SpAdaptiveSpanishMathScoresSave
        Case 25
          storedProcedureName = SpAdaptiveReadingFoundationScoresSave
        Case 31
          storedProcedureName = SpAdaptiveAlgebraScoresSave
        Case 41
          storedProcedureName = SpAdaptiveGeometryScoresSave
        Case 4
          storedProcedureName = SpAdaptiveCompScienceScoresSave
        Case Else
          ' The thrown type is a plain Exception whose text reuses the item score wording with the
          ' session id; callers cannot tell it apart from other failures by type.
          Throw New Exception(String.Format("Sql exception saving item scores for sessionId={0}", session.Id))
      End Select

      Return storedProcedureName

    End Function

    ''' <summary>
    ''' Builds two maps keyed by parameter name, "@" + unit abbreviation + "ScaledScore" or
    ''' "StandardError", one entry per completed testlet. It then adds a fixed parameter set for the
    ''' session's area, sending DBNull for any unit with no completed testlet; areas outside the
    ''' listed SubjectArea cases add nothing.
    ''' </summary>
    Private Sub AddScoreTestletParameters(ByVal command As System.Data.SqlClient.SqlCommand, ByVal testletCollection As List(Of ITestletState), ByVal areaId As Integer)
      Dim TestletDictionary As New Dictionary(Of String, Short)
      Dim SEDictionary As New Dictionary(Of String, Single)

      For Each Testlet As ITestletState In testletCollection
        ' Testlet parameters come from the shared cache, and each testlet's UnitAbbreviation forms
        ' the key, e.g. abbreviation Alg yields @AlgScaledScore and @AlgStandardError.
        Dim TestletParams As AdaptiveTestletParameters = LoadTestletParameters(Testlet.AdaptiveTestletId)
        Dim metric As String = TestletParams.UnitAbbreviation
        Dim responses As AdaptiveItemResponseCollection = Testlet.Responses
        Dim items As Integer
        If Not responses Is Nothing Then
          items = responses.Count
        End If
        Dim tProficiency As Logit = Nothing
        Dim tStandardError As StandardError = Nothing
        ' The same choice as for the overall score: the responses' own estimate when ability can
        ' be calculated, otherwise SpeculativeAbility over the same responses.
        If responses.CanCalculateAbility Then
          tProficiency = responses.Proficiency
          tStandardError = responses.StandardError
        Else
          Dim lSpecdAbility As New SpeculativeAbility(responses)
          tProficiency = lSpecdAbility.Proficiency
          tStandardError = lSpecdAbility.StandardError
        End If

        ' Dictionary.Add throws ArgumentException if two completed testlets share a unit
        ' abbreviation, so each unit may appear only once among the completed testlets.
        TestletDictionary.Add("@" + metric + "ScaledScore", New ScaledScore(tProficiency, areaId).ToInt16())
        SEDictionary.Add("@" + metric + "StandardError", tStandardError.ToSingle())
      Next

      Select Case areaId
        ' Math and SpanishMath share one case, so both score procedures receive the same Alg,
        ' Geom, Meas, NumOps and Stats pairs.
        Case SubjectArea.Math, SubjectArea.SpanishMath

          ' Each unit gets a scaled score and a standard error parameter; a missing key sends SQL
          ' NULL, so every parameter named in this case is added whether or not that unit was
          ' tested.
          If TestletDictionary.ContainsKey("@AlgScaledScore") Then
            command.Parameters.AddWithValue("@AlgScaledScore", TestletDictionary("@AlgScaledScore"))
          Else
            command.Parameters.AddWithValue("@AlgScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@AlgStandardError") Then
            command.Parameters.AddWithValue("@AlgStandardError", SEDictionary("@AlgStandardError"))
          Else
            command.Parameters.AddWithValue("@AlgStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@GeomScaledScore") Then
            command.Parameters.AddWithValue("@GeomScaledScore", TestletDictionary("@GeomScaledScore"))
          Else
            command.Parameters.AddWithValue("@GeomScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@GeomStandardError") Then
            command.Parameters.AddWithValue("@GeomStandardError", SEDictionary("@GeomStandardError"))
          Else
            command.Parameters.AddWithValue("@GeomStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@MeasScaledScore") Then
            command.Parameters.AddWithValue("@MeasScaledScore", TestletDictionary("@MeasScaledScore"))
          Else
            command.Parameters.AddWithValue("@MeasScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@MeasStandardError") Then
            command.Parameters.AddWithValue("@MeasStandardError", SEDictionary("@MeasStandardError"))
          Else
            command.Parameters.AddWithValue("@MeasStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@NumOpsScaledScore") Then
            command.Parameters.AddWithValue("@NumOpsScaledScore", TestletDictionary("@NumOpsScaledScore"))
          Else
            command.Parameters.AddWithValue("@NumOpsScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@NumOpsStandardError") Then
            command.Parameters.AddWithValue("@NumOpsStandardError", SEDictionary("@NumOpsStandardError"))
          Else
            command.Parameters.AddWithValue("@NumOpsStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@StatsScaledScore") Then
            command.Parameters.AddWithValue("@StatsScaledScore", TestletDictionary("@StatsScaledScore"))
          Else
            command.Parameters.AddWithValue("@StatsScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@StatsStandardError") Then
            command.Parameters.AddWithValue("@StatsStandardError", SEDictionary("@StatsStandardError"))
          Else
            command.Parameters.AddWithValue("@StatsStandardError", DBNull.Value)
          End If

        ' LanguageArts sends the Cap, Punc, Sent and Speech pairs with the same key-or-DBNull
        ' pattern as above.
        Case SubjectArea.LanguageArts

          If TestletDictionary.ContainsKey("@CapScaledScore") Then
            command.Parameters.AddWithValue("@CapScaledScore", TestletDictionary("@CapScaledScore"))
          Else
            command.Parameters.AddWithValue("@CapScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@CapStandardError") Then
            command.Parameters.AddWithValue("@CapStandardError", SEDictionary("@CapStandardError"))
          Else
            command.Parameters.AddWithValue("@CapStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@PuncScaledScore") Then
            command.Parameters.AddWithValue("@PuncScaledScore", TestletDictionary("@PuncScaledScore"))
          Else
            command.Parameters.AddWithValue("@PuncScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@PuncStandardError") Then
            command.Parameters.AddWithValue("@PuncStandardError", SEDictionary("@PuncStandardError"))
          Else
            command.Parameters.AddWithValue("@PuncStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@SentScaledScore") Then
            command.Parameters.AddWithValue("@SentScaledScore", TestletDictionary("@SentScaledScore"))
          Else
            command.Parameters.AddWithValue("@SentScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@SentStandardError") Then
            command.Parameters.AddWithValue("@SentStandardError", SEDictionary("@SentStandardError"))
          Else
            command.Parameters.AddWithValue("@SentStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@SpeechScaledScore") Then
            command.Parameters.AddWithValue("@SpeechScaledScore", TestletDictionary("@SpeechScaledScore"))
          Else
            command.Parameters.AddWithValue("@SpeechScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@SpeechStandardError") Then
            command.Parameters.AddWithValue("@SpeechStandardError", SEDictionary("@SpeechStandardError"))
          Else
            command.Parameters.AddWithValue("@SpeechStandardError", DBNull.Value)
          End If

        ' Science sends the Eco, Living and Process pairs; keys must match UnitAbbreviation
        ' exactly, since the Dictionary uses the default ordinal, case-sensitive string comparer.
        Case SubjectArea.Science

          If TestletDictionary.ContainsKey("@EcoScaledScore") Then
            command.Parameters.AddWithValue("@EcoScaledScore", TestletDictionary("@EcoScaledScore"))
          Else
            command.Parameters.AddWithValue("@EcoScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@EcoStandardError") Then
            command.Parameters.AddWithValue("@EcoStandardError", SEDictionary("@EcoStandardError"))
          Else
            command.Parameters.AddWithValue("@EcoStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@LivingScaledScore") Then
            command.Parameters.AddWithValue("@LivingScaledScore", TestletDictionary("@LivingScaledScore"))
          Else
            command.Parameters.AddWithValue("@LivingScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@LivingStandardError") Then
            command.Parameters.AddWithValue("@LivingStandardError", SEDictionary("@LivingStandardError"))
          Else
            command.Parameters.AddWithValue("@LivingStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@ProcessScaledScore") Then
            command.Parameters.AddWithValue("@ProcessScaledScore", TestletDictionary("@ProcessScaledScore"))
          Else
            command.Parameters.AddWithValue("@ProcessScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@ProcessStandardError") Then
            command.Parameters.AddWithValue("@ProcessStandardError", SEDictionary("@ProcessStandardError"))
          Else
            command.Parameters.AddWithValue("@ProcessStandardError", DBNull.Value)
          End If

        ' CompScience sends the Physica, Life and Earth pairs; a testlet whose abbreviation is
        ' spelled differently produces a key that nothing here looks up, and that unit goes out as
        ' NULL.
        Case SubjectArea.CompScience

          If TestletDictionary.ContainsKey("@PhysicaScaledScore") Then
            command.Parameters.AddWithValue("@PhysicaScaledScore", TestletDictionary("@PhysicaScaledScore"))
          Else
            command.Parameters.AddWithValue("@PhysicaScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@PhysicaStandardError") Then
            command.Parameters.AddWithValue("@PhysicaStandardError", SEDictionary("@PhysicaStandardError"))
          Else
            command.Parameters.AddWithValue("@PhysicaStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@LifeScaledScore") Then
            command.Parameters.AddWithValue("@LifeScaledScore", TestletDictionary("@LifeScaledScore"))
          Else
            command.Parameters.AddWithValue("@LifeScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@LifeStandardError") Then
            command.Parameters.AddWithValue("@LifeStandardError", SEDictionary("@LifeStandardError"))
          Else
            command.Parameters.AddWithValue("@LifeStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@EarthScaledScore") Then
            command.Parameters.AddWithValue("@EarthScaledScore", TestletDictionary("@EarthScaledScore"))
          Else
            command.Parameters.AddWithValue("@EarthScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@EarthStandardError") Then
            command.Parameters.AddWithValue("@EarthStandardError", SEDictionary("@EarthStandardError"))
          Else
            command.Parameters.AddWithValue("@EarthStandardError", DBNull.Value)
          End If

        ' Reading sends the Fic, LP, NonFic and Voc pairs.
        Case SubjectArea.Reading

          If TestletDictionary.ContainsKey("@FicScaledScore") Then
            command.Parameters.AddWithValue("@FicScaledScore", TestletDictionary("@FicScaledScore"))
          Else
            command.Parameters.AddWithValue("@FicScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@FicStandardError") Then
            command.Parameters.AddWithValue("@FicStandardError", SEDictionary("@FicStandardError"))
          Else
            command.Parameters.AddWithValue("@FicStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@LPScaledScore") Then
            command.Parameters.AddWithValue("@LPScaledScore", TestletDictionary("@LPScaledScore"))
          Else
            command.Parameters.AddWithValue("@LPScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@LPStandardError") Then
            command.Parameters.AddWithValue("@LPStandardError", SEDictionary("@LPStandardError"))
          Else
            command.Parameters.AddWithValue("@LPStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@NonFicScaledScore") Then
            command.Parameters.AddWithValue("@NonFicScaledScore", TestletDictionary("@NonFicScaledScore"))
          Else
            command.Parameters.AddWithValue("@NonFicScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@NonFicStandardError") Then
            command.Parameters.AddWithValue("@NonFicStandardError", SEDictionary("@NonFicStandardError"))
          Else
            command.Parameters.AddWithValue("@NonFicStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@VocScaledScore") Then
            command.Parameters.AddWithValue("@VocScaledScore", TestletDictionary("@VocScaledScore"))
          Else
            command.Parameters.AddWithValue("@VocScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@VocStandardError") Then
            command.Parameters.AddWithValue("@VocStandardError", SEDictionary("@VocStandardError"))
          Else
            command.Parameters.AddWithValue("@VocStandardError", DBNull.Value)
          End If

        ' ReadingFoundations sends the PhAw, Phon, Text and VocRF pairs.
        Case SubjectArea.ReadingFoundations

          If TestletDictionary.ContainsKey("@PhAwScaledScore") Then
            command.Parameters.AddWithValue("@PhAwScaledScore", TestletDictionary("@PhAwScaledScore"))
          Else
            command.Parameters.AddWithValue("@PhAwScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@PhAwStandardError") Then
            command.Parameters.AddWithValue("@PhAwStandardError", SEDictionary("@PhAwStandardError"))
          Else
            command.Parameters.AddWithValue("@PhAwStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@PhonScaledScore") Then
            command.Parameters.AddWithValue("@PhonScaledScore", TestletDictionary("@PhonScaledScore"))
          Else
            command.Parameters.AddWithValue("@PhonScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@PhonStandardError") Then
            command.Parameters.AddWithValue("@PhonStandardError", SEDictionary("@PhonStandardError"))
          Else
            command.Parameters.AddWithValue("@PhonStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@TextScaledScore") Then
            command.Parameters.AddWithValue("@TextScaledScore", TestletDictionary("@TextScaledScore"))
          Else
            command.Parameters.AddWithValue("@TextScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@TextStandardError") Then
            command.Parameters.AddWithValue("@TextStandardError", SEDictionary("@TextStandardError"))
          Else
            command.Parameters.AddWithValue("@TextStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@VocRFScaledScore") Then
            command.Parameters.AddWithValue("@VocRFScaledScore", TestletDictionary("@VocRFScaledScore"))
          Else
            command.Parameters.AddWithValue("@VocRFScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@VocRFStandardError") Then
            command.Parameters.AddWithValue("@VocRFStandardError", SEDictionary("@VocRFStandardError"))
          Else
            command.Parameters.AddWithValue("@VocRFStandardError", DBNull.Value)
          End If

        ' Algebra sends eight pairs: Bfunc, Eqn, Exp, Func, Ineq, LEM, Poly and Trig.
        Case SubjectArea.Algebra

          If TestletDictionary.ContainsKey("@BfuncScaledScore") Then
            command.Parameters.AddWithValue("@BfuncScaledScore", TestletDictionary("@BfuncScaledScore"))
          Else
            command.Parameters.AddWithValue("@BfuncScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@BfuncStandardError") Then
            command.Parameters.AddWithValue("@BfuncStandardError", SEDictionary("@BfuncStandardError"))
          Else
            command.Parameters.AddWithValue("@BfuncStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@EqnScaledScore") Then
            command.Parameters.AddWithValue("@EqnScaledScore", TestletDictionary("@EqnScaledScore"))
          Else
            command.Parameters.AddWithValue("@EqnScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@EqnStandardError") Then
            command.Parameters.AddWithValue("@EqnStandardError", SEDictionary("@EqnStandardError"))
          Else
            command.Parameters.AddWithValue("@EqnStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@ExpScaledScore") Then
            command.Parameters.AddWithValue("@ExpScaledScore", TestletDictionary("@ExpScaledScore"))
          Else
            command.Parameters.AddWithValue("@ExpScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@ExpStandardError") Then
            command.Parameters.AddWithValue("@ExpStandardError", SEDictionary("@ExpStandardError"))
          Else
            command.Parameters.AddWithValue("@ExpStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@FuncScaledScore") Then
            command.Parameters.AddWithValue("@FuncScaledScore", TestletDictionary("@FuncScaledScore"))
          Else
            command.Parameters.AddWithValue("@FuncScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@FuncStandardError") Then
            command.Parameters.AddWithValue("@FuncStandardError", SEDictionary("@FuncStandardError"))
          Else
            command.Parameters.AddWithValue("@FuncStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@IneqScaledScore") Then
            command.Parameters.AddWithValue("@IneqScaledScore", TestletDictionary("@IneqScaledScore"))
          Else
            command.Parameters.AddWithValue("@IneqScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@IneqStandardError") Then
            command.Parameters.AddWithValue("@IneqStandardError", SEDictionary("@IneqStandardError"))
          Else
            command.Parameters.AddWithValue("@IneqStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@LEMScaledScore") Then
            command.Parameters.AddWithValue("@LEMScaledScore", TestletDictionary("@LEMScaledScore"))
          Else
            command.Parameters.AddWithValue("@LEMScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@LEMStandardError") Then
            command.Parameters.AddWithValue("@LEMStandardError", SEDictionary("@LEMStandardError"))
          Else
            command.Parameters.AddWithValue("@LEMStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@PolyScaledScore") Then
            command.Parameters.AddWithValue("@PolyScaledScore", TestletDictionary("@PolyScaledScore"))
          Else
            command.Parameters.AddWithValue("@PolyScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@PolyStandardError") Then
            command.Parameters.AddWithValue("@PolyStandardError", SEDictionary("@PolyStandardError"))
          Else
            command.Parameters.AddWithValue("@PolyStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@TrigScaledScore") Then
            command.Parameters.AddWithValue("@TrigScaledScore", TestletDictionary("@TrigScaledScore"))
          Else
            command.Parameters.AddWithValue("@TrigScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@TrigStandardError") Then
            command.Parameters.AddWithValue("@TrigStandardError", SEDictionary("@TrigStandardError"))
          Else
            command.Parameters.AddWithValue("@TrigStandardError", DBNull.Value)
          End If

        ' Geometry sends six pairs: Cir, Con, Geqn, GMAD, MODG and Sim.
        Case SubjectArea.Geometry

          If TestletDictionary.ContainsKey("@CirScaledScore") Then
            command.Parameters.AddWithValue("@CirScaledScore", TestletDictionary("@CirScaledScore"))
          Else
            command.Parameters.AddWithValue("@CirScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@CirStandardError") Then
            command.Parameters.AddWithValue("@CirStandardError", SEDictionary("@CirStandardError"))
          Else
            command.Parameters.AddWithValue("@CirStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@ConScaledScore") Then
            command.Parameters.AddWithValue("@ConScaledScore", TestletDictionary("@ConScaledScore"))
          Else
            command.Parameters.AddWithValue("@ConScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@ConStandardError") Then
            command.Parameters.AddWithValue("@ConStandardError", SEDictionary("@ConStandardError"))
          Else
            command.Parameters.AddWithValue("@ConStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@GeqnScaledScore") Then
            command.Parameters.AddWithValue("@GeqnScaledScore", TestletDictionary("@GeqnScaledScore"))
          Else
            command.Parameters.AddWithValue("@GeqnScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@GeqnStandardError") Then
            command.Parameters.AddWithValue("@GeqnStandardError", SEDictionary("@GeqnStandardError"))
          Else
            command.Parameters.AddWithValue("@GeqnStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@GMADScaledScore") Then
            command.Parameters.AddWithValue("@GMADScaledScore", TestletDictionary("@GMADScaledScore"))
          Else
            command.Parameters.AddWithValue("@GMADScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@GMADStandardError") Then
            command.Parameters.AddWithValue("@GMADStandardError", SEDictionary("@GMADStandardError"))
          Else
            command.Parameters.AddWithValue("@GMADStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@MODGScaledScore") Then
            command.Parameters.AddWithValue("@MODGScaledScore", TestletDictionary("@MODGScaledScore"))
          Else
            command.Parameters.AddWithValue("@MODGScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@MODGStandardError") Then
            command.Parameters.AddWithValue("@MODGStandardError", SEDictionary("@MODGStandardError"))
          Else
            command.Parameters.AddWithValue("@MODGStandardError", DBNull.Value)
          End If
          If TestletDictionary.ContainsKey("@SimScaledScore") Then
            command.Parameters.AddWithValue("@SimScaledScore", TestletDictionary("@SimScaledScore"))
          Else
            command.Parameters.AddWithValue("@SimScaledScore", DBNull.Value)
          End If
          If SEDictionary.ContainsKey("@SimStandardError") Then
            command.Parameters.AddWithValue("@SimStandardError", SEDictionary("@SimStandardError"))
          Else
            command.Parameters.AddWithValue("@SimStandardError", DBNull.Value)
          End If

      End Select

    End Sub

    Public Sub FinishAssessment(ByVal session As Session)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestFinish, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        If session.IsDemo Then
          command.Parameters.AddWithValue("@AdaptiveTestInstanceId", System.DBNull.Value)
        Else
          command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
        End If
        Dim testInstanceStatus As Integer
        ' e.g. an Active session sends the integer of AssessmentSessionStatus.Active, while a
        ' Spoiled session sends the integer of its AssessmentSpoilReason instead.
        If session.Status <> AssessmentSessionStatus.Spoiled Then
          testInstanceStatus = CInt(session.Status)
        Else
          testInstanceStatus = CInt(session.SpoilReason)
        End If
        command.Parameters.AddWithValue("@Status", testInstanceStatus)
        ' The current segment is sent as its integer value so the finished row records where the
        ' session stopped.
        command.Parameters.AddWithValue("@CurrentSegment", CInt(session.CurrentSegment))
        command.ExecuteNonQuery()
        connection.Close()
      Catch ex As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception marking assessment as finished (sessionId={0}, adaptiveTestInstanceId={1}, adaptiveTestInstanceSessionId={2}", session.Id, session.AdaptiveTestInstanceId, session.AdaptiveTestInstanceSessionId), ex)
      End Try
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="message">The content of the error message</param>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogInfo(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Error, message, ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogInfo(ByVal ex As Exception, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Info, "", ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="message">The content of the error message</param>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogWarning(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Error, message, ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogWarning(ByVal ex As Exception, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Warning, "", ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="message">The content of the error message</param>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogError(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Error, message, ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Log the error in the diagnostics application event log.
    ''' </summary>
    ''' <param name="ex">The exception (if any) that caused the error message.</param>
    ''' <remarks>
    ''' Since we are logging the error message in the database it is possible that an attacker would cause
    ''' a denial of service by intentionally causing a large amount of errors.  This method was not designed
    ''' to mitigate such an attack.  Therefore if this analysis changes the method needs to be redesigned.</remarks>
    Public Sub LogError(ByVal ex As Exception, Optional ByVal stackTrace As String = Nothing)
      CreateApplicationEvent(AppEventLevel.Error, "", ex, stackTrace)
    End Sub

    ''' <summary>
    ''' Builds a description, a "key=value; ..." data string and a stack trace from the message or
    ''' exception, then writes one application event row. Exceptions while writing the row are
    ''' swallowed, so a failing database log call does not reach the caller.
    ''' </summary>
    Public Sub CreateApplicationEvent(ByVal appEventLevel As AppEventLevel, ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal stackTrace As String = Nothing)
      Dim timeout As Boolean = False
      Dim description As String = String.Empty
      Dim errorData As String = String.Empty
      Dim errorStackTrace As String = Nothing
      Dim clientErrorCode As String = Nothing
      ' Without an exception the message is the whole description and no stack trace is taken from
      ' anywhere but the stackTrace argument.
      If ex Is Nothing Then
        description = message
      Else
        ' With an exception the message argument is not used; the description becomes ex.Message,
        ' plus ": " and the inner exception's message when there is one.
        description = ex.Message
        errorStackTrace = ex.StackTrace
        If ex.InnerException IsNot Nothing Then
          description = description + ": " + ex.InnerException.Message
          ' The inner exception's trace is used only when the outer exception has none, e.g. an
          ' exception that was constructed and passed in without ever being thrown.
          If errorStackTrace Is Nothing Then
            errorStackTrace = ex.InnerException.StackTrace
          End If
        End If
        ' ex.Data entries are joined as key=value pairs separated by "; ", e.g. two entries give
        ' "A=1; B=2".
        For Each errorKey As Object In ex.Data.Keys
          If errorData.Length = 0 Then
            errorData = errorKey.ToString() & "=" & ex.Data(errorKey).ToString()
          Else
            errorData = errorData & "; " & errorKey.ToString() & "=" & ex.Data(errorKey).ToString()
          End If
        Next
      End If

      ' Any description containing "timeout" in any letter case switches the stored event type to
      ' Timeout below, overriding the level the caller asked for.
      If description.ToLower().Contains("timeout") Then
        timeout = True
      End If

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpApplicationEventCreate, connection)

        Dim eventType As String = appEventLevel.ToString()
        If timeout Then ' to stop double logging of communication error as timeout
          eventType = "Timeout"
        End If

        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@DetectedAt", Date.Now())
        command.Parameters.AddWithValue("@EventType", eventType)
        command.Parameters.AddWithValue("@Description", description)
        If errorData IsNot Nothing Then
          command.Parameters.AddWithValue("@Data", errorData)
        Else
          command.Parameters.AddWithValue("@Data", String.Empty)
        End If
        ' An explicit stackTrace argument wins over the exception's own trace; with neither, an
        ' empty string is stored.
        If stackTrace IsNot Nothing Then
          command.Parameters.AddWithValue("@StackTrace", stackTrace)
        ElseIf errorStackTrace IsNot Nothing Then
          command.Parameters.AddWithValue("@StackTrace", errorStackTrace)
        Else
          command.Parameters.AddWithValue("@StackTrace", String.Empty)
        End If
        command.Parameters.AddWithValue("@ClientErrorCode", clientErrorCode)
        command.ExecuteNonQuery()
        connection.Close()
      Catch ex2 As Exception
        'We are going to swallow any exception in the code that is responsible for logging the exception.
      End Try
    End Sub

    ''' <summary>
    ''' Set once in the constructor; each SqlConnection in this class is created from this string.
    ''' </summary>
    Private _connectionString As String = Nothing
    Public ReadOnly Property ConnectionString() As String
      Get
        Return _connectionString
      End Get
    End Property

    ''' <summary>
    ''' Returns the browser id output for a user agent string; the value is read straight from the
    ''' parameter rather than through GetOutputInt32, so a NULL output makes the Integer conversion
    ''' throw instead of returning 0.
    ''' </summary>
    Public Function BrowserIdGet(ByVal userAgent As String) As Integer
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpBrowserGet, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@UserAgent", userAgent)
        AddOutput(command, "@BrowserId", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()

        Return CType(command.Parameters("@BrowserId").Value, Integer)
      Catch ex As SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception retrieving BroswerId for UserAgent={0}", userAgent), ex)
      End Try
    End Function

    ''' <summary>
    ''' Given the data access layer, session, scored responses, testlet definition, and testlet parameters save a
    ''' testlet score.
    ''' </summary>
    Public Sub SaveTestletScore(ByVal session As Session, ByVal testletState As ITestletState)

      'If session state is null then there is no necessity to save the score for this testlet.
      'Also if testlet is already saved, no need to save it again.
      If session.IsDemo OrElse testletState.IsSaved OrElse testletState.Responses.Count < CustomerTestSettings.MinimumTotalResponsesToPublishScore Then
        Return
      End If

      'Calculate the proficiency and standard error
      Dim proficiency As Logit = Nothing
      Dim proficiencyValue As Single
      Dim standardError As StandardError = Nothing
      Dim standardErrorValue As Single
      ' The speculative estimate is used only when the testlet did not end by meeting its desired
      ' standard error and ability cannot be calculated; in every other case the response
      ' collection's own estimate is used.
      If testletState.Outcome <> TestletOutcome.DesiredStandardErrorMet AndAlso Not testletState.Responses.CanCalculateAbility Then
        Try
          Dim lSpecdAbility As New SpeculativeAbility(testletState.Responses)
          proficiency = lSpecdAbility.Proficiency
          standardError = lSpecdAbility.StandardError
          ' The conversions to Single sit inside the Try, so a failure there is also wrapped with
          ' the testlet and session ids.
          proficiencyValue = proficiency.ToSingle()
          standardErrorValue = standardError.ToSingle()
        Catch ex As Exception
          Throw New Exception("Error calculating speculative proficiency for testlet " + testletState.AdaptiveTestletId.ToString() + " for session " + session.Id.ToString(), ex)
        End Try
      Else
        Try
          proficiency = testletState.Responses.Proficiency
          standardError = testletState.Responses.StandardError
          proficiencyValue = proficiency.ToSingle()
          standardErrorValue = standardError.ToSingle()
        Catch ex As Exception
          Throw New Exception("Error calculating proficiency for testlet " + testletState.AdaptiveTestletId.ToString() + " for session " + session.Id.ToString(), ex)
        End Try
      End If

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        'Serve up this query
        Dim command As New System.Data.SqlClient.SqlCommand(Sp2TestletScoreInsert, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
        command.Parameters.AddWithValue("@AdaptiveTestletId", testletState.AdaptiveTestletId)
        command.Parameters.AddWithValue("@Outcome", CType(testletState.Outcome, Integer))
        command.Parameters.AddWithValue("@TotalItems", testletState.Responses.Count)
        command.Parameters.AddWithValue("@CorrectItems", testletState.Responses.CorrectItems)
        command.Parameters.AddWithValue("@Proficiency", proficiencyValue)
        command.Parameters.AddWithValue("@StandardError", standardErrorValue)
        ' Sums of the per-passage word counts and read times for this testlet;
        ' GetOverallReadingRate sums the same lists across all completed testlets.
        command.Parameters.AddWithValue("@PassageWordCount", testletState.PassageWordCounts.Sum)
        command.Parameters.AddWithValue("@PassageReadTime", testletState.PassageReadTimes.Sum)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch ex As Data.SqlClient.SqlException
        'If the exception results from a duplicate primary key, a different algorithm is used.
        If IsPrimaryKeyViolation(ex) Then
          HandleDuplicateTestletScore(session, testletState)
        Else
          Throw New Exception(String.Format("Sql exception saving testlet score for sessionId={0}, testletId={1}", session.Id, testletState.AdaptiveTestletId), ex)
        End If
      End Try
    End Sub

    Private Sub HandleDuplicateTestletScore(ByVal session As Session, ByVal testletState As ITestletState)
    End Sub

    ''' <summary>
    ''' Detects a duplicate key by searching the exception message for SQL Server's primary key
    ''' text, so the result depends on the server's message wording and language.
    ''' </summary>
    Private Function IsPrimaryKeyViolation(ByVal exception As System.Data.SqlClient.SqlException) As Boolean
      If exception.Message.Contains("Violation of PRIMARY KEY constraint") Then
        Return True
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' Inserts an irregularity row stamped with the current server-side application time; a
    ''' duplicate key is ignored, so recording the same irregularity twice is not an error.
    ''' </summary>
    Public Sub RecordAssessmentIrregularity(ByVal adaptiveTestInstanceId As Integer, ByVal reason As String)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpTestIrregularityCreate, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", adaptiveTestInstanceId)
        command.Parameters.AddWithValue("@DetectedAt", Date.Now)
        command.Parameters.AddWithValue("@Reason", reason)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch sqlEx As Data.SqlClient.SqlException
        If Not IsPrimaryKeyViolation(sqlEx) Then
          Throw New Exception(String.Format("Sql exception recording assessment irregularity for adaptiveTestInstanceId={0}: {1}", adaptiveTestInstanceId, reason), sqlEx)
        End If
      End Try
    End Sub

    Public Function SaveItemResponse(ByVal session As Session, ByVal response As ScoredResponse) As Boolean
      If session.IsDemo Then
        Return True
      Else
        Try
          Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
          connection.Open()

          Dim command As New System.Data.SqlClient.SqlCommand(Sp2SaveItemResponse, connection)

          command.CommandType = CommandType.StoredProcedure
          command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
          command.Parameters.AddWithValue("@AdaptiveItemId", response.AdaptiveItemId)
          command.Parameters.AddWithValue("@AdaptiveContentBuildId", response.AdaptiveContentBuildId)
          command.Parameters.AddWithValue("@AdaptiveTestInstanceId", response.AdaptiveTestInstanceId)
          command.Parameters.AddWithValue("@AdaptiveTestInstanceSessionId", response.AdaptiveTestInstanceSessionId)

          command.Parameters.AddWithValue("@AdaptiveTestletId", response.AdaptiveTestletId)
          command.Parameters.AddWithValue("@TestletSequence", response.SequenceInTestlet)
          command.Parameters.AddWithValue("@AnsweredAt", response.AnsweredAt)
          If response.TimeToLoad <> 0 Then
            command.Parameters.AddWithValue("@TimeToLoad", response.TimeToLoad)
          Else
            command.Parameters.AddWithValue("@TimeToLoad", DBNull.Value)
          End If
          If response.TimeToLoad <> 0 Then
            command.Parameters.AddWithValue("@TimeToRead", response.TimeToRead)
          Else
            command.Parameters.AddWithValue("@TimeToRead", DBNull.Value)
          End If
          If response.TimeToLoad <> 0 Then
            command.Parameters.AddWithValue("@TimeToAnswer", response.TimeToAnswer)
          Else
            command.Parameters.AddWithValue("@TimeToAnswer", DBNull.Value)
          End If
          ' GetAnswerType gives the answer code that ReloadSessionState later maps back to Correct
          ' or a foil when replaying responses.
          command.Parameters.AddWithValue("@Answer", response.GetAnswerType())
          command.Parameters.AddWithValue("@Letter", response.Letter)

          ' A Nothing parameter value would leave the parameter unsupplied to the procedure, so
          ' DBNull is sent to pass SQL NULL for a missing answer string or XML.
          If response.AnswerString IsNot Nothing Then
            command.Parameters.AddWithValue("@AnswerString", response.AnswerString)
          Else
            command.Parameters.AddWithValue("@AnswerString", DBNull.Value)
          End If

          If response.AnswerXml IsNot Nothing Then
            command.Parameters.AddWithValue("@AnswerXml", response.AnswerXml)
          Else
            command.Parameters.AddWithValue("@AnswerXml", DBNull.Value)
          End If

          AddOutput(command, "@TestInstanceStatus", SqlDbType.Int)
          command.CommandTimeout = MagicNumberForTimeout
          command.ExecuteNonQuery()
          connection.Close()

          ' The output is read after ExecuteNonQuery; a NULL status maps to 0 and is treated as
          ' success.
          Dim errorCode As Integer = GetOutputInt32(command, "@TestInstanceStatus")
          If errorCode <> 0 Then
            Select Case errorCode
              ' Code 1 is cast to AssessmentSessionStatus, the spoil reason is cleared, and
              ' control falls through to Return False.
              Case 1 'invalid item response
                session.Status = CType(errorCode, AssessmentSessionStatus)
                session.SpoilReason = AssessmentSpoilReason.NotSpoiled
              ' Codes 2 and 3 are cast to status values and still return True, so a repeat answer
              ' is not reported to the caller as a failed save.
              Case 2, 3 'already answered this item
                session.Status = CType(errorCode, AssessmentSessionStatus)
                session.SpoilReason = AssessmentSpoilReason.NotSpoiled
                Return True
              ' e.g. code 7 sets Status to Spoiled and SpoilReason to the AssessmentSpoilReason
              ' whose value is 7; the caller then sees False.
              Case Else
                session.Status = AssessmentSessionStatus.Spoiled
                session.SpoilReason = CType(errorCode, AssessmentSpoilReason)
            End Select

            Return False
          End If
          Return True
        Catch sqlEx As Data.SqlClient.SqlException
          ' A duplicate key means the response row is already stored, so the method returns True;
          ' other SqlExceptions are wrapped with the session and item ids.
          If Not IsPrimaryKeyViolation(sqlEx) Then
            Throw New Exception(String.Format("Sql exception saving item response for sessionId={0}, itemId={1}", session.Id, response.AdaptiveItemId), sqlEx)
          End If
          Return True
        End Try
      End If
    End Function

    ''' <summary>
    ''' Same status handling as SaveItemResponse, but for a trial item: it also sends the student
    ''' and the preliminary proficiency as Single, and sends the three timing values as given, with
    ''' no NULL substitution.
    ''' </summary>
    Public Function SaveTrialItemResponse(ByVal session As Session, ByVal response As ScoredResponse, ByVal proficiency As Logit) As Boolean
      If session.IsDemo Then
        Return True
      End If

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        'Serve up this query
        Dim command As New System.Data.SqlClient.SqlCommand(Sp2SaveTrialItemResponse, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        command.Parameters.AddWithValue("@AdaptiveTrialItemId", response.AdaptiveTrialItemId)
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        command.Parameters.AddWithValue("@AdaptiveTestInstanceSessionId", response.AdaptiveTestInstanceSessionId)
        ' The proficiency passed in by the caller is stored with the trial response as a Single.
        command.Parameters.AddWithValue("@PreliminaryProficiency", proficiency.ToSingle())
        command.Parameters.AddWithValue("@AnsweredAt", response.AnsweredAt)
        command.Parameters.AddWithValue("@TimeToLoad", response.TimeToLoad)
        command.Parameters.AddWithValue("@TimeToRead", response.TimeToRead)
        command.Parameters.AddWithValue("@TimeToAnswer", response.TimeToAnswer)
        command.Parameters.AddWithValue("@Answer", response.GetAnswerType())
        command.Parameters.AddWithValue("@Letter", response.Letter)
        If response.AnswerString IsNot Nothing Then
          command.Parameters.AddWithValue("@AnswerString", response.AnswerString)
        Else
          command.Parameters.AddWithValue("@AnswerString", DBNull.Value)
        End If

        If response.AnswerXml IsNot Nothing Then
          command.Parameters.AddWithValue("@AnswerXml", response.AnswerXml)
        Else
          command.Parameters.AddWithValue("@AnswerXml", DBNull.Value)
        End If

        AddOutput(command, "@TestInstanceStatus", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()

        Dim errorCode As Integer = GetOutputInt32(command, "@TestInstanceStatus")
        If errorCode <> 0 Then
          Select Case errorCode
            Case 1 'invalid item response
              session.Status = CType(errorCode, AssessmentSessionStatus)
              session.SpoilReason = AssessmentSpoilReason.NotSpoiled
            Case 2, 3 'already answered this item
              session.Status = CType(errorCode, AssessmentSessionStatus)
              session.SpoilReason = AssessmentSpoilReason.NotSpoiled
              Return True
            Case Else
              session.Status = AssessmentSessionStatus.Spoiled
              session.SpoilReason = CType(errorCode, AssessmentSpoilReason)
          End Select

          Return False
        End If
        Return True
      Catch sqlEx As Data.SqlClient.SqlException
        If Not IsPrimaryKeyViolation(sqlEx) Then
          Throw New Exception(String.Format("Sql exception saving trial item response for sessionId={0}, itemId={1}", session.Id, response.AdaptiveItemId), sqlEx)
        End If
        Return True
      End Try
    End Function

    ''' <summary>
    ''' Loads ids of items the student saw in past tests of this area, passages when the area needs
    ''' them, and completed-passage flags, and wraps them in an AssessmentHistory. Result sets are
    ''' read in order: items, passages only when requested, then completed passages.
    ''' </summary>
    Public Function GetStudentHistory(ByVal session As Session) As AssessmentHistory
      Dim passageCollection As New ItemHistoryCollection
      Dim itemCollection As New ItemHistoryCollection
      Dim completedPassageCollection As New ItemHistoryCollection

      'Determine whether passage information must be loaded for the past test items.
      Dim loadPassages As Boolean = (session.AreaId = 5 OrElse session.AreaId = 25)

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        'Serve up this query
        Dim command As New System.Data.SqlClient.SqlCommand(SpItemHistoryList, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        command.Parameters.AddWithValue("@AreaId", session.AreaId)
        If loadPassages Then
          command.Parameters.AddWithValue("@LoadPassages", "T"c)
        Else
          command.Parameters.AddWithValue("@LoadPassages", "F"c)
        End If
        command.CommandTimeout = MagicNumberForTimeout

        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)

        'Read items
        While reader.Read()
          itemCollection.Add(reader.GetInt32(0))
        End While

        'Read passages (if applicable)
        If loadPassages Then
          ' NextResult is called here only for passage loads, so the read order below relies on
          ' the procedure returning this extra set only when @LoadPassages is "T".
          reader.NextResult()
          While reader.Read()
            passageCollection.Add(reader.GetInt32(0))
          End While
        End If

        'Read completed passages
        reader.NextResult()
        ' Each row's id in column 0 is added to the item list; when column 1 is "T" in any letter
        ' case, the id is also recorded as a completed passage.
        While reader.Read()
          Dim pid As Integer = reader.GetInt32(0)
          itemCollection.Add(pid)
          'has completed passage
          If reader.GetString(1).ToUpper().Equals("T") Then
            completedPassageCollection.Add(pid)
          End If
        End While

        reader.Close()
        Return New AssessmentHistory(itemCollection, passageCollection, completedPassageCollection)
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception retrieving student history for sessionId={0}, studentId={1}", session.Id, session.StudentId), sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for id 0; otherwise a passage struct with only the id set, zero counts and
    ''' difficulties, and its last flag True, where passages loaded into an item pool get False.
    ''' </summary>
    Public Function LoadTrialPassage(ByVal trialPassageId As Long) As AdaptivePassageStruct
      If trialPassageId = 0 Then 'no passage needed
        Return Nothing
      Else
        Return New AdaptivePassageStruct(trialPassageId, 0, 0D, 0D, 0D, True)
      End If
    End Function

    Public Function FindContentViewerItem(ByVal session As Session, ByVal itemId As Integer?) As AdaptiveItemStruct
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpContentViewerNextItemFind, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        command.Parameters.AddWithValue("@AreaId", session.AreaId)
        command.Parameters.AddWithValue("@GradeLevel", session.ActualGradeLevel.ToString())
        If Not itemId.HasValue Then
          command.Parameters.AddWithValue("@CurrentItemId", DBNull.Value)
        Else
          command.Parameters.AddWithValue("@CurrentItemId", itemId.Value)
        End If

        command.Parameters.AddWithValue("@Reverse", 0)
        AddOutput(command, "@NextItem", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()

        Return New AdaptiveItemStruct(GetOutputInt32(command, "@NextItem"), 0, 0, 0, 0D, 0D, EItemTypes.Unspecified, False, Nothing, False, False)
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception("Sql exception finding a content viewer item passage for unitId={0}, gradeLevel={1}", sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Finds a trial passage number for a unit and grade; a NULL or 0 output becomes Nothing
    ''' through LoadTrialPassage, which callers treat as no passage.
    ''' </summary>
    Public Function FindTrialPassage(ByVal unitId As Integer, ByVal gradeLevel As GradeLevel) As AdaptivePassageStruct
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpTrialPassageFind, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@UnitId", unitId)
        command.Parameters.AddWithValue("@GradeLevel", gradeLevel.ToString())
        AddOutput(command, "@PassageNumber", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()

        Return LoadTrialPassage(GetOutputInt32(command, "@PassageNumber"))
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception finding trial passage for unitId={0}, gradeLevel={1}", unitId, gradeLevel), sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Asks for a trial item near the given proficiency for the student, unit, passage, grade and
    ''' screen accommodation; an item number of 0, including a NULL output, returns Nothing so
    ''' callers can skip trial items.
    ''' </summary>
    Public Function FindTrialItem(ByVal context As IGlobalContext, ByVal session As ISession, ByVal testlet As AdaptiveTestletParameters, ByVal proficiency As Logit, ByVal adaptivePassageId As Long) As AdaptiveItemStruct
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpTrialItemFind, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        command.Parameters.AddWithValue("@AreaId", session.AreaId)
        command.Parameters.AddWithValue("@UnitId", testlet.UnitId)
        command.Parameters.AddWithValue("@AdaptivePassageId", adaptivePassageId)
        command.Parameters.AddWithValue("@GradeLevel", session.ActualGradeLevel.ToString())
        command.Parameters.AddWithValue("@Proficiency", proficiency.ToSingle())
        ' ScreenAccommodation is passed as the enum, and AddWithValue infers the SQL type from the
        ' enum's underlying integer type.
        command.Parameters.AddWithValue("@ScreenAccommodationId", session.ScreenAccommodation)

        AddOutput(command, "@AdaptiveTrialItemId", SqlDbType.Int)
        AddOutput(command, "@AdaptiveItemNumber", SqlDbType.Int)
        AddOutput(command, "@AdaptivePassageNumber", SqlDbType.Int)
        AddOutput(command, "@AdaptiveSkillId", SqlDbType.Int)
        ' No CommandTimeout is assigned on this command, so the SqlCommand default applies rather
        ' than MagicNumberForTimeout.
        command.ExecuteNonQuery()
        connection.Close()

        Dim adaptiveItemNumber As Integer = GetOutputInt32(command, "@AdaptiveItemNumber")
        If adaptiveItemNumber = 0 Then
          Return Nothing 'no items found
        End If

        Return New AdaptiveItemStruct(adaptiveItemNumber, _
                                      GetOutputInt32(command, "@AdaptivePassageNumber"), _
                                      GetOutputInt32(command, "@AdaptiveSkillId"), _
                                      GetOutputInt32(command, "@AdaptiveTrialItemId"))
      Catch ex As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception finding trial item for testletId={0}, proficiency={1}", testlet.AdaptiveTestletId, proficiency), ex)
      End Try
    End Function

    ''' <summary>
    ''' Inserts a rescore record for the test instance; a SqlException is wrapped with the instance
    ''' id and rethrown.
    ''' </summary>
    Public Sub MarkAssessmentForRescore(ByVal adaptiveTestInstanceId As Integer)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpTestRescoreInsert, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", adaptiveTestInstanceId)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception marking adaptiveTestInstance (id={0}) for rescore", adaptiveTestInstanceId), sqlEx)
      End Try
    End Sub

    ''' <summary>
    ''' Returns the skill list for the customer's cache key at this grade, loading it on a miss.
    ''' Because the loaded value is computed before GetOrAdd, concurrent first calls can each query
    ''' the database, but GetOrAdd keeps a single stored collection and returns it.
    ''' </summary>
    Public Function LoadSkills(ByVal customerSettings As ICustomerTestSettings, ByVal gradeLevel As GradeLevel) As AdaptiveSkillCollection
      Dim key As String

      key = customerSettings.GetSkillCacheKey(gradeLevel)

      If Not _skills.ContainsKey(key) Then
        Return _skills.GetOrAdd(key, LoadSkillsFromDatabase(customerSettings, gradeLevel))
      End If
      Return _skills(key)
    End Function

    ''' <summary>
    ''' Filters skills by area, grade, alignment guide and grade range, passing the three Boolean
    ''' settings as "T"/"F" chars; each row becomes a skill struct flagged by whether
    ''' SkillInStandard is "T".
    ''' </summary>
    Private Function LoadSkillsFromDatabase(ByVal customerSettings As ICustomerTestSettings, ByVal gradeLevel As GradeLevel) As AdaptiveSkillCollection
      Dim skillList As New AdaptiveSkillCollection

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpSkillList, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AreaId", customerSettings.AreaId)
        command.Parameters.AddWithValue("@GradeLevel", gradeLevel.ToString())
        command.Parameters.AddWithValue("@CurriculumAlignmentGuideId", customerSettings.CurriculumAlignmentGuideId)
        command.Parameters.AddWithValue("@GradeLevelRange", customerSettings.GradeLevelRange)
        If customerSettings.LimitGradeLevel Then
          command.Parameters.AddWithValue("@LimitGradeLevel", "T"c)
        Else
          command.Parameters.AddWithValue("@LimitGradeLevel", "F"c)
        End If

        If customerSettings.UseAlignmentGradeLevel Then
          command.Parameters.AddWithValue("@UseAlignmentGradeLevel", "T"c)
        Else
          command.Parameters.AddWithValue("@UseAlignmentGradeLevel", "F"c)
        End If

        If customerSettings.ShowOnlySkillsInStandard Then
          command.Parameters.AddWithValue("@ShowOnlySkillsInStandard", "T"c)
        Else
          command.Parameters.AddWithValue("@ShowOnlySkillsInStandard", "F"c)
        End If

        command.CommandTimeout = MagicNumberForTimeout
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        'Read skills
        While reader.Read()
          ' reader.Item returns Object, so Equals("T") is True only when the column comes back as
          ' a string exactly equal to uppercase "T".
          If reader.Item(reader.GetOrdinal("SkillInStandard")).Equals("T") Then
            skillList.Add(New AdaptiveSkillStruct(CInt(reader.Item(reader.GetOrdinal("AdaptiveSkillId"))), True))
          Else
            skillList.Add(New AdaptiveSkillStruct(CInt(reader.Item(reader.GetOrdinal("AdaptiveSkillId"))), False))
          End If
        End While
        reader.Close()
        Return skillList
      Catch ex As Exception
        ' This handler catches Exception, so any failure, not only SQL ones, is wrapped with the
        ' customer, area and grade.
        Throw New Exception(String.Format("Sql exception retrieving skill list for customerId={0}, areaId={1}, gradeLevel={2}", customerSettings.CustomerId, customerSettings.AreaId, gradeLevel), ex)
      End Try
    End Function

    ''' <summary>
    ''' With in-memory state the scaled score comes from the current overall estimate, speculative
    ''' when ability cannot be calculated yet; without state it is built from the proficiency stored
    ''' in the database for the session.
    ''' </summary>
    Public Function GetAssessmentSessionScaledScore(ByVal session As Session) As ScaledScore
      If session.State IsNot Nothing Then
        If session.State.EntireTest.CanCalculateAbility Then
          Return New ScaledScore(session.State.EntireTest.Proficiency, session.AreaId)
        Else
          Return New ScaledScore(New SpeculativeAbility(session.State.EntireTest).Proficiency, session.AreaId)
        End If
      Else
        Try
          Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
          connection.Open()

          'Serve up this query
          Dim command As New System.Data.SqlClient.SqlCommand(SpAssessmentProficiencyLoad, connection)
          command.CommandType = CommandType.StoredProcedure
          command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
          AddOutput(command, "@Proficiency", SqlDbType.Real)
          command.ExecuteNonQuery()
          connection.Close()
          ' A NULL stored proficiency makes GetOutputLogit return Nothing, and that Nothing is
          ' what ScaledScore receives.
          Return New ScaledScore(GetOutputLogit(command, "@Proficiency"), session.AreaId)
        Catch sqlEx As Data.SqlClient.SqlException
          Throw New Exception(String.Format("Sql exception retrieving proficiency rating for session {0}.", session.Id), sqlEx)
        End Try
      End If
    End Function

    ''' <summary>
    ''' Loads the proficiency, owning student and area for a session id, and throws unless the
    ''' owning student matches studentId. The scaling uses the area from the database, not one
    ''' supplied by the caller.
    ''' </summary>
    Public Function GetAssessmentSessionScaledScore(ByVal sessionId As Long, ByVal studentId As Integer) As ScaledScore
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        'Serve up this query
        Dim command As New System.Data.SqlClient.SqlCommand(SpStudentAssessmentProficiencyLoad, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", sessionId)
        AddOutput(command, "@Proficiency", SqlDbType.Real)
        AddOutput(command, "@StudentId", SqlDbType.Int)
        AddOutput(command, "@AreaId", SqlDbType.Int)
        command.ExecuteNonQuery()
        connection.Close()

        'Confirm that this student has access to the session
        If GetOutputInt32(command, "@StudentId") <> studentId Then
          ' This is a plain Exception, not a SqlException, so it leaves through the handler below
          ' without being wrapped again.
          Throw New Exception(String.Format("Sql exception retrieving proficiency rating for session ID {0}, student ID {1}. Student does not have access to session.", sessionId, studentId))
        End If

        Return New ScaledScore(GetOutputLogit(command, "@Proficiency"), GetOutputInt32(command, "@AreaId"))
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception retrieving proficiency rating for session ID {0}, student ID {1}.", sessionId, studentId), sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Cached per customer and area through CacheManager; any failure, including exceptions from
    ''' the loader, is wrapped once more with the customer id.
    ''' </summary>
    Public Function LoadCustomerTestSettings(ByVal customerId As Integer, ByVal areaId As Integer) As CustomerTestSettings
      Try
        Return CacheManager.Load(Of CustomerTestSettings)(CustomerTestSettings.CreateCacheId(customerId, areaId), New LoadCustomerDelegate(AddressOf LoadCustomerTestSettingsFromDatabase), customerId, areaId)
      Catch ex As Exception
        Throw New Exception("Error retrieving customer test settings from cache for customerId=" + customerId.ToString(), ex)
      End Try
    End Function

    Private Function LoadCustomerTestSettingsFromDatabase(ByVal customerId As Integer, ByVal areaId As Integer) As CustomerTestSettings
      Dim customer As CustomerTestSettings

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()
        Dim command As New System.Data.SqlClient.SqlCommand(SpCustomerTestingSettingsLoad, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@CustomerId", customerId)
        command.Parameters.AddWithValue("@AreaId", areaId)
        AddOutput(command, "@AdaptiveTestDefinitionId", SqlDbType.Int)
        AddOutput(command, "@AdaptiveContentBuildId", SqlDbType.Int)
        AddOutput(command, "@CurriculumAlignmentGuideId", SqlDbType.Int)
        AddOutput(command, "@AdaptiveTestingIrregularityOption", SqlDbType.Int)
        AddOutput(command, "@IsPaying", SqlDbType.Char, 1)
        AddOutput(command, "@IsDemo", SqlDbType.Char, 1)
        AddOutput(command, "@IsNational", SqlDbType.Char, 1)
        AddOutput(command, "@UseProficiencyForRetests", SqlDbType.Char, 1)
        AddOutput(command, "@UseAlignmentGradeLevel", SqlDbType.Char, 1)
        AddOutput(command, "@ShowOnlySkillsInStandard", SqlDbType.Char, 1)
        AddOutput(command, "@LimitGradeLevel", SqlDbType.Char, 1)
        AddOutput(command, "@ShowResults", SqlDbType.Char, 1) 'Show results

        AddOutput(command, "@GradeLevelRange", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
        customer = New CustomerTestSettings
        customer.AreaId = areaId
        customer.CustomerId = customerId
        customer.AdaptiveTestDefinitionId = GetOutputInt32(command, "@AdaptiveTestDefinitionId")
        customer.AdaptiveContentBuildId = GetOutputInt32(command, "@AdaptiveContentBuildId")
        customer.CurriculumAlignmentGuideId = GetOutputInt32(command, "@CurriculumAlignmentGuideId")
        customer.GradeLevelRange = GetOutputInt32(command, "@GradeLevelRange")
        ' The @IsNational output fills HasNationalCag; the names differ, so the mapping here is
        ' the only link between them.
        customer.HasNationalCag = GetOutputBool(command, "@IsNational", True)
        customer.IsPaying = GetOutputBool(command, "@IsPaying", True)
        customer.IsDemo = GetOutputBool(command, "@IsDemo", False)
        customer.LimitGradeLevel = GetOutputBool(command, "@LimitGradeLevel", True)
        customer.ShowOnlySkillsInStandard = GetOutputBool(command, "@ShowOnlySkillsInStandard", True)
        customer.UseAlignmentGradeLevel = GetOutputBool(command, "@UseAlignmentGradeLevel", True)
        customer.UseProficiencyForRetests = GetOutputBool(command, "@UseProficiencyForRetests", True)

        ' The irregularity option integer is cast straight to the enum; a NULL output becomes 0.
        customer.IrregularityDetectionOption = CType(GetOutputInt32(command, "@AdaptiveTestingIrregularityOption"), IrregularityDetectionOption)
        customer.ShowResults = GetOutputBool(command, "@ShowResults", False)

        ' A definition id of 0, including a NULL output, means the customer has no adaptive
        ' settings for the area; this plain Exception is not caught by the SqlException handler
        ' and so is not wrapped here.
        If customer.AdaptiveTestDefinitionId = 0 Then
          Throw New Exception(String.Format("No adaptive test settings found for customerId={0}, areaId={1}", customerId, areaId))
        End If
        Return customer
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception retrieving customer seetings for customerId={0}, areaId={1}", customerId, areaId), sqlEx)
      End Try
    End Function
    ''' <summary>
    ''' Set all the meta attributes values for the information
    ''' </summary>
    ''' <param name="customerId">CustomerId - </param>
    ''' <param name="organizationId">OrganzizationId = </param>
    ''' <param name="areaId">Currently always 1 for formField and adaptiveTestDefinitionId and contentBuildID and startOverrideShift =  </param>
    ''' <returns>CustomerTestSettings</returns>
    ''' <remarks></remarks>
    Public Function LoadMultiCAGCustomerTestSettings(ByVal customerId As Integer, ByVal organizationId As Integer, ByVal areaId As Integer) As CustomerTestSettings
      Try
        Return CacheManager.Load(Of CustomerTestSettings)(CustomerTestSettings.CreateCacheId(customerId, organizationId, areaId), New LoadMultiCAGCustomerDelegate(AddressOf LoadMultiCAGCustomerTestSettingsFromDatabase), customerId, organizationId, areaId)
      Catch ex As Exception
        Throw New Exception("Error retrieving customer test settings from cache for customerId=" + customerId.ToString(), ex)
      End Try
    End Function

    ''' <summary>
    ''' Builds settings from XML instead of a query: area, customer, definition and content build
    ''' are fixed at 1, grade range at 14, and several flags are set directly, while CAGID and IID
    ''' come from the result document root and four flags from the DOptn attribute.
    ''' </summary>
    Private Function LoadMultiCAGCustomerTestSettingsFromDatabase(ByVal customerId As Integer, ByVal organizationId As Integer, ByVal areaId As Integer) As CustomerTestSettings
      Dim customer As CustomerTestSettings

      Try

        Dim resultElement As XmlElement = _resultGroup.OwnerDocument.DocumentElement

        ' DOptn is parsed as a 64-bit option word; a missing attribute gives 0, which turns all
        ' four flags below off.
        Dim doption1 As Long = Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultElement, "DOptn", "0"))

        customer = New CustomerTestSettings
        customer.AreaId = 1
        customer.CustomerId = 1
        customer.AdaptiveTestDefinitionId = 1
        customer.AdaptiveContentBuildId = 1
        customer.CurriculumAlignmentGuideId = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultElement, "CAGID", "0"))
        customer.GradeLevelRange = 14
        customer.HasNationalCag = True
        customer.IsPaying = True
        customer.IsDemo = False
        ' Each flag is True only when every bit of its mask is set in doption1; the four masks are
        ' distinct, so each flag reads its own mask independently of the others.
        customer.LimitGradeLevel = (doption1 And 274877906944L) = 274877906944L
        customer.ShowOnlySkillsInStandard = (doption1 And 68719476736L) = 68719476736L
        customer.UseAlignmentGradeLevel = (doption1 And 549755813888L) = 549755813888L
        customer.UseProficiencyForRetests = (doption1 And 137438953472L) = 137438953472L

        ' IID is converted with CInt and cast to the enum; a missing attribute gives 0.
        customer.IrregularityDetectionOption = CType(CInt(VELTADORUtility.GetAttributeValue(resultElement, "IID", "0")), IrregularityDetectionOption)
        customer.ShowResults = True

        If customer.AdaptiveTestDefinitionId = 0 Then
          Throw New Exception(String.Format("No adaptive test settings found for customerId={0}, areaId={1}", customerId, areaId))
        End If
        Return customer

      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception retrieving customer seetings for customerId={0}, areaId={1}", customerId, areaId), sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Cached per organization through CacheManager; failures, including those from the loader, are
    ''' wrapped with the organization id.
    ''' </summary>
    Public Function LoadOrganizationTestSettings(ByVal organizationId As Integer) As OrganizationTestSettings
      Try
        Return CacheManager.Load(Of OrganizationTestSettings)(OrganizationTestSettings.CreateCacheId(organizationId), New LoadOrganizationDelegate(AddressOf LoadOrganizationTestSettingsFromDatabase), organizationId)
      Catch ex As Exception
        Throw New Exception("Error retrieving organization test settings from cache for organizationId=" + organizationId.ToString(), ex)
      End Try
    End Function

    ''' <summary>
    ''' Reads five result sets in order: allowed testing times, allowed networks, administered and
    ''' restricted areas, content viewer and record-events flags, and grade-based area restrictions.
    ''' Adding, removing or reordering a set in the procedure requires matching NextResult calls
    ''' here.
    ''' </summary>
    Public Function LoadOrganizationTestSettingsFromDatabase(ByVal organizationId As Integer) As OrganizationTestSettings
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpOrganizationTestingSettingsLoad, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@OrganizationId", organizationId)
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim organization As New OrganizationTestSettings(organizationId)

        'Read test bank allowed time information.
        While reader.Read()
          ' The two calls differ only in the last argument, True when ObservesDst is exactly "T";
          ' the time columns are tinyint, read with GetByte, and the offset is read as Decimal.
          If reader.GetString(reader.GetOrdinal("ObservesDst")).Equals("T") Then
            organization.AddAllowedTime(reader.GetByte(reader.GetOrdinal("DayOfWeek")),
                                        reader.GetByte(reader.GetOrdinal("BeginHour")),
                                        reader.GetByte(reader.GetOrdinal("BeginMinute")),
                                        reader.GetByte(reader.GetOrdinal("EndHour")),
                                        reader.GetByte(reader.GetOrdinal("EndMinute")),
                                        reader.GetDecimal(reader.GetOrdinal("TimeZoneOffset")), True)
          Else
            organization.AddAllowedTime(reader.GetByte(reader.GetOrdinal("DayOfWeek")),
                                        reader.GetByte(reader.GetOrdinal("BeginHour")),
                                        reader.GetByte(reader.GetOrdinal("BeginMinute")),
                                        reader.GetByte(reader.GetOrdinal("EndHour")),
                                        reader.GetByte(reader.GetOrdinal("EndMinute")),
                                        reader.GetDecimal(reader.GetOrdinal("TimeZoneOffset")), False)
          End If

        End While

        'Read network allowed information.
        reader.NextResult()
        While reader.Read()
          ' Each allowed network is stored as a network id and subnet mask string pair.
          organization.AddAllowedNetwork(reader.GetString(reader.GetOrdinal("NetworkId")),
                                         reader.GetString(reader.GetOrdinal("SubnetMask")))
        End While

        'Read areas administering and restricted.
        reader.NextResult()
        While reader.Read()
          Dim areaId As Integer = reader.GetInt32(reader.GetOrdinal("AreaId"))
          organization.AreaIds.Add(areaId)
          ' Every area row goes into AreaIds; only rows whose RequireSecureClient is "T" are also
          ' added to RestrictedAreaIds.
          If reader.GetString(reader.GetOrdinal("RequireSecureClient")).Equals("T") Then
            organization.RestrictedAreaIds.Add(areaId)
          End If
        End While

        'Read content viewer and record events
        reader.NextResult()
        ' Each row overwrites both flags, so with several rows the last one wins and with no rows
        ' the defaults of OrganizationTestSettings stay.
        While reader.Read()
          organization.IsContentViewer = reader.GetString(0).Equals("T")
          organization.RecordEvents = reader.GetString(1).Equals("T")
        End While

        'Read grade based areas restricted.
        reader.NextResult()
        While reader.Read()
          Dim gradeLevelFrom As String = String.Empty
          Dim gradeLevelTo As String = String.Empty

          If Not reader.IsDBNull(reader.GetOrdinal("GradeLevelFrom")) Then
            gradeLevelFrom = reader.GetString(reader.GetOrdinal("GradeLevelFrom"))
          End If

          If Not reader.IsDBNull(reader.GetOrdinal("GradeLevelTo")) Then
            gradeLevelTo = reader.GetString(reader.GetOrdinal("GradeLevelTo"))
          End If

          ' Ranges are stored as "from,to" strings with NULL ends empty, e.g. from "3" and a NULL
          ' to give "3,".
          organization.GradeBasedRestrictedAreaIds.Add(reader.GetInt32(reader.GetOrdinal("AreaId")), String.Format("{0},{1}", gradeLevelFrom, gradeLevelTo))
        End While

        reader.Close()
        Return organization
      Catch sqlEx As SqlClient.SqlException
        Throw New Exception("Error retrieving organization test settings from database for organizationId=" + organizationId.ToString(), sqlEx)
      End Try
    End Function

    ''Get Support Contact (Teacher and School) for a customer/organization
    Public Function LoadOrganizationSupportContactInfo(ByVal organizationId As Integer) As OrganizationSupportContactInfo
      ' Cached per organization through CacheManager; failures are wrapped with the organization
      ' id.
      Try
        Return CacheManager.Load(Of OrganizationSupportContactInfo)(OrganizationSupportContactInfo.CreateCacheId(organizationId), New LoadOrganizationSupportContactInfoDelegate(AddressOf LoadOrganizationSupportContactInfoFromDatabase), organizationId)
      Catch ex As Exception
        Throw New Exception("Error retrieving organization support contacts information from cache for organizationId=" + organizationId.ToString(), ex)
      End Try
    End Function
    ''Get Support Contact (Teacher and School) for a customer/organization from database
    Public Function LoadOrganizationSupportContactInfoFromDatabase(ByVal organizationId As Integer) As OrganizationSupportContactInfo
      ' Builds one SupportContactInfo per row; NULL name, email and phone columns become empty
      ' strings, while HierarchyLevel and OrganizationType must be non-NULL or GetInt32 and
      ' GetString throw.
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpOrganizationSupportContactInfoLoad, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@OrganizationId", organizationId)
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim organizationInfo As New OrganizationSupportContactInfo(organizationId)

        While reader.Read()
          Dim hierarchyLevel As Integer = reader.GetInt32(reader.GetOrdinal("HierarchyLevel"))
          Dim organizationType As String = reader.GetString(reader.GetOrdinal("OrganizationType"))
          Dim firstName As String = String.Empty
          If Not reader.IsDBNull(reader.GetOrdinal("FirstName")) Then
            firstName = reader.GetString(reader.GetOrdinal("FirstName"))
          End If
          Dim middleInitial As String = String.Empty
          If Not reader.IsDBNull(reader.GetOrdinal("MiddleInitial")) Then
            middleInitial = reader.GetString(reader.GetOrdinal("MiddleInitial"))
          End If
          Dim lastName As String = String.Empty
          If Not reader.IsDBNull(reader.GetOrdinal("LastName")) Then
            lastName = reader.GetString(reader.GetOrdinal("LastName"))
          End If
          Dim email As String = String.Empty
          If Not reader.IsDBNull(reader.GetOrdinal("Email")) Then
            email = reader.GetString(reader.GetOrdinal("Email"))
          End If
          Dim phone As String = String.Empty
          If Not reader.IsDBNull(reader.GetOrdinal("Phone")) Then
            phone = reader.GetString(reader.GetOrdinal("Phone"))
          End If
          Dim supportContactInfo As New SupportContactInfo(hierarchyLevel, organizationType, firstName, middleInitial, lastName, email, phone)
          organizationInfo.AddSupportContactInfo(supportContactInfo)
        End While

        reader.Close()
        Return organizationInfo
      Catch ex As System.Data.SqlClient.SqlException
        Throw New Exception("Error retrieving organization support contacts information from database for organizationId = " + organizationId.ToString(), ex)
      End Try
    End Function

    ''' <summary>
    ''' Declares an output parameter; a size is passed only when length is positive, which callers
    ''' do for Char and VarChar outputs that need one, while numeric and date outputs use the
    ''' size-less constructor.
    ''' </summary>
    Private Sub AddOutput(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String, ByVal type As SqlDbType, Optional ByVal length As Integer = 0)
      Dim output As Data.SqlClient.SqlParameter
      If length > 0 Then
        output = New Data.SqlClient.SqlParameter(parameter, type, length)
      Else
        output = New Data.SqlClient.SqlParameter(parameter, type)
      End If
      output.Direction = ParameterDirection.Output
      command.Parameters.Add(output)
    End Sub

    ''' <summary>
    ''' Normalizes an output value: DBNull and Nothing both become Nothing, so the typed wrappers
    ''' below can substitute their own defaults.
    ''' </summary>
    Private Function GetOutput(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String) As Object
      If command.Parameters(parameter).Value Is DBNull.Value Then
        Return Nothing
      ElseIf command.Parameters(parameter).Value Is Nothing Then
        Return Nothing
      Else
        Return command.Parameters(parameter).Value
      End If
    End Function

    ''' <summary>
    ''' A NULL output gives 0; a non-NULL value goes through CType, which throws if the value cannot
    ''' become the target type.
    ''' </summary>
    Private Function GetOutputInt16(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String) As Short
      Dim value As Object = GetOutput(command, parameter)
      If value IsNot Nothing Then
        Return CType(value, Short)
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' A NULL output gives 0, which callers treat as "not found", e.g. FindTrialItem,
    ''' GetActiveAdaptiveTestInstanceId and GetMachineIdentityFromDatabase.
    ''' </summary>
    Private Function GetOutputInt32(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String) As Integer
      Dim value As Object = GetOutput(command, parameter)
      If value IsNot Nothing Then
        Return CType(value, Integer)
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' Same NULL-to-0 rule for 64-bit ids such as session ids.
    ''' </summary>
    Private Function GetOutputInt64(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String) As Long
      Dim value As Object = GetOutput(command, parameter)
      If value IsNot Nothing Then
        Return CType(value, Long)
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' A NULL output gives Nothing rather than a Logit; GetStudentPastProficiency passes that on,
    ''' and CreateSession reads Nothing as "no past proficiency".
    ''' </summary>
    Private Function GetOutputLogit(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String) As Logit
      Dim value As Object = GetOutput(command, parameter)
      If value IsNot Nothing Then
        Return New Logit(CType(value, Single))
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Convert a database char 1 output into a boolean.
    ''' </summary>
    ''' <param name="command">The sql command</param>
    ''' <param name="parameter">The name of the parameter</param>
    ''' <param name="defaultValue">The value to use if the parameter is missing</param>
    ''' <returns>The value of the parameter.</returns>
    ''' <remarks>Char six must be present in the output until database design changes
    ''' may have it missing for older tests.</remarks>
    Private Function GetOutputBool(ByVal command As Data.SqlClient.SqlCommand, ByVal parameter As String, ByVal defaultValue As Boolean) As Boolean
      Dim value As Object = GetOutput(command, parameter)
      If value IsNot Nothing Then
        Return CStr(value).Equals("T")
      Else
        Return defaultValue
      End If
    End Function

    ''' <summary>
    ''' Reads three result sets into a dictionary keyed by definition id: definitions, then starting
    ''' points, then ending connectors. Starting and ending rows must refer to ids from the first
    ''' set or the lookup throws KeyNotFoundException, and a repeated definition id throws on Add.
    ''' </summary>
    Public Function LoadTestDefinitions() As Dictionary(Of Integer, AdaptiveTestDefinition)
      Dim definitions As New Dictionary(Of Integer, AdaptiveTestDefinition)

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestDefinitionsList, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.CommandTimeout = MagicNumberForTimeout
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim definition As AdaptiveTestDefinition

        'Load definitions
        While reader.Read()
          definition = New AdaptiveTestDefinition
          definition.AdaptiveTestDefinitionId = reader.GetInt32(reader.GetOrdinal("AdaptiveTestDefinitionId"))
          definition.IsContentViewer = reader.GetString(reader.GetOrdinal("IsContentViewer")).Equals("T")
          definition.Name = reader.GetString(reader.GetOrdinal("TestName"))
          ' MaximumTrialItems is read with GetInt16, so the column must be smallint for the read
          ' to succeed.
          definition.MaximumTrialItems = reader.GetInt16(reader.GetOrdinal("MaximumTrialItems"))

          definitions.Add(definition.AdaptiveTestDefinitionId, definition)
        End While

        'Load starting information for definitions.
        reader.NextResult()
        While reader.Read()
          Dim adaptiveTestDefinitionId As Integer = reader.GetInt32(reader.GetOrdinal("AdaptiveTestDefinitionId"))
          Dim definitionStarting As AdaptiveTestDefinition = definitions(adaptiveTestDefinitionId)
          ' Starting points are keyed by grade, with the starting testlet and starting proficiency
          ' read as a REAL column through GetFloat.
          definitions(adaptiveTestDefinitionId).AddStartingPoint(New GradeLevel(reader.GetString(reader.GetOrdinal("GradeLevel"))),
                                                                 reader.GetInt32(reader.GetOrdinal("AdaptiveTestletId")),
                                                                 New Logit(reader.GetFloat(reader.GetOrdinal("StartProficiency"))))
        End While

        'Load ending information for definitions.
        reader.NextResult()
        While reader.Read()
          'get this information for ending testlet Information
          Dim adaptiveTestDefinitionId As Integer = reader.GetInt32(reader.GetOrdinal("AdaptiveTestDefinitionId"))
          Dim adaptiveTestEndingPoint As Integer = reader.GetInt32(reader.GetOrdinal("EndingAdaptiveTestletId"))

          ' Connector arguments are minimum and maximum proficiency, minimum and maximum grade,
          ' the next testlet and a proficiency shift; REAL columns are read with GetFloat, which
          ' returns Single.
          Dim connector As New TestletConnector(New Logit(reader.GetFloat(reader.GetOrdinal("MinimumProficiency"))),
                                                           New Logit(reader.GetFloat(reader.GetOrdinal("MaximumProficiency"))),
                                                           New GradeLevel(reader.GetString(reader.GetOrdinal("MinimumGradeLevel"))),
                                                           New GradeLevel(reader.GetString(reader.GetOrdinal("MaximumGradeLevel"))),
                                                           reader.GetInt32(reader.GetOrdinal("NextAdaptiveTestletId")),
                                                           New Logit(reader.GetFloat(reader.GetOrdinal("ProficiencyShift"))))

          'add connector to list of connectors
          definitions(adaptiveTestDefinitionId).AddEndingPoint(adaptiveTestEndingPoint, connector)
        End While

        reader.Close()
        Return definitions
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception("Sql exception retrieving test definitions from database", sqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Cached per testlet id for the life of this instance; scoring, script building and unit score
    ''' inserts all go through it, so each testlet id is normally loaded once, though concurrent
    ''' first calls can each reach the database before GetOrAdd stores one result.
    ''' </summary>
    Public Function LoadTestletParameters(ByVal testletId As Long) As AdaptiveTestletParameters
      If Not _testletParameters.ContainsKey(testletId) Then
        Return _testletParameters.GetOrAdd(testletId, LoadTestletParametersFromDatabase(testletId))
      End If
      Return _testletParameters.Item(testletId)
    End Function

    Private Function LoadTestletParametersFromDatabase(ByVal testletId As Long) As AdaptiveTestletParameters

      Dim tempFloat As Single

      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestletLoad, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestletId", testletId)

        AddOutput(command, "@AdaptiveItemPoolId", SqlDbType.Int)
        AddOutput(command, "@DesiredStandardError", SqlDbType.Real)
        AddOutput(command, "@DesiredTestStandardError", SqlDbType.Real)
        AddOutput(command, "@RandomItems", SqlDbType.Int)
        AddOutput(command, "@ProficiencyRandomRadius", SqlDbType.Real)
        AddOutput(command, "@EasierItems", SqlDbType.Int)
        AddOutput(command, "@EasierProficiencyShift", SqlDbType.Real)
        AddOutput(command, "@MinimumNumberOfItems", SqlDbType.Int)
        AddOutput(command, "@MaximumNumberOfItems", SqlDbType.Int)
        AddOutput(command, "@TimeLimit", SqlDbType.Int)
        AddOutput(command, "@MinimumNumberOfPassageItems", SqlDbType.Int)
        AddOutput(command, "@MaximumNumberOfPassageItems", SqlDbType.Int)
        AddOutput(command, "@ProficiencyShiftWhenCorrect", SqlDbType.Real)
        AddOutput(command, "@ProficiencyShiftWhenIncorrect", SqlDbType.Real)
        AddOutput(command, "@MaximumSearchRange", SqlDbType.Real)
        AddOutput(command, "@MaximumPassageSearchRange", SqlDbType.Real)
        AddOutput(command, "@NotInStandardsShift", SqlDbType.Real)
        AddOutput(command, "@ItemInPastTestShift", SqlDbType.Real)
        AddOutput(command, "@PassageInPastTestShift", SqlDbType.Real)
        AddOutput(command, "@HeavyItemUsageShift", SqlDbType.Real)
        AddOutput(command, "@TrialItemProbability", SqlDbType.Real)
        AddOutput(command, "@MaximumTrialItems", SqlDbType.Int)
        AddOutput(command, "@ExistingPassageTrialItemProbability", SqlDbType.Real)
        AddOutput(command, "@MaximumExistingPassageTrialItems", SqlDbType.Int)
        AddOutput(command, "@UnitId", SqlDbType.Int)
        AddOutput(command, "@UnitAbbreviation", SqlDbType.VarChar, 7)
        AddOutput(command, "@SearchByPassage", SqlDbType.Char, 1)
        AddOutput(command, "@MinFirstTestAudioItems", SqlDbType.Int)
        AddOutput(command, "@MinFirstTestGradeRestrictedItems", SqlDbType.Int)
        AddOutput(command, "@MaxFirstTestGradeRange", SqlDbType.Int)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()


        Dim testletParameters As New AdaptiveTestletParameters
        testletParameters.AdaptiveTestletId = testletId

        ' StdError is parsed with the invariant culture, so "0.25" works whatever the server
        ' locale; a value of 0 or below, including a missing attribute, makes the desired standard
        ' error Meaningless.
        tempFloat = Convert.ToSingle(Convert.ToDecimal(VELTADORUtility.GetAttributeValue(_testGroup, "StdError", "0"), System.Globalization.CultureInfo.InvariantCulture))
        If tempFloat > 0.0F Then
          testletParameters.DesiredStandardError = New StandardError(tempFloat)
        Else
          testletParameters.DesiredStandardError = StandardError.Meaningless
        End If

        ' Same positive check for the test-level standard error from the procedure; CType of
        ' Nothing to Single gives 0, so a NULL output also maps to Meaningless.
        tempFloat = CType(GetOutput(command, "@DesiredTestStandardError"), Single)
        If tempFloat > 0.0F Then
          testletParameters.DesiredTestStandardError = New StandardError(tempFloat)
        Else
          testletParameters.DesiredTestStandardError = StandardError.Meaningless
        End If

        ' For these numeric outputs a NULL becomes 0, because CType of Nothing to a value type
        ' gives its default value.
        testletParameters.ItemPoolId = CType(GetOutput(command, "@AdaptiveItemPoolId"), Integer)
        testletParameters.EasierItems = CType(GetOutput(command, "@EasierItems"), Integer)
        testletParameters.MaxNumberOfItems = CType(GetOutput(command, "@MaximumNumberOfItems"), Integer)
        testletParameters.MinNumberOfItems = CType(GetOutput(command, "@MinimumNumberOfItems"), Integer)
        testletParameters.MinNumberOfPassageItems = CType(GetOutput(command, "@MinimumNumberOfPassageItems"), Integer)
        testletParameters.MaxNumberOfPassageItems = CType(GetOutput(command, "@MaximumNumberOfPassageItems"), Integer)
        testletParameters.RandomItems = CType(GetOutput(command, "@RandomItems"), Integer)
        testletParameters.TimeLimit = CType(GetOutput(command, "@TimeLimit"), Integer)
        testletParameters.TrialItemProbability = CType(GetOutput(command, "@TrialItemProbability"), Decimal)
        testletParameters.ExistingPassageTrialItemProbability = CType(GetOutput(command, "@ExistingPassageTrialItemProbability"), Decimal)
        testletParameters.MaxExistingPassageTrialItems = CType(GetOutput(command, "@MaximumExistingPassageTrialItems"), Integer)
        testletParameters.MaxTrialItems = CType(GetOutput(command, "@MaximumTrialItems"), Integer)

        ' Shift and radius outputs are wrapped as Logit values; a NULL output becomes a Logit of
        ' 0.
        testletParameters.EasierProficiencyShift = New Logit(CType(GetOutput(command, "@EasierProficiencyShift"), Single))
        testletParameters.ProficiencyRandomRadius = New Logit(CType(GetOutput(command, "@ProficiencyRandomRadius"), Single))
        testletParameters.ProficiencyShiftWhenCorrect = New Logit(CType(GetOutput(command, "@ProficiencyShiftWhenCorrect"), Single))
        testletParameters.ProficiencyShiftWhenIncorrect = New Logit(CType(GetOutput(command, "@ProficiencyShiftWhenIncorrect"), Single))
        testletParameters.PassageInPastTestShift = New Logit(CType(GetOutput(command, "@PassageInPastTestShift"), Single))
        testletParameters.MinFirstTestAudioItems = CType(GetOutput(command, "@MinFirstTestAudioItems"), Integer)
        testletParameters.MinFirstTestGradeRestrictedItems = CType(GetOutput(command, "@MinFirstTestGradeRestrictedItems"), Integer)
        testletParameters.MaxFirstTestGradeRange = CType(GetOutput(command, "@MaxFirstTestGradeRange"), Integer)

        ' Item search tuning values are grouped in their own object and attached to the testlet
        ' parameters below.
        Dim itemParams As New ItemFindParameters
        itemParams.HeavyItemUsageShift = New Logit(CType(GetOutput(command, "@HeavyItemUsageShift"), Single))
        itemParams.ItemInPastTestShift = New Logit(CType(GetOutput(command, "@ItemInPastTestShift"), Single))
        itemParams.MaximumPassageSearchRange = New Logit(CType(GetOutput(command, "@MaximumPassageSearchRange"), Single))
        itemParams.NotInStandardsShift = New Logit(CType(GetOutput(command, "@NotInStandardsShift"), Single))
        itemParams.MaximumSearchRange = New Logit(CType(GetOutput(command, "@MaximumSearchRange"), Single))
        testletParameters.ItemFindParameters = itemParams

        testletParameters.UnitId = CType(GetOutput(command, "@UnitId"), Integer)
        ' CType of Nothing to String stays Nothing, so a NULL abbreviation leaves UnitAbbreviation
        ' as Nothing, and scoring builds its parameter and column names from this value.
        testletParameters.UnitAbbreviation = CType(GetOutput(command, "@UnitAbbreviation"), String)
        ' SearchByPassage is False when the output is NULL.
        testletParameters.SearchByPassage = GetOutputBool(command, "@SearchByPassage", False)

        Return testletParameters

      Catch oSqlEx As Data.SqlClient.SqlException
        Throw New Exception("Sql exception retrieving testlet parameters from database for testletId=" + testletId.ToString(), oSqlEx)
      End Try
    End Function

    ''' <summary>
    ''' Returns the cached pool for the id or loads and caches it; as with the other caches,
    ''' concurrent first calls can each load the pool, and GetOrAdd keeps one.
    ''' </summary>
    Public Function LoadItemPool(ByVal itemPoolId As Integer) As ItemPool
      Dim val As ItemPool

      If _itemPools.ContainsKey(itemPoolId) Then
        val = _itemPools(itemPoolId)
      Else

        val = _itemPools.GetOrAdd(itemPoolId, LoadItemPoolFromDatabase(itemPoolId))
        Return val
      End If

      Return val

    End Function

    ''' <summary>
    ''' Reads items, then passages, then output values into a new ItemPool. A pool whose first
    ''' result set has no rows produces no pool and ends in the "Unable to retrieve item pool"
    ''' exception.
    ''' </summary>
    Private Function LoadItemPoolFromDatabase(ByVal itemPoolId As Integer) As ItemPool
      Try
        Dim connection As New SqlClient.SqlConnection(_connectionString)
        connection.Open()
        Dim command As New SqlClient.SqlCommand(SpAdaptiveItemPoolLoad, connection)
        command.CommandType = CommandType.StoredProcedure
        command.CommandTimeout = MagicNumberForTimeout
        command.Parameters.AddWithValue("@AdaptiveItemPoolId", itemPoolId)
        AddOutput(command, "@AdjustedMaximumProficiency", SqlDbType.Real)
        AddOutput(command, "@AdjustedMinimumProficiency", SqlDbType.Real)
        AddOutput(command, "@IsContentViewer", SqlDbType.Char, 1)
        AddOutput(command, "@UICultureCode", SqlDbType.VarChar, 11)
        AddOutput(command, "@UnitId", SqlDbType.Int)
        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)

        ' HasRows checks only the first result set, so an empty item list fails the load even if
        ' the procedure would return passages.
        If reader.HasRows Then
          Dim itemList As New List(Of AdaptiveItemStruct)
          Dim passageList As New List(Of AdaptivePassageStruct)
          Dim hasPassages As Boolean = False

          'Read items
          While reader.Read()
            ' hasPassages becomes True as soon as any item carries a non-NULL passage id;
            ' otherwise the passage rows are never read.
            Dim passageIdOrdinal As Integer = reader.GetOrdinal("AdaptivePassageId")
            If Not reader.IsDBNull(passageIdOrdinal) Then
              hasPassages = True
            End If
            Dim passageId As Integer = 0
            If Not reader.IsDBNull(passageIdOrdinal) Then
              passageId = reader.GetInt32(passageIdOrdinal)
            End If
            ' Argument order: item id, content build, passage (0 when NULL), skill, difficulty,
            ' exposure shift, item type, audio-enabled flag, grade level, then the screen-audio
            ' and braille exclusion flags, each flag True only for "T".
            Dim item As New AdaptiveItemStruct(reader.GetInt32(reader.GetOrdinal("AdaptiveItemId")),
                                               reader.GetInt32(reader.GetOrdinal("AdaptiveContentBuildId")),
                                               passageId,
                                               reader.GetInt32(reader.GetOrdinal("AdaptiveSkillId")),
                                               reader.GetDecimal(reader.GetOrdinal("Difficulty")),
                                               reader.GetDecimal(reader.GetOrdinal("ExposureShift")),
                                               CType(reader.GetInt32(reader.GetOrdinal("ItemTypeId")), EItemTypes),
                                               reader.GetString(reader.GetOrdinal("AudioEnabled")).Equals("T"),
                                               New GradeLevel(reader.GetString(reader.GetOrdinal("GradeLevel"))),
                                               reader.GetString(reader.GetOrdinal("ScreenAudioExcluded")).Equals("T"),
                                               reader.GetString(reader.GetOrdinal("BrailleExcluded")).Equals("T"))
            itemList.Add(item)
          End While

          'Read Passages
          reader.NextResult()
          If hasPassages Then
            While reader.Read()
              ' Passage REAL columns are read as Single and converted to Decimal; the last
              ' argument False marks these as pool passages, unlike the True set by
              ' LoadTrialPassage.
              passageList.Add(New AdaptivePassageStruct(reader.GetInt32(reader.GetOrdinal("AdaptivePassageId")),
                                                        reader.GetInt32(reader.GetOrdinal("D_WordCount")),
                                                        Convert.ToDecimal(reader.GetFloat(reader.GetOrdinal("EntryPoint"))),
                                                        Convert.ToDecimal(reader.GetFloat(reader.GetOrdinal("MinDifficulty"))),
                                                        Convert.ToDecimal(reader.GetFloat(reader.GetOrdinal("MaxDifficulty"))),
                                                        False))
            End While
          End If

          reader.NextResult()

          Dim val As New ItemPool
          val.Id = itemPoolId
          ' The procedure's adjusted proficiency outputs become the pool's minimum and maximum
          ' difficulty bounds.
          val.AdjustedMaximumDifficulty = New Logit(CType(GetOutput(command, "@AdjustedMaximumProficiency"), Decimal))
          val.AdjustedMinimumDifficulty = New Logit(CType(GetOutput(command, "@AdjustedMinimumProficiency"), Decimal))
          val.IsContentViewer = GetOutputBool(command, "@IsContentViewer", False)
          ' The culture code must name a valid culture; CultureInfo throws for an unknown name and
          ' for Nothing.
          val.UICulture = New System.Globalization.CultureInfo(CType(GetOutput(command, "@UICultureCode"), String))
          val.UnitId = CType(GetOutput(command, "@UnitId"), Integer)
          val.AddItems(itemList)
          val.AddPassages(passageList)
          reader.Close()
          Return val
        End If
      Catch sqlEx As SqlClient.SqlException
        Throw New Exception("Sql exception retrieving item pool from database for itemPoolId=" + itemPoolId.ToString(), sqlEx)
      End Try
      ' Reached only when the item result set had no rows; a SqlException leaves through the
      ' handler above instead.
      Throw New Exception(String.Format("Unable to retrieve item pool {0} from database.", itemPoolId))
    End Function

    ''' <summary>
    ''' Text-command alternative to ScoreAssessmentForPsot: it builds one T-SQL batch with
    ''' ConstructInsertScoreCommand and runs it in a single ExecuteNonQuery. Demo sessions return
    ''' True; missing norm data or start time throws a plain Exception naming the input; SQL errors
    ''' are wrapped and rethrown rather than logged.
    ''' </summary>
    Public Function ScoreAssessment(ByVal session As Session, ByVal normPeriods As NormPeriodCollection, normPercentiles As NormPercentileCollection) As Boolean
      'Skip scoring for demo tests
      If session.IsDemo Then
        Return True
      End If

      If normPeriods Is Nothing Then
        Throw New Exception("normPeriods")
      End If

      If normPercentiles Is Nothing Then
        Throw New Exception("normPercentiles")
      End If

      If Not session.AssessmentStartedAt.HasValue Then
        Throw New Exception("session parameter for Session.AssessmentStartedAt cannot be null.")
      End If

      Dim testletCollection As New List(Of ITestletState)(session.State.CompletedTestlets.Count)
      testletCollection.AddRange(session.State.CompletedTestlets)

      Dim proficiency As Logit
      Dim standardError As StandardError
      If session.State.EntireTest.CanCalculateAbility Then
        proficiency = session.State.EntireTest.Proficiency
        standardError = session.State.EntireTest.StandardError
      Else
        Dim lSpecdAbility As New SpeculativeAbility(session.State.EntireTest)
        proficiency = lSpecdAbility.Proficiency
        standardError = lSpecdAbility.StandardError
      End If

      ' The overall estimate is chosen above exactly as in ScoreAssessmentForPsot, and numeric
      ' values are written into the script text by ConstructInsertScoreCommand rather than sent as
      ' parameters.
      Dim insertSQL As String = ConstructInsertScoreCommand(session.AdaptiveTestInstanceId, _
                                                            session.StudentId, _
                                                            session.AssessmentStartedAt.Value, _
                                                            CType(session.AreaId, SubjectArea), _
                                                            session.ActualGradeLevel, _
                                                            proficiency, _
                                                            standardError, _
                                                            testletCollection, _
                                                            normPeriods, _
                                                            normPercentiles)

      'Create the insert SQL command
      Dim sqlConn As New SqlClient.SqlConnection(_connectionString)

      Try
        'Add the session entry
        sqlConn.Open()
        Dim sqlCmd As New System.Data.SqlClient.SqlCommand(insertSQL, sqlConn)
        sqlCmd.CommandTimeout = MagicNumberForTimeout
        ' CommandType.Text because the command text is the generated batch, not a procedure name.
        sqlCmd.CommandType = CommandType.Text
        sqlCmd.ExecuteNonQuery()
        sqlConn.Close()

        Return True
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception("Sql exception scoring the assessment with sessionId=" + session.Id.ToString(), sqlEx)
      End Try

    End Function


    ''' <summary>
    ''' Builds dbo.D_[Arc]Adaptive&lt;subject&gt;Scores, e.g. Algebra gives
    ''' dbo.D_AdaptiveAlgebraScores and an archive Reading name gives
    ''' dbo.D_ArcAdaptiveReadingScores; ReadingFoundations is shortened to ReadingFoundation, the
    ''' same form used in the score-save procedure constant.
    ''' </summary>
    Private Shared Function BuildScoreTableName(ByVal isArchive As Boolean, ByVal subject As SubjectArea) As String
      Dim tableName As New System.Text.StringBuilder("dbo.D_")
      If isArchive Then
        tableName.Append("Arc")
      End If
      tableName.Append("Adaptive")
      Dim pieceName As String = subject.ToString()
      If pieceName.Equals("ReadingFoundations") Then
        pieceName = "ReadingFoundation"
      End If
      tableName.Append(pieceName)
      tableName.Append("Scores")
      Return tableName.ToString()
    End Function

    ''' <summary>
    ''' Appends one column name followed by ", " and a line break at the given indent; because of
    ''' the trailing comma, the last column must be written separately, as is done for
    ''' D_EnrollmentDate.
    ''' </summary>
    Private Shared Sub AddColumn(ByVal sql As System.Text.StringBuilder, ByVal indent As String, ByVal columnName As String)
      sql.Append(indent)
      sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}, ", columnName)
      sql.AppendLine()
    End Sub

    Private Function ConstructInsertScoreCommand(ByVal adaptiveTestInstanceId As Integer, _
                                                 ByVal studentId As Integer, _
                                                 ByVal startedAt As DateTime, _
                                                 ByVal subject As SubjectArea, _
                                                 ByVal actualGradeLevel As GradeLevel, _
                                                 ByVal overallProficiency As Logit, _
                                                 ByVal overallStandardError As StandardError, _
                                                 ByVal testletCollection As List(Of ITestletState), _
                                                 ByVal normPeriods As NormPeriodCollection, _
                                                 ByVal normPercentiles As NormPercentileCollection) As String

      ' WARNING: Please update the version of this script in the DataSql file ITS.Testing.sql if changes are made here.
      ' The reason for this is that the subject area score tables are large and unpredictable in number so it is impractical
      ' for this to be scripted in the database and stored procedures.  However we want to maintain a copy so that it can
      ' be generated when creating a new database.  This can seem like overkill but the high visibility of the insert script
      ' in the DataSql file seems to be necessary so that it is always maintain in sync with the data model.

      Dim normPeriod As List(Of NormPeriod)
      Dim normPercentile As NormPercentile

      Dim sb As New System.Text.StringBuilder
      sb.AppendLine("DECLARE @ErrorCode INT;")
      sb.AppendLine("DECLARE @EndedAt DATETIME;")
      sb.AppendLine()
      ' @EndedAt is read before the transaction with NOLOCK and later written as TestedAt on every
      ' unit score row.
      sb.AppendFormat("SELECT @EndedAt = EndedAt from dbo.AdaptiveTestInstances WITH(NOLOCK) WHERE AdaptiveTestInstanceId={0};", adaptiveTestInstanceId)
      sb.AppendLine()
      sb.AppendLine("-- Wrap everything in a transaction")
      sb.AppendLine()
      sb.AppendLine("BEGIN TRANSACTION;")
      sb.AppendLine()
      sb.AppendLine("-- Delete any previous score for this test")
      sb.AppendLine()
      sb.AppendLine("DELETE ")
      ' Deleting by instance id first means rerunning the script for the same test replaces its
      ' row instead of adding a second one.
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "  FROM {0} ", BuildScoreTableName(False, subject))
      sb.AppendLine()
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " WHERE AdaptiveTestInstanceId = {0};", adaptiveTestInstanceId)
      sb.AppendLine()
      sb.AppendLine()
      ' @@ERROR is captured right after each statement because the next statement resets it; each
      ' later block runs only while @ErrorCode is still 0.
      sb.AppendLine("SELECT @ErrorCode = @@ERROR;")
      sb.AppendLine()
      sb.AppendLine("-- Insert a row into the scores table")
      sb.AppendLine()
      sb.AppendLine("IF @ErrorCode = 0")
      sb.AppendLine("BEGIN")
      Dim tableNamePrefix As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "INSERT INTO {0} (", BuildScoreTableName(False, subject))
      ' The indent is a tab plus as many spaces as the INSERT prefix, so the column names line up
      ' under the first one; it affects only the layout of the script.
      Dim indent As String = vbTab & New String(CType(" ", Char), tableNamePrefix.Length)
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}AdaptiveTestInstanceId, ", indent, tableNamePrefix)
      sb.AppendLine()
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}D_EndAt, ", indent)
      sb.AppendLine()
      sb.Append(indent)
      sb.AppendLine("ScaledScore, ")
      sb.Append(indent)
      sb.AppendLine("StandardError, ")
      sb.Append(indent)
      sb.AppendLine("ReadingRate, ")

      'Add testlet parameters
      For Each Testlet As ITestletState In testletCollection
        Dim TestletParams As AdaptiveTestletParameters = LoadTestletParameters(Testlet.AdaptiveTestletId)
        Dim metric As String = TestletParams.UnitAbbreviation
        Dim responses As AdaptiveItemResponseCollection = Testlet.Responses
        Dim items As Integer
        If Not responses Is Nothing Then
          items = responses.Count
        End If
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}ScaledScore, ", indent, metric)
        sb.AppendLine()
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}StandardError, ", indent, metric)
        sb.AppendLine()
      Next

      ' These fixed columns are listed in the same order as the SELECT expressions written after
      ' the testlet values; adding a column means adding a matching expression in the same
      ' position.
      AddColumn(sb, indent, "NormPeriodId")
      AddColumn(sb, indent, "NormPercentile")
      AddColumn(sb, indent, "D_StudentId")
      AddColumn(sb, indent, "D_OrganizationId")
      AddColumn(sb, indent, "D_CustomerId")

      'Score Identification information
      AddColumn(sb, indent, "D_IdCode")
      AddColumn(sb, indent, "D_FirstName")
      AddColumn(sb, indent, "D_MiddleInitial")
      AddColumn(sb, indent, "D_LastName")
      AddColumn(sb, indent, "D_Gender")

      'Score Student Demographic information
      AddColumn(sb, indent, "D_GradeLevel")
      AddColumn(sb, indent, "D_EthnicityId")
      AddColumn(sb, indent, "D_Citizenship")
      AddColumn(sb, indent, "D_IsDemo")

      'Score Student Enrollment information
      AddColumn(sb, indent, "D_BirthDate")
      AddColumn(sb, indent, "D_HasLimitedEnglishProficiency")
      AddColumn(sb, indent, "D_IsMigratory")
      AddColumn(sb, indent, "D_InMigratoryEducationProgram")
      AddColumn(sb, indent, "D_InSummerMigratoryEducationProgram")
      AddColumn(sb, indent, "D_HasDisability")
      AddColumn(sb, indent, "D_IsTitleI")
      AddColumn(sb, indent, "D_ReceivesMealAssistance")
      AddColumn(sb, indent, "D_HasIndividualizedEducationProgram")
      sb.Append(indent)
      ' The last column is written without AddColumn so it ends with ")" instead of a comma.
      sb.AppendLine("D_EnrollmentDate) ")
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "SELECT T.AdaptiveTestInstanceId,")
      sb.AppendLine()

      ' COALESCE falls back to the current server time when the test instance has no EndedAt yet.
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "COALESCE(T.EndedAt, CURRENT_TIMESTAMP) AS D_EndAt,")
      sb.AppendLine()

      ' The overall scaled score is written through ScaledScore's string form under the invariant
      ' culture.
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0} AS ScaledScore, ", New ScaledScore(overallProficiency, subject))
      sb.AppendLine()

      If overallStandardError IsNot Nothing Then
        ' F6 with the invariant culture yields six decimals with a dot, e.g. 0.3 becomes 0.300000,
        ' so the literal is valid T-SQL in any locale; a missing standard error is written as
        ' NULL.
        sb.Append(overallStandardError.ToSingle().ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
      Else
        sb.Append("NULL")
      End If
      sb.AppendLine(" AS StandardError, ")

      'Add overall reading rate to insert statement
      Dim overallReadingRate As Long = GetOverallReadingRate(testletCollection)
      ' A zero reading rate is written as NULL, matching how ScoreAssessmentForPsot sends it.
      If overallReadingRate = 0 Then
        sb.Append(indent)
        sb.Append("NULL AS ReadingRate, ")
      Else
        ' The format indices are swapped: {1} is the indent and {0} the rate, so the rate appears
        ' after the indent.
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{1}{0} AS ReadingRate, ", overallReadingRate, indent)
      End If
      sb.AppendLine()

      'Add testlet parameters
      For Each Testlet As ITestletState In testletCollection
        Dim TestletParams As AdaptiveTestletParameters = LoadTestletParameters(Testlet.AdaptiveTestletId)
        Dim metric As String = TestletParams.UnitAbbreviation
        Dim responses As AdaptiveItemResponseCollection = Testlet.Responses
        Dim items As Integer
        If Not responses Is Nothing Then
          items = responses.Count
        End If
        Dim tProficiency As Logit = Nothing
        Dim tStandardError As StandardError = Nothing
        ' Same estimate choice as AddScoreTestletParameters: the responses' own estimate when it
        ' can be calculated, otherwise SpeculativeAbility over the responses.
        If responses.CanCalculateAbility Then
          tProficiency = responses.Proficiency
          tStandardError = responses.StandardError
        Else
          Dim lSpecdAbility As New SpeculativeAbility(responses)
          tProficiency = lSpecdAbility.Proficiency
          tStandardError = lSpecdAbility.StandardError
        End If

        ' A Meaningless unit proficiency is written as NULL instead of being converted to a scaled
        ' score.
        If tProficiency.IsMeaningless Then 'score needs to be meaningless
          sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}{1} AS {2}ScaledScore, ", indent, "NULL", metric)
        Else
          sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}{1} AS {2}ScaledScore, ", indent, New ScaledScore(tProficiency, subject).ToString(), metric)
        End If
        sb.AppendLine()

        If Not tStandardError Is Nothing Then
          sb.Append(tStandardError.ToSingle().ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        Else
          sb.Append("NULL")
        End If
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " AS {0}{1}StandardError, ", indent, metric)
        sb.AppendLine()
      Next

      ' The norm lookup runs while the script is built; any failure in FindLatest is swallowed and
      ' both norm columns become NULL.
      normPeriod = normPeriods.FindAll(startedAt, Date.Now)
      normPercentile = Nothing
      If normPeriod IsNot Nothing Then 'Ignore an error when trying to find the norm percentile.
        Try
          normPercentile = normPercentiles.FindLatest(normPeriod, subject, actualGradeLevel, New ScaledScore(overallProficiency, subject))
        Catch
          'Catch exception raised when there is no percentile for the grade level.
          normPercentile = Nothing
        End Try
      End If

      If normPeriod IsNot Nothing AndAlso normPercentile IsNot Nothing Then
        ' Norm values are written as literals; the period id comes from the percentile that was
        ' found, not from the list of candidate periods.
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0} AS NormPeriodId, ", normPercentile.NormPeriodId)
        sb.AppendLine()
        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0} AS NormPercentile, ", normPercentile.Percentile)
        sb.AppendLine()
      Else
        sb.AppendLine("	       NULL AS NormPeriodId, ")
        sb.AppendLine("	       NULL AS NormPercentile, ")
      End If
      ' Student and organization columns are copied from dbo.Students and dbo.vOrganizations at
      ' scoring time through the joins below, so the score row keeps the demographics as they were
      ' then.
      sb.AppendLine("	       S.StudentId AS D_StudentId, ")
      sb.AppendLine("	       S.OrganizationId AS D_OrganizationId, ")

      sb.AppendLine("	       O.CustomerId AS D_CustomerId, ")
      sb.AppendLine("	       S.IdCode AS D_IdCode, ")
      sb.AppendLine("	       S.FirstName AS D_FirstName, ")
      sb.AppendLine("	       S.MiddleInitial AS D_MiddleInitial, ")
      sb.AppendLine("	       S.LastName AS D_LastName, ")
      sb.AppendLine("	       S.Gender AS D_Gender, ")
      sb.AppendLine("	       T.GradeLevel AS D_GradeLevel, ")
      sb.AppendLine("	       S.EthnicityId AS D_EthnicityId, ")
      sb.AppendLine("	       S.Citizenship AS D_Citizenship, ")
      sb.AppendLine("	       S.IsDemo AS D_IsDemo, ")
      sb.AppendLine("	       S.BirthDate AS D_BirthDate, ")
      sb.AppendLine("	       S.HasLimitedEnglishProficiency AS D_HasLimitedEnglishProficiency, ")
      sb.AppendLine("	       S.IsMigratory AS D_IsMigratory, ")
      sb.AppendLine("	       S.InMigratoryEducationProgram AS D_InMigratoryEducationProgram, ")
      sb.AppendLine("	       S.InSummerMigratoryEducationProgram AS D_InSummerMigratoryEducationProgram, ")
      sb.AppendLine("	       S.HasDisability AS D_HasDisability, ")
      sb.AppendLine("	       S.IsTitleI AS D_IsTitleI, ")
      sb.AppendLine("	       S.ReceivesMealAssistance AS D_ReceivesMealAssistance, ")
      sb.AppendLine("	       S.HasIndividualizedEducationProgram AS D_HasIndividualizedEducationProgram, ")
      sb.AppendLine("	       S.EnrollmentDate AS D_EnrollmentDate ")
      sb.AppendLine("	  FROM dbo.AdaptiveTestInstances AS T ")
      sb.AppendLine("	       JOIN dbo.Students AS S ")
      sb.AppendLine("	         ON S.StudentId = T.StudentId ")
      sb.AppendLine("	       JOIN dbo.vOrganizations AS O ")
      sb.AppendLine("	         ON O.OrganizationId = S.OrganizationId ")
      ' The WHERE clause limits the SELECT to this one instance, so the INSERT adds at most one
      ' score row.
      sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	 WHERE T.AdaptiveTestInstanceId = {0};", adaptiveTestInstanceId)
      sb.AppendLine()
      sb.AppendLine()
      sb.AppendLine("	SELECT @ErrorCode = @@ERROR;")
      sb.AppendLine("END;")
      sb.AppendLine()

      sb.AppendLine("-- Delete other unit scores by this student in this subject area")
      sb.AppendLine()
      sb.AppendLine("IF @ErrorCode = 0")
      sb.AppendLine("BEGIN")
      ' Removes every earlier unit score for this student in the subject's language-independent
      ' area, so the insert that follows replaces them.
      sb.AppendLine("	DELETE ")
      sb.AppendLine("	  FROM dbo.D_AdaptiveUnitScores ")
      sb.AppendFormat("	 WHERE StudentId = {0} ", studentId)
      sb.AppendLine()
      sb.AppendFormat("	   AND D_LanguageIndependentAreaId IN (SELECT LanguageIndependentAreaId FROM dbo.Areas WHERE AreaId = {0})", CInt(subject))
      sb.AppendLine()
      sb.AppendLine()
      sb.AppendLine("	SELECT @ErrorCode = @@ERROR;")
      sb.AppendLine("END;")
      sb.AppendLine()

      ' GenerateUnitScoreInsert opens its own IF @ErrorCode = 0 BEGIN block; the error capture and
      ' END appended here close that block.
      sb.Append(Me.GenerateUnitScoreInsert(studentId, CInt(subject), overallProficiency, testletCollection))
      sb.AppendLine()
      sb.AppendLine("	SELECT @ErrorCode = @@ERROR;")
      sb.AppendLine("END;")
      sb.AppendLine()

      sb.AppendLine("-- Finish the transaction")
      ' The transaction commits only when every guarded step left @ErrorCode at 0; otherwise all
      ' deletes and inserts in the batch are rolled back together.
      sb.AppendLine("IF @ErrorCode = 0")
      sb.AppendLine("BEGIN")
      sb.AppendLine("	COMMIT TRANSACTION;")
      sb.AppendLine("END;")
      sb.AppendLine("ELSE")
      sb.AppendLine("BEGIN")
      sb.AppendLine("	ROLLBACK TRANSACTION;")
      sb.Append("END;")

      Return sb.ToString()

    End Function

    ''' <summary>
    ''' Sums passage read times, in milliseconds given the division by 60000, and word counts across
    ''' testlets, converts them to words per minute and rounds down to a multiple of 5. Returns 0
    ''' when either sum is 0 or the rate is 1000 or more; e.g. 600 words over 180000 ms is 3 minutes
    ''' and 200 wpm, and 610 words gives 203.3, returned as 200.
    ''' </summary>
    Public Shared Function GetOverallReadingRate(ByVal completedTestlets As List(Of ITestletState)) As Long
      'get the time in minutes to read the passage
      Dim overallReadingTime As Long = 0
      Dim overallReadingWordCount As Long = 0
      ' Testlets whose PassageReadTimes is Nothing are left out of both sums, since the word count
      ' sum uses the same filter.
      overallReadingTime = completedTestlets.Where(Function(i) i.PassageReadTimes IsNot Nothing).Sum(Function(i) i.PassageReadTimes.Sum)
      overallReadingWordCount = completedTestlets.Where(Function(i) i.PassageReadTimes IsNot Nothing).Sum(Function(i) i.PassageWordCounts.Sum)

      Dim retval As Long
      If overallReadingTime = 0L OrElse overallReadingWordCount = 0L Then
        retval = 0
      Else
        Dim readingTimeInMinute As Double = overallReadingTime / CType(60000, Double)
        Dim wordsPerMinute As Double = overallReadingWordCount / readingTimeInMinute
        ' Rates of 1000 words per minute or more are discarded as 0, which callers store as NULL.
        If wordsPerMinute >= 1000.0 Then
          overallReadingTime = 0
        Else
          ' Floor of wpm/5 times 5 rounds down to the nearest multiple of 5; below 1000 the value
          ' always fits CInt.
          overallReadingTime = CInt(5 * Math.Floor(wordsPerMinute / 5))
        End If
        retval = overallReadingTime
      End If
      Return retval
    End Function

    Private Function GenerateUnitScoreInsert(ByVal studentId As Integer, ByVal areaId As Integer, ByVal overallProficiency As Logit, ByVal testlets As List(Of ITestletState)) As String
      Dim sql As New System.Text.StringBuilder

      'Begin save unit scores
      sql.AppendLine("IF @ErrorCode = 0")
      sql.AppendLine("BEGIN")
      sql.AppendLine("DECLARE @LanguageIndependentAreaId INT;")
      sql.AppendFormat("SELECT @LanguageIndependentAreaId = LanguageIndependentAreaId FROM dbo.Areas WHERE AreaId = {0}", areaId)
      sql.AppendLine("	INSERT INTO dbo.D_AdaptiveUnitScores (StudentId, ")
      sql.AppendLine("	                                      UnitId, ")
      sql.AppendLine("	                                      D_AreaId, ")
      sql.AppendLine("	                                      D_LanguageIndependentAreaId, ")
      sql.AppendLine("	                                      TestedAt, ")
      sql.AppendLine("	                                      Proficiency) ")

      'Add a row for each unit score from the testlets.
      For i As Integer = 0 To testlets.Count - 1
        ' Only the first SELECT carries column aliases; later rows rely on UNION ALL taking column
        ' names from the first SELECT.
        If i = 0 Then
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	SELECT {0} AS StudentId, ", studentId)
          sql.AppendLine()
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0} AS UnitId, ", LoadTestletParameters(testlets(i).AdaptiveTestletId).UnitId)
          sql.AppendLine()
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0} AS D_AreaId, ", areaId)
          sql.AppendLine()
          sql.AppendLine("	    @LanguageIndependentAreaId AS D_LanguageIndependentAreaId, ")
          sql.AppendLine()
          sql.Append("	       @EndedAt AS TestedAt, ")
          sql.AppendLine()
          ' The proficiency is written with six decimals under the invariant culture, so the
          ' decimal separator is always a dot.
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0:F6} AS Proficiency", overallProficiency.ToSingle())
          ' With a single testlet the statement ends right after this row; otherwise the semicolon
          ' comes after the last UNION ALL row.
          If testlets.Count = 1 Then
            sql.Append(";")
          Else
            sql.Append(" ")
          End If
        Else
          sql.AppendLine("	UNION ALL ")
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	SELECT {0}, ", studentId)
          sql.AppendLine()
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0}, ", LoadTestletParameters(testlets(i).AdaptiveTestletId).UnitId)
          sql.AppendLine()
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0}, ", areaId)
          sql.AppendLine()
          sql.AppendLine("	    @LanguageIndependentAreaId, ")
          sql.AppendLine()
          sql.Append("	       @EndedAt AS TestedAt, ")
          sql.AppendLine()
          sql.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "	       {0:F6}", overallProficiency.ToSingle())
          ' The last row closes the statement with a semicolon; earlier rows end with a space so
          ' the next UNION ALL continues it.
          If i = testlets.Count - 1 Then
            sql.Append(";") 'add a semicolon after the last score to satisfy T-SQL syntax
          Else
            sql.Append(" ")
          End If
        End If
        sql.AppendLine()
      Next

      Return sql.ToString()
    End Function

    'Given a student's grade level find whether there is a restriction for this grade for the given customerId
    'returns list of areaIds or a empty list
    Public Function LoadCustomerTestRestrictedForGrade(ByVal customerId As Integer, ByVal studentGradeLevel As String) As List(Of Integer)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(SpCustomerTestingRestrictionsForGrade, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@CustomerId", customerId)
        command.Parameters.AddWithValue("@GradeLevel", studentGradeLevel)
        command.CommandTimeout = MagicNumberForTimeout
        Dim reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim areaIds As New List(Of Integer)
        'Read areaIds
        While reader.Read()
          Dim areaId As Integer = reader.GetInt32(reader.GetOrdinal("AreaId"))
          areaIds.Add(areaId)
        End While
        reader.Close()
        Return areaIds
      Catch sqlEx As Data.SqlClient.SqlException
        Throw New Exception(String.Format("Sql exception loading customer test restrictions for grade for customerId={0}, studentGradeLevel={1}", customerId, studentGradeLevel), sqlEx)
      End Try
    End Function


#Region "[ Private Classes ]"
    ''OrderNumber	The sequence indicator number, across all segments and subjects, of the item.
    ''SegmentAreaNumber()	The segment for the item based on the test definition.
    ''DifficultyNumber()	The difficulty level of the item.
    ''AdaptiveSkillNumber()	The specific skill the item measures.
    ''AdaptiveItemNumber()	The unique integer value for the item.
    ''AdaptivePassageNumber()	The unique integer value for the passage, zero if there is no passage.
    ''AdaptiveContentBuildNumber()	The unique integer value for the content build, zero if there is no passage.
    ''AudioEnabled	Whether audio scripting is available for the item (T/F)
    ''ScreenAudioExcluded	Whether audio scripting is excluded from the item (T/F)
    ''BrailleExcluded	Whether the item is suitable for braille presentation (T/F)
    ''ItemTypeId	The type of item, currently enhanced is the only type used by adaptive.
    ''GradeLevel	Each item has the grade for which it is most suitable.
    Private Class ReloadedResponse
      Implements IComparable(Of ReloadedResponse)

      Public Property Id As Integer
      Public Property AdaptiveTestletId As Integer
      Public Property AdaptivePassageId As Integer
      Public Property AdaptiveItemPoolId As Integer
      Public Property OverallSequence As Integer
      Public Property TestletSequence As Integer
      Public Property TimeToLoad As Integer?
      Public Property TimeToRead As Integer?
      Public Property TimeToAnswer As Integer?
      Public Property Answer As String
      Public Property Letter As String

      ''' <summary>
      ''' Orders by subtracting sequences, e.g. 3 against 7 gives -4, so List.Sort puts the lower
      ''' sequence first; this holds while sequences stay far from the Integer limits.
      ''' </summary>
      Public Function CompareTo(ByVal r As ReloadedResponse) As Integer Implements System.IComparable(Of ProviderDataAccess.ReloadedResponse).CompareTo
        Return Me.OverallSequence - r.OverallSequence
      End Function
    End Class

    ''' <summary>
    ''' Holds one saved response row during ReloadSessionState; sorting orders rows by AnsweredAt so
    ''' the replay follows answer time.
    ''' </summary>
    Private Class ReloadedResponse2
      Implements IComparable(Of ReloadedResponse2)

      Public Property Id As Integer
      Public Property AdaptiveTestletId As Integer
      Public Property TestletSequence As Integer
      Public Property AdaptivePassageId As Integer
      Public Property TimeToLoad As Integer?
      Public Property TimeToRead As Integer?
      Public Property TimeToAnswer As Integer?
      Public Property Answer As String
      Public Property Letter As String
      Public Property AnsweredAt As DateTime

      Public Function CompareTo(ByVal r As ReloadedResponse2) As Integer Implements System.IComparable(Of ProviderDataAccess.ReloadedResponse2).CompareTo
        ' Equal timestamps compare as 0, and List.Sort is not stable, so two responses with the
        ' same AnsweredAt can come out in either order.
        Return Me.AnsweredAt.CompareTo(r.AnsweredAt)
      End Function
    End Class
#End Region
#Region "[ interface implementations ]"
    ''' <summary>
    ''' Creates fresh state and attaches it to the session. Demo sessions turn irregularity
    ''' detection off and skip history; other sessions load past items and passages and fill the
    ''' skill cache for the student's grade.
    ''' </summary>
    Public Sub CreateSessionState(ByVal session As Session, ByVal customer As ICustomerTestSettings)
      Dim state As New SessionState(session.IrregularityDetectionOption)
      If session.IsDemo Then
        state.IrregularityDetectionOption = IrregularityDetectionOption.DoNotDetect
      Else
        Dim history As AssessmentHistory = GetStudentHistory(session)
        state.PastTestItems = history.Items
        state.PastTestPassages = history.Passages
        ' The returned skills are not kept here; the call fills _skills so later lookups for this
        ' customer key and grade hit the cache.
        LoadSkills(customer, session.ActualGradeLevel)
      End If
      session.State = state
    End Sub

    ''' <summary>
    ''' Returns the saved response count for the session, or 0 when the output is NULL; a
    ''' SqlException is not wrapped here.
    ''' </summary>
    Public Function GetResponseCount(ByVal context As GlobalContext, ByVal session As Session) As Integer

      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestInstanceResponseCountGet, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
      AddOutput(command, "@ResponseCount", SqlDbType.Int)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      Return GetOutputInt32(command, "@ResponseCount")

    End Function

    ''' <summary>
    ''' Creates a new instance session row under the session's existing test instance with the
    ''' current machine, address and browser, and stores the new id on the session; demo sessions
    ''' return without writing.
    ''' </summary>
    Public Sub CreateNewAdaptiveTestInstanceSession(ByVal session As Session)
      If session.IsDemo Then
        Return
      End If

      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpAdaptiveTestInstanceSessionCreate, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
      command.Parameters.AddWithValue("@AdaptiveTestingMachineId", session.MachineId.AdaptiveTestingMachineId)
      command.Parameters.AddWithValue("@RemoteAddress", session.IpAddress)
      command.Parameters.AddWithValue("@BrowserId", session.BrowserId)
      AddOutput(command, "@AdaptiveTestInstanceSessionId", SqlDbType.Int)
      command.CommandTimeout = MagicNumberForTimeout
      Try
        command.ExecuteNonQuery()
        connection.Close()
        session.AdaptiveTestInstanceSessionId = GetOutputInt32(command, "@AdaptiveTestInstanceSessionId")
      Catch ex As Data.SqlClient.SqlException
        Throw New Exception("Sql Exception attempting to create new adaptive test instance session for AdaptiveTestInstanceId " _
                            + session.AdaptiveTestInstanceId.ToString() + _
                            " and AessessmentSessionId " + session.Id.ToString(), ex)
      End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a Session for the student's active test instance in the area, or returns Nothing
    ''' when none is active. Output values fill the session, student and multi-CAG customer settings
    ''' complete it, ReloadSessionState replays saved responses, and a CreateSession event is
    ''' recorded.
    ''' </summary>
    Public Function CreateSessionFromInstance(ByVal context As IGlobalContext, ByVal studentId As Integer, ByVal areaId As Integer) As Session
      Dim spName As String = ""
      If _usePsapTables Then
        spName = SpAssessmentSessionFromTestInstanceCreate
      Else
        spName = Sp2AssessmentSessionFromTestInstanceCreate
      End If
      Dim adaptiveTestinstanceId As Integer = GetActiveAdaptiveTestInstanceId(studentId, areaId)
      If adaptiveTestinstanceId = 0 Then
        Return Nothing
      Else
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        Dim command As New System.Data.SqlClient.SqlCommand(spName, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", adaptiveTestinstanceId)
        AddOutput(command, "@AssessmentSessionId", SqlDbType.BigInt)
        AddOutput(command, "@StudentId", SqlDbType.Int)
        AddOutput(command, "@AreaId", SqlDbType.Int)
        AddOutput(command, "@IpAddress", SqlDbType.VarChar, 15)
        AddOutput(command, "@TestInstanceStatus", SqlDbType.Int)
        AddOutput(command, "@SegmentId", SqlDbType.Int)
        AddOutput(command, "@LastActivity", SqlDbType.DateTime)
        AddOutput(command, "@AssessmentStartedAt", SqlDbType.DateTime)
        AddOutput(command, "@AdaptiveTestDefinitionId", SqlDbType.Int)
        AddOutput(command, "@AdaptiveTestInstanceSessionId", SqlDbType.Int)
        AddOutput(command, "@CurriculumAlignmentGuideId", SqlDbType.Int)
        AddOutput(command, "@AdaptiveTestingIrregularityOption", SqlDbType.Int)
        AddOutput(command, "@MachineUniqueId", SqlDbType.UniqueIdentifier)
        AddOutput(command, "@AdaptiveTestingMachineId", SqlDbType.Int)
        AddOutput(command, "@LastTestCompletedTime", SqlDbType.DateTime)

        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()

        Dim sessionId As Long = GetOutputInt64(command, "@AssessmentSessionId")

        ' A session id of 0, including NULL, means no session came back for the instance and is
        ' treated as an error.
        If sessionId = 0 Then
          Throw New Exception("Unable to retrieve session information from adaptive test instance " + adaptiveTestinstanceId.ToString())
        End If
        Dim session As New Session
        session.Id = sessionId
        session.StudentId = GetOutputInt32(command, "@StudentId")
        session.AreaId = GetOutputInt32(command, "@AreaId")
        session.IpAddress = CType(GetOutput(command, "@IpAddress"), String)

        session.AdaptiveTestDefinitionId = GetOutputInt32(command, "@AdaptiveTestDefinitionId")
        ' @AdaptiveTestInstanceId was added as an input with AddWithValue, so this reads back the
        ' id that was sent.
        session.AdaptiveTestInstanceId = GetOutputInt32(command, "@AdaptiveTestInstanceId")
        session.AdaptiveTestInstanceSessionId = GetOutputInt32(command, "@AdaptiveTestInstanceSessionId")
        session.CurriculumAlignmentGuideId = GetOutputInt32(command, "@CurriculumAlignmentGuideId")
        session.IrregularityDetectionOption = CType(GetOutputInt32(command, "@AdaptiveTestingIrregularityOption"), IrregularityDetectionOption)
        session.CurrentSegment = CType(GetOutputInt32(command, "@SegmentId"), PSSegmentType)

        ' A NULL LastActivity becomes Date's default value, since CType of Nothing to Date gives
        ' it.
        session.LastActivity = CType(GetOutput(command, "@LastActivity"), Date)
        session.AssessmentStartedAt = CType(GetOutput(command, "@AssessmentStartedAt"), Date)
        ' The machine identity is resolved through the cached GetMachineIdentity, which throws
        ' when the GUID has no machine id.
        session.MachineId = GetMachineIdentity(CType(GetOutput(command, "@MachineUniqueId"), Guid))
        session.LastTestCompletedTime = CType(GetOutput(command, "@LastTestCompletedTime"), Date?)

        Dim outputStatus As Integer = GetOutputInt32(command, "@TestInstanceStatus")

        ' Codes 0 to 3 are session statuses; any other code means the instance is spoiled and the
        ' code is the spoil reason, e.g. 5 sets Status to Spoiled and SpoilReason to 5, matching
        ' the handling in SaveItemResponse.
        If outputStatus >= 0 AndAlso outputStatus <= 3 Then
          session.Status = CType(outputStatus, AssessmentSessionStatus)
          session.SpoilReason = AssessmentSpoilReason.NotSpoiled
        Else
          session.Status = AssessmentSessionStatus.Spoiled
          session.SpoilReason = CType(outputStatus, AssessmentSpoilReason)
        End If

        'Load the student information.
        Dim student As StudentSettings = LoadStudentSettings(session.StudentId)
        session.ActualGradeLevel = student.ActualGradeLevel
        session.CustomerId = student.CustomerId
        session.IsAccommodated = student.IsAccommodated(session.AreaId)
        session.IsCourseAccommodated = student.IsCourseAccommodated(session.AreaId)
        session.OrganizationId = student.OrganizationId
        session.StartingGradeLevel = student.AccommodatedGradeLevel(session.AreaId)

        'Load the customer settings.
        Dim customer As ICustomerTestSettings = context.GetMultiCAGCustomerTestSettings(session.CustomerId, student.OrganizationId, session.AreaId)
        session.IsCustomer = customer.IsPaying
        session.ShowOnlySkillsInStandard = customer.ShowOnlySkillsInStandard
        session.AdaptiveContentBuildId = customer.AdaptiveContentBuildId

        session.HasNationalCag = customer.HasNationalCag

        'can we show the trialitems
        session.DisplayTrialItems = context.AlwaysShowTrialItems OrElse customer.IsPaying
        ' State is rebuilt only after the fields it reads (customer, organization, area, grade,
        ' ids) are set on the session.
        ReloadSessionState(context, session)
        session.RecordSessionEvent("CreateSession", "Session " + session.Id.ToString() + " created from test instance " + adaptiveTestinstanceId.ToString(), Nothing, Nothing, True)

        Return session
      End If
    End Function

    ''' <summary>
    ''' Recreates session state and, for non-demo sessions, replays saved responses through
    ''' AssessmentEngine.HandleItemResponse so proficiency, testlet position and completed testlets
    ''' match what the database holds.
    ''' </summary>
    Public Sub ReloadSessionState(ByVal context As IGlobalContext, ByVal session As Session)
      Dim customer As ICustomerTestSettings = context.GetMultiCAGCustomerTestSettings(session.CustomerId, session.OrganizationId, session.AreaId)
      CreateSessionState(session, customer)

      If session.IsDemo Then
        Return
      End If

      'Fetch back all the responses
      Dim testletResponses As New List(Of ReloadedResponse2)
      Dim trialResponses As New List(Of ReloadedResponse2)
      Dim trialTestlets As New List(Of Long)
      ' Using blocks dispose the reader and the connection even when reading throws.
      Using connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()

        'Serve up this query
        Dim command As New System.Data.SqlClient.SqlCommand(Sp2AssessmentSessionResponsesLoad, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        Using reader As System.Data.SqlClient.SqlDataReader = command.ExecuteReader()
          'Read testlet responses
          While reader.Read()
            Dim reloaded As New ReloadedResponse2
            reloaded.Id = reader.GetInt32(reader.GetOrdinal("AdaptiveItemId"))
            reloaded.AdaptiveTestletId = reader.GetInt32(reader.GetOrdinal("AdaptiveTestletId"))
            reloaded.AdaptivePassageId = reader.GetInt32(reader.GetOrdinal("AdaptivePassageId"))
            ' TestletSequence is read with GetInt16, so the column must be smallint.
            reloaded.TestletSequence = reader.GetInt16(reader.GetOrdinal("TestletSequence"))
            reloaded.AnsweredAt = reader.GetDateTime(reader.GetOrdinal("AnsweredAt"))
            If reader.IsDBNull(reader.GetOrdinal("TimeToLoad")) Then
              reloaded.TimeToLoad = Nothing
            Else
              reloaded.TimeToLoad = reader.GetInt32(reader.GetOrdinal("TimeToLoad"))
            End If
            If reader.IsDBNull(reader.GetOrdinal("TimeToRead")) Then
              reloaded.TimeToRead = Nothing
            Else
              reloaded.TimeToRead = reader.GetInt32(reader.GetOrdinal("TimeToRead"))
            End If
            If reader.IsDBNull(reader.GetOrdinal("TimeToAnswer")) Then
              reloaded.TimeToAnswer = Nothing
            Else
              reloaded.TimeToAnswer = reader.GetInt32(reader.GetOrdinal("TimeToAnswer"))
            End If
            reloaded.Answer = reader.GetString(reader.GetOrdinal("Answer"))
            reloaded.Letter = reader.GetString(reader.GetOrdinal("Letter"))
            testletResponses.Add(reloaded)
          End While

          reader.NextResult()

          'Read trial responses
          While reader.Read()
            Dim trialResponse As New ReloadedResponse2
            trialResponse.Id = reader.GetInt32(reader.GetOrdinal("AdaptiveTrialItemId"))
            trialResponse.AnsweredAt = reader.GetDateTime(reader.GetOrdinal("AnsweredAt"))
            If reader.IsDBNull(reader.GetOrdinal("TimeToLoad")) Then
              trialResponse.TimeToLoad = Nothing
            Else
              trialResponse.TimeToLoad = reader.GetInt32(reader.GetOrdinal("TimeToLoad"))
            End If
            If reader.IsDBNull(reader.GetOrdinal("TimeToRead")) Then
              trialResponse.TimeToRead = Nothing
            Else
              trialResponse.TimeToRead = reader.GetInt32(reader.GetOrdinal("TimeToRead"))
            End If
            If reader.IsDBNull(reader.GetOrdinal("TimeToAnswer")) Then
              trialResponse.TimeToAnswer = Nothing
            Else
              trialResponse.TimeToAnswer = reader.GetInt32(reader.GetOrdinal("TimeToAnswer"))
            End If
            trialResponse.Answer = reader.GetString(reader.GetOrdinal("Answer"))
            trialResponse.Letter = reader.GetString(reader.GetOrdinal("Letter"))
            trialResponses.Add(trialResponse)
          End While

          'Read completed trial testlets
          reader.NextResult()
          While reader.Read()
            trialTestlets.Add(reader.GetInt32(reader.GetOrdinal("AdaptiveTestletId")))
          End While
        End Using
      End Using

      'Sort the testlet responses and trial responses by overall sequence (in order to restore session).
      testletResponses.Sort()
      trialResponses.Sort()

      'Load the student's score from their last complete test session.  When a session is in progress, the proficiency and
      'standard error are not stored in the database.  In this case, response replay requires a starting point.  Using the
      'last completed proficiency usually results in a good choice in item difficulty.
      Dim studentProficiency As Logit = Nothing
      ' Past proficiency is fetched only when the customer uses it for retests; otherwise Nothing
      ' is passed to SetStartingPoint.
      If (customer.UseProficiencyForRetests) Then studentProficiency = GetStudentPastProficiency(session)
      'Set the starting grade level setting for the session in case the student didn't actually take the test.
      AssessmentEngine.SetStartingPoint(context, session, studentProficiency, customer.UseProficiencyForRetests)

      ' With no saved responses only the starting point is set and the whole replay is skipped.
      If testletResponses.Count > 0 Then
        'Set the current testlet according to the first scored response.
        Dim testletId As Integer = testletResponses(0).AdaptiveTestletId
        Dim pool As IItemPool = context.LoadItemPool(context.LoadTestletParameters(testletId).ItemPoolId)

        For Each testletResponse As ReloadedResponse2 In testletResponses
          'Convert the adaptive item response (A, B, C, or D) into the expected item response value.
          'The item response was already validated and saved, so this step could be safely skipped
          'and zero passed instead (used by tags to determine the correct answer).  However we
          'do not timing information correct.
          Dim responseValue As ScoredResponse.ScoreResult = ScoredResponse.ScoreResult.Incorrect
          ' Answer codes: "C" is correct, "1" to "4" are foils, and any other code stays
          ' Incorrect.
          Select Case testletResponse.Answer
            Case "C"
              responseValue = ScoredResponse.ScoreResult.Correct
            Case "1"
              responseValue = ScoredResponse.ScoreResult.Foil1
            Case "2"
              responseValue = ScoredResponse.ScoreResult.Foil2
            Case "3"
              responseValue = ScoredResponse.ScoreResult.Foil3
            Case "4"
              responseValue = ScoredResponse.ScoreResult.Foil4
          End Select

          Dim tLoadTime As Integer? = testletResponse.TimeToLoad
          Dim tReadTime As Integer? = testletResponse.TimeToRead
          Dim tAnswerTime As Integer? = testletResponse.TimeToAnswer

          ' Missing timing values are replayed as 0 rather than left empty.
          If Not tLoadTime.HasValue Then tLoadTime = 0
          If Not tReadTime.HasValue Then tReadTime = 0
          If Not tAnswerTime.HasValue Then tAnswerTime = 0

          'Convert the item response into a response object
          Dim response As New ScoredResponse(context, session, False, testletResponse.Id, 0, responseValue, tLoadTime.Value, _
                                             tReadTime.Value, tAnswerTime.Value, testletResponse.Letter, Nothing)

          'Set the next testlet according to the testlet of the response.
          If testletResponse.AdaptiveTestletId <> testletId Then
            Dim testDef As AdaptiveTestDefinition = DirectCast(context.LoadTestDefinition(session.AdaptiveTestDefinitionId), AdaptiveTestDefinition)
            Dim nextTestlet As NextTestlet = testDef.GetNextTestlet(testletId)
            Dim sp As Logit = Logit.Meaningless
            ' SpeculativeAbility is used only when there are responses but ability cannot be
            ' calculated; otherwise the entire test's Proficiency is taken, and a Meaningless
            ' speculative value also falls back to it.
            If (Not session.State.EntireTest.CanCalculateAbility) AndAlso session.State.EntireTest.Count > 0 Then
              sp = New SpeculativeAbility(session.State.EntireTest).Proficiency
              session.State.SearchProficiency = sp
            Else
              session.State.SearchProficiency = session.State.EntireTest.Proficiency
            End If
            If sp.IsMeaningless Then
              sp = session.State.SearchProficiency
            End If
            session.State.SearchProficiency = sp + nextTestlet.ProficiencyShift
            ' SetNextTestlet moves state to the response's testlet; testletId is updated last so
            ' the comparison above always uses the previous testlet.
            session.State.SetNextTestlet(testletResponse.AdaptiveTestletId)
            pool = context.LoadItemPool(context.LoadTestletParameters(testletResponse.AdaptiveTestletId).ItemPoolId)
            session.State.SearchProficiency = pool.AdjustProficiency(session.State.SearchProficiency)
            testletId = testletResponse.AdaptiveTestletId
          End If

          'Set the current item and response information on the testlet.
          session.State.CurrentTestlet.CurrentItem = pool.RetrieveItem(testletResponse.Id)
          session.State.CurrentTestItems.Add(testletResponse.Id)
          If testletResponse.AdaptivePassageId <> 0 Then
            ' Passage items are counted per testlet as a Byte, so the count cannot go past 255
            ' without an overflow exception.
            session.State.CurrentTestlet.PassageItems += Convert.ToByte(1)
          End If

          'Handle the scored response.
          AssessmentEngine.HandleItemResponse(context, session, response, True)
        Next

        'Move to next testlet if testlet is completed.
        If session.State.CurrentTestlet IsNot Nothing AndAlso trialTestlets.Contains(session.State.CurrentTestlet.AdaptiveTestletId) Then
          AssessmentEngine.MoveToNextTestlet(context, session)
        End If

        ' Every testlet completed during replay already has its score in the database, so each is
        ' flagged IsSaved, which makes SaveTestletScore return without writing it again.
        For testletIndex As Integer = 0 To session.State.CompletedTestlets.Count - 1
          session.State.CompletedTestlets(testletIndex).IsSaved = True
        Next
      End If

      ' Clears the last replayed item from the current testlet after replay.
      If session.State.CurrentTestlet IsNot Nothing Then
        session.State.CurrentTestlet.CurrentItem = Nothing
      End If
    End Sub

    'Load the student's score from their last completed test session.  When a session is in progress, the proficiency and
    'standard error are not stored in the database.  In this case, response replay requires a starting point.  Using the
    'last completed proficiency usually results in a good choice in item difficulty.
    Public Function GetStudentPastProficiency(ByVal session As Session) As Logit

      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpStudentLastProficiencyLoad, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@StudentId", session.StudentId)
      command.Parameters.AddWithValue("@AreaId", session.AreaId)
      AddOutput(command, "@LastProficiency", SqlDbType.Real)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()

      Return GetOutputLogit(command, "@LastProficiency")

    End Function

    ''' <summary>
    ''' Builds a Session from fixed values and XML attributes rather than a query: the student id is
    ''' the result id, area and instance ids are 1, CAGID and IID come from the result document
    ''' root, and times are the current time. Student and multi-CAG customer settings then complete
    ''' it.
    ''' </summary>
    Public Function LoadSession(ByVal context As GlobalContext, ByVal sessionId As Long) As Session
      Dim resultElement As XmlElement = _resultGroup.OwnerDocument.DocumentElement

      Dim returnValue As New Session

      returnValue.Id = sessionId
      ' _resultId is a Long; Convert.ToInt32 throws OverflowException for values outside the
      ' Integer range.
      returnValue.StudentId = Convert.ToInt32(_resultId)
      returnValue.AreaId = 1 'adaptiveGroupName
      returnValue.IpAddress = "192.168.1.1" 'IP Address of the machine
      'Load the global settings
      returnValue.AdaptiveTestDefinitionId = 1
      returnValue.AdaptiveTestInstanceId = 1 'adaptive test  instance id
      returnValue.AdaptiveTestInstanceSessionId = 1
      returnValue.CurriculumAlignmentGuideId = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultElement, "CAGID", "0"))


      returnValue.IrregularityDetectionOption = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultElement, "IID", "0")), IrregularityDetectionOption)

      Dim outcomeStatus As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(_resultGroup, "OT", "0"))

      returnValue.CurrentSegment = PSSegmentType.Assessment
      returnValue.LastActivity = Date.Now
      returnValue.AssessmentStartedAt = Date.Now 'Is the time session created.
      ' A new random GUID with machine id 1 serves as the machine identity, so no machine lookup
      ' happens here.
      returnValue.MachineId = New MachineIdentity(Guid.NewGuid(), 1)
      returnValue.IsContentViewer = False
      returnValue.RecordEvents = True
      returnValue.BrowserId = 1
      returnValue.ScreenAccommodation = ScreenAccommodationType.None
      returnValue.LastTestCompletedTime = Date.Now

      ' Status is fixed at 3, which falls in the 0 to 3 range and so is treated as a status with
      ' no spoil reason.
      Dim testInstanceStatus As Integer = 3
      If testInstanceStatus >= 0 AndAlso testInstanceStatus <= 3 Then
        returnValue.Status = CType(testInstanceStatus, AssessmentSessionStatus)
        returnValue.SpoilReason = AssessmentSpoilReason.NotSpoiled
      Else
        returnValue.Status = AssessmentSessionStatus.Spoiled
        returnValue.SpoilReason = CType(testInstanceStatus, AssessmentSpoilReason)
      End If

      'Load the student information.
      Dim student As StudentSettings = LoadStudentSettings(returnValue.StudentId)
      returnValue.ActualGradeLevel = student.ActualGradeLevel
      returnValue.CustomerId = student.CustomerId
      returnValue.IsAccommodated = student.IsAccommodated(returnValue.AreaId)
      returnValue.IsCourseAccommodated = student.IsCourseAccommodated(returnValue.AreaId)
      returnValue.OrganizationId = student.OrganizationId
      returnValue.StartingGradeLevel = student.AccommodatedGradeLevel(returnValue.AreaId)
      'Load the customer settings.
      Dim customer As ICustomerTestSettings = context.GetMultiCAGCustomerTestSettings(returnValue.CustomerId, student.OrganizationId, returnValue.AreaId)
      returnValue.IsCustomer = customer.IsPaying
      returnValue.ShowOnlySkillsInStandard = customer.ShowOnlySkillsInStandard
      returnValue.AdaptiveContentBuildId = customer.AdaptiveContentBuildId

      returnValue.HasNationalCag = customer.HasNationalCag
      returnValue.AdaptiveContentBuildId = customer.AdaptiveContentBuildId
      'can we show the trialitems
      returnValue.DisplayTrialItems = context.AlwaysShowTrialItems OrElse customer.IsPaying
      ' IsDemo comes from the customer settings, which the multi-CAG XML loader sets to False.
      returnValue.IsDemo = customer.IsDemo

      Return returnValue
    End Function

    ''' <summary>
    ''' Writes segment, status, activity time, instance ids, tutorial flag, browser and screen
    ''' accommodation. A spoiled session stores its spoil reason as the status and then also spoils
    ''' its test instance; the method returns True, and failures propagate as exceptions.
    ''' </summary>
    Public Function SaveSession(ByVal session As Session) As Boolean
      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpSessionSave, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
      command.Parameters.AddWithValue("@CurrentSegment", CType(session.CurrentSegment, Integer))
      If session.Status = AssessmentSessionStatus.Spoiled Then
        command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.SpoilReason, Integer))
      Else
        command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.Status, Integer))
      End If
      command.Parameters.AddWithValue("@LastActivity", session.LastActivity)
      ' An id of 0 means the session has no instance yet and is stored as NULL; the instance
      ' session id follows the same rule.
      If session.AdaptiveTestInstanceId = 0 Then
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", DBNull.Value)
      Else
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
      End If
      If session.AdaptiveTestInstanceSessionId = 0 Then
        command.Parameters.AddWithValue("@AdaptiveTestInstanceSessionId", DBNull.Value)
      Else
        command.Parameters.AddWithValue("@AdaptiveTestInstanceSessionId", session.AdaptiveTestInstanceSessionId)
      End If
      ' WatchedTutorial sends "T" when set and NULL otherwise, never "F".
      If session.WatchedTutorial Then
        command.Parameters.AddWithValue("@WatchedTutorial", "T")
      Else
        command.Parameters.AddWithValue("@WatchedTutorial", DBNull.Value)
      End If
      command.Parameters.AddWithValue("@RecentBrowserId", session.BrowserId)
      command.Parameters.AddWithValue("@ScreenAccommodationId", session.ScreenAccommodation)

      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      ' Spoiling the instance runs after the session row is saved, so both rows carry the same
      ' spoil reason.
      If session.Status = AssessmentSessionStatus.Spoiled Then
        SpoilAdaptiveTestInstance(session)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Returns the active session id for the student and area, or 0 when the output is NULL.
    ''' </summary>
    Public Function GetActiveSessionId(ByVal studentId As Integer, ByVal areaId As Integer) As Long
      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpActiveSessionIdGet, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@StudentId", studentId)
      command.Parameters.AddWithValue("@AreaId", areaId)
      AddOutput(command, "@AssessmentSessionId", SqlDbType.BigInt)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      Return GetOutputInt64(command, "@AssessmentSessionId")
    End Function

    ''' <summary>
    ''' If a test instance is open, spoil it with the reason given.
    ''' </summary>
    ''' <param name="session">The session which is spoiled</param>
    ''' <remarks></remarks>
    Public Sub SpoilAdaptiveTestInstance(ByVal session As Session)
      Dim spName As String = ""
      If _usePsapTables Then
        spName = SpAdaptiveTestInstanceSpoil
      Else
        spName = Sp2AdaptiveTestInstanceSpoil
      End If

      If session.AdaptiveTestInstanceId = 0 Then
        Return
      End If
      Try
        Dim connection As New Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()
        Dim command As New Data.SqlClient.SqlCommand(spName, connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        command.Parameters.AddWithValue("@AdaptiveTestInstanceId", session.AdaptiveTestInstanceId)
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.SpoilReason, Integer))
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch ex As Data.SqlClient.SqlException
        Throw New Exception("Sql Exception attempting to spoil adaptive test instance " _
                            + session.AdaptiveTestInstanceId.ToString() + " for session " _
                            + session.Id.ToString(), ex)
      End Try
    End Sub

    ''' <summary>
    ''' 0, including a NULL output, means no active instance, which makes CreateSessionFromInstance
    ''' return Nothing.
    ''' </summary>
    Private Function GetActiveAdaptiveTestInstanceId(ByVal studentId As Integer, ByVal areaId As Integer) As Integer
      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpActiveAdaptiveTestInstanceIdGet, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@StudentId", studentId)
      command.Parameters.AddWithValue("@AreaId", areaId)
      AddOutput(command, "@AdaptiveTestInstanceId", SqlDbType.Int)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      Return GetOutputInt32(command, "@AdaptiveTestInstanceId")
    End Function

    ''' <summary>
    ''' Builds a new active session from student and multi-CAG customer settings, decides the
    ''' starting grade from the retest rule, inserts the session row and records a CreateSession
    ''' event. The database assigns the session id, read back from the output after the insert.
    ''' </summary>
    Public Function CreateSession(ByVal context As IGlobalContext, ByVal student As StudentSettings, _
                                  ByVal areaId As Integer, ByVal ipAddress As String, _
                                  ByVal machineId As MachineIdentity, _
                                  ByVal segment As PSSegmentType, ByVal browserId As Integer, _
                                  ByVal isContentViewer As Boolean, ByVal recordEvents As Boolean, _
                                  ByVal screenAccommodationType As Integer) As Session
      Dim customer As ICustomerTestSettings = context.GetMultiCAGCustomerTestSettings(student.CustomerId, student.OrganizationId, areaId)
      Dim session As New Session
      session.IsDemo = customer.IsDemo
      session.StudentId = student.StudentId
      session.CustomerId = student.CustomerId
      session.AreaId = areaId
      session.CurrentSegment = segment
      session.Status = AssessmentSessionStatus.Active
      session.AdaptiveTestDefinitionId = customer.AdaptiveTestDefinitionId
      session.CurriculumAlignmentGuideId = customer.CurriculumAlignmentGuideId
      session.ShowOnlySkillsInStandard = customer.ShowOnlySkillsInStandard
      session.SpoilReason = AssessmentSpoilReason.NotSpoiled
      session.IpAddress = ipAddress
      session.ActualGradeLevel = student.ActualGradeLevel
      session.AdaptiveContentBuildId = customer.AdaptiveContentBuildId
      session.IsAccommodated = student.IsAccommodated(areaId)
      session.IsCourseAccommodated = student.IsCourseAccommodated(areaId)
      session.IsCustomer = customer.IsPaying
      session.OrganizationId = student.OrganizationId
      session.StartingGradeLevel = student.AccommodatedGradeLevel(areaId)
      session.HasNationalCag = customer.HasNationalCag
      ' Demo sessions never detect irregularities; other sessions take the customer's option.
      If session.IsDemo Then
        session.IrregularityDetectionOption = IrregularityDetectionOption.DoNotDetect
      Else
        session.IrregularityDetectionOption = customer.IrregularityDetectionOption
      End If
      session.LastActivity = Date.Now
      session.MachineId = machineId
      session.IsContentViewer = isContentViewer
      session.IsDemo = customer.IsDemo
      session.RecordEvents = recordEvents
      session.State = Nothing
      session.DisplayTrialItems = context.AlwaysShowTrialItems OrElse customer.IsPaying
      session.BrowserId = browserId
      session.ScreenAccommodation = CType(screenAccommodationType, ScreenAccommodationType)
      Try
        'to check it is a retest or not
        'depends on retest we reset student grade level for start.
        Dim proficiency As Logit = Instance.GetStudentPastProficiency(session)
        ' When a past proficiency exists and the customer uses it for retests, the starting grade
        ' is cleared, and CreateAdaptiveTestInstance later sends that as NULL; otherwise the
        ' accommodated grade is kept.
        If proficiency IsNot Nothing Then
          'not null then the student is retesting and if he is retesting and preferes student's already taken proficiency as start. make grade level nothing
          If customer.UseProficiencyForRetests Then
            session.StartingGradeLevel = Nothing
          Else
            session.StartingGradeLevel = student.AccommodatedGradeLevel(areaId)
          End If
        Else
          session.StartingGradeLevel = student.AccommodatedGradeLevel(areaId)
        End If
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        'Add the session entry
        connection.Open()
        Dim command As New System.Data.SqlClient.SqlCommand(SpSessionCreate, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@StudentId", session.StudentId)
        command.Parameters.AddWithValue("@AreaId", session.AreaId)
        command.Parameters.AddWithValue("@AdaptiveTestDefinitionId", session.AdaptiveTestDefinitionId)
        command.Parameters.AddWithValue("@AdaptiveTestingIrregularityOption", CType(session.IrregularityDetectionOption, Integer))
        ' A zero alignment guide id is sent as NULL.
        If session.CurriculumAlignmentGuideId <> 0L Then
          command.Parameters.AddWithValue("@CurriculumAlignmentGuideId", session.CurriculumAlignmentGuideId)
        Else
          command.Parameters.AddWithValue("@CurriculumAlignmentGuideId", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@RemoteAddress", session.IpAddress)
        command.Parameters.AddWithValue("@SegmentId", CType(session.CurrentSegment, Integer))
        command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.Status, Integer))
        command.Parameters.AddWithValue("@LastActivity", session.LastActivity)
        command.Parameters.AddWithValue("@MachineUniqueId", session.MachineId.UniqueId)
        command.Parameters.AddWithValue("@AdaptiveTestingMachineId", session.MachineId.AdaptiveTestingMachineId)
        ' Booleans are sent to the procedure as "T" or "F" strings.
        If session.IsContentViewer Then
          command.Parameters.AddWithValue("@IsContentViewer", "T")
        Else
          command.Parameters.AddWithValue("@IsContentViewer", "F")
        End If
        If session.IsDemo Then
          command.Parameters.AddWithValue("@IsDemo", "T")
        Else
          command.Parameters.AddWithValue("@IsDemo", "F")
        End If
        If session.RecordEvents Then
          command.Parameters.AddWithValue("@RecordEvents", "T")
        Else
          command.Parameters.AddWithValue("@RecordEvents", "F")
        End If
        command.Parameters.AddWithValue("@RecentBrowserId", session.BrowserId)
        command.Parameters.AddWithValue("@ScreenAccommodationId", session.ScreenAccommodation)
        AddOutput(command, "@AssessmentSessionId", SqlDbType.BigInt)
        AddOutput(command, "@LastTestCompletedTime", SqlDbType.DateTime)
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
        ' CType of Nothing to Long gives 0, so a NULL id output leaves the session with id 0.
        session.Id = CType(GetOutput(command, "@AssessmentSessionId"), Long)
        session.LastTestCompletedTime = CType(GetOutput(command, "@LastTestCompletedTime"), Date?)
        session.RecordSessionEvent("CreateSession", "New session created for student " + student.StudentId.ToString(), Nothing, Nothing, True)
      Catch ex As Exception
        Throw ex
      End Try
      Return session
    End Function

    ''' <summary>
    ''' Create a new machine identifier.
    ''' </summary>
    ''' <returns>The unique identifier for the machine</returns>
    ''' <remarks></remarks>
    Public Function CreateMachineId() As Guid
      Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New System.Data.SqlClient.SqlCommand(SpMachineIdCreate, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      AddOutput(command, "@MachineId", SqlDbType.Int)
      AddOutput(command, "@UniqueId", SqlDbType.UniqueIdentifier)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      Dim result As Object = GetOutput(command, "@UniqueId")
      If result Is Nothing Then
        Return Nothing
      Else
        Return CType(result, Guid)
      End If
    End Function

    ''' <summary>
    ''' Find the machine identity object matching the unique identifier.
    ''' </summary>
    ''' <param name="uniqueId">The unique identifier</param>
    ''' <returns>The machine identity object</returns>
    ''' <remarks>On the first call, this method will query the database.  The result is stored 
    ''' cache and subsequently queried from cache.</remarks>
    Public Function GetMachineIdentity(ByVal uniqueId As Guid) As MachineIdentity
      ' The failure is logged and then rethrown with Throw, which keeps the original stack trace.
      Try
        Return CacheManager.Load(Of MachineIdentity)(MachineIdentity.GetCacheId(uniqueId), New MachineIdentityDelegate(AddressOf GetMachineIdentityFromDatabase), uniqueId)
      Catch ex As Exception
        LogError("Error in calling the delegate method of GetMachineIdentity() to retrieve the MachineId", ex)
        'must throw the exception to prevent an assessment session to start without a machine Identity
        Throw
      End Try
    End Function
    ''' <summary>
    ''' Find the machine identity object matching the unique identifier.
    ''' </summary>
    ''' <param name="uniqueId">The unique identifier</param>
    ''' <returns>The machine identity object</returns>
    ''' <remarks></remarks>
    Private Function GetMachineIdentityFromDatabase(ByVal uniqueId As Guid) As MachineIdentity
      Dim connection As New Data.SqlClient.SqlConnection(_connectionString)
      connection.Open()
      Dim command As New Data.SqlClient.SqlCommand(SpAdaptiveTestingMachineIdGet, connection)
      command.CommandType = Data.CommandType.StoredProcedure
      command.Parameters.AddWithValue("@UniqueId", uniqueId)
      AddOutput(command, "@MachineId", SqlDbType.Int)
      command.CommandTimeout = MagicNumberForTimeout
      command.ExecuteNonQuery()
      connection.Close()
      Dim val As New MachineIdentity(uniqueId, GetOutputInt32(command, "@MachineId"))
      If val.AdaptiveTestingMachineId <> 0 Then
        Return val
      Else
        Throw New Exception("Unable to retrieve a valid MachineId integer for unique machine id " + uniqueId.ToString())
      End If
    End Function

    ''' <summary>
    ''' Record an event for a particular session.
    ''' </summary>
    ''' <param name="session">The session</param>
    ''' <param name="action">The action that occurred</param>
    ''' <param name="description">The description</param>
    Public Sub RecordSessionEvent(ByVal session As Session, ByVal action As String, Optional ByVal description As String = Nothing, Optional ByVal responseItemId As Long? = Nothing, Optional ByVal itemResponse As String = Nothing)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()
        Dim command As New System.Data.SqlClient.SqlCommand(SpAssessmentSessionEventCreate, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", session.Id)
        command.Parameters.AddWithValue("@ServiceAction", action)
        command.Parameters.AddWithValue("@CurrentSegment", CType(session.CurrentSegment, Integer))
        ' Without state or a current testlet both testlet and item go out as NULL; with a testlet
        ' but no current item only the item is NULL.
        If session.State IsNot Nothing AndAlso session.State.CurrentTestlet IsNot Nothing Then
          command.Parameters.AddWithValue("@CurrentTestletId", session.State.CurrentTestlet.AdaptiveTestletId)
          If session.State.CurrentTestlet.CurrentItem IsNot Nothing Then
            command.Parameters.AddWithValue("@CurrentItemId", session.State.CurrentTestlet.CurrentItem.Id)
          Else
            command.Parameters.AddWithValue("@CurrentItemId", DBNull.Value)
          End If
        Else
          command.Parameters.AddWithValue("@CurrentTestletId", DBNull.Value)
          command.Parameters.AddWithValue("@CurrentItemId", DBNull.Value)
        End If
        If responseItemId.HasValue Then
          command.Parameters.AddWithValue("@ResponseItemId", responseItemId.Value)
        Else
          command.Parameters.AddWithValue("@ResponseItemId", DBNull.Value)
        End If
        If itemResponse IsNot Nothing Then
          command.Parameters.AddWithValue("@ItemResponse", itemResponse)
        Else
          command.Parameters.AddWithValue("@ItemResponse", DBNull.Value)
        End If
        ' As in SaveSession, a spoiled session stores its spoil reason in place of its status.
        If session.Status = AssessmentSessionStatus.Spoiled Then
          command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.SpoilReason, Integer))
        Else
          command.Parameters.AddWithValue("@TestInstanceStatus", CType(session.Status, Integer))
        End If
        If description IsNot Nothing Then
          command.Parameters.AddWithValue("@EventDescription", description)
        Else
          command.Parameters.AddWithValue("@EventDescription", DBNull.Value)
        End If
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch oEx As Exception
        LogError(oEx)
      End Try
    End Sub

    ''' <summary>
    ''' Record an event for a particular session.
    ''' </summary>
    ''' <param name="sessionId">The session id</param>
    ''' <param name="action">The action that occurred</param>
    ''' <param name="description">The description</param>
    Public Sub RecordSessionEvent(ByVal sessionId As Long, ByVal action As String, Optional ByVal description As String = Nothing)
      Try
        Dim connection As New System.Data.SqlClient.SqlConnection(_connectionString)
        connection.Open()
        Dim command As New System.Data.SqlClient.SqlCommand(SpAssessmentSessionEventCreate, connection)
        command.CommandType = Data.CommandType.StoredProcedure
        command.Parameters.AddWithValue("@AssessmentSessionId", sessionId)
        command.Parameters.AddWithValue("@ServiceAction", action)
        command.Parameters.AddWithValue("@CurrentSegment", DBNull.Value)
        command.Parameters.AddWithValue("@CurrentTestletId", DBNull.Value)
        command.Parameters.AddWithValue("@CurrentItemId", DBNull.Value)
        command.Parameters.AddWithValue("@ResponseItemId", DBNull.Value)
        command.Parameters.AddWithValue("@ItemResponse", DBNull.Value)
        command.Parameters.AddWithValue("@TestInstanceStatus", DBNull.Value)
        If description IsNot Nothing Then
          command.Parameters.AddWithValue("@EventDescription", description)
        Else
          command.Parameters.AddWithValue("@EventDescription", DBNull.Value)
        End If
        command.CommandTimeout = MagicNumberForTimeout
        command.ExecuteNonQuery()
        connection.Close()
      Catch oEx As Exception
        LogError(oEx)
      End Try
    End Sub
#End Region

#Region "[ Static Class Variables ]"
    ''' <summary>
    ''' Set by Initialize and read through Instance; it is Nothing until Initialize runs, and each
    ''' Initialize call replaces it.
    ''' </summary>
    Private Shared _instance As ProviderDataAccess = Nothing


#End Region


#Region "[ Initializers and Constructor ]"
    ' the method is a helper to clean up the long list of parameters 
    ' to the constructor.
    Public Shared Function Initialize(ByVal connectionString As String, ByVal programID As Long, _
                                    ByVal formName As String, ByVal formID As Long, _
                                    ByVal storageObject As VELTADOR.Storage.IStorage, ByVal ignoreCache As Boolean, _
                                    ByVal language As String, ByVal invalidSelectionOptions As Long, _
                                    ByVal adaptiveSectionID As Long, _
                                    ByVal testGroup As System.Xml.XmlElement, _
                                    ByVal resultGroup As System.Xml.XmlElement, _
                                    ByVal resultId As Long, _
                                    Optional ByVal usePsapTables As Boolean = True) As ProviderDataAccess
      ' Each call builds a new instance with empty caches and replaces the shared one; code that
      ' kept a reference to the old instance keeps using it.
      _instance = New ProviderDataAccess(connectionString, programID, formName, formID, storageObject, _
                                            ignoreCache, language, invalidSelectionOptions, _
                                            adaptiveSectionID, testGroup, resultGroup, resultId, _
                                            usePsapTables)
      Return _instance

    End Function
    ''' <summary>
    ''' No lazy creation: returns Nothing until Initialize has been called.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As ProviderDataAccess
      Get
        Return _instance
      End Get
    End Property

    ''' <summary>
    ''' Constructor-supplied settings: _usePsapTables picks between Psp and Psp2 procedures,
    ''' _resultId becomes the student id in LoadSession, and _adaptiveSectionId is the section and
    ''' starting testlet in LoadGlobalContext.
    ''' </summary>
    Private _usePsapTables As Boolean
    Private _programId As Long
    Private _resultId As Long
    Private _formName As String
    Private _formId As Long
    Private _adaptiveSectionId As Integer
    Private _language As String
    Private _invalidSelectionOptions As Long
    Private _storage As VELTADOR.Storage.IStorage
    Private _ignoreCache As Boolean

    ''' <summary>
    ''' Stores every argument without validation or database access; adaptiveSectionID is narrowed
    ''' with Convert.ToInt32, which throws OverflowException for values outside the Integer range.
    ''' </summary>
    Public Sub New(ByVal connectionString As String,
                   ByVal programID As Long,
                   ByVal formName As String,
                   ByVal formID As Long,
                   ByVal storageObject As VELTADOR.Storage.IStorage,
                   ByVal ignoreCache As Boolean,
                   ByVal language As String,
                   ByVal invalidSelectionOptions As Long,
                   ByVal adaptiveSectionID As Long,
                   ByVal testGroup As System.Xml.XmlElement,
                   ByVal resultGroup As System.Xml.XmlElement,
                   ByVal resultId As Long,
                   Optional ByVal usePsapTables As Boolean = True)
      _connectionString = connectionString
      _usePsapTables = usePsapTables
      _programId = programID
      _formName = formName
      _formId = formID
      _storage = storageObject
      _ignoreCache = ignoreCache
      _language = language
      _invalidSelectionOptions = invalidSelectionOptions
      _adaptiveSectionId = Convert.ToInt32(adaptiveSectionID)
      _testGroup = testGroup
      _resultGroup = resultGroup
      _resultId = resultId
    End Sub
#End Region

    ''' <summary>
    ''' XML sources read by LoadGlobalContext, LoadMultiCAGCustomerTestSettingsFromDatabase,
    ''' LoadTestletParametersFromDatabase and LoadSession; most attributes come from the root
    ''' element of _resultGroup's owner document, while PretestMax and StdError come from
    ''' _testGroup.
    ''' </summary>
    Private _testGroup As System.Xml.XmlElement = Nothing
    Private _resultGroup As System.Xml.XmlElement = Nothing

  End Class
End Namespace
