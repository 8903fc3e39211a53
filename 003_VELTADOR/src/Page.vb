' Represents one delivered page of a test: it pairs a test-definition element with its matching
' element in the result document, gathers the displayable items beneath it into a keyed
' collection, and exposes page settings read from both documents. Callers must set XMLResult first
' and then XMLTestElement. The setter resolves the result element through XMLResult, reads the
' review-mode attributes from its root, resets the per-page counters and caches, and walks the
' result tree with CreateItemObjects and IsItemDisplayable to build the items, the name-to-index
' list and the question tallies. Most getters then read attributes lazily, often inherited from
' ancestor elements. The update methods write visit time, retries, history, attempts and
' delivery-mode bits back into the result document or the navigator, which is reached through a
' weak reference that every created Item also receives.
Imports System.Text
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities


Public Class Page
    ''' <summary>
    ''' Weak link to the owning Navigator, dereferenced by NavigatorObject and handed unchanged to
    ''' each Item built in CreateItemObjects, so it has to be assigned before XMLTestElement is set.
    ''' </summary>
    Friend WeakNavigator As WeakReference
    ''' <summary>
    ''' Records whether XMLReviewElement has already searched; a separate flag is needed because the
    ''' search can legitimately end with Nothing, which the cached element alone could not tell
    ''' apart from a search not yet made. ResetPage clears it.
    ''' </summary>
    Private mblnGotReviewGroup As Boolean = False
    Private mobjReviewGroup As Xml.XmlElement
    ''' <summary>
    ''' Raised by CreateItemObjects when any added item has ItemType PointClick; the XMLTestElement
    ''' setter lowers it before rebuilding the items.
    ''' </summary>
    Private mblnContainsHotspots As Boolean = False

    ''' <summary>
    ''' Result document for the whole session; it has to be assigned before XMLTestElement because
    ''' the setter reads its root attributes and resolves the page's result element from it.
    ''' </summary>
    Private mobjXMLResult As Xml.XmlDocument
    ''' <summary>
    ''' The test-definition element this page shows, assigned through XMLTestElement.
    ''' </summary>
    Private mobjXMLElement As Xml.XmlElement
    ''' <summary>
    ''' Cached match of the test element inside XMLResult, filled lazily by XMLResultElement and
    ''' cleared by ResetPage. MarkType and the Exhibit properties read this field directly, so they
    ''' rely on the setter having resolved it through its GFD lookup.
    ''' </summary>
    Private mobjXMLResultElement As Xml.XmlElement
    ''' <summary>
    ''' True only when the test element is a Group whose result element carries GFD 2; fixed when
    ''' the page is set and used to split page time across items.
    ''' </summary>
    Private mblnGroupedForDisplay As Boolean
    ''' <summary>
    ''' 1-based VB Collection of Item objects keyed by ItemID, in the depth-first order of the
    ''' result tree walk.
    ''' </summary>
    Private mcolItems As Collection
    ''' <summary>
    ''' Comma-delimited name and index list built by CreateItemObjects; starting as an empty string
    ''' lets ItemExists return False before any page is set.
    ''' </summary>
    Private mstrItemList As String
    ''' <summary>
    ''' Lazy comma-joined caches behind CurrentItems, CurrentIWItemDescriptions and CurrentItemKeys;
    ''' the XMLTestElement setter blanks them so they rebuild for the new item set.
    ''' </summary>
    Private mstrCurrentItems As String
    Private mstrCurrentIWItemDescriptions As String
    Private mstrCurrentItemKeys As String

    ''' <summary>
    ''' Review navigation mode read from the ReviewMode attribute of the result root;
    ''' IsItemDisplayable switches on it to filter items.
    ''' </summary>
    Private mreviewMode As Navigator.ReviewNavigationModes
    ''' <summary>
    ''' Review-to-caller kind from the RTC root attribute. When it is not None, AllowReview,
    ''' WhenReview and the review totals report nothing, and IsItemDisplayable skips its SOR check.
    ''' </summary>
    Private mrtcReviewToCaller As Navigator.EnumReviewToCaller
    ''' <summary>
    ''' Reporting group names from the RR attribute, split on ~~ with empty entries removed;
    ''' consulted only while mblnCompareReportingGroups is True.
    ''' </summary>
    Private mstrReviewReports As String()
    ''' <summary>
    ''' Item names from the RSI attribute, split the same way; consulted only while
    ''' mblnCompareItemList is True.
    ''' </summary>
    Private mstrReviewItems As String()
    ''' <summary>
    ''' Names accepted by IsIncludedItem; because it binary-searches, the array has to be sorted
    ''' with the default string comparer.
    ''' </summary>
    Private mstrIncludedItems As String()
    Private mblnCompareReportingGroups As Boolean
    Private mblnCompareItemList As Boolean

    ''' <summary>
    ''' Set from the DG attribute while the result is not complete; when True, MarkType reports
    ''' mtNone.
    ''' </summary>
    Private mblnDisabledGuess As Boolean

    ''' <summary>
    ''' Counts only queryable items whose IsQuestion is True; TotalQuestions, SkippedItemsExist and
    ''' the time-splitting methods read it.
    ''' </summary>
    Private mintTotalQuestions As Integer 'The default total here is 0
    Private mintTotalCompleted As Integer 'The default number completed here is 0
    ''' <summary>
    ''' Counterparts for queryable items that are not questions; the Total properties use them in
    ''' place of the question counts when the page holds no question.
    ''' </summary>
    Private mintTotalTutSvyQuestions As Integer 'The default total here is 0
    Private mintTotalTutSvyCompleted As Integer 'The default number completed here is 0
    ''' <summary>
    ''' Per-page caches filled on first read and cleared by ResetPage.
    ''' </summary>
    Private mstrSurveyName As String
    Private mstrSectionDescription As String
    Private mstrSectionName As String

    ''' <summary>
    ''' Becomes True once any queryable question is added; it decides whether the totals come from
    ''' the question counters or the non-question counters.
    ''' </summary>
    Private mblnContainsQuestions As Boolean = False
    Private mblnExcludeNonQuestions As Boolean = False
    Private mobjExhibits As ArrayList = Nothing
    ''' <summary>
    ''' When True, the XMLTestElement setter also builds items from result elements linked to
    ''' Props/Item entries marked IWSR=1.
    ''' </summary>
    Private mblnIncludeDisplaysWithScoreReport As Boolean = False
    ''' <summary>
    ''' When True, the XMLTestElement setter skips reading the review-mode attributes from the
    ''' result root.
    ''' </summary>
    Friend Property IgnoreReviewMode As Boolean = False

    ''' <summary>
    ''' Starting with an empty item list means ItemExists returns False rather than failing before
    ''' the first page is set.
    ''' </summary>
    Public Sub New()
        mobjExhibits = New ArrayList
        mstrItemList = ""
    End Sub

    ''' <summary>
    ''' Called by the XMLTestElement setter after the new element is assigned and before any item is
    ''' created, so the counters the walk increments start from zero and the result element is
    ''' looked up again. It leaves mblnDisabledGuess, the review-mode fields and the hotspot flag to
    ''' other code.
    ''' </summary>
    Private Sub ResetPage()
        'reinitializes some button info that may change between pages. BEWARE!
        mblnGotReviewGroup = False
        mobjXMLResultElement = Nothing
        mblnContainsQuestions = False
        mintTotalQuestions = 0
        mintTotalTutSvyQuestions = 0
        mintTotalCompleted = 0
        mintTotalTutSvyCompleted = 0
        mstrSurveyName = String.Empty
        mstrSectionDescription = String.Empty
        mstrSectionName = String.Empty
    End Sub

    ''' <summary>
    ''' Read by IsItemDisplayable while items are built, so it must be assigned, already sorted,
    ''' before XMLTestElement.
    ''' </summary>
    Public Property IncludedItems As String()
        Get
            Return mstrIncludedItems
        End Get
        Set(value As String())
            mstrIncludedItems = value
        End Set
    End Property

    ''' <summary>
    ''' Read inside the XMLTestElement setter, so it has to be set beforehand to take effect.
    ''' </summary>
    Friend Property IncludeDisplaysWithScoreReport As Boolean
        Get
            Return mblnIncludeDisplaysWithScoreReport
        End Get
        Set(value As Boolean)
            mblnIncludeDisplaysWithScoreReport = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this property limits the items in the page to only questions.
    ''' This needs to be set before the XMLTestElement is set.
    ''' </summary>
    Friend Property ExcludeNonQuestions As Boolean
        Get
            Return mblnExcludeNonQuestions
        End Get
        Set(value As Boolean)
            mblnExcludeNonQuestions = value
        End Set
    End Property


    Public Property XMLResult() As Xml.XmlDocument
        Get
            Return mobjXMLResult
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            mobjXMLResult = Value
            ' Only an incomplete result, with Complete missing or 0, refreshes the disabled-guess
            ' flag; a complete result leaves the flag as it was. DG is parsed as an integer, so 1
            ' gives True and 0 gives False.
            If mobjXMLResult IsNot Nothing AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "Complete", "0")) = 0 Then
                mblnDisabledGuess = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "DG", "0")))
            End If
        End Set
    End Property

    Public ReadOnly Property XMLResultElement() As Xml.XmlElement
        Get
            If mobjXMLResultElement Is Nothing AndAlso mobjXMLElement IsNot Nothing Then
                ' Changed is review test page always have 
                ' GFD="2":Gets result for XpathExpression in Results/Props					
                mobjXMLResultElement = mobjXMLResult.SelectSingleNode("Result/Props/" & mobjXMLElement.Name & "[@Key='" & mobjXMLElement.GetAttribute("Key") & "']") 'return the item
            End If
            Return mobjXMLResultElement
        End Get
    End Property

    ''' <summary>
    ''' Climbs from a result element toward the root until it finds the group whose WR fits the
    ''' current comment mode. wrNo groups are always passed over, wrForComment groups are taken only
    ''' in comment mode, and any other WR is taken only outside comment mode. Example: outside
    ''' comment mode, an item without WR whose parent has WR 4 yields the parent. Climbing past the
    ''' root gives Nothing.
    ''' </summary>
    Private Function GetReviewElement(ByVal objGroup As Xml.XmlElement) As Xml.XmlElement
        If objGroup Is Nothing Then
            Return Nothing
        End If
        Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WR", "0"))
            Case EnumWhenReview.wrNo
                Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))

            Case EnumWhenReview.wrForComment
                If NavigatorObject.CommentMode Then
                    Return objGroup
                Else
                    Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))
                End If

            Case Else
                If NavigatorObject.CommentMode Then
                    Return GetReviewElement(VELTADORUtility.GetParentElement(objGroup))
                Else
                    Return objGroup
                End If
        End Select
    End Function

    ''' <summary>
    ''' Computed once per page from XMLResultElement and remembered through mblnGotReviewGroup, so a
    ''' Nothing outcome is not searched again until ResetPage.
    ''' </summary>
    Friend ReadOnly Property XMLReviewElement() As Xml.XmlElement
        Get
            If Not mblnGotReviewGroup Then
                mobjReviewGroup = GetReviewElement(XMLResultElement)
                mblnGotReviewGroup = True
            End If
            Return mobjReviewGroup
        End Get
    End Property

    Friend Property XMLTestElement() As Xml.XmlElement
        Get
            Return mobjXMLElement
        End Get
        Set(ByVal Value As Xml.XmlElement)
            ' A fresh collection is created first, so members reading Items see an empty page even
            ' when the new value is Nothing.
            mcolItems = New Collection
            mobjXMLElement = Value
            ' ResetPage must follow the assignment and come before CreateItemObjects: it clears
            ' the cached result element so the new one is looked up, and it zeroes the counters
            ' the walk increments.
            ResetPage()

            ' The list starts with a comma so that every entry, including the first, is delimited
            ' on both sides, as in ',Q1,1,Q2,2,'.
            Dim itemBuilder As New StringBuilder(",")
            ' Blanking these makes CurrentItems, CurrentIWItemDescriptions and CurrentItemKeys
            ' rebuild for the new items.
            mstrCurrentItems = ""
            mstrCurrentIWItemDescriptions = ""
            mstrCurrentItemKeys = ""

            If mobjXMLElement IsNot Nothing Then
                ' Set flags for comparing the test element's reporting group and the itemlist in the top group of the scenario to those recorded 
                ' in the review mode attributes.
                '
                mblnCompareReportingGroups = False
                mblnCompareItemList = False
                ' Review state comes from the result root. ReviewMode chooses the filter in
                ' IsItemDisplayable, and RTC decides whether reporting groups (RR) or a specified
                ' item list (RSI) narrows it further. At most one of the two compare flags ends up
                ' True.
                If IgnoreReviewMode = False Then
                    mreviewMode = Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "ReviewMode", "0"))
                    If mreviewMode <> Navigator.ReviewNavigationModes.reviewNone Then
                        mrtcReviewToCaller = Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "RTC", "0"))
                        Select Case mrtcReviewToCaller
                            Case Navigator.EnumReviewToCaller.Reporting
                                ' Example: RR='A~~B~~' gives {A, B}, because the trailing empty
                                ' entry is dropped.
                                mstrReviewReports = VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "RR", "").Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                                mblnCompareReportingGroups = True

                            Case Navigator.EnumReviewToCaller.Specified
                                mstrReviewItems = VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "RSI", "").Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                                mblnCompareItemList = True
                        End Select
                    End If
                End If

                ' Grouping for display needs both a Group test element and GFD 2 on its result
                ' element. This is also the first use of XMLResultElement for the page, which
                ' fills the cached field that CreateItemObjects and MarkType rely on.
                mblnGroupedForDisplay = mobjXMLElement.Name.Equals("Group", StringComparison.Ordinal) AndAlso (Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "GFD", "0")) = 2)
                mblnContainsHotspots = False

                ' Response group
                CreateItemObjects(XMLResultElement, itemBuilder)

                ' Items marked IWSR=1 in the test's Props are added after the page's own items.
                ' Their indexes therefore continue the same sequence, and their question counts
                ' join the page totals; a linked entry whose result element is not found is
                ' skipped.
                If IncludeDisplaysWithScoreReport Then
                    Dim linkedDisplays As Xml.XmlNodeList
                    linkedDisplays = mobjXMLElement.OwnerDocument.DocumentElement.SelectNodes("Props/Item[@IWSR=1]")
                    For Each resultElement As Xml.XmlElement In linkedDisplays
                        Dim parentResultElement As Xml.XmlElement
                        parentResultElement = VELTADORUtility.GetResultElement(resultElement, Me.XMLResult, True)
                        If parentResultElement IsNot Nothing Then
                            CreateItemObjects(parentResultElement, itemBuilder)
                        End If
                    Next
                End If

                ' Stored only after every CreateItemObjects call has appended, so ItemExists and
                ' ItemIndex see the complete list.
                mstrItemList = itemBuilder.ToString
            End If
        End Set
    End Property

    Public ReadOnly Property Items() As Collection
        Get
            Return mcolItems
        End Get
    End Property

    ''' <summary>
    ''' Matches a whole comma-delimited token with ordinal comparison, so looking up Q1 does not
    ''' match Q10.
    ''' </summary>
    Default Public ReadOnly Property ItemExists(ByVal strItemID As String) As Boolean
        Get
            ' NOTE: the item list format is like this: ",item1,1,item2,2,"
            If mstrItemList.IndexOf("," & strItemID & ",", StringComparison.Ordinal) = -1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Finds the token, steps past the name and its two commas, and parses up to the next comma.
    ''' Example: in ',Q1,1,Q2,2,' a lookup of Q2 finds the token at 5, moves to 9, finds the next
    ''' comma at 10 and parses '2'. An unknown name returns 0, which no item has because indexes
    ''' start at 1.
    ''' </summary>
    Public ReadOnly Property ItemIndex(ByVal strItemID As String) As Integer
        Get
            ' NOTE: the item list format is like this: ",item1,1,item2,2,"
            Dim lngIndex As Integer = mstrItemList.IndexOf("," & strItemID & ",", StringComparison.Ordinal)
            Dim intItemIndex As Integer
            If lngIndex >= 0 Then
                lngIndex += strItemID.Length + 2
                Dim intEnd As Integer = mstrItemList.IndexOf(",", lngIndex, StringComparison.Ordinal)
                If intEnd > lngIndex Then
                    intItemIndex = Convert.ToInt32(mstrItemList.Substring(lngIndex, intEnd - lngIndex))
                End If
            End If

            Return intItemIndex
        End Get
    End Property


    ''' <summary>
    ''' Now returns Passage Frame without scenario + passage i.e. Group\Frame.
    ''' Use PassageName to get passage name and Frame for frame
    ''' </summary>
    Public ReadOnly Property Passage() As String
        Get
            ' For Reviews passages should be empty.
            If Not IsReview Then
                ' For an Item result element, the inherited PassageURID is looked up from the test
                ' element's parent; otherwise it comes from the test element itself. Backslashes
                ' become forward slashes, so 'Set\Frame1' gives 'Set/Frame1'.
                If Me.XMLResultElement.Name.Equals("Item", StringComparison.Ordinal) Then
                    Return (VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(mobjXMLElement), "PassageURID")).Replace("\"c, "/"c)
                Else
                    Return (VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "PassageURID")).Replace("\"c, "/"c)
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property EnabledTools As Long
        Get
            Dim lngEnabledTools As Long
            Dim strEnabledTools As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "EnabledTools")

            ' A missing or non-numeric inherited value yields 0; a numeric one is returned as a
            ' 64-bit value.
            If Not String.IsNullOrEmpty(strEnabledTools) AndAlso Utility.IsStringNumeric(strEnabledTools, Nothing) Then
                lngEnabledTools = Convert.ToInt64(strEnabledTools)
            Else
                lngEnabledTools = 0
            End If

            Return lngEnabledTools
        End Get
    End Property

    Public ReadOnly Property PassageName As String
        Get
            ' With no passage, this falls back to the Name of the element that carries an
            ' inherited URID, starting from the parent for an Item result as Passage does.
            ' Otherwise it takes the value SplitURID writes into its second by-reference argument.
            Dim strPassageFrame As String = Passage
            Dim strPassageName As String = String.Empty

            If String.IsNullOrEmpty(strPassageFrame) Then
                Dim objResultElement As Xml.XmlElement = Nothing
                If Me.XMLResultElement.Name.Equals("Item", StringComparison.Ordinal) Then
                    objResultElement = VELTADORUtility.GetElementWithInheritedAttribute(VELTADORUtility.GetParentElement(mobjXMLElement), "URID")
                Else
                    objResultElement = VELTADORUtility.GetElementWithInheritedAttribute(mobjXMLElement, "URID")
                End If

                If objResultElement IsNot Nothing Then
                    strPassageName = VELTADORUtility.GetAttributeValue(objResultElement, "Name", "")
                End If
            Else
                Dim strDisplayUrid As String = String.Empty
                Dim strExtension As String = ""
                VELTADORUtility.SplitURID(strPassageFrame, strDisplayUrid, strPassageName, strExtension)
            End If

            Return strPassageName
        End Get
    End Property

    ''' <summary>
    ''' Now returns only frame. Passage name and scenario is not included.
    ''' </summary>
    Public ReadOnly Property Frame() As String
        Get
            ' Mirrors Passage but reads URID instead of PassageURID; reviews get an empty string.
            If Not IsReview Then
                If Me.XMLResultElement.Name.Equals("Item", StringComparison.Ordinal) Then
                    Return (VELTADORUtility.GetInheritedAttribute(VELTADORUtility.GetParentElement(mobjXMLElement), "URID")).Replace("\"c, "/"c)
                Else
                    Return (VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "URID")).Replace("\"c, "/"c)
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ExhibitPosition As Integer
        Get
            Dim intExhibitPosition As Integer = 0
            Dim strExhibitPosition As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ExhibitPosition")
            Dim intPos As Integer
            ' Only whole numbers 0 through 4 are accepted; '7', '-1' or text fall back to 0.
            If Not String.IsNullOrEmpty(strExhibitPosition) AndAlso Integer.TryParse(strExhibitPosition, intPos) AndAlso intPos >= 0 AndAlso intPos <= 4 Then
                intExhibitPosition = intPos
            End If
            Return intExhibitPosition
        End Get
    End Property
 

    Public ReadOnly Property ExhibitFrame As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ExhibitFrame")
        End Get
    End Property

    Public ReadOnly Property ExhibitTabItemTitle As String
        Get
            Dim strTabItemTitle As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ExhibitTabItemTitle")
            ' An empty or missing inherited value falls back to the fixed label 'Question';
            ' ExhibitTabGroupTitle does the same with 'Questions'.
            If String.IsNullOrEmpty(strTabItemTitle) Then
                strTabItemTitle = "Question"
            End If
            Return strTabItemTitle
        End Get
    End Property

    Public ReadOnly Property ArticleDescription As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ArticleDescription")
        End Get
    End Property

    Public ReadOnly Property ArticleURL As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ArticleURL")
        End Get
    End Property

    Public ReadOnly Property FormSetID As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "FormSetID")
        End Get
    End Property

    Public ReadOnly Property ExhibitTabGroupTitle As String
        Get
            Dim strTabGroupTitle As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ExhibitTabGroupTitle")
            If String.IsNullOrEmpty(strTabGroupTitle) Then
                strTabGroupTitle = "Questions"
            End If
            Return strTabGroupTitle
        End Get
    End Property

    ''' <summary>
    ''' These three properties read and write the cached result element field rather than
    ''' XMLResultElement, so they depend on the XMLTestElement setter having resolved it. Missing
    ''' attributes read as 0 or as an empty list.
    ''' </summary>
    Public Property ExhibitCount() As Int64
        Get
            Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(mobjXMLResultElement, "ExhibitCount", "0"))
        End Get
        Set(ByVal Value As Int64)
            VELTADORUtility.SetAttributeValue(mobjXMLResultElement, "ExhibitCount", Value.ToString())
        End Set
    End Property

    Public Property ExhibitList() As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjXMLResultElement, "ExhibitList", "")
        End Get
        Set(ByVal Value As String)
            VELTADORUtility.SetAttributeValue(mobjXMLResultElement, "ExhibitList", Value)
        End Set
    End Property

    Public Property ExhibitsSeen() As Int64
        Get
            Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(mobjXMLResultElement, "ExhibitsSeen", "0"))
        End Get
        Set(ByVal Value As Int64)
            VELTADORUtility.SetAttributeValue(mobjXMLResultElement, "ExhibitsSeen", Value.ToString())
        End Set
    End Property

    Public ReadOnly Property DisplayInTabs As Boolean
        Get
            ' Read from the test element itself, not inherited. Only the exact text '1' gives
            ' True, so '01' or 'true' give False; DisplayInAccordion follows the same rule.
            Dim strTabbed As String = VELTADORUtility.GetAttributeValue(mobjXMLElement, "DisplayInTabs", "0")
            If Utility.IsStringNumeric(strTabbed, Nothing) AndAlso strTabbed.Equals("1", StringComparison.Ordinal) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property DisplayInAccordion As Boolean
        Get
            Dim strAccordioned As String = VELTADORUtility.GetAttributeValue(mobjXMLElement, "DisplayInAccordion", "0")
            If Utility.IsStringNumeric(strAccordioned, Nothing) AndAlso strAccordioned.Equals("1", StringComparison.Ordinal) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property TestMaster() As String
        Get
            Dim strTestMaster As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "TestMaster")
            ' A missing inherited value falls back to the DefaultTestmaster resource, which
            ' GetDefaultTestMaster wraps in a style element.
            If strTestMaster.Length = 0 Then
                strTestMaster = GetDefaultTestMaster()
            End If
            Return strTestMaster
        End Get
    End Property

    Public ReadOnly Property UIName() As String
        Get
            Dim strUIName As String = VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "UIName", "")
            If strUIName.Length = 0 Then
                strUIName = "DefaultUserInterface\DefaultUserInterface"
            End If
            Return strUIName
        End Get
    End Property

    Public ReadOnly Property UIType() As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "UIType", "")
        End Get
    End Property

    Public ReadOnly Property ItemStartNumber() As String
        Get
            Dim objItem As Item = Nothing
            ' Collection indexes start at 1, so Item(1) is the first item CreateItemObjects added,
            ' and an empty page gives an empty string. ItemEndNumber uses Item(Count) in the same
            ' way.
            If mcolItems.Count > 0 Then
                objItem = mcolItems.Item(1)
                Return objItem.Sequence.ToString
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ItemEndNumber() As String
        Get
            If mcolItems.Count > 0 Then
                Dim objItem As Item = mcolItems.Item(mcolItems.Count())
                Return objItem.Sequence.ToString
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ItemTotalNumber() As String
        Get
            Dim intMaxItems As Integer
            Dim intMinItems As Integer
            Dim intNumDel As Integer
            Dim dblStdError As Double


            Dim objResultGroup As Xml.XmlElement
            ' Looks for a result element with IRT 1 through GetInheritedElement, starting from the
            ' page's result element. If one is found, the total comes from that group's item
            ' limits; otherwise it comes from the inherited LastSeq attribute.
            objResultGroup = VELTADORUtility.GetInheritedElement(Me.XMLResultElement, "IRT", "1", True, False)

            If objResultGroup IsNot Nothing Then
                Dim objParentTestGroup As Xml.XmlElement
                objParentTestGroup = VELTADORUtility.GetTestElement(objResultGroup, XMLTestElement.OwnerDocument, True)

                ' MaxItems and MinItems come through GetUpdateableTestAttribute from the result
                ' group together with its test group, while NumDel is read from the result group
                ' alone.
                intMaxItems = Convert.ToInt32(VELTADORUtility.GetUpdateableTestAttribute(objResultGroup, objParentTestGroup, "MaxItems", "0"))
                intMinItems = Convert.ToInt32(VELTADORUtility.GetUpdateableTestAttribute(objResultGroup, objParentTestGroup, "MinItems", "0"))
                intNumDel = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultGroup, "NumDel", "0"))
                dblStdError = Convert.ToDouble(VELTADORUtility.GetAttributeValue(objParentTestGroup, "StdError", "0"))

                ' A positive MaxItems wins; otherwise the larger of NumDel and MinItems is used.
                ' Example: with MaxItems 0 and MinItems 10, NumDel 12 gives '12' and NumDel 8
                ' gives '10'.
                If intMaxItems > 0 Then
                    Return intMaxItems.ToString
                ElseIf intNumDel > intMinItems Then
                    Return intNumDel.ToString
                ElseIf intNumDel <= intMinItems Then
                    Return intMinItems.ToString
                Else
                    Return "0"
                End If


            Else
                Dim strLastSeq As String
                strLastSeq = VELTADORUtility.GetInheritedAttribute(Me.XMLResultElement, "LastSeq")
                ' A missing or empty LastSeq reports '0'.
                If strLastSeq IsNot Nothing AndAlso strLastSeq.Length <> 0 Then
                    Return strLastSeq
                Else
                    Return "0"
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property RequiredEnum() As Integer
        Get
            Dim intRequired As Integer
            Dim strRequired As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "Required")
            ' Non-numeric or missing inherited values read as 0.
            If strRequired IsNot Nothing AndAlso Utility.IsStringNumeric(strRequired, Nothing) Then
                intRequired = Convert.ToInt32(strRequired)
            Else
                intRequired = 0
            End If
            Return intRequired
        End Get
    End Property

    Public ReadOnly Property ConfirmAnswer() As Boolean
        Get
            Dim blnConfirmAnswer As Boolean
            Dim strConfirmAnswer As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "ConfirmAnswer")
            ' Only the number 1 counts as confirmation; other numbers and non-numeric text give
            ' False.
            If strConfirmAnswer IsNot Nothing AndAlso Utility.IsStringNumeric(strConfirmAnswer, Nothing) Then
                blnConfirmAnswer = (Convert.ToInt32(strConfirmAnswer) = 1)
            Else
                blnConfirmAnswer = False
            End If
            Return blnConfirmAnswer
        End Get
    End Property

    Public ReadOnly Property AllowComment() As Boolean
        Get
            ' Delegates to InheritedAllowComment starting at the test element, so the nearest
            ' element up the chain with a nonzero WC decides.
            Return InheritedAllowComment(mobjXMLElement)
        End Get
    End Property

    Public ReadOnly Property AllowPrevious() As Boolean
        Get
            ' The root attribute has to hold text that Convert.ToBoolean accepts, such as True or
            ' False; no default is applied here.
            Return Convert.ToBoolean(mobjXMLResult.DocumentElement.GetAttribute("AllowPrevious"))
        End Get
    End Property

    Public ReadOnly Property AllowStrikeout() As Boolean
        Get
            'Does auxiliary item exist in the test
            'If it does, get the allowstrikeout attribute of the first auxiliary item 
            'present in the test.
            'If the top level group has disable strikeout set to true then return false.
            'Otherwise return the allowstrikeout attribute of the first auxiliary item
            'present in the test.

            If (NavigatorObject.TestOptions And 34359738368L) = 34359738368L Then
                ' The option mask takes precedence: when all of its bits are set in TestOptions,
                ' strikeout is allowed whatever DS or the tool settings say.
                Return True
            ElseIf Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.XMLResult.DocumentElement, "DS", "0")) = 0 Then
                ' Reached only when the result root's DS is 0. The AllowStrikeout attribute is
                ' read from the top Group, the one without a Parent, under Result/Props of the
                ' test element's owner document.
                Dim objAllowStrikeout As Xml.XmlAttribute = CType(mobjXMLElement.OwnerDocument.SelectSingleNode("Result/Props/Group[not(@Parent)]/@AllowStrikeout"), Xml.XmlAttribute)
                ' A tool that is configurable but not enabled (mask 32 set in ConfigurableTools
                ' and clear in EnabledTools) turns strikeout off before the attribute is
                ' consulted; otherwise the attribute's 0 or 1 decides.
                If (NavigatorObject.ConfigurableTools And 32L) = 32L AndAlso (NavigatorObject.EnabledTools And 32L) = 0L Then
                    Return False
                ElseIf Not objAllowStrikeout Is Nothing Then
                    Return Convert.ToBoolean(Convert.ToInt32(objAllowStrikeout.Value))
                End If
            End If
            ' A nonzero DS, or a missing AllowStrikeout attribute, ends here with False.
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowMarking() As Boolean
        Get
            ' Follows every rule of MarkType, so disabled guessing or a survey result also turns
            ' marking off.
            Return MarkType <> EnumMarkType.mtNone
        End Get
    End Property

    Public ReadOnly Property ExcludeFromParentTiming() As Boolean
        Get
            Dim blnExcludeFromParent As Boolean
            Dim strExcludeFromParent As String = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "EFPT")
            If strExcludeFromParent IsNot Nothing AndAlso Utility.IsStringNumeric(strExcludeFromParent, Nothing) Then
                blnExcludeFromParent = Convert.ToBoolean(Convert.ToInt32(strExcludeFromParent))
            Else
                blnExcludeFromParent = False
            End If
            Return blnExcludeFromParent
        End Get
    End Property

    ''' <summary>
    ''' The last four names are aliases. Check and emtUserMarking equal mtMarkPage (3), and
    ''' Highlight and emtUserMarkingFixedMode equal mtGuessPage (4), so they compare equal to those
    ''' members.
    ''' </summary>
    Public Enum EnumMarkType
        mtNone = 0
        mtMark = 1
        mtGuess = 2
        mtMarkPage = 3
        mtGuessPage = 4
        Check = mtMarkPage
        Highlight = mtGuessPage
        emtUserMarking = mtMarkPage
        emtUserMarkingFixedMode = mtGuessPage
    End Enum

    ''' <summary>
    ''' The OT (object type) numbers of result and test elements; an item is 4.
    ''' </summary>
    Public Enum EnumObjectType
        otTopic = 1
        otSection = 2
        otItem = 4
        otSurvey = 5
        otTutorial = 6
        otScoreReport = 8
    End Enum

    ''' <summary>
    ''' The WR (when review) values of a group; a missing WR is wrNo.
    ''' </summary>
    Public Enum EnumWhenReview
        wrNo = 0
        wrForComment = 1
        wrOnlyCompare = 2
        wrAtEnd = 3
        wrAtAnyTime = 4
        wrAfterFinalRetry = 5
    End Enum

    ''' <summary>
    ''' Values chosen by ReviewStatus by comparing how many review questions remain with how many of
    ''' the page's own questions are unanswered.
    ''' </summary>
    Public Enum EnumReviewStatus
        rvsCompleteAllItems = 0
        rvsImplicitlyComplete = 1
        rvsCompleteSkippedItems = 2
    End Enum

    ''' <summary>
    ''' The Solutions value of the result root; a missing value is soWhenAppropriate.
    ''' </summary>
    Public Enum EnumSolutionsAvailable
        soWhenAppropriate = 0
        soNever = 1
        soAfterCompletion = 2
    End Enum

    ''' <summary>
    ''' Del values that include an element in a page whatever the review mode.
    ''' </summary>
    Public Enum EnumDeleteType
        dtIncluded = 20
        dtAdd = 21
    End Enum

    ''' <summary>
    ''' The SOR value of an item; a missing SOR is RCONESSAY_NO.
    ''' </summary>
    Public Enum EnumScoreReportItems
        RCONESSAY_NO = 0
    End Enum

    ''' <summary>
    ''' The answer is cached on the result root. A root value in True/False text is used directly.
    ''' Otherwise the inherited numeric value from the test element is converted (for example '1' to
    ''' True) and written back to the root, and with neither present 'False' is written. Later pages
    ''' therefore read the root value instead of their own test elements.
    ''' </summary>
    Public ReadOnly Property AllowDiagnostics() As Boolean
        Get
            Dim objDocumentElement As Xml.XmlElement = mobjXMLResult.DocumentElement
            Dim strAllowDiagnostics As String = objDocumentElement.GetAttribute("AllowDiagnostics")
            Dim blnAllowDiagnostics As Boolean

            If Not String.IsNullOrEmpty(strAllowDiagnostics) Then
                blnAllowDiagnostics = Convert.ToBoolean(strAllowDiagnostics)
            Else
                strAllowDiagnostics = VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "AllowDiagnostics")
                If Not String.IsNullOrEmpty(strAllowDiagnostics) Then
                    blnAllowDiagnostics = Convert.ToBoolean(Convert.ToInt16(strAllowDiagnostics))
                    objDocumentElement.SetAttribute("AllowDiagnostics", blnAllowDiagnostics.ToString)
                Else
                    objDocumentElement.SetAttribute("AllowDiagnostics", "False")
                End If
            End If

            Return blnAllowDiagnostics
        End Get
    End Property

    Public ReadOnly Property DiagnosticString() As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "DiagnosticString")
        End Get
    End Property

    Public ReadOnly Property TimeOutMessage() As String
        Get
            Return VELTADORUtility.GetInheritedAttribute(mobjXMLElement, "TimeOutMessage")
        End Get
    End Property

    Public ReadOnly Property TotalCompleted() As Integer
        Get
            'returns total number of questions completed on the page
            If mblnContainsQuestions Then
                ' Example: a survey-only page with three queryable non-question items, two of them
                ' complete, reports 2 here and 3 from TotalQuestions.
                Return mintTotalCompleted
            Else
                Return mintTotalTutSvyCompleted
            End If
        End Get
    End Property

    Public ReadOnly Property ContainsQuestions() As Boolean
        Get
            Return mblnContainsQuestions
        End Get
    End Property

    Public ReadOnly Property TotalQuestions() As Integer
        Get
            'returns total number of questions on the page
            If mblnContainsQuestions Then
                Return mintTotalQuestions
            Else
                Return mintTotalTutSvyQuestions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike mblnGroupedForDisplay, this does not require the test element to be a Group, and it
    ''' rereads GFD on every call.
    ''' </summary>
    Public ReadOnly Property IsGrouped() As Boolean
        Get
            ' Using GFD = 2 to obtain Grouping as CGI or GRADE will return GFD = 1.
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "GFD", "0")) = 2)
        End Get
    End Property

    Public ReadOnly Property MarkType() As EnumMarkType
        Get
            ' mtNone results when guessing is disabled or when the page's result element has a
            ' nonzero Svy. Otherwise the result is the MarkType of the top Group, the one without
            ' a Parent, under Result/Props of the test element's document, or 0 when that
            ' attribute is missing.
            If Not mblnDisabledGuess Then
                If Not Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjXMLResultElement, "Svy", "0"))) Then
                    Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.mobjXMLElement.OwnerDocument.SelectSingleNode("Result/Props/Group[not(@Parent)]"), Xml.XmlElement), "MarkType", "0"))
                End If
                Return EnumMarkType.mtNone
            End If
            
            Return EnumMarkType.mtNone
        End Get
    End Property

    Public ReadOnly Property TargetNext() As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "TargetNext", "")
        End Get
    End Property

    Public ReadOnly Property TargetPrev() As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "TargetPrev", "")
        End Get
    End Property

    Public ReadOnly Property ReviewPage() As String
        Get
            ' Selected from the root Result element of the test element's owner document; a
            ' missing attribute gives an empty string.
            Dim objAttribute As Xml.XmlAttribute = mobjXMLElement.OwnerDocument.SelectSingleNode("Result/@ReviewPage")
            If objAttribute IsNot Nothing Then
                Return objAttribute.Value
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property AllowReview() As Boolean
        Get
            ' Review is offered only without review-to-caller, and then the WR of XMLReviewElement
            ' decides. A WR outside the listed values reaches End Get and returns the default
            ' False.
            If mrtcReviewToCaller = navigator.EnumReviewToCaller.None Then
                Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLReviewElement, "WR", "0"))
                    Case EnumWhenReview.wrNo, _
                         EnumWhenReview.wrAfterFinalRetry
                        Return False

                    Case EnumWhenReview.wrAtAnyTime, _
                         EnumWhenReview.wrAtEnd, _
                         EnumWhenReview.wrOnlyCompare, _
                         EnumWhenReview.wrForComment
                        Return True

                End Select
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property WhenReview() As Integer
        Get
            ' Returns the raw WR of the review group, so numbers outside EnumWhenReview pass
            ' through unchanged; with review-to-caller it is wrNo.
            If mrtcReviewToCaller = navigator.EnumReviewToCaller.None Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLReviewElement, "WR", "0"))
            Else
                Return EnumWhenReview.wrNo
            End If
        End Get
    End Property

    Public ReadOnly Property ReviewStatus() As Integer
        Get
            Dim incompleteFromPage As Integer
            Dim completeFromReview As Integer

            ' Compares the review questions still open (TQ minus TC) with the page's own
            ' unanswered questions. Example: TQ 10 and TC 7 leave 3 open. A page with 4 unanswered
            ' questions gives rvsCompleteSkippedItems, one with 1 unanswered gives
            ' rvsImplicitlyComplete, and TQ equal to TC gives rvsCompleteAllItems.
            If mrtcReviewToCaller = navigator.EnumReviewToCaller.None Then
                'Case added for review-to-caller to allow legibility of "Complete" verbiage on toolbar
                completeFromReview = ReviewTotal - ReviewComplete
                If completeFromReview = 0 Then
                    ' Assigning to the property name sets the value the getter returns when it
                    ' reaches End Get.
                    ReviewStatus = EnumReviewStatus.rvsCompleteAllItems 'Complete/No  status
                Else
                    incompleteFromPage = TotalQuestions - TotalCompleted
                    If incompleteFromPage >= completeFromReview Then
                        ReviewStatus = EnumReviewStatus.rvsCompleteSkippedItems 'Complete All status
                    Else
                        Return EnumReviewStatus.rvsImplicitlyComplete 'Complete Some status
                    End If
                End If
            Else
                Return EnumReviewStatus.rvsCompleteAllItems
            End If
        End Get
    End Property

    Public ReadOnly Property ReviewTotal() As Integer
        Get
            ' TQ and TC are read from the group that XMLReviewElement found; with
            ' review-to-caller, both ReviewTotal and ReviewComplete report 0.
            If mrtcReviewToCaller = navigator.EnumReviewToCaller.None Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLReviewElement, "TQ", "0"))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ReviewComplete() As Integer
        Get
            If mrtcReviewToCaller = navigator.EnumReviewToCaller.None Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLReviewElement, "TC", "0"))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AllowSolution() As Boolean
        Get
            Dim blnTestMode As Boolean = NavigatorObject.TestMode
            Dim intSolutions As Short

            Dim strSolutions As String
            ' Changed for Viewpoint 3.0.1 to indicate solutions may be viewed in review and from incomplete/incorrect item review if showing the score report
            Dim objElement As Xml.XmlElement = mobjXMLResult.DocumentElement
            Dim strScoreReportOnly As String

            ' Solutions defaults to 0 (soWhenAppropriate), and a non-numeric value also leaves
            ' intSolutions at 0.
            strSolutions = VELTADORUtility.GetAttributeValue(objElement, "Solutions", "0")
            strScoreReportOnly = VELTADORUtility.GetAttributeValue(objElement, "SRO", "")

            If Not String.IsNullOrEmpty(strSolutions) AndAlso Utility.IsStringNumeric(strSolutions, Nothing) Then
                intSolutions = Convert.ToInt16(strSolutions)
            End If

            ' A numeric SRO overrides Solutions: 0, 1 and 2 force soWhenAppropriate, 3 forces
            ' soNever, and other numbers leave Solutions in force. Example: Solutions 2 with SRO 3
            ' gives False.
            If Not String.IsNullOrEmpty(strScoreReportOnly) AndAlso Utility.IsStringNumeric(strScoreReportOnly, Nothing) Then
                Select Case Convert.ToInt32(strScoreReportOnly)
                    Case 0, 1, 2
                        intSolutions = 0
                    Case 3
                        intSolutions = 1
                End Select
            End If

            ' Values of intSolutions outside the three enum members reach End Get and return the
            ' default False.
            Select Case intSolutions
                Case EnumSolutionsAvailable.soNever
                    Return False
                Case EnumSolutionsAvailable.soAfterCompletion
                    Return True
                Case EnumSolutionsAvailable.soWhenAppropriate
                    ' soWhenAppropriate allows solutions only when the result root carries a
                    ' nonzero Complete; without that attribute the answer is False.
                    If objElement.GetAttributeNode("Complete") IsNot Nothing Then
                        Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "Complete", "0")))
                    Else
                        Return False
                    End If
            End Select

        End Get
    End Property

    Public ReadOnly Property ContinuousPlay() As Boolean
        Get
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "ContinuousPlay", "False"))
        End Get
    End Property

    Public ReadOnly Property ScoreDialog() As Boolean
        Get
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "ScoreDialog", "False"))
        End Get
    End Property

    Public ReadOnly Property IsReview() As Boolean
        Get
            ' A missing IsReview reads as False; Passage, Frame and SectionName change their
            ' behaviour on this value.
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(mobjXMLResult.DocumentElement, "IsReview", "False"))
        End Get
    End Property

    ''' <summary>
    ''' These counters read and write attributes of XMLResultElement, so they work only after
    ''' XMLResult and XMLTestElement are set; missing attributes read as 0.
    ''' </summary>
    Public Property VisitTime() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "Time", "0"))
        End Get
        Set(ByVal Value As Integer)
            VELTADORUtility.SetAttributeValue(XMLResultElement, "Time", Value.ToString)
        End Set
    End Property

    Public Property NumRetries() As Int16
        Get
            Return Convert.ToInt16(VELTADORUtility.GetAttributeValue(XMLResultElement, "Retries", "0"))
        End Get
        Friend Set(ByVal Value As Int16)
            VELTADORUtility.SetAttributeValue(XMLResultElement, "Retries", Value.ToString)
        End Set
    End Property

    Public ReadOnly Property NumVisits() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "Visits", "0"))
        End Get
    End Property

    Public ReadOnly Property NumExits As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "NumExits", "0"))
        End Get
    End Property

    Public ReadOnly Property NumRestarts As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "NumRestarts", "0"))
        End Get
    End Property

    Friend Property Annotations() As String
        Get
            Dim strAnnotations As String
            strAnnotations = VELTADORUtility.GetAttributeValue(XMLResultElement, "Annotations", "")
            Return strAnnotations
        End Get
        Set(ByVal Value As String)
            VELTADORUtility.SetAttributeValue(XMLResultElement, "Annotations", Value)
        End Set
    End Property

    ''' <summary>
    ''' Climbs through parents from the given element until one has OT 5 (otSurvey) and returns that
    ''' element's Name; running past the root gives an empty string.
    ''' </summary>
    Private Function GetSurveyName(ByVal objElement As Xml.XmlElement) As String
        If objElement Is Nothing Then
            Return ""
        End If

        Dim intOT As Integer
        Dim strName As String

        intOT = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0"))
        If intOT = EnumObjectType.otSurvey Then
            strName = VELTADORUtility.GetAttributeValue(objElement, "Name", "")
            Return strName
        Else
            Return GetSurveyName(VELTADORUtility.GetParentElement(objElement))
        End If
    End Function

    Public ReadOnly Property SurveyName() As String
        Get
            ' Computed only once items exist. An empty outcome is not kept as a value, so the
            ' search runs again on the next read.
            If String.IsNullOrEmpty(mstrSurveyName) AndAlso mcolItems.Count > 0 Then
                mstrSurveyName = GetSurveyName(mobjXMLElement)
            End If
            Return mstrSurveyName
        End Get
    End Property

    Public ReadOnly Property SectionName() As String
        Get
            If String.IsNullOrEmpty(mstrSectionName) Then
                ' Outside review, the section comes from the first item's Section as set by
                ' CreateItemObjects. In review, it is the Name of the test element matched to the
                ' OT 2 (otSection) element that GetElementWithInheritedAttributeValue finds from
                ' XMLReviewElement. An empty result leaves the cache empty for another try.
                If Not IsReview Then
                    If mcolItems.Count > 0 Then
                        Dim objItem As Item = CType(mcolItems(1), Item)
                        mstrSectionName = objItem.Section
                    End If
                Else
                    Dim objTestElement As Xml.XmlElement
                    objTestElement = VELTADORUtility.GetTestElement(VELTADORUtility.GetElementWithInheritedAttributeValue(XMLReviewElement, "OT", "2", True, False), mobjXMLElement.OwnerDocument, True)
                    mstrSectionName = VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")
                End If
            End If
            Return mstrSectionName
        End Get
    End Property


    ''' <summary>
    ''' Works like GetSurveyName but stops at OT 1 (otTopic) or 2 (otSection) and returns that
    ''' element's Description.
    ''' </summary>
    Private Function GetSectionDescription(ByVal objElement As Xml.XmlElement) As String
        Dim intOT As Integer
        Dim strDescription As String

        If objElement Is Nothing Then
            Return ""
        End If

        intOT = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0"))
        If intOT = EnumObjectType.otTopic Or intOT = EnumObjectType.otSection Then
            strDescription = VELTADORUtility.GetAttributeValue(objElement, "Description", "")
            Return strDescription
        Else
            Return GetSectionDescription(VELTADORUtility.GetParentElement(objElement))
        End If
    End Function

    Public ReadOnly Property SectionDescription() As String
        Get
            If String.IsNullOrEmpty(mstrSectionDescription) AndAlso mcolItems.Count > 0 Then
                mstrSectionDescription = GetSectionDescription(mobjXMLElement)
            End If
            Return mstrSectionDescription
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            ' The navigator's restart instruction picks the rule. Wherever no override applies,
            ' the result element's ronly attribute, False when missing, is the answer.
            Select Case NavigatorObject.RestartInstruction
                Case Navigator.EnumRestartInstruction.None
                    Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(XMLResultElement, "ronly", "False"))

                ' Under this instruction, a completed test makes every page read-only.
                Case Navigator.EnumRestartInstruction.LeaveCompleteAndSetReadOnly
                    If NavigatorObject.IsComplete Then
                        Return True
                    Else
                        Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(XMLResultElement, "ronly", "False"))
                    End If

                ' For a completed test, the page stays editable only if it holds an otItem whose
                ' type is Essay or AudioCapture and whose ronly is not set. With review-to-caller
                ' the scan is skipped, so the page becomes read-only. Example: a completed-test
                ' page containing one Essay item returns the result element's ronly value.
                Case Navigator.EnumRestartInstruction.CompleteReadOnlyExceptEssaysAndAudioCapture
                    If NavigatorObject.IsComplete Then
                        If Not NavigatorObject.ReviewToCaller AndAlso Items.Count > 0 Then
                            For i As Integer = 1 To Items.Count
                                Dim objItem As Item
                                objItem = Items(i)

                                If objItem.ObjectType = EnumObjectType.otItem Then
                                    If objItem.ItemType.Equals("Essay", StringComparison.OrdinalIgnoreCase) OrElse _
                                    objItem.ItemType.Equals("AudioCapture", StringComparison.OrdinalIgnoreCase) Then
                                        Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(XMLResultElement, "ronly", "False"))
                                    End If
                                End If
                            Next
                        End If
                        Return True
                    Else
                        Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(XMLResultElement, "ronly", "False"))
                    End If

                Case Else
                    Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(XMLResultElement, "ronly", "False"))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Answer lock applies only to grouped, writable pages and is read from the AnswerLock
    ''' attribute of the test element itself. IsItemDisplayable calls it for each element while the
    ''' items are being built.
    ''' </summary>
    Public ReadOnly Property IsAnswerLock() As Boolean
        Get
            If IsGrouped AndAlso Not IsReadOnly Then
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLTestElement, "AnswerLock", "0")))
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property AnswerLockCount() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "ALC", "0"))
        End Get
    End Property

    Public ReadOnly Property AnswerLockHeader() As String
        Get
            Return VELTADORUtility.GetAttributeValue(XMLTestElement, "ALHeader", "")
        End Get
    End Property

    Public ReadOnly Property AnswerLockPlaceholder() As String
        Get
            Return VELTADORUtility.GetAttributeValue(XMLTestElement, "ALPlaceholder", "")
        End Get
    End Property

    Public ReadOnly Property AnswerLockFooter() As String
        Get
            Return VELTADORUtility.GetAttributeValue(XMLTestElement, "ALFooter", "")
        End Get
    End Property

    Public ReadOnly Property SkippedItemsExist() As Boolean
        Get
            'checks to see if skipped items exist
            If mblnContainsQuestions Then
                ' Uses the same counter choice as TotalQuestions and TotalCompleted, so a
                ' survey-only page reports skips among its non-question items.
                Return (mintTotalQuestions - mintTotalCompleted) > 0
            Else
                Return (mintTotalTutSvyQuestions - mintTotalTutSvyCompleted) > 0
            End If
        End Get
    End Property

    Friend ReadOnly Property CurrentItems() As String
        Get
            ' Built on first read by joining each item's ItemID in collection order. An empty page
            ' yields an empty string, which is simply rebuilt on each read.
            If String.IsNullOrEmpty(mstrCurrentItems) Then
                Dim objEnum As IEnumerator
                objEnum = Items.GetEnumerator()
                Dim strBuilder As New StringBuilder
                Dim blnComma As Boolean = False

                ' blnComma puts the separator before every entry except the first, so the result
                ' looks like 'A,B,C' with no leading or trailing comma.
                Do While (objEnum.MoveNext())
                    If blnComma Then
                        strBuilder.Append(",")
                    Else
                        blnComma = True
                    End If
                    strBuilder.Append(CType(objEnum.Current, Item).ItemID)
                Loop

                mstrCurrentItems = strBuilder.ToString
            End If

            Return mstrCurrentItems
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as CurrentItems, joining each item's ID instead.
    ''' </summary>
    Friend ReadOnly Property CurrentItemKeys() As String
        Get
            If String.IsNullOrEmpty(mstrCurrentItemKeys) Then
                Dim objEnum As IEnumerator
                objEnum = Items.GetEnumerator()
                Dim strBuilder As New StringBuilder
                Dim blnComma As Boolean = False

                Do While (objEnum.MoveNext())
                    If blnComma Then
                        strBuilder.Append(",")
                    Else
                        blnComma = True
                    End If
                    strBuilder.Append(CType(objEnum.Current, Item).ID)
                Loop

                mstrCurrentItemKeys = strBuilder.ToString
            End If

            Return mstrCurrentItemKeys
        End Get
    End Property

    ''' <summary>
    ''' Same lazy, comma-joined pattern as CurrentItems, applied to each item's IWItemDescription.
    ''' </summary>
    Friend ReadOnly Property CurrentIWItemDescriptions() As String
        Get
            If String.IsNullOrEmpty(mstrCurrentIWItemDescriptions) Then
                Dim objEnum As IEnumerator
                objEnum = Items.GetEnumerator()
                Dim strBuilder As New StringBuilder
                Dim blnComma As Boolean = False

                Do While (objEnum.MoveNext())
                    If blnComma Then
                        strBuilder.Append(",")
                    Else
                        blnComma = True
                    End If
                    strBuilder.Append(PublicUtility.JavascriptEncodeURIComponent(CType(objEnum.Current, Item).IWItemDescription))
                Loop

                mstrCurrentIWItemDescriptions = strBuilder.ToString
            End If

            Return mstrCurrentIWItemDescriptions
        End Get
    End Property

    Friend ReadOnly Property ContainsHotspots() As Boolean
        Get
            Return mblnContainsHotspots
        End Get
    End Property

    ''' <summary>
    ''' Walks a result subtree depth first. Item elements that pass IsItemDisplayable become Item
    ''' objects, are added to mcolItems and the name/index list, and update the question tallies.
    ''' Group elements pass the section name and counting group index down to their children. At the
    ''' top call the optional arguments are empty and -1, which makes the first element look both up
    ''' by inheritance.
    ''' </summary>
    Private Sub CreateItemObjects(ByVal objXMLElement As Xml.XmlElement, ByVal strItemList As StringBuilder, _
                                  Optional ByVal strSectionName As String = "", Optional ByVal intCountingGroupIndex As Integer = -1)
        Dim objTestGroup As Xml.XmlElement
        Dim objItem As Item

        If objXMLElement.Name.Equals("Item", StringComparison.Ordinal) Then

            If IsItemDisplayable(objXMLElement) Then

                ' The matching element in the navigator's test document supplies the Name used in
                ' the item list and becomes the Item's ItemElement.
                objTestGroup = VELTADORUtility.GetTestElement(objXMLElement, NavigatorObject.TestXml, True)

                ' When no section has been passed down, the Name of the nearest otSection ancestor
                ' found by GetAttributeFromInheritedObjectType is used.
                If String.IsNullOrEmpty(strSectionName) Then

                    strSectionName = VELTADORUtility.GetAttributeFromInheritedObjectType(objTestGroup, "Name", EnumObjectType.otSection)
                End If

                ' A value of -1 means no counting group is known yet. An inherited CGI such as '3'
                ' sets it to 3, and a missing CGI leaves -1.
                If intCountingGroupIndex = -1 Then
                    Dim strCountingGroupIndex As String
                    strCountingGroupIndex = VELTADORUtility.GetInheritedAttribute(objXMLElement, "CGI")
                    If Not String.IsNullOrEmpty(strCountingGroupIndex) Then
                        intCountingGroupIndex = Convert.ToInt32(strCountingGroupIndex)
                    End If
                End If

                objItem = New Item() With {
                    .WeakNavigator = WeakNavigator,
                    .XMLResult = mobjXMLResult,
                    .ItemElement = objTestGroup,
                    .ResultItemElement = objXMLElement,
                    .Section = strSectionName,
                    .CountingGroupIndex = intCountingGroupIndex
                }

                ' With ExcludeNonQuestions set, only otItem and otTutorial items are kept. Any
                ' other Item is still constructed but is dropped without touching the list, the
                ' counters or the hotspot flag.
                If Not ExcludeNonQuestions OrElse objItem.ObjectType = EnumObjectType.otItem OrElse objItem.ObjectType = EnumObjectType.otTutorial Then

                    If Not mblnContainsHotspots AndAlso objItem.ItemType.Equals("PointClick", StringComparison.Ordinal) Then
                        mblnContainsHotspots = True
                    End If

                    ' Collection.Add keys by ItemID, and a second item with the same ItemID makes
                    ' Add throw an ArgumentException, so ItemIDs have to be unique within a page.
                    mcolItems.Add(objItem, objItem.ItemID)

                    ' The appended index is the new Count, so each list entry matches its 1-based
                    ' collection position; for example, the third item added, named Q7, appends
                    ' 'Q7,3,'.
                    With strItemList
                        .Append(objTestGroup.GetAttribute("Name"))
                        .Append(",")
                        .Append(mcolItems.Count.ToString())
                        .Append(",")
                    End With

                    ' Only queryable items are counted. IsQuestion routes each one to the question
                    ' counters or the tutorial/survey counters, and IsComplete adds to the
                    ' matching completed tally.
                    If objItem.IsQueryable Then

                        Dim blnIsQuestion As Boolean = objItem.IsQuestion

                        ' This flag is only ever set to True here. ResetPage sets it back to
                        ' False for each new page.
                        If Not mblnContainsQuestions Then

                            If blnIsQuestion Then
                                mblnContainsQuestions = True
                            End If
                        End If

                        If blnIsQuestion Then
                            mintTotalQuestions += 1
                            If objItem.IsComplete Then
                                mintTotalCompleted += 1
                            End If
                        Else
                            mintTotalTutSvyQuestions += 1
                            If objItem.IsComplete Then
                                mintTotalTutSvyCompleted += 1
                            End If
                        End If

                    End If

                End If
            End If

        ElseIf objXMLElement.Name.Equals("Group", StringComparison.Ordinal) Then

            ' A Group without a section from above looks one up the same way an item does. A Group
            ' that is itself otSection replaces the passed section with its own test Name, so
            ' inner sections override outer ones.
            If String.IsNullOrEmpty(strSectionName) Then
                objTestGroup = VELTADORUtility.GetTestElement(objXMLElement, NavigatorObject.TestXml, True)
                strSectionName = VELTADORUtility.GetAttributeFromInheritedObjectType(objTestGroup, "Name", EnumObjectType.otSection)
            ElseIf Convert.ToInt32(VELTADORUtility.GetAttributeValue(objXMLElement, "OT", "0")) = EnumObjectType.otSection Then
                objTestGroup = VELTADORUtility.GetTestElement(objXMLElement, NavigatorObject.TestXml, True)
                strSectionName = objTestGroup.GetAttribute("Name")
            End If

            ' The first Group visited inherits CGI from its ancestors. Deeper Groups check only
            ' their own CGI, so a child Group with CGI 2 switches its subtree to 2, while siblings
            ' without CGI keep the parent's value.
            If intCountingGroupIndex = -1 Then
                Dim strCountingGroupIndex As String
                strCountingGroupIndex = VELTADORUtility.GetInheritedAttribute(objXMLElement, "CGI")
                If Not String.IsNullOrEmpty(strCountingGroupIndex) Then
                    intCountingGroupIndex = Convert.ToInt32(strCountingGroupIndex)
                End If
            Else
                ' Sibling counting group elements have a CGI attribute not inherited
                Dim strCountingGroupIndex As String
                strCountingGroupIndex = VELTADORUtility.GetAttributeValue(objXMLElement, "CGI", "")
                If Not String.IsNullOrEmpty(strCountingGroupIndex) Then
                    intCountingGroupIndex = Convert.ToInt32(strCountingGroupIndex)
                End If
            End If

            ' objTestGroup is reused as the loop variable, and each child result element recurses
            ' with the current section and counting index.
            For Each objTestGroup In VELTADORUtility.GetChildren(objXMLElement)
                CreateItemObjects(objTestGroup, strItemList, strSectionName, intCountingGroupIndex)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Climbs through parents while WC is 0 or missing. WC 1 to 3 allow comments, 4 or any other
    ''' value refuse them, and running past the root refuses. Example: an element without WC under a
    ''' group with WC 2 returns True.
    ''' </summary>
    Private Function InheritedAllowComment(ByVal objGroup As Xml.XmlElement) As Boolean
        If objGroup Is Nothing Then
            Return False
        End If

        Select Case Convert.ToInt32(VELTADORUtility.GetAttributeValue(objGroup, "WC", "0"))
            Case 0
                Return InheritedAllowComment(VELTADORUtility.GetParentElement(objGroup))

            Case 1, 2, 3
                Return True
            Case 4
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only grouped pages are updated. The time is split by integer division over all items, so 100
    ''' over 3 items gives 33 each. Each item receives the request's visits and read-only values for
    ''' its 1-based position and type. The page needs at least one item, because Count is the
    ''' divisor.
    ''' </summary>
    Friend Sub UpdateAnswerLockSettings(ByVal intTime As Integer, ByVal veltadorRequestObj As VELTADORRequest)
        Dim intItemTime As Integer
        Dim intIndex As Integer = 0

        If mblnGroupedForDisplay Then

            intItemTime = intTime \ mcolItems.Count

            For Each objItem As Item In mcolItems
                intIndex += 1

                Dim strItemType As String = objItem.ItemType
                objItem.UpdateAnswerLockSettings(intItemTime, veltadorRequestObj.ItemVisits(intIndex, strItemType), _
                                                    veltadorRequestObj.ItemReadOnly(intIndex, strItemType))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends a deep copy of the result element of each visited item (NumVisits above 0) to a
    ''' History child of the result root, creating that child the first time it is needed.
    ''' </summary>
    Friend Sub AddToHistory()
        Dim objItem As Item

        For Each objItem In mcolItems
            If objItem.NumVisits > 0 Then
                Dim objHistoryElement As Xml.XmlElement = mobjXMLResult.DocumentElement.SelectSingleNode("History")
                If objHistoryElement Is Nothing Then
                    objHistoryElement = mobjXMLResult.CreateElement("History")
                    objHistoryElement = CType(mobjXMLResult.DocumentElement.AppendChild(objHistoryElement), Xml.XmlElement)
                End If

                ' CloneNode(True) copies the element with its attributes and descendants, so later
                ' changes to the live result element leave the history entry as recorded.
                Dim objItemClone As Xml.XmlElement = CType(objItem.ResultItemElement.CloneNode(True), Xml.XmlElement)

                objHistoryElement.AppendChild(objItemClone)
            End If
        Next

    End Sub

    Friend Sub AddAttempts()
        'If Retries are enabled, we add any Questions on the page to the Attempts element;
        'Response elements for these items have been copied to the attempts node prior to setting
        'readonly for this item. If we are on Retry 2, the Attempts node already has the 
        'original response for Retry 1 copied in. by replacing the existing Response for the item
        'with a new Response with attemptstime-retries+1. This allows us to capture the response
        'for any attempt by issuing a sort on ascending Attempttime attribute

        'NOTE: Attempt=1 is NOT the original response, but the response for the first redelivery.

        Dim objItem As Item
        Dim intRetries As Integer

        ' Nothing is recorded unless the navigator allows retries; then each question that is not
        ' read-only gets a snapshot.
        intRetries = NavigatorObject.RetryCount

        For Each objItem In mcolItems
            If intRetries > 0 AndAlso objItem.IsQuestion AndAlso Not objItem.IsReadOnly Then
                Dim objAttemptsElement As Xml.XmlElement = CType(mobjXMLResult.DocumentElement.SelectSingleNode("Attempts"), Xml.XmlElement)
                ' The attempt number is the item's retry count plus one, so an item with
                ' NumRetries 0 writes Attempt 1.
                Dim intAttempt As Integer = objItem.NumRetries + 1
                If objAttemptsElement Is Nothing Then
                    objAttemptsElement = mobjXMLResult.CreateElement("Attempts")
                    objAttemptsElement = CType(mobjXMLResult.DocumentElement.AppendChild(objAttemptsElement), Xml.XmlElement)
                End If

                ' An existing entry with the same Key and Attempt is replaced, so repeated calls
                ' within one attempt leave a single copy for that attempt.
                Dim objOldAttemptsItemElement As Xml.XmlElement = CType(objAttemptsElement.SelectSingleNode(String.Format("Item[@Key=""{0}"" and @Attempt=""{1}""]", objItem.ID, intAttempt)), Xml.XmlElement)
                Dim objAttemptsItemElement As Xml.XmlElement = CType(objItem.ResultItemElement.CloneNode(True), Xml.XmlElement)
                VELTADORUtility.SetAttributeValue(objAttemptsItemElement, "Attempt", intAttempt.ToString())
                If Not objOldAttemptsItemElement Is Nothing Then
                    'the element already exists - replace it
                    objAttemptsElement.ReplaceChild(objAttemptsItemElement, objOldAttemptsItemElement)
                Else
                    objAttemptsElement.AppendChild(objAttemptsItemElement)
                End If
                objAttemptsElement.AppendChild(objAttemptsItemElement)
            End If
        Next objItem

    End Sub

    ''' <summary>
    ''' Pairs the request's per-item time and visit values with items by position: request index i
    ''' goes to mcolItems(i), so the request must not list more entries than the page has items.
    ''' Entries with zero time or zero visits are ignored.
    ''' </summary>
    Friend Sub IncrementIndividualItemVisit(ByVal requestObject As VELTADORRequest, Optional ByVal incrementNumVisits As Boolean = True)
        Dim intTimeSpent As Integer = 0
        Dim intVisits As Integer = 0

        For i As Integer = 1 To requestObject.CountTimeSpent
            Dim objItem As Item = mcolItems(i)
            intTimeSpent = requestObject.TimeSpent(i)
            intVisits = requestObject.Visits(i)
            If (intTimeSpent > 0 AndAlso intVisits > 0) Then
                objItem.IncrementVisit(intTimeSpent, incrementNumVisits, intVisits)
            End If
        Next
    End Sub

    ''' <summary>
    ''' On grouped pages, the page time is split by integer division over the combined question and
    ''' tutorial/survey counts and credited only to otItem and otTutorial items; with no counted
    ''' items it is split over every item. Example: 90 seconds with two questions and one
    ''' non-question queryable item gives 30 to each qualifying item. Ungrouped pages credit the
    ''' whole time to the first item.
    ''' </summary>
    Friend Sub IncrementVisit(ByVal lngTime As Integer, Optional ByVal blnIncrementNumVisits As Boolean = True)

        If mblnGroupedForDisplay Then
            Dim blnApplyToQuestionsOnly As Boolean = True
            Dim lngItemTime As Integer
            If (mintTotalQuestions + mintTotalTutSvyQuestions) > 0 Then
                lngItemTime = lngTime \ (mintTotalQuestions + mintTotalTutSvyQuestions)
            Else
                lngItemTime = lngTime \ mcolItems.Count()
                blnApplyToQuestionsOnly = False
            End If

            For Each objItem As Item In mcolItems
                If Not blnApplyToQuestionsOnly OrElse objItem.ObjectType = EnumObjectType.otItem OrElse objItem.ObjectType = EnumObjectType.otTutorial Then
                    objItem.IncrementVisit(lngItemTime, blnIncrementNumVisits)
                End If
            Next
        Else
            Dim objItem As Item = mcolItems.Item(1)
            objItem.IncrementVisit(lngTime, blnIncrementNumVisits)
        End If
    End Sub

    Friend Sub IncrementRationaleTimeSpent(ByVal lngTimeSpent As Integer)
        ' The time submitted from the client is based on the whole page.
        ' Divide the page time equally among the items that have this page as the parent.
        '
        If mblnGroupedForDisplay Then
            ' The split and the item filter match IncrementVisit, so rationale time and visit time
            ' are divided the same way; any remainder, such as 1 from 100 over 3, is not credited.
            Dim blnApplyToQuestionsOnly As Boolean = True
            Dim lngItemTime As Integer

            If (mintTotalQuestions + mintTotalTutSvyQuestions) > 0 Then
                lngItemTime = lngTimeSpent \ (mintTotalQuestions + mintTotalTutSvyQuestions)
            Else
                lngItemTime = lngTimeSpent \ mcolItems.Count()
                blnApplyToQuestionsOnly = False
            End If

            For Each objItem As Item In mcolItems
                If Not blnApplyToQuestionsOnly OrElse objItem.ObjectType = EnumObjectType.otItem OrElse objItem.ObjectType = EnumObjectType.otTutorial Then
                    objItem.IncrementRationaleTime(lngItemTime)
                End If
            Next
        Else
            Dim objItem As Item = mcolItems.Item(1)
            objItem.IncrementRationaleTime(lngTimeSpent)
        End If
    End Sub

    ''' <summary>
    ''' Reads NumRestarts from the result element, adds one and writes it back, so a missing
    ''' attribute becomes 1. IncrementExitCount does the same with NumExits.
    ''' </summary>
    Public Sub IncrementRestartCount()
        Dim numRestarts As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "NumRestarts", "0"))

        numRestarts += 1

        VELTADORUtility.SetAttributeValue(XMLResultElement, "NumRestarts", numRestarts.ToString)
    End Sub

    Public Sub IncrementExitCount()
        Dim numExits As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(XMLResultElement, "NumExits", "0"))

        numExits += 1

        VELTADORUtility.SetAttributeValue(XMLResultElement, "NumExits", numExits.ToString)
    End Sub


    ''' <summary>
    ''' Finds any Result/Props child with the same Key as the given test element, whatever its tag;
    ''' a Nothing argument gives Nothing.
    ''' </summary>
    Private Function GetElementByTestElement(ByVal objElement As Xml.XmlElement) As Xml.XmlElement
        If Not objElement Is Nothing Then
            Return CType(mobjXMLResult.SelectSingleNode("Result/Props/*[@Key='" & objElement.GetAttribute("Key") & "']"), Xml.XmlElement)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Array.BinarySearch expects mstrIncludedItems sorted by the default comparer and can miss
    ''' names in an unsorted array; without an array, nothing is included.
    ''' </summary>
    Private Function IsIncludedItem(ByVal ItemID As String) As Boolean
        If mstrIncludedItems IsNot Nothing AndAlso Array.BinarySearch(mstrIncludedItems, ItemID) >= 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Decides page membership in a fixed order: a missing element, a hidden score report, answer
    ''' lock, the Del markers 21 and 20, and finally the review-mode filter. Each review-mode branch
    ''' follows one shape. Review-all or an included name shows the item; otherwise the item needs
    ''' review-to-caller or SOR 0, then the mode's own attribute test, then the reporting-group and
    ''' item-list filters set up by XMLTestElement.
    ''' </summary>
    Private Function IsItemDisplayable(ByVal objResultElement As Xml.XmlElement) As Boolean
        Dim objTestElement As Xml.XmlElement

        If objResultElement Is Nothing Then
            Return False
        ElseIf NavigatorObject.HideScoreReport AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "OT", "0")) = EnumObjectType.otScoreReport Then

            ' Score-report items (OT 8) are dropped when the navigator hides the score report,
            ' even on answer-locked pages.
            Return False

        ElseIf IsAnswerLock Then
            ' Answer-locked pages show every item that is not a hidden score report, bypassing all
            ' review filtering.
            Return True

        Else
            ' Del 21 always includes the item at this point, while Del 20 shows it only when its
            ' test Name is in IncludedItems.
            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Del", "0")) = EnumDeleteType.dtAdd Then
                Return True
            Else
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Del", "0")) = EnumDeleteType.dtIncluded Then
                    objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                    Return IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", ""))
                Else
                    ' With no review mode, every remaining element is shown.
                    Select Case mreviewMode
                        Case Navigator.ReviewNavigationModes.reviewNone
                            Return True

                        Case Navigator.ReviewNavigationModes.reviewNormal
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            ' reviewNormal has no attribute test of its own, so any item that
                            ' passes the SOR and list filters is shown.
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                ' With review-to-caller the SOR check is skipped; otherwise only
                                ' items with SOR 0 (RCONESSAY_NO) qualify.
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' When reporting groups are compared, the test element's RP
                                    ' value must contain an RR group according to
                                    ' Utility.RPListContainsReportingGroup. When the item list is
                                    ' compared, the test Name must appear in the RSI list.
                                    If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                        If mblnCompareItemList = True Then
                                            Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                        Else
                                            Return True
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewMarked
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewMarked additionally requires Marked 1 on the result
                                    ' element.
                                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Marked", "0")) = 1 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                                (mblnCompareReportingGroups AndAlso _
                                                Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If (mblnCompareItemList = True) Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewMarkedForComment
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewMarkedForComment additionally requires Comark 1 on the
                                    ' result element.
                                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Comark", "0")) = 1 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                                (mblnCompareReportingGroups AndAlso _
                                                Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If (mblnCompareItemList = True) Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewIncomplete
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewIncomplete additionally requires Complete to be 0 or
                                    ' missing.
                                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Complete", "0")) = 0 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If mblnCompareItemList = True Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewIncorrect
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' Correct is compared as a number, so partial credit such as
                                    ' 0.5 counts neither as incorrect here nor as correct in the
                                    ' reviewCorrect branch; a missing Correct counts as incorrect.
                                    If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "Correct", "0")) = 0 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If mblnCompareItemList = True Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewCorrect
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewCorrect additionally requires Correct to be exactly 1.
                                    If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "Correct", "0")) = 1 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If mblnCompareItemList = True Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewComplete
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewComplete additionally requires Complete 1; other
                                    ' nonzero values do not qualify.
                                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Complete", "0")) = 1 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If mblnCompareItemList = True Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewMarkedAndCorrect
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' Both Correct 1 and Marked 1 are required.
                                    If Convert.ToDouble(VELTADORUtility.GetAttributeValue(objResultElement, "Correct", "0")) = 1 AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Marked", "0")) = 1 Then
                                        If Not mblnCompareReportingGroups OrElse _
                                            (mblnCompareReportingGroups AndAlso _
                                            Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                            If mblnCompareItemList Then
                                                Return (Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0)
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Navigator.ReviewNavigationModes.reviewForComment
                            objTestElement = VELTADORUtility.GetTestElement(objResultElement, NavigatorObject.TestXml, True)
                            If NavigatorObject.ReviewAllScenarioItems OrElse IsIncludedItem(VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) Then
                                Return True

                            Else
                                If mrtcReviewToCaller <> navigator.EnumReviewToCaller.None _
                                        OrElse Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "SOR", "0")) = EnumScoreReportItems.RCONESSAY_NO Then
                                    ' reviewForComment, like reviewNormal, applies only the SOR
                                    ' and list filters.
                                    If Not mblnCompareReportingGroups OrElse _
                                        (mblnCompareReportingGroups AndAlso _
                                        Utility.RPListContainsReportingGroup(VELTADORUtility.GetAttributeValue(objTestElement, "RP", ""), mstrReviewReports)) Then
                                        If mblnCompareItemList = True Then
                                            Return ((Array.IndexOf(mstrReviewItems, VELTADORUtility.GetAttributeValue(objTestElement, "Name", "")) >= 0))
                                        Else
                                            Return True
                                        End If
                                    End If
                                End If
                                Return False
                            End If

                        Case Else
                            ' Review modes not listed here show every element that reaches them.
                            Return True
                    End Select
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Wraps the DefaultTestmaster resource text in a style element.
    ''' </summary>
    Private Function GetDefaultTestMaster() As String
        Return "<style>" & Storage.Resources.GetResource("DefaultTestmaster") & "</style>"
    End Function

    ''' <summary>
    ''' Builds a bit set for the navigator. Bit 4 is set when review delivery is in effect, 2 when
    ''' the page or any item is read-only, 8 when an item has retries left, 16 for a correct item,
    ''' 32 for a clone, 64 for an unscored item and &amp;H80 for a pretest item. Bit 1 is set only
    ''' when nothing was read-only. Example: a writable page in review mode with one correct item
    ''' gives 4 Or 16 Or 1, which is 21.
    ''' </summary>
    Friend Sub SetDeliveryModes()
        Dim lngDeliveryModes As Long = 0
        Dim blnReadOnly As Boolean

        blnReadOnly = IsReadOnly

        If NavigatorObject.IgnoreReviewDeliveryMode = False AndAlso NavigatorObject.ReviewMode <> Navigator.ReviewNavigationModes.reviewNone Then
            lngDeliveryModes = lngDeliveryModes Or 4
        End If

        If blnReadOnly Then
            lngDeliveryModes = lngDeliveryModes Or 2
        End If

        For Each objItem As Item In mcolItems
            ' blnReadOnly is switched on so that a single read-only item also suppresses the final
            ' bit 1.
            If Not blnReadOnly AndAlso objItem.IsReadOnly Then
                lngDeliveryModes = lngDeliveryModes Or 2
                blnReadOnly = True
            End If

            ' Bit 8 is set if any item's NumRetries is below the navigator's RetryCount.
            If objItem.NumRetries < NavigatorObject.RetryCount Then
                lngDeliveryModes = lngDeliveryModes Or 8
            End If

            If objItem.IsCorrect Then
                lngDeliveryModes = lngDeliveryModes Or 16
            End If

            If objItem.Clone Then
                lngDeliveryModes = lngDeliveryModes Or 32
            End If

            If objItem.IsUnscored Then
                lngDeliveryModes = lngDeliveryModes Or 64
            End If

            If (objItem.IsPretest) Then
                lngDeliveryModes = lngDeliveryModes Or &H80
            End If
        Next

        If Not blnReadOnly Then
            lngDeliveryModes = lngDeliveryModes Or 1
        End If

        NavigatorObject.DeliveryModes = lngDeliveryModes
    End Sub

    ''' <summary>
    ''' Dereferences the weak reference on every call and returns Nothing once the navigator has
    ''' been collected.
    ''' </summary>
    Private ReadOnly Property NavigatorObject As Navigator
        Get
            Return WeakNavigator.Target
        End Get
    End Property

End Class
