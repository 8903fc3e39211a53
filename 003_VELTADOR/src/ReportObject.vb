' Wraps one reporting group of a scoring Report for COM callers, exposing its counts, pass/fail
' flags, score settings and live scores. ResultXml, TestXml and Scoring must be assigned before
' Index or Key, because both setters look the group up through the Report and cache its
' descriptor. Every per-group accessor then reads that descriptor or passes the current index back
' to the Report. Items and Children are built lazily, and child and parent wrappers receive the
' same documents and Report. Properties reads group attributes from the result or test document
' and writes them into the result document.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports VELTADOR.Storage.VELTADORUtility

<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class ReportObject
#Region "Declarations"

    ''' <summary>
    ''' Report ID of the selected group; the Key setter compares against it so that assigning the
    ''' same key again skips a reload.
    ''' </summary>
    Private mstrKey As String
    ''' <summary>
    ''' Position of the group in the Report; the score, display and auxiliary accessors pass it to
    ''' Scoring, so it must stay in step with the group held in mrgtGroup.
    ''' </summary>
    Private mintIndex As Integer = 0
    Private mblnSelected As Boolean = False
    ''' <summary>
    ''' Descriptor of the selected group, fetched by the Index and Key setters; most read-only
    ''' properties return its fields, so they are meaningful only after one of those setters has
    ''' run.
    ''' </summary>
    Private mrgtGroup As Report.ReportingGroupType
    Private mobjScoring As Report
    ''' <summary>
    ''' Lazily built caches for Children and Items; Nothing means not yet built, and both are reset
    ''' to Nothing whenever another group is selected.
    ''' </summary>
    Private mcolChildren As Collection = Nothing
    Private mcolItems As Collection = Nothing

#End Region

#Region "Constructors/Destructor"

    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Internal Properties"

    ''' <summary>
    ''' Result document: Items looks up Props/Item elements under its root element, and the
    ''' Properties setter creates Report and Group elements in it.
    ''' </summary>
    Friend Property ResultXml As xml.XmlDocument

    ''' <summary>
    ''' Test document: Items resolves each item's test element against it, and the Properties getter
    ''' falls back to it when the result has no matching group.
    ''' </summary>
    Friend Property TestXml As xml.XmlDocument

    Public ReadOnly Property Items() As Collection
        Get
            ' Build the collection only if we don't already have it
            If mcolItems Is Nothing Then

                mcolItems = New Collection

                ' With no items, the empty collection is still cached, so later calls skip the
                ' lookup until another group is selected.
                If mrgtGroup.NumItems > 0 Then

                    ' Loop through the items in this group
                    For intIndex As Integer = 1 To mrgtGroup.NumItems

                        ' Fetch the Item element from the Result
                        Dim objItemElementResult = CType(ResultXml.DocumentElement.SelectSingleNode("Props/Item[@Key='" & mrgtGroup.ItemKey(intIndex).ToString & "']"), xml.XmlElement)
                        ' Items that have no element in the result are skipped, so the collection
                        ' can hold fewer entries than NumItems; for example, 5 keys with 2 missing
                        ' yield 3 wrappers.
                        If objItemElementResult IsNot Nothing Then

                            ' Create the wrapper item object.
                            Dim objItem = New ItemObject

                            ' Set the result XML
                            objItem.ResultXml = ResultXml

                            ' Set the test XML
                            objItem.TestXml = TestXml

                            ' Find the equivalent Test element, whether in this form or a linked one.
                            Dim objItemElementTest = GetTestElement(objItemElementResult, TestXml, True)

                            ' The item's Name is its ID. It is set before the element, as a new ID clears the selection.
                            objItem.ItemID = GetAttributeValue(objItemElementTest, "Name", "")
                            objItem.ItemElement = objItemElementTest

                            ' Add the item to the collection
                            mcolItems.Add(objItem)

                        End If

                    Next

                End If

            End If

            Return mcolItems

        End Get
    End Property

    ''' <summary>
    ''' Get a collection of report objects for the child reporting groups of the current group
    ''' </summary>
    ''' <returns>Collection containing child report objects</returns>
    Public ReadOnly Property Children() As Collection
        Get

            ' Build the collection only if we don't already have it
            If mcolChildren Is Nothing Then

                ' Assigned before the loop so that a group with no children also ends up with a
                ' cached, empty collection.
                mcolChildren = New Collection

                Dim objChild As ReportObject
                ' Children are requested from the Report for the current index; the loop below
                ' starts at 1, so element 0 of the returned array is never turned into a wrapper.
                Dim rgtChildren() As Report.ReportingGroupType = mobjScoring.GetReportingGroupChildren(mintIndex, True)

                ' Loop through the scorables in this group
                For intScorableIndex As Integer = 1 To rgtChildren.GetUpperBound(0)

                    ' Set a reference to the current scorable group.
                    With rgtChildren(intScorableIndex)

                        ' Each child gets the same documents and Report as this object; Scoring is
                        ' assigned before Key because the Key setter resolves the index through
                        ' the Report.
                        objChild = New ReportObject

                        objChild.ResultXml = ResultXml
                        objChild.TestXml = TestXml
                        objChild.Scoring = mobjScoring
                        ' Setting Key selects the child's group and clears its caches; the same
                        ' ReportID then keys the collection entry so callers can fetch a child by
                        ' ID, and a repeated ReportID would make Collection.Add throw.
                        objChild.Key = .ReportID

                        ' Add the item to the collection
                        mcolChildren.Add(objChild, .ReportID)

                    End With

                Next

            End If

            Return mcolChildren

        End Get
    End Property

    ''' <summary>
    ''' The scoring report that holds the reporting groups
    ''' </summary>
    Friend Property Scoring() As Report
        Get

            Return mobjScoring

        End Get
        Set(value As Report)

            mobjScoring = value

        End Set
    End Property

#End Region

#Region "Public Properties"

    Public ReadOnly Property Count() As Integer
        Get

            ' Number of reporting groups in the whole Report, not in this group, so every wrapper
            ' on the same Report returns the same value.
            Return mobjScoring.ReportingGroupCount

        End Get
    End Property

    Public ReadOnly Property HasChildGroups() As Boolean
        Get

            ' Read from the group descriptor, so it does not build the Children collection.
            Return (mrgtGroup.NumChildren > 0)

        End Get
    End Property

    Public Function IndexFromOriginal(intIndex As Integer) As Integer

        ' The Report maps an original group index to the current one; this instance's selection is
        ' unchanged.
        Return mobjScoring.GetReportingGroupIndexByOriginalIndex(intIndex)

    End Function

    Public Property Index() As Integer
        Get

            Return mintIndex

        End Get
        Set(value As Integer)

            ' Setting Index requires Scoring to be assigned, since the descriptor and report ID
            ' are read from it right away.
            mintIndex = value

            ' fetch the group type object
            mrgtGroup = mobjScoring.ReportingGroup(mintIndex)

            mstrKey = mrgtGroup.ReportID

            ' The cached collections belong to the previous group and are dropped, so the next
            ' Items or Children call rebuilds them.
            mcolChildren = Nothing
            mcolItems = Nothing

            mblnSelected = False
        End Set
    End Property

    Public Property Key() As String
        Get
            Return mstrKey
        End Get
        Set(value As String)
            Dim strValue As String

            strValue = value

            ' Assigning the key already held does nothing and keeps the cached collections; for
            ' example, setting "G1" twice rebuilds nothing the second time, while an empty key
            ' never takes this shortcut.
            If Not String.IsNullOrEmpty(mstrKey) AndAlso mstrKey.Equals(strValue, StringComparison.Ordinal) Then
                Return
            End If

            mstrKey = value

            ' An empty key leaves mintIndex and mrgtGroup at their previous values, yet the caches
            ' are still cleared below.
            If Not String.IsNullOrEmpty(mstrKey) Then
                mintIndex = mobjScoring.GetReportingGroupIndexByReportID(mstrKey)
                mrgtGroup = mobjScoring.ReportingGroup(mintIndex)
            End If

            mcolChildren = Nothing
            mcolItems = Nothing

            mblnSelected = False
        End Set
    End Property

    Public ReadOnly Property IsForm() As Boolean
        Get

            Return mrgtGroup.IsForm

        End Get
    End Property

    Public ReadOnly Property IsScored() As Boolean
        Get

            Return mrgtGroup.IsScored

        End Get
    End Property


    Public ReadOnly Property ReportID() As String
        Get

            Return mrgtGroup.ReportID

        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get

            Return mrgtGroup.Name

        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get

            Return mrgtGroup.Description

        End Get
    End Property
    Public ReadOnly Property NumScorable() As Integer
        Get

            Return mrgtGroup.TotalScorable

        End Get
    End Property

    Public ReadOnly Property NumQuestions() As Integer
        Get

            Return mrgtGroup.TotalQuestions

        End Get
    End Property

    Public ReadOnly Property NumComplete() As Integer
        Get

            Return mrgtGroup.TotalCompleted

        End Get
    End Property

    Public ReadOnly Property NumIncomplete() As Integer
        Get

            ' Derived rather than stored: 20 questions with 15 complete give 5.
            Return (NumQuestions - NumComplete)

        End Get
    End Property

    Public ReadOnly Property NumScorableComplete() As Integer
        Get

            Return mrgtGroup.TotalScorableCompleted

        End Get
    End Property

    Public ReadOnly Property NumScorableIncomplete() As Integer
        Get

            ' Likewise, 12 scorable with 9 complete give 3.
            Return (NumScorable - NumScorableComplete)

        End Get
    End Property

    Public ReadOnly Property NumNotVisited() As Integer
        Get

            Return mrgtGroup.TotalNotVisited

        End Get
    End Property

    Public ReadOnly Property NumScorableNotVisited() As Integer
        Get

            Return mrgtGroup.TotalScorableNotVisited

        End Get
    End Property

    Public ReadOnly Property NumScorableSkipped() As Integer
        Get
            Return mrgtGroup.TotalScorableSkipped
        End Get
    End Property

    Public ReadOnly Property NumSkipped() As Integer
        Get
            Return mrgtGroup.TotalSkipped
        End Get
    End Property

    Public ReadOnly Property NumCorrect() As Integer
        Get

            ' Computed as the scorable total minus incorrect answers: 10 scorable with 3 incorrect
            ' give 7.
            Return (NumScorable - mrgtGroup.TotalIncorrect)

        End Get
    End Property

    Public ReadOnly Property NumPretest() As Integer
        Get

            Return mrgtGroup.TotalPretest

        End Get
    End Property

    Public ReadOnly Property NumUnscored() As Integer
        Get

            Return mrgtGroup.TotalUnscored

        End Get
    End Property

    Public ReadOnly Property PassFailText() As String
        Get

            ' The text follows the Pass flag alone, so any group whose flag is False reads as
            ' Fail.
            If mrgtGroup.Pass Then
                Return "Pass"
            Else
                Return "Fail"
            End If

        End Get
    End Property

    Public ReadOnly Property Pass() As Boolean
        Get

            Return mrgtGroup.Pass

        End Get
    End Property

    Public ReadOnly Property RawMinScore() As Double
        Get

            Return mrgtGroup.RawMinScore

        End Get
    End Property

    Public ReadOnly Property RawCutScore() As Double
        Get

            Return mrgtGroup.RawCutScore

        End Get
    End Property

    Public ReadOnly Property RawMaxScore() As Double
        Get

            Return mrgtGroup.RawMaxScore

        End Get
    End Property

    Public Property RawScore() As Double
        Get

            ' Score values are read from the Report by index on every call rather than taken from
            ' the cached descriptor.
            Return Scoring.RawScore(mintIndex)

        End Get
        Set(value As Double)
            ' The setter converts the Double to Decimal through ConvertDoubleToDecimal before
            ' storing it in the Report; the other writable score properties follow the same
            ' pattern.
            Scoring.RawScore(mintIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    Public Property StandardError() As Double
        Get

            Return Scoring.StandardError(mintIndex)

        End Get
        Set(value As Double)
            Scoring.StandardError(mintIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    Public ReadOnly Property MinScore() As Double
        Get

            Return mrgtGroup.ScaledMinScore

        End Get
    End Property

    Public ReadOnly Property Mastery() As Boolean
        Get

            Return mrgtGroup.Mastery

        End Get
    End Property

    Public ReadOnly Property CutScore() As Double
        Get

            Return mrgtGroup.ScaledCutScore

        End Get
    End Property

    Public ReadOnly Property MaxScore() As Double
        Get

            Return mrgtGroup.ScaledMaxScore

        End Get
    End Property

    Public Property Score() As Double
        Get

            Return Scoring.ScaledScore(mintIndex)

        End Get
        Set(value As Double)
            Scoring.ScaledScore(mintIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    Public Function GetScaledScore(ByVal rawScore As Double) As Double
        Dim decScore, decPercentScore As Decimal
        Dim decSource As Decimal = Utility.ConvertDoubleToDecimal(rawScore)
        Dim blnExtendedInfo As Boolean

        ' Passes the raw value, together with this group's scoring type, scaling settings, score
        ' bounds and rounding rules, to the Report's Score routine.
        Scoring.Score(decSource, decScore, decPercentScore, blnExtendedInfo, mrgtGroup.ScoringType,
                              mrgtGroup.ScalingMethod, mrgtGroup.ScalingTable, mrgtGroup.RawMinScore, mrgtGroup.RawCutScore, mrgtGroup.RawMaxScore,
                              mrgtGroup.ScaledMinScore, mrgtGroup.ScaledCutScore, mrgtGroup.ScaledMaxScore, mrgtGroup.PercentCutScore,
                              mrgtGroup.AMin, mrgtGroup.BMin, mrgtGroup.AMax, mrgtGroup.BMax, mrgtGroup.Precision, mrgtGroup.RoundingMethod, mrgtGroup.PassFailDetermination)
        ' Only the value in decScore is returned; the percent score and extended-information flag
        ' passed alongside it are not used.
        Return decScore
    End Function

    Public ReadOnly Property PercentScore() As Double
        Get

            Return mrgtGroup.PercentScore

        End Get
    End Property

    Public ReadOnly Property GroupType() As Short
        Get

            Return mrgtGroup.GroupType

        End Get
    End Property

    Public Property DisplayScore() As String
        Get

            Return Scoring.DisplayScore(mintIndex)

        End Get
        Set(value As String)
            Scoring.DisplayScore(mintIndex) = value
        End Set
    End Property

    Public Property ScoreText() As String
        Get

            Return Scoring.ScoreText(mintIndex)

        End Get
        Set(value As String)
            Scoring.ScoreText(mintIndex) = value
        End Set
    End Property

    Public Property Val1() As Double
        Get

            ' Val1 goes through the Report's default indexed property, using the group index.
            Return Scoring(mintIndex)

        End Get
        Set(value As Double)
            Scoring(mintIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    Public Property Val2() As Double
        Get

            Return Scoring.Val2(mintIndex)

        End Get
        Set(value As Double)
            Scoring.Val2(mintIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    Public ReadOnly Property LetterGrade() As String
        Get

            Return mrgtGroup.LetterGrade

        End Get
    End Property

    Public ReadOnly Property NumMarkedForComment() As Integer
        Get

            ' Same count as NumGuessed: both return the group's guessed-item total.
            Return (mrgtGroup.TotalItemsGuessed)

        End Get
    End Property

    Public ReadOnly Property NumGuessed() As Integer
        Get

            Return (mrgtGroup.TotalItemsGuessed)

        End Get
    End Property

    Public ReadOnly Property PercentCorrect() As Double
        Get

            Return mrgtGroup.PercentCorrect

        End Get

    End Property

    Public ReadOnly Property ProbabilityBelowAverage() As Double
        Get

            Return mrgtGroup.ProbabilityBelowAverage

        End Get
    End Property

    Public ReadOnly Property ProbabilityAverage() As Double
        Get

            Return mrgtGroup.ProbabilityAverage

        End Get
    End Property

    Public ReadOnly Property ProbabilityAboveAverage() As Double
        Get

            Return mrgtGroup.ProbabilityAboveAverage

        End Get
    End Property

    Public ReadOnly Property ProbabilityExcellent() As Double
        Get

            Return mrgtGroup.ProbabilityExcellent

        End Get
    End Property

    Public ReadOnly Property PercentGuessed() As Double
        Get

            Dim dblPercentGuessed As Double
            If mrgtGroup.TotalQuestions > 0 Then
                ' The ratio is rounded to two decimal places before it is scaled to a percentage,
                ' so 7 guessed of 30 questions gives 0.2333, rounded to 0.23 and returned as 23;
                ' with no questions the result is 0 instead of a division by zero.
                dblPercentGuessed = Utility.Round(System.Convert.ToDecimal(mrgtGroup.TotalItemsGuessed) / System.Convert.ToDecimal(mrgtGroup.TotalQuestions), 2D, 1) * System.Convert.ToDecimal(100)
            Else
                dblPercentGuessed = 0.0
            End If

            Return dblPercentGuessed

        End Get
    End Property

    Public ReadOnly Property NumGuessedAndCorrect() As Integer
        Get

            Return mrgtGroup.TotalItemsGuessedAndCorrect

        End Get
    End Property

    Public ReadOnly Property PercentGuessedAndCorrect() As Double
        Get

            Dim dblPercentGuessedAndCorrect As Double
            If mrgtGroup.TotalQuestions > 0 Then
                ' Same shape, using guessed-and-correct items over all questions: 4 of 30 give
                ' 0.13, returned as 13.
                dblPercentGuessedAndCorrect = Utility.Round(System.Convert.ToDecimal(mrgtGroup.TotalItemsGuessedAndCorrect) / System.Convert.ToDecimal(mrgtGroup.TotalQuestions), 2D, 1) * System.Convert.ToDecimal(100)
            Else
                dblPercentGuessedAndCorrect = 0.0
            End If

            Return dblPercentGuessedAndCorrect
        End Get
    End Property

    Public ReadOnly Property PercentCorrectOfGuessed() As Double
        Get

            Dim dblPercentCorrectOfGuessed As Double
            If mrgtGroup.TotalItemsGuessed > 0 Then
                ' Here the denominator is the guessed count, so 4 correct of 7 guessed give 0.57,
                ' returned as 57; with no guessed items the result is 0.
                dblPercentCorrectOfGuessed = Utility.Round(System.Convert.ToDecimal(mrgtGroup.TotalItemsGuessedAndCorrect) / System.Convert.ToDecimal(mrgtGroup.TotalItemsGuessed), 2D, 1) * 100D
            Else
                dblPercentCorrectOfGuessed = 0.0
            End If

            Return dblPercentCorrectOfGuessed

        End Get

    End Property

    Public ReadOnly Property Percentile() As String
        Get

            Return mrgtGroup.Percentile

        End Get
    End Property

    Public ReadOnly Property VisitTime() As Integer
        Get

            Return mrgtGroup.VisitTime

        End Get
    End Property

    Public ReadOnly Property NumIncorrect() As Integer
        Get

            Return mrgtGroup.TotalIncorrect

        End Get
    End Property

    Public ReadOnly Property AverageTimePerQuestion() As Integer
        Get

            If mrgtGroup.TotalQuestions > 0 Then
                ' Integer division by questions times 1000 truncates: a VisitTime of 95000 over 10
                ' questions gives 95000 \ 10000 = 9.
                Return (mrgtGroup.VisitTime \ (mrgtGroup.TotalQuestions * 1000))
            Else
                Return 0
            End If

        End Get
    End Property

    Public ReadOnly Property Parent() As ReportObject
        Get
            ' A new wrapper is built on every call instead of being cached; the initializer sets
            ' Scoring before Key so the key lookup can use the Report, and a group with an empty
            ' ParentID yields Nothing.
            If ParentID.Length <> 0 Then
                Return New ReportObject With {
                    .ResultXml = ResultXml,
                    .TestXml = TestXml,
                    .Scoring = mobjScoring,
                    .Key = ParentID
                }
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default member, so obj(2) reads or writes auxiliary score 2 of this group through the
    ''' Report; the value is converted to Decimal when it is set.
    ''' </summary>
    Default Public Property AuxScore(ByVal auxScoreIndex As Integer) As Double
        Get

            Return Scoring.AuxScore(mintIndex, auxScoreIndex)

        End Get
        Set(value As Double)
            Scoring.AuxScore(mintIndex, auxScoreIndex) = ConvertDoubleToDecimal(value)
        End Set
    End Property

    ''' <summary>
    ''' A Group-level property.  Special case properites are handled here.
    ''' </summary>
    ''' <param name="propertyName">Name of the group attribute</param>
    ''' <returns>Property Value</returns>
    Public Property Properties(propertyName As String) As String
        Get

            ' A group-level property.
            Dim objGroupElementResult = CType(ResultXml.SelectSingleNode("Result/Report/Group[@Name='" & mrgtGroup.ReportID & "']"), xml.XmlElement)
            ' The query starts at the document node, so the root element must be named Result; a
            ' found group without the attribute yields an empty string.
            If objGroupElementResult IsNot Nothing Then
                Return GetAttributeValue(objGroupElementResult, propertyName, "")

            Else
                ' A group-level property.
                Dim objGroupElementTest = CType(TestXml.SelectSingleNode("Result/Report/Group[@Name='" & mrgtGroup.ReportID & "']"), xml.XmlElement)
                ' The test document is consulted only when the result has no group with this
                ' report ID; if neither document has one, the value is empty.
                If objGroupElementTest IsNot Nothing Then
                    Return GetAttributeValue(objGroupElementTest, propertyName, "")

                Else
                    Return ""

                End If

            End If

        End Get

        Set(value As String)

            ' The setter writes only to the result document, which the getter checks first, so a
            ' written value is what later reads return.
            Dim objReportElementResult = CType(ResultXml.SelectSingleNode("Result/Report"), xml.XmlElement)
            If objReportElementResult Is Nothing Then
                objReportElementResult = ResultXml.CreateElement("Report")
                ' The Report element is created under the root when absent, so the first write on
                ' a bare result document builds Report and Group before setting the attribute.
                ResultXml.DocumentElement.AppendChild(objReportElementResult)
            End If

            Dim objGroupElementResult As xml.XmlElement = CType(objReportElementResult.SelectSingleNode("Group[@Name='" & mrgtGroup.ReportID & "']"), xml.XmlElement)
            If objGroupElementResult Is Nothing Then

                ' Create the group
                objGroupElementResult = ResultXml.CreateElement("Group")
                ' The new group is named by ReportID, the same attribute the getter matches on, so
                ' later reads find it.
                SetAttributeValue(objGroupElementResult, "Name", mrgtGroup.ReportID)
                objReportElementResult.AppendChild(objGroupElementResult)
            End If

            ' Set the value.
            SetAttributeValue(objGroupElementResult, propertyName, value)

        End Set

    End Property

    Public ReadOnly Property ParentID() As String
        Get
            ' Parent relies on this value; an empty string marks a group with no parent.
            Return mrgtGroup.ParentID
        End Get
    End Property

#End Region

End Class
