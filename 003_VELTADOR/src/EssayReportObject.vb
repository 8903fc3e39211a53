Option Strict Off
Option Explicit On

''' <summary>
''' Reads one reporting group at a time from the group data of a result. Select a group with Index
''' (1-based) or Key; each property then reads that group's row and returns a default when the group
''' or column is missing. StorageObject and ResultID must be set before the first read, and TestXml
''' and ResultXml before Items.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class EssayReportObject
	
	Private mstrKey As String
	Private mintIndex As Integer = 0
    ''' <summary>
    ''' True once mdvCurrent reflects mstrKey, so no further lookup is made. It is cleared whenever
    ''' Index or Key picks a new group.
    ''' </summary>
    Private mblnSelected As Boolean = False
    ''' <summary>
    ''' Cache for Items, built for the selected group and reset to Nothing whenever Index or Key
    ''' changes.
    ''' </summary>
    Private mcolItems As Collection = Nothing
	Private mlngResultID As Long
	''' <summary>
	''' Table 0 holds one row per group with its counts and scores. Table 1 links group names to
	''' item IDs and is read only by Items.
	''' </summary>
	Private mdsEssayResultGroupData As DataSet
    Private mobjStorage As Storage.IStorage
    ''' <summary>
    ''' Row of the selected group in table 0. It is Nothing when no group is selected or the key
    ''' matches no row.
    ''' </summary>
    Private mdvCurrent As DataRowView
    Private mobjResultXml As Xml.XmlDocument
    Private mobjTestXml As Xml.XmlDocument

	Private Sub GetEssayResultGroupData()
		'------------------------------------------------------
		'PURPOSE: Retrieve the values for the student/test
		'combination for this object.
		'------------------------------------------------------
        
        If mdsEssayResultGroupData Is Nothing Then
            ' Fetched once on first use. A later change to ResultID does not refetch.
            mdsEssayResultGroupData = mobjStorage.GetEssayReportingGroupData(mlngResultID)
        End If
        
        ' The lookup runs at most once per selection. Afterwards mblnSelected stays True even when
        ' no row was found, until Index or Key resets it.
        If Not mblnSelected _
        AndAlso Not mdsEssayResultGroupData Is Nothing Then
            
            If mdsEssayResultGroupData.Tables.Count <> 0 _
             AndAlso Not String.IsNullOrEmpty(mstrKey) Then

                ' Quotes are doubled so a group name containing an apostrophe stays inside the
                ' RowFilter string literal.
                Dim view As DataView = _
                 New DataView(mdsEssayResultGroupData.Tables(0) _
                 , "GroupName = '" & Replace(mstrKey, "'", "''") & "'" _
                 , "" _
                 , DataViewRowState.CurrentRows)

                ' If group names repeat, only the first matching row is used.
                If view.Count > 0 Then
                    mdvCurrent = view(0)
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
    ''' False when no group row is selected or the column holds DBNull. A column name not in table 0
    ''' raises an exception instead of returning False.
    ''' </summary>
    Private Function FieldIsAvailable(ByVal fieldName As String) As Boolean
        '---------------------------------------------------------------------------
        'PURPOSE: Determines if a specified essay field is available for the
        'current student/test.
        '---------------------------------------------------------------------------

        Call GetEssayResultGroupData()

        If Not mdvCurrent Is Nothing _
         AndAlso Not mdvCurrent.Row.IsNull(fieldName) Then
            
            FieldIsAvailable = True

        Else

            FieldIsAvailable = False

        End If

    End Function

    ''' <summary>
    ''' Also loads the dataset and runs any pending group lookup, so Count works before a group is
    ''' selected.
    ''' </summary>
    Private Function TableIsAvailable(ByVal tableIndex As Integer) As Boolean
        '---------------------------------------------------------------------------
        'PURPOSE: Determines if a specified table is available for the
        'current student/test.
        '---------------------------------------------------------------------------

        Call GetEssayResultGroupData()

        If Not mdsEssayResultGroupData Is Nothing _
         AndAlso tableIndex < mdsEssayResultGroupData.Tables.Count Then

            TableIsAvailable = True

        Else

            TableIsAvailable = False

        End If

    End Function

    Friend WriteOnly Property StorageObject() As Storage.IStorage
        Set(ByVal Value As Storage.IStorage)
            '------------------------------------------------------------------------
            'PURPOSE: Sets the storage object used to retrieve result values, item values,
            ' and item option values.
            '------------------------------------------------------------------------

            mobjStorage = Value

        End Set
    End Property

    Friend Property ResultID() As Long
        Get
            '--------------------------------------------------
            'PURPOSE: Gets the Result ID of the current record.
            '--------------------------------------------------

            ResultID = mlngResultID

        End Get
        Set(ByVal Value As Long)
            '--------------------------------------------------
            'PURPOSE: Sets the Result ID of the current record.
            '--------------------------------------------------

            mlngResultID = Value

        End Set
    End Property


    Friend Property ResultXml() As Xml.XmlDocument
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a DOM object that can be used to access node
            ' values for this item.
            '-------------------------------------------------------------

            ResultXml = mobjResultXml

        End Get
        Set(ByVal Value As Xml.XmlDocument)
            '------------------------------------------------------------------------
            'PURPOSE: Sets the DOM object for this form.
            '------------------------------------------------------------------------

            mobjResultXml = Value

        End Set
    End Property

    Friend Property TestXml() As Xml.XmlDocument
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the DOM object containing the test information.
            '-------------------------------------------------------------

            TestXml = mobjTestXml

        End Get
        Set(ByVal Value As Xml.XmlDocument)
            '-----------------------------------------------------------------
            'PURPOSE: Sets the DOM object containing the test information.
            '-----------------------------------------------------------------

            mobjTestXml = Value

        End Set
    End Property

    ''' <summary>
    ''' Built once per selected group and then cached. The item IDs come from table 1 rows with this
    ''' group's name. An item with no matching Props/Item node in TestXml is left out, so the
    ''' collection can hold fewer entries than the table has rows.
    ''' </summary>
    Public ReadOnly Property Items() As Collection
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the items in the form as a collection.
            '-------------------------------------------------------------

            If mcolItems Is Nothing Then

                mcolItems = New Collection()

                If TableIsAvailable(1) Then
                    If mdsEssayResultGroupData.Tables(1).Rows.Count > 0 Then

                        Dim itemView As DataView = _
                         New DataView(mdsEssayResultGroupData.Tables(1) _
                         , "GroupName = '" & Replace(mstrKey, "'", "''") & "'" _
                         , "" _
                         , DataViewRowState.CurrentRows)

                        If itemView.Count > 0 Then

                            Dim iItem As Integer
                            For iItem = 0 To itemView.Count - 1

                                Dim itemRowView As DataRowView = itemView(iItem)

                                'Get the item node from the test XML.
                                Dim itemNode As Xml.XmlElement = _
                                 TestXml.DocumentElement.SelectSingleNode("Props/Item[@Name='" _
                                 & Convert.ToString(itemRowView.Item("ItemID")) & "']")

                                ' An item missing from the test XML is skipped without error.
                                If Not itemNode Is Nothing Then

                                    'Create an item object that has data for the current item.
                                    Dim itemObject As ItemObject = New ItemObject()

                                    itemObject.ResultXml = ResultXml
                                    itemObject.TestXml = TestXml
                                    itemObject.ItemID = Convert.ToString(itemRowView.Item("ItemID"))

                                    'Get the item node in merged form for the current item.
                                    itemObject.ItemElement = Storage.VELTADORUtility.GetResultElement(itemNode, ResultXml, True)

                                    'Add the item to the items collection.
                                    mcolItems.Add(itemObject)

                                End If

                            Next

                        End If

                    End If

                End If

            End If

            Items = mcolItems

        End Get
    End Property

    ''' <summary>
    ''' Counts the rows in table 0. Valid Index values run from 1 to this Count.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of reporting groups available in
            'this report object.
            '-------------------------------------------------------------

            If TableIsAvailable(0) Then

                Count = mdsEssayResultGroupData.Tables(0).Rows.Count

            Else

                Count = 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Always False, whatever the group data holds.
    ''' </summary>
    Public ReadOnly Property HasChildGroups() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a value that specifies whether the reporting
            'group has items or child groups.
            '-------------------------------------------------------------

            HasChildGroups = False

        End Get
    End Property

    ''' <summary>
    ''' Index is 1-based. A value of 0 or outside 1..Count clears the key and marks the selection
    ''' done, so every field returns its default.
    ''' </summary>
    Public Property Index() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Gets the index of the current reporting group.
            '-------------------------------------------------------------

            Index = mintIndex

        End Get
        Set(ByVal Value As Integer)
            '-------------------------------------------------------------
            'PURPOSE: Sets the current reporting group.
            '-------------------------------------------------------------

            mintIndex = Value
            ' Cleared first so no row of the previous group survives an index that selects
            ' nothing.
            mdvCurrent = Nothing

            If TableIsAvailable(0) Then

                If mintIndex > 0 _
                 AndAlso mintIndex <= mdsEssayResultGroupData.Tables(0).Rows.Count Then

                    ' Index n maps to the row at position n - 1. That row's group name becomes the
                    ' key, and the row is looked up again by name on the next field read.
                    mstrKey = Convert.ToString(mdsEssayResultGroupData.Tables(0).Rows(mintIndex - 1).Item("GroupName"))
                    mblnSelected = False

                Else

                    mstrKey = ""
                    mblnSelected = True

                End If

            Else

                mstrKey = ""
                mblnSelected = True

            End If

            ' Items must be rebuilt for the new group.
            mcolItems = Nothing
            mdvCurrent = Nothing

        End Set
    End Property

    Public Property Key() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Gets the key of the current reporting group.
            '-------------------------------------------------------------

            Key = mstrKey

        End Get
        Set(ByVal Value As String)
            '-------------------------------------------------------------
            'PURPOSE: Sets the current reporting group.
            '-------------------------------------------------------------

            If String.IsNullOrEmpty(mstrKey) OrElse Not mstrKey.Equals(Value, StringComparison.Ordinal) Then

                ' Setting the same non-empty key again keeps the current row and the items cache.
                ' Setting Key does not change Index, so afterwards Index may name a different
                ' group.
                mstrKey = Value
                mdvCurrent = Nothing
                mblnSelected = False
                mcolItems = Nothing

                ' An empty or Nothing key skips the lookup, and the fields then return their
                ' defaults.
                If Not mstrKey Is Nothing _
                 AndAlso mstrKey.Length <> 0 _
                 AndAlso TableIsAvailable(0) Then

                    Dim view As DataView = _
                     New DataView(mdsEssayResultGroupData.Tables(0) _
                     , "GroupName = '" & Replace(mstrKey, "'", "''") & "'" _
                     , "" _
                     , DataViewRowState.CurrentRows)

                    If view.Count > 0 Then
                        mdvCurrent = view(0)
                    Else
                        mdvCurrent = Nothing
                    End If

                    mblnSelected = True

                End If

            End If

        End Set
    End Property

    Public ReadOnly Property GroupType() As Short
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the type of group: 0=Normal, 1=Scenario,
            '2=Reading, -1=Invalid.
            '-------------------------------------------------------------

            If FieldIsAvailable("GroupType") Then

                GroupType = Convert.ToInt16(mdvCurrent.Item("GroupType"))

            Else

                GroupType = -1

            End If

        End Get
    End Property

    Public ReadOnly Property IsForm() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a value that specifies whether the subgroup
            ' is a form.
            '-------------------------------------------------------------

            If FieldIsAvailable("GroupType") Then

                ' Only GroupType 3 counts as a form.
                IsForm = (Convert.ToInt32(mdvCurrent.Item("GroupType")) = 3)

            Else

                IsForm = False

            End If

        End Get
    End Property

    ''' <summary>
    ''' Always True, whatever the group row holds.
    ''' </summary>
    Public ReadOnly Property IsScored() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a value that specifies whether the subgroup
            ' is scored.
            '-------------------------------------------------------------

            IsScored = True

        End Get
    End Property

    ''' <summary>
    ''' ReportID and Name both read GroupName, so they always return the same text.
    ''' </summary>
    Public ReadOnly Property ReportID() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the ReportID of the reporting group.
            '-------------------------------------------------------------

            If FieldIsAvailable("GroupName") Then

                ReportID = Convert.ToString(mdvCurrent.Item("GroupName"))

            Else

                ReportID = String.Empty

            End If

        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the name/ID of the reporting group.
            '-------------------------------------------------------------

            If FieldIsAvailable("GroupName") Then

                Name = Convert.ToString(mdvCurrent.Item("GroupName"))

            Else

                Name = String.Empty

            End If

        End Get
    End Property

	Public ReadOnly Property Description() As String
		Get
			'-------------------------------------------------------------
			'PURPOSE: Returns the Description of the reporting group.
			'-------------------------------------------------------------

            If FieldIsAvailable("Description") Then

                Description = Convert.ToString(mdvCurrent.Item("Description"))

            Else

                Description = String.Empty

            End If
			
		End Get
	End Property

    Public ReadOnly Property TotalSeconds() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the time a student has spent on the group.
            '-------------------------------------------------------------

            If FieldIsAvailable("TotalSeconds") Then

                TotalSeconds = Convert.ToInt32(mdvCurrent.Item("TotalSeconds"))

            Else

                TotalSeconds = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumScorable() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of scored items in the current
            'report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumScorable") Then

                NumScorable = Convert.ToInt32(mdvCurrent.Item("NumScorable"))

            Else

                NumScorable = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumQuestions() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of questions in the current
            'report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumQuestions") Then

                NumQuestions = Convert.ToInt32(mdvCurrent.Item("NumQuestions"))

            Else

                NumQuestions = 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Derived rather than read from a column. For example, 10 questions with 3 incomplete gives 7.
    ''' With NumIncomplete missing it equals NumQuestions.
    ''' </summary>
    Public ReadOnly Property NumComplete() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number complete.
            '-------------------------------------------------------------

            NumComplete = NumQuestions - NumIncomplete

        End Get
    End Property

    Public ReadOnly Property NumIncomplete() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number incomplete.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumIncomplete") Then

                NumIncomplete = Convert.ToInt32(mdvCurrent.Item("NumIncomplete"))

            Else

                NumIncomplete = 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Derived as scorable minus scorable-incomplete. For example, 8 scorable with 2 incomplete
    ''' gives 6.
    ''' </summary>
    Public ReadOnly Property NumScorableComplete() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of scorable items completed.
            '-------------------------------------------------------------

            NumScorableComplete = NumScorable - NumScorableIncomplete

        End Get
    End Property

    Public ReadOnly Property NumScorableIncomplete() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of scorable items not completed.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumScorableIncomplete") Then

                NumScorableIncomplete = Convert.ToInt32(mdvCurrent.Item("NumScorableIncomplete"))

            Else

                NumScorableIncomplete = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumNotVisited() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of not-visited items in this report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumNotVisited") Then

                NumNotVisited = Convert.ToInt32(mdvCurrent.Item("NumNotVisited"))

            Else

                NumNotVisited = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumScorableNotVisited() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of not-visited scorable items in
            'this report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumScorableNotVisited") Then

                NumScorableNotVisited = Convert.ToInt32(mdvCurrent.Item("NumScorableNotVisited"))

            Else

                NumScorableNotVisited = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumScorableSkipped() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of skipped scorable items in the
            'current report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumScorableSkipped") Then

                NumScorableSkipped = Convert.ToInt32(mdvCurrent.Item("NumScorableSkipped"))

            Else

                NumScorableSkipped = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumSkipped() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of skipped items in the current
            'report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumSkipped") Then

                NumSkipped = Convert.ToInt32(mdvCurrent.Item("NumSkipped"))

            Else

                NumSkipped = 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Derived as scorable minus incorrect. For example, 8 scorable with 2 incorrect gives 6. With
    ''' NumIncorrect missing it equals NumScorable.
    ''' </summary>
    Public ReadOnly Property NumCorrect() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number correct.
            '-------------------------------------------------------------

            NumCorrect = NumScorable - NumIncorrect

        End Get
    End Property

    Public ReadOnly Property NumPretest() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of pretest items.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumPretest") Then

                NumPretest = Convert.ToInt32(mdvCurrent.Item("NumPretest"))

            Else

                NumPretest = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumUnscored() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of unscored items in this report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumUnscored") Then

                NumUnscored = Convert.ToInt32(mdvCurrent.Item("NumUnscored"))

            Else

                NumUnscored = 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' A missing or DBNull Pass value reads as "Fail", the same as a stored false.
    ''' </summary>
    Public ReadOnly Property PassFailText() As String
        Get
            If FieldIsAvailable("Pass") Then
                If Convert.ToBoolean(mdvCurrent.Item("Pass")) Then
                    PassFailText = "Pass"
                Else
                    PassFailText = "Fail"
                End If
            Else
                PassFailText = "Fail"
            End If
        End Get
    End Property

    Public ReadOnly Property RawMinScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the raw minimum score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("RawMinScore") Then

                RawMinScore = Convert.ToDouble(mdvCurrent.Item("RawMinScore"))

            Else

                RawMinScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property RawCutScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the raw cut score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("RawCutScore") Then

                RawCutScore = Convert.ToDouble(mdvCurrent.Item("RawCutScore"))

            Else

                RawCutScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property RawMaxScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the raw max score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("RawMaxScore") Then

                RawMaxScore = Convert.ToDouble(mdvCurrent.Item("RawMaxScore"))

            Else

                RawMaxScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property RawScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the raw score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("RawScore") Then

                RawScore = Convert.ToDouble(mdvCurrent.Item("RawScore"))

            Else

                RawScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property MinScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the scaled minimum score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("ScaledMinScore") Then

                MinScore = Convert.ToDouble(mdvCurrent.Item("ScaledMinScore"))

            Else

                MinScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property CutScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the scaled cut score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("ScaledCutScore") Then

                CutScore = Convert.ToDouble(mdvCurrent.Item("ScaledCutScore"))

            Else

                CutScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property MaxScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the scaled Max score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("ScaledMaxScore") Then

                MaxScore = Convert.ToDouble(mdvCurrent.Item("ScaledMaxScore"))

            Else

                MaxScore = 0

            End If

        End Get
    End Property

    Public ReadOnly Property Score() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the scaled score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("ScaledScore") Then

                Score = Convert.ToDouble(mdvCurrent.Item("ScaledScore"))

            Else

                Score = 0

            End If

        End Get
    End Property

    Public ReadOnly Property PercentScore() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percent score of the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("PercentScore") Then

                PercentScore = Convert.ToDouble(mdvCurrent.Item("PercentScore"))

            Else

                PercentScore = 0

            End If
        End Get
    End Property

    Public ReadOnly Property DisplayScore() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the display score for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("DisplayScore") Then

                DisplayScore = Convert.ToString(mdvCurrent.Item("DisplayScore"))

            Else

                DisplayScore = String.Empty

            End If

        End Get
    End Property

    Public ReadOnly Property ScoreText() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the score text for the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("ScoreText") Then

                ScoreText = Convert.ToString(mdvCurrent.Item("ScoreText"))

            Else

                ScoreText = String.Empty

            End If

        End Get
    End Property

	Public ReadOnly Property Val1() As Double
		Get
			'-------------------------------------------------------------
			'PURPOSE: Returns the optional value #1 attached to a group.
			'-------------------------------------------------------------
			
            If FieldIsAvailable("Val1") Then

                Val1 = Convert.ToDouble(mdvCurrent.Item("Val1"))

            Else

                Val1 = 0

            End If

		End Get
	End Property
	
    Public ReadOnly Property Val2() As Double
		Get
			'-------------------------------------------------------------
			'PURPOSE: Returns the optional value #2 attached to a group.
			'-------------------------------------------------------------
			
            If FieldIsAvailable("Val2") Then

                Val2 = Convert.ToDouble(mdvCurrent.Item("Val2"))

            Else

                Val2 = 0

            End If

		End Get
    End Property

    Public ReadOnly Property LetterGrade() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the letter grade of the current report
            'group.
            '-------------------------------------------------------------

            If FieldIsAvailable("LetterGrade") Then

                LetterGrade = Convert.ToString(mdvCurrent.Item("LetterGrade"))

            Else

                LetterGrade = String.Empty

            End If

        End Get
    End Property

    Public ReadOnly Property NumGuessed() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the total number of guessed items in the
            'current report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumGuessed") Then

                NumGuessed = Convert.ToInt32(mdvCurrent.Item("NumGuessed"))

            Else

                NumGuessed = 0

            End If

        End Get
    End Property

    Public ReadOnly Property PercentCorrect() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percentage of completed items that were
            'correct in the current report group.
            '-------------------------------------------------------------

            If NumScorable > 0 Then

                ' Uses the same count as NumCorrect over NumScorable. The ratio is rounded by
                ' Utility.Round before it is scaled to a percentage; for example, 6 of 8 is a
                ' ratio of 0.75, reported as 75.
                PercentCorrect = _
                 Utility.Round(System.Convert.ToDecimal(NumScorable - NumIncorrect) _
                  / System.Convert.ToDecimal(NumScorable), 2, 1) * 100

            Else

                ' When there are no scorable items the result is 0, and no division is made.
                PercentCorrect = 0

            End If

        End Get
    End Property

    Public ReadOnly Property PercentGuessed() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percentage of completed items that were
            'guessed in the current report group.
            '-------------------------------------------------------------

            If NumQuestions > 0 Then

                ' The denominator is every question, not only the guessed or completed ones. For
                ' example, 2 guessed of 10 questions is 0.2, reported as 20.
                PercentGuessed = _
                 Utility.Round(System.Convert.ToDecimal(NumGuessed) _
                  / System.Convert.ToDecimal(NumQuestions), 2, 1) * 100

            Else

                PercentGuessed = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumGuessedAndCorrect() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of items in the report group that
            'were guessed and correct.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumGuessedCorrect") Then

                NumGuessedAndCorrect = Convert.ToInt32(mdvCurrent.Item("NumGuessedCorrect"))

            Else

                NumGuessedAndCorrect = 0

            End If

        End Get
    End Property

    Public ReadOnly Property PercentGuessedAndCorrect() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percentage of completed items that were
            'guessed and correct in the current report group.
            '-------------------------------------------------------------

            If NumQuestions > 0 Then

                ' Also divided by all questions. For example, 1 guessed and correct of 10
                ' questions gives 10.
                PercentGuessedAndCorrect = _
                 Utility.Round(System.Convert.ToDecimal(NumGuessedAndCorrect) _
                  / System.Convert.ToDecimal(NumQuestions), 2, 1) * 100

            Else

                PercentGuessedAndCorrect = 0

            End If

        End Get
    End Property

    Public ReadOnly Property PercentCorrectOfGuessed() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percentage of guessed items that were
            'correct in the current report group.
            '-------------------------------------------------------------

            If NumGuessed > 0 Then

                ' Divided by guessed items only. For example, 1 correct of 2 guessed gives 50.
                PercentCorrectOfGuessed = _
                 Utility.Round(System.Convert.ToDecimal(NumGuessedAndCorrect) _
                  / System.Convert.ToDecimal(NumGuessed), 2, 1) * 100

            Else

                PercentCorrectOfGuessed = 0

            End If

        End Get
    End Property

    Public ReadOnly Property Percentile() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the percentile rank of a student in a
            'range of reporting groups.
            '-------------------------------------------------------------

            If FieldIsAvailable("Percentile") Then

                Percentile = Convert.ToString(mdvCurrent.Item("Percentile"))

            Else

                Percentile = String.Empty

            End If

        End Get
    End Property

    Public ReadOnly Property VisitTime() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the total time spent on the
            'current report group.
            '-------------------------------------------------------------

            If FieldIsAvailable("VisitTime") Then

                VisitTime = Convert.ToInt32(mdvCurrent.Item("VisitTime"))

            Else

                VisitTime = 0

            End If

        End Get
    End Property

    Public ReadOnly Property NumIncorrect() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the NumIncorrect count.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumIncorrect") Then

                NumIncorrect = Convert.ToInt32(mdvCurrent.Item("NumIncorrect"))

            Else

                NumIncorrect = 0

            End If

        End Get
    End Property

    Public ReadOnly Property AverageTimePerQuestion() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the VisitTime per question value.
            '-------------------------------------------------------------

            If NumQuestions > 0 Then
                ' Integer division truncates. For example, a VisitTime of 95000 over 10 questions
                ' is 95000 \ 10000, which gives 9.
                AverageTimePerQuestion = VisitTime \ (NumQuestions * 1000)
            Else
                AverageTimePerQuestion = 0
            End If

        End Get
    End Property

    Public Sub New()
        ' Starting unselected means the first field read looks up the group for whatever key has
        ' been set by then.
        mblnSelected = False
    End Sub

End Class
