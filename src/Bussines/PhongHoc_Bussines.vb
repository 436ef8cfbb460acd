Imports TELVILIO.Objects
Namespace Bussines
    ''' <summary>
    ''' The rooms of the school, ordered by So_phong.
    ''' </summary>
    Public Class PhongHoc_Bussines
        Private arrPhongHoc As New List(Of TELVILIOPhongHoc)
        Sub New()
            Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_phong, So_phong, Suc_chua, ID_loai_phong FROM dmPhong ORDER BY So_phong")
            For Each dr As DataRow In dt.Rows
                Dim objPhong As New TELVILIOPhongHoc
                objPhong.ID_phong = dr("ID_phong")
                objPhong.So_phong = dr("So_phong").ToString
                objPhong.Suc_chua = IIf(IsDBNull(dr("Suc_chua")), 0, dr("Suc_chua"))
                objPhong.ID_loai_phong = IIf(IsDBNull(dr("ID_loai_phong")), 0, dr("ID_loai_phong"))
                arrPhongHoc.Add(objPhong)
            Next
        End Sub
        Default Public ReadOnly Property Item(ByVal idx As Integer) As TELVILIOPhongHoc
            Get
                Return arrPhongHoc(idx)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return arrPhongHoc.Count
            End Get
        End Property
        ''' <summary>
        ''' Position of the room in the list, or -1 when it is not loaded.
        ''' </summary>
        Public Function Tim_chi_so(ByVal ID_phong As Integer) As Integer
            Return arrPhongHoc.FindIndex(Function(x) x.ID_phong = ID_phong)
        End Function
        ''' <summary>
        ''' The room's name, or an empty string when it is not loaded (ID_phong 0 = no room).
        ''' </summary>
        Public Function Tim_Ten_phong(ByVal ID_phong As Integer) As String
            Dim idx As Integer = Tim_chi_so(ID_phong)
            If idx < 0 Then Return String.Empty
            Return arrPhongHoc(idx).So_phong
        End Function
    End Class
End Namespace
