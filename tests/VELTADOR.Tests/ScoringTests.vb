Imports System.Net
Imports System.Xml
Imports VELTADOR.Renvivik
Imports Xunit

''' <summary>
''' Scoring jobs that need no content: a Programming item's answer under a MultiKeyExpression key
''' (Item), and the Renvivik ability estimate of report ScoringType 12 (Report); with the Renvivik
''' organization's allowed networks and the serialization of testlet parameters.
''' </summary>
Public Class ScoringTests

    Private Shared Function Choices(xml As String) As XmlNodeList
        Dim document As New XmlDocument()
        document.LoadXml(xml)
        Return document.DocumentElement.SelectNodes("Choice")
    End Function

    <Fact>
    Public Sub ProgrammingAnswerIsScoredByTheChoicesItHolds()
        Dim nodes As XmlNodeList = Choices(
            "<Choices Language=""TSQL"">" &
            "<Choice AnswerValue=""A""><Text>SELECT *</Text></Choice>" &
            "<Choice AnswerValue=""B""><Text>WHERE id = 1</Text></Choice>" &
            "<Choice AnswerValue=""C""><Text>ORDER BY name</Text></Choice></Choices>")

        Dim answer As String = New Programming().ParseAnswer("select  *" & vbCrLf & "from t -- where id = 1" & vbCrLf & "order by NAME", nodes, "TSQL")

        Assert.Equal("A,C", answer)
        Assert.Equal(1D, New ExpressionScoring("A AND C", "1", answer).ScoreAnswer())
        Assert.Equal(0D, New ExpressionScoring("A AND B", "1", answer).ScoreAnswer())
    End Sub

    <Fact>
    Public Sub NotInKeyTakesNothingForResponsesInItsList()
        Assert.Equal(1D, New ExpressionScoring("A AND C;NOTIN(A,C)", "1;-1", "A,C").ScoreAnswer())
    End Sub

    <Fact>
    Public Sub KeyCountsEachAnswerItNamesOnce()
        Assert.Equal(3, New ExpressionScoring("(A OR B) AND C;NOT A", "1", "").CountAnswers())
    End Sub

    <Fact>
    Public Sub AbilityLiesBetweenTheDifficultiesOfMixedResponses()
        Dim responses As New AdaptiveItemResponseCollection()
        responses.Add(New AdaptiveItemResponse(New Logit(-1D), True), False)
        responses.Add(New AdaptiveItemResponse(New Logit(0D), True), False)
        responses.Add(New AdaptiveItemResponse(New Logit(1D), False), False)
        responses.Add(New AdaptiveItemResponse(New Logit(2D), False), False)
        responses.CalculateProperties()

        Assert.True(responses.CanCalculateAbility)
        Dim ability As Decimal = responses.Proficiency.ToDecimal()
        Assert.InRange(ability, -1D, 2D)
        Assert.Equal(-1D, responses.MinimumDifficulty.ToDecimal())
        Assert.Equal(2D, responses.MaximumDifficulty.ToDecimal())
    End Sub

    ''' <summary>An autumn test falls in the norm period that runs from August to the end of March.</summary>
    <Fact>
    Public Sub AnAutumnTestFindsTheNormPeriodThatCrossesTheYearEnd()
        Dim periods As New NormPeriodCollection()
        periods.Add(New NormPeriod(1, 8, 1, 3, 31, New Date(2024, 1, 1), New Date(2025, 12, 31)))
        periods.Add(New NormPeriod(2, 4, 1, 7, 31, New Date(2024, 1, 1), New Date(2025, 12, 31)))
        Dim startedAt As New Date(2024, 10, 15, 9, 0, 0)

        Assert.Equal(1, periods.Find(startedAt, startedAt.AddHours(1)).Id)
    End Sub

    ''' <summary>An organization's allowed network lets in the addresses under its mask and no others.</summary>
    <Fact>
    Public Sub OnlyAddressesInAnAllowedNetworkHaveAccess()
        Dim organization As New OrganizationTestSettings(1)
        organization.AddAllowedNetwork("192.0.2.0", "255.255.255.0")

        Assert.True(organization.IsAccessAllowed(IPAddress.Parse("192.0.2.77")))
        Assert.False(organization.IsAccessAllowed(IPAddress.Parse("198.51.100.7")))
    End Sub

    ''' <summary>Testlet parameters, with their logits, go through binary serialization and back.</summary>
    <Fact>
    Public Sub TestletParametersSerialize()
        Dim parameters As New AdaptiveTestletParameterCollection()
        parameters.Add(New AdaptiveTestletParameters() With {.AdaptiveTestletId = 3, .ProficiencyShiftWhenCorrect = New Logit(0.5D)})
        Dim stream As New IO.MemoryStream()
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        formatter.Serialize(stream, parameters)
        stream.Position = 0

        Dim copy As AdaptiveTestletParameterCollection = CType(formatter.Deserialize(stream), AdaptiveTestletParameterCollection)
        Assert.Equal(0.5D, copy(New Integer?(3)).ProficiencyShiftWhenCorrect.ToDecimal())
    End Sub

End Class
