' Runs a group's termination script, chooses the next section to deliver for a result group,
' builds a "field != value" query fragment, and sends a group's essay and audio items to storage
' for manual completion. Scripts get the current group through
' Me.ScriptingObject.mobjCurrentGroup, which is set just before each script call. SelectNext reads
' flags on the result group to pick one of four selection paths. Whenever it returns Nothing, it
' marks the group SelectionComplete, so later calls return at once. CompleteManualItems starts the
' recursive BuildItemXmlToComplete walk and passes the collected XML to StorageObject.
#Region " Imports "

Imports System.Text
Imports System.Xml
Imports VELTADOR.Renvivik
Imports VELTADOR.Storage
Imports ITS.Scripting

#End Region

Partial Public Class Navigator

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Terminate group. </summary>
    ''' <param name="objGroup"> The object group. </param>
    ''' <returns>   True if it succeeds, false if it fails. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function TerminateGroup(ByVal objGroup As XmlElement) As Boolean

        ' Key, Name, the script text and its language are all read from the element that the
        ' inherited-attribute lookup finds for TerminationScript, starting from the group's test
        ' element, and not from objGroup itself.
        Dim objTest As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(VELTADORUtility.GetTestElement(objGroup, Me.TestXml, True), "TerminationScript")
        ' The script reaches this wrapper of the result group through
        ' ScriptingObject.mobjCurrentGroup. It has no test element (Nothing is passed as the first
        ' argument).
        Dim objGroupDO As New DeliveryObject(Nothing, objGroup, Me.ResultXml, Me.TestXml, Me.TestOptions, Me.TestOverrides, Me.FormID, Me.EventID)
        Dim blnReturn As Boolean = False
        Dim strScript As String = VELTADORUtility.GetAttributeValue(objTest, "TerminationScript", "")
        ' When no language is given, JavaScript is used. The name is lower-cased before it is
        ' handed to ScriptEngine.
        Dim strLanguage As String = VELTADORUtility.GetAttributeValue(objTest, "TerminationScriptLanguage", "JavaScript")
        Dim objEngine As ScriptEngine = Nothing

        Try
            ' The table is created on first use and kept on the Navigator, so it remembers which
            ' termination scripts have run across every group this instance terminates.
            If mcolTerminationScriptsCalled Is Nothing Then
                mcolTerminationScriptsCalled = New Hashtable
            End If

            ' Each Key runs its termination script at most once per Navigator. A repeat call
            ' returns False without running the script. Elements with no Key all share the
            ' empty-string entry, so only the first of them runs.
            If Not mcolTerminationScriptsCalled.ContainsKey(VELTADORUtility.GetAttributeValue(objTest, "Key", "")) Then
                ' The Key is recorded before the script runs, so a script that throws still counts
                ' as called.
                mcolTerminationScriptsCalled.Add(VELTADORUtility.GetAttributeValue(objTest, "Key", ""), VELTADORUtility.GetAttributeValue(objTest, "Name", ""))
                Me.ScriptingObject.mobjCurrentGroup = objGroupDO
                objEngine = New ScriptEngine(strLanguage.ToLowerInvariant())
                objEngine.SetGlobalItem("ScriptVariables", Me.ScriptingObject)
                ' The script must define terminateGroup, which is called with one empty-string
                ' argument. DirectCast needs a Boolean back; any other return type raises an
                ' InvalidCastException, which the generic handler rethrows.
                blnReturn = DirectCast(objEngine.Parse(strScript).CallMethod("terminateGroup", New Object() {""}), Boolean)
                If blnReturn Then
                    ' A True result writes Del=65535 through SetCascadingAttribute onto the result
                    ' element that matches objTest.
                    VELTADORUtility.SetCascadingAttribute(VELTADORUtility.GetResultElement(objTest, Me.ResultXml, True), "Del", Convert.ToString(65535))
                End If

                ' The current group is cleared only when the script returns normally; the
                ' exception paths do not reach this line.
                Me.ScriptingObject.mobjCurrentGroup = Nothing
            End If

            Return blnReturn

        Catch objExp As ScriptException
            ' The ScriptException's number, source, description, line, column and text are put
            ' into a tab-indented message. The original exception is kept as InnerException.
            Dim objException As New Text.StringBuilder
            objException.Append("TerminateGroup Script Error")
            objException.Append(Utility.NewLine)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Number: ")
            objException.Append(objExp.Number)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Source: ")
            objException.Append(objExp.Source)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Description: ")
            objException.Append(objExp.Description)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Line: ")
            objException.Append(objExp.Line)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Column: ")
            objException.Append(objExp.Column)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Text: ")
            objException.Append(objExp.Text)
            objException.Append(Utility.NewLine)

            Throw New Exception(objException.ToString(), objExp)

        Catch ex As Exception
            ' Any other exception is rethrown with a bare Throw, which keeps the original stack
            ' trace.
            Throw

        Finally
            ' Runs on every path. When the Key was already recorded, the engine was never created
            ' and is still Nothing.
            If Not objEngine Is Nothing Then
                objEngine.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Build a query that will exclude any records with a specified value
    ''' </summary>
    Private Function BuildExclusionQuery(ByVal strField As String, ByVal strList As String, _
        ByVal blnValuesAreStrings As Boolean) As String

        ' The list is split on commas without trimming. For strField "ID", list "1,2" and
        ' blnValuesAreStrings False the result is " and (ID!=1 and ID!=2)". With True it is " and
        ' (ID!='1' and ID!='2')".
        Dim strValues() As String = strList.Split(",".ToCharArray)
        ' An empty list splits into one empty element, so this check returns String.Empty. The
        ' same happens for any list whose first entry is empty, such as ",5".
        If strValues.Length > 0 AndAlso strValues(0).Length > 0 Then
            Dim strBuilder As New System.Text.StringBuilder
            For Each strValue As String In strValues
                If strBuilder.Length > 0 Then
                    strBuilder.Append(" and ")
                End If
                strBuilder.Append(strField)
                strBuilder.Append("!=")
                If blnValuesAreStrings Then strBuilder.Append("'")
                strBuilder.Append(strValue)
                If blnValuesAreStrings Then strBuilder.Append("'")
            Next

            ' The leading " and (" lets callers append the fragment straight onto an existing
            ' condition.
            strBuilder.Insert(0, " and (")
            strBuilder.Append(")")

            Return strBuilder.ToString

        Else
            Return String.Empty
        End If
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>   Selects the next. </summary>
    ''' <param name="resultGroup">  Group for which to select the next section. </param>
    ''' <returns>   The newly inserted section. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function SelectNext(ByVal resultGroup As XmlElement) As XmlElement

        Dim objNewSectionResult As XmlElement = Nothing

        ' A group already marked SelectionComplete=1, or flagged ronly, returns Nothing without
        ' changing anything. The ronly value must be text that Convert.ToBoolean accepts, such as
        ' "True" or "False".
        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "SelectionComplete", "0")) = 1 OrElse _
            Convert.ToBoolean(VELTADORUtility.GetAttributeValue(resultGroup, "ronly", "False")) Then
            Return Nothing
        End If

        ' The paths are tried in this order: RI (redeliver incorrect items), then DTS, then
        ' standard script or branch selection when IRT is not 1, and otherwise adaptive selection.
        Dim blnRedeliveryIncorrectCandidateInitiated As Boolean = _
            (Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "RI", "0")) = 1)

        Dim blnIncorrectRedelivery As Boolean = (Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "IRT", "0")) = 1)

        Dim blnDeliverToScore As Boolean = (Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "DTS", "0")) = 1)

        Dim engine As ScriptEngine = Nothing
        Try
            If blnRedeliveryIncorrectCandidateInitiated Then
                ' Get the current group element from the test xml in order to get the xml for
                ' the next set to deliver.
                Dim objGroup As XmlElement = VELTADORUtility.GetTestElement(resultGroup, Me.TestXml, True)
                Dim intRedeliveryIncorrectCount As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "NumDel", "0"))
                ' Get all delivered items with an incorrect result.
                Dim strGroupKey As String = VELTADORUtility.GetAttributeValue(resultGroup, "Key", "")
                ' The query covers every Item under Props in the whole result document that has
                ' OT=4 and a Correct that is missing or 0, not just the items of this group.
                Dim objIncItems As XmlNodeList = Me.ResultXml.DocumentElement.SelectNodes( _
                            "Props/Item[@OT=4 and (not(@Correct) or @Correct=0)]")

                ' Add all incorrect items to a temporary document so that the list of items can be
                ' passed to the test set.
                Dim objDoc As New XmlDocument
                ' The IncorrectRedeliver="1" root and its Item children, each holding Key and
                ' Name, are handed to the parent's addNext as the list of items it may select
                ' from.
                objDoc.LoadXml("<Items IncorrectRedeliver=""1"" />")
                For Each objItem As XmlElement In objIncItems
                    Dim strKey As String = VELTADORUtility.GetAttributeValue(objItem, "Key", "")
                    Dim strName As String = VELTADORUtility.GetAttributeValue(VELTADORUtility.GetTestElement(objItem, Me.TestXml, True), "Name", "")
                    ' Items whose result Key or test Name is empty are left out of the list.
                    If Not String.IsNullOrEmpty(strKey) AndAlso _
                        Not String.IsNullOrEmpty(strName) Then
                        Dim objNewItem As XmlElement = objDoc.CreateElement(objItem.Name)
                        VELTADORUtility.SetAttributeValue(objNewItem, "Key", strKey)
                        VELTADORUtility.SetAttributeValue(objNewItem, "Name", strName)
                        objDoc.DocumentElement.AppendChild(objNewItem)
                    End If
                Next

                ' This object carries both the test and result group elements. The selection
                ' itself is done by its Parent. When there is no parent, nothing is added, and the
                ' group is marked SelectionComplete further down.
                Dim objDO As New DeliveryObject(objGroup, resultGroup, Me.ResultXml, Me.TestXml, Me.TestOptions, Me.TestOverrides, Me.FormID, Me.EventID)
                Dim objDOParent As DeliveryObject = objDO.Parent

                If objDOParent IsNot Nothing Then
                    'call AddNext on the group object to get all items and pass the document of
                    ' incorrect items so that those items may be selected from the test set.
                    objNewSectionResult = objDOParent.addNext(objDO, objDoc)
                    'Get redelivery section and the original groups from the result xml.
                    Dim xmlGroupLevel As XmlElement = CType(Me.ResultXml.DocumentElement.SelectSingleNode(String.Format( _
                                    "Props/Group[@Key='{0}' and @RI]", strGroupKey)), XmlElement)

                    ' The result document is expected to hold two Group elements with this Key:
                    ' the redelivery one, which has RI, and the original, which does not. Both are
                    ' used below without a null check.
                    Dim xmlOriginalGroup As XmlElement = CType(Me.ResultXml.DocumentElement.SelectSingleNode(String.Format( _
                                    "Props/Group[@Key='{0}' and not(@RI)]", strGroupKey)), XmlElement)
                    'Get the attributes for the original group element and add those
                    'attributes to the redelivery element to keep the original group attributes
                    'in the new redelivery section
                    xmlGroupLevel.Attributes.RemoveAll()
                    ' The redelivery group is given exactly the original's attributes. Because the
                    ' original was selected with not(@RI), the RI attribute is dropped, so the
                    ' next call no longer takes this path.
                    For Each objAtt As XmlAttribute In xmlOriginalGroup.Attributes
                        VELTADORUtility.SetAttributeValue(xmlGroupLevel, objAtt.Name, objAtt.Value)
                    Next
                    'Remove the original group element from result xml
                    xmlOriginalGroup.ParentNode.RemoveChild(xmlOriginalGroup)
                    ' The group element replaces whatever addNext returned as the new section
                    ' result.
                    objNewSectionResult = xmlGroupLevel
                    'Remove all the items delivered on the original group from result xml.
                    Dim objIItems As Collection = VELTADORUtility.GetAllScorableChildren(resultGroup)
                    For Each objItem As XmlElement In objIItems
                        Dim strParentKey As String = VELTADORUtility.GetAttributeValue(objItem, "Parent", "")
                        Dim strName As String = VELTADORUtility.GetAttributeValue(VELTADORUtility.GetTestElement(objItem, Me.TestXml, True), "Name", "")
                        ' SelectSingleNode takes the first test Item with a matching Name and a
                        ' Parent not equal to strParentKey. The result element of that Item is
                        ' then looked up in ResultXml.
                        Dim xmlCopy As XmlElement = VELTADORUtility.GetResultElement( _
                                CType(Me.TestXml.DocumentElement.SelectSingleNode(String.Format( _
                                "Props/Item[@Name = '{0}' and @Parent != '{1}']", strName, strParentKey)), XmlElement), Me.ResultXml, True)
                        If Not xmlCopy Is Nothing Then
                            For Each objAtt As XmlAttribute In xmlCopy.Attributes
                                Dim strName1 As String = objAtt.Name
                                Select Case strName1
                                    ' OT, Svy, Tut and Correct are not copied. Every other
                                    ' attribute is copied with an "old" prefix; for example,
                                    ' Time="30" becomes oldTime="30" on objItem.
                                    Case "OT", "Svy", "Tut", "Correct"
                                    Case Else
                                        VELTADORUtility.SetAttributeValue(objItem, "old" + objAtt.Name, objAtt.Value)
                                End Select
                            Next
                            ' Removing the copied element leaves only the redelivered instance of
                            ' the item in the result document.
                            xmlCopy.ParentNode.RemoveChild(xmlCopy)
                        End If
                    Next
                End If
            ElseIf blnDeliverToScore Then
                'DTS Sections Processing
                Dim objGroup As XmlElement = VELTADORUtility.GetTestElement(resultGroup, Me.TestXml, True)

                ' DTS selection runs only while NumDel is 0. Once items have been delivered, the
                ' path selects nothing and the group is then marked SelectionComplete.
                If Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultGroup, "NumDel", "0")) = 0 Then
                    Dim selectionNode As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(objGroup, "SelectionScript")
                    Dim strScript As String = String.Empty
                    Dim strLanguage As String = String.Empty

                    ' When no element carries SelectionScript, the script stays empty and both
                    ' optional hooks are skipped.
                    If selectionNode IsNot Nothing Then
                        strScript = VELTADORUtility.GetAttributeValue(selectionNode, "SelectionScript", "")
                        strLanguage = VELTADORUtility.GetAttributeValue(selectionNode, "SelectionScriptLanguage", "JavaScript")
                    End If

                    Dim objGroupDO As DeliveryObject

                    ' The hooks are optional. Their presence is found by an ordinal,
                    ' case-sensitive search for the function name anywhere in the script text.
                    If Not String.IsNullOrEmpty(strScript) AndAlso _
                        strScript.IndexOf("beforeDynamicSelection", StringComparison.Ordinal) <> -1 Then
                        'Generate a group delivery object for this group
                        objGroupDO = New DeliveryObject(Nothing, resultGroup, Me.ResultXml, Me.TestXml, Me.TestOptions, Me.TestOverrides, Me.FormID, Me.EventID)
                        Me.ScriptingObject.mobjCurrentGroup = objGroupDO

                        engine = New ScriptEngine(strLanguage.ToLowerInvariant())
                        engine.SetGlobalItem("ScriptVariables", Me.ScriptingObject)

                        engine.Parse(strScript).CallMethod("beforeDynamicSelection", New Object() {""})
                    End If

                    ' Sets performs the actual DTS selection using this Navigator's program, form,
                    ' storage, options, candidate and event context.
                    Dim objSets As New Sets(Me.ProgramID, Me.TestName, Me.FormID, Me.StorageObject.IgnoreCache, Me.Language, _
                                    Me.TimeFactor, Me.StorageObject, Me.TestOptions, Me.CandidateID, Me.TestOverrides, Me.EventID, Me.DefinitionXmlVersion)
                    objNewSectionResult = objSets.SelectNext(objGroup, resultGroup, Scoring, mlngResultID)

                    ' This group has been dynamically updated to get a new section of items.
                    If objNewSectionResult IsNot Nothing Then
                        ' This marks the test XML as changed because the group gained a section.
                        Me.UpdateDynamicTestXml = True

                        If Not String.IsNullOrEmpty(strScript) AndAlso _
                            strScript.IndexOf("afterDynamicSelection", StringComparison.Ordinal) <> -1 Then
                            'Generate a group delivery object for this group
                            objGroupDO = New DeliveryObject(Nothing, resultGroup, Me.ResultXml, Me.TestXml, Me.TestOptions, Me.TestOverrides, Me.FormID, Me.EventID)
                            Me.ScriptingObject.mobjCurrentGroup = objGroupDO
                            ' When beforeDynamicSelection already ran, the same engine is reused;
                            ' otherwise one is created here. The script is parsed again in either
                            ' case.
                            If engine Is Nothing Then
                                engine = New ScriptEngine(strLanguage.ToLowerInvariant())
                                engine.SetGlobalItem("ScriptVariables", Me.ScriptingObject)
                            End If
                            engine.Parse(strScript).CallMethod("afterDynamicSelection", New Object() {""})
                        End If
                    End If
                End If

            ElseIf Not blnIncorrectRedelivery Then
                'standard selection processing
                Dim objGroupDO As New DeliveryObject(Nothing, resultGroup, Me.ResultXml, Me.TestXml, Me.TestOptions, Me.TestOverrides, Me.FormID, Me.EventID)
                Dim objNext As DeliveryObject = Nothing

                Dim objGroup As XmlElement = VELTADORUtility.GetTestElement(resultGroup, Me.TestXml, True)
                ' For a Branch selector, the answer to BranchItem is used as an index into
                ' Available, from 1 to Count. For example, an answer of "2" with three sections
                ' available adds Available(2). A non-numeric, zero or out-of-range answer adds
                ' nothing.
                If VELTADORUtility.GetAttributeValue(objGroup, "Selector", "").Equals("Branch", StringComparison.Ordinal) Then
                    ' BIS=1 records that the branch was taken. Later calls skip the branch, select
                    ' nothing, and so complete the group.
                    If Not VELTADORUtility.GetAttributeValue(resultGroup, "BIS", "0").Equals("1", StringComparison.Ordinal) Then
                        Dim strBranchID As String = VELTADORUtility.GetAttributeValue(objGroup, "BranchItem", "")
                        Dim objBranchItem As New ItemObject
                        Dim intValue As Integer = 0

                        objBranchItem.ResultXml = Me.ResultXml
                        objBranchItem.TestXml = Me.TestXml
                        objBranchItem.ItemID = strBranchID

                        ' Set the return value for the population domain that is used to determine
                        ' which section should be selected.
                        If (Integer.TryParse(objBranchItem.Answer, intValue)) AndAlso (intValue > 0 AndAlso intValue <= objGroupDO.Available.Count) Then
                            'Get the section for the selected response.
                            objNewSectionResult = objGroupDO.addNext(CType(objGroupDO.Available(intValue), DeliveryObject), Nothing)
                            ' BIS is set only after a section was added. An unusable answer leaves
                            ' BIS unset.
                            VELTADORUtility.SetAttributeValue(resultGroup, "BIS", "1")
                        End If
                    End If
                Else

                    Dim selectionNode As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(objGroup, "SelectionScript")
                    Dim strScript As String = String.Empty
                    Dim strLanguage As String = String.Empty

                    strScript = VELTADORUtility.GetAttributeValue(selectionNode, "SelectionScript", "")
                    strLanguage = VELTADORUtility.GetAttributeValue(selectionNode, "SelectionScriptLanguage", "JavaScript")

                    Me.ScriptingObject.mobjCurrentGroup = objGroupDO
                    engine = New ScriptEngine(strLanguage.ToLowerInvariant())
                    engine.SetGlobalItem("ScriptVariables", Me.ScriptingObject)

                    ' The script's selectNext must return a DeliveryObject, or null or DBNull to
                    ' mean nothing is chosen. Any other type makes the CType below throw.
                    Dim ret As Object = engine.Parse(strScript).CallMethod("selectNext", New Object() {""})

                    If ret IsNot Nothing AndAlso Not ret Is DBNull.Value Then
                        objNext = CType(ret, DeliveryObject)
                    End If

                    If Not objNext Is Nothing Then
                        'Get the section for the selected response.
                        objNewSectionResult = objGroupDO.addNext(objNext, Nothing)
                    End If
                    ' The current group is cleared only on this standard script path; the DTS
                    ' hooks leave it set.
                    Me.ScriptingObject.mobjCurrentGroup = Nothing
                End If
            Else
                Dim objGroup As XmlElement = VELTADORUtility.GetTestElement(resultGroup, Me.TestXml, True)
                Dim strSelectionType As String = VELTADORUtility.GetAttributeValue(objGroup, "SelectionType", "")

                Dim blnHasPassage As Boolean = (VELTADORUtility.GetAttributeValue(resultGroup, "Passage", "0").Equals("1", StringComparison.Ordinal))
                ' The text-to-speech setting is passed to AdaptiveRenvivik as a Long, 0 or 1.
                Dim blnTTS As Long = 0
                ' A group with Passage=1, or with SelectionType Renvivik in any case, goes to
                ' AdaptiveRenvivik. For a passage, AdaptiveSectionID is read from the parent
                ' element instead.
                If Not blnHasPassage AndAlso Not strSelectionType.Equals("Renvivik", StringComparison.OrdinalIgnoreCase) Then
                    If Me.EnableTextToSpeech Then blnTTS = 1
                    Dim objAdaptive As New AdaptiveRenvivik(Me.ProgramID, Me.TestName, Me.FormID, _
                                        Me.StorageObject, Me.StorageObject.IgnoreCache, Me.Language, blnTTS, _
                                        Convert.ToInt64(VELTADORUtility.GetAttributeValue(objGroup, "AdaptiveSectionID", "0")))
                    ' UpdateDynamicTestXml is passed in to the selector. On success it is also set
                    ' to True, which the branch below does not do.
                    objNewSectionResult = objAdaptive.SelectNext(objGroup, resultGroup, mlngResultID, Me.Scoring, Me.UpdateDynamicTestXml)
                    If Not objNewSectionResult Is Nothing Then
                        mblnIsNewAdaptiveSelection = True
                        Me.UpdateDynamicTestXml = True
                    End If
                Else
                    If Me.EnableTextToSpeech Then blnTTS = 1
                    Dim intAdaptiveSectionID As Long = 0
                    If Not blnHasPassage Then
                        intAdaptiveSectionID = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objGroup, "AdaptiveSectionID", "0"))
                    Else
                        ' The section ID is read from the parent element of the passage group.
                        intAdaptiveSectionID = Convert.ToInt64(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetParentElement(objGroup), "AdaptiveSectionID", "0"))
                    End If

                    Dim objRenvivik As New AdaptiveRenvivik(Me.ProgramID, Me.TestName, Me.FormID, _
                        Me.StorageObject, Me.StorageObject.IgnoreCache, Me.Language, blnTTS, intAdaptiveSectionID)

                    objNewSectionResult = objRenvivik.SelectNext(objGroup, resultGroup, mlngResultID, Me.Scoring, Me.UpdateDynamicTestXml)
                    ' This branch sets only mblnIsNewAdaptiveSelection and leaves
                    ' UpdateDynamicTestXml as it was.
                    If Not objNewSectionResult Is Nothing Then mblnIsNewAdaptiveSelection = True
                End If
            End If

            ' Every path ends here. Any section found is recorded for use after persistence.
            ' Nothing marks the group SelectionComplete, so the next call returns at the first
            ' check.
            If objNewSectionResult IsNot Nothing Then
                'Need this information after any change has been persisted to the database.
                mblnNewAdaptiveSelection = True
                mxmlNewAdaptiveSelection = objNewSectionResult
            Else
                VELTADORUtility.SetAttributeValue(resultGroup, "SelectionComplete", "1")
            End If

            ' ReleaseScriptControl is called only on success. The engine is disposed in Finally on
            ' every path.
            ReleaseScriptControl()
            Return objNewSectionResult

        Catch objExp As ScriptException
            Dim objException As New Text.StringBuilder
            objException.Append("SelectNext Script Error")
            objException.Append(Utility.NewLine)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Number: ")
            objException.Append(objExp.Number)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Source: ")
            objException.Append(objExp.Source)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Description: ")
            objException.Append(objExp.Description)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Line: ")
            objException.Append(objExp.Line)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Column: ")
            objException.Append(objExp.Column)
            objException.Append(Utility.NewLine)
            objException.Append(Utility.TabChar)
            objException.Append("Text: ")
            objException.Append(objExp.Text)
            objException.Append(Utility.NewLine)

            ' Script errors from any of the selection hooks are wrapped the same way as in
            ' TerminateGroup, with the original kept as InnerException.
            Throw New Exception(objException.ToString(), objExp)

        Catch ex As Exception
            Throw

        Finally
            If Not engine Is Nothing Then
                engine.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Appends one Item element for each essay or audio result item whose Parent is this group's
    ''' Key, then recurses into the child groups. The queries start from the owner document's Result
    ''' root.
    ''' </summary>
    Private Sub BuildItemXmlToComplete(ByVal objParent As XmlElement, ByVal strItemXml As StringBuilder)

        Dim objResult As XmlElement
        Dim objTest As XmlElement
        Dim objChild As XmlElement

        Dim strKey As String = VELTADORUtility.GetAttributeValue(objParent, "Key", "")
        Dim objTempNodes As XmlNodeList = objParent.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & strKey & "' and (@Essay=1 or @Audio=1)]")
        For Each objResult In objTempNodes

            ' Only Name is wrapped in CDATA. The other values are written as plain text, and each
            ' defaults to "0" when the attribute is missing.
            strItemXml.Append("<Item>")
            strItemXml.Append("<ResultID>")
            strItemXml.Append(Me.ResultID)
            strItemXml.Append("</ResultID>")
            strItemXml.Append("<Name><![CDATA[")
            objTest = VELTADORUtility.GetTestElement(objResult, Me.TestXml, True)
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objTest, "Name", ""))
            strItemXml.Append("]]></Name>")
            strItemXml.Append("<NumExits>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "NumExits", "0"))
            strItemXml.Append("</NumExits>")
            strItemXml.Append("<NumRestarts>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "NumRestarts", "0"))
            strItemXml.Append("</NumRestarts>")
            strItemXml.Append("<NumVisits>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "Visits", "0"))
            strItemXml.Append("</NumVisits>")
            strItemXml.Append("<SeqSectionDef>")
            ' Definition sequences come from the test element (ISSeq, InitSeq). Delivered
            ' sequences and counters come from the result element.
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objTest, "ISSeq", "0"))
            strItemXml.Append("</SeqSectionDef>")
            strItemXml.Append("<SeqSectionDelivered>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "SSeq", "0"))
            strItemXml.Append("</SeqSectionDelivered>")
            strItemXml.Append("<SeqTestDef>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objTest, "InitSeq", "0"))
            strItemXml.Append("</SeqTestDef>")
            strItemXml.Append("<SeqTestDelivered>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "TSeq", "0"))
            strItemXml.Append("</SeqTestDelivered>")
            strItemXml.Append("<TimeSpent>")
            strItemXml.Append(VELTADORUtility.GetAttributeValue(objResult, "Time", "0"))
            strItemXml.Append("</TimeSpent>")
            strItemXml.Append("</Item>")
        Next

        ' Recursively loop through the sub-groups
        For Each objChild In objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")
            ' The walk is depth-first: a group's own items come before the items of its subgroups,
            ' in document order.
            BuildItemXmlToComplete(objChild, strItemXml)
        Next
    End Sub

    ''' <summary>
    ''' Wraps the collected items in an Items root and sends them to storage with this ResultID. A
    ''' group with no essay or audio items still sends an empty Items element.
    ''' </summary>
    Private Sub CompleteManualItems(ByVal objGroup As XmlElement)
        Dim strItemXml As StringBuilder = New StringBuilder("<Items>")
        Me.BuildItemXmlToComplete(objGroup, strItemXml)

        strItemXml.Append("</Items>")
        Me.StorageObject.CompleteManualItems(Me.ResultID, strItemXml.ToString())

    End Sub

End Class
