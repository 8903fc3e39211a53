' Builds the XML definition of a test form that is administered adaptively. It does this by
' merging adaptive data from storage into the caller's test document. When storage returns a
' document that was already built, that document and its optional reporting bytes are returned as
' they are. Raw tables are handled differently: section rows become nested Group elements inside
' the caller's document, and passage parts are collected into a separate Items document that is
' sent back to storage. Strands go in as a Strands fragment, and reporting groups with their
' scale, score-interpretation and item lists go under Report. The mutated document is then passed
' to CreateCachedTestXml, and that call's result is returned. The AdaptiveBuilt property records
' which adaptive groups have already been claimed by a section row.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Caching
Imports System.Xml
Imports System.Xml.Serialization
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports System.Web.Routing

Partial Friend Module Utility

#Region "GetAdaptive"

    ''' <summary>
    ''' Gets the Adaptively administered elements and adds them to the XmlDocument
    ''' </summary>
    ''' <remarks>
    ''' As an output parameter, the reportingData is a byte array containing bytes of serialized report data that can be stored in 
    ''' memory or elsewhere for use in setting up the device for Offline Testing.
    ''' </remarks>
    Private Function OldGetAdaptiveCachedTest(ByVal objStorage As IStorage, ByVal objTestXml As XmlDocument,
                                              ByVal FormID As Long, ByVal Version As Integer, ByVal ProgramID As Long,
                                              ByVal LanguageCode As String, ByRef ReportingData As Byte(),
                                              ByRef FromCache As Boolean) As XmlDocument
        ' Two result-set shapes are handled. A single table holds XML that was already built:
        ' column 0 is the document and column 1 holds optional reporting bytes. Eight or more
        ' tables hold raw adaptive data, read by index: 0 sections, 2 strands, 3 reporting group
        ' items, 4 reporting groups, 5 scales, 6 score interpretations, 7 section subitems. Any
        ' other shape, or Nothing, returns Nothing with FromCache False.
        Dim dsAdaptive As DataSet = objStorage.GetAdaptiveData(FormID, LanguageCode, Version)
        ' Stays Nothing unless one of the two recognised result-set shapes is found, so callers
        ' must be ready for a Nothing return.
        Dim result As XmlDocument = Nothing
        ' Created lazily, only when a subitem has a PassageURID but no FrameURID. Whether it
        ' exists at the end decides if storage receives an Items update.
        Dim xmlAdaptiveItems As XmlDocument = Nothing
        ' Reset first so that a value passed in by the caller never survives. Only the
        ' single-table branch sets it True. ReportingData, by contrast, is left as passed unless
        ' the stored row carries bytes.
        FromCache = False

        'See if we have data that has already been converted and stored in the xml files
        If (dsAdaptive IsNot Nothing) Then
            'Hurray! We already have pre-created xml for this test form
            If (dsAdaptive.Tables.Count = 1) Then
                ' The single-table shape expects at least one row. Only row 0 is read, and any
                ' further rows are ignored.
                result = New XmlDocument
                ' Column 0 must hold well-formed XML text, or LoadXml throws.
                result.LoadXml(Convert.ToString(dsAdaptive.Tables(0).Rows(0)(0)))
                If (Not dsAdaptive.Tables(0).Rows(0).IsNull(1)) Then
                    ' A DBNull in column 1 leaves ReportingData untouched. A non-null value must
                    ' be a byte array, or the cast throws.
                    ReportingData = CType(dsAdaptive.Tables(0).Rows(0)(1), Byte())
                End If
                ' Only this branch reports a cache hit. The raw-table branch below leaves
                ' FromCache False even though it also produces a document.
                FromCache = True
            ElseIf (dsAdaptive.Tables.Count >= 8) Then
                Dim builder As System.Text.StringBuilder
                Dim objTestFragment As XmlDocumentFragment
                'Look to see if we want to expand the simulation BEFORE updating the XML DOM
                If (Convert.ToBoolean(JScriptToInt32(VELTADORUtility.GetAttributeValue(CType(objTestXml.DocumentElement.SelectSingleNode("Test"), XmlElement), "AdaptiveSimulation", "0"))) _
                    AndAlso dsAdaptive.Tables(0).Rows.Count > 1) Then
                    ' Simulation expansion runs only when the Test element's AdaptiveSimulation
                    ' attribute converts to nonzero and there is more than one section row. The
                    ' first adaptive group that has no Item children is copied once for every row
                    ' after the first.
                    Dim objGroup As XmlElement = CType(objTestXml.SelectSingleNode("VELTADOR/Test//Group[Properties/Adaptive=1 and not(Item)]"), XmlElement)
                    ' Worked example: with 3 section rows, i runs 2 and 3, so two copies are
                    ' appended, keyed "3" and "4". The original keeps its own Key.
                    For i As Integer = 2 To dsAdaptive.Tables(0).Rows.Count
                        ' Clone copies the whole subtree, including Properties. The copies carry
                        ' no AdaptiveBuilt marker yet, so the section loop below can claim each
                        ' one in document order.
                        Dim clone As XmlElement = CType(objGroup.Clone(), XmlElement)
                        VELTADORUtility.SetAttributeValue(clone, "Key", (i + 1).ToString)
                        ' Copies are appended to the same parent as the original, after its
                        ' existing children.
                        objGroup.ParentNode.AppendChild(clone)
                    Next
                End If

                ' Process the info in the adaptive tables into the Test fragment dom
                For Each rowSection As System.Data.DataRow In dsAdaptive.Tables(0).Rows
                    ' Reset for every section row. It ends up Nothing when no unbuilt adaptive
                    ' group remains, and the row is then skipped along with its subitems.
                    Dim objGroup As XmlElement = Nothing
                    'First try to find the group by looking for its value
                    Dim groupName As String = String.Empty
                    ' Defaults to True when the section table has no AllowBack column. It is read
                    ' later, when each translation subgroup is built, so only a disallowed back-up
                    ' writes AllowPrevious 0 on subgroups.
                    Dim allowBack As Boolean = True
                    ' A null or empty Name skips the name lookup and goes straight to the
                    ' document-order fallback.
                    If Not rowSection.IsNull("Name") Then
                        groupName = Convert.ToString(rowSection("Name"))
                    End If
                    If Not String.IsNullOrEmpty(groupName) Then
                        ' The lookup is limited to unbuilt adaptive groups, so two section rows
                        ' with the same name claim two different groups instead of reusing the
                        ' first.
                        objGroup = CType(objTestXml.SelectSingleNode(
                            String.Format("VELTADOR/Test//Group[@Name='{0}' and Properties/Adaptive=1 and not(Properties/AdaptiveBuilt)]", groupName)), XmlElement)
                    End If
                    If (objGroup Is Nothing) Then
                        ' Falls back to the first adaptive group not yet marked AdaptiveBuilt. The
                        ' marker is set on the group found in the document, so each section row
                        ' claims the next unbuilt group in document order.
                        objGroup = CType(objTestXml.SelectSingleNode("VELTADOR/Test//Group[Properties/Adaptive=1 and not(Properties/AdaptiveBuilt)]"), XmlElement)
                    End If
                    ' Rows that find no group are skipped entirely. Their subitems in table 7 are
                    ' never turned into XML.
                    If (objGroup IsNot Nothing) Then
                        ' The section ID links this row to its subitem rows in table 7 through the
                        ' DataView filter. It also becomes the Key of a nested selection group
                        ' when one is created.
                        Dim iSectionId As Long = Convert.ToInt64(rowSection("AdaptiveSectionID"))
                        Dim section As DataView
                        Dim itIdx As Int32

                        ' When SelectionName is present, a nested selection Group is placed under
                        ' the claimed group. Because objGroup is reassigned at the end of this
                        ' block, every later property and subgroup for this row lands on the
                        ' nested group.
                        If Not rowSection.IsNull("SelectionName") Then
                            Dim objSelectionGroup As XmlElement = objTestXml.CreateElement("Group")
                            Dim properties As XmlElement = objTestXml.CreateElement("Properties")

                            'Ensure that the SetType is "SET"
                            If String.IsNullOrEmpty(VELTADORUtility.GetPropertyValue(objGroup, "SelectionType", "", False)) Then
                                ' The value is only filled in when empty, so a SelectionType
                                ' already present on the group is kept.
                                VELTADORUtility.SetPropertyValue(objGroup, "SelectionType", "SET")
                            End If
                            objSelectionGroup.AppendChild(properties)

                            'AdaptiveSection (SetSize for Random and Runlengths for Sequential should already have been set
                            '                 as part of Sections, but we may want to copy them here to be safe)

                            'AdaptiveSectionSelection
                            groupName = Convert.ToString(rowSection("SelectionName"))
                            ' The nested group is named from SelectionName, not from Name, so its
                            ' name can differ from the outer group's.
                            VELTADORUtility.SetAttributeValue(objSelectionGroup, "Name", groupName)
                            VELTADORUtility.SetAttributeValue(objSelectionGroup, "Key", iSectionId.ToString)
                            VELTADORUtility.SetPropertyValue(objSelectionGroup, "ObjectType", "2")
                            ' The comparison is ordinal. Only the exact value "Random" adds
                            ' Selector, ScorerProgID and ScalingOption; values such as "random" or
                            ' "Sequential" leave those unset.
                            If Convert.ToString(rowSection("SelectionType")).Equals("Random", StringComparison.Ordinal) Then
                                VELTADORUtility.SetPropertyValue(objSelectionGroup, "Selector", "Random")
                                VELTADORUtility.SetPropertyValue(objSelectionGroup, "ScorerProgID", "1")
                                VELTADORUtility.SetPropertyValue(objSelectionGroup, "ScalingOption", "0")
                            End If
                            objGroup.AppendChild(objSelectionGroup)
                            ' The outer group is marked built here because the next line switches
                            ' objGroup to the nested group. The later marker then lands on the
                            ' nested group, and without this line the outer group could be claimed
                            ' again by a following row.
                            VELTADORUtility.SetPropertyValue(objGroup, "AdaptiveBuilt", "1")
                            objGroup = objSelectionGroup
                        End If
                        'AdaptiveSectionSelection (Now transform this to a "Set")

                        'AdaptiveSection
                        For Each column As DataColumn In dsAdaptive.Tables(0).Columns
                            ' Every column of the section table becomes a property of the group,
                            ' including Name, AdaptiveSectionID and SelectionName. AllowBack is
                            ' the exception and is mapped to AllowPrevious, TestID is skipped, and
                            ' null values are not written.
                            If column.ColumnName.Equals("AllowBack", StringComparison.Ordinal) Then
                                ' AllowBack must be non-null. Convert.ToBoolean throws on DBNull.
                                allowBack = Convert.ToBoolean(rowSection(column.Ordinal))
                                If allowBack Then
                                    'Set AllowPrevious=1 in the Set to permit backing up to a prior subsection when everything 
                                    'in a subsection are pretest items.
                                    VELTADORUtility.SetPropertyValue(objGroup, "AllowPrevious", "1")
                                Else
                                    VELTADORUtility.SetPropertyValue(objGroup, "AllowPrevious", "0")
                                End If
                            ElseIf column.ColumnName.Equals("TestID", StringComparison.Ordinal) Then
                                'Do nothing about the test ID
                            ElseIf (rowSection(column.Ordinal) IsNot DBNull.Value) Then
                                ' Values are written with the column name as the property name, so
                                ' a column added to the section table appears as a new property
                                ' without any change here.
                                VELTADORUtility.SetPropertyValue(objGroup, column.ColumnName, Convert.ToString(rowSection(column.Ordinal)))
                            End If
                        Next
                        'AdaptiveSection

                        VELTADORUtility.SetPropertyValue(objGroup, "AdaptiveBuilt", "1")

                        'Subitems (Translations) of the AdaptiveSection
                        section = New DataView(dsAdaptive.Tables(7), "AdaptiveSectionID=" & iSectionId.ToString, "", DataViewRowState.CurrentRows)
                        itIdx = 0
                        ' Each subitem row of this section, in table order, becomes an ObjectType
                        ' 13 Group. It is appended under objGroup, which is the nested selection
                        ' group when one was created.
                        For Each itRow As System.Data.DataRowView In section
                            Dim objSection As XmlElement
                            Dim objProperties As XmlElement

                            itIdx += 1

                            'Group nodes for translations
                            objSection = objTestXml.CreateElement("Group")
                            objProperties = objTestXml.CreateElement("Properties")
                            objSection.AppendChild(objProperties)

                            'AdaptiveSectionScores (translations)
                            VELTADORUtility.SetAttributeValue(objSection, "Key", Convert.ToString(itRow("Key"))) 'Allow NULLS
                            ' Convert.ToString turns a DBNull Name or Key into an empty string, so
                            ' null values produce empty attributes rather than errors.
                            VELTADORUtility.SetAttributeValue(objSection, "Name", Convert.ToString(itRow("Name")))
                            VELTADORUtility.SetPropertyValue(objSection, "ObjectType", "13")
                            VELTADORUtility.SetPropertyValue(objSection, "ScorerProgID", "1")
                            VELTADORUtility.SetPropertyValue(objSection, "ScalingOption", "0")
                            VELTADORUtility.SetPropertyValue(objSection, "GroupedFor", Convert.ToString(itRow("GroupedFor")))   'Allow NULLS
                            ' Only the disallowed case is written. When backing up is allowed, the
                            ' subgroup carries no AllowPrevious of its own.
                            If (Not allowBack) Then
                                VELTADORUtility.SetPropertyValue(objSection, "AllowPrevious", "0")
                            End If
                            ' Handle randomized
                            If (Convert.ToBoolean(itRow("Randomized"))) Then
                                ' The Randomized column on the line above must be non-null, since
                                ' Convert.ToBoolean throws on DBNull.
                                VELTADORUtility.SetPropertyValue(objSection, "Selector", "Random")
                            End If

                            ' There are three cases. With no PassageURID the subgroup stays plain.
                            ' With both PassageURID and FrameURID it only receives URID
                            ' properties. With PassageURID alone, a part item is built and
                            ' embedded in the subgroup.
                            If Not itRow.Row.IsNull("PassageURID") Then
                                If Not itRow.Row.IsNull("FrameURID") Then
                                    'item id here - this is an open response (also has some other associated issues)
                                    VELTADORUtility.SetPropertyValue(objSection, "URID", Convert.ToString(itRow("FrameURID")))		'NOTE: Do not allow NULLS
                                    VELTADORUtility.SetPropertyValue(objSection, "PassageURID", Convert.ToString(itRow("PassageURID")))		'NOTE: Do not allow NULLS
                                Else
                                    ' We want to process this passage group and the test item for this Part
                                    '   also the Passage score.  We will just send an extra item xml
                                    '   fragment to be added to the VELTADORItemCache
                                    If (xmlAdaptiveItems Is Nothing) Then
                                        ' A single Items document is shared across every section
                                        ' and subitem row. It collects whatever
                                        ' BuildAdaptiveItemXml adds to it and is sent to storage
                                        ' once, after the loop.
                                        xmlAdaptiveItems = New XmlDocument
                                        xmlAdaptiveItems.LoadXml("<Items />")
                                    End If
                                    ' The part's own URID is the PassageURID. It is split next so
                                    ' that the owning test's URID can be passed to the item
                                    ' builder.
                                    Dim partUrid As String = Convert.ToString(itRow("PassageURID"))
                                    Dim frameUrid As String = Nothing
                                    Dim TestUrid As String = Nothing
                                    Dim framepackageUrid As String = ""

                                    ' SplitURID fills the three ByRef variables from partUrid.
                                    ' Only TestUrid is used afterwards.
                                    VELTADORUtility.SplitURID(partUrid, frameUrid, TestUrid, framepackageUrid)

                                    ' The fragment is owned by the test document, since objTestXml
                                    ' is passed in, so it can be appended to objSection without
                                    ' importing it.
                                    Dim xmlPart As XmlDocumentFragment = BuildAdaptiveItemXml(objTestXml, TestUrid, partUrid, 0, dsAdaptive, objStorage, LanguageCode, xmlAdaptiveItems)
                                    Dim xmlPartItem As XmlElement
                                    xmlPartItem = xmlAdaptiveItems.CreateElement("Item")
                                    ' Only the first direct child named Item in the fragment gets
                                    ' these sequencing and review properties. They are set before
                                    ' the fragment is attached.
                                    xmlPartItem = CType(xmlPart.SelectSingleNode("Item"), XmlElement)
                                    VELTADORUtility.SetPropertyValue(xmlPartItem, "InitSeq", "0")
                                    VELTADORUtility.SetPropertyValue(xmlPartItem, "CountMe", "0")
                                    VELTADORUtility.SetPropertyValue(xmlPartItem, "SkipOnReview", "0")
                                    VELTADORUtility.SetPropertyValue(xmlPartItem, "ShowInReview", "2")
                                    ' Appending a fragment moves its children into objSection and
                                    ' leaves the fragment empty.
                                    objSection.AppendChild(xmlPart)
                                End If
                            End If
                            Dim iSetId As Long = Convert.ToInt64(itRow("SetID"))
                            Dim pretest As Boolean = Convert.ToBoolean(itRow("Pretest"))

                            ' The subgroup is attached only after all its properties and children
                            ' are set, so it appears complete in document order.
                            objGroup.AppendChild(objSection)
                        Next
                        'Subitems (Translations) of the AdaptiveSection
                    End If
                Next
                'Process the info in the adaptive tables into the Test fragment dom

                'If we have any adaptive items to cache, cache them
                If (xmlAdaptiveItems IsNot Nothing) Then
                    ' Storage receives the outer XML of the Items root, with every part item
                    ' gathered across all sections, in a single call.
                    objStorage.UpdateAdaptiveItems(xmlAdaptiveItems.DocumentElement.OuterXml)
                End If

                ' Add the Strands into the Test Fragment dom
                builder = New System.Text.StringBuilder("<Strands>")
                ' With no strand rows, an empty Strands element is still built and appended.
                If dsAdaptive.Tables(2).Rows.Count > 0 Then
                    For Each rowStrand As System.Data.DataRow In dsAdaptive.Tables(2).Rows
                        ' Each Append that opens an attribute also closes the previous attribute's
                        ' quote. For example, id 5, description "A&B", MinNum 1 and MaxNum 3 give:
                        ' Strand id="5" description="A&amp;B" min="1" max="3".
                        builder.Append("<Strand id=""")
                        builder.Append(Convert.ToString(rowStrand("AdaptiveStrandID")))
                        builder.Append(""" description=""")
                        ' Only Description is attribute-encoded. The other values are appended as
                        ' they are.
                        builder.Append(HttpUtility.HtmlAttributeEncode(Convert.ToString(rowStrand("Description"))))
                        ' Percent bounds are used only when both are present. Otherwise count
                        ' bounds are written, and a null MinNum or MaxNum becomes an empty
                        ' attribute.
                        If (Not rowStrand.IsNull("MinPercent") AndAlso Not rowStrand.IsNull("MaxPercent")) Then
                            Dim minPercent As Decimal = Convert.ToDecimal(rowStrand("MinPercent"))
                            Dim maxPercent As Decimal = Convert.ToDecimal(rowStrand("MaxPercent"))
                            builder.Append(""" minpercent=""")
                            ' StringBuilder.Append of a Decimal formats with the current culture.
                            ' For example, 12.5 is written with that culture's decimal separator.
                            builder.Append(minPercent)
                            builder.Append(""" maxpercent=""")
                            builder.Append(maxPercent)
                        Else
                            builder.Append(""" min=""")
                            builder.Append(Convert.ToString(rowStrand("MinNum")))
                            builder.Append(""" max=""")
                            builder.Append(Convert.ToString(rowStrand("MaxNum")))
                        End If
                        If Not rowStrand.IsNull("AdaptiveStrandParentID") Then
                            builder.Append(""" parent=""")
                            builder.Append(Convert.ToString(rowStrand("AdaptiveStrandParentID")))
                        End If
                        If Not rowStrand.IsNull("AdaptiveSectionID") Then
                            builder.Append(""" section=""")
                            builder.Append(Convert.ToString(rowStrand("AdaptiveSectionID")))
                        End If
                        ' The selection attributes are written only when UsedInSelection is true,
                        ' and that column must be non-null. Each of the four optional values that
                        ' follow is added only when present.
                        If (Convert.ToBoolean(rowStrand("UsedInSelection"))) Then
                            builder.Append(""" sel=""1")
                            If (Not rowStrand.IsNull("StartAbility")) Then
                                builder.Append(""" stabil=""")
                                builder.Append(Convert.ToString(rowStrand("StartAbility")))
                            End If
                            If (Not rowStrand.IsNull("StartInformation")) Then
                                builder.Append(""" stinfo=""")
                                builder.Append(Convert.ToString(rowStrand("StartInformation")))
                            End If
                            If (Not rowStrand.IsNull("CutAbility")) Then
                                builder.Append(""" cut=""")
                                builder.Append(Convert.ToString(rowStrand("CutAbility")))
                            End If
                            If (Not rowStrand.IsNull("LambdaMultiplier")) Then
                                builder.Append(""" lamult=""")
                                builder.Append(Convert.ToString(rowStrand("LambdaMultiplier")))
                            End If
                        End If
                        If (Not rowStrand.IsNull("PretestMin")) Then
                            builder.Append(""" pretestmin=""")
                            builder.Append(Convert.ToString(rowStrand("PretestMin")))
                        End If
                        If (Not rowStrand.IsNull("PretestMax")) Then
                            builder.Append(""" pretestmax=""")
                            builder.Append(Convert.ToString(rowStrand("PretestMax")))
                        End If
                        If (Not rowStrand.IsNull("SetOnly")) Then
                            builder.Append(""" setonly=""")
                            builder.Append(Convert.ToString(rowStrand("SetOnly")))
                        End If
                        ' Closes the quote of the last attribute written and then the element,
                        ' whichever branches ran.
                        builder.Append(""" />")
                    Next
                End If
                builder.Append("</Strands>")

                ' The fragment is created from the test document so that its parsed nodes belong
                ' to it.
                objTestFragment = objTestXml.CreateDocumentFragment()
                ' Setting InnerXml parses the built text. A malformed value here would throw
                ' before anything is appended.
                objTestFragment.InnerXml = builder.ToString

                ' Adds the Strands to the Test Fragments dom
                objTestXml.DocumentElement.AppendChild(objTestFragment)

                ' Reporting groups are processed only when table 4 has rows. Otherwise no Report
                ' element is created at this step.
                If dsAdaptive.Tables(4).Rows.Count > 0 Then

                    'ReportingGroups
                    Dim objReporting As XmlElement = CType(objTestXml.DocumentElement.SelectSingleNode("Report"), XmlElement)
                    ' Report is looked up only as a direct child of the document element, and it
                    ' is created there when missing.
                    If objReporting Is Nothing Then
                        objReporting = objTestXml.CreateElement("Report")
                        objTestXml.DocumentElement.AppendChild(objReporting)
                    End If

                    ' Rows are matched by Name against groups at any depth under Report. A group
                    ' that already exists is reused and has its properties overwritten, and a new
                    ' group gets the defaults below.
                    For Each rowReportingGroup As System.Data.DataRow In dsAdaptive.Tables(4).Rows
                        Dim objGroup As XmlElement
                        Dim objProperties As XmlElement
                        ' The name is placed inside the XPath literal as it stands, so a Name
                        ' containing an apostrophe breaks the expression.
                        Dim groupName As String = Convert.ToString(rowReportingGroup("Name"))
                        objGroup = CType(objTestXml.DocumentElement.SelectSingleNode(String.Concat("Report//Group[@Name='", groupName, "']")), XmlElement)
                        If objGroup Is Nothing Then
                            objGroup = objTestXml.CreateElement("Group")
                            objGroup = CType(objReporting.AppendChild(objGroup), XmlElement)
                            objProperties = objTestXml.CreateElement("Properties")
                            objGroup.AppendChild(objProperties)
                            VELTADORUtility.SetAttributeValue(objGroup, "Name", groupName)
                            ' These are defaults only. GroupType can be overwritten from the row
                            ' below, and ScalingOption becomes 4 when a scale table is built.
                            VELTADORUtility.SetPropertyValue(objGroup, "ScalingOption", "0")
                            VELTADORUtility.SetPropertyValue(objGroup, "GroupType", "2")
                            VELTADORUtility.SetPropertyValue(objGroup, "ScorerProgID", "ITSAddIns.Scorer")
                            VELTADORUtility.SetPropertyValue(objGroup, "Precision", "10")
                        End If
                        If objGroup IsNot Nothing Then
                            ' Convert.ToString writes null ability values as empty properties, not
                            ' as missing ones.
                            VELTADORUtility.SetPropertyValue(objGroup, "RawMaxScore", Convert.ToString(rowReportingGroup("MaxAbility")))
                            VELTADORUtility.SetPropertyValue(objGroup, "RawMinScore", Convert.ToString(rowReportingGroup("MinAbility")))
                            VELTADORUtility.SetPropertyValue(objGroup, "RawCutScore", Convert.ToString(rowReportingGroup("CutAbility")))
                            VELTADORUtility.SetPropertyValue(objGroup, "StartAbility", Convert.ToString(rowReportingGroup("StartAbility")))
                            VELTADORUtility.SetPropertyValue(objGroup, "StartInformation", Convert.ToString(rowReportingGroup("StartInformation")))
                            'Set GroupType, AdaptiveType, SectionTimeout
                            If (Not rowReportingGroup.IsNull("Description")) Then
                                VELTADORUtility.SetPropertyValue(objGroup, "Description", Convert.ToString(rowReportingGroup("Description")))
                            End If
                            If (Not rowReportingGroup.IsNull("GroupType")) Then
                                VELTADORUtility.SetPropertyValue(objGroup, "GroupType", Convert.ToString(rowReportingGroup("GroupType")))
                            End If
                            If (Not rowReportingGroup.IsNull("SectionTimeout")) Then
                                VELTADORUtility.SetPropertyValue(objGroup, "SectionTimeout", Convert.ToString(rowReportingGroup("SectionTimeout")))
                            End If
                            If Not rowReportingGroup.IsNull("ScaleID") Then
                                ' Scaled Scores
                                Dim scales As DataView = New DataView(dsAdaptive.Tables(5), "ScaleID=" & Convert.ToString(rowReportingGroup("ScaleID")), "", DataViewRowState.CurrentRows)
                                ' Each group builds its own text, so tables never carry over from
                                ' one reporting group to the next.
                                Dim textBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()
                                ' A ScaleID with no matching rows in table 5 leaves ScalingOption
                                ' and ScalingTable unchanged.
                                If (scales IsNot Nothing AndAlso scales.Count > 0) Then
                                    ' The flag means a row has already been written, so NewLine
                                    ' goes before every row except the first. For example, rows
                                    ' (0,10,200) and (11,20,300) give "0,10,200", NewLine,
                                    ' "11,20,300".
                                    Dim firstItem As Boolean = False
                                    For Each rowScale As System.Data.DataRowView In scales
                                        If firstItem Then
                                            textBuilder.Append(NewLine)
                                        Else
                                            firstItem = True
                                        End If
                                        ' Commas are written even when a value is null, so every
                                        ' line keeps exactly three positional fields.
                                        If (Not rowScale.Row.IsNull("RawMin")) Then textBuilder.Append(Convert.ToString(rowScale.Row("RawMin")))
                                        textBuilder.Append(",")
                                        If (Not rowScale.Row.IsNull("RawMax")) Then textBuilder.Append(Convert.ToString(rowScale.Row("RawMax")))
                                        textBuilder.Append(",")
                                        If (Not rowScale.Row.IsNull("ScaledScore")) Then textBuilder.Append(Convert.ToString(rowScale.Row("ScaledScore")))
                                    Next
                                    ' Add the scale table to the properties
                                    VELTADORUtility.SetPropertyValue(objGroup, "ScalingOption", "4")
                                    VELTADORUtility.SetPropertyValue(objGroup, "ScalingTable", textBuilder.ToString)
                                End If
                            End If
                            ' Works like the scale table, but reads table 6 filtered by ScoreIntID
                            ' and writes ScoreInterpretationTable. ScalingOption is not changed.
                            If Not rowReportingGroup.IsNull("ScoreIntID") Then
                                ' Score Interpretation
                                Dim scoreInterpretations As DataView = New DataView(dsAdaptive.Tables(6), "ScoreIntID=" & Convert.ToString(rowReportingGroup("ScoreIntID")), "", DataViewRowState.CurrentRows)
                                ' A ScoreIntID with no matching rows writes no
                                ' ScoreInterpretationTable.
                                Dim textBuilder As System.Text.StringBuilder = New StringBuilder()
                                ' NewLine goes between lines, not after the last one, exactly as
                                ' in the scale table.
                                If scoreInterpretations IsNot Nothing AndAlso scoreInterpretations.Count > 0 Then
                                    Dim firstItem As Boolean = False
                                    For Each rowScoreInterpretation As DataRowView In scoreInterpretations
                                        If firstItem Then
                                            textBuilder.Append(NewLine)
                                        Else
                                            firstItem = True
                                        End If

                                        ' The first seven fields are always present and keep their
                                        ' commas even when empty. The four text fields pass
                                        ' through ConvertScoreTableText, while the numeric ones
                                        ' are written raw.
                                        If (Not rowScoreInterpretation.Row.IsNull("LookupMinScore")) Then textBuilder.Append(Convert.ToString(rowScoreInterpretation.Row("LookupMinScore")))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("LookupMaxScore")) Then textBuilder.Append(Convert.ToString(rowScoreInterpretation.Row("LookupMaxScore")))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("Pass")) Then textBuilder.Append(Convert.ToString(rowScoreInterpretation.Row("Pass")))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("LetterGrade")) Then textBuilder.Append(ConvertScoreTableText(Convert.ToString(rowScoreInterpretation.Row("LetterGrade"))))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("Percentile")) Then textBuilder.Append(ConvertScoreTableText(Convert.ToString(rowScoreInterpretation.Row("Percentile"))))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("ScoreText")) Then textBuilder.Append(ConvertScoreTableText(Convert.ToString(rowScoreInterpretation.Row("ScoreText"))))
                                        textBuilder.Append(",")
                                        If (Not rowScoreInterpretation.Row.IsNull("DisplayScore")) Then textBuilder.Append(ConvertScoreTableText(Convert.ToString(rowScoreInterpretation.Row("DisplayScore"))))
                                        ' Score1 and Score2 add a comma only when present, so a
                                        ' line has 7, 8 or 9 fields. If Score1 is null and Score2
                                        ' is set, Score2 fills the eighth position.
                                        If (Not rowScoreInterpretation.Row.IsNull("Score1")) Then
                                            textBuilder.Append(",")
                                            textBuilder.Append(Convert.ToString(rowScoreInterpretation.Row("Score1")))
                                        End If
                                        If (Not rowScoreInterpretation.Row.IsNull("Score2")) Then
                                            textBuilder.Append(",")
                                            textBuilder.Append(Convert.ToString(rowScoreInterpretation.Row("Score2")))
                                        End If
                                    Next
                                    ' Add the score interpretation table to the properties
                                    VELTADORUtility.SetPropertyValue(objGroup, "ScoreInterpretationTable", textBuilder.ToString)
                                End If
                            End If
                            ' Maps SelectionType, and AdaptiveScale where relevant, to
                            ' ScoringType. Random and Sequential give 0. 3PL gives 9 for RIT and
                            ' 10 otherwise. 3PLNR gives 13 for RIT and 14 otherwise. Renvivik
                            ' gives 12. Any other value gives 5 for RIT and 6 otherwise.
                            Select Case Convert.ToString(rowReportingGroup("SelectionType"))
                                ' A null SelectionType or AdaptiveScale converts to an empty
                                ' string. An empty SelectionType falls to Case Else and gives 6,
                                ' because an empty scale is not "RIT".
                                Case "Random", "Sequential"
                                    ' Not Adaptive
                                    VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "0")
                                Case "3PL"
                                    If (Convert.ToString(rowReportingGroup("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal)) Then
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "9")
                                    Else
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "10")
                                    End If
                                Case "3PLNR"
                                    If (Convert.ToString(rowReportingGroup("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal)) Then
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "13")
                                    Else
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "14")
                                    End If
                                Case "Renvivik"
                                    VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "12")
                                Case Else
                                    If (Convert.ToString(rowReportingGroup("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal)) Then
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "5")
                                    Else
                                        VELTADORUtility.SetPropertyValue(objGroup, "ScoringType", "6")
                                    End If
                            End Select
                        End If
                    Next
                End If

                ' Item rows are grouped by runs of the same Name. A batch is flushed whenever the
                ' name changes, so a name that reappears after a different one starts a separate
                ' batch.
                If dsAdaptive.Tables(3).Rows.Count > 0 Then
                    'Adds the Reporting Groups and their  Items to the Test Fragments dom
                    Dim builderReporting As System.Text.StringBuilder = Nothing
                    Dim reportGroupName As String = String.Empty

                    ' Each row contributes only its Key. The group it belongs to comes from the
                    ' current run's name.
                    For Each rowReportingGroupItem As System.Data.DataRow In dsAdaptive.Tables(3).Rows
                        Dim groupName As String = Convert.ToString(rowReportingGroupItem("Name"))
                        ' On the first row the flush receives an empty name and a Nothing builder,
                        ' because nothing has been collected yet.
                        If (Not reportGroupName.Equals(groupName, StringComparison.Ordinal)) Then
                            'First in a Subgroup or the first one
                            AddReportingGroupItems(objTestXml, reportGroupName, builderReporting)
                            builderReporting = New System.Text.StringBuilder
                            reportGroupName = groupName
                        End If
                        ' Key is appended through Append(Object) with no encoding, so it goes into
                        ' the attribute as it stands.
                        builderReporting.Append("<Item Key=""")
                        builderReporting.Append(rowReportingGroupItem("Key"))
                        builderReporting.Append("""/>")
                    Next
                    '' One final one
                    AddReportingGroupItems(objTestXml, reportGroupName, builderReporting)
                End If

                ' The mutated caller document and storage are handed on. Whatever
                ' CreateCachedTestXml returns becomes the result, and FromCache stays False.
                result = CreateCachedTestXml(objTestXml, objStorage)
            End If
        End If
        ' Nothing is returned when storage gave Nothing, zero tables, or two to seven tables.
        Return result
    End Function

#End Region

End Module
