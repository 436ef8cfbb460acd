Namespace Objects
    ''' <summary>
    ''' One exam sitting of a grade record, and the list of its sittings. A term is chosen by
    ''' (Hoc_ky, Nam_hoc); Hoc_ky 0 and Nam_hoc "" match any term and year. Scores of -1 mean none.
    ''' </summary>
    Public Class TELVILIODiemThi
        ''' <summary>
        ''' Sittings stay in the order they were added. That order decides ties: Lan_max keeps the
        ''' later of equal averages, Lan_min and Diem_chu_Min keep the earlier, and idx_diem_thi
        ''' returns the first match.
        ''' </summary>
        Private mList As New List(Of TELVILIODiemThi)
        Public Property Lan_thi As Integer
        ''' <summary>
        ''' Scores start at -1 and the letter and note start at "", so a blank sitting reads as not
        ''' scored to every getter below.
        ''' </summary>
        Public Property Diem_thi As Double = -1
        Public Property TBCMH As Double = -1
        Public Property Diem_chu As String = ""
        Public Property Diem_so As Double = -1
        Public Property Ghi_chu As String = ""
        Public Property Locked As Integer
        ''' <summary>
        ''' Hoc_ky_thi and Nam_hoc_thi are the fields Trong_ky filters on; they belong to the
        ''' sitting, not to the grade record.
        ''' </summary>
        Public Property Hoc_ky_thi As Integer
        Public Property Nam_hoc_thi As String = ""
        Public Property Ky_phu As Boolean
        Public Property Ky_dang_ky As Integer
        Public Property So_bao_danh As String = ""
        Public Property So_phach As String = ""

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Sub Add(ByVal item As TELVILIODiemThi)
            mList.Add(item)
        End Sub
        ''' <summary>
        ''' Throws ArgumentOutOfRangeException for an idx outside 0 to Count - 1.
        ''' </summary>
        Default Public ReadOnly Property TELVILIODiemThi(ByVal idx As Integer) As TELVILIODiemThi
            Get
                Return mList(idx)
            End Get
        End Property

        ''' <summary>
        ''' Ky_phu is not checked here; callers that need it add the test themselves. Example:
        ''' Hoc_ky 2 with Nam_hoc "" matches term 2 of any year, and 0 with "" matches every
        ''' sitting.
        ''' </summary>
        Private Shared Function Trong_ky(ByVal x As TELVILIODiemThi, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            Return (Hoc_ky = 0 OrElse x.Hoc_ky_thi = Hoc_ky) AndAlso (Nam_hoc = "" OrElse x.Nam_hoc_thi = Nam_hoc)
        End Function
        ''' <summary>Position of sitting Lan_thi of a term, -1 when absent.</summary>
        Public Function idx_diem_thi(ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Integer
            ' FindIndex stops at the first match, so a second entry with the same term, Lan_thi
            ' and Ky_phu is never found here.
            Return mList.FindIndex(Function(x) Trong_ky(x, Hoc_ky_thi, Nam_hoc_thi) AndAlso x.Lan_thi = Lan_thi AndAlso x.Ky_phu = Ky_phu)
        End Function
        Private Function Lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As TELVILIODiemThi
            ' When the sitting is missing, a new blank sitting is returned and not added to the
            ' list, so the getters that use it give -1 or "" instead of failing.
            Dim i As Integer = idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
            Return If(i >= 0, mList(i), New TELVILIODiemThi)
        End Function
        ''' <summary>
        ''' The best sitting of a term (highest TBCMH, the later one on a tie) among sittings up to
        ''' Lan_max (0 = all); an empty sitting when there is none.
        ''' </summary>
        Friend Function Lan_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Lan_toi_da As Integer = 0) As TELVILIODiemThi
            ' Ky_phu is not filtered, so main and supplementary sittings compete. Example: with
            ' averages 6.0 at Lan 1 and 6.0 at Lan 2, the >= picks Lan 2. With Lan_toi_da 2, a Lan
            ' 3 sitting is skipped. When every sitting in range is unscored, one of those -1
            ' sittings is still returned.
            Dim kq As TELVILIODiemThi = Nothing
            For Each x As TELVILIODiemThi In mList
                If Trong_ky(x, Hoc_ky, Nam_hoc) AndAlso (Lan_toi_da = 0 OrElse x.Lan_thi <= Lan_toi_da) Then
                    If kq Is Nothing OrElse x.TBCMH >= kq.TBCMH Then kq = x
                End If
            Next
            ' If(kq, ...) returns kq unless it is Nothing.
            Return If(kq, New TELVILIODiemThi)
        End Function
        ''' <summary>The lowest scored sitting of all terms (the first sitting when none is scored).</summary>
        Private Function Lan_min() As TELVILIODiemThi
            Dim kq As TELVILIODiemThi = Nothing
            For Each x As TELVILIODiemThi In mList
                ' The first entry is taken at once. After that, a scored sitting replaces an
                ' unscored one, and a lower score replaces a higher one; unscored sittings never
                ' replace anything. Example: averages -1, 7, 4 end on 4.
                If kq Is Nothing OrElse (x.TBCMH >= 0 AndAlso (kq.TBCMH < 0 OrElse x.TBCMH < kq.TBCMH)) Then kq = x
            Next
            Return If(kq, New TELVILIODiemThi)
        End Function
        ''' <summary>The sittings of a term held before sitting Lan_thi.</summary>
        Friend Function Cac_lan_truoc(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As List(Of TELVILIODiemThi)
            ' The comparison is strict, and Ky_phu must match. Example: Lan_thi 3 gives sittings 1
            ' and 2 of the term, and Lan_thi 1 gives an empty list. TELVILIODiem's resit rules
            ' build on this.
            Return mList.FindAll(Function(x) Trong_ky(x, Hoc_ky, Nam_hoc) AndAlso x.Lan_thi < Lan_thi AndAlso x.Ky_phu = Ky_phu)
        End Function
        Friend Function Co_ghi_chu(ByVal Ghi_chu As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Boolean
            ' The argument is compared as given with a trimmed, upper-cased note, so it must
            ' already be upper case, as "X", "I" and "R" are in TELVILIODiem.
            Return mList.Exists(Function(x) Trong_ky(x, Hoc_ky, Nam_hoc) AndAlso x.Ghi_chu.Trim.ToUpper = Ghi_chu)
        End Function

        ''' <summary>
        ''' Hoc_ky comes first here, while the getters below take Lan_thi first; callers that pass
        ''' positional arguments must follow each signature.
        ''' </summary>
        Public Function Diem_thi_lan(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, Optional ByVal Ky_phu As Boolean = False) As Double
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).Diem_thi
        End Function
        Public Function Diem_chu_lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_phu As Boolean = False) As String
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).Diem_chu
        End Function
        Public Function Diem_so_lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_phu As Boolean = False) As Double
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).Diem_so
        End Function
        Public Function TBCMH_lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_phu As Boolean = False) As Double
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).TBCMH
        End Function
        Public Function Ghi_chu_lan(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_phu As Boolean = False) As String
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).Ghi_chu
        End Function
        Public Function Diem_thi_lan_Locked(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Ky_phu As Boolean = False) As Boolean
            ' Any non-zero Locked counts as locked; a missing sitting reads as unlocked.
            Return Lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu).Locked <> 0
        End Function

        ''' <summary>
        ''' The max getters look at every sitting of the term, main and supplementary alike.
        ''' </summary>
        Public Function Diem_chu_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
            Return Lan_max(Hoc_ky, Nam_hoc).Diem_chu
        End Function
        Public Function Diem_so_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return Lan_max(Hoc_ky, Nam_hoc).Diem_so
        End Function
        Public Function TBCMH_max(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return Lan_max(Hoc_ky, Nam_hoc).TBCMH
        End Function
        ''' <summary>
        ''' Same as TBCMH_max, but both arguments may be left out to search every term.
        ''' </summary>
        Public Function TBCMH10_max(Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "") As Double
            Return Lan_max(Hoc_ky, Nam_hoc).TBCMH
        End Function
        ''' <summary>The highest exam score of a term, -1 when none.</summary>
        Public Function Diem_thi_max(ByVal Hoc_ky As Integer, Optional ByVal Nam_hoc As String = "") As Double
            ' Starting from -1 means unscored sittings never raise the result. The highest exam
            ' score may come from a different sitting than the best average.
            Dim kq As Double = -1
            For Each x As TELVILIODiemThi In mList
                If Trong_ky(x, Hoc_ky, Nam_hoc) AndAlso x.Diem_thi > kq Then kq = x.Diem_thi
            Next
            Return kq
        End Function
        ''' <summary>The letter of the lowest sitting of a term.</summary>
        Public Function Diem_chu_Min(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
            Dim kq As TELVILIODiemThi = Nothing
            For Each x As TELVILIODiemThi In mList
                ' Unlike Lan_min, unscored sittings are not skipped, so a -1 sitting beats any
                ' scored one. Example: 5.5 then -1 gives the letter of the -1 sitting. Equal
                ' averages keep the earlier entry.
                If Trong_ky(x, Hoc_ky, Nam_hoc) AndAlso (kq Is Nothing OrElse x.TBCMH < kq.TBCMH) Then kq = x
            Next
            Return If(kq Is Nothing, "", kq.Diem_chu)
        End Function

        ''' <summary>
        ''' Lan_toi_da caps the sitting number; 0 lifts the cap.
        ''' </summary>
        Public Function Diem_chu_max_TongHop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_toi_da As Integer) As String
            Return Lan_max(Hoc_ky, Nam_hoc, Lan_toi_da).Diem_chu
        End Function
        Public Function TBCMH_max_TongHop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_toi_da As Integer) As Double
            Return Lan_max(Hoc_ky, Nam_hoc, Lan_toi_da).TBCMH
        End Function
        Public Function Diem_so_max_TongHop(ByVal Lan_toi_da As Integer) As Double
            ' Looks across every term and year.
            Return Lan_max(0, "", Lan_toi_da).Diem_so
        End Function
        Public Function TBCMH_min_TongHop() As Double
            ' Each of these three calls Lan_min over all terms.
            Return Lan_min.TBCMH
        End Function
        Public Function Diem_chu_min_TongHop() As String
            Return Lan_min.Diem_chu
        End Function
        Public Function Diem_so_min_TongHop() As Double
            Return Lan_min.Diem_so
        End Function
        ''' <summary>
        ''' Best average of a term; sg and sh come back with the notes of the best sitting and of the
        ''' sittings below it.
        ''' </summary>
        Public Function TBCMH_max_TongHop_ThanhPhanThi(ByRef sg As String, ByRef sh As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            ' sg gets the note of the sitting Lan_max picks, or "" when the term has no sitting.
            Dim kq As TELVILIODiemThi = Lan_max(Hoc_ky, Nam_hoc)
            sg = kq.Ghi_chu
            sh = ""
            Return kq.TBCMH
        End Function
        Public Function TBCMH_max_TongHop_ThanhPhanThi_MonTotNghiep(ByRef sg As String, ByRef sh As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
            Return TBCMH_max_TongHop_ThanhPhanThi(sg, sh, Hoc_ky, Nam_hoc)
        End Function

        ''' <summary>The term of the best sitting of all terms: the term the record counts in.</summary>
        Public Function Hoc_ky_xet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            ' Takes the best sitting over every term and year; with no sittings, the blank sitting
            ' gives 0, and Nam_hoc_xet gives "".
            Return Lan_max(0, "").Hoc_ky_thi
        End Function
        Public Function Nam_hoc_xet(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
            Return Lan_max(0, "").Nam_hoc_thi
        End Function
        ''' <summary>Gives back the term of the best sitting; 0 when there is one, -1 when none.</summary>
        Public Function Diem_TBCMH_max_KyNam(ByRef Hoc_ky As Integer, ByRef Nam_hoc As String) As Integer
            ' Returns before touching the ByRef arguments, so callers keep their own values when
            ' there are no sittings.
            If mList.Count = 0 Then Return -1
            Dim kq As TELVILIODiemThi = Lan_max(0, "")
            Hoc_ky = kq.Hoc_ky_thi
            Nam_hoc = kq.Nam_hoc_thi
            Return 0
        End Function
    End Class
End Namespace
