#Region " Imports "

Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.Text
Imports BRIDATOR.Data.Extensions
Imports System.Xml
Imports VELTADOR.Storage
Imports ITS.Scripting
Imports BRIDATOR.Utilities.ConfigurationManager
Imports System.Configuration

#End Region

Partial Public Class Navigator

#Region "Return For Scoring"

    ''' <summary>
    '''   This process returns the properties required for Python scoring.
    ''' </summary>
    ''' <returns>Python information needed.</returns>
    ''' <remarks>
    '''   The problem with this process right now is that if anything changes within the properties, this process
    '''   also has to be changed.  Not very reusable.
    ''' </remarks>
    Public Function ProcessReturnForScoring(reference As String) As String

        ' The result stays empty on a guid mismatch or on any exception inside the Try. Callers
        ' get "" in both cases.
        Dim objResult As String = ""

        Try

            ' The decoded reference must equal the start guid stored for ResultID. Otherwise
            ' nothing is built.
            Dim guid = SecureQueryString.QueryStringDecode(reference)
            Dim prodGuid = StorageObject.GetStartGuid(Me.ResultID)
            If guid = prodGuid Then

                ' Build the properties we want to send back.
                Dim stbProperties As StringBuilder = New StringBuilder("<Properties><ReturnForScoring>1</ReturnForScoring><TestOptions>")
                ' The TestOptions, CustomOptions and Flags blocks are always written, even if
                ' empty. Every element after Flags is optional.
                stbProperties.Append(TestOptions)
                stbProperties.Append("</TestOptions><CustomOptions>")
                stbProperties.Append(CustomOptions)
                stbProperties.Append("</CustomOptions><Flags>")
                stbProperties.Append(Flags)
                stbProperties.Append("</Flags>")

                ' Optional elements are emitted only when they have a value, so an absent element
                ' means the option is unset.
                If Not String.IsNullOrEmpty(Html5Strict) Then
                    stbProperties.Append("<HtmlStrict>")
                    stbProperties.Append(Html5Strict)
                    stbProperties.Append("</HtmlStrict>")
                End If

                If Not String.IsNullOrEmpty(MetaIE) Then
                    stbProperties.Append("<MetaIE>")
                    stbProperties.Append(MetaIE)
                    stbProperties.Append("</MetaIE>")
                End If

                If Not String.IsNullOrEmpty(MediaUrlOverride) Then
                    ' The URL values go inside CDATA, so characters such as & and < appear in them
                    ' literally.
                    stbProperties.Append("<MediaPath><![CDATA[")
                    stbProperties.Append(MediaUrlOverride)
                    stbProperties.Append("]]></MediaPath>")
                    ' An empty CheckFile element always accompanies MediaPath and never appears
                    ' without it.
                    stbProperties.Append("<CheckFile></CheckFile>")
                End If

                If Not String.IsNullOrEmpty(CompleteUrl) Then
                    stbProperties.Append("<CompleteURL><![CDATA[")
                    stbProperties.Append(CompleteUrl)
                    stbProperties.Append("]]></CompleteURL>")
                End If
                If Not String.IsNullOrEmpty(PauseUrl) Then
                    stbProperties.Append("<PauseURL><![CDATA[")
                    stbProperties.Append(PauseUrl)
                    stbProperties.Append("]]></PauseURL>")
                End If
                If Not String.IsNullOrEmpty(ContinueUrl) Then
                    stbProperties.Append("<ContinueURL><![CDATA[")
                    stbProperties.Append(ContinueUrl)
                    stbProperties.Append("]]></ContinueURL>")
                End If
                If Not String.IsNullOrEmpty(ErrorUrl) Then
                    stbProperties.Append("<ErrorURL><![CDATA[")
                    stbProperties.Append(ErrorUrl)
                    stbProperties.Append("]]></ErrorURL>")
                End If
                If Not String.IsNullOrEmpty(UIStyle) Then
                    stbProperties.Append("<UIStyle><![CDATA[")
                    stbProperties.Append(UIStyle)
                    stbProperties.Append("]]></UIStyle>")
                End If
                ' Only a true value is written. An absent Scrambled element means false.
                If Scrambled Then
                    stbProperties.Append("<Scrambled>1</Scrambled>")
                End If
                ' Zero is the unset value and is omitted.
                If QueryOptions <> 0 Then
                    stbProperties.Append("<QueryOptions>")
                    stbProperties.Append(QueryOptions)
                    stbProperties.Append("</QueryOptions>")
                End If

                stbProperties.Append("</Properties>")
                objResult = stbProperties.ToString()

            End If

        Catch

        End Try

        Return objResult

    End Function

#End Region

#Region "ResultXML"

    ''' <summary>
    '''   Gets the student message identifier
    ''' </summary>
    ''' <value> The student message identifier. </value>
    Public ReadOnly Property StudentMessageIdentifier As String
        Get
            ' Returns an empty string when the SMI attribute is absent.
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "SMI", "")
        End Get
    End Property

#End Region

#Region "Page Navigation Procedures"

    ''' <summary>
    '''   Gets the page for the result associated with this navigator that contains the specified test element
    '''   specified in <paramref name="IncludedItems">IncludedItems</paramref>.
    ''' </summary>
    ''' <param name="IncludedItems">A string array of keys for groups or items in the result that the
    ''' page must contain. Note if null is specified, the current page (if computed, outside of adhoc queries)
    ''' is returned.</param>
    ''' <returns>A <see cref="Page" /> object containing the display(s) specified by the current question at the
    '''   root of the Groups in <paramref name="IncludedItems">IncludedItems.</paramref>
    ''' </returns>
    ''' <remarks> </remarks>
    Public Default ReadOnly Property Item(IncludedItems As String()) As Page
        Get

            ' Loads the result first so that mobjResultXml and mobjCurrentXMLElement are populated
            ' before they are compared.
            InternalLoad()

            ' While an alternate page is set, it wins over everything else, and IncludedItems is
            ' ignored.
            If mobjAlternateCurrentPage IsNot Nothing Then
                Return mobjAlternateCurrentPage
            End If

            If mobjCurrentPage IsNot Nothing Then
                ' A cached page is reused only if three things hold. It must still wrap the very
                ' same result element instance for the current test element (a reference
                ' comparison). No IncludedItems may be requested. Score-report displays must be
                ' off. Otherwise a new page is built and replaces the cache.
                If mobjCurrentPage.XMLResultElement IsNot VELTADORUtility.GetResultElement(mobjCurrentXMLElement, mobjResultXml, True) OrElse IncludedItems IsNot Nothing OrElse IncludeDisplaysWithScoreReport Then
                    ' The page holds the navigator through a WeakReference, so it does not by
                    ' itself keep the navigator reachable.
                    mobjCurrentPage = New Page With {
                        .IncludeDisplaysWithScoreReport = IncludeDisplaysWithScoreReport,
                        .IncludedItems = IncludedItems,
                        .WeakNavigator = New WeakReference(Me),
                        .XMLResult = mobjResultXml,
                        .XMLTestElement = mobjCurrentXMLElement}
                End If
            Else
                mobjCurrentPage = New Page With {
                    .IncludeDisplaysWithScoreReport = IncludeDisplaysWithScoreReport,
                    .IncludedItems = IncludedItems,
                    .WeakNavigator = New WeakReference(Me),
                    .XMLResult = mobjResultXml,
                    .XMLTestElement = mobjCurrentXMLElement}
            End If

            Return mobjCurrentPage

        End Get
    End Property


    ''' <summary>
    ''' While this page is set, both CurrentPage overloads return it. It excludes non-questions and
    ''' ignores review mode until ClearAlternateCurrentPage runs.
    ''' </summary>
    Friend Sub SetupAlternateCurrentPage(pageTestElement As XmlElement)
        mobjAlternateCurrentPage = New Page With {
                .ExcludeNonQuestions = True,
                .IgnoreReviewMode = True,
                .IncludedItems = Nothing,
                .WeakNavigator = New WeakReference(Me),
                .XMLResult = mobjResultXml,
                .XMLTestElement = pageTestElement}
    End Sub

    Friend Sub ClearAlternateCurrentPage()
        mobjAlternateCurrentPage = Nothing
    End Sub

    ''' <summary>
    '''   Gets the item for the result node specified in <paramref name="resultItem" />.
    ''' </summary>
    ''' <param name="resultItem">The result node to get item for.</param>
    ''' <returns>A <see cref="Item" /> object representing the item associated
    '''   with the specified result node.
    ''' </returns>
    Public Function GetItem(resultItem As XmlElement) As Item

        InternalLoad()

        ' A Nothing result node returns Nothing instead of an item.
        If resultItem IsNot Nothing Then

            Dim objTestElement As XmlElement

            objTestElement = VELTADORUtility.GetTestElement(resultItem, TestXml, True)

            Dim strSection As String = VELTADORUtility.GetAttributeFromInheritedObjectType(objTestElement, "Name", 2)
            Dim intIndex As String = VELTADORUtility.GetInheritedAttribute(resultItem, "CGI")

            Dim objItem As New Item With {.WeakNavigator = New WeakReference(Me),
                                          .XMLResult = ResultXml,
                                          .ItemElement = objTestElement,
                                          .ResultItemElement = resultItem,
                                          .Section = strSection}

            ' CountingGroupIndex is set only when CGI is present. A present but non-integer value
            ' makes Convert.ToInt32 throw FormatException.
            If Not String.IsNullOrEmpty(intIndex) Then
                objItem.CountingGroupIndex = Convert.ToInt32(intIndex)
            End If

            Return objItem

        End If

        Return Nothing

    End Function

    ''' <summary>
    '''   Gets the item for the item key specified in <paramref name="itemKey" />.
    ''' </summary>
    ''' <param name="itemKey">The item key to get the item for.</param>
    ''' <returns>A <see cref="Item" /> object representing the item associated
    '''   with the specified key.
    ''' </returns>
    ''' <remarks> </remarks>
    Public Function GetItem(itemKey As String) As Item

        Dim objResultItem As XmlElement

        InternalLoad()

        ' Only direct Item children of the document element are searched. With no match the lookup
        ' yields Nothing, and so does the call.
        objResultItem = CType(ResultXml.DocumentElement.SelectSingleNode("Item[@Key='" & itemKey & "']"), XmlElement)

        Return GetItem(objResultItem)

    End Function

    ''' <summary>
    '''   Get the page for the result associated with this navigator that contains the current item or group.  The current item or
    '''   group is set as a property on the <see cref="Result" /> object owning this Navigator.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>A <see cref="Page" /> object containing the display(s) specified by the current question at the
    '''   root of the Groups in <c>mobjResultXml.DocumentElement</c>.
    ''' </returns>
    ''' <remarks>
    ''' Note, in case this is called when in a LMS, Review mode would typically
    ''' not be in effect and therefore this would return the (first) page containing the 
    ''' item. However, if you are calling this from an External surface like an LMS and in Review
    ''' mode, this will return the page based on the current scenario review index
    ''' </remarks>
    Public Overloads ReadOnly Property CurrentPage As Page
        Get

            InternalLoad()

            If mobjAlternateCurrentPage IsNot Nothing Then
                Return mobjAlternateCurrentPage
            End If

            ' Get the current Essay/Questionnaire Item Group or the first section
            Dim objResultElement As XmlElement = mobjResultXml.DocumentElement
            ' A missing ReviewMode attribute counts as 0. A non-numeric value makes
            ' Convert.ToInt32 throw.
            Dim objReviewMode As ReviewNavigationModes =
                    CType(System.Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "ReviewMode", "0")), ReviewNavigationModes)
            Dim arrCPRIPointers As String() = Nothing

            ' Only use the stored display pointers in reviewmode
            If CInt(objReviewMode) < 0 OrElse CInt(objReviewMode) > 1 Then
                Dim strCPRI As String = objResultElement.GetAttribute("CPRI")
                If Not String.IsNullOrEmpty(strCPRI) Then
                    ' Splitting keeps empty entries. "A1,,A2" yields three entries, the middle one
                    ' an empty string. A non-null array also forces a new page on every call.
                    arrCPRIPointers = strCPRI.Split(",".ToCharArray())
                End If
            End If

            Return Me.Item(arrCPRIPointers)

        End Get
    End Property

#End Region

#Region "ResultXML related properties"


    ''' <summary>
    '''   Gets the XML document representing this result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>The XML document representing this result.</returns>
    Public ReadOnly Property ResultXml As XmlDocument
        Get
            InternalLoad()
            Return mobjResultXml
        End Get
    End Property


    ''' <summary>
    '''   Gets the value which indicates if the result loaded by this navigator is currently active.
    ''' </summary>
    ''' <value> </value>
    ''' <returns><c>True</c> if the result is currently active, <c>False</c> otherwise.</returns>
    Public ReadOnly Property ResultIsActive As Boolean
        Get
            InternalLoad()
            Return mblnResultIsActive
        End Get
    End Property


    ''' <summary>
    '''   Gets the last test modification date/time.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>A Date value representing the date and time of the most recent modification to the test for the
    '''   current result (or Date.MinValue if unknown).
    ''' </returns>
    Public ReadOnly Property ResultLastModified As Date
        Get
            InternalLoad()
            Return mdtmTestModify
        End Get
    End Property


    ''' <summary>
    '''   Gets the last test modification number that has been applied to the test associated with this result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>An integer representation of the most recent modification to the test for the current result. (Or, 
    '''   0 if unknown.)
    ''' </returns>
    Public ReadOnly Property LastModificationApplied As Long
        Get
            ' Unlike its neighbours this getter does not call InternalLoad, so it returns whatever
            ' the field already holds.
            Return mlngLastModificationApplied
        End Get
    End Property


    ''' <summary>
    '''   Gets the original navigation start number that was clicked (not the calculated start number).
    ''' </summary>
    ''' <value> </value>
    ''' <returns>An integer representing the original navigation start number that was specified when setting the
    '''   start position of the test.
    ''' </returns>
    Public ReadOnly Property ResultStartNumber As Short
        Get
            InternalLoad()
            Return mintResultStartNumber
        End Get
    End Property


    ''' <summary>
    '''   Returns the review Mode currently set on this Navigator.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Review mode that this Navigator is running in.</returns>
    Public ReadOnly Property ReviewMode As ReviewNavigationModes
        Get

            Return mreviewMode
        End Get
    End Property


    ''' <summary>
    '''   Returns whether the test-taker is in test review or in test take.
    ''' </summary>
    ''' <value> </value>
    ''' <returns><c>True</c> if in test review; <c>False</c> if in test/survey take.</returns>
    Public ReadOnly Property IsReview As Boolean
        Get
            Return mblnIsReview
        End Get
    End Property


    ''' <summary>
    '''   Gets the value of the configurable tools when this result was started.
    '''   For example, configurable eraser = 1.  Configurable highlighter = 2.  Configurable navigation = 4 ... etc.
    '''   Logically ORd.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>The configurable tools for this result.</returns>
    Public ReadOnly Property ConfigurableTools As Long
        Get
            Return mlngConfigurableTools
        End Get
    End Property

    Public ReadOnly Property EnabledTools As Long
        Get
            ' Navigator and page tools are combined bitwise. 1 Or 4 gives 5. Reading this also
            ' builds or reuses CurrentPage.
            Return mlngEnabledTools Or CurrentPage.EnabledTools
        End Get
    End Property

    ''' <summary>
    '''   Gets the current save counter for this result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Save counter for the current result.</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property SaveCounter As Integer
        Get
            ' The counter to use is one past the stored value unless the posted value has caught
            ' up with it. For example, posted -1 and stored 5 gives 6. Posted 3 and stored 5 gives
            ' 6. Posted 5 and stored 5 gives 5. Posted 7 and stored 5 gives 7. Both -1 gives 1.
            If PostedSaveCounter = -1 OrElse PostedSaveCounter < DatabaseSaveCounter Then
                Return If(DatabaseSaveCounter = -1, 1, DatabaseSaveCounter + 1)
            Else
                Return PostedSaveCounter
            End If
        End Get
    End Property


    ''' <summary>
    '''   Get or Sets the Save Counter for this Result
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Gets the current Save Counter for this Result that came down the pipe.</returns>
    Public Property PostedSaveCounter As Integer
        Get
            Return mintPostedSaveCounter
        End Get
        Set(value As Integer)
            mintPostedSaveCounter = value
        End Set
    End Property


    ''' <summary>
    '''   Gets or sets the maintained current save counter in our physical tables for this result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Save counter for the current result.</returns>
    ''' <remarks> </remarks>
    Public Property DatabaseSaveCounter As Integer
        Get
            InternalLoad()
            Return mintDatabaseSaveCounter
        End Get
        Friend Set(value As Integer)
            mintDatabaseSaveCounter = value
        End Set
    End Property


    ''' <summary>
    '''   Sets or resets the check background save flag.
    ''' </summary>
    ''' <value><c>True</c> if the system should check background save time.</value>
    Public WriteOnly Property CheckBackgroundSave As Boolean
        Set(value As Boolean)
            mblnCheckBackgroundSave = value
        End Set
    End Property

    ''' <summary>
    '''   Gets/Sets the value indicating if the parser should be processing (or ignoring) the ProcessMarkReadOnly command
    '''   whenever a question is set to read-only.
    '''   By default, this value is set to True. If used, this property would typically be set to false during loading activities when 
    '''   the result is being re-constructed from a saved set of actions. In these cases, you do not want to re-apply a commend for
    '''   a read-only transition since it will already been applied (in the save process when it was first loaded)
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Whether to process the "MarkReadOnly" command.</returns>
    ''' <remarks> </remarks>
    Public Property ProcessMarkReadOnlyCommand As Boolean
        Get
            Return mblnProcessMarkReadOnlyCommand
        End Get
        Set(value As Boolean)
            mblnProcessMarkReadOnlyCommand = value
        End Set
    End Property


    ''' <summary>
    '''   Gets the indicator that the result has timing.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Whether or not the test is timed.</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property IsTimed As Boolean
        Get

            InternalLoad()

            Dim objResultElement As XmlElement = mobjResultXml.DocumentElement

            ' Outside comment mode, timing is hidden in three cases: restart disabled timing, the
            ' page is read-only, or tool bit 64 is configurable but not enabled. In comment mode
            ' these checks are skipped.
            If Not CommentMode AndAlso (RestartDisableTiming _
                                        OrElse CurrentPageIsReadOnly OrElse
                                        ((ConfigurableTools And 64) = 64 AndAlso
                                        (EnabledTools And 64) = 0)) Then

                ' Don't show the timer if the ignore timer feature is set
                Return False
            Else
                ' The Timing attribute must hold boolean text. If it is missing, GetAttribute
                ' returns an empty string and Convert.ToBoolean throws FormatException. A positive
                ' maximum time is also required, and -1 is the default passed in.
                Return Convert.ToBoolean(objResultElement.GetAttribute("Timing")) AndAlso GetMaxTime(VELTADORUtility.GetResultElement(mobjCurrentXMLElement, mobjResultXml, True), -1) > 0
            End If

        End Get
    End Property

#End Region

#Region "Real-time timing related"

    ''' <summary>
    '''   Gets or sets the intermediate time spent, specified in seconds, since the guid was validated.
    '''   Note this is an unformed interface which has not had anything applied to replace the callers
    '''   access to the result element XML property representing time spent.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Seconds of time spent.</returns>
    Friend Property TimeSpent As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TS", "0"))
        End Get
        Set(value As Integer)
            ' Zero removes the attribute, and the getter defaults to "0", so zero and absent mean
            ' the same. A non-numeric TS makes the getter throw.
            If value <> 0 Then
                VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "TS", value.ToString())
            Else
                Me.ResultXml.DocumentElement.RemoveAttribute("TS")
            End If
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets the Intermediate Actions that occurred when the time spent value was set
    ''' </summary>
    ''' <value> </value>
    ''' <returns> </returns>
    Friend Property IntermediateActions As String
        Get
            ' A missing attribute reads as "0", and setting an empty string removes it. Writing ""
            ' therefore reads back as "0", not "".
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "IA", "0")
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "IA", value)
            Else
                Me.ResultXml.DocumentElement.RemoveAttribute("IA")
            End If
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets a value indicating the timeout action that shoudl occur if this student boots prior
    '''   to completion of intermediate time spent specified.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Timeout action code.</returns>
    Friend Property TimeSpentTimeoutAction As VELTADORRequest.EnumTimeoutActions
        Get
            Return CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TSA", "0")),
                         VELTADORRequest.EnumTimeoutActions)
        End Get
        Set(value As VELTADORRequest.EnumTimeoutActions)
            ' The default action 0 is stored as an absent attribute rather than a "0".
            If value <> 0 Then
                VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "TSA", Convert.ToInt32(value).ToString())
            Else
                Me.ResultXml.DocumentElement.RemoveAttribute("TSA")
            End If
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets the element representing the group or item that should be the reference point for the
    '''   current intermediate time spent (or Nothing if time spent is at the overall result level).
    ''' </summary>
    ''' <value> </value>
    ''' <returns> </returns>
    Friend Property TimeSpentReference As XmlElement
        Get
            Dim strKey As String
            Dim strParent As String
            Dim objElement As XmlElement = Nothing


            strKey = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TSK", "")
            strParent = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TSP", "")

            ' Both TSK and TSP must be non-empty. An element without a Parent attribute stores an
            ' empty TSP, so a top-level group reads back as Nothing.
            If strKey.Length <> 0 AndAlso strParent.Length <> 0 Then
                objElement = VELTADORUtility.GetResultElement(strKey, strParent, Me.ResultXml)
            End If

            Return objElement
        End Get
        Set(value As XmlElement)
            ' Nothing clears both attributes, which means time spent applies at the overall result
            ' level.
            If value Is Nothing Then
                Me.ResultXml.DocumentElement.RemoveAttribute("TSK")
                Me.ResultXml.DocumentElement.RemoveAttribute("TSP")
            Else
                VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "TSK", VELTADORUtility.GetAttributeValue(value, "Key", ""))
                VELTADORUtility.SetAttributeValue(Me.ResultXml.DocumentElement, "TSP", VELTADORUtility.GetAttributeValue(value, "Parent", ""))
            End If
        End Set
    End Property

    Friend Sub SaveIntermediateTimeSpent(objElement As XmlElement, intTimeSpent As Integer,
                                         etaTimeoutAction As VELTADORRequest.EnumTimeoutActions, strIntermediateActions As String)
        ' Each setter removes its attribute when given 0, Nothing or an empty string. Passing
        ' those values clears that part of the stored state.
        Me.TimeSpent = intTimeSpent
        Me.TimeSpentReference = objElement
        Me.TimeSpentTimeoutAction = etaTimeoutAction
        Me.IntermediateActions = strIntermediateActions
    End Sub

#End Region

#Region "Result Time related properties."

    ''' <summary>
    '''   Gets the current time remaining value for the current page.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Seconds window left for current page. Or -1 if the current page is not timed.</returns>
    Public ReadOnly Property TimeRemaining As Integer
        Get
            InternalLoad()
            Return GetTimeRemaining(Me.CurrentPage.XMLResultElement, -1)
        End Get
    End Property

    ''' <summary>
    '''   Gets the minimum time in seconds that must be spent viewing the current page
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Minimum time, in seconds, of the current page.</returns>
    Public ReadOnly Property MinTime As Integer
        Get
            InternalLoad()
            Dim mintReturnValue As Integer = 0

            Dim strMinTime As String = VELTADORUtility.GetInheritedAttribute(Me.CurrentPage.XMLResultElement, "MinTime")

            ' A missing or non-numeric inherited MinTime yields 0.
            If Utility.IsStringNumeric(strMinTime, Nothing) Then
                mintReturnValue = Convert.ToInt32(strMinTime)
            End If

            Return mintReturnValue
        End Get
    End Property

    ''' <summary>
    '''   Gets the Maximum time in seconds that must be spent viewing the current page
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Maximum time, in seconds, of the current page.</returns>
    Public ReadOnly Property MaxTime As Integer
        Get
            InternalLoad()
            Dim mintReturnValue As Integer = 0

            Dim strMaxTime As String = VELTADORUtility.GetInheritedAttribute(Me.CurrentPage.XMLResultElement, "MaxTime")

            ' A missing or non-numeric inherited MaxTime yields 0.
            If Utility.IsStringNumeric(strMaxTime, Nothing) Then
                mintReturnValue = Convert.ToInt32(strMaxTime)
            End If

            Return mintReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the ProctorFrameURID associated with the top-most group.
    ''' This identifier is used to locate a proctor source to link to
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property ProctorFrameURID As String
        Get
            Dim root As XmlElement = CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
            Return VELTADORUtility.GetAttributeValue(root, "ProctorFrameURID", "")
        End Get
    End Property

    ''' <summary>
    '''   Gets the current overall time remaining value for the result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Seconds window left for result. Or -1 if the result is not timed.</returns>
    Public ReadOnly Property OverallTimeRemaining As Integer
        Get
            ' This reads the top-level group of the result document. ProctorFrameURID and the Exit
            ' properties read it from the test document.
            Return GetTimeRemaining(CType(Me.ResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement), -1)
        End Get
    End Property

    ''' <summary>
    '''   Gets the current overall time spent value for the result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Seconds spent in the exam.</returns>
    Public ReadOnly Property OverallTimeSpent As Integer
        Get
            ' Spent is maximum minus remaining. A maximum of 3600 and 900 remaining gives 2700. If
            ' both return -1, the result is 0.
            Return GetMaxTime(CType(Me.ResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement), -1) - Me.OverallTimeRemaining
        End Get
    End Property

#End Region

#Region "Exam and Section Name Info"
    ''' <summary>
    '''   Gets the exam description
    ''' </summary>
    ''' <value> </value>
    ''' <returns>The exam description</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property ExamDescription As String
        Get
            Return ExamTitle
        End Get
    End Property

    ''' <summary>
    '''   Gets the Exam Title
    ''' </summary>
    ''' <value> </value>
    ''' <returns>The Exam Title</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property ExamTitle As String
        Get
            ' default the exam name
            Dim root As XmlElement = CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)
            Dim value As String = VELTADORUtility.GetAttributeValue(root, "Description", "")

            ' Falls back to the group Name when Description is empty.
            If value.Length = 0 Then
                value = VELTADORUtility.GetAttributeValue(root, "Name", "")
            End If

            Return value
        End Get
    End Property

    '----------------------------------------------------------------------
    '
    ' Function: EventClassAssignmentID
    '
    '----------------------------------------------------------------------
    ''' <summary>
    '''   Gets the event class assignment ID for this result, if any.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Returns the EventClassAssignmentID for this result.</returns>
    ''' <remarks>This is returned as "ECAID" in via this property.</remarks>
    Public ReadOnly Property EventClassAssignmentID As Long
        Get
            Dim strECAID As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "ECAID", "0")

            ' A missing or non-numeric ECAID yields 0 instead of an exception.
            If strECAID IsNot Nothing AndAlso Utility.IsStringNumeric(strECAID, Nothing) Then
                Return Convert.ToInt64(strECAID)
            Else
                Return 0
            End If
        End Get
    End Property


    '----------------------------------------------------------------------
    '
    ' Function: ClassAssignmentID
    '
    '----------------------------------------------------------------------
    ''' <summary>
    '''   Gets the classassignment ID for this result, if any.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Returns the ClassAssignmentID for this result.</returns>
    ''' <remarks>This is returned as "CAID" in via this property.</remarks>
    Public ReadOnly Property ClassAssignmentID As Long
        Get
            Dim strCAID As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CAID", "0")

            If strCAID IsNot Nothing AndAlso Utility.IsStringNumeric(strCAID, Nothing) Then
                Return Convert.ToInt64(strCAID)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating whether the result is being externally scored.
    ''' </summary>
    Public ReadOnly Property ExternalScoring As Boolean
        Get
            ' Only the exact text "1" counts. "true" or "01" give False.
            Return VELTADORUtility _
                .GetAttributeValue(Me.ResultXml.DocumentElement, "ExternalScoring", "0").Equals("1", StringComparison.Ordinal)
        End Get
    End Property


    Public ReadOnly Property AdministrationID As Long
        Get
            Dim psID As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "AID", "0")

            If psID IsNot Nothing AndAlso Utility.IsStringNumeric(psID, Nothing) Then
                Return Convert.ToInt64(psID)
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property FormID As Long
        Get
            ' Read from the result once, then cached. A non-numeric attribute gives 0. The setter
            ' overrides the attribute and suppresses that read.
            If Not mblnFormIDSet Then
                Dim strFormID As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "FormID", "0")

                If strFormID IsNot Nothing AndAlso Utility.IsStringNumeric(strFormID, Nothing) Then
                    mlngFormID = Convert.ToInt64(strFormID)
                Else
                    mlngFormID = 0
                End If

                mblnFormIDSet = True
            End If

            Return mlngFormID
        End Get
        Set(value As Long)
            mlngFormID = value
            mblnFormIDSet = True
        End Set
    End Property


    Public Property EventID As Long
        Get
            ' Same lazy caching as FormID. The setter wins over the EID attribute.
            If Not mblnEventIDSet Then
                Dim strEventID As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "EID", "0")

                If strEventID IsNot Nothing AndAlso Utility.IsStringNumeric(strEventID, Nothing) Then
                    mlngEventID = Convert.ToInt64(strEventID)
                Else
                    mlngEventID = 0
                End If

                mblnEventIDSet = True
            End If

            Return mlngEventID
        End Get
        Set(value As Long)
            mlngEventID = value
            mblnEventIDSet = True
        End Set
    End Property

    Public ReadOnly Property IrregularityID As Int16
        Get
            ' The value must fit Int16, that is -32768 to 32767. Anything outside throws
            ' OverflowException, and a non-numeric value throws FormatException.
            Return Convert.ToInt16(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "IID", "0"))
        End Get
    End Property

    Public ReadOnly Property TemplateName As String
        Get
            Return Me.TestXml.DocumentElement.GetAttribute("TemplateName")
        End Get
    End Property

    ''' <summary>
    '''   Determines if this exam is a post-comment only exam.
    ''' </summary>
    ''' <value> <c>True</c> if this is a post comment exam
    ''' </value>
    Public ReadOnly Property PostCommentMode As Boolean
        Get
            ' The attribute must be an integer. "0" gives False and any other number gives True,
            ' so "2" is True. Boolean text such as "True" throws.
            Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement),
                                                           "PostCommentMode", "0")))
        End Get
    End Property

    ''' <summary>
    '''   Gets the short name of the test being taken.
    ''' </summary>
    Public ReadOnly Property TestName As String
        Get
            Return Me.TestXml.DocumentElement.GetAttribute("Name")
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating how the result completes.
    '''   This is entirely dependent on the exam engine/rule application and can have virtually
    '''   anything in it.  It can not return a a value indicating the pass/fail status of the exam test, for instance, and 
    '''   its values should never be intrepreted as such!
    ''' </summary>
    ''' <value> </value>
    Public ReadOnly Property ExitTestComplete As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                               "TestComplete", "0"))
        End Get
    End Property

    ''' <summary>
    '''   Gets a custom url for completing the result.  
    ''' </summary>
    Public ReadOnly Property ExitTestCompleteCustomUrl As String
        Get
            Return VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                   "TestCompleteURL", "")
        End Get
    End Property

    Friend ReadOnly Property CompleteStoredProcedure As String
        Get
            ' A result-level CSP attribute takes precedence over the test's
            ' CompleteStoredProcedure.
            Dim strStoredProcedure As String = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "CSP", "")
            If String.IsNullOrEmpty(strStoredProcedure) Then
                strStoredProcedure = VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                                  "CompleteStoredProcedure", "")
            End If
            Return strStoredProcedure
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating how the result completes when it's an inactivity timout condition.
    '''   This is entirely dependent on the exam engine/rule application and can have virtually
    '''   anything in it.  It can not return a a value indicating the pass/fail status of the exam test, for instance, and 
    '''   its values should never be intrepreted as such!
    ''' </summary>
    ''' <value> </value>
    Public ReadOnly Property ExitInactivityTimeout As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                               "InactivityTimeout", "0"))
        End Get
    End Property

    ''' <summary>
    '''   Gets a custom url for completing the result when it's an inactivity timout condition.  
    ''' </summary>
    Public ReadOnly Property ExitInactivityTimeoutCustomUrl As String
        Get
            Return VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                   "InactivityTimeoutURL", "")
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating how the result is paused when the last page is viewed.
    '''   This can either be complete and pause or incomplete and pause.
    ''' </summary>
    ''' <value> </value>
    Public ReadOnly Property ExitPauseWhenComplete As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                               "PauseWhenComplete", "0"))
        End Get
    End Property

    ''' <summary>
    '''  Gets a custom url for a complete and pause condition.  
    ''' </summary>
    Public ReadOnly Property ExitPauseWhenCompleteCustomUrl As String
        Get
            Return VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                       "PauseWhenCompleteURL", "")
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating how the result is paused when the last page is viewed and it's incomplete.
    '''   This can either be complete and pause or incomplete and pause.
    ''' </summary>
    ''' <value> </value>
    Public ReadOnly Property ExitPauseWhenIncomplete As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                               "PauseWhenIncomplete", "0"))
        End Get
    End Property

    ''' <summary>
    '''  Gets a custom url for an incomplete and pause condition.  
    ''' </summary>
    Public ReadOnly Property ExitPauseWhenIncompleteCustomUrl As String
        Get
            Return VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                       "PauseWhenIncompleteURL", "")
        End Get
    End Property


    ''' <summary>
    '''   Gets a value indicating any presentation options for the test
    ''' </summary>
    ''' <value> </value>
    Public ReadOnly Property PresentationOptions As Long
        Get
            ' The flag is set before parsing. If Convert.ToInt64 throws, later reads return 0
            ' without retrying. The value is read once per navigator and does not follow later
            ' TestXml reloads.
            If Not mblnPresentationOptionsSet Then
                mblnPresentationOptionsSet = True
                Dim strPresentationOptions As String = VELTADORUtility.GetAttributeValue(CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement),
                                                                                    "PresentationOptions",
                                                                                    "0")

                ' A present but empty attribute is treated as 0.
                If strPresentationOptions.Length = 0 Then strPresentationOptions = "0"
                mlngPresentationOptions = Convert.ToInt64(strPresentationOptions)
            End If

            Return mlngPresentationOptions
        End Get
    End Property

    ''' <summary>
    '''   Determines if radio buttons can be unselected in MC questions in this result
    ''' </summary>
    Public ReadOnly Property AllowRadioSelectorUnselectMultipleChoice As Boolean
        Get
            ' Each of these properties tests one bit of PresentationOptions. For example, options
            ' 1040 (1024 + 16) enable stem highlighting and radio unselect, and nothing else.
            Return (PresentationOptions And 16L) = 16L
        End Get
    End Property

    ''' <summary>
    '''   Determines if the exam engine should complete timed out and read-only items.
    ''' </summary>
    Public ReadOnly Property CompleteTimedOutAndReadOnlyItems As Boolean
        Get

            ' Reads a single bit of TestOverrides, not PresentationOptions.
            Return (TestOverrides And 2097152L) = 2097152L
        End Get
    End Property

    ''' <summary>
    ''' Special test option that forces highlighting to be enabled
    ''' </summary>
    Public ReadOnly Property ForceEnableHighlighting As Boolean
        Get
            ' This TestOptions bit overrides the three highlighting properties below. It does not
            ' affect the notes properties.
            Return (TestOptions And 17179869184L) = 17179869184L
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test/survey should enable highlighting in stems.
    ''' </summary>
    Public ReadOnly Property EnableHighlightingInStems As Boolean
        Get

            Return ((PresentationOptions And 1024L) = 1024L) _
                   OrElse ForceEnableHighlighting
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test/survey should allow highlighting on passages.
    ''' </summary>
    Public ReadOnly Property AllowHighlightingOfPassages As Boolean
        Get
            Return ((PresentationOptions And 32L) = 32L) _
                OrElse ForceEnableHighlighting
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test/survey should allow highlighting in case studies.
    ''' </summary>
    Public ReadOnly Property AllowHighlightingInCaseStudies As Boolean
        Get
            Return ((PresentationOptions And 16384L) _
                    = 16384L) OrElse ForceEnableHighlighting
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test/survey should enable notes in stems.
    ''' </summary>
    Public ReadOnly Property EnableNotesInStems As Boolean
        Get
            Return ((PresentationOptions And 2048L) = 2048L)
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test/surver should allow notes on passages.
    ''' </summary>
    Public ReadOnly Property AllowNotesOnPassages As Boolean
        Get
            Return ((PresentationOptions And 128L) = 128L)
        End Get
    End Property

    ''' <summary>
    '''   Determines if the test should have its stem seen.
    ''' </summary>
    Public ReadOnly Property SetFirstQuestionSeenOnStart As Boolean
        Get
            Return ((PresentationOptions And 64L) = 64L)
        End Get
    End Property

    ''' <summary>
    '''   Determines if any item should be reviewed in any scenario item group.
    ''' </summary>
    Public ReadOnly Property ReviewAllScenarioItems As Boolean
        Get
            Return ((PresentationOptions And 1L) = 1L)
        End Get
    End Property

    Public ReadOnly Property LeftClickToStrikeOutMultipleChoice As Boolean
        Get
            Return ((PresentationOptions And 4L) = 4L)
        End Get
    End Property

    Public ReadOnly Property OnlyUseSelectorInMultipleChoice As Boolean
        Get
            Return ((PresentationOptions And 2L) = 2L)
        End Get
    End Property

    ''' <summary>
    ''' Determines if the persisting of highlighting should be disabled
    ''' </summary>
    ''' <value>boolean</value>
    Public ReadOnly Property DisablePersistingHighlighting As Boolean
        Get
            Return ((PresentationOptions And 8L) = 8L)
        End Get
    End Property
#End Region

#Region "Test specific properties."

    ''' <summary>
    '''   Gets the current test URID that this result is executing.  This change must occur prior to 
    '''   calling the <c>Begin</c> procedure.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>ID of the test that's currently running.</returns>
    ''' <remarks> </remarks>
    Friend ReadOnly Property TestURID As String
        Get
            ' Computed once and cached until SetTestURID or one of the load methods assigns it.
            ' Setting an empty string makes it recompute.
            If String.IsNullOrEmpty(mstrTestURID) Then
                Dim formAttribute As String = ResultXml.DocumentElement.GetAttribute("URID")

                If String.IsNullOrEmpty(formAttribute) Then
                    Dim nameAttribute As String = ResultXml.DocumentElement.GetAttribute("Name")
                    ' With no URID attribute, the name is repeated with a forward slash. Name
                    ' "ABC" gives "ABC/ABC". The load methods below join with a backslash instead.
                    mstrTestURID = nameAttribute + "/" + nameAttribute
                Else
                    mstrTestURID = formAttribute
                End If
            End If

            Return mstrTestURID
        End Get
    End Property

    ''' <summary>
    '''   Set the specified testid for a given result.
    ''' </summary>
    ''' <param name="urid">testid to set the current running test to.</param>
    ''' <remarks> </remarks>
    Public Sub SetTestURID(urid As String)
        ' A changed value makes the next TestXml read reload the test, because the getter compares
        ' against the last loaded URID.
        mstrTestURID = urid
    End Sub

    ''' <summary>
    '''   Replaces the TestURID and loads the form.  To be used when beginning a new save for rescore workflow.
    ''' </summary>
    ''' <param name="resultId"></param>
    ''' <param name="newTestName"></param>
    ''' <param name="newFormName"></param>
    Public Sub LoadResultWithNewNameForRescore(resultId As Long, newTestName As String, Optional newFormName As String = "")

        ' A zero result id leaves the navigator untouched.
        If resultId = 0 Then Return

        mlngResultID = resultId
        InitializeAfterResultIDChange()

        'Setting this so the behavior from old code is maintained when resultid is set over and over without being changed
        mlngLastLoadedResultID = 0

        ' Here the result is loaded before the new URID is assigned. LoadResultWithNewTestName
        ' assigns first and loads afterwards.
        InternalLoad()

        If Not String.IsNullOrEmpty(newFormName) Then
            mstrTestURID = newTestName + "\" + newFormName
        Else
            ' With no form name the test name is doubled. "T" gives "T\T".
            mstrTestURID = newTestName + "\" + newTestName
        End If

        'D-06650 remember the original form. We'll use this to associate items from the new center with the old form.
        Dim tempXmlDoc = TestXml
        ' The original URID must be captured before the attribute is overwritten with the new one.
        mstrOriginalUrid = ResultXml.DocumentElement.GetAttribute("URID")
        ResultXml.DocumentElement.SetAttribute("Name", newTestName)
        ResultXml.DocumentElement.SetAttribute("URID", mstrTestURID)

    End Sub

    ''' <summary>
    '''   Replaces the TestURID and loads the form.  This is necessary when you're going to run the matched genuine form
    '''   against a resultset.  If you call normal methods to set the current testid while running this result, it will 
    '''   revert to the original form used when the results were taken.
    ''' </summary>
    ''' <param name="resultId"></param>
    ''' <param name="newTestName"></param>
    Public Sub LoadResultWithNewTestName(resultId As Long, newTestName As String, Optional newFormName As String = "")

        If resultId = 0 Then Return

        mlngResultID = resultId
        InitializeAfterResultIDChange()

        'Setting this so the behavior from old code is maintained when resultid is set over and over without being changed
        mlngLastLoadedResultID = 0

        If Not String.IsNullOrEmpty(newFormName) Then
            mstrTestURID = newTestName + "\" + newFormName
        Else
            mstrTestURID = newTestName + "\" + newTestName
        End If

        ' The new URID is already set, so this load and the following TestXml reads use the
        ' replacement test.
        InternalLoad()
        mstrOriginalUrid = ResultXml.DocumentElement.GetAttribute("URID")
        ResultXml.DocumentElement.SetAttribute("Name", newTestName)
        ResultXml.DocumentElement.SetAttribute("URID", mstrTestURID)

    End Sub

    ''' <summary>
    '''   Gets or sets the current language for this result.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Current language for result.</returns>
    ''' <remarks> </remarks>
    Public Property Language As String
        Get
            ' If we are in the middle of swapping a language, we will need to return
            ' the language we are swapping to as the current language for purposes
            ' of loading up items
            If Not mblnSwappingLanguage Then
                ' The language is cached after the first read. Later changes to the result's
                ' Language attribute are not seen until the setter is given Nothing or an empty
                ' string.
                If mstrLanguage Is Nothing OrElse mstrLanguage.Length = 0 Then
                    ' Get the current resultLanguage on the result doc element. We will
                    ' use this as the current language if the mstrLanguage property has
                    ' not been set via the Language property.
                    Dim attResultLanguage As XmlAttribute = Me.ResultXml.DocumentElement.GetAttributeNode("Language")

                    If attResultLanguage IsNot Nothing Then
                        mstrLanguage = attResultLanguage.Value
                    Else
                        ' Used only when the result carries no Language attribute at all. An
                        ' attribute that is present but empty is returned as the empty string.
                        mstrLanguage = "ENU"
                    End If
                End If

                Return mstrLanguage
            Else
                Return mstrSwapLanguage
            End If
        End Get
        Set(value As String)
            mstrLanguage = value
        End Set
    End Property

    ''' <summary>
    '''   Swaps a language on a result.
    '''   To be used by Itembanker for translate tools when switching languages on items.
    ''' </summary>
    ''' <param name="strLanguage"></param>
    ''' <remarks> </remarks>
    Friend Sub SwapLanguage(strLanguage As String)
        ' The swap flag is raised only around the attribute write. Code that reads Language during
        ' that write sees the new language.
        mblnSwappingLanguage = True
        mstrSwapLanguage = strLanguage

        Me.ResultXml.DocumentElement.SetAttribute("Language", strLanguage)

        mblnSwappingLanguage = False
    End Sub

    ''' <summary>
    '''   Gets the current username attached to the result.  For now just returns an empty string.
    '''   This property is needed by a a few methods.  For now, just have it exist.
    ''' </summary>
    ''' <value>Username of the current user for this result.</value>
    ''' <remarks> </remarks>
    Public ReadOnly Property UserName As String
        Get
            ' The result is still loaded even though the name returned is always empty.
            InternalLoad()

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    '''   Gets the total number of items in the test Xml.
    ''' </summary>
    ''' <value>total number of items in the Test Xml</value>
    ''' <remarks> </remarks>
    Public ReadOnly Property TotalScorableItems As Integer
        Get
            Dim objResultElement As XmlElement = CType(Me.ResultXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement)

            ' The sum of regular and essay questions. 40 and 2 give 42. A missing attribute counts
            ' as 0.
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "TotalQuestions", "0")) _
                    + Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "EssayQuestions", "0")))
        End Get
    End Property


    ''' <summary>
    '''   This property loads the XMLDoc via the ResultXml property which is required prior to
    '''   accessing XMLDoc for scoring procedures.  This is needed by requirement.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Document element for the result.</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property XMLDoc As XmlDocument
        Get
            ' Ensure that we are loading the result Xml. This will ensure that
            ' the mobjXmlDoc object has been set.
            Return ResultXml
        End Get
    End Property


    ''' <summary>
    '''   Gets a value indicating whether this result is using normalized CSS or not.
    ''' </summary>
    ''' <value> </value>
    ''' <returns> </returns>
    Public ReadOnly Property NormalizeCSS As Boolean
        Get
            Return VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "NCSS", "0").Equals("1", StringComparison.Ordinal)
        End Get
    End Property


    ''' <summary>
    '''   Returns the ProgramSiteID for this result if there is one.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Program Site ID</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property ProgramSiteID As Long
        Get
            Dim lngProgramSiteID As Long = 0
            ' TryParse leaves 0 when the attribute is not a valid Long.
            Long.TryParse(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "PSID", "0"), lngProgramSiteID)
            Return lngProgramSiteID
        End Get
    End Property

    ''' <summary>
    ''' Gets the Xml document representing the test origin passed in.
    ''' 
    ''' </summary>
    ''' <value> The document element for the test Xml doc associated with this result.</value>
    ''' <returns> XML document for this result exam.</returns>
    Public Property TestXml As XmlDocument
        Get
            ' The test document is reloaded only when TestURID or Language differs from what was
            ' last loaded. Changing FormID, TestOptions or Flags alone does not reload it, even
            ' though they are passed to GetTest.
            If Not TestURID.Equals(mstrLastLoadedTestURID) OrElse Not Language.Equals(mstrLastLoadedTestLanguage, StringComparison.Ordinal) Then
                mstrLastLoadedTestURID = TestURID
                mstrLastLoadedTestLanguage = Language
                mobjTestXml = Nothing
                mobjReport = Nothing
            End If

            If mobjTestXml Is Nothing Then

                Dim objConditionalResultLoad As New ConditionalResultLoad()

                If mblnReplacementUISet Then
                    objConditionalResultLoad.ReplacementUI = mstrReplacementUI
                End If

                objConditionalResultLoad.WeakNavigator = New WeakReference(Me)

                ' When a cache is available, the test is fetched without a report. Otherwise a new
                ' report is initialized first and passed to GetTest.
                If VELTADORUtility.GetCache(StorageObject.IgnoreCache) IsNot Nothing Then
                    mobjTestXml = Utility.GetTest(StorageObject, TestURID, ProgramID, objConditionalResultLoad, DefinitionXmlVersion, Language,
                        Nothing, MediaUrlOverride, TestOptions, FormID, Flags, TimeFactor, NumBreaks)
                Else
                    If mobjReport IsNot Nothing Then
                        mobjReport = Nothing
                    End If

                    InitializeReport()

                    If mobjTestXml Is Nothing Then
                        mobjTestXml = Utility.GetTest(StorageObject, TestURID, ProgramID, objConditionalResultLoad, DefinitionXmlVersion, Language,
                            mobjReport, MediaUrlOverride, TestOptions, FormID, Flags, TimeFactor, NumBreaks)
                    End If
                End If

            End If

            Return mobjTestXml
        End Get
        Set(value As XmlDocument)
            ' Assigning a document does not touch the last-loaded URID or language. It is
            ' therefore kept until one of those changes.
            mobjTestXml = value
        End Set
    End Property

    ''' <summary>
    '''   Returns the Test XML as a xpathnavigator.  So far only used internally by the SectionScore property.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Xpath Navigator for the test xml.</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property TestXPath As XPath.XPathNavigator
        Get
            If mobjXPathTest Is Nothing Then
                ' The navigator is created from the TestXml current at the first call and is
                ' reused after that.
                mobjXPathTest = TestXml.CreateNavigator()
            End If

            Return mobjXPathTest
        End Get
    End Property


    ''' <summary>
    '''   Gets a value indicating whether the current page has been reviewed if applicable.
    ''' </summary>
    ''' <value> </value>
    ''' <returns>Validation of current page reviewed.</returns>
    ''' <remarks> </remarks>
    Public ReadOnly Property Reviewed As Boolean
        Get

            Dim strReviewed As String = VELTADORUtility.GetInheritedAttribute(Me.CurrentPage.XMLResultElement, "Reviewed")

            ' A missing inherited Reviewed attribute means not reviewed. A present value must be
            ' boolean text.
            If strReviewed.Length <> 0 Then
                Return System.Convert.ToBoolean(strReviewed)
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    '''   Increments the exit count for the current page.
    ''' </summary>
    ''' <remarks>
    '''   Calling this method when scorm backflow is set, will maintain item exposures.
    ''' </remarks>
    Public Sub IncrementCurrentPageExitCount()

        Dim objResultElement As XmlElement

        InternalLoad()

        objResultElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, Me.ResultXml, True)

        ' The counter starts from 0 when absent. "2" becomes "3".
        VELTADORUtility.SetAttributeValue(objResultElement, "NumExits",
                               (Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "NumExits", "0")) + 1).ToString())

    End Sub

    ''' <summary>
    '''   Gets the value indicating whether the navigation guid has been validated.
    ''' </summary>
    ''' <value> <c>True</c> if the Navigation guid has been validated.</value>
    Public ReadOnly Property GuidValidated(Optional ResetValidationGuid As Boolean = True) As Boolean
        Get

            InternalLoad()

            ' The outcome is computed once and cached, whether True or False. Later reads return
            ' it without checking again, and ResetValidationGuid has an effect only on that first
            ' evaluation.
            If Not mblnGuidValidated Then

                ' A start request, or an empty ValidationGuid, always counts as validated.
                ' Otherwise the posted guid must match ResultValidationGuid exactly, case
                ' included.
                If IsStart Then
                    mblnGuidValidated = True
                ElseIf Not String.IsNullOrEmpty(Me.ValidationGuid) Then
                    mblnGuidValidated = Me.ValidationGuid.Equals(Me.ResultValidationGuid, StringComparison.Ordinal)
                Else
                    mblnGuidValidated = True
                End If

                If mblnGuidValidated Then

                    ' Successful validation 
                    If ResetValidationGuid Then
                        ' After a successful check, the guid is replaced with a fresh upper-case
                        ' one. The next request must therefore present the new value.
                        Me.ValidationGuid = Guid.NewGuid().ToString().ToUpperInvariant()
                    End If

                End If

            End If

            Return mblnGuidValidated

        End Get
    End Property

#End Region

#Region "Code to find out if current page has been set to readonly."

    ''' <summary>
    '''   Return whether the current page is a readonly page.
    ''' </summary>
    ''' <value> </value>
    ''' <returns><c>True</c> if current page is readonly, otherwise false.</returns>
    Public ReadOnly Property CurrentPageIsReadOnly As Boolean
        Get
            Dim objResultElement As XmlElement
            InternalLoad()

            objResultElement = VELTADORUtility.GetResultElement(mobjCurrentXMLElement, Me.ResultXml, True)
            ' A missing attribute is read as "False". Any other value must be boolean text.
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(objResultElement, "ronly", "False"))
        End Get
    End Property

#End Region

#Region "Retry related properties"

    Private Function ElementHasRetries(objElement As XmlElement) As Boolean
        If objElement IsNot Nothing Then
            ' An Item has retries when its result element has OT = 4 and Retries > 0. For any
            ' other element the method recurses into the Props children whose Parent is this Key,
            ' stopping at the first match.
            If objElement.Name.Equals("Item", StringComparison.Ordinal) Then
                Dim objResultElement As XmlElement = VELTADORUtility.GetResultElement(objElement, Me.ResultXml, True)

                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "OT", "0")) = ObjectType.objItem AndAlso
                   Convert.ToInt32(VELTADORUtility.GetAttributeValue(objResultElement, "Retries", "0")) > 0 Then
                    Return True
                End If
            Else
                Dim objPropElements As XmlNodeList = Me.ResultXml.DocumentElement.SelectNodes("Props/*[@Parent = '" & objElement.GetAttribute("Key") & "']")

                If objPropElements IsNot Nothing Then
                    For Each objPropElement As XmlElement In objPropElements
                        If ElementHasRetries(objPropElement) Then
                            Return True
                        End If
                    Next
                End If
            End If
        End If

        Return False
    End Function

    Public ReadOnly Property CurrentPageHasRetries As Boolean
        Get
            InternalLoad()
            If Me.RetryCount > 0 Then
                Return ElementHasRetries(mobjCurrentXMLElement)
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Property that can determine if we allow (or don't allow) navigation out of the CurrentPage"

    Public ReadOnly Property CurrentPageIsReview As Boolean
        Get
            ' Reads the IsReview attribute of the result document. It does not use the field
            ' behind the IsReview property.
            Return Convert.ToBoolean(VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "IsReview", "False"))
        End Get
    End Property

#End Region

End Class
