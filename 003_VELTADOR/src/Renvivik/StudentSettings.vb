' Holds one student's grade level, ids, tutorial areas seen, and per-area grade and screen
' accommodations, and makes the object cacheable under a key built from the student id.
' Accommodations are added one area at a time and looked up later. Grade lookups fall back to
' fixed levels for areas 31 and 41 and then to the actual grade. CopyTo and Clone both give the
' copy its own list and dictionaries, so later adds on either object do not show up in the other.
Imports System
Imports System.Collections.Generic


Namespace Renvivik

    Public Class StudentSettings
        Implements ICacheObject

        Public Property StudentId() As Integer
        Public Property OrganizationId() As Integer
        Public Property CustomerId() As Integer
        Public Property ActualGradeLevel() As GradeLevel
        Public Property TutorialAreasSeen As New List(Of Integer)()

        ''' <summary>
        ''' Keyed by area id, so each area can hold only one grade accommodation, because
        ''' AddAccommodation uses Dictionary.Add.
        ''' </summary>
        Private _accommodations As New Dictionary(Of Integer, GradeLevel)()
        Private _screenAccommodations As New Dictionary(Of Integer, ScreenAccommodationType)

        ''' <summary>
        ''' Checks in this order: a stored accommodation for the area wins, then area 31 gives
        ''' Algebra2 and area 41 gives Geometry, then ActualGradeLevel. So area 31 with no entry
        ''' returns Algebra2, but area 31 with a stored entry returns that entry.
        ''' </summary>
        Public Function AccommodatedGradeLevel(areaId As Integer) As GradeLevel

            If _accommodations.ContainsKey(areaId) Then

                Return _accommodations(areaId)

            ElseIf areaId = 31 Then

                Return GradeLevel.Algebra2

            ElseIf areaId = 41 Then

                Return GradeLevel.Geometry

            End If

            Return ActualGradeLevel

        End Function

        Public Function IsAccommodated(areaId As Integer) As Boolean

            Return _accommodations.ContainsKey(areaId)

        End Function

        ''' <summary>
        ''' Adding a second accommodation for the same area throws ArgumentException from
        ''' Dictionary.Add rather than replacing the first.
        ''' </summary>
        Public Sub AddAccommodation(areaId As Integer, accommodation As GradeLevel)

            _accommodations.Add(areaId, accommodation)

        End Sub

        ''' <summary>
        ''' True only when area 31 or 41 has a stored accommodation. The built-in fallbacks in
        ''' AccommodatedGradeLevel do not count, and every other area returns False.
        ''' </summary>
        Public Function IsCourseAccommodated(areaId As Integer) As Boolean

            If IsAccommodated(areaId) Then

                Return If(areaId = 31 OrElse areaId = 41, True, False)

            End If

            Return False

        End Function

        Public Sub AddScreenAccommodation(areaId As Integer, accommodation As ScreenAccommodationType)

            _screenAccommodations.Add(areaId, accommodation)

        End Sub

        ''' <summary>
        ''' An area with no stored screen accommodation returns ScreenAccommodationType.Unknown
        ''' instead of throwing.
        ''' </summary>
        Public Function GetScreenAccommodation(areaId As Integer) As ScreenAccommodationType

            If _screenAccommodations.ContainsKey(areaId) Then

                Return _screenAccommodations(areaId)

            End If

            Return ScreenAccommodationType.Unknown

        End Function

        Private Shared Name As String = GetType(StudentSettings).FullName

        ''' <summary>
        ''' Builds the key from the type's full name, an underscore and the id, so student 42 maps
        ''' to a key ending in "StudentSettings_42". CacheId uses it, and callers can compute the
        ''' same key without an instance.
        ''' </summary>
        Public Shared Function CreateCacheId(studentId As Integer) As String

            Return $"{Name}_{studentId}"

        End Function

        Public ReadOnly Property CacheId() As String Implements ICacheObject.CacheId

            Get

                Return CreateCacheId(StudentId)

            End Get

        End Property

        Public ReadOnly Property IsCacheable() As Boolean Implements ICacheObject.IsCacheable

            Get

                Return True

            End Get

        End Property

        Public ReadOnly Property CacheLife() As Integer Implements ICacheObject.CacheLife

            Get

                Return (60 * 90)

            End Get

        End Property

        Public Event CachePrep As CachePrepEventHandler Implements ICacheObject.CachePrep

        Public Sub PrepareForCache() Implements ICacheObject.PrepareForCache

            Return

        End Sub

        Public Sub CopyTo(o As Object) Implements ICacheObject.CopyTo

            ' Acts only when the target's runtime type is exactly StudentSettings. Any other type,
            ' including a subclass, is left unchanged and no error is raised.
            If o.[GetType]() = GetType(StudentSettings) Then

                DirectCast(o, StudentSettings).ActualGradeLevel = ActualGradeLevel
                DirectCast(o, StudentSettings).CustomerId = CustomerId
                DirectCast(o, StudentSettings).StudentId = StudentId
                DirectCast(o, StudentSettings).OrganizationId = OrganizationId
                DirectCast(o, StudentSettings).TutorialAreasSeen = New List(Of Integer)(TutorialAreasSeen)

                DirectCast(o, StudentSettings)._accommodations = New Dictionary(Of Integer, GradeLevel)()

                For Each areaId In _accommodations.Keys

                    CType(o, StudentSettings)._accommodations.Add(areaId, _accommodations(areaId))

                Next

                DirectCast(o, StudentSettings)._screenAccommodations = New Dictionary(Of Integer, ScreenAccommodationType)()

                For Each areaId In _screenAccommodations.Keys

                    CType(o, StudentSettings)._screenAccommodations.Add(areaId, _screenAccommodations(areaId))

                Next

            End If

        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone

            Dim clonedObject As New StudentSettings With {.ActualGradeLevel = ActualGradeLevel, .CustomerId = CustomerId, .StudentId = StudentId, .OrganizationId = OrganizationId, .TutorialAreasSeen = New List(Of Integer)(TutorialAreasSeen)}

            For Each areaId In _accommodations.Keys

                clonedObject._accommodations.Add(areaId, _accommodations(areaId))

            Next

            For Each areaId In _screenAccommodations.Keys

                clonedObject._screenAccommodations.Add(areaId, _screenAccommodations(areaId))

            Next

            Return clonedObject

        End Function

    End Class

End Namespace
