' Wraps file replacement with backup and rollback, the download of container BLOBs to disk, and
' stored-procedure calls for score reports, cohort status, adaptive item selection, set selection
' and blocked selections. Most public methods branch on ResultsType. For database storage,
' ResultsLocation is handed to SqlHelper as the connection. For file storage, it is either a path
' prefix or unused, because the selection methods go through ExecuteRemoteNonQuery or
' ExecuteRemoteDataset keyed by a result or candidate id. WriteTempContainer streams a BLOB into a
' temporary file and passes it to replaceFile, which relies on replaceFiles to back up, overwrite
' and roll back the target. Parameter arrays are filled by index, and methods that read output
' parameters back depend on those positions.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.IO

Imports BRIDATOR.Data
Imports System.Text

#End Region

Partial Public Class Storage
    Inherits IStorage

#Region "Constants"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies each source file over the target at the same index, after saving every existing
    ''' target as its source's path plus ".old", and restores those copies if any copy fails.
    ''' Returns False when a copy failed and the rollback ran, True otherwise. With
    ''' removeSourceFiles set, the sources are deleted whatever the outcome.
    ''' </summary>
    Private Shared Function replaceFiles(sourceFiles() As String, targetFiles() As String, _
                                         removeSourceFiles As Boolean) As Boolean

        Dim success As Boolean = True

        ' Arrays must pair one to one. Two sources and one target, or a Nothing array, copies
        ' nothing and still returns True.
        If sourceFiles Is Nothing OrElse targetFiles Is Nothing OrElse sourceFiles.Length <> targetFiles.Length Then

            Return success

        End If

        Dim fileCount As Integer = sourceFiles.Length
        Try

            For fileIndex As Integer = 0 To fileCount - 1

                ' The backup is named after the source, not the target: for "a.tmp" over "b.dat",
                ' the old b.dat is kept as "a.tmp.old".
                Dim backupFile As String = sourceFiles(fileIndex) & ".old"

                ' A target that does not exist yet gets no backup, and the restore loop below
                ' skips it because it checks for the backup file.
                If File.Exists(targetFiles(fileIndex)) Then

                    File.Copy(targetFiles(fileIndex), backupFile, True)

                End If

            Next

            ' Every backup is made before the first overwrite, so a failure at any index can roll
            ' back each target that had a backup.
            Try

                For fileIndex As Integer = 0 To fileCount - 1

                    File.Copy(sourceFiles(fileIndex), targetFiles(fileIndex), True)

                Next

            Catch ex As Exception

                ' Each restore runs in its own Try, so one failed restore does not stop the
                ' others; their errors are dropped.
                For fileIndex As Integer = 0 To fileCount - 1

                    Try

                        Dim backupFile As String = sourceFiles(fileIndex) & ".old"

                        If File.Exists(backupFile) Then

                            File.Copy(backupFile, targetFiles(fileIndex), True)

                        End If

                    Catch innerEx As Exception

                    End Try

                Next

                ' Rethrowing sends control to the outer Catch, which turns the failure into a
                ' False result.
                Throw

            End Try

            ' deleteFiles is given the ".old" suffix, matching the backup names built from the
            ' source paths above.
            deleteFiles(sourceFiles, ".old")

        Catch ex As Exception

            success = False

            deleteFiles(sourceFiles, ".old")

        Finally

            ' Runs after success and failure alike, so a caller passing True loses the source
            ' files even when the targets were not replaced.
            If removeSourceFiles Then

                deleteFiles(sourceFiles, "")

            End If

        End Try

        Return success

    End Function

    ''' <summary>
    ''' Single-file form of replaceFiles; each path is wrapped in a one-element array so the same
    ''' backup and rollback apply.
    ''' </summary>
    Private Shared Function replaceFile(sourceFile As String, targetFile As String, removeSourceFile As Boolean) As Boolean

        Return replaceFiles(New String() {sourceFile}, New String() {targetFile}, removeSourceFile)

    End Function

    ''' <summary>
    ''' Downloads the named container's Data column into fileName and returns the byte count. The
    ''' BLOB is streamed into a GUID-named temp file, stamped with the container's DateTime, then
    ''' moved into place through replaceFile. When fileName already exists and its last-write time
    ''' equals that DateTime, nothing is downloaded and the existing file's length is returned
    ''' instead. Any failure after the reader opens yields 0.
    ''' </summary>
    Private Shared Function WriteTempContainer(connectionString As String, programId As Long, containerName As String, _
                                                fileName As String) As Long
        Dim bytesRead As Long = 0
        Dim containerDateTime As DateTime

        ' The temp file sits in the target's own directory under a fresh GUID name, so concurrent
        ' calls for the same target write to different temp files.
        Dim tempFileName As String = Path.Combine(Path.GetDirectoryName(fileName), Guid.NewGuid().ToString())

        Using connection As New SqlConnection(connectionString)
            Using command As New SqlCommand()
                'Prepare the command by associating it with the connection and command text
                SqlHelper.PrepareCommand(command, connection, Nothing, CommandType.StoredProcedure, "dbo.VELTADOR51_0_GetContainer", _
                                New SqlParameter() {SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId), _
                                SqlHelper.MakeParam("@ContainerName", SqlDbType.VarChar, containerName.Length, containerName)})

                'Writting out the BLOB to the file system
                Using reader As SqlDataReader = command.ExecuteReader(CommandBehavior.SequentialAccess)
                    If reader IsNot Nothing Then
                        Try
                            ' With SequentialAccess, columns must be read in ascending ordinal
                            ' order. DateTime is read before Data here, so the procedure's result
                            ' must place the DateTime column ahead of Data.
                            Dim columnIndex As Integer = reader.GetOrdinal("Data")
                            Dim dateTimeIndex As Integer = reader.GetOrdinal("DateTime")

                            ' Only the first row is used; no row, or a NULL Data value, leaves the
                            ' result at 0.
                            If reader.Read() Then
                                containerDateTime = reader.GetDateTime(dateTimeIndex)

                                If Not reader.IsDBNull(columnIndex) Then

                                    Dim fileExists As Boolean = File.Exists(fileName)

                                    ' The timestamp match must be exact. Because the downloaded
                                    ' file is given the container's DateTime below, a second call
                                    ' for an unchanged container takes the Else branch and returns
                                    ' the cached file's length.
                                    If Not (fileExists AndAlso (DateTime.Compare(containerDateTime, File.GetLastWriteTime(fileName)) = 0)) Then
                                        ' Create a file to hold the output
                                        Dim outStream As Byte() = New [Byte](chunkSize - 1) {}
                                        Dim stream As FileStream = File.Create(tempFileName)
                                        If stream IsNot Nothing Then
                                            Try
                                                ' Read the bytes into outByte() and retain the number of bytes returned.
                                                Dim startIndex As Integer = 0
                                                Dim retval As Integer = chunkSize
                                                bytesRead = 0
                                                'Continue reading and writing while there are bytes beyond the size of the buffer.
                                                While retval = chunkSize
                                                    ' GetBytes copies up to chunkSize bytes starting at
                                                    ' startIndex and returns how many it copied; the
                                                    ' loop ends on the first short read. With chunkSize
                                                    ' 4 and a 10-byte BLOB the reads return 4, 4, 2 and
                                                    ' stop. With an 8-byte BLOB they return 4, 4, 0, and
                                                    ' the final zero-length read writes nothing.
                                                    retval = CInt(reader.GetBytes(columnIndex, startIndex, outStream, 0, chunkSize))
                                                    ' Write the output to the file.
                                                    If retval <> 0 Then
                                                        stream.Write(outStream, 0, retval)
                                                        bytesRead += retval
                                                    End If
                                                    ' Reposition the start index to the end of the last buffer and fill the buffer.
                                                    startIndex += retval
                                                End While
                                                'Close the output file.
                                                stream.Close()
                                                ' Clearing the reference keeps the Catch below from
                                                ' closing the stream a second time if a later step
                                                ' throws.
                                                stream = Nothing

                                                ' Stamping all three times with the container
                                                ' DateTime is what lets the comparison above
                                                ' recognise this file on the next call.
                                                File.SetCreationTime(tempFileName, containerDateTime)
                                                File.SetLastAccessTime(tempFileName, containerDateTime)
                                                File.SetLastWriteTime(tempFileName, containerDateTime)

                                                ' An empty BLOB produces no target file; the temp
                                                ' file is removed and 0 is returned.
                                                If bytesRead > 0 Then

                                                    ' replaceFile is told to remove the temp file either
                                                    ' way. A failed replace, after its rollback, reports
                                                    ' 0 bytes.
                                                    If Not replaceFile(tempFileName, fileName, True) Then
                                                        bytesRead = 0
                                                    End If

                                                Else

                                                    File.Delete(tempFileName)

                                                End If

                                            Catch
                                                If stream IsNot Nothing Then
                                                    stream.Close()
                                                End If

                                                ' The temp file is deleted before rethrowing; the
                                                ' rethrown exception is caught by the outer Catch,
                                                ' which sets the result to 0.
                                                File.Delete(tempFileName)

                                                Throw
                                            End Try
                                        End If
                                    Else
                                        If fileExists Then
                                            Dim fileInfo As New FileInfo(fileName)
                                            ' Reached only when the file exists and its timestamp
                                            ' matches, so the cached file's length is reported as
                                            ' if it had just been written.
                                            bytesRead = fileInfo.Length
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Errors while reading or writing are swallowed here. Errors from
                            ' preparing the command or executing the reader happen before this Try
                            ' and reach the caller.
                            bytesRead = 0
                        End Try
                    End If
                End Using
            End Using
        End Using
        Return bytesRead
    End Function

    ''' <summary>
    ''' Stores a score report either as a text file or through a stored procedure, depending on
    ''' ResultsType; any other storage type writes nothing.
    ''' </summary>
    Public Overrides Sub SaveScoreReport(resultId As Long, scoreReportHtml As String)

        Select Case ResultsType

            Case EnumStorageLocation.slFiles

                ' The path is plain concatenation: with ResultsLocation "C:\R\", prefix "res_" and
                ' result 42, it is "C:\R\res_42.report". Any separator must already be part of
                ' ResultsLocation or ResultsPrefix.
                VELTADORUtility.SaveSecureTextFile(scoreReportHtml, ResultsLocation & ResultsPrefix & resultId.ToString() & ".report")

            Case EnumStorageLocation.slDatabase

                ' Two slots by default; a rescore needs a third for @RescoreResultID. ReDim
                ' without Preserve loses nothing here because no slot has been filled yet.
                Dim parameters(1) As SqlClient.SqlParameter

                If RescoreResultID > 0 Then

                    ReDim parameters(2)

                End If

                parameters(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                parameters(1) = SqlHelper.MakeParam("@ScoreReportHtml", SqlDbType.VarChar, scoreReportHtml.Length, scoreReportHtml)

                ' A positive RescoreResultID switches to the rescore procedure, which receives the
                ' same two parameters plus @RescoreResultID.
                If RescoreResultID <= 0 Then

                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR60_0_SaveScoreReport", parameters)

                Else

                    parameters(2) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, RescoreResultID)

                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_SaveScoreReport_01", _
                        parameters)

                End If

        End Select

    End Sub

    ''' <summary>
    ''' For database storage, returns the procedure's cohort status rows for the result. For file
    ''' storage, returns a DataSet with one table holding the four columns and no rows. Other
    ''' storage types give Nothing.
    ''' </summary>
    Public Overrides Function GetCohortExamineesStatus(resultId As Long) As DataSet
        Dim parameters(0) As SqlClient.SqlParameter

        Select Case ResultsType
            Case EnumStorageLocation.slFiles
                Dim ds As New DataSet
                Dim tb As DataTable = ds.Tables.Add()

                tb.Columns.Add("ResultID", Type.GetType("System.Int64"))
                tb.Columns.Add("Answers", Type.GetType("System.String"))
                tb.Columns.Add("CurrentNumber", Type.GetType("System.String"))
                tb.Columns.Add("CurrentAnswered", Type.GetType("System.Boolean"))

                Return ds

            Case EnumStorageLocation.slDatabase
                parameters(0) = SqlHelper.MakeParam("@ResultId", SqlDbType.BigInt, 8, resultId)

                Return SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR63_0_GetCohortExamineesStatus", parameters)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Only database storage is supported; other storage types return Nothing. A zero
    ''' adaptiveSectionId is sent as NULL rather than 0.
    ''' </summary>
    Public Overrides Function GetAdaptiveSelectionData(formId As Long, language As String, adaptiveSectionId As Long) As DataSet

        Select Case ResultsType

            Case EnumStorageLocation.slDatabase
                Dim parameters(2) As SqlParameter

                parameters(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                parameters(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)

                If adaptiveSectionId <> 0 Then

                    parameters(2) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, adaptiveSectionId)

                Else

                    parameters(2) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, DBNull.Value)

                End If

                Return SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetSelectionData_02", parameters)

            Case Else

                Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Follows GetAdaptiveSelectionData, with five grade and alignment filters added for eight
    ''' parameters in all; only database storage returns data.
    ''' </summary>
    Public Overrides Function GetRenvivikAdaptiveSelectionData(formId As Long, language As String, adaptiveSectionId As Long,
                                                            gradeLevel As Integer, curriculumAlignmentGuideId As Long,
                                                            gradeLevelRange As Integer, useAlignmentGradeLevel As Boolean, showOnlySkillsInStandard As Boolean) As DataSet

        Select Case ResultsType

            Case EnumStorageLocation.slDatabase
                ' ((8) - 1) is the upper bound 7, giving the eight slots 0 to 7.
                Dim parameters(((8) - 1)) As SqlParameter

                parameters(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                parameters(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)

                If adaptiveSectionId <> 0 Then

                    parameters(2) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, adaptiveSectionId)

                Else

                    parameters(2) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, DBNull.Value)

                End If

                parameters(3) = SqlHelper.MakeParam("@GradeLevel", SqlDbType.Int, 4, gradeLevel)
                parameters(4) = SqlHelper.MakeParam("@CurriculumAlignmentGuideID", SqlDbType.BigInt, 8, curriculumAlignmentGuideId)
                parameters(5) = SqlHelper.MakeParam("@GradeLevelRange", SqlDbType.Int, 4, gradeLevelRange)
                parameters(6) = SqlHelper.MakeParam("@UseAlignmentGradeLevel", SqlDbType.Bit, 1, useAlignmentGradeLevel)
                parameters(7) = SqlHelper.MakeParam("@ShowOnlySkillsInStandard", SqlDbType.Bit, 1, showOnlySkillsInStandard)
                Return SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetRenvivikSelectionData_01", parameters)

            Case Else

                Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Each of adaptiveSectionId, groupId and itemId is sent as NULL when zero, so any of them can
    ''' be left unspecified; only database storage returns data.
    ''' </summary>
    Public Overrides Function GetAdaptiveSelectedData(formId As Long, adaptiveSectionId As Long, language As String, groupId As Long, itemId As Long) As DataSet
        Select Case ResultsType

            Case EnumStorageLocation.slDatabase
                Dim parameters(4) As SqlParameter
                parameters(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                If adaptiveSectionId <> 0 Then

                    parameters(1) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, adaptiveSectionId)

                Else

                    parameters(1) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, DBNull.Value)

                End If
                parameters(2) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)

                If groupId <> 0 Then

                    parameters(3) = SqlHelper.MakeParam("@GroupID", SqlDbType.BigInt, 8, groupId)

                Else

                    parameters(3) = SqlHelper.MakeParam("@GroupID", SqlDbType.BigInt, 8, DBNull.Value)

                End If

                If itemId <> 0 Then

                    parameters(4) = SqlHelper.MakeParam("@ItemID", SqlDbType.BigInt, 8, itemId)

                Else

                    parameters(4) = SqlHelper.MakeParam("@ItemID", SqlDbType.BigInt, 8, DBNull.Value)

                End If
                Return SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetSelectedData_01", parameters)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Like GetRenvivikAdaptiveSelectionData but with no section filter, so all seven values are
    ''' sent as given, zero included.
    ''' </summary>
    Public Overrides Function GetRenvivikAdaptiveSkills(formId As Long, language As String, gradeLevel As Integer,
                                                        curriculumAlignmentGuideId As Long, gradeLevelRange As Integer,
                                                        useAlignmentGradeLevel As Boolean, showOnlySkillsInStandard As Boolean) As DataSet

        Select Case ResultsType

            Case EnumStorageLocation.slDatabase
                Dim parameters(6) As SqlParameter

                parameters(0) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                parameters(1) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)

                parameters(2) = SqlHelper.MakeParam("@GradeLevel", SqlDbType.Int, 4, gradeLevel)
                parameters(3) = SqlHelper.MakeParam("@CurriculumAlignmentGuideID", SqlDbType.BigInt, 8, curriculumAlignmentGuideId)
                parameters(4) = SqlHelper.MakeParam("@GradeLevelRange", SqlDbType.Int, 4, gradeLevelRange)
                parameters(5) = SqlHelper.MakeParam("@UseAlignmentGradeLevel", SqlDbType.Bit, 1, useAlignmentGradeLevel)
                parameters(6) = SqlHelper.MakeParam("@ShowOnlySkillsInStandard", SqlDbType.Bit, 1, showOnlySkillsInStandard)

                Return SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetRenvivikSkills_01", parameters)

            Case Else

                Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Asks the trial-item procedure for an item for a result and returns the item key, passage key
    ''' and skill id through the ByRef arguments. Each ByRef value is overwritten only when the
    ''' procedure returns a non-NULL value; otherwise the caller keeps its prior value. Non-database
    ''' storage leaves all three untouched.
    ''' </summary>
    Public Overrides Sub GetRenvivikTrialItem(resultId As Long, language As String, adaptiveSectionId As Long,
                                             gradeLevel As Integer, curriculumAlignmentGuideId As Long,
                                             useAlignmentGradeLevel As Boolean, showOnlySkillsInStandard As Boolean,
                                             invalidSelectionOptions As Long, proficiency As Decimal, adaptivePassageId As Long,
                                             ByRef adaptiveItemKey As Long, ByRef adaptivePassageKey As Long, ByRef skillId As Long)

        Select Case ResultsType

            Case EnumStorageLocation.slDatabase

                Dim parameters(12) As SqlParameter

                parameters(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                parameters(1) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, adaptiveSectionId)
                parameters(2) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)
                parameters(3) = SqlHelper.MakeParam("@GradeLevel", SqlDbType.Int, 4, gradeLevel)
                parameters(4) = SqlHelper.MakeParam("@CurriculumAlignmentGuideID", SqlDbType.BigInt, 8, curriculumAlignmentGuideId)
                parameters(5) = SqlHelper.MakeParam("@UseAlignmentGradeLevel", SqlDbType.Bit, 1, useAlignmentGradeLevel)
                parameters(6) = SqlHelper.MakeParam("@ShowOnlySkillsInStandard", SqlDbType.Bit, 1, showOnlySkillsInStandard)
                parameters(7) = SqlHelper.MakeParam("@InvalidSelectionOptions", SqlDbType.BigInt, 8, invalidSelectionOptions)

                parameters(8) = New SqlParameter()

                ' Built by hand rather than with MakeParam so that precision 18 and scale 10 can
                ' be set. Rounding to 10 places makes the value fit that scale: 0.123456789012345
                ' is sent as 0.1234567890.
                With parameters(8)

                    .ParameterName = "@Proficiency"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 10
                    .Direction = ParameterDirection.Input
                    .Value = Math.Round(proficiency, 10)
                End With

                ' Unlike the zero checks elsewhere, any passage id that is zero or negative is
                ' sent as NULL.
                If adaptivePassageId > 0 Then

                    parameters(9) = SqlHelper.MakeParam("@AdaptivePassageID", SqlDbType.BigInt, 8, adaptivePassageId)

                Else

                    parameters(9) = SqlHelper.MakeParam("@AdaptivePassageID", SqlDbType.BigInt, 8, DBNull.Value)

                End If

                ' The three trailing parameters use the two-argument MakeParam overload, are sized
                ' for a BigInt and start as NULL. Their values are read back by index after the
                ' call, so positions 10 to 12 must not shift.
                parameters(10) = SqlHelper.MakeParam("@AdaptiveItemKey", SqlDbType.BigInt)
                parameters(10).Size = 8
                parameters(10).Value = DBNull.Value


                parameters(11) = SqlHelper.MakeParam("@AdaptivePassageKey", SqlDbType.BigInt)
                parameters(11).Size = 8
                parameters(11).Value = DBNull.Value

                parameters(12) = SqlHelper.MakeParam("@SkillId", SqlDbType.BigInt)
                parameters(12).Size = 8
                parameters(12).Value = DBNull.Value

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetRenvivikTrialItem_01", parameters)

                If parameters(10).Value IsNot DBNull.Value Then

                    adaptiveItemKey = Convert.ToInt64(parameters(10).Value)

                End If

                If parameters(11).Value IsNot DBNull.Value Then

                    adaptivePassageKey = Convert.ToInt64(parameters(11).Value)

                End If

                If parameters(12).Value IsNot DBNull.Value Then

                    skillId = Convert.ToInt64(parameters(12).Value)

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Same contract as GetRenvivikTrialItem, but it calls the passage-and-item procedure and sends
    ''' no passage id; ByRef values change only for non-NULL outputs.
    ''' </summary>
    Public Overrides Sub GetRenvivikTrialPassage(resultId As Long, language As String, adaptiveSectionId As Long,
                                                 gradeLevel As Integer, curriculumAlignmentGuideId As Long,
                                                 useAlignmentGradeLevel As Boolean, showOnlySkillsInStandard As Boolean,
                                                 invalidSelectionOptions As Long, proficiency As Decimal,
                                                 ByRef adaptiveItemKey As Long, ByRef adaptivePassageKey As Long, ByRef skillId As Long)
        Select Case ResultsType
            Case EnumStorageLocation.slDatabase

                ' This matches GetRenvivikTrialItem without @AdaptivePassageID, so the three
                ' outputs sit at indexes 9 to 11.
                Dim parameters(11) As SqlParameter

                parameters(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                parameters(1) = SqlHelper.MakeParam("@AdaptiveSectionID", SqlDbType.BigInt, 8, adaptiveSectionId)
                parameters(2) = SqlHelper.MakeParam("@Language", SqlDbType.VarChar, language.Length, language)
                parameters(3) = SqlHelper.MakeParam("@GradeLevel", SqlDbType.Int, 4, gradeLevel)
                parameters(4) = SqlHelper.MakeParam("@CurriculumAlignmentGuideID", SqlDbType.BigInt, 8, curriculumAlignmentGuideId)
                parameters(5) = SqlHelper.MakeParam("@UseAlignmentGradeLevel", SqlDbType.Bit, 1, useAlignmentGradeLevel)
                parameters(6) = SqlHelper.MakeParam("@ShowOnlySkillsInStandard", SqlDbType.Bit, 1, showOnlySkillsInStandard)
                parameters(7) = SqlHelper.MakeParam("@InvalidSelectionOptions", SqlDbType.BigInt, 8, invalidSelectionOptions)

                parameters(8) = New SqlParameter()

                With parameters(8)

                    .ParameterName = "@Proficiency"
                    .SqlDbType = SqlDbType.Decimal
                    .Precision = 18
                    .Scale = 10
                    .Direction = ParameterDirection.Input
                    .Value = Math.Round(proficiency, 10)
                End With

                parameters(9) = SqlHelper.MakeParam("@AdaptiveItemKey", SqlDbType.BigInt)
                parameters(9).Size = 8
                parameters(9).Value = DBNull.Value


                parameters(10) = SqlHelper.MakeParam("@AdaptivePassageKey", SqlDbType.BigInt)
                parameters(10).Size = 8
                parameters(10).Value = DBNull.Value

                parameters(11) = SqlHelper.MakeParam("@SkillId", SqlDbType.BigInt)
                parameters(11).Size = 8
                parameters(11).Value = DBNull.Value

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetRenvivikTrialPassageAndItem_01", parameters)

                If parameters(9).Value IsNot DBNull.Value Then

                    adaptiveItemKey = Convert.ToInt64(parameters(9).Value)

                End If

                If parameters(10).Value IsNot DBNull.Value Then

                    adaptivePassageKey = Convert.ToInt64(parameters(10).Value)

                End If

                If parameters(11).Value IsNot DBNull.Value Then

                    skillId = Convert.ToInt64(parameters(11).Value)

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Sends a set-selection request for a section of a result and returns the selection's name and
    ''' URID through the ByRef arguments. The parameters are built once, then sent through
    ''' ExecuteRemoteNonQuery keyed by resultId for file storage, or straight to the results
    ''' database.
    ''' </summary>
    Public Overrides Sub SelectSet(resultId As Long, sectionName As String, setSelectionGroup As String,
                                  setSelectionEventId As Long, setSelectionInstitutionId As Long,
                                  setSelectionDate As DateTime, ByRef selectionName As String,
                                  ByRef selectionUrid As String)
        Dim parameters(7) As SqlClient.SqlParameter

        parameters(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
        parameters(1) = SqlHelper.MakeParam("@SectionName", SqlDbType.VarChar, sectionName.Length, sectionName)

        ' An empty or Nothing group is sent as NULL.
        If Not String.IsNullOrEmpty(setSelectionGroup) Then

            parameters(2) = SqlHelper.MakeParam("@SetSelectionGroup", SqlDbType.VarChar, setSelectionGroup.Length, setSelectionGroup)

        Else

            parameters(2) = SqlHelper.MakeParam("@SetSelectionGroup", SqlDbType.VarChar, 0, DBNull.Value)

        End If

        parameters(3) = SqlHelper.MakeParam("@SetSelectionEventID", SqlDbType.BigInt, 8, setSelectionEventId)
        parameters(4) = SqlHelper.MakeParam("@SetSelectionInstitutionID", SqlDbType.BigInt, 8, setSelectionInstitutionId)

        ' DateTime.MinValue, the default for an unset DateTime, means no date and is sent as NULL.
        If setSelectionDate > DateTime.MinValue Then

            parameters(5) = SqlHelper.MakeParam("@SetSelectionDate", SqlDbType.DateTime, 8, setSelectionDate)

        Else

            parameters(5) = SqlHelper.MakeParam("@SetSelectionDate", SqlDbType.DateTime, 0, DBNull.Value)

        End If

        parameters(6) = SqlHelper.MakeParam("@SelectionName", SqlDbType.VarChar)

        ' An empty or missing selectionName sends NULL with room for 50 characters. A given
        ' name is sent InputOutput, sized to its own length or 50, whichever is larger.
        If String.IsNullOrEmpty(selectionName) Then

            parameters(6).Size = 50
            parameters(6).Value = DBNull.Value

        Else

            parameters(6).Direction = ParameterDirection.InputOutput
            parameters(6).Size = Math.Max(selectionName.Length, 50)
            parameters(6).Value = selectionName

        End If

        ' The URID gets a 128-character slot and starts as NULL; the value assigned to
        ' selectionUrid after the call is read from this parameter.
        parameters(7) = SqlHelper.MakeParam("@SelectionURID", SqlDbType.VarChar)
        parameters(7).Size = 128
        parameters(7).Value = DBNull.Value

        ' Other ResultsType values skip the call, yet the outputs below are still assigned from
        ' the parameters as built.
        Select Case ResultsType

            Case EnumStorageLocation.slFiles

                ExecuteRemoteNonQuery(resultId, "dbo.VELTADOR63_0_SelectSet", parameters)

            Case EnumStorageLocation.slDatabase

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR63_0_SelectSet", parameters)

        End Select

        ' A NULL result is DBNull.Value, which is not Nothing, so this test passes for NULL too.
        ' Convert.ToString then turns DBNull into an empty string: a NULL URID comes back as ""
        ' rather than Nothing.
        If parameters(6).Value IsNot Nothing AndAlso parameters(7).Value IsNot Nothing Then

            selectionName = Convert.ToString(parameters(6).Value)
            selectionUrid = Convert.ToString(parameters(7).Value)

        Else

            selectionName = Nothing
            selectionUrid = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Returns the first column of each row of the procedure's single table as one comma-separated
    ''' string, with commas inside values escaped as %2C so the list can be split on commas. Rows
    ''' "A" and "B,C" give "A,B%2CC". No rows, no DataSet or more than one table give an empty
    ''' string.
    ''' </summary>
    Public Overrides Function GetBlockedSelections(candidateId As Long, groupName As String) As String

        Dim retVal As New StringBuilder()

        Dim ds As DataSet = Nothing
        Dim parameters(1) As SqlClient.SqlParameter

        parameters(0) = SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, candidateId)
        ' groupName must not be Nothing, since its Length sizes the parameter.
        parameters(1) = SqlHelper.MakeParam("@GroupName", SqlDbType.VarChar, groupName.Length, groupName)

        Select Case ResultsType

            ' File storage routes the query through ExecuteRemoteDataset keyed by candidateId; any
            ' other storage type leaves ds as Nothing.
            Case EnumStorageLocation.slFiles

                ds = ExecuteRemoteDataset(candidateId, "dbo.VELTADOR_Selection_GetBlockedSelections_01", parameters)

            Case EnumStorageLocation.slDatabase

                ds = SqlHelper.ExecuteDataset(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Selection_GetBlockedSelections_01", parameters)

        End Select

        If ds IsNot Nothing AndAlso ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then

            For Each row As DataRow In ds.Tables(0).Rows

                If retVal.Length > 0 Then

                    retVal.Append(",")

                End If

                retVal.Append(Convert.ToString(row(0)).Replace(",", "%2C"))

            Next

        End If

        Return retVal.ToString()

    End Function

    ''' <summary>
    ''' Writes the blocked selection list for a candidate, form, event and group through one
    ''' procedure, remotely for file storage and directly for database storage; other storage types
    ''' do nothing.
    ''' </summary>
    Public Overrides Sub UpdateBlockedSelections(candidateId As Long, formId As Long, eventId As Long,
                                                    groupName As String, selectionList As String)


        Dim parameters(4) As SqlClient.SqlParameter

        parameters(0) = SqlHelper.MakeParam("@CandidateID", SqlDbType.BigInt, 8, candidateId)
        parameters(1) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
        parameters(2) = SqlHelper.MakeParam("@EventID", SqlDbType.BigInt, 8, eventId)
        parameters(3) = SqlHelper.MakeParam("@GroupName", SqlDbType.VarChar, groupName.Length, groupName)
        ' selectionList is sent unchanged. Neither it nor groupName may be Nothing, since their
        ' lengths size the parameters.
        parameters(4) = SqlHelper.MakeParam("@SelectionList", SqlDbType.VarChar, selectionList.Length, selectionList)

        Select Case ResultsType

            Case EnumStorageLocation.slFiles

                ExecuteRemoteNonQuery(candidateId, "dbo.VELTADOR_Selection_UpdateBlockedSelections_03", parameters)

            Case EnumStorageLocation.slDatabase

                SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Selection_UpdateBlockedSelections_03", _
                    parameters)

        End Select

    End Sub

#End Region

End Class
