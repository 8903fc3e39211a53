' Expands a test definition with break sections, and builds cached report and classification data.
' GetBreakTest copies the cached test XML and picks one Break definition for each timed,
' non-tutorial group. It splits that group's children into numbered section groups and adds break
' display items around them, with SetupBreakItem setting up each item. GetReportingGroupData and
' GetClassificationsXml follow the same pattern: read the web cache from GetCache, build the value
' on a miss, then insert it with file dependencies, sliding expiration and RemovedCallback. The
' description helpers query a classifications document such as the one GetClassificationsXml
' returns.
Option Strict Off
Option Explicit On

Imports System.Web.Caching
Imports System.Xml
Imports System.Text
Imports System.Reflection
Imports VELTADOR.Storage

Partial Module Utility

#Region " Utility functions "


    ''' <summary>
    ''' Turns an imported break template item into a display item in place. The type argument only
    ''' separates type 5 (between-section break) from the rest, and linkedDynamicBreakSection is
    ''' written to LDBS only when it is non-empty, so both Nothing and "" leave LDBS unset.
    ''' </summary>
    Private Sub SetupBreakItem(ByVal breakItem As XmlElement, ByVal key As String, ByVal parentKey As String, ByVal allowPrevious As Boolean, ByVal type As Integer, ByVal linkedDynamicBreakSection As String)
        Dim maxTime As String = VELTADORUtility.GetAttributeValue(breakItem, "MaxTime", "")
        Dim itm As String = VELTADORUtility.GetAttributeValue(breakItem, "ITM", "")

        ' A template with its own Name keeps it; otherwise the name comes from the key, e.g. key
        ' "110B1" gives "break_110B1".
        If String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(breakItem, "Name", "")) Then
            VELTADORUtility.SetAttributeValue(breakItem, "Name", "break_" + key)
        End If

        VELTADORUtility.SetAttributeValue(breakItem, "Key", key)
        ' Type is always removed, because RemoveAttribute does nothing when the attribute is
        ' missing. Sequence is removed only after an explicit presence check.
        If (breakItem.GetAttributeNode("Sequence") IsNot Nothing) Then breakItem.RemoveAttribute("Sequence")
        breakItem.RemoveAttribute("Type")

        ' The template's MaxTime also becomes the starting TimeRemaining, so the item starts with
        ' its full time.
        If Not String.IsNullOrEmpty(maxTime) Then
            VELTADORUtility.SetAttributeValue(breakItem, "TimeRemaining", maxTime)
        End If

        ' AP is written only to turn going back off; when going back is allowed the attribute is
        ' left unset.
        If Not allowPrevious Then
            VELTADORUtility.SetAttributeValue(breakItem, "AP", "False")
        End If

        VELTADORUtility.SetAttributeValue(breakItem, "Parent", parentKey)
        VELTADORUtility.SetAttributeValue(breakItem, "InitSeq", "0")
        VELTADORUtility.SetAttributeValue(breakItem, "CountMe", "0")
        VELTADORUtility.SetAttributeValue(breakItem, "SIR", "2")

        If Not String.IsNullOrEmpty(linkedDynamicBreakSection) Then
            VELTADORUtility.SetAttributeValue(breakItem, "LDBS", linkedDynamicBreakSection)
        End If

        ' Title, introduction, CRT, type 1 and type 6 items all get OT 7. Only between-section
        ' items get OT 3 and the DB flag.
        If type <> 5 Then
            'not another break section or the end of the test is a start of a new break section.
            VELTADORUtility.SetAttributeValue(breakItem, "OT", "7")
        Else
            VELTADORUtility.SetAttributeValue(breakItem, "DB", "1")
            VELTADORUtility.SetAttributeValue(breakItem, "OT", "3")
        End If

        VELTADORUtility.SetAttributeValue(breakItem, "ItemType", "Display")

    End Sub

    ''' <summary>
    ''' Returns a new document with break sections added, or Nothing when the cached test has no
    ''' Breaks/Break entries or when no group matches a break definition. The cached document itself
    ''' is not changed, because all edits go to a deep copy. If numBreaks is positive, the break
    ''' definition is chosen by its NumBreaks count; otherwise it is chosen by the group's time.
    ''' </summary>
    Private Function GetBreakTest(ByVal cachedTestXml As XmlDocument, ByVal timeFactor As Double, ByVal numBreaks As Integer) As XmlDocument

        Dim breakTest As XmlDocument = Nothing

        Dim newGroupNodes As XmlNodeList
        Dim breakItemsList As XmlNodeList

        Dim applyTime As Boolean = False

        Dim nextSectionKey As Integer

        breakItemsList = cachedTestXml.DocumentElement.SelectNodes("Breaks/Break")

        ' breakTest is still Nothing at this point, so a test without break definitions returns
        ' Nothing.
        If breakItemsList.Count <= 0 Then Return breakTest

        ' A zero or negative factor is treated as 1.0, which means no time scaling.
        If timeFactor <= 0 Then
            timeFactor = 1.0
        End If

        ' ImportNode with deep=True copies the whole tree into the new document, so every later
        ' change affects only the returned copy.
        breakTest = New XmlDocument
        breakTest.AppendChild(breakTest.ImportNode(cachedTestXml.DocumentElement, True))
        Dim newProps As XmlElement = breakTest.DocumentElement.SelectSingleNode("Props")

        ' Section group keys start here and keep counting up across all split groups, so two new
        ' sections never get the same key from this counter.
        nextSectionKey = GetNextGroupKey(breakTest)

        ' Only Group elements directly under Props with OT=2 can be split.
        newGroupNodes = newProps.SelectNodes("Group[@OT=2]")

        Dim nextSequence As Integer = 0
        Dim lastSequence As Integer = 0

        For Each newGroupNode As XmlElement In newGroupNodes
            If Not IsTutorialOrSurveyGroup(newGroupNode) Then
                ' A group with no MaxTime counts as untimed (0). Untimed groups skip scaling and
                ' get no section times, but they can still match a break by range or by count.
                Dim newGroupTime As Long = Convert.ToInt64(VELTADORUtility.GetAttributeValue(newGroupNode, "MaxTime", "0"))
                Dim newBreakTime As Long = newGroupTime

                Dim groupName As String = VELTADORUtility.GetAttributeValue(newGroupNode, "Name", "")
                Dim groupDesc As String = VELTADORUtility.GetAttributeValue(newGroupNode, "Description", "")

                ' The time is scaled only when it is positive, the factor is not 1.0 and ITM is
                ' not 1. For example, MaxTime 3600 with factor 1.5 gives 5400, and that scaled
                ' value is used only to choose the break definition.
                If newGroupTime > 0 AndAlso timeFactor <> 1.0 AndAlso Convert.ToInt32(VELTADORUtility.GetAttributeValue(newGroupNode, "ITM", "0")) <> 1 Then
                    newBreakTime = Convert.ToInt64(Math.Round(Convert.ToDouble(newGroupTime) * timeFactor, 0, MidpointRounding.AwayFromZero))
                End If

                Dim breakSection As XmlElement = Nothing

                ' The first matching Break wins. With the count rule, numBreaks 2 picks the first
                ' Break whose NumBreaks is 2. With the time rule, the time must satisfy
                ' MinTimeRange <= time <= MaxTimeRange, inclusive at both ends. A missing
                ' MaxTimeRange defaults to 0, so only a time of 0 can match it.
                For Each breakItem As XmlElement In breakItemsList
                    If numBreaks > 0 Then
                        If Convert.ToInt32(VELTADORUtility.GetAttributeValue(breakItem, "NumBreaks", "0")) = numBreaks Then
                            breakSection = breakItem
                            Exit For
                        End If
                    Else
                        If newBreakTime >= Convert.ToInt64(VELTADORUtility.GetAttributeValue(breakItem, "MinTimeRange", "0")) Then
                            If newBreakTime <= Convert.ToInt64(VELTADORUtility.GetAttributeValue(breakItem, "MaxTimeRange", "0")) Then
                                breakSection = breakItem
                                Exit For
                            End If
                        End If
                    End If
                Next


                If Not breakSection Is Nothing Then
                    ' Any single match is enough for the method to return the new document instead
                    ' of Nothing.
                    applyTime = True

                    ' The group's own time is removed because it is shared out among the new
                    ' section groups below.
                    If newGroupTime > 0 Then
                        newGroupNode.RemoveAttribute("MaxTime")
                        If Not newGroupNode.GetAttributeNode("TimeRemaining") Is Nothing Then newGroupNode.RemoveAttribute("TimeRemaining")
                    End If

                    Dim withReview = 0
                    Dim allowPrevious As Boolean = Convert.ToBoolean(VELTADORUtility.GetAttributeValue(breakSection, "AllowReturn", "False"))
                    Dim totalNumberOfBreaksInBreakSection As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(breakSection, "NumBreaks", "0"))
                    ' CountingGroup is read as a number and then turned into a Boolean, so "0"
                    ' means false and any other number means true.
                    Dim countingGroup As Boolean = Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(breakSection, "CountingGroup", "0")))
                    ' N breaks give N+1 sections. For example, NumBreaks 2 gives 3 sections.
                    Dim countOfSections As Integer = totalNumberOfBreaksInBreakSection + 1

                    Dim breakItems As XmlNodeList = VELTADORUtility.GetChildren(newGroupNode)
                    Dim selectornew As String = VELTADORUtility.GetAttributeValue(newGroupNode, "Selector", "")

                    ' The items are shared out as evenly as possible, with the first sections each
                    ' taking one item of the remainder. For example, 10 children in 3 sections
                    ' gives 3 per section with 1 extra, so the sections hold 4, 3 and 3 items.
                    ' With fewer children than sections, the later sections get none.
                    Dim itemsPerSection As Integer = breakItems.Count \ countOfSections
                    Dim extraItems As Integer = (breakItems.Count Mod countOfSections)

                    ' The Selector moves from the original group to each new section group.
                    If (Not String.IsNullOrEmpty(selectornew)) Then
                        newGroupNode.RemoveAttribute("Selector")
                    End If

                    ' Review is handled only when the break definition has Review=1. WR values 0
                    ' and 3 are cleared and not copied. Values 1, 2, 4 and 5 are removed from the
                    ' group and copied to every section. Any other value is copied to the sections
                    ' and also kept on the group.
                    If Convert.ToInt32(VELTADORUtility.GetAttributeValue(breakSection, "Review", "0")) = 1 Then
                        withReview = Convert.ToInt32(VELTADORUtility.GetAttributeValue(newGroupNode, "WR", "0"))
                        Select Case withReview
                            Case 0, 3
                                withReview = 0
                            Case 1, 2, 4, 5
                                'The value moves to the new sections
                                newGroupNode.RemoveAttribute("WR")
                        End Select
                    End If

                    ' Type 1 items are added once per split group, before any section, with the
                    ' original group as their parent.
                    Dim sectionItemsList As XmlNodeList = breakSection.SelectNodes("Item[@Type=1]")
                    Dim newGroupKey As String = VELTADORUtility.GetAttributeValue(newGroupNode, "Key", "")

                    ' Each split group starts a new block of 100 for key prefixes (100 for the
                    ' first, 200 for the second, and so on). Each item type inside a section then
                    ' adds 10. A key is this number followed by the template key, e.g. 100 and
                    ' "B1" give "100B1".
                    nextSequence = lastSequence + 100
                    lastSequence = nextSequence
                    For Each breakItem As XmlElement In sectionItemsList
                        ' The item is imported into the new document before it is appended.
                        ' Appending a node from the cached document without importing it would
                        ' throw.
                        Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                        Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                        SetupBreakItem(newBreakItemElement, newBreakItemKey, newGroupKey, allowPrevious, 1, Nothing)
                        newProps.AppendChild(newBreakItemElement)
                    Next


                    Dim currentitem As Integer = 0
                    ' Inserting The Groups Normally and Adding the New Groups 
                    For currentSection As Integer = 1 To countOfSections
                        ' Each section is a new Group with OT 2, so it has the same kind of OT
                        ' value as the group it came from, and its Parent points back to that
                        ' original group.
                        Dim newBreakGroupElement As XmlElement = breakTest.CreateElement("Group")

                        Dim itemsInThisSection As Integer = itemsPerSection
                        Dim newsectionName As String = groupName + " " + currentSection.ToString()
                        ' The remainder items go to the first sections, one each, until extraItems
                        ' runs out.
                        If extraItems > 0 Then
                            extraItems -= 1
                            itemsInThisSection += 1
                        End If

                        ' The key comes from the shared counter, which is advanced at the end of
                        ' each section.
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "Key", nextSectionKey.ToString)
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "Name", newsectionName)
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "Description", groupDesc + " " + currentSection.ToString())
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "OT", "2")
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "ScorerProgID", "1")
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "Parent", newGroupKey)
                        VELTADORUtility.SetAttributeValue(newBreakGroupElement, "DBS", "1")
                        If (countingGroup) Then
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "CountingGroup", "1")
                        End If
                        If (newGroupTime > 0) Then
                            ' Section time is the original (unscaled) group time shared in
                            ' proportion to item count, rounded half away from zero. For example,
                            ' 3600 with 4 of 10 items gives 1440, and 3 of 10 gives 1080.
                            Dim sectionTime As Long = Convert.ToInt64(Math.Round(Convert.ToDouble(newGroupTime) * (Convert.ToDouble(itemsInThisSection) / Convert.ToDouble(breakItems.Count)), 0, MidpointRounding.AwayFromZero))
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "MaxTime", sectionTime.ToString())
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "TimeRemaining", sectionTime.ToString())
                        End If
                        If Not [String].IsNullOrEmpty(selectornew) Then
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "Selector", selectornew)
                        End If
                        If Not allowPrevious Then
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "AP", "False")
                        End If
                        If (withReview <> 0) Then
                            VELTADORUtility.SetAttributeValue(newBreakGroupElement, "WR", withReview.ToString())
                        End If

                        'Title
                        sectionItemsList = breakSection.SelectNodes("Item[@Type=2]")

                        ' Title items (type 2) are linked to their section by name through LDBS
                        ' but keep the original group as their parent.
                        nextSequence += 10
                        For Each breakItem As XmlElement In sectionItemsList
                            Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                            Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                            SetupBreakItem(newBreakItemElement, newBreakItemKey, newGroupKey, allowPrevious, 2, newsectionName)
                            newProps.AppendChild(newBreakItemElement)
                        Next

                        ' Changing the parent of the Previous Group's items to the newBreakGroup.
                        For i As Integer = currentitem To currentitem + itemsInThisSection - 1
                            VELTADORUtility.SetAttributeValue(CType(breakItems.Item(i), XmlElement), "Parent", nextSectionKey.ToString)
                        Next
                        currentitem += itemsInThisSection

                        'Introduction
                        sectionItemsList = breakSection.SelectNodes("Item[@Type=3]")
                        ' Introduction items (type 3) are the only break items whose parent is the
                        ' section group itself. Their OT is set to 20 after SetupBreakItem, which
                        ' replaces the 7 it wrote.
                        nextSequence += 10
                        For Each breakItem As XmlElement In sectionItemsList
                            Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                            Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                            SetupBreakItem(newBreakItemElement, newBreakItemKey, nextSectionKey.ToString, allowPrevious, 3, newsectionName)
                            VELTADORUtility.SetAttributeValue(newBreakItemElement, "OT", "20")
                            newProps.AppendChild(newBreakItemElement)
                        Next

                        ' The section group is appended after its title and introduction items and
                        ' before its CRT items, so Props ends up holding them in that order.
                        newProps.AppendChild(newBreakGroupElement)

                        'CRT
                        sectionItemsList = breakSection.SelectNodes("Item[@Type=4]")
                        ' CRT items (type 4) follow their section group and keep the original
                        ' group as parent.
                        nextSequence += 10
                        For Each breakItem As XmlElement In sectionItemsList
                            Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                            Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                            SetupBreakItem(newBreakItemElement, newBreakItemKey, newGroupKey, allowPrevious, 4, newsectionName)
                            newProps.AppendChild(newBreakItemElement)
                        Next

                        ' Type 5 items go only between sections. For example, 3 sections get two
                        ' sets of them and none after the last section.
                        If currentSection < countOfSections Then
                            'Don't break between section
                            sectionItemsList = breakSection.SelectNodes("Item[@Type=5]")
                            nextSequence += 10
                            For Each breakItem As XmlElement In sectionItemsList
                                Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                                Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                                SetupBreakItem(newBreakItemElement, newBreakItemKey, newGroupKey, allowPrevious, 5, "")
                                newProps.AppendChild(newBreakItemElement)
                            Next
                        End If

                        ' The key counter moves past this section, so the next section, including
                        ' one from a later group, gets the next number.
                        nextSectionKey += 1
                    Next

                    ' Type 6 items are added once, after the last section of the group.
                    sectionItemsList = breakSection.SelectNodes("Item[@Type=6]")
                    nextSequence += 10
                    For Each breakItem As XmlElement In sectionItemsList
                        Dim newBreakItemElement As XmlElement = newGroupNode.OwnerDocument.ImportNode(breakItem, True)
                        Dim newBreakItemKey As String = nextSequence.ToString + VELTADORUtility.GetAttributeValue(newBreakItemElement, "Key", "")
                        SetupBreakItem(newBreakItemElement, newBreakItemKey, newGroupKey, allowPrevious, 6, "")
                        newProps.AppendChild(newBreakItemElement)
                    Next

                End If
            End If
        Next

        ' applyTime is set only when some group matched a break definition, so a test with
        ' definitions that match nothing still returns Nothing.
        If applyTime Then
            Return breakTest
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Provides report group score data for a specific candidate. The group score data is returned as a
    ''' byte array containing UTF-8 encoded JSON data. 
    ''' </summary>
    ''' <param name="storageObject">An implementation of <see cref="IStorage" /> to be used for saving the report group data to the cache.</param>
    ''' <param name="reportObject">An instance of <see cref="Report" /> to be used for preparing the report group data.</param>
    ''' <param name="testXml">An XmlDocument containing the test definition.</param>
    ''' <param name="cacheReferenceId">A unique reference that can be used to store the group data
    ''' in a cache. If a cache is returned by GetCache, the data are inserted in the returned cache instance.</param>
    ''' <param name="cacheResourceReference">A string containing a cache dependency which is the url of a resource
    ''' that the cached data depend on.</param>
    ''' <returns>An array of bytes containing the pre-calculated report data.</returns>
    Public Function GetReportingGroupData(ByVal storageObject As IStorage, ByVal reportObject As Report, ByVal testXml As XmlDocument, ByVal cacheReferenceId As String, ByVal cacheResourceReference As String) As Byte()
        ' The data comes from the cache when an entry exists under cacheReferenceId. Otherwise it
        ' is built from the test's Report element.
        Dim reportingGroupData As Byte() = Nothing
        Dim webCache As System.Web.Caching.Cache = Nothing
        webCache = GetCache(storageObject.IgnoreCache)

        ' The cache is used only when GetCache returns an instance and a reference id is given.
        ' The cached value is expected to be a Byte array.
        If webCache IsNot Nothing AndAlso Not String.IsNullOrEmpty(cacheReferenceId) Then
            Dim cachedData As Object = webCache(cacheReferenceId)
            If cachedData IsNot Nothing Then
                reportingGroupData = DirectCast(cachedData, Byte())
            End If
        End If
        If reportingGroupData Is Nothing Then
            ' Execute
            Dim reportXmlElement As XmlElement = testXml.DocumentElement.SelectSingleNode("Report")
            If reportObject IsNot Nothing Then
                ' A caller-supplied Report is used when present; otherwise a new Report builds the
                ' data.
                reportingGroupData = reportObject.BuildReportingGroupDataFromXML(reportXmlElement)
            Else
                reportingGroupData = (New Report()).BuildReportingGroupDataFromXML(reportXmlElement)
            End If
            ' An entry is stored only when a resource reference is also given. It is removed when
            ' the resource file, this assembly or the Storage assembly changes, or after the
            ' sliding expiration passes with no reads. NotRemovable keeps it from being dropped
            ' under memory pressure, and RemovedCallback runs on removal.
            If webCache IsNot Nothing AndAlso Not String.IsNullOrEmpty(cacheReferenceId) AndAlso Not String.IsNullOrEmpty(cacheResourceReference) Then
                webCache.Insert(cacheReferenceId, reportingGroupData, New CacheDependency(New String() {storageObject.GetResourceLocation(cacheResourceReference), GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly), GetAssemblyLocation(Assembly.GetAssembly(GetType(Storage.Storage)))}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
            End If
        End If

        Return reportingGroupData

    End Function

    ''' <summary>
    ''' Builds comma-separated lists across repeated calls. The caller starts with an empty
    ''' separator, and after the first append it becomes ",". For example, appending "a" then "b"
    ''' gives "a,b".
    ''' </summary>
    Public Sub AppendWithSeparator(ByVal stringToBeAppended As StringBuilder, ByVal stringToAppend As String, ByRef separator As String)
        stringToBeAppended.Append(separator)
        separator = ","
        stringToBeAppended.Append(stringToAppend)
    End Sub


#End Region

#Region " Utility classes and functions "

    ''' <summary>
    ''' Returns the description for the given classification.
    ''' </summary>
    ''' <param name="classificationsXml">An <see cref="XmlDocument"/> that contains the classifications of the test.</param>
    ''' <param name="classificationName">A string containing the name of the requested classification.</param>
    ''' <returns>A string containing the description of the classification. An empty string or nothing is returned 
    ''' if the requested classification is not found.</returns>
    Public Function GetClassificationDescription(ByVal classificationsXml As XmlDocument, ByVal classificationName As String) As String
        ' The XPath returns the first Classification whose Name matches exactly. When none
        ' matches, the result is "".
        Dim classification As XmlElement = classificationsXml.DocumentElement.SelectSingleNode("Classification[@Name='" + classificationName + "']")
        If classification IsNot Nothing Then
            Return GetAttributeValue(classification, "Description", "")
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the description for the given listitem in the classification.
    ''' </summary>
    ''' <param name="classificationsXml">An <see cref="XmlDocument"/> that contains the classifications of the test.</param>
    ''' <param name="classificationName">A string containing the name of the requested classification.</param>
    ''' <param name="indexCode">A string containing the index code of the requested list item.</param>
    ''' <returns>A string containing the description of the listitem. An empty string or nothing is returned 
    ''' if the requested listitem is not found.</returns>

    Public Function GetListItemDescription(ByVal classificationsXml As XmlDocument, ByVal classificationName As String, ByVal indexCode As String) As String
        ' Only ListItem elements that are direct children of the named Classification are
        ' searched, and the first one with a matching Code is used.
        Dim listItem As XmlElement = classificationsXml.DocumentElement.SelectSingleNode("Classification[@Name='" + classificationName + "']" +
                                                                 "/ListItem[@Code='" + indexCode + "']")

        If listItem IsNot Nothing Then
            Return GetAttributeValue(listItem, "Description", "")
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns an XmlDocument that contains the classifications of a test.
    ''' </summary>
    ''' <param name="objStorage">An instance that implements IStorage interface and will be used in the process.</param>
    ''' <param name="testUrid">A string that contains the URID of the requested test.</param>
    ''' <param name="programId">An integer containing the Program ID.</param>
    ''' <param name="languageCode">A string containing the language code.</param>
    ''' <returns>An XmlDocument containing the classifications of the test.</returns>
    Public Function GetClassificationsXml(ByVal objStorage As IStorage, ByVal testUrid As String, ByVal programId As Long, ByVal languageCode As String) As XmlDocument

        Dim classificationsXml As XmlDocument = Nothing

        ' Both kinds of slash become "|", and the key is then upper-cased invariantly. For
        ' example, program 7, URID "a/b\c" and language "en" give the key
        ' "7|A|B|C|CLASSIFICATIONS|EN", so these lookups ignore case and slash style.
        Dim link As String = testUrid.Replace("\", "|").Replace("/", "|")

        Dim key As String = (programId.ToString() & "|" & link & "|CLASSIFICATIONS|" & languageCode).ToUpperInvariant()
        Dim resource As String = [String].Empty
        Dim version As Short
        Dim node As String = [String].Empty
        Dim webCache As System.Web.Caching.Cache = Nothing

        webCache = GetCache(objStorage.IgnoreCache)
        ' On a cache hit, the cached XmlDocument instance itself is returned, so all callers share
        ' that one object.
        If webCache IsNot Nothing Then classificationsXml = DirectCast(webCache(key), XmlDocument)

        If classificationsXml Is Nothing Then
            Dim urid As String = testUrid
            Dim xmlstr As String
            Dim part As String = ""

            ' SplitURID fills resource, version, node and part from the URID. Only resource and
            ' node are used to fetch the classifications.
            SplitURID(urid, resource, version, node, part)

            classificationsXml = New XmlDocument()
            xmlstr = objStorage.GetClassifications(resource, node)
            ' LoadXml throws if the storage returns text that is not well-formed XML. In that case
            ' nothing is cached.
            classificationsXml.LoadXml(xmlstr)

            If webCache IsNot Nothing Then
                ' The entry depends on the test resource file and both assembly files, so a change
                ' to any of them evicts it. The sliding expiration and RemovedCallback are the
                ' same as for the report group data.
                webCache.Insert(key, classificationsXml, New CacheDependency(New String() {objStorage.GetResourceLocation(resource), GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly), GetAssemblyLocation(Assembly.GetAssembly(GetType(Storage.Storage)))}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
            End If
        End If

        Return classificationsXml

    End Function

#End Region

End Module
