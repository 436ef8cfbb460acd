' Fetches the ReportName and ReportNote columns of the SYS_ReportView rows whose name equals the
' given report name.
Namespace DBManager
    ''' <summary>Report captions and notes in SYS_ReportView.</summary>
    Public Class ReportView_DAL
        Public Function Load_Report_Note(ByVal ReportName As String) As DataTable
            ' Params(0) makes a one-element array, which matches the single @ReportName
            ' placeholder in the query.
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@ReportName", ReportName)
            Return TELVILIOConnect.Connect.SelectTable("SELECT ReportName, ReportNote FROM SYS_ReportView WHERE ReportName = @ReportName", Params)
        End Function
    End Class
End Namespace
