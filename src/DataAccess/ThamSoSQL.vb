Imports System.Data.SqlClient
Namespace DataAccess
    ''' <summary>Parameters of the data-access classes' SQL.</summary>
    Friend Module ThamSoSQL
        Friend Function P(ByVal Ten As String, ByVal GiaTri As Object) As SqlParameter
            Return New SqlParameter(Ten, If(GiaTri, DBNull.Value))
        End Function
        ''' <summary>
        ''' Turns a comma list of ids ("3,5") into parameters @Ten0, @Ten1 added to Params and gives
        ''' back "@Ten0,@Ten1"; "" for an empty list.
        ''' </summary>
        Friend Function DanhSach(ByVal Ten As String, ByVal ds As String, ByVal Params As List(Of SqlParameter)) As String
            Dim kq As New List(Of String)
            For Each s As String In (ds & "").Split(","c)
                If s.Trim = "" Then Continue For
                kq.Add("@" & Ten & kq.Count)
                Params.Add(P(kq(kq.Count - 1), CInt(s.Trim)))
            Next
            Return String.Join(",", kq)
        End Function
    End Module
End Namespace
