' ── La ventana real del instalador, en este proceso ──
Imports System.Threading

''' <summary>
''' These tests drive the Instalador form inside the test process rather than as a child under mono.
''' </summary>
Public Class PruebasVentana

    ''' <summary>
    ''' Depth-first search by type and exact Text; it returns the first match in Controls order, or
    ''' Nothing, which callers dereference without a check.
    ''' </summary>
    Private Shared Function Control(Of T As Control)(raiz As Control, texto As String) As T
        For Each c As Control In raiz.Controls
            If TypeOf c Is T AndAlso c.Text = texto Then Return DirectCast(c, T)
            Dim hallado = Control(Of T)(c, texto)
            If hallado IsNot Nothing Then Return hallado
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub InstalarSoloConLosTerminosAceptados()
        ' The Instalar button starts disabled and follows the terms checkbox in both directions.
        Using f As New Instalador()
            Dim terminos = Control(Of CheckBox)(f, "Acepto los términos de uso"), instalar = Control(Of Button)(f, "Instalar")
            Assert.False(instalar.Enabled)
            terminos.Checked = True : Assert.True(instalar.Enabled)
            terminos.Checked = False : Assert.False(instalar.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub InstalarDesdeLaVentanaLlegaALaPaginaFinal()
        ' The working directory and synchronization context are saved here so Finally can restore
        ' them, because both belong to the whole test process.
        Dim en As New Entorno(), cwd = Directory.GetCurrentDirectory(), contexto = SynchronizationContext.Current
        Directory.SetCurrentDirectory(en.Trabajo)
        ' The install's continuations are posted to this context, and the DoEvents loop below is
        ' what runs them.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            Using f As New Instalador()
                f.Show()
                Dim fin = Control(Of Label)(f, "¡Instalación completada!")
                ' The destination box is taken as the only TextBox directly inside any Panel;
                ' Single throws if there are none or more than one.
                f.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of TextBox)()).Single().Text = en.Destino
                ' This process's HOME is not redirected, so a desktop shortcut would land on the
                ' real desktop.
                Control(Of CheckBox)(f, "Crear acceso directo en el escritorio").Checked = False
                Control(Of CheckBox)(f, "Acepto los términos de uso").Checked = True
                Control(Of Button)(f, "Instalar").PerformClick()
                ' Polls for up to 60 seconds, pumping messages every 20 ms, until the final page
                ' label becomes visible.
                Dim limite = DateTime.Now.AddSeconds(60)
                Do Until fin.Visible OrElse DateTime.Now > limite
                    Application.DoEvents() : Thread.Sleep(20)
                Loop
                Assert.True(fin.Visible)
                Assert.True(File.Exists(Path.Combine(en.Destino, "NorvoVia_Software.exe")))
                Assert.True(File.Exists(Path.Combine(en.Trabajo, "NorvoVia Lab.lnk")))
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(contexto)
            Directory.SetCurrentDirectory(cwd)
            ' The in-process install writes to the test user's own registry; passing False avoids
            ' an exception when the key is absent.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Instalador.ClaveRegistro, False)
        End Try
    End Sub
End Class
