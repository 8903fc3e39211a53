' Reads and writes test definitions and result data for one storage back end by overriding
' IStorage members. Each override chooses between XML files on disk and SQL stored procedures
' according to ResultsType or ResourcesType. When its own case produces no answer, most overrides
' defer to the base implementation. GetTest is the largest path: it returns published test XML, or
' a test it assembles from database form rows merged into a template test, or embedded adaptive
' XML when running an adaptive simulation.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports BRIDATOR.Data
Imports BRIDATOR.Data.TypeInfo
Imports Newtonsoft.Json

' Storage
Partial Public Class Storage
    Inherits IStorage

#Region " Member Declarations "
    Private Const MODULE_NAME As String = "Storage"

    Private Const DEFAULT_USERINTERFACE As String = "DefaultUserInterface"

#End Region

#Region " Properties "

    ''' <summary>
    ''' The getter reports True whenever IsAdaptiveSimulation is set, whatever was stored. The
    ''' setter only writes the base value, so assigning False during an adaptive simulation still
    ''' reads back True.
    ''' </summary>
    Public Overrides Property IgnoreCache As Boolean
        Get
            Return IsAdaptiveSimulation OrElse MyBase.IgnoreCache
        End Get
        Set(value As Boolean)
            MyBase.IgnoreCache = value
        End Set
    End Property

#End Region

#Region "Member Variables"
    Private mobjAddinPropertyXml As System.Xml.XPath.XPathNavigator
    Private mintVersion As Short

    'File Version specific variables
    Private mobjFile As System.IO.FileStream

    'Files related variables
    Private mlngLength As Integer
    Private mlngOffset As Integer

    'Compression
    Private mstrCompressionMethod As String

    'Encryption
    Private mstrEncryptionMethod As String
    Private mstrEncryptionKey As String

    'Local variables

    'Programs

    Private Const chunkSize As Integer = 65536
#End Region


    ''' <summary>
    ''' Looks up the resource keyed as container\_Classification_testName in "ENU"; for container
    ''' "Prog" and test "T1" the key is "Prog\_Classification_T1". Any exception from the lookup is
    ''' absorbed, and the caller gets an empty Classifications root instead.
    ''' </summary>
    Public Overrides Function GetClassifications(containerName As String, testName As String) As String
        Try
            Return GetString(containerName & "\" & "_Classification_" & testName, "ENU")
        Catch ex As Exception
            'just return an empty set
        End Try
        Return "<Classifications />"
    End Function

    ''' <summary>
    ''' Records a start error against a result in whichever store ResultsType selects, then always
    ''' returns whatever the base implementation returns. Storage types other than files and
    ''' database get only the base call.
    ''' </summary>
    Public Overrides Function UpdateStartError(resultId As Long, jsonStartError As String) As String
        ' Deserialization runs before the storage switch, so malformed JSON throws before anything
        ' is written.
        Dim startError = JsonConvert.DeserializeObject(Of StartErrorType)(jsonStartError)

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                Dim objXmlDoc As System.Xml.XmlDocument = Nothing

                Dim strStartFileName As String
                ' No separator is inserted, so ResultsLocation and ResultsPrefix must already form
                ' a path prefix, e.g. "C:\Results\" + "R" + 42 + ".starts" gives
                ' "C:\Results\R42.starts".
                strStartFileName = ResultsLocation & ResultsPrefix & resultId.ToString() & ".starts"
                ' When no starts file exists, nothing is recorded on disk and the method still
                ' falls through to the base call.
                If File.Exists(strStartFileName) = True Then
                    objXmlDoc = VELTADORUtility.GetSecureResultXmlFile(strStartFileName)

                    Dim objXNLStarts As System.Xml.XmlNodeList = objXmlDoc.DocumentElement.SelectNodes("Start")
                    If objXNLStarts.Count > 0 Then
                        ' Only the last Start element, the most recent start, is updated.
                        Dim objXEStart As System.Xml.XmlElement = DirectCast(objXNLStarts.Item(objXNLStarts.Count - 1), Xml.XmlElement)
                        ' The update happens only while StartErrorCode is missing (read through
                        ' the "0" default) or still "0", so an error already recorded is never
                        ' overwritten by a later one.
                        If VELTADORUtility.GetAttributeValue(objXEStart, "StartErrorCode", "0").Equals("0", StringComparison.Ordinal) Then
                            VELTADORUtility.SetAttributeValue(objXEStart, "StartErrorCode", startError.errorCode.ToString)
                            VELTADORUtility.SetAttributeValue(objXEStart, "ErrorLine", startError.errorLine.ToString)
                            ' The code and line are always written, but the URL and message only
                            ' when non-empty, so an empty value leaves no attribute behind.
                            If Not String.IsNullOrEmpty(startError.errorUrl) Then VELTADORUtility.SetAttributeValue(objXEStart, "ErrorUrl", startError.errorUrl)
                            If Not String.IsNullOrEmpty(startError.errorMsg) Then VELTADORUtility.SetAttributeValue(objXEStart, "ErrorMessage", startError.errorMsg)

                            ' The file is saved only when the attributes were actually changed.
                            VELTADORUtility.SaveSecureResultXmlFile(objXmlDoc, strStartFileName)
                        End If
                    End If
                End If
            Case IStorage.EnumStorageLocation.slDatabase
                ' VB array bounds are inclusive, so (4) gives the five slots filled below.
                Dim objParams(4) As SqlParameter
                objParams(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                objParams(1) = SqlHelper.MakeParam("@StartErrorCode", SqlDbType.Int, 4, startError.errorCode)
                objParams(2) = SqlHelper.MakeParam("@ErrorLine", SqlDbType.Int, 4, startError.errorLine)
                ' The parameter size is the string's length, 0 for Nothing, and a Nothing value is
                ' sent as DBNull so the procedure receives SQL NULL rather than an empty string.
                objParams(3) = SqlHelper.MakeParam("@ErrorUrl", SqlDbType.VarChar, If(startError.errorUrl, String.Empty).Length, If(CObj(startError.errorUrl), DBNull.Value))
                objParams(4) = SqlHelper.MakeParam("@ErrorMsg", SqlDbType.VarChar, If(startError.errorMsg, String.Empty).Length, If(CObj(startError.errorMsg), DBNull.Value))
                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_UpdateStartError_01", objParams)
        End Select
        Return MyBase.UpdateStartError(resultId, jsonStartError)
    End Function

    Public Overrides Function GetOriginalTest(resultId As Long) As String
        Dim objParams As SqlParameter() = New SqlParameter(1) {}
        objParams(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
        objParams(1) = SqlHelper.MakeParam("@TestXml", SqlDbType.NVarChar, -1)
        If ResultsType = IStorage.EnumStorageLocation.slDatabase Then
            SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_GetTestXml_02", objParams)
            ' A NULL output, or any non-database store, falls through to the base implementation.
            If objParams(1).Value IsNot DBNull.Value Then Return Convert.ToString(objParams(1).Value)
        End If
        Return MyBase.GetOriginalTest(resultId)
    End Function

    ''' <summary>
    ''' Returns True as soon as the store confirms the GUID; otherwise the base implementation has
    ''' the final say.
    ''' </summary>
    Public Overrides Function IsGuidValid(resultId As Long, validationGuid As Guid) As Boolean
        Dim objParams As SqlParameter()
        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                Dim strFileName As String = ResultsLocation & ResultsPrefix & resultId.ToString & ".result"
                ' The file store keeps the current ValidationGuid and the previous
                ' LastValidationGuid on the Local element of the .result file, together with the
                ' TestModify time.
                Dim objXmlDoc As Xml.XmlDocument = VELTADORUtility.GetSecureResultXmlFile(strFileName)
                Dim objLocal As Xml.XmlElement = DirectCast(objXmlDoc.DocumentElement.SelectSingleNode("Local"), Xml.XmlElement)

                Dim currentGuid As String = VELTADORUtility.GetAttributeValue(objLocal, "ValidationGuid", "")
                Dim lastGuid As String = VELTADORUtility.GetAttributeValue(objLocal, "LastValidationGuid", "")
                Dim testModify As String = VELTADORUtility.GetAttributeValue(objLocal, "TestModify", "")
                If Not String.IsNullOrEmpty(currentGuid) OrElse (Not String.IsNullOrEmpty(lastGuid) AndAlso Not String.IsNullOrEmpty(testModify)) Then
                    ' New Guid throws a FormatException if the attribute holds text that is not a
                    ' GUID.
                    If Not String.IsNullOrEmpty(currentGuid) AndAlso New Guid(currentGuid) = validationGuid Then Return True

                    If Not String.IsNullOrEmpty(lastGuid) AndAlso Not String.IsNullOrEmpty(testModify) Then
                        ' Utc mode normalises the stored time to UTC so it compares directly
                        ' against DateTime.UtcNow.
                        Dim dtmLastExit As Date = Xml.XmlConvert.ToDateTime(testModify, Xml.XmlDateTimeSerializationMode.Utc)

                        ' The previous GUID is still accepted for five minutes around TestModify.
                        ' With TestModify 10:00:00Z, a call at 10:04:30Z gives 4.5 minutes and
                        ' passes, while 10:06:00Z gives 6 and fails. Math.Abs also admits a
                        ' TestModify up to five minutes in the future.
                        If New Guid(lastGuid) = validationGuid AndAlso Math.Abs(DateTime.UtcNow.Subtract(dtmLastExit).TotalMinutes) <= 5 Then Return True
                    End If
                End If
                Exit Select
            Case IStorage.EnumStorageLocation.slDatabase
                objParams = New SqlParameter(1) {}
                objParams(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                objParams(1) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 16, validationGuid)
                ' Only a scalar of exactly 1 counts as valid; any other value falls through to the
                ' base check.
                Dim intValid As Integer = Convert.ToInt32(SqlHelper.ExecuteScalar(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_IsGuidValid_01", objParams))
                If intValid = 1 Then Return True
                Exit Select
        End Select
        Return MyBase.IsGuidValid(resultId, validationGuid)
    End Function

    Public Overrides Function GetTest(containerName As String, testName As String) As String
        ' Delegates with form id 0.
        Return GetTest(containerName, testName, 0)
    End Function

    ''' <summary>
    ''' Three outcomes: the adaptive simulation branch returns embedded XML; file-based resources
    ''' return either published XML or a dynamically assembled test; any other ResourcesType returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetTest(containerName As String, testName As String, FormID As Long) As String
        Dim strTestXML As String = Nothing
        If Not IsAdaptiveSimulation Then
            Select Case ResourcesType
                Case IStorage.EnumStorageLocation.slFiles
                    ' The dynamic database build happens only when the location
                    ' GetResourceLocation gives for the container does not exist, ProgramID is
                    ' non-zero and results live in the database. Any one of those failing returns
                    ' the published XML instead.
                    If File.Exists(GetResourceLocation(containerName)) OrElse (ProgramID = 0 OrElse ResultsType <> IStorage.EnumStorageLocation.slDatabase) Then
                        ' The key has the form container\_PublishTestXML_testName.
                        Return GetString(containerName & "\" & "_PublishTestXML_" & testName, "ENU")
                    End If

                    Dim objForm As Xml.XmlDocument = Nothing
                    ' Holds seconds per item and later multiplies by the item count. The legacy
                    ' branch sets it to -1 when the column is NULL, and that suppresses the timing
                    ' properties further down.
                    Dim lngMaxSeconds As Long = 0
                    Try
                        Dim strTemplate As String = String.Empty
                        Dim objParams As SqlParameter()
                        Dim storedProcsName As String = "dbo.VELTADOR_Form_GetDefinition_01"
                        ' A normal call identifies the form by program and form id. A dynamic
                        ' rescore identifies it only by RescoreResultID and switches to the
                        ' rescore procedure.
                        If Not IsDynamicRescore Then
                            objParams = New SqlParameter() {
                                SqlHelper.MakeParam("@programId", SqlDbType.BigInt, 8, ProgramID),
                                SqlHelper.MakeParam("@formId", SqlDbType.BigInt, 8, FormID)
                                }
                        Else
                            objParams = New SqlParameter() {
                                SqlHelper.MakeParam("@rescoreResultId", SqlDbType.BigInt, 8, RescoreResultID)
                                }
                            storedProcsName = "dbo.VELTADOR_Rescore_GetDefinition_01"
                        End If
                        ' ResultsLocation serves as the SQL connection string here, which is why
                        ' this path requires database results.
                        Using connection = New SqlConnection(ResultsLocation)
                            Using command = New SqlCommand()
                                SqlHelper.PrepareCommand(command, connection, Nothing, CommandType.StoredProcedure, storedProcsName, objParams)
                                Using reader = command.ExecuteReader()
                                    If reader IsNot Nothing Then
                                        ' Only the first row of the first result set decides
                                        ' between the stored-XML form and the legacy multi-set
                                        ' layout.
                                        If reader.HasRows AndAlso reader.Read() Then
                                            ' The stored form carries its XML in column 0 and
                                            ' seconds per item in column 1. The template reference
                                            ' comes from the root's TemplateUrid attribute.
                                            If Not reader.IsDBNull(0) Then
                                                'Xml
                                                objForm = New Xml.XmlDocument()
                                                objForm.LoadXml(reader.GetString(0))
                                                lngMaxSeconds = reader.GetInt64(1)
                                                strTemplate = VELTADORUtility.GetAttributeValue(objForm.DocumentElement, "TemplateUrid", "")
                                            Else
                                                'Legacy - These are not scoped so need to add the first one.
                                                'Get Seconds
                                                lngMaxSeconds = -1
                                                ' Legacy layout, read strictly in order: this row
                                                ' (NULL XML plus optional seconds), then a template
                                                ' row, then items, then report groups, then
                                                ' item-to-group mappings. Each later set is read
                                                ' only if the one before it was present.
                                                If Not reader.IsDBNull(1) Then lngMaxSeconds = reader.GetInt64(1)

                                                'Template
                                                If reader.NextResult AndAlso reader.HasRows AndAlso reader.Read Then
                                                    strTemplate = reader.GetString(0)

                                                    'Item information
                                                    If reader.NextResult AndAlso reader.HasRows Then
                                                        objForm = New Xml.XmlDocument
                                                        ' The skeleton matches the shape the stored XML form
                                                        ' uses, so the merge below treats both branches the
                                                        ' same way.
                                                        objForm.LoadXml("<root><Reports /><Items /></root>")
                                                        Dim intSeq As Integer = 0
                                                        Dim objXEItems As Xml.XmlElement = DirectCast(objForm.DocumentElement.SelectSingleNode("Items"), Xml.XmlElement)
                                                        ' Item columns by position: 0 key (Int64), 1 name, 2
                                                        ' pretest flag, 3 Key1, 4 optional item type, 5
                                                        ' optional section.
                                                        While reader.Read
                                                            Dim objXEItem As Xml.XmlElement = objForm.CreateElement("Item")
                                                            Dim lngItemKey As Long = reader.GetInt64(0)
                                                            Dim strItemName As String = reader.GetString(1)
                                                            ' AppendChild returns the node it appended, so the
                                                            ' variable still refers to the attached element.
                                                            objXEItem = DirectCast(objXEItems.AppendChild(objXEItem), Xml.XmlElement)

                                                            Dim objXERP As Xml.XmlElement = objForm.CreateElement("Properties")
                                                            objXERP = DirectCast(objXEItem.AppendChild(objXERP), Xml.XmlElement)
                                                            VELTADORUtility.SetAttributeValue(objXEItem, "Name", strItemName)
                                                            ' The Key attribute is what the mapping set below
                                                            ' uses to find this item by XPath.
                                                            VELTADORUtility.SetAttributeValue(objXEItem, "Key", lngItemKey.ToString)
                                                            VELTADORUtility.SetPropertyValue(objXEItem, "Name", strItemName)
                                                            VELTADORUtility.SetPropertyValue(objXEItem, "URID", "")
                                                            If reader.GetBoolean(2) Then
                                                                VELTADORUtility.SetPropertyValue(objXEItem, "Pretest", "1")
                                                            End If

                                                            Dim strKey1 As String = reader.GetString(3)
                                                            VELTADORUtility.SetPropertyValue(objXEItem, "Key1", strKey1)

                                                            If Not reader.IsDBNull(4) Then
                                                                VELTADORUtility.SetPropertyValue(objXEItem, "ItemType", reader.GetString(4))
                                                            End If

                                                            If Not reader.IsDBNull(5) Then
                                                                VELTADORUtility.SetAttributeValue(objXEItem, "Section", reader.GetString(5))
                                                            End If

                                                            'Add extra RP information
                                                            intSeq += 1
                                                            ' InitSeq is 1-based in row order, so the third item
                                                            ' row gets "3".
                                                            VELTADORUtility.SetPropertyValue(objXEItem, "InitSeq", intSeq.ToString())
                                                            VELTADORUtility.SetPropertyValue(objXEItem, "ObjectType", "4")
                                                        End While

                                                        'Report Items
                                                        If reader.NextResult() AndAlso reader.HasRows Then
                                                            'Group Information
                                                            Dim intGroupNameCol As Integer = reader.GetOrdinal("Name")
                                                            ' Group columns are found by name rather than
                                                            ' position, so the procedure may return them in any
                                                            ' order alongside extra columns.
                                                            Dim intGroupDescriptionCol As Integer = reader.GetOrdinal("Description")

                                                            Dim objXEReport As Xml.XmlElement = DirectCast(objForm.DocumentElement.SelectSingleNode("Reports"), Xml.XmlElement)
                                                            While reader.Read()
                                                                Dim objXEGroup As Xml.XmlElement = objForm.CreateElement("Group")
                                                                objXEReport.AppendChild(objXEGroup)

                                                                Dim objXERP As Xml.XmlElement = objForm.CreateElement("Properties")
                                                                objXEGroup.AppendChild(objXERP)

                                                                VELTADORUtility.SetAttributeValue(objXEGroup, "Name", reader.GetString(intGroupNameCol))

                                                                If Not reader.IsDBNull(intGroupDescriptionCol) Then
                                                                    VELTADORUtility.SetElementValue(objXERP, "Description", reader.GetString(intGroupDescriptionCol))
                                                                Else
                                                                    ' A NULL description falls back to the group name.
                                                                    VELTADORUtility.SetElementValue(objXERP, "Description", reader.GetString(intGroupNameCol))
                                                                End If

                                                                ' Every other non-NULL column is copied as an
                                                                ' element named after the column; a column Weight
                                                                ' holding 2 becomes a Weight element with text "2".
                                                                For i As Integer = 0 To reader.FieldCount - 1
                                                                    If i <> intGroupNameCol AndAlso i <> intGroupDescriptionCol AndAlso Not reader.IsDBNull(i) Then
                                                                        VELTADORUtility.SetElementValue(objXERP, reader.GetName(i), Convert.ToString(reader.GetValue(i)))
                                                                    End If
                                                                Next
                                                                VELTADORUtility.SetElementValue(objXERP, "ScorerProgID", "1")
                                                            End While

                                                            'Item Report Mappings
                                                            If reader.NextResult AndAlso reader.HasRows Then
                                                                ' intGroupNameCol is reused here for this result
                                                                ' set's own Name column.
                                                                Dim intKeyCol As Integer = reader.GetOrdinal("Key")
                                                                intGroupNameCol = reader.GetOrdinal("Name")
                                                                While reader.Read
                                                                    Dim strGroupName As String = reader.GetString(intGroupNameCol)
                                                                    Dim intKey As Long = reader.GetInt64(intKeyCol)

                                                                    ' The item is found through its Key attribute and
                                                                    ' its Properties child receives an RP element naming
                                                                    ' the group. The group, matched by exact
                                                                    ' case-sensitive name (the first match wins),
                                                                    ' receives an Item child with the key. If either
                                                                    ' side is missing, only that side of the link is
                                                                    ' skipped.
                                                                    Dim objXEItem As Xml.XmlElement = DirectCast(objXEItems.SelectSingleNode("Item[@Key='" & intKey.ToString & "']/Properties"), Xml.XmlElement)
                                                                    Dim objXEGroup As Xml.XmlElement = Nothing
                                                                    For Each objXEFound As Xml.XmlElement In objXEReport.SelectNodes("Group")
                                                                        If String.Equals(VELTADORUtility.GetAttributeValue(objXEFound, "Name", ""), strGroupName, StringComparison.Ordinal) Then
                                                                            objXEGroup = objXEFound
                                                                            Exit For
                                                                        End If
                                                                    Next

                                                                    If objXEItem IsNot Nothing Then
                                                                        Dim objXERP As Xml.XmlElement = objForm.CreateElement("RP")
                                                                        objXERP.InnerText = strGroupName
                                                                        objXEItem.AppendChild(objXERP)
                                                                    End If

                                                                    If objXEGroup IsNot Nothing Then
                                                                        Dim objXEIG As Xml.XmlElement = objForm.CreateElement("Item")
                                                                        VELTADORUtility.SetAttributeValue(objXEIG, "Key", intKey.ToString)
                                                                        objXEGroup.AppendChild(objXEIG)
                                                                    End If
                                                                End While
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Reached with no form when the first row is absent or the
                                        ' legacy template set is missing; both are reported as
                                        ' missing test data.
                                        If objForm Is Nothing Then
                                            Throw New Exception("There was no data and/or file found for the following test: " & containerName & "/" & testName)
                                        End If
                                    Else
                                        Throw New Exception("An error occurred while attempting to retrieve xml for the following test: " & containerName & "/" & testName)
                                    End If
                                End Using
                            End Using
                        End Using

                        Dim strProgram As String = Nothing
                        Dim strURID As String = Nothing

                        ' The template reference is split into program and URID, and the
                        ' template's published XML is loaded from program\_PublishTestXML_URID
                        ' (Chr(92) is a backslash).
                        VELTADORUtility.SplitURID(strTemplate, strProgram, Nothing, strURID, "")
                        Dim objTestXML As New Xml.XmlDocument()
                        objTestXML.LoadXml(GetString(strProgram + Chr(92) + "_PublishTestXML_" + strURID, "ENU"))

                        ' The first Group with a LinkID attribute below Test is the placeholder
                        ' where form items go. Without one, no items or reports are merged and
                        ' only the Test attributes below are set.
                        Dim objXNLStartGroup As Xml.XmlElement = DirectCast(objTestXML.DocumentElement.SelectSingleNode("Test//Group[@LinkID]"), Xml.XmlElement)
                        Dim objXEAddGroup As Xml.XmlElement = Nothing
                        If objXNLStartGroup IsNot Nothing Then
                            Dim objXETest As Xml.XmlElement = DirectCast(objXNLStartGroup.ParentNode, Xml.XmlElement)
                            Dim objXNL_LDBItems As Xml.XmlNodeList = objForm.DocumentElement.SelectNodes("Items/*")

                            If lngMaxSeconds >= 0 Then
                                ' The time limit is per-item seconds times item count: 90 seconds
                                ' and 20 items give 1800. A value of -1 leaves the template's
                                ' timing untouched.
                                VELTADORUtility.SetPropertyValue(objXETest, "MaxTime", Convert.ToString(lngMaxSeconds * objXNL_LDBItems.Count))
                                VELTADORUtility.SetPropertyValue(objXETest, "TimeRemaining", Convert.ToString(lngMaxSeconds * objXNL_LDBItems.Count))
                            End If

                            'Insert each item into the appropriate location in the template
                            Dim strSection As String = String.Empty
                            ' Keys for generated section groups start at this value and grow by
                            ' &H100000000 per new section, so the second section's key is the
                            ' first plus 4294967296.
                            Dim lngNextKey As Long = &H1000000100000000
                            For Each objXEItem As Xml.XmlElement In objXNL_LDBItems
                                Dim objXEInsertItem As Xml.XmlElement = DirectCast(objTestXML.ImportNode(objXEItem, True), System.Xml.XmlElement)
                                Dim sectionName As String = VELTADORUtility.GetAttributeValue(objXEInsertItem, "Section", "")

                                'Add Section
                                If Not String.IsNullOrEmpty(sectionName) AndAlso Not sectionName.Equals(strSection, StringComparison.OrdinalIgnoreCase) Then
                                    objXEAddGroup = objTestXML.CreateElement("Group")
                                    VELTADORUtility.SetAttributeValue(objXEAddGroup, "Key", lngNextKey.ToString())
                                    lngNextKey += &H100000000
                                    VELTADORUtility.SetAttributeValue(objXEAddGroup, "Name", sectionName)
                                    VELTADORUtility.SetPropertyValue(objXEAddGroup, "Name", sectionName)
                                    VELTADORUtility.SetPropertyValue(objXEAddGroup, "OT", "2")
                                    VELTADORUtility.SetPropertyValue(objXEAddGroup, "Attempt", "1")
                                    VELTADORUtility.SetPropertyValue(objXEAddGroup, "ScorerProgID", "1")
                                    strSection = sectionName
                                    ' Groups and loose items both go before the placeholder, so
                                    ' the form's item order is kept.
                                    objXETest.InsertBefore(objXEAddGroup, objXNLStartGroup)
                                ElseIf String.IsNullOrEmpty(sectionName) Then
                                    strSection = String.Empty
                                    objXEAddGroup = Nothing
                                End If

                                ' The Section attribute only steers placement and is stripped from
                                ' the imported item.
                                If Not String.IsNullOrEmpty(sectionName) Then objXEInsertItem.RemoveAttribute("Section")

                                If objXEAddGroup IsNot Nothing Then
                                    'Insert into the current sectional group
                                    objXEAddGroup.AppendChild(objXEInsertItem)
                                Else
                                    'Insert one at a time before the Start group
                                    objXETest.InsertBefore(objXEInsertItem, objXNLStartGroup)
                                End If
                            Next

                            ' The placeholder is removed only after the loop, because every
                            ' InsertBefore above uses it as the anchor.
                            objXETest.RemoveChild(objXNLStartGroup)

                            ' get Report xml 
                            Dim objXEReport As Xml.XmlElement = DirectCast(objTestXML.DocumentElement.SelectSingleNode("Report"), Xml.XmlElement)
                            ' A template without a Report element gets one, so the form's report
                            ' groups always have a parent.
                            If objXEReport Is Nothing Then
                                objXEReport = objTestXML.CreateElement("Report")
                                objTestXML.DocumentElement.AppendChild(objXEReport)
                            End If

                            objXNL_LDBItems = objForm.DocumentElement.SelectNodes("Reports/Group")

                            For Each objXEGroup As Xml.XmlElement In objXNL_LDBItems
                                Dim objXEInsertReport As Xml.XmlElement = DirectCast(objTestXML.ImportNode(objXEGroup, True), System.Xml.XmlElement)
                                objXEReport.AppendChild(objXEInsertReport)
                            Next
                        End If

                        ' The Test element is stamped with the requested name and the template's
                        ' program and reference, and is marked as dynamically built.
                        Dim objXETestElement As Xml.XmlElement = DirectCast(objTestXML.DocumentElement.SelectSingleNode("Test"), Xml.XmlElement)

                        VELTADORUtility.SetAttributeValue(objXETestElement, "Name", testName)
                        VELTADORUtility.SetAttributeValue(objXETestElement, "TemplateName", strProgram)
                        VELTADORUtility.SetAttributeValue(objXETestElement, "TemplateUrid", strTemplate)
                        VELTADORUtility.SetAttributeValue(objXETestElement, "DynamicTest", "1")

                        Return objTestXML.OuterXml

                    Catch ex As Exception
                        ' A missing stored procedure is reported as a missing resource: a 404
                        ' HttpException inside a web request, otherwise a FileNotFoundException.
                        ' Any other failure is rethrown with its stack intact.
                        If ex.Message.IndexOf("could not find stored procedure", StringComparison.OrdinalIgnoreCase) <> -1 Then
                            If HttpContext.Current IsNot Nothing Then
                                Throw New HttpException(404, "A file was not found for the following resource: " & containerName & "\" & testName & ".")
                            End If
                            Throw New FileNotFoundException("A file was not found for the following resource: " & containerName & "\" & testName & ".")
                        End If
                        Throw
                    End Try
                ' Other resource types leave strTestXML as Nothing, and that is what the method
                ' returns.
                Case Else
                    'do nothing now
            End Select
        Else
            ' Adaptive simulation sets Version and ResourceType as side effects before returning
            ' the embedded XML.
            Version = 1
            ResourceType = EnumResourceTypes.restAdaptive
            ' Only the exact text Name="AdaptiveSimulation" is replaced, so a test named "Quiz"
            ' yields Name="Quiz".
            strTestXML = Resources.GetResource("AdaptiveTestXml").Replace("Name=""AdaptiveSimulation""", String.Format("Name=""{0}""", testName))
        End If
        Return strTestXML
    End Function
End Class
