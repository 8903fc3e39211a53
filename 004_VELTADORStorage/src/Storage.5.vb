' Reads and writes per-result data such as the candidate picture and info, event and cohort XML,
' essays, notes and item comments. Each method branches on ResultsType. In files mode it reads a
' file named ResultsLocation & ResultsPrefix & the result id plus an extension, through the
' VELTADORUtility secure file helpers: XML for most data and JSON for comments. In database mode
' ResultsLocation is the connection string and SqlHelper runs a stored procedure. Some getters
' support only the database and return Nothing in files mode, so callers must handle a missing
' document.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports BRIDATOR.Data
Imports System.Web.HttpContext
Imports Newtonsoft.Json



Partial Public Class Storage
    Inherits IStorage

#Region "GetCandidatePicture"
    ''' <summary>
    ''' Returns the picture bytes for one result and passes its format back through the ByRef
    ''' pictureFormat. In files mode the picture is the base64 text of the root's CPic child in the
    ''' ".examinee" file. In database mode it is the first row the procedure returns. When nothing
    ''' is found the function returns Nothing.
    ''' </summary>
    Public Overrides Function GetCandidatePicture(ByVal resultId As Long, ByRef pictureFormat As String) As Byte()

        Dim bytesPicture As Byte() = Nothing
        ' VB array bounds are inclusive, so Params(0) holds exactly one parameter; the other
        ' methods size their arrays the same way.
        Dim Params(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                ' The path is plain concatenation with no separator added. With ResultsLocation
                ' "C:\r\", prefix "R" and id 42 it gives "C:\r\R42.examinee", so a folder location
                ' must end with a separator.
                Dim doc As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(ResultsLocation + ResultsPrefix + resultId.ToString() + ".examinee")
                If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
                    ' SelectSingleNode("CPic") matches only a direct child of the root element. An
                    ' element that is present but empty counts as no picture.
                    Dim CPic As XmlElement = doc.DocumentElement.SelectSingleNode("CPic")
                    If CPic IsNot Nothing AndAlso (Not String.IsNullOrEmpty(CPic.InnerText)) Then
                        ' Once a picture exists, a missing format attribute still overwrites the
                        ' caller's pictureFormat, setting it to "".
                        pictureFormat = VELTADORUtility.GetAttributeValue(CPic, "format", "")
                        ' Text that is not valid base64 makes FromBase64String throw a
                        ' FormatException, which reaches the caller.
                        bytesPicture = Convert.FromBase64String(CPic.InnerText)
                    End If
                End If

            Case IStorage.EnumStorageLocation.slDatabase

                'get the picture data from the database
                Params(0) = SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                Dim ds As DataSet = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR50_0_GetPicture", Params)

                'Pictures Are NOT stored in the Picture Table in the database
                'So, I should _never_ get a result
                'If I _do_ get a result, just use the first one
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is used. Zero rows leave the
                    ' return value Nothing and pictureFormat unchanged.
                    Dim dr As System.Data.DataRow = ds.Tables(0).Rows(0)
                    pictureFormat = Convert.ToString(dr("PictureFormat"))
                    ' The Data column must hold a byte array. A NULL arrives as DBNull, which
                    ' DirectCast does not convert, so the cast would throw.
                    bytesPicture = DirectCast(dr("Data"), Byte())
                End If

        End Select
        Return bytesPicture

    End Function
#End Region
#Region "GetCandidateInfo"
    ''' <summary>
    ''' Returns the whole examinee document for a result. Files mode passes the ".examinee" path
    ''' straight to the secure reader without checking that the file exists. Database mode loads the
    ''' XML stream that the procedure returns.
    ''' </summary>
    Public Overrides Function GetCandidateInfo(ByVal resultId As Long) As XmlDocument
        Dim xmlResult As XmlDocument = Nothing

        Dim Params(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                xmlResult = VELTADORUtility.GetSecureResultXmlFile(ResultsLocation + ResultsPrefix + resultId.ToString() + ".examinee")

            Case IStorage.EnumStorageLocation.slDatabase

                'get the CAT Result data from the database
                Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)

                ' The Using blocks dispose the reader, then the command, then the connection, even
                ' when Load throws.
                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR_Candidate_GetInfo_01", Params)
                        ' ExecuteXmlReader needs the procedure to return XML, such as FOR XML
                        ' output. XmlDocument.Load then needs one root element, or it throws an
                        ' XmlException.
                        Using xr As XmlReader = cmd.ExecuteXmlReader
                            xmlResult = New XmlDocument
                            xmlResult.Load(xr)
                        End Using
                    End Using
                End Using

        End Select
        Return xmlResult

    End Function
#End Region

#Region "GetCohortInfo"
    Public Overrides Function GetCohortInfo(ByVal resultId As Long) As XmlDocument
        Dim xmlResult As XmlDocument = Nothing

        Dim Params(1) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                'get the CAT Result data from the database
                Params(0) = SqlHelper.MakeParam("@iResultId", SqlDbType.BigInt, 8, resultId)
                ' @errCode gets only a type and size, and its value is never read back after the
                ' call.
                Params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)


                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR34_13_GetCohortInfo", Params)
                        Using xr As XmlReader = cmd.ExecuteXmlReader
                            xmlResult = New XmlDocument
                            xmlResult.Load(xr)
                        End Using
                    End Using
                End Using

        End Select

        Return xmlResult

    End Function
#End Region

#Region "GetCourseInfo"
    ''' <summary>
    ''' Supported only for the database, with one parameter; files mode returns Nothing, and the XML
    ''' is loaded the same way as in GetCohortInfo.
    ''' </summary>
    Public Overrides Function GetCourseInfo(ByVal resultId As Long) As XmlDocument
        Dim xmlResult As XmlDocument = Nothing

        Dim Params(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                'get the CAT Result data from the database
                Params(0) = SqlHelper.MakeParam("@iResultId", SqlDbType.BigInt, 8, resultId)

                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR51_0_GetCourseInfo", Params)
                        Using xr As XmlReader = cmd.ExecuteXmlReader
                            xmlResult = New XmlDocument
                            xmlResult.Load(xr)
                        End Using
                    End Using
                End Using

        End Select

        Return xmlResult

    End Function
#End Region
#Region "GetTestInfo"
    ''' <summary>
    ''' Supported only for the database; files mode returns Nothing. The test XML for the result is
    ''' loaded through ExecuteXmlReader like the other info getters.
    ''' </summary>
    Public Overrides Function GetTestInfo(ByVal resultId As Long) As XmlDocument
        Dim xmlResult As XmlDocument = Nothing

        Dim Params(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Return Nothing

            Case IStorage.EnumStorageLocation.slDatabase

                'get the CAT Result data from the database
                Params(0) = SqlHelper.MakeParam("@iResultId", SqlDbType.BigInt, 8, resultId)

                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR72_0_GetTestInfo", Params)
                        Using xr As XmlReader = cmd.ExecuteXmlReader
                            xmlResult = New XmlDocument
                            xmlResult.Load(xr)
                        End Using
                    End Using
                End Using

        End Select

        Return xmlResult

    End Function
#End Region
#Region "GetUserName"
    ''' <summary>
    ''' Builds a display name from the first row the procedure returns. Columns are read by
    ''' position, so the procedure must return first, middle and last name in that order. Files mode
    ''' and an empty result both give String.Empty.
    ''' </summary>
    Public Overrides Function GetUserName(ByVal UserId As Long) As String
        Dim Name As String = String.Empty

        Dim Params(0) As SqlParameter


        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Return String.Empty

            Case IStorage.EnumStorageLocation.slDatabase

                Params(0) = SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, UserId)

                Dim ds As DataSet = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Event_GetUser_01", Params)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then

                    Dim row As System.Data.DataRow = ds.Tables(0).Rows(0)

                    Dim first As String = String.Empty
                    Dim middle As String = String.Empty
                    Dim last As String = String.Empty

                    ' A NULL column becomes an empty part instead of throwing.
                    If Not row.IsNull(0) Then first = Convert.ToString(row(0))
                    If Not row.IsNull(1) Then middle = Convert.ToString(row(1))
                    If Not row.IsNull(2) Then last = Convert.ToString(row(2))

                    ' Trim strips only the outer spaces. "Ann", NULL, "Lee" gives "Ann  Lee" with
                    ' two inner spaces, and an all-NULL row gives "".
                    Name = (first & " " & middle & " " & last).Trim

                Else
                    Name = String.Empty
                End If

        End Select
        Return Name

    End Function
#End Region
#Region "GetEventInfo"
    ''' <summary>
    ''' Returns the event XML for a result, read from the ".event" file or from a stored procedure.
    ''' A missing file gives Nothing.
    ''' </summary>
    Public Overrides Function GetEventInfo(ByVal resultId As Long) As XmlDocument
        Dim xmlResult As XmlDocument = Nothing

        Dim Params(0) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                Dim finfo As String = ResultsLocation + ResultsPrefix + resultId.ToString() + ".event"
                ' Unlike GetCandidateInfo, this checks that the file exists before reading, so a
                ' missing file simply leaves the result Nothing.
                If System.IO.File.Exists(finfo) Then

                    xmlResult = VELTADORUtility.GetSecureResultXmlFile(finfo)

                End If

            Case IStorage.EnumStorageLocation.slDatabase

                'get the CAT Result data from the database
                Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)

                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR_Event_GetInfo_05", Params)
                        Using xr As XmlReader = cmd.ExecuteXmlReader
                            xmlResult = New XmlDocument
                            xmlResult.Load(xr)
                        End Using
                    End Using
                End Using

        End Select
        Return xmlResult


    End Function

#Region "GetAnswerSheetXML"
    ''' <summary>
    ''' Keyed by form id, not result id. Files mode and any other ResultsType return Nothing, while
    ''' a database call with no rows returns "", so callers can tell "not supported" from "not
    ''' found".
    ''' </summary>
    Public Overrides Function GetAnswerSheetXml(ByVal formId As Integer) As String
        Dim xmlResultString As String = String.Empty
        Dim Params(1) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                Return Nothing
            Case IStorage.EnumStorageLocation.slDatabase


                ' The Integer formId is widened into a BigInt parameter.
                Params(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                Params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                Using cn As New SqlConnection(ResultsLocation)
                    Using cmd As New SqlCommand

                        SqlHelper.PrepareCommand(cmd, cn, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR33_1_GetAnswerSheetXML", Params)
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                            If dr.Read() Then
                                ' Only the first column of the first row is read. A NULL in that
                                ' column makes GetString throw, so the procedure must return a
                                ' non-null string.
                                xmlResultString = dr.GetString(0)
                            Else
                                xmlResultString = ""
                            End If

                        End Using
                    End Using
                End Using
            Case Else
                Return Nothing
        End Select

        Return xmlResultString

    End Function

#End Region

#End Region
#Region "Result Storage Methods"


#Region "Statistics and Diagnostics"

#Region "ClearResultGroupsAndDiagnostics"
    ''' <summary>
    ''' Removes the stored groups and diagnostics for a result: the ".diagnostics" and ".groups"
    ''' files, or the rows the procedure clears. Every path that finishes returns True, including
    ''' any other ResultsType; failures reach the caller as exceptions, not as False.
    ''' </summary>
    Public Overrides Function ClearResultGroupsAndDiagnostics(ByVal resultId As Long) As Boolean
        Dim Params(1) As SqlParameter

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Dim completefilename As String = ResultsLocation & ResultsPrefix & resultId.ToString()

                ' Each file is checked and deleted on its own, so a missing ".diagnostics" file
                ' does not stop ".groups" from being removed.
                If System.IO.File.Exists(completefilename & ".diagnostics") Then System.IO.File.Delete(completefilename & ".diagnostics")
                If System.IO.File.Exists(completefilename & ".groups") Then System.IO.File.Delete(completefilename & ".groups")

            Case IStorage.EnumStorageLocation.slDatabase

                Params(0) = SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                Params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_ClearResultGroupsAndDiagnostics", Params)

        End Select
        Return True
    End Function
#End Region

#End Region
#Region "Essay Serialization Methods"

#Region "GetEssayData"
    ''' <summary>
    ''' Returns a DataSet with one essay table. In files mode the table is built by hand and holds
    ''' at most one row; in database mode it is the procedure's result as returned. For any other
    ''' ResultsType the function ends without a Return and gives Nothing.
    ''' </summary>
    Public Overrides Function GetEssayData(ByVal resultId As Long, ByVal itemId As String) As DataSet
        Dim Params(1) As SqlParameter
        Dim ds As DataSet

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles
                ' With resultId 42 and itemId "Q7" the name ends in "42-Q7.essay", so each item's
                ' essay is a separate file.
                Dim essayfile As String = ResultsLocation & ResultsPrefix & resultId.ToString & "-" & itemId & ".essay"

                'I want to keep the structure I used for the database essay otherwise I have to go in every routine that uses this dataset and change the structure
                ds = New System.Data.DataSet()

                Dim dt As System.Data.DataTable = ds.Tables.Add()

                ' Callers read the columns by name, so names and types must stay in step with the
                ' procedure's result. ItemID is never filled in files mode and stays DBNull.
                dt.Columns.Add("ItemID", Type.GetType("System.String"))
                dt.Columns.Add("ItemEssayID", Type.GetType("System.String"))
                dt.Columns.Add("EssayName", Type.GetType("System.String"))
                dt.Columns.Add("Essay", Type.GetType("System.String"))
                dt.Columns.Add("Length", Type.GetType("System.Int64"))
                dt.Columns.Add("Scored", Type.GetType("System.Boolean"))
                dt.Columns.Add("Error", Type.GetType("System.Boolean"))
                dt.Columns.Add("Completed", Type.GetType("System.Boolean"))
                dt.Columns.Add("DateModified", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateScored", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateCompleted", Type.GetType("System.DateTime"))
                dt.Columns.Add("DateAttempted", Type.GetType("System.DateTime"))
                dt.Columns.Add("AllowRetry", Type.GetType("System.Boolean"))

                If System.IO.File.Exists(essayfile) Then
                    Dim doc As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(essayfile)
                    If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing AndAlso _
                    Convert.ToInt64(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "ResultID", "0")) = resultId Then

                        Dim dr As DataRow = dt.NewRow
                        Dim item As String
                        item = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "ItemEssayID", "")
                        ' With no ItemEssayID, EssayName falls back to the requested itemId and
                        ' ItemEssayID becomes DBNull.
                        If Not String.IsNullOrEmpty(item) Then
                            dr("ItemEssayID") = item
                            dr("EssayName") = item
                        Else
                            dr("ItemEssayID") = System.DBNull.Value
                            dr("EssayName") = itemId
                        End If
                        dr("Essay") = doc.DocumentElement.InnerText
                        ' Length counts the UTF-16 characters of InnerText, which joins the text
                        ' of every descendant node.
                        dr("Length") = doc.DocumentElement.InnerText.Length

                        ' Flags are stored as integer text. "1" or any nonzero integer gives True,
                        ' "0" or a missing attribute gives False, and text such as "true" makes
                        ' Convert.ToInt32 throw.
                        dr("Scored") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "Scored", "0")))
                        dr("Error") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "Error", "0")))
                        dr("Completed") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "Completed", "0")))
                        dr("AllowRetry") = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(doc.DocumentElement, "AllowRetry", "0")))

                        ' Each of the four dates is parsed as an XML date-time, converted to local
                        ' time, and set to DBNull when missing or empty.
                        Dim dateValue As String = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "DateModified", "")
                        If Not String.IsNullOrEmpty(dateValue) Then
                            dr("DateModified") = XmlConvert.ToDateTime(dateValue, XmlDateTimeSerializationMode.Local)
                        Else
                            dr("DateModified") = System.DBNull.Value
                        End If
                        dateValue = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "DateScored", "")
                        If Not String.IsNullOrEmpty(dateValue) Then
                            dr("DateScored") = XmlConvert.ToDateTime(dateValue, XmlDateTimeSerializationMode.Local)
                        Else
                            dr("DateScored") = System.DBNull.Value
                        End If
                        dateValue = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "DateCompleted", "")
                        If Not String.IsNullOrEmpty(dateValue) Then
                            dr("DateCompleted") = XmlConvert.ToDateTime(dateValue, XmlDateTimeSerializationMode.Local)
                        Else
                            dr("DateCompleted") = System.DBNull.Value
                        End If
                        dateValue = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "DateAttempted", "")
                        If Not String.IsNullOrEmpty(dateValue) Then
                            dr("DateAttempted") = XmlConvert.ToDateTime(dateValue, XmlDateTimeSerializationMode.Local)
                        Else
                            dr("DateAttempted") = System.DBNull.Value
                        End If


                        ' The row is added only after every field is set, so the table never holds
                        ' a partly filled row.
                        dt.Rows.Add(dr)
                    End If
                End If

                Return ds
            Case IStorage.EnumStorageLocation.slDatabase

                'Get data from the database

                Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                ' The VarChar size is the item id length plus one, so "Q7" gives a size of 3.
                Params(1) = SqlHelper.MakeParam("@ItemID", SqlDbType.VarChar, itemId.Length + 1, itemId)

                ds = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR42_0_GetEssay", Params)
                Return ds
        End Select
    End Function
#End Region

#End Region
#Region "Notes Serialization Methods"
#Region "GetResultNotes"
    ''' <summary>
    ''' Returns the notes for a result. Files mode ignores UserId and builds one row per Notes
    ''' element. Database mode passes UserId to the procedure, sending 0 as NULL.
    ''' </summary>
    Public Overrides Function GetResultNotes(ResultId As Long, UserId As Long) As DataSet

        Dim Params(1) As SqlParameter
        Dim ds As DataSet

        Select Case ResultsType
            Case IStorage.EnumStorageLocation.slFiles

                Dim notesfile As String = ResultsLocation & ResultsPrefix & ResultId.ToString & ".notes"

                'I want to keep the structure I used for the database essay otherwise I have to go in every routine that uses this dataset and change the structure
                ds = New System.Data.DataSet()

                Dim dt As System.Data.DataTable = ds.Tables.Add()

                dt.Columns.Add("ResultNoteID", Type.GetType("System.Int64"))
                dt.Columns.Add("ResultID", Type.GetType("System.Int64"))
                dt.Columns.Add("ItemName", Type.GetType("System.String"))
                dt.Columns.Add("Note", Type.GetType("System.String"))

                If System.IO.File.Exists(notesfile) Then
                    Dim doc As XmlDocument = VELTADORUtility.GetSecureResultXmlFile(notesfile)
                    If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then

                        ' Only direct children of the root named "Notes" are read, and each
                        ' becomes one row.
                        Dim ndList As XmlNodeList = doc.DocumentElement.SelectNodes("Notes")

                        For Each nd As XmlElement In ndList

                            Dim dr As DataRow = dt.NewRow
                            Dim item As String = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "ItemEssayID", "")
                            ' The id comes from the "ResultNotesID" attribute and goes into the
                            ' ResultNoteID column. Missing numeric attributes default to 0, and
                            ' missing text attributes to "".
                            dr("ResultNoteID") = Convert.ToInt64(VELTADORUtility.GetAttributeValue(nd, "ResultNotesID", "0"))

                            dr("ResultID") = Convert.ToInt64(VELTADORUtility.GetAttributeValue(nd, "ResultID", "0"))
                            dr("ItemName") = VELTADORUtility.GetAttributeValue(nd, "ItemName", "")
                            dr("Note") = VELTADORUtility.GetAttributeValue(nd, "Note", "")

                            dt.Rows.Add(dr)
                        Next

                    End If
                End If

                Return ds

            Case IStorage.EnumStorageLocation.slDatabase

                'Get data from the database
                Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, ResultId)
                ' UserId 0 is sent as NULL, not as the number 0.
                If UserId = 0 Then
                    Params(1) = SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    Params(1) = SqlHelper.MakeParam("@UserId", SqlDbType.BigInt, 8, UserId)
                End If


                ds = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_GetNotes_01", Params)
                Return ds
        End Select
    End Function
#End Region

#End Region

#Region "Item Comments"

#Region "Private Class CommentData"
    ''' <summary>
    ''' Describes one entry of a ".comments" JSON file. Json.NET maps properties by name, so
    ''' renaming a property leaves existing files loading with default values for it.
    ''' </summary>
    Private Class CommentData

        Public Property ResultID As Long
        Public Property ItemName As String
        Public Property PublishingKey As Long
        Public Property Comment As String
        Public Property DateTimeUTC As DateTime

    End Class
#End Region

#Region "SaveComment"

    ''' <summary>
    ''' Saves one comment. It does nothing unless resultId is nonzero, ProgramID converts to True,
    ''' and itemName and comment are both non-empty. Files mode appends to the result's JSON comment
    ''' list and ignores validationGuid; database mode passes validationGuid to the procedure.
    ''' </summary>
    Public Overrides Sub SaveComment(ByVal resultId As Long, ByVal itemName As String, ByVal publishingKey As String, ByVal comment As String, ByVal validationGuid As String)

        ' A Long used as a condition converts to Boolean: 0 is False and any other value is True.
        If resultId Then
            If ProgramID Then
                If Not String.IsNullOrEmpty(itemName) Then
                    If Not String.IsNullOrEmpty(comment) Then


                        ''    Find ValidXmlTextChars

                        comment = New String(comment.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray())

                        Select Case ResultsType

                            Case IStorage.EnumStorageLocation.slFiles
                                Dim comments As New List(Of CommentData)

                                Dim completefilename As String = ResultsLocation & ResultsPrefix & resultId.ToString() & ".comments"

                                If System.IO.File.Exists(completefilename) Then
                                    ' The whole list is read, one entry is appended and the whole
                                    ' list is written back, so each call rewrites the entire file.
                                    comments = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of CommentData))(VELTADORUtility.GetSecureStringFile(completefilename))

                                End If

                                ' Convert.ToInt64 turns a Nothing publishingKey into 0 and throws
                                ' a FormatException on non-numeric text before anything is
                                ' written. GetItemComments reads 0 back as DBNull.
                                comments.Add(New CommentData() With {
                                             .ResultID = resultId,
                                             .ItemName = itemName,
                                             .PublishingKey = Convert.ToInt64(publishingKey),
                                             .Comment = comment,
                                             .DateTimeUTC = DateTime.UtcNow})
                                ' ReferenceLoopHandling.Ignore keeps the serializer from failing
                                ' on a self-referencing object graph.
                                VELTADORUtility.SaveSecureStringFile(JsonConvert.SerializeObject(comments, Newtonsoft.Json.Formatting.Indented, New JsonSerializerSettings() With {.ReferenceLoopHandling = ReferenceLoopHandling.Ignore}), completefilename)
                            Case IStorage.EnumStorageLocation.slDatabase

                                Dim Params(4) As SqlParameter

                                Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)
                                ' Parameter sizes follow the actual lengths of itemName and
                                ' comment.
                                Params(1) = SqlHelper.MakeParam("@ItemName", SqlDbType.VarChar, itemName.Length, itemName)
                                Params(2) = SqlHelper.MakeParam("@PublishingKey", SqlDbType.BigInt, 8, Convert.ToInt64(publishingKey))
                                If Not String.IsNullOrEmpty(validationGuid) Then
                                    ' New Guid throws a FormatException on text that is not a
                                    ' GUID. An empty or Nothing validationGuid is sent as NULL
                                    ' instead.
                                    Params(3) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 16, New Guid(validationGuid))
                                Else
                                    Params(3) = SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 0, DBNull.Value)
                                End If
                                Params(4) = SqlHelper.MakeParam("@Comment", SqlDbType.NVarChar, comment.Length, comment)

                                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveComment_01", Params)
                        End Select
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "GetItemComments"

    ''' <summary>
    ''' Returns item comments for a result, filtered by itemList, a comma-separated list of item
    ''' names. The result is Nothing when resultId is 0, when ProgramID converts to False, or for
    ''' any other ResultsType.
    ''' </summary>
    Public Overrides Function GetItemComments(ByVal resultId As Long, ByVal itemList As String) As DataSet
        Dim ds As DataSet = Nothing

        If resultId Then
            If ProgramID Then
                Select Case ResultsType
                    Case IStorage.EnumStorageLocation.slFiles
                        'should be looking for only comments for a specific result, not all result, there is no point for scores
                        ds = New DataSet
                        ' This reads the same ".comments" file that SaveComment writes, so both
                        ' must use the same name and the same CommentData shape.
                        Dim completefilename As String = ResultsLocation & ResultsPrefix & resultId.ToString() & ".comments"


                        Dim dt As DataTable = ds.Tables.Add()

                        dt.Columns.Add("ResultID", Type.GetType("System.Int64"))
                        dt.Columns.Add("ItemName", Type.GetType("System.String"))
                        dt.Columns.Add("PublishingKey", Type.GetType("System.Int64"))
                        dt.Columns.Add("DateModified", Type.GetType("System.DateTime"))
                        dt.Columns.Add("Comment", Type.GetType("System.String"))

                        If System.IO.File.Exists(completefilename) Then

                            Dim comments As List(Of CommentData) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of CommentData))(VELTADORUtility.GetSecureStringFile(completefilename))

                            ' Wrapping the list in commas makes matching exact per name. For
                            ' "Q1,Q10" the search text is ",Q1,Q10,", so "Q1" matches ",Q1," and
                            ' "Q10" is not matched by "Q1". Spaces after the commas would stop
                            ' names from matching.
                            Dim itemList2 = "," + itemList + ","

                            For Each comment As CommentData In comments
                                ' A Nothing or empty itemList keeps every comment for the result.
                                If String.IsNullOrEmpty(itemList) OrElse itemList2.Contains("," & comment.ItemName & ",") Then
                                    Dim dr As DataRow = dt.NewRow()
                                    dr("ResultID") = comment.ResultID
                                    dr("ItemName") = comment.ItemName
                                    dr("Comment") = comment.Comment
                                    ' Comments are stored in UTC and turned into server local time
                                    ' here, so DateModified matches the local times GetEssayData
                                    ' produces.
                                    dr("DateModified") = comment.DateTimeUTC.ToLocalTime()
                                    ' A key of 0, which is what SaveComment stores for a Nothing
                                    ' publishingKey, comes back as DBNull.
                                    If comment.PublishingKey = 0 Then
                                        dr("PublishingKey") = DBNull.Value

                                    Else
                                        dr("PublishingKey") = comment.PublishingKey

                                    End If
                                    dt.Rows.Add(dr)
                                End If
                            Next
                        End If

                    Case IStorage.EnumStorageLocation.slDatabase

                        Dim Params(1) As SqlParameter

                        Params(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)

                        ' An empty itemList is sent as NULL, and the procedure itself does any
                        ' filtering by item.
                        If String.IsNullOrEmpty(itemList) Then
                            Params(1) = SqlHelper.MakeParam("@ItemList", SqlDbType.NVarChar, 0, DBNull.Value)
                        Else
                            Params(1) = SqlHelper.MakeParam("@ItemList", SqlDbType.NVarChar, itemList.Length, itemList)
                        End If

                        ds = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Comments_Get_01", Params)

                End Select
            End If
        End If

        Return ds

    End Function
#End Region

#End Region

#End Region

End Class
