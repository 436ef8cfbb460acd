Imports System.Data.SqlClient
Imports TELVILIO.Objects
Namespace DataAccess
    Public Class Diem_DataAccess
    End Class
End Namespace
