Option Strict Off
Option Explicit On 

Imports System.Web
Imports System.Collections.Generic
Imports BRIDATOR.Utilities
Imports BRIDATOR.Data
Imports BRIDATOR.Exception
Imports VELTADOR.Storage.VELTADORUtility
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class Build

    ''' <summary>
    ''' Attach to the GetDragDropPrompts event of the BuildGenerate object
    ''' </summary>
    ''' <param name="replacePrompt">Prompt asking whether to replace</param>
    ''' <param name="replacedMessage">Message shown after replacing</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetDragDropPrompts(ByRef replacePrompt As String, ByRef replacedMessage As String) Handles BuildGenerate.GetDragDropPrompts

        replacePrompt = GetVELTADORPrompt("dd-replaceprompt", "Replace?")
        replacedMessage = GetVELTADORPrompt("dd-replacedmessage", "Replaced")

    End Sub

    ''' <summary>
    ''' Attached to the BuildGenerate.GetImageInformation event.  Looks up the height and width of an image
    ''' </summary>
    ''' <param name="urid">URID of the image</param>
    ''' <param name="width">Width of the image</param>
    ''' <param name="height">Height of the image</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetImageInformation(ByVal urid As String, ByRef width As Integer, ByRef height As Integer) Handles BuildGenerate.GetImageInformation

        Dim strKey As String = Nothing
        Dim strContainer As String = Nothing
        Dim intCategory As Short = 0
        Dim intSequence As Integer = 0
        Dim blnSecure As Boolean = True
        Dim intPosition As Integer = 0

        ' Everything up to and including "&urid=" (6 characters) is dropped, so
        ' "page?x=1&urid=C/k" becomes "C/k".
        intPosition = urid.IndexOf("&urid=", StringComparison.Ordinal)
        If intPosition >= 0 Then
            urid = urid.Substring(intPosition + 6)
        End If

        SplitURID(urid, strContainer, strKey, "")

        ' Storage takes height before width. The category, sequence and secure flag it returns are
        ' not used here.
        mobjStorage.GetMediaAttribute(urid, mstrLanguage, height, width, intCategory, intSequence, blnSecure)


    End Sub

    ''' <summary>
    ''' Attach to the GetImageUrl event of the BuildGenerate object
    ''' </summary>
    ''' <param name="urid">URID of the image file</param>
    ''' <param name="url">Replacement Url</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetImageUrl(ByVal urid As String, ByRef url As String) Handles BuildGenerate.GetImageUrl

        Dim strKey As String = Nothing
        Dim strContainer As String = Nothing
        Dim intCategory As Short = 0
        Dim intSequence As Integer = 0
        Dim blnSecure As Boolean = True
        Dim intHeight As Integer = 0
        Dim intWidth As Integer = 0

        Dim lngCachingSecurity As VELTADOR.Storage.IStorage.EnumCachingSecurity = mobjStorage.CachingSecurity

        'This is the default behavior is something coming in fails
        url = urid

        ' With protocol parsing off, the URID set above is returned unchanged as the URL.
        If Not IgnoreITSProtocolParsing Then

            'Check for the standard ITS protocol
            If urid.StartsWith("its://", StringComparison.Ordinal) Then
                urid = urid.Substring(6).Replace("\"c, "/"c)
            End If

            SplitURID(urid.Replace("\"c, "/"c), strContainer, strKey, "")

            mobjStorage.GetMediaAttribute(urid, mstrLanguage, intHeight, intWidth, intCategory, intSequence, blnSecure)

            Dim strURL As String = String.Empty

            ' When CachingSecurity is 0 and the media is not secure, the key is not encoded. It is
            ' wrapped in a "%securedlink key%" token instead, and mblnHasSecuredLinks records that
            ' the page holds such a token.
            If lngCachingSecurity <> VELTADOR.Storage.IStorage.EnumCachingSecurity.High OrElse blnSecure Then
                If Not strURL.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
                    strKey = HttpUtility.UrlEncode(strKey)
                Else
                    strKey = HttpUtility.HtmlAttributeEncode(strKey)
                End If
            Else
                strKey = String.Format("%securedlink {0}%", strKey)
                mblnHasSecuredLinks = True
            End If

            ' Public caching or secure media use the program ID plus "&AUC=1" as query data, so
            ' program 42 gives "42&AUC=1". Otherwise the request's query string data is used. The
            ' key is appended after the media URL.
            If lngCachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnSecure Then
                url = mobjStorage.GetMediaUrl(mstrLanguage, mobjStorage.ProgramID.ToString() & "&AUC=1", strContainer, FormID, mobjNavigator.ContainerVersion, "") & strKey
            Else
                url = mobjStorage.GetMediaUrl(mstrLanguage, GetQueryStringData(), strContainer, FormID, mobjNavigator.ContainerVersion, "") & strKey
            End If

        End If

    End Sub

    ''' <summary>
    ''' Attach to the GetListItems event of the BuildGenerate object
    ''' </summary>
    ''' <param name="params">Parameters of the list</param>
    ''' <param name="listItemsHtml">Replacement html of the list items</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetListItems(ByVal params As KeyValue, ByRef listItemsHtml As String) Handles BuildGenerate.GetListItems

        Dim strGroup As String = params.Item("Group")
        Dim strReport As String = params.Item("Report")

        If Not String.IsNullOrEmpty(strGroup) OrElse Not String.IsNullOrEmpty(strReport) Then

            ' The nested build below overwrites ReviewMode, RTC and RR on the result root, so
            ' their current values are kept here and restored at the end.
            Dim strReviewMode As String = GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "ReviewMode", "")
            Dim strRTC As String = GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RTC", "")
            Dim strRR As String = GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RR", "")
            Dim xmlGroup As XmlElement

            ' A Group name wins when both Group and Report are given. A Report alone selects the
            ' top group, the one without a Parent attribute, and sets RTC to 2 and RR to the
            ' report ID list.
            If Not String.IsNullOrEmpty(strGroup) Then
                xmlGroup = CType(mobjNavigator.TestXml.DocumentElement.SelectSingleNode("Props/Group[@Name='" & strGroup & "']"), XmlElement)
                SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RTC", "")
                SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RR", "")
            Else
                xmlGroup = CType(mobjNavigator.TestXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]"), XmlElement)
                SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RTC", Convert.ToString(2))
                SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RR", mobjNavigator.Scoring.GetReportIDList(strReport))
            End If

            If Not xmlGroup Is Nothing Then

                Dim lngReviewMode As Navigator.ReviewNavigationModes = Navigator.ReviewNavigationModes.reviewNormal

                ' Matching ignores case. Any other value leaves reviewNormal, and the mode is
                ' stored on the result root as its integer value.
                Select Case params.Item("ReviewMode").ToUpperInvariant()
                    Case "REVIEW-UNANSWERED"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewIncomplete
                    Case "REVIEW-INCORRECT"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewIncorrect
                    Case "REVIEW-CORRECT"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewCorrect
                    Case "REVIEW-ANSWERED"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewComplete
                    Case "REVIEW-MARKEDCORRECT"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewMarkedAndCorrect
                    Case "REVIEW-MARKED"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewMarked
                    Case "REVIEW-FORCOMMENT"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewForComment
                    Case "REVIEW-MARKEDCOMMENT"
                        lngReviewMode = Navigator.ReviewNavigationModes.reviewMarkedForComment
                End Select

                SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "ReviewMode", Convert.ToString(CInt(lngReviewMode)))

                ' The alternate current page set here is cleared once the list HTML has been
                ' built.
                mobjNavigator.SetupAlternateCurrentPage(xmlGroup)

                ' The nested build copies this build's settings but always has SetToReadOnly set.
                Dim objBuild As New Build
                objBuild.UserAgent = UserAgent
                objBuild.StorageObject = mobjStorage
                objBuild.NavigatorObject = mobjNavigator
                objBuild.Language = Language
                objBuild.IgnoreCache = IgnoreCache
                objBuild.IgnoreITSProtocolParsing = IgnoreITSProtocolParsing
                objBuild.TestOptions = TestOptions
                objBuild.CustomOptions = CustomOptions
                objBuild.UIStyle = UIStyle
                objBuild.ErrorUrl = ErrorUrl
                objBuild.ProgramID = ProgramID
                objBuild.ResultID = ResultID
                objBuild.FormID = FormID
                objBuild.Flags = Flags
                objBuild.ValidationGuid = ValidationGuid
                objBuild.MediaUrlOverride = MediaUrlOverride
                objBuild.Html5Strict = Html5Strict
                objBuild.MetaIE = MetaIE
                objBuild.SetToReadOnly = True
                objBuild.UsesAdminPassword = UsesAdminPassword
                objBuild.ExtendableQueryString = ExtendableQueryString

                ' Only the exact value "1" turns either option on.
                Dim blnCorrectness As Boolean = (params.Item("Correctness") = "1")
                Dim blnSolutions As Boolean = (params.Item("Solutions") = "1")

                listItemsHtml = objBuild.BuildListItems(blnSolutions, blnCorrectness)

                ' After a list is built, this build is marked read-only as well.
                mblnSetToReadOnly = True
                objBuild = Nothing

                mobjNavigator.ClearAlternateCurrentPage()

            End If

            ' The three attributes saved above are put back whether or not the group was found, so
            ' the nested build's ReviewMode, RTC and RR values never outlive this handler.
            SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "ReviewMode", strReviewMode)
            SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RTC", strRTC)
            SetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "RR", strRR)

        End If

    End Sub

    ''' <summary>
    ''' Attach to the FixQueryStrings event of the BuildGenerate object
    ''' </summary>
    ''' <param name="html"></param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_FixQueryStrings(ByRef html As String) Handles BuildGenerate.FixQueryStrings

        html = FixQueryStringData(html)

    End Sub

    ''' <summary>
    ''' Attach to the GetStringResource event of the BuildGenerate object
    ''' </summary>
    ''' <param name="urid">URID of the string resource</param>
    ''' <param name="stringValue">Replacement string value</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetStringResource(ByVal urid As String, ByRef stringValue As String) Handles BuildGenerate.GetStringResource

        Dim intPosition As Integer = 0
        'This is the default behavior if something comes in
        stringValue = urid

        ' With protocol parsing off, the URID itself is returned as the string value.
        If Not IgnoreITSProtocolParsing Then

            intPosition = urid.IndexOf("&urid=", StringComparison.Ordinal)
            If intPosition >= 0 Then
                urid = urid.Substring(intPosition + 6)
            End If

            If urid.StartsWith("its://", StringComparison.Ordinal) Then
                urid = urid.Substring(6)
            End If

            stringValue = mobjStorage.GetString(urid.Replace("\"c, "/"c), Language)
        End If

    End Sub

    ''' <summary>
    ''' Attach to the GetVariable event of the BuildGenerate object
    ''' </summary>
    ''' <param name="variable">Variable.Property to be evaluated</param>
    ''' <param name="value">Replacement value</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetVariable(ByVal variable As String, ByRef value As String) Handles BuildGenerate.GetVariable

        ' Variables are evaluated against the generator's current result item element.
        value = mobjNavigator.ProcessVariable(variable, BuildGenerate.ResultItemElement)

    End Sub

    ''' <summary>
    ''' Attach to the GetLanguage event of the BuildGenerate object
    ''' </summary>
    ''' <param name="languageValue">Replacement language</param>
    ''' <remarks></remarks>
    Private Sub BuildGenerate_GetLanguage(ByRef languageValue As String) Handles BuildGenerate.GetLanguage

        languageValue = Language

    End Sub

    Private Class AnnotationData
        Public Urid As String
        Public ElementIds() As String
        Public Flags As Long
    End Class


    ''' <summary>
    ''' Implements IComparer so that an array.sort can be performed
    ''' </summary>
    ''' <remarks>Used to reorder options randomly</remarks>
    Friend Class ElementRandomizer
        Implements IComparer

        '// If the source code is visible in a web page, then the salt is also visible.  Enough with the comments already.
        Private Salt As Integer = Salter.Next(Int32.MinValue, Int32.MaxValue)
        ''' <summary>
        ''' This shared generator seeds each instance's Salt. Next(Int32.MinValue, Int32.MaxValue)
        ''' never returns Int32.MaxValue.
        ''' </summary>
        Private Shared Salter As New System.Random()

        ''' <summary>
        ''' All randomizers share one SHA1 instance, so every ComputeHash call on it has to hold the
        ''' control lock.
        ''' </summary>
        Private Shared sha As New SHA1CryptoServiceProvider
        Private Shared control As New Object

        Private Function HashNSalt(ByVal x As Integer) As Integer
            Dim HashIt() As Byte

            ' Only one execution thread can use the hash provider at a time.
            Threading.Monitor.Enter(control)
            HashIt = sha.ComputeHash(BitConverter.GetBytes(x))
            Threading.Monitor.Exit(control)

            '// Convert the hashed value back to an Integer for ease in comparisons
            Dim Hash As Integer = 0
            ' SHA1 gives 20 bytes, so the loop XORs five Int32 words, read from offsets 0, 4, 8,
            ' 12 and 16, into one value.
            For i As Integer = 0 To HashIt.Length - 1 Step 4

                '// So far the best way I've been able to come up with to use all of the available bits in Hashed value.  This operation is probably
                '//    slow, but sorting is probably going to be slow anyway, and it's better if it actually does randomize.
                Hash = Hash Xor BitConverter.ToInt32(HashIt, i)

            Next

            '// Salt the hash and return the result
            Return Hash Xor Salt
        End Function

        ''' <summary>
        ''' Order follows GetHashCode, so two elements with equal hash codes compare as equal. The
        ''' salt is fixed per instance: one randomizer gives the same order for the same elements on
        ''' every call, and a new instance gives a new order.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            '// We will likely be asked to compare the same objects many times.  Caching the results might work, but that means we'd have
            '//    to maintain a cache.
            Return HashNSalt(x.GetHashCode()).CompareTo(HashNSalt(y.GetHashCode()))

        End Function
    End Class


    ''' <summary>
    ''' Implements IComparer for sorting of text-to-speech elements
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class TextToSpeechSort
        Implements IComparer

        ''' <summary>
        ''' Both arguments must be TextToSpeechOrdering values, or the CType casts fail. Each later
        ''' key only breaks ties left by the earlier one.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xobj As TextToSpeechOrdering = CType(x, TextToSpeechOrdering)
            Dim yobj As TextToSpeechOrdering = CType(y, TextToSpeechOrdering)

            'Check item index - the text-to-speech items that are not part of the core are compared within the appropriate core item
            Dim testValue = xobj.ItemIndex.CompareTo(yobj.ItemIndex)
            If testValue = 0 Then

                'Check Option Sequence - if the item is an option and has a sequence assigned, then this should be used
                testValue = xobj.OptionSequence.CompareTo(yobj.OptionSequence)
                If testValue = 0 Then

                    'Now if the sequence is identical, then compare the actual values
                    testValue = xobj.IndexValue.CompareTo(yobj.IndexValue)

                End If

            End If

            Return testValue

        End Function

    End Class


    ''' <summary>
    ''' Implements IComparer so that we can sort the splitted properties
    ''' based on their TabIndex attributes
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class TabIndexSort
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xprop As XmlElement = CType(x, XmlElement)
            Dim yprop As XmlElement = CType(y, XmlElement)

            ' An element without TabIndex counts as -1 and sorts before any element with 0 or
            ' higher. A non-numeric value makes Convert.ToInt32 throw.
            Dim xTabIndex As Integer = Convert.ToInt32(GetAttributeValue(xprop, "TabIndex", "-1"))
            Dim yTabIndex As Integer = Convert.ToInt32(GetAttributeValue(yprop, "TabIndex", "-1"))

            Return xTabIndex.CompareTo(yTabIndex)

        End Function

    End Class

    ''' <summary>
    ''' Definitions of the types of objects a RML object tag can be
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum EnumObjectType As Integer
        ''' <summary>
        ''' Values count up from 0 (EnumNone) to 15 (EnumPretestGroup). Inserting or reordering
        ''' members shifts every later value except EnumGroupQuestions, which is fixed at 30.
        ''' </summary>
        EnumNone
        EnumTestGroup
        EnumSection
        EnumBreakGroup
        EnumQuestionItem
        EnumSurveyGroup
        EnumTutorialGroup
        EnumDisplayItem
        EnumScoreReport
        EnumIntroGroup
        EnumScreeningGroup
        EnumForm
        EnumResultsGroup
        EnumScenarioGroup
        EnumBattery
        EnumPretestGroup
        EnumGroupQuestions = 30
    End Enum

    Private Enum EnumPageCaller As Integer
        ''' <summary>
        ''' Numbering starts at 1, so 0 is not a named caller.
        ''' </summary>
        EnumBuildReview = 1
        EnumBuildItem = 2
        EnumBuildDisplay = 3
    End Enum

    Private Structure TextToSpeechOrdering

        Public ItemIndex As Integer
        Public IsOption As Boolean
        Public OptionSequence As Integer
        Public IndexValue As Integer

    End Structure

End Class
