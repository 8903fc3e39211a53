' Holds the settings that apply to one customer in one subject area and builds the string keys
' used to find them or data derived from them in a cache. The plain key joins customer and area,
' while the cache id adds the full type name in front so it differs from ids built by other
' cacheable types such as the organization contact holder. The skill key ignores the customer and
' instead combines the grade level with the alignment, range and three yes/no settings. Instances
' report a cache life of 300.
Namespace Renvivik
Public Class CustomerTestSettings
    Implements ICustomerTestSettings, ICacheObject

    ''' <summary>
    ''' The full type name is computed once and used as the prefix of every cache id built below.
    ''' </summary>
    Private Shared Name As String = GetType(CustomerTestSettings).FullName

    ''' <summary>
    ''' A testlet score is saved only once the testlet holds at least this many responses.
    ''' </summary>
    Public Const MinimumTotalResponsesToPublishScore As Integer = 1

    Public Sub New()
        ' Starts as an empty list so callers can add area ids without a null check.
        AllowedAreaIds = New List(Of Integer)()
    End Sub

    Public Property CustomerId As Integer Implements ICustomerTestSettings.CustomerId
    Public Property AreaId As Integer Implements ICustomerTestSettings.AreaId
    Public Property IrregularityDetectionOption As IrregularityDetectionOption Implements ICustomerTestSettings.IrregularityDetectionOption
    Public Property CurriculumAlignmentGuideId As Integer Implements ICustomerTestSettings.CurriculumAlignmentGuideId
    Public Property AdaptiveTestDefinitionId As Integer Implements ICustomerTestSettings.AdaptiveTestDefinitionId
    Public Property IsPaying As Boolean Implements ICustomerTestSettings.IsPaying
    Public Property IsDemo As Boolean Implements ICustomerTestSettings.IsDemo
    Public Property UseProficiencyForRetests As Boolean Implements ICustomerTestSettings.UseProficiencyForRetests
    Public Property ShowOnlySkillsInStandard As Boolean Implements ICustomerTestSettings.ShowOnlySkillsInStandard
    Public Property HasNationalCag As Boolean Implements ICustomerTestSettings.HasNationalCag
    Public Property UseAlignmentGradeLevel As Boolean Implements ICustomerTestSettings.UseAlignmentGradeLevel
    Public Property LimitGradeLevel As Boolean Implements ICustomerTestSettings.LimitGradeLevel
    Public Property GradeLevelRange As Integer Implements ICustomerTestSettings.GradeLevelRange
    Public Property AdaptiveContentBuildId As Integer Implements ICustomerTestSettings.AdaptiveContentBuildId
    Public Property ShowResults As Boolean Implements ICustomerTestSettings.ShowResults
    Public Property AllowedAreaIds As List(Of Integer) Implements ICustomerTestSettings.AllowedAreaIds

    ''' <summary>
    ''' Example: customer 12 in area 3 gives "12:3".
    ''' </summary>
    Public Function GetKey() As [String]
        Return GetKey(Me.CustomerId, Me.AreaId)
    End Function

    Public Shared Function GetKey(customerId As Integer, areaId As Integer) As [String]
        Return String.Format("{0}:{1}", customerId, areaId)
    End Function

    ''' <summary>
    ''' CustomerId is not part of this key, so customers whose area, alignment guide, range and
    ''' three flags match produce the same key and share cached skill data. Each flag becomes "T" or
    ''' "F" in a fixed order. For example, area 2, guide 40, range 1, LimitGradeLevel true and the
    ''' other two flags false give "&lt;grade name&gt;:2:40:1:T:F:F". Changing the order or adding a
    ''' field changes every key.
    ''' </summary>
    Public Function GetSkillCacheKey(gradeLevel As GradeLevel) As String Implements ICustomerTestSettings.GetSkillCacheKey
        Dim limitGradeLevelChar As String = "F"
        Dim useAliGradeLevelChar As String = "F"
        Dim showOnlySkillsChar As String = "F"
        If (Me.LimitGradeLevel) Then
            limitGradeLevelChar = "T"
        End If
        If (Me.UseAlignmentGradeLevel) Then
            useAliGradeLevelChar = "T"
        End If
        If (Me.ShowOnlySkillsInStandard) Then
            showOnlySkillsChar = "T"
        End If
        Return String.Format("{0}:{1}:{2}:{3}:{4}:{5}:{6}",
                                           gradeLevel.ToString(),
                                           Me.AreaId,
                                           Me.CurriculumAlignmentGuideId,
                                           Me.GradeLevelRange,
                                           limitGradeLevelChar,
                                           useAliGradeLevelChar,
                                           showOnlySkillsChar)
    End Function

    ''' <summary>
    ''' Example: customer 12, organization 7, area 3 gives "&lt;type name&gt;_12_7:3", which has a
    ''' different shape from the two-part id that CacheId uses.
    ''' </summary>
    Public Shared Function CreateCacheId(customerId As Integer, organizationId As Integer, areaId As Integer) As String
        Return String.Format("{0}_{1}_{2}:{3}", Name, customerId, organizationId, areaId)
    End Function

    ''' <summary>
    ''' Example: customer 12, area 3 gives "&lt;type name&gt;_12:3". Lookups must use this overload
    ''' to find an instance stored under its CacheId.
    ''' </summary>
    Public Shared Function CreateCacheId(customerId As Integer, areaId As Integer) As String
        Return String.Format("{0}_{1}:{2}", Name, customerId, areaId)
    End Function

    Public ReadOnly Property CacheId As String Implements ICacheObject.CacheId
        Get
            Return CreateCacheId(Me.CustomerId, Me.AreaId)
        End Get
    End Property

    Public ReadOnly Property IsCacheable As Boolean Implements ICacheObject.IsCacheable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CacheLife As Integer Implements ICacheObject.CacheLife
        Get
            ' Returns 300, written as five times sixty.
            Return 60 * 5
        End Get
    End Property

    Public Event CachePrep As CachePrepEventHandler Implements ICacheObject.CachePrep

    ''' <summary>
    ''' Has no work to do before caching.
    ''' </summary>
    Public Sub PrepareForCache() Implements ICacheObject.PrepareForCache
    End Sub

    Public Sub CopyTo(o As Object) Implements ICacheObject.CopyTo
        Throw New NotImplementedException()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
