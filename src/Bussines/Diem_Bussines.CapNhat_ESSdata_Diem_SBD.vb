' Matches rows of an imported score sheet to enrolled students by candidate number, then sorts
' each row into result tables a caller can review before saving. The first pass copies student
' details from the roster dt_thi into lookup columns added to dt. The second pass validates each
' score and compares it with the student's stored scores, fetched per student through
' getDiem_Sinhvien for main scores or getDiemTP_Sinhvien for component scores. Rejected rows go to
' dtDiem_Sai with a reason and insertable rows go to dtDiem_MoiChuan. Rows already stored go to
' dtDiem_MoiTonTai, paired with the stored value in dtDiem_TonTai.
Imports TELVILIO.Data.Core
Imports TELVILIO.Objects

Namespace Bussines
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' ID_thanh_phan selects the path: zero checks a main exam score for attempt Lan_thi, and any
    ''' other value checks that component score. Field_SBD and FieldDiem name the columns of dt
    ''' holding the candidate number and the score. The four ByRef tables are replaced on every
    ''' call, so whatever the caller passed in is discarded.
    ''' </summary>
    Public Sub CapNhat_ESSdata_Diem_SBD(ByVal dt_thi As DataTable, ByVal dt As DataTable, ByVal ID_dv As String, ByVal Hoc_ky As String, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal ID_mon As Long, ByVal Field_SBD As String, ByVal FieldDiem As String, _
                                       ByRef dtDiem_TonTai As DataTable, ByRef dtDiem_MoiTonTai As DataTable, ByRef dtDiem_Sai As DataTable, ByRef dtDiem_MoiChuan As DataTable, _
                                        Optional ByVal ID_thanh_phan As Long = 0, Optional ByVal Ty_le As Long = 0)
        Dim sMaSV As String = ""
        Dim sHoTen As String = ""
        Dim sLop As String = ""
        Dim iID_sv As String
        Dim iIDdiem As String
        Dim sDiem As String
        Dim iRow As Long

        ' Clone copies only the schema, so all four outputs start empty with identical columns,
        ' including the ID_sv column that every duplicate check below sorts on.
        dtDiem_TonTai = NewTable()
        dtDiem_MoiTonTai = dtDiem_TonTai.Clone
        dtDiem_Sai = dtDiem_TonTai.Clone
        dtDiem_MoiChuan = dtDiem_TonTai.Clone()

        ' These columns are added to the caller's dt itself; DataColumnCollection.Add throws on a
        ' duplicate name, so the same table cannot be passed to a second call.
        dt.Columns.Add("Ma_sv_sbd", GetType(String))
        dt.Columns.Add("ID_dt_sbd", GetType(Integer))

        dt.Columns.Add("ID_sv_sbd", GetType(Integer))
        dt.Columns.Add("Ho_ten_sbd", GetType(String))
        dt.Columns.Add("Ten_lop_sbd", GetType(String))

        ' Rows with a blank candidate number, or with no roster match, keep DBNull in the five
        ' added columns and are skipped by the second loop.
        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item(Field_SBD).ToString <> "" Then
                ' The candidate number goes into the filter unquoted, and only the first matching
                ' roster row is used. The filter stays set on dt_thi's DefaultView after the
                ' method returns.
                dt_thi.DefaultView.RowFilter = "So_bao_danh=" & dt.Rows(i).Item(Field_SBD)
                If dt_thi.DefaultView.Count > 0 Then
                    dt.Rows(i).Item("Ma_sv_sbd") = dt_thi.DefaultView(0)("Ma_sv")
                    dt.Rows(i).Item("ID_dt_sbd") = dt_thi.DefaultView(0)("ID_dt")
                    dt.Rows(i).Item("ID_sv_sbd") = dt_thi.DefaultView(0)("ID_sv")
                    dt.Rows(i).Item("Ho_ten_sbd") = dt_thi.DefaultView(0)("Ho_ten").ToString
                    dt.Rows(i).Item("Ten_lop_sbd") = dt_thi.DefaultView(0)("Ten_lop").ToString
                End If

            End If
        Next

        For iRow = 0 To dt.Rows.Count - 1
            With dt.Rows(iRow)
                sMaSV = .Item("Ma_sv_sbd").ToString
                If Trim(sMaSV) = "" Then Continue For
                iID_sv = .Item("ID_sv_sbd").ToString
                iIDdiem = .Item("ID_dt_sbd").ToString

                sHoTen = .Item("Ho_ten_sbd").ToString
                sLop = .Item("Ten_lop_sbd").ToString
                If Trim(iID_sv) = "" Then Continue For
                ' A DBNull score becomes an empty string, so the blank check below treats it like
                ' an empty cell.
                sDiem = CStr(IIf(IsDBNull(.Item(FieldDiem)), "", .Item(FieldDiem)))

                ' Validation runs in a fixed order: blank, non-numeric, out of range, then missing
                ' ID_dt. Only a row passing all four is compared with stored scores.
                If Trim(sDiem) = "" Then
                    ' DataView.Find searches on the sort key, so each view is sorted by ID_sv just
                    ' before Find. Each add in this method checks the two other categories but not
                    ' its own. A student already placed in another category is skipped, but a
                    ' student repeated in dt can appear twice in one category.
                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                    If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                        AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Chưa có điểm", iIDdiem, sHoTen, sLop, 0, 0, 0)
                    End If
                ElseIf Not IsNumeric(sDiem) Then
                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"

                    If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                        AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu điểm phải là giá trị số", iIDdiem, sHoTen, sLop, 0, 0, 0)
                    End If
                ElseIf CDbl(sDiem) > 10 Or CDbl(sDiem) < 0 Then
                    ' Bounds are inclusive: 0 and 10 pass, while 10.5 or -0.5 get the range
                    ' message.
                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                    If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                        AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu điểm phải >=0 và <=10", iIDdiem, sHoTen, sLop, 0, 0, 0)
                    End If
                ElseIf iIDdiem = "" Then
                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                    If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                        AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Môn học này chưa có trong Chương trình đào tạo của sinh viên", iIDdiem, sHoTen, sLop, 0, 0, 0)
                    End If
                Else
                    ' Main score path; the stored rows come from getDiem_Sinhvien for ID_dv, this
                    ' student and ID_mon.
                    If ID_thanh_phan = 0 Then
                        Dim table As DataTable = getDiem_Sinhvien(ID_dv, iID_sv, ID_mon)
                        ' isDiemMain becomes true if any stored row has a non-blank ID_diem, so
                        ' rows without a score record do not count as stored scores.
                        Dim isDiemMain As Boolean = False
                        For ix = 0 To table.Rows.Count - 1
                            If table.Rows(ix)("ID_diem").ToString.Trim <> "" Then
                                isDiemMain = True
                            End If
                        Next
                        If table.Rows.Count > 0 AndAlso isDiemMain Then
                            ' Attempt 3 matches an empty branch, so a valid attempt-3 score with
                            ' stored records lands in no output table.
                            If Lan_thi = 2 Then
                                ' Each RowFilter assignment replaces the previous one, so after
                                ' these two lines the view holds only stored attempt-1 rows.
                                table.DefaultView.RowFilter = "1=1"
                                table.DefaultView.RowFilter = "Lan_thi=1"
                                If table.DefaultView.Count = 0 Then
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                    If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                                        AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Chưa có điểm thi lần 1", iIDdiem, sHoTen, sLop, 0, 0, 0)
                                    End If
                                Else
                                    table.DefaultView.RowFilter = "1=1"
                                    table.DefaultView.RowFilter = "Lan_thi=1"
                                    ' The first attempt's ID_diem_main is kept so that a new
                                    ' second-attempt row can be linked to the same main record.
                                    Dim id_diem_main_lan1 As Integer = 0
                                    If table.DefaultView.Count > 0 Then
                                        id_diem_main_lan1 = table.DefaultView(0)("ID_diem_main")
                                    End If
                                    table.DefaultView.RowFilter = "1=1"
                                    table.DefaultView.RowFilter = "Lan_thi=2"
                                    ' A stored second attempt is reported as existing, paired
                                    ' with its stored row, as a first attempt is below.
                                    If table.DefaultView.Count > 0 Then
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                                            ' The new-existing row carries the stored term, year
                                            ' and record IDs with the imported score. The
                                            ' dtDiem_TonTai row carries the stored Diem_thi and
                                            ' Locked value, so the two can be shown side by side.
                                            AddRowTable(dtDiem_MoiTonTai, iID_sv, sMaSV, table.DefaultView(0)("Hoc_ky"), table.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu điểm đã có trong CSDL", iIDdiem, sHoTen, sLop, 0, table.DefaultView(0)("ID_diem").ToString, table.DefaultView(0)("ID_diem_main").ToString)
                                            AddRowTable(dtDiem_TonTai, iID_sv, sMaSV, table.DefaultView(0)("Hoc_ky"), table.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, table.DefaultView(0)("Diem_thi").ToString, "Dữ liệu điểm trong CSDL", iIDdiem, sHoTen, sLop, table.DefaultView(0)("Locked").ToString, table.DefaultView(0)("ID_diem").ToString, table.DefaultView(0)("ID_diem_main").ToString)
                                        End If
                                    ElseIf id_diem_main_lan1 > 0 Then
                                        ' Example: attempt 1 is stored with ID_diem_main 57 and
                                        ' there is no attempt 2, so the imported attempt-2 score
                                        ' is added as new with ID_diem_main 57.
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                            AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, id_diem_main_lan1)
                                        End If
                                    Else
                                        ' Without a positive main ID from attempt 1, the new row
                                        ' is still accepted but carries 0 as its main ID.
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                            AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, 0)
                                        End If
                                    End If
                                End If
                            ElseIf Lan_thi = 3 Then

                            ElseIf Lan_thi = 1 Then
                                table.DefaultView.RowFilter = "1=1"
                                table.DefaultView.RowFilter = "Lan_thi=1"
                                ' Only a first-attempt row with a non-blank ID_diem counts as
                                ' stored; otherwise nothing is added and the row appears in no
                                ' output table.
                                If table.DefaultView.Count > 0 AndAlso table.DefaultView(0)("ID_diem").ToString.Trim <> "" Then
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                    If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                                        AddRowTable(dtDiem_MoiTonTai, iID_sv, sMaSV, table.DefaultView(0)("Hoc_ky"), table.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu điểm đã có trong CSDL", iIDdiem, sHoTen, sLop, 0, table.DefaultView(0)("ID_diem").ToString, table.DefaultView(0)("ID_diem_main").ToString)

                                        AddRowTable(dtDiem_TonTai, iID_sv, sMaSV, table.DefaultView(0)("Hoc_ky"), table.DefaultView(0)("Nam_hoc").ToString, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, table.DefaultView(0)("Diem_thi").ToString, "Dữ liệu điểm trong CSDL", iIDdiem, sHoTen, sLop, table.DefaultView(0)("Locked").ToString, table.DefaultView(0)("ID_diem").ToString, table.DefaultView(0)("ID_diem_main").ToString)
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when no stored row has an ID_diem. Only a first attempt is
                            ' accepted here; other attempts are rejected below.
                            If Lan_thi = 1 Then
                                If table.Rows.Count > 0 Then
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                        ' No filter is set on this table in this branch, so the
                                        ' first row of its default view supplies the ID_diem_main
                                        ' that the new score is linked to.
                                        AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, table.DefaultView(0)("ID_diem_main").ToString)
                                    End If
                                Else
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                    dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                    If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                        AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, 0)
                                    End If
                                End If
                            Else
                                ' Attempts other than 1 without a stored record are rejected, with
                                ' a message that the score must go to attempt 1.
                                dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                If (dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                                    AddRowTable(dtDiem_Sai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Phải chuyển về điểm lần thi 1", iIDdiem, sHoTen, sLop, 0, 0, 0)
                                End If
                            End If
                        End If
                    Else
                        ' Component path: stored component scores come from getDiemTP_Sinhvien
                        ' with 0 as its last argument and are then filtered to the requested
                        ' component.
                        Dim table As DataTable = getDiemTP_Sinhvien(ID_dv, iID_sv, ID_mon, 0)
                        table.DefaultView.RowFilter = "1=1"
                        table.DefaultView.RowFilter = "ID_thanh_phan=" & ID_thanh_phan
                        If table.DefaultView.Count > 0 Then
                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                            If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiChuan.DefaultView.Find(iID_sv) < 0) Then
                                ' Unlike the main path, the new-existing row carries 0 for both
                                ' record IDs. The dtDiem_TonTai row takes the stored Ty_le, Diem
                                ' and Locked_TP instead of the caller's Ty_le.
                                AddRowTable(dtDiem_MoiTonTai, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu điểm đã có trong CSDL", iIDdiem, sHoTen, sLop, 0, 0, 0)

                                AddRowTable(dtDiem_TonTai, iID_sv, sMaSV, table.DefaultView(0)("Hoc_ky"), table.DefaultView(0)("Nam_hoc"), Lan_thi, ID_dv, ID_mon, ID_thanh_phan, table.DefaultView(0)("Ty_le"), table.DefaultView(0)("Diem"), "Dữ liệu điểm trong CSDL", iIDdiem, sHoTen, sLop, table.DefaultView(0)("Locked_TP").ToString, table.DefaultView(0)("ID_diem").ToString, table.DefaultView(0)("ID_diem_main").ToString)
                            End If
                        Else
                            ' Other components are stored but not this one, so the new component
                            ' is linked to the first stored row's ID_diem_main. With nothing
                            ' stored, it gets 0.
                            If table.Rows.Count > 0 Then
                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                    AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, table.Rows(0)("ID_diem_main").ToString)
                                End If
                            Else
                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                If (dtDiem_Sai.DefaultView.Find(iID_sv) < 0 And dtDiem_MoiTonTai.DefaultView.Find(iID_sv) < 0) Then
                                    AddRowTable(dtDiem_MoiChuan, iID_sv, sMaSV, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, sDiem, "Dữ liệu phù hợp", iIDdiem, sHoTen, sLop, 0, 0, 0)
                                End If
                            End If
                        End If
                    End If
                End If

            End With
        Next
    End Sub
    
    
End Class
End Namespace
