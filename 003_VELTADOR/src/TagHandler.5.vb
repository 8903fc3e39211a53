' Maps tag names to item part types, runs nested parses of markup fragments, and supplies the sort
' comparers and data structure used for item parts. ParseTags builds a fresh TagHandler, copies
' this handler's settings and running counters into it, and hands it to a TagParser. After the
' parse it folds the child's flags, counters and answer back into this handler, then returns the
' child's body text. Counters go in before Start and are read back after it, so numbering carries
' across nested parses. The two comparers order ItemPartData values by Sequence or by NewSequence.
Imports BRIDATOR.Data.AccessLayer
Imports System.Collections.Generic
Imports ITS.TagParsing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext
Imports FACETS
Imports System.Security.Cryptography
Imports BRIDATOR.Utilities
Imports BRIDATOR.Utilities.Web
Imports System.Web
Imports BRIDATOR.Utilities.Extensions

Partial Public Class TagHandler : Implements ITagHandler

#Region " Common Class Fields "


    ''' <summary>
    ''' Finds the internal item part type enumeration value based on the tag that
    ''' was encountered.
    ''' </summary>
    ''' <param name="strItemPartDescription">Tag name string</param>
    ''' <returns>Item part type enumeration.  Returns EnumNotFound if not found</returns>
    Private Function GetItemPartType(ByVal strItemPartDescription As String) As Generate.ItemPartType

        ' The name is upper-cased with the invariant culture, so matching ignores case, and
        ' literal cases such as "EDITOR" are written in uppercase to match. A Nothing argument
        ' throws here.
        Select Case strItemPartDescription.ToUpperInvariant

            Case TAGNAME_ANSWER
                Return Generate.ItemPartType.EnumAnswer
            ' Comment, inline comment and query item stem tags all return EnumComment, so callers
            ' cannot tell them apart from the result.
            Case TAGNAME_COMMENT,
                TAGNAME_ICOMMENT, TAGNAME_QUERYITEMSTEM
                Return Generate.ItemPartType.EnumComment
            Case TAGNAME_CONDITIONAL            'New Conditional tags
                Return Generate.ItemPartType.EnumConditional

            Case TAGNAME_DIRECTION
                Return Generate.ItemPartType.EnumDirection
            Case TAGNAME_INSTRUCTION
                Return Generate.ItemPartType.EnumInstruction
            ' "EDITOR" is an alias that yields the same essay part type as the essay tag.
            Case TAGNAME_ESSAY,
                    "EDITOR"
                Return Generate.ItemPartType.EnumEssay
            Case TAGNAME_ESSAYBUTTON
                Return Generate.ItemPartType.EnumEssayButton
            Case TAGNAME_ESSAYWORDCOUNT
                Return Generate.ItemPartType.EnumEssayWordCount
            Case TAGNAME_ESSAYCHARCOUNT
                Return Generate.ItemPartType.EnumEssayCharacterCount
            Case TAGNAME_ESSAYDOWNLOAD
                Return Generate.ItemPartType.EnumEssayDownload

            Case "GROUPEDFORDISPLAY"
                Return Generate.ItemPartType.EnumGroupForDisplayHeader
            Case TAGNAME_GROUPOPTION
                Return Generate.ItemPartType.EnumGroupOption
            Case TAGNAME_ILLUSTRATION
                Return Generate.ItemPartType.EnumIllustration
            Case TAGNAME_INPUTANSWER
                Return Generate.ItemPartType.EnumInputAnswer
            Case TAGNAME_INSERTSENTENCE
                Return Generate.ItemPartType.EnumInsertSentence
            Case TAGNAME_MATCHING
                Return Generate.ItemPartType.EnumMatching
            Case "MATCHOPTION"
                Return Generate.ItemPartType.EnumMatchOption
            Case "MATCHSTEM"                'new matching option group
                Return Generate.ItemPartType.EnumMatchStem

            Case TAGNAME_MATRIX
                Return Generate.ItemPartType.EnumMatrix
            Case TAGNAME_MCOPTION
                Return Generate.ItemPartType.EnumMCOption
            Case TAGNAME_MCOPTIONGROUP
                Return Generate.ItemPartType.EnumMCOptionGroup
            Case TAGNAME_MCROW
                Return Generate.ItemPartType.EnumMultipleChoiceRow
            Case TAGNAME_OPTIONINPUT
                Return Generate.ItemPartType.EnumOptionInput

            Case TAGNAME_PAGELINK
                Return Generate.ItemPartType.EnumPageLink
            Case TAGNAME_PASSAGE
                Return Generate.ItemPartType.EnumPassage
            Case TAGNAME_PASSAGESELECT
                Return Generate.ItemPartType.EnumPassageSelect
            Case TAGNAME_POINTCLICK 'New Point & Click type.
                Return Generate.ItemPartType.EnumPointClick

            Case "SHORTANSWER"
                Return Generate.ItemPartType.EnumShortAnswer
            Case TAGNAME_SIGN
                Return Generate.ItemPartType.EnumSign
            Case TAGNAME_SOURCE
                Return Generate.ItemPartType.EnumSource
            Case TAGNAME_STEM
                Return Generate.ItemPartType.EnumStem
            Case TAGNAME_TARGET
                Return Generate.ItemPartType.EnumTarget
            Case TAGNAME_TDL
                Return Generate.ItemPartType.EnumTDL
            Case TAGNAME_TDS
                Return Generate.ItemPartType.EnumTDS
            Case TAGNAME_TEXT
                Return Generate.ItemPartType.EnumText
            Case TAGNAME_TTABLE
                Return Generate.ItemPartType.EnumMCTable
            Case TAGNAME_TROW
                Return Generate.ItemPartType.EnumMCTableRow
            Case TAGNAME_TCOL
                Return Generate.ItemPartType.EnumMCTableCol

            Case TAGNAME_SPLITTER
                Return Generate.ItemPartType.EnumSplitter
            Case TAGNAME_NOSPLITTER
                Return Generate.ItemPartType.EnumNoSplitter

            'new tags Interlinear Select/Option/Correct
            Case TAGNAME_SELECT
                Return Generate.ItemPartType.EnumInterlinearSelect
            Case TAGNAME_OPTION
                Return Generate.ItemPartType.EnumInterlinearOption
            Case TAGNAME_CORRECT
                Return Generate.ItemPartType.EnumWordSelectCorrect
            Case TAGNAME_INCORRECT
                Return Generate.ItemPartType.EnumWordSelectIncorrect


            Case TAGNAME_GRID
                Return Generate.ItemPartType.EnumGrid

            Case TAGNAME_SEQUENCING
                Return Generate.ItemPartType.EnumSequencing
            'Hidden Seq Tile tags.
            Case TAGNAME_TILE
                Return Generate.ItemPartType.EnumTile

            ' Unknown tags do not throw; callers must check for EnumNotFound themselves.
            Case Else
                Return Generate.ItemPartType.EnumNotFound
        End Select

    End Function


    ''' <summary>
    ''' Parses strSrc with a new parser and handler and returns that handler's ItemBody. When
    ''' ForceNormalParse is True, both cachable filters are switched off for this parse only,
    ''' whatever this handler's own settings are.
    ''' </summary>
    Private Function ParseTags(ByVal strSrc As String, Optional ByVal ForceNormalParse As Boolean = False) As String
        Dim objParser As New TagParser
        Dim objHandler As New TagHandler
        ' Both variables refer to the same handler instance, so settings made through one are seen
        ' through the other.
        Dim objVELTADORHandler As TagHandler = objHandler

        With objVELTADORHandler
            .UserAgent = mstrUserAgent
            .Browser = mudtBrowserType
            .BrowserVersion = mdecBrowserVersion
            .Language = mstrLanguage
            .QueryStringData = mstrQueryStringData
            .VELTADORPromptsXml = VELTADORPromptsXml
            .ForPDF = Me.ForPDF

            .QueryOptions = Me.QueryOptions
            .ItemType = Me.ItemType
            .LinkedToSection = Me.LinkedToSection
            ' Tooltip and image counts are handed in and read back after the parse, so numbering
            ' continues. For example, if the child raises TooltipCount from 3 to 5, this handler
            ' goes on from 5 instead of restarting.
            .TooltipCount = mintTooltipCount
            .ImageCount = mintImageCount
            .GenerateObject = mobjGenerate
            .NavigatorObject = mobjNavigator
            .StorageObject = mobjStorage
            ' The nested parse always starts at the body position, whatever cursor position this
            ' handler is at.
            .CursorLoc = TagHandler.CursorLocation.EnumBody
            .IgnoreITSProtocolParsing = Me.IgnoreITSProtocolParsing
            .IgnoreEssayBlock = Me.IgnoreEssayBlock
            .UIStyle = Me.UIStyle
            .ZoomImageCount = Me.ZoomImageCount
            .ZoomImageJavascriptArray = Me.ZoomImageJavascriptArray
            .DoNotScramble = mblnDoNotScramble

            If Not ForceNormalParse Then
                .IgnoreUncachables = mblnIgnoreUncachables
                .OnlyProcessCachables = mblnOnlyProcessCachables
            Else
                .IgnoreUncachables = False
                .OnlyProcessCachables = False
            End If

            .IgnoreNavigateTags = mblnIgnoreNavigateTags
        End With

        ' The handler and data must be assigned before Start. Results are read only after Start
        ' returns.
        objParser.TagHandler = objHandler
        objParser.ParseData = strSrc
        objParser.Start()

        ' Once an earlier parse has set the correct-answer flag, later parses cannot replace the
        ' answer. While the flag is still False, ItemAnswer is copied even if the child found no
        ' answer.
        If Not mblnSetCorrectAnswer Then
            mblnSetCorrectAnswer = objVELTADORHandler.CorrectAnswerSet
            mstrItemAnswer = objVELTADORHandler.ItemAnswer
        End If

        ' An unspecified entry type in the child leaves the current value alone. When several
        ' nested parses specify one, the last one wins.
        If objVELTADORHandler.EssayEntryType <> Generate.EssayEntry.EnumNotSpecified Then
            meetEssayEntryType = objVELTADORHandler.EssayEntryType
        End If

        ' These flags only ever go from False to True here, so one nested parse that sets a flag
        ' marks this handler for good.
        If objVELTADORHandler.HasSecuredLinks Then
            mblnHasSecuredLinks = True
        End If
        If objVELTADORHandler.SetToReadOnly Then
            mblnSetToReadOnly = True
        End If
        If objVELTADORHandler.HasUncachables Then
            mblnHasUncachables = True
        End If
        If objVELTADORHandler.HasLaTeX Then
            mblnHasLaTeX = True
        End If
        If objVELTADORHandler.HasMathML Then
            mblnHasMathML = True
        End If
        If objVELTADORHandler.HasHtml5MultimediaTag Then
            mblnHasHtml5MultimediaTag = True
        End If
        ' Counts are replaced with the child's values, not added to them. This is correct only
        ' because the child started from this handler's counts.
        mintTooltipCount = objVELTADORHandler.TooltipCount
        mintImageCount = objVELTADORHandler.ImageCount
        Me.LinkedToSection = objVELTADORHandler.LinkedToSection
        Me.ZoomImageCount = objVELTADORHandler.ZoomImageCount
        Me.ZoomImageJavascriptArray = objVELTADORHandler.ZoomImageJavascriptArray

        ' The fragment's generated output is returned to the caller for insertion. This handler's
        ' own body is not touched.
        Return objVELTADORHandler.ItemBody
    End Function
    ''' <summary>
    ''' Orders ItemPartData values by ascending Sequence, for use with non-generic sorting. Each
    ''' argument is unboxed with DirectCast, so any other type throws InvalidCastException.
    ''' </summary>
    Friend Class ItemPartDataSequenceSort

#Region " IComparer Implementation "

        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return DirectCast(x, ItemPartData).Sequence.CompareTo(DirectCast(y, ItemPartData).Sequence)
        End Function

#End Region

    End Class
    Friend Class ItemPartDataNewSequenceSort

#Region " IComparer Implementation "

        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' NewSequence values are read from unboxed copies of the structures, so the stored
            ' items are not changed.
            Dim intXSequence As Integer = DirectCast(x, ItemPartData).NewSequence
            Dim intYSequence As Integer = DirectCast(y, ItemPartData).NewSequence
            ' A NewSequence of 0 means no new position was assigned, so it is treated as the
            ' largest value and sorts last. For example, 2, 0, 1 sorts as 1, 2, 0, and two zeros
            ' compare as equal.
            If intXSequence.Equals(0) Then
                intXSequence = Integer.MaxValue
            End If
            If intYSequence.Equals(0) Then
                intYSequence = Integer.MaxValue
            End If
            Return intXSequence.CompareTo(intYSequence)
        End Function

#End Region

    End Class
#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Marks where the parser currently is in the document, which tells the handler how to treat
    ''' what it meets next. EnumInit is an alias of EnumBlank, so both have the value 0.
    ''' </summary>
    Public Enum CursorLocation
        EnumBlank
        EnumInit = EnumBlank
        EnumHead
        EnumBody
        EnumItemPart
        EnumItemPartChars
        EnumAfterHead
        EnumAfterBody
        EnumConditionalTrue
        EnumConditionalFalse
        EnumLinkedToSection
    End Enum
#End Region

    ''' <summary>
    ''' Because this is a structure, copying it copies Sequence and the other scalar fields. The
    ''' copies still share the same Contents and Solution StringBuilder objects, so text appended
    ''' through one copy shows in the other.
    ''' </summary>
    Private Structure ItemPartData
        Public Contents As StringBuilder
        Public Solution As StringBuilder
        Public CorrectSolution As Boolean
        ''' <summary>
        ''' Sequence is the sort key for ItemPartDataSequenceSort. NewSequence is the key for
        ''' ItemPartDataNewSequenceSort, where 0 means unassigned.
        ''' </summary>
        Public Sequence As Integer
        Public NewSequence As Integer
        Public ReplaceSequence As Integer
        Public NoRandom As Boolean
        Public ParamList As KeyValue
        Public CurrentItemPart As Generate.ItemPartType
    End Structure

End Class
