' Describes one routing rule: a grade-level span and a proficiency span that, when matched, lead
' to a next testlet with a proficiency shift. The constructor rejects missing or meaningless
' bounds and reversed ranges before storing anything. IsMatch tests a student's grade and
' proficiency against the stored spans.
Imports System.Globalization
Imports VELTADOR.Renvivik.ScoreRecorders
Imports System

Namespace Renvivik
    Public Class TestletConnector
        Public Property MinimumGradeLevel() As GradeLevel
        Public Property MaximumGradeLevel() As GradeLevel
        Public Property AdaptiveTestDefinitionId() As Integer
        Public Property MinimumProficiency() As Logit
        Public Property MaximumProficiency() As Logit
        Public Property EndingTestletId() As Integer
        Public Property NextTestlet() As NextTestlet

        ''' <summary>
        ''' AdaptiveTestDefinitionId and EndingTestletId are not set here and stay 0 until assigned.
        ''' proficiencyShift is passed to NextTestlet without any checks.
        ''' </summary>
        Public Sub New(minimumProficiency As Logit, maximumProficiency As Logit, minimumGradeLevel As GradeLevel, maximumGradeLevel As GradeLevel, nextTestletId As Integer, proficiencyShift As Logit)

            If minimumProficiency Is Nothing Then

                Throw New Exception("minimumProficiency")

            End If

            If maximumProficiency Is Nothing Then

                Throw New Exception("maximumProficiency")

            End If

            If minimumGradeLevel Is Nothing Then

                Throw New Exception("minimumGradeLevel")

            End If

            If maximumGradeLevel Is Nothing Then

                Throw New Exception("maximumGradeLevel")

            End If

            If minimumProficiency.IsMeaningless Then

                Throw New Exception("minimumProficiency Cannot be Meaningless.")

            End If

            If maximumProficiency.IsMeaningless Then

                Throw New Exception("maximumProficiency  Cannot be Meaningless.")

            End If

            Dim reason As String

            ' Equal minimum and maximum proficiency are accepted here, but IsMatch then never
            ' matches, because its upper proficiency bound is exclusive.
            If maximumProficiency < minimumProficiency Then

                reason = String.Format(CultureInfo.InvariantCulture, "Cannot be less than the minimumProficiency ({0:F6})", minimumProficiency)

                Throw New Exception("maximumProficiency Parameter " + maximumProficiency.ToString() + " " + reason)

            End If

            If maximumGradeLevel < minimumGradeLevel Then

                reason = String.Format(CultureInfo.InvariantCulture, "Cannot be less than the minimumGradeLevel ({0})", minimumGradeLevel)

                Throw New Exception("maximumGradeLevel Parameter " + maximumGradeLevel.ToString() + " " + reason)

            End If

            Me.MinimumProficiency = minimumProficiency

            Me.MaximumProficiency = maximumProficiency

            Me.MinimumGradeLevel = minimumGradeLevel

            Me.MaximumGradeLevel = maximumGradeLevel

            Me.NextTestlet = New NextTestlet(nextTestletId, proficiencyShift)

        End Sub

        ''' <summary>
        ''' Grade is checked inclusively at both ends, and proficiency as [minimum, maximum). With
        ''' bounds of 0.5 and 1.5, proficiency 0.5 matches and 1.5 does not, so two connectors that
        ''' share a boundary do not both match it. A grade outside the span returns False without
        ''' checking proficiency.
        ''' </summary>
        Public Function IsMatch(gradeLevel As GradeLevel, proficiency As Logit) As Boolean

            Return If(gradeLevel >= MinimumGradeLevel AndAlso gradeLevel <= MaximumGradeLevel, proficiency >= MinimumProficiency AndAlso proficiency < MaximumProficiency, False)

        End Function

    End Class

End Namespace
