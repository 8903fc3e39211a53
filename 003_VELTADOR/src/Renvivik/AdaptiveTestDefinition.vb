' Holds one adaptive test's routing data: per-grade starting testlets with an initial proficiency,
' and per-testlet ending points that map a finished testlet to connectors leading onward.
' AddStartingPoint and AddEndingPoint build the two dictionaries lazily and reject null input.
' GetTestletStartingPoint, FindNextTestlet and GetNextTestlet only read those dictionaries. A
' session takes its first testlet from GetTestletStartingPoint, then after each testlet asks
' FindNextTestlet with the finished testlet's id plus the current grade and proficiency. The
' lookups expect the matching Add method, or a setter, to have run first, since both dictionaries
' start as Nothing.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Namespace Renvivik
    <Serializable()> _
    Public Class AdaptiveTestDefinition
        Implements IAdaptiveTestDefinition

#Region "Class Members"

        ''' <summary>
        ''' Keyed by GradeLevel, so duplicate detection and lookup follow that type's own equality;
        ''' AddStartingPoint allows one entry per grade.
        ''' </summary>
        Private _StartingPoints As Dictionary(Of GradeLevel, TestletStartingPoint)
        ''' <summary>
        ''' Keyed by the id of the testlet that has just ended; each value gathers every connector
        ''' added for that id.
        ''' </summary>
        Private _EndingPoints As Dictionary(Of Long, TestletEndingPointCollection)
        Private _name As String
        Private _AdaptiveTestDefinitionId As Integer
        Private _AdaptiveSectionId As Integer
        ''' <summary>
        ''' These hold the numerically lowest and highest grades that have a starting point. Only
        ''' AddStartingPoint maintains them.
        ''' </summary>
        Private minGrade As GradeLevel = Nothing
        Private maxGrade As GradeLevel = Nothing

#End Region

#Region "Properties"

        Public Property [StartingPoints]() As Dictionary(Of GradeLevel, TestletStartingPoint)

            Get
                Return Me._StartingPoints
            End Get

            Set(ByVal value As Dictionary(Of GradeLevel, TestletStartingPoint))
                Me._StartingPoints = value
            End Set

        End Property

        Public Property [EndingPoints]() As Dictionary(Of Long, TestletEndingPointCollection)

            Get
                Return Me._EndingPoints
            End Get

            Set(ByVal value As Dictionary(Of Long, TestletEndingPointCollection))
                Me._EndingPoints = value
            End Set

        End Property

        Public Property AdaptiveTestDefinitionId() As Integer _
        Implements IAdaptiveTestDefinition.AdaptiveTestDefinitionId
            Get
                Return _AdaptiveTestDefinitionId
            End Get
            Set(value As Integer)
                _AdaptiveTestDefinitionId = value
            End Set
        End Property

        Public Property [AdaptiveSectionId]() As Integer _
            Implements IAdaptiveTestDefinition.AdaptiveSectionId

            Get
                Return _AdaptiveSectionId
            End Get
            Set(value As Integer)
                _AdaptiveSectionId = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Name of the test definition.
        ''' </summary>
        ''' <value>The Name of the test definition.</value>
        ''' <remarks>
        ''' The Name property represents the Name of the test definition.
        ''' </remarks>
        Public Property [Name]() As String Implements IAdaptiveTestDefinition.Name
            Get
                Return Me._name
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    ' A null name is refused with a plain Exception whose message is just the
                    ' parameter name; an empty string is accepted.
                    Throw New Exception("value")
                Else
                    Me._name = value
                End If
            End Set
        End Property

        Public Property IsContentViewer As Boolean Implements IAdaptiveTestDefinition.IsContentViewer

        Public Property MaximumTrialItems As Integer Implements IAdaptiveTestDefinition.MaximumTrialItems

#End Region

#Region "New Methods"


        ''' <summary>
        ''' Adds a starting point to the dictionary
        ''' </summary>
        ''' <param name="gradeLevel">The grade level of the starting point</param>
        ''' <param name="testletId">The identifier of the testlet</param>
        ''' <remarks></remarks>
        Public Sub AddStartingPoint(ByVal gradeLevel As GradeLevel, ByVal testletId As Integer, ByVal initialProficiency As Logit)

            If gradeLevel Is Nothing Then
                Throw New Exception("gradeLevel")
            End If

            ' The dictionary is created on first use, so a definition filled only through this
            ' method needs no setup.
            If StartingPoints Is Nothing Then
                StartingPoints = New Dictionary(Of GradeLevel, TestletStartingPoint)
            End If

            ' On the first call both bounds take this grade, and the comparisons below then widen
            ' them. Adding grades 4, 2 and 6 in that order gives min 4 and max 4, then min 2, then
            ' max 6.
            If minGrade Is Nothing Then
                minGrade = gradeLevel
            End If

            If maxGrade Is Nothing Then
                maxGrade = gradeLevel
            End If


            ' A repeated grade throws before anything is stored, leaving the dictionary unchanged.
            If StartingPoints.ContainsKey(gradeLevel) Then
                Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Grade level {0} has already been specified.", gradeLevel.ToString()))
            End If

            Dim tsp As New TestletStartingPoint
            tsp.GradeLevel = gradeLevel
            tsp.TestletId = testletId
            tsp.InitialProficiency = initialProficiency
            StartingPoints.Add(gradeLevel, tsp)


            ' The bounds compare the numeric gradeLevel member, not the GradeLevel objects, so
            ' they order grades by number whatever the dictionary's key equality is.
            If gradeLevel.gradeLevel < minGrade.gradeLevel Then
                minGrade = gradeLevel
            End If

            If gradeLevel.gradeLevel > maxGrade.gradeLevel Then
                maxGrade = gradeLevel
            End If

        End Sub


        Public Function FindNextTestlet(ByVal endingTestletId As Long, ByVal gradeLevel As GradeLevel, ByVal proficiency As Logit) As NextTestlet _
            Implements IAdaptiveTestDefinition.FindNextTestlet
            ' Both checks run before the lookup, so a null grade or proficiency throws even when
            ' the testlet has no ending points.
            If gradeLevel Is Nothing Then
                Throw New Exception("gradeLevel")
            End If
            If proficiency Is Nothing Then
                Throw New Exception("proficiency")
            End If

            Dim nextTestlet As NextTestlet
            ' EndingPoints must already exist here. An id with no ending points yields Nothing
            ' rather than an exception. Otherwise grade and proficiency are handed to the
            ' collection's own FindNextTestlet, which picks the result.
            If EndingPoints.ContainsKey(endingTestletId) Then
                nextTestlet = EndingPoints(endingTestletId).FindNextTestlet(gradeLevel, proficiency)
            Else
                nextTestlet = Nothing
            End If

            Return nextTestlet

        End Function


        Public Sub AddEndingPoint(ByVal endingTestletId As Integer, ByVal connector As TestletConnector)

            If connector Is Nothing Then
                Throw New Exception("connector")
            End If

            If EndingPoints Is Nothing Then
                EndingPoints = New Dictionary(Of Long, TestletEndingPointCollection)
            End If


            ' The Integer id widens to the Long key. The first connector for an id creates its
            ' collection, carrying the same id, and later connectors are added to it. For example,
            ' adding two connectors for testlet 17 leaves one entry keyed 17 holding both.
            If Not EndingPoints.ContainsKey(endingTestletId) Then
                EndingPoints.Add(endingTestletId, New TestletEndingPointCollection(endingTestletId))
            End If

            EndingPoints(endingTestletId).Add(connector)

        End Sub

        ''' <summary>
        ''' Get a Testlet Starting point for a given Grade Level
        ''' </summary>
        ''' <param name="gradeLevel">Grade Level for which to find a Testlet Starting Point</param>
        ''' <returns>Testlet Starting Point Object</returns>
        ''' <remarks></remarks>
        Public Function GetTestletStartingPoint(ByVal gradeLevel As GradeLevel) As TestletStartingPoint _
            Implements IAdaptiveTestDefinition.GetTestletStartingPoint
            If gradeLevel Is Nothing Then
                Throw New Exception("gradeLevel")
            End If

            ' This throws NullReferenceException if StartingPoints is Nothing. A missing grade is
            ' clamped to the numerically lowest or highest grade that has a starting point. For
            ' example, with starting points for grades 3 and 5 only, grade 2 gets grade 3's point,
            ' grade 7 gets grade 5's, and grade 4 throws.
            If Not StartingPoints.ContainsKey(gradeLevel) Then
                If gradeLevel.gradeLevel < minGrade.gradeLevel Then
                    Return StartingPoints(minGrade)
                ElseIf gradeLevel.gradeLevel > maxGrade.gradeLevel Then
                    Return StartingPoints(maxGrade)
                Else
                    Throw New Exception("Tried to retrieve a starting point for grade " & gradeLevel.ToString & ", test """ & Me.Name & """ but no starting point exists")

                End If
            Else
                Return StartingPoints(gradeLevel)
            End If
        End Function

        Public Function GetNextTestlet(ByVal oldTestletId As Integer) As NextTestlet _
            Implements IAdaptiveTestDefinition.GetNextTestlet
            Dim nextTestlet As NextTestlet = Nothing
            ' Unlike FindNextTestlet, this ignores grade and proficiency. It scans entries whose
            ' collection reports the old id, which AddEndingPoint makes equal to the key. From
            ' each it takes the NextTestlet of the collection's first connector; if that is
            ' Nothing the scan moves on, and Nothing is returned when no entry yields one.
            For Each endingPoint As KeyValuePair(Of Long, TestletEndingPointCollection) In EndingPoints.Where(Function(y) y.Value.EndingTestletId = oldTestletId)
                nextTestlet = EndingPoints(endingPoint.Value.EndingTestletId).Select(Function(c) c.NextTestlet).FirstOrDefault()
                If nextTestlet IsNot Nothing Then
                    Exit For
                End If
            Next
            Return nextTestlet
        End Function

#End Region

    End Class
End Namespace
