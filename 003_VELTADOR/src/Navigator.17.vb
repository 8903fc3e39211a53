Imports System.Xml
Imports VELTADOR.Storage

''' <summary>
''' The kinds and option words that the Navigator pieces test, and the rescore worker behind
''' RescoreTest.
''' </summary>
Partial Public Class Navigator

    ''' <summary>
    ''' OT (object type) numbers of result and test elements, as Build numbers them: a section is
    ''' 2, a question item 4, a display item 7, a score report 8, a scenario 13 and a scorable
    ''' remote item 30 (Build.OBJECT_TYPE_SCORABLE_REMOTE).
    ''' </summary>
    Public Enum ObjectType
        Section = 2
        objResultSection = 2
        objItem = 4
        DisplayItem = 7
        Item_ScoreReport = 8
        objScenario = 13
        objResultScenario = 13
        objRemoteItem = 30
    End Enum

    ''' <summary>
    ''' The RS value of the result root: the score penalty after a retry. 0 keeps the score.
    ''' </summary>
    Public Enum RetryScoreOption
        NoScore = 1
        LessDeduction = 2
    End Enum

    ''' <summary>
    ''' OT numbers of the item kinds a critical section failure jumps to.
    ''' </summary>
    Public Enum EnumItemTypeCodes
        entPassageHTML = 17
        entMRQFullScreen = 18
    End Enum

    ''' <summary>
    ''' The GFD value of a group: its items are shown as a group or as a display.
    ''' </summary>
    Public Enum Format
        Group = 1
        Display = 2
    End Enum

    ''' <summary>
    ''' AudioCaptureRequiredFlagTriggered: 3 when no audio capture is outstanding, otherwise the
    ''' CheckAudioCapture value posted by the page whose capture is missing.
    ''' </summary>
    Public Enum AudioCaptureFlag
        SinglePageRequired = 1
        GlobalPageRequired = 2
        None = 3
        GlobalPageNotRequired = 5
        ForceReload = 10
    End Enum

    Public Enum EnumAudioCaptureRequiredFlagTriggered
        AudioCaptureRequiredH3Integration = AudioCaptureFlag.SinglePageRequired
        AudioCaptureRequiredH3ModuleLess = AudioCaptureFlag.GlobalPageRequired
        AudioCaptureUploadRequiredModuleLess = AudioCaptureFlag.GlobalPageNotRequired
        AudioCaptureUploadRequiredH3Integration = AudioCaptureFlag.ForceReload
    End Enum

    ''' <summary>
    ''' WR values of a group that show its review screen (0 and 3 show none).
    ''' </summary>
    Public NotInheritable Class Review
        Public Enum enuWorkRemaining
            wrvwNoMoreQuestionsMarkedForComment = 1
            wrvwNoMoreQuestionsMarked = 2
            wrvwNoMoreQuestionsVisited = 4
            wrvwReviewComplete = 5
        End Enum
    End Class

    ''' <summary>
    ''' The TestOptions, ConfigurableTools/EnabledTools and Flags bits, each named with its
    ''' value; they are the DeliveryOptions bits under other names.
    ''' </summary>
    Public NotInheritable Class ValueTypes
        Public Enum TestOptions1 As Long
            CanViewPageContentSource_64L = DeliveryOptions.EnumTestOptions.EnableViewSource
            EnableRubies_256L = DeliveryOptions.EnumTestOptions.EnableRubies
            CanViewAnswerInstructions_512L = DeliveryOptions.EnumTestOptions.EnableItemTooltips
            CanReadAloud_1024L = DeliveryOptions.EnumTestOptions.EnableTextToSpeech
            AutoReadInitialOnly_2048L = DeliveryOptions.EnumTestOptions.AutoReadInitialOnly
            AutoReadAlways_4096L = DeliveryOptions.EnumTestOptions.AutoReadAlways
            SetAnswerCorrectOnNavigation_16384L = DeliveryOptions.EnumTestOptions.SetCorrectOnNavigation
            ContentAlignmentScoring_4294967296L = DeliveryOptions.EnumTestOptionsExtended.Formative
        End Enum

        Public Enum Tools As Long
            Highlighter_4L = 4
            Notes_8L = 8
        End Enum

        Public Enum Flags As Long
            DenyHL_2L = 2
            DenyReview_2L = 2
            DenyN_4L = 4
            DenyAnswerChoiceElimination_4L = 4
        End Enum
    End Class

    ''' <summary>
    ''' TestOptions bit of an adaptive test. Its value is not known; it takes the top bit, which
    ''' no DeliveryOptions member uses.
    ''' </summary>
    Private Enum TestOps As Long
        isAdaptive = &H8000000000000000L
    End Enum

    ''' <summary>
    ''' TestOverrides bit that keeps read-only marks when a closed result is reset; the first
    ''' bit above DeliveryOptions.EnumTestOverrides.
    ''' </summary>
    Private Enum TestOverrideValues As Long
        ResetClosedResultClearsReadOnly = 1073741824
    End Enum

    ''' <summary>
    ''' Grades every question of the loaded result again from its stored answer, so the item
    ''' scores follow the current keys, then drops the report so that the group summaries are
    ''' rebuilt from the new scores. Items of a type in copyScoresByItemTypeList (comma list) keep
    ''' the score they have. preserveStatus keeps each item's completion; forceCompletion marks the
    ''' result complete. Unless saveStatus is SaveNone the result is saved. Returns False when an
    ''' item cannot be graded.
    ''' </summary>
    Private Function Rescore(forceCompletion As Boolean, preserveStatus As Boolean, copyScoresByItemTypeList As String, saveStatus As RescoreSaveStatus, mappingXml As XmlDocument) As Boolean
        Dim arrCopyTypes As String() = If(copyScoresByItemTypeList, String.Empty).Split(","c)

        Try
            For Each objResultItem As XmlElement In mobjResultXml.DocumentElement.SelectNodes("Props/Item")
                Dim objItem As New Item With {.WeakNavigator = New WeakReference(Me), .XMLResult = mobjResultXml}
                objItem.ItemElement = VELTADORUtility.GetTestElement(objResultItem, Me.TestXml, True)
                If objItem.ItemElement Is Nothing Then
                    Continue For
                End If
                objItem.ResultItemElement = objResultItem
                If Not objItem.IsQueryable() OrElse Array.IndexOf(arrCopyTypes, objItem.ItemType) >= 0 Then
                    Continue For
                End If

                Dim blnComplete As Boolean = objItem.IsComplete
                Dim strAnswer As String = objItem.Answer
                If Not String.IsNullOrEmpty(strAnswer) Then
                    objItem.Answer = strAnswer
                End If
                If preserveStatus Then
                    objItem.IsComplete = blnComplete
                End If
            Next

            If forceCompletion Then
                VELTADORUtility.SetAttributeValue(mobjResultXml.DocumentElement, "Complete", "1")
            End If

            Me.ResetScoring()

            If saveStatus <> RescoreSaveStatus.SaveNone Then
                Me.Save(Active:=False, UpdateDateModified:=False)
            End If
            Return True
        Catch ex As Exception
            Utility.LogException("Rescore", ex)
            Return False
        End Try
    End Function

End Class
