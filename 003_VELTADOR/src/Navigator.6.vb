Imports System.Xml
Imports VELTADOR.Storage

Partial Public Class Navigator

#Region " Constants "

    ' Review Elements

    ' Replacement UI
#End Region

#Region " Course Navigation "

    ''' <summary>
    ''' Moves the result XML data to the next item/group
    ''' </summary>
    ''' <param name="objGroup">The Group that is currently being navigated into</param>
    ''' <param name="blnSkipReadOnly">Indicates whether read only elements are skipped</param>
    ''' <param name="blnCheckOnly">Indicates whether we are checking only</param>
    ''' <param name="blnCalledByParent">Indicates whether the operation called by its parent or not</param>
    ''' <returns>The element that was moved to if any, otherwise nothing</returns>
    Private Function MoveNext(ByVal objGroup As XmlElement, Optional ByVal blnSkipReadOnly As Boolean = False, _
        Optional ByVal blnCheckOnly As Boolean = False, Optional ByVal blnCalledByParent As Boolean = False) As XmlElement

        If objGroup Is Nothing Then
            Return Nothing
        ElseIf objGroup.Name.Equals("Item", StringComparison.Ordinal) Then
            If blnCalledByParent Then
                Return Nothing
            Else
                Return MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
            End If
        End If

        Dim enmDeliverable As DeliverableOptions
        Dim blnSetReview As Boolean
        Dim blnToReview As Boolean

        ' A missing Del is treated as unread. Convert.ToInt32 throws a FormatException if Del is
        ' present but not numeric.
        enmDeliverable = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Del", Convert.ToString(DeliverableOptions.delvUnread))), DeliverableOptions)
        ' If the call is from a child (it's a move to "next next"), and the conditions are not met
        ' for this group to receive the call, return.
        If blnCalledByParent = True AndAlso enmDeliverable <> DeliverableOptions.delvUnread Then
            ' A group that is no longer unread stays enterable from its parent only in these two
            ' review cases. This test must stay in step with the Del test used when the group runs
            ' out of elements, here and in MovePrevious.
            If Not (CommentMode AndAlso enmDeliverable = DeliverableOptions.delvReviewNavigateOnce) Then
                If mreviewMode = ReviewNavigationModes.reviewNone OrElse enmDeliverable <> DeliverableOptions.delvOnlyReviewAllowed Then
                    Return Nothing
                End If
            End If
        End If

        ' A GFD=2 group is never entered: a parent's probe gets Nothing, and a direct call
        ' continues in the parent. The child loops exclude the same value, so such a group is
        ' returned as a target itself rather than descended into.
        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "GFD", "0")) = 2 Then
            If blnCalledByParent Then
                Return Nothing
            Else
                Return MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
            End If
        End If

        If blnSkipReadOnly AndAlso Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objGroup, "ronly", "False")) = True Then
            ' Check-only calls leave the group's current marker untouched.
            If Not blnCheckOnly Then RemoveCurrent(objGroup)
            If blnCalledByParent = False Then Return MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
        End If

        ' blnCheckOnly is tested first and AndAlso short-circuits, so a check-only pass never
        ' calls TerminateGroup. A group that TerminateGroup ends is left the same way as a GFD=2
        ' group.
        If Not blnCheckOnly AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Term", "0")) = 1 AndAlso TerminateGroup(objGroup) Then
            If blnCalledByParent Then
                Return Nothing
            Else
                Return MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
            End If
        End If

        Dim insSetupDTS As Integer
        insSetupDTS = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "SetupDTS", "0"))
        ' SetupDTS=1 is a one-shot flag. The DTS=1 subgroups are selected once and the flag is
        ' reset to 0, so later passes through this group do not select them again.
        If insSetupDTS.Equals(1) Then
            'Make all the Dyanamically throughed subgroups available for selection
            Dim objResults As List(Of XmlElement) = VELTADORUtility.GetChildElementsMatchingQuery(objGroup, "Result/Props/Group[@Parent='%parent%' and @DTS=1]")
            For Each objResult As XmlElement In objResults
                SelectNext(objResult)
            Next
            VELTADORUtility.SetAttributeValue(objGroup, "SetupDTS", "0")
        End If
        ' Get the currently navigated element key
        Dim strPrevKey As String = VELTADORUtility.GetAttributeValue(objGroup, "Cur", "")

        ' Retrieve the corresponding element in the result
        Dim objPreviousResult As XmlElement

        ' Tells whether the element that is being processed is after
        ' the generic current element defined ebove
        Dim blnAfterCurrent As Boolean

        ' An empty Cur means the group has not been entered yet, so scanning starts at the first
        ' child. Otherwise every child up to and including the current one is passed over: with
        ' children A, B, C and Cur = B, C is the first candidate.
        If strPrevKey.Length Then
            objPreviousResult = VELTADORUtility.GetResultElement(strPrevKey, objGroup.GetAttribute("Key"), ResultXml)
            blnAfterCurrent = False
        Else
            objPreviousResult = Nothing
            blnAfterCurrent = True
        End If

        Dim objFoundElement As XmlElement
        Dim objResultElement As XmlElement
        Dim objElement As XmlElement

        objFoundElement = Nothing
        ' Enumerate all the children of the group
        For Each objElement In VELTADORUtility.GetChildren(objGroup)
            ' If Cur names a key whose result is not a child of this group, objPreviousResult
            ' never matches and no child is ever reached. The group is then treated as exhausted.
            If Not blnAfterCurrent Then
                ' Found current element
                If objElement Is objPreviousResult Then blnAfterCurrent = True
            Else
                If IsElementNavigatable(objElement, blnSkipReadOnly) Then
                    ' Check whether this is a subgroup and if the navigation is being checked
                    If objElement.Name.Equals("Group", StringComparison.Ordinal) AndAlso _
                        Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "GFD", "0")) <> 2 Then
                        If Not blnCheckOnly Then RemoveCurrent(objElement)
                        ' Is there somethhing in the subgroup besides read-only items before
                        ' the current one ?
                        objResultElement = MoveNext(objElement, blnSkipReadOnly, blnCheckOnly, True)
                        ' Nothing means the subgroup has nothing reachable, so scanning moves on
                        ' to later siblings.
                        If Not objResultElement Is Nothing Then
                            objFoundElement = objElement
                            Exit For
                        Else
                            Continue For
                        End If
                    Else
                        ' A plain item, or a GFD=2 group, is a delivery target. It clears review
                        ' mode rather than setting it.
                        objFoundElement = objElement
                        objResultElement = objFoundElement

                        blnSetReview = False
                        blnToReview = True
                        Exit For
                    End If

                End If
            End If
        Next

        If objFoundElement Is Nothing Then

            ' Sel=1 groups pick children on demand, asking SelectNext for another once the
            ' existing ones are used up. A check-only pass selects nothing and instead reports the
            ' group itself when it has no children yet.
            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Sel", "0")) = 1 Then
                ' Select any more elements if necessary
                If Not blnCheckOnly Then
                    objElement = SelectNext(objGroup)
                    If objElement IsNot Nothing Then
                        If objElement.Name.Equals("Group", StringComparison.Ordinal) AndAlso _
                            Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "GFD", "0")) <> 2 Then
                            objResultElement = MoveNext(objElement, blnSkipReadOnly, blnCheckOnly, True)
                            If objResultElement IsNot Nothing Then objFoundElement = objElement
                        Else
                            objFoundElement = objElement
                            objResultElement = objFoundElement

                            blnSetReview = False
                            blnToReview = True
                        End If
                    End If
                ElseIf VELTADORUtility.GetChildren(objGroup).Count.Equals(0) Then
                    objElement = objGroup
                    objFoundElement = objElement
                    objResultElement = objFoundElement

                    blnSetReview = False
                    blnToReview = True
                End If
            End If

            If objFoundElement Is Nothing Then
                enmDeliverable = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Del", Convert.ToString(DeliverableOptions.delvUnread))), DeliverableOptions)
                ' If the group has no more elements with a deliverable status of unread, clean it up
                If enmDeliverable = DeliverableOptions.delvUnread OrElse ((CommentMode AndAlso enmDeliverable = DeliverableOptions.delvReviewNavigateOnce) OrElse ((mreviewMode <> ReviewNavigationModes.reviewNone) AndAlso enmDeliverable = DeliverableOptions.delvOnlyReviewAllowed)) Then
                    Select Case mrtcReviewToCaller
                        Case EnumReviewToCaller.Normal
                            ' The variable now holds the group's WR value; the SetupDTS value is
                            ' no longer needed.
                            insSetupDTS = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WR", "0"))
                            Select Case insSetupDTS
                                ' WR 0 and 3 show no review screen. Only a direct call climbs; a
                                ' parent's probe gets Nothing and keeps scanning its own siblings.
                                Case 0, 3
                                    If blnCalledByParent = False Then
                                        objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                                    End If
                                ' In comment review, a group with no more questions marked for
                                ' comment is shown as its own review screen.
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarkedForComment
                                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                        objResultElement = objGroup
                                        objFoundElement = objGroup

                                        blnSetReview = True
                                        blnToReview = True

                                        mblnTargetIsReview = True
                                    Else
                                        'Add a condition that checks to see if we are iterating
                                        'from a comment mode. If we are, don't go to parent group,
                                        'keep going back up the tree.
                                        If blnCalledByParent = False Then
                                            objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                                        End If
                                    End If
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarked
                                    Select Case mreviewMode
                                        Case ReviewNavigationModes.reviewNone
                                            If blnCalledByParent = False Then
                                                objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                                            End If
                                        Case Else
                                            If CommentMode Then
                                                If blnCalledByParent = False Then
                                                    objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                                                End If
                                            Else
                                                objResultElement = objGroup
                                                objFoundElement = objGroup

                                                blnSetReview = True
                                                blnToReview = True

                                                mblnTargetIsReview = True
                                            End If
                                    End Select
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsVisited, Review.enuWorkRemaining.wrvwReviewComplete
                                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                        If blnCalledByParent = False Then
                                            objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                                        End If
                                    Else
                                        objResultElement = objGroup
                                        objFoundElement = objGroup

                                        blnSetReview = True
                                        blnToReview = True

                                        mblnTargetIsReview = True
                                    End If
                                Case Else
                            End Select
                        Case EnumReviewToCaller.Delivery
                            ' Review started from a delivery stops at the group whose Key equals
                            ' mstrReviewDelivery and never climbs above it. Long.Parse throws a
                            ' FormatException if either value is not a whole number.
                            If (Not String.IsNullOrEmpty(mstrReviewDelivery) AndAlso Long.Parse(mstrReviewDelivery) = Long.Parse(VELTADORUtility.GetAttributeValue(objGroup, "Key", "0"))) OrElse blnCalledByParent = True Then
                                ' Do nothing
                            Else
                                objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                            End If
                        Case EnumReviewToCaller.Reporting, EnumReviewToCaller.Specified
                            ' Reporting and Specified callers stop at the group whose Parent is 0.
                            ' Long.Parse throws if Parent is present but not numeric.
                            If Long.Parse(VELTADORUtility.GetAttributeValue(objGroup, "Parent", "0")) = 0 OrElse blnCalledByParent = True Then
                                ' Do nothing
                            Else
                                objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                            End If
                        Case Else
                    End Select
                Else
                    ' Only direct calls get here. A parent probing a group with this Del value has
                    ' already returned at the entry check, so climbing to the parent needs no
                    ' blnCalledByParent guard.
                    objResultElement = MoveNext(VELTADORUtility.GetParentElement(objGroup), blnSkipReadOnly, blnCheckOnly)
                End If
            End If
        End If

        ' Cur and review state are changed only outside check-only mode. Each level of the
        ' recursion sets its own Cur, so every ancestor points toward the target.
        If Not blnCheckOnly Then
            ' Update the Cur attribute of the group
            If Not objResultElement Is Nothing Then SetCurrent(objGroup, objFoundElement)
            ' Set the result as parent via a recursive call
            If blnToReview Then
                ' A delivery target clears a review flag on the result root before becoming the
                ' test's current element. A review target first has its path set up by
                ' GoToElement.
                If Not blnSetReview Then
                    ' The last item was from the useable/delivery part of the test
                    ' Make sure that we are also marked as useable/delivery
                    If Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "IsReview", "False")) Then UnsetReviewMode()
                    SetTestCurrent(objFoundElement)
                Else
                    ' Set up all the groups leading up to our target as review
                    objFoundElement = GoToElement(objFoundElement)

                    SetReviewMode(objFoundElement)
                End If
            End If
        End If
        ' Returns the deepest element landed on, while Cur on this group points at the direct
        ' child that contains it. Callers compare the result with Nothing, not with a particular
        ' child.
        Return objResultElement
    End Function

    ''' <summary>
    ''' Moves the result XML to the previous item/group
    ''' </summary>
    ''' <param name="objGroup">Group that is being navigated</param>
    ''' <param name="blnCheckOnly">Tells whehtetr we just want to perform a check not perform any operation on the elements</param>
    ''' <param name="blnCalledByParent">Tells whether the call comes from its parent</param>
    ''' <returns>The element where the navigator moves</returns>
    Private Function MovePrevious(ByVal objGroup As XmlElement, Optional ByVal blnCheckOnly As Boolean = False, Optional ByVal blnCalledByParent As Boolean = False) As XmlElement
        Dim blnSetReview As Boolean
        Dim blnToReview As Boolean
        Dim strCurrKey As String = Nothing
        Dim objCurrResult As XmlElement = Nothing
        Dim objFoundElement As XmlElement = Nothing
        Dim objElement As XmlElement = Nothing
        Dim objCurrEnum As IEnumerator = Nothing

        ' Assigning to the function name sets the value returned by the early Exit Function paths.
        ' Later assignments overwrite it.
        MovePrevious = Nothing

        If objGroup Is Nothing Then
            Exit Function
        ElseIf objGroup.Name.Equals("Item", StringComparison.Ordinal) Then
            If blnCalledByParent Then
                Return Nothing
            Else
                Return MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
            End If
        End If

        Dim enmDeliverable As DeliverableOptions
        enmDeliverable = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Del", Convert.ToString(DeliverableOptions.delvUnread))), DeliverableOptions)
        ' If the call is from a child (it's a move to "next next"), and the conditions are not met
        ' for this group to receive the call, return.
        If blnCalledByParent = True AndAlso enmDeliverable <> DeliverableOptions.delvUnread Then
            If Not (CommentMode AndAlso enmDeliverable = DeliverableOptions.delvReviewNavigateOnce) Then
                If mreviewMode = ReviewNavigationModes.reviewNone OrElse enmDeliverable <> DeliverableOptions.delvOnlyReviewAllowed Then
                    Return Nothing
                End If
            End If
        End If

        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "GFD", "0")) = 2 Then
            If blnCalledByParent Then
                Return Nothing
            Else
                Return MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
            End If
        End If

        strCurrKey = VELTADORUtility.GetAttributeValue(objGroup, "Cur", "")
        ' Without a Cur key, objCurrResult stays Nothing and the loop scans every child. Moving
        ' back into a group therefore lands on its last navigable child. With children A, B, C and
        ' Cur = C the result is B; with Cur = A nothing is found.
        If strCurrKey.Length Then objCurrResult = VELTADORUtility.GetResultElement(strCurrKey, objGroup.GetAttribute("Key"), ResultXml)

        objCurrEnum = VELTADORUtility.GetChildren(objGroup).GetEnumerator
        ' Keeps the last navigable child seen before Cur. Unlike MoveNext, no read-only skip flag
        ' from the caller is passed here.
        Do While objCurrEnum.MoveNext
            objElement = CType(objCurrEnum.Current, XmlElement)
            If objElement Is objCurrResult Then
                'Get out we are at the start of the group
                Exit Do
            ElseIf IsElementNavigatable(objElement, False) Then
                'The element is candidate for current element
                objFoundElement = objElement
            End If
        Loop

        If objFoundElement IsNot Nothing Then
            If objFoundElement.Name.Equals("Group", StringComparison.Ordinal) AndAlso _
                    Convert.ToInt32(VELTADORUtility.GetAttributeValue(objFoundElement, "GFD", "0")) <> 2 Then
                enmDeliverable = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objFoundElement, "Del", Convert.ToString(DeliverableOptions.delvUnread))), DeliverableOptions)
                ' A previous subgroup is entered only if its Del allows it. The WR value then
                ' decides between showing it as a review screen and descending into it from its
                ' end.
                If enmDeliverable = DeliverableOptions.delvUnread OrElse _
                            ((CommentMode AndAlso enmDeliverable = DeliverableOptions.delvReviewNavigateOnce) OrElse _
                            ((mreviewMode <> ReviewNavigationModes.reviewNone) AndAlso enmDeliverable = DeliverableOptions.delvOnlyReviewAllowed)) Then
                    Select Case mrtcReviewToCaller
                        Case EnumReviewToCaller.Normal
                            Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objFoundElement, "WR", "0"))
                                Case 0, 3
                                    'remove the group if we are not just checking
                                    If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                    ' Recursing with blnCalledByParent True stops the subgroup
                                    ' from climbing back to this group when it has nothing to
                                    ' offer.
                                    MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarked
                                    Select Case mreviewMode
                                        Case ReviewNavigationModes.reviewNone
                                            'remove the group if we are not just checking
                                            If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                            MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                        Case Else
                                            If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                                'remove the group if we are not just checking
                                                If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                                MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                            Else
                                                'we can go into Review mode
                                                MovePrevious = objFoundElement
                                                blnToReview = True
                                                blnSetReview = True
                                                mblnTargetIsReview = True
                                            End If
                                    End Select
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarkedForComment
                                    Select Case mreviewMode
                                        ' Outside review mode, backing onto a group whose
                                        ' comment-marked questions are done descends into it,
                                        ' as moving forward passes it by.
                                        Case ReviewNavigationModes.reviewNone
                                            'remove the group if we are not just checking
                                            If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                            MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                        Case Else
                                            If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                                'we can go into Review mode
                                                MovePrevious = objFoundElement
                                                blnToReview = True
                                                blnSetReview = True
                                                mblnTargetIsReview = True
                                            Else
                                                'remove the group if we are not just checking
                                                If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                                MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                            End If
                                    End Select
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsVisited, Review.enuWorkRemaining.wrvwReviewComplete
                                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                        'remove the group if we are not just checking
                                        If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                                        MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                                    Else
                                        'we can go into Review mode
                                        MovePrevious = objFoundElement
                                        blnToReview = True
                                        blnSetReview = True
                                        mblnTargetIsReview = True
                                    End If
                            End Select
                        Case EnumReviewToCaller.Delivery, EnumReviewToCaller.Reporting, EnumReviewToCaller.Specified
                            'remove the group if we are not just checking
                            If Not blnCheckOnly Then RemoveCurrent(objFoundElement)
                            ' Callers other than Normal always descend and never stop on a review
                            ' screen while moving back.
                            MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                        Case Else
                    End Select
                Else
                    ' Else all for this level defined as completed move back up the tree
                    MovePrevious = MovePrevious(objFoundElement, blnCheckOnly, True)
                End If
            Else
                ' A plain item, or a GFD=2 group, is taken as the delivery target.
                MovePrevious = objFoundElement
                blnSetReview = False
                blnToReview = True
            End If
        End If

        If objFoundElement Is Nothing Then
            ' Stopping on this group as a review screen is possible only while a review mode is
            ' active.
            If mreviewMode <> ReviewNavigationModes.reviewNone Then
                enmDeliverable = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Del", Convert.ToString(DeliverableOptions.delvUnread))), DeliverableOptions)
                ' If the group has no more elements with a deliverable status of unread, clean it up
                If enmDeliverable = DeliverableOptions.delvUnread OrElse _
                            ((CommentMode AndAlso enmDeliverable = DeliverableOptions.delvReviewNavigateOnce) OrElse _
                            ((mreviewMode <> ReviewNavigationModes.reviewNone) AndAlso enmDeliverable = DeliverableOptions.delvOnlyReviewAllowed)) Then
                    Select Case mrtcReviewToCaller
                        Case EnumReviewToCaller.Normal
                            Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WR", "0"))
                                ' These WR values show the group's review screen when backing out
                                ' past its first child, unless comment review is running.
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarked, Review.enuWorkRemaining.wrvwNoMoreQuestionsVisited, Review.enuWorkRemaining.wrvwReviewComplete
                                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                        If blnCalledByParent = False Then
                                            MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                                        End If
                                    Else
                                        objFoundElement = objGroup
                                        MovePrevious = objFoundElement
                                        blnToReview = True
                                        blnSetReview = True
                                        mblnTargetIsReview = True
                                    End If
                                Case Review.enuWorkRemaining.wrvwNoMoreQuestionsMarkedForComment
                                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                                        objFoundElement = objGroup
                                        MovePrevious = objFoundElement
                                        blnToReview = True
                                        blnSetReview = True
                                        mblnTargetIsReview = True
                                    Else
                                        If blnCalledByParent = False Then
                                            MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                                        End If
                                    End If
                                Case Else
                                    If blnCalledByParent = False Then
                                        MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                                    End If
                            End Select
                        Case EnumReviewToCaller.Delivery
                            If (Not String.IsNullOrEmpty(mstrReviewDelivery) AndAlso Long.Parse(mstrReviewDelivery) = Long.Parse(VELTADORUtility.GetAttributeValue(objGroup, "Key", "0"))) OrElse blnCalledByParent = True Then
                                ' Do nothing
                            Else
                                MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                            End If
                        Case EnumReviewToCaller.Reporting, EnumReviewToCaller.Specified
                            If Long.Parse(VELTADORUtility.GetAttributeValue(objGroup, "Parent", "0")) = 0 OrElse blnCalledByParent = True Then
                                ' Do nothing
                            Else
                                MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                            End If
                        Case Else

                    End Select
                Else
                    If blnCalledByParent = False Then
                        MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                    End If
                End If
            Else
                ' A check-only probe outside review mode treats AP="False" as a barrier, so no
                ' previous element is reported past this group's start. A missing AP defaults to
                ' "True" and lets the search climb.
                If blnCheckOnly AndAlso Not Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objGroup, "AP", "True")) Then
                    MovePrevious = Nothing
                    Exit Function
                Else
                    If blnCalledByParent = False Then
                        MovePrevious = MovePrevious(VELTADORUtility.GetParentElement(objGroup), blnCheckOnly)
                    End If
                End If
            End If
        End If

        If blnCheckOnly = False Then
            ' Update the Cur attribute of the group
            If MovePrevious IsNot Nothing Then SetCurrent(objGroup, objFoundElement)
            ' Set the result as parent via a recursive call
            If blnToReview Then
                If Not blnSetReview Then
                    ' The last item was from the useable/delivery part of the test
                    ' Make sure that we are also marked as useable/delivery
                    If Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "IsReview", "False")) Then UnsetReviewMode()
                    SetTestCurrent(objFoundElement)
                Else
                    ' Set up all the groups leading up to our target as review
                    objFoundElement = GoToElement(objFoundElement)
                    ' If the last item was from the useable/delivery part of the test
                    ' Make sure that we are no longer marked as useable/delivery
                    SetReviewMode(objFoundElement)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Sets the question seen date for the current element
    ''' </summary>
    Private Sub SetQuestionSeenDate()
        ' Only the first page with questions is recorded. DateTime.MinValue means unset, so later
        ' calls keep the earlier local timestamp.
        If mdtmQuestionSeenDate.Equals(DateTime.MinValue) AndAlso CurrentPage.ContainsQuestions Then mdtmQuestionSeenDate = DateTime.Now
    End Sub

#End Region

#Region " UI "

    ''' <summary>
    ''' Gets or sets the UI name that replaces the UI of the current element
    ''' </summary>
    Friend Property ReplacementUI() As String
        Get
            ' RUI is read from the result root only once, and only when a result ID is set. After
            ' that the cached value is returned, so later changes to RUI in the XML are not seen
            ' here, though SetUI reads RUI directly.
            If (Not mblnReplacementUISet AndAlso Not mlngResultID.Equals(0)) Then

                mstrReplacementUI = VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "RUI", "")
                mblnReplacementUISet = True
            End If
            Return mstrReplacementUI
        End Get
        Set(ByVal Value As String)
            mstrReplacementUI = Value
            ' Marking the value as set stops the getter from overwriting an explicit assignment
            ' with the XML value.
            mblnReplacementUISet = True
        End Set
    End Property

    ''' <summary>
    ''' Sets the UI related attributes of the result
    ''' with respect to the current element
    ''' </summary>
    Private Sub SetUI()
        Dim blnNewFrame As String
        Dim blnNewRGFI As String
        Dim newFrame As String = Nothing
        Dim newPassage As String = Nothing
        Dim newUIName As String = Nothing

        If mobjResultXml IsNot Nothing Then
            Dim resultElement As XmlElement

            resultElement = mobjResultXml.DocumentElement

            Dim replacementUI As String = VELTADORUtility.GetAttributeValue(resultElement, "RUI", "")

            Dim uiType As XmlAttribute = resultElement.GetAttributeNode("UIType")
            Dim uiName As XmlAttribute = resultElement.GetAttributeNode("UIName")
            Dim rgfi As XmlAttribute = resultElement.GetAttributeNode("RGFI")
            Dim newUIFlag As XmlAttribute = resultElement.GetAttributeNode("NewUI")
            ' NewUI, NewFrame and NewRGFI are created when missing so they can be assigned below.
            ' UIName, UIType and RGFI are not created here, so they must already exist on the
            ' result root.
            If newUIFlag Is Nothing Then
                newUIFlag = mobjResultXml.CreateAttribute("NewUI")
                resultElement.SetAttributeNode(newUIFlag)
            End If

            Dim newFrameFlag As XmlAttribute = resultElement.GetAttributeNode("NewFrame")
            If newFrameFlag Is Nothing Then
                newFrameFlag = mobjResultXml.CreateAttribute("NewFrame")
                resultElement.SetAttributeNode(newFrameFlag)
            End If

            Dim newRGFIFlag As XmlAttribute = resultElement.GetAttributeNode("NewRGFI")
            If newRGFIFlag Is Nothing Then
                newRGFIFlag = mobjResultXml.CreateAttribute("NewRGFI")
                resultElement.SetAttributeNode(newRGFIFlag)
            End If

            If mobjCurrentXMLElement IsNot Nothing Then

                Me.GetUIProperties(mobjCurrentXMLElement, newUIName, newFrame, newPassage, mblnIsReview)
                ' Override the UI Name with the Replacement UI if there is one
                If Not String.IsNullOrEmpty(replacementUI) Then newUIName = replacementUI
                uiName.Value = newUIName
                ' Flag whether the UI name has changed
                If String.Compare(newUIName, mstrPreviousUI, StringComparison.OrdinalIgnoreCase) = 0 Then
                    newUIFlag.Value = "0"
                Else
                    newUIFlag.Value = "1"
                End If
                ' If the UI doesn't change but the frame or passage does then flag a new frame.
                ' This occurs when an item is nested within a group containing a <Frame> element within its <DialogSpecification>.
                If Not mblnIsNewAdaptiveSelection AndAlso String.Compare(newFrame, mstrPreviousFrame, StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' String.Compare does not treat Nothing and "" as equal, so two blank passages
                    ' are checked explicitly first. That way a missing passage is not flagged as a
                    ' new frame.
                    If (String.IsNullOrEmpty(newPassage) AndAlso String.IsNullOrEmpty(mstrPreviousPassage)) OrElse String.Compare(newPassage, mstrPreviousPassage, StringComparison.OrdinalIgnoreCase) = 0 Then
                        blnNewFrame = "0"
                    Else
                        blnNewFrame = "1"
                    End If
                Else
                    blnNewFrame = "1"
                End If
                newFrameFlag.Value = blnNewFrame

                ' If the UI doesn't change but the RGFI attribute does then flag a new RGFI.
                ' This occurs when we have only a single screen playing and we change from a normal child item to an RGFI child
                Dim lstrCurrentGroupRGFI As String = VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "RGFI", "")
                ' The RGFI flag is "1" only when review group items are shown and either
                ' navigation is at the start or the group's RGFI differs. The root RGFI is then
                ' updated so the next comparison uses the new value.
                If Not ShowReviewGroupItems OrElse (Not IsStart AndAlso String.Compare(lstrCurrentGroupRGFI, rgfi.Value, StringComparison.OrdinalIgnoreCase) = 0) Then
                    blnNewRGFI = "0"
                Else
                    rgfi.Value = lstrCurrentGroupRGFI
                    blnNewRGFI = "1"
                End If
                newRGFIFlag.Value = blnNewRGFI

                ' The UI type is computed here since groups can be in review mode, the current element becomes
                ' a review group that should be displayed.
                If Not mblnIsReview AndAlso Not mblnScoreReportViewOnly Then
                    uiType.Value = VELTADORUtility.GetInheritedNotBlankAttribute(mobjCurrentXMLElement, "UserInterfaceType")
                Else
                    If mblnScoreReportViewOnly Then
                        uiType.Value = "ScoreReportViewOnly"
                    Else
                        uiType.Value = VELTADORUtility.GetInheritedNotBlankAttribute(mobjCurrentXMLElement, "UserInterfaceReviewType")
                        If uiType.Value.Length = 0 Then uiType.Value = "Review"
                    End If
                End If

            Else

                ' No value found so set it to nothing
                uiName.Value = ""
                uiType.Value = ""
                rgfi.Value = ""

            End If

            ' Set all the delivery modes on all the Sections and Pages of the item so the UI will display properly
            CurrentPage.SetDeliveryModes()

        End If

    End Sub

    ''' <summary>
    ''' Retieves the current caller element
    ''' </summary>
    Private Function GetCaller() As XmlElement
        ' mstrReviewCaller is an XPath run against the result XML, and no match gives Nothing.
        ' CType throws if the matched node is not an element.
        If Not String.IsNullOrEmpty(mstrReviewCaller) Then
            Return CType(mobjResultXml.SelectSingleNode(mstrReviewCaller), XmlElement)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Tells whether we must report the position
    ''' back to the Instructor Guided Review
    ''' </summary>
    Public ReadOnly Property ReviewToCaller() As Boolean
        Get
            ' Every caller mode other than Normal means the position must be reported back.
            Return mrtcReviewToCaller <> EnumReviewToCaller.Normal
        End Get
    End Property

    ''' <summary>
    ''' Returns the type of the caller to take a position
    ''' back to
    ''' </summary>
    Public ReadOnly Property ReviewToCallerMode() As EnumReviewToCaller
        Get
            Return mrtcReviewToCaller
        End Get
    End Property

    ''' <summary>
    ''' Sets the comment mode attribute depending on the parent group context.
    ''' If an item is nested within a group with a work remaining of 5, then
    ''' we need to grab the group's context when retrieving and setting 
    ''' choice elements.
    ''' </summary>
    Private Sub SetCommentMode()
        ' CommentMode is recomputed on every call. reviewMarkedForComment only keeps it on if it
        ' was already on. WR is compared as the exact string "5", so "05" does not match.
        If (mreviewMode = ReviewNavigationModes.reviewForComment) OrElse _
            (CommentMode AndAlso mreviewMode = ReviewNavigationModes.reviewMarkedForComment) OrElse _
            VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "WR", "0").Equals("5", StringComparison.Ordinal) OrElse _
            VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "SCM", "0").Equals("1") Then
            CommentMode = True
        Else
            CommentMode = False
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Resets a question in an assessment
    ''' </summary>
    ''' <param name="publishingKey">The key of the question definition</param>
    Public Sub ResetQuestion(publishingKey As Long)

        'find the definition
        Dim itemElement As XmlElement = TestXml.DocumentElement.SelectSingleNode(String.Format("Props/Item[@Key='{0}']", publishingKey))
        'find the result
        Dim itemResult As XmlElement = VELTADOR.Storage.VELTADORUtility.GetResultElement(itemElement, ResultXml, True)
        If itemResult IsNot Nothing Then
            'explicitly remove a set of attributes to make it look like an item was never seen (unread)
            VELTADORUtility.RemoveAttribute(itemResult, "ans")
            VELTADORUtility.RemoveAttribute(itemResult, "dateans")
            VELTADORUtility.RemoveAttribute(itemResult, "idata")
            VELTADORUtility.RemoveAttribute(itemResult, "ronly")
            VELTADORUtility.RemoveAttribute(itemResult, "so")
            VELTADORUtility.RemoveAttribute(itemResult, "Abil")
            VELTADORUtility.RemoveAttribute(itemResult, "Complete")
            VELTADORUtility.RemoveAttribute(itemResult, "Comark")
            VELTADORUtility.RemoveAttribute(itemResult, "CoTime")
            VELTADORUtility.RemoveAttribute(itemResult, "Correct")
            VELTADORUtility.RemoveAttribute(itemResult, "Del")
            VELTADORUtility.RemoveAttribute(itemResult, "ExhibitList")
            VELTADORUtility.RemoveAttribute(itemResult, "ExhibitsSeen")
            VELTADORUtility.RemoveAttribute(itemResult, "Marked")
            VELTADORUtility.RemoveAttribute(itemResult, "RationaleTime")
            VELTADORUtility.RemoveAttribute(itemResult, "RawScore")
            VELTADORUtility.RemoveAttribute(itemResult, "Retries")
            VELTADORUtility.RemoveAttribute(itemResult, "SQ")
            VELTADORUtility.RemoveAttribute(itemResult, "SQS")
            VELTADORUtility.RemoveAttribute(itemResult, "Time")
            VELTADORUtility.RemoveAttribute(itemResult, "TimeRemaining")
            VELTADORUtility.RemoveAttribute(itemResult, "TO")
            ' TimeRemaining was removed above and is restored from MaxTime, so a timed item
            ' restarts with its full allowance. An item without MaxTime is left with no
            ' TimeRemaining at all.
            Dim maxTime As String = VELTADORUtility.GetAttributeValue(itemResult, "MaxTime", "")
            If Not String.IsNullOrEmpty(maxTime) Then
                VELTADORUtility.SetAttributeValue(itemResult, "TimeRemaining", maxTime)
            End If

            Dim item As New Item
            item.XMLResult = ResultXml
            ' The weak reference does not keep this navigator alive through the Item.
            item.WeakNavigator = New WeakReference(Me)
            item.ItemElement = itemElement
            item.ResultItemElement = itemResult
        Else
            ' A question with no result element cannot be reset.
            Throw New Exception("Item does not exist within the exam.")
        End If
    End Sub

End Class
