' Stand-in for the maker's data-access library RALNETEC.DataAccess, which cannot be had here.
' It runs the library's SQL Server statements on the local PostgreSQL database through Npgsql.
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Runs statements on the database named by a data-source name. "DataSource" and "TCDataSource"
''' both use the connection string in CSWORKFLOW_DB. Each name keeps at most one open transaction,
''' and calls made under that name while it is open run in it.
''' </summary>
Public Class clsDataAccessFunctions

    Private Shared ReadOnly mTransactions As New Dictionary(Of String, NpgsqlTransaction)(StringComparer.OrdinalIgnoreCase)

    Friend Shared ReadOnly Property ConnectionString() As String
        Get
            Dim lsConnection As String = Environment.GetEnvironmentVariable("CSWORKFLOW_DB")
            If String.IsNullOrEmpty(lsConnection) Then
                lsConnection = "Host=localhost;Port=5432;Database=csworkflow;Username=postgres;Password=postgres"
            End If
            Return lsConnection
        End Get
    End Property

    ''' <summary>
    ''' The owner prefix of the tables, for three-part names such as csworkflow.dbo.Message.
    ''' </summary>
    Public Shared ReadOnly Property DBUser() As String
        Get
            Return "dbo."
        End Get
    End Property

    ''' <summary>
    ''' The dialect the callers write their SQL in.
    ''' </summary>
    Public Shared Function GetDataSourceType() As String
        Return "SQLSERVER"
    End Function

    Public Shared Function GetData(ByVal psSql As String, Optional ByVal psTable As String = "", Optional ByVal pyParams As Object = Nothing, Optional ByVal psDataSource As String = "DataSource", Optional ByVal pyTrans As Object = Nothing) As DataSet
        Dim lyDataSet As New DataSet
        Run(psSql, psDataSource, Function(pyCommand)
                                      Using lyAdapter As New NpgsqlDataAdapter(pyCommand)
                                          lyAdapter.Fill(lyDataSet, If(String.IsNullOrEmpty(psTable), "Table", psTable))
                                      End Using
                                      Return Nothing
                                  End Function)
        Return lyDataSet
    End Function

    ''' <summary>
    ''' The first column of the first row; Nothing when there is no row.
    ''' </summary>
    Public Shared Function GetValue(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource", Optional ByVal pyTrans As Object = Nothing) As Object
        Return Run(psSql, psDataSource, Function(pyCommand) pyCommand.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Runs an insert and returns the identity of the row it inserted.
    ''' </summary>
    Public Shared Function AddData(ByVal psSql As String, Optional ByVal psTable As String = "", Optional ByVal psDataSource As String = "DataSource", Optional ByVal pyTrans As Object = Nothing) As Integer
        Return CInt(Run(psSql, psDataSource, Function(pyCommand)
                                                  pyCommand.ExecuteNonQuery()
                                                  pyCommand.CommandText = "SELECT lastval()"
                                                  Return pyCommand.ExecuteScalar()
                                              End Function))
    End Function

    ''' <summary>
    ''' Returns the number of rows changed.
    ''' </summary>
    Public Shared Function UpdateData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource", Optional ByVal pyTrans As Object = Nothing) As Integer
        Return CInt(Run(psSql, psDataSource, Function(pyCommand) pyCommand.ExecuteNonQuery()))
    End Function

    Public Shared Function DeleteData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource", Optional ByVal pyTrans As Object = Nothing) As Integer
        Return UpdateData(psSql, psDataSource)
    End Function

    ''' <summary>
    ''' Opens a transaction for the data source. Returns True when this call began it, False when
    ''' one was already open; pass the result to CommitTrans or RollBackTrans.
    ''' </summary>
    Public Shared Function BeginTrans(Optional ByVal psDataSource As String = "DataSource") As Boolean
        If mTransactions.ContainsKey(psDataSource) Then Return False
        Dim lyConnection As New NpgsqlConnection(ConnectionString)
        lyConnection.Open()
        mTransactions(psDataSource) = lyConnection.BeginTransaction()
        Return True
    End Function

    Public Shared Sub CommitTrans(ByVal pbIsBegin As Boolean, Optional ByVal psDataSource As String = "DataSource")
        EndTrans(pbIsBegin, psDataSource, True)
    End Sub

    ''' <summary>
    ''' Does nothing when no transaction is open.
    ''' </summary>
    Public Shared Sub RollBackTrans(ByVal pbIsBegin As Boolean, Optional ByVal psDataSource As String = "DataSource")
        EndTrans(pbIsBegin, psDataSource, False)
    End Sub

    Private Shared Sub EndTrans(ByVal pbIsBegin As Boolean, ByVal psDataSource As String, ByVal pbCommit As Boolean)
        Dim lyTrans As NpgsqlTransaction = Nothing
        If Not pbIsBegin OrElse Not mTransactions.TryGetValue(psDataSource, lyTrans) Then Return
        mTransactions.Remove(psDataSource)
        Dim lyConnection As NpgsqlConnection = lyTrans.Connection
        If pbCommit Then lyTrans.Commit() Else lyTrans.Rollback()
        lyConnection.Dispose()
    End Sub

    Private Shared Function Run(ByVal psSql As String, ByVal psDataSource As String, ByVal pyWork As Func(Of NpgsqlCommand, Object)) As Object
        Dim lyTrans As NpgsqlTransaction = Nothing
        If mTransactions.TryGetValue(psDataSource, lyTrans) Then
            Using lyCommand As New NpgsqlCommand(ToPostgres(psSql), lyTrans.Connection, lyTrans)
                Return pyWork(lyCommand)
            End Using
        End If
        Using lyConnection As New NpgsqlConnection(ConnectionString)
            lyConnection.Open()
            Using lyCommand As New NpgsqlCommand(ToPostgres(psSql), lyConnection)
                Return pyWork(lyCommand)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rewrites only what the schema cannot teach PostgreSQL: SELECT TOP n, EXEC proc args and
    ''' @@IDENTITY with its quoted alias.
    ''' </summary>
    Private Shared Function ToPostgres(ByVal psSql As String) As String
        Const Flags As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim lyMatch As Match = Regex.Match(psSql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", Flags)
        If lyMatch.Success Then psSql = "SELECT " & lyMatch.Groups(2).Value & " LIMIT " & lyMatch.Groups(1).Value
        lyMatch = Regex.Match(psSql, "^\s*EXEC\s+([\w.$]+)\s*(.*?)\s*$", Flags)
        If lyMatch.Success Then psSql = "CALL " & lyMatch.Groups(1).Value & "(" & lyMatch.Groups(2).Value & ")"
        psSql = Regex.Replace(psSql, "@@IDENTITY(\s+AS\s+)'(\w+)'", "lastval()$1""$2""", Flags)
        Return Regex.Replace(psSql, "@@IDENTITY", "lastval()", Flags)
    End Function

End Class
