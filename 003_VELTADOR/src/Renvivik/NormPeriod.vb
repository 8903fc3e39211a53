' Describes a seasonal norm window given as start and end month/day without a year, together with
' an absolute date range in which the window is valid. The constructor validates every bound
' before storing it. IsInRange asks whether a test's start and end dates both lie inside the
' absolute range and inside the seasonal window. The window may wrap past year end, as in August
' to January, which is signalled by a start month later than the end month.
Imports System.Globalization

Namespace Renvivik
Public Class NormPeriod
    Friend Const MaxMonth As Byte = 12

    Private _id As Integer

    Private _startMonth As Byte
    Private _startDay As Byte
    Private _endMonth As Byte
    Private _endDay As Byte

    Private _validRangeStartAt As DateTime
    Private _validRangeEndAt As DateTime

    Public Sub New(ByVal id As Integer,
                   ByVal startMonth As Byte,
                   ByVal startDay As Byte,
                   ByVal endMonth As Byte,
                   ByVal endDay As Byte,
                   ByVal validRangeStartAt As DateTime,
                   ByVal validRangeEndAt As DateTime)

        If (startMonth < 1 OrElse startMonth > 12) Then
            Throw New Exception("startMonth parameter " + startMonth.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, MaxMonth))
        End If
        If (endMonth < 1 OrElse endMonth > 12) Then
            Throw New Exception("endMonth parameter " + endMonth.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, MaxMonth))
        End If
        ' Day bounds come from DaysInMonth, which gives February 28 days, so February 29 can never
        ' be a start or end day.
        If (startDay < 1 OrElse startDay > DaysInMonth(startMonth)) Then
            Throw New Exception("_startDay parameter " + startDay.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, DaysInMonth(startMonth)))
        End If
        If (endDay < 1 OrElse endDay > DaysInMonth(endMonth)) Then
            Throw New Exception("endDay parameter " + endDay.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, DaysInMonth(endMonth)))
        End If
        ' Only a same-month window needs a day-order check. Different months carry no ordering
        ' rule, because a later start month means the window wraps the year.
        If (startMonth = endMonth) Then
            If (startDay > endDay) Then
                Throw New Exception("startDay parameter " + startDay.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, endDay))
            End If
        End If
        ' Equal start and end instants are allowed.
        If (validRangeStartAt > validRangeEndAt) Then
            Throw New Exception("validRangeStartAt parameter " + validRangeStartAt.ToString() + " Must be less than the validRangeEndAt argument.")
        End If

        _id = id
        _startMonth = startMonth
        _startDay = startDay
        _endMonth = endMonth
        _endDay = endDay

        _validRangeStartAt = validRangeStartAt
        _validRangeEndAt = validRangeEndAt
    End Sub

    Public Function IsInRange(ByVal testStartAt As DateTime,
                              ByVal testEndAt As DateTime) As Boolean

        If (testEndAt < testStartAt) Then
            Throw New Exception("testEndAt parameter " + testEndAt.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Cannot be earlier than the ""testStartAt"" argument, which was ""{0}"".", testStartAt))
        End If

        ' Check the whole test date is inside the valid testing window (rare cases)
        If (testStartAt < _validRangeStartAt) Then
            Return False
        ElseIf (testEndAt > _validRangeEndAt) Then
            Return False
        End If

        ' Seasonal range crosses new year boundary
        If (testStartAt.Month > _endMonth AndAlso (_startMonth <= _endMonth OrElse testStartAt.Month < _startMonth)) Then
            Return False
        End If
        If (testEndAt.Month > _endMonth AndAlso (_startMonth <= _endMonth OrElse testEndAt.Month < _startMonth)) Then
            Return False
        End If

        ' Applies only to non-wrapping windows. For wrapping ones, months between the end and
        ' start were already rejected above. Example: for March to June, February fails.
        If (testStartAt.Month < _startMonth AndAlso _startMonth <= _endMonth) Then
            Return False
        End If
        If (testEndAt.Month < _startMonth AndAlso _startMonth <= _endMonth) Then
            Return False
        End If

        ' Day checks apply only in the boundary months. Example: with a start of 15 August, a test
        ' starting 10 August returns false. Only month and day are compared here, not the year.
        If (testStartAt.Month = _startMonth AndAlso testStartAt.Day < _startDay) Then
            Return False
        ElseIf (testStartAt.Month = _endMonth AndAlso testStartAt.Day > _endDay) Then
            Return False
        ElseIf (testEndAt.Month = _endMonth AndAlso testEndAt.Day > _endDay) Then
            Return False
        ElseIf (testEndAt.Month = _startMonth AndAlso testEndAt.Day < _startDay) Then
            Return False
        End If

        Return True
    End Function

    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Accepts only months 1 to 12. Any other value throws.
    ''' </summary>
    Friend Shared Function DaysInMonth(ByVal month As Byte) As Byte
        Select Case (month)
            Case 1, 3, 5, 7, 8, 10, 12
                Return 31
            Case 4, 6, 9, 11
                Return 30
            Case 2
                Return 28
            Case Else
                Throw New Exception("month parameter " + month.ToString() + " " + String.Format(CultureInfo.InvariantCulture, "Must be between {0} and {1}.", 1, MaxMonth))
        End Select
    End Function

End Class
End Namespace
