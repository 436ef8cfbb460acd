' The stand-in for SQL Server, which cannot run here: a connection to the SQLite file that the connection string names.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Class StandInConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New SqliteConnection()

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(ByVal value As String)
            Inner.ConnectionString = value
        End Set
    End Property
    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property
    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property
    Public Overrides ReadOnly Property ServerVersion As String
        Get
            ' Gives the SQLite library's version, where SqlConnection.ServerVersion gives the SQL
            ' Server instance's version.
            Return Inner.ServerVersion
        End Get
    End Property
    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property
    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub
    Public Overrides Sub Open()
        Inner.Open()
        TSqlFunctions.Register(Inner)
    End Sub
    Public Overrides Sub Close()
        Inner.Close()
    End Sub
    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return Inner.BeginTransaction(isolationLevel)
    End Function
    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand() With {.Connection = Me}
    End Function
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
