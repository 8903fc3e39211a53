' Exposes one test form to COM callers by combining three sources: the test definition element set
' through TestXML, the result document set through ResultXML with its Report set through Scoring,
' and test information fetched from storage by result ID. Score properties read two reporting
' groups that InitializeTest caches from the Report on first use, so Scoring must be assigned
' before any of them is read. Timing properties read attributes from the result element that
' VELTADORUtility.GetResultElement finds for this test, or from the definition element itself.
' Subject, attempt and retake properties load the storage record lazily, which needs StorageObject
' and a nonzero ResultID set first.
Imports System.Xml
Imports VELTADOR.Storage

''' ----------------------------------------------------------------------------
''' <summary>
''' The Test Object
''' </summary>
''' ----------------------------------------------------------------------------
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True)> _
Public Class TestObject

    ''' <summary>
    ''' Definition element for this test; Name reads the root of its owner document, while MinTime,
    ''' AltDescription and the result-element lookups start from the element itself.
    ''' </summary>
    Private mobjTest As XmlElement
    ''' <summary>
    ''' Result document; timing properties locate this test's result element in it, and
    ''' CaseStudyCount scans the children of its Props element.
    ''' </summary>
    Private mobjXMLResult As XmlDocument
    Private mobjScoring As Report
    ''' <summary>
    ''' The form-level reporting group and the group stored under the fixed key "!!!", which
    ''' Description reads; only InitializeTest fills them.
    ''' </summary>
    Private mrgtTest As Report.ReportingGroupType
    Private mrgtTestDescription As Report.ReportingGroupType
    ''' <summary>
    ''' Once True, the cached groups are kept even if Scoring is replaced afterwards, so a new
    ''' Report needs a new TestObject.
    ''' </summary>
    Private mblnTestInitialized As Boolean = False

    Private mobjTestData As XmlElement
    ''' <summary>
    ''' Set after the first storage lookup even when storage returns Nothing, so a missing record is
    ''' not requested again.
    ''' </summary>
    Private mblnTestLoaded As Boolean = False
    Private mobjStorage As VELTADOR.Storage.IStorage
    Private mlngResultID As Long

    Private mblnEquated As Boolean = False

    ''' <summary>
    ''' Reads both groups from mobjScoring on the first call only; mobjScoring must already be set,
    ''' or the member access throws NullReferenceException.
    ''' </summary>
    Private Sub InitializeTest()
        If Not mblnTestInitialized Then
            mrgtTest = mobjScoring.ReportingGroupForm
            mrgtTestDescription = mobjScoring.ReportingGroup("!!!")
            mblnTestInitialized = True
        End If
    End Sub

    ''' <summary>
    ''' Anyone can read this, but only code in the same assembly can set it.
    ''' </summary>
    Public Property Equated() As Boolean
        Get
            Return mblnEquated
        End Get
        Friend Set(ByVal value As Boolean)
            mblnEquated = value
        End Set
    End Property

#Region "Test Data Object Properties"
    ''' <summary>
    ''' Must be set before any property that reaches InitializeTestDataObject with a nonzero
    ''' ResultID, because that method calls GetTestInfo on it.
    ''' </summary>
    Public WriteOnly Property StorageObject() As Storage.IStorage
        Set(ByVal Storage As Storage.IStorage)
            mobjStorage = Storage
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 turns off the storage lookup, leaving mobjTestData as Nothing.
    ''' </summary>
    Public WriteOnly Property ResultID() As Long
        Set(ByVal ResultID As Long)
            mlngResultID = ResultID
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Must be set before the first score or description property is read; see InitializeTest.
    ''' </summary>
    Friend Property Scoring() As Report
        Get
            Return mobjScoring
        End Get
        Set(ByVal Value As Report)
            mobjScoring = Value
        End Set
    End Property

    Friend WriteOnly Property ResultXML() As XmlDocument
        Set(ByVal Value As XmlDocument)
            mobjXMLResult = Value
        End Set
    End Property

    Public WriteOnly Property TestXML() As XmlElement
        Set(ByVal Value As XmlElement)
            mobjTest = Value
        End Set
    End Property

    ' Added code for the scoring code.  
    ' should know which test this is from the code, not the display name.
    ' and display name could be defined differently than the scoring names, and even be
    ' different across subjects.  As long as form name is unique, the information
    ' is carried from the raw data through the reports.

    Public ReadOnly Property Name() As String
        Get
            'Return the form (uses to be test - but test is grouping form so each form is a test)
            'Name returns NAME from XML
            Return Convert.ToString(mobjTest.OwnerDocument.DocumentElement.Attributes.GetNamedItem("Name").Value)
        End Get
    End Property

    ''' <summary>
    ''' Text comes from the "!!!" reporting group, not from the definition XML.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            InitializeTest()
            Return mrgtTestDescription.Description
        End Get
    End Property

    ''' <summary>
    ''' Read straight from the definition element, with "" passed as the fallback value.
    ''' </summary>
    Public ReadOnly Property AltDescription() As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjTest, "AltDescription", "")
        End Get
    End Property

#Region "Base Report Properties"
    Public ReadOnly Property NumCountable() As Integer
        Get
            InitializeTest()
            Return mrgtTest.TotalQuestions
        End Get
    End Property

    Public ReadOnly Property NumQuestions() As Integer
        Get
            InitializeTest()
            Return mrgtTest.TotalQuestions
        End Get
    End Property

    Public ReadOnly Property NumTotalQuestions() As Integer
        Get
        End Get
    End Property

    Public ReadOnly Property NumScorable() As Double
        Get
            InitializeTest()
            Return mrgtTest.TotalScorable
        End Get
    End Property


    ''' <summary>
    ''' Returns 0 without touching the result document when no definition element is set; otherwise
    ''' the attribute comes from this test's result element, looked up with True as its third
    ''' argument.
    ''' </summary>
    Public ReadOnly Property LastOverallSequence() As Integer
        Get
            Dim intLastSeq As Integer = 0
            If Not (mobjTest Is Nothing) Then
                ' Convert.ToInt32 throws FormatException if the stored text is not an integer, so
                ' the "0" fallback does not cover malformed values.
                intLastSeq = Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "LastOverallSequence", "0"))
            End If
            Return intLastSeq
        End Get
    End Property

    ''' <summary>
    ''' Passing the attribute through Int32 normalises the text, so "0060000" comes back as "60000";
    ''' without a definition element the result is empty text rather than "0".
    ''' </summary>
    Public ReadOnly Property MaxTime() As String
        Get
            If Not (mobjTest Is Nothing) Then
                Return Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0")))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike MaxTime, this reads the definition element rather than the result element.
    ''' </summary>
    Public ReadOnly Property MinTime() As String
        Get
            If Not (mobjTest Is Nothing) Then
                Return Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTest, "MinTime", "0")))

            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' There is no Nothing check here, unlike MaxTime, so TestXML and ResultXML must be set before
    ''' reading it.
    ''' </summary>
    Public ReadOnly Property MaxTimeHoursAndMinutes() As String
        Get
            'MaxTime       Max Time  the time will be displayed as Hours:Minutes (1:53)
            'MaxTimeMinutes Max Time Minutes the time will be displayed in Minutes (113)
            'MinTimeHoursAndMinutes Min Time Hours:Minutes
            'MinTIMEMinutes Min Time in Minutes
            Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0"))).ToString
        End Get
    End Property

    ''' <summary>
    ''' The millisecond MaxTime value goes through ConvertMilliSecondsToMinutes, and the number that
    ''' comes back is turned into text.
    ''' </summary>
    Public ReadOnly Property MaxTimeMinutes() As String
        Get
            Return Convert.ToString(VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0"))))
        End Get
    End Property

    Public ReadOnly Property MinTimeHoursAndMinutes() As String
        Get
            Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTest, "MinTime", "0"))).ToString
        End Get
    End Property

    ''' <summary>
    ''' Same conversion as MaxTimeMinutes, applied to the definition element's MinTime.
    ''' </summary>
    Public ReadOnly Property MinTimeMinutes() As String
        Get
            Return VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTest, "MinTime", "0"))).ToString
        End Get
    End Property

    Public ReadOnly Property TutorialMaxTimeMinutes() As String
        Get
            'TutorialMaxTimeMinutes     Max Time of Tutorial, the time will be displayed in minutes

            Return Convert.ToString(VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0"))))
        End Get
    End Property

    Public ReadOnly Property SurveyMaxTimeMinutes() As String
        Get
            'SurveyMaxTimeMinutes     Max Time of Survey, the time will be displayed in minutes

            Return Convert.ToString(VELTADORUtility.ConvertMilliSecondsToMinutes(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0"))))
        End Get
    End Property

    ''' <summary>
    ''' Time used is MaxTime minus TimeRemaining, both from the result element; for example
    ''' 3,600,000 − 900,000 = 2,700,000 ms is passed to GetTimeFromMilliseconds. The result element
    ''' is looked up once for each operand.
    ''' </summary>
    Public ReadOnly Property TimeUsedHoursMinutes() As String
        Get
            ' TimeUsedHoursMinutes Time test taker took to complete the test (1:53)
            Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "MaxTime", "0")) - Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "TimeRemaining", "0"))).ToString
        End Get
    End Property
    ''' <summary>
    ''' Remaining time stored in milliseconds on the result element, formatted by
    ''' GetTimeFromMilliseconds.
    ''' </summary>
    Public ReadOnly Property TimeRemaining() As String
        Get
            Return VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetResultElement(mobjTest, mobjXMLResult, True), "TimeRemaining", "0"))).ToString
        End Get
    End Property

    ''' <summary>
    ''' Turns the form group's Pass flag into the literal text "Pass" or "Fail".
    ''' </summary>
    Public ReadOnly Property PassFailText() As String
        Get
            InitializeTest()
            If mrgtTest.Pass Then
                Return "Pass"
            Else
                Return "Fail"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The Raw properties report unscaled values from the form group; MinScore, CutScore, MaxScore
    ''' and Score below report the matching scaled values.
    ''' </summary>
    Public ReadOnly Property RawMinScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.RawMinScore
        End Get
    End Property

    Public ReadOnly Property RawCutScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.RawCutScore
        End Get
    End Property

    Public ReadOnly Property RawMaxScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.RawMaxScore
        End Get
    End Property

    Public ReadOnly Property RawScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.RawScore
        End Get
    End Property

    Public ReadOnly Property MinScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.ScaledMinScore
        End Get
    End Property

    Public ReadOnly Property CutScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.ScaledCutScore
        End Get
    End Property

    Public ReadOnly Property MaxScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.ScaledMaxScore
        End Get
    End Property

    Public ReadOnly Property Score() As Double
        Get
            InitializeTest()
            Return mrgtTest.ScaledScore
        End Get
    End Property

    ''' <summary>
    ''' Passed through as text from the form group, with no numeric conversion.
    ''' </summary>
    Public ReadOnly Property Percentile() As String
        Get
            InitializeTest()
            Return mrgtTest.Percentile
        End Get
    End Property
    
    Public ReadOnly Property PercentScore() As Double
        Get
            InitializeTest()
            Return mrgtTest.PercentScore
        End Get
    End Property
    Public ReadOnly Property ScoreText() As String
        Get
            InitializeTest()
            Return mrgtTest.ScoreText
        End Get
    End Property
    ''' <summary>
    ''' Counts distinct CS attribute values among the direct children of the result root's Props
    ''' element that carry a CS attribute; ResultXML must be set first.
    ''' </summary>
    Public ReadOnly Property CaseStudyCount() As Integer
        Get
            'Returns # of case studies in the result

            Dim objNL As XmlNodeList = mobjXMLResult.DocumentElement.SelectNodes("Props/*[@CS]")
            ' KeyValue serves as a set here, keyed and valued by the same CS text.
            Dim objSet As New KeyValue()
            Dim strCS As String

            ' For example, children tagged CS "A", "A" and "B" add two keys, so the count is 2.
            For Each objE As XmlElement In objNL
                strCS = VELTADORUtility.GetAttributeValue(objE, "CS", "")
                If Not (objSet.Contains(strCS)) Then
                    objSet(strCS) = strCS
                End If
            Next
            Return objSet.Count

        End Get
    End Property
#End Region

#Region "Test Data Object Functions"
    ''' <summary>
    ''' Subject and the PW properties read the storage record from GetTestInfo, not the definition
    ''' XML, and load it on first use.
    ''' </summary>
    Public ReadOnly Property Subject() As String
        Get
            InitializeTestDataObject()
            Return VELTADORUtility.GetAttributeValue(mobjTestData, "Subject", "")
        End Get
    End Property

    Public ReadOnly Property NamePW() As String
        Get
            InitializeTestDataObject()
            Return VELTADORUtility.GetAttributeValue(mobjTestData, "TestName", "")
        End Get
    End Property

    Public ReadOnly Property DescriptionPW() As String
        Get
            InitializeTestDataObject()
            Return VELTADORUtility.GetAttributeValue(mobjTestData, "TestDescription", "")
        End Get
    End Property

    Public ReadOnly Property FormNamePW() As String
        Get
            InitializeTestDataObject()
            Return VELTADORUtility.GetAttributeValue(mobjTestData, "FormName", "")
        End Get
    End Property

    Public ReadOnly Property FormDescriptionPW() As String
        Get
            InitializeTestDataObject()
            Return VELTADORUtility.GetAttributeValue(mobjTestData, "FormDescription", "")
        End Get
    End Property

    Public ReadOnly Property MaxAttempts() As Integer
        Get
            InitializeTestDataObject()
            ' Any conversion failure, such as non-numeric text or a value beyond Int32, is caught
            ' and reported as 0.
            Try
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTestData, "MaxAttempts", "0"))
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property MaxAttemptDays() As Integer
        Get
            InitializeTestDataObject()
            Try
                ' The attribute read here is named MaxAttemptsDays.
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTestData, "MaxAttemptsDays", "0"))
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property MinTestRetakeDays() As Integer
        Get
            InitializeTestDataObject()
            Try
                Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjTestData, "MinTestRetakeDays", "0"))
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Loads the storage record at most once for each TestObject, and only after a nonzero ResultID
    ''' is set; calls made while ResultID is 0 leave the loaded flag False, so a later call with an
    ''' ID still loads.
    ''' </summary>
    Private Sub InitializeTestDataObject()
        If (Not mblnTestLoaded) AndAlso (mlngResultID <> 0) Then
            ' Cleared first so that a Nothing document from storage leaves no earlier element in
            ' place.
            mobjTestData = Nothing
            Dim objXML As XmlDocument = mobjStorage.GetTestInfo(mlngResultID)
            If Not (objXML Is Nothing) Then
                mobjTestData = objXML.DocumentElement
            End If
            mblnTestLoaded = True
        End If

    End Sub
#End Region

End Class
