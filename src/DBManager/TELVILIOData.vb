Imports TELVILIO.Bussines
Namespace DBManager
    ''' <summary>
    ''' Helpers that turn loaded data into display text.
    ''' </summary>
    Public Class TELVILIOData
        ''' <summary>
        ''' One line per session: class, periods shown one-based, and the clock times of the first
        ''' and last period when dtTiets (a period table: Tiet, Gio_bat_dau, Gio_ket_thuc) has them.
        ''' </summary>
        Public Shared Function GetListTiet(ByVal listSuKien As List(Of Su_kienModel), ByVal dtTiets As DataTable) As String
            Dim sTiet As String = String.Empty
            For Each sk As Su_kienModel In listSuKien
                Dim sGio As String = String.Empty
                Dim drBD() As DataRow = dtTiets.Select("Tiet = " & sk.Tiet)
                Dim drKT() As DataRow = dtTiets.Select("Tiet = " & (sk.Tiet + sk.So_tiet - 1))
                If drBD.Length > 0 And drKT.Length > 0 Then sGio = " (" & drBD(0)("Gio_bat_dau").ToString & "-" & drKT(0)("Gio_ket_thuc").ToString & ")"
                If sTiet <> String.Empty Then sTiet = sTiet & vbNewLine
                sTiet = sTiet & sk.Ten_lop_tc & ": " & (sk.Tiet + 1) & "-" & (sk.Tiet + sk.So_tiet) & sGio
            Next
            Return sTiet
        End Function
    End Class
End Namespace
