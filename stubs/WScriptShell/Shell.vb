' Sustituto de WScript.Shell (el shell de scripts de Windows), que aquí no existe: solo lo que
' usa CrearAcceso. Save escribe el acceso directo en su ruta como texto plano con sus valores.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class Shell
    Public Function CreateShortcut(ruta As String) As AccesoDirecto
        Return New AccesoDirecto With {.Ruta = ruta}
    End Function
End Class

Public Class AccesoDirecto
    Public Ruta As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property IconLocation As String
    Public Property Description As String

    Public Sub Save()
        File.WriteAllLines(Ruta, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
                                  "IconLocation=" & IconLocation, "Description=" & Description})
    End Sub
End Class
