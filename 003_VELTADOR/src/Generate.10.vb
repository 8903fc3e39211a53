' Builds the HTML for one row of a review table, where each row stands for one item identified by
' a sequence number and a key. The row's CSS classes come from the complete, marked and comment
' flags. Its cells come from the comma-separated column list in mreviewConfiguration, taken in
' order, and a cell that has content can also raise AddTextToSpeechString. Hidden inputs carry the
' mark state and the mapping from sequence to key. For the current item, the function also appends
' a jump script to the shared mstrPageLoadScript. Callers join the returned strings into a table,
' and that script builder has to be written out after all rows are built.
Option Strict Off

Imports System.Web
Imports System.Text
Imports System.Linq
Imports BRIDATOR.Utilities

Partial Public Class Generate

  ''' <summary>
  ''' Returns the markup for a single tr element and has no effect on state beyond the page-load
  ''' script and the speech events. Seq is shown to the user and names the trailing hidden input,
  ''' and Key identifies the item in every key attribute. Correct is compared as the text "True" or
  ''' "False". Most of the optional text parameters are used only when their column appears in the
  ''' configured list.
  ''' </summary>
  Public Function ReviewRow(Seq As Integer,
                                 Key As Long,
                                 Name As String,
                                 Complete As Boolean,
                                 Mark As Boolean,
                                 Correct As String,
                                 Diagnostic As String,
                                 Score As String,
                                 Answer As String,
                                 MarkComment As Boolean,
                                 Optional TestIsComplete As Boolean = False,
                                 Optional Description As String = "",
                                 Optional Status As String = "",
                                 Optional RowClass As String = "",
                                 Optional StatusComboText As String = "",
                                 Optional MarkText As String = "",
                                 Optional NotMarkText As String = "",
                                 Optional IncompleteText As String = "",
                                 Optional NotIncompleteText As String = "",
                                 Optional CompleteText As String = "",
                                 Optional NotCompleteText As String = "",
                                 Optional AnswerNumber As String = "",
                                 Optional SeqPrefix As String = "",
                                 Optional CurrentItemRowClass As String = "",
                                 Optional ReviewDescription As String = "",
                                 Optional PreventSelection As Boolean = False) As String

    ' The same empty string is passed to every AddTextToSpeechString event raised below.
    Dim sNoText As String = String.Empty
    Dim sbTable As New StringBuilder

    ' The class list is RowClass, then CurrentItemRowClass if one is given, then fixed state
    ' classes. For example, RowClass "odd" on a complete, unmarked row without a comment gives
    ' class="odd RVReviewRow RVComplete RVUnmark RVUnmarkComment".
    sbTable.Append("<tr tabindex=""0"" role=""row"" class=""")
    sbTable.Append(RowClass)
    If Not String.IsNullOrEmpty(CurrentItemRowClass) Then
      sbTable.Append(" ")
      sbTable.Append(CurrentItemRowClass)
    End If
    sbTable.Append(" RVReviewRow")
    If Complete Then
      sbTable.Append(" RVComplete")
    Else
      sbTable.Append(" RVIncomplete")
    End If
    If Mark Then
      sbTable.Append(" RVMark")
    Else
      sbTable.Append(" RVUnmark")
    End If
    If MarkComment Then
      sbTable.Append(" RVMarkComment")
    Else
      sbTable.Append(" RVUnmarkComment")
    End If
    ' Key is written as an attribute on the row, so client script can find the item from the row
    ' element. Seq is not written here.
    sbTable.Append(""" key=""")
    sbTable.Append(Key)
    sbTable.Append("""")
    ' noselect is written as a bare attribute with no value. The same attribute is added to the
    ' seq and statuscombo cells below.
    If PreventSelection = True Then
      sbTable.Append(" noselect")
    End If
    sbTable.Append(">")

    ' This input is emitted only when marking is allowed. It is named "C" plus the key and holds 1
    ' or 0, so a posted form reports each item's mark state. For example, a marked row with key
    ' 1045 posts C1045=1.
    If mblnAllowMark Then
      sbTable.Append("<input type=""hidden"" name=""C")
      sbTable.Append(Key)
      sbTable.Append(""" value=""")
      If Mark Then
        sbTable.Append("1")
      Else
        sbTable.Append("0")
      End If
      sbTable.Append(""">")
    End If

    ' Both the anchor and the load script are added once per row that has CurrentItemRowClass. Two
    ' such rows would give duplicate anchor names and a doubled script line. The jump is skipped
    ' when veltador.VELTADORGetBrowser() returns 3.
    If Not String.IsNullOrEmpty(CurrentItemRowClass) Then
      sbTable.Append("<a name=""VELTADORCurrentReviewItem""></a>")
      mstrPageLoadScript.Append("if( veltador.VELTADORGetBrowser() != 3 ) location.href = '#VELTADORCurrentReviewItem';")
      mstrPageLoadScript.Append(Utility.NewLine)
    End If

    ' The newline goes after the opening tag and any anchor, before the first cell.
    sbTable.Append(Utility.NewLine)

    ' The column order in the configuration decides the cell order. Tokens are lowercased but not
    ' trimmed. A token that matches no case adds no cell, so rows built from the same
    ' configuration always have the same cell layout.
    Dim columns = mreviewConfiguration.Columns.Split(",".ToCharArray)

    For iLoop = 0 To columns.GetUpperBound(0)
      Select Case columns(iLoop).ToLowerInvariant

        ' When TestIsComplete is False, this column adds no td at all. Rows then have one cell
        ' fewer than when it is True.
        Case REVIEW_COLUMN_CORRECT
          If TestIsComplete Then
            ' Correct is matched as text, so any value other than "True" or "False", including an
            ' empty one, gives a blank cell and raises no speech event.
            Select Case Correct
              Case "True"
                sbTable.Append("<td class=""cor"">")
                sbTable.Append(mreviewConfiguration.CorrectGraphic)
                sbTable.Append(" </td>")
                ' Each speech string starts with "~" and carries mlngItemSequence. Events are
                ' raised in column order, so listeners receive the row's cells in the order they
                ' are displayed.
                If EnableTextToSpeech Then
                  RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CorrectGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
                End If
              Case "False"
                sbTable.Append("<td class=""cor"">")
                sbTable.Append(mreviewConfiguration.IncorrectGraphic)
                sbTable.Append("</td>")
                If EnableTextToSpeech Then
                  RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncorrectGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
                End If
              Case Else
                sbTable.Append("<td class=""cor"">&nbsp;</td>")
            End Select
          End If

        ' The seq cell always shows SeqPrefix followed by Seq. For example, prefix "Q" with Seq 12
        ' shows and speaks "Q12".
        Case REVIEW_COLUMN_SEQ
          sbTable.Append("<td class=""seq""")
          If PreventSelection = True Then
            sbTable.Append(" noselect")
          End If
          ' This is a bit test on mlngPresentationOptions. Options of 36864 (32768 + 4096) set
          ' this bit and also the key bit tested in the statuscombo column.
          If (Me.mlngPresentationOptions And 32768L) = 32768L Then
            sbTable.Append(" tabindex=""0""")
          End If
          sbTable.Append(">")
          sbTable.Append(SeqPrefix)
          sbTable.Append(Seq)
          sbTable.Append("</td>")
          If EnableTextToSpeech Then
            RaiseEvent AddTextToSpeechString("~" & SeqPrefix & Seq, False, 0, sNoText, Me.mlngItemSequence)
          End If

        ' Description is appended as given, without HTML encoding. An empty or Nothing description
        ' gives a non-breaking space and no speech event.
        Case REVIEW_COLUMN_DESCRIPTION
          If Not String.IsNullOrEmpty(Description) Then
            sbTable.Append("<td class=""desc"">")
            sbTable.Append(Description)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & Description, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""desc"">&nbsp;</td>")
          End If

        Case REVIEW_COLUMN_REVIEWDESCRIPTION
          If Not String.IsNullOrEmpty(ReviewDescription) Then
            sbTable.Append("<td class=""revdesc"">")

            ' The text is cut by characters before encoding. With a limit of 20 and a 35-character
            ' description, the first 20 characters are shown, and entities added by encoding do
            ' not count toward the limit.
            If ReviewDescription.Length > mreviewConfiguration.ReviewDescriptionLength Then
              sbTable.Append(HttpUtility.HtmlEncode(ReviewDescription.Substring(0, mreviewConfiguration.ReviewDescriptionLength)))
            Else
              sbTable.Append(HttpUtility.HtmlEncode(ReviewDescription))
            End If

            ' Speech receives the full ReviewDescription, not the cut text, so a listener hears
            ' more than is displayed.
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & ReviewDescription, False, 0, sNoText, Me.mlngItemSequence)
            End If

            sbTable.Append("</td>")
          Else
            sbTable.Append("<td class=""revdesc"">&nbsp;</td>")
          End If

        ' There are four cases. Marked and complete shows MarkedGraphic, and marked but incomplete
        ' shows MarkedIncompleteGraphic. Unmarked and incomplete shows IncompleteGraphic, and
        ' unmarked and complete leaves the cell blank.
        Case REVIEW_COLUMN_COMBO
          If Mark Then
            If Complete Then
              sbTable.Append("<td class=""inmark"">")
              sbTable.Append(mreviewConfiguration.MarkedGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""inmark"">")
              sbTable.Append(mreviewConfiguration.MarkedIncompleteGraphic)
              sbTable.Append(" </td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedIncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            End If
          Else
            If Complete Then
              sbTable.Append("<td class=""inmark"">&nbsp;</td>")
            Else
              sbTable.Append("<td class=""inmark"">")
              sbTable.Append(mreviewConfiguration.IncompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            End If
          End If

        ' Like the combo column, except that an unmarked complete row shows CompleteGraphic. In
        ' any case, an empty configured graphic falls back to a blank cell with no speech event.
        Case REVIEW_COLUMN_SUPERCOMBO
          If Mark Then
            If Complete AndAlso mreviewConfiguration.MarkedGraphic.Length > 0 Then
              sbTable.Append("<td class=""cmpmark"">")
              sbTable.Append(mreviewConfiguration.MarkedGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            ElseIf (Not Complete) AndAlso mreviewConfiguration.MarkedIncompleteGraphic.Length > 0 Then
              sbTable.Append("<td class=""cmpmark"">")
              sbTable.Append(mreviewConfiguration.MarkedIncompleteGraphic)
              sbTable.Append(" </td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedIncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""cmpmark"">&nbsp;</td>")
            End If
          Else
            If Complete AndAlso mreviewConfiguration.CompleteGraphic.Length > 0 Then
              sbTable.Append("<td class=""cmpmark"">")
              sbTable.Append(mreviewConfiguration.CompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            ElseIf (Not Complete) AndAlso mreviewConfiguration.IncompleteGraphic.Length > 0 Then
              sbTable.Append("<td class=""cmpmark"">")
              sbTable.Append(mreviewConfiguration.IncompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""cmpmark"">&nbsp;</td>")
            End If
          End If

        ' A complete row shows CompleteGraphic only if it is non-empty. An incomplete row always
        ' appends IncompleteGraphic, even when that graphic is empty.
        Case REVIEW_COLUMN_INCOMPLETE
          If Complete Then
            If mreviewConfiguration.CompleteGraphic.Length > 0 Then
              sbTable.Append("<td class=""inc"">")
              sbTable.Append(mreviewConfiguration.CompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""inc"">&nbsp;</td>")
            End If
          Else
            sbTable.Append("<td class=""inc"">")
            sbTable.Append(mreviewConfiguration.IncompleteGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If

        ' This column shows only the complete state. The incompletegraphic column below is its
        ' mirror.
        Case REVIEW_COLUMN_COMPLETEGRAPHIC
          If Complete Then
            sbTable.Append("<td class=""cmpgraph"">")
            sbTable.Append(mreviewConfiguration.CompleteGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""cmpgraph"">&nbsp;</td>")
          End If

        Case REVIEW_COLUMN_INCOMPLETEGRAPHIC
          If Complete Then
            sbTable.Append("<td class=""incgraph"">&nbsp;</td>")
          Else
            sbTable.Append("<td class=""incgraph"">")
            sbTable.Append(mreviewConfiguration.IncompleteGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If

        ' Driven only by MarkComment, which is the same flag that chose the row's RVMarkComment or
        ' RVUnmarkComment class.
        Case REVIEW_COLUMN_MARKCOMMENTGRAPHIC
          If MarkComment Then
            sbTable.Append("<td class=""markcomment"">")
            sbTable.Append(mreviewConfiguration.MarkedCommentGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedCommentGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""markcomment"">&nbsp;</td>")
          End If

        ' Driven only by Mark. The unmarked state shows nothing, unlike markunmark, which always
        ' holds both graphics.
        Case REVIEW_COLUMN_MARK
          If Mark Then
            sbTable.Append("<td class=""mark"">")
            sbTable.Append(mreviewConfiguration.MarkedGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""mark"">&nbsp;</td>")
          End If

        ' This cell carries the key and a tabindex, so a client-side toggle can act on it. It
        ' raises no speech events.
        Case REVIEW_COLUMN_MARKUNMARK
          sbTable.Append("<td tabindex=""0"" key=""")
          sbTable.Append(Key)
          sbTable.Append(""" class=""unmark"">")

          If Mark Then
            ' Both graphics are always written, and the one that does not match the current state
            ' is hidden with display:none, so the client can swap them without a round trip. The
            ' key, class and style are inserted in front of every "draggable" in the graphic
            ' markup. A graphic without that word gets none of them, and neither graphic is then
            ' hidden.
            sbTable.Append(mreviewConfiguration.MarkedGraphic.Replace("draggable", "key=""" & Key & """ class=""ITSMarkedGraphic"" draggable"))
            sbTable.Append(mreviewConfiguration.UnmarkedGraphic.Replace("draggable", "key=""" & Key & """ class=""ITSUnmarkedGraphic"" style=""display:none;"" draggable"))
          Else
            sbTable.Append(mreviewConfiguration.MarkedGraphic.Replace("draggable", "key=""" & Key & """ class=""ITSMarkedGraphic"" style=""display:none;"" draggable"))
            sbTable.Append(mreviewConfiguration.UnmarkedGraphic.Replace("draggable", "key=""" & Key & """ class=""ITSUnmarkedGraphic"" draggable"))
          End If

          sbTable.Append("</td>")

        ' Status is appended as given, without HTML encoding. Empty gives a blank cell.
        Case REVIEW_COLUMN_STATUS
          If Not String.IsNullOrEmpty(Status) Then
            sbTable.Append("<td class=""status"">")
            sbTable.Append(Status)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & Status, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""status"">&nbsp;</td>")
          End If

        ' Answer is HTML-encoded for display, but the speech event gets the raw text.
        Case REVIEW_COLUMN_ANSWER
          If Not String.IsNullOrEmpty(Answer) Then
            sbTable.Append("<td class=""ans"">")
            sbTable.Append(HttpUtility.HtmlEncode(Answer))
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & Answer, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""ans"">&nbsp;</td>")
          End If

        ' AnswerNumber is appended without encoding and shares the "ans" cell class with the
        ' answer column.
        Case REVIEW_COLUMN_ANSWERNUMBER
          If Not String.IsNullOrEmpty(AnswerNumber) Then
            sbTable.Append("<td class=""ans"">")
            sbTable.Append(AnswerNumber)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & AnswerNumber, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""ans"">&nbsp;</td>")
          End If

        ' Only a complete row that has an answer counts as answered. A complete row with an empty
        ' answer falls through to the IncompleteGraphic cell.
        Case REVIEW_COLUMN_ANSWERINCOMP

          If Complete AndAlso (Not String.IsNullOrEmpty(Answer)) Then
            ' With Option Strict Off, Length converts to Boolean, so any non-zero length is True.
            ' A configured CompleteGraphic replaces the answer text, and the encoded answer
            ' appears only when that graphic is empty.
            If Me.mreviewConfiguration.CompleteGraphic.Length Then
              sbTable.Append("<td class=""inc"">")
              sbTable.Append(mreviewConfiguration.CompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""ans"">")
              sbTable.Append(HttpUtility.HtmlEncode(Answer))
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & Answer, False, 0, sNoText, Me.mlngItemSequence)
              End If
            End If
          Else
            sbTable.Append("<td class=""ans"">")
            sbTable.Append(mreviewConfiguration.IncompleteGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If

        ' This follows the same rules as the answerincomp column, but uses AnswerNumber unencoded
        ' instead of the encoded Answer.
        Case REVIEW_COLUMN_ANSWERNUMBERINCOMP
          If Complete AndAlso (Not String.IsNullOrEmpty(AnswerNumber)) Then
            If Me.mreviewConfiguration.CompleteGraphic.Length Then
              sbTable.Append("<td class=""inc"">")
              sbTable.Append(mreviewConfiguration.CompleteGraphic)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
              End If
            Else
              sbTable.Append("<td class=""ans"">")
              sbTable.Append(AnswerNumber)
              sbTable.Append("</td>")
              If EnableTextToSpeech Then
                RaiseEvent AddTextToSpeechString("~" & AnswerNumber, False, 0, sNoText, Me.mlngItemSequence)
              End If
            End If
          Else
            sbTable.Append("<td class=""ans"">")
            sbTable.Append(mreviewConfiguration.IncompleteGraphic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If

        ' One cell combines state and optional text.
        Case REVIEW_COLUMN_STATUSCOMBO
          sbTable.Append("<td class=""statuscombo""")
          ' The key attribute is added only when bit 4096 of mlngPresentationOptions is set.
          If (Me.mlngPresentationOptions And 4096L) = 4096L Then
            sbTable.Append(" key=""")
            sbTable.Append(Key)
            sbTable.Append("""")
          End If
          If PreventSelection = True Then
            sbTable.Append(" noselect")
          End If
          sbTable.Append(">")
          ' Mark takes precedence over completion. A marked row shows MarkedGraphic even when it
          ' is incomplete, and only unmarked rows choose between the complete and incomplete
          ' graphics.
          If Mark Then
            sbTable.Append(mreviewConfiguration.MarkedGraphic)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.MarkedGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          ElseIf Complete Then
            sbTable.Append(mreviewConfiguration.CompleteGraphic)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.CompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append(mreviewConfiguration.IncompleteGraphic)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & mreviewConfiguration.IncompleteGraphicTTS, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If
          ' Every "%seq%" in StatusComboText is replaced by Seq. For example, "Item %seq%" with
          ' Seq 7 shows and speaks "Item 7". Empty text gives a non-breaking space after the
          ' graphic.
          If Not String.IsNullOrEmpty(StatusComboText) Then
            sbTable.Append(StatusComboText.Replace("%seq%", Seq.ToString))
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & StatusComboText.Replace("%seq%", Seq.ToString), False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("&nbsp;")
          End If
          sbTable.Append("</td>")

        ' Unlike the cells above, this one always raises a speech event, even when the chosen text
        ' is empty.
        Case REVIEW_COLUMN_MARKTEXT
          sbTable.Append("<td class=""marktext"">")
          If Mark Then
            sbTable.Append(MarkText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & MarkText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append(NotMarkText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & NotMarkText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If
          sbTable.Append("</td>")

        ' Shows IncompleteText for incomplete rows and NotIncompleteText otherwise, always raising
        ' a speech event with the chosen text.
        Case REVIEW_COLUMN_INCOMPLETETEXT
          sbTable.Append("<td class=""incompletetext"">")
          If Not Complete Then
            sbTable.Append(IncompleteText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & IncompleteText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append(NotIncompleteText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & NotIncompleteText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If
          sbTable.Append("</td>")

        ' This is the inverse of the incompletetext column, choosing CompleteText for complete
        ' rows and NotCompleteText otherwise.
        Case REVIEW_COLUMN_COMPLETETEXT
          sbTable.Append("<td class=""completetext"">")
          If Complete Then
            sbTable.Append(CompleteText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & CompleteText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append(NotCompleteText)
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & NotCompleteText, False, 0, sNoText, Me.mlngItemSequence)
            End If
          End If
          sbTable.Append("</td>")

        ' Diagnostic is appended without encoding. Empty gives a blank cell with no speech event.
        Case REVIEW_COLUMN_DIAGNOSTIC
          If Not String.IsNullOrEmpty(Diagnostic) Then
            sbTable.Append("<td class=""diag"">")
            sbTable.Append(Diagnostic)
            sbTable.Append("</td>")
            If EnableTextToSpeech Then
              RaiseEvent AddTextToSpeechString("~" & Diagnostic, False, 0, sNoText, Me.mlngItemSequence)
            End If
          Else
            sbTable.Append("<td class=""diag"">&nbsp;</td>")
          End If

      End Select
    Next

    ' This hidden input sits inside the tr after the last cell. It maps the displayed sequence to
    ' the item key, so Seq 3 with Key 1045 posts i3=1045. Each Seq needs to be unique on the page
    ' for the mapping to stay distinct.
    sbTable.Append("<input name=""i")
    sbTable.Append(Seq)
    sbTable.Append(""" type=""hidden"" value=""")
    sbTable.Append(Key)
    sbTable.Append("""></tr>")

    ' The returned row has no trailing newline, so the caller decides how rows are separated.
    Return sbTable.ToString()
  End Function

End Class
