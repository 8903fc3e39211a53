' Describes where a testlet starts for an adaptive test definition: the grade level and the
' initial proficiency. Both setters reject Nothing, and the proficiency setter also rejects
' meaningless logits. Until they are assigned, both properties still read as Nothing.
Namespace Renvivik
  <Serializable()> Public Class TestletStartingPoint

    Private _initialProficiency As Logit

    Private _gradeLevel As GradeLevel

    Public Property AdaptiveTestDefinitionId As Integer

    Public Property GradeLevel As GradeLevel
      Get
        Return _gradeLevel
      End Get
      Set(value As GradeLevel)
        If value Is Nothing Then Throw New Exception("value")
        _gradeLevel = value
      End Set
    End Property


    Public Property TestletId As Integer

    Public Property InitialProficiency As Logit
      Get
        Return _initialProficiency
      End Get
      Set(value As Logit)
        If value Is Nothing Then Throw New Exception("value")
        If value.IsMeaningless Then Throw New Exception("value cannot be meaningless")
        _initialProficiency = value
      End Set
    End Property


  End Class
End Namespace
