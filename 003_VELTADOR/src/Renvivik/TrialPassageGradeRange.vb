' Pairs a grade level with a closed proficiency range and tests whether a proficiency lies in it.
' The bounds are checked for presence, meaning and order at construction. They then never change,
' since the fields are read-only and have no setters.
Namespace Renvivik
Public Class TrialPassageGradeRange

    Private ReadOnly _gradeLevel As GradeLevel
    Private ReadOnly _minimumProficiency As Logit
    Private ReadOnly _maximumProficiency As Logit

    Public Sub New(ByVal gradeLevel As GradeLevel, ByVal minimumProficiency As Logit, ByVal maximumProficiency As Logit)

        If gradeLevel Is Nothing Then

            Throw New Exception("gradeLevel")

        End If

        If minimumProficiency Is Nothing Then

            Throw New Exception("minimumProficiency")

        End If

        If maximumProficiency Is Nothing Then

            Throw New Exception("maximumProficiency")

        End If

        If minimumProficiency.IsMeaningless Then

            Throw New Exception("minimumProficiency Cannot be meaningless.")

        End If

        If maximumProficiency.IsMeaningless Then

            Throw New Exception("maximumProficiency Cannot be meaningless.")

        End If

        ' Equal bounds are allowed and give a range that holds exactly one proficiency.
        If minimumProficiency > maximumProficiency Then

            Throw New Exception("minimumProficiency Parameter " + minimumProficiency.ToString() + " The minimum proficiency for this range must be less than or equal to the maximum proficiency.")

        End If

        _gradeLevel = gradeLevel

        _minimumProficiency = minimumProficiency

        _maximumProficiency = maximumProficiency

    End Sub

    Public ReadOnly Property GradeLevel() As GradeLevel
        Get
            Return _gradeLevel
        End Get
    End Property

    Public ReadOnly Property MinimumProficiency() As Logit
        Get
            Return _minimumProficiency
        End Get
    End Property

    Public ReadOnly Property MaximumProficiency() As Logit
        Get
            Return _maximumProficiency
        End Get
    End Property

    ''' <summary>
    ''' Both ends are inclusive, unlike TestletConnector.IsMatch: with bounds of 0.5 and 1.5, both
    ''' 0.5 and 1.5 are within range. A missing or meaningless proficiency throws instead of
    ''' returning False.
    ''' </summary>
    Public Function IsWithinRange(ByVal proficiency As Logit) As Boolean

        If proficiency Is Nothing Then

            Throw New Exception("proficiency")

        End If

        If proficiency.IsMeaningless Then

            Throw New Exception("proficiency Cannot be meaningless.")

        End If

        Return proficiency >= MinimumProficiency AndAlso proficiency <= MaximumProficiency

    End Function

End Class
End Namespace
