' Renders one part of an assessment item per call. It turns an ItemPartType plus its KeyValue
' attributes into an HTML fragment, or a bare XML fragment for the XML target, which the caller
' joins with the output of the other parts. ItemPart is the single entry point: a Select Case on
' the part type picks a branch, and many branches append only opening markup, leaving the close to
' later output. Besides the returned text, branches write to shared class state: hidden response
' inputs to mstrPageResponses, page-load JavaScript to mstrPageLoadScript, and per-item or
' per-option counters, flags, builders and close tags that later calls read. One-shot flags such
' as mblnOutputHiddenInput let the first part that needs a hidden input write it and later parts
' skip it, so calls must arrive in document order, one item at a time.
Imports System.Text
Imports System.IO
Imports BRIDATOR.Utilities.Naming
Imports System.Xml
Imports System.Security.Cryptography
Imports BRIDATOR.Data.AccessClasses
Imports System.Globalization
Imports System.Runtime.Caching
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.JsonConvert
Imports VELTADOR.Utility.Security
Imports BRIDATOR.Utilities
Imports ITS.Storage
Imports ITS.Scripting


Partial Public Class Generate

    ''' <summary>
    ''' This method will return the HTML for the specified part of a item.
    ''' </summary>
    Public Function ItemPart(ByVal Part As ItemPartType,
                             ByVal params As KeyValue) As String


        ' These locals are shared by every branch of the Select Case. Several of them
        ' (intOptionSequence, intColumns, intRows, strSecondAnswer, mcOption) are assigned only in
        ' some branches. On the other paths they keep their default of 0 or Nothing for the rest
        ' of the call, and some branches do read them in that state.
        Dim intOptionSequence As Integer
        Dim mcOption As MCOptionLabelText
        Dim builder As StringBuilder
        Dim intColumns As Integer
        Dim intRows As Integer
        Dim cotsWidth As String
        Dim cotsHeight As String
        Dim intValue As Integer
        Dim lngGroup As Long
        Dim intMaxChars As Integer = 0
        Dim booAnswerValue As Boolean = False
        Dim blnIsCurrentAnswerNegative As Boolean = False
        Dim intAnswerID As Integer = 0
        Dim intPos As Integer
        Dim strType As String = Nothing
        ' strAnswer is scratch space. Inside the multiple choice option branch, the scan of saved
        ' answers reuses it first, and then the scan of the answer key does.
        Dim strAnswer As String = ""
        Dim strID As String = Nothing
        ' strSecondAnswer holds one of two things. In the option branch it is an inline
        ' correct-answer style attribute built from the answer key. In the option input branch it
        ' is the free text saved after the first '|' of the item answer.
        Dim strSecondAnswer As String = Nothing


        ' The returned string comes only from this builder. Hidden inputs, page scripts and saved
        ' fragments go to class-level builders and fields instead, so they do not show up in the
        ' returned HTML.
        builder = New StringBuilder()

        ' track where we currently are in the subobjects
        TrackItemPart(Part)

        ' Each case emits only the markup for its own part. Elements opened here are often closed
        ' by later parts or by the caller's surrounding output, so a returned fragment is usually
        ' not a balanced element on its own.
        Select Case Part

            Case ItemPartType.EnumListItems
                Dim strOutput As String = String.Empty

                ' Marks that the item has a list before the list content is requested, so whatever
                ' reads that state sees it during the event.
                SetHasItemList()

                ' Part is set to the part recorded before this one. The branch has already been
                ' chosen by Select Case, so this does not switch to another case.
                Part = GetLastItemPart()

                ' The list markup comes from the GetListItems event handler. The handler receives
                ' the raw params and fills strOutput through the event argument, and whatever text
                ' it leaves is appended unchanged. If no handler sets it, the empty string is
                ' appended.
                RaiseEvent GetListItems(params, strOutput)

                builder.Append(strOutput)

            ' Opens the task header container only. Its closing div has to come from later output.
            Case ItemPartType.EnumGroupForDisplayHeader
                builder.Append("<div class=""ITSTaskHeader"">")

            Case ItemPartType.EnumDirection
                ' With an audio file, the direction is laid out as two table-free cells: a cell
                ' holding the audio button, then an opened direction cell. Without one, a single
                ' plain direction div is opened. Either way the last div is left open for the
                ' direction text.
                Dim strAudioFileGuid As String = params.Item("audioFile")
                If Not String.IsNullOrEmpty(strAudioFileGuid) Then
                    builder.Append("<div class=""its-item-td ITSDirectionAudioFileCell"">")
                    builder.Append(GetAudioFileButton(strAudioFileGuid))
                    builder.Append("</div>")
                    builder.Append(Utility.NewLine)
                    builder.Append("<div class=""its-item-td ITSDirection"">")
                Else
                    builder.Append("<div class=""ITSDirection"">")
                End If

            Case ItemPartType.EnumInstruction
                ' The counter lives for the whole generator instance, so every instruction in the
                ' output gets a distinct id, such as itminstruction1 and then itminstruction2, in
                ' the order the instructions are rendered.
                mintInstructionCount += 1
                Dim strAudioFileGuid As String = params.Item("audioFile")
                ' This is the same audio layout as the direction branch, except the instruction id
                ' sits on the text div in both layouts. Scripts can then find the instruction text
                ' by the same id whether or not an audio button precedes it.
                If Not String.IsNullOrEmpty(strAudioFileGuid) Then
                    builder.Append("<div class=""its-item-td ITSInstructionAudioFileCell"">")
                    builder.Append(GetAudioFileButton(strAudioFileGuid))
                    builder.Append("</div>")
                    builder.Append(Utility.NewLine)
                    builder.Append("<div class=""its-item-td ITSInstruction"" id=""itminstruction")
                    builder.Append(mintInstructionCount)
                    builder.Append(""">")
                Else
                    builder.Append("<div class=""ITSInstruction"" id=""itminstruction")
                    builder.Append(mintInstructionCount)
                    builder.Append(""">")
                End If


            ' Opens the illustration container, which the illustration content and its close
            ' follow.
            Case ItemPartType.EnumIllustration
                builder.Append("<div class=""ITSIllustration"">")

            Case ItemPartType.EnumNoSplitter
                ' -1 suppresses the splitter for the item. The splitter code in this method acts
                ' only while the location is still 0, so any splitter part or automatic multiple
                ' choice splitter after this point does nothing.
                mintSplitterLocation = -1

            ' A location of 0 means no splitter has been placed yet. The first splitter part
            ' stores 1 or its Location value, so later splitter parts for the same item are
            ' skipped. XML output never gets splitter markup.
            Case ItemPartType.EnumSplitter
                ' if we have non XML target let's process the splitter location
                If mudtTarget <> TargetType.EnumXML Then
                    ' default location is 1 unless there is custom splitter where 2 is allowed
                    If mintSplitterLocation = 0 Then
                        mintSplitterLocation = 1
                        ' A Location attribute overrides the default of 1. Convert.ToInt32 throws
                        ' a FormatException if the attribute is not an integer.
                        If params.Contains("Location") Then
                            mintSplitterLocation = Convert.ToInt32(params.Item("Location"))
                        End If
                        ' ApplySplitter writes its markup directly into the returned builder,
                        ' ahead of whatever the next part appends.
                        ApplySplitter(mintSplitterLocation, builder)
                    End If
                End If

            Case ItemPartType.EnumStem
                Dim strAudioFileGuid As String
                Dim strTTSFunction As String
                Dim strText As String
                ' The XML target opens the Stem element and a CDATA section for the stem text that
                ' follows. No table, sequence number or audio and TTS controls are produced for
                ' XML.
                If mudtTarget = TargetType.EnumXML Then
                    builder.Append("<Stem>")
                    builder.Append("<![CDATA[")
                Else
                    ' if we are supporting text to speech let's initialize the text to speech function
                    ' parameter
                    strTTSFunction = String.Empty
                    ' strTTSFunction is filled through the AddTextToSpeechString event argument
                    ' with the script argument text for the play call. If TTS is disabled, the TTS
                    ' text is empty, or no handler fills it, it stays empty and no play button
                    ' cell is written.
                    If EnableTextToSpeech Then
                        strText = params.Item("TTS")
                        If Not String.IsNullOrEmpty(strText) Then
                            RaiseEvent AddTextToSpeechString(strText, False, 0, strTTSFunction, mlngItemSequence)
                        End If
                    End If
                    ' start a cell in the question table for the stem
                    If (TestOptions And TestOptionsType.TableFree) = 0 Then
                        ' Table layout wraps the stem in a document region and a borderless table.
                        ' The id itmstem{item} (itmstem4 for item 4) and the itemSeq attribute
                        ' carry the item sequence. The first row is opened and left open for the
                        ' audio, TTS, number and text cells that follow.
                        builder.Append("<div role=""document"">")
                        builder.Append("<table id=""itmstem")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" class=""ITSStem"" border=""0"" cellspacing=""0"" cellpadding=""0""")
                        ' GetTabIndexAttribute(False) supplies any tab-index attribute for the
                        ' stem table. Table-free output skips it.
                        builder.Append(GetTabIndexAttribute(False))
                        builder.Append(" itemSeq=""")
                        builder.Append(mlngItemSequence)
                        builder.Append(""">")
                        builder.Append(Utility.NewLine)
                        builder.Append("<tr>")
                        builder.Append(Utility.NewLine)
                    Else
                        ' Table-free layout mirrors the same structure with a div styled as a
                        ' table and a div acting as the row. It keeps the same id and itemSeq
                        ' values, so scripts can find the stem the same way in both layouts.
                        builder.Append("<div class=""its-item-table ITSStem"" id=""itmstem")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" itemSeq=""")
                        builder.Append(mlngItemSequence)
                        builder.Append(""">")
                        builder.Append(Utility.NewLine)
                        builder.Append("<div class=""tr"">")
                        builder.Append(Utility.NewLine)
                    End If
                    ' An audioFile attribute adds a cell with the audio button in front of the
                    ' stem text, as a td in table layout or a table-free cell div.
                    strAudioFileGuid = params.Item("audioFile")
                    If Not String.IsNullOrEmpty(strAudioFileGuid) Then
                        If (TestOptions And TestOptionsType.TableFree) = 0 Then
                            builder.Append("<td valign=""top"" class=""ITSStemAudioFileCell"">")
                            builder.Append(GetAudioFileButton(strAudioFileGuid))
                            builder.Append("</td>")
                            builder.Append(Utility.NewLine)
                        Else
                            builder.Append("<div class=""its-item-td ITSStemAudioFileCell"">")
                            builder.Append(GetAudioFileButton(strAudioFileGuid))
                            builder.Append("</div>")
                            builder.Append(Utility.NewLine)
                        End If
                    End If
                    ' The play button calls veltador.TsPlayPart with the argument text supplied by
                    ' the handler. An inline try/catch swallows playback errors, and
                    ' VELTADORStopEvent stops the click from reaching outer handlers. The mouse
                    ' handlers swap among the normal, pressed and hover images, and dragging and
                    ' selection of the image are blocked.
                    If Not String.IsNullOrEmpty(strTTSFunction) Then
                        If (TestOptions And TestOptionsType.TableFree) = 0 Then
                            builder.Append("<td valign=""top"" class=""ITSStemTTSCell"">")
                            builder.Append("<img src=""")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append(""" class=""ITSStemTTS"" onclick=""try { veltador.TsPlayPart(")
                            builder.Append(strTTSFunction)
                            builder.Append("); } catch(e) {} return veltador.VELTADORStopEvent(event, window);"" onmousedown=""this.src='")
                            builder.Append(IMG_TTSPLAY_DOWN)
                            builder.Append("';"" onmouseover=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" onmouseout=""this.src='")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append("';"" onmouseup=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);""></td>")
                            builder.Append(Utility.NewLine)
                        Else
                            ' The table-free variant writes the same image and handlers inside a
                            ' div cell instead of a td.
                            builder.Append("<div class=""its-item-td ITSStemTTSCell"">")
                            builder.Append("<img src=""")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append(""" class=""ITSStemTTS"" onclick=""try { veltador.TsPlayPart(")
                            builder.Append(strTTSFunction)
                            builder.Append("); } catch(e) {} return veltador.VELTADORStopEvent(event, window);"" onmousedown=""this.src='")
                            builder.Append(IMG_TTSPLAY_DOWN)
                            builder.Append("';"" onmouseover=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" onmouseout=""this.src='")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append("';"" onmouseup=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);""></div>")
                            builder.Append(Utility.NewLine)
                        End If
                    End If

                    ' Stem numbers are skipped for Display, ReadingPassage and Custom items. The
                    ' comparison is ordinal and case-sensitive, so the same names with other
                    ' casing are still numbered.
                    If StemNumbering AndAlso
                            Not mstrItemType.Equals("Display", StringComparison.Ordinal) AndAlso
                            Not mstrItemType.Equals("ReadingPassage", StringComparison.Ordinal) AndAlso
                            Not mstrItemType.Equals("Custom", StringComparison.Ordinal) Then

                        ' A number is shown when every item is numbered individually, or when
                        ' items are grouped and numbering is per group. Group numbering on
                        ' ungrouped items shows none.
                        If (ITSStemSequence = StemSequenceFormat.EnumIndividual) OrElse
                                (mblnGroupedItems AndAlso ITSStemSequence = StemSequenceFormat.EnumGroup) Then

                            If (TestOptions And TestOptionsType.TableFree) = 0 Then
                                builder.Append("<td valign=""top"" class=""ITSStemSequence"">")
                                ' Each %seq% in the configured format is replaced with the item
                                ' number. A format of '%seq%.' and item number 3 produce a cell
                                ' containing '3.'.
                                builder.Append(ITSStemFormat.Replace("%seq%", mlngItemNumber.ToString()))
                                builder.Append("</td>")
                                builder.Append(Utility.NewLine)
                                ' In vertical layout the row ends after the number cell and a new
                                ' row starts, so the stem text sits in the row below the number
                                ' instead of beside it.
                                If ITSStemLayout = StemSequenceLayout.Vertical Then
                                    builder.Append("</tr>")
                                    builder.Append(Utility.NewLine)
                                    builder.Append("<tr>")
                                    builder.Append(Utility.NewLine)
                                End If
                            Else
                                ' Table-free output has no rows to split, so vertical layout uses
                                ' the stacking cell class instead of closing a row.
                                If ITSStemLayout = StemSequenceLayout.Vertical Then
                                    builder.Append("<div class=""its-item-td-stack ITSStemSequence"">")
                                Else
                                    builder.Append("<div class=""its-item-td ITSStemSequence"">")
                                End If
                                builder.Append(ITSStemFormat.Replace("%seq%", mlngItemNumber.ToString()))
                                builder.Append("</div>")
                                builder.Append(Utility.NewLine)
                            End If
                        End If
                    End If

                    ' start a cell in the question table for the stem text
                    If (TestOptions And TestOptionsType.TableFree) = 0 Then
                        ' The stem text cell is opened and left open. The stem text, and the
                        ' closing cell, row and table tags, come from later output.
                        builder.Append("<td valign=""top"" class=""ITSStemText"">")
                    Else
                        builder.Append("<div class=""its-item-td ITSStemText"">")
                    End If
                End If

                ' this is to assure that the itemresponse hidden input element
                ' gets output even when there are no multiple choice options
                ' shown on the screen
                If mblnOutputHiddenInput Then
                    ' Passage select and passage highlight items get their R{item} hidden response
                    ' here, because they may never render a multiple choice option that would
                    ' write it. The input goes into mstrPageResponses, not the returned HTML.
                    ' Clearing the flag stops any later part from writing a second R input for the
                    ' item.
                    If mstrItemType.Equals("PassageSelect", StringComparison.Ordinal) OrElse
                            mstrItemType.Equals("PassageHighlight", StringComparison.Ordinal) Then

                        mstrPageResponses.Append("<input name=""R")
                        mstrPageResponses.Append(mlngItemSequence)
                        mstrPageResponses.Append("""")
                        mstrPageResponses.Append(" type=""hidden""  value=""")
                        ' The saved answer is attribute-encoded, so quotes or angle brackets in it
                        ' cannot end the value attribute early.
                        mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                        mstrPageResponses.Append(""">")
                        mstrPageResponses.Append(Utility.NewLine)

                        mblnOutputHiddenInput = False

                        ' Highlight items also carry their saved highlights, attribute-encoded, in
                        ' a separate PH{item} hidden input next to the response.
                        If mstrItemType.Equals("PassageHighlight", StringComparison.Ordinal) Then
                            mstrPageResponses.Append("<input name=""PH")
                            mstrPageResponses.Append(mlngItemSequence)
                            mstrPageResponses.Append("""")
                            mstrPageResponses.Append(" type=""hidden""  value=""")
                            mstrPageResponses.Append(HtmlAttributeEncode(mstrItemPassageHighlights))
                            mstrPageResponses.Append(""">")
                            mstrPageResponses.Append(Utility.NewLine)

                            mblnOutputHiddenInput = False
                        End If
                    End If
                End If

            Case ItemPartType.EnumMCTable
                ' The table always gets the its-mtable class, with any class value from params
                ' appended after a space, for example its-mtable wide.
                builder.Append("<table class=""its-mtable")
                If Not String.IsNullOrEmpty(params.Item("class")) Then
                    builder.Append(" ")
                    builder.Append(params.Item("class"))
                End If
                builder.Append("""")
                Dim i As Integer
                Dim numTagsInElement As Integer = params.Count

                ' Every other attribute is copied through verbatim, except class (already merged
                ' above) and partid. The loop walks indexes 0 through params.Count, and the
                ' empty-name check skips any index that yields no key.
                For i = 0 To numTagsInElement
                    Dim attributeName As String = params.Key(i)
                    Dim attributeValue As String = params.Item(attributeName)
                    ' Skip class and parition because it is handled above.
                    If Not String.IsNullOrEmpty(attributeName) AndAlso
                        Not attributeName.Equals("class", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not attributeName.Equals("partid", StringComparison.OrdinalIgnoreCase) Then
                        builder.Append($" {attributeName}=""{attributeValue}""")
                    End If
                Next
                ' The table start tag is closed, and the column and row parts that follow add the
                ' header and body content.
                builder.Append(">")
                builder.Append(Utility.NewLine)

            Case ItemPartType.EnumMCTableCol
                ' The column counter numbers the header ids and the label placeholders of this
                ' table. The option branch also reads it when it builds aria-labelledby lists, so
                ' it must reflect the columns emitted so far.
                mintMCColumn += 1
                ' mstrMCColElement chooses th or td for the column. Each option resets it to td,
                ' so only columns rendered before the first option of a row can be headers.
                builder.Append($"<{mstrMCColElement} class=""its-mcol")
                If Not String.IsNullOrEmpty(params.Item("class")) Then
                    builder.Append(" ")
                    builder.Append(params.Item("class"))
                End If
                builder.Append("""")
                ' Header columns get the id a{item}0y-{column}, for example a70y-2 for item 7,
                ' column 2, with scope col. Option inputs later list these ids in aria-labelledby,
                ' so screen readers announce the column heading for each choice.
                If mstrMCColElement.Equals("th", StringComparison.OrdinalIgnoreCase) Then
                    builder.Append($" id=""a{mlngItemSequence}0y-{mintMCColumn}"" scope=""col""")
                End If
                Dim i As Integer
                Dim numTagsInElement As Integer = params.Count
                ' Same attribute copy as the table part: class and partid are left out, and empty
                ' names are skipped.
                For i = 0 To numTagsInElement
                    Dim attributeName = params.Key(i)
                    Dim attributeValue = params.Item(attributeName)
                    ' Skip class and partition because it is handled above.
                    If Not String.IsNullOrEmpty(attributeName) AndAlso
                            Not attributeName.Equals("class", StringComparison.OrdinalIgnoreCase) AndAlso
                            Not attributeName.Equals("partid", StringComparison.OrdinalIgnoreCase) Then
                        builder.Append($" {attributeName}=""{attributeValue}""")
                    End If
                Next
                builder.Append(">")
                ' The placeholder marks where a column label may begin. The row branch strips such
                ' placeholders, while the option row branch turns them into label elements tied to
                ' that option's input. The column element itself stays open for its content.
                builder.Append($"%mcollabelbegin-{mintMCColumn}%")

            Case ItemPartType.EnumMCTableRow
                ' The row template is copied into sb here. The ItemPartTemplate key is removed
                ' from params below, so the template is not written out as an attribute.
                Dim sb As New System.Text.StringBuilder(params.Item("ItemPartTemplate"))
                ' The row type is kept in a field. It decides the thead or tfoot wrapper and the
                ' its-mrow-{type} class, so type 'Header' gives its-mrow-header inside a thead.
                mstrMCRowType = params.Item("type")
                If mstrMCRowType.Equals("header", StringComparison.OrdinalIgnoreCase) Then
                    builder.Append("<thead>")
                ElseIf mstrMCRowType.Equals("footer", StringComparison.OrdinalIgnoreCase) Then
                    builder.Append("<tfoot>")
                End If
                builder.Append($"<tr class=""its-mrow-{mstrMCRowType.ToLowerInvariant()}")
                If Not String.IsNullOrEmpty(params.Item("class")) Then
                    builder.Append($" {params.Item("class")}")
                End If
                builder.Append($"""")
                ' Removing the template before the attribute loop keeps the whole row template
                ' from being written out as an attribute value.
                params.Remove("ItemPartTemplate")
                Dim i As Integer
                Dim numTagsInElement As Integer = params.Count
                ' Other attributes are copied except class and partid. The loop walks indexes 0
                ' through Count, and names that come back empty are skipped.
                For i = 0 To numTagsInElement
                    Dim attributeName As String = params.Key(i)
                    Dim attributeValue As String = params.Item(attributeName)
                    ' Skip class and partition because it is handled above.
                    If Not String.IsNullOrEmpty(attributeName) AndAlso
                        Not attributeName.Equals("class", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not attributeName.Equals("partid", StringComparison.OrdinalIgnoreCase) Then
                        builder.Append($" {attributeName}=""{attributeValue}""")
                    End If
                Next
                builder.Append(">")
                builder.Append(Utility.NewLine)

                ' For row TTS the handler receives True and intOptionSequence. This branch never
                ' assigns intOptionSequence, so the value passed is 0.
                Dim mrowTtsText As String = String.Empty
                If EnableTextToSpeech Then
                    Dim strText As String = params.Item("TTS")
                    If Not String.IsNullOrEmpty(strText) Then
                        RaiseEvent AddTextToSpeechString(strText, True, intOptionSequence, mrowTtsText, mlngItemSequence)
                    End If
                End If

                ' Determine number of columns for row layout.
                Dim contentCellCount As Integer = 3
                ' contentCellCount is how many selector cells the header or spacer cell has to
                ' span. It is 3 in table layout or 1 in table-free layout, plus one when row text
                ' is enabled. Table layout with row text gives 4; table-free with row text gives
                ' 2.
                If (TestOptions And TestOptionsType.TableFree) <> 0 Then
                    contentCellCount = 1
                End If
                ' The row text flag is checked with an equality mask, so only that bit of
                ' TestOptions counts here.
                If (TestOptions And TestOptionsType.MCRowTextEnabled) = TestOptionsType.MCRowTextEnabled Then
                    contentCellCount += 1
                End If

                ' Add required tts for row content
                If Not String.IsNullOrEmpty(mrowTtsText) Then
                    ' Row-level TTS gets its own cell ahead of the selector cells, using the
                    ' element name in mstrMCColElement, th or td, so it lines up with the column
                    ' cells.
                    builder.Append($"<{mstrMCColElement} valign=""top"" class=""its-mrow-tts"">")
                    builder.Append($"<img src=""{IMG_TTSPLAY}"" class=""ITSMCOptionTTS"" onclick=""try {{ veltador.TsPlayPart({mrowTtsText}); }} catch(e) {{}} return veltador.VELTADORStopEvent(event, window);"" onmousedown= ""this.src='{IMG_TTSPLAY_DOWN}';"" onmouseover=""this.src='{IMG_TTSPLAY_OVER}';"" onmouseout=""this.src='{IMG_TTSPLAY}';"" onmouseup=""this.src='{IMG_TTSPLAY_OVER}';"" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">")
                    builder.Append($"</{mstrMCColElement}>{Utility.NewLine}")
                End If

                ' add the select (or table free row) column for the accessibility header row.
                If mstrMCRowType.Equals("header", StringComparison.OrdinalIgnoreCase) Then
                    Dim columnHeaderText As String = String.Empty
                    ' Header rows put the localized 'Options' prompt under id a{item}0y-0 as
                    ' visually hidden text, so the selector columns also have an accessible
                    ' header. Other rows get an empty cell spanning the same number of columns.
                    columnHeaderText = GetVELTADORPrompt("mrow-optiontext", "Options")
                    builder.Append($"<{mstrMCColElement} id=""a{mlngItemSequence}0y-0"" colspan=""{contentCellCount}"" class=""its-mcol-selectorcells"" scope=""col""><span class=""its-item-visually-hidden"">{columnHeaderText}</span></{mstrMCColElement}>")
                Else
                    ' Non-header rows still need a cell spanning the selector columns, so the
                    ' row's template cells line up under the right headers.
                    builder.Append($"<{mstrMCColElement} colspan=""{contentCellCount}"" class=""its-mcol-selectorcells""></{mstrMCColElement}>")
                End If
                ' Remove the column label placeholders from the row template.
                Dim htmlString As String = sb.ToString()
                ' lastIndex is where the next search begins. It moves forward past each
                ' placeholder that has been handled.
                Dim lastIndex As Integer = 0
                Dim startingIndex As Integer

                Do
                    ' The scan reads the unchanged template text in htmlString, while replacements
                    ' go into sb, so the search positions stay valid as sb shrinks.
                    startingIndex = htmlString.IndexOf("%mcollabelbegin-", lastIndex, StringComparison.Ordinal)
                    If startingIndex >= 0 Then
                        ' 16 is the length of '%mcollabelbegin-', so startingIndex moves onto the
                        ' first digit. If '%mcollabelbegin-3%' starts at index 10, the digits
                        ' start at 26, the closing % sits at 27, and the number read is 3.
                        startingIndex += 16
                        Dim endIndex As Integer = htmlString.IndexOf("%", startingIndex, StringComparison.Ordinal)
                        ' If no closing % follows, IndexOf returns -1, which is not greater than
                        ' the start, and the scan stops before reading a substring. A number that
                        ' is not an integer makes Convert.ToInt32 throw.
                        If endIndex <= startingIndex Then
                            Exit Do
                        End If
                        Dim number As Integer = Convert.ToInt32(htmlString.Substring(startingIndex, endIndex - startingIndex))
                        ' Both the begin and end markers for that column number are removed
                        ' everywhere in sb. A repeated placeholder with the same number is
                        ' therefore already gone when the scan reaches it.
                        sb.Replace($"%mcollabelbegin-{number}%", "").Replace($"%mcollabelend-{number}%", "")
                        ' Searching resumes just after the closing %. Each placeholder in the
                        ' original text is visited once, and the loop ends when IndexOf finds no
                        ' more.
                        lastIndex = endIndex + 1
                    End If
                Loop While startingIndex >= 0

                ' The cleaned template, holding the row's own cells, is appended after the
                ' selector spacer cell.
                builder.Append(sb)

            Case ItemPartType.EnumMCOptionGroup
                ' Each option group raises the group number. Option inputs are named
                ' I{item}-G{group} once it is above 0, and browsers treat radio buttons with
                ' different names as separate sets, so one choice can be made in each group.
                mintMCGroupNumber += 1
                ' The random-options flag is cleared at the start of each new group.
                mblnRandomOptions = False

            Case ItemPartType.EnumMCOption
                ' mcOptionLabel receives the separator text shown after the option number.
                ' mcOptionMarker starts as Radio until the answer-count rules pick the marker
                ' style.
                Dim mcOptionLabel As String = String.Empty
                ' builder2 is where the marker, label and separator cells are written. It is the
                ' returned builder in horizontal layout and the vertical footer builder in
                ' vertical layout. It is assigned only on the ITS path.
                Dim builder2 As StringBuilder = Nothing
                Dim mcOptionMarker As MCOptionMarker = MCOptionMarker.Radio

                ' Retrieve Parts into local string builder to handle special cases
                ' in Rows, Vertical Layout, Cells, NoSpecialLayout, strikeouts, stats, etc.
                Dim strItemPart As New Text.StringBuilder(params.Item("ItemPartTemplate"))
                ' val and label are optional overrides; when they are empty, SEQ and ORIGINALSEQ
                ' supply them below. attributeSequenceNumber is the value submitted and compared
                ' with saved answers. attributeSelectorValue goes into the OL attribute of the
                ' hidden response.
                Dim attributeSequenceNumber As String = params.Item("val")
                Dim attributeLabel As String = params.Item("label")
                Dim label As String = attributeLabel
                Dim attributeSelectorValue As String = attributeSequenceNumber
                ' Whether strikeout is enabled comes from ITSMCOptionStrikeoutLocation. The
                ' placement checks further down read mudtMCOptionStrikeoutLocation instead.
                Dim effectiveStrikeoutLocation As MCOptionStrikeoutLocation = ITSMCOptionStrikeoutLocation
                ' This step is performed to avoid using initialized local variables before they are set.
                Dim strikeoutBuilder As New StringBuilder()
                ' Resets the row type and the column element left behind by table row or header
                ' parts, so every option cell below is a td.
                mstrMCRowType = "selector"
                ' The mblnIsMCRow assignment that follows parses as (mblnDomc = False) AndAlso
                ' (template length <> 0). The option is rendered as an its-mrow table row only
                ' when DOMC is off and a non-empty template was passed.
                mstrMCColElement = "td"
                ' Pack action calls the MCOptionPart method with an option template that only has the closing li tag
                ' All other uses of the MOPtionPart method present the full template for the option part.
                mblnIsMCRow = mblnDomc = False AndAlso Not strItemPart.Length = 0

                ' Track the current option number or sequence
                mlngOptionCount += 1

                ' *****************************************************************************************************************************************
                ' *        Special handling for vertical layout, layout without special marking, and a no special style.
                ' *          Mark the correct answer only shows one correct answer, so all layout adjustment are ignored.
                ' *        TTS is handled separately from other cells that reside within the question text cell 
                ' *        which are handled as normal cells.
                ' *        There are a number of optional cells in the Option list template based on style options
                ' *          bigmarker, strikeouts, accomodation hints, answer confidence
                ' *          and TTS that are handled separately.
                ' *        These options apply to either vertical or horizontal layouts
                ' *****************************************************************************************************************************************
                If mudtTarget = TargetType.EnumITS Then
                    ' *****************************************************************************************************************************************
                    ' *        Add the splitter if needed
                    ' *****************************************************************************************************************************************
                    If (mintSplitterLocation = 0) AndAlso
                        (mstrItemType.Equals("MultipleChoice", StringComparison.OrdinalIgnoreCase)) Then
                        ' A MultipleChoice item with no splitter yet takes the configured
                        ' MultipleChoiceSplitter. A value of 0 or less writes nothing. Any
                        ' non-zero value is stored, so later options of the item stop trying; a
                        ' stored 0 means every option checks again.
                        mintSplitterLocation = MultipleChoiceSplitter
                        If mintSplitterLocation > 0 Then
                            ' The splitter is rendered into its own builder and then appended
                            ' ahead of this option's markup.
                            Dim splitterBuilder As New StringBuilder()
                            ApplySplitter(mintSplitterLocation, splitterBuilder)
                            builder.Append(splitterBuilder.ToString())
                        End If
                    End If
                    ' *****************************************************************************************************************************************
                    ' *        Determine how we should display the option based on ITSMCOptionLayout
                    ' *****************************************************************************************************************************************
                    If Not mblnIsMCRow AndAlso ((mdirCurrentDirective = ItemDirective.MultipleChoiceRow) OrElse (params.Item("LAYOUT").Equals("VERTICAL", StringComparison.OrdinalIgnoreCase))) Then
                        'vertical layout
                        mblnMCOptionIsVertical = True
                        'create a string builder for the footer content 
                        msbMCVerticalFooter = New StringBuilder
                        ' Vertical layout applies when the option is not an its-mrow row and
                        ' either a MultipleChoiceRow part set the directive or LAYOUT is VERTICAL.
                        ' A fresh footer builder is made for every option, and all builder2 output
                        ' for this option goes there rather than into the returned string.
                        builder2 = msbMCVerticalFooter
                    Else
                        'horizontal layout
                        msbMCVerticalFooter = Nothing
                        ' Horizontal layout clears the footer field, so no vertical content from
                        ' an earlier option remains. builder2 then points at the returned builder.
                        mblnMCOptionIsVertical = False
                        ' Set output to main builder
                        builder2 = builder
                    End If

                    ' *****************************************************************************************************************************************
                    ' *        Determine if and how the label text and options are seperated via layout
                    ' *****************************************************************************************************************************************
                    If Not mblnIsMCRow AndAlso
                            Not (mblnDisableOptionNumbers) AndAlso
                            (mblnMCOptionIsVertical) Then
                        ' For vertical or set layouts
                        mcOption = ITSMCRowLabelText
                        ' Numbered vertical options use the row label text and separator settings.
                        ' Every other case uses the option settings, switching to the essay select
                        ' variants when the item contains an essay select.
                        mcOptionLabel = ITSMCRowLabelSeparator
                    Else
                        If Not (mblnEssaySelectExist) Then
                            mcOption = ITSMCOptionLabelText
                            mcOptionLabel = ITSMCOptionLabelSeparator
                        Else
                            mcOption = ITSESOptionLabelText
                            mcOptionLabel = ITSESOptionLabelSeparator
                        End If
                    End If

                    ' *****************************************************************************************************************************************
                    ' *        Determine the option's sequence number
                    ' *****************************************************************************************************************************************
                    If Utility.IsStringNumeric(params.Item("SEQ"), Nothing) Then
                        ' SEQ is the displayed position of the option. It also supplies the
                        ' submitted value when no val attribute was given. If SEQ is not numeric,
                        ' intOptionSequence stays 0 for the rest of the call.
                        intOptionSequence = Convert.ToInt32(params.Item("SEQ"))
                        If String.IsNullOrEmpty(attributeSequenceNumber) Then
                            attributeSequenceNumber = intOptionSequence.ToString()
                        End If
                    End If
                    ' The original sequence defaults to the displayed one. It is only different
                    ' when an ORIGINALSEQ attribute is given.
                    Dim currentOriginalSeq As Integer = intOptionSequence
                    If Utility.IsStringNumeric(params.Item("ORIGINALSEQ"), Nothing) Then
                        currentOriginalSeq = Convert.ToInt32(params.Item("ORIGINALSEQ"))
                    End If

                    ' Without a val attribute, the OL selector value falls back to the original
                    ' sequence, not the displayed one.
                    If String.IsNullOrEmpty(attributeSelectorValue) Then
                        attributeSelectorValue = currentOriginalSeq.ToString()
                    End If


                    If Not (String.IsNullOrEmpty(attributeLabel)) Then
                        ' A non-empty label attribute is used as is, for both the displayed and
                        ' the original label. It also flags the item as having custom labels.
                        mblnMCHasCustomLabel = True

                    Else
                        ' attributeLabel follows the displayed sequence. Letters come from
                        ' character code 64 plus the sequence, so 1 gives 'A' and 3 gives 'C'.
                        ' Number labels use the digits, and NoLabel keeps the empty label
                        ' attribute. A sequence of 0 yields '@'.
                        Select Case mcOption
                            Case MCOptionLabelText.Letter, MCOptionLabelText.Icon
                                attributeLabel = Convert.ToChar(64 + intOptionSequence)
                            Case MCOptionLabelText.Number
                                attributeLabel = intOptionSequence.ToString()
                            Case MCOptionLabelText.NoLabel
                                Exit Select
                            Case Else
                                attributeLabel = Convert.ToChar(64 + intOptionSequence)
                        End Select

                        ' label follows the original sequence in the same way. With SEQ 2,
                        ' ORIGINALSEQ 4 and Letter labels, attributeLabel is 'B' while label is
                        ' 'D'.
                        Select Case mcOption
                            Case MCOptionLabelText.NoLabel
                                Exit Select
                            Case MCOptionLabelText.Letter, MCOptionLabelText.Icon
                                label = Convert.ToChar(64 + currentOriginalSeq)
                            Case MCOptionLabelText.Number
                                label = currentOriginalSeq.ToString()
                            Case Else
                                label = Convert.ToChar(64 + currentOriginalSeq)
                        End Select
                    End If

                    ' *****************************************************************************************************************************************
                    ' *        Set DOMC button text from language file
                    ' *****************************************************************************************************************************************
                    If mblnDomc Then

                        ' The DOMC Yes and No buttons carry the option sequence as their value,
                        ' with captions from the localized prompts. The builder is replaced for
                        ' every option, so the field holds only the buttons of the option rendered
                        ' most recently.
                        msbMCDomcButtons = New StringBuilder()
                        msbMCDomcButtons.Append("<div class=""ITSDOMCButtons""><button class=""ITSDOMCYesButton"" value=""")
                        msbMCDomcButtons.Append(intOptionSequence)
                        msbMCDomcButtons.Append(""">")
                        msbMCDomcButtons.Append(GetVELTADORPrompt("DOMCYes", "Yes"))
                        msbMCDomcButtons.Append("</button>")
                        msbMCDomcButtons.Append("<button class=""ITSDOMCNoButton"" value=""")
                        msbMCDomcButtons.Append(intOptionSequence)
                        msbMCDomcButtons.Append(""">")
                        msbMCDomcButtons.Append(GetVELTADORPrompt("DOMCNo", "No"))
                        msbMCDomcButtons.Append("</button></div>")

                    End If

                    ' *****************************************************************************************************************************************
                    ' *        Output Options
                    ' *****************************************************************************************************************************************
                    ' *****************************************************************************************************************************************
                    ' *      Strikeout
                    ' *****************************************************************************************************************************************
                    Dim answerValue As String = Nothing

                    ' Strikeout markup is assembled in strikeoutBuilder. It is emitted later at
                    ' the cell position the strikeout location selects, or saved for after the
                    ' text.
                    If effectiveStrikeoutLocation <> MCOptionStrikeoutLocation.EnumDisabled Then

                        ' The option's displayed label, for example 'B', is what replaces
                        ' %optionNumber% in the accessible texts.
                        Dim strMcOption As String = attributeLabel 'Also known as strNewOption
                        ' Button images and accessible texts come from the ITSMCOptionStrikeout
                        ' style. The text defaults contain %optionNumber%, so option B reads
                        ' 'Strikeout/Eliminate B text'.
                        Dim eliminateButtonGraphicUrl As String = GetStyleAttribute("ITSMCOptionStrikeout", "eliminate-graphic", "")
                        Dim restoreButtonGraphicUrl As String = GetStyleAttribute("ITSMCOptionStrikeout", "restore-graphic", "")
                        Dim eliminateAriaLabel As String = TranslateStringUrl(GetStyleAttribute("ITSMCOptionStrikeout", "eliminate-text", "Strikeout/Eliminate %optionNumber% text"))
                        Dim restoreAriaLabel As String = TranslateStringUrl(GetStyleAttribute("ITSMCOptionStrikeout", "restore-text", "Strikeout/Restore %optionNumber% text"))
                        Dim eliminateGraphicUrl As String = String.Empty
                        Dim restoreGraphicUrl As String = String.Empty

                        ' When the style gives no graphic, or only whitespace, built-in
                        ' prohibition-sign images are used for the eliminate and restore faces.
                        If Not String.IsNullOrWhiteSpace(eliminateButtonGraphicUrl) Then
                            eliminateGraphicUrl = TranslateImageUrl(eliminateButtonGraphicUrl)
                        Else
                            eliminateGraphicUrl = "images/Strikeout/ProhibitionSign2.svg"
                        End If

                        If Not String.IsNullOrWhiteSpace(restoreButtonGraphicUrl) Then
                            restoreGraphicUrl = TranslateImageUrl(restoreButtonGraphicUrl)
                        Else
                            restoreGraphicUrl = "images/Strikeout/ProhibitionSign2-pressed.svg"
                        End If

                        ' A separate td is used for its-mrow rows, and in table layout unless the
                        ' strikeout goes after the text. Otherwise the same button is written
                        ' inline in a span styled as a cell.
                        If (mblnIsMCRow OrElse ((TestOptions And TestOptionsType.TableFree) = 0 AndAlso mudtMCOptionStrikeoutLocation <> MCOptionStrikeoutLocation.AfterText)) Then

                            ' Write the <td> tag
                            Dim itsMcolClass As String = ""
                            ' Inside its-mrow rows the cell also gets the its-mcol class, so it is
                            ' styled like the template's column cells.
                            If mblnIsMCRow Then itsMcolClass = " its-mcol"
                            strikeoutBuilder.Append($"<td class=""ITSMCOptionStrikeout{itsMcolClass}"">{Utility.NewLine}")

                            ' Write strikeout button
                            strikeoutBuilder.Append($"<button class=""strikeout-btn"" type=""button"" aria-pressed=""false"" strikeout=""{mlngItemSequence},{intOptionSequence}"">{Utility.NewLine}")
                            ' The button's strikeout attribute carries 'item,option', for example
                            ' '5,3' for item 5, option 3, and aria-pressed starts false. The
                            ' strikeout-yes span holds the eliminate face and the strikeout-no
                            ' span the restore face, each an image plus a visually hidden text.
                            strikeoutBuilder.Append($"<span class=""strikeout-yes"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<img class=""strikeout-icon"" src=""{eliminateGraphicUrl}"" alt="""" aria-hidden=""true"" onerror=""return VELTADORStaticImageError(this.src);"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-btn-label its-item-visually-hidden"">{eliminateAriaLabel}</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-no"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<img class=""strikeout-icon"" src=""{restoreGraphicUrl}"" alt="""" aria-hidden=""true"" onerror=""return VELTADORStaticImageError(this.src);"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-btn-label its-item-visually-hidden"">{restoreAriaLabel}</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</button>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</td>{Utility.NewLine}")
                        Else
                            '********* This outputs a control that looks like the strikeout button, but is placed inline with the label
                            ' Write strikeout button
                            strikeoutBuilder.Append($"<span class=""its-item-td ITSMCOptionStrikeout"">{Utility.NewLine}")
                            ' The inline variant writes the same button, with the same strikeout
                            ' attribute and faces, inside a span instead of a td.
                            strikeoutBuilder.Append($"<button class=""strikeout-btn"" type=""button"" aria-pressed=""false"" strikeout=""{mlngItemSequence},{intOptionSequence}"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-yes"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<img class=""strikeout-icon"" src=""{eliminateGraphicUrl}"" alt="""" aria-hidden=""true"" onerror=""return VELTADORStaticImageError(this.src);"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-btn-label its-item-visually-hidden"">{eliminateAriaLabel}</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span Class=""strikeout-no"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<img Class=""strikeout-icon"" src=""{restoreGraphicUrl}"" alt="""" aria-hidden=""True"" onerror=""return VELTADORStaticImageError(this.src);"">{Utility.NewLine}")
                            strikeoutBuilder.Append($"<span class=""strikeout-btn-label its-item-visually-hidden"">{restoreAriaLabel}</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</span>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</button>{Utility.NewLine}")
                            strikeoutBuilder.Append($"</span>{Utility.NewLine}")
                        End If

                        ' Insert option number for strikeout label
                        strikeoutBuilder.Replace("%optionNumber%", strMcOption)

                        ' Strikeout div/td Created behind the scenes if needed.
                        If (mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterText) Then
                            ' For AfterText, %optionNumber% has already been replaced. The HTML is
                            ' stored in mstrSavedStrikeoutHtml instead of being emitted, and
                            ' strikeoutBuilder is reset so the placement appends below write
                            ' nothing. The extra </div> closes the label-box div that the
                            ' table-free label cell opens for AfterText on numbered, horizontal,
                            ' non-row options.
                            If (TestOptions And TestOptionsType.TableFree) <> 0 AndAlso
                                Not mblnDisableOptionNumbers AndAlso
                                Not mblnIsMCRow AndAlso
                                Not mblnMCOptionIsVertical Then
                                strikeoutBuilder.Append("</div>")
                            End If
                            ' Save created strikeout html for later use in the option.
                            mstrSavedStrikeoutHtml = strikeoutBuilder.ToString
                            'Reset strikeout html to default state
                            strikeoutBuilder = New StringBuilder()
                        End If
                    End If

                    ' *****************************************************************************************************************************************
                    ' *      SHOW STATISTICS for percentages
                    ' *****************************************************************************************************************************************
                    ' the user of the script can add options to the <ItemPart Action="OptionList" for displaying the statistics
                    ' Created Div Statistic structure
                    If mblnShowStats Then
                        ' The statistic is the GetVariable handler's result for ItemStats("",
                        ' "<option value>"), and an empty result shows as 0. One value feeds the
                        ' label text, the meter value and the gauge width, so 40 draws a 40% bar
                        ' and reads '40%'.
                        Dim percentageSymbol As String = TranslateStringUrl(GetStyleAttribute("ITSMCStatistics", "meter-prefix", ""))
                        Dim meterPostfix As String = TranslateStringUrl(GetStyleAttribute("ITSMCStatistics", "meter-postfix", ""))
                        Dim meterTooltip As String = TranslateStringUrl(GetStyleAttribute("ITSMCStatistics", "meter-tooltip", ""))
                        ' The meter bounds default to 0 and 100, with low and high equal to those
                        ' bounds and optimum 75, unless the ITSMCStatistics style overrides them.
                        Dim minVal As String = GetStyleAttribute("ITSMCStatistics", "min", "0")
                        Dim maxVal As String = GetStyleAttribute("ITSMCStatistics", "max", "100")
                        Dim lowVal As String = GetStyleAttribute("ITSMCStatistics", "low", minVal)
                        Dim highVal As String = GetStyleAttribute("ITSMCStatistics", "high", maxVal)
                        Dim optimumVal As String = GetStyleAttribute("ITSMCStatistics", "optimum", "75")
                        Dim mcNeedCellTag As String = "div"
                        Dim ItemStats As String = String.Empty
                        Dim strUnfilledStatistics As New StringBuilder
                        RaiseEvent GetVariable($"ItemStats("""", ""{attributeSequenceNumber}"")", ItemStats)
                        If String.IsNullOrEmpty(ItemStats) Then
                            ItemStats = "0"
                        End If
                        ' Determine if td, cell tag is needed.
                        If ((TestOptions And TestOptionsType.TableFree) = 0) AndAlso (Not mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterText) Then
                            ' A td is used in table layout unless the strikeout goes after the
                            ' text. Otherwise a div is used, matching the strikeout cell choice.
                            mcNeedCellTag = "td"
                        End If
                        strUnfilledStatistics.Append($"<{mcNeedCellTag} class=""its-item-td ITSMCStatistics"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("<div class=""its-meter-container"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        ' The label, meter and hidden text share ids of the form
                        ' its-meter-{item}-{option}. The meter's aria-labelledby points at the
                        ' hidden prefix, value and postfix text.
                        strUnfilledStatistics.Append($"<label id=""its-meter-{mlngItemSequence}-{intOptionSequence}-label"" for=""its-meter-{mlngItemSequence}-{intOptionSequence}"">{ItemStats}%</label>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<meter id=""its-meter-{mlngItemSequence}-{intOptionSequence}"" title=""{meterTooltip}"" aria-labelledby=""its-meter-{mlngItemSequence}-{intOptionSequence}-text"" optimum=""{optimumVal}"" max=""{maxVal}"" min=""{minVal}"" value=""{ItemStats}"" high=""{highVal}"" low=""{lowVal}"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("<div class=""meter-gauge"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<span style=""width: {ItemStats}%;"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<span class=""its-item-visually-hidden"" id=""its-meter-{mlngItemSequence}-{intOptionSequence}-text"">")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<span class=""its-meter-prefix"">{percentageSymbol}</span>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<span class=""its-meter-value"">{ItemStats}</span>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"<span class=""its-meter-postfix"">{meterPostfix}</span>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("</span>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("</span>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("</div>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("</meter>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append("</div>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        strUnfilledStatistics.Append($"</{mcNeedCellTag}>")
                        strUnfilledStatistics.Append(Utility.NewLine)
                        ' The statistics HTML is only saved in a field here. Nothing is appended
                        ' to the returned builder or builder2 for it.
                        mstrSavedStatsHtml = strUnfilledStatistics.ToString()
                    End If

                    ' Essay select options are matched by OPTIONVALUE against the saved option
                    ' value, using an ordinal comparison, instead of by sequence number.
                    If mblnEssaySelectExist Then
                        ' let's set the item's option value for comparison to the student's saved response later
                        answerValue = params.Item("OPTIONVALUE")
                    End If


                    If mblnEssaySelectExist Then
                        If answerValue IsNot Nothing AndAlso (answerValue.Equals(mstrItemOptionValue, StringComparison.Ordinal)) Then
                            booAnswerValue = True
                        End If
                    Else
                        ' are there saved responses 
                        ' - or could this be a reposition that is setting the answers?
                        For intAnswerIndex = 0 To mstrItemAnswers.GetUpperBound(0)
                            ' A saved answer entry may carry extra data after a '|', and only the
                            ' part before it is compared with attributeSequenceNumber. With saved
                            ' entries {'3|x'}, option value '3' is marked. A '|' at position 0
                            ' does not count as a separator, so the whole entry is compared. The
                            ' first match ends the scan.
                            Dim intPos2 As Integer = mstrItemAnswers(intAnswerIndex).IndexOf("|", StringComparison.Ordinal)
                            If intPos2 > 0 Then
                                strAnswer = mstrItemAnswers(intAnswerIndex).Substring(0, intPos2)
                            Else
                                strAnswer = mstrItemAnswers(intAnswerIndex)
                            End If
                            If strAnswer.Length > 0 Then
                                If attributeSequenceNumber.Equals(strAnswer, StringComparison.Ordinal) Then
                                    booAnswerValue = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' if only one answer is allowed set the type of radio button to use
                    If (mlngMaximumAnswersAllowed <= 1) Then
                        ' ** we need to know if an essay is in the item so we know
                        ' **   which of the ESMarker radios to use
                        If Not mblnEssaySelectExist Then
                            ' Single-answer items use the single-choice marker, taken from the
                            ' essay select settings when the item contains an essay select.
                            mcOptionMarker = ITSMCOptionMarkerSingle
                        Else
                            mcOptionMarker = ITSESOptionMarkerSingle
                        End If
                        ' without the form table layout and without deselect use radio buttons,
                        ' otherwise use checkboxes so that the user can deselect an answer by reclicking it
                        If ((mlngPresentationOptions And PresentationOptions.FormWithTables) <> PresentationOptions.FormWithTables) AndAlso (Not ITSMCOptionMarkerDeselect) Then
                            ' Native radio buttons are used only when neither FormWithTables
                            ' presentation nor deselect is on. Otherwise checkboxes let the user
                            ' clear a choice by clicking it again, and an unset marker falls back
                            ' to Radio so its images are still drawn.
                            strType = "radio"
                        Else
                            ' Checkbox markup is used for single-answer items here; single-choice
                            ' handling comes from the marker and page script, not from the input
                            ' type.
                            strType = "checkbox"
                            If mcOptionMarker = MCOptionMarker.EnumNotSet Then mcOptionMarker = MCOptionMarker.Radio
                        End If
                    Else
                        ' there is more than 1 possible answer
                        strType = "checkbox"

                        ' ************* this is answer key code
                        If mblnMarkCorrectAnswer AndAlso Not (String.IsNullOrEmpty(mstrCurrentKey)) Then
                            ' With answer marking on, a page-load call to
                            ' toggleMCOptionSolutionMultiple for this item is added. The IndexOf
                            ' check over the whole script keeps the second and later options from
                            ' adding it again.
                            Dim strCheck As String = "veltador.toggleMCOptionSolutionMultiple(true, " & mlngItemSequence & ");"
                            If mstrPageLoadScript.ToString().IndexOf(strCheck, StringComparison.Ordinal) = -1 Then
                                mstrPageLoadScript.Append(strCheck)
                                mstrPageLoadScript.Append(Utility.NewLine)
                            End If
                        End If

                        If Not mblnEssaySelectExist Then
                            ' Multi-answer items use the multiple-choice marker set, again with
                            ' the essay select variant when needed.
                            mcOptionMarker = ITSMCOptionMarkerMultiple
                        Else
                            mcOptionMarker = ITSESOptionMarkerMultiple
                        End If
                    End If

                    If Not mblnIsMCRow AndAlso mdirCurrentDirective = ItemDirective.MultipleChoiceRow Then
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            ' Options in a MultipleChoiceRow table each open their own cell. The
                            ' id is mcroc{item}{option}, so item 4, option 2 gives mcroc42. The On
                            ' class marks the saved answer, and the cell is left open for the
                            ' option's content.
                            builder.Append("<td id=""mcroc")
                            builder.Append(mlngItemSequence)
                            builder.Append(intOptionSequence)
                            builder.Append(""" class=""")
                            If Not booAnswerValue Then
                                builder.Append("ITSMCRowOptionCell"">")
                            Else
                                builder.Append("ITSMCRowOptionCellOn"">")
                            End If
                            builder.Append(Utility.NewLine)
                        Else
                            ' The table-free variant opens a div cell with the same id and class
                            ' choice.
                            builder.Append("<div id=""mcroc")
                            builder.Append(mlngItemSequence)
                            builder.Append(intOptionSequence)
                            builder.Append(""" class=""its-item-td ")
                            If Not booAnswerValue Then
                                builder.Append("ITSMCRowOptionCell"">")
                            Else
                                builder.Append("ITSMCRowOptionCellOn"">")
                            End If
                            builder.Append(Utility.NewLine)
                        End If
                    End If

                    ' ************* this is answer key code
                    ' if this option is the answer
                    If Not mblnEssaySelectExist AndAlso
                            mblnMarkCorrectAnswer AndAlso
                            Not String.IsNullOrEmpty(mstrCurrentKey) AndAlso
                            Not String.IsNullOrEmpty(mstrCurrentKey) Then
                        ' Only the first ';'-separated group of the key is used. Its ','-separated
                        ' entries are compared, ignoring anything after a '|', so key '2,4;1'
                        ' matches options 2 and 4.
                        Dim Key() As String = mstrCurrentKey.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If Key.Length > 0 Then
                            Dim KeyValue() As String = Key(0).Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            Dim intUpper As Integer = KeyValue.GetUpperBound(0)
                            strAnswer = String.Empty
                            For intKeyIndex = 0 To intUpper
                                Dim intPos2 As Integer = KeyValue(intKeyIndex).IndexOf("|", StringComparison.Ordinal)
                                If intPos2 > 0 Then
                                    strAnswer = KeyValue(intKeyIndex).Substring(0, intPos2)
                                Else
                                    strAnswer = KeyValue(intKeyIndex)
                                End If
                                If strAnswer.Length > 0 Then
                                    If attributeSequenceNumber.Equals(strAnswer, StringComparison.Ordinal) Then
                                        ' A match stores an inline style built from CorrectStyle
                                        ' in strSecondAnswer. That attribute is later appended to
                                        ' this option's label, separator and text elements, and to
                                        ' its input when the saved answer contains a '|'.
                                        strSecondAnswer = " style = """ + CorrectStyle + """"
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' *****************************************************************************************************************************************
                    ' *      START of OPTIONS pieces
                    ' *****************************************************************************************************************************************
                    ' at this point we know if we have an essay select or rounded option
                    ' we will output either a rounded
                    Dim mcOptionTTS As String = String.Empty
                    If EnableTextToSpeech Then
                        Dim text As String = params.Item("TTS")
                        If Not String.IsNullOrEmpty(text) Then
                            ' The handler fills mcOptionTTS with the play-call argument for this
                            ' option. The True flag and the option sequence are passed with the
                            ' text.
                            RaiseEvent AddTextToSpeechString(text, True, intOptionSequence, mcOptionTTS, mlngItemSequence)
                        End If
                    End If

                    If mblnDomc Then
                        ' The 'show me an option' button is written once per item, before the
                        ' first DOMC option, and only while no option is current
                        ' (mintDomcCurrentOption is 0).
                        If Not mblnDomcShowOptionsCreated Then
                            mblnDomcShowOptionsCreated = True

                            If mintDomcCurrentOption = 0 Then
                                ' Space utilized because this catches a case in ITS_ACC_Daily.css where the space was left for placing the buttons.
                                builder.Append("<div id=""domcShowOptButton")
                                builder.Append(mlngItemSequence)
                                builder.Append(""" class=""ITSDOMCShowOption""")
                                builder.Append("><button class=""ITSDOMCShowOptionsButton"" value=""0"">")
                                builder.Append(GetVELTADORPrompt("DOMCShowOptions", "SHOW ME AN OPTION"))
                                builder.Append("</button></div>")
                                builder.Append(Utility.NewLine)
                            End If
                        End If

                        ' Each DOMC option is wrapped in a div with id domcOpt{item}-{option}.
                        ' Only the option equal to mintDomcCurrentOption is visible; the rest
                        ' start with display:none.
                        builder.Append("<div id=""domcOpt")
                        builder.Append(mlngItemSequence)
                        builder.Append("-")
                        builder.Append(intOptionSequence)
                        builder.Append(""" class=""ITSDOMCOption""")

                        If intOptionSequence <> mintDomcCurrentOption Then
                            builder.Append(" style=""display:none;""")
                        End If
                        builder.Append(">")

                        builder.Append(Utility.NewLine)

                    Else
                        If Not mblnIsMCRow Then ' this is where we need to keep the {0} var placement
                            ' In table layout without NoTable, an outer label pointing at
                            ' chk{item}{option} wraps the option table. A click anywhere inside it
                            ' then activates the input. This label is not closed in this branch.
                            If ((TestOptions And TestOptionsType.TableFree) = 0) AndAlso ((mlngPresentationOptions And PresentationOptions.NoTable) = 0) Then
                                ' now add the outside label
                                builder.Append("<label for=""chk")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                builder.Append(""" class=""ITSMCOptionACCTableLabel"">")
                            End If

                            ' start the selection table for the multiple choice row
                            If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                                ' The option table has id mctbl{item}{option}. Its class chooses
                                ' between the MC and ES variants, and between the normal and On
                                ' forms for the saved answer. itemSeq and keySeq carry the item
                                ' and option numbers as separate attributes.
                                builder.Append("<table border=""0"" cellspacing=""0"" cellpadding=""0"" id=""mctbl")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                If Not (mblnEssaySelectExist) Then
                                    ' Standard
                                    If Not booAnswerValue Then
                                        ' option is NOT the answer
                                        builder.Append(""" class=""ITSMCOptionTable""")
                                    Else
                                        ' option IS the answer
                                        builder.Append(""" class=""ITSMCOptionTableOn""")
                                    End If
                                Else
                                    ' Custom Essay
                                    If Not booAnswerValue Then
                                        ' option is NOT the answer
                                        builder.Append(""" class=""ITSESOptionTable""")
                                    Else
                                        ' option IS the answer
                                        builder.Append(""" class=""ITSESOptionTableOn""")
                                    End If
                                End If
                                builder.Append($" itemSeq=""{mlngItemSequence}"" keySeq=""{intOptionSequence}"">")
                                ' The row id mctr{item}{option} is opened without its closing
                                ' quote, so the strikeout class can be added to the row before the
                                ' tag ends.
                                builder.Append("<tr id=""mctr")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)

                                ' check if this element's nextstart is in the nextstart list 
                                ' ** this will occur when ItemStriking is allowed but not saved yet
                                If mblnAllowStrikeOut AndAlso
                                    mstrStrikeoutListSearch.IndexOf("," + intOptionSequence.ToString() + ",", StringComparison.Ordinal) <> -1 Then
                                    ' The strikeout search string is a comma-wrapped list, so
                                    ' searching for ',3,' finds option 3 but not 13. An option
                                    ' already struck out starts with the itdstrikeout class on its
                                    ' row.
                                    builder.Append("""" + " class=""itdstrikeout")
                                End If
                                builder.Append(""">")
                                builder.Append(Utility.NewLine)

                            Else
                                ' table free section
                                ' start the selection table for the multiple choice row
                                Dim strMC = "MC"
                                ' Table-free layout builds the same table and row as divs. The
                                ' class is composed from MC or ES, an optional On suffix, and the
                                ' strikeout class.
                                Dim strTF As String = String.Empty
                                Dim strStrkt As String = String.Empty
                                If mblnEssaySelectExist Then
                                    strMC = "ES"
                                End If
                                If booAnswerValue Then
                                    strTF = "On"
                                End If
                                If mblnAllowStrikeOut AndAlso mstrStrikeoutListSearch.IndexOf("," + intOptionSequence.ToString() + ",", StringComparison.Ordinal) <> -1 Then
                                    strStrkt = " itdstrikeout"
                                End If

                                builder.Append($"<div id=""mctbl{mlngItemSequence}{intOptionSequence}"" class=""its-item-table ITS{strMC}OptionTable{strTF}"" itemSeq=""{mlngItemSequence}"" keySeq=""{intOptionSequence}"">{Utility.NewLine}")
                                builder.Append($"<div id=""mctr{mlngItemSequence}{intOptionSequence}"" class=""its-item-tr{strStrkt}"">{Utility.NewLine}")
                            End If
                        Else
                            'this is a multiple choice row
                            ' remove it from the template so it is not part of the list item report
                            params.Remove("ItemPartTemplate")
                            ' An its-mrow option is a tr with class its-mrow-selector. -on is
                            ' added when the option is answered, followed by any class param and
                            ' itdstrikeout. The template key was removed just before, so it does
                            ' not become an attribute.
                            Dim strICSelect As String = String.Empty
                            Dim strSelectStrkt As String = String.Empty
                            If booAnswerValue Then
                                strICSelect = "-on"
                            End If
                            If Not String.IsNullOrEmpty(params.Item("class")) Then
                                strICSelect += $" {params.Item("class")}"
                            End If
                            If mblnAllowStrikeOut AndAlso mstrStrikeoutListSearch.IndexOf("," + intOptionSequence.ToString() + ",", StringComparison.Ordinal) <> -1 Then
                                strSelectStrkt = " itdstrikeout"
                            End If
                            builder.Append($"<tr class=""its-mrow-selector{strICSelect}{strSelectStrkt}"" id=""mrow{mlngItemSequence}{intOptionSequence}"" itemSeq=""{mlngItemSequence}"" keySeq=""{intOptionSequence}""")
                            ' Rows carry the same 'item,option' strikeout attribute as text
                            ' elements. The SO{item} hidden input with the saved strikeout list is
                            ' written once per item, guarded by mblnOutputHiddenStrikeout.
                            If mblnAllowStrikeOut Then
                                builder.Append(" strikeout=""" + mlngItemSequence.ToString() + "," + intOptionSequence.ToString() + """")

                                If mblnOutputHiddenStrikeout Then
                                    mstrPageResponses.Append($"<input name=""SO{mlngItemSequence}"" type=""hidden"" value=""{mstrStrikeoutList}"">{Utility.NewLine}")
                                    mblnOutputHiddenStrikeout = False
                                End If
                            End If

                            Dim i As Integer
                            Dim numTagsInElement As Integer = params.Count

                            ' The remaining params are copied as attributes. Class is left out
                            ' because it was merged above, and id because the row already has
                            ' mrow{item}{option]; the review column sequence and partid are left
                            ' out too.
                            For i = 0 To numTagsInElement
                                Dim attributeName As String = params.Key(i)
                                Dim attributeValue As String = params.Item(attributeName)
                                ' Skip class and partition because it is handled above.
                                If Not String.IsNullOrEmpty(attributeName) AndAlso
                                 Not attributeName.Equals("class", StringComparison.OrdinalIgnoreCase) AndAlso
                                 Not attributeName.Equals(REVIEW_COLUMN_SEQ, StringComparison.OrdinalIgnoreCase) AndAlso
                                 Not attributeName.Equals("partid", StringComparison.OrdinalIgnoreCase) AndAlso
                                 Not attributeName.Equals("id", StringComparison.OrdinalIgnoreCase) Then
                                    builder.Append($" {attributeName}=""{attributeValue}""")
                                End If
                            Next

                            builder.Append(">")
                            builder.Append(Utility.NewLine)

                        End If
                    End If

                    ' The solution row is rebuilt for every option. The column-span counter resets
                    ' here, and each cell emitted below for this option adds to it. The solution's
                    ' first cell then spans exactly the button, marker, label and strikeout cells
                    ' in front of the text.
                    mintMCSolutionColSpan = 0
                    mblnHasMCSolution = False
                    ' Create a new string builder to hold the MC solution html block.
                    msbMCSolution = New StringBuilder

                    If Not mblnDomc Then
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            ' The solution row keeps %solutionclass% as a placeholder in its
                            ' class. It starts hidden with display:none and aria-hidden, and
                            ' carries the item sequence in its solution attribute.
                            msbMCSolution.Append("<tr solution=""")
                            msbMCSolution.Append(mlngItemSequence)
                            msbMCSolution.Append(""" class=""%solutionclass%"" aria-hidden=""true"" style=""position:relative;display:none;"">")
                            msbMCSolution.Append(Utility.NewLine)
                        Else
                            ' Table-free solutions use a div with the visually-hidden class in
                            ' place of display:none.
                            msbMCSolution.Append("<div solution=""")
                            msbMCSolution.Append(mlngItemSequence)
                            msbMCSolution.Append(""" class=""%solutionclass% its-item-visually-hidden"" aria-hidden=""true"">")
                            msbMCSolution.Append(Utility.NewLine)
                        End If
                    Else
                        ' DOMC options always build a hidden div solution, whatever the layout.
                        msbMCSolution.Append("<div solution=""")
                        msbMCSolution.Append(mlngItemSequence)
                        msbMCSolution.Append(""" class=""%solutionclass%"" aria-hidden=""true"" style=""position:relative;display:none;"">")
                        msbMCSolution.Append(Utility.NewLine)
                    End If


                    ' Retrieve cell directive for old choices output
                    Dim strAudioFileGuid As String = params.Item("audioFile")

                    ' start a cell in the question table for this option's
                    ' audio file button, but we only do this for radio button style mc options
                    If Not String.IsNullOrEmpty(strAudioFileGuid) Then
                        ' An audio button adds one column to the solution span.
                        mintMCSolutionColSpan += 1
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            builder.Append("<td valign=""top"" class=""ITSMCOptionAudioFileCell""")
                            ' When the MC options are vertical Rowspan must be added to the audio file button for the answer key
                            If mblnMCOptionIsVertical Then
                                ' rowspan 2 keeps the audio button beside both rows when the
                                ' vertical layout splits the option into a marker row and a text
                                ' row.
                                builder.Append(" rowspan=""2""")
                            End If
                            builder.Append(">")
                            builder.Append(GetAudioFileButton(strAudioFileGuid))
                            builder.Append("</td>")
                            builder.Append(Utility.NewLine)
                        Else
                            builder.Append("<div class=""its-item-td ITSMCOptionAudioFileCell"">")
                            builder.Append(GetAudioFileButton(strAudioFileGuid))
                            builder.Append("</div>")
                            builder.Append(Utility.NewLine)
                        End If
                    End If

                    ' start a cell in the question table for this option's
                    ' text to speech button
                    If (Not mblnDomc AndAlso (Not String.IsNullOrEmpty(mcOptionTTS))) Then
                        ' A TTS button adds one column to the solution span. DOMC options never
                        ' get a TTS cell here.
                        mintMCSolutionColSpan += 1
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            builder.Append("<td valign=""top"" class=""ITSMCOptionTTSCell""")
                            ' When the MC options are vertical Rowspan must be added to the TTS button for the answer key
                            If mblnMCOptionIsVertical Then
                                builder.Append(" rowspan=""2""")
                            End If
                            builder.Append(">")
                            builder.Append("<img src=""")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append(""" class=""ITSMCOptionTTS"" onclick=""try { veltador.TsPlayPart(")
                            builder.Append(mcOptionTTS)
                            builder.Append("); } catch(e) {} return veltador.VELTADORStopEvent(event, window);"" onmousedown=""this.src='")
                            builder.Append(IMG_TTSPLAY_DOWN)
                            builder.Append("';"" onmouseover=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" onmouseout=""this.src='")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append("';"" onmouseup=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);""></td>")
                            builder.Append(Utility.NewLine)
                        Else
                            builder.Append("<div class=""its-item-td ITSMCOptionTTSCell""")
                            builder.Append(">")
                            builder.Append("<img src=""")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append(""" class=""ITSMCOptionTTS"" onclick=""try { veltador.TsPlayPart(")
                            builder.Append(mcOptionTTS)
                            builder.Append("); } catch(e) {} return veltador.VELTADORStopEvent(event, window);"" onmousedown=""this.src='")
                            builder.Append(IMG_TTSPLAY_DOWN)
                            builder.Append("';"" onmouseover=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" onmouseout=""this.src='")
                            builder.Append(IMG_TTSPLAY)
                            builder.Append("';"" onmouseup=""this.src='")
                            builder.Append(IMG_TTSPLAY_OVER)
                            builder.Append("';"" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);""></div>")
                            builder.Append(Utility.NewLine)
                        End If
                    End If
                    ' Add seperate TR for vertical content
                    ' this loop ensures that the response columns display correctly on the answer key,
                    ' this loop does  not affect ITS presentation because the section is disabled.
                    If Not mblnIsMCRow AndAlso
                            mblnMCOptionIsVertical AndAlso
                            Not ((TestOptions And TestOptionsType.TableFree) <> 0) Then
                        ' In vertical table layout this ends the current row and starts another,
                        ' so the marker cells go below the button cells. builder2 is the footer
                        ' builder in vertical mode, so the split is written there.
                        builder2.Append("</tr><tr>")
                    End If

                    If Not (mblnDomc) Then

                        ' The marker cell always counts one column. A BeforeSelector strikeout
                        ' adds another, and its cell is written just before the marker.
                        mintMCSolutionColSpan += 1
                        If mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.BeforeSelector Then
                            mintMCSolutionColSpan += 1
                            builder2.Append(strikeoutBuilder.ToString)
                        End If

                        ' this is an unstyled cell for the radio button
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            ' MarkCol Class added to replicate horizontal spacing if needed.
                            builder2.Append("<td valign=""top"" class=""")
                            ' its-mrow rows use its-mcol-selector; other options use the MC or ES
                            ' marker cell class.
                            If mblnIsMCRow Then
                                builder2.Append("its-mcol-selector")
                            ElseIf Not (mblnEssaySelectExist) Then
                                builder2.Append("ITSMCOptionMarkerCell")
                            Else
                                builder2.Append("ITSESOptionMarkerCell")
                            End If

                            ' OptionMarkerClass is appended to the class list, separated by a
                            ' space.
                            If params.Contains("OptionMarkerClass") Then
                                builder2.Append(" ")
                                builder2.Append(params.Item("OptionMarkerClass"))
                            End If

                            ' OptionMarkerStyle closes the class attribute with a quote and opens
                            ' a style attribute. The closing quote written afterwards then ends
                            ' the style value instead of the class, giving
                            ' class="ITSMCOptionMarkerCell" style="...">.
                            If params.Contains("OptionMarkerStyle") Then
                                builder2.Append("""")
                                builder2.Append(" style=""")
                                builder2.Append(params.Item("OptionMarkerStyle"))
                            End If
                            builder2.Append(""">")
                        Else
                            If mblnIsMCRow Then
                                ' Table-free rows still use a td, because the row itself is a tr.
                                ' Non-row table-free options use a span styled as a cell.
                                builder2.Append("<td class=""its-mcol")
                                If params.Contains("OptionMarkerClass") Then
                                    builder2.Append(" ")
                                    builder2.Append(params.Item("OptionMarkerClass"))
                                End If

                                If params.Contains("OptionMarkerStyle") Then
                                    builder2.Append("""")
                                    builder2.Append(" style=""")
                                    builder2.Append(params.Item("OptionMarkerStyle"))
                                End If
                                builder2.Append(""">")
                            Else
                                builder2.Append("<span class=""its-item-td ")
                                If Not (mblnEssaySelectExist) Then
                                    builder2.Append("ITSMCOptionMarkerCell")
                                Else
                                    builder2.Append("ITSESOptionMarkerCell")
                                End If
                                If params.Contains("OptionMarkerClass") Then
                                    builder2.Append(" ")
                                    builder2.Append(params.Item("OptionMarkerClass"))
                                End If

                                If params.Contains("OptionMarkerStyle") Then
                                    builder2.Append("""")
                                    builder2.Append(" style=""")
                                    builder2.Append(params.Item("OptionMarkerStyle"))
                                End If
                                builder2.Append(""">")
                            End If
                        End If

                        ' Output hidden response
                        If ((Not mblnEssaySelectExist AndAlso mblnOutputHiddenInput) OrElse (mblnEssaySelectExist AndAlso mblnOutputHiddenOptionValue)) Then

                            ' The R{item} hidden response, or OV{item} for essay select, is
                            ' written once per item by the first option that finds its flag set.
                            ' OL carries the selector value.
                            If Not (mblnEssaySelectExist) Then
                                mstrPageResponses.Append("<input name=""R")
                            Else
                                mstrPageResponses.Append("<input name=""OV")
                            End If
                            mstrPageResponses.Append(mlngItemSequence)
                            ' add the original sequence number to the ACC text response
                            ' this fixed the problem of the first option's text being read regardless of which radio button was selected
                            mstrPageResponses.Append(""" OL=""")
                            mstrPageResponses.Append(attributeSelectorValue)
                            mstrPageResponses.Append("""")
                            mstrPageResponses.Append(" type=""hidden""")
                            mstrPageResponses.Append(" value=""")
                            ' The value written is the saved answer up to its first '|',
                            ' attribute-encoded, so '2|extra' is written as '2'. An empty answer
                            ' gives an empty value.
                            intPos = 0
                            Dim response As String = Nothing

                            If Not mblnEssaySelectExist Then
                                response = mstrItemAnswer
                            Else
                                response = mstrItemOptionValue
                            End If

                            If Not String.IsNullOrEmpty(response) Then
                                intPos = response.IndexOf("|", StringComparison.Ordinal)
                                If intPos > -1 Then
                                    mstrPageResponses.Append(HtmlAttributeEncode(response.Substring(0, intPos)))
                                Else
                                    mstrPageResponses.Append(HtmlAttributeEncode(response))
                                End If
                            End If
                            mstrPageResponses.Append(""">")
                            mstrPageResponses.Append(Utility.NewLine)

                            ' ** added to only process the response and seen information when the items
                            ' **   are set to readonly
                            If mblnIsAnswerLock Then
                                ' ** RO = readonly indicator
                                ' ** V  = number of visits
                                mstrPageResponses.Append("<input name=""RO")
                                mstrPageResponses.Append(mlngItemSequence)
                                mstrPageResponses.Append(""" type=""hidden"" value=""")
                                ' With answer lock, RO{item} holds the read-only flag as 1 or 0,
                                ' because Convert.ToInt32 maps True to 1. V{item} holds the visit
                                ' count.
                                mstrPageResponses.Append(Convert.ToInt32(mblnItemReadOnly).ToString())
                                mstrPageResponses.Append(""">")
                                mstrPageResponses.Append(Utility.NewLine)
                                mstrPageResponses.Append("<input name=""V")
                                mstrPageResponses.Append(mlngItemSequence)
                                mstrPageResponses.Append(""" type=""hidden"" value=""")
                                mstrPageResponses.Append(mintItemVisits.ToString())
                                mstrPageResponses.Append(""">")
                                mstrPageResponses.Append(Utility.NewLine)

                                ' A read-only item also adds a page-load call that disables option
                                ' selection for this item.
                                If mblnItemReadOnly Then
                                    mstrPageLoadScript.Append("enableOptionSelection(")
                                    mstrPageLoadScript.Append(mlngItemSequence)
                                    mstrPageLoadScript.Append(", false);")
                                    mstrPageLoadScript.Append(Utility.NewLine)
                                End If
                            End If

                            ' Only the flag for the response just written is cleared. Essay select
                            ' and standard responses are tracked separately.
                            If Not (mblnEssaySelectExist) Then
                                mblnOutputHiddenInput = False
                            Else
                                mblnOutputHiddenOptionValue = False
                            End If
                        End If
                        ' Add input button for DOM-C options and also for Ess Select 
                        builder2.Append("<input id=""chk")
                        ' The input id is chk{item}{option}, and every label of the option points
                        ' at it. The input starts disabled in the markup.
                        builder2.Append(mlngItemSequence)
                        builder2.Append(intOptionSequence)
                        builder2.Append(""" disabled=""disabled"" class=""")

                        ' The input's class is the row, MC or ES marker class, with the On form
                        ' for the saved answer.
                        If mblnIsMCRow Then
                            If Not (booAnswerValue) Then
                                builder2.Append("its-mcol-option")
                            Else
                                builder2.Append("its-mcol-option-on")
                            End If
                        Else
                            If Not (mblnEssaySelectExist) Then
                                ' standard
                                If Not booAnswerValue Then
                                    builder2.Append("ITSMCOptionMarker")
                                Else
                                    builder2.Append("ITSMCOptionMarkerOn")
                                End If
                            Else
                                If Not booAnswerValue Then
                                    builder2.Append("ITSESOptionMarker")
                                Else
                                    builder2.Append("ITSESOptionMarkerOn")
                                End If
                            End If
                        End If

                        builder2.Append(""" type=""")
                        builder2.Append(strType)

                        ' Table layout points aria-labelledby at the text-cell label
                        ' itdacc{item}{option}. The trailing space is closed by the quote written
                        ' next. Table-free non-row options get no aria-labelledby.
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            builder2.Append($""" aria-labelledby=""itdacc{mlngItemSequence}{intOptionSequence} ")
                        Else
                            If mblnIsMCRow Then
                                ' Table-free rows add, for each column after mintMCStartingColumn
                                ' up to mintMCColumn, the column header id and this option's cell
                                ' label id. Item 7, option 2 with columns 1 and 2 gives 'itdacc72
                                ' a70y-1 a72y-1 a70y-2 a72y-2'.
                                builder2.Append($""" aria-labelledby=""itdacc{mlngItemSequence}{intOptionSequence}")
                                ' need to capture all the MC column labels to read to the user.
                                For i As Integer = mintMCStartingColumn + 1 To mintMCColumn
                                    builder2.Append($" a{mlngItemSequence}0y-{i} a{mlngItemSequence}{intOptionSequence}y-{i}")
                                Next
                            End If
                        End If

                        builder2.Append(""" name=""I")

                        builder2.Append(mlngItemSequence)
                        ' The name is I{item}, or I{item}-G{group} once an option group has
                        ' started (for example I5-G2), so grouped options form separate radio
                        ' sets.
                        If mintMCGroupNumber > 0 Then
                            builder2.Append("-G")
                            builder2.Append(mintMCGroupNumber)
                        End If
                        builder2.Append(""" value=""")
                        ' The submitted value is the option's sequence value for standard items,
                        ' or its OPTIONVALUE for essay select items.
                        If Not (mblnEssaySelectExist) Then
                            builder2.Append(attributeSequenceNumber)
                        Else
                            builder2.Append(answerValue)
                        End If
                        builder2.Append(""" seq=""")
                        builder2.Append(intOptionSequence)
                        builder2.Append("""")
                        Dim studentResponsePosition As Integer

                        If Not mblnEssaySelectExist Then
                            ' strSecondAnswer is written into the input only when the saved answer
                            ' contains a '|'. strID receives the answer text before the '|', or
                            ' the whole answer if there is none.
                            studentResponsePosition = mstrItemAnswer.IndexOf("|", StringComparison.Ordinal)
                            If studentResponsePosition >= 0 Then
                                strID = mstrItemAnswer.Substring(0, studentResponsePosition)
                                builder2.Append(strSecondAnswer)
                            Else
                                strID = mstrItemAnswer
                            End If
                        End If

                        ' Tab-index attributes are added only in table layout.
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            builder2.Append(GetTabIndexAttribute(False))
                        End If

                        builder2.Append(" itemSeq=""")
                        builder2.Append(mlngItemSequence)
                        builder2.Append("""")
                        ' For every marker except Circle and Checkbox, the native input is clipped
                        ' to one pixel and its focus outline removed. It stays available to
                        ' keyboard and screen readers while images draw the marker.
                        If mcOptionMarker <> MCOptionMarker.Circle AndAlso mcOptionMarker <> MCOptionMarker.Checkbox Then
                            builder2.Append(" hidefocus=""true"" style=""position: absolute !important; clip: rect(1px 1px 1px 1px); clip: rect(1px, 1px, 1px, 1px); outline: none;""")
                        End If
                        ' The checked attribute restores the saved selection directly in the
                        ' markup.
                        If booAnswerValue Then
                            builder2.Append(" checked>")
                        Else
                            builder2.Append(">")
                        End If

                        Dim strCheckedPath As String = String.Empty
                        Dim strUnCheckedPath As String = String.Empty
                        Dim strStyle As String = String.Empty

                        ' Each image marker picks a checked image, an unchecked image and a fixed
                        ' size. The lettered and numbered bubbles fill %letter% or %number% from
                        ' the option sequence, so option 3 gives 'C' or '3'.
                        Select Case mcOptionMarker
                            Case MCOptionMarker.Box
                                strCheckedPath = IMG_CHECKED_PATH
                                strUnCheckedPath = IMG_UNCHECKED_PATH
                                strStyle = "height:12px;width:12px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.Oval
                                strCheckedPath = IMG_OVAL_CHECKED_PATH
                                strUnCheckedPath = IMG_OVAL_UNCHECKED_PATH
                                strStyle = "height:25px;width:25px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.Radio
                                strCheckedPath = IMG_RADIO_CHECKED_PATH
                                strUnCheckedPath = IMG_RADIO_UNCHECKED_PATH
                                strStyle = "height:12px;width:12px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.BigRadio
                                strCheckedPath = IMG_BIGRADIO_CHECKED_PATH
                                strUnCheckedPath = IMG_BIGRADIO_UNCHECKED_PATH
                                strStyle = "height:20px;width:20px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.BigCheckbox
                                strCheckedPath = IMG_BOX_CHECKED_PATH
                                strUnCheckedPath = IMG_BOX_UNCHECKED_PATH
                                strStyle = "height:25px;width:25px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.CircleLetter
                                strCheckedPath = "VELTADOR/bubble_checked.gif"
                                strUnCheckedPath = IMG_CIRCLE_LETTER_UNCHECKED_PATH.Replace("%letter%", Convert.ToChar(64 + intOptionSequence)).ToString()
                                strStyle = "height:15px;width:15px;margin-left:5px;margin-right:5px;"
                            Case MCOptionMarker.CircleNumber
                                strCheckedPath = "VELTADOR/bubble_checked.gif"
                                strUnCheckedPath = IMG_CIRCLE_NUMBER_UNCHECKED_PATH.Replace("%number%", intOptionSequence.ToString())
                                strStyle = "height:15px;width:15px;margin-left:5px;margin-right:5px;"
                            ' Circle sets no paths or style, and markers not listed here, such as
                            ' Checkbox, likewise draw no images, leaving the native control to
                            ' show the state.
                            Case MCOptionMarker.Circle
                        End Select
                        ' Both images are always written and one is hidden: the unchecked image is
                        ' hidden when the option is answered, the checked one when it is not. Page
                        ' script can then toggle them without loading images.
                        If Not String.IsNullOrEmpty(strStyle) Then
                            builder2.Append("<img class=""ITSMCOptionUncheckedImg"" src=""")
                            builder2.Append(strUnCheckedPath)
                            builder2.Append(""" style=""")
                            builder2.Append(strStyle)
                            If booAnswerValue Then
                                builder2.Append("display:none;")
                            End If
                            ' Table-free layout closes the style with a quote and adds
                            ' role=presentation and an alt attribute. The quote that follows
                            ' closes that alt as empty.
                            If (TestOptions And TestOptionsType.TableFree) <> 0 Then
                                builder2.Append("""" + " role=""presentation"" alt=""")
                            End If
                            builder2.Append(""" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                            builder2.Append("<img class=""ITSMCOptionCheckedImg"" src=""")
                            builder2.Append(strCheckedPath)
                            builder2.Append(""" style=""")
                            builder2.Append(strStyle)
                            If Not booAnswerValue Then
                                builder2.Append("display:none;")
                            End If
                            If (TestOptions And TestOptionsType.TableFree) <> 0 Then
                                builder2.Append("""" + " role=""presentation"" alt=""")
                            End If
                            builder2.Append(""" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                        End If

                        ' output the option number
                        If Not mblnIsMCRow AndAlso Not mblnDisableOptionNumbers AndAlso mblnMCOptionIsVertical Then
                            ' Numbered vertical options show the label and separator as spans
                            ' inside the marker cell, because the vertical layout has no separate
                            ' label cells.
                            builder2.Append("<span class=""ITSMCRowLabelText")
                            If params.Contains("LabelTextClass") Then
                                builder2.Append(" ")
                                builder2.Append(params.Item("LabelTextClass"))
                            End If

                            If params.Contains("LabelTextStyle") Then
                                builder2.Append("""")
                                builder2.Append(" style=""")
                                builder2.Append(params.Item("LabelTextStyle"))
                            End If
                            builder2.Append(""">")
                            builder2.Append(attributeLabel)
                            builder2.Append("</span>")
                            ' output the option separator
                            builder2.Append("<span class=""ITSMCRowLabelSeparator")
                            If params.Contains("LabelSeparatorClass") Then
                                builder2.Append(" ")
                                builder2.Append(params.Item("LabelSeparatorClass"))
                            End If

                            If params.Contains("LabelSeparatorStyle") Then
                                builder2.Append("""")
                                builder2.Append(" style=""")
                                builder2.Append(params.Item("LabelSeparatorStyle"))
                            End If
                            builder2.Append(""">")
                            builder2.Append(ITSMCRowLabelSeparator)
                            builder2.Append("</span>")

                        End If

                        ' The marker cell closes as a td in table layout and as a span in
                        ' table-free layout.
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            builder2.Append("</td>")
                            builder2.Append(Utility.NewLine)
                        Else
                            builder2.Append("</span>")
                            builder2.Append(Utility.NewLine)
                        End If


                        ' An AfterSelector strikeout sits right after the marker cell and adds one
                        ' column to the solution span.
                        If mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterSelector Then
                            mintMCSolutionColSpan += 1
                            builder2.Append(strikeoutBuilder.ToString)
                        End If

                        'Label id =itemseq, id attribute is used as a label target
                        If (Not mblnDisableOptionNumbers) Then
                            ' Separate label and separator cells are written for its-mrow rows and
                            ' for horizontal options when option numbers are on. Each cell adds
                            ' one column to the solution span.
                            If (mblnIsMCRow OrElse ((Not mblnIsMCRow) AndAlso (Not mblnMCOptionIsVertical))) Then
                                ' this is where it is not vertical and not menu (i.e. this is for RADIO HORIZONTAL and RADIO VERTICAL cells)
                                mintMCSolutionColSpan += 1
                                If ((TestOptions And TestOptionsType.TableFree) = 0) Then

                                    ' Table layout uses a label cell holding div
                                    ' item{item}{option}, with a label for the input inside it.
                                    ' strSecondAnswer adds the answer-key style to the div.
                                    builder2.Append("<td valign=""top"" class=""")
                                    If mblnIsMCRow Then
                                        builder2.Append("its-mcol-label")
                                    ElseIf Not mblnEssaySelectExist Then
                                        builder2.Append("ITSMCOptionLabelTextCell")
                                    Else
                                        builder2.Append("ITSESOptionLabelTextCell")
                                    End If
                                    If params.Contains("LabelTextClass") Then
                                        builder2.Append(" ")
                                        builder2.Append(params.Item("LabelTextClass"))
                                    End If

                                    If params.Contains("LabelTextStyle") Then
                                        builder2.Append("""")
                                        builder2.Append(" style=""")
                                        builder2.Append(params.Item("LabelTextStyle"))
                                    End If

                                    builder2.Append(""">")
                                    builder2.Append("<div id=""item")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    If mblnIsMCRow Then
                                        If Not booAnswerValue Then
                                            builder2.Append(""" class=""its-mcol-label-text""")
                                        Else
                                            builder2.Append(""" class=""its-mcol-label-text-on""")
                                        End If
                                    Else
                                        If Not (mblnEssaySelectExist) Then
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSMCOptionLabelText""")
                                            Else
                                                builder2.Append(""" class=""ITSMCOptionLabelTextOn""")
                                            End If
                                        Else
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSESOptionLabelText""")
                                            Else
                                                builder2.Append(""" class=""ITSESOptionLabelTextOn""")
                                            End If
                                        End If
                                    End If
                                    builder2.Append(strSecondAnswer)
                                    builder2.Append(">")
                                    ' END of table free mod
                                    builder2.Append("<label for=""chk")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    builder2.Append(""">")
                                Else
                                    ' START table free mod
                                    ' now add the built inside label
                                    If Not mblnIsMCRow AndAlso mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterText Then
                                        ' Table-free AfterText needs a label-box wrapper around
                                        ' the label. The </div> appended to the saved strikeout
                                        ' HTML closes it later.
                                        builder2.Append("<div class=""label-box"">")
                                    End If
                                    builder2.Append("<label for=""chk")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    ' This table-free label carries id itdacc{item}{option}, which
                                    ' the row inputs' aria-labelledby refers to.
                                    builder2.Append(""" class=""ITSMCOptionACCLabel"" id=""itdacc")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    builder2.Append(""">")
                                    builder2.Append("<span class=""its-item-td ")
                                    If mblnIsMCRow Then
                                        builder2.Append("its-mcol-label")
                                    ElseIf Not mblnEssaySelectExist Then
                                        builder2.Append("ITSMCOptionLabelTextCell")
                                    Else
                                        builder2.Append("ITSESOptionLabelTextCell")
                                    End If
                                    If params.Contains("LabelTextClass") Then
                                        builder2.Append(" ")
                                        builder2.Append(params.Item("LabelTextClass"))
                                    End If

                                    If params.Contains("LabelTextStyle") Then
                                        builder2.Append("""")
                                        builder2.Append(" style=""")
                                        builder2.Append(params.Item("LabelTextStyle"))
                                    End If

                                    builder2.Append(""">")
                                    builder2.Append("<span id=""item")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    If mblnIsMCRow Then
                                        If Not booAnswerValue Then
                                            builder2.Append(""" class=""its-mcol-label-text""")
                                        Else
                                            builder2.Append(""" class=""its-mcol-label-text-on""")
                                        End If
                                    Else
                                        If Not (mblnEssaySelectExist) Then
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSMCOptionLabelText""")
                                            Else
                                                builder2.Append(""" class=""ITSMCOptionLabelTextOn""")
                                            End If
                                        Else
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSESOptionLabelText""")
                                            Else
                                                builder2.Append(""" class=""ITSESOptionLabelTextOn""")
                                            End If
                                        End If
                                    End If
                                    builder2.Append(strSecondAnswer)
                                    builder2.Append(">")
                                End If
                                ' END WHAT TABLE FREE WAS ADDED TO, need this or the table is messed up
                                builder2.Append(attributeLabel)
                                ' The displayed label, for example 'B', sits between the open and
                                ' close tags. Table layout closes the label, div and cell;
                                ' table-free layout closes the two spans.
                                If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                                    builder2.Append("</label></div></td>")
                                    builder2.Append(Utility.NewLine)
                                Else
                                    builder2.Append("</span></span>")
                                    builder2.Append(Utility.NewLine)
                                End If
                                ' Adjust for the text cell.
                                mintMCSolutionColSpan += 1
                                ' this adds a cell for the period after the option number. if the label was just removed don't add the null xtext string
                                If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                                    ' The separator text (mcOptionLabel) gets its own cell,
                                    ' wrapped in a label for the input so clicking it also selects
                                    ' the option. Its ids follow sep{item}{option}.
                                    builder2.Append("<td valign=""top"" class=""")
                                    If mblnIsMCRow Then
                                        builder2.Append("its-mcol-separator")
                                    ElseIf Not mblnEssaySelectExist Then
                                        builder2.Append("ITSMCOptionLabelSeparatorCell")
                                    Else
                                        builder2.Append("ITSESOptionLabelSeparatorCell")
                                    End If

                                    If params.Contains("LabelSeparatorClass") Then
                                        builder2.Append(" ")
                                        builder2.Append(params.Item("LabelSeparatorClass"))
                                    End If

                                    If params.Contains("LabelSeparatorStyle") Then
                                        builder2.Append("""")
                                        builder2.Append(" style=""")
                                        builder2.Append(params.Item("LabelSeparatorStyle"))
                                    End If

                                    builder2.Append(""">")
                                    builder2.Append("<div id=""sep")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)

                                    If mblnIsMCRow Then
                                        If Not booAnswerValue Then
                                            builder2.Append(""" class=""its-mcol-separator-text""")
                                        Else
                                            builder2.Append(""" class=""its-mcol-separator-text-on""")
                                        End If
                                    Else
                                        If Not (mblnEssaySelectExist) Then
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSMCOptionLabelSeparator""")
                                            Else
                                                builder2.Append(""" class=""ITSMCOptionLabelSeparatorOn""")
                                            End If
                                        Else
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSESOptionLabelSeparator""")
                                            Else
                                                builder2.Append(""" class=""ITSESOptionLabelSeparatorOn""")
                                            End If
                                        End If
                                    End If
                                    builder2.Append(strSecondAnswer)
                                    builder2.Append(">")
                                    ' Needed for TTS
                                    builder2.Append("<label for=""chk")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)
                                    builder2.Append(""">")
                                    builder2.Append(mcOptionLabel)
                                    builder2.Append("</label></div></td>")
                                    builder2.Append(Utility.NewLine)
                                Else
                                    ' The table-free separator cell mirrors the table one with
                                    ' spans and no inner label.
                                    builder2.Append("<span class=""its-item-td ")
                                    If mblnIsMCRow Then
                                        builder2.Append("its-mcol-separator")
                                    ElseIf Not mblnEssaySelectExist Then
                                        builder2.Append("ITSMCOptionLabelSeparatorCell")
                                    Else
                                        builder2.Append("ITSESOptionLabelSeparatorCell")
                                    End If

                                    If params.Contains("LabelSeparatorClass") Then
                                        builder2.Append(" ")
                                        builder2.Append(params.Item("LabelSeparatorClass"))
                                    End If

                                    If params.Contains("LabelSeparatorStyle") Then
                                        builder2.Append("""")
                                        builder2.Append(" style=""")
                                        builder2.Append(params.Item("LabelSeparatorStyle"))
                                    End If

                                    builder2.Append(""">")
                                    builder2.Append("<span id=""sep")
                                    builder2.Append(mlngItemSequence)
                                    builder2.Append(intOptionSequence)

                                    If mblnIsMCRow Then
                                        If Not booAnswerValue Then
                                            builder2.Append(""" class=""its-mcol-separator-text""")
                                        Else
                                            builder2.Append(""" class=""its-mcol-separator-text-on""")
                                        End If
                                    Else
                                        If Not (mblnEssaySelectExist) Then
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSMCOptionLabelSeparator""")
                                            Else
                                                builder2.Append(""" class=""ITSMCOptionLabelSeparatorOn""")
                                            End If
                                        Else
                                            If Not booAnswerValue Then
                                                builder2.Append(""" class=""ITSESOptionLabelSeparator""")
                                            Else
                                                builder2.Append(""" class=""ITSESOptionLabelSeparatorOn""")
                                            End If
                                        End If
                                    End If
                                    builder2.Append(strSecondAnswer)
                                    builder2.Append(">")
                                    builder2.Append(mcOptionLabel)
                                    builder2.Append("</span></span>")
                                    builder2.Append(Utility.NewLine)
                                End If
                            End If
                        End If
                    End If

                    ' With MCOptionsEnabled, one more cell shows label, which comes from the
                    ' original sequence. It differs from the displayed label whenever SEQ and
                    ' ORIGINALSEQ differ. The cell goes to the returned builder, not builder2.
                    If (TestOptions And TestOptionsType.MCOptionsEnabled) = TestOptionsType.MCOptionsEnabled Then
                        mintMCSolutionColSpan += 1
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            If mblnDomc Then
                                builder.Append("<div class=""ITSDOMCOptionRandomLabel"">" + label + "</div>")
                            Else
                                If mblnIsMCRow = False Then
                                    builder.Append($"<td valign=""top"" class=""ITSMCOptionRandomLabelCell""><label for=""chk{mlngItemSequence}{intOptionSequence}"">{label}</label></td>")
                                Else
                                    builder.Append($"<td valign=""top"" class=""its-mcol-random-label""><label for=""chk{mlngItemSequence}{intOptionSequence}"">{label}</label></td>")
                                End If
                            End If
                        Else
                            If mblnDomc Then
                                builder.Append("<div class=""ITSDOMCOptionRandomLabel"">" + label + "</div>")
                            Else
                                If mblnIsMCRow = False Then
                                    builder.Append("<span class=""its-item-td ITSMCOptionRandomLabelCell"">" + label + "</span>")
                                Else
                                    builder.Append("<span class=""its-item-td its-mcol-random-label"">" + label + "</span>")
                                End If
                            End If
                        End If
                    End If

                    If Not mblnIsMCRow Then
                        If Not mblnDomc Then
                            ' A BeforeText strikeout goes just before the text cell and adds one
                            ' column to the solution span.
                            If mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.BeforeText Then
                                mintMCSolutionColSpan += 1
                                builder2.Append(strikeoutBuilder.ToString)
                            End If
                            ' Solution key html that changes with vertical flag.
                            ' this adds a cell for the selection and the label and text cells  if necessary
                            ' Still need to add colspan for text cell.
                            If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                                ' The solution's first cell spans every column counted so far, and
                                ' a second cell is opened for the solution text. With no audio,
                                ' TTS or strikeout on a horizontal numbered option, the span is 3:
                                ' marker, label and separator.
                                msbMCSolution.Append("<td valign=""top"" colspan=""")
                                msbMCSolution.Append(mintMCSolutionColSpan)
                                msbMCSolution.Append(""">")
                                msbMCSolution.Append("</td>")
                                msbMCSolution.Append("<td valign=""top"">")
                                ' this adds a cell for the option text (which is added later), all multiple choice options need this
                                builder.Append("<td valign=""top"" class=""")
                                If Not (mblnEssaySelectExist) Then
                                    builder.Append("ITSMCOptionTextCell")
                                Else
                                    builder.Append("ITSESOptionTextCell")
                                End If
                                If params.Contains("OptionTextClass") Then
                                    builder.Append(" ")
                                    builder.Append(params.Item("OptionTextClass"))
                                End If

                                If params.Contains("OptionTextStyle") Then
                                    builder.Append("""")
                                    builder.Append(" style=""")
                                    builder.Append(params.Item("OptionTextStyle"))
                                End If

                                builder.Append(""" id=""oltc")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                builder.Append(""">")
                                ' In table layout, this label itdacc{item}{option} is the element
                                ' the input's aria-labelledby names, so the option text is read as
                                ' the input's label.
                                builder.Append("<label id=""itdacc")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                builder.Append(""" for=""chk")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                builder.Append(""" class=""ITSMCOptionACCLabel"">")
                                ' An option already struck out gets a visually hidden note,
                                ' written by page script from veltador.OPTEliminated, so screen readers
                                ' announce it as eliminated.
                                If mblnAllowStrikeOut AndAlso mstrStrikeoutListSearch.IndexOf("," + intOptionSequence.ToString() + ",", StringComparison.Ordinal) >= 0 Then
                                    builder.Append("<span style=""position: absolute !important; clip: rect(1px 1px 1px 1px); clip: rect(1px, 1px, 1px, 1px);"" id=""elim")
                                    builder.Append(mlngItemSequence)
                                    builder.Append(intOptionSequence)
                                    builder.Append(""">")
                                    builder.Append("<script>document.write(veltador.OPTEliminated);</script>")
                                    builder.Append("</span>")
                                End If
                            Else
                                'ACCTEXT is only read by the screenreader
                                msbMCSolution.Append("<div class=""ITSMCAnswerText""><span class=""its-item-visually-hidden"">")
                                msbMCSolution.Append(GetVELTADORPrompt("acc-question", "Rationale"))
                                msbMCSolution.Append(":</span></div>")
                                ' The table-free text cell is a span with the same classes and id
                                ' as the table version.
                                builder.Append("<span class=""its-item-td ")
                                If Not mblnEssaySelectExist Then
                                    builder.Append("ITSMCOptionTextCell")
                                Else
                                    builder.Append("ITSESOptionTextCell")
                                End If
                                If params.Contains("OptionTextClass") Then
                                    builder.Append(" ")
                                    builder.Append(params.Item("OptionTextClass"))
                                End If
                                If params.Contains("OptionTextStyle") Then
                                    builder.Append("""")
                                    builder.Append(" style=""")
                                    builder.Append(params.Item("OptionTextStyle"))
                                End If
                                builder.Append(""" id=""oltc")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                builder.Append(""">")
                                If mblnAllowStrikeOut AndAlso mstrStrikeoutListSearch.IndexOf("," + intOptionSequence.ToString() + ",", StringComparison.Ordinal) >= 0 Then
                                    builder.Append("<span style=""position: absolute !important; clip: rect(1px 1px 1px 1px); clip: rect(1px, 1px, 1px, 1px);"" id=""elim")
                                    builder.Append(mlngItemSequence)
                                    builder.Append(intOptionSequence)
                                    builder.Append(""">")
                                    builder.Append("<script>document.write(veltador.OPTEliminated);</script>")
                                    builder.Append("</span>")
                                End If
                            End If
                        End If
                        If Not mblnDomc Then

                            ' The option text container radio{item}{option} is opened with its '>'
                            ' held back, so strSecondAnswer and the strikeout attribute can still
                            ' be added. mstrItemPartCloseTag records the matching close tag.
                            If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                                builder.Append("<div id=""radio")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                If Not mblnEssaySelectExist Then
                                    If Not booAnswerValue Then
                                        builder.Append(""" class=""ITSMCOptionText""")
                                    Else
                                        builder.Append(""" class=""ITSMCOptionTextOn""")
                                    End If
                                Else
                                    If Not booAnswerValue Then
                                        builder.Append(""" class=""ITSESOptionText""")
                                    Else
                                        builder.Append(""" class=""ITSESOptionTextOn""")
                                    End If
                                End If
                                ' Table layout closes the text container with </div>; table-free
                                ' layout uses </span>.
                                mstrItemPartCloseTag = "</div>"
                            Else
                                ' table free mod
                                builder.Append("<span id=""radio")
                                builder.Append(mlngItemSequence)
                                builder.Append(intOptionSequence)
                                If Not mblnEssaySelectExist Then
                                    If Not booAnswerValue Then
                                        builder.Append(""" class=""ITSMCOptionText""")
                                    Else
                                        builder.Append(""" class=""ITSMCOptionTextOn""")
                                    End If
                                Else
                                    If Not booAnswerValue Then
                                        builder.Append(""" class=""ITSESOptionText""")
                                    Else
                                        builder.Append(""" class=""ITSESOptionTextOn""")
                                    End If
                                End If
                                mstrItemPartCloseTag = "</span>"
                            End If
                        Else
                            ' DOMC options put their text in domcText{item}-{option}, which is
                            ' also closed by </div>.
                            builder.Append("<div id=""domcText")
                            builder.Append(mlngItemSequence)
                            builder.Append("-")
                            builder.Append(intOptionSequence)
                            builder.Append(""" class=""ITSDOMCOptionText""")

                            mstrItemPartCloseTag = "</div>"

                        End If
                        '*****************************************************************************************************************************************
                        '*        Add styling to piece of the Option text DIV to highlight the answer and eliminate options
                        '*****************************************************************************************************************************************
                        'Add styling for answer
                        builder.Append(strSecondAnswer)

                        '*****************************************************************************************************************************************
                        '*        Output options answer and eliminate state
                        '*****************************************************************************************************************************************
                        If mblnAllowStrikeOut Then
                            ' Strikeable text carries the 'item,option' strikeout attribute. The
                            ' SO{item} hidden input is written once, by whichever of the row or
                            ' text paths reaches it first.
                            builder.Append(" strikeout=""" + mlngItemSequence.ToString() + "," + intOptionSequence.ToString() + """")
                            If mblnOutputHiddenStrikeout Then
                                mstrPageResponses.Append($"<input name=""SO{mlngItemSequence}"" type=""hidden"" value=""{mstrStrikeoutList}"">{Utility.NewLine}")
                                mblnOutputHiddenStrikeout = False
                            End If
                        End If

                        '*****************************************************************************************************************************************
                        '*        Close text portion tag
                        '*****************************************************************************************************************************************
                        builder.Append(">")
                    Else
                        If ((TestOptions And TestOptionsType.TableFree) = 0) Then
                            msbMCSolution.Append("<td valign=""top"" colspan=""")
                            ' For its-mrow rows the solution cell spans the counted cells plus
                            ' one. No separate text cell is opened, because the row template
                            ' supplies its own cells.
                            msbMCSolution.Append(mintMCSolutionColSpan + 1)
                            msbMCSolution.Append(""">")
                        Else
                            ' Table-free rows use the same visually hidden 'Rationale:' lead-in as
                            ' other table-free solutions.
                            msbMCSolution.Append("<div class=""ITSMCAnswerText""><span class=""its-item-visually-hidden"">")
                            msbMCSolution.Append(GetVELTADORPrompt("acc-question", "Rationale"))
                            msbMCSolution.Append(":</span></div>")
                        End If
                        ' setup the opening column labels.
                        mintMCColumn += 1
                        ' Output option layout
                        Dim partText As String = strItemPart.ToString()
                        Dim startIndex As Integer
                        Dim endIndex2 As Integer
                        Dim lastIndex As Integer = 0

                        ' Same placeholder scan as in the row branch, but each begin marker
                        ' becomes a label with id a{item}{option}y-{n} for chk{item}{option}, and
                        ' each end marker becomes </label>. For item 7, option 3,
                        ' '%mcollabelbegin-2%Yes%mcollabelend-2%' becomes '<label id="a73y-2"
                        ' for="chk73">Yes</label>'.
                        Do
                            startIndex = partText.IndexOf("%mcollabelbegin-", lastIndex, StringComparison.Ordinal)
                            If startIndex >= 0 Then
                                startIndex += 16
                                endIndex2 = partText.IndexOf("%", startIndex, StringComparison.Ordinal)
                                ' A begin marker without a closing % stops the scan. A non-integer
                                ' column number makes Convert.ToInt32 throw.
                                If endIndex2 <= startIndex Then
                                    Exit Do
                                End If
                                Dim number As Integer = Convert.ToInt32(partText.Substring(startIndex, endIndex2 - startIndex))
                                ' Note: The id of the th which is used as a for value in the input elements that belong to
                                ' the cell is used as a label target.  The label targets are then refeered to by the aria-labelledby
                                ' on the input itself while filling out the test.
                                strItemPart.Replace($"%mcollabelbegin-{number}%", $"<label id=""a{mlngItemSequence}{intOptionSequence}y-{number}"" for=""chk{mlngItemSequence}{intOptionSequence}"">").Replace($"%mcollabelend-{number}%", "</label>")
                                lastIndex = endIndex2 + 1
                            End If
                        Loop While startIndex >= 0

                        ' The processed row template is appended to the returned builder. The
                        ' close tag is cleared, so no text close tag is pending for a row.
                        builder.Append(strItemPart)
                        ' Overwrite after text strikeout token.
                        mstrItemPartCloseTag = ""
                    End If

                ElseIf mudtTarget = TargetType.EnumPP Then
                    ' The PP target produces a static option: a plain table with optional label
                    ' and separator cells and a text span. It writes no inputs, hidden responses,
                    ' solution markup or strikeout buttons.
                    If Utility.IsStringNumeric(params.Item("SEQ"), Nothing) Then
                        intOptionSequence = Convert.ToInt32(params.Item("SEQ"))
                    End If

                    ' The table class follows the MC or ES variant, the same as in interactive
                    ' layouts.
                    If Not mblnEssaySelectExist Then

                        builder.Append("<table class=""ITSMCOptionTable"" border=""0"" cellspacing=""0"" cellpadding=""0"">")
                    Else

                        builder.Append("<table class=""ITSESOptionTable"" border=""0"" cellspacing=""0"" cellpadding=""0"">")
                    End If

                    builder.Append(Utility.NewLine)
                    builder.Append("<tr>")
                    builder.Append(Utility.NewLine)

                    ' Add seperate Table for vertical content
                    If mblnMCOptionIsVertical Then
                        ' For a vertical option an extra row holds an empty marker cell, so the
                        ' text lands below it.
                        builder2.Append("</tr><tr><td valign=""top""")
                        builder2.Append(" class=""")
                        If Not mblnEssaySelectExist Then
                            builder2.Append("ITSMCOptionMarkerCell")
                        Else
                            builder2.Append("ITSESOptionMarkerCell")
                        End If
                        If params.Contains("OptionMarkerClass") Then
                            builder2.Append(" ")
                            builder2.Append(params.Item("OptionMarkerClass"))
                        End If

                        If params.Contains("OptionMarkerStyle") Then
                            builder2.Append("""")
                            builder2.Append(" style=""")
                            builder2.Append(params.Item("OptionMarkerStyle"))
                        End If
                        builder2.Append(""">")
                        builder2.Append("</td>")
                        builder2.Append(Utility.NewLine)
                    End If

                    If Not mblnDisableOptionNumbers AndAlso Not mblnMCOptionIsVertical Then
                        ' Icon, Letter and Number labels get an empty marker cell and a label cell
                        ' span item{item}{option}.
                        If (mcOption = MCOptionLabelText.Icon) OrElse
                            (mcOption = MCOptionLabelText.Letter) OrElse
                            (mcOption = MCOptionLabelText.Number) Then
                            ' this adds a cell for the radio button
                            builder.Append("<td valign=""top""></td>")
                            builder.Append(Utility.NewLine)
                            ' this adds a cell for the option's labels
                            builder.Append("<td valign=""top"" class=""")

                            If Not mblnEssaySelectExist Then
                                builder.Append("ITSMCOptionLabelTextCell")
                            Else
                                builder.Append("ITSESOptionLabelTextCell")
                            End If
                            If params.Contains("LabelTextClass") Then
                                builder.Append(" ")
                                builder.Append(params.Item("LabelTextClass"))
                            End If

                            If params.Contains("LabelTextStyle") Then
                                builder.Append("""")
                                builder.Append(" style=""")
                                builder.Append(params.Item("LabelTextStyle"))
                            End If
                            builder.Append(""">")
                            builder.Append("<span id=""item")
                            builder.Append(mlngItemSequence)
                            builder.Append(intOptionSequence)

                            If Not (mblnEssaySelectExist) Then
                                builder.Append(""" class=""ITSMCOptionLabelText"">")
                            Else
                                builder.Append(""" class=""ITSESOptionLabelText"">")
                            End If

                            builder.Append(attributeLabel)
                            builder.Append("</span></td>")
                            builder.Append(Utility.NewLine)
                        End If

                        ' this adds a cell for the period after the option number. if the label was just removed don't add the null xtext string
                        builder.Append("<td valign=""top"" class=""")
                        If Not (mblnEssaySelectExist) Then
                            builder.Append("ITSMCOptionLabelSeparatorCell")
                        Else
                            builder.Append("ITSESOptionLabelSeparatorCell")
                        End If
                        If params.Contains("LabelSeparatorClass") Then
                            builder.Append(" ")
                            builder.Append(params.Item("LabelSeparatorClass"))
                        End If

                        If params.Contains("LabelSeparatorStyle") Then
                            builder.Append("""")
                            builder.Append(" style=""")
                            builder.Append(params.Item("LabelSeparatorStyle"))
                        End If
                        builder.Append(""">")
                        builder.Append("<span id=""sep")
                        builder.Append(mlngItemSequence)
                        builder.Append(intOptionSequence)
                        If Not (mblnEssaySelectExist) Then
                            builder.Append(""" class=""ITSMCOptionLabelSeparator"">")
                        Else
                            builder.Append(""" class=""ITSESOptionLabelSeparator"">")
                        End If
                        ' The separator cell follows the label cell for horizontal numbered
                        ' options.
                        builder.Append(mcOptionLabel)
                        builder.Append("</span></td>")
                        builder.Append(Utility.NewLine)
                    End If

                    ' this adds a cell for the option text (which is added later), all multiple choice options need this
                    builder.Append("<td valign=""top"" class=""")
                    If Not (mblnEssaySelectExist) Then
                        builder.Append("ITSMCOptionTextCell")
                    Else
                        builder.Append("ITSESOptionTextCell")
                    End If
                    If params.Contains("OptionTextClass") Then
                        builder.Append(" ")
                        builder.Append(params.Item("OptionTextClass"))
                    End If

                    If params.Contains("OptionTextStyle") Then
                        builder.Append("""")
                        builder.Append(" style=""")
                        builder.Append(params.Item("OptionTextStyle"))
                    End If
                    builder.Append(""">")

                    ' The text span radio{item}{option} is left open with a pending </span> close
                    ' tag.
                    builder.Append("<span id=""radio")
                    builder.Append(mlngItemSequence)
                    builder.Append(intOptionSequence)
                    If Not mblnEssaySelectExist Then
                        builder.Append(""" class=""ITSMCOptionText""")
                    Else
                        builder.Append(""" class=""ITSESOptionText""")
                    End If

                    ' Strikeout on the PP target is a context-menu handler that calls strikeOut
                    ' with 'item,option' and stops the event, rather than a button.
                    If mblnAllowStrikeOut Then
                        builder.Append(" oncontextmenu=""strikeOut('")
                        builder.Append(mlngItemSequence)
                        builder.Append(",")
                        builder.Append(intOptionSequence)
                        builder.Append("'); return veltador.VELTADORStopEvent(event,window);""")
                    End If
                    builder.Append(">")

                    ' this needs to be output after the option's text and prior to any comments or illustrations
                    mstrItemPartCloseTag = "</span>"

                ElseIf mudtTarget = TargetType.EnumXML Then
                    ' XML output opens only the MCOption element and a CDATA section for the
                    ' option text.
                    builder.Append("<MCOption>")
                    builder.Append("<![CDATA[")
                End If

            Case ItemPartType.EnumEssay
                ' All sizing and counting attributes are read up front. cotsWidth and cotsHeight
                ' are method-level locals reused by the TinyMCE and text editor paths, and each
                ' path applies its own default when they are empty.
                Dim sbLanguageOptions As StringBuilder = Nothing
                Dim entryWidth As String
                Dim entryHeight As String
                Dim entryMaxLength As String
                Dim entryMinLength As String
                Dim showWordCount As Boolean
                Dim maxWords As String
                Dim minWords As String
                Dim showCharCount As Boolean
                Dim showButtonBar As Boolean
                Dim showUndoRedo As Boolean
                Dim booLanguageBar As Boolean
                Dim strKeyboardLayouts() As String = Nothing
                Dim intKeyboardLayoutCount As Integer = 0
                Dim blnManualMode As Boolean = False
                Dim strShowRemain As String
                Dim datBlockCtrlA As String
                Dim strEntry As String
                Dim strMode As String
                Dim strLabelID As String

                strEntry = params.Item("Entry")

                strMode = params.Item("Mode")
                cotsWidth = params.Item("Width")
                cotsHeight = params.Item("Height")
                entryWidth = params.Item("TextWidth")
                entryHeight = params.Item("TextHeight")
                entryMaxLength = params.Item("MaxLength")
                entryMinLength = params.Item("MinLength")
                maxWords = params.Item("MaxWords")
                minWords = params.Item("MinWords")
                strShowRemain = params.Item("ShowRemain")
                datBlockCtrlA = params.Item("BlockCtrlA")
                strLabelID = params.Item("LabelID")

                ' Entry chooses the editor type case-insensitively, so 'TinyMCE' and 'tinymce'
                ' both select TinyMCE. Any other value falls back to the plain Text editor. The
                ' result is stored in the meetEssayEntryType field for later use.
                Select Case strEntry.ToLowerInvariant()
                    Case "html"
                        meetEssayEntryType = EssayEntry.HTML
                    Case "file"
                        meetEssayEntryType = EssayEntry.File
                    Case "ets_equation"
                        meetEssayEntryType = EssayEntry.ETSEquation
                    Case "ets_graph"
                        meetEssayEntryType = EssayEntry.ETSGraph
                    Case "tinymce"
                        meetEssayEntryType = EssayEntry.TinyMCE
                    Case Else
                        meetEssayEntryType = EssayEntry.Text
                End Select

                Select Case meetEssayEntryType
                    Case EssayEntry.ETSEquation, EssayEntry.ETSGraph
                        ' ** Add onload information if we have an answer for the equation
                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            ' A saved answer is restored at page load. It is URI-encoded on the
                            ' server and decoded by decodeURIComponent in the browser, so quotes
                            ' or line breaks in it cannot break the script string.
                            mstrPageLoadScript.Append("ETSSetSource(decodeURIComponent(""" & Utility.EncodeURIComponent(mstrItemAnswer) + """));")
                            mstrPageLoadScript.Append(Utility.NewLine)
                        End If

                        ' The R{item} hidden response starts empty. ETSTYPE{item} tells page
                        ' script which applet kind is present: EQED for equations, GRAPH for
                        ' graphs.
                        builder.Append("<input type=""hidden"" name=""R")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" id=""R")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" value="""">")
                        builder.Append(Utility.NewLine)
                        builder.Append("<input type=""hidden"" name=""ETSTYPE")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" id=""ETSTYPE")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" value=""")
                        If meetEssayEntryType = EssayEntry.ETSEquation Then
                            builder.Append("EQED")
                        ElseIf meetEssayEntryType = EssayEntry.ETSGraph Then
                            builder.Append("GRAPH")
                        End If
                        builder.Append(""">")
                        builder.Append(Utility.NewLine)
                        ' The applet element is named and identified ETSAPP{item}, and its code
                        ' attribute names the equation editor or graph applet class.
                        builder.Append("<applet name=""ETSAPP")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" id=""ETSAPP")
                        builder.Append(mlngItemSequence)
                        builder.Append("""")
                        If meetEssayEntryType = EssayEntry.ETSEquation Then
                            builder.Append(" code=""EquationEditor""")
                        ElseIf meetEssayEntryType = EssayEntry.ETSGraph Then
                            builder.Append(" code=""GMApplet""")
                        End If
                        Dim i As Integer
                        Dim numTagsInElement As Integer = params.Count

                        ' The remaining params become applet attributes, except entry, id and the
                        ' review column name. viewastext is written as a bare attribute without a
                        ' value. The loop walks indexes 0 through Count and skips empty names.
                        For i = 0 To numTagsInElement
                            Dim attributeName = params.Key(i)
                            Dim attributeValue = params.Item(attributeName)
                            ' Skip unwanted attributes.
                            If Not String.IsNullOrEmpty(attributeName) _
                        AndAlso Not attributeName.Equals("entry", StringComparison.OrdinalIgnoreCase) _
                        AndAlso Not attributeName.Equals("id", StringComparison.OrdinalIgnoreCase) _
                        AndAlso Not attributeName.Equals(REVIEW_COLUMN_NAME, StringComparison.OrdinalIgnoreCase) Then
                                If Not attributeName.Equals("viewastext", StringComparison.OrdinalIgnoreCase) Then
                                    builder.Append(" " + attributeName + "=""" + attributeValue + """")

                                Else
                                    builder.Append(" " + attributeName)
                                End If
                            End If
                        Next

                        builder.Append(">")
                        builder.Append(Utility.NewLine)
                        ' The Archive param points at the jar for the chosen applet under ETS/,
                        ' and ItemID passes the item name.
                        builder.Append("<param name=""Archive"" value=""ETS/")
                        If meetEssayEntryType = EssayEntry.ETSEquation Then
                            builder.Append("EquationEditor.jar")
                        ElseIf meetEssayEntryType = EssayEntry.ETSGraph Then
                            builder.Append("GMApplet2.jar")
                        End If
                        builder.Append("""" + ">")
                        builder.Append(Utility.NewLine)
                        builder.Append("<param name=""ItemID"" value=""")
                        builder.Append(mstrItemName)
                        builder.Append(""">")
                        builder.Append(Utility.NewLine)

                    Case EssayEntry.File
                        ' R{item} is 1 when a file answer is already saved and 0 otherwise. The
                        ' EIF{item} hidden input is always 1.
                        builder.Append("<input type=""hidden"" name=""R")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" id=""R")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" value=""")

                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            builder.Append("1")
                        Else
                            builder.Append("0")
                        End If
                        builder.Append(""">")

                        builder.Append("<input type=""hidden"" name=""EIF")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" id=""EIF")
                        builder.Append(mlngItemSequence)
                        builder.Append(""" value=""1"">")

                        ' **********************************************
                        ' DIRECTIVES: FileTypes, FileTypesDescription
                        ' DIRECTIVES: FileSizeLimit
                        ' DIRECTIVES: BarLength, BarHeight, BarColor, BarBackgroundColor, BarBorder, WindowBackgroundColor, WindowBorder, TextColor, CloseButton
                        ' DIRECTIVES: ButtonImg, ButtonWidth, ButtonHeight, ButtonTextTopPadding, ButtonTextLeftPadding, ButtonText
                        ' DIRECTIVES: UploadButtonText, CancelText, FileUploadedText, NoFileSelectedText, SizeText, UploadMessage
                        Dim strFileTypes As String = params.Item("FileTypes")
                        Dim strFileTypesDescription As String = params.Item("FileTypesDescription")
                        Dim strFileSizeLimit As String = params.Item("FileSizeLimit")

                        Dim strSwfuBarLength As String = params.Item("BarLength")
                        Dim strSwfuBarHeight As String = params.Item("BarHeight")
                        Dim strSwfuBarColor As String = params.Item("BarColor")
                        Dim strSwfuBarBackgroundColor As String = params.Item("BarBackgroundColor")
                        Dim strSwfuBarBorder As String = params.Item("BarBorder")
                        Dim strSwfuWindowBackgroundColor As String = params.Item("WindowBackgroundColor")
                        Dim strSwfuWindowBorder As String = params.Item("WindowBorder")
                        Dim strSwfuTextColor As String = params.Item("TextColor")


                        Dim strButtonWidth As String = params.Item("ButtonWidth")
                        Dim strButtonHeight As String = params.Item("ButtonHeight")
                        Dim strButtonTextTopPadding As String = params.Item("ButtonTextTopPadding")
                        Dim strButtonTextLeftPadding As String = params.Item("ButtonTextLeftPadding")
                        Dim strButtonImg As String = params.Item("ButtonImg")
                        Dim strButtonText As String = params.Item("ButtonText")

                        Dim strUploadButtonText As String = params.Item("UploadButtonText")
                        Dim strCancelText As String = params.Item("CancelText")
                        Dim strFileUploadedText As String = params.Item("FileUploadedText")
                        Dim strNoFileSelectedText As String = params.Item("NoFileSelectedText")
                        Dim strSizeText As String = params.Item("SizeText")
                        Dim strUploadMessage As String = params.Item("UploadMessage")
                        ' A fresh essay script builder is started for the upload variables,
                        ' replacing any script from an earlier essay part.
                        msbEssayScript = New StringBuilder()

                        ' Missing captions get built-in English defaults. The button texts may
                        ' contain markup, because they are used as HTML.
                        If String.IsNullOrEmpty(strButtonText) Then strButtonText = "<span class=""veltadorEssayButtonText"">Select File to Upload</span>"
                        If String.IsNullOrEmpty(strFileUploadedText) Then strFileUploadedText = "File uploaded"
                        If String.IsNullOrEmpty(strNoFileSelectedText) Then strNoFileSelectedText = "No file selected"

                        If String.IsNullOrEmpty(strCancelText) Then strCancelText = "Cancel"
                        If String.IsNullOrEmpty(strUploadButtonText) Then strUploadButtonText = "<span class=""veltadorEssayButtonText"">Upload Selected File</span>"
                        If String.IsNullOrEmpty(strSizeText) Then strSizeText = "Size"

                        ' The upload table has a message row, a hidden row for the chosen file's
                        ' name and size (filled by script), and a row with the button placeholder
                        ' and status messages.
                        builder.Append("<table class=""VELTADORUploadTable"">")
                        builder.Append("<tr id=""VELTADORUploadSelect""><td colspan=""2"" class=""VELTADORFileUploadMessageCell"">")
                        builder.Append("<span class=""VELTADORUploadMessage"">")
                        builder.Append(strUploadMessage)
                        builder.Append("</span>&nbsp;<br />&nbsp;</td></tr>")

                        builder.Append("<tr id=""VELTADORUploadFile"" style=""display:none;""><td colspan=""2"" class=""VELTADORFileSelectedCell"">")
                        builder.Append("<span id=""VELTADORFileSelected"" class=""VELTADORSelectedFileName""></span><br /><span class=""VELTADORSelectedFileSize"">")
                        builder.Append(strSizeText)
                        builder.Append(": <span id=""VELTADORFileSize""></span></span></td></tr>")
                        builder.Append("<tr><td class=""VELTADORFileButtonCell""><span id=""veltadorButtonPlaceholder""></span></td>")
                        builder.Append("<td class=""VELTADORFileMessageCell"">&nbsp<span id=""VELTADORFileUploadedMessage"" class=""VELTADORFileUploadedMessage""")
                        ' Either the 'File uploaded' message or the 'No file selected' message
                        ' starts visible, depending on whether an answer is saved. The other
                        ' starts with display:none.
                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            builder.Append(""">")
                        Else
                            builder.Append(" style=""display:none;"">")
                        End If
                        builder.Append(strFileUploadedText)
                        builder.Append("</span>")
                        builder.Append("<span id=""VELTADORNoFileSelectedMessage"" class=""VELTADORNoFileSelectedMessage""")
                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            builder.Append(" style=""display:none;"">")
                        Else
                            builder.Append(""">")
                        End If
                        builder.Append(strNoFileSelectedText)
                        ' The cancel link starts hidden and calls veltadorCancelUpload.
                        builder.Append("</span><span id=""VELTADORCancelText"" style=""display:none;"">or <a href=""javascript:veltadorCancelUpload();"" class=""VELTADORFileCancelText"">")
                        builder.Append(strCancelText)
                        builder.Append("</a></span></td></tr></table>")

                        ' SWFUpload script
                        msbEssayScript.Append(Utility.NewLine)
                        ' Both button texts are URI-encoded into the essay script and decoded in
                        ' the browser, so quotes and markup in them survive.
                        msbEssayScript.Append("var veltadorButtonText = decodeURIComponent(""")
                        msbEssayScript.Append(Utility.EncodeURIComponent(strButtonText))
                        msbEssayScript.Append(""");")
                        msbEssayScript.Append(Utility.NewLine)
                        msbEssayScript.Append("var veltadorUploadButtonText = decodeURIComponent(""")
                        msbEssayScript.Append(Utility.EncodeURIComponent(strUploadButtonText))
                        msbEssayScript.Append(""");")
                        msbEssayScript.Append(Utility.NewLine)
                        ' Bar and window style variables take the directive value verbatim, or a
                        ' default: a 300 by 30 bar, blue bar and border on white, a white window
                        ' and border, and #d3d3d3 text. Numbers are written unquoted and colors
                        ' quoted.
                        If String.IsNullOrEmpty(strSwfuBarLength) Then
                            msbEssayScript.Append("var itdswfuBarLength = 300;")
                        Else
                            msbEssayScript.Append("var itdswfuBarLength = ")
                            msbEssayScript.Append(strSwfuBarLength)
                            msbEssayScript.Append(";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        msbEssayScript.Append("var itdswfuBarWidth = itdswfuBarLength;")
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuBarHeight) Then
                            msbEssayScript.Append("var itdswfuBarHeight = 30;")
                        Else
                            msbEssayScript.Append("var itdswfuBarHeight = ")
                            msbEssayScript.Append(strSwfuBarHeight)
                            msbEssayScript.Append(";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuBarColor) Then
                            msbEssayScript.Append("var itdswfuBarColor = ""blue"";")
                        Else
                            msbEssayScript.Append("var itdswfuBarColor = """)
                            msbEssayScript.Append(strSwfuBarColor)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuBarBackgroundColor) Then
                            msbEssayScript.Append("var itdswfuBarBackgroundColor = ""white"";")
                        Else
                            msbEssayScript.Append("var itdswfuBarBackgroundColor = """)
                            msbEssayScript.Append(strSwfuBarBackgroundColor)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuBarBorder) Then
                            msbEssayScript.Append("var itdswfuBarBorder = ""blue"";")
                        Else
                            msbEssayScript.Append("var itdswfuBarBorder = """)
                            msbEssayScript.Append(strSwfuBarBorder)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuWindowBackgroundColor) Then
                            msbEssayScript.Append("var itdswfuWindowBackgroundColor = ""white"";")
                        Else
                            msbEssayScript.Append("var itdswfuWindowBackgroundColor = """)
                            msbEssayScript.Append(strSwfuWindowBackgroundColor)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuWindowBorder) Then
                            msbEssayScript.Append("var itdswfuWindowBorder = ""white"";")
                        Else
                            msbEssayScript.Append("var itdswfuWindowBorder = """)
                            msbEssayScript.Append(strSwfuWindowBorder)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strSwfuTextColor) Then
                            msbEssayScript.Append("var itdswfuTextColor = ""#d3d3d3"";")
                        Else
                            msbEssayScript.Append("var itdswfuTextColor = """)
                            msbEssayScript.Append(strSwfuTextColor)
                            msbEssayScript.Append(""";")
                        End If
                        msbEssayScript.Append(Utility.NewLine)
                        msbEssayScript.Append("var itdswfuCloseButton = false;")
                        msbEssayScript.Append(Utility.NewLine)

                        ' The SWFUpload configuration goes into the page-load script, so the
                        ' uploader is created when the page loads.
                        mstrPageLoadScript.Append("itdswfu = new SWFUpload({")
                        mstrPageLoadScript.Append(Utility.NewLine)

                        ' The upload URL posts to VELTADORFile.aspx with cmd=SAVE, a
                        ' %querystringdata% placeholder and the attribute-encoded item name.
                        mstrPageLoadScript.Append(" upload_url: ""VELTADORFile.aspx?cmd=SAVE&data=%querystringdata%&item=")
                        mstrPageLoadScript.Append(HtmlAttributeEncode(mstrItemName))
                        mstrPageLoadScript.Append(""",")
                        mstrPageLoadScript.Append(Utility.NewLine)

                        ' The size limit, file types and description default to 20 MB, *.* and All
                        ' Files when not given. Given values are inserted inside quotes as
                        ' written.
                        If String.IsNullOrEmpty(strFileSizeLimit) Then
                            mstrPageLoadScript.Append(" file_size_limit : ""20 MB"",")
                        Else
                            mstrPageLoadScript.Append(" file_size_limit : """)
                            mstrPageLoadScript.Append(strFileSizeLimit)
                            mstrPageLoadScript.Append(""",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strFileTypes) Then
                            mstrPageLoadScript.Append(" file_types : ""*.*"",")
                        Else
                            mstrPageLoadScript.Append(" file_types : """)
                            mstrPageLoadScript.Append(strFileTypes)
                            mstrPageLoadScript.Append(""",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strFileTypesDescription) Then
                            mstrPageLoadScript.Append(" file_types_description : ""All Files"",")
                        Else
                            mstrPageLoadScript.Append(" file_types_description : """)
                            mstrPageLoadScript.Append(strFileTypesDescription)
                            mstrPageLoadScript.Append(""",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        ' The upload and queue limits are fixed at 0 and 1.
                        mstrPageLoadScript.Append(" file_upload_limit : ""0"",")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" file_queue_limit : ""1"",")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        ' Every uploader event is wired to a veltador-prefixed handler function
                        ' that page script must define.
                        mstrPageLoadScript.Append(" swfupload_loaded_handler : veltadorSWFUReady,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" file_dialog_complete_handler : veltadorFileDialogComplete,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" upload_start_handler : veltadorStartUpload,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" file_queue_error_handler : veltadorSWFUError,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" upload_error_handler : veltadorSWFUError,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" upload_progress_handler : veltadorUploadProgress,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" upload_success_handler : veltadorUploadSuccess,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" upload_complete_handler : veltadorUploadComplete,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" file_queued_handler : veltadorFileQueued,")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append(" flash_url : ""VELTADOR/swfupload.swf"",")
                        mstrPageLoadScript.Append(Utility.NewLine)

                        mstrPageLoadScript.Append(" button_placeholder_id : ""veltadorButtonPlaceholder"",")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        ' The button defaults to DefaultEssayButton.png at 120 by 22 pixels, with
                        ' text padding of 1 at the top and 5 at the left.
                        If String.IsNullOrEmpty(strButtonImg) Then
                            mstrPageLoadScript.Append(" button_image_url : ""images/FileEssay/DefaultEssayButton.png"",")
                        Else
                            mstrPageLoadScript.Append(" button_image_url : """)
                            mstrPageLoadScript.Append(strButtonImg)
                            mstrPageLoadScript.Append(""",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strButtonWidth) Then
                            mstrPageLoadScript.Append(" button_width : 120,")
                        Else
                            mstrPageLoadScript.Append(" button_width : ")
                            mstrPageLoadScript.Append(strButtonWidth)
                            mstrPageLoadScript.Append(",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strButtonHeight) Then
                            mstrPageLoadScript.Append(" button_height : 22,")
                        Else
                            mstrPageLoadScript.Append(" button_height : ")
                            mstrPageLoadScript.Append(strButtonHeight)
                            mstrPageLoadScript.Append(",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strButtonTextTopPadding) Then
                            mstrPageLoadScript.Append(" button_text_top_padding : 1,")
                        Else
                            mstrPageLoadScript.Append(" button_text_top_padding : ")
                            mstrPageLoadScript.Append(strButtonTextTopPadding)
                            mstrPageLoadScript.Append(",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)
                        If String.IsNullOrEmpty(strButtonTextLeftPadding) Then
                            mstrPageLoadScript.Append(" button_text_left_padding : 5,")
                        Else
                            mstrPageLoadScript.Append(" button_text_left_padding : ")
                            mstrPageLoadScript.Append(strButtonTextLeftPadding)
                            mstrPageLoadScript.Append(",")
                        End If
                        mstrPageLoadScript.Append(Utility.NewLine)


                        mstrPageLoadScript.Append(" button_text : """)
                        ' Double quotes in the button text are escaped with a backslash, so the
                        ' text stays inside its double-quoted JavaScript string.
                        mstrPageLoadScript.Append(strButtonText.Replace("""", "\"""))
                        mstrPageLoadScript.Append(""",")
                        mstrPageLoadScript.Append(Utility.NewLine)

                        mstrPageLoadScript.Append(" debug : false")
                        mstrPageLoadScript.Append(Utility.NewLine)
                        mstrPageLoadScript.Append("});")

                    Case EssayEntry.TinyMCE
                        ' Every toolbar feature defaults to shown, and features are narrowed only
                        ' when a numeric Tools bitmask is given. The three counters are decided
                        ' separately below.
                        Dim showClipboardButtons As Boolean = True
                        Dim showFontSize = True
                        Dim showBulletList = True
                        Dim showIndent = True
                        Dim characterFormat = True
                        Dim showTabs = True
                        Dim showCharMap = True
                        Dim showRemain = True
                        Dim tinyMCEToolsValue As Long = 0
                        ' SpellCheck is read here and compared with 'true' when the init options
                        ' are written. AutoCorrect and AutoCapitalize are read but not used on
                        ' this path.
                        Dim isTinyMCESpellCheck = params.Item("SpellCheck")
                        Dim isTinyMCEAutoCorrect = params.Item("AutoCorrect")
                        Dim isTinyMCEAutoCapitalize = params.Item("AutoCapitalize")
                        Dim listOfEssayToolButtons As New StringBuilder()
                        Dim listOfEssayPlugins As New StringBuilder()
                        Dim currentLanguage = "ENU"
                        Dim currentBrowserLanguage = "en"
                        Dim tinymceLanguageFileInBrowserLanguage As String = String.Empty
                        Dim tinymceLanguageFile As String = String.Empty

                        ' *****************************************************************************************************************************************
                        '*        Set TinyMCE localization
                        ' *****************************************************************************************************************************************
                        ' ** IMPORTANT **:  See code section where TinyMCE is loaded
                        ' **                all language changes are handled more extensively
                        ' =============================================================================================================================================================

                        Dim iso6392Culture As System.Globalization.CultureInfo

                        ' The test language comes back from the GetLanguage handler through its
                        ' argument, defaulting to ENU. It is then converted to a browser language
                        ' code.
                        RaiseEvent GetLanguage(currentLanguage)
                        tinymceLanguageFileInBrowserLanguage = PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(currentLanguage)
                        ' A two-letter result becomes the browser language with no separate full
                        ' code. A longer result such as 'fr-CA' keeps the full code and uses its
                        ' first two letters. An empty result falls back to 'en'.
                        If tinymceLanguageFileInBrowserLanguage.Length = 2 Then
                            currentBrowserLanguage = tinymceLanguageFileInBrowserLanguage
                            tinymceLanguageFileInBrowserLanguage = ""
                        ElseIf tinymceLanguageFileInBrowserLanguage.Length > 2 Then
                            currentBrowserLanguage = tinymceLanguageFileInBrowserLanguage.Substring(0, 2)
                        Else
                            currentBrowserLanguage = "en"
                            tinymceLanguageFileInBrowserLanguage = ""
                        End If

                        ' Default to ENG when en language is requested
                        If currentBrowserLanguage.Equals("en", StringComparison.OrdinalIgnoreCase) Then
                            ' For English both codes are cleared, so no language option is written
                            ' and TinyMCE keeps its built-in strings.
                            currentBrowserLanguage = String.Empty
                            tinymceLanguageFileInBrowserLanguage = String.Empty
                        End If

                        ' Set variables used to determine if TinyMCE Language file exist and to set page direction
                        iso6392Culture = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(currentLanguage)

                        ' When HttpRuntime.AppDomainAppPath is Nothing, If() uses the AppDomain
                        ' base directory instead.
                        Dim applicationPath As String = If(System.Web.HttpRuntime.AppDomainAppPath, AppDomain.CurrentDomain.BaseDirectory)

                        ' First try the browser language
                        If (currentBrowserLanguage.Length > 0) AndAlso (File.Exists(Path.Combine(applicationPath, String.Format("scripts/tinymce/langs/{0}.js", currentBrowserLanguage).Replace("/", Path.DirectorySeparatorChar)))) Then
                            ' A language is used only if scripts/tinymce/langs/{code}.js exists
                            ' under the application path. The two-letter code is tried first, then
                            ' the full code, with '/' replaced by the platform separator before
                            ' the check.
                            tinymceLanguageFile = currentBrowserLanguage
                        End If
                        ' Then try the test language
                        If String.IsNullOrEmpty(tinymceLanguageFile) AndAlso (tinymceLanguageFileInBrowserLanguage.Length > 0) AndAlso (File.Exists(Path.Combine(applicationPath, String.Format("scripts/tinymce/langs/{0}.js", tinymceLanguageFileInBrowserLanguage).Replace("/", Path.DirectorySeparatorChar)))) Then
                            tinymceLanguageFile = tinymceLanguageFileInBrowserLanguage
                        End If
                        ' *****************************************************************************************************************************************
                        ' ** IMPORTANT **:  See code section where TinyMCE is loaded
                        ' **                all language changes are handled more extensively

                        If params.Contains("Tools") AndAlso
                            Utility.IsStringNumeric(params.Item("Tools"), Nothing) Then
                            ' Tools bits: 1 clipboard, 4 font size, 8 lists, 16 indent, 32
                            ' bold/italic/underline, 512 tabs, 1024 character map. Bits 2, 64, 128
                            ' and 256 are read below for undo/redo and the counters. Tools = 5
                            ' keeps only clipboard and font size.
                            tinyMCEToolsValue = Convert.ToInt64(params.Item("Tools"))

                            showClipboardButtons = (tinyMCEToolsValue And &H1) <> 0
                            showFontSize = (tinyMCEToolsValue And &H4) <> 0
                            showBulletList = (tinyMCEToolsValue And &H8) <> 0
                            showIndent = (tinyMCEToolsValue And &H10) <> 0
                            characterFormat = (tinyMCEToolsValue And &H20) <> 0
                            showTabs = (tinyMCEToolsValue And &H200) <> 0
                            showCharMap = (tinyMCEToolsValue And &H400) <> 0
                        End If

                        ' Each counter takes an explicit 0/1 or 'true' first, and otherwise its
                        ' Tools bit. Without Tools the mask is 0, so all three counters are off,
                        ' including showRemain despite its True initial value.
                        If Utility.IsStringNumeric(params.Item("ShowWordCount"), Nothing) Then
                            showWordCount = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowWordCount")))
                        ElseIf String.Compare(params.Item("ShowWordCount"), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                            showWordCount = True
                        Else
                            showWordCount = (tinyMCEToolsValue And &H40) <> 0
                        End If

                        If Utility.IsStringNumeric(params.Item("ShowCharacterCount"), Nothing) Then
                            showCharCount = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowCharacterCount")))
                        ElseIf String.Compare(params.Item("ShowCharacterCount"), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                            showCharCount = True
                        Else
                            showCharCount = (tinyMCEToolsValue And &H80) <> 0
                        End If

                        If Utility.IsStringNumeric(params.Item("ShowRemain"), Nothing) Then
                            showRemain = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowRemain")))
                        ElseIf String.Compare(params.Item("ShowRemain"), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                            showRemain = True
                        Else
                            showRemain = (tinyMCEToolsValue And &H100) <> 0
                        End If

                        ' showButtonBar is set but not used by the TinyMCE output.
                        showButtonBar = True

                        ' showUndoRedo starts False. It takes a numeric value when one is given,
                        ' or the Tools bit 2 when the attribute is exactly 'false' (any casing).
                        ' Any other value, or none, leaves undo and redo off.
                        If Utility.IsStringNumeric(params.Item("ShowUndoRedo"), Nothing) Then
                            showUndoRedo = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowUndoRedo")))
                        ElseIf String.Compare(params.Item("ShowUndoRedo"), "false", StringComparison.OrdinalIgnoreCase) = 0 Then
                            showUndoRedo = (tinyMCEToolsValue And &H2) <> 0
                        End If

                        ' Word for web, word, excel, ppt have ctrl + x ctrl + v as cut and paste
                        ' Add cut, copy and paste menu options
                        If showClipboardButtons Then
                            ' Toolbar groups are joined with '| ' and plugin names with a space by
                            ' the shared helper. Lists, tabs and charmap also load the plugin
                            ' their buttons need.
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "cut copy paste", "| ")
                        End If

                        ' Add undo, redo menu options
                        If showUndoRedo Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "undo redo", "| ")
                        End If

                        ' Add the font size selection option. This includes the font name
                        If showFontSize Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "fontsizeselect", "| ")
                        End If

                        ' Add menu options for list styles and indentation levels
                        If showBulletList Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "bullist numlist", "| ")
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayPlugins, "lists", " ")
                        End If
                        If showIndent Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "indent outdent", "| ")
                        End If
                        If characterFormat Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "bold italic underline", "| ")
                        End If

                        ' Add custom statistics for accessibility
                        If showWordCount OrElse showCharCount OrElse showRemain Then
                            ' The wordcount plugin loads when any counter is wanted, but the
                            ' wordcount toolbar button is added only for the remaining count.
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayPlugins, "wordcount", " ")
                            If showRemain Then
                                Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "wordcount", "| ")
                            End If
                        End If

                        ' Tell tinymce to create special editing controls for tabs
                        If showTabs Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "tabs", "| ")
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayPlugins, "tabs", " ")
                        End If

                        ' Add the ability to insert any unicode character
                        ' This feature shows a translatable extended set of characters
                        If showCharMap Then
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayToolButtons, "charmap", "| ")
                            Utility.AppendToStringBuilderWithDelimiter(listOfEssayPlugins, "charmap", " ")
                        End If

                        ' An empty Width or Height defaults to expression text for 80% of the
                        ' viewport size. The text is then written into the init options.
                        If cotsWidth.Length = 0 Then
                            cotsWidth = "(Math.max(document.documentElement.clientWidth || 0, window.innerWidth || 0) * 0.8).toString()"
                        End If

                        If cotsHeight.Length = 0 Then
                            cotsHeight = "(Math.max(document.documentElement.clientHeight || 0, window.innerHeight || 0) * 0.8).toString()"
                        End If

                        ' intColumns and intRows are never assigned on this path, so the textarea
                        ' gets cols and rows of 0. The saved answer is HTML-encoded as the initial
                        ' content. The id R{item} is what the init selector targets.
                        builder.AppendFormat("<textarea id=""R{0}"" name=""R{0}"" class=""ITSTinyMCE"" cols=""{1}"" rows=""{2}"">", mlngItemSequence, intColumns, intRows)
                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            builder.Append(HtmlEncode(mstrItemAnswer))
                        End If
                        builder.Append("</textarea>")
                        builder.Append(Utility.NewLine)
                        ' Initialize tinyMCE, must be done after the output is sent because the required field
                        ' might not exists until after that time locally.
                        builder.Append("<script>")
                        ' The init script is written right after the textarea, so the selector
                        ' target already exists when the script runs.
                        builder.Append("tinymce.init({")
                        ' Always off because it would cause an external login request.
                        builder.Append("branding: false,")
                        ' Do not show the editor path at the bottom of the editor control.
                        ' It causes alignment and sizing issues
                        builder.Append("elementpath: false,")
                        builder.AppendFormat("selector: '#R{0}',", mlngItemSequence)
                        ' An empty plugin or toolbar list gives an empty string option, which
                        ' shows no extra plugins or buttons.
                        builder.AppendFormat("plugins: '{0}',", listOfEssayPlugins.ToString())
                        ' Hide menu bar can only be removed from the UI by setting this to an empty string.
                        ' Hidden drop-down menu options are also disabled.
                        builder.Append("menubar: '',")
                        ' Set the the TinyMCE text buttons
                        builder.AppendFormat("toolbar: '{0}',", listOfEssayToolButtons.ToString())
                        ' Set the language to use for the TinyMCE controls
                        If Not String.IsNullOrEmpty(tinymceLanguageFile) Then
                            ' The language option is written only when a language file was found.
                            ' Right-to-left cultures also switch the editor direction.
                            builder.AppendFormat("language: '{0}',", tinymceLanguageFile)
                            If iso6392Culture.TextInfo.IsRightToLeft Then
                                builder.Append("directionality: 'rtl',")
                            End If
                        End If
                        ' A read-only page makes the editor read-only through the readonly option.
                        If mblnPageReadOnly Then
                            builder.Append("readonly: 1,")
                        End If
                        ' The correct width and height of the TinyMCE object is set by specifying the width and height option
                        ' with the desired value of "100%"
                        ' The answer key width and height of the TinyMCE object is set by specifying the width and height option
                        ' with the desired dimensions as size values in pixels.
                        ' Style element dimensions should be (a little) larger than the editor ocject because the minimized
                        ' elements can't be disable in the UI but do take up whitespace. The size of the minimized elements
                        ' varies depending on the screen resolution setting.
                        If Not String.IsNullOrEmpty(cotsWidth) Then
                            builder.AppendFormat("width: '{0}',", cotsWidth)
                        End If
                        If Not String.IsNullOrEmpty(cotsHeight) Then
                            builder.AppendFormat("height: '{0}',", cotsHeight)
                        End If
                        ' Browser spell check is on when the test option enables it or the
                        ' SpellCheck attribute is 'true' in any casing.
                        If (TestOptions And TestOptionsType.SpellCheckEnabled) <> 0 OrElse isTinyMCESpellCheck.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                            builder.Append("browser_spellcheck: true,")
                        End If
                        If showRemain Then
                            builder.Append("wordcount_show_remaining: true,")
                        End If
                        ' Word and character limits are written only when numeric, so a
                        ' non-numeric MaxWords is left out rather than inserted into the script.
                        If Utility.IsStringNumeric(minWords, Nothing) Then
                            builder.AppendFormat("wordcount_min_words: {0},", minWords)
                        End If
                        If Utility.IsStringNumeric(maxWords, Nothing) Then
                            builder.AppendFormat("wordcount_max_words: {0},", maxWords)
                        End If
                        If Utility.IsStringNumeric(entryMaxLength, Nothing) Then
                            builder.AppendFormat("wordcount_max_characters: {0},", entryMaxLength)
                        End If
                        If Utility.IsStringNumeric(entryMinLength, Nothing) Then
                            builder.AppendFormat("wordcount_min_characters: {0},", entryMinLength)
                        End If
                        ' The status bar that hosts the counts is shown only when some counter is
                        ' wanted.
                        If showWordCount OrElse showCharCount OrElse showRemain Then
                            builder.Append("statusbar: true,")
                        Else
                            builder.Append("statusbar: false,")
                        End If
                        builder.Append("toolbar_mode: 'floating',")
                        ' The setup hook copies the editor content back into the textarea on every
                        ' change, undo, redo and key release, so a form post reads the current
                        ' text.
                        builder.Append("setup : function(editor) { editor.on('Change Undo Redo keyup', function() { editor.save(); }); }")
                        builder.Append("});")
                        builder.Append("</script>")

                    Case Else
                        ' The text editor's button captions default to English texts when not
                        ' given.
                        Dim CopyText As String = params.Item("CopyText")
                        Dim CutText As String = params.Item("CutText")
                        Dim PasteText As String = params.Item("PasteText")
                        Dim UndoText As String = params.Item("UndoText")
                        Dim RedoText As String = params.Item("RedoText")
                        Dim WordCountText As String = params.Item("WordCountText")
                        Dim HideCharCountText As String = params.Item("HideCharCountText")
                        Dim entrySpellCheck As String = params.Item("SpellCheck")
                        Dim entryAutoCorrect As String = params.Item("AutoCorrect")
                        Dim entryAutoCapitalize As String = params.Item("AutoCapitalize")
                        If String.IsNullOrEmpty(CopyText) Then CopyText = "Copy"
                        If String.IsNullOrEmpty(CutText) Then CutText = "Cut"
                        If String.IsNullOrEmpty(PasteText) Then PasteText = "Paste"
                        If String.IsNullOrEmpty(UndoText) Then UndoText = "Undo"
                        If String.IsNullOrEmpty(RedoText) Then RedoText = "Redo"
                        If String.IsNullOrEmpty(WordCountText) Then WordCountText = "Word Count"
                        If String.IsNullOrEmpty(HideCharCountText) Then HideCharCountText = "Hide Char Count"

                        ' Mode 'manual' in any casing turns on manual mode.
                        If String.Compare(strMode, "manual", StringComparison.OrdinalIgnoreCase) = 0 Then
                            blnManualMode = True
                        End If

                        ' Outside manual mode each counter accepts 0/1 or 'true' and is off
                        ' otherwise. Manual mode turns every bar, counter and the language bar
                        ' off.
                        If Not blnManualMode Then
                            If Utility.IsStringNumeric(params.Item("ShowWordCount"), Nothing) Then
                                showWordCount = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowWordCount")))
                            ElseIf String.Compare(params.Item("ShowWordCount"), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                                showWordCount = True
                            Else
                                showWordCount = False
                            End If

                            If Utility.IsStringNumeric(params.Item("ShowCharacterCount"), Nothing) Then
                                showCharCount = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowCharacterCount")))
                            ElseIf String.Compare(params.Item("ShowCharacterCount"), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                                showCharCount = True
                            Else
                                showCharCount = False
                            End If

                            ' Outside manual mode the button bar defaults to shown, while
                            ' undo/redo and the language bar default to hidden until the
                            ' attributes below enable them.
                            showButtonBar = True
                            showUndoRedo = False
                            booLanguageBar = False

                            ' pulled in from legacy for the touchscreen essay
                            If Utility.IsStringNumeric(params.Item("ShowButtonBar"), Nothing) Then
                                ' ShowButtonBar accepts 0/1, and the literal 'false' also hides
                                ' the bar. Any other text keeps the default of shown.
                                showButtonBar = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowButtonBar")))
                            ElseIf String.Compare(params.Item("ShowButtonBar"), "false", StringComparison.OrdinalIgnoreCase) = 0 Then
                                showButtonBar = False
                            End If

                            If Utility.IsStringNumeric(params.Item("ShowUndoRedo"), Nothing) Then
                                ' ShowUndoRedo accepts 0/1. 'false' keeps it hidden, and any other
                                ' text also leaves the default of hidden.
                                showUndoRedo = Convert.ToBoolean(Convert.ToInt32(params.Item("ShowUndoRedo")))
                            ElseIf String.Compare(params.Item("ShowUndoRedo"), "false", StringComparison.OrdinalIgnoreCase) = 0 Then
                                showUndoRedo = False
                            End If

                            If params.Contains("KeyboardLayouts") Then
                                ' KeyboardLayouts is a ';'-separated list, and its presence alone
                                ' turns the language bar on.
                                strKeyboardLayouts = params.Item("KeyboardLayouts").Split(";".ToCharArray())
                                booLanguageBar = True
                            End If
                        Else
                            showWordCount = False
                            showCharCount = False
                            showButtonBar = False
                            showUndoRedo = False
                            booLanguageBar = False
                        End If

                        ' A fresh essay script builder holds the text editor's variables and
                        ' button functions.
                        msbEssayScript = New System.Text.StringBuilder()
                        ' UTE is false only for the html entry type and true for every other entry
                        ' handled here.
                        If strEntry.Equals("html", StringComparison.OrdinalIgnoreCase) Then
                            msbEssayScript.Append("var UTE = false;")
                            msbEssayScript.Append(Utility.NewLine)
                        Else
                            msbEssayScript.Append("var UTE = true;")
                            msbEssayScript.Append(Utility.NewLine)
                        End If

                        If Not (mblnPageReadOnly) Then
                            ' Keyboard layout data and options are produced only for editable
                            ' pages with a language bar.
                            If booLanguageBar Then

                                ' from legacy
                                sbLanguageOptions = New StringBuilder

                                msbEssayScript.Append("var vCurrentKeyboardLayout = -1;")
                                msbEssayScript.Append(Utility.NewLine)
                                msbEssayScript.Append("var vKeyboardLayout = new Array();")
                                msbEssayScript.Append(Utility.NewLine)

                                ' onchange event is used instead of onclick because the list
                                ' will not work properly if flipEssayLayout just reloads an
                                ' identical select list.
                                mstrKeyboardLayoutStart = "flipEssayLayout('R" + mlngItemSequence.ToString() + "', 0);" + Utility.NewLine
                                ' end of from legacy

                                For Each strKeyboardLayout In strKeyboardLayouts

                                    ' Each layout is
                                    ' 'description,localeId[,convBits[,convStatus[,showLangBar]]]',
                                    ' and missing trailing parts default to 0, 0 and false.
                                    ' 'Layout A,100' gives { description:'Layout A', localeId:100,
                                    ' convBits:0, convStatus:0, showLangBar:false } with option
                                    ' value 0.
                                    Dim strKeyBoardParts = strKeyboardLayout.Split(",".ToCharArray())

                                    ' output the KeyboardLayout option values
                                    sbLanguageOptions.Append("<option value='")
                                    sbLanguageOptions.Append(intKeyboardLayoutCount)
                                    sbLanguageOptions.Append("'")

                                    ' default the funded keyboard to selected
                                    If intKeyboardLayoutCount = 0 Then
                                        ' The first layout in the list is the preselected option.
                                        sbLanguageOptions.Append(" selected")
                                    End If

                                    sbLanguageOptions.Append(">")
                                    sbLanguageOptions.Append(strKeyBoardParts(0))
                                    sbLanguageOptions.Append("</option>")
                                    sbLanguageOptions.Append(Utility.NewLine)

                                    ' ouput the initialization JavaScript
                                    msbEssayScript.Append("vKeyboardLayout[")
                                    ' Layout data is indexed by the same running count used as the
                                    ' option value, so the select's value picks the matching array
                                    ' entry.
                                    msbEssayScript.Append(intKeyboardLayoutCount)
                                    msbEssayScript.Append("] = { description:'")
                                    msbEssayScript.Append(strKeyBoardParts(0))
                                    msbEssayScript.Append("', localeId:")
                                    msbEssayScript.Append(strKeyBoardParts(1))
                                    msbEssayScript.Append(", convBits:")
                                    If strKeyBoardParts.Length > 2 Then
                                        msbEssayScript.Append(strKeyBoardParts(2))
                                    Else
                                        msbEssayScript.Append("0")
                                    End If
                                    msbEssayScript.Append(", convStatus:")
                                    If strKeyBoardParts.Length > 3 Then
                                        msbEssayScript.Append(strKeyBoardParts(3))
                                    Else
                                        msbEssayScript.Append("0")
                                    End If
                                    msbEssayScript.Append(", showLangBar:")
                                    If strKeyBoardParts.Length > 4 Then
                                        msbEssayScript.Append(strKeyBoardParts(4))
                                    Else
                                        msbEssayScript.Append("false")
                                    End If
                                    msbEssayScript.Append(" }")
                                    msbEssayScript.Append(Utility.NewLine)
                                    ' The running count also decides later whether the selector
                                    ' appears, which needs more than one layout.
                                    intKeyboardLayoutCount += 1
                                Next
                            End If
                        End If

                        ' Cut, paste and copy handler functions are always defined, so the toolbar
                        ' buttons always find them. On a read-only page their bodies are empty,
                        ' and each call checks that essayEditor exists.
                        msbEssayScript.Append("function btnCut_Clicked() {")
                        If Not (mblnPageReadOnly) Then
                            msbEssayScript.Append("if( typeof essayEditor != 'undefined' ) essayEditor.doCut();")
                        End If
                        msbEssayScript.Append("}")
                        msbEssayScript.Append(Utility.NewLine)
                        msbEssayScript.Append("function btnPaste_Clicked() {")
                        If Not (mblnPageReadOnly) Then
                            msbEssayScript.Append("if( typeof essayEditor != 'undefined' ) essayEditor.doPaste();")
                        End If
                        msbEssayScript.Append("}")
                        msbEssayScript.Append(Utility.NewLine)
                        msbEssayScript.Append("function btnCopy_Clicked() {")
                        If Not (mblnPageReadOnly) Then
                            msbEssayScript.Append("if( typeof essayEditor != 'undefined' ) essayEditor.doCopy();")
                        End If
                        msbEssayScript.Append("}")
                        msbEssayScript.Append(Utility.NewLine)

                        ' Undo and redo handlers are defined only when undo/redo is shown or in
                        ' manual mode. Those are the cases where the built-in buttons or the
                        ' EssayButton part refer to them.
                        If showUndoRedo OrElse blnManualMode Then
                            msbEssayScript.Append("function btnUndo_Clicked() {")
                            If Not (mblnPageReadOnly) Then
                                msbEssayScript.Append("if( typeof essayEditor != 'undefined' ) essayEditor.doUndo();")
                            End If
                            msbEssayScript.Append("}")
                            msbEssayScript.Append(Utility.NewLine)
                            msbEssayScript.Append("function btnRedo_Clicked() {")
                            If Not (mblnPageReadOnly) Then
                                msbEssayScript.Append("if( typeof essayEditor != 'undefined' ) essayEditor.doRedo();")
                            End If
                            msbEssayScript.Append("}")
                            msbEssayScript.Append(Utility.NewLine)
                        End If
                        ' The text editor defaults to 80% width and height when no size was given.
                        If cotsWidth.Length = 0 Then
                            cotsWidth = "80%"
                        End If
                        If cotsHeight.Length = 0 Then
                            cotsHeight = "80%"
                        End If

                        If Not blnManualMode Then
                            ' Outside manual mode the editor sits in table ESTD{item}, which
                            ' starts hidden with visibility:hidden. Its first row holds the
                            ' toolbar and counters, its second row the editor.
                            builder.Append("<table width='1%' style='visibility:hidden;' name='ESTD")
                            builder.Append(mlngItemSequence)
                            builder.Append("' id='ESTD")
                            builder.Append(mlngItemSequence)
                            builder.Append("' border='0' cellspacing='0' cellpadding='0'>")
                            builder.Append(Utility.NewLine)
                            builder.Append("<tr>")
                            builder.Append(Utility.NewLine)
                            ' The visible button bar marks the buttons unselectable, and mousedown
                            ' returns false so clicking a button does not take focus from the
                            ' editor.
                            If showButtonBar Then
                                builder.Append("<td width='40%' height='35' align='left' nowrap>")
                                builder.Append("<button class='btnbox' onclick='btnCopy_Clicked()' ondblclick='btnCopy_Clicked()' onmousedown='return false;' name='btnCopy' id='btnCopy' unselectable='on'>")
                                builder.Append(CopyText)
                                builder.Append("</button>&nbsp; ")
                                builder.Append("<button class='btnbox' onclick='btnCut_Clicked()' ondblclick='btnCut_Clicked()' onmousedown='return false;' name='btnCut' id='btnCut' unselectable='on'>")
                                builder.Append(CutText)
                                builder.Append("</button>&nbsp; ")
                                builder.Append("<button class='btnbox' onclick='btnPaste_Clicked()' ondblclick='btnPaste_Clicked()' onmousedown='return false;' name='btnPaste' id='btnPaste' unselectable='on'>")
                                builder.Append(PasteText)
                                builder.Append("</button>&nbsp; ")
                                If showUndoRedo Then
                                    builder.Append("<button class='btnbox' onclick='btnUndo_Clicked()' ondblclick='btnUndo_Clicked()' onmousedown='return false;' name='btnUndo' id='btnUndo' unselectable='on'>")
                                    builder.Append(UndoText)
                                    builder.Append("</button>&nbsp; ")
                                    builder.Append("<button class='btnbox' onclick='btnRedo_Clicked()' ondblclick='btnRedo_Clicked()' onmousedown='return false;' name='btnRedo' id='btnRedo' unselectable='on'>")
                                    builder.Append(RedoText)
                                    builder.Append("</button>&nbsp; ")
                                End If

                                builder.Append("</td>")
                            Else
                                ' With the button bar off, the same buttons are still written in a
                                ' hidden cell, keeping their ids and the row height.
                                builder.Append("<td style='visibility:hidden' width='40%' height='35' align='left' nowrap>")
                                builder.Append("<button class='btnbox' onclick='btnCopy_Clicked()' ondblclick='btnCopy_Clicked()' onmousedown='return false;' name='btnCopy' id='btnCopy'>")
                                builder.Append(CopyText)
                                builder.Append("</button>&nbsp; ")
                                builder.Append("<button class='btnbox' onclick='btnCut_Clicked()' ondblclick='btnCut_Clicked()' onmousedown='return false;' name='btnCut' id='btnCut'>")
                                builder.Append(CutText)
                                builder.Append("</button>&nbsp; ")
                                builder.Append("<button class='btnbox' onclick='btnPaste_Clicked()' ondblclick='btnPaste_Clicked()' onmousedown='return false;' name='btnPaste' id='btnPaste'>")
                                builder.Append(PasteText)
                                builder.Append("</button>&nbsp; ")
                                If showUndoRedo Then
                                    builder.Append("<button class='btnbox' onclick='btnUndo_Clicked()' ondblclick='btnUndo_Clicked()' onmousedown='return false;' name='btnUndo' id='btnUndo'>")
                                    builder.Append(UndoText)
                                    builder.Append("</button>&nbsp; ")
                                    builder.Append("<button class='btnbox' onclick='btnRedo_Clicked()' ondblclick='btnRedo_Clicked()' onmousedown='return false;' name='btnRedo' id='btnRedo'>")
                                    builder.Append(RedoText)
                                    builder.Append("</button>")
                                End If

                                builder.Append("</td>")
                            End If
                            builder.Append("<td align='right' style='font:bold 10px arial;padding-right:10px;'>")
                            ' The wordcount span is always present. It is visible when word count
                            ' is shown, hidden but keeping its space when no counter is shown, and
                            ' removed from layout when only the character count is shown.
                            If showWordCount Then
                                builder.Append(WordCountText)
                                builder.Append(": <span id='wordcount'>0</span>")
                            ElseIf Not showCharCount Then
                                builder.Append("<span style='visibility:hidden;'>")
                                builder.Append(WordCountText)
                                builder.Append(": <span id='wordcount'>0</span></span>")
                            Else
                                builder.Append("<span style='display:none;'>")
                                builder.Append(WordCountText)
                                builder.Append(": <span id='wordcount'>0</span></span>")
                            End If

                            ' The character count has a hide/show button for R{item} and a
                            ' read-only-looking input that blurs itself on focus.
                            If showCharCount Then
                                builder.Append("<button class='btnboxlarge' onclick='hideShowCharCount(this, ""R")
                                builder.Append(mlngItemSequence)
                                builder.Append(""");' name='btnCharCount' id='btnCharCount'>")
                                builder.Append(HideCharCountText)
                                builder.Append("</button> ")
                                builder.Append("<input type='text' onfocus='this.blur();' style='border: 0px none black; font:bold 16px arial; text-align: right;' size='3' id='charactercount' value='0'>&nbsp; ")
                            End If
                            If Not mblnPageReadOnly Then
                                ' The layout selector appears only with more than one layout. It
                                ' calls flipEssayLayout with the chosen index.
                                If booLanguageBar AndAlso intKeyboardLayoutCount > 1 Then
                                    builder.Append("<select class='layoutSelect' id='essayKeyboardLayout' onchange='flipEssayLayout(""R")
                                    builder.Append(mlngItemSequence)
                                    builder.Append(""", parseInt(this.options[this.selectedIndex].value));'>")
                                    builder.Append(Utility.NewLine)
                                    builder.Append(sbLanguageOptions.ToString())
                                    builder.Append("</select>")
                                    builder.Append(Utility.NewLine)
                                End If
                            End If
                            builder.Append("</td>")
                            builder.Append(Utility.NewLine)
                            builder.Append("</tr>")
                            builder.Append(Utility.NewLine)
                            builder.Append("<tr valign='top'>")
                            builder.Append(Utility.NewLine)
                            builder.Append("<td colspan='2'>")
                            builder.Append(Utility.NewLine)
                        Else
                            ' Manual mode uses a hidden div with the same ESTD{item} id instead of
                            ' the table.
                            builder.Append("<div width='1%' style='visibility:hidden;' name='ESTD")
                            builder.Append(mlngItemSequence)
                            builder.Append("' id='ESTD")
                            builder.Append(mlngItemSequence)
                            builder.Append("'>")
                            builder.Append(Utility.NewLine)
                        End If
                        builder.Append("<script>")
                        builder.Append(Utility.NewLine)
                        builder.Append("<!--")
                        builder.Append(Utility.NewLine)
                        ' The editor object is created with the item sequence as its id, and
                        ' properties are set before create is called.
                        builder.Append("var essayEditor = new EDITOR();")
                        builder.Append(Utility.NewLine)
                        builder.Append("essayEditor.id = ")
                        builder.Append(mlngItemSequence)
                        builder.Append(";")
                        builder.Append(Utility.NewLine)

                        ' Size properties are written only when set, as quoted strings.
                        If Not String.IsNullOrEmpty(cotsHeight) Then
                            builder.Append("essayEditor.height = '")
                            builder.Append(cotsHeight)
                            builder.Append("';")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(cotsWidth) Then
                            builder.Append("essayEditor.width = '")
                            builder.Append(cotsWidth)
                            builder.Append("';")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(entryHeight) Then
                            builder.Append("essayEditor.textHeight = '")
                            builder.Append(entryHeight)
                            builder.Append("';")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(entryWidth) Then
                            builder.Append("essayEditor.textWidth = '")
                            builder.Append(entryWidth)
                            builder.Append("';")
                            builder.Append(Utility.NewLine)
                        End If
                        ' Ctrl+A blocking is on only when BlockCtrlA is exactly '1'.
                        If Not String.IsNullOrEmpty(datBlockCtrlA) AndAlso datBlockCtrlA.Equals("1", StringComparison.Ordinal) Then
                            builder.Append("essayEditor.blockCtrlA = true;")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(strLabelID) Then
                            builder.Append("essayEditor.labelId = """)
                            builder.Append(strLabelID)
                            builder.Append(""";")
                            builder.Append(Utility.NewLine)
                        End If

                        ' The test-wide spell check option forces spellCheck to "true", whatever
                        ' the attribute says.
                        If (TestOptions And TestOptionsType.SpellCheckEnabled) <> 0 Then
                            entrySpellCheck = "true"
                        End If

                        If Not String.IsNullOrEmpty(entrySpellCheck) Then
                            builder.Append("essayEditor.spellCheck = """)
                            builder.Append(entrySpellCheck)
                            builder.Append(""";")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(entryAutoCorrect) Then
                            builder.Append("essayEditor.autoCorrect = """)
                            builder.Append(entryAutoCorrect)
                            builder.Append(""";")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(entryAutoCapitalize) Then
                            builder.Append("essayEditor.autoCapitalize = """)
                            builder.Append(entryAutoCapitalize)
                            builder.Append(""";")
                            builder.Append(Utility.NewLine)
                        End If

                        ' Length and word limits are written unquoted, and only when numeric, so
                        ' they are numbers in JavaScript.
                        If Not String.IsNullOrEmpty(entryMaxLength) AndAlso Utility.IsStringNumeric(entryMaxLength, Nothing) Then
                            builder.Append("essayEditor.maxLength = ")
                            builder.Append(entryMaxLength)
                            builder.Append(";")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(entryMinLength) AndAlso Utility.IsStringNumeric(entryMinLength, Nothing) Then
                            builder.Append("essayEditor.minLength = ")
                            builder.Append(entryMinLength)
                            builder.Append(";")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(maxWords) AndAlso Utility.IsStringNumeric(maxWords, Nothing) Then
                            builder.Append("essayEditor.maxWords = ")
                            builder.Append(maxWords)
                            builder.Append(";")
                            builder.Append(Utility.NewLine)
                        End If
                        If Not String.IsNullOrEmpty(minWords) AndAlso Utility.IsStringNumeric(minWords, Nothing) Then
                            builder.Append("essayEditor.minWords = ")
                            builder.Append(minWords)
                            builder.Append(";")
                            builder.Append(Utility.NewLine)
                        End If
                        ' ShowRemain is written unquoted, so its text becomes a JavaScript
                        ' expression, for example true.
                        If Not String.IsNullOrEmpty(strShowRemain) Then
                            builder.Append("essayEditor.showRemain = ")
                            builder.Append(strShowRemain)
                            builder.Append(";")
                            builder.Append(Utility.NewLine)
                        End If

                        ' Boolean.ToString gives True or False, and lowercasing makes the
                        ' JavaScript literal true or false.
                        builder.Append("essayEditor.readOnly = ")
                        builder.Append(mblnPageReadOnly.ToString().ToLowerInvariant())
                        builder.Append(";")
                        builder.Append(Utility.NewLine)

                        builder.Append("essayEditor.create(decodeURIComponent(""")
                        ' The initial content is the saved answer, else the prefill text, else
                        ' empty. It is URI-encoded and decoded in the browser, so it stays a valid
                        ' string literal.
                        If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                            builder.Append(PublicUtility.JavascriptEncodeURIComponent(mstrItemAnswer))
                        ElseIf Not String.IsNullOrEmpty(mstrEssayPrefill) Then
                            builder.Append(PublicUtility.JavascriptEncodeURIComponent(mstrEssayPrefill))
                        End If


                        builder.Append(""")" + ");")
                        builder.Append(Utility.NewLine)

                        builder.Append("//-->")
                        builder.Append(Utility.NewLine)
                        builder.Append("</script>")
                        builder.Append(Utility.NewLine)
                        If Not blnManualMode Then
                            ' The word and character counts refresh once per second from page
                            ' load. Setting the shown flags stops the separate counter parts from
                            ' adding a second timer and a duplicate element.
                            If showWordCount Then
                                mstrPageLoadScript.Append("window.setInterval('fillWordCount()', 1000);")
                                mblnWordCountShown = True
                            End If
                            If showCharCount Then
                                mstrPageLoadScript.Append("window.setInterval('fillCharacterCount()', 1000);")
                                mblnCharCountShown = True
                            End If
                            builder.Append("</td>")
                            builder.Append(Utility.NewLine)
                            builder.Append("</tr>")
                            builder.Append(Utility.NewLine)
                            builder.Append("</table>")
                            builder.Append(Utility.NewLine)
                        Else
                            ' Manual mode closes its div instead of the table, cell and row.
                            builder.Append("</div>")
                            builder.Append(Utility.NewLine)
                        End If
                End Select

            Case ItemPartType.EnumEssayButton
                'Essay Button Action
                'in aspx, replace with string action and type
                Dim strAction = Convert.ToString(params.Item("Action"))
                ' Type and Action must both be present, or nothing is written.
                strType = Convert.ToString(params.Item("Type"))

                If Not String.IsNullOrEmpty(strType) AndAlso
                    Not String.IsNullOrEmpty(strAction) Then
                    ' Known actions are normalized to the casing used in the handler names, so
                    ' 'cut' becomes 'Cut' for btnCut_Clicked. Other actions pass through
                    ' unchanged.
                    Select Case strAction.ToUpperInvariant()
                        Case "CUT"
                            strAction = "Cut"
                        Case "COPY"
                            strAction = "Copy"
                        Case "PASTE"
                            strAction = "Paste"
                        Case "REDO"
                            strAction = "Redo"
                        Case "UNDO"
                            strAction = "Undo"
                    End Select

                    Select Case strType.ToUpperInvariant()
                        Case "BUTTON"
                            ' The caption defaults to the normalized action name.
                            Dim strCaption = Convert.ToString(params.Item("Caption"))
                            If String.IsNullOrEmpty(strCaption) Then
                                strCaption = strAction
                            End If
                            ' The button calls btn{Action}_Clicked, which the text editor path
                            ' writes into the essay script. Its name and id are btn{Action}.
                            builder.Append("<button class='btnbox' onclick='btn" + strAction + "_Clicked();' ondblclick='btn" + strAction + "_Clicked();' onmousedown='return false;' name='btn" + strAction + "' id='btn" + strAction + "' unselectable='on'>")
                            builder.Append(strCaption)
                            builder.Append("</button>")
                        Case "IMAGE", "IMG"

                            ' convert the attributes to local variables
                            Dim Src As String = Convert.ToString(params.Item("Src"))
                            Dim btnOut As String = Convert.ToString(params.Item("Over"))
                            Dim btnDown As String = Convert.ToString(params.Item("Down"))
                            Dim Style As String = Convert.ToString(params.Item("Style"))

                            ' set some defaults if any are missing
                            If String.IsNullOrEmpty(Src) Then
                                ' Image fallbacks: an empty Src takes Over, an empty Over takes
                                ' Src, and an empty Down takes Over. With only Src 'a.png' all
                                ' three images use it; with only Over 'b.png', Src and Down become
                                ' 'b.png'.
                                Src = btnOut

                            End If
                            If String.IsNullOrEmpty(btnOut) Then
                                btnOut = Src

                            End If
                            If String.IsNullOrEmpty(btnDown) Then
                                btnDown = btnOut

                            End If

                            ' is there a height to start with?
                            cotsHeight = Convert.ToString(params.Item("Height"))
                            ' Height and Width reuse the method's size locals for the image sizing
                            ' below.
                            cotsWidth = Convert.ToString(params.Item("Width"))

                            ' **** added this to add the top level DIV needed for proper layout
                            builder.Append("<div style=""")
                            ' inline-block is added unless the given Style already mentions
                            ' display (case-insensitive), in which case that style is kept as
                            ' given.
                            If Not String.IsNullOrEmpty(Style) Then
                                If Style.IndexOf("display", StringComparison.OrdinalIgnoreCase) = -1 Then
                                    builder.Append("display:inline-block;")
                                End If
                                builder.Append(Style)
                            Else
                                builder.Append("display:inline-block;")
                            End If

                            ' The four mouse handlers receive the item sequence and action to
                            ' switch which of the three images is visible.
                            builder.Append(""" on" + "mouseover=""" + "return EBMouseOver(")
                            builder.Append(mlngItemSequence)
                            builder.Append(",'")
                            builder.Append(strAction)
                            builder.Append("');" + """")
                            ' Fix needed for pointer now showing up for essay icons in control.
                            builder.Append(" onmouseout=""return EBMouseOut(")
                            builder.Append(mlngItemSequence)
                            builder.Append(",'")
                            builder.Append(strAction)
                            builder.Append("');"" onmousedown=""return EBMouseDown(")
                            builder.Append(mlngItemSequence)
                            builder.Append(",'")
                            builder.Append(strAction)
                            builder.Append("');"" onmouseup=""return EBMouseUp(")
                            builder.Append(mlngItemSequence)
                            builder.Append(",'")
                            builder.Append(strAction)
                            builder.Append("');""")

                            If Not String.IsNullOrEmpty(cotsHeight) OrElse Not String.IsNullOrEmpty(cotsWidth) Then
                                builder.Append(" style=""")
                                If Not String.IsNullOrEmpty(cotsHeight) Then
                                    builder.Append("height:")
                                    builder.Append(cotsHeight)
                                    builder.Append(";")
                                End If
                                If Not String.IsNullOrEmpty(cotsWidth) Then
                                    builder.Append("width:")
                                    builder.Append(cotsWidth)
                                    builder.Append(";")
                                End If
                                builder.Append("""")
                            End If

                            builder.Append(">")

                            ' Three images have ids EB{item}_{Action}_Out, _Over and _Down, and
                            ' only the first starts visible. Height and Width are applied to each.
                            builder.Append("<img id=""EB")
                            builder.Append(mlngItemSequence)
                            builder.Append("_")
                            builder.Append(strAction)
                            builder.Append("_Out"" src=""")
                            builder.Append(Src)
                            builder.Append(""" style=""display:inline-block;""")
                            If Not String.IsNullOrEmpty(cotsHeight) Then
                                builder.Append(" height=""")
                                builder.Append(cotsHeight)
                                builder.Append("""")
                            End If
                            If Not String.IsNullOrEmpty(cotsWidth) Then
                                builder.Append(" width=""")
                                builder.Append(cotsWidth)
                                builder.Append("""")
                            End If
                            builder.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">")

                            builder.Append("<img id=""EB")
                            builder.Append(mlngItemSequence)
                            builder.Append("_")
                            builder.Append(strAction)
                            builder.Append("_Over"" src=""")
                            builder.Append(btnOut)
                            builder.Append(""" style=""display:none;""")
                            If Not String.IsNullOrEmpty(cotsHeight) Then
                                builder.Append(" height=""")
                                builder.Append(cotsHeight)
                                builder.Append("""")
                            End If
                            If Not String.IsNullOrEmpty(cotsWidth) Then
                                builder.Append(" width=""")
                                builder.Append(cotsWidth)
                                builder.Append("""")
                            End If
                            builder.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">")

                            builder.Append("<img id=""EB")
                            builder.Append(mlngItemSequence)
                            builder.Append("_")
                            builder.Append(strAction)
                            builder.Append("_Down"" src=""")
                            builder.Append(btnDown)
                            builder.Append(""" style=""display:none;""")
                            If Not String.IsNullOrEmpty(cotsHeight) Then
                                builder.Append(" height=""")
                                builder.Append(cotsHeight)
                                builder.Append("""")
                            End If
                            If Not String.IsNullOrEmpty(cotsWidth) Then
                                builder.Append(" width=""")
                                builder.Append(cotsWidth)
                                builder.Append("""")
                            End If
                            builder.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">")
                            ' **** added this to close the top level DIV needed for proper layout
                            builder.Append("</div>")
                    End Select
                End If

            Case ItemPartType.EnumEssayWordCount
                ' A wordcount span and its one-second refresh are written only if the text editor
                ' has not already done so. The flag is then set, so the span and timer appear
                ' once.
                If Not mblnWordCountShown Then
                    builder.Append("<span id=""wordcount"">0</span>")

                    mstrPageLoadScript.Append("window.setInterval('fillWordCount()', 1000);")

                    mblnWordCountShown = True
                End If

            Case ItemPartType.EnumEssayCharacterCount
                ' The character count part follows the same once-only rule as the word count,
                ' using its own flag.
                If Not mblnCharCountShown Then
                    builder.Append("<span id=""charactercount"">0</span>")

                    mstrPageLoadScript.Append("window.setInterval('fillCharacterCount()', 1000);")

                    mblnCharCountShown = True
                End If

            Case ItemPartType.EnumPointClick
                ' arraylist object holds all the hotspots (HotspotRegion directives)
                Dim lstHotspotRegions As New System.Collections.ArrayList()
                ' arraylist object holds all the clickable regions (contains RegionPhrases)
                Dim lstClickableRegions As New System.Collections.ArrayList()

                ' Without params no regions are collected, but the hidden inputs and the hotspot
                ' span are still written.
                If Not params Is Nothing Then
                    Dim key As String

                    ' add all HotspotRegion Directives to the arraylist. The entire param is past in.
                    With params
                        ' Keys match by prefix, case-insensitively, so HotspotRegion1 and
                        ' hotspotregion2 both count. Each matching value is parsed into its list
                        ' by AddHotspotRegion, and other keys are ignored.
                        For index As Integer = 0 To .Count

                            key = .Key(index)

                            If key.ToUpperInvariant().StartsWith("HOTSPOTREGION",
                             StringComparison.Ordinal) Then

                                ' HotspotRegion values go to the hotspot list and ClickRegion
                                ' values to the clickable list. Those lists then become the
                                ' vHotSpots and vClickRegions scripts for this item.
                                AddHotspotRegion(lstHotspotRegions,
                                 .Item(key))

                            ElseIf key.ToUpperInvariant().StartsWith("CLICKREGION",
                             StringComparison.Ordinal) Then

                                AddHotspotRegion(lstClickableRegions,
                                 .Item(key))

                            End If
                        Next
                    End With

                    ' pass the arraylist object to the add method to create the corresponding
                    ' points object.
                    ' Create points for the Hotspotregions
                    AddHotspotRegionScript(lstHotspotRegions,
                     "vHotSpots",
                      mlngItemSequence)

                    ' Create points for the ClickRegions
                    AddHotspotRegionScript(lstClickableRegions,
                     "vClickRegions",
                      mlngItemSequence)

                    ' create points for the item data data - this holds
                    ' all the points that were clicked for the item
                    AddPreviouslyClickedPoints(mstrItemData,
                     mlngItemSequence)

                End If

                ' this is to assure that the itemresponse and itemdata hidden input elements
                ' get output even when a point click item has no hotspot or clickable regions
                If mblnOutputHiddenInput Then

                    ' R{item} holds the answer and IDATA{item} the clicked-point data. Both are
                    ' attribute-encoded, and IDATA carries mstrItemData, the same data used above
                    ' to restore previously clicked points.
                    mstrPageResponses.Append("<input name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" id=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append("""><input ")
                    mstrPageResponses.Append("name=""IDATA")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" id=""IDATA")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""")
                    mstrPageResponses.Append(" value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemData))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If

                ' Point Click items  now have special handling for table free mode
                builder.Append("<span id=""hotspotarea")
                builder.Append(mlngItemSequence)
                builder.Append(""" class=""ITSPointClickSpan""")
                ' If the page is read only disable the point click cursor
                If Not mblnPageReadOnly Then
                    ' Editable pages get a crosshair cursor and a click handler that receives the
                    ' event and the item sequence. Read-only pages get neither, and in both cases
                    ' the span stays open for the image.
                    builder.Append("  style=""cursor:crosshair"" onclick=""return veltador.onHotspotImageClick(event,")
                    builder.Append(mlngItemSequence)
                    builder.Append(");"">")
                Else
                    builder.Append(">")
                End If

            Case ItemPartType.EnumOptionInput
                ' XML output writes an empty OptionInput element.
                If mudtTarget = TargetType.EnumXML Then
                    builder.Append("<OptionInput/>")
                Else
                    If Utility.IsStringNumeric(params.Item("SEQ"), Nothing) Then
                        intOptionSequence = Convert.ToInt32(params.Item("SEQ"))
                    End If

                    ' The free text for an option input is whatever follows the first '|' of the
                    ' item answer, with %2C and %7C turned back into ',' and '|'. '2|red%2Cblue'
                    ' gives 'red,blue'. Without a '|' strSecondAnswer keeps its earlier value,
                    ' Nothing on this path.
                    intPos = mstrItemAnswer.IndexOf("|", StringComparison.Ordinal)
                    If intPos >= 0 Then
                        strSecondAnswer = mstrItemAnswer.Substring(intPos + 1).Replace("%2C", ",").Replace("%7C", "|")
                    End If

                    If Not mblnEssaySelectExist Then
                        builder.Append("&nbsp;&nbsp;<span class=""ITSMCOptionInput"">")
                    Else
                        builder.Append("&nbsp;&nbsp;<span class=""ITSESOptionInput"">")
                    End If


                    ' enableOptionInput and disableOptionInput methods defined in VELTADORFuntions

                    builder.Append("<input type=""text"" id=""O")

                    ' The text input's id and name are O{item}{option}, with itemseq and seq
                    ' attributes for script use. Spell check, autocorrect and autocapitalize are
                    ' off.
                    builder.Append(mlngItemSequence)
                    builder.Append(intOptionSequence)
                    builder.Append(""" name=""O")

                    builder.Append(mlngItemSequence)
                    builder.Append(intOptionSequence)
                    builder.Append(""" itemseq=""")
                    builder.Append(mlngItemSequence)
                    builder.Append(""" seq=""")
                    builder.Append(intOptionSequence)
                    builder.Append(""" border=""0""")
                    builder.Append(" spellcheck=""false""")
                    builder.Append(" autocorrect=""false""")
                    builder.Append(" autocapitalize=""false""")

                    ' MAXSIZE sets the visible size, defaulting to 24. MAXLENGTH is copied only
                    ' when given.
                    Dim strMaxSize As String = params.Item("MAXSIZE")
                    Dim strMaxLength As String = params.Item("MAXLENGTH")
                    If Not String.IsNullOrEmpty(strMaxSize) Then
                        builder.Append(" size=""")
                        builder.Append(strMaxSize)
                        builder.Append("""")
                    Else
                        builder.Append(" size=""24""")
                    End If
                    If Not String.IsNullOrEmpty(strMaxLength) Then
                        builder.Append(" maxlength=""")
                        builder.Append(strMaxLength)
                        builder.Append("""")
                    End If
                    If Not String.IsNullOrEmpty(strSecondAnswer) Then
                        ' The markup value is left empty. The saved text is set by a page-load
                        ' assignment through decodeURIComponent, so quotes in it cannot break the
                        ' attribute.
                        builder.Append(" value=""""")
                        ' ** because the answers are stored URIEncoded need to decode before putting them back
                        ' ** into the input object that has not been encoded
                        mstrPageLoadScript.Append("document.forms[0].O")
                        mstrPageLoadScript.Append(mlngItemSequence)
                        mstrPageLoadScript.Append(intOptionSequence)
                        mstrPageLoadScript.Append(".value = decodeURIComponent(""")
                        mstrPageLoadScript.Append(PublicUtility.JavascriptEncodeURIComponent(strSecondAnswer))
                        mstrPageLoadScript.Append(""");")
                    End If

                    builder.Append("></span>")
                End If

            Case ItemPartType.EnumComment
                ' XML output writes an empty Comment element.
                If mudtTarget = TargetType.EnumXML Then
                    builder.Append("<Comment/>")
                Else
                    ' COLS, ROWS and MAXLENGTH apply only when numeric. Otherwise cols and rows
                    ' stay 0 and no length limit or handlers are added.
                    If Utility.IsStringNumeric(params.Item("SEQ"), Nothing) Then
                        intOptionSequence = Convert.ToInt32(params.Item("SEQ"))
                    End If
                    If Utility.IsStringNumeric(params.Item("COLS"), Nothing) Then
                        intColumns = Convert.ToInt32(params.Item("COLS"))
                    End If
                    If Utility.IsStringNumeric(params.Item("ROWS"), Nothing) Then
                        intRows = Convert.ToInt32(params.Item("ROWS"))
                    End If
                    If Utility.IsStringNumeric(params.Item("MAXLENGTH"), Nothing) Then
                        intMaxChars = Convert.ToInt32(params.Item("MAXLENGTH"))
                    End If

                    builder.Append("<textarea id=""R")
                    builder.Append(mlngItemSequence)

                    builder.Append(""" name=""R")
                    builder.Append(mlngItemSequence)

                    builder.Append(""" class=""ITSComment"" cols=""")
                    builder.Append(intColumns)

                    builder.Append(""" rows=""")
                    builder.Append(intRows)

                    builder.Append("""")

                    ' A positive MAXLENGTH adds the maxlength attribute plus veltador handlers
                    ' that enforce it on key presses, mouse release, blur and paste.
                    If intMaxChars > 0 Then
                        builder.Append(" maxlength=""")
                        builder.Append(intMaxChars)

                        builder.Append(""" onkeydown=""veltador.taOnKeyDown(window, event, this);""")
                        builder.Append(" onkeyup=""veltador.taAdjustMaxLength(window, this);""")
                        builder.Append(" onmouseup=""veltador.taAdjustMaxLength(window, this);""")
                        builder.Append(" onblur=""veltador.taAdjustMaxLength(window, this);""")
                        builder.Append(" onpaste=""return veltador.taOnPaste(window, this);""")

                    End If

                    ' ShowRemain is copied as a showremain attribute for page script when given.
                    Dim showRemain As String = params.Item("ShowRemain")
                    If Not String.IsNullOrEmpty(showRemain) Then
                        builder.Append(" showremain=""")
                        builder.Append(showRemain)
                        builder.Append("""")
                    End If

                    builder.Append(">")

                    ' Add existing response to comment box
                    If Not String.IsNullOrEmpty(mstrItemAnswer) Then
                        ' The existing comment text is HTML-encoded, so markup in it appears as
                        ' text inside the textarea.
                        builder.Append(HtmlEncode(mstrItemAnswer))
                    End If

                    builder.Append("</textarea>")
                End If

            Case ItemPartType.EnumGroupOption
                ' Group and Value must be integers, or Convert throws. The id is written unquoted,
                ' so item 5, group 2, value 1 gives id=5-2-1.
                lngGroup = Convert.ToInt64(params.Item("Group"))
                intValue = Convert.ToInt32(params.Item("Value"))

                builder.Append("<div style=""width:100%"" id=")
                builder.Append(mlngItemSequence)
                builder.Append("-")
                builder.Append(lngGroup)
                builder.Append("-")
                builder.Append(intValue)

                ' ********************************************************************************************
                ' **        if we have a saved answer for the item check it agains the value to see if
                ' **          the get the ON class value for highlighting - (answer input - choose one)
                ' ********************************************************************************************

                If (mstrItemAnswers.GetUpperBound(0) >= Convert.ToInt32(lngGroup - 1)) Then
                    ' Groups index mstrItemAnswers from 1, so group 2 reads entry 1. With saved
                    ' answers {'3','1'}, group 2, value 1 gets ITSGroupOptionOn. A non-empty entry
                    ' must be an integer for Convert.ToInt32, and groups past the array get the
                    ' plain class.
                    If (mstrItemAnswers(Convert.ToInt32(lngGroup - 1)).Length() > 0) AndAlso (Convert.ToInt32(mstrItemAnswers(Convert.ToInt32(lngGroup - 1))) = intValue) Then
                        builder.Append(" class=ITSGroupOptionOn ")
                    Else
                        builder.Append(" class=ITSGroupOption ")
                    End If
                Else
                    builder.Append(" class=ITSGroupOption ")
                End If
                ' The PP target just closes the tag. ITS adds a markGroupOption click handler with
                ' the group, value, item and base class name.
                If mudtTarget = TargetType.EnumPP Then
                    builder.Append(">")
                ElseIf mudtTarget = TargetType.EnumITS Then
                    builder.Append(" onclick=""veltador.markGroupOption(")
                    builder.Append(lngGroup)
                    builder.Append(",")
                    builder.Append(intValue)
                    builder.Append(",")
                    builder.Append(mlngItemSequence)
                    builder.Append(",'")
                    builder.Append("ITSGroupOption")
                    builder.Append("')"">")
                End If

                ' this is the answer to show revealed - legacy SetAnswers from SAYACore.js
                If mblnOutputHiddenInput Then
                    ' The R{item} hidden response is written once per item by the first group
                    ' option.
                    mstrPageResponses.Append("<input name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False
                End If

                ' restoreAnswerSelection is added to the page-load script once per page, checked
                ' by searching the script text.
                If mstrPageLoadScript.ToString.IndexOf("veltador.restoreAnswerSelection();", StringComparison.Ordinal) = -1 Then
                    mstrPageLoadScript.Append("veltador.restoreAnswerSelection();")
                    mstrPageLoadScript.Append(Utility.NewLine)
                End If

            Case ItemPartType.EnumMultipleChoiceRow
                ' Sets the directive so following options use the vertical, footer-based layout
                ' and text parts open ITSMCRowTextCell cells. mblnHasMCRow records that the item
                ' has such a row.
                mdirCurrentDirective = ItemDirective.MultipleChoiceRow
                mblnHasMCRow = True
                ' the multiple choice row part will output both the radio button and the text
                builder.Append("<table border=""0"" cellspacing=""0"" cellpadding=""0"" valign=""top""")
                Dim count = params.Count
                ' Params are copied as attributes with encoded values, walking indexes 1 through
                ' Count. The table and its first row are left open.
                For intIndex = 1 To count
                    builder.Append(" " + params.Key(intIndex))
                    builder.Append("=""")
                    builder.Append(HtmlAttributeEncode(params.Item(intIndex)))
                    builder.Append("""")
                Next
                builder.Append(">")
                builder.Append(Utility.NewLine)
                builder.Append("<tr>")
                builder.Append(Utility.NewLine)

            Case ItemPartType.EnumMatrix

                ' The Matrix directive is recorded for the item, and the R{item} hidden response
                ' is written once.
                mdirCurrentDirective = ItemDirective.Matrix
                If mblnOutputHiddenInput Then
                    mstrPageResponses.Append("<input name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""" & HtmlAttributeEncode(mstrItemAnswer) & """>")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False
                End If

                'table used to display matrix header and rows

                builder.Append("<table")
                ' Matrix table attributes are copied with encoded values, indexes 1 through Count,
                ' and the table is left open for header and row content.
                Dim count = params.Count
                For intIndex = 1 To count
                    builder.Append(" " + params.Key(intIndex))
                    builder.Append("=""")
                    builder.Append(HtmlAttributeEncode(params.Item(intIndex)))
                    builder.Append("""")
                Next
                builder.Append(">")
                ' The matrix also needs answer restoration at page load, added once as for group
                ' options.
                If mstrPageLoadScript.ToString.IndexOf("veltador.restoreAnswerSelection();", StringComparison.Ordinal) = -1 Then
                    mstrPageLoadScript.Append("veltador.restoreAnswerSelection();")
                    mstrPageLoadScript.Append(Utility.NewLine)
                End If

            Case ItemPartType.EnumTDS
                ' A matrix cell's id is item-group-value. Group and Value must be integers.
                lngGroup = Convert.ToInt64(params.Item("Group"))
                intValue = Convert.ToInt32(params.Item("Value"))
                ' The checkmark path is wrapped in single quotes once here, and used both in the
                ' CSS url and as a JavaScript string argument.
                Dim strCheckmark As String = "'" & IMG_CHECKMARK_PATH & "'"

                builder.Append("<td id=")
                builder.Append(mlngItemSequence)
                builder.Append("-")
                builder.Append(lngGroup)
                builder.Append("-")
                builder.Append(intValue)

                ' ********************************************************************************************
                ' **        if we have a saved answer for the item check it against the value to see if
                ' **          the get the ON class value for highlighting - (answer input - choose one)
                ' ********************************************************************************************

                If (mstrItemAnswers.GetUpperBound(0) >= Convert.ToInt32(lngGroup - 1)) Then

                    ' When the saved answer for the group (1-based into mstrItemAnswers) equals
                    ' Value, the checkmark is drawn as a centered background image. The class
                    ' stays ITSMatrixOption in every case.
                    If (mstrItemAnswers(Convert.ToInt32(lngGroup - 1)).Length() > 0) AndAlso (Convert.ToInt32(mstrItemAnswers(Convert.ToInt32(lngGroup - 1))) = intValue) Then
                        builder.Append(" style=""background-image:URL(")
                        builder.Append(strCheckmark)
                        builder.Append("); background-position: center; background-repeat: no-repeat;""")
                        builder.Append(" class=ITSMatrixOption ")
                    Else
                        builder.Append(" class=ITSMatrixOption ")
                    End If
                Else
                    builder.Append(" class=ITSMatrixOption ")
                End If
                'add parameters to output
                Dim count = params.Count
                ' Other params become encoded attributes. Group and Value are left out, compared
                ' case-insensitively.
                For index = 1 To count
                    Dim key As String = params.Key(index).ToUpperInvariant()
                    If Not (key = "GROUP") AndAlso
                        Not (key = "VALUE") Then
                        builder.Append(" ")
                        builder.Append(params.Key(index))
                        builder.Append("=""")
                        builder.Append(HtmlAttributeEncode(params.Item(index)))
                        builder.Append("""")
                    End If
                Next

                If mudtTarget = TargetType.EnumPP Then
                    builder.Append(">")
                ElseIf mudtTarget = TargetType.EnumITS Then
                    ' ITS cells call markGroupOption with the group, value and item, an empty
                    ' class name, and the quoted checkmark path.
                    builder.Append(" onclick=""veltador.markGroupOption(")
                    builder.Append(lngGroup)
                    builder.Append(",")
                    builder.Append(intValue)
                    builder.Append(",")
                    builder.Append(mlngItemSequence)
                    builder.Append(",'")
                    builder.Append("',")
                    builder.Append(strCheckmark)
                    builder.Append(")"">")
                End If

                'send out answer to show revealed - legacy SetAnswers from SAYACore.js

                If mblnOutputHiddenInput Then
                    ' The R{item} hidden response is written by the first matrix cell if nothing
                    ' earlier in the item wrote it.
                    mstrPageResponses.Append("<input name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False
                End If

            Case ItemPartType.EnumTDL
                ' output the top label cell

                builder.Append("<td class=ITSMatrixLabel")

                ' Label cell attributes are copied verbatim, indexes 1 through Count, and the cell
                ' is left open for its label text.
                Dim count = params.Count
                For intIndex = 1 To count
                    builder.Append(" ")
                    builder.Append(params.Key(intIndex))
                    builder.Append("=""")
                    builder.Append(params.Item(intIndex))
                    builder.Append("""")
                Next
                builder.Append(">")

            Case ItemPartType.EnumMatching
                ' Matching items produce no markup in this part, only the R{item} hidden response,
                ' once per item.
                If mblnOutputHiddenInput Then
                    mstrPageResponses.Append("<input name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False
                End If

            Case ItemPartType.EnumSequencing
                ' The container holds empty source and target boxes. They carry the item sequence
                ' and layout, plus tile alignment on the source box, for page script to fill.
                builder.Append("<div class=""ITSSequencingContainer"" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""">")
                builder.Append(Utility.NewLine)

                builder.Append("<div class=""ITSSequencingSourceBox jqx-rc-all"" id=""SeqSourceBox")
                builder.Append(mlngItemSequence)
                builder.Append(""" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""" layout=""")
                builder.Append(params.Item("layout"))
                builder.Append(""" tileAlign=""")
                builder.Append(params.Item("align"))
                builder.Append(""">")
                builder.Append("</div>")
                builder.Append(Utility.NewLine)

                builder.Append("<div class=""ITSSequencingTargetBox jqx-rc-all"" id=""SeqTargetBox")
                builder.Append(mlngItemSequence)
                builder.Append(""" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""" layout=""")
                builder.Append(params.Item("layout"))
                builder.Append(""">")
                builder.Append("</div>")
                builder.Append(Utility.NewLine)

                builder.Append("</div>")
                builder.Append(Utility.NewLine)

                ' Starts the JavaScript array entry veltadorSQSequencingData[item] = [ in
                ' msbSequencingData. Tile parts then append its elements.
                msbSequencingData.Append("veltadorSQSequencingData[")
                msbSequencingData.Append(mlngItemSequence)
                msbSequencingData.Append("] = [")
                msbSequencingData.Append(Utility.NewLine)

                ' The flag is reset so the first tile of this item is written without a leading
                ' comma.
                mblnAddedTile = False

                ' this is to assure that the itemresponse hidden input elements
                ' gets output even when there are no sequencing tiles
                If mblnOutputHiddenInput Then

                    mstrPageResponses.Append("<input id=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If

            Case ItemPartType.EnumTile
                Dim htmlText As String = params.Item("html")
                ' FixQueryStrings handlers may rewrite the tile HTML through the event argument
                ' before it is stored.
                RaiseEvent FixQueryStrings(htmlText)

                ' Every tile after the first is preceded by a comma, so the array literal stays
                ' valid.
                If mblnAddedTile Then
                    msbSequencingData.Append(",")
                Else
                    mblnAddedTile = True
                End If

                ' Each tile becomes {label: ..., value: ..., html: ...}. Every string is
                ' URI-encoded on the server and decoded in the browser, so quotes and line breaks
                ' cannot break the script.
                msbSequencingData.Append("{label: decodeURIComponent(""")
                msbSequencingData.Append(PublicUtility.JavascriptEncodeURIComponent(params.Item("label")))

                msbSequencingData.Append(""")" & ", value: decodeURIComponent(""")
                msbSequencingData.Append(PublicUtility.JavascriptEncodeURIComponent(params.Item("value")))

                msbSequencingData.Append(""")" & ", html: decodeURIComponent(""")
                msbSequencingData.Append(PublicUtility.JavascriptEncodeURIComponent(htmlText))
                msbSequencingData.Append(""")")

                msbSequencingData.Append("}")
                msbSequencingData.Append(Utility.NewLine)

            Case ItemPartType.EnumGrid
                ' Params are copied as attributes. The class value is split on spaces, and
                ' ITSGriddedResponseBox is appended when not already present (case-insensitive).
                ' 'big' becomes 'big ITSGriddedResponseBox', and an empty class becomes
                ' ITSGriddedResponseBox alone.
                Dim classAdded As Boolean = False

                builder.Append("<div")
                Dim count = params.Count
                For intIndex = 1 To count
                    Dim param As String = params.Key(intIndex).ToLowerInvariant()
                    If param = "class" Then
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        Dim classNames = params.Item(intIndex).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If classNames.Length > 0 Then
                            If Array.FindIndex(classNames, Function(s As String) s.Equals("ITSGriddedResponseBox", StringComparison.OrdinalIgnoreCase)) < 0 Then
                                ' Array.Resize grows the class array by one slot, and the required
                                ' class goes into the new last slot.
                                Array.Resize(classNames, classNames.GetLength(0) + 1)
                                classNames(classNames.GetLength(0) - 1) = "ITSGriddedResponseBox"
                            End If
                        Else
                            classNames = {"ITSGriddedResponseBox"}
                        End If
                        builder.Append(String.Join(" ", classNames))
                        builder.Append("""")
                        classAdded = True
                    Else
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        builder.Append(params.Item(intIndex))
                        builder.Append("""")
                    End If
                Next
                ' Without a class param the required class is added on its own, so the element
                ' always has it.
                If Not classAdded Then
                    builder.Append(" class=""ITSGriddedResponseBox""")
                End If
                ' itemSeq ties the element to its item for page script.
                builder.Append(" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""">")

                ' this is to assure that the itemresponse hidden input elements
                ' gets output even when there are no sequencing tiles
                If mblnOutputHiddenInput Then

                    mstrPageResponses.Append("<input id=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If

            Case ItemPartType.EnumWordSelectCorrect, ItemPartType.EnumWordSelectIncorrect
                ' Same class-merging pattern as the grid part, with ITSWordSelectable. The correct
                ' and incorrect word parts produce identical markup here.
                Dim classAdded = False

                builder.Append("<div")
                Dim count = params.Count
                For intIndex = 1 To count
                    Dim param As String = params.Key(intIndex).ToLowerInvariant()
                    If param = "class" Then
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        Dim classNames = params.Item(intIndex).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If classNames.Length > 0 Then
                            If Array.FindIndex(classNames, Function(s As String) s.Equals("ITSWordSelectable", StringComparison.OrdinalIgnoreCase)) < 0 Then
                                Array.Resize(classNames, classNames.GetLength(0) + 1)
                                classNames(classNames.GetLength(0) - 1) = "ITSWordSelectable"
                            End If
                        Else
                            classNames = {"ITSWordSelectable"}
                        End If
                        builder.Append(String.Join(" ", classNames))
                        builder.Append("""")
                        classAdded = True
                    Else
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        builder.Append(params.Item(intIndex))
                        builder.Append("""")
                    End If
                Next
                If Not classAdded Then
                    builder.Append(" class=""ITSWordSelectable""")
                End If
                builder.Append(" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""">")

                ' this is to assure that the itemresponse hidden input element
                ' gets output even when there are no sequencing tiles
                If mblnOutputHiddenInput Then

                    mstrPageResponses.Append("<input id=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If

            Case ItemPartType.EnumInterlinearSelect
                ' The same class merging with ITSInterlinearSelect. The select is left open for
                ' its option parts.
                Dim classAdded As Boolean = False

                builder.Append("<select")
                Dim count = params.Count
                For intIndex = 1 To count
                    Dim param As String = params.Key(intIndex).ToLowerInvariant()
                    If param = "class" Then
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        Dim classNames = params.Item(intIndex).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If classNames.Length > 0 Then
                            If Array.FindIndex(classNames, Function(s As String) s.Equals("ITSInterlinearSelect", StringComparison.OrdinalIgnoreCase)) < 0 Then
                                Array.Resize(classNames, classNames.GetLength(0) + 1)
                                classNames(classNames.GetLength(0) - 1) = "ITSInterlinearSelect"
                            End If
                        Else
                            classNames = {"ITSInterlinearSelect"}
                        End If
                        builder.Append(String.Join(" ", classNames))
                        builder.Append("""")
                        classAdded = True
                    Else
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        builder.Append(params.Item(intIndex))
                        builder.Append("""")
                    End If
                Next
                If Not classAdded Then
                    builder.Append(" class=""ITSInterlinearSelect""")
                End If
                builder.Append(" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""">")

                ' this is to assure that the itemresponse hidden input element
                ' gets output even when there are no tiles
                If mblnOutputHiddenInput Then

                    mstrPageResponses.Append("<input id=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" name=""R")
                    mstrPageResponses.Append(mlngItemSequence)
                    mstrPageResponses.Append(""" type=""hidden""  value=""")
                    mstrPageResponses.Append(HtmlAttributeEncode(mstrItemAnswer))
                    mstrPageResponses.Append(""">")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If


            Case ItemPartType.EnumInterlinearOption
                ' Interlinear options merge ITSInterlinearOption into their class the same way,
                ' and also carry itemSeq.
                Dim classAdded As Boolean = False

                builder.Append("<option")
                Dim count = params.Count
                For intIndex = 1 To count
                    Dim param As String = params.Key(intIndex).ToLowerInvariant()
                    If param = "class" Then
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        Dim classNames = params.Item(intIndex).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If classNames.Length > 0 Then
                            If Array.FindIndex(classNames, Function(s As String) s.Equals("ITSInterlinearOption", StringComparison.OrdinalIgnoreCase)) < 0 Then
                                Array.Resize(classNames, classNames.GetLength(0) + 1)
                                classNames(classNames.GetLength(0) - 1) = "ITSInterlinearOption"
                            End If
                        Else
                            classNames = {"ITSInterlinearOption"}
                        End If
                        builder.Append(String.Join(" ", classNames))
                        builder.Append("""")
                        classAdded = True
                    Else
                        builder.Append(" ")
                        builder.Append(params.Key(intIndex))
                        builder.Append("=""")
                        builder.Append(params.Item(intIndex))
                        builder.Append("""")
                    End If
                Next
                If Not classAdded Then
                    builder.Append(" class=""ITSInterlinearOption""")
                End If
                builder.Append(" itemSeq=""")
                builder.Append(mlngItemSequence)
                builder.Append(""">")

            Case ItemPartType.EnumSource
                ' With a group attribute the part is an insert-sentence source span, and each such
                ' part appends setInsertSentence to the page-load script. Otherwise it is a
                ' matching source.
                Dim groups As String = params.Item("group")
                If Not String.IsNullOrEmpty(groups) Then
                    builder.Append("<span class='ITSInsertSource' group='")
                    builder.Append(groups)
                    builder.Append("'>")
                    mstrPageLoadScript.Append("veltador.setInsertSentence();")
                Else
                    ' Matching sources need an integer value attribute, or Convert throws.
                    intValue = Convert.ToInt32(params.Item("value"))
                    builder.Append("<span class='ITSMatchingSource' ")

                    ' add all the params
                    Dim count = params.Count
                    For intIndex = 1 To count

                        Dim key As String = params.Key(intIndex).ToUpperInvariant()

                        ' Attributes other than GROUP and VALUE are copied verbatim.
                        If Not key = "GROUP" AndAlso Not key = "VALUE" Then
                            builder.Append(" ")
                            builder.Append(params.Key(intIndex))
                            builder.Append("=""")
                            builder.Append(params.Item(intIndex))
                            builder.Append("""")
                        End If
                    Next

                    ' Interactive targets get optional drag styling with a dragEnabled flag
                    ' attribute, a selectSource click handler, and id S{item}-{value}, for example
                    ' S5-2.
                    If mudtTarget <> TargetType.EnumPP Then
                        If EnableDragDrop Then
                            builder.Append(" style='position:relative;z-index:100;' dragEnabled")
                        End If

                        builder.Append(" onclick=""veltador.selectSource(this,")
                        builder.Append(mlngItemSequence)
                        builder.Append(",")
                        builder.Append(intValue)
                        builder.Append(")""")

                        builder.Append(" id='S")
                        builder.Append(mlngItemSequence)
                        builder.Append("-")
                        builder.Append(intValue)
                        builder.Append("'")
                    End If

                    builder.Append(">")
                End If

            Case ItemPartType.EnumTarget
                ' Insert targets are read from the 'groups' attribute. The source part reads
                ' 'group'.
                Dim groups As String = params.Item("groups")
                If Not String.IsNullOrEmpty(groups) Then
                    Dim value As String = params.Item("value")
                    ' The accessible label fills %value% in the prompt, giving 'Location 2: Add
                    ' sentence' for value 2. The outer span and the inner location{value} span are
                    ' both left open.
                    Dim arialabel As String = GetVELTADORPrompt("is-addsentencelabel", "Location %value%: Add sentence").Replace("%value%", value)
                    builder.Append($"<span class=""ITSInsertTarget"" group=""{groups}"" value=""{value}"" onclick=""veltador.insertSentence(this, '{value}')"" aria-label=""{arialabel}"">")
                    builder.Append($"<span class=""location"" id=""location{value}"">")
                Else
                    intValue = Convert.ToInt32(params.Item("value"))
                    builder.Append("<div class='ITSMatchingTarget' ")
                    ' The flag records that a matching target was opened.
                    mblnIsMatchingTarget = True

                    ' add all the params
                    Dim count = params.Count
                    For intIndex = 1 To count

                        Dim key As String = params.Key(intIndex).ToUpperInvariant()

                        If Not key = "GROUP" AndAlso Not key = "VALUE" Then
                            builder.Append(" ")
                            builder.Append(params.Key(intIndex))
                            builder.Append("=""")
                            builder.Append(params.Item(intIndex))
                            builder.Append("""")
                        End If
                    Next

                    If mudtTarget <> TargetType.EnumPP Then
                        If EnableDragDrop Then
                            builder.Append(" style='position:relative; z-index:1;' ")
                        End If

                        ' selectTarget receives false, the item and the value. The id is
                        ' T{item}-{value}, matching the S{item}-{value} form of sources.
                        builder.Append(" onclick=""veltador.selectTarget(this, false,")
                        builder.Append(mlngItemSequence)
                        builder.Append(",")
                        builder.Append(intValue)
                        builder.Append(")""")

                        builder.Append(" id='T")
                        builder.Append(mlngItemSequence)
                        builder.Append("-")
                        builder.Append(intValue)
                        builder.Append("'")
                    End If

                    builder.Append(">")
                End If

            Case ItemPartType.EnumInsertSentence
                ' this is to make sure the hidden input for the response is always shown
                If mblnOutputHiddenInput Then

                    ' R{item} holds the answer. The remove message keeps its %value% placeholder
                    ' inside a hidden RMMSG span for page script. Both are written once per item.
                    Dim removeSentenceMessage As String = GetVELTADORPrompt("is-removesentencemessage", "(remove from location %value%)")
                    mstrPageResponses.Append($"<input name=""R{mlngItemSequence}"" type=""hidden""  value=""{HtmlAttributeEncode(mstrItemAnswer)}"">")
                    mstrPageResponses.Append(Utility.NewLine)
                    mstrPageResponses.Append($"<span name=""RMMSG"" id=""RMMSG"" style=""display:none"" aria-hidden=""true"">{removeSentenceMessage}</span>")
                    mstrPageResponses.Append(Utility.NewLine)

                    mblnOutputHiddenInput = False

                End If

            Case ItemPartType.EnumInputAnswer

                Dim tts As String = String.Empty

                ' An audioFile attribute puts an audio button before the input answer.
                Dim strAudioFileGuid As String = params.Item("audioFile")
                If Not String.IsNullOrEmpty(strAudioFileGuid) Then
                    builder.Append("<div Class=""ITSInputAnswerAudioFileCell"">")
                    builder.Append(GetAudioFileButton(strAudioFileGuid))
                    builder.Append("</div>")
                    builder.Append(Utility.NewLine)
                End If

                ' The TTS text is registered with the handler, and no TTS button markup is written
                ' for it here.
                If EnableTextToSpeech Then
                    Dim strText As String = params.Item("TTS")
                    If Not String.IsNullOrEmpty(strText) Then
                        RaiseEvent AddTextToSpeechString(strText, False, 0, tts, mlngItemSequence)
                    End If
                End If


            Case ItemPartType.EnumSign
                Dim IDstring As String = params.Item("ID")

                intAnswerID = 0
                ' A numeric ID raises mintLastAnswerID to the highest answer ID seen.
                If Utility.IsStringNumeric(IDstring, Nothing) Then
                    intAnswerID = Convert.ToInt32(IDstring)
                    If intAnswerID > mintLastAnswerID Then
                        mintLastAnswerID = intAnswerID
                    End If
                End If

                blnIsCurrentAnswerNegative = False

                ' IDs index mstrItemAnswers from 1, and a stored answer starting with '-' marks
                ' the answer as negative. mstrItemAnswers must hold at least ID entries.
                If intAnswerID > 0 Then
                    blnIsCurrentAnswerNegative = mstrItemAnswers(intAnswerID - 1).StartsWith("-", StringComparison.Ordinal)
                End If

                ' sign provides the hidden input field that passes the IsNegative value along to
                ' the AnswerFillIn(), ProcessFractionAnswer() and ProcessMixedFractionAnswer() 
                ' methods in order to correctly prefill the DigitsFirst/D and Numerator/Dominator
                ' fields for fractional answer fields.

                builder.Append("<input name='IsNegativeR")
                ' The hidden IsNegativeR{item}_{id} input holds true or false for the fraction
                ' prefill logic.
                builder.Append(mlngItemSequence)
                builder.Append("_")
                builder.Append(intAnswerID)
                builder.Append("' type='hidden' ")
                builder.Append(" value='")
                If blnIsCurrentAnswerNegative Then
                    builder.Append("true")
                Else
                    builder.Append("false")
                End If
                builder.Append("'>")

                ' now for underline negative sign div - is it visible?  if so, add code to make visible.
                'positive numbers get a hidden negative sign for alignment purposes
                ' negative numbers get a visible negative sign

                builder.Append("<div style='visibility:")

                ' The sign element NegativeSign{item}_{id} is visible for negative answers and
                ' hidden otherwise. It is left open.
                If blnIsCurrentAnswerNegative Then
                    builder.Append("visible")
                Else
                    builder.Append("hidden")
                End If
                builder.Append("' id='NegativeSign")
                builder.Append(mlngItemSequence)
                builder.Append("_")
                builder.Append(intAnswerID)
                builder.Append("'>")

            Case ItemPartType.EnumAnswer
                ' The ID resets to 0 so a missing or non-numeric ID is treated as no answer ID.
                intAnswerID = 0
                If mudtTarget <> TargetType.EnumPP Then
                    Dim strOptionList As String = params.Item("OptionList")
                    ' ReadOnly counts as set unless its value is exactly '0'.
                    Dim booReadOnly As Boolean = params.Contains("ReadOnly") AndAlso Not params.Item("ReadOnly").Equals("0")

                    Dim strIDText As String = params.Item("ID")
                    If Utility.IsStringNumeric(strIDText, Nothing) Then
                        intAnswerID = Convert.ToInt32(strIDText)
                        ' Only editable answers advance mintLastAnswerID.
                        If Not booReadOnly AndAlso (intAnswerID > mintLastAnswerID) Then
                            mintLastAnswerID = intAnswerID
                        End If
                    End If

                    ' Rows defaults to 1. A numeric Rows above 1 turns the field into a textarea.
                    intRows = 1
                    Dim intSize As Integer
                    If Utility.IsStringNumeric(params.Item("Rows"), Nothing) Then
                        intRows = Convert.ToInt32(params.Item("Rows"))
                    End If

                    Dim strAnswerClass As String = "ITSAnswer"

                    Dim strFractionPart As String = params.Item("FractionPart")
                    Dim strFractionMember As String = ""
                    ' FractionPart N or D adds that letter to the element id, keeping the
                    ' numerator and denominator fields of one answer distinct.
                    If strFractionPart.Equals("N", StringComparison.Ordinal) Then
                        strFractionMember = "N"
                    ElseIf strFractionPart.Equals("D", StringComparison.Ordinal) Then
                        strFractionMember = "D"
                    End If

                    ' The id is R{item}_{answer}{part}, so item 3, answer 2, numerator gives
                    ' R3_2N. Read-only inserts OA after the R, giving ROA3_2N, and appends
                    ' ReadOnly to the class.
                    Dim strAnswerElementID As String = $"R{mlngItemSequence}_{intAnswerID}{strFractionMember}"

                    ' Update bottom level elements if AnswerList is present
                    If Not String.IsNullOrEmpty(strOptionList) Then
                        strAnswerClass = "ITSAnswerList"
                    End If

                    If booReadOnly Then
                        strAnswerClass = $"{strAnswerClass}ReadOnly"
                        strAnswerElementID = strAnswerElementID.Insert(1, "OA")
                    End If

                    ' Openning answer tag
                    If Not String.IsNullOrEmpty(strOptionList) Then
                        ' An option list makes a select, more than one row a textarea, and
                        ' otherwise a single-line text input. Each tag is left open for the
                        ' attributes below.
                        builder.Append($"<select class=""{strAnswerClass}"" name=""{strAnswerElementID}"" id=""{strAnswerElementID}""")
                    ElseIf intRows > 1 Then
                        builder.Append($"<textarea class=""{strAnswerClass}"" spellcheck=""false"" autocorrect=""false"" autocapitalize=""false"" rows=""{intRows}"" name=""{strAnswerElementID}"" id=""{strAnswerElementID}""")
                    Else
                        builder.Append($"<input class=""{strAnswerClass}"" type=""text"" spellcheck=""false""autocorrect=""false"" autocapitalize=""false"" name=""{strAnswerElementID}"" id=""{strAnswerElementID}""")
                    End If

                    ' Cols takes priority over Size. Either one sets cols on a textarea or size on
                    ' an input.
                    intSize = 0
                    ' Adjust sizes
                    If Utility.IsStringNumeric(params.Item("Cols"), Nothing) Then
                        intSize = Convert.ToInt32(params.Item("Cols"))
                    ElseIf Utility.IsStringNumeric(params.Item("Size"), Nothing) Then
                        intSize = Convert.ToInt32(params.Item("Size"))
                    End If


                    ' The answerType value is left open. Editable fields close it and then use the
                    ' final quote to close onkeydown; read-only fields and lists close it
                    ' directly.
                    builder.Append(" answerType=""")
                    builder.Append(params.Item("Type"))

                    ' Output key checks and special customization for the type
                    If String.IsNullOrEmpty(strOptionList) Then
                        ' *************************************************************************
                        ' ** allow for RESPONSE SUPPRESSION by choice of Online or Desktop
                        ' *************************************************************************
                        If Not booReadOnly Then
                            builder.Append("""")
                            builder.Append(" onkeypress=""return veltador.inputAnswerSuppressionCheck(event, window);""")
                            builder.Append(" onkeydown= """)
                            ' With a numeric MaxLength, the key check runs only if taOnKeyDown
                            ' accepts the key; otherwise the event is stopped.
                            If Utility.IsStringNumeric(params.Item("MaxLength"), Nothing) Then
                                builder.Append("if(veltador.taOnKeyDown(window, event, this)) ")
                            End If
                            ' inputAnswerCheck receives the item, answer ID, element and answer
                            ' type for each key press.
                            builder.Append($"return veltador.inputAnswerCheck({mlngItemSequence}, {intAnswerID}, this, '{params.Item("Type")}', event, window);")
                            If Utility.IsStringNumeric(params.Item("MaxLength"), Nothing) Then
                                builder.Append(" else return veltador.VELTADORStopEvent(event, window);")
                            End If

                        End If
                        builder.Append("""")

                        ' for regular input box for answer
                        If intSize > 0 Then
                            ' Textareas take cols and inputs take size.
                            If intRows > 1 Then
                                builder.Append(" cols=""")
                            Else
                                builder.Append(" size=""")
                            End If
                            builder.Append(intSize)
                            builder.Append("""")
                        End If

                        If Utility.IsStringNumeric(params.Item("MaxLength"), Nothing) Then
                            builder.Append(" maxlength=""")
                            builder.Append(params.Item("MaxLength"))
                            ' Editable textareas with a maxlength also get handlers that enforce
                            ' it on key release, mouse release, blur and paste.
                            If Not booReadOnly AndAlso intRows > 1 Then
                                ' this onkeyup handles the readonly mode in a textarea with no maxlength
                                builder.Append("""" + " onkeyup=""if(veltador.inputAnswerSuppressionCheck(event, window)) veltador.taAdjustMaxLength(window, this); else return false;"" onmouseup=""veltador.taAdjustMaxLength(window, this);"" onblur=""veltador.taAdjustMaxLength(window, this);"" onpaste=""return veltador.taOnPaste(window, this);""")
                            Else
                                builder.Append("""")
                            End If
                        ElseIf Not booReadOnly AndAlso intSize > 0 AndAlso intRows <= 1 Then
                            ' showremain attribute
                            builder.Append(" onkeyup=""return veltador.inputAnswerSuppressionCheck(event, window);"" maxlength=""")
                            ' Without MaxLength, an editable single-line input with a size uses
                            ' that size as its maxlength.
                            builder.Append(intSize)
                            builder.Append("""")
                        End If

                        ' ShowRemain is copied as a showremain attribute for page script.
                        Dim showRemainText As String = params.Item("ShowRemain")
                        If Not String.IsNullOrEmpty(showRemainText) Then
                            builder.Append($" showremain=""{showRemainText}""")
                        End If

                    Else
                        ' answer is an answer list
                        builder.Append("""")
                    End If

                    ' *****************************************************************************************
                    ' **    Updated code here to allow for prefilling the answer fields both text and answerlist
                    ' *****************************************************************************************

                    ' Verify if an answer to the item is already present. 
                    Dim prefillValue As String = String.Empty
                    ' Default, HTML-decoded, is used when there is no answer ID, the ID is past
                    ' the saved answers, or the saved entry is empty. Otherwise the saved entry is
                    ' used.
                    If (intAnswerID <= 0) OrElse (mstrItemAnswers.Length < intAnswerID) OrElse String.IsNullOrEmpty(mstrItemAnswers(intAnswerID - 1)) Then
                        prefillValue = HtmlDecode(params.Item("Default"))
                    ElseIf (intAnswerID > 0 AndAlso mstrItemAnswers.Length >= intAnswerID) Then
                        prefillValue = mstrItemAnswers(intAnswerID - 1)
                    End If


                    ' value is reset to the selected value for an optionlist as it is handler later in the markanswer and set answer methods.

                    If Not (String.IsNullOrEmpty(prefillValue)) AndAlso String.IsNullOrEmpty(strOptionList) Then
                        ' Text fields are filled by a page-load assignment to
                        ' document.forms[0].{id} rather than a value attribute. The value is
                        ' URI-encoded and decoded in the browser.
                        mstrPageLoadScript.Append($"document.forms[0].{strAnswerElementID}.value = decodeURIComponent(""")

                        ' A saved fraction is 'numerator&denominator'. The numerator field gets
                        ' the first part without a leading '-', because the sign part shows
                        ' negativity, and the denominator gets the second: '-3&4' fills 3 and 4.
                        ' The denominator path needs an '&' in the value.
                        If strFractionPart.Equals("N", StringComparison.Ordinal) Then
                            Dim strSplit() As String = prefillValue.Split("&".ToCharArray())

                            If strSplit(0).StartsWith("-", StringComparison.Ordinal) Then
                                strSplit(0) = strSplit(0).TrimStart("-".ToCharArray())
                            End If

                            mstrPageLoadScript.Append(PublicUtility.JavascriptEncodeURIComponent(strSplit(0).Trim()))
                        ElseIf strFractionPart.Equals("D", StringComparison.Ordinal) Then
                            Dim strSplit() As String = prefillValue.Split("&".ToCharArray())
                            mstrPageLoadScript.Append(PublicUtility.JavascriptEncodeURIComponent(strSplit(1).Trim()))
                        Else
                            ' ** all strSecondAnswers get saved ENCODED so to load them
                            ' ** back into the web form, they need to be DEcoded before loading
                            mstrPageLoadScript.Append(PublicUtility.JavascriptEncodeURIComponent(prefillValue.Trim().Replace("%2C", ",")))

                        End If
                        mstrPageLoadScript.Append(""");")
                    End If

                    ' A read-only page disables the field, and a ReadOnly answer gets the readonly
                    ' attribute.
                    If mblnPageReadOnly Then
                        builder.Append(" disabled")
                    End If
                    If booReadOnly Then
                        builder.Append(" readonly")
                    End If

                    builder.Append(">") ' close the input element or select element

                    If Not String.IsNullOrEmpty(strOptionList) Then
                        builder.Append(Utility.NewLine)
                        ' no other code needed; we don't want to translate this TO numbers
                        Dim strOptions() As String = strOptionList.Split("|".ToCharArray())

                        ' add a blank option as the first entry
                        builder.Append("<option value=""""></option>")
                        ' A blank first option lets the select show no choice until one is made.
                        builder.Append(Utility.NewLine)

                        For Each partoptions In strOptions
                            ' Options are '|'-separated 'value^text' pairs, with %7C and %5E
                            ' standing for a literal '|' and '^' inside them. '1^One|2^Two' gives
                            ' options 1/One and 2/Two.
                            Dim strOptionValues() As String = partoptions.Replace("%7C", "|").Split("^".ToCharArray())
                            Dim strOptionValue As String = strOptionValues(0).Replace("%5E", "^")
                            Dim strOptionText As String = strOptionValue

                            ' Text defaults to the value when no '^' part is given.
                            If strOptionValues.Length > 1 Then
                                strOptionText = strOptionValues(1).Replace("%5E", "^")
                            End If
                            builder.Append("<option value=""")
                            builder.Append(strOptionValue)
                            builder.Append("""")
                            ' The option equal to the prefill value (ordinal) is preselected.
                            If strOptionValue.Equals(prefillValue, StringComparison.Ordinal) Then
                                builder.Append(" selected=""selected""")
                            End If
                            builder.Append(">")
                            builder.Append(strOptionText)
                            builder.Append("</option>")
                            builder.Append(Utility.NewLine)
                        Next
                    End If

                    ' close the input or textarea tag
                    If Not String.IsNullOrEmpty(strOptionList) Then
                        ' The select and the textarea are closed here. A single-line input needs
                        ' no close tag.
                        builder.Append("</select>")
                    ElseIf intRows > 1 Then
                        builder.Append("</textarea>")
                    End If


                    ' The answer type id drops the leading R and prefixes AT, so R3_2N gives
                    ' AT3_2N and ROA3_2N gives ATOA3_2N. The hidden input holds the Type
                    ' attribute.
                    Dim strAnswerTypeID As String = $"AT{strAnswerElementID.Substring(1)}"

                    ' Output a hidden input with the answer type information
                    builder.Append($"<input type=""hidden"" value=""{params.Item("Type")}"" name=""{strAnswerTypeID}"" id=""{strAnswerTypeID}"" />")

                Else
                    ' The PP target only opens a span for the answer.
                    builder.Append("<span class=ITSAnswer>")
                End If

            Case ItemPartType.EnumText
                ' Inside a MultipleChoiceRow table, a text part opens an ITSMCRowTextCell cell for
                ' the text that follows.
                If mdirCurrentDirective = ItemDirective.MultipleChoiceRow Then
                    builder.Append("<td valign=top class=ITSMCRowTextCell>")
                End If
        End Select

        ' return now with the output
        Return builder.ToString()

    End Function

End Class
