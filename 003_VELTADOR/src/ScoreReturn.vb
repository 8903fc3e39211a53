''' <summary>
''' Item Scoring Class
''' </summary>
Friend Class ScoreReturn
    Private _Score As Double
    Private _RawScore As Double
    ''' <summary>
    ''' Starts as Nothing until assigned; the property returns this same dictionary instance, so
    ''' callers change it in place.
    ''' </summary>
    Private _Categories As Dictionary(Of Double, String)
    ''' <summary>
    ''' Score and RawScore are separate fields; setting one never updates the other.
    ''' </summary>
    Public Property Score() As Double
        Get
            Return _Score
        End Get
        Set(ByVal value As Double)
            _Score = value
        End Set
    End Property
    Public Property RawScore() As Double
        Get
            Return _RawScore
        End Get
        Set(ByVal value As Double)
            _RawScore = value
        End Set
    End Property
    Public Property Categories() As Dictionary(Of Double, String)
        Get
            Return _Categories
        End Get
        Set(value As Dictionary(Of Double, String))
            _Categories = value
        End Set
    End Property
End Class
