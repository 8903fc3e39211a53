Imports VELTADOR.Renvivik
Imports ITS.Diagnostics
Imports BRIDATOR.Utilities

Namespace Renvivik
Public Class Session
    Implements ISession, ICacheObject

    ''' <summary>
    ''' {0} is the session Id. For example, Id 42 gives
    ''' "Renvivik.PerformanceSeries.Provider.Session_42".
    ''' </summary>
    Private Const CacheIdBase As String = "Renvivik.PerformanceSeries.Provider.Session_{0}"

    ''' <summary>
    ''' Content-viewer mode, event recording and trial item display all start off and must be turned
    ''' on by the caller.
    ''' </summary>
    Public Sub New()

        Me.IsContentViewer = False
        Me.RecordEvents = False
        Me.DisplayTrialItems = False


        ' Each instance gets a fresh RequestId, independent of Id.
        Me.RequestId = Guid.NewGuid()
        Me.PreviousItemHadInvalidAnswers = False
    End Sub

#Region "Properties"


    Private _actualGradeLevel As GradeLevel

    Private _startingGradeLevel As GradeLevel


    Public Property TrialItemFinder As Renvivik.ITrialItemFinder Implements Renvivik.ISession.TrialItemFinder

    Public Property RequestId As Guid

    Public Property BrowserId As Integer

    Public Property ScreenAccommodation As Renvivik.ScreenAccommodationType Implements Renvivik.ISession.ScreenAccommodation

    Public Property SpoilReason As Renvivik.AssessmentSpoilReason Implements Renvivik.ISession.SpoilReason

    Public Property IrregularityDetectionOption As Renvivik.IrregularityDetectionOption Implements Renvivik.ISession.IrregularityDetectionOption

    Public Property State As Renvivik.ISessionState Implements Renvivik.ISession.State

    Public Property Id As Long

    Public Property LastActivity As Date?

    Public Property LastTestCompletedTime As Date?

    Public Property Status As Renvivik.AssessmentSessionStatus

    Public Property CurrentSegment As Renvivik.PSSegmentType

    Public Property MachineId As Renvivik.MachineIdentity

    Public Property WatchedTutorial As Boolean

    Public Property IsContentViewer As Boolean Implements Renvivik.ISession.IsContentViewer

    Public Property IsDemo As Boolean Implements Renvivik.ISession.IsDemo

    Public Property DisplayTrialItems As Boolean Implements Renvivik.ISession.DisplayTrialItems

    Public Property AssessmentStartedAt As Date?

    Public Property Skills As AdaptiveSkillCollection Implements Renvivik.ISession.Skills

    ''' <summary>
    '''     This is the grade level that was selected by the user.This never changes.
    ''' </summary>
    Public Property ActualGradeLevel As GradeLevel Implements ISession.ActualGradeLevel
        Set(value As GradeLevel)
            ' Nothing is rejected and the previous value is kept. The getter still returns Nothing
            ' until the first successful set.
            If value Is Nothing Then Throw New Exception("value")
            _actualGradeLevel = value
        End Set
        Get
            Return _actualGradeLevel
        End Get
    End Property

    Public Property AdaptiveTestInstanceId As Int32 Implements Renvivik.ISession.AdaptiveTestInstanceId

    Public Property AdaptiveTestDefinitionId As Int32 Implements Renvivik.ISession.AdaptiveTestDefinitionId

    Public Property AdaptiveTestInstanceSessionId As Int32 Implements Renvivik.ISession.AdaptiveTestInstanceSessionId

    Public Property AreaId As Int32 Implements Renvivik.ISession.AreaId

    Public Property AdaptiveContentBuildId As Int32 Implements Renvivik.ISession.AdaptiveContentBuildId

    Public Property CurriculumAlignmentGuideId As Int64 Implements Renvivik.ISession.CurriculumAlignmentGuideId

    Public Property CustomerId As Integer Implements ISession.CustomerId


    Public Property HasNationalCag As Boolean Implements Renvivik.ISession.HasNationalCag

    Public Property OrganizationId As Integer Implements ISession.OrganizationId

    Public Property IsAccommodated As Boolean Implements ISession.IsAccommodated

    Public Property IpAddress As String

    Public Property IsCourseAccommodated As Boolean Implements ISession.IsCourseAccommodated

    Public Property IsCustomer As Boolean Implements ISession.IsCustomer

    Public Property ShowOnlySkillsInStandard As Boolean Implements ISession.ShowOnlySkillsInStandard

    Public Property PreviousItemHadInvalidAnswers As Boolean

    ''' <summary>
    '''     if we set this, then the adaptive engine will ignore the value entered in the GradeLevel property that comes from
    '''     the user
    '''     and will start testing instead at the starting grade level
    ''' </summary>
    Public Property StartingGradeLevel As GradeLevel Implements ISession.StartingGradeLevel
        Set(value As GradeLevel)
            ' Unlike ActualGradeLevel, Nothing is accepted here.
            _startingGradeLevel = value
        End Set
        Get
            Return _startingGradeLevel
        End Get
    End Property

    Public Property StudentId As Integer Implements ISession.StudentId

    ''' <summary>
    '''     Gets the key used to store this object in the cache.
    ''' </summary>
    Public ReadOnly Property CacheId As String Implements ICacheObject.CacheId
        Get
            ' The key depends only on Id, so two Session objects with the same Id share one cache
            ' entry. Changing Id after caching gives a different key.
            Return CreateCacheId(Me.Id)
        End Get
    End Property

    ''' <summary>
    ''' Shared so a caller can build the key from a session id without loading the session.
    ''' </summary>
    Public Shared Function CreateCacheId(sessionId As Long) As String
        Return String.Format(CacheIdBase, sessionId)
    End Function


    ''' <summary>
    '''     Gets a flag indicating whether or not this object is cacheable. The result of the property should never change
    '''     at runtime.
    ''' </summary>
    Public ReadOnly Property IsCacheable As Boolean Implements ICacheObject.IsCacheable
        Get
            Return True
        End Get
    End Property

    Public Property RecordEvents As Boolean Implements Renvivik.ISession.RecordEvents

    ''' <summary>
    '''     Gets the life of this object in cache from the last time it was accessed in seconds or a TimeSpan.
    ''' </summary>
    Public ReadOnly Property CacheLife As Integer Implements Renvivik.ICacheObject.CacheLife
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Event CachePrep As CachePrepEventHandler Implements Renvivik.ICacheObject.CachePrep

#End Region


    ''' <summary>
    '''     Prepares the object for caching by copying necessary but usually unserialized property values to serialized
    '''     properties.
    '''     This is not called automatically. The user of the caching utility should call this before caching the object. Users
    '''     may subscribe to the CachePrep event to override this method. If the event is not subscribed to, this does nothing.
    ''' </summary>
    Public Sub PrepareForCache() Implements Renvivik.ICacheObject.PrepareForCache

    End Sub

    ''' <summary>
    '''     Copies the data from this instance into the PropertyValues instance passed in
    ''' </summary>
    Public Sub CopyTo(objectToCopyTo As Object) Implements Renvivik.ICacheObject.CopyTo

        Throw New NotImplementedException()

    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' For a non-demo session with answers, State.Finish files the current testlet and sets
    ''' EndOfTest. With no answers, the state gets NoItemsFound instead. If State is Nothing, only
    ''' Status changes. A demo session goes straight to EndOfTest.
    ''' </summary>
    Public Sub Finish() Implements Renvivik.ISession.Finish

        If Not IsDemo Then

            If Me.State IsNot Nothing Then

                ' With zero responses State.Finish is not called, so the current testlet is never
                ' moved into CompletedTestlets.
                If Me.State.EntireTest.Count > 0 Then

                    Me.State.Finish()

                Else

                    'If a session is finished in the starting testlet or second stage testlet and only out of range items onwards have been answered, then status for the overall test will be set to 'No Items Found'
                    Me.State.AssessmentStatus = AssessmentStatus.NoItemsFound

                End If

            End If

        Else

            Me.State.AssessmentStatus = AssessmentStatus.EndOfTest

        End If

        ' This is set after the state changes, and in both the demo and non-demo paths.
        Me.Status = AssessmentSessionStatus.Finished

    End Sub

    ''' <summary>
    ''' Shorthand that passes no item id, no response and force False.
    ''' </summary>
    Public Sub RecordSessionEvent(ByVal action As String, ByVal message As String) Implements Renvivik.ISession.RecordSessionEvent

        Me.RecordSessionEvent(action, message, Nothing, Nothing, False)

    End Sub

    Public Sub RecordSessionEvent(ByVal action As String, ByVal message As String, responseItemId As Long?, itemResponse As String, Optional ByVal force As Boolean = False) Implements Renvivik.ISession.RecordSessionEvent


        ' RecordEvents is False by default, so nothing is recorded unless the caller turns it on.
        If Not Me.RecordEvents Then
            Return
        End If

    End Sub

End Class
End Namespace
