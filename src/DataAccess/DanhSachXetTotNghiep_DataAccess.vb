Namespace DataAccess
    ''' <summary>Look-ups of the graduation review (job G12, issue 11 gives them their SQL).</summary>
    Public Class DanhSachXetTotNghiep_DataAccess
        Public Function Check_MonBatBuoc_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer) As DataTable
            Throw New NotImplementedException("G12")
        End Function
        Public Function Check_MonTotNghiep_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer, ByVal Nam_xet As String) As DataTable
            Throw New NotImplementedException("G12")
        End Function
        Public Function Get_SoMon_TinChi_MienHoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer) As DataTable
            Throw New NotImplementedException("G12")
        End Function
        Public Function Check_MonThayThe_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Throw New NotImplementedException("G12")
        End Function
        Public Function Check_MonThayThe_LayDanhSachMon(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Throw New NotImplementedException("G12")
        End Function
        Public Function Check_MonTuChon_TuongDuong_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Nhom_tu_chon As Integer, ByVal ID_dt As Integer, ByVal ID_he As Integer) As DataTable
            Throw New NotImplementedException("G12")
        End Function
    End Class
End Namespace
