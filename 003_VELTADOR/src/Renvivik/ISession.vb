' Describes one student's adaptive test session: identity and customer ids, content, build and
' alignment ids, grade levels, accommodation flags, and a State object that holds the test's
' running progress. Events are logged through RecordSessionEvent, and Finish ends the session.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.InteropServices

Namespace Renvivik
    <ComVisible(False)>
    Public Interface ISession
        Property State() As ISessionState
        ''' <summary>
        ''' The session carries its own finder, and ITrialItemFinder.FindTrialItem takes the session
        ''' itself as an argument.
        ''' </summary>
        Property TrialItemFinder As ITrialItemFinder
        Property ActualGradeLevel() As GradeLevel
        Property SpoilReason() As AssessmentSpoilReason
        Property IrregularityDetectionOption() As IrregularityDetectionOption
        Property AdaptiveTestInstanceId() As Integer
        ''' <summary>
        ''' Gets or sets an identifier for an IAdaptiveTestDefinition.
        ''' </summary>
        ''' <returns>Returns an identifier for an IAdaptiveTestDefinition.</returns>
        Property AdaptiveTestDefinitionId() As Integer

        Property AdaptiveTestInstanceSessionId() As Integer

        Property AreaId() As Integer
        Property AdaptiveContentBuildId() As Integer
        ''' <summary>
        ''' This is Int64 while ICustomerTestSettings declares CurriculumAlignmentGuideId as
        ''' Integer, so copying settings into a session widens implicitly, but copying back needs an
        ''' explicit narrowing conversion under Option Strict On.
        ''' </summary>
        Property CurriculumAlignmentGuideId() As Int64
        Property CustomerId() As Integer
        Property OrganizationId() As Integer
        Property HasNationalCag() As Boolean
        Property IsContentViewer() As Boolean
        Property IsDemo() As Boolean
        Property DisplayTrialItems() As Boolean
        Property Skills() As AdaptiveSkillCollection
        Property IsAccommodated() As Boolean
        Property IsCourseAccommodated() As Boolean
        Property IsCustomer() As Boolean
        Property ShowOnlySkillsInStandard() As Boolean
        Property StartingGradeLevel() As GradeLevel
        Property StudentId() As Integer

        Property RecordEvents() As Boolean

        Property ScreenAccommodation() As ScreenAccommodationType

        Sub Finish()

        Sub RecordSessionEvent(ByVal action As String, ByVal message As String)
        ''' <summary>
        ''' The overload adds item-level detail; responseItemId is nullable so it can be Nothing,
        ''' and force is False unless the caller passes it.
        ''' </summary>
        Sub RecordSessionEvent(ByVal action As String, ByVal message As String, ByVal responseItemId As Long?, ByVal itemResponse As String, Optional ByVal force As Boolean = False)
    End Interface
End Namespace
