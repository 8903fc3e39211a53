Imports System.Linq
Imports System.Web
Imports System.Xml
Imports VELTADOR.Storage
Imports ITS.Extensions

''' <summary>
''' This class provides scripting access to objects and properties of the root element of the result.
''' </summary>
''' <remarks>
''' Calls to the methods of this object parse the result XML document repeatedly in order to retrieve the object
''' requested both by ID and by LinkID. This can become a performance issue should multiple calls be necessary.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class RootObject
#Region "Class level storage"
  ''' <summary>Result information used to populate suite</summary>
  Private mobjXMLResult As XmlDocument

  ''' <summary>
  ''' Storage object for VELTADOR
  ''' </summary>
  Private mobjStorage As IStorage

  ''' <summary>Used for scripting access to the Root object</summary>
  Private mobjRoot As XmlElement
#End Region

  ''' <summary>
  ''' Set once by SelectRoot and never cleared, so the root lookup runs only once. A root found to
  ''' be Nothing stays Nothing, and assigning ResultXML afterwards does not redo the lookup.
  ''' </summary>
  Private mblnSelected As Boolean

  Private mblnGroupInitialized As Boolean = False

  Friend WriteOnly Property StorageObject() As IStorage
    Set(value As IStorage)
      Me.mobjStorage = value
    End Set
  End Property

  ''' <summary>
  ''' Must be assigned before any public member is read, since SelectRoot dereferences this
  ''' document's DocumentElement.
  ''' </summary>
  Friend WriteOnly Property ResultXML() As XmlDocument
    Set(value As XmlDocument)
      Me.mobjXMLResult = value
    End Set
  End Property

  ''' <summary>
  ''' If section specified a maximum testing time or duration, then the maximum configured time is saved in milliseconds.
  ''' This property is the maximum testing time for the section in minutes.
  ''' </summary>
  ''' <value>Maximum testing time for the section in minutes.</value>
  ''' <returns>Maximum testing time for the section in minutes, or zero if no maximum time specified.</returns>
  ''' <remarks>
  ''' When a duration is specified for a section, that duration in milliseconds is saved with the section result when the section
  ''' is first encountered.  Should the candidate leave the test and return later, the section saved duration is restored to a variable.
  ''' Then, when the page is created to continue testing and only the remaining time in minutes is passed to the web forms and their
  ''' groups. Thus, time used in a section is saved as total elapsed testing time plus remaining time. To obtain the original maximum
  ''' time for the section in milliseconds, the remaining time is subtracted from the total (section maximum) time and then converted
  ''' to minutes.
  ''' </remarks>
  Public ReadOnly Property MaxTime() As String
    Get
      Me.SelectRoot()
      If Me.mobjRoot IsNot Nothing Then
        ' MaxTime is read from the result element, not the section. A missing attribute gives "0",
        ' and the Convert.ToInt32 round trip throws FormatException on a non-integer value instead
        ' of passing it through.
        Return Convert.ToString(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(
          Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "MaxTime", "0")))
      Else
        ' With no root element the answer is an empty string, not "0".
        Return String.Empty
      End If
    End Get
  End Property

  Public ReadOnly Property MinTime As String
    Get
      Me.SelectRoot()
      If Me.mobjRoot IsNot Nothing Then
        ' Unlike MaxTime, MinTime comes from the section element itself rather than from its
        ' result element.
        Return Convert.ToString(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(Me.mobjRoot, "MinTime", "0")))
      Else
        Return String.Empty
      End If
    End Get
  End Property

  ''' <summary>
  ''' If section specified a maximum testing time or duration, then the maximum configured time in milliseconds is saved in
  ''' the result element for the section.  It is updated as the candidate returns to the section and spends time maximized within
  ''' the section.
  ''' </summary>
  ''' <value>Elapsed testing time in the section in hours and minutes, Example: "3h 21m". This value can be empty in case if no time has been spent in the section.</value>
  ''' <returns>Elapsed time in section or an empty string if no time specified</returns>
  Public ReadOnly Property TimeUsedHoursMinutes() As String
    Get
      Me.SelectRoot()
      If (Me.mobjRoot IsNot Nothing) Then
        ' Used time is MaxTime minus TimeRemaining in milliseconds, e.g. 3600000 - 1500000 =
        ' 2100000 (35 minutes). A missing TimeRemaining counts as 0, so all of MaxTime is reported
        ' as used.
        Return Storage.VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(
          Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "MaxTime", "0")) -
          Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "TimeRemaining", "0"))).ToString()
      Else
        Return String.Empty
      End If
    End Get
  End Property

  ''' <summary>
  ''' Time remaining in the section in milliseconds. When this property is accessed the groups and forms below the root element
  ''' are expecting remaining time in MINUTES as is used to set the web scripting timer values.  This is, however, the same
  ''' time as is passed to the web forms.  This value will be truncated when converted to web forms.
  ''' </summary>
  ''' <value>Time remaining in the section in milliseconds</value>
  Public ReadOnly Property TimeRemaining() As String
    Get
      Me.SelectRoot()
      If (Me.mobjRoot IsNot Nothing) Then
        ' A missing TimeRemaining attribute on the result element counts as 0, giving zero time.
        Return Storage.VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(
          Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "TimeRemaining", "0"))).ToString()
      Else
        Return String.Empty
      End If
    End Get
  End Property

  ''' <summary>
  ''' Search the parent for the first group that contains questions. Then find the first calculator question directly under that group.
  ''' </summary>
  ''' <param name="parentGroup"></param>
  ''' <returns>First question number in the group or 0 if no calculator questions in the group</returns>
  Private Function FirstQuestionNumber(ByVal parentGroup As XmlElement) As Integer
    'Loop through all child elements of the Group
    Dim childrenOfParentGroup As XmlNodeList = Storage.VELTADORUtility.GetChildren(parentGroup)
    Dim childEnumerator As IEnumerator = childrenOfParentGroup.GetEnumerator()
    Dim questionNumber As Integer = 0

    While (childEnumerator.MoveNext())
      ' Every child returned by GetChildren must be an element; a text or comment node would make
      ' this cast throw InvalidCastException.
      Dim childElement As XmlElement = CType(childEnumerator.Current, XmlElement)
      ' A nested group overwrites questionNumber. If it yields 0 the search goes on with the next
      ' sibling, so the result is the first match in depth-first document order.
      If (childElement.Name = "Group") Then
        'If the child element is a group, recurse - call this procedure recursively
        questionNumber = Me.FirstQuestionNumber(childElement)
      ElseIf (Storage.VELTADORUtility.GetAttributeValue(childElement, "CountMe", "1") = "1") Then
        'Test only questions that are counted
        If Storage.VELTADORUtility.GetAttributeValue(childElement, "OT", "0") = "4" Then
          ' An unparsable Seq leaves 0, so that element is passed over rather than ending the
          ' search.
          If Not Integer.TryParse(Storage.VELTADORUtility.GetAttributeValue(childElement, "Seq", "0"), questionNumber) Then
            questionNumber = 0
          End If
        End If
      End If
      If questionNumber > 0 Then
        'If question number is found that is greater than 0, exit
        Exit While
      End If

    End While
    Return questionNumber
  End Function

  ''' <summary>
  ''' Browse the children of the root for the first group that contains questions. Then find the first calculator question directly under that group.
  ''' </summary>
  ''' <returns>The sequence number of the first question in the section</returns>
  Public Function FirstQuestionNumber() As Integer
    Dim questionNumber As Integer
    Me.SelectRoot()
    If (Me.mobjRoot IsNot Nothing) Then
      ' The search runs over the result tree of the root, not over the section definition.
      questionNumber = Me.FirstQuestionNumber(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True))
    Else
      questionNumber = 0
    End If
    Return questionNumber
  End Function

  ''' <summary>
  ''' Search the parent for the last group that contains questions. Then find the last question directly below that group.
  ''' </summary>
  ''' <param name="parentGroup"></param>
  ''' <returns>Last question number found in the group</returns>
  Private Function LastQuestionNumber(ByVal parentGroup As XmlElement) As Integer
    Dim questionNumber As Integer = 0
    Dim childElements As XmlNodeList = Storage.VELTADORUtility.GetChildren(parentGroup)

    'Unlike the function that finds the first calculator question, this function browses the elements in reverse order - from bottom
    ' to top. Another approach would be to crank through all of the questions in the section to find the last one. This way eliminates
    ' checking so many groups and questions.
    For siChild As Integer = childElements.Count - 1 To 0 Step -1
      Dim childElement As XmlElement = CType(childElements(siChild), XmlElement)
      If (childElement.Name = "Group") Then
        ' Mirrors the forward search: a nested group is searched from its last child, and a 0
        ' result moves on to the previous sibling.
        questionNumber = Me.LastQuestionNumber(childElement)
      ElseIf (Storage.VELTADORUtility.GetAttributeValue(childElement, "CountMe", "1") = "1") Then
        'Test only questions that are counted
        If (Storage.VELTADORUtility.GetAttributeValue(childElement, "OT", "0") = "4") Then
          If Not Integer.TryParse(Storage.VELTADORUtility.GetAttributeValue(childElement, "Seq", "0"), questionNumber) Then
            questionNumber = 0
          End If
        End If
      End If
      ' The first positive Seq met while walking backwards is returned. That is the last one in
      ' document order, not necessarily the largest Seq.
      If questionNumber > 0 Then
        'If sequence number is found, exit loop
        Exit For
      End If
    Next siChild

    Return questionNumber
  End Function

  Public Function LastQuestionNumber() As Integer
    Dim questionNumber As Integer
    Me.SelectRoot()
    If (Me.mobjRoot IsNot Nothing) Then
      questionNumber = Me.LastQuestionNumber(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True))
    Else
      questionNumber = 0
    End If
    Return questionNumber
  End Function

  ''' <summary>
  ''' Returns the number of questions in the section that are navigable (NoNavigate = '0')
  ''' </summary>
  ''' <returns>Number of navigable questions found in the section</returns>
  ''' <remarks>
  ''' XPath is used to search through the descendent elements of the Root element. Remember that XPath uses indexing that
  ''' starts with 1. This is different than an enumerator which uses indexes starting with 0.
  ''' Questions with the NoNavigate attribute set to 1 or the CountMe attribute set to 0 are not counted.
  ''' </remarks>
  Public Function CountPossibleItems() As Integer
    Me.SelectRoot()
    If (Me.mobjRoot IsNot Nothing) Then
      ' XPath compares @OT=4 numerically, so values such as "04" match here although the string
      ' test against "4" in FirstQuestionNumber and LastQuestionNumber rejects them. A missing
      ' CountMe counts as 1 and a missing NoNavigate as 0.
      Return Storage.VELTADORUtility.CountChildElementsMatchingQuery(Me.mobjRoot,
        "Result/Props/Item[@Parent='%parent%' and @OT=4 and (not(@CountMe) or @CountMe=1) and (not(@NoNavigate) or @NoNavigate=0)]")
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Provides access by scripting to properties of the root element.
  ''' </summary>
  ''' <param name="propertyName">Name of the object attribute.</param>
  ''' <value>Value to be stored in the named attribute.</value>
  ''' <returns>Value of the named attribute.</returns>
  ''' <remarks>
  ''' If the attribute being sought does not exist in the result element, the section is searched to check for an
  ''' attribute with the name being sought.  If found, that value is returned.  Otherwise, Nothing is
  ''' returned.  When setting, the value is always stored in the result element.
  ''' </remarks>
  ''' <seealso>SectionProperties Class</seealso>
  <System.Runtime.InteropServices.DispIdAttribute(0)>
  Default Public Property Properties(ByVal propertyName As String) As String
    Get
      Me.SelectRoot()
      Dim propertyValue As String = Nothing
      Dim elemResult As XmlElement = Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True)
      ' A value stored on the result element takes precedence over the section's own attribute of
      ' the same name.
      If (elemResult IsNot Nothing) Then
        Dim attributePropertyName As XmlAttribute = elemResult.GetAttributeNode(propertyName)
        If (attributePropertyName IsNot Nothing) Then
          propertyValue = attributePropertyName.Value
        End If
      End If

      ' Falls back to the section element only when the result element has no such attribute; an
      ' attribute present with an empty value still wins. Nothing is returned when neither element
      ' has it.
      If (propertyValue Is Nothing) AndAlso (Me.mobjRoot IsNot Nothing) Then
        Dim attributePropValue As XmlAttribute = Me.mobjRoot.GetAttributeNode(propertyName)
        If (attributePropValue IsNot Nothing) Then
          propertyValue = attributePropValue.Value
        End If
      End If
      Return propertyValue
    End Get
    Set(value As String)
      Me.SelectRoot()
      ' Writes go only to the result element, so after a Set the Get returns the stored value even
      ' if the section defines the same attribute.
      Storage.VELTADORUtility.SetAttributeValue(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), propertyName, value)
    End Set
  End Property

  Public ReadOnly Property Standard As String
    Get
      Me.SelectRoot()
      ' Read from the section element, so values written through Properties do not change it.
      Return Storage.VELTADORUtility.GetAttributeValue(Me.mobjRoot, "Standard", "")
    End Get
  End Property

  ''' <summary>
  ''' When using dynamic sections, the name of the section currently selected for testing is stored in the root node of the result XML.
  ''' </summary>
  Public Property DynamicSectionName As String
    Get
      Me.SelectRoot()
      ' Stored on the root's result element; SelectNext in Sets writes the same DSN attribute onto
      ' the result group it extends.
      Return Storage.VELTADORUtility.GetAttributeValue(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "DSN", "")
    End Get
    Set(value As String)
      Me.SelectRoot()
      Storage.VELTADORUtility.SetAttributeValue(Storage.VELTADORUtility.GetResultElement(Me.mobjRoot, Me.mobjXMLResult, True), "DSN", value)
    End Set
  End Property

  ''' <summary>
  ''' Select the root element of the result XML document
  ''' </summary>
  ''' <remarks>
  ''' Because the resultXML can have only one child of the DocumentElement which is a Group and which has no Parent attribute,
  ''' the first instance of a root element in a result XML document is select.  When an instance of a Root object is created
  ''' in scripting, it is not based on a specific element in the result XML document because it does not have a unique ID or LinkID.
  ''' </remarks>
  Private Sub SelectRoot()
    If Not (mblnSelected) Then
      ' A group with OT=11 is preferred; failing that, the first top-level group without a Parent
      ' attribute is used. SelectSingleNode takes the first match in document order.
      Me.mobjRoot = CType(Me.mobjXMLResult.DocumentElement.SelectSingleNode("Props/Group[@OT=11]"), XmlElement)
      If (Me.mobjRoot Is Nothing) Then
        Me.mobjRoot = DirectCast(Me.mobjXMLResult.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
      End If
      mblnSelected = True
    End If
  End Sub

End Class
