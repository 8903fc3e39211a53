Imports System.Globalization

Namespace Renvivik
    Public Class ScaledScore
        ''' <summary>
        ''' A value of 1 rounds to whole points; 10 would round to multiples of ten.
        ''' </summary>
        Friend Const RoundToNearest As Integer = 1

        '''<summary>
        ''' Relates a proficiency measure to the old test scale for ease of backwards comparison.
        '''</summary>
        '''<returns>Score value (adder part of scaled score.</returns>
        '''<remarks>X = adderGet(y) where X is score and y is area.</remarks>
        Friend Shared Function ScaledScoreAdderGet(ByVal areaId As Integer) As Integer
            ' These four lookups must list the same areas. Areas 6, 998 and 999 throw
            ' NotSupportedException and any unlisted area throws ArgumentOutOfRangeException, so
            ' every constructor fails for them.
            Select Case areaId
                Case 31, 41
                    Return 5500 'Such as MRC Grow and CBM Grow
                Case 1, 3, 2, 5, 25, 11, 4 'Math, Readin, Language, Social Studies, Composite Reading, Science
                    Return 2500
                Case 6, 998, 999 'Content GL Testing, No area, entire areas.
                    Throw New NotSupportedException($"{areaId}: is not an area that we can calculate scaled score for at a given time.")
                Case Else
                    Throw New ArgumentOutOfRangeException($"{areaId}: is not one of the supported areas.")
            End Select
        End Function

        '''<summary>
        '''Relates a proficiency measure to the old test scale for ease of backwards comparison.
        '''</summary>
        '''<remarks>X = multipier(y) where X is score and y is area.</remarks>
        Friend Shared Function ScaledScoreMultiplierGet(ByVal areaId As Integer) As Integer
            Select Case areaId
                Case 31, 41
                    Return 100 'Such as MRC Grow and CBM Grow
                Case 1, 3, 2, 5, 25, 11, 4 'Math, Readin, Language, Social Studies, Composite Reading, Science
                    Return 200
                Case 6, 998, 999 'Content GL Testing, No area, entire areas.
                    Throw New NotSupportedException($"{areaId}: is not an area that we can calculate scaled score for at a given time.")
                Case Else
                    Throw New ArgumentOutOfRangeException($"{areaId}: is not one of the supported areas.")
            End Select
        End Function

        '''<summary>
        '''Utilized to prevent runaway scores when they are grossly over inflated.
        '''See Standard or ERB scoring for more information about how this is used.  A name exists in the 
        '''VELTADOR.Renvivik.Scorer Object under its related MapSummary object.
        '''</summary>
        Friend Shared Function MinScaledScoreGet(ByVal areaId As Integer) As Short
            Select Case areaId
                Case 31, 41 'MRC Grow and CBM-Grow    
                    Return 5000S
                Case 3 'Reading
                    ' Reading has its own floor of 1300, although its formula matches the other
                    ' 2500-based areas.
                    Return 1300S
                Case 1, 2, 4, 5, 11, 25 'Math, Language, SS, Science, ERB Reading, ERB Language
                    Return 1000S
                Case 6, 998, 999 'Content GL Testing, No area, entire areas.   
                    Throw New NotSupportedException($"{areaId}: is not an area that we can calculate scaled score for at a given time.")
                Case Else
                    Throw New ArgumentOutOfRangeException($"{areaId}: is not one of the supported areas.")
            End Select
        End Function

        '''<summary>
        '''Utilized to prevent runaway scores when they are grossly over inflated.
        '''See Standard or ERB scoring for more information about how this is used.  A name exists in the 
        '''VELTADOR.Renvivik.Scorer Object under its related MapSummary object.
        '''</summary>
        Friend Shared Function MaxScaledScoreGet(ByVal areaId As Integer) As Short
            Select Case areaId
                Case 31, 41 'MRC Grow and CBM-Grow 
                    Return 6000S
                Case 1, 2, 3, 4, 5, 11, 25 'Math, Language, Reading, SS, Science, ERB Reading, ERB Language
                    Return 3700S
                Case 6, 998, 999 'Content GL Testing, No area, entire areas.
                    Throw New NotSupportedException($"{areaId}: is not an area that we can calculate scaled score for at a given time.")
                Case Else
                    Throw New ArgumentOutOfRangeException($"{areaId}: is not one of the supported areas.")
            End Select
        End Function

        Public Sub New(ByVal proficiency As Logit, ByVal areaId As Integer)
            ' Both checks run before any area lookup, so a bad proficiency is reported ahead of a
            ' bad area.
            If proficiency Is Nothing Then
                Throw New Exception("proficiency")
            End If

            If proficiency.IsMeaningless Then
                Throw New Exception("proficiency Parameter Cannot Be Meaningless.")
            End If

            'roundToNearest prevents changes in areaId mult.           
            Dim tempInteger As Short = CShort(ScaledScore.RoundToNearest * Math.Round((ScaledScoreMultiplierGet(areaId) * proficiency.ToSingle() + ScaledScoreAdderGet(areaId)) / ScaledScore.RoundToNearest))

            'Force the Min Scaled Score           
            If tempInteger < MinScaledScoreGet(areaId) Then
                Me._value = MinScaledScoreGet(areaId)

                'Force the Max Scaled Score
            ElseIf tempInteger > MaxScaledScoreGet(areaId) Then
                Me._value = MaxScaledScoreGet(areaId)
            Else
                'Set the Scaled (Adjusted) Score
                Me._value = tempInteger
            End If
        End Sub

        ''' <summary>
        ''' Unlike the proficiency constructor, this one rejects an out-of-range value instead of
        ''' clamping it.
        ''' </summary>
        Public Sub New(ByVal areaId As Integer, ByVal value As Short)
            If value < MinScaledScoreGet(areaId) OrElse value > MaxScaledScoreGet(areaId) Then
                Throw New Exception("value parameter " + value.ToString() + String.Format(CultureInfo.InvariantCulture, " Scaled scores must be between {0} and {1}. An attempt was made to create a scaled score with a value of {2}.", MinScaledScoreGet(areaId), MaxScaledScoreGet(areaId), value))
            End If

            _value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Me._value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Function ToInt16() As Short
            Return Me._value
        End Function

        ''' <summary>
        ''' Negative, zero or positive as this score is lower, equal or higher; Nothing throws.
        ''' </summary>
        Public Function Compare(ByVal otherScore As ScaledScore) As Integer
            If otherScore Is Nothing Then
                Throw New Exception("otherScore")
            End If

            Return Me._value.CompareTo(otherScore._value)
        End Function

        ''' <summary>
        ''' Nothing on either side throws instead of comparing as lowest.
        ''' </summary>
        Public Shared Operator >(ByVal score1 As ScaledScore, ByVal score2 As ScaledScore) As Boolean
            If score1 Is Nothing Then
                Throw New Exception("score1")
            End If

            If score2 Is Nothing Then
                Throw New Exception("score2")
            End If

            Return score1._value > score2._value
        End Operator

        Public Shared Operator >=(ByVal score1 As ScaledScore, ByVal score2 As ScaledScore) As Boolean
            If score1 Is Nothing Then
                Throw New Exception("score1")
            End If

            If score2 Is Nothing Then
                Throw New Exception("score2")
            End If

            Return score1._value >= score2._value
        End Operator

        Public Shared Operator <(ByVal score1 As ScaledScore, ByVal score2 As ScaledScore) As Boolean
            If score1 Is Nothing Then
                Throw New Exception("score1")
            End If

            If score2 Is Nothing Then
                Throw New Exception("score2")
            End If

            Return score1._value < score2._value
        End Operator

        Public Shared Operator <=(ByVal score1 As ScaledScore, ByVal score2 As ScaledScore) As Boolean
            If score1 Is Nothing Then
                Throw New Exception("score1")
            End If

            If score2 Is Nothing Then
                Throw New Exception("score2")
            End If

            Return score1._value <= score2._value
        End Operator

        ''' <summary>
        ''' Always within the area's minimum and maximum once constructed.
        ''' </summary>
        Private _value As Short
    End Class
End Namespace
