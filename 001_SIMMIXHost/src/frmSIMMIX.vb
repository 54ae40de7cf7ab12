Imports GarvaLia
Imports Instalador_Light
Imports System.IO
Imports APP_Launcher_Light

Public Class frmSIMMIX

    ''' <summary>
    ''' Holds the product name, install folder and version that every method here reads and updates.
    ''' </summary>
    Dim o_entornoInstalacion As New EntornoInstalacionModel
    Dim m_instalacion As APP_Launcher_Light.InstalacionManager = APP_Launcher_Light.InstalacionManager.Instance
    Dim m_ficheros As FicherosManager = Instalador_Light.FicherosManager.Instance

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            Me.Close()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The form starts at Opacity 0, so it becomes visible only where a branch sets Opacity to 1.
    ''' When the product is installed and nothing needs the user, it launches and closes without
    ''' ever appearing.
    ''' </summary>
    Private Sub frmSIMMIX_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            Dim versionREPO As String = String.Empty
            Dim hashREPO As String = String.Empty

            RecuperarInstalacionActual()

            ' Inicializamos proxy para todos los WebServices
            AppServicioWebHelper.InicializarProxy(proxy,
                                                  True, ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR)

            ' Constantes_Entorno is only initialised once a connection is found, so
            ' btnInstall_Click initialises it again.
            If m_instalacion.CheckForInternetConnection Then
                ' Inicializamos y obtenemos de la BBDD las constantes de ENTORNOS
                Constantes_Entorno.inicializar()

                m_instalacion.ObtenerVersiones(o_entornoInstalacion.producto, versionREPO, hashREPO)


                ' With no server version, neither install nor update is offered, and an installed
                ' product is still launched below (an uninstalled one shows the window).
                If Not String.IsNullOrEmpty(versionREPO) Then

                    ' "NoSeHaInstalado" is the default GetSetting returns when no path is
                    ' registered, or the value set when the registered exe is missing.
                    If o_entornoInstalacion.pathLocal = "NoSeHaInstalado" Then
                        'No está instalado
                        btnInstall.Enabled = True

                        Me.Opacity = 1
                        Me.Show()
                        Me.Refresh()

                    Else
                        'Está instalado
                        If comparaVersiones(o_entornoInstalacion.version, versionREPO) Then

                            If MessageBox.Show(String.Format("Se ha detectado una nueva versión de {0} (v{1}).{2}¿Desea instalarla?", o_entornoInstalacion.producto, versionREPO, vbCrLf), "Atención", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

                                ' This is set before the install so that messages show the new
                                ' version. InstalarNuevaVersion(False) keeps it, because
                                ' RecuperarInstalacionActual would reread the old file version.
                                o_entornoInstalacion.version = versionREPO

                                Me.Opacity = 1
                                Me.Show()
                                Me.Refresh()

                                If InstalarNuevaVersion(False) Then
                                    ' Reread after installing so that the launch below uses the
                                    ' new path and version.
                                    RecuperarInstalacionActual()
                                Else
                                    MessageBox.Show(String.Format("Ha ocurrido una incidencia al instalar {0} (v{1})", o_entornoInstalacion.producto, versionREPO), "Atención", MessageBoxButtons.OK)
                                    ' The failed install left the path at the launcher's folder.
                                    RecuperarInstalacionActual()

                                End If

                            End If


                        End If

                    End If

                End If
            Else
                MessageBox.Show("No se ha podido conectar a nuestro servidor." & vbCrLf & "Por favor revise su configuración de Proxy.",
                                     "Atención", MessageBoxButtons.OK)

                Me.Opacity = 1
                Me.Show()
                Me.Refresh()
                ' Returning here skips the launch, so the user can set up the proxy first.
                Return
            End If

            ' This is also reached when the user declines the update, the update fails or the
            ' installed version is current.
            If o_entornoInstalacion.pathLocal <> "NoSeHaInstalado" Then
                LanzarSimmix()

            Else
                Me.Opacity = 1
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Me.Opacity = 1

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when version1 counts as older than version2, which is what triggers the update
    ''' offer. For example, "1.2.3" against "1.2.4" returns True at the third part; a missing part
    ''' counts as 0.
    ''' </summary>
    Function comparaVersiones(ByVal version1 As String, ByVal version2 As String) As Boolean
        ' recorremos los numeros de las versiones para comparar cada uno
        Dim partes1 As String() = version1.Split(CChar("."))
        Dim partes2 As String() = version2.Split(CChar("."))
        For i As Integer = 0 To Math.Max(partes1.Length, partes2.Length) - 1
            Dim a As Integer = If(i < partes1.Length, Integer.Parse(partes1(i)), 0)
            Dim b As Integer = If(i < partes2.Length, Integer.Parse(partes2(i)), 0)


            If a < b Then
                Return True
            ElseIf a > b Then
                Return False
            End If
        Next
        Return False
    End Function

    Private Sub btnProxy_Click(sender As Object, e As EventArgs) Handles btnProxy.Click
        ' Proxy settings
        Dim sfrmProxy As frmProxy
        sfrmProxy = frmProxy
        Dim rect = Me.RectangleToScreen(Me.ClientRectangle)
        ' Si queremos que aparezca pegado al parent form en la parte superior derecha
        Dim left As Integer = rect.Left + rect.Width - sfrmProxy.Width
        ' Si queremos que aparezca pegado al parent form en la parte superior
        Dim top As Integer = rect.Top + 40

        sfrmProxy.StartPosition = FormStartPosition.CenterParent
        sfrmProxy.WindowState = FormWindowState.Minimized
        sfrmProxy.Show()
        ' Location is set after Show, so the position computed above is the one that takes effect.
        ' For a client area at left 100 and width 475 and a proxy form 300 wide, left is 275.
        sfrmProxy.Location = New Point(left, top)

        sfrmProxy.WindowState = FormWindowState.Normal
        sfrmProxy.Focus()
        sfrmProxy = Nothing


    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        ' Inicializamos proxy para todos los WebServices
        AppServicioWebHelper.InicializarProxy(proxy,
                                              True, ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR)

        ' Inicializamos y obtenemos de la BBDD las constantes de ENTORNOS
        Constantes_Entorno.inicializar()

        ' Disabled during the install so that a second click cannot start another one.
        btnInstall.Enabled = False
        Dim instalado As Boolean = InstalarNuevaVersion()

        btnInstall.Enabled = True
        If instalado Then LanzarSimmix()
    End Sub

    Private Sub RecuperarInstalacionActual()
        Me.o_entornoInstalacion.producto = ConstantesAplicacion.APLICACIONAINSTALAR

        ' recuperamos el path en los settings de la aplicacion
        Me.o_entornoInstalacion.pathLocal = GetSetting(ConstantesAplicacion.NOMBREAPLICACION, Me.o_entornoInstalacion.producto, "Path", "NoSeHaInstalado")

        ' comprobamos si encontramos nuetro exe en la ruta reguistrada
        Dim saPath As String = String.Format("{0}{1}", Me.o_entornoInstalacion.pathLocal, String.Format("{0}.exe", Me.o_entornoInstalacion.producto))

        ' pathLocal is joined to the exe name with no separator, so a stored path must end in a
        ' backslash, as in "C:\App\" + "SIMMIX.exe".
        If Me.o_entornoInstalacion.pathLocal <> "NoSeHaInstalado" Then
            ' comprobamos la existencia del fichero
            If Not File.Exists(saPath) Then
                ' si no está disponible
                ' reiniciamos la isntalación a vacio y salimos de aquí
                Me.o_entornoInstalacion.pathLocal = "NoSeHaInstalado"
                ' The version keeps its previous value when the exe is missing.
                Exit Sub
            Else
                ' si lo encontramos recuperamos la información de su versión actual
                ' comprobamos version actual instalada
                Me.o_entornoInstalacion.version = FileVersionInfo.GetVersionInfo(saPath).FileVersion
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the version resource fields of the file as a text block, one field per line.
    ''' </summary>
    Private Function FileVersion(dllPath As String) As String
        Try

            ' Si tenemos nuestro fichero lanzamos
            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(dllPath)

            Dim sb As New Text.StringBuilder
            sb.AppendLine("ProductName:     " & versionInfo.ProductName)
            sb.AppendLine("FileDescription: " & versionInfo.FileDescription)
            sb.AppendLine("FileVersion:     " & versionInfo.FileVersion)
            sb.AppendLine("ProductVersion:  " & versionInfo.ProductVersion)
            sb.AppendLine("Empresa:         " & versionInfo.CompanyName)
            sb.AppendLine("LegalCopyright:  " & versionInfo.LegalCopyright)

            Return sb.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Pass False when the caller has already set the version to show, since
    ''' RecuperarInstalacionActual would overwrite it.
    ''' </summary>
    Private Function InstalarNuevaVersion(Optional recuperarActual As Boolean = True) As Boolean
        Try

            If recuperarActual Then
                ' primero recuperamos la version actual de SIMMIX
                RecuperarInstalacionActual()
            End If


            ' Instalador_lIGHT
            Me.o_entornoInstalacion.pathLocal = AppDomain.CurrentDomain.BaseDirectory

            ' The path is saved to the registry only after a successful download, so a failure
            ' leaves the earlier path in place. The shortcut points to this launcher, not to the
            ' product exe, so every start goes through the version check.
            If Me.m_instalacion.descargarYGrabarFicheros(Me.o_entornoInstalacion, Me.grpProgress, Me.btnInstall, Me.btnProxy) Then

                ' actualizamos su nueva instalación
                SaveSetting(ConstantesAplicacion.NOMBREAPLICACION, Me.o_entornoInstalacion.producto, "Path", Me.o_entornoInstalacion.pathLocal)

                ' recuperamos la ruta del exe (la parte de la ruta, no el theExe)
                Dim contentPath As String = Application.ExecutablePath

                ' Creamos directo en el escritorio
                Me.m_instalacion.crearAccesoDirecto(contentPath, My.Computer.FileSystem.SpecialDirectories.Desktop, Me.o_entornoInstalacion.producto & "®")

            Else
                ' Hubo un error en el copiado de ficheros y no continuamos
                MessageBox.Show(String.Format("Ha habido una incidencia al instalar {0} (v{1})", Me.o_entornoInstalacion.producto, Me.o_entornoInstalacion.version), "Atención", MessageBoxButtons.OK)

                Return False
            End If


            Return True

        Catch ex As Exception
            MessageBox.Show(String.Format("Ha habido una incidencia al instalar {0} (v{1})", Me.o_entornoInstalacion.producto, Me.o_entornoInstalacion.version) & vbCrLf & ex.Message, "Atención", MessageBoxButtons.OK)

            Return False

        End Try

    End Function

    Private Sub btnLaunch_Click(sender As Object, e As EventArgs)

        LanzarSimmix()

    End Sub

    ' El objetivo de esta función es lanzar SIMMIX
    Private Sub LanzarSimmix()


        Try

            Dim o_Internet = New With {.IdUnico = String.Empty}

            App_Launcher.LaunchAPP(o_entornoInstalacion.pathLocal & o_entornoInstalacion.producto & ".exe", ConstantesAplicacion.APLICACIONAINSTALAR, o_Internet)

            ' The launcher closes once the product has been started.
            Me.Close()

        Catch ex As LaunchException
            MessageBox.Show(String.Format("Ha habido una incidencia al lanzar {0} (v{1}){2}{3}", Me.o_entornoInstalacion.producto, Me.o_entornoInstalacion.version, vbCrLf, ex.Message), "Atención", MessageBoxButtons.OK)
            Me.Opacity = 1

        Catch ex As Exception
            ' Other exceptions go to the caller; from Load they end in the ex.ToString message
            ' box.
            Throw

        End Try

    End Sub

End Class
