' Records one scored answer from an adaptive test, together with the position, timing and
' identifiers needed to trace it. The constructor copies its arguments and reads the rest from the
' session's current state and from the context's testlet parameters. It must therefore run while
' the answered item's testlet is current and before the response is added to the session's lists.
' AnswerCode, Letter and GetAnswerType are derived on demand from Result and AnswerString.
Namespace Renvivik
    '''<summary>
    '''Returned by non-bulk scoring to track the correctness of the scoring and allow for scoring
    '''events to track the letter chosen by a student, not to be used for any results but can be 
    '''inspected at a response level for practice tests or data transmissions not yet available to
    '''above reporting.
    '''</summary>
    Public Class ScoredResponse
        ''' <summary>
        ''' Each value maps to one AnswerCode: Correct to C, Incorrect to I, and Foil1 through Foil4
        ''' to the digits 1 to 4.
        ''' </summary>
        Public Enum ScoreResult
            Correct = 0
            Incorrect = 1
            Foil1 = 2
            Foil2 = 3
            Foil3 = 4
            Foil4 = 5
        End Enum

        ''' <summary>
        ''' A null context or session throws before any field is set; session.State.CurrentTestlet
        ''' is dereferenced below, so it must also be set.
        ''' </summary>
        Public Sub New(context As IGlobalContext, session As ISession, isTrialItem As Boolean, adaptiveItemId As Integer, adaptiveTrialItemId As Integer, scoreResult As ScoredResponse.ScoreResult, timeToLoad As Integer, timeToRead As Integer, timeToAnswer As Integer, answerString As String, answerXml As String)
            If (context Is Nothing) Then
                Throw New Exception("context")
            End If

            If (session Is Nothing) Then
                Throw New Exception("session")
            End If

            Me.IsTrialResponse = isTrialItem

            ' Only one of the two item ids is kept: a trial response stores its id in
            ' AdaptiveTrialItemId and zero in AdaptiveItemId, and a non-trial response does the
            ' reverse.
            If (isTrialItem) Then
                Me.AdaptiveItemId = 0
                Me.AdaptiveTrialItemId = adaptiveTrialItemId
            Else
                Me.AdaptiveItemId = adaptiveItemId
                Me.AdaptiveTrialItemId = 0
            End If

            Me.Result = scoreResult
            Me.AnswerString = answerString
            Me.AnswerXml = answerXml
            Me.TimeToLoad = timeToLoad
            Me.TimeToRead = timeToRead
            Me.TimeToAnswer = timeToAnswer

            Me.AdaptiveContentBuildId = session.AdaptiveContentBuildId
            ' Loads the testlet parameters for the current testlet only to take its item pool id.
            Me.AdaptiveItemPoolId = context.LoadTestletParameters(session.State.CurrentTestlet.AdaptiveTestletId).ItemPoolId
            Me.AdaptiveTestInstanceId = session.AdaptiveTestInstanceId
            Me.AdaptiveTestInstanceSessionId = session.AdaptiveTestInstanceSessionId
            Me.AdaptiveTestletId = session.State.CurrentTestlet.AdaptiveTestletId
            ' Stamped with the local clock when the object is constructed.
            Me.AnsweredAt = DateTime.Now
            ' Positions are one-based and count the responses already recorded: with four earlier
            ' responses in the test, this one gets 5, which holds only if it is not yet in those
            ' collections.
            Me.SequenceInTest = session.State.EntireTest.Count + 1
            Me.SequenceInTestlet = session.State.CurrentTestlet.Responses.Count + 1

            ' With no current passage both passage ids stay zero; otherwise the passage's trial
            ' flag decides which of the two ids holds its id.
            If Not session.State.CurrentTestlet.CurrentPassage Is Nothing Then

                If session.State.CurrentTestlet.CurrentPassage.IsTrial Then
                    Me.AdaptivePassageId = 0
                    Me.AdaptiveTrialPassageId = session.State.CurrentTestlet.CurrentPassage.Id
                Else
                    Me.AdaptiveTrialPassageId = 0
                    Me.AdaptivePassageId = session.State.CurrentTestlet.CurrentPassage.Id
                End If
            End If
        End Sub

        Public Property AnswerString As String

        Public Property AnswerXml As String

        Public Property IsTrialResponse As Boolean
        ''' <summary>
        ''' Only Correct counts; Incorrect and every foil are not correct here.
        ''' </summary>
        Public ReadOnly Property IsCorrect As Boolean
            Get
                Return (Me.Result = ScoredResponse.ScoreResult.Correct)
            End Get
        End Property

        ''' <summary>
        ''' Result values outside the enum give an empty string.
        ''' </summary>
        Public ReadOnly Property AnswerCode As String
            Get
                Select Case (Me.Result)
                    Case ScoredResponse.ScoreResult.Correct
                        Return "C"
                    Case ScoredResponse.ScoreResult.Foil1
                        Return "1"
                    Case ScoredResponse.ScoreResult.Foil2
                        Return "2"
                    Case ScoredResponse.ScoreResult.Foil3
                        Return "3"
                    Case ScoredResponse.ScoreResult.Foil4
                        Return "4"
                    Case ScoredResponse.ScoreResult.Incorrect
                        Return "I"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        Public Property AdaptiveTestInstanceSessionId As Integer
        Public Property AdaptiveTestInstanceId As Integer
        Public Property AdaptiveTestletId As Long
        Public Property AdaptivePassageId As Long
        Public Property AdaptiveTrialPassageId As Long
        Public Property AdaptiveItemPoolId As Integer
        Public Property AdaptiveContentBuildId As Integer
        Public Property AdaptiveItemId As Integer
        Public Property AdaptiveTrialItemId As Integer
        Public Property AnsweredAt As DateTime
        Public Property SequenceInTest As Integer
        Public Property SequenceInTestlet As Integer

        Public Property TimeToLoad As Integer?
        Public Property TimeToRead As Integer?
        Public Property TimeToAnswer As Integer?

        ''' <summary>
        ''' A one-character answer returns that character; a longer answer returns a space.
        ''' </summary>
        Public ReadOnly Property Letter As Char
            Get
                Dim ret As Char
                If Me.AnswerString.Length > 1 Then
                    ret = " "c
                Else
                    ret = Me.AnswerString.Chars(0)
                End If
                Return ret
            End Get
        End Property

        Public Property Result As ScoredResponse.ScoreResult
        Public Function GetAnswerType() As Char
            Return Me.AnswerCode.ToUpperInvariant().Chars(0)
        End Function
    End Class
End Namespace
