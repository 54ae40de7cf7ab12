Imports GarvaLia

''' <summary>
''' Lets the user edit the shared proxy settings held in proxy, apply them to webDs, test them, and
''' then save or discard them. On load it copies proxy's fields and the current webDs.Proxy into
''' proxyInicial, then fills the controls. The test button builds a proxy from the controls and runs
''' a one-row query through webDs.SqlToDs. Save writes the controls into proxy, rebuilds
''' webDs.Proxy, refreshes the snapshot and persists everything with SaveSetting. The check boxes
''' and the test button change shared state directly, so Cancel undoes them by copying the snapshot
''' back.
''' </summary>
Public Class frmProxy

    ''' <summary>
    ''' Holds the settings as they were when the form opened or was last saved, so Cancel can roll
    ''' back to them.
    ''' </summary>
    Dim proxyInicial As New ClassProxy

    ''' <summary>
    ''' Unchecking also clears the system-proxy box, so a disabled proxy never leaves system-proxy
    ''' mode set. Setting that box here fires chkProxyDefecto_CheckedChanged, which re-enables the
    ''' manual group.
    ''' </summary>
    Private Sub ChkProxy_CheckedChanged(sender As Object, e As EventArgs) Handles ChkProxy.CheckedChanged
        If ChkProxy.Checked = True Then
            proxy.UsarProxy = True
        Else
            proxy.UsarProxy = False
            If ChkProxyDefecto.Checked Then
                ChkProxyDefecto.Checked = False
                proxy.UsarProxyDefecto = False
            End If
        End If
        ' CheckState converts to Boolean: Unchecked (0) gives False, and Checked (1) gives True.
        GrAcceso.Enabled = ChkProxy.CheckState
    End Sub

    Private Sub btnProbar_Click(sender As Object, e As EventArgs) Handles btnProbar.Click
        Dim ds As New DataSet
        Dim sql As String = ""
        ' Nothing gives 0 for an Integer. If the port text is not numeric, port stays 0; for
        ' example, "8080" gives 8080 and "abc" gives 0.
        Dim port As Integer = Nothing
        Dim Proxymanual As System.Net.WebProxy
        Dim iWebProxy As System.Net.IWebProxy
        Dim Credenciales As System.Net.NetworkCredential

        Try
            If proxy.UsarProxy = True Then
                If ChkProxyDefecto.Checked = True Then
                    ' Uses the system proxy with the logged-on user's default network credentials,
                    ' and ignores the manual fields.
                    iWebProxy = System.Net.WebRequest.GetSystemWebProxy
                    iWebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
                    webDs.Proxy = iWebProxy
                Else
                    If IsNumeric(txtPort.Text) Then port = txtPort.Text
                    ' With an empty domain, the two-argument NetworkCredential is used; otherwise
                    ' the domain is passed as a third argument.
                    If txtDominio.Text = "" Then
                        Credenciales = New System.Net.NetworkCredential(TxtUser.Text, txtPassword.Text)
                        Proxymanual = New System.Net.WebProxy(txtUrl.Text, port)
                        Proxymanual.Credentials = Credenciales
                        webDs.Proxy = Proxymanual
                    Else
                        Credenciales = New System.Net.NetworkCredential(TxtUser.Text, txtPassword.Text, txtDominio.Text)
                        Proxymanual = New System.Net.WebProxy(txtUrl.Text, port)
                        Proxymanual.Credentials = Credenciales
                        webDs.Proxy = Proxymanual
                    End If
                End If
            Else
                webDs.Proxy = Nothing
            End If
            sql = "Select top 1 PRICARID from [4wm_2012].dbo.matrix d"
            ' The result must contain a table named "Table". A success message appears only when
            ' it has at least one row: zero rows show nothing, and any exception shows its
            ' message.
            ds = webDs.SqlToDs(sql, True, "YOUR_SERVICE_KEY", "Table", "4wm_2012")
            If ds.Tables("Table").Rows.Count > 0 Then
                MessageBox.Show("Ok.                                        ", "Testing connection.")
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Dim port As Integer
        Try
            With proxy
                ' CheckState is converted to Boolean here, in the same way as for
                ' GrAcceso.Enabled.
                .UsarProxy = ChkProxy.CheckState
                .UsarProxyDefecto = ChkProxyDefecto.CheckState
                .url = txtUrl.Text
                .port = txtPort.Text
                .dominio = txtDominio.Text
                .user = TxtUser.Text
                .password = txtPassword.Text
            End With
            With proxy
                If .UsarProxy = True Then

                    If .UsarProxyDefecto = True Then
                        proxy.IwebProxy = System.Net.WebRequest.GetSystemWebProxy
                        proxy.IwebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
                        webDs.Proxy = proxy.IwebProxy
                    Else
                        If IsNumeric(.port) Then port = .port
                        If .dominio = "" Then
                            proxy.IwebProxy = New System.Net.WebProxy(.url, port)
                            proxy.IwebProxy.Credentials = New System.Net.NetworkCredential(.user, .password)
                            webDs.Proxy = proxy.IwebProxy
                        Else
                            proxy.IwebProxy = New System.Net.WebProxy(.url, port)
                            proxy.IwebProxy.Credentials = New System.Net.NetworkCredential(.user, .password, .dominio)
                            webDs.Proxy = proxy.IwebProxy
                        End If

                    End If
                Else
                    webDs.Proxy = Nothing
                End If
            End With

            ' Refreshing the snapshot makes the saved values the new baseline, so a later Cancel
            ' will not revert them.
            proxyInicial.UsarProxy = proxy.UsarProxy
            proxyInicial.UsarProxyDefecto = proxy.UsarProxyDefecto
            proxyInicial.url = proxy.url
            proxyInicial.port = proxy.port
            proxyInicial.dominio = proxy.dominio
            proxyInicial.user = proxy.user
            proxyInicial.password = proxy.password

            ' Values are stored per user under the "SIMMIX" application name and the "PROXY"
            ' section.
            SaveSetting("SIMMIX", "PROXY", "UsarProxy", ChkProxy.CheckState)
            SaveSetting("SIMMIX", "PROXY", "UsarProxyDefecto", ChkProxyDefecto.CheckState)
            SaveSetting("SIMMIX", "PROXY", "url", txtUrl.Text)
            SaveSetting("SIMMIX", "PROXY", "port", txtPort.Text)
            SaveSetting("SIMMIX", "PROXY", "dominio", txtDominio.Text)
            SaveSetting("SIMMIX", "PROXY", "user", TxtUser.Text)
            ' The password is encrypted with DPAPI at CurrentUser scope, with no extra entropy,
            ' and stored as Base64. Only the same Windows user can unprotect it.
            SaveSetting("SIMMIX", "PROXY", "password", Convert.ToBase64String(Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(txtPassword.Text), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)))

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try

        ' The form closes even when saving threw and only the error message was shown.
        Me.Close()


    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        proxy.UsarProxy = proxyInicial.UsarProxy
        proxy.UsarProxyDefecto = proxyInicial.UsarProxyDefecto
        proxy.url = proxyInicial.url
        proxy.port = proxyInicial.port
        proxy.dominio = proxyInicial.dominio
        proxy.user = proxyInicial.user
        proxy.password = proxyInicial.password
        ' This restores the proxy object captured at load and discards any proxy set by testing.
        webDs.Proxy = proxyInicial.IwebProxy

        Me.Close()
    End Sub

    Private Sub chkProxyDefecto_CheckedChanged(sender As Object, e As EventArgs) Handles ChkProxyDefecto.CheckedChanged
        ' The manual host, port and credential fields are disabled while the system proxy is
        ' selected.
        grpConfManual.Enabled = Not ChkProxyDefecto.Checked
    End Sub

    Private Sub frmProxy_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The snapshot is taken before the controls are filled. Setting ChkProxy.Checked fires its
        ' handler, which writes back to proxy.
        proxyInicial.UsarProxy = proxy.UsarProxy
        proxyInicial.UsarProxyDefecto = proxy.UsarProxyDefecto
        proxyInicial.url = proxy.url
        proxyInicial.port = proxy.port
        proxyInicial.dominio = proxy.dominio
        proxyInicial.user = proxy.user
        proxyInicial.password = proxy.password
        proxyInicial.IwebProxy = webDs.Proxy

        ChkProxy.Checked = proxy.UsarProxy
        ChkProxyDefecto.Checked = proxy.UsarProxyDefecto
        txtUrl.Text = proxy.url
        txtPort.Text = proxy.port
        txtDominio.Text = proxy.dominio
        TxtUser.Text = proxy.user
        txtPassword.Text = proxy.password

        ' This matches the enable rule in ChkProxy_CheckedChanged, which does not fire if Checked
        ' is unchanged.
        GrAcceso.Enabled = ChkProxy.CheckState
    End Sub
End Class
