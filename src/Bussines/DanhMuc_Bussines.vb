Namespace Bussines
    ''' <summary>Catalog services of the grade sheets; the sheets only create it.</summary>
    Public Class DanhMuc_Bussines
    End Class
End Namespace
