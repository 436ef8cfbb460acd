' The stand-in for SQL Server, which cannot run here: an error raised while running T-SQL.
Imports System.Data.Common

Public Class StandInException
    Inherits DbException

    Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub
End Class
