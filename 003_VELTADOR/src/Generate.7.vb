' Builds HTML fragments for rendering items, or CDATA-wrapped XML when the target is XML: a
' one-time line-numbering script block, multiple-choice column setup, the item separator and the
' closing markup for item parts. The output depends on instance state set elsewhere in the class,
' such as the last item part, the target type, TestOptions and presentation bits, and the current
' directive. The multiple-choice members share the buffers msbMCSolution, msbMCVerticalFooter and
' the saved strikeout and stats HTML. ClosingTag consumes and resets that state when an option
' closes, so AddMCSolutionText and the option's opening code must run before it.
Imports System.Text
Imports System.Web
Imports VELTADOR.Generate.BrowserInfo
Imports BRIDATOR.BrowserInformation
Imports VELTADOR.Generate.ItemData
Imports VELTADOR.Generate.ItemPresentation
Imports BRIDATOR.Data.AccessClasses.SqlClient
Imports BRIDATOR.Utilities
Imports BRIDATOR.Utilities.Extensions
Imports ITA = ITS.Authoring

Partial Public Class Generate

#Region "Declaration"


#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the script block only on the first call for an instance, because the flag is set
    ''' before anything else; later calls return an empty string. If the line-numbering value is not
    ''' numeric, nothing is emitted and the flag still stays set.
    ''' </summary>
    Public Function CreateScriptForLineNumber() As String

        Dim sbScript As New StringBuilder
        If mblnLineScriptAppended = False Then
            mblnLineScriptAppended = True
            Dim strValue As String = GetStyleAttribute("ITSLineNumber", "line-numbering")
            Dim strMargin As String = GetStyleAttribute("body", "margin")
            If IsStringNumeric(strValue) Then
                sbScript.Append("<script>")
                sbScript.Append(NewLine)
                If strMargin.Length = 0 Then
                    ' Falls back to margin-top when the shorthand margin attribute is empty.
                    strMargin = GetStyleAttribute("body", "margin-top")
                End If
                If strValue.Length > 0 Then
                    ' Convert.ToInt32 turns text such as "07" into 7. Text it cannot parse as an
                    ' Int32 raises an exception.
                    sbScript.Append("var line_number = " & Convert.ToInt32(strValue).ToString & ";")
                Else
                    sbScript.Append("var line_number = 1;")
                End If
                sbScript.Append(NewLine)
                ' Both variables are written before the dynamic LineNumber.js tag, so they are
                ' defined by the time that script is included.
                If strMargin.Length > 0 Then
                    sbScript.Append("var body_margin = '" & strMargin & "';")
                Else
                    sbScript.Append("var body_margin = '';")
                End If
                sbScript.Append(NewLine)
                sbScript.Append("</script>")
                sbScript.Append(NewLine)
                sbScript.Append(CreateDynamicScriptTag("scripts/LineNumber.js"))
                sbScript.Append(NewLine)
            End If

        End If

        Return sbScript.ToString()
    End Function

    ''' <summary>
    ''' Resets the column counter that ClosingTag embeds in the column label marker. The start is 2,
    ''' or 0 when any bit of the large TestOptions mask is set, then 1 is added when bit 67108864 is
    ''' set. With neither bit the start is 2, with the mask only it is 0, with 67108864 only it is
    ''' 3, and with both it is 1. The value "header" (any case) switches cells to th.
    ''' </summary>
    Public Sub SetMCTableColumnElement(ByVal type As String)

        mstrMCColElement = "td"
        mintMCStartingColumn = 2
        If (TestOptions And 72057594037927968L) <> 0 Then
            mintMCStartingColumn = 0
        End If
        If (TestOptions And 67108864L) = 67108864L Then
            mintMCStartingColumn += 1
        End If
        mintMCColumn = mintMCStartingColumn
        If type.Equals("header", StringComparison.OrdinalIgnoreCase) Then
            mstrMCColElement = "th"
        End If


    End Sub
    ''' <summary>
    ''' Reads the separator style once, with "&lt;hr&gt;" as the default, lowercases it and caches
    ''' it for the instance's lifetime.
    ''' </summary>
    Public ReadOnly Property ItemSeparator() As String
        Get
            If Not mblnITSSeparatorSet Then
                mstrITSSeparator = GetStyleAttribute("ITSSeparator", "HTML", "<hr>").ToLowerInvariant
                mblnITSSeparatorSet = True

            End If
            Return mstrITSSeparator
        End Get
    End Property
    ''' <summary>
    ''' Expects msbMCSolution to already hold a StringBuilder, since ClosingTag sets it to Nothing
    ''' once an option closes. Each text ends its table row, or ends a div when the domc flag or a
    ''' mask bit is set, matching the layout ClosingTag uses.
    ''' </summary>
    Public Sub AddMCSolutionText(ByVal solutionText As String)

        msbMCSolution.Append(solutionText)
        If Not mblnDomc AndAlso (TestOptions And 72057594037927968L) = 0 Then
            msbMCSolution.Append("</td></tr>")
        Else
            msbMCSolution.Append("</div>")
        End If

    End Sub


#End Region

#Region "Close Tag "

    ' Returns the Close Tag of the passed Token. For any given application
    ' it may not be necessary to check individually.

    Public Function ClosingTag(ByVal Tag As ClosingTagType) As String

        ' Item-part closing tags depend on the last item part recorded. Any branch that neither
        ' returns nor assigns ClosingTag yields Nothing, the default String result.
        Select Case Tag
            Case Generate.ClosingTagType.EnumItemPartTag
                Dim intLastItemPart = GetLastItemPart()
                Select Case intLastItemPart

                    Case Generate.ItemPartType.EnumEssay
                        ' Only math and chemistry essay entries close an applet; other essay entry
                        ' types fall through.
                        Select Case meetEssayEntryType
                            Case EssayEntry.EnumMath, EssayEntry.EnumChemistry
                                Return NewLine & "</applet>"

                        End Select
                    Case Generate.ItemPartType.EnumWordSelectCorrect,
                            Generate.ItemPartType.EnumWordSelectIncorrect
                        Return "</div>"

                    Case Generate.ItemPartType.EnumInterlinearSelect
                        Return "</select>"

                    Case Generate.ItemPartType.EnumInterlinearOption
                        Return "</option>"

                    Case Generate.ItemPartType.EnumGrid
                        Return "</div>"

                    Case Generate.ItemPartType.EnumSequencing
                        Dim strValue As String = ""
                        ' Sequencing closes the JavaScript array being built in msbSequencingData
                        ' rather than markup, so the returned tag is empty.
                        msbSequencingData.Append("];")
                        msbSequencingData.Append(NewLine)


                        Return strValue

                    Case Generate.ItemPartType.EnumTile

                        Dim strValue As String = ""

                        Return strValue

                    Case Generate.ItemPartType.EnumGroupForDisplayHeader
                        Return "</div>"

                    Case Generate.ItemPartType.EnumSplitter
                        Return ""

                    Case Generate.ItemPartType.EnumDirection
                        Return "</div>"

                    Case Generate.ItemPartType.EnumInstruction
                        Return "</div>"
                    Case Generate.ItemPartType.EnumIllustration
                        Return "</div>"

                    Case Generate.ItemPartType.EnumStem
                        ' The XML target closes the CDATA section and the Stem element. HTML
                        ' closes either the table layout or three nested divs, depending on the
                        ' TestOptions mask.
                        If (mudtTarget = TargetType.EnumXML) Then
                            Return "]]></Stem>"
                        Else
                            If (TestOptions And 72057594037927968L) = 0 Then
                                Return "</td>" & NewLine & "</tr></table></div>"
                            Else
                                Return "</div>" & NewLine & "</div>" & NewLine & "</div>"
                            End If
                        End If

                    Case Generate.ItemPartType.EnumMCTable
                        Return "</table>" & NewLine
                    Case Generate.ItemPartType.EnumMCTableRow
                        ' mstrMCRowType is set elsewhere; header and footer rows also close their
                        ' thead or tfoot section.
                        If mstrMCRowType.Equals("header", StringComparison.OrdinalIgnoreCase) Then
                            Return String.Format("</tr></thead>{0}", NewLine)
                        ElseIf mstrMCRowType.Equals("footer", StringComparison.OrdinalIgnoreCase) Then
                            Return String.Format("</tr></tfoot>{0}", NewLine)
                        Else
                            Return String.Format("</tr>{0}", NewLine)

                        End If
                    Case Generate.ItemPartType.EnumMCTableCol
                        ' Emits a placeholder carrying the current column number before the cell
                        ' end; with column 2 and td this gives "%mcollabelend-2%</td>".
                        Return String.Format("%mcollabelend-{0}%</{1}>", mintMCColumn, mstrMCColElement)

                    Case Generate.ItemPartType.EnumMCOption

                        ' When no solution was collected, an empty builder is created, so the
                        ' ToString calls below produce empty text instead of failing on Nothing.
                        If Not mblnHasMCSolution Then
                            msbMCSolution = New StringBuilder()
                        End If
                        If mudtTarget = TargetType.EnumXML Then
                            ClosingTag = "]]></MCOption>"
                        ElseIf mudtTarget = TargetType.EnumPP Then
                            ' In the PP target the vertical footer goes between the cell end and
                            ' the row end, and only when it has content.
                            If mblnMCOptionIsVertical AndAlso
                                    msbMCVerticalFooter IsNot Nothing _
                                    AndAlso
                                    msbMCVerticalFooter.Length <> 0 Then
                                ClosingTag = mstrItemPartCloseTag & NewLine & "</td>" & msbMCVerticalFooter.ToString() & "</tr>" & msbMCSolution.ToString() & "</table>"
                            Else
                                ClosingTag = mstrItemPartCloseTag & NewLine & "</td></tr>" & msbMCSolution.ToString() & "</table>"
                            End If
                        Else

                            ' The HTML table layout has four shapes: a multiple-choice row, domc
                            ' buttons, vertical with footer, and plain. The row and domc cases do
                            ' not use the presentation bit.
                            If (TestOptions And 72057594037927968L) = 0 Then

                                If mblnIsMCRow Then
                                    ' String.Format calls ToString on the solution builder, so its
                                    ' contents follow the row end.
                                    ClosingTag = String.Format("{0}</tr>{1}", mstrSavedStrikeoutHtml, msbMCSolution)
                                    mblnIsMCRow = False
                                ElseIf mblnDomc Then

                                    ClosingTag = mstrItemPartCloseTag & NewLine & msbMCDomcButtons.ToString() & NewLine & msbMCSolution.ToString() & "</div>"

                                ElseIf mblnMCOptionIsVertical AndAlso
                                    msbMCVerticalFooter IsNot Nothing _
                                    AndAlso
                                    msbMCVerticalFooter.Length <> 0 Then
                                    ' When bit value 2 of the presentation options is clear, an
                                    ' extra </label> closes after the table; otherwise the table
                                    ' is the last element.
                                    If (mlngPresentationOptions And 2L) = 0 Then
                                        ClosingTag = mstrItemPartCloseTag & "</label>" & NewLine & mstrSavedStrikeoutHtml & "</td>" & mstrSavedStatsHtml & msbMCVerticalFooter.ToString() & "</tr>" & msbMCSolution.ToString() & "</table></label>"
                                    Else
                                        ClosingTag = mstrItemPartCloseTag & "</label>" & NewLine & mstrSavedStrikeoutHtml & "</td>" & mstrSavedStatsHtml & msbMCVerticalFooter.ToString() & "</tr>" & msbMCSolution.ToString() & "</table>"
                                    End If

                                Else
                                    If (mlngPresentationOptions And 2L) = 0 Then
                                        ClosingTag = mstrItemPartCloseTag & "</label>" & NewLine & mstrSavedStrikeoutHtml & "</td>" & mstrSavedStatsHtml & "</tr>" & msbMCSolution.ToString() & "</table></label>"
                                    Else
                                        ClosingTag = mstrItemPartCloseTag & "</label>" & NewLine & mstrSavedStrikeoutHtml & "</td>" & mstrSavedStatsHtml & "</tr>" & msbMCSolution.ToString() & "</table>"
                                    End If
                                End If
                            Else
                                If mblnIsMCRow Then
                                    ClosingTag = String.Format("</td>{0}</tr>{1}", mstrSavedStrikeoutHtml, msbMCSolution)
                                    mblnIsMCRow = False
                                ElseIf mblnDomc Then

                                    ClosingTag = mstrItemPartCloseTag & NewLine & msbMCDomcButtons.ToString() & NewLine & msbMCSolution.ToString() & "</div>"

                                Else

                                    ' The div layout places the solution text before the option's
                                    ' own closing tag, unlike the table layout.
                                    ClosingTag = msbMCSolution.ToString() & mstrItemPartCloseTag & "</label>" & mstrSavedStrikeoutHtml & mstrSavedStatsHtml & NewLine & "</div></div>"
                                End If
                            End If
                            ' The saved strikeout and stats HTML are cleared only on this HTML
                            ' path; the XML and PP targets leave them as they were.
                            mstrSavedStrikeoutHtml = String.Empty
                            mstrSavedStatsHtml = String.Empty
                        End If

                        ' Resets the per-option state so the next option starts with no solution,
                        ' no footer, horizontal layout and no pending close tag.
                        msbMCSolution = Nothing
                        mblnHasMCSolution = False
                        mblnMCOptionIsVertical = False
                        msbMCVerticalFooter = Nothing
                        mstrItemPartCloseTag = String.Empty
                        ' Inside a MultipleChoiceRow directive each option also closes its
                        ' enclosing cell, whichever target produced the tag.
                        If mdirCurrentDirective = ItemDirective.MultipleChoiceRow Then
                            ClosingTag = ClosingTag & "</td>" & NewLine
                        End If
                        Exit Select

                    Case Generate.ItemPartType.EnumTDL, Generate.ItemPartType.EnumTDS
                        Return "</td>"

                    Case Generate.ItemPartType.EnumMatrix
                        ' Closing a matrix or a multiple-choice row resets the directive, which
                        ' ends the extra cell closing added for options and text.
                        mdirCurrentDirective = ItemDirective.None
                        Return "</table>"

                    Case Generate.ItemPartType.EnumMultipleChoiceRow
                        mdirCurrentDirective = ItemDirective.None
                        Return "</tr></table>"

                    Case Generate.ItemPartType.EnumSource
                        Return "</span>"

                    Case Generate.ItemPartType.EnumTarget
                        ' Matching targets are rendered as a div; other targets close two nested
                        ' spans.
                        If mblnIsMatchingTarget Then
                            Return "</div>"
                        Else
                            Return "</span></span>"
                        End If

                    Case Generate.ItemPartType.EnumAnswer
                        If mudtTarget = TargetType.EnumPP Then
                            Return "</span>"
                        Else
                            Return ""
                        End If

                    Case Generate.ItemPartType.EnumGroupOption
                        Return "</div>"

                    Case Generate.ItemPartType.EnumPointClick
                        Return "</span>"

                    Case Generate.ItemPartType.EnumText
                        'in a directive like MR2~<table><tr><td>My Table/ This returns </td> after each row
                        'Regular text like MCR~Foo works just fine without this hack: <td>Foo</td>
                        If mdirCurrentDirective = ItemDirective.MultipleChoiceRow Then
                            Return "</td>"
                        End If
                End Select

            ' Tag types other than item parts map to fixed closing strings.
            Case Generate.ClosingTagType.EnumSolutionTag, Generate.ClosingTagType.EnumCSolutionTag
                Return "</div>"

            Case Generate.ClosingTagType.EnumPageLinkTag
                Return "</span>"

            Case Generate.ClosingTagType.EnumPassageTag
                Return "</span>"

            Case Generate.ClosingTagType.EnumGroupOptionTag
                Return "</span>"

            Case Generate.ClosingTagType.EnumSignTag
                Return "</div>"


        End Select


    End Function

    ''' <summary>
    ''' Appends in call order; the accumulated text is kept in msbPrependToPageScript for later use
    ''' by the class.
    ''' </summary>
    Friend Sub PrependToPageScript(ByVal ScriptToPrepend As String)

        msbPrependToPageScript.Append(ScriptToPrepend)

    End Sub

#End Region

End Class
