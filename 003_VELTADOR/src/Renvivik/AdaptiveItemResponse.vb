Namespace Renvivik
    ''' <summary>
    ''' One scored response: the item's difficulty and whether it was answered correctly.
    ''' </summary>
    <Serializable>
    Public Class AdaptiveItemResponse
        Public Sub New(difficulty As Logit, isCorrect As Boolean)
            Me.Difficulty = difficulty
            Me.IsCorrect = isCorrect
        End Sub

        Public ReadOnly Property Difficulty As Logit
        Public ReadOnly Property IsCorrect As Boolean
    End Class
End Namespace
