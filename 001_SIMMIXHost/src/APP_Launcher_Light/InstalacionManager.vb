Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports GarvaLia
Imports Instalador_Light

Namespace Global.APP_Launcher_Light

    ''' <summary>
    ''' Talks to the company's server: whether it answers, which version of a product is the
    ''' newest, its download and the desktop shortcut.
    ''' </summary>
    Public Class InstalacionManager
        Public Shared ReadOnly Instance As New InstalacionManager

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the company's server (setting ServidorURL) answers through the proxy.
        ''' </summary>
        Public Function CheckForInternetConnection() As Boolean
            Try
                Dim peticion As WebRequest = WebRequest.Create(Global.SIMMIX_Host.My.MySettings.Default.ServidorURL)
                peticion.Timeout = 10000
                Using peticion.GetResponse()
                End Using
                Return True
            Catch ex As WebException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The newest version of producto and its hash, from the database's VERSIONES; both are
        ''' left as they are when the product has none.
        ''' </summary>
        Public Sub ObtenerVersiones(producto As String, ByRef version As String, ByRef hash As String)
            Dim fila As DataRow = New SqlBase().getDataRow("SELECT TOP 1 VERSION, HASH FROM VERSIONES WHERE PRODUCTO = @PRODUCTO ORDER BY ID DESC",
                                                          {"PRODUCTO"}, {producto})
            If fila IsNot Nothing Then
                version = fila("VERSION").ToString()
                hash = fila("HASH").ToString()
            End If
        End Sub

        ''' <summary>
        ''' Downloads the files of the newest version of the product, from the address URL_DESCARGAS of
        ''' the ENTORNOS constants ({URL_DESCARGAS}{producto}/{version}/{producto}.zip) through the proxy,
        ''' and writes them into entorno.pathLocal. grpProgress shows the progress and the buttons are
        ''' out of use meanwhile. False when anything fails.
        ''' </summary>
        Public Function descargarYGrabarFicheros(entorno As EntornoInstalacionModel, grpProgress As GroupBox, btnInstall As Control, btnProxy As Control) As Boolean
            Dim version As String = String.Empty
            Dim hash As String = String.Empty
            Dim barra As New ProgressBar With {.Dock = DockStyle.Fill}
            Dim zip As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
            btnInstall.Enabled = False
            btnProxy.Enabled = False
            grpProgress.Controls.Add(barra)
            grpProgress.Visible = True
            Try
                ObtenerVersiones(entorno.producto, version, hash)
                If String.IsNullOrEmpty(version) Then Return False
                entorno.version = version

                Dim url As String = String.Format("{0}{1}/{2}/{1}.zip", Constantes_Entorno.Instance.constantes("URL_DESCARGAS"), entorno.producto, version)
                Using cliente As New WebClient()
                    AddHandler cliente.DownloadProgressChanged, Sub(s, e) barra.Value = e.ProgressPercentage
                    Dim descarga = cliente.DownloadFileTaskAsync(url, zip)
                    While Not descarga.IsCompleted
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    End While
                    descarga.Wait()
                End Using
                barra.Value = 100
                grpProgress.Refresh()

                Using archivo As ZipArchive = ZipFile.OpenRead(zip)
                    For Each entrada As ZipArchiveEntry In archivo.Entries
                        Dim destino As String = Path.Combine(entorno.pathLocal, entrada.FullName)
                        Directory.CreateDirectory(Path.GetDirectoryName(destino))
                        entrada.ExtractToFile(destino, True)
                    Next
                End Using
                Return True

            Catch ex As Exception
                Return False
            Finally
                File.Delete(zip)
                grpProgress.Visible = False
                grpProgress.Controls.Remove(barra)
                btnInstall.Enabled = True
                btnProxy.Enabled = True
            End Try
        End Function

        ''' <summary>
        ''' A shortcut called name in folder, pointing at target, made through WScript.Shell.
        ''' </summary>
        Public Sub crearAccesoDirecto(target As String, folder As String, name As String)
            Dim shell As Object = CreateObject("WScript.Shell")
            Dim acceso As Object = shell.CreateShortcut(Path.Combine(folder, name & ".lnk"))
            acceso.TargetPath = target
            acceso.WorkingDirectory = Path.GetDirectoryName(target)
            acceso.Save()
        End Sub

    End Class

End Namespace
