Namespace Objects
    Public Class Su_kien
        Public Property Index As Integer
        Public Property ID_mon As Integer
        Public Property ID_lop As Integer
        Public Property ID_bm As Integer
        Public Property So_tiet As Integer
        ''' <summary>
        ''' Thu, Tiet and Thu_dau_tien start at -1, so an unset day or period can be told apart from
        ''' a real 0.
        ''' </summary>
        Public Property Thu As Integer = -1
        Public Property Tiet As Integer = -1
        Public Property Thu_dau_tien As Integer = -1
        ''' <summary>
        ''' Defaults to False until the event is placed.
        ''' </summary>
        Public Property Da_xep_lich As Boolean
        Public Property Loai_tiet As EnumNConst_TC.eLOAI_TIET
    End Class
End Namespace
