Imports System.Data
Imports Xunit

''' <summary>
''' Issue 14: results in database mode (CMD.ResultType slDatabase, a connection string as
''' ResultLocation), on stubs/SqlServer, with the tables the procedures that START and the next
''' page call answer from; and the adaptive engine's own data access (Renvivik ProviderDataAccess)
''' on the same stand-in.
''' </summary>
Public Class DatabaseTests

    Private Shared Function Table(ParamArray columns As Object()) As DataTable
        Dim result As New DataTable()
        For i As Integer = 0 To columns.Length - 1 Step 2
            result.Columns.Add(CStr(columns(i)), CType(columns(i + 1), Type))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The result as the database holds it after a START or save (given its call's parameters), read
    ''' back by the next command (VELTADOR_Result_Get_02): the result row, then its annotations and
    ''' modifications (none).
    ''' </summary>
    Private Shared Sub HandBack(database As SqlServer.StandIn.SqlServer, resultId As Long, stored As IDictionary(Of String, Object))
        Dim started As IDictionary(Of String, Object) = database.LastCall("VELTADOR_Start_CreateResultAndStart_19")
        Dim result As DataTable = Table("ResultID", GetType(Long), "ResultXML", GetType(Byte()), "DynamicTestXML", GetType(Byte()), "DynamicReportData", GetType(Byte()), "Active", GetType(Boolean), "NumStarts", GetType(Short),
                                        "ValidationGuid", GetType(Guid), "StartGuid", GetType(Guid), "TimeFactor", GetType(Decimal))
        For Each name As String In {"NumCBTStarts", "NumPPStarts", "SessionComplete", "ConfigurableTools", "EnabledTools", "SaveCounter", "BackgroundSaveXml",
                                    "TestModify", "LastValidationGuid", "SessionPaused", "NavigateTo", "Answers", "Expire", "ScoringComplete"}
            result.Columns.Add(name)
        Next
        result.Rows.Add(resultId, stored("ResultXML"), stored("DynamicTestXML"), stored("DynamicReportData"), True, 1S, New Guid(stored("ValidationGuid").ToString()), New Guid(CStr(started("StartGuid"))), 1D)
        database.AddProcedure("VELTADOR_Result_Get_02", result, Table("Annotation", GetType(String)), Table("ResultModificationID", GetType(Long), "ChangeTime", GetType(Long)))
    End Sub

    ''' <summary>START in database mode (the database gives the new result its id); the next command reads the result back as START stored it.</summary>
    Private Shared Function Start(database As SqlServer.StandIn.SqlServer, d As Delivery) As String
        database.AddProcedure("VELTADOR_Result_GetNotes_01", Table("ResultNoteID", GetType(Long), "ResultID", GetType(Long), "ItemName", GetType(String), "Note", GetType(String)))
        Dim created As DataTable = Table("ResultID", GetType(Long))
        created.Rows.Add(d.ResultID)
        database.AddProcedure("VELTADOR_Start_CreateResultAndStart_19", created)
        Dim page As String = d.Start()
        HandBack(database, d.ResultID, database.LastCall("VELTADOR_Start_CreateResultAndStart_19"))
        database.AddProcedure("VELTADOR_Result_Save_09")
        Return page
    End Function

    ''' <summary>
    ''' What the database gives an adaptive section with Renvivik selection: the pool of items 501-505
    ''' (A501-A505, difficulty -1.0 to 1.6) and a starting ability of 0.6.
    ''' </summary>
    Private Shared Sub AddPool(database As SqlServer.StandIn.SqlServer)
        Dim pool As DataTable = Table("ID", GetType(Long), "PassageID", GetType(Long), "SkillID", GetType(Long), "Difficulty", GetType(Decimal), "ExposureShift", GetType(Decimal),
                                      "AudioEnabled", GetType(Boolean), "GradeLevel", GetType(Short), "ScreenAudioExcluded", GetType(Boolean), "BraileExcluded", GetType(Boolean), "IsPassageItem", GetType(Boolean))
        Dim selected As DataTable = Table("ItemID", GetType(Long), "AdaptiveItemID", GetType(Long), "Name", GetType(String), "URID", GetType(String), "ResourceID", GetType(Long),
                                          "Difficulty", GetType(Decimal), "Active", GetType(Boolean), "Pretest", GetType(Boolean), "Scored", GetType(Boolean), "SkillID", GetType(Long))
        For Each name As String In {"Version", "ItemXML", "AdaptiveStrandID", "ExposureNum", "Discrimination", "GuessProbability", "ProbabilityBelowAverage",
                                    "ProbabilityAverage", "ProbabilityAboveAverage", "ProbabilityExcellent", "HeavyUsage", "InvalidSelectionOptions"}
            selected.Columns.Add(name)
        Next
        ' Grade 0: the result names no grade (TG), and the pool is asked for that grade.
        Dim difficulties As Decimal() = {-1D, -0.3D, 0.2D, 0.9D, 1.6D}
        For i As Integer = 0 To 4
            pool.Rows.Add(501 + i, 0, 11, difficulties(i), 0D, False, 0S, False, False, False)
            selected.Rows.Add(501 + i, 501 + i, "A50" & (i + 1), "SAMPLE/A50" & (i + 1), 501 + i, difficulties(i), True, False, True, 11)
        Next
        Dim starting As DataTable = Table("StartingAbility", GetType(Decimal))
        starting.Rows.Add(0.6D)
        Dim skills As DataTable = Table("SkillID", GetType(Long), "SkillInStandard", GetType(Boolean))
        skills.Rows.Add(11, True)
        database.AddProcedure("VELTADOR_Adaptive_GetRenvivikSelectionData_01", Table("ID", GetType(Long)), pool, starting)
        database.AddProcedure("VELTADOR_Adaptive_GetRenvivikSkills_01", skills)
        database.AddProcedure("VELTADOR_Adaptive_GetSelectedData_01", Table("Key", GetType(Long)), selected, Table("Name", GetType(String)), Table("AdaptiveItemID", GetType(Long)))
        database.AddProcedure("VELTADOR_Adaptive_UpdateAdaptiveItems_01")
        database.AddProcedure("VELTADOR_Adaptive_SaveExamineeItems_01")
    End Sub

    <Fact>
    Public Sub DatabaseModeStartsAndMovesToTheNextPage()
        Using database As New SqlServer.StandIn.SqlServer(), d As New Delivery(database:=database.ConnectionString)
            Assert.Contains("veltador.aspx?cmd=item&data=", Start(database, d))

            Assert.Contains("Select the two prime numbers.", d.Send("NEXT", "Q1", Delivery.Answer(1, "2")))
            Assert.Equal(d.ResultID, database.LastCall("VELTADOR_Result_Save_09")("resultId"))
        End Using
    End Sub

    ''' <summary>
    ''' An adaptive section (SAMPLE/FORMC's group with Sel="1" IRT="1", SelectionType Renvivik) draws
    ''' from the pool the database gives (items 501-505 of difficulty -1.0 to 1.6, starting ability
    ''' 0.6): first the item nearest the starting ability, then after a right answer a harder one.
    ''' </summary>
    <Fact>
    Public Sub AdaptiveSectionDeliversTheItemsTheRulePicks()
        Using database As New SqlServer.StandIn.SqlServer(), d As New Delivery("SAMPLE/FORMC", database.ConnectionString)
            AddPool(database)
            Start(database, d)

            Assert.Contains("difficulty 0.9 ", d.Send("NEXT", "Q1", Delivery.Answer(1, "2")))
            HandBack(database, d.ResultID, database.LastCall("VELTADOR_Result_Save_09"))
            Assert.Contains("difficulty 1.6 ", d.Send("NEXT", "A504", Delivery.Answer(1, "1")))
        End Using
    End Sub

    ''' <summary>
    ''' The AIR selector loads its pool from the database when built: here information weights 10 and
    ''' 20 at information 0 and 1, so information 0.3 weighs 13.
    ''' </summary>
    <Fact>
    Public Sub AIRSelectorLoadsItsPoolFromTheDatabase()
        Using database As New SqlServer.StandIn.SqlServer()
            Dim tables As New List(Of DataTable)
            For Each columns As Object() In {({"Gamma", GetType(Decimal)}), ({"Theta", GetType(Decimal)}), ({"Thetak", GetType(Decimal)}), ({"Bstar", GetType(Decimal)}),
                                             ({"Information", GetType(Decimal), "Weight", GetType(Decimal)}), ({"Lambda", GetType(Decimal), "Weight", GetType(Decimal)}),
                                             ({"ClassID", GetType(Long), "Strand", GetType(Long), "Count", GetType(Integer)}), ({"Strand", GetType(Long)})}
                tables.Add(Table(columns))
                If tables.Count < 4 Then tables.Last().Rows.Add(0D)
            Next
            tables(3).Rows.Add(1D)
            tables(4).Rows.Add(0D, 10D)
            tables(4).Rows.Add(1D, 20D)
            tables(5).Rows.Add(0D, 1D)
            tables(6).Rows.Add(1L, 5L, 1)
            tables(7).Rows.Add(5L)
            For i As Integer = 8 To 9
                tables.Add(Table("Key", GetType(Long), "ClassID", GetType(Long), "Strand", GetType(Long), "Scale", GetType(String), "Difficulty", GetType(Decimal), "ItemKey", GetType(Long)))
            Next
            tables(8).Rows.Add(100L, 1L, 5L, "Logit", 0.5D, 1000L)
            For i As Integer = 10 To 11
                tables.Add(Table("Key", GetType(Long), "ItemKey", GetType(Long), "ItemCount", GetType(Integer)))
            Next
            database.AddProcedure("VELTADOR_Adaptive_GetSelectionData_02", tables.ToArray())

            Dim selector As New AdaptiveAIR(Delivery.ProgramID, "FORMA", Delivery.FormID, database.ConnectionString, True, -3D, 3D, "ENU")

            Assert.Equal(13D, selector.CalculateInformationWeight(0.3D))
        End Using
    End Sub

    ''' <summary>
    ''' An adaptive simulation: the host hands CMD a storage marked IsAdaptiveSimulation, which answers
    ''' the form with 004's AdaptiveTestXml and every item with its AdaptiveItem. The database gives the
    ''' section (AS1, Renvivik selection of two to three items) and the pool; START delivers the item
    ''' nearest the starting ability (A504), its page shows the template's stem and options, and NEXT
    ''' delivers the next pick: the template has no key, so the answer is wrong and the item easier (A503).
    ''' </summary>
    <Fact>
    Public Sub AdaptiveSimulationDeliversTheRulePicksFromTheTemplates()
        Using database As New SqlServer.StandIn.SqlServer(), d As New Delivery("SAMPLE/SIMULATION", database.ConnectionString) With {.AdaptiveSimulation = True}
            Dim section As DataTable = Table("Name", GetType(String), "AdaptiveSectionID", GetType(Long), "SelectionName", GetType(String), "Sel", GetType(Integer), "IRT", GetType(Integer),
                                             "SelectionType", GetType(String), "MinItems", GetType(Integer), "MaxItems", GetType(Integer), "StdError", GetType(Decimal),
                                             "MaximumSearchRange", GetType(Integer), "ShiftCorrect", GetType(Decimal), "ShiftIncorrect", GetType(Decimal))
            section.Rows.Add("AS1", 7, Nothing, 1, 1, "Renvivik", 2, 3, 0.01D, 3, 0.5D, 0.5D)
            ' No strands, report sections, scales, scores or items to register.
            database.AddProcedure("VELTADOR_Adaptive_GetExamData_02", section, Table("AdaptiveStrandID", GetType(Long)), Table("Name", GetType(String)), Table("ScaleID", GetType(Long)),
                                  Table("ScoreIntID", GetType(Long)), Table("AdaptiveItemID", GetType(Long)))
            database.AddProcedure("VELTADOR44_0_UpdateAdaptiveForm")
            database.AddProcedure("VELTADOR_Adaptive_GetCandidateHistory_01", Table("ResourceID", GetType(Long)))
            AddPool(database)
            Start(database, d)
            ' The page START built, as the database keeps it for the frameset's first ITEM request.
            Dim cached As DataTable = Table("ItemHTMLBin", GetType(Byte()), "Used", GetType(Boolean))
            cached.Rows.Add(database.LastCall("VELTADOR_Start_CreateResultAndStart_19")("ItemHTMLBin"), False)
            database.AddProcedure("VELTADOR_Page_GetFromCache", cached)
            Dim first As String = d.Send("ITEM", "")
            Assert.Contains("<a name=""A504"">", first)
            Assert.Contains("<p>Adaptive simulation item</p>", first)
            Assert.Contains("class=""ITSMCOptionText"">D</div>", first)

            Assert.Contains("<a name=""A503"">", d.Send("NEXT", "A504", Delivery.Answer(1, "1")))
        End Using
    End Sub

    ''' <summary>ProviderDataAccess on the stand-in, for a section group that asks a standard error of 0.3.</summary>
    Private Shared Function DataAccess(connectionString As String) As Renvivik.ProviderDataAccess
        Dim document As New Xml.XmlDocument()
        document.LoadXml("<Result><Group StdError=""0.3""/></Result>")
        Dim group As Xml.XmlElement = CType(document.DocumentElement.FirstChild, Xml.XmlElement)
        Return New Renvivik.ProviderDataAccess(connectionString, 1, "FORM", 1, Nothing, False, "en", 0, 7, group, group, 1)
    End Function

    Private Shared Sub AddBands(database As SqlServer.StandIn.SqlServer)
        Dim bands As DataTable = Table("FromScore", GetType(Integer), "OrEqualTo", GetType(String), "ToScore", GetType(Integer), "Label", GetType(String), "IsCustom", GetType(Integer))
        bands.Rows.Add(0, "T", 49, "Low", 1)
        bands.Rows.Add(50, "T", 100, "High", 1)
        database.AddProcedure("PspDefaultPerformanceBandScoreRangesList", bands)
    End Sub

    Private Shared Function BandScoreRanges(access As Renvivik.ProviderDataAccess) As Renvivik.PerformanceBandScoreRangesCollection
        Dim session As New Renvivik.Session() With {.CustomerId = 1, .AreaId = 5, .ActualGradeLevel = New Renvivik.GradeLevel(4S), .AssessmentStartedAt = Date.Now.AddHours(-1)}
        Return access.GetDefaultBandScoreRanges(session, New Renvivik.NormPeriodCollection(), New Renvivik.TestingWindowCollection())
    End Function

    ''' <summary>A testlet's parameters come from the database on first use and are kept for the next.</summary>
    <Fact>
    Public Sub TestletParametersAreLoadedOnFirstUse()
        Using database As New SqlServer.StandIn.SqlServer()
            Dim testlet As DataTable = Table("AdaptiveItemPoolId", GetType(Integer), "UnitId", GetType(Integer), "UnitAbbreviation", GetType(String), "SearchByPassage", GetType(String),
                                             "MaximumSearchRange", GetType(Decimal))
            testlet.Rows.Add(5, 9, "VOC", "T", 1.5D)
            database.AddProcedure("PspAdaptiveTestletLoad", testlet)
            Dim access As Renvivik.ProviderDataAccess = DataAccess(database.ConnectionString)

            Dim parameters As Renvivik.AdaptiveTestletParameters = access.LoadTestletParameters(3)
            Assert.Equal(5, parameters.ItemPoolId)
            Assert.Equal("VOC", parameters.UnitAbbreviation)
            Assert.True(parameters.SearchByPassage)
            Assert.Same(parameters, access.LoadTestletParameters(3))
        End Using
    End Sub

    <Fact>
    Public Sub SkillsAreLoadedForTheCustomerAndGrade()
        Using database As New SqlServer.StandIn.SqlServer()
            Dim skills As DataTable = Table("AdaptiveSkillId", GetType(Integer), "SkillInStandard", GetType(String))
            skills.Rows.Add(11, "T")
            skills.Rows.Add(12, "F")
            database.AddProcedure("PspSkillList", skills)

            Dim loaded As Renvivik.AdaptiveSkillCollection = DataAccess(database.ConnectionString).LoadSkills(New Renvivik.CustomerTestSettings() With {.AreaId = 5}, New Renvivik.GradeLevel(4S))
            Assert.True(loaded.IsInStandards(11))
            Assert.False(loaded.IsInStandards(12))
        End Using
    End Sub

    ''' <summary>The customer's T/F flags: 'F' reads as false.</summary>
    <Fact>
    Public Sub CustomerFlagsReadFAsFalse()
        Using database As New SqlServer.StandIn.SqlServer()
            Dim settings As DataTable = Table("AdaptiveTestDefinitionId", GetType(Integer), "IsPaying", GetType(String), "IsDemo", GetType(String), "LimitGradeLevel", GetType(String))
            settings.Rows.Add(1, "T", "F", "F")
            database.AddProcedure("PspCustomerTestingSettingsLoad", settings)

            Dim customer As Renvivik.CustomerTestSettings = DataAccess(database.ConnectionString).LoadCustomerTestSettings(1, 5)
            Assert.True(customer.IsPaying)
            Assert.False(customer.IsDemo)
            Assert.False(customer.LimitGradeLevel)
        End Using
    End Sub

    <Fact>
    Public Sub AnItemPoolLoadsWithItsUnit()
        Using database As New SqlServer.StandIn.SqlServer()
            Dim items As DataTable = Table("AdaptivePassageId", GetType(Integer), "AdaptiveItemId", GetType(Integer), "AdaptiveContentBuildId", GetType(Integer), "AdaptiveSkillId", GetType(Integer),
                                           "Difficulty", GetType(Decimal), "ExposureShift", GetType(Decimal), "ItemTypeId", GetType(Integer), "AudioEnabled", GetType(String), "GradeLevel", GetType(String),
                                           "ScreenAudioExcluded", GetType(String), "BrailleExcluded", GetType(String), "AdjustedMaximumProficiency", GetType(Decimal),
                                           "AdjustedMinimumProficiency", GetType(Decimal), "IsContentViewer", GetType(String), "UICultureCode", GetType(String), "UnitId", GetType(Integer))
            items.Rows.Add(DBNull.Value, 501, 1, 11, 0.2D, 0D, 1, "F", "4", "F", "F", 3D, -3D, "F", "en-US", 9)
            database.AddProcedure("PspAdaptiveItemPoolLoad", items, Table("AdaptivePassageId", GetType(Integer)))

            Assert.Equal(9, DataAccess(database.ConnectionString).LoadItemPool(5).UnitId)
        End Using
    End Sub

    ''' <summary>Whether the bands are the customer's own comes in an output parameter, after the rows.</summary>
    <Fact>
    Public Sub CustomBandsAreMarkedAsCustom()
        Using database As New SqlServer.StandIn.SqlServer()
            AddBands(database)

            Dim ranges As Renvivik.PerformanceBandScoreRangesCollection = BandScoreRanges(DataAccess(database.ConnectionString))
            Assert.True(ranges.IsCustomBands)
            Assert.Equal("High", ranges.PerformanceBandLabelGet(65, Date.Now, Date.Now))
        End Using
    End Sub

    ''' <summary>With a pool of one connection, each call must give its connection back for the next to run.</summary>
    <Fact>
    Public Sub EachCallGivesItsConnectionBack()
        Using database As New SqlServer.StandIn.SqlServer()
            AddBands(database)
            Dim settings As DataTable = Table("AdaptiveTestDefinitionId", GetType(Integer))
            settings.Rows.Add(1)
            database.AddProcedure("PspCustomerTestingSettingsLoad", settings)
            Dim access As Renvivik.ProviderDataAccess = DataAccess(database.ConnectionString.Replace("Pooling=false", "Max Pool Size=1;Connect Timeout=3"))

            BandScoreRanges(access)
            BandScoreRanges(access)
            access.LoadCustomerTestSettings(1, 5)
            access.LoadCustomerTestSettings(1, 6)
        End Using
    End Sub

End Class
