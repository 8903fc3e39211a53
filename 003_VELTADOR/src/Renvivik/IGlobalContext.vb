' Declares the shared services an adaptive test draws on: loading item pools, testlet parameters,
' test definitions, trial passages and skills by id, exposing norm, testing-window and
' item-passage collections, and resolving per-customer test settings. Sessions and this context
' both carry a TrialItemFinder, so a caller can choose either source.
Option Explicit On
Option Infer Off
Option Strict On
Namespace Renvivik
    Public Interface IGlobalContext

        Function LoadItemPool(ByVal itemPoolId As Integer) As IItemPool

        Function LoadTestletParameters(ByVal testletId As Long) As AdaptiveTestletParameters

        Function LoadTestDefinition(ByVal testId As Integer) As IAdaptiveTestDefinition

        Function LoadTrialPassage(ByVal passageId As Integer) As AdaptivePassageStruct

        ''' <summary>
        ''' LoadSkills takes the whole session rather than an id, so the skill set it returns can
        ''' depend on any session field, such as area, alignment guide or grade level.
        ''' </summary>
        Function LoadSkills(ByVal session As ISession) As AdaptiveSkillCollection

        Property AlwaysShowTrialItems() As Boolean
        Property TrialItemFinder As ITrialItemFinder
        ReadOnly Property TrialPassageGradeRanges() As TrialPassageGradeRangeCollection
        ''' <summary>
        ''' Used to get the Norm Percentiles.
        ''' </summary>
        ReadOnly Property NormPercentiles() As NormPercentileCollection
        ReadOnly Property NormPeriods() As NormPeriodCollection
        ReadOnly Property TestingWindows() As TestingWindowCollection
        ReadOnly Property ItemPassageCollection() As AdaptiveItemPassageCollection

        Property UnacceptableLoadTime() As Integer

        Function GetCustomerTestSettings(customerId As Integer, areaId As Integer) As ICustomerTestSettings

        ''' <summary>
        ''' Differs from GetCustomerTestSettings only by the extra organization id, and both return
        ''' the same ICustomerTestSettings contract.
        ''' </summary>
        Function GetMultiCAGCustomerTestSettings(customerId As Integer, organizationId As Integer, areaId As Integer) As ICustomerTestSettings
    End Interface
End Namespace
