Imports System.Globalization
Imports System.Threading
Imports VELTADOR.Storage

Imports BRIDATOR.Utilities.Extensions

Namespace Renvivik
Public Class AssessmentEngine
    Private Const ASSESSMENTTYPE_DEMOEXAM As String = "DEMOEXAM"
    ''' <summary>
    ''' This shared generator breaks ties and draws trial chances; the jitter in FindTestletItem
    ''' uses VELTADORUtility.rndGen.
    ''' </summary>
    Private Shared ReadOnly randomGen As CryptoRandom = New CryptoRandom()
    ' Finds the next item to be shown for this session give its current state.
    Public Shared Function GetNextItem(session As ISession, itemPool As IItemPool, testlet As AdaptiveTestletParameters) As Boolean
        session.RecordSessionEvent("Enter GetNextItem", Nothing)
        Dim foundNextItem As Boolean = False

        ' This loop ends on a found item or when the status moves away from DisplayNextItem after
        ' Finish.
        If session.IsDemo Then
            Do While session.State.AssessmentStatus = AssessmentStatus.DisplayNextItem
                foundNextItem = FindDemoItem(itemPool, session, testlet)
                If foundNextItem Then Exit Do
                session.Finish()
            Loop
        Else
            If session.State.CurrentTestlet Is Nothing Then Throw New Exception("Attempted to find item for null testlet") 

            ' The loop runs again when a search returns False without ending the testlet. For
            ' example, FindTestletItem finishes a passage that has no usable item and leaves
            ' DoneWithItems unset, so the next pass looks for a new passage. Scored items always
            ' come first; trial items are tried only after ShouldShowMoreItems says no.
            While session.State.AssessmentStatus = AssessmentStatus.DisplayNextItem
                ' Find a new item if we aren't done. If we aren't done with items, no passages displayed so far.
                If ShouldShowMoreItems(session, testlet) Then
                    foundNextItem = FindItem(itemPool, testlet, session)

                Else
                    If ShouldShowMoreTrialItems(session, testlet)
                        foundNextItem = FindTrialItem(session, testlet, False)
                    Else
                        foundNextItem = False
                        Exit While
                    End If
                End If

                If foundNextItem Then
                    Exit While
                End If
            End While
        End If

        ' When an item was found, CurrentItem is set, so its Id can be read here.
        session.RecordSessionEvent("Exit GetNextItem", If(foundNextItem, "Item #" + session.State.CurrentTestlet.CurrentItem.Id.ToString(), "No item found"))

        Return foundNextItem
    End Function

    Private Shared Function ShouldEndPassage(ip As IItemPool, session As ISession, parameters As AdaptiveTestletParameters) As Boolean
        ' If we aren't in passage mode, don't end passage. Should get called for a non-passage testlet starting point.
        If session.State.CurrentTestlet.CurrentPassage Is Nothing Then
            ' Not in passage mode.
            ' Should be caught previously in FindItem method.
            Return False
        End If

        ' The minimum is checked before the maximum, so a minimum above the maximum keeps the
        ' passage open. A maximum of 0 means no limit.
        If session.State.CurrentTestlet.PassageItems < parameters.MinNumberOfPassageItems Then
            Return False
        End If

        If parameters.MaxNumberOfPassageItems > 0 AndAlso session.State.CurrentTestlet.PassageItems >= parameters.MaxNumberOfPassageItems Then
            Return True
        End If

        If Not ip.HasPassages Then
            Return False
        End If

        Dim appState As AdaptivePassageStruct = ip.GetPassage(session.State.CurrentTestlet.CurrentPassage.Id)
        ' Responses covers all of the testlet's answers, not only this passage's, so the
        ' all-correct and all-incorrect tests below look at the whole testlet.
        Dim responses As Integer = session.State.CurrentTestlet.Responses.Count
        If responses <= 0 OrElse session.State.CurrentTestlet.CurrentItem Is Nothing Then
            Return False
        End If
        ' All correct or all incorrect - passage is not discriminatory enough to need to be examined further.
        If session.State.CurrentTestlet.Responses.CorrectItems = responses AndAlso session.State.CurrentTestlet.CurrentItem.Difficulty >= appState.MaximumDifficulty Then
            Return True
        End If
        ' This is the mirror of the all-correct case: every answer is wrong and the current item
        ' is already at or below the passage's easiest difficulty.
        If session.State.CurrentTestlet.Responses.IncorrectItems = responses AndAlso session.State.CurrentTestlet.CurrentItem.Difficulty <= appState.MinimumDifficulty Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function FindTrialItem(session As ISession, testlet As AdaptiveTestletParameters, useCurrentPassage As Boolean) As Boolean
        ' Should have already checked to see if trial items should be shown.
        If session.TrialItemFinder Is Nothing Then
            session.State.CurrentTestlet.DoneWithTrialItems = True
            Return False
        End If

        ' Trial items are only offered once the whole test has an ability estimate;
        ' ShouldDisplayAnyTrialItem checks the same condition.
        If Not session.State.EntireTest.CanCalculateAbility Then Throw New Exception("Should not have called 'FindTrialItem' method when the entire test's proficiency cannot be calculated.")

        Dim foundNextItem As Boolean = False
        foundNextItem = session.TrialItemFinder.FindTrialItem(testlet, session, useCurrentPassage)

        ' When adding to the current passage, the trial flag follows DoneWithItems whatever the
        ' search found. Otherwise one failed search ends trial items for the testlet.
        If useCurrentPassage Then
            ' Only done with trial items if we were looking for one to add to the current page and didn't find one.
            session.State.CurrentTestlet.DoneWithTrialItems = session.State.CurrentTestlet.DoneWithItems
        Else
            session.State.CurrentTestlet.DoneWithTrialItems = Not foundNextItem
        End If

        If foundNextItem Then
            ' Both counters are bytes; the testlet count is checked against MaxTrialItems and
            ' MaxExistingPassageTrialItems before a search.
            session.State.CurrentTestlet.TestletTrialItemsSeen += CByte(1)
            session.State.TestTrialItemsSeen += CByte(1)
        End If

        Return foundNextItem
    End Function

    Private Shared Function FindTestletItem(itemPool As IItemPool, session As ISession, testlet As AdaptiveTestletParameters) As Boolean
        Dim answeredQuestions As Integer = session.State.CurrentTestlet.Responses.Count + 1
        Dim randomProficiency As Decimal
        Dim randomDiff As Decimal

        ' answeredQuestions is the 1-based number of the item about to be shown. While it is
        ' within RandomItems, a uniform jitter in [-radius, +radius) is added. With a radius of
        ' 0.4 and NextDouble 0.75, that is (0.75*2-1)*0.4 = +0.2.
        If (answeredQuestions <= testlet.RandomItems) Then
            ' Shift difficulty for item find either up or down by random amount.
            Dim halfDifficulty As Decimal = testlet.ProficiencyRandomRadius.ToDecimal()
            randomProficiency = Convert.ToDecimal(VELTADORUtility.rndGen.NextDouble()) * 2 - 1
            randomDiff = halfDifficulty * randomProficiency
            session.State.SearchProficiency += New Logit(randomDiff)
        End If

        If (answeredQuestions <= testlet.EasierItems) AndAlso (testlet.EasierProficiencyShift.ToSingle <> 0) Then
            ' The easing shrinks linearly to the last eased item. With EasierItems 3 and a shift
            ' of 0.6, items 1, 2 and 3 get -0.6, -0.4 and -0.2. Like the jitter, it is written
            ' into SearchProficiency itself rather than a local copy.
            session.State.EaseAdjustment = New Logit(-(CSng(testlet.EasierItems - answeredQuestions + 1) / CSng(testlet.EasierItems)) * testlet.EasierProficiencyShift.ToSingle())
            session.State.SearchProficiency += session.State.EaseAdjustment
        End If

        ' The pool adjustment runs after both shifts, so the pool's limits apply to the shifted
        ' value.
        session.State.SearchProficiency = itemPool.AdjustProficiency(session.State.SearchProficiency)

        If testlet.SearchByPassage AndAlso session.State.CurrentTestlet.CurrentPassage Is Nothing Then
            ' Should start a passage now. First item of passage or starting point and first item of test.
            Dim isPassageFound As Boolean = FindPassage(itemPool, session, testlet)
            ' With no passage in range, the testlet's scored items end here and GetNextItem moves
            ' on to trial items or stops.
            If Not isPassageFound Then
                ' Kick it back to the starting point - out of entry points.
                ' No items found
                session.State.CurrentTestlet.DoneWithItems = True
                session.State.CurrentTestlet.Outcome = TestletOutcome.RanOutOfPassages
                Return False
            End If
        End If

        Dim foundItem As AdaptiveItemStruct = FindItem(session, itemPool, testlet, session.State.SearchProficiency)

        ' The passage just finished stays in CurrentTestPassages, so GetPassage will not pick it
        ' again on the next pass.
        If foundItem Is Nothing Then
            ' Could be 2 reasons: n does not exist, or n exists but there is an exposure control. If exposure control, we just missed finding n but next pass will find n+1. If the former, if we were in a passage we can get out of the passage OR simply hide all items in the passage, not just this one.
            If testlet.SearchByPassage Then
                session.State.FinishCurrentPassage()
                session.State.CurrentTestlet.CurrentItem = Nothing
                Return False
            End If

            ' No items found
            session.State.CurrentTestlet.Outcome = TestletOutcome.RanOutOfItems
            session.State.CurrentTestlet.DoneWithItems = True
            Return False
        End If

        session.State.CurrentTestlet.CurrentItem = foundItem
        ' Every shown item is recorded so FindItem skips it for the rest of the test.
        session.State.CurrentTestItems.Add(foundItem.Id)
        session.State.CurrentTestlet.DoneWithItems = False

        ' Only passage items are counted, because ShouldEndPassage compares this count with the
        ' passage limits.
        If session.State.CurrentTestlet.CurrentItem.PassageId<> 0 Then
            session.State.CurrentTestlet.PassageItems += CByte(1)
        End If

        Return True
    End Function

    ' Special method for demo adaptive tests. Found next higher item. Based on student's previous answer, our starting point choice or person we are testing out.
    Private Shared Function FindDemoItem(itemPool As IItemPool, session As ISession, testlet As AdaptiveTestletParameters) As Boolean
        Dim nextBestItem As AdaptiveItemStruct = Nothing
        Dim currentItemId As Long = 0
        Dim currentItemDifficulty As Logit = New Logit(0.0)
        If session.State.CurrentTestlet.CurrentItem IsNot Nothing Then
            currentItemId = session.State.CurrentTestlet.CurrentItem.Id
            If CStr(session.AreaId) = ASSESSMENTTYPE_DEMOEXAM Then
                currentItemDifficulty = session.State.CurrentTestlet.CurrentItem.Difficulty
            End If
        End If
        For Each item As AdaptiveItemStruct In itemPool.Items
            If (CStr(session.AreaId) = ASSESSMENTTYPE_DEMOEXAM) Then ' this is for demo exam.
                ' In the demo exam this picks the easiest item strictly harder than the current
                ' one, so items of equal difficulty are skipped. Before the first item the
                ' baseline is 0.0, so only items with positive difficulty qualify.
                If item.Difficulty > currentItemDifficulty AndAlso (nextBestItem Is Nothing OrElse item.Difficulty < nextBestItem.Difficulty) Then
                    nextBestItem = item
                End If
            Else ' this is for demo adaptive test.
                ' Otherwise the next larger Id is taken. Because the walk only moves upward, no
                ' item repeats even though CurrentTestItems is not checked.
                If item.Id > currentItemId AndAlso (nextBestItem Is Nothing OrElse item.Id < nextBestItem.Id) Then
                    nextBestItem = item
                End If
            End If

        Next
        If nextBestItem IsNot Nothing Then
            session.State.CurrentTestlet.CurrentItem = nextBestItem
            session.State.CurrentTestItems.Add(nextBestItem.Id)
            session.State.CurrentTestlet.DoneWithItems = False
        Else
            session.State.CurrentTestlet.CurrentItem = Nothing
            session.State.CurrentTestlet.DoneWithItems = True
            Return False
        End If
        Return True
    End Function

    ' Passage was found if return true. Status of passage not decided at this point.
    Private Shared Function FindPassage(ip As IItemPool, session As ISession, p As AdaptiveTestletParameters) As Boolean
        Dim searchProficiency As Logit
        If session.State.EntireTest.CanCalculateAbility Then
            searchProficiency = session.State.EntireTest.Proficiency
        Else
            ' Since we can't calculate the full test's proficiency before this point, we must be searching based 
            ' on the left column of the pyramid, so use search proficiency.
            searchProficiency = session.State.SearchProficiency
        End If

        ' An absence of a previous proficiency or an extremely high or low one which is out of the range of the passages 
        ' will place the search to the high or low entry point.
        If searchProficiency > ip.MaximumPassageEntryPoint Then
            session.State.SearchProficiency = ip.MaximumPassageEntryPoint
            searchProficiency = ip.MaximumPassageEntryPoint
        ElseIf searchProficiency < ip.MinimumPassageEntryPoint Then
            session.State.SearchProficiency = ip.MinimumPassageEntryPoint
            searchProficiency = ip.MinimumPassageEntryPoint
        End If

        ' GetPassage reads session.State.SearchProficiency, not the local value, so only the
        ' clamping written above changes its search.
        Dim foundPassage As AdaptivePassageStruct = GetPassage(session, ip, p)

        If foundPassage IsNot Nothing Then
            ' The old passage is finished before the new one is assigned, so only one passage is
            ' open at a time.
            session.State.FinishCurrentPassage() ' Leaving current if exists - just to make sure it's done.
            session.State.CurrentTestlet.CurrentPassage = foundPassage
            ' Keep track of every passage shown at the test level for future avoidance in previous test avoidance.
            session.State.CurrentTestPassages.Add(foundPassage.Id)
            Return True
        End If
        Return False
    End Function

    Public Shared Sub SetStartingPoint(context As IGlobalContext, session As ISession, mostRecentProficiency As Logit, useProficiencyForRetests As Boolean)
        If context Is Nothing Then Throw New Exception("context")
        If session Is Nothing Then Throw New Exception("session")
        If session.State Is Nothing Then Throw New Exception("session.State")

        ' Move to first testlet using starting point for student's grade or level.
        ' Reset search proficiency to non-existent to start the test at the correct testlet.
        ' Would arrive here either after login or test start.

        ' NOTE: Temp fix until the way we handle tests is fixed
        Dim testDefinition As IAdaptiveTestDefinition = context.LoadTestDefinition(session.AdaptiveTestDefinitionId)


        ' Throw out all testlets except first
        session.State.Reset()
        ' State is reset before this check, so a missing definition leaves a reset state marked
        ' CannotStart.
        If testDefinition Is Nothing Then
            session.State.AssessmentStatus = AssessmentStatus.CannotStart
            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Cannot find adaptive test definition {0}", session.AdaptiveTestDefinitionId))
        End If

        ' Demo sessions return before the retest logic and never set SearchProficiency.
        If session.IsDemo Then
            session.State.SetNextTestlet(testDefinition.GetTestletStartingPoint(session.StartingGradeLevel).TestletId)
            session.State.AssessmentStatus = AssessmentStatus.DisplayNextItem
            Return
        End If

        ' For a retest, the grade is raised to the top grade for the area so the starting point
        ' lookup finds the highest testlet.
        If mostRecentProficiency IsNot Nothing AndAlso useProficiencyForRetests Then
            Select Case (session.AreaId)
                Case 31
                    session.StartingGradeLevel = GradeLevel.MaxValueForAlgebra
                Case 41
                    session.StartingGradeLevel = GradeLevel.MaxValueForGeometry
                Case Else
                    session.StartingGradeLevel = GradeLevel.MaxValue
            End Select
        End If

        ' Now see if we can find a starting point testlet for the student's actual grade.
        Dim startingPoint As TestletStartingPoint = testDefinition.GetTestletStartingPoint(session.StartingGradeLevel)


        ' It is possible the test definition will not have a starting point at the student's actual grade.
        If startingPoint Is Nothing Then
            session.State.AssessmentStatus = AssessmentStatus.CannotStart
            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Grade Level {1} Not In Adaptive Test Definition {0}", session.AdaptiveTestInstanceId, session.StartingGradeLevel.Ordinal))
        End If

        ' Found a starting point testlet for the student's grade.
        Dim initialParams As TestStartParameters = New TestStartParameters(startingPoint.TestletId, startingPoint.InitialProficiency)
        ' The start uses the lower of the two values. A starting point of 1.2 and a last score of
        ' 0.8 start at 0.8.
        If mostRecentProficiency IsNot Nothing AndAlso useProficiencyForRetests AndAlso (mostRecentProficiency < initialParams.InitialProficiency) Then initialParams.InitialProficiency = mostRecentProficiency

        ' 10/15/2013: This is the streamlined way to do things. Set up first testlet.
        session.State.SetNextTestlet(startingPoint.TestletId)
        Dim testlet As AdaptiveTestletParameters = context.LoadTestletParameters(startingPoint.TestletId)
        Dim itemPool As IItemPool = context.LoadItemPool(testlet.ItemPoolId)
        ' The pool of the first testlet adjusts the start, just as MoveToNextTestlet does for
        ' later testlets.
        session.State.SearchProficiency = itemPool.AdjustProficiency(initialParams.InitialProficiency)
        session.State.AssessmentStatus = AssessmentStatus.DisplayNextItem
    End Sub

    ''' <summary>
    ''' Trial answers, and answers given with no current item, are never recorded, so they never
    ''' change the ability estimate.
    ''' </summary>
    Public Shared Sub HandleItemResponse(context As IGlobalContext, session As ISession, [response] As ScoredResponse, Optional ignoreIrregularity As Boolean = False)
        If [response] Is Nothing Then Throw New Exception("response")
        ' If student answered a trial item, don't doubt proficiency calculations. Also, on a starting point item, the proficiency
        ' already set up, we don't want to change that estimate. Therefore, don't update proficiency in either case.
        ' However, we do need to add the answer to a full chart for the correct item.
        If session.State.CurrentTestlet.CurrentItem Is Nothing OrElse session.State.CurrentTestlet.CurrentItem.IsTrial Then Return

        ' The answer is added before the estimate is read, so the proficiency below already
        ' includes it.
        session.State.AddAnswer(session, [response], ignoreIrregularity)

        ' Student answered an item. Find out where to START the next item search. PassageId of zero handles demo items as well.
        If session.State.EntireTest.CanCalculateAbility Then
            ' Get the harmonic mean if based on total proficiency. Then limit it; don't jump too far.
            session.State.SearchProficiency = DetermineSearchProficiencyJump(session.State.SearchProficiency, session.State.EntireTest.Proficiency)
        Else
            ' Without a full estimate, the search brackets the answers: after a correct answer it
            ' goes above the hardest item answered in the testlet, and after a wrong one below the
            ' easiest. A maximum of 1.0 with a shift of 0.5 gives 1.5.
            Dim testlet As AdaptiveTestletParameters = context.LoadTestletParameters(session.State.CurrentTestlet.AdaptiveTestletId)

            ' We need to do a simplified logic
            If [response].IsCorrect Then session.State.SearchProficiency = session.State.CurrentTestlet.Responses.MaximumDifficulty + testlet.ProficiencyShiftWhenCorrect Else session.State.SearchProficiency = session.State.CurrentTestlet.Responses.MinimumDifficulty - testlet.ProficiencyShiftWhenIncorrect
        End If
    End Sub

    ''' <summary>
    ''' Limits each move of the search point to 0.5 logit either way. From 0.2, an estimate of 1.1
    ''' gives 0.7, -0.6 gives -0.3, and 0.5 passes through unchanged.
    ''' </summary>
    Public Shared Function DetermineSearchProficiencyJump(oldThetaEstimate As Logit, newThetaEstimate As Logit) As Logit
        Dim jumpLimit As Logit = New Logit(0.5F)
        Dim testProficiencyHat As Logit

        ' Only realistic to go up as much as jumpLimit. No matter how good the answer, we don't jump more than jumpLimit up.
        Dim limitedThetaEstimate As Logit = oldThetaEstimate + jumpLimit
        If newThetaEstimate > limitedThetaEstimate Then
            testProficiencyHat = limitedThetaEstimate
            Return testProficiencyHat
        Else
            ' Only realistic to go down as much as jumpLimit. No matter how many wrong answers, we don't jump more than jumpLimit down.
            limitedThetaEstimate = oldThetaEstimate - jumpLimit
            If newThetaEstimate < limitedThetaEstimate Then
                testProficiencyHat = limitedThetaEstimate
                Return testProficiencyHat
            End If
        End If
        testProficiencyHat = newThetaEstimate
        Return testProficiencyHat
    End Function

    Private Shared Function ShouldShowMoreItems(session As ISession, testlet As AdaptiveTestletParameters) As Boolean
        If session.State.CurrentTestlet.DoneWithItems Then Return False
        ' This is the number of the item about to be shown. With MinNumberOfItems 5, items 1 to 5
        ' are always shown.
        Dim responses As Integer = session.State.CurrentTestlet.Responses.Count + 1
        ' Assume we will.
        If responses <= testlet.MinNumberOfItems Then Return True
        ' A maximum of 0 means no limit. The minimum check comes first, so the minimum wins if it
        ' is larger.
        If testlet.MaxNumberOfItems > 0 AndAlso responses > testlet.MaxNumberOfItems Then
            session.State.CurrentTestlet.Outcome = TestletOutcome.ExceededMaximumNumberOfItems
            Return False
        End If

        ' Also done if we have found the requested stmnu in the testlet or the test.
        ' For speculative ability, it needs to drop AND have a positive slope to be considered done.
        ' However, calc of slope is only possible if we can calculate the test proficiency if answers were right or wrong.
        If session.State.CurrentTestlet.Responses.CanCalculateAbility Then

            ' Would we like to see more items in this testlet to get a good stmnu?
            If session.State.CurrentTestlet.Responses.StandardError > testlet.DesiredStandardError Then Return True
        Else
            ' If the testlet ability cannot be estimated yet, more items are shown; only the
            ' maximum or running out of items stops the testlet.
            Return True
        End If

        ' This state means we were able to get a good estimate of testlet stmnu error but now we question if there is
        ' a good estimate of the overall score with enough of the testlets. If we wait too long, the test can end early
        ' since max items will be exceeded. If we show more items than necessary, we end up wasting the test.
        If Not testlet.DesiredTestStandardError.IsMeaningless AndAlso session.State.EntireTest.StandardError > testlet.DesiredTestStandardError Then Return True

        ' Otherwise logic error: good stmnu error! Good test sterr! Shouldn't be able to end up in this part of the method.
        session.State.CurrentTestlet.Outcome = TestletOutcome.DesiredStandardErrorMet
        ' This is also reached when the testlet error is met and no test-level target is set.
        Return False
    End Function

    Private Shared Function ShouldShowMoreTrialItems(session As ISession, testlet As AdaptiveTestletParameters) As Boolean
        ' Are we already done? If so, return false.
        If session.State.CurrentTestlet.DoneWithTrialItems Then Return False
        ' One random draw per call decides whether a trial item is shown. A failed draw sets
        ' DoneWithTrialItems, so no more trial items are offered for the rest of this testlet.
        ' With a probability of 0.1, about one testlet in ten gets a trial item at this point.
        Dim shouldDisplay As Boolean = False

        ' Deciding to pull from trial item pool here. We are in top pyramid range - okay. Now should we return it.
        ' Random probability based on individual testlet design and constraints keep it on the low side. 
        ' In testlet definition such as conditionally switching pools, pool proficiency can be Nothing.
        If ShouldDisplayAnyTrialItem(testlet, session) AndAlso session.State.CurrentTestlet.TestletTrialItemsSeen < testlet.MaxTrialItems AndAlso CSng(randomGen.NextDouble()) < Convert.ToSingle(testlet.TrialItemProbability) Then shouldDisplay = True

        ' Prepare for the next item session.
        session.State.CurrentTestlet.DoneWithTrialItems = Not shouldDisplay
        Return shouldDisplay
    End Function

    Private Shared Function ShouldDisplayAnyTrialItem(parameters As AdaptiveTestletParameters, session As ISession) As Boolean
        If Not session.DisplayTrialItems Then Return False
        ' Accommodated sessions skip trial items except in areas 31 and 41; course-accommodated
        ' sessions skip them only in those areas.
        If session.IsAccommodated AndAlso session.AreaId <> 31 AndAlso session.AreaId <> 41 Then Return False
        If session.IsCourseAccommodated AndAlso (session.AreaId = 31 OrElse session.AreaId = 41) Then Return False
        If Not session.State.EntireTest.CanCalculateAbility Then Return False
        ' Inside a trial passage this returns True before the maximum check. Callers still compare
        ' the count with their own limit.
        If session.State.CurrentTestlet.CurrentPassage IsNot Nothing AndAlso session.State.CurrentTestlet.CurrentPassage.IsTrial Then Return True
        If session.State.CurrentTestlet.TestletTrialItemsSeen>= parameters.MaxTrialItems Then Return False
        Return True
    End Function

    ' Moves to the next testlet and sets up the first item. If there is no more testlet remaining, ends the session and returns false.
    Public Shared Function MoveToNextTestlet(context As IGlobalContext, session As ISession) As Boolean
        session.RecordSessionEvent("Enter MoveToNextTestlet", Nothing)

        ' Reset next testlet and search proficiency
        Dim previousTestletId As Long = session.State.CurrentTestlet.AdaptiveTestletId

        ' Move to next testlet based on spirals.
        Dim moveProficiency As Logit

        ' In passage-based testing, full test's proficienycy cannot be calculated. In that case (like case 1), use the first part of the pyramid.
        ' Otherwise if the test is based more on complete ability than spirals, skip the first pyramid structure and use the second (complete proficiency) structure.
        moveProficiency = session.State.EntireTest.Proficiency

        ' Single item testlets cause moveProficiency to become NAN, so search proficiency is used in such scenarios.
        If Not session.State.EntireTest.CanCalculateAbility AndAlso session.State.EntireTest.Count > 0 Then
            ' When the full estimate cannot be made but answers exist, the speculative estimate is
            ' used and also becomes the new search point.
            Dim ability As SpeculativeAbility = New SpeculativeAbility(session.State.EntireTest)
            moveProficiency = ability.Proficiency
            session.State.SearchProficiency = moveProficiency
        Else
            ' This covers an estimate that can be made but has no meaningful value; the current
            ' search point is used instead.
            If moveProficiency.IsMeaningless Then
                moveProficiency = session.State.SearchProficiency
            End If
        End If

        ' Do NOT adjust move proficiency for search with new item pool here. Find next testlet may shift it for the spirals.
        ' Check to see if there's a testlet for the given proficiency and grade.
        Dim nextTestlet As NextTestlet = context.LoadTestDefinition(session.AdaptiveTestDefinitionId).FindNextTestlet(previousTestletId, session.ActualGradeLevel, moveProficiency)

        If nextTestlet IsNot Nothing Then
            session.RecordSessionEvent("Testlet found", "Testlet Id=" + nextTestlet.Id.ToString())
            ' Found one. Set search proficiency accordingly, create a next testlet and adjust search profiency accourding to the item pool guidelines.
            session.State.SearchProficiency = moveProficiency + nextTestlet.ProficiencyShift
            session.State.SetNextTestlet(nextTestlet.Id)
            ' 10/15/2013: This is the streamlined way to do things. Set up first testlet.
            Dim testlet As AdaptiveTestletParameters = context.LoadTestletParameters(nextTestlet.Id)
            Dim itemPool As IItemPool = context.LoadItemPool(testlet.ItemPoolId)
            ' The testlet shift is applied first and the new pool's adjustment second, so the
            ' pool's limits apply to the shifted value.
            session.State.SearchProficiency = itemPool.AdjustProficiency(session.State.SearchProficiency)
            Return True
        End If

        ' No testlet found. End the session.
        Trace.WriteLine("Could not find another testlet to move to. End of test.")
        ' No more items to show. End test.
        session.RecordSessionEvent("Testlet not found", "No testlet found for proficiency " + moveProficiency.ToString() + " and grade " + session.ActualGradeLevel.ToString())
        ' Ending the session here also ends the loop in GetNextItem.
        session.Finish()
        Return False
    End Function

    Private Shared Function FindItem(itemPool As IItemPool, parameters As AdaptiveTestletParameters, session As ISession) As Boolean
        ' Now we know we need an item and are not in a place to skip to the next stop in the testlet. Start seeking in the current passage first if needed.

        ' Should show more items in the current testlet.
        Dim foundNextItem As Boolean = False  ' used for passage mode - (normal side of the spirals)
        If parameters.SearchByPassage Then
            ' FOR PASSAGE-BASED TESTLETS ONLY

            ' Passage items: 1 item needs to be [re]shown before the next passage will display.
            ' Either end passage early or complete passage based on settings and seen items.

            ' If the max number of items have been show, end this current passage so we can look for another one.
            ' If we end the passage, we still need to give another item from the same passage a chance to be shown (on a move over with exposure control).
            If ShouldEndPassage(itemPool, session, parameters) Then
                ' If passage can be ended and no trial items from this passage need to be shown, end the passage and find a new one.
                ' We still need to have the last passage item shown one more time so search in pool for other items OR find trial items for this passage once only.

                ' Cannot display a new passage for this starting point nor another item in the same passage.
                ' Check for trial item associated with existing passage. Updates DoneWithItems property
                ' If no trial item, just mark done with items.
                If ShouldDisplayTrialItemForExistingPassage(session, parameters) Then foundNextItem = FindTrialItem(session, parameters, True)

                ' The passage is finished whether or not a trial item was found. A found trial
                ' item is still shown before the next search.
                session.State.FinishCurrentPassage()
            End If

            ' Without a trial item, the search falls through to a normal item search, which may
            ' start a new passage.
            If foundNextItem Then Return True
        End If

        ' no items Then need to find next eligible item.
        Return FindTestletItem(itemPool, session, parameters)
    End Function

    ' Assumes trial items are not controlled at sub group level.
    ' Independent passages are handled with passage item criteria.
    Private Shared Function ShouldDisplayTrialItemForExistingPassage(session As ISession, parameters As AdaptiveTestletParameters) As Boolean
        ' Uses the existing-passage limit and probability rather than the testlet-wide ones.
        If ShouldDisplayAnyTrialItem(parameters, session) AndAlso session.State.CurrentTestlet.TestletTrialItemsSeen < parameters.MaxExistingPassageTrialItems AndAlso CSng(randomGen.NextDouble()) < Convert.ToSingle(parameters.ExistingPassageTrialItemProbability) Then Return True Else Return False
    End Function


    Private Shared Function FindItem(session As ISession, itemPool As IItemPool, parameters As AdaptiveTestletParameters, searchProficiency As Logit) As AdaptiveItemStruct
        Dim currentItemNumber As Integer = session.State.CurrentTestlet.Responses.Count

        ' Audio and grade limits apply only on the student's first test, and only for the first N
        ' items of the testlet.
        Dim requireAudio As Boolean = (currentItemNumber < parameters.MinFirstTestAudioItems) AndAlso (session.State.PastTestItems.Count = 0)
        Dim requireSpecificGrade As Boolean = (currentItemNumber < parameters.MinFirstTestGradeRestrictedItems) AndAlso (session.State.PastTestItems.Count = 0)
        Dim maxGradeRange As Integer = parameters.MaxFirstTestGradeRange
        session.RecordSessionEvent("FindItem", "Proficiency=" + searchProficiency.ToString() + ", itemPool=" + itemPool.Id.ToString())
        Dim foundItems As List(Of AdaptiveItemStruct) = New List(Of AdaptiveItemStruct)()
        Dim distance As Single
        Dim possibleCandidates As Integer = 0
        Dim bestDistance As Single = Single.MaxValue
        Dim skills As AdaptiveSkillCollection = session.Skills
        Dim eliminatedOutsideOfPassage As Integer = 0
        Dim eliminatedByDistance As Integer = 0
        Dim eliminatedByAlreadySeen As Integer = 0
        Dim eliminatedByNotViewable As Integer = 0
        Dim eliminatedBySkillsNotInStandards As Integer = 0
        Dim eliminatedByNotInStandards As Integer = 0
        Dim eliminatedByInPastTest As Integer = 0
        Dim eliminatedByExposureControl As Integer = 0
        Dim eliminatedByRange As Integer = 0
        Dim eliminatedByAudio As Integer = 0
        Dim eliminatedByGrade As Integer = 0

        Dim pool As List(Of AdaptiveItemStruct) = itemPool.Items.ToList()

        ' Items removed here are not counted in any of the elimination totals.
        If (session.ScreenAccommodation <> ScreenAccommodationType.None) Then
            Select Case (session.ScreenAccommodation)
                Case ScreenAccommodationType.ScreenReader
                    pool = pool.Where(Function(i) Not i.ScreenAudioExcluded).ToList()
                Case ScreenAccommodationType.BrailleReader
                    pool = pool.Where(Function(i) Not i.BrailleExcluded).ToList()
                Case ScreenAccommodationType.Both
                    pool = pool.Where(Function(i) Not i.BrailleExcluded AndAlso Not i.ScreenAudioExcluded).ToList()
            End Select
        End If

        Dim candidate As AdaptiveItemStruct
        For Each candidate In pool
            ' If in a passage (or starting point passage) - Find the item based on being in a passage only.
            ' As soon as we find the end of a passage based on max number of shown items in that passage or an answered item causing
            ' a drop/increase in profiency or exhaust all passage items, we end the passage - completely out. Otherwise new proficiency could be within range of
            ' the current passage rather than the next one.
            If session.State.CurrentTestlet.CurrentPassage IsNot Nothing AndAlso candidate.PassageId <> session.State.CurrentTestlet.CurrentPassage.Id Then
                eliminatedOutsideOfPassage+=1
                Continue For
            End If

            ' Generically eliminate item if not within range.
            ' We also don't check for things like hot item status if an item is out of range - saves checks and it'll come up later.
            ' If testlet is set to use a particular grade exclusively until we get a certain number of answers:
            ' A. Get the current number of items the student has seen.
            ' B. Answering a question means the student has at least seen that question.
            ' C. Even if the student starts off with the wrong answer, it saves processing - it won't get us out of range - that's enough to decide to come back with a non-cheat question.
            Interlocked.Increment(possibleCandidates)

            If requireAudio AndAlso Not candidate.AudioEnabled Then
                eliminatedByAudio+=1
                Continue For
            End If

            If requireSpecificGrade AndAlso Math.Abs(candidate.Grade.Value - session.ActualGradeLevel.Value) > maxGradeRange Then
                eliminatedByGrade+=1
                Continue For
            End If

            ' An item farther than the best so far is dropped before the costlier checks. Ties
            ' pass, and bestDistance only moves with accepted items, so no better item is lost.
            distance = searchProficiency.CalculateDistance(candidate.Difficulty)
            ' Distance fit so far? Ok
            If distance > bestDistance Then
                eliminatedByDistance+=1
                Continue For
            End If

            ' Is it already seen this testlet or test? If so, skip to next item.
            If session.State.CurrentTestItems.Contains(candidate.Id) Then
                eliminatedByAlreadySeen+=1
                Continue For
            End If

            ' Eliminate if the skill associated with the item is not viewable by the current user.
            If Not skills.IsViewable(candidate.AdaptiveSkillId) Then
                eliminatedByNotViewable+=1
                Continue For
            End If

            ' Eliminate if the skill associated with the item is not assigned to the correct standards/CAG.
            ' If ShowOnlySkillsInStandard is true, then anything not in standard must be eliminated (e.g. Depth of Knowledge questions)
            If Not skills.IsInStandards(candidate.AdaptiveSkillId) Then
                If (session.ShowOnlySkillsInStandard) Then ' If we must only show skills in standard, toss this one out and continue
                    eliminatedBySkillsNotInStandards+=1
                    Continue For
                Else ' to be in this block, ShowOnlySkillsInStandard must be false because of the previous if statement.
                    ' If we don't only have to show skills in standard (currently DOK only), want to boost the skill not in standards if we e are NOT using
                    ' the national CAG. Shift distance by an appropriately large amount if the skill on the item is not in the given standards.
                    If session.HasNationalCag = False Then
                        distance += parameters.ItemFindParameters.NotInStandardsShift.ToSingle
                        If distance > bestDistance Then
                            eliminatedByNotInStandards+=1
                            Continue For
                        End If
                    End If
                End If
            End If

            ' At this point the item passes but it may not be the best. Keep going with shifts if necessary.

            ' **** COMPLETION RATES / DIFFERENCES ****
            ' If we have answered this question in a [re]Test before, shift distance by an appropriately large amount.
            If session.State.PastTestItems.Contains(candidate.Id) Then
                ' Shifts are added after the hard filters, and each is checked again against the
                ' best distance so far.
                distance += CSng(parameters.ItemFindParameters.ItemInPastTestShift.ToDecimal())
                If distance > bestDistance Then
                    eliminatedByInPastTest+=1
                    Continue For
                End If
            End If

            ' Shift distance based on exposure control if it has been exceeded in the last time window.
            If Not candidate.ExposureShift = 0 Then
                distance += CSng(parameters.ItemFindParameters.HeavyItemUsageShift.ToDecimal() * candidate.ExposureShift)
                If distance > bestDistance Then
                    eliminatedByExposureControl+=1
                    Continue For
                End If
            End If

            ' Once the minimum number of items has been reached, eliminate items outside the maximum search range.
            If currentItemNumber >= parameters.MinNumberOfItems AndAlso (distance > parameters.ItemFindParameters.MaximumSearchRange.ToSingle()) Then
                ' Before the minimum number of items, any distance is allowed, so the testlet can
                ' still start when nothing is near.
                eliminatedByRange+=1
                Continue For
            End If

            ' 7. Set best distance to ZERO if it is the closest to zero we have found so far.
            If distance < bestDistance Then
                ' A strictly closer item replaces the whole candidate list; Logit.AreEqual treats
                ' near-equal distances as ties.
                foundItems.Clear()
                foundItems.Add(candidate)
                bestDistance = distance
            ElseIf Logit.AreEqual(New Logit(distance), New Logit(bestDistance)) Then
                ' 8. Item is tied for best so far. Add to best candidate list.
                foundItems.Add(candidate)
            End If
        Next

        Dim info As String = String.Format("{0} exceed distance (proficiency shift), {1} already answered, {2} not viewable, {3} have skills not in standards, {4} adjusted (not in standards), {5} past items, {6} heavily used items, {7} outside maximum search range, {8} not in passage, {9} not audio, {10} wrong grade", eliminatedByDistance, eliminatedByAlreadySeen, eliminatedByNotViewable, eliminatedBySkillsNotInStandards, eliminatedByNotInStandards, eliminatedByInPastTest, eliminatedByExposureControl, eliminatedByRange, eliminatedOutsideOfPassage, eliminatedByAudio, eliminatedByGrade)

        Select Case foundItems.Count
            Case 0
                ' no items found
                If currentItemNumber = 0 Then session.RecordSessionEvent("No items found", info, Nothing, Nothing, True)
                ' For the first item, the extra event flags are set as well before the usual
                ' event.
                session.RecordSessionEvent("Item not found", info)
                Return Nothing
            Case 1
                session.RecordSessionEvent("Item found", "Item=" + foundItems(0).Id.ToString() + ", " + info)
                Return foundItems(0)
            Case Else
                ' randomly select from possible candidates to display. Debugging.
                Dim chosenItem As AdaptiveItemStruct = foundItems(randomGen.Next(foundItems.Count))
                session.RecordSessionEvent("Item found", foundItems.Count.ToString() + " items found, randomly selected Item=" + chosenItem.Id.ToString() + ", " + info)
                Return chosenItem
        End Select
    End Function

    Private Shared Function GetPassage(session As ISession, itemPool As IItemPool, testlet As AdaptiveTestletParameters) As AdaptivePassageStruct
        Dim bestDistance As Decimal = Decimal.MaxValue
        Dim searchCandidate As AdaptivePassageStruct
        ' Find only one ideally. Only one passage is on (demand it) for enter or exit - otherwise which is the right one to look at? Hmmm. If multiple - is the proficiency >= boundary point?

        ' Get new passage if a break point was found OR at the beginning of the test OR if student has not responded to the first item in the current passage
        Dim foundCandidates As Stack(Of Integer) = New Stack(Of Integer)(1)

        ' Debugging
        Dim eliminatedByDistance As Integer = 0
        Dim eliminatedByPastTest As Integer = 0
        Dim eliminatedByAvailableItem As Integer = 0
        Dim info As String

        ' Passages already shown in this test are skipped and not counted in the elimination
        ' totals.
        For i As Integer = 0 To itemPool.Passages.Count - 1
            searchCandidate = itemPool.Passages(i)
            Dim id As Long = searchCandidate.Id
            ' Passage not shown yet for this test.
            If Not session.State.CurrentTestPassages.Contains(id) Then
                ' 1c. Passage not already used and is within range using proficiency as a "index"
                Dim distance As Decimal = Math.Abs((session.State.SearchProficiency - searchCandidate.EntryPoint).ToDecimal())
                ' If passage is out of range,
                If distance > testlet.ItemFindParameters.MaximumPassageSearchRange.ToDecimal() Then
                    ' The distance is the gap between the search point and the passage entry
                    ' point.
                    eliminatedByDistance+=1
                ElseIf session.State.CurrentTestlet.CurrentPassage Is Nothing OrElse session.State.CurrentTestlet.CurrentPassage.Id <> id Then
                    ' 1e. Passage is not occupying a testlet at this time right now (again). Even though passage is within range,
                    ' usually the passage we are already in will have the same stmnu as the first item since we are required
                    ' to show the starting point of each passage. If the bounds based on stmnu extend over, we don't want
                    ' to re-get into the same passage since it borders the item pool boundary. By default we will keep
                    ' searching until max testlet proficiency threshholds are reached.
                    ' Adjust search depth based on all to be more strict if need be.

                    ' Add shift if testlet uses it here for past test discouragement. 
                    If session.State.PastTestPassages.Contains(id) Then
                        ' A passage from a past test is pushed away by a fixed shift and may then
                        ' fall out of range.
                        distance += testlet.PassageInPastTestShift.ToDecimal()
                        If distance > testlet.ItemFindParameters.MaximumPassageSearchRange.ToDecimal Then
                            eliminatedByPastTest+=1
                            Continue For
                        End If
                    End If

                    ' Ensure the passage has a harmonic mean within range. B, C, E
                    If searchCandidate.MaximumDifficulty < session.State.SearchProficiency - testlet.ItemFindParameters.MaximumPassageSearchRange OrElse searchCandidate.MinimumDifficulty > session.State.SearchProficiency + testlet.ItemFindParameters.MaximumPassageSearchRange Then
                        ' The passage needs some items within range of the search point, not only
                        ' an entry point near it.
                        eliminatedByAvailableItem+=1
                        Continue For
                    End If

                    ' At this point, the passage is in range, fits correct school level, and is not the passage being currently used.
                    ' If the passage is better, take it. If the passage is very good (0.00), immediately use it.
                    If distance < bestDistance Then
                        foundCandidates.Clear()
                        foundCandidates.Push(i)
                        bestDistance = distance
                    ElseIf Logit.AreEqual(New Logit(distance), New Logit(bestDistance)) Then
                        ' Equal distances are pushed as ties; the stack's order does not matter
                        ' because the pick below is random.
                        foundCandidates.Push(i)
                    End If
                End If
            End If
        Next

        info = ""
        ' The summary text is built only when events are recorded.
        If session.RecordEvents Then info = String.Format("{0} outside range, {1} in past, {2} have no items", eliminatedByDistance, eliminatedByPastTest, eliminatedByAvailableItem)

        Select Case foundCandidates.Count
            Case 0 ' None found
                session.RecordSessionEvent("PassageNotFound", info)
                Return Nothing
            Case 1
                Dim bestCandidate As AdaptivePassageStruct = itemPool.Passages(Convert.ToInt32(foundCandidates.Pop(), CultureInfo.InvariantCulture))
                session.RecordSessionEvent("PassageFound", "PassageId=" + bestCandidate.Id.ToString() + ", " + info)
                Return bestCandidate
            Case Else
                Dim bestCandidate As AdaptivePassageStruct = itemPool.Passages(foundCandidates.ToArray()(randomGen.Next(0, foundCandidates.Count)))
                session.RecordSessionEvent("Passage found", "PassageId=" + bestCandidate.Id.ToString() + ", " + info)
                Return bestCandidate
        End Select
    End Function

    Public Shared Function GetAssessmentSummary(context as IGlobalContext,session As ISession) As AdaptiveTestSummary
        Dim summary As AdaptiveTestSummary = Nothing
        ' No summary is made for an instance Id of 0; Nothing is returned.
        If session.AdaptiveTestInstanceId <> 0 Then
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Forcibly scoring test instance {0}.", session.AdaptiveTestInstanceId))
            ' A spoil reason wins over any score.
            If session.SpoilReason <> AssessmentSpoilReason.NotSpoiled Then
                summary = New AdaptiveTestSummary(session.AdaptiveTestInstanceId, session.SpoilReason)
            Else
                If session.State.EntireTest.CanCalculateAbility Then
                    summary = New AdaptiveTestSummary(session.AdaptiveTestInstanceId, session.State.EntireTest.Proficiency, session.State.EntireTest.StandardError, session.State.EntireTest.Count, session.State.EntireTest.CorrectItems)
                ElseIf session.State.EntireTest.Count > 0 Then
                    ' With answers but no full estimate, the speculative estimate is reported.
                    Dim ability As SpeculativeAbility = New SpeculativeAbility(session.State.EntireTest)
                    summary = New AdaptiveTestSummary(session.AdaptiveTestInstanceId, ability.Proficiency, ability.StandardError, session.State.EntireTest.Count, session.State.EntireTest.CorrectItems)
                Else
                    ' A test with no answers is reported as NoItemsFound.
                    summary = New AdaptiveTestSummary(session.AdaptiveTestInstanceId, AssessmentSpoilReason.NoItemsFound)
                End If
            End If
        End If
        Return summary
    End Function
End Class
End Namespace
