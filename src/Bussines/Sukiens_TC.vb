' Keeps an in-memory list of TELVILIOSu_kien objects and answers filtered lookups over it. Items
' enter through Add, which stamps each one with its insertion position as Identity. Every filter
' method scans the whole list in order through the default indexer. A Thu below zero marks an item
' as not yet placed, and a Thu of zero or more marks it as placed; several filters split on that
' test. Mapping turns any list of items into a DataTable, and CheckNhom_Thu_Tiet tests whether a
' period is still free for a Nhom_nganh.
Imports TELVILIO.Objects

Namespace Bussines
Public Class Sukiens_TC
    ''' <summary>
    ''' Holds the items in insertion order. Add and the indexer setter are the only writers, and
    ''' both take TELVILIOSu_kien, so the cast in the getter always matches the stored type.
    ''' </summary>
    Private mSukien As ArrayList

    Public Sub New()
        mSukien = New ArrayList
    End Sub
    Public Sub Add(sk As TELVILIOSu_kien)
        ' Identity is the list length before the add, so the first item gets 0 and the third gets
        ' 2. Remove and the indexer setter don't renumber, so after a Remove the remaining
        ' Identity values no longer match list positions.
        sk.Identity = mSukien.Count
        mSukien.Add(sk)


    End Sub
    Public Sub Remove(idx_sk As Integer)
        ' Takes a list position, not an Identity value. Every later item shifts down one place.
        mSukien.RemoveAt(idx_sk)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return mSukien.Count
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes by list position. The setter replaces the item without giving it an
    ''' Identity.
    ''' </summary>
    Default Public Property Sukien(idx As Integer) As TELVILIOSu_kien
        Get
            Return CType(mSukien(idx), TELVILIOSu_kien)
        End Get
        Set(ByVal Value As TELVILIOSu_kien)
            mSukien(idx) = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds one row per item of the list passed in, in that list's order, and ignores the stored
    ''' items. The dr("ID_cb") write reaches the ID_CB column because DataRow column lookup falls
    ''' back to a case-insensitive match when there is no exact one.
    ''' </summary>
    Public Function Mapping(list As List(Of TELVILIOSu_kien)) As DataTable
        Try
            Dim dt As New DataTable
            AddColumn(dt, "ID", GetType(Integer), "", -1)
            AddColumn(dt, "Identity", GetType(Integer), "", -1)
            AddColumn(dt, "ID_mon", GetType(Integer), "", -1)
            AddColumn(dt, "Ten_lop_hp", GetType(String), "Lớp tín chỉ", 120)
            AddColumn(dt, "ID_lop_tc", GetType(Integer), "", -1)
            AddColumn(dt, "So_tiet", GetType(Integer), "Số tiết", -1)
            AddColumn(dt, "Ho_ten", GetType(String), "Giáo viên", 300)
            AddColumn(dt, "Ten_phong", GetType(String), "", -1)
            AddColumn(dt, "Thu", GetType(Integer), "", -1)
            AddColumn(dt, "Tiet", GetType(Integer), "", -1)
            AddColumn(dt, "ID_CB", GetType(Integer), "", -1)
            For i As Integer = 0 To list.Count - 1
                Dim dr As DataRow = dt.NewRow
                dr("ID") = list(i).ID
                dr("Identity") = list(i).Identity
                dr("ID_mon") = list(i).ID_mon
                dr("Ten_lop_hp") = list(i).Ten_lop_hp
                dr("ID_lop_tc") = list(i).ID_lop_tc
                dr("So_tiet") = list(i).So_tiet
                dr("Thu") = list(i).Thu
                dr("Tiet") = list(i).Tiet
                dr("Ho_ten") = list(i).Hoten
                dr("Ten_phong") = list(i).Ten_phong
                dr("ID_cb") = list(i).ID_cb
                dt.Rows.Add(dr)
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns one row for each distinct ID_mon and Nhom_nganh pair, in first-seen order, using
    ''' only items whose ID is above zero. For items (5,A), (5,A) and (5,B), the Select finds a
    ''' match for the second item, so two rows result.
    ''' </summary>
    Public Function Distinct_Mon_Nhom() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_mon", GetType(Integer))
        dt.Columns.Add("Nhom_nganh", GetType(String))
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).ID > 0 Then
                If Sukien(i).Nhom_nganh = "" Then
                    Sukien(i).Nhom_nganh = ""


                End If
                If dt.Select("ID_mon='" & Sukien(i).ID_mon & "' AND Nhom_nganh='" & Sukien(i).Nhom_nganh & "'").Length = 0 Then
                    Dim dr As DataRow = dt.NewRow()
                    dr("ID_mon") = Sukien(i).ID_mon
                    dr("Nhom_nganh") = Sukien(i).Nhom_nganh
                    dt.Rows.Add(dr)
                End If
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' A type of 0 returns unplaced items (Thu below zero). A type of 1 returns placed items with
    ''' both Thu and Tiet at zero or more. A type of -1 returns every item matching ID_mon and
    ''' Nhom_nganh, and any other type gives an empty list.
    ''' </summary>
    Public Function GetBy_Mon_Nhom(ID_mon As Integer, Nhom_nganh As String, Optional type As Integer = 0) As List(Of TELVILIOSu_kien)
        Try
            Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
            Select Case type
                Case 0
                    'Sự kiện chưa xếp (sự kiện không thuộc sự kiện thời khóa biểu)
                    For i As Integer = 0 To mSukien.Count - 1
                        If Sukien(i).ID_mon = ID_mon And Sukien(i).Nhom_nganh = Nhom_nganh And Sukien(i).Thu < 0 Then
                            list.Add(Sukien(i))
                        End If
                    Next
                Case 1
                    'Sự kiện đã xếp (sự kiện thuộc sự kiện thời khóa biểu)
                    For i As Integer = 0 To mSukien.Count - 1
                        If Sukien(i).ID_mon = ID_mon And Sukien(i).Nhom_nganh = Nhom_nganh And Sukien(i).Thu >= 0 And Sukien(i).Tiet >= 0 Then
                            list.Add(Sukien(i))
                        End If
                    Next
                Case -1
                    'Tất cả sự kiện theo môn - nhóm
                    For i As Integer = 0 To mSukien.Count - 1
                        If Sukien(i).ID_mon = ID_mon And Sukien(i).Nhom_nganh = Nhom_nganh Then
                            list.Add(Sukien(i))
                        End If
                    Next
            End Select
            Return list
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' The values 0, 1 and -1 apply the same ID_lop_tc filter and return the same list. Any other
    ''' value returns an empty list.
    ''' </summary>
    Public Function GetBy_Lop_TC(ID_lop_tc As Integer, Optional type As Integer = 0) As List(Of TELVILIOSu_kien)
        Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
        Select Case type
            Case 0
                For i As Integer = 0 To mSukien.Count - 1
                    If Sukien(i).ID_lop_tc = ID_lop_tc Then
                        list.Add(Sukien(i))
                    End If
                Next
            Case 1
                For i As Integer = 0 To mSukien.Count - 1
                    If Sukien(i).ID_lop_tc = ID_lop_tc Then
                        list.Add(Sukien(i))
                    End If
                Next
            Case -1
                For i As Integer = 0 To mSukien.Count - 1
                    If Sukien(i).ID_lop_tc = ID_lop_tc Then
                        list.Add(Sukien(i))
                    End If
                Next
        End Select
        Return list
    End Function
    ''' <summary>
    ''' Matches on ID_mon_tc rather than ID_mon and keeps only unplaced items, those with Thu below
    ''' zero. LoadBy_Mon_Lop_Da_Xep is the matching lookup for placed items.
    ''' </summary>
    Public Function LoadBy_Mon_Lop(ID_mon_tc As Integer, ID_lop_tc As Integer) As List(Of TELVILIOSu_kien)
        Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).ID_mon_tc = ID_mon_tc And Sukien(i).ID_lop_tc = ID_lop_tc And Sukien(i).Thu < 0 Then
                list.Add(Sukien(i))


            End If
        Next
        Return list


    End Function
    ''' <summary>
    ''' Matches only items whose starting Tiet equals the given one. An item that starts earlier and
    ''' runs into that period is not returned, unlike the span test in CheckNhom_Thu_Tiet.
    ''' </summary>
    Public Function GetBy_Thu_Tiet(ID_mon As Integer, Thu As Integer, Tiet As Integer) As List(Of TELVILIOSu_kien)
        Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).ID_mon = ID_mon And Sukien(i).Tiet = Tiet And Sukien(i).Thu = Thu Then
                list.Add(Sukien(i))


            End If
        Next
        Return list
    End Function
    ''' <summary>
    ''' Returns False at the first item with the same Nhom_nganh and Thu whose period span covers
    ''' Tiet, and returns True only after scanning every item. An item at Tiet 2 with So_tiet 3 does
    ''' not block Tiet 5, since its span ends at 4. Unplaced items can match only when a negative
    ''' Thu is passed.
    ''' </summary>
    Public Function CheckNhom_Thu_Tiet(Nhom_nganh As String, Thu As Integer, Tiet As Integer) As Boolean
        'True: Còn trống
        'False: đù dính
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).Nhom_nganh = Nhom_nganh And Sukien(i).Thu = Thu Then
                Dim start_tiet As Integer = Sukien(i).Tiet
                ' The range is inclusive at both ends. An event at period 2 with 3 periods blocks
                ' periods 2 through 4.
                Dim end_tiet As Integer = start_tiet + Sukien(i).So_tiet - 1

                ' nếu nằm trong
                If Tiet >= start_tiet And Tiet <= end_tiet Then
                    Return False
                End If
            End If

        Next
        Return True

    End Function
    ''' <summary>
    ''' Unlike GetBy_Mon_Nhom with type 1, this lookup judges placement by Thu alone and does not
    ''' check Tiet.
    ''' </summary>
    Public Function LoadBy_Mon_Lop_Da_Xep(ID_mon_tc As Integer, ID_lop_tc As Integer) As List(Of TELVILIOSu_kien)
        Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).ID_mon_tc = ID_mon_tc And Sukien(i).ID_lop_tc = ID_lop_tc And Sukien(i).Thu >= 0 Then
                list.Add(Sukien(i))


            End If
        Next
        Return list


    End Function
    ''' <summary>
    ''' Returns the items of one ID_lop_tc placed on the given Thu and Ca_hoc, in list order. ID_mon
    ''' plays no part in the filter.
    ''' </summary>
    Public Function LoadBy_Mon_Thu_CaHoc(ID_lop_tc As Integer, Thu As Integer, Ca_hoc As Integer) As List(Of TELVILIOSu_kien)
        Dim list As List(Of TELVILIOSu_kien) = New List(Of TELVILIOSu_kien)()
        For i As Integer = 0 To mSukien.Count - 1
            If Sukien(i).ID_lop_tc = ID_lop_tc And Sukien(i).Thu = Thu And Sukien(i).Ca_hoc = Ca_hoc Then
                list.Add(Sukien(i))


            End If
        Next
        Return list


    End Function
End Class

End Namespace
