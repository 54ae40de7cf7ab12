Imports GarvaLia

Namespace Global.APP_Launcher_Light

    Public Class AppServicioWebHelper

        ''' <summary>
        ''' Fills proxy from the settings that frmProxy saves (section PROXY of the product, the
        ''' password protected for the current user) and puts it to work for the web service client
        ''' and, with todosLosServicios, for every other web request of the program.
        ''' </summary>
        Public Shared Sub InicializarProxy(proxy As ClassProxy, todosLosServicios As Boolean, nombreAplicacion As String, aplicacion As String)
            proxy.UsarProxy = GetSetting(aplicacion, "PROXY", "UsarProxy", "0") <> "0"
            proxy.UsarProxyDefecto = GetSetting(aplicacion, "PROXY", "UsarProxyDefecto", "0") <> "0"
            proxy.url = GetSetting(aplicacion, "PROXY", "url", "")
            proxy.port = GetSetting(aplicacion, "PROXY", "port", "")
            proxy.dominio = GetSetting(aplicacion, "PROXY", "dominio", "")
            proxy.user = GetSetting(aplicacion, "PROXY", "user", "")
            proxy.password = GetSetting(aplicacion, "PROXY", "password", "")
            Try
                proxy.password = System.Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(proxy.password), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
            Catch ex As Exception
                ' A password saved before frmProxy protected it is read as it stands.
            End Try

            If Not proxy.UsarProxy Then
                proxy.IwebProxy = Nothing
            ElseIf proxy.UsarProxyDefecto Then
                proxy.IwebProxy = System.Net.WebRequest.GetSystemWebProxy
                proxy.IwebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
            Else
                Dim port As Integer
                If IsNumeric(proxy.port) Then port = proxy.port
                proxy.IwebProxy = New System.Net.WebProxy(proxy.url, port)
                If proxy.dominio = "" Then
                    proxy.IwebProxy.Credentials = New System.Net.NetworkCredential(proxy.user, proxy.password)
                Else
                    proxy.IwebProxy.Credentials = New System.Net.NetworkCredential(proxy.user, proxy.password, proxy.dominio)
                End If
            End If

            Global.SIMMIX_Host.webDs.Proxy = proxy.IwebProxy
            If todosLosServicios Then
                System.Net.WebRequest.DefaultWebProxy = proxy.IwebProxy
            End If
        End Sub

    End Class

End Namespace
