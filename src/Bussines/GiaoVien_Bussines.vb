Imports TELVILIO.Objects
Namespace Bussines
    ''' <summary>
    ''' The lecturers of the school, ordered by name. Refresh reads them again instead of taking a
    ''' list cached in the last minute.
    ''' </summary>
    Public Class GiaoVien_Bussines
        Private arrGiaoVien As New List(Of TELVILIOGiaoVien)
        Sub New(ByVal Refresh As Boolean)
            Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_cb, Ma_cb, Ho_ten, ID_bm FROM dmGiaoVien ORDER BY Ho_ten", Refresh, TELVILIOConnect.CacheConnect.CacheExpiryTime.Short)
            For Each dr As DataRow In dt.Rows
                Dim objGiaoVien As New TELVILIOGiaoVien
                objGiaoVien.ID_cb = dr("ID_cb").ToString
                objGiaoVien.Ma_cb = dr("Ma_cb").ToString
                objGiaoVien.Ho_ten = dr("Ho_ten").ToString
                objGiaoVien.ID_bm = IIf(IsDBNull(dr("ID_bm")), 0, dr("ID_bm"))
                arrGiaoVien.Add(objGiaoVien)
            Next
        End Sub
        Default Public ReadOnly Property Item(ByVal idx As Integer) As TELVILIOGiaoVien
            Get
                Return arrGiaoVien(idx)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return arrGiaoVien.Count
            End Get
        End Property
        ''' <summary>
        ''' The lecturer with this ID_cb, or Nothing.
        ''' </summary>
        Public Function TimGiaoVien(ByVal ID_cb As String) As TELVILIOGiaoVien
            Return arrGiaoVien.Find(Function(x) x.ID_cb = ID_cb)
        End Function
    End Class
End Namespace
