Namespace Renvivik
    ''' <summary>
    ''' A passage of the adaptive item pool, or a trial passage. Callers test it against Nothing,
    ''' so it is a class.
    ''' </summary>
    <Serializable>
    Public Class AdaptivePassageStruct
        Public Sub New(id As Long, wordCount As Long, entryPoint As Decimal, minimumDifficulty As Decimal, maximumDifficulty As Decimal, isTrial As Boolean)
            Me.Id = id
            Me.WordCount = wordCount
            Me.EntryPoint = New Logit(entryPoint)
            Me.MinimumDifficulty = New Logit(minimumDifficulty)
            Me.MaximumDifficulty = New Logit(maximumDifficulty)
            Me.IsTrial = isTrial
        End Sub

        Public ReadOnly Property Id As Long
        Public ReadOnly Property WordCount As Long
        Public ReadOnly Property EntryPoint As Logit
        Public ReadOnly Property MinimumDifficulty As Logit
        Public ReadOnly Property MaximumDifficulty As Logit
        Public ReadOnly Property IsTrial As Boolean
    End Class
End Namespace
