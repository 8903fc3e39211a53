Imports System.Globalization
Imports System.Xml

Imports VELTADOR.Storage

Partial Module Utility

#Region " Difficulty Estimation "

    'Used for Adaptive Test Construction, not final score calculation.
    Public Function EstimateAbility(ByVal alItems As ArrayList, ByVal convertFromRIT As Boolean, ByVal startingAbility As Decimal, ByRef standardError As Decimal, ByRef info As Decimal, ByRef likelihood As Decimal, ByVal selectionType As String, ByVal perfectScoreAdjustment As Decimal, ByVal minAbility As Decimal, ByVal maxAbility As Decimal) As Decimal

        Dim pExp As Decimal = Nothing
        Dim abilityEstimate As Decimal = startingAbility

        info = Nothing
        likelihood = Nothing

        ' A Nothing list returns startingAbility unchanged and leaves standardError untouched.
        If Not alItems Is Nothing Then

            Dim n As Integer = 0            'Items administered
            Dim plC As Decimal              'Ability in Logit
            If convertFromRIT Then
                'Ability is provided by DLL in RIT’s
                plC = RITToLogit(abilityEstimate)
            Else
                'Theta is provided
                plC = abilityEstimate
            End If
            Dim x As Decimal = 0            'Items Correct

            If alItems.Count > 0 Then

                Dim v As AdaptiveItemData
                For Each v In alItems
                    If v.Correct Then
                        x += 1
                    End If
                    n += 1

                    ' x and n are running counts. plC from one pass becomes the starting value
                    ' for the next. The case labels are case-sensitive.
                    Select Case selectionType
                        Case "3PL"
                            '3PL algorithm estimates ability using Newton-Raphson.
                            plC = EstimateAbilityNewtonRaphson(alItems, n, x, plC, convertFromRIT, standardError, info, likelihood, selectionType, perfectScoreAdjustment, minAbility, maxAbility)
                        ' 3PLNR does its estimation once after the loop.
                        Case "3PLNR"
                            'Do nothing in this loop for the 3PL Newton Raphson Algorithm.
                        Case Else
                            'Sets the Expected Score and Variance on each item.
                            plC = SetExpectedScoreAndVariance(alItems, n, x, plC, convertFromRIT, pExp, info, selectionType, perfectScoreAdjustment, minAbility, maxAbility)
                    End Select
                Next v

                Select Case selectionType
                    Case "Rasch"
                        'Rasch algorithm estimates ability using Newton-Raphson.
                        plC = EstimateAbilityNewtonRaphson(alItems, n, x, plC, convertFromRIT, standardError, info, likelihood, selectionType, perfectScoreAdjustment, minAbility, maxAbility)
                    Case "3PLNR"
                        'Perform a grid search method for estimating ability.  Not used for scoring.
                        plC = GetAbilityStart(alItems, 0.1D, minAbility, maxAbility)
                        plC = GetAbilityFinal(alItems, plC, 0.1D, 10, 0.001D, minAbility, maxAbility)
                End Select

                'Information of the items administered.
                info = CalculateInformation(alItems, n, x, plC, convertFromRIT, selectionType)
            Else
                ' For an empty list, info = 1 gives a standard error of 1 below.
                info = 1
                standardError = 1
            End If
            'Returns Ability:
            If convertFromRIT Then
                'Ability estimate needs to be returned to the DLL in RIT’s
                abilityEstimate = LogitToRIT(plC)
            Else
                'Theta is returned
                abilityEstimate = plC
            End If
            ' Overwrites any standard error set by the estimators. Example: info 4 gives 0.5.
            ' An info of zero makes the Decimal division throw.
            standardError = Math.Sqrt(1 / info)
        End If
        Return abilityEstimate

    End Function

    'Used to calculate scores, calibrate items.
    Public Function EstimateAbility(ByVal resultGroup As XmlElement, ByVal testGroup As XmlElement, ByVal convertFromRIT As Boolean, ByVal seedCount As Integer, ByRef ability As Decimal, ByRef pExp As Decimal, ByRef pVar As Decimal, ByVal perfectScoreAdjustment As Decimal, ByVal selectionType As String, ByVal minAbility As Decimal, ByVal maxAbility As Decimal) As Decimal

        ' -1 tells the full overload to count the items built from the result.
        Return EstimateAbility(resultGroup, testGroup, convertFromRIT, -1, seedCount,
                               ability, pExp, pVar, perfectScoreAdjustment, selectionType, minAbility, maxAbility)

    End Function

    'Used to calculate scores, calibrate items: superstructure code.
    Public Function EstimateAbility(ByVal resultGroup As XmlElement, ByVal testGroup As XmlElement, _
            ByVal convertFromRIT As Boolean, ByVal numDelivered As Integer, _
            ByVal seedCount As Integer, ByRef ability As Decimal, ByRef pExp As Decimal, ByRef pVar As Decimal,
            ByVal perfectScoreAdjustment As Decimal, ByVal selectionType As String,
            ByVal minAbility As Decimal, ByVal maxAbility As Decimal) As Decimal

        Dim n As Integer = 0 'Items Correct

        'Ability variable to be updated and returned.
        Dim plC As New Decimal

        'Item / Response array for calculations.
        Dim alItems As ArrayList = Nothing

        'Default value assigned when no other value is available for ability.
        Dim defaultAbility As String = "0"

        'If using RIT’s as a system of measurement, the default value for Ability is 200 RITs:
        If convertFromRIT Then defaultAbility = "200"

        'Get default value for numDelivered if not passed in a different value by the calling subroutine.
        If numDelivered = -1 Then
            'Gets items in relation to the number of items delivered regardless of the number actually answered.
            alItems = BuildItemScoringArray(resultGroup)
            numDelivered = alItems.Count
        End If

        ' Starting values are set only when nothing has been delivered and seedCount is zero.
        ' Every other case takes the estimation branch.
        If numDelivered = 0 AndAlso seedCount = 0 Then

            'This code is only activated when the seed = 0.
            Dim startAbility As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(testGroup, "StartAbility", "-10000"))
            ' When the range attributes are absent, both bounds equal the default, so the
            ' random start collapses to the default.
            Dim difficultyMin As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(testGroup, "StartDifficultyMin", defaultAbility))
            Dim difficultyMax As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(testGroup, "StartDifficultyMax", defaultAbility))

            'Check if start is -10000, indicating that a start ability is not provided.
            If startAbility <> -10000 AndAlso Not selectionType.Equals("3PLNR", StringComparison.OrdinalIgnoreCase) Then
                'If ability is in RIT’s return RIT’s else return Theta
                ability = startAbility
            Else
                'Random starting ability within the start difficulty range.
                ability = CDec(VELTADORUtility.rndGen.NextDouble()) * (difficultyMax - difficultyMin) + difficultyMin
            End If

            'Ability is returned from the DLL in RIT’s
            If convertFromRIT Then
                'Convert ability into LOGIT's.
                plC = RITToLogit(ability)
            Else
                'Theta is provided instead of RITs.
                plC = ability
            End If

            pExp = 0
            pVar = 1

            'Set initial and default values.
            VELTADORUtility.SetAttributeValue(resultGroup, "LNC", "0")
            VELTADORUtility.SetAttributeValue(resultGroup, "Var", "1")
            ' Ability is stored in the caller's units (RIT or theta), not as plC.
            VELTADORUtility.SetAttributeValue(resultGroup, "Ability", ability.ToString)

        Else

            ' With nothing delivered but a nonzero seedCount, plC stays 0, ability takes its
            ' default and the result attributes are left as they are.
            If numDelivered > 0 Then

                'Gets items in relation to those actually answered by the student instead of the total number delivered.
                If alItems Is Nothing Then alItems = BuildItemScoringArray(resultGroup)

                ' alItems can be empty even when the caller passed numDelivered > 0.
                If alItems.Count > 0 Then

                    n = 0
                    Dim v As AdaptiveItemData
                    For Each v In alItems
                        If v.Correct Then
                            n += 1
                        End If
                    Next v

                    'Mark results holding both correct and incorrect answers.
                    If n > 0 AndAlso n < alItems.Count Then
                        ' Only ever set here and never cleared.
                        VELTADORUtility.SetAttributeValue(resultGroup, "MixedResponse", "1")
                    End If

                    ' Prefers the last stored Ability, then StartAbility, then the default, as
                    ' the starting point.
                    ability = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(resultGroup, "Ability", VELTADORUtility.GetAttributeValue(testGroup, "StartAbility", defaultAbility)))

                    If convertFromRIT Then
                        'Ability is in RIT’s, convert it to Theta.
                        plC = RITToLogit(ability)
                    Else
                        'Theta is provided instead of RITs.
                        plC = ability
                    End If

                    Select Case selectionType
                        Case "3PL"
                            'Use Newton/Raphson with 3PL formula to get ability.

                            'Initialize
                            Dim se As New Decimal
                            'Following variable currently unused.
                            Dim ml As New Decimal

                            ' pVar takes the information output, which CalculateInformation
                            ' overwrites below. se and ml are discarded.
                            plC = EstimateAbilityNewtonRaphson(alItems, numDelivered, n, plC, convertFromRIT, se, pVar, ml, selectionType, perfectScoreAdjustment, minAbility, maxAbility)

                        Case "3PLNR"
                            'Use bounded Newton/Raphson for the interim ability with the 3PL Newton Raphson algorithm.

                            Dim minNRAbility As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(testGroup, "StartAbility", If(convertFromRIT, LogitToRIT(-0.5D), -0.5D).ToString()))
                            ' The previous Ability on the result is the Newton-Raphson start.
                            ' StartAbility (or -0.5) serves as the window center.
                            Dim nrStartingAbility As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(resultGroup, "Ability", minNRAbility.ToString()))
                            If convertFromRIT Then
                                minNRAbility = RITToLogit(minNRAbility)
                                nrStartingAbility = RITToLogit(nrStartingAbility)
                            End If

                            ' Steps capped at 1.0, at most 10 iterations, tolerance 0.001, and
                            ' the window widens by 0.45 per item.
                            plC = GetAbilityInterim(alItems, nrStartingAbility, 1.0D, 10, 0.001D, minAbility, maxAbility, minNRAbility, 0.45D)

                        Case Else

                            'Set the expected score and variance on each item.
                            plC = SetExpectedScoreAndVariance(alItems, numDelivered, n, plC, convertFromRIT, pExp, pVar, selectionType, perfectScoreAdjustment, minAbility, maxAbility)

                    End Select

                    'This calculation is for correct/incorrect items and updates the result node.
                    pVar = CalculateInformation(alItems, numDelivered, n, plC, convertFromRIT, selectionType)

                    If convertFromRIT Then
                        'Returning ability from result is in theta, so values must be in RIT's for processing.
                        ability = LogitToRIT(plC)
                    Else
                        'Ability is in theta and will be returned in theta.
                        ability = plC
                    End If

                Else

                    'Ability is assigned and converted from the result and not within the scoring process.
                    ability = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(resultGroup, "Ability", VELTADORUtility.GetAttributeValue(testGroup, "StartAbility", defaultAbility)))

                    If convertFromRIT Then
                        'Ability is in RIT’s and needs to be converted into Theta.
                        plC = RITToLogit(ability)
                    Else
                        'Ability is in Theta instead of RITs.
                        plC = ability
                    End If
                    ' With no scorable items the defaults are written and LNC becomes 0.
                    pVar = 1
                    pExp = 0

                End If

                'Update Result element with values.
                VELTADORUtility.SetAttributeValue(resultGroup, "Ability", ability.ToString)  'Set Ability in RIT after Information Calculation.
                VELTADORUtility.SetAttributeValue(resultGroup, "LNC", n.ToString)    'Set total number of correct answers
                ' Var receives the CalculateInformation value, not a variance derived from it.
                VELTADORUtility.SetAttributeValue(resultGroup, "Var", pVar.ToString)    'Set Variance in RIT after Information Calculation.

            Else

                'Use default values if no items have yet been answered.
                If convertFromRIT Then
                    'Default is 200 RIT’s.
                    ability = 200
                Else
                    'Default ability is theta instead of RITs.
                    ability = 0
                End If

            End If

            ' Only the ByRef outputs are reset here. The Var attribute written above keeps the
            ' computed value.
            If numDelivered < seedCount Then
                'Add default values for adjustment.
                pVar = 1
                pExp = 0
            End If

        End If

        ' Returned in logits, while the ByRef ability holds the caller's units.
        Return plC

    End Function

#End Region

#Region " Newton-Raphson "

    Friend Function ProbabilityOfSuccess(ByVal difficulty As Decimal, ByVal ability As Decimal, _
        ByVal selectionType As String, ByVal discrimination As Decimal, ByVal guessProbability As Decimal) As Decimal

        If selectionType.Equals("Rasch", StringComparison.OrdinalIgnoreCase) Then

            ' Plain logistic with no discrimination, no guessing and no clamp. Any type other
            ' than "Rasch" (case ignored) takes the 3PL branch.
            Return 1 / (1 + Math.Exp(difficulty - ability))

        Else

            ' Standard 3PL form P = c + (1 - c) / (1 + exp(1.702 a (b - θ))); the 1.702 factor
            ' makes the logistic curve track the normal ogive.
            Dim drVal As Decimal = 1 + Math.Exp(1.702D * discrimination * (difficulty - ability))
            Dim probability As Decimal = guessProbability + (1 - guessProbability) / drVal
            ' The clamp keeps P strictly above c and below 1, so Math.Log(P) and Math.Log(1 -
            ' P) stay finite and the score and information terms never divide by zero.
            If probability < guessProbability + 0.000001 Then
                probability = guessProbability + 0.000001D
            ElseIf probability > 0.999999 Then
                probability = 0.999999D
            End If
            Return probability

        End If

    End Function

    'Returns information summary
    Friend Function GetInformation(ByVal success As Decimal, ByVal discrimination As Decimal, ByVal guessProbability As Decimal) As Decimal

        ' 3PL item information D²a²((1 - P) / P)((P - c) / (1 - c))². Example with a = 1, c =
        ' 0, P = 0.5: 2.8968 × 1 × 0.25 ≈ 0.724.
        Return CDec(1.702D ^ 2 * discrimination ^ 2 * ((1 - success) / success)) * ((success - guessProbability) / (1 - guessProbability)) ^ 2

    End Function

    'Returns score
    Friend Function GetScore(ByVal correct As Decimal, ByVal success As Decimal, ByVal discrimination As Decimal, ByVal guessProbability As Decimal) As Decimal

        ' Derivative of one item's log-likelihood. Example with a = 1, c = 0, P = 0.5 and a
        ' correct answer: 1.702 × 0.5 / 0.5 × 0.5 = 0.851.
        Return ((1.702D * discrimination * (correct - success)) / success) * (success - guessProbability) / (1 - guessProbability)

    End Function

    'Returns log-likelihood value
    Friend Function GetLogLikelihood(ByVal ability As Decimal, ByVal correct As Decimal, ByVal discrimination As Decimal, _
        ByVal difficulty As Decimal, ByVal guessProbability As Decimal) As Decimal

        ' Always uses the clamped 3PL branch, whatever model the caller uses, so the logs stay
        ' finite.
        Dim probability As Decimal = ProbabilityOfSuccess(difficulty, ability, "3PLNR", discrimination, guessProbability)
        Return correct * Math.Log(probability) + (1 - correct) * Math.Log(1 - probability)

    End Function

    'Returns ability value corresponding to peak value
    Friend Function GetAbilityNR(ByVal alItems As ArrayList, _
        ByVal abilityStart As Decimal, ByVal deltaMax As Decimal, ByVal iterationMax As Integer, _
        ByVal tolerance As Decimal, ByVal abilityMin As Decimal, ByVal abilityMax As Decimal) As Decimal

        Dim ability As Decimal = abilityStart
        Dim iteration As Integer = 0
        Dim sum1, sum2, diff As New Decimal

        Do
            iteration += 1
            sum1 = 0
            sum2 = 0
            Dim adItem As AdaptiveItemData
            For Each adItem In alItems
                'Initialize score and information values
                Dim success As New Decimal
                Dim correct As New Decimal
                success = ProbabilityOfSuccess(adItem.Difficulty, ability, "3PLNR", _
                    adItem.Discrimination, adItem.GuessProbability)
                If adItem.Correct Then
                    correct = 1
                End If
                sum1 += GetScore(correct, success, adItem.Discrimination, adItem.GuessProbability)
                sum2 += GetInformation(success, adItem.Discrimination, adItem.GuessProbability)
            Next
            ' Fisher-scoring step: the summed score divided by the summed information. An
            ' empty alItems leaves sum2 at 0, and Decimal division then throws.
            diff = sum1 / sum2
            ' Caps the step size, e.g. diff 2.3 with deltaMax 1 becomes 1.
            If Math.Abs(diff) > deltaMax Then
                diff = Math.Sign(diff) * deltaMax
            End If
            'Boundary testing
            ability = Math.Max(Math.Min(ability + diff, 10D), -10D)
        Loop While iteration < iterationMax AndAlso ability > -10D AndAlso ability < 10D AndAlso Math.Abs(diff) >= tolerance

        ' Rounds to as many decimals as the tolerance implies, e.g. 0.001 gives 3.
        Return Math.Round(ability, CInt(-Math.Log10(tolerance)))

    End Function

    ' Returns ability value corresponding to peak value for likelihood function
    Friend Function GetAbilityStart(ByVal alItems As ArrayList, _
        ByVal deltaMax As Decimal, ByVal abilityMin As Decimal, ByVal abilityMax As Decimal) As Decimal

        ' Grid size. Example: min -4, max 4, step 0.1 gives 80 intervals, 81 grid points, 80
        ' sign entries and 79 turn entries.
        Dim iMaxIntervals As Integer = (abilityMax - abilityMin) / deltaMax
        Dim arrAbility(iMaxIntervals) As Decimal
        Dim arrML(iMaxIntervals) As Decimal
        Dim arrSign(iMaxIntervals - 1) As Integer
        Dim returnValue As New Decimal

        ' Calculate initial rows
        For i As Integer = 0 To iMaxIntervals
            arrAbility(i) = abilityMin + deltaMax * i
            Dim sumofLLValues As New Decimal
            For Each adItem As AdaptiveItemData In alItems
                Dim numCorrect As New Decimal
                If adItem.Correct Then
                    numCorrect = 1
                End If
                sumofLLValues += (GetLogLikelihood(arrAbility(i), numCorrect, adItem.Discrimination, _
                    adItem.Difficulty, adItem.GuessProbability))
            Next
            arrML(i) = sumofLLValues

            ' Populate with differences
            If i > 0 Then
                ' +1 where the likelihood rises to the next grid point, -1 where it falls, 0
                ' where it is flat.
                arrSign(i - 1) = Math.Sign(arrML(i) - arrML(i - 1))
            End If

        Next

        ' Check for a likelihood that never rises or never falls
        If Array.TrueForAll(arrSign, New Predicate(Of Integer)(Function(x) x <= 0)) Then
            returnValue = abilityMin
        ElseIf Array.TrueForAll(arrSign, New Predicate(Of Integer)(Function(x) x >= 0)) Then
            returnValue = abilityMax
        Else

            ' Turning points of the likelihood
            Dim arrTurn(iMaxIntervals - 2) As Integer

            For i As Integer = 0 To arrTurn.Length - 1
                ' A negative entry marks a change from rising to flat or falling, i.e. a local
                ' peak at grid point i + 1. Example: signs 1 then -1 give sign(-2) = -1.
                arrTurn(i) = Math.Sign(arrSign(i + 1) - arrSign(i))
            Next

            ' Check for no local maximum
            If Array.TrueForAll(arrTurn, New Predicate(Of Integer)(Function(x) x >= 0)) Then
                returnValue = abilityMax
            Else

                Dim pMaxList As New List(Of Decimal)
                Dim locMin As Integer = -1
                Do
                    ' The search starts at index 0 and resumes after each hit until FindIndex
                    ' returns -1.
                    locMin = Array.FindIndex(arrTurn, locMin + 1, New Predicate(Of Integer)(Function(x) x < 0))
                    If locMin <> -1 Then
                        pMaxList.Add(arrML(locMin + 1))
                    End If
                Loop While (locMin <> -1) And (locMin < arrTurn.Length)

                Dim pMaxes() As Decimal = pMaxList.ToArray

                ' Takes the highest local peak. IndexOf returns the first grid point holding
                ' that value, so ties resolve to the lower ability.
                returnValue = arrAbility(Array.IndexOf(arrML, pMaxes.Max))

            End If

        End If

        Return returnValue

    End Function

    'Returns value of interim ability
    Friend Function GetAbilityInterim(ByVal alItems As ArrayList, _
        ByVal abilityStart As Decimal, ByVal deltaMax As Decimal, ByVal iterationMax As Integer, _
        ByVal tolerance As Decimal, ByVal abilityMin As Decimal, ByVal abilityMax As Decimal, _
        ByVal abilityCenter As Decimal, ByVal abilityStep As Decimal) As Decimal

        Dim itemCount As Integer = alItems.Count
        ' The window widens by abilityStep per answered item around abilityCenter and is
        ' clipped to the overall range. Example: center -0.5, step 0.45 and 4 items give -2.3
        ' to 1.3.
        Dim mlLow As Decimal = Math.Max(abilityCenter - (abilityStep * itemCount), abilityMin)
        Dim mlHigh As Decimal = Math.Min(abilityCenter + (abilityStep * itemCount), abilityMax)
        Dim allCorrect As Boolean = True
        Dim allIncorrect As Boolean = True

        ' Checks for all correct or incorrect
        GetTrueForStatus(alItems, allCorrect, allIncorrect)

        Dim returnVal As New Decimal
        ' All-incorrect is checked first, so an empty list (both flags true) returns mlLow.
        If allIncorrect Then
            returnVal = mlLow
        ElseIf allCorrect Then
            returnVal = mlHigh
        Else
            ' Clamping into the window keeps a short response string from driving the estimate
            ' far from the center.
            returnVal = Math.Max(Math.Min(GetAbilityNR(alItems, abilityStart, deltaMax, iterationMax, tolerance, abilityMin, abilityMax), mlHigh), mlLow)
        End If

        Return returnVal

    End Function

    Friend Function GetAbilityFinal(ByVal alItems As ArrayList, _
        ByVal abilityStart As Decimal, ByVal deltaMax As Decimal, ByVal iterationMax As Integer, _
        ByVal tolerance As Decimal, ByVal abilityMin As Decimal, ByVal abilityMax As Decimal) As Decimal

        Dim allCorrect As Boolean = True
        Dim allIncorrect As Boolean = True

        ' Checks for all correct or incorrect
        GetTrueForStatus(alItems, allCorrect, allIncorrect)

        Dim returnVal As New Decimal
        If allIncorrect Then
            returnVal = abilityMin
        ElseIf allCorrect Then
            returnVal = abilityMax
        Else
            ' A start already on a bound, as GetAbilityStart returns for a monotone
            ' likelihood, is kept as is; the test uses exact equality.
            If abilityStart = abilityMin OrElse abilityStart = abilityMax Then
                'No need to perform Newton-Raphson
                returnVal = abilityStart
            Else
                'Perform Newton-Raphson
                returnVal = Math.Max(Math.Min(GetAbilityNR(alItems, abilityStart, deltaMax, iterationMax, tolerance, abilityMin, abilityMax), abilityMax), abilityMin)
            End If
        End If

        Return returnVal

    End Function

    Private Sub GetTrueForStatus(ByVal alItems As ArrayList, ByRef trueForAll As Boolean, ByRef falseForAll As Boolean)

        ' The incoming ByRef values are ignored. An empty list leaves both flags True.
        trueForAll = True
        falseForAll = True

        For Each adItem As AdaptiveItemData In alItems
            trueForAll = trueForAll And adItem.Correct
            falseForAll = falseForAll And (Not adItem.Correct)
            ' Once the responses are known to be mixed, no further item can change either
            ' flag.
            If Not trueForAll AndAlso Not falseForAll Then
                Exit For
            End If
        Next

    End Sub

#End Region

End Module
