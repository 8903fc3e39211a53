' Exposes one section of a test result to COM callers by joining three sources: a scoring Report
' whose ReportingGroupType supplies counts and scores, the section's XML definition, and the
' result XML document. Two lazy selections drive everything. InitializeSection resolves the report
' group (mrgtGroup), and SelectSection resolves the XML group (mobjSelect) by mstrKey, falling
' back to the top-level group. The SectionXML, Index and Key setters clear these flags so the next
' read re-resolves them. Scoring and SectionXML must be assigned before most reads, and ResultXML
' and StorageObject before result-element, strengths/weaknesses or set-list reads.
Imports System.Collections
Imports System.Text
Imports System.Text.RegularExpressions
Imports VELTADOR.Storage

''' <summary>
''' With ClassInterfaceType.None no class interface is generated for this type, so COM clients reach
''' it through IDispatch or through interfaces it implements.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class SectionObject
    ''' <summary>
    ''' Result document handed to GetResultElement so that timing, DSN and property values are read
    ''' from the result element matching the selected definition group.
    ''' </summary>
    Private mobjXMLResult As Xml.XmlDocument
    ''' <summary>
    ''' Section definition element that SelectSection searches under Props/Group for the group named
    ''' by mstrKey.
    ''' </summary>
    Private mobjSection As Xml.XmlElement
    Private mobjStorage As Storage.IStorage
    ''' <summary>
    ''' mobjGroup is the top-level definition group (the one with no Parent attribute), used as a
    ''' fallback. mobjSelect is the group currently chosen by SelectSection.
    ''' </summary>
    Private mobjGroup, mobjSelect As Xml.XmlElement
    ''' <summary>
    ''' Cached outputs of the ability estimate. They are meaningful only while mblnAbilitySet is
    ''' True, and SelectSection zeroes them whenever it reselects.
    ''' </summary>
    Private mdblAbility, mdblVariance As Decimal
    Private mblnAbilitySet As Boolean = False
    ''' <summary>
    ''' Group name matched by SelectSection's XPath and set by the Index and Key setters.
    ''' </summary>
    Private mstrKey As String
    Private mintIndex As Integer
    ''' <summary>
    ''' False means mobjSelect is stale and SelectSection must search again on the next access.
    ''' </summary>
    Private mblnSelected As Boolean
    ''' <summary>
    ''' Report group behind every score and count property, resolved by InitializeSection, the Index
    ''' setter or the Key setter.
    ''' </summary>
    Private mrgtGroup As Report.ReportingGroupType
    ''' <summary>
    ''' True once mrgtGroup has been resolved. The Index and Key setters set it themselves, so
    ''' InitializeSection will not overwrite their choice with the top-level group.
    ''' </summary>
    Private mblnGroupInitialized As Boolean = False
    ''' <summary>
    ''' Used only as the fallback name when Key is assigned an empty value.
    ''' </summary>
    Private mstrCurrentSection As String
    Private mlngResultId As Long
    Private mobjScoring As Report
    Private mdsStrengthsWeaknesses As DataSet
    ''' <summary>
    ''' AdaptiveSectionID for which msbSWSummary and msbSWDetail were last built. Starting at 0
    ''' means a section whose ID is 0 never triggers a build, and the strings stay empty.
    ''' </summary>
    Private mlngLastAdaptiveSectionID As Long = 0
    ''' <summary>
    ''' Cached strengths/weaknesses strings, rebuilt only when the adaptive section ID changes.
    ''' </summary>
    Private msbSWSummary As New StringBuilder()
    Private msbSWDetail As New StringBuilder()

#Region " Implementation Details "
    ''' <summary>
    ''' Lazily maps the top-level definition group to the report group of the same name. If there is
    ''' no top-level group, mrgtGroup keeps whatever it held before.
    ''' </summary>
    Private Sub InitializeSection()
        If Not mblnGroupInitialized Then
            If Not (mobjGroup Is Nothing) Then
                ' Concatenating with "" makes the argument a String even when GetAttribute returns
                ' an empty value.
                mrgtGroup = mobjScoring.Section("" & mobjGroup.GetAttribute("Name"))
            End If
            ' The flag is set even when no group was found, so the lookup is not retried until
            ' SectionXML resets it.
            mblnGroupInitialized = True
        End If
    End Sub
#End Region

#Region " Storage Object "
    ''' <summary>
    ''' Get or Set the StorageObject object
    ''' </summary>
    ''' <value>StorageObject object</value>
    Friend WriteOnly Property StorageObject() As IStorage
        Set(Value As IStorage)
            ' Storage is used only by GetAdaptiveStrengthsAndWeaknesses and by GetSetList.
            mobjStorage = Value
        End Set
    End Property
#End Region

#Region " SectionCount "
    ''' <summary>
    ''' THis function will recursively count the total number of unique case studies associated with the specified parent element
    ''' </summary>
    ''' <param name="parentElement">This is the parent element of the elements to be processed</param>
    ''' <param name="caseStudyList">This is a list of keys of case studies that is maintained to detect duplicate case studies</param>
    Private Sub CountCaseStudies(parentElement As Xml.XmlElement, caseStudyList As KeyValue)
        ' Searches from the document root rather than under parentElement, linking children to
        ' their parent by the Parent attribute equal to the parent's Key. Case study names are
        ' added as dictionary keys, so a case study that appears under several groups is counted
        ' once.
        Dim sKey As String
        Dim objItems, objGroups As Xml.XmlNodeList
        Dim objItem, objGroup As Xml.XmlElement

        sKey = VELTADORUtility.GetAttributeValue(parentElement, "Key", "")

        'Find all items under the parent that have a case study id
        objItems = parentElement.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & sKey & "' and @CS]")
        For Each objItem In objItems

            ' get the case study and add it to list
            Dim sCaseStudyName As String = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(objItem, "CS", "")

            ' The first occurrence wins, and key and value are the same name.
            If Not caseStudyList.Contains(sCaseStudyName) Then
                caseStudyList(sCaseStudyName) = sCaseStudyName
            End If
        Next objItem

        ' now go through all the child groups and count their case studies
        objGroups = parentElement.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & sKey & "']")
        For Each objGroup In objGroups
            ' recursively gather the child case studies for each group
            CountCaseStudies(objGroup, caseStudyList)
        Next objGroup

    End Sub

    ''' <summary>
    ''' This property will return the total number of child sections
    ''' </summary>
    ''' <value>TOtal number of child sections</value>
    Public ReadOnly Property CountChildSections() As Integer
        Get
            ' Counts only direct child groups of the selected group whose OT is 2. Deeper
            ' descendants are not included.
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                ' find all the item and group objects
                Return mobjSelect.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & VELTADORUtility.GetAttributeValue(mobjSelect, "Key", "") & "' and @OT=2]").Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' This property will return the total number of unique case studies in all groups of a section. If there are duplicate case studies present, they will be counted once
    ''' </summary>
    ''' <value>Total Number of uniuqe case studies in the entire section</value>
    Public ReadOnly Property CaseStudyCount() As Integer
        Get
            ' A new list is made on each read, so the count is recomputed every time and never
            ' cached.
            Dim caseStudyList As KeyValue = New KeyValue()
            SelectSection()
            CountCaseStudies(mobjSelect, caseStudyList)
            Return caseStudyList.Count
        End Get
    End Property

#End Region

#Region " Strengths and weaknesses "

    ''' <summary>
    ''' Walks the result subtree depth first and writes one &lt;item&gt; element per Item. It uses
    ''' AdaptiveItemID from the matching test element, the given section ID, and the item's Strand
    ''' and Correct values (each defaulting to "0"). Any non-Item child is recursed into. For
    ''' example, an item with test ID 12 under section 5, strand A and correct 1 yields &lt;item
    ''' id="12" section="5" strand="A" correct="1" /&gt;.
    ''' </summary>
    Private Sub CreateSWItemList(children As Xml.XmlNodeList, itemXml As StringBuilder, adaptiveSectionId As Long)
        For Each child As Xml.XmlElement In children
            If child.Name.Equals("Item", StringComparison.Ordinal) Then
                Dim testElement As Xml.XmlElement = VELTADORUtility.GetTestElement(child, mobjSection.OwnerDocument, True)

                itemXml.Append("<item id=""")
                itemXml.Append(VELTADORUtility.GetAttributeValue(testElement, "AdaptiveItemID", "0"))
                itemXml.Append(""" section=""")
                itemXml.Append(adaptiveSectionId)
                itemXml.Append(""" strand=""")
                itemXml.Append(VELTADORUtility.GetAttributeValue(child, "Strand", "0"))
                itemXml.Append(""" correct=""")
                itemXml.Append(VELTADORUtility.GetAttributeValue(child, "Correct", "0"))
                itemXml.Append(""" />")
            Else
                CreateSWItemList(VELTADORUtility.GetChildren(child), itemXml, adaptiveSectionId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds both strengths/weaknesses strings from the storage result for the selected group's
    ''' AdaptiveSectionID. It runs only when that ID differs from the last one built, so repeated
    ''' getter calls are cheap. A new ID first clears both builders. An ID of 0 or less then leaves
    ''' them empty.
    ''' </summary>
    Private Sub InitializeStrengthsWeaknesses()
        SelectSection()

        If (mobjSelect Is Nothing = False) Then
            ' A non-numeric AdaptiveSectionID makes Convert.ToInt64 throw here.
            Dim newLastSectionID As Long = Convert.ToInt64(VELTADORUtility.GetAttributeValue(mobjSelect, "AdaptiveSectionID", "0"))

            If newLastSectionID <> mlngLastAdaptiveSectionID Then
                msbSWSummary = New StringBuilder()
                msbSWDetail = New StringBuilder()

                If newLastSectionID > 0 Then
                    ' The whole item list is wrapped in one <items> root before being passed to
                    ' storage.
                    Dim itemXML As New StringBuilder("<items>")

                    CreateSWItemList(VELTADORUtility.GetChildren(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True)), itemXML, newLastSectionID)

                    itemXML.Append("</items>")

                    mdsStrengthsWeaknesses = mobjStorage.GetAdaptiveStrengthsAndWeaknesses(itemXML.ToString())

                    If mdsStrengthsWeaknesses IsNot Nothing Then
                        ' Requires exactly one table with at least one row. Otherwise both strings
                        ' stay empty, and the ID is still recorded below.
                        If mdsStrengthsWeaknesses.Tables.Count = 1 AndAlso mdsStrengthsWeaknesses.Tables(0).Rows.Count > 0 Then
                            ' Sorting by Strand, then Objective, keeps each strand's rows
                            ' together. The loop depends on this, because it closes a strand only
                            ' when the strand value changes.
                            Dim temp As New DataView(mdsStrengthsWeaknesses.Tables(0), Nothing, "Strand,Objective", DataViewRowState.CurrentRows)

                            If temp IsNot Nothing AndAlso temp.Count > 0 Then
                                ' For rows (A,1,O1), (A,3,O2), (B,2,O3) with descriptions d1..d3,
                                ' the summary becomes "A||||O1||O2~~B||O3||||". The detail becomes
                                ' "A||~~B||O3::d3&&A||O1::d1~~B||&&A||O2::d2~~B||".
                                Dim prevStrand As String = ""
                                Dim strandDetail As New StringBuilder()
                                Dim strengthDetail As New StringBuilder()
                                Dim weaknessDetail As New StringBuilder()
                                Dim itemStrands As New StringBuilder()
                                Dim itemStrengths As New StringBuilder()
                                Dim itemWeaknesses As New StringBuilder()
                                Dim hasStrength As Boolean = False
                                Dim hasWeakness As Boolean = False
                                Dim hasStrand As Boolean = False

                                For Each row As DataRowView In temp
                                    Dim strand As String = Convert.ToString(row.Row("Strand"))
                                    Dim strengthLevel As Long = Convert.ToInt64(row.Row("StrengthLevel"))
                                    Dim objective As String = Convert.ToString(row.Row("Objective"))
                                    Dim objDescription As String = Convert.ToString(row.Row("ObjectiveDescription"))

                                    ' A new strand closes the previous one. Its summary entry is
                                    ' strand||level-2 objectives||level-1 objectives||level-3
                                    ' objectives, with strands separated by "~~".
                                    If strand.Equals(prevStrand, StringComparison.Ordinal) = False Then
                                        ' Skips the flush on the first row, when there is no
                                        ' previous strand yet.
                                        If prevStrand.Length > 0 Then
                                            If msbSWSummary.Length > 0 Then
                                                msbSWSummary.Append("~~")
                                            End If

                                            msbSWSummary.Append(prevStrand)
                                            msbSWSummary.Append("||")
                                            msbSWSummary.Append(strandDetail.ToString())
                                            msbSWSummary.Append("||")
                                            msbSWSummary.Append(strengthDetail.ToString())
                                            msbSWSummary.Append("||")
                                            msbSWSummary.Append(weaknessDetail.ToString())
                                        End If

                                        prevStrand = strand
                                        strandDetail = New StringBuilder()
                                        strengthDetail = New StringBuilder()
                                        weaknessDetail = New StringBuilder()

                                        ' The "~~" separator is written to all three detail lists
                                        ' at once, so their strand entries stay aligned one for
                                        ' one.
                                        If itemStrands.Length > 0 Then
                                            itemStrands.Append("~~")
                                            itemStrengths.Append("~~")
                                            itemWeaknesses.Append("~~")
                                        End If

                                        itemStrands.Append(strand)
                                        itemStrands.Append("||")
                                        itemStrengths.Append(strand)
                                        itemStrengths.Append("||")
                                        itemWeaknesses.Append(strand)
                                        itemWeaknesses.Append("||")

                                        ' These flags reset per strand so that ",," is written
                                        ' only between objectives of the same strand.
                                        hasStrength = False
                                        hasWeakness = False
                                        hasStrand = False
                                    End If

                                    ' Level 1 goes to the strengths lists, level 2 to the strand
                                    ' lists, and level 3 to the weaknesses lists. Any other level
                                    ' is ignored.
                                    Select Case strengthLevel
                                        Case 1
                                            If strengthDetail.Length > 0 Then
                                                strengthDetail.Append(",,")
                                            End If

                                            strengthDetail.Append(objective)

                                            If hasStrength Then
                                                itemStrengths.Append(",,")
                                            End If

                                            itemStrengths.Append(objective)
                                            itemStrengths.Append("::")
                                            itemStrengths.Append(objDescription)

                                            hasStrength = True
                                        Case 2
                                            If strandDetail.Length > 0 Then
                                                strandDetail.Append(",,")
                                            End If

                                            strandDetail.Append(objective)

                                            If hasStrand Then
                                                itemStrands.Append(",,")
                                            End If

                                            itemStrands.Append(objective)
                                            itemStrands.Append("::")
                                            itemStrands.Append(objDescription)
                                            hasStrand = True
                                        Case 3
                                            If weaknessDetail.Length > 0 Then
                                                weaknessDetail.Append(",,")
                                            End If

                                            weaknessDetail.Append(objective)

                                            If hasWeakness Then
                                                itemWeaknesses.Append(",,")
                                            End If

                                            itemWeaknesses.Append(objective)
                                            itemWeaknesses.Append("::")
                                            itemWeaknesses.Append(objDescription)

                                            hasWeakness = True
                                    End Select
                                Next

                                ' The loop flushes a strand only when the next one starts, so the
                                ' last strand is written here.
                                If msbSWSummary.Length > 0 Then
                                    msbSWSummary.Append("~~")
                                End If

                                msbSWSummary.Append(prevStrand)
                                msbSWSummary.Append("||")
                                msbSWSummary.Append(strandDetail.ToString())
                                msbSWSummary.Append("||")
                                msbSWSummary.Append(strengthDetail.ToString())
                                msbSWSummary.Append("||")
                                msbSWSummary.Append(weaknessDetail.ToString())

                                ' The detail string is the strand, strength and weakness lists
                                ' joined by "&&", in that order.
                                msbSWDetail.Append(itemStrands)
                                msbSWDetail.Append("&&")
                                msbSWDetail.Append(itemStrengths)
                                msbSWDetail.Append("&&")
                                msbSWDetail.Append(itemWeaknesses)
                            End If
                        End If
                    End If
                End If

                ' The ID is recorded even when storage returned nothing, so no rebuild happens
                ' until the selected section's ID changes.
                mlngLastAdaptiveSectionID = newLastSectionID
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both getters share one build, so calling the detail getter after the summary getter reuses
    ''' the cached strings.
    ''' </summary>
    Public Function GetStrengthWeaknessSummary() As String
        InitializeStrengthsWeaknesses()
        Return msbSWSummary.ToString()
    End Function

    Public Function GetStrengthWeaknessDetail() As String
        InitializeStrengthsWeaknesses()
        Return msbSWDetail.ToString()
    End Function

#End Region
    Friend Property ResultID() As Long
        Get
            Return mlngResultId
        End Get
        Set(Value As Long)
            mlngResultId = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Count, IndexFromOriginal, the Index and Key setters, or any property that
    ''' calls InitializeSection, since they all dereference it.
    ''' </summary>
    Friend Property Scoring() As Report
        Get
            Return mobjScoring
        End Get
        Set(Value As Report)
            mobjScoring = Value
        End Set
    End Property


    ''' <summary>
    ''' This is the number of sections in the whole report, not the number of child sections of this
    ''' one.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return mobjScoring.SectionCount
        End Get
    End Property

    Public WriteOnly Property CurrentSection() As String
        Set(Value As String)
            mstrCurrentSection = Value
        End Set
    End Property

    Friend WriteOnly Property ResultXML() As Xml.XmlDocument
        Set(Value As Xml.XmlDocument)
            mobjXMLResult = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing the definition resets both lazy flags, so the report group and the XML group are
    ''' re-resolved on the next read. mlngLastAdaptiveSectionID is not reset, so a new section with
    ''' the same adaptive ID reuses the cached strengths/weaknesses strings.
    ''' </summary>
    Public WriteOnly Property SectionXML() As Xml.XmlElement
        Set(Value As Xml.XmlElement)
            mobjSection = Value
            mobjGroup = Value.SelectSingleNode("Props/Group[not(@Parent)]")
            mblnGroupInitialized = False
            mblnSelected = False
        End Set
    End Property

    ''' <summary>
    ''' Translates an index as given in the original order into the report's section index.
    ''' </summary>
    Public Function IndexFromOriginal(ByVal intIndex As Integer) As Integer
        Return mobjScoring.GetSectionIndexByOriginalIndex(intIndex)
    End Function


    ''' <summary>
    ''' Selecting by position takes the report group's name as the key. It marks the group as
    ''' initialized, so InitializeSection keeps this choice rather than the top-level group.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return mintIndex
        End Get
        Set(Value As Integer)
            mintIndex = Value
            mrgtGroup = mobjScoring.Section(Value)
            mstrKey = mrgtGroup.Name
            mblnSelected = False
            mblnGroupInitialized = True
        End Set
    End Property

    Public Property Key() As String
        Get
            Return mstrKey
        End Get
        Set(Value As String)
            ' Acts only when no key is set yet or the value differs, so assigning the same key
            ' keeps the current selection and its caches.
            If String.IsNullOrEmpty(mstrKey) OrElse mstrKey.Equals(Value, StringComparison.Ordinal) = False Then
                ' An empty value falls back to CurrentSection, then to the top-level group's name,
                ' and finally to section index 0. For example, Key = "" with CurrentSection "Math"
                ' selects the report section named Math.
                If String.IsNullOrEmpty(Value) Then
                    mstrKey = mstrCurrentSection
                Else
                    mstrKey = Value
                End If
                If Not String.IsNullOrEmpty(mstrKey) Then
                    mintIndex = mobjScoring.GetSectionIndexByName(mstrKey)
                ElseIf Not (mobjGroup Is Nothing) Then
                    mstrKey = "" & mobjGroup.GetAttribute("Name")
                    mintIndex = mobjScoring.GetSectionIndexByName(mstrKey)
                Else
                    mintIndex = 0
                End If
                mrgtGroup = mobjScoring.Section(mintIndex)
                mblnGroupInitialized = True
                mblnSelected = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from the result element and round-tripped through Int32, so "0090" comes back as "90".
    ''' A non-numeric value throws. With no selected group the result is an empty string.
    ''' </summary>
    Public ReadOnly Property MaxTime() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "MaxTime", "0")))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property MaxCommentTime() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "MCT", "0")))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike MaxTime, MinTime is read from the definition group rather than the result element.
    ''' </summary>
    Public ReadOnly Property MinTime() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjSelect, "MinTime", "0")))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Elapsed time is MaxTime minus TimeRemaining, both from the result element, formatted by
    ''' GetTimeFromMilliseconds. For example, 3600000 - 600000 gives 3000000, or 50 minutes.
    ''' </summary>
    Public ReadOnly Property TimeUsedHoursMinutes() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "MaxTime", "0")) -
                                                          Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "TimeRemaining", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' A missing TimeRemaining attribute reads as zero.
    ''' </summary>
    Public ReadOnly Property TimeRemaining() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "TimeRemaining", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' As with TimeRemaining, a missing CTR attribute reads as zero.
    ''' </summary>
    Public ReadOnly Property CommentTimeRemaining() As String
        Get
            SelectSection()
            If (mobjSelect Is Nothing = False) Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "CTR", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading Variance triggers the cached ability estimate first.
    ''' </summary>
    Public ReadOnly Property Variance() As Double
        Get
            SetAbility()
            Return mdblVariance
        End Get
    End Property

    ''' <summary>
    ''' Returns the square root of the reciprocal of Variance, so a variance of 4 gives 0.5. A
    ''' variance of zero or less, including when there is no selected group, gives 1.
    ''' </summary>
    Public ReadOnly Property StandardError() As Double
        Get
            If (Variance > 0) Then
                Return Math.Sqrt(1 / Variance)
            Else
                Return 1
            End If
        End Get
    End Property

    ''' <summary>
    ''' SelectSection runs first because a reselection clears mblnAbilitySet. The estimate then runs
    ''' at most once per selection. Missing attributes default to a RIT scale, Rasch selection, an
    ''' ability range of -3 to 3, and NumToSeed 0. mdblAbility and mdblVariance are passed to
    ''' Utility.EstimateAbility, the only place in this class that can give them non-zero values.
    ''' </summary>
    Private Sub SetAbility()
        Dim dblDummy As Decimal

        SelectSection()
        If Not mblnAbilitySet Then
            mdblAbility = 0
            If (mobjSelect Is Nothing = False) Then
                Dim scale As String = VELTADORUtility.GetAttributeValue(mobjSelect, "AdaptiveScale", "RIT")
                Dim selectionType As String = VELTADORUtility.GetAttributeValue(mobjSelect, "SelectionType", "Rasch")
                Dim minAbility As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(mobjSelect, "MinAbility", "-3"))
                Dim maxAbility As Decimal = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(mobjSelect, "MaxAbility", "3"))
                Dim isRIT As Boolean = scale.Equals("RIT", StringComparison.Ordinal)
                Dim numToSee As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjSelect, "NumToSeed", "0"))

                Utility.EstimateAbility(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), mobjSelect, isRIT, numToSee, mdblAbility, dblDummy, mdblVariance, 0.5D, selectionType, minAbility, maxAbility)
            End If
            ' Set even when no group was selected, so ability stays 0 and the estimate is not
            ' retried until the selection changes.
            mblnAbilitySet = True
        End If
    End Sub

    Public ReadOnly Property Ability() As Double
        Get
            SetAbility()
            Return mdblAbility
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            InitializeSection()
            Return mrgtGroup.Name
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            InitializeSection()
            Return mrgtGroup.Description
        End Get
    End Property

    Public ReadOnly Property NumScorable() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalScorable
        End Get
    End Property

    ''' <summary>
    ''' NumCountable and NumQuestions both return TotalQuestions.
    ''' </summary>
    Public ReadOnly Property NumCountable() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalQuestions
        End Get
    End Property

    Public ReadOnly Property NumQuestions() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalQuestions
        End Get
    End Property

    Public ReadOnly Property NumComplete() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalCompleted
        End Get
    End Property

    ''' <summary>
    ''' For example, 20 questions with 15 completed gives 5.
    ''' </summary>
    Public ReadOnly Property NumIncomplete() As Integer
        Get
            Return NumQuestions - NumComplete
        End Get
    End Property

    Public ReadOnly Property NumIncorrect() As Integer
        Get
            InitializeSection()
            Return (mrgtGroup.TotalIncorrect)
        End Get
    End Property


    Public ReadOnly Property NumScorableComplete() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalScorableCompleted
        End Get
    End Property

    ''' <summary>
    ''' For example, 12 scorable items with 9 completed gives 3.
    ''' </summary>
    Public ReadOnly Property NumScorableIncomplete() As Integer
        Get
            Return NumScorable - NumScorableComplete
        End Get
    End Property

    Public ReadOnly Property NumNotVisited() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalNotVisited
        End Get
    End Property

    Public ReadOnly Property NumScorableNotVisited() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalScorableNotVisited
        End Get
    End Property

    Public ReadOnly Property NumScorableSkipped() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalScorableSkipped
        End Get
    End Property

    Public ReadOnly Property NumSkipped() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalSkipped
        End Get
    End Property

    Public ReadOnly Property NumPretest() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalPretest
        End Get
    End Property

    Public ReadOnly Property NumUnscored() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalUnscored
        End Get
    End Property

    ''' <summary>
    ''' Scorable total minus incorrect. For example, 10 scorable items with 3 incorrect gives 7.
    ''' </summary>
    Public ReadOnly Property NumCorrect() As Integer
        Get
            InitializeSection()
            Return NumScorable - mrgtGroup.TotalIncorrect
        End Get
    End Property

    Public ReadOnly Property Pass() As Boolean
        Get
            InitializeSection()
            Return mrgtGroup.Pass
        End Get
    End Property

    Public ReadOnly Property PassFailText() As String
        Get
            InitializeSection()
            If mrgtGroup.Pass Then
                Return "Pass"
            Else
                Return "Fail"
            End If
        End Get
    End Property

    Public ReadOnly Property Percentile() As String
        Get
            InitializeSection()
            Return mrgtGroup.Percentile
        End Get
    End Property

    Public ReadOnly Property RawMinScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.RawMinScore)
        End Get
    End Property

    Public ReadOnly Property RawCutScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.RawCutScore)
        End Get
    End Property

    Public ReadOnly Property RawMaxScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.RawMaxScore)
        End Get
    End Property

    Public ReadOnly Property RawScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.RawScore)
        End Get
    End Property

    Public ReadOnly Property MinScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.ScaledMinScore)
        End Get
    End Property

    Public ReadOnly Property CutScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.ScaledCutScore)
        End Get
    End Property

    Public ReadOnly Property MaxScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.ScaledMaxScore)
        End Get
    End Property

    Public ReadOnly Property Score() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.ScaledScore)
        End Get
    End Property

    Public ReadOnly Property PercentScore() As Double
        Get
            InitializeSection()
            Return CDbl(mrgtGroup.PercentScore)
        End Get
    End Property

    Public ReadOnly Property NumGuessed() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalItemsGuessed
        End Get
    End Property

    Public ReadOnly Property NumMarkedForComment As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalItemsMarkedForComment
        End Get
    End Property

    ''' <summary>
    ''' The ratio is rounded to two decimals by Utility.Round before scaling, so 3 guessed out of 7
    ''' questions gives 0.43 and then 43. Zero questions returns 0 instead of dividing.
    ''' </summary>
    Public ReadOnly Property PercentGuessed() As Double
        Get
            InitializeSection()
            If mrgtGroup.TotalQuestions > 0 Then
                Return Utility.Round(Decimal.Divide(Convert.ToDecimal(mrgtGroup.TotalItemsGuessed), Convert.ToDecimal(mrgtGroup.TotalQuestions)), 2, 1) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property NumGuessedAndCorrect() As Integer
        Get
            InitializeSection()
            Return mrgtGroup.TotalItemsGuessedAndCorrect
        End Get
    End Property

    Public ReadOnly Property PercentCorrect() As Double
        Get
            InitializeSection()
            Return mrgtGroup.PercentCorrect
        End Get
    End Property


    ''' <summary>
    ''' Same shape as PercentGuessed, but the numerator counts guessed items that were also correct.
    ''' For example, 2 of 8 questions gives 0.25, then 25.
    ''' </summary>
    Public ReadOnly Property PercentGuessedAndCorrect() As Double
        Get
            InitializeSection()
            If mrgtGroup.TotalQuestions > 0 Then
                Return Utility.Round(Decimal.Divide(Convert.ToDecimal(mrgtGroup.TotalItemsGuessedAndCorrect), Convert.ToDecimal(mrgtGroup.TotalQuestions)), 2, 1) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The denominator here is the guessed items, not all questions, so 2 correct of 3 guessed
    ''' gives 0.67, then 67. No guesses returns 0.
    ''' </summary>
    Public ReadOnly Property PercentCorrectOfGuessed() As Double
        Get
            InitializeSection()
            If mrgtGroup.TotalItemsGuessed > 0 Then
                Return Utility.Round(Decimal.Divide(Convert.ToDecimal(mrgtGroup.TotalItemsGuessedAndCorrect), Convert.ToDecimal(mrgtGroup.TotalItemsGuessed)), 2, 1) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Scans children in document order and descends into groups. An item counts when CountMe is
    ''' absent or 1 and OT is 4, and its Seq becomes the result. The first positive value stops the
    ''' scan, so a nested group returning 0 lets the search continue with its siblings. An
    ''' unparsable Seq counts as 0.
    ''' </summary>
    Private Function FirstQuestionNumber(ByVal parentGroup As Xml.XmlElement) As Integer
        Dim enGroup, enItem As IEnumerator
        Dim objChild As Xml.XmlElement
        Dim intResult As Integer

        enGroup = VELTADORUtility.GetChildren(parentGroup).GetEnumerator
        intResult = 0
        While enGroup.MoveNext
            objChild = enGroup.Current
            If objChild.Name = "Group" Then
                intResult = FirstQuestionNumber(objChild)
            ElseIf VELTADORUtility.GetAttributeValue(objChild, "CountMe", "1") = "1" Then
                If VELTADORUtility.GetAttributeValue(objChild, "OT", "0") = "4" Then
                    If Integer.TryParse(VELTADORUtility.GetAttributeValue(objChild, "Seq", "0"), intResult) = False Then
                        intResult = 0
                    End If
                End If
            End If
            If intResult > 0 Then
                Exit While
            End If
        End While
        Return intResult
    End Function

    ''' <summary>
    ''' Starts the search from the result element of the selected group, and returns 0 when no group
    ''' is selected.
    ''' </summary>
    Public Function FirstQuestionNumber() As Integer
        SelectSection()
        If (mobjSelect Is Nothing = False) Then
            Return FirstQuestionNumber(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Mirror of FirstQuestionNumber. It walks children from last to first, so the first positive
    ''' Seq found is the highest-placed countable item.
    ''' </summary>
    Private Function LastQuestionNumber(ByVal parentGroup As Xml.XmlElement) As Integer
        Dim enGroup, enItems As Xml.XmlNodeList
        Dim objChild As Xml.XmlElement
        Dim intResult As Integer

        enGroup = VELTADORUtility.GetChildren(parentGroup)
        intResult = 0
        For intIndex As Integer = (enGroup.Count - 1) To 0 Step -1
            objChild = enGroup(intIndex)
            If objChild.Name = "Group" Then
                intResult = LastQuestionNumber(objChild)
            ElseIf VELTADORUtility.GetAttributeValue(objChild, "CountMe", "1") = "1" Then
                If VELTADORUtility.GetAttributeValue(objChild, "OT", "0") = "4" Then
                    If Integer.TryParse(VELTADORUtility.GetAttributeValue(objChild, "Seq", "0"), intResult) = False Then
                        intResult = 0
                    End If
                End If
            End If
            If intResult > 0 Then
                Exit For
            End If
        Next intIndex
        Return intResult
    End Function

    Public Function LastQuestionNumber() As Integer
        SelectSection()
        If (mobjSelect Is Nothing = False) Then
            Return LastQuestionNumber(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' An item qualifies when OT is 4, CountMe is absent or 1, and NoNavigation is absent or 0. The
    ''' query, with its %parent% token, is passed unchanged to CountChildElementsMatchingQuery
    ''' together with mobjSelect.
    ''' </summary>
    Public Function CountPossibleItems() As Integer
        SelectSection()
        If (mobjSelect Is Nothing = False) Then
            Return (VELTADORUtility.CountChildElementsMatchingQuery(mobjSelect, "Result/Props/Item[@Parent='%parent%' and @OT=4 and (not(@CountMe) or @CountMe=1) and (not(@NoNavigation) or @NoNavigation=0)]"))
        Else
            Return 0
        End If

    End Function

    ' Redirect to the current group.
    Default Public Overloads Property Properties(ByVal propertyName As String) As String
        Get
            ' The result element's attribute takes priority, and the definition group's attribute
            ' is the fallback. If neither exists the value is Nothing rather than an empty string,
            ' so callers can tell a missing attribute from an empty one.
            SelectSection()
            Dim strValue As String = Nothing
            Dim objAttribute As Xml.XmlAttribute

            Dim objResultElement As Xml.XmlElement = VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True)
            If (objResultElement Is Nothing = False) Then
                objAttribute = objResultElement.GetAttributeNode(propertyName)
                If (objAttribute Is Nothing = False) Then
                    strValue = objAttribute.Value
                End If
            End If

            If (strValue Is Nothing) AndAlso (mobjSelect Is Nothing = False) Then
                objAttribute = mobjSelect.GetAttributeNode(propertyName)
                If (objAttribute Is Nothing = False) Then
                    strValue = objAttribute.Value
                End If
            End If
            Return strValue
        End Get
        Set(Value As String)
            ' Writes go only to the result element, so the definition group is never changed
            ' through this property.
            SelectSection()
            VELTADORUtility.SetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), propertyName, Value)
        End Set
    End Property

    Public Function GetSetList() As String
        SelectSection()
        ' The set list is looked up by the definition group's Name together with this result's ID,
        ' using the storage object.
        Return Sets.GetSetList(VELTADORUtility.GetAttributeValue(mobjSelect, "Name", ""), Me.ResultID, mobjStorage)
    End Function

    Public ReadOnly Property Standard() As String
        Get
            SelectSection()
            ' Read from the definition group, not the result element.
            Return VELTADORUtility.GetAttributeValue(mobjSelect, "Standard", "")
        End Get
    End Property

    ''' <summary>
    '''   Returns VeltadorSystem Dynamic Section name for section. Generated from standards, learning objectives, depth of knowledge, school year, etc.
    ''' </summary>
    Public Property DynamicSectionName() As String
        Get
            ' Read and written on the result element, so a value set here is stored with the
            ' result document.
            SelectSection()
            Return VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "DSN", "")
        End Get
        Set(value As String)
            SelectSection()
            VELTADORUtility.SetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjXMLResult, True), "DSN", value)
        End Set
    End Property

    ''' <summary>
    ''' Searches the definition for the group whose Name matches mstrKey. If none matches, including
    ''' when the key is unset and the predicate becomes Name='', the top-level group is used. It
    ''' reruns only after SectionXML, Index or Key clear mblnSelected.
    ''' </summary>
    Private Sub SelectSection()
        If Not mblnSelected Then
            mobjSelect = mobjSection.SelectSingleNode("Props/Group[@Name='" + mstrKey + "']")
            If (mobjSelect Is Nothing) Then
                ' If the group cannot be found, use the top-level group.
                mobjSelect = mobjGroup
            End If
            ' A new selection invalidates the ability estimate, so its cache flag and values are
            ' cleared here together.
            mblnAbilitySet = False
            mblnSelected = True
            mdblVariance = 0
            mdblAbility = 0
        End If
    End Sub

End Class
