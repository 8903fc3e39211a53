' Builds the HTML review table that lists the current page's items, and the script markup that
' goes into the page. BuildReviewTable first reads its labels and templates from add-in
' properties. It then walks the page's items using counters held in the ByRef review
' configuration, so successive calls carry on where the last one stopped. Rows are grouped into
' one table per section, each preceded by an optional section header line. It also sets the
' mblnReview*Allowed flags for the kinds of rows it emits, and those flags are never cleared here.
' GetPageScript and GetDisableHighlightingScript return script tags and inline script built from
' the live-application and error-URL fields.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Text
Imports System.Web
Imports BRIDATOR.BrowserInformation
Imports BRIDATOR.Data
Imports BRIDATOR.Utilities
Imports VELTADOR.Storage
Imports VELTADOR.ErrorHandler
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports ITS
Imports ITS.Scripting
Imports BRIDATOR.Data.AccessControl

Partial Public Class Build

#Region "Review table methods"

    ''' <summary>
    ''' Returns the markup for one slice of the review table, or an empty string when
    ''' CalculateReviewTableItems yields no positive start and end ordinals. Rows are counted by
    ''' reviewConfig.ItemIndex over the items that pass the filter, and only those with an ordinal
    ''' from intItemVisited to intVisitedSeq are emitted. reviewConfig.Counter and ItemIndex are
    ''' incremented in place and never reset here, so the caller controls where each call starts.
    ''' </summary>
    Private Function BuildReviewTable(ByRef reviewConfig As Generate.ReviewConfiguration) As String
        Dim blnDone As Boolean
        Dim blnSectionHeaderDisplayCondition As Boolean
        Dim strClass As String
        Dim strStatusText As String = Nothing
        Dim intVisitedSeq As Integer
        Dim intItemVisited As Integer
        Dim intVisitorSeq As Integer
        Dim intNumVisits As Integer
        Dim objItem As Item
        Dim strCurrentSection As String = Nothing
        Dim strAnswer As String = ""
        Dim strAnswerValue As String = Nothing
        Dim strSection As String = Nothing
        Dim blnFirstSectionHeader As Boolean = True
        Dim blnComplete As Boolean
        Dim strCorrect As String
        Dim sbSectionLine As StringBuilder = Nothing
        Dim strSectionHeader As String
        Dim strHeader As String
        Dim strSectionScore As String
        Dim strSplitStatus As String()
        Dim strNotVisited As String = Nothing
        Dim strCompleted As String = Nothing
        Dim strCorrectSolution As String = Nothing
        Dim strIncorrectSolution As String = Nothing
        Dim strVisitedUnanswered As String = Nothing
        Dim strVisitedAnswered As String = Nothing
        Dim sbReviewBuffer As StringBuilder
        Dim strCode As String
        Dim strExplanation As String
        Dim strCurrentItemRowClass As String = ""
        Dim objReviewSegmentElement As XmlElement
        Dim aryTemp As String()
        Dim intTmp As Integer

        ' The item count caps reviewConfig.Counter below; indexes up to and including this count
        ' are read from the page's Items collection.
        Dim intNumberOfItems As Integer = mobjNavigator.CurrentPage.Items.Count
        Dim blnReviewFilterMarkedAndIncomplete As Boolean = False

        Dim blnIsEssay As Boolean
        Dim blnIsMultipart As Boolean
        Dim blnIsMarked As Boolean
        Dim blnIsMarkedForComment As Boolean
        Dim blnIsCorrect As Boolean
        Dim blnIsComplete As Boolean
        Dim blnRowHeaderTopOnly As Boolean = False
        Dim reportingGroup As Report.ReportingGroupType

        Dim blnIsCurrentItemRowClass As Boolean = False
        Dim strCurrentHighlightedItemKey As String = Nothing
        Dim strCurrentHighlightedSegmentKey As String = Nothing
        Dim strRowHeaderTopOnly As String
        Dim strSeqPrefix As String = ""
        Dim strReviewStatusComboText As String
        Dim strReviewMarkText As String
        Dim strReviewNotMarkText As String
        Dim strReviewIncompleteText As String
        Dim strReviewNotIncompleteText As String
        Dim strReviewCompleteText As String
        Dim strReviewNotCompleteText As String
        Dim strClassModifier As String = String.Empty

        ' In comment review mode every add-in property key is prefixed with "Comment-", so
        ' "Review-MarkText" becomes "Comment-Review-MarkText".
        If IsCommentReviewMode Then
            strClassModifier = "Comment-"
        End If

        blnComplete = mobjNavigator.IsComplete
        If Not String.IsNullOrEmpty(reviewConfig.ReviewFilter) AndAlso reviewConfig.ReviewFilter.Equals("markedorincomplete", StringComparison.OrdinalIgnoreCase) Then
            blnReviewFilterMarkedAndIncomplete = True
        End If

        'Deteremine the start and end point of the review table
        CalculateReviewTableItems(reviewConfig.ColumnNumber, reviewConfig.TotalColumns, intItemVisited, intVisitedSeq)
        With mobjStorage

            ' If no "Comment-Review-Item" property exists, the prefix is dropped and all later
            ' lookups use the plain review keys, so comment mode reuses the normal review labels.
            If String.IsNullOrEmpty(.GetAddinProperty(strClassModifier & "Review-Item", mstrLanguage)) AndAlso
                    Not String.IsNullOrEmpty(strClassModifier) Then
                strClassModifier = ""
            End If

            'Retrieve all review properties
            strSectionHeader = .GetAddinProperty(strClassModifier & "Review-FirstSectionHeader", mstrLanguage)
            strHeader = .GetAddinProperty(strClassModifier & "Review-SectionHeader", mstrLanguage)
            strSectionScore = .GetAddinProperty(strClassModifier & "Review-SectionScore", mstrLanguage)
            strCurrentItemRowClass = .GetAddinProperty(strClassModifier & "ReviewClass-CurrentItemRow", mstrLanguage)

            If Not String.IsNullOrEmpty(strCurrentItemRowClass) Then
                blnIsCurrentItemRowClass = True
            End If

            ' Highlighting is only prepared when a current-row class is configured. The root "RE"
            ' attribute of the result XML is used as an XPath. If it selects an Item element, that
            ' item's Key is matched later; if it selects any other element, its Key is matched
            ' against each item's Parent attribute.
            If blnIsCurrentItemRowClass Then
                Dim strReference As String = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RE", "")
                objReviewSegmentElement = If(String.IsNullOrEmpty(strReference), Nothing, mobjNavigator.ResultXml.SelectSingleNode(strReference))
                If objReviewSegmentElement IsNot Nothing Then
                    If objReviewSegmentElement.Name = "Item" Then
                        strCurrentHighlightedItemKey = VELTADORUtility.GetAttributeValue(objReviewSegmentElement, "Key", "")
                    Else
                        strCurrentHighlightedSegmentKey = VELTADORUtility.GetAttributeValue(objReviewSegmentElement, "Key", "")
                    End If
                End If
            End If

            strRowHeaderTopOnly = .GetAddinProperty(strClassModifier & "Review-RowHeaderTopOnly", mstrLanguage)

            ' When RowHeaderTopOnly is "true" (any case), the column header row is emitted once in
            ' its own table above the first section instead of at the top of every section table.
            If String.Compare(strRowHeaderTopOnly, "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                blnRowHeaderTopOnly = True
            End If

            ' Each label below falls back to a built-in default when its property is empty:
            ' "Question %seq%" for the combo text, "Yes" for the positive texts and "&nbsp;" for
            ' the negative texts.
            strReviewStatusComboText = .GetAddinProperty(strClassModifier & "Review-StatusComboText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewStatusComboText) Then
                strReviewStatusComboText = "Question %seq%"
            End If

            strReviewMarkText = .GetAddinProperty(strClassModifier & "Review-MarkText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewMarkText) Then
                strReviewMarkText = "Yes"
            End If

            strReviewNotMarkText = .GetAddinProperty(strClassModifier & "Review-NotMarkText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewNotMarkText) Then
                strReviewNotMarkText = "&nbsp;"
            End If

            strReviewIncompleteText = .GetAddinProperty(strClassModifier & "Review-IncompleteText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewIncompleteText) Then
                strReviewIncompleteText = "Yes"
            End If

            strReviewNotIncompleteText = .GetAddinProperty(strClassModifier & "Review-NotIncompleteText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewNotIncompleteText) Then
                strReviewNotIncompleteText = "&nbsp;"
            End If

            strReviewCompleteText = .GetAddinProperty(strClassModifier & "Review-CompleteText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewCompleteText) Then
                strReviewCompleteText = "Yes"
            End If

            strReviewNotCompleteText = .GetAddinProperty(strClassModifier & "Review-NotCompleteText", mstrLanguage)

            If String.IsNullOrEmpty(strReviewNotCompleteText) Then
                strReviewNotCompleteText = "&nbsp;"
            End If

            strSeqPrefix = .GetAddinProperty(strClassModifier & "Review-SeqPrefix", mstrLanguage)
        End With

        sbReviewBuffer = New StringBuilder
        'CalculateReviewTableItems will assign the start and end values.  If no items are to be visited 
        'in the review table, then don't bother doing the processing for the review table.
        If intItemVisited > 0 AndAlso intVisitedSeq > 0 Then
            'Score all sections
            mobjNavigator.Scoring.SetupSections()

            'The status_html portion of the config xml is broken into up to 6 parts which are seperated by commas:
            'Part 1 - Not visited
            'Part 2 - Visited, not answered
            'Part 3 - Visited, answered but not complete
            'Part 4 - Complete, no solution allowed
            'Part 5 - Complete and correct, solution allowed
            'Part 6 - Complete and incorrect, solution allowed

            If Not String.IsNullOrEmpty(reviewConfig.StatusHTML) Then
                ' The status string is split on every comma, so the status HTML parts cannot
                ' contain commas themselves. Any missing trailing part stays Nothing; for example,
                ' "a,b" sets only the not-visited and visited-unanswered texts.
                strSplitStatus = reviewConfig.StatusHTML.Split(Convert.ToChar(","))
                strNotVisited = strSplitStatus(0)

                If strSplitStatus.Length >= 2 Then
                    strVisitedUnanswered = strSplitStatus(1)
                End If

                If strSplitStatus.Length >= 3 Then
                    strVisitedAnswered = strSplitStatus(2)
                End If

                If strSplitStatus.Length >= 4 Then
                    strCompleted = strSplitStatus(3)
                End If

                If strSplitStatus.Length >= 5 Then
                    strCorrectSolution = strSplitStatus(4)
                End If

                If strSplitStatus.Length >= 6 Then
                    strIncorrectSolution = strSplitStatus(5)
                End If
            End If

            'Go through the items of the page to build the review rows
            Do Until blnDone
                'Retrieve the next available item.  First time, retrieve the first one.  Get the next thereafter
                'Get the next one and add it to the buffer.  If no more items can be found, then quit
                reviewConfig.Counter += 1

                ' Past the last item objItem becomes Nothing, which ends the loop through the Else
                ' branch at the bottom.
                If reviewConfig.Counter <= intNumberOfItems Then
                    objItem = mobjNavigator.CurrentPage.Items.Item(reviewConfig.Counter)
                Else
                    objItem = Nothing
                End If

                If Not objItem Is Nothing Then
                    With objItem
                        ' AndAlso binds tighter than OrElse, so this is true for a non-essay item
                        ' that is not complete, or for any item with an empty answer.
                        Dim blnUnvisited = (Not .ItemType.StartsWith("Essay", StringComparison.OrdinalIgnoreCase) AndAlso Not .IsComplete OrElse .Answer.Length = 0)

                        'Cause we going to show all items, check is item on page, is it active
                        If .ObjectType = ObjectType.otItem AndAlso
                           .ShowInReview Then

                            ' With the "markedorincomplete" filter only unanswered, incomplete or
                            ' marked items are counted; without it every reviewable item is
                            ' counted.
                            If Not blnReviewFilterMarkedAndIncomplete OrElse blnUnvisited OrElse .IsMarked Then

                                'Determine whether or not we have hit our first item
                                reviewConfig.ItemIndex += 1
                                ' ItemIndex counts only items that passed the filter. With a
                                ' window of 11 to 20, the filtered items 1 to 10 are skipped, rows
                                ' 11 to 20 are emitted, and blnDone stops the loop right after the
                                ' twentieth.
                                If reviewConfig.ItemIndex >= intItemVisited AndAlso
                                        reviewConfig.ItemIndex <= intVisitedSeq Then

                                    'Determine whether or not we have hit the last item
                                    If reviewConfig.ItemIndex = intVisitedSeq Then
                                        blnDone = True
                                    End If

                                    'Start a new section summary if: 
                                    '(1) This is the first time through the loop; 
                                    '(2) We have already processed a section and the current section we are looking at is different from the section processed.
                                    'When starting a new section, assign the last section processed with the sub section of the current item
                                    If blnFirstSectionHeader OrElse (Not String.IsNullOrEmpty(strSection) AndAlso
                                                                     Not strSection.Equals(.Section, StringComparison.Ordinal)) Then

                                        'only put in a summary if this is not the first time handling a section
                                        If Not blnFirstSectionHeader Then
                                            ' A new section closes the table opened for the
                                            ' previous section before its own header and table are
                                            ' written.
                                            sbReviewBuffer.Append(BuildGenerate.ReviewTableEnd())
                                        Else
                                            ' For the very first section with RowHeaderTopOnly, a
                                            ' self-contained table holding only the header row is
                                            ' written and closed before the section's own table.
                                            If blnRowHeaderTopOnly Then
                                                sbReviewBuffer.Append(BuildGenerate.ReviewTableStart(reviewConfig.ReviewTableClass, True))
                                                sbReviewBuffer.Append(BuildGenerate.ReviewRowHeader(blnComplete))

                                                sbReviewBuffer.Append(BuildGenerate.ReviewTableEnd())
                                            End If
                                        End If

                                        blnFirstSectionHeader = False
                                        strSection = .Section
                                        reportingGroup = mobjNavigator.Scoring.Section(strSection)
                                        strCurrentSection = reportingGroup.Description

                                        ' The FirstSectionHeader template is used once, for the
                                        ' first section, when it is non-empty; later sections use
                                        ' the SectionHeader template. If FirstSectionHeader is
                                        ' empty, every section uses SectionHeader.
                                        If Not blnSectionHeaderDisplayCondition AndAlso Not String.IsNullOrEmpty(strSectionHeader) Then
                                            blnSectionHeaderDisplayCondition = True
                                            sbSectionLine = New StringBuilder(strSectionHeader.Replace("%section%", strCurrentSection))
                                        ElseIf Not String.IsNullOrEmpty(strHeader) Then
                                            sbSectionLine = New StringBuilder(strHeader.Replace("%section%", strCurrentSection))
                                        End If

                                        If Not sbSectionLine Is Nothing AndAlso sbSectionLine.Length <> 0 Then
                                            ' %sectionscore% is replaced before %score%, so the
                                            ' SectionScore template may itself contain %score%.
                                            ' For example, "Score: %score%%" with a PercentScore
                                            ' of 80 becomes "Score: 80%". Before completion, or
                                            ' for an unscored section, only %sectionscore% is
                                            ' removed.
                                            If blnComplete AndAlso reportingGroup.IsScored Then
                                                sbSectionLine.Replace("%sectionscore%", strSectionScore)
                                                sbSectionLine.Replace("%score%", reportingGroup.PercentScore.ToString)
                                            Else
                                                sbSectionLine.Replace("%sectionscore%", "")
                                            End If

                                            sbReviewBuffer.Append(sbSectionLine.ToString)
                                        End If

                                        ' Each section gets its own table, and the header row is
                                        ' repeated per section unless RowHeaderTopOnly is set.
                                        sbReviewBuffer.Append(BuildGenerate.ReviewTableStart(reviewConfig.ReviewTableClass, False))

                                        If Not blnRowHeaderTopOnly Then
                                            sbReviewBuffer.Append(BuildGenerate.ReviewRowHeader(blnComplete))
                                        End If
                                    End If

                                    'Build single item row
                                    If .ShowInReview Then
                                        blnIsComplete = .IsComplete
                                        blnIsCorrect = .IsCorrect
                                        blnIsEssay = .IsEssay
                                        blnIsMarked = .IsMarked

                                        blnIsMarkedForComment = .IsMarkedForComment

                                        ' The item's Sequence is the number shown in the row, and
                                        ' its parity picks the row class further down.
                                        intVisitorSeq = Convert.ToInt32(.Sequence)
                                        intNumVisits = Convert.ToInt32(.NumVisits)
                                        ' strAnswerValue is reset for every row because only the
                                        ' choice branch fills it; every other type gets it from
                                        ' strAnswer after the Select.
                                        strAnswerValue = ""

                                        ' For most types the configured text from reviewConfig
                                        ' replaces the real answer. Only the raw-answer types, the
                                        ' number, fraction and choice types show content derived
                                        ' from the stored answer.
                                        Select Case .ItemType
                                            Case "Essay", "Comment"
                                                ' Any non-empty answer makes an essay or comment
                                                ' item count as complete in its row, whatever
                                                ' .IsComplete says.
                                                If .Answer.Length > 0 Then
                                                    blnIsComplete = True
                                                    strAnswer = reviewConfig.EssayAnswer

                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "Lab"

                                                If .Answer.Length > 0 Then
                                                    blnIsComplete = True
                                                    strAnswer = reviewConfig.LabAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "LiveApplication"
                                                ' Unlike the essay and lab cases, LiveApplication,
                                                ' External and CustomItem keep the item's own
                                                ' completeness even when an answer is present.
                                                If .Answer.Length > 0 Then
                                                    strAnswer = reviewConfig.LiveApplicationAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "External"
                                                If .Answer.Length > 0 Then
                                                    strAnswer = reviewConfig.ExternalAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "CustomItem"
                                                If .Answer.Length > 0 Then
                                                    strAnswer = reviewConfig.CustomItemAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "EssaySelect"
                                                If .Answer.Length > 0 Then
                                                    blnIsComplete = True
                                                    strAnswer = reviewConfig.EssayAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "PassageSelect", "InsertSentence", "PassageHighlight"
                                                strAnswer = .Answer
                                            Case "Matrix"
                                                ' An answer made only of commas, such as ",,,"
                                                ' (equal to New String(","c, 3)), holds no
                                                ' selections and is shown as unanswered.
                                                If .Answer.Length = 0 OrElse .Answer.Equals(New String(","c, .Answer.Length), StringComparison.Ordinal) Then
                                                    strAnswer = ""
                                                Else
                                                    strAnswer = reviewConfig.MatrixAnswer
                                                End If
                                            Case "Matching"
                                                If .Answer.Length = 0 OrElse .Answer.Equals(New String(","c, .Answer.Length), StringComparison.Ordinal) Then
                                                    strAnswer = ""
                                                Else
                                                    strAnswer = reviewConfig.MatchingAnswer
                                                End If
                                            Case "PointClick"
                                                If blnIsComplete Then
                                                    ' A complete PointClick item takes its display text
                                                    ' from BuildGenerate(True); an incomplete one shows
                                                    ' nothing.
                                                    strAnswer = BuildGenerate(True)
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "InputText"
                                                If blnIsComplete Then
                                                    strAnswer = reviewConfig.InputTextAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "InputNumber", "ShortAnswer"
                                                ' Commas separate multiple entries and are shown as
                                                ' " | ", and only then is "%2C" turned back into
                                                ' literal commas. For example, "3%2C5,7" becomes
                                                ' "3,5 | 7"; reversing the two replacements would
                                                ' split the escaped comma too.
                                                strAnswer = .Answer.Replace(",", " | ").Replace("%2C", ",")
                                            Case "InputFraction"
                                                strAnswer = ""
                                                If Not .Answer.Length = 0 Then
                                                    ' A fraction is stored as numerator&denominator, so
                                                    ' "3&4" is shown as "3/4". With an empty numerator
                                                    ' nothing is shown, even if a denominator is
                                                    ' present.
                                                    aryTemp = .Answer.Split("&".ToCharArray)

                                                    If Not String.IsNullOrEmpty(aryTemp(0)) Then
                                                        strAnswer = String.Concat(aryTemp(0).ToString, "/")
                                                    End If

                                                    If (strAnswer.Length <> 0) AndAlso (Not String.IsNullOrEmpty(aryTemp(1))) Then
                                                        strAnswer += aryTemp(1)
                                                    End If

                                                    strAnswer = strAnswer.Replace("%2C", ",")
                                                End If
                                            Case "HTMLSimulation", "SimulationHost", "RemoteItem"
                                                If blnIsComplete Then
                                                    strAnswer = reviewConfig.SimulationAnswer
                                                Else
                                                    strAnswer = ""
                                                End If
                                            Case "HotArea", "DragDrop", "BuildList",
                                                    "ActiveScreen", "Programming", "ActiveArea",
                                                    "Interlinear", "WordSelect", "GriddedResponse",
                                                    "Sequencing"
                                                strAnswer = .Answer
                                            Case Else
                                                'These items store the value in the user choice audit values. We need to add the value to the next answer value variable
                                                strAnswer = .Answer
                                                strAnswerValue = strAnswer

                                                ' A non-null answer is treated as a comma-separated
                                                ' list of chosen options, rebuilt into a display
                                                ' list (strAnswer) and a numeric value list
                                                ' (strAnswerValue).
                                                If Not strAnswer Is Nothing Then
                                                    strAnswer = ""
                                                    strAnswerValue = ""

                                                    'Create comma delimited list of item answers if more than one option is selected
                                                    If Not String.IsNullOrEmpty(.RandomOptionOrder) AndAlso Not String.IsNullOrEmpty(.Answer) Then
                                                        Dim sbRandomOrderList As New StringBuilder
                                                        ' With a randomized option order, each stored answer
                                                        ' token is replaced by its position in
                                                        ' RandomOptionOrder. For example, order "12,7,30"
                                                        ' with answer "30,12" gives the positions "3,1",
                                                        ' which are then sorted with ItemAnswerSort.
                                                        Dim straAnswerValues As String() = .Answer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                                        Dim straRandomOptionOrder As String() = .RandomOptionOrder.Split(",".ToCharArray)

                                                        For Each strAnswerValueItem As String In straAnswerValues
                                                            If sbRandomOrderList.Length > 0 Then
                                                                sbRandomOrderList.Append(",")
                                                            End If

                                                            ' Array.IndexOf returns -1 for a token that is not
                                                            ' in the order list, so such a token becomes
                                                            ' position 0.
                                                            Dim index As Integer = Array.IndexOf(straRandomOptionOrder, strAnswerValueItem) + 1
                                                            sbRandomOrderList.Append(index)
                                                        Next

                                                        aryTemp = sbRandomOrderList.ToString().Split(",".ToCharArray)

                                                        Array.Sort(aryTemp, New ItemAnswerSort())
                                                    Else
                                                        ' Without a random order the stored tokens are used
                                                        ' directly; RemoveEmptyEntries drops the gaps left
                                                        ' by repeated commas.
                                                        aryTemp = .Answer.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                                    End If

                                                    For intTmp = 0 To aryTemp.GetUpperBound(0)
                                                        If Not String.IsNullOrEmpty(aryTemp(intTmp)) Then
                                                            If Utility.IsStringNumeric(aryTemp(intTmp), Nothing) Then
                                                                ' A numeric token n is displayed as the character
                                                                ' with code n + ASCII_NUM, while the value list
                                                                ' keeps n itself. Non-numeric tokens pass through
                                                                ' unchanged to both lists.
                                                                strAnswer &= "," & Convert.ToChar(Convert.ToInt32(aryTemp(intTmp)) + ASCII_NUM).ToString
                                                                strAnswerValue &= "," & Convert.ToInt32(aryTemp(intTmp)).ToString
                                                            Else
                                                                strAnswer &= "," & aryTemp(intTmp)
                                                                strAnswerValue &= "," & aryTemp(intTmp)
                                                            End If
                                                        Else
                                                            ' An empty token discards everything built so far.
                                                            ' This happens when a random-order answer contains
                                                            ' only commas: the position list is then empty and
                                                            ' splits into one empty entry.
                                                            strAnswer = ""
                                                            strAnswerValue = ""
                                                        End If
                                                    Next

                                                    'Get rid of the first comma
                                                    If strAnswer.Length > 1 Then
                                                        ' Each appended token starts with a comma, so the
                                                        ' first character is always a comma and is removed
                                                        ' here. A string of length one or less means nothing
                                                        ' was built, and both results are cleared.
                                                        strAnswer = strAnswer.Substring(1)
                                                        strAnswerValue = strAnswerValue.Substring(1)
                                                    Else
                                                        strAnswer = ""
                                                        strAnswerValue = ""
                                                    End If
                                                ElseIf Not String.IsNullOrEmpty(strAnswer) Then
                                                    If Utility.IsStringNumeric(strAnswer, Nothing) Then
                                                        strAnswerValue = Convert.ToInt32(strAnswer).ToString
                                                        strAnswer = Convert.ToChar(Convert.ToInt32(strAnswer) + ASCII_NUM).ToString
                                                    Else
                                                        strAnswerValue = strAnswer
                                                    End If
                                                End If
                                        End Select

                                        'For those that in reviet table and with no users answer, ensure that answer value and/or answer turmed to empthy string
                                        If String.IsNullOrEmpty(strAnswerValue) Then
                                            ' For every non-choice type, the row value is the same
                                            ' text as the displayed answer.
                                            strAnswerValue = strAnswer
                                        End If

                                        strCode = .DiagnosticCode
                                        ' The item's diagnostic code is turned into the
                                        ' explanation text passed to the row.
                                        strExplanation = GetDiagnosticStringFromCode(strCode)
                                        .DiagnosticCode = strCode

                                        If blnIsEssay Then
                                            ' Essays have no correctness, so their correct column
                                            ' is empty; other items pass "True" or "False".
                                            strCorrect = ""
                                        Else
                                            strCorrect = blnIsCorrect.ToString
                                        End If

                                        If Not String.IsNullOrEmpty(reviewConfig.StatusHTML) Then
                                            'Visited and complete
                                            If intNumVisits > 0 AndAlso blnIsComplete Then
                                                ' Visited and complete items use the completed text,
                                                ' or the correct or incorrect solution text when the
                                                ' page allows solutions. Visited items are then
                                                ' split by whether the computed answer text is
                                                ' empty, and unvisited items use the not-visited
                                                ' text.
                                                If mobjNavigator.CurrentPage.AllowSolution Then
                                                    If blnIsCorrect Then
                                                        strStatusText = strCorrectSolution

                                                    Else
                                                        strStatusText = strIncorrectSolution
                                                    End If
                                                Else
                                                    strStatusText = strCompleted
                                                End If

                                            ElseIf intNumVisits > 0 AndAlso strAnswer.Length <> 0 Then
                                                strStatusText = strVisitedAnswered
                                            ElseIf intNumVisits > 0 AndAlso strAnswer.Length = 0 Then
                                                strStatusText = strVisitedUnanswered
                                            Else
                                                strStatusText = strNotVisited
                                            End If
                                        End If

                                        ' blnIsMultipart holds whether the sequence is odd. Parity
                                        ' and visit count pick one of four classes; for example,
                                        ' Sequence 3 with two visits uses VisitedOddRowClass and
                                        ' Sequence 4 with none uses UnvisitedEvenRowClass.
                                        blnIsMultipart = intVisitorSeq Mod 2 = 1

                                        If blnIsMultipart AndAlso intNumVisits > 0 Then
                                            strClass = reviewConfig.VisitedOddRowClass

                                        ElseIf blnIsMultipart AndAlso intNumVisits = 0 Then

                                            strClass = reviewConfig.UnvisitedOddRowClass
                                        ElseIf Not blnIsMultipart AndAlso intNumVisits > 0 Then

                                            strClass = reviewConfig.VisitedEvenRowClass
                                        Else

                                            strClass = reviewConfig.UnvisitedEvenRowClass
                                        End If

                                        If blnIsCurrentItemRowClass Then
                                            ' A row matches when the highlighted item key equals
                                            ' its ID, or when the highlighted segment key equals
                                            ' its result element's Parent attribute.
                                            ' Convert.ToInt64 requires the item key to be numeric.
                                            If (Not String.IsNullOrEmpty(strCurrentHighlightedItemKey) AndAlso Convert.ToInt64(strCurrentHighlightedItemKey) = .ID) OrElse
                                                            Not String.IsNullOrEmpty(strCurrentHighlightedSegmentKey) AndAlso strCurrentHighlightedSegmentKey = VELTADORUtility.GetAttributeValue(.ResultItemElement, "Parent", "") Then

                                                sbReviewBuffer.Append(BuildGenerate.ReviewRow(intVisitorSeq, .ID, .ItemID, blnIsComplete, blnIsMarked, strCorrect, strExplanation, .Score.ToString, strAnswer, blnIsMarkedForComment, blnComplete, .Description, strStatusText, strClass, strReviewStatusComboText, strReviewMarkText, strReviewNotMarkText, strReviewIncompleteText, strReviewNotIncompleteText, strReviewCompleteText, strReviewNotCompleteText, strAnswerValue, strSeqPrefix, strCurrentItemRowClass, .ReviewDescription, .NoReviewNavigate))

                                                ' Clearing the flag limits highlighting to the first
                                                ' matching row, and the jump skips the plain append
                                                ' so that row is written only once.
                                                blnIsCurrentItemRowClass = False
                                                GoTo RowBuilt
                                            End If
                                        End If

                                        sbReviewBuffer.Append(BuildGenerate.ReviewRow(intVisitorSeq, .ID, .ItemID, blnIsComplete, blnIsMarked, strCorrect, strExplanation, .Score.ToString, strAnswer, blnIsMarkedForComment, blnComplete, .Description, strStatusText, strClass, strReviewStatusComboText, strReviewMarkText, strReviewNotMarkText, strReviewIncompleteText, strReviewNotIncompleteText, strReviewCompleteText, strReviewNotCompleteText, strAnswerValue, strSeqPrefix, "", .ReviewDescription, .NoReviewNavigate))

RowBuilt:
                                        ' These flags are only ever set to True here, never
                                        ' cleared. They record whether at least one emitted row
                                        ' was incorrect, correct, marked and correct, marked,
                                        ' marked for comment, or not complete.
                                        If Not blnIsCorrect AndAlso Not blnIsEssay Then
                                            mblnReviewIncorrectAllowed = True
                                        End If

                                        If blnIsCorrect AndAlso Not blnIsEssay Then
                                            mblnReviewCorrectAllowed = True
                                        End If

                                        If blnIsCorrect AndAlso blnIsMarked AndAlso Not blnIsEssay Then
                                            mblnReviewMarkedAndCorrectAllowed = True
                                        End If

                                        If blnIsMarked Then
                                            mblnReviewMarkedAllowed = True
                                        End If

                                        If blnIsMarkedForComment Then
                                            mblnReviewMarkedForCommentAllowed = True
                                        End If

                                        If Not blnIsComplete Then
                                            mblnReviewUnansweredAllowed = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End With
                Else
                    blnDone = True
                End If
            Loop

            ' If no row was emitted, no section table was opened. One is opened here, after the
            ' optional top header table, so the closing tag below still has a table to close.
            If blnFirstSectionHeader Then
                If blnRowHeaderTopOnly Then
                    sbReviewBuffer.Append(BuildGenerate.ReviewTableStart(reviewConfig.ReviewTableClass, True))
                    sbReviewBuffer.Append(BuildGenerate.ReviewRowHeader(blnComplete))

                    sbReviewBuffer.Append(BuildGenerate.ReviewTableEnd())
                End If

                sbReviewBuffer.Append(BuildGenerate.ReviewTableStart(reviewConfig.ReviewTableClass, False))
            End If

            ' This closes the last section's table, or the empty one opened just above.
            sbReviewBuffer.Append(BuildGenerate.ReviewTableEnd())

            BuildReviewTable = sbReviewBuffer.ToString
        Else
            ' A zero or negative start or end ordinal yields no markup, and the scoring sections
            ' are not set up.
            BuildReviewTable = String.Empty
        End If

    End Function

    ''' <summary>
    ''' Returns the "DefaultSimulationFrameset" entry from the resources.
    ''' </summary>
    Private Function GetDefaultSimulationFrameset() As String
        Return Resources.GetResource("DefaultSimulationFrameset")
    End Function

    ''' <summary>
    ''' Builds the inline script and script tags for the page: an optional error-URL variable, an
    ''' optional liveApps object, then the ForceClose, Images and Page scripts in that order.
    ''' </summary>
    Private Function GetPageScript() As String
        Dim sbPageScript As New StringBuilder()
        If Not String.IsNullOrEmpty(ErrorUrl) Then
            ' The URL is placed inside the double-quoted JavaScript literal in URI-encoded form
            ' and restored by decodeURIComponent in the browser, so its raw characters never
            ' appear inside the quotes.
            sbPageScript.Append("<script>var vErrorUrl = decodeURIComponent(""")
            sbPageScript.Append(Utility.EncodeURIComponent(mstrErrorUrl))
            sbPageScript.Append(""");</script>")
            sbPageScript.Append(Utility.NewLine)
        End If

        ' The liveApps object carries the application type, the script count as total, and one
        ' entry per script.
        If Not (mstrLiveAppScripts Is Nothing) AndAlso mstrLiveAppScripts.Length > 0 Then
            sbPageScript.Append("<script>")
            sbPageScript.Append(Utility.NewLine)
            sbPageScript.Append("var liveApps = { application: """)
            sbPageScript.Append(mstrApplicationType)
            sbPageScript.Append(""", total:")
            sbPageScript.Append(mstrLiveAppScripts.Length)
            sbPageScript.Append(", scripts: new Array() };")
            sbPageScript.Append(Utility.NewLine)
            ' mintLiveScriptItemIndex and mstrLiveAppContainer are read at the same index as
            ' mstrLiveAppScripts, so each must have at least as many entries. Each entry's score
            ' starts as an empty string.
            For i As Integer = 0 To mstrLiveAppScripts.Length - 1
                sbPageScript.Append("liveApps.scripts[")
                sbPageScript.Append(i)
                sbPageScript.Append("] = { script: decodeURIComponent(""")
                sbPageScript.Append(PublicUtility.JavascriptEncodeURIComponent(mstrLiveAppScripts(i)))
                sbPageScript.Append(""")")
                sbPageScript.Append(", item: ")
                sbPageScript.Append(mintLiveScriptItemIndex(i))
                sbPageScript.Append(", container: decodeURIComponent(""")
                sbPageScript.Append(PublicUtility.JavascriptEncodeURIComponent(mstrLiveAppContainer(i)))
                sbPageScript.Append("""), score: """"}")
                sbPageScript.Append(";")
                sbPageScript.Append(Utility.NewLine)
            Next
            sbPageScript.Append("</script>")
            sbPageScript.Append(Utility.NewLine)
        End If

        ' IgnoreCache is passed to every tag, so all three scripts are requested with the same
        ' caching behavior.
        sbPageScript.Append(Utility.CreateDynamicScriptTag("scripts/ForceClose.js", IgnoreCache))
        sbPageScript.Append(Utility.NewLine)
        sbPageScript.Append(Utility.CreateDynamicScriptTag("scripts/Images.js", IgnoreCache))
        sbPageScript.Append(Utility.NewLine)
        sbPageScript.Append(Utility.CreateDynamicScriptTag("scripts/Page.js", IgnoreCache))
        sbPageScript.Append(Utility.NewLine)
        GetPageScript = sbPageScript.ToString()
    End Function

    ''' <summary>
    ''' The DisableHighlighting script is added only when no live application was processed;
    ''' otherwise an empty string is returned.
    ''' </summary>
    Private Function GetDisableHighlightingScript() As String
        If Not mblnProcessedLiveApp Then
            Return Utility.CreateDynamicScriptTag("scripts/DisableHighlighting.js", IgnoreCache)
        Else
            Return String.Empty
        End If
    End Function

#End Region

End Class
