Option Strict On
Option Explicit On
Option Compare Binary

Imports System
Imports System.Configuration
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Xml
Imports VELTADOR.Storage


Partial Public Class Build

#Region "Member Variables"

#Region "Control Builders"

#End Region

#Region "Storage"

#End Region

#Region "Current Page State"

#End Region

#End Region

#Region "Skin Builder"

    ''' <summary>
    ''' Adds JavaScript global variables to the page..
    ''' </summary>
    Friend Sub BuildSkinVariables(ByVal skinScript As StringBuilder)
        'Initialize
        Dim showPenAndHighlighter As Boolean = False
        ' ContinueUrl is read through .Length, so an empty string means no continue button.
        Dim continueButtonExists As Boolean = mobjNavigator.ContinueUrl.Length > 0
        Dim hasEssay As Boolean = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "HasEssay", "0").Equals("1", StringComparison.InvariantCulture)

        'If proctor-led delivery options are set, we assume proctor led
        If (mobjNavigator.TestOptions And 168034304L) <> 0L Then showPenAndHighlighter = True

        skinScript.Append("var veltador = window;")
        skinScript.Append(NewLine)
        ' The variable is written only for a positive interval, so the script must handle it being
        ' undefined.
        If OverrideCheckStatusInterval > 0 Then
            skinScript.AppendFormat("var vOverrideCheckStatusInterval = {0};{1}", OverrideCheckStatusInterval, NewLine)
        End If
        ' Boolean.ToString gives "True" or "False", so it is lowercased to be a valid JavaScript
        ' literal. The flag is set when any bit of the mask above is present in TestOptions.
        skinScript.AppendFormat("var vIsProctorLed = {0};{1}", showPenAndHighlighter.ToString.ToLowerInvariant, NewLine)
        skinScript.Append("window.name = ""itdtop"";")
        skinScript.Append(NewLine)

        'Display the program name and the version information
        Dim languageEnu As CultureInfo = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(mobjNavigator.Language)
        ' The script decodes these values with decodeURIComponent, so each one is written
        ' URI-encoded inside the quotes.
        skinScript.AppendFormat("var vTestName = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(mobjNavigator.TestName), NewLine)
        skinScript.AppendFormat("var vTemplateName = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(mobjNavigator.TemplateName), NewLine)
        skinScript.AppendFormat("var vLanguage = ""{0}"";{1}", mstrLanguage, NewLine)
        skinScript.AppendFormat("var vWasComplete = {0};{1}", mobjNavigator.IsComplete.ToString.ToLowerInvariant, NewLine)
        skinScript.AppendFormat("var vProgramId = ""{0}"";{1}", ProgramID, NewLine)
        skinScript.AppendFormat("var vSupportedLanguages = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "LanguagesSupported", "ENU")), NewLine)
        skinScript.AppendFormat("var vBrowserLanguage = ""{0}"";{1}", PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(mstrLanguage), NewLine)
        skinScript.AppendFormat("var vIsRightToLeft = {0};{1}", languageEnu.TextInfo.IsRightToLeft.ToString.ToLowerInvariant, NewLine)
        skinScript.AppendFormat("var vPostCommentMode = {0};{1}", mobjNavigator.PostCommentMode.ToString.ToLowerInvariant, NewLine)
        skinScript.AppendFormat("var vMediaCached = {0};{1}", (Not String.IsNullOrEmpty(MediaUrlOverride)).ToString.ToLowerInvariant, NewLine)

        'Determine if the exam contains essay item
        skinScript.AppendFormat("var vExamHasEssay = {0};{1}", hasEssay.ToString.ToLowerInvariant, NewLine)

        'Add dynamic variables
        skinScript.Append("var veltadorANData = new Array(")
        skinScript.Append(NewLine)
        skinScript.Append(mobjNavigator.GetTestAnnotation())
        skinScript.Append(NewLine)
        skinScript.Append(");")
        skinScript.Append(NewLine)
        skinScript.AppendFormat("var vTimingDefaults = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "TD", "")), NewLine)
        ' A missing RC or RS attribute defaults to "0". A present but non-numeric value makes
        ' Convert.ToInt32 throw and stops the build.
        skinScript.AppendFormat("var vRetryCount = {0};{1}", Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RC", "0")), NewLine)
        skinScript.AppendFormat("var vRetryScore = {0};{1}", Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RS", "0")), NewLine)
        skinScript.AppendFormat("var vQueryStringData = decodeURIComponent('{0}');{1}", Utility.EncodeURIComponent(GetQueryStringData()), NewLine)

        'Send tool bits
        skinScript.AppendFormat("var vConfigurableTools = {0};{1}", (mobjNavigator.ConfigurableTools And &HFFFFFFFFFFFFFL), NewLine)
        skinScript.AppendFormat("var vEnabledTools = {0};{1}", (mobjNavigator.EnabledTools And &HFFFFFFFFFFFFFL), NewLine)
        skinScript.AppendFormat("var vDeliveryOptions = {0};{1}", (mobjNavigator.TestOptions And &HFFFFFFFFFFFFFL), NewLine)
        skinScript.AppendFormat("var vDeliveryOverrides = {0};{1}", (mobjNavigator.TestOverrides And &HFFFFFFFFFFFFFL), NewLine)
        skinScript.AppendFormat("var vPresentationOptions = {0};{1}", (mobjNavigator.PresentationOptions And &HFFFFFFFFFFFFFL), NewLine)
        skinScript.AppendFormat("var vCustomOptions = {0};{1}", (CustomOptions And &HFFFFFFFFFFFFFL), NewLine)

        'Send upper 32 bits of option enums
        skinScript.AppendFormat("var vConfigurableToolsOverflow = {0};{1}", (mobjNavigator.ConfigurableTools >> 32), NewLine)
        skinScript.AppendFormat("var vEnabledToolsOverflow = {0};{1}", (mobjNavigator.EnabledTools >> 32), NewLine)
        skinScript.AppendFormat("var vDeliveryOptionsOverflow = {0};{1}", (mobjNavigator.TestOptions >> 32), NewLine)
        skinScript.AppendFormat("var vDeliveryOverridesOverflow = {0};{1}", (mobjNavigator.TestOverrides >> 32), NewLine)
        skinScript.AppendFormat("var vPresentationOptionsOverflow = {0};{1}", (mobjNavigator.PresentationOptions >> 32), NewLine)
        skinScript.AppendFormat("var vCustomOptionsOverflow = {0};{1}", (CustomOptions >> 32), NewLine)
        skinScript.AppendFormat("var vEquated = {0};{1}", (Not mobjNavigator.NotEquated).ToString.ToLowerInvariant, NewLine)

        skinScript.AppendFormat("var vStartNumber = {0};{1}", mobjNavigator.ResultStartNumber, NewLine)
        skinScript.AppendFormat("var vStartError = {0};{1}", mblnStartError.ToString.ToLowerInvariant, NewLine)
        skinScript.AppendFormat("var vAltDescription = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(VELTADORUtility.GetAttributeValue(CType(mobjNavigator.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement), "AltDescription", "")), NewLine)
        skinScript.AppendFormat("var vContinueUrlExists = {0};{1}", continueButtonExists.ToString.ToLowerInvariant, NewLine)

        ' We need to put out the time factor so the timer can display it accordingly
        skinScript.AppendFormat("var vTimeFactor = {0};{1}", mobjNavigator.TimeFactor, NewLine)

        Dim strEnv As String = ConfigurationManager.AppSettings("Environment")
        Dim strEncodedEnv As String = String.Empty

        If Not String.IsNullOrEmpty(strEnv) Then
            strEncodedEnv = Utility.EncodeURIComponent(strEnv)
        End If

        skinScript.AppendFormat("var vEnvironment = decodeURIComponent(""{0}"");{1}", strEncodedEnv, NewLine)

        skinScript.AppendFormat("var vIsLocalServer = {0};{1}", VELTADORUtility.IsRemoteServer.ToString.ToLowerInvariant, NewLine)

        ' We need to put out the persisting highlighting flag so the pending highlight feedback can be configured
        skinScript.AppendFormat("var vSaveHL = {0};{1}", (Not mobjNavigator.DisablePersistingHighlighting).ToString.ToLowerInvariant, NewLine)

        'Initialize veltadorVariables array
        skinScript.Append("var veltadorVariables = {};")
        skinScript.Append(NewLine)

        'Load the proper resources
        Dim doc As XmlDocument = mobjNavigator.ResultXml
        If doc IsNot Nothing Then
            Dim variableNodes As XmlNodeList = doc.DocumentElement.SelectNodes("Variables/Variable")
            For Each variableElement As XmlElement In variableNodes
                Dim name As String = VELTADORUtility.GetAttributeValue(variableElement, "Key", "")
                Dim value As String = VELTADORUtility.GetAttributeValue(variableElement, "Value", "")
                'Remove the commented variable attribute
                If VELTADORUtility.GetAttributeValue(variableElement, "Send", "").Equals("1", StringComparison.Ordinal) Then variableElement.RemoveAttribute("Send")
                ' Key and value are each encoded separately, so a name that repeats overwrites the
                ' earlier entry in veltadorVariables.
                skinScript.Append(String.Format("veltadorVariables[decodeURIComponent(""{0}"")] = decodeURIComponent(""{1}"");{2}", Utility.EncodeURIComponent(name), Utility.EncodeURIComponent(value), NewLine))
            Next

            skinScript.AppendFormat(String.Format("var vLearningContentUrl = decodeURIComponent(""{0}"");{1}", Utility.EncodeURIComponent(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "LCURL", "")), NewLine))
        End If

        'Create list for result notes
        Dim notesResultID As Long = 0

        ' notesResultID stays 0 unless every bit of the mask is set; only then is the user ID
        ' passed to GetResultNotes.
        If ((TestOptions And 2199023255552L) = 2199023255552L) Then notesResultID = mobjNavigator.UserID

        Dim rsResultNotes As DataSet = mobjStorage.GetResultNotes(mobjNavigator.ResultID, notesResultID)
        Dim strSeparator As String = ""
        skinScript.Append("var ResultNotes = new Array(")

        ' With no DataSet, no table or no rows, the output is an empty "new Array()".
        If rsResultNotes IsNot Nothing AndAlso rsResultNotes.Tables.Count > 0 AndAlso rsResultNotes.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In rsResultNotes.Tables(0).Rows
                ' strSeparator is empty for the first row and "," after it, so no comma comes
                ' before the first element or after the last. Every note starts with Status 0.
                skinScript.AppendFormat("{0}{{ ResultNoteID: {1}", strSeparator, Convert.ToInt64(row("ResultNoteID")))
                skinScript.AppendFormat(", ResultID: {0}", Convert.ToInt64(row("ResultID")))
                skinScript.AppendFormat(", ItemName: decodeURIComponent(""{0}"")", Utility.EncodeURIComponent(Convert.ToString(row("ItemName"))))
                skinScript.AppendFormat(", Note: decodeURIComponent(""{0}"")", Utility.EncodeURIComponent(Convert.ToString(row("Note"))))
                skinScript.Append(", Status: 0}")
                strSeparator = ","
            Next
        End If

        skinScript.Append(");")
        skinScript.Append(NewLine)
    End Sub

    ''' <summary>
    ''' Creates and caches the skin javascript from elements returned from the Navigator
    ''' </summary>
    Friend Function BuildSkin() As String

        'Initialize declarations
        Dim frameScript As String
        Dim skinScript As String
        Dim builder As New StringBuilder

        Dim strKey As String = Nothing
        Dim strResult As String = Nothing
        Dim strResourceURL As String = Nothing
        Dim strStyle As String = UIStyle
        Dim strMobileType As String = GetMobileType(UserAgent)
        Dim objCache As System.Web.Caching.Cache = GetCache(IgnoreCache)

        'Get the resource URIDs
        Dim strBaseSkinURID As String = mobjNavigator.CurrentPage.UIName

        'Set up cache and load page from cache or create new page
        If objCache IsNot Nothing Then
            'UI Style was concatenated to base URID.  It is already part of the key.  Duplicating it screws up cache and causes a -1 length index error.
            'At the time this was fixed, UIStyle was only set to "PDA".  Consider changing this code if UIStyles are added to enhance UI but can't use language or conditional tags.  
            If Not String.IsNullOrEmpty(mstrLanguage) Then
                ' Backslashes become slashes and the whole key is uppercased, so different
                ' spellings of the same URID and language share one entry. Convert.ToInt32 turns
                ' Scrambled into 0 or 1.
                strKey = String.Format("{0}|{1}|{2}|BUILDSKIN|{3}|{4}|{5}", ProgramID, FormID, strBaseSkinURID.Replace("\"c, "/"c), Convert.ToInt32(Scrambled), mstrLanguage, GetConditionalHtmlCacheKeys(TestOptions, strStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)).ToUpperInvariant()
            Else
                ' With no language set, the key uses ENU in the language slot.
                strKey = String.Format("{0}|{1}|{2}|BUILDSKIN|{3}|ENU|{4}", ProgramID, FormID, strBaseSkinURID.Replace("\"c, "/"c), Convert.ToInt32(Scrambled), GetConditionalHtmlCacheKeys(TestOptions, strStyle, UserAgent, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools)).ToUpperInvariant()
            End If

            ' On a miss CStr gives Nothing, and that sends the code into the build-and-cache
            ' branch below.
            strResult = CStr(objCache.Item(strKey))
            ' This location is one of the files the cached frameset depends on. It is only looked
            ' up when a cache is available.
            strResourceURL = mobjStorage.GetResourceLocationFromURID(strBaseSkinURID)
        End If

        'Add Dynamic Script
        builder.Append("<script>var vFailedScripts = new Array();</script>")
        builder.Append(NewLine)
        builder.Append(JQueryScript())
        builder.Append(NewLine)

        ' Add panel window javascript if exam has lita
        If VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "HasLITA", "0").Equals("1", StringComparison.InvariantCulture) Then
            builder.Append(Utility.CreateDynamicScriptTag("scripts/PanelWindow.js", IgnoreCache))
            builder.Append(NewLine)
        End If

        If Not String.IsNullOrEmpty(strMobileType) Then
            ' Get the major version to find the big version change
            Dim cordovaVersion As String = GetCordovaVersion(UserAgent)

            ' Adding a folder for cordova when the version is 4.0.0 or greater
            Dim cordovaVersionFolder As String = String.Empty

            ' The Version constructor throws if the string cannot be parsed, such as an empty
            ' string or a bare "4". For example, "4.1.2" gives "scripts/<type>/4.1.2/cordova.js",
            ' and "3.9.0" gives "scripts/<type>/cordova.js".
            If New Version(cordovaVersion).CompareTo(New Version("4.0.0")) >= 0 Then
                cordovaVersionFolder = "/" & cordovaVersion
            End If

            builder.Append(CreateDynamicScriptTag(String.Format("scripts/{0}{1}/cordova.js", strMobileType, cordovaVersionFolder), IgnoreCache))
            builder.Append(NewLine)

            builder.Append(CreateDynamicScriptTag(String.Format("scripts/{0}{1}/ITSUI.js", strMobileType, cordovaVersionFolder), IgnoreCache))
            builder.Append(NewLine)
        End If

        ' The variables written next must sit inside this script block, before VELTADORDynamicOnLoad is
        ' defined.
        builder.Append("<script>")
        builder.Append(NewLine)

        'Determine if the exam is proctor led and add it in the javascript variable.
        'If delivery options are set then we assume proctor led
        'Do the javascript variables first so that the delivery options test is independently wrong from any other javascript errors
        BuildSkinVariables(builder)

        builder.Append("function VELTADORDynamicOnLoad() {")
        builder.Append(GetAllowContextMenuScript(AllowRightClickMenu, True))
        builder.Append(GetSaveCounterScript())
        builder.Append(" }")
        builder.Append(NewLine)

        builder.Append("</script>")
        builder.Append(NewLine)

        builder.Append(GetFramesetSkinScript())

        'Insert custom SkinFramesetHead content if it exists
        Dim skinFramesetHead As String = VELTADORUtility.GetAttributeValue(mobjNavigator.TestXml.DocumentElement, "SkinFramesetHead", "")
        If Not String.IsNullOrEmpty(skinFramesetHead) Then
            Dim head As String = VELTADORUtility.GetResourceString(mobjStorage, skinFramesetHead, Language, "")
            If Not String.IsNullOrEmpty(head) Then builder.Append(head)
        End If

        'Insert proctor-led script
        If (mobjNavigator.TestOptions And 167772160L) <> 0L Then builder.Append(BuildProctorLedScript(mobjNavigator, IgnoreCache, True))

        builder.Append(GetDynamicFramesetSkinScript())

        'Concatenate dynamic skin script with base
        skinScript = builder.ToString

        ' The cached frameset never contains the per-request skin script. Each request takes the
        ' cached copy, runs ParseFrameURL on it, and then puts its own script first in the head.
        If strResult IsNot Nothing Then
            'Update the frame links with the current location of the test
            strResult = AddAsFirstScriptInHead(ParseFrameURL(strResult), skinScript)
        Else
            'Load, parse and cache UI frameset

            mobjStorage.LoadAddin(strBaseSkinURID, mstrLanguage)
            frameScript = ParseStrings(mobjStorage.GetAddinProperty("Frameset", mstrLanguage))
            ParseConditionalHtmlPresentationTags(frameScript, UIStyle, TestOptions, UserAgent, ForPDF, QueryOptions, TestOverrides, DeliveryModes, ConfiguredTools, mobjNavigator)

            If objCache IsNot Nothing AndAlso strKey IsNot Nothing Then
                ' Only the item-type script links go into the cached copy. The entry is dropped
                ' when the skin resource or the executing assembly changes, or after the sliding
                ' expiration passes with no use.
                strResult = AddAsFirstScriptInHead(ParseFrame(frameScript, "", True), BuildItemTypeScriptLinks() & NewLine)
                'Cache the frameset
                objCache.Insert(strKey, strResult, New CacheDependency(New String() {strResourceURL, GetAssemblyLocation(Reflection.Assembly.GetExecutingAssembly)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration()))
                ' The dynamic script is added after Insert, so the stored string keeps no session
                ' values.
                strResult = AddAsFirstScriptInHead(ParseFrameURL(strResult), skinScript & NewLine)
            Else
                'If not caching, don't update the frame links.  We will only get here when VELTADOR is called from ITS.  ITS
                ' does a local cache because all sessions connect to the same engine.
                ' There is currently a bug where an item cannot render standalone when the item is included in a test.  If these conditions occur,
                ' close the VELTADOR embedded window and open another.  Trying to close and reopen the embedded frame causes this conflict.
                strResult = AddAsFirstScriptInHead(ParseFrame(frameScript, "", False), skinScript & NewLine & BuildItemTypeScriptLinks() & NewLine)
            End If
        End If

        ' Meta, strict and secured-link handling run on every request after the cache step, so the
        ' cached string never carries a ResultID.
        Return ParseSecuredLinks(ApplyMetaAndStrict(strResult, True), mobjNavigator.ResultID)
    End Function

    Private Function GetFrameScript() As String

        'Initialize
        Dim sb As New StringBuilder

        ' Frame JS
        sb.Append(Storage.Resources.GetResource("FrameScript"))

        'Return the frame script
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Generates the script needed to set the itdtop variable
    ''' </summary>
    ''' <returns>The script to set the itdtop variable</returns>
    ''' <remarks>If set window.name = 'itdtop' then the persist variables will be affected and wrong values will show up</remarks>
    Public Function GetGenericVELTADORTopScript() As String

        'Initialize
        Dim sb As New StringBuilder

        If Not ItemPreviewMode Then
            sb.Append(Storage.Resources.GetResource("SetVELTADORTop"))
        Else
            ' In preview mode the top window is marked inline instead of through the SetVELTADORTop
            ' resource.
            sb.Append("var veltador = window;")
            sb.Append(NewLine)
            sb.Append("window.name = 'itdtop';")
            sb.Append(NewLine)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns the page number in the test of the current page
    ''' </summary>
    ''' <returns>Returns the page number of the current page</returns>
    Private Function GetPageNumber() As String

        'Initialize
        Dim strItemNumbers As String = String.Empty
        Dim strDisplayNumber As String = String.Empty
        Dim intMinNumber As Integer
        Dim intMaxNumber As Integer
        Dim fHasCountMeItem As Boolean
        Dim intMaxPage As Integer
        Dim isReview As Boolean
        Dim intActualNumber As Integer
        Dim strOutlinePage As String = String.Empty
        Dim strItemDesc As String = String.Empty
        Dim strItemPrefix As String = String.Empty
        Dim strResumeIDTagNoLabel As String = String.Empty
        Dim itemArray() As String = Nothing

        'Check to reload the settings if they are not already set
        If String.IsNullOrEmpty(mstrPageNumber) OrElse String.IsNullOrEmpty(mstrCurrentLocation) OrElse String.IsNullOrEmpty(mstrCurrentNumber) Then
            ' The results are kept in member fields and rebuilt only when one of the three is
            ' empty. A page with no counted item leaves mstrCurrentNumber empty, so the work is
            ' repeated on every call.
            Dim objPage As Page = mobjNavigator.CurrentPage
            Dim items As Collection = objPage.Items

            isReview = objPage.IsReview

            'Get Item
            Dim objItem As Item = CType(items.Item(1), Item)
            Dim objNumberItem As Item
            'Get numbering item as long as we are not on multiple items

            If items.Count > 1 AndAlso (objItem.ObjectType <> EnumObjectType.EnumGroupQuestions OrElse Not Convert.ToBoolean(Convert.ToInt32(objItem.CountMe))) Then
                objNumberItem = CType(items.Item(2), Item)
            Else
                objNumberItem = objItem
            End If

            'Adding the necessary prefixes for items 
            If objNumberItem.IsTutorialItem Then
                strItemPrefix = "T:"
                strResumeIDTagNoLabel = "T"
            ElseIf objNumberItem.IsSurveyItem Then
                strItemPrefix = "S:"
                strResumeIDTagNoLabel = "S"
            End If

            'Lookup item is in the page and has a count, if so get item numbers
            fHasCountMeItem = False

            ' Normally the total comes from ItemTotalNumber. In ReviewToCaller with Specified
            ' mode, it is the number of RSI entries instead.
            If Not ReviewToCaller OrElse Not mobjNavigator.ReviewToCallerMode = Navigator.EnumReviewToCaller.Specified Then
                intMaxPage = Convert.ToInt32(objPage.ItemTotalNumber)
            Else
                ' Splitting on "~~" with empty entries removed turns "A~~B~~C" into 3 entries, so
                ' intMaxPage is 3.
                itemArray = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RSI", "").Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                intMaxPage = itemArray.Length
            End If

            For Each objCurrentItem As Item In items
                If Convert.ToBoolean(Convert.ToInt32(objCurrentItem.CountMe)) Then
                    If itemArray Is Nothing Then
                        intActualNumber = objCurrentItem.Sequence
                    Else
                        ' FindIndex returns -1 when the item's RSI is not listed, so that item is
                        ' numbered 0.
                        intActualNumber = Array.FindIndex(itemArray, Function(x) x = objCurrentItem.ItemID) + 1
                    End If
                    fHasCountMeItem = True
                    ' Consecutive numbers are merged into ranges. For sequences 3, 4, 5 and 8 with
                    ' a total of 20, strItemNumbers becomes "3-5, 8 of 20".
                    If intMinNumber = 0 Then
                        intMinNumber = intActualNumber
                        intMaxNumber = intActualNumber
                    ElseIf intMaxNumber + 1 <> intActualNumber Then
                        'Create a page number break since we cleared a gap
                        If strItemNumbers.Length <> 0 Then
                            strItemNumbers = strItemNumbers & ", "
                        End If
                        If intMaxNumber > intMinNumber Then
                            strDisplayNumber = intMinNumber.ToString & "-" & intMaxNumber.ToString
                        Else
                            strDisplayNumber = intMinNumber.ToString
                        End If
                        strItemNumbers = strItemNumbers & strDisplayNumber
                        intMinNumber = intActualNumber
                        intMaxNumber = intActualNumber
                    Else
                        'Advance Max number
                        intMaxNumber = intActualNumber
                    End If
                End If
            Next

            If fHasCountMeItem Then
                'Cleanup the last item
                If strItemNumbers.Length <> 0 Then
                    strItemNumbers = strItemNumbers & ", "
                End If
                If intMaxNumber > intMinNumber Then
                    strDisplayNumber = intMinNumber.ToString & "-" & intMaxNumber.ToString
                Else
                    strDisplayNumber = intMinNumber.ToString
                End If
                ' The prefix goes only on the outline text, for example "T:3-5, 8 of 20".
                ' strDisplayNumber holds only the last range.
                strOutlinePage = strItemPrefix + strItemNumbers + strDisplayNumber + " of " + intMaxPage.ToString()
                strItemNumbers = strItemNumbers & strDisplayNumber & " of " & intMaxPage.ToString

                ' The current number gets the tag without a colon, for example "T8".
                strDisplayNumber = strResumeIDTagNoLabel & strDisplayNumber
            ElseIf Not String.IsNullOrEmpty(objItem.Description) Then
                strItemDesc = objItem.Description
            End If

            'Save the info for later use
            mstrPageNumber = strItemNumbers
            mstrCurrentNumber = strDisplayNumber
            mstrCurrentMaxNumber = intMaxPage.ToString
            objPage = Nothing

            With objItem
                Dim strSection As String = .OptionalSectionName
                ' The section description is used only when the optional section name equals the
                ' section and the override bit is clear.
                If strSection.Equals(.Section, StringComparison.Ordinal) AndAlso (mobjNavigator.TestOverrides And 524288L) = 0L Then
                    'If the section name has not been optionalized, then use the section description for the page location if one exists.
                    Dim strdescription As String = .SectionDescription
                    If Not String.IsNullOrEmpty(strdescription) Then strSection = strdescription
                End If

                ' On a review page the location is "Review Page", preceded by the section when
                ' there is one. Otherwise the item description comes first, then the section with
                ' the outline, then the outline alone.
                If isReview Then
                    If Not strSection.Length = 0 Then
                        mstrCurrentLocation = strSection + ": " + "Review Page"
                    Else
                        mstrCurrentLocation = "Review Page"
                    End If
                Else
                    If Not strItemDesc.Length = 0 Then
                        mstrCurrentLocation = strItemDesc
                    ElseIf Not strSection.Length = 0 Then
                        If Not strOutlinePage.Length = 0 Then
                            mstrCurrentLocation = strSection + ": " + strOutlinePage
                        Else
                            mstrCurrentLocation = strSection
                        End If
                    Else
                        mstrCurrentLocation = strOutlinePage
                    End If
                End If
            End With

        End If

        Return mstrPageNumber

    End Function

#End Region

End Class
