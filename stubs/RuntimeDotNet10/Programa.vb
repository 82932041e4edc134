' Sustituto del instalador de Microsoft .NET 10 Desktop Runtime (windowsdesktop-runtime-win-x64.exe),
' que aquí no se puede descargar ni ejecutar: instala el runtime donde el instalador lo busca,
' creando dotnet/shared/Microsoft.WindowsDesktop.App/10.0.0 bajo la carpeta ProgramFiles.
Imports System.IO

Module Programa
    Sub Main()
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                                               "dotnet", "shared", "Microsoft.WindowsDesktop.App", "10.0.0"))
    End Sub
End Module
