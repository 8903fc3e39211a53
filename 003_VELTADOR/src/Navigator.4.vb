Imports System.Xml
Imports System.Web
Imports System.Text.RegularExpressions
Imports VELTADOR.Storage

Partial Public Class Navigator
#Region "Class Level Variables"

#End Region 'Class Level Variables

#Region "Element NavigateTo Methods"

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Move to the element with the given key.
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Public Sub GoToElementByKey(ByVal Key As String)
        Dim objNewCurrent As XmlElement = Nothing
        InternalLoad()

        ' The test element from before the move is kept so the checks below can compare the old
        ' and new positions.
        Dim objTestElement As XmlElement = mobjCurrentXMLElement
        Dim objElement As XmlElement = VELTADORUtility.GetResultElement(Key, ResultXml)

        If Not String.IsNullOrEmpty(mstrNavigateTo) Then
            ' The pending return target is cleared only on an exact, case-sensitive match with the
            ' requested key.
            If Key.Equals(mstrNavigateTo, StringComparison.Ordinal) Then
                mstrNavigateTo = String.Empty
            End If
        End If

        objElement = GoToElement(objElement)

        objNewCurrent = mobjResultXml.DocumentElement
        If Not objElement Is Nothing Then
            UnsetReviewMode()
        End If

        mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objElement, TestXml, True)

        CheckCriticalSectionFailure(objTestElement, mobjCurrentXMLElement)
        CheckCompleteManualItems(objTestElement, mobjCurrentXMLElement)

        If Not mobjCurrentXMLElement Is Nothing Then
            SetCommentMode()

            ' Back navigation is offered only when a previous element exists. Outside review, the
            ' test element's AP attribute decides, with a default of True. Inside review, it is
            ' always allowed.
            If Not (MovePrevious(objElement, True, False) Is Nothing) Then
                If mreviewMode = ReviewNavigationModes.reviewNone Then
                    objNewCurrent.SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "AP", "True"))
                Else
                    objNewCurrent.SetAttribute("AllowPrevious", "True")
                End If
            Else
                objNewCurrent.SetAttribute("AllowPrevious", "False")
            End If
        Else
            objNewCurrent.SetAttribute("AllowPrevious", "False")
        End If

        ' These run even when no test element was found.
        SetUI()
        SetTargetVariables()
        SetQuestionSeenDate()
    End Sub


    Public Sub GoToScoreReport(Optional ByVal blnViewOnly As Boolean = False)
        InternalLoad()

        mblnScoreReportViewOnly = blnViewOnly

        mreviewMode = ReviewNavigationModes.reviewNone
        mblnIsReview = False
        mrtcReviewToCaller = EnumReviewToCaller.Normal
        mblnCompareReportingGroups = False
        mblnCompareItemList = False

        ' We need to set Review mode off before we get the Test element.  This is so 
        ' that we use the Original Test element that is stored in the test xml file and 
        ' not the Magic Item that we build in order to host the multiple Items for a Passage.
        mobjCurrentXMLElement = VELTADORUtility.GetTestElement(GoToElement(DirectCast(mobjResultXml.SelectSingleNode("Result/Props/Item[@OT = 8]"), XmlElement)), TestXml, True)

        ' If no score report test element is found, only the view-only flag and the review fields
        ' change.
        If Not mobjCurrentXMLElement Is Nothing Then
            ' The result element is looked up again from the test element. It is then made current
            ' directly under its parent, so earlier sections are no longer marked.
            Dim objResultElem As XmlElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, ResultXml, True)

            'this extra code added to skip previous sections if there is a score report
            'at the end of the delivery, because we end up in a weird state after exiting
            'the last section if we have a score report and then complete the test
            RemoveAllCurrentNodes()
            SetCurrentElementToParent(VELTADORUtility.GetParentElement(objResultElem), objResultElem)

            ' The review fields were reset above, but the root's review attributes are cleared
            ' only here.
            UnsetReviewMode()
            SetCommentMode()
            SetUI()
            SetTargetVariables()
            SetQuestionSeenDate()
        End If
    End Sub

    Private Function GoToElement(ByVal objElement As XmlElement) As XmlElement

        ' Nothing in gives Nothing back, and no state changes.
        If Not objElement Is Nothing Then
            Dim strCur As String = mobjResultXml.DocumentElement.GetAttribute("Cur")

            ' An empty Cur leaves the previous UI, frame and passage fields as they were.
            If strCur.Length <> 0 Then
                ' Get the frame/passage path and directory for the currently selected node. 
                ' This is done so that the client can save the screen positions even after 
                ' switching to new node.
                Dim objCurrent As XmlElement = DirectCast(mobjResultXml.SelectSingleNode(strCur), XmlElement)
                If Not objCurrent Is Nothing Then
                    mstrPreviousUI = VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "UIName", "")
                    If mstrPreviousUI.Length = 0 Then
                        mstrPreviousUI = "DefaultUserInterface\DefaultUserInterface"
                    End If

                    ' During review, only the UI name is refreshed; the frame and passage keep
                    ' their earlier values.
                    If Not Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "IsReview", "False")) Then
                        Dim objPrevious As XmlElement = VELTADORUtility.GetTestElement(objCurrent, TestXml, True)

                        ' For an Item, the frame and passage paths come from its parent, so a
                        ' passage item reports the passage's paths. Backslashes become slashes;
                        ' for example, "a\b" becomes "a/b".
                        If objPrevious.Name.Equals("Item", StringComparison.Ordinal) Then
                            mstrPreviousFrame = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objPrevious), "URID").Replace("\"c, "/"c)
                        Else
                            mstrPreviousFrame = VELTADORUtility.GetInheritedAttribute(objPrevious, "URID").Replace("\"c, "/"c)
                        End If

                        If objPrevious.Name.Equals("Item", StringComparison.Ordinal) Then
                            mstrPreviousPassage = VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(objPrevious), "PassageURID").Replace("\"c, "/"c)
                        Else
                            mstrPreviousPassage = VELTADORUtility.GetInheritedAttribute(objPrevious, "PassageURID").Replace("\"c, "/"c)
                        End If
                    End If
                Else
                    ' Cur names a node that is no longer present, so all three previous-screen
                    ' values are cleared.
                    mstrPreviousUI = ""
                    mstrPreviousFrame = ""
                    mstrPreviousPassage = ""
                End If
            End If

            ' Now get parent element of objElement and get required attributes from object element's parent
            If objElement.Name.Equals("Item", StringComparison.Ordinal) Then
                Dim objParent As XmlElement = VELTADORUtility.GetParentElement(objElement)
                ' A missing GFD counts as 0, which leaves the Item itself as the target. A
                ' non-numeric GFD throws.
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objParent, "GFD", "0")) = 2 Then
                    ' If direct parent is a passage then make it current element
                    objElement = objParent
                ElseIf Convert.ToInt32(VELTADORUtility.GetAttributeValue(objParent, "GFD", "0")) = 1 Then
                    ' If direct parent is a question from a passage then make passage's parent as current element
                    objElement = VELTADORUtility.GetParentElement(objParent)
                End If
            End If

            ' Now make it current
            RemoveAllCurrentNodes()
            SetCurrentElementToParent(VELTADORUtility.GetParentElement(objElement), objElement)

            'update the state attribute
            SetTestCurrent(objElement)
        End If

        ' The element returned may be the passage or the passage's parent rather than the Item
        ' passed in. Callers use it as the new position.
        Return objElement
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Find the first question in the group by searching for the first node with
    '''     Current="1".
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Private Function MoveToStart(ByVal objGroup As XmlElement) As XmlElement
        Dim objElement As XmlElement
        Dim objRestart As XmlElement = Nothing
        Dim blnSetCurrent As Boolean
        Dim blnMoveNext As Boolean

        ' We are only looking for the next question, not a direct child of the group
        ' so don't use the Deliverable option
        objElement = DirectCast(mobjResultXml.SelectSingleNode("Result/Props/*[@Parent='" & VELTADORUtility.GetAttributeValue(objGroup, "Key", "") & "']"), XmlElement)
        If Not objElement Is Nothing Then
            If objElement.Name.Equals("Group", StringComparison.Ordinal) Then
                ' only groups outside the passages can have "Select 1 Each Forward" marked
                ' a) If the element has "Select 1 Each Forward", SELECT IT AND then STEP INTO ITS CHILDREN.
                ' b) If the element has "Select 1 Each Forward" and Selected Already, move next on this group
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "GFD", "0")) = 2 Then
                    objRestart = objElement
                    blnSetCurrent = True
                Else
                    ' Sel = 1 means the group was already selected, so the search moves past it
                    ' instead of into it.
                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Sel", "0")) = 1 Then
                        objRestart = MoveNext(objElement, False, False, False)
                    Else
                        objRestart = MoveToStart(objElement)
                    End If
                End If
            Else
                If IsElementNavigatable(objElement) Then
                    objRestart = objElement
                    blnSetCurrent = True
                Else
                    ' When the move is handed to MoveNext, this level marks nothing current.
                    objRestart = MoveNext(objElement, False, False, False)
                    blnMoveNext = True
                End If
            End If
        End If

        ' In the group branches, objGroup down to the child group is marked even when objRestart
        ' lies deeper. The test-current marker is set only when the child itself is the target.
        If Not blnMoveNext Then
            If Not objRestart Is Nothing Then
                SetCurrent(objGroup, objElement)
            End If

            If blnSetCurrent Then
                SetTestCurrent(objElement)
            End If
        End If

        Return objRestart
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Execute navigateto go to last question
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Public Sub MoveToLastItem()
        Dim objCurrentElement As XmlElement
        Dim objPlayerElement As XmlElement = ResultXml.DocumentElement
        InternalLoad()

        ' Priority order is the first score report (OT 8), then the first OT 16 item, then the
        ' last Item.
        objCurrentElement = DirectCast(objPlayerElement.SelectSingleNode("Props/Item[@OT=8]"), XmlElement)
        If objCurrentElement Is Nothing Then
            objCurrentElement = DirectCast(objPlayerElement.SelectSingleNode("Props/Item[@OT=16]"), XmlElement)
        End If

        If objCurrentElement Is Nothing Then
            ' The parentheses apply last() to the whole set of Props/Item in document order, not
            ' to each Props parent.
            objCurrentElement = DirectCast(objPlayerElement.SelectSingleNode("(Props/Item)[position()=last()]"), XmlElement)
        End If

        'now move to that question
        objCurrentElement = GoToElement(objCurrentElement)

        ' Added for Review Mode
        If Not objCurrentElement Is Nothing AndAlso Convert.ToBoolean(objPlayerElement.GetAttribute("IsReview")) Then
            UnsetReviewMode()
        End If

        'get the test element
        mobjCurrentXMLElement = VELTADORUtility.GetTestElement(objCurrentElement, TestXml, True)

        If Not mobjCurrentXMLElement Is Nothing Then

            If Not (MovePrevious(objCurrentElement, True, False) Is Nothing) Then
                If mreviewMode = ReviewNavigationModes.reviewNone Then
                    objPlayerElement.SetAttribute("AllowPrevious", VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "AP", "True"))
                Else
                    objPlayerElement.SetAttribute("AllowPrevious", "True")
                End If
            Else
                objPlayerElement.SetAttribute("AllowPrevious", "False")
            End If

        Else
            objPlayerElement.SetAttribute("AllowPrevious", "False")
        End If

        SetUI()
        SetTargetVariables()
        SetQuestionSeenDate()
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Find the first question in the group by searching for the first node with
    '''     OT=4 (Question) and Current="1".
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Friend Function MoveToFirstQuestion(ByVal objGroup As XmlElement) As XmlElement
        Dim objSibling As XmlElement
        Dim objMoveTo As XmlElement = Nothing
        Dim objTemp As XmlElement = Nothing
        Dim blnSetCurrent As Boolean
        Dim sortedNodes As XmlNodeList

        objTemp = Nothing
        ' We are only looking for the next question so don't use the Deliverable Option
        sortedNodes = mobjResultXml.SelectNodes("Result/Props/*[(@Parent='" & VELTADORUtility.GetAttributeValue(objGroup, "Key", "") & "') and ((self::Item and @OT = 4) or (self::Group and ((@OT != 6 and @OT != 5) or not(@OT))))]")
        If sortedNodes.Count > 0 Then
            For Each objSibling In sortedNodes
                If objSibling.Name.Equals("Group", StringComparison.Ordinal) Then
                    ' only groups outside the passages can have "Select 1 Each Forward" marked
                    ' a) If the element has "Select 1 Each Forward", SELECT IT AND THEN STEP INTO ITS CHILDREN.
                    ' b) If the element has "Select 1 Each Forward" and Selected Already, move next on this group
                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objSibling, "GFD", "0")) = 2 Then
                        Dim strQuery As String =
                                    "Result/Props/Item[(@Parent='%parent%') and (@OT = '4')]"
                        If AnyChildElementMatchesQuery(objSibling, strQuery) Then
                            If IsElementNavigatable(objSibling) Then
                                objTemp = objSibling
                                objMoveTo = objSibling
                                blnSetCurrent = True
                                Exit For
                            End If
                        End If
                    Else
                        ' The recursive call marks its own level and returns the deepest question.
                        ' This level then marks only objGroup down to objSibling.
                        objTemp = MoveToFirstQuestion(objSibling)
                        If Not objTemp Is Nothing Then
                            objMoveTo = objSibling
                            Exit For
                        End If
                    End If
                Else
                    ' question
                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objSibling, "OT", "0")) = ObjectType.objItem Then
                        If IsElementNavigatable(objSibling) Then
                            objTemp = objSibling
                            objMoveTo = objSibling
                            blnSetCurrent = True
                            Exit For
                        End If
                    End If
                End If
            Next 'objSibling
        End If

        ' If nothing is found, nothing is marked and Nothing is returned.
        If Not objTemp Is Nothing Then
            SetCurrent(objGroup, objMoveTo)

            If blnSetCurrent Then
                ' IsReview must be present as True or False here. Review mode is cleared only when
                ' a question was found at this level.
                If Convert.ToBoolean(mobjResultXml.DocumentElement.GetAttribute("IsReview")) Then   ' Only set to unset in the review mode
                    UnsetReviewMode()
                End If

                SetTestCurrent(objMoveTo)
            End If
        End If

        Return objTemp
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Check whether there is at least one child element matching the 
    '''     navigation criteria
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Friend Function AnyChildElementMatchesQuery(ByVal objParent As XmlElement, ByVal strQuery As String) As Boolean
        Dim objChild As XmlElement

        Dim key As String = VELTADORUtility.GetAttributeValue(objParent, "Key", "")
        'replace %parent% in the query string with key of the parent element
        Dim searchQuery As String = strQuery.Replace("%parent%", key)

        ' The query runs against the whole owner document, so it must be absolute and limit itself
        ' by @Parent.
        If objParent.OwnerDocument.SelectSingleNode(searchQuery) Is Nothing = False Then
            ' The reporting-group filter wins over the item-list filter; when both flags are set,
            ' only reporting groups are checked. With neither set, any query match counts.
            If mblnCompareReportingGroups Then
                For Each objNode As XmlElement In objParent.OwnerDocument.SelectNodes(searchQuery)
                    Dim co As XmlElement = VELTADORUtility.GetTestElement(objNode, TestXml, True)
                    Dim rg As String = VELTADORUtility.GetAttributeValue(co, "RP", "")
                    If Utility.RPListContainsReportingGroup(rg, mstrReviewReports) Then
                        Return True
                    End If
                Next
            ElseIf mblnCompareItemList Then
                For Each objNode As XmlElement In objParent.OwnerDocument.SelectNodes(searchQuery)
                    Dim co As XmlElement = VELTADORUtility.GetTestElement(objNode, TestXml, True)
                    Dim itemName As String = VELTADORUtility.GetAttributeValue(co, "Name", "")
                    ' Array.IndexOf on strings is an exact, case-sensitive match. mstrReviewItems
                    ' must be assigned whenever mblnCompareItemList is True.
                    If Array.IndexOf(mstrReviewItems, itemName) >= 0 Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If
        End If

        ' Child groups are searched depth first. The template strQuery is passed down, not
        ' searchQuery, so each level substitutes its own Key.
        For Each objChild In objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & key & "']")
            If AnyChildElementMatchesQuery(objChild, strQuery) Then
                Return True
            End If
        Next objChild
        Return False
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Return the first element matching the criteria or null if there is none
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Friend Function FirstChildElementMatchingQuery(ByVal objParent As XmlElement, ByVal strQuery As String) As XmlElement
        Dim objChild As XmlElement

        Dim key As String = VELTADORUtility.GetAttributeValue(objParent, "Key", "")
        'replace %parent% in the query string with key of the parent element
        Dim searchQuery As String = strQuery.Replace("%parent%", key)

        ' Direct matches are tried before child groups. The reporting-group and item-list filters
        ' of AnyChildElementMatchesQuery are not applied here.
        Dim objElement As XmlElement = DirectCast(objParent.OwnerDocument.SelectSingleNode(searchQuery), XmlElement)
        If objElement Is Nothing Then
            For Each objChild In objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & key & "']")
                objElement = FirstChildElementMatchingQuery(objChild, strQuery)
                If Not objElement Is Nothing Then
                    Exit For
                End If
            Next objChild
        End If

        Return objElement
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Returns true if the score report should be hidden
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Friend ReadOnly Property HideScoreReport() As Boolean
        Get
            Dim k As String = VELTADORUtility.GetAttributeValue(mobjResultXml.DocumentElement, "SRO", "")

            If IgnoreHideScoreReport = False Then
                If Not String.IsNullOrEmpty(k) AndAlso Utility.IsStringNumeric(k, Nothing) Then
                    'the criteria to hide the score report is a number so convert to boolean
                    Select Case Convert.ToInt32(k)
                        Case 0
                            Return True
                        Case -1, 1, 2, 3
                            Return False
                    End Select
                End If

                ' Reading this property has a side effect. The first read after
                ' mblnRemoveHideScoreReport is set deletes HS, so later reads fall back to "0" and
                ' the report is no longer hidden. This is reached only when SRO did not decide.
                If mblnRemoveHideScoreReport Then
                    If mobjResultXml.DocumentElement.GetAttributeNode("HS") Is Nothing = False Then
                        mobjResultXml.DocumentElement.RemoveAttribute("HS")
                    End If

                    mblnRemoveHideScoreReport = False
                End If

                ' HS is parsed as an integer, then any nonzero value hides the report. For
                ' example, "2" gives True. A non-integer HS throws.
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "HS", "0")))
            End If

            Return False
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Returns true if an element can be navigated to based on cached XML 
    '''     and the current mode
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Private Function IsElementNavigatable(ByVal objElement As XmlElement, Optional ByVal blnSkipReadOnly As Boolean = False) As Boolean
        Dim strQuery As String
        Dim delv As DeliverableOptions

        ' A missing element counts as navigable.
        If objElement Is Nothing Then
            Return True
        Else
            ' Any element that does not contain descendants that we can deliver is not eligible
            ' to take, score or view.
            ' We preference this logic with the following: Any element that has a Del property
            ' value of Hide or Hide Siblings will be skipped.  Even though one can only deliver
            ' a hidden passage in the first position, once we move past that position, one can
            ' only view hidden Items with OT = Item.  Since OT = Passage, the logic does not
            ' allow us to see the Item.

            ' skip the objElement if necessary
            delv = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Del", "0")), DeliverableOptions)

            ' Read-only elements are skipped only in normal mode, and only when the caller asks
            ' for it.
            If TestMode = EnumTestMode.etmNormal AndAlso blnSkipReadOnly AndAlso Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objElement, "ronly", "False")) Then
                Return False
            End If

            If TestMode = EnumTestMode.etmReadOnlyReview Then
                If delv = DeliverableOptions.delvNoNoNavigation Then
                    Return False
                End If
            End If

            ' In normal mode, any Del other than delvNormal blocks the element with two
            ' exceptions. ReviewNavigateOnce is allowed in comment mode, and OnlyReviewAllowed is
            ' allowed during a review. The empty branches are those allowances.
            If TestMode = EnumTestMode.etmNormal AndAlso delv <> DeliverableOptions.delvNormal Then

                'MR19690: delivery options not obeyed after review
                If CommentMode AndAlso delv = DeliverableOptions.delvReviewNavigateOnce Then
                ElseIf mreviewMode <> ReviewNavigationModes.reviewNone AndAlso delv = DeliverableOptions.delvOnlyReviewAllowed Then
                Else
                    Return False
                End If
            End If

            ' The score report (OT 8) is refused whether it is a group or an item. This reads
            ' HideScoreReport on every call, with its side effect.
            If HideScoreReport Then
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) = ObjectType.Item_ScoreReport Then
                    'score report should be hidden until test is completed
                    Return False
                End If
            End If

            If objElement.Name.Equals("Group", StringComparison.Ordinal) Then
                strQuery = Nothing

                ' This is appended inside the item predicate, hence the leading " and ". Normal
                ' callers drop SOR items, and Delivery callers also drop tutorial and survey
                ' items. Reporting and Specified callers add no filter.
                Select Case mrtcReviewToCaller
                    Case EnumReviewToCaller.Normal
                        strQuery = " and ((@SOR = '0') or not(@SOR))"

                    Case EnumReviewToCaller.Delivery
                        strQuery = " and ((@SOR = '0') or not(@SOR)) and ((@Tut = '0') or not(@Tut)) and ((@Svy = '0') or not(@Svy))"

                    Case EnumReviewToCaller.Reporting, EnumReviewToCaller.Specified
                        strQuery = ""
                End Select

                If SkipCustomQuestions Then
                    strQuery = strQuery & " and ((@CQ = '0') or not(@CQ))"
                End If

                Select Case mreviewMode
                    Case ReviewNavigationModes.reviewNone
                        Return True
                    Case ReviewNavigationModes.reviewItem
                        Return False
                    Case ReviewNavigationModes.reviewNormal
                        ' reviewNormal is the only mode that does not require OT 4, so a group
                        ' qualifies here with any kind of child item.
                        strQuery = "Result/Props/Item[(@Parent='%parent%')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)
                    Case ReviewNavigationModes.reviewMarked
                        ' For example, with a Normal caller this builds
                        ' "Result/Props/Item[(@Parent='%parent%') and (@Marked = '1') and (@OT =
                        ' '4') and ((@SOR = '0') or not(@SOR))]".
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Marked = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)
                    Case ReviewNavigationModes.reviewForComment
                        strQuery = "Result/Props/Item[(@Parent='%parent%')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewMarkedForComment
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Comark = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewIncomplete
                        ' A missing Complete or Correct attribute counts as 0, matching the "0"
                        ' default used for single items below.
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and ((@Complete = '0') or not(@Complete))" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewIncorrect
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and ((@Correct = '0') or not(@Correct))" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewCorrect
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Correct = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewComplete
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Complete = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewMarkedAndCorrect
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Correct = '1') and (@Marked = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    Case ReviewNavigationModes.reviewMarkedAndIncorrect
                        strQuery = "Result/Props/Item[(@Parent='%parent%') and ((@Correct = '0') or not(@Correct)) and (@Marked = '1')" & " and (@OT = '4')" & strQuery & "]"
                        Return AnyChildElementMatchesQuery(objElement, strQuery)

                    ' An unlisted review mode falls through to the final Return True.
                    Case Else
                End Select
            Else
                ' objElement is a question (content element)
                Dim blnValid As Boolean = True

                ' In the review modes, blnValid starts False. It stays False when Exit Select is
                ' hit for a tutorial or survey item from a Delivery caller, an item outside the
                ' reporting groups, or an item outside the item list.
                Select Case mreviewMode
                    Case ReviewNavigationModes.reviewNone, ReviewNavigationModes.reviewItem

                    Case Else
                        blnValid = False

                        If mrtcReviewToCaller = EnumReviewToCaller.Delivery Then
                            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Tut", "0")) <> 0 OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Svy", "0")) <> 0 Then
                                Exit Select
                            End If
                        End If

                        If mblnCompareReportingGroups Then
                            Dim co As XmlElement = VELTADORUtility.GetTestElement(objElement, TestXml, True)
                            Dim rg As String = VELTADORUtility.GetAttributeValue(co, "RP", "")
                            If Not Utility.RPListContainsReportingGroup(rg, mstrReviewReports) Then
                                'not in list of questions
                                Exit Select
                            End If
                        End If

                        If mblnCompareItemList Then
                            Dim co As XmlElement = VELTADORUtility.GetTestElement(objElement, TestXml, True)
                            Dim itemName As String = VELTADORUtility.GetAttributeValue(co, "Name", "")

                            If Array.IndexOf(mstrReviewItems, itemName) < 0 Then
                                'not in list of questions
                                Exit Select
                            End If
                        End If

                        If SkipCustomQuestions Then
                            blnValid = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "CQ", "0")) = 0
                        Else
                            blnValid = True
                        End If
                End Select

                ' For the review modes we do not check for the alternate rules.  It is possible that
                ' alternate rules could actually affect the element's current values
                Select Case mreviewMode
                    ' Outside review, blnValid is ignored and only the custom-question filter
                    ' applies.
                    Case ReviewNavigationModes.reviewNone
                        Return Not SkipCustomQuestions OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "CQ", "0")) = 0
                    Case ReviewNavigationModes.reviewItem
                        Return False
                    Case ReviewNavigationModes.reviewNormal
                        ' In every review mode, an item with a nonzero SOR is excluded. Every mode
                        ' except reviewNormal also requires OT 4.
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewMarked
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Marked", "0")) <> 1 _
                       OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                       OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewForComment
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                       OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewMarkedForComment

                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Comark", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid

                    Case ReviewNavigationModes.reviewIncomplete
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Complete", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewIncorrect
                        ' Correct is read as a Double, so a partial value such as "0.5" is neither
                        ' 0 nor 1. Such an item is left out of both the correct and the incorrect
                        ' review modes.
                        If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objElement, "Correct", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewCorrect
                        If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objElement, "Correct", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewComplete
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Complete", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewMarkedAndCorrect
                        If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objElement, "Correct", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Marked", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case ReviewNavigationModes.reviewMarkedAndIncorrect
                        If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objElement, "Correct", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Marked", "0")) <> 1 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "SOR", "0")) <> 0 _
                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) <> ObjectType.objItem Then
                            Return False
                        End If

                        Return blnValid
                    Case Else
                End Select
            End If
            Return True
        End If
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Switch back from review mode
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Friend Sub UnsetReviewMode()
        Dim objPlayerElement As XmlElement = mobjResultXml.DocumentElement

        ' The root attributes and the fields below must stay in step, because other code reads
        ' IsReview from the root.
        objPlayerElement.SetAttribute("IsReview", "False")
        objPlayerElement.SetAttribute("Caller", "")
        objPlayerElement.SetAttribute("RTC", "0")
        objPlayerElement.SetAttribute("RR", "")
        objPlayerElement.SetAttribute("RD", "")
        objPlayerElement.SetAttribute("RE", "")
        objPlayerElement.SetAttribute("LNI", "")
        objPlayerElement.SetAttribute("CPRI", "")
        objPlayerElement.SetAttribute("ReviewMode", "0")
        objPlayerElement.SetAttribute("IRM", "0")

        mblnIsReview = False
        mrtcReviewToCaller = EnumReviewToCaller.Normal    ' reserved for figuring out where we started the review
        mreviewMode = ReviewNavigationModes.reviewNone
        mblnCompareReportingGroups = False
        mblnCompareItemList = False

    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Set values in playerobject and in recordset when a valid item
    '''     is selected for review.
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Private Sub SetReviewMode(ByVal objGroup As XmlElement)
        Dim objPlayerElement As XmlElement

        ' The group passed in is flagged Reviewed before the root attributes are reset.
        VELTADORUtility.SetAttributeValue(objGroup, "Reviewed", "True")
        objPlayerElement = mobjResultXml.DocumentElement
        objPlayerElement.SetAttribute("ReviewMode", "0")
        objPlayerElement.SetAttribute("IsReview", "True")
        objPlayerElement.SetAttribute("Caller", "")
        objPlayerElement.SetAttribute("LNI", "")
        objPlayerElement.SetAttribute("RTC", "0")
        objPlayerElement.SetAttribute("RR", "")
        objPlayerElement.SetAttribute("RD", "")
        objPlayerElement.SetAttribute("CPRI", "")

        ' RE is recorded only for these modes. For example, it becomes "Result/Props/Item[@Key =
        ' 'K7']". This assumes the result element shares the test element's name and Key. In other
        ' modes, RE keeps its earlier value.
        Select Case mreviewMode
            Case ReviewNavigationModes.reviewNone, ReviewNavigationModes.reviewForComment
                If Not mobjCurrentXMLElement Is Nothing Then
                    objPlayerElement.SetAttribute("RE", String.Format("Result/Props/{0}[@Key = '{1}']", mobjCurrentXMLElement.Name, mobjCurrentXMLElement.GetAttribute("Key")))
                End If

            Case ReviewNavigationModes.reviewMarkedForComment
                If Not mobjCurrentXMLElement Is Nothing Then
                    objPlayerElement.SetAttribute("RE", String.Format("Result/Props/{0}[@Key = '{1}']", mobjCurrentXMLElement.Name, mobjCurrentXMLElement.GetAttribute("Key")))
                End If
        End Select

        ' The mode is reset only after it has been read above to decide on RE.
        mreviewMode = ReviewNavigationModes.reviewNone
        mblnCompareReportingGroups = False
        mblnCompareItemList = False
        mblnIsReview = True

    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <Summary>
    '''     Skips through the tree until we find a valid group.  OT = Item
    '''     will always be valid.  When the first valid group is found, a query
    '''     will be used to find the first valid child node.  If one is found
    '''     it will be made current and set to review mode.
    ''' </Summary>
    ''' ----------------------------------------------------------------------------
    Private Function MoveToReview(ByVal objGroup As XmlElement) As XmlElement
        Dim delv As DeliverableOptions

        ' Climbing the parents stops here once a parent lookup gives Nothing.
        If objGroup Is Nothing Then
            Return Nothing
        End If

        ' Group is valid, now check children
        delv = CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "Del", Convert.ToString(0))), DeliverableOptions)

        ' These are the same three Del cases that IsElementNavigatable allows. Any other Del ends
        ' the search with Nothing instead of climbing.
        If delv = DeliverableOptions.delvNormal OrElse (CommentMode AndAlso delv = DeliverableOptions.delvReviewNavigateOnce) OrElse (mreviewMode <> ReviewNavigationModes.reviewNone AndAlso delv = DeliverableOptions.delvOnlyReviewAllowed) Then
            ' WR 0 climbs to the parent. 1, 2 and 4 stop here unless a comment review is running.
            ' 5 stops here only during a comment review. 3 ends with no move, and any other value
            ' returns Nothing.
            Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WR", "0"))  'What's review?
                Case 0  ' Don't care (backtrack up or down)
                    Return MoveToReview(VELTADORUtility.GetParentElement(objGroup))

                Case 1, 2, 4
                    ' The group is valid, but at this point we don't care about the
                    ' children and don't want to keep stepping up.  Since no child selection was 
                    ' made, we are done.
                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                        Return MoveToReview(VELTADORUtility.GetParentElement(objGroup))
                    Else
                        ' GoToElement may substitute a passage or its parent. That returned
                        ' element is the one flagged Reviewed.
                        objGroup = GoToElement(objGroup)
                        SetReviewMode(objGroup)
                        Return objGroup
                    End If
                Case 5
                    If CommentMode AndAlso mreviewMode <> ReviewNavigationModes.reviewNone Then
                        objGroup = GoToElement(objGroup)
                        SetReviewMode(objGroup)
                        Return objGroup

                    End If
                    'no child selected
                    Return MoveToReview(VELTADORUtility.GetParentElement(objGroup))

                Case 3
                    Return Nothing
            End Select
        End If

        Return Nothing
    End Function

#End Region

End Class
