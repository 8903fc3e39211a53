' Describes a dated window for one customer and area, and tells whether a test's start and end
' both fall inside it for a given area. The window bounds are fixed at construction and checked
' there to be in order.
Namespace Renvivik
    Public Class TestingWindow

        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _customerId
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property PredictiveValidityStudentId() As Integer?
            Get
                Return _predictiveValidityStudyId
            End Get
        End Property

        Public ReadOnly Property AreaId() As Integer
            Get
                Return _areaId
            End Get
        End Property

        Private ReadOnly _id As Integer
        Private ReadOnly _customerId As Integer
        Private ReadOnly _name As String
        Private ReadOnly _predictiveValidityStudyId As Integer?
        Private ReadOnly _validRangeStartAt As DateTime
        Private ReadOnly _validRangeEndAt As DateTime

        Private ReadOnly _areaId As Integer

        Public Sub New(id As Integer, validRangeStartAt As DateTime, validRangeEndAt As DateTime, customerId As Integer, name As String, predictiveValidityStudyId As Integer?, areaId As Integer)

            ' Equal start and end pass this check, which gives a single-instant window.
            If validRangeStartAt > validRangeEndAt Then

                Throw New Exception("validRangeStartAt Parameter " + validRangeStartAt.ToString() + " Must be less than the validRangeEndAt argument.")

            End If

            _id = id

            _validRangeStartAt = validRangeStartAt

            _validRangeEndAt = validRangeEndAt

            _customerId = customerId

            _name = name

            _areaId = areaId

            ' A study id of zero or less is treated as absent, so the property returns Nothing for
            ' it.
            If predictiveValidityStudyId.HasValue AndAlso predictiveValidityStudyId.Value > 0 Then

                _predictiveValidityStudyId = predictiveValidityStudyId

            End If

        End Sub

        ''' <summary>
        ''' Bounds are inclusive and the area must match exactly. For a window from day 1 to day 10,
        ''' a test from day 3 to day 10 passes and one ending on day 11 fails. An end earlier than
        ''' the start throws before any comparison is made.
        ''' </summary>
        Public Function IsInRange(testStartAt As DateTime, testEndAt As DateTime, areaId As Integer) As Boolean

            If testEndAt < testStartAt Then

                Throw New Exception("testEndAt Parameter " + testEndAt.ToString() + " " + String.Format(System.Globalization.CultureInfo.InvariantCulture, "Cannot be earlier than the ""testStartAt"" argument, which was ""{0}"".", testStartAt))

            End If

            Return testStartAt >= _validRangeStartAt AndAlso testEndAt <= _validRangeEndAt AndAlso _areaId = areaId

        End Function

    End Class

End Namespace
