Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.InteropServices
Imports BRIDATOR.Data.AccessClasses.Interfaces

Namespace Renvivik
    ''' <summary>
    ''' ComVisible(False) keeps this interface out of COM type libraries even when the assembly
    ''' itself is exposed to COM.
    ''' </summary>
    <ComVisible(False)>
    Public Interface ICustomerTestSettings
        ''' <summary>
        ''' CustomerId and AreaId match the two arguments of IGlobalContext.GetCustomerTestSettings.
        ''' </summary>
        Property CustomerId() As Integer
        Property AreaId() As Integer
        ''' <summary>
        ''' ISession and ISessionState carry a property of this same enum type.
        ''' </summary>
        Property IrregularityDetectionOption() As IrregularityDetectionOption
        ''' <summary>
        ''' Get or set a Skills Curriculum Alignment Guide ID.
        ''' </summary>
        Property CurriculumAlignmentGuideId() As Integer
        ''' <summary>
        ''' Get or set an Adaptive Test Definition ID.
        ''' </summary>
        Property AdaptiveTestDefinitionId() As Integer
        ''' <summary>
        ''' Get or set an Adaptive Content Build ID.
        ''' </summary>
        Property AdaptiveContentBuildId() As Integer
        Property IsPaying() As Boolean
        Property IsDemo() As Boolean
        Property UseProficiencyForRetests() As Boolean
        Property ShowOnlySkillsInStandard() As Boolean
        Property HasNationalCag() As Boolean
        ''' <summary>
        ''' Gets or sets a value indicating whether to use grade levels from an item's ALIGNMENT_GROUPS
        ''' table when resolving a student attribute secondary sort clause.
        ''' </summary>
        ''' <value>Value indicating whether to use alignment grade levels.</value>
        Property UseAlignmentGradeLevel() As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether to limit items to the student's grade level.
        ''' </summary>
        ''' <value>Value indicating whether to limit to the student grade level.</value>
        Property LimitGradeLevel() As Boolean

        Property ShowResults() As Boolean

        ''' <summary>
        ''' Gets or sets the grade level range.
        ''' </summary>
        ''' <value>The grade level range.</value>
        Property GradeLevelRange() As Integer

        ''' <summary>
        ''' Get or set the list of allowed content areas (i.e. Reading, Math, etc).
        ''' </summary>
        Property AllowedAreaIds() As List(Of Integer)

        ''' <summary>
        ''' The grade level is the only input, so all other parts of the key must come from this
        ''' settings object.
        ''' </summary>
        Function GetSkillCacheKey(ByVal gradeLevel As GradeLevel) As String
    End Interface
End Namespace
