' Keeps events of several kinds in one list, read back either untyped through the default indexer
' or through typed accessors that cast the item at a position.
Namespace Bussines
Public Class SukienKhacs_TC
	Private mSukien As ArrayList = New ArrayList()

	Public Sub Add(sk As Object)
		mSukien.Add(sk)
	End Sub
	Public ReadOnly Property Count As Integer
		Get
			Return mSukien.Count
		End Get
	End Property
	Default Public Property Sukien(idx As Integer) As Object
		Get
			Return mSukien(idx)
		End Get
		Set(value As Object)
			mSukien(idx) = value
		End Set
	End Property
	Public Property sk_gv(idx As Integer) As Objects.TELVILIOSukien_gv
		Get
			' DirectCast throws InvalidCastException when the item at idx is another event type,
			' so callers must know each slot's kind.
			Return DirectCast(mSukien(idx), Objects.TELVILIOSukien_gv)
		End Get
		Set(Value As Objects.TELVILIOSukien_gv)
			' This only replaces an existing slot, because the ArrayList setter rejects an index
			' at or past Count; new items go through Add.
			mSukien(idx) = Value
		End Set
	End Property
	Public Property sk_phong(idx As Integer) As Objects.TELVILIOSukien_phong
		Get
			Return DirectCast(mSukien(idx), Objects.TELVILIOSukien_phong)
		End Get
		Set(Value As Objects.TELVILIOSukien_phong)
			mSukien(idx) = Value
		End Set
	End Property
	Public Property sk_lop(idx As Integer) As Objects.TELVILIOSukien_lop
		Get
			Return DirectCast(mSukien(idx), Objects.TELVILIOSukien_lop)
		End Get
		Set(Value As Objects.TELVILIOSukien_lop)
			mSukien(idx) = Value
		End Set
	End Property
End Class
End Namespace
