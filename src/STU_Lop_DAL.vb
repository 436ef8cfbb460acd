''' <summary>Administrative classes in STU_Lop.</summary>
Public Class STU_Lop_DAL
    ''' <summary>Classes not yet graduated, by name.</summary>
    Public Function SelectAllDangHoc() As DataTable
        Return TELVILIOConnect.Connect.SelectTable("SELECT * FROM STU_Lop WHERE Ra_truong = 0 ORDER BY Ten_lop")
    End Function
End Class
