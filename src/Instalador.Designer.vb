Partial Class Instalador
    Inherits Form

    Private ReadOnly lateral As Panel
    Private ReadOnly pagInicio As Panel, pagProgreso As Panel, pagFin As Panel
    Private txtDestino As TextBox
    Private chkEscritorio As CheckBox, chkTerminos As CheckBox, chkAbrir As CheckBox
    Private lblPaso As Label, lblDetalle As Label
    Private barra As Panel
    Private btnInstalar As Button, btnCancelar As Button, btnFinalizar As Button
End Class
