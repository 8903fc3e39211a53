' Writes the survey responses held in a loaded test back to storage as one XML document.
' ResubmitSurvey walks each group whose OT attribute is 5 and wraps it in a Page. For each
' answered survey item it calls BuildSurveyXML once per value, and all output goes into one shared
' StringBuilder that is wrapped in a Survey element and saved. BuildSurveyXML loads the survey's
' item table on its first call and keeps it in mrsSurveyItems, so later calls reuse it and the
' mlngSurveyResultID found then. The file also declares the navigation, review, delivery,
' presentation and test-mode enumerations.
Option Strict Off
Option Explicit On

Imports System.Collections
Imports System.Text
Imports System.Xml
Imports System.Web
Imports BRIDATOR.Utilities

Partial Public Class Navigator

    ''' <summary>
    ''' Appends the XML for one answer to objSurvey. On the first call it also loads the survey
    ''' items for FormID and strSurveyName and looks up an existing survey result for mlngResultID.
    ''' If a result exists, its ID is kept in mlngSurveyResultID; otherwise a single SurveyResults
    ''' header is appended ahead of the first answer. Because the items stay cached, strSurveyName
    ''' only matters on that first call.
    ''' </summary>
    Private Sub BuildSurveyXML(ByVal objSurvey As StringBuilder, ByVal strItemName As String, ByVal intMatrixLevel As Short, ByVal strResponse As String, ByVal strResponseText As String, ByVal strSurveyName As String)

        Dim objRow As DataRow
        Dim objResultRow As DataRow
        Dim objResults As DataSet

        Dim dtTestDateTime As Date

        ' The timestamp appears only in the header written on the first call, and a completed test
        ' uses its completion time instead of now.
        dtTestDateTime = Date.Now

        If mrsSurveyItems Is Nothing Then
            If IsComplete Then
                dtTestDateTime = ScriptingObject.TestEvent.CompleteDateTime
            End If

            mrsSurveyItems = mobjStorage.GetSurveyItems(FormID, strSurveyName)

            If mrsSurveyItems IsNot Nothing Then
                ' Under Option Strict Off any non-zero count is True. The header and the result
                ' lookup both use the SurveyID of the first row alone.
                If mrsSurveyItems.Tables(0).Rows.Count Then
                    objRow = mrsSurveyItems.Tables(0).Rows(0)

                    If objRow("SurveyID") IsNot DBNull.Value Then
                        objResults = mobjStorage.GetSurveyResult(Convert.ToInt64(objRow("SurveyID")), mlngResultID)

                        ' When no result row exists, mlngSurveyResultID is not set here, so the
                        ' answers that follow carry whatever value the field already holds.
                        If objResults.Tables(0).Rows.Count Then
                            objResultRow = objResults.Tables(0).Rows(0)

                            If objResultRow("SurveyResultID") IsNot DBNull.Value Then
                                mlngSurveyResultID = Convert.ToInt64(objResultRow("SurveyResultID"))
                            End If

                        Else
                            With objSurvey
                                .Append("<SurveyResults>")
                                .Append("<SurveyID>")
                                .Append(Convert.ToString(objRow("SurveyID")))
                                .Append("</SurveyID>")
                                .Append("<ResultID>")
                                .Append(mlngResultID.ToString)
                                .Append("</ResultID>")
                                .Append("<DateTime>")
                                .Append(dtTestDateTime.ToString)
                                .Append("</DateTime>")
                                .Append("</SurveyResults>")
                            End With
                        End If
                    End If
                End If
            End If
        End If

        If Not mrsSurveyItems Is Nothing Then
            ' Single quotes are doubled so the name stays inside the DataTable.Select literal; for
            ' example, O'Neil gives the filter ItemName = 'O''Neil'. A name with no matching row
            ' appends nothing.
            Dim objRows As DataRow() = mrsSurveyItems.Tables(0).Select("ItemName = '" & Replace(strItemName, "'", "''") & "'")

            If objRows.Length Then
                objRow = objRows(0)

                With objSurvey
                    .Append("<SurveyAnswers>")
                    .Append("<SurveyItemID>")
                    .Append(objRow("SurveyItemID"))
                    .Append("</SurveyItemID>")
                    .Append("<SurveyResultID>")
                    .Append(mlngSurveyResultID.ToString)
                    .Append("</SurveyResultID>")

                    .Append("<MatrixLevel>")
                    .Append(intMatrixLevel.ToString)
                    .Append("</MatrixLevel>")

                    ' Answer and Text are wrapped in CDATA so markup characters in responses need
                    ' no escaping. ResubmitSurvey splits answers on plain commas, so a value sent
                    ' as a%2Cb survives that split and is restored here as a,b.
                    .Append("<Answer><![CDATA[")
                    .Append(strResponse.Replace("%2C", ","))
                    .Append("]]></Answer>")
                    .Append("<Text><![CDATA[")
                    .Append(strResponseText)
                    .Append("]]></Text>")
                    .Append("</SurveyAnswers>")
                End With
            End If
        End If
    End Sub

    Public Enum EnumRestartInstruction
        None = 0
        LeaveCompleteAndSetReadOnly = 1
        SetIncomplete = 2
        LeaveComplete = 3
        CompleteReadOnlyExceptEssaysAndAudioCapture = 4
        Ignore = 5
        Abandon = 6
        PartialAsAbandon = 7
    End Enum

    ''' <summary>
    ''' None is an alias of Normal; both are 0.
    ''' </summary>
    Public Enum EnumReviewToCaller
        Normal = 0
        Delivery = 1
        Reporting = 2
        Specified = 3
        None = Normal
    End Enum

    ''' <summary>
    ''' Rebuilds the survey XML from the items on every survey page and saves it under mlngResultID.
    ''' The test is loaded and review mode is cleared before any page is built.
    ''' </summary>
    Public Sub ResubmitSurvey()

        'This will take only the latest response for each SurveyItem in .

        Dim poXMLPage As Page
        Dim poXMLTestElement As XmlElement
        Dim poTestGroupList As XmlNodeList
        Dim sbResponse As StringBuilder
        Dim blnRecordOpen As Boolean
        Dim astrAnswer() As String
        ' Holds the item IDs already written. An ID is added only when its answer is non-empty and
        ' its type is handled below, so the first such occurrence across the groups is the one
        ' that gets saved.
        Dim sProcessedItemIDs As ArrayList

        sProcessedItemIDs = New ArrayList

        InternalLoad()

        UnsetReviewMode()

        'Load  with all the necessary data
        poTestGroupList = TestXml.DocumentElement.SelectNodes("Props/Group[@OT=5]")

        If Not poTestGroupList Is Nothing Then
            For Each poXMLTestElement In poTestGroupList
                poXMLPage = New Page()
                ' The page holds its navigator through a WeakReference, so it does not keep this
                ' navigator alive, and every page shares this navigator's ResultXml.
                poXMLPage.WeakNavigator = New WeakReference(Me)
                poXMLPage.XMLResult = Me.ResultXml
                poXMLPage.XMLTestElement = poXMLTestElement

                For Each oItem As Item In poXMLPage.Items
                    If oItem.IsSurveyItem AndAlso
                           Not sProcessedItemIDs.Contains(oItem.ItemID) Then

                        ' The builder is created at the first survey item seen, even one with an
                        ' empty answer, so blnRecordOpen can be True while nothing has been
                        ' appended.
                        If Not blnRecordOpen Then
                            blnRecordOpen = True
                            sbResponse = New StringBuilder()
                        End If

                        ' Empty entries are dropped, so "A,,C" yields two values. A matrix answer
                        ' is split again below so that each value keeps its row position.
                        astrAnswer = oItem.Answer.Split(",".ToCharArray(),
                            StringSplitOptions.RemoveEmptyEntries)

                        ' A zero length is False under Option Strict Off, so unanswered items are
                        ' skipped and not recorded as processed.
                        If oItem.Answer.Length() Then
                            ' Item types not listed here write nothing, and their IDs are not
                            ' recorded.
                            Select Case oItem.ItemType.ToUpperInvariant()
                                ' multiple choice
                                Case "MULTIPLECHOICE"
                                    Dim iUpperBound As Integer

                                    iUpperBound = astrAnswer.GetUpperBound(0)

                                    sProcessedItemIDs.Add(oItem.ItemID)

                                    ' Each selected value becomes its own record at matrix level
                                    ' 0.
                                    For iCounter As Integer = 0 To iUpperBound
                                        ' build result record
                                        Me.BuildSurveyXML(sbResponse,
                                            oItem.ItemID, 0, astrAnswer(iCounter), "",
                                            poXMLPage.SurveyName)
                                    Next iCounter

                                ' These free-text types store the whole answer, commas included,
                                ' in the Text element and leave Answer empty.
                                Case "ESSAY", "COMMENT", "ESSAYSELECT", "LAB"

                                    sProcessedItemIDs.Add(oItem.ItemID)
                                    ' build result record
                                    Me.BuildSurveyXML(sbResponse,
                                        oItem.ItemID, 0, "",
                                        oItem.Answer, poXMLPage.SurveyName)

                                Case "MATRIX"
                                    Dim iUpperBound As Integer

                                    ' Empty entries are kept so that positions match matrix rows:
                                    ' ",B,,D" gives four values and writes B at level 2 and D at
                                    ' level 4.
                                    astrAnswer = oItem.Answer.Split(",".ToCharArray(),
                                        StringSplitOptions.None)

                                    iUpperBound = astrAnswer.GetUpperBound(0)

                                    sProcessedItemIDs.Add(oItem.ItemID)

                                    ' Matrix levels are 1-based: the first value gets level 1.
                                    ' Unanswered rows write nothing but keep their level.
                                    For iCounter As Integer = 0 To iUpperBound
                                        If astrAnswer(iCounter).Length <> 0 Then
                                            ' build result record
                                            Me.BuildSurveyXML(sbResponse,
                                                oItem.ItemID, Convert.ToInt16(iCounter + 1),
                                                astrAnswer(iCounter), "",
                                                poXMLPage.SurveyName)
                                        End If
                                    Next iCounter

                            End Select
                        Else
                            ' empty (not responded)
                        End If
                    End If

                Next oItem
            Next poXMLTestElement

            ' The Survey wrapper is inserted at position 0 so that it also encloses any
            ' SurveyResults header. If every answer was empty, the saved text is just
            ' <Survey></Survey>.
            If blnRecordOpen Then
                sbResponse.Insert(0, "<Survey>")
                sbResponse.Append("</Survey>")

                mobjStorage.SaveSurvey(mlngResultID, sbResponse.ToString())

            End If

        End If

    End Sub

    Public Enum ReviewNavigationModes
        reviewNone = 0
        reviewNormal = 1
        reviewIncomplete = 2
        reviewMarked = 3
        reviewForComment = 4
        reviewMarkedForComment = 5
        reviewMarkedAndCorrect = 6
        reviewScored = 7
        reviewIncorrect = 8
        reviewCorrect = 9
        reviewComplete = 10
        reviewMarkedAndIncorrect = 11
        reviewItem = 12
    End Enum

    ''' <summary>
    ''' delvNormal and delvUnread are aliases of delvYes, so all three are 0 and cannot be told
    ''' apart once stored.
    ''' </summary>
    Public Enum DeliverableOptions
        delvYes = 0
        delvNoTimedOut = 1
        delvNoRenavigate = 2
        delvNoNotLoaded = 3
        delvNoNoNavigation = 4
        delvNoMasteryFailed = 5
        delvNoAIRAdaptiveRestart = 6                'during adaptive test, if test goes past too many times, this is set.
        delvNoCohortQuestions = 7                   'during adaptive test, if the selector std group version mismatch cohort group version
        delvNeverShow = 8
        delvDomcComplete = 9
        delvReviewNavigateOnce = 10                 'for review only, when a test has only one item, then go immediately to that item when clicking on the test from list of tests
        delvOnlyReviewAllowed = 11                  'when delv30 or 
        delvNoCustom = 65535                        'javascript implements what to do when this value is encountered.
        delvNormal = delvYes
        delvUnread = delvYes
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so options can be combined with Or and tested with
    ''' And; for example, 1 Or 4 gives 5, which is ReviewAllItemsInAScenario plus
    ''' LeftClickToStrikeOutMultipleChoice.
    ''' </summary>
    Public Enum EnumPresentationOptions
        ReviewAllItemsInAScenario = 1
        OnlyUseSelectorInMultipleChoice = 2
        LeftClickToStrikeOutMultipleChoice = 4
        DisablePersistingHighlighting = 8
        AllowRadioSelectorUnselectMultipleChoice = 16
        AllowHighlightingOfPassages = 32
        SetFirstQuestionSeenOnStart = 64
        AllowNotesOnPassages = 128
        EnableItemComments = 256
        EnableDriverInstructions = 512
        EnableHighlightingInStems = 1024
        EnableNotesInStems = 2048
        DoubleClickToSelectReviewItems = 4096
        RequireIconClickToHighlight = 8192
        AllowHighlightingInCaseStudies = 16384
        OnlyClickSeqInReviewScreen = 32768
        DisableAutoscroll = 65536
        DisablePrompts = 131072
    End Enum

    Public Enum RescoreSaveStatus
        SaveAll = 0
        SaveNone = 1
        SaveReportingGroups = 2
    End Enum

    ''' <summary>
    ''' enStart is -1, so the implicit values count up from 0: enNext is 0, enPrevious is 1, and so
    ''' on. Inserting a member shifts every later value, while enCustom stays fixed at
    ''' Int32.MaxValue.
    ''' </summary>
    Public Enum EnumNavigation
        enStart = -1
        enNext
        enPrevious
        enScrollDown
        enScrollUp
        enScrollLeft
        enScrollRight
        enBeginningOfGroup
        enEndOfGroup
        enReview
        enComment
        enHelp
        enQuit
        enAlertAdministrator
        enMark
        enExhibit
        enItemInformation
        enTestInformation
        enTile
        enScript
        enLanguage
        enReturn
        enReviewAll
        enReviewIncomplete
        enReviewMarked
        enReviewForComment
        enReviewMarkedForComment
        enReviewMarkedAndCorrect
        enReviewScored
        enReviewIncorrect
        enReviewCorrect
        enReviewComplete
        enReviewMarkedAndIncorrect
        enExitGroup
        enComplete
        enExecuteProgram
        enQuitInvalidEvent
        enJump
        enTimeout
        enBeginningOfSection
        enExitSection
        enFirstQuestion
        enLastQuestionReview
        enRefresh
        enReload
        enLastQuestion
        enRetry
        enCustom = Int32.MaxValue
    End Enum

    ''' <summary>
    ''' enNormal and ReadWrite are aliases of etmNormal, so all three are 0.
    ''' </summary>
    Public Enum EnumTestMode
        etmNormal = 0
        etmReadOnlyReview = 1
        etmContinue = 2
        enNormal = etmNormal
        ReadWrite = etmNormal
    End Enum

End Class
