' Builds the HTML, CSS and JavaScript fragments that a question page needs for each kind of item,
' plus a small stack that records item parts. Most CreateScriptFor* methods return an empty string
' when the target is EnumPP, or when their own "appended" flag is already set, so each fragment is
' written at most once per page. They set that flag before building any text. Nearly all of them
' first call CreateScriptVariables, which has its own flag, so the shared variable block and
' QuestionPage.js appear only once, ahead of the first item script that asks for them. Some steps
' return no markup and instead add calls to mstrPageLoadScript, and many also call
' AppendPageJumpScript.
Imports System.Text
Imports ITS.Storage
Imports VELTADOR.Utility
Imports BRIDATOR.Utilities

Partial Public Class Generate
#Region "ScriptCreation"

    ''' <summary>
    ''' Set by CreateScriptForExternal the first time it writes External.js, so later calls on the
    ''' same page return an empty string.
    ''' </summary>
    Private mblnExternalScriptAppended As Boolean



    ''' <summary>
    ''' Pops the most recent part pushed by TrackItemPart. The top element is at mlngItemPartCounter
    ''' - 1. Example: after pushing A and then B, the counter is 2 and the array bounds are 0..2;
    ''' one pop returns B, shrinks the bounds to 0..1 and leaves the counter at 1.
    ''' </summary>
    Private Function GetLastItemPart() As ItemPartType
        If mlngItemPartCounter > 0 Then
            Dim udtItemPart As ItemPartType = mudtItemPartStack(mlngItemPartCounter - 1)
            ReDim Preserve mudtItemPartStack(mlngItemPartCounter - 1)
            mlngItemPartCounter = mlngItemPartCounter - 1
            Return udtItemPart
        Else
            ' An empty stack gives the EnumNotFound sentinel instead of raising an error, so
            ' callers must check for it.
            Return ItemPartType.EnumNotFound
        End If
    End Function

    ''' <summary>
    ''' Builds one hidden input that posts the last answer ID for the current item. Example: with
    ''' mlngItemSequence = 3 and mintLastAnswerID = 4, the id and name are both "AnswerCountR3" and
    ''' the value is "4". A last answer ID of zero or less produces an empty string.
    ''' </summary>
    Friend Function GetHiddenInputTags() As String
        If mintLastAnswerID > 0 Then
            Dim sbTags As New StringBuilder
            sbTags.Append("<input type=""hidden"" id=""AnswerCountR")
            sbTags.Append(mlngItemSequence)
            sbTags.Append(""" name=""AnswerCountR")
            sbTags.Append(mlngItemSequence)
            sbTags.Append(""" value=""")
            sbTags.Append(mintLastAnswerID)
            sbTags.Append(""">")
            Return sbTags.ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Pushes a part onto the stack. The array is grown to an upper bound of counter + 1, so it
    ''' always keeps one spare slot above the new top. After ResetItemPartStack sets the array to
    ''' Nothing, ReDim Preserve creates a new array, so the first push needs no set-up.
    ''' </summary>
    Private Sub TrackItemPart(ByVal Part As ItemPartType)
        ReDim Preserve mudtItemPartStack(mlngItemPartCounter + 1)
        mudtItemPartStack(mlngItemPartCounter) = Part
        mlngItemPartCounter = mlngItemPartCounter + 1
    End Sub

    ''' <summary>
    ''' Empties the stack by dropping the array and zeroing the count, so the next TrackItemPart
    ''' writes at index 0 again.
    ''' </summary>
    Private Sub ResetItemPartStack()
        mudtItemPartStack = Nothing
        mlngItemPartCounter = 0
    End Sub


    ''' <summary>
    ''' Chooses the essay scripts by EssayEntryType. Each branch writes its own set of files. Only
    ''' the TinyMCE branch and the default branch write the shared script variables and the option
    ''' script.
    ''' </summary>
    Private Function CreateScriptForEssayPage() As String

        If mblnEssayScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnEssayScriptAppended = True

        Dim sbScript As New StringBuilder
        Select Case EssayEntryType
            ' Equation and graph entry need only ETSEssay.js. This branch writes no script
            ' variables and no inline block.
            Case EssayEntry.ETSEquation, EssayEntry.ETSGraph
                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/ETSEssay.js"))
                sbScript.Append(Utility.NewLine)

            Case EssayEntry.File
                ' Any pending essay script is written inline before the upload libraries load.
                If Not msbEssayScript Is Nothing Then
                    sbScript.Append("<script>")
                    sbScript.Append(Utility.NewLine)
                    sbScript.Append(msbEssayScript.ToString)
                    sbScript.Append(Utility.NewLine)
                    ' The pending essay script is cleared as soon as it is written, so it cannot
                    ' be written a second time.
                    msbEssayScript = Nothing
                    sbScript.Append("</script>")
                    sbScript.Append(Utility.NewLine)
                End If
                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/swfupload.js"))
                sbScript.Append(Utility.NewLine)
                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/FileEssay.js"))
                sbScript.Append(Utility.NewLine)

            Case EssayEntry.TinyMCE

                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/tinymce/tinymce.min.js"))
                sbScript.Append(Utility.NewLine)
                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/EssayTinyMCE.js"))
                sbScript.Append(Utility.NewLine)
                ' CreateScriptVariables returns empty text if another item script on this page
                ' already wrote the variable block.
                sbScript.Append(CreateScriptVariables())

                If mblnEssaySelectExist Then
                    sbScript.Append(CreateScriptForOptions)
                End If

                'Don't allow student to unselect options and free responses if item is read only.
                If mblnPageReadOnly Then
                    ' radioBan is queued only when the page is read only and the essay has
                    ' selectable options.
                    If mblnEssaySelectExist Then
                        mstrPageLoadScript.Append("radioBan();")
                        mstrPageLoadScript.Append(Utility.NewLine)
                    End If
                End If

            Case Else
                ' The default branch covers page-based essay entry. It writes the essay
                ' stylesheet, the shared variables, the rangy input helper and, when options
                ' exist, the option script, all before PageEssay.js.
                sbScript.Append(Utility.CreateDynamicCSSTag("styles/Essay.css"))
                sbScript.Append(Utility.NewLine)
                sbScript.Append(CreateScriptVariables)
                sbScript.Append(CreateRangyInputsScript)
                If mblnEssaySelectExist = True Then
                    sbScript.Append(CreateScriptForOptions)
                End If

                sbScript.Append(Utility.CreateDynamicScriptTag("scripts/PageEssay.js"))
                sbScript.Append(Utility.NewLine)
                ' The inline block is written only when a keyboard layout script or an essay
                ' script exists, so no empty script element is produced. VELTADORKeyboardLayoutStart is
                ' defined only when mstrKeyboardLayoutStart has text.
                If Not String.IsNullOrEmpty(mstrKeyboardLayoutStart) OrElse Not msbEssayScript Is Nothing Then
                    sbScript.Append("<script>")
                    sbScript.Append(Utility.NewLine)
                    If Not String.IsNullOrEmpty(mstrKeyboardLayoutStart) Then
                        sbScript.Append("function VELTADORKeyboardLayoutStart() {")
                        sbScript.Append(Utility.NewLine)
                        sbScript.Append(mstrKeyboardLayoutStart)
                        sbScript.Append(Utility.NewLine)
                        sbScript.Append("}")
                        sbScript.Append(Utility.NewLine)
                    End If

                    If Not msbEssayScript Is Nothing Then
                        sbScript.Append(msbEssayScript.ToString)
                        sbScript.Append(Utility.NewLine)
                        msbEssayScript = Nothing
                    End If
                    sbScript.Append("</script>")
                    sbScript.Append(Utility.NewLine)
                End If

                ' Also queues the page-jump script, as most of the item-kind methods below do.
                AppendPageJumpScript()

                'Don't allow student to unselect options and free responses if item is read only.
                If mblnPageReadOnly Then
                    If mblnEssaySelectExist Then
                        mstrPageLoadScript.Append("radioBan();")
                        mstrPageLoadScript.Append(Utility.NewLine)
                    End If
                End If
        End Select

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes one inline block of JavaScript globals taken from the page's flags, followed by the
    ''' QuestionPage.js tag. The flag makes it emit once per page no matter which item method calls
    ''' it first. Unlike most item methods, it does not check for the EnumPP target.
    ''' </summary>
    Private Function CreateScriptVariables() As String

        If mblnVariableScriptAppended Then
            Return String.Empty
        End If
        mblnVariableScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append("<script>")
        sbScript.Append(Utility.NewLine)

        If mblnEssaySelectExist Then
            sbScript.Append("var vEssaySel=true;")
        Else
            sbScript.Append("var vEssaySel=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If mblnAllowDiagnostic Then
            sbScript.Append("var vDiagnose=true;")
        Else
            sbScript.Append("var vDiagnose=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If mblnCorrectDisplay Then
            sbScript.Append("var scoreShow=true;")
        Else
            sbScript.Append("var scoreShow=false;")
        End If
        sbScript.Append(Utility.NewLine)

        ' Radio deselection is on when bit 16 of mlngPresentationOptions is set or
        ' ITSMCOptionMarkerDeselect is true. Example: options 18 (16 + 2) gives 18 And 16 = 16, so
        ' true; options 2 gives 0, so false unless deselect is on. vDesel below follows only the
        ' deselect flag, so vRadioUnsel can be true while vDesel is false.
        If (mlngPresentationOptions And 16) = 16 OrElse ITSMCOptionMarkerDeselect Then
            sbScript.Append("var vRadioUnsel=true;")
        Else
            sbScript.Append("var vRadioUnsel=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If ITSMCOptionMarkerDeselect Then
            sbScript.Append("var vDesel=true;")
        Else
            sbScript.Append("var vDesel=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If mblnDisableOptionNumbers Then
            sbScript.Append("var vNoOptNum=true;")
        Else
            sbScript.Append("var vNoOptNum=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If mblnAllowStrikeOut Then
            sbScript.Append("var vStrike=true;")
        Else
            sbScript.Append("var vStrike=false;")
        End If
        sbScript.Append(Utility.NewLine)

        If mblnPageReadOnly Then
            sbScript.Append("var vPageReadOnly=true;")
        Else
            sbScript.Append("var vPageReadOnly=false;")
        End If
        sbScript.Append(Utility.NewLine)

        ' vDomcRandom is declared only when vDomc is true. On other pages it is absent, not false.
        If mblnDomc Then
            sbScript.Append("var vDomc=true;")
            sbScript.Append(Utility.NewLine)
            sbScript.Append("var vDomcRandom=")
            sbScript.Append(mdecDomcRandom)
            sbScript.Append(";")
        Else
            sbScript.Append("var vDomc=false;")
        End If
        sbScript.Append(Utility.NewLine)

        ' solState, hit and score are declared only when solutions are allowed.
        If mblnAllowSolution Then
            sbScript.Append("var solState=0;") : sbScript.Append(Utility.NewLine)

            If Not String.IsNullOrEmpty(mstrHitOrMiss) Then
                ' mstrHitOrMiss is appended right after the leading 'D', so any non-empty value
                ' must begin with a comma. Example: ",'H','M'" yields new Array('D','H','M'). With
                ' no value, the array holds only 'D'.
                sbScript.Append("var hit=new Array('D'") : sbScript.Append(mstrHitOrMiss) : sbScript.Append(");") : sbScript.Append(Utility.NewLine)
            Else
                sbScript.Append("var hit=new Array('D');") : sbScript.Append(Utility.NewLine)
            End If

            If Not String.IsNullOrEmpty(mstrSolutionKeys) Then
                ' mstrSolutionKeys follows the same rule behind a leading 0. Example: ",1,0"
                ' yields new Array(0,1,0).
                sbScript.Append("var score=new Array(0") : sbScript.Append(mstrSolutionKeys) : sbScript.Append(");") : sbScript.Append(Utility.NewLine)
            Else
                sbScript.Append("var score=new Array(0);") : sbScript.Append(Utility.NewLine)
            End If
        End If

        'Write total number of items in question page
        sbScript.Append("var itemTotal=") : sbScript.Append(mlngItemTotalCount) : sbScript.Append(";") : sbScript.Append(Utility.NewLine)

        'Kept this line for backwards compatibility in case client has custom script checking the variable.
        sbScript.Append("var lastPassageId;") : sbScript.Append(Utility.NewLine)
        ' QuestionPage.js is written after the closing tag, so its tag comes after the variables
        ' it may read.
        sbScript.Append("</script>") : sbScript.Append(Utility.NewLine)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/QuestionPage.js"))
        sbScript.Append(Utility.NewLine)

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes no markup. It adds startup calls to mstrPageLoadScript, so its output appears only
    ''' where the page-load script is emitted. Its own flag makes it run once per page, and it does
    ''' nothing for EnumPP.
    ''' </summary>
    Private Sub CreateScriptForSolutions()

        If mblnSolutionsScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Exit Sub
        End If

        ' Set script appended flag
        mblnSolutionsScriptAppended = True

        If mblnSolutionDisplay Then
            ' Rather than just set the var to 1 and depend on a TOGGLE, call appropriate
            ' onclick script. This takes care of all possible space allocations and
            ' gets rid of the TOGGLE script which incredibly slow (1.5 on a significant
            ' number of questions on a long item).
            Select Case mstrItemType.ToLowerInvariant
                Case "matrix"
                    mstrPageLoadScript.Append("veltador.toggleMatrixSolution(true);")
                Case "insertsentence"
                    mstrPageLoadScript.Append("veltador.toggleSentenceSolution(true);")
                Case "matching"
                    mstrPageLoadScript.Append("veltador.toggleMatchingSolution(true);")
                Case "passageselect"
                    mstrPageLoadScript.Append("veltador.togglePassageSelectSolution(true);")
                ' These item types display solutions through displaySolutions alone.
                Case "wordselect", "griddedresponse", "sequencing", "interlinear"
                    mstrPageLoadScript.Append("displaySolutions();")
                ' Any other item type is treated as multiple choice. Its option solutions are
                ' toggled and displaySolutions also runs.
                Case Else
                    mstrPageLoadScript.Append("veltador.toggleMCOptionSolution(true); displaySolutions();")
            End Select
            ' Every branch above ends by marking the solution as already shown on load.
            mstrPageLoadScript.Append("veltador.solutionDisplayedOnLoad = true;")
            mstrPageLoadScript.Append(Utility.NewLine)
        End If

        ' The score marks are queued on their own check, independent of whether solutions are
        ' displayed.
        If mblnCorrectDisplay Then
            mstrPageLoadScript.Append("showScoreMark();")
            mstrPageLoadScript.Append(Utility.NewLine)
        End If

    End Sub

    ''' <summary>
    ''' Writes the script variables and Options.js. It also queues radioBan whenever the page is
    ''' read only, without the option-existence check that the essay branches make.
    ''' </summary>
    Private Function CreateScriptForOptions() As String

        If mblnQuestionScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnQuestionScriptAppended = True

        Dim sbScript As New StringBuilder
        ' First create the script block at the top of the page.
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/Options.js"))
        sbScript.Append(Utility.NewLine)

        'Don't allow student to unselect options and free responses if item is read only.
        If mblnPageReadOnly Then
            mstrPageLoadScript.Append("radioBan();")
            mstrPageLoadScript.Append(Utility.NewLine)
        End If

        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes the variables and Labs.js only. Unlike most of its siblings, it does not queue the
    ''' page-jump script.
    ''' </summary>
    Private Function CreateScriptForLabs() As String

        If mblnLabScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnLabScriptAppended = True

        Dim sbScript As New StringBuilder
        ' First create the script block at the top of the page.
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/Labs.js"))
        sbScript.Append(Utility.NewLine)

        Return sbScript.ToString

    End Function

    Private Function CreateScriptForCustomItem() As String

        If mblnCustomItemScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnCustomItemScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/CustomItem.js"))
        sbScript.Append(Utility.NewLine)

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes the variables, and loads the map highlight plugin only when solutions are allowed.
    ''' Otherwise the result may be empty if the variables were already written.
    ''' </summary>
    Private Function CreateScriptForPointClick() As String

        If mblnMapHighlightScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnMapHighlightScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(CreateScriptVariables)

        If mblnAllowSolution Then
            sbScript.Append(Utility.CreateDynamicScriptTag("scripts/jquery.maphilight.min.js"))
            sbScript.Append(Utility.NewLine)
        End If

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes the variables, then the image map plugin ahead of ActiveArea.js, so the plugin tag
    ''' precedes the script that follows it.
    ''' </summary>
    Private Function CreateScriptForActiveArea() As String

        If mblnActiveAreaScriptAppended _
         OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnActiveAreaScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append(CreateScriptVariables)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/jquery.imagemapster.min.js"))
        sbScript.Append(Utility.NewLine)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/ActiveArea.js"))
        sbScript.Append(Utility.NewLine)

        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes the variables, then inline script that decides in the browser which audio files to
    ''' load.
    ''' </summary>
    Private Function CreateScriptForAudioCapture() As String
        If mblnAudioCaptureScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnAudioCaptureScriptAppended = True

        ' Create dynamic script.
        Dim sbScript As New StringBuilder
        sbScript.Append(CreateScriptVariables)

        sbScript.Append("<script>") : sbScript.Append(Utility.NewLine)
        ' Both audio files are written only when veltador.veltadorUseMediaRecorder is truthy as the page
        ' loads; otherwise the browser loads neither file.
        sbScript.Append("if(veltador.veltadorUseMediaRecorder) {") : sbScript.Append(Utility.NewLine)

        'Polyfill to add features to older browsers. Needs to be before the other audio script.
        sbScript.Append("if(!window.MediaRecorder) {") : sbScript.Append(Utility.NewLine)
        ' The script tag is URI-encoded on the server and decoded with decodeURIComponent in the
        ' browser. This keeps its quotes and angle brackets from breaking the JavaScript string or
        ' closing the surrounding script element early. document.write then inserts the tag while
        ' the page is still loading.
        sbScript.Append("document.write(decodeURIComponent(""") : sbScript.Append(PublicUtility.JavascriptEncodeURIComponent(Utility.CreateDynamicScriptTag("scripts/audio/Polyfill.js"))) : sbScript.Append("""));") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)

        ' UserMedia.js is written after the optional polyfill, so the polyfill's tag comes first
        ' whenever it is needed.
        sbScript.Append("document.write(decodeURIComponent(""") : sbScript.Append(PublicUtility.JavascriptEncodeURIComponent(Utility.CreateDynamicScriptTag("scripts/audio/UserMedia.js"))) : sbScript.Append("""));")

        sbScript.Append("}") : sbScript.Append(Utility.NewLine) 'If veltador.veltadorUseMediaRecorder
        sbScript.Append("</script>") : sbScript.Append(Utility.NewLine)

        AppendPageJumpScript()

        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Writes the variables and HotArea.js, then queues the page-jump script.
    ''' </summary>
    Private Function CreateScriptForHotArea() As String

        If mblnHotAreaScriptAppended _
         OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnHotAreaScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/HotArea.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    Private Function CreateScriptForExternal() As String

        ' This keeps its own flag, separate from CreateScriptForLiveApplication, so both can
        ' write their script tags on one page.
        If mblnExternalScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnExternalScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/External.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    Private Function CreateScriptForLiveApplication() As String

        ' Its flag is separate from CreateScriptForExternal, so each of the two emits its own
        ' script once per page.
        If mblnLiveApplicationScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnLiveApplicationScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/LiveApplication.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Returns the jQuery UI stylesheet and script as one string. BuildList, DragDrop and
    ''' Interlinear all call it, and its flag keeps the pair from being written more than once on a
    ''' page.
    ''' </summary>
    Private Function AddJqueryUIScript() As String

        If mblnJQueryUIScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        mblnJQueryUIScriptAppended = True

        Return Utility.CreateDynamicCSSTag("styles/jquery-ui.min.css") & Utility.NewLine & Utility.CreateDynamicScriptTag("scripts/jquery-ui.min.js") & Utility.NewLine

    End Function

    ''' <summary>
    ''' jQuery UI is added before the variables and BuildList.js, so its tags come first.
    ''' </summary>
    Private Function CreateScriptForBuildList() As String
        If mblnBuildListScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnBuildListScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(AddJqueryUIScript)

        sbScript.Append(CreateScriptVariables)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/BuildList.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Writes the variables, the CodeMirror stylesheet, Programming.js and then the SQL mode file.
    ''' The stylesheet has no line break after it.
    ''' </summary>
    Private Function CreateScriptForProgramming() As String

        If mblnProgrammingScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnProgrammingScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append(CreateScriptVariables)

        sbScript.Append(Utility.CreateDynamicCSSTag("styles/codemirror/codemirror.css"))
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/Programming.js"))
        sbScript.Append(Utility.NewLine)

        ' Add code mirror syntax checking.
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/codemirror/codemirror-sql.js"))
        sbScript.Append(Utility.NewLine)

        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Has no EnumPP check and returns "" once written. Both the default essay branch and
    ''' CreateScriptForInputNumber call it, so the helper loads once however many of them run.
    ''' </summary>
    Private Function CreateRangyInputsScript() As String
        If mblnRangyInputsScriptAppended Then
            Return ""
        End If

        ' Set script appended flag
        mblnRangyInputsScriptAppended = True
        Dim sbScript As New StringBuilder
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/rangy/rangyinputs-jquery.js"))
        sbScript.Append(Utility.NewLine)
        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Writes the variables, the rangy helper, the numeral library, and a numeric format script
    ''' built from AllowedLanguageFormats, in that order.
    ''' </summary>
    Private Function CreateScriptForInputNumber() As String

        If mblnInputNumberScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnInputNumberScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append(CreateScriptVariables)

        sbScript.Append(CreateRangyInputsScript())

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/numeral/numeral.min.js"))
        sbScript.Append(Utility.NewLine)

        sbScript.Append(Utility.CreateNumericFormatScript(AllowedLanguageFormats))
        sbScript.Append(Utility.NewLine)

        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes an inline stylesheet for the audio buttons and AudioFile.js, but no script variables.
    ''' </summary>
    Private Function CreateScriptForAudioFile() As String
        If mblnAudioFileScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnAudioFileScriptAppended = True
        ' Create dynamic script.
        Dim sbScript As New StringBuilder

        ' Create styles for buttons
        sbScript.Append("<style>") : sbScript.Append(Utility.NewLine)
        ' The icon class shows one 16 by 16 pixel cell of a sprite sheet. The modifier classes
        ' below pick the cell by background-position: the button at y -16, its hover one cell to
        ' the left at x -16, and the set state at y -32.
        sbScript.Append(".ITSIWIcons {") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    display:inline-block;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    width: 16px;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    height: 16px;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    overflow: hidden;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    background-repeat: no-repeat;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    vertical-align:middle;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    cursor:pointer;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    margin-left:5px;") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    background-image: url('images/General/")
        Dim strAdditionalStyle As String = String.Empty
        ' The sprite folder follows UIStyle, or "Default" when UIStyle is empty. Example: "Blue"
        ' gives images/General/Blue/IWIcons.png. UIStyle must not be Nothing, since its Length is
        ' read.
        If UIStyle.Length > 0 Then
            strAdditionalStyle = UIStyle & "/"
        Else
            strAdditionalStyle = "Default/"
        End If
        sbScript.Append(strAdditionalStyle) : sbScript.Append("IWIcons.png')") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)
        sbScript.Append(".ITSIWIcons.ITSAudioFileButton {") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    background-position: 0px -16px; ") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)
        sbScript.Append(".ITSIWIcons.ITSAudioFileButton:hover, .ITSIWIcons.ITSAudioFileButtonSet:hover {") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    background-position: -16px -16px; ") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)
        sbScript.Append(".ITSIWIcons.ITSAudioFileButtonSet {") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    background-position: 0px -32px; ") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)

        sbScript.Append(".ITSInputAnswerAudioFileCell {") : sbScript.Append(Utility.NewLine)
        sbScript.Append("    display: inline; ") : sbScript.Append(Utility.NewLine)
        sbScript.Append("}") : sbScript.Append(Utility.NewLine)


        sbScript.Append("</style>") : sbScript.Append(Utility.NewLine)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/AudioFile.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Writes jQuery UI, the drag-drop styles, the variables, the two prompt strings and then the
    ''' drag-drop scripts.
    ''' </summary>
    Private Function CreateScriptForDragDrop() As String

        If mblnDragDropScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnDragDropScriptAppended = True

        Dim sbScript As New StringBuilder
        Dim strReplacePrompt As String = String.Empty
        Dim strReplacedMessage As String = String.Empty

        sbScript.Append(AddJqueryUIScript)
        sbScript.Append(Utility.CreateDynamicCSSTag("styles/DragDrop.css"))
        sbScript.Append(Utility.NewLine)

        'now we set the javascript for replacing
        sbScript.Append(CreateScriptVariables)

        sbScript.Append("<script>") : sbScript.Append(Utility.NewLine)

        ' Event handlers supply the replace prompt and message text. If no handler is attached,
        ' RaiseEvent does nothing and both stay empty, so the JavaScript variables become empty
        ' strings.
        RaiseEvent GetDragDropPrompts(strReplacePrompt, strReplacedMessage)

        ' The text is URI-encoded and decoded in the browser, so quotes or line breaks in it
        ' cannot end the JavaScript string literal.
        sbScript.Append("var ddReplacePrompt = decodeURIComponent(""") : sbScript.Append(Utility.EncodeURIComponent(strReplacePrompt)) : sbScript.Append(""");") : sbScript.Append(Utility.NewLine)
        sbScript.Append("var ddReplacedMessage = decodeURIComponent(""") : sbScript.Append(Utility.EncodeURIComponent(strReplacedMessage)) : sbScript.Append(""");") : sbScript.Append(Utility.NewLine)

        sbScript.Append("</script>") : sbScript.Append(Utility.NewLine)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/bililiteRange.js"))
        sbScript.Append(Utility.NewLine)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/DragDrop.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' Returns the jQWidgets base stylesheet the first time it is called, and empty text on each
    ''' later call. It has no EnumPP check. It is Friend, so code outside this class in the same
    ''' assembly can share the flag.
    ''' </summary>
    Friend Function GetJQXBase() As String
        If mblnAddedJQXBase Then
            Return String.Empty
        End If
        mblnAddedJQXBase = True

        Return Utility.CreateDynamicCSSTag("jqwidgets/styles/jqx.base.css") & Utility.NewLine
    End Function

    ''' <summary>
    ''' Works the same way for the jQWidgets core script. It is called between the sequencing
    ''' variables and jqxdragdrop.js, so the core tag comes before the widget tag.
    ''' </summary>
    Friend Function GetJQXCore() As String
        If mblnAddedJQXCore Then
            Return String.Empty
        End If
        mblnAddedJQXCore = True

        Return Utility.CreateDynamicScriptTag("jqwidgets/jqxcore.js") & Utility.NewLine
    End Function

    ''' <summary>
    ''' Writes the jQWidgets stylesheet, Sequencing.css, the variables, the jQWidgets core and
    ''' drag-drop scripts, Sequencing.js, and finally an inline block holding the sequencing data.
    ''' </summary>
    Private Function CreateScriptForSequencing() As String

        If mblnSequencingScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnSequencingScriptAppended = True

        Dim sbScript As New StringBuilder


        'Add all the needed jqw files
        'add the css files
        sbScript.Append(GetJQXBase())

        sbScript.Append(Utility.CreateDynamicCSSTag("styles/Sequencing.css"))
        sbScript.Append(Utility.NewLine)
        sbScript.Append(CreateScriptVariables)

        sbScript.Append(GetJQXCore())

        sbScript.Append(Utility.CreateDynamicScriptTag("jqwidgets/jqxdragdrop.js"))
        sbScript.Append(Utility.NewLine)


        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/Sequencing.js"))
        sbScript.Append(Utility.NewLine)

        'This is sent to us from datarecord, and is created by the configuration
        sbScript.Append("<script>")
        sbScript.Append(Utility.NewLine)
        sbScript.Append("var veltadorSQSequencingData = new Array();")
        sbScript.Append(Utility.NewLine)
        ' The data comes after the array declaration so its statements can fill
        ' veltadorSQSequencingData. The declaration is written even when there is no data.
        sbScript.Append(msbSequencingData)
        sbScript.Append("</script>")
        AppendPageJumpScript()

        Return sbScript.ToString



    End Function

    ''' <summary>
    ''' Writes the gridded response stylesheet, the variables and GriddedResponse.js, then queues
    ''' the page-jump script.
    ''' </summary>
    Private Function CreateScriptForGriddedResponse() As String

        If mblnGriddedResponseScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnGriddedResponseScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(Utility.CreateDynamicCSSTag("styles/GriddedResponse.css"))
        sbScript.Append(Utility.NewLine)
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/GriddedResponse.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString

    End Function

    ''' <summary>
    ''' Writes the word select stylesheet, the variables and WordSelect.js, then queues the
    ''' page-jump script.
    ''' </summary>
    Private Function CreateScriptForWordSelect() As String

        If mblnWordSelectScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnWordSelectScriptAppended = True

        Dim sbScript As New StringBuilder
        sbScript.Append(Utility.CreateDynamicCSSTag("styles/WordSelect.css"))
        sbScript.Append(Utility.NewLine)
        sbScript.Append(CreateScriptVariables)
        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/WordSelect.js"))
        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()

        Return sbScript.ToString
    End Function

    ''' <summary>
    ''' jQuery UI goes first, then the variables, then Interlinear.js, followed by the page-jump
    ''' script.
    ''' </summary>
    Private Function CreateScriptForInterlinear() As String

        If mblnInterlinearScriptAppended OrElse mudtTarget = TargetType.EnumPP Then
            Return String.Empty
        End If

        ' Set script appended flag
        mblnInterlinearScriptAppended = True

        Dim sbScript As New StringBuilder

        sbScript.Append(AddJqueryUIScript)

        sbScript.Append(CreateScriptVariables)

        sbScript.Append(Utility.CreateDynamicScriptTag("scripts/Interlinear.js"))

        sbScript.Append(Utility.NewLine)
        AppendPageJumpScript()
        Return sbScript.ToString
    End Function
#End Region

End Class
