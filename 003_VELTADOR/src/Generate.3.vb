' Builds the opening body tag for an item page, asks an event handler for the work-area markup,
' and writes a hidden learning-content placeholder. BodyTag picks a CSS class from the item type,
' adds cut, copy and paste blockers from a bit mask, and assembles the onload script. Essay item
' types may also get an editor script tag appended after the tag. GetWorkArea hands the
' page-scoped item fields to the BuildWorkArea event and returns what the handler leaves in its
' output argument. DisplayLearningContent uses a flag so that once the placeholder has been
' written, later calls return an empty string.
Imports System
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Math
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports ITS.TagParsing
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data.AccessObjects.Extensions
Imports ITS.Storage
Imports BRIDATOR.Data
Imports BRIDATOR.Exception.LoggingService
Imports BRIDATOR.Exception

Partial Public Class Generate
#Region "Body Tag and Pre-Set Rendering Options"
    ''' <summary>
    ''' The function name doubles as a local holding the tag text up to BodyAttribute. The Return
    ''' adds the blockers, the onload attribute, the closing "&gt;" and any essay script, so callers
    ''' get a complete opening tag.
    ''' </summary>
    Public Function BodyTag(ByVal BodyAttribute As String) As String
        ' on_load collects JavaScript snippets that are spliced into the onload attribute between
        ' the vContentLoaded flag and the VELTADORFirstAction call.
        Dim on_load As [String] = ""
        Dim essayScript As [String] = ""

        If Not mstrItemType Is Nothing Then
            ' ToLowerInvariant makes the match case-insensitive, so "MultipleChoice" and
            ' "multiplechoice" both select ITSMultipleChoice.
            Select Case mstrItemType.ToLowerInvariant
                Case "multiplechoice"
                    BodyTag = "<body class=""ITSMultipleChoice"" " & BodyAttribute

                Case "lab"
                    BodyTag = "<body class=""ITSLab"" " & BodyAttribute

                Case "customitem"
                    BodyTag = "<body class=""ITSCustomItem"" " & BodyAttribute

                Case "customreview"
                    BodyTag = "<body class=""ITSCustomReview"" " & BodyAttribute

                Case "essay"
                    BodyTag = "<body class=""ITSEssay"" " & BodyAttribute

                    ' File, equation, graph and TinyMCE entry hit the empty case, which leaves
                    ' on_load and essayScript empty. Every other entry type gets enableText() and
                    ' the EssayEditor.js tag.
                    Select Case EssayEntryType
                        Case EssayEntry.File, EssayEntry.ETSEquation, EssayEntry.ETSGraph, EssayEntry.TinyMCE
                        Case Else
                            on_load = " enableText(); "

                            essayScript = Utility.CreateDynamicScriptTag("scripts/EssayEditor.js", False)
                    End Select

                ' Unlike "essay", this type always loads the essay editor, whatever EssayEntryType
                ' holds.
                Case "essayselect"
                    BodyTag = "<body class=""ITSEssaySelect"" " & BodyAttribute

                    ' insert essay editor javascript;
                    on_load = " enableText(); "

                    essayScript = Utility.CreateDynamicScriptTag("scripts/EssayEditor.js", False)

                Case "pointclick"
                    BodyTag = "<body class=""ITSPointClick"" " & BodyAttribute

                Case "activearea"
                    BodyTag = "<body class=""ITSActiveAreaBody"" " & BodyAttribute

                Case "hotarea"
                    BodyTag = "<body class=""ITSHotAreaBody"" " & BodyAttribute

                Case "dragdrop"
                    BodyTag = "<body class=""ITSDragDropBody"" " & BodyAttribute

                Case "activescreen"
                    BodyTag = "<body class=""ITSActiveScreenBody"" " & BodyAttribute

                Case "interlinear"
                    BodyTag = "<body class=""ITSInterlinearBody"" " & BodyAttribute

                Case "wordselect"
                    BodyTag = "<body class=""ITSWordSelectBody"" " & BodyAttribute

                Case "griddedresponse"
                    BodyTag = "<body class=""ITSGriddedResponseBody"" " & BodyAttribute

                Case "sequencing"
                    BodyTag = "<body class=""ITSSequencingBody"" " & BodyAttribute

                Case "buildlist"
                    BodyTag = "<body class=""ITSBuildListBody"" " & BodyAttribute

                Case "programming"
                    BodyTag = "<body class=""ITSProgramming"" " & BodyAttribute

                Case "fillinblank"
                    BodyTag = "<body class=""ITSFillinBlank"" " & BodyAttribute

                Case "display"
                    BodyTag = "<body class=""ITSDisplay"" " & BodyAttribute

                Case "custom"
                    BodyTag = "<body class=""ITSCustom"" " & BodyAttribute

                Case "audiocapture"
                    BodyTag = "<body class=""ITSAudioCapture"" " & BodyAttribute

                Case "scorereport"
                    BodyTag = "<body class=""ITSScoreReport""" & BodyAttribute

                Case "htmlsimulation"
                    BodyTag = "<body class=""ITSHTMLSimulation""" & BodyAttribute

                ' "simulationhost" shares the ITSHTMLSimulation class with "htmlsimulation", so
                ' both get the same page styling.
                Case "simulationhost"
                    BodyTag = "<body class=""ITSHTMLSimulation""" & BodyAttribute

                Case "comment"
                    BodyTag = "<body class=""ITSComment""" & BodyAttribute

                Case "readingpassage"
                    BodyTag = "<body class=""ITSReadingPassage""" & BodyAttribute
                    ' Line numbering is switched on only when the line-numbering value is
                    ' numeric. The try/catch keeps a client-side failure there from stopping
                    ' VELTADORFirstAction later in the same onload.
                    If (Utility.IsStringNumeric(GetStyleAttribute("ITSLineNumber", "line-numbering", ""), Nothing)) Then
                        on_load &= " try{toggleLineNum();}catch(e){} "
                    End If

                Case "optionselect"
                    BodyTag = "<body class=""ITSOptionSelect""" & BodyAttribute

                Case "passageselect"
                    BodyTag = "<body class=""ITSPassageSelect""" & BodyAttribute
                    on_load &= " veltador.initializePassage(); "

                Case "matching"
                    BodyTag = "<body class=""ITSMatching""" & BodyAttribute
                    on_load &= " veltador.initializeMatching(); "

                Case "matrix"
                    BodyTag = "<body class=""ITSMatrix""" & BodyAttribute

                Case "inputtext"
                    BodyTag = "<body class=""ITSInputText""" & BodyAttribute

                Case "shortanswer"
                    BodyTag = "<body class=""ITSShortAnswer""" & BodyAttribute

                Case "inputfraction"
                    BodyTag = "<body class=""ITSInputFraction""" & BodyAttribute

                Case "inputnumber"
                    BodyTag = "<body class=""ITSInputNumber""" & BodyAttribute

                Case "performancebased"
                    BodyTag = "<body class=""ITSTaskWindow""" & BodyAttribute

                ' This type reuses the ITSPassageSelect class but runs setupPassageHighlights
                ' instead of initializePassage.
                Case "passagehighlight"
                    BodyTag = "<body class=""ITSPassageSelect""" & BodyAttribute
                    Dim highlightColor = GetStyleAttribute("ITSPassageHighlight", "color", "")
                    on_load &= "veltador.setupPassageHighlights();"

                Case "remoteitem"
                    BodyTag = "<body class=""ITSRemoteItem""" & BodyAttribute

                Case "liveapplication"
                    BodyTag = "<body class=""ITSLiveApplication""" & BodyAttribute

                Case "external"
                    BodyTag = "<body class=""ITSExternal""" & BodyAttribute

                Case "externalapplication"
                    BodyTag = "<body class=""ITSExternalApplication""" & BodyAttribute

                ' An unrecognised type gets ITSDisplay, the same class used when mstrItemType is
                ' Nothing.
                Case Else
                    BodyTag = "<body class=""ITSDisplay""" & BodyAttribute
            End Select
        Else
            BodyTag = "<body class=""ITSDisplay""" & BodyAttribute
        End If

        Dim strBody As New Text.StringBuilder
        ' EnableCutCopyPaste is a bit mask in which 1 allows cut, 2 allows copy and 4 allows
        ' paste, and each clear bit adds a handler that returns false. For example, 6 And 1 = 0
        ' blocks cut, while 6 And 2 = 2 and 6 And 4 = 4 leave copy and paste allowed.
        If (EnableCutCopyPaste And 1) = 0 Then
            strBody.Append(" oncut=""return false;""")
        End If
        If (EnableCutCopyPaste And 2) = 0 Then
            strBody.Append(" oncopy=""return false;""")
        End If
        If (EnableCutCopyPaste And 4) = 0 Then
            strBody.Append(" onpaste=""return false;""")
        End If

        ' The onload handler sets vContentLoaded first, then runs the type-specific start-up
        ' code, and calls VELTADORFirstAction only if the page defines it. The essay editor script
        ' tag comes right after the opening body tag.
        Return BodyTag & strBody.ToString & " onload=""vContentLoaded=true;" & on_load & _
            "if( typeof VELTADORFirstAction == 'function' ) VELTADORFirstAction();" & _
            """>" & essayScript
    End Function

#End Region

#Region "Work Area Related Properties"
    'object responsible for creating the render for the work area


    'page scoped variable about current item in process

    'page scoped variables about the item's answer

    'ITS/ETS option

    'xml parsed from globalized fields of the item.
#End Region

    ''' <summary>
    ''' workArea starts empty and is passed to the BuildWorkArea event along with the current item's
    ''' type, sequence, answers, parsed XML areas, script buffers and test options. The method
    ''' returns whatever workArea holds after the event, so with no handler attached the result is
    ''' an empty string.
    ''' </summary>
    Private Function GetWorkArea(ByRef imageCount As Integer) As String
        Dim workArea As String = String.Empty
        RaiseEvent BuildWorkArea(mstrItemType, mlngItemSequence, mstrItemAnswer, mstrItemAnswers, mxmlWorkArea, mxmlSourceArea, mxmlGroups, mstrPageLoadScript, mstrOnJQueryReadyScript, mlngTestOptions, workArea, imageCount)
        Return workArea
    End Function

    ''' <summary>
    ''' The div is written only when solutions are allowed or displayed and the URL is not blank.
    ''' The URL itself is only checked and is not written into the markup. The div is hidden with
    ''' display:none and aria-hidden, and it carries the item sequence and name as attributes.
    ''' </summary>
    Friend Function DisplayLearningContent(ByVal learningContentUrl As String) As String
        Dim strContent As New Text.StringBuilder
        If Not mblnLearningContentDisplayed Then
            If AllowSolutions OrElse DisplaySolutions Then
                If Not String.IsNullOrWhiteSpace(learningContentUrl) Then
                    strContent.Append("<div solution=""")
                    strContent.Append(mlngItemSequence)
                    strContent.Append(""" itemName=""")
                    strContent.Append(mstrItemName)
                    strContent.Append(""" class=""LCSOLUTION"" aria-hidden=""true"" style=""position:relative;display:none;""></div>")
                    strContent.Append(Utility.NewLine)
                    ' The flag is set only when a div is actually written, so a call with a blank
                    ' URL, or with solutions off, does not use up the single placement.
                    mblnLearningContentDisplayed = True
                End If
            End If
        End If
        ' An empty string comes back whenever any guard fails, so callers can append the result
        ' unconditionally.
        Return strContent.ToString
    End Function

End Class
