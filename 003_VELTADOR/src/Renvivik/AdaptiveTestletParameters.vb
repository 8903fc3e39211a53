Namespace Renvivik
  ''' <summary>
  ''' Settings for choosing adaptive testlet items. Each setter checks only its own value; no pair
  ''' such as MinNumberOfItems and MaxNumberOfItems is compared with the other. Failed checks throw
  ''' plain System.Exception, not ArgumentException.
  ''' </summary>
  <Serializable()>
  Public Class AdaptiveTestletParameters

    ''' <summary>
    ''' Where a setter validates, it throws before assigning, so a rejected value leaves the old
    ''' field value in place; because the class is Serializable, binary deserialization writes these
    ''' fields directly and skips every setter check.
    ''' </summary>
    Private _itemPoolId As Integer

    Private _unitId As Integer

    ''' <summary>
    ''' Getters return the Logit fields exactly as stored, so a caller can read Nothing from them
    ''' even though no Logit setter accepts Nothing.
    ''' </summary>
    Private _proficiencyRandomRadius As Logit

    Private _easierProficiencyShift As Logit

    Private _proficiencyShiftWhenCorrect As Logit

    Private _proficiencyShiftWhenIncorrect As Logit

    Private _passageInPastTestShift As Logit

    ''' <summary>
    ''' Both probability fields start at 0, which their own setters would accept, so an unset
    ''' instance already holds an in-range probability.
    ''' </summary>
    Private _trialItemProbability As Decimal

    Private _existingPassageTrialItemProbability As Decimal

    Private _ItemFindParameters As ItemFindParameters

    Private _AdaptiveTestletId As Long

    Private _DesiredStandardError As StandardError

    Private _SearchByPassage As Boolean

    Private _DesiredTestStandardError As StandardError

    Private _RandomItems As Integer

    Private _EasierItems As Integer

    Private _MinNumberOfItems As Integer

    Private _MaxNumberOfItems As Integer

    Private _MinNumberOfPassageItems As Integer

    Private _MaxNumberOfPassageItems As Integer

    Private _MinFirstTestAudioItems As Integer

    Private _MaxFirstTestGradeRange As Integer

    Private _MinFirstTestGradeRestrictedItems As Integer

    Private _TimeLimit As Integer

    Private _MaxTrialItems As Integer

    Private _MaxExistingPassageTrialItems As Integer

    Private _UnitAbbreviation As String

#Region "Constructors"
    ''' <summary>
    ''' Leaves ItemPoolId and UnitId at 0, which their own setters would refuse. Every Logit and
    ''' StandardError property stays Nothing until assigned.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
#Region "ItemFindParameter Parameter Properties"
    'Item Find Parameters
    Public Property ItemFindParameters As ItemFindParameters
      Get
        Return _ItemFindParameters
      End Get
      Set(ByVal value As ItemFindParameters)
        ' Nothing is accepted here without complaint, unlike the Logit setters, so code reading
        ' ItemFindParameters must allow for an unset value.
        _ItemFindParameters = value
      End Set
    End Property

#End Region

#Region "AdaptiveTestlet Parameters"
    ''' <summary>
    ''' No check is made: 0 and negative ids are stored, unlike ItemPoolId and UnitId, which refuse
    ''' anything below 1.
    ''' </summary>
    Public Property AdaptiveTestletId As Long
      Get
        Return _AdaptiveTestletId
      End Get
      Set(ByVal value As Long)
        _AdaptiveTestletId = value
      End Set
    End Property
    Public Property ItemPoolId As Integer
      Get
        Return _itemPoolId
      End Get
      Set(ByVal value As Integer)
        ' Zero is rejected as well as negatives, so 1 is the smallest accepted id.
        If value <= 0 Then
          ' For value -3 the message reads "value Parameter -3 The value must be greater than
          ' zero.", built by plain concatenation.
          Throw New Exception("value" & " Parameter " & value.ToString() & " The value must be greater than zero.")
        End If
        _itemPoolId = value
      End Set
    End Property

    Public Property UnitId As Integer
      Get
        Return _unitId
      End Get
      Set(ByVal value As Integer)
        ' Same rule as ItemPoolId; since the check runs before the assignment, a failed set keeps
        ' whatever UnitId was stored earlier.
        If value <= 0 Then
          Throw New Exception("value" & " Parameter " & value.ToString() & " The value must be greater than zero.")
        End If
        _unitId = value
      End Set
    End Property


    ''' <summary>
    ''' There is no Nothing check here, unlike the Logit setters, so assigning Nothing clears a
    ''' previously set standard error.
    ''' </summary>
    Public Property DesiredStandardError As StandardError
      Get
        Return _DesiredStandardError
      End Get
      Set(ByVal value As StandardError)
        _DesiredStandardError = value
      End Set
    End Property

    ''' <summary>
    ''' Defaults to False until assigned.
    ''' </summary>
    Public Property SearchByPassage As Boolean
      Get
        Return _SearchByPassage
      End Get
      Set(ByVal value As Boolean)
        _SearchByPassage = value
      End Set
    End Property

    ''' <summary>
    ''' Like DesiredStandardError, this takes Nothing and any StandardError without validation.
    ''' </summary>
    Public Property DesiredTestStandardError As StandardError
      Get
        Return _DesiredTestStandardError
      End Get
      Set(ByVal value As StandardError)
        _DesiredTestStandardError = value
      End Set
    End Property

    ''' <summary>
    ''' Stored with no check, so negative counts pass through unchanged to whatever reads them.
    ''' </summary>
    Public Property RandomItems As Integer
      Get
        Return _RandomItems
      End Get
      Set(ByVal value As Integer)
        _RandomItems = value
      End Set
    End Property

    ''' <summary>
    ''' Also unchecked; nothing ties this count to RandomItems or to the item totals.
    ''' </summary>
    Public Property EasierItems As Integer
      Get
        Return _EasierItems
      End Get
      Set(ByVal value As Integer)
        _EasierItems = value
      End Set
    End Property
    Public Property MinNumberOfItems As Integer
      Get
        Return _MinNumberOfItems
      End Get
      Set(ByVal value As Integer)
        _MinNumberOfItems = value
      End Set
    End Property
    Public Property MaxNumberOfItems As Integer
      Get
        Return _MaxNumberOfItems
      End Get
      Set(ByVal value As Integer)
        _MaxNumberOfItems = value
      End Set
    End Property

    ''' <summary>
    ''' The passage counts, like the overall item counts, accept 0 and negatives as given.
    ''' </summary>
    Public Property MinNumberOfPassageItems As Integer
      Get
        Return _MinNumberOfPassageItems
      End Get
      Set(ByVal value As Integer)
        _MinNumberOfPassageItems = value
      End Set
    End Property
    Public Property MaxNumberOfPassageItems As Integer
      Get
        Return _MaxNumberOfPassageItems
      End Get
      Set(ByVal value As Integer)
        _MaxNumberOfPassageItems = value
      End Set
    End Property

    ''' <summary>
    ''' The first-test settings here and below are stored without any range check.
    ''' </summary>
    Public Property MinFirstTestAudioItems As Integer
      Get
        Return _MinFirstTestAudioItems
      End Get
      Set(ByVal value As Integer)
        _MinFirstTestAudioItems = value
      End Set
    End Property

    Public Property MaxFirstTestGradeRange As Integer
      Get
        Return _MaxFirstTestGradeRange
      End Get
      Set(ByVal value As Integer)
        _MaxFirstTestGradeRange = value
      End Set
    End Property

    Public Property MinFirstTestGradeRestrictedItems As Integer
      Get
        Return _MinFirstTestGradeRestrictedItems
      End Get
      Set(ByVal value As Integer)
        _MinFirstTestGradeRestrictedItems = value
      End Set
    End Property
    ''' <summary>
    ''' Stored with no check; 0 and negative limits are kept as given.
    ''' </summary>
    Public Property TimeLimit As Integer
      Get
        Return _TimeLimit
      End Get
      Set(ByVal value As Integer)
        _TimeLimit = value
      End Set
    End Property
#End Region

#Region "Proficiency Properties"

    ''' <summary>
    ''' Must be non-Nothing, not Meaningless and at least 0. The same three checks guard
    ''' EasierProficiencyShift and PassageInPastTestShift.
    ''' </summary>
    Public Property ProficiencyRandomRadius As Logit
      Get
        Return _proficiencyRandomRadius
      End Get
      Set(ByVal value As Logit)
        ' The Nothing test must come first, since the IsMeaningless and ToSingle calls below would
        ' otherwise run on a null reference; its message is only the word "value".
        If value Is Nothing Then
          Throw New Exception("value")
        End If
        If value.IsMeaningless Then
          Throw New Exception("value" & " Parameter " & "Cannot be meaningless.")
        End If
        ' The sign is tested on the Single from ToSingle, and the comparison is strict, so a
        ' radius of exactly 0 is stored.
        If value.ToSingle() < 0 Then
          Throw New Exception("value" & " Parameter " & value.ToString() & " The value cannot be negative.")
        End If
        _proficiencyRandomRadius = value
      End Set
    End Property


    Public Property EasierProficiencyShift As Logit
      Get
        Return _easierProficiencyShift
      End Get
      Set(ByVal value As Logit)
        ' Same order of checks as ProficiencyRandomRadius: Nothing, then IsMeaningless, then sign.
        If value Is Nothing Then
          Throw New Exception("value")
        End If
        If value.IsMeaningless Then
          Throw New Exception("value" & " Parameter " & "Cannot be meaningless.")
        End If
        If value.ToSingle() < 0 Then
          Throw New Exception("value" & " Parameter " & value.ToString() & " The value cannot be negative.")
        End If
        _easierProficiencyShift = value
      End Set
    End Property

    ''' <summary>
    ''' Unlike the other shifts, this one and ProficiencyShiftWhenIncorrect may be negative; only
    ''' Nothing and Meaningless are rejected.
    ''' </summary>
    Public Property ProficiencyShiftWhenCorrect As Logit
      Get
        Return _proficiencyShiftWhenCorrect
      End Get
      Set(ByVal value As Logit)
        ' Nothing is tested before IsMeaningless for the same null-reference reason; with no sign
        ' check after them, a shift of -0.5 is kept.
        If value Is Nothing Then
          Throw New Exception("value")
        End If
        If value.IsMeaningless Then
          Throw New Exception("value" & " Parameter " & "Cannot be meaningless.")
        End If
        _proficiencyShiftWhenCorrect = value
      End Set
    End Property

    Public Property ProficiencyShiftWhenIncorrect As Logit
      Get
        Return _proficiencyShiftWhenIncorrect
      End Get
      Set(ByVal value As Logit)
        ' Identical guards to ProficiencyShiftWhenCorrect, and the two shifts are never compared
        ' with each other.
        If value Is Nothing Then
          Throw New Exception("value")
        End If
        If value.IsMeaningless Then
          Throw New Exception("value" & " Parameter " & "Cannot be meaningless.")
        End If
        _proficiencyShiftWhenIncorrect = value
      End Set
    End Property

    Public Property PassageInPastTestShift As Logit
      Get
        Return _passageInPastTestShift
      End Get
      Set(ByVal value As Logit)
        ' The sign check below makes this shift behave like ProficiencyRandomRadius rather than
        ' like the correct/incorrect shifts.
        If value Is Nothing Then
          Throw New Exception("value")
        End If
        If value.IsMeaningless Then
          Throw New Exception("value" & " Parameter " & "Cannot be meaningless.")
        End If
        If value.ToSingle() < 0 Then
          Throw New Exception("value" & " Parameter " & value.ToString() & " The value cannot be negative.")
        End If
        _passageInPastTestShift = value
      End Set
    End Property

#End Region

#Region "trialItemProbability Properties"

    Public Property TrialItemProbability As Decimal
      Get
        Return _trialItemProbability
      End Get
      Set(ByVal value As Decimal)
        ' Both ends are inclusive: 0 and 1 are accepted.
        If (value < 0 OrElse CSng(value) > 1.0F) Then
          ' The lower bound is compared as Decimal but the upper one after CSng, so 1.00000001
          ' rounds to 1.0F, passes, and is stored unrounded; -0.5 fails the first test and gives
          ' "value Parameter -0.5 Must be between 0 and 1.".
          Throw New Exception("value" & " Parameter " & value.ToString() & " Must be between 0 and 1.")
        End If
        _trialItemProbability = value
      End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Public Property MaxTrialItems As Integer
      Get
        Return _MaxTrialItems
      End Get
      Set(ByVal value As Integer)
        _MaxTrialItems = value
      End Set
    End Property
#End Region

#Region "existingPassageTrialItemProbability Properties"

    Public Property ExistingPassageTrialItemProbability As Decimal
      Get
        Return _existingPassageTrialItemProbability
      End Get
      Set(ByVal value As Decimal)
        ' Same inclusive 0 to 1 range and Single conversion on the upper bound as
        ' TrialItemProbability.
        If (value < 0 OrElse CSng(value) > 1.0F) Then
          Throw New Exception("value" & " Parameter " & value.ToString() & " Must be between 0 and 1.")
        End If
        _existingPassageTrialItemProbability = value
      End Set
    End Property

    ''' <summary>
    ''' No range check, unlike the probability above, and this count is not compared with
    ''' MaxTrialItems.
    ''' </summary>
    Public Property MaxExistingPassageTrialItems As Integer
      Get
        Return _MaxExistingPassageTrialItems
      End Get
      Set(ByVal value As Integer)
        _MaxExistingPassageTrialItems = value
      End Set
    End Property


#End Region

    ''' <summary>
    ''' Nothing and empty strings are stored unchanged.
    ''' </summary>
    Public Property UnitAbbreviation As String
      Get
        Return _UnitAbbreviation
      End Get
      Set(ByVal value As String)
        _UnitAbbreviation = value
      End Set
    End Property
  End Class
End Namespace
