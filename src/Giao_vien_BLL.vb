''' <summary>
''' Passes every call unchanged to a single Giao_vien_DAL created in the constructor, with no
''' validation or error handling of its own. Besides list, insert, update and delete of
''' Giao_vien_model records, it hands an ID_cb to the DAL's Select_MonDay and Select_MonChuaDay to
''' get two lists of Giao_vien_mon_day_model entries. It also forwards inserts and deletes of single
''' such entries. All return values come straight from the DAL.
''' </summary>
Public Class Giao_vien_BLL
    Dim DAL As Giao_vien_DAL

    Sub New()
        DAL = New Giao_vien_DAL
    End Sub

    Public Function SelectAll() As List(Of Giao_vien_model)
        Return DAL.SelectAll
    End Function
    Public Function Insert(obj As Giao_vien_model) As Integer
        Return DAL.Insert(obj)
    End Function

    Public Function Update(ByVal obj As Giao_vien_model) As Boolean
        Return DAL.Update(obj)
    End Function

    Public Function Delete(ByVal Id_cb As Integer) As Boolean
        Return DAL.Delete(Id_cb)
    End Function
    Public Function Select_MonDay_ByGiaoVien(ByVal ID_cb As Integer) As List(Of Giao_vien_mon_day_model)

        Return DAL.Select_MonDay(ID_cb)
    End Function
    Public Function Select_MonChuaDay_ByGiaoVien(ByVal ID_cb As Integer) As List(Of Giao_vien_mon_day_model)

        Return DAL.Select_MonChuaDay(ID_cb)
    End Function
    Public Function Insert_MonDay(ByVal obj As Giao_vien_mon_day_model) As Integer

        Return DAL.Insert_MonDay(obj)
    End Function
    Public Function Delete_MonDay(ByVal obj As Giao_vien_mon_day_model) As Boolean

        Return DAL.Delete_MonDay(obj)
    End Function

End Class
