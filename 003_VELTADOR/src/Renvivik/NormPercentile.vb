' Links a norm period and an area to the minimum scaled score needed for a percentile rank. Each
' getter throws while its backing field still holds the default value, so an instance made with
' the parameterless constructor must have every property set before it is read. The setters reject
' a zero period or area id and any percentile outside 1 to 99.
Imports System.Globalization


Namespace Renvivik
Public Class NormPercentile
    Friend Const MaxPercentile As Byte = 99
    Private _normPeriodId As Integer
    Private _areaId As Integer
    Private _minimumScaledScore As ScaledScore
    Private _percentile As Byte


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigns through the property setters, so the same zero and range checks apply here.
    ''' </summary>
    Public Sub New(ByVal periodId As Integer, ByVal area As Integer, ByVal minimumScore As ScaledScore, ByVal percentileRank As Byte)
        NormPeriodId = periodId
        AreaId = area
        MinimumScaledScore = minimumScore
        Percentile = percentileRank
    End Sub

    Public Property NormPeriodId As Integer
        Get
            ' For an Integer, comparing with Nothing means comparing with 0. Because the setter
            ' rejects 0, the field is 0 only if it was never set.
            If (_normPeriodId = Nothing) Then
                Throw New Exception("NormPeriodId has not yet been set.")
            End If
            Return _normPeriodId
        End Get
        Set(value As Integer)
            If (value = Nothing) Then
                Throw New Exception("value parameter " + value.ToString() + " Cannot be zero.")
            End If
            _normPeriodId = value
        End Set
    End Property

    Public Property AreaId As Integer
        Get
            If (_areaId = Nothing) Then
                Throw New Exception("AreaId has not yet been set.")
            End If
            Return _areaId
        End Get
        Set(value As Integer)
            If (value = Nothing) Then
                Throw New Exception("value parameter " + value.ToString() + " Cannot be zero.")
            End If
            _areaId = value
        End Set
    End Property

    Public Property MinimumScaledScore As ScaledScore
        Get
            ' The setter accepts Nothing, so assigning Nothing makes the next read throw.
            If (_minimumScaledScore Is Nothing) Then
                Throw New Exception("MinimumScaledScore has not yet been set.")
            End If
            Return _minimumScaledScore
        End Get
        Set(value As ScaledScore)
            _minimumScaledScore = value
        End Set
    End Property

    Public Property Percentile As Byte
        Get
            ' Zero marks an unset value. It cannot be stored, because the setter's range starts at
            ' 1.
            If (_percentile = Nothing) Then
                Throw New Exception("Percentile has not yet been set.")
            End If
            Return _percentile
        End Get
        Set(value As Byte)
            ' Example: 99 is stored, while 0 or 100 throws.
            If (value < 1 OrElse value > MaxPercentile) Then
                Throw New Exception("value parameter " + value.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, MaxPercentile))
            End If
            _percentile = value
        End Set
    End Property
End Class
End Namespace
