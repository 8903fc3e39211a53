Imports System.Data
Imports Xunit

''' <summary>
''' Issue 14: results in database mode (CMD.ResultType slDatabase, a connection string as
''' ResultLocation), on stubs/SqlServer, with the tables the procedures that START and the next
''' page call answer from.
''' </summary>
Public Class DatabaseTests

    Private Shared Function Table(ParamArray columns As Object()) As DataTable
        Dim result As New DataTable()
        For i As Integer = 0 To columns.Length - 1 Step 2
            result.Columns.Add(CStr(columns(i)), CType(columns(i + 1), Type))
        Next
        Return result
    End Function

    <Fact>
    Public Sub DatabaseModeStartsAndMovesToTheNextPage()
        Using database As New SqlServer.StandIn.SqlServer(), d As New Delivery(database:=database.ConnectionString)
            database.AddProcedure("VELTADOR_Result_GetNotes_01", Table("ResultNoteID", GetType(Long), "ResultID", GetType(Long), "ItemName", GetType(String), "Note", GetType(String)))
            Dim created As DataTable = Table("ResultID", GetType(Long))
            created.Rows.Add(d.ResultID)
            database.AddProcedure("VELTADOR_Start_CreateResultAndStart_19", created)

            Assert.Contains("veltador.aspx?cmd=item&data=", d.Start())

            ' The result as START stored it, read back by the next command: the result row, then
            ' its annotations and modifications (none).
            Dim started As IDictionary(Of String, Object) = database.LastCall("VELTADOR_Start_CreateResultAndStart_19")
            Dim result As DataTable = Table("ResultID", GetType(Long), "ResultXML", GetType(Byte()), "Active", GetType(Boolean), "NumStarts", GetType(Short),
                                            "ValidationGuid", GetType(Guid), "StartGuid", GetType(Guid), "TimeFactor", GetType(Decimal))
            For Each name As String In {"NumCBTStarts", "NumPPStarts", "SessionComplete", "ConfigurableTools", "EnabledTools", "SaveCounter", "BackgroundSaveXml",
                                        "TestModify", "LastValidationGuid", "SessionPaused", "NavigateTo", "Answers", "DynamicTestXML", "DynamicReportData", "Expire", "ScoringComplete"}
                result.Columns.Add(name)
            Next
            result.Rows.Add(d.ResultID, started("ResultXML"), True, 1S, New Guid(CStr(started("ValidationGuid"))), New Guid(CStr(started("StartGuid"))), 1D)
            database.AddProcedure("VELTADOR_Result_Get_02", result, Table("Annotation", GetType(String)), Table("ResultModificationID", GetType(Long), "ChangeTime", GetType(Long)))
            database.AddProcedure("VELTADOR_Result_Save_09")

            Assert.Contains("Select the two prime numbers.", d.Send("NEXT", "Q1", Delivery.Answer(1, "2")))
            Assert.Equal(d.ResultID, database.LastCall("VELTADOR_Result_Save_09")("resultId"))
        End Using
    End Sub

End Class
