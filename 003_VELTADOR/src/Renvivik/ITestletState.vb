' Tracks one testlet in progress: its current item or passage, the responses given, its outcome,
' and per-passage word counts and read times, with ReadingRate exposed read-only.
Option Explicit On
Option Infer Off
Option Strict On
Namespace Renvivik
    Public Interface ITestletState
        Property AdaptiveTestletId() As Long
        Property TestletTrialItemsSeen() As Byte
        Property CurrentItem() As AdaptiveItemStruct
        Property CurrentPassage() As AdaptivePassageStruct
        Property Responses() As AdaptiveItemResponseCollection
        Property Outcome() As TestletOutcome

        ''' <summary>
        ''' PassageItems is a Byte, limited to 0 to 255.
        ''' </summary>
        Property PassageItems() As Byte
        Property PassageWordCounts() As ItemHistoryCollection
        Property PassageReadTimes() As ItemHistoryCollection
        ReadOnly Property ReadingRate() As Integer

        Property DoneWithItems() As Boolean
        Property DoneWithTrialItems() As Boolean

        Property IsSaved() As Boolean
    End Interface
End Namespace
