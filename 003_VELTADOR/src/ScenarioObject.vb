Imports System.Xml
Imports System.Runtime.InteropServices
Imports VELTADOR.Storage
Imports VELTADOR.Storage.VELTADORUtility

''' <summary>
''' Reads scenario details and sequence numbers from the result XML for the scenario element
''' assigned through ScenarioXML.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class ScenarioObject
    Private mobjResultXML As xml.XmlDocument
    Private mobjScenario As xml.XmlElement
    Private mobjFirstQuestion As xml.XmlElement
    Private mobjLastQuestion As xml.XmlElement
    Private mstrCurrentScenario As String
    Private mstrIndex As String

    ' Sets the result xml
    Public WriteOnly Property ResultXML As xml.XmlDocument
        Set(value As xml.XmlDocument)
            mobjResultXML = value
        End Set
    End Property

    ' Sets the scenario xml
    Public WriteOnly Property ScenarioXML As xml.XmlElement
        Set(value As xml.XmlElement)
            ' The cached first and last questions belong to the previous scenario, so they are
            ' cleared. Assigning ResultXML alone does not clear them.
            mobjScenario = value
            mobjFirstQuestion = Nothing
            mobjLastQuestion = Nothing
        End Set
    End Property

    ' Gets the scenario name
    Public ReadOnly Property Name As String
        Get
            If mobjScenario IsNot Nothing Then Return mobjScenario.GetAttribute("Name")
            Return ""
        End Get
    End Property

    ' Gets the scenario description
    Public ReadOnly Property Description As String
        Get
            If mobjScenario IsNot Nothing Then Return mobjScenario.GetAttribute("Description")
            Return ""
        End Get
    End Property

    '<summary>
    'FirstSeq and LastSeq are properties that when called will ( if they are nothing when called )
    'call FindSubordinateQuestion.
    'FindSubordinateQuestion will gather the first Preceding or last Following question that is in the scenario
    'if none is found it will set a Nothing in FirstSeq/LastSeq.
    '</summary>

    Private Function FindSubordinateQuestion(objParent As xml.XmlElement, intDirection As Integer) As xml.XmlElement
        ' This is a depth-first search over the Props children whose Parent matches the element's
        ' Key, keeping only groups and OT 4 items. A direction of 1 finds the first question and
        ' -1 finds the last. Nested groups are searched in the same direction, and Nothing is
        ' returned when no question exists. intDirection must be 1 or -1 for the index stepping to
        ' stay in range.
        Dim objCandidates As xml.XmlNodeList = Nothing
        Dim strQuery As String = Nothing
        Dim intCount, intIndex, intSubIndex As Integer
        Dim objCandidate As xml.XmlElement = Nothing

        ' Return if no parent
        If objParent Is Nothing Then Return Nothing

        ' Fetch the list of candidates
        strQuery = "Props/*[@Parent = '" & VELTADORUtility.GetAttributeValue(objParent, "Key", "") & "' and (name() = 'Group' or (name() = 'Item' and @OT = 4))]"
        objCandidates = mobjResultXML.DocumentElement.SelectNodes(strQuery)
        intCount = objCandidates.Count

        ' Start before the first or after the last candidate, depending on direction
        If intDirection < 0 Then
            ' The index starts one past either end, so the first step lands on Count - 1
            ' (backward) or on 0 (forward).
            intIndex = intCount
        Else
            intIndex = -1
        End If

        ' Loop through all the children, looking for items
        For intSubIndex = 0 To intCount - 1

            ' Fetch the next/preceding index
            intIndex += intDirection

            ' Fetch the object
            objCandidate = CType(objCandidates.Item(intIndex), xml.XmlElement)

            ' If it's an item, take it
            If objCandidate.Name.Equals("Item", StringComparison.Ordinal) Then Return objCandidate

            ' Otherwise it's a group
            objCandidate = FindSubordinateQuestion(objCandidate, intDirection)
            If objCandidate IsNot Nothing Then Return objCandidate
        Next

        ' No item.
        Return Nothing
    End Function

    ' Get the value of the scenario seq, which is the first prop sequence number in that scenario
    Public ReadOnly Property FirstSeq As String
        Get

            ' Only a found question is cached; when none exists, the search runs again on every
            ' read.
            If mobjFirstQuestion Is Nothing AndAlso mobjScenario IsNot Nothing Then
                mobjFirstQuestion = FindSubordinateQuestion(mobjScenario, 1)
            End If

            Return VELTADORUtility.GetAttributeValue(mobjFirstQuestion, "Seq", "")

        End Get
    End Property

    ' Get the value of the lastseq which is the last question prop sequence number in that scenario
    Public ReadOnly Property LastSeq As String
        Get

            If mobjLastQuestion Is Nothing AndAlso mobjScenario IsNot Nothing Then
                mobjLastQuestion = FindSubordinateQuestion(mobjScenario, -1)
            End If

            Return VELTADORUtility.GetAttributeValue(mobjLastQuestion, "Seq", "")

        End Get
    End Property

    ' Get the current scenarios seq number, for example the 3rd scenario will be an index number
    Public ReadOnly Property Sequence As String
        Get
            If (mobjScenario IsNot Nothing AndAlso mobjResultXML IsNot Nothing) Then
                ' The scenario is mapped to its counterpart in the result before the attribute is
                ' read. With no scenario or no result, the value is empty.
                Return GetAttributeValue(GetResultElement(mobjScenario, mobjResultXML, True), "ScenSeqNum", "")
            End If
            Return ("")
        End Get
    End Property

    ' Get the next scenarios seq, for the last scenario this will be Empty.
    Public ReadOnly Property NextSequence As String
        Get
            ' An empty Sequence gives an empty value; otherwise it must be numeric. For
            ' example, with 5 scenarios, sequence 3 gives "4" and sequence 5 gives "".
            Dim strSeq As String = Sequence
            If String.IsNullOrEmpty(strSeq) Then Return ("")
            Dim Seq As Integer = Convert.ToInt32(strSeq)
            If ScenarioCount > Seq Then
                Return Convert.ToString(Seq + 1)
            End If
            Return ("")

        End Get
    End Property

    ' Calculates the number of scenarios in this test
    Private ReadOnly Property ScenarioCount As Integer
        Get

            Dim objTest As xml.XmlElement = Nothing

            ' No scenario or no result.
            If mobjScenario IsNot Nothing AndAlso mobjResultXML IsNot Nothing Then

                ' Fetch the parent test element.
                objTest = GetResultElement(mobjScenario, mobjResultXML, True)
                ' This climbs to the enclosing element whose OT is 2, so scenarios are counted per
                ' test and not per parent group.
                objTest = GetElementWithInheritedAttributeValue(objTest, "OT", "2", True, False)

                ' If we found one, count the # of scenarios in the result
                If objTest IsNot Nothing Then
                    ' Only OT 13 groups are counted as scenarios.
                    Return CountChildElementsMatchingQuery(objTest, "Result/Props/Group[@Parent='%parent%' and @OT='13']")

                Else

                    ' Otherwise, 0 result
                    Return 0

                End If

            Else

                ' Otherwise 0 result
                Return 0

            End If

        End Get
    End Property

    ' Gets the # of scenarios in the result test/form
    Public ReadOnly Property TotalScenarios As String
        Get
            Return Convert.ToString(ScenarioCount)
        End Get
    End Property

    '' Get the total items for a scenario
    Public ReadOnly Property TotalScenarioItems As String
        Get
            If mobjScenario Is Nothing OrElse mobjResultXML Is Nothing Then
                Return "0"
            End If

            Dim objScenarioInResult As XmlElement = GetResultElement(mobjScenario, mobjResultXML, True)
            Dim strItemCount As String = "0"
            If Not objScenarioInResult Is Nothing Then
                Dim strSubjectKey As String = objScenarioInResult.GetAttribute("Key")
                ' Only OT 4 items whose Parent is the scenario itself are counted; items inside
                ' nested groups are not.
                strItemCount = mobjResultXML.SelectNodes("Result/Props/Item[@Parent='" & strSubjectKey & "' and @OT=4]").Count.ToString()
            End If
            Return strItemCount
        End Get
    End Property
End Class
