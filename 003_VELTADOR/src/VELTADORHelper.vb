' Presents one test item to COM clients as typed properties read from two XML documents. The test
' definition (TestXml) holds Props/Item elements with static attributes such as name, scores,
' limits and answer key. The result document (ResultXml) holds the response record that
' VELTADORUtility.GetResultElement finds for the selected item. Callers set TestXml, ResultXml and
' a key (ItemID or Key) or an element (ItemElement). Each getter first calls SelectItem, which
' resolves the key lazily and caches the match until the key or TestXml changes. Two plain data
' classes for result notes and actions follow.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports VELTADOR.Storage
Imports BRIDATOR.Utilities

Imports System.Runtime.CompilerServices

''' <summary>
''' ClassInterfaceType.None means no class interface is generated for COM, so COM sees only
''' interfaces the class implements.
''' </summary>
<System.Runtime.InteropServices.ComVisible(true)> _
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.None)> _
Public Class ItemObject
    ''' <summary>
    ''' True once mobjSelect matches the current key and TestXml; setting TestXml or a different
    ''' ItemID clears it, and SelectItem or ItemElement sets it.
    ''' </summary>
    Private mblnSelected As Boolean
    Private mobjResultXml As System.Xml.XmlDocument
    Private mobjTestXml As System.Xml.XmlDocument
    Private mobjSelect As System.Xml.XmlElement
    Private mstrKey As String
    ''' <summary>
    ''' Cache for the Classifications getter; cleared whenever the selected element changes so it is
    ''' rebuilt from the new item's attribute.
    ''' </summary>
    Private mcolClassifications As Collection = Nothing

    Friend Property ResultXml() As System.Xml.XmlDocument
        Get
            Return mobjResultXml
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            mobjResultXml = value
        End Set
    End Property

    ''' <summary>
    ''' Clearing the selection flag makes the next getter look the key up again in the new document.
    ''' </summary>
    Friend property TestXml() As System.Xml.XmlDocument
        Get
            return mobjTestXml
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            mobjTestXml = value
            mblnSelected = false
        End Set
    End Property

    ''' <summary>
    ''' Assigning an element directly skips the key lookup. The flag is set so SelectItem keeps this
    ''' element until TestXml or ItemID changes.
    ''' </summary>
    Friend Property ItemElement() As System.Xml.XmlElement
        Get
            return mobjSelect
        End Get
        Set(ByVal value As System.Xml.XmlElement)
            mobjSelect = value
            mcolClassifications = Nothing
            mblnSelected = true
        End Set
    End Property

    ''' <summary>
    ''' Built once per selected item from a semicolon-separated Classifications attribute; an empty
    ''' attribute yields an empty collection rather than Nothing.
    ''' </summary>
    Public ReadOnly Property Classifications As Collection
        Get
            SelectItem()
            If mcolClassifications Is Nothing Then
                Dim sClassifications As String = VELTADORUtility.GetAttributeValue(mobjSelect, "Classifications", "")

                mcolClassifications = New Collection
                If Not String.IsNullOrEmpty(sClassifications) Then
                    ' E.g. "A;B" gives two ItemClassification objects, each added under its Name;
                    ' two entries with the same Name make Collection.Add throw.
                    Dim arrClassifications As String() = sClassifications.Split(";".ToCharArray())
                    For Each sClassification As String In arrClassifications
                        Dim objClassification As New ItemClassification(sClassification)
                        mcolClassifications.Add(objClassification, objClassification.Name)
                    Next
                End If
            End If

            Return mcolClassifications
        End Get
    End Property

    ''' <summary>
    ''' Alias for ItemID, so both names share one key and one selection state.
    ''' </summary>
    Public Property Key() As String
        Get
            Return ItemID
        End Get
        Set(ByVal value As String)
            ItemID = value
        End Set
    End Property

    Public Property ItemID() As String
        Get
            Return mstrKey
        End Get
        Set(value As String)
            ' Only a first assignment or a changed key invalidates the selection; reassigning the
            ' same key keeps the cached element and classifications.
            If String.IsNullOrEmpty(mstrKey) OrElse (Not mstrKey.Equals(value, StringComparison.Ordinal)) Then
                mstrKey = value

                mblnSelected = false
            End If
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "Description", "")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' MaxTime is read from the item's result record, not the definition, as milliseconds
    ''' defaulting to 0; the two properties below convert the same value.
    ''' </summary>
    Public ReadOnly Property MaxTimeHoursAndMinutes() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "MaxTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property MaxTimeMinutes() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "MaxTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property


    Public ReadOnly Property MaxTimeSeconds() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.ConvertMilliSecondsToSeconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "MaxTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the MaxTime properties, MinTime comes from the item definition itself.
    ''' </summary>
    Public ReadOnly Property MinTimeHoursAndMinutes() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjSelect, "MinTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property MinTimeMinutes() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjSelect, "MinTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property


    Public ReadOnly Property MinTimeSeconds() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.ConvertMilliSecondsToSeconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjSelect, "MinTime", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Time used is MaxTime minus TimeRemaining from the result record, e.g. 3600000 - 1200000 =
    ''' 2400000 ms passed to GetTimeFromMilliseconds.
    ''' </summary>
    Public ReadOnly Property TimeUsedHoursMinutes() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "MaxTime", "0")) - Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "TimeRemaining", "0"))).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TimeRemaining() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "TimeRemaining", "0"))).ToString()
            Else

                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property MinSelected() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "MinimumSelected", "0")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property MaxSelected() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "MaximumSelected", "0")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Weight() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "Weight", "1")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' When nothing is selected the getter ends without Return, so VB yields 0; CutScore, MaxScore,
    ''' NumVisits, Marked, MarkedForComment, Correct and Complete fall back to 0 or False the same
    ''' way.
    ''' </summary>
    Public ReadOnly Property MinScore() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "RawMinScore", "0"))
            End If
        End Get
    End Property

    Public ReadOnly Property CutScore() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "RawCutScore", "0"))
            End If
        End Get
    End Property

    Public ReadOnly Property MaxScore() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "RawMaxScore", "0"))
            End If
        End Get
    End Property

    Public ReadOnly Property Pretest() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                If VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "PT", "0") = "1" Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property


    Public ReadOnly Property Unscored() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                If VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "US", "0") = "1" Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property Score() As Double
        Get
            SelectItem()
            If mobjSelect Is Nothing Then
                 Return 0
            Else
                Dim strScore As String = VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "RawScore", "0")
                ' A non-numeric RawScore gives 0 instead of a conversion exception.
                if Utility.IsStringNumeric(strScore, Nothing) Then
                    return Convert.ToDouble(strScore)
                else
                    return 0R
                End if
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "Name", "")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Correct is tested first, so a correct item never reports "Not Seen". Zero visits outranks an
    ''' empty answer, and Marked splits correct and incorrect answers into guessed variants.
    ''' </summary>
    Public ReadOnly Property Status() As String
        Get
            SelectItem()
            If Correct Then
                If Marked Then
                    Return "Guessed Correct"
                Else
                    Return "Correct"
                End If
            ElseIf NumVisits = 0 Then
                Return "Not Seen"
            ElseIf Answer.Length = 0 Then
                Return "Not Answered"
            Else
                If Marked Then
                    Return "Guessed Incorrect"
                Else
                    Return "Incorrect"
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property NumVisits() As Integer
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Visits", "0"))
            End If
        End Get
    End Property


    Public ReadOnly Property Marked() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                ' The flag text goes through Int32 first, so "1" or any other non-zero number is
                ' True and "0" is False; non-numeric text makes Convert.ToInt32 throw.
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Marked", "0")))
            End If
        End Get
    End Property


    Public ReadOnly Property MarkedForComment() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Comark", "0")))
            End If
        End Get
    End Property


    Public ReadOnly Property Correct() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Correct", "0")))
            End If
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Complete", "0")))
            End If
        End Get
    End Property


    Public ReadOnly Property Answer() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "ans", "")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw dateans text unchanged when it is empty or does not parse.
    ''' </summary>
    Public ReadOnly Property DateAnswered() As String
        Get
            SelectItem()
            Dim sDateAnswered As String = VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "dateans", "")

            If Not String.IsNullOrEmpty(sDateAnswered) Then
                ' UTCO on the result document root is an offset in minutes added to the UTC time.
                ' Language selects the culture used for the short date pattern.
                Dim intEndTimeOffset As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "UTCO", "0"))
                Dim ciLanguageCultureInfo As CultureInfo = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "Language", "ENU"))

                Dim dateCompleted As DateTime = DateTime.MinValue
                ' Parsing assumes and keeps UTC, so the offset alone shifts the time; e.g. -300
                ' moves it five hours earlier, which can change the calendar day.
                If DateTime.TryParse(sDateAnswered, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dateCompleted) Then
                    dateCompleted = dateCompleted.AddMinutes(intEndTimeOffset)
                    sDateAnswered = dateCompleted.ToString("d", ciLanguageCultureInfo)
                End If
            End If

            Return sDateAnswered
        End Get
    End Property

    Public ReadOnly Property AnswerKey() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(mobjSelect, "Key1", "")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property VisitTime() As Integer
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Time", "0"))
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Raw Correct attribute text, unlike the Boolean Correct property.
    ''' </summary>
    Public ReadOnly Property Correctness() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Correct", "0")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property DeliverySequence() As Integer
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Seq", "0"))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Ability() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, mobjResultXml, True), "Abil", "0"))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Difficulty() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "Difficulty", "0"))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Discrimination() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                ' When Dscrm is absent, the fallback constant is turned into text and parsed back
                ' with the current culture; with no item selected the same value is returned
                ' directly.
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "Dscrm", Convert.ToString(0.5875440658049353701527614571D)))
            Else
                Return 0.5875440658049353
            End If
        End Get
    End Property

    Public ReadOnly Property GuessProbability() As Double
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Return Convert.ToDouble(VELTADORUtility.GetAttributeValue(mobjSelect, "Guess", Convert.ToString(0D)))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Strand() As String
        Get
            SelectItem()
            If mobjSelect IsNot Nothing Then
                Dim sStrandID As String = VELTADORUtility.GetAttributeValue(mobjSelect, "Strand", "0")

                If Not String.IsNullOrEmpty(sStrandID) Then
                    ' The strand id is matched against Strands/Strand id attributes in the test
                    ' document, and that strand's description is returned.
                    Return VELTADORUtility.GetAttributeValue(CType(mobjTestXml.DocumentElement.SelectSingleNode("Strands/Strand[@id='" & sStrandID & "']"), System.Xml.XmlElement), "description", "")
                End If
            End If


            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads the named attribute from the result record first and falls back to the item
    ''' definition; Nothing means neither has it.
    ''' </summary>
    Public Property Properties(ByVal propertyName As String) As String
        Get
            SelectItem()
            Dim strValue As String = Nothing
            Dim objEle As System.Xml.XmlElement = VELTADORUtility.GetResultElement(mobjSelect, ResultXml, True)
            If objEle IsNot Nothing Then
                Dim objNode As System.Xml.XmlAttribute = objEle.GetAttributeNode(propertyName)
                If objNode IsNot Nothing Then
                    strValue = objNode.Value
                End If
            End If
            If strValue Is Nothing AndAlso mobjSelect IsNot Nothing Then
                Dim objNode As System.Xml.XmlAttribute = mobjSelect.GetAttributeNode(propertyName)
                If objNode IsNot Nothing Then
                    strValue = objNode.Value
                End If
            End If
            Return strValue
        End Get
        Set(ByVal value As String)
            SelectItem()
            ' Writes go only to the result record, so a later read finds the new value before any
            ' definition attribute of the same name.
            VELTADORUtility.SetAttributeValue(VELTADORUtility.GetResultElement(mobjSelect, ResultXml, True), propertyName, value)
        End Set
    End Property

    ''' <summary>
    ''' Default property that namespaces names, e.g. item("Color") reads or writes the attribute
    ''' "Pool-Color" through Properties.
    ''' </summary>
    Default Public Property PoolProperties(ByVal propertyName As String) As String
        Get
            Return Properties("Pool-" & propertyName)
        End Get
        Set(ByVal value As String)
            Properties("Pool-" & propertyName) = value
        End Set
    End Property

    ''' <summary>
    ''' Requires TestXml to be set, since every lookup goes through its DocumentElement.
    ''' </summary>
    Private Sub SelectItem()
        If Not mblnSelected Then
            mcolClassifications = Nothing
            ' The key is placed straight inside the XPath literal, so it is matched exactly
            ' against each Props/Item Name attribute.
            mobjSelect = CType(TestXml.DocumentElement.SelectSingleNode("Props/Item[@Name='" & mstrKey & "']"), System.Xml.XmlElement)
            If mobjSelect Is Nothing Then
                ' With no Name match, the first Props/Item is used, so an unknown key still yields
                ' an item when the test defines any.
                mobjSelect = CType(TestXml.DocumentElement.SelectSingleNode("Props/Item"), System.Xml.XmlElement)
            End If

            mblnSelected = True
        End If
    End Sub


End Class


''' <summary>
''' Plain data holder for one note attached to an item of a result; it has no behaviour.
''' </summary>
Public Class ResultNoteData
    Public ResultNoteID As Long
    Public ResultID As Long
    Public ItemName As String
    Public Note As String
    Public Status As Short
End Class

''' <summary>
''' Plain data holder for one recorded action with its type, duration, answer and time.
''' </summary>
Public Class ActionData
    Public type As Long
    Public duration As Long
    Public answer As String
    Public time As Date
    Public seconds As Integer
End Class
