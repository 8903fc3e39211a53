' Part of the Navigator class that records item answers, adjusts the timers held in the result
' XML, stores variables sent with a request, and writes the current page's marks and survey
' answers into the result document. The timer methods walk the timed Group and Item elements under
' Props in TestXml, find the matching element in ResultXml, and rewrite either its
' MaxTime/TimeRemaining pair or its MCT/CTR pair. UpdateReadOnlyResult drives one request: it
' calls InternalLoad before reading the result document, then UpdateVariables, then the per-item
' marks, then AddPageActions, and it calls SaveFormativeItemAnswers only when something changed.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Xml
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities
Imports System.Collections.Generic
Imports System.Linq
Partial Public Class Navigator


    ''' <summary>
    ''' Diagnostic is always overwritten, but Answer is set only for the listed types; LAB,
    ''' CUSTOMITEM, CUSTOMREVIEW and any unlisted type keep their previous Answer. The type is
    ''' compared after ToUpperInvariant, so "essay" and "Essay" both match, and ItemType must not be
    ''' Nothing.
    ''' </summary>
    Private Sub SetAnswer(ByVal objItem As Item, ByVal strAnswer As String, ByVal strDiagnosticCode As String)
        objItem.Diagnostic = strDiagnosticCode
        Select Case objItem.ItemType.ToUpperInvariant
            Case "MULTIPLECHOICE"
                objItem.Answer = strAnswer
            Case "ESSAY", "ESSAYSELECT", "COMMENT", "LIVEAPPLICATION", "EXTERNAL"
                objItem.Answer = strAnswer
                ' DiagnosticCode changes only for these essay-like types and only when a code is
                ' given, so an empty or Nothing code keeps the value already stored.
                If Not String.IsNullOrEmpty(strDiagnosticCode) Then
                    objItem.DiagnosticCode = strDiagnosticCode
                End If
            Case "INPUTNUMBER", "INPUTTEXT", "SHORTANSWER"
                objItem.Answer = strAnswer
            Case "POINTCLICK", "OPTIONSELECT", "PASSAGESELECT", "PASSAGEHIGHLIGHT", "MATRIX", "MATCHING", _
                 "INSERTSENTENCE", "HOTAREA", "DRAGDROP", "BUILDLIST", "ACTIVESCREEN", "PROGRAMMING", "ACTIVEAREA", _
                 "INTERLINEAR", "WORDSELECT", "GRIDDEDRESPONSE", "SEQUENCING"
                objItem.Answer = strAnswer
            Case "INPUTFRACTION"
                objItem.Answer = strAnswer
            Case "HTMLSIMULATION", "SIMULATIONHOST", "REMOTEITEM"
                objItem.Answer = strAnswer
            Case "LAB"

            Case "CUSTOMITEM"

            Case "CUSTOMREVIEW"

        End Select
    End Sub


#Region "Time"

    ''' <summary>
    ''' Shifts the current timer values by changeTime and clamps each at 0; elapsed time is not
    ''' kept. CommentMode picks the pair: MaxTime/TimeRemaining outside comment mode, MCT/CTR inside
    ''' it, so only one pair per element is touched in a call.
    ''' </summary>
    Public Sub ApplyTimeChange(ByVal changeTime As Long)
        Dim typeXmlElement As XmlElement
        Dim objResultElement As XmlElement
        Dim blnInComment As Boolean
        Dim lngMaxTime As Long
        Dim lngTimeRemaining As Long
        Dim lngTime As Long
        Dim lngChangeTime As Long
        Dim lngChangeTimeRemaining As Long

        blnInComment = CommentMode

        ' Selects Group and Item children of Props whose ITM is not 1 and that define either
        ' timing pair in the test document; the result element is still checked for its own
        ' attributes below.
        For Each typeXmlElement In TestXml.DocumentElement.SelectNodes("Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1) and ((@TimeRemaining and @MaxTime) or (@MCT and @CTR))]")
            ' Elements with no matching result element are skipped.
            objResultElement = VELTADORUtility.GetResultElement(typeXmlElement, ResultXml, True)

            If objResultElement Is Nothing = False Then

                If objResultElement.HasAttribute("MaxTime") = True Then
                    If blnInComment = False Then
                        lngMaxTime = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objResultElement, "MaxTime", "0"))
                        lngTimeRemaining = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objResultElement, "TimeRemaining", "0"))

                        ' Example: MaxTime 600, TimeRemaining 200 and changeTime -300 give MaxTime
                        ' 300 and TimeRemaining 0, because 200 - 300 = -100 is clamped to 0.
                        lngChangeTime = Math.Max(lngMaxTime + changeTime, 0)
                        lngChangeTimeRemaining = Math.Max(lngTimeRemaining + changeTime, 0)

                        'update the values                        
                        VELTADORUtility.SetAttributeValue(objResultElement, "MaxTime", lngChangeTime.ToString())
                        VELTADORUtility.SetAttributeValue(objResultElement, "TimeRemaining", lngChangeTimeRemaining.ToString())
                    End If
                End If

                If objResultElement.HasAttribute("MCT") = True Then
                    If blnInComment = True Then
                        lngTime = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objResultElement, "MCT", "0"))
                        lngMaxTime = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objResultElement, "CTR", "0"))

                        lngChangeTime = Math.Max(lngTime + changeTime, 0)
                        lngChangeTimeRemaining = Math.Max(lngMaxTime + changeTime, 0)

                        'update the values                        
                        VELTADORUtility.SetAttributeValue(objResultElement, "MCT", lngChangeTime.ToString())
                        VELTADORUtility.SetAttributeValue(objResultElement, "CTR", lngChangeTimeRemaining.ToString())
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike ApplyTimeChange, this keeps the time already used fixed: used = MaxTime -
    ''' TimeRemaining, MaxTime grows by timeToAdd, and TimeRemaining becomes the new MaxTime minus
    ''' used, clamped at 0. CommentMode picks the pair the same way.
    ''' </summary>
    Public Sub AddTime(ByVal timeToAdd As Long)
        Dim typeXmlElement As XmlElement
        Dim objResultElement As XmlElement
        Dim blnInComment As Boolean
        Dim dblMaxTime As Double
        Dim dblTimeRemaining As Double
        Dim lngOriginalTimeDuration As Long
        Dim lngNewMaxTime As Long
        Dim lngNewTimeRemaining As Long

        blnInComment = CommentMode

        For Each typeXmlElement In TestXml.DocumentElement.SelectNodes("Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1) and ((@TimeRemaining and @MaxTime) or (@MCT and @CTR))]")
            objResultElement = VELTADORUtility.GetResultElement(typeXmlElement, ResultXml, True)

            If objResultElement Is Nothing = False Then

                If objResultElement.HasAttribute("MaxTime") = True Then
                    If blnInComment = False Then
                        dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MaxTime", "0"))
                        dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "TimeRemaining", "0"))

                        ' Values are read as Double and rounded half away from zero, so a stored
                        ' 12.5 counts as 13 before the result is written back as a whole number.
                        lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                        lngNewMaxTime = Convert.ToInt64(Math.Round(dblMaxTime + timeToAdd, 0, MidpointRounding.AwayFromZero))
                        ' Example: MaxTime 600, TimeRemaining 250 gives used 350; adding 120
                        ' yields MaxTime 720 and TimeRemaining 370. Adding -400 yields MaxTime 200
                        ' and TimeRemaining 0. Only TimeRemaining is clamped, not MaxTime.
                        lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                        'update the values                        
                        VELTADORUtility.SetAttributeValue(objResultElement, "MaxTime", lngNewMaxTime.ToString())
                        VELTADORUtility.SetAttributeValue(objResultElement, "TimeRemaining", lngNewTimeRemaining.ToString())
                    End If
                End If

                If objResultElement.HasAttribute("MCT") = True Then
                    If blnInComment = True Then
                        dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MCT", "0"))
                        dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "CTR", "0"))

                        lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                        lngNewMaxTime = Convert.ToInt64(Math.Round(dblMaxTime + timeToAdd, 0, MidpointRounding.AwayFromZero))
                        lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                        'update the values                        
                        VELTADORUtility.SetAttributeValue(objResultElement, "MCT", lngNewMaxTime.ToString())
                        VELTADORUtility.SetAttributeValue(objResultElement, "CTR", lngNewTimeRemaining.ToString())
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the specified amount of time to the current item's timer
    ''' </summary>
    ''' <param name="timeToAdd">The amount of time to be added</param>
    Public Sub AddToCurrentTime(ByVal timeToAdd As Long)
        Dim objResultElement As XmlElement
        Dim blnInComment As Boolean
        Dim dblMaxTime As Double
        Dim dblTimeRemaining As Double
        Dim lngOriginalTimeDuration As Long
        Dim lngNewMaxTime As Long
        Dim lngNewTimeRemaining As Long

        ' Applies the same used-time-preserving change as AddTime, but only to the current
        ' element's result and then to its enclosing containers in turn. Nothing is done when
        ' there is no current element.
        blnInComment = CommentMode
        If Not mobjCurrentXMLElement Is Nothing Then
            objResultElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, ResultXml, True)
            Do
                If objResultElement Is Nothing = False Then

                    If objResultElement.HasAttribute("MaxTime") = True Then
                        If blnInComment = False Then
                            dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MaxTime", "0"))
                            dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "TimeRemaining", "0"))

                            lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                            lngNewMaxTime = Convert.ToInt64(Math.Round(dblMaxTime + timeToAdd, 0, MidpointRounding.AwayFromZero))
                            lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                            'update the values                        
                            VELTADORUtility.SetAttributeValue(objResultElement, "MaxTime", lngNewMaxTime.ToString())
                            VELTADORUtility.SetAttributeValue(objResultElement, "TimeRemaining", lngNewTimeRemaining.ToString())
                        End If
                    End If

                    If objResultElement.HasAttribute("MCT") = True Then
                        If blnInComment = True Then
                            dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MCT", "0"))
                            dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "CTR", "0"))

                            lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                            lngNewMaxTime = Convert.ToInt64(Math.Round(dblMaxTime + timeToAdd, 0, MidpointRounding.AwayFromZero))
                            lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                            'update the values                        
                            VELTADORUtility.SetAttributeValue(objResultElement, "MCT", lngNewMaxTime.ToString())
                            VELTADORUtility.SetAttributeValue(objResultElement, "CTR", lngNewTimeRemaining.ToString())
                        End If
                    End If
                End If

                'move up to the next parent container if the time was not expired
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "EFPT", "0")) = 0 Then
                    ' Reached when EFPT reads 0, which includes a missing attribute; the parent
                    ' container is adjusted on the next pass, so extra time given to an item also
                    ' extends the groups around it.
                    objResultElement = VELTADORUtility.GetParentElement(objResultElement)
                Else
                    ' A nonzero EFPT ends the walk after this element has already been adjusted,
                    ' so its ancestors keep their times.
                    objResultElement = Nothing
                End If
            Loop While objResultElement Is Nothing = False
        End If
    End Sub

    ''' <summary>
    ''' Rescales every timed element from the test document's own MaxTime or MCT times the factor,
    ''' keeping the time already used. Both pairs are updated whatever CommentMode is. A factor
    ''' equal to the current TimeFactor, or below 0, leaves everything untouched, including TF.
    ''' </summary>
    Public Sub ApplyTimeFactor(ByVal newTimeFactor As Double)
        Dim typeXmlElement As XmlElement
        Dim objResultElement As XmlElement

        'Only apply new time factor if it's Different and >= 0
        If newTimeFactor <> Me.TimeFactor AndAlso newTimeFactor >= 0 Then

            Select Case newTimeFactor
                Case Is < 0

                ' A factor of 0 turns Timing off and records the factor, but no timer values
                ' change; TF is still written after the Select.
                Case 0
                    'Stop Timer.  Do not mess with the time in any way.
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "Timing", "False")
                    Me.mdblAppliedTimeFactor = newTimeFactor
                ' Any positive factor turns Timing back on before recomputing, so going from 0 to
                ' a positive factor resumes timing.
                Case Else
                    'Ensure that Timing is set to True
                    VELTADOR.Storage.VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "Timing", "True")
                    Me.mdblAppliedTimeFactor = newTimeFactor

                    'Get all Item Nodes with Time (includes Items with MCT/CTR and Items with MaxTime/TimeRemaining)
                    For Each typeXmlElement In Me.TestXml.DocumentElement.SelectNodes("Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1) and ((@TimeRemaining and @MaxTime) or (@MCT and @CTR))]")
                        'Get the matching result node
                        objResultElement = VELTADORUtility.GetResultElement(typeXmlElement, Me.ResultXml, True)
                        If objResultElement Is Nothing = False Then
                            'Recalculate MaxTime/TimeRemaining
                            If objResultElement.HasAttribute("MaxTime") = True Then
                                Dim lngOriginalTimeDuration As Long
                                Dim lngNewMaxTime As Long
                                Dim lngNewTimeRemaining As Long

                                Dim dblMaxTime As Double
                                Dim dblTimeRemaining As Double

                                dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MaxTime", "0"))
                                dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "TimeRemaining", "0"))

                                lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                                ' The base is the test element's MaxTime, not the result's, so
                                ' factors do not compound: a test MaxTime of 600 with factor 1.5
                                ' gives 900, and a later factor 2 gives 1200, not 1800. Earlier
                                ' AddTime or ApplyTimeChange changes to MaxTime are dropped here,
                                ' though the time used is carried over.
                                lngNewMaxTime = Convert.ToInt64(Math.Round(Convert.ToDouble(VELTADORUtility.GetAttributeValue(typeXmlElement, "MaxTime", "0")) * newTimeFactor, 0, MidpointRounding.AwayFromZero))
                                ' Example: result MaxTime 600, TimeRemaining 400 gives used 200;
                                ' with test MaxTime 600 and factor 1.5 the new MaxTime is 900 and
                                ' TimeRemaining 700.
                                lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                                'update the values                        
                                VELTADORUtility.SetAttributeValue(objResultElement, "MaxTime", lngNewMaxTime.ToString())
                                VELTADORUtility.SetAttributeValue(objResultElement, "TimeRemaining", lngNewTimeRemaining.ToString())
                            End If

                            If objResultElement.HasAttribute("MCT") Then
                                Dim lngOriginalTimeDuration As Long
                                Dim lngNewMaxTime As Long
                                Dim lngNewTimeRemaining As Long

                                Dim dblMaxTime As Double
                                Dim dblTimeRemaining As Double

                                dblMaxTime = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "MCT", "0"))
                                dblTimeRemaining = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "CTR", "0"))

                                lngOriginalTimeDuration = Convert.ToInt64(Math.Round(dblMaxTime - dblTimeRemaining, 0, MidpointRounding.AwayFromZero))
                                ' Same rescaling for the MCT/CTR pair, again based on the test
                                ' document's MCT.
                                lngNewMaxTime = Convert.ToInt64(Math.Round(Convert.ToDouble(VELTADORUtility.GetAttributeValue(typeXmlElement, "MCT", "0")) * newTimeFactor, 0, MidpointRounding.AwayFromZero))
                                lngNewTimeRemaining = Math.Max(lngNewMaxTime - lngOriginalTimeDuration, 0)

                                'update the values                        
                                VELTADORUtility.SetAttributeValue(objResultElement, "MCT", lngNewMaxTime.ToString())
                                VELTADORUtility.SetAttributeValue(objResultElement, "CTR", lngNewTimeRemaining.ToString())
                            End If
                        End If
                    Next
            End Select


            'Store the new TF in the Results
            VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "TF", newTimeFactor.ToString)

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Parses the request's Variables string, shaped as key=value pairs separated by commas, and
    ''' upserts each pair into Variables/Variable elements of the result document with Key and Value
    ''' attributes.
    ''' </summary>
    Private Sub UpdateVariables()
        Dim objResultDocumentElement As XmlElement
        Dim strRawVariableData As String
        Dim arrayVariableData As String()
        Dim objTestVariablesElement As XmlElement
        Dim variableKey As String
        Dim variableValue As String
        Dim keyPair As String()
        Dim variableElement As XmlElement

        objResultDocumentElement = mobjResultXml.DocumentElement
        strRawVariableData = mobjRequest.Variables

        If String.IsNullOrEmpty(strRawVariableData) = False Then
            ' Splitting on ',' and '=' happens before URI decoding, so an encoded comma or equals
            ' sign inside a key or value survives as data.
            arrayVariableData = strRawVariableData.Split(",".ToCharArray)
            If arrayVariableData.Length > 0 Then
                'We have some variable data, so ensure we have a Variables node
                objTestVariablesElement = CType(objResultDocumentElement.SelectSingleNode("Variables"), XmlElement)
                If objTestVariablesElement Is Nothing = True Then
                    objTestVariablesElement = mobjResultXml.CreateElement("Variables")
                    objResultDocumentElement.AppendChild(objTestVariablesElement)
                End If

                'now add the variables to this node
                For Each keyValue As String In arrayVariableData
                    keyPair = keyValue.Split("=".ToCharArray)
                    ' Entries without exactly one '=' are skipped: "a" and "a=b=c" are ignored,
                    ' while "a=" stores an empty value.
                    If keyPair.Length = 2 Then
                        variableKey = Utility.DecodeURIComponent(keyPair(0))
                        variableValue = Utility.DecodeURIComponent(keyPair(1))

                        variableElement = Nothing
                        ' The first Variable with an equal Key is reused, so a key repeated in one
                        ' request, or sent again later, overwrites Value instead of adding another
                        ' element.
                        For Each candidateElement As XmlElement In objTestVariablesElement.SelectNodes("Variable")
                            If candidateElement.HasAttribute("Key") AndAlso candidateElement.GetAttribute("Key") = variableKey Then
                                variableElement = candidateElement
                                Exit For
                            End If
                        Next
                        If variableElement Is Nothing = True Then
                            variableElement = mobjResultXml.CreateElement("Variable")
                            objTestVariablesElement.AppendChild(variableElement)
                            VELTADORUtility.SetAttributeValue(variableElement, "Key", variableKey)
                        End If

                        VELTADORUtility.SetAttributeValue(variableElement, "Value", variableValue)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the readonly result with the results from the current item
    ''' </summary>
    ''' <param name="blnIntermediateSave">if set to <c>true</c> [BLN intermediate save].</param>
    ''' <param name="blnMarkCorrect">Flag that the response should be judged correct regardless of the response</param>
    ''' <param name="blnLanguageSwap">True when doing a language swap</param>
    ''' <param name="blnIsTimeoutCommand">Flag to indicate that this result is being entered as the result of fairplay timeout</param>
    Public Function UpdateReadOnlyResult(
                    Optional ByVal blnIntermediateSave As Boolean = False,
                    Optional ByVal blnMarkCorrect As Boolean = False,
                    Optional ByVal blnLanguageSwap As Boolean = False,
                    Optional ByVal blnIsTimeoutCommand As Boolean = False
                    ) As Boolean

        ' A non-empty DomcItem restricts the mark and survey updates to the single item with that
        ' exact ID (ordinal, case-sensitive) and skips AddPageActions.
        Dim blnIsLax As Boolean = (Not String.IsNullOrEmpty(mobjRequest.DomcItem))

        Dim objItemPage As Page = Nothing
        Dim objItem As Item = Nothing
        Dim objResultXmlDocumentElement As XmlElement = Nothing
        Dim arrResults As String() = Nothing
        Dim arrResultsUpperBound As Integer = 0

        Dim intIteration As Integer = 0
        Dim intItemIndex As Integer = 0
        Dim iResponseChanged As Boolean = False

        Dim strResults As String
        Dim blnPageMarkRequest As Boolean
        Dim blnItemMarkRequest As Boolean
        Dim strQSurveyAnswers As String


        'Initialize the results document.
        If mblnIgnoreUpdateResult = False Then

            ' Runs before mobjResultXml is read and before the request is validated.
            Call InternalLoad()

            objResultXmlDocumentElement = mobjResultXml.DocumentElement
            strResults = mobjRequest.CurrentItems
            ' An empty CurrentItems list is accepted only on the start request; any other request
            ' throws.
            If Me.IsStart = False AndAlso String.IsNullOrEmpty(strResults) = True Then
                Throw New Exception("Invalid request data!")
            End If

            'add the variables to the result
            Me.UpdateVariables()

            ' In review mode no marks or survey answers are recorded, but variables above and page
            ' actions below are still processed.
            If Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultXmlDocumentElement, "IsReview", "False")) = False Then
                'Not in review.
                'Now record the answers

                'Break the list into an array.  Format is (page Index), (item index)...(item index)...; Where there is 
                'always an episode, subtest, and page index present.
                arrResults = strResults.Split(",".ToCharArray())
                ' Split always yields at least one entry; for example "Q1,Q2" gives upper bound 1,
                ' and the loop below runs for iterations 1 and 2.
                arrResultsUpperBound = arrResults.GetUpperBound(0)

                If arrResultsUpperBound >= 0 Then
                    'Get the current page object
                    objItemPage = Me(arrResults)
                    ' The page found before any navigation is the one added to history.
                    objItemPage.AddToHistory()

                    ' When the page indexer returns False for the first entry, GoToItem moves
                    ' there and the page is resolved again, so the loop below reads items from the
                    ' new page.
                    If arrResults(0).Trim().Length <> 0 AndAlso Not objItemPage(arrResults(0)) Then

                        'We are now going to an item on a different page
                        GoToItem(arrResults(0))

                        'Get the new current page object
                        objItemPage = Me(arrResults)

                    End If

                Else
                    If Me.IsStart = False Then
                        Throw New Exception("Invalid request data!")
                    End If
                End If

                'Now collect the rationale data, if any
                Dim rationaleTimeSpent As Integer = mobjRequest.RationaleTimeSpent
                ' Only a positive rationale time is added; zero or negative values change nothing
                ' and do not count as a change.
                If rationaleTimeSpent > 0 Then
                    objItemPage.IncrementRationaleTimeSpent(rationaleTimeSpent)
                    iResponseChanged = True
                End If

                ' A page-level mark request overrides the per-item flags, so every item on the
                ' page is marked when it is set.
                blnPageMarkRequest = mobjRequest.MarkPage

                ' The request accessors take the 1-based iteration number, while arrResults is
                ' indexed from 0 with intIteration - 1.
                For intIteration = 1 To arrResultsUpperBound + 1
                    'Loop through each item.

                    intItemIndex = objItemPage.ItemIndex(arrResults(intIteration - 1))
                    ' Only indexes above 0 are used; an entry that resolves to 0 or less is
                    ' skipped.
                    If intItemIndex > 0 Then
                        objItem = CType(objItemPage.Items(intItemIndex), Item)

                        If blnIsLax = False OrElse objItem.ItemID.Equals(mobjRequest.DomcItem, StringComparison.Ordinal) = True Then

                            With objItem

                                blnItemMarkRequest = blnPageMarkRequest
                                If blnItemMarkRequest = False Then
                                    blnItemMarkRequest = mobjRequest.ItemMark(intIteration)
                                End If

                                ' iResponseChanged is raised only on an actual change, so
                                ' resending the same mark does not trigger a save.
                                If .IsMarked.Equals(blnItemMarkRequest) = False Then
                                    .IsMarked = blnItemMarkRequest
                                    iResponseChanged = True
                                End If

                                ' The comment mark has no page-level override and always comes
                                ' from the per-item request flag.
                                blnItemMarkRequest = mobjRequest.ItemMarkForComment(intIteration)
                                If .IsMarkedForComment.Equals(blnItemMarkRequest) = False Then
                                    .IsMarkedForComment = mobjRequest.ItemMarkForComment(intIteration)
                                    iResponseChanged = True
                                End If

                                strQSurveyAnswers = mobjRequest.QSurveyAnswers(intIteration)
                                ' Blank survey answers leave the stored ones in place and do not
                                ' count as a change; any non-blank value counts as a change even
                                ' if it equals the stored one.
                                If String.IsNullOrWhiteSpace(strQSurveyAnswers) = False Then
                                    .QSurveyAnswers = strQSurveyAnswers

                                    iResponseChanged = True
                                End If

                            End With
                        End If
                    End If
                Next

            End If

            ' Page actions are recorded whether or not the test is in review, but never in the
            ' single-item mode.
            If blnIsLax = False Then
                'The current page object is always added to the history.  This is done on the initial save from runner,
                'and as a result here on the additional saves.

                Call AddPageActions(mobjRequest.Actions)
            End If
        End If

        ' Formative answers are saved only when a mark, comment mark, survey answer or rationale
        ' time changed; when mblnIgnoreUpdateResult is True nothing is processed and False is
        ' returned.
        If iResponseChanged = True Then
            Call SaveFormativeItemAnswers()

        End If

        Return iResponseChanged

    End Function

End Class
