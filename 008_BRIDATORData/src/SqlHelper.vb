Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Shared helpers for calling SQL Server over System.Data.SqlClient with the
''' connection string the caller gives.
''' </summary>
Public NotInheritable Class SqlHelper

    ''' <summary>
    ''' The private constructor means no instance is ever made; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function MakeParam(ByVal ParamName As String, ByVal DbType As SqlDbType, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As SqlParameter
        Dim param As SqlParameter

        ' A Size of 0 or less leaves the size unset.
        If Size > 0 Then
            param = New SqlParameter(ParamName, DbType, Size)
        Else
            param = New SqlParameter(ParamName, DbType)
        End If

        ' Without a value the parameter is an output one: callers read .Value after the call.
        If Value IsNot Nothing Then
            ' DBNull.Value is not Nothing, so passing it gives an Input parameter that sends SQL
            ' NULL rather than an Output one.
            param.Direction = ParameterDirection.Input
            param.Value = Value
        Else
            ' An output parameter of a variable-length type such as NVarChar needs a Size above 0,
            ' or SqlClient rejects the command when it runs.
            param.Direction = ParameterDirection.Output
        End If

        Return param
    End Function

    ''' <summary>
    ''' Sets up the command and opens the connection if it is closed.
    ''' </summary>
    Public Shared Sub PrepareCommand(ByVal command As SqlCommand, ByVal connection As SqlConnection, ByVal transaction As SqlTransaction,
                                     ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters As SqlParameter())
        ' A connection that is already open is used as it is. Closing it stays with whoever
        ' created it; the Execute methods do this through their Using blocks.
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If

        command.Connection = connection
        command.CommandText = commandText
        command.CommandType = commandType

        ' With a transaction, the connection passed must be the one the transaction was begun on.
        If transaction IsNot Nothing Then
            command.Transaction = transaction
        End If

        If commandParameters IsNot Nothing Then
            For Each p As SqlParameter In commandParameters
                ' Nothing entries in the ParamArray are skipped, so callers can pass Nothing for a
                ' parameter they leave out.
                If p Is Nothing Then Continue For
                ' SqlClient does not send a parameter whose Value is Nothing at all, so Input and
                ' InputOutput parameters get DBNull and reach the server as NULL.
                If (p.Direction = ParameterDirection.InputOutput OrElse p.Direction = ParameterDirection.Input) AndAlso p.Value Is Nothing Then
                    p.Value = DBNull.Value
                End If
                ' A SqlParameter can belong to only one command's collection at a time. The
                ' Execute methods therefore clear the collection after each call so the same
                ' objects can be reused.
                command.Parameters.Add(p)
            Next
        End If
    End Sub

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Integer
        Using cn As New SqlConnection(connectionString)
            Using cmd As New SqlCommand()
                PrepareCommand(cmd, cn, Nothing, commandType, commandText, commandParameters)
                ' Output parameter values are filled in once ExecuteNonQuery returns. Clearing the
                ' collection detaches the parameters but keeps their Value for the caller.
                Dim result As Integer = cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                Return result
            End Using
        End Using
    End Function

    Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As DataSet
        Using cn As New SqlConnection(connectionString)
            Using cmd As New SqlCommand()
                PrepareCommand(cmd, cn, Nothing, commandType, commandText, commandParameters)
                Using da As New SqlDataAdapter(cmd)
                    Dim ds As New DataSet()
                    ' Fill makes one DataTable per result set (Table, Table1 and so on). It leaves
                    ' the connection open because it was open already, and the Using block closes
                    ' it.
                    da.Fill(ds)
                    cmd.Parameters.Clear()
                    Return ds
                End Using
            End Using
        End Using
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Object
        Using cn As New SqlConnection(connectionString)
            Using cmd As New SqlCommand()
                PrepareCommand(cmd, cn, Nothing, commandType, commandText, commandParameters)
                ' The result is the first column of the first row. It is Nothing when there are no
                ' rows and DBNull when that value is NULL.
                Dim result As Object = cmd.ExecuteScalar()
                cmd.Parameters.Clear()
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The reader closes its connection when it is closed.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As SqlDataReader
        ' The connection is not in a Using block because the returned reader owns it through
        ' CloseConnection. The command's parameters stay attached, and output values can be read
        ' only after the reader is closed.
        Dim cn As New SqlConnection(connectionString)
        Try
            Dim cmd As New SqlCommand()
            PrepareCommand(cmd, cn, Nothing, commandType, commandText, commandParameters)
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            ' Closing here covers failures before a reader exists, since then nothing else would
            ' close the connection.
            cn.Close()
            Throw
        End Try
    End Function

End Class
