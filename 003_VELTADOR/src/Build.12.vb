#Region "Imports statements"

Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Imports BRIDATOR.Data.DataManagers
Imports BRIDATOR.Utilities
Imports System.Linq

#End Region

Partial Public Class Build

#Region "Private Instance Variables"

#End Region

#Region "Private methods"

  ''' <summary>
  ''' Construct the script to enable context menus
  ''' </summary>
  ''' <param name="blnAllowContextMenu">Is context menu allowed?</param>
  ''' <returns>Script for allow/disable of context menus</returns>
  Private Function GetAllowContextMenuScript(ByVal blnAllowContextMenu As Boolean, Optional ByVal blnIsSkin As Boolean = False) As String

    Dim blnDisplayInTabs As Boolean
    Dim blnDisplayInAccordion As Boolean

    ' The handler is always emitted; the context-menu setting only changes its return value.
    Const strSCRIPT_COMMENT_BEGIN As String = "document.oncontextmenu = function () {"

    Dim scrCont As New StringBuilder

    blnDisplayInTabs = False
    blnDisplayInAccordion = False

    With scrCont

      .Append(strSCRIPT_COMMENT_BEGIN)
      ' The optional insertComment hook runs first and any error it throws is swallowed, so a
      ' missing or failing hook never stops the handler from returning.
      .Append(" try { if(typeof insertComment == 'function') insertComment(); } catch(e) {}")

      ' In the live app with the menu disallowed, the menu is still allowed while text is
      ' selected, so selected text can be acted on; otherwise it is blocked.
      If mblnProcessedLiveApp AndAlso blnAllowContextMenu = False Then
        .Append(" if ((window.getSelection && window.getSelection().toString().length > 0) || (document.selection && document.selection.type != ""Control"" &&  document.selection.createRange().text.length > 0)) { return true; } else { return false; }")
      Else
        .Append(" return ")
        ' Boolean.ToString gives "True"/"False", so it is lower-cased into a JavaScript literal.
        .Append(blnAllowContextMenu.ToString.ToLowerInvariant)
      End If

      .Append(";}")
      .Append(Utility.NewLine)

      ' Without a navigator or current page both flags stay False and focus falls through to plain
      ' VELTADORSetItemFocus.
      If Not mobjNavigator Is Nothing AndAlso Not mobjNavigator.CurrentPage Is Nothing Then
        If blnIsSkin Then
          Dim blnAllowStrikeout As Boolean = mobjNavigator.CurrentPage.AllowStrikeout
        End If
        blnDisplayInTabs = mobjNavigator.CurrentPage.DisplayInTabs
        blnDisplayInAccordion = mobjNavigator.CurrentPage.DisplayInAccordion
      End If

      If mudtPageCaller = EnumPageCaller.EnumBuildItem Then

        If mlngCurrentItem > 0 Then

          'Scroll when not item 1
          If mlngCurrentItem > 1 AndAlso mstrScrollItemName.Length > 0 AndAlso
            (Not Utility.IsiOSDevice(UserAgent) OrElse Not Utility.IsITSMobile(UserAgent)) Then
            ' Scrolls to the item anchor, skipped when VELTADORGetBrowser returns 3.
            .AppendFormat("if( veltador.VELTADORGetBrowser() != 3 ) location.href = ""#{0}"";", mstrScrollItemName)
            .Append(Utility.NewLine)
          End If

          'If the Navigator has been redirected then we need to change vCurItemSeq so that the correct tab is displayed.
          'If in Tab-Mode...
          If blnDisplayInTabs Then
            .Append("if( typeof(itdtabSetCurrentItemTab) == ""function"") itdtabSetCurrentItemTab(")
            .Append(mlngCurrentItem)
            .Append("); else VELTADORSetItemFocus(")
          ElseIf blnDisplayInAccordion Then
            .Append("$(""#veltadorAccordionDiv"").jqxNavigationBar({ width: 'auto', height: 'auto', expandMode: 'single', rtl: veltador.vIsRightToLeft }).on('expandedItem', function (event) { itdaccordionSelected((event.args.item)); }); if( typeof(itdaccordionSetup) == ""function"") itdaccordionSetup(")
            ' The accordion setup takes a zero-based index (item 3 gives 2), while its
            ' VELTADORSetItemFocus fallback still gets the one-based item.
            .Append(mlngCurrentItem - 1)
            .Append("); else VELTADORSetItemFocus(")
          Else
            .Append("VELTADORSetItemFocus(")
          End If

          .Append(mlngCurrentItem)
          .Append(");")
          .Append(Utility.NewLine)
        Else
          ' With no current item the client sequence starts at the first item.
          .Append("vCurItemSeq = 1;")
          .Append(Utility.NewLine)
        End If

      End If


    End With

    Return scrCont.ToString

  End Function

  ''' <summary>
  ''' Construct script for the save counter
  ''' </summary>
  ''' <returns>Save counter script</returns>
  Private Function GetSaveCounterScript() As String

    Dim scrCont As New StringBuilder

    scrCont.Append("vSaveCounter = ")
    ' Requires mobjNavigator to be set.
    scrCont.Append(mobjNavigator.SaveCounter)
    scrCont.Append(";")
    scrCont.Append(Utility.NewLine)

    Return scrCont.ToString

  End Function

  ''' <summary>
    ''' Generates a image tag provided the image URID
    '''   src = <imageurid> width = '16' height = '16'>
    ''' </summary>
    ''' <returns>image tag</returns>
    Private Function CreateImageIconTag(ByVal strImgIconURID As String, ByVal altTag As String, ByVal className As String,
                                      Optional ByVal role As String = "") As String
    Dim lngWidth, lngHeight As Integer
    Dim title As String = ""
        Dim roleAttribute As String = ""

        If Not String.IsNullOrEmpty(strImgIconURID) Then
            ' A value that already holds an img tag is returned unchanged.
            If (strImgIconURID.IndexOf("<img ", 0, StringComparison.OrdinalIgnoreCase) = -1) Then
                ' The first six characters are dropped only for the size lookup; the full value
                ' stays as src, so the value must be at least six characters long.
                mobjStorage.GetMediaAttribute(strImgIconURID.Substring(6), mstrLanguage, lngHeight, lngWidth)

                If Not String.IsNullOrEmpty(altTag) Then
                    ' Tags are removed from the tooltip, so "<b>Help</b>" becomes "Help".
                    title = " title=" & """" & Regex.Replace(altTag, "<.*?>", String.Empty) & """"
                End If

                If Not String.IsNullOrEmpty(role) Then
                    roleAttribute = " role=" & """" & Regex.Replace(role, "<.*?>", String.Empty) & """"
                End If

                Return "<img src=" & """" & strImgIconURID & """" & " class=" & """" & className & """" & " width=" & """" & lngWidth.ToString & """" & " height=" & """" & lngHeight.ToString & """" & " border=" & """" & "0" & """" & title & roleAttribute & " draggable=""false"" ondragstart=""return false;"" unselectable=""on"">"
            Else
                Return strImgIconURID
            End If

        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' DiagnosticString holds "code|text" entries split by ";"; with "E1|Disk full" code "E1"
    ''' returns "Disk full". Returns Nothing for an empty code, empty list or no match; the first
    ''' matching entry wins.
    ''' </summary>
    Private Function GetDiagnosticStringFromCode(ByRef Code As String) As String

    Dim intLoop As Integer
    Dim strDiagString As String = Nothing
    Dim strTest As String
    Dim aCodeRanges() As String
    Dim strRanges As String

    If Code.Length = 0 Then
      Return strDiagString
    End If

    strRanges = mobjNavigator.CurrentPage.DiagnosticString

    If strRanges.Length = 0 Then
      Return strDiagString
    End If

    aCodeRanges = strRanges.Split(";".ToCharArray)
    strTest = Code + "|"
    For intLoop = 0 To aCodeRanges.GetUpperBound(0)
      If VELTADOR.Storage.VELTADORUtility.TrimNonPrintChar(aCodeRanges(intLoop)).StartsWith(strTest, StringComparison.Ordinal) Then
        strDiagString = VELTADOR.Storage.VELTADORUtility.TrimNonPrintChar(aCodeRanges(intLoop))
        strDiagString = strDiagString.Substring(strTest.Length, strDiagString.Length - strTest.Length)
        Exit For
      End If
    Next

    Return strDiagString

  End Function

    ''' <summary>
    ''' The PreviewTestMaster attribute is used only in preview outside review; otherwise the
    ''' TestMaster attribute, then the page's TestMaster. The result is also stored in
    ''' BuildGenerate.TestMaster.
    ''' </summary>
    Private Function ConfigureTestMaster(ByVal objItemXML As Xml.XmlDocument) As String
    Dim objItemTestMasterAttr As Xml.XmlAttribute = Nothing
    Dim strTestMaster As String

    'Test if now to use preview or real testmaster
    If ItemPreviewMode = True AndAlso ItemReviewMode = False Then
      objItemTestMasterAttr = objItemXML.DocumentElement.GetAttributeNode("PreviewTestMaster")
    End If

    If objItemTestMasterAttr Is Nothing Then
      objItemTestMasterAttr = objItemXML.DocumentElement.GetAttributeNode("TestMaster")
      If Not objItemTestMasterAttr Is Nothing Then
        'We are not in preview mode (or no preview testmaster exists)
        'Parse master placeholders in normal master
        strTestMaster = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objItemXML.DocumentElement, "TestMaster", "",
                                                    mobjStorage, mstrLanguage)
      Else
        'No TestMaster on the item.
        strTestMaster = mobjNavigator.CurrentPage.TestMaster
      End If
    Else
      'We are in preview mode
      'Parse master placeholders in PreviewTestMaster
      strTestMaster = VELTADOR.Storage.VELTADORUtility.GetLanguageAttributeValue(objItemXML.DocumentElement, "PreviewTestMaster", "", mobjStorage, mstrLanguage)
    End If

    'Parse conditional tags
    Utility.ParseConditionalHtmlPresentationTags(
        strTestMaster,
        UIStyle,
        TestOptions,
        UserAgent,
        ForPDF,
        QueryOptions,
        TestOverrides,
        DeliveryModes,
        ConfiguredTools, mobjNavigator)

    'Add to property list
    BuildGenerate.TestMaster = strTestMaster

    Return strTestMaster

    End Function
#End Region
  End Class
