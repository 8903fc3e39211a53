' Builds the adaptive part of a test at run time and filters conditional markup out of HTML pages.
' AddRenvivikAdaptive is the entry point for adaptive content. It has AddToDynamicTestXml merge a
' scored section's properties into the test XML and the section's reporting groups into the
' scoring Report, then writes a result entry for the added group or item into the result XML. The
' scored section is built once from storage data into a temporary document and kept in the web
' cache, so later calls with the same program, form, section, language and key reuse it.
' FixExternalUrid normalizes resource identifiers. ParseConditionalHtmlPresentationTags removes
' conditional tags from a page and drops the content of any tag whose condition fails for the
' current device, style, options or tools.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Caching
Imports System.Xml
Imports System.Xml.XPath

Partial Friend Module Utility
#Region "Testxml Methods"
#Region "Adaptive Functions"
    ''' <summary>
    ''' Merges one adaptive scored section into the test XML. On a cache miss it builds the section
    ''' from storage into a temporary document and caches the result; in both cases it then copies
    ''' the section's Props children into testXml and passes its reporting groups to scoring.
    ''' keyToAdd is parsed as a group id when isGroup is True and as an item id otherwise, so it
    ''' must be numeric or Convert.ToInt64 throws.
    ''' </summary>
    Private Sub AddToDynamicTestXml(ByVal storageObject As Storage.IStorage, ByVal testXml As XmlDocument, ByVal parentGroup As XmlElement, ByVal keyToAdd As String, ByVal itemKeyToAddToPassage As String, ByVal isGroup As Boolean, ByVal formId As Int64, ByVal adaptiveSectionIdString As String, ByVal language As String, forceToPretest As Boolean, ByVal scoring As Report)
        ' If the Section has a collection of sequential Individual items we'll build the FrameURIDs we find 
        ' into the testXML so we can cache it if we know it won't change.
        ' This change means the same section can contain both scorable and unscored items.  In other words
        ' a section can contain both scorable and unscored items.
        Dim webCache As Cache = Nothing
        ' parentGroupKey replaces the section's root key as Parent on the imported props further
        ' down. scoredSectionName goes into the cache key and names the form when it is imported
        ' into scoring.
        Dim parentGroupKey As String = Storage.VELTADORUtility.GetAttributeValue(parentGroup, "Key", "")
        Dim scoredSectionName As String = Storage.VELTADORUtility.GetAttributeValue(parentGroup, "Name", "")
        ' A missing AP attribute counts as True. The comparison is case-sensitive, so only the
        ' exact text True counts. Any other value gives the wrapper group AllowPrevious 0 and is
        ' passed on as False to BuildGroupItems.
        Dim isAP As Boolean = Storage.VELTADORUtility.GetAttributeValue(parentGroup, "AP", "True").Equals("True")
        Dim adaptiveSectionId As Int64 = 0
        Dim groupId As Int64 = 0
        Dim itemId As Int64 = 0
        Dim scoredSectionXml As XmlElement = Nothing
        Dim scoredSectionXmlDocument As XmlDocument = Nothing
        Dim resourceLocationList As List(Of String) = Nothing

        ' A Nothing passage key becomes an empty string, so the cache key always has the same
        ' layout. Every input that changes the built section is part of the key, and the whole key
        ' is upper-cased. Example: form 12, section Math, language ENU, keyToAdd 345, no passage
        ' item, isGroup False and forceToPretest False end the key with
        ' |12|MATH|ADAPTIVEITEMXML|ENU|345::FALSE:FALSE after the program id.
        Dim itemKeyToAddToPassage_NotNothing As String
        If itemKeyToAddToPassage Is Nothing Then
            itemKeyToAddToPassage_NotNothing = String.Empty
        Else
            itemKeyToAddToPassage_NotNothing = itemKeyToAddToPassage
        End If

        'get the cacheKey
        Dim cacheKey As String = $"{storageObject.ProgramID}|{formId}|{scoredSectionName}|{"ADAPTIVEITEMXML"}|{language}|{keyToAdd}:{itemKeyToAddToPassage_NotNothing}:{isGroup}:{forceToPretest}".ToUpperInvariant()
        ' When no cache is returned, scoredSectionXmlDocument stays Nothing, so the section is
        ' rebuilt on every call. resourceLocationList also stays Nothing, so no file dependencies
        ' are collected.
        webCache = Storage.VELTADORUtility.GetCache(False)
        If webCache IsNot Nothing Then
            ' A missing or expired entry reads back as Nothing, which sends control into the build
            ' branch below.
            scoredSectionXmlDocument = CType(webCache(cacheKey), XmlDocument)
            resourceLocationList = New List(Of String)
        End If

        ' Set the ids so we can see if they are related to the scored section:
        If Not String.IsNullOrEmpty(adaptiveSectionIdString) Then
            ' An empty or missing section id leaves adaptiveSectionId at 0 for the storage query.
            adaptiveSectionId = Convert.ToInt64(adaptiveSectionIdString)
        End If
        If isGroup Then
            groupId = Convert.ToInt64(keyToAdd)
            ' In group mode the passage item key is optional. When IsStringNumeric rejects it,
            ' itemId stays 0.
            If IsStringNumeric(itemKeyToAddToPassage, Nothing) Then
                itemId = Convert.ToInt64(itemKeyToAddToPassage)
            End If
        Else
            itemId = Convert.ToInt64(keyToAdd)
        End If

        ' This caching code is modified to cache the entire scoring section.
        ' We check it for items and then append the item properties or create a new Group or Item.
        ' The Scoring section contains Group, Subgroup, Item, Condition objects.
        ' The Test section contains Group subgroup and item and their Properties (as XmlElements of the same name without attributes).
        ' The Report section contains Reporting Groups. Group information determine which reporting groups apply to the current form.
        If scoredSectionXmlDocument Is Nothing Then ' Nothing is cached, get info from storageObject.
            ' We first build the new BuildGroupItem into temp XmlDocument and Xmlelement.
            Dim tempXmlDocument As New XmlDocument()
            ' The build starts from the BlankTest resource. Its Test/Group element is the
            ' insertion point handed to BuildGroupItems, and its Report element, if present,
            ' receives the reporting groups.
            tempXmlDocument.LoadXml(Storage.Resources.GetResource("BlankTest"))
            scoredSectionXml = CType(tempXmlDocument.DocumentElement.SelectSingleNode("Test/Group"), XmlElement)

            ' If the banked item count is one, we need to create a group and pass the parent groups randomized and grouped info to the child group
            Dim selectedData = storageObject.GetAdaptiveSelectedData(formId, adaptiveSectionId, language, groupId, itemId)

            ' Exactly one row in the first table means a single banked group. A wrapper Group is
            ' made from that row and scoredSectionXml is moved onto it, so BuildGroupItems nests
            ' the content inside the wrapper rather than directly under Test/Group. Zero or
            ' several rows create no wrapper.
            If selectedData.Tables(0).Rows.Count = 1 Then
                Dim groupElement = tempXmlDocument.CreateElement("Group")
                ' Adds Properties to this element
                Dim groupRow = selectedData.Tables(0).Rows(0)
                Dim propertiesElement = tempXmlDocument.CreateElement("Properties")
                groupElement.AppendChild(propertiesElement)
                Storage.VELTADORUtility.SetAttributeValue(groupElement, "Key", Convert.ToString(groupRow("Key")))
                Storage.VELTADORUtility.SetAttributeValue(groupElement, "Name", Convert.ToString(groupRow("Name")))
                ' ObjectType, ScorerProgID and ScalingOption are fixed values for every wrapper;
                ' only Key, Name and GroupedFor come from the row.
                Storage.VELTADORUtility.SetPropertyValue(groupElement, "ObjectType", "13")
                Storage.VELTADORUtility.SetPropertyValue(groupElement, "ScorerProgID", "1")
                Storage.VELTADORUtility.SetPropertyValue(groupElement, "ScalingOption", "0")
                Storage.VELTADORUtility.SetPropertyValue(groupElement, "GroupedFor", Convert.ToString(groupRow("GroupedFor")))
                If Not (isAP) Then
                    Storage.VELTADORUtility.SetPropertyValue(groupElement, "AllowPrevious", "0")
                End If

                ' Is this banked item count 1 section to be delivered randomly.
                If Convert.ToBoolean(groupRow("Randomized")) Then
                    ' Selector is written only for randomized rows, so a non-randomized wrapper
                    ' carries no Selector property at all.
                    Storage.VELTADORUtility.SetPropertyValue(groupElement, "Selector", "Random")
                End If

                'frame URID
                If Not groupRow.IsNull("FrameURID") Then
                    Dim frameUrid = Convert.ToString(groupRow("FrameURID"))
                    Storage.VELTADORUtility.SetPropertyValue(groupElement, "URID", frameUrid)

                    ' Frame and passage file locations are collected only when caching is on,
                    ' because only then does the list exist; it later becomes the cache entry's
                    ' file dependency.
                    If resourceLocationList IsNot Nothing Then
                        resourceLocationList.Add(storageObject.GetResourceLocationFromURID(frameUrid))
                    End If
                End If

                'passage URID
                If Not groupRow.IsNull("PassageURID") Then
                    Dim passageUrid = Convert.ToString(groupRow("PassageURID"))
                    Storage.VELTADORUtility.SetPropertyValue(groupElement, "PassageURID", passageUrid)

                    If resourceLocationList IsNot Nothing Then
                        resourceLocationList.Add(storageObject.GetResourceLocationFromURID(passageUrid))
                    End If
                End If

                'setid
                Dim setId = Convert.ToInt64(groupRow("SetID"))

                'pretest
                Dim pretest = Convert.ToBoolean(groupRow("Pretest"))

                ' AppendChild returns the appended node, so scoredSectionXml now points at the
                ' wrapper group.
                scoredSectionXml = CType(scoredSectionXml.AppendChild(groupElement), XmlElement)
            End If

            ' BuildGroupItems fills in the section's content from selectedData under
            ' scoredSectionXml. It receives the pretest and AP flags and the dependency list,
            ' which is Nothing when caching is off.
            BuildGroupItems(selectedData, tempXmlDocument, storageObject, language, scoredSectionXml, forceToPretest, isAP, resourceLocationList)

            ' Create the <Report> elements from the tempXmlDocument result.
            If selectedData.Tables(2).Rows.Count > 0 Then
                ' we need to create the report element first
                Dim reporting = CType(tempXmlDocument.DocumentElement.SelectSingleNode("Report"), XmlElement)

                ' Report is created under the document element only when BlankTest lacks it, so at
                ' most one Report exists per build.
                If reporting Is Nothing Then
                    reporting = tempXmlDocument.CreateElement("Report")
                    tempXmlDocument.DocumentElement.AppendChild(reporting)
                End If

                ' Each row of the third table creates or updates one reporting group, matched by
                ' Name anywhere under Report. A repeated name updates the same element, and the
                ' later row's values overwrite the earlier ones.
                For Each rowLocal As DataRow In selectedData.Tables(2).Rows
                    Dim groupName = Convert.ToString(rowLocal("Name"))
                    Dim reportingGroupElement = CType(tempXmlDocument.DocumentElement.SelectSingleNode("Report//Group[@Name='" + groupName + "']"), XmlElement)

                    If reportingGroupElement Is Nothing Then
                        ' To appease the Operational Insight tool need to add group at root level
                        reportingGroupElement = tempXmlDocument.CreateElement("Group")
                        ' New groups are appended directly under Report and seeded with default
                        ' properties. The GroupType set here is replaced below when the row
                        ' carries its own GroupType.
                        reportingGroupElement = CType(reporting.AppendChild(reportingGroupElement), XmlElement)
                        ' need to add any attributes for the group here
                        Dim groupProperties As XmlElement = tempXmlDocument.CreateElement("Properties")
                        reportingGroupElement.AppendChild(groupProperties)
                        Storage.VELTADORUtility.SetAttributeValue(reportingGroupElement, "Name", groupName)
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScalingOption", "0")
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "GroupType", "2")
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScorerProgID", "ITSAddIns.Scorer")
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "Precision", "10")
                    End If

                    ' This is always true here, since a missing group was created just above.
                    If reportingGroupElement IsNot Nothing Then
                        ' Add max, min and cut for all group types.
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "RawMaxScore", Convert.ToString(rowLocal("MaxAbility")))
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "RawMinScore", Convert.ToString(rowLocal("MinAbility")))
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "RawCutScore", Convert.ToString(rowLocal("CutAbility")))

                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "StartAbility", Convert.ToString(rowLocal("StartAbility")))
                        Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "StartInformation", Convert.ToString(rowLocal("StartInformation")))

                        If Not rowLocal.IsNull("Description") Then
                            Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "Description", Convert.ToString(rowLocal("Description")))
                        End If

                        If Not rowLocal.IsNull("GroupType") Then
                            Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "GroupType", Convert.ToString(rowLocal("GroupType")))
                        End If

                        ' SelectionType picks the ScoringType code. Random and Sequential give 0;
                        ' 3PL gives 9 for RIT and 10 otherwise; 3PLNR gives 13 or 14; Renvivik
                        ' gives 12. Any other value, including empty, gives 5 for RIT or 6
                        ' otherwise. The scale check is case-sensitive, so rit counts as not RIT.
                        Dim selectionType As String = Convert.ToString(rowLocal("SelectionType"))

                        Select Case selectionType
                            Case "Random", "Sequential" ' Implies that the child section is non adaptive.
                                Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "0")
                            Case "3PL" ' Implies that the child section is an adaptive scorable section.
                                If Convert.ToString(rowLocal("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "9")
                                Else
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "10")
                                End If

                            Case "3PLNR"
                                If Convert.ToString(rowLocal("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "13")
                                Else ' Scaled
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "14")
                                End If
                            Case "Renvivik"
                                'These results are identical to Renvivik
                                Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "12")
                            Case Else ' 1PL adaptive
                                If Convert.ToString(rowLocal("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "5")
                                Else
                                    Storage.VELTADORUtility.SetPropertyValue(reportingGroupElement, "ScoringType", "6")
                                End If
                        End Select
                    End If
                Next
            End If

            'To set IRT Properities
            If selectedData.Tables(3).Rows.Count > 0 Then
                ' The fourth table lists item keys per reporting group name. Rows for one name
                ' must be adjacent: items are gathered until the name changes, and each run is
                ' handed to AddReportingGroupItems as one batch.
                Dim reportingGroupItems As StringBuilder = Nothing
                Dim prevReportName As String = String.Empty

                For Each rowLocal As DataRow In selectedData.Tables(3).Rows
                    Dim reportName = Convert.ToString(rowLocal("Name"))

                    ' if we have hit a new report name, add group information to previous element and create new group item string
                    If Not prevReportName.Equals(reportName, StringComparison.Ordinal) Then

                        ' On the first row this call receives an empty name and a Nothing builder,
                        ' before anything was collected. After that, each call passes the finished
                        ' run of the previous name.
                        AddReportingGroupItems(tempXmlDocument, prevReportName, reportingGroupItems)
                        reportingGroupItems = New StringBuilder()
                        prevReportName = reportName
                    End If

                    ' Each key is appended as a self-closing Item element string. Example: names
                    ' A, A, B give two Item strings flushed for A when B arrives, then one for B
                    ' flushed after the loop.
                    reportingGroupItems.Append("<Item Key=""")
                    reportingGroupItems.Append(rowLocal("Key"))
                    reportingGroupItems.Append("""/>")
                Next


                ' The last run has no following name change, so it is flushed here.
                AddReportingGroupItems(tempXmlDocument, prevReportName, reportingGroupItems)
            End If

            ' CreateCachedTestXml turns the temporary build into the document that is cached and
            ' read below. From here on, a cache hit and a cache miss follow the same path.
            scoredSectionXmlDocument = CreateCachedTestXml(tempXmlDocument, storageObject)
            If webCache IsNot Nothing Then
                ' Besides the collected resource files, the entry depends on the files of this
                ' assembly and of the Storage assembly, so replacing any of them evicts the entry.
                resourceLocationList.Add(Storage.VELTADORUtility.GetAssemblyLocation(Reflection.Assembly.GetExecutingAssembly()))
                resourceLocationList.Add(Storage.VELTADORUtility.GetAssemblyLocation(Reflection.Assembly.GetAssembly(GetType(Storage.Storage))))
                ' The entry has no absolute expiry and uses the configured sliding expiration in
                ' milliseconds. It is marked NotRemovable, so the cache does not scavenge it under
                ' memory pressure, and its removal is reported to RemovedCallback.
                webCache.Insert(cacheKey, scoredSectionXmlDocument, New CacheDependency(resourceLocationList.ToArray()), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Storage.VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, New CacheItemRemovedCallback(AddressOf RemovedCallback))
            End If
        End If

        ' Add the report information to the scoring.
        Dim reportElement = CType(scoredSectionXmlDocument.DocumentElement.SelectSingleNode("Report"), XmlElement)
        ' A fresh Report is filled from the section's Report element and takes the caller's
        ' WeakNavigator. It is merged into scoring only after the props are copied.
        Dim sectionReport = New Report()
        sectionReport.BuildReportingGroupDataFromXML(reportElement)
        sectionReport.WeakNavigator = scoring.WeakNavigator

        ' Get the root group of the scored section
        Dim rootGroupKey = Storage.VELTADORUtility.GetAttributeValue(
            CType(scoredSectionXmlDocument.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement),
            "Key", "")

        ' Get all top level properties (by definition have the parent attribute)
        Dim propertyElements = scoredSectionXmlDocument.DocumentElement.SelectNodes("Props/*[@Parent]")

        ' Get the props element in the expanded section test xml
        Dim addPropsElement = CType(testXml.DocumentElement.SelectSingleNode("Props"), XmlElement)


        ' Union the atrributes of the props from the cached section into 
        ' the existing props of the expanded section
        For Each child As XmlElement In propertyElements
            ' The group key of the passage for which this set of props is for
            Dim groupKey = Storage.VELTADORUtility.GetAttributeValue(child, "Key", "")
            ' The parent group it belongs to
            Dim parent = Storage.VELTADORUtility.GetAttributeValue(child, "Parent", "")
            ' ImportNode with a deep copy brings each prop into testXml's document. Rewriting
            ' Parent on the copy therefore leaves the cached document, which later calls share,
            ' unchanged.
            Dim tmp = CType(testXml.ImportNode(child, True), XmlElement)

            ' If this set of props belong to the root element, change the parent to the 
            ' group key of the passage group. This is because in the test xml of the expanded
            ' section, the number of groups and the group key don't change.
            If parent.Equals(rootGroupKey, StringComparison.Ordinal) Then
                ' Set the parent to be the group key of the passage group
                Storage.VELTADORUtility.SetAttributeValue(tmp, "Parent", parentGroupKey)
            End If

            ' Add to the props element of the expanded section
            addPropsElement.AppendChild(tmp)
        Next

        ' Import the reporting groups, which are a child of section
        scoring.ImportReportingGroups(sectionReport)

        ' Add report group for this form to the section
        ' Required for new reports
        scoring.ImportFormToSection(sectionReport, scoredSectionName)
    End Sub

    ''' <summary>
    ''' Adds one adaptive group or item to the running test. A non-blank itemKeyToAddToPassage
    ''' selects group mode with that passage item; otherwise keyToAdd is treated as a single item.
    ''' After AddToDynamicTestXml merges the section, it builds a result XML string for the added
    ''' element, appends it to resultXml's Props and returns the result element whose Key is
    ''' keyToAdd.
    ''' </summary>
    Public Function AddRenvivikAdaptive(ByVal storageObject As Storage.IStorage, ByVal testXml As XmlDocument, ByVal resultXml As XmlDocument, ByVal parentGroup As XmlElement, ByVal keyToAdd As String, ByVal itemKeyToAddToPassage As String, ByVal formId As Int64, ByVal adaptiveSectionId As String, ByVal language As String, numberOfItemsDelivered As Integer, ByVal forceToPretest As Boolean, ByVal isPassage As Boolean, grade As Short, skillId As Int64, ByVal scoring As Report) As XmlElement
        Try

            ' A whitespace-only passage key counts as absent, so such a call takes the single-item
            ' path with isGroup False.
            If Not String.IsNullOrWhiteSpace(itemKeyToAddToPassage) Then
                AddToDynamicTestXml(storageObject, testXml, Storage.VELTADORUtility.GetTestElement(parentGroup, testXml, True), keyToAdd, itemKeyToAddToPassage, True, formId, adaptiveSectionId, language, forceToPretest, scoring)
            Else
                AddToDynamicTestXml(storageObject, testXml, Storage.VELTADORUtility.GetTestElement(parentGroup, testXml, True), keyToAdd, Nothing, False, formId, adaptiveSectionId, language, forceToPretest, scoring)
            End If

            ' Get the newly generated "Group" element in the dynamic section xml corresponding to the element added
            ' i.e should return the "added" group
            Dim sectionGroupElement As XmlElement = Storage.VELTADORUtility.GetTestElement(keyToAdd, Storage.VELTADORUtility.GetAttributeValue(parentGroup, "Key", ""), testXml)

            ' Add the selected item information (if group the selected passage information too)
            Dim sectionItem As XPathNavigator = sectionGroupElement.CreateNavigator()
            Dim resultDocumentFragment As XmlDocumentFragment = Nothing
            Dim itemStringBuilder As StringBuilder = New StringBuilder()
            Dim resultItemElement As XPathNavigator = Nothing
            Dim selectedPassageElementList As XmlNodeList = Nothing

            ' this is the section which scoring XML will be set into test session XML
            Dim resultGroupElement As XmlElement = Nothing

            ' The passage items of the group whose information will be set into the test session XML
            Dim passageElementList As XmlNodeList = Nothing
            ' Only an element named Group gets a wrapper entry and passage items. For any other
            ' name both node lists stay Nothing, and only the response item is written, from the
            ' section element itself.
            If sectionGroupElement.Name.Equals("Group", StringComparison.Ordinal) Then
                ' retreive the passage items of the group
                passageElementList = testXml.SelectNodes(String.Format("Result/Props/Item[@Parent='{0}' and @OT=7]", keyToAdd))
                ' retreive the selected passage information, if the an item from a group of passage is being re-added
                selectedPassageElementList = testXml.SelectNodes(String.Format("Result/Props/Item[@Parent='{0}' and @Key='{1}']", keyToAdd, itemKeyToAddToPassage))

                ' Need to add the group (whether it be CS test/section/passage group )
                itemStringBuilder.Append("<")
                ' The result entry reuses the test element's name, for example Group, and copies
                ' Key, Parent and AP verbatim.
                itemStringBuilder.Append(sectionGroupElement.Name)
                ' add the adaptive scored section element's information 
                ' set Selected = Delivered = IRTSelected = True
                If sectionItem.MoveToFirstAttribute() Then
                    ' The loop visits every attribute of the added element. OT and GFD are copied
                    ' only when they read as a non-zero integer; ValueAsInt throws if either is
                    ' not an integer.
                    Do
                        Select Case sectionItem.Name
                            Case "Key", "Parent", "AP"
                                itemStringBuilder.AppendFormat(" {0}='{1}'", sectionItem.Name, sectionItem.Value)
                            Case "OT", "GFD"
                                ' only set OT information if it has a value
                                If sectionItem.ValueAsInt <> 0 Then
                                    itemStringBuilder.AppendFormat(" {0}='{1}'", sectionItem.Name, sectionItem.Value)
                                End If
                            Case "Selector"
                                If sectionItem.Value.Equals("Random", StringComparison.Ordinal) Then
                                    ' no more processing to be done here
                                End If
                        End Select
                    Loop While sectionItem.MoveToNextAttribute()
                End If
                ' isPassage adds Passage='1' to the group entry.
                If isPassage Then
                    itemStringBuilder.Append(" Passage='1'")
                End If

                ' Sel, IRT and PSCT are always 1, and the tag is closed empty. The passage items
                ' that follow therefore become siblings of the group entry in Props, not its
                ' children.
                itemStringBuilder.Append(" Sel='1' IRT='1' PSCT='1' />")
            End If

            ' add the passage items of the group
            If passageElementList IsNot Nothing AndAlso passageElementList.Count > 0 Then
                ' Each item under this group with OT 7 in testXml's Result/Props is added with
                ' pretest off and a delivered count of 0.
                For Each passageElement As XmlElement In passageElementList
                    resultItemElement = passageElement.CreateNavigator()
                    AddAdaptiveResultItemXml(itemStringBuilder, resultItemElement, False, 0, Nothing, Nothing, Nothing)
                Next
            End If

            ' Increment this value for RenvivikAdaptive or adaptive Items
            numberOfItemsDelivered += 1
            ' numberOfItemsDelivered is passed by value, so the new count reaches the caller only
            ' through the NumDel attribute on parentGroup. Example: 4 on entry writes NumDel 5 and
            ' gives the response item the number 5.
            Storage.VELTADORUtility.SetAttributeValue(parentGroup, "NumDel", numberOfItemsDelivered.ToString())

            ' handle item response
            If selectedPassageElementList IsNot Nothing Then
                ' In group mode the response is recorded from the first node of the re-added
                ' passage item list. Otherwise the added element's own navigator is used.
                resultItemElement = CType(selectedPassageElementList.Item(0), XmlElement).CreateNavigator()
            Else
                resultItemElement = sectionItem
            End If
            ' Only this response item receives forceToPretest, the section id, the grade and the
            ' skill.
            AddAdaptiveResultItemXml(itemStringBuilder, resultItemElement, forceToPretest, numberOfItemsDelivered, adaptiveSectionId, grade, skillId)


            Dim props = CType(resultXml.DocumentElement.SelectSingleNode("Props"), XmlElement)
            resultDocumentFragment = resultXml.CreateDocumentFragment()
            ' Setting InnerXml parses the whole string at once, so the group entry and all item
            ' entries reach Props in a single append. A malformed string throws here, before Props
            ' is changed.
            resultDocumentFragment.InnerXml = itemStringBuilder.ToString()
            props.AppendChild(resultDocumentFragment)

            ' Need to find the result group associated with the subgroup being expanded
            ' NOTE: This is now the passage group that contians items in the result/groups/<passage>
            resultGroupElement = CType(props.SelectSingleNode("*[@Key='" & keyToAdd & "']"), XmlElement)

            Return resultGroupElement

        Catch ex As Exception
            ' Any failure is logged as a warning with event id 1001, then rethrown as a plain
            ' Exception with message AddAdaptive and the original as InnerException.
            LogException("AddAdaptive", ex, EventLogEntryType.Warning, 1001, ".")
            Throw New Exception("AddAdaptive", ex)
        End Try
    End Function
#End Region
#End Region

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Fix the external urid so it will always start with a folder name.
    ''' </summary>
    ''' <param name="externUrid">The urid</param>
    ''' <param name="navigatorObject">The Navigator object for this session</param>
    ''' --------------------------------------------------------------------------------
    Friend Function FixExternalUrid(ByVal externUrid As String, ByVal navigatorObject As Navigator) As String
        If externUrid.StartsWith("url:", StringComparison.OrdinalIgnoreCase) = True Then

            externUrid = externUrid.Substring(4)

            If externUrid.IndexOf("//", StringComparison.Ordinal) < 0 Then
                ' if the urid does not start with a path, add a fake one.
                If externUrid.StartsWith("/") Then
                    ' Dropping one leading slash keeps the joined path from getting a double
                    ' slash.
                    externUrid = externUrid.Substring(1)
                End If
                externUrid = $"../External Items/{navigatorObject.ProgramID}/{externUrid}"
            End If
        Else
            externUrid = $"its://{externUrid}"
        End If

        If externUrid Is Nothing Then externUrid = ""
        Return externUrid
    End Function

    ''' <summary>
    ''' Removes every recognized conditional tag from htmlPage and drops the content of any tag
    ''' whose condition is false. Text between matched tags is copied only while no skip is active.
    ''' Matched tags themselves are never copied, so the closing tags of kept blocks disappear as
    ''' well.
    ''' </summary>
    Friend Sub ParseConditionalHtmlPresentationTags(ByRef htmlPage As String, ByVal uiStyle As String, ByVal testOptions As Long, ByVal userAgent As String, ByVal forPdf As Boolean, ByVal queryOptions As Long, ByVal testOverrides As Long, ByVal deliveryModes As Long, configuredTools As Long, ByVal veltadorNavigator As Navigator)
        ' Device facts are worked out once from the user agent and reused for every tag.
        Dim mobileUserAgent As String = GetMobileDevice(userAgent)
        Dim itsMobileApp As Boolean = IsITSMobile(userAgent)
        Dim mobileDevice As Boolean = IsMobileDevice(userAgent)
        ' chromebookApp is True only when the user agent contains both Chromebook and Android,
        ' ignoring case.
        Dim chromebookApp As Boolean = userAgent.IndexOf("Chromebook", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not userAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) < 0

        ' Each alternative matches by prefix, so <mobile also catches mobileapp and mobilenonapp,
        ' <android catches androidos, <ios catches iosdev, and <ipad and <iphone catch ipaddev and
        ' iphonedev. Tags starting with none of these prefixes stay in the page untouched.
        Dim pattern As String = "<exscored[^>]*>|<pdf[^>]*>|<if-style-[^>]*>|<if-mode-[^>]*>|<if-options-[^>]*>|<if-overrides-[^>]*>|<if-tools-[^>]*>|<if-script[^>]*>|<android[^>]*>|<chromebookapp[^>]*>|<ios[^>]*>|<ipad[^>]*>|<iphone[^>]*>|<mobile[^>]*>|<not-[^>]*>|<nonmobile[^>]*>|<proctor[^>]*>|<selfpace[^>]*>|<student[^>]*>|</exscored[^>]*>|</pdf[^>]*>|</if-style-[^>]*>|</if-mode-[^>]*>|</if-options-[^>]*>|</if-overrides-[^>]*>|</if-tools-[^>]*>|</if-script[^>]*>|</android[^>]*>|</chromebookapp[^>]*>|</ios[^>]*>|</ipad[^>]*>|</iphone[^>]*>|</mobile[^>]*>|</not-[^>]*>|</nonmobile[^>]*>|</proctor[^>]*>|</selfpace[^>]*>|</student[^>]*>"
        Dim tagMatches As MatchCollection = Regex.Matches(htmlPage, pattern, RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        Dim matchIndex As Integer = 0
        Dim skipElement As Boolean = False
        Dim endTagToFind As String = ""
        ' With no matches the page is left unchanged.
        If tagMatches IsNot Nothing AndAlso tagMatches.Count > 0 Then

            Dim htmlBuilder As New StringBuilder()

            ' An empty style is compared as Default in if-style- tags.
            If String.IsNullOrEmpty(uiStyle) Then uiStyle = "Default"

            For Each tagMatch As Match In tagMatches
                If Not skipElement Then
                    ' Copies the text between the previous tag and this one. For example,
                    ' a<pdf>b</pdf>c with forPdf True keeps a, b and c, drops both tags and gives
                    ' abc.
                    htmlBuilder.Append(htmlPage.Substring(matchIndex, (tagMatch.Index - matchIndex)))
                End If
                ' matchIndex always moves past the current tag, whether it is skipped or not, so
                ' skipped text is never copied later.
                matchIndex = tagMatch.Index + tagMatch.Length
                If Not skipElement Then
                    ' Strips the angle brackets, so <if-mode-4> gives if-mode-4. Attributes stay
                    ' in this string. A tag compared with Equals, such as <pdf class=x>, therefore
                    ' matches no branch and is removed with its content kept.
                    Dim tag As String = tagMatch.Value.Substring(1, tagMatch.Value.Length - 2).Trim()
                    Dim endTag As Boolean = False
                    Dim tagReversed As String = ""


                    ' A not- prefix inverts the test, because endTag is Xor-ed into every
                    ' condition below. The closing tag searched for keeps the prefix, so <not-pdf>
                    ' is closed by </not-pdf>.
                    If tag.StartsWith("not-", StringComparison.OrdinalIgnoreCase) Then
                        tag = tag.Substring(4)
                        tagReversed = "not-"
                        endTag = True
                    End If

                    ' if-script needs a double-quoted, non-empty test attribute, and the text
                    ' between the quotes goes to the navigator's ProcessConditional. Without a
                    ' navigator or a usable attribute, the tag is removed and its content kept.
                    If tag.StartsWith("if-script", StringComparison.OrdinalIgnoreCase) Then
                        If veltadorNavigator IsNot Nothing Then
                            ' The search for test starts at index 9, just past the text if-script.
                            Dim attributeIndex As Integer = tag.IndexOf("test", 9, StringComparison.OrdinalIgnoreCase)

                            If attributeIndex >= 0 Then
                                attributeIndex = tag.IndexOf("=", attributeIndex + 4)

                                If attributeIndex >= 0 Then
                                    attributeIndex = tag.IndexOf("""", attributeIndex + 1)
                                    If attributeIndex >= 0 Then
                                        attributeIndex += 1
                                        Dim endString As Integer = tag.IndexOf("""", attributeIndex)

                                        If endString > attributeIndex Then
                                            Dim test As String = tag.Substring(attributeIndex, (endString - attributeIndex))

                                            ' If ProcessConditional returns False on a plain tag,
                                            ' the condition is False Xor True, so content is
                                            ' skipped until </if-script. With not-, the same
                                            ' result keeps the content.
                                            If endTag Xor (Not veltadorNavigator.ProcessConditional(test, Nothing)) Then
                                                skipElement = True
                                                endTagToFind = "</" & tagReversed & "if-script"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf tag.StartsWith("if-style-", StringComparison.OrdinalIgnoreCase) Then
                        ' The style is the text after if-style- and is compared with uiStyle
                        ' ignoring case. For example, <if-style-Dark> keeps its content only when
                        ' uiStyle is dark in any case.
                        Dim style As String = tag.Substring(9, tag.Length - 9)
                        Dim result As Boolean = (String.Compare(uiStyle, style, StringComparison.OrdinalIgnoreCase) = 0)

                        If endTag Xor Not result Then
                            skipElement = True
                            endTagToFind = "</" & tagReversed & "if-style-" & style
                        End If
                    ElseIf tag.StartsWith("if-mode-", StringComparison.OrdinalIgnoreCase) Then
                        Dim dmValue As Long = 0
                        Dim dmString As String = tag.Substring(8, tag.Length - 8)

                        ' A non-numeric value makes the tag vanish with its content kept.
                        ' Otherwise the test passes only when every bit of the value is set in
                        ' deliveryModes. With deliveryModes 6, if-mode-4 passes (4 And 6 = 4) but
                        ' if-mode-5 fails (5 And 6 = 4).
                        If Long.TryParse(dmString, dmValue) Then
                            Dim result As Boolean = ((dmValue And deliveryModes) = dmValue)

                            If endTag Xor Not result Then
                                endTagToFind = "</" & tagReversed & "if-mode-" & dmString
                                skipElement = True
                            End If
                        End If
                    ElseIf tag.StartsWith("if-options-", StringComparison.OrdinalIgnoreCase) Then
                        Dim optionValue As Long = 0
                        Dim optionString As String = tag.Substring(11, tag.Length - 11)

                        ' This is the same all-bits test as if-mode-, applied to testOptions.
                        If Long.TryParse(optionString, optionValue) Then
                            Dim result As Boolean = ((optionValue And testOptions) = optionValue)

                            If endTag Xor Not result Then
                                endTagToFind = "</" & tagReversed & "if-options-" & optionString
                                skipElement = True
                            End If
                        End If
                    ElseIf tag.StartsWith("if-overrides-", StringComparison.OrdinalIgnoreCase) Then
                        Dim optionValue As Long = 0
                        Dim optionString As String = tag.Substring(13, tag.Length - 13)

                        ' This is the same all-bits test, applied to testOverrides.
                        If Long.TryParse(optionString, optionValue) Then
                            Dim result As Boolean = ((optionValue And testOverrides) = optionValue)

                            If endTag Xor Not result Then
                                endTagToFind = "</" & tagReversed & "if-overrides-" & optionString
                                skipElement = True
                            End If
                        End If
                    ElseIf tag.StartsWith("if-tools-", StringComparison.OrdinalIgnoreCase) Then
                        Dim configuredToolValue As Long = 0
                        Dim configuredToolString As String = tag.Substring(9, tag.Length - 9)

                        ' This is the same all-bits test, applied to configuredTools.
                        If Long.TryParse(configuredToolString, configuredToolValue) Then
                            Dim result As Boolean = ((configuredToolValue And configuredTools) = configuredToolValue)

                            If endTag Xor Not result Then
                                endTagToFind = "</" & tagReversed & "if-tools-" & configuredToolString
                                skipElement = True
                            End If
                        End If
                    ElseIf tag.Equals("pdf", StringComparison.OrdinalIgnoreCase) Then
                        ' pdf content is kept only when forPdf is True, or, with not-, only when
                        ' it is False.
                        If endTag Xor Not forPdf Then
                            endTagToFind = "</" & tagReversed & "pdf"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("exscored", StringComparison.OrdinalIgnoreCase) Then
                        ' exscored content is kept only when the lowest bit of queryOptions is
                        ' set.
                        If endTag Xor ((queryOptions And 1L) = 0L) Then
                            endTagToFind = "</" & tagReversed & "exscored"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("nonmobile", StringComparison.OrdinalIgnoreCase) Then
                        ' This branch does not use the not- flag and always waits for </nonmobile.
                        ' The content is skipped whenever itsMobileApp is True.
                        If itsMobileApp Then
                            endTagToFind = "</nonmobile"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("mobileapp", StringComparison.OrdinalIgnoreCase) Then
                        ' mobileapp and mobilenonapp first require a mobile device; without one,
                        ' both are skipped even with not-. On a mobile device, mobileapp keeps
                        ' content when itsMobileApp is True and mobilenonapp keeps it when it is
                        ' False.
                        If Not mobileDevice OrElse (endTag Xor Not itsMobileApp) Then
                            endTagToFind = "</" & tagReversed & "mobileapp"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("mobilenonapp", StringComparison.OrdinalIgnoreCase) Then
                        If Not mobileDevice OrElse (endTag Xor itsMobileApp) Then
                            endTagToFind = "</" & tagReversed & "mobilenonapp"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("mobile", StringComparison.OrdinalIgnoreCase) Then
                        ' mobile keeps its content on any mobile device, whether or not
                        ' itsMobileApp is True.
                        If endTag Xor Not mobileDevice Then
                            endTagToFind = "</" & tagReversed & "mobile"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("androidos", StringComparison.OrdinalIgnoreCase) Then
                        ' Device names are compared case-sensitively with GetMobileDevice's
                        ' result. androidos, iosdev, ipaddev and iphonedev need only the device.
                        ' android, ios, ipad and iphone also need itsMobileApp to be True.
                        If endTag Xor Not mobileUserAgent.Equals("Android") Then
                            endTagToFind = "</" & tagReversed & "androidos"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("android", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor (Not itsMobileApp OrElse Not mobileUserAgent.Equals("Android")) Then
                            endTagToFind = "</" & tagReversed & "android"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("chromebookapp", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor Not chromebookApp Then
                            endTagToFind = "</" & tagReversed & "chromebookapp"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("iosdev", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor (Not mobileUserAgent.Equals("iPad") AndAlso Not mobileUserAgent.Equals("iPhone")) Then
                            endTagToFind = "</" & tagReversed & "iosdev"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("ipaddev", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor Not mobileUserAgent.Equals("iPad") Then
                            endTagToFind = "</" & tagReversed & "ipaddev"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("iphonedev", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor Not mobileUserAgent.Equals("iPhone") Then
                            endTagToFind = "</" & tagReversed & "iphonedev"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("ios", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor (Not itsMobileApp OrElse (Not mobileUserAgent.Equals("iPad") AndAlso Not mobileUserAgent.Equals("iPhone"))) Then
                            endTagToFind = "</" & tagReversed & "ios"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("ipad", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor (Not itsMobileApp OrElse Not mobileUserAgent.Equals("iPad")) Then
                            endTagToFind = "</" & tagReversed & "ipad"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("iphone", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor (Not itsMobileApp OrElse Not mobileUserAgent.Equals("iPhone")) Then
                            endTagToFind = "</" & tagReversed & "iphone"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("student", StringComparison.OrdinalIgnoreCase) Then
                        ' student keeps its content when bit value 262144 of testOptions is clear,
                        ' and proctor keeps it when that bit is set, so without not- exactly one
                        ' of them survives.
                        If endTag Xor ((testOptions And 262144L) = 262144L) Then
                            endTagToFind = "</" & tagReversed & "student"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("proctor", StringComparison.OrdinalIgnoreCase) Then
                        If endTag Xor ((testOptions And 262144L) = 0L) Then
                            endTagToFind = "</" & tagReversed & "proctor"
                            skipElement = True
                        End If
                    ElseIf tag.Equals("selfpace", StringComparison.OrdinalIgnoreCase) Then
                        ' selfpace keeps its content only when bit value 1048576 of testOptions is
                        ' set.
                        If endTag Xor ((testOptions And 1048576L) = 0L) Then
                            endTagToFind = "</" & tagReversed & "selfpace"
                            skipElement = True
                        End If
                    End If
                ElseIf (tagMatch.Value.StartsWith(endTagToFind, StringComparison.OrdinalIgnoreCase)) AndAlso (Char.IsWhiteSpace(tagMatch.Value.Chars(endTagToFind.Length)) OrElse tagMatch.Value.Substring(endTagToFind.Length, 1).Equals(">", StringComparison.Ordinal)) Then
                    ' During a skip, only a tag that starts with endTagToFind and then continues
                    ' with whitespace or > ends it, so </if-mode-45> does not end a skip waiting
                    ' for </if-mode-4. Nested tags of the same name are not counted: the first
                    ' matching closing tag ends the skip.
                    skipElement = False
                End If
            Next

            ' The text after the last matched tag is appended even if a skip is still open at that
            ' point.
            If (matchIndex < htmlPage.Length) Then htmlBuilder.Append(htmlPage.Substring(matchIndex))

            ' htmlPage is ByRef, so the caller's string is replaced with the filtered result.
            htmlPage = htmlBuilder.ToString()
        End If

    End Sub
End Module
