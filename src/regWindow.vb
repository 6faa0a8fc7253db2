Option Compare Text

''' <summary>
''' Registration dialog that shows this machine's fingerprint code, activates an entered key through
''' a SOAP licence service and stores accepted keys under HKCU\bwelicensekey.
''' </summary>
Public Class regWindow
    Private machinecode As String

    ''' <summary>
    ''' Sets the form height to 340 and hides the button, so this expansion happens once per form
    ''' instance.
    ''' </summary>
    Private Sub btnReg_Click(sender As Object, e As EventArgs) Handles btnReg.Click
        Me.Height = 340
        btnReg.Visible = False
    End Sub

    ''' <summary>
    ''' The machine code is computed once on load and kept in the field, which reg_software later
    ''' sends to the service.
    ''' </summary>
    Private Sub regWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim fp As New fingerprint
        machinecode = fp.Value()
        txtMachinecode.Text = machinecode
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Passes key, machine code and the sku resource to license_soap_activate; the numeric result
    ''' goes back through errCode, only 1 counts as success, and any exception (service or
    ''' conversion) sets errCode to -5 and returns False.
    ''' </summary>
    Private Function verifylicensekey_online(ByVal machinecode As String, ByVal licensekey As String, Optional ByRef errCode As Short = 1) As Boolean
        Try
            Dim result As Integer
            Dim sku As String = My.Resources.sku
            Dim licService As New licMgr.soap_server_service
            result = CInt(licService.license_soap_activate(licensekey, machinecode, sku))
            errCode = CShort(result)
            If result = 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            errCode = -5
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An empty box only shows a prompt; an accepted key is saved, the dialog returns OK and
    ''' closes, and a rejected key shows an error text; the cursor is reset on every path.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Cursor = Cursors.WaitCursor
        If txtRegcode.Text = "" Then
            labelresult.Text = "请输入注册码！"
        ElseIf reg_software() Then
            Dim regKey As Microsoft.Win32.RegistryKey
            ' CreateSubKey opens the key when it already exists, so registering again overwrites
            ' the stored regkey value.
            regKey = My.Computer.Registry.CurrentUser.CreateSubKey("bwelicensekey")
            regKey.SetValue("regkey", txtRegcode.Text)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        Else
            labelresult.Text = "注册码不正确！"
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Function reg_software() As Boolean
        Dim regcode As String = txtRegcode.Text
        If verifylicensekey_online(machinecode, regcode) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Check usable without showing the form: recomputes the machine code, then reads the stored
    ''' key; a missing key or value returns False without contacting the service, otherwise the key
    ''' is verified online on every call.
    ''' </summary>
    Public Function check_reg() As Boolean
        Dim fp As New fingerprint
        machinecode = fp.Value()
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.CurrentUser.OpenSubKey("bwelicensekey")
        If regKey Is Nothing Then
            Return False
        ElseIf regKey.GetValue("regkey") Is Nothing Then
            Return False
        ElseIf verifylicensekey_online(machinecode, CStr(regKey.GetValue("regkey"))) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Offline check: the key is base64 of an RSA PKCS#1 v1.5 signature over the SHA-1 hash of the
    ''' UTF-8 machine code, verified against the embedded public key; invalid base64 or any other
    ''' exception returns False.
    ''' </summary>
    Private Function verifylicensekey_old(ByVal machinecode As String, ByVal licensekey As String) As Boolean
        Try
            Dim rsaDeformatter As System.Security.Cryptography.RSAPKCS1SignatureDeformatter
            Dim signature() As Byte
            Dim hash() As Byte
            Dim publicKey As String
            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider
            publicKey = "<RSAKeyValue><Modulus>24m1bEnQIYhlrr3IgsCD1MVUcks0kX86cVd2K85AkKX/nCf7ehb4+rmXpdZdJnoJquDn9v0yw6CH6FV8YtmXVpZvOermkn33rsEjFE8gKE+ybcJzGBAyyBpW0vsv5eme74zARQ6avb7FFV8/fQmEWDEo+pQQSbrfWer9XP1jwok=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            rsa.FromXmlString(publicKey)
            rsaDeformatter = New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(rsa)
            rsaDeformatter.SetHashAlgorithm("SHA1")
            signature = Convert.FromBase64String(licensekey)
            Dim sha As New System.Security.Cryptography.SHA1Managed
            hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(machinecode))
            Return rsaDeformatter.VerifySignature(hash, signature)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("http://www.shop.example/buy_sch")
    End Sub

    ''' <summary>
    ''' Hovering the link switches the form's cursor to a hand; MouseLeave restores the default.
    ''' </summary>
    Private Sub LinkLabel1_MouseEnter(sender As Object, e As EventArgs) Handles LinkLabel1.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub LinkLabel1_MouseLeave(sender As Object, e As EventArgs) Handles LinkLabel1.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub
End Class
