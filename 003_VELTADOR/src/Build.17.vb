Imports System.Text
Imports System.Xml
Imports VELTADOR.Storage

''' <summary>
''' Members of Build that its callers (CMD, Navigator and the other Build pieces) use and that no
''' other piece defines.
''' </summary>
Partial Public Class Build

#Region "Enumerations"

   ''' <summary>
   ''' Item.ObjectType values (the OT attribute) that Build compares with, taken from the
   ''' OBJECT_TYPE_ constants in Build.vb.
   ''' </summary>
   Friend Enum ObjectType As Integer
      otItem = OBJECT_TYPE_SCORABLE
      otContentBlock = OBJECT_TYPE_DISPLAY
      otBrowser = OBJECT_TYPE_SCORABLE_REMOTE
   End Enum

   ''' <summary>
   ''' Annotation bits of mintEnableAnnotations: an item's AnnotationDetails, where 1 is notes and
   ''' 2 is highlighting (Build.8).
   ''' </summary>
   Friend Enum EnumEnableAnnotation As Integer
      None = 0
      NotepadAndText = 1
      Highlight = 2
   End Enum

   ''' <summary>
   ''' Bits of the test options word that DeliveryOptions does not name. ReadSpeakerCompatible
   ''' drops role="application" and tabindex, like Generate's IgnoreTabNavigationMechanisms, and
   ''' shares its bit (32768, the retired NoValue); ShowValuesInPreview takes ShowRandomOption,
   ''' which nothing else reads.
   ''' </summary>
   Public Enum TestItemOptions As Long
      ReadSpeakerCompatible = DeliveryOptions.EnumTestOptions.NoValue
      ShowValuesInPreview = DeliveryOptions.EnumTestOptions.ShowRandomOption
   End Enum

   Friend Enum ITSTestOptions As Long
      NoScreenReaderAccessibility = TestItemOptions.ReadSpeakerCompatible
   End Enum

#End Region

#Region "Properties"

   Public Property ValidationGuid() As String
      Get
         Return mstrValidationGuid
      End Get
      Set(value As String)
         mstrValidationGuid = value
      End Set
   End Property

   Public Property MediaUrlOverride() As String
      Get
         Return mstrMediaUrlOverride
      End Get
      Set(value As String)
         mstrMediaUrlOverride = value
      End Set
   End Property

   ''' <summary>
   ''' Navigation tags are left out of the page (read as mblnExcludeNavigationTags).
   ''' </summary>
   Public Property IgnoreNavigationTags() As Boolean
      Get
         Return mblnExcludeNavigationTags
      End Get
      Set(value As Boolean)
         mblnExcludeNavigationTags = value
      End Set
   End Property

   Public Property DisableUIAndZoom() As Boolean
      Get
         Return mblnDisableUIAndZoom
      End Get
      Set(value As Boolean)
         mblnDisableUIAndZoom = value
      End Set
   End Property

   ''' <summary>
   ''' True when the last page built holds tags that must be parsed on every request.
   ''' </summary>
   Public ReadOnly Property HasUncachables() As Boolean
      Get
         Return mblnHasUncachables
      End Get
   End Property

   Private ReadOnly Property EnableHighlighting() As Boolean
      Get
         Return (mintEnableAnnotations And EnumEnableAnnotation.Highlight) <> 0
      End Get
   End Property

   Private ReadOnly Property EnableNotes() As Boolean
      Get
         Return (mintEnableAnnotations And EnumEnableAnnotation.NotepadAndText) <> 0
      End Get
   End Property

#End Region

#Region "Annotation and zoom"

   ''' <summary>
   ''' Puts the annotation scripts of the page in place of the PAGE_ANNOTATION_SCRIPT comment that
   ''' ProcessPage leaves.
   ''' </summary>
   Private Function AnnotatePage(html As String, urid As String) As String
      Return html.Replace("<!-- PAGE_ANNOTATION_SCRIPT -->", GetRangyCoreScripts() & GetAnnotationScript(urid))
   End Function

   ''' <summary>
   ''' The zoom factor the examinee chose (ZF on the result root, set by the navigator); 1 when
   ''' there is none.
   ''' </summary>
   Private Function ZoomFactor() As Decimal
      Dim decZoom As Decimal = 1D
      If mobjNavigator IsNot Nothing AndAlso mobjNavigator.IsResultLoaded Then
         Decimal.TryParse(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "ZF", "1"), Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, decZoom)
      End If
      Return decZoom
   End Function

   Private Function CanApplyZoomFactor() As Boolean
      Dim decZoom As Decimal = ZoomFactor()
      Return Not DisableUIAndZoom AndAlso decZoom > 0D AndAlso decZoom <> 1D
   End Function

   ''' <summary>
   ''' Zooms the page body by the examinee's zoom factor through a style put before "&lt;/head&gt;".
   ''' </summary>
   Private Function ApplyZoomFactor(html As String) As String
      Dim intHeadEnd As Integer = html.IndexOf("</head>", StringComparison.OrdinalIgnoreCase)
      If intHeadEnd < 0 Then Return html
      Return html.Insert(intHeadEnd, "<style type=""text/css"">body{zoom:" & ZoomFactor().ToString(Globalization.CultureInfo.InvariantCulture) & ";}</style>" & Utility.NewLine)
   End Function

#End Region

#Region "Page builders"

   ''' <summary>
   ''' Fills the session variables a remote item's page refers to.
   ''' </summary>
   Private Function ParseRemoteItemVariables(html As String) As String
      Return html.Replace("%resultid%", ResultID.ToString()).Replace("%programid%", ProgramID.ToString()).Replace("%formid%", FormID.ToString()).Replace("%language%", mstrLanguage)
   End Function

   ''' <summary>
   ''' Runs a stored string resource through the tag handler, so its ITS tags and its:// links
   ''' are resolved, and fills its secured links for the result.
   ''' </summary>
   Friend Function GetCompletedString(text As String, resultId As Long) As String
      Dim strHTML As String = ParseTags(text, False)
      If mblnHasSecuredLinks Then strHTML = ParseSecuredLinks(strHTML, resultId)
      Return strHTML
   End Function

   Private Function NewBuildGenerate() As Generate
      Dim objGenerate As New Generate()
      objGenerate.Browser = mudtBrowserType
      objGenerate.BrowserVersion = mdecBrowserVersion
      objGenerate.TestOptions = Me.TestOptions
      objGenerate.ItemPreviewMode = Me.ItemPreviewMode
      objGenerate.UIStyle = Me.UIStyle
      objGenerate.GetVELTADORPrompt = AddressOf GetVELTADORPrompt
      objGenerate.Scramble = Me.Scrambled
      objGenerate.QueryOptions = Me.QueryOptions
      objGenerate.TestOverrides = Me.TestOverrides
      objGenerate.DeliveryModes = Me.DeliveryModes
      objGenerate.ConfiguredTools = Me.ConfiguredTools
      objGenerate.EnableCutCopyPaste = EnableCutCopyPaste
      Return objGenerate
   End Function

   ''' <summary>
   ''' Builds the display page of the element stored at URID, like BuildInstructions does for an
   ''' item's instructions.
   ''' </summary>
   Public Function BuildDisplay(URID As String) As String
      Dim strHTML As String
      Try
         BuildGenerate = NewBuildGenerate()
         mudtPageCaller = EnumPageCaller.EnumBuildDisplay
         strHTML = ProcessPage(URID, "", "", mobjStorage.GetItem(URID, mstrLanguage), False)
      Finally
         BuildGenerate = Nothing
      End Try

      If mintEnableAnnotations <> 0 Then strHTML = AnnotatePage(strHTML, URID)
      If CanApplyZoomFactor() Then strHTML = ApplyZoomFactor(strHTML)
      If mblnHasSecuredLinks Then strHTML = ParseSecuredLinks(strHTML, ResultID)
      Return ApplyMetaAndStrict(strHTML.Replace("/*ITDONLOADCODE*/", GetAllowContextMenuScript(AllowRightClickMenu, False)), False)
   End Function

   ''' <summary>
   ''' Renders the item stored at URID on its own: a simulation through BuildSimulation, anything
   ''' else as a display page. The kind comes from the item's ItemType attribute.
   ''' </summary>
   Public Function BuildStandAloneItem(URID As String) As String
      Dim objItemDoc As XmlDocument = mobjStorage.GetItem(URID, mstrLanguage)
      Select Case VELTADORUtility.GetAttributeValue(objItemDoc.DocumentElement, "ItemType", "")
         Case "HTMLSimulation", "SimulationHost"
            Return BuildSimulation(URID)
         Case Else
            Return BuildDisplay(URID)
      End Select
   End Function

   ''' <summary>
   ''' The items of the navigator's current page, read-only, for a LISTITEMS tag: with their
   ''' solutions and with correct/incorrect icons when asked.
   ''' </summary>
   Friend Function BuildListItems(blnSolutions As Boolean, blnCorrectness As Boolean) As String
      Try
         BuildGenerate = NewBuildGenerate()
         mudtPageCaller = EnumPageCaller.EnumBuildItem
         Dim strCorrectIcon As String = String.Empty
         Dim strIncorrectIcon As String = String.Empty
         If blnCorrectness Then
            strCorrectIcon = CreateImageIconTag(mobjStorage.GetAddinProperty("CorrectIcon", mstrLanguage), "Correct", "ITSCorrectIcon", "")
            strIncorrectIcon = CreateImageIconTag(mobjStorage.GetAddinProperty("IncorrectIcon", mstrLanguage), "Incorrect", "ITSIncorrectIcon", "")
         End If
         BuildGenerate.ConfigurePage(mobjNavigator.CurrentPage.IsGrouped, False, mstrMarkText, "", False, "",
                                     blnSolutions, "", "", "", False, blnCorrectness, blnSolutions OrElse blnCorrectness,
                                     strCorrectIcon, strIncorrectIcon, True)
         Return ProcessPage("", "", "", Nothing, True)
      Finally
         BuildGenerate = Nothing
      End Try
   End Function

#End Region

End Class
