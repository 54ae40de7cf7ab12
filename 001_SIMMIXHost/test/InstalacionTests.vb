Imports System.Configuration
Imports GarvaLia
Imports SIMMIX_Host

''' <summary>Installing and updating SIMMIX from the launcher, as a user does it.</summary>
<Collection("Lanzador")>
Public Class InstalacionTests
    Private ReadOnly f As StandInFixture
    ''' <summary>
    ''' The fixture made BaseDirectory end in a separator, so it can equal the Path the launcher
    ''' saves for its own folder.
    ''' </summary>
    Private ReadOnly lanzador As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(f As StandInFixture)
        Me.f = f
        ' xUnit builds a new instance per test, so each test starts without the file whose lines
        ' count the launches.
        File.Delete(Path.Combine(lanzador, "SIMMIX.started"))
    End Sub

    Private Shared Function Ruta() As String
        ' NoSeHaInstalado comes back when no Path is saved.
        Return GetSetting(ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR, "Path", "NoSeHaInstalado")
    End Function

    <Fact>
    Public Sub Instalar_descarga_registra_crea_el_acceso_y_arranca()
        Arranque.Instalar(Nothing)
        Dim acceso As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "SIMMIX®.lnk")
        ' Deleted first so that the read below sees the shortcut this install wrote, a text file
        ' whose target is the launcher's exe, not SIMMIX.exe.
        File.Delete(acceso)
        Dim a As New Arranque(accion:=Sub(frm) Arranque.Pulsar(frm.btnInstall))
        Assert.Empty(a.Mensajes)
        Assert.True(a.Formulario.IsDisposed)
        Assert.Equal(lanzador, Ruta())
        Assert.Contains("TargetPath=" & Application.ExecutablePath, File.ReadAllText(acceso))
        Assert.Contains("SIMMIX 2.0.0.0 started", Arranque.Arrancado(lanzador))

        ' With the install in place, the next start launches at once; after the pause
        ' SIMMIX.started holds one line per launch, two in all.
        Dim siguiente As New Arranque
        Assert.True(siguiente.Formulario.IsDisposed)
        Threading.Thread.Sleep(1000)
        Assert.Equal(2, File.ReadAllLines(Path.Combine(lanzador, "SIMMIX.started")).Length)
    End Sub

    <Fact>
    Public Sub Actualizar_Si_instala_y_arranca_la_nueva_version()
        Arranque.Instalar(f.Simmix("1.0.0.0"))
        ' Yes answers the update question; the new version goes into the launcher's folder, which
        ' becomes the Path.
        Dim a As New Arranque(DialogResult.Yes)
        Assert.Contains("Se ha detectado una nueva versión de SIMMIX (v2.0.0.0)", a.Mensajes.Single())
        Assert.Equal(lanzador, Ruta())
        Assert.Contains("SIMMIX 2.0.0.0 started", Arranque.Arrancado(lanzador))
    End Sub

    <Fact>
    Public Sub Actualizar_No_arranca_la_version_instalada()
        Dim carpeta As String = Arranque.Instalar(f.Simmix("1.0.0.0"))
        ' No keeps the old Path and starts the installed 1.0.0.0.
        Dim a As New Arranque(DialogResult.No)
        Assert.Contains("Se ha detectado una nueva versión", a.Mensajes.Single())
        Assert.Equal(carpeta, Ruta())
        Assert.Contains("SIMMIX 1.0.0.0 started", Arranque.Arrancado(carpeta))
    End Sub

    <Fact>
    Public Sub Una_descarga_fallida_avisa_y_deja_la_ruta()
        Dim carpeta As String = Arranque.Instalar(f.Simmix("2.0.0.0"))
        Dim sql As New SqlBase
        ' Its higher ID makes it the row that ObtenerVersiones picks, and its download is expected
        ' to fail.
        Dim version As String = "INSERT INTO VERSIONES (PRODUCTO, VERSION, HASH) VALUES ('SIMMIX', '3.0.0.0', '')"
        sql.executeNonQuery(New O_Conexion With {.ConnectionString = ConfigurationManager.ConnectionStrings("ConexionBD").ConnectionString}, version)
        Try
            Dim a As New Arranque(DialogResult.Yes)
            ' Message 0 is the update question and message 1 the failure.
            Assert.Contains("Ha habido una incidencia al instalar SIMMIX (v3.0.0.0)", a.Mensajes(1))
            Assert.Equal(carpeta, Ruta())
            Assert.Contains("SIMMIX 2.0.0.0 started", Arranque.Arrancado(carpeta))

            Arranque.Instalar(Nothing)
            Dim b As New Arranque(accion:=Sub(frm) Arranque.Pulsar(frm.btnInstall))
            Assert.Contains("Ha habido una incidencia al instalar SIMMIX", b.Mensajes.Single())
            Assert.True(b.Visible)
            b.Formulario.Close()
        Finally
            sql.executeNonQuery("DELETE FROM VERSIONES WHERE VERSION = '3.0.0.0'")
        End Try
    End Sub
End Class
