' Part of Navigator that records page actions and annotations, evaluates script variables and
' conditionals, tracks time limits and chooses the frame that navigation targets. Script
' evaluation runs through one ScriptEngine built on first use. Its ScriptVariables graph is filled
' from the current result XML, test XML and storage, and a script error disposes the engine so the
' next call rebuilds it. The timing methods walk from an element up through its ancestors, reading
' MaxTime and TimeRemaining (or their comment-mode counterparts), and stop at an element whose
' EFPT attribute is nonzero. SetTargetVariables compares the current page's user interface, frame
' and passage with those of the next and previous pages, and writes TargetNext and TargetPrev on
' the result document root.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Globalization
Imports System.Web
Imports System.Runtime.InteropServices
Imports BRIDATOR.Utilities
Imports VELTADOR.Storage
Imports VELTADOR.Storage.VELTADORUtility
Imports ITS.Scripting
Imports Newtonsoft.Json

Partial Public Class Navigator

    ''' <summary>
    ''' Parses a JSON array of ActionData and appends mAdditionalActions to it. It writes one Action
    ''' element per entry under an Actions element, then hands that fragment's outer XML to
    ''' StorageObject.SaveResultActions. Nothing is saved when the inherited OT value is not
    ''' numeric.
    ''' </summary>
    Private Sub AddPageActions(strPageActions As String)
        'This function adds the actions to the storage object.

        Dim blnScoresFound As Boolean = False

        ' Score and correct count stay zero unless the page's OT is 4, and they are only written
        ' when that case sets blnScoresFound.
        Dim curScore As Decimal = 0
        Dim curCorrect As Integer = 0

        ' Empty input returns before deserialization, so mAdditionalActions are not saved for this
        ' call either.
        If strPageActions.Length = 0 Then Exit Sub

        'Remove a trailing semicolon
        If strPageActions.EndsWith(";") Then strPageActions = strPageActions.Substring(0, strPageActions.Length - 1)

        ' After the single trailing semicolon is stripped, input such as "[{...}];" becomes
        ' "[{...}]" and parses as a list.
        Dim actionList = JsonConvert.DeserializeObject(Of List(Of ActionData))(strPageActions)
        ' Additional actions are written after the page's own actions and receive this page's Name
        ' and ElementType.
        actionList.AddRange(mAdditionalActions)

        Dim objNode As XmlElement
        ' The Actions element is created by the result document but never appended to it, so the
        ' result XML itself is left unchanged.
        objNode = ResultXML.CreateElement("Actions")
        SetAttributeValue(objNode, "ResultID", ResultID.ToString)

        ' OT is read with inheritance from the result element, so an element without its own OT
        ' takes its nearest ancestor's.
        Dim strObjectType As String = GetInheritedAttribute(CurrentPage.XMLResultElement, "OT")
        Dim strElementType As String
        If Utility.IsStringNumeric(strObjectType, Nothing) Then
            Dim strName As String = CurrentPage.XMLTestElement.GetAttribute("Name")
            ' Maps the numeric OT to the ElementType string stored on every action: 2 gives "2";
            ' 4, 7 and 20 give "1"; 13 gives "3"; any other number gives "0".
            Select Case Convert.ToInt64(strObjectType)
                Case 2 'itdtest
                    strElementType = "2"
                Case 4 'itditem

                    ' This flag alone decides whether type 23 actions get Score and Correct
                    ' attributes.
                    blnScoresFound = True
                    'check if it is possible to use raw score instead of no score
                    curScore = Convert.ToDecimal(GetAttributeValue(CurrentPage.XMLResultElement, "RawScore", "0"), CultureInfo.InvariantCulture)
                    'check for the existence of an attempt correct attribute
                    Dim att As String = GetAttributeValue(CurrentPage.XMLResultElement, "AttemptCorrect", "")
                    'Score Correct was (still is, if necessary)
                    'stored based on *all* attempts, not the correct attempt
                    'whereas raw score is already based on this.
                    'Therefore score correct part should change to
                    'take this into account as well
                    If String.IsNullOrEmpty(att) Then
                        ' With no AttemptCorrect attribute, or an empty one, the Correct attribute
                        ' is used, defaulting to "0".
                        curCorrect = Convert.ToInt32(GetAttributeValue(CurrentPage.XMLResultElement, "Correct", "0"))
                    Else
                        ' AttemptCorrect wins when present; for example, AttemptCorrect="1" with
                        ' Correct="0" stores Correct="1" on the action.
                        curCorrect = Convert.ToInt32(att)
                    End If

                    strElementType = "1"
                Case 7, 20 'itdtool
                    strElementType = "1"
                Case 13 'itditemset
                    strElementType = "3"

                Case Else
                    strElementType = "0"
            End Select

            'Loop through each action and add an action object to the collection
            For Each action In actionList

                ' Each action becomes a child of Actions in list order, so stored order matches
                ' the parsed array followed by the additional actions.
                Dim objActionNode As XmlElement = ResultXml.CreateElement("Action")
                objNode.AppendChild(objActionNode)

                ' Numbers are formatted with the invariant culture, so a decimal duration always
                ' uses "." whatever the server locale is.
                SetAttributeValue(objActionNode, "Type", action.type.ToString(CultureInfo.InvariantCulture))
                SetAttributeValue(objActionNode, "Name", strName)
                SetAttributeValue(objActionNode, "ElementType", strElementType)
                SetAttributeValue(objActionNode, "Duration", action.duration.ToString(CultureInfo.InvariantCulture))
                SetAttributeValue(objActionNode, "Answer", action.answer)
                ' The timestamp is written in XML date format converted to UTC.
                SetAttributeValue(objActionNode, "DateTime", XmlConvert.ToString(action.time, XmlDateTimeSerializationMode.Utc))

                SetAttributeValue(objActionNode, "Seconds", action.seconds.ToString(CultureInfo.InvariantCulture))

                'Temp add score here for backwards compatibility
                If action.type = 23 Then
                    ' Only type 23 actions on OT 4 pages carry scores; for example, RawScore "2.5"
                    ' with AttemptCorrect "1" gives Score="2.5" and Correct="1".
                    If blnScoresFound = True Then
                        SetAttributeValue(objActionNode, "Score", curScore.ToString(CultureInfo.InvariantCulture))
                        SetAttributeValue(objActionNode, "Correct", curCorrect.ToString(CultureInfo.InvariantCulture))
                    End If
                End If
            Next

            ' One storage call per page, made after every action node has been built.
            StorageObject.SaveResultActions(ResultID, objNode.OuterXml)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the annotation in an ANS root so it parses as a single document and keeps that text.
    ''' When RetrieveAnnotations is set, it also joins the answers into the comma list returned by
    ''' GetTestAnnotation.
    ''' </summary>
    Private Sub SaveTestAnnotation(strAnnotation As String)
        If strAnnotation.Length <> 0 Then
            mstrSaveAnnotations = "<ANS>" & strAnnotation & "</ANS>"
        Else
            ' Empty input clears the saved XML, but mstrAnnotations keeps its previous value
            ' because the join below is skipped.
            mstrSaveAnnotations = ""
        End If

        If RetrieveAnnotations Then
            'This is a replacement function which concatenates all of the answers (time consuming) and stores them for use when the 
            'Annotations property fetches the answer
            If strAnnotation.Length <> 0 Then
                Dim objXML As XmlDocument
                Dim objNodeList As XmlNodeList
                Dim objNode As XmlElement
                Dim bldAnswers As System.Text.StringBuilder

                objXML = New XmlDocument
                bldAnswers = New System.Text.StringBuilder

                'Load the object
                objXML.LoadXml(mstrSaveAnnotations)

                'Find the answers
                objNodeList = objXML.DocumentElement.SelectNodes("AN")

                ' Only direct AN children of the ANS root are read, and empty ones are skipped;
                ' "<AN>a</AN><AN/><AN>b</AN>" yields "a,b".
                For Each objNode In objNodeList
                    'Add this answer
                    If objNode.InnerText.Length > 0 Then
                        ' A comma goes only before the second and later non-empty answers, so the
                        ' result never starts or ends with one.
                        If bldAnswers.Length > 0 Then
                            bldAnswers.Append(",")
                        End If
                        bldAnswers.Append(objNode.InnerText)
                    End If
                Next objNode

                'Save the value
                mstrAnnotations = bldAnswers.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the list built by the last SaveTestAnnotation call that ran the join; nothing is
    ''' reparsed here.
    ''' </summary>
    Public Function GetTestAnnotation() As String
        Return mstrAnnotations
    End Function

    ''' <summary>
    ''' Keeps mobjReport in step with the current test and result. A change of TestURID or Language,
    ''' compared as exact ordinal strings, drops the cached test XML and report.
    ''' </summary>
    Private Sub InitializeReport()
        If Not TestURID.Equals(mstrLastLoadedTestURID, StringComparison.Ordinal) OrElse Not Language.Equals(mstrLastLoadedTestLanguage, StringComparison.Ordinal) Then
            mstrLastLoadedTestURID = TestURID
            mstrLastLoadedTestLanguage = Language
            mobjTestXml = Nothing
            mobjReport = Nothing
        End If

        ' The result document check compares references, so a reloaded result document with
        ' identical content still forces a new Report.
        If mobjReport Is Nothing OrElse mobjReport.ResultXml IsNot mobjResultXml Then
            mobjReport = New Report
            ' A weak back-reference lets the Report call the Navigator without keeping it
            ' reachable for the garbage collector.
            mobjReport.WeakNavigator = New WeakReference(Me)

            ' Test XML is loaded here only when the cache is ignored or there is no HTTP context;
            ' otherwise the new report is left as created.
            If mobjStorage.IgnoreCache OrElse HttpContext.Current Is Nothing Then
                ' Saved dynamic test bytes are used at most once: they go to the report and are
                ' then cleared, so a later rebuild goes through Utility.GetTest.
                If (mobjTestXml IsNot Nothing) AndAlso (mobjResultXml IsNot Nothing) AndAlso (mbytSavedDynamicTestXml IsNot Nothing) Then
                    mobjReport.SetReportingData(mbytSavedDynamicTestXml)
                    mbytSavedDynamicTestXml = Nothing
                    Exit Sub
                Else
                    ' The loader carries the replacement UI only when mblnReplacementUISet is
                    ' true, plus its own weak back-reference.
                    Dim objCache As New ConditionalResultLoad
                    If mblnReplacementUISet Then objCache.ReplacementUI = mstrReplacementUI
                    objCache.WeakNavigator = New WeakReference(Me)

                    ' The new report is passed into Utility.GetTest together with the test
                    ' options, and the returned document replaces mobjTestXml.
                    mobjTestXml = Utility.GetTest(StorageObject, TestURID, ProgramID,
                        objCache, DefinitionXmlVersion, Language, mobjReport,
                        MediaUrlOverride, TestOptions, FormID, Flags, TimeFactor, NumBreaks)
                End If
            End If
        End If
    End Sub

#Region "Disposal"

    Public Sub Quit()
    End Sub

#End Region

#Region "Processing of Variables"

    ''' <summary>
    ''' Evaluates the expression with the shared script engine and returns the result as a string.
    ''' "testmaster", in any letter case, skips evaluation and falls through to String.Empty.
    ''' </summary>
    Public Function ProcessVariable(strVariable As String, resultItemElement As XmlElement) As String
        'This function evaluates the passed variable and returns the value
        Try
            'Do not evaluate testmaster - ie just return empty string
            If Not strVariable.Equals("testmaster", StringComparison.OrdinalIgnoreCase) Then
                ' Builds the engine on first use and binds resultItemElement for this evaluation.
                InitializeScripting(resultItemElement)
                Return Convert.ToString(mobjScriptingEngine.Eval(strVariable))
            End If
        Catch ex As ScriptException
            ' The message lists the script error's number, source, description, line, column and
            ' text on tab-indented lines after the failing expression.
            Dim exDetail As New System.Text.StringBuilder
            exDetail.Append("ProcessVariable(")
            exDetail.Append(strVariable)
            exDetail.Append(") Script Error")
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Number: ")
            exDetail.Append(ex.Number)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Source: ")
            exDetail.Append(ex.Source)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Description: ")
            exDetail.Append(ex.Description)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Line: ")
            exDetail.Append(ex.Line)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Column: ")
            exDetail.Append(ex.Column)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Text: ")
            exDetail.Append(ex.Text)
            exDetail.Append(Utility.NewLine)
            ' The engine is disposed before rethrowing, so the next call builds a fresh engine and
            ' ScriptVariables graph instead of reusing the failed one.
            ReleaseScriptControl()
            Throw New Exception(exDetail.ToString, ex)
        Catch
            ' Exceptions other than ScriptException propagate unchanged.
            Throw
        End Try
        ' Reached only for "testmaster".
        Return String.Empty
    End Function

    ''' <summary>
    ''' Evaluates the expression and converts its value with Convert.ToBoolean. A value that cannot
    ''' convert raises a conversion exception, which the bare Catch rethrows unwrapped.
    ''' </summary>
    Public Function ProcessConditional(strConditional As String, resultItemElement As XmlElement) As Boolean
        'This function evaluates the passed conditional and returns the boolean result
        'This function also checks for the special case of the variable "testmaster"
        'If this variable is detected then the value returned is always false, since
        'testmaster has no value

        InitializeScripting(resultItemElement)

        ' InitializeScripting runs outside the Try, so errors while building the engine reach the
        ' caller unwrapped. Inside the Try, only &gt;, &lt; and &quot; are decoded before
        ' evaluation: "x &gt; 3" is evaluated as "x > 3", while other entities pass through as
        ' written.
        Try
            'converts strConditional special characters such as &gt; back to their character value
            ''<' and '>' codes are possibly present here, even if not in raw scenario session XML
            'eg. this can happen when objects' variables, etc. contain them on first load. 
            'the session xml can get tainted with these if opening objects such as Essay and ITEMSET.
            'the place where this usually happens - unless the returns function is something like getQueryStringItem - is the IF statement in the test

            Return Convert.ToBoolean(mobjScriptingEngine.Eval(strConditional.Replace("&gt;", ">").Replace("&lt;", "<").Replace("&quot;", """")))
        Catch ex As ScriptException
            ' Same error layout as ProcessVariable, labelled ProcessConditional.
            Dim exDetail As New System.Text.StringBuilder
            exDetail.Append("ProcessConditional(")
            exDetail.Append(strConditional)
            exDetail.Append(") Script Error")
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Number: ")
            exDetail.Append(ex.Number)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Source: ")
            exDetail.Append(ex.Source)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Description: ")
            exDetail.Append(ex.Description)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Line: ")
            exDetail.Append(ex.Line)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Column: ")
            exDetail.Append(ex.Column)
            exDetail.Append(Utility.NewLine)
            exDetail.Append(Utility.TabChar)
            exDetail.Append("Text: ")
            exDetail.Append(ex.Text)
            exDetail.Append(Utility.NewLine)
            ' Releasing the engine here means the next conditional or variable rebuilds all script
            ' state.
            ReleaseScriptControl()
            Throw New Exception(exDetail.ToString, ex)
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Update Time"
    ''' <summary>
    ''' Ensures state is loaded and counts the visit and time on the current page. On timed tests it
    ''' then subtracts lngAmount from the remaining time along the ancestor chain, which can mark
    ''' elements timed out and read-only.
    ''' </summary>
    Public Sub TestUpdateTiming(lngAmount As Integer)
        'This procedure updates the time taken on the test
        InternalLoad()
        'Update the current page timing
        With CurrentPage
            'Increment the visit count/time on the page
            .IncrementVisit(lngAmount, True)
            'Update the remaining time on the test (may cause page to timeout)
            If IsTimed Then
                ' No prefix is passed, so a timeout here writes the plain "ronly" attribute
                ' directly.
                UpdateTimeRemaining(.XMLResultElement, lngAmount, VELTADORRequest.EnumTimeoutActions.ExitTimedOutObject)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Promotes staged read-only flags. Each element carrying prefix+"ronly" gets that value copied
    ''' into "ronly", and the prefixed attribute is removed; with prefix "x", xronly="True" becomes
    ''' ronly="True".
    ''' </summary>
    Private Sub RemoveReadOnlyPrefix(readOnlyPrefix As String)
        Dim objNode As XmlElement
        For Each objNode In ResultXml.DocumentElement.SelectNodes(String.Format("//*[@{0}ronly]", readOnlyPrefix))
            SetAttributeValue(objNode, "ronly", GetAttributeValue(objNode, String.Format("{0}ronly", readOnlyPrefix), ""))
            objNode.RemoveAttribute(String.Format("{0}ronly", readOnlyPrefix))
        Next objNode
    End Sub

    ''' <summary>
    ''' Subtracts lngAmount from the remaining time of objElement and of each ancestor up to an
    ''' element with nonzero EFPT. Comment mode uses MCT, CTR and CDT instead of MaxTime,
    ''' TimeRemaining and DT. An element whose time reaches zero is marked timed out.
    ''' </summary>
    Private Sub UpdateTimeRemaining(objElement As XmlElement, lngAmount As Integer,
            Optional etaTimeoutAction As VELTADORRequest.EnumTimeoutActions = VELTADORRequest.EnumTimeoutActions.ExitTimedOutObject,
            Optional readOnlyPrefix As String = "")

        Dim lngTemp As Integer
        Dim strMaxTime As String
        Dim strTimeRemaining As String
        Dim strStopTimer As String
        Dim blnCommentMode As Boolean

        ' Defaults for normal delivery; they are replaced below only in comment mode.
        strMaxTime = "MaxTime"
        strTimeRemaining = "TimeRemaining"
        strStopTimer = "DT"
        blnCommentMode = CommentMode

        If objElement IsNot Nothing Then
            ' A zero amount changes nothing and does not climb to the parent.
            If lngAmount <> 0 Then
                'Check if we need to update this time, or the parent
                If blnCommentMode Then
                    strMaxTime = "MCT"
                    strTimeRemaining = "CTR"
                    strStopTimer = "CDT"
                End If
                ' Only elements with a positive max time have their own clock; the others leave
                ' lngTemp at -1, so they are never marked timed out here.
                If Convert.ToInt32(GetAttributeValue(objElement, strMaxTime, "0")) > 0 Then
                    'Update time on this element
                    lngTemp = Convert.ToInt32(GetAttributeValue(objElement, strTimeRemaining, "0")) - lngAmount
                    ' TimeRemaining 30 with an amount of 45 gives -15, which is stored as 0 and
                    ' triggers the timeout below; a negative amount raises the remaining time.
                    If lngTemp < 0 Then
                        lngTemp = 0
                    End If
                    SetAttributeValue(objElement, strTimeRemaining, lngTemp.ToString)
                Else
                    lngTemp = -1
                End If
                'Check the EFPT attribute to see if we need to continue recursing up the chain
                If Convert.ToInt32(GetAttributeValue(objElement, "EFPT", "0")) = 0 Then
                    ' The parent is updated before this element's timeout handling, so ancestors
                    ' are marked first; the recursion ends when the parent is Nothing.
                    UpdateTimeRemaining(GetParentElement(objElement), lngAmount, etaTimeoutAction, readOnlyPrefix)
                End If
                ' An element already at 0 is clamped to 0 again and re-marked on every later
                ' positive update.
                If lngTemp = 0 Then
                    'Set TO="1" to indicate this object has timed out
                    SetCascadingAttribute(objElement, "TO", "1")
                    'If the time out action is set to "continueanddisabletiming" then
                    'set stop time value, otherwise disable the parent
                    If etaTimeoutAction = VELTADORRequest.EnumTimeoutActions.ContinueAndDisableTiming Then
                        ' Disables the timer via DT or CDT instead of locking the element;
                        ' GetMaxTime then yields 0 for chains passing through it.
                        SetAttributeValue(objElement, strStopTimer, "1")
                    Else
                        ' Locking is skipped in comment mode and when ronly is already true. With
                        ' a prefix, the flag is staged as prefix+"ronly" for RemoveReadOnlyPrefix
                        ' to promote.
                        If Not blnCommentMode AndAlso Not Convert.ToBoolean(GetAttributeValue(objElement, "ronly", "False")) Then SetCascadingAttribute(objElement, String.Format("{0}ronly", readOnlyPrefix), "True")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the smallest positive max time from objElement upward until an element with nonzero
    ''' EFPT. A seed of -1 means no limit has been found yet. Any timed element on the way with its
    ''' stop timer set makes the result 0; an item with MaxTime 60 under a section with MaxTime 120
    ''' and no EFPT returns 60.
    ''' </summary>
    Private Function GetMaxTime(objElement As XmlElement, Optional lngCurrentMaxTime As Integer = -1) As Integer
        Dim lngTemp As Integer
        Dim strMaxTime As String
        Dim strStopTimer As String

        strMaxTime = "MaxTime"
        strStopTimer = "DT"

        ' A carried value of 0 ends the walk and is returned as 0.
        If objElement IsNot Nothing AndAlso lngCurrentMaxTime <> 0 Then
            'Check if we need to retrieve this time, or the parent
            If CommentMode Then
                strMaxTime = "MCT"
                strStopTimer = "CDT"
            End If
            If Convert.ToInt32(GetAttributeValue(objElement, strMaxTime, "0")) > 0 Then
                'Get time on this element
                If Convert.ToInt32(GetAttributeValue(objElement, strStopTimer, "0")) = 0 Then
                    lngTemp = Convert.ToInt32(GetAttributeValue(objElement, strMaxTime, "0"))
                    ' The -1 seed is replaced by the first limit met, and later limits replace it
                    ' only when smaller.
                    If lngCurrentMaxTime = -1 OrElse lngTemp < lngCurrentMaxTime Then
                        lngCurrentMaxTime = lngTemp
                    End If
                Else
                    'Timer is disabled for this object, so we can not return a valid time
                    GetMaxTime = 0
                    Exit Function
                End If
            End If
            'Check the EFPT attribute to see if we need to continue recursing up the chain
            If Convert.ToInt32(GetAttributeValue(objElement, "EFPT", "0")) = 0 Then
                Return GetMaxTime(GetParentElement(objElement), lngCurrentMaxTime)
            Else
                ' EFPT stops the walk; if no limit was met before it, -1 is returned as is.
                Return lngCurrentMaxTime
            End If
        ElseIf lngCurrentMaxTime < 0 Then
            ' The chain ran out with no limit found, so the -1 seed becomes 0.
            Return 0
        Else
            Return lngCurrentMaxTime
        End If
    End Function

    ''' <summary>
    ''' Same walk as GetMaxTime, but it returns the smallest TimeRemaining (CTR in comment mode)
    ''' among elements with a positive max time and does not consult the stop timer. An item with 40
    ''' left under a section with 25 left returns 25.
    ''' </summary>
    Private Function GetTimeRemaining(objElement As XmlElement, Optional lngCurrentTimeRemaining As Integer = -1) As Integer
        Dim lngTemp As Integer
        Dim strMaxTime As String
        Dim strTimeRemaining As String

        strMaxTime = "MaxTime"
        strTimeRemaining = "TimeRemaining"

        ' Once 0 is carried, nothing smaller can be found, so the walk stops.
        If objElement IsNot Nothing AndAlso lngCurrentTimeRemaining <> 0 Then
            'Check if we need to retrieve this time, or the parent
            If CommentMode Then
                strMaxTime = "MCT"
                strTimeRemaining = "CTR"
            End If
            If Convert.ToInt32(GetAttributeValue(objElement, strMaxTime, "0")) > 0 Then
                'Get time on this element
                lngTemp = Convert.ToInt32(GetAttributeValue(objElement, strTimeRemaining, "0"))
                ' An element with a max time but no remaining-time attribute counts as 0, which
                ' ends the walk with 0.
                If lngCurrentTimeRemaining = -1 OrElse lngTemp < lngCurrentTimeRemaining Then
                    lngCurrentTimeRemaining = lngTemp
                End If
            End If
            'Check the EFPT attribute to see if we need to continue recursing up the chain
            If Convert.ToInt32(GetAttributeValue(objElement, "EFPT", "0")) = 0 Then
                Return GetTimeRemaining(GetParentElement(objElement), lngCurrentTimeRemaining)
            Else
                Return lngCurrentTimeRemaining
            End If
        ElseIf lngCurrentTimeRemaining < 0 Then
            Return 0
        Else
            Return lngCurrentTimeRemaining
        End If
    End Function

#End Region

#Region "Scripting"

    ''' <summary>
    ''' Initializing with Nothing also sets resultItemElement to Nothing on the shared
    ''' ScriptVariables, so reading this property drops the item bound by the last evaluation.
    ''' </summary>
    Public ReadOnly Property ScriptingObject() As ScriptVariables
        Get
            InitializeScripting(Nothing)
            Return mobjScriptVariables
        End Get
    End Property

    ''' <summary>
    ''' Disposes the engine and clears the field; InitializeScripting replaces mobjScriptVariables
    ''' on its next run because the engine is then missing.
    ''' </summary>
    Friend Sub ReleaseScriptControl()
        If mobjScriptingEngine IsNot Nothing Then
            mobjScriptingEngine.Dispose()
            mobjScriptingEngine = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the engine and ScriptVariables graph only when no engine exists. The section,
    ''' scenario, dynamic break section and help content are taken from the current page at build
    ''' time and stay that way until ReleaseScriptControl; resultItemElement is rebound on every
    ''' call.
    ''' </summary>
    Private Sub InitializeScripting(resultItemElement As XmlElement)
        If mobjScriptingEngine Is Nothing Then
            'Check whether cache load required
            InternalLoad()

            ' Selects the test document's root element when it is named Result; it feeds both
            ' TestObject and SectionObject.
            Dim resultElt = CType(TestXml.SelectSingleNode("Result"), XmlElement)

            'Create new ScriptVariables object
            mobjScriptVariables = New ScriptVariables
            With mobjScriptVariables
                'Set ScriptVariables properties
                .mstrErrorLogMachineName = mstrErrorLogMachineName
                .mstrRestrictedConnection = mstrRestrictedConnection
                .WeakNavigator = New WeakReference(Me)
                .mstrLanguage = Language
                .mobjResultXml = ResultXml
                .mobjTestXml = TestXml
                .mobjStorage = StorageObject
                .FormID = FormID
                .ProgramID = ProgramID
                .ResultID = ResultID

                'Create and populate new sub-objects registered in ScriptVariables
                .mobjCandidate = New CandidateObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
                .mobjCohort = New CohortObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
                .mobjCourse = New CourseObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
                ' TestObject receives the top-level Props Group, the one without a Parent
                ' attribute, and Equated is the inverse of NotEquated.
                .mobjTest = New TestObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage,
                    .ResultXML = ResultXml,
                    .Scoring = Scoring,
                    .Equated = Not NotEquated,
                    .TestXML = CType(resultElt.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
                }
                ' The report object shares the same Scoring instance that ScriptVariables exposes.
                .mobjReport = New ReportObject With {.Scoring = Scoring}
                .mobjScoring = Scoring
                .mobjReport.ResultXml = ResultXml
                .mobjReport.TestXml = TestXml
                .mobjEssayReport = New EssayReportObject() With {
                    .ResultID = mlngResultID,
                    .ResultXml = ResultXml,
                    .TestXml = TestXml,
                    .StorageObject = mobjStorage
                }
                .mobjExternalReport = New ExternalReportObject() With {
                    .ResultID = mlngResultID,
                    .ResultXml = ResultXml,
                    .TestXml = TestXml,
                    .StorageObject = mobjStorage
                }
                .mobjSection = New SectionObject() With {
                    .StorageObject = mobjStorage,
                    .Scoring = Scoring,
                    .ResultXML = ResultXml,
                    .SectionXML = resultElt,
                    .ResultID = mlngResultID,
                    .CurrentSection = CurrentPage.SectionName
                }
                ' The dynamic break group is the Props Group whose Name equals the current
                ' element's LDBS attribute; its result element is looked up from it just below.
                .mobjDynamicBreakSection = New DynamicBreakSectionObject() With {
                    .WeakNavigator = New WeakReference(Me),
                    .DynamicBreakTestElement = CType(TestXml.DocumentElement.SelectSingleNode("Props/Group[@Name='" & VELTADORUtility.GetAttributeValue(mobjCurrentXMLElement, "LDBS", "") & "']"), XmlElement)
                }
                .mobjDynamicBreakSection.DynamicBreakResultElement = GetResultElement(.mobjDynamicBreakSection.DynamicBreakTestElement, ResultXml, True)
                .mobjRoot = New RootObject() With {
                    .StorageObject = mobjStorage,
                    .ResultXML = ResultXml
                }
                'scenario wants to load on first page of test - set always to analysis level - this approach may not continue in future as scenarios change
                If Not CurrentPage.IsReview Then
                    ' Outside review, the scenario is the nearest self-or-ancestor test element
                    ' with OT "13"; in review, mobjScenario is left unset.
                    .mobjScenario = New ScenarioObject() With {
                        .ResultXML = ResultXml,
                        .ScenarioXML =
                            VELTADORUtility.GetSelfOrInheritedElement(CurrentPage.XMLTestElement, "OT", "13", True, False)
                    }
                End If
                .mstrHelpContentURID = GetInheritedAttribute(CurrentPage.XMLTestElement, "HelpContentURID")
                .mobjItem = New ItemObject() With {
                    .ResultXml = ResultXml,
                    .TestXml = TestXml
                }
                .mobjEssay = New EssayObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
                .mobjOrderProduct = New OrderProductObject() With {
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
                .mobjCenter = New CenterObject()
                .mobjEvent = New EventObject() With {
                    .ResultXML = ResultXml,
                    .ResultID = mlngResultID,
                    .StorageObject = mobjStorage
                }
            End With

            'Create new ScriptingEngine and pass it a reference to the new ScriptVariables object
            mobjScriptingEngine = New ScriptEngine("vbscript")
            ' Script code reaches the whole graph through the global name "ScriptVariables".
            mobjScriptingEngine.SetGlobalItem("ScriptVariables", mobjScriptVariables)
        End If

        ' Runs on every call, including the Nothing passed by ScriptingObject.
        mobjScriptVariables.resultItemElement = resultItemElement
    End Sub

#End Region

#Region "Set Target Variables"

    ''' <summary>
    ''' Writes TargetNext and TargetPrev on the result root. "itdtop" is used when the neighbour's
    ''' user interface differs. When the frame or passage differs, the value is
    ''' "ElementDisplayFrame" if the current page has a frame URID, otherwise "_self". With the same
    ''' layout the value is "_self" unless the neighbour is a review page and a frame exists;
    ''' adaptive delivery forces TargetNext to "ElementDisplayFrame".
    ''' </summary>
    Private Sub SetTargetVariables()
        Dim strUINext As String = Nothing
        Dim strFrameNext As String = Nothing
        Dim strPassageNext As String = Nothing
        Dim strUIPrev As String = Nothing
        Dim strFramePrev As String = Nothing
        Dim strPassagePrev As String = Nothing
        Dim objResultElement As XmlElement = Nothing
        Dim objCaller As XmlElement = Nothing
        Dim objTargetXML As XmlElement = Nothing
        Dim xmlTargetNext As XmlAttribute = Nothing
        Dim xmlTargetPrevious As XmlAttribute = Nothing
        Dim blnAdaptiveDelivery As Boolean = False
        Dim strAdaptive As String
        Dim lngMaxItems As Integer
        Dim lngNumDel As Integer

        ' Reset before each target decision and again at the end, so no review state carries into
        ' the next decision or call.
        mblnTargetIsReview = False

        objTargetXML = mobjResultXml.DocumentElement

        'Set to the next page
        GetUIProperties(mobjCurrentXMLElement, strUINext, strFrameNext, strPassageNext, mblnIsReview)

        'Get TargetNext
        xmlTargetNext = objTargetXML.GetAttributeNode("TargetNext")
        ' The attribute is created once and then reused; its value is overwritten on every call.
        If xmlTargetNext Is Nothing Then
            xmlTargetNext = mobjResultXml.CreateAttribute("TargetNext")
            objTargetXML.SetAttributeNode(xmlTargetNext)
        End If

        objResultElement = GetResultElement(mobjCurrentXMLElement, ResultXml, True)

        ' Adaptive is inherited from the parent of the current test element.
        strAdaptive = GetInheritedAttribute(GetParentElement(mobjCurrentXMLElement), "Adaptive")
        If (strAdaptive IsNot Nothing) AndAlso strAdaptive.Equals("1") Then
            lngMaxItems = Convert.ToInt32(GetUpdateableTestAttribute(GetParentElement(objResultElement), GetParentElement(mobjCurrentXMLElement), "MaxItems", "0"))
            If lngMaxItems > 0 Then
                lngNumDel = Convert.ToInt32(GetAttributeValue(GetParentElement(objResultElement), "NumDel", "0"))
                ' With MaxItems 10, NumDel 3 and this item's Seq 3, delivery is adaptive; Seq 2
                ' would use the normal neighbour comparison.
                If (lngNumDel < lngMaxItems) AndAlso (lngNumDel = Convert.ToInt32(GetAttributeValue(objResultElement, "Seq", "0"))) Then
                    blnAdaptiveDelivery = True
                End If
            End If
        End If

        If Not blnAdaptiveDelivery Then
            ' In review, the next target is found from the parent of the current result element.
            If Not mblnIsReview Then
                objCaller = MoveNext(objResultElement, False, True, False)
            Else
                objCaller = MoveNext(GetParentElement(objResultElement), False, True, False)
            End If
            ' With no next element and a review-to-caller mode other than None, the caller stands
            ' in as the neighbour.
            If objCaller Is Nothing AndAlso Not mrtcReviewToCaller = EnumReviewToCaller.None Then objCaller = GetCaller()

            If objCaller IsNot Nothing Then
                GetUIProperties(GetTestElement(objCaller, TestXml, True), strUIPrev, strFramePrev, strPassagePrev, mblnTargetIsReview)
            Else
                ' With no neighbour, the strings are empty; because GetUIProperties never leaves
                ' the current UI empty, a current element with no neighbour yields "itdtop".
                strUIPrev = ""
                strFramePrev = ""
                strPassagePrev = ""
            End If
            ' All three comparisons ignore letter case.
            If String.Compare(strUINext, strUIPrev, StringComparison.OrdinalIgnoreCase) <> 0 Then
                xmlTargetNext.Value = "itdtop"
            ElseIf (String.Compare(strFrameNext, strFramePrev, StringComparison.OrdinalIgnoreCase) <> 0) _
            OrElse (String.Compare(strPassageNext, strPassagePrev, StringComparison.OrdinalIgnoreCase) <> 0) Then
                If strFrameNext.Length = 0 Then
                    xmlTargetNext.Value = "_self"
                Else
                    xmlTargetNext.Value = "ElementDisplayFrame"
                End If
            Else
                If (mblnTargetIsReview) AndAlso (strFrameNext.Length <> 0) Then
                    xmlTargetNext.Value = "ElementDisplayFrame"
                Else
                    xmlTargetNext.Value = "_self"
                End If
            End If
        ElseIf blnAdaptiveDelivery OrElse _
            (mobjCurrentXMLElement IsNot Nothing) AndAlso _
            mobjCurrentXMLElement.Name.Equals("Group") AndAlso _
            Not String.IsNullOrEmpty(GetAttributeValue(mobjCurrentXMLElement, "URID", "")) Then
            ' Reached for every adaptive delivery, since all other cases took the first branch.
            xmlTargetNext.Value = "ElementDisplayFrame"
        Else
            xmlTargetNext.Value = "_self"
        End If

        mblnTargetIsReview = False

        'Get Prev Target
        'Set to the previous page
        objCaller = MovePrevious(objResultElement, True, False)
        ' Same caller fallback as for the next target.
        If objCaller Is Nothing AndAlso Not mrtcReviewToCaller = EnumReviewToCaller.None Then objCaller = GetCaller()
        If objCaller IsNot Nothing Then
            GetUIProperties(GetTestElement(objCaller, TestXml, True), strUIPrev, strFramePrev, strPassagePrev, mblnTargetIsReview)
        Else
            strUIPrev = ""
            strFramePrev = ""
            strPassagePrev = ""
        End If
        ' PreviousIsReview is written as "1" or removed, never set to "0".
        If mblnTargetIsReview Then
            SetAttributeValue(objTargetXML, "PreviousIsReview", "1")
        Else
            If objTargetXML.GetAttributeNode("PreviousIsReview") IsNot Nothing Then
                objTargetXML.RemoveAttribute("PreviousIsReview")
            End If
        End If
        xmlTargetPrevious = objTargetXML.GetAttributeNode("TargetPrev")
        If xmlTargetPrevious Is Nothing Then
            xmlTargetPrevious = mobjResultXml.CreateAttribute("TargetPrev")
            objTargetXML.SetAttributeNode(xmlTargetPrevious)
        End If
        ' The previous target uses the same rules, again compared against the current page's
        ' values held in the *Next variables.
        If String.Compare(strUINext, strUIPrev, StringComparison.OrdinalIgnoreCase) <> 0 Then
            xmlTargetPrevious.Value = "itdtop"
        ElseIf (String.Compare(strFrameNext, strFramePrev, StringComparison.OrdinalIgnoreCase) <> 0) _
        OrElse (String.Compare(strPassageNext, strPassagePrev, StringComparison.OrdinalIgnoreCase) <> 0) Then
            If strFrameNext.Length = 0 Then
                xmlTargetPrevious.Value = "_self"
            Else
                xmlTargetPrevious.Value = "ElementDisplayFrame"
            End If
        Else
            If (mblnTargetIsReview) AndAlso (strFrameNext.Length <> 0) Then
                xmlTargetPrevious.Value = "ElementDisplayFrame"
            Else
                xmlTargetPrevious.Value = "_self"
            End If
        End If

        mblnTargetIsReview = False
    End Sub

    ''' <summary>
    ''' Fills in the UI, frame URID and passage URID for an element from inherited attributes, read
    ''' from the parent for Item elements, with backslashes turned into slashes ("A\B" becomes
    ''' "A/B"). A Nothing element leaves the ByRef outputs unchanged.
    ''' </summary>
    Private Sub GetUIProperties(objElement As XmlElement, ByRef strUI As String, ByRef strFrame As String, ByRef strPassage As String, blnIsReview As Boolean)
        'This procedure returns the user interface, passage and item URIDs
        If objElement IsNot Nothing Then
            'Get the user interface value from the User Object
            If objElement.Name.Equals("Item") Then
                strUI = GetInheritedAttribute(GetParentElement(objElement), "UserInterface").Replace("\"c, "/"c)
            Else
                strUI = GetInheritedAttribute(objElement, "UserInterface").Replace("\"c, "/"c)
            End If
            ' An empty UI falls back to the default path, so callers always get a non-empty UI.
            If strUI.Length = 0 Then strUI = "DefaultUserInterface/DefaultUserInterface"

            If Not blnIsReview Then
                If objElement.Name.Equals("Item") Then
                    strFrame = GetInheritedAttribute(GetParentElement(objElement), "URID").Replace("\"c, "/"c)
                Else
                    strFrame = GetInheritedAttribute(objElement, "URID").Replace("\"c, "/"c)
                End If
                If objElement.Name.Equals("Item") Then
                    strPassage = GetInheritedAttribute(GetParentElement(objElement), "PassageURID").Replace("\"c, "/"c)
                Else
                    strPassage = GetInheritedAttribute(objElement, "PassageURID").Replace("\"c, "/"c)
                End If
            Else
                ' Review clears frame and passage, so review pages are told apart only by UI.
                strPassage = ""
                strFrame = ""
            End If
        End If
    End Sub

#End Region

#Region "Additional Actions"

    ''' <summary>
    ''' Loads the cached page at most once per instance and only for a nonzero result id; the flag
    ''' below blocks later loads.
    ''' </summary>
    Private Sub InternalCacheLoad()
        'This procedure load the cache
        'If the global cache has the result the get from there: otherwise load from storage
        'If the result is not cached locally, then it has to be default.htm
        If mlngResultID <> 0 AndAlso Not mblnInternalCacheLoaded Then
            'Always load from storage
            'Check that a stored procedure has not been called
            mstrCachedItem = mobjStorage.GetCachedPage(mlngResultID, mblnItemHtmlUsed)
            ' Nothing from storage becomes "", and the flag is still set, so it is not retried.
            ' Otherwise each %querystringdata% placeholder is replaced with the query string built
            ' by SecureQueryString.BuildQueryStringData, with the tools value passed as
            ' ConfigurableTools And EnabledTools.
            If mstrCachedItem Is Nothing Then
                mstrCachedItem = ""
            Else
                'Update the querystring data in the cached item
                mstrCachedItem = mstrCachedItem.Replace("%querystringdata%", SecureQueryString.BuildQueryStringData(ResultID, ProgramID, Language, ValidationGuid,
                    MediaUrlOverride, TestOptions, FormID, Flags, CustomOptions, ErrorUrl, UIStyle, ContainerVersion, Html5Strict, MetaIE,
                    Scrambled, QueryOptions, UsesAdminPassword, TestOverrides, DeliveryModes, ConfigurableTools And EnabledTools, ExtendableQueryString))
            End If
            mblnInternalCacheLoaded = True
        End If
    End Sub

#End Region

End Class
