' Shared helpers for a storage layer that keeps tests and results as XML, plus the file, cache and
' upload plumbing around them. Most XML helpers work on a flat Result/Props list in which each
' Group or Item names its container through a Parent attribute equal to some Group's Key, so
' moving up or down the hierarchy means re-querying the owning document rather than following DOM
' parents. CreateResultXml runs test XML through a compiled XSLT fetched by GetCustomTransformXsl,
' keeps the output string in the request's web cache, then scales timing attributes and appends
' aliases. The Save/Get secure file pairs compress, encrypt with one of two module keys and hold a
' named mutex per path while touching disk, so a file must be read back with the pair that wrote
' it. State shared across calls is the lock-object table, the random generator and the cached
' remote-server flag.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Caching
Imports System.Xml
Imports System.Xml.Xsl

Imports System.Xml.XPath
Imports BRIDATOR.Data
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module VELTADORUtility

    Public Const COMPONENT_NAME As String = "VELTADORUtility"
    Public Const ITDASP_NAME As String = "veltador.aspx"
    Public Const ITDMEDIAASP_NAME As String = "itdmedia.aspx"

    'Error Numbers
    Public Const ERROR_OPEN As Integer = 1001
    Public Const ERROR_CLOSE As Integer = 1002

    'File IO Errors
    Public Const ERROR_READFAILED As Integer = 1101
    Public Const ERROR_WRITEFAILED As Integer = 1102
    Public Const ERROR_COPYFAILED As Integer = 1103
    Public Const ERROR_DELETEFAILED As Integer = 1104

    Public Const ERROR_RESOURCESIG As Integer = 2001

    Public Const ERROR_CONTAINERID As Integer = 3001

    Public Const ERROR_ADMINPASSWORD As Integer = 4001

    ''' <summary>
    ''' The values carry their own single quotes, so a caller that concatenates one into an XPath
    ''' predicate or query gets a quoted literal without adding quotes itself.
    ''' </summary>
    Public Const SURVEY_OBJECT_TYPE As String = "'5'"
    Public Const TUTORIAL_OBJECT_TYPE As String = "'6'"
    Public Const SCORABLE_ITEM_OBJECT_TYPE As String = "'4'"

    Public Const XMLFILEPREFIX As String = "_PublishTestXML_"
    Public Const CLASSIFICATIONXMLPREFEX As String = "_Classification_"

    Public Const BROWSER_INTERNET_EXPLORER As String = "Microsoft Internet Explorer"
    Public Const BROWSER_MAC_INTERNET_EXPLORER As String = "MAC Internet Explorer"
    Public Const BROWSER_NETSCAPE As String = "Netscape"
    Public Const BROWSER_MOZILLA As String = "Mozilla"

    Public Const COMPUTER_BASED_TEST_START As Short = 0
    Public Const PAPER_AND_PENCIL_START As Short = 1

    Public Const ANNOTATIONSTART_FILEEXTENSION As String = ".annotationstart"
    Public Const ANNOTATIONS_FILEEXTENSION As String = ".annotations"
    Public Const RESULT_FILEEXTENSION As String = ".result"
    Public Const EXAMINEE_FILEEXTENSION As String = ".examinee"
    Public Const EVENT_FILEEXTENSION As String = ".event"
    Public Const DIAGNOSTIC_FILEEXTENSION As String = ".diagnostics"
    Public Const REPORTINGGROUPS_FILEEXTENSION As String = ".groups"
    Public Const SURVEY_FILEEXTENSION As String = ".survey"
    Public Const SURVEYSUMMARY_FILEEXTENSION As String = ".surveysummary"
    Public Const ESSAY_FILEEXTENSION As String = ".essay"
    Public Const ACTIONS_FILEEXTENSION As String = ".actions"
    Public Const CUSTOMANSWERS_FILEEXTENSION As String = ".customans"
    Public Const BACKGROUNDSAVE_FILEEXTENSION As String = ".background"
    Public Const SCOREREPORT_FILEEXTENSION As String = ".report"
    Public Const DYNAMICTEST_FILEEXTENSION As String = ".dyntest"
    Public Const DYNAMICREPORT_FILEEXTENSION As String = ".dynreport"
    Public Const STARTS_FILEEXTENSION As String = ".starts"
    Public Const NOTES_FILEEXTENSION As String = ".notes"


    ''' <summary>
    ''' 120 minutes expressed in milliseconds (120 * 60 * 1000 = 7,200,000); GetSlidingExpiration
    ''' hands it to TimeSpan.FromMilliseconds as the sliding expiration for cached result XML and
    ''' compiled stylesheets.
    ''' </summary>
    Private Const SLIDING_EXPIRATION As Double = 120 * 60 * 1000

    ' Holds references to all the objects to be used for locking
    Private ReadOnly lockReferences As New Hashtable

    ' The default key for resource encryption
    Private ReadOnly rs_priv As Byte() = System.Text.Encoding.ASCII.GetBytes("RESOURCE_KEY_PLACEHOLDER")

    ' The default key for text encryption
    Private ReadOnly tx_priv As Byte() = System.Text.Encoding.ASCII.GetBytes("TEXT_KEY_PLACEHOLDER")

    ''' <summary>
    ''' Shared generator behind GetRandomIndex, ShuffleLongArray and RandomNumber.
    ''' </summary>
    Public rndGen As New CryptoRandom

    ''' <summary>
    ''' Tri-state cache of the REMOTE_SERVER setting: 0 means not read yet, 1 means set, -1 means
    ''' not set. It lives for the lifetime of the module, so the setting is read at most once.
    ''' </summary>
    Private mintRemoteServer As Integer = 0
    ''' <summary>
    ''' Reads the app setting on the first call only; afterwards the cached flag answers. Only the
    ''' exact ordinal text "1" counts as true, so "true", " 1" or a missing key all give False.
    ''' </summary>
    Public Function IsRemoteServer() As Boolean
        If mintRemoteServer = 0 Then
            Dim paramValue As String = ConfigurationManager.AppSettings.Item("REMOTE_SERVER")

            If Not String.IsNullOrEmpty(paramValue) AndAlso paramValue.Equals("1", StringComparison.Ordinal) Then
                mintRemoteServer = 1
            Else
                mintRemoteServer = -1
            End If
        End If

        Return (mintRemoteServer = 1)
    End Function

    Public Function GetSlidingExpiration() As Double
        Return SLIDING_EXPIRATION
    End Function

    ''' <summary>
    ''' Maps an item type name to its numeric code 1 through 25 with an exact string match. Essay
    ''' and EssaySelect share code 2, and any name not listed, including Nothing, falls back to 1,
    ''' the same code as MultipleChoice, so a misspelt type is indistinguishable from
    ''' MultipleChoice.
    ''' </summary>
    Public Function GetItemTypeValue(ByVal itemType As String) As Short

        Select Case itemType
            Case "MultipleChoice"
                GetItemTypeValue = 1
            Case "Essay", "EssaySelect"
                GetItemTypeValue = 2
            Case "InputFraction"
                GetItemTypeValue = 3
            Case "InputNumber"
                GetItemTypeValue = 4
            Case "InputText"
                GetItemTypeValue = 5
            Case "Matching"
                GetItemTypeValue = 6
            Case "Matrix"
                GetItemTypeValue = 7
            Case "OptionSelect"
                GetItemTypeValue = 8
            Case "PassageSelect"
                GetItemTypeValue = 9
            Case "PerformanceBased"
                GetItemTypeValue = 10
            Case "AudioCapture"
                GetItemTypeValue = 11
            Case "RemoteItem"
                GetItemTypeValue = 12
            Case "DragDrop"
                GetItemTypeValue = 13
            Case "BuildList"
                GetItemTypeValue = 14
            Case "ActiveScreen"
                GetItemTypeValue = 15
            Case "Programming"
                GetItemTypeValue = 16
            Case "HotArea"
                GetItemTypeValue = 17
            Case "ActiveArea"
                GetItemTypeValue = 18
            Case "Interlinear"
                GetItemTypeValue = 19
            Case "WordSelect"
                GetItemTypeValue = 20
            Case "GriddedResponse"
                GetItemTypeValue = 21
            Case "Sequencing"
                GetItemTypeValue = 22
            Case "Lab"
                GetItemTypeValue = 23
            Case "CustomItem"
                GetItemTypeValue = 24
            Case "CustomReview"
                GetItemTypeValue = 25
            Case Else
                GetItemTypeValue = 1
        End Select
    End Function

    ' Returns the installation directory
    ' theAssembly - Assembly
    Public Function GetAssemblyLocation(Optional ByVal theAssembly As System.Reflection.Assembly = Nothing) As String
        ' With shadow copying on, Assembly.Location points into the shadow-copy cache, so the
        ' CodeBase file URI is turned into a local path instead; that gives the file actually
        ' deployed, which is what the cache dependencies built from this value need to watch for
        ' changes.
        Dim sandboxedUri As Uri
        Dim intermediateUri As String
        If theAssembly Is Nothing Then
            theAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If
        If AppDomain.CurrentDomain.ShadowCopyFiles Then
            intermediateUri = theAssembly.CodeBase
            sandboxedUri = New Uri(intermediateUri)
            Return sandboxedUri.LocalPath
        Else
            Return theAssembly.Location
        End If
    End Function

    Public Function GetAssemblyDirectory(Optional ByVal theAssembly As System.Reflection.Assembly = Nothing) As String
        ' Directory part of GetAssemblyLocation; with no argument it describes the executing
        ' assembly.
        Return Path.GetDirectoryName(VELTADORUtility.GetAssemblyLocation(theAssembly))
    End Function

    ' Trims off null characters
    Public Function TrimNull(ByVal strOriginal As String) As String
        Dim intNull As Integer

        ' Cuts the string at the first NUL character and then trims whitespace from what remains,
        ' e.g. "abc  " + NUL + "xyz" gives "abc". A Nothing argument throws because IndexOf is
        ' called on it.
        intNull = strOriginal.IndexOf(Convert.ToChar(0).ToString, StringComparison.Ordinal)
        If intNull >= 0 Then
            Return strOriginal.Substring(0, intNull).Trim()
        Else
            Return strOriginal.Trim()
        End If
    End Function

    ' Splits a urid into its 3 components
    ' URID - URID of resource
    ' Version - Version number of resource
    ' ContainerID - Container holding resource
    ' ResourceID - Physical resource ID
    ' QueryString - Resource QueryString
    Public Sub SplitURID(ByVal URID As String, ByRef ContainerID As String, ByRef Version As Short, ByRef ResourceID As String, Optional ByRef QueryString As String = "")
        Dim intSlash As Integer

        ' Backslashes are normalised first, so "C1\res/a.xml?x=1" becomes "C1/res/a.xml?x=1" and
        ' splits at the first slash into ContainerID "C1", ResourceID "res/a.xml" and QueryString
        ' "x=1".
        URID = URID.Replace("\", "/")
        intSlash = URID.IndexOf("/", StringComparison.Ordinal)

        ' A slash at position 0 or no slash at all (IndexOf returns -1) both fail this test and
        ' throw, so every accepted URID has a non-empty container part. "C1/" is accepted and
        ' yields an empty ResourceID.
        If intSlash > 0 AndAlso intSlash < URID.Length Then
            ContainerID = URID.Substring(0, intSlash)
            Dim resourceAndQuery As String = URID.Substring(intSlash + 1)
            Dim posQuestion As Integer = resourceAndQuery.IndexOf("?", StringComparison.Ordinal)
            ' Without a '?', QueryString is left untouched, so the caller's ByRef variable keeps
            ' whatever it held before the call.
            If posQuestion < 0 Then
                ResourceID = resourceAndQuery
            Else
                ResourceID = resourceAndQuery.Substring(0, posQuestion)
                QueryString = resourceAndQuery.Substring(posQuestion + 1)
            End If
            ' Version is set to 0 whatever the URID contains; no version text is parsed out of it.
            Version = 0
        Else
            Throw New Exception("Incorrectly formatted URID. (URID='" & URID & "').")
        End If
    End Sub

    ' Splits a urid into its 2 components
    ' URID - URID of resource
    ' ContainerID - Container holding resource
    ' ResourceID - Physical resource ID
    ' QueryString - Resource QueryString
    Public Sub SplitURID(ByVal URID As String, ByRef ContainerID As String, ByRef ResourceID As String, Optional ByRef QueryString As String = "")
        ' Same split as the four-part overload; the version it produces is discarded.
        Dim Version As Short = 0

        Call VELTADORUtility.SplitURID(URID, ContainerID, Version, ResourceID, QueryString)

    End Sub

    ' Recursively searches inherited nodes until the specified value is encountered.
    Public Function GetInheritedElement(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strPropertyValue As String, Optional ByVal blnIsNumeric As Boolean = False, Optional ByVal blnCaseInSensitive As Boolean = False) As XmlElement
        ' Unlike GetSelfOrInheritedElement, the element passed in is never tested: each pass first
        ' moves to the parent Group via GetParentElement and then compares. The loop ends on a
        ' match or when no parent exists, in which case Nothing is returned. Because
        ' GetAttributeValue returns "" for a missing attribute, an empty strPropertyValue matches
        ' the first ancestor lacking the attribute.
        Dim strValue As String
        While Not objElement Is Nothing
            objElement = VELTADORUtility.GetParentElement(objElement)
            strValue = VELTADORUtility.GetAttributeValue(objElement, strPropertyName, "")
            ' Numeric mode compares as invariant-culture doubles, so "2" matches "2.0"; an
            ' ancestor whose value or the sought value does not parse is skipped rather than
            ' compared as text.
            If blnIsNumeric Then
                If Not VELTADORUtility.IsStringNumeric(strValue) Then
                    Continue While
                End If

                If Not VELTADORUtility.IsStringNumeric(strPropertyValue) Then
                    Continue While
                End If

                If Convert.ToDouble(strValue, CultureInfo.InvariantCulture) <> Convert.ToDouble(strPropertyValue, CultureInfo.InvariantCulture) Then
                    Continue While
                End If

                ' Reached only when both values parsed and were equal.
                Exit While
            Else
                ' Text comparison is ordinal; the default, case-sensitive, treats "abc" and "ABC"
                ' as different.
                If blnCaseInSensitive Then
                    If String.Compare(strValue, strPropertyValue, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Exit While
                    End If
                Else
                    If String.Compare(strValue, strPropertyValue, StringComparison.Ordinal) = 0 Then
                        Exit While
                    End If
                End If
            End If
        End While

        Return objElement
    End Function

    ' Recursively searches inherited nodes until the specified value is encountered.
    Public Function GetSelfOrInheritedElement(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strPropertyValue As String, Optional ByVal blnIsNumeric As Boolean = False, Optional ByVal blnCaseInSensitive As Boolean = False) As XmlElement
        ' Same rules as GetInheritedElement except that the starting element is tested before any
        ' parent, so a match on the element itself returns it.
        Dim strValue As String
        While Not objElement Is Nothing
            strValue = VELTADORUtility.GetAttributeValue(objElement, strPropertyName, "")
            If blnIsNumeric Then
                If VELTADORUtility.IsStringNumeric(strValue) Then
                    If VELTADORUtility.IsStringNumeric(strPropertyValue) Then
                        If Convert.ToDouble(strValue, CultureInfo.InvariantCulture) = Convert.ToDouble(strPropertyValue, CultureInfo.InvariantCulture) Then
                            Exit While
                        End If
                    End If
                End If
            Else
                If blnCaseInSensitive Then
                    If String.Compare(strValue, strPropertyValue, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Exit While
                    End If
                Else

                    If String.Compare(strValue, strPropertyValue, StringComparison.Ordinal) = 0 Then
                        Exit While
                    End If
                End If
            End If

            ' Climbing happens after the test, so the loop returns Nothing once the topmost Group
            ' has been checked without a match.
            objElement = VELTADORUtility.GetParentElement(objElement)
        End While

        Return objElement
    End Function

    ' This method gets the section element that the given element resides in
    Public Function GetSectionElement(ByVal objElement As XmlElement) As XmlElement
        ' Climbs from the element itself through Parent links until an element with OT equal to
        ' "2" is found; a missing or empty OT reads as "0" and is passed over. Returns Nothing
        ' when no ancestor qualifies.
        Dim objReturnElement As XmlElement

        objReturnElement = objElement
        While Not objReturnElement Is Nothing AndAlso Not VELTADORUtility.GetAttributeValue(objReturnElement, "OT", "0").Equals("2", StringComparison.Ordinal)
            objReturnElement = VELTADORUtility.GetParentElement(objReturnElement)
        End While

        Return objReturnElement
    End Function

    ' Gets the Attribute from the Element
    Public Function GetAttributeValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, Optional ByVal DefaultValue As String = "") As String
        ' An attribute that exists with an empty value is treated the same as a missing one and
        ' yields DefaultValue; a Nothing element also yields DefaultValue.
        Dim propertyNode As XmlAttribute

        If Not objElement Is Nothing Then
            propertyNode = objElement.GetAttributeNode(strPropertyName)
            If Not propertyNode Is Nothing Then
                If propertyNode.Value.Length <> 0 Then
                    Return propertyNode.Value
                End If
            End If
        End If

        Return DefaultValue
    End Function

    ' Gets the Updateable Test Attribute
    Public Function GetUpdateableTestAttribute(ByVal resultElement As XmlElement, ByVal testElement As XmlElement, ByVal propertyName As String, Optional ByVal defaultValue As String = "") As String
        ' The result element overrides the test element. Unlike GetAttributeValue, an attribute
        ' present with an empty value counts as set: a result element carrying Foo="" returns ""
        ' even if the test element has Foo="5". Only when neither element has the attribute is
        ' defaultValue used.
        Dim returnValue As String = Nothing

        If Not resultElement Is Nothing Then
            Dim propertyNode As XmlAttribute = resultElement.GetAttributeNode(propertyName)
            If Not propertyNode Is Nothing Then
                returnValue = propertyNode.Value
            End If
        End If

        If returnValue Is Nothing AndAlso Not testElement Is Nothing Then
            Dim propertyNode As XmlAttribute = testElement.GetAttributeNode(propertyName)
            If Not propertyNode Is Nothing Then
                returnValue = propertyNode.Value
            End If
        End If

        If returnValue Is Nothing Then
            returnValue = defaultValue
        End If

        Return returnValue
    End Function

    ' Returns the value of the specified property
    ' objElement - XmlElement containing the property
    ' strPropertyName - Name of property
    ' DefaultValue - Default value if the property is not found
    Public Function GetElementValue(ByVal objParent As XmlElement, ByVal strPropertyName As String, Optional ByVal DefaultValue As String = "") As String
        ' strPropertyName is an XPath evaluated relative to objParent and the first match is used;
        ' empty inner text falls back to DefaultValue. The CType cast throws if the expression
        ' selects a node that is not an element, such as an attribute.
        Dim objPropertyNode As XmlElement = Nothing

        If Not objParent Is Nothing Then
            objPropertyNode = CType(objParent.SelectSingleNode(strPropertyName), XmlElement)
            If Not objPropertyNode Is Nothing Then
                If objPropertyNode.InnerText.Length <> 0 Then
                    Return objPropertyNode.InnerText
                End If
            End If
        End If

        Return DefaultValue
    End Function

    ' Gets an Attribute from the Element taking the LanguageCode into account
    Public Function GetAttributeValueByLanguageCode(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strLanguageCode As String, Optional ByVal DefaultValue As String = "") As String
        ' Looks for the name with the language code appended first, e.g. "Title" and "FRA" give
        ' "TitleFRA", then the plain name.
        Dim propertyNode As XmlAttribute

        If Not objElement Is Nothing Then
            ' First check if there is an attribute with an aliased language
            propertyNode = objElement.GetAttributeNode(strPropertyName & strLanguageCode)
            ' The fallback to the plain attribute happens only when the language attribute is
            ' absent; if it exists but is empty, the result is DefaultValue and the plain
            ' attribute is not consulted.
            If propertyNode Is Nothing Then
                ' If not, just get the regular attribute
                propertyNode = objElement.GetAttributeNode(strPropertyName)
            End If

            If Not propertyNode Is Nothing Then
                If propertyNode.Value.Length <> 0 Then
                    Return propertyNode.Value
                End If
            End If
        End If

        Return DefaultValue
    End Function

    ' Gets a Language Attribute from the Element
    Public Function GetLanguageAttributeValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, Optional ByVal DefaultValue As String = "", Optional ByVal objStorage As IStorage = Nothing, Optional ByVal strLanguage As String = "ENU") As String
        ' A value beginning with "urid:" (any case) is an indirection: the text after those five
        ' characters is passed to the storage's GetString in the requested language, e.g.
        ' "urid:C1/strings" looks up "C1/strings". DefaultValue goes through the same check, so a
        ' default written as a urid is resolved too. Without a storage object such values resolve
        ' to an empty string, not to DefaultValue.
        Dim attributeValue As String = GetAttributeValue(objElement, strPropertyName, DefaultValue)

        If attributeValue.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
            Dim urid As String = attributeValue.Substring(5)
            If Not objStorage Is Nothing Then
                Return objStorage.GetString(urid, strLanguage)
            Else
                Return String.Empty
            End If
        Else
            Return attributeValue
        End If
    End Function

    ' Gets a Property from the XmlObject
    Public Function GetPropertyValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, Optional ByVal DefaultValue As String = "", Optional ByVal CacheProperty As Boolean = False) As String
        ' Reads the text of the Properties/<name> child; empty text or a missing element returns
        ' DefaultValue.
        Dim objPropertyNode As XmlElement
        If Not objElement Is Nothing Then
            objPropertyNode = CType(objElement.SelectSingleNode("Properties/" & strPropertyName), XmlElement)
            If Not objPropertyNode Is Nothing Then
                If objPropertyNode.InnerText Is Nothing = False AndAlso objPropertyNode.InnerText.Length <> 0 Then
                    Return objPropertyNode.InnerText
                End If
            End If
        End If

        Return DefaultValue
    End Function

    ' Sets a Property on an XmlObject (Only use when a child Property already exists!)
    Public Sub SetPropertyValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strValue As String)
        ' Creates the Properties container and the property element when either is missing, so it
        ' works for new properties as well as existing ones. New elements come from the owner
        ' document and are appended after existing children.
        Dim objPropertyNode As XmlElement
        Dim objPropertiesNode As XmlElement

        If Not objElement Is Nothing Then
            objPropertyNode = CType(objElement.SelectSingleNode("Properties/" & strPropertyName), XmlElement)
            If objPropertyNode Is Nothing Then
                objPropertiesNode = CType(objElement.SelectSingleNode("Properties"), XmlElement)
                If objPropertiesNode Is Nothing Then
                    objPropertiesNode = objElement.OwnerDocument.CreateElement("Properties")

                    ' AppendChild returns the node it added, which is kept so the new property
                    ' goes under this Properties element.
                    objPropertiesNode = CType(objElement.AppendChild(objPropertiesNode), XmlElement)
                End If

                objPropertyNode = objElement.OwnerDocument.CreateElement(strPropertyName)
                objPropertiesNode.AppendChild(objPropertyNode)
            End If
            objPropertyNode.InnerText = strValue
        End If
    End Sub

    ' Deletes an Attribute from an XmlObject
    Public Sub DeleteAttribute(ByVal objElement As XmlElement, ByVal propertyName As String)
        ' A missing attribute makes this a no-op; a Nothing element throws.
        Dim attribute As XmlAttribute = objElement.GetAttributeNode(propertyName)
        If Not attribute Is Nothing Then
            objElement.RemoveAttributeNode(attribute)
        End If
    End Sub

    ' Sets an attribute on an XmlObject
    Public Sub SetAttributeValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strValue As String)
        ' Reuses an existing attribute so its position among the element's attributes is kept;
        ' only a missing one is created and added.
        Dim objAttribute As XmlAttribute
        objAttribute = objElement.GetAttributeNode(strPropertyName)

        If objAttribute Is Nothing Then
            objAttribute = objElement.OwnerDocument.CreateAttribute(strPropertyName)
            objElement.SetAttributeNode(objAttribute)
        End If

        objAttribute.Value = strValue
    End Sub

    ' Removes an Attribute from an Element
    ' This method should be used by Unserializers to remove non-public properties from the xml
    ' before passing that xml to the object's Create method.
    Public Sub RemoveAttribute(ByVal element As XmlElement, ByVal attributeName As String)
        ' Same behaviour as DeleteAttribute: nothing happens when the attribute is absent.
        Dim attribute As XmlAttribute = element.GetAttributeNode(attributeName)
        If Not attribute Is Nothing Then
            element.RemoveAttributeNode(attribute)
        End If
    End Sub

    ' Sets the value of an element's child element.
    Public Sub SetElementValue(ByVal objParent As XmlElement, ByVal strPropertyName As String, ByVal strValue As String)
        ' The lookup uses strPropertyName as an XPath, but creation uses it as an element name, so
        ' only a plain child name can be created; a path such as "a/b" works when it already
        ' exists but makes CreateElement throw when it does not.
        Dim result As XmlElement = CType(objParent.SelectSingleNode(strPropertyName), XmlElement)
        If result Is Nothing Then
            result = objParent.OwnerDocument.CreateElement(strPropertyName)
            objParent.AppendChild(result)
        End If

        result.InnerText = strValue
    End Sub

    ' Creates a child element with the specified value.
    Public Sub AddProperty(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strValue As String)
        Dim objPropertyNode As XmlElement

        ' Always appends a new element, so calling it twice with one name leaves two children of
        ' that name. The element must already have a Properties child; otherwise SelectSingleNode
        ' returns Nothing and AppendChild fails.
        objPropertyNode = objElement.OwnerDocument.CreateElement(strPropertyName)
        objElement.SelectSingleNode("Properties").AppendChild(objPropertyNode)
        objPropertyNode.InnerText = strValue
    End Sub

    ' Cascaded changes for grouping information
    Public Sub SetCascadingAttribute(ByVal objElement As XmlElement, ByVal strAttributeName As String, ByVal strValue As String)
        ' Sets the attribute on the element and, when the element is a Group, on every element in
        ' Result/Props whose Parent equals the group's Key, recursing into subgroups. For a group
        ' G1 holding item I1 and subgroup G2 holding I2, all four end up with the value. Non-Group
        ' elements are changed alone.
        If objElement Is Nothing = False Then
            VELTADORUtility.SetAttributeValue(objElement, strAttributeName, strValue)
            If objElement.Name.Equals("Group", StringComparison.Ordinal) Then
                Dim objElementNodeList As XmlNodeList = objElement.OwnerDocument.SelectNodes("Result/Props/*[@Parent = '" & objElement.GetAttribute("Key") & "']")
                If objElementNodeList Is Nothing = False Then
                    For Each objElementNode As XmlElement In objElementNodeList
                        VELTADORUtility.SetCascadingAttribute(objElementNode, strAttributeName, strValue)
                    Next objElementNode
                End If
            End If
        End If
    End Sub

    ' Recursively searches parent nodes until the specified value is encountered
    ' The element node that is returned is the element in the hierarchy that the returned value is found in
    Public Function GetElementWithInheritedAttributeValue(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal strValue As String, Optional ByVal blnIsNumeric As Boolean = False, Optional ByVal blnIsCaseSensitive As Boolean = False) As XmlElement
        ' Tests the element itself and then each parent Group, returning the first whose non-empty
        ' attribute matches. In numeric mode a failed numeric comparison still falls through to
        ' the text comparison below, so numeric mode accepts either an equal number ("2" vs "2.0")
        ' or equal text. Text comparison defaults to case-insensitive here, the opposite default
        ' from GetInheritedElement.
        Dim objReturnElement As XmlElement

        If Not objElement Is Nothing Then
            Dim attributeNode As XmlAttribute = objElement.GetAttributeNode(strPropertyName)
            If Not attributeNode Is Nothing AndAlso attributeNode.Value.Length <> 0 Then
                If blnIsNumeric Then
                    If VELTADORUtility.IsStringNumeric(attributeNode.Value) Then
                        If VELTADORUtility.IsStringNumeric(strValue) Then
                            If Convert.ToDouble(strValue, CultureInfo.InvariantCulture) = Convert.ToDouble(attributeNode.Value, CultureInfo.InvariantCulture) Then
                                Return objElement
                            End If
                        End If
                    End If
                End If

                If blnIsCaseSensitive Then
                    If String.Compare(attributeNode.Value, strValue, StringComparison.Ordinal) = 0 Then
                        Return objElement
                    End If
                Else
                    If String.Compare(attributeNode.Value, strValue, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return objElement
                    End If
                End If
            End If

            ' Recursion depth equals the number of Group levels above the element; the call on a
            ' Nothing parent ends it with Nothing.
            objReturnElement = VELTADORUtility.GetElementWithInheritedAttributeValue(VELTADORUtility.GetParentElement(objElement), strPropertyName, strValue, blnIsNumeric, blnIsCaseSensitive)
        Else
            objReturnElement = Nothing
        End If

        Return objReturnElement
    End Function

    ' Recursively searches parent nodes until an attribute is found that has a value
    Public Function GetElementWithInheritedNotBlankAttribute(ByVal objElement As XmlElement, ByVal strPropertyName As String) As XmlElement
        ' Returns the nearest element, starting with the one given, whose attribute exists and is
        ' non-empty; empty values are climbed past.
        Dim objReturnElement As XmlElement

        If Not objElement Is Nothing Then
            ' Get the Attribute Node
            Dim attributeNode As XmlAttribute = objElement.GetAttributeNode(strPropertyName)

            ' Check if the node exists and has a value
            If Not attributeNode Is Nothing AndAlso Not String.IsNullOrEmpty(attributeNode.Value) Then
                objReturnElement = objElement
            Else
                objReturnElement = VELTADORUtility.GetElementWithInheritedNotBlankAttribute(VELTADORUtility.GetParentElement(objElement), strPropertyName)
            End If
        Else
            objReturnElement = Nothing
        End If

        Return objReturnElement
    End Function

    ' Recursively searches parent nodes until an attribute is found
    Public Function GetElementWithInheritedAttribute(ByVal objElement As XmlElement, ByVal strPropertyName As String) As XmlElement
        ' Presence alone stops the climb: an attribute with an empty value still makes its element
        ' the answer.
        Dim objReturnElement As XmlElement

        If Not objElement Is Nothing Then
            If Not objElement.GetAttributeNode(strPropertyName) Is Nothing Then
                objReturnElement = objElement
            Else
                objReturnElement = VELTADORUtility.GetElementWithInheritedAttribute(VELTADORUtility.GetParentElement(objElement), strPropertyName)
            End If
        Else
            objReturnElement = Nothing
        End If

        Return objReturnElement
    End Function

    ''' <summary>
    ''' Distinguishes absence from emptiness: Nothing when no element up the chain has the
    ''' attribute, "" when the nearest one has it with an empty value.
    ''' </summary>
    Public Function GetNullableInheritedAttribute(ByVal objElement As XmlElement, ByVal strPropertyName As String) As String
        Dim objElementWithAttribute As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(objElement, strPropertyName)

        If Not objElementWithAttribute Is Nothing Then
            Return VELTADORUtility.GetAttributeValue(objElementWithAttribute, strPropertyName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetNullableInheritedAttribute but returns "" for absence too. The nearest
    ''' attribute wins even when empty, so an ancestor's non-empty value is not reached;
    ''' GetInheritedNotBlankAttribute skips empties instead.
    ''' </summary>
    Public Function GetInheritedAttribute(ByVal objElement As XmlElement, ByVal strPropertyName As String) As String
        Dim objElementWithAttribute As XmlElement = VELTADORUtility.GetElementWithInheritedAttribute(objElement, strPropertyName)

        If Not objElementWithAttribute Is Nothing Then
            Return VELTADORUtility.GetAttributeValue(objElementWithAttribute, strPropertyName)
        Else
            Return ""
        End If
    End Function

    ' Recursively searches parent nodes until an attribute is found with a value
    Public Function GetInheritedNotBlankAttribute(ByVal objElement As XmlElement, ByVal strPropertyName As String) As String
        ' Returns the nearest non-empty value along the Parent chain, or "" when there is none.
        Dim objElementWithAttribute As XmlElement

        objElementWithAttribute = VELTADORUtility.GetElementWithInheritedNotBlankAttribute(objElement, strPropertyName)

        If Not objElementWithAttribute Is Nothing Then
            Return VELTADORUtility.GetAttributeValue(objElementWithAttribute, strPropertyName)
        Else
            Return ""
        End If
    End Function

    Private Function SumRawScores(ByVal objParent As XmlElement) As Double
        Dim objSubGroups As XmlNodeList
        Dim objSubGroup As XmlElement
        Dim objElements As XmlNodeList
        Dim objElement As XmlElement
        Dim dblReturnValue As Double = 0.0
        Dim strKey As String

        strKey = VELTADORUtility.GetAttributeValue(objParent, "Key")
        objElements = objParent.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & strKey & "']")
        If Not objElements Is Nothing Then
            For Each objElement In objElements
                dblReturnValue += Convert.ToDouble(VELTADORUtility.GetAttributeValue(objElement, "RawScore", "0"), CultureInfo.InvariantCulture)
            Next objElement
        End If

        objSubGroups = objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")
        If Not objSubGroups Is Nothing Then
            For Each objSubGroup In objSubGroups
                dblReturnValue += SumRawScores(objSubGroup)
            Next objSubGroup
        End If

        Return dblReturnValue
    End Function

    Public Sub SwapLongValue(ByRef lngVal1 As Integer, ByRef lngVal2 As Integer)
        Dim lngTemp As Integer

        lngTemp = lngVal1
        lngVal1 = lngVal2
        lngVal2 = lngTemp
    End Sub

    ''' <summary>
    ''' Passes lngHigh + 1 to Next, so the caller's high bound is meant to be reachable; callers
    ''' give both bounds inclusively.
    ''' </summary>
    Public Function GetRandomIndex(ByVal lngLow As Integer, ByVal lngHigh As Integer) As Integer
        Return rndGen.Next(lngLow, (lngHigh + 1))
    End Function

    ''' <summary>
    ''' Shuffles from the back: for each index from lngLast down to lngFirst + 1, the slot is
    ''' swapped with one chosen from lngFirst to that index (Fisher-Yates). For bounds 0..3 the
    ''' draws are from 0..3, then 0..2, then 0..1. Values outside the range are untouched.
    ''' </summary>
    Public Sub ShuffleLongArray(ByRef lngArray() As Integer, Optional ByRef lngFirst As Integer = -1, Optional ByRef lngLast As Integer = -1)
        Dim lngIndex As Integer
        Dim lngRandomIndex As Integer

        ' Set default values
        If lngFirst < 0 Then
            lngFirst = lngArray.GetLowerBound(0)
        End If

        If lngLast < 0 Then
            lngLast = lngArray.GetUpperBound(0)
        End If

        For lngIndex = lngLast To (lngFirst + 1) Step -1
            lngRandomIndex = GetRandomIndex(lngFirst, lngIndex)
            ' Swap values
            SwapLongValue(lngArray(lngIndex), lngArray(lngRandomIndex))
        Next lngIndex
    End Sub

    ''' <summary>
    ''' Returns strExpression unchanged, so callers get exactly the XPath text they pass.
    ''' </summary>
    Public Function GetXPathExpression(ByVal strCachedName As String, ByVal strExpression As String, ByVal objNav As XPathNavigator) As String

        Return strExpression

    End Function

    ''' <summary>
    ''' Produces the result document for a test. A cache key is built only for eligible requests; on
    ''' a hit the cached XML string is parsed, otherwise the TransformResult stylesheet runs with a
    ''' ResultTransformObject as extension object and its output string is cached. Timing attributes
    ''' are then scaled by the time and break factors and aliases are appended. The cache holds a
    ''' string rather than a document, so the scaling and alias steps change only this call's copy.
    ''' </summary>
    Public Sub CreateResultXml(ByVal objXMLTest As XPathNavigator, ByRef objXMLResult As XmlDocument, ByVal objStorage As IStorage, ByVal strURID As String, ByVal strLanguage As String, ByVal strExcludedItems As String, ByVal dblTimeFactor As Double, ByVal dblBreakFactor As Double, ByVal blnDisableRandom As Boolean, ByVal objAliases As XPathNavigator, ByVal TestOptions As Long, ByVal CandidateID As Long, ByVal TestOverrides As Long, ByVal FormID As Long, ByVal EventID As Long, ByVal mappingXml As XmlDocument, ByVal lastSeq As Integer, ByVal lastOverallSeq As Integer, ByVal TimingDefaults As String)
        Dim webCache As Cache = Nothing
        Dim strResultXmlCache As String = Nothing
        Dim keyString As String = String.Empty
        Dim strContainerID As String = String.Empty
        Dim intVersion As Short
        Dim argItemID As String = String.Empty


        ' Convert.ToInt32(True) is -1 in this language's conversions and 1 in others; Abs makes it
        ' 1 either way, so forceRandomize is 1 exactly when blnDisableRandom is True and 0
        ' otherwise.
        Dim forceRandomize As Integer = Math.Abs(Convert.ToInt32(blnDisableRandom))

        ' With excluded items, or no URID, keyString stays empty and the transform runs every time
        ' with nothing cached.
        If Not strURID Is Nothing AndAlso String.IsNullOrEmpty(strExcludedItems) Then
            ' Caching is attempted when forcing, when the test root has a ResultCache attribute,
            ' or when it lacks a NonSequential attribute.
            If forceRandomize = 1 OrElse Not objXMLTest.SelectSingleNode("Result/@ResultCache") Is Nothing OrElse objXMLTest.SelectSingleNode("Result/@NonSequential") Is Nothing Then
                Dim urid As String = strURID
                Dim query As String = String.Empty
                ' Throws if the URID has no container separator; only the container part is used
                ' in the key.
                SplitURID(urid, strContainerID, intVersion, argItemID, query)
                If Not strContainerID Is Nothing Then
                    Dim proctorOptions As Long = 0
                    Dim proctorMode As Boolean = False

                    If (Not strLanguage Is Nothing) AndAlso (strLanguage.Length <> 0) Then
                        ' Key layout is ProgramID|FormID|container|RESULTXML|language,
                        ' upper-cased; program 7, form 42, container "C1" and language "fra" give
                        ' "7|42|C1|RESULTXML|FRA". A missing language uses ENU.
                        keyString = String.Format("{0}|{1}|{2}|RESULTXML|{3}", objStorage.ProgramID.ToString(), FormID.ToString(), strContainerID, strLanguage).ToUpperInvariant
                    Else
                        keyString = String.Format("{0}|{1}|{2}|RESULTXML|ENU", objStorage.ProgramID.ToString(), FormID.ToString(), strContainerID).ToUpperInvariant
                    End If

                    If forceRandomize = 1 Then
                        ' Forced output gets its own key so it never shares an entry with the
                        ' normal variant.
                        keyString = keyString.Replace("|RESULTXML|", "|FORCEDRESULTXML|").ToUpperInvariant
                    End If

                    ' Proctoring makes the output depend on option bits, so those bits join the
                    ' key. If any item carries ProctorMode, bit 262144 of TestOptions is kept; bit
                    ' 256 is added whenever set. TestOptions 262400 with a ProctorMode item gives
                    ' the suffix "|262400"; TestOptions 256 without one gives "|256".
                    If Not objXMLTest.SelectSingleNode("Result/Props/Item[@ProctorMode]") Is Nothing Then
                        proctorOptions = TestOptions And 262144
                        proctorMode = True
                    End If

                    If (TestOptions And 256) = 256 Then
                        proctorOptions = proctorOptions Or 256
                        proctorMode = True
                    End If

                    If proctorMode Then
                        keyString = keyString & "|" & proctorOptions.ToString()
                    End If
                End If
            End If
        End If

        ' Outside an HTTP request GetCache returns Nothing and both the lookup and the insert are
        ' skipped.
        webCache = GetCache(False)
        If Not webCache Is Nothing AndAlso keyString.Length <> 0 Then
            strResultXmlCache = CStr(webCache.Item(keyString))
        End If

        If Not strResultXmlCache Is Nothing Then
            objXMLResult = New XmlDocument
            objXMLResult.LoadXml(strResultXmlCache)
        Else
            ' The compiled stylesheet comes from GetCustomTransformXsl, which keeps it in the same
            ' cache.
            Dim objResultXsl As System.Xml.Xsl.XslCompiledTransform = VELTADORUtility.GetResultTransformXsl(objStorage)
            Dim objTransformObject As ResultTransformObject = New ResultTransformObject(strExcludedItems, forceRandomize, "", strURID, TestOptions, CandidateID, objStorage, TestOverrides, FormID, EventID, mappingXml, TimingDefaults)
            ' The extension object's sequence counters are seeded from the caller's last values
            ' before the transform runs.
            objTransformObject.setSequence(lastSeq)
            objTransformObject.setOverallSequence(lastOverallSeq)

            Dim objArgs As XsltArgumentList = New XsltArgumentList()
            ' XsltArgumentList routes extension-function calls in the urn:user-objects namespace
            ' to objTransformObject's methods.
            objArgs.AddExtensionObject("urn:user-objects", objTransformObject)
            Dim objSW As StringWriter = New StringWriter()

            ' Transform the Test XML into the Result XML
            objResultXsl.Transform(objXMLTest, objArgs, objSW)

            objXMLResult = New XmlDocument()
            strResultXmlCache = objSW.ToString()
            objXMLResult.LoadXml(strResultXmlCache)

            If Not webCache Is Nothing AndAlso keyString.Length <> 0 Then
                ' The entry depends on the container's resource location and on the assembly file,
                ' so changing either evicts it; it also lapses after the two-hour sliding window.
                ' NotRemovable keeps it from being dropped under memory pressure.
                webCache.Insert(keyString, strResultXmlCache, New CacheDependency(New String() {objStorage.GetResourceLocation(strContainerID), GetAssemblyLocation()}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration()), CacheItemPriority.NotRemovable, New CacheItemRemovedCallback(AddressOf RemovedCallback))
            End If
        End If

        'Adjust Time Attributes
        If dblTimeFactor <= 0 Then
            dblTimeFactor = 1
        End If

        If dblTimeFactor <> 1 Then
            ' Scales TimeRemaining, MaxTime, MCT and CTR on every Group and Item except those with
            ' ITM equal to 1, rounding halves away from zero: MaxTime 90000 at factor 1.5 becomes
            ' 135000, and 1001 at 0.5 becomes 501. A non-numeric value makes the conversion throw.
            For Each attr As XmlAttribute In objXMLResult.SelectNodes("Result/Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1)]/@*[name()='TimeRemaining' or name()='MaxTime' or name()='MCT' or name()='CTR']")
                attr.Value = Convert.ToInt64(Math.Round(Convert.ToDouble(attr.Value, CultureInfo.InvariantCulture) * dblTimeFactor, 0, MidpointRounding.AwayFromZero), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
            Next

            ' MinTime is scaled only when the factor shrinks times, so extra time never raises a
            ' minimum.
            If dblTimeFactor > 0 AndAlso dblTimeFactor < 1 Then
                For Each attr As XmlAttribute In objXMLResult.SelectNodes("Result/Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1)]/@*[name()='MinTime']")
                    attr.Value = Convert.ToInt64(Math.Round(Convert.ToDouble(attr.Value, CultureInfo.InvariantCulture) * dblTimeFactor, 0, MidpointRounding.AwayFromZero), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                Next
            End If
        End If ' dblTimeFactor <> 1

        'Adjust Break Time
        If dblBreakFactor <= 0 Then
            ' Same guard as the time factor: zero or negative means no change.
            dblBreakFactor = 1
        End If

        If dblBreakFactor <> 1 Then
            ' Applies to the same four attributes after the time factor, so the two compound with
            ' rounding after each: MaxTime 60000 with time factor 1.5 and break factor 2 becomes
            ' 90000, then 180000.
            For Each attr As XmlAttribute In objXMLResult.SelectNodes("Result/Props/*[(self::Group or self::Item) and (not(@ITM) or @ITM != 1)]/@*[name()='TimeRemaining' or name()='MaxTime' or name()='MCT' or name()='CTR']")
                attr.Value = Convert.ToInt64(Math.Round(Convert.ToDouble(attr.Value, CultureInfo.InvariantCulture) * dblBreakFactor, 0, MidpointRounding.AwayFromZero), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
            Next
        End If


        'Handle Aliases
        If Not objAliases Is Nothing Then
            ' Every Alias node under objAliases becomes an Alias element with the same attributes
            ' inside a new Aliases element appended to the root; the Aliases element is added even
            ' when no Alias nodes are found.
            Dim objAliasIterator As XPathNodeIterator
            objAliasIterator = objAliases.Select(VELTADORUtility.GetXPathExpression("Alias_XPR", "Alias", objAliases))
            ' Add Alias to the Root Element
            Dim objAliasesElement As XmlElement
            objAliasesElement = objXMLResult.CreateElement("Aliases")
            objXMLResult.DocumentElement.AppendChild(objAliasesElement)
            Dim objAliasElement As XmlElement
            While objAliasIterator.MoveNext
                objAliasElement = objXMLResult.CreateElement("Alias")
                objAliasesElement.AppendChild(objAliasElement)
                ' Iterate through the attributes and add to the element
                Dim objAttributes As XPathNodeIterator
                objAttributes = objAliasIterator.Current.Select(VELTADORUtility.GetXPathExpression("Attributes_XPR", "@*", objAliasIterator.Current))
                Dim objAttribute As XPathNavigator
                While objAttributes.MoveNext
                    objAttribute = objAttributes.Current
                    objAliasElement.SetAttribute(objAttribute.Name, objAttribute.Value)
                End While
            End While
        End If
    End Sub

    ' Returns the value of the specified property
    ' objElement - XmlElement containing the property
    ' strPropertyName - Name of property
    ' DefaultValue - Default value if the property is not found
    Public Function GetPropertyFromInheritedObjectType(ByVal objElement As XmlElement, ByVal strPropertyName As String, ByVal lngObjectType As Integer) As String
        ' Start at current element and loop through parents until correct object type is found
        If Not objElement Is Nothing AndAlso Not objElement.Name.Equals("Test", StringComparison.Ordinal) Then
            ' Walks DOM ParentNode links, not the Parent/Key links used elsewhere, and stops with
            ' an empty string at an element named Test. ObjectType is read from
            ' Properties/ObjectType, defaulting to "0"; a non-numeric value makes Convert.ToInt32
            ' throw.
            If Convert.ToInt32(VELTADORUtility.GetPropertyValue(objElement, "ObjectType", "0", False)) = lngObjectType Then
                Return VELTADORUtility.GetPropertyValue(objElement, strPropertyName, "", False)
            Else
                Return VELTADORUtility.GetPropertyFromInheritedObjectType(CType(objElement.ParentNode, XmlElement), strPropertyName, lngObjectType)
            End If
        Else
            Return String.Empty
        End If
    End Function

    ' Returns a node list of all the child elements of an element.
    Public Function GetChildren(ByVal objParent As XmlElement) As XmlNodeList
        ' Direct children only, of any element type, in document order; nested groups' contents
        ' are not included.
        Return objParent.OwnerDocument.SelectNodes("Result/Props/*[@Parent='" & VELTADORUtility.GetAttributeValue(objParent, "Key") & "']")
    End Function

    ' Gets a collection of all the children of an element.
    Private Sub GetAllChildren(ByVal parentElement As XmlElement, ByVal childCollection As Collection)
        ' First add the items
        Dim strKey As String = VELTADORUtility.GetAttributeValue(parentElement, "Key")
        ' Collects depth-first: this group's Items first, then each child Group's contents in
        ' turn. Groups themselves are never added, so a group with item A and subgroup S holding
        ' item B yields A, B.
        Dim items As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & strKey & "']")
        Dim groups As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")

        ' Add the items
        Dim item As XmlElement
        For Each item In items
            childCollection.Add(item)
        Next

        ' Then add the subgroups
        Dim group As XmlElement
        For Each group In groups
            GetAllChildren(group, childCollection)
        Next
    End Sub

    ' Returns a collection contianing all the children of a group.
    Public Function GetAllChildren(ByVal parentElement As XmlElement) As Collection
        ' Public entry that supplies a fresh Collection to the recursive overload.
        Dim childCollection As New Collection

        GetAllChildren(parentElement, childCollection)
        Return childCollection
    End Function

    ' Gets a collection of all the children of an element.
    Private Sub GetAllScorableChildren(ByVal parentElement As XmlElement, ByVal childCollection As Collection)
        ' First add the items
        Dim strKey As String = VELTADORUtility.GetAttributeValue(parentElement, "Key")
        ' Same traversal as GetAllChildren but only Items with OT 4 are collected; subgroups are
        ' descended into regardless of their own OT.
        Dim items As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Item[@Parent='" & strKey & "' and @OT=4]")
        Dim groups As XmlNodeList = parentElement.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")

        ' Add the items
        Dim item As XmlElement
        For Each item In items
            childCollection.Add(item)
        Next

        ' Then add the subgroups
        Dim group As XmlElement
        For Each group In groups
            GetAllScorableChildren(group, childCollection)
        Next
    End Sub

    ' Returns a collection contianing all the children of a group.
    Public Function GetAllScorableChildren(ByVal parentElement As XmlElement) As Collection
        ' Public entry that supplies a fresh Collection to the recursive overload.
        Dim childCollection As New Collection

        GetAllScorableChildren(parentElement, childCollection)
        Return childCollection
    End Function

    ''' <summary>
    ''' Resolves the Parent attribute to the Group whose Key equals it; only Groups can be parents.
    ''' With no matching Group, including an element with no Parent, the result is Nothing unless
    ''' some Group has an empty Key.
    ''' </summary>
    Public Function GetParentElement(ByVal objElement As XmlElement) As XmlElement
        If Not objElement Is Nothing Then
            Return CType(objElement.OwnerDocument.SelectSingleNode("Result/Props/Group[@Key='" & VELTADORUtility.GetAttributeValue(objElement, "Parent") & "']"), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    ' Gets the Result Element for a Test element
    ' This will fail if only the ResultElement does not yet exist
    Public Function GetResultElement(ByVal elementKey As String, ByVal elementParent As String, ByVal resultXml As XmlDocument) As XmlElement

        ' With elementParent Nothing the match requires the element to have no Parent attribute at
        ' all, so a top-level element is found only that way.
        If Not elementKey Is Nothing AndAlso Not resultXml Is Nothing Then
            If (elementParent Is Nothing) Then
                Return CType(resultXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "' and not(@Parent)]"), XmlElement)
            Else
                Return CType(resultXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "' and @Parent='" + elementParent + "']"), XmlElement)
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function GetResultElement(ByVal elementKey As String, ByVal resultXml As XmlDocument) As XmlElement

        If Not elementKey Is Nothing AndAlso Not resultXml Is Nothing Then
            ' Key alone can match several elements under different parents; SelectSingleNode
            ' returns the first in document order.
            Return CType(resultXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "']"), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    ' Retrieves the result element that matches the test element
    Public Function GetResultElement(ByVal testElement As XmlElement, ByVal resultXml As XmlDocument, Optional ByVal useParent As Boolean = True) As XmlElement

        ' The element name must match too, so a Group and an Item sharing a Key stay distinct.
        ' useParent False drops the Parent test and takes the first match by name and Key.
        If Not testElement Is Nothing AndAlso Not resultXml Is Nothing Then
            If useParent Then
                If testElement.GetAttributeNode("Parent") Is Nothing Then
                    Return CType(resultXml.SelectSingleNode("Result/Props/" & testElement.Name & "[@Key='" & testElement.GetAttribute("Key") & "' and not(@Parent)]"), XmlElement)
                Else
                    Return CType(resultXml.SelectSingleNode("Result/Props/" & testElement.Name & "[@Key='" & testElement.GetAttribute("Key") & "' and @Parent='" & testElement.GetAttribute("Parent") & "']"), XmlElement)
                End If
            Else
                Return CType(resultXml.SelectSingleNode("Result/Props/" & testElement.Name & "[@Key='" & testElement.GetAttribute("Key") & "']"), XmlElement)
            End If
        Else
            Return Nothing
        End If
    End Function

    ' Test if element is in some level of group
    Public Function IsElementWithinGroup(ByVal element As XmlElement, ByVal group As XmlElement) As Boolean
        ' Climbs Parent links from the element; an element is not considered within itself, and a
        ' Nothing element or group gives False.
        If element IsNot Nothing AndAlso group IsNot Nothing AndAlso element IsNot group Then
            Dim parent As XmlElement = GetParentElement(element)
            If parent Is group Then Return True
            Return IsElementWithinGroup(parent, group)
        Else
            Return False
        End If
    End Function

    ' Gets the Test Element for a Reference element
    ' This will fail if only the Reference Element does not yet exist
    Public Function GetTestElement(ByVal elementKey As String, ByVal elementParent As String, ByVal testXml As XmlDocument) As XmlElement

        ' The test document is queried under the same Result/Props root, with the same
        ' Nothing-parent rule as GetResultElement.
        If Not elementKey Is Nothing AndAlso Not testXml Is Nothing Then
            If (elementParent Is Nothing) Then
                Return CType(testXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "' and not(@Parent)]"), XmlElement)
            Else
                Return CType(testXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "' and @Parent='" + elementParent + "']"), XmlElement)
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function GetTestElement(ByVal elementKey As String, ByVal testXml As XmlDocument) As XmlElement

        If Not elementKey Is Nothing AndAlso Not testXml Is Nothing Then
            ' First element in document order with the Key, regardless of parent.
            Return CType(testXml.SelectSingleNode("Result/Props/*[@Key='" + elementKey + "']"), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    ' Retrieves the test element that matches the result element
    Public Function GetTestElement(ByVal resultElement As XmlElement, ByVal testXml As XmlDocument, Optional ByVal useParent As Boolean = True) As XmlElement

        ' Mirror of GetResultElement for the opposite direction: element name, Key and, when
        ' useParent is True, Parent must all agree.
        If Not resultElement Is Nothing AndAlso Not testXml Is Nothing Then
            If useParent Then
                If resultElement.GetAttributeNode("Parent") Is Nothing Then
                    Return CType(testXml.SelectSingleNode("Result/Props/" & resultElement.Name & "[@Key='" & resultElement.GetAttribute("Key") & "' and not(@Parent)]"), XmlElement)
                Else
                    Return CType(testXml.SelectSingleNode("Result/Props/" & resultElement.Name & "[@Key='" & resultElement.GetAttribute("Key") & "' and @Parent='" & resultElement.GetAttribute("Parent") & "']"), XmlElement)
                End If
            Else
                Return CType(testXml.SelectSingleNode("Result/Props/" & resultElement.Name & "[@Key='" & resultElement.GetAttribute("Key") & "']"), XmlElement)
            End If
        Else
            Return Nothing
        End If
    End Function

    ' Returns the value of the specified attribute
    ' objElement - XmlElement containing the attribute
    ' strPropertyName - Name of attribute
    ' DefaultValue - Default value if the attribute is not found
    Public Function GetAttributeFromInheritedObjectType(ByVal objElement As XmlElement, ByVal strAttributeName As String, ByVal lngObjectType As Integer) As String
        ' Start at current element and loop through parents until correct object type is found
        If Not objElement Is Nothing Then
            ' Tests the element itself, then climbs Parent links, returning the named attribute of
            ' the first element whose OT attribute equals lngObjectType, or an empty string. OT
            ' defaults to "0"; a non-numeric OT makes Convert.ToInt32 throw.
            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "OT", "0")) = lngObjectType Then
                Return VELTADORUtility.GetAttributeValue(objElement, strAttributeName, "")
            Else
                Return VELTADORUtility.GetAttributeFromInheritedObjectType(VELTADORUtility.GetParentElement(objElement), strAttributeName, lngObjectType)
            End If
        Else
            Return String.Empty
        End If
    End Function

    Public Function ParentDirectory(ByVal strPath As String) As String
        Dim intChar As Integer
        Dim strChar As Char
        Dim strNewPath As String

        ' FixPath removes one trailing separator first, so "C:\a\b\" becomes "C:\a\b" and the scan
        ' back to the last separator returns "C:\a\", trailing separator kept. A path with no
        ' separator gives an empty string.
        strNewPath = VELTADORUtility.FixPath(strPath)
        intChar = strNewPath.Length

        ' Find the path delimiter (could be a \ or /)
        While intChar > 0
            intChar -= 1
            strChar = strNewPath(intChar)
            If strChar = "/"c OrElse strChar = "\"c Then
                Return strNewPath.Substring(0, intChar + 1)
            End If
        End While

        Return String.Empty
    End Function


    Public Function FixPath(ByVal strPath As String) As String
        Dim strChar As Char
        Dim strNewPath As String

        strNewPath = strPath.Trim()
        ' Inspects the last character after trimming; an empty or all-whitespace path throws
        ' because the index is -1. Only one separator is removed: "/x//" becomes "/x/".
        strChar = strNewPath(strNewPath.Length - 1)

        If strChar = "/"c OrElse strChar = "\"c Then
            Return strNewPath.Substring(0, strNewPath.Length - 1)
        Else
            Return strNewPath
        End If

    End Function

    ' Converts time in milliseconds to Integer
    Public Sub ConvertMilliSeconds(ByVal lngMilliseconds As Integer, ByRef intHours As Integer, ByRef intMinutes As Integer, ByRef intSeconds As Integer)

        ' Integer division peels off hours, then minutes, then seconds: 3,723,500 ms gives 1 h, 2
        ' min and 3 s, with the 500 ms dropped. Negative input gives negative parts.
        intHours = CShort(lngMilliseconds \ 3600000)
        intMinutes = CShort((lngMilliseconds - (intHours * 3600000)) \ 60000)
        intSeconds = CShort((lngMilliseconds - (intHours * 3600000) - (intMinutes * 60000)) \ 1000)

    End Sub

    ' Converts time in milliseconds to Minutes
    Public Function ConvertMilliSecondsToMinutes(ByVal lngMilliseconds As Integer) As Integer

        ' Truncates toward zero, so 119,999 ms counts as 1 minute.
        Return CInt(lngMilliseconds \ 60000)

    End Function

    ' Converts time in milliseconds to Seconds
    Public Function ConvertMilliSecondsToSeconds(ByVal lngMilliseconds As Integer) As Integer

        ' Truncates toward zero, so 1,999 ms counts as 1 second.
        Return CInt(lngMilliseconds \ 1000)

    End Function

    ''' <summary>
    ''' Builds today's date at the time of day the duration spells out, e.g. 5,400,000 ms gives
    ''' 01:30:00 today; zero or negative gives midnight. A duration of 24 hours or more makes the
    ''' DateTime constructor throw because the hour is out of range.
    ''' </summary>
    Public Function GetTimeFromMilliseconds(ByVal lngMilliseconds As Integer) As DateTime
        Dim intHours As Integer
        Dim intMinutes As Integer
        Dim intSeconds As Integer

        If lngMilliseconds > 0 Then
            Call VELTADORUtility.ConvertMilliSeconds(lngMilliseconds, intHours, intMinutes, intSeconds)
            Return New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, intHours, intMinutes, intSeconds)
        Else
            Return New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        End If
    End Function

    Public Function RandomNumber() As Integer
        ' Draws from the shared generator with bounds 0 and 1000.
        Return rndGen.Next(0, 1000)
    End Function

    Public Function TrimNonPrintChar(ByVal strInput As String) As String
        ' The trim set is the 32 control characters 0 through 31; space (32) is not in it, and
        ' control characters inside the string are kept.
        Dim charTrim(31) As Char
        Dim intCount As Integer

        For intCount = 0 To 31
            charTrim(intCount) = Convert.ToChar(intCount)
        Next
        Return strInput.Trim(charTrim)
    End Function

    Public Sub SetVariableProperty(ByVal parentElement As XmlElement, ByVal propertyName As String, ByVal value As String)

        ' Creates the child named propertyName when missing and overwrites its text; a Nothing
        ' parent is ignored rather than throwing, which is how it differs from SetElementValue.
        If Not parentElement Is Nothing Then
            Dim tempProperty As XmlElement = CType(parentElement.SelectSingleNode(propertyName), XmlElement)
            If tempProperty Is Nothing Then
                tempProperty = parentElement.OwnerDocument.CreateElement(propertyName)
                parentElement.AppendChild(tempProperty)
            End If
            tempProperty.InnerText = value
        End If

    End Sub

    Public Function GetVariableProperty(ByVal objElement As XmlElement, ByVal strPropertyName As String, Optional ByVal DefaultValue As String = "") As String
        Dim objPropertyNode As XmlElement
        Dim value As String = Nothing

        If Not objElement Is Nothing Then
            ' An element that exists with empty text is treated as missing and yields
            ' DefaultValue.
            objPropertyNode = CType(objElement.SelectSingleNode(strPropertyName), XmlElement)
            If Not objPropertyNode Is Nothing Then
                value = objPropertyNode.InnerText
            End If
            If String.IsNullOrEmpty(value) Then
                Return DefaultValue
            Else
                Return value
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Given to every cache insert in this module; removal notices are accepted and nothing is done
    ''' with them.
    ''' </summary>
    Public Sub RemovedCallback(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
    End Sub

    ''' <summary>
    ''' Double-checked caching of a compiled stylesheet: read the cache, and on a miss lock per
    ''' transform name, read again, and only then load the stylesheet text from Resources and
    ''' compile it. The key joins the transform name and the assembly version, so a new build never
    ''' picks up a stylesheet compiled by an older one. Outside a request there is no cache and each
    ''' call compiles afresh under the lock.
    ''' </summary>
    Private Function GetCustomTransformXsl(objStorage As IStorage, strTransform As String) As XslCompiledTransform

        Dim objResultXsl As XslCompiledTransform = Nothing
        Dim webCache As Cache = Nothing
        Dim strResultXslKey As String = String.Format("{0}_{1}_XSL", strTransform, System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

        webCache = GetCache(False)
        If Not webCache Is Nothing Then
            objResultXsl = CType(webCache(strResultXslKey), XslCompiledTransform)
        End If

        If (objResultXsl Is Nothing) Then
            Dim objStringReader As StringReader = Nothing
            Dim objXPathDoc As XPathDocument
            ' The lock object is the single string instance GetCustomXslLockObject keeps for this
            ' name, so callers for one transform wait on each other while different transforms
            ' compile in parallel.
            SyncLock VELTADORUtility.GetCustomXslLockObject(strTransform)
                ' Check cache and return Xsl if found
                If Not webCache Is Nothing Then
                    ' A thread that waited on the lock usually finds the stylesheet here, put in
                    ' by the thread that held it.
                    objResultXsl = CType(webCache(strResultXslKey), XslCompiledTransform)
                End If

                If objResultXsl Is Nothing Then

                    Try
                        ' Load Xsl from resource
                        objStringReader = New StringReader(Resources.GetResource(strTransform))
                        objXPathDoc = New XPathDocument(objStringReader)
                        objResultXsl = New XslCompiledTransform
                        ' The XmlUrlResolver lets xsl:import and xsl:include in the stylesheet be
                        ' resolved while compiling.
                        objResultXsl.Load(objXPathDoc, Nothing, New XmlUrlResolver)
                        If Not webCache Is Nothing Then
                            ' The entry depends only on the assembly file and lapses after the
                            ' two-hour sliding window.
                            webCache.Insert(strResultXslKey, objResultXsl, New CacheDependency(New String() {VELTADORUtility.GetAssemblyLocation()}), Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(GetSlidingExpiration()), CacheItemPriority.NotRemovable, New CacheItemRemovedCallback(AddressOf RemovedCallback))
                        End If
                        ' Returning from inside Try still runs Finally, so the reader is disposed
                        ' on this path as well as when loading or compiling throws.
                        Return objResultXsl
                    Finally
                        If Not objStringReader Is Nothing Then
                            objStringReader.Dispose()
                        End If
                    End Try
                End If
            End SyncLock
        End If

        Return objResultXsl

    End Function

    Public Function GetQuestionsTransformXsl(objStorage As IStorage) As XslCompiledTransform

        ' Compiled form of the TransformQuestions resource, shared through the cache.
        Return VELTADORUtility.GetCustomTransformXsl(objStorage, "TransformQuestions")

    End Function

    Public Function GetResultTransformXsl(objStorage As IStorage) As XslCompiledTransform

        ' Compiled form of the TransformResult resource used by CreateResultXml.
        Return VELTADORUtility.GetCustomTransformXsl(objStorage, "TransformResult")

    End Function

    Public Function GetTestTransformXsl(objStorage As IStorage) As XslCompiledTransform

        ' Compiled form of the TransformTest resource, shared through the cache.
        Return VELTADORUtility.GetCustomTransformXsl(objStorage, "TransformTest")

    End Function

    'Next, we have a function that will get you the object from the given ID.  This returns the object used for locking based on the given string.
    Public Function GetCustomXslLockObject(ByVal referenceID As String) As String
        ' Hands out one canonical string per id: the first caller stores its own referenceID as
        ' both key and value, and later callers get that stored instance back. SyncLock locks on
        ' object identity, so this makes two equal but separate strings lock the same object. The
        ' unlocked fast path reads the table directly; only a miss takes the table lock, where the
        ' check is repeated before adding.
        Dim lockString As String = Nothing
        'Check to see if there is already an object for the referenceID

        If lockReferences.ContainsKey(referenceID) Then
            lockString = Convert.ToString(lockReferences.Item(referenceID))
        End If

        If lockString Is Nothing Then
            SyncLock lockReferences
            If Not lockReferences.ContainsKey(referenceID) Then
                lockReferences.Add(referenceID, referenceID)
            End If
            lockString = Convert.ToString(lockReferences.Item(referenceID))
            End SyncLock
        End If

        Return lockString
    End Function

    'Return the cache key for assembly, resource and type
    Public Function GetCustomResourceCacheKey(ByVal strResource As String, ByVal strType As String) As String

        ' Upper-cased so lookups do not depend on the caller's casing; resource "Logo" and type
        ' "png" give the assembly version followed by "_LOGO_CUSTOMRESOURCE_PNG".
        Return (AssemblyVersion & "_" & strResource & "_CustomResource_" & strType).ToUpperInvariant

    End Function

    ' Determines the browser and its version from the user agent
    Public Sub GetBrowserInformation(ByVal strUserAgent As String, ByRef Browser As String, ByRef BrowserVersion As String)
        ' The first matching test in the chain decides the browser, so any agent containing "Mac"
        ' is classed as the Mac constant before the Mozilla and MSIE tests run. Browser and
        ' BrowserVersion are ByRef and keep the caller's values when nothing matches; a Nothing
        ' agent changes neither.
        If Not strUserAgent Is Nothing Then
            If strUserAgent.IndexOf(BROWSER_NETSCAPE, StringComparison.Ordinal) <> -1 Then
                Browser = BROWSER_NETSCAPE
            ElseIf strUserAgent.IndexOf("Mac", StringComparison.Ordinal) <> -1 Then
                Browser = BROWSER_MAC_INTERNET_EXPLORER
            ElseIf strUserAgent.IndexOf(BROWSER_MOZILLA, StringComparison.Ordinal) <> -1 AndAlso strUserAgent.IndexOf("MSIE", StringComparison.Ordinal) = -1 AndAlso strUserAgent.IndexOf(BROWSER_NETSCAPE, StringComparison.Ordinal) = -1 Then
                Browser = BROWSER_MOZILLA
            ElseIf strUserAgent.IndexOf("MSIE", StringComparison.Ordinal) <> -1 Then
                Browser = BROWSER_INTERNET_EXPLORER
            End If

            Dim intEnd As Integer
            Dim intStart As Integer
            Select Case Browser
                Case BROWSER_NETSCAPE
                    If strUserAgent.IndexOf("Netscape6", StringComparison.Ordinal) <> -1 Then
                        BrowserVersion = "6/6.2"
                    ElseIf strUserAgent.IndexOf("Netscape/7", StringComparison.Ordinal) <> -1 Then
                        BrowserVersion = "7.0"
                    End If
                Case BROWSER_MOZILLA
                    ' Version is the text between "rv:" and the next ")", e.g. "rv:11.0)" gives
                    ' "11.0".
                    intStart = strUserAgent.IndexOf("rv:", StringComparison.OrdinalIgnoreCase)
                    If intStart <> -1 Then
                        intEnd = strUserAgent.IndexOf(")", intStart, StringComparison.Ordinal)
                        BrowserVersion = strUserAgent.Substring(intStart + 3, intEnd - (intStart + 3))
                    End If
                Case BROWSER_MAC_INTERNET_EXPLORER, BROWSER_INTERNET_EXPLORER
                    ' Version starts five characters after the token (token plus one space) and
                    ' runs to the next ';', so "MSIE 6.0;" gives "6.0". A token at position 0 is
                    ' not used because the test is > 0.
                    intStart = strUserAgent.IndexOf("msie", StringComparison.OrdinalIgnoreCase)
                    If intStart > 0 Then
                        intEnd = strUserAgent.IndexOf(";", intStart, StringComparison.Ordinal)
                        BrowserVersion = strUserAgent.Substring(intStart + 5, intEnd - (intStart + 5))
                    End If
            End Select
        End If
    End Sub

    ' Determines the operating system from the user agent
    Public Sub GetStartInformation(ByVal strUserAgent As String, ByRef OperatingSystem As String)
        ' Ordered substring tests where the first hit wins; the NT 5.1 test comes before the
        ' general NT test so it is not swallowed by it. An agent matching none is returned whole,
        ' and a Nothing agent throws.
        If strUserAgent.IndexOf("Windows 95", StringComparison.Ordinal) <> -1 OrElse strUserAgent.IndexOf("Win95", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows 95"
        ElseIf strUserAgent.IndexOf("Windows 98", StringComparison.Ordinal) <> -1 OrElse strUserAgent.IndexOf("Win98", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows 98"
        ElseIf strUserAgent.IndexOf("Windows NT 5.1", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows XP"
        ElseIf strUserAgent.IndexOf("Windows NT", StringComparison.Ordinal) <> -1 OrElse strUserAgent.IndexOf("WinNT", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows NT"
        ElseIf strUserAgent.IndexOf("Windows 3.1", StringComparison.Ordinal) <> -1 OrElse strUserAgent.IndexOf("Win16", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows 3.1"
        ElseIf strUserAgent.IndexOf("Windows Me", StringComparison.Ordinal) <> -1 OrElse strUserAgent.IndexOf("WinMe", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Windows Me"
        ElseIf strUserAgent.IndexOf("Mac", StringComparison.Ordinal) <> -1 Then
            OperatingSystem = "Mac"
        Else
            OperatingSystem = strUserAgent
        End If
    End Sub

    ' Counts the child elements (including those in subgroups) matching the query
    Public Function CountChildElementsMatchingQuery(ByVal objParent As XmlElement, ByVal strQuery As String) As Integer
        Dim objGroup As XmlElement
        Dim strParentQuery As String
        Dim strKey As String
        Dim intCount As Integer = 0

        strKey = VELTADORUtility.GetAttributeValue(objParent, "Key")
        ' strQuery must contain the %parent% placeholder, which is replaced by each group's Key;
        ' e.g. "Result/Props/Item[@Parent='%parent%' and @OT=4]" counts scorable items directly
        ' under each group. The query runs against the whole document, so one without the
        ' placeholder is counted once per group visited.
        strParentQuery = strQuery.Replace("%parent%", strKey)
        intCount += objParent.OwnerDocument.SelectNodes(strParentQuery).Count

        ' Adds the same count for every child Group, recursively, so the total covers the whole
        ' subtree.
        For Each objGroup In objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")
            intCount += CountChildElementsMatchingQuery(objGroup, strQuery)
        Next objGroup

        Return intCount
    End Function

    ' Gets the first child element (including those in subgroups) matching the query
    Public Function GetFirstChildElementsMatchingQuery(ByVal objParent As XmlElement, ByVal strQuery As String) As XmlElement
        Dim strParentQuery As String
        Dim strKey As String
        Dim objElement As XmlElement = Nothing

        strKey = VELTADORUtility.GetAttributeValue(objParent, "Key")
        ' The parent's own level is searched first; only when it has no match are subgroups tried
        ' depth-first, stopping at the first one that yields an element.
        strParentQuery = strQuery.Replace("%parent%", strKey)
        objElement = CType(objParent.OwnerDocument.SelectSingleNode(strParentQuery), XmlElement)

        If objElement Is Nothing Then
            For Each objGroup As XmlElement In objParent.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")
                objElement = GetFirstChildElementsMatchingQuery(objGroup, strQuery)
                If Not objElement Is Nothing Then
                    Exit For
                End If
            Next objGroup
        End If

        Return objElement
    End Function

    ' Gets all child elements (including those in subgroups) matching the query
    Public Function GetChildElementsMatchingQuery(ByVal parentElement As XmlElement, ByVal queryString As String) As List(Of XmlElement)
        ' Wraps the recursive collector with a fresh list; elements come in per-group order, the
        ' parent's matches before each subgroup's.
        Dim matchingElements As New List(Of XmlElement)

        InternalGetChildElementsMatchingQuery(parentElement, queryString, matchingElements)
        Return matchingElements
    End Function

    Private Sub InternalGetChildElementsMatchingQuery(ByVal parentElement As XmlElement, ByVal queryString As String, ByVal matchingElements As List(Of XmlElement))
        Dim parentQuery As String
        Dim strKey As String = VELTADORUtility.GetAttributeValue(parentElement, "Key")

        ' Same placeholder rule as CountChildElementsMatchingQuery; each match is cast to
        ' XmlElement, so the query must select elements only.
        parentQuery = queryString.Replace("%parent%", strKey)
        Dim matches As XmlNodeList = parentElement.OwnerDocument.SelectNodes(parentQuery)
        For Each match As XmlElement In matches
            matchingElements.Add(match)
        Next

        For Each group As XmlElement In parentElement.OwnerDocument.SelectNodes("Result/Props/Group[@Parent='" & strKey & "']")
            InternalGetChildElementsMatchingQuery(group, queryString, matchingElements)
        Next
    End Sub

    Public Sub WriteTimingLog(ByVal strEvent As String, ByVal lngtime As Integer, ByVal strConn As String)
    End Sub

    ' Returns the web cache of the current request, if any
    Public Function GetCache(Optional ByVal blnIgnoreCache As Boolean = False) As Cache
        ' Returns the application cache of the current request, or Nothing when blnIgnoreCache is
        ' set or no HttpContext exists; every caching caller here checks for Nothing and then
        ' works uncached.
        If Not blnIgnoreCache AndAlso Not HttpContext.Current Is Nothing Then
            Return HttpContext.Current.Cache
        Else
            Return Nothing
        End If
    End Function

    Friend ReadOnly Property AssemblyVersion() As String
        Get
            ' Version of the executing assembly, used in cache keys so entries from a different
            ' build never match.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    Friend Function IsStringNumeric(ByVal strValue As String) As Boolean
        Dim dblTestValue As Double

        ' NumberStyles.Any with the invariant culture accepts thousands separators, exponents,
        ' signs and currency symbols, so "1,000" and "1e3" pass; Nothing or empty text returns
        ' False.
        Return Double.TryParse(strValue, NumberStyles.Any, CultureInfo.InvariantCulture, dblTestValue)
    End Function

    ' Compresses a string
    Friend Function CompressString(ByVal strString As String, ByVal Method As String) As Byte()
        Dim bytString() As Byte

        ' The string is encoded as UTF-16 before compressing; an empty string returns Nothing
        ' instead of a compressed empty payload, and a missing Method means "GZip".
        If strString.Length <> 0 Then
            bytString = System.Text.Encoding.Unicode.GetBytes(strString)
            ' Return Compressed data
            If String.IsNullOrEmpty(Method) Then
                Return BRIDATOR.Data.Compression.Compress(bytString, "GZip")
            Else
                Return BRIDATOR.Data.Compression.Compress(bytString, Method)
            End If
        Else
            Return Nothing
        End If
    End Function

    ' Uncompressess a byte array into a string
    Friend Function UncompressString(ByVal bytString() As Byte, ByVal MaintainMethod As Boolean, Optional ByRef Method As String = "") As String
        If bytString.Length <> 0 Then
            ' A leading pair of bytes 0 and 6 selects the "PKWare" format, anything else GZip. The
            ' bytes are decoded as UTF-16, matching CompressString; an empty array returns
            ' Nothing.
            If bytString.Length > 1 AndAlso bytString(0) = 0 AndAlso bytString(1) = 6 Then
                ' Method is reported to the caller only when MaintainMethod is True.
                If MaintainMethod Then
                    Method = "PKWare"
                End If
                Return System.Text.Encoding.Unicode.GetString(BRIDATOR.Data.Compression.Decompress(bytString, "PKWare"))
            Else
                If MaintainMethod Then
                    Method = "GZip"
                End If
                Return System.Text.Encoding.Unicode.GetString(BRIDATOR.Data.Compression.Decompress(bytString, "GZip"))
            End If
        Else
            Return Nothing
        End If
    End Function

    Friend Function GetResultXMLByteArray(ByVal objXml As XmlDocument, ByVal Method As String) As Byte()
        If Not objXml Is Nothing Then
            ' Passing Nothing as Method makes CompressString use GZip.
            Return CompressString(objXml.OuterXml, Method)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSecureResultFileByteArray(ByVal objXml As XmlDocument) As Byte()
        If Not objXml Is Nothing Then
            ' Compresses first and encrypts second with the resource key;
            ' GetXMLFromSecureResultFileByteArray undoes the steps in reverse order.
            Return BRIDATOR.Data.Encryption.Encrypt(VELTADORUtility.GetResultXMLByteArray(objXml, Nothing), "Blowfish", rs_priv)
        Else
            Return Nothing
        End If
    End Function

    Friend Sub SaveSecureDataSetFile(ByVal dataSetToSave As DataSet, ByVal path As String)

        Dim compressedDataSetXML() As Byte = Nothing
        ' A Nothing data set or one with no tables writes nothing, leaving any existing file as it
        ' was.
        If (Not dataSetToSave Is Nothing) AndAlso (dataSetToSave.Tables.Count > 0) Then
            Using memoryStream As New MemoryStream()
                ' The schema is written with the data so GetSecureDataSetFile can rebuild the
                ' tables with ReadSchema.
                dataSetToSave.WriteXml(memoryStream, XmlWriteMode.WriteSchema)
                ReDim compressedDataSetXML(CInt(memoryStream.Length) - 1)
                memoryStream.Position = 0
                memoryStream.Read(compressedDataSetXML, 0, CInt(memoryStream.Length))
            End Using
            ' Compress and encrypt the data set
            compressedDataSetXML = BRIDATOR.Data.Encryption.Encrypt(BRIDATOR.Data.Compression.Compress(compressedDataSetXML, "GZip"), "Blowfish", rs_priv)
            ' Write the ciphertext to disk
            Using flMutex As New Mutex(False, GetMutexName(path))
                ' WaitOne with no timeout blocks until the mutex is free; if its previous owner
                ' ended without releasing it, an AbandonedMutexException is raised instead.
                If Not flMutex.WaitOne() Then
                    Throw New Exception("Mutex wasn't acquired!")
                End If

                Try
                    ' FileMode.Create truncates an existing file, so the new ciphertext fully
                    ' replaces the old.
                    Using resultFile As New FileStream(path, FileMode.Create, FileSystemRights.Write, FileShare.Read, 8, FileOptions.RandomAccess)
                        resultFile.Write(compressedDataSetXML, 0, compressedDataSetXML.Length)
                    End Using
                Finally
                    ' Releasing in Finally frees the mutex for other users even when the write
                    ' throws.
                    flMutex.ReleaseMutex()
                End Try
            End Using
        End If
    End Sub

    ' Retrieves the binary contents of a secure result file as a dataSet
    ' This method uses a mutex to prevent multi-user collisions.
    Friend Function GetSecureDataSetFile(ByVal path As String) As DataSet
        ' A missing or empty file yields an empty DataSet rather than Nothing. Decryption and
        ' parsing happen after the mutex is released, keeping the locked section to the file read.
        Dim compressedDataSetXML As Byte() = Nothing
        Dim resultDataSet As New DataSet()

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                If File.Exists(path) Then
                    Using resultFile As New FileStream(path, FileMode.Open, FileSystemRights.Read, FileShare.ReadWrite, 8, FileOptions.RandomAccess)
                        Dim intFileSize As Integer = CInt(resultFile.Length)
                        resultFile.Seek(0, SeekOrigin.Begin)
                        ReDim compressedDataSetXML(intFileSize - 1)
                        resultFile.Read(compressedDataSetXML, 0, intFileSize)
                    End Using
                End If
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

        If Not compressedDataSetXML Is Nothing Then
            If compressedDataSetXML.Length > 0 Then
                ' Decrypt and decompress the data set XML 
                ' Load and return the uncompressed data set XML
                Using dataSetStream As New MemoryStream(BRIDATOR.Data.Compression.Decompress(BRIDATOR.Data.Encryption.Decrypt(compressedDataSetXML, "Blowfish", rs_priv), "GZip"))
                    dataSetStream.Position = 0
                    ' ReadSchema restores the table structure saved by SaveSecureDataSetFile.
                    resultDataSet.ReadXml(dataSetStream, XmlReadMode.ReadSchema)
                End Using
            End If
        End If

        Return resultDataSet
    End Function

    Friend Sub SaveSecureResultXmlFile(ByVal objXml As XmlDocument, ByVal path As String)
        ' Encryption is done before taking the mutex so only the disk write is held under it.
        Dim secureResultByteArray As Byte() = VELTADORUtility.GetSecureResultFileByteArray(objXml)
        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                Using resultFile As New FileStream(path, FileMode.Create, FileSystemRights.Write, FileShare.Read, 8, FileOptions.RandomAccess)
                    resultFile.Write(secureResultByteArray, 0, secureResultByteArray.Length)
                End Using
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using
    End Sub

    Friend Sub DeleteSecureResultXmlFile(ByVal path As String)

        ' Takes the same per-path mutex as the readers and writers, so a delete never interleaves
        ' with them; File.Delete does not throw for a missing file.
        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                File.Delete(path)
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

    End Sub

    ' Retrieves the binary contents of a result file and returns it as an XMLDocument
    ' This method uses a mutex to prevent multi-user collisions.
    Public Function GetSecureResultXmlFile(ByVal path As String) As XmlDocument
        ' Returns Nothing when the file is missing or empty, since
        ' GetXMLFromSecureResultFileByteArray only parses a non-empty array.
        Dim bytResult As Byte() = Nothing

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                If File.Exists(path) Then
                    ' Read the text from the Result file
                    Using objResultFile As New FileStream(path, FileMode.Open, FileSystemRights.Read, FileShare.ReadWrite, 8, FileOptions.RandomAccess)
                        Dim intFileSize As Integer = CInt(objResultFile.Length)
                        objResultFile.Seek(0, SeekOrigin.Begin)
                        ReDim bytResult(intFileSize - 1)
                        objResultFile.Read(bytResult, 0, intFileSize)
                    End Using
                End If
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

        Return GetXMLFromSecureResultFileByteArray(bytResult)

    End Function

    Friend Sub SaveSecureTextFile(ByVal strData As String, ByVal path As String)
        Dim bytResult() As Byte
        ' Uses the text key rather than the resource key, so these files must be read with
        ' GetSecureTextFile. Empty or Nothing text writes nothing and leaves any existing file
        ' untouched.
        If Not String.IsNullOrEmpty(strData) Then
            ' Compress and encrypt the text
            bytResult = BRIDATOR.Data.Encryption.Encrypt(CompressString(strData, Nothing), "Blowfish", tx_priv)

            Using flMutex As New Mutex(False, GetMutexName(path))
                If Not flMutex.WaitOne() Then
                    Throw New Exception("Mutex wasn't acquired!")
                End If

                Try
                    ' Write the bytes to disk
                    Using resultFile As New FileStream(path, FileMode.Create, FileSystemRights.Write, FileShare.Read, 8, FileOptions.RandomAccess)
                        resultFile.Write(bytResult, 0, bytResult.Length)
                    End Using
                Finally
                    flMutex.ReleaseMutex()
                End Try
            End Using
        End If
    End Sub

    ' Retrieves the binary contents of a secure result file, uncompresses it, and returns it as an string
    ' This method uses a mutex to prevent multi-user collisions.
    Friend Function GetSecureTextFile(ByVal path As String) As String
        ' A missing or empty file returns Nothing; the content is decrypted with the text key and
        ' the compression format is detected from its first bytes.
        Dim bytResult As Byte() = Nothing

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                If File.Exists(path) Then
                    ' Read the text from the Result file
                    Using objResultFile As New FileStream(path, FileMode.Open, FileSystemRights.Read, FileShare.ReadWrite, 8, FileOptions.RandomAccess)
                        Dim intFileSize As Integer = CInt(objResultFile.Length)
                        objResultFile.Seek(0, SeekOrigin.Begin)
                        ReDim bytResult(intFileSize - 1)
                        objResultFile.Read(bytResult, 0, intFileSize)
                    End Using
                End If
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

        If bytResult Is Nothing OrElse bytResult.Length <= 0 Then
            Return Nothing
        Else
            ' Decompress the XML
            Return UncompressString(BRIDATOR.Data.Encryption.Decrypt(bytResult, "Blowfish", tx_priv), False)
        End If

    End Function

    ' Retrieves the binary contents of a secure result file as a string
    Private Function GetSecureResultFileByteArrayString(ByVal bytResult() As Byte) As String
        ' Decompress the XML
        Dim strReturnValue As String = String.Empty

        ' A Nothing or empty array returns String.Empty rather than Nothing.
        If Not bytResult Is Nothing AndAlso bytResult.Length > 0 Then
            strReturnValue = UncompressString(BRIDATOR.Data.Encryption.Decrypt(bytResult, "Blowfish", rs_priv), False)
        End If

        Return strReturnValue

    End Function

    ' Retrieves the binary contents of a secure result file and returns it as an string
    Friend Function GetSecureStringFile(ByVal path As String) As String
        ' Reads files written by SaveSecureStringFile (resource key); a missing file gives
        ' String.Empty.
        Dim bytResult As Byte() = Nothing

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                If File.Exists(path) Then
                    ' Read the text from the Result file
                    Using objResultFile As New FileStream(path, FileMode.Open, FileSystemRights.Read, FileShare.ReadWrite, 8, FileOptions.RandomAccess)
                        Dim intFileSize As Integer = CInt(objResultFile.Length)
                        objResultFile.Seek(0, SeekOrigin.Begin)
                        ReDim bytResult(intFileSize - 1)
                        objResultFile.Read(bytResult, 0, intFileSize)
                    End Using
                End If
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

        Return GetSecureResultFileByteArrayString(bytResult)

    End Function

    Private Function GetCompressedString(ByVal data As String, ByVal Method As String) As Byte()
        If Not String.IsNullOrEmpty(data) Then
            Return CompressString(data, Method)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Compresses as GZip then encrypts with the resource key; empty input gives Nothing.
    ''' </summary>
    Private Function GetSecureByteArray(ByVal data As String) As Byte()
        If Not String.IsNullOrEmpty(data) Then
            Return BRIDATOR.Data.Encryption.Encrypt(VELTADORUtility.GetCompressedString(data, Nothing), "Blowfish", rs_priv)
        Else
            Return Nothing
        End If
    End Function

    Friend Sub SaveSecureStringFile(ByVal data As String, ByVal path As String)
        Dim compressedData As Byte() = VELTADORUtility.GetSecureByteArray(data)
        ' Empty or Nothing data returns before any file is touched.
        If compressedData Is Nothing Then Return

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                Using resultFile As New FileStream(path, FileMode.Create, FileSystemRights.Write, FileShare.Read, 8, FileOptions.RandomAccess)
                    resultFile.Write(compressedData, 0, compressedData.Length)
                End Using
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Raw bytes are GZip-compressed directly, with no text encoding, then encrypted with the text
    ''' key; only GetSecureBinaryFile reverses this. An empty, non-Nothing array is still written.
    ''' </summary>
    Friend Sub SaveSecureBinaryFile(ByVal data() As Byte, ByVal path As String)
        If Not data Is Nothing Then
            Dim bytData As Byte() = BRIDATOR.Data.Encryption.Encrypt(BRIDATOR.Data.Compression.Compress(data, "GZip"), "Blowfish", tx_priv)

            Using flMutex As New Mutex(False, GetMutexName(path))
                If Not flMutex.WaitOne() Then
                    Throw New Exception("Mutex wasn't acquired!")
                End If

                Try
                    ' Write the bytes to disk
                    Using resultFile As New FileStream(path, FileMode.Create, FileSystemRights.Write, FileShare.Read, 8, FileOptions.RandomAccess)
                        resultFile.Write(bytData, 0, bytData.Length)
                    End Using
                Finally
                    flMutex.ReleaseMutex()
                End Try
            End Using
        End If
    End Sub

    Friend Function GetSecureBinaryFile(ByVal path As String) As Byte()
        Dim bytData As Byte() = Nothing

        Using flMutex As New Mutex(False, GetMutexName(path))
            If Not flMutex.WaitOne() Then
                Throw New Exception("Mutex wasn't acquired!")
            End If

            Try
                If File.Exists(path) Then
                    ' Read the text from the Result file
                    Using objResultFile As New FileStream(path, FileMode.Open, FileSystemRights.Read, FileShare.ReadWrite, 8, FileOptions.RandomAccess)
                        Dim intFileSize As Integer = CInt(objResultFile.Length)
                        objResultFile.Seek(0, SeekOrigin.Begin)
                        ReDim bytData(intFileSize - 1)
                        objResultFile.Read(bytData, 0, intFileSize)
                    End Using
                End If
            Finally
                flMutex.ReleaseMutex()
            End Try
        End Using

        ' A missing or empty file returns Nothing; otherwise the stored bytes are decrypted with
        ' the text key and decompressed as GZip.
        If bytData Is Nothing OrElse bytData.Length <= 0 Then
            Return Nothing
        Else
            ' Decrypt and decompress the data
            Return BRIDATOR.Data.Compression.Decompress(BRIDATOR.Data.Encryption.Decrypt(bytData, "Blowfish", tx_priv), "GZip")
        End If

    End Function

    ' Retrieves the binary contents of a secure result file and returns it as an XMLDocument
    Friend Function GetXMLFromSecureResultFileByteArray(ByVal bytResult() As Byte) As XmlDocument
        ' Decompress the XML
        Dim objDocument As XmlDocument = Nothing
        Dim strSecureResult As String

        ' Nothing or an empty array returns Nothing; otherwise the bytes are decrypted with the
        ' resource key, decompressed, and the text parsed as XML, which throws if it is not
        ' well-formed.
        If Not bytResult Is Nothing AndAlso bytResult.Length > 0 Then
            objDocument = New XmlDocument

            strSecureResult = UncompressString(BRIDATOR.Data.Encryption.Decrypt(bytResult, "Blowfish", rs_priv), False)
            objDocument.LoadXml(strSecureResult)
        End If

        Return objDocument

    End Function

    Private Function GetMutexName(ByVal path As String) As String
        ' The name is derived from the lower-cased path with separators and colons removed, so
        ' "C:\Data\R1.result" maps to "Global\cdatar1.result". The Global prefix puts the mutex in
        ' the machine-wide namespace, so processes in different sessions share it; paths differing
        ' only in case or separators share one mutex.
        Return "Global\" & path.ToLowerInvariant().Replace("\", "").Replace("/", "").Replace(":", "")
    End Function

    ' Transmit elements to server
    Friend Function UploadData(ByVal url As String, ByVal data() As Byte) As Byte()
        ' Sends the bytes as a single multipart/form-data file part by POST and returns the whole
        ' response body. Empty data returns Nothing without making a request, and a Nothing array
        ' throws on reading its Length.
        Dim nChunkSize As Integer = 16384
        Dim objRequest As HttpWebRequest = Nothing
        Dim chrStart As Char = Convert.ToChar(10)
        ' Carriage return followed by line feed, the line break multipart bodies use.
        Dim strLineSpacing As String = Convert.ToChar(13) & Convert.ToChar(chrStart)
        Dim bytOutput As Byte() = Nothing
        Dim fileBytes As Integer = data.Length
        If fileBytes <= 0 Then Return bytOutput

        ' Create boundary for uploaded data
        Dim boundary As String = "----------------------------" & DateTime.Now.Ticks.ToString("x")

        ' Compute the Read/Write Iterations based on the ChunkSize
        Dim totalIterations As Integer = CInt((fileBytes - 1) / nChunkSize) + 2 ' 1 for remainder + 1 for End Sentinel

        ' Create request and set parameters
        objRequest = CType(WebRequest.Create(url), HttpWebRequest)
        ' The boundary is the dashes plus the current tick count in hex, making it differ between
        ' calls.
        objRequest.ContentType = "multipart/form-data; boundary=" & boundary
        objRequest.Method = "POST"
        objRequest.KeepAlive = True
        ' The request authenticates with the running process's default credentials.
        objRequest.Credentials = CredentialCache.DefaultCredentials

        'Get Request Stream 
        Dim startBoundary As Byte() = System.Text.Encoding.ASCII.GetBytes(strLineSpacing & "--" & boundary & strLineSpacing)
        ' Part header naming form field "file" with file name "tmp.result", followed by a blank
        ' line before the data.
        Dim contentDisposition As String = String.Format("Content-Disposition: form-data; name=""{0}"";filename=""{1}""" & strLineSpacing & " Content-Type: application/octet-stream" & strLineSpacing & strLineSpacing, "file", "tmp.result")
        ' The content length set below must match the bytes written exactly: the opening boundary
        ' is the boundary plus 6 bytes (CRLF, "--", CRLF), the closing one is 2 bytes longer
        ' because of its trailing "--", hence data + header + twice the opening length + 2.
        Dim contentDispositionHeader As Byte() = System.Text.Encoding.UTF8.GetBytes(contentDisposition)

        ' Set Request Content-Length
        objRequest.ContentLength = fileBytes + contentDispositionHeader.Length + (startBoundary.Length * 2) + 2

        ' Write to Request Stream
        Using requestStream As Stream = objRequest.GetRequestStream()
            ' add the boundary
            requestStream.Write(startBoundary, 0, startBoundary.Length)
            ' add the content disposition
            requestStream.Write(contentDispositionHeader, 0, contentDispositionHeader.Length)
            ' Stream out the data in Chunks to the server
            Dim nCount As Integer = 0
            ' Writes in 16384-byte chunks; the last chunk shrinks to what remains, so 40,000 bytes
            ' go out as 16384, 16384 and 7232.
            While (nCount < fileBytes)
                Dim bufferSize As Integer = nChunkSize
                If bufferSize > fileBytes - nCount Then bufferSize = fileBytes - nCount

                ' Write Chunk Data Into Request Stream
                requestStream.Write(data, nCount, bufferSize)
                requestStream.Flush()

                ' Increment the source with the buffer size
                nCount += bufferSize
            End While
            ' add the end boundary
            startBoundary = System.Text.Encoding.ASCII.GetBytes(strLineSpacing & "--" & boundary & "--" & strLineSpacing)
            ' The closing delimiter adds "--" after the boundary, ending the multipart body.
            requestStream.Write(startBoundary, 0, startBoundary.Length)
        End Using

        ' Handle Response Stream
        Using responseStream As Stream = CType(objRequest.GetResponse(), HttpWebResponse).GetResponseStream()
            ' Create a Binary Reader to read the byte array
            Using binReader As New BinaryReader(responseStream)
                ' Create a Memory Stream to cache entire response
                Using memStream As New MemoryStream
                    ' BinaryReader.ReadBytes returns fewer bytes than asked only at the end of the
                    ' stream, so a short or empty block ends the loop; every block is appended to
                    ' the memory stream first.
                    Dim nOffset As Integer = 0
                    Dim nReadBytes As Integer = 0
                    Do
                        ' Read the next Chunk
                        Dim bytData As Byte() = binReader.ReadBytes(16384)

                        If Not bytData Is Nothing AndAlso bytData.Length > 0 Then
                            ' Get the actual number of bytes read
                            nReadBytes = bytData.Length

                            ' Write to the memorystream to avoid lost bytes
                            memStream.Write(bytData, 0, nReadBytes)

                            ' Increase the offset to the new position
                            nOffset += nReadBytes
                        Else
                            ' 0 bytes read so we can assume we are at the end
                            nReadBytes = 0
                        End If
                        ' Continue with loop until bytes/Read < chunksize. i.e last chunk.
                    Loop While nReadBytes >= 16384

                    ' Zero Bytes Left
                    ' Read out String Bytes (Error Message if any)
                    nReadBytes = CInt(memStream.Length)
                    ' An empty response leaves the result Nothing; otherwise the collected bytes
                    ' are copied into an exactly sized array.
                    If nReadBytes > 0 Then
                        ReDim bytOutput(nReadBytes - 1)
                        memStream.Position = 0
                        memStream.Read(bytOutput, 0, nReadBytes)
                    End If
                End Using
            End Using
        End Using

        Return bytOutput

    End Function
    ''' <summary>
    ''' Any exception from the storage lookup is swallowed and defaultValue returned, so a missing
    ''' resource and a storage failure look the same to the caller.
    ''' </summary>
    Public Function GetResourceString(ByVal veltadorStorage As IStorage, ByVal resourceName As String, ByVal language As String, Optional ByVal defaultValue As String = "") As String
        Try
            Return veltadorStorage.GetString(resourceName, language)
        Catch
            Return defaultValue
        End Try
    End Function

End Module
