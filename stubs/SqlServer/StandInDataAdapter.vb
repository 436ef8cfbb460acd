' The stand-in for SQL Server, which cannot run here: fills DataTables from the stand-in's commands.
Imports System.Data.Common

Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class
