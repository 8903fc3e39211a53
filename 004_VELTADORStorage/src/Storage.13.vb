' Runs this class's result-storage stored procedures, either directly against the database named
' by ResultsLocation or, in file mode, through a remote query page. Each public method builds a
' SqlParameter array with MakeParam and branches on ResultsType: database mode calls SqlHelper,
' while in file mode most methods go through ExecuteRemoteDataset or ExecuteRemoteNonQuery, two
' run nothing, and LogoutResult edits the .result and .background files. The remote path turns the
' procedure name and parameters into an <sp> XML document with CreateRemoteXml and uploads it in
' the secure byte format. It then copies the returned output values back into the same parameter
' objects. ExecuteNonQueryStoredProcedure parses that same parameter XML shape back into
' SqlParameters.
Imports System.Configuration
Imports System.IO
Imports System.Security.Permissions
Imports System.Text
Imports System.Web
Imports System.Globalization
Imports System.Xml


Imports BRIDATOR.Data
Imports BRIDATOR.Data.SqlHelper
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data

Partial Public Class Storage

    Inherits IStorage

    ''' <summary>
    ''' Returns the first column of every row as one comma-separated string, or an empty string when
    ''' there is no single result table or it has no rows.
    ''' </summary>
    Public Overrides Function GetSetURIDs(ByVal resultId As Int64) As String
        Dim setURIList As New StringBuilder
        Dim ds As DataSet = Nothing
        Dim sqlParameters(0) As SqlParameter
        sqlParameters(0) = MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)

        ' Any ResultsType other than these two leaves ds as Nothing, so the method returns an
        ' empty string.
        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ds = ExecuteRemoteDataset(resultId, "dbo.VELTADOR74_0_GetSetURIDs", sqlParameters)

            Case IStorage.EnumStorageLocation.slDatabase
                ds = ExecuteDataset(ResultsLocation, System.Data.CommandType.StoredProcedure, "dbo.VELTADOR74_0_GetSetURIDs", sqlParameters)

        End Select

        ' Exactly one table is required; a procedure that returns several result sets yields an
        ' empty string.
        If Not ds Is Nothing AndAlso ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                If setURIList.Length > 0 Then setURIList.Append(",")
                ' Commas inside a value are escaped as %2C so a caller can split on commas. For
                ' example, rows "A,B" and "C" give "A%2CB,C".
                setURIList.Append(Convert.ToString(row(0)).Replace(",", "%2C"))
            Next
        End If

        Return setURIList.ToString
    End Function

    Public Overrides Function GroupQuestionsExist(ByVal cohortId As Int64, ByVal eventId As Int64, ByVal institutionId As Int64) As Boolean
        Dim groupQuestions As Boolean

        ' Four slots: three inputs and the @Exists output read back after the call.
        Dim sqlParameters(3) As SqlParameter
        sqlParameters(0) = MakeParam("@CohortID", SqlDbType.BigInt, 8, cohortId)
        sqlParameters(1) = MakeParam("@EventID", SqlDbType.BigInt, 8, eventId)

        If Not eventId = 0 Then
            sqlParameters(1) = MakeParam("@EventID", SqlDbType.BigInt, 8, eventId)
        Else
            sqlParameters(1) = MakeParam("@EventID", SqlDbType.BigInt, 8, DBNull.Value)
        End If

        If Not institutionId = 0 Then
            sqlParameters(2) = MakeParam("@InstitutionID", SqlDbType.BigInt, 8, institutionId)
        Else
            sqlParameters(2) = MakeParam("@InstitutionID", SqlDbType.BigInt, 8, DBNull.Value)
        End If


        sqlParameters(3) = MakeParam("@Exists", SqlDbType.Bit)

        ' In file mode no procedure is run, so the result depends only on the value MakeParam left
        ' in the output parameter.
        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
            Case IStorage.EnumStorageLocation.slDatabase
                Call SqlHelper.ExecuteNonQuery(ResultsLocation, System.Data.CommandType.StoredProcedure, "dbo.VELTADOR_Setup_GroupQuestionsExist_02", sqlParameters)
        End Select

        ' Both a NULL output and a false bit give False.
        If Not sqlParameters(3).Value Is DBNull.Value AndAlso Convert.ToBoolean(sqlParameters(3).Value) Then
            groupQuestions = True
        Else
            groupQuestions = False
        End If

        Return groupQuestions

    End Function

    ''' <summary>
    ''' Same comma-joined, comma-escaped output as GetSetURIDs, optionally filtered by section name.
    ''' </summary>
    Public Overrides Function GetSetList(ByVal sectionName As String, ByVal resultId As Int64) As String


        Dim setList As New StringBuilder
        Dim ds As DataSet = Nothing
        Dim sqlParameters(1) As SqlParameter
        sqlParameters(0) = MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
        ' A null or empty section name is sent as SQL NULL, which leaves the filtering to the
        ' procedure.
        If String.IsNullOrEmpty(sectionName) Then
            sqlParameters(1) = MakeParam("@SectionName", SqlDbType.VarChar, 0, DBNull.Value)
        Else

            ' The parameter size is taken from the string's own length, so the full value is sent
            ' without truncation.
            sqlParameters(1) = MakeParam("@SectionName", SqlDbType.VarChar, sectionName.Length, sectionName)
        End If

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ds = ExecuteRemoteDataset(resultId, "dbo.VELTADOR63_0_GetSetList", sqlParameters)

            Case IStorage.EnumStorageLocation.slDatabase
                ds = ExecuteDataset(ResultsLocation, System.Data.CommandType.StoredProcedure, "dbo.VELTADOR63_0_GetSetList", sqlParameters)

        End Select

        If Not ds Is Nothing AndAlso ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                If setList.Length > 0 Then setList.Append(",")
                setList.Append(Convert.ToString(row(0)).Replace(",", "%2C"))
            Next
        End If

        Return setList.ToString
    End Function

    ''' <summary>
    ''' The value is prefixed directly to "VELTADORVersions/", so it must end with a slash.
    ''' </summary>
    Private Function RemoteServerRoot() As String
        Return ConfigurationManager.AppSettings("REMOTE_SERVER_SERVICE")
    End Function

    ''' <summary>
    ''' Decides whether ExecuteRemoteStoreProcedure performs the upload at all.
    ''' </summary>
    Private Function IsRemoteServer() As Boolean
        Return VELTADORUtility.IsRemoteServer
    End Function

    Private Function CreateRemoteXml(ByVal storedProcedureName As String, ByVal sqlParameters As SqlParameter(), ByVal callType As Integer) As System.Xml.XmlDocument
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml("<sp />")

        VELTADORUtility.SetAttributeValue(doc.DocumentElement, "name", storedProcedureName)
        VELTADORUtility.SetAttributeValue(doc.DocumentElement, "type", callType.ToString)

        For Each sp As SqlParameter In sqlParameters
            Dim eParam As System.Xml.XmlElement = doc.CreateElement("parameter")
            VELTADORUtility.SetAttributeValue(eParam, "name", sp.ParameterName)
            VELTADORUtility.SetAttributeValue(eParam, "type", sp.SqlDbType.ToString)
            VELTADORUtility.SetAttributeValue(eParam, "direction", sp.Direction.ToString)
            ' Size and precision are written only when positive, so the reader keeps its defaults
            ' when the attribute is missing.
            If sp.Size > 0 Then VELTADORUtility.SetAttributeValue(eParam, "size", sp.Size.ToString)
            If sp.Precision > 0 Then VELTADORUtility.SetAttributeValue(eParam, "precision", sp.Precision.ToString)
            ' A DBNull value is represented by leaving out the value attribute, and the reader
            ' treats a missing value attribute as null.
            If Not sp.Value Is DBNull.Value Then VELTADORUtility.SetAttributeValue(eParam, "value", Convert.ToString(sp.Value))
            doc.DocumentElement.AppendChild(eParam)
        Next

        Return doc
    End Function

    ''' <summary>
    ''' Starts from the base class's change XML and adds completeclosed="1" to its root when the
    ''' updates procedure's first cell is true.
    ''' </summary>
    Public Overrides Function GetResultChangeXml(ByVal resultId As Long) As System.Xml.XmlDocument
        Dim sqlParameters(0) As SqlParameter

        Dim xOut As System.Xml.XmlDocument = MyBase.GetResultChangeXml(resultId)

        Dim dsChanges As DataSet = Nothing

        sqlParameters(0) = MakeParam("@resultID", SqlDbType.BigInt, 8, resultId)

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                dsChanges = ExecuteRemoteDataset(resultId, "dbo.VELTADOR_Result_GetUpdates_01", sqlParameters)

            Case IStorage.EnumStorageLocation.slDatabase
                dsChanges = ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_GetUpdates_01", sqlParameters)

        End Select

        ' An empty result, a NULL first cell or a false value leaves the base document unchanged.
        If dsChanges IsNot Nothing AndAlso dsChanges.Tables.Count > 0 AndAlso dsChanges.Tables(0).Rows.Count > 0 AndAlso Not dsChanges.Tables(0).Rows(0).IsNull(0) Then
            If Convert.ToBoolean(dsChanges.Tables(0).Rows(0)(0)) Then
                VELTADORUtility.SetAttributeValue(xOut.DocumentElement, "completeclosed", "1")
            End If
        End If

        Return xOut
    End Function

    ''' <summary>
    ''' The base logout runs first, then the storage-specific part. Database mode hands the work to
    ''' a procedure; file mode rewrites the validation attributes in the result's files.
    ''' </summary>
    Public Overrides Sub LogoutResult(ByVal resultId As Int64)
        MyBase.LogoutResult(resultId)

        Dim sqlParameters(0) As SqlParameter
        sqlParameters(0) = MakeParam("@resultID", SqlDbType.BigInt, 8, resultId)

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ' File names are ResultsLocation, then ResultsPrefix, then the result id, then the
                ' extension, for example prefix "R" and id 42 give R42.result.
                Dim xDoc As System.Xml.XmlDocument = VELTADORUtility.GetSecureResultXmlFile(ResultsLocation & ResultsPrefix & resultId.ToString & ".result")
                Dim eLocal As System.Xml.XmlElement = xDoc.DocumentElement.SelectSingleNode("Local")
                Dim validationGuid As String = VELTADORUtility.GetAttributeValue(eLocal, "ValidationGuid", "")
                ' Start Guid is only used internally in Server.PreLogin.  Do not try to use it anywhere else!
                Dim startGuid As String = VELTADORUtility.GetAttributeValue(eLocal, "StartGuid", "")

                Dim lastValidationGuid As String = VELTADORUtility.GetAttributeValue(eLocal, "LastValidationGuid", "")
                ' A missing SaveCounter counts as 1 on the .result side and 0 on the .background
                ' side, so a missing background counter never counts as newer.
                Dim saveCounter As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(eLocal, "SaveCounter", "1"))
                Dim xDocBackground As System.Xml.XmlDocument = VELTADORUtility.GetSecureResultXmlFile(ResultsLocation & ResultsPrefix & resultId.ToString & ".background")
                ' The answer "xml" that indicates whether this result is valid or not, is always in the .result file.
                ' Determine whether a check is necessary to see if the .result file has just been updated while the user was logged in for this result, and therefore might have invalidated the wrong login.
                Dim backgroundSaveCounter As Integer = 0
                If xDocBackground IsNot Nothing Then
                    backgroundSaveCounter = Convert.ToInt32(VELTADORUtility.GetAttributeValue(xDocBackground.DocumentElement, "SaveCounter", "0"))
                    ' A new GUID is issued only when the background file holds the same
                    ' ValidationGuid and a higher save count. For example, result counter 3 and
                    ' background counter 5 with matching GUIDs gives a fresh GUID, while counters
                    ' 5 and 5 clear it.
                    If VELTADORUtility.GetAttributeValue(xDocBackground.DocumentElement, "ValidationGuid", "") = validationGuid AndAlso backgroundSaveCounter > saveCounter Then
                        ' The GUID is stored upper-case, and the text-form comparison above
                        ' depends on a consistent case.
                        validationGuid = System.Guid.NewGuid.ToString.ToUpperInvariant
                        ' Clearing the background copy stops that GUID from matching again on a
                        ' later logout.
                        VELTADORUtility.SetAttributeValue(xDocBackground.DocumentElement, "ValidationGuid", "")
                        VELTADORUtility.SaveSecureResultXmlFile(xDocBackground, ResultsLocation & ResultsPrefix & resultId.ToString & ".background")
                    Else
                        validationGuid = ""
                    End If
                Else
                    validationGuid = ""
                End If
                ' Whatever was decided above, the start and last-validation GUIDs are always
                ' cleared before the .result file is saved.
                VELTADORUtility.SetAttributeValue(eLocal, "ValidationGuid", validationGuid)
                VELTADORUtility.SetAttributeValue(eLocal, "StartGuid", "")
                VELTADORUtility.SetAttributeValue(eLocal, "LastValidationGuid", "")
                VELTADORUtility.SaveSecureResultXmlFile(xDoc, ResultsLocation & ResultsPrefix & resultId.ToString & ".result")

            Case IStorage.EnumStorageLocation.slDatabase
                Call SqlHelper.ExecuteNonQuery(ResultsLocation, System.Data.CommandType.StoredProcedure, "dbo.VELTADOR_Result_Logout_01", sqlParameters)
        End Select
    End Sub

    ''' <summary>
    ''' Uploads the serialized call to the remote Query.aspx and applies the returned output
    ''' parameters to sqlParameters in place. When IsRemoteServer is false nothing is sent and
    ''' Nothing is returned.
    ''' </summary>
    Private Function ExecuteRemoteStoreProcedure(ByVal ResultID As Long, ByVal storedProcedureName As String, ByVal sqlParameters As SqlParameter(), ByVal callType As Integer) As System.Xml.XmlDocument
        Dim xDoc As System.Xml.XmlDocument = Nothing

        If IsRemoteServer() Then
            ' The executing assembly's version picks the VELTADORVersions folder, so the remote
            ' side must host a matching version path.
            Dim verString As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
            Dim doc As System.Xml.XmlDocument = CreateRemoteXml(storedProcedureName, sqlParameters, callType)
            If doc IsNot Nothing Then
                ' The query string carries the result id, ProgramID, the fixed "ENU" and the start
                ' GUID for this result.
                Dim url As String = String.Concat(RemoteServerRoot(), "VELTADORVersions/", verString, "/Hybrid/Query.aspx?data=", SecureQueryString.BuildQueryStringData(ResultID, ProgramID, "ENU", CType(Me, IStorage).GetStartGuid(ResultID)))
                Dim requestByte As Byte() = VELTADORUtility.GetSecureResultFileByteArray(doc)
                Dim responseByte As Byte() = VELTADORUtility.UploadData(url, requestByte)
                If responseByte IsNot Nothing Then
                    xDoc = VELTADORUtility.GetXMLFromSecureResultFileByteArray(responseByte)

                    ' Any error attribute other than "0" becomes an exception that carries the
                    ' remote error code.
                    If Not VELTADORUtility.GetAttributeValue(xDoc.DocumentElement, "error", "0").Equals("0", StringComparison.Ordinal) Then
                        Throw New Exception("Error " & VELTADORUtility.GetAttributeValue(xDoc.DocumentElement, "error", "0") & " occurred while attempting to execute a remote stored procedure.")
                    End If

                    Dim eParams As System.Xml.XmlNodeList = xDoc.DocumentElement.SelectNodes("parameter")
                    For Each eParam As System.Xml.XmlElement In eParams
                        Dim paramName As String = VELTADORUtility.GetAttributeValue(eParam, "name", "")
                        Dim paramValue As String = VELTADORUtility.GetAttributeValue(eParam, "value", "")
                        Dim paramIndex As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(eParam, "index", "-1"))
                        ' A returned value is applied only when its index lies inside the array
                        ' and the parameter at that index has the same name, ignoring case.
                        ' Entries that fail either check are ignored.
                        If paramIndex >= 0 AndAlso paramIndex < sqlParameters.Length AndAlso sqlParameters(paramIndex).ParameterName.Equals(paramName, StringComparison.OrdinalIgnoreCase) Then
                            With sqlParameters(paramIndex)
                                ' The text is converted by the parameter's SqlDbType using the
                                ' invariant culture, so "1.5" reads the same on every server
                                ' locale. A missing value attribute becomes 0, or Date.MinValue
                                ' for date types.
                                Select Case .SqlDbType
                                    Case SqlDbType.BigInt
                                        .Value = Convert.ToInt64(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.Int
                                        .Value = Convert.ToInt32(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.SmallInt
                                        .Value = Convert.ToInt16(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.TinyInt
                                        .Value = Convert.ToByte(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.DateTime, SqlDbType.SmallDateTime, SqlDbType.Date, SqlDbType.DateTime2
                                        .Value = Convert.ToDateTime(VELTADORUtility.GetAttributeValue(eParam, "value", Date.MinValue.ToString), CultureInfo.InvariantCulture)

                                    Case SqlDbType.Decimal
                                        .Value = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.Float
                                        .Value = Convert.ToDouble(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    Case SqlDbType.Real
                                        .Value = Convert.ToSingle(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                                    ' Every other type, including string types, is given the raw
                                    ' text.
                                    Case Else
                                        .Value = VELTADORUtility.GetAttributeValue(eParam, "value", "")

                                End Select
                            End With
                        End If
                    Next
                Else
                    ' A null response is treated as a failure of the remote call.
                    Throw New Exception("An error occurred while attempting to execute a remote stored procedure.")
                End If
            End If
        End If

        Return xDoc
    End Function

    ''' <summary>
    ''' The remote response carries the result set as DataSet XML in the text of its "dataset"
    ''' element. This reads DocumentElement without a check, so it depends on
    ''' ExecuteRemoteStoreProcedure having returned a document, which happens only on a remote
    ''' server.
    ''' </summary>
    Private Function ExecuteRemoteDataset(ByVal ResultID As Int64, ByVal storedProcedureName As String, ByVal sqlParameters As SqlParameter()) As DataSet
        Dim xDoc As System.Xml.XmlDocument = ExecuteRemoteStoreProcedure(ResultID, storedProcedureName, sqlParameters, 1)
        Dim eOut As System.Xml.XmlElement = xDoc.DocumentElement.SelectSingleNode("dataset")
        Dim ds As New DataSet
        Using reader As StringReader = New StringReader(eOut.InnerText)
            ds.ReadXml(reader)
        End Using

        Return ds
    End Function

    ''' <summary>
    ''' Output values still come back through sqlParameters, because ExecuteRemoteStoreProcedure
    ''' updates them in place.
    ''' </summary>
    Private Sub ExecuteRemoteNonQuery(ByVal ResultID As Int64, ByVal storedProcedureName As String, ByVal sqlParameters As SqlParameter())
        Call ExecuteRemoteStoreProcedure(ResultID, storedProcedureName, sqlParameters, 0)
    End Sub

    Public Overrides Function CustomStoredProcedure(storedProcedureName As String, resultId As Long) As String
        Dim ds As DataSet = Nothing
        Dim sqlParameters(0) As SqlParameter
        sqlParameters(0) = MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)

        Try

            Select Case ResultsType
                Case IStorage.EnumStorageLocation.slFiles
                    ds = ExecuteRemoteDataset(resultId, storedProcedureName, sqlParameters)

                Case IStorage.EnumStorageLocation.slDatabase
                    ds = ExecuteDataset(ResultsLocation, System.Data.CommandType.StoredProcedure, storedProcedureName, sqlParameters)

            End Select

            ' No table or no rows gives an empty string.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Return Convert.ToString(ds.Tables(0).Rows(0)(0))
            End If

        Catch ex As Exception
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Rebuilds SqlParameters from XML in the CreateRemoteXml layout and runs the procedure without
    ''' returning rows. Output values are not passed back to the caller.
    ''' </summary>
    Public Overrides Sub ExecuteNonQueryStoredProcedure(storedProcedureName As String, resultId As Long, paramterXml As String)
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml(paramterXml)

        Dim params As System.Xml.XmlNodeList = doc.DocumentElement.SelectNodes("parameter")
        ' VB array bounds are inclusive, so Count - 1 gives exactly Count slots, and zero
        ' parameter elements give an empty array.
        Dim sqlParameters(params.Count - 1) As SqlParameter
        Dim paramIndex As Integer = 0

        For Each eParam As System.Xml.XmlElement In params
            sqlParameters(paramIndex) = New SqlParameter

            With sqlParameters(paramIndex)
                .ParameterName = VELTADORUtility.GetAttributeValue(eParam, "name", "")
                ' Type and direction are parsed case-insensitively by enum member name, as
                ' CreateRemoteXml writes them with ToString. A missing or unknown name throws.
                .SqlDbType = [Enum].Parse(GetType(SqlDbType), VELTADORUtility.GetAttributeValue(eParam, "type", ""), True)
                .Direction = [Enum].Parse(GetType(ParameterDirection), VELTADORUtility.GetAttributeValue(eParam, "direction", ""), True)
                If eParam.HasAttribute("size") Then .Size = Convert.ToInt32(VELTADORUtility.GetAttributeValue(eParam, "size", ""))
                If eParam.HasAttribute("precision") Then .Precision = Convert.ToByte(VELTADORUtility.GetAttributeValue(eParam, "precision", ""))
                If eParam.HasAttribute("value") Then
                    ' Value text is converted with the same invariant-culture rules used when
                    ' remote output values are applied.
                    Select Case .SqlDbType

                        Case SqlDbType.BigInt
                            .Value = Convert.ToInt64(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.Int
                            .Value = Convert.ToInt32(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.SmallInt
                            .Value = Convert.ToInt16(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.TinyInt
                            .Value = Convert.ToByte(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.DateTime, SqlDbType.SmallDateTime, SqlDbType.Date, SqlDbType.DateTime2
                            .Value = Convert.ToDateTime(VELTADORUtility.GetAttributeValue(eParam, "value", Date.MinValue.ToString), CultureInfo.InvariantCulture)

                        Case SqlDbType.Decimal
                            .Value = Convert.ToDecimal(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.Float
                            .Value = Convert.ToDouble(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case SqlDbType.Real
                            .Value = Convert.ToSingle(VELTADORUtility.GetAttributeValue(eParam, "value", "0"), CultureInfo.InvariantCulture)

                        Case Else
                            .Value = VELTADORUtility.GetAttributeValue(eParam, "value", "")

                    End Select
                Else
                    ' With no value attribute, only InputOutput parameters are set to DBNull,
                    ' which matches how CreateRemoteXml represents a null by leaving out the
                    ' value.
                    Select Case .Direction
                        Case ParameterDirection.InputOutput
                            .Value = DBNull.Value

                    End Select
                End If
            End With

            paramIndex += 1
        Next

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ExecuteRemoteNonQuery(resultId, storedProcedureName, sqlParameters)

            Case IStorage.EnumStorageLocation.slDatabase
                Call SqlHelper.ExecuteNonQuery(ResultsLocation, System.Data.CommandType.StoredProcedure, storedProcedureName, sqlParameters)

        End Select
    End Sub

#Region "ProctorSupport"

    ''' <summary>
    ''' gets message server from dbo.VELTADOR_Proctor_GetMessageServer_04
    ''' </summary>
    Public Overrides Sub GetProctorMessageServer(ByVal programID As Long, ByVal cohortId As Long, ByVal proctorSessionName As String, ByVal simulationId As String, ByVal activeSessionId As Long, ByRef externalHost As String, ByRef internalHost As String, ByRef navigateTo As String, ByRef commandSequenceNumber As Short)

        Dim parameters(8) As SqlParameter
        parameters(0) = SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programID)
        If cohortId > 0 Then
            parameters(1) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, cohortId)
        Else
            parameters(1) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 0, DBNull.Value)
        End If
        parameters(2) = SqlHelper.MakeParam("@ProctorSessionName", SqlDbType.VarChar, proctorSessionName.Length, proctorSessionName)
        If Not String.IsNullOrEmpty(simulationId) Then
            parameters(3) = SqlHelper.MakeParam("@SimulationID", SqlDbType.VarChar, simulationId.Length, simulationId)
        Else
            parameters(3) = SqlHelper.MakeParam("@SimulationID", SqlDbType.VarChar, 0, DBNull.Value)
        End If

        If activeSessionId > 0 Then
            parameters(4) = SqlHelper.MakeParam("@ActiveSessionID", SqlDbType.BigInt, 8, activeSessionId)
        Else
            parameters(4) = SqlHelper.MakeParam("@ActiveSessionID", SqlDbType.BigInt, 0, DBNull.Value)
        End If

        ' Size -1 declares these outputs as varchar(max).
        parameters(5) = SqlHelper.MakeParam("@ExternalHost", SqlDbType.VarChar, -1)
        parameters(6) = SqlHelper.MakeParam("@InternalHost", SqlDbType.VarChar, -1)
        parameters(7) = SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, -1)
        parameters(8) = SqlHelper.MakeParam("@CommandSequenceNumber", SqlDbType.SmallInt, 2)

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
            Case IStorage.EnumStorageLocation.slDatabase
                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Proctor_GetMessageServer_04", parameters)
                If parameters(5).Value IsNot Nothing AndAlso Not parameters(5).Value Is DBNull.Value Then
                    externalHost = Convert.ToString(parameters(5).Value)
                    ' When only the external host comes back, the internal host falls back to it.
                    If parameters(6).Value Is Nothing OrElse parameters(6).Value Is DBNull.Value Then
                        internalHost = externalHost
                    End If
                End If
                ' A returned internal host overrides that fallback. A NULL output leaves the
                ' caller's host and navigateTo values unchanged.
                If parameters(6).Value IsNot Nothing AndAlso Not parameters(6).Value Is DBNull.Value Then
                    internalHost = Convert.ToString(parameters(6).Value)
                End If
                If parameters(7).Value IsNot Nothing AndAlso Not parameters(7).Value Is DBNull.Value Then
                    navigateTo = Convert.ToString(parameters(7).Value)
                End If
                ' Unlike the string outputs, a NULL sequence number is reported as 0.
                If parameters(8).Value IsNot Nothing AndAlso parameters(8).Value IsNot DBNull.Value Then
                    commandSequenceNumber = Convert.ToInt16(parameters(8).Value)
                Else
                    commandSequenceNumber = 0
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends a navigation command for the cohort. commandSequenceNumber is both input and output,
    ''' and 0 means none is known yet, so it is sent as NULL.
    ''' </summary>
    Public Overrides Sub SetProctorNavigation(ByVal resultId As Long, ByVal programId As Long, ByVal cohortId As Long, ByVal navigateTo As String, ByRef commandSequenceNumber As Short, ByVal simulationId As String, ByVal activeSessionId As Long)

        Dim storedProcedureName As String = "dbo.VELTADOR_Proctor_SetNavigation_05"

        Dim parameters(5) As SqlParameter

        parameters(0) = SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId)
        If cohortId > 0 Then
            parameters(1) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 8, cohortId)
        Else
            parameters(1) = SqlHelper.MakeParam("@CohortID", SqlDbType.BigInt, 0, DBNull.Value)
        End If
        ' navigateTo must not be Nothing, because its length sets the parameter size.
        parameters(2) = SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, navigateTo.Length, navigateTo)
        If commandSequenceNumber = 0 Then
            parameters(3) = SqlHelper.MakeParam("@CommandSequenceNumber", SqlDbType.SmallInt, 2, DBNull.Value)
            parameters(3).Direction = ParameterDirection.InputOutput
        Else
            parameters(3) = SqlHelper.MakeParam("@CommandSequenceNumber", SqlDbType.SmallInt, 2, commandSequenceNumber)
            parameters(3).Direction = ParameterDirection.InputOutput
        End If


        If Not String.IsNullOrEmpty(simulationId) Then
            parameters(4) = SqlHelper.MakeParam("@SimulationID", SqlDbType.VarChar, simulationId.Length, simulationId)
        Else
            parameters(4) = SqlHelper.MakeParam("@SimulationID", SqlDbType.VarChar, 0, DBNull.Value)
        End If

        If activeSessionId > 0 Then
            parameters(5) = SqlHelper.MakeParam("@ActiveSessionID", SqlDbType.BigInt, 8, activeSessionId)
        Else
            parameters(5) = SqlHelper.MakeParam("@ActiveSessionID", SqlDbType.BigInt, 0, DBNull.Value)
        End If

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ' The remote path does not copy parameters(3) back, so in file mode the caller's
                ' commandSequenceNumber is left unchanged.
                ExecuteRemoteNonQuery(resultId, storedProcedureName, parameters)
            Case IStorage.EnumStorageLocation.slDatabase
                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, storedProcedureName, parameters)
                ' Only a non-NULL returned sequence number replaces the caller's value.
                If Not parameters(3).Value Is DBNull.Value Then
                    commandSequenceNumber = Convert.ToInt16(parameters(3).Value)
                End If
        End Select

    End Sub

#End Region

    ''' <summary>
    ''' Plain value group of cache, string, size, color-count and media-type fields, with no
    ''' behavior of its own.
    ''' </summary>
    Private Structure MediaAttributes
        Public IsCached As Boolean
        Public IsString As Boolean
        Public Height As Integer
        Public Width As Integer
        Public Colors As Short
        Public Cache As Boolean
        Public MediaType As Integer
    End Structure

    ''' <summary>
    ''' Bundles the program and result ids with an error code, line, URL and message so they can be
    ''' passed as one value.
    ''' </summary>
    Public Structure StartErrorType
        Public programId As Long
        Public resultId As Long
        Public errorCode As Integer
        Public errorLine As Integer
        Public errorUrl As String
        Public errorMsg As String
    End Structure

End Class
