' Turns adaptive exam data from storage into test XML, hands out one shared lock string per
' reference key, logs cache removals, and walks or scans group elements. GetAdaptiveCachedTest
' either returns cached XML stored with the data or edits the supplied test document in place: it
' claims adaptive groups for sections, appends strands and report groups, registers any needed
' items, and then passes the document to CreateCachedTestXml. GetLockObject reads and writes the
' module-level lockReferences map. RemovedCallback reads the fields packed into a cache key and
' logs the removal reason. IsTutorialOrSurveyGroup and GetNextGroupKey are helpers over group
' elements.
Imports System.Web
Imports System.Xml
Imports System.Text
Imports VELTADOR.Storage
Imports ITS.Scripting.JScript
Imports System.Web.Caching
Imports System.Reflection
Imports System.Security.Cryptography
Imports BRIDATOR.Data.AccessLayer
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports VELTADOR.Storage.StorageFactory
Imports VELTADOR.Storage.Properties
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports ITS.TagParsing
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Threading

Partial Module Utility

#Region " Member Variables "

	' Store a set of shared locks.
	' References a locking object for the passed in object
	'---------------------------------------------------------------
	' # FIELDS
	'---------------------------------------------------------------
#End Region

#Region " Shared Methods "

	''' <summary>
	''' The result depends on how many tables the dataset holds. A Nothing dataset returns Nothing.
	''' One table returns the stored XML and sets FromCache to True. Four or more tables run the
	''' full build on objTestXml and return CreateCachedTestXml of it. Two or three tables skip both
	''' branches, so the function returns Nothing. objTestXml is changed in place on the four-table
	''' path. ReportingData is assigned only on the one-table path.
	''' </summary>
	Private Function GetAdaptiveCachedTest(ByVal objStorage As Storage.IStorage, ByVal objTestXml As XmlDocument, ByVal FormID As Long, ByVal Version As Integer, ByVal ProgramID As Long, ByVal LanguageCode As String, ByRef ReportingData As Byte(), ByRef FromCache As Boolean) As XmlDocument

		' get test and ability info
		Dim dsAdaptiveData As DataSet = objStorage.GetAdaptiveExamData(FormID, LanguageCode, Version)
		Dim objReturnXml As XmlDocument = Nothing
		Dim adaptiveItemListXml As XmlDocument = Nothing
		' FromCache is reset first, so it is False on every path except the one-table branch.
		FromCache = False

		' if no xml, that means distribution was newly created and adaptive info has not been returned
		If dsAdaptiveData Is Nothing Then
			' Nothing tells the caller that no adaptive data exists yet, and FromCache stays
			' False.
			Return Nothing
		End If

		' load up ability information into normal cached xml and return
		If dsAdaptiveData.Tables.Count = 1 Then
			objReturnXml = New XmlDocument()
			' Only the first row is read. Column 0 becomes the returned document directly, and
			' objTestXml is left untouched.
			objReturnXml.LoadXml(Convert.ToString(dsAdaptiveData.Tables(0).Rows(0).Item(0)))
			' A null column 1 leaves ReportingData holding whatever the caller passed in.
			If Not dsAdaptiveData.Tables(0).Rows(0).IsNull(1) Then
				ReportingData = DirectCast(dsAdaptiveData.Tables(0).Rows(0).Item(1), Byte())
			End If
			FromCache = True
		ElseIf dsAdaptiveData.Tables.Count >= 4 Then

			' duplicates adaptive selection group for each section in test form
			' if there are multipe sections in the exam
			' *** NOTE : ONLY WORKS IF THE ADAPTIVE STRANDS WILL FALL IN THE ADAPTIVE SECTION!
			' TWO SELECTION GROUPS MIGHT CONTRIBUTE TO A SINGLE SECTION!!!
			If Convert.ToBoolean(JScriptToInt32(VELTADORUtility.GetAttributeValue(DirectCast(objTestXml.DocumentElement.SelectSingleNode("Test"), XmlElement), "AdaptiveSimulation", "0"))) Then
				' This runs only when the Test element's AdaptiveSimulation attribute converts to
				' a nonzero number. With N section rows, N-1 deep clones of the first adaptive
				' group that has no Item children are added under the same parent, so each row can
				' later claim its own unbuilt group.
				If dsAdaptiveData.Tables(0).Rows.Count > 1 Then
					Dim adaptiveSelectionGroup As XmlElement = DirectCast(objTestXml.SelectSingleNode("VELTADOR/Test//Group[Properties/Adaptive=1 and not(Item)]"), XmlElement)
					' The clone key is i + 1. With 3 section rows, i runs 2 to 3 and the clones
					' get keys "3" and "4".
					For i As Integer = 2 To dsAdaptiveData.Tables(0).Rows.Count
						Dim tempGroup As XmlElement = DirectCast(adaptiveSelectionGroup.Clone(), XmlElement)
						VELTADORUtility.SetAttributeValue(tempGroup, "Key", (i + 1).ToString())
						adaptiveSelectionGroup.ParentNode.AppendChild(tempGroup)
					Next
				End If
			End If

			' marks all adaptive selection section groups as an adaptive section
			For Each rowSections As DataRow In dsAdaptiveData.Tables(0).Rows

				' find corresponding group (based on groupname)
				Dim groupElement As XmlElement = Nothing

				' A null Name leaves sectionName empty, which skips the match by name and goes
				' straight to the fallback lookup.
				Dim sectionName As String = String.Empty
				If Not rowSections.IsNull("Name") Then
					sectionName = Convert.ToString(rowSections("Name"))
				End If

				If Not String.IsNullOrEmpty(sectionName) Then
					' A section row first tries to claim an adaptive group with the same Name. The
					' AdaptiveBuilt marker, set at the end of each claimed row, is what stops two
					' rows from claiming the same group. The name is placed inside single quotes
					' in the XPath text.
					groupElement = DirectCast(objTestXml.SelectSingleNode(String.Format("VELTADOR/Test//Group[@Name='{0}' and Properties/Adaptive=1 and not(Properties/AdaptiveBuilt)]", sectionName)), XmlElement)
				End If

				' if no match, get a select adaptive group
				If groupElement Is Nothing Then
					' The fallback is the first adaptive group in document order that has no
					' AdaptiveBuilt marker. If none is left, the row is skipped entirely.
					groupElement = DirectCast(objTestXml.SelectSingleNode("VELTADOR/Test//Group[Properties/Adaptive=1 and not(Properties/AdaptiveBuilt)]"), XmlElement)
				End If

				' find first available group to use as section - (duplicate if multiple adaptive)
				If groupElement IsNot Nothing Then

					' set adaptive section ID
					Dim adaptiveSectionId As Long = Convert.ToInt64(rowSections("AdaptiveSectionID"))

					' selection section - change group properties if needed
					If Not rowSections.IsNull("SelectionName") Then
						' create new section elements as need be
						Dim selectionGroupElement As XmlElement = objTestXml.CreateElement("Group")
						' The Properties child is attached to the new group before any
						' SetPropertyValue call on that group.
						Dim selectionGroupPropertiesElement As XmlElement = objTestXml.CreateElement("Properties")

						' The matched group gets SelectionType SET only when it has no value there
						' yet. An existing value is kept.
						If String.IsNullOrEmpty(VELTADORUtility.GetPropertyValue(groupElement, "SelectionType", "", False)) Then
							VELTADORUtility.SetPropertyValue(groupElement, "SelectionType", "SET")
						End If

						' set attributes and properties
						selectionGroupElement.AppendChild(selectionGroupPropertiesElement)
						' sectionName is reused here to hold SelectionName, which becomes the new
						' group's Name. Its Key is AdaptiveSectionID.
						sectionName = Convert.ToString(rowSections("SelectionName"))
						VELTADORUtility.SetAttributeValue(selectionGroupElement, "Name", sectionName)
						VELTADORUtility.SetAttributeValue(selectionGroupElement, "Key", adaptiveSectionId.ToString())
						VELTADORUtility.SetPropertyValue(selectionGroupElement, "ObjectType", "2")
						' Only an exact, case-sensitive Random sets the selector and scorer
						' properties. Any other selection type leaves them unset on the new group.
						If Convert.ToString(rowSections("SelectionType")).Equals("Random", StringComparison.Ordinal) Then
							VELTADORUtility.SetPropertyValue(selectionGroupElement, "Selector", "Random")
							VELTADORUtility.SetPropertyValue(selectionGroupElement, "ScorerProgID", "1")
							VELTADORUtility.SetPropertyValue(selectionGroupElement, "ScalingOption", "0")
						End If
						' From here on, the column properties and the AdaptiveBuilt marker are
						' set on the new selection element, which is added under the matched group.
						VELTADORUtility.SetPropertyValue(groupElement, "AdaptiveBuilt", "1")
						groupElement.AppendChild(selectionGroupElement)
						groupElement = selectionGroupElement
					End If

					' iterate through all other and set group properties as appropriate
					For Each col As DataColumn In dsAdaptiveData.Tables(0).Columns
						' AllowBack is read without a null check, so rows are expected to carry a
						' value in it. True maps to AllowPrevious 1 and False maps to 0.
						If col.ColumnName.Equals("AllowBack", StringComparison.Ordinal) Then
							If Convert.ToBoolean(rowSections(col.Ordinal)) Then
								VELTADORUtility.SetPropertyValue(groupElement, "AllowPrevious", "1")
							Else
								VELTADORUtility.SetPropertyValue(groupElement, "AllowPrevious", "0")
							End If
						ElseIf Not col.ColumnName.Equals("TestID", StringComparison.Ordinal) AndAlso rowSections(col.Ordinal) IsNot DBNull.Value Then
							' Every other non-null column except TestID is copied as a property
							' with the column's name. This includes Name, AdaptiveSectionID and
							' SelectionName.
							VELTADORUtility.SetPropertyValue(groupElement, col.ColumnName, Convert.ToString(rowSections(col.Ordinal)))
						End If
					Next

					' This marks the claimed group, or the new selection child, so the lookups for
					' later rows skip it.
					VELTADORUtility.SetPropertyValue(groupElement, "AdaptiveBuilt", "1")
				End If

			Next

			' build strand info and load into a string
			Dim stringBuilderStrands As New StringBuilder("<Strands>")

			' Strands are written as raw markup text. Each attribute append opens with the closing
			' quote of the previous value, and the final append closes the last one. For example,
			' id 7, description A&B, MinNum 2, MaxNum 5, with UsedInSelection false, gives <Strand
			' id="7" description="A&amp;B" min="2" max="5" />.
			If dsAdaptiveData.Tables(1).Rows.Count > 0 Then
				For Each rowStrands As DataRow In dsAdaptiveData.Tables(1).Rows
					stringBuilderStrands.Append("<Strand id=""")
					stringBuilderStrands.Append(Convert.ToString(rowStrands("AdaptiveStrandID")))
					stringBuilderStrands.Append(""" description=""")
					' Only the description is attribute-encoded. The other values are appended as
					' their plain string form.
					stringBuilderStrands.Append(HttpUtility.HtmlAttributeEncode(Convert.ToString(rowStrands("Description"))))
					' Percent limits are used only when both are present. Otherwise min and max
					' come from MinNum and MaxNum, and a null there becomes an empty attribute.
					If Not rowStrands.IsNull("MinPercent") AndAlso Not rowStrands.IsNull("MaxPercent") Then

						' set percent item info
						Dim minnumPercent As Decimal = Convert.ToDecimal(rowStrands("MinPercent"))
						Dim maxnumPercent As Decimal = Convert.ToDecimal(rowStrands("MaxPercent"))

						stringBuilderStrands.Append(""" minpercent=""")
						' StringBuilder.Append of a Decimal formats the value with the current
						' culture.
						stringBuilderStrands.Append(minnumPercent)
						stringBuilderStrands.Append(""" maxpercent=""")
						stringBuilderStrands.Append(maxnumPercent)

					Else

						stringBuilderStrands.Append(""" min=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("MinNum")))
						stringBuilderStrands.Append(""" max=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("MaxNum")))

					End If

					If Not rowStrands.IsNull("AdaptiveStrandParentID") Then
						stringBuilderStrands.Append(""" parent=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("AdaptiveStrandParentID")))
					End If

					' determing the adaptive section ID for the strand
					If Not rowStrands.IsNull("AdaptiveSectionID") Then
						stringBuilderStrands.Append(""" section=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("AdaptiveSectionID")))
					End If

					' UsedInSelection must be non-null. Only strands used in selection get the sel
					' flag and the optional ability, information, cut and lambda attributes.
					If Convert.ToBoolean(rowStrands("UsedInSelection")) Then
						stringBuilderStrands.Append(""" sel=""1")

						If Not rowStrands.IsNull("StartAbility") Then
							stringBuilderStrands.Append(""" stabil=""")
							stringBuilderStrands.Append(Convert.ToString(rowStrands("StartAbility")))
						End If

						If Not rowStrands.IsNull("StartInformation") Then
							stringBuilderStrands.Append(""" stinfo=""")
							stringBuilderStrands.Append(Convert.ToString(rowStrands("StartInformation")))
						End If

						If Not rowStrands.IsNull("CutAbility") Then
							stringBuilderStrands.Append(""" cut=""")
							stringBuilderStrands.Append(Convert.ToString(rowStrands("CutAbility")))
						End If

						If Not rowStrands.IsNull("LambdaMultiplier") Then
							stringBuilderStrands.Append(""" lamult=""")
							stringBuilderStrands.Append(Convert.ToString(rowStrands("LambdaMultiplier")))
						End If
					End If

					' The pretest and set-only attributes are written whether or not the strand is
					' used in selection.
					If Not rowStrands.IsNull("PretestMin") Then
						stringBuilderStrands.Append(""" pretestmin=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("PretestMin")))
					End If

					If Not rowStrands.IsNull("PretestMax") Then
						stringBuilderStrands.Append(""" pretestmax=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("PretestMax")))
					End If

					If Not rowStrands.IsNull("SetOnly") Then
						stringBuilderStrands.Append(""" setonly=""")
						stringBuilderStrands.Append(Convert.ToString(rowStrands("SetOnly")))
					End If

					stringBuilderStrands.Append(""" />")
				Next
			End If
			' With no strand rows, the fragment is still an empty Strands element.
			stringBuilderStrands.Append("</Strands>")

			' loads strand information into the returning xml
			Dim strands As XmlDocumentFragment = objTestXml.CreateDocumentFragment()
			' Setting InnerXml parses the whole text. Markup that does not parse throws here,
			' before anything is appended to the document.
			strands.InnerXml = stringBuilderStrands.ToString()
			objTestXml.DocumentElement.AppendChild(strands)

			' build report info and load into a xml element
			If dsAdaptiveData.Tables(2).Rows.Count > 0 Then
				' An existing Report element under the root is reused. Otherwise one is created
				' and appended.
				Dim reportElement As XmlElement = DirectCast(objTestXml.DocumentElement.SelectSingleNode("Report"), XmlElement)

				If reportElement Is Nothing Then

					' create new report element
					reportElement = objTestXml.CreateElement("Report")
					objTestXml.DocumentElement.AppendChild(reportElement)

				End If

				For Each rowReportSections As DataRow In dsAdaptiveData.Tables(2).Rows
					Dim reportSection As String = Convert.ToString(rowReportSections("Name"))

					' The report group is matched by Name anywhere under Report. Its defaults are
					' written only when the group is first created.
					Dim groupReportElement As XmlElement = DirectCast(objTestXml.DocumentElement.SelectSingleNode("Report//Group[@Name='" & reportSection & "']"), XmlElement)

					If groupReportElement Is Nothing Then

						' create new group report element
						groupReportElement = objTestXml.CreateElement("Group")
						' AppendChild returns the node that was added, and the code keeps that
						' reference.
						groupReportElement = DirectCast(reportElement.AppendChild(groupReportElement), XmlElement)
						Dim groupPropertiesReportElement As XmlElement = objTestXml.CreateElement("Properties")
						groupReportElement.AppendChild(groupPropertiesReportElement)
						VELTADORUtility.SetAttributeValue(groupReportElement, "Name", reportSection)
						' ScalingOption and GroupType are defaults. Later steps can overwrite them
						' with a scale table or with a non-null GroupType.
						VELTADORUtility.SetPropertyValue(groupReportElement, "ScalingOption", "0")
						VELTADORUtility.SetPropertyValue(groupReportElement, "GroupType", "2")
						VELTADORUtility.SetPropertyValue(groupReportElement, "ScorerProgID", "ITSAddIns.Scorer")
						VELTADORUtility.SetPropertyValue(groupReportElement, "Precision", "10")
					End If

					' groupReportElement is always set at this point, whether it was found or
					' created.
					If groupReportElement IsNot Nothing Then
						' set group properties as appropriate
						VELTADORUtility.SetPropertyValue(groupReportElement, "RawMaxScore", Convert.ToString(rowReportSections("MaxAbility")))
						VELTADORUtility.SetPropertyValue(groupReportElement, "RawMinScore", Convert.ToString(rowReportSections("MinAbility")))
						VELTADORUtility.SetPropertyValue(groupReportElement, "RawCutScore", Convert.ToString(rowReportSections("CutAbility")))
						VELTADORUtility.SetPropertyValue(groupReportElement, "StartAbility", Convert.ToString(rowReportSections("StartAbility")))
						VELTADORUtility.SetPropertyValue(groupReportElement, "StartInformation", Convert.ToString(rowReportSections("StartInformation")))
						If Not rowReportSections.IsNull("Description") Then VELTADORUtility.SetPropertyValue(groupReportElement, "Description", Convert.ToString(rowReportSections("Description")))

						If Not rowReportSections.IsNull("GroupType") Then VELTADORUtility.SetPropertyValue(groupReportElement, "GroupType", Convert.ToString(rowReportSections("GroupType")))
						If Not rowReportSections.IsNull("SectionTimeout") Then VELTADORUtility.SetPropertyValue(groupReportElement, "SectionTimeout", Convert.ToString(rowReportSections("SectionTimeout")))

						' set scale information as appropriate
						If Not rowReportSections.IsNull("ScaleID") Then

							' The row filter uses the ScaleID value as an unquoted number.
							Dim dataView As New DataView(dsAdaptiveData.Tables(3), "ScaleID=" + Convert.ToString(rowReportSections("ScaleID")), "", DataViewRowState.CurrentRows)
							Dim stringBuilderScale As New StringBuilder()

							If dataView IsNot Nothing AndAlso dataView.Count > 0 Then
								' The first flag puts a NewLine before every row except the first.
								' For example, scale rows (0,10,100) and (11,20,200) give
								' "0,10,100", a NewLine, then "11,20,200". A null cell leaves an
								' empty slot between its commas.
								Dim first As Boolean = False
								For Each rowScaleView As DataRowView In dataView
									If first Then
										stringBuilderScale.Append(NewLine)
									Else
										first = True
									End If

									If Not rowScaleView.Row.IsNull("RawMin") Then
										stringBuilderScale.Append(Convert.ToString(rowScaleView.Row("RawMin")))
									End If
									stringBuilderScale.Append(",")
									If Not rowScaleView.Row.IsNull("RawMax") Then
										stringBuilderScale.Append(Convert.ToString(rowScaleView.Row("RawMax")))
									End If
									stringBuilderScale.Append(",")
									If Not rowScaleView.Row.IsNull("ScaledScore") Then
										stringBuilderScale.Append(Convert.ToString(rowScaleView.Row("ScaledScore")))
									End If

								Next

								' ScalingOption changes from the default 0 to 4 only when at least
								' one scale row matched.
								VELTADORUtility.SetPropertyValue(groupReportElement, "ScalingOption", "4")
								VELTADORUtility.SetPropertyValue(groupReportElement, "ScalingTable", stringBuilderScale.ToString())
							End If
						End If

						' set score information as appropriate
						If Not rowReportSections.IsNull("ScoreIntID") AndAlso dsAdaptiveData.Tables.Count > 4 Then

							Dim dataView As New DataView(dsAdaptiveData.Tables(4), "ScoreIntID=" + Convert.ToString(rowReportSections("ScoreIntID")), "", DataViewRowState.CurrentRows)
							Dim stringBuilderScores As New StringBuilder()

							If dataView IsNot Nothing AndAlso dataView.Count > 0 Then
								Dim first As Boolean = False
								For Each rowScoresView As DataRowView In dataView
									If first Then
										stringBuilderScores.Append(NewLine)
									Else
										first = True
									End If

									' Each row has seven fixed comma-separated fields. The four
									' text fields pass through ConvertScoreTableText.
									If Not rowScoresView.Row.IsNull("LookupMinScore") Then
										stringBuilderScores.Append(Convert.ToString(rowScoresView.Row("LookupMinScore")))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("LookupMaxScore") Then
										stringBuilderScores.Append(Convert.ToString(rowScoresView.Row("LookupMaxScore")))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("Pass") Then
										stringBuilderScores.Append(Convert.ToString(rowScoresView.Row("Pass")))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("LetterGrade") Then
										stringBuilderScores.Append(ConvertScoreTableText(Convert.ToString(rowScoresView.Row("LetterGrade"))))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("Percentile") Then
										stringBuilderScores.Append(ConvertScoreTableText(Convert.ToString(rowScoresView.Row("Percentile"))))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("ScoreText") Then
										stringBuilderScores.Append(ConvertScoreTableText(Convert.ToString(rowScoresView.Row("ScoreText"))))
									End If
									stringBuilderScores.Append(",")
									If Not rowScoresView.Row.IsNull("DisplayScore") Then
										stringBuilderScores.Append(ConvertScoreTableText(Convert.ToString(rowScoresView.Row("DisplayScore"))))
									End If
									' Score1 and Score2 are added only when non-null, so rows vary
									' in length. If Score1 is null and Score2 is 5, the row ends
									' ",5" in the eighth slot.
									If Not rowScoresView.Row.IsNull("Score1") Then
										stringBuilderScores.Append(",")
										stringBuilderScores.Append(Convert.ToString(rowScoresView.Row("Score1")))
									End If
									If Not rowScoresView.Row.IsNull("Score2") Then
										stringBuilderScores.Append(",")
										stringBuilderScores.Append(Convert.ToString(rowScoresView.Row("Score2")))
									End If
								Next

								VELTADORUtility.SetPropertyValue(groupReportElement, "ScoreInterpretationTable", stringBuilderScores.ToString())
							End If
						End If

						' set group type or scorer program id based on selection type and adaptive scale
						Select Case Convert.ToString(rowReportSections("SelectionType"))
							' SelectionType picks ScoringType. In the 3PL, 3PLNR and default
							' branches, an AdaptiveScale of exactly RIT picks the first of the two
							' values. For example, 3PLNR with any other scale gives 14, and an
							' unknown type with RIT gives 5.
							Case "Random", "Sequential"
								VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "0")
							Case "3PL"
								If Convert.ToString(rowReportSections("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "9")
								Else
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "10")
								End If
							Case "3PLNR"
								If Convert.ToString(rowReportSections("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "13")
								Else
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "14")
								End If
							Case "Renvivik"
								VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "12")
							' A null SelectionType converts to an empty string and lands here.
							Case Else
								If Convert.ToString(rowReportSections("AdaptiveScale")).Equals("RIT", StringComparison.Ordinal) Then
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "5")
								Else
									VELTADORUtility.SetPropertyValue(groupReportElement, "ScoringType", "6")
								End If
						End Select
					End If
				Next
			End If

			' check if there are adaptive items to generate.  should happen if we are creating
			' the ability information for a consortium test for the first time
			If dsAdaptiveData.Tables.Count > 5 AndAlso dsAdaptiveData.Tables(5).Rows.Count > 0 Then
				' Table 5, when present and non-empty, lists items that need records. Each item's
				' XML is loaded from storage by URID in the requested language.
				adaptiveItemListXml = New XmlDocument()
				adaptiveItemListXml.LoadXml("<Items />")
				For Each rowItemNeeded As DataRow In dsAdaptiveData.Tables(5).Rows
					Dim adaptiveItemId As Long = Convert.ToInt64(rowItemNeeded("AdaptiveItemID"))
					Dim urid As String = Convert.ToString(rowItemNeeded("URID"))

					' get item info
					Dim resourceItemXml As XmlDocument = objStorage.GetItem(urid, LanguageCode)
					Dim resourceItemVersion As Integer = objStorage.Version

					' create new item element
					Dim itemElement As XmlElement = adaptiveItemListXml.CreateElement("Item")
					' ResourceID falls back to PublishingKey when it is empty.
					Dim resourceId As String = VELTADORUtility.GetAttributeValue(resourceItemXml.DocumentElement, "ResourceID", "")
					If String.IsNullOrEmpty(resourceId) Then
						resourceId = VELTADORUtility.GetAttributeValue(resourceItemXml.DocumentElement, "PublishingKey", "")
					End If
					VELTADORUtility.SetAttributeValue(itemElement, "AdaptiveItemID", Convert.ToString(adaptiveItemId))
					VELTADORUtility.SetAttributeValue(itemElement, "ResourceID", resourceId)
					' Version is read from storage right after the GetItem call for that same
					' item.
					VELTADORUtility.SetAttributeValue(itemElement, "Version", objStorage.Version.ToString())
					' All the new elements go into one Items document, and UpdateAdaptiveItems
					' receives its outer XML in a single call after the loop.
					adaptiveItemListXml.DocumentElement.AppendChild(itemElement)


				Next

				' saves item list info
				objStorage.UpdateAdaptiveItems(adaptiveItemListXml.DocumentElement.OuterXml)
			End If

			' return xml
			objReturnXml = CreateCachedTestXml(objTestXml, objStorage)
		End If

		' With two or three tables this is still Nothing, because neither branch ran.
		Return objReturnXml
	End Function

	''' <summary>
	''' This returns the string stored in lockReferences for the key, and the stored value is the
	''' key itself. It checks first without locking, and takes the lock only when the key is
	''' missing. Entries are never removed here, so the map grows by one for each distinct key.
	''' </summary>
	Public Function GetLockObject(referenceID As String) As String
		Dim returnObject As String = Nothing

		' try to get lock
		If lockReferences.ContainsKey(referenceID) Then
			returnObject = Convert.ToString(lockReferences(referenceID))
		End If

		' if lock is nothing add the shared lock object
		If returnObject Is Nothing Then
			' The key is checked again inside the lock. Another thread may have added it after the
			' unlocked check, and a second Add for the same key must not run.
			SyncLock lockReferences
				' check again if there is a local reference there, and add it if it is not
				If Not lockReferences.ContainsKey(referenceID) Then
					lockReferences.Add(referenceID, referenceID)
				End If
				returnObject = Convert.ToString(lockReferences(referenceID))
			End SyncLock
		End If

		' return it
		Return returnObject
	End Function

	''' <summary>
	''' This is a cache removal callback. The key is read as EventLogId|part|part|CacheType|TestKey.
	''' For example, "12|P|F|TEST|T1" expiring logs event 201 under log 12 for P\F (T1). Keys with
	''' fewer than five parts, or with a non-numeric first part, are ignored. Every exception is
	''' swallowed, so logging errors never leave the callback.
	''' </summary>
	Public Sub RemovedCallback(key As String, value As Object, reason As CacheItemRemovedReason)
		Try

			' get key information
			Dim keys As String() = key.Split("|".ToCharArray())

			If keys.Length >= 5 AndAlso IsStringNumeric(keys(0), Nothing) Then

				' load keys
				Dim EventLogId As Long = Convert.ToInt64(keys(0))
				Dim ExamKey As String = keys(1) & "\" & keys(2)

				Dim CacheType As String = keys(3)
				Dim TestKey As String = keys(4)

				Dim messageText As String = String.Empty
				Dim errorText As String = String.Empty
				Dim EventId As Long = 0

				' messageText always says expired. The actual removal reason appears only in
				' errorText.
				messageText = Environment.MachineName + ": " + CacheType + " CACHE expired for " + ExamKey + " (" + TestKey + ")"

				Select Case reason

					Case CacheItemRemovedReason.Removed

						EventId = 100
						errorText = CacheType + " CACHE was manually removed or removed due to a new insert for " + ExamKey + " (" + TestKey + ") on " + Environment.MachineName

					Case CacheItemRemovedReason.Expired

						EventId = 200
						errorText = CacheType + " CACHE was expired and removed for " + ExamKey + " (" + TestKey + ") on " + Environment.MachineName

					Case CacheItemRemovedReason.Underused

						EventId = 300
						errorText = CacheType + " CACHE was underused and removed for " + ExamKey + " (" + TestKey + ") on " + Environment.MachineName

					Case CacheItemRemovedReason.DependencyChanged

						EventId = 400
						errorText = CacheType + " CACHE was removed due to a dependency change for " + ExamKey + " (" + TestKey + ") on " + Environment.MachineName

				End Select

				' CacheType adds 1 to 4 to the base set by the reason. For example, REPORTDATA
				' removed gives 102. An unlisted type keeps the base value.
				Select Case CacheType

					Case "TEST"

						EventId = EventId + 1

					Case "REPORTDATA"

						EventId = EventId + 2

					Case "AIRADAPTIVE"

						EventId = EventId + 3

					Case "RENVIVIKADAPTIVE"

						EventId = EventId + 4

				End Select

				' log warning or error
				Select Case reason

					' Underused removals are logged through LogError and the other three reasons
					' through LogMessage. Any other reason is not logged.
					Case CacheItemRemovedReason.Expired, CacheItemRemovedReason.Removed, CacheItemRemovedReason.DependencyChanged

						LogMessage(EventLogId, EventId, messageText, errorText)

					Case CacheItemRemovedReason.Underused

						LogError(EventLogId, EventId, messageText, errorText)

				End Select

			End If

		Catch
		End Try

	End Sub

	''' <summary>
	''' This returns True when the group or any ancestor has OT 5 or 6. The recursion climbs through
	''' GetParentElement and returns False once it reaches Nothing.
	''' </summary>
	Private Function IsTutorialOrSurveyGroup(group As XmlElement) As Boolean
		If group IsNot Nothing Then
			' A missing OT attribute defaults to 0, which never matches.
			Dim OT As Integer = JScriptToInt32(VELTADORUtility.GetAttributeValue(group, "OT", "0"))

			' not a tutorial or survey - check parent
			If OT = 5 OrElse OT = 6 Then
				Return True
			Else
				Return IsTutorialOrSurveyGroup(VELTADORUtility.GetParentElement(group))
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Only direct Props/Group children of the root are scanned. The result is the largest Key plus
	''' one, so keys 2, 7 and 3 give 8, and no groups give 1. A non-numeric Key makes
	''' Convert.ToInt32 throw.
	''' </summary>
	Private Function GetNextGroupKey(testXml As XmlDocument) As Integer
		Dim groupKey As Integer = 0
		For Each groupElement As XmlElement In testXml.DocumentElement.SelectNodes("Props/Group")
			Dim key As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(groupElement, "Key", "0"))
			If key > groupKey Then
				groupKey = key
			End If
		Next

		Return groupKey + 1
	End Function

#End Region

End Module
