' Turns an item's exhibits into HTML for the current page. AddItemExhibits reads the numbered
' Exhibit attributes of an item's XML into a list of Exhibit objects, keeping only those whose
' display mode allows them now. ProcessExhibits renders that list as tabs, accordion panels,
' fieldsets or inline blocks. It adds element headers to the caller's page header builder, updates
' the fields mintImageCount and mblnHasSecuredLinks, and may set the page's exhibit list.
' ParseItemForExhibitLinks rewrites "#Exhibit-n" anchors in item HTML into popup calls, and
' RemoveWhiteSpaceFromStylesheets is a standalone shared helper that compacts CSS text.
Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.IO
Imports BRIDATOR.Utilities
Imports ITS.Scripting
Imports BRIDATOR.BrowserInformation
Imports VELTADOR.Storage
Imports BRIDATOR.Data
Imports System.Text.RegularExpressions

Partial Public Class Build

   ''' <summary>
   ''' Returns the exhibit markup. The pageHeader builder is changed in place, receiving the header
   ''' text of every element exhibit.
   ''' </summary>
   Private Function ProcessExhibits(exhibits As ArrayList, pageHeader As StringBuilder) As String
      ' Build the exhibit output
      Dim strExhibitOutput As New StringBuilder

      ' Get the position of the exhibits
      Dim objPage As Page = mobjNavigator.CurrentPage
      ' Position 0 gives tabs or accordion panels, 1 and 2 give a fieldset with a legend, and 3
      ' gives an inline div; any other value gets no opening wrapper.
      Dim intExhibitPosition As Integer = objPage.ExhibitPosition
      Dim intTabIndex As Integer = 0

      ' Keep track of the exhibit names in a string builder
      Dim sbExhibitNames As New StringBuilder

      ' Go through each exhibit
      Dim isInAccordion As Boolean = objPage.DisplayInAccordion
      For Each objExhibit As Exhibit In exhibits
         ' Names are joined with "||", and each name is followed by a "|0" (tab) or "|1" (other)
         ' flag, so tab exhibits A and B give "A|0||B|0".
         If sbExhibitNames.Length > 0 Then
            sbExhibitNames.Append("||")
         End If
         sbExhibitNames.Append(objExhibit.Name)

         ' Add the exhibit heading based on the exhibit display options
         Select Case intExhibitPosition
            Case 0 ' tab
               ' The counter starts at 1, so the tab ids run itdexhibittab1, itdexhibittab2 and so
               ' on.
               intTabIndex = intTabIndex + 1
               ' Tabs open two divs that stay open, while the accordion closes its title div at
               ' once and leaves only the content div open. The closing step after rendering must
               ' match these counts.
               If isInAccordion = False Then
                  strExhibitOutput.Append("<div class=""itdtabtab"" id=""itdexhibittab" & intTabIndex & """ exhibitname=""" & objExhibit.Name & """>")
                  strExhibitOutput.Append("<div class=""itdtabcontainer"">")
                  strExhibitOutput.Append("<h2>" & objExhibit.Name & "</h2>")
               Else
                  strExhibitOutput.Append("<div class=""itdaccordiontitle"" exhibitname=""" & objExhibit.Name & """>" & objExhibit.Name & "</div>")
                  strExhibitOutput.Append(Utility.NewLine)
                  strExhibitOutput.Append("<div class=""itdaccordioncontent"" exhibitname=""" & objExhibit.Name & """>")
               End If
               sbExhibitNames.Append("|0")
            Case 1, 2 ' top
               strExhibitOutput.Append("<fieldset class=""itdexhibitfieldset"">")
               strExhibitOutput.Append("<legend class=""itdexhibitlegend"">" & objExhibit.Name & "</legend>")
               sbExhibitNames.Append("|1")
            Case 3 ' inline
               strExhibitOutput.Append("<div class=""itdexhibit"">")
               strExhibitOutput.Append("<h2 class=""itdexhibittitle"">" & objExhibit.Name & "</h2>")
               sbExhibitNames.Append("|1")
         End Select

         ' Render the resource based on its type
         Dim objResourceType As BRIDATOR.Data.TypeInfo.EnumResourceTypes = mobjStorage.GetResourceType(objExhibit.Urid, Language)
         Select Case objResourceType
            Case BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtElement
               Dim strHeader As String = String.Empty
               Dim strExhibitText As String = String.Empty
               Dim strFullText As String = String.Empty
               ' strFullText is filled but not used here; the header text goes to the page header
               ' and the exhibit text goes into the output.
               ProcessExhibitItem(objExhibit.Urid, strHeader, strExhibitText, strFullText)

               pageHeader.Append(strHeader)
               strExhibitOutput.Append(strExhibitText)
            Case BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtGraphic
               Dim imageFilename As String = Nothing
               Dim strGuid As String = Nothing
               Dim enmSecurity As IStorage.EnumCachingSecurity = mobjStorage.CachingSecurity

               Dim sbImage As New StringBuilder
               Dim sbImageTitle As New StringBuilder
               sbImage.Append("<img id=""")
               sbImage.Append(objExhibit.Name)
               sbImage.Append(""" imgindex=""")
               ' imgindex comes from mintImageCount, which rises after every image, so indexes
               ' keep counting across exhibits and across calls.
               sbImage.Append(mintImageCount)
               ' alt and title are written only when AltText is present, with the same value for
               ' both.
               If Not String.IsNullOrEmpty(objExhibit.AltText) Then
                  sbImage.Append(""" alt=""")
                  sbImage.Append(objExhibit.AltText)
                  sbImage.Append(""" title=""")
                  sbImage.Append(objExhibit.AltText)
               End If
               sbImage.Append(""" class=""itdexhibitimg"" src=""")

               Dim intType As String = ""
               ' SplitURID supplies the guid used for the media URL and the file name that is
               ' appended to it.
               Call VELTADORUtility.SplitURID(objExhibit.Urid, strGuid, imageFilename, intType)

               ' ...get the media instance attributes
               Dim intHeight As Integer, intWidth As Integer
               Dim bytType As Short
               Dim intBorder As Integer
               Dim blnIsSecure As Boolean
               mobjStorage.GetMediaAttribute(objExhibit.Urid, mstrLanguage, intHeight, intWidth, bytType, intBorder, blnIsSecure)

               Dim strExhibitLink As String = String.Empty
               ' When caching is unsecure or the media is marked secure, the URL uses the program
               ' id with "&AUC=1"; otherwise it carries the current query string data.
               If enmSecurity = IStorage.EnumCachingSecurity.Unsecure OrElse blnIsSecure Then
                  strExhibitLink = mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString & "&AUC=1", strGuid, FormID, ContainerVersion, "")
               Else
                  ' use non secured link, with the appropriate Query options
                  strExhibitLink = mobjStorage.GetMediaUrl(mstrLanguage, GetQueryStringData(), strGuid, FormID, ContainerVersion, "")
               End If

               sbImage.Append(strExhibitLink)
               ' The file name is appended directly unless caching security is High and the media
               ' is not secure. In that case a "%securedlink name%" placeholder is written and
               ' mblnHasSecuredLinks is set to record that the output holds one.
               If enmSecurity <> IStorage.EnumCachingSecurity.High OrElse blnIsSecure Then
                  ' file links get attribute encoding, so the name stays a path, while other links
                  ' URL-encode the name.
                  If Not strExhibitLink.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                     sbImage.Append(HttpUtility.UrlEncode(imageFilename))
                  Else
                     sbImage.Append(HttpUtility.HtmlAttributeEncode(imageFilename))
                  End If
               Else
                  sbImage.Append("%securedlink " & imageFilename & "%")
                  mblnHasSecuredLinks = True
               End If
               sbImage.Append("""")

               ' Add the height and width if they exist
               If intHeight <> 0 Then
                  ' A zero height or width is treated as unknown and left out, so the browser uses
                  ' the image's own size.
                  sbImage.Append(" HEIGHT=""" & intHeight & "px""")
               End If
               If intWidth <> 0 Then
                  sbImage.Append(" WIDTH=""" & intWidth & "px""")
               End If

               sbImage.Append(" draggable=""false"" ondragstart=""return false;"" unselectable=""on"">")

               strExhibitOutput.Append(sbImage)
               mintImageCount += 1
         End Select

         ' The closing tags mirror the opening choice. Every position other than 0 and 3 falls to
         ' the fieldset close.
         Select Case intExhibitPosition
            Case 0 ' tab
               If isInAccordion Then
                  strExhibitOutput.Append("</div>")
               Else
                  strExhibitOutput.Append("</div></div>")
               End If
            Case 3 ' inline
               strExhibitOutput.Append("</div>")
            Case Else
               strExhibitOutput.Append("</fieldset>")
         End Select
      Next

      ' Set the exhibit list
      If objPage.ExhibitList.Length = 0 Then
         objPage.ExhibitList = sbExhibitNames.ToString
      End If

      Return strExhibitOutput.ToString
   End Function

   ''' <summary>
   ''' Add the item's exhibits to the exhibit list
   ''' </summary>
   ''' <param name="itemXml"></param>
   ''' <param name="exhibits"></param>
   ''' <remarks></remarks>
   Private Sub AddItemExhibits(itemXml As XmlDocument, exhibits As ArrayList)
      ' Attributes are read as Exhibit1, Exhibit2 and so on, and the scan stops at the first one
      ' that is missing or empty, so exhibits after a gap are never read.
      Dim xmlItemElement As XmlElement = itemXml.DocumentElement
      ' Check if there are any exhibits
      Dim strExhibit As String = xmlItemElement.GetAttribute("Exhibit1")
      Dim idx As Integer = 1
      Do Until String.IsNullOrEmpty(strExhibit)
         ' Check if we need to render this exhibit
         Dim intExhibitDisplay As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(xmlItemElement, "ExhibitDisplay" & idx.ToString, "1"))
         If intExhibitDisplay = 1 OrElse (intExhibitDisplay = 2 AndAlso (mobjNavigator.IsComplete)) OrElse (intExhibitDisplay = 3 AndAlso (BuildGenerate.AllowSolutions OrElse BuildGenerate.DisplaySolutions)) Then
            Dim objExhibit As New Exhibit
            objExhibit.Urid = strExhibit
            objExhibit.Name = VELTADORUtility.GetLanguageAttributeValue(xmlItemElement, "ExhibitName" & idx.ToString, "", mobjStorage, Language)
            objExhibit.AltText = VELTADORUtility.GetLanguageAttributeValue(xmlItemElement, "ExhibitAltText" & idx.ToString, "", mobjStorage, Language)
            exhibits.Add(objExhibit)
         End If
         ' The index advances even for skipped exhibits, so names and alt text stay paired with
         ' the right ExhibitN.
         idx += 1
         ' Get next
         strExhibit = xmlItemElement.GetAttribute("Exhibit" & idx.ToString)
      Loop
   End Sub

   ''' <summary>
   ''' Parse any its protocol links that check exhibit names
   ''' </summary>
   ''' <param name="itemXml"></param>
   ''' <param name="html"></param>
   ''' <returns></returns>
   Private Function ParseItemForExhibitLinks(itemXml As XmlDocument, html As String) As String
      Dim sbHtml As New StringBuilder(html)
      Dim xmlItemElement As XmlElement = itemXml.DocumentElement
      Dim strExhibit As String = xmlItemElement.GetAttribute("Exhibit1")
      Dim idx As Integer = 1
      Dim strConditionalKeys As String = String.Empty
      ' This uses the same numbered scan as AddItemExhibits, stopping at the first empty Exhibit
      ' attribute.
      Do Until String.IsNullOrEmpty(strExhibit)
         Dim strExhibitLink As String = String.Format("#Exhibit-{0}", idx)
         ' If we find an exhibit in the html, replace with javascript popup
         If html.IndexOf(strExhibitLink) >= 0 Then
            ' Cache keys are built once, and only if at least one exhibit link is found.
            If String.IsNullOrEmpty(strConditionalKeys) Then
               strConditionalKeys = Utility.GetConditionalHtmlCacheKeys(mobjNavigator.TestOptions, UIStyle, UserAgent, QueryOptions, mobjNavigator.TestOverrides, mobjNavigator.DeliveryModes, mobjNavigator.ConfiguredTools)
            End If
            Dim intExhibitType As Long = Convert.ToInt64(mobjStorage.GetResourceType(strExhibit, Language)) ' 1 = text;2 = image
            Dim strExhibitName As String = VELTADORUtility.GetLanguageAttributeValue(xmlItemElement, "ExhibitName" & idx.ToString, "", mobjStorage, Language)
            Dim strHeight As String = VELTADORUtility.GetLanguageAttributeValue(xmlItemElement, "ExhibitHeight" & idx.ToString, "", mobjStorage, Language)
            Dim strWidth As String = VELTADORUtility.GetLanguageAttributeValue(xmlItemElement, "ExhibitWidth" & idx.ToString, "", mobjStorage, Language)
            Dim its As String = ParseITSProtocol(String.Format("its://{0}", strExhibit.Replace("\", "/")), strConditionalKeys)
            ' set the link
            Dim strReplacement As String = HttpUtility.HtmlAttributeEncode(String.Format("javascript:veltador.ShowPopupExhibit(decodeURIComponent(""{0}""), {1}, decodeURIComponent(""{2}""), ""{3}"", ""{4}"")", PublicUtility.JavascriptEncodeURIComponent(its), intExhibitType, PublicUtility.JavascriptEncodeURIComponent(strExhibitName), strHeight, strWidth))
            ' The lookahead (?!\d) keeps "#Exhibit-1" from matching inside "#Exhibit-12". A match
            ' evaluator is used so "$" in the replacement is inserted literally and not read as a
            ' group reference.
            sbHtml = New StringBuilder(Regex.Replace(sbHtml.ToString, Regex.Escape(strExhibitLink) & "(?!\d)", Function(m As Match) strReplacement))
         End If
         idx += 1
         ' Get next
         strExhibit = xmlItemElement.GetAttribute("Exhibit" & idx.ToString)
      Loop
      Return sbHtml.ToString
   End Function

   ''' <summary>
   ''' Each step works on the result of the one before, so the order matters.
   ''' </summary>
   Public Shared Function RemoveWhiteSpaceFromStylesheets(body As String) As String
      ' Drops letters directly before "#", so "div#main" becomes "#main".
      body = Regex.Replace(body, "[a-zA-Z]+#", "#")
      body = Regex.Replace(body, "[\n\r]+\s*", " ")
      body = Regex.Replace(body, "\s+", " ")
      ' Removes one whitespace character on either side of ":", ",", ";", "{", "}" or a space, so
      ' "a { b : c ; }" becomes "a{b:c;}".
      body = Regex.Replace(body, "\s?([: ,;{}])\s?", "$1")
      ' Need to bruteforce a few things.
      body = body.Replace(";}", "}")
      ' Removes the unit from a zero that follows whitespace or a colon, so "margin:0px" becomes
      ' "margin:0" while "10px" is untouched.
      body = Regex.Replace(body, "([\s:]0)(px|pt|%|em)", "$1")
      ' Remove comments from CSS
      body = Regex.Replace(body, "/\*[\d\D]*?\*/", String.Empty)
      Return body
   End Function

End Class
