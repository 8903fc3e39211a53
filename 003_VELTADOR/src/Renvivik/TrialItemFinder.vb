' Picks a trial item, and sometimes its passage, for the running session and records the choice in
' the session state. The constructor stores the storage object and the selection settings.
' FindTrialItem passes these settings, together with the whole-test proficiency, to a storage call
' and reads back item, passage and passage-item ids from it. Which call is used depends on whether
' the current passage must be kept and on the testlet's SearchByPassage flag.
Imports VELTADOR.Renvivik.ScoreRecorders
Imports VELTADOR.Storage

Namespace Renvivik
Public Class TrialItemFinder
    Implements ITrialItemFinder

    Dim _ProgramID As Long
    Dim _ResultID As Long
    Dim _AdaptiveSectionID As Long
    Dim _Language As String
    Dim _Storage As IStorage
    Dim _InvalidSelectionOptions As Long
    Dim _GradeLevel As Integer
    Dim _CurriculumAlignmentGuideID As Long
    Dim _UseAlignmentGradeLevel As Boolean
    Dim _ShowOnlySkillsInStandard As Boolean
    Dim _Proficiency As Decimal

    Public Sub New(ByVal StorageObject As IStorage, ProgramID As Long, ResultID As Long, AdaptiveSectionID As Long, Language As String, GradeLevel As Integer, CurriculumAlignmentGuideID As Long, UseAlignmentGradeLevel As Boolean, ShowOnlySkillsInStandard As Boolean, ByVal InvalidSelectionOptions As Long)
        _ProgramID = ProgramID
        _ResultID = ResultID
        _Storage = StorageObject
        _Language = Language
        _InvalidSelectionOptions = InvalidSelectionOptions
        _AdaptiveSectionID = AdaptiveSectionID
        _GradeLevel = GradeLevel
        _CurriculumAlignmentGuideID = CurriculumAlignmentGuideID
        _UseAlignmentGradeLevel = UseAlignmentGradeLevel
        _ShowOnlySkillsInStandard = ShowOnlySkillsInStandard
    End Sub

    ''' <summary>
    ''' Returns True only when an item id above 0 came back and the item was made current and added
    ''' to CurrentTestItems. Otherwise this method does not touch the session state and returns
    ''' False.
    ''' </summary>
    Public Function FindTrialItem(ByVal testlet As AdaptiveTestletParameters, session As ISession, useCurrentPassage As Boolean) As Boolean Implements ITrialItemFinder.FindTrialItem
        Dim trialItemId As Long = 0
        Dim trialPassageId As Long = 0
        Dim trialPassageItemId As Long = 0

        Dim trialItem As AdaptiveItemStruct = Nothing

        ' This branch needs a current passage, whose id is passed so that the item comes from that
        ' passage. The current passage itself is left as it is.
        If useCurrentPassage Then
            _Storage.GetRenvivikTrialItem(_ResultID, _Language, _AdaptiveSectionID, _GradeLevel, _CurriculumAlignmentGuideID, _UseAlignmentGradeLevel, _ShowOnlySkillsInStandard, _InvalidSelectionOptions, session.State.EntireTest.Proficiency.ToDecimal, session.State.CurrentTestlet.CurrentPassage.Id, trialItemId, trialPassageId, trialPassageItemId)
            If trialItemId > 0 Then
                trialItem = New AdaptiveItemStruct(trialItemId, trialPassageId, trialPassageItemId, trialItemId)
            End If

            If trialItem IsNot Nothing Then
                session.State.CurrentTestlet.CurrentItem = trialItem
                session.State.CurrentTestItems.Add(trialItem.Id)
            End If
        Else
            Dim trialPassage As AdaptivePassageStruct = Nothing

            ' Both an item id and a passage id above 0 are required. The passage is built with
            ' only its id and zeroed other values, and is made current below.
            If testlet.SearchByPassage Then
                _Storage.GetRenvivikTrialPassage(_ResultID, _Language, _AdaptiveSectionID, _GradeLevel, _CurriculumAlignmentGuideID, _UseAlignmentGradeLevel, _ShowOnlySkillsInStandard, _InvalidSelectionOptions, session.State.EntireTest.Proficiency.ToDecimal, trialItemId, trialPassageId, trialPassageItemId)

                If trialItemId > 0 AndAlso trialPassageId > 0 Then
                    trialPassage = New AdaptivePassageStruct(trialPassageId, 0L, 0D, 0D, 0D, True)
                    trialItem = New AdaptiveItemStruct(trialItemId, trialPassageId, trialPassageItemId, trialItemId)
                End If
            Else
                ' A passage id of 0 is passed here. Even if a passage id comes back, no passage is
                ' made current, because trialPassage stays Nothing.
                _Storage.GetRenvivikTrialItem(_ResultID, _Language, _AdaptiveSectionID, _GradeLevel, _CurriculumAlignmentGuideID, _UseAlignmentGradeLevel, _ShowOnlySkillsInStandard, _InvalidSelectionOptions, session.State.EntireTest.Proficiency.ToDecimal, 0, trialItemId, trialPassageId, trialPassageItemId)

                If trialItemId > 0 Then
                    trialItem = New AdaptiveItemStruct(trialItemId, trialPassageId, trialPassageItemId, trialItemId)
                End If
            End If

            If trialItem IsNot Nothing Then
                session.State.CurrentTestlet.CurrentItem = trialItem
                session.State.CurrentTestItems.Add(trialItem.Id)

                If trialPassage IsNot Nothing Then
                    session.State.CurrentTestlet.CurrentPassage = trialPassage

                    ' Passage ids are added to CurrentTestPassages only once, whereas item ids are
                    ' added without a duplicate check.
                    If Not session.State.CurrentTestPassages.Contains(trialPassage.Id) Then
                        session.State.CurrentTestPassages.Add(trialPassage.Id)
                    End If
                End If
            End If
        End If

        Return trialItem IsNot Nothing
    End Function

End Class
End Namespace
