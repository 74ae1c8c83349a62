' Stand-in for the maker's data-access library RALNETEC.DataAccess: helper functions.
Imports System.Globalization
Imports Npgsql

Public Class clsFunctions

    ''' <summary>
    ''' Quotes a value for SQL: text with its inner quotes doubled, Nothing as '', a date as
    ''' 'yyyy-MM-dd HH:mm:ss', and an unset date as 1900-01-01, the date that marks a step still
    ''' open. Every caller passes False or nothing for the flag, and it changes nothing here.
    ''' </summary>
    Public Shared Function GetQuote(ByVal pyValue As Object, Optional ByVal pbFlag As Boolean = False) As String
        If pyValue Is Nothing Then Return "''"
        If TypeOf pyValue Is Date Then
            Dim ldtValue As Date = CDate(pyValue)
            If ldtValue = Date.MinValue Then ldtValue = New Date(1900, 1, 1)
            Return "'" & ldtValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If
        Return "'" & Convert.ToString(pyValue, CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Writes one line on standard error.
    ''' </summary>
    Public Shared Sub ErrorLog(ByVal pdtDate As Date, ByVal psApplication As String, ByVal psClass As String, ByVal psMethod As String, ByVal psMessage As String)
        Console.Error.WriteLine(String.Join(" | ", pdtDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), psApplication, psClass, psMethod, psMessage))
    End Sub

    ''' <summary>
    ''' The database that the data source connects to.
    ''' </summary>
    Public Shared Function GetDatabaseName(ByVal psDataSource As String) As String
        Return New NpgsqlConnectionStringBuilder(clsDataAccessFunctions.ConnectionString).Database
    End Function

End Class
