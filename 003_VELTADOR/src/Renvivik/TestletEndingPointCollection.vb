' Holds the connectors leading out of one ending testlet and chooses the next testlet from a grade
' level and a proficiency estimate. The expected column names describe the connector rows.
' FindNextTestlet scans the connectors in collection order, so the first connector that matches
' wins.
Imports System.Collections.ObjectModel

Namespace Renvivik

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class TestletEndingPointCollection
        Inherits Collection(Of TestletConnector)

        Private columnNames As New List(Of String)(
        {"AdaptiveTestDefinitionId", "EndingAdaptiveTestletId", "MinimumProficiency", "MaximumProficiency" _
                            , "MinimumGradeLevel", "MaximumGradeLevel" _
                            , "NextAdaptiveTestletId", "ProficiencyShift"})

        ''' <summary>
        ''' Leaves EndingTestletId at zero.
        ''' </summary>
        Public Sub New()
            ' This constructor exists solely for reflection. Use the next constructor.
        End Sub

        Public Sub New(ByVal endingTestletId As Integer)
            Me._EndingTestletId = endingTestletId
        End Sub

        Private _EndingTestletId As Integer
        Public ReadOnly Property EndingTestletId As Integer
            Get
                Return _EndingTestletId
            End Get
        End Property

        Public ReadOnly Property ExpectedColumnNames As IEnumerable(Of String)
            Get
                Return columnNames
            End Get
        End Property

        ''' <summary>
        ''' Returns null if the testlet is not found, otherwise the first testlet found.
        ''' </summary>
        Public Function FindNextTestlet(ByVal gradeLevel As GradeLevel, ByVal proficiency As Logit) As NextTestlet
            ' Null arguments throw a plain Exception whose message is only the parameter name.
            If gradeLevel Is Nothing Then Throw New Exception("gradeLevel")
            If proficiency Is Nothing Then Throw New Exception("proficiency")

            Dim nextTestlet As NextTestlet = Nothing
            For Each connector In Items
                ' A meaningless proficiency skips matching, so the first connector is taken
                ' regardless of grade or proficiency; an empty collection still gives Nothing.
                If proficiency.IsMeaningless OrElse connector.IsMatch(gradeLevel, proficiency) Then
                    nextTestlet = connector.NextTestlet
                    Exit For
                End If
            Next
            Return nextTestlet
        End Function


    End Class

End Namespace
