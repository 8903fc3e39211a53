' Declares the contract for an adaptive test definition. It has identifying properties and a
' trial-item cap, and three lookups: one finds a grade level's testlet starting point, two choose
' the next testlet.
Imports VELTADOR.Renvivik

Namespace Renvivik
    Public Interface IAdaptiveTestDefinition
        Property AdaptiveTestDefinitionId As Integer
        Property AdaptiveSectionId() As Integer
        Property Name As String
        Property IsContentViewer As Boolean
        Property MaximumTrialItems As Integer

        Function FindNextTestlet(ByVal endingTestletId As Long, ByVal gradeLevel As GradeLevel, ByVal proficiency As Logit) As NextTestlet
        Function GetTestletStartingPoint(ByVal gradeLevel As GradeLevel) As TestletStartingPoint
        Function GetNextTestlet(ByVal oldTestletId As Integer) As NextTestlet

    End Interface
End Namespace
