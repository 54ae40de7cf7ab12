Imports System.Configuration
Imports System.Reflection
Imports GarvaLia
Imports Microsoft.Win32
Imports SIMMIX_Host

''' <summary>
''' Starts the stand-ins of stubs/ (start.sh) on the ports of the launcher's configuration, with
''' fresh data, for the whole collection. The tests change the launcher's saved settings (install
''' path, proxy) and its Desktop shortcut as the program does; Dispose puts back what was there.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Datos As String = Path.Combine(Path.GetTempPath(), "simmix-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly servidor As Process
    Private ReadOnly ajustes As New Dictionary(Of String(), String(,)) From {
        {{ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR}, Nothing}, {{"SIMMIX", "PROXY"}, Nothing}}
    Private ReadOnly aplicacionesNuevas As New List(Of String)
    Private ReadOnly acceso As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), ConstantesAplicacion.APLICACIONAINSTALAR & "®.lnk")
    Private ReadOnly accesoAnterior As Byte() = If(File.Exists(acceso), File.ReadAllBytes(acceso), Nothing)

    Public Sub New()
        For Each clave As String() In ajustes.Keys.ToList()
            ajustes(clave) = GetAllSettings(clave(0), clave(1))
            If Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & clave(0)) Is Nothing Then aplicacionesNuevas.Add(clave(0))
        Next
        ' The program's base folder ends in a separator, which the test domain's lacks.
        Dim dominio As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        If Not dominio.ApplicationBase.EndsWith("/") Then dominio.ApplicationBase &= "/"
        Dim raiz As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(raiz, "stubs"))
            raiz = Path.GetDirectoryName(raiz.TrimEnd("/"c))
        End While
        servidor = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}""", Path.Combine(raiz, "stubs/start.sh"), Datos)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        If servidor.StandardOutput.ReadLine() <> "ready" Then Throw New InvalidOperationException("the stand-ins did not start")
        ' Mono reads the test host's configuration, not this assembly's: ConexionBD is copied over,
        ' once the web service client (whose library swaps the configuration system) is made.
        webDs.Proxy = Nothing
        Dim cadenas As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        For Each campo As FieldInfo In GetType(ConfigurationElement).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Concat(GetType(ConfigurationElementCollection).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance))
            If campo.FieldType Is GetType(Boolean) AndAlso campo.Name.ToLower().Contains("readonly") Then campo.SetValue(cadenas, False)
        Next
        If cadenas("ConexionBD") Is Nothing Then cadenas.Add(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).ConnectionStrings.ConnectionStrings("ConexionBD"))
    End Sub

    ''' <summary>The SIMMIX stand-in built at version v.</summary>
    Public Function Simmix(v As String) As String
        Return Path.Combine(Datos, "build", v, "SIMMIX.exe")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        servidor.Kill()
        For Each a As KeyValuePair(Of String(), String(,)) In ajustes
            If GetAllSettings(a.Key(0), a.Key(1)) IsNot Nothing Then DeleteSetting(a.Key(0), a.Key(1))
            For i As Integer = 0 To If(a.Value Is Nothing, -1, a.Value.GetUpperBound(0))
                SaveSetting(a.Key(0), a.Key(1), a.Value(i, 0), a.Value(i, 1))
            Next
        Next
        For Each aplicacion As String In aplicacionesNuevas
            If Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & aplicacion) IsNot Nothing Then DeleteSetting(aplicacion)
        Next
        If accesoAnterior Is Nothing Then File.Delete(acceso) Else File.WriteAllBytes(acceso, accesoAnterior)
    End Sub
End Class

<CollectionDefinition("Lanzador")>
Public Class LanzadorCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class

''' <summary>
''' Runs frmSIMMIX as the program starts it, answering each message box with respuesta and
''' keeping its text.
''' </summary>
Public Class Arranque
    Public ReadOnly Mensajes As New List(Of String)
    Public ReadOnly Formulario As New frmSIMMIX

    Public Sub New(Optional respuesta As DialogResult = DialogResult.OK, Optional accion As Action(Of frmSIMMIX) = Nothing)
        Dim reloj As New Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           Mensajes.Add(String.Join(" ", f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) c.GetValue(f))))
                                           f.DialogResult = respuesta
                                       End If
                                   Next
                               End Sub
        reloj.Start()
        Formulario.Show()
        If accion IsNot Nothing AndAlso Not Formulario.IsDisposed Then accion(Formulario)
        Dim fin As Date = Date.Now.AddSeconds(2)
        While Date.Now < fin
            Application.DoEvents()
        End While
        reloj.Stop()
    End Sub

    Public ReadOnly Property Visible As Boolean
        Get
            Return Not Formulario.IsDisposed AndAlso Formulario.Opacity = 1
        End Get
    End Property

    ''' <summary>Clicks a control as a user does (the launcher's buttons are labels).</summary>
    Public Shared Sub Pulsar(control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' <summary>Registers folder as the product's install path, holding the exe at exe.</summary>
    Public Shared Function Instalar(exe As String) As String
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(carpeta)
        If exe IsNot Nothing Then File.Copy(exe, carpeta & "SIMMIX.exe")
        SaveSetting(ConstantesAplicacion.NOMBREAPLICACION, ConstantesAplicacion.APLICACIONAINSTALAR, "Path", carpeta)
        Return carpeta
    End Function

    ''' <summary>The lines the SIMMIX stand-in wrote in carpeta when it started, waiting a little.</summary>
    Public Shared Function Arrancado(carpeta As String) As String
        Dim fichero As String = Path.Combine(carpeta, "SIMMIX.started")
        Dim fin As Date = Date.Now.AddSeconds(15)
        While Not File.Exists(fichero) AndAlso Date.Now < fin
            Threading.Thread.Sleep(100)
        End While
        Return If(File.Exists(fichero), File.ReadAllText(fichero), "")
    End Function
End Class
