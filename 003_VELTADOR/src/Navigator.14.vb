Imports System.Xml
Imports System.Text
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports ITS.Scripting
Imports VELTADOR.Storage.VELTADORUtility
Imports Newtonsoft.Json
Imports ITS.FACETS

Partial Public Class Navigator

#Region " Public Methods "

    ''' <summary>
    ''' Applies one posted navigation request to the result XML and to the page and item objects,
    ''' then returns True; every failure is raised as an exception rather than returned as False.
    ''' The optional flags change how it behaves: an intermediate save skips the server-time check,
    ''' a mark-correct flag can call SetCorrectAnswer, a language swap stops the visit from
    ''' counting, a timeout charges all remaining time, and setItemsReadOnly cascades a read-only
    ''' flag onto the page.
    ''' </summary>
    Public Function UpdateResult(Optional ByVal blnIntermediateSave As Boolean = False, Optional ByVal blnMarkCorrect As Boolean = False, Optional ByVal blnLanguageSwap As Boolean = False, Optional ByVal blnIsTimeoutCommand As Boolean = False, Optional ByVal setItemsReadOnly As Boolean = False) As Boolean

        Dim blnHasSurveyAnswers As Boolean
        Dim objPage As Page = Nothing
        Dim objItem As Item = Nothing

        Dim objCurrentXMLElement As XmlElement = Nothing
        ' Created only when the first survey item is processed, so a page with no survey items
        ' never calls SaveSurvey.
        Dim objSurveyXML As StringBuilder = Nothing
        Dim strUpdatedItems As String
        ' Stays False unless the item path computes it. On the review path it is never computed,
        ' so that path always runs its timing block.
        Dim blnReadOnlyOrComplete As Boolean = False

        Dim blnIsSurveyOnly As Boolean = False
        Dim blnIsCompleted As Boolean = False
        Dim lngTimeSpent As Integer
        Dim lngServerTime As Integer
        Dim i As Integer
        Dim n As Integer
        ' Reused: first as the item's index on the page, then inside the list case as the number
        ' of answers the request says are required. objItem is already fetched by then, so
        ' overwriting the index does no harm.
        Dim a As Integer
        Dim p As Integer
        Dim lngTimeToAdd As Integer
        Dim lngCurrentTimeToAdd As Integer
        Dim aryItems() As String = Nothing
        Dim aryAnswers() As String = Nothing
        Dim blnIsItemComplete As Boolean
        Dim blnOverrideIsComplete As Boolean
        Dim strAnswer As String = Nothing
        Dim blnIsEssayRequested As Boolean = False
        ' In a DOMC submit only the item named by DomcItem is processed, its answer goes through
        ' SaveDomcAnswer, visits are not counted as full visits, and page actions are skipped.
        Dim blnIsDomcSubmit As Boolean = Not String.IsNullOrEmpty(mobjRequest.DomcItem)
        ' -1 is a sentinel. If the request's factor also converts to -1, the stored
        ' mdblModifiedTimeFactor is reused, so an absent factor keeps the previous scaling.
        Dim dblModifiedTimeFactor As Double = -1
        Dim toggleTiming As Integer = -1
        Dim blnIsTimed As Boolean

        ' When updates are ignored, none of the request is applied, but SaveFormativeItemAnswers
        ' still runs and True is still returned.
        If Not mblnIgnoreUpdateResult Then

            InternalLoad()

            objCurrentXMLElement = mobjResultXml.DocumentElement
            strUpdatedItems = mobjRequest.CurrentItems

            ' An empty item list is accepted only on the start request. Every later navigation
            ' must name the items it posts.
            If Not IsStart() AndAlso String.IsNullOrEmpty(strUpdatedItems) Then
                Throw New Exception("Invalid request data!")
            End If

            UpdateVariables()

            ' The offset is written only when the request carries one, so a request without it
            ' keeps the previously stored "UTCO".
            Dim utcOffset As Integer? = mobjRequest.UTCOffset
            If utcOffset.HasValue Then
                SetAttributeValue(objCurrentXMLElement, "UTCO", utcOffset.ToString())
            End If

            ' A factor of zero or less leaves "ZF" untouched. A factor of exactly 1 removes it,
            ' because GetAttribute returns an empty string rather than Nothing for a missing
            ' attribute, and RemoveAttribute on an absent attribute does nothing. Any other
            ' positive value is stored as text.
            If mobjRequest.ZoomFactor > 0 Then
                If mobjRequest.ZoomFactor = 1 AndAlso objCurrentXMLElement.GetAttribute("ZF") IsNot Nothing Then
                    objCurrentXMLElement.RemoveAttribute("ZF")
                Else
                    SetAttributeValue(objCurrentXMLElement, "ZF", mobjRequest.ZoomFactor.ToString())
                End If
            End If

            ' Nothing means the request did not change the style. An empty string or "Default" in
            ' any letter case clears both the attribute and mstrUIStyle. Any other name is stored.
            If mobjRequest.UIStyle IsNot Nothing Then
                mstrUIStyle = mobjRequest.UIStyle
                If mstrUIStyle.Length = 0 OrElse String.Compare(mstrUIStyle, "Default", StringComparison.OrdinalIgnoreCase) = 0 Then
                    objCurrentXMLElement.RemoveAttribute("UIS")
                    mstrUIStyle = ""
                Else
                    SetAttributeValue(objCurrentXMLElement, "UIS", mstrUIStyle)
                End If
            End If

            dblModifiedTimeFactor = Convert.ToDouble(mobjRequest.TimeFactor)

            If dblModifiedTimeFactor = -1 Then dblModifiedTimeFactor = mdblModifiedTimeFactor

            ' A missing "IsReview" attribute defaults to "False", so ordinary item pages take this
            ' branch. Convert.ToBoolean throws if the attribute holds text other than a boolean
            ' literal.
            If Not Convert.ToBoolean(GetAttributeValue(objCurrentXMLElement, "IsReview", "False")) Then

                '/////////////////////////////////////////////////////
                '// Verify the last item visited relative to the request

                aryItems = strUpdatedItems.Split(",".ToCharArray)

                ' i is the last index of the split list. For "A,B,C", i = 2, so the item loop
                ' below runs n = 1 to 3 and reads aryItems(n - 1).
                i = aryItems.GetUpperBound(0)

                If i >= 0 Then
                    ' The page is resolved from the posted IDs and recorded in history before any
                    ' navigation. If that page does not report holding the first ID, GoToItem
                    ' moves there and the page is resolved again, so later updates land on the
                    ' item the client actually showed.
                    objPage = Me(aryItems)
                    objPage.AddToHistory()

                    If aryItems(0).Trim.Length <> 0 AndAlso Not objPage(aryItems(0)) Then
                        GoToItem(aryItems(0))

                        objPage = Me(aryItems)
                    End If
                ElseIf Not IsStart() Then
                    Throw New Exception("Invalid request data!")
                End If


                '/////////////////////////////////////////////////////

                Dim blnHasEssayItem As Boolean = False

                ' A survey item sets survey-only. The first question item (object type 4 or 30)
                ' clears it, records whether it is an Essay or AudioCapture, and ends the scan.
                ' Items of other kinds change nothing, so the page counts as survey-only only when
                ' a survey item comes before any question.
                For Each objItem In CurrentPage.Items
                    If objItem.IsSurveyItem Then
                        blnIsSurveyOnly = True
                    ElseIf (objItem.ObjectType = 4 OrElse objItem.ObjectType = 30) Then
                        blnHasEssayItem = (objItem.ItemType.Equals("Essay", StringComparison.OrdinalIgnoreCase) OrElse objItem.ItemType.Equals("AudioCapture", StringComparison.OrdinalIgnoreCase))
                        blnIsSurveyOnly = False
                        Exit For
                    End If
                Next

                ' Rationale time is added to the page before the read-only test, so it is recorded
                ' even on read-only pages.
                lngCurrentTimeToAdd = mobjRequest.RationaleTimeSpent
                If lngCurrentTimeToAdd > 0 Then objPage.IncrementRationaleTimeSpent(lngCurrentTimeToAdd)

                If Not blnIsSurveyOnly Then
                    ' The page is editable only if all of these hold: a background save is being
                    ' resolved or this is not the start request; the mode is not read-only review;
                    ' and either the test is not complete or its restart instruction allows
                    ' changes. LeaveCompleteAndSetReadOnly locks a completed test.
                    ' CompleteReadOnlyExceptEssaysAndAudioCapture leaves it open only when
                    ' ReviewToCaller is off and the page holds an essay or audio item. CommentMode
                    ' always forces this flag to True.
                    blnReadOnlyOrComplete = Not (
                        (mblnResolvingBackgroundSave OrElse Not IsStart()) AndAlso
                        (TestMode <> EnumTestMode.etmReadOnlyReview) AndAlso
                        (Not IsComplete() OrElse
                            (RestartInstruction <> EnumRestartInstruction.LeaveCompleteAndSetReadOnly AndAlso
                            (RestartInstruction <> EnumRestartInstruction.CompleteReadOnlyExceptEssaysAndAudioCapture OrElse Not ReviewToCaller AndAlso blnHasEssayItem)))
                        ) OrElse CommentMode
                Else
                    ' Survey-only pages are never treated as read-only or complete.
                    blnReadOnlyOrComplete = False
                End If

                blnIsTimed = IsTimed

                ' Because CommentMode makes the flag True but is negated here, comment-mode pages
                ' still record time and exhibits even though their answers are not processed.
                If Not (blnReadOnlyOrComplete AndAlso Not CommentMode) Then

                    'Update some page values
                    CurrentPage.ExhibitList = mobjRequest.ExhibitList
                    CurrentPage.ExhibitsSeen = mobjRequest.ExhibitsSeen

                    ' -1 is the "no change" value for both time adjustments. Any other value,
                    ' including 0, is passed on.
                    lngTimeToAdd = mobjRequest.TimeToAdd
                    If lngTimeToAdd <> -1 Then AddTime(lngTimeToAdd)

                    lngTimeToAdd = mobjRequest.CurrentTimeToAdd
                    If lngTimeToAdd <> -1 Then AddToCurrentTime(lngTimeToAdd)

                    ' A negative value leaves "TimingEnabled" as it was. Zero or more is written
                    ' to the root element as posted.
                    toggleTiming = mobjRequest.ToggleTiming

                    If toggleTiming >= 0 Then
                        SetAttributeValue(ResultXml.DocumentElement, "TimingEnabled", toggleTiming.ToString())
                    End If

                    ' The remaining time is read before this request's time is deducted. On a
                    ' timeout command the time spent is set to everything that was left, so the
                    ' item uses up its whole allowance.
                    Dim timeRemaining As Integer = GetTimeRemaining(CurrentPage.XMLResultElement, -1)
                    If Not blnIsTimeoutCommand Then
                        lngTimeSpent = mobjRequest.TimeSpentOnObject
                    Else
                        lngTimeSpent = timeRemaining
                    End If


                    'When total time is spent the item is done
                    If (Me.TestOverrides And &H20000000) <> 0 Then
                        ' This runs only when override bit &H20000000 is set. The item counts as
                        ' completed on a background-save resolve after the start, or on a timed
                        ' page where the time spent reaches the remaining time. For example, 6000
                        ' ms spent against 5000 ms remaining completes it. Completed items are
                        ' then saved with an empty answer.
                        If (mblnResolvingBackgroundSave AndAlso Not Me.IsStart()) OrElse (blnIsTimed AndAlso lngTimeSpent >= timeRemaining) Then
                            blnIsCompleted = True
                        End If
                    End If

                    ' The check comes after the completion test, but before any time is charged to
                    ' the page.
                    If lngTimeSpent < 0 Then
                        Throw New Exception("Invalid time spent (" & lngTimeSpent.ToString & ")!")
                    End If

                    If Not blnIntermediateSave Then
                        lngServerTime = mobjRequest.ServerTime
                        ' Only full saves compare against the server's measured interval. A client
                        ' time larger than the server time is logged and not rejected, so the save
                        ' still goes ahead.
                        If lngServerTime > 0 AndAlso lngServerTime < lngTimeSpent Then
                            Utility.LogError(ProgramID, 9999, "Time between navigations was less than the recorded time spent on the item", String.Format("Time between navigations of ""{0}"" was less than the recored time spent of  ""{1}"".", lngServerTime, lngTimeSpent))
                        End If
                    End If

                    ' Answer-lock pages send their time through UpdateAnswerLockSettings and are
                    ' not counted as visits. Otherwise CountTimeSpent = 0 charges the whole time
                    ' to the page, and any other value takes per-item times from the request. A
                    ' language swap or a DOMC submit passes False as the second argument.
                    If Not objPage.IsAnswerLock Then
                        If mobjRequest.CountTimeSpent = 0 Then
                            objPage.IncrementVisit(lngTimeSpent, Not blnLanguageSwap AndAlso Not blnIsDomcSubmit)
                        Else
                            objPage.IncrementIndividualItemVisit(mobjRequest, Not blnLanguageSwap AndAlso Not blnIsDomcSubmit)
                        End If
                    Else
                        objPage.UpdateAnswerLockSettings(lngTimeSpent, mobjRequest)
                    End If

                    ' Milliseconds become whole seconds by integer division, so 12,345 ms gives
                    ' 12. The question counter is updated only on pages that contain questions.
                    mlngSecondsTest = lngTimeSpent \ 1000
                    If objPage.ContainsQuestions Then mlngSecondsQuestion = lngTimeSpent \ 1000

                    SaveTestAnnotation(mobjRequest.Annotations)

                    'Update the time remaining
                    If blnIsTimed Then
                        ' The "tmp" prefix passed here is removed later by
                        ' RemoveReadOnlyPrefix("tmp"), which runs under the same condition, so the
                        ' two must stay paired.
                        UpdateTimeRemaining(objPage.XMLResultElement, lngTimeSpent, mobjRequest.TimeoutAction, "tmp")
                    End If

                    'Set the scaling factor
                    ApplyTimeFactor(dblModifiedTimeFactor)
                End If

                '/////////////////////////////////////////////////////
                Dim blnMark As Boolean = mobjRequest.MarkPage
                ' A positive irregularity ID turns on response-pattern tracking. The
                ' "Irregularities" element is created under the root on first use, and a non-null
                ' element is what enables the check inside the item loop.
                Dim shtIrregularityID As Short = Me.IrregularityID
                Dim objIrregularities As XmlElement = Nothing

                If shtIrregularityID > 0 Then
                    objIrregularities = CType(Me.ResultXml.DocumentElement.SelectSingleNode("Irregularities"), XmlElement)

                    If objIrregularities Is Nothing Then
                        objIrregularities = ResultXml.CreateElement("Irregularities")
                        Me.ResultXml.DocumentElement.AppendChild(objIrregularities)
                    End If
                End If

                If setItemsReadOnly Then
                    ' This is applied whatever the read-only state, before any item is processed.
                    SetCascadingAttribute(objPage.XMLResultElement, "ronly", "True")
                End If

                '/////////////////////////////////////////////////////

                For n = 1 To i + 1
                    ' The request's item indexers are 1-based while aryItems is 0-based. An ID
                    ' that the page does not know gives an index of 0 or less, and that item is
                    ' skipped.
                    a = objPage.ItemIndex(aryItems(n - 1))

                    If a > 0 Then

                        objItem = CType(objPage.Items(a), Item)

                        ' During a DOMC submit only the item whose ID matches DomcItem exactly,
                        ' including letter case, is touched.
                        If Not blnIsDomcSubmit OrElse objItem.ItemID.Equals(mobjRequest.DomcItem, StringComparison.Ordinal) Then
                            With objItem

                                ' Viewed-question storage covers only question items that are
                                ' neither survey nor tutorial items, and it happens even when the
                                ' page is read-only.
                                If Not (objItem.IsSurveyItem OrElse objItem.IsTutorialItem) Then
                                    If objItem.ObjectType = 4 OrElse objItem.ObjectType = 30 Then 'question only
                                        If Me.SaveResultQuestionView Then
                                            mobjStorage.SaveViewedQuestion(Me.ResultID, Me.UserID, objItem.ItemID, objItem.VisitTime)
                                        End If
                                    End If
                                End If

                                ' Marking the whole page overrides the per-item mark. Marks,
                                ' comment flags, ItemData and survey answers are written even on
                                ' read-only pages.
                                If blnMark Then
                                    .IsMarked = True
                                Else
                                    .IsMarked = mobjRequest.ItemMark(n)
                                End If

                                .IsMarkedForComment = mobjRequest.ItemMarkForComment(n)

                                .ItemData = mobjRequest.ItemData(n, .ItemType)
                                .QSurveyAnswers = mobjRequest.QSurveyAnswers(n)

                                'if this is a domc submit of diagnostic item
                                If Not blnReadOnlyOrComplete Then
                                    If Not blnIsDomcSubmit Then
                                        blnIsEssayRequested = False

                                        ' Outside a DOMC submit, DOMC items skip the answer
                                        ' section entirely, so a normal navigation never
                                        ' overwrites their stored answer.
                                        If Not .Domc() Then
                                            ' Both flags are reset for each item, so a value set
                                            ' by a previous item cannot carry over.
                                            blnIsItemComplete = False
                                            blnOverrideIsComplete = False

                                            Select Case .ItemType.ToUpperInvariant
                                                ' List types store strike-outs and split the answer
                                                ' with empty entries removed, so p is simply the
                                                ' number of selections.
                                                Case "MULTIPLECHOICE", "PASSAGESELECT", "PASSAGEHIGHLIGHT", "MATCHING", "INSERTSENTENCE", "POINTCLICK", "INTERLINEAR", "WORDSELECT", "GRIDDEDRESPONSE", "SEQUENCING" 'lists
                                                    .StrikeoutList = mobjRequest.ItemStrikeouts(n, .ItemType)
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)
                                                    aryAnswers = strAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                                    a = mobjRequest(n)

                                                    ' With a required count a above 1, or for Matching,
                                                    ' completion needs at least a selections, and at
                                                    ' least one when a is 0. With a = 3, "B,D" is
                                                    ' incomplete and "B,D,A" is complete. In other cases
                                                    ' any non-empty answer is complete.
                                                    If a > 1 OrElse .ItemType.Equals("Matching", StringComparison.OrdinalIgnoreCase) Then
                                                        p = 0
                                                        For k As Integer = 0 To aryAnswers.GetUpperBound(0)
                                                            If aryAnswers(k).Length <> 0 Then p += 1
                                                        Next

                                                        blnIsItemComplete = (p >= a AndAlso (a > 0 OrElse p > 0))
                                                    Else
                                                        blnIsItemComplete = (strAnswer.Length <> 0)
                                                    End If

                                                    If .ItemType.Equals("PASSAGEHIGHLIGHT", StringComparison.OrdinalIgnoreCase) Then
                                                        .PassageHighlight = mobjRequest.PassageHighlight(n)
                                                    End If

                                                Case "OPTIONSELECT", "MATRIX"
                                                    blnIsItemComplete = True
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)
                                                    aryAnswers = strAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                                    For k As Integer = 0 To aryAnswers.GetUpperBound(0)
                                                        If aryAnswers(k).Length = 0 Then
                                                            blnIsItemComplete = False
                                                            Exit For
                                                        End If
                                                    Next

                                                ' These interactive types report their own
                                                ' completion, which is taken directly from the
                                                ' request.
                                                Case "HOTAREA", "DRAGDROP", "BUILDLIST", "ACTIVESCREEN", "PROGRAMMING", "ACTIVEAREA"
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)
                                                    aryAnswers = strAnswer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                                    blnIsItemComplete = mobjRequest.ItemComplete(n, .ItemType)

                                                Case "COMMENT", "INPUTNUMBER", "INPUTTEXT", "SHORTANSWER"
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)

                                                    If strAnswer.Length <> 0 Then
                                                        blnIsItemComplete = True
                                                    Else
                                                        blnIsItemComplete = False
                                                    End If

                                                Case "AUDIOCAPTURE"
                                                    ' The flag starts at 3. For check codes 1, 2 or 5
                                                    ' storage is asked with False, and for 10 with True.
                                                    ' A failed check stores the request's code in the
                                                    ' flag, but the item is still marked complete either
                                                    ' way.
                                                    mintAudioCaptureRequiredFlagTriggered = 3
                                                    Select Case (mobjRequest.CheckAudioCapture)
                                                        Case 1, 2, 5
                                                            If Not mobjStorage.CheckAudioCapture(mlngResultID, .ItemID, False) Then
                                                                mintAudioCaptureRequiredFlagTriggered = mobjRequest.CheckAudioCapture
                                                            End If
                                                        Case 10
                                                            If Not mobjStorage.CheckAudioCapture(mlngResultID, .ItemID, True) Then
                                                                mintAudioCaptureRequiredFlagTriggered = mobjRequest.CheckAudioCapture
                                                            End If
                                                    End Select
                                                    blnIsItemComplete = True 'self complete

                                                Case "LAB" 'self complete
                                                    ' A lab sets its own IsMarkedComplete. The override
                                                    ' keeps IsComplete at its stored value.
                                                    .IsMarkedComplete = mobjRequest.ItemComplete(n, .ItemType)
                                                    blnOverrideIsComplete = True

                                                Case "ESSAY"
                                                    ' When the essay is posted as a file, completeness
                                                    ' is not taken from the answer length here. The
                                                    ' answer text is later read as a "1" or "0"
                                                    ' completion flag, and SetAnswer is skipped.
                                                    blnIsEssayRequested = mobjRequest.EssayIsFile(n)

                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)

                                                    If Not blnIsEssayRequested Then
                                                        If strAnswer.Length <> 0 Then
                                                            blnIsItemComplete = True
                                                        Else
                                                            blnIsItemComplete = False
                                                        End If
                                                    End If

                                                    ' SelectSingleNode returns the first alias in
                                                    ' document order whose key is either "*" or this
                                                    ' item's ID, so the order of aliases decides which
                                                    ' name is used.
                                                    Dim objAlias As XmlElement = CType(Me.ResultXml.SelectSingleNode("Result/Aliases/Alias[@Type='EssayName' and (@Key='*' or @Key='" & objItem.ItemID & "')]"), XmlElement)

                                                    If Not objAlias Is Nothing Then
                                                        objItem.ItemEssayID = GetAttributeValue(objAlias, "Value", "")
                                                    End If

                                                Case "ESSAYSELECT" 'self complete
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)

                                                    If strAnswer.Length <> 0 Then
                                                        blnIsItemComplete = True
                                                    Else
                                                        blnIsItemComplete = False
                                                    End If
                                                    ' For EssaySelect the essay ID comes from the chosen
                                                    ' option value, not from an alias.
                                                    objItem.ItemEssayID = mobjRequest.OptionValue(n)

                                                Case "LIVEAPPLICATION"
                                                    'what if object is live application
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)
                                                    blnIsItemComplete = mobjRequest.ItemComplete(n, .ItemType)
                                                    ' end of what if

                                                Case "EXTERNAL"
                                                    ' what if object is external object
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)

                                                    If strAnswer.Length <> 0 Then
                                                        blnIsItemComplete = True
                                                    Else
                                                        blnIsItemComplete = False
                                                    End If
                                                    ' end of what if
                                                Case "CUSTOMITEM", "CUSTOMREVIEW"
                                                    ' Custom items post a JSON list of per-item scores.
                                                    ' One trailing semicolon is trimmed before parsing.
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)


                                                    ''handling semicolon at end of the string
                                                    If strAnswer.EndsWith(";") Then strAnswer = strAnswer.Substring(0, strAnswer.Length - 1)

                                                    ' A null deserialization result is treated as an
                                                    ' empty list. Each entry is matched by exact Name
                                                    ' against the "Props/Item" nodes with a linear scan.
                                                    Dim lstCustomScores As List(Of CustomScores) = JsonConvert.DeserializeObject(Of List(Of CustomScores))(strAnswer)
                                                    Dim itemNode As XmlElement
                                                    For Each customScore As CustomScores In If(lstCustomScores, New List(Of CustomScores))
                                                        itemNode = Nothing
                                                        For Each candidateNode As XmlElement In ResultXml.DocumentElement.SelectNodes("Props/Item")
                                                            If String.Equals(candidateNode.GetAttribute("Name"), customScore.ItemName, StringComparison.Ordinal) Then
                                                                itemNode = candidateNode
                                                                Exit For
                                                            End If
                                                        Next
                                                        If itemNode IsNot Nothing Then
                                                            Dim questionItem As Item = GetItem(itemNode)
                                                            questionItem.Answer = customScore.Answer
                                                            questionItem.IsComplete = customScore.Complete
                                                            questionItem.Score = customScore.Score
                                                            ' Correctness is derived from the cut score: a score
                                                            ' of 7 against a cut of 7 is correct, and 6 is not.
                                                            questionItem.IsCorrect = (questionItem.Score >= questionItem.CutScore)
                                                        Else
                                                            ' An unknown name aborts the whole update, and items
                                                            ' already changed in this call are not reverted
                                                            ' here.
                                                            Throw New Exception(String.Format("Item ""{0}"" not found in the result, but was passed down as delivered.", customScore.ItemName))
                                                        End If
                                                    Next
                                                    ' The container's own IsComplete is left alone, and
                                                    ' SetAnswer is skipped for these types further down.
                                                    blnOverrideIsComplete = True
                                                Case "INPUTFRACTION"
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)
                                                    ' A fraction is complete only when splitting on "&"
                                                    ' gives at least two parts and the first two are
                                                    ' non-empty. "3&4" is complete, while "3&" and "3"
                                                    ' are not.
                                                    Dim answer() As String = strAnswer.Split("&".ToCharArray)
                                                    If answer.GetUpperBound(0) >= 1 AndAlso answer(0).Length <> 0 AndAlso answer(1).Length <> 0 Then
                                                        blnIsItemComplete = True
                                                    Else
                                                        blnIsItemComplete = False
                                                    End If
                                                ' Simulation-style items are complete when any
                                                ' answer text is posted. Their score is copied from
                                                ' the request when the answer is saved.
                                                Case "HTMLSIMULATION", "SIMULATIONHOST", "REMOTEITEM"
                                                    strAnswer = "" & mobjRequest.ItemAnswer(n, .ItemType)

                                                    If strAnswer.Length <> 0 Then
                                                        blnIsItemComplete = True
                                                    Else
                                                        blnIsItemComplete = False
                                                    End If
                                                Case "CUSTOM"
                                                    ' One CustomAnswers element is built per posted
                                                    ' answer, numbered from 1. Only the answer text is
                                                    ' escaped. With a count of 0 the string saved is
                                                    ' just "<root></root>".
                                                    Dim sb As New StringBuilder("<root>")

                                                    For k As Integer = 1 To mobjRequest.CustomAnswerCount
                                                        sb.Append("<CustomAnswers>")
                                                        sb.Append("<ResultID>")
                                                        sb.Append(Me.ResultID)
                                                        sb.Append("</ResultID>")
                                                        sb.Append("<Name>")
                                                        sb.Append(objItem.ItemID)
                                                        sb.Append("</Name>")
                                                        sb.Append("<Sequence>")
                                                        sb.Append(k)
                                                        sb.Append("</Sequence>")
                                                        sb.Append("<Answer>")
                                                        sb.Append(System.Security.SecurityElement.Escape(mobjRequest.CustomAnswer(k)))
                                                        sb.Append("</Answer>")
                                                        sb.Append("</CustomAnswers>")
                                                    Next

                                                    sb.Append("</root>")

                                                    StorageObject.SaveCustomAnswers(Me.ResultID, sb.ToString)
                                                    sb = Nothing

                                                    blnOverrideIsComplete = True
                                            End Select

                                            ' A timeout completion records action 15 with the
                                            ' answer as it was posted, then leaves the item
                                            ' incomplete and blanks strAnswer, so SetAnswer stores
                                            ' an empty answer.
                                            If blnIsCompleted Then
                                                mAdditionalActions.Add(New ActionData With {.type = 15, .answer = strAnswer, .time = Date.Now, .duration = 0, .seconds = 0})
                                                .IsComplete = False
                                                strAnswer = ""
                                            Else
                                                If Not blnOverrideIsComplete Then
                                                    .IsComplete = blnIsItemComplete
                                                End If

                                                ' Marking correct also needs bit 4 of TestOptions.
                                                ' The flag alone does nothing.
                                                If blnMarkCorrect AndAlso (TestOptions And 4) = 4 Then
                                                    objItem.SetCorrectAnswer()
                                                End If
                                            End If

                                            If Not blnIsEssayRequested Then

                                                Select Case .ItemType.ToUpperInvariant
                                                    Case "HTMLSIMULATION", "SIMULATIONHOST", "REMOTEITEM"
                                                        ' what if object is simulation
                                                        SetAnswer(objItem, strAnswer, "" & mobjRequest.ItemDiagnostic(n))
                                                        objItem.Score = mobjRequest.ItemScore(n)
                                                    Case "CUSTOMITEM", "CUSTOMREVIEW"
                                                        ' do nothing
                                                    Case Else
                                                        SetAnswer(objItem, strAnswer, "" & mobjRequest.ItemDiagnostic(n))
                                                End Select

                                            Else
                                                'Set the IsComplete data from Field JS.
                                                If Not String.IsNullOrEmpty(strAnswer) AndAlso strAnswer.Equals("1", StringComparison.Ordinal) Then
                                                    ' For file essays the answer field carries a
                                                    ' completion flag. Exactly "1" means complete, and
                                                    ' any other value, "0" included, means incomplete.
                                                    .IsComplete = True
                                                Else '"0" completed was penciled.
                                                    .IsComplete = False
                                                End If

                                                ' The stored diagnostic code is replaced only when
                                                ' the request supplies one.
                                                If Not String.IsNullOrEmpty(mobjRequest.ItemDiagnostic(n)) Then
                                                    objItem.DiagnosticCode = mobjRequest.ItemDiagnostic(n)
                                                End If
                                            End If

                                            If .IsSurveyItem Then
                                                If Not blnHasSurveyAnswers Then
                                                    blnHasSurveyAnswers = True
                                                    objSurveyXML = New StringBuilder()
                                                End If

                                                ' Multiple-choice rows reuse aryAnswers from this
                                                ' item's list case above, giving one row per
                                                ' selected option at level 0.
                                                If .Answer.Length <> 0 Then
                                                    Select Case .ItemType.ToUpperInvariant
                                                        Case "MULTIPLECHOICE"
                                                            For k As Integer = 0 To aryAnswers.GetUpperBound(0)
                                                                BuildSurveyXML(objSurveyXML, .ItemID, 0, aryAnswers(k), "", mobjCurrentPage.SurveyName)
                                                            Next
                                                        Case "ESSAY", "COMMENT", "ESSAYSELECT", "LAB"
                                                            BuildSurveyXML(objSurveyXML, .ItemID, 0, "", .Answer, mobjCurrentPage.SurveyName)
                                                        Case "MATRIX"
                                                            ' Unanswered rows write nothing but keep their level.
                                                            aryAnswers = .Answer.Split(",".ToCharArray())
                                                            For k As Integer = 0 To aryAnswers.GetUpperBound(0)
                                                                If aryAnswers(k).Length <> 0 Then BuildSurveyXML(objSurveyXML, .ItemID, Convert.ToInt16(k + 1), aryAnswers(k), "", mobjCurrentPage.SurveyName)
                                                            Next
                                                    End Select
                                                End If
                                            End If

                                        End If
                                    Else
                                        ' The DOMC option, answer, random order and time spent go
                                        ' straight to the item. The returned text is kept in
                                        ' mstrDomcReturn.
                                        mstrDomcReturn = objItem.SaveDomcAnswer(mobjRequest.DomcOption, mobjRequest.DomcAnswer, mobjRequest.DomcRandom, mobjRequest.TimeSpentOnObject)
                                    End If

                                    ' This sits inside the editable branch, so read-only pages
                                    ' never add entries to the irregularity window.
                                    If Not objIrregularities Is Nothing Then
                                        ' Only process these for regular items (not tutorial or help) and only when there are questions to process.
                                        If objPage.TotalQuestions > 0 AndAlso Not objItem.IsTutorialItem AndAlso Not objItem.IsSurveyItem Then
                                            Dim objIrregularityNodes As XmlNodeList = objIrregularities.SelectNodes("Irregularity")
                                            Dim objIrregularity As XmlElement = ResultXml.CreateElement("Irregularity")

                                            ' Keep the list to the last 5 items.
                                            If objIrregularityNodes.Count = 5 Then
                                                objIrregularities.RemoveChild(objIrregularityNodes(0))
                                            End If

                                            SetAttributeValue(objIrregularity, "Item", objItem.ItemID)
                                            If mobjRequest.CountTimeSpent = 0 Then
                                                ' Per-item time is the page time divided by its
                                                ' question count using integer division, so 9000 ms
                                                ' on a 3-question page records 3000. A non-zero
                                                ' CountTimeSpent uses the request's own per-item
                                                ' time instead.
                                                SetAttributeValue(objIrregularity, "Time", Convert.ToString(lngTimeSpent \ objPage.TotalQuestions))
                                            Else
                                                SetAttributeValue(objIrregularity, "Time", mobjRequest.TimeSpent(n).ToString())
                                            End If

                                            If Not String.IsNullOrEmpty(objItem.RandomOptionOrder) Then
                                                ' When the options were shuffled, the answer is
                                                ' converted with the item's random option order
                                                ' before it is stored in the window.
                                                SetAttributeValue(objIrregularity, "Answer", Utility.ConvertResponseToRandomOptionResponse(objItem.Answer, objItem.RandomOptionOrder))
                                            Else
                                                SetAttributeValue(objIrregularity, "Answer", objItem.Answer)
                                            End If

                                            Select Case objItem.IsCorrect
                                                Case True
                                                    SetAttributeValue(objIrregularity, "Correct", "1")
                                                Case Else
                                                    SetAttributeValue(objIrregularity, "Correct", "0")
                                            End Select

                                            objIrregularities.AppendChild(objIrregularity)

                                            objIrregularityNodes = objIrregularities.SelectNodes("Irregularity")
                                            Dim blnIsQuick As Boolean
                                            Dim blnIsBlanket As Boolean
                                            Dim blnIsConstant As Boolean
                                            Dim lngTotalTimeSpent As Long = 0
                                            Dim intCorrectCount As Integer = 0
                                            Dim blnAllSameAnswer As Boolean = True
                                            Dim strFirstAnswer As String = Nothing

                                            ' Patterns are checked only once the window is full.
                                            ' Blanket means the five times total 15000 ms or less,
                                            ' quick adds two or fewer correct, and constant adds
                                            ' five identical answers. For example, times of 2000,
                                            ' 3000, 2500, 3000 and 4000 total 14500, which is
                                            ' blanket; one correct makes it quick; all "B" makes
                                            ' it constant.
                                            If objIrregularityNodes.Count = 5 Then
                                                ' objIrregularity is reused as the loop variable.
                                                ' The new entry has already been appended, so it is
                                                ' included in the totals.
                                                For Each objIrregularity In objIrregularityNodes
                                                    lngTotalTimeSpent += Convert.ToInt64(GetAttributeValue(objIrregularity, "Time", "0"))
                                                    intCorrectCount += Convert.ToInt32(GetAttributeValue(objIrregularity, "Correct", "0"))

                                                    ' If all are the same, this could be an Irregular Response Pattern.
                                                    If blnAllSameAnswer Then
                                                        If strFirstAnswer IsNot Nothing Then
                                                            If Not GetAttributeValue(objIrregularity, "Answer", "").Equals(strFirstAnswer, StringComparison.Ordinal) Then
                                                                blnAllSameAnswer = False
                                                            End If
                                                        Else
                                                            strFirstAnswer = GetAttributeValue(objIrregularity, "Answer", "")
                                                        End If
                                                    End If
                                                Next

                                                '1 minute = 60000 ms.
                                                ' total milliseconds for five visits should be no more than 15 seconds.
                                                blnIsBlanket = lngTotalTimeSpent <= 15000

                                                '1 minute = 60000 ms.
                                                ' total milliseconds for five visits should be no more than 15 seconds && Correct two or less times.
                                                blnIsQuick = (blnIsBlanket AndAlso intCorrectCount <= 2)

                                                blnIsConstant = (blnIsQuick AndAlso blnAllSameAnswer)

                                                ' ID 1 triggers only on constant, 2 on quick and 3
                                                ' on blanket. Because constant implies quick and
                                                ' quick implies blanket, a higher ID triggers more
                                                ' easily. A non-matching result leaves any earlier
                                                ' triggered ID in place.
                                                If (shtIrregularityID = 1 AndAlso blnIsConstant) OrElse
                                                    (shtIrregularityID = 2 AndAlso blnIsQuick) OrElse
                                                    (shtIrregularityID = 3 AndAlso blnIsBlanket) Then
                                                    mshtTriggeredIrregularityId = shtIrregularityID
                                                End If
                                            End If
                                        End If

                                    End If
                                Else
                                    ' The diagnostic is stored only when the item is not correct.
                                    If Not objItem.IsCorrect Then objItem.DiagnosticCode = "" & mobjRequest.ItemDiagnostic(n)
                                End If

                            End With
                        End If
                    End If
                Next

                ' Attempts are counted on every request that reaches this point, read-only pages
                ' included.
                objPage.AddAttempts()

                If Not (blnReadOnlyOrComplete AndAlso Not CommentMode) Then
                    ' This undoes the "tmp" prefix applied by UpdateTimeRemaining above, and runs
                    ' under the same condition.
                    RemoveReadOnlyPrefix("tmp")
                End If

                ' All survey rows from this request are wrapped in a single Survey element and
                ' saved once.
                If Not objSurveyXML Is Nothing Then
                    objSurveyXML.Insert(0, "<Survey>")
                    objSurveyXML.Append("</Survey>")

                    mobjStorage.SaveSurvey(mlngResultID, objSurveyXML.ToString)
                End If
            Else 'is review
                ' Review pages keep their time on the result element for the current XML element
                ' rather than on a page object.
                Dim objResultElement As XmlElement = GetResultElement(mobjCurrentXMLElement, ResultXml, True)
                If Not blnReadOnlyOrComplete Then
                    lngTimeSpent = mobjRequest.TimeSpentOnObject

                    If lngTimeSpent < 0 Then
                        Throw New Exception("Invalid time spent on review page (" & lngTimeSpent.ToString & ")!")
                    End If

                    ' Time accumulates in milliseconds: a stored 40000 plus 5000 spent becomes
                    ' 45000. Convert.ToInt32 throws on a non-numeric stored value.
                    SetAttributeValue(objResultElement, "Time", (Convert.ToInt32(GetAttributeValue(objResultElement, "Time", "0")) + lngTimeSpent).ToString)

                    ' An empty prefix is passed here, so no prefix removal is needed afterward on
                    ' the review path.
                    If IsTimed Then
                        UpdateTimeRemaining(objResultElement, lngTimeSpent, mobjRequest.TimeoutAction, "")
                    End If

                    ApplyTimeFactor(dblModifiedTimeFactor)

                    objPage = CurrentPage

                    ' Review marks are looked up by item ID, and only when the review page allows
                    ' marking.
                    If objPage.AllowMarking Then
                        For Each objItem In objPage.Items
                            objItem.IsMarked = mobjRequest.ReviewItemMark(objItem.ID)
                        Next
                    End If
                End If
            End If

            '////////////////////////////////////////////////////
            If Not blnIsDomcSubmit Then AddPageActions(mobjRequest.Actions)
        End If

        ' Formative answers are saved after every call, including ones where the update was
        ' ignored.
        SaveFormativeItemAnswers()
        Return True

    End Function

#End Region

End Class
