' Exposes one dynamic break of a test to COM clients by reading two XML elements: a result element
' that holds answered items and timing attributes, and a test element that holds the name and
' description. Counts come from handing XPath-style queries to
' Storage.VELTADORUtility.CountChildElementsMatchingQuery against the result element. Most counts
' are cached in private fields after the first read, so the percentages built from them reuse the
' same numbers. Question numbers come from walking the result element's child tree, and the
' default Properties accessor reads from the result element and then the test element, but writes
' only to the result element. DynamicBreak is a plain holder whose timing getters split a
' millisecond value, and ItemClassification parses one encoded "name:value,value" string into a
' name and two keyed collections.
Imports System.Runtime.InteropServices
Imports System.Xml

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class DynamicBreakSectionObject
    ''' <summary>
    ''' Held weakly so this object does not keep its Navigator alive; the field must be assigned
    ''' before NavigatorObject is read, and Target is Nothing once the navigator has been collected.
    ''' </summary>
    Friend WeakNavigator As WeakReference
    Private ReadOnly Property NavigatorObject() As Navigator
        Get
            Return DirectCast(WeakNavigator.Target, Navigator)
        End Get
    End Property
    ''' <summary>
    ''' The result element is the source of counts, timing and written properties, while the test
    ''' element supplies only Name, Description and fallback property values.
    ''' </summary>
    Friend DynamicBreakResultElement As XmlElement
    Friend DynamicBreakTestElement As XmlElement

    ''' <summary>
    ''' Method to get the number of items in the dynamic break
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts every item with OT=4 and a Seq attribute, with no scorable filter; it is
            ' recomputed on each read, while NumCountable runs the same query but caches the
            ' result.
            Return Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq]")
        End Get
    End Property

    Public ReadOnly Property MaxTime() As String
        Get
            ' Parsing to Int32 and back normalises the attribute text, so "0500" comes back as
            ' "500" and a missing attribute gives "0"; non-numeric text makes Convert.ToInt32
            ' throw FormatException.
            Return Convert.ToString(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(DynamicBreakResultElement, "MaxTime", "0")))
        End Get
    End Property

    Public ReadOnly Property MinTime() As String
        Get
            Return Convert.ToString(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(DynamicBreakResultElement, "MinTime", "0")))
        End Get
    End Property

    Public ReadOnly Property TimeUsedHoursMinutes() As String
        Get
            ' Time used is MaxTime minus TimeRemaining in milliseconds, so MaxTime 3600000 with
            ' TimeRemaining 600000 passes 3000000 to GetTimeFromMilliseconds; a missing
            ' TimeRemaining counts as zero, making the whole maximum appear used.
            Return Storage.VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(DynamicBreakResultElement, "MaxTime", "0")) - Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(DynamicBreakResultElement, "TimeRemaining", "0"))).ToString()
        End Get
    End Property

    Public ReadOnly Property TimeRemaining() As String
        Get
            Return Storage.VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(Storage.VELTADORUtility.GetAttributeValue(DynamicBreakResultElement, "TimeRemaining", "0"))).ToString()
        End Get
    End Property

    ''' <summary>
    ''' Variance, StandardError and Ability return fixed values and read neither XML element.
    ''' </summary>
    Public ReadOnly Property Variance() As Double
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property StandardError() As Double
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Ability() As Double
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Name and Description come from the test element and default to an empty string when
            ' the attribute is absent.
            Return Storage.VELTADORUtility.GetAttributeValue(DynamicBreakTestElement, "Name", "")
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Storage.VELTADORUtility.GetAttributeValue(DynamicBreakTestElement, "Description", "")
        End Get
    End Property

    Private _countItems As Integer = -1

    ''' <summary>
    ''' Gets the number of scorable items in the dynamic break
    ''' </summary>
    Public ReadOnly Property NumScorable() As Integer
        Get
            ' -1 marks a count not yet computed; once set, the value is kept for this object's
            ' lifetime, so later changes to the result element are not reflected.
            If _countScorable = -1 Then
                ' Scorable items are counted items (OT=4 with Seq) whose PT, Tut, Svy and US flags
                ' are each absent or zero.
                _countScorable = Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and (not(@PT) or @PT=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and (not(@US) or @US=0)]")
            End If
            Return _countScorable
        End Get
    End Property

    Private _countQuestions As Integer = -1

    Private _countScorable As Integer = -1

    ''' <summary>
    ''' Gets the number of countable items in the dynamic break
    ''' </summary>
    Public ReadOnly Property NumCountable() As Integer
        Get
            If _countQuestions = -1 Then
                ' Backs both NumCountable and the divisor of the marked-item percentages.
                _countQuestions = Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq]")
            End If
            Return _countQuestions
        End Get
    End Property

    Private _countCorrect As Integer = -1

    ''' <summary>
    ''' Gets the number of correct items in the section
    ''' </summary>
    Public ReadOnly Property NumCorrect() As Integer
        Get
            If _countCorrect = -1 Then
                ' Uses the same scorable filter as NumScorable plus Correct=1, so NumCorrect can
                ' never exceed NumScorable and PercentCorrect stays within 0 to 100.
                _countCorrect = Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement,
                    "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and " &
                    "(not(@PT) or @PT=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and (not(@US) or @US=0) and @Correct=1]")
            End If
            Return _countCorrect
        End Get
    End Property

    Private _countGuessed As Integer = -1

    ''' <summary>
    ''' Gets the number of items marked for review and answered correctly
    ''' </summary>
    Public ReadOnly Property NumGuessed() As Integer
        Get
            If _countGuessedCorrect = -1 Then
                ' Counts scorable items that have both Marked=1 and Correct=1, cached in
                ' _countGuessedCorrect.
                _countGuessedCorrect = Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement,
                    "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and " &
                    "(not(@PT) or @PT=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and (not(@US) or @US=0) and @Marked=1 and @Correct=1]")
            End If
            Return _countGuessedCorrect
        End Get
    End Property

    Private _countGuessedCorrect As Integer = -1

    ''' <summary>
    ''' Gets the percent of countable items marked for review and answered correctly
    ''' </summary>
    Public ReadOnly Property PercentGuessed() As Double
        Get
            If NumCountable > 0 Then
                ' Divides by NumCountable rather than NumScorable, so non-scorable counted items
                ' dilute this percentage; 2 such items out of 10 counted gives a ratio of 0.2 and
                ' a result of 20.
                Return CDbl(Utility.Round(Convert.ToDecimal(NumGuessed) / Convert.ToDecimal(NumCountable), 2, 1) * 100D)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of items marked for review
    ''' </summary>
    Public ReadOnly Property NumGuessedAndCorrect() As Integer
        Get
            If _countGuessed = -1 Then
                ' Counts scorable items with Marked=1 regardless of correctness, cached in
                ' _countGuessed; every item NumGuessed counts is also counted here.
                _countGuessed = Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement,
                    "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and " &
                    "(not(@PT) or @PT=0) and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0) and (not(@US) or @US=0) and @Marked=1]")
            End If
            Return _countGuessed
        End Get
    End Property

    ''' <summary>
    ''' Gets the percent correct within the section
    ''' </summary>
    Public ReadOnly Property PercentCorrect() As Double
        Get
            If NumScorable > 0 Then
                ' Computed as one minus the wrong fraction: with 8 scorable and 6 correct, 1 - 2/8
                ' = 0.75, which goes through Utility.Round and is then multiplied by 100 to give
                ' 75. Zero scorable items returns 0 instead of dividing by zero.
                Return CDbl(Utility.Round(1D - (Convert.ToDecimal(NumScorable - NumCorrect) / Convert.ToDecimal(NumScorable)), 2, 1) * 100D)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the percent of countable items marked for review
    ''' </summary>
    Public ReadOnly Property PercentGuessedAndCorrect() As Double
        Get
            If NumCountable > 0 Then
                ' Uses the same countable divisor as PercentGuessed; 3 marked out of 12 counted is
                ' 0.25, giving 25.
                Return CDbl(Utility.Round(Convert.ToDecimal(NumGuessedAndCorrect) / Convert.ToDecimal(NumCountable), 2, 1) * 100D)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the ratio of NumGuessed to NumGuessedAndCorrect as a percent
    ''' </summary>
    Public ReadOnly Property PercentCorrectOfGuessed() As Double
        Get
            ' The divisor here is NumGuessedAndCorrect, so that is the count checked against zero.
            If NumGuessedAndCorrect > 0 Then
                ' Marked-and-correct over all marked scorable items, so 3 of 4 gives 75; because
                ' NumGuessed counts a subset of NumGuessedAndCorrect, the result is at most 100.
                Return CDbl(Utility.Round(Convert.ToDecimal(NumGuessed) / Convert.ToDecimal(NumGuessedAndCorrect), 2, 1) * 100D)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Finds the first question number in the navigator group tree
    ''' </summary>
    ''' <param name="parentGroup">The group element</param>
    ''' <returns>The first question number or zero if no questions (items) were found</returns>
    Private Function FirstQuestionNumber(ByVal parentGroup As XmlElement) As Integer
        ' Children are visited in document order, so the first qualifying item, or the first
        ' nonzero result from a nested Group, wins.
        Dim children As IEnumerator = Storage.VELTADORUtility.GetChildren(parentGroup).GetEnumerator()
        Dim location As Integer = 0
        While children.MoveNext()
            Dim e As XmlElement = CType(children.Current, XmlElement)
            ' Group elements are searched recursively; other elements qualify only when CountMe is
            ' exactly the text "1" (absent counts as "1") and OT is exactly "4". This is a string
            ' comparison, not the numeric one the XPath queries use.
            If e.Name = "Group" Then
                location = FirstQuestionNumber(e)
            ElseIf Storage.VELTADORUtility.GetAttributeValue(e, "CountMe", "1") = "1" AndAlso Storage.VELTADORUtility.GetAttributeValue(e, "OT", "0") = "4" Then
                ' A Seq that is missing, "0" or not an integer leaves location at 0, so the search
                ' moves on to the next sibling.
                If Not Integer.TryParse(Storage.VELTADORUtility.GetAttributeValue(e, "Seq", "0"), location) Then
                    location = 0
                End If
            Else
                'Skip items not counted in COUNTME
            End If
            ' Stops at the first positive sequence number; a zero from a group or a skipped
            ' element keeps the loop going.
            If location > 0 Then Exit While
        End While
        Return location
    End Function

    Public Function FirstQuestionNumber() As Integer
        ' With no result element there is nothing to search, so 0 is returned, the same value used
        ' when no items are found.
        If DynamicBreakResultElement IsNot Nothing Then
            Return FirstQuestionNumber(DynamicBreakResultElement)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Finds the last question number in the navigator group tree
    ''' </summary>
    ''' <param name="parentGroup">The group element</param>
    ''' <returns>The last question number or zero if no questions (items) were found</returns>
    Private Function LastQuestionNumber(ByVal parentGroup As XmlElement) As Integer
        ' Mirrors FirstQuestionNumber but walks children by index from last to first, recursing
        ' into groups the same way, so the last qualifying item in document order is found.
        Dim children As XmlNodeList = Storage.VELTADORUtility.GetChildren(parentGroup)
        Dim location As Integer = 0
        For count As Integer = children.Count - 1 To 0 Step -1
            Dim e As XmlElement = CType(children(count), XmlElement)
            If e.Name = "Group" Then
                location = LastQuestionNumber(e)
            ElseIf Storage.VELTADORUtility.GetAttributeValue(e, "CountMe", "1") = "1" AndAlso Storage.VELTADORUtility.GetAttributeValue(e, "OT", "0") = "4" Then
                If Not Integer.TryParse(Storage.VELTADORUtility.GetAttributeValue(e, "Seq", "0"), location) Then
                    location = 0
                End If
            Else
                'Skip items not counted in COUNTME
            End If
            ' Uses the same stop rule as the forward search: the first positive Seq met going
            ' backwards is the last question number.
            If location > 0 Then Exit For
        Next
        Return location
    End Function

    Public Function LastQuestionNumber() As Integer
        If DynamicBreakResultElement IsNot Nothing Then
            Return LastQuestionNumber(DynamicBreakResultElement)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the number of items visited (or possible depending on user sett) in the dynamic break
    ''' </summary>
    Public Function CountPossibleItems() As Integer
        If DynamicBreakResultElement IsNot Nothing Then
            ' Unlike the other counts, this does not require Seq and filters on CountMe and
            ' NoNavigation instead. It excludes items whose CountMe is anything but 1 or whose
            ' NoNavigation is nonzero, and it is not cached.
            Return Storage.VELTADORUtility.CountChildElementsMatchingQuery(DynamicBreakResultElement,
                "Result/Props/Item[@Parent='%parent%' and @OT=4 and (not(@CountMe) or @CountMe=1) and (not(@NoNavigation) or @NoNavigation=0)]")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the value of the named property
    ''' </summary>
    Default Public Property Properties(ByVal propertyName As String) As String
        Get
            ' Lookup order is the result element first, then the test element. The fallback
            ' happens only when the attribute is absent, so an empty attribute on the result
            ' element hides the test element's value. Nothing is returned when neither element has
            ' the attribute.
            Dim value As String = Nothing
            If DynamicBreakResultElement IsNot Nothing Then
                Dim propertyNode As XmlAttribute = DynamicBreakResultElement.GetAttributeNode(propertyName)
                If propertyNode IsNot Nothing Then
                    value = propertyNode.Value
                End If
            End If
            If value Is Nothing AndAlso DynamicBreakTestElement IsNot Nothing Then
                Dim propertyNode As XmlAttribute = DynamicBreakTestElement.GetAttributeNode(propertyName)
                If propertyNode IsNot Nothing Then
                    value = propertyNode.Value
                End If
            End If
            Return value
        End Get
        Set(value As String)
            ' Writes go only to the result element, so after a set the getter returns the new
            ' value even when the test element holds a different one.
            Storage.VELTADORUtility.SetAttributeValue(DynamicBreakResultElement, propertyName, value)
        End Set
    End Property

End Class

''' <summary>
''' Plain holder for a break's display data; every setter except NumberOfItems is Friend, so outside
''' the assembly only the item count can be changed.
''' </summary>
Public Class DynamicBreak
    Private _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Friend Set(value As String)
            _description = value
        End Set
    End Property

    Private _numberOfItems As Integer
    Public Property NumberOfItems As Integer
        Get
            Return _numberOfItems
        End Get
        Set(value As Integer)
            _numberOfItems = value
        End Set
    End Property

    Private _inSection As Boolean
    Public Property InSection As Boolean
        Get
            Return _inSection
        End Get
        Friend Set(value As Boolean)
            _inSection = value
        End Set
    End Property

    Private _wasVisited As Boolean
    Public Property WasVisited As Boolean
        Get
            Return _wasVisited
        End Get
        Friend Set(value As Boolean)
            _wasVisited = value
        End Set
    End Property

    Private _maxTime As Integer
    Public Property MaxTime As Integer
        Get
            Return _maxTime
        End Get
        Friend Set(value As Integer)
            _maxTime = value
        End Set
    End Property

    Private _isBreakItem As Boolean
    Public Property IsBreakItem As Boolean
        Get
            Return _isBreakItem
        End Get
        Friend Set(value As Boolean)
            _isBreakItem = value
        End Set
    End Property

    ''' <summary>
    ''' Each getter passes _maxTime, treated as milliseconds, to ConvertMilliSeconds and returns one
    ''' part, so reading hours, minutes and seconds makes three separate conversions.
    ''' </summary>
    Public ReadOnly Property MaxTimeHours As Integer
        Get
            Dim hours, minutes, seconds As Integer
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime, hours, minutes, seconds)
            Return hours
        End Get
    End Property

    Public ReadOnly Property MaxTimeMinutes As Integer
        Get
            Dim hours, minutes, seconds As Integer
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime, hours, minutes, seconds)
            Return minutes
        End Get
    End Property

    Public ReadOnly Property MaxTimeSeconds As Integer
        Get
            Dim hours, minutes, seconds As Integer
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime, hours, minutes, seconds)
            Return seconds
        End Get
    End Property

    Public ReadOnly Property SelfPacedMaxTimeHours As Integer
        Get
            Dim hours, minutes, seconds As Integer
            ' The self-paced limit is four times the maximum, so 900000 ms becomes 3600000 ms.
            ' With Integer overflow checks on, a _maxTime above 536870911 makes the multiply throw
            ' OverflowException.
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime * 4, hours, minutes, seconds)
            Return hours
        End Get
    End Property

    Public ReadOnly Property SelfPacedMaxTimeMinutes As Integer
        Get
            Dim hours, minutes, seconds As Integer
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime * 4, hours, minutes, seconds)
            Return minutes
        End Get
    End Property

    Public ReadOnly Property SelfPacedMaxTimeSeconds As Integer
        Get
            Dim hours, minutes, seconds As Integer
            Storage.VELTADORUtility.ConvertMilliSeconds(_maxTime * 4, hours, minutes, seconds)
            Return seconds
        End Get
    End Property

End Class

<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)>
Public Class ItemClassification
    ''' <summary>
    ''' Expects text of the form name:code,~value; for example "Topic:~Algebra,G7%2C8" gives Name
    ''' "Topic", Values holding "Algebra" and IndexCodes holding "G7,8".
    ''' </summary>
    Public Sub New(ByVal ClassificationString As String)
        ' Without a colon, IndexOf returns -1 and Substring(0, -1) throws
        ' ArgumentOutOfRangeException, so the input must contain one; only the first colon
        ' separates the name.
        Dim colonIndex As Integer = ClassificationString.IndexOf(":", StringComparison.Ordinal)
        _name = ClassificationString.Substring(0, colonIndex)
        ' %3A and %3B are decoded before splitting, while %2C and %7E are decoded per token
        ' afterwards, so an encoded comma survives the split on literal commas. Distinct removes
        ' repeated tokens before that per-token decoding.
        For Each value As String In ClassificationString.Substring(colonIndex + 1).Replace("%3A", ":").Replace("%3B", ";").Split((",").ToCharArray()).Distinct().ToArray()
            ' The leading tilde is tested on the raw token, so a token starting with an encoded
            ' %7E stays an index code and decodes to text beginning with a tilde.
            If value.StartsWith("~", StringComparison.Ordinal) Then
                Dim x As String = value.Substring(1).Replace("%2C", ",").Replace("%7E", "~")
                ' Each entry is added with itself as its key. Collection keys ignore case, so two
                ' tokens that differ only in case, or that decode to the same text, make Add throw
                ' ArgumentException.
                _values.Add(x, x, Nothing, Nothing)
            Else
                Dim x As String = value.Replace("%2C", ",").Replace("%7E", "~")
                _indexCodes.Add(x, x, Nothing, Nothing)
            End If
        Next
    End Sub

    Private ReadOnly _name As String
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Private ReadOnly _values As New Collection
    Public ReadOnly Property Values As Collection
        Get
            Return _values
        End Get
    End Property

    Private ReadOnly _indexCodes As New Collection
    Public ReadOnly Property IndexCodes As Collection
        Get
            Return _indexCodes
        End Get
    End Property

End Class
