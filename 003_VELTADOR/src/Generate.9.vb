' Builds HTML fragments for generated pages: HTML5 audio and video tags, a media progress block,
' fixed icons, a glossary link opener, auto-link spans, the opening of a hidden solution div, and
' the review table with its header row. Each method returns markup as a string for the caller to
' place, and several also change state on the shared Generate instance. InsertMediaPlayer,
' AutoLink and Solution set page flags such as mblnHasMediaPlayer, mblnHasAutoLinks and
' mblnHasMCSolution. AutoLink also appends setup script to mstrPageLoadScript, and Solution
' consumes any pending mstrItemPartCloseTag. Several fragments open an element and leave the
' closing tag to a paired call, such as AutoLink with AutoLinkClose and ReviewTableStart with
' ReviewTableEnd.
Imports System.Text
Imports Microsoft.JScript

Imports BRIDATOR.Utilities

Imports VELTADOR.Utilities
Imports VELTADOR.Objects


Partial Public Class Generate

    ''' <summary>
    ''' Inserts a media player.
    ''' </summary>
    ''' 
    ''' <param name="params">Parameters that control how the audio player or video player is displayed.</param>
    '''
    ''' <returns>A string containing the appropriate commands.</returns>
    ''' 
    Public Function InsertMediaPlayer(params As KeyValue) As String

        ' Audio is the default tag. Only a media value of "video", in any letter case, switches
        ' the tag to video, so any other value, including empty, yields an audio player.
        Dim Type As String = "audio"

        'Retrieve the control parameters.
        Dim strID As String = params("id")
        ' These four keys are read by name and written as fixed attributes below. The loop later
        ' skips them so they are not emitted twice.
        Dim strHeight As String = params("height")
        Dim strWidth As String = params("width")
        Dim strMedia As String = params("media")

        'Indicate that a media player is present in the page.
        mblnHasMediaPlayer = True
        mblnHasHtml5MultimediaTag = True

        'Give precedence to video media player if present.
        If strMedia.Equals("video", StringComparison.OrdinalIgnoreCase) = True Then
            Type = "video"
        End If

        'generate HTML 5 <audio> or <video> tag.
        Dim stb As New StringBuilder()

        ' The tag name comes from Type, so the opening tag and the closing tag written at the end
        ' always match.
        stb.Append("<")
        stb.Append(Type)

        stb.Append(" id=""")
        If String.IsNullOrEmpty(strID) = False Then
            stb.Append(strID)
        Else
            stb.Append("mediaplayer")
        End If
        ' An empty height or width falls back to "0".
        stb.Append(""" itdmedia=""1"" height=""")
        If String.IsNullOrEmpty(strHeight) = False Then
            stb.Append(strHeight)
        Else
            stb.Append("0")
        End If
        stb.Append(""" width=""")
        If String.IsNullOrEmpty(strWidth) = False Then
            stb.Append(strWidth)
        Else
            stb.Append("0")
        End If
        stb.Append(""" type=""")
        ' The MIME type follows Type, not the raw media value: audio gives audio/mpeg and anything
        ' else gives video/mp4.
        If Type.Equals("audio", StringComparison.OrdinalIgnoreCase) = True Then
            stb.Append("audio/mpeg")
        Else
            stb.Append("video/mp4")
        End If
        stb.Append("""")

        'Add other attributes.
        Dim lKeyCount As Integer = params.Count
        ' Keys are read by 1-based position, from 1 to Count. Every remaining key becomes an
        ' attribute in the order params holds them. For example, id=p1, media=video, controls with
        ' an empty value and autoplay=1 produce <video id="p1" itdmedia="1" height="0" width="0"
        ' type="video/mp4" controls autoplay="1"></video>.
        For lIndex As Integer = 1 To lKeyCount

            'Retrieve the name and the value.
            Dim strName As String = params.Key(lIndex)
            Dim strValue As String = params(strName)

            'Skip for the keys already inserted.
            Select Case strName.ToLowerInvariant()
                Case "id", "width", "height", "media"
                    Continue For

                Case Else
                    stb.Append(" ")
                    stb.Append(strName)
                    ' A key with an empty value is written as a bare attribute name with no "=".
                    If String.IsNullOrEmpty(strValue) = False Then
                        stb.Append("=""")
                        stb.Append(strValue)
                        stb.Append("""")
                    End If

            End Select

        Next lIndex

        ' The element is closed straight away with no child content, so the fragment is a
        ' complete, empty media element.
        stb.Append(">")

        'Insert the corresponding closing tag.
        stb.Append("</")
        stb.Append(Type)
        stb.Append(">")

        Return stb.ToString()
    End Function

    ''' <summary>
    ''' Inserts a progress message div.
    ''' </summary>
    ''' 
    ''' <param name="ID">The field will be populated when an audio/video is played.</param>
    ''' <param name="HEIGHT">The height of the progress div.</param>
    ''' <param name="WIDTH">The width of the progress div.</param>
    ''' 
    ''' <returns>A string containing the appropriate commands.</returns>
    ''' 
    Public Function InsertMediaProgress(ByVal ID As String, ByVal HEIGHT As String, ByVal WIDTH As String) As String

        ' Builds a centered outer div with class ITSMediaProgress that wraps an empty inner div
        ' with class ITSMediaPercentage. Attribute values use single quotes, unlike the double
        ' quotes in InsertMediaPlayer.
        Dim stb As New System.Text.StringBuilder()

        'Create the Progress div.
        stb.Append("<center>")
        ' Line breaks follow only the center tag and the outer div. The inner div and all closing
        ' tags stay on one line.
        stb.Append(Utility.NewLine)

        stb.Append("<div class='ITSMediaProgress'>")
        stb.Append(Utility.NewLine)

        stb.Append("<div id='")
        ' An empty ID falls back to "mediaprogress".
        If String.IsNullOrEmpty(ID) = False Then
            stb.Append(ID)
        Else
            stb.Append("mediaprogress")
        End If
        stb.Append("'")
        ' Height and width are written only when given, so nothing is emitted for them when they
        ' are empty. For example, ("", "20", "") gives <div id='mediaprogress' height='20'
        ' class='ITSMediaPercentage'></div> inside the wrapper.
        If String.IsNullOrEmpty(HEIGHT) = False Then
            stb.Append(" height='")
            stb.Append(HEIGHT)
            stb.Append("'")
        End If
        If String.IsNullOrEmpty(WIDTH) = False Then
            stb.Append(" width='")
            stb.Append(WIDTH)
            stb.Append("'")
        End If
        stb.Append(" class='ITSMediaPercentage'>")
        stb.Append("</div>")

        stb.Append("</div>")

        stb.Append("</center>")

        Return stb.ToString()

    End Function

    ''' <summary>
    ''' Insert the Icon.
    ''' </summary>
    ''' 
    ''' <returns>A string containing the appropriate commands.</returns>
    Public Function InsertIcon(ByVal Type As String) As String

        ' Type is lowercased, so "Arrow" and "ARROW" both match. Any other type returns an empty
        ' string, which callers can concatenate without a check.
        Select Case Type.ToLowerInvariant()
            Case "arrow"
                ' The drag attributes and unselectable keep the icon from being dragged or
                ' selected. A failed load is handed to VELTADORStaticImageError.
                Return "<img src='" & IMG_ICON_ARROW & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"">"
            Case "block"
                ' Unlike the arrow, the block icon also carries an empty alt and
                ' aria-hidden="true", which keeps it out of assistive technology.
                Return "<img src='" & IMG_ICON_BLOCK & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"" onerror=""return VELTADORStaticImageError(this.src);"" alt="""" aria-hidden=""true"">"
            Case Else
                Return String.Empty
        End Select

    End Function


    ''' <summary>
    ''' Inserts the appropriate html in <see cref="mstrItemText"></see> that will enable activate the 
    ''' Defninition's popup anf opens the next hyperlink layer
    ''' </summary>
    ''' <param name="Defintion">Glossary definition</param>
    Public Function InsertGlossaryDef(ByVal Defintion As String) As String
        Dim stb As New StringBuilder()

        ' The definition goes into a single-quoted JavaScript string argument of
        ' veltador.displayDefinition inside the href. Single quotes are backslash-escaped first,
        ' and the escaped text is then passed through PublicUtility.JavascriptEncodeURIComponent.
        stb.Append("<a href=""javascript:veltador.displayDefinition('")
        stb.Append(PublicUtility.JavascriptEncodeURIComponent(Defintion.Replace("'", "\'")))
        ' Only the opening anchor is returned. The link text and the closing </a> are not added
        ' here.
        stb.Append("')"">")

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Closes an auto link span.
    ''' </summary>
    ''' <returns>The closing span tag.</returns>
    Public Function AutoLinkClose() As String

        Return "</span>"

    End Function

    ''' <summary>
    ''' Builds the script that activates the AutoLink
    ''' Opens the next hyperlink layer
    ''' </summary>
    ''' <returns>The opening span of the auto link.</returns>
    Public Function AutoLink(ByVal ID As String, ByVal Color As String, ByVal LinkClass As String) As String
        Dim strText As String = Nothing
        ' The class used on the span and passed to the script falls back to ITSAutoPassage when no
        ' LinkClass is given.
        Dim strTag As String = "ITSAutoPassage"

        If Not String.IsNullOrEmpty(LinkClass) Then
            strTag = LinkClass
        End If
        Dim stb As New StringBuilder()
        ' The setup call goes into the page-load script, not into the returned HTML. The same
        ' class name is passed to the script and put on the span. For example, AutoLink("p1",
        ' "red", "") adds veltador.setupAutoLink('p1','ITSAutoPassage','red'); and returns <span
        ' class='ITSAutoPassage' style="color:red">.
        With mstrPageLoadScript
            .Append("veltador.setupAutoLink('")
            .Append(ID)
            .Append("','" & strTag & "'")

            ' Color is optional in both outputs. Without it, the script call gets only two
            ' arguments and strText stays Nothing, so the span is written as <span
            ' class='ITSAutoPassage' > with no style.
            If String.IsNullOrEmpty(Color) = False Then
                .Append(",'")
                .Append(Color)
                .Append("'")
                strText = "style=""color:" & Color & """"
            End If

            .Append("); ")

            ' The flag is raised on every call. Each call adds one more setupAutoLink call to the
            ' page-load script.
            mblnHasAutoLinks = True
        End With

        ' The span is left open, and the linked text follows it. AutoLinkClose supplies the
        ' matching </span>.
        stb.Append("<span class='" & strTag & "' ")
        stb.Append(strText)
        stb.Append(">")

        Return stb.ToString

    End Function


    ''' <summary>
    ''' Inserts a div that contains the solution for a given test quesiton.
    ''' </summary>
    ''' <param name="Num">Solution counter.</param>
    ''' <param name="Correct">The div contains the correct item response.</param>
    Public Function Solution(ByVal Num As Integer, ByVal Correct As Boolean) As String
        Dim strFormat As String
        Dim strStart As String = Nothing

        ' When msbMCSolution already holds content, the solution markup comes from that builder.
        ' Its %solutionclass% placeholder is replaced in place with CSOLUTION or SOLUTION, and the
        ' method returns an empty string.
        If msbMCSolution IsNot Nothing AndAlso msbMCSolution.Length > 0 Then
            mblnHasMCSolution = True
            If Correct Then
                msbMCSolution.Replace("%solutionclass%", "CSOLUTION")
            Else
                msbMCSolution.Replace("%solutionclass%", "SOLUTION")
            End If
            ' No markup is returned on this path, because the caller's text is expected to come
            ' from msbMCSolution.
            strFormat = String.Empty

        Else
            ' Otherwise this builds the opening tag of a hidden div whose solution attribute
            ' carries mlngItemSequence. Correct answers get class CSOLUTION and others get
            ' SOLUTION. Num is not used in either branch.
            If Correct Then
                'if an ending part tag like "</p>" is encountered just before a solution div close the part first
                If Not String.IsNullOrEmpty(mstrItemPartCloseTag) _
                    OrElse mstrItemType.StartsWith("Essay", StringComparison.Ordinal) _
                Then
                    ' A pending part close tag is written before the div and then cleared, so it
                    ' is emitted only once. For Essay item types this branch also runs when the
                    ' close tag is empty, which leaves only a leading newline.
                    strStart = mstrItemPartCloseTag & Utility.NewLine & "<div solution=""" & mlngItemSequence.ToString & """ class=""CSOLUTION"" "
                    mstrItemPartCloseTag = String.Empty
                Else
                    strStart = "<div solution=""" & mlngItemSequence.ToString & """ class=""CSOLUTION"" "
                End If

            Else

                ' Incorrect solutions take the close-tag path only when a close tag is pending.
                ' There is no Essay exception here.
                If Not String.IsNullOrEmpty(mstrItemPartCloseTag) Then
                    strStart = mstrItemPartCloseTag & Utility.NewLine & "<div solution=""" & mlngItemSequence.ToString & """ class=""SOLUTION"" "
                    mstrItemPartCloseTag = String.Empty
                Else
                    strStart = "<div solution=""" & mlngItemSequence.ToString & """ class=""SOLUTION"" "
                End If
            End If

            ' The div is hidden both visually and from assistive technology, and it is left open
            ' for the solution content. For example, sequence 3 with close tag "</p>" and
            ' Correct=False gives "</p>", a newline, then <div solution="3" class="SOLUTION"
            ' aria-hidden="true" style="position:relative;display:none;">.
            strFormat = strStart & " aria-hidden=""true"" style=""position:relative;display:none;"">"

        End If
        Return strFormat

    End Function

    ''' <summary>
    ''' Inserts a two colum left table in the review mode page
    ''' </summary>
    Public Function ReviewTableStart(ByVal strReviewTableClass As String, ByVal blnIsHeaderTable As Boolean) As String
        Dim strTableStyle As String
        ' The wrapper role defaults to application. A header table always gets document, because
        ' it is checked first. Otherwise, the AccessibilityReviewOff bit in TestOptions removes
        ' the role attribute entirely.
        Dim strRole As String = " role=""application"""

        If blnIsHeaderTable Then
            strRole = " role=""document"""
        ElseIf (TestOptions And TestEngineOptions.AccessibilityReviewOff) Then
            strRole = ""
        End If
        ' With no class given, the table uses class reviewtable plus an inline border style. A
        ' custom class drops that inline style but keeps the other table attributes.
        If String.IsNullOrEmpty(strReviewTableClass) Then
            strTableStyle = "<div align=""center""" & strRole & "><table class=""reviewtable"" cellpadding=""0"" cellspacing=""0"" width=""100%"" bordercolor=""Black"" border=""1"" style=""border-color:Black;border-collapse:collapse;"" bgcolor=""#ffffcb"">"
        Else
            strTableStyle = "<div align=""center""" & strRole & "><table class=""" & strReviewTableClass & """ cellpadding=""0"" cellspacing=""0"" width=""100%"" bordercolor=""Black"" border=""1"" bgcolor=""#ffffcb"">"
        End If
        Return strTableStyle

    End Function

    ''' <summary>
    ''' Ends table in the review mode page
    ''' </summary>
    Public Function ReviewTableEnd() As String
        ' Closes the table and then the div opened by ReviewTableStart, in reverse order of
        ' opening.
        Dim strTableEnd As String = "</table></div>"
        Return strTableEnd
    End Function

    ''' <summary>
    ''' Inserts the header row for the review table.
    ''' </summary>
    ''' <returns>HTML that corresponds to the header row.</returns>
    Public Function ReviewRowHeader(Optional ByVal TestIsComplete As Boolean = False) As String
        Dim strColumns As String()
        Dim strHeaderColumn As String
        Dim strClassName As String
        Dim lngColumnIndex As Integer
        Dim stbText As String = String.Empty

        'read the column names
        strColumns = mreviewConfiguration.Columns.Split(",".ToCharArray)

        Dim stbRowHeader As New StringBuilder
        stbRowHeader.Append("<tr tabindex=""0"" role=""heading"">")
        ' For each column, FindReviewClassName supplies the cell class, and the Select below
        ' writes the cell content and its closing </td>.
        For lngColumnIndex = 0 To strColumns.GetUpperBound(0)
            strHeaderColumn = strColumns(lngColumnIndex)
            strClassName = FindReviewClassName(strHeaderColumn)
            ' The opening cell is withheld only when the class is "cor" and the test is not
            ' complete. Every other column always opens a cell.
            If (strClassName.Equals("cor", StringComparison.Ordinal) = True AndAlso TestIsComplete = True) OrElse strClassName.Equals("cor", StringComparison.Ordinal) = False Then
                ''Only insert the correct column if it's a completion review
                stbRowHeader.Append("<td class=""")
                stbRowHeader.Append(strClassName)
                stbRowHeader.Append(""">")
            End If
            ' The lowercased column name picks which configured header text fills the cell.
            Select Case strHeaderColumn.ToLowerInvariant
                Case REVIEW_COLUMN_INCOMPLETE
                    ' A configured header is written into the cell. With text to speech on, it is
                    ' also raised with a "~" prefix and the current item sequence. An empty header
                    ' gets "&nbsp;" so the cell is not blank, and nothing is spoken. Every case
                    ' below follows the same pattern.
                    If Not String.IsNullOrEmpty(mreviewConfiguration.IncompleteHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.IncompleteHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            ' The spoken text is the same header with a "~" prefix, raised with
                            ' False, 0, the empty stbText and the current item sequence.
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_MARK
                    If Not String.IsNullOrEmpty(mreviewConfiguration.MarkHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.MarkHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_MARKUNMARK
                    ' Mark/unmark columns reuse MarkHeader, so they show and speak the same text
                    ' as the mark column.
                    If Not String.IsNullOrEmpty(mreviewConfiguration.MarkHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.MarkHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_COMPLETEGRAPHIC
                    If Not String.IsNullOrEmpty(mreviewConfiguration.CompleteGraphicHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.CompleteGraphicHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_INCOMPLETEGRAPHIC
                    If Not String.IsNullOrEmpty(mreviewConfiguration.IncompleteGraphicHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.IncompleteGraphicHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_MARKCOMMENTGRAPHIC
                    If Not String.IsNullOrEmpty(mreviewConfiguration.MarkCommentHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.MarkCommentHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkCommentHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                ' The combo column takes its header from IncompleteMarkHeader, and the super-combo
                ' column below takes its header from CompletionMarkHeader.
                Case REVIEW_COLUMN_COMBO
                    If Not String.IsNullOrEmpty(mreviewConfiguration.IncompleteMarkHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.IncompleteMarkHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteMarkHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_SUPERCOMBO
                    If Not String.IsNullOrEmpty(mreviewConfiguration.CompletionMarkHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.CompletionMarkHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompletionMarkHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_SEQ
                    If Not String.IsNullOrEmpty(mreviewConfiguration.SeqHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.SeqHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.SeqHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_NAME
                    If Not String.IsNullOrEmpty(mreviewConfiguration.NameHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.NameHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.NameHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                ' Content is written only when TestIsComplete. This matches the earlier check that
                ' withholds the opening cell for class "cor" while the test is incomplete, so the
                ' cell stays paired when this column maps to that class.
                Case REVIEW_COLUMN_CORRECT
                    ''Only insert the correct column if it's a completion review
                    If TestIsComplete = True Then
                        If Not String.IsNullOrEmpty(mreviewConfiguration.CorrectHeader) Then
                            stbRowHeader.Append(mreviewConfiguration.CorrectHeader)
                            stbRowHeader.Append("</td>")
                            If EnableTextToSpeech Then
                                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CorrectHeader, False, 0, stbText, mlngItemSequence)
                            End If
                        Else
                            stbRowHeader.Append("&nbsp;</td>")
                        End If
                    End If

                Case REVIEW_COLUMN_DIAGNOSTIC
                    If Not String.IsNullOrEmpty(mreviewConfiguration.DiagnosticHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.DiagnosticHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.DiagnosticHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_SCORE
                    If Not String.IsNullOrEmpty(mreviewConfiguration.ScoreHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.ScoreHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.ScoreHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_ANSWERNUMBER
                    If Not String.IsNullOrEmpty(mreviewConfiguration.AnswerNumberHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.AnswerNumberHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.AnswerNumberHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_ANSWER
                    If Not String.IsNullOrEmpty(mreviewConfiguration.AnswerHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.AnswerHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.AnswerHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_STATUS
                    If Not String.IsNullOrEmpty(mreviewConfiguration.StatusHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.StatusHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.StatusHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_DESCRIPTION
                    If Not String.IsNullOrEmpty(mreviewConfiguration.DescriptionHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.DescriptionHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.DescriptionHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If
                ' Review description has a separate header field from the plain description column
                ' above.
                Case REVIEW_COLUMN_REVIEWDESCRIPTION
                    If Not String.IsNullOrEmpty(mreviewConfiguration.ReviewDescriptionHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.ReviewDescriptionHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.ReviewDescriptionHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_ANSWERINCOMP
                    If Not String.IsNullOrEmpty(mreviewConfiguration.AnswerIncompleteHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.AnswerIncompleteHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.AnswerIncompleteHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_ANSWERNUMBERINCOMP
                    If Not String.IsNullOrEmpty(mreviewConfiguration.AnswerNumberIncompleteHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.AnswerNumberIncompleteHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.AnswerNumberIncompleteHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_STATUSCOMBO
                    If Not String.IsNullOrEmpty(mreviewConfiguration.StatusComboHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.StatusComboHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.StatusComboHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_MARKTEXT
                    If Not String.IsNullOrEmpty(mreviewConfiguration.MarkTextHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.MarkTextHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkTextHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_INCOMPLETETEXT
                    If Not String.IsNullOrEmpty(mreviewConfiguration.IncompleteTextHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.IncompleteTextHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteTextHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

                Case REVIEW_COLUMN_COMPLETETEXT
                    If Not String.IsNullOrEmpty(mreviewConfiguration.CompleteTextHeader) Then
                        stbRowHeader.Append(mreviewConfiguration.CompleteTextHeader)
                        stbRowHeader.Append("</td>")
                        If EnableTextToSpeech Then
                            RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteTextHeader, False, 0, stbText, mlngItemSequence)
                        End If
                    Else
                        stbRowHeader.Append("&nbsp;</td>")
                    End If

            End Select

        Next

        ' The row is closed once after all columns, and a line break follows so that each row
        ' starts on its own line.
        stbRowHeader.Append("</tr>")
        stbRowHeader.Append(Utility.NewLine)

        Return stbRowHeader.ToString

    End Function

End Class
