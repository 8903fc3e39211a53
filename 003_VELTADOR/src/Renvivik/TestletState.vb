' Tracks one testlet's progress: the current item and passage, responses, outcome, completion
' flags, and the passage word counts and read times that feed ReadingRate. The constructor starts
' every testlet as Undetermined, with empty collections and nothing selected.
Namespace Renvivik
Public Class TestletState
    Implements ITestletState

    ''' <summary>
    ''' Rates at or above this value are reported as 0 rather than as a speed.
    ''' </summary>
    Private Const MaximumReadingRate As Double = 1000.0R
    Private Const RoundReadingRateToNearest As Double = 5.0R

    Public Property AdaptiveTestletId() As Long Implements ITestletState.AdaptiveTestletId

    Public Property CurrentItem() As AdaptiveItemStruct Implements ITestletState.CurrentItem

    Public Property CurrentPassage() As AdaptivePassageStruct Implements ITestletState.CurrentPassage

    Public Property Responses() As AdaptiveItemResponseCollection Implements ITestletState.Responses

    Public Property Outcome() As TestletOutcome Implements ITestletState.Outcome

    Public Property PassageWordCounts() As ItemHistoryCollection Implements ITestletState.PassageWordCounts

    Public Property PassageReadTimes() As ItemHistoryCollection Implements ITestletState.PassageReadTimes

    Public Property PassageItems() As Byte Implements ITestletState.PassageItems

    Public Property DoneWithItems() As Boolean Implements ITestletState.DoneWithItems

    Public Property DoneWithTrialItems() As Boolean Implements ITestletState.DoneWithTrialItems

    Public Property IsSaved() As Boolean Implements ITestletState.IsSaved

    Public Property TestletTrialItemsSeen() As Byte Implements ITestletState.TestletTrialItemsSeen

    Public Sub New(ByVal testletId As Long)

        AdaptiveTestletId = testletId

        Outcome = TestletOutcome.Undetermined

        Responses = New AdaptiveItemResponseCollection()

        CurrentItem = Nothing

        CurrentPassage = Nothing

        DoneWithItems = False

        DoneWithTrialItems = False

        IsSaved = False

        PassageItems = 0

        PassageWordCounts = New ItemHistoryCollection()

        PassageReadTimes = New ItemHistoryCollection()

    End Sub

    ''' <summary>
    ''' Divides the summed word counts by the summed read times, treating the times as milliseconds
    ''' (divided by 60000 to get minutes), then rounds down to a multiple of 5. Rates of 1000 or
    ''' more, and totals under 1 ms, give 0, and the second case also avoids dividing by zero.
    ''' Example: 1000 words in 140000 ms is 2.333 minutes, or 428.57 words per minute, reported as
    ''' 425.
    ''' </summary>
    Public ReadOnly Property ReadingRate() As Integer Implements ITestletState.ReadingRate

        Get

            If PassageReadTimes IsNot Nothing AndAlso PassageReadTimes.Sum >= 1 Then

                Dim minutesOfPassageRead = PassageReadTimes.Sum / 60000.0R

                Dim rate = PassageWordCounts.Sum / minutesOfPassageRead

                Return If(rate >= MaximumReadingRate, 0, CInt(RoundReadingRateToNearest * Math.Floor(rate / RoundReadingRateToNearest)))

            End If

            Return 0

        End Get

    End Property

End Class

End Namespace
