' ── Ayuda de las pruebas: el RalraLix.exe compilado, bajo mono, como lo arranca un usuario ──
' Cada hijo tiene su propio HOME (registro de Mono, escritorio, datos), TMPDIR y carpeta de trabajo.
Public Class Entorno
    Public ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "ralralix-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Home As String = Path.Combine(Raiz, "home"), Temp As String = Path.Combine(Raiz, "tmp")
    Public ReadOnly Trabajo As String = Path.Combine(Raiz, "trabajo"), Destino As String = Path.Combine(Raiz, "NorvoVia Lab")
    Public ReadOnly Escritorio As String = Path.Combine(Home, "Desktop")
    Public ReadOnly Datos As String = Path.Combine(Home, ".local", "share", "NorvoVia")
    Public ReadOnly Runtime As String = Path.Combine(Trabajo, "dotnet", "shared", "Microsoft.WindowsDesktop.App", "10.0.0")
    Public Shared ReadOnly Instalador As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RalraLix.exe")

    Public Sub New(Optional conRuntime As Boolean = True)
        For Each d In {Escritorio, Temp, Trabajo} : Directory.CreateDirectory(d) : Next
        If conRuntime Then Directory.CreateDirectory(Runtime)
    End Sub

    ''' <summary>Ejecuta exe con args y espera también a los procesos que lance (heredan su salida).</summary>
    Public Function Ejecutar(exe As String, args As String, Optional urlRuntime As String = Nothing) As Integer
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" {args}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Trabajo}
        psi.EnvironmentVariables("HOME") = Home : psi.EnvironmentVariables("TMPDIR") = Temp
        psi.EnvironmentVariables.Remove("XDG_DATA_HOME") : psi.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        If urlRuntime IsNot Nothing Then psi.EnvironmentVariables("NORVOVIA_URL_RUNTIME") = urlRuntime
        Using p = Process.Start(psi)
            p.StandardOutput.ReadToEnd() : p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Public Function Instalar(Optional extra As String = "", Optional urlRuntime As String = Nothing) As Integer
        Return Ejecutar(Instalador, $"/S ""/D={Destino}"" {extra}", urlRuntime)
    End Function

    ''' <summary>Valores de la clave de desinstalación en el registro de Mono de este HOME (Nothing si no está).</summary>
    Public Function Registro() As Dictionary(Of String, String)
        Dim f = Path.Combine(Home, ".mono", "registry", "CurrentUser", "software", "microsoft", "windows",
                             "currentversion", "uninstall", "norvovialab", "values.xml")
        If Not File.Exists(f) Then Return Nothing
        Return XDocument.Load(f).Root.Elements("value").ToDictionary(Function(v) v.Attribute("name").Value, Function(v) v.Value)
    End Function
End Class
