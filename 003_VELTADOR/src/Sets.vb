' Loads a selected set of test content into a running test and wires it under a caller's group.
' The constructor only stores the per-test settings. SelectNext does the work when the result
' group's NumDel is zero. It asks storage to choose a set and loads that set's test XML. It copies
' the set's elements into the test document, builds a result XML for the set, and copies that into
' the result document. In both copies, elements parented to the set's top group are re-parented to
' the caller's group. Sequence counters and scoring are then advanced, so a second call for the
' same group does nothing while NumDel is nonzero. GetSetList is a static pass-through to storage.
Imports System.Xml
Imports VELTADOR.Storage
Imports ITS.Extensions

Public Class Sets
  Private _ProgramID As Long
  Private _FormName As String
  Private _FormID As Long
  Private _EventID As Long
  Private _Language As String
  Private _TimeFactor As Double
  Private _IgnoreCache As Boolean
  Private _StorageObject As IStorage
  Private _TestOptions As Long
  Private _TestOverrides As Long
  Private _CandidateID As Long
  ''' <summary>
  ''' Passed to Utility.GetTest as the definition XML version whenever a set's test XML is loaded.
  ''' </summary>
  Private _DefintionXmlVersion As Short

  ''' <summary>
  ''' Stores values only; nothing is validated or loaded until SelectNext runs.
  ''' </summary>
  Public Sub New(ByVal ProgramID As Long, ByVal FormName As String, ByVal FormID As Long, ByVal IgnoreCache As Boolean, _
  ByVal Language As String, ByVal TimeFactor As Double, ByVal StorageObject As IStorage, _
  ByVal TestOptions As Long, ByVal CandidateID As Long, ByVal TestOverrides As Long, ByVal EventID As Long, _
  ByVal DefinitionXmlVersion As Short)
    _ProgramID = ProgramID
    _FormName = FormName
    _FormID = FormID
    _EventID = EventID
    _IgnoreCache = IgnoreCache
    _Language = Language
    _TimeFactor = TimeFactor
    _StorageObject = StorageObject
    _TestOptions = TestOptions
    _TestOverrides = TestOverrides
    _CandidateID = CandidateID
    _DefintionXmlVersion = DefinitionXmlVersion
  End Sub

  ''' <summary>
  ''' Shared and uses no instance state, so it can be called before any Sets exists.
  ''' </summary>
  Public Shared Function GetSetList(ByVal sectionName As String, ByVal resultId As Long, ByVal storageObject As IStorage) As String
    Return storageObject.GetSetList(sectionName, resultId)
  End Function
  ''' <summary>
  '''   Selects the next set for the group through the storage object, loads the test XML of the selected set and inserts its elements into the test and result XML documents
  ''' </summary>
  ''' <param name="testGroup">  Element containing the SSG, SSE and SSI for a particular set </param>
  ''' <param name="resultGroup"> Current element </param>
  ''' <param name="scoring"> Used for page scoring </param>
  ''' <param name="resultId"> The result id used in SelectSet </param>
  ''' <returns> The next set element or nothing when there are no more sets to be selected </returns>
  Public Function SelectNext(ByVal testGroup As XmlElement, ByVal resultGroup As XmlElement, ByVal scoring As Report, ByVal resultId As Long) As XmlElement
    Dim NumDel As Integer
    ' A nonzero NumDel means a set has already been inserted under this group, so everything is
    ' skipped and Nothing is returned. A missing attribute counts as 0.
    NumDel = Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(resultGroup, "NumDel", "0"))

    Dim currentGroup As XmlElement = Nothing
    If NumDel = 0 Then
      Dim testXML As XmlDocument = testGroup.OwnerDocument
      Dim resultXML As XmlDocument = resultGroup.OwnerDocument
      Dim strTestGroupName As String = Storage.VELTADORUtility.GetAttributeValue(testGroup, "Name", "")
      Dim strNewParentKey As String = Storage.VELTADORUtility.GetAttributeValue(testGroup, "Key", "")
      Dim strOldDSN As String = Storage.VELTADORUtility.GetAttributeValue(resultGroup, "DSN", "")
      ' The set-selection state lives on the result document element. Missing SSE and SSI count as
      ' 0, and a missing SSD becomes DateTime.MinValue.
      Dim ssg As String = Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "SSG", "")
      Dim sse As Long = Convert.ToInt64(Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "SSE", "0"))
      Dim ssi As Long = Convert.ToInt64(Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "SSI", "0"))
      Dim ssd As DateTime = Convert.ToDateTime(Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "SSD", DateTime.MinValue.ToString()), System.Globalization.CultureInfo.InvariantCulture)
      Dim strDSN As String = strOldDSN
      Dim strSSN As String = Nothing


      Me._StorageObject.SelectSet(resultId, strTestGroupName, ssg, sse, ssi, ssd, strDSN, strSSN)

      ' If SelectSet leaves either name as Nothing, no set is loaded and Nothing is returned.
      If strDSN IsNot Nothing AndAlso strSSN IsNot Nothing Then
        ' Fresh collectors share the scoring navigator. What they gather during GetTest is merged
        ' into scoring at the end.
        Dim reporting As New Report()
        reporting.WeakNavigator = scoring.WeakNavigator
        Dim conditionalLoad As New ConditionalResultLoad()
        conditionalLoad.WeakNavigator = scoring.WeakNavigator

        Dim selectedTestXML As XmlDocument = Utility.GetTest(Me._StorageObject, strSSN, Me._ProgramID, conditionalLoad, Me._DefintionXmlVersion, Me._Language, reporting, "", 0, Me._FormID, 0, Me._TimeFactor, 0)

        ' The set's top group has no Parent. Its Key identifies which copied elements must be
        ' re-parented, and the query skips that group itself.
        Dim selectedTestGroup As XmlElement = CType(selectedTestXML.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
        Dim strParentKey As String = Storage.VELTADORUtility.GetAttributeValue(selectedTestGroup, "Key", "")
        Dim selectedTestGroupChildElements As XmlNodeList = selectedTestXML.DocumentElement.SelectNodes("Props/*[@Parent]")

        Dim insertGroup As XmlElement = CType(testXML.DocumentElement.SelectSingleNode("Props"), XmlElement)
        Storage.VELTADORUtility.SetAttributeValue(resultGroup, "DSN", strDSN)
        For Each testElement As XmlElement In selectedTestGroupChildElements
          Dim strChildKey As String = Storage.VELTADORUtility.GetAttributeValue(testElement, "Key", "")
          Dim strParent As String = Storage.VELTADORUtility.GetAttributeValue(testElement, "Parent", "")
          ' ImportNode deep-copies into the test document. Only direct children of the set's top
          ' group are moved, for example Parent="K7" becomes the caller's "G2", while Parent="K9"
          ' stays, keeping nested links intact.
          Dim child As XmlElement = CType(testXML.ImportNode(testElement, True), XmlElement)
          If (strParent.Equals(strParentKey, StringComparison.Ordinal)) Then
            Storage.VELTADORUtility.SetAttributeValue(child, "Parent", strNewParentKey)
          End If
          insertGroup.AppendChild(child)
        Next testElement

        ' Put on the set's own top group so the result-building step, which reads this document
        ' through the navigator, sees the caller's Selector.
        Storage.VELTADORUtility.SetAttributeValue(selectedTestGroup, "Selector", Storage.VELTADORUtility.GetAttributeValue(testGroup, "Selector", ""))


        Dim navigator As System.Xml.XPath.XPathNavigator = selectedTestXML.CreateNavigator()
        Dim setXML As XmlDocument = Nothing
        ' Numbering follows the nearest ancestor group with inherited CountingGroup="1". Without
        ' one, it falls back to the result document's top group.
        Dim tmpGrp As XmlElement = Storage.VELTADORUtility.GetResultElement(Storage.VELTADORUtility.GetElementWithInheritedAttributeValue(testGroup, "CountingGroup", "1", True, False), resultXML, True)
        If (tmpGrp Is Nothing) Then
          tmpGrp = CType(resultXML.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
        End If

        Dim currentLastSeq As Integer = Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(tmpGrp, "LastSeq", "0"))
        Dim overallLastSeq As Integer = Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "OverallLastSeq", "0"))

        ' Numbering continues from the current LastSeq and OverallLastSeq. setXML is read
        ' afterwards as the set's result document.
        Storage.VELTADORUtility.CreateResultXml(navigator, setXML, Me._StorageObject, strSSN, Me._Language, "", Me._TimeFactor, Me._TimeFactor, False, Nothing, Me._TestOptions, Me._CandidateID, Me._TestOverrides, Me._FormID, Me._EventID, Nothing, currentLastSeq, overallLastSeq, Storage.VELTADORUtility.GetAttributeValue(resultXML.DocumentElement, "TD", ""))

        ' Same re-parenting as the test copy, now applied to the result document's Props.
        selectedTestGroupChildElements = setXML.DocumentElement.SelectNodes("Props/*[@Parent]")
        Dim insertGroup2 As XmlElement = CType(resultXML.DocumentElement.SelectSingleNode("Props"), XmlElement)
        For Each testElement As XmlElement In selectedTestGroupChildElements
          Dim strChildKey As String = Storage.VELTADORUtility.GetAttributeValue(testElement, "Key", "")
          Dim strParent As String = Storage.VELTADORUtility.GetAttributeValue(testElement, "Parent", "")
          Dim child As XmlElement = CType(resultXML.ImportNode(testElement, True), XmlElement)
          If (strParent.Equals(strParentKey, StringComparison.Ordinal)) Then
            Storage.VELTADORUtility.SetAttributeValue(child, "Parent", strNewParentKey)
          End If
          insertGroup2.AppendChild(child)
        Next testElement

        'This function finds how many items to delete and sets the value with the resultGroup
        Dim intNumDel As Integer = Storage.VELTADORUtility.CountChildElementsMatchingQuery(resultGroup, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq]")

        ' Storing the item count makes later calls skip this group. If the count is 0, NumDel
        ' stays 0 and a later call loads again.
        Storage.VELTADORUtility.SetAttributeValue(resultGroup, "NumDel", intNumDel.ToString())

        ' Both counters advance by the inserted item count: LastSeq 10, OverallLastSeq 40 and 5
        ' items give 15 and 45.
        Storage.VELTADORUtility.SetAttributeValue(tmpGrp, "LastSeq", (currentLastSeq + intNumDel).ToString())
        Storage.VELTADORUtility.SetAttributeValue(resultXML.DocumentElement, "OverallLastSeq", (overallLastSeq + intNumDel).ToString())

        scoring.ImportReportingGroups(reporting)
        Dim strActualTestGroupName As String = scoring.ImportFormToSection(reporting, strTestGroupName)
        ' Returns the first element of result Props, in document order, whose Parent is the
        ' caller's group Key.
        currentGroup = CType(insertGroup2.SelectSingleNode("*[@Parent='" + strNewParentKey + "']"), XmlElement)
      End If
    End If
    Return currentGroup
  End Function

End Class
