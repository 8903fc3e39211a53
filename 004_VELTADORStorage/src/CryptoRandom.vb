Imports System.Security.Cryptography

''' <summary>
''' A Random whose values come from RNGCryptoServiceProvider
''' (VELTADORUtility.rndGen and the engine's scrambling and adaptive selection).
''' </summary>
Public Class CryptoRandom
    Inherits Random

    Private ReadOnly _rng As New RNGCryptoServiceProvider()
    Private ReadOnly _lock As New Object()

    ''' <summary>
    ''' Next() gives values in [0, Integer.MaxValue), so Integer.MaxValue itself is never returned.
    ''' </summary>
    Public Overrides Function [Next]() As Integer
        Return [Next](0, Integer.MaxValue)
    End Function

    Public Overrides Function [Next](ByVal maxValue As Integer) As Integer
        Return [Next](0, maxValue)
    End Function

    Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue > maxValue Then Throw New ArgumentOutOfRangeException("minValue")
        If minValue = maxValue Then Return minValue
        ' The span is widened to Long, so Next(Integer.MinValue, Integer.MaxValue) does not
        ' overflow. NextDouble is below 1, so the result stays in [min, max). For example, Next(0,
        ' 10) with 0.95 gives Floor(9.5) = 9.
        Return CInt(Math.Floor(minValue + (CLng(maxValue) - minValue) * NextDouble()))
    End Function

    Public Overrides Function NextDouble() As Double
        Return Sample()
    End Function

    Protected Overrides Function Sample() As Double
        Dim bytes(7) As Byte
        ' Eight random bytes are read. The shift keeps their top 53 bits, and dividing by 2^53
        ' gives at most (2^53 - 1) / 2^53.
        NextBytes(bytes)
        ' 53 random bits give a double in [0, 1).
        Return (BitConverter.ToUInt64(bytes, 0) >> 11) / CDbl(1UL << 53)
    End Function

    Public Overrides Sub NextBytes(ByVal buffer As Byte())
        ' Calls from any thread go through the one shared provider one at a time.
        SyncLock _lock
            _rng.GetBytes(buffer)
        End SyncLock
    End Sub

End Class
