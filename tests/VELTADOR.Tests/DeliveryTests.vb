Imports System.Collections.Specialized
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Issue 6: VELTADOR delivers the sample exam (Content/SAMPLE.res) from files through CMD, as 015
''' drives it — start, navigation, responses and resume, scoring, reports and media.
''' </summary>
Public Class DeliveryTests

    ''' <summary>
    ''' Looks up the result's Props/Item element with the given Name; when no item matches,
    ''' SelectSingleNode gives Nothing and so does this function.
    ''' </summary>
    Private Shared Function ResultItem(nav As Navigator, name As String) As XmlElement
        Return DirectCast(nav.ResultXml.DocumentElement.SelectSingleNode("Props/Item[@Name='" & name & "']"), XmlElement)
    End Function

    ''' <summary>Starts, answers Q1 right (2), Q2 by its expression (A and C) and Q3 with q3.</summary>
    Private Shared Sub AnswerToQ3(d As Delivery, q3 As String)
        ' Each Send names the page being left as its current item, so answers are posted with Q1,
        ' then Q2 (with three selections allowed for "1,3"), and Q3 only after a NEXT from the
        ' Review page that sits between Q2 and Q3.
        d.Start()
        d.Send("NEXT", "Q1", Delivery.Answer(1, "2"))
        d.Send("NEXT", "Q2", Delivery.Answer(1, "1,3", 3))
        d.Send("NEXT", "Review")
        d.Send("NEXT", "Q3", Delivery.Answer(1, q3))
    End Sub

    <Fact>
    Public Sub StartBuildsTheResultAndTheFirstPage()
        Using d As New Delivery()
            ' A fresh Start creates a new result, and its answer is the frameset HTML rather than
            ' the first item's page.
            Dim frameset As String = d.Start()

            Assert.Contains("veltador.aspx?cmd=item&data=", frameset)
            ' An ITEM command with no current item asks for the page of the current position,
            ' which right after Start is the flag question.
            Assert.Contains("Which flag colour is shown?", d.Send("ITEM", ""))
            Assert.NotEmpty(Directory.GetFiles(d.ResultsFolder, d.ResultID & ".*"))
            ' The result XML holds one Item with OT=4 per question, numbered by Seq 1 to 4 in
            ' delivery order.
            Dim seqs = From e As XmlElement In d.OpenNavigator().ResultXml.SelectNodes("Result/Props/Item[@OT=4]") Select e.GetAttribute("Seq")
            Assert.Equal({"1", "2", "3", "4"}, seqs.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub NavigationMovesThroughItemsSectionsReviewAndEnd()
        Using d As New Delivery()
            d.Start()
            ' Posting C1=1 with NEXT marks Q1 and moves on to the prime-numbers page (Q2), and the
            ' mark is saved as Marked="1" on Q1's result item.
            Assert.Contains("Select the two prime numbers.", d.Send("NEXT", "Q1", New NameValueCollection From {{"C1", "1"}}))
            Assert.Equal("1", ResultItem(d.OpenNavigator(), "Q1").GetAttribute("Marked"))
            Assert.Contains("Which flag colour is shown?", d.Send("BACK", "Q2"))
            Assert.Contains("Type the colour of a clear sky.", d.Send("GOTOITEM", "Q1", target:="Q3"))

            ' BACK from Q3 lands on the review page between the sections, which lists keys 101 and
            ' 102 (the keys that FORMB's G1 also reports for Q1 and Q2).
            Dim review As String = d.Send("BACK", "Q3")
            Assert.Contains("key=""101""", review)
            Assert.Contains("key=""102""", review)
            ' EXITSECTION leaves the review and goes forward to Q3, the clear-sky question.
            Assert.Contains("Type the colour of a clear sky.", d.Send("EXITSECTION", "Review"))
            Assert.Contains("Describe your favourite place.", d.Send("NEXT", "Q3"))
            Assert.Contains("Which flag colour is shown?", d.Send("GOTOSECTION", "Q4", target:="S1"))
            Assert.Contains("Describe your favourite place.", d.Send("GOTOITEM", "Q1", target:="Q4"))
            ' REVIEW from Q4 opens the second section's review, identified by key 202; NEXT from
            ' it ends the exam on the score report.
            Assert.Contains("key=""202""", d.Send("REVIEW", "Q4"))
            Assert.Contains("Score report", d.Send("NEXT", "Review"))
        End Using
    End Sub

    <Fact>
    Public Sub BackOutsideReviewEntersASectionWhoseCommentMarkedQuestionsAreDone()
        Using d As New Delivery()
            d.Start()
            d.Send("NEXT", "Q1")
            d.Send("NEXT", "Q2")
            d.Send("NEXT", "Review")
            Dim nav As Navigator = d.OpenNavigator()
            ' WR is set directly on group S1 in the navigator's in-memory result XML, so Navigate
            ' works on that changed state and not on what was saved.
            DirectCast(nav.ResultXml.DocumentElement.SelectSingleNode("Props/Group[@Name='S1']"), XmlElement).SetAttribute("WR", "1")

            nav.Navigate(Navigator.EnumNavigation.enPrevious)

            Assert.False(nav.CurrentPageIsReview)
            ' Cur holds an XPath to the current result node; selecting it and reading its Name
            ' shows that the position moved back to Q2 and not to a review page.
            Assert.Equal("Q2", DirectCast(nav.ResultXml.SelectSingleNode(nav.ResultXml.DocumentElement.GetAttribute("Cur")), XmlElement).GetAttribute("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub ResponseIsSavedAndIsThereAfterARestart()
        Using d As New Delivery()
            d.Start()
            d.Send("NEXT", "Q1", Delivery.Answer(1, "2"))

            ' Restart reuses this Delivery's ResultID, so the earlier answer must come back from
            ' storage.
            Assert.Contains("veltador.aspx?cmd=item&data=", d.Start(restart:=True))

            ' The last NEXT moved to Q2, so after the restart the current page is the
            ' prime-numbers question.
            Assert.Contains("Select the two prime numbers.", d.Send("ITEM", ""))
            Assert.Equal("2", ResultItem(d.OpenNavigator(), "Q1").GetAttribute("ans"))
        End Using
    End Sub

    <Fact>
    Public Sub AFractionAnswerIsReadFromItsNumeratorAndDenominator()
        ' The fraction answer comes from the numerator field R1_1N and the denominator field R1_1D
        ' of answer 1 of response R1; with 3 and 4 the answer reads "3&4".
        Dim request As New VELTADORRequest(0) With {.FormVars = New NameValueCollection From {{"AnswerCountR1", "1"}, {"R1_1N", "3"}, {"R1_1D", "4"}}}

        Assert.Equal("3&4", request.ItemAnswer(1, "InputFraction"))
    End Sub

    <Fact>
    Public Sub ACompletedResultRestartsAsComplete()
        Using d As New Delivery()
            d.Start()
            d.Send("NEXT", "Q1", Delivery.Answer(1, "2"))
            d.Send("SCOREREPORT", "Q2")
            ' SCOREREPORT completes the result, but StartedComplete still holds the value from the
            ' first Start, when the result was new.
            Assert.False(d.StartedComplete)

            Dim frameset As String = d.Start(restart:=True)

            Assert.True(d.StartedComplete)
            Assert.Contains("var vWasComplete = true;", frameset)
            Assert.Equal("2", ResultItem(d.OpenNavigator(), "Q1").GetAttribute("ans"))
        End Using
    End Sub

    <Fact>
    Public Sub ACompletedResultIsReopenedByResetClosedResult()
        Using d As New Delivery()
            d.Start()
            ' Asking for the score report marks the result complete even with no question
            ' answered.
            d.Send("SCOREREPORT", "Q1")
            Dim nav As Navigator = d.OpenNavigator()
            Assert.True(nav.IsComplete)

            Assert.True(nav.ResetClosedResult())
            Assert.False(nav.IsComplete)
        End Using
    End Sub

    <Fact>
    Public Sub ItemsAreScoredByKeyExpressionAndScriptAsEngineScoreExamReadsThem()
        Using d As New Delivery()
            AnswerToQ3(d, "blue")

            ' As 015's Engine.ScoreExam: score, then read each question through one Item.
            Dim nav As Navigator = d.OpenNavigator()
            ' Scoring runs first so that each Item read in the loop sees the scored result; the
            ' False argument is passed through as Engine.ScoreExam does.
            nav.ScoreTestAndSetCompleteFlag(False)
            ' One Item object is reused for every question: the loop swaps its test and result
            ' elements and reads ItemID and Score for each.
            Dim item As New Item With {.XMLResult = nav.ResultXml, .WeakNavigator = New WeakReference(nav)}
            Dim scores As New Dictionary(Of String, Decimal)
            ' Items with Tut or Svy are skipped, so only the four scored questions are read.
            For Each itemNode As XmlElement In nav.ResultXml.DocumentElement.SelectNodes("Props/Item[@OT=4 and not(@Tut) and not(@Svy)]")
                item.ItemElement = Storage.VELTADORUtility.GetTestElement(itemNode, nav.TestXml, True)
                item.ResultItemElement = itemNode
                scores(item.ItemID) = item.Score
            Next

            Assert.Equal(1D, scores("Q1"))
            Assert.Equal(2D, scores("Q2"))
            Assert.Equal(3D, scores("Q3"))
            ' Q4 is the essay and is left unanswered, so its score is 0.
            Assert.Equal(0D, scores("Q4"))
        End Using
    End Sub

    <Fact>
    Public Sub ItemDataLeavesAnItemWithoutAnAnswerUnanswered()
        Using d As New Delivery()
            d.Start()
            Dim nav As Navigator = d.OpenNavigator()

            ' Q3 is listed without an Answer element, so its ans stays empty ("" from
            ' GetAttribute) instead of being set.
            nav.SetItemData("<ItemData><Item Name='Q1'><Answer>2</Answer></Item><Item Name='Q3'/></ItemData>")

            Assert.Equal("2", ResultItem(nav, "Q1").GetAttribute("ans"))
            Assert.Equal("", ResultItem(nav, "Q3").GetAttribute("ans"))
        End Using
    End Sub

    <Fact>
    Public Sub ScoreReportOfTheFinishedResultShowsTheFormScoreAndTheEssayAndExternalReports()
        Using d As New Delivery()
            ' With an empty Q3 answer the form score is 1 (Q1) + 2 (Q2) + 0 (Q3) = 3, which the
            ' report then shows as "3 / 6".
            AnswerToQ3(d, "")
            ' SCOREREPORT answers with the frameset again; the report itself comes from the ITEM
            ' request that follows.
            Assert.Contains("veltador.aspx?cmd=item&data=", d.Send("SCOREREPORT", "Q4"))
            Assert.True(d.OpenNavigator().IsComplete)

            Dim html As String = d.Send("ITEM", "")

            Assert.Contains("<p id=""score"">3 / 6</p>", html)
            Assert.Contains("<p id=""essays"">0</p>", html)
            Assert.Contains("<p id=""external"">0</p>", html)
        End Using
    End Sub

    <Fact>
    Public Sub ATestPublishedAsATreeIsDeliveredScoredAndReportedFromItsFlatLayout()
        Using d As New Delivery("SAMPLE/FORMB")
            d.Start()
            Assert.Contains("Which flag colour is shown?", d.Send("ITEM", ""))
            Assert.Contains("Select the two prime numbers.", d.Send("NEXT", "Q1", Delivery.Answer(1, "2")))

            Dim nav As Navigator = d.OpenNavigator()
            nav.ScoreTestAndSetCompleteFlag(False)

            Assert.Equal("1", ResultItem(nav, "Q1").GetAttribute("Correct"))
            ' The first key returned for G1 is skipped here, and the keys after it are those of Q1
            ' and Q2.
            Assert.Equal({101L, 102L}, nav.Scoring.GetReportingGroupItemKeys("G1").Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub ReportItemsAreTheGroupsItemsByName()
        Using d As New Delivery("SAMPLE/FORMB")
            d.Start()
            Dim nav As Navigator = d.OpenNavigator()
            nav.ScoreTestAndSetCompleteFlag(False)

            ' The items of report G1 are read through the scripting object after scoring, and
            ' their ItemIDs come back in the order Q1, Q2.
            Dim names = From i As ItemObject In nav.ScriptingObject.Report("G1").Items Select i.ItemID

            Assert.Equal({"Q1", "Q2"}, names.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SectionCountsCaseStudiesOnFirstRead()
        Using d As New Delivery()
            d.Start()

            ' Section S1 holds no case studies, so the very first read of the count already gives
            ' 0.
            Assert.Equal(0, d.OpenNavigator().ScriptingObject.Section("S1").CaseStudyCount)
        End Using
    End Sub

    <Fact>
    Public Sub MediaRequestReturnsTheFileBytesWithItsType()
        Using d As New Delivery()
            d.Start()
            Dim contentType As String = Nothing

            ' The media URID SAMPLE/logo.png must give back exactly the bytes of
            ' Content/src/logo.png, with the type image/png.
            Dim bytes As Byte() = d.Media("SAMPLE/logo.png", contentType)

            Assert.Equal(File.ReadAllBytes(Path.Combine(Delivery.ContentFolder, "src", "logo.png")), bytes)
            Assert.Equal("image/png", contentType)
        End Using
    End Sub

End Class
