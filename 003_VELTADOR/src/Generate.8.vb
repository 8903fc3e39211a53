' Builds the HTML and script text that an item page needs, based on the item types in
' mlistItemTypes and on flags set while the page markup was produced. PageScript appends one block
' per item type, then adds shared includes. Several blocks are inserted at the front of the
' buffer, so the last one inserted comes first in the output. The markup methods return span and
' div tags and also record state that PageScript and DisplayPageScript read later: the page-load
' script buffer, the highlight flag, the ruby ID and the media gallery flag. They must therefore
' run before the page script is built. The media include flags make each include set appear at
' most once per instance.
Imports System.Text
Imports System.Xml

Partial Public Class Generate

#Region "Declarations"

    ' Item sequence

    ' Media related

    ' One instance variable

    ' Solution

    ' Media galllery

    ' Item information


#End Region ' Declarations

#Region "Interface"

    ''' <summary>
    ''' Returns the full script and style prefix for the page. blnIsReview only changes the
    ''' "display" and "custom" types, and blnIncludeAll forces the essay and option scripts in
    ''' whatever the item types are. The result is assembled in a fixed order: per-type blocks,
    ''' forced blocks, audio, highlight and options are appended. Then Solution.js, the media
    ''' scripts, the splitter styles and the prepend buffer are each inserted at position 0. The
    ''' final text therefore starts with the prepend buffer, followed by the styles, gallery, media
    ''' and Solution.js, and then the appended blocks.
    ''' </summary>
    Public Function PageScript(blnIsReview As Boolean, blnIncludeAll As Boolean) As String
        Dim builder As New StringBuilder
        ' Decides whether CreateScriptForSolutions runs at the end. Types set or clear it in list
        ' order and the last write wins, so an "essay" followed by an "htmlsimulation" leaves it
        ' False.
        Dim blnIsCStyleClosing As Boolean = False
        ' Records that the Else branch already appended the option script, so the check after the
        ' loop does not append it a second time.
        Dim blnIsOptionSet As Boolean = False
        For Each strType As String In mlistItemTypes
            ' Lower-casing makes the match case-insensitive. It only rebinds the loop variable and
            ' leaves the list unchanged.
            strType = strType.ToLowerInvariant
            Select Case strType
                Case "essay"
                    builder.Append(CreateScriptForEssayPage)
                    blnIsCStyleClosing = True
                Case "audiocapture"
                    builder.Append(CreateScriptForAudioCapture)
                Case "essayselect"
                    builder.Append(CreateScriptForEssayPage)
                Case "activearea"
                    builder.Append(CreateScriptForActiveArea)
                Case "hotarea"
                    builder.Append(CreateScriptForHotArea)
                Case "liveapplication"
                    builder.Append(CreateScriptForLiveApplication)
                Case "external", "externalapplication"
                    builder.Append(CreateScriptForExternal)
                Case "dragdrop"
                    builder.Append(CreateScriptForDragDrop)
                Case "activescreen"
                    builder.Append(CreateScriptForActiveScreen)
                Case "interlinear"
                    builder.Append(CreateScriptForInterlinear)
                Case "wordselect"
                    builder.Append(CreateScriptForWordSelect)
                    blnIsCStyleClosing = True
                Case "griddedresponse"
                    builder.Append(CreateScriptForGriddedResponse)
                Case "sequencing"
                    builder.Append(CreateScriptForSequencing)
                Case "buildlist"
                    builder.Append(CreateScriptForBuildList)
                Case "programming"
                    builder.Append(CreateScriptForProgramming)
                Case "scorereport"
                    ' we are no longer supporting score report, use what is in item bank
                Case "readingpassage"
                    ' The scroll-monitoring script is emitted only when no highlight span was
                    ' produced. With PassageHighLight called earlier, a reading passage adds
                    ' nothing here and gets the highlight scripts below instead.
                    If EnableScrollStatus AndAlso Not mblnAddPassageHighlightScript Then
                        builder.Append(CreateScriptVariables)
                        builder.Append("<script>veltador.setScrollWindowSource(self); window.onscroll = veltador.monitorPageScroll;</script>")
                    End If
                Case "htmlsimulation"
                    builder.Append(CreateScriptVariables)
                    ' Clearing the flag here means that only a later type in the list can turn the
                    ' solution script back on.
                    blnIsCStyleClosing = False
                Case "remoteitem"
                    ' The remote item page gets its own script file ahead of the common variables
                    ' block.
                    builder.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/RemoteItem.js", False))
                    builder.Append(VELTADOR.Utility.NewLine)
                    builder.Append(CreateScriptVariables)
                    blnIsCStyleClosing = False
                Case "passageselect", "matrix"
                    builder.Append(CreateScriptVariables)
                    blnIsCStyleClosing = True
                Case "display", "custom"
                    ' A review page uses the shared review script unless the review configuration
                    ' asks for the item's custom script. Outside review, only the variables block
                    ' is added.
                    If blnIsReview AndAlso Not mreviewConfiguration.UseCustomScript Then
                        builder.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/ReviewPage.js", False))
                    Else
                        builder.Append(CreateScriptVariables)
                    End If
                Case "shortanswer"
                    builder.Append(CreateScriptVariables)
                    blnIsCStyleClosing = True
                Case "inputtext", "inputfraction", "inputnumber"
                    builder.Append(CreateScriptForInputNumber)
                    blnIsCStyleClosing = True
                Case "matching"
                    ' The drag flag written into the page tells client script whether matching
                    ' uses dragging. When it is enabled, the handlers are bound to pointer events
                    ' where the browser supports them, and to mouse plus touch events otherwise.
                    If EnableDragDrop Then
                        builder.Append(CreateScriptVariables)
                        builder.Append("<script>var vDragDropEnabled=true; if(veltador.veltadorSupportsPointerEvents) { veltador.VELTADORAddEventSimple(document, 'pointerdown', veltador.drags); veltador.VELTADORAddEventSimple(document, 'pointerup', veltador.stop); } else { veltador.VELTADORAddEventSimple(document, 'mousedown', veltador.drags); veltador.VELTADORAddEventSimple(document, 'mouseup', veltador.stop); veltador.VELTADORAddEventSimple(document, 'touchstart', veltador.drags); veltador.VELTADORAddEventSimple(document, 'touchend', veltador.stop); }</script>")
                    Else
                        builder.Append(CreateScriptVariables)
                        builder.Append("<script>var vDragDropEnabled=false;</script>")
                    End If
                    blnIsCStyleClosing = True
                Case "pointclick"
                    builder.Append(CreateScriptForPointClick())
                    blnIsCStyleClosing = True
                Case "lab"
                    builder.Append(CreateScriptForLabs)
                Case "customitem", "customreview"
                    builder.Append(CreateScriptForCustomItem)
                Case "comment"
                    builder.Append(CreateRangyInputsScript)
                ' Any type not listed falls back to the option-set script. Each unmatched type in
                ' the list appends that script again.
                Case Else
                    blnIsOptionSet = True
                    builder.Append(CreateScriptForOptions)
                    blnIsCStyleClosing = True
            End Select
        Next
        ' Adds both scripts even if the loop already added them, so the output can hold them
        ' twice.
        If blnIncludeAll Then
            builder.Append(CreateScriptForEssayPage)
            builder.Append(CreateScriptForOptions)
        End If
        ' Also true when only HasAudioFile is set, because that property ORs the two flags.
        If HasHtml5MultimediaTag Then
            builder.Append(CreateScriptForAudioFile)
        End If

        ' This flag is set only by PassageHighLight, so it reflects highlight spans produced
        ' earlier for this instance.
        If mblnAddPassageHighlightScript Then
            Dim builderPassageHighlight As New StringBuilder
            ' The core script is loaded first because the text range, class applier and
            ' highlighter modules build on it. PassageHighlight.js comes last so that all of them
            ' are present when it runs.
            builderPassageHighlight.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/rangy/rangy-core.js", False))
            builderPassageHighlight.Append(VELTADOR.Utility.NewLine)
            builderPassageHighlight.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/rangy/rangy-textrange.js", False))
            builderPassageHighlight.Append(VELTADOR.Utility.NewLine)
            builderPassageHighlight.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/rangy/rangy-classapplier.js", False))
            builderPassageHighlight.Append(VELTADOR.Utility.NewLine)
            builderPassageHighlight.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/rangy/rangy-highlighter.js", False))
            builderPassageHighlight.Append(VELTADOR.Utility.NewLine)
            builderPassageHighlight.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/PassageHighlight.js", False))
            builderPassageHighlight.Append(VELTADOR.Utility.NewLine)
            builder.Append(builderPassageHighlight.ToString)
        End If

        ' Covers multiple-choice content when no unmatched item type already caused the option
        ' script to be added.
        If mblnMCItemExist And blnIsOptionSet = False Then
            builder.Append(CreateScriptForOptions)
        End If
        If mblnAllowSolution OrElse mblnSolutionDisplay Then
            ' Inserted at the front, but the media, gallery, splitter and prepend blocks inserted
            ' later end up before it.
            builder.Insert(0, VELTADOR.Utility.CreateDynamicScriptTag("scripts/Solution.js", False) & VELTADOR.Utility.NewLine)
            ' Uses the flag as last set by the item-type loop.
            If blnIsCStyleClosing Then
                CreateScriptForSolutions()
            End If
        End If

        ' Both calls insert at position 0, so the gallery includes end up before the media player
        ' includes. Each does nothing if it already ran on this instance, for example from
        ' DisplayPageScript.
        AddMediaScript(builder)
        AddMediaGalleryScript(builder)

        ' Splitter styles and the splitter plugin are needed when a work area was loaded or a
        ' splitter position was set.
        If mxmlWorkArea IsNot Nothing OrElse mintSplitterLocation > 0 Then
            Dim builderStyle As New StringBuilder
            Dim Style As String
            ' Chooses the image folder. For example, a UIStyle of "Blue" gives
            ' images/Splitter/Blue/Splitter-Vertical-Rest.png, and an empty UIStyle gives
            ' images/Splitter/Default/Splitter-Vertical-Rest.png.
            If UIStyle.Length > 0 Then
                Style = UIStyle & "/"
            Else
                Style = "Default/"
            End If


            builderStyle.Append("<style type=""text/css"">")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-default { background-color: white }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-default, .ui-widget-content .splitter-state-default { border-top: 1px solid #cccccc; border-bottom: 0px; border-left: 0px; border-right: 0px; }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-hover { background-color: white }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-hover, .ui-widget-content .splitter-state-hover{ border-width: 1px 0px 1px 0px; border-color: cornflowerblue; border-style: solid; font-weight: bold; color: #000000 }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-error { background-color: white }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-highlight, .ui-widget-content .splitter-state-highlight { border-top: 1px solid cornflowerblue; border-bottom: 0px; border-left: 0px; border-right: 0px; }")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-pane {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    overflow: auto;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-vertical {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    width: 29px;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Vertical-Rest.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-repeat: no-repeat;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-position: center;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-vertical:hover {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Vertical-Hover.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar:focus .splitter-bar-vertical {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Vertical-Press.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-vertical-docked {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    width: 29px;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Vertical-Rest.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-repeat: no-repeat;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-position: center;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-horizontal {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    height: 29px;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Rest.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-repeat: no-repeat;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-position: center;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-horizontal:hover {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Hover.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar:focus .splitter-bar-horizontal {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Press.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-horizontal-docked {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    height: 29px;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Rest.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-repeat: no-repeat;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-position: center;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-state-highlight { ")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-color: white;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Hover.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-horizontal.splitter-state-highlight { ")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-color: white;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Horizontal-Hover.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar-vertical.splitter-state-highlight { ")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-color: white;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    background-image: url(images/Splitter/")
            builderStyle.Append(Style)
            builderStyle.Append("Splitter-Vertical-Hover.png);")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-bar.splitter-state-highlight {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    opacity: 0.7;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(".splitter-iframe-hide {")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("    visibility: hidden;")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("}")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append("</style>")
            builderStyle.Append(VELTADOR.Utility.NewLine)
            builderStyle.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/jquery.splitter.js", False))
            builderStyle.Append(VELTADOR.Utility.NewLine)
            ' Inserted after the media blocks, so the style block and plugin script precede them
            ' in the output.
            builder.Insert(0, builderStyle.ToString)
        End If
        ' Inserted last, so the caller's prepended text is always the very start of the result.
        If msbPrependToPageScript.Length > 0 Then
            builder.Insert(0, msbPrependToPageScript.ToString)
        End If
        Return builder.ToString
    End Function
    ''' <summary>
    ''' Adds the gallery stylesheet and player script only once per instance. The gallery flag comes
    ''' from InsertMediaGallery or from the HasMediaGallery property, so those must be set before
    ''' this runs.
    ''' </summary>
    Private Sub AddMediaGalleryScript(strScript As StringBuilder)
        If mblnHasMediaGallery AndAlso Not mblnMediaGalleryScriptAdded Then
            Dim builder As New StringBuilder
            builder.Append(VELTADOR.Utility.CreateDynamicCSSTag("scripts/mediagallery/mediaPlayer.min.css", False, ""))
            builder.Append(VELTADOR.Utility.NewLine)
            builder.Append(VELTADOR.Utility.CreateDynamicScriptTag("scripts/mediagallery/mediaPlayer.min.js", False))
            builder.Append(VELTADOR.Utility.NewLine)

            ' The stylesheet stays ahead of the player script because both go in as one block at
            ' position 0.
            strScript.Insert(0, builder.ToString)
            ' Once set, later calls from PageScript or DisplayPageScript add nothing. Nothing here
            ' resets it.
            mblnMediaGalleryScriptAdded = True
        End If
    End Sub
    ''' <summary>
    ''' Adds a loader for the media element player when a media player or HTML5 audio or video was
    ''' recorded, and only the first time it is called on this instance.
    ''' </summary>
    Private Sub AddMediaScript(strScript As StringBuilder)
        ' Uses the non-short-circuit Or, so the HasHtml5MultimediaTag getter is evaluated even
        ' when the first flag is already true.
        If mblnHasMediaPlayer Or HasHtml5MultimediaTag Then
            If Not mblnHtml5MultimediaScriptAdded Then
                Dim builder As New StringBuilder
                builder.Append("<script>")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("var veltadorMediaElementJSPath = ""scripts/mediaelement/"";")
                builder.Append(VELTADOR.Utility.NewLine)
                ' Client-side test for browsers that have document.all but no addEventListener.
                ' Those browsers load the files from the mediaelementie folder, and all others
                ' load them from mediaelement. The path variable is set to match for later client
                ' code.
                builder.Append("if(document.all && !document.addEventListener) {")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("    veltadorMediaElementJSPath = ""scripts/mediaelementie/"";")
                builder.Append(VELTADOR.Utility.NewLine)
                ' Each tag is URI-encoded on the server and decoded in the browser. This keeps the
                ' quotes and the closing script tag inside it from ending the JavaScript string or
                ' the enclosing script element before document.write runs.
                builder.Append("    document.write(decodeURIComponent(""")
                builder.Append(PublicUtility.JavascriptEncodeURIComponent(VELTADOR.Utility.CreateDynamicCSSTag("scripts/mediaelementie/mediaelementplayer.min.css", False, "")))
                builder.Append("""));")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("    document.write(decodeURIComponent(""")
                builder.Append(PublicUtility.JavascriptEncodeURIComponent(VELTADOR.Utility.CreateDynamicScriptTag("scripts/mediaelementie/mediaelement-and-player.min.js", False)))
                builder.Append("""));")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("} else {")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("    document.write(decodeURIComponent(""")
                builder.Append(PublicUtility.JavascriptEncodeURIComponent(VELTADOR.Utility.CreateDynamicCSSTag("scripts/mediaelement/mediaelementplayer.min.css", False, "")))
                builder.Append("""));")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("    document.write(decodeURIComponent(""")
                builder.Append(PublicUtility.JavascriptEncodeURIComponent(VELTADOR.Utility.CreateDynamicScriptTag("scripts/mediaelement/mediaelement-and-player.min.js", False)))
                builder.Append("""));")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("}")
                builder.Append(VELTADOR.Utility.NewLine)
                builder.Append("</script>")
                builder.Append(VELTADOR.Utility.NewLine)
                ' Goes to the front so that the player files load before the scripts that were
                ' appended earlier.
                strScript.Insert(0, builder.ToString)
                mblnHtml5MultimediaScriptAdded = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns only the media and gallery includes, for pages built without PageScript. The shared
    ''' once-only flags mean that, whichever of this method and PageScript runs first, only that
    ''' first call emits the includes.
    ''' </summary>
    Public Function DisplayPageScript() As String
        Dim builder As New StringBuilder
        AddMediaScript(builder)
        AddMediaGalleryScript(builder)
        Return builder.ToString
    End Function

    Public Function PageLinkClose() As String
        Return "</span>"
    End Function

    ''' <summary>
    ''' Opens a clickable span that selects the passage with this ID. It is closed by PageLinkClose.
    ''' The ID is placed inside a single-quoted JavaScript string unchanged.
    ''' </summary>
    Public Function PageLink(ID As String) As String
        Return ("<span class=""ITSPageLink"" onclick=""veltador.selectPassage('" & ID & "')"">")
    End Function

    ''' <summary>
    ''' Sends a text-to-speech request for the given identifier to handlers of the
    ''' AddTextToSpeechString event, tagged with the current item sequence. It does nothing when
    ''' text-to-speech is disabled.
    ''' </summary>
    Public Sub AddTextToSpeechTagString(textToSpeakUrid As String)
        Dim newString As String = String.Empty

        If EnableTextToSpeech = False Then
            Exit Sub
        End If

        ' Passes False, 0 and an empty string along with the identifier. The local string is not
        ' read after the event returns.
        RaiseEvent AddTextToSpeechString(textToSpeakUrid, False, 0, newString, mlngItemSequence)
    End Sub

    ''' <summary>
    ''' Closes a span opened by Passage. With rubies shown, it also closes the ruby element and adds
    ''' an annotation showing mstrID. Only the ID from the most recent opening call is kept, so with
    ''' nested passages each close shows that latest ID.
    ''' </summary>
    Public Function PassageClose() As String
        Dim strBuilder As String
        If Me.DisplayRubies = False Then
            strBuilder = "</span>"
        Else
            strBuilder = "<rt><span style=""font-size: 8; color: red;"">" & mstrID & "</span></ruby></span>"
        End If
        Return (strBuilder)

    End Function

    ''' <summary>
    ''' The first call for a page load adds the passage setup statements. Every call then registers
    ''' its ID. For example, IDs "p1" then "p2" give "passageFrame=true;veltador.IdList=new
    ''' Array();veltador.IdCount = 0;veltador.addPassageId('p1');veltador.addPassageId('p2');".
    ''' </summary>
    Public Function Passage(ID As String, VAL As String, ITEMS As String) As String

        ' The search on the shared page-load buffer acts as a marker, so the setup statements go
        ' in once however many passages follow. An ordinal search matches the exact text written
        ' below. The same buffer also receives InsertMediaGallery output.
        If (mstrPageLoadScript.ToString.IndexOf("passageFrame=true", StringComparison.Ordinal) = -1) Then
            mstrPageLoadScript.Append("passageFrame=true;")
            mstrPageLoadScript.Append("veltador.IdList=new Array();")
            mstrPageLoadScript.Append("veltador.IdCount = 0;")
        End If
        mstrPageLoadScript.Append("veltador.addPassageId('")
        mstrPageLoadScript.Append(ID)
        mstrPageLoadScript.Append("');")
        Dim strPassage As String
        ' The span carries the ID, an onclick that records it as the answer, and optional value
        ' and items attributes. Null or empty VAL and ITEMS leave those attributes out, so "p1"
        ' with no extras gives <span ID='p1' onclick="veltador.setAnswer('p1')">.
        strPassage = "<span ID='" & ID & "' onclick=""veltador.setAnswer('" & ID & "')"""
        If Not String.IsNullOrEmpty(VAL) Then
            strPassage = strPassage & " value='" & VAL & "'"
        End If
        If Not String.IsNullOrEmpty(ITEMS) Then
            strPassage = strPassage & " items='" & ITEMS & "'"
        End If
        strPassage = strPassage & ">"
        ' Stores the ID for the ruby annotation that PassageClose writes.
        If Me.DisplayRubies Then
            mstrID = ID
            strPassage = strPassage + "<ruby>"
        End If
        Return (strPassage)

    End Function

    ''' <summary>
    ''' Same output as PassageClose. It pairs with PassageHighLight and reads the same mstrID field.
    ''' </summary>
    Public Function PassageHighLightClose() As String
        Dim strBuilder As String
        If Me.DisplayRubies = False Then
            strBuilder = "</span>"
        Else
            strBuilder = "<rt><span style=""font-size: 8; color: red;"">" & mstrID & "</span></ruby></span>"
        End If
        Return (strBuilder)

    End Function

    ''' <summary>
    ''' Opens a span marked with ph=1 for highlighting. It also sets the flag that makes PageScript
    ''' include the highlight scripts and skip the reading-passage scroll script, so this must run
    ''' before PageScript.
    ''' </summary>
    Public Function PassageHighLight(ID As String) As String
        mblnAddPassageHighlightScript = True
        Dim strPassage As String
        If Me.DisplayRubies = False Then
            strPassage = "<span ID='" & ID & "' ph=1>"
        Else
            mstrID = ID
            strPassage = "<span ID='" & ID & "' ph=1>" + "<ruby>"
        End If
        Return (strPassage)
    End Function

#End Region ' Interface

#Region "Properties"
    Public ReadOnly Property ItemName() As String
        Get
            Return mstrItemName
        End Get
    End Property
    Public ReadOnly Property ItemType() As String
        Get
            Return mstrItemType
        End Get
    End Property

#End Region


#Region "TC"

    Public Function InsertLinkClose() As String
        Return "</span>"
    End Function

    ''' <summary>
    ''' Opens a span with the given ID. The CLASS attribute is written only when ClassName is not
    ''' null or empty, so ("a1", "") gives &lt;span ID='a1' &gt;. It is closed by InsertLinkClose.
    ''' </summary>
    Public Function InsertLink(ID As String, ClassName As String) As String
        If (String.IsNullOrEmpty(ClassName)) Then
            Return "<span ID='" & ID & "' >"
        Else
            Return "<span ID='" & ID & "' CLASS='" & ClassName & "' >"
        End If
    End Function

    Public Function MarkerClose() As String
        Return "</span>"
    End Function
    ''' <summary>
    ''' Opens a hidden span for the ID. It is closed by MarkerClose and can be revealed by the
    ''' script that ShowMarker returns.
    ''' </summary>
    Public Function Marker(ID As String) As String
        Return "<span ID='" & ID & "' style=""display:none"">"
    End Function
    ''' <summary>
    ''' Returns an inline script that calls showMarker with the ID as it runs.
    ''' </summary>
    Public Function ShowMarker(ID As String) As String
        Return "<script>veltador.showMarker('" & ID & "')</script>"
    End Function

#End Region ' TC

    ' Item sequence
    Friend Property HasAudioFile As Boolean
        Get
            Return mblnHasAudioFile
        End Get
        Set(value As Boolean)
            mblnHasAudioFile = value
        End Set
    End Property

    Friend Property HasMediaPlayer As Boolean
        Get
            Return mblnHasMediaPlayer
        End Get
        Set(value As Boolean)
            mblnHasMediaPlayer = value
        End Set
    End Property
    Friend Property HasMediaGallery As Boolean
        Get
            Return mblnHasMediaGallery
        End Get
        Set(value As Boolean)
            mblnHasMediaGallery = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this property also reports true when only HasAudioFile is set. Setting it to False
    ''' does not make it return False while an audio file is recorded.
    ''' </summary>
    Friend Property HasHtml5MultimediaTag As Boolean
        Get
            ' PageScript and AddMediaScript both read this combined value, so an audio file alone
            ' triggers the audio script and the media player loader.
            Return mblnHasHtml5MultimediaTag OrElse HasAudioFile
        End Get
        Set(value As Boolean)
            mblnHasHtml5MultimediaTag = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a placeholder div for a media gallery. It also queues page-load statements that
    ''' define the gallery data and create the player in that div. The id becomes part of both the
    ''' element ID and a JavaScript variable name, so it must use only characters valid in an
    ''' identifier.
    ''' </summary>
    Public Function InsertMediaGallery(id As String, style As String,
                                       json As String, language As String) As String
        Dim builder As New StringBuilder
        builder.Append("<div id=""media-player-")
        builder.Append(id)
        builder.Append(""" class=""media-player"" style=""")
        builder.Append(style)
        builder.Append("""></div>")
        builder.Append(VELTADOR.Utility.NewLine)

        ' The json text is written unchanged as the right-hand side of a variable assignment, so
        ' it must be a valid JavaScript expression. For example, id "g1" gives the statement var
        ' media_g1 = followed by the json and a semicolon, and the div id media-player-g1.
        mstrPageLoadScript.Append("var media_")
        mstrPageLoadScript.Append(id)
        mstrPageLoadScript.Append(" = ")
        mstrPageLoadScript.Append(json)
        mstrPageLoadScript.Append(";")
        mstrPageLoadScript.Append(VELTADOR.Utility.NewLine)

        ' Creates the player for this id using the variable defined just above, so the two
        ' statements must stay in this order within the page-load buffer.
        mstrPageLoadScript.Append("DALRANEXMediaPlayer.createMediaPlayer(""" & "" & """, """)
        mstrPageLoadScript.Append(id)
        mstrPageLoadScript.Append(""", media_")
        mstrPageLoadScript.Append(id)
        mstrPageLoadScript.Append(", """)
        ' The language is converted before it is written into the JavaScript call as a quoted
        ' string.
        mstrPageLoadScript.Append(PublicUtility.ConvertThreeLetterLanguageToThreeLetterISOLanguageName(language))
        mstrPageLoadScript.Append(""");")
        ' Makes AddMediaGalleryScript add the gallery stylesheet and script the next time
        ' PageScript or DisplayPageScript runs, provided they were not already added.
        mblnHasMediaGallery = True

        Return builder.ToString
    End Function


End Class

#Region "Enums and Types"

#End Region

#Region "Structures"

#End Region ' Structures

#Region "Classes"
#End Region ' Classes
