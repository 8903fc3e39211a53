' Builds page HTML from parsed tags: item-part openings, essay parameters and image bars.
' GenerateOldItemPartStart writes an old-style item part's opening markup once per part. When
' option order is randomised, it instead stores a multiple-choice option's parameters and sequence
' for later reordering. BeginDocument resets the per-document state and computes the caching key,
' so it has to run before any parts are processed. AdjustEssayParamList and UpdateEssayTextParam
' rewrite entries in ParamList in place, resolving references through storage. GetImgBar draws a
' labelled bar as an inline GIF, or for IE below 8 points to VELTADORImage.aspx, then copies the
' tag's remaining attributes.
Imports VELTADOR.Storage
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports ITS.TagParsing
Imports VELTADOR.Storage.VELTADORUtility
Imports BRIDATOR.Utilities.Utility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO.File

Partial Public Class TagHandler
    Implements ITagHandler

#Region "Declarations"

#End Region

#Region "Private Subs"

    ''' <summary>
    ''' Runs only for old-style item parts whose start has not yet been written, with the cursor on
    ''' the part or its characters. Essay parts are skipped. The flag is set before any output, so a
    ''' later call for the same part does nothing.
    ''' </summary>
    Private Sub GenerateOldItemPartStart()
        If (Not mblnOldItemPartStartGenerated AndAlso mblnIsOldItemPart) Then
            If mudtCurLoc = CursorLocation.EnumItemPart OrElse mudtCurLoc = CursorLocation.EnumItemPartChars Then
                If Not mudtCurrentItemPart = Generate.ItemPartType.EnumEssay Then
                    mblnOldItemPartStartGenerated = True
                    ' With random options on, a multiple-choice option is captured rather than
                    ' written. Its parameters move into a new ItemPartData, ParamList is emptied,
                    ' and the method exits without appending anything to the body.
                    If mobjGenerate.RandomOptions AndAlso mudtCurrentItemPart = Generate.ItemPartType.EnumMCOption Then
                        Dim udtTempItemPartData As New ItemPartData
                        udtTempItemPartData.ParamList = New KeyValue
                        udtTempItemPartData.Contents = New StringBuilder
                        udtTempItemPartData.CorrectSolution = False
                        udtTempItemPartData.Solution = New StringBuilder
                        ' Each key of mobjParamList is paired with the ParamList value at the same
                        ' 1-based index, so both lists must hold the same entries in the same
                        ' order.
                        For intIdx As Integer = 1 To mobjParamList.Count
                            udtTempItemPartData.ParamList.Item(mobjParamList.Key(intIdx)) = ParamList.Item(intIdx)
                        Next
                        ParamList.RemoveAll()
                        ' A missing or non-numeric SEQ gives sequence 0. For example, SEQ "3"
                        ' gives 3, and SEQ "B" gives 0.
                        If Utility.IsStringNumeric(udtTempItemPartData.ParamList.Item("SEQ"), Nothing) Then
                            udtTempItemPartData.Sequence = Convert.ToInt32(udtTempItemPartData.ParamList.Item("SEQ"))
                        Else
                            udtTempItemPartData.Sequence = 0
                        End If
                        udtTempItemPartData.NewSequence = 0
                        ' An option stays fixed if it carries NORANDOM or its SEQ value is listed
                        ' in RandomExceptions. Only non-fixed options put their sequence into
                        ' malAvailableSequences, the pool available for shuffling.
                        udtTempItemPartData.NoRandom = (udtTempItemPartData.ParamList.Contains("NORANDOM") OrElse
                                                        (mobjGenerate.RandomExceptions IsNot Nothing AndAlso
                                                         mobjGenerate.RandomExceptions.Contains(udtTempItemPartData.ParamList.Item("SEQ"))))
                        udtTempItemPartData.CurrentItemPart = mudtCurrentItemPart
                        If Not udtTempItemPartData.NoRandom Then _
                            malAvailableSequences.Add(udtTempItemPartData.Sequence)
                        ' A fresh KeyValue means the next part does not add to the list whose
                        ' entries were just copied into the captured option.
                        mobjParamList = New KeyValue
                        ' Marks that a captured option is pending, so later processing treats this
                        ' part as deferred output.
                        mblnInPossibleRandomOption = True
                        malMCOptionItemParts.Add(udtTempItemPartData)
                        Exit Sub
                    End If

                    ' This handles Essay prior to 2012/10/01: the button's Caption is resolved before it is written.
                    If mudtCurrentItemPart = Generate.ItemPartType.EnumEssayButton Then UpdateEssayTextParam("Caption")
                    ' Don't parse the params list, as they are just param values
                    AppendToBody(mobjGenerate.ItemPart(mudtCurrentItemPart, ParamList))
                    ' Clearing after the write means the next part starts with no leftover
                    ' parameters.
                    ParamList.RemoveAll()
                End If
            End If
        End If
    End Sub

#End Region

#Region "Public Subs"

    ''' <summary>
    ''' Resets every per-document collection and flag so that options and sequences from a previous
    ''' document cannot leak in. The caching key computed here is later passed to GetMediaUrl when
    ''' essay upload buttons are built.
    ''' </summary>
    Public Sub BeginDocument() Implements ITagHandler.BeginDocument
        mlngSolutionCount = 0
        mblnInPossibleRandomOption = False
        malMCOptionItemParts = New ArrayList
        malAvailableSequences = New ArrayList
        LinkedToSection = String.Empty
        ' initialise caching key
        cachingKey = Utility.GetConditionalHtmlCacheKeys(mobjNavigator.TestOptions, Me.UIStyle, Me.UserAgent, Me.QueryOptions, mobjNavigator.TestOverrides, mobjNavigator.DeliveryModes, mobjNavigator.ConfiguredTools)
    End Sub

    ''' <summary>
    ''' The item's answer text as held in mstrItemAnswer. It is read-only here and is set elsewhere
    ''' in the class.
    ''' </summary>
    Public ReadOnly Property ItemAnswer() As String
        Get
            Return mstrItemAnswer
        End Get
    End Property

    ''' <summary>
    ''' Reports mblnSetCorrectAnswer, which tells whether a correct answer has been set for the
    ''' item.
    ''' </summary>
    Public ReadOnly Property CorrectAnswerSet() As Boolean
        Get
            Return mblnSetCorrectAnswer
        End Get
    End Property

    Private Sub UpdateEssayTextParam(paramName As String)
        Dim value As String = ParamList.Item(paramName)
        If Not String.IsNullOrEmpty(value) Then ' value from TEXTPARAMS
            Dim shouldUpdate As Boolean = False
            If value.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                value = value.Substring(5)
                shouldUpdate = True
            ElseIf value.StartsWith("its://", StringComparison.OrdinalIgnoreCase) Then
                value = value.Substring(6)
                shouldUpdate = True
            End If
            If shouldUpdate Then
                ParamList.Item(paramName) = mobjStorage.[GetString](value, mstrLanguage)
            End If
        Else ' retrieve from addin property
            ' An empty parameter falls back to the add-in property "Essay-" plus the parameter
            ' name. The UI name is read from the navigator's current page only when it is still
            ' empty, and is then kept in mstrUIName for later calls.
            If String.IsNullOrEmpty(mstrUIName) AndAlso mobjNavigator IsNot Nothing Then mstrUIName = mobjNavigator.CurrentPage.UIName
            mobjStorage.LoadAddin(mstrUIName, mstrLanguage)
            Dim propValue As String = mobjStorage.GetAddinProperty("Essay-" & paramName, mstrLanguage)
            ' An empty add-in property leaves the parameter unset rather than writing an empty
            ' string.
            If Not String.IsNullOrEmpty(propValue) Then
                ParamList.Item(paramName) = propValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills in essay parameters according to the Entry parameter. A missing Entry counts as
    ''' "text", and the match ignores case. "text" and "html" resolve the editor's button labels,
    ''' and "file" resolves the upload button image and upload labels. Any other value leaves
    ''' ParamList unchanged.
    ''' </summary>
    Private Sub AdjustEssayParamList()
        Dim entryTypeString As String = ParamList.Item("Entry")
        If String.IsNullOrEmpty(entryTypeString) Then entryTypeString = "text"
        Select Case entryTypeString.ToLowerInvariant
            Case "text", "html"
                UpdateEssayTextParam("CopyText")
                UpdateEssayTextParam("CutText")
                UpdateEssayTextParam("PasteText")
                UpdateEssayTextParam("UndoText")
                UpdateEssayTextParam("RedoText")
                UpdateEssayTextParam("WordCountText")
                UpdateEssayTextParam("HideCharCountText")
            Case "file"
                ' ButtonImg param. holds a URL
                Dim strUrl As String = ParamList.Item("ButtonImg")
                Dim strNewUrl As String
                If Not String.IsNullOrEmpty(strUrl) Then
                    Dim blnImgRestricted As Boolean = False
                    Dim intHeight As Int32 = 0
                    Dim intWidth As Int32 = 0
                    Dim shrDepth As Int16 = 0
                    Dim lngLength As Int32 = 0
                    Dim strProgID As String = ""
                    Dim strMedia As String = ""
                    Dim strTagUrl As String = ""
                    Dim strImgHeight As Int32 = 0
                    Dim strImgWidth As Int32 = 0
                    ' Remove the its:// from the url
                    If strUrl.StartsWith("its://", StringComparison.OrdinalIgnoreCase) Then
                        strUrl = strUrl.Substring(6).Replace("\"c, "/"c)
                    Else
                        strUrl = strUrl.Replace("\"c, "/"c)
                    End If
                    ' Extract the relevant info from the URL.
                    SplitURID((strUrl), strProgID, strMedia, "")
                    ' A size only counts when it is present and numeric. Otherwise it stays 0 and
                    ' is treated as missing.
                    If ParamList.Contains("ButtonHeight") AndAlso IsStringNumeric(ParamList.Item("ButtonHeight"), Nothing) Then
                        strImgHeight = Convert.ToInt32(ParamList.Item("ButtonHeight"))
                    End If
                    If ParamList.Contains("ButtonWidth") AndAlso IsStringNumeric(ParamList.Item("ButtonWidth"), Nothing) Then
                        strImgWidth = Convert.ToInt32(ParamList.Item("ButtonWidth"))
                    End If
                    ' When both sizes are given and non-zero, only the restricted flag is fetched.
                    ' Otherwise the stored image dimensions are fetched and fill only the missing
                    ' size. For example, ButtonHeight 40 with no ButtonWidth keeps 40 and takes
                    ' the width from storage.
                    If strImgHeight <> 0 AndAlso strImgWidth <> 0 Then
                        mobjStorage.GetMediaAttribute(strUrl, mstrLanguage, blnImgRestricted)
                    Else
                        mobjStorage.GetMediaAttribute(strUrl, mstrLanguage, intHeight, intWidth, shrDepth, lngLength, blnImgRestricted)
                        ' Append image height
                        If strImgHeight = 0 Then
                            ParamList.Item("ButtonHeight") = intHeight.ToString
                        End If
                        ' Append image width
                        If strImgWidth = 0 Then
                            ParamList.Item("ButtonWidth") = intWidth.ToString
                        End If
                    End If
                    ' Get URL. If the student has the rights to view the image directly then
                    ' show the image directly. Otherwise, put the image in the secured file caching
                    ' directory and show it there
                    If menumCachingSecurityLevel = IStorage.EnumCachingSecurity.Unsecure OrElse blnImgRestricted Then
                        ' Unsecure caching, or a restricted image, builds the URL from the program
                        ' ID with "&AUC=1". Every other case uses QueryStringData.
                        strTagUrl = mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString & "&AUC=1", strProgID, mobjNavigator.FormID, mobjNavigator.ContainerVersion, cachingKey)
                    Else ' Just get the URI
                        strTagUrl = mobjStorage.GetMediaUrl(mstrLanguage, QueryStringData, strProgID, mobjNavigator.FormID, mobjNavigator.ContainerVersion, cachingKey)
                    End If
                    ' Unless caching is High and the image is unrestricted, the media name is
                    ' appended directly. It is URL-encoded, or HTML-attribute-encoded when the
                    ' base URL starts with "file". Otherwise a %securedlink placeholder is
                    ' written, and mblnHasSecuredLinks records that one exists.
                    If menumCachingSecurityLevel <> IStorage.EnumCachingSecurity.High OrElse blnImgRestricted Then
                        If Not strTagUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                            strNewUrl = strTagUrl & HttpUtility.UrlEncode(strMedia)
                        Else
                            strNewUrl = strTagUrl & HttpUtility.HtmlAttributeEncode(strMedia)
                        End If
                    Else
                        strNewUrl = strTagUrl & "%securedlink " & strMedia & "%"
                        mblnHasSecuredLinks = True
                    End If
                    ParamList.Item("ButtonImg") = strNewUrl
                End If
                ' These labels are resolved whether or not a button image was supplied.
                UpdateEssayTextParam("ButtonText")
                UpdateEssayTextParam("UploadButtonText")
                UpdateEssayTextParam("FileUploadedText")
                UpdateEssayTextParam("NoFileSelectedText")
                UpdateEssayTextParam("SizeText")
                UpdateEssayTextParam("UploadMessage")
        End Select
    End Sub

    ''' <summary>
    ''' Returns a complete self-closing img element for a bar with an optional border and a text
    ''' label. The string arguments come from the tag's attributes, and other attributes are read
    ''' from mobjTagParser.
    ''' </summary>
    Private Function GetImgBar(ByVal heightString As String, ByVal widthString As String, ByVal label As String, _
                                        ByVal colorString As String, ByVal borderString As String, _
                                        ByVal fontName As String, ByVal fontSizeString As String, _
                                        ByVal textColorString As String, ByVal borderColorString As String, _
                                        ByVal labelVAlign As String, ByVal labelHAlign As String, _
                                        ByVal labelFormat As String) As String

        Dim gifBuilder As New StringBuilder
        Dim imgHeight, imgWidth As Integer
        Dim imgLeft, imgTop, borderWidth As Integer

        imgHeight = 0
        imgWidth = 0
        imgLeft = 0
        imgTop = 0
        borderWidth = 0
        Dim fontSize As Single = 8
        Dim foreColor As System.Drawing.Color = System.Drawing.Color.Black
        Dim fillBrush As Brush = Nothing
        Dim textFont As Font = Nothing
        Dim blnVertical As Boolean = False

        ' Parse out the 'px' off the height and width strings
        If heightString.IndexOf("px", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Every "px" is removed regardless of case, so "120PX " becomes "120". Text that still
            ' does not parse gives 0.
            heightString = Regex.Replace(heightString, "px", "", RegexOptions.IgnoreCase).Trim
        End If
        If widthString.IndexOf("px", StringComparison.OrdinalIgnoreCase) >= 0 Then
            widthString = Regex.Replace(widthString, "px", "", RegexOptions.IgnoreCase).Trim
        End If
        ' Try to convert the height and width strings
        If Not Int32.TryParse(heightString, imgHeight) Then imgHeight = 0
        If Not Int32.TryParse(widthString, imgWidth) Then imgWidth = 0
        ' Get the label format, if not given default is horizontal
        If String.IsNullOrEmpty(labelFormat) Then labelFormat = "horizontal"
        ' If the label format is vertical then reverse the height and width
        If labelFormat.Equals("vertical", StringComparison.OrdinalIgnoreCase) Then
            ' A vertical bar is drawn with height and width swapped, then rotated 90 degrees, so
            ' the result has the requested size. For example, height 100 and width 20 is drawn 100
            ' wide and 20 high, then turned to 20 wide and 100 high.
            blnVertical = True
            Dim swaptemp As Integer = imgWidth
            imgWidth = imgHeight
            imgHeight = swaptemp
        End If
        ' If the browser is not IE 7 then save as static GIFs
        If mudtBrowserType <> Generate.BrowserType.IE OrElse mdecBrowserVersion >= 8 Then
            ' If either imgHeight or imgWidth is 0 then default both to 1
            If imgWidth = 0 Then imgWidth = 1
            ' Every browser except IE below version 8 gets an inline GIF. Sizes of 0, including
            ' unparsed ones, become 1 because a bitmap needs positive dimensions.
            If imgHeight = 0 Then imgHeight = 1
            ' Create the bitmap image
            Using curBitmap As New Bitmap(imgWidth, imgHeight)
                ' Create the context to draw on the image
                Using bitContext As Graphics = Graphics.FromImage(curBitmap)
                    ' Set the graphics object, so we can add to the image
                    bitContext.PageUnit = GraphicsUnit.Pixel
                    ' If the border size is set
                    If Not String.IsNullOrEmpty(borderString) AndAlso Int32.TryParse(borderString, borderWidth) AndAlso borderWidth > 0 Then
                        ' Add the border 'rectangle'
                        foreColor = System.Drawing.Color.Blue
                        ' The whole image is first filled in the border colour, blue by default.
                        ' The bar is then drawn inset by the border width on each side. For
                        ' example, 100x20 with border 2 leaves a 96x16 bar at (2,2).
                        If Not String.IsNullOrEmpty(borderColorString) Then foreColor = System.Drawing.Color.FromName(borderColorString)
                        fillBrush = New SolidBrush(foreColor)
                        bitContext.FillRectangle(fillBrush, 0, 0, imgWidth, imgHeight)
                        ' Set the left and top positions of the colored rectagle
                        imgLeft += borderWidth
                        imgTop += borderWidth
                        ' Reduce the height and width of the colored rectangle
                        imgWidth = imgWidth - (borderWidth * 2)
                        imgHeight = imgHeight - (borderWidth * 2)
                    End If
                    ' Set the default bar width color
                    foreColor = System.Drawing.Color.LightBlue
                    ' Colour names go through Color.FromName, so values must be known colour
                    ' names. The bar defaults to light blue.
                    If Not String.IsNullOrEmpty(colorString) Then foreColor = System.Drawing.Color.FromName(colorString)
                    fillBrush = New SolidBrush(foreColor)
                    ' Add the rectangle 'showing' the bar width
                    bitContext.FillRectangle(fillBrush, imgLeft, imgTop, imgWidth, imgHeight)
                    ' Get the font size limit
                    If Not IsNumeric(fontSizeString) OrElse Not Single.TryParse(fontSizeString, fontSize) Then fontSize = 8
                    ' A font size that is not numeric falls back to 8. The font name is passed
                    ' through as given.
                    textFont = New Font(fontName, fontSize)
                    ' Set the default text color
                    foreColor = System.Drawing.Color.Black
                    If Not String.IsNullOrEmpty(textColorString) Then foreColor = System.Drawing.Color.FromName(textColorString)
                    fillBrush = New SolidBrush(foreColor)
                    Dim textFormat As New StringFormat
                    textFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft
                    ' Set default horizontal and vertical align
                    If String.IsNullOrEmpty(labelVAlign) Then labelVAlign = "middle"
                    If String.IsNullOrEmpty(labelHAlign) Then labelHAlign = "center"
                    ' The label is positioned using its measured size. Alignment names are
                    ' compared case-sensitively, and any unrecognised value centres. For example,
                    ' with a bar 96 wide starting at 2 and a label 30 wide, centred gives left 2 +
                    ' (96 - 30) / 2 = 35.
                    Dim textSize As SizeF = bitContext.MeasureString(label, textFont)
                    Dim curLeft, curTop As Single
                    ' Get the top of the text
                    curLeft = imgLeft
                    curTop = imgTop
                    Select Case labelVAlign
                        Case "top"
                            curTop = imgTop
                        Case "bottom"
                            ' Bottom alignment places the label so that its bottom edge meets the
                            ' bar's bottom edge.
                            curTop = imgTop + imgHeight - textSize.Height
                        Case Else
                            curTop = imgTop + (imgHeight - textSize.Height) / 2
                    End Select
                    Select Case labelHAlign
                        Case "left"
                            curLeft = imgLeft
                        Case "right"
                            curLeft = imgLeft + imgWidth - textSize.Width
                        Case Else
                            curLeft = imgLeft + (imgWidth - textSize.Width) / 2
                    End Select
                    ' Add the label
                    bitContext.DrawString(label, textFont, fillBrush, curLeft, curTop, StringFormat.GenericTypographic)
                    ' If the format is vertical then rotate the image 90 degrees
                    If blnVertical Then curBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    ' Save the bitmap to a memory stream
                    Using streamMain As New MemoryStream()
                        ' The GIF is written to memory and read back from position 0 into a buffer
                        ' of exactly the stream length. It is then base64-encoded into a data URI.
                        curBitmap.Save(streamMain, ImageFormat.Gif)
                        Dim imageBytes(Convert.ToInt32(streamMain.Length) - 1) As Byte
                        streamMain.Position = 0
                        streamMain.Read(imageBytes, 0, Convert.ToInt32(streamMain.Length))
                        gifBuilder.Append("<img src=""data:image/gif;base64,")
                        gifBuilder.Append(Convert.ToBase64String(imageBytes))
                        gifBuilder.Append("""")
                    End Using
                    ' Append the onerror
                    If String.IsNullOrEmpty(mobjTagParser.AttributeValue("onerror")) Then
                        ' If the data URI fails, the image retries once through VELTADORImage.aspx
                        ' with the same parameters. Clearing onerror first stops a loop if
                        ' that request fails too. Sizes are sent with "px" removed and before
                        ' the vertical swap; alignment and format are sent with their defaults
                        ' applied.
                        gifBuilder.Append(" onerror=""this.onerror = null; this.src = 'VELTADORImage.aspx")
                        gifBuilder.Append("?Height=")
                        ' Each value is HTML-attribute-encoded because the fallback URL sits
                        ' inside the quoted onerror attribute.
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(heightString))
                        gifBuilder.Append("&Width=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(widthString))
                        gifBuilder.Append("&Label=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(label))
                        gifBuilder.Append("&ColorString=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(colorString))
                        gifBuilder.Append("&BorderString=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(borderString))
                        gifBuilder.Append("&FontName=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(fontName))
                        gifBuilder.Append("&FontSize=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(fontSizeString))
                        gifBuilder.Append("&TextColorString=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(textColorString))
                        gifBuilder.Append("&BorderColorString=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(borderColorString))
                        gifBuilder.Append("&LabelVAlign=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(labelVAlign))
                        gifBuilder.Append("&LabelHAlign=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(labelHAlign))
                        gifBuilder.Append("&LabelFormat=")
                        gifBuilder.Append(HttpUtility.HtmlAttributeEncode(labelFormat))
                        gifBuilder.Append("';""")
                    Else
                        ' A tag that supplies its own onerror has it copied as written, replacing
                        ' the generated fallback.
                        gifBuilder.Append(" onerror=""")
                        gifBuilder.Append(mobjTagParser.AttributeValue("onerror"))
                        gifBuilder.Append("""")
                    End If
                End Using
            End Using
        Else
            ' For IE below 8 the browser requests the bar from VELTADORImage.aspx. Every tag
            ' attribute except onerror becomes a URL-encoded query parameter, the first joined
            ' with "?" and the rest with "&". For example, Height=20 and Label "A B" give
            ' "?Height=20&Label=A+B".
            Dim strBuilder As New StringBuilder()
            ' Append the image part
            Dim strDelimeter As String = "?"
            gifBuilder.Append("<img src=""VELTADORImage.aspx")
            With mobjTagParser
                For intIdx As Integer = 1 To .AttributeCount
                    If Not .AttributeName(intIdx).Equals("onerror", StringComparison.OrdinalIgnoreCase) Then
                        strBuilder.Append(strDelimeter)
                        strBuilder.Append(.AttributeName(intIdx))
                        strBuilder.Append("=")
                        strBuilder.Append(HttpUtility.UrlEncode(.AttributeValue(intIdx)))
                        strDelimeter = "&"
                    End If
                Next
            End With
            gifBuilder.Append(strBuilder.ToString)
            gifBuilder.Append("""")
            ' Append the onerror
            If String.IsNullOrEmpty(mobjTagParser.AttributeValue("onerror")) Then
                ' The default onerror is built from mintImageCount, which is then incremented.
                ' Only this branch advances the counter.
                gifBuilder.Append(Utility.GetImageOnErrorAttribute("ImageBar", mintImageCount))
            Else
                gifBuilder.Append(" onerror=""")
                gifBuilder.Append(mobjTagParser.AttributeValue("onerror"))
                gifBuilder.Append("""")
            End If
            mintImageCount += 1
        End If
        ' Append the rest of the attributes
        For intIdx As Integer = 1 To mobjTagParser.AttributeCount
            ' Attributes that only configure the drawing, along with onerror, are not copied.
            ' Every other attribute is written out using its original HTML.
            Select Case mobjTagParser.AttributeName(intIdx).ToUpperInvariant
                Case "HEIGHT", "WIDTH", "COLOR", "BORDER", "FONTNAME", "FONTSIZE", _
                        "TEXTCOLOR", "BORDERCOLOR", "LABELVALIGN", "LABELHALIGN", "LABELFORMAT", _
                        "ONERROR"
                Case Else
                    gifBuilder.Append(" ")
                    gifBuilder.Append(mobjTagParser.AttributeHTML(intIdx))
            End Select
        Next
        ' Append the height as an attribute
        If mobjTagParser.AttributePresent("Height") Then
            ' Height and width are written from the raw tag values with "px" appended, not from
            ' the swapped drawing sizes.
            gifBuilder.Append(" height=""")
            gifBuilder.Append(mobjTagParser.AttributeValue("Height"))
            gifBuilder.Append("px""")
        End If
        ' Append the width as an attribute
        If mobjTagParser.AttributePresent("Width") Then
            gifBuilder.Append(" width=""")
            gifBuilder.Append(mobjTagParser.AttributeValue("Width"))
            gifBuilder.Append("px""")
        End If
        ' Append the id
        If mobjTagParser.AttributePresent("id") Then
            gifBuilder.Append(" ")
            gifBuilder.Append(mobjTagParser.AttributeHTML("id"))
        End If
        ' Append the name
        If mobjTagParser.AttributePresent("name") Then
            gifBuilder.Append(" ")
            gifBuilder.Append(mobjTagParser.AttributeHTML("name"))
        End If
        ' Append the style
        If mobjTagParser.AttributePresent("style") Then
            gifBuilder.Append(" ")
            gifBuilder.Append(mobjTagParser.AttributeHTML("style"))
        End If
        ' Append the class
        If mobjTagParser.AttributePresent("class") Then
            gifBuilder.Append(" ")
            gifBuilder.Append(mobjTagParser.AttributeHTML("class"))
        End If
        ' Make it so the user can not drag the image
        gifBuilder.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"" />")
        ' The element closes with dragging and selection disabled, so the bar cannot be dragged
        ' out of the page.
        Return gifBuilder.ToString
    End Function

#End Region

End Class
