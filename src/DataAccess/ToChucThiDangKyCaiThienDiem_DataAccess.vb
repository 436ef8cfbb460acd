Imports System.Data.SqlClient
Imports TELVILIO.Objects
Namespace DataAccess
    Public Class ToChucThiDangKyCaiThienDiem_DataAccess
    End Class
End Namespace
