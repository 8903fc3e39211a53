' Moves the current position through a result XML document and rebuilds an answer sheet from
' stored responses. Navigate reads the saved position and review state from attributes on the
' result root. It picks the next result element for the requested direction and, when a
' caller-driven review runs out of elements, returns to the recorded caller. It then maps that
' element to its test element in mobjCurrentXMLElement and passes the old and new positions to
' CheckCriticalSectionFailure and CheckCompleteManualItems, which act when a section or group is
' left. GetAnswerSheetXML separately merges each item's stored answer and mark into the answer
' sheet XML for a form.
#Region " Imports "

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports VELTADOR.Exceptions
Imports VELTADOR.Presentation.RulesEngine
Imports VELTADOR.Storage
Imports BRIDATOR.Data
Imports BRIDATOR.Utilities


#End Region

Partial Public Class Navigator

#Region " Internally Accessible Methods and Properties "

#Region " Fields "


#End Region

#End Region

#Region " Internally Available Methods and Properties "

#Region " Methods "

    ''' <summary>
    ''' The state this method relies on is kept as attributes on the result root (Cur, IsReview,
    ''' RTC, ReviewMode, RD, RR, RSI, CIR, Caller, RE, LNI, AllowPrevious). Each call therefore
    ''' restores that state, moves, and writes it back for the next call. strTarget and
    ''' rtcReviewCaller are read only by the review directions; all other directions ignore them.
    ''' </summary>
    Public Sub Navigate( _
    Optional ByVal enDirection As EnumNavigation = EnumNavigation.enStart, _
    Optional ByVal strTarget As String = "", _
    Optional ByVal rtcReviewCaller As EnumReviewToCaller = EnumReviewToCaller.Normal)

        ' Result-document element being positioned; it starts as the element addressed by Cur,
        ' each direction case may replace it, and Nothing means no element was found.
        Dim objCurrentNode As XmlElement = Nothing

        Dim objResultNode As XmlElement = Nothing

        Dim objSectionStartNode As XmlElement = Nothing

        Dim objGroupNode As XmlElement = Nothing

        Dim objGroupList As XmlNodeList = Nothing

        Dim objParentNode As XmlElement = Nothing

        ' Loop-exit flag shared by the two section-walking cases; each of them resets it to False
        ' before walking.
        Dim blnPerformExitSection As Boolean

        Dim strParentQuery As String = Nothing

        ' Whether a caller-driven review was started from inside another review, taken from CIR;
        ' it decides between SetReviewMode and UnsetReviewMode when control goes back to the
        ' caller.
        Dim blnIncludeReports As Boolean

        ' Keeps the test element that was current before this call, so the section checks near the
        ' end can compare old and new positions after the direction cases have replaced
        ' mobjCurrentXMLElement.
        Dim objCheckCriticalFailureOriginalElement As XmlElement

        ' Pipe-separated parts of the root TD attribute, used only by the retry case to recompute
        ' an item's time limit.
        Dim arrTimeSplit() As String

        ' Holds the item's UDT value ("0" when missing), which chooses the TD part used for the
        ' retry time limit.
        Dim strItemKey As String = Nothing

        ' XPath of the current result element taken from Cur; it is also written to Caller when a
        ' review is entered, so that position can be restored afterwards.
        Dim strQuickItemProperty As String = Nothing

        ' Loading runs before any document is read here; mblnNavigated is set even if a later step
        ' throws.
        InternalLoad()
        mblnNavigated = True

        objCheckCriticalFailureOriginalElement = mobjCurrentXMLElement

        ' XmlElement.GetAttribute returns an empty string for a missing attribute, so an empty Cur
        ' means there is no saved position and the reset branch below runs.
        strQuickItemProperty = "" & mobjResultXml.DocumentElement.GetAttribute("Cur")

        If strQuickItemProperty.Length <> 0 Then
            objCurrentNode = DirectCast(mobjResultXml.SelectSingleNode(strQuickItemProperty), XmlElement)

            ' A missing UIName falls back to the default interface path, so mstrPreviousUI is
            ' never left empty in this branch.
            mstrPreviousUI = VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "UIName", "")
            If mstrPreviousUI.Length = 0 Then mstrPreviousUI = "DefaultUserInterface\DefaultUserInterface"

            ' Frame and passage are captured only outside review; during review these fields keep
            ' whatever values they already held. Backslashes become forward slashes, so an
            ' inherited URID of a\b is stored as a/b.
            If Not Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "IsReview", "False")) Then
                Dim objTestNode As XmlElement = VELTADORUtility.GetTestElement(objCurrentNode, Me.TestXml, True)
                ' An Item reads its URID from its parent test element while a group reads it from
                ' itself, so items share the frame of their containing group.
                If objCurrentNode.Name.Equals("Item", StringComparison.Ordinal) Then
                    mstrPreviousFrame = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objTestNode), "URID").Replace("\"c, "/"c)
                Else
                    mstrPreviousFrame = VELTADORUtility.GetInheritedAttribute(objTestNode, "URID").Replace("\"c, "/"c)
                End If

                ' PassageURID follows the same item-versus-group rule as URID above.
                If objCurrentNode.Name.Equals("Item", StringComparison.Ordinal) Then
                    mstrPreviousPassage = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objTestNode), "PassageURID").Replace("\"c, "/"c)
                Else
                    mstrPreviousPassage = VELTADORUtility.GetInheritedAttribute(objTestNode, "PassageURID").Replace("\"c, "/"c)
                End If
            End If
        Else
            ' With no saved position every previous-page field is cleared, so values from an
            ' earlier call are not carried over.
            objCurrentNode = Nothing
            mstrPreviousUI = ""
            mstrPreviousFrame = ""
            mstrPreviousPassage = ""
        End If

        ' The root Result element is read for control attributes here and written back to by the
        ' cases below.
        objResultNode = Me.mobjResultXml.DocumentElement

        ' Get review control attributes from the <Result> node
        mblnIsReview = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultNode, "IsReview", "False"))
        ' Both values are stored as integers; a missing attribute gives 0 through the "0" default,
        ' while a non-numeric value makes Convert.ToInt32 throw.
        mrtcReviewToCaller = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultNode, "RTC", "0")), EnumReviewToCaller)
        mreviewMode = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultNode, "ReviewMode", "0")), ReviewNavigationModes)
        ' The comparison flags are cleared on every call and re-enabled only when the restored
        ' caller type is Reporting or Specified.
        mblnCompareReportingGroups = False
        mblnCompareItemList = False
        Select Case mrtcReviewToCaller
            Case EnumReviewToCaller.Delivery
                mstrReviewDelivery = VELTADORUtility.GetAttributeValue(objResultNode, "RD", "")
                mstrReviewCaller = VELTADORUtility.GetAttributeValue(objResultNode, "Caller", "")
            Case EnumReviewToCaller.Reporting
                ' RR is a "~~"-joined list; RemoveEmptyEntries turns "A~~B" into {A, B} and an
                ' empty attribute into an empty array.
                mstrReviewReports = VELTADORUtility.GetAttributeValue(objResultNode, "RR", "").Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                mstrReviewCaller = VELTADORUtility.GetAttributeValue(objResultNode, "Caller", "")
                blnIncludeReports = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultNode, "CIR", "False"))
                mblnCompareReportingGroups = True
            Case EnumReviewToCaller.Specified
                mstrReviewItems = VELTADORUtility.GetAttributeValue(objResultNode, "RSI", "").Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                mstrReviewCaller = VELTADORUtility.GetAttributeValue(objResultNode, "Caller", "")
                blnIncludeReports = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultNode, "CIR", "False"))
                mblnCompareItemList = True
                ' A Specified review that lands on the start page without a start error is
                ' rewritten as a return. The check just below then turns it into a review, which
                ' leads back to the caller.
                If Me.IsStart AndAlso Not Me.IsStartError Then enDirection = EnumNavigation.enReturn
        End Select

        ' A pending key target wins over the requested direction. The early exit skips everything
        ' after the switch, so no critical-section check, AllowPrevious update or UI refresh
        ' happens on this path.
        If Not (String.IsNullOrEmpty(mstrNavigateTo)) Then
            Me.GoToElementByKey(mstrNavigateTo)
            Exit Sub
        End If

        ' While any caller-driven review is active, a return becomes enReview. For a non-Normal
        ' caller that case yields Nothing, which sends control to the caller-return block after
        ' the switch.
        If enDirection = EnumNavigation.enReturn AndAlso mrtcReviewToCaller <> EnumReviewToCaller.Normal Then enDirection = EnumNavigation.enReview

        Select Case enDirection
            Case EnumNavigation.enRefresh
                'page refresh
                If objCurrentNode Is Nothing Then
                    ' A refresh keeps the saved element; only when there is no saved position does
                    ' it start from the root group, the Group without a Parent attribute.
                    objCurrentNode = MoveToStart(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement))
                End If

            Case EnumNavigation.enStart
                'start test/review
                If Me.TestMode = EnumTestMode.etmReadOnlyReview Then
                    ' Read-only review always starts at the first question, even when a position
                    ' was saved.
                    objCurrentNode = MoveToFirstQuestion(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement))
                Else
                    If objCurrentNode Is Nothing Then
                        objCurrentNode = MoveToStart(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement))
                    Else
                        ' On this path objCurrentNode is kept, so the same element is rendered
                        ' again with the cleared UI attributes.
                        If CurrentPage.Items.Count > 0 Then
                            ' the user clicks New Test while on the final page of the
                            ' test.  The final page is rendered, the test is incomplete
                            ' but complete subsequent to the final page and the DE NEGTRANS
                            ' happens on click of New Test to set complete subsequently.
                            objResultNode.SetAttribute("UIType", "")
                            objResultNode.SetAttribute("UIName", "")
                            objResultNode.SetAttribute("RGFI", "")
                        Else
                            ' In review the move starts from the parent of the saved element, the
                            ' same rule the next and timeout directions use. True is passed as the
                            ' second MoveNext argument here, while enNext passes False.
                            If Not mblnIsReview Then
                                objCurrentNode = MoveNext(objCurrentNode, True, False, False)
                            Else
                                objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(objCurrentNode), True, False, False)
                            End If
                        End If
                    End If
                End If

            Case EnumNavigation.enReturn
                'back to last question, written response etc.
                Dim strLastPassage As String
                ' RE holds an XPath into the result document for a passage to come back to; an
                ' empty value means a plain step back.
                strLastPassage = VELTADORUtility.GetAttributeValue(objResultNode, "RE", "")
                If strLastPassage.Length <> 0 Then
                    Dim objResultPassage As XmlElement
                    objResultPassage = DirectCast(ResultXml.SelectSingleNode(strLastPassage), XmlElement)
                    If objResultPassage IsNot Nothing Then
                        ' GoToElementByKey changes mobjCurrentXMLElement, which is then mapped
                        ' back to its result element. If that mapping or the RE lookup finds
                        ' nothing, the code falls back to MovePrevious.
                        GoToElementByKey(objResultPassage.GetAttribute("Key"))
                        objCurrentNode = VELTADORUtility.GetResultElement(Me.mobjCurrentXMLElement, Me.ResultXml, True)
                        If objCurrentNode Is Nothing Then
                            objCurrentNode = MovePrevious(objCurrentNode, False, False)
                        End If
                    Else
                        objCurrentNode = MovePrevious(objCurrentNode, False, False)
                    End If
                    ' Blank out RE so I won't return to that passage later
                    objResultNode.SetAttribute("RE", "")
                    ' LNI, which the Specified review setup writes, is cleared together with RE so
                    ' that a later return reuses neither.
                    objResultNode.SetAttribute("LNI", "")
                Else
                    'back to last item
                    objCurrentNode = MovePrevious(objCurrentNode, False, False)
                End If

            Case EnumNavigation.enNext
                'call next (used for generic items only)
                If Not mblnIsReview Then
                    objCurrentNode = MoveNext(objCurrentNode, False, False, False)
                Else
                    objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(objCurrentNode), False, False, False)
                End If

            Case EnumNavigation.enTimeout
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                'timeout
                UnsetReviewMode()
                ' In comment mode the MCT attribute is used as the time limit instead of MaxTime.
                Dim strTestAttribute As String = "MaxTime"

                If Me.CommentMode Then
                    strTestAttribute = "MCT"
                End If

                ' When an element carrying the limit attribute is found, MoveNext starts from that
                ' element's parent rather than from the current node. Otherwise the move follows
                ' the same review rule as enNext.
                Dim elementWithTimeout As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(objCurrentNode, strTestAttribute)

                If Not elementWithTimeout Is Nothing Then
                    objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(elementWithTimeout), True, False, False)
                Else
                    If Not mblnIsReview Then
                        objCurrentNode = MoveNext(objCurrentNode, True, False, False)
                    Else
                        objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(objCurrentNode), True, False, False)
                    End If
                End If

            Case EnumNavigation.enPrevious
                'move back one item
                If Convert.ToBoolean(ResultXml.DocumentElement.GetAttribute("AllowPrevious")) Then
                    objCurrentNode = MovePrevious(objCurrentNode, False, False)
                End If

            ' Outside review the move starts two levels up, from the parent of the current
            ' element's parent; in review it starts one level up. If the current element or its
            ' parent is missing, the position stays where it was.
            Case EnumNavigation.enExitGroup
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                'exit group
                If mblnIsReview Then
                    objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(objCurrentNode), False, False, False)
                Else
                    If objCurrentNode IsNot Nothing Then
                        objParentNode = VELTADORUtility.GetParentElement(objCurrentNode)
                        If objParentNode IsNot Nothing Then
                            objCurrentNode = MoveNext(VELTADORUtility.GetParentElement(objParentNode), False, False, False)
                        End If
                    End If
                End If

            ' Both section cases walk upward from the starting group until they meet a Group whose
            ' OT equals ObjectType.Section. Reaching an element without a parent ends the walk
            ' with the position unchanged.
            Case EnumNavigation.enBeginningOfSection
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                ' Exit Current Section and go to the beginning of the next section
                blnPerformExitSection = False
                If mblnIsReview Then
                    objSectionStartNode = objCurrentNode
                    objGroupNode = objCurrentNode
                Else
                    If objCurrentNode IsNot Nothing Then
                        objGroupNode = VELTADORUtility.GetParentElement(objCurrentNode)
                        objSectionStartNode = objGroupNode
                    End If
                End If
                If objGroupNode IsNot Nothing Then
                    Do
                        objParentNode = VELTADORUtility.GetParentElement(objGroupNode)
                        If objParentNode IsNot Nothing Then
                            If objGroupNode.Name.Equals("Group", StringComparison.Ordinal) Then
                                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupNode, "OT", "0")) = ObjectType.Section Then
                                    ' The starting group is passed to SetCurrentElementToParent
                                    ' with Nothing before the move. The new element and its parent
                                    ' are passed only when MoveNext found an element. Unlike the
                                    ' exit-section case, the move starts from the section itself.
                                    SetCurrentElementToParent(objSectionStartNode, Nothing)
                                    objCurrentNode = MoveNext(objGroupNode, False, False, False)
                                    If Not objCurrentNode Is Nothing Then
                                        SetCurrentElementToParent(VELTADORUtility.GetParentElement(objCurrentNode), objCurrentNode)
                                    End If
                                    blnPerformExitSection = True
                                Else
                                    objGroupNode = VELTADORUtility.GetParentElement(objGroupNode)
                                End If
                            End If
                        Else
                            blnPerformExitSection = True
                        End If
                    Loop Until blnPerformExitSection
                End If

            Case EnumNavigation.enExitSection
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                'exit section
                blnPerformExitSection = False
                If mblnIsReview Then
                    objGroupNode = objCurrentNode
                Else
                    If objCurrentNode IsNot Nothing Then
                        objGroupNode = VELTADORUtility.GetParentElement(objCurrentNode)
                    End If
                End If
                If objGroupNode IsNot Nothing Then
                    Do
                        objParentNode = VELTADORUtility.GetParentElement(objGroupNode)
                        If objParentNode IsNot Nothing Then
                            If objGroupNode.Name.Equals("Group", StringComparison.Ordinal) Then
                                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroupNode, "OT", "0")) = ObjectType.Section Then
                                    ' Unlike the beginning-of-section case, review mode is unset
                                    ' here and the move starts from the section's parent. The
                                    ' section is passed to RemoveCurrentElementToChild only after
                                    ' the move.
                                    UnsetReviewMode()
                                    objCurrentNode = MoveNext(objParentNode, False, False, False)
                                    RemoveCurrentElementToChild(objGroupNode)
                                    blnPerformExitSection = True
                                Else
                                    objGroupNode = VELTADORUtility.GetParentElement(objGroupNode)
                                End If
                            End If
                        Else
                            blnPerformExitSection = True
                        End If
                    Loop Until blnPerformExitSection
                End If

            Case EnumNavigation.enFirstQuestion
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                ' RemoveAllCurrentNodes runs before jumping to the first question of the root
                ' group, as it also does before enLastQuestion.
                RemoveAllCurrentNodes()
                objCurrentNode = MoveToFirstQuestion(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement))

            Case EnumNavigation.enLastQuestionReview
                ' Go through all the sections; for each section, get the last question.
                ' For those that are missing a response, leave the item at the last question with the response.
                Dim objLastMissingQuestion As XmlElement = Nothing
                '  Get all of the sections
                objGroupList = mobjResultXml.SelectNodes("Result/Props/Group[@WR = 1 or @WR = 2]")
                ' The query carries a %parent% placeholder and is handed, with each group, to
                ' AnyChildElementMatchesQuery. The loop keeps the last matching group in document
                ' order: if G1 and G3 of G1, G2, G3 match, G3 is reviewed, and if none match the
                ' position is unchanged.
                strParentQuery = "Result/Props/Item[(@Parent='%parent%') and (@OT = '4')]"
                For Each objGroupNode In objGroupList
                    ' Look for any missing responses within the section
                    If Me.AnyChildElementMatchesQuery(objGroupNode, strParentQuery) Then
                        objLastMissingQuestion = objGroupNode
                    End If
                Next
                ' If there are any sections that are missing a question, go to that item
                If Not objLastMissingQuestion Is Nothing Then
                    objCurrentNode = MoveToReview(objLastMissingQuestion)
                End If

            Case EnumNavigation.enLastQuestion
                mstrPreviousFrame = ""
                mstrPreviousPassage = ""
                RemoveAllCurrentNodes()
                '  Get the last item/passage of the last section of the test
                objGroupList = Me.ResultXml.SelectNodes("Result/Props/*[((name()='Group' and @GFD=2) or (name()='Item' and @OT='4' and (not(@US) or @US=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0))) and (not(@Del) or @Del=0)]")
                ' Candidates are Groups with GFD 2 and Items with OT 4 that have no nonzero US,
                ' Tut or Svy, excluding any with a nonzero Del. The last one in document order
                ' becomes the target, and an empty list leaves no current element.
                If objGroupList.Count > 0 Then
                    objCurrentNode = GoToElement(DirectCast(objGroupList.Item(objGroupList.Count - 1), XmlElement))
                Else
                    objCurrentNode = Nothing
                End If

            Case EnumNavigation.enQuit
                'called in Netscape through history.  
                'We would go to the last real page but we are already in the locked down 
                'browser so we don't want that.  Quit back to launching location.
                Me.Quit()

            Case EnumNavigation.enReview
                'return to caller section if page section
                If mrtcReviewToCaller = EnumReviewToCaller.Normal Then
                    ' For a Normal review the move goes to the review page from the current
                    ' element's parent. Any other caller type yields Nothing, which the
                    ' caller-return block after the switch handles.
                    objCurrentNode = MoveToReview(VELTADORUtility.GetParentElement(objCurrentNode))
                Else
                    objCurrentNode = Nothing
                End If

            Case EnumNavigation.enRetry
                ' Don't retry when/where the best score is already received
                If Not objCurrentNode Is Nothing AndAlso _
                   Not Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentNode, "Correct", "0"))) AndAlso _
                   objCurrentNode.HasAttribute("ronly") Then
                    ' Retry applies only to an existing, incorrect item that still has ronly.
                    ' Example: Retries 1 with RetryCount 3 passes the check and Retries becomes 2,
                    ' while Retries 3 leaves the item untouched.
                    Dim intRetries As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentNode, "Retries", "0"))
                    If intRetries < Me.RetryCount Then
                        ' Move the current response into history before we reset it for this attempt
                        CurrentPage.AddToHistory()

                        ' Save the orginal score (raw score) from the first time a response is scored
                        Select Case intRetries
                            ' The original answer, date, correctness and raw score are copied only
                            ' on the first retry and only when RetryScore is 0, so later retries
                            ' never overwrite them.
                            Case 0
                                Select Case Me.RetryScore
                                    Case 0
                                        VELTADORUtility.SetAttributeValue(objCurrentNode, "origans", VELTADORUtility.GetAttributeValue(objCurrentNode, "ans", ""))
                                        VELTADORUtility.SetAttributeValue(objCurrentNode, "origdateans", VELTADORUtility.GetAttributeValue(objCurrentNode, "dateans", ""))
                                        VELTADORUtility.SetAttributeValue(objCurrentNode, "origCorrect", VELTADORUtility.GetAttributeValue(objCurrentNode, "Correct", ""))
                                        VELTADORUtility.SetAttributeValue(objCurrentNode, "origRawScore", VELTADORUtility.GetAttributeValue(objCurrentNode, "RawScore", ""))
                                End Select
                        End Select

                        ' increment retry score.
                        VELTADORUtility.SetAttributeValue(objCurrentNode, "Retries", (intRetries + 1).ToString())

                        ' Update point value back to "0"
                        VELTADORUtility.SetAttributeValue(objCurrentNode, "ans", "")
                        ' Removing ronly also means this case skips the item until ronly is set
                        ' again, because the entry condition requires that attribute.
                        VELTADORUtility.SetAttributeValue(objCurrentNode, "Correct", "0")
                        VELTADORUtility.SetAttributeValue(objCurrentNode, "RawScore", "0")
                        objCurrentNode.RemoveAttribute("ronly")

                        ' Update timer controls
                        arrTimeSplit = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TD", "").Split("|".ToCharArray())
                        ' UDT 1 takes the third TD part and UDT 2 the fourth; the number is
                        ' multiplied by 1000 and by TimeFactor, then rounded half away from zero.
                        ' Example: a part of 90 with TimeFactor 1.5 gives 135000, and a part of 1
                        ' with TimeFactor 1.0005 gives 1000.5, stored as 1001.
                        strItemKey = VELTADORUtility.GetAttributeValue(objCurrentNode, "UDT", "0")

                        If strItemKey.Equals("1") AndAlso arrTimeSplit IsNot Nothing AndAlso arrTimeSplit.Length > 2 AndAlso Utility.IsStringNumeric(arrTimeSplit(2), Nothing) Then
                            Dim strMaxTime As String = Convert.ToInt64(Math.Round(Convert.ToDouble(Convert.ToInt64(arrTimeSplit(2)) * 1000L, CultureInfo.InvariantCulture) * Me.TimeFactor, 0, MidpointRounding.AwayFromZero), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture).ToString()
                            VELTADORUtility.SetAttributeValue(objCurrentNode, "MaxTime", strMaxTime)
                            VELTADORUtility.SetAttributeValue(objCurrentNode, "TimeRemaining", strMaxTime)
                        ElseIf strItemKey.Equals("2") AndAlso arrTimeSplit IsNot Nothing AndAlso arrTimeSplit.Length > 3 AndAlso Utility.IsStringNumeric(arrTimeSplit(3), Nothing) Then
                            Dim strMaxTime As String = Convert.ToInt64(Math.Round(Convert.ToDouble(Convert.ToInt64(arrTimeSplit(3)) * 1000L, CultureInfo.InvariantCulture) * Me.TimeFactor, 0, MidpointRounding.AwayFromZero), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture).ToString()
                            VELTADORUtility.SetAttributeValue(objCurrentNode, "MaxTime", strMaxTime)
                            VELTADORUtility.SetAttributeValue(objCurrentNode, "TimeRemaining", strMaxTime)
                        Else
                            ' Any other UDT, or a missing or non-numeric TD part, falls through to
                            ' this branch, where TimeRemaining is reset from the item's existing
                            ' MaxTime if it has one.
                            Dim strMaxTime As String = VELTADORUtility.GetAttributeValue(objCurrentNode, "MaxTime", "")
                            If Not String.IsNullOrEmpty(strMaxTime) Then
                                VELTADORUtility.SetAttributeValue(objCurrentNode, "TimeRemaining", strMaxTime)
                            End If
                        End If
                    End If
                End If

            Case EnumNavigation.enReviewAll, EnumNavigation.enReviewIncomplete, EnumNavigation.enReviewMarked, EnumNavigation.enReviewForComment, EnumNavigation.enReviewMarkedForComment, EnumNavigation.enReviewMarkedAndCorrect, EnumNavigation.enReviewScored, EnumNavigation.enReviewIncorrect, EnumNavigation.enReviewCorrect, EnumNavigation.enReviewComplete, EnumNavigation.enReviewMarkedAndIncorrect

                Dim strSubItem As String = Nothing
                Dim intSlashPosition As Integer

                ' if we are currently in a reading passage for a modified review prompt, go to the last WR of the test
                If Not mblnIsReview _
                        AndAlso String.IsNullOrEmpty(strTarget) _
                        AndAlso rtcReviewCaller = EnumReviewToCaller.Normal _
                        AndAlso (enDirection = EnumNavigation.enReviewForComment OrElse enDirection = EnumNavigation.enReviewMarkedForComment) Then
                    ' This applies to a comment review started outside review with no target, and
                    ' looks for an element with WR 5 from the current node. If one is found it
                    ' becomes current and review mode is switched on. Otherwise the request
                    ' becomes a Delivery review of the form named by the root test group's Name.
                    Dim sectionToGoTo As XmlElement = VELTADORUtility.GetElementWithInheritedAttributeValue(objCurrentNode, "WR", "5", True, False)

                    If Not sectionToGoTo Is Nothing Then
                        objCurrentNode = sectionToGoTo
                        mblnIsReview = True
                    Else
                        rtcReviewCaller = EnumReviewToCaller.Delivery
                        strTarget = VELTADORUtility.GetAttributeValue(CType(Me.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "Name", "")
                    End If
                End If

                If Not mblnIsReview _
                        AndAlso String.IsNullOrEmpty(strTarget) _
                        AndAlso rtcReviewCaller = EnumReviewToCaller.Normal _
                        AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentNode, "OT", "0")) = ObjectType.Item_ScoreReport Then
                    ' A review requested from a score-report item is likewise turned into a
                    ' Delivery review of the root test group.
                    rtcReviewCaller = EnumReviewToCaller.Delivery
                    strTarget = VELTADORUtility.GetAttributeValue(CType(Me.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "Name", "")
                End If

                If Not String.IsNullOrEmpty(strTarget) Then
                    ' if we have a compound target (i.e. assessment/itemname) then parse it
                    intSlashPosition = strTarget.LastIndexOf("/", StringComparison.Ordinal)
                    If intSlashPosition <> -1 Then
                        strSubItem = strTarget.Substring(intSlashPosition + 1)
                        strTarget = strTarget.Substring(0, intSlashPosition)
                    End If
                End If

                ' AndAlso binds tighter than OrElse, so this branch runs when already in review,
                ' or when a target is given with a non-Normal caller. Any other request is treated
                ' as a security violation.
                If mblnIsReview OrElse Not String.IsNullOrEmpty(strTarget) AndAlso rtcReviewCaller <> EnumReviewToCaller.Normal Then
                    'we are only interested in the answered questions
                    RemoveAllCurrentNodes()

                    'get review mode
                    mreviewMode = CType((enDirection - 20), ReviewNavigationModes)

                    'if this is a review
                    'get the review to caller value
                    mrtcReviewToCaller = rtcReviewCaller
                    With objResultNode
                        Select Case mrtcReviewToCaller
                            Case EnumReviewToCaller.Normal

                            ' For Specified reviews, Caller and CIR are recorded only when Caller
                            ' is blank, so repeated requests keep the first caller; the other
                            ' caller types overwrite both on every call.
                            Case EnumReviewToCaller.Specified
                                If String.IsNullOrWhiteSpace(.GetAttribute("Caller")) Then
                                    .SetAttribute("Caller", strQuickItemProperty)
                                    blnIncludeReports = Me.mblnIsReview
                                    .SetAttribute("CIR", CStr(Me.mblnIsReview))
                                    mstrReviewCaller = strQuickItemProperty
                                End If
                            Case Else
                                'set caller
                                .SetAttribute("Caller", strQuickItemProperty)
                                blnIncludeReports = Me.mblnIsReview
                                .SetAttribute("CIR", CStr(Me.mblnIsReview))
                                mstrReviewCaller = strQuickItemProperty
                        End Select
                        ' mblnIsReview is cleared only after its value has been saved to CIR, so
                        ' CIR records whether this review started from inside another review.
                        mblnIsReview = False
                        .SetAttribute("ReviewMode", Convert.ToString(CInt(mreviewMode)))
                        .SetAttribute("IsReview", Me.mblnIsReview.ToString())
                        .SetAttribute("RTC", Convert.ToString(CInt(mrtcReviewToCaller)))
                        ' CPRI is emptied when a review starts and refilled near the end of
                        ' Navigate for modes other than 0 and 1.
                        .SetAttribute("CPRI", "")

                        Select Case Me.mrtcReviewToCaller
                            Case EnumReviewToCaller.Normal

                            Case EnumReviewToCaller.Delivery
                                ' The target "Form", in any letter case, selects the root test
                                ' group; any other target selects the group with that Name. The
                                ' result element's Key is saved to RD only when a group was found.
                                If String.Compare(strTarget, "Form", StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    objCurrentNode = VELTADORUtility.GetResultElement(DirectCast(TestXml.DocumentElement.SelectSingleNode("Props/Group[@Name='" + strTarget + "']"), XmlElement), ResultXml, True)
                                Else
                                    objCurrentNode = VELTADORUtility.GetResultElement(DirectCast(TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), ResultXml, True)
                                End If
                                If objCurrentNode IsNot Nothing Then
                                    mstrReviewDelivery = VELTADORUtility.GetAttributeValue(objCurrentNode, "Key", "")
                                    .SetAttribute("RD", mstrReviewDelivery)
                                End If
                            Case EnumReviewToCaller.Reporting
                                ' Splitting and rejoining drops empty entries from the scoring
                                ' list before it is stored in RR; the review then starts from the
                                ' root result group.
                                mstrReviewReports = Me.Scoring.GetReportIDList(strTarget).Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                                .SetAttribute("RR", String.Join("~~", mstrReviewReports))
                                objCurrentNode = DirectCast(.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
                                mblnCompareReportingGroups = True
                            Case EnumReviewToCaller.Specified
                                ' Specified targets are comma-separated item names: "I1,,I2"
                                ' becomes {I1, I2} and is stored as I1~~I2.
                                mstrReviewItems = strTarget.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                                .SetAttribute("RSI", String.Join("~~", mstrReviewItems))
                                ' The names are wrapped as "|I1|I2|" and each item's "|Name|" is
                                ' searched for in that string, so I1 does not match I10. [last()]
                                ' picks the last such item in document order, and LNI stores an
                                ' XPath to it by Key.
                                Dim lastItemNeeded As XmlElement = DirectCast(.SelectSingleNode($"Props/Item[contains('|{String.Join("|", mstrReviewItems)}|', concat('|', @Name, '|'))][last()]"), XmlElement)
                                If lastItemNeeded IsNot Nothing Then .SetAttribute("LNI", $"Result/Props/{lastItemNeeded.Name}[@Key = '{lastItemNeeded.GetAttribute("Key")}']")
                                objCurrentNode = DirectCast(.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
                                mblnCompareItemList = True
                        End Select
                    End With

                    ' Without a sub-item the review starts by moving on from the chosen group;
                    ' with one, GoToItem positions on it and its result element becomes current.
                    If String.IsNullOrEmpty(strSubItem) Then
                        objCurrentNode = MoveNext(objCurrentNode, False, False, False)
                    Else
                        Me.GoToItem(strSubItem)
                        objCurrentNode = VELTADORUtility.GetResultElement(Me.mobjCurrentXMLElement, Me.ResultXml, True)
                    End If

                    ' Nothing here skips the parent marking and the completion check; with a
                    ' non-Normal caller, the block after the switch then returns to the caller.
                    If objCurrentNode Is Nothing Then Exit Select

                    ' don't show page when reached in scripting
                    SetCurrentElementToParent(VELTADORUtility.GetParentElement(objCurrentNode), objCurrentNode)

                    ' if item is already complete go to next non answered item
                    If Me.IsComplete Then
                        Select Case Me.RestartInstruction
                            Case EnumRestartInstruction.LeaveCompleteAndSetReadOnly
                                ' the review pages are set read only so leaving complete here
                                ' is irrelevant.  a test/assessment is deemed complete by virtue
                                ' of the test completion status of not completed, not incomplete
                                ' and null.
                            Case EnumRestartInstruction.CompleteReadOnlyExceptEssaysAndAudioCapture
                                ' the review pages are set read only so leaving complete here
                                ' is irrelevant.  a test/assessment is deemed complete by virtue
                                ' of the test completion status of not completed, not incomplete
                                ' and null.
                            Case EnumRestartInstruction.SetIncomplete
                                If Me.ResultStartNumber > 1 Then CurrentPage.IncrementRestartCount()
                                Me.UncompleteTest()
                                Me.TestMode = EnumTestMode.etmNormal
                                mblnRestartTest = True
                            Case EnumRestartInstruction.LeaveComplete
                                ' the review pages are set read only so leaving complete here
                                ' is irrelevant.  a test/assessment is deemed complete by virtue
                                ' of the test completion status of not completed, not incomplete
                                ' and null.
                                Me.TestMode = EnumTestMode.etmNormal
                        End Select
                    End If
                Else
                    ' The flag is set before throwing, so it stays set for any code that catches
                    ' the exception.
                    mblnSecurityViolation = True
                    Throw New Exception("An unauthorized attempt was made to review items within an exam.")
                End If

        End Select

        ' A caller-driven review that produced no element ends here: the position moves back to
        ' the caller and review state is cleared. Current markers are removed only when a caller
        ' element exists.
        If mrtcReviewToCaller <> EnumReviewToCaller.Normal AndAlso objCurrentNode Is Nothing Then
            objCurrentNode = GetCaller()
            If objCurrentNode IsNot Nothing Then
                RemoveAllCurrentNodes()
            End If

            ' These resets happen whether or not a caller element was found.
            TestMode = EnumTestMode.etmNormal
            mreviewMode = ReviewNavigationModes.reviewNone
            mblnCompareReportingGroups = False
            mblnCompareItemList = False
            objResultNode.SetAttribute("ReviewMode", "0")

            ' CIR decides the mode left behind: a review started from inside review restores
            ' review mode, and any other review leaves it unset.
            If blnIncludeReports Then
                SetReviewMode(objResultNode)
            Else
                UnsetReviewMode()
            End If

            If objCurrentNode IsNot Nothing Then
                SetCurrentElementToParent(VELTADORUtility.GetParentElement(objCurrentNode), objCurrentNode)
            End If
            ' SetTestCurrent is called with the caller element even when that element is Nothing.
            SetTestCurrent(objCurrentNode)

        End If

        ' The final result element is mapped to the test document. The two section checks that
        ' follow compare it with the element saved at the start. The critical-section check can
        ' replace mobjCurrentXMLElement, and the manual-item check then sees the replacement.
        mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objCurrentNode, Me.TestXml, True)


        ' Determine if the test failed a Critical Section
        CheckCriticalSectionFailure(objCheckCriticalFailureOriginalElement, mobjCurrentXMLElement)

        ' Manual Items (Including Read Only items) in a section auto-complete when that section is completed
        CheckCompleteManualItems(objCheckCriticalFailureOriginalElement, mobjCurrentXMLElement)

        ' Back navigation is allowed only when MovePrevious, called with True as its second
        ' argument, finds an element; only whether it returns Nothing is used. Outside review the
        ' test element's AP attribute decides, defaulting to True; in any review mode the value is
        ' always True.
        If mobjCurrentXMLElement IsNot Nothing Then
            SetCommentMode()
            If MovePrevious(objCurrentNode, True, False) IsNot Nothing Then
                If mreviewMode = ReviewNavigationModes.reviewNone Then
                    objResultNode.SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "AP", "True"))
                Else
                    objResultNode.SetAttribute("AllowPrevious", "True")
                End If
            Else
                objResultNode.SetAttribute("AllowPrevious", "False")
            End If
        Else
            objResultNode.SetAttribute("AllowPrevious", "False")
        End If

        ' RNV defaults to 1, so only an explicit 0 sets Del to 4; otherwise an RNO of 1 sets Del
        ' to 10 and NRN to 1.
        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentNode, "RNV", "1")) = 0 Then
            VELTADORUtility.SetAttributeValue(objCurrentNode, "Del", Convert.ToString(4))
        Else
            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objCurrentNode, "RNO", "0")) = 1 Then
                VELTADORUtility.SetAttributeValue(objCurrentNode, "Del", Convert.ToString(10))
                VELTADORUtility.SetAttributeValue(objCurrentNode, "NRN", "1")
            End If
        End If

        ' Modes 0 and 1 leave CPRI as it is; every other mode records the current page's items in
        ' it.
        Select Case mreviewMode
            Case 0, 1

            Case Else
                objResultNode.SetAttribute("CPRI", Me.CurrentPage.CurrentItems)
        End Select

        ' The UI, the target variables and the seen date are set after every attribute write
        ' above.
        SetUI()

        'now set all the variables that refer to current position to that of the current object
        SetTargetVariables()

        'set question seen date
        SetQuestionSeenDate()
    End Sub

#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Acts when navigation leaves the element that GetElementWithInheritedAttributeValue returns
    ''' for CMI 1 from the old position. The new position's group is the element itself for a Group
    ''' and its parent otherwise. If that group differs from the marked one and is not inside it,
    ''' CompleteManualItems runs on the marked element's result node; moving within a subgroup of it
    ''' does nothing.
    ''' </summary>
    Friend Sub CheckCompleteManualItems(ByVal oldCurrent As XmlElement,
                                        ByVal newCurrent As XmlElement)
        ' If either side is Nothing, as after a move to no element, the check is skipped.
        If Not oldCurrent Is Nothing AndAlso Not newCurrent Is Nothing Then
            Dim oldTestNode As XmlElement = VELTADORUtility.GetTestElement(VELTADORUtility.GetElementWithInheritedAttributeValue(VELTADORUtility.GetResultElement(oldCurrent, Me.ResultXml, True), "CMI", "1", True, False), Me.TestXml, True)
            If Not oldTestNode Is Nothing Then
                Dim newTestNode As XmlElement
                If newCurrent.Name.Equals("Group", StringComparison.Ordinal) Then
                    newTestNode = VELTADORUtility.GetTestElement(VELTADORUtility.GetResultElement(newCurrent, Me.ResultXml, True), Me.TestXml, True)
                Else
                    newTestNode = VELTADORUtility.GetTestElement(VELTADORUtility.GetParentElement(VELTADORUtility.GetResultElement(newCurrent, Me.ResultXml, True)), Me.TestXml, True)
                End If
                If Not oldTestNode Is newTestNode AndAlso Not VELTADORUtility.IsElementWithinGroup(newTestNode, oldTestNode) Then
                    Me.CompleteManualItems(VELTADORUtility.GetResultElement(oldTestNode, Me.ResultXml, True))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the old position's section is marked Critical 1 and the new position lies in a
    ''' different section not nested inside it; that section's scoring result is then looked up by
    ''' Name. A failed section sets mblnFailedCriticalSection and a message in the current language.
    ''' It also moves to the first result Item whose OT is entPassageHTML, or failing that
    ''' entMRQFullScreen, and makes its test element current.
    ''' </summary>
    Friend Sub CheckCriticalSectionFailure(ByVal oldCurrent As XmlElement,
                                           ByVal newCurrent As XmlElement)

        If Not oldCurrent Is Nothing AndAlso Not newCurrent Is Nothing Then

            Dim objXmlOldTest As XmlElement = Nothing
            Dim objXmlNewTest As XmlElement = Nothing

            'get the old section node in the test
            objXmlOldTest = VELTADORUtility.GetTestElement(VELTADORUtility.GetSectionElement(VELTADORUtility.GetResultElement(oldCurrent, Me.ResultXml, True)), Me.TestXml, True)

            'if the node is critical then continue
            If Not objXmlOldTest Is Nothing AndAlso VELTADORUtility.GetAttributeValue(objXmlOldTest, "Critical", "0").Equals("1", StringComparison.Ordinal) Then
                'get the new section node in the test
                objXmlNewTest = VELTADORUtility.GetTestElement(VELTADORUtility.GetSectionElement(VELTADORUtility.GetResultElement(newCurrent, Me.ResultXml, True)), Me.TestXml, True)

                'if the new section is not the same as the old section
                'then we have left the section and it is compeleted.
                If Not objXmlOldTest Is objXmlNewTest AndAlso Not VELTADORUtility.IsElementWithinGroup(objXmlNewTest, objXmlOldTest) AndAlso Not Me.Scoring.Section(VELTADORUtility.GetAttributeValue(objXmlOldTest, "Name", "")).Pass Then
                    mblnFailedCriticalSection = True
                    mstrCriticalFailureMessage = VELTADORUtility.GetLanguageAttributeValue(objXmlOldTest, "CriticalMessage", "", mobjStorage, Me.Language)

                    ' Go to the next item after the critical section
                    Dim newTestNodeToGoTo As XmlElement = VELTADORUtility.GetTestElement(Me.GoToElement(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Item[@OT = " + CStr(EnumItemTypeCodes.entPassageHTML) + "]"), XmlElement)), Me.TestXml, True)
                    ' The second lookup runs only when the first yields no test element.
                    If newTestNodeToGoTo Is Nothing Then
                        newTestNodeToGoTo = VELTADORUtility.GetTestElement(Me.GoToElement(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Item[@OT = " + CStr(EnumItemTypeCodes.entMRQFullScreen) + "]"), XmlElement)), Me.TestXml, True)
                    End If
                    mobjCurrentXMLElement = newTestNodeToGoTo
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the stored answer sheet for FormID. Without a positive result ID the stored XML is
    ''' returned as it is; otherwise each sheet item found by Name in the test is given its answer
    ''' letter and mark.
    ''' </summary>
    Public Function GetAnswerSheetXML(ByVal FormID As Integer) As String

        Dim strAnswerSheetXML As String

        InternalLoad()

        strAnswerSheetXML = mobjStorage.GetAnswerSheetXml(FormID)

        If mlngResultID > 0 Then

            Dim objAnswerSheetDoc As XmlDocument = New XmlDocument()
            ' LoadXml throws on malformed stored XML, and the exception propagates to the caller.
            objAnswerSheetDoc.LoadXml(strAnswerSheetXML)

            Dim objParent As XmlElement
            Dim objCurrent As XmlElement
            Dim objItems As XmlNodeList
            Dim objItemElement As XmlElement
            Dim objNode As XmlElement
            Dim strItemName As String

            objParent = DirectCast(Me.TestXml.SelectSingleNode("Result"), XmlElement)

            objItems = objAnswerSheetDoc.DocumentElement.SelectNodes("Sections/Section/Items/Item")

            If objItems.Count > 0 Then

                For Each objItemElement In objItems

                    ' Each sheet item needs a Name child; its text is matched against test items'
                    ' Name attributes, and sheet items with no matching test item are left
                    ' unchanged.
                    strItemName = objItemElement.SelectSingleNode("Name").InnerText

                    objNode = DirectCast(objParent.SelectSingleNode("Props/Item[@Name = """ + strItemName + """]"), XmlElement)

                    If objNode IsNot Nothing Then

                        objCurrent = VELTADORUtility.GetResultElement(objNode, Me.ResultXml, True)

                        If objCurrent.GetAttributeNode("ans") IsNot Nothing AndAlso objCurrent.GetAttribute("ans").Length <> 0 Then
                            ' Stored answers are numbers turned into letters by adding 64: 1 gives
                            ' A and 3 gives C. A missing or empty answer writes an empty string.
                            Me.SetCurrentAnswer(objItemElement, Convert.ToChar(Convert.ToInt32(objCurrent.GetAttribute("ans")) + 64).ToString())
                        Else
                            Me.SetCurrentAnswer(objItemElement, "")
                        End If

                        If objCurrent.GetAttributeNode("Marked") IsNot Nothing AndAlso objCurrent.GetAttribute("Marked").Length <> 0 Then

                            ' An existing Marked child is reused and otherwise created, then given
                            ' the result's Marked value. Items without a non-empty Marked
                            ' attribute keep whatever Marked child they already had.
                            Dim objElement As XmlElement = DirectCast(objItemElement.SelectSingleNode("Marked"), XmlElement)

                            If objElement Is Nothing Then
                                objElement = objItemElement.OwnerDocument.CreateElement("Marked")
                                objItemElement.AppendChild(objElement)
                            End If

                            objElement.InnerText = objCurrent.GetAttribute("Marked").ToString()

                        End If

                    End If

                Next

            End If

            ' Only the merged document is re-serialised; the path without a result returns the
            ' stored text.
            Return objAnswerSheetDoc.OuterXml
        End If

        Return strAnswerSheetXML

    End Function

#End Region

End Class
