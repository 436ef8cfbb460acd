Imports TELVILIO.DataAccess
Namespace Bussines
    Public Class ChuongTrinhDaoTao_Bussines
        ''' <summary>A training programme with its total credits (So_hoc_trinh).</summary>
        Public Function HienThi_TELVILIOChuongTrinhDaoTao(ByVal ID_dt As Integer) As DataTable
            Dim da As New ChuongTrinhDaoTao_DataAccess
            Return da.HienThi_TELVILIOChuongTrinhDaoTao(ID_dt)
        End Function
    End Class
End Namespace
