''' <summary>
''' Forwards list, insert, update and delete calls for Bo_mon_model records to one Bo_mon_DAL made
''' in the constructor, returning its results unchanged without checks of its own.
''' </summary>
Public Class Bo_mon_BLL
    Dim DAL As Bo_mon_DAL

    Sub New()
        DAL = New Bo_mon_DAL
    End Sub

    Public Function SelectAll() As List(Of Bo_mon_model)
        Return DAL.SelectAll
    End Function
    Public Function Insert(obj As Bo_mon_model) As Integer
        Return DAL.Insert(obj)
    End Function
    Public Function Update(obj As Bo_mon_model) As Boolean
        Return DAL.Update(obj)
    End Function

    Public Function Delete(ByVal ID_bm As Integer) As Boolean
        Return DAL.Delete(ID_bm)
    End Function

End Class
