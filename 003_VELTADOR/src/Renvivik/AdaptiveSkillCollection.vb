Namespace Renvivik
  ' this class is just a struct, however, publishing it as a class allows us to add other properties in the future that might be needed
  <Serializable()>
  Public Class AdaptiveSkillStruct

#Region "Constructor"
    Public Sub New(id As Long, isInStandard As Boolean)
      _id = id
      _isInStandard = isInStandard
    End Sub
#End Region

#Region "Properties"
    Private _id As Long
    Public Property AdaptiveSkillId As Long
      Get
        Return _id
      End Get
      Set(value As Long)
        _id = value
      End Set
    End Property


    Private _isInStandard As Boolean
    Public Property IsInStandard As Boolean
      Get
        Return _isInStandard
      End Get
      Set(value As Boolean)
        _isInStandard = value
      End Set
    End Property
#End Region

  End Class

  ''' <summary>
  ''' Membership in this collection is what makes a skill viewable.
  ''' </summary>
  <Serializable()>
  <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
  Public Class AdaptiveSkillCollection
    Inherits Collections.ObjectModel.Collection(Of AdaptiveSkillStruct)

#Region "Methods"
    ' Determines if a skill can be viewed or not
    Public Function IsViewable(adaptiveSkillId As Long) As Boolean
      ' Any match counts, so a duplicated id is still viewable here.
      Return Me.Items.Any(Function(skill As AdaptiveSkillStruct) skill.AdaptiveSkillId = adaptiveSkillId)
    End Function
    ' Determines if a skill is in the standard or not
    Public Function IsInStandards(adaptiveSkillId As Long) As Boolean
      ' SingleOrDefault throws if the id appears more than once, unlike IsViewable. An absent id
      ' falls through to False.
      Dim skill As AdaptiveSkillStruct = Me.Items.Where(Function(s As AdaptiveSkillStruct) s.AdaptiveSkillId = adaptiveSkillId).SingleOrDefault()
      If skill Is Nothing Then
        ' All viewable skills should be found, else we would have an exception with the LINQ SINGLE method
        Return False
      End If
      Return skill.IsInStandard
    End Function

    ' Answers the skill grade level to display
    Private Shared Function DetermineSkillGradeLevel(actualGradeLevel As GradeLevel, accommodatedGradeLevel As GradeLevel) As String
      If actualGradeLevel Is Nothing Then
        Throw New Exception("actualGradeLevel")
      End If
      Dim skillGradeLevel As GradeLevel
      ' Shows the higher of the two levels. A missing accommodated level falls back to the actual
      ' one, and a missing actual level throws.
      If accommodatedGradeLevel IsNot Nothing AndAlso accommodatedGradeLevel > actualGradeLevel Then
        skillGradeLevel = accommodatedGradeLevel
      Else
        skillGradeLevel = actualGradeLevel
      End If
      Return skillGradeLevel.ToString()
    End Function
#End Region

  End Class

End Namespace
