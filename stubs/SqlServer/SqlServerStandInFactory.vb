' The stand-in for SQL Server, which cannot run here: hands the T-SQL that the library sends on to SQLite.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqliteConnection()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqliteParameter()
    End Function
End Class
