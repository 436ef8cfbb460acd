''' <summary>
''' Forwards list, insert, update and delete calls for Mon_hoc_model records to one Mon_hoc_DAL made
''' in the constructor, returning its results unchanged without checks of its own.
''' </summary>
Public Class Mon_hoc_BLL
    Dim DAL As Mon_hoc_DAL

    Sub New()
        DAL = New Mon_hoc_DAL
    End Sub

    Public Function SelectAll() As List(Of Mon_hoc_model)
        Return DAL.SelectAll
    End Function
    Public Function Insert(obj As Mon_hoc_model) As Integer
        Return DAL.Insert(obj)
    End Function
    Public Function Update(obj As Mon_hoc_model) As Boolean
        Return DAL.Update(obj)
    End Function

    Public Function Delete(ByVal ID_mon As Integer) As Boolean
        Return DAL.Delete(ID_mon)
    End Function

End Class
