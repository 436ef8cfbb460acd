Namespace DataAccess
    ''' <summary>Registrations for grade-improvement and postponed exams (job G17, issue 11 gives them their SQL).</summary>
    Public Class ToChucThiDangKyCaiThienDiem_DataAccess
        Public Function HienThi_TELVILIODanhSachThiTheoDotThi(ByVal ID_dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Throw New NotImplementedException("G17")
        End Function
        Public Function HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(ByVal ID_dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Throw New NotImplementedException("G17")
        End Function
        Public Function ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal Duyet As Integer) As Integer
            Throw New NotImplementedException("G17")
        End Function
        Public Function CapNhatDuyet_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal Duyet As Boolean) As Integer
            Throw New NotImplementedException("G17")
        End Function
        Public Function Xoa_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As Integer
            Throw New NotImplementedException("G17")
        End Function
        Public Function ToChucThi_HoanThi_HienThi_Dal(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Dot_thi As Integer) As DataTable
            Throw New NotImplementedException("G17")
        End Function
        Public Function ToChucThi_HoanThi_HienThi_ChiTiet_Dal(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Dot_thi As Integer) As DataTable
            Throw New NotImplementedException("G17")
        End Function
        Public Function ToChucThi_HienThiLichThi_SinhVien_Dal(ByVal Ma_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Throw New NotImplementedException("G17")
        End Function
    End Class
End Namespace
