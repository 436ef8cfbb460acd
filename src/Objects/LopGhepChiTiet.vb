Namespace Objects
    Public Class LopGhepChiTiet
        ''' <summary>
        ''' Links this row to the LopGhep holding the same ID_lop_ghep in its list.
        ''' </summary>
        Public Property ID_lop_ghep As Integer
        Public Property ID_kh_mon As Integer
        Public Property ID_lop As Integer
        Public Property Ten_lop As String = ""
        Public Property So_sv As Integer
    End Class
End Namespace
