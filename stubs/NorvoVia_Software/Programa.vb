' Sustituto de NorvoVia_Software.exe, el programa de gestión de talleres NorvoVia Lab que el
' instalador lleva dentro (payload.zip). Ese programa no es parte de este proyecto ni se puede
' conseguir aquí: esto es solo una ventana titulada "NorvoVia Lab".
Imports System.Windows.Forms

Module Programa
    Sub Main()
        Application.Run(New Form With {.Text = "NorvoVia Lab"})
    End Sub
End Module
