' Turns one item's XML into the head, body, body-attribute and script markup for a test page, and
' records the item's settings in page-level members that later items and the finished page read.
' ProcessItem first reads presentation attributes from the item's root element: instructions, case
' study, audio intro, drag areas, sprite, annotation and scoring settings. For a question item it
' then merges in the navigator's Item record and hands everything to BuildGenerate.ConfigureItem;
' a non-question item gets fixed defaults instead. The instruction text is then expanded and split
' by ParseTags, wrapped in BuildGenerate.ItemShell with optional introductory prompt text, and
' given tooltip, audio and external-content markup before BuildGenerate.FinalizeItem is called.
' Several members gain one entry per call (comma lists of selection limits, page keys joined by
' "~|~", sprite script, annotation bits), so calls are expected in item order for one page, with
' index 1 starting the page key lists.
Imports System.Text
Imports System.Xml
Imports BRIDATOR.Utilities
Imports ITS.Retrieve.Database.Utilities
Imports BRIDATOR.Data
Imports System.IO
Imports ITS.Retrieve.Database
Imports System.Web
Imports System.Web.Caching
Imports ITS.TranslationServices
Imports ITS.Exceptions
Imports ITS.Retrieve.Database.Extensions
Imports VELTADOR.Scripting
Imports ITS.Scripting
Imports VELTADOR.Storage
Imports VELTADOR.Storage.Interaction
Imports VELTADOR.Extensions

Partial Public Class Build

    ''' <summary>
    ''' Results come back through the ByRef text parameters. ParseTags fills strItemHead,
    ''' strItemBody and strBodyAttribute, which are then rewritten here, and strGroupHeader receives
    ''' the TaskHeader string. caseStudyXml is loaded only when it arrives as Nothing, so a caller
    ''' that keeps passing the same variable reuses the first loaded case study for later items.
    ''' </summary>
    Private Function ProcessItem(ByRef blnQuestion As Boolean, ByRef strItemHead As String, ByRef strItemBody As String, _
        ByRef strBodyAttribute As String, ByRef strGroupHeader As String, ByRef objItemXML As XmlDocument, _
        ByRef lngCurrentItemIndex As Integer, ByVal blnGroupedForDisplay As Boolean, ByVal strURID As String, ByRef caseStudyXml As XmlDocument, _
        ByVal totalExhibits As Integer, ByVal isVisible As Boolean, ByVal exhibitPosition As Long) As String

        ' In this method only the ParseTags call touches this variable, so the script returned at
        ' the end comes from that step.
        Dim strItemScript As String = Nothing
        Dim strItemKeyWeight As String = String.Empty
        Dim strItemScoringMinScore As String = String.Empty
        Dim strItemScoringMaxScore As String = String.Empty
        Dim strItemScoringCutScore As String = String.Empty
        Dim strItemScoringMethod As String = String.Empty
        Dim strItemText As String
        Dim strItemData As String
        Dim strPassageID As String = Nothing
        Dim intSeq As Integer
        Dim strAnswer As String
        Dim blnIsMarked, blnIsMarkedForComment, blnIsCorrect, blnSkipSolution As Boolean
        Dim intDiagCode As Integer
        Dim strAudioIntroUrl As String = String.Empty
        Dim strItemKey As String = String.Empty
        Dim strItemID As String = String.Empty
        Dim strItemType As String
        Dim strItemHeader As String = String.Empty
        Dim strExternalUrl As String
        Dim intMinSelected, intMaxAllowed As Integer
        Dim blnProcessingAudioCapture As Boolean = False
        Dim strResultItemData As String = String.Empty
        Dim strItemStrikeout As String = String.Empty
        Dim blnAllowStrikeOut As Boolean
        Dim intMinGroupsToSelected As Integer
        Dim blnIsSprite As Boolean = False
        Dim strSpriteImagesCss As String = String.Empty
        Dim blnAllowPrevious As Boolean = True
        Dim intAnnotationPageEnabled As Integer = 0
        Dim blnRandomOptions As Boolean = False
        Dim intNumDistractors As Integer = 0
        Dim intNumAnswers As Integer = 0
        Dim strRandomExceptions As String = ""
        Dim strRandomOptionOrder As String = String.Empty
        Dim strRandomOptionKey As String = String.Empty
        Dim strItemClass As String = ""
        Dim sourceAreaNode As XmlDocument = Nothing
        Dim workAreaNode As XmlDocument = Nothing
        Dim groupsNode As XmlDocument = Nothing
        Dim blnIsComplete As Boolean = False
        Dim blnMarkedComplete As Boolean = False
        Dim blnCode As Boolean = False
        Dim strScoringScript As String = String.Empty
        Dim sLanguage As String = String.Empty
        Dim viewType As String = String.Empty
        Dim strPassageHighlight As String = String.Empty
        Dim currentItem As Item = Nothing

        Dim projectURID As String = String.Empty
        Dim itemUrid As String = String.Empty
        Dim pageUrid As String = ""

        ' Get Item Container
        VELTADORUtility.SplitURID(strURID, projectURID, itemUrid, pageUrid)
        VELTADORPromptsContainer = projectURID

        ' Get Item Instructions
        strItemText = objItemXML.DocumentElement.InnerText
        Dim documentElement = objItemXML.DocumentElement

        If String.IsNullOrWhiteSpace(strItemText) AndAlso documentElement IsNot Nothing Then
            Dim attribute = documentElement.GetAttributeNode("Instructions")

            If attribute IsNot Nothing Then
                strItemText = attribute.Value

                ' A "urid:" prefix marks a storage key. The five prefix characters are stripped
                ' and the string is fetched in the current language, so "urid:abc" becomes the
                ' stored text for key "abc".
                If strItemText.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                    strItemText = mobjStorage.GetString(strItemText.Substring(5), mstrLanguage)
                End If
            End If
        End If

        ' Conditional presentation tags are resolved on the raw instructions first. The same call
        ' runs again after ParseStrings further down, so tags that are present only after string
        ' expansion are resolved as well.
        Utility.ParseConditionalHtmlPresentationTags(strItemText, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

        ' The cache keys are computed once from the same options and reused by every
        ' ParseITSProtocol call near the end of the method.
        Dim conditionalHtmlCacheKeys = Utility.GetConditionalHtmlCacheKeys(TestOptions, UIStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)

        ' Zero out answer count and source count for each new item. 
        mintWorkAreaItemAnswerCount = 0
        mintDragDropSourceCount = 0

        'Get the Item details
        intAnnotationPageEnabled = 0

        If documentElement IsNot Nothing Then
            With documentElement
                ' Check if the item has a Case Study attached to it
                If caseStudyXml Is Nothing Then

                    ' Check if the item has a Case Study attached to it
                    Dim caseStudy = documentElement.GetAttributeNode("CaseStudyXML")

                    If caseStudy IsNot Nothing Then
                        Dim caseStudyDoc = mobjStorage.GetItem(caseStudy.Value, mstrLanguage)

                        caseStudyXml = New XmlDocument
                        caseStudyXml.LoadXml(caseStudyDoc.DocumentElement.InnerText)
                    Else
                        caseStudy = documentElement.GetAttributeNode("CaseStudy")

                        If caseStudy IsNot Nothing Then
                            caseStudyXml = New XmlDocument
                            caseStudyXml.LoadXml(caseStudy.Value)
                        End If
                    End If

                End If

                ' The AudioIntro value is a URID. Its container part selects the media URL base,
                ' and its remaining part is the file pattern appended to that base.
                Dim attribute = documentElement.GetAttributeNode("AudioIntro")

                If attribute IsNot Nothing Then
                    Dim blnSize As Boolean = False
                    Dim strMediaPattern = String.Empty
                    Dim strAudioContainer As String = String.Empty
                    Dim source = attribute.Value
                    Dim cacheOption As IStorage.EnumCachingSecurity = mobjStorage.CachingSecurity

                    ' Split the attribute value into urid and media pattern.
                    pageUrid = ""
                    VELTADORUtility.SplitURID(source, strAudioContainer, strMediaPattern, pageUrid)

                    ' GetMediaAttribute sets blnSize. Together with the storage caching level,
                    ' that flag chooses one of three URL forms below.
                    Call mobjStorage.GetMediaAttribute(source, Language, blnSize)

                    ' When blnSize is set or caching is Unsecure, the %querystringdata%
                    ' placeholder is filled with the program ID followed by "&AUC=1". URLs
                    ' starting with "file" get the pattern HTML-attribute-encoded; all others get
                    ' it URL-encoded.
                    If blnSize OrElse cacheOption = IStorage.EnumCachingSecurity.Unsecure Then
                        strAudioIntroUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, strAudioContainer, FormID, ContainerVersion, "").Replace("%querystringdata%", String.Concat(ProgramID.ToString, "&AUC=1"))

                        If Not strAudioIntroUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                            strAudioIntroUrl = strAudioIntroUrl & HttpUtility.UrlEncode(strMediaPattern)
                        Else
                            strAudioIntroUrl = strAudioIntroUrl & HttpUtility.HtmlAttributeEncode(strMediaPattern)
                        End If

                    ElseIf cacheOption <> IStorage.EnumCachingSecurity.High Then
                        strAudioIntroUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, strAudioContainer, FormID, ContainerVersion, "")

                        If Not strAudioIntroUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                            strAudioIntroUrl = strAudioIntroUrl & HttpUtility.UrlEncode(strMediaPattern)
                        Else
                            strAudioIntroUrl = strAudioIntroUrl & HttpUtility.HtmlAttributeEncode(strMediaPattern)
                        End If
                    Else
                        ' High caching appends a "%securedlink pattern%" marker instead of the
                        ' file name. mblnHasSecuredLinks records that the page now contains such a
                        ' marker.
                        strAudioIntroUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, strAudioContainer, FormID, ContainerVersion, "") & "%securedlink " & strMediaPattern & "%"
                        mblnHasSecuredLinks = True
                    End If
                End If

                ' WorkArea, SourceArea and Groups each hold an XML fragment as attribute text.
                ' Each is parsed into its own document and later passed to ConfigureItem; any that
                ' is absent stays Nothing.
                attribute = documentElement.GetAttributeNode("WorkArea")

                If attribute IsNot Nothing Then

                    workAreaNode = New XmlDocument

                    workAreaNode.LoadXml(attribute.Value)

                End If

                attribute = documentElement.GetAttributeNode("SourceArea")

                If attribute IsNot Nothing Then

                    sourceAreaNode = New XmlDocument

                    sourceAreaNode.LoadXml(attribute.Value)

                End If

                attribute = documentElement.GetAttributeNode("Groups")

                If attribute IsNot Nothing Then

                    groupsNode = New XmlDocument

                    groupsNode.LoadXml(attribute.Value)

                End If

                ' viewType is used only in the live-application settings document, and only when
                ' it is non-blank.
                attribute = documentElement.GetAttributeNode("ViewType")

                If attribute IsNot Nothing Then

                    viewType = attribute.Value

                End If

                ' Gets the use of Break Item tag
                attribute = documentElement.GetAttributeNode("BreakItem")
                ' Presence of the attribute alone sets the flag; any value, including "false",
                ' counts.
                mblnBreakItem = (attribute IsNot Nothing)

                ' Get the task header for the item.
                attribute = documentElement.GetAttributeNode("TaskHeader")

                ' The TaskHeader value is a storage string key, not display text. The looked-up
                ' string reaches the caller through strGroupHeader, which is left untouched when
                ' the attribute is absent.
                If attribute IsNot Nothing Then
                    Dim ttCode = attribute.Value
                    strGroupHeader = mobjStorage.GetString(ttCode, mstrLanguage)
                End If

                ' Code and EnableSearch become true only for a case-insensitive "true"; any other
                ' value, or no attribute, leaves them false. mblnEnableSearch is reset for every
                ' item, so one item's setting never carries over to the next.
                blnCode = False
                attribute = documentElement.GetAttributeNode("Code")
                If attribute IsNot Nothing Then
                    If String.Compare(attribute.Value, "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                        blnCode = True
                    End If
                End If

                mblnEnableSearch = False
                attribute = documentElement.GetAttributeNode("EnableSearch")
                If attribute IsNot Nothing Then
                    If String.Compare(attribute.Value, "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                        mblnEnableSearch = True
                    End If
                End If

                ' To get the Annotation property for an item
                attribute = documentElement.GetAttributeNode("EnableAnnotations")
                ' When annotations are enabled, a numeric AnnotationDetails value supplies the
                ' bits directly. A missing or non-numeric value defaults to 3, which sets both bit
                ' 1 and bit 2. If EnableAnnotations is anything other than "true", the value stays
                ' 0 at this point.
                If attribute IsNot Nothing Then
                    If String.Compare(attribute.Value, "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                        attribute = documentElement.GetAttributeNode("AnnotationDetails")
                        If attribute IsNot Nothing AndAlso Utility.IsStringNumeric(attribute.Value, Nothing) Then
                            intAnnotationPageEnabled = Convert.ToInt32(attribute.Value)
                        Else
                            intAnnotationPageEnabled = 3
                        End If
                    End If
                End If

                ' Get the custom scoring script
                attribute = documentElement.GetAttributeNode("ScoringScript")
                ' The scoring script may be inline or a "urid:" storage key. It is
                ' string-expanded, and its language read, only when it is non-blank. For
                ' LiveApplication items it is passed into the setup call and saved in the per-item
                ' script arrays.
                If attribute IsNot Nothing Then
                    strScoringScript = attribute.Value

                    If strScoringScript.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                        strScoringScript = mobjStorage.GetString(strScoringScript.Substring(5), mstrLanguage)
                    End If

                    If Not String.IsNullOrWhiteSpace(strScoringScript) Then
                        attribute = documentElement.GetAttributeNode("ScoringScriptLanguage")
                        If attribute IsNot Nothing Then
                            sLanguage = attribute.Value
                        End If

                        strScoringScript = ParseStrings(strScoringScript)
                    End If
                End If

                ' Look for Sprite Attribute First
                attribute = documentElement.GetAttributeNode("Sprite")

                ' The sprite name selects two stored files in the project container:
                ' "_Sprite_<name>.png" for the image and "_Sprite_<name>.css" for its style rules.
                If attribute IsNot Nothing Then
                    Dim attValue = attribute.Value
                    blnIsSprite = True
                    Dim blnSize As Boolean = False
                    Dim strMediaPattern = String.Concat("_Sprite_", attValue, ".png")
                    Dim strImageUrl As String = String.Empty
                    Dim cacheOption As IStorage.EnumCachingSecurity = mobjStorage.CachingSecurity
                    Dim imageDimension As String = String.Empty

                    mobjStorage.GetMediaAttribute(projectURID & "/" & strMediaPattern, Language, blnSize)
                    ' The requested URL carries the storage version, but the existence check and
                    ' the last VELTADORLoadSpriteImage argument use the plain name. For example,
                    ' Sprite="A" with version 7 requests "_Sprite_A_7.png" but registers
                    ' "projectURID/_Sprite_A.png".
                    imageDimension = "_" & mobjStorage.Version & ".png"

                    ' The image URL follows the same three caching forms as the audio intro,
                    ' always with the version-suffixed file name.
                    If blnSize OrElse cacheOption = IStorage.EnumCachingSecurity.Unsecure Then
                        strImageUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, projectURID, FormID, ContainerVersion, "").Replace("%querystringdata%", String.Concat(ProgramID.ToString, "&AUC=1"))

                        If Not strImageUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                            strImageUrl = strImageUrl & HttpUtility.UrlEncode(strMediaPattern.Replace(".png", imageDimension))
                        Else
                            strImageUrl = strImageUrl & HttpUtility.HtmlAttributeEncode(strMediaPattern.Replace(".png", imageDimension))
                        End If

                    ElseIf cacheOption <> IStorage.EnumCachingSecurity.High Then
                        strImageUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, projectURID, FormID, ContainerVersion, "")

                        If Not strImageUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                            strImageUrl = strImageUrl & HttpUtility.UrlEncode(strMediaPattern.Replace(".png", imageDimension))
                        Else
                            strImageUrl = strImageUrl & HttpUtility.HtmlAttributeEncode(strMediaPattern.Replace(".png", imageDimension))
                        End If
                    Else
                        strImageUrl = mobjStorage.GetMediaUrl(Language, GetQueryStringData, projectURID, FormID, ContainerVersion, "") & "%securedlink " & strMediaPattern.Replace(".png", imageDimension) & "%"
                        mblnHasSecuredLinks = True
                    End If

                    ' Get the sprite image css attribute
                    strSpriteImagesCss = mobjStorage.GetString(projectURID & "/" & "_Sprite_" & attValue & ".css", mstrLanguage)
                    Dim intOpenBrace, intClosebrace As Integer
                    ' The first CSS rule, from the first "." through the first "}", supplies only
                    ' the class name passed to VELTADORLoadSpriteImage. The emitted style block
                    ' keeps everything from the next "." onward. For ".spr{x} .a{y} .b{z}", the
                    ' name is ".spr" and the style block holds ".a{y} .b{z}".
                    intOpenBrace = strSpriteImagesCss.IndexOf(".", StringComparison.Ordinal)
                    intClosebrace = strSpriteImagesCss.IndexOf("}", StringComparison.Ordinal)
                    Dim strCss As String = strSpriteImagesCss.Substring(intOpenBrace, intClosebrace - intOpenBrace + 1)
                    intOpenBrace = strSpriteImagesCss.IndexOf(".", intClosebrace + 1, StringComparison.Ordinal)
                    strSpriteImagesCss = "<style type=""text/css"">" & Utility.NewLine & strSpriteImagesCss.Substring(intOpenBrace) & Utility.NewLine & "</style>" & Utility.NewLine
                    intClosebrace = strCss.IndexOf("{", StringComparison.Ordinal)
                    strCss = strCss.Substring(0, intClosebrace).Trim
                    ' Each sprite adds one VELTADORLoadSpriteImage call carrying the class name,
                    ' image URL, storage path and a running image index. mintImageCount is
                    ' incremented afterwards so the next sprite gets the next index, and the same
                    ' counter is later passed to ItemShell.
                    msbSpriteImages.Append("VELTADORLoadSpriteImage('")
                    msbSpriteImages.Append(strCss)
                    msbSpriteImages.Append("', '")
                    msbSpriteImages.Append(strImageUrl)
                    msbSpriteImages.Append("', '")
                    msbSpriteImages.Append(projectURID)
                    msbSpriteImages.Append("/")
                    msbSpriteImages.Append(strMediaPattern)
                    msbSpriteImages.Append("', ")
                    msbSpriteImages.Append(mintImageCount)
                    msbSpriteImages.Append(");")
                    msbSpriteImages.Append(Utility.NewLine)
                    mintImageCount += 1
                End If

            End With
        End If

        ' Defaults apply when an attribute is absent: MinimumSelected 0, MaximumSelected 1 and
        ' MinimumGroups 0.
        intMinSelected = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItemXML.DocumentElement, "MinimumSelected", "0"))
        intMaxAllowed = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItemXML.DocumentElement, "MaximumSelected", "1"))
        intMinGroupsToSelected = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItemXML.DocumentElement, "MinimumGroups", "0"))

        ' These three page-level strings grow by one comma-separated entry per item, non-question
        ' items included. For example, "0" followed by an item with MinimumSelected 2 becomes
        ' "0,2", so each entry's position follows the order of calls.
        If Not String.IsNullOrEmpty(mstrItemMinimumSelection) Then
            mstrItemMinimumSelection = mstrItemMinimumSelection & "," & intMinSelected.ToString
        Else
            mstrItemMinimumSelection = intMinSelected.ToString
        End If

        If Not String.IsNullOrEmpty(mstrItemMaximumAllowed) Then
            mstrItemMaximumAllowed = mstrItemMaximumAllowed & "," & intMaxAllowed.ToString
        Else
            mstrItemMaximumAllowed = intMaxAllowed.ToString
        End If

        If Not String.IsNullOrEmpty(mstrItemNumGroups) Then
            mstrItemNumGroups = mstrItemNumGroups & "," & intMinGroupsToSelected.ToString
        Else
            mstrItemNumGroups = intMinGroupsToSelected.ToString
        End If

        'Get the Item data
        If blnQuestion Then

            ' Answer lock is a page property, so every question item on an answer-locked page goes
            ' through the group logic below.
            Dim blnAnswerLocked As Boolean = mobjNavigator.CurrentPage.IsAnswerLock
            Dim strAnswerLockGroupFooter As String = String.Empty
            Dim strAnswerLockGroupPlaceHolder As String = String.Empty
            Dim strAnswerLockGroupHeader As String = String.Empty
            Dim blnItemIsReadOnly As Boolean = False
            Dim intGroupCount As Integer = 0
            ' This defaults to True so that, when there is no earlier item in the lock sequence,
            ' the visit count below is still raised.
            Dim blnPrevItemIsReadOnly As Boolean = True
            Dim blnIsDomc As Boolean = False
            Dim dblAnswerWeight As Decimal = 0.5D
            Dim intNumDOMCans As Integer = 0
            Dim intSelectedDOMCans As Integer = 0

            ' Items is indexed directly by the item index. The page-key logic further down treats
            ' index 1 as the first item of the page.
            currentItem = mobjNavigator.CurrentPage.Items(lngCurrentItemIndex)

            If currentItem.ItemType.Equals("AudioCapture", StringComparison.Ordinal) Then
                mstrAudioCaptureRequiredEnum = currentItem.Required.ToString 'caching required value of AC item into variable which would be added into pagedata
            End If

            'For a answer locked page retrieve the GroupNumber, GroupCount and if the item is visited
            'To be used while display previous item logic and also to display the proper header, Footer, 
            'Group Place holder
            If blnAnswerLocked Then
                Dim currPage As Page = mobjNavigator.CurrentPage()

                Dim intGroupNumber As Integer = currentItem.AnswerLockSequence
                Dim intGroupCountTotal As Integer = currentItem.AnswerLockCount

                ' From the second group on, the previous item on the page decides navigation.
                ' Going back is always allowed from group 2, and from later groups only if the
                ' item before it has at least one visit.
                If intGroupNumber > 1 Then
                    Dim prevItem As Item = CType(mobjNavigator.CurrentPage.Items(lngCurrentItemIndex - 1), Item)

                    blnAllowPrevious = (intGroupNumber = 2) OrElse (prevItem.NumVisits > 0)

                    blnPrevItemIsReadOnly = prevItem.IsReadOnly

                    'release
                    prevItem = Nothing

                End If
                strAnswerLockGroupPlaceHolder = currPage.AnswerLockPlaceholder

                'Replacing keywords in answer lock header
                If intGroupNumber = 1 Then
                    ' The header is produced only for the first group, with %groupcount% and
                    ' %count% filled in. The footer is produced only when the group number equals
                    ' the group total.
                    strAnswerLockGroupHeader = currPage.AnswerLockHeader.Replace("%groupcount%", intGroupCountTotal.ToString()).Replace("%count%", currPage.ItemTotalNumber.ToString())
                End If

                'Replacing keywords in answer lock footer
                If intGroupNumber = intGroupCountTotal Then
                    strAnswerLockGroupFooter = currPage.AnswerLockFooter
                End If

                ' If answer lock group place holder is empty then logic to set default place holder
                If String.IsNullOrEmpty(strAnswerLockGroupPlaceHolder) Then
                    strAnswerLockGroupPlaceHolder = "<BR><CENTER>Press NEXT To continue to question %groupseq% of %groupcount%.</CENTER><BR>"
                End If

                If Not String.IsNullOrEmpty(strAnswerLockGroupPlaceHolder) Then
                    ' For example, group 2 of 3 on a page whose item has sequence 5 and 10 items
                    ' in total gives the default text "Press NEXT To continue to question 2 of 3."
                    ' %seq% and %count% are also filled for custom placeholders.
                    strAnswerLockGroupPlaceHolder = strAnswerLockGroupPlaceHolder.Replace("%groupseq%", intGroupNumber.ToString()).Replace("%groupcount%", intGroupCountTotal.ToString()).Replace("%seq%", currentItem.Sequence.ToString()).Replace("%count%", currPage.ItemTotalNumber.ToString())
                End If

            End If

            ' The navigator's stored state for this item is copied into locals. The DOMC fields
            ' overwrite the declared defaults of 0.5 and 0 for every question item.
            With currentItem
                strItemID = .ItemID
                strItemType = .ItemType
                strItemClass = .IWItemType
                strItemKey = .Key
                strItemKeyWeight = .KeyWeight
                strItemScoringMinScore = .MinScore.ToString()
                strItemScoringMaxScore = .MaxScore.ToString()
                strItemScoringCutScore = .CutScore.ToString()
                strItemScoringMethod = .ScoringMethod.ToString()
                strPassageHighlight = .PassageHighlight
                strItemHeader = .ItemHeader
                blnItemIsReadOnly = .IsReadOnly
                intGroupCount = .NumVisits
                blnRandomOptions = .RandomOptions
                intNumDistractors = .NumDistractors
                intNumAnswers = .NumAnswers
                strRandomExceptions = .RandomExceptions
                blnIsComplete = .IsComplete
                blnMarkedComplete = .IsMarkedComplete
                blnIsDomc = .Domc
                dblAnswerWeight = .DomcRandom
                intNumDOMCans = .DomcCurrentOption
                intSelectedDOMCans = .NumOptionsToSelect

                'process lived application
                If strItemType.Equals("LiveApplication", StringComparison.Ordinal) Then
                    ' The settings document and setup script are produced once, for the first
                    ' LiveApplication item processed while mblnProcessedLiveApp is false. Later
                    ' LiveApplication items only store their scoring scripts.
                    If Not mblnProcessedLiveApp Then
                        Dim docItem As XmlDocument = New XmlDocument
                        Dim intDocCount As Integer = 0
                        Dim intTempCount As Integer = 0
                        docItem.LoadXml("<documents />")
                        VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "ResultID", Me.ResultID.ToString)
                        ' NumStarts is the navigator's result start number minus one.
                        VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "NumStarts", (mobjNavigator.ResultStartNumber - 1).ToString)
                        VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "Options", Me.TestOptions.ToString)
                        VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "Overrides", mobjNavigator.TestOverrides.ToString)
                        VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "Project", VELTADORUtility.GetAttributeValue(mobjNavigator.CurrentPage.XMLResultElement, "Name", ""))
                        If Not String.IsNullOrWhiteSpace(viewType) Then
                            VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "ViewType", viewType)
                        End If
                        If BuildGenerate.PageReadOnly Then
                            VELTADORUtility.SetAttributeValue(docItem.DocumentElement, "ReadOnly", "1")
                        End If

                        'For live application, the reference files will be document tag and reference hash will be template
                        Do
                            intDocCount += 1
                            Dim strDocData As String = VELTADORUtility.GetAttributeValue(documentElement, "Document" & intDocCount.ToString, "")
                            If String.IsNullOrWhiteSpace(strDocData) Then
                                Exit Do
                            End If
                            Dim docFile As XmlElement = docItem.CreateElement("document")
                            Dim strData As String() = strDocData.Split(",".ToCharArray())
                            ' A value with only one comma field adds no element, but the loop
                            ' still goes on to the next number.
                            If strData.Length > 1 Then 'format uridname,filename,show
                                VELTADORUtility.SetAttributeValue(docFile, "urid", strData(0))
                                If strData(1).StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                                    strData(1) = mobjStorage.GetString(strData(1).Substring(5), Language)
                                End If
                                VELTADORUtility.SetAttributeValue(docFile, "filename", strData(1))
                                If strData.Length > 2 Then
                                    VELTADORUtility.SetAttributeValue(docFile, "show", strData(2))

                                    If strData.Length > 3 Then
                                        VELTADORUtility.SetAttributeValue(docFile, "encoding", strData(3))
                                    End If
                                End If

                                docItem.DocumentElement.AppendChild(docFile)
                            End If
                        Loop

                        ' Template1, Template2, and so on follow the same numbering and gap rule,
                        ' but only the urid and filename fields are used.
                        Do
                            intTempCount += 1
                            Dim strDocData As String = VELTADORUtility.GetAttributeValue(documentElement, "Template" & intTempCount.ToString, "")
                            If String.IsNullOrWhiteSpace(strDocData) Then
                                Exit Do
                            End If
                            Dim docFile As XmlElement = docItem.CreateElement("template")
                            Dim strData As String() = strDocData.Split(",".ToCharArray())
                            If strData.Length > 1 Then 'format uridname,filename,show
                                VELTADORUtility.SetAttributeValue(docFile, "urid", strData(0))
                                If strData(1).StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                                    strData(1) = mobjStorage.GetString(strData(1).Substring(5), Language)
                                End If
                                VELTADORUtility.SetAttributeValue(docFile, "filename", strData(1))

                                docItem.DocumentElement.AppendChild(docFile)
                            End If
                        Loop
                        ' The setup call is added to the page script only when bit 65536 of the
                        ' test overrides is clear. Each argument is wrapped with
                        ' JavascriptEncodeURIComponent and decodeURIComponent so the XML, script
                        ' and container text travel as encoded string literals. The application
                        ' type and processed flag are set either way.
                        If (mobjNavigator.TestOverrides And 65536L) = 0 Then
                            BuildGenerate.AppendToPageScript("SetupLiveApplication(""")
                            BuildGenerate.AppendToPageScript(.ApplicationType)
                            BuildGenerate.AppendToPageScript(""", decodeURIComponent(""")
                            BuildGenerate.AppendToPageScript(PublicUtility.JavascriptEncodeURIComponent(docItem.DocumentElement.OuterXml))
                            BuildGenerate.AppendToPageScript("""), decodeURIComponent(""")
                            BuildGenerate.AppendToPageScript(PublicUtility.JavascriptEncodeURIComponent(strScoringScript))
                            BuildGenerate.AppendToPageScript("""), decodeURIComponent(""")
                            BuildGenerate.AppendToPageScript(PublicUtility.JavascriptEncodeURIComponent(projectURID))
                            BuildGenerate.AppendToPageScript("""));")
                            BuildGenerate.AppendToPageScript(Utility.NewLine)
                        End If
                        mstrApplicationType = .ApplicationType
                        mblnProcessedLiveApp = True
                    End If

                    'Save the scoring script for this item to appear at the end of the file
                    If Not String.IsNullOrWhiteSpace(strScoringScript) Then
                        ' Three parallel arrays keep script, item index and container at the same
                        ' position, so entry k of each describes the same item. The first script
                        ' creates single-slot arrays, and each later non-blank script grows all
                        ' three by one slot.
                        If (mstrLiveAppScripts Is Nothing) Then
                            ReDim mstrLiveAppScripts(0)
                            ReDim mintLiveScriptItemIndex(0)
                            ReDim mstrLiveAppContainer(0)
                        Else
                            ReDim Preserve mstrLiveAppScripts(mstrLiveAppScripts.Length)
                            ReDim Preserve mintLiveScriptItemIndex(mintLiveScriptItemIndex.Length)
                            ReDim Preserve mstrLiveAppContainer(mstrLiveAppContainer.Length)
                        End If

                        mstrLiveAppScripts(mstrLiveAppScripts.Length - 1) = strScoringScript
                        mintLiveScriptItemIndex(mintLiveScriptItemIndex.Length - 1) = lngCurrentItemIndex
                        mstrLiveAppContainer(mstrLiveAppContainer.Length - 1) = projectURID
                    End If

                End If


                ' intGroupCount starts as the item's visit count. On an answer-locked page it is
                ' raised by one when the previous item is read-only, or when there is no previous
                ' item in the sequence, because of the True default.
                If blnAnswerLocked Then
                    'An answer-locked Item is considered "visited" if the user elects to review it when prompted by the system, or if the user goes to a later item.
                    If blnPrevItemIsReadOnly Then
                        intGroupCount += 1
                    End If
                End If

                'Add support for RAMCAT in the new player 
                If blnRandomOptions AndAlso strItemType.Equals("MultipleChoice", StringComparison.Ordinal) Then
                    strRandomOptionOrder = .RandomOptionOrder
                    strRandomOptionKey = .RandomOptionKey
                End If

                ' With weighted scoring, the key is reduced to the answers whose weight is
                ' positive, provided both lists have more than one entry. For keys "A,B,C" with
                ' weights "1,0,0.5" the key becomes "A,C", while a single-entry list leaves the
                ' key unchanged. Weights are parsed with the invariant culture, so "0.5" means one
                ' half whatever the server culture.
                If .ScoringMethod = Item.ItemScoringMethod.WeightedAnswer Then

                    Dim arrKeys As String() = strItemKey.Split(",".ToCharArray)
                    Dim arrVals As String() = strItemKeyWeight.Split(",".ToCharArray)
                    Dim selectedCount As Integer = arrKeys.GetUpperBound(0)
                    Dim arrCount As Integer = arrVals.GetUpperBound(0)

                    If selectedCount > 0 AndAlso arrCount > 0 Then
                        strItemKey = String.Empty

                        For i = 0 To selectedCount
                            If arrVals(i).Length > 0 AndAlso Convert.ToDouble(arrVals(i), System.Globalization.CultureInfo.InvariantCulture) > 0 Then
                                If strItemKey.Length Then
                                    strItemKey = String.Concat(strItemKey, ",", arrKeys(i))
                                Else
                                    strItemKey = arrKeys(i)

                                End If
                            End If
                        Next
                    End If
                End If

                If .ItemType.Equals("Display", StringComparison.Ordinal) Then
                    strItemType = "Display"
                End If

                intSeq = .Sequence

                ' A sequence of 0 is treated as unset, and the item index is used as the item's
                ' number instead.
                If intSeq = 0 Then
                    intSeq = lngCurrentItemIndex
                End If

                Dim itemElem As XmlElement = objItemXML.DocumentElement

                blnIsMarked = .IsMarked

                blnIsMarkedForComment = .IsMarkedForComment

                ' Essay items are always reported as correct, and their essay ID goes to
                ' ConfigureItem in the passage-ID argument.
                If strItemType.StartsWith("Essay", StringComparison.Ordinal) Then
                    blnIsCorrect = True
                    strPassageID = .ItemEssayID
                Else
                    blnIsCorrect = .IsCorrect
                End If
                ' A non-numeric or missing diagnostic code becomes 0.
                If Utility.IsStringNumeric(.DiagnosticCode, Nothing) Then
                    intDiagCode = Convert.ToInt32(.DiagnosticCode)
                Else
                    intDiagCode = 0
                End If
                strAnswer = .Answer
                strItemData = .ItemData
                strItemStrikeout = .StrikeoutList

                ' Check if withinitem view is enabled from test override value in navigator for stem annotation
                If ((intAnnotationPageEnabled And 1) = 0) AndAlso mobjNavigator.EnableNotesInStems Then
                    intAnnotationPageEnabled += 1
                End If
                ' Check if withinitem view is enabled from test override value in navigator for stem highlighting
                If ((intAnnotationPageEnabled And 2) = 0) AndAlso mobjNavigator.EnableHighlightingInStems Then
                    intAnnotationPageEnabled += 2
                End If
                ' Get item type to decide whether the code should run for non-question type of items
                If intAnnotationPageEnabled <> 0 Then
                    ' AudioCapture, HTMLSimulation, SimulationHost and RemoteItem items get no
                    ' stem annotation entry. Their bits still reach the page-wide annotation flags
                    ' at the end of the method.
                    Select Case .ItemType
                        Case "AudioCapture", "HTMLSimulation", "SimulationHost", "RemoteItem"

                        Case Else
                            ' Every other question item registers its stem under "itmstem" plus
                            ' the item index, for example "itmstem3" for item 3.
                            AddAnnotationPageData(mstrAnnotationUrid, "itmstem" & lngCurrentItemIndex.ToString, intAnnotationPageEnabled)
                    End Select
                End If

                ' Get a set of allowed language formats for numeric entry types.
                If .ItemType.Equals("InputNumber", StringComparison.Ordinal) OrElse .ItemType.Equals("InputFraction", StringComparison.Ordinal) Then

                    ' Get a comma delimed list of allowed cultures that are validated.
                    ' ex. en-US, fr-FR, es-ES, etc...
                    Dim sAllowedLanguageFormats As String = .AllowedLanguageFormats

                    BuildGenerate.AddAllowedLanguageFormats(sAllowedLanguageFormats)
                End If

            End With

            'update the prev/next button text to handle streaming
            With mobjNavigator.CurrentPage()
                blnAllowStrikeOut = .AllowStrikeOut
                ' The solution is skipped in two cases: the page disallows solutions and the test
                ' is in read-only review, or the page allows them, the navigator reviews to the
                ' caller and the test is complete.
                blnSkipSolution = (Not .AllowSolution AndAlso (mobjNavigator.TestMode = Navigator.EnumTestMode.etmReadOnlyReview)) OrElse (.AllowSolution AndAlso (mobjNavigator.ReviewToCaller AndAlso mobjNavigator.IsComplete))
            End With

            'Append the item details to the main page return
            BuildGenerate.ConfigureItem(strItemType, blnIsSprite, lngCurrentItemIndex, strItemID, intSeq, strItemKey, intMinSelected, intMaxAllowed, blnIsMarked, blnIsMarkedForComment, blnIsCorrect, _
                intDiagCode, strAnswer, blnAllowStrikeOut, blnSkipSolution, intMinGroupsToSelected, strPassageID, strItemData, strItemStrikeout, blnRandomOptions, strRandomOptionOrder, strRandomOptionKey, blnAnswerLocked, intGroupCount, blnItemIsReadOnly, strAnswerLockGroupHeader, _
                strAnswerLockGroupPlaceHolder, strAnswerLockGroupFooter, blnAllowPrevious, intNumDistractors, intNumAnswers, strRandomExceptions, workAreaNode, sourceAreaNode, groupsNode, strPassageHighlight, blnIsDomc, dblAnswerWeight, intNumDOMCans, intSelectedDOMCans, currentItem.ItemElement, currentItem.ResultItemElement)

        Else
            'export the item type only for readingpassage
            strItemType = VELTADORUtility.GetAttributeValue(objItemXML.DocumentElement, "ItemType", "")

            ' A non-question item takes its type from the ItemType attribute. Reading passages
            ' gain bit 1 from the passage-notes setting and bit 2 from the passage-highlighting
            ' setting, each only while that bit is still clear.
            If String.Compare(strItemType, "readingpassage", StringComparison.OrdinalIgnoreCase) = 0 AndAlso Not ((intAnnotationPageEnabled And 1) <> 0) AndAlso mobjNavigator.AllowNotesOnPassages Then
                intAnnotationPageEnabled += 1
            End If
            If String.Compare(strItemType, "readingpassage", StringComparison.OrdinalIgnoreCase) = 0 AndAlso Not ((intAnnotationPageEnabled And 2) <> 0) AndAlso mobjNavigator.AllowHighlightingOfPassages Then
                intAnnotationPageEnabled += 2
            End If

            ' Force all items of a Case Study to allow highlighting.
            If caseStudyXml IsNot Nothing Then

                ' Check if withinitem view is enabled from test override value in navigator for stem highlighting
                If ((intAnnotationPageEnabled And 2) = 0) AndAlso mobjNavigator.AllowHighlightingInCaseStudies Then
                    intAnnotationPageEnabled += 2
                End If

            End If

            ' Check for display Items and not in review mode and the pagecaller is for build item
            ' Allow notes on stem
            If mudtPageCaller = EnumPageCaller.EnumBuildItem AndAlso blnGroupedForDisplay Then
                If ((intAnnotationPageEnabled And 1) = 0) AndAlso mobjNavigator.EnableNotesInStems Then
                    intAnnotationPageEnabled += 1
                End If
                If ((intAnnotationPageEnabled And 2) = 0) AndAlso mobjNavigator.EnableHighlightingInStems Then
                    intAnnotationPageEnabled += 2
                End If
            End If

            ' Forced highlighting applies to the build-item caller whether or not the item is
            ' grouped for display.
            If mudtPageCaller = EnumPageCaller.EnumBuildItem AndAlso ((intAnnotationPageEnabled And 2) = 0) AndAlso mobjNavigator.ForceEnableHighlighting Then
                intAnnotationPageEnabled += 2
            End If

            'Get Item ID
            If mudtPageCaller = EnumPageCaller.EnumBuildItem Then
                ' For the build-item caller, the record used is the first item on the page,
                ' whatever index was passed in. Its ID feeds the tooltip and its type the Display
                ' check.
                currentItem = mobjNavigator.CurrentPage.Items(1)
                strItemID = currentItem.ItemID


                If currentItem.ItemType.Equals("Display", StringComparison.Ordinal) Then
                    strItemType = "Display"
                End If

                If intAnnotationPageEnabled <> 0 Then
                    ' Grouped display items register annotations under "dspshl" plus the index,
                    ' the same id given to the display shell wrapper near the end. Ungrouped items
                    ' register without an element id.
                    If blnGroupedForDisplay Then
                        AddAnnotationPageData(mstrAnnotationUrid, "dspshl" & lngCurrentItemIndex.ToString, intAnnotationPageEnabled)
                    Else
                        AddAnnotationPageData(mstrAnnotationUrid, Nothing, intAnnotationPageEnabled)
                    End If
                End If
            Else
                ' For other callers, the tooltip ID is the part of the URID after the first
                ' backslash, or after the first slash if there is no backslash. For example,
                ' "proj/item7" gives "item7"; a URID with neither separator is used whole.
                If (ShowItemTooltips AndAlso (Not String.IsNullOrEmpty(strURID))) Then
                    Dim index = strURID.IndexOf("\", StringComparison.Ordinal)

                    If index = -1 Then
                        index = strURID.IndexOf("/", StringComparison.Ordinal)
                    End If

                    If index <> -1 Then
                        strItemID = strURID.Substring(index + 1)
                    Else
                        strItemID = strURID
                    End If

                End If
            End If
            ' Non-question items still go through ConfigureItem, with empty or zero values and the
            ' same default selection limits of 0 and 1.
            BuildGenerate.ConfigureItem(strItemType, blnIsSprite, 0, "", 0, "", 0, 1, False, False, False, _
                0, "", False, False, 0, "", "", "", _
                False, "", "", False, 0, _
                False, "", "", "", True, 0, 0, "", Nothing, Nothing, Nothing, "", False, 0.5D, 0, 0, Nothing, Nothing)
        End If

        'update enable annotation to process which will also be used to display the icons on Navigation Area
        mintEnableAnnotations = mintEnableAnnotations Or intAnnotationPageEnabled
        ' The OR above keeps every annotation bit that any item on the page has set. mstrItemType,
        ' by contrast, holds only the type of the most recent item.
        mstrItemType = strItemType

        ' Outside review, the text is string-expanded and then split into head, body, body
        ' attribute and script by ParseTags. exhibitPosition 4 sends the expanded text through
        ' ParseItemForExhibitLinks; any other position sends it through ParseStrings again.
        If mudtPageCaller <> EnumPageCaller.EnumBuildReview Then

            strItemText = ParseStrings(strItemText)

            If exhibitPosition <> 4 Then
                strItemText = ParseStrings(strItemText)
            Else
                strItemText = ParseItemForExhibitLinks(objItemXML, ParseStrings(strItemText))
            End If

            Utility.ParseConditionalHtmlPresentationTags(strItemText, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)
            ParseTags(strItemText, strItemHead, strItemBody, strBodyAttribute, strItemScript, blnProcessingAudioCapture, strResultItemData)
        Else
            ' In review, the text is expanded once, and ParseReviewItem runs before ParseTags on
            ' the same head and body variables.
            strItemText = ParseStrings(strItemText)
            Utility.ParseConditionalHtmlPresentationTags(strItemText, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

            ParseReviewItem(strItemText, strItemHead, strItemBody)

            ParseTags(strItemText, strItemHead, strItemBody, strBodyAttribute, strItemScript, blnProcessingAudioCapture, strResultItemData)
        End If

        'Append data into hidden variable
        If blnQuestion Then

            'replace the answer element of Item to Essay file Answer element
            If (BuildGenerate.EssayEntryType = Generate.EssayEntry.File AndAlso currentItem.IsEssay AndAlso Not currentItem.IsEssayFile) Then
                currentItem.IsEssayFile = True
            End If

            'Replace the answer in Item
            If blnProcessingAudioCapture Then
                ' For audio capture, the stored answer is replaced with the result data that
                ' ParseTags reported.
                currentItem.Answer = strResultItemData
            End If

            ' The page key becomes the randomised key from rendering. If rendering produced an
            ' order different from the stored one, the new order, key and any distractor order are
            ' written back to the item. UpdateSharedOptionRandomization is then called so later
            ' renders of the item can reuse them.
            If BuildGenerate.RandomOptions AndAlso strItemType.Equals("MultipleChoice", StringComparison.Ordinal) Then

                strItemKey = BuildGenerate.RandomOptionKey

                If Not String.Compare(strRandomOptionOrder, BuildGenerate.RandomOptionOrder, StringComparison.Ordinal) = 0 Then
                    currentItem.RandomOptionKey = strItemKey
                    currentItem.RandomOptionOrder = BuildGenerate.RandomOptionOrder
                    If Not String.IsNullOrEmpty(BuildGenerate.RandomDistractorOrder) Then
                        currentItem.RandomDistractorOrder = BuildGenerate.RandomDistractorOrder
                    End If
                    currentItem.UpdateSharedOptionRandomization()
                End If
            End If

            ' Both arrays are indexed by item index, so they must already be large enough for the
            ' current index.
            mblnMCHasCustomLabel(lngCurrentItemIndex) = BuildGenerate.MCHasCustomLabel
            mintMCGroupTotal(lngCurrentItemIndex) = BuildGenerate.MCGroupTotal

            ' Page scoring lists use "~|~" between items. Index 1 starts new lists and higher
            ' indexes append, so keys "A" then "B,C" give "A~|~B,C"; an index below 1 leaves the
            ' lists unchanged.
            If lngCurrentItemIndex > 1 Then
                mstrPageKeys = mstrPageKeys & "~|~" & strItemKey
                mstrPageKeyWeights = mstrPageKeyWeights & "~|~" & strItemKeyWeight
                mstrPageMinScores = mstrPageMinScores & "~|~" & strItemScoringMinScore
                mstrPageMaxScores = mstrPageMaxScores & "~|~" & strItemScoringMaxScore
                mstrPageCutScores = mstrPageCutScores & "~|~" & strItemScoringCutScore
                mstrPageScoringMethods = mstrPageScoringMethods & "~|~" & strItemScoringMethod
            ElseIf lngCurrentItemIndex = 1 Then
                mstrPageKeys = strItemKey
                mstrPageKeyWeights = strItemKeyWeight
                mstrPageMinScores = strItemScoringMinScore
                mstrPageMaxScores = strItemScoringMaxScore
                mstrPageCutScores = strItemScoringCutScore
                mstrPageScoringMethods = strItemScoringMethod
            End If
        End If

        'Check for external item urid
        If strItemType = "External" OrElse strItemType = "ExternalApplication" Then
            'Replace the external Url with the provided value
            If objItemXML.DocumentElement IsNot Nothing Then
                ' Saved state comes from the item's data and falls back to "{}" when there is no
                ' question record or the data is empty. Initialization data also falls back to
                ' "{}". Both are written into the script unquoted, so they must already be valid
                ' JavaScript expressions.
                Dim savedState As String = "{}"
                Dim initializationData As String = "{}"
                Dim isApplication As String = "false"

                With objItemXML.DocumentElement

                    If currentItem IsNot Nothing Then
                        savedState = currentItem.ItemData
                    End If

                    If String.IsNullOrEmpty(savedState) Then
                        savedState = "{}"
                    End If

                    Dim attribute = .GetAttributeNode("ExternalURID")

                    If attribute IsNot Nothing Then
                        ' The ExternalURID is resolved by FixExternalUrid, and %language% is
                        ' replaced with the current language.
                        strExternalUrl = Utility.FixExternalUrid(attribute.Value, mobjNavigator)
                        strExternalUrl = strExternalUrl.Replace("%language%", Language)

                        ' For ExternalApplication, the parsed body is discarded and replaced by a
                        ' full-page document containing only an iframe. The %externalUrl% token
                        ' receives the URL in both cases, so a plain External item must carry that
                        ' token in its own markup.
                        If strItemType.Equals("ExternalApplication", StringComparison.OrdinalIgnoreCase) Then
                            Dim iFrameMarkup = New StringBuilder()

                            iFrameMarkup.Append("<!DOCTYPE HTML>")
                            iFrameMarkup.Append("<html>")

                            iFrameMarkup.Append("<head>")

                            iFrameMarkup.Append("</head>")

                            iFrameMarkup.Append("<body style=""margin:0px;padding:0px;overflow:hidden"">")

                            iFrameMarkup.Append("<iframe src=""%externalUrl%"" frameborder=""0"" ")
                            iFrameMarkup.Append("style=""position:fixed; top:0; left:0; bottom:0; right:0; width:100%; height:100%; border:none; margin:0; padding:0; overflow:hidden; z-index:999999;""></iframe>")
                            iFrameMarkup.Append("</body>")
                            iFrameMarkup.Append("</html>")

                            strItemBody = iFrameMarkup.ToString()
                            isApplication = "true"
                        End If

                        strItemBody = strItemBody.Replace("%externalUrl%", strExternalUrl)
                    End If

                    attribute = .GetAttributeNode("InitializationData")

                    If attribute IsNot Nothing Then
                        initializationData = attribute.Value
                    End If

                    ' The three simulation globals are prepended to the page script. isApplication
                    ' is "true" only when the iframe document was built.
                    BuildGenerate.PrependToPageScript(String.Format("<script>{0}var veltadorSimulationInitializationData = {1};{2}var" & _
                                       " veltadorSimulationSavedState = {3};{4}var veltadorSimulationIsApplication = {5};{6}</script>{7}",
                                            Utility.NewLine, initializationData, Utility.NewLine, savedState, Utility.NewLine, isApplication, Utility.NewLine, Utility.NewLine))
                End With

            End If
        End If

        ' The head is expanded and its conditional tags resolved in the same way as the body text.
        strItemHead = ParseStrings(strItemHead)
        Utility.ParseConditionalHtmlPresentationTags(strItemHead, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

        ' The sprite CSS is placed in front of the head after ITS protocol parsing, so the style
        ' block itself is not parsed. %itemidx% becomes the item index in both head and body.
        strItemHead = String.Concat(strSpriteImagesCss,
            ParseITSProtocol(strItemHead, conditionalHtmlCacheKeys).Replace("%itemidx%", lngCurrentItemIndex.ToString))

        strItemBody = ParseITSProtocol(strItemBody, conditionalHtmlCacheKeys).Replace("%itemidx%", lngCurrentItemIndex.ToString)

        'Chunk of code from Item Shell will come here
        If blnQuestion Then
            Dim itemPrompt As String = String.Empty
            Dim itemPromptTokens As String = String.Empty
            Dim choicesCount As Integer = BuildGenerate.NumOptions

            'Hard-code the answer section for the Custom Item to pick up the answers from this hidden field
            If strItemType.Equals("CustomItem", StringComparison.OrdinalIgnoreCase) Then
                Dim sbItemData As StringBuilder = New StringBuilder
                Dim lstCustomScores As New List(Of CustomScores)
                Dim setScore As New CustomScores With {
                    .ItemName = currentItem.ItemID,
                    .Answer = currentItem.Answer,
                    .Score = currentItem.Score,
                    .Complete = currentItem.IsComplete
                 }

                lstCustomScores.Add(setScore)
                Dim strScores As String = Newtonsoft.Json.JsonConvert.SerializeObject(lstCustomScores)
                sbItemData.Append("<input id=""R")
                sbItemData.Append(lngCurrentItemIndex)
                sbItemData.Append(""" name=""R")
                sbItemData.Append(lngCurrentItemIndex)
                sbItemData.Append(""" type=""hidden"" value=""")
                sbItemData.Append(HttpUtility.HtmlAttributeEncode(strScores))
                sbItemData.Append(""">")
                sbItemData.Append(Utility.NewLine)

                strItemBody = strItemBody.Insert(0, sbItemData.ToString)

                msbHeaderScript.Append("var vScores = ")
                msbHeaderScript.Append(strScores)
                msbHeaderScript.Append(";")
                msbHeaderScript.Append(Utility.NewLine)
            ElseIf strItemType.Equals("CustomReview", StringComparison.OrdinalIgnoreCase) Then
                Dim sbItemData As StringBuilder = New StringBuilder
                Dim lstCustomScores As New List(Of CustomScores)
                Dim itemNodes As XmlNodeList
                Dim tmpElement As XmlElement
                Dim tmpItem As Item

                ' The query keeps every Item under Props whose CI attribute is "1".
                itemNodes = mobjNavigator.ResultXml.DocumentElement.SelectNodes("Props/Item[@CI=""1""]")
                For Each tmpElement In itemNodes
                    tmpItem = mobjNavigator.GetItem(tmpElement)
                    If String.IsNullOrEmpty(mstrLinkedSection) OrElse tmpItem.Section.Equals(mstrLinkedSection, StringComparison.OrdinalIgnoreCase) Then
                        Dim addScore As New CustomScores With {
                            .ItemName = tmpItem.ItemID,
                            .Answer = tmpItem.Answer,
                            .Score = tmpItem.Score,
                            .Complete = tmpItem.IsComplete
                         }
                        lstCustomScores.Add(addScore)
                    End If
                Next

                Dim strScores As String = Newtonsoft.Json.JsonConvert.SerializeObject(lstCustomScores)
                sbItemData.Append("<input id=""R")
                sbItemData.Append(lngCurrentItemIndex)
                sbItemData.Append(""" name=""R")
                sbItemData.Append(lngCurrentItemIndex)
                sbItemData.Append(""" type=""hidden"" value=""")
                sbItemData.Append(HttpUtility.HtmlAttributeEncode(strScores))
                sbItemData.Append(""">")
                sbItemData.Append(Utility.NewLine)

                strItemBody = strItemBody.Insert(0, sbItemData.ToString)

                msbHeaderScript.Append("var vScores = ")
                msbHeaderScript.Append(strScores)
                msbHeaderScript.Append(";")
                msbHeaderScript.Append(Utility.NewLine)
            End If

            'Add the Item Prompt and prompt tokens in the item based on the prompt level and 
            'Check if information needs to be displayed above item or not.
            If (TestOptions And 72057594038452256L) <> 0 Then

                Dim tooltip As String = strItemClass.ToLowerInvariant & "-intro"
                Dim promptConst = String.Empty

                'Get the item level prompts as the prompts in the page are based on default indexing
                'Constructed response sequencing and constructed response Table item types use a single 
                '"sequencing" tooltip. Use the table below to select the correct ITS_ItemPromptCodes to map item types 
                'to tooltips:    Add code to allow tooltips to be translated using the item itemtype.
                If (mobjNavigator.PresentationOptions And 131072L) = 0 Then
                    Select Case currentItem.IWItemType
                        Case "M1"
                            promptConst = "This is a multiple choice question for which you need to select 1 answer from %choices% choices."
                        Case "M2", "M3", "M4"
                            promptConst = "This is a multiple choice question for which you need to select %max% answers from %choices% choices."
                        Case "DOMC"
                            promptConst = "This question is part of a series of questions that present the same scenario. Each question in the series contains a unique solution. Determine whether the solution meets the stated goals."
                        Case "MA"
                            promptConst = "This is a multiple choice question for which you need to select all answers that apply from %choices% choices."
                        Case "BA"
                            promptConst = "This is a multiple choice question for which you need to select the best answer from %choices% choices."
                        Case "EM"
                            promptConst = "This is a multiple choice question for which you need to select 1 answer from %choices% choices. This question is part of a series of questions that use the same or similar answer choices."
                        Case "DA"
                            promptConst = "This is a multiple choice question for which you need to select 1 answer from %choices% choices."
                        Case "DD", "MG", "MW"
                            promptConst = "This is a drag and drop question for which you need to drag selections from %choices% choices to the correct locations in the answer area."
                            choicesCount = mintDragDropSourceCount
                        Case "HA", "AA"
                            promptConst = "This is a question for which you need to make selections in %choices% clickable areas of an image."
                            choicesCount = mintWorkAreaItemAnswerCount
                        Case "BL"
                            promptConst = "This is a Build List and Reorder question. You need to move selections from a list of %choices% choices to the answer area and arrange them in the correct order."
                            choicesCount = mintWorkAreaItemAnswerCount
                        Case "AS"
                            promptConst = "This is an Active Screen question. You answer this question by making selections in a simulated interface that contains %choices% areas."
                            choicesCount = mintWorkAreaItemAnswerCount
                        Case "SA"
                            promptConst = "This is text entry question where you must enter a short block of T-SQL."
                        Case "OV"
                            promptConst = "This is an informational only screen and no response is required. This screen is presenting information about the exam or a section of the exam."
                        Case "GI"
                            promptConst = "This is a question that includes a graphical image based on which you complete %choices% answer statements or answer %choices% questions using options from drop-down lists."
                            If choicesCount = 0 Then
                                choicesCount = mintWorkAreaItemAnswerCount
                            End If
                        Case "PA"
                            promptConst = "This question includes a table in which you need to select one answer in each column to solve a problem with a two-part solution."
                        Case "MS"
                            promptConst = "This question includes several data sources that you use to determine whether %choices% statements are correct and select the appropriate answer from 2 choices in each statement."
                            choicesCount = mintWorkAreaItemAnswerCount
                        Case "SC"
                            promptConst = "This is a multiple choice question for which you determine whether underlined text is correct or incorrect and then select the appropriate response from %choices% choices."
                        Case "CS"
                            promptConst = ""
                        Case "CA"
                            promptConst = "This question includes a table based on which you answer questions. Select one answer from two choices for each question."
                        Case "AN"
                            promptConst = "This question includes statements. You need to determine whether each statement is correct and select the appropriate answer from %choices% choices in each statement."
                            choicesCount = mintWorkAreaItemAnswerCount
                        Case "CT"
                            promptConst = "This is a question for which you need to drag selections from %choices% choices into the answer area and organize them in a hierarchy."
                            choicesCount = mintWorkAreaItemAnswerCount
                    End Select
                End If

                ' GetVELTADORPrompt receives the key and the default text. An empty result falls
                ' through to defaults chosen by the player's item type.
                itemPrompt = GetVELTADORPrompt(tooltip, promptConst)

                'If tooltip is not overridden see if the itemtype can be resolved from the current player
                If String.IsNullOrEmpty(itemPrompt) Then
                    If (mobjNavigator.PresentationOptions And 131072L) = 0 Then
                        Select Case currentItem.ItemType
                            Case "MultipleChoice"
                                'set max value = selected count if it is same in all options or use default message
                                If choicesCount = intMaxAllowed AndAlso intMaxAllowed > 1 Then
                                    itemPrompt = "This is a multiple choice question for which you need to select all answers that apply from %choices% choices."
                                ElseIf intMaxAllowed = 1 Then
                                    itemPrompt = "This is a multiple choice question for which you need to select 1 answer from %choices% choices."
                                Else
                                    itemPrompt = "This is a multiple choice question for which you need to select %max% answers from %choices% choices."
                                End If

                            Case "HotArea", "ActiveArea"
                                itemPrompt = "This is a question for which you need to make selections in %choices% clickable areas of an image."

                            Case "DragDrop"
                                itemPrompt = ""
                            Case "BuildList"
                                itemPrompt = ""
                            Case "ActiveScreen"
                                itemPrompt = ""
                            Case "Interlinear"
                                itemPrompt = ""
                            Case "WordSelect"
                                itemPrompt = ""
                            Case "GriddedResponse"
                                itemPrompt = ""
                            Case "Sequencing"
                                itemPrompt = ""
                            Case "Programming"
                                itemPrompt = ""
                        End Select
                    End If
                End If

                If Not String.IsNullOrEmpty(itemPrompt) Then
                    ' The shell receives the %introtext% token only when there is prompt text, and
                    ' that token is what is replaced further down.
                    itemPromptTokens = "%introtext%"
                End If
            End If

            ' The completion shown in the shell is IsComplete, except for Lab items, which show
            ' IsMarkedComplete.
            Dim blnIsMarkedComplete As Boolean = blnIsComplete

            If strItemType.Equals("Lab") Then
                blnIsMarkedComplete = blnMarkedComplete
            End If

            'Append prompt in item based on prompt level
            strItemBody = ParseITSProtocol(BuildGenerate.ItemShell(IgnoreITSProtocolParsing, blnIsMarkedComplete, mintImageCount, (blnGroupedForDisplay OrElse ((TestOptions And 524288L) = 524288L)), _
                strItemHeader, itemPromptTokens, isVisible, VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "LCURL", "")), conditionalHtmlCacheKeys).Replace("%item%", strItemBody)

            If Not String.IsNullOrEmpty(itemPromptTokens) Then
                'Append prompt with the item prompt 
                If (TestOptions And 72057594038452256L) <> 0 Then

                    If (mobjNavigator.PresentationOptions And 131072L) = 0 Then
                        ' For DD, HA, BL, AS and MS classes, %choices% always uses the work-area
                        ' answer count.
                        If strItemClass = "DD" OrElse strItemClass = "HA" OrElse strItemClass = "BL" OrElse strItemClass = "AS" OrElse strItemClass = "MS" Then
                            choicesCount = mintWorkAreaItemAnswerCount
                        End If

                        ' An M2 item with maximum 2 and 5 options, for example, yields "select 2
                        ' answers from 5 choices." Notes for code, the exhibit count and a case
                        ' study are then appended, and a read-only notice is placed in front.
                        itemPrompt = itemPrompt.Replace("%min%", intMinSelected.ToString).Replace("%max%", intMaxAllowed.ToString).Replace("%choices%", choicesCount.ToString)

                        If blnCode Then
                            itemPrompt = String.Concat(itemPrompt, " ", GetVELTADORPrompt("item-code", "This question contains code."))
                        End If

                        If totalExhibits > 0 Then
                            itemPrompt = String.Concat(itemPrompt, " ", GetVELTADORPrompt("item-exhibit", "The question has %exhibits% exhibit(s).").Replace("%exhibits%", totalExhibits.ToString()))
                        End If

                        If caseStudyXml IsNot Nothing Then
                            itemPrompt = String.Concat(itemPrompt, " ", GetVELTADORPrompt("item-casestudy", "The question is part of a traditional case study."))
                        End If

                        If BuildGenerate.PageReadOnly Then
                            itemPrompt = String.Concat(GetVELTADORPrompt("item-readonly", "This is a read only version of the item. You can only view the question and provide comments. You cannot change the answer."), " ", itemPrompt)
                        End If

                        strItemBody = strItemBody.Replace(itemPromptTokens, itemPrompt)
                    End If
                End If
            End If


        Else
            ' Non-question items get the "dspshl" shell in two cases. One is when the build-item
            ' caller shows them grouped for display. The other is when the caller is not review
            ' and TestOptions masked by this value equals exactly 524288.
            If ((mudtPageCaller = EnumPageCaller.EnumBuildItem AndAlso blnGroupedForDisplay) OrElse _
                    (mudtPageCaller <> EnumPageCaller.EnumBuildReview AndAlso ((TestOptions And 72057594038452256L) = 524288L))) Then
                'Display the item on screen if the player is reviewing a Display item that is grouped for display.
                strItemBody = "<div id=""dspshl" & lngCurrentItemIndex.ToString & """ class=""displayShell"" style=""width:100%;""" & BuildGenerate.GetTabIndexAttribute(False) & ">" & Utility.NewLine & strItemBody & Utility.NewLine & "</div>" & Utility.NewLine
            End If
        End If

        If ShowItemTooltips Then
            ' The whole body is placed inside a hover span. Its hidden child shows the item ID and
            ' uses "tt_" plus the ID as its element id, which the show and hide handlers refer to.
            strItemBody = "<span onmouseover=""showItemTooltip('tt_" & strItemID & "');"" onmouseout=""hideItemTooltip('tt_" & strItemID & "')"">" & strItemBody & "<span class=""tooltip"" style=""display:none;"" " & "id=""tt_" & strItemID & """" & ">" & strItemID & "</span></span>"
        End If

        ' Append Audio Intro tag before the item stem
        If Not String.IsNullOrEmpty(strAudioIntroUrl) Then
            ' The audio intro is a hidden audio element placed before everything else in the body,
            ' including the tooltip span. HasHtml5MultimediaTag tells the generator that the page
            ' contains such a tag.
            Dim retItemIntro As New StringBuilder(String.Concat("<div style=""display:none;""><audio src=""", strAudioIntroUrl, """ id=""itemAudioIntro""></audio></div>"))
            retItemIntro.Append(Utility.NewLine)
            strItemBody = String.Concat(retItemIntro.ToString, strItemBody)
            BuildGenerate.HasHtml5MultimediaTag = True
        End If

        '''''''''Used for Navigation counter control Processing, see comments in local property decleration area '''''''''''''''''''
        mblnProcessedItems = True
        ' Passage highlighting stays on for the page once any item has turned it on.
        mblnIsPassageHighlight = mblnIsPassageHighlight OrElse BuildGenerate.IsPassageHighlight

        ' FinalizeItem is called only after every per-item BuildGenerate property used above has
        ' been read.
        BuildGenerate.FinalizeItem()

        ' The returned script is whatever ParseTags left in strItemScript; head and body reach the
        ' caller through the ByRef parameters.
        Return strItemScript

    End Function

End Class
