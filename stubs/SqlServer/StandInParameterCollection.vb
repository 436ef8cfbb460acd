' The stand-in for SQL Server, which cannot run here: the parameters of a command.
Imports System.Collections
Imports System.Data.Common

Public Class StandInParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly Items As New List(Of DbParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return Items
        End Get
    End Property
    Public Overrides Function Add(ByVal value As Object) As Integer
        ' Null and a parameter already held by another collection are both accepted here, while
        ' SqlParameterCollection.Add throws for each.
        Items.Add(DirectCast(value, DbParameter))
        Return Items.Count - 1
    End Function
    Public Overrides Sub AddRange(ByVal values As Array)
        For Each v As Object In values : Add(v) : Next
    End Sub
    Public Overrides Sub Clear()
        Items.Clear()
    End Sub
    Public Overrides Function Contains(ByVal value As Object) As Boolean
        Return Items.Contains(TryCast(value, DbParameter))
    End Function
    Public Overrides Function Contains(ByVal value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function
    Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        CType(Items, ICollection).CopyTo(array, index)
    End Sub
    Public Overrides Function GetEnumerator() As IEnumerator
        Return Items.GetEnumerator()
    End Function
    Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
        Return Items(index)
    End Function
    Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
        ' A missing name makes IndexOf give -1, so List throws ArgumentOutOfRangeException, as in
        ' RemoveAt and SetParameter by name; SqlParameterCollection throws
        ' IndexOutOfRangeException.
        Return Items(IndexOf(parameterName))
    End Function
    Public Overrides Function IndexOf(ByVal value As Object) As Integer
        Return Items.IndexOf(TryCast(value, DbParameter))
    End Function
    Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
        Return Items.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
    End Function
    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        Items.Insert(index, DirectCast(value, DbParameter))
    End Sub
    Public Overrides Sub Remove(ByVal value As Object)
        Items.Remove(TryCast(value, DbParameter))
    End Sub
    Public Overrides Sub RemoveAt(ByVal index As Integer)
        Items.RemoveAt(index)
    End Sub
    Public Overrides Sub RemoveAt(ByVal parameterName As String)
        Items.RemoveAt(IndexOf(parameterName))
    End Sub
    Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
        Items(index) = value
    End Sub
    Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
        Items(IndexOf(parameterName)) = value
    End Sub
End Class
