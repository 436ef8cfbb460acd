Namespace Objects
    ''' <summary>
    ''' A grade record: one student in one subject, with its component marks and exam sittings, and
    ''' the resit and retake rules read from them. A letter starting with F fails.
    ''' </summary>
    Public Class TELVILIODiem
        Public Property ID_diem As Integer
        Public Property ID_dv As String = ""
        Public Property ID_sv As String = ""
        Public Property ID_mon As Integer
        Public Property ID_dt As Integer
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String = ""
        Public Property Tinh_tich_luy As Boolean
        Public Property Duyet As Boolean
        Public Property dsDiemThanhPhan As New TELVILIODiemThanhPhan
        Public Property dsDiemThi As New TELVILIODiemThi

        Private Shared Function Truot(ByVal Diem_chu As String) As Boolean
            Return Diem_chu.Trim.ToUpper.StartsWith("F")
        End Function
        ''' <summary>
        ''' True when sittings before Lan_thi exist in the term and the best of them has a letter
        ''' starting with one of Chu_cai (a scored letter; no letter means no result yet).
        ''' </summary>
        Private Function Lan_truoc_co_chu(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean, ByVal Chu_cai As String) As Boolean
            Dim ds = dsDiemThi.Cac_lan_truoc(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
            If ds.Count = 0 Then Return False
            Dim Tot As TELVILIODiemThi = ds(0)
            For Each x As TELVILIODiemThi In ds
                If x.TBCMH >= Tot.TBCMH Then Tot = x
            Next
            Dim c As String = Tot.Diem_chu.Trim.ToUpper
            Return c <> "" AndAlso Chu_cai.Contains(c.Substring(0, 1))
        End Function

        ''' <summary>Needs sitting Lan_thi: the best earlier sitting of the term failed (F).</summary>
        Public Function Thi_lai_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "F")
        End Function
        Public Function get_Thi_lai_SauLan1_F(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "F")
        End Function
        Public Function get_Thi_lai_SauLan1_F_D(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "FD")
        End Function
        Public Function get_Thi_lai_SauLan1_F_D_C(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "FDC")
        End Function
        Public Function get_Thi_lai_SauLan1_F_D_C_B(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "FDCB")
        End Function
        ''' <summary>The best earlier sitting of the term has an average below 5.</summary>
        Public Function get_Thi_lai_duoi_5_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Dim ds = dsDiemThi.Cac_lan_truoc(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
            Return ds.Count > 0 AndAlso ds.Exists(Function(x) x.TBCMH >= 0) AndAlso Not ds.Exists(Function(x) x.TBCMH >= 5)
        End Function
        ''' <summary>Certificate subjects pass on an average of 5: the earlier sittings stayed below it.</summary>
        Public Function Thi_lai_monchungchi_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return get_Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
        End Function
        ''' <summary>May sit to raise the mark: the best earlier sitting passed with a D.</summary>
        Public Function Thi_nang_diem_SauLan1(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Boolean
            Return Lan_truoc_co_chu(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu, "D")
        End Function
        ''' <summary>
        ''' Must retake the course: barred from the exam (K) with no pass, or So_lan_thi_lai scored
        ''' sittings all failed.
        ''' </summary>
        Public Function Hoc_lai(ByVal So_lan_thi_lai As Double) As Boolean
            Dim So_lan As Integer = 0
            Dim Cam_thi As Boolean = False
            For i As Integer = 0 To dsDiemThi.Count - 1
                If dsDiemThi(i).Diem_chu.Trim <> "" AndAlso Not Truot(dsDiemThi(i).Diem_chu) Then Return False
                If dsDiemThi(i).Ghi_chu.Trim.ToUpper = "K" Then Cam_thi = True
                If dsDiemThi(i).Diem_chu.Trim <> "" Then So_lan += 1
            Next
            Return Cam_thi OrElse (So_lan > 0 AndAlso So_lan >= So_lan_thi_lai)
        End Function
        ''' <summary>Certificate subjects: So_lan_thi_lai scored sittings, all below 5.</summary>
        Public Function Hoc_lai_monchungchi(ByVal So_lan_thi_lai As Double) As Boolean
            Dim So_lan As Integer = 0
            For i As Integer = 0 To dsDiemThi.Count - 1
                If dsDiemThi(i).TBCMH >= 5 Then Return False
                If dsDiemThi(i).TBCMH >= 0 Then So_lan += 1
            Next
            Return So_lan > 0 AndAlso So_lan >= So_lan_thi_lai
        End Function
        ''' <summary>A sitting of the term is noted X (barred).</summary>
        Public Function GhiChu_X(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            Return dsDiemThi.Co_ghi_chu("X", Hoc_ky, Nam_hoc)
        End Function
        ''' <summary>A sitting of the term is noted I (postponed).</summary>
        Public Function GhiChu_I(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            Return dsDiemThi.Co_ghi_chu("I", Hoc_ky, Nam_hoc)
        End Function
        ''' <summary>A sitting of any term is noted R (mark carried over).</summary>
        Public ReadOnly Property GhiChu_R As Boolean
            Get
                Return dsDiemThi.Co_ghi_chu("R", 0, "")
            End Get
        End Property
    End Class
End Namespace
