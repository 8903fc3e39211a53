' Wraps a Short that encodes a school grade: -1 for pre-kindergarten, 0 for kindergarten, 1 to 12
' for grades and 13 for beyond twelfth. Three course ids, 85, 95 and 96, are also accepted outside
' that range. Both constructors apply the same range rule, and the text constructor first maps
' keywords before falling back to parsing a number. Equality, hashing and ordering all use the
' stored number, so course ids sort after every grade. ToString yields text that the text
' constructor reads back to an equal value.
Imports System.Globalization

Namespace Renvivik

    ''' <summary>
    ''' Strongly-typed representation of a student's current or accommodated grade level.
    ''' </summary>
    <Serializable()> _
    Public Class GradeLevel
        Implements IComparable(Of GradeLevel)

#Region "Private Constants"

        ''' <summary>
        ''' These are the ends of the ordinary grade range. The constructors also admit the three
        ''' course ids above MaxInternalValue, but the numeric branch of + does not.
        ''' </summary>
        Private Const MinInternalValue As Short = -1
        Private Const MaxInternalValue As Short = 13

        'New Geometry/Algebra Values:
        Private Const Algebra1CourseId As Short = 95
        Private Const Algebra2CourseId As Short = 96
        Private Const GeometryCourseId As Short = 85

#End Region

#Region "Fields"

        ''' <summary>
        ''' This is the stored value read by every operator, Equals and GetHashCode. Kindergarten
        ''' input leaves it at its default 0.
        ''' </summary>
        Public gradeLevel As Short

#End Region


#Region "Public Constructors"

        ''' <summary>
        ''' Nothing throws. Keyword matching is trimmed and case-insensitive, so " pre-k " gives -1.
        ''' Keyword paths exit early and skip the range check, since their values are already in
        ''' range.
        ''' </summary>
        Public Sub New(initialGradeLevel As String)

            If initialGradeLevel Is Nothing Then
                Throw New Exception("gradeLevel")
            End If

            Select Case initialGradeLevel.Trim().ToUpperInvariant()

                Case "K", "KINDERGARTEN"
                    ' Exits with gradeLevel still at its default 0, which is how kindergarten is
                    ' stored.
                    Exit Sub

                Case "P", "PRE", "PRE-K", "PREKINDERGARTEN", "PRESCHOOL", "PRE-KINDERGARTEN"
                    gradeLevel = -1
                    Exit Sub

                Case "12+"
                    gradeLevel = 13
                    Exit Sub

                Case Else

            End Select

            Try
                ' Parses the original untrimmed text. The default integer style allows surrounding
                ' white space and a leading sign, so " 7 " gives 7 and "+5" gives 5.
                gradeLevel = Short.Parse(initialGradeLevel, CultureInfo.InvariantCulture)
            Catch ex1 As FormatException
                ' Non-numeric text such as "abc" and numbers beyond the Short range such as
                ' "40000" are both rethrown with the same message, keeping the original exception
                ' as the inner one.
                Throw New Exception(String.Format(CultureInfo.InvariantCulture,
                    """{0}"" is not recognized as a valid grade level.", initialGradeLevel), ex1)
            Catch ex2 As OverflowException
                Throw New Exception(String.Format(CultureInfo.InvariantCulture,
                    """{0}"" is not recognized as a valid grade level.", initialGradeLevel), ex2)
            End Try


            ' AndAlso binds tighter than OrElse, so this reads: below -1, or above 13 and not a
            ' course id. Traced: -2 and 14 fail, while 13, 85, 95 and 96 pass.
            If gradeLevel < MinInternalValue OrElse gradeLevel > MaxInternalValue AndAlso
                gradeLevel <> Algebra1CourseId AndAlso gradeLevel <> Algebra2CourseId AndAlso gradeLevel <> GeometryCourseId Then

                Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Invalid Grade"))
            End If
        End Sub

        ''' <summary>
        ''' Applies the same rule as the text constructor to the raw number. The + operator and the
        ''' course-id properties build their instances through this overload.
        ''' </summary>
        Public Sub New(initialGradeLevel As Short)
            gradeLevel = initialGradeLevel

            If gradeLevel < MinInternalValue OrElse gradeLevel > MaxInternalValue AndAlso
                gradeLevel <> Algebra1CourseId AndAlso gradeLevel <> Algebra2CourseId AndAlso gradeLevel <> GeometryCourseId Then

                Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Invalid Grade"))
            End If
        End Sub

#End Region

#Region "Public Properites"

        ''' <summary>
        ''' The range ends cover ordinary grades only: MaxValue is Twelfth (12), not PostTwelfth
        ''' (13), and the course maxima are separate properties.
        ''' </summary>
        Public Shared ReadOnly Property MinValue As GradeLevel
            Get
                Return PreKindergarten
            End Get
        End Property

        Public Shared ReadOnly Property MaxValue As GradeLevel
            Get
                Return Twelfth
            End Get
        End Property

        Public Shared ReadOnly Property MaxValueForAlgebra As GradeLevel
            Get
                Return Algebra2
            End Get
        End Property

        Public Shared ReadOnly Property MaxValueForGeometry As GradeLevel
            Get
                Return Geometry
            End Get
        End Property

        ''' <summary>
        ''' Each named property builds a new object per access, so compare results with = or Equals
        ''' rather than Is.
        ''' </summary>
        Public Shared ReadOnly Property PreKindergarten As GradeLevel
            Get
                Return New GradeLevel("Pre")
            End Get
        End Property

        Public Shared ReadOnly Property Kindergarten As GradeLevel
            Get
                Return New GradeLevel("K")
            End Get
        End Property

        Public Shared ReadOnly Property First As GradeLevel
            Get
                Return New GradeLevel(CShort(1))
            End Get
        End Property

        Public Shared ReadOnly Property Second As GradeLevel
            Get
                Return New GradeLevel(CShort(2))
            End Get
        End Property

        Public Shared ReadOnly Property Third As GradeLevel
            Get
                Return New GradeLevel(CShort(3))
            End Get
        End Property

        Public Shared ReadOnly Property Fourth As GradeLevel
            Get
                Return New GradeLevel(CShort(4))
            End Get
        End Property

        Public Shared ReadOnly Property Fifth As GradeLevel
            Get
                Return New GradeLevel(CShort(5))
            End Get
        End Property

        Public Shared ReadOnly Property Sixth As GradeLevel
            Get
                Return New GradeLevel(CShort(6))
            End Get
        End Property

        Public Shared ReadOnly Property Seventh As GradeLevel
            Get
                Return New GradeLevel(CShort(7))
            End Get
        End Property

        Public Shared ReadOnly Property Eighth As GradeLevel
            Get
                Return New GradeLevel(CShort(8))
            End Get
        End Property

        Public Shared ReadOnly Property Ninth As GradeLevel
            Get
                Return New GradeLevel(CShort(9))
            End Get
        End Property

        Public Shared ReadOnly Property Tenth As GradeLevel
            Get
                Return New GradeLevel(CShort(10))
            End Get
        End Property

        Public Shared ReadOnly Property Eleventh As GradeLevel
            Get
                Return New GradeLevel(CShort(11))
            End Get
        End Property

        Public Shared ReadOnly Property Twelfth As GradeLevel
            Get
                Return New GradeLevel(CShort(12))
            End Get
        End Property

        Public Shared ReadOnly Property PostTwelfth As GradeLevel
            Get
                Return New GradeLevel("12+")
            End Get
        End Property

        ''' <summary>
        ''' Represents Algebra 1 grade level.
        ''' </summary>
        ''' <value>GradeLevel object</value>
        ''' <remarks>Added for Common Core State Standards</remarks>
        Public Shared ReadOnly Property Algebra1 As GradeLevel
            Get
                ' Algebra1CourseId is a Short, so this call selects the numeric constructor, not
                ' the text one.
                Return New GradeLevel(Algebra1CourseId)
            End Get
        End Property

        ''' <summary>
        ''' Represents Algebra 2 grade level.
        ''' </summary>
        ''' <value>GradeLevel object</value>
        ''' <remarks>Added for Common Core State Standards</remarks>
        Public Shared ReadOnly Property Algebra2 As GradeLevel
            Get
                Return New GradeLevel(Algebra2CourseId)
            End Get
        End Property

        ''' <summary>
        ''' Represents Geometry grade level.
        ''' </summary>
        ''' <value>GradeLevel object</value>
        ''' <remarks>Added for Common Core State Standards</remarks>
        Public Shared ReadOnly Property Geometry As GradeLevel
            Get
                Return New GradeLevel(GeometryCourseId)
            End Get
        End Property

        ''' <summary>
        ''' Gives lowercase words for -1 through 13, and course ids fall through to their digits, so
        ''' Geometry gives "85". The -1 word here differs from ToString's "Pre".
        ''' </summary>
        Public ReadOnly Property Ordinal As String
            Get
                Select Case gradeLevel
                    Case -1
                        Return "pre-school"
                    Case 0
                        Return "kindergarten"
                    Case 1
                        Return "first"
                    Case 2
                        Return "second"
                    Case 3
                        Return "third"
                    Case 4
                        Return "fourth"
                    Case 5
                        Return "fifth"
                    Case 6
                        Return "sixth"
                    Case 7
                        Return "seventh"
                    Case 8
                        Return "eighth"
                    Case 9
                        Return "ninth"
                    Case 10
                        Return "tenth"
                    Case 11
                        Return "eleventh"
                    Case 12
                        Return "twelfth"
                    Case 13
                        Return "12+"
                    Case Else
                        Return gradeLevel.ToString(CultureInfo.InvariantCulture)
                End Select
            End Get
        End Property

        Public ReadOnly Property Value As Short
            Get
                Return gradeLevel
            End Get
        End Property

#End Region

#Region "Overloaded Operators"

        ''' <summary>
        ''' Forwards to the + operator, with the same checks and exceptions.
        ''' </summary>
        Public Shared Function Add(firstGradeLevel As GradeLevel, secondGradeLevel As Object) As GradeLevel
            Return firstGradeLevel + secondGradeLevel
        End Function

        ''' <summary>
        ''' Nothing equals only Nothing; otherwise Equals decides, so an instance compared with
        ''' Nothing gives False.
        ''' </summary>
        Public Shared Operator =(firstGradeLevel As GradeLevel, secondGradeLevel As GradeLevel) As Boolean
            If firstGradeLevel Is Nothing Then
                Return secondGradeLevel Is Nothing
            End If
            Return firstGradeLevel.Equals(secondGradeLevel)
        End Operator

        ''' <param name="value">Can be of type GradeLevel, Byte, SByte, UInt16, Short or UShort.</param>
        Public Shared Operator >(firstGradeLevel As GradeLevel, value As Object) As Boolean
            ' Only the left side must be non-Nothing. A GradeLevel on the right compares stored
            ' values. Anything else goes through CByte, so a number outside 0 to 255 throws
            ' OverflowException, and a Nothing right side counts as 0.
            If firstGradeLevel Is Nothing Then
                Throw New Exception("firstGradeLevel")
            End If
            'could be a grade level object, byte (signed or unsigned), short (signed or unsigned)
            Dim s As GradeLevel = TryCast(value, GradeLevel)
            If s IsNot Nothing Then
                Return (firstGradeLevel.gradeLevel > s.gradeLevel)
            End If
            ' Example: Third > 2 is True since 3 > 2, while PreKindergarten > 0 is False since -1
            ' is not above 0.
            Return firstGradeLevel.gradeLevel > CByte(value)
        End Operator

        Public Shared Operator >=(firstGradeLevel As GradeLevel, value As Object) As Boolean
            If firstGradeLevel Is Nothing Then
                Throw New Exception("firstGradeLevel")
            End If
            Dim s As GradeLevel = TryCast(value, GradeLevel)
            If s IsNot Nothing Then
                Return (firstGradeLevel.gradeLevel >= s.gradeLevel)
            End If
            ' Uses the same conversion as >, so Kindergarten >= 0 is True.
            Return firstGradeLevel.gradeLevel >= CByte(value)
        End Operator

        Public Shared Operator <(firstGradeLevel As GradeLevel, value As Object) As Boolean
            If firstGradeLevel Is Nothing Then
                Throw New Exception("firstGradeLevel")
            End If
            Dim s As GradeLevel = TryCast(value, GradeLevel)
            If s IsNot Nothing Then
                Return (firstGradeLevel.gradeLevel < s.gradeLevel)
            End If
            ' Uses Convert.ToByte with the invariant culture instead of CByte. Numbers outside 0
            ' to 255 still raise OverflowException, and Nothing still becomes 0.
            Return firstGradeLevel.gradeLevel < Convert.ToByte(value, CultureInfo.InvariantCulture)
        End Operator

        Public Shared Operator <=(firstGradeLevel As GradeLevel, value As Object) As Boolean
            If firstGradeLevel Is Nothing Then
                Throw New Exception("firstGradeLevel")
            End If
            'could be a grade level object, byte?, short?
            Dim s As GradeLevel = TryCast(value, GradeLevel)
            If s IsNot Nothing Then
                Return (firstGradeLevel.gradeLevel <= s.gradeLevel)
            End If
            Return firstGradeLevel.gradeLevel <= CByte(value)
        End Operator

        ''' <summary>
        ''' Both arguments must be non-Nothing. Two GradeLevel values are summed and checked by the
        ''' numeric constructor, which accepts course ids. Fifth + Seventh gives 12, Twelfth + First
        ''' gives 13 ("12+"), and Twelfth + Second throws Invalid Grade.
        ''' </summary>
        Public Shared Operator +(firstGradeLevel As GradeLevel, value As Object) As GradeLevel
            If firstGradeLevel Is Nothing Then
                Throw New Exception("firstGradeLevel")
            End If
            If value Is Nothing Then
                Throw New Exception("value")
            End If
            Dim s As GradeLevel = TryCast(value, GradeLevel)
            If s IsNot Nothing Then
                Return New GradeLevel(CShort(firstGradeLevel.gradeLevel + s.gradeLevel))
            Else
                ' Any other value is read as a Short through its ToString text, so 2, "2" and a
                ' Byte 2 all work. A value of 1.5 raises FormatException, which is not wrapped.
                Dim sum As Short = CShort(firstGradeLevel.gradeLevel + Short.Parse(value.ToString(), CultureInfo.InvariantCulture))
                ' This branch keeps strictly to -1 through 13, so course ids are rejected.
                ' Eleventh + 2 gives 13, Twelfth + 2 throws with 14 in the message, and Geometry +
                ' 0 also throws.
                If sum < MinInternalValue OrElse sum > MaxInternalValue Then
                    Throw New Exception(String.Format(CultureInfo.InvariantCulture, "The sum ({0}) is outside the range of a GradeLevel.", sum))
                End If
                Return New GradeLevel(sum)
            End If
        End Operator

        ''' <summary>
        ''' Mirrors =: Nothing differs from any instance, and two Nothing values are not different.
        ''' </summary>
        Public Shared Operator <>(firstGradeLevel As GradeLevel, secondGradeLevel As GradeLevel) As Boolean
            If firstGradeLevel Is Nothing Then
                Return secondGradeLevel IsNot Nothing
            End If
            Return Not firstGradeLevel.Equals(secondGradeLevel)
        End Operator

        ''' <summary>
        ''' Returns equality as a Boolean, not an ordering; CompareTo gives order.
        ''' </summary>
        Public Shared Function Compare(firstGradeLevel As GradeLevel, secondGradeLevel As GradeLevel) As Boolean
            Return firstGradeLevel = secondGradeLevel
        End Function

        ''' <summary>
        ''' Hashes the stored value so that equal instances hash alike, which lets GradeLevel work
        ''' as a dictionary key.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return gradeLevel.GetHashCode()
        End Function

        ''' <summary>
        ''' Requires exactly the same runtime type, then compares stored values.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse [GetType]() IsNot obj.[GetType]() Then
                Return False
            End If
            Return (CType(obj, GradeLevel).gradeLevel = Me.gradeLevel)
        End Function

        ''' <summary>
        ''' Produces short codes instead of Ordinal's words. Each output reads back through the text
        ''' constructor to an equal value; for example, -1 gives "Pre", which maps back to -1.
        ''' </summary>
        Public Overrides Function ToString() As String

            Select Case gradeLevel
                Case -1
                    Return "Pre"
                Case 0
                    Return "K"
                Case 13
                    Return "12+"
                Case Else
                    Return gradeLevel.ToString(CultureInfo.InvariantCulture)
            End Select

        End Function

#End Region

#Region "IComparable Implementation"

        ''' <summary>
        ''' Returns -1 if this object is less than grade, 1 if it is greater; otherwise 0.
        ''' </summary>
        ''' <param name="grade"></param>
        Public Function CompareTo(grade As GradeLevel) As Integer Implements IComparable(Of GradeLevel).CompareTo
            'https://www.dotnetperls.com/icomparable
            If Me < grade Then
                ' Order comes from the < and > operators, so it is numeric on the stored value:
                ' Geometry (85) < Algebra1 (95) < Algebra2 (96), all above PostTwelfth (13). A
                ' Nothing argument is treated as 0, so Kindergarten compared with Nothing returns
                ' 0.
                Return -1
            ElseIf Me > grade Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region "Exported Helper Methods"

        ''' <summary>
        ''' Returns the higher grade level of an actual and an accommodated grade level.
        ''' </summary>
        ''' <param name="actualGradeLevel"></param>
        ''' <param name="accommodatedGradeLevel"></param>
        Public Shared Function GetAccommodation(actualGradeLevel As GradeLevel,
                                                accommodatedGradeLevel As GradeLevel) As GradeLevel

            ' Only the actual grade is required. A Nothing accommodation, or one not strictly
            ' higher, yields the actual instance, so ties return the actual grade. Example: actual
            ' Fourth with accommodated Sixth gives Sixth, and with accommodated Third gives
            ' Fourth.
            If actualGradeLevel Is Nothing Then
                Throw New Exception("actualGradeLevel")
            End If
            If accommodatedGradeLevel IsNot Nothing AndAlso accommodatedGradeLevel > actualGradeLevel Then
                Return accommodatedGradeLevel
            End If
            Return actualGradeLevel
        End Function

#End Region

    End Class

End Namespace
