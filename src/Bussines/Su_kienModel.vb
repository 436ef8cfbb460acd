Namespace Bussines
    ''' <summary>
    ''' One teaching session of a credit class. Thu and Tiet are -1 while it is not placed; Tiet is
    ''' zero-based. Weeks are calendar weeks (Tu_tuan..Den_tuan) and weeks within the teaching period.
    ''' </summary>
    Public Class Su_kienModel
        Public Property Index As Integer
        Public Property ID As Integer
        Public Property ID_lop_tc As Integer
        Public Property ID_lop_lt As Integer
        ''' <summary>The class the session belongs to: its credit class (LopTinChiModel.ID).</summary>
        Public ReadOnly Property ID_lop As Integer
            Get
                Return ID_lop_tc
            End Get
        End Property
        Public Property ID_lops As New List(Of Integer)
        Public Property ID_dts As New List(Of Integer)
        Public Property Thu As Integer = -1
        Public Property Tiet As Integer = -1
        Public Property So_tiet As Integer
        Public Property ID_phong As Integer
        Public Property ID_phong_th As Integer
        Public Property So_phong As String = ""
        Public Property So_phong_th As String = ""
        Public Property ID_mon As Integer
        Public Property ID_cb As String = ""
        ''' <summary>The lecturer who teaches the session, the one in ID_cb.</summary>
        Public ReadOnly Property ID_cb_day As String
            Get
                Return ID_cb
            End Get
        End Property
        ''' <summary>The lecturer in charge of the session, the one in ID_cb.</summary>
        Public ReadOnly Property ID_cb_truong_bo_mon As String
            Get
                Return ID_cb
            End Get
        End Property
        Public Property Ma_cb As String = ""
        Public Property Ho_ten As String = ""
        Public Property Ten_lop_tc As String = ""
        Public Property Ten_mon As String = ""
        Public Property Ten_viet_tat As String = ""
        Public Property Ky_hieu As String = ""
        Public Property STT_Lop As Integer
        Public Property Buoi_so As Integer
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property Tu_tuan_trong_dot As Integer
        Public Property Den_tuan_trong_dot As Integer
        Public Property Tu_nam As Integer
        Public Property Den_nam As Integer
        ''' <summary>The semester; the sessions loaded together share one registration term.</summary>
        Public Property Hoc_ky As Integer
        Public Property Tu_ngay As Date
        Public Property Den_ngay As Date
        Public Property isXep As Boolean
        Public Property isMonChung As Boolean
        Public Property Locked As Boolean
        Public Property ID_co_so As Integer
        Public Property Ghi_chu As String
        Public Property Loai_tiet As eLOAI_TIET
        Public Property ID_loai_doi_tuong As Integer
        ''' <summary>The text of the session in a timetable cell, set by SetLichHoc.</summary>
        Public Property LichHoc As String = ""

        ''' <summary>
        ''' Builds LichHoc from the current fields, e.g. "Tiết 1-5, P.A101 (Tuần 1-15)"; an unplaced
        ''' session gets an empty text.
        ''' </summary>
        Public Sub SetLichHoc()
            If Not isXep Then
                LichHoc = ""
                Return
            End If
            LichHoc = "Tiết " & (Tiet + 1) & "-" & (Tiet + So_tiet) & IIf(So_phong <> "", ", P." & So_phong, "") & " (Tuần " & Tu_tuan & "-" & Den_tuan & ")"
        End Sub
    End Class
End Namespace
