''' <summary>
''' Holds one scored item as four plain read/write properties: its name, a decimal score, the answer
''' text and a completion flag. Each property stores its value in a private field without checks or
''' conversion, so any value, including Nothing for the strings, is kept as given.
''' </summary>
Public Class CustomScores

    Private _ItemName As String
    Private _Score As Decimal
    Private _Answer As String
    Private _Complete As Boolean
    Property ItemName() As String
        Get
            Return _ItemName
        End Get
        Set(value As String)
            _ItemName = value
        End Set
    End Property
    Property Score() As Decimal
        Get
            Return _Score
        End Get
        Set(value As Decimal)
            _Score = value
        End Set
    End Property
    Property Answer() As String
        Get
            Return _Answer
        End Get
        Set(value As String)
            _Answer = value
        End Set
    End Property
    Property Complete() As Boolean
        Get
            Return _Complete
        End Get
        Set(value As Boolean)
            _Complete = value
        End Set
    End Property

End Class
