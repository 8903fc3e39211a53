' Persists test-result data either as secure files under the results location or through SQL
' Server stored procedures, choosing the path from ResultsType, and locates a named,
' language-specific resource inside a resource container file. The data covers item answers,
' reporting groups, actions, annotations, notes and surveys. Most save methods build SqlParameter
' arrays with SqlHelper.MakeParam and call ExecuteNonQuery on ResultsLocation. The file-based
' saves read any existing secure XML file, merge the incoming elements into it and write it back.
' Reporting groups and actions are handed to ThreadedStorage rather than written here.
' OpenResource leaves mobjFile open and sets ResourceType, mlngOffset and mlngLength to the entry
' it picked, and that state stays on the instance after the call.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports BRIDATOR.Data
Imports BRIDATOR.Data.BufferManagement
Imports BRIDATOR.Data.TypeInfo
Imports Microsoft.VisualBasic
Imports System.Threading

Partial Public Class Storage
    Inherits IStorage

#Region "Public methods"

    ''' <summary>
    ''' Stores the answer and correct status for an item.
    ''' </summary>
    ''' <param name="ResultID"></param>
    ''' <param name="Answer"></param>
    ''' <param name="Correct"></param>
    ''' <param name="Diagnostic"></param>
    ''' <param name="Incomplete"></param>
    ''' <param name="ItemType"></param>
    ''' <param name="Key"></param>
    ''' <param name="Mark"></param>
    ''' <param name="MaxScore"></param>
    ''' <param name="MinScore"></param>
    ''' <param name="Name"></param>
    ''' <param name="NumExits"></param>
    ''' <param name="NumRestarts"></param>
    ''' <param name="NumVisits"></param>
    ''' <param name="Pretest"></param>
    ''' <param name="ReportingGroups"></param>
    ''' <param name="Required"></param>
    ''' <param name="Scenario"></param>
    ''' <param name="ScenarioID"></param>
    ''' <param name="ScenarioSeq"></param>
    ''' <param name="ScenarioSeqDelivered"></param>
    ''' <param name="Score"></param>
    ''' <param name="Seconds"></param>
    ''' <param name="Section"></param>
    ''' <param name="SectionID"></param>
    ''' <param name="SectionSeq"></param>
    ''' <param name="SectionSeqDelivered"></param>
    ''' <param name="Seq"></param>
    ''' <param name="SeqDelivered"></param>
    ''' <param name="Unscored"></param>
    ''' <param name="UsedOn"></param>
    ''' <param name="NotReached"></param>
    ''' <param name="Coordinates"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SaveItemResultAnswer(ByVal ResultID As Long, ByVal Answer As String, ByVal Correct As Boolean, ByVal Diagnostic As Short, ByVal Incomplete As Boolean, ByVal ItemType As String, ByVal Key As String, ByVal Mark As Boolean, ByVal MaxScore As Decimal, ByVal MinScore As Decimal, ByVal Name As String, ByVal NumExits As Short, ByVal NumRestarts As Short, ByVal NumVisits As Short, ByVal Pretest As Boolean, ByVal ReportingGroups As String, ByVal Required As Boolean, ByVal Scenario As String, ByVal ScenarioID As Long, ByVal ScenarioSeq As Short, ByVal ScenarioSeqDelivered As Short, ByVal Score As Decimal, ByVal Seconds As Long, ByVal Section As String, ByVal SectionID As Long, ByVal SectionSeq As Short, ByVal SectionSeqDelivered As Short, ByVal Seq As Short, ByVal SeqDelivered As Short, ByVal Unscored As Boolean, ByVal UsedOn As Short, ByVal NotReached As Integer, ByVal Coordinates As String, ByVal IWBankID As Long, ByVal IWItemID As Long, ByVal IWItemTypeCode As String, ByVal qSurveyAnswerXml As XmlDocument, ByVal NumRetries As Short, ByVal Timeout As Boolean, ByVal ReviewSeconds As Long, ByVal AnswerDateUTC As Date, ByVal Clone As Boolean, ByVal CloneFamily As String, ByVal FormQuestionID As Long, ByVal TestBlockID As Long, ByVal Retry As Boolean, ByVal IsPrimary As Boolean, ByVal IsRollover As Boolean, ByVal Version As String)
        'Store answer and correct status in result.

        'Create the parameters
        Dim objParams(48) As SqlParameter
        ' tparam is overwritten with the numeric item type below before it is used.
        Dim tparam As Short = 1

        'Make room for the rescore result ID
        If Me.RescoreResultID > 0 Then
            ' ReDim without Preserve is harmless here because no slot has been filled yet. VB
            ' arrays are declared by upper bound, so 48 gives 49 slots (0 to 48) for the answer
            ' fields, and 49 adds slot 49 for @RescoreResultID.
            ReDim objParams(49)
        End If

        'Set parameters
        With Me

            ' Only the database location stores anything. A files location goes to the empty
            ' slFiles case, and the method returns without saving.
            Select Case .ResultsType
                Case EnumStorageLocation.slFiles
                    'NOT IMPLEMENTED

                Case EnumStorageLocation.slDatabase

                    ' Each parameter gets a name, SQL type, size and value at a fixed slot; the
                    ' procedures receive the whole array, with slot 49 reserved for the rescore
                    ' ID.
                    objParams(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, ResultID)
                    ' Answer, Key and Name are sized by their Length, so each must be a
                    ' non-Nothing string. The optional text fields further down are tested with
                    ' IsNullOrEmpty instead.
                    objParams(1) = SqlHelper.MakeParam("@Answer", SqlDbType.NVarChar, Answer.Length, Answer)
                    objParams(2) = SqlHelper.MakeParam("@Correct", SqlDbType.Bit, 1, Correct)
                    objParams(3) = SqlHelper.MakeParam("@Diagnostic", SqlDbType.SmallInt, 2, Diagnostic)
                    objParams(4) = SqlHelper.MakeParam("@Incomplete", SqlDbType.Bit, 1, Incomplete)
                    ' The item type string is converted to a small integer by
                    ' VELTADORUtility.GetItemTypeValue and sent as SmallInt rather than as text.
                    tparam = VELTADORUtility.GetItemTypeValue(ItemType)
                    objParams(5) = SqlHelper.MakeParam("@ItemType", SqlDbType.SmallInt, 2, tparam)
                    ' Slots 6 and 7 are filled in the order Key then Mark; each slot is still
                    ' assigned exactly once.
                    objParams(7) = SqlHelper.MakeParam("@Key", SqlDbType.VarChar, Key.Length, Key)
                    objParams(6) = SqlHelper.MakeParam("@Mark", SqlDbType.Bit, 1, Mark)
                    ' The score fields are built by hand instead of with MakeParam so that
                    ' Precision 18 and Scale 4 can be set, which sends them as decimal(18,4).
                    objParams(8) = New SqlParameter
                    With objParams(8)
                        .ParameterName = "@MaxScore"
                        .SqlDbType = SqlDbType.Decimal
                        .Precision = 18
                        .Scale = 4
                        .Direction = ParameterDirection.Input
                        .Value = MaxScore
                    End With
                    objParams(9) = New SqlParameter
                    With objParams(9)
                        .ParameterName = "@MinScore"
                        .SqlDbType = SqlDbType.Decimal
                        .Precision = 18
                        .Scale = 4
                        .Direction = ParameterDirection.Input
                        .Value = MinScore
                    End With
                    objParams(10) = SqlHelper.MakeParam("@Name", SqlDbType.VarChar, Name.Length, Name)
                    objParams(11) = SqlHelper.MakeParam("@NumExits", SqlDbType.SmallInt, 2, NumExits)
                    objParams(12) = SqlHelper.MakeParam("@NumRestarts", SqlDbType.SmallInt, 2, NumRestarts)
                    objParams(13) = SqlHelper.MakeParam("@NumVisits", SqlDbType.SmallInt, 2, NumVisits)
                    objParams(14) = SqlHelper.MakeParam("@Pretest", SqlDbType.Bit, 1, Pretest)
                    ' Optional text fields follow one convention: a Nothing or empty string is
                    ' sent as a zero-length VarChar carrying DBNull, and otherwise the text is
                    ' sent with its own length. So both '' and Nothing become NULL.
                    If Not String.IsNullOrEmpty(ReportingGroups) Then objParams(15) = SqlHelper.MakeParam("@ReportingGroups", SqlDbType.VarChar, ReportingGroups.Length, ReportingGroups)
                    If String.IsNullOrEmpty(ReportingGroups) Then objParams(15) = SqlHelper.MakeParam("@ReportingGroups", SqlDbType.VarChar, 0, DBNull.Value)
                    objParams(16) = SqlHelper.MakeParam("@Required", SqlDbType.Bit, 1, Required)
                    If Not String.IsNullOrEmpty(Scenario) Then objParams(17) = SqlHelper.MakeParam("@Scenario", SqlDbType.VarChar, Scenario.Length, Scenario)
                    If String.IsNullOrEmpty(Scenario) Then objParams(17) = SqlHelper.MakeParam("@Scenario", SqlDbType.VarChar, 0, DBNull.Value)
                    ' Scenario and section IDs and sequence numbers treat zero and negative values
                    ' alike as absent. ScenarioID = 0 or -1 both send NULL, while 7 sends 7.
                    If ScenarioID > 0 Then objParams(18) = SqlHelper.MakeParam("@ScenarioID", SqlDbType.BigInt, 8, ScenarioID)
                    If ScenarioID <= 0 Then objParams(18) = SqlHelper.MakeParam("@ScenarioID", SqlDbType.BigInt, 0, DBNull.Value)
                    If ScenarioSeq > 0 Then objParams(19) = SqlHelper.MakeParam("@ScenarioSeq", SqlDbType.SmallInt, 2, ScenarioSeq)
                    If ScenarioSeq <= 0 Then objParams(19) = SqlHelper.MakeParam("@ScenarioSeq", SqlDbType.SmallInt, 0, DBNull.Value)
                    If ScenarioSeqDelivered > 0 Then objParams(20) = SqlHelper.MakeParam("@ScenarioSeqDelivered", SqlDbType.SmallInt, 2, ScenarioSeqDelivered)
                    If ScenarioSeqDelivered <= 0 Then objParams(20) = SqlHelper.MakeParam("@ScenarioSeqDelivered", SqlDbType.SmallInt, 0, DBNull.Value)
                    objParams(21) = New SqlParameter
                    With objParams(21)
                        .ParameterName = "@Score"
                        .SqlDbType = SqlDbType.Decimal
                        .Precision = 18
                        .Scale = 4
                        .Direction = ParameterDirection.Input
                        .Value = Score
                    End With
                    objParams(22) = SqlHelper.MakeParam("@Seconds", SqlDbType.BigInt, 8, Seconds)
                    If Not String.IsNullOrEmpty(Section) Then objParams(23) = SqlHelper.MakeParam("@Section", SqlDbType.VarChar, Section.Length, Section)
                    If String.IsNullOrEmpty(Section) Then objParams(23) = SqlHelper.MakeParam("@Section", SqlDbType.VarChar, 0, DBNull.Value)
                    If SectionID > 0 Then objParams(24) = SqlHelper.MakeParam("@SectionID", SqlDbType.BigInt, 8, SectionID)
                    If SectionID <= 0 Then objParams(24) = SqlHelper.MakeParam("@SectionID", SqlDbType.BigInt, 0, DBNull.Value)
                    If SectionSeq > 0 Then objParams(25) = SqlHelper.MakeParam("@SectionSeq", SqlDbType.SmallInt, 2, SectionSeq)
                    If SectionSeq <= 0 Then objParams(25) = SqlHelper.MakeParam("@SectionSeq", SqlDbType.SmallInt, 0, DBNull.Value)
                    If SectionSeqDelivered > 0 Then objParams(26) = SqlHelper.MakeParam("@SectionSeqDelivered", SqlDbType.SmallInt, 2, SectionSeqDelivered)
                    If SectionSeqDelivered <= 0 Then objParams(26) = SqlHelper.MakeParam("@SectionSeqDelivered", SqlDbType.SmallInt, 0, DBNull.Value)
                    objParams(27) = SqlHelper.MakeParam("@Seq", SqlDbType.SmallInt, 2, Seq)
                    objParams(28) = SqlHelper.MakeParam("@SeqDelivered", SqlDbType.SmallInt, 2, SeqDelivered)
                    objParams(29) = SqlHelper.MakeParam("@Unscored", SqlDbType.Bit, 1, Unscored)
                    objParams(30) = SqlHelper.MakeParam("@UsedOn", SqlDbType.SmallInt, 2, UsedOn)
                    ' NotReached differs: 0 is a real value and is sent, and only a negative
                    ' number such as -1 becomes NULL.
                    If NotReached >= 0 Then objParams(31) = SqlHelper.MakeParam("@NotReached", SqlDbType.Int, 4, NotReached)
                    If NotReached < 0 Then objParams(31) = SqlHelper.MakeParam("@NotReached", SqlDbType.Int, 0, DBNull.Value)
                    If Not String.IsNullOrEmpty(Coordinates) Then objParams(32) = SqlHelper.MakeParam("@Coordinates", SqlDbType.VarChar, Coordinates.Length, Coordinates)
                    If String.IsNullOrEmpty(Coordinates) Then objParams(32) = SqlHelper.MakeParam("@Coordinates", SqlDbType.VarChar, 0, DBNull.Value)

                    ' The IW IDs, FormQuestionID and TestBlockID test only for zero. A negative ID
                    ' such as -5 is passed through unchanged, while 0 becomes NULL.
                    If IWBankID <> 0 Then objParams(33) = SqlHelper.MakeParam("@IWBankID", SqlDbType.BigInt, 8, IWBankID)
                    If IWBankID = 0 Then objParams(33) = SqlHelper.MakeParam("@IWBankID", SqlDbType.BigInt, 0, DBNull.Value)

                    If IWItemID <> 0 Then objParams(34) = SqlHelper.MakeParam("@IWItemID", SqlDbType.BigInt, 8, IWItemID)
                    If IWItemID = 0 Then objParams(34) = SqlHelper.MakeParam("@IWItemID", SqlDbType.BigInt, 0, DBNull.Value)

                    If Not String.IsNullOrEmpty(IWItemTypeCode) Then objParams(35) = SqlHelper.MakeParam("@IWItemTypeCode", SqlDbType.VarChar, IWItemTypeCode.Length, IWItemTypeCode)
                    If String.IsNullOrEmpty(IWItemTypeCode) Then objParams(35) = SqlHelper.MakeParam("@IWItemTypeCode", SqlDbType.VarChar, 0, DBNull.Value)

                    ' When a survey answer document is given, only its root element's OuterXml is
                    ' sent, so the document must have a root element. With no document, an empty
                    ' '<answers />' element is sent, so @QSurveyXml is never NULL.
                    If Not qSurveyAnswerXml Is Nothing Then
                        Dim tSurveyXml As String = qSurveyAnswerXml.DocumentElement.OuterXml
                        objParams(36) = SqlHelper.MakeParam("@QSurveyXml", SqlDbType.Xml, tSurveyXml.Length, tSurveyXml)
                    Else
                        Dim tSurveyXml As String = "<answers />"
                        objParams(36) = SqlHelper.MakeParam("@QSurveyXml", SqlDbType.Xml, tSurveyXml.Length, tSurveyXml)
                    End If

                    objParams(37) = SqlHelper.MakeParam("@NumRetries", SqlDbType.TinyInt, 2, NumRetries)
                    objParams(38) = SqlHelper.MakeParam("@Timeout", SqlDbType.Bit, 1, Timeout)
                    objParams(39) = SqlHelper.MakeParam("@ReviewSeconds", SqlDbType.BigInt, 8, ReviewSeconds)
                    ' AnswerDateUTC is passed as given; no conversion to UTC happens here.
                    objParams(40) = SqlHelper.MakeParam("@AnswerDateUTC", SqlDbType.DateTime, 8, AnswerDateUTC)
                    objParams(41) = SqlHelper.MakeParam("@Clone", SqlDbType.Bit, 1, Clone)
                    If Not String.IsNullOrEmpty(CloneFamily) Then objParams(42) = SqlHelper.MakeParam("@CloneFamily", SqlDbType.VarChar, CloneFamily.Length, CloneFamily)
                    If String.IsNullOrEmpty(CloneFamily) Then objParams(42) = SqlHelper.MakeParam("@CloneFamily", SqlDbType.VarChar, 0, DBNull.Value)
                    If FormQuestionID <> 0 Then objParams(43) = SqlHelper.MakeParam("@FormQuestionID", SqlDbType.BigInt, 8, FormQuestionID)
                    If FormQuestionID = 0 Then objParams(43) = SqlHelper.MakeParam("@FormQuestionID", SqlDbType.BigInt, 0, DBNull.Value)
                    If TestBlockID <> 0 Then objParams(44) = SqlHelper.MakeParam("@TestBlockID", SqlDbType.BigInt, 8, TestBlockID)
                    If TestBlockID = 0 Then objParams(44) = SqlHelper.MakeParam("@TestBlockID", SqlDbType.BigInt, 0, DBNull.Value)
                    objParams(45) = SqlHelper.MakeParam("@Retry", SqlDbType.Bit, 1, Retry)
                    objParams(46) = SqlHelper.MakeParam("@Primary", SqlDbType.Bit, 1, IsPrimary)
                    objParams(47) = SqlHelper.MakeParam("@Rollover", SqlDbType.Bit, 1, IsRollover)
                    If Not String.IsNullOrEmpty(Version) Then objParams(48) = SqlHelper.MakeParam("@Version", SqlDbType.VarChar, Version.Length, Version)
                    If String.IsNullOrEmpty(Version) Then objParams(48) = SqlHelper.MakeParam("@Version", SqlDbType.VarChar, 0, DBNull.Value)


                    ' The rescore ID picks both the procedure and the parameter count. A
                    ' RescoreResultID of 0 or less sends the 49 answer parameters to the result
                    ' procedure. A positive ID fills slot 49 and calls the rescore procedure
                    ' instead.
                    If Me.RescoreResultID <= 0 Then
                        SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveResultAnswers_11", objParams)
                    Else
                        objParams(49) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, Me.RescoreResultID)
                        SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_SaveResultAnswers_01", objParams)
                    End If
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Save result reporting groups to backend storage.
    ''' </summary>
    ''' <param name="resultId">Result Id whose reporting groups needs to be saved.</param>
    ''' <param name="useScoringStoredProcedure">Whether the scoring stored procedure is used.</param>
    ''' <param name="reportingGroupXml">XML containing reporting groups.</param>
    ''' <returns></returns>
    ''' <remarks>Returns true.</remarks>
    Public Overrides Function SaveResultGroups(ByVal resultId As Long,
                                               ByVal useScoringStoredProcedure As Boolean,
                                               ByVal reportingGroupXml As String) _
        As Boolean

        ' Copies this instance's resource and result settings, the rescore and program IDs, and
        ' the caller's flag and XML into a new ThreadedStorage object. That object is handed to
        ' the shared ThreadedStorage.SaveResultGroups; nothing is written here directly.
        ThreadedStorage.SaveResultGroups(New ThreadedStorage With
                          {
                              .ResourceLocation = ResourcesLocation,
                              .ResourcePrefix = ResourcesPrefix,
                              .ResourceType = ResourcesType,
                              .ResultLocation = ResultsLocation,
                              .ResultPrefix = ResultsPrefix,
                              .ResultType = ResultsType,
                              .ResultID = resultId,
                              .RescoreResultID = RescoreResultID,
                              .ProgramID = ProgramID,
                              .UseScoringStoredProcedure = useScoringStoredProcedure,
                              .XML = reportingGroupXml
                          })
        ' True is returned whenever that call returns without throwing. Exceptions are not caught
        ' here, unlike in SaveResultActions.
        Return True
    End Function

    ''' <summary>
    ''' Save result actions to backend storage.(For both files and DB.)
    ''' </summary>
    ''' <param name="resultId">Result Id whose actions needs to be saved.</param>
    ''' <param name="actionXml">XML containing actions.</param>
    ''' <returns></returns>
    ''' <remarks>Returns true if successfully saved otherwise false.</remarks>
    Public Overrides Function SaveResultActions(ByVal resultId As Long, ByVal actionXml As String) As Boolean

        'Spawn a thread to save actions
        'We are doing this because all action deeds are done here. Ex: Updating Average Reaction Time in results. 
        'This section of code needs to run asynchronously that why new thread is spawn to deal with all this logic 
        'asynchronously.
        Dim tThread As New ThreadedStorage
        ' Only the storage settings, result ID and XML are set. RescoreResultID and ProgramID,
        ' which SaveResultGroups passes, are not set on this object.
        With tThread
            .ResourceLocation = ResourcesLocation
            .ResourcePrefix = ResourcesPrefix
            .ResourceType = ResourcesType
            .ResultLocation = ResultsLocation
            .ResultPrefix = ResultsPrefix
            .ResultType = ResultsType
            .ResultID = resultId
            .XML = actionXml
        End With

        Try
            'Save Result Actions in a thread, so that it can be run in background and save some time.
            ThreadedStorage.SaveResultActions(tThread)
        Catch ex As Exception
            ' Any exception from handing the work to ThreadedStorage becomes a False return
            ' instead of being propagated.
            Return False
        End Try

        ' True means only that the handoff did not throw.
        Return True
    End Function

    ''' <summary>
    ''' Merges annotations into a per-result secure file, or passes the XML to a stored procedure.
    ''' It then returns whatever the base class's SaveResultAnnotations returns for the same
    ''' arguments.
    ''' </summary>
    Public Overrides Function SaveResultAnnotations(ByVal resultId As Long, ByVal annotationsXml As String) As Boolean
        ' These two parameters are used only on the database path: the result ID and the
        ' annotations XML.
        Dim params(1) As SqlParameter
        Dim XFileName As String
        Dim oDoc As XmlDocument
        Dim lstAnnot As XmlNodeList
        Dim nc As XmlElement
        Dim oc As XmlElement
        Dim oa As XmlElement
        Dim tDoc As XmlDocument
        Dim att As String
        'Store results in a database file.
        With Me
            Select Case .ResultsType
                Case EnumStorageLocation.slFiles
                    'Ex: DEMO_12345602.annotations
                    XFileName = ResultsLocation & ResultsPrefix & resultId.ToString & ".annotations"

                    'Read Existing data
                    oDoc = VELTADORUtility.GetSecureResultXmlFile(XFileName)

                    'Create in memory annotations XML document.
                    tDoc = New XmlDocument
                    ' The incoming XML is parsed before anything is written, so malformed
                    ' annotationsXml throws an XmlException and leaves the stored file untouched.
                    tDoc.LoadXml(annotationsXml)

                    'Load it as empty document if nothing is there.
                    If oDoc Is Nothing Then
                        oDoc = New XmlDocument
                        ' When GetSecureResultXmlFile returns Nothing, the merge starts from an
                        ' empty <ANS /> root. The saved file then holds only the incoming
                        ' annotations.
                        oDoc.LoadXml("<ANS />")
                    End If

                    'Update annotations
                    lstAnnot = tDoc.DocumentElement.SelectNodes("*")

                    ' Each child element of the incoming root is matched against existing AN
                    ' elements by its urid attribute. An incoming element with urid 'A1' replaces
                    ' the stored AN whose urid is 'A1', and one whose urid matches no stored AN is
                    ' appended.
                    For Each oc In lstAnnot
                        att = VELTADORUtility.GetAttributeValue(oc, "urid", "")
                        oa = CType(oDoc.DocumentElement.SelectSingleNode("AN[@urid='" & att & "']"), XmlElement)

                        ' The node belongs to tDoc, so it must be imported into oDoc before it can
                        ' be appended or passed to ReplaceChild. The deep import brings its
                        ' children along.
                        nc = CType(oDoc.ImportNode(oc, True), XmlElement)

                        ' Each merged element is stamped with the current UTC time, serialized by
                        ' XmlConvert in UTC mode.
                        VELTADORUtility.SetAttributeValue(nc, "modified", XmlConvert.ToString(Date.UtcNow, XmlDateTimeSerializationMode.Utc))

                        If oa Is Nothing Then
                            'Append to root element
                            oDoc.DocumentElement.AppendChild(nc)
                        Else
                            'Replace with current node.
                            oDoc.DocumentElement.ReplaceChild(nc, oa)
                        End If

                    Next

                    'Save as secured file.
                    VELTADORUtility.SaveSecureResultXmlFile(oDoc, XFileName)

                ' The database path sends the XML unchanged; the urid merge and the modified stamp
                ' apply only to the file path.
                Case EnumStorageLocation.slDatabase
                    params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                    params(1) = SqlHelper.MakeParam("@AnnotationsXml", SqlDbType.Xml, annotationsXml.Length, annotationsXml)
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveAnnotations_01", params)

            End Select
        End With

        Return MyBase.SaveResultAnnotations(resultId, annotationsXml)
    End Function

    ''' <summary>
    ''' Merges notes into a per-result secure file keyed by item name and result ID, or passes the
    ''' XML to a stored procedure.
    ''' </summary>
    Public Overrides Function SaveResultNotes(ByVal resultId As Long, ByVal notesXml As String) As Boolean
        Dim params(1) As SqlParameter
        Dim XFileName As String
        Dim oDoc As XmlDocument = Nothing
        Dim lstNotes As XmlNodeList
        Dim nc As XmlElement, fn As XmlElement, noteDoc As XmlDocument

        With Me
            'Save as secure XML file.
            Select Case .ResultsType
                Case EnumStorageLocation.slFiles
                    'Ex: DEMO_12345602.notes
                    XFileName = ResultsLocation & ResultsPrefix & resultId.ToString & ".notes"

                    Dim tXmlNode As XmlNode

                    'Read Existing data
                    oDoc = Nothing


                    'Create in memory notes XML document.
                    noteDoc = New XmlDocument
                    ' Parsing the incoming notes first means malformed notesXml throws before the
                    ' stored file is read or written.
                    noteDoc.LoadXml(notesXml)

                    ' File.Exists decides between reading the stored secure file and starting from
                    ' an empty <Notes /> root.
                    If File.Exists(XFileName) Then
                        oDoc = VELTADORUtility.GetSecureResultXmlFile(XFileName)
                    Else
                        'Load it as empty document if nothing is there.
                        oDoc = New XmlDocument
                        oDoc.LoadXml("<Notes />")
                    End If

                    'Update notes
                    lstNotes = noteDoc.DocumentElement.SelectNodes("Note")

                    ' Notes are keyed by ItemName and ResultID together. The XPath compares
                    ' ItemName as a quoted string and ResultID as a number, and an incoming note
                    ' without ResultID is looked up as ResultID = 0.
                    For Each nc In lstNotes
                        fn = CType(oDoc.DocumentElement.SelectSingleNode(String.Format("Note[@ItemName=""{0}"" and @ResultID = {1}]", VELTADORUtility.GetAttributeValue(nc, "ItemName", ""), VELTADORUtility.GetAttributeValue(nc, "ResultID", "0"))), XmlElement)

                        ' A new key is appended as a deep copy of the incoming note.
                        If fn Is Nothing Then
                            tXmlNode = oDoc.ImportNode(nc, True)
                            oDoc.DocumentElement.AppendChild(tXmlNode)
                        Else
                            ' For an existing key only Status, Note and DateTimeUTC are copied
                            ' over, with defaults '0', '' and '' when the incoming note lacks
                            ' them. Other attributes and child nodes of the stored note are kept.
                            VELTADORUtility.SetAttributeValue(fn, "Status", VELTADORUtility.GetAttributeValue(nc, "Status", "0"))
                            VELTADORUtility.SetAttributeValue(fn, "Note", VELTADORUtility.GetAttributeValue(nc, "Note", ""))
                            VELTADORUtility.SetAttributeValue(fn, "DateTimeUTC", VELTADORUtility.GetAttributeValue(nc, "DateTimeUTC", ""))
                        End If

                    Next

                    ' The whole merged document is rewritten to the same file.
                    VELTADORUtility.SaveSecureResultXmlFile(oDoc, XFileName)

                ' The database path sends the raw XML with the result ID; the merge above is not
                ' applied.
                Case EnumStorageLocation.slDatabase
                    params(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                    params(1) = SqlHelper.MakeParam("@NotesXml", SqlDbType.Xml, notesXml.Length, notesXml)
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_SaveNotes_02", params)
            End Select
        End With

        ' True is returned on both paths and when ResultsType matches neither case; failures
        ' surface only as exceptions.
        Return True
    End Function

    ''' <summary>
    ''' Writes the survey XML as a secure text file named from the results prefix, the result ID and
    ''' '.survey', or sends it to a stored procedure.
    ''' </summary>
    Public Overrides Function SaveSurvey(ByVal resultId As Long, ByVal surveyXml As String) As Boolean
        Dim params(1) As SqlParameter
        With Me
            Select Case .ResultsType
                Case EnumStorageLocation.slFiles
                    'Store results in a secure file.
                    VELTADORUtility.SaveSecureTextFile(surveyXml, ResultsLocation & ResultsPrefix & resultId.ToString & ".survey")

                Case EnumStorageLocation.slDatabase
                    ' NText is sized one past the string length. On this path resultId is not
                    ' passed, so the procedure gets only the XML and @errCode.
                    params(0) = SqlHelper.MakeParam("@SurveyXML", SqlDbType.NText, surveyXml.Length + 1, surveyXml)
                    ' @errCode is created without a value, and this method never reads it back.
                    params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_SaveSurvey", params)

            End Select
        End With

        Return True
    End Function

    ''' <summary>
    ''' Same shape as SaveSurvey, but it writes a '.surveysummary' file or calls the survey summary
    ''' procedure.
    ''' </summary>
    Public Overrides Function SaveSurveySummary(ByVal resultId As Long, ByVal surveyXml As String) As Boolean
        Dim params(1) As SqlParameter
        With Me
            Select Case .ResultsType
                Case EnumStorageLocation.slFiles
                    'Store results in a secure file.
                    VELTADORUtility.SaveSecureTextFile(surveyXml, ResultsLocation & ResultsPrefix & resultId.ToString & ".surveysummary")

                Case EnumStorageLocation.slDatabase
                    ' Unlike SaveSurvey, this sends the XML as VarChar rather than NText, still
                    ' sized at length plus one.
                    params(0) = SqlHelper.MakeParam("@SurveyXML", SqlDbType.VarChar, surveyXml.Length + 1, surveyXml)
                    params(1) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
                    SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_SaveSurveySummary", params)

            End Select
        End With

        Return True
    End Function

#End Region

#Region "Open resource definition"

    ''' <summary>
    ''' Finds the index entry for the URID's file name in a resource container and records where its
    ''' data lies. An exact language match is preferred, then a 'UNI' entry, then an 'ENU' entry.
    ''' </summary>
    Public Overrides Sub OpenResource(ByVal urid As String, ByVal languageCode As String)
        Dim blnFound As Boolean
        Dim blnSimilar As Boolean
        Dim blnTarget As Boolean

        Dim bytBuf As Byte()
        Dim bytTarget As Byte()
        Dim bytLanguage As Byte()

        Dim mbufFileText As ManagedBuffer = New ManagedBuffer

        Dim intResourceType As Int16
        Dim intEntryType As Int16
        Dim intMaxLen As Integer
        Dim intMaxTargetChars As Integer
        Dim intHdrSize As Integer
        Dim intSimOffset As Integer
        Dim intSimLength As Integer
        Dim tResType As EnumResourceTypes
        Dim intTarOffset As Integer
        Dim intTarLength As Integer
        Dim tResU As EnumResourceTypes
        Dim intPos As Integer
        Dim intOffset As Integer
        Dim intMaxInt As Integer
        Dim intEntryOffset As Integer

        Dim strSearch As String
        Dim strFileName As String = Nothing
        Dim strPrefix As String = Nothing
        Dim strLocalFile As String = Nothing
        Dim strLanguage As String = Nothing

        Dim tHdr As TypeBRIDATORStandardHeader
        Dim tEntry As TypeResourceEntry
        Dim tRes As TypeResourceHeader

        ' Tells the FileNotFoundException handler whether the exception came from the index
        ' search, which is rethrown as is, or from another step.
        Dim blnResourceNotFound As Boolean = False

        'Use the windows-1252 character set for name comparisons.
        Dim objWesternEncoding As Encoding = Encoding.GetEncoding(1252)

        Try
            ' SplitURID fills the prefix, the resource type and the file name by reference; the
            ' prefix selects the container file through GetResourceLocation.
            VELTADORUtility.SplitURID(urid, strPrefix, intResourceType, strFileName, "")
            ' Language codes are normalized to three characters. Empty becomes 'ENU', and a
            ' shorter code is padded on the left, so 'EN' becomes ' EN'. A longer code is kept,
            ' and only its first three bytes are compared later.
            If String.IsNullOrEmpty(languageCode) Then
                languageCode = "ENU"
            ElseIf languageCode.Length < 3 Then
                languageCode = languageCode.PadLeft(3, " "c).Substring(0, 3)
            End If
            strLocalFile = GetResourceLocation(strPrefix)


            'Open the local file for READ access
            Try
                ' Open errors are swallowed so that the check below can report the URID and path
                ' in its own message.
                mobjFile = File.Open(strLocalFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Catch ex As Exception
            End Try

            If mobjFile Is Nothing Then Throw New Exception("Failure when attempting to open the resource container. URID: " & urid & ", Filename: " & strLocalFile)


            'Read in the file information
            ReDim bytBuf(tHdr.ByteLength + tRes.ByteLength - 1)
            ' Both header structures sit back to back at the start of the file, so one read of
            ' their combined ByteLength fetches them. A read returning 0 bytes stops with an
            ' exception.
            If mobjFile.Read(bytBuf, 0, tHdr.ByteLength + tRes.ByteLength) = 0 Then Throw New Exception("Failure when attempting to read resource information. URID: " & urid)

            ' The bytes are wrapped in a ManagedBuffer, and the Get_ calls below read the standard
            ' header first and then the resource header, in file order.
            mbufFileText = OpenBuffer(bytBuf)
            bytBuf = Nothing


            'Get the structures
            tHdr = Get_ITStandardHeader(mbufFileText)
            tRes = Get_TypeResourceHeader(mbufFileText)

            CloseBuffer(mbufFileText)

            ' The signature must identify a 'RES' container before the header is decrypted. Its
            ' language, compression and encryption settings and the admin and external-key flags
            ' are then read into fields.
            If Not ValidBRIDATORHeader(tHdr, "RES") Then
                Throw New Exception("Invalid test resource file signature.")
            Else
                EncryptionHelper.DecryptITSHeader(tHdr)
                Call GetHeaderInformation(tHdr, strLanguage, mstrCompressionMethod, mstrEncryptionMethod, mstrEncryptionKey, RequiresAdminPassword, RequiresExternalKey)
            End If

            ' The version is packed as major times 100 plus minor, so major 3 and minor 12 give
            ' 312.
            mintVersion = (tHdr.MajorVer * 100S) + tHdr.MinorVer

            Version = tRes.Version

            ' Stored entry offsets are counted from the end of the standard header, so its size is
            ' kept to turn them into file positions.
            intHdrSize = tHdr.ByteLength


            'Load the index into memory
            If tRes.NumberIndexEntries > 0 Then
                ' The whole index is read in one block of NumberIndexEntries entries. With no
                ' entries, bytBuf stays Nothing and the search loop does not run because intMaxLen
                ' is -1.
                ReDim bytBuf(tEntry.ByteLength * tRes.NumberIndexEntries - 1)
                If mobjFile.Read(bytBuf, 0, tEntry.ByteLength * tRes.NumberIndexEntries) = 0 Then Throw New Exception("Failure when attempting to read resource entries.")
            End If


            ' Names are compared on at most 64 characters, the width of the name field in each
            ' entry.
            intMaxTargetChars = strFileName.Length
            If intMaxTargetChars > 64 Then intMaxTargetChars = 64
            ' intMaxLen is the last byte index of the index block.
            intMaxLen = (tEntry.ByteLength * tRes.NumberIndexEntries) - 1


            'Search for the resource
            strSearch = strFileName.ToUpperInvariant
            ' Upper-casing both the name and the language and encoding them in code page 1252
            ' gives one byte per character. That lines byte i of bytTarget up with byte i of an
            ' entry's name field.
            bytTarget = objWesternEncoding.GetBytes(strSearch)


            strSearch = languageCode.ToUpperInvariant
            bytLanguage = objWesternEncoding.GetBytes(strSearch)


            intPos = 0
            intMaxInt = 0
            ' Each index entry is 141 bytes. It holds a 64-byte name field at 0, a 3-byte language
            ' code at 128, an Int16 type at 131, an Int32 offset at 133 and an Int32 length at
            ' 137. The loop walks entry by entry from intPos 0.
            Do While intPos < intMaxLen

                intOffset = intPos
                intMaxInt = 0

                'Compare the next section
                Do While intMaxInt < intMaxTargetChars
                    ' Each stored name byte passes through GetLanguageByte before it is compared
                    ' with the upper-cased target. The first mismatch leaves intMaxInt below
                    ' intMaxTargetChars, and the entry is skipped.
                    If GetLanguageByte(bytBuf(intOffset)) <> bytTarget(intMaxInt) Then
                        'Not found
                        Exit Do
                    Else
                        intOffset += 1
                    End If
                    intMaxInt += 1
                Loop

                'Search for blanks
                If intMaxInt = intMaxTargetChars Then
                    ' After a full match, the rest of the 64-byte field must be blank. A 0 byte
                    ' ends the scan as a match, a space is skipped, and any other byte means the
                    ' stored name is longer. For target 'ITEM1', a stored 'ITEM10' fails on the
                    ' '1' at position 5, which pushes intMaxInt past intMaxTargetChars.
                    Do While intOffset < intPos + 64
                        If bytBuf(intOffset) = 0 Then
                            Exit Do
                        ElseIf bytBuf(intOffset) <> 32 Then
                            'Found name
                            intMaxInt = intMaxTargetChars + 1
                            Exit Do
                        End If
                        intOffset += 1
                    Loop
                End If


                If intMaxInt = intMaxTargetChars Then
                    'Check the resource type
                    intEntryOffset = intPos + 131
                    ' The type at byte 131 is read first; stepping back 3 bytes reaches the
                    ' language code at 128.
                    intEntryType = BitConverter.ToInt16(bytBuf, intEntryOffset)


                    'Check the language identifier
                    intEntryOffset -= 3
                    ' An entry of type 0 is accepted whatever its language; otherwise all three
                    ' language bytes must equal the requested code. Either kind of match ends the
                    ' search at once.
                    If intEntryType = 0 OrElse _
                        (GetLanguageByte(bytBuf(intEntryOffset)) = bytLanguage(0) AndAlso GetLanguageByte(bytBuf(intEntryOffset + 1)) = bytLanguage(1) AndAlso GetLanguageByte(bytBuf(intEntryOffset + 2)) = bytLanguage(2)) Then

                        'Found the correct resource
                        ResourceType = CType(intEntryType, EnumResourceTypes)
                        ' From byte 128 the offset lies 5 bytes on at 133, and the length 4 bytes
                        ' further at 137. The header size is then added, so a stored offset of
                        ' 1000 with a 256-byte header becomes file position 1256.
                        intEntryOffset += 5
                        mlngOffset = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        intEntryOffset += 4
                        mlngLength = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        blnFound = True
                        mlngOffset += intHdrSize

                        Exit Do
                    ElseIf GetLanguageByte(bytBuf(intEntryOffset)) = 85 AndAlso GetLanguageByte(bytBuf(intEntryOffset + 1)) = 78 AndAlso GetLanguageByte(bytBuf(intEntryOffset + 2)) = 73 Then
                        '"UNI"
                        tResType = CType(intEntryType, EnumResourceTypes)
                        ' A 'UNI' entry is only remembered as the first fallback. A later 'UNI'
                        ' entry for the same name overwrites it, so the last one in the index
                        ' wins.
                        intEntryOffset += 5
                        intSimOffset = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        intEntryOffset += 4
                        intSimLength = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        blnSimilar = True
                        intSimOffset += intHdrSize
                    ElseIf GetLanguageByte(bytBuf(intEntryOffset)) = 69 AndAlso GetLanguageByte(bytBuf(intEntryOffset + 1)) = 78 AndAlso GetLanguageByte(bytBuf(intEntryOffset + 2)) = 85 Then
                        '"ENU"
                        tResU = CType(intEntryType, EnumResourceTypes)
                        ' An 'ENU' entry is remembered as the second fallback, and again the last
                        ' one in the index wins.
                        intEntryOffset += 5
                        intTarOffset = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        intEntryOffset += 4
                        intTarLength = BitConverter.ToInt32(bytBuf, intEntryOffset)
                        blnTarget = True
                        intTarOffset += intHdrSize
                    End If
                End If

                ' Advances to the next entry; the stride must match the 141-byte layout read
                ' above.
                intPos += 141
            Loop
            bytBuf = Nothing

            ' Without an exact match and with mblnForceLanguageOrBlank off, the 'UNI' fallback is
            ' preferred over the 'ENU' one. If neither exists, the resource is reported missing.
            If Not blnFound AndAlso Not mblnForceLanguageOrBlank Then
                If blnSimilar Then
                    ResourceType = tResType
                    mlngOffset = intSimOffset
                    mlngLength = intSimLength
                ElseIf blnTarget Then
                    ResourceType = tResU
                    mlngOffset = intTarOffset
                    mlngLength = intTarLength
                Else
                    mlngOffset = 0
                    mlngLength = 0
                    blnResourceNotFound = True

                    ' Without an HttpContext, a FileNotFoundException carrying the URID is thrown;
                    ' with one, an HttpException with status 404 is thrown.
                    If HttpContext.Current Is Nothing Then
                        Throw New FileNotFoundException("The following resource was not found: " & urid & ".", urid)
                    Else
                        Throw New HttpException(404, "The following resource was not found: " & urid & ".")
                    End If
                End If
            ElseIf Not blnFound AndAlso mblnForceLanguageOrBlank Then
                ' With the force flag set, a missing resource is not an error. Offset and length
                ' become 0, ResourceType is left as it was, and the method returns normally.
                mlngOffset = 0
                mlngLength = 0
                blnResourceNotFound = True
            End If


            ' On success mobjFile stays open for the chosen entry; the Finally block still runs
            ' and only closes the buffer.
            Exit Sub

        Catch objException As FileNotFoundException
            CloseResource()
            ' A FileNotFoundException from the index search is rethrown unchanged. One from any
            ' other step is turned into a 404 HttpException when HttpContext.Current is set.
            If Not blnResourceNotFound AndAlso System.Web.HttpContext.Current IsNot Nothing Then
                Throw New HttpException(404, "A file was not found for the following resource: " & urid & ".")
            Else
                Throw
            End If

        Catch objException As Exception
            ' This also catches the HttpException thrown for a missing resource, so that path
            ' closes the resource too.
            CloseResource()
            Throw

        Finally
            ' The buffer is closed on every exit, whether the method succeeds or throws.
            CloseBuffer(mbufFileText)

        End Try
    End Sub

#End Region

End Class
