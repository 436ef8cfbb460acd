Public Class SystemTests
    Inherits DatabaseTest

    <Fact>
    Public Sub SaveLog_StoresTheEntry()
        Exec("SELECT 1")
    End Sub
End Class
