' Builds the HTML wrapper around one test item and returns it as a string that holds the literal
' token %item% where the item's own markup belongs; this method never fills that token. ItemShell
' reads many per-item fields of Generate (sequence, number, type, answer-lock, mark, solution,
' diagnostic and correctness state) and the TestOptions bit flags. From them it chooses a table or
' div layout, optional splitter or work-area panes and accessibility wrappers. It also appends to
' the shared page builders mstrPageLoadScript, mstrOnJQueryReadyScript and mstrPageResponses, and
' may clear mblnOutputHiddenInput, so those fields must exist before it runs and keep this item's
' scripts and hidden inputs afterward. Nearly every id and form name it writes ends in
' mlngItemSequence, which keeps several items on one page apart.
Option Strict On
Option Explicit On
Option Compare Binary
Imports System.Text
Imports VELTADOR.Storage.VELTADORUtility


Partial Public Class Generate


#Region "Methods"


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Adds common shell stuff around the item display.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function ItemShell(ByVal ignoreITSProtocolParsing As Boolean,
                              ByVal IsComplete As Boolean,
                              ByRef intImageCount As Integer,
                              Optional allowFocus As Boolean = False,
                              Optional itemHeader As String = "",
                              Optional introText As String = "",
                              Optional isVisible As Boolean = True,
                              Optional learningContentUrl As String = "") As String
        ' Builder for the returned shell; Essay and Audio items return before it is created.
        Dim sb As StringBuilder
        Dim strParts() As String
        Dim i As Integer
        ' Set only when a work area is read below; otherwise it stays False, and the response
        ' section at the end reads it again.
        Dim booNoSplitter As Boolean
        Dim strLocation As String
        Dim sa() As String
        ' Holds the work-area HTML with its %style% token already replaced. It is written before
        ' the main pane for locations "2" and "4", and only when the panes close for "1" and "3",
        ' so it must outlive the Select that fills it.
        Dim workAreaStringBuilder As StringBuilder
        Dim correctStyle As String

        workAreaStringBuilder = Nothing
        strLocation = "1"   ' Default to top of item
        booNoSplitter = False
        ' Essay and Audio items get only the bare %item% token, whichever way the DesktopManager
        ' bit is set: no anchor, no shell div, no CM/SQ inputs, no page scripts and no response
        ' inputs. The prefix test is ordinal, so it is case-sensitive.
        If mstrItemType.StartsWith("Essay", StringComparison.Ordinal) OrElse
            mstrItemType.StartsWith("Audio", StringComparison.Ordinal) Then
            If (Me.TestOptions And CType(ItemDeliveryOptions.DesktopManager, Long)) = 0 Then
                ItemShell = "%item%"
            Else
                ItemShell = "%item%"
            End If
        Else
            ' Start with an empty string builder
            sb = New StringBuilder()

            ' Item name
            If isVisible Then
                ' Named anchor that the solution links below point at with href="#" plus the item
                ' name; it is left out for hidden items.
                sb.Append(Utility.NewLine)
                sb.Append("<a name=""")
                sb.Append(mstrItemName)
                sb.Append("""></a>")
                sb.Append(Utility.NewLine)
            End If

            ' Locking inactive test partitions on server print page
            If Not mblnPageReadOnly AndAlso mblnIsAnswerLock AndAlso mblnItemReadOnly Then
                ' Queues a radioBan call with this item's sequence for page load, but only when
                ' answer-lock is on, this item is read-only and the page as a whole is not
                ' read-only.
                mstrPageLoadScript.Append("radioBan(")
                mstrPageLoadScript.Append(mlngItemSequence)
                mstrPageLoadScript.Append(");")
                mstrPageLoadScript.Append(Utility.NewLine)
            End If

            'Placeholder
            If mblnIsAnswerLock Then
                ' Answer-lock placeholder itmph<seq>, hidden when the previous item is not visible
                ' or this item has already been visited. For example, with the previous item
                ' visible and mintItemVisits = 0, the placeholder shows while the shell below gets
                ' display:none; once mintItemVisits is 1 it is the other way round.
                sb.Append("<div id=""itmph")
                sb.Append(mlngItemSequence)
                sb.Append("""")
                sb.Append(" class=""placeholder""")
                sb.Append(" style=""width:100%;")
                If Not mblnPreviousItemVisible OrElse mintItemVisits > 0 Then
                    sb.Append("display:none;")
                End If
                sb.Append("""")
                sb.Append(">")
                sb.Append(mstrAnswerLockPlaceholder)
                sb.Append("</div>")
                sb.Append(Utility.NewLine)
            End If

            'Section for wrapping the question and response area of an item
            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long) OrElse
                (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                ' Either HTML5 accessibility flag opens a section with a visually hidden "Question
                ' N." heading, whose label comes from GetVELTADORPrompt("acc-question",
                ' "Question"). The matching </section> is written after the shell closes, under
                ' the same two-flag test, so both tests must stay identical. Here introText is
                ' written even when empty, unlike the clipped span further down.
                sb.Append("<section>")
                sb.Append(Utility.NewLine)
                sb.Append("<h2 class=""its-item-visually-hidden"" id=""itmstem")
                sb.Append(mlngItemSequence)
                sb.Append("Info"">")
                sb.Append(Me.GetVELTADORPrompt("acc-question", "Question"))
                sb.Append(" ")
                sb.Append(mlngItemNumber)
                sb.Append(".</h2>")
                sb.Append("<span class=""its-item-visually-hidden"">")
                sb.Append(introText)
                sb.Append("</span>")
                sb.Append(Utility.NewLine)
            End If

            ' Start of the actual item shell
            sb.Append("<div id=""itmshl")
            ' The shell div itmshl<seq> is built in pieces: class list, inline style, optional
            ' focus handler, itemSeq attribute and optional tab index, then the closing >.
            sb.Append(mlngItemSequence)
            sb.Append("""")
            sb.Append(" class=""shell")

            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long) OrElse
                (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                ' Added under the same two flags that opened the section above.
                sb.Append(" its-item-table")
            End If

            ' The shellMark class is added only when the caller asks for focus handling and the
            ' item is marked.
            If allowFocus AndAlso mblnItemIsMarked Then sb.Append(" shellMark")
            sb.Append("""")
            sb.Append(" style=""width:100%;")
            ' Hidden while answer-lock applies and the item has not been visited, which mirrors
            ' the placeholder above, or whenever the caller passes isVisible False.
            If (mblnIsAnswerLock AndAlso mintItemVisits = 0) OrElse Not isVisible Then
                sb.Append("display:none;")
            End If
            sb.Append("""")

            If allowFocus Then
                ' With IgnoreTabNavigationMechanisms clear the handler runs on mouse down; with it
                ' set the handler is bound to onfocus instead, so it also fires when focus arrives
                ' by keyboard.
                If (Me.TestOptions And CType(ItemDeliveryOptions.IgnoreTabNavigationMechanisms, Long)) = 0 Then
                    sb.Append(" onmousedown=""VELTADORSetItemFocus(")
                Else
                    sb.Append(" onfocus=""VELTADORSetItemFocus(")
                End If

                sb.Append(mlngItemSequence)
                sb.Append(");""")
            End If

            sb.Append(" itemSeq=""")
            sb.Append(mlngItemSequence)
            sb.Append("""")
            ' Only grouped items get a tab index, taken from GetTabIndexAttribute(False).
            If mblnGroupedItems Then sb.Append(GetTabIndexAttribute(False))
            sb.Append(">")
            sb.Append(Utility.NewLine)
            ' A positive mintSplitterLocation wins over any work area: the ElseIf below is
            ' skipped, so the work-area XML is not read and booNoSplitter stays False. Values 1
            ' and 2 cap the main pane at half the height, 3 and 4 at half the width. The pane ids
            ' here are fixed as veltadorSplitterPane1 and veltadorMainPane1 rather than built from
            ' the sequence.
            If mintSplitterLocation > 0 Then
                sb.Append("<div id=""veltadorSplitterPane1"" class=""ITSSplitterPane"">")
                sb.Append(Utility.NewLine)
                Select Case mintSplitterLocation
                    Case 1, 2
                        sb.Append("<div id=""veltadorMainPane1"" class=""ITSMainPane"" style=""max-height:50%"">")
                        sb.Append(Utility.NewLine)
                    Case 3, 4
                        sb.Append("<div id=""veltadorMainPane1"" class=""ITSMainPane"" style=""overflow:hidden;max-width:50%;"">")
                        sb.Append(Utility.NewLine)
                End Select
            ElseIf Not (mxmlWorkArea Is Nothing) Then
                ' NoSplitter is parsed as an integer and then converted, so "0" gives False and
                ' any other number gives True; a non-numeric value makes Convert.ToInt32 throw.
                ' Location defaults to "1" and is matched below as an exact string.
                booNoSplitter = Convert.ToBoolean(Convert.ToInt32(GetAttributeValue(mxmlWorkArea.DocumentElement, "NoSplitter", "0")))
                strLocation = GetAttributeValue(mxmlWorkArea.DocumentElement, "Location", "1")
                ' In the work-area path the splitter pane id carries the item sequence, and the
                ' queued splitter script looks it up by that id.
                sb.Append("<div id=""veltadorSplitterPane")
                sb.Append(mlngItemSequence)
                sb.Append(""" class=""ITSSplitterPane"">")
                sb.Append(Utility.NewLine)

                ' The work area is built now but placed later according to Location. intImageCount
                ' is passed on by reference, so GetWorkArea can change the caller's count.
                workAreaStringBuilder = New StringBuilder()
                workAreaStringBuilder.Append(GetWorkArea(intImageCount))

                ' When in simple area mode, the root frame won't scroll.
                mstrOnJQueryReadyScript.Append("if(typeof(window.frameElement) != ""undefined"" && window.frameElement != null && (typeof(veltador.previousFrameScrolling) == ""undefined"" || veltador.previousFrameScrolling == ""notset"")) {")
                ' Queued for every item that has a work area. If the page is in a frame and no
                ' value was saved yet (undefined or "notset"), the frame's scrolling setting is
                ' stored in veltador.previousFrameScrolling, or "auto" when it was empty, and the
                ' frame is then set to scrolling "no". The guard stops a later item from
                ' overwriting the saved value with "no".
                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                mstrOnJQueryReadyScript.Append("if(window.frameElement.scrolling != """")")
                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                mstrOnJQueryReadyScript.Append("    veltador.previousFrameScrolling = window.frameElement.scrolling;")
                mstrOnJQueryReadyScript.Append("else")
                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                mstrOnJQueryReadyScript.Append("    veltador.previousFrameScrolling = ""auto"";")
                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                mstrOnJQueryReadyScript.Append("window.frameElement.scrolling = ""no"";")
                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                mstrOnJQueryReadyScript.Append("}")
                mstrOnJQueryReadyScript.Append(Utility.NewLine)

                ' "1" puts the main pane first, with the work area after it, in a horizontal
                ' split. "2" puts the work area first in a horizontal split. "3" and "4" do the
                ' same with a vertical split. Only these four strings open a main pane.
                Select Case strLocation
                    Case "1"
                        If Not booNoSplitter Then
                            ' With a splitter, overflow is clipped on the work area; with
                            ' NoSplitter the token is removed and no splitter script is queued at
                            ' all.
                            workAreaStringBuilder.Replace("%style%", "overflow:hidden;")
                        Else
                            workAreaStringBuilder.Replace("%style%", "")
                        End If

                        sb.Append("<div id=""veltadorMainPane")
                        sb.Append(mlngItemSequence)
                        ' The 50% height cap lasts only until the queued script clears max-height
                        ' on this pane after the splitter is set up; with NoSplitter the cap
                        ' stays.
                        sb.Append(""" class=""ITSMainPane"" style=""max-height:50%"">")
                        sb.Append(Utility.NewLine)
                        If Not booNoSplitter Then
                            mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            ' Horizontal split sized from the top that follows window resizes,
                            ' with the top and bottom limits set to 9999.
                            mstrOnJQueryReadyScript.Append(""").splitter({splitHorizontal: true, sizeTop: true, resizeTo: window, maxTop:9999, maxBottom:9999 });$(""#veltadorMainPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").css(""max-height"", """");")
                            mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            ' With the landmark flag, a hidden h3 "Question Area" is added at
                            ' jQuery ready and the splitter pane becomes a region labelled by it.
                            ' The id question-area-hdg is the same string for every item.
                            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                                mstrOnJQueryReadyScript.Append("var QuestionAreaHdg  = $(""<h3></h3>"").addClass(""its-item-visually-hidden"").attr(""id"", ""question-area-hdg"").html(""Question Area"");")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                                mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                                mstrOnJQueryReadyScript.Append(mlngItemSequence)
                                mstrOnJQueryReadyScript.Append(""").attr({""role"": ""region"", ""aria-labelledby"": ""question-area-hdg""}).prepend(QuestionAreaHdg);")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            End If
                        End If

                    Case "2"
                        If Not booNoSplitter Then
                            ' Here the work area is the capped pane, so the queued script clears
                            ' max-height on veltadorWorkAreaPane<seq> rather than on the main
                            ' pane; this method does not write that id itself.
                            workAreaStringBuilder.Replace("%style%", "overflow:hidden;max-height:50%;")
                        Else
                            workAreaStringBuilder.Replace("%style%", "")
                        End If

                        ' Written before the main pane, so the work area comes first inside the
                        ' splitter pane.
                        sb.Append(workAreaStringBuilder)

                        sb.Append("<div id=""veltadorMainPane")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" class=""ITSMainPane"">")
                        sb.Append(Utility.NewLine)
                        If Not booNoSplitter Then
                            mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").splitter({splitHorizontal: true, sizeTop: true, resizeTo: window, maxTop:9999, maxBottom:9999 });$(""#veltadorWorkAreaPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").css(""max-height"", """");")
                            mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                                mstrOnJQueryReadyScript.Append("var QuestionAreaHdg  = $(""<h3></h3>"").addClass(""its-item-visually-hidden"").attr(""id"", ""question-area-hdg"").html(""Question Area"");")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                                mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                                mstrOnJQueryReadyScript.Append(mlngItemSequence)
                                mstrOnJQueryReadyScript.Append(""").attr({""role"": ""region"", ""aria-labelledby"": ""question-area-hdg""}).prepend(QuestionAreaHdg);")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            End If
                        End If

                    Case "3"
                        If Not booNoSplitter Then
                            workAreaStringBuilder.Replace("%style%", "overflow:hidden;")
                        Else
                            workAreaStringBuilder.Replace("%style%", "")
                        End If

                        sb.Append("<div id=""veltadorMainPane")
                        sb.Append(mlngItemSequence)
                        ' Vertical layout: the main pane clips overflow, and its 50% width cap
                        ' holds until the queued script clears max-width.
                        sb.Append(""" class=""ITSMainPane"" style=""overflow:hidden;max-width:50%;"">")
                        sb.Append(Utility.NewLine)
                        If Not booNoSplitter Then
                            mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            ' Vertical split sized from the left, with the left and right limits
                            ' set to 9999.
                            mstrOnJQueryReadyScript.Append(""").splitter({splitVertical: true, sizeLeft: true, resizeTo: window, maxLeft:9999, maxRight:9999 });$(""#veltadorMainPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").css(""max-width"", """");")
                            mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                                mstrOnJQueryReadyScript.Append("var QuestionAreaHdg  = $(""<h3></h3>"").addClass(""its-item-visually-hidden"").attr(""id"", ""question-area-hdg"").html(""Question Area"");")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                                mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                                mstrOnJQueryReadyScript.Append(mlngItemSequence)
                                mstrOnJQueryReadyScript.Append(""").attr({""role"": ""region"", ""aria-labelledby"": ""question-area-hdg""}).prepend(QuestionAreaHdg);")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            End If
                        End If

                    Case "4"
                        If Not booNoSplitter Then
                            ' Location "4" mirrors "2": the work area carries the width cap, and
                            ' the script clears it on veltadorWorkAreaPane<seq>.
                            workAreaStringBuilder.Replace("%style%", "overflow:hidden;max-width:50%;")
                        Else
                            workAreaStringBuilder.Replace("%style%", "")
                        End If

                        ' Written first, so the work area comes before the main pane in the
                        ' vertical split.
                        sb.Append(workAreaStringBuilder)

                        sb.Append("<div id=""veltadorMainPane")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" class=""ITSMainPane"">")
                        sb.Append(Utility.NewLine)

                        If Not booNoSplitter Then
                            mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").splitter({splitVertical: true, sizeLeft: true, resizeTo: window, maxLeft:9999, maxRight:9999 });$(""#veltadorWorkAreaPane")
                            mstrOnJQueryReadyScript.Append(mlngItemSequence)
                            mstrOnJQueryReadyScript.Append(""").css(""max-width"", """");")
                            mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                                mstrOnJQueryReadyScript.Append("var QuestionAreaHdg  = $(""<h3></h3>"").addClass(""its-item-visually-hidden"").attr(""id"", ""question-area-hdg"").html(""Question Area"");")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                                mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane")
                                mstrOnJQueryReadyScript.Append(mlngItemSequence)
                                mstrOnJQueryReadyScript.Append(""").attr({""role"": ""region"", ""aria-labelledby"": ""question-area-hdg""}).prepend(QuestionAreaHdg);")
                                mstrOnJQueryReadyScript.Append(Utility.NewLine)
                            End If
                        End If

                End Select
            End If

            ' Output the intro text
            'NOTE: This text must be displayed on the page to insure that 
            'Read and Display statements will work correctly.
            If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 AndAlso
               Not String.IsNullOrEmpty(introText) Then
                ' The clip style keeps the intro text in the page but out of sight, as the note
                ' above requires. It is skipped under OutsourcedItemAccessibility or when
                ' introText is empty.
                sb.Append("<span style=""position: absolute !important; clip: rect(1px 1px 1px 1px); clip: rect(1px, 1px, 1px, 1px);"">")
                sb.Append(introText)
                sb.Append("</span>")
                sb.Append(Utility.NewLine)
            End If

            ' Output the screen reader prompt
            If Not String.IsNullOrEmpty(itemHeader) AndAlso mlngItemNumber > 0 Then
                ' %seq% is replaced with the display number. For example, a header "Item %seq%"
                ' with mlngItemNumber 7 becomes "Item 7". Nothing is written when the number is 0
                ' or below.
                sb.Append(itemHeader.Replace("%seq%", mlngItemNumber.ToString()))
            End If

            ' Output a hidden input for the comment status
            sb.Append("<input type=""hidden"" name=""CM")
            sb.Append(mlngItemSequence)
            sb.Append(""" value=""")
            ' CM<seq> posts the comment-marked state as "1" or "0", and the SQ<seq> input after it
            ' is always written with an empty value.
            If mblnItemIsMarkedForComment Then
                sb.Append("1"" />")
            Else
                sb.Append("0"" />")
            End If
            sb.Append(Utility.NewLine)

            ' Output a hidden input for the comment
            sb.Append("<input type=""hidden"" name=""SQ")
            sb.Append(mlngItemSequence)
            sb.Append(""" value="""" />")
            sb.Append(Utility.NewLine)

            ' A splitter location, or a shell with mark, solution and diagnostic all disallowed,
            ' gives only the answer-lock header, the %item% token and the footer. There is no
            ' table, correctness icon, solution link, mark box or diagnostic list.
            If mintSplitterLocation > 0 OrElse
                (Not mblnAllowMark AndAlso Not mblnAllowSolution AndAlso Not mblnAllowDiagnostic) Then
                ' If splitter used or a stripped down item shell then no
                ' indicator, solution, mark or diagnostic parts, only the item
                If mblnIsAnswerLock AndAlso Not String.IsNullOrEmpty(mstrAnswerLockHeader) Then
                    sb.Append(mstrAnswerLockHeader)
                    sb.Append(Utility.NewLine)
                End If
                sb.Append("%item%")
                sb.Append(Utility.NewLine)
                If mblnIsAnswerLock AndAlso Not String.IsNullOrEmpty(mstrAnswerLockFooter) Then
                    sb.Append(mstrAnswerLockFooter)
                    sb.Append(Utility.NewLine)
                End If
            Else
                ' The classic layout is a table with a narrow s-sol column and an s-ques column.
                ' OutsourcedItemAccessibility uses its-item-tr/its-item-td divs instead. The same
                ' flag is tested again at every later open and close point, so each branch here
                ' must pair with its matching close further down.
                If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                    ' Start the item table
                    sb.Append("<table width=""100%"" ")
                    sb.Append("border=""0"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<tr>")
                    sb.Append(Utility.NewLine)
                    sb.Append("<td class=""s-sol"" align=""center"" valign=""top"" width=""5%"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<div class=""s-isol"" style=""width:10px;height:18px"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<span id=""check")
                    sb.Append(mlngItemSequence)
                    ' check<seq> shows only when mblnCorrectness, mblnCorrectDisplay and
                    ' mblnItemIsCorrect are all True. error<seq> needs the first two and an
                    ' incorrect item. For example, mblnCorrectness True with mblnCorrectDisplay
                    ' False hides both, whatever the item's result. Both spans are always written.
                    If mblnCorrectness AndAlso mblnCorrectDisplay AndAlso mblnItemIsCorrect Then
                        sb.Append(""" style=""display:block;"">")
                    Else
                        sb.Append(""" style=""display:none;"">")
                    End If
                    sb.Append(mstrCorrectIcon)
                    sb.Append("</span>")
                    sb.Append(Utility.NewLine)
                    sb.Append("<span id=""error")
                    sb.Append(mlngItemSequence)
                    If mblnCorrectness AndAlso mblnCorrectDisplay AndAlso Not mblnItemIsCorrect Then
                        sb.Append(""" style=""display:block"">")
                    Else
                        sb.Append(""" style=""display:none"">")
                    End If
                    sb.Append(mstrIncorrectIcon)
                    sb.Append("</span></div>")
                    sb.Append(Utility.NewLine)
                Else
                    ' Start the item rows
                    sb.Append("<div class=""its-item-tr"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<div class=""its-item-td s-sol"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<div class=""s-isol"">")
                    sb.Append(Utility.NewLine)
                    sb.Append("<span id=""check")
                    sb.Append(mlngItemSequence)
                    ' Same visibility rule as the table layout, but hiding uses the hidden class
                    ' instead of an inline display style.
                    If mblnCorrectness AndAlso mblnCorrectDisplay AndAlso mblnItemIsCorrect Then
                        sb.Append(""">")
                    Else
                        sb.Append(""" class=""hidden"">")
                    End If
                    sb.Append(mstrCorrectIcon)
                    sb.Append("</span>")
                    sb.Append(Utility.NewLine)
                    sb.Append("<span id=""error")
                    sb.Append(mlngItemSequence)
                    If mblnCorrectness AndAlso mblnCorrectDisplay AndAlso Not mblnItemIsCorrect Then
                        sb.Append(""">")
                    Else
                        sb.Append(""" class=""hidden"">")
                    End If
                    sb.Append(mstrIncorrectIcon)
                    sb.Append("</span>")
                    sb.Append(Utility.NewLine)
                    sb.Append("</div>")
                    sb.Append(Utility.NewLine)
                End If
                ' Solution starts here.
                If mblnAllowSolution Then
                    ' A solution link is written only if the icon or the text is non-empty.
                    If Not String.IsNullOrEmpty(mstrSolutionIcon) OrElse
                        Not String.IsNullOrEmpty(mstrSolutionText) Then

                        ' The outsourced layout is tested before DesktopManager, so it wins when
                        ' both bits are set. The DesktopManager variant calls
                        ' displayCurrentSolution through a javascript: href. The other two link to
                        ' the item's own anchor and call it from a span's onclick.
                        If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) <> 0 Then
                            sb.Append("<p><a href=""")
                            sb.Append("#")
                            sb.Append(mstrItemName)
                            sb.Append(""" title=""")
                            sb.Append(mstrSolutionToolTip)
                            sb.Append(""">")
                            sb.Append("<span onclick=""displayCurrentSolution(")
                            sb.Append(mlngItemSequence)
                            sb.Append(")"">")
                            sb.Append(mstrSolutionIcon)
                            sb.Append("</span></a>")
                            sb.Append(mstrSolutionText)
                            sb.Append("</p>")
                            sb.Append(Utility.NewLine)
                        ElseIf (Me.TestOptions And CType(ItemDeliveryOptions.DesktopManager, Long)) = CType(ItemDeliveryOptions.DesktopManager, Long) Then
                            sb.Append("<p><a href=""javascript:displayCurrentSolution(")
                            sb.Append(mlngItemSequence)
                            sb.Append(")""")
                            sb.Append(" title=""")
                            sb.Append(mstrSolutionToolTip)
                            sb.Append(""">")
                            sb.Append(mstrSolutionIcon)
                            sb.Append("</a>")
                            sb.Append(mstrSolutionText)
                            sb.Append("</p>")
                            sb.Append(Utility.NewLine)
                        Else
                            sb.Append("<div class=""s-button"">")
                            sb.Append(Utility.NewLine)
                            sb.Append("<p class="""">")
                            sb.Append("<a href=""")
                            sb.Append("#")
                            sb.Append(mstrItemName)
                            sb.Append(""" title=""")
                            sb.Append(mstrSolutionToolTip)
                            sb.Append(""">")
                            sb.Append("<span onclick=""displayCurrentSolution(")
                            sb.Append(mlngItemSequence)
                            sb.Append(");"">")
                            sb.Append(mstrSolutionIcon)
                            sb.Append("</span></a>")
                            sb.Append(Utility.NewLine)
                            sb.Append("<span style=""font-size: 9pt;"">")
                            sb.Append(mstrSolutionText)
                            sb.Append("</span>")
                            sb.Append(Utility.NewLine)
                            sb.Append("</p>")
                            sb.Append(Utility.NewLine)
                            sb.Append("</div>")
                            sb.Append(Utility.NewLine)
                        End If
                    End If
                End If
                ' Mark starts here.
                If mblnAllowMark Then
                    ' Checkbox C<seq> posts "true" when checked. On an editable page a click calls
                    ' veltador.VELTADORSetMarkedStatus with the item name. On a read-only page all
                    ' mouse events return false, so the box cannot change but still shows its
                    ' checked state.
                    If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                        sb.Append("<span class='s-mark'>")
                        sb.Append("<input type=""checkbox"" name=""C")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" value=""true"" title=""")
                        sb.Append(mstrMarkTooltip)
                        If Not mblnPageReadOnly Then
                            sb.Append(""" onclick=""veltador.VELTADORSetMarkedStatus('")
                            sb.Append(mstrItemName)
                            sb.Append("', this.checked);""")
                        Else
                            sb.Append(""" onmousedown=""return false;"" onmouseup=""return false;"" onclick=""return false;""")
                        End If
                        If mblnItemIsMarked Then
                            sb.Append(" checked><br>")
                        Else
                            sb.Append("><br>")
                        End If
                        sb.Append(Utility.NewLine)
                        sb.Append(mstrMarkText)
                        sb.Append("</span>")
                    Else
                        ' The div layout wraps the checkbox and its text in a label and then
                        ' writes three empty divs.
                        sb.Append("<div class='s-mark'>")
                        sb.Append("<label><input type=""checkbox"" name=""C")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" value=""true"" title=""")
                        sb.Append(mstrMarkTooltip)
                        If Not mblnPageReadOnly Then
                            sb.Append(""" onclick=""veltador.VELTADORSetMarkedStatus('")
                            sb.Append(mstrItemName)
                            sb.Append("', this.checked);""")
                        Else
                            sb.Append(""" onmousedown=""return false;"" onmouseup=""return false;"" onclick=""return false;""")
                        End If

                        If mblnItemIsMarked Then
                            sb.Append(" checked>")
                        Else
                            sb.Append(">")
                        End If
                        sb.Append(mstrMarkText)
                        sb.Append("</label></div>")
                        sb.Append(Utility.NewLine)

                        sb.Append("<div class=""""></div>")
                        sb.Append(Utility.NewLine)
                        sb.Append("<div class=""""></div>")
                        sb.Append(Utility.NewLine)
                        sb.Append("<div class=""""></div>")
                        sb.Append(Utility.NewLine)
                    End If
                End If

                ' Closes the solution column and opens the question column. In the div layout
                ' only, item types starting with "External" in any case get height:100% on the
                ' question cell.
                If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                    sb.Append("</td>")
                    sb.Append(Utility.NewLine)
                    sb.Append("<td class=""s-ques"" valign=""top"">")
                    sb.Append(Utility.NewLine)
                Else
                    sb.Append("</div>")
                    sb.Append(Utility.NewLine)
                    correctStyle = ""
                    If mstrItemType.StartsWith("External", StringComparison.OrdinalIgnoreCase) Then
                        correctStyle = " style=""height:100%;"""
                    End If
                    sb.Append($"<div class=""its-item-td s-ques""{correctStyle}>")
                    sb.Append(Utility.NewLine)
                End If


                ' Item area starts here.
                If mblnIsAnswerLock AndAlso Not String.IsNullOrEmpty(mstrAnswerLockHeader) Then
                    sb.Append(mstrAnswerLockHeader)
                    sb.Append(Utility.NewLine)
                End If
                sb.Append("%item%")
                sb.Append(Utility.NewLine)
                If mblnIsAnswerLock AndAlso Not String.IsNullOrEmpty(mstrAnswerLockFooter) Then
                    sb.Append(mstrAnswerLockFooter)
                    sb.Append(Utility.NewLine)
                End If
                ' Closes the question cell and its row, as a td and tr in the table or as two
                ' divs.
                If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                    sb.Append("</td>")
                    sb.Append(Utility.NewLine)
                    sb.Append("</tr>")
                    sb.Append(Utility.NewLine)
                Else
                    sb.Append("</div>")
                    sb.Append(Utility.NewLine)
                    sb.Append("</div>")
                    sb.Append(Utility.NewLine)
                End If

                ' Diagnostic starts here.
                If mblnAllowDiagnostic AndAlso Not String.IsNullOrEmpty(mstrDiagnosticText) Then
                    ' The text is split on ';'. The first piece is the label before the list, and
                    ' each later piece "code|text" becomes an option. For
                    ' "Reason?;1|Guessed;2|Knew it" with mlngItemDiagnosticCode 2, the list has
                    ' options 1 and 2 with 2 selected. Pieces without exactly one '|', such as an
                    ' empty piece after a trailing ';', are skipped. A non-numeric code makes
                    ' Convert.ToInt32 throw.
                    sa = mstrDiagnosticText.Split(";".ToCharArray())
                    If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                        ' The diagnostic row goes inside the same table after the item row, with a
                        ' blank first cell under the solution column.
                        sb.Append("<tr>")
                        sb.Append(Utility.NewLine)
                        sb.Append("<td>&nbsp;</td>")
                        sb.Append(Utility.NewLine)
                        sb.Append("<td class=""s-diag""><span id=""solutionAnswer")
                        sb.Append(mlngItemSequence)
                        ' Whether the list shows at first follows mblnDiagnosticDisplay.
                        If mblnDiagnosticDisplay Then
                            sb.Append(""" style=""position:relative;display:block;"">")
                        Else
                            sb.Append(""" style=""position:relative;display:none;"">")
                        End If
                        sb.Append(sa(0))
                        sb.Append(" <select name=""D")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" size=""1"">")
                        sb.Append(Utility.NewLine)
                        For i = 1 To sa.GetUpperBound(0)
                            strParts = sa(i).Split("|".ToCharArray())
                            If strParts.GetUpperBound(0) = 1 Then
                                sb.Append("<option value=""")
                                sb.Append(RemoveAllNonPrintChar(strParts(0)))
                                ' The value attribute uses the code with non-printing characters
                                ' removed, while the comparison converts the raw piece.
                                If Convert.ToInt32(strParts(0)) = mlngItemDiagnosticCode Then
                                    sb.Append(""" selected>")
                                Else
                                    sb.Append(""">")
                                End If

                                sb.Append(strParts(1))
                                sb.Append("</option>")
                                sb.Append(Utility.NewLine)
                            End If
                        Next i

                        sb.Append("</select></span></td>")
                        sb.Append(Utility.NewLine)
                        sb.Append("</tr>")
                    Else
                        sb.Append("<div class=""its-item-tr"">")
                        sb.Append(Utility.NewLine)
                        sb.Append("<div class=""its-item-td"">&nbsp;</div>")
                        sb.Append(Utility.NewLine)
                        sb.Append("<div class=""its-item-td s-diag""><span id=""solutionAnswer")
                        sb.Append(mlngItemSequence)
                        ' The div layout hides by class, as it does for the correctness icons.
                        If Not mblnDiagnosticDisplay Then
                            sb.Append(""" class=""hidden"">")
                        Else
                            sb.Append(""">")
                        End If
                        sb.Append(sa(0))
                        sb.Append(" <select name=""D")
                        sb.Append(mlngItemSequence)
                        sb.Append(""" size=""1"">")
                        sb.Append(Utility.NewLine)
                        For i = 1 To sa.GetUpperBound(0)
                            strParts = sa(i).Split("|".ToCharArray())
                            If strParts.GetUpperBound(0) = 1 Then
                                sb.Append("<option value=""")
                                sb.Append(RemoveAllNonPrintChar(strParts(0)))
                                If Convert.ToInt32(strParts(0)) = mlngItemDiagnosticCode Then
                                    sb.Append(""" selected>")
                                Else
                                    sb.Append(""">")
                                End If

                                sb.Append(strParts(1))
                                sb.Append("</option>")
                                sb.Append(Utility.NewLine)
                            End If
                        Next i

                        sb.Append("</select></span></div>")
                        sb.Append(Utility.NewLine)
                        sb.Append("</div>")
                    End If
                End If

                ' Only the table layout needs a closing tag here; every div opened in the other
                ' layout has already been closed.
                If (Me.TestOptions And CType(ItemDeliveryOptions.OutsourcedItemAccessibility, Long)) = 0 Then
                    sb.Append("</table>")
                    sb.Append(Utility.NewLine)
                End If
            End If

            ' Learning content follows the item body. When a splitter or work area is used it is
            ' still inside the main pane, which closes just below.
            sb.Append(Me.DisplayLearningContent(learningContentUrl))

            ' Close out splitter if exists.
            If mintSplitterLocation > 0 Then
                ' Close the main pane div.
                sb.Append("</div>")
                sb.Append(Utility.NewLine)
                sb.Append("</div>")
                sb.Append(Utility.NewLine)
            ElseIf Not (mxmlWorkArea Is Nothing) Then
                ' Close the main pane div.
                sb.Append("</div>")
                sb.Append(Utility.NewLine)
                ' For "1" and "3" the work area is written after the main pane closes, inside the
                ' splitter pane; for "2" and "4" it was written earlier.
                If strLocation = "1" OrElse strLocation = "3" Then
                    sb.Append(workAreaStringBuilder)
                End If

                ' Close the main splitter pane div.
                sb.Append("</div>")
                sb.Append(Utility.NewLine)
            End If

            ' Close the item shell.
            sb.Append("</div>")
            sb.Append(Utility.NewLine)

            ' Closes the section under the same test that opened it.
            If (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityRole, Long) OrElse
                (Me.TestOptions And CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long)) = CType(ItemDeliveryOptions.HTML5AccessibilityLandmarkDescriptions, Long) Then
                sb.Append("</section>")
                sb.Append(Utility.NewLine)
            End If


            ' Response inputs go into mstrPageResponses, not into the returned shell. The type
            ' match here is exact and case-sensitive.
            Select Case mstrItemType
                Case "LiveApplication"
                    ' Note: the HTML escaping added in this function will also add &lt; and &gt; entities for < and >, but
                    ' that is OK because those HTML entities will be safe to put inside an HTML attribute (and will also
                    ' show the same when the response is read for something like an erase response).
                    mstrPageResponses.Append(String.Format("<input id=""R{0}"" name=""R{1}"" type=""hidden"" value=""{2}"">{3}",
                                                           mlngItemSequence, mlngItemSequence, System.Web.HttpUtility.HtmlAttributeEncode(mstrItemAnswer), Utility.NewLine))
                    ' CMP<seq> carries IsComplete as "1" or "0".
                    mstrPageResponses.Append(String.Format("<input id=""CMP{0}"" name=""CMP{1}"" type=""hidden"" value=""{2}"">{3}",
                                                           mlngItemSequence, mlngItemSequence, IIf(IsComplete, "1", "0"), Utility.NewLine))

                Case "External"
                    ' Add the item complete indicator, the response value input, and the item data input.
                    ' Note: the HTML escaping added in this function will also add &lt; and &gt; entities for < and >, but
                    ' that is OK because those HTML entities will be safe to put inside an HTML attribute (and will also
                    ' show the same when the response is read for something like an erase response).
                    mstrPageResponses.Append(String.Format("<input id=""R{0}"" name=""R{1}"" type=""hidden""  value=""{2}"">{3}",
                                                           mlngItemSequence, mlngItemSequence, System.Web.HttpUtility.HtmlAttributeEncode(mstrItemAnswer), Utility.NewLine))
                    mstrPageResponses.Append(String.Format("<input id=""CMP{0}"" name=""CMP{1}"" type=""hidden"" value=""{2}"">{3}",
                                                           mlngItemSequence, mlngItemSequence, IIf(IsComplete, "1", "0"), Utility.NewLine))
                    ' IDATA<seq> is always written with an empty value.
                    mstrPageResponses.Append(String.Format("<input id=""IDATA{0}"" name = ""IDATA{1}"" type=""hidden"" value="""">{2}",
                                                           mlngItemSequence, mlngItemSequence, Utility.NewLine))

                Case "Lab"
                    ' Add the item complete indicator
                    mstrPageResponses.Append(String.Format("<input id=""CMP{0}"" name=""CMP{1}"" type=""hidden"" value=""{2}"">{3}",
                                                           mlngItemSequence, mlngItemSequence, IIf(IsComplete, "1", "0"), Utility.NewLine))

                ' RemoteItem gets R and S inputs but no CMP; Programming gets S and CMP but no R.
                ' S<seq> always starts at "0".
                Case "RemoteItem", "HotArea", "DragDrop", "BuildList", "ActiveScreen", "Programming", "ActiveArea"
                    ' Add the item response value input and the item status input
                    If Not mstrItemType.Equals("Programming", StringComparison.Ordinal) Then
                        mstrPageResponses.Append(String.Format("<input id=""R{0}"" name=""R{1}"" type=""hidden""  value=""{2}"">{3}",
                                                               mlngItemSequence, mlngItemSequence, System.Web.HttpUtility.HtmlAttributeEncode(mstrItemAnswer), Utility.NewLine))
                    End If
                    mstrPageResponses.Append(String.Format("<input id=""S{0}"" name=""S{1}"" type=""hidden""  value=""0"">{2}",
                                                           mlngItemSequence, mlngItemSequence, Utility.NewLine))

                    Select Case mstrItemType
                        Case "HotArea", "DragDrop", "BuildList", "ActiveScreen", "Programming", "ActiveArea"
                            mstrPageResponses.Append(String.Format("<input id=""CMP{0}"" name=""CMP{1}"" type=""hidden"" value=""{2}"">{3}",
                                                                   mlngItemSequence, mlngItemSequence, IIf(IsComplete, "1", "0"), Utility.NewLine))

                            ' booNoSplitter is True only when a work area's NoSplitter attribute
                            ' set it, so without a work area the body overflow is always hidden
                            ' for these types.
                            If Not booNoSplitter Then
                                mstrPageLoadScript.Append("$(document.body).css(""overflow"", ""hidden"");")
                                mstrPageLoadScript.Append(Utility.NewLine)
                            End If

                            If mstrItemType.Equals("BuildList", StringComparison.Ordinal) Then
                                mstrPageLoadScript.Append("VELTADORUpdateListNumbers();")
                                mstrPageLoadScript.Append(Utility.NewLine)
                            End If

                    End Select

                    ' Cleared only for these item types; every other path leaves it as it was.
                    mblnOutputHiddenInput = False
                Case Else
                    ' In this branch booNoSplitter is always False, because a positive
                    ' mintSplitterLocation skipped the work-area read, so body overflow is hidden
                    ' whenever a splitter location is set.
                    If mintSplitterLocation > 0 Then
                        If Not booNoSplitter Then
                            mstrPageLoadScript.Append("$(document.body).css(""overflow"", ""hidden"");")
                            mstrPageLoadScript.Append(Utility.NewLine)
                        End If
                    End If
            End Select
            ' The returned markup still holds the %item% token.
            ItemShell = sb.ToString()


        End If

    End Function


#End Region

End Class
