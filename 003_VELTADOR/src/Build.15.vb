Option Explicit On
Option Strict On
Option Infer On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web
Imports VELTADOR.Storage
Imports ITS.DataCache
Imports System.Collections
Imports System.Xml
Imports BRIDATOR.Data.AccessClient
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports BRIDATOR.Data.AccessClient.Extensions
Imports BRIDATOR.Data.Extensions
Imports BRIDATOR.Data.AccessClient.Models
Imports System.Collections.ObjectModel

Partial Public Class Build
#Region "Build Generation"
#Region "BuildGenerate Events Handlers"

    ''' <summary>
    ''' Responds to BuildGenerate.BuildWorkArea events
    ''' </summary>
    ''' <param name="itemType"></param>
    ''' <param name="itemSequence"></param>
    ''' <param name="itemAnswer"></param>
    ''' <param name="itemAnswers"></param>
    ''' <param name="workAreaXml"></param>
    ''' <param name="sourceAreaXml"></param>
    ''' <param name="groupsXml"></param>
    ''' <param name="scriptVariables"></param>
    ''' <param name="jQueryOnReadyScript"></param>
    ''' <param name="itemTestOptions"></param>
    ''' <param name="workArea"></param>
    ''' <param name="imageCount"></param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_BuildWorkArea(itemType As String, itemSequence As Integer, itemAnswer As String, itemAnswers() As String, workAreaXml As XmlDocument, sourceAreaXml As XmlDocument, groupsXml As XmlDocument, scriptVariables As StringBuilder, jQueryOnReadyScript As StringBuilder, itemTestOptions As Long, ByRef workArea As String, ByRef imageCount As Integer) Handles BuildGenerate.BuildWorkArea

        If (workAreaXml Is Nothing) Then
            Exit Sub
        End If

        ' stbWorkArea collects the whole fragment and is copied into workArea only at the very
        ' end. Several later steps call Replace on it, so each placeholder (%max%,
        ' %workareaheader%, %initialValue%, %hiddenOptionSelected%) has to be in the builder
        ' before the Replace that resolves it runs.
        Dim stbWorkArea As StringBuilder = New StringBuilder()
        ' blnMediaIsSecure, strStorageAppName and strParameters are shared scratch values for
        ' every media URL built in this call: source images, the work area image, and the
        ' alternate highlight and select images. Each storage URL block passes them to SplitURID
        ' and GetMediaAttribute and then reads them.
        Dim blnMediaIsSecure As Boolean = False
        Dim strStorageAppName As String = String.Empty
        Dim strParameters As String = String.Empty
        Dim strImageName As String = VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "VELTADORImageName")
        Dim blnIMGProtocol As Boolean = False

        '**********************************************************
        'Get Workarea Settings
        '**********************************************************

        Dim strAnswerAreaHeading As String = ScrambleText(VELTADORUtility.GetElementValue(workAreaXml.DocumentElement, "VELTADORAnswerAreaHeading"))
        ' The geometry below is read from DocumentElement attributes with "0" as the fallback
        ' argument. Convert.ToInt32 raises a FormatException for text that is not an integer, so
        ' malformed layout data stops the build.
        Dim strImageAltText As String = ScrambleText(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "VELTADORImageAltText"))
        Dim intImageTop As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "ImageTop", "0"))
        Dim intImageLeft As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "ImageLeft", "0"))
        Dim intImageHeight As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "VELTADORImageHeight", "0"))
        Dim intImageWidth As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "VELTADORImageWidth", "0"))
        ' NoSplitter is stored as a number. It is converted to an integer and then to Boolean, so
        ' any non-zero value turns the flag on. When it is on, the scrolling work area is written
        ' without its inline sizing and overflow style.
        Dim blnNoSplitter As Boolean = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "NoSplitter", "0")))
        '----------------------------------------
        'Calculate initial workAreaContainerSize
        '----------------------------------------
        Dim intMaxWidth As Integer = intImageLeft + intImageWidth
        ' The container starts as large as the background image's right and bottom edges. For
        ' example, ImageLeft 10 with width 400 and ImageTop 5 with height 300 give 410 by 305
        ' before any target or label is measured. The later loops only grow these values.
        Dim intMaxHeight As Integer = intImageTop + intImageHeight
        ' Becomes True only for an ActiveScreen whose Targets include a DropTarget. This flag
        ' decides whether an ActiveScreen gets the drag source pane, the splitter wrapper and its
        ' closing tag, and the drag-and-drop style on the work area pane.
        Dim blnActiveScreenHasDropTargets As Boolean = False

        ' The read-only state of the page disables the CheckBox, OptionBox, ListBox and UpDown
        ' controls and passes readOnly to the select widget.
        Dim blnIsReadOnly As Boolean = BuildGenerate.PageReadOnly
        ' Right-to-left is taken from the culture that matches the navigator's three-letter
        ' language name. It only matters for a side-by-side source area, where it changes which
        ' pane carries the temporary max-width.
        Dim blnIsRightToLeft As Boolean = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(mobjNavigator.Language).TextInfo.IsRightToLeft

        ' blnAddedProgKeyWordText keeps the customSelect start-up line to one per call, however
        ' many ComboBox controls exist. intProgKeywordTabIndex numbers the focusable labels so
        ' each one gets a distinct veltadorLabel id.
        Dim blnAddedProgKeyWordText As Boolean = False
        Dim intProgKeywordTabIndex As Integer = 0


        ' arrControls gathers every Target and every Label element into one list. They can then be
        ' sorted together and rendered in a single pass, with labels and targets interleaved in
        ' one focus sequence.
        Dim arrControls As ArrayList = New ArrayList()

        ' Holds the CSS max-width fragment that replaces the %max% marker on the work area pane.
        ' It stays empty except in a right-to-left, side-by-side source area.
        Dim sourceAreaWidth As String

        ' when building generating an ActiveScreen work area containing a DragDrop source area, need to get a list of the
        ' droptargets from the workarea xml
        If itemType.Equals("ActiveScreen", StringComparison.Ordinal) Then
            ' The ready script sets veltadorASInitializing to true first. The matching false is
            ' appended as the last step of this method, so every ActiveScreen control script added
            ' in between runs while the flag is true.
            jQueryOnReadyScript.Append("veltadorASInitializing = true;")
            jQueryOnReadyScript.Append(Utility.NewLine)
            ' TextBox targets of an ActiveScreen are rewritten to DropTarget inside the caller's
            ' workAreaXml document. Because the drop-target test runs after this loop, any
            ' ActiveScreen with a TextBox target is treated as having drop targets, and later
            ' readers of the document see the changed ControlType.
            For Each elmTarget As XmlElement In workAreaXml.DocumentElement.SelectNodes("Targets/Target[@ControlType=""TextBox""]")
                VELTADORUtility.SetAttributeValue(elmTarget, "ControlType", "DropTarget")
            Next
        End If

        ' Computed once and reused for the source pane, the group filter, the work pane attributes
        ' and the closing tag. This way the splitter wrapper is closed under the same condition
        ' that opened it.
        blnActiveScreenHasDropTargets = (itemType.Equals("ActiveScreen", StringComparison.Ordinal) AndAlso Not workAreaXml.DocumentElement.SelectSingleNode("Targets/Target[@ControlType=""DropTarget""]") Is Nothing)

        '----------------------------------------
        'Render source area
        '----------------------------------------

        sourceAreaWidth = ""

        ' These four types render no source area. The empty Case keeps them out of the source pane
        ' logic, so only DragDrop and ActiveScreen can open the splitter wrapper.
        Select Case itemType
            Case "ActiveArea", "BuildList", "HotArea", "Programming"
            Case "DragDrop", "ActiveScreen"
                ' The pane is built only when source data exists and is needed: always for
                ' DragDrop, and for ActiveScreen only when drop targets exist. A needed but absent
                ' source document falls through to the ElseIf at the end of this block, which
                ' throws.
                If Not sourceAreaXml Is Nothing AndAlso (itemType.Equals("DragDrop", StringComparison.Ordinal) OrElse blnActiveScreenHasDropTargets) Then

                    ' Location "1" places the source area beside the work area and "2" stacks
                    ' them; any other value throws below. The width string falls back to "50" and
                    ' is read as a percentage in both layouts, as a width in the first and as a
                    ' height in the second.
                    Dim strSourceAreaLocation As String = VELTADORUtility.GetAttributeValue(sourceAreaXml.DocumentElement, "Location", "1")
                    Dim strSourceAreaWidth As String = VELTADORUtility.GetAttributeValue(sourceAreaXml.DocumentElement, "WidthPercentage", "50")

                    ' The two drag-and-drop prompts become page-level script variables. Each
                    ' prompt is passed through Utility.EncodeURIComponent on the server and
                    ' wrapped in decodeURIComponent in the browser, so the text travels inside the
                    ' double-quoted JavaScript string in encoded form.
                    scriptVariables.Append("veltadorDDTargetPrompt = decodeURIComponent(""")
                    scriptVariables.Append(Utility.EncodeURIComponent(Me.GetVELTADORPrompt("dd-targetprompt", "Drop list to fill in the target with the appropriate content.")))
                    scriptVariables.Append(""");")
                    scriptVariables.Append(Utility.NewLine)

                    scriptVariables.Append("veltadorDDTargetSelected = decodeURIComponent(""")
                    ' The %answer% marker stays inside this prompt as written; no code in this
                    ' method substitutes it.
                    scriptVariables.Append(Utility.EncodeURIComponent(Me.GetVELTADORPrompt("dd-targetselected", "%answer% is selected.")))
                    scriptVariables.Append(""");")
                    scriptVariables.Append(Utility.NewLine)

                    ' This outer div wraps both the source pane and the work area pane so the
                    ' splitter can divide them. It stays open until the closing tag appended after
                    ' the work area, under the same condition that opened it.
                    stbWorkArea.Append("<div id=""veltadorWorkSourceSplitterPane")
                    stbWorkArea.Append(itemSequence)
                    stbWorkArea.Append(""" ")

                    ' The %style% marker is left in the markup; no Replace in this method touches
                    ' it. The application role is added only when the item's own itemTestOptions
                    ' lack the ReadSpeaker bit.
                    stbWorkArea.Append(" class=""ITSWorkSourceSplitterPane"" style=""%style%""")
                    If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                        stbWorkArea.Append(" role=""application""")
                    End If

                    stbWorkArea.Append(">")
                    stbWorkArea.Append(Utility.NewLine)

                    ' Names the pane whose temporary size cap is cleared by script once the
                    ' splitter has been built. Only the right-to-left side-by-side case switches
                    ' it to the work area pane; the itemSequence number is appended when the
                    ' script is written.
                    Dim workAreaPaneSelector As String = "#veltadorSourceAreaPane"

                    Select Case strSourceAreaLocation
                        Case "1"
                            ' The pane is labelled by the hidden instruction element written after
                            ' this Select. The ReadSpeaker checks in this block and in the group
                            ' loop read the class-level TestOptions, while the role test above
                            ' reads the itemTestOptions parameter, so the two settings are
                            ' evaluated separately.
                            stbWorkArea.Append("<div id=""veltadorSourceAreaPane")
                            stbWorkArea.Append(itemSequence)
                            stbWorkArea.Append(""" aria-labelledby=""veltadorSourceAreaPaneLabel")
                            stbWorkArea.Append(itemSequence)
                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                stbWorkArea.Append(""" class=""ITSSourceAreaPane"" role=""region"" style=""overflow:hidden;")
                            Else
                                ' Outside ReadSpeaker mode the source pane gets tabindex 0, so it
                                ' can receive keyboard focus as one stop.
                                stbWorkArea.Append(""" tabindex=""0"" class=""ITSSourceAreaPane"" role=""region"" style=""overflow:hidden;")
                            End If

                            ' -1 marks that no width was given. It changes only when the width
                            ' string is non-empty, and Convert.ToDecimal with the invariant
                            ' culture throws on a value that is not a number, so "30.5" is read
                            ' the same on any server culture.
                            Dim activeScreenSourceAreaWidth As Decimal = -1

                            If (String.IsNullOrEmpty(strSourceAreaWidth) = False) Then
                                stbWorkArea.Append("width:")
                                stbWorkArea.Append(strSourceAreaWidth)
                                stbWorkArea.Append("%;")
                                activeScreenSourceAreaWidth = Convert.ToDecimal(strSourceAreaWidth, System.Globalization.CultureInfo.InvariantCulture)
                            End If

                            ' In a right-to-left layout the source pane is written without a
                            ' max-width. The cap goes to the work area pane through
                            ' sourceAreaWidth instead, leaving five points of slack:
                            ' WidthPercentage 30 gives max-width:65%, and an empty width gives
                            ' 50%.
                            If (blnIsRightToLeft) Then ' this is an RTL language
                                workAreaPaneSelector = "#veltadorWorkAreaPane" ' the workarea container is the second element in the splitter

                                If activeScreenSourceAreaWidth >= 0 Then
                                    Dim maxWidth As Decimal = 100 - activeScreenSourceAreaWidth
                                    maxWidth = maxWidth - 5
                                    sourceAreaWidth = "max-width:" + maxWidth.ToString() + "%;"
                                Else
                                    sourceAreaWidth = "max-width:50%;"
                                End If

                            Else
                                ' In left-to-right layouts the source pane itself is capped at
                                ' half the width. sourceAreaWidth stays empty, so %max% is later
                                ' removed from the work area pane.
                                stbWorkArea.Append("max-width:50%;")
                            End If
                            stbWorkArea.Append("""")
                            stbWorkArea.Append(">")


                            ' Creates a vertical splitter sized from the left pane, then clears
                            ' max-width on the pane chosen above. The cap therefore only shapes
                            ' the layout until the splitter is set up. The selector is the pane
                            ' prefix followed by itemSequence, matching the ids written in the
                            ' markup.
                            jQueryOnReadyScript.Append("$(""#veltadorWorkSourceSplitterPane")
                            jQueryOnReadyScript.Append(itemSequence)
                            jQueryOnReadyScript.Append(""").splitter({splitVertical: true, sizeLeft: true, maxLeft:9999, maxRight:9999 });$(""")
                            jQueryOnReadyScript.Append(workAreaPaneSelector)
                            jQueryOnReadyScript.Append(itemSequence)
                            jQueryOnReadyScript.Append(""").css(""max-width"", """");")
                            jQueryOnReadyScript.Append(Utility.NewLine)

                            ' In ReadSpeaker mode the script builds a visually hidden h3 and makes
                            ' the whole splitter a region labelled by it. The heading id
                            ' answer-area-hdg is fixed and not numbered per item.
                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                jQueryOnReadyScript.Append("var AnswerAreaHdg = $(""<h3></h3>"").addClass(""its-item-visually-hidden"").attr(""id"", ""answer-area-hdg"").html(""Answer Area"");")
                                jQueryOnReadyScript.Append(Utility.NewLine)
                                jQueryOnReadyScript.Append("$(""#veltadorWorkSourceSplitterPane")
                                jQueryOnReadyScript.Append(itemSequence)
                                jQueryOnReadyScript.Append(""").attr({""role"": ""region"", ""aria-labelledby"": ""answer-area-hdg""}).prepend(AnswerAreaHdg);")
                                jQueryOnReadyScript.Append(Utility.NewLine)
                            End If


                        ' Stacked layout: the source pane is capped at half the height. When a
                        ' percentage is given, the same WidthPercentage value becomes its height,
                        ' so 40 gives height:40%.
                        Case "2"
                            stbWorkArea.Append("<div id=""veltadorSourceAreaPane")
                            stbWorkArea.Append(itemSequence)
                            stbWorkArea.Append(""" aria-labelledby=""veltadorSourceAreaPaneLabel")
                            stbWorkArea.Append(itemSequence)
                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                stbWorkArea.Append(""" class=""ITSSourceAreaPane"" role=""region"" style=""overflow:hidden;max-height:50%;")
                            Else
                                stbWorkArea.Append(""" tabindex=""0"" class=""ITSSourceAreaPane"" role=""region"" style=""overflow:hidden;max-height:50%;")
                            End If
                            If (String.IsNullOrEmpty(strSourceAreaWidth) = False) Then
                                stbWorkArea.Append("height:")
                                stbWorkArea.Append(strSourceAreaWidth)
                                stbWorkArea.Append("%;")
                            End If
                            stbWorkArea.Append("""")
                            stbWorkArea.Append(">")

                            ' Creates a horizontal splitter sized from the top pane, then clears
                            ' the temporary max-height. The selector here always names the source
                            ' pane, because only the side-by-side right-to-left case changes
                            ' workAreaPaneSelector.
                            jQueryOnReadyScript.Append("$(""#veltadorWorkSourceSplitterPane")
                            jQueryOnReadyScript.Append(itemSequence)
                            jQueryOnReadyScript.Append(""").splitter({splitHorizontal: true, sizeTop: true, maxTop:9999, maxBottom:9999 });$(""")
                            jQueryOnReadyScript.Append(workAreaPaneSelector)
                            jQueryOnReadyScript.Append(itemSequence)
                            jQueryOnReadyScript.Append(""").css(""max-height"", """");")
                            jQueryOnReadyScript.Append(Utility.NewLine)
                        Case Else
                            ' Any Location other than "1" or "2" aborts the whole build, with the
                            ' offending value quoted in the message.
                            Throw New Exception("Invalid source location (" + strSourceAreaLocation + ")!")
                    End Select

                    ' The hidden instruction text that labels the source pane. In ReadSpeaker mode
                    ' it is a div; otherwise it is a label tied to the pane by its for attribute.
                    ' Either way its id ends with itemSequence, matching the aria-labelledby
                    ' written on the pane.
                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                        stbWorkArea.Append("<div id=""veltadorSourceAreaPaneLabel")
                    Else
                        stbWorkArea.Append("<label id=""veltadorSourceAreaPaneLabel")
                    End If
                    stbWorkArea.Append(itemSequence)
                    If ((TestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                        stbWorkArea.Append(""" for=""veltadorSourceAreaPane")
                        stbWorkArea.Append(itemSequence)
                    End If
                    stbWorkArea.Append(""" style=""display:none;"">")
                    ' GetVELTADORPrompt is given the dd-sourceareainstruction key and a default
                    ' text. The result is written as the body of the hidden element, which is
                    ' hidden by display:none.
                    stbWorkArea.Append(Me.GetVELTADORPrompt("dd-sourceareainstruction", "This section is to review the choices for placement in targets. The next section of the window will allow you to choose a choice for each target location."))
                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                        stbWorkArea.Append("</div>")
                    Else
                        stbWorkArea.Append("</label>")
                    End If
                    ' The scrolling wrapper fills the pane, and the container inside it holds the
                    ' draggable groups. These two divs and the pane itself are closed, in reverse
                    ' order, by the three closing tags after the group loop.
                    stbWorkArea.Append("<div id=""ITSScrollingSourceArea")
                    stbWorkArea.Append(itemSequence)
                    stbWorkArea.Append(""" class=""ITSScrollingSourceArea"" style=""overflow:auto;width:100%;height:100%;"">")
                    stbWorkArea.Append(Utility.NewLine)

                    stbWorkArea.Append("<div id=""ITSSourceAreaContainer")
                    stbWorkArea.Append(itemSequence)
                    stbWorkArea.Append(""" class=""ITSSourceAreaContainer"" style=""overflow:hidden;position:relative;left:0px;top:0px;width:100%;"">")
                    stbWorkArea.Append(Utility.NewLine)

                    ' groupsXml is dereferenced here without a Nothing check, so it must be
                    ' supplied whenever a source pane is rendered. Groups are visited in document
                    ' order, which sets the order of groups in the pane.
                    Dim nodGroups As XmlNodeList = groupsXml.DocumentElement.SelectNodes("Group")
                    ' Counts only the groups actually written, so their ids are consecutive. With
                    ' itemSequence 3, the second group shown gets veltadorDraggableGroupTitle3-2
                    ' even if an earlier group in the XML was skipped.
                    Dim intDraggableGroupCounter As Integer = 0

                    For Each elmGroup As XmlElement In nodGroups
                        Dim intItemHeight As Integer
                        Dim intItemWidth As Integer
                        Dim strGroupNumber As String
                        Dim strHeading As String
                        ' ItemHeight and ItemWidth are group-wide pixel sizes. A value of 0, which
                        ' is also the fallback, makes the draggable carry an autoHeight or
                        ' autoWidth marker instead of a fixed dimension.
                        intItemHeight = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemHeight", "0"))
                        intItemWidth = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemWidth", "0"))
                        strGroupNumber = VELTADORUtility.GetElementValue(elmGroup, "GroupNumber")
                        strHeading = VELTADORUtility.GetElementValue(elmGroup, "Heading", "")

                        ' AndAlso binds tighter than OrElse, so this reads as DragDrop OrElse (has
                        ' drop targets AndAlso a DropTarget uses this group). A DragDrop shows
                        ' every group; an ActiveScreen shows only groups referenced by at least
                        ' one drop target. Groups are matched by a GroupNumber child element,
                        ' targets by a GroupNumber attribute.
                        If (itemType.Equals("DragDrop", StringComparison.Ordinal) OrElse blnActiveScreenHasDropTargets AndAlso Not workAreaXml.DocumentElement.SelectSingleNode("Targets/Target[@GroupNumber=""" + strGroupNumber + """ and @ControlType=""DropTarget""]") Is Nothing) Then ' no need to display the group - none of the targets that reference it are dropTargets
                            intDraggableGroupCounter = intDraggableGroupCounter + 1

                            ' In ReadSpeaker mode the group is a region, and its sources sit in a
                            ' separate list div opened after the title. Otherwise the group div
                            ' itself carries the list role. In both cases aria-labelledby points
                            ' at the title div written next.
                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                stbWorkArea.Append("<div role=""region"" aria-labelledby=""veltadorDraggableGroupTitle")
                            Else
                                stbWorkArea.Append("<div role=""list"" aria-labelledby=""veltadorDraggableGroupTitle")
                            End If

                            stbWorkArea.Append(itemSequence)
                            stbWorkArea.Append("-")
                            stbWorkArea.Append(intDraggableGroupCounter)
                            stbWorkArea.Append(""" class=""ITSDraggableGroup"">")
                            stbWorkArea.Append(Utility.NewLine)
                            stbWorkArea.Append("<div role=""heading"" id=""veltadorDraggableGroupTitle")
                            stbWorkArea.Append(itemSequence)
                            stbWorkArea.Append("-")
                            stbWorkArea.Append(intDraggableGroupCounter)

                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                stbWorkArea.Append(""" aria-level=""4""")
                            End If

                            ' The heading div holds the group's Heading text as authored;
                            ' aria-level 4 is added only in ReadSpeaker mode.
                            stbWorkArea.Append(""" class=""ITSDraggableGroupTitle"">")
                            stbWorkArea.Append(strHeading)
                            stbWorkArea.Append("</div>")
                            stbWorkArea.Append(Utility.NewLine)
                            If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                stbWorkArea.Append("<div class=""ITSDraggableGroupList"" role=""list"">")
                            End If
                            ' Sources are selected by their GroupNumber attribute, so a source
                            ' whose group was skipped, or names no group, is never rendered. The
                            ' concatenated group number goes straight into the XPath expression.
                            For Each elmChoice As XmlElement In sourceAreaXml.DocumentElement.SelectNodes("Sources/Source[@GroupNumber=""" & strGroupNumber & """]")
                                Dim intNumUses As Integer = Convert.ToInt32(VELTADORUtility.GetElementValue(elmChoice, "NumUses", "1"))
                                Dim strText As String = ScrambleText(VELTADORUtility.GetElementValue(elmChoice, "Text"))
                                Dim strValue As String = VELTADORUtility.GetElementValue(elmChoice, "SourceAnswerValue")
                                Dim strImgName As String = VELTADORUtility.GetAttributeValue(elmChoice, "VELTADORImageName")
                                Dim blnIMGProtocol2 As Boolean = False
                                Dim strImgAltText As String = ScrambleText(VELTADORUtility.GetAttributeValue(elmChoice, "VELTADORImageAltText", ""))
                                ' Each rendered source adds to mintDragDropSourceCount.
                                ' mintWorkAreaItemAnswerCount grows here only for DragDrop; an
                                ' ActiveScreen counts its answers on the target side instead.
                                mintDragDropSourceCount += 1
                                If (itemType.Equals("DragDrop", StringComparison.Ordinal)) Then
                                    mintWorkAreaItemAnswerCount += 1
                                End If

                                ' Draggable ids join the source answer value and itemSequence:
                                ' value A in item 2 gives veltadorDragA-2. Several items on one
                                ' page stay distinct, but two sources with the same
                                ' SourceAnswerValue in one item would share an id.
                                stbWorkArea.Append("<div id=""veltadorDrag")
                                stbWorkArea.Append(strValue)
                                stbWorkArea.Append("-")
                                stbWorkArea.Append(itemSequence)
                                stbWorkArea.Append(""" style=""position:relative;overflow:hidden;word-wrap:break-word;z-index:20;")
                                If (intItemWidth > 0) Then
                                    stbWorkArea.Append("width:")
                                    stbWorkArea.Append(intItemWidth)
                                    stbWorkArea.Append("px;")
                                End If
                                If (intItemHeight > 0) Then
                                    stbWorkArea.Append("height:")
                                    stbWorkArea.Append(intItemHeight)
                                    stbWorkArea.Append("px;")
                                End If
                                ' itemSeq, value, limit and group are custom attributes on the
                                ' draggable div. NumUses falls back to 1 and becomes limit; the
                                ' group number is the same string used to select these sources.
                                stbWorkArea.Append(""" itemSeq=""")
                                stbWorkArea.Append(itemSequence)
                                stbWorkArea.Append(""" class=""ITSDraggable"" value=""")
                                stbWorkArea.Append(strValue)
                                stbWorkArea.Append(""" limit=""")
                                stbWorkArea.Append(intNumUses)
                                stbWorkArea.Append(""" role=""listitem""")
                                stbWorkArea.Append(" group=""")
                                stbWorkArea.Append(strGroupNumber)

                                ' The auto markers are spliced into the attribute chain while the
                                ' group value's quote is still open. Each marker first closes the
                                ' previous quote and leaves its own value open, and the tag end
                                ' below supplies the final quote.
                                If intItemHeight <= 0 Then
                                    stbWorkArea.Append(""" autoHeight=""1")
                                End If

                                If intItemWidth <= 0 Then
                                    stbWorkArea.Append(""" autoWidth=""1")
                                End If

                                ' Only outside ReadSpeaker mode do draggables get tabindex 0,
                                ' which makes each one a separate keyboard stop.
                                If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                    stbWorkArea.Append(""">")
                                Else
                                    stbWorkArea.Append(""" tabindex=""0"">")
                                End If

                                ' With ShowValuesInPreview set, the raw source value appears in a
                                ' span before the text. The span class differs between DragDrop
                                ' and ActiveScreen; other item types never reach this loop.
                                If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                    Select Case itemType
                                        Case "DragDrop"
                                            stbWorkArea.Append("<span class=""ITSDragOptionLabel"">")
                                            stbWorkArea.Append(strValue)
                                            stbWorkArea.Append("</span>")
                                        Case "ActiveScreen"
                                            stbWorkArea.Append("<span class=""ITSActiveDragOptionLabel"">")
                                            stbWorkArea.Append(strValue)
                                            stbWorkArea.Append("</span>")
                                    End Select
                                End If
                                ' The source text is appended as it comes back from ScrambleText,
                                ' after the optional value label and before any image.
                                stbWorkArea.Append(strText)

                                'Insert images
                                If Not String.IsNullOrEmpty(strImgName) Then
                                    If (strImgName.StartsWith("its://", StringComparison.Ordinal)) Then
                                        strImgName = strImgName.Substring(6).Replace("\"c, "/"c)
                                        blnIMGProtocol2 = True
                                    End If

                                    ' Non-empty alt text goes into a hidden label numbered with
                                    ' the shared imageCount. The image div below refers to it
                                    ' through aria-labelledby only in that case, but always
                                    ' repeats the text as its title.
                                    If Not String.IsNullOrEmpty(strImgAltText) Then
                                        stbWorkArea.Append("<label id=""ITSImgDivLabel")
                                        stbWorkArea.Append(imageCount)
                                        stbWorkArea.Append(""" style=""display:none;"">")
                                        stbWorkArea.Append(strImgAltText)
                                        stbWorkArea.Append("</label>")
                                    End If

                                    ' The image div is absolutely positioned at the top left of
                                    ' the draggable at z-index 1. It is sized to the group's item
                                    ' size when that size is positive, and the url() value is
                                    ' opened here and closed after the URL.
                                    stbWorkArea.Append("<div id=""ITSImgDiv")
                                    stbWorkArea.Append(imageCount)
                                    If Not String.IsNullOrEmpty(strImgAltText) Then
                                        stbWorkArea.Append(""" aria-labelledby=""ITSImgDivLabel")
                                        stbWorkArea.Append(imageCount)
                                    End If
                                    stbWorkArea.Append(""" role=""img"" class=""ITSIMGDiv"" itemseq=""")
                                    stbWorkArea.Append(itemSequence)
                                    stbWorkArea.Append(""" style=""display:inline-block;position:absolute;z-index:1;left:0px;top:0px;")
                                    If (intItemWidth > 0) Then
                                        stbWorkArea.Append("width:")
                                        stbWorkArea.Append(intItemWidth)
                                        stbWorkArea.Append("px;")
                                    End If
                                    If (intItemHeight > 0) Then
                                        stbWorkArea.Append("height:")
                                        stbWorkArea.Append(intItemHeight)
                                        stbWorkArea.Append("px;")
                                    End If
                                    stbWorkArea.Append("text-align:center;vertical-align:middle;background:url('")

                                    ' There are three ways to produce the URL. With
                                    ' IgnoreITSProtocolParsing the name is written back raw. With
                                    ' BuildGenerate.Scramble the result of GetScrambleImgUrl for
                                    ' the item size is used. Otherwise the storage object builds
                                    ' it.
                                    If Not IgnoreITSProtocolParsing Then
                                        If Not BuildGenerate.Scramble Then
                                            ' SplitURID receives the image name with
                                            ' strStorageAppName and strParameters, and
                                            ' GetMediaAttribute receives it with blnMediaIsSecure.
                                            ' Whatever these variables hold afterwards drives the
                                            ' query-data choice and the parameter suffix below.
                                            VELTADORUtility.SplitURID(strImgName, strStorageAppName, strParameters)
                                            mobjStorage.GetMediaAttribute(strImgName, mstrLanguage, blnMediaIsSecure)
                                            Dim strUrl As String = String.Empty
                                            ' Unsecure caching, or media flagged secure, uses
                                            ' ProgramID plus &AUC=1 as the query data. Every other
                                            ' case uses GetQueryStringData from this class, and
                                            ' both results go to GetMediaUrl with the language,
                                            ' storage app name, FormID and ContainerVersion.
                                            If (mobjStorage.CachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnMediaIsSecure = True) Then
                                                strUrl = mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() + "&AUC=1", strStorageAppName, FormID, ContainerVersion, "")
                                            Else
                                                strUrl = mobjStorage.GetMediaUrl(mstrLanguage, Me.GetQueryStringData(), strStorageAppName, FormID, ContainerVersion, "")
                                            End If
                                            stbWorkArea.Append(strUrl)

                                            ' At High caching security the parameters are wrapped
                                            ' as %securedlink ...% and mblnHasSecuredLinks is set.
                                            ' This method leaves that marker unresolved in the
                                            ' output.
                                            If (mobjStorage.CachingSecurity <> Storage.IStorage.EnumCachingSecurity.High) Then
                                                stbWorkArea.Append(strParameters)
                                            Else
                                                stbWorkArea.Append("%securedlink ")
                                                stbWorkArea.Append(strParameters)
                                                stbWorkArea.Append("%")
                                                mblnHasSecuredLinks = True
                                            End If
                                        Else
                                            ' The URL is requested with the group item height and
                                            ' width as strings. When those are 0, "0" is passed
                                            ' for both, together with the fixed colour, font and
                                            ' alignment arguments.
                                            stbWorkArea.Append(GetScrambleImgUrl(Convert.ToString(intItemHeight), Convert.ToString(intItemWidth), "", "White", "2", "Arial", "8", "Black", "Black", "middle", "center", "horizontal"))
                                        End If
                                    Else
                                        ' When protocol parsing is ignored, the stripped prefix is
                                        ' put back. The name therefore appears as authored except
                                        ' that backslashes are now forward slashes.
                                        If blnIMGProtocol2 Then
                                            stbWorkArea.Append("its://")
                                        End If

                                        stbWorkArea.Append(strImgName)
                                    End If

                                    ' Closes url() and the style attribute, then writes imgindex
                                    ' and a title holding the alt text. imageCount is advanced
                                    ' afterwards, so each source image gets its own number and the
                                    ' work area image later takes the next free one.
                                    stbWorkArea.Append("') no-repeat;"" imgindex=""")
                                    stbWorkArea.Append(imageCount)
                                    stbWorkArea.Append("""")
                                    stbWorkArea.Append(" title=""")
                                    stbWorkArea.Append(strImgAltText)
                                    stbWorkArea.Append("""")
                                    stbWorkArea.Append(">")
                                    stbWorkArea.Append("</div>")
                                    imageCount = imageCount + 1
                                End If
                                ' Closes the draggable div opened for this source, after its text
                                ' and optional image.
                                stbWorkArea.Append("</div>")
                                stbWorkArea.Append(Utility.NewLine)
                            Next

                            ' In ReadSpeaker mode the extra list wrapper opened after the title is
                            ' closed before the group div itself.
                            If (TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0 Then
                                stbWorkArea.Append("</div>")
                            End If

                            stbWorkArea.Append("</div>")
                            stbWorkArea.Append(Utility.NewLine)
                        End If

                    Next

                    ' These three tags close, in order, the source container, the scrolling source
                    ' area and the source pane. The splitter wrapper stays open around the work
                    ' area.
                    stbWorkArea.Append("</div>")
                    stbWorkArea.Append(Utility.NewLine)

                    stbWorkArea.Append("</div>")
                    stbWorkArea.Append(Utility.NewLine)

                    stbWorkArea.Append("</div>")
                    stbWorkArea.Append(Utility.NewLine)
                ElseIf itemType.Equals("DragDrop", StringComparison.Ordinal) OrElse blnActiveScreenHasDropTargets Then ' a dragDrop item but the source area section is not present
                    ' A DragDrop item, or an ActiveScreen with drop targets, that reaches this
                    ' point has no source document, and the build stops here before any work area
                    ' markup is written.
                    Throw New Exception("SourceArea xml is undefined!")
                End If
        End Select

        '----------------------------------------
        'Render work area
        '----------------------------------------
        stbWorkArea.Append("<div id=""veltadorWorkAreaPane")
        ' The work area pane is always written. In ReadSpeaker mode its label is the visible
        ' heading div, which exists only when a heading was authored; otherwise it is the hidden
        ' ITSWorkAreaLabel element written just after the tag.
        stbWorkArea.Append(itemSequence)
        If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) <> 0) Then
            stbWorkArea.Append(""" class=""ITSWorkAreaPane"" aria-labelledby=""veltadorWorkAreaPaneHeader")
        Else
            stbWorkArea.Append(""" class=""ITSWorkAreaPane"" aria-labelledby=""ITSWorkAreaLabel")
        End If
        stbWorkArea.Append(itemSequence)

        ' Role, focusability and the style template depend on the item type. %max% appears in
        ' every variant and is substituted right after this Select, while %style% appears only in
        ' some variants.
        Select Case itemType
            Case "HotArea", "ActiveArea"
                If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                    stbWorkArea.Append(""" role=""application")
                End If

                stbWorkArea.Append(""" tabindex=""0"" style=""%max%%style%""")
            Case "BuildList"
                If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                    stbWorkArea.Append(""" role=""application")
                End If

                stbWorkArea.Append(""" style=""%max%%style%""")
            ' DragDrop panes are always regions with hidden overflow. The tabindex is dropped only
            ' in ReadSpeaker mode, judged by TestOptions.
            Case "DragDrop"
                If (TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0 Then
                    stbWorkArea.Append(""" role=""region"" style=""%max%overflow:hidden;""")
                Else
                    stbWorkArea.Append(""" role=""region"" tabindex=""0"" style=""%max%overflow:hidden;""") ' need tabindex=0 to allow tabbing into dd items.
                End If
            Case "ActiveScreen"
                ' An ActiveScreen with drop targets is styled like a DragDrop pane in every mode.
                ' Without drop targets it takes the application role unless itemTestOptions
                ' request ReadSpeaker, and it loses the tabindex when TestOptions do.
                If (blnActiveScreenHasDropTargets) Then
                    stbWorkArea.Append(""" role=""region"" tabindex=""0"" style=""%max%overflow:hidden;""") ' need tabindex=0 to allow tabbing into dd items.
                Else
                    If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                        stbWorkArea.Append(""" role=""application")
                    End If
                    If (TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0 Then
                        stbWorkArea.Append(""" style=""%max%%style%""")
                    Else
                        stbWorkArea.Append(""" tabindex=""0"" style=""%max%%style%""")
                    End If
                End If
            ' Programming, and any type not listed, reaches this branch: the application role
            ' outside ReadSpeaker mode, a focusable pane and hidden overflow.
            Case Else
                If ((itemTestOptions And Build.TestItemOptions.ReadSpeakerCompatible) = 0) Then
                    stbWorkArea.Append(""" role=""application")
                End If

                stbWorkArea.Append(""" tabindex=""0"" style=""%max%overflow:hidden;""")
        End Select
        ' Replace scans the whole builder, but only this pane contains %max% at this point. In the
        ' right-to-left example above it becomes max-width:65%; otherwise the marker is removed.
        stbWorkArea.Replace("%max%", sourceAreaWidth)


        ' A pane with a background image carries that image's imgindex and a bare workareadiv
        ' attribute. The index is read before imageCount is incremented, so it matches the image
        ' div rendered inside.
        If (strImageName.Length > 0) Then
            stbWorkArea.Append(" imgindex=""")
            stbWorkArea.Append(imageCount)
            stbWorkArea.Append(""" workareadiv")
        End If

        stbWorkArea.Append(">")
        stbWorkArea.Append(Utility.NewLine)

        ' The hidden label text is the heading, a period and a space, then the image alt text:
        ' heading "Answer Area" with alt "Floor plan" reads "Answer Area. Floor plan". The
        ' %workareaheader% marker goes before this element in ReadSpeaker mode and after it
        ' otherwise.
        If ((itemTestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
            stbWorkArea.Append("%workareaheader%")
            stbWorkArea.Append("<div id=""ITSWorkAreaLabel")
        Else
            stbWorkArea.Append("<label id=""ITSWorkAreaLabel")
        End If
        stbWorkArea.Append(itemSequence)
        If ((itemTestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
            stbWorkArea.Append(""" class=""its-item-visually-hidden"">")
        Else
            stbWorkArea.Append(""" style=""display:none;"">")
        End If
        If Not String.IsNullOrEmpty(strAnswerAreaHeading) Then
            stbWorkArea.Append(strAnswerAreaHeading)
            stbWorkArea.Append(". ")
        End If
        If Not String.IsNullOrEmpty(strImageAltText) Then
            stbWorkArea.Append(strImageAltText)
        End If

        If ((itemTestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
            stbWorkArea.Append("</div>")
        Else
            stbWorkArea.Append("</label>")
            stbWorkArea.Append("%workareaheader%")
        End If
        stbWorkArea.Append(Utility.NewLine)

        '----------------------------------------
        'Render targets and labels
        '----------------------------------------

        Select Case itemType
            ' The image-based types share the container, image, target and label rendering below.
            ' Programming and BuildList have their own branches further down.
            Case "HotArea", "DragDrop", "ActiveScreen", "ActiveArea"
                '----------------------------------------
                'Add image
                '----------------------------------------
                If (strImageName.StartsWith("its://", StringComparison.Ordinal)) Then
                    ' Same prefix handling as for source images: six characters dropped,
                    ' backslashes turned into forward slashes, and the flag kept for the raw-name
                    ' branch.
                    strImageName = strImageName.Substring(6).Replace("\"c, "/"c)
                    blnIMGProtocol = True
                End If
                '----------------------------------------
                'Render responses
                '----------------------------------------

                'Render action area header
                Dim stbActionAreaHeader As New StringBuilder
                ' The visible heading is built in its own builder and swapped in for
                ' %workareaheader%. An empty heading still runs the Replace, with an empty string,
                ' so the marker never reaches the output.
                If Not String.IsNullOrEmpty(strAnswerAreaHeading) Then
                    stbActionAreaHeader.Append("<div id=""veltadorWorkAreaPaneHeader")
                    stbActionAreaHeader.Append(itemSequence)
                    If ((itemTestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                        stbActionAreaHeader.Append(""" aria-level=""4")
                    End If
                    stbActionAreaHeader.Append(""" role=""heading"" class=""ITSWorkAreaHeader"" style=""width:100%;"">")
                    stbActionAreaHeader.Append(strAnswerAreaHeading)
                    stbActionAreaHeader.Append("</div>")
                    stbActionAreaHeader.Append(Utility.NewLine)
                End If
                stbWorkArea.Replace("%workareaheader%", stbActionAreaHeader.ToString())

                '----------------------------------------
                'Render container
                '----------------------------------------
                stbWorkArea.Append("<div id=""ITSScrollingWorkArea")
                ' With NoSplitter set, the scrolling div is written without any inline style
                ' attribute.
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" class=""ITSScrollingWorkArea""")
                If Not blnNoSplitter Then
                    stbWorkArea.Append(" style=""margin:0 auto;overflow:auto;width:100%;height:100%;""")
                End If
                stbWorkArea.Append(">")
                stbWorkArea.Append(Utility.NewLine)

                ' Remembers which group numbers have already been counted for CheckBox and
                ' OptionBox targets. A group of several boxes therefore adds one to the answer
                ' count, not one per box.
                Dim arrTargetLabelAreas As ArrayList = New ArrayList()

                '----------------------------------------
                ' Add targets
                '----------------------------------------
                Dim nodTargets As XmlNodeList = workAreaXml.DocumentElement.SelectNodes("Targets/Target")
                ' First pass over the targets: each one is measured to grow the container extents
                ' and queued for rendering. The size source differs by item type so that the
                ' measured box follows the same rules as the drawing pass.
                For Each elmTarget As XmlElement In nodTargets
                    Dim intTLeft As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Left", "0"))
                    Dim intTTop As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Top", "0"))
                    Dim strControlType As String = VELTADORUtility.GetAttributeValue(elmTarget, "ControlType")
                    Dim strGroupNumber As String
                    Dim intTHeight As Integer = 0
                    Dim intTWidth As Integer = 0

                    Select Case itemType
                        Case "HotArea", "ActiveArea"
                            ' Hot and active area targets carry their own Height and Width
                            ' attributes.
                            intTHeight = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Height", "0"))
                            intTWidth = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Width", "0"))
                        Case "DragDrop"
                            'DragDrop targets pick height/width for targets based on group
                            strGroupNumber = VELTADORUtility.GetAttributeValue(elmTarget, "GroupNumber")
                            ' DragDrop targets take their group's item size, found by the
                            ' GroupNumber child element. A target at Left 300 in a group with
                            ' ItemWidth 120 reaches 420.
                            Dim elmGroup As XmlElement = CType(groupsXml.DocumentElement.SelectSingleNode("Group[GroupNumber=""" & strGroupNumber & """]"), XmlElement)
                            intTHeight = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemHeight", "0"))
                            intTWidth = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemWidth", "0"))
                        Case "ActiveScreen"
                            strGroupNumber = VELTADORUtility.GetAttributeValue(elmTarget, "GroupNumber")
                            Dim elmGroup As XmlElement = CType(groupsXml.DocumentElement.SelectSingleNode("Group[GroupNumber=""" & strGroupNumber & """]"), XmlElement)
                            ' ActiveScreen drop targets use the group size, as DragDrop targets
                            ' do. Every other ActiveScreen control is measured from its own Height
                            ' and Width, including a ComboBox whose drawn height is fixed.
                            If (strControlType = "DropTarget") Then
                                intTHeight = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemHeight", "0"))
                                intTWidth = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemWidth", "0"))
                            Else 'its a textbox
                                intTHeight = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Height", "0"))
                                intTWidth = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmTarget, "Width", "0"))
                            End If

                    End Select

                    ' need to track right and bottom extents of targets, adjust widths if exceed current workAreaContainer values
                    If (intTLeft + intTWidth > intMaxWidth) Then
                        ' Extents only grow. With intMaxWidth 410, a target at Left 380 with width
                        ' 60 raises it to 440, while a target ending at 200 leaves it unchanged.
                        intMaxWidth = intTLeft + intTWidth
                    End If
                    If (intTTop + intTHeight > intMaxHeight) Then
                        intMaxHeight = intTTop + intTHeight
                    End If
                    arrControls.Add(elmTarget)
                Next

                '----------------------------------------
                'Build label array
                '----------------------------------------
                For Each elmLabel As XmlElement In workAreaXml.DocumentElement.SelectNodes("Labels/Label")
                    ' Labels are measured from their own attributes and can also enlarge the
                    ' container. They join the same list as the targets so the sort can interleave
                    ' them.
                    Dim intLLeft As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmLabel, "Left", "0"))
                    Dim intLTop As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmLabel, "Top", "0"))
                    Dim intLHeight As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmLabel, "Height", "0"))
                    Dim intLWidth As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmLabel, "Width", "0"))
                    If (intLLeft + intLWidth > intMaxWidth) Then
                        intMaxWidth = intLLeft + intLWidth
                    End If
                    If (intLTop + intLHeight > intMaxHeight) Then
                        intMaxHeight = intLTop + intLHeight
                    End If
                    arrControls.Add(elmLabel)
                Next


                '----------------------------------------
                ' Sort targets and labels by tab index so focus order will be correct
                '----------------------------------------
                arrControls.Sort(New TabIndexSort())
                '----------------------------------------
                'Render parent container for targets
                '----------------------------------------
                stbWorkArea.Append("<div id=""ITSWorkAreaContainer")
                ' The container is sized to the largest right and bottom edges found in both
                ' passes. Targets, labels and the background image are all absolutely positioned
                ' inside it, relative to its top-left corner.
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" class=""ITSWorkAreaContainer"" style=""margin:0 auto;position:relative;left:0px;top:0px;width:")
                stbWorkArea.Append(intMaxWidth)
                stbWorkArea.Append("px;height:")
                stbWorkArea.Append(intMaxHeight)
                stbWorkArea.Append("px"">")
                stbWorkArea.Append(Utility.NewLine)

                If (strImageName.Length > 0) Then
                    'Not all items will have an image
                    If (Not itemType.Equals("ActiveArea", StringComparison.Ordinal)) Then
                        ' Every type except ActiveArea draws the image as a div background,
                        ' painted over the BackColor. The style attribute and url( stay open here
                        ' and are closed after the URL is written.
                        stbWorkArea.Append("<div id=""ITSImgDiv")
                        stbWorkArea.Append(imageCount)
                        stbWorkArea.Append(""" role=""img"" class=""ITSIMGDiv"" itemseq=""")
                        stbWorkArea.Append(itemSequence)
                        stbWorkArea.Append(""" style=""display:inline-block;position:absolute;z-index:1;left:")
                        stbWorkArea.Append(intImageLeft)
                        stbWorkArea.Append("px;top:")
                        stbWorkArea.Append(intImageTop)
                        stbWorkArea.Append("px;width:")
                        stbWorkArea.Append(intImageWidth)
                        stbWorkArea.Append("px;height:")
                        stbWorkArea.Append(intImageHeight)
                        stbWorkArea.Append("px;text-align:center;vertical-align:middle;background:")
                        stbWorkArea.Append(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "BackColor"))
                        stbWorkArea.Append(" url('")
                    Else
                        ' ActiveArea uses a real img tag tied to an image map named ITSImgMap plus
                        ' imageCount, because its targets are written as area elements inside that
                        ' map.
                        stbWorkArea.Append("<img id=""ITSImgDiv")
                        stbWorkArea.Append(imageCount)
                        stbWorkArea.Append(""" class=""ITSIMGDiv"" itemseq=""")
                        stbWorkArea.Append(itemSequence)
                        stbWorkArea.Append(""" style=""display:inline-block;border:0;position:absolute;z-index:1;left:")
                        stbWorkArea.Append(intImageLeft)
                        stbWorkArea.Append("px;top:")
                        stbWorkArea.Append(intImageTop)
                        stbWorkArea.Append("px;width:")
                        stbWorkArea.Append(intImageWidth)
                        stbWorkArea.Append("px;height:")
                        stbWorkArea.Append(intImageHeight)
                        stbWorkArea.Append("px;text-align:center;vertical-align:middle;background:")
                        stbWorkArea.Append(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "BackColor"))
                        stbWorkArea.Append(""" usemap=""#ITSImgMap")
                        stbWorkArea.Append(imageCount)
                        stbWorkArea.Append(""" src=""")
                    End If

                    ' The same three-way URL choice as for draggable images. Here the work area
                    ' image height and width are the values passed to GetScrambleImgUrl.
                    If Not IgnoreITSProtocolParsing Then
                        If Not BuildGenerate.Scramble Then
                            VELTADORUtility.SplitURID(strImageName, strStorageAppName, strParameters)
                            mobjStorage.GetMediaAttribute(strImageName, mstrLanguage, blnMediaIsSecure)
                            If (mobjStorage.CachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnMediaIsSecure = True) Then
                                stbWorkArea.Append(mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() & "&AUC=1", strStorageAppName, Me.FormID, Me.ContainerVersion, ""))
                            Else
                                stbWorkArea.Append(mobjStorage.GetMediaUrl(mstrLanguage, GetQueryStringData(), strStorageAppName, Me.FormID, Me.ContainerVersion, ""))
                            End If

                            If (mobjStorage.CachingSecurity <> Storage.IStorage.EnumCachingSecurity.High) Then
                                stbWorkArea.Append(strParameters)
                            Else
                                stbWorkArea.Append("%securedlink ")
                                stbWorkArea.Append(strParameters)
                                stbWorkArea.Append("%")
                                mblnHasSecuredLinks = True
                            End If
                        Else
                            stbWorkArea.Append(GetScrambleImgUrl(intImageHeight.ToString, intImageWidth.ToString, "", "White", "2", "Arial", "8", "Black", "Black", "middle", "center", "horizontal"))
                        End If
                    Else
                        If blnIMGProtocol Then
                            stbWorkArea.Append("its://")
                        End If

                        stbWorkArea.Append(strImageName)
                    End If

                    ' The div form closes url() with no-repeat and then the style attribute; the
                    ' img form only closes the src attribute.
                    If (Not itemType.Equals("ActiveArea", StringComparison.Ordinal)) Then
                        stbWorkArea.Append("') no-repeat;""")
                    Else
                        stbWorkArea.Append("""")
                    End If

                    stbWorkArea.AppendFormat(" imgindex=""{0}""", imageCount)

                    ' Outside ReadSpeaker mode, Utility.AppendAltTextTag is given the builder, the
                    ' alt text, the user agent and the prompts document. In ReadSpeaker mode the
                    ' image is instead labelled by the ITSWorkAreaContainerText element written
                    ' after the container.
                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) = 0) Then
                        Utility.AppendAltTextTag(stbWorkArea, strImageAltText, UserAgent, VELTADORPromptsXml)
                    Else
                        stbWorkArea.AppendFormat(" aria-labelledby=""ITSWorkAreaContainerText{0}""", itemSequence)
                    End If


                    ' For ActiveArea the img is self-closed and the map element opens. The area
                    ' tags are written during the render loop, and the map is closed just after
                    ' that loop.
                    If (Not itemType.Equals("ActiveArea", StringComparison.Ordinal)) Then
                        stbWorkArea.Append(">")
                        stbWorkArea.Append("</div>")
                    Else
                        stbWorkArea.Append(" />")
                        stbWorkArea.Append(Utility.NewLine)
                        stbWorkArea.Append("<map id=""ITSImgMap")
                        stbWorkArea.Append(imageCount)
                        stbWorkArea.Append(""" name=""ITSImgMap")
                        stbWorkArea.Append(imageCount)
                        stbWorkArea.Append(""">")
                        stbWorkArea.Append(Utility.NewLine)
                    End If
                End If

                If Not itemType.Equals("DragDrop", StringComparison.Ordinal) Then
                    ' Within this branch, every type except DragDrop starts its answer count at
                    ' zero and counts targets below. DragDrop keeps the source count built in the
                    ' source pane.
                    mintWorkAreaItemAnswerCount = 0
                End If

                ' actionAreaJS is created at the first ActiveArea target, and each later target
                ' first appends a comma. It stays Nothing when no area exists, and the emitted
                ' array is then empty.
                Dim actionAreaJS As StringBuilder = Nothing
                ' Holds the group number of the fieldset currently open; an empty value means no
                ' fieldset is open.
                Dim strGroupText As String = ""

                '----------------------------------------
                'Render
                '----------------------------------------
                '----------------------------------------
                ' Render targets and labels by tab order
                '----------------------------------------
                For Each ctl As XmlElement In arrControls

                    ' A missing TabIndex reads as -1. Wherever a control writes a tabindex, any
                    ' TabIndex of 0 or more becomes tabindex="0", so the keyboard order comes from
                    ' the control's position after sorting, not from the number itself.
                    Dim intTabIndex As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "TabIndex", "-1"))
                    Dim strGroupNumber As String = VELTADORUtility.GetAttributeValue(ctl, "GroupNumber")
                    Dim elmGroup As XmlElement = CType(groupsXml.DocumentElement.SelectSingleNode("Group[GroupNumber=""" & strGroupNumber & """]"), XmlElement)

                    ' Consecutive controls of the same group share one fieldset. A change of group
                    ' closes the open fieldset and opens a new one if the new group is non-empty.
                    ' Sorted groups 1, 1, none, 2 give two fieldsets with the ungrouped control
                    ' between them.
                    If (strGroupNumber.Equals(strGroupText) = False) Then
                        If Not String.IsNullOrEmpty(strGroupText) Then
                            stbWorkArea.Append("</fieldset>")
                        End If
                        If Not String.IsNullOrEmpty(strGroupNumber) Then
                            stbWorkArea.Append("<fieldset>")
                        End If
                        strGroupText = strGroupNumber
                    End If

                    Select Case ctl.Name
                        Case "Target"
                            '----------------------------------------
                            ' Render target
                            '----------------------------------------
                            Dim strAltText As String = ScrambleText(VELTADORUtility.GetAttributeValue(ctl, "VELTADORTargetAltText"))
                            ' The caption and text alignment come from the target's group element,
                            ' so all targets in one group show the same caption and alignment. The
                            ' alt text and answer value are per target.
                            Dim strAnswerValue As String = VELTADORUtility.GetAttributeValue(ctl, "AnswerValue")
                            Dim strTText As String = ScrambleText(VELTADORUtility.GetElementValue(elmGroup, "TargetCaption"))
                            Dim strTextAlign As String = VELTADORUtility.GetElementValue(elmGroup, "TargetAlignment")
                            Dim strControlType As String = VELTADORUtility.GetAttributeValue(ctl, "ControlType")

                            Select Case itemType
                                Case "ActiveArea"

                                    ' A target is selected when its AnswerValue is among the item
                                    ' answers. Array.IndexOf uses exact string equality, and a
                                    ' Nothing or empty answer array selects nothing.
                                    Dim blnSelected As Boolean = (Not itemAnswers Is Nothing) AndAlso (itemAnswers.Length > 0) AndAlso (Array.IndexOf(itemAnswers, strAnswerValue) >= 0)
                                    Dim strTargetType As String = "rect"

                                    mintWorkAreaItemAnswerCount += 1
                                    ' The shape follows which attributes exist: CenterX means
                                    ' circle, Coordinates means poly, and neither means a rect
                                    ' built from Top, Left, Height and Width.
                                    If (ctl.HasAttribute("CenterX")) Then
                                        strTargetType = "circle"
                                    ElseIf (ctl.HasAttribute("Coordinates")) Then
                                        strTargetType = "poly"
                                    End If

                                    stbWorkArea.Append("<area href=""#"" data-key=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                    stbWorkArea.Append(""" data-value=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strTText))
                                    stbWorkArea.Append("""")

                                    ' Each selected target adds one to a Selected attribute on its
                                    ' Group element in groupsXml. The counts are emitted per group
                                    ' after the loop, and because the attribute lives in the
                                    ' caller's document, it keeps its value if that same document
                                    ' is rendered again.
                                    If (blnSelected = True) Then
                                        Dim elmGroupSelected As XmlElement = CType(groupsXml.DocumentElement.SelectSingleNode("Group[GroupNumber='" + strGroupNumber + "']"), XmlElement)
                                        If (Not elmGroupSelected Is Nothing) Then
                                            VELTADORUtility.SetAttributeValue(elmGroupSelected, "Selected", (Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmGroupSelected, "Selected", "0")) + 1).ToString)
                                        End If
                                        stbWorkArea.Append(" selected")
                                    End If

                                    stbWorkArea.Append(" shape=""")
                                    stbWorkArea.Append(strTargetType)
                                    stbWorkArea.Append(""" value=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                    stbWorkArea.Append(""" group=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                    stbWorkArea.Append("-")
                                    stbWorkArea.Append(itemSequence)
                                    stbWorkArea.Append(""" coords=""")
                                    Select Case strTargetType
                                        ' Rect coords are written as left, top, right, bottom:
                                        ' Left 20, Top 30, Width 100, Height 40 gives
                                        ' 20,30,120,70.
                                        Case "rect"
                                            Dim top As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            Dim left As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                            Dim height As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                                            Dim width As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                                            stbWorkArea.Append(left)
                                            stbWorkArea.Append(",")
                                            stbWorkArea.Append(top)
                                            stbWorkArea.Append(",")
                                            stbWorkArea.Append(left + width)
                                            stbWorkArea.Append(",")
                                            stbWorkArea.Append(top + height)
                                        Case "circle"
                                            ' Circle writes CenterX, CenterY and Radius as stored;
                                            ' poly copies the Coordinates string unchanged.
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "CenterX", "0"))
                                            stbWorkArea.Append(",")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "CenterY", "0"))
                                            stbWorkArea.Append(",")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Radius", "0"))
                                        Case "poly"
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Coordinates", ""))
                                    End Select
                                    stbWorkArea.Append(""""c)

                                    If (intTabIndex >= 0) Then
                                        stbWorkArea.Append(" tabindex=""0""")
                                    End If

                                    ' Each area becomes one object literal in veltadorAAAreas,
                                    ' such as { key:"A", toolTip:decodeURIComponent('...'),
                                    ' selected: true }. toolTip appears only when alt text exists,
                                    ' and in preview it starts with an encoded value label.
                                    If (actionAreaJS Is Nothing) Then
                                        actionAreaJS = New StringBuilder()
                                    Else
                                        actionAreaJS.Append(",")
                                    End If
                                    actionAreaJS.Append("{ key:""")
                                    actionAreaJS.Append(strAnswerValue)
                                    actionAreaJS.Append("""")
                                    If Not String.IsNullOrEmpty(strAltText) Then
                                        actionAreaJS.Append(", toolTip:decodeURIComponent('")
                                        If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                            actionAreaJS.Append(PublicUtility.JavascriptEncodeURIComponent("<span class=""ITSActiveAreaOptionLabel"">" & strAnswerValue & "</span>"))
                                        End If
                                        actionAreaJS.Append(PublicUtility.JavascriptEncodeURIComponent(strAltText))
                                        actionAreaJS.Append("')")
                                    End If
                                    If (blnSelected = True) Then
                                        actionAreaJS.Append(", selected: true")
                                    End If
                                    actionAreaJS.Append("}")
                                    actionAreaJS.Append(Utility.NewLine)

                                Case "HotArea"
                                    Dim blnSelected As Boolean = (Not itemAnswers Is Nothing) AndAlso (itemAnswers.Length > 0) AndAlso (Array.IndexOf(itemAnswers, strAnswerValue) >= 0)

                                    '----------------------------------------
                                    'Render targets on work area
                                    '----------------------------------------
                                    mintWorkAreaItemAnswerCount += 1
                                    stbWorkArea.Append("<div value=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                    stbWorkArea.Append(""" group=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                    stbWorkArea.Append("-")
                                    stbWorkArea.Append(itemSequence)
                                    ' A selected target's class becomes ITSHotAreaSelected,
                                    ' appended directly to ITSHotArea. The same selection sets
                                    ' aria-checked to true and raises the group's Selected count.
                                    stbWorkArea.Append(""" class=""ITSHotArea")
                                    If (blnSelected = True) Then
                                        Dim elmGroupSelected As XmlElement = CType(groupsXml.DocumentElement.SelectSingleNode("Group[GroupNumber='" + strGroupNumber + "']"), XmlElement)
                                        If (Not elmGroupSelected Is Nothing) Then
                                            VELTADORUtility.SetAttributeValue(elmGroupSelected, "Selected", (Convert.ToInt32(VELTADORUtility.GetAttributeValue(elmGroupSelected, "Selected", "0")) + 1).ToString)
                                        End If
                                        stbWorkArea.Append("Selected")
                                    End If
                                    stbWorkArea.Append(""" role=""checkbox"" aria-checked=""")
                                    stbWorkArea.Append(If(blnSelected, "true", "false"))
                                    ' imgindex ties the hot area to the background image's number,
                                    ' which is incremented only after the whole container has been
                                    ' written.
                                    stbWorkArea.Append(""" imgindex=""")
                                    stbWorkArea.Append(imageCount)
                                    stbWorkArea.Append(""" hotareadiv")
                                    stbWorkArea.Append(" style=""position:absolute;z-index:10;top:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                    stbWorkArea.Append("px;left:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                    stbWorkArea.Append("px;height:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                                    stbWorkArea.Append("px;width:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                                    stbWorkArea.Append("px;")

                                    ' TargetAlignment "0", "1" and "2" map to left, right and
                                    ' center. Any other value adds no text-align.
                                    Select Case strTextAlign
                                        Case "0"
                                            stbWorkArea.Append("text-align:left;")
                                        Case "1"
                                            stbWorkArea.Append("text-align:right;")
                                        Case "2"
                                            stbWorkArea.Append("text-align:center;")
                                    End Select
                                    stbWorkArea.Append(""""c) ' We close this in targetcaption

                                    If (intTabIndex >= 0) Then
                                        stbWorkArea.Append(" tabindex=""0""")
                                    End If

                                    If Not String.IsNullOrEmpty(strAltText) Then
                                        stbWorkArea.Append(" title=""")
                                        stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                        stbWorkArea.Append(""""c)
                                    End If

                                    stbWorkArea.Append(">")
                                ' A DragDrop target first gets a hidden label made of its alt text
                                ' and the target prompt. The droppable div that follows points
                                ' back to that label through aria-labelledby.
                                Case "DragDrop"
                                    '----------------------------------------
                                    'Render targets on work area
                                    '----------------------------------------
                                    Dim intTHeight As Integer = 0
                                    ' Drop targets take the group's ItemHeight and ItemWidth, the
                                    ' same values used for that group's draggables in the source
                                    ' pane.
                                    Dim intTWidth As Integer = 0
                                    'DragDrop targets pick height/width for targets based on group
                                    intTHeight = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemHeight", "0"))
                                    intTWidth = Convert.ToInt32(VELTADORUtility.GetElementValue(elmGroup, "ItemWidth", "0"))

                                    'Render
                                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) = VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible) Then
                                        stbWorkArea.Append("<div id=""veltadorDropLabel")
                                    Else
                                        stbWorkArea.Append("<label id=""veltadorDropLabel")
                                    End If

                                    ' Label and drop ids combine the target answer value and
                                    ' itemSequence: value T1 in item 2 gives veltadorDropLabelT1-2
                                    ' and veltadorDropT1-2.
                                    stbWorkArea.Append(strAnswerValue)
                                    stbWorkArea.Append("-")
                                    stbWorkArea.Append(itemSequence)

                                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                        stbWorkArea.Append(""" class=""its-item-visually-hidden"">")
                                    Else
                                        stbWorkArea.Append(""" for=""veltadorDrop")
                                        stbWorkArea.Append(strAnswerValue)
                                        stbWorkArea.Append("-")
                                        stbWorkArea.Append(itemSequence)
                                        stbWorkArea.Append(""" style=""display:none;"">")
                                    End If

                                    If Not String.IsNullOrEmpty(strAltText) Then
                                        stbWorkArea.Append(strAltText)
                                        stbWorkArea.Append(" ")
                                    End If
                                    stbWorkArea.Append(Me.GetVELTADORPrompt("dd-targetprompt", "Drop list to fill in the target with the appropriate content."))

                                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                        stbWorkArea.Append("</div>")
                                    Else
                                        stbWorkArea.Append("</label>")
                                    End If

                                    stbWorkArea.Append("<div value=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                    ' The group attribute is the plain group number, unlike hot
                                    ' and active areas, which append a hyphen and itemSequence.
                                    stbWorkArea.Append(""" aria-labelledby=""veltadorDropLabel")
                                    stbWorkArea.Append(strAnswerValue)
                                    stbWorkArea.Append("-")
                                    stbWorkArea.Append(itemSequence)
                                    stbWorkArea.Append(""" group=""")
                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                    stbWorkArea.Append(""" class=""ITSDroppable"" id=""veltadorDrop")
                                    stbWorkArea.Append(strAnswerValue)
                                    stbWorkArea.Append("-")
                                    stbWorkArea.Append(itemSequence)
                                    stbWorkArea.Append(""" itemSeq=""")
                                    stbWorkArea.Append(itemSequence)
                                    stbWorkArea.Append(""" style=""position:absolute;word-wrap:break-word;z-index:10;top:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                    stbWorkArea.Append("px;left:")
                                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                    stbWorkArea.Append("px;")
                                    stbWorkArea.Append("overflow:hidden;")
                                    If (intTHeight > 0) Then
                                        stbWorkArea.Append("height:")
                                        stbWorkArea.Append(intTHeight)
                                        stbWorkArea.Append("px;")
                                    End If
                                    If (intTWidth > 0) Then
                                        stbWorkArea.Append("width:")
                                        stbWorkArea.Append(intTWidth)
                                        stbWorkArea.Append("px;")
                                    End If
                                    Select Case strTextAlign
                                        Case "0"
                                            stbWorkArea.Append("text-align:left;")
                                        Case "1"
                                            stbWorkArea.Append("text-align:right;")
                                        Case "2"
                                            stbWorkArea.Append("text-align:center;")
                                    End Select
                                    stbWorkArea.Append(""""c) '  We close this below for non-active screen droptargets
                                    If (intTabIndex >= 0) Then
                                        stbWorkArea.Append(" tabindex=""0""")
                                    End If
                                    ' A zero or missing group size marks the target for automatic
                                    ' height or width instead of writing a fixed dimension.
                                    If (intTHeight <= 0) Then
                                        stbWorkArea.Append(" autoHeight=""1""")
                                    End If
                                    If (intTWidth <= 0) Then
                                        stbWorkArea.Append(" autoWidth=""1""")
                                    End If
                                    If Not String.IsNullOrEmpty(strAltText) Then
                                        stbWorkArea.Append(" title=""")
                                        stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                        stbWorkArea.Append(""""c)
                                    End If
                                    ' In ReadSpeaker mode the drop target is exposed with the
                                    ' combobox role.
                                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                                        stbWorkArea.Append(" role=""combobox""")
                                    End If
                                    stbWorkArea.Append(">")
                                Case "ActiveScreen"
                                    '----------------------------------------
                                    'Render targets on work area
                                    '----------------------------------------
                                    Dim strInitialValue As String = VELTADORUtility.GetAttributeValue(ctl, "InitialValue")
                                    ' Min and Max come from the group. UpDown passes them to its
                                    ' number input, and ListBox uses Max to decide on multiple
                                    ' selection.
                                    Dim strMin As String = VELTADORUtility.GetElementValue(elmGroup, "Min")
                                    Dim strMax As String = VELTADORUtility.GetElementValue(elmGroup, "Max")
                                    Select Case strControlType
                                        Case "DropTarget"
                                            ' ActiveScreen drop targets write the group's size
                                            ' strings directly as height and width, with no auto
                                            ' markers. Each one adds one to the answer count after
                                            ' its tag is closed.
                                            stbWorkArea.Append("<div value=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                            stbWorkArea.Append(""" group=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                            stbWorkArea.Append(""" class=""ITSDroppable"" id=""veltadorDrop")
                                            stbWorkArea.Append(strAnswerValue)
                                            stbWorkArea.Append("-")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" itemSeq=""")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" style=""position:absolute;word-wrap:break-word;z-index:10;top:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            stbWorkArea.Append("px;left:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                            stbWorkArea.Append("px;height:")
                                            stbWorkArea.Append(VELTADORUtility.GetElementValue(elmGroup, "ItemHeight", "0"))
                                            stbWorkArea.Append("px;width:")
                                            stbWorkArea.Append(VELTADORUtility.GetElementValue(elmGroup, "ItemWidth", "0"))
                                            stbWorkArea.Append("px;")
                                            stbWorkArea.Append(""""c) 'We close this below

                                            If (intTabIndex >= 0) Then
                                                stbWorkArea.Append(" tabindex=""0""")
                                            End If

                                            If Not String.IsNullOrEmpty(strAltText) Then
                                                stbWorkArea.Append(" title=""")
                                                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                                stbWorkArea.Append(""""c)
                                            End If
                                            stbWorkArea.Append(">")
                                            mintWorkAreaItemAnswerCount += 1


                                        Case "ComboBox"
                                            mintWorkAreaItemAnswerCount += 1
                                            ' The wrapper's height is fixed at 18 pixels whatever
                                            ' Height the target has; its position and width come
                                            ' from the target.
                                            stbWorkArea.Append("<div class=""ITSSelect"" style=""position:absolute;z-index:10;top:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            stbWorkArea.Append("px;left:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                            stbWorkArea.Append("px;width:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                                            stbWorkArea.Append("px;height:")
                                            '-------------------------------------------------------------
                                            stbWorkArea.Append("18")
                                            stbWorkArea.Append("px;"">" + _
                                                               "<select class=""ITSSelections"" id=""veltadorSelections")
                                            stbWorkArea.Append(strAnswerValue)
                                            stbWorkArea.Append("-")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" name=""veltadorSelections")
                                            stbWorkArea.Append(strAnswerValue)
                                            stbWorkArea.Append("-")
                                            stbWorkArea.Append(itemSequence)

                                            If Not String.IsNullOrEmpty(strAltText) Then
                                                stbWorkArea.Append(""" title=""")
                                                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                            End If

                                            stbWorkArea.Append(""" itemSeq=""")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" answerValue=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))

                                            ' A non-empty InitialValue writes the %initialValue%
                                            ' marker into the select tag. The marker is resolved
                                            ' once the options show whether anything is selected.
                                            If Not String.IsNullOrEmpty(strInitialValue) Then
                                                stbWorkArea.Append(""" initialValue=""")
                                                stbWorkArea.Append("%initialValue%")
                                            End If
                                            stbWorkArea.Append(""">")

                                            ' With no saved answers, the InitialValue list is used
                                            ' instead. Each comma-separated entry is prefixed with
                                            ' the target's answer value, so target T1 with
                                            ' InitialValue "B,C" gives T1B and T1C, the combined
                                            ' form the option test below compares against.
                                            Dim selectedAnswers As String() = itemAnswers

                                            If (selectedAnswers Is Nothing OrElse selectedAnswers.Length = 0) Then
                                                If (String.IsNullOrEmpty(strInitialValue) = False) Then
                                                    selectedAnswers = strInitialValue.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                                                    For index As Integer = 0 To selectedAnswers.Length - 1
                                                        selectedAnswers(index) = strAnswerValue + selectedAnswers(index)
                                                    Next
                                                End If
                                            End If


                                            If Not sourceAreaXml Is Nothing Then
                                                '-------------------------------------------------------------
                                                Dim nodChoices As XmlNodeList = sourceAreaXml.DocumentElement.SelectNodes("Sources/Source[@GroupNumber=""" & strGroupNumber & """]")

                                                Dim selectedOptionFound As Boolean = False
                                                ' A hidden, disabled, empty option comes first. Its
                                                ' %hiddenOptionSelected% marker decides whether this
                                                ' empty option starts out selected.
                                                stbWorkArea.Append("<option hidden disabled value%hiddenOptionSelected%></option>") 'Add hidden disabled option
                                                For Each elmChoice As XmlElement In nodChoices
                                                    Dim strChoiceText As String = VELTADORUtility.GetElementValue(elmChoice, "SourceAnswerValue")
                                                    Dim strNewLine As String = String.Empty

                                                    ' Options are matched on the target value joined
                                                    ' with the source value: choice B under target T1 is
                                                    ' selected when T1B is among the answers. The
                                                    ' option's own value attribute is just B.
                                                    Dim answerValue As String = strAnswerValue & strChoiceText
                                                    If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                                        strNewLine = answerValue & ": "
                                                    End If
                                                    stbWorkArea.Append("<option value=""")
                                                    stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strChoiceText))
                                                    If (Not selectedAnswers Is Nothing AndAlso Array.IndexOf(selectedAnswers, answerValue) >= 0) Then

                                                        ' Writes selected="selected" and records that a real
                                                        ' option matched.
                                                        stbWorkArea.Append("""" + " selected=""selected")
                                                        ' mark hidden disabled option as not selected
                                                        selectedOptionFound = True
                                                    End If
                                                    stbWorkArea.Append(""">")
                                                    stbWorkArea.Append(strNewLine + ScrambleText(VELTADORUtility.GetElementValue(elmChoice, "Text")))
                                                    stbWorkArea.Append("</option>")
                                                    stbWorkArea.Append(Utility.NewLine)
                                                Next

                                                If (Not selectedOptionFound) Then ' select hidden, disabled, empty option
                                                    ' The markers are resolved right after this
                                                    ' control's options, so Replace, which scans the
                                                    ' whole builder, only meets this control's markers.
                                                    ' With no match, the empty option is selected and
                                                    ' initialValue is blanked; otherwise initialValue
                                                    ' keeps the authored string.
                                                    stbWorkArea.Replace("%initialValue%", "")
                                                    stbWorkArea.Replace("%hiddenOptionSelected%", " selected")
                                                Else
                                                    stbWorkArea.Replace("%initialValue%", strInitialValue)
                                                    stbWorkArea.Replace("%hiddenOptionSelected%", "")
                                                End If
                                            End If

                                            stbWorkArea.Append("</select>")
                                            ' The script targets every .ITSSelections element on
                                            ' the page, so one line covers all ComboBoxes. The
                                            ' flag keeps it to that one line, with readOnly passed
                                            ' when the page is read-only.
                                            If Not blnAddedProgKeyWordText Then
                                                If Not blnIsReadOnly Then
                                                    jQueryOnReadyScript.Append("$("".ITSSelections"").customSelect();")
                                                Else
                                                    jQueryOnReadyScript.Append("$("".ITSSelections"").customSelect({readOnly: true});")
                                                End If
                                                blnAddedProgKeyWordText = True
                                            End If

                                        Case "ListBox", "UpDown"
                                            mintWorkAreaItemAnswerCount += 1
                                            stbWorkArea.Append("<div answerValue=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                            ' An UpDown shows its InitialValue as the value
                                            ' attribute. Both ListBox and UpDown also keep a
                                            ' non-empty InitialValue as initialValue.
                                            If (strControlType.Equals("UpDown", StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(strInitialValue)) Then
                                                stbWorkArea.Append(""" value=""")
                                                stbWorkArea.Append(strInitialValue)
                                            End If
                                            If Not String.IsNullOrEmpty(strInitialValue) Then
                                                stbWorkArea.Append(""" initialValue=""")
                                                stbWorkArea.Append(strInitialValue)
                                            End If
                                            ' The id is veltador, the control type, the answer
                                            ' value, a hyphen and itemSequence, for example
                                            ' veltadorListBoxT3-1. This is the selector the jqx
                                            ' scripts below use.
                                            stbWorkArea.Append(""" group=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                            stbWorkArea.Append(""" class=""ITS")
                                            stbWorkArea.Append(strControlType)
                                            stbWorkArea.Append(""" id=""veltador")
                                            stbWorkArea.Append(strControlType)
                                            stbWorkArea.Append(strAnswerValue)
                                            stbWorkArea.Append("-")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" itemSeq=""")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append(""" style=""position:absolute;z-index:10;top:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            stbWorkArea.Append("px;left:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                            stbWorkArea.Append("px;")
                                            stbWorkArea.Append("""")
                                            ' Only a ListBox gets tabindex here; the UpDown div
                                            ' receives no tabindex in this markup.
                                            If (intTabIndex >= 0 AndAlso strControlType.Equals("ListBox", StringComparison.Ordinal)) Then
                                                stbWorkArea.Append(" tabindex=""0""")
                                            End If
                                            If Not String.IsNullOrEmpty(strAltText) Then
                                                stbWorkArea.Append(" title=""")
                                                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                                stbWorkArea.Append("""")
                                            End If
                                            stbWorkArea.Append(">")

                                            ' sbSources collects the ListBox data as
                                            ' comma-separated objects with encoded text and value.
                                            ' For target T3 in preview, the text of choice B
                                            ' starts with "T3B: ".
                                            Dim sbSources As StringBuilder = New StringBuilder()

                                            If (strControlType = "ListBox" AndAlso Not sourceAreaXml Is Nothing) Then
                                                For Each elmChoice As XmlElement In sourceAreaXml.DocumentElement.SelectNodes("Sources/Source[@GroupNumber=""" + strGroupNumber + """]")
                                                    Dim strChoiceText As String = VELTADORUtility.GetElementValue(elmChoice, "SourceAnswerValue")
                                                    Dim strNewLine As String = String.Empty

                                                    If (sbSources.Length > 0) Then
                                                        sbSources.Append(",")
                                                    End If
                                                    sbSources.Append("{text: decodeURIComponent(""")
                                                    If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                                        strNewLine = strAnswerValue + strChoiceText & ": "
                                                    End If
                                                    ' Text and value are both passed through
                                                    ' Utility.EncodeURIComponent and wrapped in
                                                    ' decodeURIComponent, the same pattern as the prompt
                                                    ' variables.
                                                    sbSources.Append(Utility.EncodeURIComponent(strNewLine & ScrambleText(VELTADORUtility.GetElementValue(elmChoice, "Text", ""))))
                                                    sbSources.Append(""")")
                                                    sbSources.Append(", value: decodeURIComponent(""")
                                                    sbSources.Append(Utility.EncodeURIComponent(strChoiceText))
                                                    sbSources.Append(""")}")
                                                Next
                                            End If


                                            Select Case strControlType
                                                Case "ListBox"
                                                    jQueryOnReadyScript.Append("$(""#veltadorListBox")
                                                    jQueryOnReadyScript.Append(strAnswerValue)
                                                    jQueryOnReadyScript.Append("-")
                                                    jQueryOnReadyScript.Append(itemSequence)
                                                    jQueryOnReadyScript.Append(""").jqxListBox({ source: [")
                                                    jQueryOnReadyScript.Append(sbSources)
                                                    jQueryOnReadyScript.Append("], itemHeight:16, displayMember: ""text"", valueMember: ""value"", width: """)
                                                    ' The jqxListBox is two pixels wider than the
                                                    ' authored width, so Width 150 gives "152". Height
                                                    ' is passed as written.
                                                    jQueryOnReadyScript.Append(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Width", "0")) + 2)
                                                    jQueryOnReadyScript.Append(""", height: """)
                                                    jQueryOnReadyScript.Append(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                                                    jQueryOnReadyScript.Append("""")
                                                    If (blnIsReadOnly) Then
                                                        jQueryOnReadyScript.Append(", disabled: true")
                                                    End If
                                                    ' Multiple selection is enabled only when Max is
                                                    ' numeric and greater than 1.
                                                    If (Utility.IsStringNumeric(strMax) AndAlso Convert.ToInt32(strMax) > 1) Then
                                                        jQueryOnReadyScript.Append(", multipleextended:true")
                                                    End If
                                                    jQueryOnReadyScript.Append("});")
                                                    jQueryOnReadyScript.Append(Utility.NewLine)

                                                    ' The same fallback as the ComboBox: with no
                                                    ' answers, InitialValue is turned into prefixed
                                                    ' values.
                                                    Dim selectedAnswers As String() = itemAnswers

                                                    If (selectedAnswers Is Nothing OrElse selectedAnswers.Length = 0) Then
                                                        If (String.IsNullOrEmpty(strInitialValue) = False) Then
                                                            selectedAnswers = strInitialValue.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                                                            For index As Integer = 0 To selectedAnswers.Length - 1
                                                                selectedAnswers(index) = strAnswerValue + selectedAnswers(index)
                                                            Next
                                                        End If
                                                    End If

                                                    ' Each answer that starts with the target's answer
                                                    ' value is treated as one of its choices. The prefix
                                                    ' is cut off to get the item value, so T3B selects
                                                    ' the item whose value is B.
                                                    If (Not selectedAnswers Is Nothing AndAlso selectedAnswers.Length > 0) Then
                                                        For Each strListboxValue As String In selectedAnswers
                                                            If (strListboxValue.StartsWith(strAnswerValue, StringComparison.Ordinal)) Then
                                                                jQueryOnReadyScript.Append("$(""#veltadorListBox")
                                                                jQueryOnReadyScript.Append(strAnswerValue)
                                                                jQueryOnReadyScript.Append("-")
                                                                jQueryOnReadyScript.Append(itemSequence)
                                                                jQueryOnReadyScript.Append(""").jqxListBox(""selectItem"", $(""#veltadorListBox")
                                                                jQueryOnReadyScript.Append(strAnswerValue)
                                                                jQueryOnReadyScript.Append("-")
                                                                jQueryOnReadyScript.Append(itemSequence)
                                                                jQueryOnReadyScript.Append(""").jqxListBox(""getItemByValue"", """)
                                                                jQueryOnReadyScript.Append(strListboxValue.Substring(strAnswerValue.Length))
                                                                jQueryOnReadyScript.Append("""));")
                                                                jQueryOnReadyScript.Append(Utility.NewLine)
                                                            End If
                                                        Next
                                                    End If

                                                Case "UpDown"
                                                    ' The number input allows no decimal digits. Min and
                                                    ' Max are inserted as raw text when present, and a
                                                    ' read-only page disables the input.
                                                    jQueryOnReadyScript.Append("$(""#veltadorUpDown")
                                                    jQueryOnReadyScript.Append(strAnswerValue)
                                                    jQueryOnReadyScript.Append("-")
                                                    jQueryOnReadyScript.Append(itemSequence)
                                                    jQueryOnReadyScript.Append(""").jqxNumberInput({ width: """)
                                                    jQueryOnReadyScript.Append(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                                                    jQueryOnReadyScript.Append(""", height:  """)
                                                    jQueryOnReadyScript.Append(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                                                    jQueryOnReadyScript.Append("""")
                                                    jQueryOnReadyScript.Append(", spinMode: ""simple"", inputMode: ""simple"", spinButtons: true, textAlign: ""left"", decimalDigits: 0")
                                                    If Not String.IsNullOrEmpty(strMin) Then
                                                        jQueryOnReadyScript.Append(", min:")
                                                        jQueryOnReadyScript.Append(strMin)
                                                    End If
                                                    If Not String.IsNullOrEmpty(strMax) Then
                                                        jQueryOnReadyScript.Append(", max:")
                                                        jQueryOnReadyScript.Append(strMax)
                                                    End If
                                                    If (blnIsReadOnly) Then
                                                        jQueryOnReadyScript.Append(", disabled: true")
                                                    End If
                                                    jQueryOnReadyScript.Append("})")
                                                    jQueryOnReadyScript.Append(";")
                                                    jQueryOnReadyScript.Append(Utility.NewLine)
                                                    ' When alt text exists, it becomes the aria-label of
                                                    ' the input inside the widget, decoded in the
                                                    ' browser.
                                                    If Not String.IsNullOrEmpty(strAltText) Then
                                                        jQueryOnReadyScript.Append("$(""#veltadorUpDown")
                                                        jQueryOnReadyScript.Append(strAnswerValue)
                                                        jQueryOnReadyScript.Append("-")
                                                        jQueryOnReadyScript.Append(itemSequence)
                                                        jQueryOnReadyScript.Append(""").find(""input, textarea"")")
                                                        jQueryOnReadyScript.Append(".attr(""aria-label"", decodeURIComponent(""")
                                                        jQueryOnReadyScript.Append(Utility.EncodeURIComponent(strAltText))
                                                        jQueryOnReadyScript.Append("""))")
                                                    End If
                                                    jQueryOnReadyScript.Append(";")

                                                    ' Only the first answer with this target's prefix
                                                    ' sets the value, and the loop then stops. The
                                                    ' prefix is removed, so for target T4 the answer
                                                    ' T412 sets 12. With no answers, the initial value
                                                    ' stays as written in the markup.
                                                    If Not itemAnswers Is Nothing AndAlso itemAnswers.Length > 0 Then
                                                        For Each strItemAnswer As String In itemAnswers
                                                            If (strItemAnswer.StartsWith(strAnswerValue, StringComparison.Ordinal)) Then
                                                                jQueryOnReadyScript.Append("$(""#veltadorUpDown")
                                                                jQueryOnReadyScript.Append(strAnswerValue)
                                                                jQueryOnReadyScript.Append("-")
                                                                jQueryOnReadyScript.Append(itemSequence)
                                                                jQueryOnReadyScript.Append(""").val(decodeURIComponent(""")
                                                                jQueryOnReadyScript.Append(Utility.EncodeURIComponent(strItemAnswer.Substring(strAnswerValue.Length)))
                                                                jQueryOnReadyScript.Append("""));")
                                                                jQueryOnReadyScript.Append(Utility.NewLine)
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                            End Select
                                        Case "CheckBox", "OptionBox"
                                            ' Check boxes and option boxes sit inside an
                                            ' absolutely positioned label, closed after the
                                            ' caption, so the group caption is part of the same
                                            ' label element as its input.
                                            stbWorkArea.Append("<label class=""ITS")
                                            stbWorkArea.Append(strControlType)
                                            stbWorkArea.Append("Label"" style=""position:absolute;display:block;z-index:10;top:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            stbWorkArea.Append("px;left:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                                            stbWorkArea.Append("px;height:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                                            stbWorkArea.Append("px;width:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                                            stbWorkArea.Append("px;"">")
                                    End Select

                                    Select Case strControlType
                                        Case "CheckBox"

                                            '----------------------------------------
                                            'Render targets on work area
                                            '----------------------------------------
                                            stbWorkArea.Append("<input class=""ITSCheckBox"" type=""checkbox"" style=""margin-left:0;"" group=""")
                                            ' tabindex is spliced into the attribute chain: the
                                            ' code closes the itemSeq quote and leaves tabindex's
                                            ' own value open, and the value attribute that follows
                                            ' closes it.
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                            stbWorkArea.Append(""" itemSeq=""")
                                            stbWorkArea.Append(itemSequence)
                                            If (intTabIndex >= 0) Then
                                                stbWorkArea.Append("""" + " tabindex=""0")
                                            End If
                                            stbWorkArea.Append(""" value=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                            stbWorkArea.Append(""" initialValue=""")
                                            stbWorkArea.Append(strInitialValue)
                                            stbWorkArea.Append(""""c) 'We close this below

                                            If Not String.IsNullOrEmpty(strAltText) Then
                                                stbWorkArea.Append(" title=""")
                                                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                                stbWorkArea.Append(""""c)
                                            End If

                                            If (blnIsReadOnly) Then
                                                stbWorkArea.Append(" disabled")
                                            End If

                                            'with the input option types (checkboxes, radiobuttons), need to add the "checked" property if: in itemAnswers is specified and contains current value OR
                                            '  itemAnswers not specified and Initial value is '1'
                                            If ((Not itemAnswers Is Nothing) AndAlso (itemAnswers.Length > 0) AndAlso (Array.IndexOf(itemAnswers, strAnswerValue) >= 0)) OrElse _
                                                    ((itemAnswers Is Nothing OrElse itemAnswers.Length = 0) AndAlso (strInitialValue = "1")) _
                                                    Then
                                                ' checked is added when answers exist and contain
                                                ' this value, or when there are no answers and
                                                ' InitialValue is "1". With answers ["X"], a box
                                                ' with value Y stays unchecked even if its
                                                ' InitialValue is "1".
                                                stbWorkArea.Append(" checked")
                                            End If
                                            stbWorkArea.Append(" />")

                                            If Not arrTargetLabelAreas.Contains(strGroupNumber) Then
                                                ' The answer count grows once per group, not per
                                                ' box: three boxes in group 2 add one.
                                                arrTargetLabelAreas.Add(strGroupNumber)
                                                mintWorkAreaItemAnswerCount += 1
                                            End If

                                        Case "OptionBox"
                                            '----------------------------------------
                                            'Render targets on work area
                                            '----------------------------------------
                                            stbWorkArea.Append("<input class=""ITSOptionBox"" style=""margin-left:0;"" type=""radio"" group=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                            ' The radio name is OB plus itemSequence and the
                                            ' group, for example OB4-2. Buttons of one group then
                                            ' exclude each other, and groups in other items stay
                                            ' separate.
                                            stbWorkArea.Append(""" name=""OB")
                                            stbWorkArea.Append(itemSequence)
                                            stbWorkArea.Append("-")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strGroupNumber))
                                            stbWorkArea.Append(""" itemSeq=""")
                                            stbWorkArea.Append(itemSequence)
                                            If (intTabIndex >= 0) Then
                                                stbWorkArea.Append("""" + " tabindex=""0")
                                            End If
                                            stbWorkArea.Append(""" value=""")
                                            stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAnswerValue))
                                            stbWorkArea.Append(""" initialValue=""")
                                            stbWorkArea.Append(strInitialValue)
                                            If Not String.IsNullOrEmpty(strAltText) Then
                                                stbWorkArea.Append(""""c + " title=""")
                                                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(strAltText))
                                            End If
                                            stbWorkArea.Append(""""c) 'We close this below
                                            If (blnIsReadOnly) Then
                                                stbWorkArea.Append(" disabled")
                                            End If
                                            'with the input option types (checkboxes, radiobuttons), need to add the "checked" property if: in itemAnswers is specified and contains current value OR
                                            '  itemAnswers not specified and Initial value is '1'
                                            If (Not itemAnswers Is Nothing) AndAlso (itemAnswers.Length > 0) AndAlso (Array.IndexOf(itemAnswers, strAnswerValue) >= 0) OrElse _
                                                    ((itemAnswers Is Nothing OrElse itemAnswers.Length = 0) AndAlso strInitialValue = "1") Then
                                                stbWorkArea.Append(" checked")
                                            End If

                                            stbWorkArea.Append(" />")

                                            If Not arrTargetLabelAreas.Contains(strGroupNumber) Then
                                                arrTargetLabelAreas.Add(strGroupNumber)
                                                mintWorkAreaItemAnswerCount += 1
                                            End If

                                    End Select
                            End Select

                            ' In preview, the answer value is shown after the control, with a
                            ' class per type. ActiveArea adds nothing because its area start tag
                            ' is still open here, and UpDown gets its own positioned span after
                            ' its div instead.
                            If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                Select Case itemType
                                    Case "ActiveArea"
                                    Case "HotArea"
                                        stbWorkArea.Append("<span class=""ITSHotAreaOptionLabel"">")
                                        stbWorkArea.Append(strAnswerValue)
                                        stbWorkArea.Append("</span>")
                                    Case "DragDrop"
                                        stbWorkArea.Append("<span class=""ITSDropOptionLabel"">")
                                        stbWorkArea.Append(strAnswerValue)
                                        stbWorkArea.Append("</span>")
                                    Case "ActiveScreen"
                                        Select Case strControlType
                                            Case "DropTarget"
                                                stbWorkArea.Append("<span class=""ITSActiveDropOptionLabel"">")
                                                stbWorkArea.Append(strAnswerValue)
                                                stbWorkArea.Append("</span>")
                                            Case "UpDown"
                                            Case Else
                                                stbWorkArea.Append("<span class=""ITSActiveScreenOptionLabel"">")
                                                stbWorkArea.Append(strAnswerValue)
                                                stbWorkArea.Append("</span>")
                                        End Select

                                End Select
                            End If

                            ' The group caption follows every non-ActiveArea target, inside its
                            ' still-open element. ActiveArea is excluded because its area tag is
                            ' not yet closed.
                            If strTText.Length > 0 AndAlso Not itemType.Equals("ActiveArea", StringComparison.Ordinal) Then
                                stbWorkArea.Append(strTText)
                            End If

                            ' Each branch closes what the target opened: the area start tag for
                            ' ActiveArea, the div for DragDrop and HotArea, the label for check
                            ' and option boxes, and the div for every other ActiveScreen control,
                            ' including the ComboBox wrapper.
                            Select Case itemType
                                Case "ActiveArea"
                                    stbWorkArea.Append(">")
                                    stbWorkArea.Append(Utility.NewLine)
                                Case "DragDrop", "HotArea"
                                    stbWorkArea.Append("</div>")
                                    stbWorkArea.Append(Utility.NewLine)
                                Case "ActiveScreen"
                                    If (strControlType = "CheckBox" OrElse strControlType = "OptionBox") Then
                                        stbWorkArea.Append("</label>")
                                        stbWorkArea.Append(Utility.NewLine)
                                    ElseIf (strControlType = "UpDown") Then
                                        stbWorkArea.Append("</div>")
                                        stbWorkArea.Append(Utility.NewLine)
                                        ' The UpDown value label sits just to the right of the
                                        ' control: Left 100 with Width 60 places it at 160px.
                                        If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                            stbWorkArea.Append("<span class=""ITSActiveUpDownOptionLabel"" style=""position:absolute;top:")
                                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                                            stbWorkArea.Append("px;left:")
                                            stbWorkArea.Append((Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Left", "0")) _
                                                              + Convert.ToInt32(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))))
                                            stbWorkArea.Append("px;"">")
                                            stbWorkArea.Append(strAnswerValue)
                                            stbWorkArea.Append("</span>")
                                        End If
                                    Else
                                        stbWorkArea.Append("</div>")
                                        stbWorkArea.Append(Utility.NewLine)
                                    End If
                            End Select
                        Case "Label"
                            '----------------------------------------
                            'Render Labels on work area
                            '----------------------------------------

                            Select Case itemType
                                Case "ActiveArea"
                                    ' Labels carry imgindex, a bare labeldiv attribute and a class
                                    ' per item type. At z-index 5 they sit between the image (1)
                                    ' and the targets (10).
                                    stbWorkArea.Append("<div class=""ITSActiveAreaLabel"" imgindex=""")
                                Case "HotArea"
                                    stbWorkArea.Append("<div class=""ITSHotAreaLabel"" imgindex=""")
                                Case "DragDrop"
                                    stbWorkArea.Append("<div class=""ITSDragDropLabel"" imgindex=""")
                                Case "ActiveScreen"
                                    stbWorkArea.Append("<div class=""ITSActiveScreenLabel"" imgindex=""")
                            End Select

                            stbWorkArea.Append(imageCount)
                            stbWorkArea.Append(""" labeldiv style=""position:absolute;z-index:5;top:")
                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Top", "0"))
                            stbWorkArea.Append("px;left:")
                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Left", "0"))
                            stbWorkArea.Append("px;height:")
                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Height", "0"))
                            stbWorkArea.Append("px;width:")
                            stbWorkArea.Append(VELTADORUtility.GetAttributeValue(ctl, "Width", "0"))
                            stbWorkArea.Append("px;""")
                            ' Focusable labels get the ids veltadorLabel1, veltadorLabel2 and so
                            ' on, counted across the whole call, and each one labels itself
                            ' through aria-labelledby.
                            If (intTabIndex >= 0) Then
                                intProgKeywordTabIndex += 1
                                stbWorkArea.Append(" role=""region"" tabindex=""0""")
                                stbWorkArea.Append(" id=""veltadorLabel")
                                stbWorkArea.Append(intProgKeywordTabIndex)
                                stbWorkArea.Append(""" aria-labelledby=""")
                                stbWorkArea.Append("veltadorLabel")
                                stbWorkArea.Append(intProgKeywordTabIndex)
                                stbWorkArea.Append(""""c)
                            End If
                            stbWorkArea.Append(">")
                            ' Label text comes from the Text element through ScrambleText and is
                            ' written as returned.
                            stbWorkArea.Append(ScrambleText(VELTADORUtility.GetElementValue(ctl, "Text", "")))
                            stbWorkArea.Append("</div>")
                            stbWorkArea.Append(Utility.NewLine)

                    End Select

                Next
                ' Closes the fieldset still open after the last control.
                If Not String.IsNullOrEmpty(strGroupText) Then
                    stbWorkArea.Append("</fieldset>")
                End If

                Select Case itemType
                    Case "ActiveArea"
                        ' ActiveArea now writes its highlight and select settings, its areas and
                        ' its groups as script. The settings and areas go to msbHeaderVariables,
                        ' while the group data goes to scriptVariables.
                        stbWorkArea.Append("</map>")
                        stbWorkArea.Append(Utility.NewLine)

                        '-----------------------------------------------------------------------------------
                        ' Render Targets as an ActionArea collection and get the render settings.
                        '-----------------------------------------------------------------------------------
                        Dim elmHighlight As XmlElement = CType(workAreaXml.DocumentElement.SelectSingleNode("Render/Highlight"), XmlElement)
                        Dim elmSelect As XmlElement = CType(workAreaXml.DocumentElement.SelectSingleNode("Render/Select"), XmlElement)
                        Dim strSeparator As String = ""
                        ' The fallback arguments give fade on with duration 150, fill off, and
                        ' stroke on with colour AA8F00, opacity 1 and width 3. The fill colour,
                        ' mask and opacity entries are added only when Fill is "1".
                        msbHeaderVariables.Append("var veltadorAARenderHighlight = {")
                        If VELTADORUtility.GetAttributeValue(elmHighlight, "Fade", "1").Equals("1", StringComparison.Ordinal) Then
                            Utility.AppendWithSeparator(msbHeaderVariables, "fade:true", strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fadeDuration:{0}", VELTADORUtility.GetAttributeValue(elmHighlight, "FadeDuration", "150")), strSeparator)
                        Else
                            Utility.AppendWithSeparator(msbHeaderVariables, "fade:false", strSeparator)
                        End If
                        If VELTADORUtility.GetAttributeValue(elmHighlight, "Fill", "0").Equals("1", StringComparison.Ordinal) Then
                            Utility.AppendWithSeparator(msbHeaderVariables, "fill:true", strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillColor:""{0}""", VELTADORUtility.GetAttributeValue(elmHighlight, "FillColor", "000000")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillColorMask:""{0}""", VELTADORUtility.GetAttributeValue(elmHighlight, "FillColorMask", "FFFFFF")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillOpacity:{0}", VELTADORUtility.GetAttributeValue(elmHighlight, "FillOpacity", "0.5")), strSeparator)
                        Else
                            Utility.AppendWithSeparator(msbHeaderVariables, "fill:false", strSeparator)
                        End If
                        If VELTADORUtility.GetAttributeValue(elmHighlight, "Stroke", "1").Equals("1", StringComparison.Ordinal) Then
                            Utility.AppendWithSeparator(msbHeaderVariables, "stroke:true", strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeColor:""{0}""", VELTADORUtility.GetAttributeValue(elmHighlight, "StrokeColor", "AA8F00")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeOpacity:{0}", VELTADORUtility.GetAttributeValue(elmHighlight, "StrokeOpacity", "1")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeWidth:{0}", VELTADORUtility.GetAttributeValue(elmHighlight, "StrokeWidth", "3")), strSeparator)
                        Else
                            Utility.AppendWithSeparator(msbHeaderVariables, "stroke:false", strSeparator)
                        End If
                        ' An alternate image goes through the same prefix stripping and URL choice
                        ' as other images. Its result is kept as a string and emitted as an
                        ' encoded argument to decodeURIComponent. With protocol parsing ignored,
                        ' the authored value is used unchanged, prefix included.
                        Dim strAltImg As String = VELTADORUtility.GetAttributeValue(elmHighlight, "AltImage", "")
                        If (Not String.IsNullOrEmpty(strAltImg)) Then
                            If (Not IgnoreITSProtocolParsing) Then
                                If (strAltImg.StartsWith("its://", StringComparison.Ordinal)) Then
                                    strAltImg = strAltImg.Substring(6).Replace("\"c, "/"c)
                                End If

                                If Not BuildGenerate.Scramble Then
                                    VELTADORUtility.SplitURID(strAltImg, strStorageAppName, strParameters)
                                    mobjStorage.GetMediaAttribute(strAltImg, mstrLanguage, blnMediaIsSecure)
                                    Dim sblUrl As StringBuilder = New StringBuilder()
                                    If (mobjStorage.CachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnMediaIsSecure = True) Then
                                        sblUrl.Append(mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() + "&AUC=1", strStorageAppName, FormID, ContainerVersion, ""))
                                    Else
                                        sblUrl.Append(mobjStorage.GetMediaUrl(mstrLanguage, Me.GetQueryStringData(), strStorageAppName, FormID, ContainerVersion, ""))
                                    End If
                                    If (mobjStorage.CachingSecurity <> Storage.IStorage.EnumCachingSecurity.High) Then
                                        sblUrl.Append(strParameters)
                                    Else
                                        sblUrl.Append("%securedlink ")
                                        sblUrl.Append(strParameters)
                                        sblUrl.Append("%")
                                        mblnHasSecuredLinks = True
                                    End If
                                    strAltImg = sblUrl.ToString()
                                Else
                                    ' In Scramble mode, the work area image height and width are
                                    ' passed to GetScrambleImgUrl, not any size of the alternate
                                    ' image.
                                    strAltImg = GetScrambleImgUrl(intImageHeight.ToString, intImageWidth.ToString, "", "White", "2", "Arial", "8", "Black", "Black", "middle", "center", "horizontal")
                                End If
                            End If
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("altImage:decodeURIComponent(""{0}"")", Utility.EncodeURIComponent(strAltImg)), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("altImageOpacity:{0}", VELTADORUtility.GetAttributeValue(elmHighlight, "AltImageOpacity", "0.7")), strSeparator)
                        End If

                        msbHeaderVariables.Append("};")
                        msbHeaderVariables.Append(Utility.NewLine)

                        ' strSeparator is cleared before the second object literal, so that
                        ' object's entries start fresh.
                        strSeparator = ""
                        msbHeaderVariables.Append("var veltadorAARenderSelect = {")
                        If VELTADORUtility.GetAttributeValue(elmSelect, "Fill", "0").Equals("1", StringComparison.Ordinal) Then
                            Utility.AppendWithSeparator(msbHeaderVariables, "fill:true", strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillColor:""{0}""", VELTADORUtility.GetAttributeValue(elmSelect, "FillColor", "000000")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillColorMask:""{0}""", VELTADORUtility.GetAttributeValue(elmSelect, "FillColorMask", "FFFFFF")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("fillOpacity:{0}", VELTADORUtility.GetAttributeValue(elmSelect, "FillOpacity", "0.5")), strSeparator)
                        Else
                            Utility.AppendWithSeparator(msbHeaderVariables, "fill:false", strSeparator)
                        End If
                        If VELTADORUtility.GetAttributeValue(elmSelect, "Stroke", "1").Equals("1", StringComparison.Ordinal) Then
                            Utility.AppendWithSeparator(msbHeaderVariables, "stroke:true", strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeColor:""{0}""", VELTADORUtility.GetAttributeValue(elmSelect, "StrokeColor", "AA8F00")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeOpacity:{0}", VELTADORUtility.GetAttributeValue(elmSelect, "StrokeOpacity", "1")), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("strokeWidth:{0}", VELTADORUtility.GetAttributeValue(elmSelect, "StrokeWidth", "3")), strSeparator)
                        Else
                            Utility.AppendWithSeparator(msbHeaderVariables, "stroke:false", strSeparator)
                        End If
                        strAltImg = VELTADORUtility.GetAttributeValue(elmSelect, "AltImage", "")
                        If (Not String.IsNullOrEmpty(strAltImg)) Then
                            If (Not IgnoreITSProtocolParsing) Then
                                If (strAltImg.StartsWith("its://", StringComparison.Ordinal)) Then
                                    strAltImg = strAltImg.Substring(6).Replace("\"c, "/"c)
                                End If

                                If Not BuildGenerate.Scramble Then
                                    VELTADORUtility.SplitURID(strAltImg, strStorageAppName, strParameters)
                                    mobjStorage.GetMediaAttribute(strAltImg, mstrLanguage, blnMediaIsSecure)
                                    Dim sblUrl As StringBuilder = New StringBuilder()
                                    If (mobjStorage.CachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnMediaIsSecure = True) Then
                                        sblUrl.Append(mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() + "&AUC=1", strStorageAppName, FormID, ContainerVersion, ""))
                                    Else
                                        sblUrl.Append(mobjStorage.GetMediaUrl(mstrLanguage, Me.GetQueryStringData(), strStorageAppName, FormID, ContainerVersion, ""))
                                    End If
                                    If (mobjStorage.CachingSecurity <> Storage.IStorage.EnumCachingSecurity.High) Then
                                        sblUrl.Append(strParameters)
                                    Else
                                        sblUrl.Append("%securedlink ")
                                        sblUrl.Append(strParameters)
                                        sblUrl.Append("%")
                                        mblnHasSecuredLinks = True
                                    End If
                                    strAltImg = sblUrl.ToString()
                                Else
                                    strAltImg = GetScrambleImgUrl(intImageHeight.ToString, intImageWidth.ToString, "", "White", "2", "Arial", "8", "Black", "Black", "middle", "center", "horizontal")
                                End If
                            End If

                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("altImage:decodeURIComponent(""{0}"")", Utility.EncodeURIComponent(strAltImg)), strSeparator)
                            Utility.AppendWithSeparator(msbHeaderVariables, String.Format("altImageOpacity:{0}", VELTADORUtility.GetAttributeValue(elmSelect, "AltImageOpacity", "0.7")), strSeparator)
                        End If
                        msbHeaderVariables.Append("};")
                        msbHeaderVariables.Append(Utility.NewLine)

                        ' veltadorAAAreas is filled from actionAreaJS, and with no areas it is
                        ' written as an empty array.
                        msbHeaderVariables.Append("var veltadorAAAreas = [")
                        If (Not actionAreaJS Is Nothing) Then
                            msbHeaderVariables.Append(actionAreaJS)
                        End If

                        msbHeaderVariables.Append("];")
                        msbHeaderVariables.Append(Utility.NewLine)

                        '-----------------------------------------------------------------------------------
                        ' Render initial values for each group
                        '-----------------------------------------------------------------------------------
                        For Each elmGroup As XmlElement In groupsXml.DocumentElement.SelectNodes("Group")
                            ' This runs after the render loop, so each group's Selected count is
                            ' final. Group 1 of item 3 with two selected areas gives
                            ' veltadorAAGroups["1-3"] = {min:0, max:1, selected:2} with the
                            ' fallback Min and Max, and "1-3" is pushed onto veltadorAAGroupList.
                            Dim strGroupNumber As String = VELTADORUtility.GetElementValue(elmGroup, "GroupNumber")
                            scriptVariables.Append("veltadorAAGroups[""")
                            scriptVariables.Append(strGroupNumber)
                            scriptVariables.Append("-")
                            scriptVariables.Append(itemSequence)
                            scriptVariables.Append("""] = {min:")
                            scriptVariables.Append(VELTADORUtility.GetElementValue(elmGroup, "Min", "0"))
                            scriptVariables.Append(", max:")
                            scriptVariables.Append(VELTADORUtility.GetElementValue(elmGroup, "Max", "1"))
                            scriptVariables.Append(", selected:")
                            scriptVariables.Append(VELTADORUtility.GetAttributeValue(elmGroup, "Selected", "0"))
                            scriptVariables.Append("};")
                            scriptVariables.Append(Utility.NewLine)
                            scriptVariables.Append("veltadorAAGroupList.push(""")
                            scriptVariables.Append(strGroupNumber)
                            scriptVariables.Append("-")
                            scriptVariables.Append(itemSequence)
                            scriptVariables.Append(""");")
                            scriptVariables.Append(Utility.NewLine)
                        Next
                    Case "HotArea"
                        '-----------------------------------------------------------------------------------
                        ' Render initial values for each group
                        '-----------------------------------------------------------------------------------
                        For Each elmGroup As XmlElement In groupsXml.DocumentElement.SelectNodes("Group")
                            ' HotArea groups get the same min, max and selected values under the
                            ' names veltadorHAGroups and veltadorHAGroupList.
                            Dim strGroupNumber As String = VELTADORUtility.GetElementValue(elmGroup, "GroupNumber")
                            scriptVariables.Append("veltadorHAGroups[""")
                            scriptVariables.Append(strGroupNumber)
                            scriptVariables.Append("-")
                            scriptVariables.Append(itemSequence)
                            scriptVariables.Append("""] = {min:")
                            scriptVariables.Append(VELTADORUtility.GetElementValue(elmGroup, "Min", "0"))
                            scriptVariables.Append(", max:")
                            scriptVariables.Append(VELTADORUtility.GetElementValue(elmGroup, "Max", "1"))
                            scriptVariables.Append(", selected:")
                            scriptVariables.Append(VELTADORUtility.GetAttributeValue(elmGroup, "Selected", "0"))
                            scriptVariables.Append("};")
                            scriptVariables.Append(Utility.NewLine)
                            scriptVariables.Append("veltadorHAGroupList.push(""")
                            scriptVariables.Append(strGroupNumber)
                            scriptVariables.Append("-")
                            scriptVariables.Append(itemSequence)
                            scriptVariables.Append(""");")
                            scriptVariables.Append(Utility.NewLine)
                        Next
                End Select

                '----------------------------------------
                'End render target container
                '----------------------------------------
                stbWorkArea.Append("</div>")
                ' The closing tag just above ends ITSWorkAreaContainer.
                stbWorkArea.Append(Utility.NewLine)

                ' When alt text exists, a hidden text block the size of the container holds it,
                ' labelled through the fixed id ITSWorkAreaContainerTextLabel. In ReadSpeaker
                ' mode, the image's aria-labelledby points to this block.
                If (Not String.IsNullOrEmpty(strImageAltText)) Then
                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                        stbWorkArea.AppendFormat("<div id=""ITSWorkAreaContainerTextLabel"" style=""display:none;"">{0}</div>", strImageAltText)
                    Else
                        stbWorkArea.AppendFormat("<label id=""ITSWorkAreaContainerTextLabel"" for=""ITSWorkAreaContainerText"" style=""display:none;"">{0}</label>", strImageAltText)
                    End If
                    stbWorkArea.Append("<div id=""ITSWorkAreaContainerText")
                    stbWorkArea.Append(itemSequence)
                    stbWorkArea.Append(""" aria-labelledby=""ITSWorkAreaContainerTextLabel"" class=""ITSWorkAreaContainerText"" style=""display:none;margin:0 auto;overflow:hidden;position:relative;left:0px;top:0px;width:")
                    stbWorkArea.Append(intMaxWidth)
                    stbWorkArea.Append("px;height:")
                    stbWorkArea.Append(intMaxHeight)
                    stbWorkArea.Append("px;text-align:center;vertical-align:middle;background:")
                    stbWorkArea.Append(VELTADORUtility.GetAttributeValue(workAreaXml.DocumentElement, "BackColor"))
                    If ((TestOptions And (VELTADOR.Build.TestItemOptions.ReadSpeakerCompatible)) <> 0) Then
                        stbWorkArea.Append(";"">")
                    Else
                        stbWorkArea.Append(";"" role=""region"" tabindex=""0"">")
                    End If
                    stbWorkArea.Append(strImageAltText)
                    stbWorkArea.Append("</div>")
                    stbWorkArea.Append(Utility.NewLine)
                End If

                ' Closes ITSScrollingWorkArea.
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)

                ' The image number is used up only here, after the hot areas and labels have
                ' carried it. The next image written with this shared counter gets a new number.
                If (strImageName.Length > 0) Then
                    imageCount += 1
                End If


            Case "Programming"
                ' Programming has no heading, so the marker is removed. The language falls back to
                ' TSQL.
                stbWorkArea.Replace("%workareaheader%", "")
                Dim elmProgramming As XmlElement = CType(workAreaXml.DocumentElement.SelectSingleNode("Programming"), XmlElement)
                Dim initialValue As String = VELTADORUtility.GetElementValue(elmProgramming, "InitialValue")
                msbHeaderVariables.Append("var vProgrammingLanguage = """)
                msbHeaderVariables.Append(VELTADORUtility.GetAttributeValue(elmProgramming, "Language", "TSQL"))
                msbHeaderVariables.Append(""";")
                msbHeaderVariables.Append(Utility.NewLine)
                msbHeaderVariables.Append("var vKeywordLink = decodeURIComponent(""")
                ' Outside preview, or in review, vKeywordLink holds the Keywords element's text.
                ' In a plain preview it holds the element's full XML, or an empty Keywords element
                ' when there is none.
                If ((ItemPreviewMode = False) OrElse (ItemReviewMode = True)) Then
                    msbHeaderVariables.Append(Utility.EncodeURIComponent(VELTADORUtility.GetElementValue(elmProgramming, "Keywords", "")))
                Else
                    Dim elmKeywords As XmlElement = CType(elmProgramming.SelectSingleNode("Keywords"), XmlElement)
                    If Not elmKeywords Is Nothing Then
                        msbHeaderVariables.Append(Utility.EncodeURIComponent(elmKeywords.OuterXml))
                    Else
                        msbHeaderVariables.Append(Utility.EncodeURIComponent("<Keywords />"))
                    End If
                End If
                msbHeaderVariables.Append(""");")
                msbHeaderVariables.Append(Utility.NewLine)
                stbWorkArea.Append("<div role=""region"" class=""ITSProgramEntryArea"">")
                stbWorkArea.Append(Utility.NewLine)
                ' The textarea's name and id are R plus itemSequence, for example R5. It shows the
                ' saved answer when one exists and otherwise the initial value, HTML-encoded in
                ' both cases.
                stbWorkArea.Append("<textarea class=""ITSProgramEntry"" name=""R")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" id=""R")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" initialValue=""")
                stbWorkArea.Append(HttpUtility.HtmlAttributeEncode(initialValue))
                stbWorkArea.Append(""" itemSeq=""")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""">")
                If (Not String.IsNullOrEmpty(itemAnswer)) Then
                    stbWorkArea.Append(HttpUtility.HtmlEncode(itemAnswer))
                Else
                    stbWorkArea.Append(HttpUtility.HtmlEncode(initialValue))
                End If
                stbWorkArea.Append("</textarea>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSCheckSyntaxArea"" role=""region"">")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSCheckSyntaxAreaMsg"">")
                '-------------------------------------------------------------
                'Test to show default prompt
                '-------------------------------------------------------------
                stbWorkArea.Append(Me.GetVELTADORPrompt("prog-checksyntaxhelp", "Use the 'Check Syntax' button to verify your work. Any syntax or spelling errors will be reported by line and character position. You may check syntax as many time as needed."))

                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSCheckSyntaxAreaControl"">")
                stbWorkArea.Append(Utility.NewLine)
                ' The results div is focusable and starts with a non-breaking space. The
                ' dirty-flag div inside the button starts hidden.
                stbWorkArea.Append("<div tabindex=""0"" class=""ITSCheckSyntaxResults"">&nbsp;</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSCheckSyntaxButtonArea""><button class=""ITSCheckSyntaxButton"" itemSeq=""")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""">")
                stbWorkArea.Append(Me.GetVELTADORPrompt("prog-checksyntax", "Check Syntax"))
                stbWorkArea.Append("<div class=""ITSCheckSyntaxDirtyFlag"" style=""display:none;"" >!</div></button></div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
            Case "BuildList"
                '----------------------------------------
                'Build List
                '----------------------------------------
                stbWorkArea.Replace("%workareaheader%", "")
                '----------------------------------------
                'Render source list
                '----------------------------------------
                stbWorkArea.Append("<div class=""ITSListArea"" tabindex=""0"" role=""region"" style=""height:100%;float:left;overflow:hidden;"">")
                ' BuildList lays out four floated columns: the choice list, the left and right
                ' arrows, the answer list, then the up and down arrows.
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div id=""veltadorListAreaHeader")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" role=""heading"" class=""ITSListAreaHeader"" style=""width:100%;"">")
                stbWorkArea.Append(ScrambleText(VELTADORUtility.GetElementValue(workAreaXml.DocumentElement, "VELTADORListAreaHeading")))
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSScrollingListArea"" style=""overflow:auto;"">")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<ul class=""ITSBuildListItems ITSBuildListSource"" itemSeq=""")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""">")
                stbWorkArea.Append(Utility.NewLine)

                ' Choices already among the answers are left out of the source list, because the
                ' answer list below renders them. With no answers, every choice is listed here.
                Dim nodChoices As XmlNodeList = workAreaXml.DocumentElement.SelectNodes("Choices/Choice")
                Dim arrChoices As ArrayList = New ArrayList()
                For Each elmChoice As XmlElement In nodChoices
                    Dim strValue As String = VELTADORUtility.GetAttributeValue(elmChoice, "AnswerValue")
                    If (itemAnswers Is Nothing OrElse itemAnswers.Length = 0 OrElse Array.IndexOf(itemAnswers, strValue) < 0) Then
                        arrChoices.Add(elmChoice)
                    End If
                Next
                ' When RandomOptions is set, the remaining choices are ordered with
                ' ElementRandomizer; otherwise document order is kept.
                If BuildGenerate.RandomOptions Then
                    arrChoices.Sort(New ElementRandomizer())
                End If

                ' The answer count is the number of choices left in the source list: five choices
                ' with answers B and D give 3.
                mintWorkAreaItemAnswerCount = arrChoices.Count
                For Each elmChoice As XmlElement In arrChoices
                    Dim strValue As String = VELTADORUtility.GetAttributeValue(elmChoice, "AnswerValue")
                    'Rendering text
                    stbWorkArea.Append("<li tabindex=""0"" value=""")
                    stbWorkArea.Append(strValue)
                    stbWorkArea.Append(""">")
                    If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                        stbWorkArea.Append("<span class=""ITSBuildListOptionLabel"">")
                        stbWorkArea.Append(strValue)
                        stbWorkArea.Append("</span>")
                    End If
                    ' Choice text goes through ParseTags with False, not through ScrambleText.
                    stbWorkArea.Append(Me.ParseTags(VELTADORUtility.GetElementValue(elmChoice, "Text", ""), False))
                    stbWorkArea.Append("</li>")
                    stbWorkArea.Append(Utility.NewLine)
                Next

                stbWorkArea.Append("</ul>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                '----------------------------------------
                'Render yellow arrows
                '----------------------------------------
                stbWorkArea.Append("<div class=""ITSLeftRightButtons"" style=""height:100%;width:50px;float:left;position:relative;"">")
                ' Arrow images come from images/BuildList/ plus the UIStyle folder, or Default/
                ' when UIStyle is empty. Each button has normal, hover and down images, and only
                ' the normal image is visible at first.
                stbWorkArea.Append(Utility.NewLine)

                Dim strButtonFolder As String = String.Empty
                If (UIStyle.Length > 0) Then
                    strButtonFolder = UIStyle + "/"
                Else
                    strButtonFolder = "Default/"
                End If

                stbWorkArea.Append("<div id=""veltadorRightButton"">")
                stbWorkArea.Append("<img id=""veltadorRightArrow"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowRight_Normal.png"" style=""height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorRightArrowHover"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowRight_Hover.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorRightArrowDown"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowRight_Down.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)

                stbWorkArea.Append("<div id=""veltadorLeftButton"">")
                stbWorkArea.Append("<img id=""veltadorLeftArrow"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowLeft_Normal.png"" style=""height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorLeftArrowHover"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowLeft_Hover.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorLeftArrowDown"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowLeft_Down.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                '----------------------------------------
                'Render answer area
                '----------------------------------------
                stbWorkArea.Append("<div class=""ITSAnswerArea"" tabindex=""0"" aria-labelledby=""veltadorAnswerAreaHeader")
                ' The answer list follows the order of itemAnswers, so answers C then A list C
                ' first. Empty entries are skipped, and each choice is found by its AnswerValue
                ' attribute.
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" style=""height:100%;float:left;overflow:hidden;"">")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div id=""veltadorAnswerAreaHeader")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""" class=""ITSAnswerAreaHeader"" style=""width:100%;"">")
                stbWorkArea.Append(strAnswerAreaHeading)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div class=""ITSScrollingAnswerArea"" style=""overflow:auto;position:relative;"">")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<ol class=""ITSBuildListItems ITSBuildListAnswer"" itemSeq=""")
                stbWorkArea.Append(itemSequence)
                stbWorkArea.Append(""">")
                If Not itemAnswers Is Nothing Then
                    For Each strValue As String In itemAnswers
                        If (strValue.Length > 0) Then
                            Dim elmChoice As XmlElement = CType(workAreaXml.DocumentElement.SelectSingleNode("Choices/Choice[@AnswerValue=""" & strValue & """]"), XmlElement)
                            Dim strAnswerValue As String = VELTADORUtility.GetAttributeValue(elmChoice, "AnswerValue")
                            'Rendering text
                            stbWorkArea.Append("<li tabindex=""0"" value=""")
                            stbWorkArea.Append(strAnswerValue)
                            stbWorkArea.Append(""">")
                            If ((itemTestOptions And Build.TestItemOptions.ShowValuesInPreview) = Build.TestItemOptions.ShowValuesInPreview) Then
                                stbWorkArea.Append("<span class=""ITSBuildListOptionLabel"">")
                                stbWorkArea.Append(strAnswerValue)
                                stbWorkArea.Append("</span>")
                            End If
                            stbWorkArea.Append(Me.ParseTags(VELTADORUtility.GetElementValue(elmChoice, "Text", ""), False))
                            stbWorkArea.Append("</li>")
                            stbWorkArea.Append(Utility.NewLine)
                        End If
                    Next
                End If

                stbWorkArea.Append("</ol>")
                stbWorkArea.Append("</div>")
                stbWorkArea.Append("</div>")
                '----------------------------------------
                'Render up/down arrows
                '----------------------------------------
                stbWorkArea.Append("<div class=""ITSUpDownButtons"" style=""height:100%;width:50px;float:left;position:relative;"">")
                ' The up and down arrows use the same image folder and the same three-state
                ' pattern as the left and right arrows.
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div id=""veltadorUpButton"">")
                stbWorkArea.Append("<img id=""veltadorUpArrow"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowUp_Normal.png"" style=""height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorUpArrowHover"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowUp_Hover.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorUpArrowDown"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowUp_Down.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px;margin-top:-50px;"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("<div id=""veltadorDownButton"">")
                stbWorkArea.Append("<img id=""veltadorDownArrow"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowDown_Normal.png"" style=""height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorDownArrowHover"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowDown_Hover.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("<img id=""veltadorDownArrowDown"" src=""images/BuildList/")
                stbWorkArea.Append(strButtonFolder)
                stbWorkArea.Append("ArrowDown_Down.png"" style=""display:none;height:50px;width:50px;position:absolute;top:50%;left:0px"" onerror=""return VELTADORStaticImageError(this.src);"" />")
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
        End Select

        '----------------------------------------
        'End render
        '----------------------------------------
        stbWorkArea.Append("</div>")
        ' The closing tag just above ends the work area pane.
        stbWorkArea.Append(Utility.NewLine)

        If Not sourceAreaXml Is Nothing Then
            '----------------------------------------
            'Render source container if necessary
            '----------------------------------------
            If itemType.Equals("DragDrop", StringComparison.Ordinal) OrElse blnActiveScreenHasDropTargets Then
                ' Closes the splitter wrapper. The test matches the one that opened it, since
                ' blnActiveScreenHasDropTargets can only be True for an ActiveScreen.
                stbWorkArea.Append("</div>")
                stbWorkArea.Append(Utility.NewLine)
            End If
        End If

        If itemType.Equals("ActiveScreen", StringComparison.Ordinal) Then
            ' veltadorASInitializing is cleared last, so every ActiveScreen control script
            ' appended above runs before it.
            jQueryOnReadyScript.Append("veltadorASInitializing = false;")
            jQueryOnReadyScript.Append(Utility.NewLine)
        End If

        ' workArea is assigned only here, while imageCount has already been updated along the way.
        workArea = stbWorkArea.ToString()
    End Sub

#End Region

#End Region

End Class
