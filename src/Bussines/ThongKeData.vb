' Holds statistics results: each Li class pairs a Ngay_thong_ke date with a Data list of rows
' holding an ID, a label, a So_lan count and a Ty_le integer.
Namespace Bussines
Public Class LiGiaoVienThu
    Public Property Ngay_thong_ke As Date
    ''' <summary>
    ''' Data starts as Nothing until assigned.
    ''' </summary>
    Public Property Data As List(Of GiaoVienThu)
End Class
Public Class GiaoVienThu
    Public Property Thu_ID As Integer
    Public Property Thu As String
    Public Property So_lan As Integer
    Public Property Ty_le As Integer
End Class
Public Class LiGiaoVienTiet
    Public Property Ngay_thong_ke As Date
    Public Property Data As List(Of GiaoVienTiet)
End Class
Public Class GiaoVienTiet
    Public Property Tiet_ID As Integer
    Public Property Tiet As String
    Public Property So_lan As Integer
    Public Property Ty_le As Integer
End Class
Public Class LiGiaoVienPhong
    Public Property Ngay_thong_ke As Date
    Public Property Data As List(Of GiaoVienPhong)
End Class
''' <summary>
''' Declares no members, so its rows carry no values.
''' </summary>
Public Class GiaoVienPhong
End Class
End Namespace
