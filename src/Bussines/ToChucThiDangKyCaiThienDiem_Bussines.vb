' Forwards each call to a newly created ToChucThiDangKyCaiThienDiem_DataAccess object and returns
' that object's DataTable or integer result unchanged. No state is kept between calls, so the
' methods can be called in any order. Every method wraps its call in the same Try block, so any
' data-layer exception reaches the caller.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Namespace Bussines
Public Class ToChucThiDangKyCaiThienDiem_Bussines


    ''' <summary>
    ''' This method and the next take the same two filters, ID_dot_thi and ID_mon, but call
    ''' different data-access methods and return separate tables.
    ''' </summary>
    Public Function HienThi_TELVILIODanhSachThiTheoDotThi(ID_dot_thi As Integer,
                               ID_mon As Integer) As DataTable
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.HienThi_TELVILIODanhSachThiTheoDotThi(ID_dot_thi, ID_mon)
        Catch ex As Exception
            ' Throw ex rethrows the caught object, so its stack trace restarts at this method
            ' rather than inside the data layer.
            Throw ex
        End Try
    End Function
    Public Function HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(ID_dot_thi As Integer,
                              ID_mon As Integer) As DataTable
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(ID_dot_thi, ID_mon)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Duyet is taken as an Integer here but as a Boolean in the update method below; the integer
    ''' result is whatever the data layer returns.
    ''' </summary>
    Public Function ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv As String, Hoc_ky As Integer,
                              Nam_hoc As String, ID_mon As Integer, Duyet As Integer) As Integer
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv, Hoc_ky, Nam_hoc, ID_mon, Duyet)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhatDuyet_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv As String, Hoc_ky As Integer,
                              Nam_hoc As String, ID_mon As Integer, Duyet As Boolean) As Integer
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.CapNhatDuyet_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv, Hoc_ky, Nam_hoc, ID_mon, Duyet)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The row is identified by ID_sv, Hoc_ky, Nam_hoc and ID_mon, the same four values the insert
    ''' and update methods take.
    ''' </summary>
    Public Function Xoa_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv As String, Hoc_ky As Integer,
                              Nam_hoc As String, ID_mon As Integer) As Integer
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.Xoa_TELVILIOToChucThiDangKyCaiThienDiem(ID_sv, Hoc_ky, Nam_hoc, ID_mon)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Filters by ID_he, while the detail method below takes ID_mon in that position; both call
    ''' data-access methods with the _Dal suffix.
    ''' </summary>
    Public Function ToChucThi_HoanThi_HienThi(ID_he As Integer, Hoc_ky As Integer,
                               Nam_hoc As String, Lan_thi As Integer, Dot_thi As Integer) As DataTable
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.ToChucThi_HoanThi_HienThi_Dal(ID_he, Hoc_ky, Nam_hoc, Lan_thi, Dot_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ToChucThi_HoanThi_HienThi_ChiTiet(ID_mon As Integer, Hoc_ky As Integer,
                               Nam_hoc As String, Lan_thi As Integer, Dot_thi As Integer) As DataTable
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.ToChucThi_HoanThi_HienThi_ChiTiet_Dal(ID_mon, Hoc_ky, Nam_hoc, Lan_thi, Dot_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes Ma_sv rather than ID_sv and no ID_mon, passing only three filters to the data layer.
    ''' </summary>
    Public Function ToChucThi_HienThi_LichThi_SinhVien(Ma_sv As String, Hoc_ky As Integer,
                               Nam_hoc As String) As DataTable
        Try
            Dim db As New DataAccess.ToChucThiDangKyCaiThienDiem_DataAccess
            Return db.ToChucThi_HienThiLichThi_SinhVien_Dal(Ma_sv, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class

End Namespace
