Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web.Caching
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports BRIDATOR.Data
Imports Newtonsoft.Json

''' <summary>
''' Partial declaration of the Storage class, that pulls together the code for serializing and deserializing information.
''' </summary>
Partial Public Class Storage
    Inherits IStorage

#Region "IStorage"

    ''' <summary>
    ''' Grabs the binary data from a resource file.
    ''' </summary>
    ''' <param name="urid">The unique resource identifier to load.</param>
    ''' <param name="language">The language to load.</param>
    ''' <param name="unsecuredCaching">(Out) Reflects whether the resulting byte array could be cached (no question or answer content).</param>
    ''' <returns>The binary data from the media file.</returns>
    Public Overrides Function GetResourceData(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As Byte()
        ' The cache is checked first, with storage as the fallback. The key is
        ' ProgramID|urid|RESOURCE|language with "\" turned into "/" and then upper-cased. For
        ' example, ProgramID 7, urid "items\a.xml" and language "en" give
        ' "7|ITEMS/A.XML|RESOURCE|EN".
        Dim resourceData As Byte()
        Dim xmlDoc As XmlDocument
        Dim objCache As Cache
        Dim reType As TypeInfo.EnumResourceTypes = Nothing

        resourceData = Nothing
        objCache = VELTADORUtility.GetCache(Me.IgnoreCache)
        Dim strRefId As String = Nothing
        Dim strResourceString As String = Nothing
        ' -1 means no info entry was found. Only a version above zero counts as a cache hit.
        Dim intVersion As Short = -1
        If Not objCache Is Nothing Then
            'The reference ID is the program ID, plus upper version of the urlname with a / vs \, and a resource type.
            strRefId = ProgramID.ToString() & "|" & urid.Replace("\"c, "/"c) & "|RESOURCE|" & language
            strRefId = strRefId.ToUpperInvariant()
            'See if we already have the file data or some information on how to load it intelligently.
            GetResourceInfoFromCache(strRefId, reType, intVersion)
            ' A hit on the info entry alone is not enough. If the data entry is gone, resourceData
            ' stays Nothing and storage is read below.
            If intVersion > 0 Then
                'We have data in the cache, may just need to reference it.
                Select Case reType
                    Case TypeInfo.EnumResourceTypes.rtElement
                        xmlDoc = DirectCast(objCache(strRefId), XmlDocument)
                        If Not xmlDoc Is Nothing Then
                            ' XML is cached as the whole document, but returned as the UTF-16
                            ' bytes of the root element's inner text, the same form the
                            ' storage path returns.
                            resourceData = System.Text.Encoding.Unicode.GetBytes(xmlDoc.DocumentElement.InnerText)
                        End If
                        Me.ResourceType = reType
                        Me.Version = intVersion
                        Exit Select
                    Case TypeInfo.EnumResourceTypes.rtGraphic, TypeInfo.EnumResourceTypes.rtMedia
                        resourceData = DirectCast(objCache(strRefId), Byte())
                        Me.ResourceType = reType
                        Me.Version = intVersion
                        Exit Select
                    Case TypeInfo.EnumResourceTypes.rtStringResource
                        strResourceString = CStr(objCache(strRefId))
                        ' An empty cached string counts as a miss, so empty strings are read
                        ' from storage on every call.
                        If Not String.IsNullOrEmpty(strResourceString) Then
                            resourceData = System.Text.Encoding.Unicode.GetBytes(strResourceString)
                            Me.ResourceType = reType
                            Me.Version = intVersion
                        End If
                        Exit Select
                    Case Else
                        Exit Select

                End Select
            End If
        End If

        ' This runs on a cache miss, when there is no cache, or when the cached type matched
        ' none of the cases above.
        If resourceData Is Nothing Then
            'If it is not a stream, but we can't find the reference in the cache, load it from storage.
            Me.mblnForceLanguageOrBlank = False
            Me.OpenResource(urid, language)
            Select Case Me.ResourceType
                Case TypeInfo.EnumResourceTypes.rtElement
                    xmlDoc = Me.ReadElement(False)
                    If Not xmlDoc Is Nothing Then
                        resourceData = System.Text.Encoding.Unicode.GetBytes(xmlDoc.DocumentElement.InnerText)
                    End If
                    ' XML is cached only when bytes were produced. A missing document is not
                    ' cached, so the next call tries storage again.
                    If Not objCache Is Nothing AndAlso Not resourceData Is Nothing Then
                        ' Both entries depend on the resource file and the assembly file, so
                        ' changing either one evicts them. The sliding expiration drops
                        ' entries that are not read within that time.
                        objCache.Insert(strRefId, xmlDoc, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                        ' The info entry also depends on the data key (the second array), so
                        ' evicting the data entry removes its info entry as well. The entry
                        ' holds "<type as integer>,<version>", for example "3,2".
                        objCache.Insert(strRefId & "|Info", Convert.ToInt32(Me.ResourceType).ToString & "," & Me.Version, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {strRefId}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                    End If
                    unsecuredCaching = False 'Right now only add-in properties.
                Case TypeInfo.EnumResourceTypes.rtGraphic, TypeInfo.EnumResourceTypes.rtMedia
                    Dim colors As Short = 0
                    Dim height As Integer = 0
                    Dim width As Integer = 0
                    Dim mediaType As Integer = 0
                    resourceData = Me.ReadMedia(colors, height, width, mediaType, unsecuredCaching)
                    ' Media is cached only when reType is rtMedia, ReadMedia reported False,
                    ' the security setting is cstAlwaysCacheUnsecured, the data is at most
                    ' MaxMediaSize bytes, and a cache exists. Otherwise every call reads
                    ' storage again.
                    If reType = TypeInfo.EnumResourceTypes.rtMedia AndAlso
                        unsecuredCaching = False AndAlso CachingSecurity = EnumCachingSecurity.High _
                            AndAlso resourceData.Length <= MaxMediaSize AndAlso Not objCache Is Nothing Then
                        objCache.Insert(strRefId, resourceData, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                        objCache.Insert(strRefId & "|Info", Convert.ToInt32(Me.ResourceType).ToString & "," & Me.Version, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {strRefId}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                    End If
                ' A negative rtString is also treated as a string resource. GetMediaAttribute
                ' accepts the same pair.
                Case TypeInfo.EnumResourceTypes.rtStringResource, -TypeInfo.EnumResourceTypes.rtStringResource
                    strResourceString = Me.ReadString(unsecuredCaching)
                    ' Encoding.Unicode gives two bytes per character, so "ab" becomes 4 bytes.
                    resourceData = System.Text.Encoding.Unicode.GetBytes(strResourceString)
                    ' A string is cached only when ReadString set unsecuredCaching to False.
                    If unsecuredCaching = False AndAlso Not objCache Is Nothing Then
                        objCache.Insert(strRefId, strResourceString, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                        objCache.Insert(strRefId & "|Info", Convert.ToInt32(Me.ResourceType).ToString & "," & Me.Version, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {strRefId}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                    End If
            End Select
            ' The resource is closed whatever type was read. A type matched by no case returns
            ' Nothing.
            Me.CloseResource()
        End If
        Return resourceData
    End Function

    ''' <summary>
    ''' Gets the media attributes from the attribute file.
    ''' </summary>
    ''' <param name="urid">The unique resource identifier to load.</param>
    ''' <param name="language">The language to load.</param>
    ''' <param name="colors"></param>
    ''' <param name="mediaType"></param>
    ''' <param name="height"></param>
    ''' <param name="unsecuredCache">(Out) Specifies whether the media attributes can be cached based on the contents of the the media file
    ''' referenced by the attributes file.</param>
    ''' <param name="width"></param>
    Public Overrides Sub GetMediaAttribute(ByVal urid As String, ByVal language As String, ByRef height As Integer, ByRef width As Integer, ByRef colors As Short, ByRef mediaType As Integer, ByRef unsecuredCache As Boolean)
        ' Attributes are cached per program, urid and language under an "|ATTRIBUTES|" key,
        ' kept apart from the "|RESOURCE|" data key. An example key is
        ' "7|ITEMS/A.PNG|ATTRIBUTES|EN".
        Dim objCache As Cache = VELTADORUtility.GetCache(Me.IgnoreCache)
        Dim strCacheKey As String = Nothing
        Dim objAttributes As MediaAttributes
        Dim blnIsString As Boolean = False
        If Not objCache Is Nothing Then
            strCacheKey = String.Format("{0}|{1}|ATTRIBUTES|{2}", Me.ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant
            'Retrieve the media attributes from the cache, or create a new record of attributes to be populated
            'from the attribute file.
            objAttributes = DirectCast(objCache(strCacheKey), MediaAttributes)
        End If
        ' IsCached is set True only when a record is stored, so a record not taken from the
        ' cache leads to a read of the attribute file.
        If Not objAttributes.IsCached Then
            Me.mblnForceLanguageOrBlank = False
            Me.OpenResource(urid, language)
            Select Case Me.ResourceType
                ' Only graphic and media resources carry real values. Every other type reports
                ' zero for mediaType, height, width and colors.
                Case TypeInfo.EnumResourceTypes.rtGraphic, TypeInfo.EnumResourceTypes.rtMedia
                    Me.ReadMediaAttribute(mediaType, height, width, colors, unsecuredCache)
                Case TypeInfo.EnumResourceTypes.rtStringResource, -TypeInfo.EnumResourceTypes.rtStringResource
                    mediaType = 0
                    height = 0
                    width = 0
                    colors = 0
                    blnIsString = True
                    Me.ReadStringAttribute(unsecuredCache)
                Case TypeInfo.EnumResourceTypes.rtElement
                    mediaType = 0
                    height = 0
                    width = 0
                    colors = 0
                    ' XML resources report False and unknown types report True, and neither
                    ' reads an attribute file.
                    unsecuredCache = False
                    blnIsString = True
                Case Else
                    mediaType = 0
                    height = 0
                    width = 0
                    colors = 0
                    unsecuredCache = True
                    blnIsString = True
            End Select
            Me.CloseResource()
            ' Non-media types are stored with IsString True alongside the zero dimensions.
            If Not objCache Is Nothing Then
                objAttributes.Height = height
                objAttributes.Width = width
                objAttributes.Colors = colors
                objAttributes.Cache = unsecuredCache
                objAttributes.MediaType = mediaType
                objAttributes.IsCached = True
                objAttributes.IsString = blnIsString
                objCache.Insert(strCacheKey, objAttributes, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
            End If
        Else
            ' The cached Cache flag is returned as unsecuredCache. IsString is stored but not
            ' returned here.
            height = objAttributes.Height
            width = objAttributes.Width
            colors = objAttributes.Colors
            unsecuredCache = objAttributes.Cache
            mediaType = objAttributes.MediaType
        End If
    End Sub

    ''' <summary>
    ''' Gets the string attributes from the attribute file.
    ''' </summary>
    ''' <param name="urid">The unique resource identifier to load.</param>
    ''' <param name="language">The language to load.</param>
    ''' <param name="unsecuredCache">(Out) Reflects whether the string can be cached.</param>
    Public Overrides Sub GetStringAttribute(ByVal urid As String, ByVal language As String, ByRef unsecuredCache As Boolean)
        ' This uses the same "|ATTRIBUTES|" key as GetMediaAttribute, so whichever method runs
        ' first fills the record that both return.
        Dim objCache As Cache = VELTADORUtility.GetCache(Me.IgnoreCache)
        Dim strCacheKey As String = Nothing
        Dim objAttributes As MediaAttributes
        Dim blnIsString As Boolean = True
        If Not objCache Is Nothing Then
            strCacheKey = String.Format("{0}|{1}|ATTRIBUTES|{2}", Me.ProgramID, urid.Replace("\"c, "/"c), language).ToUpperInvariant
            'Retrieve the string attributes from the cache, or create a new record of attributes to be populated
            'from the attribute file.
            objAttributes = DirectCast(objCache(strCacheKey), MediaAttributes)
        End If
        If Not objAttributes.IsCached Then
            Me.mblnForceLanguageOrBlank = False
            Me.OpenResource(urid, language)
            ' The string attribute is read whatever the actual resource type is, and the
            ' dimensions are stored as zero.
            Me.ReadStringAttribute(unsecuredCache)
            blnIsString = True
            Me.CloseResource()
            If Not objCache Is Nothing Then
                objAttributes.Height = 0
                objAttributes.Width = 0
                objAttributes.Colors = 0
                objAttributes.Cache = unsecuredCache
                objAttributes.MediaType = 0
                objAttributes.IsCached = True
                objAttributes.IsString = blnIsString
                objCache.Insert(strCacheKey, objAttributes, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
            End If
        Else
            unsecuredCache = objAttributes.Cache
        End If
    End Sub

    ''' <summary>
    ''' Reads the result and dynamic test information from a text file.
    ''' </summary>
    ''' <param name="resultId">An incrementing number for each test session, allowing multiple sessions of a package to be maintained.</param>
    ''' <param name="active">True if the row is active, flase if the session was inactivated and ignored.</param>
    ''' <param name="startNumber">Counter for the number of times the test had been started.</param>
    ''' <param name="cbtStartNumber">Counter for the number of times CBT portion had been started.</param>
    ''' <param name="ppStartNumber">Counter for the number of times PosPrac portion had been started.</param>
    ''' <param name="retrieveAnnotations">Reflects whether or not to get the annotations data.</param>
    ''' <param name="annotations">Reflects the annotations for the session.</param>
    ''' <param name="sessionComplete">True if the session is complete.</param>
    ''' <param name="validationGuid"></param>
    ''' <param name="checkBackgroundSave">Reflects whether to check for a xml file being saved in the background although it was not asubmitted.
    ''' This is added in version 11.0 to handle a crashed tool in which the xml was written to text, but the form was not submitted, so ther wasn't a
    ''' confirmation of the commit.</param>
    ''' <param name="saveCounter">Reflects the background save counter.</param>
    ''' <param name="backgroundSaveXml">Retruns the saved XML file if the background save counter is higher than the standard save counter.</param>
    ''' <param name="configurableTools">A bit mask of test tools that can be disabled.</param>
    ''' <param name="enabledTools">A bit mask of test tools that have been enabled.</param>
    ''' <param name="testModify">The last modify time for the test type. This will be compared with the session with lastModify
    ''' to see if the test has been updated.</param>
    ''' <param name="answers">(In/Out) Returns the current answer selections by test item.</param>
    ''' <param name="startGuid">A guid used to track the starts for a particular delivered session in the system.</param>
    ''' <param name="lastValidationGuid">Retrieves the guid associated with the validation extrapolated from the user's
    ''' score report (that came from the BAS).</param>
    ''' <param name="sessionPaused">Reflects whether the session has been paused, but not submitted to the BAS.</param>
    ''' <param name="navigateTo">This is the location to redirect the storage provider to.</param>
    ''' <param name="dynamicReportData">Reflects the data associated with the platform based dynamic report.</param>
    ''' <param name="timeFactor">Reflects the time compression factor for timed tests -- zero reflects a paused pest, and the default
    ''' value (negative one) will be applied if none was set by the user. Applies only to the current session starting with version 12.1.</param>
    ''' <param name="modificationsXml">Lists all of the res://modifications that have been submitted on the specified result ID.</param>
    ''' <param name="expire">Reflects that the test has been marked as needed to be expired.</param>
    ''' <remarks>
    ''' This method reads the XML data for a Result ID.
    ''' The result data in binary format (generally compressed) is retrieved, uncompressed, and used to populate the XmlDocument element.
    ''' </remarks>
    Public Overrides Function GetResult(ByVal resultId As Long, ByRef active As Boolean, ByRef startNumber As Short, ByRef cbtStartNumber As Short,
                                        ByRef ppStartNumber As Short, ByRef retrieveAnnotations As Boolean, ByRef annotations As String,
                                        ByRef sessionComplete As Boolean, ByRef validationGuid As String, ByVal checkBackgroundSave As Boolean,
                                        ByRef saveCounter As Integer, ByRef backgroundSaveXml As String, ByRef configurableTools As Long,
                                        ByRef enabledTools As Long, ByRef testModify As DateTime, ByRef startGuid As String, ByRef lastValidationGuid As String,
                                        ByRef sessionPaused As Boolean, ByRef answers As String, ByRef navigateTo As String,
                                        ByRef dynamicTestXml As XmlDocument, ByRef dynamicReportData As Byte(), ByRef timeFactor As Double,
                                        ByRef modificationsXml As XmlDocument, ByRef expire As Boolean, ByRef scoringComplete As Boolean) As XmlDocument
        ' Only file and database storage are handled. Any other ResultsType returns this empty
        ' document, with every ByRef output left as passed in.
        Dim xmlDoc As New XmlDocument()
        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                ' Every file for a result is named ResultsLocation & ResultsPrefix & resultId
                ' plus an extension: .result, .dyntest, .dynreport, .background, .annotations
                ' or .annotationstart. For example, location "C:\r\", prefix "T" and id 42
                ' give "C:\r\T42.result".
                xmlDoc = VELTADORUtility.GetSecureResultXmlFile(Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")
                ' The file branch reads only the GUIDs and the save counter from the "Local"
                ' element. Active, the start counts, tools, answers, timeFactor and the other
                ' outputs are not set on this path.
                Dim xmlLocal As XmlElement = DirectCast(xmlDoc.DocumentElement.SelectSingleNode("Local"), XmlElement)
                validationGuid = VELTADORUtility.GetAttributeValue(xmlLocal, "ValidationGuid", "")
                startGuid = VELTADORUtility.GetAttributeValue(xmlLocal, "StartGuid", "")
                lastValidationGuid = VELTADORUtility.GetAttributeValue(xmlLocal, "LastValidationGuid", "")
                ' A missing SaveCounter attribute counts as 1, the same default the database
                ' branch uses for a null column.
                saveCounter = Convert.ToInt32(VELTADORUtility.GetAttributeValue(xmlLocal, "SaveCounter", "1"))
                Dim strDynamicFile As String = Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".dyntest"
                If File.Exists(strDynamicFile) Then
                    dynamicTestXml = VELTADORUtility.GetSecureResultXmlFile(strDynamicFile)
                End If
                Dim strDynamicReportDataFile As String = Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".dynreport"
                If File.Exists(strDynamicReportDataFile) Then
                    dynamicReportData = VELTADORUtility.GetSecureBinaryFile(strDynamicReportDataFile)
                End If

                'The other thing that happens here is that if we find an underlying XML file being saved while we are going through the code
                'then we massage this call so that it doesn't actually submit the form...
                If checkBackgroundSave = True Then
                    ' A background save is reported only if its ValidationGuid matches this
                    ' result and its SaveCounter is strictly higher. For example, result
                    ' counter 3 and background counter 4 return the background XML and counter
                    ' 4, while equal counters keep the result.
                    Dim xmlSaveDoc As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".background")
                    If Not xmlSaveDoc Is Nothing Then
                        ' This defaults to 0, so a background file without a counter never
                        ' beats a result counter that defaults to 1.
                        Dim currentSaveCounter As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(xmlSaveDoc.DocumentElement, "SaveCounter", "0"))
                        If VELTADORUtility.GetAttributeValue(xmlSaveDoc.DocumentElement, "ValidationGuid", "") = validationGuid _
                                AndAlso currentSaveCounter > saveCounter Then
                            saveCounter = currentSaveCounter
                            backgroundSaveXml = xmlSaveDoc.DocumentElement.OuterXml
                        End If
                    End If
                End If

                ' This is cleared first, so callers get "" when annotations are not requested
                ' or none are found.
                annotations = ""
                If retrieveAnnotations = True Then
                    Dim strAnnotationFileName As String = Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".annotations"
                    Dim strAnnotationStartFileName As String = Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".annotationstart"
                    Dim dtmLastModify As DateTime
                    ' The start file wins when it is as new as, or newer than, the annotations
                    ' file. When the annotations file is missing, File.GetLastWriteTime
                    ' returns its fixed early default date, so the start file wins then too.
                    If File.Exists(strAnnotationStartFileName) Then
                        dtmLastModify = File.GetLastWriteTime(strAnnotationStartFileName)
                        If dtmLastModify.CompareTo(File.GetLastWriteTime(strAnnotationFileName)) >= 0 Then
                            annotations = VELTADORUtility.GetSecureTextFile(strAnnotationStartFileName)
                            ' Exit Select leaves the whole storage-type Select, not just this
                            ' If. The XML annotation file is then skipped and the method goes
                            ' straight to the return.
                            Exit Select
                        End If
                    End If
                    Dim xmlAnnotations As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(strAnnotationFileName)
                    If Not xmlAnnotations Is Nothing Then
                        Dim annotationNodes As XmlNodeList = xmlAnnotations.DocumentElement.SelectNodes("*")
                        Dim annotationBuilder As New StringBuilder
                        ' Each child element's text becomes one entry, and empty texts are
                        ' skipped so the list has no blank items. For example, "a", "" and "b"
                        ' give "a,b".
                        For Each xmlAnnotation As XmlElement In annotationNodes
                            Dim strAnnotation As String = xmlAnnotation.InnerText
                            If Not String.IsNullOrEmpty(strAnnotation) Then
                                If annotationBuilder.Length > 0 Then
                                    annotationBuilder.Append(",")
                                End If
                                annotationBuilder.Append(strAnnotation)
                            End If
                        Next
                        annotations = annotationBuilder.ToString
                    End If
                End If

            Case IStorage.EnumStorageLocation.slDatabase
                Dim strProc As String

                ' The procedure returns up to three result sets in this order: the result row,
                ' the annotation rows, then the modification rows. The second set is stepped
                ' over with NextResult even when annotations are not requested, so the
                ' modifications are always read from the third set.
                strProc = "VELTADOR_Result_Get_02"
                Using objConnection As New SqlClient.SqlConnection(Me.ResultsLocation)
                    Using objCommand As New SqlClient.SqlCommand()
                        SqlHelper.PrepareCommand(objCommand, objConnection, Nothing, CommandType.StoredProcedure, "dbo." & strProc,
                            New SqlParameter() {
                                SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId),
                                SqlHelper.MakeParam("@Annotations", SqlDbType.Bit, 1, retrieveAnnotations),
                                SqlHelper.MakeParam("@BackgroundSave", SqlDbType.Bit, 1, checkBackgroundSave)
                            })
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            If objReader Is Nothing Then
                                Throw New Exception(String.Format("resultId: {0} Storage.GetResult - No data returned from {1}.", resultId, strProc))
                            Else
                                ' Only the first row is read. When no row comes back, an
                                ' exception is thrown, so the database branch never returns an
                                ' empty document.
                                If objReader.HasRows AndAlso objReader.Read Then
                                    Dim intXmlLocation As Integer = objReader.GetOrdinal("ResultXML")
                                    Dim intActiveLocation As Integer = objReader.GetOrdinal("Active")
                                    Dim intNumStartsLocation As Integer = objReader.GetOrdinal("NumStarts")
                                    Dim intNumCBTStartsLocation As Integer = objReader.GetOrdinal("NumCBTStarts")
                                    Dim intNumPPStartsLocation As Integer = objReader.GetOrdinal("NumPPStarts")
                                    Dim intSessionCompleteLocation As Integer = objReader.GetOrdinal("SessionComplete")
                                    Dim intValidationGuidLocation As Integer = objReader.GetOrdinal("ValidationGuid")
                                    Dim intConfigurableToolsLocation As Integer = objReader.GetOrdinal("ConfigurableTools")
                                    Dim intEnabledToolsLocation As Integer = objReader.GetOrdinal("EnabledTools")
                                    Dim intSaveCounterLocation As Integer = objReader.GetOrdinal("SaveCounter")
                                    Dim intBackgroundSaveXmlLocation As Integer = objReader.GetOrdinal("BackgroundSaveXml")
                                    Dim intTestModifyLocation As Integer = objReader.GetOrdinal("TestModify")
                                    Dim intStartGuidLocation As Integer = objReader.GetOrdinal("StartGuid")
                                    Dim intLastValidationGuidLocation As Integer = objReader.GetOrdinal("LastValidationGuid")
                                    Dim intSessionPausedLocation As Integer = objReader.GetOrdinal("SessionPaused")
                                    Dim intNavigateToLocation As Integer = objReader.GetOrdinal("NavigateTo")
                                    Dim intAnswersLocation As Integer = objReader.GetOrdinal("Answers")
                                    Dim intDynamicTestXMLLocation As Integer = objReader.GetOrdinal("DynamicTestXML")
                                    Dim intDynamicReportDataLocation As Integer = objReader.GetOrdinal("DynamicReportData")
                                    Dim intTimeFactorLocation As Integer = objReader.GetOrdinal("TimeFactor")
                                    Dim intExpireLocation As Integer = objReader.GetOrdinal("Expire")
                                    Dim intScoringCompleteLocation As Integer = objReader.GetOrdinal("ScoringComplete")

                                    ' GetBytes with a Nothing buffer returns the total field
                                    ' length, which is used to size the buffer before the real
                                    ' read.
                                    Dim intLength As Integer = CType(objReader.GetBytes(intXmlLocation, 0, Nothing, 0, 0), Integer)
                                    Dim xmlByteLocation(intLength) As Byte
                                    ' A short read throws instead of decompressing partial
                                    ' data.
                                    If objReader.GetBytes(intXmlLocation, 0, xmlByteLocation, 0, intLength) <> intLength Then
                                        Throw New Exception("resultId: " & resultId.ToString & " Storage.GetResult - Invalid result data.")
                                    End If
                                    xmlDoc.LoadXml(VELTADORUtility.UncompressString(xmlByteLocation, MaintainCompressionMethod, CompressionMethod))
                                    xmlByteLocation = Nothing

                                    ' Active, the start counters and TestModify are left
                                    ' unchanged when null, unlike the fields below, which get
                                    ' explicit defaults.
                                    If Not objReader.IsDBNull(intActiveLocation) Then
                                        active = objReader.GetBoolean(intActiveLocation)
                                    End If
                                    If Not objReader.IsDBNull(intNumStartsLocation) Then
                                        startNumber = objReader.GetInt16(intNumStartsLocation)
                                    End If
                                    If Not objReader.IsDBNull(intNumCBTStartsLocation) Then
                                        cbtStartNumber = objReader.GetInt16(intNumCBTStartsLocation)
                                    End If
                                    If Not objReader.IsDBNull(intNumPPStartsLocation) Then
                                        ppStartNumber = objReader.GetInt16(intNumPPStartsLocation)
                                    End If
                                    If Not objReader.IsDBNull(intTestModifyLocation) Then
                                        testModify = objReader.GetDateTime(intTestModifyLocation)
                                    End If
                                    If Not objReader.IsDBNull(intExpireLocation) Then
                                        expire = objReader.GetBoolean(intExpireLocation)
                                    Else
                                        expire = False
                                    End If
                                    If Not objReader.IsDBNull(intScoringCompleteLocation) Then
                                        scoringComplete = objReader.GetBoolean(intScoringCompleteLocation)
                                    Else
                                        scoringComplete = False
                                    End If
                                    If Not objReader.IsDBNull(intConfigurableToolsLocation) Then
                                        configurableTools = objReader.GetInt64(intConfigurableToolsLocation)
                                    Else
                                        configurableTools = 0
                                    End If
                                    If Not objReader.IsDBNull(intEnabledToolsLocation) Then
                                        enabledTools = objReader.GetInt64(intEnabledToolsLocation)
                                    Else
                                        enabledTools = 0
                                    End If
                                    If Not objReader.IsDBNull(intSaveCounterLocation) Then
                                        saveCounter = objReader.GetInt32(intSaveCounterLocation)
                                    Else
                                        saveCounter = 1
                                    End If
                                    If Not objReader.IsDBNull(intBackgroundSaveXmlLocation) Then
                                        backgroundSaveXml = objReader.GetString(intBackgroundSaveXmlLocation)
                                    Else
                                        backgroundSaveXml = Nothing
                                    End If
                                    If Not objReader.IsDBNull(intSessionCompleteLocation) Then
                                        sessionComplete = objReader.GetBoolean(intSessionCompleteLocation)
                                    Else
                                        sessionComplete = False
                                    End If
                                    If Not objReader.IsDBNull(intSessionPausedLocation) Then
                                        sessionPaused = objReader.GetBoolean(intSessionPausedLocation)
                                    Else
                                        sessionPaused = False
                                    End If
                                    If Not objReader.IsDBNull(intValidationGuidLocation) Then
                                        ' GUIDs are returned upper-case, and a null gives "".
                                        validationGuid = objReader.GetGuid(intValidationGuidLocation).ToString.ToUpperInvariant
                                    Else
                                        validationGuid = ""
                                    End If
                                    If Not objReader.IsDBNull(intStartGuidLocation) Then
                                        startGuid = objReader.GetGuid(intStartGuidLocation).ToString.ToUpperInvariant
                                    Else
                                        startGuid = ""
                                    End If
                                    If Not objReader.IsDBNull(intLastValidationGuidLocation) Then
                                        lastValidationGuid = objReader.GetGuid(intLastValidationGuidLocation).ToString.ToUpperInvariant
                                    Else
                                        lastValidationGuid = ""
                                    End If
                                    If Not objReader.IsDBNull(intAnswersLocation) Then
                                        answers = objReader.GetString(intAnswersLocation)
                                    Else
                                        answers = ""
                                    End If
                                    If Not objReader.IsDBNull(intNavigateToLocation) Then
                                        navigateTo = objReader.GetString(intNavigateToLocation)
                                    Else
                                        navigateTo = ""
                                    End If
                                    If Not objReader.IsDBNull(intDynamicTestXmlLocation) Then
                                        intLength = CType(objReader.GetBytes(intDynamicTestXmlLocation, 0, Nothing, 0, 0), Integer)
                                        xmlByteLocation = New Byte(intLength) {}
                                        If objReader.GetBytes(intDynamicTestXmlLocation, 0, xmlByteLocation, 0, intLength) <> intLength Then
                                            Throw New Exception("resultId: " & resultId.ToString & " Storage.GetResult - Invalid dynamic test data.")
                                        End If
                                        dynamicTestXml = New XmlDocument
                                        dynamicTestXml.LoadXml(VELTADORUtility.UncompressString(xmlByteLocation, MaintainCompressionMethod, CompressionMethod))
                                        xmlByteLocation = Nothing
                                    Else
                                        dynamicTestXml = Nothing
                                    End If

                                    If Not objReader.IsDBNull(intDynamicReportDataLocation) Then
                                        intLength = CType(objReader.GetBytes(intDynamicReportDataLocation, 0, Nothing, 0, 0), Integer)
                                        dynamicReportData = New Byte(intLength - 1) {}
                                        If objReader.GetBytes(intDynamicReportDataLocation, 0, dynamicReportData, 0, intLength) <> intLength Then
                                            Throw New Exception("resultId: " & resultId.ToString & " Storage.GetResult - Invalid dynamic test data.")
                                        End If
                                        xmlByteLocation = Nothing
                                    Else
                                        dynamicReportData = Nothing
                                    End If
                                    If Not objReader.IsDBNull(intTimeFactorLocation) Then
                                        ' The decimal column is converted to Double. A null
                                        ' gives -1, the "not set" value, while zero means a
                                        ' paused test.
                                        timeFactor = CType(objReader.GetDecimal(intTimeFactorLocation), Double)
                                    Else
                                        timeFactor = -1
                                    End If

                                    ' The same joining rule as the file branch applies here:
                                    ' non-null, non-empty first-column values are joined with
                                    ' commas.
                                    If retrieveAnnotations Then
                                        If objReader.NextResult AndAlso objReader.HasRows Then
                                            Dim annotationBuilder As New StringBuilder
                                            Do While objReader.Read
                                                If Not objReader.IsDBNull(0) Then
                                                    Dim strAnnotation As String = objReader.GetString(0)
                                                    If Not String.IsNullOrEmpty(strAnnotation) Then
                                                        If annotationBuilder.Length > 0 Then
                                                            annotationBuilder.Append(",")
                                                        End If
                                                        annotationBuilder.Append(strAnnotation)
                                                    End If
                                                End If
                                                annotations = annotationBuilder.ToString
                                            Loop
                                        Else
                                            annotations = ""
                                        End If
                                    Else
                                        objReader.NextResult()
                                        annotations = ""
                                    End If
                                    ' The modifications become a "mods" root with one "mod"
                                    ' element per row, for example <mod modID="5"
                                    ' changeTime="120" />. Without modification rows,
                                    ' modificationsXml is left as passed in.
                                    If objReader.NextResult() And objReader.HasRows Then
                                        modificationsXml = New XmlDocument
                                        modificationsXml.LoadXml("<mods />")
                                        Dim intChangeTimeLocation As Integer = objReader.GetOrdinal("ChangeTime")
                                        Dim intResultModificationIDLocation As Integer = objReader.GetOrdinal("ResultModificationID")
                                        Do While objReader.Read
                                            Dim xmlEntry As XmlElement = modificationsXml.CreateElement("mod")
                                            ' ResultModificationID is read without a null check,
                                            ' so that column must never be null.
                                            VELTADORUtility.SetAttributeValue(xmlEntry, "modID", objReader.GetInt64(intResultModificationIDLocation).ToString)
                                            If Not objReader.IsDBNull(intChangeTimeLocation) Then
                                                VELTADORUtility.SetAttributeValue(xmlEntry, "changeTime", objReader.GetInt64(intChangeTimeLocation).ToString)
                                            End If
                                            modificationsXml.DocumentElement.AppendChild(xmlEntry)
                                        Loop
                                    End If
                                Else
                                    Throw New Exception(String.Format("resultId: {0} Storage.GetResult - No result record returned from {1}.", resultId, strProc))
                                End If
                            End If
                        End Using
                    End Using
                End Using

        End Select
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Returns the delivery options XML based on the resultId.
    ''' </summary>
    ''' <param name="resultId">A unique identifier for the test event.</param>
    Public Overrides Function GetDeliveryOptionsXml(ByVal resultId As Long) As String
        ' The file case does nothing, so Nothing is returned there. The database case returns
        ' "" when no row comes back, and @errCode is passed without a value.
        Dim strRet As String = Nothing
        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles

            Case IStorage.EnumStorageLocation.slDatabase
                Using objConnection As New SqlConnection(Me.ResultsLocation)
                    Using objCommand As New SqlCommand()
                        SqlHelper.PrepareCommand(objCommand, objConnection, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR33_1_GetDeliveryOptionsXml",
                            New SqlClient.SqlParameter() {
                                SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId),
                                SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
                            })
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            If Not objReader Is Nothing Then
                                If objReader.HasRows AndAlso objReader.Read Then
                                    ' Only the first column of the first row is read.
                                    strRet = objReader.GetString(0)
                                Else
                                    strRet = ""
                                End If
                            End If
                        End Using
                    End Using
                End Using

        End Select
        Return strRet
    End Function

    ''' <summary>
    ''' Loads an addin, or stores the pointer to a cached object if the add-in had already been read from the connected
    ''' storage location.
    ''' </summary>
    ''' <param name="urid">The unique resource identifier to load.</param>
    ''' <param name="language">The language to load.</param>
    ''' <returns>True if the add-in was loaded successfully, false if the add-in could not be loaded.</returns>
    Public Overrides Function LoadAddin(ByVal urid As String, ByVal language As String) As Boolean
        ' This is the same "|RESOURCE|" key shape that GetResourceData builds. An add-in and a
        ' resource read with the same urid and language therefore share one cache slot, and
        ' the add-in stores an XPathNavigator there.
        Dim strRefId As String
        Dim reType As TypeInfo.EnumResourceTypes
        Dim intVersion As Short
        Dim objCache As Cache

        objCache = VELTADORUtility.GetCache(Me.IgnoreCache)
        strRefId = (Me.ProgramID.ToString() & "|" & urid.Replace("\"c, "/"c) & "|RESOURCE|" & language).ToUpperInvariant
        'See if we already have the file data or some information on how to load it intelligently.
        intVersion = -1
        ' -1 marks both type and version as not found until the cache lookup fills them.
        reType = -1
        ' In adaptive simulation nothing is loaded and True is returned. GetAddinProperty then
        ' answers from a fixed response.
        If Not IsAdaptiveSimulation Then
            ' Reuse needs both a loaded navigator and an exact ordinal match with the already
            ' upper-cased reference ID.
            If Not (Me.mobjAddinPropertyXml Is Nothing) AndAlso strRefId.Equals(Me.mstrLoadedAddInReferenceId, StringComparison.Ordinal) Then
                'We have an object, so set the resource type and do nothing more.
                'We may call LoadAddin more than once per instance;
                'when this happens, we can leave the data in place and not load it again (at least within a viewer instance).
                Me.ResourceType = TypeInfo.EnumResourceTypes.rtXSLTParameters
                Return True
            Else
                'Get the object stored in the cache based on the URID (and version other characteristics).
                'Could be rebuilt from disk in all cases or we may be able to get it from the cache.
                If Not (objCache Is Nothing) Then
                    Me.GetResourceInfoFromCache(strRefId, reType, intVersion)
                    Me.mobjAddinPropertyXml = DirectCast(objCache(strRefId), XPathNavigator)
                End If
                ' A version below 1 means the info entry was not found. The add-in is then
                ' reloaded from storage even if the navigator itself is still cached.
                If Me.mobjAddinPropertyXml Is Nothing OrElse intVersion < 1 Then
                    'If it is not a stream, but we can't find the reference in the cache, load it from storage.
                    Me.mblnForceLanguageOrBlank = False
                    Me.OpenResource(urid, language)
                    ' The document from ReadAddIn must have a root element, because it is
                    ' dereferenced here without a check.
                    Me.mobjAddinPropertyXml = Me.ReadAddIn().DocumentElement.CreateNavigator()
                    Me.CloseResource()

                    'Add it to the cache (if there is one).
                    If Not objCache Is Nothing Then
                        objCache.Insert(strRefId, Me.mobjAddinPropertyXml, New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), _
                            VELTADORUtility.GetAssemblyLocation(Nothing)}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                        objCache.Insert(strRefId & "|Info", Convert.ToInt32(Me.ResourceType).ToString & "," & Me.Version, _
                            New CacheDependency(New String() {Me.GetResourceLocationFromURID(urid), VELTADORUtility.GetAssemblyLocation(Nothing)}, New String() {strRefId}), _
                            Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()))
                    End If
                Else
                    ' On a cache hit, the type and version come from the info entry, since
                    ' OpenResource was not called.
                    Me.Version = intVersion
                    Me.ResourceType = reType
                End If
                If Not (Me.mobjAddinPropertyXml Is Nothing) Then
                    ' The reference ID is remembered only on success, so a later call with the
                    ' same key skips the cache lookup.
                    Me.mstrLoadedAddInReferenceId = strRefId
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The AddinProperty node of the addin module contains the details.
    ''' </summary>
    ''' <param name="resolveUridStrings">Reflects whether to resolve a string to uridString if it is a property.</param>
    ''' <param name="key">The key to retrieve.</param>
    ''' <param name="language">The language of the addin.</param>
    ''' <returns>The value of the addin property.</returns>
    ''' <remarks>
    ''' <para>This function always starts over and reads from the root node, assuming that the main location of the code in the calling routine
    ''' is going to grab a series of property values from this node in one locality.</para>
    '''   <para>All requests by the calling code must be case sensitive -- <i>do not add functionality to ignore case</i>.</para>
    ''' </remarks>
    Public Overrides Function GetAddinProperty(ByVal key As String, ByVal language As String, ByVal resolveUridStrings As Boolean) As String
        ' Nothing is returned when no add-in is loaded or the attribute is absent.
        Dim strVal As String = Nothing
        Dim attributeIterator As XPathNodeIterator
        ' In adaptive simulation only "Frameset", matched ignoring case, returns a value,
        ' which is an empty HTML page. Every other key returns Nothing.
        If Not IsAdaptiveSimulation Then
            If Not (mobjAddinPropertyXml Is Nothing) Then
                ' The key is used as an attribute name in an XPath "@key" on the current node,
                ' and the match is case-sensitive as the remarks require.
                attributeIterator = mobjAddinPropertyXml.Select("@" & key)
                If attributeIterator.MoveNext Then
                    strVal = attributeIterator.Current.Value
                    ' The "urid:" prefix is matched ignoring case and its 5 characters are
                    ' stripped. For example, "urid:abc" resolves the string "abc".
                    If resolveUridStrings = True AndAlso strVal.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) = True Then
                        strVal = Me.GetString(strVal.Substring(5), language)
                    End If
                End If
            End If
        Else
            'Go ahead and rely on the API feeding back a simulated reponse.
            If String.Compare(key, "Frameset", StringComparison.OrdinalIgnoreCase) = 0 Then strVal = "<html><body></body></html>"
        End If
        Return strVal
    End Function

    ''' <summary>
    ''' Saves the diagnostic codes associated with this delivery of this student.
    ''' </summary>
    ''' <returns>True if the diagnostic codes were saved, false if saving them failed.</returns>
    Public Overrides Function SaveDiagnosticCodes(ByVal resultId As Long, ByVal diagnosticXml As String) As Boolean
        ' The storage settings are copied into a ThreadedStorage object and the save is handed
        ' to it. Any exception it throws is swallowed and reported as False.
        Dim objThreaded As New ThreadedStorage()
        objThreaded.ResourceLocation = ResourcesLocation
        objThreaded.ResourcePrefix = ResourcesPrefix
        objThreaded.ResourceType = ResourcesType
        objThreaded.ResultLocation = ResultsLocation
        objThreaded.ResultPrefix = ResultsPrefix
        objThreaded.ResultType = ResultsType
        objThreaded.ResultID = resultId
        objThreaded.XML = diagnosticXml
        Try
            ThreadedStorage.SaveDiagnosticCodes(objThreaded)
        Catch objExcept As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only database storage saves anything, and with files the call does nothing. The
    ''' parameter size is the string length, so startXml must not be Nothing.
    ''' </summary>
    Public Overrides Sub SaveStartXml(ByVal resultId As Long, ByVal startXml As String)
        ' New SqlParameter(1) creates two slots, indexes 0 and 1.
        Dim sqlParams As SqlParameter() = New SqlParameter(1) {}
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slDatabase
                sqlParams(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                sqlParams(1) = SqlHelper.MakeParam("@startsXml", SqlDbType.NVarChar, startXml.Length, startXml)
                SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "VELTADOR_Remote_SaveStarts_01", sqlParams)
        End Select
    End Sub

    ''' <summary>
    ''' Only database storage saves anything. The parameter size is commentsXml.Length, so
    ''' commentsXml must not be Nothing.
    ''' </summary>
    Public Overrides Sub SaveCommentsXml(ByVal resultId As Long, ByVal commentsXml As String)
        Dim sqlParams As SqlParameter() = New SqlParameter(1) {}
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slDatabase

                sqlParams(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                sqlParams(1) = SqlHelper.MakeParam("@CommentsXml", SqlDbType.NVarChar, commentsXml.Length, commentsXml)
                SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "VELTADOR_Remote_SaveComments_02", sqlParams)

        End Select
    End Sub

    ''' <summary>
    ''' Only database storage saves anything. The answers go in as an Xml-typed parameter sized
    ''' by the string length, so answersXml must not be Nothing.
    ''' </summary>
    Public Overrides Sub InitializeResultAnswers(resultId As Long, answersXml As String)
        Dim sqlParams As SqlParameter() = New SqlParameter(1) {}
        Select Case Me.ResultsType
            Case IStorage.EnumStorageLocation.slDatabase
                sqlParams(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                sqlParams(1) = SqlHelper.MakeParam("@ResultAnswerXml", SqlDbType.Xml, answersXml.Length, answersXml)
                SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "VELTADOR_ResultAnswers_Initialize_04", sqlParams)
        End Select
    End Sub

#End Region

End Class
