' Holds one immutable score band: a lower score, a flag, an optional upper score and a label. The
' constructor sets all four once, and read-only properties expose them.
Namespace Renvivik
    Public Class PerformanceBandScoreRanges

        Public Sub New(ByVal fromScore As Integer,
                       ByVal orEqualTo As Boolean,
                       ByVal toScore As Integer?,
                       ByVal label As String)

            Me._FromScore = fromScore
            Me._OrEqualTo = orEqualTo
            Me._ToScore = toScore
            Me._Label = label
        End Sub

        Public ReadOnly Property FromScore As Integer
        Public ReadOnly Property OrEqualTo As Boolean
        Public ReadOnly Property ToScore As Integer?
        Public ReadOnly Property Label As String

    End Class
End Namespace
