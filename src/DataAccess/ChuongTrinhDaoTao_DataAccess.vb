Imports System.Data.SqlClient
Imports TELVILIO.Objects
Namespace DataAccess
    Public Class ChuongTrinhDaoTao_DataAccess
    End Class
End Namespace
