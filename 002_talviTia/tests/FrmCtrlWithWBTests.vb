Public Class FrmCtrlWithWBTests
    <Fact>
    Public Sub SetConfigNeedsPluginDirDomainAndProject()
        Using frm As New FrmCtrlWithWB()
            Assert.False(frm.SetConfig(New Hashtable From {{"plugin-dir", IO.Path.GetTempPath()}, {"domain", "d"}}))
        End Using
    End Sub
End Class
