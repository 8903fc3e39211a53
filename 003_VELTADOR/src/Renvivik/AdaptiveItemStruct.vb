Namespace Renvivik
    ''' <summary>
    ''' An item of the adaptive item pool, or a trial item. Callers test it against Nothing and set
    ''' IsPassageItem after construction, so it is a class.
    ''' </summary>
    <Serializable>
    Public Class AdaptiveItemStruct
        ''' <summary>
        ''' A pool item: IsTrial is False.
        ''' </summary>
        Public Sub New(id As Long, adaptiveContentBuildId As Long, passageId As Long, skillId As Long, difficulty As Decimal, exposureShift As Decimal, itemType As EItemTypes, audioEnabled As Boolean, grade As GradeLevel, screenAudioExcluded As Boolean, brailleExcluded As Boolean)
            Me.Id = id
            Me.AdaptiveContentBuildId = adaptiveContentBuildId
            Me.PassageId = passageId
            Me.AdaptiveSkillId = skillId
            Me.Difficulty = New Logit(difficulty)
            Me.ExposureShift = exposureShift
            Me.ItemType = itemType
            Me.AudioEnabled = audioEnabled
            Me.Grade = grade
            Me.ScreenAudioExcluded = screenAudioExcluded
            Me.BrailleExcluded = brailleExcluded
        End Sub

        ''' <summary>
        ''' A trial item: only the ids are known and the difficulty is 0.
        ''' </summary>
        Public Sub New(id As Long, passageId As Long, skillId As Long, trialItemId As Long)
            Me.Id = id
            Me.PassageId = passageId
            Me.AdaptiveSkillId = skillId
            Me.TrialItemId = trialItemId
            Me.Difficulty = New Logit(0D)
            Me.IsTrial = True
        End Sub

        Public ReadOnly Property Id As Long
        Public ReadOnly Property AdaptiveContentBuildId As Long
        Public ReadOnly Property PassageId As Long
        Public ReadOnly Property AdaptiveSkillId As Long
        Public ReadOnly Property TrialItemId As Long
        Public ReadOnly Property Difficulty As Logit
        Public ReadOnly Property ExposureShift As Decimal
        Public ReadOnly Property ItemType As EItemTypes
        Public ReadOnly Property AudioEnabled As Boolean
        Public ReadOnly Property Grade As GradeLevel
        Public ReadOnly Property ScreenAudioExcluded As Boolean
        Public ReadOnly Property BrailleExcluded As Boolean
        Public ReadOnly Property IsTrial As Boolean
        Public Property IsPassageItem As Boolean
    End Class
End Namespace
