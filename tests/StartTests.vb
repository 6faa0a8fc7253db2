<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub MainFormLoadsOnItsHomePanelInTrialMode()
        Using frm As New mainFrm
            frm.Show()
            Application.DoEvents()
            ' With no stored licence key the title carries the trial suffix, and the home panel
            ' Panel0 is shown.
            Assert.EndsWith("（试用版）", frm.Text)
            Assert.StartsWith(Global.melroVel.My.Resources.App_title, frm.Text)
            Assert.Equal("就绪", frm.statusBar.Text)
            Assert.True(frm.Panel0.Visible)
        End Using
    End Sub
End Class
