' The stand-in for SQL Server, which cannot run here: a parameter of a command.
Imports System.Data.Common

Public Class StandInParameter
    Inherits DbParameter

    Public Overrides Property DbType As DbType = DbType.Object
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.Object
    End Sub
End Class
