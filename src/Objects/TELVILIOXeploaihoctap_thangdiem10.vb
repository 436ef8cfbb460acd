Namespace Objects
    Public Class TELVILIOXeploaihoctap_thangdiem10
        Inherits TELVILIOThangDiem
        Public Property ID_xep_loai As Integer
        Public Property Xep_loai As String = ""

        Public Function IDXepLoaiHocTap_thangdiem10(ByVal Diem As Double) As Integer
            Dim x As TELVILIOXeploaihoctap_thangdiem10 = Tim(Diem)
            Return If(x Is Nothing, 0, x.ID_xep_loai)
        End Function
        Public Function TELVILIOXeploaihoctap_thangdiem10(ByVal Diem As Double) As String
            Dim x As TELVILIOXeploaihoctap_thangdiem10 = Tim(Diem)
            Return If(x Is Nothing, "", x.Xep_loai)
        End Function
        ''' <summary>Share of the rows of dt (column ID_xep_loai) in each category: "Giỏi: 25%; Khá: 75%".</summary>
        Public Function PhantramXeploaihoctap(ByVal dt As DataTable) As String
            Dim kq As New List(Of String)
            ' Walks the inherited mList. When dt has rows, every category in mList appears in
            ' mList's order, and a category that no row matches shows as 0%.
            For Each x As TELVILIOXeploaihoctap_thangdiem10 In mList
                ' The filter is built as text, e.g. ID 3 gives "ID_xep_loai = 3". dt must have
                ' that column or Select throws.
                Dim dem As Integer = dt.Select("ID_xep_loai = " & x.ID_xep_loai).Length
                ' For an empty dt the check skips every category, so nothing is divided by zero
                ' and the result is "". Example: 1 of 3 rows gives 100/3 = 33.333…, formatted
                ' "33.33".
                If dt.Rows.Count > 0 Then kq.Add(x.Xep_loai & ": " & Format(dem * 100 / dt.Rows.Count, "##0.##") & "%")
            Next
            Return String.Join("; ", kq)
        End Function
    End Class
End Namespace
