' Holds the running state of one adaptive test: the active testlet and the completed ones,
' proficiency values as Logit, all responses, and item and passage histories for the current and
' past tests. AddAnswer takes the owning session as a parameter because this interface exposes no
' session of its own.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.InteropServices

Namespace Renvivik

    <ComVisible(False)>
    Public Interface ISessionState
        Property CurrentTestlet() As ITestletState

        Property CompletedTestlets() As IList(Of ITestletState)
        Property AssessmentStatus() As AssessmentStatus
        Property EaseAdjustment() As Logit
        ''' <summary>
        ''' LastTestletId is Long? and can be Nothing, while SetNextTestlet takes an Integer id,
        ''' narrower than the Long testlet ids used elsewhere.
        ''' </summary>
        Property LastTestletId() As Long?
        Property RandomWobble() As Logit
        Property SearchProficiency() As Logit
        ''' <summary>
        ''' A Byte, so the count stays between 0 and 255; ITestletState.TestletTrialItemsSeen is the
        ''' per-testlet counterpart.
        ''' </summary>
        Property TestTrialItemsSeen() As Byte
        Property EntireTest() As AdaptiveItemResponseCollection

        Property CurrentTestItems() As ItemHistoryCollection
        Property CurrentTestPassages() As ItemHistoryCollection

        Property PastTestItems() As ItemHistoryCollection

        Property PastTestPassages() As ItemHistoryCollection

        Property IrregularityDetectionOption() As IrregularityDetectionOption
        Property TaintedScore() As Boolean
        Property StartTime() As Date

        Sub AddAnswer(ByVal session As ISession, ByVal response As ScoredResponse, ByVal ignoreIrregularity As Boolean)
        Sub SetNextTestlet(ByVal adaptiveTestletId As Integer)
        Sub Finish()
        Sub Reset()
        Sub FinishCurrentPassage()
    End Interface
End Namespace
