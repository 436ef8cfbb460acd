''' <summary>
''' Loads the plan rows and their detail rows from the DAL for one Nam_hoc and an optional Hoc_ky,
''' attaches each plan's details and derives its remaining counts, then lays them out as a DataTable
''' with one column per week. SetValue and ClearValue edit the cached models one week at a time and
''' keep Ly_thuyet_con_lai, Thuc_hanh_con_lai and Con_lai in step. The database is touched again
''' only in Save, which writes the detail rows marked isChanged. Every method works on the lists
''' built in the constructor, so edits show up in a later DataKeHoach call.
''' </summary>
Public Class PLAN_KeHoachMonChuyenNganh_BLL
    Private _DAL As New PLAN_KeHoachMonChuyenNganh_DAL
    Private _Hoc_ky As Integer
    Private _Nam_hoc As String
    Private _KeHoachs As List(Of PLAN_KeHoachMonChuyenNganh_Model)
    Private _KeHoach_ChiTiets As List(Of PLAN_KeHoachMonChuyenNganh_ChiTiet_Model)
    Private _KeHoachTuan As Bussines.KeHoachTuan_BLL

    ''' <summary>
    ''' Hoc_ky 0 is passed unchanged to both DAL selects, and DataKeHoach reads it as "add every
    ''' week column whatever its Hoc_ky".
    ''' </summary>
    Public Sub New(Nam_hoc As String, Optional Hoc_ky As Integer = 0)
        _Hoc_ky = Hoc_ky
        _Nam_hoc = Nam_hoc
        _KeHoachs = _DAL.SelectKeHoach(Nam_hoc, Hoc_ky)
        _KeHoach_ChiTiets = _DAL.SelectKeHoach_ChiTiet(Nam_hoc, Hoc_ky)
        _KeHoachTuan = New Bussines.KeHoachTuan_BLL(Nam_hoc)

        ' This must run after both lists are loaded, because it links details to plans and
        ' computes the remaining counts from them.
        SetListKeHoachMonChiTietToKeHoachMon()
    End Sub

    ''' <summary>
    ''' A detail row whose PLAN_KeHoachMonChuyenNganh_ID matches no plan is attached to none, so
    ''' DataKeHoach never shows it and Save never writes it.
    ''' </summary>
    Private Sub SetListKeHoachMonChiTietToKeHoachMon()
        For Each item In _KeHoachs
            item.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models = (From p In _KeHoach_ChiTiets
                                                              Where p.PLAN_KeHoachMonChuyenNganh_ID = item.ID).ToList()

            ' For example, Tong_tiet 45 with details totalling 30 gives Con_lai 15, and a plan
            ' with no details keeps its full Tong_tiet.
            item.Con_lai = item.Tong_tiet - item.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models.Sum(Function(x) x.Tong_tiet)
            item.Ly_thuyet_con_lai = item.Ly_thuyet - item.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models.Sum(Function(x) x.So_tiet_ly_thuyet)
            item.Thuc_hanh_con_lai = item.Thuc_hanh - item.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models.Sum(Function(x) x.So_tiet_thuc_hanh)
        Next
    End Sub

    Public Function DataKeHoach() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("PLAN_KeHoachMonChuyenNganh_ID", GetType(Integer))
        dt.Columns.Add("ID_dt", GetType(Integer))
        dt.Columns.Add("ID_chuyen_nganh", GetType(Integer))
        dt.Columns.Add("Chuyen_nganh", GetType(String))

        dt.Columns.Add("Khoa_hoc", GetType(Integer))
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("So_hoc_trinh", GetType(Integer))
        dt.Columns.Add("Hoc_ky_1", GetType(String))
        dt.Columns.Add("Hoc_ky_2", GetType(String))
        dt.Columns.Add("Con_lai", GetType(String))

        ' Week columns are named "T_" plus ID_kh_tuan, for example "T_12". With Hoc_ky 0, the
        ' first test admits every week.
        For i As Integer = 0 To _KeHoachTuan.Count - 1
            If _Hoc_ky = 0 Or _KeHoachTuan.KeHoachTuan(i).Hoc_ky = _Hoc_ky Then
                dt.Columns.Add("T_" & _KeHoachTuan.KeHoachTuan(i).ID_kh_tuan.ToString(), GetType(String))
            End If
        Next

        For Each itemKeHoach In _KeHoachs
            Dim dr = dt.NewRow()
            dr("PLAN_KeHoachMonChuyenNganh_ID") = itemKeHoach.ID
            dr("ID_dt") = itemKeHoach.ID_dt
            dr("ID_chuyen_nganh") = itemKeHoach.ID_chuyen_nganh
            dr("Chuyen_nganh") = itemKeHoach.Chuyen_nganh
            dr("Khoa_hoc") = itemKeHoach.Khoa_hoc
            dr("ID_mon") = itemKeHoach.ID_mon
            dr("Ten_mon") = itemKeHoach.Ten_mon
            dr("So_hoc_trinh") = itemKeHoach.So_hoc_trinh
            ' IIf evaluates both branches. The content lands in Hoc_ky_1 or Hoc_ky_2 only when the
            ' plan's Hoc_ky is 1 or 2, and both columns are left empty otherwise.
            dr("Hoc_ky_1") = IIf(itemKeHoach.Hoc_ky = 1, itemKeHoach.Noi_dung, String.Empty)
            dr("Hoc_ky_2") = IIf(itemKeHoach.Hoc_ky = 2, itemKeHoach.Noi_dung, String.Empty)
            ' Con_lai 15 is stored as "15" in the String column, while 0 or a negative value
            ' becomes an empty string.
            dr("Con_lai") = IIf(itemKeHoach.Con_lai > 0, itemKeHoach.Con_lai, String.Empty)

            For Each itemChiTiet In itemKeHoach.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models
                Dim colName As String = "T_" & itemChiTiet.ID_kh_tuan.ToString()
                ' A detail for a week filtered out by Hoc_ky has no column. Skipping it avoids the
                ' error the row indexer raises for an unknown column name.
                If dt.Columns.Contains(colName) Then
                    dr(colName) = itemChiTiet.Noi_dung
                End If
            Next
            dt.Rows.Add(dr)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Returns Nothing when no cached plan has this ID. Otherwise it returns the cached object
    ''' itself, so SetValue or ClearValue on it changes what DataKeHoach and Save see.
    ''' </summary>
    Public Function SelectKeHoach(PLAN_KeHoachMonChuyenNganh_ID As Integer) As PLAN_KeHoachMonChuyenNganh_Model
        Return (From p In _KeHoachs
                Where p.ID = PLAN_KeHoachMonChuyenNganh_ID).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Only the first detail for the week is zeroed, and it stays in the list. Its periods go back
    ''' to the plan: remaining 10 theory and 5 practice with a 3/2 detail become 13/7, giving
    ''' Con_lai 20. The return value is 0 when the week has no detail.
    ''' </summary>
    Public Function ClearValue(ByRef obj As PLAN_KeHoachMonChuyenNganh_Model, ID_kh_tuan As Integer) As Integer
        For Each item In obj.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models
            If item.ID_kh_tuan = ID_kh_tuan Then
                obj.Ly_thuyet_con_lai += item.So_tiet_ly_thuyet
                obj.Thuc_hanh_con_lai += item.So_tiet_thuc_hanh
                obj.Con_lai = obj.Ly_thuyet_con_lai + obj.Thuc_hanh_con_lai
                item.So_tiet_ly_thuyet = 0
                item.So_tiet_thuc_hanh = 0
                ' The total is read before it is zeroed so the caller gets the week's former
                ' Tong_tiet.
                Dim Tong_tiet = item.Tong_tiet
                item.Tong_tiet = 0
                obj.SetNoiDung()
                item.SetNoiDung()

                Return Tong_tiet
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Creates a row for the week when none exists, then subtracts the given theory and practice
    ''' from the remaining counts; a week that has a row gives its old periods back first.
    ''' </summary>
    Public Function SetValue(ByRef obj As PLAN_KeHoachMonChuyenNganh_Model, ID_kh_tuan As Integer, So_tiet_ly_thuyet As Integer, So_tiet_thuc_hanh As Integer) As Boolean
        ' Only the first detail for the week is considered. No check stops the remaining counts
        ' from going below zero, and the function returns True on every path.
        Dim itemKeHoachChiTiet = (From p In obj.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models
                                  Where p.ID_kh_tuan = ID_kh_tuan).FirstOrDefault()
        If IsNothing(itemKeHoachChiTiet) Then
            itemKeHoachChiTiet = New PLAN_KeHoachMonChuyenNganh_ChiTiet_Model()
            itemKeHoachChiTiet.PLAN_KeHoachMonChuyenNganh_ID = obj.ID
            itemKeHoachChiTiet.ID_kh_tuan = ID_kh_tuan
            itemKeHoachChiTiet.So_tiet_ly_thuyet = So_tiet_ly_thuyet
            itemKeHoachChiTiet.So_tiet_thuc_hanh = So_tiet_thuc_hanh
            itemKeHoachChiTiet.SetNoiDung()
            obj.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models.Add(itemKeHoachChiTiet)

            obj.Ly_thuyet_con_lai -= itemKeHoachChiTiet.So_tiet_ly_thuyet
            obj.Thuc_hanh_con_lai -= itemKeHoachChiTiet.So_tiet_thuc_hanh
            obj.Con_lai = obj.Ly_thuyet_con_lai + obj.Thuc_hanh_con_lai
        Else
            ' The week's old periods are given back before the new ones are taken.
            obj.Ly_thuyet_con_lai += itemKeHoachChiTiet.So_tiet_ly_thuyet
            obj.Thuc_hanh_con_lai += itemKeHoachChiTiet.So_tiet_thuc_hanh
            itemKeHoachChiTiet.So_tiet_ly_thuyet = So_tiet_ly_thuyet
            itemKeHoachChiTiet.So_tiet_thuc_hanh = So_tiet_thuc_hanh

            ' Example: remaining theory 10 and an existing 3 set to 5 gives 10 + 3 - 5 = 8.
            ' Con_lai is then rebuilt as theory plus practice remaining.
            obj.Ly_thuyet_con_lai -= itemKeHoachChiTiet.So_tiet_ly_thuyet
            obj.Thuc_hanh_con_lai -= itemKeHoachChiTiet.So_tiet_thuc_hanh
            obj.Con_lai = obj.Ly_thuyet_con_lai + obj.Thuc_hanh_con_lai
            itemKeHoachChiTiet.SetNoiDung()
        End If
        Return True
    End Function

    Public Function Save() As Boolean
        For Each item As PLAN_KeHoachMonChuyenNganh_Model In _KeHoachs
            For Each itemChiTiet In item.PLAN_KeHoachMonChuyenNganh_ChiTiet_Models
                If itemChiTiet.isChanged Then
                    ' An ID above zero is treated as a stored row and updated, and anything else
                    ' is inserted. Rows without isChanged are not written, and the result is True
                    ' whatever the DAL calls do.
                    If itemChiTiet.ID > 0 Then
                        _DAL.Update(itemChiTiet)
                    Else
                        _DAL.Insert(itemChiTiet)
                    End If
                End If
            Next
        Next

        Return True
    End Function
End Class
