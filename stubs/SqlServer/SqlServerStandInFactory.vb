' The stand-in for SQL Server, which cannot run here: hands the T-SQL that the library sends on to SQLite.
' The connection string names the SQLite file: "Data Source=<path>".
Imports System.Data.Common

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New StandInParameter()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function
End Class
