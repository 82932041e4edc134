Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports Microsoft.Win32

''' <summary>
''' Windows Forms window that is also the whole setup program. Main reads the command line and picks
''' one of three paths: two-phase uninstall, silent install, or the three-page wizard. The silent
''' path and the wizard both call InstalarEn and differ only in the callbacks they pass.
''' </summary>
Public Class Instalador

    ' ── Datos del producto (deben coincidir con el programa) ─────────────────
    Public Const NombreApp As String = "NorvoVia Lab"
    ''' <summary>
    ''' Also names the per-user data folder under LocalApplicationData that Desinstalar may delete,
    ''' and is written as the Publisher value.
    ''' </summary>
    Public Const Editor As String = "NorvoVia"
    ''' <summary>
    ''' Used without its extension to find running copies by process name, and as the target of
    ''' every shortcut.
    ''' </summary>
    Public Const Exe As String = "NorvoVia_Software.exe"
    ''' <summary>
    ''' Per-user key under HKCU, so no elevation is needed. InstalarEn writes it, RutaInstalada
    ''' reads InstallLocation from it, and Desinstalar deletes the whole tree.
    ''' </summary>
    Public Const ClaveRegistro As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\NorvoViaLab"
    ''' <summary>
    ''' An environment variable, when set, replaces the fixed runtime download address; the value is
    ''' read once, when the type is initialized.
    ''' </summary>
    Private Shared ReadOnly UrlRuntime As String = If(Environment.GetEnvironmentVariable("NORVOVIA_URL_RUNTIME"), "https://aka.ms/dotnet/10.0/windowsdesktop-runtime-win-x64.exe")

    Private Shared ReadOnly Primario As Color = Color.FromArgb(79, 70, 229)
    Private Shared ReadOnly Texto As Color = Color.FromArgb(15, 23, 42)
    Private Shared ReadOnly Suave As Color = Color.FromArgb(100, 116, 139)

    ''' <summary>
    ''' Taken from the installer's own assembly; it is shown on screen and passed to InstalarEn as
    ''' DisplayVersion.
    ''' </summary>
    Private ReadOnly version As String = Application.ProductVersion
    ''' <summary>
    ''' Percentage from 0 to 100 that the bar's Paint handler reads; only Paso changes it.
    ''' </summary>
    Private porcentaje As Integer
    ''' <summary>
    ''' True only while Instalar awaits InstalarEn; the FormClosing handler uses it to refuse
    ''' closing.
    ''' </summary>
    Private instalando As Boolean


    ' ══════════════════════════════════════════════════════════════════════════
    '  Punto de entrada
    ' ══════════════════════════════════════════════════════════════════════════
    <STAThread>
    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Lets the WebClient runtime download negotiate TLS 1.2 or 1.3.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        ' "/S" counts in any position and in any letter case.
        Dim silencioso As Boolean = args.Any(Function(a) a.Equals("/S", StringComparison.OrdinalIgnoreCase))

        ' Modo desinstalación
        If args.Length > 0 AndAlso args(0).Equals("/uninstall", StringComparison.OrdinalIgnoreCase) Then
            ' The second argument is the folder only when it is not a switch. For example,
            ' "/uninstall /S" gives Nothing, and Desinstalar then resolves the folder itself.
            Dim carpeta As String = If(args.Length > 1 AndAlso Not args(1).StartsWith("/"), args(1), Nothing)
            ' "/temp" is matched with Contains, which is exact and case-sensitive, unlike the
            ' other switches; only the relaunch built inside Desinstalar passes it.
            Desinstalar(carpeta, args.Contains("/temp"), silencioso, args.Any(Function(a) a.Equals("/borrardatos", StringComparison.OrdinalIgnoreCase)))
            Return
        End If

        ' Modo instalación silenciosa (/S)
        If silencioso Then
            ' Looks for an explicit target such as /D="C:\Apps\Lab". Substring(3) drops "/D=" and
            ' Trim removes the quotes, which leaves C:\Apps\Lab.
            Dim dir = args.FirstOrDefault(Function(a) a.StartsWith("/D=", StringComparison.OrdinalIgnoreCase))
            ' Without /D, the silent install goes to the registered location of an earlier
            ' install, or else to the per-user default folder.
            Dim destino As String = If(dir Is Nothing, If(RutaInstalada(), RutaPorDefecto()), dir.Substring(3).Trim(""""c))
            Try
                ' The progress callback does nothing, and confirmarCierre always returns True, so
                ' a running copy is closed without asking. GetResult blocks Main and rethrows the
                ' original exception instead of an AggregateException.
                InstalarEn(destino, Not args.Any(Function(a) a.Equals("/sinescritorio", StringComparison.OrdinalIgnoreCase)),
                           Application.ProductVersion, Sub(t, p, det)
                           End Sub, Function() True).GetAwaiter().GetResult()
                Environment.ExitCode = 0
            Catch ex As Exception
                Try
                    ' A failure to write the log is swallowed, so exit code 1 is still set.
                    File.WriteAllText(Path.Combine(Path.GetTempPath(), "DorlaDex.log"), ex.ToString())
                Catch
                End Try
                Environment.ExitCode = 1
            End Try
            Return
        End If

        ' With neither /uninstall nor /S, the wizard runs.
        Application.Run(New Instalador)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '  Interfaz gráfica
    ' ══════════════════════════════════════════════════════════════════════════
    Public Sub New()
        Text = "Instalar NorvoVia Lab"
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(780, 480)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.75!)
        Try
            ' A missing or unreadable embedded icon leaves the default form icon; PintarLateral
            ' then draws no logo if Icon is Nothing.
            Using s = GetType(Instalador).Assembly.GetManifestResourceStream("NorvoVia.ico")
                If s IsNot Nothing Then Icon = New Icon(s)
            End Using
        Catch
        End Try

        lateral = New Panel With {.Dock = DockStyle.Left, .Width = 250}
        AddHandler lateral.Paint, AddressOf PintarLateral

        pagInicio = PaginaInicio()
        pagProgreso = PaginaProgreso()
        pagFin = PaginaFin()

        ' The side panel is added after the Fill pages. Docking lays out the last-added control
        ' first, so lateral takes the left 250 px and each page fills only the rest.
        For Each p In {pagInicio, pagProgreso, pagFin}
            p.Dock = DockStyle.Fill
            Controls.Add(p)
        Next
        Controls.Add(lateral)
        Mostrar(pagInicio)

        ' Blocks both the close button and Alt+F4 while files are being written.
        AddHandler FormClosing, Sub(s, e)
                                    If instalando Then e.Cancel = True
                                End Sub
    End Sub

    ''' <summary>
    ''' Creates the shared button style: a filled indigo button when esPrincipal is set, otherwise a
    ''' white button with a grey border.
    ''' </summary>
    Private Function Boton(t As String, esPrincipal As Boolean) As Button
        Dim b As New Button With {
            .Text = t, .Size = New Size(140, 40), .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 10.0!),
            .BackColor = If(esPrincipal, Primario, Color.White),
            .ForeColor = If(esPrincipal, Color.White, Texto)}
        b.FlatAppearance.BorderColor = If(esPrincipal, Primario, Color.FromArgb(203, 213, 225))
        b.FlatAppearance.MouseOverBackColor = If(esPrincipal, Color.FromArgb(67, 56, 202), Color.FromArgb(241, 245, 249))
        Return b
    End Function

    ''' <summary>
    ''' Adds a large heading at a fixed position and a two-line grey subtitle below it to page p.
    ''' </summary>
    Private Sub Titulo(p As Panel, t As String, subtitulo As String)
        p.Controls.Add(New Label With {.Text = t, .Font = New Font("Segoe UI Semibold", 17.0!), .ForeColor = Texto,
                                       .AutoSize = True, .Location = New Point(36, 30)})
        p.Controls.Add(New Label With {.Text = subtitulo, .Font = New Font("Segoe UI", 10.0!), .ForeColor = Suave,
                                       .Location = New Point(38, 72), .Size = New Size(470, 44)})
    End Sub

    Private Function PaginaInicio() As Panel
        Dim p As New Panel With {.BackColor = Color.White}
        Titulo(p, "Instalar NorvoVia Lab " & version,
               "Sistema de gestión para talleres de servicio técnico: motos, línea blanca, computación y celulares.")

        p.Controls.Add(New Label With {.Text = "Carpeta de instalación", .Font = New Font("Segoe UI Semibold", 9.0!),
                                       .ForeColor = Suave, .AutoSize = True, .Location = New Point(38, 140)})
        ' Starts from the registered install folder when there is one, so an update lands on top
        ' of the earlier copy.
        txtDestino = New TextBox With {.Location = New Point(38, 162), .Width = 360,
                                       .Font = New Font("Segoe UI", 10.0!), .Text = If(RutaInstalada(), RutaPorDefecto())}
        Dim explorar = Boton("Examinar...", False)
        explorar.Size = New Size(104, 28) : explorar.Font = New Font("Segoe UI", 9.0!) : explorar.Location = New Point(406, 160)
        AddHandler explorar.Click, AddressOf Examinar

        chkEscritorio = New CheckBox With {.Text = "Crear acceso directo en el escritorio", .Checked = True,
                                           .AutoSize = True, .Location = New Point(38, 206), .ForeColor = Texto}
        chkTerminos = New CheckBox With {.Text = "Acepto los términos de uso", .Checked = False,
                                         .AutoSize = True, .Location = New Point(38, 236), .ForeColor = Texto}
        Dim verTerm As New LinkLabel With {.Text = "Leer términos", .AutoSize = True, .Location = New Point(236, 237),
                                           .LinkColor = Primario}
        AddHandler verTerm.LinkClicked, AddressOf MostrarTerminos

        ' The first sentence appears only when RutaInstalada finds an existing folder.
        Dim nota As New Label With {.Location = New Point(38, 280), .Size = New Size(470, 70), .ForeColor = Suave,
                                    .Font = New Font("Segoe UI", 9.0!),
                                    .Text = If(RutaInstalada() IsNot Nothing,
                                        "Se detectó una instalación anterior: se actualizará conservando todos tus datos." & vbCrLf, "") &
                                        "No requiere permisos de administrador. Si falta el componente .NET 10 de Microsoft, se descargará e instalará automáticamente."}

        ' Installing stays disabled until the terms box is ticked; the CheckedChanged handler
        ' keeps the two in step.
        btnInstalar = Boton("Instalar", True) : btnInstalar.Location = New Point(372, 410) : btnInstalar.Enabled = False
        AddHandler chkTerminos.CheckedChanged, Sub() btnInstalar.Enabled = chkTerminos.Checked
        AddHandler btnInstalar.Click, AddressOf AlInstalar
        btnCancelar = Boton("Cancelar", False) : btnCancelar.Location = New Point(222, 410)
        AddHandler btnCancelar.Click, Sub() Close()

        p.Controls.AddRange({txtDestino, explorar, chkEscritorio, chkTerminos, verTerm, nota, btnInstalar, btnCancelar})
        ' Pressing Enter triggers Instalar, but a disabled button ignores it, so the terms rule
        ' still holds.
        AcceptButton = btnInstalar
        Return p
    End Function

    Private Function PaginaProgreso() As Panel
        Dim p As New Panel With {.BackColor = Color.White}
        Titulo(p, "Instalando...", "Esto puede tardar unos momentos. No cierres esta ventana.")
        lblPaso = New Label With {.Location = New Point(38, 170), .Size = New Size(470, 24),
                                  .Font = New Font("Segoe UI Semibold", 10.5!), .ForeColor = Texto}
        ' Barra de progreso pintada (sin efectos visuales predeterminados de Windows)
        barra = New Panel With {.Location = New Point(38, 204), .Size = New Size(470, 12)}
        ' Draws an 8 px grey track and fills its left part in proportion to porcentaje. For
        ' example, a width of 470 at 40% gives CInt(470 * 40 / 100.0) = 188 px.
        AddHandler barra.Paint, Sub(s, e)
                                    Dim g = e.Graphics
                                    g.SmoothingMode = SmoothingMode.AntiAlias
                                    g.Clear(Color.White)
                                    Using fondo As New SolidBrush(Color.FromArgb(226, 232, 240))
                                        g.FillRectangle(fondo, 0, 2, barra.Width, 8)
                                    End Using
                                    Using relleno As New SolidBrush(Primario)
                                        g.FillRectangle(relleno, 0, 2, CInt(barra.Width * porcentaje / 100.0), 8)
                                    End Using
                                End Sub
        lblDetalle = New Label With {.Location = New Point(38, 226), .Size = New Size(470, 60),
                                     .Font = New Font("Segoe UI", 9.0!), .ForeColor = Suave}
        p.Controls.AddRange({lblPaso, barra, lblDetalle})
        Return p
    End Function

    Private Function PaginaFin() As Panel
        Dim p As New Panel With {.BackColor = Color.White}
        Titulo(p, "¡Instalación completada!",
               "NorvoVia Lab está listo para usarse. Encontrarás el acceso directo en el escritorio y en el menú Inicio.")

        chkAbrir = New CheckBox With {.Text = "Abrir NorvoVia Lab ahora", .Checked = True,
                                      .AutoSize = True, .Location = New Point(38, 150), .ForeColor = Texto}

        btnFinalizar = Boton("Finalizar", True) : btnFinalizar.Location = New Point(372, 410)
        AddHandler btnFinalizar.Click, AddressOf Finalizar
        p.Controls.AddRange({chkAbrir, btnFinalizar})
        Return p
    End Function

    ''' <summary>
    ''' Exactly one page is visible at a time. The side panel is invalidated so it repaints with the
    ''' page change.
    ''' </summary>
    Private Sub Mostrar(p As Panel)
        For Each x In {pagInicio, pagProgreso, pagFin} : x.Visible = (x Is p) : Next
        lateral.Invalidate()
    End Sub

    ''' <summary>
    ''' Progress callback handed to InstalarEn. It can be called from worker threads (zip extraction
    ''' and WebClient events), so it re-posts itself to the UI thread with BeginInvoke. A Nothing
    ''' message or detail, or a pct below 0, keeps the current value. For example, Paso(Nothing, 57,
    ''' "x") changes only the bar and the detail text.
    ''' </summary>
    Private Sub Paso(mensaje As String, Optional pct As Integer = -1, Optional detalle As String = Nothing)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Paso(mensaje, pct, detalle)))
            Return
        End If
        If mensaje IsNot Nothing Then lblPaso.Text = mensaje
        If pct >= 0 Then porcentaje = pct : barra.Invalidate()
        If detalle IsNot Nothing Then lblDetalle.Text = detalle
    End Sub

    Private Sub PintarLateral(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics, area = lateral.ClientRectangle
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using gb As New LinearGradientBrush(area, Color.FromArgb(30, 27, 75), Primario, 70.0F)
            g.FillRectangle(gb, area)
        End Using
        Using claro As New SolidBrush(Color.FromArgb(20, 255, 255, 255))
            g.FillEllipse(claro, area.Width - 140, -90, 260, 260)
            g.FillEllipse(claro, -100, area.Height - 170, 240, 240)
        End Using
        If Icon IsNot Nothing Then
            Using ic As New Icon(Icon, 64, 64)
                g.DrawIcon(ic, New Rectangle(30, 40, 64, 64))
            End Using
        End If
        Using fuenteNombre As New Font("Segoe UI Semibold", 15.0!), fuenteTexto As New Font("Segoe UI", 9.5!), fuentePie As New Font("Segoe UI", 8.5!)
            TextRenderer.DrawText(g, NombreApp, fuenteNombre, New Point(28, 116), Color.White)
            TextRenderer.DrawText(g, "Versión " & version, fuenteTexto, New Point(30, 148), Color.FromArgb(199, 210, 254))
            Dim y As Integer = 210
            For Each f In {"Recepción con fotos y checklist", "Avisos por WhatsApp", "Inventario, ventas y caja", "Reportes y actualizaciones"}
                TextRenderer.DrawText(g, "✓  " & f, fuenteTexto, New Point(30, y), Color.FromArgb(224, 231, 255))
                y += 28
            Next
            ' The year in the footer is taken from the clock each time the panel paints.
            TextRenderer.DrawText(g, "© " & DateTime.Now.Year & " NorvoVia", fuentePie,
                                  New Point(30, area.Height - 34), Color.FromArgb(165, 180, 252))
        End Using
    End Sub

    Private Shared Function Terminos() As String
        Return "NorvoVia Lab — Términos de uso" & vbCrLf & vbCrLf &
               "1. Este software se licencia, no se vende. Su uso está permitido en los equipos del negocio autorizado." & vbCrLf &
               "2. Queda prohibida la copia, redistribución o modificación sin autorización de NorvoVia." & vbCrLf &
               "3. El usuario es responsable de los datos que registra y de mantener respaldos periódicos (el sistema incluye respaldos automáticos)." & vbCrLf &
               "4. NorvoVia no se responsabiliza por pérdidas derivadas de fallas de hardware, virus o uso indebido." & vbCrLf &
               "5. Las actualizaciones se descargan desde el repositorio oficial de NorvoVia."
    End Function

    ' ── Helpers ───────────────────────────────────────────────────────────────
    Private Shared Function RutaInstalada() As String
        ' Returns InstallLocation only when the value is non-empty and the folder still exists. A
        ' missing key (k is Nothing), a non-string value or any registry error gives Nothing.
        Try
            Using k = Registry.CurrentUser.OpenSubKey(ClaveRegistro)
                Dim ruta As String = TryCast(k?.GetValue("InstallLocation"), String)
                If Not String.IsNullOrEmpty(ruta) AndAlso Directory.Exists(ruta) Then Return ruta
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    Private Shared Function RutaPorDefecto() As String
        ' Per-user folder, LocalApplicationData\Programs\NorvoVia Lab, which needs no
        ' administrator rights.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs", NombreApp)
    End Function

    Private Shared Function RuntimeInstalado() As Boolean
        ' A 32-bit process gets the "(x86)" folder from ProgramFiles, so the fixed 64-bit path is
        ' checked too. Any subfolder whose name starts with "10." counts as an installed runtime.
        For Each raiz In {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "C:\Program Files"}
            Dim carpeta = Path.Combine(raiz, "dotnet", "shared", "Microsoft.WindowsDesktop.App")
            If Directory.Exists(carpeta) AndAlso Directory.GetDirectories(carpeta).Any(Function(x) Path.GetFileName(x).StartsWith("10.")) Then Return True
        Next
        Return False
    End Function

    Private Shared Sub CrearAcceso(lnk As String, destino As String, carpeta As String)
        Try
            ' Late-bound COM call to WScript.Shell; any failure is swallowed, so a missing
            ' shortcut never stops the install.
            Dim sh As Object = CreateObject("WScript.Shell"), c As Object = sh.CreateShortcut(lnk)
            c.TargetPath = destino : c.WorkingDirectory = carpeta
            c.IconLocation = destino & ",0" : c.Description = "Sistema de gestión de talleres"
            c.Save()
        Catch
        End Try
    End Sub

    ' ── Desinstalación ────────────────────────────────────────────────────────
    Private Shared Sub Desinstalar(carpeta As String, desdeTemp As Boolean, silencioso As Boolean, borrarDatos As Boolean)
        ' Two-phase uninstall. The first run asks the user, copies itself to the temp folder,
        ' relaunches that copy with /temp and returns, because a running exe inside the install
        ' folder cannot delete that folder. An empty folder falls back to the registered location,
        ' or else to this exe's own folder, where Desinstalar.exe lives.
        If String.IsNullOrEmpty(carpeta) Then carpeta = If(RutaInstalada(), Path.GetDirectoryName(Application.ExecutablePath))
        If Not desdeTemp Then
            If Not silencioso AndAlso MessageBox.Show("¿Deseas desinstalar NorvoVia Lab?", NombreApp,
                                                      MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            ' Copia el desinstalador a temp y se relanza desde allí (para poder borrar la carpeta completa)
            Dim temp = Path.Combine(Path.GetTempPath(), "NorvoViaLab_Desinstalar.exe")
            ' Overwrites any leftover copy from an earlier uninstall.
            File.Copy(Application.ExecutablePath, temp, True)
            ' Passes the resolved folder in quotes and carries the flags over. For example, C:\X
            ' in silent mode gives: /uninstall "C:\X" /temp /S.
            Dim args = $"/uninstall ""{carpeta}"" /temp" & If(silencioso, " /S", "") & If(borrarDatos, " /borrardatos", "")
            Process.Start(New ProcessStartInfo(temp, args) With {.UseShellExecute = True})
            Return
        End If

        Try
            ' Esperar a que se cierre el programa y liberar archivos
            For Each p In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Exe))
                Try
                    Dim rutaProceso As String = ""
                    Try
                        rutaProceso = p.MainModule.FileName
                    Catch
                    End Try
                    If rutaProceso <> "" AndAlso rutaProceso.StartsWith(Path.GetFullPath(carpeta), StringComparison.OrdinalIgnoreCase) Then
                        p.Kill() : p.WaitForExit(5000)
                    End If
                Catch
                End Try
            Next
            ' Short pause so the killed processes release their file handles before deletion.
            Threading.Thread.Sleep(800)
            ' Up to 15 attempts, 700 ms apart (about 10 s in total). The When filter lets the 15th
            ' failure escape to the outer Catch, which reports it. An absent folder ends the loop
            ' at once.
            For intento = 1 To 15
                Try
                    If Directory.Exists(carpeta) Then Directory.Delete(carpeta, True)
                    Exit For
                Catch When intento < 15
                    Threading.Thread.Sleep(700)
                End Try
            Next
            ' Eliminar accesos directos
            For Each lnk In {Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "NorvoVia Lab.lnk"),
                             Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "NorvoVia Lab.lnk")}
                Try
                    If File.Exists(lnk) Then File.Delete(lnk)
                Catch
                End Try
            Next
            Try
                ' With False, a key that is already gone raises no error.
                Registry.CurrentUser.DeleteSubKeyTree(ClaveRegistro, False)
            Catch
            End Try

            ' Datos del usuario (AppData): se pregunta si se borran
            Dim datos = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Editor)
            ' User data is removed only with /borrardatos, or when an interactive user answers
            ' Yes; No is the default button. A silent run without the flag always keeps the data.
            If Directory.Exists(datos) AndAlso (borrarDatos OrElse (Not silencioso AndAlso
               MessageBox.Show("¿Eliminar también tus datos (clientes, órdenes, inventario, fotos y respaldos)?" & vbCrLf & vbCrLf &
                               "Si piensas reinstalar el sistema, elige «No» para conservarlos.",
                               NombreApp, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = DialogResult.Yes)) Then
                Try
                    Directory.Delete(datos, True)
                Catch ex As Exception
                    If Not silencioso Then MessageBox.Show("No se pudieron eliminar tus datos: " & ex.Message, NombreApp, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If

            ' Reached only if no step above threw; a leftover install folder surfaces through the
            ' outer Catch instead.
            If Not silencioso Then MessageBox.Show("NorvoVia Lab se desinstaló correctamente.", NombreApp, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            If Not silencioso Then MessageBox.Show("No se pudo completar la desinstalación: " & ex.Message, NombreApp, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Auto-borrado del desinstalador temporal
        Try
            ' Runs after success and after failure alike. ping -n 3 waits about two seconds, long
            ' enough for this process to exit, and then cmd deletes the temporary copy of the
            ' uninstaller.
            Process.Start(New ProcessStartInfo("cmd.exe", $"/c ping 127.0.0.1 -n 3 > nul & del ""{Application.ExecutablePath}""") With {.CreateNoWindow = True, .UseShellExecute = False})
        Catch
        End Try
    End Sub

    ' ── Instalación ────────────────────────────────────────────────────────────
    ''' <summary>Instala (o actualiza) el programa en <paramref name="destino"/>.</summary>
    Public Shared Async Function InstalarEn(destino As String, escritorio As Boolean, version As String,
                                             progreso As Action(Of String, Integer, String),
                                             confirmarCierre As Func(Of Boolean)) As Task
        ' 1) Runtime .NET 10
        If Not RuntimeInstalado() Then
            ' Steps run in fixed order: runtime, close running copies, extract, shortcuts,
            ' registry. progreso takes (message, percent, detail); Nothing or -1 means leave the
            ' value unchanged. If confirmarCierre returns False, an OperationCanceledException is
            ' thrown; any other failure propagates and leaves the earlier steps in place.
            progreso("Descargando componente de Microsoft .NET 10...", 0, "Es necesario una sola vez (≈55 MB).")
            ' Fixed name in the temp folder; a later download overwrites it.
            Dim instaladorRuntime = Path.Combine(Path.GetTempPath(), "windowsdesktop-runtime-10-x64.exe")
            Using wc As New WebClient()
                ' Shows megabytes with one decimal. For example, 28835840 bytes / 1048576 gives
                ' 27.5 MB.
                AddHandler wc.DownloadProgressChanged,
                    Sub(s, e) progreso(Nothing, e.ProgressPercentage, $"{e.BytesReceived / 1048576:0.0} MB de {e.TotalBytesToReceive / 1048576:0.0} MB")
                Await wc.DownloadFileTaskAsync(New Uri(UrlRuntime), instaladorRuntime)
            End Using
            progreso("Instalando .NET 10 (acepta el permiso de Windows)...", 100, "")
            ' The runas verb raises the elevation prompt. If the user declines, Process.Start
            ' throws a Win32Exception and the install stops there.
            Dim proc As Process = Process.Start(New ProcessStartInfo(instaladorRuntime, "/install /quiet /norestart") With {.UseShellExecute = True, .Verb = "runas"})
            ' Waits on a pool thread so the wizard keeps repainting during the runtime setup.
            Await Task.Run(Sub() proc.WaitForExit())
            ' Success is judged by checking the runtime folder again, not by the installer's exit
            ' code.
            If Not RuntimeInstalado() Then
                Throw New Exception("No se pudo instalar Microsoft .NET 10 Desktop Runtime. Descárgalo desde https://dotnet.microsoft.com/download/dotnet/10.0 e inténtalo de nuevo.")
            End If
        End If

        ' 2) Cerrar el programa si está abierto (instalación sobre una versión anterior)
        For Each p In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Exe))
            ' Only copies running from under destino are touched. The user is asked first, then
            ' the main window is asked to close, with a kill after 5 s. Cancellation is rethrown;
            ' any other per-process error is ignored.
            Try
                Dim rutaProceso As String = ""
                Try
                    rutaProceso = p.MainModule.FileName
                Catch
                End Try
                If rutaProceso <> "" AndAlso rutaProceso.StartsWith(Path.GetFullPath(destino), StringComparison.OrdinalIgnoreCase) Then
                    If Not confirmarCierre() Then Throw New OperationCanceledException()
                    p.CloseMainWindow() : If Not p.WaitForExit(5000) Then p.Kill()
                End If
            Catch ex As OperationCanceledException
                Throw
            Catch
            End Try
        Next

        ' 3) Extraer los archivos embebidos
        progreso("Copiando archivos...", 0, destino)
        ' Does nothing if the folder already exists, as it does on an update.
        Directory.CreateDirectory(destino)
        Await Task.Run(Sub()
                           ' The program ships as an embedded zip. Extraction runs on a pool
                           ' thread, which is why Paso must marshal its calls.
                           Using flujo = GetType(Instalador).Assembly.GetManifestResourceStream("payload.zip")
                               If flujo Is Nothing Then Throw New Exception("El instalador está incompleto (no contiene el programa).")
                               Using zip As New ZipArchive(flujo, ZipArchiveMode.Read)
                                   Dim total = zip.Entries.Count, i = 0
                                   ' The trailing separator stops a sibling such as C:\App2 from
                                   ' passing a prefix test against C:\App.
                                   Dim raiz As String = Path.GetFullPath(destino).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                                   For Each entrada In zip.Entries
                                       i += 1
                                       ' Entries that resolve outside raiz (for example
                                       ' "..\x.dll") are skipped without error and report no
                                       ' progress.
                                       Dim ruta = Path.GetFullPath(Path.Combine(destino, entrada.FullName))
                                       If ruta.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) Then
                                           ' Zip entries whose names end in "/" are folders.
                                           If entrada.FullName.EndsWith("/") Then
                                               Directory.CreateDirectory(ruta)
                                           Else
                                               Directory.CreateDirectory(Path.GetDirectoryName(ruta))
                                               ' Existing files are overwritten on update; files
                                               ' absent from the payload are left in place.
                                               entrada.ExtractToFile(ruta, True)
                                           End If
                                           ' Integer percentage. For example, the 37th of 120
                                           ' entries gives 3700 \ 120 = 30. An empty archive never
                                           ' enters the loop, so there is no division by zero.
                                           progreso(Nothing, i * 100 \ total, entrada.FullName)
                                       End If
                                   Next
                               End Using
                           End Using
                       End Sub)

        ' 4) Accesos directos
        progreso("Creando accesos directos...", 100, "")
        ' Places a copy of this installer in the install folder to act as the uninstaller. The
        ' copy is skipped when already running from that file, since copying a file onto itself
        ' would fail.
        Dim desinstaladorEnCarpeta = Path.Combine(destino, "Desinstalar.exe")
        If Not String.Equals(Path.GetFullPath(Application.ExecutablePath), Path.GetFullPath(desinstaladorEnCarpeta), StringComparison.OrdinalIgnoreCase) Then
            File.Copy(Application.ExecutablePath, desinstaladorEnCarpeta, True)
        End If
        Dim exePrograma = Path.Combine(destino, Exe)
        ' The Start menu shortcut is always created; the desktop shortcut depends on escritorio.
        ' Desinstalar deletes both by these same names.
        CrearAcceso(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "NorvoVia Lab.lnk"), exePrograma, destino)
        If escritorio Then CrearAcceso(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "NorvoVia Lab.lnk"), exePrograma, destino)

        ' 5) Registrar en "Programas y características"
        Dim tam = CInt(New DirectoryInfo(destino).GetFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length) / 1024)
        ' The size is summed in bytes and divided by 1024 to give KB for EstimatedSize. For
        ' example, 52428800 bytes gives 51200.
        Using k = Registry.CurrentUser.CreateSubKey(ClaveRegistro)
            k.SetValue("DisplayName", NombreApp)
            k.SetValue("DisplayVersion", version)
            k.SetValue("Publisher", Editor)
            k.SetValue("DisplayIcon", exePrograma)
            k.SetValue("InstallLocation", destino)
            ' No folder is passed, so Desinstalar resolves it from this key or from its own
            ' location.
            k.SetValue("UninstallString", $"""{desinstaladorEnCarpeta}"" /uninstall")
            ' Same command plus /S, which skips every dialog and keeps user data.
            k.SetValue("QuietUninstallString", $"""{desinstaladorEnCarpeta}"" /uninstall /S")
            k.SetValue("EstimatedSize", tam, RegistryValueKind.DWord)
            k.SetValue("NoModify", 1, RegistryValueKind.DWord)
            k.SetValue("NoRepair", 1, RegistryValueKind.DWord)
            ' Stored as yyyyMMdd text.
            k.SetValue("InstallDate", DateTime.Now.ToString("yyyyMMdd"))
            k.SetValue("URLInfoAbout", "https://updates.example/taller")
        End Using
    End Function

    ' ── Eventos de la interfaz ────────────────────────────────────────────────
    Private Sub Examinar(s As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog With {.Description = "Elige dónde instalar NorvoVia Lab"}
            ' The app name is appended to the chosen folder, so picking D:\Tools installs into
            ' D:\Tools\NorvoVia Lab.
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDestino.Text = Path.Combine(dlg.SelectedPath, NombreApp)
        End Using
    End Sub

    Private Sub MostrarTerminos(s As Object, e As LinkLabelLinkClickedEventArgs)
        MessageBox.Show(Me, Terminos(), "Términos de uso", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub Finalizar(s As Object, e As EventArgs)
        If chkAbrir.Checked Then
            Try
                ' Uses the same trimmed path that was installed into; a launch failure is ignored
                ' and the wizard still closes.
                Process.Start(New ProcessStartInfo(Path.Combine(txtDestino.Text, Exe)) With {.WorkingDirectory = txtDestino.Text, .UseShellExecute = True})
            Catch
            End Try
        End If
        Close()
    End Sub

    Private Async Function Instalar() As Task
        ' An empty path does nothing and leaves the wizard on its first page.
        Dim destino = txtDestino.Text.Trim()
        If destino = "" Then Return
        instalando = True : Mostrar(pagProgreso)
        Try
            ' Invoke runs the dialog on the UI thread whichever thread calls it. OK lets the
            ' install close the program; Cancel makes InstalarEn throw OperationCanceledException.
            Await InstalarEn(destino, chkEscritorio.Checked, version, AddressOf Paso,
                             Function() CBool(Invoke(New Func(Of Boolean)(Function() MessageBox.Show(Me, "NorvoVia Lab está abierto. Se cerrará para continuar con la instalación.", NombreApp, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK))))
            ' On success the finish page appears, and Enter now activates Finalizar.
            instalando = False : Mostrar(pagFin) : AcceptButton = btnFinalizar
        Catch ex As OperationCanceledException
            ' A refused close returns quietly to the first page with no error dialog.
            instalando = False : Mostrar(pagInicio)
        Catch ex As Exception
            instalando = False
            MessageBox.Show(Me, "No se pudo completar la instalación:" & vbCrLf & vbCrLf & ex.Message, NombreApp, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Mostrar(pagInicio)
        End Try
    End Function

    ''' <summary>
    ''' Async Sub is needed to match the Click event signature; Instalar catches every exception, so
    ''' none reach the message loop.
    ''' </summary>
    Private Async Sub AlInstalar(s As Object, e As EventArgs)
        Await Instalar()
    End Sub
End Class
