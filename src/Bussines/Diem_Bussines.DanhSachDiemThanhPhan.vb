' Builds the DataTables behind a grade screen: a per-student table of component scores for one
' subject, lists of score components, a subject list, a letter-grade list and per-class ranking
' counts. DanhSachDiemThanhPhan reads the class-level dsThanhPhanDiem, arrDiem and
' mdtDanhSachSinhVien. It adds one column per checked component and stores a group table in
' dtNhom. Each student's scores are then found through Tim_idx. Group averages are computed, and
' Tinh_TBCBP receives the group view to fill TBCBP. Doc_tham_so_he_thong runs before the
' per-student loop that rounds scores with Lam_tron_TBCMH.
Imports TELVILIO.Utilities
Imports TELVILIO.Data.Structure
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects.DanhMuc
Namespace Bussines
Partial Public Class Diem_Bussines

#Region "Danh sách điểm thành phần của 1 môn học"
	''' <summary>
	''' Hoc_ky, Nam_hoc and Ky_phu choose which stored component score is read for each student.
	''' They are also passed to Tinh_TBCBP. The result is a copy of the student list widened with
	''' score, group and status columns.
	''' </summary>
	Public Function DanhSachDiemThanhPhan(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Check_KDT As Boolean, ByVal Ky_phu As Boolean) As DataTable
		' DataTable.Copy duplicates structure and rows, so the added columns and values stay out
		' of mdtDanhSachSinhVien.
		Dim mdtDanhSachDiemThanhPhan As DataTable = mdtDanhSachSinhVien.Copy
		Dim Diem_Idx, DiemTP_Idx, ID_TP As Integer
		Dim DiemThuc As Double
		' A negative value from Tinh_TBCBP means there is no average, and TBCBP is then written as
		' an empty string.
		Dim DiemBP As Double = -1.0
		' Student rows are filled only when the subject itself is found; otherwise a student with
		' a score record gets no values at all.
		Dim MonHoc_Idx As Integer = Tim_idx(ID_mon)

		'Tìm nhóm
		Dim mdtNhom As New DataTable
		mdtNhom.Columns.Add("Nhom", GetType(Integer))
		mdtNhom.Columns.Add("Ten_nhom", GetType(String))
		mdtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
		mdtNhom.Columns.Add("Ty_le_nhom", GetType(Integer))
		Dim drv As DataView = mdtNhom.DefaultView
		Dim mDanhMuc As New DanhMuc_Bussines

		For i As Integer = 0 To dsThanhPhanDiem.Count - 1
			If dsThanhPhanDiem(i).Checked Then
				' A component whose Ky_hieu already exists as a column, including one from the
				' student list, adds neither a column nor group weight.
				If Not mdtDanhSachDiemThanhPhan.Columns.Contains(dsThanhPhanDiem(i).Ky_hieu) Then
					mdtDanhSachDiemThanhPhan.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
					mdtDanhSachDiemThanhPhan.Columns(dsThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
					'Them nhom
					drv.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
					' A single matching row means the group already exists, so its weight is
					' added. Example: components of group 1 with Ty_le 30 and 70 give
					' Tong_ty_le_nhom 100. A component with Nhom 0 or less never gets a group row.
					If drv.Count = 1 Then
						drv(0).Item("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
						drv(0).Item("Tong_ty_le_nhom") += dsThanhPhanDiem(i).Ty_le
					ElseIf dsThanhPhanDiem(i).Nhom > 0 Then
						Dim dr_nhom As DataRow = mdtNhom.NewRow
						dr_nhom("Nhom") = dsThanhPhanDiem(i).Nhom
						dr_nhom("Ten_nhom") = dsThanhPhanDiem(i).Ten_nhom
						dr_nhom("Tong_ty_le_nhom") = dsThanhPhanDiem(i).Ty_le
						dr_nhom("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
						mdtNhom.Rows.Add(dr_nhom)
						mdtNhom.AcceptChanges()
					End If
				End If
			End If
		Next
		' Publishes the group table to the class; drv remains its DefaultView and is later passed
		' to Tinh_TBCBP.
		dtNhom = mdtNhom
		'Them cot diem cac nhom
		For i As Integer = 0 To dtNhom.Rows.Count - 1
			' For group 1 this adds Nhom1, the rounded group average, ZNhom1, the running sum of
			' score × Ty_le, and ZTy_le_nhom1, the running sum of weights actually found.
			mdtDanhSachDiemThanhPhan.Columns.Add("Nhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
			mdtDanhSachDiemThanhPhan.Columns("Nhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
			mdtDanhSachDiemThanhPhan.Columns.Add("ZNhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
			mdtDanhSachDiemThanhPhan.Columns("ZNhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
			mdtDanhSachDiemThanhPhan.Columns.Add("ZTy_le_nhom" + dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
			mdtDanhSachDiemThanhPhan.Columns("ZTy_le_nhom" + dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
		Next
		Doc_tham_so_he_thong()
		mdtDanhSachDiemThanhPhan.Columns.Add("STT")
		mdtDanhSachDiemThanhPhan.Columns.Add("ID_diem")
		mdtDanhSachDiemThanhPhan.Columns.Add("Locked")
		mdtDanhSachDiemThanhPhan.Columns.Add("Hoc_ky")
		mdtDanhSachDiemThanhPhan.Columns.Add("Nam_hoc")
		mdtDanhSachDiemThanhPhan.Columns.Add("DiemCC", GetType(Double))
		mdtDanhSachDiemThanhPhan.Columns.Add("TBCKT", GetType(Double))
		mdtDanhSachDiemThanhPhan.Columns.Add("TBCBP", GetType(String))
		mdtDanhSachDiemThanhPhan.Columns.Add("Ly_do")
		' Added only when the student list lacks it, so the fee check below sees an empty value
		' instead of failing on a missing column.
		If Not mdtDanhSachDiemThanhPhan.Columns.Contains("ID_bien_lai") Then
			mdtDanhSachDiemThanhPhan.Columns.Add("ID_bien_lai")
		End If
		Dim Diemcc As Boolean
		For i As Integer = mdtDanhSachDiemThanhPhan.Rows.Count - 1 To 0 Step -1
			' Finds this student's score record for the subject in arrDiem. A negative index sends
			' the row to the Else branch, which sets only the reason and Locked.
			Diem_Idx = Tim_idx(mdtDanhSachDiemThanhPhan.Rows(i)("ID_sv"), ID_mon)
			Diemcc = False
			If Diem_Idx >= 0 Then
				If MonHoc_Idx >= 0 Then
					Dim mdsDiem As TELVILIODiem = arrDiem(Diem_Idx)
					Dim Locked As Integer = 0
					mdtDanhSachDiemThanhPhan.Rows(i)("Locked") = 0
					mdtDanhSachDiemThanhPhan.Rows(i)("ID_diem") = mdsDiem.ID_diem
					For j As Integer = 0 To dsThanhPhanDiem.Count - 1
						If dsThanhPhanDiem(j).Checked Then
							' Nhom stays 0 when the component's group has no row, and such
							' components are left out of group sums.
							drv.RowFilter = "Nhom=" & dsThanhPhanDiem(j).Nhom.ToString
							Dim Nhom As Integer = 0
							If drv.Count > 0 Then
								Nhom = drv(0).Item("Nhom")
							End If
							ID_TP = dsThanhPhanDiem(j).ID_thanh_phan
							DiemTP_Idx = mdsDiem.dsDiemThanhPhan.Tim_idx(ID_TP, Hoc_ky, Nam_hoc, Ky_phu)
							If DiemTP_Idx >= 0 Then
								DiemThuc = mdsDiem.dsDiemThanhPhan(DiemTP_Idx).Diem
								' A zero on an attendance component sets the flag that adds the
								' CC=0 text to Ly_do.
								If dsThanhPhanDiem(j).Chuyen_can AndAlso DiemThuc = 0 Then
									Diemcc = True
								End If
								mdtDanhSachDiemThanhPhan.Rows(i)(dsThanhPhanDiem(j).Ky_hieu) = Math.Round(DiemThuc, Lam_tron_TBCMH)
								' Overwritten for every component found, so the row ends up with
								' the Locked value of the last component that has a score.
								Locked = mdsDiem.dsDiemThanhPhan(DiemTP_Idx).Locked
								If Nhom > 0 Then
									' Empty cells count as 0 before adding. Example: scores 8
									' (Ty_le 30) and 6 (Ty_le 70) give ZNhom 240 + 420 = 660 and
									' ZTy_le_nhom 100.
									mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString) = IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString)) + (DiemThuc * dsThanhPhanDiem(j).Ty_le)
									mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString) = IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString)) + dsThanhPhanDiem(j).Ty_le
								End If
							Else
								If Nhom > 0 Then
									' A component with no score adds neither score nor weight, so
									' the group average uses only the components that have scores.
									mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString) = IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + Nhom.ToString))
									mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString) = IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString))
								End If
							End If
							If drv.Count > 0 Then
								' The average is recomputed after each component, so the last pass
								' reflects the whole group. Example: 660 / 100 = 6.6, rounded to
								' one decimal. The added 0.000001 pushes a result landing on a
								' half step upward instead of to the even digit that Math.Round
								' picks by default.
								If IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString)) > 0 Then
									mdtDanhSachDiemThanhPhan.Rows(i)("Nhom" + drv(0).Item("Nhom").ToString) = Math.Round((mdtDanhSachDiemThanhPhan.Rows(i)("ZNhom" + drv(0).Item("Nhom").ToString) / IIf(mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString).ToString = "", 0, mdtDanhSachDiemThanhPhan.Rows(i)("ZTy_le_nhom" + Nhom.ToString))) + 0.000001, 1)
								End If
							End If
						End If

					Next
					' Clears the group filter so Tinh_TBCBP receives a view of every group.
					drv.RowFilter = "1=1"
					mdtDanhSachDiemThanhPhan.Rows(i)("ID_diem") = mdsDiem.ID_diem
					mdtDanhSachDiemThanhPhan.Rows(i)("Locked") = Locked
					mdtDanhSachDiemThanhPhan.Rows(i)("Hoc_ky") = mdsDiem.Hoc_ky
					mdtDanhSachDiemThanhPhan.Rows(i)("Nam_hoc") = mdsDiem.Nam_hoc

					' TBCBP is a string column, so a missing average is shown as an empty string
					' rather than a number.
					DiemBP = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, mdsDiem.dsDiemThanhPhan, drv, Ky_phu)

					If DiemBP >= 0 Then
						mdtDanhSachDiemThanhPhan.Rows(i)("TBCBP") = DiemBP
					Else
						mdtDanhSachDiemThanhPhan.Rows(i)("TBCBP") = ""
					End If
					Dim mly_do As String = ""
					' AndAlso skips the numeric comparison when ID_bien_lai is empty. Only an
					' explicit 0 marks an unpaid fee.
					If mdtDanhSachDiemThanhPhan.Rows(i)("ID_bien_lai").ToString <> "" AndAlso mdtDanhSachDiemThanhPhan.Rows(i)("ID_bien_lai") = 0 Then
						mly_do = "Nợ học phí"
					End If
					' Alone this gives "CC=0"; after the fee reason it becomes "Nợ học phí, Điểm
					' CC=0".
					If Diemcc Then
						If mly_do = "" Then
							mly_do = "CC=0"
						Else
							mly_do += ", Điểm CC=0"
						End If
					End If
					If mly_do <> "" Then
						mdtDanhSachDiemThanhPhan.Rows(i)("Ly_do") = mly_do
					Else
						mdtDanhSachDiemThanhPhan.Rows(i)("Ly_do") = ""
					End If
				End If
			Else
				' A student without a score record keeps the default "" in component columns and 0
				' in group columns. Only the fee reason and Locked are set.
				Dim mly_do As String = ""
				If mdtDanhSachDiemThanhPhan.Rows(i)("ID_bien_lai").ToString <> "" AndAlso mdtDanhSachDiemThanhPhan.Rows(i)("ID_bien_lai") = 0 Then
					mly_do = "Nợ học phí"
				End If
				mdtDanhSachDiemThanhPhan.Rows(i)("Ly_do") = mly_do
				mdtDanhSachDiemThanhPhan.Rows(i)("Locked") = 0
			End If
		Next
		' STT numbers rows from 1 in their final table order.
		For i As Integer = 0 To mdtDanhSachDiemThanhPhan.Rows.Count - 1
			mdtDanhSachDiemThanhPhan.Rows(i)("STT") = i + 1
		Next
		Return mdtDanhSachDiemThanhPhan
	End Function

	''' <summary>
	''' Returns the subject's components with a Chon flag taken from Checked. When MonThucHanh is
	''' true, only components of group 2 are listed.
	''' </summary>
	Public Function DanhSachThanhPhan(ByVal MonThucHanh As Boolean) As DataTable
		Dim mdtDanhSachThanhPhan As New DataTable
		Dim Ty_le As Integer = 0

		'Them cot       
		mdtDanhSachThanhPhan.Columns.Add("Chon", GetType(Boolean))
		mdtDanhSachThanhPhan.Columns.Add("ID_thanh_phan", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("STT", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Ky_hieu", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ten_thanh_phan", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ty_le", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Chuyen_can", GetType(Boolean))
		mdtDanhSachThanhPhan.Columns.Add("Nhom", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Ten_nhom", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ty_le_nhom", GetType(Integer))
		For i As Integer = 0 To dsThanhPhanDiem.Count - 1
			If MonThucHanh Then
				Dim mdsThanhPhanDiem = dsThanhPhanDiem(i)
				' Group 2 is the only group kept for a practical subject. Its Ty_le_nhom is fixed
				' at 100 instead of the stored group weight.
				If mdsThanhPhanDiem.Nhom = 2 Then
					Dim dr As DataRow = mdtDanhSachThanhPhan.NewRow()
					If mdsThanhPhanDiem.Checked Then
						dr("Chon") = 1
						Ty_le += mdsThanhPhanDiem.Ty_le
					Else
						dr("Chon") = 0
					End If
					dr("ID_thanh_phan") = mdsThanhPhanDiem.ID_thanh_phan
					dr("STT") = mdsThanhPhanDiem.STT
					dr("Ky_hieu") = mdsThanhPhanDiem.Ky_hieu
					dr("Ten_thanh_phan") = mdsThanhPhanDiem.Ten_thanh_phan
					dr("Ty_le") = mdsThanhPhanDiem.Ty_le
					dr("Chuyen_can") = mdsThanhPhanDiem.Chuyen_can
					dr("Nhom") = mdsThanhPhanDiem.Nhom
					dr("Ten_nhom") = mdsThanhPhanDiem.Ten_nhom
					dr("Ty_le_nhom") = 100
					mdtDanhSachThanhPhan.Rows.Add(dr)
				End If
				' Nhom thuc hanh thi khong co trong so
				mdsThanhPhanDiem = Nothing
			Else
				Dim mdsThanhPhanDiem = dsThanhPhanDiem(i)
				Dim dr As DataRow = mdtDanhSachThanhPhan.NewRow()
				If mdsThanhPhanDiem.Checked Then
					dr("Chon") = 1
					Ty_le += mdsThanhPhanDiem.Ty_le
				Else
					dr("Chon") = 0
				End If
				dr("ID_thanh_phan") = mdsThanhPhanDiem.ID_thanh_phan
				dr("STT") = mdsThanhPhanDiem.STT
				dr("Ky_hieu") = mdsThanhPhanDiem.Ky_hieu
				dr("Ten_thanh_phan") = mdsThanhPhanDiem.Ten_thanh_phan
				dr("Ty_le") = mdsThanhPhanDiem.Ty_le
				dr("Chuyen_can") = mdsThanhPhanDiem.Chuyen_can
				dr("Nhom") = mdsThanhPhanDiem.Nhom
				dr("Ten_nhom") = mdsThanhPhanDiem.Ten_nhom
				dr("Ty_le_nhom") = mdsThanhPhanDiem.Ty_le_nhom
				mdtDanhSachThanhPhan.Rows.Add(dr)
				mdsThanhPhanDiem = Nothing
			End If
		Next
		Return mdtDanhSachThanhPhan
	End Function
	''' <summary>
	''' Lists only checked components, so Chon is always true. The columns match DanhSachThanhPhan
	''' except that Chuyen_can comes last.
	''' </summary>
	Public Function DanhSachThanhPhanChon() As DataTable
		Dim mdtDanhSachThanhPhan As New DataTable
		Dim Ty_le As Integer = 0

		'Them cot       
		mdtDanhSachThanhPhan.Columns.Add("Chon", GetType(Boolean))
		mdtDanhSachThanhPhan.Columns.Add("ID_thanh_phan", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("STT", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Ky_hieu", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ten_thanh_phan", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ty_le", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Nhom", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Ten_nhom", GetType(String))
		mdtDanhSachThanhPhan.Columns.Add("Ty_le_nhom", GetType(Integer))
		mdtDanhSachThanhPhan.Columns.Add("Chuyen_can", GetType(Boolean))
		For i As Integer = 0 To dsThanhPhanDiem.Count - 1
			Dim mdsThanhPhanDiem = dsThanhPhanDiem(i)
			If mdsThanhPhanDiem.Checked Then
				Dim dr As DataRow = mdtDanhSachThanhPhan.NewRow()
				dr("Chon") = 1
				Ty_le += mdsThanhPhanDiem.Ty_le
				dr("ID_thanh_phan") = mdsThanhPhanDiem.ID_thanh_phan
				dr("STT") = mdsThanhPhanDiem.STT
				dr("Ky_hieu") = mdsThanhPhanDiem.Ky_hieu
				dr("Ten_thanh_phan") = mdsThanhPhanDiem.Ten_thanh_phan
				dr("Ty_le") = mdsThanhPhanDiem.Ty_le
				dr("Nhom") = mdsThanhPhanDiem.Nhom
				dr("Ten_nhom") = mdsThanhPhanDiem.Ten_nhom
				dr("Ty_le_nhom") = mdsThanhPhanDiem.Ty_le_nhom
				dr("Chuyen_can") = mdsThanhPhanDiem.Chuyen_can
				mdtDanhSachThanhPhan.Rows.Add(dr)
			End If
			mdsThanhPhanDiem = Nothing
		Next
		Return mdtDanhSachThanhPhan
	End Function
#End Region
#Region "Danh sách môn học"
	''' <summary>
	''' One row per dsMonHoc entry, in the same order.
	''' </summary>
	Public Function DanhSachMonHoc() As DataTable
		Dim mdtDanhSachMonHoc As New DataTable
		Dim Ty_le As Integer = 0

		'Them cot
		mdtDanhSachMonHoc.Columns.Add("ID_mon", GetType(Integer))
		mdtDanhSachMonHoc.Columns.Add("Ky_hieu", GetType(String))
		mdtDanhSachMonHoc.Columns.Add("Ten_mon", GetType(String))
		mdtDanhSachMonHoc.Columns.Add("So_hoc_trinh", GetType(Integer))

		For i As Integer = 0 To dsMonHoc.Count - 1
			Dim dr As DataRow = mdtDanhSachMonHoc.NewRow()
			With dsMonHoc(i)
				dr("ID_mon") = .ID_mon
				dr("Ky_hieu") = .Ky_hieu
				dr("Ten_mon") = .Ten_mon
				dr("So_hoc_trinh") = .So_hoc_trinh
			End With
			mdtDanhSachMonHoc.Rows.Add(dr)
		Next
		Return mdtDanhSachMonHoc
	End Function
#End Region

#Region "Diem chu"
	''' <summary>
	''' Row 0 is blank in both columns; the rows after it follow dsDiemQuyDoi order, with Diem_chu
	''' copied into both columns.
	''' </summary>
	Public Function HienThi_TELVILIODiem_chu() As DataTable
		Try
			Dim dt As New DataTable
			dt.Columns.Add("Diem_chu")
			dt.Columns.Add("Diem_chu1")
			Dim r As DataRow = dt.NewRow
			r("Diem_chu") = ""
			r("Diem_chu1") = ""
			dt.Rows.Add(r)
			For i As Integer = 0 To dsDiemQuyDoi.Count - 1
				Dim dr As DataRow = dt.NewRow
				With dsDiemQuyDoi(i)
					dr("Diem_chu") = .Diem_chu
					dr("Diem_chu1") = .Diem_chu
				End With
				dt.Rows.Add(dr)
			Next
			Return dt
		Catch ex As Exception
			Throw ex
		End Try
	End Function
#End Region

#Region "Xep loai hoc tap"
	''' <summary>
	''' Starts from the per-class rows loaded for ID_lops and adds an SL and a PT column for each
	''' ranking ID. SL counts rows of dt_kqht with a non-empty TBCHT, that class and that ranking.
	''' PT is the count × 100 / Tong_so formatted "##0". Example: 12 of 40 gives 30. A zero count
	''' leaves both columns empty. The filter last applied stays on dt_kqht's DefaultView after
	''' return.
	''' </summary>
	Public Function PhanLoaiHocTap_Lop(ByVal dt_kqht As DataTable, ByVal ID_lops As String) As DataTable
		Dim Diem_DA As New Diem_DataAccess
		Dim dt_PLKQHT As DataTable = Diem_DA.HienThi_TELVILIOPhanLoaiKetQuaHocTap(ID_lops)
		Dim dt_XLHT As DataTable = Diem_DA.HienThi_TELVILIOXepLoaiHocTap
		For i As Integer = 0 To dt_XLHT.Rows.Count - 1
			dt_PLKQHT.Columns.Add("SL" + dt_XLHT.Rows(i)("ID_xep_loai").ToString, GetType(String))
			dt_PLKQHT.Columns.Add("PT" + dt_XLHT.Rows(i)("ID_xep_loai").ToString, GetType(String))
		Next
		dt_PLKQHT.Columns.Add("SL_K", GetType(String))
		dt_PLKQHT.Columns.Add("PT_K", GetType(String))
		For i As Integer = 0 To dt_PLKQHT.Rows.Count - 1
			For j As Integer = 0 To dt_XLHT.Rows.Count - 1
				dt_kqht.DefaultView.RowFilter = "1=1"
				dt_kqht.DefaultView.RowFilter = "TBCHT<>'' AND ID_lop=" & dt_PLKQHT.Rows(i)("ID_lop") & " AND ID_xep_loai=" & dt_XLHT.Rows(j)("ID_xep_loai")
				dt_PLKQHT.Rows(i)("SL" + dt_XLHT.Rows(j)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
				dt_PLKQHT.Rows(i)("PT" + dt_XLHT.Rows(j)("ID_xep_loai").ToString) = IIf(dt_kqht.DefaultView.Count > 0, Format(dt_kqht.DefaultView.Count * 100 / dt_PLKQHT.Rows(i)("Tong_so"), "##0"), "")
			Next
			dt_kqht.DefaultView.RowFilter = "1=1"
			' SL_K and PT_K count ID_xep_loai = 0 rows of the class. Unlike the ranked counts,
			' they do not require a non-empty TBCHT.
			dt_kqht.DefaultView.RowFilter = "ID_xep_loai=0 AND ID_lop=" & dt_PLKQHT.Rows(i)("ID_lop")
			dt_PLKQHT.Rows(i)("SL_K") = IIf(dt_kqht.DefaultView.Count > 0, dt_kqht.DefaultView.Count, "")
			dt_PLKQHT.Rows(i)("PT_K") = IIf(dt_kqht.DefaultView.Count > 0, Format(dt_kqht.DefaultView.Count * 100 / dt_PLKQHT.Rows(i)("Tong_so"), "##0"), "")
		Next
		Return dt_PLKQHT
	End Function
#End Region
End Class
End Namespace
