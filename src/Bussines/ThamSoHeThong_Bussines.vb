Imports System.Data.SqlClient
Namespace Bussines
    Public Class ThamSoHeThong_Bussines
        ''' <summary>Value of a system parameter; 0 when it is not stored.</summary>
        Public Function Doc_tham_so(ByVal Ten_tham_so As String) As Double
            Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT Gia_tri FROM SYS_ThamSoHeThong WHERE Ten_tham_so = @Ten_tham_so", New SqlParameter() {New SqlParameter("@Ten_tham_so", Ten_tham_so)})
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("Gia_tri")) Then Return 0
            Return dt.Rows(0)("Gia_tri")
        End Function

        ''' <summary>Whether a system parameter is switched on; False when it is not stored.</summary>
        Public Function Doc_tham_so_Active(ByVal Ten_tham_so As String) As Boolean
            Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT Active FROM SYS_ThamSoHeThong WHERE Ten_tham_so = @Ten_tham_so", New SqlParameter() {New SqlParameter("@Ten_tham_so", Ten_tham_so)})
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("Active")) Then Return False
            Return dt.Rows(0)("Active")
        End Function
    End Class
End Namespace
