' Keeps the proficiency ranges for trial passages per grade level and looks one up by grade.
Imports System.Collections.ObjectModel

Namespace Renvivik

    <Serializable()>
    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class TrialPassageGradeRangeCollection
        Inherits Collection(Of TrialPassageGradeRange)

        Private columnNames As New List(Of String)( _
        {"GradeLevel", "MinimumProficiency", "MaximumProficiency"})

        Public ReadOnly Property ExpectedColumnNames As IEnumerable(Of String)
            Get
                Return columnNames
            End Get
        End Property

        Public Overloads Function Find(ByVal gradeLevel As GradeLevel) As TrialPassageGradeRange
            ' Compares with GradeLevel's = operator. When a grade repeats, the first matching
            ' entry wins, and Nothing comes back if no entry matches.
            Return Items.Where(Function(i) i.GradeLevel = gradeLevel).FirstOrDefault
        End Function

    End Class

End Namespace
