Option Strict On
Option Explicit On

Imports System.Web
Imports System.Collections.Generic
Imports System.Text

Imports BRIDATOR.Data.AccessLayer
Imports BRIDATOR.Utilities
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO
Imports VELTADOR.Storage
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Linq
Imports System.Reflection
Imports System.Globalization


Partial Public Class Navigator

		'.. and the Test XMLs are used for the running test


	''' <summary>
	''' Sets the CurrentAnswer child element of an item element, creating the child element
	''' if it does not exist yet.
	''' </summary>
	''' <param name="objElement"></param>
	''' <param name="strValue"></param>
	''' <remarks></remarks>
	Private Sub SetCurrentAnswer(ByVal objElement As XmlElement, strValue As String)
		Dim objQuestionIDChildElement As XmlElement
		Dim objParentElement As XmlElement


		' An existing CurrentAnswer child is reused, so repeated calls never add a second one.
		' InnerText stores the value as escaped text, not as markup.
		objQuestionIDChildElement = DirectCast(
			objElement.SelectSingleNode("CurrentAnswer"),
			XmlElement)
		If objQuestionIDChildElement Is Nothing Then
			objQuestionIDChildElement = objElement.OwnerDocument.CreateElement("CurrentAnswer")
			objElement.AppendChild(objQuestionIDChildElement)
		End If
		objQuestionIDChildElement.InnerText = strValue

	End Sub

	''' <summary>
	''' Returns an XPath string literal expression that evaluates to the given value.
	''' </summary>
	Private Shared Function ToXPathLiteral(ByVal strValue As String) As String
		If strValue Is Nothing Then strValue = String.Empty
		' With no double quote inside, the value can be wrapped in double quotes as it is.
		' Null is treated as empty and gives "".
		If Not strValue.Contains("""") Then
			Return """" & strValue & """"
		End If
		' With a double quote but no single quote, single quotes delimit the value safely.
		If Not strValue.Contains("'") Then
			Return "'" & strValue & "'"
		End If
		' Values containing both quote kinds are split at each double quote and rejoined with
		' concat(). For example a"b'c becomes concat("a",'"',"b'c"), which XPath evaluates
		' back to a"b'c.
		Return "concat(""" & strValue.Replace("""", """,'""',""") & """)"
	End Function

	Private Function GetPaperPencilSequencedQuestionList() As XmlDocument
		Dim list As New XmlDocument()
		Dim xslt As XslCompiledTransform = VELTADOR.Storage.VELTADORUtility.GetQuestionsTransformXsl(mobjStorage)

		Dim memoryStream As MemoryStream = Nothing

		Try
			memoryStream = New MemoryStream()

			' The result XML is transformed into an ordered Item list. Sequence-mode matching
			' of paper items relies on that order.
			xslt.Transform(Me.ResultXml.CreateNavigator(), Nothing, memoryStream)

			list = New XmlDocument()
			' The transform leaves the stream positioned at its end, so it must be rewound or
			' Load would read nothing.
			memoryStream.Position = 0
			list.Load(memoryStream)

		Catch
			Throw
		Finally
			' The stream is closed whether the transform or the load succeeded or threw. The
			' catch block rethrows the original exception unchanged.
			If memoryStream IsNot Nothing Then
				memoryStream.Close()
				memoryStream.Dispose()
			End If
		End Try

		Return list
	End Function

	Public Sub CreateResultBatchAction(questionData As String, completeTest As Boolean, Optional videoResolution As String = "",
			Optional numberOfColors As Short = 0S, Optional userAgent As String = "", Optional browserLanguage As String = "",
			Optional ipAddress As String = "", Optional resultMethodID As Long = 0L)

		Dim intTimeMS As Int32
		Dim strBrowserType As String = Nothing
		Dim strBrowserVersion As String = Nothing
		Dim strPlatform As String = Nothing
		Dim objItemElement As XmlElement = Nothing
		Dim objVisits As XmlNodeList = Nothing
		Dim testVisitElement As XmlElement = Nothing
		Dim resultPropertiesElement As XmlElement = Nothing
		Dim resultPropertiesItemElement As XmlElement = Nothing
		Dim clientItem As Item = Nothing
		Dim strName As String = Nothing
		Dim strAnswer As String = Nothing
		Dim strDiagnostic As String = Nothing
		Dim intSequence As Integer = 0
		Dim lngPubKey As Long = 0

		InternalLoad()

		' Read the response using XPATH

		' Get all of the response fragments
		Dim xmlQuestionDataDoc As New XmlDocument()
		xmlQuestionDataDoc.LoadXml(questionData)

		resultPropertiesElement = DirectCast(Me.TestXml.SelectSingleNode("Result"), XmlElement)

		objVisits = xmlQuestionDataDoc.DocumentElement.SelectNodes("Question")

		If objVisits.Count > 0 Then
			' One Item object serves every visit in the batch. Only its item and result
			' elements change per visit.
			clientItem = New Item With {
				.XMLResult = mobjResultXml,
				.WeakNavigator = New WeakReference(Me)
			}

			For Each testVisitElement In objVisits
				intSequence += 1

				' Find the item for this visit (Get name item and find the item with
				'.. this name)
				strName = VELTADORUtility.GetAttributeValue(testVisitElement, "ItemName", "")
				lngPubKey = Convert.ToInt64(
					VELTADORUtility.GetAttributeValue(testVisitElement, "PublishingKey", "0"))

				resultPropertiesItemElement = Nothing

				' A non-zero PublishingKey takes precedence over ItemName. A key of 0 means no
				' key was sent.
				If lngPubKey <> 0 Then
					resultPropertiesItemElement = DirectCast(
						resultPropertiesElement.SelectSingleNode($"Props/Item[@Key='{lngPubKey}']"),
						XmlElement)
					If resultPropertiesItemElement Is Nothing Then
						Throw New Exception($"Unable to find item with publishing key '{lngPubKey}'.")
					End If
				ElseIf Not String.IsNullOrEmpty(strName) Then
					resultPropertiesItemElement = DirectCast(
						resultPropertiesElement.SelectSingleNode("Props/Item[@Name = " & ToXPathLiteral(strName) & "]"),
						XmlElement)
					If resultPropertiesItemElement Is Nothing Then
						Throw New Exception($"Unable to find item with name '{strName}'.")
					End If
				Else
					' Any unmatched or unidentified visit throws before the start record or
					' any save below is reached.
					Throw New Exception("No identifying information was given for an item.")
				End If

				clientItem.ItemElement = resultPropertiesItemElement
				clientItem.ResultItemElement = VELTADORUtility.GetResultElement(clientItem.ItemElement, ResultXml, True)

				Dim visitSeconds = Convert.ToInt32(VELTADORUtility.GetAttributeValue(testVisitElement, "Seconds", "0"))
				Dim visitCount = Convert.ToInt32(VELTADORUtility.GetAttributeValue(testVisitElement, "NumVisits", "0"))
				' Seconds become milliseconds, so 90 seconds gives 90000. The Int32 result
				' limits this to about 2,147,483 seconds.
				intTimeMS = visitSeconds * 1000
				clientItem.IncrementVisit(intTimeMS, True, visitCount)

				' Get the rationale times and convert to milliseconds
				intTimeMS = Convert.ToInt32(VELTADORUtility.GetAttributeValue(testVisitElement, "ReviewSeconds", "0")) * 1000
				clientItem.IncrementRationaleTime(intTimeMS)

				' Save visit in to current answer in result
				strAnswer = VELTADORUtility.GetAttributeValue(testVisitElement, "Answer", "")
				' This is only the default completion state. The Incomplete attribute below
				' can still override it.
				If strAnswer.Length <> 0 Then
					clientItem.IsComplete = True
				Else
					clientItem.IsComplete = False
				End If

				SetAnswer(clientItem, strAnswer, strDiagnostic)

				Dim sAnswerDate = VELTADORUtility.GetAttributeValue(testVisitElement, "AnswerDateUTC", "")
				Dim dtAnswerDate = DateTime.UtcNow
				' A timestamp without an offset is taken as UTC, and one with an offset is
				' converted to UTC. If the date is missing or unparseable, dateans is left
				' untouched, because the UtcNow default is only written on success.
				If DateTime.TryParse(sAnswerDate, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dtAnswerDate) Then
					VELTADORUtility.SetAttributeValue(clientItem.ResultItemElement, "dateans", dtAnswerDate.ToString(CultureInfo.InvariantCulture))
				End If

				' Check the mark
				If VELTADORUtility.GetAttributeValue(testVisitElement, "Mark", "0").Equals("1", StringComparison.Ordinal) Then
					clientItem.IsMarked = True
				End If

				' Check the score
				If testVisitElement.HasAttribute("Score") Then
					' The score is parsed with the invariant culture, so "2.5" means two and a
					' half regardless of the server locale.
					clientItem.Score = Convert.ToDecimal(
						VELTADORUtility.GetAttributeValue(testVisitElement, "Score", "0"), CultureInfo.InvariantCulture)
				End If

				' Check if incomplete
				If testVisitElement.HasAttribute("Incomplete") Then
					' This runs after the answer-based IsComplete, so an Incomplete attribute
					' overrides it: "1" marks the item incomplete even with an answer, and "0"
					' marks it complete even without one. A non-integer value throws.
					clientItem.IsComplete = Not Convert.ToBoolean(
						Convert.ToInt32(VELTADORUtility.GetAttributeValue(testVisitElement, "Incomplete", "0"), CultureInfo.InvariantCulture))
				End If

				If testVisitElement.HasAttribute("Correct") Then
					clientItem.IsCorrect = Convert.ToBoolean(
						Convert.ToInt32(VELTADORUtility.GetAttributeValue(testVisitElement, "Correct", "0"), CultureInfo.InvariantCulture))
				End If

				' Handle clones
				If testVisitElement.HasAttribute("Clone") Then
					VELTADORUtility.SetAttributeValue(clientItem.ResultItemElement, "Clone", VELTADORUtility.GetAttributeValue(testVisitElement, "Clone", "0"))
				End If

				' Set qsurvey answers on item level
				Dim qSurveyAnswers = VELTADORUtility.GetAttributeValue(testVisitElement, "QSurveys", "")
				' An empty or missing QSurveys attribute keeps any survey answers already
				' stored on the item.
				If Not String.IsNullOrEmpty(qSurveyAnswers) Then
					clientItem.QSurveyAnswers = qSurveyAnswers
				End If

				' The single Item object is reused for every visit, so its item element is
				' detached before the next one is bound.
				clientItem.ItemElement = Nothing
			Next
		End If

		' Initialize the FI Items
		InitializeFormativeItems()

		' Make sure we are a start record
		Navigate(EnumNavigation.enStart, "", EnumReviewToCaller.Normal)

		' Get the browser from the asp.net browser object if available (only 1.1)
		If HttpContext.Current IsNot Nothing Then
			strBrowserType = HttpContext.Current.Request.Browser.Browser
			strBrowserVersion = HttpContext.Current.Request.Browser.Version
			strPlatform = HttpContext.Current.Request.Browser.Platform
		Else
			strBrowserType = "Application"
			strBrowserVersion = "1.0"
			strPlatform = Environment.OSVersion.ToString()
		End If

		' Save the test since the start record hasn't gone in yet
		Dim strURID = VELTADORUtility.GetAttributeValue(Me.TestXml.DocumentElement, "TemplateUrid", "")
		Dim blnGotURID = Not String.IsNullOrEmpty(strURID)



		' The method ID comes from the caller's non-zero argument if given, otherwise from the
		' value already held, otherwise it is 2.
		If resultMethodID <> 0 Then
			' if we've gotten a method ID from the caller, use it (overrides any set by calls to SetItemData)
			mlngResultMethodID = resultMethodID
		ElseIf mlngResultMethodID = 0 Then
			' If we haven't gotten a Result Method ID then set it to 2
			mlngResultMethodID = 2 ' CompleteFormTemplate
		End If

		If Not blnGotURID Then
			mobjStorage.SaveStartRecord(
				mlngResultID,
				mintResultStartNumber,
				strBrowserType,
				strBrowserVersion,
				strPlatform,
				videoResolution,
				numberOfColors, ' Number of Colors
				browserLanguage, ' Browser Language
				"", ' HTTP Language
				ipAddress,
				"", ' Location
				0, ' UserID
				mobjResultXml,
				"", ' GroupID
				1, 'IntentToCheat
				Nothing,
				StorageObject.GetResourceDateTimeFromURID(TestURID),
				System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString,
				userAgent,
				0, ' Test Options
				mlngResultMethodID)
		Else
			mobjStorage.SaveStartRecord(
				mlngResultID,
				mintResultStartNumber,
				strBrowserType,
				strBrowserVersion,
				strPlatform,
				videoResolution,
				numberOfColors, ' Number of Colors
				browserLanguage, ' Browser Language
				"", ' HTTP Language
				ipAddress,
				"", ' Location
				0, ' UserID
				mobjResultXml,
				"", ' GroupID
				1, 'IntentToCheat
				Nothing,
				StorageObject.GetResourceDateTimeFromURID(strURID),
				System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString,
				userAgent,
				0, ' Test Options
				mlngResultMethodID)
		End If

		' Formative answers are saved with the top-level group as the alternate current page.
		' The alternate page is cleared before the completion or save step runs.
		SetupAlternateCurrentPage(DirectCast(mobjTestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement))
		SaveFormativeItemAnswers()
		ClearAlternateCurrentPage()

		If completeTest Then
			' Move us to the last item
			MoveToLastItem()
			' Reset the validation Guid so we don't check it when completing the test for an administrator
			mstrValidationGuid = Nothing
			ScoreTestAndSetCompleteFlag(True)
		Else
			' Reset the validation guid so we don't check it when saving for an administrator
			mstrValidationGuid = Nothing
			'Save the answers for this test
			Save(String.Empty, False, 99, String.Empty, False, False, True, Nothing, String.Empty, False)
		End If
	End Sub

	''' <summary>
	''' This is the Paper and Pencil version of CreateResultBatchAction
	''' </summary>
	''' <param name="XMLItemData"></param>
	Public Sub SavePaperAndPencilItems(XMLItemData As String, CompleteTest As Boolean, Optional VideoResolution As String = "",
			Optional NumberColors As Short = 0S, Optional UserAgent As String = "", Optional BrowserLanguage As String = "",
			Optional IPAddress As String = "", Optional PPResultMethodID As Long = 0, Optional AnswersOnly As Boolean = False)

		Dim intTimeMS As Integer
		Dim strBrowserType As String = Nothing
		Dim strBrowserVersion As String = Nothing
		Dim strPlatform As String = Nothing
		Dim objItemElement As XmlElement = Nothing
		Dim objVisits As XmlNodeList = Nothing
		Dim objTestElement As XmlElement = Nothing
		Dim objTestProperties As XmlElement = Nothing
		Dim objVisitProperties As XmlElement = Nothing
		Dim objVisitItem As XmlElement = Nothing
		Dim objItem As Item = Nothing
		Dim strName As String = Nothing
		Dim strAnswer As String = Nothing
		Dim strDiagnostic As String = Nothing
		Dim blnSeq As Boolean = False
		Dim intSequence As Integer = 0
		Dim objSeqList As XmlNodeList = Nothing

		' Load the Test Properties
		InternalLoad()

		' Read the response using XPATH

		' Get all of the item resopnses
		Dim objItemDoc As New XmlDocument()
		objItemDoc.LoadXml(XMLItemData)

		objTestProperties = DirectCast(Me.TestXml.SelectSingleNode("Result"), XmlElement)

		objVisits = objItemDoc.DocumentElement.SelectNodes("Sections/Section/Items/Item")

		If objVisits.Count > 0 Then

			' Create an item object
			objItem = New Item()
			' Set the XMLResult object
			objItem.XMLResult = mobjResultXml
			objItem.WeakNavigator = New WeakReference(Me)

			For Each objTestElement In objVisits

				intSequence += 1

				strName = VELTADORUtility.GetElementValue(objTestElement, "Name", "")

				objVisitProperties = Nothing

				' Once sequence mode starts, every later item is matched by its position, even
				' if it carries a Name.
				If blnSeq Then
					' If we are in seq mode then get the test based on a seq number.
					Dim key As String = VELTADORUtility.GetAttributeValue(DirectCast(objSeqList.Item(intSequence - 1), XmlElement), "Key", "")

					objVisitProperties = DirectCast(objTestProperties.SelectSingleNode("Props/Item[@Key='" & key & "']"), XmlElement)
				ElseIf Not String.IsNullOrEmpty(strName) Then ' Otherwise get it based on a name
					objVisitProperties = DirectCast(objTestProperties.SelectSingleNode("Props/Item[@Name = " & ToXPathLiteral(strName) & "]"), XmlElement)
				Else
					' Throw an error if we got a mix of names and seq
					If intSequence > 1 Then
						If Not AnswersOnly Then
							Throw New Exception("Attempting to use a mix of names and sequences to score paper and pencil items!")
						Else
							Throw New Exception("Attempting to use a mix of names and sequences to score items!")
						End If
					End If

					' Put the whole thing into sequence mode
					blnSeq = True

					' If we hadn't gotten a full blown name then put it into sequence mode
					objSeqList = GetPaperPencilSequencedQuestionList.DocumentElement.SelectNodes("Item")

					' This count check runs only once, when sequence mode starts. For example,
					' 5 items passed against a 4-item result throws before anything is
					' matched.
					If objVisits.Count > objSeqList.Count Then
						Throw New Exception(objVisits.Count.ToString() & " items were passed in, but the result contains only " & objSeqList.Count.ToString() & " items.")
					End If

					' Find the item in the original sequence
					Dim key As String = VELTADORUtility.GetAttributeValue(DirectCast(objSeqList.Item(intSequence - 1), XmlElement), "Key", "")

					objVisitProperties = DirectCast(objTestProperties.SelectSingleNode("Props/Item[@Key='" & key & "']"), XmlElement)

				End If
				' A lookup that finds nothing stops the whole call, and the message reports
				' the sequence number or the name depending on the mode.
				If objVisitProperties IsNot Nothing Then

					objItem.ItemElement = objVisitProperties
				Else
					If blnSeq Then
						Throw New Exception("Unable to find item with a sequence of " & intSequence.ToString & ".")
					Else
						Throw New Exception("Unable to find item with name '" & strName & "'.")
					End If
				End If

				objItem.ResultItemElement = VELTADORUtility.GetResultElement(objItem.ItemElement, ResultXml, True)

				' In answers-only mode, visit time, marks and the start record are skipped.
				' Answers are still set, and the test is still navigated and saved or scored.
				If Not AnswersOnly Then
					' Handle the visit time
					objVisitItem = DirectCast(objTestElement.SelectSingleNode("TimeSpentOnItem"), XmlElement)
					If objVisitItem IsNot Nothing AndAlso Utility.IsStringNumeric(objVisitItem.InnerText, Nothing) Then
						' TimeSpentOnItem is passed to IncrementVisit without scaling. A
						' missing or non-numeric value gives 0 ms, but the visit is still
						' counted once.
						intTimeMS = Convert.ToInt32(objVisitItem.InnerText)
					Else
						intTimeMS = 0
					End If ' Convert the timespent to MS

					objItem.IncrementVisit(intTimeMS, True, 1)
				End If

				' Get the Candidate read the answer
				objVisitItem = DirectCast(objTestElement.SelectSingleNode("CurrentAnswer"), XmlElement)
				If objVisitItem IsNot Nothing Then
					strAnswer = objVisitItem.InnerText
				Else
					strAnswer = ""
				End If

				If strAnswer.Length <> 0 Then
					objItem.IsComplete = True
				Else
					objItem.IsComplete = False
				End If

				SetAnswer(objItem, strAnswer, strDiagnostic)

				If Not AnswersOnly Then
					' Get the Candidate read the comment flag
					objVisitItem = DirectCast(objTestElement.SelectSingleNode("Marked"), XmlElement)
					' Any non-zero integer marks the item. A non-integer value throws. An
					' existing mark is never cleared here.
					If objVisitItem IsNot Nothing AndAlso Convert.ToInt32(objVisitItem.InnerText) <> 0 Then
						objItem.IsMarked = True
					End If
				End If

				objItem.ItemElement = Nothing
			Next
		End If

		' Make sure we are a start record
		Navigate(EnumNavigation.enStart, "", EnumReviewToCaller.Normal)

		' Get the browser from the asp.net browser object if available (only 1.1)
		If HttpContext.Current IsNot Nothing Then
			strBrowserType = HttpContext.Current.Request.Browser.Browser
			strBrowserVersion = HttpContext.Current.Request.Browser.Version
			strPlatform = HttpContext.Current.Request.Browser.Platform
		Else
			strBrowserType = "Application"
			strBrowserVersion = "1.0"
			strPlatform = Environment.OSVersion.ToString()
		End If

		' Save the test since the start record hasn't gone in yet
		Dim strURID = VELTADORUtility.GetAttributeValue(Me.TestXml.DocumentElement, "TemplateUrid", "")
		Dim blnGotURID = Not String.IsNullOrEmpty(strURID)

		If PPResultMethodID = 0 Then
			If mlngResultMethodID = 0 Then
				mlngResultMethodID = 2 ' CompleteFormTemplate
			End If
		Else
			' if we've gotten a method ID from the caller, use it (overrides any set by calls to SetItemData)
			mlngResultMethodID = PPResultMethodID
		End If

		' The start record is written only for full paper data, not in answers-only mode.
		If Not AnswersOnly Then
			If Not blnGotURID Then
				mobjStorage.SaveStartRecord(
					mlngResultID,
					mintResultStartNumber,
					strBrowserType,
					strBrowserVersion,
					strPlatform,
					VideoResolution,
					NumberColors, ' Number of Colors
					BrowserLanguage, ' Browser Language
					"", ' HTTP Language
					IPAddress,
					"", ' Location
					0, ' UserID
					mobjResultXml,
					"", ' GroupID
					1, 'IntentToCheat
					Nothing,
					StorageObject.GetResourceDateTimeFromURID(TestURID),
					System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString,
					UserAgent,
					0, ' Test Options
					mlngResultMethodID)
			Else
				mobjStorage.SaveStartRecord(
					mlngResultID,
					mintResultStartNumber,
					strBrowserType,
					strBrowserVersion,
					strPlatform,
					VideoResolution,
					NumberColors, ' Number of Colors
					BrowserLanguage, ' Browser Language
					"", ' HTTP Language
					IPAddress,
					"", ' Location
					0, ' UserID
					mobjResultXml,
					"", ' GroupID
					1, 'IntentToCheat
					Nothing,
					StorageObject.GetResourceDateTimeFromURID(strURID),
					System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString,
					UserAgent,
					0, ' Test Options
					mlngResultMethodID)
			End If
		End If

		If CompleteTest Then ' Move us to the last item
			MoveToLastItem()
			' Reset the validation Guid so we don't check it when completing the test for an administrator
			mstrValidationGuid = Nothing
			ScoreTestAndSetCompleteFlag(True)
		Else
			' Reset the validation guid so we don't check it when saving for an administrator
			mstrValidationGuid = Nothing
			'Save the answers for this test
			Save(String.Empty, False, 99, String.Empty, False, False, True, Nothing, String.Empty, False)
		End If
	End Sub

	''' <summary>
	''' This is similar to the code for the test in TestEngine.ProcessLastPageResponse
	''' Any substantial changes need to be portroled between the two
	''' It takes the item data (current answers etc...) in an xml passed in and
	''' enters each answer into the result xml
	''' The test is then scored and marked complete
	''' </summary>
	''' <param name="strXMLItemData"></param>
	Public Sub SetItemData(strXMLItemData As String)
		Dim intTimeMS As Integer
		Dim objItemElement As XmlElement = Nothing
		Dim objVisits As XmlNodeList = Nothing
		Dim objPageElement As XmlElement = Nothing
		Dim objTestProperties As XmlElement = Nothing
		Dim objVisitProperties As XmlElement = Nothing
		Dim objVisitItem As XmlElement = Nothing
		Dim objItem As Item = Nothing
		Dim xmlReader As XmlNodeReader = Nothing
		Dim strName As String = Nothing
		Dim strAnswer As String = String.Empty
		Dim strDiagnostic As String = Nothing

		' Load the Test Properties
		InternalLoad()

		' Read the response using XPATH

		' Get all of the item resopnses
		Dim objItemDoc As New XmlDocument()
		objItemDoc.LoadXml(strXMLItemData)

		' Get all of the Test Visits
		objTestProperties = DirectCast(Me.TestXml.SelectSingleNode("Result"), XmlElement)
		' Note that Visit properties are loaded at the bottom of the loop

		' Get all of the Visits
		objPageElement = DirectCast(objItemDoc.SelectSingleNode("ItemData"), XmlElement)

		If objPageElement IsNot Nothing AndAlso objPageElement.ChildNodes.Count > 0 Then
			' If the first child of ItemData is not an element, no items are processed.
			objItemElement = TryCast(objPageElement.FirstChild, XmlElement)

			Do While objItemElement IsNot Nothing
				objItem = New Item()
				objItem.XMLResult = mobjResultXml
				objItem.WeakNavigator = New WeakReference(Me)

				' A missing Name attribute gives an empty string, which is matched literally
				' against @Name.
				strName = objItemElement.GetAttribute("Name")

				' Find the item
				objVisitProperties = DirectCast(
					objTestProperties.SelectSingleNode("Props/Item[@Name = " & ToXPathLiteral(strName) & "]"),
					XmlElement)

				If objVisitProperties Is Nothing Then
					Throw New Exception("Unable to find item with name '" & strName & "'.")
				End If

				objItem.ItemElement = objVisitProperties
				objItem.ResultItemElement = VELTADOR.Storage.VELTADORUtility.GetResultElement(objItem.ItemElement, ResultXml, True)

				' Handle the current answer
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("Answer"), XmlElement)
				If objVisitItem IsNot Nothing Then
					strAnswer = objVisitItem.InnerText
				Else
					strAnswer = String.Empty
				End If

				' Handle the diangostic
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("DiagnosticCode"), XmlElement)
				If objVisitItem IsNot Nothing Then
					strDiagnostic = objVisitItem.InnerText
				Else
					strDiagnostic = Nothing
				End If

				If strAnswer.Length <> 0 Then
					objItem.IsComplete = True
				Else
					objItem.IsComplete = False
				End If
				SetAnswer(objItem, strAnswer, strDiagnostic)

				objVisitItem = DirectCast(objItemElement.SelectSingleNode("MaxTime"), XmlElement)
				If objVisitItem IsNot Nothing Then
					' Record the max time
					objItem.MaxTime = Convert.ToInt32(objVisitItem.InnerText)
				End If

				' Handle the remaining time
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("TimeRemaining"), XmlElement)
				If objVisitItem IsNot Nothing Then
					' Record the time remaining
					objItem.TimeRemaining = Convert.ToInt32(objVisitItem.InnerText)
				End If

				' Handle the visit time
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("VisitTime"), XmlElement)
				' Only a positive VisitTime overrides the stored value, so 0 keeps what was
				' saved. A non-integer value throws.
				If objVisitItem IsNot Nothing AndAlso Convert.ToInt32(objVisitItem.InnerText) > 0 Then
					' Set the visit time to override what was saved in result or create the result item
					objItem.VisitTime = Convert.ToInt32(objVisitItem.InnerText)
				End If

				' Handle the number of visits
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("NumVisits"), XmlElement)
				' As with visit time, only a positive count replaces the stored number of
				' visits.
				If objVisitItem IsNot Nothing AndAlso Convert.ToInt32(objVisitItem.InnerText) > 0 Then
					' Set the number of visits to override what was saved or create the result item
					objItem.NumVisits = Convert.ToInt32(objVisitItem.InnerText)
				End If

				' Handle the marked
				objVisitItem = DirectCast(objItemElement.SelectSingleNode("Marked"), XmlElement)
				' A non-zero Marked sets the mark. Zero leaves an existing mark in place.
				If objVisitItem IsNot Nothing AndAlso Convert.ToInt32(objVisitItem.InnerText) <> 0 Then
					' Set the question to Marked if it isn't already
					objItem.IsMarked = True
				End If

				objItem.ItemElement = Nothing
				' Iteration stops at the first child that is not an element, such as an XML
				' comment, because TryCast yields Nothing.
				objItemElement = TryCast(objItemElement.NextSibling, XmlElement)
			Loop

			If objItem IsNot Nothing Then
				objItem.XMLResult = Nothing
			End If
		End If

		' The start, then the review, must precede scoring. The review places the candidate
		' information record before completion.
		Navigate(EnumNavigation.enStart, "", EnumReviewToCaller.Normal)

		' Review here to set the candidate information record in place
		Navigate(EnumNavigation.enReview, "", EnumReviewToCaller.Normal)

		' Complete and Score the test.
		ScoreTestAndSetCompleteFlag(True)
	End Sub

	''' <summary>
	''' Takes test data and transforms to an xml that is sent back to the client
	''' </summary>
	''' <returns></returns>
	Public Function GetItemData() As String
		Dim objItem As XmlElement
		Dim objItemData As XmlDocument
		Dim objItemNode As XmlNode
		Dim objItems As XmlNodeList = Nothing
		Dim objVisits As XmlDocument
		Dim objItemElement As XmlElement
		Dim objVisitElement As XmlElement
		Dim strAttribName As String
		Dim objVisitAttrib As XmlAttribute
		Dim objItemElementObject As Item

		InternalLoad()

		' Get all of the accessed visits in the test
		objItems = TestXml.SelectNodes("Result/Props/Item")

		objVisits = New XmlDocument()
		objVisits.LoadXml("<ItemData></ItemData>")

		objItemElement = DirectCast(objVisits.SelectSingleNode("ItemData"), XmlElement)

		' Create an Item object
		If objItems.Count > 0 Then
			' One Item object is rebound to each result item in turn. Its item element and
			' result XML are released after use.
			objItemElementObject = New Item()
			objItemElementObject.XMLResult = mobjResultXml
			objItemElementObject.WeakNavigator = New WeakReference(Me)

			For Each objItem In objItems

				objVisitElement = objVisits.CreateElement("Item")
				objItemElement.AppendChild(objVisitElement)

				' Set the name of the visit
				strAttribName = objItem.GetAttribute("Name")
				objVisitAttrib = objVisits.CreateAttribute("Name")
				objVisitElement.SetAttributeNode(objVisitAttrib)
				objVisitAttrib.Value = strAttribName

				' Store the question's answer
				objItemElementObject.ItemElement = objItem
				objItemElementObject.ResultItemElement = VELTADOR.Storage.VELTADORUtility.GetResultElement(objItem, ResultXml, True)

				' Save the current answer
				objItemNode = objVisits.CreateElement("Answer")
				objVisitElement.AppendChild(objItemNode)
				objItemNode.InnerText = objItemElementObject.Answer

				' Save the current diagnostic
				objItemNode = objVisits.CreateElement("DiagnosticCode")
				objVisitElement.AppendChild(objItemNode)
				objItemNode.InnerText = objItemElementObject.DiagnosticCode

				' Save the Sequence
				objItemNode = objVisits.CreateElement("Seq")
				objVisitElement.AppendChild(objItemNode)
				objItemNode.InnerText = objItemElementObject.Sequence.ToString()

				' Write Max Time and Time Remaining if a time limit exists for this test.
				If objItemElementObject.MaxTime > 0 Then
					objItemNode = objVisits.CreateElement("MaxTime")
					objVisitElement.AppendChild(objItemNode)
					objItemNode.InnerText = objItemElementObject.MaxTime.ToString()
					objItemNode = objVisits.CreateElement("TimeRemaining")
					objVisitElement.AppendChild(objItemNode)
					objItemNode.InnerText = objItemElementObject.TimeRemaining.ToString()
				End If

				objItemNode = objVisits.CreateElement("VisitTime")
				objVisitElement.AppendChild(objItemNode)
				objItemNode.InnerText = objItemElementObject.VisitTime.ToString()

				objItemNode = objVisits.CreateElement("NumVisits")
				objVisitElement.AppendChild(objItemNode)
				objItemNode.InnerText = objItemElementObject.NumVisits.ToString()

				' Save the mark
				objItemNode = objVisits.CreateElement("Marked")
				objVisitElement.AppendChild(objItemNode)
				' This always writes "1" or "0", which SetItemData reads back with a non-zero
				' check.
				objItemNode.InnerText = Math.Abs(Convert.ToInt16(objItemElementObject.IsMarked)).ToString()

				objItemElementObject.ItemElement = Nothing
			Next

			objItemElementObject.XMLResult = Nothing
		End If

		Return objVisits.OuterXml
	End Function

	''' <summary>
	''' This flag determines if the test wants to show all the items. True means that only one item is to be displayed per page;
	''' false means all items are displayed in a group at once.
	''' </summary>
	Public ReadOnly Property ShowReviewGroupItems() As Boolean
		Get
			Dim retval As Boolean
			Dim xmlAttrib As XmlAttribute
			Dim val As Integer = 0

			xmlAttrib = DirectCast(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]/@ReviewGroupItems"), XmlAttribute)
			' A missing or non-numeric attribute counts as 0. Any non-zero number, such as 2,
			' gives True.
			If xmlAttrib IsNot Nothing AndAlso Utility.IsStringNumeric(xmlAttrib.Value, Nothing) Then
				val = Convert.ToInt16(xmlAttrib.Value)
			End If

			If Not val = 0 Then
				' If the value = 1 then we want to show one Item at a time - on iteration per page
				retval = True

			Else
				' If the value = 0 (or something else) then we want all items on the same page - one iteration
				retval = False
			End If

			Return retval
		End Get
	End Property

	''' <summary>
	''' Gets a value indicating whether the group content is read-only for alternative
	''' languages.
	''' </summary>
	Public ReadOnly Property AlternativeLanguagesReadOnly As Boolean
		Get
			Dim val = 0
			Dim xmlAttrib = CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]/@AlternativeLanguagesReadOnly"), XmlAttribute)
			' A missing or non-numeric value gives False. Any non-zero number gives True.
			If xmlAttrib IsNot Nothing AndAlso Utility.IsStringNumeric(xmlAttrib.Value, Nothing) Then
				val = Convert.ToInt16(xmlAttrib.Value)
			End If
			Return Not (val = 0)
		End Get
	End Property

	''' <summary>
	''' Gets a value indicating whether to return to the startup language after viewing
	''' a passage in an alternative language.
	''' </summary>
	Public ReadOnly Property ReturnToStartupLanguage As Boolean
		Get
			Dim val = 0
			Dim xmlAttrib = CType(Me.TestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]/@ReturnToStartupLanguage"), XmlAttribute)
			' A missing or non-numeric value gives False. Any non-zero number gives True.
			If xmlAttrib IsNot Nothing AndAlso Utility.IsStringNumeric(xmlAttrib.Value, Nothing) Then
				val = Convert.ToInt16(xmlAttrib.Value)
			End If
			Return Not (val = 0)
		End Get
	End Property

	''' <summary>
	''' Gets the startup language.
	''' </summary>
	Public ReadOnly Property StartupLanguage As String
		Get
			' "ENU" is returned when the result root has no SL attribute.
			Return VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "SL", "ENU")
		End Get
	End Property

	''' <summary>
	''' Swap the language back to the startup language.
	''' </summary>
	Friend Sub SwapToStartupLanguage()
		Dim strStartupLanguage = Me.StartupLanguage
		' The comparison is ordinal and case-sensitive, so "enu" counts as different from
		' "ENU" and triggers the assignment.
		If Not strStartupLanguage.Equals(Me.Language, StringComparison.Ordinal) Then
			Me.Language = strStartupLanguage
		End If
	End Sub

	''' <summary>
	''' Stores the candidate enemies listed for the candidate in ACR_RESULTS_EXCLUDE table in the ACR_RESULTS XML.
	''' </summary>
	''' <param name="CandidateID">ID of the candidate.</param>
	''' <param name="FormID">ID of the form.</param>
	''' <remarks></remarks>
	Private Sub AddCandidateEnemies(CandidateID As Long, FormID As Long)
		Dim dsExclude As DataSet = mobjStorage.GetCandidateEnemies(CandidateID, FormID)

		Dim strExclude As StringBuilder = Nothing

		'Add the Enemies
		If (dsExclude IsNot Nothing) AndAlso (dsExclude.Tables.Count >= 1) AndAlso (dsExclude.Tables(0).Rows.Count > 0) Then
			strExclude = New StringBuilder()

			' The first table's ResourceIDs are joined with commas, so rows 101 and 205 give
			' "101,205".
			For Each dr As DataRow In dsExclude.Tables(0).Rows
				If strExclude.Length > 0 Then
					strExclude.Append(",")
				End If

				strExclude.Append(Convert.ToString(dr("ResourceID")))
			Next

			VELTADORUtility.SetElementValue(DirectCast(mobjResultXml.DocumentElement.SelectSingleNode("Exclude"), XmlElement), "Enemies", strExclude.ToString())
		End If

		'Add the Enemy Passage 
		If (dsExclude IsNot Nothing) AndAlso (dsExclude.Tables.Count >= 2) AndAlso (dsExclude.Tables(1).Rows.Count > 0) Then
			strExclude = New StringBuilder()

			For Each dr As DataRow In dsExclude.Tables(1).Rows
				If strExclude.Length > 0 Then
					strExclude.Append(",")
				End If

				strExclude.Append(Convert.ToString(dr("ResourceID")))
			Next

			VELTADORUtility.SetElementValue(DirectCast(mobjResultXml.DocumentElement.SelectSingleNode("Exclude"), XmlElement), "EnemyPassages", strExclude.ToString())
		End If
	End Sub

	Public ReadOnly Property VELTADORVersion As String
		Get
			Return Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
		End Get
	End Property

	Public ReadOnly Property SaveResultQuestionView As Boolean
		Get
			' All four conditions must hold: not scrambled, a positive UserID, bit 131072 set
			' in TestOverrides, and bit 2 set in TestOptions.
			If Not Me.Scrambled AndAlso Me.UserID > 0 AndAlso
				((Me.TestOverrides And 131072L) = 131072L) AndAlso
				((Me.TestOptions And 2L) = 2L) Then

				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Public Property QueryOptions As Long
		Get
			Return Me.mlngQueryOptions
		End Get
		Set(Value As Long)
			Me.mlngQueryOptions = Value
		End Set
	End Property

	Public ReadOnly Property Scrambled As Boolean
		Get
			' The result is computed once and cached, so later changes to TestOverrides,
			' TestOptions or the Environment setting are not reflected.
			If Not mblnScrambledSet Then
				mblnScrambled = False
				Dim environment As String
				' With the single-bit override 131072 set in TestOverrides, the test is never
				' scrambled.
				If ((Me.TestOverrides And 131072L) = 131072L) Then
					mblnScrambled = False
				ElseIf Not VELTADORUtility.GetAttributeValue(DirectCast(Me.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "DoNotScramble", "0").Equals("1", StringComparison.Ordinal) Then

					' Get the environment
					environment = System.Configuration.ConfigurationManager.AppSettings("Environment")
					' Otherwise, unless the root group has DoNotScramble="1", scrambling
					' applies when the Environment setting is missing or not "Production"
					' (case-insensitive), or when bit 2 of TestOptions is set.
					If String.IsNullOrEmpty(environment) OrElse Not environment.Equals("Production", StringComparison.OrdinalIgnoreCase) OrElse
						((Me.TestOptions And 2L) = 2L) Then
						mblnScrambled = True
					End If
				End If
				Me.mblnScrambledSet = True
			End If
			Return mblnScrambled
		End Get
	End Property

	Public Property UsesAdminPassword As Boolean
		Get
			Return mblnUsesAdminPassword
		End Get
		Set(Value As Boolean)
			mblnUsesAdminPassword = Value
		End Set
	End Property

End Class
