' Presents one reporting group of a test result as a COM-visible object whose getters read columns
' of a single DataRow. The first read fetches a DataSet for ResultID from IStorage and keeps it.
' The current row is picked from table 0 either by matching its GroupName column against Key, or
' by the 1-based Index, which copies that row's GroupName into Key. Each field getter goes through
' FieldIsAvailable and returns a fixed default (0, empty string, -1 or Fail) when no row matches
' or the column is null. Several counts and percentages are derived from other getters rather than
' stored.
Imports System.Xml
Imports VELTADOR.Storage

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ExternalReportObject

	''' <summary>
	''' Group name used to filter table 0; Nothing or empty means no group is selected.
	''' </summary>
	Private mstrKey As String
	''' <summary>
	''' 1-based position set through Index; 0 or an out-of-range value selects nothing.
	''' </summary>
	Private mintIndex As Integer = 0
	''' <summary>
	''' True once the lookup for the current key has run, so GetResultGroupData does not filter
	''' again on every getter; setting Key or Index resets it.
	''' </summary>
	Private mblnSelected As Boolean = False
	Private mcolItems As Collection = Nothing
	Private mlngResultID As Long

	''' <summary>
	''' Loaded on first need and kept for the life of the instance; its first table holds one row
	''' per group, keyed by GroupName.
	''' </summary>
	Private mdsExternalResultGroupData As DataSet
	Private mobjStorage As IStorage
	''' <summary>
	''' Row of the selected group, or Nothing when no group matches; every field getter reads from
	''' it.
	''' </summary>
	Private mdvCurrent As DataRowView
	Private mobjResultXml As XmlDocument
	Private mobjTestXml As XmlDocument

	''' <summary>
	''' Loads the DataSet if it is not held yet. Then, only while the current key is unresolved, it
	''' filters table 0 for rows whose GroupName equals mstrKey. StorageObject and ResultID must be
	''' set before the first call, since every getter reaches storage through here.
	''' </summary>
	Private Sub GetResultGroupData()

		If mdsExternalResultGroupData Is Nothing Then
			mdsExternalResultGroupData = mobjStorage.GetReportingGroupData(mlngResultID)
		End If

		If Not mblnSelected AndAlso (Not mdsExternalResultGroupData Is Nothing) Then
			' An empty DataSet or an empty key leaves no row selected but still marks the lookup
			' as done.
			If (mdsExternalResultGroupData.Tables.Count <> 0) AndAlso (Not String.IsNullOrEmpty(mstrKey)) Then

				' Create a new dataview and give it a filter
				Dim dv As DataView = New DataView(mdsExternalResultGroupData.Tables(0), _
				 "GroupName = '" & mstrKey.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows)

				' Only the first matching row is kept when several rows share a GroupName.
				If dv.Count > 0 Then
					mdvCurrent = dv.Item(0)
				Else
					mdvCurrent = Nothing
				End If

			Else
				mdvCurrent = Nothing
			End If

			mblnSelected = True

		End If

	End Sub

	''' <summary>
	''' Returns True only when a row is selected and its value in fieldName is not DBNull.
	''' DataRow.IsNull throws for a column name the table lacks, so whenever a row is selected each
	''' getter's column must exist in table 0.
	''' </summary>
	Private Function FieldIsAvailable(ByVal fieldName As String) As Boolean

		Me.GetResultGroupData()

		If (Not mdvCurrent Is Nothing) AndAlso (Not mdvCurrent.Row.IsNull(fieldName)) Then
			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Triggers the lazy load, then checks only that the DataSet has a table at tableIndex, not
	''' that a row is selected.
	''' </summary>
	Private Overloads Function TableIsAvailable(ByVal tableIndex As Integer) As Boolean
		Me.GetResultGroupData()
		If (Not mdsExternalResultGroupData Is Nothing) AndAlso (tableIndex < mdsExternalResultGroupData.Tables.Count) Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Must be assigned before any getter that reads data, since the first read calls
	''' GetReportingGroupData on it.
	''' </summary>
	Friend WriteOnly Property StorageObject() As IStorage
		Set(ByVal Value As IStorage)
			mobjStorage = Value
		End Set
	End Property

	Friend Property ResultID() As Long
		Get
			Return mlngResultID
		End Get
		Set(ByVal Value As Long)
			mlngResultID = Value
		End Set
	End Property

	Friend Property ResultXml() As XmlDocument
		Get
			Return mobjResultXml
		End Get
		Set(ByVal Value As XmlDocument)
			mobjResultXml = Value
		End Set
	End Property

	Friend Property TestXml() As XmlDocument
		Get
			Return mobjTestXml
		End Get
		Set(ByVal Value As XmlDocument)
			mobjTestXml = Value
		End Set
	End Property

	''' <summary>
	''' Counts every group row in table 0, whichever group is selected.
	''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			If TableIsAvailable(0) Then
				Return mdsExternalResultGroupData.Tables(0).Rows.Count
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property HasChildGroups() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Setting Index picks row Index - 1 of table 0. With three rows, Index = 3 copies the
	''' GroupName of row 2 into Key and leaves the row lookup to the next field read. Values of 0,
	''' negatives or 4 clear Key and mark the lookup done, so all getters fall back to defaults.
	''' </summary>
	Public Property Index() As Integer
		Get
			Return mintIndex
		End Get
		Set(ByVal Value As Integer)
			mintIndex = Value
			mdvCurrent = Nothing

			If TableIsAvailable(0) AndAlso (mintIndex > 0) AndAlso (mintIndex <= mdsExternalResultGroupData.Tables(0).Rows.Count) Then
				mstrKey = Convert.ToString(mdsExternalResultGroupData.Tables(0).Rows(mintIndex - 1)("GroupName"))
				mblnSelected = False
			Else
				mstrKey = ""
				mdvCurrent = Nothing
				mblnSelected = True
			End If

			mcolItems = Nothing

		End Set
	End Property

	''' <summary>
	''' Assigning a key that differs from the current one, or any value while the key is empty,
	''' drops the selected row. When the new key is non-empty and data is available, the matching
	''' row is resolved at once. An empty key leaves the lookup pending, and the next read then
	''' finds no row.
	''' </summary>
	Public Property Key() As String
		Get
			Return mstrKey
		End Get
		Set(ByVal Value As String)
			If String.IsNullOrEmpty(mstrKey) OrElse (Not mstrKey.Equals(Value, StringComparison.Ordinal)) Then
				mstrKey = Value
				mdvCurrent = Nothing
				mblnSelected = False
				mcolItems = Nothing

				If (Not mstrKey Is Nothing) AndAlso (mstrKey.Length <> 0) AndAlso TableIsAvailable(0) Then

					' Single quotes are doubled so they stay inside the RowFilter literal, as in
					' GetResultGroupData: a key of Part A's yields GroupName = 'Part A''s'.
					Dim dv As DataView = New DataView(mdsExternalResultGroupData.Tables(0), _
				 "GroupName = '" & mstrKey.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows)

					If dv.Count > 0 Then
						mdvCurrent = dv.Item(0)
					Else
						mdvCurrent = Nothing
					End If
					mblnSelected = True
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Returns -1 when no row or value is available, which keeps that case apart from a stored
	''' GroupType of 0.
	''' </summary>
	Public ReadOnly Property GroupType() As Short
		Get
			If Me.FieldIsAvailable("GroupType") Then
				Return Convert.ToInt16(mdvCurrent.Item("GroupType"))
			Else
				Return -1
			End If
		End Get
	End Property

	''' <summary>
	''' A stored GroupType of 0 gives True; a missing value gives False rather than following
	''' GroupType's -1 default.
	''' </summary>
	Public ReadOnly Property IsForm() As Boolean
		Get
			If Me.FieldIsAvailable("GroupType") Then
				Return Convert.ToInt32(mdvCurrent.Item("GroupType")) = 0
			Else
				Return False
			End If
		End Get
	End Property

	Public ReadOnly Property IsScored() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' ReportID and Name both return the selected row's GroupName.
	''' </summary>
	Public ReadOnly Property ReportID() As String
		Get
			If Me.FieldIsAvailable("GroupName") Then
				Return Convert.ToString(mdvCurrent.Item("GroupName"))
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			If Me.FieldIsAvailable("GroupName") Then
				Return Convert.ToString(mdvCurrent.Item("GroupName"))
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			If Me.FieldIsAvailable("Description") Then
				Return Convert.ToString(mdvCurrent.Item("Description"))
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property TotalSeconds() As Integer
		Get
			If Me.FieldIsAvailable("TotalSeconds") Then
				Return Convert.ToInt32(mdvCurrent.Item("TotalSeconds"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumScorable() As Integer
		Get
			If Me.FieldIsAvailable("NumScorable") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumScorable"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumQuestions() As Integer
		Get
			If Me.FieldIsAvailable("NumQuestions") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumQuestions"))
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Derived, not stored: 40 questions with 5 incomplete give 35, and no row gives 0 - 0 = 0.
	''' </summary>
	Public ReadOnly Property NumComplete() As Integer
		Get
			Return Me.NumQuestions - Me.NumIncomplete
		End Get
	End Property

	Public ReadOnly Property NumIncomplete() As Integer
		Get
			If Me.FieldIsAvailable("NumIncomplete") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumIncomplete"))
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Same pattern on the scorable counts: 30 scorable with 4 incomplete give 26.
	''' </summary>
	Public ReadOnly Property NumScorableComplete() As Integer
		Get
			Return Me.NumScorable - Me.NumScorableIncomplete
		End Get
	End Property

	Public ReadOnly Property NumScorableIncomplete() As Integer
		Get
			If Me.FieldIsAvailable("NumScorableIncomplete") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumScorableIncomplete"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumNotVisited() As Integer
		Get
			If Me.FieldIsAvailable("NumNotVisited") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumNotVisited"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumScorableNotVisited() As Integer
		Get
			If Me.FieldIsAvailable("NumScorableNotVisited") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumScorableNotVisited"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumScorableSkipped() As Integer
		Get
			If Me.FieldIsAvailable("NumScorableSkipped") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumScorableSkipped"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumSkipped() As Integer
		Get
			If Me.FieldIsAvailable("NumSkipped") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumSkipped"))
			Else
				Return 0
			End If

		End Get
	End Property

	''' <summary>
	''' Derived from stored counts: 30 scorable and 6 incorrect give 24.
	''' </summary>
	Public ReadOnly Property NumCorrect() As Integer
		Get
			Return Me.NumScorable - Me.NumIncorrect
		End Get
	End Property

	Public ReadOnly Property NumPretest() As Integer
		Get
			If Me.FieldIsAvailable("NumPretest") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumPretest"))
			Else
				Return 0
			End If

		End Get
	End Property

	Public ReadOnly Property NumUnscored() As Integer
		Get
			If Me.FieldIsAvailable("NumUnscored") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumUnscored"))
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Returns Fail not only for a stored false but also when no row is selected or Pass is null.
	''' </summary>
	Public ReadOnly Property PassFailText() As String
		Get
			If Me.FieldIsAvailable("Pass") AndAlso Convert.ToBoolean(mdvCurrent.Item("Pass")) = True Then
				Return "Pass"
			Else
				Return "Fail"
			End If
		End Get
	End Property

	Public ReadOnly Property RawMinScore() As Double
		Get
			If Me.FieldIsAvailable("RawMinScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("RawMinScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property RawCutScore() As Double
		Get
			If Me.FieldIsAvailable("RawCutScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("RawCutScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property RawMaxScore() As Double
		Get
			If Me.FieldIsAvailable("RawMaxScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("RawMaxScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property RawScore() As Double
		Get
			If Me.FieldIsAvailable("RawScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("RawScore"))
			Else
				Return 0
			End If

		End Get
	End Property

	Public ReadOnly Property MinScore() As Double
		Get
			If Me.FieldIsAvailable("ScaledMinScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("ScaledMinScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property CutScore() As Double
		Get
			If Me.FieldIsAvailable("ScaledCutScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("ScaledCutScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property MaxScore() As Double
		Get
			If Me.FieldIsAvailable("ScaledMaxScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("ScaledMaxScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property Score() As Double
		Get
			If Me.FieldIsAvailable("ScaledScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("ScaledScore"))
			Else
				Return 0
			End If

		End Get
	End Property

	Public ReadOnly Property PercentScore() As Double
		Get
			If Me.FieldIsAvailable("PercentScore") Then
				Return Convert.ToDouble(mdvCurrent.Item("PercentScore"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property DisplayScore() As String
		Get
			If Me.FieldIsAvailable("DisplayScore") Then
				Return Convert.ToString(mdvCurrent.Item("DisplayScore"))
			Else
				Return String.Empty
			End If

		End Get
	End Property

	Public ReadOnly Property ScoreText() As String
		Get
			If Me.FieldIsAvailable("ScoreText") Then
				Return Convert.ToString(mdvCurrent.Item("ScoreText"))
			Else
				Return String.Empty
			End If

		End Get
	End Property

	Public ReadOnly Property Val1() As Double
		Get
			If Me.FieldIsAvailable("Val1") Then
				Return Convert.ToDouble(mdvCurrent.Item("Val1"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property Val2() As Double
		Get
			If Me.FieldIsAvailable("Val2") Then
				Return Convert.ToDouble(mdvCurrent.Item("Val2"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property LetterGrade() As String
		Get
			If Me.FieldIsAvailable("LetterGrade") Then
				Return Convert.ToString(mdvCurrent.Item("LetterGrade"))
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property NumGuessed() As Integer
		Get
			If Me.FieldIsAvailable("NumGuessed") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumGuessed"))
			Else
				Return 0
			End If

		End Get
	End Property

	''' <summary>
	''' Takes the same NumScorable - NumIncorrect difference as NumCorrect, divides it as Decimal,
	''' passes the ratio through Utility.Round and scales by 100. With 24 of 30 the ratio is 0.8
	''' before rounding. A zero NumScorable returns 0 instead of dividing.
	''' </summary>
	Public ReadOnly Property PercentCorrect() As Double
		Get

			If Me.NumScorable > 0 Then
				Return Convert.ToDouble(Utility.Round(Convert.ToDecimal(Me.NumScorable - Me.NumIncorrect) / Convert.ToDecimal(Me.NumScorable), 2D, 1) * 100D)
			Else
				Return 0
			End If

		End Get
	End Property

	''' <summary>
	''' Ratio of guessed questions to all questions, rounded and scaled like PercentCorrect; a zero
	''' NumQuestions returns 0.
	''' </summary>
	Public ReadOnly Property PercentGuessed() As Double
		Get

			If Me.NumQuestions > 0 Then
				Return Convert.ToDouble(Utility.Round(Convert.ToDecimal(Me.NumGuessed) / Convert.ToDecimal(Me.NumQuestions), 2D, 1) * 100D)
			Else
				Return 0
			End If

		End Get
	End Property

	Public ReadOnly Property NumGuessedAndCorrect() As Integer
		Get
			If Me.FieldIsAvailable("NumGuessedCorrect") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumGuessedCorrect"))
			Else
				Return 0
			End If

		End Get
	End Property

	''' <summary>
	''' Divides by all questions, while PercentCorrectOfGuessed divides the same count by the
	''' guessed questions. For example, 6 guessed-and-correct with 40 questions and 10 guessed give
	''' ratios 0.15 and 0.6 before rounding.
	''' </summary>
	Public ReadOnly Property PercentGuessedAndCorrect() As Double
		Get

			If Me.NumQuestions > 0 Then
				Return Convert.ToDouble(Utility.Round(Convert.ToDecimal(Me.NumGuessedAndCorrect) / Convert.ToDecimal(Me.NumQuestions), 2D, 1) * 100D)
			Else
				Return 0
			End If

		End Get
	End Property

	''' <summary>
	''' Guarded by NumGuessed, so a result with no guesses returns 0 instead of dividing by zero.
	''' </summary>
	Public ReadOnly Property PercentCorrectOfGuessed() As Double
		Get

			If Me.NumGuessed > 0 Then
				Return Convert.ToDouble(Utility.Round(Convert.ToDecimal(Me.NumGuessedAndCorrect) / Convert.ToDecimal(Me.NumGuessed), 2D, 1) * 100D)
			Else
				Return 0
			End If

		End Get
	End Property


	Public ReadOnly Property Percentile() As String
		Get
			If Me.FieldIsAvailable("Percentile") Then
				Return Convert.ToString(mdvCurrent.Item("Percentile"))
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property VisitTime() As Integer
		Get
			If Me.FieldIsAvailable("VisitTime") Then
				Return Convert.ToInt32(mdvCurrent.Item("VisitTime"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumIncorrect() As Integer
		Get
			If Me.FieldIsAvailable("NumIncorrect") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumIncorrect"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NumStrikeouts() As Integer
		Get
			If Me.FieldIsAvailable("NumStrikeouts") Then
				Return Convert.ToInt32(mdvCurrent.Item("NumStrikeouts"))
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Integer division truncates: a VisitTime of 95000 over 30 questions gives 95000 \ 30000 = 3.
	''' </summary>
	Public ReadOnly Property AverageTimePerQuestion() As Integer
		Get
			If Me.NumQuestions > 0 Then
				Return Me.VisitTime \ (Me.NumQuestions * 1000)
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' With no row or a null value the getter ends without a Return, so it yields Double's default
	''' of 0. The same holds for the getters down to Mastery, where the Boolean default is False.
	''' </summary>
	Public ReadOnly Property StandardError() As Double
		Get
			If Me.FieldIsAvailable("StandardError") Then
				Return Convert.ToDouble(mdvCurrent.Item("StandardError"))
			End If
		End Get
	End Property

	Public ReadOnly Property Information() As Double
		Get
			If Me.FieldIsAvailable("Information") Then
				Return Convert.ToDouble(mdvCurrent.Item("Information"))
			End If
		End Get
	End Property

	Public ReadOnly Property Likelihood() As Double
		Get
			If Me.FieldIsAvailable("Likelihood") Then
				Return Convert.ToDouble(mdvCurrent.Item("Likelihood"))
			End If
		End Get
	End Property

	Public ReadOnly Property ProbabilityBelowAverage() As Double
		Get
			If Me.FieldIsAvailable("ProbabilityBelowAverage") Then
				Return Convert.ToDouble(mdvCurrent.Item("ProbabilityBelowAverage"))
			End If
		End Get
	End Property

	Public ReadOnly Property ProbabilityAverage() As Double
		Get
			If Me.FieldIsAvailable("ProbabilityAverage") Then
				Return Convert.ToDouble(mdvCurrent.Item("ProbabilityAverage"))
			End If
		End Get
	End Property

	Public ReadOnly Property ProbabilityAboveAverage() As Double
		Get
			If Me.FieldIsAvailable("ProbabilityAboveAverage") Then
				Return Convert.ToDouble(mdvCurrent.Item("ProbabilityAboveAverage"))
			End If
		End Get
	End Property

	Public ReadOnly Property ProbabilityExcellent() As Double
		Get
			If Me.FieldIsAvailable("ProbabilityExcellent") Then
				Return Convert.ToDouble(mdvCurrent.Item("ProbabilityExcellent"))
			End If
		End Get
	End Property

	Public ReadOnly Property Mastery() As Boolean
		Get
			If Me.FieldIsAvailable("Mastery") Then
				Return Convert.ToBoolean(mdvCurrent.Item("Mastery"))
			End If
		End Get
	End Property

	Public ReadOnly Property ParentID() As String
		Get
			If Me.FieldIsAvailable("Parent") Then
				Return Convert.ToString(mdvCurrent.Item("Parent"))
			Else
				Return ""
			End If
		End Get
	End Property

	''' <summary>
	''' Parses the stored value with the invariant culture but formats it with parameterless
	''' ToString, so the returned text follows the current thread culture.
	''' </summary>
	Public ReadOnly Property DateTimeCreatedEST() As String
		Get
			If Me.FieldIsAvailable("DateTimeCreatedEST") Then
				Return Convert.ToDateTime(mdvCurrent.Item("DateTimeCreatedEST"), System.Globalization.CultureInfo.InvariantCulture).ToString
			Else
				Return ""
			End If
		End Get
	End Property

	Public ReadOnly Property Stanine() As Short
		Get
			If Me.FieldIsAvailable("Stanine") Then
				Return Convert.ToInt16(mdvCurrent.Item("Stanine"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property NCE() As Short
		Get
			If Me.FieldIsAvailable("NCE") Then
				Return Convert.ToInt16(mdvCurrent.Item("NCE"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property CEFR() As String
		Get
			If Me.FieldIsAvailable("CEFR") Then
				Return Convert.ToString(mdvCurrent.Item("CEFR"))
			Else
				Return ""
			End If
		End Get
	End Property

	Public ReadOnly Property Lexile() As String
		Get
			If Me.FieldIsAvailable("Lexile") Then
				Return Convert.ToString(mdvCurrent.Item("Lexile"))
			Else
				Return ""
			End If
		End Get
	End Property

	Public ReadOnly Property LexileResearch() As String
		Get
			If Me.FieldIsAvailable("LexileResearch") Then
				Return Convert.ToString(mdvCurrent.Item("LexileResearch"))
			Else
				Return ""
			End If
		End Get
	End Property

	Public ReadOnly Property Quantile() As String
		Get
			If Me.FieldIsAvailable("Quantile") Then
				Return Convert.ToString(mdvCurrent.Item("Quantile"))
			Else
				Return ""
			End If
		End Get
	End Property

	Public ReadOnly Property PerformanceLevel() As Short
		Get
			If Me.FieldIsAvailable("PerformanceLevel") Then
				Return Convert.ToInt16(mdvCurrent.Item("PerformanceLevel"))
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property LookupVersion() As String
		Get
			If Me.FieldIsAvailable("LookupVersion") Then
				Return Convert.ToString(mdvCurrent.Item("LookupVersion"))
			Else
				Return ""
			End If
		End Get
	End Property

	''' <summary>
	''' Nothing converts to Decimal's default, so a missing GLE reads as 0.
	''' </summary>
	Public ReadOnly Property GLE() As Decimal
		Get
			If Me.FieldIsAvailable("GLE") Then
				Return Convert.ToDecimal(mdvCurrent.Item("GLE"))
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public ReadOnly Property NumPartialScores() As Short
		Get
			If Me.FieldIsAvailable("NumPartialScores") Then
				Return Convert.ToInt16(mdvCurrent.Item("NumPartialScores"))
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Leaves mstrKey as Nothing, so until Key or Index is set every field read loads the data but
	''' finds no row and returns its default.
	''' </summary>
	Public Sub New()
		mblnSelected = False
	End Sub
End Class
