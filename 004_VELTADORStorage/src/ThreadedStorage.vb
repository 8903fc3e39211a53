' Writes one result's XML payload, held in XML, to a result store chosen by ResultType. It goes
' either to files whose names are ResultLocation, ResultPrefix and ResultID joined with a
' type-specific extension, or to stored procedures run through SqlHelper.ExecuteNonQuery with
' ResultLocation as its first argument. Each shared routine takes a filled-in instance, so callers
' set the target fields and XML before the call. A ResultType matching neither Case makes a
' routine do nothing. LogException sits apart and sends exception details to the Windows event
' log.
Imports BRIDATOR.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class ThreadedStorage

    ''' <summary>
    ''' Picks the branch in every save routine: slFiles writes files, slDatabase runs stored
    ''' procedures, and any other value writes nothing.
    ''' </summary>
    Public ResultType As IStorage.EnumStorageLocation
    ''' <summary>
    ''' File names are built by plain concatenation with no separator added, so any trailing path
    ''' separator must already be part of this value or of ResultPrefix.
    ''' </summary>
    Public ResultLocation As String
    Public ResultPrefix As String

    Public ResourceType As IStorage.EnumStorageLocation
    Public ResourceLocation As String
    Public ResourcePrefix As String
    Public ResultID As Long
    Public ProgramID As Long
    Public RescoreResultID As Long


    Public UseScoringStoredProcedure As Boolean



    ''' <summary>
    ''' Database branches other than SaveResultActions read XML.Length, so this must not be Nothing
    ''' there.
    ''' </summary>
    Public XML As String 'used by the various save routines

    Public Shared Sub SaveDiagnosticCodes(ByVal data As ThreadedStorage)
        ' VB declares the upper bound, so this array has two slots, indexes 0 and 1.
        Dim params(1) As SqlParameter
        Select Case data.ResultType
            Case IStorage.EnumStorageLocation.slFiles
                VELTADORUtility.SaveSecureTextFile(data.XML, data.ResultLocation & data.ResultPrefix & data.ResultID.ToString & ".diagnostics")

            Case IStorage.EnumStorageLocation.slDatabase
                params(0) = SqlHelper.MakeParam("@DiagnosticXML", SqlDbType.Text, data.XML.Length + 1, data.XML)
                params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR33_1_SaveResultDiagnostics", params)
        End Select
    End Sub


    ''' <summary>
    ''' In file mode this merges rather than overwrites: new Action elements are added after those
    ''' already in the .actions file, so repeated calls accumulate entries and nothing removes
    ''' duplicates.
    ''' </summary>
    Public Shared Sub SaveResultActions(ByVal data As ThreadedStorage)
        Select Case data.ResultType
            Case IStorage.EnumStorageLocation.slFiles
                Dim actionFile As String
                actionFile = data.ResultLocation & data.ResultPrefix & data.ResultID.ToString & ".actions"
                Dim actionXml As XmlDocument
                actionXml = Nothing

                Dim newXml As New XmlDocument
                newXml.LoadXml(data.XML)

                If File.Exists(actionFile) Then
                    actionXml = VELTADORUtility.GetSecureResultXmlFile(actionFile)
                Else
                    actionXml = New XmlDocument
                    ' With no file yet, the merge starts from an empty Actions root, so the first
                    ' save and later saves share one path.
                    actionXml.LoadXml("<Actions />")
                End If

                Dim actions As XmlNodeList
                ' Only direct children of the incoming root that are named Action are taken; any
                ' other children are dropped.
                actions = newXml.DocumentElement.SelectNodes("Action")

                For Each xmlNode As XmlElement In actions
                    Dim newNode As XmlElement
                    'importing the node (generating a node in this doc based on the node from the other doc)
                    newNode = actionXml.ImportNode(xmlNode, True)
                    actionXml.DocumentElement.AppendChild(newNode)
                Next

                ' The whole merged document is written back, replacing the previous file contents.
                VELTADORUtility.SaveSecureResultXmlFile(actionXml, actionFile)

            Case IStorage.EnumStorageLocation.slDatabase
                Dim params(0) As SqlParameter
                ' A missing payload is sent as an empty Actions element so the procedure still
                ' receives well-formed XML.
                If Not data.XML Is Nothing Then
                    params(0) = SqlHelper.MakeParam("@ActionXML", SqlDbType.Xml, data.XML.Length, data.XML)
                Else
                    Dim tmpXml As String = "<Actions />"
                    params(0) = SqlHelper.MakeParam("@ActionXML", SqlDbType.Xml, tmpXml.Length, tmpXml)
                End If
                SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Actions_Save_01", params)
        End Select
    End Sub

    ''' <summary>
    ''' Picks one of four procedures from two switches. For example, UseScoringStoredProcedure False
    ''' with RescoreResultID 0 runs VELTADOR_Result_SaveResultGroups_04 with two parameters, while
    ''' RescoreResultID 15 runs the Rescore variant with three.
    ''' </summary>
    Public Shared Sub SaveResultGroups(ByVal data As ThreadedStorage)
        Select Case data.ResultType
            Case IStorage.EnumStorageLocation.slFiles
                VELTADORUtility.SaveSecureTextFile(data.XML, data.ResultLocation & data.ResultPrefix & data.ResultID.ToString & ".groups")

            Case IStorage.EnumStorageLocation.slDatabase

                If Not data.UseScoringStoredProcedure Then
                    Dim params(1) As SqlParameter
                    If data.RescoreResultID > 0 Then
                        ' ReDim without Preserve is harmless because no slot has been filled yet;
                        ' it grows the array to three for @RescoreResultID.
                        ReDim params(2)
                    End If
                    params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, data.ResultID)
                    params(1) = SqlHelper.MakeParam("@ReportingGroupXML", SqlDbType.Xml, data.XML.Length, data.XML)

                    If data.RescoreResultID <= 0 Then
                        SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveResultGroups_04", params)
                        Return
                    Else
                        params(2) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, data.RescoreResultID)
                        SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_SaveResultGroups_05", params)
                        Return
                    End If
                Else
                    ' This variant also sends @ProgramID, so it needs three slots, or four when a
                    ' rescore ID is added.
                    Dim params(2) As SqlParameter

                    If data.RescoreResultID > 0 Then
                        ReDim params(3)
                    End If
                    params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, data.ResultID)
                    params(1) = SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, data.ProgramID)
                    params(2) = SqlHelper.MakeParam("@ReportingGroupXML", SqlDbType.Xml, data.XML.Length, data.XML)

                    If data.RescoreResultID <= 0 Then
                        SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SPScoreResultGroups_04", params)
                        Return
                    Else
                        params(3) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, data.RescoreResultID)
                        SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_SPScoreRescoreResultGroups_04", params)
                        Return
                    End If
                End If
        End Select
    End Sub

    Public Shared Sub SaveCustomAnswers(ByVal data As ThreadedStorage)
        Dim params(1) As SqlParameter
        Select Case data.ResultType
            Case IStorage.EnumStorageLocation.slFiles
                VELTADORUtility.SaveSecureTextFile(data.XML, data.ResultLocation & data.ResultPrefix & data.ResultID.ToString & ".customans")

            Case IStorage.EnumStorageLocation.slDatabase
                ' The declared size is one more than the string length, and the type is VarChar,
                ' unlike the Xml type used for groups.
                params(0) = SqlHelper.MakeParam("@CustomAnswerXML", SqlDbType.VarChar, data.XML.Length + 1, data.XML)
                params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR33_1_SaveCustomAnswers", params)
        End Select
    End Sub

    ''' <summary>
    ''' In file mode each Item element in the payload names an essay file to mark complete; in
    ''' database mode the whole payload goes to one procedure.
    ''' </summary>
    Public Shared Sub CompleteManualItems(ByVal data As ThreadedStorage)
        Dim params(0) As SqlParameter
        Select Case data.ResultType
            Case IStorage.EnumStorageLocation.slFiles
                Dim itemsXml As New XmlDocument
                itemsXml.LoadXml(data.XML)

                Dim items As XmlNodeList
                items = itemsXml.DocumentElement.SelectNodes("Item")

                Dim itemName As String
                Dim essayfile As String
                Dim essayXml As XmlDocument


                For Each Item As XmlElement In items
                    itemName = VELTADORUtility.GetElementValue(Item, "Name", String.Empty)
                    ' Names containing any character invalid in a file name, such as a path
                    ' separator, are skipped so each name stays a single file-name segment.
                    If itemName Is Nothing OrElse itemName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                        Continue For
                    End If

                    essayfile = data.ResultLocation & data.ResultPrefix & data.ResultID.ToString & "-" & itemName & ".essay"
                    ' A missing essay file is skipped without error.
                    If File.Exists(essayfile) Then
                        ' The file is changed only if its root ResultID attribute matches this
                        ' result and Completed is not already "1", so a repeated call leaves
                        ' completed essays untouched. Convert.ToInt64 throws if ResultID is not
                        ' numeric.
                        essayXml = VELTADORUtility.GetSecureResultXmlFile(essayfile)

                        ' update this node
                        If Convert.ToInt64(VELTADORUtility.GetAttributeValue(essayXml.DocumentElement, "ResultID", "0")) = data.ResultID AndAlso _
                            Not VELTADORUtility.GetAttributeValue(essayXml.DocumentElement, "Completed", "0").Equals("1", StringComparison.Ordinal) Then
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "Completed", "1")
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "AllowRetry", "0")
                            ' The completion time is written in UTC using XmlConvert's round-trip
                            ' format.
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "DateCompleted", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))
                            ' The counters and sequence values are copied from same-named child
                            ' elements of the Item, each defaulting to "0" when absent.
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "NumExits", VELTADORUtility.GetElementValue(Item, "NumExits", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "NumRestarts", VELTADORUtility.GetElementValue(Item, "NumRestarts", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "NumVisits", VELTADORUtility.GetElementValue(Item, "NumVisits", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "SeqSectionDef", VELTADORUtility.GetElementValue(Item, "SeqSectionDef", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "SeqSectionDelivered", VELTADORUtility.GetElementValue(Item, "SeqSectionDelivered", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "SeqTestDef", VELTADORUtility.GetElementValue(Item, "SeqTestDef", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "SeqTestDelivered", VELTADORUtility.GetElementValue(Item, "SeqTestDelivered", "0"))
                            VELTADORUtility.SetAttributeValue(essayXml.DocumentElement, "TimeSpent", VELTADORUtility.GetElementValue(Item, "TimeSpent", "0"))

                            ' Only essays that passed the check above are rewritten.
                            VELTADORUtility.SaveSecureResultXmlFile(essayXml, essayfile)
                        End If
                    End If
                Next

            Case IStorage.EnumStorageLocation.slDatabase
                ' One parameter slot is enough here; the procedure receives the full item list at
                ' once.
                params(0) = SqlHelper.MakeParam("@itemXML", SqlDbType.VarChar, data.XML.Length + 1, data.XML)
                SqlHelper.ExecuteNonQuery(data.ResultLocation, CommandType.StoredProcedure, "dbo.VELTADOR40_1_CompleteManualItems", params)
        End Select
    End Sub

    ''' <summary>
    ''' Ex must not be Nothing. GetBaseException reports the innermost exception, so the logged
    ''' message and stack trace come from the original failure rather than from any wrapper.
    ''' </summary>
    Public Shared Sub LogException(ByVal Message As String, ByVal Ex As Exception, Optional ByVal EntryType As EventLogEntryType = EventLogEntryType.Error, Optional ByVal EventID As Integer = 1001)
        Dim details As New Text.StringBuilder

        With Ex.GetBaseException
            details.Append(.Message)
            details.Append(Environment.NewLine)
            details.Append(Environment.NewLine)
            details.Append("Call Stack:")
            details.Append(Environment.NewLine)
            details.Append(Environment.NewLine)
            details.Append(.StackTrace)
        End With
        ' Writes to the local machine's Application log under the VELTADOR source. If that source
        ' is not registered, WriteEntry tries to create it, which needs administrative rights.
        Using elog As New EventLog("Application", ".", "VELTADOR")
            ' The entry text is the caller's Message, a colon, then the base exception's message
            ' and call stack, logged with the given entry type and event ID.
            elog.WriteEntry(Message & ": " & details.ToString, EntryType, EventID)
        End Using

        details = Nothing

    End Sub
End Class
