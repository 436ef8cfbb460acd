' Makes sure a PLAN_NhipHoc row exists for a class and Ky_dang_ky, inserting a default row with
' Tu_tuan 1 and Den_tuan 52 when none is found.
Imports TELVILIOConnect.Connect
Public Class PLAN_NhipHoc_BLL
    Public Sub CheckNhipHoc(ByVal ID_lop As Integer, ByVal Ky_dang_ky As Integer)
        Dim dt = SelectTable("Select * FROM PLAN_NhipHoc WHERE ID_lop=" & ID_lop & " AND Ky_dang_ky=" & Ky_dang_ky)
        ' Existing rows are never modified, and a repeated call finds the inserted row and adds
        ' nothing.
        If dt.Rows.Count = 0 Then
            Dim str As String = "INSERT INTO PLAN_NhipHoc(ID_lop,Ky_dang_ky,Tu_tuan,Den_tuan) VALUES ( " &
                                    ID_lop & "," &
                                     Ky_dang_ky & ",1,52)"
            ExcuteQuerry(str)
        End If
    End Sub
End Class
