Partial Class FormEstadisticas
    Inherits Form

    Private panelContenido As Panel
    Private btnHoy As Button
    Private btnSemana As Button
    Private btnMes As Button
    Private lblActualizado As Label
End Class
