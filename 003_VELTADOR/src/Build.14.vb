' Builds the HTML and script fragments a page needs: annotation page data, script tags for
' highlighting, notes, display, frameset and dialog features, label images, and text-to-speech
' entries. Most methods append tags built by CreateDynamicScriptTag, usually passing IgnoreCache,
' and return the result as a string. Annotation and text-to-speech output is collected in
' class-level builders, counters and lists (msbAnnotationSetupScript, mintAnnotatedItemCount,
' mobjTextToSpeechStrings, mintTextToSpeechCounter, malTextToSpeech), which are created on first
' use and keep growing across calls on the same instance. GetAnnotationScript therefore emits
' every annotation entry written so far, and the text-to-speech handler fills its builder one
' event at a time.
#Region " Imports "

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Imports BRIDATOR.BrowserInformation
Imports ITS.Scripting
Imports ITS.TagParsing
Imports BRIDATOR.Utilities.Extensions
Imports BRIDATOR.Utilities.Logging
Imports ITS.Web.Utility
Imports VELTADOR.Storage
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Newtonsoft.Json.Linq

#End Region

Partial Public Class Build

#Region " Class Members "

#End Region

#Region " Generation "
#End Region

    ''' <summary>
    '''   Creates the html for the annotation script
    ''' </summary>
    Private Function GetAnnotationScript(strURID As String) As String
        ' Declare variables
        Dim lobjScript As StringBuilder

        ' Initialize variables
        lobjScript = New StringBuilder()

        ' AddAnnotationPageData receives Nothing as its second argument and the current
        ' mintEnableAnnotations value, and is expected to fill mcolAnnontationData before the loop
        ' below reads it.
        If mudtPageCaller <> EnumPageCaller.EnumBuildItem OrElse mblnBuildItemFromCache Then ' This is being called outside of Build.BuildItem or BuildItem was run is cached item has not been modified
            '   thus we will need to generate pageData so annotation can run
            AddAnnotationPageData(strURID, Nothing, mintEnableAnnotations)
        End If

        ' The builder is a class field created once and then reused, so entries written by earlier
        ' calls stay in it and appear again in later output.
        If (msbAnnotationSetupScript Is Nothing) Then
            msbAnnotationSetupScript = New StringBuilder
        End If

        ' A separator is added only when earlier entries exist, so this call's first entry does
        ' not run onto the end of the previous call's last entry.
        If (msbAnnotationSetupScript.Length > 0) Then msbAnnotationSetupScript.Append(NewLine)

        If mcolAnnontationData Is Nothing Then
            mcolAnnontationData = New Collection
        End If

        ' Entries are numbered by the running mintAnnotatedItemCount rather than by loop position.
        ' If two entries were written earlier and the collection holds one item, that item becomes
        ' vANPageData[2] and the count becomes 3. This method does not remove items from the
        ' collection.
        For Each objAnnotationData As AnnotationData In mcolAnnontationData
            msbAnnotationSetupScript.Append("vANPageData[")
            msbAnnotationSetupScript.Append(mintAnnotatedItemCount)
            msbAnnotationSetupScript.Append("] = {urid: '")

            ' Backslashes become forward slashes because the urid is placed inside a single-quoted
            ' JavaScript string, where a backslash would start an escape sequence.
            msbAnnotationSetupScript.Append(objAnnotationData.Urid.Replace("\"c, "/"c))

            msbAnnotationSetupScript.Append("', id: ")
            ' Only the first element is tested. When it is set, every element from 0 to UBound is
            ' written quoted and comma-separated, so {"a","b"} becomes new Array('a','b').
            ' Otherwise the id is the JavaScript literal null.
            If (objAnnotationData.ElementIds(0) IsNot Nothing) Then
                msbAnnotationSetupScript.Append("new Array(")
                For intIndex As Integer = 0 To UBound(objAnnotationData.ElementIds)
                    If (intIndex > 0) Then msbAnnotationSetupScript.Append(",")
                    msbAnnotationSetupScript.Append("'")
                    msbAnnotationSetupScript.Append(objAnnotationData.ElementIds(intIndex))
                    msbAnnotationSetupScript.Append("'")
                Next
                msbAnnotationSetupScript.Append(")")
            Else
                msbAnnotationSetupScript.Append("null")
            End If

            msbAnnotationSetupScript.Append(", flag: ")
            ' Flags is appended through StringBuilder.Append, giving its numeric text in the
            ' object literal.
            msbAnnotationSetupScript.Append(objAnnotationData.Flags)
            msbAnnotationSetupScript.Append("};")
            mintAnnotatedItemCount += 1
        Next

        ' The declared count is the total number of entries written by this and all earlier calls,
        ' which matches the highest vANPageData index plus one.
        lobjScript.Append("<script>var vANPageDataCount = ")
        lobjScript.Append(mintAnnotatedItemCount)
        lobjScript.Append(";")
        lobjScript.Append(NewLine)
        lobjScript.Append("var vANPageData = new Array();")
        lobjScript.Append(NewLine)
        If (msbAnnotationSetupScript IsNot Nothing) Then
            lobjScript.Append(msbAnnotationSetupScript.ToString())
            lobjScript.Append(NewLine)
        End If
        lobjScript.Append("</script>")
        lobjScript.Append(NewLine)
        ' Annotation.js comes after the inline block, so in document order vANPageDataCount and
        ' vANPageData are declared before that file's tag.
        lobjScript.Append(CreateDynamicScriptTag("scripts/Annotation.js", IgnoreCache))
        lobjScript.Append(NewLine)

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    '''   Gets the rangy script to be added to header of annotatable items
    ''' </summary>
    Private Function GetRangyCoreScripts() As String
        ' The four rangy files are listed with core first and the plugins after it. They pass
        ' False rather than the IgnoreCache setting that the project's own scripts use.
        Dim lobjScript As New StringBuilder

        lobjScript.Append(CreateDynamicScriptTag("scripts/rangy/rangy-core.js", False))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/rangy/rangy-textrange.js", False))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/rangy/rangy-classapplier.js", False))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/rangy/rangy-highlighter.js", False))
        lobjScript.Append(NewLine)

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    ''' Adds the rangy selection save/restore plugin, which passes False, followed by
    ''' Highlighting.js, which follows IgnoreCache. The rangy core files are not included here.
    ''' </summary>
    Private Function GetHighlightingScript() As String
        Dim lobjScript As New StringBuilder

        lobjScript.Append(CreateDynamicScriptTag("scripts/rangy/rangy-selectionsaverestore.js", False))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/Highlighting.js", IgnoreCache))
        lobjScript.Append(NewLine)

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    '''   Gets the Notes script to be added to the header of annotatable items
    ''' </summary>
    Private Function GetNotesScript() As String
        ' Returns one Notes.js tag followed by a line break.
        Dim lobjScript As New StringBuilder

        lobjScript.Append(CreateDynamicScriptTag("scripts/Notes.js", IgnoreCache))
        lobjScript.Append(NewLine)

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    '''   Creates the html for the display items
    ''' </summary>
    Private Function GetDisplayScript() As String
        ' Declare variables
        Dim lobjScript As StringBuilder

        ' Initialize variables
        lobjScript = New StringBuilder()

        ' The ErrorUrl property decides whether the block is written, but the value written is
        ' mstrErrorUrl. It is percent-encoded on the server and decoded in the browser, so quotes
        ' and other special characters travel inside the double-quoted literal as escapes.
        If (Not String.IsNullOrEmpty(ErrorUrl)) Then
            lobjScript.Append("<script>var vErrorUrl = decodeURIComponent(""")
            lobjScript.Append(EncodeURIComponent(mstrErrorUrl))
            lobjScript.Append(""");</script>")
            lobjScript.Append(NewLine)
        End If
        lobjScript.Append(CreateDynamicScriptTag("scripts/ForceClose.js", IgnoreCache))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/Images.js", IgnoreCache))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/Display.js", IgnoreCache))
        lobjScript.Append(NewLine)

        ' When BuildGenerate is Nothing, only the three fixed script tags are returned.
        If (BuildGenerate IsNot Nothing) Then
            lobjScript.Append(BuildGenerate.DisplayPageScript())
        End If

        Return lobjScript.ToString()
    End Function

    Private Function GetReadingPassageScript() As String
        ' The stored resource text is returned as is, with no script tag wrapping or line break
        ' added.
        Return Resources.GetResource("ReadingPassagePrintHead")
    End Function

    Private Function GetFramesetSkinScript() As String
        Dim lobjScript As StringBuilder

        lobjScript = New StringBuilder
        ' The translations URL carries the program id and the language, which falls back to "ENU"
        ' when Language is empty. custom=1 is added only when bit 0 of CustomOptions is set: 3 And
        ' 1 = 1 adds it, while 2 And 1 = 0 does not.
        lobjScript.Append("<script src=""VELTADORTranslations.aspx?programid=")
        lobjScript.Append(ProgramID)
        lobjScript.Append("&language=")
        If (Not String.IsNullOrEmpty(Language)) Then
            lobjScript.Append(Language)
        Else
            lobjScript.Append("ENU")
        End If
        If (CustomOptions And 1) = 1 Then lobjScript.Append("&custom=1")
        lobjScript.Append("""></script>")
        lobjScript.Append(NewLine)

        lobjScript.Append("<script>")
        lobjScript.Append(NewLine)
        If ((Not String.IsNullOrEmpty(ErrorUrl))) Then
            lobjScript.Append("var vErrorUrl = decodeURIComponent(""")
            lobjScript.Append(EncodeURIComponent(mstrErrorUrl))
            lobjScript.Append(""");")
            lobjScript.Append(NewLine)
        End If
        ' %resultid% and %restart% are written as literal tokens. Nothing in this method replaces
        ' them, so the returned text still contains them.
        lobjScript.Append("vResultId = %resultid%;")
        lobjScript.Append(NewLine)
        lobjScript.Append("vVeltadorTBsd = decodeURIComponent(""%restart%"");")
        lobjScript.Append(NewLine)
        lobjScript.Append("</script>")
        lobjScript.Append(NewLine)

        ' These tags follow the inline block, so vErrorUrl, vResultId and vVeltadorTBsd are
        ' assigned earlier in document order than any of these files.
        lobjScript.Append(CreateDynamicScriptTag("scripts/json2.min.js", IgnoreCache))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/ForceClose.js", IgnoreCache))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/SpeechSynthesis.js", IgnoreCache))
        lobjScript.Append(NewLine)
        lobjScript.Append(CreateDynamicScriptTag("scripts/FramesetSkin.js", IgnoreCache))
        lobjScript.Append(NewLine)

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    ''' Each flag is read once into a local variable. FramesetAnnotation.js is written once when
    ''' either feature is on, and always before the feature files. Both on gives three tags, notes
    ''' only gives annotation plus notes, and neither gives an empty string.
    ''' </summary>
    Private Function GetDynamicFramesetSkinScript() As String
        Dim lobjScript As StringBuilder
        Dim lblnEnableHighlighting As Boolean
        Dim lblnEnableNotes As Boolean

        lobjScript = New StringBuilder()
        lblnEnableHighlighting = EnableHighlighting
        lblnEnableNotes = EnableNotes

        If (lblnEnableHighlighting OrElse lblnEnableNotes) Then
            lobjScript.Append(CreateDynamicScriptTag("scripts/FramesetAnnotation.js", IgnoreCache))
            lobjScript.Append(NewLine)
        End If

        If (lblnEnableHighlighting) Then
            lobjScript.Append(CreateDynamicScriptTag("scripts/FramesetHighlighting.js", IgnoreCache))
            lobjScript.Append(NewLine)
        End If

        If (lblnEnableNotes) Then
            lobjScript.Append(CreateDynamicScriptTag("scripts/FramesetNotes.js", IgnoreCache))
            lobjScript.Append(NewLine)
        End If

        Return lobjScript.ToString()
    End Function

    ''' <summary>
    ''' This helper and the ones after it each return a single tag with no trailing line break,
    ''' unlike the builder-based methods above.
    ''' </summary>
    Private Function GetNavigationScript() As String
        Return CreateDynamicScriptTag("scripts/Navigation.js", IgnoreCache)
    End Function

    Private Function GetSimulationScript() As String
        Return CreateDynamicScriptTag("scripts/Simulation.js", IgnoreCache)
    End Function

    Private Function GetKeyBlockScript() As String
        Return CreateDynamicScriptTag("scripts/Keyblock.js", IgnoreCache)
    End Function

    Private Function GetScoreDialogScript() As String
        Return CreateDynamicScriptTag("scripts/ScoreDialog.js", IgnoreCache)
    End Function

    Private Function GetItemReviewScript() As String
        Return CreateDynamicScriptTag("scripts/ItemReview.js", IgnoreCache)
    End Function

    Private Function GetItemPreviewScript() As String
        Return CreateDynamicScriptTag("scripts/ItemPreview.js", IgnoreCache)
    End Function

    ''' <summary>
    ''' When IgnoreITSProtocolParsing is set, the source comes back unchanged. Otherwise parsing is
    ''' delegated with the current language, program, form, storage, secured-links flag, container
    ''' version and the caller's caching key.
    ''' </summary>
    Friend Function ParseITSProtocol(strItemSrc As String, cachingKey As String) As String
        If (Not IgnoreITSProtocolParsing) Then
            Return InternalParseITSProtocol(strItemSrc, Language, ProgramID, FormID, mobjStorage, mblnHasSecuredLinks, ContainerVersion, cachingKey)
        Else
            Return strItemSrc
        End If
    End Function

    ''' <summary>
    ''' Finds the first and last item numbers shown in review-table column intColumnNumber (1-based)
    ''' and returns them through the ByRef start and end parameters. The array is sized to the
    ''' requested column, so index 0 is unused and later columns are never computed. Integer
    ''' division by intTotalColumns means it must not be zero.
    ''' </summary>
    Private Sub CalculateReviewTableItems(ByRef intColumnNumber As Integer, ByRef intTotalColumns As Integer, ByRef intStartItem As Integer, ByRef intEndItem As Integer)
        Dim lintPageTotalItems As Integer, lintMinNumberQsInColumns As Integer, lintRemainNumberQs As Integer
        Dim lintNumberQsOfColumns() As Integer, i As Integer
        Dim lintTotalPreviousItems As Integer

        lintPageTotalItems = mobjNavigator.CurrentPage.TotalQuestions

        lintMinNumberQsInColumns = lintPageTotalItems \ intTotalColumns
        lintRemainNumberQs = lintPageTotalItems Mod intTotalColumns

        ReDim lintNumberQsOfColumns(intColumnNumber)
        ' Every column before the last gets one extra question, capped by the questions still
        ' left, whenever any remainder exists, and the last column takes what is left. For 10
        ' questions in 3 columns this gives 4, 4 and 2, so column 3 spans items 9 to 10.
        For i = 1 To intColumnNumber
            If (i < intTotalColumns) Then
                ' When there are fewer questions than columns, no column gets an extra question.
                ' For 2 questions in 3 columns, the minimum is 0, so columns 1 and 2 get 0 and the
                ' last column gets both.
                If (lintRemainNumberQs > 0 AndAlso lintPageTotalItems >= intTotalColumns) Then
                    lintNumberQsOfColumns(i) = Math.Min(lintMinNumberQsInColumns + 1, lintPageTotalItems - lintTotalPreviousItems)
                Else
                    lintNumberQsOfColumns(i) = lintMinNumberQsInColumns
                End If
            Else
                lintNumberQsOfColumns(i) = lintPageTotalItems - lintTotalPreviousItems
            End If

            ' Only columns before the requested one are summed, so lintTotalPreviousItems ends up
            ' as the count of items placed to its left.
            If (i < intColumnNumber) Then
                lintTotalPreviousItems += lintNumberQsOfColumns(i)
            End If
        Next i

        'This will hide this column
        If (lintNumberQsOfColumns(intColumnNumber) = 0) Then
            ' With 2 questions in 3 columns, asking for column 1 returns 0 and 0, which tells the
            ' caller to hide that column.
            intStartItem = 0
            intEndItem = 0
            Return
        End If

        ' For 10 questions in 3 columns, column 2 has 4 items before it and holds 4 itself, so it
        ' spans items 5 to 8.
        intStartItem = lintTotalPreviousItems + 1
        intEndItem = intStartItem + lintNumberQsOfColumns(intColumnNumber) - 1
    End Sub

    ''' <summary>
    ''' When BuildGenerate.Scramble is off, the text is returned unchanged. Otherwise a new handler,
    ''' with both equation flags cleared, is attached to a tag parser over the text. The scrambled
    ''' result is read from the handler after Start returns.
    ''' </summary>
    Friend Function ScrambleText(textToScramble As String) As String
        Dim lobjTagParser As TagParser
        Dim scrambleHandler As ScrambleTagHandler

        If (BuildGenerate.Scramble) Then
            lobjTagParser = New TagParser
            scrambleHandler = New ScrambleTagHandler

            scrambleHandler.InLatexEquation = False
            scrambleHandler.InMathMLEquation = False

            lobjTagParser.TagHandler = scrambleHandler
            lobjTagParser.ParseData = textToScramble
            lobjTagParser.Start()

            Return scrambleHandler.ScrambledHtml
        Else
            Return textToScramble
        End If
    End Function

    ''' <summary>
    '''   Gets the scrambleimageURl from runtime settings
    ''' </summary>
    Private Function GetScrambleImgUrl(heightString As String, widthString As String, label As String, colorString As String, borderString As String, _
        fontName As String, fontSizeString As String, textColorString As String, borderColorString As String, labelVAlign As String, labelHAlign As String, _
        labelFormat As String) _
        As String

        ' Declare variables
        Dim lintBorder As Integer
        Dim lintHeight As Integer
        Dim lintWidth As Integer
        Dim lintStartX As Integer
        Dim lintStartY As Integer
        Dim lsngFontSize As Single
        Dim lobjColor As System.Drawing.Color
        Dim lobjBrush As System.Drawing.Brush
        Dim lobjFont As System.Drawing.Font
        Dim lobjStringBuilder As StringBuilder
        Dim lblnIsVertical As Boolean

        ' Initialize variables
        lobjStringBuilder = New StringBuilder
        lintBorder = 0
        lintHeight = 0
        lintWidth = 0
        lintStartX = 0
        lintStartY = 0
        lsngFontSize = 8
        lobjColor = System.Drawing.Color.Black
        lobjBrush = Nothing
        lobjFont = Nothing
        lblnIsVertical = False

        ' A "px" suffix is removed whatever its letter case, so "40PX " becomes "40". A value that
        ' still fails to parse becomes 0.
        If (heightString.IndexOf("px", StringComparison.OrdinalIgnoreCase) >= 0) Then heightString = Regex.Replace(heightString, "px", "", RegexOptions.IgnoreCase).Trim()
        If (widthString.IndexOf("px", StringComparison.OrdinalIgnoreCase) >= 0) Then widthString = Regex.Replace(widthString, "px", "", RegexOptions.IgnoreCase).Trim()

        If Not Int32.TryParse(heightString, lintHeight) Then
            lintHeight = 0
        End If

        If Not Int32.TryParse(widthString, lintWidth) Then
            lintWidth = 0
        End If

        If (String.IsNullOrEmpty(labelFormat)) Then
            labelFormat = "horizontal"
        End If

        ' For vertical labels, width and height are swapped so the text is drawn horizontally and
        ' the image is rotated afterwards. A request of width 30 and height 100 draws on a 100x30
        ' canvas, which rotates back to 30x100.
        If (labelFormat.Equals("vertical", StringComparison.OrdinalIgnoreCase)) Then
            lblnIsVertical = True
            Dim temp As Integer = lintWidth
            lintWidth = lintHeight
            lintHeight = temp
        End If

        ' Every browser except type Other below version 8 gets the image inline as a GIF data URI.
        ' The rest get a URL to VELTADORImage.aspx carrying the same settings.
        If (mudtBrowserType <> Generate.BrowserType.Other OrElse
            mdecBrowserVersion >= 8) Then
            Using lobjBitmap As System.Drawing.Bitmap = New System.Drawing.Bitmap(lintWidth, lintHeight)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(lobjBitmap)
                    g.PageUnit = System.Drawing.GraphicsUnit.Pixel
                    ' The border applies only when its value parses as a number above 0. The whole
                    ' bitmap is filled with the border color (blue by default), then the inner
                    ' area shrinks by the border on every side. A 100x30 image with border 2 gets
                    ' its background at (2,2) with size 96x26.
                    If (Not String.IsNullOrEmpty(borderString)) Then
                        If Int32.TryParse(borderString, lintBorder) Then
                            If (lintBorder > 0) Then
                                lobjColor = System.Drawing.Color.Blue
                                If (Not String.IsNullOrEmpty(borderColorString)) Then
                                    lobjColor = System.Drawing.Color.FromName(borderColorString)
                                End If
                                lobjBrush = New System.Drawing.SolidBrush(lobjColor)
                                g.FillRectangle(lobjBrush, 0, 0, lintWidth, lintHeight)
                                lobjBrush.Dispose()
                                lintStartX += lintBorder
                                lintStartY += lintBorder
                                lintWidth -= (lintBorder * 2)
                                lintHeight -= (lintBorder * 2)
                            End If
                        End If
                    End If
                    ' The background fills the inner rectangle, in light blue unless a color name
                    ' is given.
                    lobjColor = System.Drawing.Color.LightBlue
                    If (Not String.IsNullOrEmpty(colorString)) Then
                        lobjColor = System.Drawing.Color.FromName(colorString)
                    End If
                    lobjBrush = New System.Drawing.SolidBrush(lobjColor)
                    g.FillRectangle(lobjBrush, lintStartX, lintStartY, lintWidth, lintHeight)
                    lobjBrush.Dispose()

                    ' A font size that is not numeric or fails to parse as Single falls back to 8.
                    If (Not IsNumeric(fontSizeString) OrElse Not Single.TryParse(fontSizeString, lsngFontSize)) Then
                        lsngFontSize = 8.0F
                    End If
                    lobjFont = New System.Drawing.Font(fontName, lsngFontSize)

                    lobjColor = System.Drawing.Color.Black
                    If (Not String.IsNullOrEmpty(textColorString)) Then
                        lobjColor = System.Drawing.Color.FromName(textColorString)
                    End If

                    lobjBrush = New System.Drawing.SolidBrush(lobjColor)

                    Dim sf = New System.Drawing.StringFormat
                    sf.FormatFlags = System.Drawing.StringFormatFlags.DirectionRightToLeft

                    If (String.IsNullOrEmpty(labelVAlign)) Then
                        labelVAlign = "middle"
                    End If

                    If (String.IsNullOrEmpty(labelHAlign)) Then
                        labelHAlign = "center"
                    End If

                    ' The label is measured in the chosen font and placed inside the inner
                    ' rectangle. Any value other than top or bottom centers it vertically, and any
                    ' value other than left or right centers it horizontally. With an inner height
                    ' of 26 starting at y 2 and a text height of 14, centering gives posY = 2 + 6
                    ' = 8.
                    Dim imageSize = g.MeasureString(label, lobjFont)
                    Dim posX As Single = lintStartX
                    Dim posY As Single = lintStartY
                    Select Case labelVAlign
                        Case "top"
                            posY = lintStartY
                        Case "bottom"
                            posY = lintStartY + lintHeight - imageSize.Height
                        Case Else
                            posY = lintStartY + (lintHeight - imageSize.Height) / 2
                    End Select

                    Select Case labelHAlign
                        Case "left"
                            posX = lintStartX
                        Case "right"
                            posX = lintStartX + lintWidth - imageSize.Width
                        Case Else
                            posX = lintStartX + (lintWidth - imageSize.Width) / 2
                    End Select

                    g.DrawString(label, lobjFont, lobjBrush, posX, posY, System.Drawing.StringFormat.GenericTypographic)
                    lobjBrush.Dispose()
                    lobjFont.Dispose()
                    sf.Dispose()

                    ' The rotation happens after all drawing, turning the swapped canvas back to
                    ' the requested orientation.
                    If (lblnIsVertical) Then
                        lobjBitmap.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                    End If

                    ' The bitmap is encoded as a GIF in memory, copied into a byte array of the
                    ' stream's length, and returned as a base64 data URI.
                    Using lobjMemoryStream As MemoryStream = New MemoryStream
                        lobjBitmap.Save(lobjMemoryStream, System.Drawing.Imaging.ImageFormat.Gif)
                        Dim lbImage(Convert.ToInt32(lobjMemoryStream.Length) - 1) As Byte
                        lobjMemoryStream.Position = 0
                        lobjMemoryStream.Read(lbImage, 0, Convert.ToInt32(lobjMemoryStream.Length))
                        lobjStringBuilder.Append("data:image/gif;base64,")
                        lobjStringBuilder.Append(Convert.ToBase64String(lbImage))
                    End Using
                End Using
            End Using
        Else
            Dim lobjUrl = New StringBuilder
            ' The query string carries the integer width and height (already stripped of px and
            ' swapped for vertical labels) plus only the non-empty settings, each URL-encoded.
            ' Default alignments are set only in the drawing branch, so empty alignments are
            ' simply left out here.
            lobjStringBuilder.Append("VELTADORImage.aspx?Height=")
            lobjStringBuilder.Append(lintHeight)
            lobjStringBuilder.Append("&Width=")
            lobjStringBuilder.Append(lintWidth)

            If (Not String.IsNullOrEmpty(label)) Then
                lobjStringBuilder.Append("&Label=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(label))
            End If

            If (Not String.IsNullOrEmpty(colorString)) Then
                lobjStringBuilder.Append("&Color=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(colorString))
            End If

            If (Not String.IsNullOrEmpty(borderString)) Then
                lobjStringBuilder.Append("&Border=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(borderString))
            End If

            If (Not String.IsNullOrEmpty(fontName)) Then
                lobjStringBuilder.Append("&FontName=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(fontName))
            End If

            If (Not String.IsNullOrEmpty(fontSizeString)) Then
                lobjStringBuilder.Append("&FontSize=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(fontSizeString))
            End If

            If (Not String.IsNullOrEmpty(textColorString)) Then
                lobjStringBuilder.Append("&TextColor=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(textColorString))
            End If

            If (Not String.IsNullOrEmpty(borderColorString)) Then
                lobjStringBuilder.Append("&BorderColor=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(borderColorString))
            End If

            If (Not String.IsNullOrEmpty(labelVAlign)) Then
                lobjStringBuilder.Append("&LabelVAlign=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(labelVAlign))
            End If

            If (Not String.IsNullOrEmpty(labelHAlign)) Then
                lobjStringBuilder.Append("&LabelHAlign=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(labelHAlign))
            End If

            If (Not String.IsNullOrEmpty(labelFormat)) Then
                lobjStringBuilder.Append("&LabelFormat=")
                lobjStringBuilder.Append(HttpUtility.UrlEncode(labelFormat))
            End If
        End If

        Return lobjStringBuilder.ToString()
    End Function

    ''' <summary>
    '''   Adds String to text to speak
    ''' </summary>
    Private Sub BuildGenerate_AddTextToSpeechString(textToSpeakUrid As String, _
                                                    isOption As Boolean, _
                                                    optionSequence As Integer, _
                                                    ByRef stringPart As String, _
                                                    itemIndex As Integer) Handles BuildGenerate.AddTextToSpeechString
        ' Handles BuildGenerate's AddTextToSpeechString event. It resolves the speech text, runs
        ' it through string, conditional-presentation and tag parsing, and appends one
        ' vTextToSpeak entry. It also records an ordering record and returns the entry index to
        ' the raiser through ByRef stringPart.
        Dim lstrTextToAdd As String
        Dim lblnIncludesTag As Boolean
        Dim lstrVariableName As String

        lstrTextToAdd = String.Empty
        lblnIncludesTag = False

        If (textToSpeakUrid.StartsWith("its://", StringComparison.Ordinal)) Then
            textToSpeakUrid = textToSpeakUrid.Substring(6)
        End If

        ' A reference starting with "~" is literal text with the marker removed. Any other
        ' reference is looked up in storage for the current language.
        If (Not textToSpeakUrid.StartsWith("~", StringComparison.Ordinal)) Then
            lstrTextToAdd = mobjStorage.GetString(textToSpeakUrid, mstrLanguage, lblnIncludesTag, True)
        Else
            lstrTextToAdd = textToSpeakUrid.Substring(1)
        End If

        ' Empty or missing text records nothing: stringPart stays unchanged and the counter does
        ' not advance.
        If (Not String.IsNullOrEmpty(lstrTextToAdd)) Then
            lstrTextToAdd = ParseStrings(lstrTextToAdd)

            ParseConditionalHtmlPresentationTags(lstrTextToAdd, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides _
                , DeliveryModes, ConfiguredTools, mobjNavigator)

            lstrTextToAdd = ParseTags(lstrTextToAdd, True)
            ' The raiser receives the current counter as text, which names the vTextToSpeak slot
            ' this entry is written to.
            stringPart = mintTextToSpeechCounter.ToString()

            lstrVariableName = "vTextToSpeak[" & stringPart & "]"

            If (mobjTextToSpeechStrings Is Nothing) Then
                mobjTextToSpeechStrings = New StringBuilder
            End If

            If (malTextToSpeech Is Nothing) Then
                malTextToSpeech = New ArrayList()
            End If

            ' TextToSpeechOrdering is used without New and its fields are assigned directly, so it
            ' is a structure. Each stored copy keeps the item, option flag, option sequence and
            ' array index together.
            Dim textToSpeakOrdering As TextToSpeechOrdering

            textToSpeakOrdering.ItemIndex = itemIndex
            textToSpeakOrdering.IsOption = isOption
            textToSpeakOrdering.OptionSequence = optionSequence
            textToSpeakOrdering.IndexValue = mintTextToSpeechCounter

            malTextToSpeech.Add(textToSpeakOrdering)

            ' The array declaration is written only while the builder is still empty, so it comes
            ' before the first entry and appears once.
            If (mobjTextToSpeechStrings.Length = 0) Then
                mobjTextToSpeechStrings.Append("var vTextToSpeak = new Array();")
                mobjTextToSpeechStrings.Append(NewLine)
                mintTextToSpeechCounter = 0
            End If
            ' For counter 5, item 2 and option 1, this writes vTextToSpeak[5] =
            ' {isOption:true,itemIndex:2,optionSeq:1,speechText:decodeURIComponent("...")}.
            ' optionSeq appears only when isOption is true.
            mobjTextToSpeechStrings.Append(lstrVariableName)
            mobjTextToSpeechStrings.Append(" = {isOption:")
            mobjTextToSpeechStrings.Append(isOption.ToString().ToLowerInvariant())
            mobjTextToSpeechStrings.Append(",itemIndex:")
            mobjTextToSpeechStrings.Append(itemIndex)
            If (isOption) Then
                mobjTextToSpeechStrings.Append(",optionSeq:")
                mobjTextToSpeechStrings.Append(optionSequence)
            End If
            mobjTextToSpeechStrings.Append(",speechText:decodeURIComponent(""")
            ' The speech text is percent-encoded so any quotes or line breaks stay inside the
            ' double-quoted literal until the browser decodes them.
            mobjTextToSpeechStrings.Append(EncodeURIComponent(lstrTextToAdd))
            mobjTextToSpeechStrings.Append(""")};")
            mobjTextToSpeechStrings.Append(NewLine)

            mintTextToSpeechCounter += 1
        End If
    End Sub

End Class
