' Stores and reads essay responses for a test result, both typed text and binary files, and also
' looks up reporting groups and order data. ResultsType picks one of two back ends. In file mode
' each essay is one XML file named ResultsLocation & ResultsPrefix & resultId & "-" & itemId &
' ".essay". SaveEssayData or SaveEssayFile writes that file, and GetEssayFile, GetEssayResults and
' CheckAudioCapture read it, so all of them must build the name the same way. In database mode
' ResultsLocation serves as the connection string, and each method passes its parameters to a
' single stored procedure. Lookups with no file-mode form return Nothing there, and so does any
' unrecognised ResultsType.
Imports BRIDATOR.Data.SqlHelper
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.Web.Security
Imports System.IO
Imports System.Linq
Partial Public Class Storage
    Inherits IStorage


#Region " SaveEssayData "

    ''' <summary>
    ''' Saves a typed essay for one item of a result and replaces any earlier save. In file mode a
    ''' new XML document is built from nothing and written over the item's .essay file. Attributes
    ''' that other writers put on the old file, such as Score or NumAttempts, are therefore lost. In
    ''' database mode the stored procedure receives the text and the completion flag.
    ''' </summary>
    Public Overrides Sub SaveEssayData(ByVal resultId As Long, ByVal itemId As String, ByVal itemEssayId As String, ByVal essay As String, ByVal completed As Boolean)

        ' Five slots, indexes 0 to 4, one for each stored procedure parameter. File mode does not
        ' use them.
        Dim param(4) As SqlParameter
        ' Removes every character that XmlConvert.IsXmlChar rejects, so the text can be stored as
        ' XML element content. For example, "a" & ChrW(1) & "b" becomes "ab". Surrogate halves
        ' also fail this per-character test, so characters outside the Basic Multilingual Plane
        ' are removed too. Both back ends receive this filtered text.
        essay = New String(essay.Where(AddressOf XmlConvert.IsXmlChar).ToArray())

        ' ResultsType picks the back end. Any other value matches neither case, and nothing is
        ' saved.
        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                'results file based


                Dim resultsDocument As New XmlDocument
                ' Starts from an empty root, so the saved file holds only the attributes set below
                ' plus the essay text.
                resultsDocument.LoadXml("<Essay />")

                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ResultID", Convert.ToString(resultId))
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ItemID", itemId)

                ' The attribute is left out when there is no sub-essay id. Readers then get an
                ' empty string and store DBNull.
                If Not String.IsNullOrEmpty(itemEssayId) Then
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ItemEssayID", itemEssayId)
                End If

                ' DateCompleted is written only on a completed save. After an incomplete save it
                ' is absent, and readers return DBNull for it.
                If completed Then
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Completed", "1")
                    ' Timestamps are written in UTC. The readers below convert them back to the
                    ' server's local time.
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "DateCompleted", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))
                Else
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Completed", "0")
                End If

                ' Each save resets the retry, scoring and error flags to "0", so a resubmitted
                ' essay counts as unscored.
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "AllowRetry", "0")
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Scored", "0")
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Error", "0")

                If resultsDocument.DocumentElement.GetAttributeNode("DateScored") IsNot Nothing Then
                    resultsDocument.DocumentElement.RemoveAttribute("DateScored")
                End If
                If resultsDocument.DocumentElement.GetAttributeNode("DateAttempted") IsNot Nothing Then
                    resultsDocument.DocumentElement.RemoveAttribute("DateAttempted")
                End If
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "DateModified", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))

                ' Setting InnerText escapes markup, so an essay containing "<" or "&" is stored as
                ' text and read back unchanged.
                resultsDocument.DocumentElement.InnerText = essay

                ' The path must match the pattern the readers use. With an empty prefix, resultId
                ' 42 and itemId "Q1" give ResultsLocation & "42-Q1.essay". ResultsLocation is
                ' joined without a separator, so it must already end in one.
                VELTADORUtility.SaveSecureResultXmlFile(resultsDocument, ResultsLocation & ResultsPrefix & resultId.ToString & "-" & itemId & ".essay")

            Case IStorage.EnumStorageLocation.slDatabase

                ' BigInt is an 8-byte integer, which matches the Long resultId.
                param(0) = MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                param(1) = MakeParam("@ItemID", SqlDbType.VarChar, itemId.Length + 1, itemId)
                If Not String.IsNullOrEmpty(itemEssayId) Then
                    param(2) = MakeParam("@ItemEssayID", SqlDbType.VarChar, itemEssayId.Length + 1, itemEssayId)
                Else
                    ' A missing sub-essay id is sent as SQL NULL rather than as an empty string.
                    param(2) = MakeParam("@ItemEssayID", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' NText holds Unicode text of any length. The size given is the filtered essay's
                ' character count plus one.
                param(3) = MakeParam("@Essay", SqlDbType.NText, essay.Length + 1, essay)
                param(4) = MakeParam("@Completed", SqlDbType.Bit, 1, completed)
                ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR42_0_SaveEssay", param)

        End Select

    End Sub

#End Region

#Region " GetEssayFile "

    ''' <summary>
    ''' Returns one uploaded essay file for an item. In file mode the table is built by hand, so
    ''' callers always get one table with these columns and zero or one row. The table is empty when
    ''' the file is missing, cannot be read, has no root, or belongs to another result. In database
    ''' mode the stored procedure's DataSet is returned.
    ''' </summary>
    Public Overrides Function GetEssayFile(ByVal resultId As Long, ByVal itemId As String) As System.Data.DataSet

        Dim param(1) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                'results file based


                Dim strFile As String = ResultsLocation & ResultsPrefix & resultId.ToString & "-" & itemId & ".essay"

                Dim ds As New DataSet
                Dim dt As DataTable = ds.Tables.Add

                ' The column types are fixed here so that the typed values and DBNull assigned
                ' below fit them. A new attribute needs both a column here and an assignment in
                ' the row block.
                dt.Columns.Add("ItemID", Type.GetType("System.String"))
                dt.Columns.Add("ItemEssayID", Type.GetType("System.String"))
                dt.Columns.Add("EssayName", Type.GetType("System.String"))
                dt.Columns.Add("File", Type.GetType("System.Byte[]"))
                dt.Columns.Add("Length", Type.GetType("System.Int64"))
                dt.Columns.Add("Scored", Type.GetType("System.Boolean"))
                dt.Columns.Add("Error", Type.GetType("System.Boolean"))
                dt.Columns.Add("Completed", Type.GetType("System.Boolean"))
                dt.Columns.Add("DateModified", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateScored", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateCompleted", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateAttempted", Type.GetType("System.DateTime"))
                dt.Columns.Add("AllowRetry", Type.GetType("System.Boolean"))
                dt.Columns.Add("FileName", Type.GetType("System.String"))

                ' A missing file gives an empty table, not Nothing, so callers can test
                ' Rows.Count.
                If File.Exists(strFile) Then

                    Dim resultsDocument As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(strFile)

                    If resultsDocument IsNot Nothing Then
                        If resultsDocument.DocumentElement IsNot Nothing Then

                            ' Skips a file whose name matches but whose ResultID attribute names
                            ' another result. A missing attribute reads as "0", which matches only
                            ' when resultId is 0.
                            If Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ResultID", "0")) = resultId Then

                                Dim r As DataRow = dt.NewRow

                                ' When there is no sub-essay id, EssayName falls back to the item
                                ' id, the same rule SaveEssayFile uses for its EssayName
                                ' attribute.
                                Dim Str As String = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ItemEssayID", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("ItemEssayID") = Str
                                    r.Item("EssayName") = Str
                                Else
                                    r.Item("ItemEssayID") = DBNull.Value
                                    r.Item("EssayName") = itemId
                                End If
                                ' Decodes the Base64 body that SaveEssayFile writes back into the
                                ' original bytes.
                                r.Item("File") = Convert.FromBase64String(resultsDocument.DocumentElement.InnerText)
                                ' Length counts the decoded bytes of the body, not the Base64
                                ' characters: a 3-byte file gives 3.
                                r.Item("Length") = DirectCast(r.Item("File"), Byte()).LongLength

                                ' Flags are stored as the strings "0" and "1". Convert.ToBoolean
                                ' does not parse "1" as a string, so each flag goes through Int32
                                ' first: "1" becomes 1, then True.
                                r.Item("Scored") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Scored", "0")))
                                r.Item("Error") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Error", "0")))
                                r.Item("Completed") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Completed", "0")))
                                r.Item("AllowRetry") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "AllowRetry", "0")))
                                ' A missing FileName gives an empty string here, not DBNull.
                                r.Item("FileName") = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "FileName", "")

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateModified", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    ' The stored UTC value is converted to the server's local time
                                    ' zone. An empty or missing attribute gives DBNull instead.
                                    r.Item("DateModified") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateModified") = DBNull.Value
                                End If

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateScored", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateScored") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateScored") = DBNull.Value
                                End If

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateCompleted", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateCompleted") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateCompleted") = DBNull.Value
                                End If

                                ' Neither save method in this file writes DateAttempted, so the
                                ' value stays DBNull unless some other writer set it.
                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateAttempted", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateAttempted") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateAttempted") = DBNull.Value
                                End If

                                dt.Rows.Add(r)

                            End If

                        End If
                    End If

                End If

                Return ds

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                ' @ItemID is sized to the id's exact character count.
                param(1) = MakeParam("@ItemID", SqlDbType.VarChar, itemId.Length, itemId)

                Return ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR60_0_GetFile", param)

            ' For an unrecognised storage location callers get Nothing, not an empty DataSet.
            Case Else
                Return Nothing

        End Select

    End Function

#End Region

#Region " CheckAudioCapture "

    ''' <summary>
    ''' Reports whether a capture exists for the item. When recent is True, the capture must also be
    ''' newer than the result itself. File mode compares the last-write times of the item's .essay
    ''' file and the result's .result file. Database mode calls a stored procedure and checks only
    ''' whether the first column of its first row is non-null.
    ''' </summary>
    Public Overrides Function CheckAudioCapture(ByVal resultId As Long, ByVal itemId As String, ByVal recent As Boolean) As Boolean

        Dim param(2) As SqlParameter
        ' Stays False for an unrecognised storage location or when nothing matches.
        Dim result As Boolean = False

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                'results file based

                Dim strEssayFile As String = ResultsLocation & ResultsPrefix & resultId.ToString & "-" & itemId & ".essay"

                ' When recent is False, any existing essay file counts, whatever its age.
                If recent = False Then

                    If File.Exists(strEssayFile) Then result = True

                Else

                    ' The result file has the same prefix and id but no item suffix, for example
                    ' "42.result" next to "42-Q1.essay".
                    Dim strResultFile As String = ResultsLocation & ResultsPrefix & resultId.ToString & ".result"

                    If File.Exists(strEssayFile) Then

                        ' File.GetLastWriteTime does not throw for a missing file. It returns a
                        ' fixed placeholder time far in the past, so an existing essay with no
                        ' result file counts as recent.
                        Dim resultFileTime As DateTime = File.GetLastWriteTime(strResultFile)
                        Dim essayFileTime As DateTime = File.GetLastWriteTime(strEssayFile)

                        ' The comparison is strict, so equal timestamps leave the result False.
                        If resultFileTime < essayFileTime Then result = True

                    End If

                End If

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                param(1) = MakeParam("@ItemID", SqlDbType.VarChar, itemId.Length, itemId)
                param(2) = MakeParam("@Recent", SqlDbType.Bit, 1, recent)
                ' The connection, command and reader are opened here instead of going through
                ' ExecuteDataset, so only the first row is read. The Using blocks close all three.
                Using conn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand
                        PrepareCommand(cmd, conn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR_Audio_Check_01", param)
                        Using reader As SqlDataReader = cmd.ExecuteReader()
                            ' HasRows guards against an empty result set. Only column 0 of the
                            ' first row is checked, and any non-null value there counts as a
                            ' capture.
                            If reader.HasRows AndAlso reader.Read Then
                                If Not reader.IsDBNull(0) Then result = True
                            End If
                            ' Exit Select leaves through the enclosing Using blocks, which dispose
                            ' the reader, command and connection before result is returned.
                            Exit Select
                        End Using
                    End Using
                End Using

        End Select

        Return result

    End Function

#End Region

#Region " SaveEssayFile "

    ''' <summary>
    ''' Saves a binary essay file, such as an upload or a recording, for one item. File mode
    ''' Base64-encodes the bytes into the XML body, marks the file Oral, and overwrites the item's
    ''' .essay file. Database mode passes the raw bytes and the file name to a stored procedure.
    ''' GetEssayFile reads this format back.
    ''' </summary>
    Public Overrides Sub SaveEssayFile(ByVal resultId As Long, ByVal itemId As String, ByVal itemEssayId As String, ByVal essay() As Byte, ByVal completed As Boolean, ByVal fileName As String)

        ' Six slots, indexes 0 to 5, one for each stored procedure parameter.
        Dim param(5) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                'results file based


                Dim resultsDocument As New XmlDocument
                resultsDocument.LoadXml("<Essay />")

                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ResultID", Convert.ToString(resultId))
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ItemID", itemId)

                ' EssayName takes the sub-essay id when there is one and the item id otherwise.
                ' ItemEssayID is written only in the first case.
                If Not String.IsNullOrEmpty(itemEssayId) Then
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "ItemEssayID", itemEssayId)
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "EssayName", itemEssayId)
                Else
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "EssayName", itemId)
                End If

                If completed Then
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Completed", "1")
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "DateCompleted", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))
                Else
                    VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Completed", "0")
                End If

                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "AllowRetry", "0")
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Scored", "0")
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Error", "0")
                ' Oral="1" separates this binary save from a typed one, since SaveEssayData writes
                ' no Oral attribute.
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "Oral", "1")
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "FileName", fileName)

                If resultsDocument.DocumentElement.GetAttributeNode("DateScored") IsNot Nothing Then
                    resultsDocument.DocumentElement.RemoveAttribute("DateScored")
                End If
                If resultsDocument.DocumentElement.GetAttributeNode("DateAttempted") IsNot Nothing Then
                    resultsDocument.DocumentElement.RemoveAttribute("DateAttempted")
                End If
                If resultsDocument.DocumentElement.GetAttributeNode("DateSubmitted") IsNot Nothing Then
                    resultsDocument.DocumentElement.RemoveAttribute("DateSubmitted")
                End If
                VELTADORUtility.SetAttributeValue(resultsDocument.DocumentElement, "DateModified", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc))

                ' Base64 keeps arbitrary bytes valid as XML text. Every 3 bytes become 4
                ' characters, so the body grows by about a third.
                resultsDocument.DocumentElement.InnerText = Convert.ToBase64String(essay)

                ' This is the same path SaveEssayData writes to. A binary save therefore replaces
                ' a typed essay for the same result and item, and the reverse is also true.
                VELTADORUtility.SaveSecureResultXmlFile(resultsDocument, ResultsLocation & ResultsPrefix & resultId.ToString & "-" & itemId & ".essay")

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                param(1) = MakeParam("@ItemID", SqlDbType.VarChar, itemId.Length, itemId)
                If Not String.IsNullOrEmpty(itemEssayId) Then
                    param(2) = MakeParam("@ItemEssayID", SqlDbType.VarChar, itemEssayId.Length, itemEssayId)
                Else
                    param(2) = MakeParam("@ItemEssayID", SqlDbType.VarChar, 0, DBNull.Value)
                End If
                ' Image takes the raw bytes, and the size is the byte count.
                param(3) = MakeParam("@File", SqlDbType.Image, essay.Length, essay)
                ' An empty or missing file name is sent as SQL NULL.
                If Not String.IsNullOrEmpty(fileName) Then
                    param(4) = MakeParam("@FileName", SqlDbType.NText, fileName.Length, fileName)
                Else
                    param(4) = MakeParam("@FileName", SqlDbType.NText, 0, DBNull.Value)
                End If
                param(5) = MakeParam("@Completed", SqlDbType.Bit, 1, completed)
                ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR60_0_SaveFile", param)

        End Select

    End Sub

#End Region

#Region " GetEssayResults "

    ''' <summary>
    ''' Lists every essay saved for a result. In file mode it scans the results folder for that
    ''' result's .essay files and turns each matching file into a row. If there are no files, the
    ''' table still exists but is empty. In database mode the stored procedure's DataSet is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetEssayResults(ByVal resultId As Long) As System.Data.DataSet

        Dim param(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                'results file based


                Dim ds As New DataSet
                Dim dt As DataTable = ds.Tables.Add

                dt.Columns.Add("EssayID", Type.GetType("System.Int64"))
                dt.Columns.Add("ResultID", Type.GetType("System.Int64"))
                dt.Columns.Add("ItemID", Type.GetType("System.String"))
                dt.Columns.Add("ItemEssayID", Type.GetType("System.String"))
                dt.Columns.Add("Completed", Type.GetType("System.Boolean"))
                dt.Columns.Add("Scored", Type.GetType("System.Boolean"))
                dt.Columns.Add("Score", Type.GetType("System.Double"))
                dt.Columns.Add("AdvisoryFlag", Type.GetType("System.Int32"))
                dt.Columns.Add("Error", Type.GetType("System.Boolean"))
                dt.Columns.Add("Essay", Type.GetType("System.String"))
                dt.Columns.Add("DateModified", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateScored", Type.GetType("System.DateTime"))
                dt.Columns.Add("ResponseXML", Type.GetType("System.String"))
                dt.Columns.Add("AllowRetry", Type.GetType("System.Boolean"))
                dt.Columns.Add("NumAttempts", Type.GetType("System.Int32"))
                dt.Columns.Add("DateSubmitted", Type.GetType("System.DateTime"))


                ' The dash anchors the id: for resultId 42 the pattern matches "42-Q1.essay" but
                ' not "420-Q1.essay" or "42.result". Directory.GetFiles does not guarantee any
                ' order, so row order follows whatever the file system returns.
                Dim files As String() = Directory.GetFiles(ResultsLocation, ResultsPrefix & resultId.ToString & "-*" & ".essay")
                Dim i As Int32

                For i = 0 To files.Length - 1

                    ' A file that cannot be read gives Nothing and is skipped, so the scan carries
                    ' on.
                    Dim resultsDocument As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(files(i))

                    If resultsDocument IsNot Nothing Then
                        If resultsDocument.DocumentElement IsNot Nothing Then

                            If Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ResultID", "0")) = resultId Then

                                Dim r As DataRow = dt.NewRow

                                ' Neither save method here writes EssayID, Score, AdvisoryFlag or
                                ' NumAttempts. They read as their "0" defaults unless another
                                ' writer set them.
                                r.Item("EssayID") = Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "EssayID", "0"))
                                r.Item("ResultID") = Convert.ToInt64(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ResultID", "0"))
                                r.Item("ItemID") = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ItemID", "")
                                Dim Str As String = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "ItemEssayID", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("ItemEssayID") = Str
                                Else
                                    r.Item("ItemEssayID") = DBNull.Value
                                End If
                                r.Item("Completed") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Completed", "0")))
                                r.Item("Scored") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Scored", "0")))
                                r.Item("Score") = Convert.ToDouble(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Score", "0"))
                                r.Item("AdvisoryFlag") = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "AdvisoryFlag", "0"))
                                r.Item("Error") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "Error", "0")))
                                ' The body is returned exactly as stored. That is plain text for a
                                ' typed essay but a Base64 string for one written by
                                ' SaveEssayFile.
                                r.Item("Essay") = resultsDocument.DocumentElement.InnerText

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateModified", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateModified") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateModified") = DBNull.Value
                                End If

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateScored", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateScored") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateScored") = DBNull.Value
                                End If

                                ' The file format has no response XML, so in file mode this column
                                ' is always DBNull.
                                r.Item("ResponseXML") = DBNull.Value

                                r.Item("NumAttempts") = Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "NumAttempts", "0"))

                                Str = VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "DateSubmitted", "")
                                If Not String.IsNullOrEmpty(Str) Then
                                    r.Item("DateSubmitted") = XmlConvert.ToDateTime(Str, XmlDateTimeSerializationMode.Local)
                                Else
                                    r.Item("DateSubmitted") = DBNull.Value
                                End If
                                r.Item("AllowRetry") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(resultsDocument.DocumentElement, "AllowRetry", "0")))

                                dt.Rows.Add(r)

                            End If

                        End If
                    End If

                Next

                Return ds

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)

                ' Only the result id is sent; the procedure returns every essay for that result.
                Return ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR42_0_GetEssayResults", param)

            Case Else
                Return Nothing

        End Select

    End Function

#End Region

#Region " GetEssayReportingGroupData "

    ''' <summary>
    ''' Reporting groups exist only in database mode. File mode and unknown locations return
    ''' Nothing, so callers must check for it before reading tables.
    ''' </summary>
    Public Overrides Function GetEssayReportingGroupData(resultId As Long) As DataSet

        Dim param(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                ' this option does not have reporting groups

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)

                Return ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR42_0_GetEssayResultGroups", param)

            Case Else

                Return Nothing

        End Select

    End Function

#End Region

#Region " GetReportingGroupData "

    ''' <summary>
    ''' Follows the same pattern as GetEssayReportingGroupData but asks for result-level groups
    ''' instead of essay groups. It returns Nothing outside database mode.
    ''' </summary>
    Public Overrides Function GetReportingGroupData(resultId As Long) As DataSet

        Dim param(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                ' this option does not have reporting groups

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)

                Return ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_GetResultGroups_01", param)

            Case Else

                Return Nothing

        End Select

    End Function

#End Region

#Region " GetOrderProductRecord "

    ''' <summary>
    ''' Outside database mode this returns Nothing, so callers must handle that before reading
    ''' tables.
    ''' </summary>
    Public Overrides Function GetOrderProductRecord(ByVal resultId As Long) As System.Data.DataSet

        ' This function returns the record from OrderProduct table associated 
        ' with this result.

        Dim param(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                ' this option does not have orders

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                param(0) = MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)

                Return ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_OrderProduct_Get_01", param)

            Case Else

                Return Nothing

        End Select

    End Function

#End Region


End Class
