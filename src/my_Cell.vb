''' <summary>
''' Holds a row and column index pair as two settable properties. Both start at -1, and the
''' three-argument constructor sets them from its first two arguments.
''' </summary>
Public Class my_Cell
    Public Sub New()

    End Sub
    Public Sub New(ByVal row As Integer, ByVal col As Integer, ByVal copy As Boolean)
        _row = row
        _col = col
    End Sub
    Private _row As Integer = -1
    Public Property Row() As Integer
        Get
            Return _row
        End Get
        Set(ByVal Value As Integer)
            _row = Value
        End Set
    End Property


    Private _col As Integer = -1
    Public Property Col() As Integer
        Get
            Return _col
        End Get
        Set(ByVal Value As Integer)
            _col = Value
        End Set
    End Property
End Class
