Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Caching
Imports System.Text
Imports VELTADOR.Storage
Imports BRIDATOR.BrowserInformation
Imports ITS.TagParsing

Partial Module Utility

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get a test.
    ''' </summary>
    ''' <param name="objStorage">Storage object.</param>
    ''' <param name="TestUrid"></param>
    ''' <param name="ProgramId"></param>
    ''' <param name="ResultDataLoad"></param>
    ''' <param name="DefinitionXmlVersion"></param>
    ''' <param name="LanguageCode"></param>
    ''' <param name="objReportObject"></param>
    ''' <param name="MediaUrlOverride"></param>
    ''' <param name="TestOptions"></param>
    ''' <param name="FormID"></param>
    ''' <param name="Flags"></param>
    ''' <param name="TimeFactor"></param>
    ''' <param name="NumBreaks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTest(ByVal objStorage As IStorage, _
                            ByVal TestUrid As String, _
                            ByVal ProgramId As Long, _
                            ByVal ResultDataLoad As ConditionalResultLoad, _
                            ByVal DefinitionXmlVersion As Short, _
                            Optional ByVal LanguageCode As String = "ENU", _
                            Optional ByVal objReportObject As Report = Nothing, _
                            Optional ByVal MediaUrlOverride As String = "", _
                            Optional ByVal TestOptions As Long = 0, _
                            Optional ByVal FormID As Long = 0, _
                            Optional ByVal Flags As Long = 0, _
                            Optional ByVal TimeFactor As Double = 0, _
                            Optional ByVal NumBreaks As Integer = 0) As XmlDocument
        ' Returns the processed definition for one test, form, language and definition
        ' version, building it under a per-key lock and caching it when a cache is available.
        ' On a cache hit the returned XmlDocument is the instance held in the cache, so
        ' callers must not modify it.
        Dim strTestUrid As String = Nothing
        Dim TestXml As XmlDocument = Nothing
        Dim CachedXml As XmlDocument = Nothing
        Dim objXmlEnum As IEnumerator = Nothing
        Dim strCacheKey As String = Nothing
        Dim strBreakTestKey As String = Nothing
        Dim strTestId As String = Nothing
        Dim strPoolUrid As String = Nothing
        Dim objMediaAttribute As XmlAttribute = Nothing
        Dim intCurrentVersion As Integer = 1
        Dim c As System.Web.Caching.Cache = Nothing
        Dim NonAdaptiveForm As Boolean = False
        Dim LanguageCacheKey As String = Nothing
        Dim strLanguageInCache As String = Nothing
        Dim bytReportData As Byte() = Nothing
        Dim IsAdaptiveForm As Boolean = False
        Dim UpdatedDefaultLanguage As Boolean = False
        ' Path separators become "|" so the URID fits the pipe-delimited cache key, e.g.
        ' "Math\G3" and "Math/G3" both give "Math|G3".
        Dim ReportKey As String = TestUrid.Replace("\", "|").Replace("/", "|")
        Dim DynamicRescoreGeneric As String = String.Empty
        Dim TestFormId As Short

        Try
            ' When this returns Nothing every cache step below is skipped, so each call loads
            ' and processes the definition from storage again.
            c = Storage.VELTADORUtility.GetCache(objStorage.IgnoreCache)
            ' Reuse the SplitURID function
            Storage.VELTADORUtility.SplitURID(TestUrid, strTestUrid, TestFormId, strTestId)

            If objStorage.IsDynamicRescore = True Then
                DynamicRescoreGeneric = "|RESCORE"
            End If

            ' The cache key for the definition is keyed off the ProgramId, FormID, test, language and definition version.
            strCacheKey = String.Format("{0}|{1}|{2}|TEST{3}|{4}|{5}", ProgramId, FormID, ReportKey, DynamicRescoreGeneric, LanguageCode, DefinitionXmlVersion).ToUpperInvariant()
            If c IsNot Nothing Then
                ' Look for a default language if no language is specified.
                If String.IsNullOrEmpty(LanguageCode) Then
                    ' Only reached when the caller passes an empty or Nothing language, since
                    ' the parameter defaults to "ENU". This entry is written below only after
                    ' the default has been read from a definition.
                    LanguageCacheKey = String.Format("{0}|{1}|{2}|TEST{3}|DEFAULTLANGUAGE|{4}", ProgramId, FormID, ReportKey, DynamicRescoreGeneric, DefinitionXmlVersion).ToUpperInvariant()
                    strLanguageInCache = CType(c.Item(LanguageCacheKey), String)
                    If Not String.IsNullOrEmpty(strLanguageInCache) Then
                        LanguageCode = strLanguageInCache
                        strCacheKey = String.Format("{0}|{1}|{2}|TEST{3}|{4}|{5}", ProgramId, FormID, ReportKey, DynamicRescoreGeneric, LanguageCode, DefinitionXmlVersion).ToUpperInvariant()
                    End If
                End If
                ' A cached definition only counts as a hit when the caller wants no report
                ' data or the report data is cached too. Otherwise it is treated as a miss, so
                ' the definition and its report data are rebuilt together.
                CachedXml = CType(c.Item(strCacheKey), XmlDocument)
                If CachedXml IsNot Nothing Then
                    ' Set report data
                    If objReportObject IsNot Nothing Then
                        ' The report data key is the test key with "|TEST|" replaced. Example:
                        ' "5|0|MATH|G3|TEST|ENU|2" becomes "5|0|MATH|G3|REPORTDATA|ENU|2", and
                        ' with rescoring "...|TEST|RESCORE|ENU|2" becomes
                        ' "...|REPORTDATA|RESCORE|ENU|2".
                        Dim ReportData As Object = c.Item(strCacheKey.Replace("|TEST|", "|REPORTDATA|"))
                        If ReportData Is Nothing Then
                            CachedXml = Nothing
                        Else
                            objReportObject.SetReportingData(CType(ReportData, Byte()))
                        End If
                    End If
                End If
            End If

            ' Get the cached XML and copy it. The resource must remain locked until
            ' the referenced resources have been retrieved
            If CachedXml Is Nothing Then
                ' Lock the definitions
                SyncLock GetLockObject(strCacheKey)
                    ' Make sure the definitionXML has not already been loaded
                    ' while waiting for lock.
                    If c IsNot Nothing Then
                        ' Second look after taking the lock: another request holding the same
                        ' lock may have built and cached this definition while this one
                        ' waited, and building it twice would repeat the storage reads.
                        CachedXml = CType(c.Item(strCacheKey), XmlDocument)
                        If CachedXml IsNot Nothing Then
                            ' Set report data
                            If objReportObject IsNot Nothing Then
                                Dim ReportData As Object = c.Item(strCacheKey.Replace("|TEST|", "|REPORTDATA|"))
                                If ReportData Is Nothing Then
                                    CachedXml = Nothing
                                Else
                                    objReportObject.SetReportingData(CType(ReportData, Byte()))
                                End If
                            End If
                        End If
                    End If
                    If CachedXml Is Nothing Then
                        ' Load the resource from the database
                        TestXml = New XmlDocument
                        TestXml.LoadXml(objStorage.GetTest(strTestUrid, strTestId, FormID))
                        ' Must be read after the storage call above, because the version comes
                        ' from the resource just loaded. It replaces the form id taken from
                        ' the URID and is what the Version attribute and the adaptive form
                        ' update record.
                        TestFormId = objStorage.Version
                        If String.IsNullOrEmpty(LanguageCode) Then
                            ' The first entry of the comma-separated LanguagesSupported list
                            ' is the default, and "ENU" is used when the attribute is absent.
                            ' Example: "FRA,ENU" gives "FRA".
                            Dim Languages As String = VELTADORUtility.GetAttributeValue(CType(TestXml.DocumentElement.SelectSingleNode("Test"), XmlElement), "LanguagesSupported", "ENU")
                            Dim EachLanguage() As String = Languages.Split(",".ToCharArray())
                            If EachLanguage.Length > 0 Then
                                LanguageCode = EachLanguage(0)
                            Else
                                LanguageCode = "ENU"
                            End If
                            UpdatedDefaultLanguage = True
                            strCacheKey = String.Format("{0}|{1}|{2}|TEST{3}|{4}|{5}", ProgramId, FormID, ReportKey, DynamicRescoreGeneric, LanguageCode, DefinitionXmlVersion).ToUpperInvariant()
                        End If

                        ' Look one more time at the start of this synclock
                        If UpdatedDefaultLanguage AndAlso c Is Nothing = False Then
                            ' The language was only just read from the definition, so the key
                            ' changed after the lock was taken. A request that named this
                            ' language explicitly locks the new key, not this one, and may
                            ' already have cached the definition under it.
                            CachedXml = CType(c.Item(strCacheKey), XmlDocument)
                            If CachedXml IsNot Nothing Then
                                ' Set report data
                                If objReportObject IsNot Nothing Then
                                    Dim ReportData As Object = c.Item(strCacheKey.Replace("|TEST|", "|REPORTDATA|"))
                                    If ReportData Is Nothing Then
                                        CachedXml = Nothing
                                    Else
                                        objReportObject.SetReportingData(CType(ReportData, Byte()))
                                    End If
                                End If
                            End If
                        End If

                        ' Check to see if the resource loaded from the database is an adaptive form.
                        If CachedXml Is Nothing Then
                            ' Add a check here to see if the form is adaptive or not.
                            If VELTADORUtility.GetAttributeValue(CType(TestXml.DocumentElement.SelectSingleNode("Test"), XmlElement), "Adaptive", "0").Equals("1", StringComparison.Ordinal) Then
                                ' IsAdaptiveForm and bytReportData are not assigned anywhere
                                ' else in this method, so the branch taken at the
                                ' IsAdaptiveForm check and the report data cached for adaptive
                                ' forms both depend on this call.
                                CachedXml = GetAdaptiveCachedTest(objStorage, TestXml, FormID, TestFormId, ProgramId, LanguageCode, bytReportData, IsAdaptiveForm)
                                intCurrentVersion = TestFormId
                                ' The flag is set only for definitions marked Adaptive="1".
                                ' With IsAdaptiveForm still False, it makes the processed
                                ' definition be written back through UpdateAdaptiveForm.
                                NonAdaptiveForm = True
                            Else
                                CachedXml = 
                                    CreateCachedTestXml(TestXml, objStorage)
                            End If

                            ' In order to determine the caching dependencies for a form definition
                            ' we need to determine the version of the definition that was loaded
                            Dim TemplateNameValue As String = VELTADORUtility.GetAttributeValue(CachedXml.DocumentElement, "TemplateName", "")
                            Dim TemplateNameExists As Boolean = Not TemplateNameValue Is Nothing AndAlso TemplateNameValue.Length <> 0
                            ' The cache dependency watches the template resource when a
                            ' TemplateName is present and the test resource otherwise, so
                            ' editing whichever one was used evicts the entry.
                            Dim CacheKeyName As String = strTestUrid
                            If TemplateNameExists Then
                                CacheKeyName = TemplateNameValue
                            End If

                            If IsAdaptiveForm = False Then
                                'set the version
                                CachedXml.DocumentElement.SetAttribute("Version", TestFormId.ToString())

                                ' Appends a pool to the test definition
                                ' Note that scoring ignores the selectors included in the pool
                                strPoolUrid = VELTADORUtility.GetAttributeValue(CachedXml.DocumentElement, "PoolXmlUrid", "")
                                If strPoolUrid Is Nothing = False AndAlso strPoolUrid.Length <> 0 Then

                                    ' Add the pool XML into this test resource.
                                    Dim PoolXml As XmlDocument = New XmlDocument
                                    PoolXml.LoadXml(objStorage.GetString(strPoolUrid, LanguageCode))
                                    If MergePoolIntoTestXml(PoolXml, CachedXml) = False Then
                                        Throw New Exception("Unable to merge pool information with the test")
                                    End If
                                End If

                                ' At this point, all media attributes should have a URID stored
                                ' Get the media attributes from the content control.
                                objXmlEnum = CachedXml.SelectNodes("//@*[starts-with(., 'URID:')]").GetEnumerator()
                                While objXmlEnum.MoveNext()
                                    objMediaAttribute = CType(objXmlEnum.Current, XmlAttribute)
                                    ' Only TestMaster attributes go through ITS protocol
                                    ' parsing. Every other "URID:" attribute is replaced by
                                    ' the raw resource text.
                                    If objMediaAttribute.Name.Equals("TestMaster", StringComparison.Ordinal) Then
                                        ' Substring(5) strips the "URID:" prefix matched by
                                        ' the query, e.g. "URID:Main/Master" becomes
                                        ' "Main/Master".
                                        Dim TempName As String = objMediaAttribute.Value.Substring(5)
                                        Dim DocProtectProperty As Boolean = False
                                        ' Only a top-level master, one without a Parent
                                        ' attribute, is redirected to the replacement
                                        ' container.
                                        If String.IsNullOrEmpty(VELTADORUtility.GetAttributeValue(objMediaAttribute.OwnerElement, "Parent", "")) Then
                                            Dim replaceFolderName As String = ResultDataLoad.ReplacementContainer
                                            If Not String.IsNullOrEmpty(replaceFolderName) Then
                                                Dim TestFolder As String = String.Empty
                                                Dim TestName As String = String.Empty
                                                Storage.VELTADORUtility.SplitURID(TempName, TestFolder, TestName)
                                                Dim tempUrid As String = TempName
                                                ' Example: container "Sandbox" and "Main/Master"
                                                ' give "Sandbox/Master"; tempUrid keeps the original
                                                ' for the fallback.
                                                TempName = replaceFolderName + "/" + TestName
                                                'check the availability of resource with sandbox folder name
                                                Try
                                                    ' Opening and closing the resource is only a probe.
                                                    ' A missing file or an HTTP 404 falls back to the
                                                    ' original location, and any other failure
                                                    ' propagates and aborts the load.
                                                    objStorage.OpenResource(TempName, LanguageCode)
                                                    objStorage.CloseResource()
                                                Catch ex As System.IO.FileNotFoundException
                                                    ' Resource not found. Try the original location
                                                    TempName = tempUrid
                                                Catch ex As HttpException
                                                    If ex.GetHttpCode() = 404 Then
                                                        ' Resource not found. Try the original location
                                                        TempName = tempUrid
                                                    Else
                                                        Throw
                                                    End If

                                                Catch ex As Exception
                                                    Throw
                                                End Try

                                            End If
                                        End If

                                        objMediaAttribute.Value = InternalParseITSProtocol(objStorage.GetString(TempName, LanguageCode), LanguageCode, ProgramId, FormID, objStorage, DocProtectProperty, TestFormId.ToString(), "")
                                    Else
                                        ' In this case, ignore calls to parse ITS protocol
                                        objMediaAttribute.Value = objStorage.GetString(objMediaAttribute.Value.Substring(5), LanguageCode)
                                    End If
                                End While
                                'If the form group is random type then mark the test for random item display (for randomised item display at scoring only)
                                Dim FlatResult As XmlNodeList = CachedXml.SelectNodes("Result/Props/Group[contains(@Selector, 'Random')]")
                                ' The query is relative to the document, so it only matches
                                ' when the root element is Result. The Selector match is a
                                ' case-sensitive substring test.
                                If FlatResult.Count > 0 Then
                                    objMediaAttribute = CachedXml.CreateAttribute("NonSequential")
                                    objMediaAttribute.Value = "1"
                                    CachedXml.DocumentElement.SetAttributeNode(objMediaAttribute)
                                End If

                                ' This must run before the Report element is removed at the
                                ' next step, since the reporting data is built from the full
                                ' definition.
                                bytReportData = GetReportingGroupData(objStorage, objReportObject, CachedXml, strCacheKey.Replace("|TEST|", "|REPORTDATA|"), CacheKeyName)

                                ' Remove the report XML after it has been serialized. There is also
                                ' no need to keep the form for mapping.
                                Dim ReportElement As XmlElement = Nothing
                                ' The definition must contain a Report child element; without
                                ' one SelectSingleNode returns Nothing, this call fails and
                                ' GetTest throws.
                                ReportElement = CType(CachedXml.DocumentElement.RemoveChild(CachedXml.DocumentElement.SelectSingleNode("Report")), XmlElement)

                                If Not c Is Nothing Then
                                    ' The entry is evicted when the watched resource or either
                                    ' assembly file changes, or when the report data entry is
                                    ' removed. NotRemovable keeps it from being dropped under
                                    ' memory pressure, so only the sliding expiry or a
                                    ' dependency ends it.
                                    c.Insert(strCacheKey, CachedXml, _
                                        New System.Web.Caching.CacheDependency( _
                                            New String() { _
                                                objStorage.GetResourceLocation(CacheKeyName), _
                                                Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                                Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                            }, New String() {strCacheKey.Replace("|TEST|", "|REPORTDATA|")}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
                                    ' LanguageCacheKey is only set when no language was given
                                    ' and a cache exists. The default language entry depends
                                    ' on the test entry, so the two always expire together.
                                    If UpdatedDefaultLanguage = True AndAlso String.IsNullOrEmpty(LanguageCacheKey) = False Then
                                        c.Insert(LanguageCacheKey, LanguageCode, _
                                          New System.Web.Caching.CacheDependency( _
                                              New String() { _
                                                  objStorage.GetResourceLocation(CacheKeyName), _
                                                  Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                                  Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                              }, New String() {strCacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
                                    End If
                                End If
                                ' Update adaptive form.
                                If NonAdaptiveForm = True Then
                                    objStorage.UpdateAdaptiveForm(FormID, LanguageCode, intCurrentVersion, CachedXml.OuterXml, bytReportData)
                                End If
                            Else
                                If objReportObject IsNot Nothing Then
                                    objReportObject.SetReportingData(bytReportData)
                                End If
                                If Not c Is Nothing Then
                                    ' Report data is inserted before the test entry because
                                    ' the test entry lists this key as a dependency.
                                    c.Insert(strCacheKey.Replace("|TEST|", "|REPORTDATA|"), bytReportData, _
                                                New System.Web.Caching.CacheDependency( _
                                                    New String() { _
                                                        objStorage.GetResourceLocation(CacheKeyName), _
                                                        Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                                        Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                                    }), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)

                                    c.Insert(strCacheKey, CachedXml, _
                                            New System.Web.Caching.CacheDependency( _
                                                New String() { _
                                                    objStorage.GetResourceLocation(CacheKeyName), _
                                                    Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                                    Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                                }, New String() {strCacheKey.Replace("|TEST|", "|REPORTDATA|")}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
                                    If UpdatedDefaultLanguage = True AndAlso String.IsNullOrEmpty(LanguageCacheKey) = False Then
                                        c.Insert(LanguageCacheKey, LanguageCode, _
                                          New System.Web.Caching.CacheDependency( _
                                              New String() { _
                                                  objStorage.GetResourceLocation(CacheKeyName), _
                                                  Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                                  Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                              }, New String() {strCacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End SyncLock
            End If
            ' Check to see if there are any Break elements within this test
            If CachedXml.DocumentElement.SelectNodes("Breaks/Break").Count > 0 Then
                ' See if a break test was created with the given TimeFactor
                If NumBreaks > 0 Then
                    ' NumBreaks takes precedence over TimeFactor. Examples: NumBreaks 3 adds
                    ' "|BRK|3"; NumBreaks 0 with TimeFactor 1.5 adds "|TF|1.5", formatted with
                    ' the current culture.
                    strBreakTestKey = strCacheKey & "|BRK|" & NumBreaks.ToString()
                Else
                    strBreakTestKey = strCacheKey & "|TF|" & TimeFactor.ToString()
                End If
                Dim BreakTest As XmlDocument = Nothing
                If c IsNot Nothing Then
                    BreakTest = CType(c.Item(strBreakTestKey), XmlDocument)
                End If

                ' If the BreakTest XML doesn't exist then create it now
                If BreakTest Is Nothing Then
                    ' This step is not under the lock, so two requests may both build the same
                    ' break test; the later Insert replaces the earlier entry.
                    BreakTest = GetBreakTest(CachedXml, TimeFactor, NumBreaks)
                End If

                ' When GetBreakTest returns Nothing the base definition is returned unchanged
                ' and nothing is cached under the break key.
                If BreakTest IsNot Nothing Then
                    ' Return this break test
                    CachedXml = BreakTest
                    If c IsNot Nothing Then
                        ' Cache the processed TestXml for future requests
                        Dim TemplateNameValue As String = VELTADORUtility.GetAttributeValue(CachedXml.DocumentElement, "TemplateName", "")
                        Dim TemplateNameExists As Boolean = Not TemplateNameValue Is Nothing AndAlso TemplateNameValue.Length <> 0
                        Dim CacheKeyName As String = strTestUrid
                        If TemplateNameExists Then
                            CacheKeyName = TemplateNameValue
                        End If
                        ' The break variant depends on the base test key, so it is evicted
                        ' whenever the base definition is.
                        c.Insert(strBreakTestKey, _
                            BreakTest, _
                            New System.Web.Caching.CacheDependency( _
                                New String() { _
                                    objStorage.GetResourceLocation(CacheKeyName), _
                                    Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetExecutingAssembly()), _
                                    Storage.VELTADORUtility.GetAssemblyLocation([Assembly].GetAssembly(GetType(Storage.Storage))) _
                                }, New String() {strCacheKey}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(VELTADORUtility.GetSlidingExpiration()), CacheItemPriority.NotRemovable, AddressOf RemovedCallback)

                    End If
                End If
            End If
            ' Return the successful result
            GetTest = CachedXml

        Catch ex As Exception

            ' Every failure, including a failed pool merge, is rethrown with the URID and
            ' language, which may by then be the resolved default.
            Throw New Exception("GetTest (" & TestUrid & ", " & LanguageCode & ")", ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns encoded URI component.
    ''' </summary>
    ''' <param name="strText">String to be encoded.</param>
    ''' <returns>Encoded string.</returns>
    ''' <remarks></remarks>
    Public Function EncodeURI(ByVal strText As String) As String
        ' Null and empty input both give "". encodeURI leaves reserved characters such as / ?
        ' & = unescaped; use EncodeURIComponent for a single value.
        If Not String.IsNullOrEmpty(strText) Then
            Return JScriptEncode(strText, URI_UNESCAPED & URI_RESERVED)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns decoded value of encoded URI.
    ''' </summary>
    ''' <param name="strText">Encoded String to decode.</param>
    ''' <returns>Decoded String.</returns>
    ''' <remarks></remarks>
    Public Function DecodeURI(ByVal strText As String) As String
        ' Escapes of reserved characters such as %2F stay encoded, and a malformed escape
        ' sequence throws.
        If Not String.IsNullOrEmpty(strText) Then
            Return Uri.UnescapeDataString(strText)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' To Build all the SignalR Scripts for Cmds(progressBar, incomingmessage etc) it will create from Javascript file , we maintain different Javascript file for Cmds. 
    ''' </summary>
    ''' <param name="navigatorObject">Navigator Object the object contains LEDSession Values (ConnecteuserId and ProgramId)</param>
    ''' <param name="ignoreCache">true/false</param>
    ''' <param name="ignoreJson2">true/false</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildProctorLedScript(ByVal navigatorObject As Navigator, ByVal ignoreCache As Boolean, ByVal ignoreJson2 As Boolean) As String

        Dim SignalRScripts As New StringBuilder

        ' Pass ignoreJson2 as True when the page already provides json2.
        If Not ignoreJson2 Then
            SignalRScripts.Append(CreateDynamicScriptTag("scripts/json2.min.js", ignoreCache))
            SignalRScripts.Append(Utility.NewLine)
        End If
        SignalRScripts.Append(CreateDynamicScriptTag("scripts/jquery.signalR-2.2.0.min.js", ignoreCache))
        SignalRScripts.Append(Utility.NewLine)
        SignalRScripts.Append("<script>")
        SignalRScripts.Append(Utility.NewLine)
        ' Each value is written only in encoded form and restored in the browser with
        ' decodeURIComponent, so quotes, backslashes and angle brackets in the values never
        ' appear literally inside the script.
        SignalRScripts.Append("var proctorHostUrl = decodeURIComponent(""")
        ' "signalr" is appended without a separator, so ProctorHostUrl must end with "/".
        SignalRScripts.Append(Utility.EncodeURIComponent(navigatorObject.ProctorHostUrl + "signalr"))
        SignalRScripts.Append(""");")
        SignalRScripts.Append(Utility.NewLine)
        SignalRScripts.Append("var proctorLedSession = decodeURIComponent(""")
        SignalRScripts.Append(Utility.EncodeURIComponent(navigatorObject.ProctorSessionName))
        SignalRScripts.Append(""");")
        SignalRScripts.Append(Utility.NewLine)
        SignalRScripts.Append("var proctorStudentIdentifier = decodeURIComponent(""")
        SignalRScripts.Append(Utility.EncodeURIComponent(navigatorObject.ProctorStudentIdentifier))
        SignalRScripts.Append(""");")
        SignalRScripts.Append(Utility.NewLine)
        SignalRScripts.Append("var proctorStudentMessageId = decodeURIComponent(""")
        SignalRScripts.Append(Utility.EncodeURIComponent(navigatorObject.StudentMessageIdentifier))
        SignalRScripts.Append(""");")
        SignalRScripts.Append(Utility.NewLine)
        SignalRScripts.Append("</script>")
        SignalRScripts.Append(Utility.NewLine)
        ' ProctorLed.js is emitted last so the four variables above are already defined when
        ' it runs.
        SignalRScripts.Append(CreateDynamicScriptTag("scripts/ProctorLed.js", ignoreCache))
        SignalRScripts.Append(Utility.NewLine)

        Return SignalRScripts.ToString()

    End Function

    ''' <summary>
    ''' Unlike EncodeURI, this also escapes / ? &amp; = and similar reserved characters.
    ''' </summary>
    Public Function EncodeURIComponent(ByVal strText As String) As String
        If Not String.IsNullOrEmpty(strText) Then
            Return JScriptEncode(strText, URI_UNESCAPED)
        Else
            Return ""
        End If
    End Function

    Public Function DecodeURIComponent(ByVal strText As String) As String
        If Not String.IsNullOrEmpty(strText) Then
            Return Uri.UnescapeDataString(strText)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns an escaped string value.
    ''' </summary>
    ''' <param name="strText">String to be encoded.</param>
    ''' <returns>Escaped string value.</returns>
    ''' <remarks></remarks>
    Public Function Escape(ByVal strText As String) As String
        ' Characters above U+00FF become %uXXXX, which only Unescape or JavaScript unescape
        ' reverse.
        If Not String.IsNullOrEmpty(strText) Then
            Return JScriptEscape(strText)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns unescaped string.
    ''' </summary>
    ''' <param name="strText">Escaped string</param>
    ''' <returns>Unescaped string</returns>
    ''' <remarks></remarks>
    Public Function Unescape(ByVal strText As String) As String
        If strText IsNot Nothing AndAlso strText.Length <> 0 Then
            Return JScriptUnescape(strText)
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Logging failures are swallowed so that an error path never raises a second exception.
    ''' The application is registered on every call.
    ''' </summary>
    Public Sub LogError(ByVal programId As Long, ByVal errorCode As Long, ByVal errorSummary As String, ByVal errorDetail As String)
        ' data integration tool application Register        
        Try
            Dim applicationId As Long = BRIDATOR.Utilities.Applications.Register("VELTADOR")
            ' Log status in the centralized ITS log
            BRIDATOR.Utilities.Logs.LogError(programId, applicationId, errorCode, errorSummary, errorDetail)

        Catch
            ' Do not throw exception, because exception logging failed
        End Try

    End Sub

    Public Sub LogStatus(ByVal programId As Long, ByVal statusCode As Long, ByVal statusSummary As String, _
                            ByVal statusDetail As String)
        Try
            Dim applicationId As Long = BRIDATOR.Utilities.Applications.Register("VELTADOR")
            ' Log status in the centralized ITS log
            BRIDATOR.Utilities.Logs.LogStatus(programId, applicationId, statusCode, statusSummary, statusDetail)

        Catch
            ' Do not throw exception, because exception logging failed
        End Try

    End Sub

    ''' <summary>
    ''' Writes through Logs.Log rather than LogStatus; the parameters are identical.
    ''' </summary>
    Public Sub LogMessage(ByVal programId As Long, ByVal statusCode As Long, ByVal messageSummary As String, _
                           ByVal messageDetail As String)
        ' For VELTADOR the only difference between this method and LogStatus is the Action that the application developer
        ' takes with the message. If stakeholders decide that they never want to get these specific use the LogStatus
        ' method. If they want to keep a close eye on them, use this one!
        Try
            Dim applicationId As Long = BRIDATOR.Utilities.Applications.Register("VELTADOR")
            ' Log status in the centralized ITS log
            BRIDATOR.Utilities.Logs.Log(programId, applicationId, statusCode, messageSummary, messageDetail)

        Catch
            ' Do not throw exception, because exception logging failed
        End Try

    End Sub


    '' <summary>
    '' Handles the logging of an exception on all web pages
    '' </summary>
    '' <param name="ReferenceOrTitle">Message to provide the user.</param>
    '' <param name="Ex">Exception containing failure information</param>
    '' <param name="EntryType">Error type for logging. Defaults to error</param>
    '' <param name="EventID">Event ID for logging. Defaults to 1001 for exception logging</param>
    '' <param name="MachineName">Server name to log. This uses a dot notation (.) to indicate the server the actual application is running on</param>
    '' <remarks></remarks>
    Public Sub LogException(ByVal ReferenceOrTitle As String, ByVal Ex As Exception, _
                          Optional ByVal EntryType As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Error, _
                          Optional ByVal EventID As Int32 = 1001, Optional ByVal MachineName As String = ".")
        ' Adds the URL, referrer and cookie names, not cookie values, when a request context
        ' exists. Any failure here loses the log entry silently.
        Try
            ' Get the context so that information can be added to the exception logging
            If HttpContext.Current IsNot Nothing Then
                Dim currContext As HttpContext = HttpContext.Current
                ' Provide greater exception details
                Dim sExMsg As New System.Text.StringBuilder(ReferenceOrTitle)
                With sExMsg
                    .Append(NewLine)
                    .Append(NewLine)
                    .Append("Url: ")
                    .Append(currContext.Request.Url.AbsoluteUri)
                    .Append(NewLine)
                    .Append(NewLine)
                    .Append("Referrer: ")
                    .Append(currContext.Request.UrlReferrer)
                    .Append(NewLine)
                    .Append(NewLine)
                    .Append("Cookies:")
                    For i As Integer = 0 To currContext.Request.Cookies.Count - 1
                        .Append(NewLine)
                        .Append(TabChar)
                        .Append(currContext.Request.Cookies(i).Name)
                    Next
                End With
                BRIDATOR.Exception.Handler.Log(Ex, sExMsg.ToString(), "VELTADOR", "Application", MachineName, EntryType, EventID)
            Else
                BRIDATOR.Exception.Handler.Log(Ex, ReferenceOrTitle, "VELTADOR", "Application", MachineName, EntryType, EventID)
            End If
        Catch
            ' Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Checks range of passed value against minimum and maximum value
    ''' </summary>
    ''' <param name="decValue">Value to be checked</param>
    ''' <param name="decMin">Minimum value allowed for the variable</param>
    ''' <param name="decMax">Maximum value allowed for the variable</param>
    ''' <returns>Return adjusted value</returns>
    ''' <remarks>Return value between decMin and decMax only.
    '''     if decValue is smaller than decMin, it will return decMin.
    '''     if decvalue is bigger than decMAx, it will return decMax.
    '''     if decMax less then DecMin, it will return decValue
    ''' </remarks>
    Public Function CheckRange(ByRef decValue As Decimal, ByVal decMin As Decimal, ByVal decMax As Decimal) As Decimal
        ' Equal bounds also skip clamping. Examples: CheckRange(5, 1, 3) gives 3;
        ' CheckRange(5, 3, 3) gives 5. decValue is never modified despite ByRef.
        If (decMax > decMin) Then
            If decValue > decMax Then
                Return decMax
            End If
            If decValue < decMin Then
                Return decMin
            End If
        End If
        Return decValue
    End Function
    ''' <summary>
    ''' Returns a string with certain attribute encoded.
    ''' </summary>
    ''' <param name="strEncodeText">String to be encoded.</param>
    ''' <returns>Encoded string.</returns>
    ''' <remarks>This includes all characters which allowed for an attribute of an html tag.</remarks>
    Public Function EncodeHtmlAttribute(ByVal strEncodeText As String) As String
        ' A single quote is left as is, so the result belongs inside double-quoted attributes.
        ' A "%" is not escaped either, so existing escapes pass through unchanged.
        Dim strEncoded As New StringBuilder
        With strEncoded
            ' Digits, ASCII letters and . & = ? / \ ' % pass through; every other character
            ' becomes "%" plus its UTF-16 code in upper-case hex. Examples: space gives %20,
            ' tab gives %09, U+4E2D gives %4E2D. A Nothing input throws here.
            For Each chTemp As Char In strEncodeText
                If ((chTemp >= CType("0", Char) AndAlso chTemp <= CType("9", Char)) OrElse
                        (chTemp >= CType("A", Char) AndAlso chTemp <= CType("Z", Char)) OrElse
                        (chTemp >= CType("a", Char) AndAlso chTemp <= CType("z", Char)) OrElse chTemp = CType(".", Char) OrElse
                        chTemp = CType("&", Char) OrElse chTemp = CType("=", Char) OrElse chTemp = CType("?", Char) OrElse
                        chTemp = CType("/", Char) OrElse chTemp = CType("\", Char) OrElse chTemp = CType("'", Char) OrElse
                        chTemp = CType("%", Char)) Then
                    .Append(chTemp)
                Else
                    Dim ch As Integer = JScriptToInt32(chTemp)
                    ' Codes below 0x10 are padded to two digits, e.g. 9 gives %09.
                    If ch < &H10 Then
                        .Append("%0" & ch.ToString("x").ToUpperInvariant)
                    Else
                        .Append("%" & ch.ToString("x").ToUpperInvariant)
                    End If
                End If
            Next
        End With
        Return strEncoded.ToString

    End Function

    ''' <summary>
    ''' Forms the html tag with given values.
    ''' </summary>
    ''' <param name="objTagParser">Tag Parser Object.</param>
    ''' <param name="strTagName">Html tag name.</param>
    ''' <param name="strHtml">Html of tag to be formed.</param>
    ''' <param name="strLanguage">Language.</param>
    ''' <param name="strCmd">String to append in link.</param>
    ''' <param name="blnIgnoreITSProtocolParsing">Bypass the ITS protocol parsing for this html.</param>
    ''' <returns>String of html tag.</returns>
    ''' <remarks></remarks>
    Public Function GetHtmlTagWithITSProtocolFixed(ByVal objTagParser As TagParser, ByVal strTagName As String,
                                                   ByVal strHtml As String, ByVal strLanguage As String,
                                                   ByVal strCmd As String, ByVal blnIgnoreITSProtocolParsing As Boolean) As String
        Dim StrProtocolHtml As New StringBuilder
        Dim strAttributeValue As String
        ' When parsing is bypassed the original tag HTML is returned unchanged. Otherwise only
        ' the start tag is rebuilt from the parsed attributes, always ending with ">".
        If (blnIgnoreITSProtocolParsing = False) Then
            With objTagParser
                StrProtocolHtml.Append("<" & strTagName)
                ' Parser attributes are indexed from 1.
                For NCount As Integer = 1 To .AttributeCount
                    StrProtocolHtml.Append(" ")
                    StrProtocolHtml.Append(.AttributeName(NCount).Trim)
                    StrProtocolHtml.Append("=""")
                    If (.AttributeValue(NCount).StartsWith(ITSConst.ITSProtocol, StringComparison.Ordinal) = True AndAlso
                        blnIgnoreITSProtocolParsing = False) Then
                        ' Substring(6) drops the six characters of the ITS protocol prefix,
                        ' and backslashes become forward slashes before the path is encoded.
                        strAttributeValue = (.AttributeValue(NCount).Substring(6)).Replace("\"c, "/"c)
                        ' strCmd and strLanguage are written as given; only the path is
                        ' encoded.
                        StrProtocolHtml.Append(strCmd + "&language=" + strLanguage + "&urid=" + EncodeHtmlAttribute(strAttributeValue))
                    Else
                        StrProtocolHtml.Append(EncodeHtmlAttribute(.AttributeValue(NCount)))
                    End If
                    StrProtocolHtml.Append("""")
                Next
            End With
            StrProtocolHtml.Append(">")
        Else
            StrProtocolHtml.Append(strHtml)
        End If
        Return StrProtocolHtml.ToString
    End Function


    ''' <summary>
    ''' Function check if string can be converted to Date datatype
    ''' using default datetime parsing or specific culture.
    ''' </summary>
    ''' <param name="datestring">String value to convert to datetime.</param>
    ''' <param name="dateCulture">Culture of datetime to parse with.</param>
    ''' <returns>True - if string can be converted.</returns>
    ''' <remarks></remarks>
    Public Function IsStringDate(ByVal dateString As String, _
                                 Optional ByVal dateCulture As System.Globalization.CultureInfo = Nothing) As Boolean
        Dim dtDate As Date

        ' Without a culture, InvariantCulture is used rather than the current culture. An
        ' empty or Nothing string returns False.
        If dateCulture Is Nothing Then
            ' Attempt to parse the datestring with default datetime parsing.
            Return Date.TryParse(dateString, System.Globalization.CultureInfo.InvariantCulture, _
                                 System.Globalization.DateTimeStyles.None, dtDate)
        Else
            ' Attempt to parse the datestring with specific culture
            Return Date.TryParse(dateString, dateCulture, _
                                 System.Globalization.DateTimeStyles.None, dtDate)
        End If

    End Function

    ''' <summary>
    ''' Function check if string can be converted to a numeric data type.
    ''' </summary>
    ''' <param name="strValue">String to check if numeric.</param>
    ''' <param name="numericCulture">Culture of date time to use with parsing.</param>
    ''' <returns>True if string is numeric.</returns>
    ''' <remarks></remarks>
    Friend Function IsStringNumeric(ByVal strValue As String, _
                                    Optional ByVal numericCulture As System.Globalization.CultureInfo = Nothing) As Boolean
        Dim dblNum As Double = 0

        If strValue IsNot Nothing Then
            If numericCulture Is Nothing Then
                ' NumberStyles.Any accepts thousands separators, parentheses and exponents,
                ' e.g. "(1,000)" parses as -1000 under InvariantCulture.
                Return (Double.TryParse(strValue, System.Globalization.NumberStyles.Any, _
                                        System.Globalization.CultureInfo.InvariantCulture, dblNum))
            Else
                Return (Double.TryParse(strValue, System.Globalization.NumberStyles.Any, _
                                        numericCulture, dblNum))
            End If
        Else
            ' is not numeric if Nothing
            Return False
        End If

    End Function

    Public Function RITToLogit(ByVal RIT As Decimal) As Decimal

        ' Example: RIT 220 gives a logit of 2. LogitToRIT is the inverse.
        Return (RIT - 200) / 10

    End Function
    Public Function RITToLogitXslText(ByVal RITVar As String) As String
        ' Builds XPath text for XSL; RITVar is inserted verbatim, so it must be an XPath
        ' expression such as a variable reference. XPath division uses "div".
        Return "((" & RITVar & " - 200) div 10)"
    End Function

    Public Function LogitToRITXslText(ByVal LogitVar As String) As String
        Return "((" & LogitVar & " * 10) + 200.0)"
    End Function

    Public Function LogitToRIT(ByVal Logit As Decimal) As Decimal
        ' Example: logit -1.5 gives RIT 185.
        Return (Logit * 10) + 200
    End Function
    ''' <summary>
    ''' Create an array of AdaptiveItemData objects that represent all items that could be asked to the student
    ''' </summary>
    ''' <param name="resultGroup">Test's root result group</param>
    ''' <returns>Array of AdaptiveItemData objects</returns>
    ''' <remarks></remarks>
    Public Function BuildItemScoringArray(ByVal resultGroup As XmlElement) As ArrayList

        Dim alItems As ArrayList = New ArrayList
        BuildItemScoringArrayRecurse(resultGroup, alItems)
        ' Items are gathered in document and group order, so the list is sorted afterwards.
        alItems.Sort(New AdaptiveItemSort)
        Return alItems

    End Function
    ''' <summary>
    ''' The group's own items are collected before its child groups are walked, so the recursion
    ''' needs the Parent keys to form a tree.
    ''' </summary>
    Private Sub BuildItemScoringArrayRecurse(ByVal parentElement As XmlElement, ByVal alItems As ArrayList)
        ' Function used by BuildItemScoringArray to handle the recursion
        Dim strGroupKey As String = VELTADORUtility.GetAttributeValue(parentElement, "Key", "")
        ' The key is inserted between single quotes, so a group key containing an apostrophe
        ' breaks the query. Items qualify only with OT=4, PT and US absent or 0, and
        ' Complete=1.
        Dim itemList As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & strGroupKey & "' and @OT='4' and (not(@PT) or @PT=0) and (not(@US) or @US=0) and @Complete=1]")
        For Each entry As XmlElement In itemList
            ' Numeric attributes are converted with the current culture. Missing attributes
            ' fall back to the defaults shown, and any nonzero Correct value counts as
            ' correct.
            Dim adItem As New AdaptiveItemData() With {
                                                          .Correct = Convert.ToBoolean(JScriptToInt32(VELTADORUtility.GetAttributeValue(entry, "Correct", "0"))),
                                                          .Difficulty = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "Diff", "0")),
                                                          .Sequence = Convert.ToInt32(VELTADORUtility.GetAttributeValue(entry, "Seq", "0")),
                                                          .Strand = Convert.ToInt32(VELTADORUtility.GetAttributeValue(entry, "Strand", "0")),
                                                          .Discrimination = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "Dscrm", JScriptToString(0.5875440658049353))),
                                                          .GuessProbability = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "Guess", JScriptToString(0.0))),
                                                          .Score = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "RawScore", "0")),
                                                          .MaxScore = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "MXS", "1")),
                                                          .TotalSteps = Convert.ToInt32(VELTADORUtility.GetAttributeValue(entry, "RSC", "1"))
                                                          }
            If adItem.TotalSteps >= 1 Then
                ' Steps gets TotalSteps + 1 slots: slot 0 is fixed at 0 and slots 1..n come
                ' from RS1..RSn. Example: RSC=3 reads RS1, RS2, RS3. An RSC of 0 or less
                ' leaves Steps unallocated.
                ReDim adItem.Steps(adItem.TotalSteps)
                adItem.Steps(0) = 0
                For x As Integer = 1 To adItem.TotalSteps
                    adItem.Steps(x) = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(entry, "RS" & x, "0.0"))
                Next
            End If
            alItems.Add(adItem)
        Next
        Dim groupList As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strGroupKey & "']")

        For Each entry As XmlElement In groupList
            BuildItemScoringArrayRecurse(entry, alItems)
        Next

    End Sub


#Region "Logit function"


    Private Function EstimateAbilityNewtonRaphson(ByVal alItems As ArrayList, _
                                                  ByVal numDelivered As Integer, ByVal numCorrect As Decimal, ByVal startingAbility As Decimal, ByVal convertFromRIT As Boolean, _
                                                  ByRef standardError As Decimal, ByRef info As Decimal, ByRef likelihood As Decimal, _
                                                  ByVal selectionType As String, _
                                                  ByVal perfectScoreAdjustment As Decimal, ByVal minAbility As Decimal, ByVal maxAbility As Decimal) As Decimal


        ' The iteration limit is never lower than this value, so that smaller tests
        ' still get enough passes to converge
        Const minimumDivisor As Integer = 200

        ' Set the initial value for the loop
        EstimateAbilityNewtonRaphson = startingAbility

        Dim loops As Integer = 0
        Dim divisor As Integer = numDelivered
        Dim iterationStandardError As Decimal = 0
        Dim LastValue As Decimal

        ' The iteration cap is the larger of numDelivered and 200. Examples: 40 delivered
        ' allows 200 passes; 350 delivered allows 350.
        If divisor < minimumDivisor Then
            divisor = minimumDivisor
        End If
        Do
            LastValue = EstimateAbilityNewtonRaphson
            ' Each pass feeds the previous estimate back in. The loop runs at least once and
            ' stops when the change falls below 0.001 or the cap is reached; info holds the
            ' value from the last pass.
            EstimateAbilityNewtonRaphson = SetExpectedScoreAndVariance(alItems, numDelivered, numCorrect, EstimateAbilityNewtonRaphson, _
                                                                    convertFromRIT, iterationStandardError, info, selectionType, perfectScoreAdjustment, _
                                                                    minAbility, maxAbility)

            loops = loops + 1

        Loop While Math.Abs(LastValue - EstimateAbilityNewtonRaphson) >= 0.001 AndAlso loops < divisor

        standardError = iterationStandardError

    End Function


#End Region

End Module
