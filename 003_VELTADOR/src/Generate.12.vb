' Reads display settings from the test-master text in mstrTestMaster and builds the script block
' for active screens. That text is written as CSS-like blocks, each a ".Class { attribute: value;
' ... }". GetStyleAttribute finds a class, cuts out its body with the quote-aware
' GetStringBetweenIgnoreQuotes, and then reads one attribute value, trimmed by TrimNonPrintChar.
' The read-only properties call it on first use and cache the result behind a matching "Set" flag,
' so a change to mstrTestMaster after that first read is not seen. CreateScriptForActiveScreen
' looks for target control types in the work-area XML and adds only the widget scripts and styles
' it needs, in a fixed order.
Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports BRIDATOR.Data.AccessClasses
Imports BRIDATOR.Utilities
Imports BRIDATOR.Utilities.Extensions

Partial Public Class Generate

    'Created "Review" Tool

#Region " Shared "

    'member variable to hold the testmaster data

#End Region

#Region "Stem Sequence"

#End Region

#Region "MC Option Label Text"
    ' ITSMCOptionLabelText class in testmaster

#End Region

#Region "MC Row Label Text"
    ' ITSMCRowLabelText class in testmaster

#End Region

#Region "MC Option Strikeout Location"
    ' ITSMCOptionStrikeout class in testmaster

#End Region

#Region "MC/ES Option Label Separator"
    ' ITSMCOptionLabelSeparator class in testmaster

#End Region

#Region "MC Option Deselect"
    ' ITSMCOptionMarker class in testmaster

#End Region

#Region "ES Option Label Text"
    ' ITSESOptionLabelText class in testmaster

#End Region

#Region "ES Option Label Separator"
    ' ITSESOptionLabelSeparator class in testmaster

#End Region

#Region "Active Screen Scripts"

#End Region

#Region "Active Screen"

    ''' <summary>
    ''' Returns the includes only on the first call for a non-EnumPP target, and String.Empty after
    ''' that or for EnumPP.
    ''' </summary>
    Private Function CreateScriptForActiveScreen() As String

        'Make sure we don't append the base script twice - indicated from item preview
        'create script handles duplicating for the entrance screen
        If mblnActiveScreenScriptAppended = False AndAlso mudtTarget <> TargetType.EnumPP Then
            ' The flag is set before building, so a second call (item preview plus the entrance
            ' screen) gets String.Empty and does not repeat the includes.
            mblnActiveScreenScriptAppended = True
            'Check fields for list box, combo box and drop-target
            Dim blnListBox As Boolean = False
            Dim blnComboBox As Boolean = False
            Dim blnUpDown As Boolean = False
            Dim blnDropTarget As Boolean = False
            ' With no work area, all four flags stay False, and the block holds just the base,
            ' jQuery UI, the variables and ActiveScreen.js.
            If Not mxmlWorkArea Is Nothing Then
                ' Each query only asks whether at least one Targets/Target carries that
                ' ControlType value; the number of such targets does not matter.
                If mxmlWorkArea.DocumentElement.SelectSingleNode("Targets/Target[@ControlType=""ListBox""]") IsNot Nothing Then blnListBox = True
                If mxmlWorkArea.DocumentElement.SelectSingleNode("Targets/Target[@ControlType=""ComboBox""]") IsNot Nothing Then blnComboBox = True
                If mxmlWorkArea.DocumentElement.SelectSingleNode("Targets/Target[@ControlType=""UpDown""]") IsNot Nothing Then blnUpDown = True
                If mxmlWorkArea.DocumentElement.SelectSingleNode("Targets/Target[@ControlType=""DropTarget""]") IsNot Nothing Then blnDropTarget = True
            End If

            'Build script - Start with core jQuery & UI
            Dim strScript As New StringBuilder
            ' The base goes first, so every tag appended below comes after it in the output.
            strScript.Append(GetJQXBase())

            ' List box and up-down share the opaque-disabled style, the JQX core and the buttons
            ' script, so these are written once even when both control types are present.
            If blnListBox OrElse blnUpDown Then
                'Disabled state should be opaque
                strScript.Append("<style type=""text/css"">")
                strScript.Append(NewLine)
                strScript.Append(".jqx-fill-state-disabled { opacity:1 }")
                strScript.Append("</style>")
                strScript.Append(NewLine)
                ' bring in JQX Core here, so that we can share between widgets.
                strScript.Append(GetJQXCore())
                strScript.Append(CreateDynamicScriptTag("jqwidgets/jqxbuttons.js", False))
                strScript.Append(NewLine)
            End If

            ' The number-input widget is appended after the shared core and buttons added just
            ' above.
            If blnUpDown Then
                strScript.Append(CreateDynamicScriptTag("jqwidgets/jqxnumberinput.js", False))
                strScript.Append(NewLine)
            End If

            ' The scrollbar script is placed before the list box script.
            If blnListBox Then
                strScript.Append(CreateDynamicScriptTag("jqwidgets/jqxscrollbar.js", False))
                strScript.Append(NewLine)
                strScript.Append(CreateDynamicScriptTag("jqwidgets/jqxlistbox.js", False))
                strScript.Append(NewLine)
            End If

            ' The combo box uses its own stylesheet and select plugin and does not pull in the JQX
            ' core.
            If blnComboBox Then
                'Append custom select file as a Vendor plugin
                strScript.Append(CreateDynamicCSSTag("styles/ComboBox.css", False, ""))
                strScript.Append(NewLine)
                strScript.Append(CreateDynamicScriptTag("scripts/jquery.customselect.js", False))
                strScript.Append(NewLine)
            End If

            ' jQuery UI follows all widget includes and comes before the variables object.
            strScript.Append(AddJqueryUIScript())

            'Build and output variables object
            'output drag drop styles and script if there is a droptarget

            If blnDropTarget Then
                'We need to include a custom css for a dragdrop question and control all the dragndrop functionality
                strScript.Append(CreateDynamicCSSTag("styles/DragDrop.css", False, ""))
                strScript.Append(NewLine)
                ' Records that the drag-drop stylesheet has gone out with this block.
                mblnDragDropScriptAppended = True
            End If

            ' The variables object is emitted ahead of DragDrop.js and ActiveScreen.js in the
            ' output.
            strScript.Append(CreateScriptVariables())

            'Output remaining required js files
            If blnDropTarget Then
                strScript.Append(CreateDynamicScriptTag("scripts/DragDrop.js", False))
                strScript.Append(NewLine)
            End If

            strScript.Append(CreateDynamicScriptTag("scripts/ActiveScreen.js", False))
            strScript.Append(NewLine)

            ' Called only for its side effect; nothing it produces is part of the returned string.
            AppendPageJumpScript()
            Return strScript.ToString

        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Builds once and caches a string of ", NAME, 'value'" pairs for each listed attribute that
    ''' has a non-empty value in the ITSTipOptions class. Example: BGCOLOR set to #fff and DELAY set
    ''' to 200, nothing else set, gives ", BGCOLOR, '#fff', DELAY, '200'". Because of the leading
    ''' comma the result can follow existing arguments, and it is an empty string when no attribute
    ''' is set.
    ''' </summary>
    Public Function GetTooltipOptions() As String

        If Not mblnTooltipOptionsSet Then
            Dim tooltipAttributes() As String = {
                    "ABOVE",
                    "BGCOLOR",
                    "BGIMG",
                    "BORDERCOLOR",
                    "BORDERSTYLE",
                    "BORDERWIDTH",
                    "CENTERMOUSE",
                    "CLICKCLOSE",
                    "CLICKSTICKY",
                    "CLOSEBTN",
                    "CLOSEBTNCOLORS",
                    "CLOSEBTNTEXT",
                    "DELAY",
                    "DURATION",
                    "FADEIN",
                    "FADEOUT",
                    "FIX",
                    "FOLLOWMOUSE",
                    "FONTCOLOR",
                    "FONTFACE",
                    "FONTSIZE",
                    "FONTWEIGHT",
                    "HEIGHT",
                    "JUMPHORZ",
                    "JUMPVERT",
                    "LEFT",
                    "OFFSETX",
                    "OFFSETY",
                    "OPACITY",
                    "PADDING",
                    "SHADOW",
                    "SHADOWCOLOR",
                    "SHADOWWIDTH",
                    "STICKY",
                    "TEXTALIGN",
                    "TITLE",
                    "TITLEALIGN",
                    "TITLEBGCOLOR",
                    "TITLEFONTCOLOR",
                    "TITLEFONTFACE",
                    "TITLEFONTSIZE",
                    "TITLEPADDING",
                    "WIDTH"}

            Dim sbTooltipOptions As New StringBuilder()
            ' Pairs come out in the array's order, not the order in which they appear in the test
            ' master.
            For i As Integer = 0 To tooltipAttributes.Length - 1

                Dim tooltipValue As String = Me.GetStyleAttribute("ITSTipOptions", tooltipAttributes(i), "")
                If Not String.IsNullOrEmpty(tooltipValue) Then
                    sbTooltipOptions.Append(", ")
                    sbTooltipOptions.Append(tooltipAttributes(i))
                    sbTooltipOptions.Append(", '")
                    sbTooltipOptions.Append(tooltipValue)
                    sbTooltipOptions.Append("'")
                End If

            Next

            ' Cached even when empty, so later calls do not re-read the test master.
            mstrTooltipOptions = sbTooltipOptions.ToString

            mblnTooltipOptionsSet = True

        End If

        Return mstrTooltipOptions

    End Function

#End Region

#Region "Test Master"

    ''' <summary>
    ''' Finds the first ".ClassName {" (case-insensitive), takes the text up to the next "}", and
    ''' returns the trimmed "attribute: value" text, including the attribute name and colon.
    ''' Example: ".A { color: red; }" with "color" matches "{ color: red", drops the "{", and
    ''' returns "color: red". Returns "" when the test master, class or attribute is missing. Both
    ''' names are placed in the patterns as regex text, and IgnorePatternWhitespace drops any
    ''' unescaped spaces in them.
    ''' </summary>
    Public Function FindTestMasterAttribute(strClassName As String, strAttribute As String) As String
        Dim ndxStart As Integer
        Dim ndxClose As Integer
        Dim strClass As String
        Dim strValue As String

        Dim match As Match

        strClass = Nothing
        strValue = Nothing

        If Not String.IsNullOrEmpty(mstrTestMaster) Then
            ' find class string...
            match = Regex.Match(mstrTestMaster, "\." + strClassName + "\s*{", RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If match.Success Then
                ndxStart = match.Index
                ' Plain ordinal search for the first "}"; unlike GetStyleAttribute, quoted text is
                ' not skipped here.
                ndxClose = mstrTestMaster.IndexOf("}", ndxStart, StringComparison.Ordinal)
                If ndxClose >= 0 Then
                    strClass = mstrTestMaster.Substring(ndxStart, ndxClose - ndxStart + 1)
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(strClass) Then
            match = Regex.Match(strClass, "[{;]\s*" + strAttribute + "\s*:[^;}]*", RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If match.Success AndAlso match.Length > 0 Then
                ' Skips the leading "{" or ";" the pattern had to match; whitespace before the
                ' name is removed by the Trim below.
                strValue = strClass.Substring(match.Index + 1, match.Length - 1)
            End If
        End If

        If strValue Is Nothing Then
            Return ""
        Else
            Return strValue.Trim()
        End If
    End Function

    ''' <summary>
    ''' Returns the unquoted value of strAttribute inside the strStyle class, or defaultValue when
    ''' the test master, class or attribute is absent. An attribute that is present with an empty
    ''' value returns "" and not the default.
    ''' </summary>
    Public Function GetStyleAttribute(strStyle As String, strAttribute As String, Optional defaultValue As String = "") As String
        Dim strData As String
        Dim strValue As String
        Dim match As Match

        strData = String.Empty
        strValue = defaultValue

        If Not String.IsNullOrEmpty(mstrTestMaster) Then
            ' find style definition string using Regex
            match = Regex.Match(mstrTestMaster, "\." + strStyle + "\s*{", RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If match.Success Then
                ' Starting at the class's dot, takes the text between the first "{" and the next
                ' "}" that are outside quotes. The ";" added in front lets the first attribute
                ' match the same "[;]" pattern as the others.
                strData = ";" + GetStringBetweenIgnoreQuotes(mstrTestMaster, match.Index, "{", "}")

                ' find attribute value using regex
                match = Regex.Match(strData, "[;]\s*" + strAttribute + "\s*:", RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                If match.Success AndAlso match.Length > 0 Then
                    ' Takes the text from the colon to the next unquoted ";", or to the end of the
                    ' body for the last attribute. Example: " 'red' " trims to "'red'", and the
                    ' step below turns it into "red".
                    strValue = TrimNonPrintChar(GetStringBetweenIgnoreQuotes(strData, match.Index + match.Length - 1, ":", ";"))

                    If Not String.IsNullOrEmpty(strValue) Then
                        'Strip off surrounding quotes - double or single
                        If (strValue.StartsWith("""", StringComparison.Ordinal) AndAlso strValue.EndsWith("""", StringComparison.Ordinal)) OrElse (strValue.StartsWith("'", StringComparison.Ordinal) AndAlso strValue.EndsWith("'", StringComparison.Ordinal)) Then
                            strValue = strValue.Substring(1, strValue.Length - 2)
                        End If
                    End If

                End If
            End If
        End If

        Return strValue
    End Function

    ''' <summary>
    ''' Scans from startingPosition and tracks whether it is inside a single- or double-quoted run.
    ''' Outside quotes it first looks for strLeft, then for strRight after it, both matched without
    ''' regard to case. Returns the text between them, everything after strLeft when strRight is not
    ''' found, or the whole input when strLeft is not found. Example: `a{x:"}";y}` from 0 with "{"
    ''' and "}" finds "{" at 1, skips the quoted "}" at 5, stops at 9, and returns `x:"}";y`.
    ''' </summary>
    Public Function GetStringBetweenIgnoreQuotes(strString As String, startingPosition As Integer, strLeft As String, strRight As String) As String
        Dim strCheck As String
        Dim intStringLength As Integer
        Dim intStartLength As Integer
        Dim intEndLength As Integer
        Dim i As Integer
        Dim strQuoteChar As String
        Dim intFirstQuote As Integer
        Dim intStartPosition As Integer
        Dim intEndPosition As Integer

        strQuoteChar = String.Empty
        intStringLength = strString.Length
        intStartLength = strLeft.Length
        intEndLength = strRight.Length
        intFirstQuote = -1
        intStartPosition = -1
        intEndPosition = -1

        For i = startingPosition To intStringLength - 1
            strCheck = strString.Substring(i, 1)
            ' A quote of the other kind inside an open run is ignored; only the same character
            ' closes it.
            If strCheck = """" OrElse strCheck = "'" Then
                If intFirstQuote >= 0 Then
                    If String.Compare(strQuoteChar, strCheck, StringComparison.Ordinal) = 0 Then
                        intFirstQuote = -1
                        strQuoteChar = ""
                    End If
                Else
                    intFirstQuote = i
                    strQuoteChar = strCheck
                End If
            Else
                If intFirstQuote = -1 Then
                    If intStartPosition = -1 Then
                        If i + intStartLength - 1 > intStringLength Then
                            Exit For
                        End If
                        strCheck = strString.Substring(i, intStartLength)
                        If String.Compare(strLeft, strCheck, StringComparison.OrdinalIgnoreCase) = 0 Then
                            intStartPosition = i
                            ' Jumps past the rest of strLeft so the end search starts just after
                            ' it; the loop's own step adds the final 1.
                            i += intStartLength - 1
                        End If
                    Else
                        If i + intEndLength > intStringLength Then
                            Exit For
                        End If
                        strCheck = strString.Substring(i, intEndLength)
                        If String.Compare(strRight, strCheck, StringComparison.OrdinalIgnoreCase) = 0 Then
                            intEndPosition = i
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        If intStartPosition >= 0 Then
            ' When strRight sits right after strLeft, this test passes and the Substring returns
            ' an empty string.
            If intEndPosition >= intStartPosition + intStartLength Then
                Return strString.Substring(intStartPosition + intStartLength, intEndPosition - (intStartPosition + intStartLength))
            Else
                Return strString.Substring(intStartPosition + intStartLength)
            End If
        Else
            Return strString
        End If
    End Function

    ''' <summary>
    ''' Removes characters 0 through 31 (tab, CR and LF among them) and spaces from both ends only;
    ''' those inside the text stay. Example: a tab, " red", then CR LF becomes "red".
    ''' </summary>
    Public Function TrimNonPrintChar(strInput As String) As String
        Dim chrSuppress() As Char = {
            Convert.ToChar(0), Convert.ToChar(1), Convert.ToChar(2), Convert.ToChar(3),
            Convert.ToChar(4), Convert.ToChar(5), Convert.ToChar(6), Convert.ToChar(7),
            Convert.ToChar(8), Convert.ToChar(9), Convert.ToChar(10), Convert.ToChar(11),
            Convert.ToChar(12), Convert.ToChar(13), Convert.ToChar(14), Convert.ToChar(15),
            Convert.ToChar(16), Convert.ToChar(17), Convert.ToChar(18), Convert.ToChar(19),
            Convert.ToChar(20), Convert.ToChar(21), Convert.ToChar(22), Convert.ToChar(23),
            Convert.ToChar(24), Convert.ToChar(25), Convert.ToChar(26), Convert.ToChar(27),
            Convert.ToChar(28), Convert.ToChar(29), Convert.ToChar(30), Convert.ToChar(31),
            " "c}

        Return strInput.Trim(chrSuppress)
    End Function

#End Region

#Region "Review"

    'Used by Review (available both during and after the test)
    Private Function FindReviewClassName(strColumnName As String) As String
        ' Lowercases the name, then maps it to a short class name; some columns return their own
        ' constant, the four answer variants share "ans", and unmatched names give String.Empty.
        Dim strColumn As String = strColumnName.ToLowerInvariant


        Select Case strColumn
            Case REVIEW_COLUMN_INCOMPLETE
                Return "inc"
            Case REVIEW_COLUMN_MARK
                Return REVIEW_COLUMN_MARK
            Case REVIEW_COLUMN_COMBO
                Return "inmark"
            Case REVIEW_COLUMN_SEQ
                Return REVIEW_COLUMN_SEQ
            Case REVIEW_COLUMN_NAME
                Return REVIEW_COLUMN_NAME
            Case REVIEW_COLUMN_CORRECT
                Return "cor"
            Case REVIEW_COLUMN_DIAGNOSTIC
                Return "diag"
            Case REVIEW_COLUMN_SCORE
                Return REVIEW_COLUMN_SCORE
            Case REVIEW_COLUMN_ANSWER, REVIEW_COLUMN_ANSWERINCOMP, REVIEW_COLUMN_ANSWERNUMBER, REVIEW_COLUMN_ANSWERNUMBERINCOMP
                Return "ans"
            Case REVIEW_COLUMN_DESCRIPTION
                Return "desc"
            Case REVIEW_COLUMN_REVIEWDESCRIPTION
                Return "revdesc"
            Case REVIEW_COLUMN_STATUS
                Return REVIEW_COLUMN_STATUS
            Case REVIEW_COLUMN_COMPLETEGRAPHIC
                Return "cmpgraph"
            Case REVIEW_COLUMN_INCOMPLETEGRAPHIC
                Return "incgraph"
            Case REVIEW_COLUMN_MARKCOMMENTGRAPHIC
                Return "markcomment"
            Case Else
                Return String.Empty
        End Select
    End Function

    'Used by Review (available both during and after the test)
    Private Function DisplayReviewColumn(strColumnName As String) As Boolean
        Dim arColumns() As String
        Dim intMaxColumnAllowed As Integer
        Dim intCount As Integer
        Dim strColumn As String
        Dim blnFound As Boolean

        ' Checks the comma-separated configured list for the column, ignoring case. Entries are
        ' not trimmed, so in "mark, seq" the second entry is " seq" and does not equal "seq". An
        ' empty list splits into one empty entry, so a non-empty column name returns False.
        arColumns = mreviewConfiguration.Columns.Split(",".ToCharArray)
        intMaxColumnAllowed = arColumns.GetUpperBound(0)
        strColumn = strColumnName.ToLowerInvariant()
        For intCount = 0 To intMaxColumnAllowed
            If String.Compare(arColumns(intCount), strColumn, StringComparison.OrdinalIgnoreCase) = 0 Then
                blnFound = True
                Exit For
            End If
        Next intCount
        Return blnFound

    End Function

#End Region

#Region " Stem Sequence "

    'Added setter
    Private Sub SetStemSequence()
        Dim strDisplayFor As String
        Dim strSequenceFormat As String

        ' Reads the ITSStemSequence settings once per instance. display-for defaults to "item" for
        ' EnumPP and "group" otherwise, and an unknown value falls back to the same choice. Stem
        ' numbering is on except when display-for is "none". layout "vertical" selects the
        ' vertical format default "%seq%."; any other layout is horizontal with two trailing
        ' non-breaking spaces.
        If Not mblnStemSequenceSet Then
            mblnStemNumbering = False

            If mudtTarget = TargetType.EnumPP Then
                strDisplayFor = GetStyleAttribute("ITSStemSequence", "display-for", "item").ToLowerInvariant()
            Else
                ' Default to group so not restricted by itemnumbers
                strDisplayFor = GetStyleAttribute("ITSStemSequence", "display-for", "group").ToLowerInvariant()
            End If

            ' Lowercased before the ordinal compare, so "Vertical" or "VERTICAL" also select the
            ' vertical layout.
            If GetStyleAttribute("ITSStemSequence", "layout", "").ToLowerInvariant().Equals("vertical", StringComparison.Ordinal) Then
                mudtStemLayout = StemSequenceLayout.Vertical
                ' The format is lowercased as well, so a placeholder written as "%SEQ%" reads as
                ' "%seq%", and all other letters in it are lowercased too.
                strSequenceFormat = GetStyleAttribute("ITSStemSequence", "format", "%seq%.").ToLowerInvariant()
            Else
                mudtStemLayout = StemSequenceLayout.Horizontal
                strSequenceFormat = GetStyleAttribute("ITSStemSequence", "format", "%seq%.&nbsp;&nbsp;").ToLowerInvariant()
            End If

            Select Case strDisplayFor
                Case "item"
                    mudtStemSequence = StemSequenceFormat.EnumItem
                    mblnStemNumbering = True

                Case "group"
                    mudtStemSequence = StemSequenceFormat.EnumGroup
                    mblnStemNumbering = True

                Case "none"
                    mudtStemSequence = StemSequenceFormat.EnumNoSequence

                Case Else
                    ' Default to group so not restricted by itemnumbers
                    If mudtTarget = TargetType.EnumPP Then
                        mudtStemSequence = StemSequenceFormat.EnumItem
                    Else
                        mudtStemSequence = StemSequenceFormat.EnumGroup
                    End If

                    mblnStemNumbering = True
            End Select
            ' A format attribute present but empty leaves the earlier mstrItemSequenceFormat
            ' unchanged.
            If Not String.IsNullOrEmpty(strSequenceFormat) Then
                mstrItemSequenceFormat = strSequenceFormat
            End If
            mblnStemSequenceSet = True
        End If

    End Sub

    'Added private StemNumbering property
    Private ReadOnly Property StemNumbering() As Boolean
        Get
            ' Each stem property calls the setter first, so whichever is read first triggers the
            ' one-time parse for all four.
            SetStemSequence()

            Return mblnStemNumbering
        End Get
    End Property


    Private ReadOnly Property ITSStemSequence As StemSequenceFormat
        Get
            SetStemSequence()

            Return mudtStemSequence
        End Get
    End Property

    Private ReadOnly Property ITSStemLayout As StemSequenceLayout
        Get
            SetStemSequence()

            Return mudtStemLayout
        End Get
    End Property

    Private ReadOnly Property ITSStemFormat As String
        Get
            SetStemSequence()

            Return mstrItemSequenceFormat
        End Get
    End Property

#End Region

#Region " MC Option Label Text "
    ' ITSMCOptionLabelText class in testmaster
    Private ReadOnly Property ITSMCOptionLabelText As MCOptionLabelText
        Get
            Dim strLabel As String
            ' Missing or unrecognized labeling-scheme values give Letter; the value is compared in
            ' lowercase, so "Number" also maps.
            If Not mblnMCOptionLabelSet Then
                mudtMCOptionLabel = MCOptionLabelText.Letter
                strLabel = GetStyleAttribute("ITSMCOptionLabelText", "labeling-scheme", "letter").ToLowerInvariant()
                Select Case strLabel
                    Case "letter"
                        mudtMCOptionLabel = MCOptionLabelText.Letter
                    Case "number"
                        mudtMCOptionLabel = MCOptionLabelText.Number
                    Case "icon"
                        mudtMCOptionLabel = MCOptionLabelText.Icon
                    Case "none"
                        mudtMCOptionLabel = MCOptionLabelText.NoLabel
                    Case Else
                        mudtMCOptionLabel = MCOptionLabelText.Letter
                End Select
                mblnMCOptionLabelSet = True
            End If
            Return mudtMCOptionLabel
        End Get
    End Property

#End Region

#Region " MC Row Label Text "
    ' ITSMCRowLabelText class in testmaster
    Private ReadOnly Property ITSMCRowLabelText As MCOptionLabelText
        Get
            Dim strLabel As String
            If Not mblnMCRowLabelSet Then
                mudtMCRowLabel = MCOptionLabelText.Letter
                ' Same mapping as the option labels, but read from the separate ITSMCRowLabelText
                ' class and cached on its own.
                strLabel = GetStyleAttribute("ITSMCRowLabelText", "labeling-scheme", "letter").ToLowerInvariant()
                Select Case strLabel
                    Case "letter"
                        mudtMCRowLabel = MCOptionLabelText.Letter
                    Case "number"
                        mudtMCRowLabel = MCOptionLabelText.Number
                    Case "icon"
                        mudtMCRowLabel = MCOptionLabelText.Icon
                    Case "none"
                        mudtMCRowLabel = MCOptionLabelText.NoLabel
                    Case Else
                        mudtMCRowLabel = MCOptionLabelText.Letter
                End Select
                mblnMCRowLabelSet = True
            End If
            Return mudtMCRowLabel
        End Get
    End Property

#End Region

#Region "MC Option Strikeout Location"
    ' ITSMCOptionStrikeout class in testmaster
    Private ReadOnly Property ITSMCOptionStrikeoutLocation As MCOptionStrikeoutLocation
        Get
            Dim strLabel As String
            If Not mblnMCOptionStrikeoutLocationSet Then
                ' A missing or unrecognized strikeout-location gives None; names are matched after
                ' lowercasing, so "BeforeSelector" works.
                strLabel = GetStyleAttribute("ITSMCOptionStrikeout", "strikeout-location", "none").ToLowerInvariant()
                Select Case strLabel
                    Case "beforeselector"
                        mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.BeforeSelector
                    Case "afterselector"
                        mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterSelector
                    Case "beforetext"
                        mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.BeforeText
                    Case "aftertext"
                        mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.AfterText
                    Case Else
                        mudtMCOptionStrikeoutLocation = MCOptionStrikeoutLocation.None
                End Select
                mblnMCOptionStrikeoutLocationSet = True
            End If
            Return mudtMCOptionStrikeoutLocation
        End Get
    End Property

#End Region

#Region "MC/ES Option Label Separator"
    ' ITSMCOptionLabelSeparator class in testmaster
    Private ReadOnly Property ITSMCRowLabelSeparator As String
        Get
            If Not mblnMCRowLabelSeparatorSet Then
                ' Read from the ITSMCRowLabelSeparator class; default ".&nbsp;". Lowercasing
                ' applies to the whole separator, letters included.
                mstrMCRowLabelSeparator = GetStyleAttribute("ITSMCRowLabelSeparator", "label-separator", ".&nbsp;").ToLowerInvariant()
                mblnMCRowLabelSeparatorSet = True
            End If
            Return mstrMCRowLabelSeparator
        End Get
    End Property

    Private ReadOnly Property ITSMCOptionLabelSeparator As String
        Get
            If Not mblnMCOptionLabelSeparatorSet Then
                ' Same rule as the row separator, using the ITSMCOptionLabelSeparator class.
                mstrMCOptionLabelSeparator = GetStyleAttribute("ITSMCOptionLabelSeparator", "label-separator", ".&nbsp;").ToLowerInvariant()
                mblnMCOptionLabelSeparatorSet = True
            End If
            Return mstrMCOptionLabelSeparator
        End Get
    End Property

#End Region

#Region "Multiple Choice Splitter"

    Private ReadOnly Property MultipleChoiceSplitter As Integer
        Get
            ' Not cached, so it is re-parsed on every read. Convert.ToInt32 throws a
            ' FormatException for non-numeric text, and also for an attribute present with an
            ' empty value, because that returns "" instead of "0".
            Return Convert.ToInt32(GetStyleAttribute("ITSMultipleChoice", "splitter", "0"))
        End Get
    End Property

#End Region

#Region "MC Option Marker Deselect"

    Private ReadOnly Property ITSMCOptionMarkerDeselect As Boolean
        Get
            If Not mblnMCOptionMarkerDeselectSet Then
                ' Off unless the deselect value equals "on", ignoring case.
                mblnMCOptionMarkerDeselect = False
                ' Turned on only when the value equals "on", ignoring case.
                If GetStyleAttribute("ITSMCOptionMarker", "deselect", "").ToLowerInvariant().Equals("on", StringComparison.Ordinal) Then mblnMCOptionMarkerDeselect = True
                mblnMCOptionMarkerDeselectSet = True
            End If
            Return mblnMCOptionMarkerDeselect
        End Get
    End Property

#End Region

#Region " ES Option Label Text "
    ' ITSESOptionLabelText class in testmaster
    Private ReadOnly Property ITSESOptionLabelText As MCOptionLabelText
        Get
            Dim strLabel As String
            ' NoLabel comes out only for "none"; the missing-attribute default "letter" and
            ' unknown values both give Letter, so the initial NoLabel is always replaced.
            If Not mblnESOptionLabelSet Then
                mudtESOptionLabel = MCOptionLabelText.NoLabel
                strLabel = GetStyleAttribute("ITSESOptionLabelText", "labeling-scheme", "letter").ToLowerInvariant()
                Select Case strLabel
                    Case "letter"
                        mudtESOptionLabel = MCOptionLabelText.Letter
                    Case "number"
                        mudtESOptionLabel = MCOptionLabelText.Number
                    Case "icon"
                        mudtESOptionLabel = MCOptionLabelText.Icon
                    Case "none"
                        mudtESOptionLabel = MCOptionLabelText.NoLabel
                    Case Else
                        mudtESOptionLabel = MCOptionLabelText.Letter
                End Select
                mblnESOptionLabelSet = True
            End If
            Return mudtESOptionLabel
        End Get
    End Property

#End Region

#Region "ES Option Label Separator"
    ' ITSESOptionLabelSeparator class in testmaster
    Private ReadOnly Property ITSESOptionLabelSeparator As String
        Get
            If Not mblnESOptionLabelSeparatorSet Then
                ' Unlike the MC separators, the default here is an empty string, so no separator
                ' unless the test master sets one.
                mstrESOptionLabelSeparator = GetStyleAttribute("ITSESOptionLabelSeparator", "label-separator", "").ToLowerInvariant()
                mblnESOptionLabelSeparatorSet = True
            End If
            Return mstrESOptionLabelSeparator
        End Get
    End Property

#End Region

End Class
