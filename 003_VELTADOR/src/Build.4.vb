' Builds the HTML for an exam review page and a tutorial frameset, and an XML summary of item
' content, as part of the Build class. BuildReview reads many localized add-in properties into a
' review configuration and hands it to a new Generate instance. It then replaces each REVIEWTABLE
' tag in the review template with a generated table and passes the template to ProcessPage.
' BuildFrame parses a frameset, caches the parsed result in the ASP.NET cache when one is
' available, and runs per-request URL parsing on every call. ProcessXMLPage wraps each item's
' scripts and matrix content in Item elements, using ExtractSection and ProcessMatrixQuestionXML
' to turn a matrix table into question and choice elements.
Imports System.Text
Imports System.Web
Imports System.Xml
Imports VELTADOR.Storage

Partial Public Class Build

	'''<summary>
	'''Main function for reviewing the work done in the examination.  Builds the
	'''review page from the configured review template and review settings.
	'''</summary>
	Public Function BuildReview() As String

		' Every add-in key read below is the mode prefix plus a fixed name, so in comment review
		' mode "Comment-Review-Columns" is read instead of "Review-Columns". The method gathers
		' all settings first, then rewrites the template text, then processes the page and
		' post-processes it for zoom, secured links and the onload placeholder.
		Dim strHTML As String = Nothing
		Dim strDocumentContent As String = Nothing
		Dim strItem As String = Nothing
		Dim domTemplate As XmlDocument = Nothing
		Dim reviewSettings As New Generate.ReviewConfiguration()
		Dim lngRuleStart As Integer = 0
		Dim lngPos As Integer = 0
		Dim lngStartCopy As Integer = 0
		Dim strReviewTableTag As String = Nothing

		Dim strReviewMode As String = String.Empty

		' The prefix stays empty for a normal review and becomes "Comment-" only in comment review
		' mode.
		If Me.IsCommentReviewMode Then
			strReviewMode = "Comment-"
		End If

		With mobjStorage

			' The property reads that follow are taken from the add-in named by the current page's
			' UI name, in the current language.
			.LoadAddin(Me.mobjNavigator.CurrentPage.UIName, mstrLanguage)

			'Get the URID for the review template
			strItem = .GetAddinProperty(strReviewMode & "Review-Item", mstrLanguage)

			'make sure we have a valid item if we are trying to display Comment-Review
			If String.IsNullOrEmpty(strItem) AndAlso String.IsNullOrEmpty(strReviewMode) = False Then
				' This resets the prefix, not only the item key, so every later key is also read
				' in its plain review form. A comment-review add-in without its own item therefore
				' falls back to the normal review settings as a whole.
				strReviewMode = ""
				strItem = .GetAddinProperty("Review-Item", mstrLanguage)
			End If

			' Columns is a comma-separated list. The two blocks below may remove entries from it,
			' depending on page permissions.
			reviewSettings.Columns = .GetAddinProperty(strReviewMode & "Review-Columns", mstrLanguage)
			reviewSettings.ReviewFilter = .GetAddinProperty(strReviewMode & "Review-Filter", mstrLanguage)

			If Me.mobjNavigator.CurrentPage.AllowMarking = False Then
				' Removes the mark column from the comma-separated column list when the page does
				' not allow marking. Index 0 picks the "mark," form; any other index picks
				' ",mark".
				Dim tmpIndex As Integer = reviewSettings.Columns.IndexOf("mark", StringComparison.Ordinal)

				' Example: "mark,seq,name" finds "mark" at index 0, so "mark," is removed, leaving
				' "seq,name". For "seq,mark,name" the index is 4, so ",mark" is removed, giving
				' the same result. When "mark" is absent the index is -1 and the ",mark" replace
				' changes nothing.
				If tmpIndex = 0 Then
					reviewSettings.Columns = reviewSettings.Columns.Replace("mark,", "")
				Else
					reviewSettings.Columns = reviewSettings.Columns.Replace(",mark", "")
				End If
			End If

			If Me.mobjNavigator.CurrentPage.AllowDiagnostics = False Then
				' This follows the same index rule as the mark column, applied to the diagnostic
				' column when the page does not allow diagnostics.
				Dim tmpIndex As Integer = reviewSettings.Columns.IndexOf("diagnostic", StringComparison.Ordinal)

				If tmpIndex = 0 Then
					reviewSettings.Columns = reviewSettings.Columns.Replace("diagnostic,", "")
				Else
					reviewSettings.Columns = reviewSettings.Columns.Replace(",diagnostic", "")
				End If
			End If

			reviewSettings.NameHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Name", mstrLanguage)
			reviewSettings.ScoreHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Score", mstrLanguage)
			reviewSettings.SeqHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Seq", mstrLanguage)
			reviewSettings.AnswerHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Answer", mstrLanguage)
			reviewSettings.AnswerNumberHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-AnswerNumber", mstrLanguage)
			reviewSettings.CorrectHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Correct", mstrLanguage)
			reviewSettings.IncompleteHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Incomplete", mstrLanguage)
			reviewSettings.DiagnosticHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Diagnostic", mstrLanguage)
			reviewSettings.DescriptionHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Description", mstrLanguage)
			reviewSettings.ReviewDescriptionHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-ReviewDescription", mstrLanguage)
			reviewSettings.AnswerIncompleteHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-AnswerIncomplete", mstrLanguage)
			reviewSettings.AnswerNumberIncompleteHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-AnswerNumberIncomplete", mstrLanguage)
			reviewSettings.StatusHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Status", mstrLanguage)
			reviewSettings.StatusComboHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-StatusCombo", mstrLanguage)
			reviewSettings.MarkTextHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-MarkText", mstrLanguage)
			reviewSettings.MarkCommentHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-MarkComment", mstrLanguage)
			reviewSettings.IncompleteTextHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-IncompleteText", mstrLanguage)
			reviewSettings.CompleteTextHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-CompleteText", mstrLanguage)
			reviewSettings.StatusHTML = .GetAddinProperty(strReviewMode & "ReviewStatusHTML", mstrLanguage)
			reviewSettings.CompleteGraphicHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-CompleteGraphic", mstrLanguage)
			reviewSettings.IncompleteGraphicHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-IncompleteGraphic", mstrLanguage)

			'Review Description length
			Dim strReviewDescriptionLength = .GetAddinProperty(strReviewMode & "Review-ReviewDescriptionLength", mstrLanguage)

			' Any value that IsStringNumeric rejects, including a missing property, gives a
			' description length of 30.
			If IsStringNumeric(strReviewDescriptionLength, Nothing) Then
				reviewSettings.ReviewDescriptionLength = Convert.ToInt32(strReviewDescriptionLength)
			Else
				reviewSettings.ReviewDescriptionLength = 30
			End If
			'Set boolean for script to apply
			If String.Compare(.GetAddinProperty(strReviewMode & "ReviewUseCustomScript", mstrLanguage), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
				' Only a case-insensitive "true" turns custom script on. A missing or any other
				' value leaves it off.
				reviewSettings.UseCustomScript = True
			Else
				reviewSettings.UseCustomScript = False
			End If

			' The exit messages go to instance fields rather than into reviewSettings, so they
			' outlive this call.
			mstrCompleteExitMessage = .GetAddinProperty(strReviewMode & "ReviewCompleteMessage", mstrLanguage)
			mstrIncompleteExitMessage = .GetAddinProperty(strReviewMode & "ReviewIncompleteMessage", mstrLanguage)

			' Correct graphic
			reviewSettings.CorrectGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Correct", mstrLanguage) & "' title='" &
				DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-CorrectAlt", mstrLanguage), "Correct") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
			' Each graphic setting is an img tag. Its src is the configured path and its title is
			' the Alt property or a fixed English default when that is empty. The drag and select
			' attributes keep the image from being dragged or selected. The matching TTS text is
			' stored beside it as a plain string.
			reviewSettings.CompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Correct-TTS", mstrLanguage)

			' Incorrect graphic
			reviewSettings.IncorrectGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Incorrect", mstrLanguage) & "' title='" &
				DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-IncorrectAlt", mstrLanguage), "Incorrect") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
			reviewSettings.IncorrectGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Incorrect-TTS", mstrLanguage)

			' Incomplete graphic
			reviewSettings.IncompleteGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Incomplete", mstrLanguage) & "' title='" &
				DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteAlt", mstrLanguage), "Incomplete") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
			reviewSettings.IncompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Incomplete-TTS", mstrLanguage)

			' Marked comment graphic
			reviewSettings.MarkedCommentGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-MarkComment", mstrLanguage) & "' title='" &
				DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-MarkCommentAlt", mstrLanguage), "Marked for Comment") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
			reviewSettings.MarkedCommentGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-MarkComment-TTS", mstrLanguage)

			' Complete graphic (rarely used)
			reviewSettings.CompleteGraphic = .GetAddinProperty(strReviewMode & "ReviewGraphic-Complete", mstrLanguage)

			' The complete graphic is wrapped in an img tag only when a source is configured.
			' Otherwise the graphic and its TTS are both set to empty strings, so no img with an
			' empty src is produced.
			If String.IsNullOrEmpty(reviewSettings.CompleteGraphic) = False Then
				reviewSettings.CompleteGraphic = "<img src='" & reviewSettings.CompleteGraphic & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-CompleteAlt", mstrLanguage), "Complete") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
				reviewSettings.CompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Complete-TTS", mstrLanguage)
			Else
				reviewSettings.CompleteGraphic = ""
				reviewSettings.CompleteGraphicTTS = ""
			End If

			' Input/Text Type question headers
			reviewSettings.InputTextAnswer = .GetAddinProperty(strReviewMode & "Review-InputTextAnswer", mstrLanguage)

			' Each answer-type label from here on falls back to a fixed English word when its
			' property is missing or empty.
			If String.IsNullOrEmpty(reviewSettings.InputTextAnswer) Then reviewSettings.InputTextAnswer = "Text"

			' Matching Type question headers
			reviewSettings.MatchingAnswer = .GetAddinProperty(strReviewMode & "Review-MatchingAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.MatchingAnswer) Then reviewSettings.MatchingAnswer = "Matching"

			' Essay Type question headers
			reviewSettings.EssayAnswer = .GetAddinProperty(strReviewMode & "Review-EssayAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.EssayAnswer) Then reviewSettings.EssayAnswer = "Essay"

			' Simulation Type question headers
			reviewSettings.SimulationAnswer = .GetAddinProperty(strReviewMode & "Review-SimulationAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.SimulationAnswer) Then reviewSettings.SimulationAnswer = "Answered"

			reviewSettings.MatrixAnswer = .GetAddinProperty(strReviewMode & "Review-MatrixAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.MatrixAnswer) Then reviewSettings.MatrixAnswer = "Matrix"

			reviewSettings.LiveApplicationAnswer = .GetAddinProperty(strReviewMode & "Review-LiveApplicationAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.LiveApplicationAnswer) Then reviewSettings.LiveApplicationAnswer = "Application"

			' Lab Type question headers
			reviewSettings.LabAnswer = .GetAddinProperty(strReviewMode & "Review-LabAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.LabAnswer) Then reviewSettings.LabAnswer = "Lab"

			' Custom Item Type question headers
			reviewSettings.CustomItemAnswer = .GetAddinProperty(strReviewMode & "Review-CustomItemAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.CustomItemAnswer) Then reviewSettings.CustomItemAnswer = "Custom"

			' external simulation Type question headers
			reviewSettings.ExternalAnswer = .GetAddinProperty(strReviewMode & "Review-ExternalAnswer", mstrLanguage)

			If String.IsNullOrEmpty(reviewSettings.ExternalAnswer) Then reviewSettings.ExternalAnswer = "External Simulation"

			' The mark type picks which key family supplies the mark headers and graphics. Guess
			' types read the Guess/Unguess keys, and every other type reads the Mark/Unmark keys.
			Select Case Me.mobjNavigator.CurrentPage.MarkType
				Case Page.EnumMarkType.mtGuess, Page.EnumMarkType.mtGuessPage
					reviewSettings.MarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Guess", mstrLanguage)
					reviewSettings.IncompleteMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-IncompleteGuess", mstrLanguage)
					reviewSettings.CompletionMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-CompletionGuess", mstrLanguage)

					' Marked guess graphic
					reviewSettings.MarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Guess") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-GuessAlt", mstrLanguage), "Guessed") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Guess-TTS", mstrLanguage)

					' Unmarked guess graphic
					reviewSettings.UnmarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Unguess") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-UnguessAlt", mstrLanguage), "Not Guessed") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.UnmarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Unguess-TTS", mstrLanguage)

					reviewSettings.MarkedIncompleteGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteGuess") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteGuessAlt", mstrLanguage), "Guessed Incomplete") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedIncompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteGuess-TTS", mstrLanguage)

				Case Page.EnumMarkType.mtMark, Page.EnumMarkType.mtMarkPage
					reviewSettings.MarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Mark", mstrLanguage)
					reviewSettings.IncompleteMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-IncompleteMark", mstrLanguage)
					reviewSettings.CompletionMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-CompletionMark", mstrLanguage)

					' Marked graphic
					reviewSettings.MarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Mark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-MarkAlt", mstrLanguage), "Marked") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Mark-TTS", mstrLanguage)

					' Unmarked graphic
					reviewSettings.UnmarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Unmark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-UnmarkAlt", mstrLanguage), "Not Marked") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.UnmarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Unmark-TTS", mstrLanguage)

					reviewSettings.MarkedIncompleteGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMarkAlt", mstrLanguage), "Marked Incomplete") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedIncompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMark-TTS", mstrLanguage)
				' Any mark type that is neither a guess nor a mark type gets the same Mark/Unmark
				' settings as the mark case.
				Case Else
					reviewSettings.MarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-Mark", mstrLanguage)
					reviewSettings.IncompleteMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-IncompleteMark", mstrLanguage)
					reviewSettings.CompletionMarkHeader = .GetAddinProperty(strReviewMode & "ReviewHeader-CompletionMark", mstrLanguage)

					' Marked graphic
					reviewSettings.MarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Mark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-MarkAlt", mstrLanguage), "Marked") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Mark-TTS", mstrLanguage)

					' Unmarked graphic
					reviewSettings.UnmarkedGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-Unmark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-UnmarkAlt", mstrLanguage), "Not Marked") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.UnmarkedGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-Unmark-TTS", mstrLanguage)

					reviewSettings.MarkedIncompleteGraphic = "<img src='" & .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMark") & "' title='" &
					DefaultIfNullOrEmpty(.GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMarkAlt", mstrLanguage), "Marked Incomplete") & "' draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
					reviewSettings.MarkedIncompleteGraphicTTS = .GetAddinProperty(strReviewMode & "ReviewGraphic-IncompleteMark-TTS", mstrLanguage)
			End Select


			' CSS classes for table
			reviewSettings.ReviewTableClass = .GetAddinProperty(strReviewMode & "ReviewClass-Table", mstrLanguage)
			' Row classes are read separately for odd and even rows and for visited and unvisited
			' items.
			reviewSettings.UnvisitedOddRowClass = .GetAddinProperty(strReviewMode & "ReviewClass-UnvisitedOddRow", mstrLanguage)
			reviewSettings.UnvisitedEvenRowClass = .GetAddinProperty(strReviewMode & "ReviewClass-UnvisitedEvenRow", mstrLanguage)
			reviewSettings.VisitedOddRowClass = .GetAddinProperty(strReviewMode & "ReviewClass-VisitedOddRow", mstrLanguage)
			reviewSettings.VisitedEvenRowClass = .GetAddinProperty(strReviewMode & "ReviewClass-VisitedEvenRow", mstrLanguage)

		End With

		' Presentation options come from the navigator, not from the add-in, so they do not depend
		' on the review mode prefix.
		reviewSettings.PresentationOptions = mobjNavigator.PresentationOptions

		' The Finally block clears BuildGenerate even when building fails, so no later call sees a
		' Generate instance that was configured for this review.
		Try
			'No Cache is being used for review, items are quicker to load and separating out based on debug vs runtime would be more trouble
			Me.BuildGenerate = New Generate()
			BuildGenerate.Browser = mudtBrowserType
			BuildGenerate.BrowserVersion = mdecBrowserVersion
			BuildGenerate.TestOptions = Me.TestOptions
			BuildGenerate.ItemPreviewMode = Me.ItemPreviewMode
			BuildGenerate.UIStyle = Me.UIStyle
			BuildGenerate.Scramble = Me.Scrambled
			BuildGenerate.QueryOptions = Me.QueryOptions
			BuildGenerate.TestOverrides = Me.TestOverrides
			BuildGenerate.DeliveryModes = Me.DeliveryModes
			BuildGenerate.ConfiguredTools = Me.ConfiguredTools
			' Generate receives a delegate to this instance's GetVELTADORPrompt, so prompt lookups
			' made during generation call back into this object.
			BuildGenerate.GetVELTADORPrompt = New Generate.VELTADORPromptRetriever(AddressOf Me.GetVELTADORPrompt)
			' The review settings are passed in here, after every property above has been filled.
			' The template is fetched afterwards so anything ConfigureReview sets up is in place
			' before the page is processed.
			BuildGenerate.ConfigureReview(reviewSettings)
			BuildGenerate.EnableCutCopyPaste = Me.EnableCutCopyPaste

			' Set the allow mark on when the item is initialized.  
			BuildGenerate.AllowMark = Me.mobjNavigator.CurrentPage.AllowMarking

			'Get the item in case changes are made to nav buttons or ConfigureReview adds an onload
			domTemplate = CType(mobjStorage.GetItem(strItem, mstrLanguage).Clone(), XmlDocument)

			'remove the GUID if it exists so that it isn't reprocessed
			If domTemplate.DocumentElement.GetAttributeNode("Sprite") IsNot Nothing Then domTemplate.DocumentElement.RemoveAttribute("Sprite")

			' The template's content is handled as text held in the document element's InnerText
			' and is written back at the end. Because the template was cloned, these edits touch
			' the clone and not the XmlDocument that GetItem returned.
			strDocumentContent = domTemplate.DocumentElement.InnerText
			'Parse the VELTADORScriptReviewNavigator/* function calls
			strDocumentContent = ParseStrings(strDocumentContent)

			'Parse any HTML Presentation Options on the item object
			Utility.ParseConditionalHtmlPresentationTags(strDocumentContent, Me.UIStyle, Me.TestOptions, Me.UserAgent, Me.ForPDF, Me.QueryOptions, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools, Me.mobjNavigator)

			' The rebuilt template text collects here: the plain text between REVIEWTABLE tags,
			' with each tag replaced by a generated table.
			Dim strFrameContent As New StringBuilder()
			lngPos = 0
			With strFrameContent
				' Only the opening "<REVIEWTABLE" is searched, case-sensitively. Each tag runs up
				' to the next ">", and lngStartCopy marks where the unconsumed text starts.
				lngPos = strDocumentContent.IndexOf("<REVIEWTABLE", lngPos, StringComparison.Ordinal)

				If lngPos <> -1 Then
					Do While lngPos <> -1
						' ColumnNumber counts the tags in order, so the first tag is built with 1,
						' the second with 2, and so on. BuildReviewTable receives this running
						' value.
						reviewSettings.ColumnNumber += 1

						' The text between the previous tag, or the start of the document, and
						' this tag is copied unchanged.
						If (lngPos - lngStartCopy) > 0 Then strFrameContent.Append(strDocumentContent.Substring(lngStartCopy, lngPos - lngStartCopy))

						' A ">" must follow the tag. The whole tag, including "<" and ">", is kept
						' for the totalcols lookup, and copying resumes right after it.
						lngRuleStart = strDocumentContent.IndexOf(">", lngPos, StringComparison.Ordinal)
						lngStartCopy = lngRuleStart + 1
						strReviewTableTag = strDocumentContent.Substring(lngPos, lngRuleStart - lngPos + 1)

						'look for the number of columns to split the table into
						If reviewSettings.TotalColumns = 0 Then
							' TotalColumns is parsed at most once, from the first tag, because it
							' is non-zero afterwards. The search uses a lower-cased copy of the
							' tag, so "TotalCols=" also matches.
							lngPos = strReviewTableTag.ToLowerInvariant().IndexOf("totalcols=", StringComparison.Ordinal)

							If lngPos >= 0 Then
								lngRuleStart = strReviewTableTag.IndexOf(">", lngPos + 11, StringComparison.Ordinal)
								' Everything from after "totalcols=" up to ">" goes to
								' Convert.ToInt16, so the value must be the last thing in the tag
								' and unquoted. For "<REVIEWTABLE totalcols=2>" the attribute is
								' at 13, the value at 23 and ">" at 24, giving Substring(23, 1) =
								' "2".
								reviewSettings.TotalColumns = Convert.ToInt16(strReviewTableTag.Substring(lngPos + 10, lngRuleStart - (lngPos + 10)))
							End If

							' A tag without totalcols, or with totalcols=0, gives a single column.
							If reviewSettings.TotalColumns = 0 Then reviewSettings.TotalColumns = 1
						End If

						' lngPos has been reused for the attribute search; it is reset from
						' lngStartCopy just below, so the outer scan is not affected.
						strFrameContent.Append(Me.BuildReviewTable(reviewSettings))

						'look for the next table
						lngPos = strDocumentContent.IndexOf("<REVIEWTABLE", lngStartCopy, StringComparison.Ordinal)
					Loop
				Else
					' When the template has no review table, the method records on the instance
					' whether each review filter would have anything to show for the current
					' page's result element.
					Dim objCurrentResult As XmlElement = mobjNavigator.CurrentPage.XMLResultElement

					Dim strQuery As String = Nothing
					' Every query keeps only items with OT='4' and excludes items flagged as
					' tutorial (Tut) or survey (Svy); a missing flag counts as 0. The %parent%
					' token is passed to AnyChildElementMatchesQuery as it stands. This query
					' looks for marked items.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Marked='1') and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))" &
								" and (@OT='4')" &
								"]"
					Me.mblnReviewMarkedAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)

					' This matches unanswered items, meaning items whose Complete is 0 or missing.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and ((@Complete='0') or not(@Complete)) and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))" &
								" and (@OT='4')" &
								"]"
					Me.mblnReviewUnansweredAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)

					' This matches correct items; essay items are excluded from this check and
					' from the incorrect and marked-and-correct checks.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Correct='1') and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))" &
								" and (@OT='4')" &
								"]"
					Me.mblnReviewCorrectAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)

					' An item counts as incorrect here when its RawScore is 0 or missing.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and ((@RawScore='0') or not(@RawScore)) and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))" &
								" and (@OT='4')" &
								"]"
					Me.mblnReviewIncorrectAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)


					' This matches items that are both correct and marked.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Correct='1') and (@Marked='1') and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy)) and ((@Essay='0') or not(@Essay))" &
							" and (@OT='4')" &
							"]"
					Me.mblnReviewMarkedAndCorrectAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)

					' This matches items marked for comment through the Comark attribute.
					strQuery = "Result/Props/Item[(@Parent='%parent%') and (@Comark='1') and ((@Tut='0') or not(@Tut)) and ((@Svy='0') or not(@Svy))" &
								" and (@OT='4')" &
								"]"
					Me.mblnReviewMarkedForCommentAllowed = mobjNavigator.AnyChildElementMatchesQuery(objCurrentResult, strQuery)
				End If

				' Text after the last tag is appended here. When there were no tags, lngStartCopy
				' is still 0, so the whole document text is copied.
				If lngStartCopy < strDocumentContent.Length Then strFrameContent.Append(strDocumentContent.Substring(lngStartCopy))

				' The rebuilt text replaces the clone's content before the clone goes to
				' ProcessPage.
				domTemplate.DocumentElement.InnerText = strFrameContent.ToString()
			End With

			' The caller is recorded as BuildReview before ProcessPage runs.
			Me.mudtPageCaller = EnumPageCaller.EnumBuildReview

			'Get the HTML for the page
			strHTML = Me.ProcessPage(strItem, "", "", domTemplate, False)
		Finally
			'clean up all document instances of BuildGenerate
			Me.BuildGenerate = Nothing
		End Try

		' Zoom is applied to the finished page HTML before header scripts are added.
		If Me.CanApplyZoomFactor() Then strHTML = Me.ApplyZoomFactor(strHTML)

		If Me.mblnHasSecuredLinks Then
			Return ApplyMetaAndStrict(Me.ParseSecuredLinks(Utility.AddAsFirstScriptInHead(strHTML, Me.GetHeaderVariables(False)), mobjNavigator.ResultID).Replace("/*ITDONLOADCODE*/", Me.GetAllowContextMenuScript(Me.AllowRightClickMenu, False)), False)
		Else
			Return ApplyMetaAndStrict(Utility.AddAsFirstScriptInHead(strHTML, Me.GetHeaderVariables(False)).Replace("/*ITDONLOADCODE*/", Me.GetAllowContextMenuScript(Me.AllowRightClickMenu, False)), False)
		End If


	End Function


	''' <summary>
	''' Builds the content for an entire frameset (used by tutorials).
	''' </summary>
	Public Function BuildFrame(URID As String) As String

		' BuildFrame: without a cache, the frameset is parsed fully on every call. With a cache,
		' the parsed frameset is stored, and only ParseFrameURL and the placeholder replacement
		' run on later calls.
		Dim objCache As System.Web.Caching.Cache = Nothing
		Dim strHTML As String = Nothing
		Dim strCacheKey As String = Nothing
		Dim strFrameSet As String = Nothing
		Dim strSourceFileLocation As String = Nothing
		Dim strUIStyle As String = Me.UIStyle

		objCache = VELTADORUtility.GetCache(Me.IgnoreCache)

		If objCache IsNot Nothing Then

			If String.IsNullOrEmpty(mstrLanguage) = False Then
				' The key combines program, form, URID with backslashes turned into slashes, the
				' scramble flag as 0 or 1, language and the conditional-HTML keys. It is
				' upper-cased, so keys that differ only in case share one entry.
				strCacheKey = String.Format("{0}|{1}|{2}|BUILDFRAME|{3}|{4}|{5}",
											Me.ProgramID,
											Me.FormID,
											URID.Replace("\"c, "/"c),
											Convert.ToInt32(Me.Scrambled),
											mstrLanguage,
											Utility.GetConditionalHtmlCacheKeys(Me.TestOptions, strUIStyle, Me.UserAgent, Me.QueryOptions, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools)
											).ToUpperInvariant()
			Else
				' With no language set, the literal "ENU" fills the language slot of the key.
				strCacheKey = String.Format("{0}|{1}|{2}|BUILDFRAME|{3}|ENU|{4}",
											Me.ProgramID,
											Me.FormID,
											URID.Replace("\"c, "/"c),
											Convert.ToInt32(Me.Scrambled),
											Utility.GetConditionalHtmlCacheKeys(Me.TestOptions, strUIStyle, Me.UserAgent, Me.QueryOptions, Me.TestOverrides, Me.DeliveryModes, Me.ConfiguredTools)
											).ToUpperInvariant()
			End If

			'Get the cached version from the ASP .Net Cache
			strFrameSet = CStr(objCache(strCacheKey))

			' The source file location is needed only for the cache dependency, so it is looked up
			' only when a cache exists.
			strSourceFileLocation = mobjStorage.GetResourceLocationFromURID(URID)

		End If


		' A cached entry has already been through ParseFrame and script injection. Only
		' ParseFrameURL runs on it, so the URL parsing is done for each request instead of being
		' stored.
		If strFrameSet IsNot Nothing Then
			'We have cached content, just do parsing
			strFrameSet = Me.ParseFrameURL(strFrameSet)

		ElseIf (objCache IsNot Nothing AndAlso strCacheKey IsNot Nothing) Then
			'We are using the cache and don't have cached content.
			'We need to parse the entire thing the long way and cache
			strFrameSet = Utility.AddAsFirstScriptInHead(Me.ParseFrame(mobjStorage.GetString(URID, mstrLanguage), "", True), Me.JQueryScript() & "<script>var veltadorPageValidation = 'loaded'; var veltadorPageIsFrameset = true;" & Me.GetGenericVELTADORTopScript & "function VELTADORDynamicOnLoad() { /*ITDONLOADCODE*/ }</script>" & Me.GetDisplayScript() & Me.GetKeyBlockScript())

			'Put Cache Entries with a sliding expiration anyway (we don't track content changes in sub level pages)
			objCache.Insert(strCacheKey, strFrameSet,
							New System.Web.Caching.CacheDependency({strSourceFileLocation, VELTADORUtility.GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly())}),
							System.Web.Caching.Cache.NoAbsoluteExpiration,
							TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))

			'Parse the URL because this is the first time we read the cached copy
			strFrameSet = Me.ParseFrameURL(strFrameSet)
		Else
			'We are in debug mode, so simply parse everything the long way without cache
			'Get just the Frame tags and related content
			strFrameSet = Utility.AddAsFirstScriptInHead(Me.ParseFrame(mobjStorage.GetString(URID, mstrLanguage), "", False), Me.JQueryScript() & "<script>var veltadorPageValidation = 'loaded'; var veltadorPageIsFrameset = true;" & Me.GetGenericVELTADORTopScript & "function VELTADORDynamicOnLoad() { /*ITDONLOADCODE*/ }</script>" & Me.GetDisplayScript() & Me.GetKeyBlockScript())

		End If


		Return Me.ApplyMetaAndStrict(strFrameSet.Replace("/*ITDONLOADCODE*/", Me.GetAllowContextMenuScript(Me.AllowRightClickMenu, False)), True)

	End Function

	''' <summary>
	''' With a semicolon-separated URID list, only those items are built, and each is named by the
	''' extension part returned by SplitURID. With an empty list, the current page's items are built
	''' and named by ItemID. Each item becomes an Item element holding a CDATA Name, the scripts
	''' string after ProcessItemXML has run, and any matrix elements.
	''' </summary>
	Private Function ProcessXMLPage(ByVal strURIDList As String) As String

		Dim objItemDOM As XmlDocument
		Dim objItem As Item
		Dim strURID As String = Nothing
		Dim strItemScripts As String = Nothing
		Dim intPtr As Integer
		Dim strIDComponents() As String
		Dim strFileName As String = Nothing
		Dim bytSequence As Short
		Dim strExtension As String = Nothing
		Dim strMatrixXML As String = Nothing
		Dim objResultBuilder As New StringBuilder()
		Dim strFolder As String

		If strURIDList.Length > 0 Then
			'Build specified items
			strIDComponents = strURIDList.Split(";".ToCharArray)

			For intPtr = 0 To strIDComponents.GetUpperBound(0)
				strURID = strIDComponents(intPtr)

				objItemDOM = mobjStorage.GetItem(strURID, mstrLanguage)

				'Process the item content to xml friendly opitons and scripts
				Me.ProcessItemXML(strItemScripts, objItemDOM)

				strFolder = ""
				' strFolder is cleared before each split, and SplitURID fills the file name,
				' sequence, extension and folder parts. Only the extension is used below.
				VELTADOR.Storage.VELTADORUtility.SplitURID(strURID, strFileName, bytSequence, strExtension, strFolder)
				objResultBuilder.Append("<Item>")
				objResultBuilder.Append("<Name><![CDATA[")
				objResultBuilder.Append(strExtension)
				objResultBuilder.Append("]]></Name>")
				objResultBuilder.Append(strItemScripts)

				' In list mode the start tag searched is "<MATRIX", without ">", so a start tag
				' that has attributes is also found. The page-item branch searches for "<MATRIX>"
				' exactly.
				strMatrixXML = ExtractSection(objItemDOM.InnerXml, "<MATRIX", "</MATRIX>")

				If strMatrixXML.Length > 0 Then
					objResultBuilder.Append(Me.ProcessMatrixQuestionXML(strMatrixXML))
				End If

				objResultBuilder.Append("</Item>")
			Next
		Else

			' The builder is presized to 32,000 characters per item, so a page with no items
			' starts at capacity 0 and returns an empty string.
			objResultBuilder.Capacity = mobjNavigator.CurrentPage.Items.Count * 32000

			For Each objItem In mobjNavigator.CurrentPage.Items

				strURID = objItem.URID

				objItemDOM = mobjStorage.GetItem(strURID, mstrLanguage)

				'Process the item content to xml friendly opitons and scripts
				Me.ProcessItemXML(strItemScripts, objItemDOM)

				objResultBuilder.Append("<Item>")
				objResultBuilder.Append("<Name><![CDATA[")
				objResultBuilder.Append(objItem.ItemID)
				objResultBuilder.Append("]]></Name>")

				objResultBuilder.Append(strItemScripts)


				strMatrixXML = ExtractSection(objItemDOM.InnerXml, "<MATRIX>", "</MATRIX>")

				If strMatrixXML.Length > 0 Then
					objResultBuilder.Append(Me.ProcessMatrixQuestionXML(strMatrixXML))
				End If

				objResultBuilder.Append("</Item>")

			Next
		End If

		Return objResultBuilder.ToString()

	End Function

	''' <summary>
	''' ExtractSection returns the text from the first start tag through the end of the first end
	''' tag. Both searches start at index 0 and are ordinal. Example: in
	''' "&lt;a&gt;&lt;MATRIX&gt;x&lt;/MATRIX&gt;" the start is 3 and the end is 12, so Substring(3,
	''' 12 - 3 + 9) gives "&lt;MATRIX&gt;x&lt;/MATRIX&gt;".
	''' </summary>
	Private Function ExtractSection(ByVal strTemplate As String, ByVal strStartTag As String, ByVal strEndTag As String) As String

		Dim integerSectionStart As Integer
		Dim integerSectionEnd As Integer
		Dim strResult As String
		integerSectionStart = strTemplate.IndexOf(strStartTag, StringComparison.Ordinal)
		integerSectionEnd = strTemplate.IndexOf(strEndTag, StringComparison.Ordinal)

		' An empty string is returned when either tag is missing; callers test Length > 0 for this
		' case.
		If integerSectionStart <> -1 And integerSectionEnd <> -1 Then
			strResult = strTemplate.Substring(integerSectionStart, integerSectionEnd - integerSectionStart + strEndTag.Length)
		Else
			strResult = String.Empty
		End If

		Return strResult

	End Function

	''' <summary>
	''' The matrix HTML is turned into MatrixQuestion elements for cells with a GROUPHEADER
	''' attribute and numbered MatrixChoice elements for the other non-blank cells. The markup must
	''' parse as XML after the clean-up below, or LoadXml throws.
	''' </summary>
	Private Function ProcessMatrixQuestionXML(ByVal strMatrixXML As String) As String

		Dim objMatrix As XmlNode
		Dim objResultBuilder As New StringBuilder()
		Dim ndItem As XmlNode
		Dim ndList As XmlNodeList
		Dim i As Integer
		Dim intText As Integer
		Dim intMatrixItem As Integer

		'Clean up the matrix xml to be valid
		strMatrixXML = strMatrixXML.Replace("&nbsp;", "")

		' The &nbsp; entities are stripped first because XML does not define them and LoadXml
		' would reject them. When there is no TBODY, everything before the first TDL cell is
		' dropped, and the rest is wrapped as "<TBODY><TR>" ... "</TBODY>" in place of the closing
		' MATRIX tag.
		If strMatrixXML.IndexOf("<TBODY>", StringComparison.Ordinal) = -1 Then
			intText = strMatrixXML.IndexOf("<TDL", StringComparison.Ordinal)
			strMatrixXML = strMatrixXML.Substring(intText)
			strMatrixXML = "<TBODY><TR>" & strMatrixXML.Replace("</MATRIX>", "</TBODY>")
		End If

		' Only the first TBODY section is kept, so it becomes the document element of the loaded
		' DOM.
		strMatrixXML = ExtractSection(strMatrixXML, "<TBODY>", "</TBODY>")

		'Load the chunk of html into an xml dom
		Dim objItemDOM As New XmlDocument()
		' With XmlResolver set to Nothing, no external resources are resolved while the fragment
		' is loaded.
		objItemDOM.XmlResolver = Nothing
		objItemDOM.LoadXml(strMatrixXML)

		objMatrix = objItemDOM.DocumentElement

		With objResultBuilder

			'Add grouped questions first since they are questions not choices
			ndList = objMatrix.SelectNodes("//TDL[@GROUPHEADER]")
			' Grouped cells are emitted first, each carrying its GROUPHEADER value as the Group
			' attribute and its text in CDATA.
			For i = 0 To ndList.Count - 1
				.Append("<MatrixQuestion Group='")
				.Append(ndList(i).SelectSingleNode("@GROUPHEADER").InnerText)
				.Append("'><![CDATA[")
				.Append(ndList(i).InnerText)
				.Append("]]></MatrixQuestion>")
			Next

			'Add list without group headers where sequence starts at 1
			ndList = objMatrix.SelectNodes("//TDL[not(@GROUPHEADER)]")
			' Choice values start at 1 and grow only for non-blank cells. For cells "A", "", "B",
			' "A" gets Value 1 and "B" gets Value 2.
			intMatrixItem = 1
			For i = 0 To ndList.Count - 1
				ndItem = ndList(i)
				' A cell whose text is empty or only whitespace after removing "&nbsp;" is skipped
				' and does not use up a number.
				If ndItem.InnerText.Replace("&nbsp;", "").Trim().Length > 0 Then
					.Append("<MatrixChoice Value='")
					.Append(intMatrixItem)
					.Append("'><![CDATA[")
					.Append(ndItem.InnerText)
					.Append("]]></MatrixChoice>")
					intMatrixItem += 1
				End If
			Next
		End With

		' The result is a flat run of MatrixQuestion and MatrixChoice elements with no wrapper,
		' which ProcessXMLPage appends inside the Item element.
		Return objResultBuilder.ToString

	End Function

End Class
