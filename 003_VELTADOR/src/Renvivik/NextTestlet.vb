' Pairs a testlet id with a proficiency shift. The shift is checked once in the constructor for
' Nothing and the meaningless state, and neither value can change afterwards.
Namespace Renvivik
  Public Class NextTestlet
    Private ReadOnly m_id As Integer
    Private ReadOnly m_proficiencyShift As Logit


    Public Sub New(id As Integer, proficiencyShift As Logit)
      If proficiencyShift Is Nothing Then Throw New Exception("proficiencyShift")
      If proficiencyShift.IsMeaningless Then Throw New Exception("proficiencyShift logit cannot be meaningless")
      m_id = id
      m_proficiencyShift = proficiencyShift
    End Sub

    Public ReadOnly Property Id As Integer
      Get
        Return m_id
      End Get
    End Property

    Public ReadOnly Property ProficiencyShift As Logit
      Get
        Return m_proficiencyShift
      End Get
    End Property
  End Class
End Namespace
