' Holds events of mixed types in one ArrayList, with an untyped default indexer and three typed
' properties that read or write the same slot as Sukien_gv, Sukien_phong or Sukien_lop.
Imports TELVILIO.Objects

Namespace Bussines
Public Class SukienKhacs
    Private mSukien As New ArrayList

    Public Sub Add(ByVal sk As Object)
        mSukien.Add(sk)
    End Sub

    ReadOnly Property Count() As Integer
        Get
            Return mSukien.Count
        End Get
    End Property

    Default Property Sukien(ByVal idx As Integer) As Object
        Get
            Return mSukien.Item(idx)
        End Get
        Set(ByVal value As Object)
            mSukien.Item(idx) = value
        End Set
    End Property
    Property sk_gv(ByVal idx As Integer) As Sukien_gv
        Get
            ' DirectCast throws InvalidCastException when the item at idx is of another type, so
            ' the caller must know which type each index holds; the sibling typed properties
            ' behave the same way.
            Return DirectCast(mSukien.Item(idx), Sukien_gv)
        End Get
        Set(ByVal Value As Sukien_gv)
            mSukien.Item(idx) = Value
        End Set
    End Property
    Property sk_phong(ByVal idx As Integer) As Sukien_phong
        Get
            Return DirectCast(mSukien.Item(idx), Sukien_phong)
        End Get
        Set(ByVal Value As Sukien_phong)
            mSukien.Item(idx) = Value
        End Set
    End Property
    Property sk_lop(ByVal idx As Integer) As Sukien_lop
        Get
            Return DirectCast(mSukien.Item(idx), Sukien_lop)
        End Get
        Set(ByVal Value As Sukien_lop)
            mSukien.Item(idx) = Value
        End Set
    End Property
End Class
End Namespace
