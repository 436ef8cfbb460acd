Imports System.Data.SqlClient
Imports TELVILIO.Objects
Namespace Bussines
    Public Class SuKienNguoiDung_Bussines
        ''' <summary>Stores one entry of the user-action log.</summary>
        Public Function ThemMoi_SuKienNguoiDung(ByVal obj As SuKienNguoiDung) As Integer
            ' Params(6) gives indexes 0 through 6, which is seven slots, one for each column of
            ' the INSERT. Each name must match an @ placeholder in the SQL text.
            Dim Params(6) As SqlParameter
            Params(0) = New SqlParameter("@ID_phan_he", obj.ID_phan_he)
            Params(1) = New SqlParameter("@Chuc_nang", obj.Chuc_nang)
            Params(2) = New SqlParameter("@Su_kien", obj.Su_kien)
            Params(3) = New SqlParameter("@UserName", obj.UserName)
            Params(4) = New SqlParameter("@Thoi_diem", obj.Thoi_diem)
            Params(5) = New SqlParameter("@May_tram", obj.May_tram)
            Params(6) = New SqlParameter("@Noi_dung", obj.Noi_dung)
            ' The values go to the database as parameters, not spliced into the SQL. Whatever
            ' TELVILIOConnect.Connect.Execute returns is handed back unchanged, and Thoi_diem
            ' comes from obj rather than being set by the database.
            Return TELVILIOConnect.Connect.Execute("INSERT INTO SYS_SuKienNguoiDung(ID_phan_he, Chuc_nang, Su_kien, UserName, Thoi_diem, May_tram, Noi_dung) " &
                                                   "VALUES (@ID_phan_he, @Chuc_nang, @Su_kien, @UserName, @Thoi_diem, @May_tram, @Noi_dung)", Params)
        End Function
    End Class
End Namespace
