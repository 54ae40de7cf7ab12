Imports System.Configuration
Imports GarvaLia
Imports SIMMIX_Host

''' <summary>The launcher's start-up check, run as the program starts it.</summary>
<Collection("Lanzador")>
Public Class ArranqueTests
    ''' <summary>
    ''' Shared by all tests of collection Lanzador; Simmix(v) gives the path of the build at version
    ''' v.
    ''' </summary>
    Private ReadOnly f As StandInFixture

    Public Sub New(f As StandInFixture)
        Me.f = f
    End Sub

    <Fact>
    Public Sub Sin_instalar_muestra_la_ventana_con_Instalar()
        Try
            ' DeleteSetting throws ArgumentException when no Path is saved, which is already the
            ' wanted state.
            DeleteSetting(ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR, "Path")
        Catch ex As ArgumentException
        End Try
        ' The constructor pumps messages for two seconds, so the assertions see the state the
        ' launcher has reached by then.
        Dim a As New Arranque
        Assert.True(a.Visible)
        Assert.True(a.Formulario.btnInstall.Enabled)
        Assert.Empty(a.Mensajes)
        a.Formulario.Close()
    End Sub

    <Fact>
    Public Sub Instalado_y_al_dia_arranca_SIMMIX_sin_mostrarse()
        Dim carpeta As String = Arranque.Instalar(f.Simmix("2.0.0.0"))
        Dim a As New Arranque
        Assert.True(a.Formulario.IsDisposed)
        Assert.Empty(a.Mensajes)
        Assert.Contains("SIMMIX 2.0.0.0 started", Arranque.Arrancado(carpeta))
    End Sub

    <Fact>
    Public Sub Sin_servidor_avisa_y_no_arranca_nada()
        Dim carpeta As String = Arranque.Instalar(f.Simmix("2.0.0.0"))
        Dim servidor As Object = Global.SIMMIX_Host.My.MySettings.Default("ServidorURL")
        ' Nothing is expected to listen on loopback port 9, so the server check fails; the setting
        ' is shared by every test, hence the restore in Finally.
        Global.SIMMIX_Host.My.MySettings.Default("ServidorURL") = "http://127.0.0.1:9/"
        Try
            Dim a As New Arranque
            Assert.Contains("No se ha podido conectar a nuestro servidor.", a.Mensajes.Single())
            Assert.True(a.Visible)
            ' Empty means no SIMMIX.started appeared within Arrancado's 15 seconds.
            Assert.Equal("", Arranque.Arrancado(carpeta))
            a.Formulario.Close()
        Finally
            Global.SIMMIX_Host.My.MySettings.Default("ServidorURL") = servidor
        End Try
    End Sub

    <Fact>
    Public Sub Sin_version_en_el_servidor_y_sin_instalar_muestra_la_ventana()
        Arranque.Instalar(Nothing)
        Dim sql As New SqlBase
        ' With no row left for SIMMIX, ObtenerVersiones leaves the version empty.
        sql.executeNonQuery(New O_Conexion With {.ConnectionString = ConfigurationManager.ConnectionStrings("ConexionBD").ConnectionString}, "UPDATE VERSIONES SET PRODUCTO = 'OTRO'")
        Try
            Dim a As New Arranque
            Assert.True(a.Visible)
            a.Formulario.Close()
        Finally
            sql.executeNonQuery("UPDATE VERSIONES SET PRODUCTO = 'SIMMIX'")
        End Try
    End Sub

    <Fact>
    Public Sub Sin_base_de_datos_avisa_y_muestra_la_ventana()
        Dim cadenas As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        Dim buena As ConnectionStringSettings = cadenas("ConexionBD")
        cadenas.Remove(buena)
        ' An unreachable server with a one-second timeout makes the first query throw; the
        ' collection can be edited because the fixture cleared its read-only flags.
        cadenas.Add(New ConnectionStringSettings("ConexionBD", "Data Source=127.0.0.1,9;Connect Timeout=1"))
        Try
            Dim a As New Arranque
            Assert.Contains("SqlException", a.Mensajes.Single())
            Assert.True(a.Visible)
            a.Formulario.Close()
        Finally
            cadenas.Remove("ConexionBD")
            cadenas.Add(buena)
            ' Constantes_Entorno holds its own connection string, which is set back too so that
            ' later tests reach the database.
            Constantes_Entorno.Instance.o_conexion.ConnectionString = buena.ConnectionString
        End Try
    End Sub

    <Fact>
    Public Sub Solo_una_version_mayor_del_servidor_es_nueva()
        Using frm As New frmSIMMIX
            Assert.True(frm.comparaVersiones("1.2.3", "1.2.4"))
            Assert.True(frm.comparaVersiones("2.0", "2.0.0.1"))
            Assert.False(frm.comparaVersiones("2.0.0.0", "1.5.0.0"))
            Assert.False(frm.comparaVersiones("2.0.0.0", "2.0"))
        End Using
    End Sub

    <Fact>
    Public Sub Sin_el_exe_registrado_cuenta_como_no_instalado()
        Arranque.Instalar(Nothing)
        Dim a As New Arranque
        Assert.True(a.Visible)
        Assert.True(a.Formulario.btnInstall.Enabled)
        a.Formulario.Close()
    End Sub

    <Fact>
    Public Sub Un_exe_que_no_arranca_da_el_aviso_de_lanzar()
        Dim carpeta As String = Arranque.Instalar(f.Simmix("2.0.0.0"))
        ' Without its CLI header the file keeps its version but is no program that can start here.
        Dim exe As Byte() = File.ReadAllBytes(carpeta & "SIMMIX.exe")
        ' The PE header offset sits at &H3C; the data directories begin 96 bytes into the optional
        ' header for PE32 (magic &H10B), else 112, and directory 14, eight bytes long, is zeroed.
        Dim pe As Integer = BitConverter.ToInt32(exe, &H3C)
        Array.Clear(exe, pe + 24 + If(BitConverter.ToUInt16(exe, pe + 24) = &H10B, 96, 112) + 14 * 8, 8)
        File.WriteAllBytes(carpeta & "SIMMIX.exe", exe)
        Dim a As New Arranque
        ' The message still carries the version that the file reports.
        Assert.Contains("Ha habido una incidencia al lanzar SIMMIX (v2.0.0.0)", a.Mensajes.Single())
        Assert.True(a.Visible)
        a.Formulario.Close()
    End Sub
End Class
