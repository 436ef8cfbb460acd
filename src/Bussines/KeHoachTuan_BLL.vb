Namespace Bussines
    ''' <summary>
    ''' The weeks of a school year, or of a range of calendar weeks, in date order.
    ''' </summary>
    Public Class KeHoachTuan_BLL
        Private mKeHoachTuans As List(Of Objects.PLAN_KeHoachTuan)

        Public Sub New(ByVal Nam_hoc As String)
            mKeHoachTuans = New PLAN_KeHoachTuan_DAL().SelectByNamHoc(Nam_hoc)
        End Sub

        Public Sub New(ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
            mKeHoachTuans = New PLAN_KeHoachTuan_DAL().SelectByTuan(Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mKeHoachTuans.Count
            End Get
        End Property

        Public ReadOnly Property KeHoachTuan(ByVal idx As Integer) As Objects.PLAN_KeHoachTuan
            Get
                Return mKeHoachTuans(idx)
            End Get
        End Property

        ''' <summary>First day of the week numbered Tuan_thu; Nothing when no such week is loaded.</summary>
        Default Public ReadOnly Property Item(ByVal Tuan_thu As Integer) As Date
            Get
                Dim kh = mKeHoachTuans.FirstOrDefault(Function(x) x.Tuan_thu = Tuan_thu)
                If IsNothing(kh) Then Return Nothing
                Return kh.Tu_ngay
            End Get
        End Property

        ''' <summary>Last day of the week numbered Tuan_thu; Nothing when no such week is loaded.</summary>
        Public Function GetDenNgay(ByVal Tuan_thu As Integer) As Date
            Dim kh = mKeHoachTuans.FirstOrDefault(Function(x) x.Tuan_thu = Tuan_thu)
            If IsNothing(kh) Then Return Nothing
            Return kh.Den_ngay
        End Function

        Public ReadOnly Property MinDate As Date
            Get
                If mKeHoachTuans.Count = 0 Then Return Nothing
                Return mKeHoachTuans.Min(Function(x) x.Tu_ngay)
            End Get
        End Property

        Public ReadOnly Property MaxDate As Date
            Get
                If mKeHoachTuans.Count = 0 Then Return Nothing
                Return mKeHoachTuans.Max(Function(x) x.Den_ngay)
            End Get
        End Property
    End Class
End Namespace
