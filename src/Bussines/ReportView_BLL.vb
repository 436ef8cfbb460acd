' Reads report metadata through the data-access class: one method returns only the note text of
' the first row found, the other returns the whole table from the same query.
Imports TELVILIO.DBManager

Namespace Bussines
Public Class ReportView_BLL

    Public Function LoadReportNote(ByVal ReportName As String) As String
        Dim NoteCaption As String = ""
        Dim dbReport As New ReportView_DAL
        Dim tbReportCaption As DataTable

        tbReportCaption = dbReport.Load_Report_Note(ReportName)
        ' A report with no rows gives an empty string.
        If tbReportCaption.Rows.Count > 0 Then
            NoteCaption = CStr(tbReportCaption.Rows(0)("ReportNote"))
        End If

        Return NoteCaption
    End Function

    Public Function GetReport(ByVal ReportName As String) As DataTable
        Dim dbReport As New ReportView_DAL
        Return dbReport.Load_Report_Note(ReportName)

    End Function

End Class
End Namespace
