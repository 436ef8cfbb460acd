''' <summary>
''' Returns a DataTable by passing the call to a new STU_Lop_DAL instance each time, without further
''' processing.
''' </summary>
Public Class STU_Lop_BLL

    Public Function SelectAllDangHoc() As DataTable
        Return New STU_Lop_DAL().SelectAllDangHoc()
    End Function

End Class
