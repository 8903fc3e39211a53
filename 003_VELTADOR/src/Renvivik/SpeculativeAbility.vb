' Gives a proficiency estimate for a set of responses that are all correct or all incorrect. It
' does this by adding one assumed opposite response just beyond the range already answered, then
' taking the collection's Proficiency and StandardError. An empty set gives Meaningless values,
' and a mixed set throws an exception.
Imports VELTADOR.Renvivik
Imports BRIDATOR.Utilities

Namespace Renvivik
''' <summary>
'''Represents an object that computes and stores an estimate of proficiency of the difficulty of a test which can be
'''used if no confidence  regarding proficiency is detected. 
''' </summary>
<Serializable()>
Public Class SpeculativeAbility

    ''' <summary>
    ''' The distance, in logits, beyond the hardest or easiest item at which the assumed response is
    ''' placed.
    ''' </summary>
    Private speculativeProficiencyShift As Logit = New Logit(0.5D)

#Region "Fields"

    Private ReadOnly m_proficiency As Logit

    Private ReadOnly m_standardError As StandardError

#End Region

#Region "Constructors and Factory Methods"

    Public Sub New(responses As AdaptiveItemResponseCollection)
        If responses Is Nothing Then Throw New Exception("responses")
        If responses.Count = 0 Then
            m_proficiency = Logit.Meaningless
            m_standardError = StandardError.Meaningless
            Return
        End If
        ' The assumed response is added to tmpResponses, so nothing is added to the responses
        ' collection that was passed in.
        Dim tmpResponses As New AdaptiveItemResponseCollection(responses)
        ' For example, if every answer is correct and the hardest item has difficulty 1.2, an
        ' incorrect response at 1.7 is added. If every answer is incorrect and the easiest item
        ' has difficulty -0.3, a correct response at -0.8 is added.
        If responses.CorrectItems = responses.Count Then
            tmpResponses.Add(New AdaptiveItemResponse(responses.MaximumDifficulty + Me.speculativeProficiencyShift, False))
        ElseIf responses.IncorrectItems = responses.Count Then
            tmpResponses.Add(New AdaptiveItemResponse(responses.MinimumDifficulty - Me.speculativeProficiencyShift, True))
        Else
            ' A set with both correct and incorrect answers is not handled here. The message
            ' reports both counts, formatted with the invariant culture.
            Throw New Exception(
                String.Format(Globalization.CultureInfo.InvariantCulture, "Cannot Speculate Proficiency. {0} Correct Items, {1} Incorrect Items",
                              responses.CorrectItems, responses.IncorrectItems))
        End If
        m_proficiency = tmpResponses.Proficiency
        m_standardError = tmpResponses.StandardError
    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property Proficiency As Logit
        Get
            Return Me.m_proficiency
        End Get
    End Property

    Public ReadOnly Property StandardError As StandardError
        Get
            Return Me.m_standardError
        End Get
    End Property

#End Region

End Class
End Namespace
