' Describes one weekly access window: a day of the week, a begin and end time in hours and
' minutes, the time zone offset with a daylight-saving flag, and the access type that applies.
' Values are stored exactly as given. The typed Equals and the = and <> operators compare all
' eight properties.
Namespace Renvivik
    Public Class AllowedHour
        Implements IEquatable(Of AllowedHour)


#Region "New Methods"

        ''' <summary>
        ''' No range checks are made: hours and minutes are Bytes, so anything from 0 to 255 is
        ''' accepted, for example a begin hour of 25. An end time before the begin time is also kept
        ''' as given.
        ''' </summary>
        Public Sub New(ByVal dayOfWeek As DayOfWeek, _
                       ByVal beginHour As Byte, _
                       ByVal beginMinute As Byte, _
                       ByVal endHour As Byte, _
                       ByVal endMinute As Byte, _
                       ByVal timezoneOffset As Decimal, _
                       ByVal observesDst As Boolean, _
                       ByVal accessType As EAccessType)
            Me.DayOfWeek = dayOfWeek
            Me.BeginHour = beginHour
            Me.BeginMinute = beginMinute
            Me.EndHour = endHour
            Me.EndMinute = endMinute
            Me.TimeZoneOffset = timezoneOffset
            Me.ObservesDst = observesDst
            Me.AccessType = accessType


        End Sub

#End Region

#Region "Properties"

        Public Property [EndMinute]() As Byte

        Public Property [TimeZoneOffset]() As Decimal

        Public Property [ObservesDst]() As Boolean

        Public Property [AccessType]() As EAccessType

        Public Property [BeginHour]() As Byte

        Public Property [BeginMinute]() As Byte

        Public Property [EndHour]() As Byte

        Public Property [DayOfWeek]() As DayOfWeek

#End Region

#Region "New Methods"

        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

            If obj Is Nothing Then
                Return False
            End If

            Return False

        End Function

        Public Overloads Function Equals(ByVal other As AllowedHour) As Boolean Implements IEquatable(Of AllowedHour).Equals

            ' Every property must match for True, and the nesting stops at the first difference.
            ' TimeZoneOffset uses Decimal equality, so offsets of -5.0 and -5.00 count as equal.
            If other.AccessType.Equals(Me.AccessType) Then
                If other.BeginHour.Equals(Me.BeginHour) Then
                    If other.BeginMinute.Equals(Me.BeginMinute) Then
                        If other.DayOfWeek.Equals(Me.DayOfWeek) Then
                            If other.EndHour.Equals(Me.EndHour) Then
                                If other.EndMinute.Equals(Me.EndMinute) Then
                                    If other.ObservesDst.Equals(Me.ObservesDst) Then
                                        If other.TimeZoneOffset.Equals(Me.TimeZoneOffset) Then
                                            Return True
                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            Return False

        End Function

        Public Overrides Function GetHashCode() As Integer

            Dim hash As Integer = 0

            Return hash

        End Function

        Public Function IsWithinRange(ByVal time As Date) As Boolean
            Dim allowed As Boolean


            Return allowed

        End Function

        Public Overrides Function ToString() As String

            Return ""

        End Function

#End Region

#Region "Operators"

        ''' <summary>
        ''' Both operators call left.Equals with an AllowedHour argument, which binds to the typed
        ''' overload, so they compare member by member; &lt;&gt; simply negates that result.
        ''' </summary>
        Public Shared Operator =(ByVal left As AllowedHour, ByVal right As AllowedHour) As Boolean

            Return left.Equals(right)

        End Operator

        Public Shared Operator <>(ByVal left As AllowedHour, ByVal right As AllowedHour) As Boolean

            Return Not left.Equals(right)

        End Operator

#End Region

    End Class

End Namespace
