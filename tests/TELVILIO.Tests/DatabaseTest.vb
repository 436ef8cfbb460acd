Imports System.IO
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: each test gets a fresh stand-in database made from db/TELVILIO.sql in a
''' temporary folder, with Connect pointed at it.
''' </summary>
Public MustInherit Class DatabaseTest
    Implements IDisposable

    Private ReadOnly _Path As String

    Protected Sub New()
        _Path = Path.Combine(Path.GetTempPath(), "telvilio-" & Guid.NewGuid().ToString("N") & ".db")
        TELVILIOConnect.Connect.Factory = SqlServerStandIn.SqlServerStandInFactory.Instance
        TELVILIOConnect.Connect.ConnectionString = "Data Source=" & _Path
        TELVILIOConnect.CacheConnect.Clear()
        Dim Script As String = File.ReadAllText(Path.Combine(RepositoryRoot(), "db", "TELVILIO.sql"))
        For Each Batch As String In Regex.Split(Script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If Batch.Trim() <> "" Then TELVILIOConnect.Connect.Execute(Batch)
        Next
    End Sub

    Private Shared Function RepositoryRoot() As String
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(Dir.FullName, "db", "TELVILIO.sql"))
            Dir = Dir.Parent
        Loop
        Return Dir.FullName
    End Function

    ''' <summary>Runs SQL that lays down a test's rows.</summary>
    Protected Shared Sub Exec(ByVal sql As String)
        TELVILIOConnect.Connect.Execute(sql)
    End Sub

    ''' <summary>Reads rows back to check what a job wrote.</summary>
    Protected Shared Function Query(ByVal sql As String) As DataTable
        Return TELVILIOConnect.Connect.SelectTable(sql, True)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        If File.Exists(_Path) Then File.Delete(_Path)
    End Sub
End Class
