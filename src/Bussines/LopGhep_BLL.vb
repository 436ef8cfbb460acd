' Loads merged classes ("lop ghep") for a term and school year from LopGhep_DAL and keeps them in
' an in-memory list. Each merged class comes with its member-class detail rows. The data layer
' returns flat rows, which the constructors fold into one LopGhep per ID_lop_ghep using
' Converting. DanhSachLopGhep flattens that list back into a display table. Luu_LopGhep and
' Xoa_LopGhep write changes through the thin wrapper functions, and each wrapper opens its own
' LopGhep_DAL. Xoa_LopGhep can only delete groups that a loading constructor has already placed in
' the list.
Imports TELVILIO.DBManager
Imports TELVILIO.Objects
Namespace Bussines
    Public Class LopGhep_BLL
        ''' <summary>
        ''' Holds LopGhep objects in load order; Tim_idx, the default property, DanhSachLopGhep and
        ''' Xoa_LopGhep all read this list.
        ''' </summary>
        Private arrLopGhep As ArrayList
        Sub New()
            arrLopGhep = New ArrayList()
        End Sub
        Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
            ' The list is created before the Try, so a failed load still leaves an empty list
            ' behind the exception.
            arrLopGhep = New ArrayList()
            Try
                Dim objLopGhep As New LopGhep
                Dim objLopGhep_DAL As New LopGhep_DAL
                Dim dtbData As DataTable = objLopGhep_DAL.Load_LopGhep_List(Hoc_ky, Nam_hoc)
                ' Remembers the group ID of the previous row; 0 means no row has been seen yet.
                Dim ID_lop_ghep As Integer = 0
                Dim So_tiet_tuan_cu As Integer = 0
                Dim i As Integer
                ' The grouping relies on rows for one ID_lop_ghep arriving consecutively. For
                ' example, IDs 5,5,7 give two entries with two and one details, but 5,7,5 would
                ' give three entries.
                For i = 0 To dtbData.Rows.Count - 1
                    ' Any change of ID starts a new group; on the first row, the initial
                    ' placeholder object is simply replaced.
                    If ID_lop_ghep <> dtbData.Rows(i)("ID_lop_ghep") Then

                        ' From the second group onward, the finished previous group is stored
                        ' before a new one is built.
                        If i > 0 Then
                            arrLopGhep.Add(objLopGhep)
                        End If
                        objLopGhep = New LopGhep
                        ' Header fields come from the first row of the group; later rows of the
                        ' same group add details only.
                        objLopGhep = Converting(dtbData.Rows(i))
                    Else

                    End If
                    Dim objLopGhepChiTiet As New LopGhepChiTiet
                    objLopGhepChiTiet.ID_lop_ghep = dtbData.Rows(i)("ID_lop_ghep")
                    ' A DBNull ID_kh_mon converts to an empty string, so the detail keeps its
                    ' default value instead of failing on assignment.
                    If dtbData.Rows(i)("ID_kh_mon").ToString <> "" Then
                        objLopGhepChiTiet.ID_kh_mon = dtbData.Rows(i)("ID_kh_mon")
                    End If
                    objLopGhepChiTiet.ID_lop = dtbData.Rows(i)("ID_lop")
                    objLopGhepChiTiet.Ten_lop = dtbData.Rows(i)("Ten_lop")
                    objLopGhepChiTiet.So_sv = dtbData.Rows(i)("So_sv")
                    ' Every row, including the group's first row, contributes exactly one
                    ' member-class detail.
                    objLopGhep.LopGhepChiTiet.Add(objLopGhepChiTiet)
                    ID_lop_ghep = dtbData.Rows(i)("ID_lop_ghep")
                    So_tiet_tuan_cu = dtbData.Rows(i)("So_tiet_tuan")
                Next
                ' The loop never stores the last group, so it is added here. With an empty table
                ' the ID stays 0 and nothing is added.
                If ID_lop_ghep > 0 Then
                    arrLopGhep.Add(objLopGhep)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Same folding as the term constructor, but the rows come from Load_LopGhep_List_Tuan,
        ''' which is filtered by ID_kh_tuan as well.
        ''' </summary>
        Sub New(ByVal ID_kh_tuan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
            arrLopGhep = New ArrayList()
            Try
                Dim objLopGhep As New LopGhep
                Dim objLopGhep_DAL As New LopGhep_DAL
                Dim dtbData As DataTable = objLopGhep_DAL.Load_LopGhep_List_Tuan(ID_kh_tuan, Hoc_ky, Nam_hoc)
                Dim ID_lop_ghep As Integer = 0
                Dim i As Integer
                For i = 0 To dtbData.Rows.Count - 1
                    ' Relies on consecutive rows per group, exactly as in the other loading
                    ' constructor.
                    If ID_lop_ghep <> dtbData.Rows(i)("ID_lop_ghep") Then

                        If i > 0 Then
                            arrLopGhep.Add(objLopGhep)
                        End If
                        objLopGhep = New LopGhep
                        objLopGhep = Converting(dtbData.Rows(i))
                    Else

                    End If
                    Dim objLopGhepChiTiet As New LopGhepChiTiet
                    objLopGhepChiTiet.ID_lop_ghep = dtbData.Rows(i)("ID_lop_ghep")
                    If dtbData.Rows(i)("ID_kh_mon").ToString <> "" Then
                        objLopGhepChiTiet.ID_kh_mon = dtbData.Rows(i)("ID_kh_mon")
                    End If
                    objLopGhepChiTiet.ID_lop = dtbData.Rows(i)("ID_lop")
                    objLopGhepChiTiet.Ten_lop = dtbData.Rows(i)("Ten_lop")
                    objLopGhepChiTiet.So_sv = dtbData.Rows(i)("So_sv")
                    objLopGhep.LopGhepChiTiet.Add(objLopGhepChiTiet)
                    ID_lop_ghep = dtbData.Rows(i)("ID_lop_ghep")
                Next
                ' Adds the final group; an empty result leaves the list empty.
                If ID_lop_ghep > 0 Then
                    arrLopGhep.Add(objLopGhep)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Linear scan that returns the position of the first group with the given ID, or -1 when
        ''' that group is not loaded.
        ''' </summary>
        Function Tim_idx(ByVal ID_lop_ghep As Integer) As Integer
            Dim i As Integer
            For i = 0 To arrLopGhep.Count - 1
                If CType(arrLopGhep(i), LopGhep).ID_lop_ghep = ID_lop_ghep Then
                    Return i
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Indexes the list by position, not by ID, so an index outside 0 to Count-1 makes
        ''' ArrayList throw.
        ''' </summary>
        Default Public Property LopGhep(ByVal idx As Integer) As LopGhep
            Get
                Return CType(arrLopGhep(idx), LopGhep)
            End Get
            Set(ByVal Value As LopGhep)
                arrLopGhep(idx) = Value
            End Set
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return arrLopGhep.Count
            End Get
        End Property
        ''' <summary>
        ''' Builds a new table with one row per loaded group, for display; changing this table does
        ''' not affect the list.
        ''' </summary>
        Public Function DanhSachLopGhep() As DataTable
            Try
                Dim dtbData As New DataTable
                dtbData.Columns.Add("ID_lop_ghep", GetType(Integer))
                dtbData.Columns.Add("Ten_lop_ghep", GetType(String))
                dtbData.Columns.Add("Ten_mon", GetType(String))
                dtbData.Columns.Add("So_tiet_tuan", GetType(String))
                dtbData.Columns.Add("Phong_hoc", GetType(String))
                dtbData.Columns.Add("Giao_vien", GetType(String))
                dtbData.Columns.Add("So_sv", GetType(String))
                dtbData.Columns.Add("Ca_hoc", GetType(String))
                dtbData.Columns.Add("dsLop_ghep", GetType(String))
                dtbData.Columns.Add("Tu_tuan_thu", GetType(String))
                dtbData.Columns.Add("Den_tuan_thu", GetType(String))
                dtbData.Columns.Add("So_lop_HocPhan", GetType(Integer))
                Dim i As Integer
                For i = 0 To arrLopGhep.Count - 1
                    Dim objLopGhep As New LopGhep
                    Dim dtRow As DataRow
                    Dim dsLop_ghep As String = ""
                    objLopGhep = CType(arrLopGhep(i), LopGhep)
                    dtRow = dtbData.NewRow()
                    dtRow("ID_lop_ghep") = objLopGhep.ID_lop_ghep
                    dtRow("Ten_lop_ghep") = objLopGhep.Ten_lop_ghep
                    dtRow("Ten_mon") = objLopGhep.Ten_mon
                    dtRow("So_sv") = objLopGhep.So_sv
                    dtRow("So_tiet_tuan") = objLopGhep.So_tiet_tuan
                    dtRow("Phong_hoc") = objLopGhep.Phong_hoc
                    dtRow("Giao_vien") = objLopGhep.Giao_vien
                    dtRow("Tu_tuan_thu") = objLopGhep.Tu_tuan_thu
                    dtRow("Den_tuan_thu") = objLopGhep.Den_tuan_thu
                    dtRow("So_lop_HocPhan") = objLopGhep.So_lop_HocPhan
                    ' Translates the Ca_hoc enum into a Vietnamese shift label; any other value
                    ' gives an empty string.
                    If objLopGhep.Ca_hoc = eCA_HOC.SANG Then
                        dtRow("Ca_hoc") = "Ca Sáng"
                    ElseIf objLopGhep.Ca_hoc = eCA_HOC.CHIEU Then
                        dtRow("Ca_hoc") = "Ca Chiều"
                    ElseIf objLopGhep.Ca_hoc = eCA_HOC.TOI Then
                        dtRow("Ca_hoc") = "Ca Tối"
                    Else
                        dtRow("Ca_hoc") = ""
                    End If
                    Dim x As Integer
                    ' Joins the member class names with commas. For example, details A and B give
                    ' "A,B," here.
                    For x = 0 To objLopGhep.LopGhepChiTiet.Count - 1
                        dsLop_ghep += objLopGhep.LopGhepChiTiet(x).Ten_lop & ","
                    Next
                    ' Drops the trailing comma, so "A,B," becomes "A,B". A group with no details
                    ' leaves dsLop_ghep as DBNull.
                    If dsLop_ghep <> "" Then
                        dsLop_ghep = Left(dsLop_ghep, Len(dsLop_ghep) - 1)
                        dtRow("dsLop_ghep") = dsLop_ghep
                    End If

                    dtbData.Rows.Add(dtRow)
                Next
                ' Marks every added row as Unchanged, so a caller tracking row state sees no
                ' pending inserts.
                dtbData.AcceptChanges()
                Return dtbData
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' With Add_new, the header is inserted first because its returned ID has to be stamped on
        ''' each detail before that detail is inserted. Each plan-subject (kh_mon) row is then
        ''' linked to the new group. Otherwise only the header is updated; details and links are
        ''' left as they are.
        ''' </summary>
        Public Sub Luu_LopGhep(ByVal Add_new As Boolean, ByVal objLopGhep As LopGhep)
            If Add_new Then
                Dim ID_lop_ghep As Integer = Insert_LopGhep(objLopGhep)
                Dim x As Integer
                For x = 0 To objLopGhep.LopGhepChiTiet.Count - 1
                    Dim objLopGhepChiTiet As New LopGhepChiTiet
                    objLopGhepChiTiet = objLopGhep.LopGhepChiTiet(x)
                    ' Overwrites the ID on the caller's own detail object, since the collection
                    ' item itself is used here.
                    objLopGhepChiTiet.ID_lop_ghep = ID_lop_ghep
                    Insert_LopGhepChiTiet(objLopGhepChiTiet)
                    Update_LopGhep_KeHoachMon(objLopGhepChiTiet.ID_kh_mon, ID_lop_ghep)
                Next
            Else
                Dim ID_lop_ghep As Integer = Update_LopGhep(objLopGhep, objLopGhep.ID_lop_ghep)
            End If
        End Sub
        ''' <summary>
        ''' Works only from the in-memory list; an ID not loaded by a constructor is silently
        ''' ignored. The group is not removed from arrLopGhep afterwards, so Count and
        ''' DanhSachLopGhep still include it.
        ''' </summary>
        Public Sub Xoa_LopGhep(ByVal ID_lop_ghep As Integer)
            Dim idx As Integer = 0
            idx = Tim_idx(ID_lop_ghep)
            If idx >= 0 Then
                With CType(arrLopGhep(idx), LopGhep)
                    Dim x As Integer
                    For x = 0 To .LopGhepChiTiet.Count - 1
                        ' Detail rows are deleted before the header, and each member's
                        ' plan-subject link is reset to 0, which unlinks it from any group.
                        Delete_LopGhepChiTiet(ID_lop_ghep, .LopGhepChiTiet(x).ID_lop)
                        Update_LopGhep_KeHoachMon(.LopGhepChiTiet(x).ID_kh_mon, 0)
                    Next
                    Delete_LopGhep(ID_lop_ghep)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Shared, like Update_LopGhep_KeHoachMon and Insert_LopGhepChiTiet, so it can be called
        ''' without loading a list. It returns what the data layer returns, which Luu_LopGhep uses
        ''' as the new group ID.
        ''' </summary>
        Public Shared Function Insert_LopGhep(ByVal objLopGhep As LopGhep) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Insert_LopGhep(objLopGhep)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' ID_lop_ghep is passed separately from the object; Luu_LopGhep passes the object's own
        ''' ID.
        ''' </summary>
        Public Function Update_LopGhep(ByVal objLopGhep As LopGhep, ByVal ID_lop_ghep As Integer) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Update_LopGhep(objLopGhep, ID_lop_ghep)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Deletes only the header; Xoa_LopGhep removes the details first.
        ''' </summary>
        Public Function Delete_LopGhep(ByVal ID_lop_ghep As Integer) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Delete_LopGhep(ID_lop_ghep)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Passing 0 as ID_lop_ghep is how Xoa_LopGhep detaches a plan-subject row from its group.
        ''' </summary>
        Public Shared Function Update_LopGhep_KeHoachMon(ByVal ID_kh_mon As Integer, ByVal ID_lop_ghep As Integer) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Update_LopGhep_KeHoachMon(ID_kh_mon, ID_lop_ghep)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        Public Shared Function Insert_LopGhepChiTiet(ByVal objLopGhepChiTiet As LopGhepChiTiet) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Insert_LopGhepChiTiet(objLopGhepChiTiet)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' A detail is identified by the pair of group ID and member class ID.
        ''' </summary>
        Public Function Delete_LopGhepChiTiet(ByVal ID_lop_ghep As Integer, ByVal ID_lop As Integer) As Integer
            Try
                Dim objLopGhep_DAL As New LopGhep_DAL
                Return objLopGhep_DAL.Delete_LopGhepChiTiet(ID_lop_ghep, ID_lop)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Maps one group row to a LopGhep header. Nullable columns are checked against the empty
        ''' string, because DBNull.ToString gives "", so the property keeps its default. String
        ''' values rely on implicit conversion to the property types.
        ''' </summary>
        Private Function Converting(ByVal drLopGhep As DataRow) As LopGhep
            Dim objLopGhep As LopGhep
            Try
                objLopGhep = New LopGhep
                If drLopGhep("ID_lop_ghep").ToString <> "" Then objLopGhep.ID_lop_ghep = drLopGhep("ID_lop_ghep").ToString
                If drLopGhep("Hoc_ky").ToString <> "" Then objLopGhep.Hoc_ky = drLopGhep("Hoc_ky").ToString
                ' Text columns are assigned without a check, so DBNull becomes an empty string.
                objLopGhep.Nam_hoc = drLopGhep("Nam_hoc").ToString
                If drLopGhep("ID_mon").ToString <> "" Then objLopGhep.ID_mon = drLopGhep("ID_mon").ToString
                objLopGhep.Ky_hieu = drLopGhep("Ky_hieu").ToString
                objLopGhep.Ten_mon = drLopGhep("Ten_mon").ToString
                objLopGhep.Ten_lop_ghep = drLopGhep("Ten_lop_ghep").ToString
                objLopGhep.Phong_hoc = drLopGhep("Phong_hoc").ToString
                objLopGhep.Giao_vien = drLopGhep("Giao_vien").ToString
                ' The Ly_thuyet column fills So_tiet.
                If drLopGhep("Ly_thuyet").ToString <> "" Then objLopGhep.So_tiet = drLopGhep("Ly_thuyet").ToString
                If drLopGhep("ID_phong").ToString <> "" Then objLopGhep.ID_phong = drLopGhep("ID_phong").ToString
                If drLopGhep("ID_cb").ToString <> "" Then objLopGhep.ID_cb = CInt(drLopGhep("ID_cb").ToString)
                If drLopGhep("Ca_hoc").ToString <> "" Then objLopGhep.Ca_hoc = drLopGhep("Ca_hoc").ToString
                If drLopGhep("So_sv").ToString <> "" Then objLopGhep.So_sv = drLopGhep("So_sv").ToString
                If drLopGhep("So_tiet_tuan").ToString <> "" Then objLopGhep.So_tiet_tuan = drLopGhep("So_tiet_tuan").ToString
                If drLopGhep("Tu_tuan").ToString <> "" Then objLopGhep.Tu_tuan = drLopGhep("Tu_tuan").ToString
                If drLopGhep("Den_tuan").ToString <> "" Then objLopGhep.Den_tuan = drLopGhep("Den_tuan").ToString
                If drLopGhep("Den_tuan_thu").ToString <> "" Then objLopGhep.Den_tuan_thu = drLopGhep("Den_tuan_thu").ToString
                If drLopGhep("Tu_tuan_thu").ToString <> "" Then objLopGhep.Tu_tuan_thu = drLopGhep("Tu_tuan_thu").ToString
                If drLopGhep("So_lop_HocPhan").ToString <> "" Then objLopGhep.So_lop_HocPhan = drLopGhep("So_lop_HocPhan").ToString
            Catch ex As Exception
                Throw ex
            End Try
            Return objLopGhep
        End Function
    End Class
End Namespace
