' Turns each closing tag reported by the tag parser into output for the item body, and moves the
' cursor-location state machine and the in-progress flags that the rest of the partial class
' shares. EndTag upper-cases the tag name and takes one of two Select blocks. The branch for
' targets other than XML writes closing markup, generated item parts and randomized-option
' markers. The XML branch mostly only updates state. While mblnCommentFlag is set, most cases
' write nothing, and a comment-style end tag clears the flag only when mstrCommentTag names the
' tag that set it.
Partial Public Class TagHandler
    Implements ITS.TagParsing.ITagHandler
    ''' <summary>
    ''' strTagname is matched after ToUpperInvariant, so callers may pass any letter case. strHTML
    ''' is the raw closing-tag markup, which several cases copy to the output unchanged in place of
    ''' generated markup.
    ''' </summary>
    Public Sub EndTag(ByVal strTagname As String, ByVal strHTML As String) Implements ITS.TagParsing.ITagHandler.EndTag

        ' Check to see if we are in ICE mode. If so we need to remove all the extra
        ' tags that were picked up when we were processing a localized table.
        If mudtTarget <> VELTADOR.Generate.TargetType.EnumXML Then
            ' Rendering branch. Each case either writes something through AppendToBody or
            ' AppendToItem, or only adjusts mudtCurLoc and the flags. The Exit Sub calls are not
            ' strictly needed, because nothing follows End Select.
            Select Case strTagname.ToUpperInvariant
                ' Cases with no statements match the tag and do nothing. VB Select Case does not
                ' fall through, so HTML, READONLY, DONOTSCRAMBLE, SETCORRECTANSWER, TTS and
                ' SHOWSTATS end tags are dropped silently. They never reach the LINKEDTOSECTION
                ' body or Case Else.
                Case VELTADOR.TagHandler.TAGNAME_HTML_END
                Case VELTADOR.TagHandler.TAGNAME_READONLY_END
                Case VELTADOR.TagHandler.TAGNAME_DONOTSCRAMBLE_END
                Case VELTADOR.TagHandler.TAGNAME_SETCORRECTANSWER_END
                Case VELTADOR.TagHandler.TAGNAME_TTS_END
                Case VELTADOR.TagHandler.TAGNAME_SHOWSTATS_END
                Case VELTADOR.TagHandler.TAGNAME_LINKEDTOSECTION_END
                    ' Restores the location saved when the linked-to section opened, then resets
                    ' the saved slot to EnumLinkedToSection. The buffered text is published
                    ' through LinkedToSection. The buffer is released afterwards, so the section's
                    ' start must have created msbLinkedToSection before this end arrives.
                    mudtCurLoc = mudtLocationBeforeLinkedTo
                    mudtLocationBeforeLinkedTo = VELTADOR.TagHandler.CursorLocation.EnumLinkedToSection
                    LinkedToSection = msbLinkedToSection.ToString
                    msbLinkedToSection = Nothing
                    Exit Sub
                Case VELTADOR.TagHandler.TAGNAME_HEAD_END
                    ' Leaving the head is handled the same way in both branches, and no markup is
                    ' written.
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumAfterHead
                    Exit Sub
                Case VELTADOR.TagHandler.TAGNAME_TIP_END
                    ' Null tooltips if we encounter them; grid to text button converts are unsupported
                    ' in ASP implementations, and this was causing the ASP viewer to crash
                    If mblnCommentFlag Then Exit Sub
                    ' A literal </a> is written in place of strHTML, so the tooltip's closing tag
                    ' itself never reaches the output.
                    AppendToBody("</a>")
                    Exit Sub

                Case TAGNAME_ANCHOR_END
                    If mblnCommentFlag Then Exit Sub
                    ' The rationale-anchor flag is cleared before the raw closing anchor is passed
                    ' through unchanged.
                    Me.mblnInRationaleAnchorTag = False
                    AppendToBody(strHTML)
                    Exit Sub

                Case TAGNAME_U2_END
                    If mblnCommentFlag Then Exit Sub
                    ' U2 closes as a span, whatever strHTML holds.
                    AppendToBody("</span>")
                    Exit Sub

                ' Script and link end tags are not gated by mblnCommentFlag, so they are written
                ' even inside a comment block. They go to the current location through
                ' AppendToItem, not always to the body, followed by a newline.
                Case TAGNAME_SCRIPT_END, TAGNAME_LINK_END
                    AppendToItem(strHTML, mudtCurLoc)
                    AppendToItem(Utility.NewLine, mudtCurLoc)
                    ' The check is needed because this case serves two tag names. Only a script
                    ' end clears the non-scramble flag; a link end leaves it unchanged.
                    If strTagname.Equals(TAGNAME_SCRIPT_END, StringComparison.OrdinalIgnoreCase) Then
                        Me.mblnInNonScrambleTag = False
                    End If
                    Exit Sub

                Case TAGNAME_STYLE_END
                    ' Unlike script, a style end is suppressed inside a comment block. It still
                    ' clears mblnInNonScrambleTag only when it is written.
                    If mblnCommentFlag Then Exit Sub
                    AppendToItem(strHTML, mudtCurLoc)
                    AppendToItem(Utility.NewLine, mudtCurLoc)
                    Me.mblnInNonScrambleTag = False
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_BODY_END
                    ' The cursor moves to EnumAfterBody only from EnumBody. Any other location,
                    ' such as an open item part, is left unchanged.
                    If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody Then mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumAfterBody
                    Exit Sub

                ' These three media-related end tags produce no output in this branch.
                Case VELTADOR.TagHandler.TAGNAME_HTMLSCRIPT_END, _
                    VELTADOR.TagHandler.TAGNAME_MEDIAPLAYER_END, _
                    VELTADOR.TagHandler.TAGNAME_MEDIAPROGRESS_END

                Case VELTADOR.TagHandler.TAGNAME_AUDIO_END, VELTADOR.TagHandler.TAGNAME_VIDEO_END
                    ' The raw </audio> or </video> is passed through. The multimedia flag is
                    ' cleared, and the SOURCE_END case reads that flag to decide whether a source
                    ' end is HTML or an item part.
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(strHTML)
                    Me.mblnInHtml5MultimediaTag = False
                    Exit Sub


                Case VELTADOR.TagHandler.TAGNAME_NAVIGATE_END
                    If mblnCommentFlag Then Exit Sub
                    ' The checks run in this order. When uncachables are ignored, the raw tag is
                    ' kept even if mblnIgnoreNavigateTags is also set. Otherwise a set ignore flag
                    ' drops the tag, and in every other case a literal </a> closes the link.
                    If mblnIgnoreUncachables Then
                        AppendToBody(strHTML)
                    ElseIf Me.mblnIgnoreNavigateTags Then
                        Exit Sub
                    Else
                        AppendToBody("</a>")
                    End If
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TTABLE_END
                    ' Unlike TCOL and TROW, there is no location guard here. The part is closed
                    ' and the cursor returns to the body from wherever it was.
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TCOL_END
                    ' Guard shared by most item-part ends: act only when the cursor is inside an
                    ' item part (EnumItemPart or EnumItemPartChars) and not in a comment. A column
                    ' end closes its part but keeps the location, so the following row end still
                    ' passes this guard.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TROW_END
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub
                    ' A non-empty "seq" parameter marks the row as a multiple-choice option;
                    ' otherwise it is rendered as a plain MC table row. The row's start must have
                    ' filled mobjMRowParamList and mobjMRow, since both are read here before the
                    ' non-random paths release them.
                    If Not String.IsNullOrEmpty(mobjMRowParamList("seq")) Then

                        ' Check to see if we are in a random option.
                        If Me.mblnInPossibleRandomOption = False Then
                            ' The buffered row markup becomes the option's template. The <tbody>
                            ' opener is written before the first option row only, tracked by
                            ' mblnMCRowTBodyStartApplied.
                            mobjMRowParamList("ItemPartTemplate") = mobjMRow.ToString
                            mobjMRow = Nothing
                            If Not mblnMCRowTBodyStartApplied Then
                                mblnMCRowTBodyStartApplied = True
                                AppendToBody("<tbody>")
                            End If
                            AppendToBody(mobjGenerate.ItemPart(VELTADOR.Generate.ItemPartType.EnumMCOption, mobjMRowParamList))
                            AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                            mobjMRowParamList = Nothing
                        Else
                            ' For randomizing options we need to find the option text and insert a replacement
                            ' sequence marker here.
                            ParamList("ItemPartTemplate") = Me.CurrentItemPartData.Contents.ToString
                            ' The option text moves from CurrentItemPartData.Contents into
                            ' ParamList, and Contents is emptied. Only a marker is written to the
                            ' body, built from the option's sequence. For example, Sequence 3
                            ' gives the text %MCOPTSEQ-3%.
                            Me.CurrentItemPartData.Contents.Clear()
                            mblnInPossibleRandomOption = False
                            If Not mblnMCRowTBodyStartApplied Then
                                mblnMCRowTBodyStartApplied = True
                                AppendToBody("<tbody>")
                            End If
                            AppendToBody("%MCOPTSEQ-")
                            AppendToBody(Me.CurrentItemPartData.Sequence.ToString())
                            AppendToBody("%")
                        End If
                    Else
                        ' With no "seq", the row is generated as EnumMCTableRow, and no <tbody> is
                        ' added.
                        mobjMRowParamList("ItemPartTemplate") = mobjMRow.ToString
                        mobjMRow = Nothing
                        AppendToBody(mobjGenerate.ItemPart(VELTADOR.Generate.ItemPartType.EnumMCTableRow, mobjMRowParamList))
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                        mobjMRowParamList = Nothing
                    End If
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                ' Option-group ends produce nothing.
                Case VELTADOR.TagHandler.TAGNAME_MCOPTIONGROUP_END

                Case VELTADOR.TagHandler.TAGNAME_MCOPTION_END

                    ' Same guard as TCOL. A plain option is closed normally. A randomized option
                    ' gets the %MCOPTSEQ-n% marker in place of a closing tag, and the random flag
                    ' is cleared. Both paths then reset the cursor to body and the current part
                    ' type to EnumNotFound.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub
                    If Me.mblnInPossibleRandomOption = False Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    Else
                        mblnInPossibleRandomOption = False
                        AppendToBody("%MCOPTSEQ-")
                        AppendToBody(Me.CurrentItemPartData.Sequence.ToString)
                        AppendToBody("%")
                    End If
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumNotFound
                    Exit Sub

                ' These four essay-related end tags produce no output here.
                Case VELTADOR.TagHandler.TAGNAME_ESSAYBUTTON_END, _
                    VELTADOR.TagHandler.TAGNAME_ESSAYWORDCOUNT_END, _
                    VELTADOR.TagHandler.TAGNAME_ESSAYCHARCOUNT_END, _
                    VELTADOR.TagHandler.TAGNAME_ESSAYPREFILL_END


                Case VELTADOR.TagHandler.TAGNAME_ESSAYDOWNLOAD_END
                    ' Sets no closing tag. It fills the %downloadurl% placeholder in mobjItemBody
                    ' with VELTADORFile.aspx?cmd=GET&data= followed by mstrQueryStringData and
                    ' &item= with the generator's item name, so the placeholder has to be in the
                    ' body already.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub

                    ' Set the download URL on the essay object
                    mobjItemBody.Replace("%downloadurl%", "VELTADORFile.aspx?cmd=GET&data=" & mstrQueryStringData & "&item=" & mobjGenerate.ItemName)
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TEXT_END, _
                  VELTADOR.TagHandler.TAGNAME_GROUPOPTION_END, _
                    VELTADOR.TagHandler.TAGNAME_TDL_END, _
                    VELTADOR.TagHandler.TAGNAME_MATCHING_END, _
                    VELTADOR.TagHandler.TAGNAME_INPUTANSWER_END, _
                    VELTADOR.TagHandler.TAGNAME_DIRECTION_END, _
                    VELTADOR.TagHandler.TAGNAME_ILLUSTRATION_END, _
                    VELTADOR.TagHandler.TAGNAME_STEM_END, _
                    VELTADOR.TagHandler.TAGNAME_ESSAY_END, _
                    VELTADOR.TagHandler.TAGNAME_OPTIONINPUT_END, _
                    VELTADOR.TagHandler.TAGNAME_ICOMMENT_END, _
                    VELTADOR.TagHandler.TAGNAME_INSTRUCTION_END
                    ' Simple item parts close the same way: guarded by location and comment state,
                    ' then a closing tag, then back to the body.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_POINTCLICK_END
                    ' Point-click parts are generated at their end, not their start. The location
                    ' is reset first, then the generated part, then the buffered
                    ' msbPostProcessItemPart content and the closing tag. The buffer is released
                    ' afterwards, so each point-click part needs a fresh buffer from its start.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) OrElse mblnCommentFlag Then Exit Sub
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                    AppendToBody(msbPostProcessItemPart.ToString)
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    msbPostProcessItemPart = Nothing
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TARGET_END, _
                    VELTADOR.TagHandler.TAGNAME_SOURCE_END, _
                    VELTADOR.TagHandler.TAGNAME_ANSWER_END

                    ' These ends have no location guard, so a closing tag is written whenever a
                    ' comment block is not active.
                    If mblnCommentFlag Then Exit Sub

                    ' If we're currently in an HTML5 media tag (audio/video), then it's a source tag 
                    '   pass the entire tag through.
                    ' If we're not in an HTML5 media tag, then it's an item part tag -- 
                    '   create and close a non-empty item part tag
                    If mblnInHtml5MultimediaTag AndAlso
                            strTagname.Equals(TAGNAME_SOURCE_END, StringComparison.OrdinalIgnoreCase) Then
                        AppendToBody(strHTML)
                    Else
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    End If

                    Exit Sub

                ' List-items ends produce nothing.
                Case VELTADOR.TagHandler.TAGNAME_LISTITEMS_END

                Case VELTADOR.TagHandler.TAGNAME_MATRIX_END
                    ' Matrix closes without a location guard and returns the cursor to the body.
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_SELECT_END
                    If mblnCommentFlag Then Exit Sub
                    ' Only Interlinear items treat select as an item part. ItemType is compared
                    ' ordinally and case-sensitively, so "interlinear" would fall to the raw HTML
                    ' path.
                    If ItemType.Equals("Interlinear", StringComparison.Ordinal) Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    Else
                        AppendToBody(strHTML)
                    End If

                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_OPTION_END
                    If mblnCommentFlag Then Exit Sub
                    ' Same rule as SELECT_END: an item-part close for Interlinear items, the raw
                    ' </option> otherwise.
                    If ItemType.Equals("Interlinear", StringComparison.Ordinal) Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    Else
                        AppendToBody(strHTML)
                    End If


                Case VELTADOR.TagHandler.TAGNAME_CORRECT_END, _
                    VELTADOR.TagHandler.TAGNAME_INCORRECT_END

                    If mblnCommentFlag Then Exit Sub

                    ' Outside WordSelect items, correct and incorrect end tags are dropped, not
                    ' passed through.
                    If ItemType.Equals("WordSelect", StringComparison.Ordinal) Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    End If

                Case VELTADOR.TagHandler.TAGNAME_GRID_END

                    If mblnCommentFlag Then Exit Sub

                    ' A grid end closes an item part only for GriddedResponse items; otherwise
                    ' nothing is written.
                    If ItemType.Equals("GriddedResponse", StringComparison.Ordinal) Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    End If


                Case VELTADOR.TagHandler.TAGNAME_SEQUENCING_END
                    If mblnCommentFlag Then Exit Sub

                    ' A sequencing end closes an item part only for Sequencing items.
                    If ItemType.Equals("Sequencing", StringComparison.Ordinal) Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    End If

                Case VELTADOR.TagHandler.TAGNAME_TILE_END
                    If mblnCommentFlag Then Exit Sub
                    ' The comment check runs before the location check; both must pass before a
                    ' tile is built.
                    If (mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart AndAlso mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPartChars) Then Exit Sub

                    If ItemType.Equals("Sequencing", StringComparison.Ordinal) Then
                        ' The tile's buffered markup is run through ParseTags again, with False as
                        ' the second argument, and stored as the "html" parameter. The part is
                        ' generated and closed. ParamList is then emptied so the next tile starts
                        ' with no leftover parameters. For other item types, a tile end does
                        ' nothing.
                        ParamList("html") = ParseTags(msbPostProcessItemPart.ToString, False)
                        AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                        mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody

                        ParamList.RemoveAll()

                    End If

                Case TAGNAME_MCROW_END
                    If mblnCommentFlag Then Exit Sub
                    ' The flag makes this idempotent. Once a row is closed and the flag cleared, a
                    ' stray second MCROW end writes nothing.
                    If Me.mblnInMultipleChoiceRow Then
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                        mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                        mblnInMultipleChoiceRow = False
                    End If
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_CONDITIONAL_END
                    ' Not gated by mblnCommentFlag, because this end is what releases a comment
                    ' block opened by a conditional. When uncachables are ignored, the raw tag is
                    ' kept and no state changes.
                    If mblnIgnoreUncachables Then
                        AppendToBody(strHTML)
                    Else
                        If mstrCommentTag.Equals(TAGNAME_CONDITIONAL, StringComparison.Ordinal) Then
                            mblnCommentFlag = False
                            mstrCommentTag = String.Empty
                        End If
                        ' The location saved before the conditional is restored only if the cursor
                        ' is still in one of the two conditional states. Any other location is
                        ' kept.
                        If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumConditionalFalse OrElse mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumConditionalTrue Then
                            mudtCurLoc = mudtPreConditionalCurLoc
                        End If
                    End If
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_TDS_END
                    If mblnCommentFlag Then Exit Sub
                    ' A non-breaking space goes in before the close, so the part never closes
                    ' empty.
                    AppendToBody("&nbsp;")
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_ITEMPART_END
                    ' The early exit on a comment also skips the parameter reset at the end of
                    ' this case, so inside a comment ParamList and mudtCurrentItemPart keep their
                    ' values.
                    If mblnCommentFlag Then Exit Sub
                    Dim strEssay As String

                    ' For the essay button, word count, and character 
                    ' count item parts, the type parameter will not have
                    ' been yet set. So, we need to do it here.

                    If mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssay Then
                        ' Essay
                        strEssay = ParamList("Entry").ToLowerInvariant
                        ' Entry is lower-cased before matching. For example, "File" becomes "file"
                        ' and maps to EssayEntry.File. Any value other than the four listed,
                        ' including ones that differ only in spelling, becomes EssayEntry.Text.
                        Select Case strEssay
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

                        AdjustEssayParamList()

                    End If

                    ' The part is rendered unless mblnIgnoreEssayBlock is set and the current part
                    ' is one of the five essay kinds. An ignored essay part writes nothing, but
                    ' its parameters are still cleared below.
                    If mblnIgnoreEssayBlock = False OrElse (Not mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssay AndAlso
                                                            Not mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssayButton AndAlso
                                                            Not mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssayCharacterCount AndAlso
                                                            Not mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssayWordCount AndAlso
                                                            Not mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssayDownload) Then

                        ' Essays are generated here at their end, whichever item-part location is
                        ' active. The closing tag is held back for a randomized option, because
                        ' the sequence marker below stands in for it.
                        If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumItemPartChars Then

                            If mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssay Then
                                AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                            End If

                            ' Check to see if we are in a random option.
                            If Me.mblnInPossibleRandomOption = False Then
                                AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                            End If
                            mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                        ElseIf mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumItemPart Then
                            If mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssay Then
                                AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))

                            ElseIf Not mblnOldItemPartStartGenerated AndAlso
                             (mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumComment OrElse
                             mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumOptionInput) Then

                                ' Generate the old Item Part start here
                                GenerateOldItemPartStart()
                            End If

                            ' Check to see if we are in a random option.
                            If Me.mblnInPossibleRandomOption = False Then
                                AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                            End If
                            mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                        End If

                        ' The marker is written after the location branches, so it appears even
                        ' when the cursor was in neither item-part state.
                        If mblnInPossibleRandomOption Then
                            mblnInPossibleRandomOption = False
                            AppendToBody("%MCOPTSEQ-")
                            AppendToBody(Me.CurrentItemPartData.Sequence.ToString)
                            AppendToBody("%")
                        End If

                    End If

                    ' Set these variables here.
                    ParamList.RemoveAll()
                    mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumNotFound
                    mblnIsOldItemPart = False

                Case VELTADOR.TagHandler.TAGNAME_SIGN_END
                    If mblnCommentFlag Then Exit Sub
                    ' Sign elements close with their own closing-tag type, not the item-part one.
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumSignTag))

                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_LATEX_END
                    If mblnCommentFlag Then Exit Sub
                    mblnInLatexTags = False
                    ' Closes the inline math with the LaTeX \) delimiter and clears the LaTeX
                    ' flag.
                    AppendToBody("\)")
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_MATH_END
                    If mblnCommentFlag Then Exit Sub
                    mblnInMathMLTags = False
                    ' MathML closes with the raw end tag after the flag is cleared.
                    AppendToBody(strHTML)
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_RATIONALE_END
                    If mblnCommentFlag Then Exit Sub

                    ' Set the link value
                    Const DEFAULT_PARAMETER_SEPARATOR As String = "?"

                    ' EXURL is read from the root of the navigator's result XML. An empty default
                    ' means no external link, and the rationale text is written as is.
                    Dim externalURL As String = Storage.VELTADORUtility.GetAttributeValue(
                                          mobjNavigator.ResultXml.DocumentElement,
                                          "EXURL", "")

                    mblnInRationaleTag = False

                    ' If the external URL is NULL, write the solution to the page
                    If String.IsNullOrEmpty(externalURL) Then
                        AppendToBody(msbRationale.ToString)
                    Else

                        ' Write the solution to the page
                        Dim parametersPattern = "{0}?pid={1}&rid={2}&item={3}&url="

                        ' Check for the separator value
                        If externalURL.Contains(DEFAULT_PARAMETER_SEPARATOR) Then _
                            parametersPattern = "{0}&pid={1}&rid={2}&item={3}&url="

                        Dim Link As String = String.Format(parametersPattern,
                                         externalURL,
                                         mobjNavigator.ProgramID,
                                         mobjNavigator.ResultID,
                                         mobjGenerate.ItemName)

                        ' Set the target behavior value
                        ' Note: iOS devices will not load off page links in a separate tab
                        Dim target As String = "_blank"

                        If Utility.IsiOSDevice(Me.UserAgent) Then _
                            target = String.Empty

                        ' Add text and user link
                        AppendToBody(LinkExtension.Linkify(msbRationale.ToString, target, Link))
                    End If

                    ' The rationale buffer is released on both paths, so each rationale needs a
                    ' new buffer from its start tag.
                    msbRationale = Nothing

                Case VELTADOR.TagHandler.TAGNAME_SOLUTION_END
                    If Not mblnCommentFlag Then
                        ' There are three outcomes. A non-MC solution closes its solution tag. An
                        ' MC solution inside a randomized option is appended to that option's
                        ' data. Any other MC solution text goes to the generator. The MC buffer
                        ' and flag are reset afterwards.
                        If mblnMCSolution = False Then
                            AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumSolutionTag))
                        ElseIf mblnInPossibleRandomOption Then
                            ' For randomized options, add the solution to the item part data being built.
                            Me.CurrentItemPartData.Solution.Append(msbMCSolution)
                        Else
                            mobjGenerate.AddMCSolutionText(msbMCSolution.ToString)
                        End If
                        msbMCSolution = Nothing
                        mblnMCSolution = False
                    End If
                    ' Checked even while in a comment, because this is where a comment block
                    ' opened by a solution tag ends.
                    If mstrCommentTag.Equals(TAGNAME_SOLUTION, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If
                    Exit Sub

                Case VELTADOR.TagHandler.TAGNAME_CSOLUTION_END
                    If Not mblnCommentFlag Then
                        If mblnMCSolution = False Then
                            AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumSolutionTag))
                        ElseIf mblnInPossibleRandomOption Then
                            ' For randomized options, add the solution to the item part data being built.
                            Dim udtItemPartData As TagHandler.ItemPartData = Me.CurrentItemPartData
                            udtItemPartData.Solution.Append(msbMCSolution)
                            udtItemPartData.CorrectSolution = True
                            Me.malMCOptionItemParts.Item(malMCOptionItemParts.Count - 1) = udtItemPartData
                        Else
                            mobjGenerate.AddMCSolutionText(msbMCSolution.ToString)
                        End If
                        msbMCSolution = Nothing
                        mblnMCSolution = False
                    End If
                    ' As with SOLUTION_END, the comment flag is cleared only when CSOLUTION opened
                    ' the comment.
                    If mstrCommentTag.Equals(TAGNAME_CSOLUTION, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case VELTADOR.TagHandler.TAGNAME_PLINK_END
                    If mblnCommentFlag Then Exit Sub
                    ' <span class="pageLink" id="1234">My link to page 1234</span>
                    ' <span class="pageLink" id="LID5678">#### I am the link id </span>
                    AppendToBody(mobjGenerate.InsertLinkClose)
                    Exit Sub
                Case VELTADOR.TagHandler.TAGNAME_PASSAGE_END
                    If mblnCommentFlag Then Exit Sub
                    ' Passage, highlight, page-link, auto-link and marker ends each take their
                    ' closing markup from the matching generator method.
                    AppendToBody(mobjGenerate.PassageClose)
                Case VELTADOR.TagHandler.TAGNAME_PLITE_END
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.PassageHighLightClose)
                Case VELTADOR.TagHandler.TAGNAME_PAGELINK_END
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.PageLinkClose)
                Case VELTADOR.TagHandler.TAGNAME_AUTOLINK_END
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.AutoLinkClose)
                Case VELTADOR.TagHandler.TAGNAME_MARKER_END
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.MarkerClose)
                Case VELTADOR.TagHandler.TAGNAME_GLOSSARY_END
                    If mblnCommentFlag Then Exit Sub
                    ' Glossary entries close as a literal anchor.
                    AppendToBody("</a>")

                Case TAGNAME_IF_IE_END
                    ' Comment-style ends clear the flag only when mstrCommentTag names their own
                    ' start tag. For example, inside a block opened by IF_IE, a COMMENT end leaves
                    ' the block active.
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_IF_IE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_NOT_IE_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_IF_NOT_IE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_WINIE_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_IF_WINIE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_NOT_WINIE_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_IF_NOT_WINIE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_COMMENT_B_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_COMMENT_B, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_COMMENT_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_COMMENT, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_QUERYITEMSTEM_END
                    If mstrCommentTag.Equals(VELTADOR.TagHandler.TAGNAME_QUERYITEMSTEM, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case Else
                    ' Any other end tag is copied unchanged unless a comment block is active.
                    If Not mblnCommentFlag Then AppendToBody(strHTML)

            End Select
        Else
            ' XML-target branch. Most cases only consume the tag, and there is no Case Else, so
            ' unrecognised end tags produce no output.
            Select Case strTagname.ToUpperInvariant
                Case VELTADOR.TagHandler.TAGNAME_HTML_END
                Case VELTADOR.TagHandler.TAGNAME_READONLY_END
                Case VELTADOR.TagHandler.TAGNAME_SETCORRECTANSWER_END

                Case VELTADOR.TagHandler.TAGNAME_TTS_END

                Case VELTADOR.TagHandler.TAGNAME_HEAD_END
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumAfterHead
                Case VELTADOR.TagHandler.TAGNAME_ANCHOR_END
                Case VELTADOR.TagHandler.TAGNAME_U2_END
                Case VELTADOR.TagHandler.TAGNAME_SCRIPT_END, VELTADOR.TagHandler.TAGNAME_LINK_END
                Case VELTADOR.TagHandler.TAGNAME_STYLE_END
                Case VELTADOR.TagHandler.TAGNAME_BODY_END
                    If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody Then mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumAfterBody
                ' Same release and location-restore rules as the rendering branch, but without the
                ' uncachables check.
                Case VELTADOR.TagHandler.TAGNAME_CONDITIONAL_END
                    If mstrCommentTag.Equals(TAGNAME_CONDITIONAL, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If
                    If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumConditionalFalse OrElse mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumConditionalTrue Then
                        mudtCurLoc = mudtPreConditionalCurLoc
                    End If

                Case VELTADOR.TagHandler.TAGNAME_HTMLSCRIPT_END

                ' A navigate end produces nothing here, whether or not navigate tags are ignored.
                Case VELTADOR.TagHandler.TAGNAME_NAVIGATE_END
                    If mblnIgnoreNavigateTags Then Exit Sub
                Case VELTADOR.TagHandler.TAGNAME_TIP_END
                Case VELTADOR.TagHandler.TAGNAME_MCOPTIONGROUP_END
                Case VELTADOR.TagHandler.TAGNAME_TEXT_END, _
                   VELTADOR.TagHandler.TAGNAME_MCOPTION_END, _
                   VELTADOR.TagHandler.TAGNAME_STEM_END

                    ' Unlike the rendering branch, only EnumItemPart passes; a part in
                    ' EnumItemPartChars is not closed by these tags.
                    If mudtCurLoc <> VELTADOR.TagHandler.CursorLocation.EnumItemPart Then Exit Sub
                    If mblnCommentFlag Then Exit Sub
                    AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                Case VELTADOR.TagHandler.TAGNAME_ITEMPART_END
                    ' In EnumItemPartChars the part is closed even inside a comment block, since
                    ' this path has no comment check.
                    If mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumItemPartChars Then
                        mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                        AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                    ElseIf mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumItemPart Then
                        ' The essay branch generates the whole essay part at its end. Other parts
                        ' only close, after the old-style start if one is needed.
                        If Not mblnCommentFlag Then
                            If mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumEssay Then
                                AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                                AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                                mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody
                            Else
                                If Not mblnOldItemPartStartGenerated AndAlso
                                 (mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumComment OrElse
                                 mudtCurrentItemPart = VELTADOR.Generate.ItemPartType.EnumOptionInput) Then

                                    ' Generate the old Item Part start here
                                    GenerateOldItemPartStart()
                                End If
                                AppendToBody(mobjGenerate.ClosingTag(VELTADOR.Generate.ClosingTagType.EnumItemPartTag))
                                mudtCurLoc = VELTADOR.TagHandler.CursorLocation.EnumBody

                            End If
                        End If
                    End If
                    ' Parameters are cleared for every item-part end in this branch.
                    ' mudtCurrentItemPart keeps its value here, unlike the rendering branch.
                    ParamList.RemoveAll()
                    mblnIsOldItemPart = False

                ' Solutions, passages and link ends produce no output for the XML target.
                Case VELTADOR.TagHandler.TAGNAME_SOLUTION_END
                Case VELTADOR.TagHandler.TAGNAME_CSOLUTION_END
                Case VELTADOR.TagHandler.TAGNAME_PASSAGE_END
                Case VELTADOR.TagHandler.TAGNAME_PAGELINK_END
                Case VELTADOR.TagHandler.TAGNAME_AUTOLINK_END
                Case TAGNAME_IF_IE_END
                    ' Same matching rule for comment-style ends as in the rendering branch.
                    If mstrCommentTag.Equals(TAGNAME_IF_IE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_NOT_IE_END
                    If mstrCommentTag.Equals(TAGNAME_IF_NOT_IE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_WINIE_END
                    If mstrCommentTag.Equals(TAGNAME_IF_WINIE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_IF_NOT_WINIE_END
                    If mstrCommentTag.Equals(TAGNAME_IF_NOT_WINIE, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_COMMENT_B_END
                    If mstrCommentTag.Equals(TAGNAME_COMMENT_B, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_COMMENT_END
                    If mstrCommentTag.Equals(TAGNAME_COMMENT, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

                Case TAGNAME_QUERYITEMSTEM_END
                    If mstrCommentTag.Equals(TAGNAME_QUERYITEMSTEM, StringComparison.Ordinal) Then
                        mblnCommentFlag = False
                        mstrCommentTag = String.Empty
                    End If

            End Select
        End If

    End Sub

End Class
