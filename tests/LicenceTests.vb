Imports System.Net

''' <summary>Registration through regWindow against the licence server stand-in on 127.0.0.1.</summary>
Public Class LicenceTests
    Implements IDisposable

    ''' <summary>
    ''' Name of the setting that holds the licence web service's address; the constructor points it
    ''' at the local listener and Dispose puts it back.
    ''' </summary>
    Private Const UrlSetting As String = "melroVel_licMgr_soap_server_service"
    Private ReadOnly server As HttpListener
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the value from before the
    ''' constructor overwrites the setting.
    ''' </summary>
    Private ReadOnly defaultUrl As Object = Global.melroVel.My.MySettings.Default(UrlSetting)

    Public Sub New()
        ' Binding to port 0 lets the system choose a free loopback port; the listener is stopped
        ' at once so licServer can listen there instead.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        server = licServer.Start(port)
        ' LastRequest is shared by every test, so it is cleared here and each test sees only the
        ' requests its own window made.
        licServer.LastRequest = Nothing
        Global.melroVel.My.MySettings.Default(UrlSetting) = "http://127.0.0.1:" & port & "/services.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Global.melroVel.My.MySettings.Default(UrlSetting) = defaultUrl
        server.Close()
    End Sub

    Private Function OpenRegWindow() As regWindow
        Dim reg As New regWindow
        reg.Show()
        ' DoEvents handles the messages queued by Show before the test starts clicking.
        Application.DoEvents()
        Return reg
    End Function

    <Fact>
    Public Sub EmptyCodeAsksForOneWithoutAskingTheServer()
        Using reg As regWindow = OpenRegWindow()
            reg.btnReg.PerformClick()
            Assert.Equal(340, reg.Height)
            reg.Button2.PerformClick()
            ' An empty code is refused by the window itself, so LastRequest stays Nothing and
            ' proves the server was never called.
            Assert.Equal("请输入注册码！", reg.labelresult.Text)
            Assert.Null(licServer.LastRequest)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedCodeIsAskedOfTheServerAndNothingIsStored()
        Using reg As regWindow = OpenRegWindow()
            Assert.Equal(New fingerprint().Value(), reg.txtMachinecode.Text)
            reg.txtRegcode.Text = "REFUSED-CODE"
            reg.Button2.PerformClick()
            Assert.Equal("注册码不正确！", reg.labelresult.Text)
            ' The request carries the code, then the machine code, then the sku resource, in that
            ' order.
            Assert.Equal(New String() {"REFUSED-CODE", reg.txtMachinecode.Text, Global.melroVel.My.Resources.sku}, licServer.LastRequest)
            Assert.NotEqual(DialogResult.OK, reg.DialogResult)
            Assert.Null(My.Computer.Registry.CurrentUser.OpenSubKey("bwelicensekey"))
            ' The server's refusal is read as its result, not lost as a failed call (-5).
            Dim args() As Object = {reg.txtMachinecode.Text, "REFUSED-CODE", CShort(1)}
            ' Reflection copies ByRef results back into the argument array, so args(2) holds the
            ' status that verifylicensekey_online wrote.
            Assert.False(CBool(CallPrivate(reg, "verifylicensekey_online", args)))
            Assert.Equal(CShort(licServer.Refused), CShort(args(2)))
        End Using
    End Sub

    <Fact>
    Public Sub StoredKeyTheServerRefusesLeavesTrialMode()
        My.Computer.Registry.CurrentUser.CreateSubKey("bwelicensekey").SetValue("regkey", "STORED-KEY")
        Try
            Assert.False(New regWindow().check_reg())
            Assert.Equal("STORED-KEY", licServer.LastRequest(0))
        Finally
            ' Finally deletes the key even after a failed assert, because the refused-code test
            ' expects no bwelicensekey subkey.
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree("bwelicensekey")
        End Try
    End Sub
End Class
