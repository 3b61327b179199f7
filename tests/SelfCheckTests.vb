Imports System.IO
Imports Xunit

Public Class SelfCheckTests

    <Fact>
    Public Sub SelfCheckPassesAndLogsEveryCheck()
        ' Run must return 0, and its log must start with OK and include the libvlc-ok check.
        Assert.Equal(0, SelfCheck.Run())
        Dim log = File.ReadAllText(SelfCheck.LogPath)
        Assert.StartsWith("OK", log)
        Assert.Contains("libvlc-ok", log)
    End Sub

End Class
