' Holds two settable lists, LopTinChis and SuKiens. The class does no work on them, so each stays
' Nothing until a caller assigns it.
Imports TELVILIO.Bussines

Public Class ThoiKhoaBieu_Auto
    Private mLopTinChis As List(Of LopTinChiModel)
    Private mSuKiens As List(Of Su_kienModel)

    Public Property LopTinChis As List(Of LopTinChiModel)
        Get
            Return mLopTinChis
        End Get
        Set(value As List(Of LopTinChiModel))
            mLopTinChis = value
        End Set
    End Property

    Public Property SuKiens As List(Of Su_kienModel)
        Get
            Return mSuKiens
        End Get
        Set(value As List(Of Su_kienModel))
            mSuKiens = value
        End Set
    End Property


End Class
