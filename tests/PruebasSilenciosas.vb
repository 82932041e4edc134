' ── Instalación y desinstalación silenciosas, el paso del runtime .NET 10 y los accesos directos ──
Public Class PruebasSilenciosas

    ''' <summary>
    ''' Each test builds its own Entorno, so HOME, TMPDIR, the working folder and the destination
    ''' sit under a fresh temporary root, and no test sees another's registry values, shortcuts or
    ''' log.
    ''' </summary>
    <Fact>
    Public Sub InstalacionSilenciosaCopiaRegistraYCreaAccesos()
        Dim en As New Entorno()
        ' The runtime folder already exists because Entorno defaults conRuntime to True, so this
        ' run skips the runtime step; exit code 0 is the success signal.
        Assert.Equal(0, en.Instalar())
        Assert.True(File.Exists(Path.Combine(en.Destino, "NorvoVia_Software.exe")))
        Assert.True(File.Exists(Path.Combine(en.Destino, "Desinstalar.exe")))
        Dim reg = en.Registro()
        Assert.Equal("NorvoVia Lab", reg("DisplayName"))
        Assert.Equal("1.0.0", reg("DisplayVersion"))
        Assert.Equal(en.Destino, reg("InstallLocation"))
        ' The desktop shortcut can be checked by content because the WScript.Shell substitute's
        ' Save writes each value as a plain "Name=value" line.
        Assert.Contains("TargetPath=" & Path.Combine(en.Destino, "NorvoVia_Software.exe"),
                        File.ReadAllLines(Path.Combine(en.Escritorio, "NorvoVia Lab.lnk")))
        ' A second shortcut is expected in Trabajo, the child's working directory.
        Assert.True(File.Exists(Path.Combine(en.Trabajo, "NorvoVia Lab.lnk")))
    End Sub

    <Fact>
    Public Sub SinEscritorioNoCreaElAccesoDelEscritorio()
        Dim en As New Entorno()
        ' /sinescritorio drops only the desktop shortcut; the one in Trabajo must still appear.
        Assert.Equal(0, en.Instalar("/sinescritorio"))
        Assert.False(File.Exists(Path.Combine(en.Escritorio, "NorvoVia Lab.lnk")))
        Assert.True(File.Exists(Path.Combine(en.Trabajo, "NorvoVia Lab.lnk")))
    End Sub

    <Fact>
    Public Sub DestinoImposibleSaleConUnoYDejaElLog()
        Dim en As New Entorno()
        ' An ordinary file is used as the parent, so "archivo/sub" cannot be created as a folder.
        Dim archivo = Path.Combine(en.Raiz, "archivo") : File.WriteAllText(archivo, "")
        Assert.Equal(1, en.Ejecutar(Entorno.Instalador, $"/S ""/D={Path.Combine(archivo, "sub")}"""))
        ' The log is written to the child's TMPDIR, and the failure leaves no uninstall key.
        Assert.True(File.Exists(Path.Combine(en.Temp, "DorlaDex.log")))
        Assert.Null(en.Registro())
    End Sub

    <Fact>
    Public Sub DesinstalacionSilenciosaConservaOBorraLosDatos()
        Dim en As New Entorno()
        ' The same Entorno is reused, so the second pass reinstalls after the first uninstall and
        ' checks that the uninstall left a clean state.
        For Each borrar In {False, True}
            Assert.Equal(0, en.Instalar())
            Directory.CreateDirectory(en.Datos)
            ' The uninstaller is run from inside the folder it has to delete.
            Assert.Equal(0, en.Ejecutar(Path.Combine(en.Destino, "Desinstalar.exe"), "/uninstall /S" & If(borrar, " /borrardatos", "")))
            Assert.False(Directory.Exists(en.Destino))
            Assert.Null(en.Registro())
            Assert.False(File.Exists(Path.Combine(en.Escritorio, "NorvoVia Lab.lnk")))
            Assert.False(File.Exists(Path.Combine(en.Trabajo, "NorvoVia Lab.lnk")))
            ' The data folder survives only when /borrardatos is absent.
            Assert.Equal(Not borrar, Directory.Exists(en.Datos))
        Next
    End Sub

    <Fact>
    Public Sub RuntimeFaltanteSeDescargaEInstala()
        ' Without the runtime folder under Trabajo, the installer takes the download path, and the
        ' file URI given in NORVOVIA_URL_RUNTIME takes the place of the download.
        Dim en As New Entorno(conRuntime:=False)
        Dim carpeta = Path.GetDirectoryName(Entorno.Instalador)
        ' Un "instalador" que no instala nada: el runtime sigue faltando y la instalación falla
        Assert.Equal(1, en.Instalar(urlRuntime:=New Uri(Path.Combine(carpeta, "WScriptShell.dll")).AbsoluteUri))
        Assert.Contains("No se pudo instalar Microsoft .NET 10", File.ReadAllText(Path.Combine(en.Temp, "DorlaDex.log")))
        ' The second attempt points at the RuntimeDotNet10 stub, which creates the 10.0.0 folder,
        ' so installation goes on to copy the program.
        Assert.Equal(0, en.Instalar(urlRuntime:=New Uri(Path.Combine(carpeta, "RuntimeDotNet10.exe")).AbsoluteUri))
        Assert.True(Directory.Exists(en.Runtime))
        Assert.True(File.Exists(Path.Combine(en.Destino, "NorvoVia_Software.exe")))
    End Sub
End Class
