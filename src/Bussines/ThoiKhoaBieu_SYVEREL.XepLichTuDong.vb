' Automatic timetabling for credit-class sessions. Auto takes the unplaced sessions, first the
' shared-subject ones programme by programme and then all the rest, and hands each to isSchueded.
' isSchueded uses FirstBook for a class with nothing placed yet. Otherwise it uses SecondBook,
' which aims for a weekday spaced evenly from the class's placed days through GetThuDanCach. Both
' searches loosen soft conditions pass by pass and leave lecturer, programme, shift and room to
' Auto_DieuKienCung, and on success Book writes the slot and sets the isXep flag that Auto's
' filters and the clash checks select on. The *_Message variants run similar tests but return a
' reason string, empty when the slot is free.
Imports TELVILIO.DBManager
Imports TELVILIO.Objects

Namespace Bussines
    Partial Public Class ThoiKhoaBieu_SYVEREL

#Region "Tiết học"
        ''' <summary>
        ''' Placed sessions per weekday (Thu, So_luong), with a row for every weekday.
        ''' </summary>
        Private Function LoadSoLuongTheoThu() As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("Thu", GetType(Integer))
            dt.Columns.Add("So_luong", GetType(Integer))
            ' One row is added per weekday from Thu_bat_dau to Thu_ket_thuc, with 0 for a day that
            ' has no placed session, so a caller never meets a missing weekday.
            For thu = Thu_bat_dau To Thu_ket_thuc
                dt.Rows.Add(thu, mlistSuKien.Where(Function(x) x.isXep And x.Thu = thu).Count())
            Next
            Return dt
        End Function
#End Region

#Region "Khóa học, Chuong_trinh, Chuyen_nganh"
        ''' <summary>
        ''' The study shift of each programme (ID_dt, Ca_hoc: 0 morning, 1 afternoon, 2 evening).
        ''' </summary>
        Private Function LoadKhoaHoc_CaHoc() As DataTable
            Return TELVILIOConnect.Connect.SelectTable("SELECT ID_dt, Ca_hoc FROM PLAN_KhoaHoc_CaHoc")
        End Function
#End Region

#Region "Phòng học"
        ''' <summary>
        ''' The rooms registered for each programme (ID_dt, ID_phong).
        ''' </summary>
        Private Function LoadPhongHoc_DaoTao() As DataTable
            ' The ORDER BY gives a stable programme-then-room order to whatever iterates these
            ' rows.
            Return TELVILIOConnect.Connect.SelectTable("SELECT ID_dt, ID_phong FROM PLAN_PhongHoc_DaoTao ORDER BY ID_dt, ID_phong")
        End Function
#End Region

#Region "Lịch thi"
#End Region

#Region "Lịch mượn phòng"
#End Region

        ''' <summary>
        ''' Trả về số sự kiện không xếp được
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Auto() As Integer
            Dim countNotAuto As Integer = 0
            Try
                Dim count_KhongXepDuoc As Integer = 0

                ' Or evaluates all three tests; any one of the lists being missing triggers a full
                ' reload with LoadThoiKhoaBieu_SortByMon before scheduling starts.
                If IsNothing(mlistKhoaHoc) Or IsNothing(mlistID_chuyen_nganh) Or IsNothing(mlistID_chuong_trinh) Then
                    LoadThoiKhoaBieu_SortByMon("0")
                End If

                Dim listLop = bllLopTinChi.GetListLopTinChi()


                ' Each programme ID is collected once across all credit classes, since a class
                ' taught to several programmes lists more than one ID in ID_dts.
                Dim listID_dt As New List(Of Integer)
                For Each lop In listLop
                    For Each ID In lop.ID_dts
                        If (Not listID_dt.Contains(ID)) Then
                            listID_dt.Add(ID)
                        End If
                    Next
                Next

                ' First pass: shared-subject sessions, grouped by programme and then class. A
                ' class in several programmes comes up once per programme, but once its sessions
                ' are booked isXep is True, so later visits skip them.
                For Each ID_dt In listID_dt
                    Dim listLopTinChi = bllLopTinChi.GetListLopTinChi(ID_dt)

                    For Each lop In listLopTinChi
                        '1.Lấy danh sách sự kiện của lớp
                        Dim listSuKienCuaLop = mlistSuKien.Where(Function(x) x.ID_lop = lop.ID).ToList()
                        '2.Xếp cho từng sự kiện
                        For Each sk In listSuKienCuaLop
                            If (sk.isXep = False And sk.isMonChung = True) Then
                                countNotAuto += 1

                                ' The placed list is rebuilt for each session, so sessions booked
                                ' earlier in this loop count toward the spacing SecondBook works
                                ' out; the total passed is every session of the class, placed or
                                ' not.
                                If (Not isSchueded(sk, listSuKienCuaLop.Count, listSuKienCuaLop.Where(Function(x) x.isXep = True).ToList())) Then
                                    count_KhongXepDuoc += 1
                                End If
                            End If

                        Next
                    Next
                Next

                ' Second pass: every session still unplaced, including shared-subject ones the
                ' first pass could not book, is retried.
                For Each sk In mlistSuKien
                    If sk.isXep = False Then
                        countNotAuto += 1

                        ' Built from mlistSuKien at the moment of each session, so bookings made
                        ' earlier, in either pass, are seen.
                        Dim listSuKienCuaLop = mlistSuKien.Where(Function(x) x.ID_lop = sk.ID_lop).ToList()
                        If (Not isSchueded(sk, listSuKienCuaLop.Count, listSuKienCuaLop.Where(Function(x) x.isXep = True).ToList())) Then
                            count_KhongXepDuoc += 1
                        End If


                    End If
                Next

                Return count_KhongXepDuoc
            Catch ex As Exception
                ' Throw without an argument rethrows the same exception with its original stack
                ' trace.
                Throw
            End Try
        End Function

        Public Function isSchueded(sk As Su_kienModel, tongSuKienCuaLop As Integer, Optional ByVal listSuKienDaXep As List(Of Su_kienModel) = Nothing) As Boolean
            ' When left out, the list defaults to every session of the class, placed or not, so
            ' any class with sessions goes to SecondBook; Auto always passes only the placed ones.
            If (IsNothing(listSuKienDaXep)) Then
                listSuKienDaXep = mlistSuKien.Where(Function(x) x.ID_lop = sk.ID_lop).ToList()
            End If
            ' An empty list means the class has nothing placed, so FirstBook searches freely;
            ' otherwise SecondBook spaces this session from the days already used.
            If (listSuKienDaXep.Count = 0) Then
                Dim Buoi = FirstBook(sk)
                If (Not IsNothing(Buoi)) Then
                    ' Final bound: the session must end by Tiet_ket_thuc. Starting at period 10
                    ' with So_tiet 3 it runs to 12, so it is refused if Tiet_ket_thuc were 11; a
                    ' refused slot falls through to False with no further search.
                    If (sk.So_tiet + Buoi.tiet - 1 > Tiet_ket_thuc) Then

                    Else
                        Book(sk, Buoi)
                        Return True
                    End If
                End If
            Else
                Dim buoiHoc = SecondBook(sk, tongSuKienCuaLop, listSuKienDaXep)
                If (Not IsNothing(buoiHoc)) Then
                    If (sk.So_tiet + buoiHoc.tiet - 1 > Tiet_ket_thuc) Then

                    Else
                        Book(sk, buoiHoc)
                        Return True
                    End If
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' Copies weekday, period and room into the session, resolves the room name through
        ''' bllPhongHoc, and sets isXep before SetLichHoc runs.
        ''' </summary>
        Public Sub Book(sk As Su_kienModel, buoi_hoc As Buoi_hoc)
            sk.Thu = buoi_hoc.thu
            sk.Tiet = buoi_hoc.tiet
            sk.ID_phong = buoi_hoc.id_phong
            sk.So_phong = bllPhongHoc.Tim_Ten_phong(sk.ID_phong)
            sk.isXep = True
            sk.SetLichHoc()
        End Sub


        ''' <summary>
        ''' Four passes, each dropping one soft condition: the first also needs isSoLuongMinOK, the
        ''' second drops it, the third drops isKhoaHocHocLaiOK and the fourth keeps only isTietOK.
        ''' The first slot found wins.
        ''' </summary>
        Public Function FirstBook(sk As Su_kienModel) As Buoi_hoc
            Try
                ' Period is the outer loop, so an earlier period on any weekday beats a later
                ' period on an earlier weekday; periods after Tiet_ket_thuc_chieu are never tried.
                For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet) Then
                        For thu = Thu_bat_dau To Thu_ket_thuc

                            If isLienNhau(sk, sk.ID_cb, thu, tiet) Then
                                If isKhoaHocHocLaiOK(sk, thu, tiet) Then
                                    If isSoLuongMinOK(thu) Then
                                        Dim buoiHoc = Auto_DieuKienCung(sk, thu, tiet)
                                        If (Not IsNothing(buoiHoc)) Then
                                            Return buoiHoc
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next


                ' Second pass: as above without the per-day count condition.
                For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet) Then

                        For thu = Thu_bat_dau To Thu_ket_thuc
                            If isLienNhau(sk, sk.ID_cb, thu, tiet) Then
                                If isKhoaHocHocLaiOK(sk, thu, tiet) Then
                                    Dim buoiHoc = Auto_DieuKienCung(sk, thu, tiet)
                                    If (Not IsNothing(buoiHoc)) Then
                                        Return buoiHoc
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next


                ' Third pass: only period fit and isLienNhau remain.
                For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet) Then

                        For thu = Thu_bat_dau To Thu_ket_thuc
                            If isLienNhau(sk, sk.ID_cb, thu, tiet) Then
                                Dim buoiHoc = Auto_DieuKienCung(sk, thu, tiet)
                                If (Not IsNothing(buoiHoc)) Then
                                    Return buoiHoc
                                End If
                            End If
                        Next
                    End If
                Next

                ' Last pass: only the period must fit its block.
                For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                    If isTietOK(sk, tiet) Then

                        For thu = Thu_bat_dau To Thu_ket_thuc
                            Dim buoiHoc = Auto_DieuKienCung(sk, thu, tiet)
                            If (Not IsNothing(buoiHoc)) Then
                                Return buoiHoc
                            End If
                        Next
                    End If
                Next


                Return Nothing
            Catch ex As Exception
                ' Any exception during the search yields Nothing, which isSchueded treats as no
                ' slot found.
                FirstBook = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Searches only the weekday GetThuDanCach returns; if that is -1, or no period on it
        ''' works, Nothing is returned and no other weekday is tried.
        ''' </summary>
        Public Function SecondBook(sk As Su_kienModel, tongSuKien As Integer, Optional ByVal listSuKienDaXep As List(Of Su_kienModel) = Nothing) As Buoi_hoc

            Try
                If (IsNothing(listSuKienDaXep)) Then
                    listSuKienDaXep = mlistSuKien.Where(Function(x) x.ID_lop = sk.ID_lop).ToList()
                End If
                Dim thuDanhCach = GetThuDanCach(tongSuKien, listSuKienDaXep)
                If (thuDanhCach > -1) Then
                    ' Finds any session of the same subject and term with Thu on that weekday and
                    ' reuses its room; this first attempt checks lecturer, programme and room
                    ' only, not isTietOK or isKhoaHoc_CaHocOK.
                    Dim suKien = mlistSuKien.Where(Function(x) x.ID_mon = sk.ID_mon And x.Hoc_ky = sk.Hoc_ky And x.Thu = thuDanhCach).FirstOrDefault()
                    If (Not IsNothing(suKien)) Then
                        For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                            Dim phong_id = suKien.ID_phong
                            If Not isGiaoVienOK(sk, sk.ID_cb, thuDanhCach, tiet) Then
                                Continue For
                            End If
                            If Not isChuongTrinhDaoTaoOK(sk, thuDanhCach, tiet) Then
                                Continue For
                            End If
                            If Not isPhongHocOK(sk, phong_id, thuDanhCach, tiet) Then
                                Continue For
                            End If
                            Return New Buoi_hoc(thuDanhCach, tiet, phong_id, 0)
                        Next
                    End If

                    ' Then the usual search on that weekday with the soft conditions, and after
                    ' that with only isTietOK.
                    For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                        If isTietOK(sk, tiet) Then
                            If isLienNhau(sk, sk.ID_cb, thuDanhCach, tiet) Then
                                If isKhoaHocHocLaiOK(sk, thuDanhCach, tiet) Then
                                    Dim buoiHoc = Auto_DieuKienCung(sk, thuDanhCach, tiet)
                                    If (Not IsNothing(buoiHoc)) Then
                                        Return buoiHoc
                                    End If
                                End If
                            End If
                        End If
                    Next

                    For tiet = Tiet_bat_dau To Tiet_ket_thuc_chieu
                        If isTietOK(sk, tiet) Then
                            Dim buoiHoc As Buoi_hoc
                            buoiHoc = Auto_DieuKienCung(sk, thuDanhCach, tiet)
                            If (Not IsNothing(buoiHoc)) Then
                                Return buoiHoc
                            End If
                        End If
                    Next

                End If
                Return Nothing
            Catch ex As Exception
                ' Any exception during the search yields Nothing.
                SecondBook = Nothing
            End Try

        End Function

        ''' <summary>
        ''' The target gap is the number of weekdays divided by the class's total sessions. The
        ''' first weekday whose distances to the placed days around it equal the gap is returned,
        ''' else the first within a widening tolerance, else -1.
        ''' </summary>
        Public Function GetThuDanCach(tongSuKien As Integer, listSuKienDaXep As List(Of Su_kienModel)) As Integer
            Dim listThuDaXep = (From x In listSuKienDaXep Order By x.Thu).Select(Function(x) x.Thu).ToList()
            ' The / operator divides as floating point, and the result is rounded half to even
            ' into Integer: six weekdays over two sessions give 3, over four give 1.5 which
            ' becomes 2. A tongSuKien of 0 makes the conversion overflow.
            Dim soNgayDanCach As Integer = (Thu_ket_thuc - Thu_bat_dau + 1) / tongSuKien
            ' With exactly one placed day the answer is AddThu of that day and the gap; with none,
            ' the search below runs with min and max at the week's ends.
            If (listThuDaXep.Count = 1) Then
                Return AddThu(listThuDaXep(0), soNgayDanCach)
            Else
                For thu = Thu_bat_dau To Thu_ket_thuc
                    Dim min = Thu_bat_dau
                    Dim max = Thu_ket_thuc

                    ' min and max are the placed days around thu: before the first placed day
                    ' they are the first weekday and that day, after the last one that day and
                    ' the last weekday.
                    For i = 0 To listThuDaXep.Count - 1
                        If (i = 0 AndAlso thu < listThuDaXep(i)) Then
                            max = listThuDaXep(i)
                            Exit For
                        ElseIf (i = listThuDaXep.Count - 1 AndAlso thu >= listThuDaXep(i)) Then
                            min = listThuDaXep(i)
                            Exit For
                        Else
                            If (listThuDaXep(i) <= thu AndAlso i < listThuDaXep.Count - 1 AndAlso listThuDaXep(i + 1) > thu) Then
                                min = listThuDaXep(i)
                                max = listThuDaXep(i + 1)
                            End If
                        End If
                    Next
                    ' Example with placed days 2 and 6 and a gap of 2: weekday 4 has min 2 and max
                    ' 6, both distances are 2, so 4 is returned.
                    Dim soNgayCuaKhoangCach As Integer = 0
                    soNgayCuaKhoangCach = thu - min
                    If (Not soNgayCuaKhoangCach = soNgayDanCach) Then
                        Continue For
                    End If
                    soNgayCuaKhoangCach = max - thu
                    If (Not soNgayCuaKhoangCach = soNgayDanCach) Then
                        Continue For
                    End If
                    Return thu
                Next
                ' With a gap of 1 or less this loop does not run and -1 follows. Example with
                ' placed days 2 and 5 and a gap of 2: no day matches exactly, but at tolerance 1
                ' weekday 3 has distances 1 and 2, both within 1 to 3, so 3 is returned.
                For soBuoiChenhLech = 1 To soNgayDanCach - 1

                    For thu = Thu_bat_dau To Thu_ket_thuc
                        Dim min = Thu_bat_dau
                        Dim max = Thu_ket_thuc

                        For i = 0 To listThuDaXep.Count - 1
                            If (i = 0 AndAlso thu < listThuDaXep(i)) Then
                                max = listThuDaXep(i)
                                Exit For
                            ElseIf (i = listThuDaXep.Count - 1 AndAlso thu >= listThuDaXep(i)) Then
                                min = listThuDaXep(i)
                                Exit For
                            Else
                                If (listThuDaXep(i) <= thu AndAlso i < listThuDaXep.Count - 1 AndAlso listThuDaXep(i + 1) > thu) Then
                                    min = listThuDaXep(i)
                                    max = listThuDaXep(i + 1)
                                End If
                            End If
                        Next
                        Dim soNgayCuaKhoangCach As Integer = 0
                        ' Failing that, a weekday qualifies when it lies within soBuoiChenhLech of the
                        ' gap from both min and max, the nearest first.
                        soNgayCuaKhoangCach = thu - min
                        If (soNgayCuaKhoangCach < soNgayDanCach - soBuoiChenhLech) Then
                            Continue For
                        End If
                        soNgayCuaKhoangCach = max - thu
                        If (soNgayCuaKhoangCach < soNgayDanCach - soBuoiChenhLech) Then
                            Continue For
                        End If
                        soNgayCuaKhoangCach = thu - min
                        If (soNgayCuaKhoangCach > soNgayDanCach + soBuoiChenhLech) Then
                            Continue For
                        End If
                        soNgayCuaKhoangCach = max - thu
                        If (soNgayCuaKhoangCach > soNgayDanCach + soBuoiChenhLech) Then
                            Continue For
                        End If
                        Return thu
                    Next
                Next
                Return -1
            End If
        End Function


        ''' <summary>
        ''' Checks the hard conditions for one weekday and period: lecturer, programme and study
        ''' shift. It then returns the first free room, looking first among rooms registered to the
        ''' session's programmes and then among all other rooms.
        ''' </summary>
        Public Function Auto_DieuKienCung(sk As Su_kienModel, thu As Integer, tiet As Integer) As Buoi_hoc
            ' Starting the list with -1 keeps the IN clause valid when ID_dts is empty.
            Dim dsID_dt As String = "-1"
            For Each ID In sk.ID_dts
                dsID_dt = dsID_dt & "," & ID
            Next
            ' The filter is set on the table's shared DefaultView, so it stays in force after this
            ' call; ToTable copies the filtered rows for the fallback lookup.
            Dim mTable_Phong = mdtCheckPhongHoc_DaoTao.DefaultView
            mTable_Phong.RowFilter = "ID_dt IN (" & dsID_dt & ")"
            Dim mTmp_Table_Phong As DataTable = mTable_Phong.ToTable()


            If Not isGiaoVienOK(sk, sk.ID_cb, thu, tiet) Then
                Return Nothing
            End If

            If Not isChuongTrinhDaoTaoOK(sk, thu, tiet) Then
                Return Nothing
            End If

            If Not isKhoaHoc_CaHocOK(sk.ID_dts, tiet) Then
                Return Nothing
            End If

            ' Registered rooms are tried in view order, and the first one isPhongHocOK accepts is
            ' returned, with no capacity check.
            For j = 0 To mTable_Phong.Count - 1

                Dim ID_phong As Integer = CInt(mTable_Phong(j)("ID_phong"))

                If (Not isPhongHocOK(sk, ID_phong, thu, tiet)) Then
                    Continue For
                End If

                Return New Buoi_hoc(thu, tiet, ID_phong, 0)
            Next

            If Not isGiaoVienOK(sk, sk.ID_cb, thu, tiet) Then
                Return Nothing
            End If

            If Not isChuongTrinhDaoTaoOK(sk, thu, tiet) Then
                Return Nothing
            End If

            If Not isKhoaHoc_CaHocOK(sk.ID_dts, tiet) Then
                Return Nothing
            End If

            ' Fallback: every room in bllPhongHoc that is not registered to these programmes, in
            ' bllPhongHoc's own order.
            For i = 0 To bllPhongHoc.Count - 1

                Dim ID_phong = 0
                ID_phong = bllPhongHoc(i).ID_phong
                If mTmp_Table_Phong.Select("ID_phong='" & ID_phong & "'").Length = 0 Then
                    If Not isPhongHocOK(sk, ID_phong, thu, tiet) Then
                        Continue For
                    End If

                    Return New Buoi_hoc(thu, tiet, ID_phong, 0)
                End If
            Next
            Return Nothing

        End Function


#Region "Check Điều Kiện"

#Region "Check tiết"

        ''' <summary>
        ''' A session must end inside the block it starts in. If the morning ended at period 5, a
        ''' 3-period session starting at 4 would run to 6 and be refused. A start after
        ''' Tiet_ket_thuc meets no branch and returns True.
        ''' </summary>
        Public Function isTietOK(sk As Su_kienModel, tiet As Integer) As Boolean


            If tiet <= Tiet_ket_thuc_sang Then
                If sk.So_tiet + tiet - 1 > Tiet_ket_thuc_sang Then
                    Return False
                End If
            End If
            If tiet > Tiet_ket_thuc_sang And tiet <= Tiet_ket_thuc_chieu Then
                If (sk.So_tiet + tiet - 1 > Tiet_ket_thuc_chieu) Then
                    Return False
                End If
            End If

            If tiet > Tiet_ket_thuc_chieu And tiet <= Tiet_ket_thuc Then
                If (sk.So_tiet + tiet - 1 > Tiet_ket_thuc) Then
                    Return False
                End If
            End If

            Return True
        End Function
#End Region

#Region "Check phòng học"

        ''' <summary>
        ''' This Boolean check is the one the search uses. It rejects IDs of 0 or below, clashes
        ''' with placed sessions (weeks are not compared), exams in the room and, when asked, a
        ''' class larger than the room.
        ''' </summary>
        Public Function isPhongHocOK(sk As Su_kienModel, ID_phong As Integer, thu As Integer, tiet As Integer, Optional checkSucChua As Boolean = False) As Boolean

            If ID_phong <= 0 Then
                Return False
            End If

            ' A clash is counted when a placed session meets any period of tiet through
            ' tiet + So_tiet - 1.
            Dim listSuKienTrung = listSuKien.Where(Function(x) x.isXep = True And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.ID_phong = ID_phong).ToList()

            If (listSuKienTrung.Count > 0) Then
                Return False
            End If

            ' Exams count when their date lies between the session's Tu_ngay and Den_ngay on the
            ' same weekday. The period bound is So_tiet + tiet, one past the last period, so with
            ' tiet 1 and So_tiet 3 an exam starting at 4 still clashes. mdtLichThi must be loaded,
            ' as it is used without a null test.
            Dim mRow = mdtLichThi.Select(String.Format("ID_phong = {0} AND Thu = {1} AND Ngay_thi >= #{2}# AND Ngay_thi <= #{3}# AND Tu_tiet <= {4} AND Den_tiet >= {5}", ID_phong, thu, sk.Tu_ngay.ToString("MM-dd-yyyy"), sk.Den_ngay.ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))

            If (mRow.Count > 0) Then
                Return False
            End If

            If checkSucChua Then
                Dim SoSinhVienDuKien As Integer = -1
                Dim currentLop = bllLopTinChi.GetListLopTinChi().Where(Function(x) x.ID = sk.ID_lop).FirstOrDefault()
                If (Not IsNothing(currentLop)) Then
                    SoSinhVienDuKien = currentLop.So_sv
                End If
                Dim sucChua = bllPhongHoc.Item(bllPhongHoc.Tim_chi_so(ID_phong)).Suc_chua
                ' Capacity only rejects when both numbers are known: the class was found (not -1)
                ' and the room lists a capacity above 0.
                If SoSinhVienDuKien > -1 And sucChua > 0 And sucChua < SoSinhVienDuKien Then

                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Unlike isPhongHocOK, this ignores isXep and adds a week test: a session counts only if
        ''' its Tu_tuan to Den_tuan range meets the given weeks.
        ''' </summary>
        Private Function isPhongHocOK_ByThuTiet(ID_phong As Integer, Thu As Integer, Tiet As Integer, So_tiet As Integer, Tu_tuan As Integer, Den_tuan As Integer) As Boolean
            Dim listSuKienTrung = listSuKien.Where(Function(x) x.Thu = Thu And x.Tiet <= Tiet + So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= Tiet And x.Tu_tuan <= Den_tuan And x.Den_tuan >= Tu_tuan And x.ID_phong = ID_phong).ToList()

            If (listSuKienTrung.Count > 0) Then
                Return False
            End If
            Return True
        End Function

        Public Function isPhongHocOK_Message(sk As Su_kienModel, ID_phong As Integer, thu As Integer, tiet As Integer, mTu_tuan As Integer,
                                             mDen_tuan As Integer, Optional checkSucChua As Boolean = True) As String
            ' _khTuan indexed by the first week gives the start date and GetDenNgay of the last
            ' week the end date, which the date overload then uses.
            Dim mTu_ngay = _khTuan(mTu_tuan)
            Dim mDen_ngay = _khTuan.GetDenNgay(mDen_tuan)

            Return isPhongHocOK_Message(sk, ID_phong, thu, tiet, mTu_ngay, mDen_ngay, checkSucChua)
        End Function

        ''' <summary>
        ''' Returns the reason from the first check that fails, in the order written, or
        ''' String.Empty when none applies; only the earliest failure is reported.
        ''' </summary>
        Public Function isPhongHocOK_Message(sk As Su_kienModel, ID_phong As Integer, thu As Integer, tiet As Integer, mTu_ngay As Date,
                                             mDen_ngay As Date, Optional checkSucChua As Boolean = True) As String

            ' Unlike isPhongHocOK, this does not require isXep, so any session on this
            ' weekday meeting these periods counts.
            Dim listSuKienTrung = listSuKien.Where(Function(x) x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.ID_phong = ID_phong).ToList()

            If (listSuKienTrung.Count > 0) Then
                Return "Trùng lịch phòng với lớp khác"
            End If
            If Not IsNothing(mdtLichThi) Then
                Dim mRow = mdtLichThi.Select(String.Format("ID_phong = {0} AND Thu = {1} AND Ngay_thi >= #{2}# AND Ngay_thi <= #{3}# AND Tu_tiet <= {4} AND Den_tiet >= {5}", ID_phong, thu, mTu_ngay.ToString("MM-dd-yyyy"), mDen_ngay.ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))
                If (mRow.Count > 0) Then
                    Return "Trùng lịch với lịch thi"
                End If
            End If
            If Not IsNothing(mdtLichMuonPhong) Then
                ' A booking overlaps when its borrow-to-return dates meet mTu_ngay..mDen_ngay
                ' and its periods meet tiet through tiet + So_tiet.
                Dim mRow = mdtLichMuonPhong.Select(String.Format("ID_phong = {0} AND Thu = {1} AND Ngay_tra >= #{2}# AND Ngay_muon <= #{3}# AND Tiet_bat_dau <= {4} AND Tiet_ket_thuc >= {5}", ID_phong, thu, mTu_ngay.ToString("MM-dd-yyyy"), mDen_ngay.ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))
                If (mRow.Count > 0) Then
                    Return "Trùng lịch với lịch mượn phòng"
                End If
            End If

            ' Unlike isPhongHocOK, capacity is checked by default and a capacity of 0 is not
            ' skipped, so such a room fails any known class of one or more students.
            If checkSucChua Then
                Dim SoSinhVienDuKien As Integer = -1
                Dim currentLop = bllLopTinChi.GetListLopTinChi().Where(Function(x) x.ID = sk.ID_lop).FirstOrDefault()
                If (Not IsNothing(currentLop)) Then
                    SoSinhVienDuKien = currentLop.So_sv
                End If
                Dim sucChua = bllPhongHoc.Item(bllPhongHoc.Tim_chi_so(ID_phong)).Suc_chua
                If SoSinhVienDuKien > -1 And sucChua < SoSinhVienDuKien Then

                    Return "Sức chứa không đủ số sinh viên dự kiến"
                End If
            End If
            'KIểm tra theo phạm vi vật lý bận của phòng: VP,...
            If misChoPhepKiemTraTrungLichTheoPhamViBanPhong Then
                If DictionPhongBan.ContainsKey(ID_phong) Then
                    Dim listPhamViBan As New List(Of ThamSoPhamVi)
                    listPhamViBan = DictionPhongBan.Item(ID_phong)
                    ' Busy ranges match on exact weekday and start period only, among the
                    ' (Thu, Tiet) pairs each range lists.
                    If (listPhamViBan.Any(Function(x) Not IsNothing(x.liPham_vi) AndAlso x.liPham_vi.Any(Function(y) y.Thu = thu And y.Tiet = tiet))) Then
                        Return "Phòng đã đăng ký phạm vi bận tại thời điểm này"
                    End If
                End If
            End If
            ' When the subject has rows in the room-constraint table, the room must be one of
            ' their ID_phong_hoc values; a subject with no rows may use any room.
            If misChoPhepKiemTraTheoPhamViPhongHocMonHoc Then
                If Not IsNothing(mdtRangBuocPhongHocMonHoc) Then
                    Dim mRow = mdtRangBuocPhongHocMonHoc.Select("ID_mon = " & sk.ID_mon)
                    If (mRow.Length > 0) Then
                        If Not (mRow.Any(Function(x) x("ID_phong_hoc") = ID_phong)) Then
                            Return "Môn học này không đăng ký phạm vi xếp cho phòng học này"
                        End If
                    End If
                End If
            End If

            Return String.Empty
        End Function

#End Region

#Region "Check giáo viên"
        Public Function isGiaoVienOK(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer) As Boolean
            ' ID_cb is compared as a number; 0 or below, or no lecturer at all, lets the slot pass.
            If Val(ID_cb) <= 0 Then
                Return True
            End If
            ' Clashes compare ID_cb with ID_cb_truong_bo_mon of placed sessions on the same
            ' weekday whose periods overlap; weeks are not compared.
            Dim listSuKienTrung = listSuKien.Where(Function(x) x.isXep = True And x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.ID_cb_truong_bo_mon = ID_cb).ToList()

            If (listSuKienTrung.Count > 0) Then
                Return False
            End If


            ' The lecturer is also busy when named as either invigilator of an exam on that
            ' weekday within the session's dates, using the same one-past-the-end period bound as
            ' the room check.
            Dim mRow = mdtLichThi.Select(String.Format("(ID_cb_coi_thi1 = '{0}' OR ID_cb_coi_thi2 = '{0}') AND Thu = {1} AND Ngay_thi >= #{2}# AND Ngay_thi <= #{3}# AND Tu_tiet <= {4} AND Den_tiet >= {5}", ID_cb, thu, sk.Tu_ngay.ToString("MM-dd-yyyy"), sk.Den_ngay.ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))
            If (mRow.Count > 0) Then
                Return False
            End If


            Return True
        End Function

        ''' <summary>
        ''' This message form has no Val guard and counts all sessions, placed or not, and it takes
        ''' the exam date range from week numbers through _khTuan instead of from the session's
        ''' dates.
        ''' </summary>
        Public Function isGiaoVienOK_Message(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer, mTu_tuan As Integer,
                                             mDen_tuan As Integer) As String

            Dim listSuKienTrung = listSuKien.Where(Function(x) x.Thu = thu And x.Tiet <= tiet + sk.So_tiet - 1 And x.Tiet + x.So_tiet - 1 >= tiet And x.ID_cb_truong_bo_mon = ID_cb).ToList()

            If (listSuKienTrung.Count > 0) Then
                Return "Trùng lịch giáo viên"
            End If


            Dim mRow = mdtLichThi.Select(String.Format("(ID_cb_coi_thi1 = '{0}' OR ID_cb_coi_thi2 = '{0}') AND Thu = {1} AND Ngay_thi >= #{2}# AND Ngay_thi <= #{3}# AND Tu_tiet <= {4} AND Den_tiet >= {5}", ID_cb, thu, _khTuan(mTu_tuan).ToString("MM-dd-yyyy"), _khTuan.GetDenNgay(mDen_tuan).ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))
            If (mRow.Count > 0) Then
                Return "Trùng lịch giáo viên với lịch thi"
            End If


            Return String.Empty
        End Function
#End Region


#End Region

    End Class
End Namespace
