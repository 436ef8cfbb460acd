' Defines a mutable record with four public integer fields (thu, tiet, id_phong and so_lop_hoc),
' filled by the constructor, where so_lop_hoc defaults to zero when omitted.
Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL

End Class

Public Class Buoi_hoc
    Public thu As Integer
    Public tiet As Integer
    Public id_phong As Integer
    Public so_lop_hoc As Integer

    Public Sub New(thu As Integer, tiet As Integer, ID_phong As Integer, Optional so_lop_hoc As Integer = 0)
        Me.thu = thu
        Me.tiet = tiet
        Me.id_phong = ID_phong
        Me.so_lop_hoc = so_lop_hoc
    End Sub
End Class
End Namespace
