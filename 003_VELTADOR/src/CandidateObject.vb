Option Strict Off
Option Explicit On 

Imports VELTADOR.Storage
Imports VELTADOR.Storage.VELTADORUtility
Imports System.Web
Imports System.Security.Cryptography

Imports System.Xml

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM and script callers reach
''' these members only through late binding.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class CandidateObject

    ''' <summary>
    ''' Candidate data is not read here. The first property read loads it through
    ''' InitializeCandidateObject.
    ''' </summary>
    Public Sub New()

        mblnCandidateObject = False

    End Sub

    Private mobjCandidate As XmlElement
    Private mblnCandidateObject As Boolean, mlngResultID As Long
    Private mobjStorage As IStorage
#Region "ASP Object Properties"

    ''' <summary>
    ''' Candidate XML
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property CandidateXML() As XmlElement
        Set(ByVal Value As XmlElement)
            ' Setting the XML does not mark the object as loaded, so a later storage load can
            ' replace it.
            mobjCandidate = Value
        End Set
    End Property

    ''' <summary>
    ''' Candidate's Login ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CandidateID() As String
            Get
                InitializeCandidateObject()
                Return GetVariableProperty(mobjCandidate, "CandidateID", "")
            End Get
        End Property
        Public ReadOnly Property HasPicture() As Boolean
            Get
                ' A missing, non-numeric, zero or negative PictureID means no picture.
                If PictureID > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    Friend ReadOnly Property PictureID() As Long
        Get
            Dim strPictureID As String

            InitializeCandidateObject()

            strPictureID = GetVariableProperty(mobjCandidate, "PictureID", "")

            ' Values that fail Utility.IsStringNumeric give 0 rather than an exception.
            If Utility.IsStringNumeric(strPictureID, Nothing) Then
                Return Convert.ToInt64(strPictureID)
            Else
                Return 0
            End If
        End Get
      End Property

    ''' <summary>
    ''' Candidate's Salutation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Salutation() As String
        Get
            ' Salutation, Suffix, the phone country codes and College come from CustomProperties
            ' entries, not from fields of the candidate element.
            Return Me.CustomProperty("Salutation")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Suffix
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Suffix() As String
        Get
            Return Me.CustomProperty("Suffix")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Full Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FullName() As String
        Get
            InitializeCandidateObject()
            ' Trim drops the joining space when either name is missing: "Ann" and "" give "Ann",
            ' and two missing names give "".
            Return (GetVariableProperty(mobjCandidate, "FirstName", "") & " " & GetVariableProperty(mobjCandidate, "LastName", "")).Trim
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Last Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastName() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "LastName", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Middle Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MiddleName() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "MiddleName", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's First Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FirstName() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "FirstName", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Address
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Address() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Address", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's City
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property City() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "City", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's State
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property State() As String
        Get
            InitializeCandidateObject()
            ' State is read from the StateRegion field.
            Return GetVariableProperty(mobjCandidate, "StateRegion", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's zip code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PostalCode() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "PostalCode", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's country
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Country() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Country", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's daytime phone number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DayPhone() As String
        Get
            InitializeCandidateObject()
            ' DayPhone reads WorkPhone, and EveningPhone reads HomePhone.
            Return GetVariableProperty(mobjCandidate, "WorkPhone", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's evening phone number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EveningPhone() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "HomePhone", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's mobile phone number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MobilePhone() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "MobilePhone", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's email address
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Email() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Email", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's day phone country code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DayPhoneCountryCode() As String
        Get
            Return Me.CustomProperty("DayPhoneCountryCode")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's night phone country code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EveningPhoneCountryCode() As String
        Get
            Return Me.CustomProperty("EveningPhoneCountryCode")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's mobile phone country code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MobilePhoneCountryCode() As String
        Get
            Return Me.CustomProperty("MobilePhoneCountryCode")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's college
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property College() As String
        Get
            Return Me.CustomProperty("College")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's company
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Company() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Company", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's gender
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Gender() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Gender", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's date of birth
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DateOfBirth() As DateTime
        Get
            Dim result As DateTime
            InitializeCandidateObject()
            Dim dob As String = GetVariableProperty(mobjCandidate, "DateOfBirth", "")
            ' A missing or unparseable birth date yields the current date and time rather than an
            ' exception, and Age then comes out as 0.
            result = DateTime.Now()
            Dim parsedDate As DateTime = result

            If dob IsNot Nothing Then
                ' A "T" between date and time is turned into a space before parsing.
                dob = dob.Replace("T"c, " "c)
                If DateTime.TryParse(dob, parsedDate) Then
                    result = parsedDate
                End If
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Candidate's age
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Age() As Integer
        Get
            Dim dob As DateTime

            InitializeCandidateObject()

            dob = Me.DateOfBirth

            ' Today's month and day are placed in the birth year. If that falls before the birth
            ' date, this year's birthday is still ahead and one is subtracted. For a birthday
            ' later in the year than today and 24 calendar years apart, the result is 24 - 1 = 23.
            Dim SimpleBirthday As DateTime = New DateTime(dob.Year, DateTime.Now.Month, Math.Min(DateTime.Now.Day, DateTime.DaysInMonth(dob.Year, DateTime.Now.Month)))

            If SimpleBirthday.Date < dob.Date Then
                Return DateTime.Now.Year - dob.Year - 1
            Else
                Return DateTime.Now.Year - dob.Year
            End If
        End Get
    End Property

    ''' <summary>
    ''' Candidate's job title
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JobTitle() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "JobTitle", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Program Candidate ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProgramCandidateID() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "ProgramCandidateID", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's student ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StudentIdentifier() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "StudentIdentifier", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's current grade
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Grade() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "Grade", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's testing grade
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TestingGrade() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "TestingGrade", "")
        End Get
    End Property

    ''' <summary>
    ''' Candidate's Social Security Number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SSN() As String
        Get
            InitializeCandidateObject()
            Return GetVariableProperty(mobjCandidate, "SSN", "")
        End Get
    End Property

    ''' <summary>
    ''' Storage Object Property
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property StorageObject() As IStorage
        Set(ByVal Value As IStorage)
            mobjStorage = Value
        End Set
    End Property

    ''' <summary>
    ''' Results ID Number Property
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ResultID() As Long
        Set(ByVal Value As Long)
            ' A ResultID of zero means the candidate is never loaded from storage.
            mlngResultID = Value
        End Set
    End Property
#End Region

#Region "ASP Object Methods"

    ''' <summary>
    ''' Arbitrary candidate properties
    ''' </summary>
    ''' <param name="PropertyName">The name of the property</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property CustomProperty(ByVal PropertyName As String) As String
        Get

            Dim xmlAnswer As XmlElement

            InitializeCandidateObject()

            If Not mobjCandidate Is Nothing Then

                ' This finds the Property child whose Name element equals PropertyName and returns
                ' its Answer. With no candidate or no match the result is an empty string. As the
                ' Default property it can be read as candidate("Name").
                xmlAnswer = mobjCandidate.SelectSingleNode("CustomProperties/Property[Name='" & PropertyName & "']")

                If Not xmlAnswer Is Nothing Then
                    Return GetVariableProperty(xmlAnswer, "Answer", "")
                End If

            End If

            Return String.Empty

        End Get
    End Property

    ''' <summary>
    ''' Loads the candidate XML for the result from storage, once
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeCandidateObject()

        Dim objCandidateInfo As XmlDocument

        ' Loading happens at most once per instance and only for a nonzero ResultID. In that case
        ' StorageObject must be set before the first property read. With ResultID 0, data comes
        ' only from CandidateXML.
        If Not mblnCandidateObject AndAlso mlngResultID <> 0 Then

            objCandidateInfo = mobjStorage.GetCandidateInfo(mlngResultID)

            If Not objCandidateInfo Is Nothing Then
                ' This replaces any XML set earlier through CandidateXML. XML set directly is kept
                ' only if ResultID is 0, the load has already run, or storage returns Nothing.
                Me.CandidateXML = objCandidateInfo.DocumentElement
            End If

            ' The flag is set even when storage returns Nothing. A missing candidate is then not
            ' looked up again, and every property returns its default.
            mblnCandidateObject = True

        End If

    End Sub
#End Region

End Class
