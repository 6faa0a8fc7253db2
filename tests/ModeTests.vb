''' <summary>
''' Drives mainFrm's two ways of finding accounts. In online mode, a phone file tree found through
''' IPHONE_ROOT is copied into the temp documents folder. In manual mode, bwLoginWC reads a chosen
''' Documents folder. Both tests build an account with MakeAccount, an MD5-named folder with a DB
''' folder and a session file, and expect exactly that account listed with its ID shown as
''' wx******** next to its folder name.
''' </summary>
Public Class ModeTests
    ''' <summary>Makes an account's folder in documents, named by the ID's MD5, with a session file holding the ID.</summary>
    Public Shared Function MakeAccount(ByVal documents As String, ByVal accountId As String) As String
        Dim account As String = Path.Combine(documents, fileByteProcessor.GetMd5Hash(accountId))
        Directory.CreateDirectory(Path.Combine(account, "DB"))
        Directory.CreateDirectory(Path.Combine(account, "session", "data", "1"))
        ' The ID sits between two Chr(1) bytes in the session file, and the listed masked ID is
        ' taken from it.
        File.WriteAllText(Path.Combine(account, "session", "data", "1", "s"), Chr(1) & accountId & Chr(1))
        Return account
    End Function

    <Fact>
    Public Sub OnlineModeCopiesThePhonesDocumentsAndListsItsAccountsMasked()
        Dim phone As String = NewDir()
        ' Mimics the app layout on a jailbroken iOS device: an application folder holding
        ' MicroMessenger.app, with Documents beside it.
        Dim app As String = Path.Combine(phone, "private", "var", "mobile", "Applications", "A1")
        Directory.CreateDirectory(Path.Combine(app, "MicroMessenger.app"))
        Dim md5 As String = Path.GetFileName(MakeAccount(Path.Combine(app, "Documents"), "wxid_phone1"))
        ' The form treats IPHONE_ROOT as the connected phone's root; Finally clears it so later
        ' forms find no phone.
        Environment.SetEnvironmentVariable("IPHONE_ROOT", phone)
        Try
            Using frm As New mainFrm
                frm.Show()
                ' Device detection completes after Show, so the test waits for the online button
                ' to become enabled.
                WaitFor(Function() frm.btnOnlineMode.Enabled)
                Assert.Equal("iOS 设备（已越狱）已连接，已安装微信", frm.lblConnStatus.Text)

                frm.btnOnlineMode.PerformClick()
                WaitFor(Function() frm.Panel1.Visible)
                ' The copy lands under the temp folder's documents, keeping the account's folder
                ' name and session file.
                Assert.True(File.Exists(Path.Combine(Path.GetTempPath(), "documents", md5, "session", "data", "1", "s")))
                Dim account As ListViewItem = Assert.Single(frm.lstWCAccount.Items)
                Assert.Equal({"wx********", md5}, {account.SubItems(1).Text, account.SubItems(2).Text})
            End Using
        Finally
            Environment.SetEnvironmentVariable("IPHONE_ROOT", Nothing)
        End Try
    End Sub

    ''' <summary>The folder dialog and the MsgBoxes (a folder not ending in documents, an account without mm.sqlite) can't be driven here.</summary>
    <Fact>
    Public Sub ManualModeListsOnlyTheAccountFoldersAndSelectingOneEnablesAnalysis()
        Dim documents As String = Path.Combine(NewDir(), "Documents")
        Dim md5 As String = Path.GetFileName(MakeAccount(documents, "wxid_manual1"))
        ' These two folders have no DB or session file, one with a 32-character name, and
        ' Assert.Single below requires that neither is listed.
        Directory.CreateDirectory(Path.Combine(documents, "00000000000000000000000000000000"))
        Directory.CreateDirectory(Path.Combine(documents, "Library"))
        Using frm As New mainFrm
            frm.Show()
            frm.btnManualMode.PerformClick()
            ' What 浏览... does once the dialog gives a Documents folder.
            frm.txtFolder.Text = documents
            ' Starts the background listing the way the browse button would, since the folder
            ' dialog can't be driven here.
            frm.bwLoginWC.RunWorkerAsync(New mainFrm.loginWCArg With {.dataPath = documents})
            WaitFor(Function() frm.lstWCAccount.Items.Count > 0)

            Dim account As ListViewItem = Assert.Single(frm.lstWCAccount.Items)
            Assert.Equal({"wx********", md5}, {account.SubItems(1).Text, account.SubItems(2).Text})
            ' Analysis stays disabled until an account row is selected.
            Assert.False(frm.btnAnalysis.Enabled)
            account.Selected = True
            Assert.True(frm.btnAnalysis.Enabled)
        End Using
    End Sub
End Class
