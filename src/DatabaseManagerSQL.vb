''' <summary>
''' System parameters for callers outside the grades part; they are read through
''' ThamSoHeThong_Bussines.
''' </summary>
Module DatabaseManagerSQL
    Public Function Doc_tham_so(ByVal Ten_tham_so As String) As Double
        Return New Bussines.ThamSoHeThong_Bussines().Doc_tham_so(Ten_tham_so)
    End Function
End Module
