Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.TELVILIOConnect
    ''' <summary>
    ''' The library's one way to the database. The program that uses the library sets Factory and
    ''' ConnectionString once; SQL Server's SqlClientFactory is the default.
    ''' </summary>
    Public Class Connect
        ''' <summary>
        ''' Connections, commands, parameters and data adapters are all made through this factory.
        ''' Callers still pass SqlParameter objects, and CreateCommand copies them into the
        ''' factory's own parameter type.
        ''' </summary>
        Public Shared Property Factory As DbProviderFactory = SqlClientFactory.Instance
        Public Shared Property ConnectionString As String = ""

        ''' <summary>
        ''' Opens a new connection on each call with the current ConnectionString. Every caller
        ''' disposes it through Using, which closes it.
        ''' </summary>
        Private Shared Function OpenConnection() As DbConnection
            Dim cn As DbConnection = Factory.CreateConnection()
            cn.ConnectionString = ConnectionString
            cn.Open()
            Return cn
        End Function

        ''' <summary>
        ''' Only the name, value and direction are copied from each SqlParameter, so the provider
        ''' infers the type from the value. Nothing entries in the array are skipped, and a value of
        ''' Nothing is sent as NULL.
        ''' </summary>
        Private Shared Function CreateCommand(ByVal cn As DbConnection, ByVal sql As String, ByVal Type As CommandType, ByVal Params() As SqlParameter) As DbCommand
            Dim cmd As DbCommand = cn.CreateCommand()
            cmd.CommandText = sql
            cmd.CommandType = Type
            If Params IsNot Nothing Then
                For Each p As SqlParameter In Params
                    If p Is Nothing Then Continue For
                    Dim dp As DbParameter = cmd.CreateParameter()
                    dp.ParameterName = p.ParameterName
                    dp.Value = If(p.Value, DBNull.Value)
                    dp.Direction = p.Direction
                    cmd.Parameters.Add(dp)
                Next
            End If
            Return cmd
        End Function

        Private Shared Function CacheKey(ByVal sql As String, ByVal Params() As SqlParameter) As String
            Dim Key As New System.Text.StringBuilder(sql)
            If Params IsNot Nothing Then
                For Each p As SqlParameter In Params
                    ' Each parameter adds character 1, its name, "=" and its value as text, e.g.
                    ' the SQL followed by char 1 and "@ID=5". An Integer 5 and a String "5" give
                    ' the same key.
                    If p IsNot Nothing Then Key.Append(ChrW(1)).Append(p.ParameterName).Append("=").Append(Convert.ToString(p.Value))
                Next
            End If
            Return Key.ToString()
        End Function

        Private Shared Function Fill(ByVal sql As String, ByVal Type As CommandType, ByVal Params() As SqlParameter, ByVal Refresh As Boolean, ByVal Expiry As CacheConnect.CacheExpiryTime) As DataTable
            Dim Key As String = CacheKey(sql, Params)
            ' The cache is read only when Refresh is False and Expiry is above zero. With Refresh
            ' True a fresh result is fetched, and if Expiry is above zero it replaces the stored
            ' one.
            If Not Refresh AndAlso Expiry > 0 Then
                Dim Cached As DataTable = CacheConnect.GetTable(Key)
                If Cached IsNot Nothing Then Return Cached
            End If
            Dim dt As New DataTable
            Using cn As DbConnection = OpenConnection()
                Using cmd As DbCommand = CreateCommand(cn, sql, Type, Params), da As DbDataAdapter = Factory.CreateDataAdapter()
                    da.SelectCommand = cmd
                    da.Fill(dt)
                End Using
            End Using
            ' SetTable ignores an Expiry of None and stores a copy, and GetTable hands out copies,
            ' so edits to a returned table never reach the cache.
            CacheConnect.SetTable(Key, dt, Expiry)
            Return dt
        End Function

        ''' <summary>Rows of a query; Refresh skips a cached result. A write through Connect drops every cached result.</summary>
        Public Shared Function SelectTable(ByVal sql As String, Optional ByVal Refresh As Boolean = False, Optional ByVal Expiry As CacheConnect.CacheExpiryTime = CacheConnect.CacheExpiryTime.None) As DataTable
            Return Fill(sql, CommandType.Text, Nothing, Refresh, Expiry)
        End Function

        Public Shared Function SelectTable(ByVal sql As String, ByVal Params() As SqlParameter) As DataTable
            ' This overload bypasses the cache and never stores to it, so each parameterised query
            ' goes to the database.
            Return Fill(sql, CommandType.Text, Params, True, CacheConnect.CacheExpiryTime.None)
        End Function

        ''' <summary>Rows of a stored procedure.</summary>
        Public Shared Function SelectTableSP(ByVal spName As String, ByVal Params() As SqlParameter, Optional ByVal Refresh As Boolean = False, Optional ByVal Expiry As CacheConnect.CacheExpiryTime = CacheConnect.CacheExpiryTime.None) As DataTable
            Return Fill(spName, CommandType.StoredProcedure, Params, Refresh, Expiry)
        End Function

        Public Shared Function Execute(ByVal sql As String, Optional ByVal Params() As SqlParameter = Nothing) As Integer
            ' The whole cache is emptied before the statement runs, so it is emptied even when the
            ' statement fails. Returns the number of rows affected.
            CacheConnect.Clear()
            Using cn As DbConnection = OpenConnection()
                Using cmd As DbCommand = CreateCommand(cn, sql, CommandType.Text, Params)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        Public Shared Function ExcuteQuerry(ByVal sql As String) As Integer
            Return Execute(sql)
        End Function

        ''' <summary>
        ''' Runs a stored procedure. Returns the first value it selects (an insert procedure selects
        ''' the new row's id), or else the number of rows it changed.
        ''' </summary>
        Public Shared Function ExecuteSP(ByVal spName As String, ByVal Params() As SqlParameter) As Integer
            CacheConnect.Clear()
            Using cn As DbConnection = OpenConnection()
                Using cmd As DbCommand = CreateCommand(cn, spName, CommandType.StoredProcedure, Params)
                    Dim Result As Object = Nothing
                    Dim Affected As Integer
                    ' Walks every result set. Result takes column 0 of the first row of the first
                    ' result set that has columns and a row, so a procedure that updates and then
                    ' selects the new ID gives that ID.
                    Using rd As DbDataReader = cmd.ExecuteReader()
                        Do
                            If Result Is Nothing AndAlso rd.FieldCount > 0 AndAlso rd.Read() Then Result = rd.GetValue(0)
                        Loop While rd.NextResult()
                        ' Read after every result set has been consumed, so the count covers all
                        ' the statements.
                        Affected = rd.RecordsAffected
                    End Using
                    ' No row, or a NULL first value, falls back to the affected count: a procedure
                    ' that only updates 3 rows returns 3. A non-numeric first value makes CInt
                    ' throw.
                    If Result IsNot Nothing AndAlso Not IsDBNull(Result) Then Return CInt(Result)
                    Return Affected
                End Using
            End Using
        End Function

        Public Shared Function ExecuteScalar(ByVal sql As String, Optional ByVal Params() As SqlParameter = Nothing) As Object
            CacheConnect.Clear()
            Using cn As DbConnection = OpenConnection()
                Using cmd As DbCommand = CreateCommand(cn, sql, CommandType.Text, Params)
                    ' Returns column 0 of the first row, Nothing when there is no row, and
                    ' DBNull.Value when that value is NULL.
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function
    End Class
End Namespace
