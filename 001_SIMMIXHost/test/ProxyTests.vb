Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports GarvaLia
Imports SIMMIX_Host

''' <summary>The proxy dialog, opened from the launcher's window as a user does it.</summary>
<Collection("Lanzador")>
Public Class ProxyTests

    Public Sub New(f As StandInFixture)
        ' No exe is registered, so the launcher's window stays open for btnProxy.
        Arranque.Instalar(Nothing)
        For Each clave As String In {"UsarProxy", "UsarProxyDefecto", "url", "port", "dominio", "user", "password"}
            ' Every test starts from a PROXY section with both switches at "0" and the rest empty,
            ' the same defaults that InicializarProxy uses.
            SaveSetting("SIMMIX", "PROXY", clave, If(clave.StartsWith("Usar"), "0", ""))
        Next
    End Sub

    ''' <summary>Starts the launcher, opens the dialog and runs accion on it.</summary>
    Private Shared Function ConDialogo(accion As Action(Of frmSIMMIX, frmProxy)) As Arranque
        Return New Arranque(accion:=Sub(frm)
                                        Arranque.Pulsar(frm.btnProxy)
                                        ' The dialog is taken from the My.Forms default instance,
                                        ' and the launcher is closed once accion returns.
                                        accion(frm, Global.SIMMIX_Host.My.MyProject.Forms.frmProxy)
                                        frm.Close()
                                    End Sub)
    End Function

    <Fact>
    Public Sub Se_abre_arriba_a_la_derecha_con_lo_guardado()
        SaveSetting("SIMMIX", "PROXY", "url", "proxy.local")
        SaveSetting("SIMMIX", "PROXY", "port", "3128")
        ConDialogo(Sub(frm, p)
                       Dim zona As Rectangle = frm.RectangleToScreen(frm.ClientRectangle)
                       ' Top right of the launcher's client area, 40 pixels down: with a client
                       ' area at Right 800 and Top 100 and a dialog 300 wide, Location is (500,
                       ' 140).
                       Assert.Equal(New Point(zona.Right - p.Width, zona.Top + 40), p.Location)
                       Assert.Equal("proxy.local", p.txtUrl.Text)
                       Assert.Equal("3128", p.txtPort.Text)
                       Assert.False(p.ChkProxy.Checked)
                       p.Close()
                   End Sub)
    End Sub

    <Fact>
    Public Sub Las_casillas_activan_sus_grupos()
        ConDialogo(Sub(frm, p)
                       Assert.False(p.GrAcceso.Enabled)
                       p.ChkProxy.Checked = True
                       Assert.True(p.GrAcceso.Enabled)
                       p.ChkProxyDefecto.Checked = True
                       Assert.False(p.grpConfManual.Enabled)
                       ' Unticking ChkProxy also unticks ChkProxyDefecto, which is why ticking
                       ' ChkProxy again leaves the manual group enabled.
                       p.ChkProxy.Checked = False
                       Assert.False(p.ChkProxyDefecto.Checked)
                       Assert.False(p.GrAcceso.Enabled)
                       p.ChkProxy.Checked = True
                       Assert.True(p.grpConfManual.Enabled)
                       p.Close()
                   End Sub)
    End Sub

    <Fact>
    Public Sub Guardar_aplica_el_proxy_y_lo_deja_para_el_siguiente_arranque()
        ConDialogo(Sub(frm, p)
                       p.ChkProxy.Checked = True
                       p.txtUrl.Text = "proxy.local"
                       p.txtPort.Text = "3128"
                       p.TxtUser.Text = "ana"
                       p.txtPassword.Text = "clave"
                       p.btnGuardar.PerformClick()
                       Assert.Equal(New Uri("http://proxy.local:3128/"), CType(webDs.Proxy, WebProxy).Address)
                   End Sub)
        ' A fresh ClassProxy read back through InicializarProxy shows what the dialog saved; False
        ' leaves WebRequest.DefaultWebProxy as it was.
        Dim leido As New ClassProxy
        APP_Launcher_Light.AppServicioWebHelper.InicializarProxy(leido, False, ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR)
        Assert.True(leido.UsarProxy)
        Assert.Equal("proxy.local", leido.url)
        Assert.Equal("ana", CType(leido.IwebProxy.Credentials, NetworkCredential).UserName)
        ' The password comes back only after ProtectedData.Unprotect, while the stored text
        ' differs from it.
        Assert.Equal("clave", CType(leido.IwebProxy.Credentials, NetworkCredential).Password)
        Assert.NotEqual("clave", GetSetting("SIMMIX", "PROXY", "password"))
    End Sub

    <Fact>
    Public Sub Cancelar_devuelve_los_valores_del_principio()
        ConDialogo(Sub(frm, p)
                       p.ChkProxy.Checked = True
                       ' Ticking the box changes the shared proxy at once, before anything is
                       ' saved.
                       Assert.True(proxy.UsarProxy)
                       p.txtUrl.Text = "127.0.0.1"
                       p.txtPort.Text = "9"
                       p.btnProbar.PerformClick()
                       p.btnCancelar.PerformClick()
                       Assert.False(proxy.UsarProxy)
                       Assert.Null(webDs.Proxy)
                   End Sub)
    End Sub

    <Fact>
    Public Sub Probar_da_Ok_si_el_servicio_responde_y_si_no_el_error()
        ' webDs is shared by every test, so its address is kept here and restored in Finally.
        Dim servicio As String = webDs.Url
        Try
            Dim a As Arranque = ConDialogo(Sub(frm, p)
                                               p.btnProbar.PerformClick()
                                               ' A port just found free has nothing listening on
                                               ' it, so the second Probar reports an error.
                                               webDs.Url = "http://127.0.0.1:" & PuertoLibre() & "/ServicioDatos.asmx"
                                               p.btnProbar.PerformClick()
                                               p.Close()
                                           End Sub)
            ' Message 0 comes from the first Probar, against the configured service, and message 1
            ' from the second.
            Assert.StartsWith("Ok.", a.Mensajes(0))
            Assert.DoesNotContain("Ok.", a.Mensajes(1))
        Finally
            webDs.Url = servicio
        End Try
    End Sub

    Private Shared Function PuertoLibre() As Integer
        ' Binding port 0 lets the system pick a free port; stopping the listener releases it, and
        ' assigning to the function name returns it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PuertoLibre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function
End Class
