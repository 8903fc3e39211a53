' Holds the in-memory data that test processing shares: test definitions keyed by test id,
' customer settings keyed by string, and fixed collections for trial passages, norms, testing
' windows and item passages. LoadTestDefinition answers from memory. Item pools, testlet
' parameters, trial passages, skills and customer settings are fetched on every call through the
' ProviderDataAccess singleton, with no caching in this class. LoadSkills chains two of those
' fetches: it resolves multi-CAG settings from the session, then asks for skills at the session's
' actual grade level. The crypto key and initialization vector stay Nothing until InitializeCrypto
' is called.
Imports System.Globalization

Namespace Renvivik
    Public Class GlobalContext
        Implements IGlobalContext

#Region " Private Fields "

        ''' <summary>
        ''' Required byte length for both the decoded key and the decoded initialization vector.
        ''' Being Friend, it is visible to the rest of the assembly.
        ''' </summary>
        Friend Const KeySize As Integer = 16
        ''' <summary>
        ''' Both crypto fields are filled only by InitializeCrypto.
        ''' </summary>
        Private cryptoInitializationVector As Byte()
        Private cryptoKey As Byte()
        Private testletParameters As New AdaptiveTestletParameterCollection

        ''' <summary>
        ''' LoadTestDefinition reads whatever dictionary is current, so replacing it through the
        ''' setter changes every later lookup.
        ''' </summary>
        Private _TestDefinitions As Dictionary(Of Integer, AdaptiveTestDefinition)

        Private _CustomerTestSettings As Dictionary(Of String, CustomerTestSettings)

        Private _AlwaysShowTrialItems As Boolean
        ''' <summary>
        ''' No member here replaces these collection instances; callers change their contents
        ''' through the read-only properties.
        ''' </summary>
        Private _TrialPassageGradeRanges As New TrialPassageGradeRangeCollection
        Private _TrialItemFinder As ITrialItemFinder
        Private _NormPercentiles As New NormPercentileCollection
        Private _NormPeriods As New NormPeriodCollection
        Private _TestingWindows As New TestingWindowCollection
        Private _ItemPassageCollection As AdaptiveItemPassageCollection = New AdaptiveItemPassageCollection()

        Private _UnacceptableLoadTime As Integer

#End Region

#Region " Public Constructors "

        ''' <summary>
        ''' Only the two dictionaries are created here. The other collections come from their field
        ''' initializers, and the trial item finder and load time keep their defaults of Nothing and
        ''' 0.
        ''' </summary>
        Public Sub New()
            'A GlobalContext consists of the data required to construct and process all possible TestDefinitions.
            'this procedure will be called only once when a new AppDomain is created. This is the section of code where
            '1.) if you use flat files to store your data, you'd read them in here.
            '2.) if you get your data from a database/transmission, you can read them in here.
            '3.) if you use an object model to construct all tests you can write that code here.
            'The data in the GlobalContext persists entirely within memory. There is no compiling of binaries, or code. This is not
            'intended to run as a compiled exe, but rather as an Enterprise Web module.

            'establish a new TestDefinitions collection.
            TestDefinitions = New Dictionary(Of Integer, AdaptiveTestDefinition)
            Me.CustomerTestSettings = New Dictionary(Of String, CustomerTestSettings)
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The setter accepts any dictionary, including Nothing. With Nothing, LoadTestDefinition
        ''' fails on ContainsKey with a NullReferenceException.
        ''' </summary>
        Public Property TestDefinitions As Dictionary(Of Integer, AdaptiveTestDefinition)
            Get
                Return _TestDefinitions
            End Get
            Set(value As Dictionary(Of Integer, AdaptiveTestDefinition))
                _TestDefinitions = value
            End Set
        End Property

        Public Property CustomerTestSettings As Dictionary(Of String, CustomerTestSettings)
            Get
                Return _CustomerTestSettings
            End Get
            Set(value As Dictionary(Of String, CustomerTestSettings))
                _CustomerTestSettings = value
            End Set
        End Property

        Public Property AlwaysShowTrialItems As Boolean Implements IGlobalContext.AlwaysShowTrialItems
            Get
                Return _AlwaysShowTrialItems
            End Get
            Set(value As Boolean)
                _AlwaysShowTrialItems = value
            End Set
        End Property

        ''' <summary>
        ''' Each read-only property returns the same instance every time, so additions made by one
        ''' caller are seen by all.
        ''' </summary>
        Public ReadOnly Property TrialPassageGradeRanges As TrialPassageGradeRangeCollection _
            Implements IGlobalContext.TrialPassageGradeRanges
            Get
                Return _TrialPassageGradeRanges
            End Get
        End Property

        Public Property TrialItemFinder As ITrialItemFinder Implements IGlobalContext.TrialItemFinder
            Get
                Return _TrialItemFinder
            End Get
            Set(value As ITrialItemFinder)
                _TrialItemFinder = value
            End Set
        End Property

        Public ReadOnly Property NormPercentiles As NormPercentileCollection Implements IGlobalContext.NormPercentiles
            Get
                Return _NormPercentiles
            End Get
        End Property

        Public ReadOnly Property NormPeriods As NormPeriodCollection Implements IGlobalContext.NormPeriods
            Get
                Return _NormPeriods
            End Get
        End Property

        Public ReadOnly Property TestingWindows As TestingWindowCollection Implements IGlobalContext.TestingWindows
            Get
                Return _TestingWindows
            End Get
        End Property

        Public ReadOnly Property ItemPassageCollection As AdaptiveItemPassageCollection Implements IGlobalContext.ItemPassageCollection
            Get
                Return _ItemPassageCollection
            End Get
        End Property

        ''' <summary>
        ''' The value is stored as given with no range check, and it is 0 until set.
        ''' </summary>
        Public Property UnacceptableLoadTime As Integer Implements IGlobalContext.UnacceptableLoadTime
            Get
                Return _UnacceptableLoadTime
            End Get
            Set(value As Integer)
                _UnacceptableLoadTime = value
            End Set
        End Property

#End Region

#Region " Public methods & Events "

        ''' <summary>
        ''' This goes to the data access singleton on every call; the CustomerTestSettings
        ''' dictionary held by this object is not consulted.
        ''' </summary>
        Public Function GetCustomerTestSettings(customerId As Integer, areaId As Integer) As ICustomerTestSettings Implements IGlobalContext.GetCustomerTestSettings
            Return ProviderDataAccess.Instance.LoadCustomerTestSettings(customerId, areaId)
        End Function

        Public Function GetMultiCAGCustomerTestSettings(customerId As Integer, organizationId As Integer, areaId As Integer) As ICustomerTestSettings Implements IGlobalContext.GetMultiCAGCustomerTestSettings
            Return ProviderDataAccess.Instance.LoadMultiCAGCustomerTestSettings(customerId, organizationId, areaId)
        End Function

        ''' <summary>
        ''' Both arguments are decoded from Base64 first, so malformed text raises FormatException
        ''' before any length check. The key is then checked before the vector, so when both are the
        ''' wrong size only the key error is reported. Example: a 24-character Base64 string ending
        ''' in two padding characters decodes to 16 bytes and passes.
        ''' </summary>
        Public Sub InitializeCrypto(key As String, initializationVector As String)
            cryptoKey = Convert.FromBase64String(key)
            cryptoInitializationVector = Convert.FromBase64String(initializationVector)
            If cryptoKey.Length <> KeySize Then
                Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Key Parameter is Expecting a base64 string that decodes into {0} bytes.", KeySize))
            ElseIf cryptoInitializationVector.Length <> KeySize Then
                Throw New Exception(String.Format(CultureInfo.InvariantCulture, "initializationVector Parameter is Expecting a base64 string that decodes into {0} bytes", KeySize))
            End If
        End Sub

        Public Function LoadItemPool(itemPoolId As Integer) As IItemPool Implements IGlobalContext.LoadItemPool
            Return ProviderDataAccess.Instance.LoadItemPool(itemPoolId)
        End Function

        Public Function LoadTestletParameters(testletId As Long) As AdaptiveTestletParameters Implements IGlobalContext.LoadTestletParameters
            Return ProviderDataAccess.Instance.LoadTestletParameters(testletId)
        End Function

        ''' <summary>
        ''' A missing id returns Nothing instead of throwing, and nothing is fetched from the data
        ''' access layer.
        ''' </summary>
        Public Function LoadTestDefinition(testId As Integer) As IAdaptiveTestDefinition Implements IGlobalContext.LoadTestDefinition
            If Me.TestDefinitions.ContainsKey(testId) Then
                Return TestDefinitions(testId)
            End If
            Return Nothing
        End Function

        Public Function LoadTrialPassage(passageId As Integer) As AdaptivePassageStruct Implements IGlobalContext.LoadTrialPassage
            Return ProviderDataAccess.Instance.LoadTrialPassage(passageId)
        End Function

        ''' <summary>
        ''' The session must not be Nothing. Its customer, organization and area select the
        ''' multi-CAG settings, which go with ActualGradeLevel to the skill loader, so each call
        ''' makes two data access requests.
        ''' </summary>
        Public Function LoadSkills(session As ISession) As AdaptiveSkillCollection Implements IGlobalContext.LoadSkills
            Return ProviderDataAccess.Instance.LoadSkills(GetMultiCAGCustomerTestSettings(session.CustomerId, session.OrganizationId, session.AreaId), session.ActualGradeLevel)
        End Function

#End Region
    End Class
End Namespace
