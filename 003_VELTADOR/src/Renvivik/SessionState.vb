' Holds the state of one adaptive test session: the testlet in progress, the completed testlets,
' every scored response, the ability estimates (ease adjustment, random wobble, search
' proficiency) and optional irregularity tracking. SetNextTestlet opens a testlet, and AddAnswer
' then writes each response both to EntireTest and to the open testlet, so SetNextTestlet must run
' before the first AddAnswer. Finish moves any open testlet into CompletedTestlets and sets the
' status to EndOfTest. Reset clears the test data so the same instance can start again.
Imports VELTADOR.Renvivik
Imports BRIDATOR.Utilities


Namespace Renvivik
''' <summary>
''' Contains state variables that are specific to a particular session
''' </summary>
Public Class SessionState
    Implements ISessionState


#Region "Fields"

    Private _easeAdjustment As Logit

    Private _randomWobble As Logit

    Private _irregularityDetectionOption As IrregularityDetectionOption

    Private _searchProficiency As Logit


#End Region


#Region "Properties"

    ''' <summary>
    ''' Starts with status Unknown, empty collections and no open testlet. PastTestItems and
    ''' PastTestPassages are left Nothing. The three Logit fields are also left Nothing until their
    ''' setters assign a real value.
    ''' </summary>
    Public Sub New(goofOffOption As IrregularityDetectionOption)

        Me.AssessmentStatus = VELTADOR.Renvivik.AssessmentStatus.Unknown
        CompletedTestlets = New List(Of ITestletState)()
        CurrentTestItems = New ItemHistoryCollection()
        CurrentTestPassages = New ItemHistoryCollection()
        CurrentTestlet = Nothing
        EntireTest = New AdaptiveItemResponseCollection()
        Me.IrregularityDetectionOption = goofOffOption

        ' An IrregularityTracker is only created here when detection is on. AddAnswer also creates
        ' one on demand, in case the option is changed after construction.
        If Me.IrregularityDetectionOption <> IrregularityDetectionOption.DoNotDetect Then
            Me.IrregularityTracker = New IrregularityTracker()
        End If

        LastTestletId = Nothing
        PassageItems = 0
        PastTestItems = Nothing
        PastTestPassages = Nothing
        SpoilReason = AssessmentSpoilReason.NotSpoiled
        StartTime = Date.Now()
        TaintedScore = False
        TestTrialItemsSeen = 0

        _easeAdjustment = Nothing
        _randomWobble = Nothing
        _searchProficiency = Nothing


    End Sub

    Public Property IrregularityTracker As IrregularityTracker

    Public Property AssessmentStatus As Renvivik.AssessmentStatus Implements Renvivik.ISessionState.AssessmentStatus

    Public Property SpoilReason As Renvivik.AssessmentSpoilReason

    Private skills As AdaptiveSkillCollection

    Public Property CurrentTestlet As Renvivik.ITestletState Implements Renvivik.ISessionState.CurrentTestlet

    Public Property CompletedTestlets As IList(Of Renvivik.ITestletState) Implements Renvivik.ISessionState.CompletedTestlets

    Public Property EntireTest As Renvivik.AdaptiveItemResponseCollection Implements Renvivik.ISessionState.EntireTest

    Public Property CurrentTestItems As Renvivik.ItemHistoryCollection Implements Renvivik.ISessionState.CurrentTestItems

    Public Property CurrentTestPassages As Renvivik.ItemHistoryCollection Implements Renvivik.ISessionState.CurrentTestPassages

    Public Property PastTestItems As Renvivik.ItemHistoryCollection Implements Renvivik.ISessionState.PastTestItems

    Public Property PastTestPassages As Renvivik.ItemHistoryCollection Implements Renvivik.ISessionState.PastTestPassages

    Public Property StartTime As Date Implements Renvivik.ISessionState.StartTime

    ''' <summary>
    ''' The setter rejects Nothing and meaningless logits. Only the constructor and Reset, which
    ''' write the field directly, leave it Nothing, so callers of the getter can still receive
    ''' Nothing before the first assignment.
    ''' </summary>
    Public Property EaseAdjustment As Logit Implements Renvivik.ISessionState.EaseAdjustment
        Set(value As Logit)
            If value Is Nothing Then Throw New Exception("value")
            If value.IsMeaningless Then Throw New Exception("value Parameter Cannot be Meaningless.")
            _easeAdjustment = value
        End Set
        Get
            Return _easeAdjustment
        End Get
    End Property

    Public Property LastTestletId As Int64? Implements Renvivik.ISessionState.LastTestletId

    Public Property IrregularityDetectionOption As IrregularityDetectionOption Implements Renvivik.ISessionState.IrregularityDetectionOption
        Get
            Return _irregularityDetectionOption
        End Get
        Set(value As IrregularityDetectionOption)
            _irregularityDetectionOption = value
        End Set
    End Property

    Public Property PassageItems As Byte

    Public Property RandomWobble As Logit Implements Renvivik.ISessionState.RandomWobble
        Set(value As Logit)
            If value Is Nothing Then Throw New Exception("value")
            If value.IsMeaningless Then Throw New Exception("value Parameter Cannot be Meaningless.")
            _randomWobble = value
        End Set
        Get
            Return _randomWobble
        End Get
    End Property

    Public Property SearchProficiency As Logit Implements Renvivik.ISessionState.SearchProficiency
        Set(value As Logit)
            If value Is Nothing Then Throw New Exception("value")
            If value.IsMeaningless Then Throw New Exception("value Parameter Cannot be Meaningless.")
            _searchProficiency = value
        End Set
        Get
            Return _searchProficiency
        End Get
    End Property

    Public Property TaintedScore As Boolean Implements Renvivik.ISessionState.TaintedScore

    Public Property TestTrialItemsSeen As Byte Implements Renvivik.ISessionState.TestTrialItemsSeen

#End Region

#Region "Shared Properties and Methods"

    ''' <summary>
    ''' Logs the answer, runs irregularity detection unless it is disabled or the caller passes
    ''' ignoreIrregularity, then records the response. CurrentTestlet and its CurrentItem must be
    ''' set before this is called, because both are used without a null check.
    ''' </summary>
    Public Sub AddAnswer(session As ISession, scoredResponse As ScoredResponse, ignoreIrregularity As Boolean) Implements ISessionState.AddAnswer

        Dim txt As String = "incorrect"

        If scoredResponse.IsCorrect Then

            txt = "correct"

        End If

        session.RecordSessionEvent("AddAnswer", "Adding " & txt & " answer " & scoredResponse.AnswerString & "(" & scoredResponse.TimeToAnswer.ToString() & "ms) to state.")

        If Me.IrregularityDetectionOption <> IrregularityDetectionOption.DoNotDetect AndAlso Not ignoreIrregularity Then

            ' Covers the case where the session was built with DoNotDetect and the option was
            ' switched on later, so Detect always has a tracker to run on.
            If Me.IrregularityTracker Is Nothing Then

                Me.IrregularityTracker = New IrregularityTracker()

            End If

            Me.IrregularityTracker.Detect(session, Me.IrregularityDetectionOption, scoredResponse.Letter, scoredResponse.IsCorrect, scoredResponse.TimeToAnswer)

        Else

            ' Logs why detection was skipped: either the caller asked to ignore it or the option
            ' is DoNotDetect.
            session.RecordSessionEvent("AddAnswer", "Ignore irregularity = " & ignoreIrregularity.ToString() & ", option = " & Me.IrregularityDetectionOption.ToString())

        End If


        ' The response takes its difficulty from the item currently shown. The same instance is
        ' added to both the whole-test list and the testlet's own list.
        Dim itemResponse = New AdaptiveItemResponse(Me.CurrentTestlet.CurrentItem.Difficulty, scoredResponse.IsCorrect)

        Me.EntireTest.Add(itemResponse)
        Me.CurrentTestlet.Responses.Add(itemResponse)

        ' TimeToRead is nullable, and only positive values are kept. A missing value or a zero
        ' time is not added to the passage read times.
        If scoredResponse.TimeToRead.HasValue AndAlso scoredResponse.TimeToRead > 0 Then

            Me.CurrentTestlet.PassageReadTimes.Add(scoredResponse.TimeToRead.Value)

        End If

    End Sub

    ''' <summary>
    '''     Resets the current testlet and adds a new one to the testlets collection.
    ''' </summary>
    ''' <param name="adaptiveTestletId"></param>
    Public Sub SetNextTestlet(adaptiveTestletId As Integer) Implements Renvivik.ISessionState.SetNextTestlet

        ' On the first call there is no open testlet, so nothing is archived. For example, calling
        ' with 5 and then with 7 leaves testlet 5 in CompletedTestlets, sets LastTestletId to 5
        ' and makes testlet 7 current.
        If CurrentTestlet IsNot Nothing Then

            CompletedTestlets.Add(CurrentTestlet)

            LastTestletId = CurrentTestlet.AdaptiveTestletId

        End If

        CurrentTestlet = New TestletState(adaptiveTestletId)

    End Sub

    ''' <summary>
    '''     Finishes the current testlet if it has not been finished already and adds it to the completed testlets collection.
    ''' </summary>
    Public Sub Finish() Implements Renvivik.ISessionState.Finish


        ' Clearing CurrentTestlet here means a second call to Finish adds nothing more to
        ' CompletedTestlets. The status is still set to EndOfTest on every call.
        If CurrentTestlet IsNot Nothing Then

            CompletedTestlets.Add(CurrentTestlet)

            LastTestletId = CurrentTestlet.AdaptiveTestletId

            CurrentTestlet = Nothing

        End If

        AssessmentStatus = VELTADOR.Renvivik.AssessmentStatus.EndOfTest

    End Sub

    ''' <summary>
    ''' Does nothing unless a passage is open. It resets the testlet's own PassageItems counter, not
    ''' the session-level PassageItems.
    ''' </summary>
    Public Sub FinishCurrentPassage() Implements Renvivik.ISessionState.FinishCurrentPassage

        If CurrentTestlet IsNot Nothing AndAlso CurrentTestlet.CurrentPassage IsNot Nothing Then

            CurrentTestlet.CurrentPassage = Nothing

            CurrentTestlet.PassageItems = 0

        End If

    End Sub

    ''' <summary>
    '''     Removes all evidence of all testlets and state information
    ''' </summary>
    Public Sub Reset() Implements Renvivik.ISessionState.Reset

        ' The backing fields are written directly because the property setters throw on Nothing.
        _randomWobble = Nothing

        _searchProficiency = Nothing

        _easeAdjustment = Nothing

        ' AssessmentStatus, SpoilReason, StartTime, TaintedScore, the past-test collections and
        ' the irregularity tracker are not touched by Reset.
        CompletedTestlets.Clear()

        CurrentTestItems.Clear()

        CurrentTestlet = Nothing

        CurrentTestPassages.Clear()

        EntireTest.Clear()

        LastTestletId = Nothing

        PassageItems = 0

        TestTrialItemsSeen = 0

    End Sub


#End Region
End Class
End Namespace
