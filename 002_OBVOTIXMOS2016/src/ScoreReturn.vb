''' <summary>
''' Holds a score, a raw score, and per-category scores keyed by string.
''' </summary>
Class ScoreReturn
    Public Property Score As Double
    Public Property RawScore As Double
    Public Property Categories As Dictionary(Of String, Double)
End Class
