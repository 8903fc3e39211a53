' Builds, stores and grades the reporting structure of a test result. The structure is two
' parallel hierarchies, reporting groups and sections, each an array of ReportingGroupType entries
' plus an array of item links that tie item keys to their parent entries. The hierarchy comes from
' a versioned byte blob. BuildReportingGroupDataFromXML produces it from definition XML,
' SetReportingData supplies it, or GetReportingData finds it in the web cache or loads it through
' Utility.GetTest. On first use the setup methods parse the blob, pass every Props/Item element of
' the navigator's result XML through ApplyReportingGroupData to accumulate per-group totals, and
' run GradeReportingGroups to scale, grade and pass or fail each entry. SubmitReportingGroups also
' renders the graded entries as RG elements and saves them through the storage object.
#Region "Namespace Imports"

Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Xml

Imports BRIDATOR.Data
Imports ITS.Scripting
Imports BRIDATOR.Utilities
Imports VELTADOR.Storage

Imports ScoreLib = VELTADOR.Renvivik

#End Region

''' <summary>
''' Groups and sections use index 0 as a root entry whose children are the top-level entries. Real
''' entries occupy 1 up to the matching count field, and 0 is also the not-found result of every
''' index lookup. Lookups assume that group entries are ordered by ReportID and item links by Key,
''' because GetGroupIndex and GetItemIndex are binary searches.
''' </summary>
Public Class Report


#Region "Constructors"

    ''' <summary>
    ''' Nothing is initialised here apart from the field initialisers, which capture the current
    ''' request context. WeakNavigator must be assigned before any member that reaches
    ''' NavigatorObject, and every setup path does reach it.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Declares"

    ''' <summary>
    ''' Holds the owning navigator weakly, so the report does not keep it alive. NavigatorObject
    ''' reads its Target, which is Nothing once the navigator has been collected, so the caller must
    ''' keep the navigator referenced for as long as the report is used.
    ''' </summary>
    Friend WeakNavigator As WeakReference

    Private mstrSource As String

    Private mstrDescription As String

    ''' <summary>
    ''' Reporting groups, indexed 1..mlngNumGroups, with entry 0 as the root. GetGroupIndex searches
    ''' this array by ReportID, so it must stay ordered by ReportID whenever entries are added;
    ''' ImportReportingGroups re-sorts it for that reason.
    ''' </summary>
    Friend mrgtGroups() As ReportingGroupType
    ''' <summary>
    ''' Item-to-group links, indexed 1..mlngNumItems. GetItemIndex binary-searches them by Key,
    ''' which is why AddItem and ImportReportingGroups re-sort them after appending.
    ''' </summary>
    Friend mrgtItems() As ReportingItemType
    ''' <summary>
    ''' The section hierarchy and its item links. They are parsed from the second half of the same
    ''' blob with the same layout as groups and items, but SetupSections fills and grades them
    ''' separately from the groups.
    ''' </summary>
    Friend mrgtSections() As ReportingGroupType
    Friend mrgtSectionItems() As ReportingItemType
    ''' <summary>
    ''' Serialized reporting data in the layout written by GetDataFromReportingGroupsAndItems; only
    ''' the setup and scoring paths read it.
    ''' </summary>
    Private mbytReportingData() As Byte
    ''' <summary>
    ''' True when the bytes were handed in and must be kept: through SetReportingData, through
    ''' BuildReportingGroupDataFromXML, or by SetupAll for the length of its run. When False, each
    ''' setup fetches the bytes, parses them and then sets the field back to Nothing, so the blob is
    ''' not held after setup.
    ''' </summary>
    Private mblnReportingData As Boolean
    ''' <summary>
    ''' The four counts are the highest used index of their arrays, not their lengths; each array
    ''' has count + 1 elements because index 0 is reserved. A group count of zero is also how
    ''' ScoreReportingGroups decides that groups have not been parsed yet.
    ''' </summary>
    Friend mlngNumGroups As Integer
    Friend mlngNumItems As Integer
    Friend mlngNumSections As Integer
    Friend mlngNumSectionItems As Integer
    ''' <summary>
    ''' Set once the matching setup has finished; the lazy accessors test these flags before doing
    ''' any work.
    ''' </summary>
    Private mblnReportingGroupsSetup As Boolean
    Private mblnSectionsSetup As Boolean
    ''' <summary>
    ''' Re-entrancy guards held while a setup or submit is running. They stop a lazy accessor
    ''' reached from inside the parsing or grading from starting the same setup again.
    ''' SubmitReportingGroups shares the groups guard with SetupReportingGroups, so neither can
    ''' start while the other runs.
    ''' </summary>
    Private mblnSettingUpReportingGroups As Boolean = False
    Private mblnSettingUpSections As Boolean = False
    ''' <summary>
    ''' Array position of the entry with GroupType 0, or -1 until the parser sees one. When a second
    ''' such entry appears, the parser demotes the earlier one to GroupType 9, so this holds the
    ''' last one read. ImportReportingGroups remaps it after sorting.
    ''' </summary>
    Private mintGroupType0Index As Integer = -1
    ''' <summary>
    ''' Set by SetAdaptiveFlag from the Adaptive attribute of the result root. When True, an
    ''' adaptive group only turns completed items into responses; the raw scores of incomplete items
    ''' are added to RawScore instead.
    ''' </summary>
    Private mblnIsAdaptiveForm As Boolean = False
    ''' <summary>
    ''' Captured from the current request when the report is constructed. It is Nothing outside a
    ''' request, and then GetReportingData skips the cache and loads through Utility.GetTest.
    ''' </summary>
    Private mobjContext As HttpContext = HttpContext.Current


#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Per-item values read by FillReportItemData from one Props/Item element, then passed ByRef up
    ''' the group chain by ApplyReportingGroupData. Flag fields hold 0 or 1. The caller sets
    ''' SequenceOrder and DifficultyOrder for each parent link, and they are reset to -1 once the
    ''' status character is written, so ancestors do not write it again.
    ''' </summary>
    <Serializable()> _
    Public Structure ReportItemData


        ''' <summary>
        ''' Only value 4 makes an item count as a question in ApplyReportingGroupData; any other
        ''' value only adds to TotalItems and CloneCount.
        ''' </summary>
        Dim ObjectType As Integer
        Dim Diagnostic As Integer

        Dim Completed As Integer
        Dim Marked As Integer
        Dim MarkedForComment As Integer
        Dim Correct As Integer
        Dim Pretest As Integer
        Dim Survey As Integer
        Dim Tutorial As Integer
        Dim VisitTime As Integer
        ''' <summary>
        ''' RawMaxScore defaults to 1 when the MXS attribute is absent, so an unweighted item adds 1
        ''' to a computed maximum.
        ''' </summary>
        Dim RawScore As Decimal
        Dim RawMaxScore As Decimal
        Dim NumVisits As Integer
        Dim Unanswered As Integer
        Dim Unscored As Integer
        ''' <summary>
        ''' The fields from Difficulty through the probabilities, plus TotalSteps and Steps, are
        ''' filled only when the item element has a Diff attribute; otherwise they stay 0.
        ''' </summary>
        Dim Difficulty As Decimal
        Dim Sequence As Integer
        Dim Strand As Long
        Dim Discrimination As Decimal
        Dim GuessProbability As Decimal
        ''' <summary>
        ''' Each of the four probabilities takes part only when it lies strictly between 0 and 1. In
        ''' that case it multiplies the group's running probability of the same name.
        ''' </summary>
        Dim ProbabilityBelowAverage As Decimal
        Dim ProbabilityAverage As Decimal
        Dim ProbabilityAboveAverage As Decimal
        Dim ProbabilityExcellent As Decimal
        Dim Strikeout As Integer
        Dim TotalSteps As Integer
        Dim SequenceOrder As Integer
        Dim DifficultyOrder As Integer
        ''' <summary>
        ''' Steps(0) is always 0, and Steps(1..TotalSteps) come from the RS1, RS2, ... attributes.
        ''' The array is copied into an adaptive response only when TotalSteps is above 0.
        ''' </summary>
        Dim Steps() As Decimal
        ''' <summary>
        ''' A value of 1 marks a clone. A clone counts toward CloneCount and ClonePoints but never
        ''' toward the scorable totals or RawScore.
        ''' </summary>
        Dim Clone As Integer
    End Structure

    ''' <summary>
    ''' One reporting group or section. The fields up to SectionTimeout are definition values stored
    ''' in the blob; the rest are recomputed for each result by ApplyReportingGroupData and
    ''' GradeReportingGroups. Because this is a Structure, the lookup properties return copies, and
    ''' only code that writes through the arrays changes the stored entry.
    ''' </summary>
    <Serializable()> _
    Public Structure ReportingGroupType
        Dim ReportID As String
        Dim Name As String
        Dim ParentID As String
        ''' <summary>
        ''' Position of the parent in the same array. 0 means no parent, and ApplyReportingGroupData
        ''' stops climbing there.
        ''' </summary>
        Dim ParentIndex As Integer
        Dim Description As String
        Dim IsScored As Boolean
        ''' <summary>
        ''' Chooses both how ApplyReportingGroupData accumulates and how GradeReportingGroups
        ''' computes RawScore. Types 1 and 11 sum weighted item scores, and 11 then divides by
        ''' TotalScorable. Type 2 runs the score script. Types 3 and 4 average or sum the children's
        ''' scaled scores. Types 5 to 10 and 12 to 14 collect adaptive responses. Any other value
        ''' counts correct answers.
        ''' </summary>
        Dim ScoringType As Integer
        ''' <summary>
        ''' Chooses the scaling step. 0 keeps the raw score, 1 and 2 are linear, 3 is proportional
        ''' and 4 is a table lookup. 5 is the sum of the children's scaled scores, 6 leaves the raw
        ''' score unchanged, 7 is piecewise linear through the cut score, and 8 is driven by a
        ''' script in GradeReportingGroups. See Score for how each is applied.
        ''' </summary>
        Dim ScalingMethod As Integer
        ''' <summary>
        ''' Newline-separated rows of low,high,value, used only when ScalingMethod is 4.
        ''' </summary>
        Dim ScalingTable As String
        Dim RawMinScore As Decimal
        Dim RawCutScore As Decimal
        Dim RawMaxScore As Decimal
        ''' <summary>
        ''' True when the definition gave RawMaxScore as 0. The maximum is then built from the items
        ''' or children during accumulation and grading instead of being taken from the definition.
        ''' </summary>
        Dim CalculateRawMaxScore As Boolean
        Dim CalculateRawMinScore As Boolean
        Dim ScaledMinScore As Decimal
        Dim ScaledCutScore As Decimal
        Dim ScaledMaxScore As Decimal
        ''' <summary>
        ''' Cut used by pass/fail method 4. It is compared with PercentCorrect, which is on a 0 to
        ''' 100 scale.
        ''' </summary>
        Dim PercentCutScore As Decimal
        ''' <summary>
        ''' Slope and intercept pairs for linear scaling. With ScalingMethod 1 and a non-zero AMin
        ''' or BMin, the Min pair applies below RawCutScore and the Max pair at or above it; in
        ''' every other linear case only the Max pair is used.
        ''' </summary>
        Dim AMin As Decimal
        Dim BMin As Decimal
        Dim AMax As Decimal
        Dim BMax As Decimal
        ''' <summary>
        ''' Digits and method handed to Utility.Round for the final scaled score. Parsing defaults
        ''' them to 2 and 1.
        ''' </summary>
        Dim Precision As Decimal
        Dim RoundingMethod As Integer
        ''' <summary>
        ''' Methods 0 and 3 always fail, 1 compares RawScore with RawCutScore, 2 compares
        ''' ScaledScore with ScaledCutScore, and 4 compares PercentCorrect with PercentCutScore. Any
        ''' other value leaves Pass as it was.
        ''' </summary>
        Dim PassFailDetermination As Integer
        ''' <summary>
        ''' Rows of low, high, an unread column, letter grade, percentile, score text, display
        ''' score, Val1 and Val2. ProcessScoreInterpretationTable matches them against the scaled
        ''' score.
        ''' </summary>
        Dim ScoreInterpretationTable As String
        ''' <summary>
        ''' Script text with string resources already inlined by ParseStrings at build time. Its
        ''' score, scaleScore and finalScore functions are called through ScriptScore.
        ''' </summary>
        Dim ScoringScript As String
        Dim ScoringScriptLanguage As String
        ''' <summary>
        ''' Position of the element in the definition XML, taken from its Index attribute. The
        ''' arrays are sorted by ReportID, so the child getters use this value to restore definition
        ''' order.
        ''' </summary>
        Dim OriginalIndex As Integer
        ''' <summary>
        ''' 0 marks the form group, and at most one survives parsing. 9 marks the root and demoted
        ''' form entries, which are never written as RG elements. Other groups default to 2.
        ''' </summary>
        Dim GroupType As Short
        ''' <summary>
        ''' Parsing defaults this to 200 for scoring types 5, 7, 9 and 13, and to 0 for types 6, 8,
        ''' 10, 12 and 14. It is stored and serialized with the rest of the definition.
        ''' </summary>
        Dim StartAbility As Decimal
        Dim StartInformation As Decimal
        ''' <summary>
        ''' Form-only thresholds. They are read from and written to the blob only for the
        ''' form-marker entry, and when built from XML each Use flag is set only if its attribute
        ''' was present.
        ''' </summary>
        Dim UseReportMinTotalItems As Boolean
        Dim UseReportMinCompleted As Boolean
        Dim UseReportMinRawScore As Boolean
        Dim UseReportMinScaledScore As Boolean
        Dim UseReportMinTime As Boolean
        Dim ReportMinTotalItems As Integer
        Dim ReportMinCompleted As Integer
        Dim ReportMinRawScore As Decimal
        Dim ReportMinScaledScore As Decimal

        Dim ReportMinTime As Integer


        ''' <summary>
        ''' Multiplies each item's raw score and maximum for scoring types 1 and 11; it defaults to
        ''' 1.
        ''' </summary>
        Dim Weight As Decimal
        ''' <summary>
        ''' A Mastery group that holds items and fails forces the form group's Pass to False in the
        ''' outer GradeReportingGroups.
        ''' </summary>
        Dim Mastery As Boolean
        Dim Critical As Boolean
        ''' <summary>
        ''' Name of a Props child in the result XML. When that element's TO attribute is 1,
        ''' GradeReportingGroups sets SectionTimedOut and the group cannot pass.
        ''' </summary>
        Dim SectionTimeout As String
        'The following are calculated when graded.
        Dim RawScore As Decimal
        ''' <summary>
        ''' Sum of the items' Time attribute values. The RG output divides it by 1000 with integer
        ''' division to produce TS.
        ''' </summary>
        Dim VisitTime As Integer
        Dim ScaledScore As Decimal
        Dim Pass As Boolean
        Dim PercentScore As Decimal
        Dim PercentCorrect As Decimal
        ''' <summary>
        ''' Percentile through ScoreText are filled only from a matching score interpretation row;
        ''' otherwise they keep whatever they held before.
        ''' </summary>
        Dim Percentile As String
        Dim LetterGrade As String
        Dim DisplayScore As String
        Dim ScoreText As String
        ''' <summary>
        ''' Filled from columns 7 and 8 of a matching interpretation row, or through the indexed
        ''' Val1 and Val2 properties, and written out as V1 and V2.
        ''' </summary>
        Dim Val1 As Decimal
        Dim Val2 As Decimal
        Dim TotalDiagnostics As Integer
        Dim TotalCompleted As Integer
        Dim TotalItemsGuessed As Integer
        Dim TotalItemsGuessedAndCorrect As Integer
        Dim TotalItemsMarkedForComment As Integer
        Dim TotalQuestions As Integer
        Dim TotalPretest As Integer
        Dim TotalEssay As Integer
        Dim TotalIncorrect As Integer
        Dim TotalItems As Integer
        Dim TotalSurvey As Integer
        Dim TotalTutorial As Integer
        Dim TotalSkipped As Integer
        Dim TotalUnscored As Integer
        Dim TotalNotVisited As Integer
        ''' <summary>
        ''' Counts questions that are not pretest, unscored or clones. It is the denominator of
        ''' PercentCorrect and the default computed raw maximum.
        ''' </summary>
        Dim TotalScorable As Integer
        Dim TotalScorableSkipped As Integer
        Dim TotalScorableNotVisited As Integer
        Dim TotalScorableCompleted As Integer
        Dim TotalPartialScores As Integer
        Dim TotalStrikeouts As Integer
        ''' <summary>
        ''' True only for the form-marker entry. It decides whether the form-only threshold block is
        ''' written to the blob.
        ''' </summary>
        Dim IsForm As Boolean
        Dim StandardError As Decimal
        Dim Information As Decimal
        Dim Likelihood As Decimal
        Dim ProbabilityBelowAverage As Decimal
        Dim ProbabilityAverage As Decimal
        Dim ProbabilityAboveAverage As Decimal
        Dim ProbabilityExcellent As Decimal
        ''' <summary>
        ''' Set once any item has supplied a usable probability. Until then the four values keep
        ''' their starting 0.25, are not normalized and are not written out.
        ''' </summary>
        Dim ProbabilitiesSet As Boolean
        ''' <summary>
        ''' Count and summed score of clone items, kept apart from the regular totals and written as
        ''' CC and CP.
        ''' </summary>
        Dim CloneCount As Integer
        Dim ClonePoints As Decimal
        ''' <summary>
        ''' One character per item position, by difficulty order and by delivery order: N not
        ''' visited, S visited but unanswered, + correct, and - for anything else. Positions never
        ''' filled stay spaces, and the spaces are stripped when the strings are written.
        ''' </summary>
        Dim ItemStatusByDifficulty As String
        Dim ItemStatusByDelivery As String
        Dim SectionTimedOut As Boolean

        ''' <summary>
        ''' Adaptive responses collected by ApplyReportingGroupData for scoring types 5 to 10 and 12
        ''' to 14. They are excluded from binary serialization and are not written to the blob
        ''' either.
        ''' </summary>
        <NonSerialized()> _
        Dim AdaptiveItems As ArrayList

        ''' <summary>
        ''' 1-based auxiliary scores grown by the AuxScore property; parsing resets them to a single
        ''' element 0.
        ''' </summary>
        Dim NumAuxScores As Integer
        Dim AuxScore() As Decimal


        'Group heirarchy
        Dim NumChildren As Integer
        ''' <summary>
        ''' 1-based positions of the children in the same array; element 0 is unused.
        ''' </summary>
        Dim ChildIndex() As Integer
        Dim NumItems As Integer
        ''' <summary>
        ''' 1-based keys of the items registered on this entry; element 0 is unused.
        ''' </summary>
        Dim ItemKey() As Long
        ''' <summary>
        ''' Comma-split item keys from the definition's Difficulties and Sequences attributes. The
        ''' position of a key in a list gives that item's DifficultyOrder or SequenceOrder. They are
        ''' used only while building the blob and are not serialized.
        ''' </summary>
        Dim Difficulties() As String
        Dim Sequences() As String

    End Structure

    ''' <summary>
    ''' Link from an item to one parent entry. Index is the parent's current array position and must
    ''' be recomputed whenever the parent array is re-sorted. SequenceOrder and DifficultyOrder are
    ''' zero-based positions in the parent's status strings, or -1 when the key is not listed.
    ''' </summary>
    <Serializable()> _
    Public Structure ReportingItemParentType
        Dim ID As String
        Dim Index As Integer
        Dim SequenceOrder As Integer
        Dim DifficultyOrder As Integer
    End Structure

    ''' <summary>
    ''' Key plus a 1-based Parents array. An item linked to several entries is accumulated into each
    ''' of them.
    ''' </summary>
    <Serializable()> _
    Public Structure ReportingItemType
        Dim Key As Long
        Dim NumParents As Integer
        Dim Parents() As ReportingItemParentType
    End Structure


    ''' <summary>
    ''' These four read-only properties forward to the navigator, so they fail once the navigator
    ''' has been collected or before WeakNavigator is set.
    ''' </summary>
    Public ReadOnly Property ResultID() As Long
        Get
            Return Me.NavigatorObject.ResultID
        End Get

    End Property


    Public ReadOnly Property UseStoredProcedureScoring() As Boolean
        Get
            Return Me.NavigatorObject.UseStoredProcedureScoring
        End Get
    End Property

    ''' <summary>
    ''' Result XML whose Props/Item elements provide the per-item values, and whose root carries the
    ''' URID, Language and Adaptive attributes read by this class.
    ''' </summary>
    Public ReadOnly Property ResultXml() As XmlDocument
        Get
            Return Me.NavigatorObject.ResultXml
        End Get
    End Property

    Public ReadOnly Property StorageObject() As VELTADOR.Storage.IStorage
        Get
            Return Me.NavigatorObject.StorageObject
        End Get
    End Property

#End Region

#Region "Addendum"

    ''' <summary>
    ''' An index of 0 or below reads 0 and ignores writes, and there is no upper check, so callers
    ''' must pass 1..ReportingGroupCount. None of these indexed accessors triggers setup, so the
    ''' groups must already be set up. They write straight into the array, so a value set after
    ''' grading is what later reads, and any re-rendered RG element, will show.
    ''' </summary>
    Default Public Property Val1(ByVal groupIndex As Integer) As Decimal
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).Val1
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).Val1 = Value
            End If
        End Set
    End Property

    Property Val2(ByVal groupIndex As Integer) As Decimal
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).Val2
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).Val2 = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Once the groups are set up, a RawScore written here survives a later SubmitReportingGroups,
    ''' because that run re-renders stored values without scoring again.
    ''' </summary>
    Property RawScore(ByVal groupIndex As Integer) As Decimal
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).RawScore
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).RawScore = Value
            End If
        End Set
    End Property

    Property StandardError(ByVal groupIndex As Integer) As Decimal
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).StandardError
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).StandardError = Value
            End If
        End Set
    End Property


    Property ScaledScore(ByVal groupIndex As Integer) As Decimal
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).ScaledScore
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).ScaledScore = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The two text accessors return an empty string for index 0 or below, matching the unset state
    ''' of the text fields.
    ''' </summary>
    Property DisplayScore(ByVal groupIndex As Integer) As String
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).DisplayScore
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).DisplayScore = Value
            End If
        End Set
    End Property

    Property ScoreText(ByVal groupIndex As Integer) As String
        Get
            If groupIndex > 0 Then
                Return mrgtGroups(groupIndex).ScoreText
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If groupIndex > 0 Then
                mrgtGroups(groupIndex).ScoreText = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns 0 for index 0 or below and for auxiliary indexes above NumAuxScores. The
    ''' setter grows the array on demand, so auxiliary indexes need not be written in order.
    ''' </summary>
    Property AuxScore(ByVal groupIndex As Integer, ByVal auxScoreIndex As Integer) As Decimal
        Get
            If groupIndex > 0 AndAlso auxScoreIndex <= mrgtGroups(groupIndex).NumAuxScores Then
                Return mrgtGroups(groupIndex).AuxScore(auxScoreIndex)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Decimal)
            If groupIndex > 0 Then
                ' Growing example: with NumAuxScores 2, writing index 5 resizes AuxScore to 0..5
                ' and keeps elements 1 and 2. Elements 3 and 4 are left at 0, and NumAuxScores
                ' becomes 5.
                If auxScoreIndex > mrgtGroups(groupIndex).NumAuxScores Then
                    mrgtGroups(groupIndex).NumAuxScores = auxScoreIndex
                    ReDim Preserve mrgtGroups(groupIndex).AuxScore(mrgtGroups(groupIndex).NumAuxScores)
                End If
                mrgtGroups(groupIndex).AuxScore(auxScoreIndex) = Value
            End If
        End Set
    End Property

#End Region

#Region "Navigation"

    ''' <summary>
    ''' Returns Nothing rather than throwing when the navigator has been collected, and every caller
    ''' dereferences the result directly.
    ''' </summary>
    Friend ReadOnly Property NavigatorObject() As Navigator
        Get
            Return CType(Me.WeakNavigator.Target, Navigator)
        End Get
    End Property

    ''' <summary>
    ''' Supplied bytes switch the setups into keep mode, so they neither fetch nor discard. Passing
    ''' Nothing returns to fetch-and-discard mode.
    ''' </summary>
    Friend Sub SetReportingData(ByVal reportData() As Byte)
        mbytReportingData = reportData
        If reportData Is Nothing Then
            mblnReportingData = False
        Else
            mblnReportingData = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the reporting blob. Bytes already held are returned as they are. Otherwise the web
    ''' cache is tried under a key built from program, form, URID and language, and on a miss the
    ''' test is loaded through Utility.GetTest with this report passed in.
    ''' </summary>
    Private Function GetReportingData() As Byte()

        Dim objCache As Caching.Cache = Nothing
        Dim strKey As String = Nothing
        Dim URID As String
        Dim strLanguage As String = Nothing

        Try

            ' The cache is consulted only when a storage object exists, that object does not ask
            ' to ignore the cache, and a request context was captured at construction.
            If Not (Me.StorageObject Is Nothing) AndAlso Not (Me.StorageObject).IgnoreCache AndAlso (Not Me.mobjContext Is Nothing) Then
                objCache = mobjContext.Cache
            End If

            ' A load happens only when no bytes were supplied or the held bytes are gone; in every
            ' other case the held bytes are returned unchanged.
            If Not mblnReportingData OrElse (mbytReportingData Is Nothing) Then
                mbytReportingData = Nothing

                If Not objCache Is Nothing Then
                    ' Slashes in the URID are turned into the key separator and the whole key is
                    ' upper-cased. For example, ProgramID 7, FormID 12, URID a/b\c and no Language
                    ' give the key 7|12|A|B|C|REPORTDATA|ENU.
                    URID = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "URID", "").Replace("\", "|").Replace("/", "|")
                    strLanguage = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "Language", "")
                    If String.IsNullOrEmpty(strLanguage) Then
                        strKey = String.Format("{0}|{1}|{2}|REPORTDATA|ENU", NavigatorObject.ProgramID, NavigatorObject.FormID, URID).ToUpperInvariant
                    Else
                        strKey = String.Format("{0}|{1}|{2}|REPORTDATA|{3}", _
                          NavigatorObject.ProgramID, _
                          NavigatorObject.FormID, _
                          URID, _
                          strLanguage).ToUpperInvariant
                    End If

                    ' A cache entry is expected to be a byte array; any other type makes the cast
                    ' throw, and the Catch below wraps that.
                    Dim cacheValue As Object = objCache(strKey)

                    If Not cacheValue Is Nothing Then
                        mbytReportingData = CType(cacheValue, Byte())
                    Else
                        mbytReportingData = Nothing
                    End If

                End If

                ' On a cache miss, or with no cache, the test is loaded with this report as an
                ' argument. The method then returns whatever mbytReportingData holds afterwards,
                ' so the bytes must reach this instance through that call. SetReportingData and
                ' BuildReportingGroupDataFromXML both set the field.
                If mbytReportingData Is Nothing Then

                    ' The loader gets the same weak navigator reference, so it works against the
                    ' same navigator as this report.
                    Dim loader As New ConditionalResultLoad()
                    loader.WeakNavigator = Me.WeakNavigator
                    Utility.GetTest( _
                        Me.StorageObject, _
                        NavigatorObject.TestURID, _
                        NavigatorObject.ProgramID, _
                        loader, _
                        NavigatorObject.DefinitionXmlVersion, _
                        NavigatorObject.Language, _
                        Me, _
                        NavigatorObject.MediaUrlOverride, _
                        NavigatorObject.TestOptions, _
                        NavigatorObject.FormID, _
                        NavigatorObject.Flags, _
                        NavigatorObject.TimeFactor, _
                        NavigatorObject.NumBreaks)

                End If
            End If

            Return mbytReportingData
        Catch objException As Exception
            ' Any failure, including one inside the load, is rethrown with the method name and
            ' mstrSource in the message, and the original kept as InnerException.
            Throw New Exception(String.Format("GetReportingData.{0}", mstrSource), objException)
        End Try
    End Function

#End Region

#Region "Sections"

    ''' <summary>
    ''' Finds the section that holds an item key by searching the section item links. Section setup
    ''' is triggered first, so the links exist.
    ''' </summary>
    Public ReadOnly Property SectionByItem(ByVal lngKey As Long) As ReportingGroupType
        Get
            If Not mblnSectionsSetup Then
                SetupSections()
            End If
            Dim intItemIndex As Integer
            Dim intSectionIndex As Integer
            intItemIndex = GetItemIndex(lngKey, mlngNumSectionItems, mrgtSectionItems)
            If intItemIndex <> 0 AndAlso mrgtSectionItems(intItemIndex).NumParents <> 0 Then
                ' Only the first parent link is used, so an item linked to several sections
                ' reports the first one stored.
                intSectionIndex = mrgtSectionItems(intItemIndex).Parents(1).Index
                Return mrgtSections(intSectionIndex)
            Else
                ' Returning Nothing from a Structure property yields an entry with default fields,
                ' not a null reference. Callers of this property and the other lookups below
                ' should test a field such as ReportID rather than use Is Nothing.
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Linear scan, because the arrays are not ordered by OriginalIndex; returns the first match,
    ''' or 0.
    ''' </summary>
    Public Function GetSectionIndexByOriginalIndex(ByVal intOriginalIndex As Integer) As Integer
        If Not mblnSectionsSetup Then
            SetupSections()
        End If
        For i As Integer = 1 To mlngNumSections
            If mrgtSections(i).OriginalIndex = intOriginalIndex Then
                Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on Name, not ReportID; the first match wins, and the implicit
    ''' return value 0 means not found.
    ''' </summary>
    Public Function GetSectionIndexByName(ByVal strName As String) As Integer
        If Not mblnSectionsSetup Then
            SetupSections()
        End If
        For i As Integer = 1 To mlngNumSections
            If strName.Equals(mrgtSections(i).Name, StringComparison.Ordinal) Then
                GetSectionIndexByName = i
                Exit For
            End If
        Next
    End Function

    Public Function GetSectionItemKeys(ByVal strName As String) As Long()
        ' An unknown name gives index 0, which the integer overload accepts, so the result is the
        ' root entry's key array rather than Nothing.
        Return GetSectionItemKeys(GetSectionIndexByName(strName))
    End Function

    ''' <summary>
    ''' Returns the stored array itself, 1-based with element 0 unused, so changes to it alter the
    ''' section. Index 0 returns the root entry's keys, and indexes outside 0..count return Nothing.
    ''' </summary>
    Public Function GetSectionItemKeys(ByVal intSectionIndex As Integer) As Long()
        If Not mblnSectionsSetup Then
            SetupSections()
        End If
        If intSectionIndex >= 0 AndAlso intSectionIndex <= mlngNumSections Then
            Return mrgtSections(intSectionIndex).ItemKey
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSectionChildren(ByVal strName As String, Optional ByVal blnOriginalOrder As Boolean = False) As ReportingGroupType()
        Return GetSectionChildren(GetSectionIndexByName(strName), blnOriginalOrder)
    End Function

    ''' <summary>
    ''' Copies the children of a section, or of the root when the index is 0, into a new array. It
    ''' can put them back in definition order. Indexes outside 0..count return Nothing.
    ''' </summary>
    Public Function GetSectionChildren(ByVal intParentIndex As Integer, Optional ByVal blnOriginalOrder As Boolean = False) As ReportingGroupType()
        Dim rgtChildren() As ReportingGroupType = Nothing
        Dim rgtTemp As ReportingGroupType

        If Not mblnSectionsSetup Then
            SetupSections()
        End If
        If intParentIndex >= 0 AndAlso intParentIndex <= mlngNumSections Then
            With mrgtSections(intParentIndex)
                ' The result is 1-based with element 0 left at its default; a section with no
                ' children yields a one-element array.
                ReDim rgtChildren(.NumChildren)
                If .NumChildren > 0 Then
                    For i As Integer = 1 To .NumChildren
                        ' Children are read through the Section property, which returns a default
                        ' entry for index 0.
                        rgtChildren(i) = Section(.ChildIndex(i))
                    Next
                    'Sort the children back into their original order
                    If blnOriginalOrder AndAlso .NumChildren > 1 Then
                        ' Exchange sort on OriginalIndex: children with OriginalIndex 5, 2 and 9
                        ' come back as 2, 5, 9. The cost is quadratic in the child count.
                        For i As Integer = 1 To .NumChildren - 1
                            For j As Integer = i + 1 To .NumChildren
                                If rgtChildren(i).OriginalIndex > rgtChildren(j).OriginalIndex Then
                                    rgtTemp = rgtChildren(i)
                                    rgtChildren(i) = rgtChildren(j)
                                    rgtChildren(j) = rgtTemp
                                End If
                            Next
                        Next
                    End If
                End If
            End With
        End If
        Return rgtChildren
    End Function

    Public ReadOnly Property SectionChild(ByVal strName As String, ByVal intChildIndex As Integer) As ReportingGroupType
        Get
            Return SectionChild(GetSectionIndexByName(strName), intChildIndex)
        End Get
    End Property

    ''' <summary>
    ''' intChildIndex is 1-based. An index above NumChildren, or a parent without children, returns
    ''' a default entry; parent index 0 reads the top-level sections.
    ''' </summary>
    Public ReadOnly Property SectionChild(ByVal intParentIndex As Integer, ByVal intChildIndex As Integer) As ReportingGroupType
        Get
            If Not mblnSectionsSetup Then
                SetupSections()
            End If
            If intParentIndex >= 0 AndAlso intParentIndex <= mlngNumSections Then
                With mrgtSections(intParentIndex)
                    If .NumChildren > 0 AndAlso intChildIndex <= .NumChildren Then
                        Return mrgtSections(.ChildIndex(intChildIndex))
                    End If
                End With
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Section(ByVal strName As String) As ReportingGroupType
        Get
            Return Section(GetSectionIndexByName(strName))
        End Get
    End Property

    ''' <summary>
    ''' Index 0 is rejected, so the root entry cannot be read through this property.
    ''' </summary>
    Public ReadOnly Property Section(ByVal intIndex As Integer) As ReportingGroupType
        Get
            If Not mblnSectionsSetup Then
                SetupSections()
            End If
            If intIndex > 0 AndAlso intIndex <= mlngNumSections Then
                Return mrgtSections(intIndex)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Triggers section setup, so the count is valid even if nothing else has touched sections yet.
    ''' </summary>
    Public ReadOnly Property SectionCount() As Integer
        Get
            If Not mblnSectionsSetup Then
                SetupSections()
            End If
            Return mlngNumSections
        End Get
    End Property

#End Region

#Region "Reporting Groups - Reporting Data and Item Data"

    ''' <summary>
    ''' Case-insensitive binary search over 1..count; returns 0 when no group has that ID.
    ''' </summary>
    Public Function GetReportingGroupIndexByReportID(ByVal strReportID As String) As Integer
        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        Return GetGroupIndex(strReportID, mlngNumGroups, mrgtGroups)
    End Function

    ''' <summary>
    ''' Returns the first entry with GroupType 0 in ReportID order, or 0. Parsing leaves at most one
    ''' such entry.
    ''' </summary>
    Public Function GetFormReportingGroupIndex() As Integer
        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        For i As Integer = 1 To mlngNumGroups
            If mrgtGroups(i).GroupType = 0 Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Function GetReportingGroupIndexByOriginalIndex(ByVal intOriginalIndex As Integer) As Integer
        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        For i As Integer = 1 To mlngNumGroups
            If mrgtGroups(i).OriginalIndex = intOriginalIndex Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Function GetReportingGroupItemKeys(ByVal strReportID As String) As Long()
        Return GetReportingGroupItemKeys(GetReportingGroupIndexByReportID(strReportID))
    End Function

    ''' <summary>
    ''' Index 0 is accepted and returns the root's key array. As with sections, the array returned
    ''' is the stored one.
    ''' </summary>
    Public Function GetReportingGroupItemKeys(ByVal intReportIndex As Integer) As Long()
        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        If intReportIndex >= 0 AndAlso intReportIndex <= mlngNumGroups Then
            Return mrgtGroups(intReportIndex).ItemKey
        Else
            Return Nothing
        End If
    End Function

    Public Function GetReportingGroupChildren(ByVal strParentID As String, Optional ByVal blnOriginalOrder As Boolean = False) As ReportingGroupType()
        Return GetReportingGroupChildren(GetReportingGroupIndexByReportID(strParentID), blnOriginalOrder)
    End Function

    ''' <summary>
    ''' Same result shape and optional OriginalIndex ordering as GetSectionChildren, but the
    ''' children are copied straight from mrgtGroups.
    ''' </summary>
    Public Function GetReportingGroupChildren(ByVal intParentIndex As Integer, Optional ByVal blnOriginalOrder As Boolean = False) As ReportingGroupType()
        Dim rgtChildren() As ReportingGroupType = Nothing
        Dim rgtTemp As ReportingGroupType

        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        If intParentIndex >= 0 AndAlso intParentIndex <= mlngNumGroups Then
            With mrgtGroups(intParentIndex)
                ReDim rgtChildren(.NumChildren)
                If .NumChildren > 0 Then
                    For i As Integer = 1 To .NumChildren
                        rgtChildren(i) = mrgtGroups(.ChildIndex(i))
                    Next
                    'Sort the children back into their original order
                    If blnOriginalOrder AndAlso .NumChildren > 1 Then
                        For i As Integer = 1 To .NumChildren - 1
                            For j As Integer = i + 1 To .NumChildren
                                If rgtChildren(i).OriginalIndex > rgtChildren(j).OriginalIndex Then
                                    rgtTemp = rgtChildren(i)
                                    rgtChildren(i) = rgtChildren(j)
                                    rgtChildren(j) = rgtTemp
                                End If
                            Next
                        Next
                    End If
                End If
            End With
        End If
        Return rgtChildren
    End Function

    Public ReadOnly Property ReportingGroupChild(ByVal strParentID As String, ByVal intChildIndex As Integer) As ReportingGroupType
        Get
            Return ReportingGroupChild(GetReportingGroupIndexByReportID(strParentID), intChildIndex)
        End Get
    End Property

    Public ReadOnly Property ReportingGroupChild(ByVal intParentIndex As Integer, ByVal intChildIndex As Integer) As ReportingGroupType
        Get
            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            If intParentIndex >= 0 AndAlso intParentIndex <= mlngNumGroups Then
                With mrgtGroups(intParentIndex)
                    If .NumChildren > 0 AndAlso intChildIndex <= .NumChildren Then
                        Return mrgtGroups(.ChildIndex(intChildIndex))
                    End If
                End With
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Renames a group: the setter writes both ReportID and Name. The array is not re-sorted, so
    ''' GetGroupIndex keeps finding the group only while the new ID sorts into the same position.
    ''' </summary>
    Friend Property ReportID(ByVal strReportID As String) As String
        Get
            Return ReportID(GetReportingGroupIndexByReportID(strReportID))
        End Get
        Set(ByVal value As String)
            Dim intIndex As Integer = GetReportingGroupIndexByReportID(strReportID)
            ReportID(intIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Indexes outside 1..count read an empty string and ignore writes.
    ''' </summary>
    Friend Property ReportID(ByVal intIndex As Integer) As String
        Get
            If intIndex > 0 AndAlso intIndex <= mlngNumGroups Then
                Return mrgtGroups(intIndex).ReportID
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            If intIndex > 0 AndAlso intIndex <= mlngNumGroups Then
                mrgtGroups(intIndex).ReportID = value
                mrgtGroups(intIndex).Name = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the entry recorded as GroupType 0. When none was recorded it falls back to a lookup
    ''' by the form marker ID, and a miss yields a default entry.
    ''' </summary>
    Public ReadOnly Property ReportingGroupForm() As ReportingGroupType
        Get
            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            If mintGroupType0Index >= 0 Then
                Return ReportingGroup(mintGroupType0Index)
            Else
                Return ReportingGroup("!!!")
            End If
        End Get
    End Property

    ReadOnly Property ReportingGroup(ByVal strReportID As String) As ReportingGroupType
        Get
            Return ReportingGroup(GetReportingGroupIndexByReportID(strReportID))
        End Get
    End Property

    ''' <summary>
    ''' Index 0 and indexes above the count return a default entry.
    ''' </summary>
    ReadOnly Property ReportingGroup(ByVal intIndex As Integer) As ReportingGroupType
        Get
            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            If intIndex > 0 AndAlso intIndex <= mlngNumGroups Then
                Return mrgtGroups(intIndex)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Number of parent groups linked to the item, or 0 for an unknown key.
    ''' </summary>
    ReadOnly Property ReportingItemParentCount(ByVal lngKey As Long) As Integer
        Get
            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            Dim intItemIndex As Integer
            intItemIndex = GetItemIndex(lngKey, mlngNumItems, mrgtItems)
            If intItemIndex > 0 AndAlso intItemIndex <= mlngNumItems Then
                ReportingItemParentCount = mrgtItems(intItemIndex).NumParents
            Else
                ReportingItemParentCount = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' lngParentIndex is 1-based and picks which of the item's parent links to follow. Values of 0
    ''' or above NumParents, and unknown keys, give a default entry.
    ''' </summary>
    ReadOnly Property ReportingGroupByItem(ByVal lngKey As Long, Optional ByVal lngParentIndex As Integer = 1) As ReportingGroupType
        '
        ' Return reporting group object for discrete item
        '

        Get
            Dim lngGroupIndex As Integer
            Dim lngItemIndex As Integer

            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            lngItemIndex = GetItemIndex(lngKey, mlngNumItems, mrgtItems)
            If lngItemIndex > 0 AndAlso lngItemIndex <= mlngNumItems Then
                If lngParentIndex > 0 AndAlso lngParentIndex <= mrgtItems(lngItemIndex).NumParents Then
                    lngGroupIndex = mrgtItems(lngItemIndex).Parents(lngParentIndex).Index
                    Return mrgtGroups(lngGroupIndex)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ReadOnly Property ReportingGroupCount() As Integer
        Get
            If Not mblnReportingGroupsSetup Then
                SetupReportingGroups()
            End If
            Return mlngNumGroups
        End Get
    End Property


    ''' <summary>
    ''' Scores the groups and saves the rendered RG XML through the storage object. It does nothing
    ''' if a groups setup or another submit is already running on this instance.
    ''' </summary>
    Public Sub SubmitReportingGroups()

        If Not mblnSettingUpReportingGroups Then

            mblnSettingUpReportingGroups = True
            Try

                ' Bytes are needed only while groups are not set up. Once they are,
                ' ScoreReportingGroups re-renders the graded values without parsing. Supplied
                ' bytes are used as they are.
                If Not mblnReportingGroupsSetup AndAlso Not mblnReportingData Then
                    mbytReportingData = GetReportingData()
                End If

                ScoreReportingGroups()

                ' Fetched bytes are dropped again and supplied bytes are kept. This path does not
                ' mark groups as set up, so a later lazy access parses and accumulates again into
                ' fresh arrays.
                If Not mblnReportingGroupsSetup AndAlso Not mblnReportingData Then
                    mbytReportingData = Nothing
                End If

            Finally
                mblnSettingUpReportingGroups = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Parses the group half of the blob, accumulates the result items and grades them without
    ''' rendering XML. Re-entry and repeat calls are ignored.
    ''' </summary>
    Public Sub SetupReportingGroups()

        If Not mblnReportingGroupsSetup AndAlso Not mblnSettingUpReportingGroups Then

            mblnSettingUpReportingGroups = True
            Try

                If Not mblnReportingData Then
                    mbytReportingData = GetReportingData()
                End If

                GetScoredReportingGroups()

                If Not mblnReportingData Then
                    mbytReportingData = Nothing
                End If

                ' Marked only after parsing and grading succeed. If either throws, the Finally
                ' clears the guard and the next access tries again.
                mblnReportingGroupsSetup = True

            Finally
                mblnSettingUpReportingGroups = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Same sequence as SetupReportingGroups, applied to the section arrays and the section half of
    ''' the blob.
    ''' </summary>
    Public Sub SetupSections()

        If Not mblnSectionsSetup AndAlso Not mblnSettingUpSections Then

            mblnSettingUpSections = True

            If Not mblnReportingData Then
                mbytReportingData = GetReportingData()
            End If

            GetScoredSections()

            If Not mblnReportingData Then
                mbytReportingData = Nothing
            End If

            mblnSectionsSetup = True

            mblnSettingUpSections = False

        End If

    End Sub

    ''' <summary>
    ''' Sets up groups and sections from a single fetch of the blob. It is skipped when both are
    ''' already set up.
    ''' </summary>
    Public Sub SetupAll()

        If Not mblnReportingGroupsSetup OrElse Not mblnSectionsSetup Then
            ' Switching to supplied mode makes both setups use this one copy instead of each
            ' fetching and dropping its own. Afterwards the mode is cleared even if bytes had been
            ' supplied earlier, and a setup that was already done skips its work.
            mbytReportingData = GetReportingData()
            mblnReportingData = True
            SetupReportingGroups()
            SetupSections()
            mbytReportingData = Nothing
            mblnReportingData = False

        End If

    End Sub

    ''' <summary>
    ''' Binary search for a ReportID over entries 1..lngNumGroups, case-insensitive and ordinal,
    ''' returning 0 when absent. For example, with IDs A, C, F: searching c hits C at midpoint 2.
    ''' Searching D moves low to 3 after C, then high to 2 after F, and returns 0.
    ''' </summary>
    Private Function GetGroupIndex(ByVal strReportID As String, ByVal lngNumGroups As Integer, ByVal rgtGroups() As ReportingGroupType) As Integer

        'Binary search.

        Dim intIndexA As Integer
        Dim intIndexB As Integer
        Dim intMidPoint As Integer

        intIndexA = 1
        intIndexB = lngNumGroups
        While intIndexA <= intIndexB
            intMidPoint = (intIndexB + intIndexA) \ 2
            Select Case String.Compare(strReportID, rgtGroups(intMidPoint).ReportID, StringComparison.OrdinalIgnoreCase)
                Case Is < 0
                    intIndexB = intMidPoint - 1
                Case Is > 0
                    intIndexA = intMidPoint + 1
                Case Else
                    Return intMidPoint
            End Select
        End While

        Return 0

    End Function

    ''' <summary>
    ''' Binary search by Key over 1..lngNumItems, which must be in ascending Key order; returns 0
    ''' when absent. With keys 10, 20, 30 and a search for 25, midpoint 2 moves low to 3, midpoint 3
    ''' moves high to 2, and the result is 0. A count of 0 never touches the array.
    ''' </summary>
    Private Function GetItemIndex(ByVal lngKey As Long, ByVal lngNumItems As Integer, ByVal rgtItems() As ReportingItemType) As Integer

        'Binary search.

        Dim intIndexA As Integer
        Dim intIndexB As Integer
        Dim intMidPoint As Integer
        Dim lngKeyValue As Long

        intIndexA = 1
        intIndexB = lngNumItems
        While intIndexA <= intIndexB
            intMidPoint = (intIndexB + intIndexA) \ 2
            lngKeyValue = rgtItems(intMidPoint).Key
            If lngKeyValue > lngKey Then
                intIndexB = intMidPoint - 1
            ElseIf lngKeyValue < lngKey Then
                intIndexA = intMidPoint + 1
            Else
                Return intMidPoint
            End If
        End While

        Return 0

    End Function

    ''' <summary>
    ''' Serializes groups, item links, sections and section links into one blob. The layout is:
    ''' format version 10, a placeholder for the section offset, then groups and item links. The
    ''' offset is then patched in, and sections and section links follow.
    ''' GetReportingGroupsAndItemsFromData reads it back.
    ''' </summary>
    Private Function GetDataFromReportingGroupsAndItems(ByVal lngNumGroups As Integer, ByVal rgtGroups() As ReportingGroupType, _
                                                        ByVal lngNumItems As Integer, ByVal rgtItems() As ReportingItemType, _
                                                        ByVal lngNumSections As Integer, ByVal rgtSections() As ReportingGroupType, _
                                                        ByVal lngNumSectionItems As Integer, ByVal rgtSectionItems() As ReportingItemType _
                                                        ) As Byte()

        Dim buf As New ManagedBuffer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim intVersion As Integer

        '
        ' Save reporting groups data for this test
        '
        buf = BufferManagement.OpenBuffer(Nothing)
        ' Put in current version number
        BufferManagement.PutLong(buf, 10)
        ' Placeholder for the position of the section data
        BufferManagement.PutLong(buf, intVersion)
        ' Group entries are written from 0, so the root entry is stored too; the reader allocates
        ' count + 1 entries to match.
        BufferManagement.PutLong(buf, lngNumGroups)
        For i = 0 To lngNumGroups
            With rgtGroups(i)
                ' Field order here must match GetReportingGroupsAndItemsFromData exactly. The True
                ' flag on PutString pairs with the reader's Unicode mode for version 3 and later;
                ' SectionTimeout is written and read with False.
                BufferManagement.PutString(buf, .ReportID, True)
                BufferManagement.PutString(buf, .Name, True)
                BufferManagement.PutInteger(buf, .GroupType)
                BufferManagement.PutString(buf, .ParentID, True)
                BufferManagement.PutLong(buf, .ParentIndex)
                BufferManagement.PutString(buf, .Description, True)
                BufferManagement.PutBoolean(buf, .IsScored)
                BufferManagement.PutLong(buf, .ScoringType)
                BufferManagement.PutLong(buf, .ScalingMethod)
                BufferManagement.PutString(buf, .ScalingTable, True)
                BufferManagement.PutDecimal(buf, .RawMinScore)
                BufferManagement.PutDecimal(buf, .RawCutScore)
                BufferManagement.PutDecimal(buf, .RawMaxScore)
                BufferManagement.PutBoolean(buf, .CalculateRawMaxScore)
                BufferManagement.PutBoolean(buf, .CalculateRawMinScore)
                BufferManagement.PutDecimal(buf, .ScaledMinScore)
                BufferManagement.PutDecimal(buf, .ScaledCutScore)
                BufferManagement.PutDecimal(buf, .ScaledMaxScore)
                BufferManagement.PutDecimal(buf, .PercentCutScore)
                BufferManagement.PutDecimal(buf, .AMin)
                BufferManagement.PutDecimal(buf, .BMin)
                BufferManagement.PutDecimal(buf, .AMax)
                BufferManagement.PutDecimal(buf, .BMax)
                BufferManagement.PutDecimal(buf, .Precision)
                BufferManagement.PutLong(buf, .RoundingMethod)
                BufferManagement.PutLong(buf, .PassFailDetermination)
                BufferManagement.PutDecimal(buf, .Weight)

                BufferManagement.PutString(buf, .ScoreInterpretationTable, True)
                BufferManagement.PutString(buf, .ScoringScript, True)
                BufferManagement.PutString(buf, .ScoringScriptLanguage, True)
                BufferManagement.PutLong(buf, .OriginalIndex)
                BufferManagement.PutDecimal(buf, .StartAbility)
                BufferManagement.PutDecimal(buf, .StartInformation)
                BufferManagement.PutBoolean(buf, .Mastery)
                BufferManagement.PutBoolean(buf, .Critical)
                BufferManagement.PutString(buf, .SectionTimeout, False)
                BufferManagement.PutLong(buf, .NumChildren)
                ' With no children or items, nothing follows the count, which is also how the
                ' reader handles a zero count.
                If .NumChildren >= 0 Then
                    For j = 1 To .NumChildren
                        BufferManagement.PutLong(buf, .ChildIndex(j))
                    Next
                End If
                BufferManagement.PutLong(buf, .NumItems)
                If .NumItems >= 0 Then
                    For j = 1 To .NumItems
                        BufferManagement.PutLong64(buf, .ItemKey(j))
                    Next
                End If
                ' The form-only threshold block follows only for the form entry. The reader
                ' decides by ReportID, and the two agree because IsForm is derived from that
                ' ReportID whenever groups are built or parsed.
                If .IsForm Then
                    BufferManagement.PutBoolean(buf, .UseReportMinTotalItems)
                    BufferManagement.PutBoolean(buf, .UseReportMinCompleted)
                    BufferManagement.PutBoolean(buf, .UseReportMinRawScore)
                    BufferManagement.PutBoolean(buf, .UseReportMinScaledScore)
                    BufferManagement.PutBoolean(buf, .UseReportMinTime)
                    BufferManagement.PutLong(buf, .ReportMinTotalItems)
                    BufferManagement.PutLong(buf, .ReportMinCompleted)
                    BufferManagement.PutDecimal(buf, .ReportMinRawScore)
                    BufferManagement.PutDecimal(buf, .ReportMinScaledScore)
                    BufferManagement.PutLong(buf, .ReportMinTime)
                End If
            End With
        Next

        '
        'Save reporting items data for this test
        '
        BufferManagement.PutLong(buf, lngNumItems)
        ' Item links are written from 1, with 64-bit keys as the version 5 and later reader
        ' expects, and four values per parent link.
        For i = 1 To lngNumItems

            With rgtItems(i)
                BufferManagement.PutLong64(buf, .Key)
                BufferManagement.PutLong(buf, .NumParents)
                If .NumParents >= 0 Then
                    For k = 1 To .NumParents
                        BufferManagement.PutString(buf, .Parents(k).ID, True)
                        BufferManagement.PutLong(buf, .Parents(k).Index)
                        BufferManagement.PutLong(buf, .Parents(k).SequenceOrder)
                        BufferManagement.PutLong(buf, .Parents(k).DifficultyOrder)
                    Next
                End If
            End With

        Next
        ' intVersion is reused to hold the current write position. Seeking to offset 4, where the
        ' placeholder follows the version, overwrites it with that position, and the writer then
        ' returns to the end to continue.
        intVersion = BufferManagement.SeekBufferPos(buf)
        BufferManagement.SeekBuffer(buf, 4)
        BufferManagement.PutLong(buf, intVersion)
        BufferManagement.SeekBuffer(buf, intVersion)
        '
        ' Save section data for this test
        '
        BufferManagement.PutLong(buf, lngNumSections)
        ' Sections use the group layout without the form-only block, and the section links that
        ' follow use the item-link layout.
        For i = 0 To lngNumSections
            With rgtSections(i)
                BufferManagement.PutString(buf, .ReportID, True)
                BufferManagement.PutString(buf, .Name, True)
                BufferManagement.PutInteger(buf, .GroupType)
                BufferManagement.PutString(buf, .ParentID, True)
                BufferManagement.PutLong(buf, .ParentIndex)
                BufferManagement.PutString(buf, .Description, True)
                BufferManagement.PutBoolean(buf, .IsScored)
                BufferManagement.PutLong(buf, .ScoringType)
                BufferManagement.PutLong(buf, .ScalingMethod)
                BufferManagement.PutString(buf, .ScalingTable, True)
                BufferManagement.PutDecimal(buf, .RawMinScore)
                BufferManagement.PutDecimal(buf, .RawCutScore)
                BufferManagement.PutDecimal(buf, .RawMaxScore)
                BufferManagement.PutBoolean(buf, .CalculateRawMaxScore)
                BufferManagement.PutBoolean(buf, .CalculateRawMinScore)
                BufferManagement.PutDecimal(buf, .ScaledMinScore)
                BufferManagement.PutDecimal(buf, .ScaledCutScore)
                BufferManagement.PutDecimal(buf, .ScaledMaxScore)
                BufferManagement.PutDecimal(buf, .PercentCutScore)
                BufferManagement.PutDecimal(buf, .AMin)
                BufferManagement.PutDecimal(buf, .BMin)
                BufferManagement.PutDecimal(buf, .AMax)
                BufferManagement.PutDecimal(buf, .BMax)
                BufferManagement.PutDecimal(buf, .Precision)
                BufferManagement.PutLong(buf, .RoundingMethod)
                BufferManagement.PutLong(buf, .PassFailDetermination)
                BufferManagement.PutDecimal(buf, .Weight)

                BufferManagement.PutString(buf, .ScoreInterpretationTable, True)
                BufferManagement.PutString(buf, .ScoringScript, True)
                BufferManagement.PutString(buf, .ScoringScriptLanguage, True)
                BufferManagement.PutLong(buf, .OriginalIndex)
                BufferManagement.PutDecimal(buf, .StartAbility)
                BufferManagement.PutDecimal(buf, .StartInformation)
                BufferManagement.PutBoolean(buf, .Mastery)
                BufferManagement.PutBoolean(buf, .Critical)
                BufferManagement.PutString(buf, .SectionTimeout, False)
                BufferManagement.PutLong(buf, .NumChildren)
                If .NumChildren >= 0 Then
                    For j = 1 To .NumChildren
                        BufferManagement.PutLong(buf, .ChildIndex(j))
                    Next
                End If
                BufferManagement.PutLong(buf, .NumItems)
                If .NumItems >= 0 Then
                    For j = 1 To .NumItems
                        BufferManagement.PutLong64(buf, .ItemKey(j))
                    Next
                End If
            End With

        Next

        '
        'Save section items data for this test
        '
        BufferManagement.PutLong(buf, lngNumSectionItems)
        For i = 1 To lngNumSectionItems

            With rgtSectionItems(i)
                BufferManagement.PutLong64(buf, .Key)
                BufferManagement.PutLong(buf, .NumParents)
                If .NumParents >= 0 Then
                    For k = 1 To .NumParents
                        BufferManagement.PutString(buf, .Parents(k).ID, True)
                        BufferManagement.PutLong(buf, .Parents(k).Index)
                        BufferManagement.PutLong(buf, .Parents(k).SequenceOrder)
                        BufferManagement.PutLong(buf, .Parents(k).DifficultyOrder)
                    Next
                End If
            End With

        Next

        '
        ' Now, get the bytes out of the buffer
        '
        GetDataFromReportingGroupsAndItems = BufferManagement.GetBuffer(buf)
        BufferManagement.CloseBuffer(buf)

    End Function

    ''' <summary>
    ''' Parses one half of the blob into the ByRef arrays and counts: groups and item links by
    ''' default, sections and section links when blnRetrieveSectionInformation is True. Fields added
    ''' in later format versions are read only when the stored version has them. Per-result fields
    ''' are reset to their starting values.
    ''' </summary>
    Private Sub GetReportingGroupsAndItemsFromData( _
    ByRef bytReportingGroupData() As Byte, _
    ByRef lngNumGroups As Integer, _
    ByRef rgtGroups() As ReportingGroupType, _
    ByRef lngNumItems As Integer, _
    ByRef rgtItems() As ReportingItemType _
    , Optional ByVal blnRetrieveSectionInformation As Boolean = False _
    )

        Dim buf As ManagedBuffer

        Dim i As Integer, j As Integer, k As Integer
        Dim intVersion As Integer
        Dim blnUnicode As Boolean
        Dim intFormGroupIndex As Integer = -1
        Dim lngSectionStartPos As Integer

        blnUnicode = False

        buf = BufferManagement.OpenBuffer(bytReportingGroupData)

        ' The leading version decides every conditional read below. Strings are read as Unicode
        ' from version 3 on.
        intVersion = BufferManagement.GetLong(buf)

        If intVersion >= 3 Then blnUnicode = True

        ' Offset of the section half, patched in by the writer. Seeking there lets the same code
        ' read sections and section links in place of groups and item links.
        lngSectionStartPos = BufferManagement.GetLong(buf)

        If blnRetrieveSectionInformation Then
            BufferManagement.SeekBuffer(buf, lngSectionStartPos)
        End If

        '
        ' Read the reporting groups data for this test
        '
        lngNumGroups = BufferManagement.GetLong(buf)
        If lngNumGroups >= 0 Then
            ReDim rgtGroups(lngNumGroups)
            For i = 0 To lngNumGroups
                With rgtGroups(i)
                    .ReportID = BufferManagement.GetString(buf, blnUnicode)
                    .Name = BufferManagement.GetString(buf, blnUnicode)
                    ' Before version 2 the type was not stored and is inferred: the form marker ID
                    ' gives 0, and any other ID gives 2.
                    If intVersion >= 2 Then
                        .GroupType = BufferManagement.GetInteger(buf)
                    Else
                        If .ReportID.Equals("!!!", StringComparison.Ordinal) Then
                            .GroupType = 0
                        Else
                            .GroupType = 2
                        End If
                    End If

                    ' A later GroupType 0 entry demotes the earlier one to 9, so only the last
                    ' keeps form status. For example, if entries 3 and 5 are both typed 0, entry 3
                    ' becomes 9 and 5 is recorded.
                    If .GroupType = 0 Then
                        If (intFormGroupIndex >= 0) Then
                            rgtGroups(intFormGroupIndex).GroupType = 9
                        End If
                        intFormGroupIndex = i
                        mintGroupType0Index = i
                    End If
                    .ParentID = BufferManagement.GetString(buf, blnUnicode)
                    .ParentIndex = BufferManagement.GetLong(buf)
                    .Description = BufferManagement.GetString(buf, blnUnicode)
                    .IsScored = BufferManagement.GetBoolean(buf)
                    .ScoringType = BufferManagement.GetLong(buf)
                    .ScalingMethod = BufferManagement.GetLong(buf)
                    .ScalingTable = BufferManagement.GetString(buf, blnUnicode)
                    ' Version 8 switched score fields from doubles to decimals. Older blobs are
                    ' read as doubles and converted, so they carry double precision.
                    If intVersion >= 8 Then
                        .RawMinScore = BufferManagement.GetDecimal(buf)
                        .RawCutScore = BufferManagement.GetDecimal(buf)
                        .RawMaxScore = BufferManagement.GetDecimal(buf)
                    Else
                        .RawMinScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .RawCutScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .RawMaxScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                    End If
                    .CalculateRawMaxScore = BufferManagement.GetBoolean(buf)
                    .CalculateRawMinScore = BufferManagement.GetBoolean(buf)
                    If intVersion >= 8 Then
                        .ScaledMinScore = BufferManagement.GetDecimal(buf)
                        .ScaledCutScore = BufferManagement.GetDecimal(buf)
                        .ScaledMaxScore = BufferManagement.GetDecimal(buf)
                        .PercentCutScore = BufferManagement.GetDecimal(buf)
                        .AMin = BufferManagement.GetDecimal(buf)
                        .BMin = BufferManagement.GetDecimal(buf)
                        .AMax = BufferManagement.GetDecimal(buf)
                        .BMax = BufferManagement.GetDecimal(buf)
                        .Precision = BufferManagement.GetDecimal(buf)
                    Else
                        .ScaledMinScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .ScaledCutScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .ScaledMaxScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        ' PercentCutScore exists only from version 7; older blobs leave it at 0.
                        If intVersion >= 7 Then
                            .PercentCutScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        End If
                        .AMin = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .BMin = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .AMax = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .BMax = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .Precision = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                    End If
                    .RoundingMethod = BufferManagement.GetLong(buf)
                    .PassFailDetermination = BufferManagement.GetLong(buf)
                    If intVersion >= 8 Then
                        .Weight = BufferManagement.GetDecimal(buf)
                    Else
                        .Weight = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                    End If
                    .ScoreInterpretationTable = BufferManagement.GetString(buf, blnUnicode)
                    .ScoringScript = BufferManagement.GetString(buf, blnUnicode)
                    .ScoringScriptLanguage = BufferManagement.GetString(buf, blnUnicode)
                    .OriginalIndex = BufferManagement.GetLong(buf)
                    If intVersion >= 8 Then
                        .StartAbility = BufferManagement.GetDecimal(buf)
                        .StartInformation = BufferManagement.GetDecimal(buf)
                    Else
                        .StartAbility = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        .StartInformation = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                    End If
                    ' Mastery is stored from version 3, Critical from version 7 and SectionTimeout
                    ' from version 10. When absent they stay False or become empty.
                    If intVersion >= 3 Then
                        .Mastery = BufferManagement.GetBoolean(buf)
                    End If
                    If intVersion >= 7 Then
                        .Critical = BufferManagement.GetBoolean(buf)
                    End If
                    If intVersion >= 10 Then
                        .SectionTimeout = BufferManagement.GetString(buf, False)
                    Else
                        .SectionTimeout = ""
                    End If

                    ' Per-result fields are not stored in the blob. The four probabilities start
                    ' equal at 0.25 and are multiplied for each adaptive item during accumulation.
                    .ProbabilityBelowAverage = 0.25D
                    .ProbabilityAverage = 0.25D
                    .ProbabilityAboveAverage = 0.25D
                    .ProbabilityExcellent = 0.25D
                    .ProbabilitiesSet = False

                    .NumChildren = BufferManagement.GetLong(buf)
                    If .NumChildren >= 0 Then
                        ReDim .ChildIndex(.NumChildren)
                        For j = 1 To .NumChildren
                            .ChildIndex(j) = BufferManagement.GetLong(buf)
                        Next
                    End If

                    .NumItems = BufferManagement.GetLong(buf)
                    If .NumItems >= 0 Then
                        ReDim .ItemKey(.NumItems)
                        For j = 1 To .NumItems
                            ' Item keys were 32-bit before version 5.
                            If intVersion >= 5 Then
                                .ItemKey(j) = BufferManagement.GetLong64(buf)
                            Else
                                .ItemKey(j) = BufferManagement.GetLong(buf)
                            End If
                        Next
                    End If

                    ' Only the form-marker entry carries the threshold block, whose fields arrived
                    ' in versions 4 and 6; every other entry gets cleared thresholds.
                    If .ReportID.Equals("!!!", StringComparison.Ordinal) Then
                        'This is a test rather than a report
                        .IsForm = True
                        If intVersion >= 4 Then
                            .UseReportMinTotalItems = BufferManagement.GetBoolean(buf)
                        End If
                        .UseReportMinCompleted = BufferManagement.GetBoolean(buf)
                        .UseReportMinRawScore = BufferManagement.GetBoolean(buf)
                        .UseReportMinScaledScore = BufferManagement.GetBoolean(buf)

                        If intVersion >= 6 Then
                            .UseReportMinTime = BufferManagement.GetBoolean(buf)
                        End If

                        If intVersion >= 4 Then
                            .ReportMinTotalItems = BufferManagement.GetLong(buf)
                        End If

                        .ReportMinCompleted = BufferManagement.GetLong(buf)
                        If intVersion >= 8 Then
                            .ReportMinRawScore = BufferManagement.GetDecimal(buf)
                            .ReportMinScaledScore = BufferManagement.GetDecimal(buf)
                        Else
                            .ReportMinRawScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                            .ReportMinScaledScore = Convert.ToDecimal(BufferManagement.GetDouble(buf))
                        End If

                        If intVersion >= 6 Then
                            .ReportMinTime = BufferManagement.GetLong(buf)
                        End If

                    Else
                        .IsForm = False
                        .UseReportMinTotalItems = False
                        .UseReportMinCompleted = False
                        .UseReportMinRawScore = False
                        .UseReportMinScaledScore = False
                        .ReportMinTotalItems = 0
                        .UseReportMinTime = False
                        .ReportMinCompleted = 0
                        .ReportMinRawScore = Nothing
                        .ReportMinScaledScore = Nothing
                        .ReportMinTime = 0
                    End If

                    ' AuxScore always gets an element 0 here, so the AuxScore accessors find an
                    ' allocated array.
                    .NumAuxScores = 0
                    ReDim .AuxScore(0)


                End With
            Next
        End If

        '
        'Read the reporting items data for this test
        '
        lngNumItems = BufferManagement.GetLong(buf)
        ' With zero item links the caller's array is left as it was; GetItemIndex never reads it
        ' while the count is 0.
        If lngNumItems > 0 Then
            ReDim rgtItems(lngNumItems)
            For i = 1 To lngNumItems
                With rgtItems(i)
                    If intVersion >= 5 Then
                        .Key = BufferManagement.GetLong64(buf)
                    Else
                        .Key = BufferManagement.GetLong(buf)
                    End If
                    .NumParents = BufferManagement.GetLong(buf)
                    ' Parents are allocated only when the item has at least one link.
                    If .NumParents > 0 Then
                        ReDim .Parents(.NumParents)
                        For k = 1 To .NumParents
                            .Parents(k).ID = BufferManagement.GetString(buf, blnUnicode)
                            .Parents(k).Index = BufferManagement.GetLong(buf)
                            ' Order positions exist from version 9 on. Older blobs leave them at
                            ' 0, so status characters for those items land in position 0.
                            If intVersion >= 9 Then
                                .Parents(k).SequenceOrder = BufferManagement.GetLong(buf)
                                .Parents(k).DifficultyOrder = BufferManagement.GetLong(buf)
                            End If
                        Next
                    End If
                End With

            Next
        End If

        BufferManagement.CloseBuffer(buf)

    End Sub

#End Region

#Region "Private Utlitity Functions"

    ''' <summary>
    ''' Replaces each STRINGRESOURCE tag in the text with the resource string it names, fetched from
    ''' storage in the navigator's language and parsed again recursively so nested resources resolve
    ''' too. Empty input, or a report without a navigator reference, is returned unchanged.
    ''' </summary>
    Private Function ParseStrings(ByVal strItemSrc As String) As String

        'Parse out string resource named anchors for a given item
        'and return the parsed item
        Const cstrStringResourceText As String = "<STRINGRESOURCE"

        'Null checks specific to this routine
        If Not String.IsNullOrWhiteSpace(strItemSrc) AndAlso WeakNavigator IsNot Nothing Then

            Dim lngPos1 As Integer
            Dim lngPos2 As Integer
            Dim lngStartPos As Integer
            Dim strNamedAnchor As String
            Dim lngAnchorPos As Integer
            Dim strAnchor As String
            Dim sbDest As New StringBuilder
            Dim sbParsed As StringBuilder

            lngStartPos = 0

            'Build our strDestation string
            lngPos1 = strItemSrc.IndexOf(cstrStringResourceText, StringComparison.Ordinal)

            sbParsed = sbDest
            ' Each pass copies the text before the tag, handles the tag up to the next '>', and
            ' continues after it. Every tag must be closed with '>'.
            While lngPos1 <> -1
                'Append the text between lngStartPos and lngPos1 unto sParsed
                If lngPos1 - lngStartPos > 0 Then sbParsed.Append(strItemSrc.Substring(lngStartPos, lngPos1 - lngStartPos))
                lngPos2 = strItemSrc.IndexOf(">", lngPos1, StringComparison.Ordinal)
                strNamedAnchor = strItemSrc.Substring(lngPos1, lngPos2 - lngPos1 + 1)
                ' The marker is searched case-insensitively from offset 15, just past the
                ' fifteen-character tag opener; a tag without the marker is dropped from the
                ' output.
                lngAnchorPos = strNamedAnchor.IndexOf("its://", 15, StringComparison.OrdinalIgnoreCase)
                If lngAnchorPos >= 0 Then
                    ' The anchor runs from just after the six-character marker up to two
                    ' characters before the tag's end. A tag ending in the marker, K1, a closing
                    ' quote and '>' therefore yields K1. The fetched string is then parsed again
                    ' before it is appended.
                    strAnchor = strNamedAnchor.Substring(lngAnchorPos + 6, strNamedAnchor.Length - lngAnchorPos - 8)

                    'Build a recursive call
                    sbParsed.Append(ParseStrings(NavigatorObject.StorageObject.GetString(strAnchor, NavigatorObject.Language)))
                End If
                lngStartPos = lngPos2 + 1
                lngPos1 = strItemSrc.IndexOf(cstrStringResourceText, lngStartPos, StringComparison.Ordinal)

            End While

            'Add remaining text to sDest
            If sbDest.Length = 0 Then
                ' When nothing was appended, either because no tag was found or because the tags
                ' produced only empty text, the source is returned unchanged, tags included.
                ParseStrings = strItemSrc
            Else
                ' Text after the last tag is appended.
                If lngStartPos > -1 AndAlso lngStartPos < strItemSrc.Length Then
                    sbDest.Append(strItemSrc.Substring(lngStartPos))
                End If
                ParseStrings = sbDest.ToString
            End If
        Else
            ParseStrings = strItemSrc
        End If

    End Function

    ''' <summary>
    ''' Runs one named function of a group's scoring script in a fresh engine that exposes the
    ''' navigator's scripting object as ScriptVariables. Index 0 does nothing.
    ''' </summary>
    Private Sub ScriptScore(ByVal intGroupIndex As Integer, ByVal rgtGroups() As ReportingGroupType, ByVal scoreFunction As String)

        Dim objEngine As ScriptEngine = Nothing
        Dim strScript As String
        Dim strScriptLanguage As String
        Try

            If intGroupIndex > 0 Then
                '
                ' This script is designed to call a specific methed in the reporting group's script
                '
                strScript = rgtGroups(intGroupIndex).ScoringScript
                strScriptLanguage = rgtGroups(intGroupIndex).ScoringScriptLanguage

                ' CurrentReportIndex tells the shared scripting object which group the script acts
                ' on. mobjCurrentReport is cleared after a successful call.
                NavigatorObject.ScriptingObject.CurrentReportIndex = intGroupIndex

                ' A new engine is created for each call, with the language name lower-cased, so no
                ' script state carries over between groups or between the score, scaleScore and
                ' finalScore calls.
                objEngine = New ScriptEngine(strScriptLanguage.ToLowerInvariant)
                objEngine.SetGlobalItem("ScriptVariables", NavigatorObject.ScriptingObject)
                objEngine.Parse(strScript).CallMethod(scoreFunction)

                NavigatorObject.ScriptingObject.mobjCurrentReport = Nothing

            End If

        Catch objException As ScriptException
            ' Script errors are rethrown as a plain Exception. Its message lists the group name,
            ' number, source, description, line, column and text, and the ScriptException is kept
            ' as InnerException.
            Dim sbError As New StringBuilder

            sbError.Append(Utility.NewLine)
            sbError.Append("ScriptScore Script Error")
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)

            If Not rgtGroups Is Nothing AndAlso intGroupIndex > 0 AndAlso intGroupIndex < rgtGroups.Length Then
                sbError.Append("Name: ")
                sbError.Append(rgtGroups(intGroupIndex).Name)
                sbError.Append(Utility.NewLine)
                sbError.Append(Utility.TabChar)
            End If
            sbError.Append("Number: ")
            sbError.Append(objException.Number)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)
            sbError.Append("Source: ")
            sbError.Append(objException.Source)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)
            sbError.Append("Description: ")
            sbError.Append(objException.Description)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)
            sbError.Append("Line: ")
            sbError.Append(objException.Line)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)
            sbError.Append("Column: ")
            sbError.Append(objException.Column)
            sbError.Append(Utility.NewLine)
            sbError.Append(Utility.TabChar)
            sbError.Append("Text: ")
            sbError.Append(objException.Text)
            sbError.Append(Utility.NewLine)

            Throw New Exception(sbError.ToString, objException)

        Catch objException As Exception

            ' Other exceptions pass through unchanged.
            Throw

        Finally

            ' The engine is disposed on every path.
            If Not objEngine Is Nothing Then objEngine.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Grades the whole tree from the root, then applies the mastery rule: a failed mastery group
    ''' that holds items fails the form. The form's pass flag is then substituted into the rendered
    ''' XML.
    ''' </summary>
    Private Function GradeReportingGroups(ByVal lngNumGroups As Integer, ByVal rgtGroups() As ReportingGroupType, Optional ByVal blnReturnXML As Boolean = True, Optional ByVal blnNoScoring As Boolean = False) As String
        Dim strXML As String
        Dim strResultGroups As String
        Dim lngFormGroupIndex As Integer
        Dim blnCriticalFailed As Boolean
        Dim blnMasteryGroupsChecked As Boolean

        strResultGroups = GradeReportingGroups(0, lngNumGroups, rgtGroups, blnReturnXML, blnNoScoring)

        lngFormGroupIndex = -1
        blnMasteryGroupsChecked = False
        blnCriticalFailed = False

        ' The scan stops as soon as both a failed mastery group and the form group have been seen,
        ' in either order. For example, a failed mastery group at 2 and the form at 4 stop the
        ' scan at 4.
        For i As Integer = 1 To lngNumGroups
            With rgtGroups(i)
                If .GroupType = 0 Then
                    lngFormGroupIndex = i
                    ' If a critical group has failed we don't need to score the form group here because
                    ' we will fail the form later even if no mastery categories fail.
                    ' This will save our scoring scripts from having to run.
                    If blnCriticalFailed Then
                        Exit For
                    End If
                ElseIf .Mastery AndAlso .TotalItems > 0 Then
                    blnMasteryGroupsChecked = True
                    If Not .Pass Then
                        blnCriticalFailed = True
                        ' If our form group is found we can exit now. Otherwise we may need to set pass later
                        ' and we will exit then.
                        If lngFormGroupIndex <> -1 Then
                            Exit For
                        End If
                    End If
                End If
            End With
        Next
        If blnMasteryGroupsChecked Then
            ' Only a mastery group with at least one item counts. Its failure forces the form to
            ' fail, whatever the form's own score.
            If blnCriticalFailed AndAlso lngFormGroupIndex >= 0 Then
                rgtGroups(lngFormGroupIndex).Pass = False
            End If
        End If

        If blnReturnXML Then
            If lngFormGroupIndex >= 0 Then
                ' Only a GroupType 0 group emits %PF%. Convert.ToInt32 turns True into 1 and False
                ' into 0.
                strXML = strResultGroups.Replace("%PF%", Math.Abs(Convert.ToInt32(rgtGroups(lngFormGroupIndex).Pass)).ToString)
            Else
                strXML = strResultGroups
            End If
        Else
            strXML = String.Empty
        End If


        Return strXML

    End Function


    ''' <summary>
    ''' Recursive worker: it grades the children of intGroupIndex, then the group itself, and
    ''' returns the group's RG element after its children's elements. Only the root call wraps the
    ''' result in a root element.
    ''' </summary>
    Private Function GradeReportingGroups(ByVal intGroupIndex As Integer, ByVal lngNumGroups As Integer, ByVal rgtGroups() As ReportingGroupType, Optional ByVal blnReturnXML As Boolean = True, Optional ByVal blnNoScoring As Boolean = False) As String

        Dim sbXML As StringBuilder = Nothing
        Dim strSumXML As String = Nothing

        Try
            Dim intX As Integer, intY As Integer
            Dim intTimeS As Integer
            Dim strXML As String

            If blnReturnXML Then
                sbXML = New StringBuilder

                ' Child calls return bare RG elements; only index 0 opens and closes the root
                ' element.
                If intGroupIndex = 0 Then sbXML.Append("<root>")
            End If

            With rgtGroups(intGroupIndex)

                ' Children are graded first (post-order), so averaging and summing parents read
                ' their children's final ScaledScore. A ChildIndex of 0 is skipped, so the root is
                ' never visited again.
                For intY = 1 To .NumChildren
                    If .ChildIndex(intY) <> 0 Then
                        strXML = GradeReportingGroups(.ChildIndex(intY), lngNumGroups, rgtGroups, blnReturnXML, blnNoScoring)
                        If blnReturnXML Then
                            If Not strXML Is Nothing AndAlso strXML.Length <> 0 Then sbXML.Append(strXML)
                        End If
                    End If
                Next

                ' blnNoScoring keeps every stored value and only rebuilds the XML. The root entry
                ' is never scored.
                If Not blnNoScoring AndAlso intGroupIndex <> 0 Then
                    .SectionTimedOut = False

                    If Not String.IsNullOrEmpty(.SectionTimeout) Then
                        ' Looks up the Props child whose Name equals SectionTimeout; the name is
                        ' placed inside the XPath literal as it is.
                        Dim objTempNode As XmlElement = CType(Me.ResultXml.DocumentElement.SelectSingleNode(String.Format("Props/*[@Name='{0}']", .SectionTimeout)), XmlElement)

                        If Not objTempNode Is Nothing Then
                            If VELTADORUtility.GetAttributeValue(objTempNode, "TO", "0").Equals("1") Then
                                .SectionTimedOut = True
                            End If
                        End If
                    End If

                    Select Case .ScoringType
                        Case 0  ' Default scoring
                            ' With a computed maximum, the raw maximum is the scorable count. It
                            ' is mirrored into the scaled maximum when scaling is 0 or 6, since
                            ' those methods keep raw values.
                            If .CalculateRawMaxScore Then
                                .RawMaxScore = .TotalScorable
                                If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                    .ScaledMaxScore = .RawMaxScore
                                End If
                            End If
                        ' Averages the weighted sums built during accumulation. For example, 4
                        ' scorable items with weight 1 and raw scores 1, 0.5, 1, 0 give RawScore
                        ' 2.5 / 4 = 0.625 and a maximum of 4 / 4 = 1. A group with no scorable
                        ' items keeps its sums.
                        Case 11  ' Averages all "universally" scorable items.
                            If .TotalScorable = 0 Then Exit Select
                            If .CalculateRawMaxScore Then
                                .RawMaxScore = .RawMaxScore / .TotalScorable
                                If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                    .ScaledMaxScore = .RawMaxScore
                                End If
                            End If
                            .RawScore = .RawScore / .TotalScorable
                        Case 2  '   Script-Defined
                            ' The script's score function sets the group's values through the
                            ' scripting object.
                            ScriptScore(intGroupIndex, rgtGroups, "score")
                        ' Types 5, 6, 9, 10, 13 and 14 sort the collected responses and pass them
                        ' to Utility.EstimateAbility with a model name (Rasch, 3PL or 3PLNR) and
                        ' either True with 200 or False with 0. A group that received no adaptive
                        ' response keeps its accumulated values.
                        Case 5  '   Adaptive - Best Estimate
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, True, 200, .StandardError, .Information, .Likelihood, "Rasch", 0.5D, .RawMinScore, .RawMaxScore)
                        Case 6  '   Adaptive - Maximum Likelihood
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, False, 0, .StandardError, .Information, .Likelihood, "Rasch", 0.5D, .RawMinScore, .RawMaxScore)
                        Case 9  '   Adaptive - Best Estimate
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, True, 200, .StandardError, .Information, .Likelihood, "3PL", 0.5D, .RawMinScore, .RawMaxScore)
                        Case 10 '   Adaptive - Maximum Likelihood
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, False, 0, .StandardError, .Information, .Likelihood, "3PL", 0.5D, .RawMinScore, .RawMaxScore)
                        Case 12 ' Adaptive - TaggedTestScorer
                            ' Type 12 with no responses falls back to RawMinScore, with
                            ' Information and StandardError set to 1.
                            If (.AdaptiveItems Is Nothing) OrElse (.AdaptiveItems.Count <= 0) Then
                                .RawScore = .RawMinScore
                                .Information = 1
                                .StandardError = 1
                            Else
                                Dim AI As ScoreLib.AdaptiveItemResponseCollection

                                .AdaptiveItems.Sort(New AdaptiveItemSort)
                                ' Each response is built from the item's Difficulty as a logit and
                                ' its correctness. When the collection cannot produce an ability,
                                ' a SpeculativeAbility estimate is used instead. Information is 1
                                ' / SE², so SE 0.5 gives 4; it is left unchanged when the error is
                                ' flagged meaningless.
                                AI = New ScoreLib.AdaptiveItemResponseCollection
                                For Each aid As AdaptiveItemData In .AdaptiveItems
                                    AI.Add(New ScoreLib.AdaptiveItemResponse(New ScoreLib.Logit(aid.Difficulty), aid.Correct), False)
                                Next

                                AI.CalculateProperties()
                                If AI.CanCalculateAbility Then
                                    .RawScore = AI.Proficiency.ToDecimal
                                    .StandardError = AI.StandardError.ToDecimal
                                    If Not AI.StandardError.IsMeaningless Then .Information = 1 / Math.Pow(AI.StandardError.ToDecimal, 2)
                                Else
                                    Dim SA As New ScoreLib.SpeculativeAbility(AI)
                                    .RawScore = SA.Proficiency.ToDecimal
                                    .StandardError = SA.StandardError.ToDecimal
                                    If Not SA.StandardError.IsMeaningless Then .Information = 1 / Math.Pow(SA.StandardError.ToDecimal, 2)
                                End If

                            End If
                        Case 13 '3 - Parameter Logistic No - Risk Best Estimate
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, True, 200, .StandardError, .Information, .Likelihood, "3PLNR", 0.5D, .RawMinScore, .RawMaxScore)
                        Case 14 '3 - Parameter Logistic No - Risk Best Maximum Likelihood
                            If .AdaptiveItems Is Nothing Then Exit Select
                            .AdaptiveItems.Sort(New AdaptiveItemSort)
                            .RawScore = Utility.EstimateAbility(.AdaptiveItems, False, 0, .StandardError, .Information, .Likelihood, "3PLNR", 0.5D, .RawMinScore, .RawMaxScore)

                        ' For example, children with scaled scores 80, 60 and 70 give RawScore 70
                        ' for type 3 and 210 for type 4. Computed maximums are treated the same
                        ' way using the children's scaled maximums.
                        Case 3, 4  '   Average of group
                            If .NumChildren <= 0 Then Exit Select
                            Dim dblChildScoreTotal As Decimal
                            Dim dblChildMaxScoreTotal As Decimal
                            dblChildScoreTotal = 0
                            dblChildMaxScoreTotal = 0
                            For intX = 1 To .NumChildren
                                dblChildScoreTotal += rgtGroups(.ChildIndex(intX)).ScaledScore
                                If .CalculateRawMaxScore Then
                                    dblChildMaxScoreTotal += rgtGroups(.ChildIndex(intX)).ScaledMaxScore
                                End If
                            Next
                            If .ScoringType = 3 Then
                                .RawScore = dblChildScoreTotal / .NumChildren
                                If .CalculateRawMaxScore Then
                                    .RawMaxScore = dblChildMaxScoreTotal / .NumChildren
                                    If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                        .ScaledMaxScore = .RawMaxScore
                                    End If
                                End If
                            Else
                                .RawScore = dblChildScoreTotal
                                If .CalculateRawMaxScore Then
                                    .RawMaxScore = dblChildMaxScoreTotal
                                    If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                        .ScaledMaxScore = .RawMaxScore
                                    End If
                                End If
                            End If
                        ' Type 1 needs nothing here, because its weighted sums were built during
                        ' accumulation.
                        Case 1 ' No Scoring
                        Case Else  '   Raw score = number correct
                            If .CalculateRawMaxScore Then
                                .RawMaxScore = .TotalScorable
                                If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                    .ScaledMaxScore = .RawMaxScore
                                End If
                            End If
                    End Select

                    'Preserve scored probabilties.
                    Dim dblTemp As Decimal
                    ' For adaptive types 5 to 10 the four running products are normalized to sum
                    ' to 1. For example, 0.05, 0.15, 0.2 and 0.1 (sum 0.5) become 0.1, 0.3, 0.4
                    ' and 0.2.
                    If (.ProbabilitiesSet) AndAlso (.ScoringType >= 5) AndAlso (.ScoringType <= 10) Then
                        dblTemp = .ProbabilityBelowAverage + .ProbabilityAverage + .ProbabilityAboveAverage + .ProbabilityExcellent

                        .ProbabilityBelowAverage /= dblTemp
                        .ProbabilityAverage /= dblTemp
                        .ProbabilityAboveAverage /= dblTemp
                        .ProbabilityExcellent /= dblTemp

                    End If

                    ' A scaled maximum of 0, which is what the build writes when scaling is used
                    ' and MaxScore is absent, falls back to the raw maximum.
                    If .ScaledMaxScore = 0 Then
                        .ScaledMaxScore = .RawMaxScore
                    End If

                    ' ScaledScore is recomputed from scratch. Only scaling method 5 seeds it, with
                    ' the sum of the children's scaled scores, and Score then keeps that sum.
                    .ScaledScore = 0
                    If .ScalingMethod = 5 AndAlso .NumChildren > 0 Then
                        Dim dblChildScoreTotal As Decimal
                        dblChildScoreTotal = 0
                        For intX = 1 To .NumChildren
                            dblChildScoreTotal += rgtGroups(.ChildIndex(intX)).ScaledScore
                        Next
                        .ScaledScore = dblChildScoreTotal
                    End If

                    ' For example, 10 scorable items with 3 incorrect give 7 / 10 = 0.7, rounded
                    ' to two places and then multiplied to 70. A group with no scorable items gets
                    ' 0.
                    If .TotalScorable <> 0 Then
                        .PercentCorrect = (Utility.Round((Convert.ToDecimal(.TotalScorable) - Convert.ToDecimal(.TotalIncorrect)) / Convert.ToDecimal(.TotalScorable), 2, 1)) * 100
                    Else
                        .PercentCorrect = 0
                    End If

                    ' Scaling method 8 lets a scaleScore function in the script set ScaledScore,
                    ' then clamps and rounds it and decides pass or fail. Unlike Score, this path
                    ' leaves RawScore unclamped.
                    If .ScalingMethod = 8 Then
                        If Not .ScoringScript Is Nothing AndAlso _
                        (.ScoringScript.IndexOf("scaleScore", StringComparison.OrdinalIgnoreCase) >= 0) Then
                            ScriptScore(intGroupIndex, rgtGroups, "scaleScore")
                        End If
                        .ScaledScore = Utility.Round(Utility.CheckRange(.ScaledScore, .ScaledMinScore, .ScaledMaxScore), .Precision, .RoundingMethod)

                        ' Perform Pass / Fail Scoring algorithm ...
                        SetPassFail(
                            .RawScore, .RawCutScore,
                            .ScaledScore, .ScaledCutScore,
                            .PercentCorrect, .PercentCutScore,
                            .Pass, .PassFailDetermination
                        )

                    Else
                        ' Score clamps RawScore and sets ScaledScore and Pass through these ByRef
                        ' fields of the array element.
                        Score( _
                                .RawScore, _
                                .ScaledScore, _
                                .PercentCorrect, _
                                .Pass, _
                                .ScoringType, _
                                .ScalingMethod, _
                                .ScalingTable, _
                                .RawMinScore, _
                                .RawCutScore, _
                                .RawMaxScore, _
                                .ScaledMinScore, _
                                .ScaledCutScore, _
                                .ScaledMaxScore, _
                                .PercentCutScore, _
                                .AMin, _
                                .BMin, _
                                .AMax, _
                                .BMax, _
                                .Precision, _
                                .RoundingMethod, _
                                .PassFailDetermination _
                              )
                    End If

                    ' A timed-out section never passes, whatever its score.
                    If .SectionTimedOut AndAlso .Pass Then
                        .Pass = False
                    End If

                    ' The raw range is used as a Boolean, so the percent is computed only for a
                    ' non-zero range. Raw 30 between 0 and 40 gives 0.75, and PercentScore 75.
                    If .RawMaxScore - .RawMinScore Then
                        .PercentScore = (Utility.Round((.RawScore - .RawMinScore) / (.RawMaxScore - .RawMinScore), 2, 1)) * 100
                    Else
                        .PercentScore = 0
                    End If
                    ' The interpretation table is matched against the final scaled score.
                    If Not .ScoreInterpretationTable Is Nothing AndAlso .ScoreInterpretationTable.Length > 0 Then
                        ProcessScoreInterpretationTable(.ScaledScore, _
                            .ScoreInterpretationTable, .Percentile, .LetterGrade, .DisplayScore, .ScoreText, .Val1, .Val2)
                    End If

                    ' Any occurrence of finalscore in the script text, in any letter case,
                    ' triggers the call; it runs last, after pass/fail and interpretation.
                    If Not .ScoringScript Is Nothing AndAlso _
                        (.ScoringScript.IndexOf("finalscore", StringComparison.OrdinalIgnoreCase) >= 0) Then
                        ScriptScore(intGroupIndex, rgtGroups, "finalScore")
                    End If

                End If
                ' Root and GroupType 9 entries are never rendered. Other groups are rendered only
                ' when they hold questions, except the form, which is always rendered.
                If blnReturnXML AndAlso intGroupIndex <> 0 AndAlso rgtGroups(intGroupIndex).GroupType <> 9 Then
                    If rgtGroups(intGroupIndex).GroupType = 0 OrElse rgtGroups(intGroupIndex).TotalQuestions <> 0 Then
                        Dim lngTemp As Integer, lngTempC As Integer
                        lngTempC = rgtGroups(intGroupIndex).TotalScorable
                        lngTemp = lngTempC - rgtGroups(intGroupIndex).TotalIncorrect
                        ' Integer division, so 2500 becomes 2.
                        intTimeS = rgtGroups(intGroupIndex).VisitTime \ 1000
                        With sbXML
                            .Append("<RG")
                            ' The form entry is named Form instead of using its marker ID.
                            If Not rgtGroups(intGroupIndex).IsForm Then
                                .AppendFormat(" GN=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).ReportID))
                            Else
                                .Append(" GN=""Form""")
                            End If
                            .AppendFormat(" GT=""{0}""", rgtGroups(intGroupIndex).GroupType)
                            .AppendFormat(" DES=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).Description))
                            .AppendFormat(" RS=""{0}""", rgtGroups(intGroupIndex).RawScore.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" RMX=""{0}""", rgtGroups(intGroupIndex).RawMaxScore.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" RMN=""{0}""", rgtGroups(intGroupIndex).RawMinScore.ToString(CultureInfo.InvariantCulture))
                            ' RCS appears only for raw pass/fail or scaling methods 7 and 8. SS,
                            ' SMX and SMN appear only when some scaling is used, with SCS under
                            ' the matching scaled conditions.
                            If rgtGroups(intGroupIndex).PassFailDetermination = 1 OrElse _
                            rgtGroups(intGroupIndex).ScalingMethod = 7 OrElse rgtGroups(intGroupIndex).ScalingMethod = 8 Then
                                .AppendFormat(" RCS=""{0}""", rgtGroups(intGroupIndex).RawCutScore.ToString(CultureInfo.InvariantCulture))
                            End If
                            If rgtGroups(intGroupIndex).ScalingMethod <> 0 Then
                                .AppendFormat(" SS=""{0}""", rgtGroups(intGroupIndex).ScaledScore.ToString(CultureInfo.InvariantCulture))
                                .AppendFormat(" SMX=""{0}""", rgtGroups(intGroupIndex).ScaledMaxScore.ToString(CultureInfo.InvariantCulture))
                                .AppendFormat(" SMN=""{0}""", rgtGroups(intGroupIndex).ScaledMinScore.ToString(CultureInfo.InvariantCulture))
                                If rgtGroups(intGroupIndex).PassFailDetermination = 2 OrElse _
                                rgtGroups(intGroupIndex).ScalingMethod = 7 OrElse rgtGroups(intGroupIndex).ScalingMethod = 8 Then
                                    .AppendFormat(" SCS=""{0}""", rgtGroups(intGroupIndex).ScaledCutScore.ToString(CultureInfo.InvariantCulture))
                                End If
                            End If
                            ' Same percent as PercentCorrect, recomputed from the locals. lngTempC
                            ' is used as a Boolean, so no scorable items writes 0.
                            If lngTempC Then
                                .AppendFormat(" PC=""{0}""", (Utility.Round(Convert.ToDecimal(lngTemp) / Convert.ToDecimal(lngTempC), 2, 1) * 100).ToString(CultureInfo.InvariantCulture))
                            Else
                                .Append(" PC=""0""")
                            End If
                            .AppendFormat(" PS=""{0}""", rgtGroups(intGroupIndex).PercentScore.ToString(CultureInfo.InvariantCulture))
                            If rgtGroups(intGroupIndex).GroupType <> 0 Then
                                .AppendFormat(" PF=""{0}""", Math.Abs(Convert.ToInt32(rgtGroups(intGroupIndex).Pass)))
                            Else
                                ' The form's pass flag is written as a placeholder because mastery
                                ' failures found later in the outer scan can still change it; the
                                ' outer overload substitutes it.
                                .Append(" PF=""%PF%""")
                            End If
                            If Not String.IsNullOrEmpty(rgtGroups(intGroupIndex).Percentile) Then
                                .AppendFormat(" PCT=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).Percentile))
                            End If
                            If Not String.IsNullOrEmpty(rgtGroups(intGroupIndex).LetterGrade) Then
                                .AppendFormat(" LG=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).LetterGrade))
                            End If
                            If Not String.IsNullOrEmpty(rgtGroups(intGroupIndex).DisplayScore) Then
                                .AppendFormat(" DS=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).DisplayScore))
                            End If
                            If Not String.IsNullOrEmpty(rgtGroups(intGroupIndex).ScoreText) Then
                                .AppendFormat(" ST=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).ScoreText))
                            End If
                            .AppendFormat(" V1=""{0}""", rgtGroups(intGroupIndex).Val1.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" V2=""{0}""", rgtGroups(intGroupIndex).Val2.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" TS=""{0}""", intTimeS)
                            .AppendFormat(" NI=""{0}""", rgtGroups(intGroupIndex).TotalItems)
                            .AppendFormat(" NQ=""{0}""", rgtGroups(intGroupIndex).TotalQuestions)
                            .AppendFormat(" NP=""{0}""", rgtGroups(intGroupIndex).TotalPretest)
                            .AppendFormat(" NIS=""{0}""", lngTempC)
                            .AppendFormat(" NG=""{0}""", rgtGroups(intGroupIndex).TotalItemsGuessed)
                            .AppendFormat(" NGC=""{0}""", rgtGroups(intGroupIndex).TotalItemsGuessedAndCorrect)
                            .AppendFormat(" NS=""{0}""", rgtGroups(intGroupIndex).TotalSkipped)
                            .AppendFormat(" NNC=""{0}""", rgtGroups(intGroupIndex).TotalIncorrect)
                            .AppendFormat(" ND=""{0}""", rgtGroups(intGroupIndex).TotalDiagnostics)
                            ' NINC is questions minus completed, NC is scorable minus incorrect,
                            ' and NSI is scorable minus scorable completed.
                            .AppendFormat(" NINC=""{0}""", rgtGroups(intGroupIndex).TotalQuestions - rgtGroups(intGroupIndex).TotalCompleted)
                            .AppendFormat(" NNV=""{0}""", rgtGroups(intGroupIndex).TotalNotVisited)
                            .AppendFormat(" NU=""{0}""", rgtGroups(intGroupIndex).TotalUnscored)
                            .AppendFormat(" NC=""{0}""", rgtGroups(intGroupIndex).TotalScorable - rgtGroups(intGroupIndex).TotalIncorrect)
                            .AppendFormat(" NSI=""{0}""", rgtGroups(intGroupIndex).TotalScorable - rgtGroups(intGroupIndex).TotalScorableCompleted)
                            .AppendFormat(" NSS=""{0}""", rgtGroups(intGroupIndex).TotalScorableSkipped)
                            .AppendFormat(" NSNV=""{0}""", rgtGroups(intGroupIndex).TotalScorableNotVisited)
                            .AppendFormat(" NPS=""{0}""", rgtGroups(intGroupIndex).TotalPartialScores)
                            .AppendFormat(" SE=""{0}""", rgtGroups(intGroupIndex).StandardError.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" INF=""{0}""", rgtGroups(intGroupIndex).Information.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" LIK=""{0}""", rgtGroups(intGroupIndex).Likelihood.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" NSO=""{0}""", rgtGroups(intGroupIndex).TotalStrikeouts)
                            .AppendFormat(" CC=""{0}""", rgtGroups(intGroupIndex).CloneCount.ToString(CultureInfo.InvariantCulture))
                            .AppendFormat(" CP=""{0}""", rgtGroups(intGroupIndex).ClonePoints.ToString(CultureInfo.InvariantCulture))
                            If rgtGroups(intGroupIndex).ProbabilitiesSet Then
                                .AppendFormat(" PBA=""{0}""", rgtGroups(intGroupIndex).ProbabilityBelowAverage.ToString(CultureInfo.InvariantCulture))
                                .AppendFormat(" PA=""{0}""", rgtGroups(intGroupIndex).ProbabilityAverage.ToString(CultureInfo.InvariantCulture))
                                .AppendFormat(" PAA=""{0}""", rgtGroups(intGroupIndex).ProbabilityAboveAverage.ToString(CultureInfo.InvariantCulture))
                                .AppendFormat(" PE=""{0}""", rgtGroups(intGroupIndex).ProbabilityExcellent.ToString(CultureInfo.InvariantCulture))
                            End If
                            .AppendFormat(" MS=""{0}""", Math.Abs(Convert.ToInt32(rgtGroups(intGroupIndex).Mastery)))
                            ' Positions never filled are spaces and are removed here, so ' + -N'
                            ' is written as '+-N'.
                            If Not rgtGroups(intGroupIndex).ItemStatusByDelivery Is Nothing AndAlso rgtGroups(intGroupIndex).ItemStatusByDelivery.Length > 0 Then
                                .AppendFormat(" ISBS=""{0}""", rgtGroups(intGroupIndex).ItemStatusByDelivery.Replace(" ", ""))
                            End If
                            If Not rgtGroups(intGroupIndex).ItemStatusByDifficulty Is Nothing AndAlso rgtGroups(intGroupIndex).ItemStatusByDifficulty.Length > 0 Then
                                .AppendFormat(" ISBD=""{0}""", rgtGroups(intGroupIndex).ItemStatusByDifficulty.Replace(" ", ""))
                            End If

                            If Not String.IsNullOrEmpty(rgtGroups(intGroupIndex).ParentID) Then
                                ' A parent ID equal to the form marker is written as Form,
                                ' matching the form's own GN.
                                If rgtGroups(intGroupIndex).ParentID = "!!!" Then
                                    .Append(" PRG=""Form""")
                                Else
                                    .AppendFormat(" PRG=""{0}""", Utility.EncodeXmlAttibute(rgtGroups(intGroupIndex).ParentID))
                                End If
                            End If


                            .Append(" />")
                        End With
                    End If
                End If
            End With

            If blnReturnXML Then
                If intGroupIndex = 0 Then sbXML.Append("</root>")

                Return sbXML.ToString
            End If

            Return ""

        Catch objException As Exception

            ' Each recursion level wraps the failure again, so a nested failure arrives with one
            ' GradeReportingGroups prefix per level.
            Throw New Exception("GradeReportingGroups." & strSumXML, objException)

        End Try

    End Function

    ''' <summary>
    ''' Adds one result item to a group and then, through ParentIndex, to each ancestor, sharing the
    ''' same ByRef item data. It counts totals, writes the item's status character and accumulates
    ''' raw scores or adaptive responses according to each group's own ScoringType. Index 0 or below
    ''' does nothing.
    ''' </summary>
    Private Sub ApplyReportingGroupData(ByVal lngGroupIndex As Integer, ByVal rgtGroups() As ReportingGroupType, _
        ByRef rptItemData As ReportItemData)

        Dim strIS As Char
        Dim aidItem As AdaptiveItemData

        If lngGroupIndex <= 0 Then Exit Sub

        With rgtGroups(lngGroupIndex)

            ' Every item that reaches a group counts in TotalItems, whatever its type.
            .TotalItems += 1

            If rptItemData.Clone = 1 Then .CloneCount += 1

            ' Only questions (object type 4 that are neither tutorial nor survey) in a scored
            ' group feed the question totals and scores.
            If .IsScored AndAlso rptItemData.ObjectType = 4 AndAlso rptItemData.Tutorial = 0 AndAlso rptItemData.Survey = 0 Then

                .TotalQuestions += 1
                If rptItemData.Strikeout <> 0 Then .TotalStrikeouts += 1
                If rptItemData.Diagnostic <> 0 Then

                    .TotalDiagnostics += 1

                End If
                If rptItemData.Completed <> 0 Then
                    .TotalCompleted += 1
                End If
                If rptItemData.Marked <> 0 Then
                    .TotalItemsGuessed += 1
                End If
                If rptItemData.MarkedForComment <> 0 Then
                    .TotalItemsMarkedForComment += 1
                End If
                If rptItemData.Marked <> 0 AndAlso rptItemData.Correct <> 0 Then
                    .TotalItemsGuessedAndCorrect += 1
                End If
                ' VisitTime is used as a Boolean, so only non-zero times are added.
                If rptItemData.VisitTime Then
                    .VisitTime += rptItemData.VisitTime
                End If
                ' NumVisits 0 means not visited. A visited item that is not complete and has no
                ' answer counts as skipped.
                If rptItemData.NumVisits = 0 Then
                    .TotalNotVisited += 1
                End If
                If rptItemData.NumVisits > 0 AndAlso rptItemData.Unanswered = 1 Then
                    .TotalSkipped += 1
                End If

                ' Pretest and unscored questions count only in their own totals and never reach
                ' the score.
                If rptItemData.Pretest <> 0 Then
                    'This is a pretest item.
                    .TotalPretest += 1
                Else

                    If rptItemData.Unscored <> 0 Then
                        .TotalUnscored += 1
                    Else
                        'This is a posttest item
                        If rptItemData.Clone <> 1 Then .TotalScorable += 1


                        'Now its time to test for partial credit and print the strings.
                        strIS = "-"c
                        ' The first matching rule wins: not visited gives N, unanswered gives S,
                        ' correct gives +, and anything else stays -.
                        If rptItemData.NumVisits = 0 Then
                            strIS = "N"c
                        ElseIf rptItemData.Unanswered = 1 Then
                            strIS = "S"c
                        ElseIf rptItemData.Correct = 1 Then
                            strIS = "+"c
                        End If

                        ' The string starts as NumItems spaces and grows when a position lies
                        ' beyond its end. With NumItems 3 and SequenceOrder 4 it becomes five
                        ' characters, and the status goes into the last one.
                        If rptItemData.SequenceOrder >= 0 Then
                            If String.IsNullOrEmpty(.ItemStatusByDelivery) Then .ItemStatusByDelivery = String.Empty.PadRight(.NumItems, " "c)
                            If rptItemData.SequenceOrder >= .ItemStatusByDelivery.Length Then
                                .ItemStatusByDelivery = .ItemStatusByDelivery.PadRight(rptItemData.SequenceOrder + 1, " "c)
                            End If

                            .ItemStatusByDelivery = _
                                .ItemStatusByDelivery.Remove(rptItemData.SequenceOrder, 1).Insert(rptItemData.SequenceOrder, strIS)

                            ' Resetting to -1 on the ByRef data stops the ancestors, reached by
                            ' the recursive call below, from writing the same character again. The
                            ' caller sets fresh positions before each parent link.
                            rptItemData.SequenceOrder = -1
                        End If

                        If rptItemData.DifficultyOrder >= 0 Then
                            If String.IsNullOrEmpty(.ItemStatusByDifficulty) Then .ItemStatusByDifficulty = String.Empty.PadRight(.NumItems, " "c)
                            If rptItemData.DifficultyOrder >= .ItemStatusByDifficulty.Length Then
                                .ItemStatusByDifficulty = .ItemStatusByDifficulty.PadRight(rptItemData.DifficultyOrder + 1, " "c)
                            End If

                            .ItemStatusByDifficulty = _
                                .ItemStatusByDifficulty.Remove(rptItemData.DifficultyOrder, 1).Insert(rptItemData.DifficultyOrder, strIS)

                            rptItemData.DifficultyOrder = -1
                        End If

                        ' Clones are left out of the scorable, skipped, completed, incorrect and
                        ' partial counts.
                        If rptItemData.Clone <> 1 Then

                            If rptItemData.NumVisits = 0 Then .TotalScorableNotVisited += 1
                            If rptItemData.NumVisits > 0 AndAlso rptItemData.Unanswered = 1 Then .TotalScorableSkipped += 1

                            If rptItemData.Completed <> 0 Then
                                .TotalScorableCompleted += 1
                            End If

                            ' Correct 0 counts as incorrect; a non-zero raw score on such an item
                            ' also counts as partial credit.
                            If rptItemData.Correct = 0 Then
                                .TotalIncorrect += 1
                                If rptItemData.RawScore > 0 Then .TotalPartialScores += 1
                            End If
                        End If


                        Select Case .ScoringType
                            ' For example, an item with raw score 0.5 and maximum 1, in a group of
                            ' Weight 2, adds 1 to RawScore and, with a computed maximum, 2 to
                            ' RawMaxScore.
                            Case 1, 11 'Weighted raw score
                                If rptItemData.Clone <> 1 Then
                                    .RawScore += rptItemData.RawScore * .Weight
                                    If .CalculateRawMaxScore Then
                                        .RawMaxScore += rptItemData.RawMaxScore * .Weight
                                        If .ScalingMethod = 0 OrElse .ScalingMethod = 6 Then
                                            .ScaledMaxScore = .RawMaxScore
                                        End If
                                    End If
                                Else
                                    .ClonePoints += rptItemData.RawScore * .Weight
                                End If
                            ' Scores for these types come from scripts or from the children during
                            ' grading, so nothing accumulates here.
                            Case 2, 3, 4  'Script-defined and group averages
                            Case 5, 6, 7, 8, 9, 10, 12, 13, 14 'Adaptive
                                If .AdaptiveItems Is Nothing Then .AdaptiveItems = New ArrayList
                                ' On an adaptive form only completed items become responses.
                                ' Incomplete items and clones fall through and add their raw score
                                ' to RawScore instead.
                                If (Not mblnIsAdaptiveForm) OrElse rptItemData.Completed = 1 Then
                                    If rptItemData.Clone <> 1 Then
                                        aidItem = New AdaptiveItemData()
                                        aidItem.Correct = rptItemData.Correct <> 0
                                        aidItem.Difficulty = rptItemData.Difficulty

                                        aidItem.Discrimination = rptItemData.Discrimination
                                        aidItem.GuessProbability = rptItemData.GuessProbability

                                        ' Each running probability is multiplied by p for a
                                        ' correct answer and by 1 - p for an incorrect one. For
                                        ' example, 0.25 with p 0.8 becomes 0.2 if correct and 0.05
                                        ' if incorrect.
                                        If (rptItemData.ProbabilityBelowAverage > 0) AndAlso (rptItemData.ProbabilityBelowAverage < 1) Then
                                            .ProbabilityBelowAverage *= (rptItemData.Correct * rptItemData.ProbabilityBelowAverage) + ((1 - rptItemData.Correct) * (1 - rptItemData.ProbabilityBelowAverage))
                                            .ProbabilitiesSet = True
                                        End If
                                        If (rptItemData.ProbabilityAverage > 0) AndAlso (rptItemData.ProbabilityAverage < 1) Then
                                            .ProbabilityAverage *= (rptItemData.Correct * rptItemData.ProbabilityAverage) + ((1 - rptItemData.Correct) * (1 - rptItemData.ProbabilityAverage))
                                            .ProbabilitiesSet = True
                                        End If
                                        If (rptItemData.ProbabilityAboveAverage > 0) AndAlso (rptItemData.ProbabilityAboveAverage < 1) Then
                                            .ProbabilityAboveAverage *= (rptItemData.Correct * rptItemData.ProbabilityAboveAverage) + ((1 - rptItemData.Correct) * (1 - rptItemData.ProbabilityAboveAverage))
                                            .ProbabilitiesSet = True
                                        End If
                                        If (rptItemData.ProbabilityExcellent > 0) AndAlso (rptItemData.ProbabilityExcellent < 1) Then
                                            .ProbabilityExcellent *= (rptItemData.Correct * rptItemData.ProbabilityExcellent) + ((1 - rptItemData.Correct) * (1 - rptItemData.ProbabilityExcellent))
                                            .ProbabilitiesSet = True
                                        End If

                                        aidItem.Sequence = rptItemData.Sequence
                                        aidItem.Strand = rptItemData.Strand
                                        aidItem.TotalSteps = rptItemData.TotalSteps
                                        aidItem.MaxScore = rptItemData.RawMaxScore
                                        ' A multi-step item carries its steps and raw score;
                                        ' otherwise the response score is 1 for correct and 0 for
                                        ' incorrect.
                                        If rptItemData.TotalSteps > 0 Then
                                            ReDim aidItem.Steps(rptItemData.TotalSteps)
                                            aidItem.Steps(0) = 0
                                            For intX As Integer = 1 To rptItemData.TotalSteps
                                                aidItem.Steps(intX) = rptItemData.Steps(intX)
                                            Next

                                            aidItem.Score = rptItemData.RawScore
                                        Else
                                            aidItem.Score = Math.Abs(Convert.ToInt32(rptItemData.Correct))
                                        End If
                                        ' Exit Select skips the RawScore addition below, so a
                                        ' collected response is scored only by the ability
                                        ' estimate.
                                        .AdaptiveItems.Add(aidItem)
                                        Exit Select
                                    End If
                                End If
                                .RawScore += rptItemData.RawScore
                            ' Default types count correct answers, since Correct is 0 or 1; clones
                            ' add to ClonePoints instead.
                            Case Else 'Raw score = number correct
                                If rptItemData.Clone <> 1 Then
                                    .RawScore += Convert.ToDecimal(rptItemData.Correct)
                                Else
                                    'Clone item
                                    .ClonePoints += Convert.ToDecimal(rptItemData.Correct)
                                End If
                        End Select

                    End If
                End If
            ElseIf rptItemData.ObjectType = 4 AndAlso rptItemData.Tutorial = 0 AndAlso rptItemData.Survey = 0 Then
                ' A question that reaches a group which is not scored stops here and is not passed
                ' to that group's parents; other object types continue upward.
                Exit Sub
            End If

        End With

        ' Parents accumulate the same item with their own scoring type and weight; the chain ends
        ' at ParentIndex 0.
        If rgtGroups(lngGroupIndex).ParentIndex <> 0 Then
            ApplyReportingGroupData(rgtGroups(lngGroupIndex).ParentIndex, rgtGroups, rptItemData)
        End If

    End Sub

    ''' <summary>
    ''' Only the exact text 1 makes the form adaptive; a missing attribute counts as 0.
    ''' </summary>
    Private Sub SetAdaptiveFlag()
        mblnIsAdaptiveForm = VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "Adaptive", "0").Equals("1")
    End Sub

    ''' <summary>
    ''' Grades the reporting groups with XML output and saves the result through the storage object.
    ''' On the first call it also parses the blob and accumulates the result items.
    ''' </summary>
    Private Sub ScoreReportingGroups()

        Dim lngItemKey As Long
        Dim lngItemIndex As Integer
        Dim lngIndex1 As Integer
        Dim strResultGroups As String
        Dim rptItemData As ReportItemData
        Dim objXML As XmlElement

        SetAdaptiveFlag()

        ' A group count of zero means the arrays were never parsed, so this parses, accumulates
        ' every result item and grades. Otherwise the stored graded values are only re-rendered.
        If mlngNumGroups = 0 Then

            '
            ' First time; get reporting group and items data
            '
            GetReportingGroupsAndItemsFromData(mbytReportingData, mlngNumGroups, mrgtGroups, mlngNumItems, mrgtItems)

            ' Each Props/Item element is matched by Key, and items with no reporting link are
            ' ignored. Each parent link gets its own order positions before accumulation.
            For Each objXML In Me.ResultXml.DocumentElement.SelectNodes("Props/Item")

                rptItemData = New ReportItemData
                lngItemKey = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objXML, "Key", "0"))
                FillReportItemData(rptItemData, objXML)
                lngItemIndex = GetItemIndex(lngItemKey, mlngNumItems, mrgtItems)

                If lngItemIndex <> 0 Then
                    With mrgtItems(lngItemIndex)
                        For lngIndex1 = 1 To .NumParents
                            rptItemData.SequenceOrder = .Parents(lngIndex1).SequenceOrder
                            rptItemData.DifficultyOrder = .Parents(lngIndex1).DifficultyOrder
                            ApplyReportingGroupData(.Parents(lngIndex1).Index, mrgtGroups, rptItemData)
                        Next
                    End With
                End If
            Next
            strResultGroups = GradeReportingGroups(mlngNumGroups, mrgtGroups)
        Else
            strResultGroups = GradeReportingGroups(mlngNumGroups, mrgtGroups, True, True)
        End If

        ' Saved only when at least one RG element was produced.
        If strResultGroups.IndexOf("<RG", StringComparison.Ordinal) <> -1 Then
            Me.StorageObject.SaveResultGroups(Me.ResultID, Me.UseStoredProcedureScoring, strResultGroups)
        End If

    End Sub

    ''' <summary>
    ''' Parses the group half of the blob into fresh arrays, which replace any earlier state. It
    ''' then accumulates every result item into them and grades without rendering XML.
    ''' </summary>
    Private Sub GetScoredReportingGroups()

        '
        ' Return XML describing current status of reporting groups
        '
        Dim lngItemKey As Long
        Dim lngItemIndex As Integer
        Dim lngIndex1 As Integer
        Dim objXML As XmlElement = Nothing
        '
        ' First time; get reporting group and items data
        '
        GetReportingGroupsAndItemsFromData(mbytReportingData, mlngNumGroups, mrgtGroups, mlngNumItems, mrgtItems)

        SetAdaptiveFlag()


        For Each objXML In Me.ResultXml.DocumentElement.SelectNodes("Props/Item")

            Dim rptItemData As New ReportItemData
            lngItemKey = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objXML, "Key", "0"))
            FillReportItemData(rptItemData, objXML)
            lngItemIndex = GetItemIndex(lngItemKey, mlngNumItems, mrgtItems)

            If lngItemIndex <> 0 Then
                With mrgtItems(lngItemIndex)
                    For lngIndex1 = 1 To .NumParents
                        rptItemData.SequenceOrder = .Parents(lngIndex1).SequenceOrder
                        rptItemData.DifficultyOrder = .Parents(lngIndex1).DifficultyOrder
                        ApplyReportingGroupData(.Parents(lngIndex1).Index, mrgtGroups, rptItemData)
                    Next
                End With
            End If
        Next

        ' The grading result stays in the arrays; the returned text is empty and is discarded.
        GradeReportingGroups(mlngNumGroups, mrgtGroups, False)

    End Sub

    ''' <summary>
    ''' Reads one Props/Item element into the item data. Integer flag attributes end up as 0 or 1,
    ''' decimals are parsed with the invariant culture, and the adaptive fields are read only when a
    ''' Diff attribute is present.
    ''' </summary>
    Private Sub FillReportItemData(ByRef rptItemData As ReportItemData, ByVal itemElement As XmlElement)

        ' Flag attributes must hold integer text. Math.Abs turns -1 into 1, so every flag ends up
        ' 0 or 1, and DiagnosticCode matters only as zero or non-zero.
        rptItemData.Diagnostic = Math.Abs(Convert.ToInt32 _
                    (Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "DiagnosticCode", "0")) <> 0))
        rptItemData.Completed = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Complete", "0")))
        rptItemData.Marked = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Marked", "0")))
        rptItemData.MarkedForComment = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Comark", "0")))
        rptItemData.Correct = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Correct", "0")))
        rptItemData.Pretest = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "PT", "0")))
        rptItemData.Unscored = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "US", "0")))
        rptItemData.Survey = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Svy", "0")))
        rptItemData.Tutorial = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Tut", "0")))
        rptItemData.VisitTime = Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Time", "0"))
        rptItemData.Sequence = Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Seq", "0"))
        rptItemData.NumVisits = Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Visits", "0"))
        rptItemData.ObjectType = Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "OT", "0"))
        rptItemData.RawScore = Convert.ToDecimal _
                (VELTADORUtility.GetAttributeValue(itemElement, "RawScore", "0"), CultureInfo.InvariantCulture)
        rptItemData.RawMaxScore = Convert.ToDecimal _
                (VELTADORUtility.GetAttributeValue(itemElement, "MXS", "1"), CultureInfo.InvariantCulture)
        ' Unanswered is 1 when the item is not complete and its ans attribute is missing or empty.
        rptItemData.Unanswered = Math.Abs(Convert.ToInt32 _
        (rptItemData.Completed = 0 AndAlso VELTADORUtility.GetAttributeValue(itemElement, "ans", "").Length = 0))
        rptItemData.Strand = Convert.ToInt64(VELTADORUtility.GetAttributeValue(itemElement, "Strand", "0"))
        rptItemData.Clone = Math.Abs(Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Clone", "0")))
        ' Any non-empty so attribute counts as a strikeout.
        If VELTADORUtility.GetAttributeValue(itemElement, "so", "").Length > 0 Then
            rptItemData.Strikeout = 1
        Else
            rptItemData.Strikeout = 0
        End If

        ' Adaptive values are read only when a Diff attribute exists; without it they stay 0.
        If itemElement.GetAttributeNode("Diff") Is Nothing Then
        Else
            'this is an adaptive section

            rptItemData.Difficulty = _
            Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "Diff", "0"), CultureInfo.InvariantCulture)
            ' Dscrm falls back to a fixed constant when absent, and Guess falls back to 0.
            rptItemData.Discrimination = _
            Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "Dscrm", Convert.ToString(0.5875440658049353701527614571D, CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
            rptItemData.GuessProbability = _
            Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "Guess", Convert.ToString(0D)), CultureInfo.InvariantCulture)

            rptItemData.ProbabilityBelowAverage = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "PR1", "0"), CultureInfo.InvariantCulture)
            rptItemData.ProbabilityAverage = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "PR2", "0"), CultureInfo.InvariantCulture)
            rptItemData.ProbabilityAboveAverage = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "PR3", "0"), CultureInfo.InvariantCulture)
            rptItemData.ProbabilityExcellent = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, "PR4", "0"), CultureInfo.InvariantCulture)
            ' RSC defaults to 1. RSC 2 reads RS1 and RS2 into Steps(1) and Steps(2), with Steps(0)
            ' set to 0.
            rptItemData.TotalSteps = Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "RSC", "1"))

            If rptItemData.TotalSteps >= 1 Then
                ReDim rptItemData.Steps(rptItemData.TotalSteps)
                rptItemData.Steps(0) = 0
                For intX As Integer = 1 To rptItemData.TotalSteps
                    rptItemData.Steps(intX) = _
                    Convert.ToDecimal(VELTADORUtility.GetAttributeValue(itemElement, String.Format("RS{0}", intX), "0"), CultureInfo.InvariantCulture)
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Section counterpart of GetScoredReportingGroups. It parses the section half of the blob into
    ''' fresh arrays, accumulates every result item through the section links and grades without
    ''' XML.
    ''' </summary>
    Private Sub GetScoredSections()

        '
        ' Return XML describing current status of reporting groups
        '
        Dim lngItemKey As Long
        Dim lngItemIndex As Integer
        Dim lngIndex1 As Integer
        Dim objXML As XmlElement

        '
        ' First time; get reporting group and items data
        '
        GetReportingGroupsAndItemsFromData(mbytReportingData, mlngNumSections, mrgtSections, mlngNumSectionItems, mrgtSectionItems, True)

        SetAdaptiveFlag()

        For Each objXML In Me.ResultXml.DocumentElement.SelectNodes("Props/Item")

            Dim rptItemData As New ReportItemData
            lngItemKey = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objXML, "Key", "0"))
            FillReportItemData(rptItemData, objXML)
            lngItemIndex = GetItemIndex(lngItemKey, mlngNumSectionItems, mrgtSectionItems)

            If lngItemIndex <> 0 Then
                With mrgtSectionItems(lngItemIndex)
                    For lngIndex1 = 1 To .NumParents
                        rptItemData.SequenceOrder = .Parents(lngIndex1).SequenceOrder
                        rptItemData.DifficultyOrder = .Parents(lngIndex1).DifficultyOrder
                        ApplyReportingGroupData(.Parents(lngIndex1).Index, mrgtSections, rptItemData)
                    Next
                End With
            End If
        Next

        'Now sum everything up to the section level.
        'Reporting item and grouping ordering is guaranteed
        'here or in the calling method (that is, parents
        'should appear before children).

        GradeReportingGroups(mlngNumSections, mrgtSections, False)

    End Sub

    ''' <summary>
    ''' Depth-first walk that appends ~~ and the ReportID of every group whose ParentID equals the
    ''' given ID (ordinal, case-sensitive), recursing under each one. With A holding B and C, and B
    ''' holding D, the list grows by ~~B~~D~~C, following array order.
    ''' </summary>
    Private Sub GetReportIDList(ByVal strParentID As String, ByVal sbList As StringBuilder)
        Dim i As Integer

        For i = 1 To mlngNumGroups
            With mrgtGroups(i)

                If strParentID.Equals(.ParentID, StringComparison.Ordinal) Then
                    sbList.Append("~~")
                    sbList.Append(.ReportID)
                    GetReportIDList(.ReportID, sbList)
                End If

            End With

        Next


    End Sub

#End Region

#Region "Public Utility Functions"

    ''' <summary>
    ''' Links an item key to a reporting group by ID, after making sure groups are set up. Totals
    ''' already accumulated are not recomputed; the new link shows in later lookups and in
    ''' GetReportingGroupData.
    ''' </summary>
    Public Sub AddItem(ByVal itemKey As Long, ByVal parentId As String)
        Dim strParentID As String
        Dim i As Integer
        Dim intIndex As Integer
        Dim intSubIndex As Integer
        Dim intParentIndex As Integer
        Dim lngNewReportNumItems As Integer
        strParentID = parentId

        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If

        'Make sure that the new parent is in the list of reporting items
        i = mlngNumItems
        intIndex = GetItemIndex(itemKey, mlngNumItems, mrgtItems)
        intSubIndex = 1
        ' A new key is appended with a single parent link, and the item links are re-sorted so the
        ' binary searches keep working.
        If intIndex = 0 Then
            i += 1
            ReDim Preserve mrgtItems(i)
            mrgtItems(i).Key = itemKey
            mrgtItems(i).NumParents = 1
            intSubIndex = 1
            ReDim mrgtItems(i).Parents(mrgtItems(i).NumParents)
            mrgtItems(i).Parents(intSubIndex).ID = strParentID
            'Make sure that the new parent is in the list of reporting groups
            If Not String.IsNullOrEmpty(strParentID) Then
                ' An unknown parent ID resolves to 0, and the key is then registered on the root
                ' entry.
                intParentIndex = GetGroupIndex(strParentID, mlngNumGroups, mrgtGroups)
                mrgtItems(i).Parents(intSubIndex).Index = intParentIndex
                lngNewReportNumItems = mrgtGroups(intParentIndex).NumItems + 1
                mrgtGroups(intParentIndex).NumItems = lngNewReportNumItems
                ReDim Preserve mrgtGroups(intParentIndex).ItemKey(lngNewReportNumItems)
                mrgtGroups(intParentIndex).ItemKey(lngNewReportNumItems) = itemKey
            End If
            mlngNumItems = i
            If mlngNumItems > 0 Then
                Array.Sort(mrgtItems, 1, mlngNumItems, New ReportingItemSort)
            End If
            'If the parent is not in the list of parents, add it.
        ElseIf Array.FindIndex(mrgtItems(intIndex).Parents, Function(p As ReportingItemParentType) p.ID = strParentID) = -1 Then
            ' An existing item gains the parent only if no link with that ID exists yet. The keys
            ' do not change, so no re-sort is needed, and the new link keeps order positions of 0.
            mrgtItems(intIndex).NumParents += 1
            intSubIndex = mrgtItems(intIndex).NumParents
            ReDim Preserve mrgtItems(intIndex).Parents(mrgtItems(intIndex).NumParents)
            mrgtItems(intIndex).Parents(intSubIndex).ID = strParentID

            'Make sure that the new parent is in the list of reporting groups
            If Not String.IsNullOrEmpty(strParentID) Then
                intParentIndex = GetGroupIndex(strParentID, mlngNumGroups, mrgtGroups)
                mrgtItems(intIndex).Parents(intSubIndex).Index = intParentIndex
                lngNewReportNumItems = mrgtGroups(intParentIndex).NumItems + 1
                mrgtGroups(intParentIndex).NumItems = lngNewReportNumItems
                ReDim Preserve mrgtGroups(intParentIndex).ItemKey(lngNewReportNumItems)
                mrgtGroups(intParentIndex).ItemKey(lngNewReportNumItems) = itemKey
            End If
        End If


    End Sub

    ''' <summary>
    ''' Merges another report's groups and item links into this one, after setting up both. Groups
    ''' missing by ReportID are appended with a copy of their definition, the array is re-sorted
    ''' with stored indexes remapped, and then missing items and missing parent links are added.
    ''' </summary>
    Friend Sub ImportReportingGroups(ByVal reportToImport As Report)
        Dim intNumGroups As Integer
        Dim blnGroupsAdded As Boolean
        Dim intNumItems As Integer
        Dim rgtImportGroup As ReportingGroupType
        Dim intGroupIndex As Integer
        Dim lngKey As Long
        Dim intItemIndex As Integer
        Dim strParentID As String
        Dim intParentIndex As Integer
        Dim intNewNumItems As Integer
        Dim intSubIndex As Integer

        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        reportToImport.SetupReportingGroups()

        intNumGroups = mlngNumGroups
        blnGroupsAdded = False

        'Add the groups that are not in this report yet
        For i As Integer = 1 To reportToImport.ReportingGroupCount
            rgtImportGroup = reportToImport.ReportingGroup(i)
            ' The imported form (the marker ID or GroupType 0) is never copied, and groups already
            ' present by ReportID keep their own definition.
            If Not rgtImportGroup.ReportID.Equals("!!!", StringComparison.Ordinal) AndAlso rgtImportGroup.GroupType <> 0 Then
                intGroupIndex = GetReportingGroupIndexByReportID(rgtImportGroup.ReportID)
                If intGroupIndex = 0 Then
                    blnGroupsAdded = True
                    intNumGroups += 1
                    intGroupIndex = intNumGroups
                    ReDim Preserve mrgtGroups(intNumGroups)
                    mrgtGroups(intGroupIndex).ReportID = rgtImportGroup.ReportID
                    mrgtGroups(intGroupIndex).Name = rgtImportGroup.Name
                    mrgtGroups(intGroupIndex).IsForm = False
                    mrgtGroups(intGroupIndex).GroupType = rgtImportGroup.GroupType
                    mrgtGroups(intGroupIndex).ParentID = rgtImportGroup.ParentID
                    mrgtGroups(intGroupIndex).Description = rgtImportGroup.Description
                    mrgtGroups(intGroupIndex).IsScored = rgtImportGroup.IsScored
                    mrgtGroups(intGroupIndex).ScoringType = rgtImportGroup.ScoringType
                    mrgtGroups(intGroupIndex).ScalingMethod = rgtImportGroup.ScalingMethod
                    mrgtGroups(intGroupIndex).ScalingTable = rgtImportGroup.ScalingTable
                    mrgtGroups(intGroupIndex).RawMinScore = rgtImportGroup.RawMinScore
                    mrgtGroups(intGroupIndex).CalculateRawMinScore = mrgtGroups(intGroupIndex).CalculateRawMinScore
                    mrgtGroups(intGroupIndex).RawCutScore = rgtImportGroup.RawCutScore
                    mrgtGroups(intGroupIndex).RawMaxScore = rgtImportGroup.RawMaxScore
                    ' The raw maximum is computed from items when the imported maximum is 0, and
                    ' the scaled bounds fall back to the raw bounds when no scaling is used. This
                    ' mirrors the XML build rules.
                    If rgtImportGroup.RawMaxScore = 0 Then
                        mrgtGroups(intGroupIndex).CalculateRawMaxScore = True
                    Else
                        mrgtGroups(intGroupIndex).CalculateRawMaxScore = False
                    End If
                    If rgtImportGroup.ScalingMethod <> 0 Then
                        mrgtGroups(intGroupIndex).ScaledMinScore = rgtImportGroup.ScaledMinScore
                        mrgtGroups(intGroupIndex).ScaledCutScore = rgtImportGroup.ScaledCutScore
                        mrgtGroups(intGroupIndex).ScaledMaxScore = rgtImportGroup.ScaledMaxScore
                    Else
                        mrgtGroups(intGroupIndex).ScaledMinScore = rgtImportGroup.RawMinScore
                        mrgtGroups(intGroupIndex).ScaledCutScore = rgtImportGroup.RawCutScore
                        mrgtGroups(intGroupIndex).ScaledMaxScore = rgtImportGroup.RawMaxScore
                    End If
                    mrgtGroups(intGroupIndex).PercentCutScore = rgtImportGroup.PercentCutScore
                    mrgtGroups(intGroupIndex).AMin = rgtImportGroup.AMin
                    mrgtGroups(intGroupIndex).BMin = rgtImportGroup.BMin
                    mrgtGroups(intGroupIndex).AMax = rgtImportGroup.AMax
                    mrgtGroups(intGroupIndex).BMax = rgtImportGroup.BMax
                    mrgtGroups(intGroupIndex).Precision = rgtImportGroup.Precision
                    mrgtGroups(intGroupIndex).RoundingMethod = rgtImportGroup.RoundingMethod
                    mrgtGroups(intGroupIndex).PassFailDetermination = rgtImportGroup.PassFailDetermination
                    mrgtGroups(intGroupIndex).Weight = rgtImportGroup.Weight
                    mrgtGroups(intGroupIndex).ScoreInterpretationTable = rgtImportGroup.ScoreInterpretationTable
                    mrgtGroups(intGroupIndex).ScoringScript = rgtImportGroup.ScoringScript
                    mrgtGroups(intGroupIndex).ScoringScriptLanguage = rgtImportGroup.ScoringScriptLanguage
                    mrgtGroups(intGroupIndex).StartAbility = rgtImportGroup.StartAbility
                    mrgtGroups(intGroupIndex).StartInformation = rgtImportGroup.StartInformation
                    mrgtGroups(intGroupIndex).Mastery = rgtImportGroup.Mastery
                    mrgtGroups(intGroupIndex).Critical = rgtImportGroup.Critical
                    mrgtGroups(intGroupIndex).SectionTimeout = rgtImportGroup.SectionTimeout
                    mrgtGroups(intGroupIndex).ProbabilityBelowAverage = 0.25D
                    mrgtGroups(intGroupIndex).ProbabilityAverage = 0.25D
                    mrgtGroups(intGroupIndex).ProbabilityAboveAverage = 0.25D
                    mrgtGroups(intGroupIndex).ProbabilityExcellent = 0.25D
                    mrgtGroups(intGroupIndex).ProbabilitiesSet = False
                    mrgtGroups(intGroupIndex).UseReportMinCompleted = rgtImportGroup.UseReportMinCompleted
                    mrgtGroups(intGroupIndex).UseReportMinRawScore = rgtImportGroup.UseReportMinRawScore
                    mrgtGroups(intGroupIndex).UseReportMinScaledScore = rgtImportGroup.UseReportMinScaledScore
                    mrgtGroups(intGroupIndex).UseReportMinTime = rgtImportGroup.UseReportMinTime
                    mrgtGroups(intGroupIndex).UseReportMinTotalItems = rgtImportGroup.UseReportMinTotalItems
                    ' New groups start with no items, no children and no parent index; their
                    ' ParentID is kept.
                    mrgtGroups(intGroupIndex).NumAuxScores = 0
                    ReDim mrgtGroups(intGroupIndex).AuxScore(0)
                    mrgtGroups(intGroupIndex).NumItems = 0
                    ReDim mrgtGroups(intGroupIndex).ItemKey(0)
                End If
            End If
            rgtImportGroup = Nothing
        Next
        mlngNumGroups = intNumGroups
        If mlngNumGroups > 0 Then
            ' Sorting moves existing groups. When any group was added, the parent indexes stored
            ' on items are recomputed below. The groups' own parent, child and form indexes are
            ' mapped to the new positions by ReportID here.
            Dim strOldReportIDs(mlngNumGroups) As String
            For i As Integer = 0 To mlngNumGroups
                strOldReportIDs(i) = mrgtGroups(i).ReportID
            Next
            Array.Sort(mrgtGroups, 1, mlngNumGroups, New ReportingGroupSort)
            For i As Integer = 0 To mlngNumGroups
                With mrgtGroups(i)
                    If .ParentIndex > 0 Then .ParentIndex = GetGroupIndex(strOldReportIDs(.ParentIndex), mlngNumGroups, mrgtGroups)
                    For j As Integer = 1 To .NumChildren
                        If .ChildIndex(j) > 0 Then .ChildIndex(j) = GetGroupIndex(strOldReportIDs(.ChildIndex(j)), mlngNumGroups, mrgtGroups)
                    Next
                End With
            Next
            ' Only a positive form index is remapped; 0 and -1 stay as they are.
            If mintGroupType0Index > 0 Then mintGroupType0Index = GetGroupIndex(strOldReportIDs(mintGroupType0Index), mlngNumGroups, mrgtGroups)
        End If

        'Add the items and their parents
        intNumItems = mlngNumItems
        ' Imported item links are matched by Key. New keys copy every parent link by ID, existing
        ' keys gain only the parent IDs they lack, and each new link registers the key on its
        ' parent group.
        For i As Integer = 1 To reportToImport.mlngNumItems
            With reportToImport.mrgtItems(i)
                lngKey = .Key
                intItemIndex = GetItemIndex(lngKey, mlngNumItems, mrgtItems)
                If intItemIndex = 0 Then
                    intNumItems += 1
                    ReDim Preserve mrgtItems(intNumItems)
                    mrgtItems(intNumItems).Key = lngKey
                    mrgtItems(intNumItems).NumParents = .NumParents
                    ReDim mrgtItems(intNumItems).Parents(.NumParents)
                    For j As Integer = 1 To .NumParents
                        strParentID = .Parents(j).ID
                        mrgtItems(intNumItems).Parents(j).ID = strParentID
                        If Not String.IsNullOrEmpty(strParentID) Then
                            intParentIndex = GetGroupIndex(strParentID, mlngNumGroups, mrgtGroups)
                            mrgtItems(intNumItems).Parents(j).Index = intParentIndex
                            intNewNumItems = mrgtGroups(intParentIndex).NumItems + 1
                            mrgtGroups(intParentIndex).NumItems = intNewNumItems
                            ReDim Preserve mrgtGroups(intParentIndex).ItemKey(intNewNumItems)
                            mrgtGroups(intParentIndex).ItemKey(intNewNumItems) = lngKey
                        End If
                    Next
                Else
                    For j As Integer = 1 To .NumParents
                        Dim strImportParentID As String = .Parents(j).ID
                        If Array.FindIndex(mrgtItems(intItemIndex).Parents, Function(p As ReportingItemParentType) p.ID = strImportParentID) = -1 Then
                            mrgtItems(intItemIndex).NumParents += 1
                            intSubIndex = mrgtItems(intItemIndex).NumParents
                            ReDim Preserve mrgtItems(intItemIndex).Parents(mrgtItems(intItemIndex).NumParents)
                            mrgtItems(intItemIndex).Parents(intSubIndex).ID = strImportParentID
                            If Not String.IsNullOrEmpty(strImportParentID) Then
                                intParentIndex = GetGroupIndex(strImportParentID, mlngNumGroups, mrgtGroups)
                                mrgtItems(intItemIndex).Parents(intSubIndex).Index = intParentIndex
                                intNewNumItems = mrgtGroups(intParentIndex).NumItems + 1
                                mrgtGroups(intParentIndex).NumItems = intNewNumItems
                                ReDim Preserve mrgtGroups(intParentIndex).ItemKey(intNewNumItems)
                                mrgtGroups(intParentIndex).ItemKey(intNewNumItems) = lngKey
                            End If
                        End If
                    Next
                End If
            End With
        Next
        mlngNumItems = intNumItems
        If mlngNumItems > 0 Then
            ' Appended item links are re-sorted by Key for GetItemIndex.
            Array.Sort(mrgtItems, 1, mlngNumItems, New ReportingItemSort)
        End If

        'The group indexes changed when groups were added, so refresh the parent indexes
        If blnGroupsAdded Then
            ' Links made in the loop above already use post-sort positions; this pass re-derives
            ' the links of items that existed before the import.
            For i As Integer = 1 To mlngNumItems
                With mrgtItems(i)
                    For j As Integer = 1 To .NumParents
                        intParentIndex = GetGroupIndex(.Parents(j).ID, mlngNumGroups, mrgtGroups)
                        mrgtItems(i).Parents(j).Index = intParentIndex
                    Next
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Links every section item key of another report to one section of this report, chosen by
    ''' Name, and returns that name.
    ''' </summary>
    Friend Function ImportFormToSection(ByVal formReportToImport As Report, ByVal sectionToImportTo As String) As String
        Dim intSectionIndex As Integer
        Dim intNumSectionItems As Integer
        Dim lngKey As Long
        Dim intItemIndex As Integer
        Dim intSubIndex As Integer
        Dim intNewNumItems As Integer

        If Not mblnSectionsSetup Then
            SetupSections()
        End If
        formReportToImport.SetupSections()

        ' The target is found by Name. If none matches, nothing changes and the name is still
        ' returned.
        intSectionIndex = GetSectionIndexByName(sectionToImportTo)
        If intSectionIndex > 0 Then
            intNumSectionItems = mlngNumSectionItems
            ' Each imported key is linked only to the target section, whatever sections it had in
            ' the other report. Keys already linked to the target are skipped, and new keys are
            ' appended and then sorted.
            For i As Integer = 1 To formReportToImport.mlngNumSectionItems
                lngKey = formReportToImport.mrgtSectionItems(i).Key
                intItemIndex = GetItemIndex(lngKey, mlngNumSectionItems, mrgtSectionItems)
                If intItemIndex = 0 Then
                    intNumSectionItems += 1
                    ReDim Preserve mrgtSectionItems(intNumSectionItems)
                    mrgtSectionItems(intNumSectionItems).Key = lngKey
                    mrgtSectionItems(intNumSectionItems).NumParents = 1
                    ReDim mrgtSectionItems(intNumSectionItems).Parents(1)
                    intSubIndex = 1
                    mrgtSectionItems(intNumSectionItems).Parents(intSubIndex).ID = sectionToImportTo
                    mrgtSectionItems(intNumSectionItems).Parents(intSubIndex).Index = intSectionIndex
                    intNewNumItems = mrgtSections(intSectionIndex).NumItems + 1
                    mrgtSections(intSectionIndex).NumItems = intNewNumItems
                    ReDim Preserve mrgtSections(intSectionIndex).ItemKey(intNewNumItems)
                    mrgtSections(intSectionIndex).ItemKey(intNewNumItems) = lngKey
                ElseIf Array.FindIndex(mrgtSectionItems(intItemIndex).Parents, Function(p As ReportingItemParentType) p.ID = sectionToImportTo) = -1 Then
                    intSubIndex = mrgtSectionItems(intItemIndex).NumParents + 1
                    mrgtSectionItems(intItemIndex).NumParents = intSubIndex
                    ReDim Preserve mrgtSectionItems(intItemIndex).Parents(intSubIndex)
                    mrgtSectionItems(intItemIndex).Parents(intSubIndex).ID = sectionToImportTo
                    mrgtSectionItems(intItemIndex).Parents(intSubIndex).Index = intSectionIndex
                    intNewNumItems = mrgtSections(intSectionIndex).NumItems + 1
                    mrgtSections(intSectionIndex).NumItems = intNewNumItems
                    ReDim Preserve mrgtSections(intSectionIndex).ItemKey(intNewNumItems)
                    mrgtSections(intSectionIndex).ItemKey(intNewNumItems) = lngKey
                End If
            Next
            mlngNumSectionItems = intNumSectionItems
            If mlngNumSectionItems > 0 Then
                Array.Sort(mrgtSectionItems, 1, mlngNumSectionItems, New ReportingItemSort)
            End If
        End If
        Return sectionToImportTo

    End Function

    ''' <summary>
    ''' Finds the first table row whose half-open band holds the scaled score, and copies that row's
    ''' text columns and values into the ByRef outputs. Outputs whose columns are missing, or with
    ''' no matching row, keep their earlier values.
    ''' </summary>
    Private Sub ProcessScoreInterpretationTable( _
      ByRef dblScaledScore As Decimal, _
      ByRef strScoreInterpretationTable As String, _
      ByRef strPercentile As String, _
      ByRef strLetterGrade As String, _
      ByRef strDisplayScore As String, _
      ByRef strScoreText As String, _
      ByRef dblVal1 As Decimal, _
      ByRef dblVal2 As Decimal _
      )

        Dim strScores() As String
        Dim lngTemp As Integer
        Dim lngNumScores As Integer
        Dim i As Integer
        Dim strBand() As String
        Dim lngNumbersInBand As Integer
        Dim dblTestLow As Double
        Dim dblTestHigh As Double
        Dim strBandValue As String

        ' The table is passed ByRef, so this conversion is written back into the group's field.
        strScoreInterpretationTable = strScoreInterpretationTable.Replace(Utility.LfChar, Utility.NewLine)
        '
        ' Parse the individual breaks out and put them into the array
        '

        strScores = strScoreInterpretationTable.Split(Utility.NewLine.ToCharArray)

        ' Splitting on each character of the newline can leave empty entries, which the blank
        ' check below skips.
        lngNumScores = strScores.GetUpperBound(0)
        If lngNumScores >= 0 Then
            For i = 0 To lngNumScores
                If Not strScores(i) Is Nothing AndAlso strScores(i).Trim.Length <> 0 Then
                    strBand = strScores(i).Trim.Split(",".ToCharArray)
                    lngNumbersInBand = strBand.GetUpperBound(0)
                    ' A row needs at least three columns. A blank low bound means unbounded below,
                    ' and a blank high bound means unbounded above.
                    If lngNumbersInBand >= 2 Then

                        strBandValue = strBand(0)
                        If Not strBandValue Is Nothing AndAlso strBandValue.Trim.Length <> 0 Then
                            dblTestLow = Convert.ToDouble(strBandValue, CultureInfo.InvariantCulture)
                        Else
                            dblTestLow = -1.0E+307
                        End If

                        strBandValue = strBand(1)
                        If Not strBandValue Is Nothing AndAlso strBandValue.Trim.Length <> 0 Then
                            dblTestHigh = Convert.ToDouble(strBandValue, CultureInfo.InvariantCulture)
                        Else
                            dblTestHigh = 1.0E+308
                        End If

                        ' Half-open band: a row starting 70,80 matches 70 up to but not including
                        ' 80, and the first matching row wins.
                        If Convert.ToDouble(dblScaledScore) >= dblTestLow AndAlso Convert.ToDouble(dblScaledScore) < dblTestHigh Then
                            ' For example, row 70,80,,C,60th on score 75 sets LetterGrade to C and
                            ' Percentile to 60th. Score text and display score keep their earlier
                            ' values because those columns are absent. %0D, %0A and %2C in text
                            ' columns become CR, LF and comma.
                            If lngNumbersInBand >= 3 Then
                                strLetterGrade = strBand(3).Trim.Replace("%0D", Utility.CrChar).Replace("%0A", Utility.LfChar).Replace("%2C", ",")
                            End If
                            If lngNumbersInBand >= 4 Then
                                strPercentile = strBand(4).Trim.Replace("%0D", Utility.CrChar).Replace("%0A", Utility.LfChar).Replace("%2C", ",")
                            End If
                            If lngNumbersInBand >= 5 Then
                                strScoreText = strBand(5).Trim.Replace("%0D", Utility.CrChar).Replace("%0A", Utility.LfChar).Replace("%2C", ",")
                            End If
                            If lngNumbersInBand >= 6 Then
                                strDisplayScore = strBand(6).Trim.Replace("%0D", Utility.CrChar).Replace("%0A", Utility.LfChar).Replace("%2C", ",")
                            End If
                            If lngNumbersInBand >= 7 Then
                                ' Val1 and Val2 must be invariant-culture decimal text; other text
                                ' makes the conversion throw.
                                dblVal1 = Convert.ToDecimal(strBand(7), CultureInfo.InvariantCulture)
                            End If
                            If lngNumbersInBand >= 8 Then
                                dblVal2 = Convert.ToDecimal(strBand(8), CultureInfo.InvariantCulture)
                            End If
                            Exit For
                        End If

                    End If
                End If
            Next
        End If
        strScores = Nothing


    End Sub

    ''' <summary>
    ''' Returns the given ID followed by every descendant ID, each prefixed with ~~, in depth-first
    ''' array order; an ID without children returns just itself.
    ''' </summary>
    Public Function GetReportIDList(ByVal strReportID As String) As String
        Dim sbList As New StringBuilder(strReportID)
        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If
        GetReportIDList(strReportID, sbList)
        GetReportIDList = sbList.ToString

    End Function

    ''' <summary>
    ''' Builds the reporting blob from definition XML. It reads the Group, Item, Section and
    ''' SectionItem elements into local arrays, derives parent and child indexes, and serializes
    ''' everything. The bytes are kept as supplied data and returned; the instance's own group and
    ''' section arrays are not filled here.
    ''' </summary>
    Public Function BuildReportingGroupDataFromXML(ByVal objXML As XmlElement) As Byte()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer

        Dim strScoringScript As String
        Dim strValue As String
        Dim strParts() As String
        Dim lngReportItemsXML As XmlNodeList
        Dim lngReportGroupsXML As XmlNodeList
        Dim lngReportSectionsXML As XmlNodeList
        Dim objItem As XmlElement
        Dim objEnumerator As IEnumerator
        Dim intTemp As Integer
        Dim intNumItems As Integer
        Dim rgtHoldingGroups() As ReportingGroupType
        Dim rgtHoldingItems() As ReportingItemType
        Dim rgtHoldingSections() As ReportingGroupType
        Dim rgtHoldingSectionItems() As ReportingItemType
        Dim intFormGroupIndex As Integer
        Dim lngHoldingNumGroups As Integer
        Dim lngHoldingNumItems As Integer
        Dim lngHoldingNumSections As Integer
        Dim lngHoldingNumSectionItems As Integer
        Dim lngLastItemKey As Long
        Dim lngCurrentItemKey As Long

        intFormGroupIndex = -1

        lngReportGroupsXML = objXML.SelectNodes("Group")
        lngHoldingNumGroups = lngReportGroupsXML.Count
        If lngHoldingNumGroups > 0 Then

            ReDim rgtHoldingGroups(lngHoldingNumGroups)
            j = 0

            '
            ' Load the total summary data
            '
            With rgtHoldingGroups(0)
                ' Entry 0 is the root, typed 9 so it is never rendered.
                .Description = ""
                .GroupType = 9
                .Name = ""
                .ReportID = ""
                .ParentID = ""
                .IsScored = False
                .ScalingTable = ""
                .ScoreInterpretationTable = ""
                .ScoringScript = ""
                .ScoringScriptLanguage = "JavaScript"
                .SectionTimeout = ""
                .Difficulties = Nothing
                .Sequences = Nothing
                .ProbabilityBelowAverage = 0.25D
                .ProbabilityAverage = 0.25D
                .ProbabilityAboveAverage = 0.25D
                .ProbabilityExcellent = 0.25D
                .ProbabilitiesSet = False
            End With

            For Each objItem In lngReportGroupsXML

                j += 1

                With rgtHoldingGroups(j)
                    '
                    ' Parse the reporting groups data - the objXML is the input definitions XML structure
                    '
                    .OriginalIndex = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Index", "0"))
                    .ReportID = VELTADORUtility.GetAttributeValue(objItem, "ReportID", "")

                    ' The form marker ID makes this entry the form, with GroupType defaulting to 0
                    ' instead of 2.
                    If .ReportID.Equals("!!!", StringComparison.Ordinal) Then
                        .IsForm = True
                        .GroupType = Convert.ToInt16(VELTADORUtility.GetAttributeValue(objItem, "GroupType", "0"))
                    Else
                        .IsForm = False
                        .GroupType = Convert.ToInt16(VELTADORUtility.GetAttributeValue(objItem, "GroupType", "2"))
                    End If

                    ' Same rule as the parser: a later GroupType 0 entry demotes the earlier one
                    ' to 9.
                    If .GroupType = 0 Then
                        If intFormGroupIndex >= 0 Then
                            rgtHoldingGroups(intFormGroupIndex).GroupType = 9
                        End If
                        intFormGroupIndex = j
                        mintGroupType0Index = j
                    End If

                    .Name = .ReportID
                    .ParentID = VELTADORUtility.GetAttributeValue(objItem, "ParentID", "")
                    .Description = VELTADORUtility.GetAttributeValue(objItem, "Description", "")
                    strValue = String.Empty
                    strValue = VELTADORUtility.GetAttributeValue(objItem, "ScorerProgID", "")
                    ' A group counts as scored when it names any scorer.
                    .IsScored = Not String.IsNullOrEmpty(strValue)
                    .ScoringType = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "ScoringType", "0"))
                    ' Scaling defaults to method 3, proportional.
                    .ScalingMethod = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "ScalingOption", "3"))
                    .ScalingTable = VELTADORUtility.GetAttributeValue(objItem, "ScalingTable", "")

                    .RawMinScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawMinScore", "0"), CultureInfo.InvariantCulture)
                    .CalculateRawMinScore = False


                    .RawCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawCutScore", "0"), CultureInfo.InvariantCulture)
                    .RawMaxScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawMaxScore", "0"), CultureInfo.InvariantCulture)
                    ' A RawMaxScore of 0, including an absent one, makes the maximum computed from
                    ' items during grading.
                    If .RawMaxScore = 0 Then
                        .CalculateRawMaxScore = True
                    Else
                        .CalculateRawMaxScore = False
                    End If
                    ' With scaling, a missing scaled min or cut defaults to the raw value, and a
                    ' missing scaled max to 0, which grading later replaces with the raw maximum.
                    ' Without scaling, all three mirror the raw ones.
                    If .ScalingMethod <> 0 Then
                        .ScaledMinScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "MinScore", .RawMinScore.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
                        .ScaledCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "CutScore", .RawCutScore.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
                        .ScaledMaxScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "MaxScore", "0"), CultureInfo.InvariantCulture)

                    Else
                        .ScaledMinScore = .RawMinScore
                        .ScaledCutScore = .RawCutScore
                        .ScaledMaxScore = .RawMaxScore
                    End If

                    .PercentCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "PercentCutScore", "0"), CultureInfo.InvariantCulture)
                    .AMin = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "AMin", "0"), CultureInfo.InvariantCulture)
                    .BMin = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "BMin", "0"), CultureInfo.InvariantCulture)
                    .AMax = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "AMax", "0"), CultureInfo.InvariantCulture)
                    .BMax = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "BMax", "0"), CultureInfo.InvariantCulture)

                    .Precision = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "Precision", "2"), CultureInfo.InvariantCulture)
                    .RoundingMethod = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Rounding", "1"))
                    .PassFailDetermination = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "PassFailDetermination", "1"))
                    .Weight = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "Weight", "1"), CultureInfo.InvariantCulture)

                    .ScoreInterpretationTable = VELTADORUtility.GetAttributeValue(objItem, "ScoreInterpretationTable", "")
                    strScoringScript = VELTADORUtility.GetAttributeValue(objItem, "ScoringScript", "")

                    ' String resource tags in the script are inlined now, so the blob carries
                    ' resolved script text.
                    .ScoringScript = ParseStrings(strScoringScript)

                    .ScoringScriptLanguage = VELTADORUtility.GetAttributeValue(objItem, "ScoringScriptLanguage", "JavaScript")

                    ' StartAbility defaults to 200 or 0 depending on the scoring type; other types
                    ' leave it at 0.
                    If .ScoringType = 5 OrElse .ScoringType = 9 OrElse .ScoringType = 7 OrElse .ScoringType = 13 Then
                        .StartAbility = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartAbility", "200"), CultureInfo.InvariantCulture)
                    ElseIf .ScoringType = 6 OrElse .ScoringType = 10 OrElse .ScoringType = 8 OrElse .ScoringType = 12 OrElse .ScoringType = 14 Then
                        .StartAbility = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartAbility", "0"), CultureInfo.InvariantCulture)
                    End If
                    .StartInformation = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartInformation", "0.01"), CultureInfo.InvariantCulture)
                    .Mastery = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Mastery", "0")))
                    .Critical = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Critical", "0")))
                    .SectionTimeout = VELTADORUtility.GetAttributeValue(objItem, "SectionTimeout", "")

                    ' Each threshold's Use flag is set only when its attribute is present, so an
                    ' absent attribute leaves that threshold switched off.
                    If .IsForm Then
                        strValue = VELTADORUtility.GetAttributeValue(objItem, "ReportMinTotalItems", "")
                        If Not String.IsNullOrEmpty(strValue) Then
                            .ReportMinTotalItems = Convert.ToInt32(strValue)
                            .UseReportMinTotalItems = True
                        End If
                        strValue = VELTADORUtility.GetAttributeValue(objItem, "ReportMinCompleted", "")
                        If Not String.IsNullOrEmpty(strValue) Then
                            .ReportMinCompleted = Convert.ToInt32(strValue)
                            .UseReportMinCompleted = True
                        End If
                        strValue = VELTADORUtility.GetAttributeValue(objItem, "ReportMinRawScore", "")
                        If Not String.IsNullOrEmpty(strValue) Then
                            .ReportMinRawScore = Convert.ToDecimal(strValue, CultureInfo.InvariantCulture)
                            .UseReportMinRawScore = True
                        End If
                        strValue = VELTADORUtility.GetAttributeValue(objItem, "ReportMinScaledScore", "")
                        If Not String.IsNullOrEmpty(strValue) Then
                            .ReportMinScaledScore = Convert.ToDecimal(strValue, CultureInfo.InvariantCulture)
                            .UseReportMinScaledScore = True
                        End If
                        strValue = VELTADORUtility.GetAttributeValue(objItem, "ReportMinTime", "")
                        If Not String.IsNullOrEmpty(strValue) Then
                            .ReportMinTime = Convert.ToInt32(strValue)
                            .UseReportMinTime = True
                        End If
                    End If
                    ' Key positions in these lists become order positions: Sequences 101,105,103
                    ' give item 105 a SequenceOrder of 1.
                    .Sequences = VELTADORUtility.GetAttributeValue(objItem, "Sequences", "").Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    .Difficulties = VELTADORUtility.GetAttributeValue(objItem, "Difficulties", "").Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                    .ProbabilityBelowAverage = 0.25D
                    .ProbabilityAverage = 0.25D
                    .ProbabilityAboveAverage = 0.25D
                    .ProbabilityExcellent = 0.25D
                    .ProbabilitiesSet = False

                    .NumItems = 0
                    ReDim .ItemKey(0)
                    .NumAuxScores = 0
                    ReDim .AuxScore(0)

                End With

            Next
            ' Groups are sorted by ReportID, with the root at 0 left in place, before items are
            ' read, because item parents are found by binary search.
            Array.Sort(rgtHoldingGroups, 1, lngHoldingNumGroups, New ReportingGroupSort)

        Else
            ' With no Group elements only the root exists, and every parent lookup yields 0.
            ReDim rgtHoldingGroups(0)
            With rgtHoldingGroups(0)
                .Description = ""
                .GroupType = 9
                .Name = ""
                .ReportID = ""
                .ParentID = ""
                .IsScored = False
                .ScalingTable = ""
                .ScoreInterpretationTable = ""
                .ScoringScript = ""
                .ScoringScriptLanguage = "JavaScript"
                .SectionTimeout = ""
                .Difficulties = Nothing
                .Sequences = Nothing
                .NumItems = 0
                ReDim .ItemKey(0)
                .ProbabilityBelowAverage = 0.25D
                .ProbabilityAverage = 0.25D
                .ProbabilityAboveAverage = 0.25D
                .ProbabilityExcellent = 0.25D
                .ProbabilitiesSet = False
            End With
        End If


        '
        ' Parse the reporting items data - the objXML is the input definitions XML structure
        '
        lngReportItemsXML = objXML.SelectNodes("Item")
        lngHoldingNumItems = lngReportItemsXML.Count
        lngLastItemKey = 0

        ReDim rgtHoldingItems(lngHoldingNumItems)
        j = 0
        For Each objItem In lngReportItemsXML
            '
            ' Get the item level XML from the XML definitions file.....
            '
            With objItem
                ' Every Item needs integer Key text, otherwise the conversion throws. Key 0 is
                ' skipped, and an element repeating the key just before it is dropped, so only
                ' consecutive duplicates are removed.
                lngCurrentItemKey = Convert.ToInt64(VELTADORUtility.GetAttributeValue(objItem, "Key", ""))
                If (lngCurrentItemKey <> lngLastItemKey) AndAlso (lngCurrentItemKey <> Nothing) Then
                    j += 1
                    With rgtHoldingItems(j)
                        .Key = lngCurrentItemKey
                        ' The inner text lists parent ReportIDs separated by ~~.
                        strParts = objItem.InnerText.Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                        intTemp = strParts.GetUpperBound(0)
                        .NumParents = intTemp + 1

                        ReDim .Parents(.NumParents)

                        If intTemp >= 0 Then
                            For i = 0 To intTemp
                                .Parents(i + 1).ID = strParts(i)
                                If Not String.IsNullOrEmpty(strParts(i)) Then
                                    ' intTemp is reused for the group index, but the For bound was
                                    ' fixed when the loop began, so the number of parents read is
                                    ' unaffected. An unknown ID gives 0 and registers the key on
                                    ' the root.
                                    intTemp = GetGroupIndex(strParts(i), lngHoldingNumGroups, rgtHoldingGroups)
                                    .Parents(i + 1).Index = intTemp
                                    If rgtHoldingGroups(intTemp).Sequences IsNot Nothing Then
                                        ' The position of the key in the parent's Sequences and
                                        ' Difficulties lists, or -1 when it is not listed or the
                                        ' list is empty.
                                        .Parents(i + 1).SequenceOrder = Array.FindIndex(rgtHoldingGroups(intTemp).Sequences, Function(strSequenceKey As String) strSequenceKey.Equals(lngCurrentItemKey.ToString, StringComparison.Ordinal))
                                    Else
                                        .Parents(i + 1).SequenceOrder = -1
                                    End If
                                    If rgtHoldingGroups(intTemp).Difficulties IsNot Nothing Then
                                        .Parents(i + 1).DifficultyOrder = Array.FindIndex(rgtHoldingGroups(intTemp).Difficulties, Function(strDifficultyKey As String) strDifficultyKey.Equals(lngCurrentItemKey.ToString, StringComparison.Ordinal))
                                    Else
                                        .Parents(i + 1).DifficultyOrder = -1
                                    End If

                                    'Register this item with the group.
                                    k = rgtHoldingGroups(intTemp).NumItems + 1
                                    rgtHoldingGroups(intTemp).NumItems = k
                                    ReDim Preserve rgtHoldingGroups(intTemp).ItemKey(k)
                                    rgtHoldingGroups(intTemp).ItemKey(k) = .Key

                                End If
                            Next
                        End If
                    End With
                    lngLastItemKey = lngCurrentItemKey
                End If
            End With
        Next
        ' The array is trimmed to the entries kept. Nothing here sorts the item links, so Item
        ' elements must already be in ascending Key order for GetItemIndex.
        lngHoldingNumItems = j
        ReDim Preserve rgtHoldingItems(lngHoldingNumItems)


        '
        ' Parse the Section data - the objXML is the input definitions XML structure
        '
        lngReportSectionsXML = objXML.SelectNodes("Section")
        lngHoldingNumSections = lngReportSectionsXML.Count
        j = 0

        If lngHoldingNumSections > 0 Then

            ReDim rgtHoldingSections(lngHoldingNumSections)
            j = 0

            '
            ' Load the total summary data
            '
            With rgtHoldingSections(0)
                .Description = ""
                .GroupType = 9
                .Name = ""
                .ReportID = ""
                .ParentID = ""
                .IsScored = False
                .ScalingTable = ""
                .ScoreInterpretationTable = ""
                .ScoringScript = ""
                .ScoringScriptLanguage = "JavaScript"
                .SectionTimeout = ""
                .Difficulties = Nothing
                .Sequences = Nothing
                .ProbabilityBelowAverage = 0.25D
                .ProbabilityAverage = 0.25D
                .ProbabilityAboveAverage = 0.25D
                .ProbabilityExcellent = 0.25D
                .ProbabilitiesSet = False
            End With

            For Each objItem In lngReportSectionsXML

                j += 1

                With rgtHoldingSections(j)
                    '
                    ' Parse the reporting groups data - the objXML is the input definitions XML structure
                    '
                    .OriginalIndex = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Index", "0"))
                    ' Sections take their Name from a Name attribute instead of copying ReportID,
                    ' and never carry the form-only block.
                    .ReportID = VELTADORUtility.GetAttributeValue(objItem, "ReportID", "")

                    .GroupType = Convert.ToInt16(VELTADORUtility.GetAttributeValue(objItem, "GroupType", "2"))

                    .Name = VELTADORUtility.GetAttributeValue(objItem, "Name", "")
                    .ParentID = VELTADORUtility.GetAttributeValue(objItem, "ParentID", "")
                    .Description = VELTADORUtility.GetAttributeValue(objItem, "Description", "")
                    strValue = String.Empty
                    strValue = VELTADORUtility.GetAttributeValue(objItem, "ScorerProgID", "")
                    .IsScored = strValue IsNot Nothing AndAlso strValue.Length <> 0
                    .ScoringType = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "ScoringType", "0"))
                    .ScalingMethod = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "ScalingOption", "3"))
                    .ScalingTable = VELTADORUtility.GetAttributeValue(objItem, "ScalingTable", "")

                    .RawMinScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawMinScore", "0"), CultureInfo.InvariantCulture)
                    .CalculateRawMinScore = False


                    .RawCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawCutScore", "0"), CultureInfo.InvariantCulture)
                    .RawMaxScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "RawMaxScore", "0"), CultureInfo.InvariantCulture)
                    If .RawMaxScore = 0 Then
                        .CalculateRawMaxScore = True
                    Else
                        .CalculateRawMaxScore = False
                    End If
                    If .ScalingMethod <> 0 Then
                        .ScaledMinScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "MinScore", .RawMinScore.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
                        .ScaledCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "CutScore", .RawCutScore.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
                        .ScaledMaxScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "MaxScore", "0"), CultureInfo.InvariantCulture)

                    Else
                        .ScaledMinScore = .RawMinScore
                        .ScaledCutScore = .RawCutScore
                        .ScaledMaxScore = .RawMaxScore
                    End If

                    .PercentCutScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "PercentCutScore", "0"), CultureInfo.InvariantCulture)
                    .AMin = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "AMin", "0"), CultureInfo.InvariantCulture)
                    .BMin = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "BMin", "0"), CultureInfo.InvariantCulture)
                    .AMax = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "AMax", "0"), CultureInfo.InvariantCulture)
                    .BMax = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "BMax", "0"), CultureInfo.InvariantCulture)

                    .Precision = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "Precision", "2"), CultureInfo.InvariantCulture)
                    .RoundingMethod = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Rounding", "1"))
                    .PassFailDetermination = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "PassFailDetermination", "1"))
                    .Weight = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "Weight", "1"), CultureInfo.InvariantCulture)

                    .ScoreInterpretationTable = VELTADORUtility.GetAttributeValue(objItem, "ScoreInterpretationTable", "")
                    strScoringScript = VELTADORUtility.GetAttributeValue(objItem, "ScoringScript", "")

                    .ScoringScript = ParseStrings(strScoringScript)
                    .ScoringScriptLanguage = VELTADORUtility.GetAttributeValue(objItem, "ScoringScriptLanguage", "JavaScript")

                    If .ScoringType = 5 OrElse .ScoringType = 9 OrElse .ScoringType = 7 OrElse .ScoringType = 13 Then
                        .StartAbility = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartAbility", "200"), CultureInfo.InvariantCulture)
                    ElseIf .ScoringType = 6 OrElse .ScoringType = 10 OrElse .ScoringType = 8 OrElse .ScoringType = 12 OrElse .ScoringType = 14 Then
                        .StartAbility = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartAbility", "0"), CultureInfo.InvariantCulture)
                    End If
                    .StartInformation = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(objItem, "StartInformation", "0.01"), CultureInfo.InvariantCulture)
                    .Mastery = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Mastery", "0")))
                    .Critical = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItem, "Critical", "0")))
                    .SectionTimeout = VELTADORUtility.GetAttributeValue(objItem, "SectionTimeout", "")

                    .Sequences = VELTADORUtility.GetAttributeValue(objItem, "Sequences", "").Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    .Difficulties = VELTADORUtility.GetAttributeValue(objItem, "Difficulties", "").Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                    .ProbabilityBelowAverage = 0.25D
                    .ProbabilityAverage = 0.25D
                    .ProbabilityAboveAverage = 0.25D
                    .ProbabilityExcellent = 0.25D
                    .ProbabilitiesSet = False

                    .NumItems = 0
                    ReDim .ItemKey(0)

                    .NumAuxScores = 0
                    ReDim .AuxScore(0)

                End With

            Next

        Else
            ReDim rgtHoldingSections(0)
            With rgtHoldingSections(0)
                .Description = ""
                .GroupType = 9
                .Name = ""
                .ReportID = ""
                .ParentID = ""
                .IsScored = False
                .ScalingTable = ""
                .ScoreInterpretationTable = ""
                .ScoringScript = ""
                .ScoringScriptLanguage = "JavaScript"
                .SectionTimeout = ""
                .Difficulties = Nothing
                .Sequences = Nothing
                .NumItems = 0
                ReDim .ItemKey(0)
                .ProbabilityBelowAverage = 0.25D
                .ProbabilityAverage = 0.25D
                .ProbabilityAboveAverage = 0.25D
                .ProbabilityExcellent = 0.25D
                .ProbabilitiesSet = False
            End With
        End If

        ' Consecutive SectionItem elements with the same key are merged into one entry, with their
        ' parent lists concatenated.
        lngReportItemsXML = objXML.SelectNodes("SectionItem")
        lngHoldingNumSectionItems = lngReportItemsXML.Count

        ReDim rgtHoldingSectionItems(lngHoldingNumSectionItems)
        j = 0
        Dim lngLastReportItemKey As Long = -1

        For Each objItem In lngReportItemsXML
            '
            ' Get the item level XML from the XML definitions file.....
            '
            With objItem
                Dim strKey As String = VELTADORUtility.GetAttributeValue(objItem, "Key", "")
                Dim lngKey As Long = Convert.ToInt64(strKey)

                ' Key 0 is skipped. The first key always differs from the starting value -1, so it
                ' opens a new entry.
                If lngKey <> Nothing Then
                    If lngKey <> lngLastReportItemKey Then j += 1
                    With rgtHoldingSectionItems(j)

                        strParts = objItem.InnerText.Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                        intTemp = strParts.GetUpperBound(0)
                        k = 1

                        ' For example, two consecutive elements for key 7 with texts S1 and S2~~S3
                        ' give one entry with parents S1, S2, S3. The second element sets k to 2
                        ' and grows the list to three.
                        If lngKey <> lngLastReportItemKey Then
                            .Key = lngKey
                            .NumParents = intTemp + 1
                            ReDim .Parents(.NumParents)
                            lngLastReportItemKey = lngKey
                        Else
                            k = .NumParents + 1
                            .NumParents += intTemp + 1
                            ReDim Preserve .Parents(.NumParents)
                        End If

                        If intTemp >= 0 Then
                            For i = 0 To intTemp
                                .Parents(i + k).ID = strParts(i)
                                If Not String.IsNullOrEmpty(strParts(i)) Then
                                    ' Section parents are also found by binary search, and nothing
                                    ' sorts the sections, so Section elements must come in
                                    ' ascending ReportID order.
                                    m = GetGroupIndex(strParts(i), lngHoldingNumSections, rgtHoldingSections)
                                    .Parents(i + k).Index = m
                                    If rgtHoldingSections(m).Sequences IsNot Nothing Then
                                        .Parents(i + k).SequenceOrder = Array.FindIndex(rgtHoldingSections(m).Sequences, Function(strSequenceKey As String) strSequenceKey.Equals(lngKey.ToString, StringComparison.Ordinal))
                                    Else
                                        .Parents(i + k).SequenceOrder = -1
                                    End If
                                    If rgtHoldingSections(m).Difficulties IsNot Nothing Then
                                        .Parents(i + k).DifficultyOrder = Array.FindIndex(rgtHoldingSections(m).Difficulties, Function(strDifficultyKey As String) strDifficultyKey.Equals(lngKey.ToString, StringComparison.Ordinal))
                                    Else
                                        .Parents(i + k).DifficultyOrder = -1
                                    End If
                                    intNumItems = rgtHoldingSections(m).NumItems + 1
                                    rgtHoldingSections(m).NumItems = intNumItems
                                    ReDim Preserve rgtHoldingSections(m).ItemKey(intNumItems)
                                    rgtHoldingSections(m).ItemKey(intNumItems) = .Key
                                End If
                            Next
                        End If
                    End With
                End If
            End With
        Next
        lngHoldingNumSectionItems = j
        ReDim Preserve rgtHoldingSectionItems(lngHoldingNumSectionItems)
        ' Parent indexes come from ParentID, and child lists from the Group elements that name
        ' this entry as parent. This also fills the root's children.
        For i = 0 To lngHoldingNumGroups
        With rgtHoldingGroups(i)
                If Not String.IsNullOrEmpty(.ParentID) Then
                    .ParentIndex = GetGroupIndex(.ParentID, lngHoldingNumGroups, rgtHoldingGroups)
                End If

                ' Create child list
                If Not String.IsNullOrEmpty(.ReportID) Then
                    ' Children are the Group elements whose ParentID attribute equals this
                    ' ReportID, in document order; the root takes the elements with no ParentID
                    ' attribute. The ID is placed in the XPath literal as it is.
                    lngReportGroupsXML = objXML.SelectNodes("Group[@ParentID='" & .ReportID & "']")
                Else
                    lngReportGroupsXML = objXML.SelectNodes("Group[not(@ParentID)]")

                End If
                .NumChildren = lngReportGroupsXML.Count
                If .NumChildren > 0 Then
                    ReDim .ChildIndex(.NumChildren)
                    objEnumerator = lngReportGroupsXML.GetEnumerator
                    ' Each child element is resolved to its sorted position by binary search on
                    ' its ReportID.
                    For k = 1 To .NumChildren
                        If objEnumerator.MoveNext Then
                            .ChildIndex(k) = GetGroupIndex(VELTADORUtility.GetAttributeValue(DirectCast(objEnumerator.Current, XmlElement), "ReportID", ""), lngHoldingNumGroups, rgtHoldingGroups)
                        Else
                            .NumChildren = k
                            ReDim Preserve .ChildIndex(k)
                            Exit For
                        End If
                    Next
                End If

            End With
        Next


        ' Same parent and child derivation for sections, using Section elements.
        For i = 0 To lngHoldingNumSections
            With rgtHoldingSections(i)
                If Not String.IsNullOrEmpty(.ParentID) Then
                    .ParentIndex = GetGroupIndex(.ParentID, lngHoldingNumSections, rgtHoldingSections)
                End If

                ' Create child list
                If Not String.IsNullOrEmpty(.ReportID) Then
                    lngReportSectionsXML = objXML.SelectNodes("Section[@ParentID='" & .ReportID & "']")
                Else
                    lngReportSectionsXML = objXML.SelectNodes("Section[not(@ParentID)]")

                End If
                .NumChildren = lngReportSectionsXML.Count
                If .NumChildren > 0 Then
                    ReDim .ChildIndex(.NumChildren)
                    objEnumerator = lngReportSectionsXML.GetEnumerator
                    For k = 1 To .NumChildren
                        If objEnumerator.MoveNext Then
                            .ChildIndex(k) = GetGroupIndex(VELTADORUtility.GetAttributeValue(DirectCast(objEnumerator.Current, XmlElement), "ReportID", ""), lngHoldingNumSections, rgtHoldingSections)
                        Else
                            .NumChildren = k
                            ReDim Preserve .ChildIndex(k)
                            Exit For
                        End If
                    Next
                End If

            End With
        Next

        ' The bytes are kept as supplied data, so the next setup parses them without fetching.
        mbytReportingData = _
        GetDataFromReportingGroupsAndItems(lngHoldingNumGroups, rgtHoldingGroups, lngHoldingNumItems, rgtHoldingItems, _
        lngHoldingNumSections, rgtHoldingSections, lngHoldingNumSectionItems, rgtHoldingSectionItems)
        mblnReportingData = True

        Return mbytReportingData

    End Function

    ''' <summary>
    ''' Serializes the current in-memory groups, sections and links, including changes from AddItem
    ''' and the imports, after setting both up. Per-result fields are not part of the blob.
    ''' </summary>
    Public Function GetReportingGroupData() As Byte()
        '
        ' Return XML describing current status of reporting groups
        '

        If Not mblnReportingGroupsSetup Then
            SetupReportingGroups()
        End If

        If Not mblnSectionsSetup Then
            SetupSections()
        End If

        GetReportingGroupData = _
            GetDataFromReportingGroupsAndItems(mlngNumGroups, mrgtGroups, mlngNumItems, mrgtItems, _
            mlngNumSections, mrgtSections, mlngNumSectionItems, mrgtSectionItems)

    End Function

    ''' <summary>
    ''' Clamps the raw score to its range, derives a scaled score by the scaling method, clamps and
    ''' rounds it, and sets Pass through SetPassFail. Results come back through the ByRef arguments.
    ''' </summary>
    Friend Sub Score( _
    ByRef dblRawScore As Decimal, _
    ByRef dblScaledScore As Decimal, _
    ByRef dblPercentCorrect As Decimal, _
    ByRef blnPassFlag As Boolean, _
    ByVal lngScoringType As Integer, _
    ByVal lngScalingMethod As Integer, _
    ByVal strScaleTable As String, _
    ByVal dblRawMinScore As Decimal, _
    ByVal dblRawCutScore As Decimal, _
    ByVal dblRawMaxScore As Decimal, _
    ByVal dblScaledMinScore As Decimal, _
    ByVal dblScaledCutScore As Decimal, _
    ByVal dblScaledMaxScore As Decimal, _
    ByVal dblPercentCutScore As Decimal, _
    ByVal dblAMin As Decimal, _
    ByVal dblBMin As Decimal, _
    ByVal dblAMax As Decimal, _
    ByVal dblBMax As Decimal, _
    ByVal dblPrecision As Decimal, _
    ByVal lngRoundingMethod As Integer, _
    ByVal lngPassFailDetermination As Integer _
    )

        Dim dblPercentScore As Decimal
        Dim dblInitialScaledScore As Decimal

        '
        ' Calculate raw and scaled scores
        '

        dblRawScore = Utility.CheckRange(dblRawScore, dblRawMinScore, dblRawMaxScore)

        ' Calculate percent score
        If (dblRawMaxScore - dblRawMinScore) Then
            ' Percent score here is a 0 to 1 fraction used by proportional scaling; a zero raw
            ' range leaves it at 0.
            dblPercentScore = (dblRawScore - dblRawMinScore) / (dblRawMaxScore - dblRawMinScore)
        End If

        ' Scaling method 5 has no case here; the second Select takes its value from the caller.
        Select Case lngScalingMethod
            Case 0 ' Raw score without scaling
                dblInitialScaledScore = dblRawScore
            Case 1, 2 ' Linear Transformation
                Dim lngTempA As Decimal
                Dim lngTempB As Decimal
                ' For example, with method 1, AMin 0.5, BMin 0, AMax 2, BMax 10 and cut 20: raw 10
                ' gives 5 and raw 30 gives 70.
                If lngScalingMethod = 1 Then
                    If dblAMin <> 0 OrElse dblBMin <> 0 Then
                        ' Separate transformations below and above the cut score
                        If dblRawScore < dblRawCutScore Then
                            lngTempA = dblAMin
                            lngTempB = dblBMin
                        Else
                            lngTempA = dblAMax
                            lngTempB = dblBMax
                        End If
                    Else
                        lngTempA = dblAMax
                        lngTempB = dblBMax
                    End If
                Else
                    lngTempA = dblAMax
                    lngTempB = dblBMax
                End If
                dblInitialScaledScore = lngTempA * dblRawScore + lngTempB
            ' For example, raw 30 in 0..40 gives 0.75, and scaled bounds 100..500 give 0.75 × 400
            ' + 100 = 400.
            Case 3 ' Proportional
                dblInitialScaledScore = (dblPercentScore * (dblScaledMaxScore - dblScaledMinScore)) + dblScaledMinScore
            ' Looks up the raw score in newline-separated low,high,value rows; the first matching
            ' row gives the scaled score.
            Case 4 ' Scaled from a table
                Dim strScaleTables() As String
                Dim strScaleTablesStr As String
                Dim i As Integer
                Dim lngTempStr() As String
                Dim lngCutOff As Integer
                Dim dblLowerLimit As Decimal
                Dim dblUpperLimit As Decimal
                dblInitialScaledScore = 0
                strScaleTable = strScaleTable.Replace(Utility.LfChar, Utility.NewLine)
                strScaleTables = strScaleTable.Split(Utility.NewLine.ToCharArray)
                lngCutOff = strScaleTables.GetUpperBound(0)
                If lngCutOff >= 0 Then
                    For i = 0 To lngCutOff
                        strScaleTablesStr = strScaleTables(i).Trim
                        If Not strScaleTablesStr Is Nothing AndAlso strScaleTablesStr.Length <> 0 Then
                            lngTempStr = strScaleTablesStr.Split(",".ToCharArray)
                            ' Only rows with exactly three columns count. Blank bounds become the
                            ' Decimal extremes, so rows 0,20,100 and 20,,150 map raw 25 to 150.
                            If lngTempStr.GetUpperBound(0) = 2 Then
                                If Not lngTempStr(0) Is Nothing AndAlso lngTempStr(0).Trim.Length <> 0 Then
                                    dblLowerLimit = Convert.ToDecimal(lngTempStr(0), CultureInfo.InvariantCulture)
                                Else
                                    dblLowerLimit = Decimal.MinValue
                                End If
                                If Not lngTempStr(1) Is Nothing AndAlso lngTempStr(1).Trim.Length <> 0 Then
                                    dblUpperLimit = Convert.ToDecimal(lngTempStr(1), CultureInfo.InvariantCulture)
                                Else
                                    dblUpperLimit = Decimal.MaxValue
                                End If
                                ' Half-open match on the clamped raw score; when no row matches,
                                ' the scaled score stays 0.
                                If dblRawScore >= dblLowerLimit AndAlso dblRawScore < dblUpperLimit Then
                                    dblInitialScaledScore = Convert.ToDecimal(lngTempStr(2), CultureInfo.InvariantCulture)
                                    Exit For
                                End If
                            End If
                            lngTempStr = Nothing
                        End If
                    Next
                Else
                    dblInitialScaledScore = 0
                End If
                strScaleTables = Nothing
            ' Method 6 passes the raw score through.
            Case 6 'Adaptive - raw score equals adaptive linear score
                dblInitialScaledScore = dblRawScore
            ' Piecewise linear through (raw min, scaled min), (raw cut, scaled cut) and (raw max,
            ' scaled max). With raw 0, 20, 40 and scaled 100, 300, 500, raw 10 gives 200 and raw
            ' 30 gives 30 × 10 + 500 - 400 = 400.
            Case 7 'Modified Proportional
                Dim dblNewRawScore As Decimal
                dblNewRawScore = dblRawScore
                If dblNewRawScore <= dblRawMinScore Then
                    dblInitialScaledScore = dblScaledMinScore
                ElseIf dblNewRawScore < dblRawCutScore Then
                    Dim dblRawProp As Decimal
                    Dim dblScaledProp As Decimal
                    dblScaledProp = dblScaledCutScore - dblScaledMinScore
                    dblRawProp = dblRawCutScore - dblRawMinScore

                    dblInitialScaledScore = dblScaledMinScore + ((dblRawScore - dblRawMinScore) * (dblScaledProp / dblRawProp))
                ElseIf dblNewRawScore = dblRawCutScore Then
                    dblInitialScaledScore = dblScaledCutScore
                ElseIf dblNewRawScore < dblRawMaxScore Then
                    Dim dblRawProp As Decimal
                    Dim dblScaledProp As Decimal
                    dblScaledProp = dblScaledMaxScore - dblScaledCutScore
                    dblRawProp = dblRawMaxScore - dblRawCutScore

                    dblInitialScaledScore = dblRawScore * (dblScaledProp / dblRawProp) + dblScaledMaxScore - (dblRawMaxScore * (dblScaledProp / dblRawProp))
                ElseIf dblNewRawScore >= dblRawMaxScore Then
                    dblInitialScaledScore = dblScaledMaxScore
                End If
        End Select

        ' Methods 4, 5 and 6 skip the clamp to the scaled bounds, and 5 takes the scaled score the
        ' caller passed in. Every method is then rounded.
        Select Case lngScalingMethod
            Case 5
                dblInitialScaledScore = dblScaledScore
            Case 4, 6
                'Don't apply a score range check to these
            Case Else
                dblInitialScaledScore = Utility.CheckRange(dblInitialScaledScore, dblScaledMinScore, dblScaledMaxScore)
        End Select
        ' Rounding uses the group's precision and method.
        dblScaledScore = Utility.Round(dblInitialScaledScore, dblPrecision, lngRoundingMethod)

        ' Perform Pass / Fail Scoring algorithm ...
        SetPassFail( _
            dblRawScore, dblRawCutScore, _
            dblScaledScore, dblScaledCutScore, _
            dblPercentCorrect, dblPercentCutScore, _
            blnPassFlag, _
            lngPassFailDetermination _
        )

    End Sub

    ''' <summary>
    ''' Sets the pass flag by the chosen method; the comparisons use &gt;=, so raw 24 against cut 24
    ''' passes under method 1.
    ''' </summary>
    Private Sub SetPassFail( _
    ByRef dblRawScore As Decimal, _
    ByRef dblRawCutScore As Decimal, _
    ByRef dblScaledScore As Decimal, _
    ByRef dblScaledCutScore As Decimal, _
    ByRef dblPercentCorrect As Decimal, _
    ByRef dblPercentCutScore As Decimal, _
    ByRef blnPass As Boolean, _
    ByRef lngMethod As Integer _
    )
        Select Case lngMethod
            Case 0
                blnPass = False
            Case 1
                blnPass = dblRawScore >= dblRawCutScore
            Case 2
                blnPass = dblScaledScore >= dblScaledCutScore
            Case 3
                blnPass = False
            Case 4
                blnPass = dblPercentCorrect >= dblPercentCutScore
        End Select

    End Sub
#End Region

End Class
