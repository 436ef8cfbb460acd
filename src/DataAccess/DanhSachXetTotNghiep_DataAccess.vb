Imports System.Data.SqlClient
Imports TELVILIO.Objects
Namespace DataAccess
    Public Class DanhSachXetTotNghiep_DataAccess
    End Class
End Namespace
