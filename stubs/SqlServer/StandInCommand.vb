' The stand-in for SQL Server, which cannot run here: a command of T-SQL text or a stored procedure's name.
Imports System.Data.Common

Public Class StandInCommand
    Inherits DbCommand

    Private ReadOnly Params As New StandInParameterCollection

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction
    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Params
        End Get
    End Property

    ''' <summary>
    ''' Cancel and Prepare do nothing here; SqlCommand.Cancel tries to stop a running command and
    ''' SqlCommand.Prepare prepares it on the server.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub
    Public Overrides Sub Prepare()
    End Sub
    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New StandInParameter()
    End Function

    ''' <summary>Runs the batch or the procedure; output parameters take the values the procedure left them.</summary>
    Private Function Run() As TSqlBatch
        Dim cn As StandInConnection = TryCast(Connection, StandInConnection)
        If cn Is Nothing OrElse cn.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection of the stand-in.")
        Dim b As New TSqlBatch(cn.Inner)
        Dim args As New List(Of KeyValuePair(Of String, Object))
        For Each p As DbParameter In Params
            If p.Direction = ParameterDirection.ReturnValue Then Continue For
            args.Add(New KeyValuePair(Of String, Object)(Name(p), TSqlValues.Bind(p.Value)))
        Next
        Dim vars As Dictionary(Of String, Object) = b.Vars
        Dim ret As Object = Nothing
        If CommandType = CommandType.StoredProcedure Then
            Dim child As TSqlBatch = b.CallProc(CommandText, args)
            vars = child.Vars : ret = child.ReturnValue
        Else
            For Each a As KeyValuePair(Of String, Object) In args : vars(a.Key) = a.Value : Next
            b.Run(CommandText)
            ret = b.ReturnValue
        End If
        For Each p As DbParameter In Params
            If p.Direction = ParameterDirection.ReturnValue Then
                p.Value = ret
            ElseIf p.Direction <> ParameterDirection.Input AndAlso vars.ContainsKey(Name(p)) Then
                p.Value = vars(Name(p))
            End If
        Next
        Return b
    End Function

    Private Shared Function Name(ByVal p As DbParameter) As String
        Return If(p.ParameterName.StartsWith("@"), "", "@") & p.ParameterName.ToLowerInvariant()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Run().Affected
    End Function
    Public Overrides Function ExecuteScalar() As Object
        Dim b As TSqlBatch = Run()
        If b.Results.Count = 0 OrElse b.Results(0).Rows.Count = 0 OrElse b.Results(0).Columns.Count = 0 Then Return Nothing
        Return b.Results(0).Rows(0)(0)
    End Function
    ''' <summary>
    ''' The behavior argument is ignored, so CloseConnection does not close the connection when the
    ''' reader closes, as it does with SqlCommand.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Dim b As TSqlBatch = Run()
        Return New StandInReader(b.Results, b.Affected)
    End Function
End Class
