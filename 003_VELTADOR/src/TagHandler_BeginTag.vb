' Turns the opening of each tag in a page of item markup into output HTML or into changes of
' parser state. BeginTag reads the current tag's attributes from mobjTagParser, usually copies
' them into ParamList or a local KeyValue, asks mobjGenerate for the matching fragment, and writes
' it with AppendToBody, AppendToHead or AppendToItem. Fields shared across calls carry state from
' one tag to the next: mudtCurLoc tracks where the cursor is (head, body, item part, conditional
' block), and mblnCommentFlag with mstrCommentTag suppresses content inside comment,
' hidden-solution, false-conditional and browser-conditional blocks. Random multiple-choice
' options are queued in malMCOptionItemParts instead of being written at once. For XML targets
' only a small set of tags is handled, and apart from string resources they only update flags and
' locations.
Imports System.Text
Imports System.Web
Imports ITS.TagParsing
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data

Imports VELTADOR.Storage

Partial Public Class TagHandler
    Implements ITagHandler

#Region " Public Methods "
    ''' <summary>
    ''' Called once per opening tag with the tag name and the tag's original HTML text. The
    ''' attributes are not passed in; every case reads them from mobjTagParser, so the parser must
    ''' already hold the tag being handled. strHTML is what gets written through unchanged whenever
    ''' a tag is kept raw, for example in cachable-only mode, for sources inside audio or video
    ''' elements, or for select tags outside Interlinear items.
    ''' </summary>
    Public Sub BeginTag(ByVal strTagname As String, ByVal strHTML As String) Implements ITagHandler.BeginTag
        ' Any target other than XML gets full HTML rendering. The Else branch at the end handles
        ' XML output, where most tags only move the cursor or set flags.
        If mudtTarget <> Generate.TargetType.EnumXML Then
            ' Tag names are upper-cased before matching, as the literal "A" case shows, so <tile>,
            ' <Tile> and <TILE> all reach the same branch.
            Select Case strTagname.ToUpperInvariant()
                Case TAGNAME_HTML
                    ' AttributeCount is 1-based here and in every attribute loop below. Each
                    ' attribute is handed to AddHtmlAttribute as its original HTML text, not as a
                    ' separate name and value.
                    For intCount As Integer = 1 To mobjTagParser.AttributeCount
                        mobjGenerate.AddHtmlAttribute(mobjTagParser.AttributeHTML(intCount))
                    Next
                Case TAGNAME_DONOTSCRAMBLE
                    ' DONOTSCRAMBLE is only ever switched on in this method. While it is set, IMG
                    ' tags are written as real images even when the generator asks for scrambling.
                    mblnDoNotScramble = True
                Case TAGNAME_NOSPLITTER
                    ' The part type comes from the tag name, and the part is generated from the
                    ' tag's attributes, but the markup ItemPart returns is not appended. ParamList
                    ' is emptied afterwards so the next tag does not inherit these attributes.
                    mudtCurrentItemPart = GetItemPartType(strTagname)
                    For intCount1 As Integer = 1 To mobjTagParser.AttributeCount
                        ParamList(mobjTagParser.AttributeName(intCount1)) = mobjTagParser.AttributeValue(intCount1)
                    Next
                    mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList)
                    ParamList.RemoveAll()
                Case TAGNAME_SHOWSTATS
                    ' ShowStats and SetReadOnly below act on the generator at once and write
                    ' nothing through this handler.
                    mobjGenerate.ShowStats()
                Case TAGNAME_LINKEDTOSECTION
                    ' The location before the switch is kept in mudtLocationBeforeLinkedTo. Each
                    ' LINKEDTOSECTION tag starts with an empty msbLinkedToSection.
                    mudtLocationBeforeLinkedTo = mudtCurLoc
                    mudtCurLoc = CursorLocation.EnumLinkedToSection
                    msbLinkedToSection = New StringBuilder
                Case TAGNAME_SPLITTER
                    ' A splitter is honoured only in the body and outside comment blocks; anywhere
                    ' else it leaves nothing in the output. Clearing mblnIsOldItemPart marks the
                    ' content that follows as a new-style item part, not an ITEMPART block.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurrentItemPart = GetItemPartType(strTagname)

                        ' ParamList is not cleared before this loop, so entries left by an earlier
                        ' tag are passed along unless their names are overwritten. It is emptied
                        ' after ItemPart.
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                        ParamList.RemoveAll()
                    End If
                Case TAGNAME_READONLY
                    ' mblnSetToReadOnly keeps the request for this handler, and SetReadOnly tells
                    ' the generator directly.
                    mblnSetToReadOnly = True
                    mobjGenerate.SetReadOnly()
                Case TAGNAME_SETCORRECTANSWER
                    ' The Boolean returned by SetAsCorrect is stored, and the generator's
                    ' ItemAnswer is copied so this handler holds the item's answer after the tag.
                    mblnSetCorrectAnswer = mobjGenerate.SetAsCorrect()
                    mstrItemAnswer = mobjGenerate.ItemAnswer
                Case TAGNAME_TILE
                    ' Tiles count only inside a Sequencing item (case-sensitive ordinal match), in
                    ' the body and outside comment blocks. Nothing is written here: the cursor
                    ' enters the item part, msbPostProcessItemPart starts empty to collect the
                    ' tile's content, and the attributes wait in a freshly cleared ParamList.
                    If Not mblnCommentFlag AndAlso
                       mudtCurLoc = CursorLocation.EnumBody AndAlso
                       mstrItemType.Equals("Sequencing", StringComparison.Ordinal) Then

                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False

                        mudtCurrentItemPart = GetItemPartType(strTagname)
                        mudtCurLoc = CursorLocation.EnumItemPart
                        msbPostProcessItemPart = New StringBuilder
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                    End If
                Case TAGNAME_SEQUENCING
                    ' Uses a local KeyValue instead of ParamList, so parameters already collected
                    ' for an enclosing item part stay intact. In items of any other type the tag
                    ' is dropped.
                    If Not mblnCommentFlag AndAlso mstrItemType.Equals("Sequencing", StringComparison.Ordinal) Then
                        Dim intItemPartType As Generate.ItemPartType = GetItemPartType(strTagname)
                        Dim objKeyValueList As New KeyValue
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(intItemPartType, objKeyValueList))
                    End If
                Case TAGNAME_GRID
                    ' Same pattern as the sequencing case, but only for GriddedResponse items; the
                    ' part is rendered from a local KeyValue and the shared ParamList is left
                    ' alone.
                    If Not mblnCommentFlag AndAlso mstrItemType.Equals("GriddedResponse", StringComparison.Ordinal) Then
                        Dim intItemPartType As Generate.ItemPartType = GetItemPartType(strTagname)
                        Dim objKeyValueList As New KeyValue
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(intItemPartType, objKeyValueList))
                    End If
                Case TAGNAME_CORRECT, TAGNAME_INCORRECT
                    ' Both tags share one branch; GetItemPartType picks a different part from each
                    ' tag name while the attribute handling stays the same. Only WordSelect items
                    ' render them.
                    If Not mblnCommentFlag AndAlso mstrItemType.Equals("WordSelect", StringComparison.Ordinal) Then
                        Dim intItemPartType As Generate.ItemPartType = GetItemPartType(strTagname)
                        Dim objKeyValueList As New KeyValue
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(intItemPartType, objKeyValueList))
                    End If
                Case TAGNAME_SELECT, TAGNAME_OPTION
                    ' Inside an Interlinear item a select or option becomes a generated item part.
                    ' Otherwise the tag's original HTML is written unchanged, so plain form
                    ' controls keep their markup.
                    If Not mblnCommentFlag AndAlso mstrItemType.Equals("Interlinear", StringComparison.Ordinal) Then
                        Dim intItemPartType As Generate.ItemPartType = GetItemPartType(strTagname)
                        Dim objKeyValueList As New KeyValue
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(intItemPartType, objKeyValueList))
                    Else
                        AppendToBody(strHTML)
                    End If
                Case TAGNAME_MCROW, TAGNAME_MATRIX
                    ' Multiple-choice rows and matrices open directly in the body and write their
                    ' start at once. ParamList is emptied after use so later tags start clean.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurrentItemPart = GetItemPartType(strTagname)

                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                        ParamList.RemoveAll()
                        ' Only MCROW (compared ignoring case) sets mblnInMultipleChoiceRow;
                        ' SOLUTION and CSOLUTION check it to decide whether to capture their text
                        ' into msbMCSolution.
                        If strTagname.Equals(TAGNAME_MCROW, StringComparison.OrdinalIgnoreCase) Then
                            mblnInMultipleChoiceRow = True
                        End If
                    End If
                Case TAGNAME_TTABLE
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        ' Each table starts with both tbody flags cleared; a footer TROW later
                        ' reads them to decide whether to close the tbody before the footer.
                        mblnMCRowTBodyStartApplied = False
                        mblnMCRowTBodyEndApplied = False

                        ParamList.RemoveAll()

                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                        If mblnMCRowTBodyStartApplied AndAlso Not mblnMCRowTBodyEndApplied Then
                            mblnMCRowTBodyStartApplied = True
                            mblnMCRowTBodyEndApplied = True
                            AppendToBody("</tbody>")
                        End If

                        ' The table start is generated from the tag's own attributes, since
                        ' ParamList was emptied just before they were copied in.
                        AppendToBody(mobjGenerate.ItemPart(GetItemPartType(strTagname), ParamList))
                    End If
                Case TAGNAME_TCOL
                    ' Columns render only while the cursor is in an item part, either just opened
                    ' (EnumItemPart) or already holding written content (EnumItemPartChars).
                    If (mudtCurLoc = CursorLocation.EnumItemPart OrElse
                        (mudtCurLoc = CursorLocation.EnumItemPartChars AndAlso
                        Not mblnCommentFlag)) Then
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                        AppendToBody(mobjGenerate.ItemPart(GetItemPartType(strTagname), ParamList))
                    End If
                Case TAGNAME_TROW
                    ' A row moves the cursor into an item part and marks it as new-style. Its type
                    ' attribute is passed to SetMCTableColumnElement before anything else for the
                    ' row happens.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurLoc = CursorLocation.EnumItemPart
                        mudtCurrentItemPart = GetItemPartType(strTagname)

                        Dim strRowTypeAttribValue As String = mobjTagParser.AttributeValue("type")
                        mobjGenerate.SetMCTableColumnElement(strRowTypeAttribValue)


                        ' A footer row closes an open tbody once: setting both flags afterwards
                        ' means a second footer in the same table writes no further </tbody>. The
                        ' type is compared ignoring case.
                        If mblnMCRowTBodyStartApplied AndAlso Not mblnMCRowTBodyEndApplied AndAlso
                            strRowTypeAttribValue.Equals("footer", StringComparison.OrdinalIgnoreCase) Then
                            mblnMCRowTBodyStartApplied = True
                            mblnMCRowTBodyEndApplied = True
                            AppendToBody("</tbody>")
                        End If
                        ' With randomised options the row is not written here; an ItemPartData
                        ' record is queued in malMCOptionItemParts instead. Sequence comes from
                        ' SEQ when it is numeric, so SEQ="3" gives 3 while SEQ="b" gives 0, and
                        ' NewSequence starts at 0.
                        If mobjGenerate.RandomOptions() Then
                            Dim objMCOption As New ItemPartData
                            objMCOption.ParamList = New KeyValue
                            objMCOption.Contents = New StringBuilder
                            objMCOption.CorrectSolution = False
                            objMCOption.Solution = New StringBuilder
                            If Utility.IsStringNumeric(mobjTagParser.AttributeValue("SEQ"), Nothing) Then
                                objMCOption.Sequence = Convert.ToInt32(mobjTagParser.AttributeValue("SEQ"))
                            Else
                                objMCOption.Sequence = 0
                            End If
                            objMCOption.NewSequence = 0
                            ' A row is pinned (NoRandom) when it carries NORANDOM or its SEQ text
                            ' appears in the generator's RandomExceptions. Only unpinned rows add
                            ' their sequence to malAvailableSequences, so that list holds the
                            ' sequences of movable rows only.
                            objMCOption.NoRandom = mobjTagParser.AttributePresent("NORANDOM") OrElse (mobjGenerate.RandomExceptions IsNot Nothing AndAlso mobjGenerate.RandomExceptions.Contains(mobjTagParser.AttributeValue("SEQ")))
                            objMCOption.CurrentItemPart = mudtCurrentItemPart
                            If Not objMCOption.NoRandom Then
                                malAvailableSequences.Add(objMCOption.Sequence)
                            End If
                            ' Setting mblnInPossibleRandomOption stops later MCOPTION tags from
                            ' writing their start and stops SOLUTION and CSOLUTION from writing
                            ' theirs. The row's attributes then go into ParamList without clearing
                            ' it.
                            mblnInPossibleRandomOption = True
                            malMCOptionItemParts.Add(objMCOption)

                            For intCount As Integer = 1 To mobjTagParser.AttributeCount
                                ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                            Next
                        Else
                            ' Without randomisation the row's attributes go into a new
                            ' mobjMRowParamList and mobjMRow starts empty to collect the row's
                            ' content; nothing is written yet.
                            mobjMRowParamList = New KeyValue
                            mobjMRow = New StringBuilder

                            For intCount As Integer = 1 To mobjTagParser.AttributeCount
                                mobjMRowParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                            Next
                        End If
                    End If
                Case TAGNAME_MCOPTIONGROUP
                    ' An option group is rendered at once and does not move the cursor, so
                    ' MCOPTION tags inside it still find the cursor in EnumBody.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        AppendToBody(mobjGenerate.ItemPart(GetItemPartType(strTagname), ParamList))
                    End If
                Case TAGNAME_MCOPTION
                    ' Each option enters a new-style item part. With randomised options it is
                    ' queued exactly like a randomised TROW: SEQ gives Sequence (0 when not
                    ' numeric), and NORANDOM or a RandomExceptions match pins it.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurLoc = CursorLocation.EnumItemPart
                        mudtCurrentItemPart = GetItemPartType(strTagname)

                        If mobjGenerate.RandomOptions() Then
                            Dim objMCOption As New ItemPartData
                            objMCOption.ParamList = New KeyValue
                            objMCOption.Contents = New StringBuilder
                            objMCOption.CorrectSolution = False
                            objMCOption.Solution = New StringBuilder
                            If Utility.IsStringNumeric(mobjTagParser.AttributeValue("SEQ"), Nothing) Then
                                objMCOption.Sequence = Convert.ToInt32(mobjTagParser.AttributeValue("SEQ"))
                            Else
                                objMCOption.Sequence = 0
                            End If
                            objMCOption.NewSequence = 0
                            objMCOption.NoRandom = mobjTagParser.AttributePresent("NORANDOM") OrElse (mobjGenerate.RandomExceptions IsNot Nothing AndAlso mobjGenerate.RandomExceptions.Contains(mobjTagParser.AttributeValue("SEQ")))
                            objMCOption.CurrentItemPart = mudtCurrentItemPart
                            If Not objMCOption.NoRandom Then
                                malAvailableSequences.Add(objMCOption.Sequence)
                            End If
                            mblnInPossibleRandomOption = True
                            malMCOptionItemParts.Add(objMCOption)
                        End If

                        ' ParamList is rebuilt from this option's attributes whether or not the
                        ' option was queued.
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                        ' While mblnInPossibleRandomOption is set, the option's start markup is
                        ' not written here; its attributes still sit in ParamList.
                        If Not mblnInPossibleRandomOption Then
                            AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                        End If
                    End If
                Case TAGNAME_ESSAYPREFILL
                    If Not mblnCommentFlag AndAlso mobjGenerate.ItemVisitCount = 0 Then
                        Dim strEssayPrefillSrc As String = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)
                        If Not String.IsNullOrEmpty(strEssayPrefillSrc) AndAlso strEssayPrefillSrc.IndexOf("its://", StringComparison.Ordinal) <> -1 Then
                            strEssayPrefillSrc = strEssayPrefillSrc.Substring(6)
                        End If

                        ' Without a SRC nothing is loaded and EssayPrefill keeps its current
                        ' value.
                        If Not String.IsNullOrEmpty(strEssayPrefillSrc) Then
                            mobjGenerate.EssayPrefill = mobjStorage.GetString(strEssayPrefillSrc, mstrLanguage)
                        End If
                    End If
                Case TAGNAME_ESSAY, TAGNAME_ESSAYDOWNLOAD, TAGNAME_ESSAYBUTTON, TAGNAME_ESSAYWORDCOUNT, TAGNAME_ESSAYCHARCOUNT
                    ' All five essay-related tags open a new-style item part in the body and
                    ' rebuild ParamList from the tag's attributes before any type-specific
                    ' handling.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        Dim blnEssay As Boolean = False
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurLoc = CursorLocation.EnumItemPart

                        mudtCurrentItemPart = GetItemPartType(strTagname)

                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next

                        If strTagname.Equals(TAGNAME_ESSAY, StringComparison.OrdinalIgnoreCase) Then
                            blnEssay = True
                            ' The Entry parameter selects the entry type after lower-casing, so
                            ' "HTML" and "html" match alike; any value not listed falls back to
                            ' Text.
                            Select Case ParamList("Entry").ToLowerInvariant()
                                Case "html"
                                    meetEssayEntryType = Generate.EssayEntry.HTML
                                Case "file"
                                    meetEssayEntryType = Generate.EssayEntry.File
                                Case "ets_equation"
                                    meetEssayEntryType = Generate.EssayEntry.ETSEquation
                                Case "ets_graph"
                                    meetEssayEntryType = Generate.EssayEntry.ETSGraph
                                Case Else
                                    meetEssayEntryType = Generate.EssayEntry.Text
                            End Select
                            ' AdjustEssayParamList runs only for the ESSAY tag itself, after
                            ' meetEssayEntryType has been set for this tag.
                            AdjustEssayParamList()
                        Else
                            If strTagname.Equals(TAGNAME_ESSAYBUTTON, StringComparison.OrdinalIgnoreCase) Then
                                ' For the essay button only the Caption parameter is passed
                                ' through UpdateEssayTextParam.
                                UpdateEssayTextParam("Caption")
                            End If
                        End If

                        ' With mblnIgnoreEssayBlock set, cursor and parameter state still change
                        ' but no essay markup is written.
                        If Not mblnIgnoreEssayBlock Then
                            AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                        End If

                        ' The cursor goes straight back to the body except in two cases:
                        ' ESSAYDOWNLOAD, and an ESSAY whose entry type is the equation or graph
                        ' kind. Those stay in EnumItemPart; for the equation and graph essays,
                        ' PARAM tags that follow are written as raw HTML because the PARAM case
                        ' skips parameter collection for them.
                        If (Not blnEssay AndAlso Not strTagname.Equals(TAGNAME_ESSAYDOWNLOAD, StringComparison.OrdinalIgnoreCase)) OrElse
                           (blnEssay AndAlso Not (meetEssayEntryType = Generate.EssayEntry.ETSEquation OrElse
                                                  meetEssayEntryType = Generate.EssayEntry.ETSGraph)) Then
                            mudtCurLoc = CursorLocation.EnumBody
                        End If
                    End If
                Case TAGNAME_TEXT, TAGNAME_GROUPOPTION, TAGNAME_DIRECTION, TAGNAME_ILLUSTRATION, TAGNAME_INSERTSENTENCE, TAGNAME_PASSAGESELECT, TAGNAME_INPUTANSWER, TAGNAME_TDL, TAGNAME_TDS, TAGNAME_MATCHING, TAGNAME_STEM, TAGNAME_OPTIONINPUT, TAGNAME_ICOMMENT, TAGNAME_INSTRUCTION
                    ' Each of these simple item parts follows one path: mark the part as
                    ' new-style, enter the item part, rebuild ParamList from the attributes and
                    ' write the generated start at once.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False

                        mudtCurLoc = CursorLocation.EnumItemPart

                        mudtCurrentItemPart = GetItemPartType(strTagname)
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                        AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                    End If
                Case TAGNAME_POINTCLICK
                    ' Like TILE, a point-and-click part writes nothing yet: its content is
                    ' collected in a fresh msbPostProcessItemPart and its attributes are kept in
                    ' ParamList.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = False
                        mblnOldItemPartStartGenerated = False
                        mudtCurLoc = CursorLocation.EnumItemPart

                        mudtCurrentItemPart = GetItemPartType(strTagname)
                        msbPostProcessItemPart = New StringBuilder
                        ParamList.RemoveAll()
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                    End If
                Case TAGNAME_SOURCE, TAGNAME_TARGET, TAGNAME_ANSWER
                    If Not mblnCommentFlag Then
                        ' Inside an AUDIO or VIDEO element a SOURCE tag is an HTML5 media source
                        ' and is written unchanged; TARGET and ANSWER, and SOURCE elsewhere,
                        ' become item parts.
                        If mblnInHtml5MultimediaTag AndAlso strTagname.Equals(TAGNAME_SOURCE, StringComparison.OrdinalIgnoreCase) Then
                            AppendToBody(strHTML)
                        Else
                            Dim intItemPartType As Generate.ItemPartType = GetItemPartType(strTagname)
                            Dim objKeyValueList As New KeyValue
                            Dim strKey As String

                            ParamList.RemoveAll()
                            For intCount As Integer = 1 To mobjTagParser.AttributeCount
                                objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)

                                ' An OptionList value starting with "urid:" (any case) is replaced
                                ' by the stored string it names. The prefix is five characters, so
                                ' "urid:list7" looks up "list7" in the current language. Without
                                ' storage the raw value stays.
                                If mobjTagParser.AttributeName(intCount).Equals("OptionList", StringComparison.OrdinalIgnoreCase) Then
                                    strKey = mobjTagParser.AttributeValue(intCount)
                                    If Not String.IsNullOrEmpty(strKey) AndAlso strKey.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                                        strKey = strKey.Substring(5)
                                        If mobjStorage Is Nothing = False Then
                                            objKeyValueList(mobjTagParser.AttributeName(intCount)) = mobjStorage.GetString(strKey, mstrLanguage)
                                        End If
                                    End If
                                End If
                            Next

                            AppendToBody(mobjGenerate.ItemPart(intItemPartType, objKeyValueList))
                        End If
                    End If
                Case TAGNAME_CONDITIONAL
                    If Not mblnCommentFlag Then
                        ' Conditions are evaluated only when uncachable content is processed. In
                        ' cachable-only mode the tag is kept as raw HTML and mblnHasUncachables
                        ' records that the page still holds such content.
                        If Not mblnIgnoreUncachables Then

                            ' The location before the block is kept in mudtPreConditionalCurLoc. A
                            ' true condition switches to EnumConditionalTrue and clears the
                            ' comment flag; a false one, or a missing navigator, switches to
                            ' EnumConditionalFalse and opens a comment block owned by CONDITIONAL,
                            ' suppressing the tags that follow.
                            If Not mobjNavigator Is Nothing AndAlso mobjNavigator.ProcessConditional(mobjTagParser.AttributeValue("Condition"), mobjGenerate.ResultItemElement) Then
                                mudtPreConditionalCurLoc = mudtCurLoc
                                mudtCurLoc = CursorLocation.EnumConditionalTrue
                                mblnCommentFlag = False
                            Else
                                mudtPreConditionalCurLoc = mudtCurLoc
                                mudtCurLoc = CursorLocation.EnumConditionalFalse
                                mblnCommentFlag = True
                                mstrCommentTag = TAGNAME_CONDITIONAL
                            End If
                        Else
                            AppendToBody(strHTML)
                            mblnHasUncachables = True
                        End If
                    End If
                Case TAGNAME_ITEMPART
                    ' An old-style item part sets mblnIsOldItemPart and leaves its start
                    ' ungenerated; content tags such as A, U2, SIGN and IMG call
                    ' GenerateOldItemPartStart before they write. Without a Type attribute the
                    ' previous mudtCurrentItemPart is kept.
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = True
                        mblnOldItemPartStartGenerated = False

                        mudtCurLoc = CursorLocation.EnumItemPart
                        Dim strType As String = mobjTagParser.AttributeValue("Type")
                        If Not String.IsNullOrEmpty(strType) Then
                            mudtCurrentItemPart = GetItemPartType(strType)
                        End If


                        ' Attributes are added to ParamList without clearing it, so they join
                        ' whatever earlier tags left there.
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                    End If
                Case TAGNAME_PARAM
                    ' Inside an item part, outside comment blocks and outside equation or graph
                    ' essays, a PARAM adds its name and value to ParamList. Inside a comment block
                    ' it is dropped; anywhere else its original HTML is written out.
                    If (mudtCurLoc = CursorLocation.EnumItemPart OrElse mudtCurLoc = CursorLocation.EnumItemPartChars) AndAlso Not mblnCommentFlag AndAlso
                        (mudtCurrentItemPart <> Generate.ItemPartType.EnumEssay OrElse
                        Not (meetEssayEntryType = Generate.EssayEntry.ETSEquation OrElse meetEssayEntryType = Generate.EssayEntry.ETSGraph)) Then
                        Dim strParamName As String = mobjTagParser.AttributeValue(ATTRIBUTE_NAME)
                        Dim strParamValue As String = mobjTagParser.AttributeValue(ATTRIBUTE_VALUE)

                        ParamList(strParamName) = strParamValue
                    ElseIf mblnCommentFlag Then
                    Else
                        AppendToBody(strHTML)
                    End If
                Case TAGNAME_LISTITEMS
                    ' In full mode the list is rendered now from ParamList, which is not cleared
                    ' first. In cachable-only mode SetHasItemList tells the generator the page has
                    ' an item list and the raw tag stays in the page.
                    If Not mblnIgnoreUncachables Then
                        If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                            For intCount As Integer = 1 To mobjTagParser.AttributeCount
                                ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                            Next
                            AppendToBody(mobjGenerate.ItemPart(Generate.ItemPartType.EnumListItems, ParamList))
                        End If
                    Else
                        mobjGenerate.SetHasItemList()
                        AppendToBody(strHTML)
                        mblnHasUncachables = True
                    End If
                Case TAGNAME_MARKER
                    If Not mblnCommentFlag Then
                        ' Markers pass only their ID to the generator, and the returned markup is
                        ' written in place.
                        AppendToBody(mobjGenerate.Marker(mobjTagParser.AttributeValue("ID")))
                    End If
                Case TAGNAME_SHOWMARKER
                    If Not mblnCommentFlag Then
                        AppendToBody(mobjGenerate.ShowMarker(mobjTagParser.AttributeValue("ID")))
                    End If
                Case TAGNAME_MEDIAGALLERY
                    If Not mblnCommentFlag Then
                        Dim strGallery As String
                        Dim strMediaPath As String = "{}"
                        Dim strSrc As String

                        strSrc = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)
                        If strSrc.IndexOf("its://", StringComparison.Ordinal) <> -1 Then
                            strMediaPath = mobjStorage.GetString(strSrc.Substring(6), mstrLanguage)
                            strMediaPath = Utility.InternalParseITSProtocol(strMediaPath, mstrLanguage, mobjStorage.ProgramID, mobjNavigator.FormID, mobjStorage, mblnHasSecuredLinks, mobjStorage.Version.ToString(), cachingKey)
                            Utility.ParseConditionalHtmlPresentationTags(strMediaPath, Me.UIStyle, mobjGenerate.TestOptions, Me.UserAgent, Me.ForPDF, QueryOptions, mobjGenerate.TestOverrides, mobjGenerate.DeliveryModes, mobjGenerate.ConfiguredTools, mobjNavigator)
                        End If
                        ' The gallery's STYLE attribute is looked up under the TAGNAME_STYLE
                        ' constant used as an attribute name.
                        strGallery = mobjGenerate.InsertMediaGallery(mobjTagParser.AttributeValue("ID"),
                                                                     mobjTagParser.AttributeValue(TAGNAME_STYLE),
                                                                     strMediaPath,
                                                                     mstrLanguage)


                        AppendToBody(strGallery)
                    End If
                Case TAGNAME_MEDIAPLAYER
                    If Not mblnCommentFlag Then
                        ' Media player attributes are added to ParamList without clearing it and
                        ' handed whole to InsertMediaPlayer.
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            ParamList(mobjTagParser.AttributeName(intCount)) = mobjTagParser.AttributeValue(intCount)
                        Next
                        AppendToBody(mobjGenerate.InsertMediaPlayer(ParamList))
                    End If
                Case TAGNAME_AUDIO, TAGNAME_VIDEO
                    If Not mblnCommentFlag Then
                        ' The audio or video tag is written unchanged. mblnInHtml5MultimediaTag
                        ' makes nested SOURCE tags pass through as HTML, and
                        ' mblnHasHtml5MultimediaTag records for the page that HTML5 media is
                        ' present.
                        AppendToBody(strHTML)
                        mblnInHtml5MultimediaTag = True
                        mblnHasHtml5MultimediaTag = True
                    End If
                Case TAGNAME_MEDIAPROGRESS
                    If Not mblnCommentFlag Then
                        ' ID, HEIGHT and WIDTH are passed as text; the generator builds the
                        ' progress markup.
                        AppendToBody(mobjGenerate.InsertMediaProgress(mobjTagParser.AttributeValue("ID"),
                                                                      mobjTagParser.AttributeValue("HEIGHT"),
                                                                      mobjTagParser.AttributeValue("WIDTH")))
                    End If
                Case TAGNAME_ICON
                    If Not mblnCommentFlag Then
                        AppendToBody(mobjGenerate.InsertIcon(mobjTagParser.AttributeValue("TYPE")))
                    End If
                Case TAGNAME_GLOSSARY
                    If Not mblnCommentFlag Then
                        AppendToBody(mobjGenerate.InsertGlossaryDef(mobjTagParser.AttributeValue("DEFINITION")))
                    End If
                Case TAGNAME_TIP
                    If Not mblnCommentFlag Then
                        Dim strTipContents As String = String.Empty
                        Dim strTipPath As String = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)

                        If Not String.IsNullOrEmpty(strTipPath) AndAlso strTipPath.IndexOf("its://", StringComparison.Ordinal) <> -1 Then
                            strTipContents = mobjStorage.GetString(strTipPath.Substring(6), mstrLanguage)
                        Else
                            strTipContents = Utility.DecodeURIComponent(mobjTagParser.AttributeValue(ATTRIBUTE_VALUE))
                        End If

                        If Not String.IsNullOrEmpty(strTipContents) Then
                            ' The tip text goes through ParseTags (second argument False) before
                            ' insertion, so tags inside it are handled too. If the cursor sits at
                            ' a freshly opened item part, the part's start is generated first and
                            ' the location becomes EnumItemPartChars.
                            strTipContents = ParseTags(strTipContents, False)

                            If mudtCurLoc = CursorLocation.EnumItemPart Then
                                GenerateOldItemPartStart()
                                mudtCurLoc = CursorLocation.EnumItemPartChars
                            End If

                            ' The counter gives every tip a unique element id. The third tip
                            ' on a page is VELTADORTip3, and the hover handler passes that same id
                            ' to TagToTip.
                            mintTooltipCount += 1
                            AppendToBody("<span style=""display:none;"" id=""VELTADORTip")
                            AppendToBody(mintTooltipCount.ToString())
                            AppendToBody(""">")
                            AppendToBody("<span class=""ITSTipContent"">")
                            AppendToBody(strTipContents)
                            AppendToBody("</span>")
                            AppendToBody("</span>")
                            ' Hover handling does nothing until veltador.veltadorLoadComplete is true
                            ' and no navigation is in progress. The anchor opened here is left
                            ' open for the tag's content.
                            AppendToBody("<a href=""#"" class=""ITSTipLink"" onclick=""return false;"" " &
                                         "onmouseover=""if(veltador.veltadorLoadComplete && !veltador.isNavigating) TagToTip('VELTADORTip")
                            AppendToBody(mintTooltipCount.ToString())
                            AppendToBody("'")
                            ' GetTooltipOptions is appended straight after the quoted id inside
                            ' the TagToTip call, so any extra arguments it returns have to bring
                            ' their own leading comma.
                            AppendToBody(mobjGenerate.GetTooltipOptions())
                            AppendToBody("); else return false;"" " &
                                         "onmouseout=""if(veltador.veltadorLoadComplete && !veltador.isNavigating) UnTip(); else return false;"">")
                        End If
                    End If
                Case TAGNAME_STRINGRESOURCE
                    If Not mblnCommentFlag Then
                        Dim strTempFilename As String = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)
                        If strTempFilename.IndexOf("its://", StringComparison.Ordinal) <> -1 Then

                            ' At a freshly opened item part the part's start is generated before
                            ' the resource text, and afterwards the location becomes
                            ' EnumItemPartChars so later content knows text has been written.
                            If mudtCurLoc = CursorLocation.EnumItemPart Then
                                GenerateOldItemPartStart()
                            End If

                            Dim strItemStem As String = String.Empty

                            strItemStem = ParseTags(mobjStorage.GetString(strTempFilename.Substring(6), mstrLanguage), True)
                            Utility.ParseConditionalHtmlPresentationTags(strItemStem, Me.UIStyle, mobjGenerate.TestOptions, Me.UserAgent, Me.ForPDF, QueryOptions, mobjGenerate.TestOverrides, mobjGenerate.DeliveryModes, mobjGenerate.ConfiguredTools, mobjNavigator)
                            AppendToBody(strItemStem)

                            If mudtCurLoc = CursorLocation.EnumItemPart Then
                                mudtCurLoc = CursorLocation.EnumItemPartChars
                            End If
                        End If
                    End If
                Case TAGNAME_TTS
                    ' Text-to-speech sources are registered with the generator even inside comment
                    ' blocks; the tag writes nothing itself.
                    Dim strTempFilename As String = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)
                    If Not String.IsNullOrEmpty(strTempFilename) Then
                        mobjGenerate.AddTextToSpeechTagString(strTempFilename)
                    End If
                Case TAGNAME_HEAD
                    ' HEAD only moves the cursor; the tag is not written.
                    mudtCurLoc = CursorLocation.EnumHead
                Case "A"
                    If Not mblnCommentFlag Then
                        GenerateOldItemPartStart()
                        If Not mblnInRationaleTag Then
                            AppendToBody(strHTML.Replace("its://", String.Format("{0}?cmd=display&data={1}&language={2}&urid=", "veltador.aspx", QueryStringData, mstrLanguage)))
                        Else
                            ' Inside a rationale, when the result document has an EXURL attribute,
                            ' the anchor is rebuilt to go through that external address and
                            ' mblnInRationaleAnchorTag is set. Without EXURL the anchor is
                            ' rewritten as outside a rationale.
                            Dim strExternalUrl As String = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "EXURL", "")
                            If String.IsNullOrEmpty(strExternalUrl) Then
                                AppendToBody(strHTML.Replace("its://", String.Format("{0}?cmd=display&data={1}&language={2}&urid=", "veltador.aspx", QueryStringData, mstrLanguage)))
                            Else
                                mblnInRationaleAnchorTag = True
                                Dim strHref As String = mobjTagParser.AttributeValue("href").Replace("its://", "veltador.aspx?cmd=display&data=" & QueryStringData & "&language=" & mstrLanguage & "&urid=")
                                Dim strUrlFormat As String = "{0}?pid={1}&rid={2}&item={3}&url="
                                ' The separator depends on the external address: one already
                                ' containing "?" gets "&pid=", otherwise "?pid=", so pid, rid and
                                ' item always form a valid query ahead of the trailing url=
                                ' parameter.
                                If strExternalUrl.Contains("?") Then
                                    strUrlFormat = "{0}&pid={1}&rid={2}&item={3}&url="
                                End If
                                Dim strUrl As String = String.Format(strUrlFormat, strExternalUrl, mobjNavigator.ProgramID, mobjNavigator.ResultID, mobjGenerate.ItemName)
                                Dim strLinkTarget As String = "_blank"
                                ' The link target is _blank except when IsiOSDevice reports true
                                ' for the user agent; then no target is used, both for Linkify and
                                ' for the anchor written below.
                                If Utility.IsiOSDevice(UserAgent) Then
                                    strLinkTarget = String.Empty
                                End If
                                ' The rationale text buffered since the RATIONALE tag is linkified
                                ' with the target and the external URL and written before the
                                ' anchor, and msbRationale then starts empty.
                                AppendToBody(LinkExtension.Linkify(msbRationale.ToString(), strLinkTarget, strUrl))
                                ' The rewritten href is JavaScript-URI-encoded into the url=
                                ' value, and the whole address is HTML-attribute-encoded so its
                                ' quotes and ampersands are escaped inside the attribute.
                                strUrl &= PublicUtility.JavascriptEncodeURI(strHref)
                                AppendToBody("<a href=""")
                                AppendToBody(HttpUtility.HtmlAttributeEncode(strUrl))
                                If Not Utility.IsiOSDevice(UserAgent) Then
                                    AppendToBody(""" target=""_blank")
                                End If
                                AppendToBody(""">")
                                msbRationale = New StringBuilder
                            End If
                        End If
                    End If
                Case TAGNAME_U2
                    If Not mblnCommentFlag Then
                        GenerateOldItemPartStart()
                        ' Only the opening span is written by this tag.
                        AppendToBody("<span class=""ITSU2Span"">")
                    End If
                Case TAGNAME_SIGN
                    If Not mblnCommentFlag Then
                        GenerateOldItemPartStart()
                        ' SIGN renders from ParamList as it stands at this point; its own
                        ' attributes are not added.
                        AppendToBody(mobjGenerate.ItemPart(Generate.ItemPartType.EnumSign, ParamList))
                    End If
                Case TAGNAME_LATEX
                    If Not mblnCommentFlag Then
                        ' LaTeX content is opened with the inline delimiter \( ; mblnInLatexTags
                        ' marks that following text is inside it, and mblnHasLaTeX records that
                        ' the page contains LaTeX.
                        mblnInLatexTags = True
                        mblnHasLaTeX = True
                        AppendToBody("\(")
                    End If
                Case TAGNAME_MATH
                    If Not mblnCommentFlag Then
                        ' MathML tags are written unchanged; the two flags mark that the cursor is
                        ' inside MathML and that the page contains it.
                        mblnInMathMLTags = True
                        mblnHasMathML = True
                        AppendToBody(strHTML)
                    End If
                Case TAGNAME_IMGBAR
                    If Not mblnCommentFlag Then
                        ' In cachable-only mode the tag stays raw. Otherwise every styling
                        ' attribute is read as text and handed to GetImgBar unchanged.
                        If mblnIgnoreUncachables Then
                            AppendToBody(strHTML)
                            mblnHasUncachables = True
                        Else
                            Dim strHeight As String = mobjTagParser.AttributeValue("Height")
                            Dim strWidth As String = mobjTagParser.AttributeValue("Width")
                            Dim strLabel As String = mobjTagParser.AttributeValue("Label")
                            Dim strColor As String = mobjTagParser.AttributeValue("Color")
                            Dim strBorder As String = mobjTagParser.AttributeValue("Border")
                            Dim strFontName As String = mobjTagParser.AttributeValue("FontName")
                            Dim strFontSize As String = mobjTagParser.AttributeValue("FontSize")
                            Dim strTextColor As String = mobjTagParser.AttributeValue("TextColor")
                            Dim strBorderColor As String = mobjTagParser.AttributeValue("BorderColor")
                            Dim strLabelVAlign As String = mobjTagParser.AttributeValue("LabelVAlign")
                            Dim strLabelHAlign As String = mobjTagParser.AttributeValue("LabelHAlign")
                            Dim strLabelFormat As String = mobjTagParser.AttributeValue("LabelFormat")
                            AppendToBody(GetImgBar(strHeight, strWidth, strLabel, strColor, strBorder, strFontName, strFontSize, strTextColor, strBorderColor, strLabelVAlign, strLabelHAlign, strLabelFormat))
                        End If
                    End If
                Case TAGNAME_IMG
                    If Not mblnCommentFlag Then
                        Dim strHeight As String = ""
                        Dim strWidth As String = ""
                        Dim intHeight As Integer = 0
                        Dim intWidth As Integer = 0
                        Dim shtMediaType As Short = 0
                        Dim intMediaSize As Integer = 0
                        Dim blnSizeApplied As Boolean = False
                        Dim strURID As String = String.Empty
                        Dim sbImage As New StringBuilder
                        Dim strAlt As String = String.Empty
                        Dim blnAllowUnsecuredCaching As Boolean

                        ' Any pending old-style item part start is generated before the image.
                        ' sbImage assembles the whole tag so that it can be discarded in favour of
                        ' an image bar when scrambling applies.
                        GenerateOldItemPartStart()
                        sbImage.Append("<IMG")
                        With mobjTagParser
                            ' When ALT is present and TestOptions masked with the first constant
                            ' equals the second, the alt text is written as both alt and title.
                            ' The loop below skips the ALT attribute under the same test, so it is
                            ' not written twice.
                            If .AttributePresent("ALT") AndAlso (mobjGenerate.TestOptions And 72057594038452256L) = 524288L Then
                                strAlt = .AttributeValue("ALT")
                                If Not String.IsNullOrEmpty(strAlt) Then
                                    sbImage.Append(" alt=""")
                                    sbImage.Append(strAlt)
                                    sbImage.Append(""" title=""")
                                    sbImage.Append(strAlt)
                                    sbImage.Append("""")
                                End If
                            End If

                            For intCount As Integer = 1 To .AttributeCount
                                If .AttributeValue(intCount).StartsWith("its://", StringComparison.Ordinal) AndAlso Not IgnoreITSProtocolParsing Then
                                    Dim strMediaName As String = Nothing
                                    Dim strMediaPath As String = Nothing
                                    strURID = .AttributeValue(intCount).Substring(6).Replace("\"c, "/"c)
                                    Dim strMediaExtra As String = ""
                                    VELTADORUtility.SplitURID(strURID, strMediaPath, strMediaName, strMediaExtra)
                                    Dim strSize As String = String.Empty
                                    Dim dblSizeFactor As Double = 0
                                    ' SIZE is a percentage used only when neither HEIGHT nor WIDTH
                                    ' is given: SIZE="50" gives a factor of 0.5. A non-numeric
                                    ' SIZE leaves the factor at 0, meaning no zoom.
                                    If .AttributePresent("SIZE") AndAlso Not .AttributePresent("HEIGHT") AndAlso Not .AttributePresent("WIDTH") Then
                                        strSize = .AttributeValue("SIZE")
                                        If Utility.IsStringNumeric(strSize, Nothing) Then
                                            dblSizeFactor = Convert.ToDouble(strSize) / 100
                                        End If
                                    End If
                                    If .AttributePresent("HEIGHT") OrElse .AttributePresent("WIDTH") Then
                                        strWidth = .AttributeValue("WIDTH")
                                        strHeight = .AttributeValue("HEIGHT")
                                        mobjStorage.GetMediaAttribute(strURID, mstrLanguage, blnAllowUnsecuredCaching)
                                    ElseIf intHeight = 0 AndAlso intWidth = 0 Then
                                        mobjStorage.GetMediaAttribute(strURID, mstrLanguage, intHeight, intWidth, shtMediaType, intMediaSize, blnAllowUnsecuredCaching)
                                        strWidth = intWidth.ToString()
                                        strHeight = intHeight.ToString()
                                    End If
                                    sbImage.Append(" ")
                                    sbImage.Append(.AttributeName(intCount))
                                    sbImage.Append("=""")
                                    If Not mobjGenerate.UseSprite Then
                                        Dim strMediaUrl As String = String.Empty
                                        ' The media URL carries the program ID plus &AUC=1 when
                                        ' caching is unsecure or this media allows unsecured
                                        ' caching, otherwise the session's QueryStringData.
                                        If menumCachingSecurityLevel = IStorage.EnumCachingSecurity.Unsecure OrElse blnAllowUnsecuredCaching Then
                                            strMediaUrl = mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() & "&AUC=1", strMediaPath, mobjNavigator.FormID, mobjNavigator.ContainerVersion, cachingKey)
                                        Else
                                            strMediaUrl = mobjStorage.GetMediaUrl(mstrLanguage, QueryStringData, strMediaPath, mobjNavigator.FormID, mobjNavigator.ContainerVersion, cachingKey)
                                        End If
                                        sbImage.Append(strMediaUrl)
                                        ' The media name is appended URL-encoded, or
                                        ' HTML-attribute-encoded when the URL starts with "file".
                                        ' At High caching security without an allowance a
                                        ' %securedlink name% placeholder is written instead, and
                                        ' mblnHasSecuredLinks records that the page contains one.
                                        If menumCachingSecurityLevel <> IStorage.EnumCachingSecurity.High OrElse blnAllowUnsecuredCaching Then
                                            If Not strMediaUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                                                sbImage.Append(HttpUtility.UrlEncode(strMediaName))
                                            Else
                                                sbImage.Append(HttpUtility.HtmlAttributeEncode(strMediaName))
                                            End If
                                        Else
                                            sbImage.Append("%securedlink ")
                                            sbImage.Append(strMediaName)
                                            sbImage.Append("%")
                                            mblnHasSecuredLinks = True
                                        End If
                                        If .AttributePresent("CLASS") Then
                                            sbImage.Append(""" CLASS=""")
                                            sbImage.Append(.AttributeValue("CLASS"))
                                        End If
                                    Else
                                        ' In sprite mode src points to a transparent image and the
                                        ' picture is chosen by a class "s-" plus the media name
                                        ' with dots and spaces turned into underscores, after any
                                        ' class from the tag: "my pic.png" gives s-my_pic_png.
                                        sbImage.Append("VELTADOR/img_trans.gif")
                                        sbImage.Append(""" CLASS=""")
                                        If .AttributePresent("CLASS") Then
                                            sbImage.Append(.AttributeValue("CLASS"))
                                            sbImage.Append(" ")
                                        End If
                                        sbImage.Append("s-")
                                        sbImage.Append(strMediaName.Replace(".", "_").Replace(" ", "_"))
                                    End If
                                    ' Size attributes are added once per tag, and only when the
                                    ' dimensions came from storage as nonzero numbers.
                                    If Not blnSizeApplied Then
                                        If intHeight <> 0 OrElse intWidth <> 0 Then
                                            ' Without a SIZE factor the stored pixel size is
                                            ' written as it is.
                                            If dblSizeFactor = 0 Then
                                                sbImage.Append(""" HEIGHT=""")
                                                sbImage.Append(intHeight.ToString())
                                                sbImage.Append("px"" WIDTH=""")
                                                sbImage.Append(intWidth.ToString())
                                                sbImage.Append("px")
                                            Else
                                                ' With a factor the image is shown shrunk, rounding
                                                ' halves away from zero: a 301x200 image at
                                                ' SIZE="50" becomes 151x100.
                                                Dim intSmallHeight As Integer = Convert.ToInt32(Math.Round(Convert.ToDouble(intHeight) * dblSizeFactor, 0, MidpointRounding.AwayFromZero))
                                                Dim intSmallWidth As Integer = Convert.ToInt32(Math.Round(Convert.ToDouble(intWidth) * dblSizeFactor, 0, MidpointRounding.AwayFromZero))
                                                ' The first zoomable image starts the
                                                ' vVELTADORImgSizeData script array. Each such image
                                                ' adds an entry at index ZoomImageCount with its
                                                ' full and small sizes, and its ONCLICK passes that
                                                ' same index to VELTADORChangeImageSize; the counter
                                                ' then advances for the next image.
                                                If ZoomImageJavascriptArray.Length = 0 Then
                                                    ZoomImageJavascriptArray.Append("var vVELTADORImgSizeData = new Array();")
                                                    ZoomImageJavascriptArray.Append(vbCrLf)
                                                End If
                                                ZoomImageJavascriptArray.Append("vVELTADORImgSizeData[")
                                                ZoomImageJavascriptArray.Append(ZoomImageCount)
                                                ZoomImageJavascriptArray.Append("] = {isSmall:true, height:'")
                                                ZoomImageJavascriptArray.Append(intHeight)
                                                ZoomImageJavascriptArray.Append("px', width:'")
                                                ZoomImageJavascriptArray.Append(intWidth)
                                                ZoomImageJavascriptArray.Append("px', smallHeight:'")
                                                ZoomImageJavascriptArray.Append(intSmallHeight)
                                                ZoomImageJavascriptArray.Append("px', smallWidth:'")
                                                ZoomImageJavascriptArray.Append(intSmallWidth)
                                                ZoomImageJavascriptArray.Append("px'};")
                                                ZoomImageJavascriptArray.Append(vbCrLf)
                                                sbImage.Append(""" HEIGHT=""")
                                                sbImage.Append(intSmallHeight.ToString())
                                                sbImage.Append("px"" WIDTH=""")
                                                sbImage.Append(intSmallWidth.ToString())
                                                sbImage.Append("px"" ONCLICK=""veltador.VELTADORChangeImageSize(window, this, ")
                                                sbImage.Append(ZoomImageCount.ToString())
                                                sbImage.Append(")")
                                                ZoomImageCount += 1
                                            End If
                                            blnSizeApplied = True
                                        End If
                                    End If
                                    sbImage.Append("""")
                                ElseIf Not .AttributeName(intCount).Equals("CLASS", StringComparison.OrdinalIgnoreCase) Then
                                    If Not .AttributeName(intCount).Equals("ALT", StringComparison.OrdinalIgnoreCase) OrElse (mobjGenerate.TestOptions And 72057594038452256L) <> 524288L Then
                                        If Not blnSizeApplied AndAlso
                                            (.AttributeName(intCount).Equals("HEIGHT", StringComparison.OrdinalIgnoreCase) OrElse .AttributeName(intCount).Equals("WIDTH", StringComparison.OrdinalIgnoreCase)) Then
                                            sbImage.Append(" ")
                                            sbImage.Append(.AttributeName(intCount))
                                            sbImage.Append("=""")
                                            sbImage.Append(.AttributeValue(intCount))
                                            sbImage.Append("""")
                                        Else
                                            sbImage.Append(" ")
                                            sbImage.Append(.AttributeName(intCount))
                                            sbImage.Append("=""")
                                            sbImage.Append(.AttributeValue(intCount))
                                            sbImage.Append("""")
                                        End If
                                    End If
                                End If
                            Next

                            ' Outside sprite mode each image gets an onerror handler keyed by its
                            ' URID and mintImageCount unless the tag brought its own onerror. The
                            ' counter rises for every non-sprite image so the indexes stay
                            ' distinct.
                            If Not mobjGenerate.UseSprite Then
                                If String.IsNullOrEmpty(.AttributeValue("onerror")) Then
                                    sbImage.Append(Utility.GetImageOnErrorAttribute(strURID, mintImageCount))
                                End If
                                mintImageCount += 1
                            End If
                        End With
                        sbImage.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"">")
                        ' Scrambling applies when only-cachables mode is off, no DONOTSCRAMBLE tag
                        ' has been seen and the generator's Scramble is on. Then the assembled tag
                        ' is discarded and an image bar built from the same height and width
                        ' strings is written instead.
                        If Not mblnOnlyProcessCachables AndAlso Not mblnDoNotScramble AndAlso mobjGenerate.Scramble Then
                            AppendToBody(GetImgBar(strHeight, strWidth, "", "White", "2", "Arial", "8", "Black", "Black", "middle", "center", "horizontal"))
                        Else
                            AppendToBody(sbImage.ToString())
                        End If
                    End If
                Case TAGNAME_IMGSCRIPT
                    If Not mblnCommentFlag Then
                        Dim sbAttributes As New StringBuilder
                        Dim strScriptName As String = String.Empty
                        Dim strScriptSrc As String = Nothing
                        Dim strScriptLanguage As String = Nothing
                        With mobjTagParser
                            For intCount As Integer = 1 To .AttributeCount
                                Select Case .AttributeName(intCount).ToUpperInvariant()
                                    Case ATTRIBUTE_SRC
                                        strScriptName = .AttributeValue(intCount).Replace("its://", "")
                                        If Not IgnoreITSProtocolParsing Then
                                            strScriptSrc = Utility.EncodeHtmlAttribute(.AttributeValue(intCount).Replace("its://", "veltador.aspx?cmd=imgscript&rnd=" & Guid.NewGuid().ToString() & "&data=" & QueryStringData & "&language=" & mstrLanguage & "&urid=").Replace("\"c, "/"c))
                                        Else
                                            strScriptSrc = Utility.EncodeHtmlAttribute(.AttributeValue(intCount))
                                        End If
                                    Case ATTRIBUTE_LANGUAGE
                                        ' LANGUAGE is not copied as an attribute; its value is
                                        ' appended to the src as scriptlanguage, and all other
                                        ' attributes are copied as written.
                                        strScriptLanguage = .AttributeValue(intCount)
                                    Case Else
                                        sbAttributes.Append(" ")
                                        sbAttributes.Append(.AttributeHTML(intCount))
                                End Select
                            Next
                        End With
                        AppendToBody("<img " & sbAttributes.ToString() & " src=" & strScriptSrc & "&scriptlanguage=" & strScriptLanguage & Utility.GetImageOnErrorAttribute("ImageScript-" & strScriptName, mintImageCount) & " draggable=""false"" ondragstart=""return false;"" unselectable=""on"">")
                        ' The shared image counter advances here as well, so onerror indexes stay
                        ' distinct across IMG, IMGSCRIPT and CPIC tags.
                        mintImageCount += 1
                    End If
                Case TAGNAME_CPIC
                    ' SRC is dropped; HEIGHT and WIDTH are kept as attributes and repeated as
                    ' width and height query values of a cpic request with a new GUID. Otherwise
                    ' the raw tag HTML is written.
                    If Not mblnIgnoreUncachables AndAlso Not mblnCommentFlag Then
                        Dim sbAttributes As New StringBuilder
                        Dim strWidth As String = ""
                        Dim strHeight As String = ""
                        With mobjTagParser
                            For intCount As Integer = 1 To .AttributeCount
                                Select Case .AttributeName(intCount).ToUpperInvariant()
                                    Case ATTRIBUTE_SRC
                                    Case "HEIGHT"
                                        strHeight = .AttributeValue(intCount)
                                        sbAttributes.Append(" ")
                                        sbAttributes.Append(.AttributeHTML(intCount))
                                    Case "WIDTH"
                                        strWidth = .AttributeValue(intCount)
                                        sbAttributes.Append(" ")
                                        sbAttributes.Append(.AttributeHTML(intCount))
                                    Case Else
                                        sbAttributes.Append(" ")
                                        sbAttributes.Append(.AttributeHTML(intCount))
                                End Select
                            Next
                        End With
                        AppendToBody("<img" & sbAttributes.ToString() & " src=veltador.aspx?cmd=cpic&rnd=" & Guid.NewGuid().ToString() & "&data=" & QueryStringData & "&width=" & strWidth & "&height=" & strHeight & Utility.GetImageOnErrorAttribute("cpic", mintImageCount) & " draggable=""false"" ondragstart=""return false;"" unselectable=""on"">")
                        mintImageCount += 1
                    Else
                        AppendToBody(strHTML)
                    End If
                Case TAGNAME_FRAME, TAGNAME_IFRAME
                    If Not mblnCommentFlag Then
                        If Not IgnoreITSProtocolParsing Then
                            AppendToBody(strHTML.Replace("its://", "veltador.aspx?cmd=display&data=" & QueryStringData & "&language=" & mstrLanguage & "&urid="))
                        Else
                            AppendToBody(strHTML)
                        End If
                    End If
                Case TAGNAME_SCRIPT, TAGNAME_LINK
                    ' SCRIPT and LINK are rebuilt attribute by attribute through AppendToItem with
                    ' the current location, so their output follows mudtCurLoc, whether head or
                    ' body.
                    AppendToItem("<", mudtCurLoc)
                    AppendToItem(strTagname, mudtCurLoc)
                    Dim blnHasITSProtocol As Boolean = False
                    With mobjTagParser
                        For intCount As Integer = 1 To .AttributeCount
                            Dim blnAllowUnsecuredCaching As Boolean = False
                            Dim strUrl As String = String.Empty
                            Dim strURID As String = String.Empty
                            AppendToItem(" ", mudtCurLoc)
                            AppendToItem(.AttributeName(intCount), mudtCurLoc)
                            AppendToItem("=""", mudtCurLoc)
                            If .AttributeValue(intCount).StartsWith("its://", StringComparison.Ordinal) AndAlso Not IgnoreITSProtocolParsing Then
                                blnHasITSProtocol = True
                                strURID = .AttributeValue(intCount).Substring(6).Replace("\"c, "/"c)
                                mobjStorage.GetStringAttribute(strURID, mstrLanguage, blnAllowUnsecuredCaching)
                                Dim strCacheKeys As String = Utility.GetConditionalHtmlCacheKeys(mobjNavigator.TestOptions, UIStyle, UserAgent, QueryOptions, mobjNavigator.TestOverrides, mobjNavigator.DeliveryModes, mobjNavigator.ConfiguredTools)
                                If menumCachingSecurityLevel = IStorage.EnumCachingSecurity.Unsecure OrElse blnAllowUnsecuredCaching Then
                                    strUrl = "itdmedia.aspx?data=" & mobjStorage.ProgramID.ToString() &
                                             "&cv=" & VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "Version", "") &
                                             "&programid=" & mobjStorage.ProgramID.ToString() &
                                             "&language=" & mstrLanguage &
                                             "&ck=" & HttpUtility.UrlEncode(strCacheKeys) &
                                             "&AUC=1&urid=" & strURID
                                Else
                                    strUrl = "itdmedia.aspx?data=" & QueryStringData &
                                             "&cv=" & VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "Version", "") &
                                             "&programid=" & mobjStorage.ProgramID.ToString() &
                                             "&language=" & mstrLanguage &
                                             "&ck=" & HttpUtility.UrlEncode(strCacheKeys) &
                                             "&urid=" & strURID
                                End If
                                AppendToItem(strUrl, mudtCurLoc)
                            Else
                                AppendToItem(.AttributeValue(intCount), mudtCurLoc)
                            End If
                            AppendToItem("""", mudtCurLoc)
                        Next
                        AppendToItem(">", mudtCurLoc)
                        mblnInNonScrambleTag = strTagname.Equals(TAGNAME_SCRIPT, StringComparison.OrdinalIgnoreCase) AndAlso Not blnHasITSProtocol
                    End With
                Case TAGNAME_STYLE
                    If Not mblnCommentFlag Then
                        If strHTML.IndexOf("its://", StringComparison.Ordinal) = -1 Then
                            mblnInNonScrambleTag = True
                        End If
                        If Not IgnoreITSProtocolParsing Then
                            AppendToItem(strHTML.Replace("its://", "veltador.aspx?cmd=string&data=" & QueryStringData & "&language=" & mstrLanguage & "&urid="), mudtCurLoc)
                        Else
                            AppendToItem(strHTML, mudtCurLoc)
                        End If
                    End If
                Case TAGNAME_COMMENT_B, TAGNAME_COMMENT, TAGNAME_QUERYITEMSTEM
                    ' Comment-like tags open a suppressed block only in the body; mstrCommentTag
                    ' keeps the upper-cased name of the tag that opened it.
                    If mudtCurLoc = CursorLocation.EnumBody Then
                        mblnCommentFlag = True
                        mstrCommentTag = strTagname.ToUpperInvariant()
                    End If
                Case TAGNAME_BODY
                    ' BODY moves the cursor to the body only from EnumInit or EnumAfterHead; from
                    ' any other location the cursor stays where it is.
                    If mudtCurLoc = CursorLocation.EnumInit OrElse
                        mudtCurLoc = CursorLocation.EnumAfterHead Then
                        mudtCurLoc = CursorLocation.EnumBody
                    End If
                    If Not mblnCommentFlag Then
                        With mobjTagParser
                            For intCount As Integer = 1 To .AttributeCount
                                ' OnLoad is kept apart in mstrOnLoadAttribute, so a later OnLoad
                                ' replaces an earlier one; every other attribute is added to
                                ' mobjBodyAttribute as name="value".
                                If String.Compare(.AttributeName(intCount), "OnLoad", StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    mobjBodyAttribute.Append(String.Format(" {0}=""{1}""", .AttributeName(intCount), .AttributeValue(intCount)))
                                Else
                                    mstrOnLoadAttribute = .AttributeValue(intCount)
                                End If
                            Next
                        End With
                    End If
                Case TAGNAME_HTMLSCRIPT
                    If Not mblnCommentFlag Then
                        Dim strScriptHtml As String
                        If Not mblnIgnoreUncachables Then
                            strScriptHtml = RunGetHTMLScript()
                        Else
                            strScriptHtml = strHTML.Replace("its://", "")
                            mblnHasUncachables = True
                        End If
                        If mudtCurLoc = CursorLocation.EnumHead Then
                            AppendToHead(strScriptHtml)
                        Else
                            AppendToBody(strScriptHtml)
                        End If
                    End If
                Case TAGNAME_NAVIGATE
                    If Not mblnIgnoreUncachables AndAlso Not mblnCommentFlag Then
                        ' With mblnIgnoreNavigateTags set the tag leaves nothing; in cachable-only
                        ' mode the raw tag is kept instead.
                        If Not mblnIgnoreNavigateTags Then
                            Dim strCmd As String
                            Dim strType As String
                            Dim strName As String
                            Dim strItem As String
                            Dim strNavigateTarget As String
                            Dim strTitle As String
                            Dim strScript As String
                            Dim strCode As String

                            With mobjTagParser
                                strCmd = .AttributeValue("cmd")
                                strType = .AttributeValue("type")
                                strName = .AttributeValue("name")
                                strItem = .AttributeValue("item")
                                strNavigateTarget = .AttributeValue("target")
                                strTitle = .AttributeValue("title")
                                strScript = .AttributeValue("script").Trim()
                            End With
                            ' Type and name default to empty text. An item is appended to the name
                            ' after a slash, so name "Sec1" with item "4" gives "Sec1/4". A script
                            ' without a trailing semicolon gets one: "save()" becomes "save();",
                            ' so the navigate call can follow it.
                            If strType Is Nothing Then
                                strType = ""
                            End If
                            If strName Is Nothing Then
                                strName = ""
                            End If
                            If Not String.IsNullOrEmpty(strItem) Then
                                strName = strName & "/" & strItem
                            End If
                            If Not String.IsNullOrEmpty(strScript) AndAlso Not strScript.EndsWith(";", StringComparison.Ordinal) Then
                                strScript &= ";"
                            End If

                            Dim objSecurity As New BRIDATOR.Utilities.Security
                            ' Security.GenerateCode derives a code from the assembled key, the
                            ' type, the name and the navigator's ResultID with two fixed factors;
                            ' the code travels with type and name in the navigate call.
                            objSecurity.EncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {"<key-part-1>", "<key-part-2>"})
                            objSecurity.string1 = strType
                            objSecurity.string2 = strName
                            objSecurity.Number1 = mobjNavigator.ResultID
                            objSecurity.Factor1 = 0.25
                            objSecurity.Factor2 = 1.25
                            strCode = objSecurity.GenerateCode()
                            objSecurity = Nothing

                            ' The link does nothing until VELTADORFinishedInit is true, and it
                            ' always returns false so the "#" href is not followed.
                            AppendToBody("<a class='navigate' href='#' onclick='if (VELTADORFinishedInit) {")
                            AppendToBody(strScript)
                            ' The onclick text reads veltador.navigateTD("cmd", "target=...",
                            ' "type=...", "name=...", "code=..."), where the target argument
                            ' appears only when a target was given.
                            AppendToBody("veltador.navigateTD(""")
                            AppendToBody(strCmd)
                            If Not String.IsNullOrEmpty(strNavigateTarget) Then
                                AppendToBody(""", ""target=")
                                AppendToBody(strNavigateTarget)
                            End If
                            AppendToBody(""", ""type=")
                            AppendToBody(strType)
                            AppendToBody(""", ""name=")
                            AppendToBody(strName)
                            AppendToBody(""", ""code=")
                            AppendToBody(strCode)
                            AppendToBody(""");} return false;'")
                            ' A title attribute is added only when the tag has a non-empty title.
                            If Not String.IsNullOrEmpty(strTitle) Then
                                AppendToBody(" title='")
                                AppendToBody(strTitle)
                                AppendToBody("'")
                            End If
                            AppendToBody(">")
                        End If
                    Else
                        AppendToBody(strHTML)
                        mblnHasUncachables = True
                    End If
                Case TAGNAME_RATIONALE
                    If Not mblnCommentFlag Then
                        ' RATIONALE starts buffering into a new msbRationale; an A tag inside the
                        ' rationale can later linkify that text.
                        mblnInRationaleTag = True
                        msbRationale = New StringBuilder
                    End If
                Case TAGNAME_SOLUTION
                    If Not mblnCommentFlag Then
                        ' Solutions are shown when the generator allows or displays them.
                        ' mlngSolutionCount numbers each written solution start, but nothing is
                        ' written while a random option is pending. Inside an MC option or MC row
                        ' a fresh msbMCSolution collects the solution text.
                        If mobjGenerate.AllowSolutions OrElse mobjGenerate.DisplaySolutions Then
                            If Not mblnInPossibleRandomOption Then
                                mlngSolutionCount += 1
                                AppendToBody(mobjGenerate.Solution(mlngSolutionCount, False))
                            End If
                            If mudtCurrentItemPart = Generate.ItemPartType.EnumMCOption OrElse mblnInMultipleChoiceRow Then
                                mblnMCSolution = True
                                msbMCSolution = New StringBuilder
                            End If
                        Else
                            ' When solutions are neither allowed nor displayed, the solution opens
                            ' a comment block so its content is suppressed.
                            mblnCommentFlag = True
                            mstrCommentTag = strTagname.ToUpperInvariant()
                        End If
                    End If
                Case TAGNAME_CSOLUTION
                    If Not mblnCommentFlag Then
                        If mobjGenerate.AllowSolutions OrElse mobjGenerate.DisplaySolutions Then
                            If Not mblnInPossibleRandomOption Then
                                mlngSolutionCount += 1
                                ' CSOLUTION works like SOLUTION but passes True as the second
                                ' argument to Solution.
                                AppendToBody(mobjGenerate.Solution(mlngSolutionCount, True))
                            End If
                            If mudtCurrentItemPart = Generate.ItemPartType.EnumMCOption OrElse
                                mblnInMultipleChoiceRow Then
                                mblnMCSolution = True
                                msbMCSolution = New StringBuilder
                            End If
                        Else
                            mblnCommentFlag = True
                            mstrCommentTag = strTagname.ToUpperInvariant()
                        End If
                    End If
                Case TAGNAME_VARIABLE
                    If Not mblnIgnoreUncachables AndAlso Not mblnCommentFlag Then
                        ' The variable's name comes from the SCRIPT attribute, falling back to
                        ' NAME. LearningContent is rendered from the result document's LCURL
                        ' attribute, the test-master variable writes nothing, and any other name
                        ' is evaluated by the navigator.
                        If mudtCurLoc = CursorLocation.EnumHead Then
                            Dim strHeadVariable As String

                            strHeadVariable = mobjTagParser.AttributeValue(TAGNAME_SCRIPT)
                            If String.IsNullOrEmpty(strHeadVariable) Then
                                strHeadVariable = mobjTagParser.AttributeValue(ATTRIBUTE_NAME)
                            End If

                            If strHeadVariable.Equals("LearningContent", StringComparison.OrdinalIgnoreCase) Then
                                strHeadVariable = mobjGenerate.DisplayLearningContent(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "LCURL", ""))
                            ElseIf strHeadVariable.Equals(VARIABLE_TESTMASTER, StringComparison.OrdinalIgnoreCase) Then
                            Else
                                Try
                                    strHeadVariable = mobjNavigator.ProcessVariable(strHeadVariable, mobjGenerate.ResultItemElement)
                                Catch ex As Exception
                                    ' A failure is rethrown with the variable name in front of the
                                    ' message: a failing "Score" with message "x" becomes "Score:
                                    ' x".
                                    Throw New Exception(strHeadVariable + ": " + ex.Message)
                                End Try
                                ' Length is used as a Boolean, so only a non-empty result is
                                ' written.
                                If strHeadVariable.Length Then
                                    AppendToBody(strHeadVariable)
                                End If
                            End If
                        Else
                            If Not mblnCommentFlag Then
                                Dim strHeadVariable As String

                                ' Outside the head the same lookup is repeated: SCRIPT first, then
                                ' NAME, with LearningContent, the test-master variable and
                                ' navigator evaluation handled as above.
                                strHeadVariable = mobjTagParser.AttributeValue(TAGNAME_SCRIPT)
                                If String.IsNullOrEmpty(strHeadVariable) Then
                                    strHeadVariable = mobjTagParser.AttributeValue(ATTRIBUTE_NAME)
                                End If

                                If strHeadVariable.Equals("LearningContent", StringComparison.OrdinalIgnoreCase) Then
                                    strHeadVariable = mobjGenerate.DisplayLearningContent(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "LCURL", ""))
                                ElseIf strHeadVariable.Equals(VARIABLE_TESTMASTER, StringComparison.OrdinalIgnoreCase) Then
                                Else
                                    Try
                                        strHeadVariable = mobjNavigator.ProcessVariable(strHeadVariable, mobjGenerate.ResultItemElement)
                                    Catch ex As Exception
                                        Throw New Exception(strHeadVariable + ": " + ex.Message)
                                    End Try
                                    If strHeadVariable.Length Then
                                        AppendToBody(strHeadVariable)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        Dim strHeadVariable As String

                        ' In cachable-only mode, or inside a comment block, the test-master
                        ' variable leaves nothing and any other variable keeps its raw tag,
                        ' marking the page as holding uncachable content.
                        strHeadVariable = mobjTagParser.AttributeValue(TAGNAME_SCRIPT)
                        If String.IsNullOrEmpty(strHeadVariable) Then
                            strHeadVariable = mobjTagParser.AttributeValue(ATTRIBUTE_NAME)
                        End If
                        If strHeadVariable.Equals(VARIABLE_TESTMASTER, StringComparison.OrdinalIgnoreCase) Then

                        Else
                            AppendToBody(strHTML)
                            mblnHasUncachables = True
                        End If
                    End If
                Case TAGNAME_PASSAGE
                    If Not mblnCommentFlag Then
                        ' Passage tags hand ID, VALUE and ITEMS to the generator as text and write
                        ' its result in place.
                        AppendToBody(mobjGenerate.Passage(mobjTagParser.AttributeValue("ID"),
                                                          mobjTagParser.AttributeValue(ATTRIBUTE_VALUE),
                                                          mobjTagParser.AttributeValue("ITEMS")))
                    End If
                Case TAGNAME_PLINK
                    If Not mblnCommentFlag Then
                        ' Link, highlight and page-link tags each forward only their ID (and CLASS
                        ' for links); the generator builds the markup.
                        AppendToBody(mobjGenerate.InsertLink(mobjTagParser.AttributeValue("ID"),
                                                             mobjTagParser.AttributeValue("CLASS")))
                    End If
                Case TAGNAME_PLITE
                    If Not mblnCommentFlag Then
                        AppendToBody(mobjGenerate.PassageHighLight(mobjTagParser.AttributeValue("ID")))
                    End If
                Case TAGNAME_PAGELINK
                    If Not mblnCommentFlag Then
                        AppendToBody(mobjGenerate.PageLink(mobjTagParser.AttributeValue("ID")))
                    End If
                Case TAGNAME_AUTOLINK
                    If Not mblnCommentFlag Then
                        Dim strForeColor As String = Nothing

                        With mobjTagParser
                            ' forecolor is passed only when the attribute is present; otherwise
                            ' AutoLink receives Nothing.
                            If .AttributePresent("forecolor") Then
                                strForeColor = .AttributeValue("forecolor")
                            End If
                            AppendToBody(mobjGenerate.AutoLink(.AttributeValue("ID"),
                                                               strForeColor,
                                                               .AttributeValue("LINKCLASS")))
                        End With

                    End If
                Case TAGNAME_REVIEWTABLE
                    If Not mblnCommentFlag Then

                        ' The section header is written when it is non-empty, otherwise the
                        ' first-section header. The first-section header, when non-empty, is
                        ' written again after the empty review table.
                        Dim strReviewSectionHeader As String = mobjStorage.GetAddinProperty("Review-SectionHeader", mstrLanguage)
                        Dim strReviewFirstHeader As String = mobjStorage.GetAddinProperty("Review-FirstSectionHeader", mstrLanguage)
                        Dim strReviewHeader As String = mobjStorage.GetAddinProperty("ReviewClass-Table", mstrLanguage)
                        If strReviewSectionHeader.Length Then
                            AppendToBody(strReviewSectionHeader)
                        ElseIf strReviewFirstHeader.Length Then
                            AppendToBody(strReviewFirstHeader)
                        End If
                        ' The review table is written as a start, a header row and an end, with no
                        ' data rows.
                        AppendToBody(mobjGenerate.ReviewTableStart(strReviewHeader, True))
                        AppendToBody(mobjGenerate.ReviewRowHeader(False))
                        AppendToBody(mobjGenerate.ReviewTableEnd())
                        If strReviewFirstHeader.Length Then
                            AppendToBody(strReviewFirstHeader)
                        End If

                    End If
                Case TAGNAME_IF_IE
                    If Not mblnCommentFlag Then
                        ' Each browser conditional opens a suppressed block for the browser types
                        ' it excludes: IF_IE hides content for EnumNetscape, IF_NOT_IE for EnumIE
                        ' and EnumIE5MAC, IF_WINIE for EnumIE7 and EnumIE8, and IF_NOT_WINIE for
                        ' EnumIE. Other browser types see the content.
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumNetscape

                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_NOT_IE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE,
                                     Generate.BrowserType.EnumIE5MAC

                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_WINIE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE7,
                                     Generate.BrowserType.EnumIE8

                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_NOT_WINIE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE

                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
            End Select
        Else
            ' XML output handles only tags that change state or supply text; every other tag is
            ' ignored.
            Select Case strTagname.ToUpperInvariant()
                Case TAGNAME_READONLY
                    mblnSetToReadOnly = True
                Case TAGNAME_SETCORRECTANSWER
                    ' The flag is set directly, without calling the generator's SetAsCorrect.
                    mblnSetCorrectAnswer = True
                Case TAGNAME_STRINGRESOURCE
                    ' String resources are inlined without ParseTags; only conditional
                    ' presentation tags are processed before the text is written.
                    Dim strTempFilename As String = mobjTagParser.AttributeValue(ATTRIBUTE_SRC)
                    If strTempFilename.IndexOf("its://", StringComparison.Ordinal) <> -1 Then
                        Dim strItemStem As String = mobjStorage.GetString(strTempFilename.Substring(6), mstrLanguage)

                        Utility.ParseConditionalHtmlPresentationTags(strItemStem, Me.UIStyle, mobjGenerate.TestOptions, Me.UserAgent, Me.ForPDF, QueryOptions, mobjGenerate.TestOverrides, mobjGenerate.DeliveryModes, mobjGenerate.ConfiguredTools, mobjNavigator)

                        AppendToBody(strItemStem)
                    End If
                Case TAGNAME_HEAD
                    mudtCurLoc = CursorLocation.EnumHead
                Case TAGNAME_IMG
                    ' IMG writes nothing for XML; inside an old-style item part it only marks the
                    ' part's start as generated.
                    If mudtCurLoc = CursorLocation.EnumItemPart AndAlso mblnIsOldItemPart Then
                        mblnOldItemPartStartGenerated = True
                    End If
                Case TAGNAME_COMMENT_B, TAGNAME_COMMENT, TAGNAME_QUERYITEMSTEM
                    If mudtCurLoc = CursorLocation.EnumBody Then
                        mblnCommentFlag = True
                        mstrCommentTag = strTagname.ToUpperInvariant()
                    End If
                Case TAGNAME_BODY
                    If mudtCurLoc = CursorLocation.EnumInit OrElse
                        mudtCurLoc = CursorLocation.EnumAfterHead Then
                        mudtCurLoc = CursorLocation.EnumBody
                    End If
                Case TAGNAME_CONDITIONAL
                    ' Conditions are evaluated here regardless of the comment flag and
                    ' cachable-only mode, with the same location saving and suppression as in HTML
                    ' output.
                    If Not mobjNavigator Is Nothing AndAlso mobjNavigator.ProcessConditional(mobjTagParser.AttributeValue("Condition"), mobjGenerate.ResultItemElement) Then
                        mudtPreConditionalCurLoc = mudtCurLoc
                        mudtCurLoc = CursorLocation.EnumConditionalTrue
                        mblnCommentFlag = False
                    Else
                        mudtPreConditionalCurLoc = mudtCurLoc
                        mudtCurLoc = CursorLocation.EnumConditionalFalse
                        mblnCommentFlag = True
                        mstrCommentTag = strTagname.ToUpperInvariant()
                    End If
                Case TAGNAME_ITEMPART
                    If mudtCurLoc = CursorLocation.EnumBody AndAlso Not mblnCommentFlag Then
                        mblnIsOldItemPart = True
                        mblnOldItemPartStartGenerated = False
                        mudtCurLoc = CursorLocation.EnumItemPart
                        ' The TYPE attribute is found by scanning names ignoring case; in XML mode
                        ' the attributes are not copied into ParamList.
                        For intCount As Integer = 1 To mobjTagParser.AttributeCount
                            If mobjTagParser.AttributeName(intCount).Equals("TYPE", StringComparison.OrdinalIgnoreCase) Then
                                mudtCurrentItemPart = GetItemPartType(mobjTagParser.AttributeValue(intCount))
                            End If
                        Next

                    End If
                Case TAGNAME_IF_IE
                    If Not mblnCommentFlag Then
                        ' The browser conditionals behave exactly as in HTML output, hiding
                        ' content for the same browser types.
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumNetscape
                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_NOT_IE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE,
                                     Generate.BrowserType.EnumIE5MAC
                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_WINIE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE7,
                                     Generate.BrowserType.EnumIE8
                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
                Case TAGNAME_IF_NOT_WINIE
                    If Not mblnCommentFlag Then
                        Select Case mudtBrowserType
                            Case Generate.BrowserType.EnumIE
                                mblnCommentFlag = True
                                mstrCommentTag = strTagname.ToUpperInvariant()
                        End Select
                    End If
            End Select
        End If
    End Sub
#End Region
End Class
