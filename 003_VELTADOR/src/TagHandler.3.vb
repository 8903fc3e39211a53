Imports ITS.TagParsing
Imports VELTADOR.Storage

Partial Public Class TagHandler
    Implements ITagHandler

#Region " Private Members "

#End Region

    Private Function ScrambleText(textToScramble As String) As String
        ' Scrambling is skipped for cache-only passes, no-scramble regions and when the generator
        ' does not request it. The equation flags let the scrambler treat LaTeX and MathML content
        ' differently.
        If (Not mblnOnlyProcessCachables) AndAlso (Not mblnDoNotScramble) AndAlso (Not mblnInNonScrambleTag) AndAlso mobjGenerate.Scramble Then
            ' Scramble the string
            Dim objScrambleParser As New ITS.TagParsing.TagParser
            Dim objScramble As New ScrambleTagHandler
            objScramble.InLatexEquation = mblnInLatexTags
            objScramble.InMathMLEquation = mblnInMathMLTags
            objScrambleParser.TagHandler = objScramble
            objScrambleParser.ParseData = textToScramble
            objScrambleParser.Start()
            Return objScramble.ScrambledHtml
        Else
            Return textToScramble
        End If
    End Function

#Region " Characters "
    ''' <summary>
    ''' Receives the cdata information.
    ''' </summary>
    ''' <param name="strCharacters">The text.</param>
    Public Sub Characters(ByVal strCharacters As String) Implements ITS.TagParsing.ITagHandler.Characters
        ' For XML output, only item part text is kept, and it is never scrambled.
        If Me.mudtTarget = Generate.TargetType.EnumXML Then
            Select Case Me.mudtCurLoc
                Case CursorLocation.EnumItemPart
                    If Not Me.mblnCommentFlag Then
                        Me.GenerateOldItemPartStart()
                        Me.AppendToBody(strCharacters)
                        Me.mudtCurLoc = CursorLocation.EnumItemPartChars
                    End If
                Case CursorLocation.EnumItemPartChars
                    If Not Me.mblnCommentFlag Then
                        Me.AppendToBody(strCharacters)
                    End If
                Case Else
            End Select
        Else
            ' Text is scrambled before routing, so every destination below receives the scrambled
            ' form.
            If (Not mblnOnlyProcessCachables) AndAlso (Not mblnDoNotScramble) AndAlso (Not mblnInNonScrambleTag) AndAlso mobjGenerate.Scramble Then
                ' Scramble the string
                Dim objScrambleParser As New ITS.TagParsing.TagParser
                Dim objScramble As New ScrambleTagHandler
                objScramble.InLatexEquation = mblnInLatexTags
                objScramble.InMathMLEquation = mblnInMathMLTags
                objScrambleParser.TagHandler = objScramble
                objScrambleParser.ParseData = strCharacters
                objScrambleParser.Start()
                strCharacters = objScramble.ScrambledHtml
            End If
            ' Inside an MC solution, text goes to the solution buffer whatever the cursor location
            ' is.
            If Not Me.mblnMCSolution Then
                Select Case Me.mudtCurLoc
                    Case CursorLocation.EnumHead
                        If Not Me.mblnCommentFlag Then
                            Me.AppendToHead(strCharacters)
                        End If
                    Case CursorLocation.EnumAfterHead
                    Case CursorLocation.EnumBody
                        ' Text inside a multiple-choice row is not written to the body.
                        If Not Me.mblnCommentFlag AndAlso Not Me.mblnInMultipleChoiceRow Then
                            Me.AppendToBody(strCharacters)
                        End If
                    Case CursorLocation.EnumAfterBody
                    Case CursorLocation.EnumItemPart
                        If Not Me.mblnCommentFlag Then
                            ' The item part start is written on the first text only. The cursor
                            ' then moves to the chars state so it is not written again.
                            Me.GenerateOldItemPartStart()

                            ' Fix for essay download and point click.
                            If mudtCurrentItemPart <> Generate.ItemPartType.EnumEssayDownload AndAlso mudtCurrentItemPart <> Generate.ItemPartType.EnumPointClick Then
                                Me.AppendToBody(strCharacters)
                            Else
                                ' For essay download and point click parts, text is kept only when
                                ' the generator holds an item answer. A null or empty answer drops
                                ' it.
                                If Not String.IsNullOrEmpty(mobjGenerate.ItemAnswer) Then
                                    Me.AppendToBody(strCharacters)
                                End If
                            End If
                            Me.mudtCurLoc = CursorLocation.EnumItemPartChars
                        End If
                    Case CursorLocation.EnumItemPartChars
                        If Not Me.mblnCommentFlag Then
                            ' Fix for essay download and point click.
                            If mudtCurrentItemPart <> Generate.ItemPartType.EnumEssayDownload AndAlso mudtCurrentItemPart <> Generate.ItemPartType.EnumPointClick Then
                                Me.AppendToBody(strCharacters)
                            Else
                                If Not String.IsNullOrEmpty(mobjGenerate.ItemAnswer) Then
                                    Me.AppendToBody(strCharacters)
                                End If
                            End If
                        End If
                    Case CursorLocation.EnumConditionalTrue
                        If Not Me.mblnCommentFlag Then
                            Me.AppendToBody(strCharacters)
                        End If
                    ' Text in a false conditional is dropped.
                    Case CursorLocation.EnumConditionalFalse
                    Case CursorLocation.EnumLinkedToSection
                        If Not Me.mblnCommentFlag Then
                            ' Linked section text is collected separately from the body.
                            msbLinkedToSection.Append(strCharacters)
                        End If
                    Case Else
                End Select
            Else
                If Not Me.mblnCommentFlag Then
                    msbMCSolution.Append(strCharacters)
                End If
            End If
        End If
    End Sub
#End Region

#Region " End Document "
    ''' <summary>
    ''' Receives the end document event.
    ''' </summary>
    Public Sub EndDocument() Implements ITS.TagParsing.ITagHandler.EndDocument
        ' Nothing is written without a generator. Hidden input tags are appended before the
        ' options are replaced.
        If Not mobjGenerate Is Nothing Then
            ' in case they aren't inside an HTML framework tag.
            AppendToBody(mobjGenerate.GetHiddenInputTags())

            ' Randomisation runs only when it is enabled and at least one option was collected.
            If mobjGenerate.RandomOptions AndAlso malMCOptionItemParts.Count > 0 Then
                Dim intMaxNumDistractors As Integer = mobjGenerate.NumDistractors
                Dim intMaxNumAnswers As Integer = mobjGenerate.NumAnswers
                Dim intNumOptionsToSelect As Integer = mobjGenerate.NumOptionsToSelect

                ' A missing or non-positive limit means every collected option is shown and no
                ' answer and distractor split is made. Both limits are set to 0, so the split code
                ' below is skipped.
                If intMaxNumDistractors <= 0 OrElse intMaxNumAnswers <= 0 Then
                    intNumOptionsToSelect = malMCOptionItemParts.Count
                    intMaxNumDistractors = 0
                    intMaxNumAnswers = 0
                End If

                ' 3/9/2006
                ' This technique is used in order to present the options in random order
                ' but still have the rows of the matrix expand in the correct sequence.
                ' Example:
                ' <RetrieveOptions Key="Matrix1" FormName="mtx">
                ' The rows need to come out in sequence in the output to maintain consistency.
                ' save the sequence information since the generate will need to replace this.

                ' create the replacement sequence
                malMCOptionItemParts.Sort(New ItemPartDataSequenceSort())

                ' Each option gets one placeholder number from this list of its original
                ' sequences, in ascending order. A displayed option consumes the entry at its
                ' chosen position; a hidden one takes the last remaining entry, so each
                ' placeholder number is used once.
                Dim alTempReplacements As New ArrayList()
                Dim intCtr As Integer
                Dim udtItemPartInfo As ItemPartData
                For intCtr = 0 To malMCOptionItemParts.Count - 1
                    udtItemPartInfo = CType(malMCOptionItemParts(intCtr), ItemPartData)
                    alTempReplacements.Add(udtItemPartInfo.Sequence)
                Next

                ' A stored order is reused only when its length matches the number of options to
                ' select. Otherwise it is cleared and rebuilt below, so the order is saved only
                ' once, at the end.
                If mobjGenerate.RandomOptionOrder <> String.Empty Then
                    Dim aOrder() As String = mobjGenerate.RandomOptionOrder.Split(",".ToCharArray())

                    ' make sure the number of random option values match the number of option to be selected.
                    ' this will occur if the current key does not match the random option key.
                    If aOrder.Length = intNumOptionsToSelect Then
                        ' go through the option list
                        For intCtr = 0 To malMCOptionItemParts.Count - 1
                            ' is there a matching random number?
                            udtItemPartInfo = CType(malMCOptionItemParts(intCtr), ItemPartData)
                            ' IndexOf gives -1 for a sequence absent from the stored order, so 0
                            ' here means the option is not shown. With order "3,1,2", sequence 3
                            ' gets position 1 and placeholder 1.
                            Dim intRetVal As Integer = Array.IndexOf(aOrder, udtItemPartInfo.Sequence.ToString()) + 1
                            udtItemPartInfo.NewSequence = intRetVal
                            If intRetVal > 0 Then
                                udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(intRetVal - 1))
                            Else
                                ' find the replacement.
                                udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(alTempReplacements.Count - 1))

                                ' remove this from the list.
                                alTempReplacements.RemoveAt(alTempReplacements.Count - 1)
                            End If
                            malMCOptionItemParts(intCtr) = udtItemPartInfo
                        Next
                    Else
                        ' throw out the old random option list so a new one can be rebuilt.
                        ' this is done so that all changes can be committed only once at the end of the process.
                        mobjGenerate.RandomOptionOrder = String.Empty
                    End If
                End If

                ' reset the flag.
                mblnInPossibleRandomOption = False

                ' is there a random option order?
                If mobjGenerate.RandomOptionOrder = String.Empty Then
                    ' create a new one. 
                    Dim aOrder(intNumOptionsToSelect - 1) As String
                    ' This stays Nothing unless both limits are positive, which is the same
                    ' condition that guards its use below.
                    Dim alCurValues As ArrayList = Nothing

                    ' does the random option determined by key contain all positions?
                    If intMaxNumAnswers > 0 AndAlso intMaxNumDistractors > 0 Then
                        Dim alAnswerOption As New ArrayList()

                        ' get the answer list for this random option.
                        Dim aAnswers() As String = mobjGenerate.CurrentKey.Split(";".ToCharArray())
                        alCurValues = New ArrayList()
                        Dim sVal As String
                        For Each sVal In aAnswers
                            ' break into the position list.
                            Dim aPositions() As String = sVal.Split(",".ToCharArray())
                            Dim intCtr2 As Integer = 0
                            For intCtr2 = 0 To aPositions.Length - 1
                                Dim iVal As Integer = Convert.ToInt32(aPositions(intCtr2))
                                If Not alAnswerOption.Contains(iVal) Then
                                    alAnswerOption.Add(iVal)
                                    If malAvailableSequences.Contains(iVal) Then
                                        malAvailableSequences.Remove(iVal)
                                    End If
                                End If
                            Next
                        Next
                        If intMaxNumAnswers > alAnswerOption.Count Then intMaxNumAnswers = alAnswerOption.Count

                        ' When more options must be shown than the two limits allow, the limits
                        ' are raised one slot at a time. With 3 distractors and 1 answer, each
                        ' extra slot goes to distractors with chance 0.75. It always goes to
                        ' distractors once the answer limit equals the distinct answer count.
                        If intNumOptionsToSelect > (intMaxNumDistractors + intMaxNumAnswers) Then
                            ' get the percentage of distractor items.
                            Dim dblDistractorPercent As Double = Convert.ToDouble(intMaxNumDistractors) / Convert.ToDouble(intMaxNumDistractors + intMaxNumAnswers)

                            'first add any missing options to the other column.
                            While intNumOptionsToSelect > (intMaxNumDistractors + intMaxNumAnswers)
                                ' check for a random number to keep it more random.
                                If intMaxNumAnswers = alAnswerOption.Count OrElse VELTADORUtility.rndGen.NextDouble() < dblDistractorPercent Then
                                    intMaxNumDistractors += 1
                                Else
                                    intMaxNumAnswers += 1
                                End If
                            End While
                        End If

                        ' randomly remove elements from the unselected list of items until the remaining number
                        ' is equal to the max options for that column.
                        While malAvailableSequences.Count > intMaxNumDistractors
                            ' Distractors are dropped at random until only the distractor limit
                            ' remains.
                            Dim intNewIdx As Integer = VELTADORUtility.rndGen.Next(0, malAvailableSequences.Count)
                            malAvailableSequences.RemoveAt(intNewIdx)
                        End While

                        ' get the random answers.
                        Dim objCtr2 As Integer
                        ' Answers are drawn without repeats and added back to the available list
                        ' so they are shown. They are also recorded as strings, which is how the
                        ' order entries are compared later.
                        For objCtr2 = 1 To intMaxNumAnswers
                            Dim intIdx As Integer = VELTADORUtility.rndGen.Next(0, alAnswerOption.Count)
                            Dim intNewItem As Integer = Convert.ToInt32(alAnswerOption(intIdx))
                            alAnswerOption.RemoveAt(intIdx)

                            ' add the answer to the available sequence.
                            malAvailableSequences.Add(intNewItem)

                            ' add this to the result
                            alCurValues.Add(intNewItem.ToString())
                        Next
                    End If

                    ' get the list of possible sequences for selection.
                    Dim alSequenceList As New ArrayList()
                    ' Display positions run from 1 to the number of options to select.
                    For intCtr = 1 To intNumOptionsToSelect
                        alSequenceList.Add(intCtr)
                    Next

                    ' loop through the options to see which ones are forced to keep order.
                    For intCtr = 0 To malMCOptionItemParts.Count - 1
                        udtItemPartInfo = CType(malMCOptionItemParts(intCtr), ItemPartData)
                        ' Fixed-order options are placed before any random ones so they keep their
                        ' own slot. BinarySearch relies on alTempReplacements being sorted, and
                        ' both lists lose the same index so they stay aligned.
                        If udtItemPartInfo.NoRandom Then
                            ' is it in the replacement sequence list
                            Dim intIdx As Integer = alTempReplacements.BinarySearch(udtItemPartInfo.Sequence)
                            If intIdx >= 0 AndAlso intIdx < alSequenceList.Count Then
                                ' found.
                                ' new sequence number.
                                udtItemPartInfo.NewSequence = Convert.ToInt32(alSequenceList(intIdx))

                                ' remove this from the available list.
                                alSequenceList.RemoveAt(intIdx)

                                ' what should it be replaced with
                                udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(intIdx))

                                ' remove this from the list.
                                alTempReplacements.RemoveAt(intIdx)

                                ' update the random option.
                                aOrder(udtItemPartInfo.NewSequence - 1) = udtItemPartInfo.Sequence.ToString()
                            ElseIf intIdx >= 0 Then
                                ' No display slot is left, so this option is hidden and consumes the last placeholder.
                                udtItemPartInfo.NewSequence = 0
                                udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(alTempReplacements.Count - 1))
                                alTempReplacements.RemoveAt(alTempReplacements.Count - 1)
                            End If

                            ' update the info in the option item list.
                            malMCOptionItemParts(intCtr) = udtItemPartInfo
                        End If
                    Next

                    ' loop through the options to see which ones are random.
                    For intCtr = 0 To malMCOptionItemParts.Count - 1
                        udtItemPartInfo = CType(malMCOptionItemParts(intCtr), ItemPartData)
                        ' Only options still in the available list can get a display position.
                        If Not udtItemPartInfo.NoRandom Then
                            ' is the sequence in the selection list
                            If malAvailableSequences.Contains(udtItemPartInfo.Sequence) Then
                                ' there is room.
                                If alSequenceList.Count > 0 Then
                                    ' randomly select a space.
                                    Dim intIdx As Integer = VELTADORUtility.rndGen.Next(0, alSequenceList.Count)

                                    ' new sequence number.
                                    udtItemPartInfo.NewSequence = Convert.ToInt32(alSequenceList(intIdx))

                                    ' remove this from the available list.
                                    alSequenceList.RemoveAt(intIdx)

                                    ' what should it be replaced with
                                    udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(intIdx))

                                    ' replace when done.
                                    alTempReplacements.RemoveAt(intIdx)
                                Else
                                    ' there is no more room
                                    udtItemPartInfo.NewSequence = 0
                                    ' No display slot is left, so this option is hidden. It still
                                    ' consumes the last placeholder so that placeholder is removed
                                    ' from the body.
                                    udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(alTempReplacements.Count - 1))
                                    ' replace when done.
                                    alTempReplacements.RemoveAt(alTempReplacements.Count - 1)
                                End If
                            Else
                                ' no more room.
                                udtItemPartInfo.NewSequence = 0
                                udtItemPartInfo.ReplaceSequence = Convert.ToInt32(alTempReplacements(alTempReplacements.Count - 1))
                                ' replace when done.
                                alTempReplacements.RemoveAt(alTempReplacements.Count - 1)
                            End If

                            ' update the info in the option item list.
                            malMCOptionItemParts(intCtr) = udtItemPartInfo

                            ' set the new random option value.
                            If udtItemPartInfo.NewSequence > 0 Then
                                ' The order slot records which original option is shown at this
                                ' position.
                                aOrder(udtItemPartInfo.NewSequence - 1) = udtItemPartInfo.Sequence.ToString()
                            End If
                        End If
                    Next

                    ' The distractor order is the final order with the chosen answers taken out,
                    ' in display order. With order "4,2,5,1" and answer "2" it becomes "4,5,1".
                    ' aTemp is sized to the distractor limit, so the non-answer entries must fill
                    ' it exactly.
                    If intMaxNumAnswers > 0 AndAlso intMaxNumDistractors > 0 Then
                        ' 18-Oct-2010
                        ' Ensure the key answers are not assigned to the distractor code
                        Dim intCtr2 As Integer = 0
                        Dim aTemp As String() = New String(intMaxNumDistractors - 1) {}
                        For ctr = 0 To aOrder.Length - 1
                            If Not alCurValues.Contains(aOrder(ctr)) Then
                                aTemp(intCtr2) = aOrder(ctr)
                                intCtr2 += 1
                            End If
                        Next

                        ' set the new random distractor order.
                        mobjGenerate.RandomDistractorOrder = String.Join(",", aTemp)
                    End If

                    ' set the new random option order.
                    mobjGenerate.RandomOptionOrder = String.Join(",", aOrder)

                    ' create a new key from this random option sequence.
                    mobjGenerate.CreateRandomOptionKey()
                Else
                    ' The stored order was kept, so its key is made current instead of a new one
                    ' being built.
                    mobjGenerate.SetRandomOptionKeyAsCurrent()
                End If

                ' sort the options.
                malMCOptionItemParts.Sort(New ItemPartDataNewSequenceSort())

                ' replace in the item body
                For intCtr = 0 To malMCOptionItemParts.Count - 1
                    udtItemPartInfo = CType(malMCOptionItemParts(intCtr), ItemPartData)

                    ' The option is written into its placeholder. The placeholder is %MCOPTSEQ-n%,
                    ' where n is the replacement sequence, not the display position. Hidden
                    ' options have their placeholder replaced with nothing.
                    If udtItemPartInfo.NewSequence > 0 Then
                        ' create the replacement info.
                        udtItemPartInfo.ParamList.Item("SEQ") = udtItemPartInfo.NewSequence.ToString()
                        udtItemPartInfo.ParamList.Item("ORIGINALSEQ") = udtItemPartInfo.Sequence.ToString()

                        Dim sb As New Text.StringBuilder()
                        sb.Append(mobjGenerate.ItemPart(udtItemPartInfo.CurrentItemPart, udtItemPartInfo.ParamList))
                        sb.Append(udtItemPartInfo.Contents)
                        If udtItemPartInfo.Solution.Length > 0 Then
                            ' The solution counter advances only for options that have solution
                            ' text.
                            mlngSolutionCount += 1
                            sb.Append(mobjGenerate.Solution(mlngSolutionCount, udtItemPartInfo.CorrectSolution))
                            'the solution code tag resets to the right order because the answer generate part is removed.
                            mobjGenerate.AddMCSolutionText(udtItemPartInfo.Solution.ToString())
                        End If
                        sb.Append(mobjGenerate.ClosingTag(Generate.ClosingTagType.EnumItemPartTag))

                        ' replace in the body
                        mobjItemBody.Replace(String.Concat("%MCOPTSEQ-", udtItemPartInfo.ReplaceSequence.ToString(), "%"), sb.ToString())
                    Else
                        ' remove from the body
                        mobjItemBody.Replace(String.Concat("%MCOPTSEQ-", udtItemPartInfo.ReplaceSequence.ToString(), "%"), String.Empty)
                    End If
                Next
            End If

        End If
    End Sub
#End Region

End Class
