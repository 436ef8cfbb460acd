' Keeps timetable events (Su_kien) in insertion order and answers queries over them by scanning
' the whole list. Add stamps each event with its position and also records, for each subject, the
' distinct classes that take it. GetDistinctID_mon reads that record to rank a group's subjects by
' period count and then class count. The lookups by class, subject, day and period filter the same
' list, and the two scheduling checks match only events flagged Da_xep_lich. Mon_SoLop is the
' per-subject record of class IDs.
Imports TELVILIO.Objects

Namespace Bussines

Public Class Sukiens
    Private mSukien As New ArrayList
    ''' <summary>
    ''' Created on the first AddLop call, so it stays Nothing until an event is added through Add.
    ''' </summary>
    Private listMon_SoLop As List(Of Mon_SoLop)
    ''' <summary>
    ''' Files ID_lop under the subject's entry and creates the entry the first time a subject is
    ''' seen; a class already listed is not added again, so adding (mon 5, lop 2) twice leaves entry
    ''' 5 with one class.
    ''' </summary>
    Private Sub AddLop(ByVal ID_mon As Integer, ByVal ID_lop As Integer)
        Dim exists As Boolean = False
        If listMon_SoLop Is Nothing Then
            listMon_SoLop = New List(Of Mon_SoLop)
        End If
        For i = 0 To listMon_SoLop.Count - 1
            If listMon_SoLop(i).ID_mon = ID_mon Then
                exists = True
                If listMon_SoLop(i).listLop.Contains(ID_lop) = False Then
                    listMon_SoLop(i).listLop.Add(ID_lop)
                    Exit For
                End If
            End If
        Next
        If exists = False Then
            Dim obj As New Mon_SoLop
            obj.ID_mon = ID_mon
            obj.listLop = New List(Of Integer)
            obj.listLop.Add(ID_lop)
            listMon_SoLop.Add(obj)
        End If
    End Sub
    Public Sub Add(ByVal sk As Su_kien)
        ' Index takes the count before the append, so the first event gets 0 and each later one
        ' gets its list position.
        sk.Index = mSukien.Count
        mSukien.Add(sk)

        AddLop(sk.ID_mon, sk.ID_lop)
    End Sub
    ''' <summary>
    ''' Later events move down one place; their Index fields and the per-subject class record are
    ''' left unchanged.
    ''' </summary>
    Public Sub Remove(ByVal idx_sk As Integer)
        mSukien.RemoveAt(idx_sk)
    End Sub
    ReadOnly Property Count() As Integer
        Get
            Return mSukien.Count
        End Get
    End Property
    Default Property Sukien(ByVal idx As Integer) As Su_kien
        Get
            Return DirectCast(mSukien.Item(idx), Su_kien)
        End Get
        Set(ByVal Value As Su_kien)
            mSukien.Item(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Distinct ID_bm values in order of first appearance.
    ''' </summary>
    Public Function GetDistinctID_bm() As List(Of Integer)
        Dim Listbm As New List(Of Integer)

        For i = 0 To mSukien.Count - 1
            With Me.Sukien(i)
                If Listbm.Contains(.ID_bm) Then Continue For

                Listbm.Add(.ID_bm)
            End With
        Next

        Return Listbm
    End Function

    Public Function GetDistinctID_mon(ByVal ID_bm As Integer) As List(Of Integer)
        Dim ListMonHoc As New List(Of Integer)
        ' Runs in parallel with ListMonHoc; only the So_tiet of the first event seen for each
        ' subject is kept.
        Dim ListMonHoc_sotiet As New List(Of Integer)

        For i = 0 To mSukien.Count - 1
            With Me.Sukien(i)

                If .ID_bm = ID_bm Then
                    If ListMonHoc.Contains(.ID_mon) Then Continue For

                    ListMonHoc.Add(.ID_mon)
                    ListMonHoc_sotiet.Add(.So_tiet)
                End If
            End With
        Next

        '****Sap xep danh sach giam theo ListMonHoc_sotiet()
        '*****************Bang Mon With So_tiet from SuKien  
        Dim dt As New DataTable
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("So_tiet", GetType(Integer))
        dt.Columns.Add("So_lop", GetType(Integer))
        For i = 0 To ListMonHoc.Count - 1
            Dim dr As DataRow = dt.NewRow
            dr("ID_mon") = ListMonHoc(i)
            dr("So_tiet") = ListMonHoc_sotiet(i)

            Dim solop As Integer = 0
            ' Stays 0 when the subject has no entry in the class record.
            For j = 0 To listMon_SoLop.Count - 1
                If listMon_SoLop(j).ID_mon = ListMonHoc(i) Then
                    solop = listMon_SoLop(j).listLop.Count
                    Exit For
                End If
            Next
            dr("So_lop") = solop
            dt.Rows.Add(dr)
        Next

        '*****************Sap xep Bang Mon with So_tiet
        Dim mDatatView As DataView = dt.DefaultView
        ' Example: subjects A (4 periods, 2 classes), B (4, 3) and C (5, 1) come out as C, B, A.
        mDatatView.Sort = "So_tiet DESC, So_lop DESC"

        '******************get new listMonHoc
        Dim ls As New List(Of Integer)
        For i = 0 To mDatatView.Count - 1
            ls.Add(CInt(mDatatView.Item(i)("ID_mon")))
        Next

        Return ls
    End Function


    Public Function SuKienMon(ByVal ID_mon As Integer) As List(Of Su_kien)
        Dim ls As New List(Of Su_kien)

        For i = 0 To Me.Count - 1
            With Me.Sukien(i)
                If .ID_mon = ID_mon Then
                    ls.Add(Me.Sukien(i))
                End If
            End With
        Next

        Return ls
    End Function

    Public Function SuKienLop_Mon(ByVal ID_lop As Integer, ByVal ID_mon As Integer) As List(Of Su_kien)
        Dim ls As New List(Of Su_kien)
        For Each sk In Me.SuKienLop(ID_lop)
            If sk.ID_mon <> ID_mon Then
                Continue For
            End If
            ls.Add(sk)
        Next

        Return ls
    End Function
    ''' <summary>
    ''' Returns the Thu_dau_tien of the first matching event whose value is above -1; -1 means no
    ''' event of that class and subject has one.
    ''' </summary>
    Public Function SuKienLop_Mon_DauTien(ByVal ID_lop As Integer, ByVal ID_mon As Integer) As Integer
        For Each sk In Me.SuKienLop(ID_lop)
            If sk.ID_mon <> ID_mon Or sk.ID_lop <> ID_lop Then
                Continue For
            End If

            If sk.Thu_dau_tien > -1 Then
                Return sk.Thu_dau_tien
            Else
                Continue For
            End If
        Next
        Return -1
    End Function

    Property SuKienLop(ByVal ID_lop As Integer) As List(Of Su_kien)
        Get
            ' The getter builds a new list on each call, so adding to or removing from the
            ' returned list does not change the collection.
            Dim ls As New List(Of Su_kien)

            For i = 0 To mSukien.Count - 1
                Dim sk As Su_kien = Me.Sukien(i)
                If sk.ID_lop = ID_lop Then
                    ls.Add(sk)
                End If
            Next
            Return ls
        End Get
        Set(ByVal value As List(Of Su_kien))

        End Set
    End Property


    ''' <summary>
    ''' True as soon as any scheduled event of the class sits at day thu and period tiet;
    ''' unscheduled events are ignored.
    ''' </summary>
    Public Function Da_xep_lich_lop(ByVal thu As Integer, ByVal tiet As Integer, ByVal ID_lop As Integer) As Boolean
        Dim mDa_xep_lich As Boolean = False

        For i = 0 To mSukien.Count - 1

            With Me.Sukien(i)
                If .Thu = thu And .Tiet = tiet And .Da_xep_lich = True And .ID_lop = ID_lop Then
                    mDa_xep_lich = True
                    Exit For
                End If

            End With
        Next

        Return mDa_xep_lich
    End Function
    ''' <summary>
    ''' Same test as Da_xep_lich_lop, but matches on subject instead of class.
    ''' </summary>
    Public Function Da_xep_lich_mon(ByVal thu As Integer, ByVal tiet As Integer, ByVal ID_mon As Integer) As Boolean
        Dim mDa_xep_lich As Boolean = False

        For i = 0 To mSukien.Count - 1

            With Me.Sukien(i)
                If .Thu = thu And .Tiet = tiet And .Da_xep_lich = True And .ID_mon = ID_mon Then
                    mDa_xep_lich = True
                    Exit For
                End If

            End With
        Next

        Return mDa_xep_lich
    End Function

    ''' <summary>
    ''' Returns an empty list unless the event at idx is a combined period. Otherwise it collects
    ''' every combined-period event of the same subject and class that still has Tiet = -1,
    ''' including the event at idx itself when its Tiet is -1.
    ''' </summary>
    Public Function SuKienGhep(ByVal idx As Integer) As List(Of Su_kien)
        Dim mSukien_ghep As New List(Of Su_kien)

        With Me.Sukien(idx)
            If .Loai_tiet <> EnumNConst_TC.eLOAI_TIET.TIET_GHEP Then
                Return mSukien_ghep
            End If

            For i = 0 To mSukien.Count - 1
                With Me.Sukien(i)
                    If .Tiet = -1 And .Loai_tiet = EnumNConst_TC.eLOAI_TIET.TIET_GHEP Then
                        If Me.Sukien(idx).ID_mon = Me.Sukien(i).ID_mon And Me.Sukien(idx).ID_lop = Me.Sukien(i).ID_lop Then
                            mSukien_ghep.Add(Me.Sukien(i))
                        End If
                    End If
                End With
            Next
        End With
        Return mSukien_ghep
    End Function

    ''' <summary>
    ''' Counts every event of the class on day thu, whether or not it is flagged as scheduled.
    ''' </summary>
    Public Function SoCaHocTrongNgay(ByVal thu As Integer, ByVal ID_lop As Integer) As Integer
        Dim mSocahoc As Integer = 0
        For i = 0 To mSukien.Count - 1
            With Me.Sukien(i)
                If .Thu = thu And .ID_lop = ID_lop Then
                    mSocahoc = mSocahoc + 1
                End If
            End With
        Next
        Return mSocahoc
    End Function
End Class

''' <summary>
''' Per-subject record filled by Sukiens.AddLop; listLop stays Nothing until a list is assigned to
''' it.
''' </summary>
Public Class Mon_SoLop
    Private mID_mon As Integer
    Private mListLop As List(Of Integer)

    Property ID_mon() As Integer
        Get
            Return mID_mon
        End Get
        Set(ByVal value As Integer)
            mID_mon = value
        End Set
    End Property
    Property listLop() As List(Of Integer)
        Get
            Return mListLop
        End Get
        Set(ByVal value As List(Of Integer))
            mListLop = value
        End Set
    End Property
End Class
End Namespace
