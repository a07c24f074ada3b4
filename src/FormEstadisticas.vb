' Shows a dialog of statistics for one computer: CPU and GPU temperatures, fan speed and the
' number of readings, for a period picked with three buttons. The data arrives as a nested
' dictionary. Its top keys are "hoy", "semana" and "mes", and each maps to a dictionary of metric
' keys such as cpu_avg or fan_max. The constructor stores this data, builds the fixed controls and
' draws "hoy". After that, each period click disposes of the content panel's children and rebuilds
' the cards from the stored data. The refresh button asks the ClienteServidor for a new summary,
' finds the active period from the highlighted button's color and redraws that period.
Option Strict Off

Public Class FormEstadisticas

    ''' <summary>
    ''' Holds the period dictionaries read by CargarPeriodo. Refrescar replaces it only when the
    ''' server returns a non-Nothing summary. If it is Nothing, every period shows the no-connection
    ''' message instead of cards.
    ''' </summary>
    Private resumen As Dictionary(Of String, Object)
    Private nombrePc As String
    ''' <summary>
    ''' Optional. When it is Nothing or not connected, the refresh button only shows a warning and
    ''' leaves the current data on screen.
    ''' </summary>
    Private cliente As ClienteServidor

    ''' <summary>
    ''' The 920-wide content panel sits at x=20, which leaves 20 px on each side of the 960 client
    ''' width. It is 560 tall from y=140, so it ends at y=700, where the footer label and buttons
    ''' sit. Two 450-wide cards at x=0 and x=470 fill those 920 px with a 20 px gap.
    ''' </summary>
    Private Const ANCHO_FORM As Integer = 960
    Private Const ALTO_FORM As Integer = 760
    Private Const ANCHO_PANEL As Integer = 920
    Private Const ALTO_PANEL As Integer = 560
    Private Const ANCHO_TARJETA As Integer = 450
    Private Const ALTO_TARJETA As Integer = 165

    ''' <summary>
    ''' C_CELESTE also marks the selected period button, and Refrescar reads that back by comparing
    ''' BackColor to it. Changing the highlight color therefore has to go through this field so both
    ''' places stay in step.
    ''' </summary>
    Private Shared C_FONDO As Color = Color.FromArgb(15, 23, 42)
    Private Shared C_TARJETA As Color = Color.FromArgb(30, 41, 59)
    Private Shared C_BORDE As Color = Color.FromArgb(51, 65, 85)
    Private Shared C_TEXTO As Color = Color.FromArgb(226, 232, 240)
    Private Shared C_SUAVE As Color = Color.FromArgb(148, 163, 184)
    Private Shared C_VERDE As Color = Color.FromArgb(74, 222, 128)
    Private Shared C_AMARILLO As Color = Color.FromArgb(250, 204, 21)
    Private Shared C_CELESTE As Color = Color.FromArgb(56, 189, 248)
    Private Shared C_NARANJA As Color = Color.FromArgb(251, 146, 60)
    Private Shared C_MORADO As Color = Color.FromArgb(168, 85, 247)

    ''' <summary>
    ''' resumen and nombrePc are assigned before Construir runs, because Construir reads both: the
    ''' equipment label and the first CargarPeriodo call depend on them.
    ''' </summary>
    Public Sub New(datos As Dictionary(Of String, Object), nombreEquipo As String, Optional cli As ClienteServidor = Nothing)
        resumen = datos
        cliente = cli
        nombrePc = nombreEquipo
        Me.Text = "Estadísticas - " & nombreEquipo
        Me.ClientSize = New Size(ANCHO_FORM, ALTO_FORM)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = C_FONDO
        Me.ForeColor = C_TEXTO
        Me.Font = New Font("Segoe UI", 9)
        Construir()
        ' StartPosition is Manual, so the form opens wherever Location was left unless this Load
        ' handler moves it.
        AddHandler Me.Load, Sub(s, e) CentrarEnPantalla()
    End Sub

    ''' <summary>
    ''' Order matters here. The period buttons, panelContenido and lblActualizado must all exist
    ''' before the final CargarPeriodo call, which recolors the buttons, fills the panel and
    ''' rewrites the label.
    ''' </summary>
    Private Sub Construir()
        Dim lblTitulo As New Label
        With lblTitulo
            .Text = "Estadísticas"
            .Font = New Font("Segoe UI", 18, FontStyle.Bold)
            .ForeColor = Color.FromArgb(248, 250, 252)
            .AutoSize = True
            .Location = New Point(20, 12)
        End With
        Me.Controls.Add(lblTitulo)

        Dim lblEquipo As New Label
        With lblEquipo
            .Text = "Equipo: " & nombrePc
            .Font = New Font("Segoe UI", 10)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(24, 56)
        End With
        Me.Controls.Add(lblEquipo)

        ' The buttons are 105 px wide and placed every 115 px (20, 135, 250), which leaves a 10 px
        ' gap between them.
        btnHoy = CrearBotonPeriodo("Hoy", 20, 92)
        btnSemana = CrearBotonPeriodo("Semana", 135, 92)
        btnMes = CrearBotonPeriodo("Mes", 250, 92)

        ' Each lambda passes a fixed lowercase key that must match the top-level keys of resumen
        ' exactly.
        AddHandler btnHoy.Click, Sub(s, e) CargarPeriodo("hoy")
        AddHandler btnSemana.Click, Sub(s, e) CargarPeriodo("semana")
        AddHandler btnMes.Click, Sub(s, e) CargarPeriodo("mes")

        panelContenido = New Panel
        With panelContenido
            .Location = New Point(20, 140)
            .Size = New Size(ANCHO_PANEL, ALTO_PANEL)
            .BackColor = C_FONDO
        End With
        Me.Controls.Add(panelContenido)

        ' This text is provisional: the CargarPeriodo call at the end of Construir overwrites it
        ' when it draws a period.
        lblActualizado = New Label
        lblActualizado.Text = "Actualizado " & DateTime.Now.ToString("HH:mm:ss")
        lblActualizado.Font = New Font("Segoe UI", 9)
        lblActualizado.ForeColor = C_SUAVE
        lblActualizado.AutoSize = True
        lblActualizado.Location = New Point(20, 700)
        Me.Controls.Add(lblActualizado)

        Dim btnActualizar As New Button
        btnActualizar.Text = "Actualizar"
        btnActualizar.Size = New Size(120, 36)
        btnActualizar.Location = New Point(690, 698)
        btnActualizar.BackColor = C_CELESTE
        btnActualizar.ForeColor = Color.FromArgb(8, 32, 46)
        btnActualizar.FlatStyle = FlatStyle.Flat
        btnActualizar.FlatAppearance.BorderSize = 0
        btnActualizar.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnActualizar.Cursor = Cursors.Hand
        Me.Controls.Add(btnActualizar)

        Dim btnCerrar As New Button
        btnCerrar.Text = "Cerrar"
        btnCerrar.Size = New Size(110, 36)
        btnCerrar.Location = New Point(820, 698)
        btnCerrar.BackColor = C_TARJETA
        btnCerrar.ForeColor = C_TEXTO
        btnCerrar.FlatStyle = FlatStyle.Flat
        btnCerrar.FlatAppearance.BorderColor = C_BORDE
        ' Because the same button is both AcceptButton and CancelButton, Enter and Esc both close
        ' a modally shown dialog with DialogResult.OK, just as clicking Cerrar does.
        btnCerrar.DialogResult = DialogResult.OK
        Me.Controls.Add(btnCerrar)

        Me.AcceptButton = btnCerrar
        Me.CancelButton = btnCerrar

        ' Refrescar has the standard event signature, so it is attached directly rather than
        ' wrapped in a lambda like the period buttons.
        AddHandler btnActualizar.Click, AddressOf Refrescar

        CargarPeriodo("hoy")
    End Sub

    ''' <summary>
    ''' Adds the button straight to the form and leaves its colors unset; CargarPeriodo assigns them
    ''' on every call.
    ''' </summary>
    Private Function CrearBotonPeriodo(texto As String, x As Integer, y As Integer) As Button
        Dim b As New Button
        b.Text = texto
        b.Size = New Size(105, 34)
        b.Location = New Point(x, y)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 0
        b.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        b.Cursor = Cursors.Hand
        Me.Controls.Add(b)
        Return b
    End Function

    Private Sub CargarPeriodo(periodo As String)
        ' Los paneles y etiquetas del periodo anterior se liberan (Clear solo los quita).
        For Each anterior As Control In panelContenido.Controls.Cast(Of Control)().ToList()
            anterior.Dispose()
        Next
        panelContenido.Controls.Clear()

        ' The highlight is applied before any early return, so the chosen button stays marked even
        ' when only a no-data message is shown. Refrescar depends on this background color to know
        ' which period is active.
        btnHoy.BackColor = If(periodo = "hoy", C_CELESTE, C_TARJETA)
        btnHoy.ForeColor = If(periodo = "hoy", Color.FromArgb(8, 32, 46), C_SUAVE)
        btnSemana.BackColor = If(periodo = "semana", C_CELESTE, C_TARJETA)
        btnSemana.ForeColor = If(periodo = "semana", Color.FromArgb(8, 32, 46), C_SUAVE)
        btnMes.BackColor = If(periodo = "mes", C_CELESTE, C_TARJETA)
        btnMes.ForeColor = If(periodo = "mes", Color.FromArgb(8, 32, 46), C_SUAVE)

        If resumen Is Nothing Then
            MostrarSinDatos("Sin conexión con el servidor")
            Return
        End If

        ' TryCast gives Nothing when the value is not a Dictionary(Of String, Object). A missing
        ' key, a wrong type or an empty dictionary therefore all lead to the same "Sin datos"
        ' message.
        Dim datosPeriodo As Dictionary(Of String, Object) = Nothing
        If resumen.ContainsKey(periodo) Then
            datosPeriodo = TryCast(resumen(periodo), Dictionary(Of String, Object))
        End If

        If datosPeriodo Is Nothing OrElse datosPeriodo.Count = 0 Then
            MostrarSinDatos("Sin datos para este período")
            Return
        End If

        ' The count is parsed with the current culture's format. A failed parse sets lecturas to
        ' 0, which the next check then treats as no data.
        Dim lecturas As Double = 0
        If datosPeriodo.ContainsKey("lecturas") AndAlso datosPeriodo("lecturas") IsNot Nothing Then
            Double.TryParse(datosPeriodo("lecturas").ToString(), lecturas)
        End If

        ' Zero or negative counts stop here, so the summary and TiempoEstimado only ever receive a
        ' positive number of readings.
        If lecturas <= 0 Then
            MostrarSinDatos("Sin datos para este período")
            Return
        End If

        ' A missing or unparsable metric comes back as -1. The card then shows a dash for that one
        ' figure while the rest of the card still renders.
        Dim cpuAvg As Double = LeerNum(datosPeriodo, "cpu_avg")
        Dim cpuMin As Double = LeerNum(datosPeriodo, "cpu_min")
        Dim cpuMax As Double = LeerNum(datosPeriodo, "cpu_max")

        Dim gpuAvg As Double = LeerNum(datosPeriodo, "gpu_avg")
        Dim gpuMin As Double = LeerNum(datosPeriodo, "gpu_min")
        Dim gpuMax As Double = LeerNum(datosPeriodo, "gpu_max")

        Dim fanAvg As Double = LeerNum(datosPeriodo, "fan_avg")
        Dim fanMin As Double = LeerNum(datosPeriodo, "fan_min")
        Dim fanMax As Double = LeerNum(datosPeriodo, "fan_max")

        ' The fan card starts at y=185, which is the 165 px temperature cards plus a 20 px gap. It
        ' spans the full 920 width.
        CrearTarjetaTemp("CPU", cpuAvg, cpuMin, cpuMax, C_NARANJA, 0, 0)
        CrearTarjetaTemp("GPU", gpuAvg, gpuMin, gpuMax, C_CELESTE, 470, 0)
        CrearTarjetaFan(fanAvg, fanMin, fanMax, 0, 185)

        ' y=370 is the fan card's bottom (185 + 165 = 350) plus the same 20 px gap.
        Dim panelResumen As New Panel
        With panelResumen
            .Location = New Point(0, 370)
            .Size = New Size(ANCHO_PANEL, 80)
            .BackColor = C_TARJETA
        End With
        panelContenido.Controls.Add(panelResumen)

        Dim lblResTit As New Label
        With lblResTit
            .Text = "RESUMEN DEL PERÍODO"
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
            .ForeColor = C_MORADO
            .AutoSize = True
            .Location = New Point(18, 12)
        End With
        panelResumen.Controls.Add(lblResTit)

        Dim lblLecLabel As New Label
        With lblLecLabel
            .Text = "Lecturas registradas:"
            .Font = New Font("Segoe UI", 9)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(18, 38)
        End With
        panelResumen.Controls.Add(lblLecLabel)

        Dim lblLecVal As New Label
        With lblLecVal
            ' The "0" format rounds for display, so 1234.6 readings shows as "1235".
            .Text = lecturas.ToString("0")
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = C_TEXTO
            .AutoSize = True
            .Location = New Point(180, 33)
        End With
        panelResumen.Controls.Add(lblLecVal)

        Dim lblTiempoLabel As New Label
        With lblTiempoLabel
            .Text = "Tiempo de uso:"
            .Font = New Font("Segoe UI", 9)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(330, 38)
        End With
        panelResumen.Controls.Add(lblTiempoLabel)

        Dim lblTiempoVal As New Label
        With lblTiempoVal
            .Text = TiempoEstimado(lecturas)
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = C_VERDE
            .AutoSize = True
            .Location = New Point(468, 33)
        End With
        panelResumen.Controls.Add(lblTiempoVal)

        Dim lblPerLabel As New Label
        With lblPerLabel
            .Text = "Período:"
            .Font = New Font("Segoe UI", 9)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(640, 38)
        End With
        panelResumen.Controls.Add(lblPerLabel)

        Dim lblPerVal As New Label
        With lblPerVal
            ' This capitalizes only the first letter, so "semana" becomes "Semana". periodo is
            ' always one of the three non-empty keys passed by the buttons or by Refrescar.
            .Text = periodo.Substring(0, 1).ToUpper() & periodo.Substring(1)
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = C_AMARILLO
            .AutoSize = True
            .Location = New Point(720, 33)
        End With
        panelResumen.Controls.Add(lblPerVal)

        lblActualizado.Text = "Actualizado " & DateTime.Now.ToString("HH:mm:ss")
    End Sub

    ''' <summary>
    ''' This method only adds a centered band at y=150 and removes nothing. It relies on
    ''' CargarPeriodo having already cleared panelContenido.
    ''' </summary>
    Private Sub MostrarSinDatos(mensaje As String)
        Dim panelSin As New Panel
        panelSin.Location = New Point(0, 150)
        panelSin.Size = New Size(ANCHO_PANEL, 120)
        panelSin.BackColor = C_TARJETA
        panelContenido.Controls.Add(panelSin)

        Dim lblSin As New Label
        lblSin.Text = mensaje
        lblSin.Font = New Font("Segoe UI", 14)
        lblSin.ForeColor = C_SUAVE
        lblSin.AutoSize = False
        lblSin.TextAlign = ContentAlignment.MiddleCenter
        lblSin.Dock = DockStyle.Fill
        panelSin.Controls.Add(lblSin)
    End Sub

    ''' <summary>
    ''' Parsing uses the invariant culture, so "45.5" reads as 45.5 under any locale, and
    ''' NumberStyles.Float also accepts exponents such as "4.55E1". -1 signals a missing, Nothing or
    ''' unparsable value. Because the cards treat any negative number as missing, a genuinely
    ''' negative value also displays as a dash.
    ''' </summary>
    Private Function LeerNum(datos As Dictionary(Of String, Object), clave As String) As Double
        If datos IsNot Nothing AndAlso datos.ContainsKey(clave) AndAlso datos(clave) IsNot Nothing Then
            Dim valor As Double
            If Double.TryParse(datos(clave).ToString(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, valor) Then
                Return valor
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Each reading counts as 5 seconds. For example, 500 readings → 2500 s (under 3600) → 41.67 →
    ''' "42 min". 1000 readings → 5000 s → 1.39 → "1.4 hs". 20000 readings → 100000 s → 1.16 → "1.2
    ''' días".
    ''' </summary>
    Private Function TiempoEstimado(lecturas As Double) As String
        Dim segundos As Double = lecturas * 5
        ' Math.Round uses banker's rounding by default, so an exact 42.5 minutes shows as 42.
        If segundos < 3600 Then Return Math.Round(segundos / 60).ToString("0") & " min"
        If segundos < 86400 Then Return (segundos / 3600).ToString("0.0") & " hs"
        Return (segundos / 86400).ToString("0.0") & " días"
    End Function

    ''' <summary>
    ''' Builds one 450×165 temperature card in panelContenido at (x, y). It has an accent stripe,
    ''' the average in large type, a min/max box and a bar on a 0–100° scale. A negative average,
    ''' minimum or maximum shows as a gray dash for that value.
    ''' </summary>
    Private Sub CrearTarjetaTemp(titulo As String, prom As Double, min_ As Double, max_ As Double, colorAcento As Color, x As Integer, y As Integer)
        Dim tarjeta As New Panel
        With tarjeta
            .Location = New Point(x, y)
            .Size = New Size(ANCHO_TARJETA, ALTO_TARJETA)
            .BackColor = C_TARJETA
        End With
        panelContenido.Controls.Add(tarjeta)

        Dim barra As New Panel
        With barra
            .Location = New Point(0, 0)
            .Size = New Size(6, ALTO_TARJETA)
            .BackColor = colorAcento
        End With
        tarjeta.Controls.Add(barra)

        Dim lblTitulo As New Label
        With lblTitulo
            .Text = titulo
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
            .ForeColor = colorAcento
            .AutoSize = True
            .Location = New Point(22, 14)
        End With
        tarjeta.Controls.Add(lblTitulo)

        Dim lblProm As New Label
        With lblProm
            ' A negative average is the missing-value signal from LeerNum, so it gets a dash in
            ' the muted color instead of a temperature.
            .Text = If(prom < 0, "—", Math.Round(prom).ToString("0") & "°C")
            .Font = New Font("Segoe UI", 32, FontStyle.Bold)
            .ForeColor = If(prom < 0, C_SUAVE, colorAcento)
            .AutoSize = True
            .Location = New Point(20, 42)
        End With
        tarjeta.Controls.Add(lblProm)

        Dim lblPromLabel As New Label
        With lblPromLabel
            .Text = "promedio"
            .Font = New Font("Segoe UI", 9)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(24, 108)
        End With
        tarjeta.Controls.Add(lblPromLabel)

        Dim panelMinMax As New Panel
        With panelMinMax
            .Location = New Point(240, 40)
            .Size = New Size(195, 55)
            .BackColor = Color.FromArgb(20, 27, 38)
        End With
        tarjeta.Controls.Add(panelMinMax)

        Dim lblMaxLabel As New Label
        With lblMaxLabel
            .Text = "MÁX"
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(12, 8)
        End With
        panelMinMax.Controls.Add(lblMaxLabel)

        Dim lblMaxVal As New Label
        With lblMaxVal
            .Text = If(max_ < 0, "—", Math.Round(max_).ToString("0") & "°")
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = Color.FromArgb(248, 113, 113)
            .AutoSize = True
            .Location = New Point(12, 24)
        End With
        panelMinMax.Controls.Add(lblMaxVal)

        Dim lblMinLabel As New Label
        With lblMinLabel
            .Text = "MÍN"
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(105, 8)
        End With
        panelMinMax.Controls.Add(lblMinLabel)

        Dim lblMinVal As New Label
        With lblMinVal
            .Text = If(min_ < 0, "—", Math.Round(min_).ToString("0") & "°")
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = C_VERDE
            .AutoSize = True
            .Location = New Point(105, 24)
        End With
        panelMinMax.Controls.Add(lblMinVal)

        Dim barraBg As New Panel
        With barraBg
            .Location = New Point(240, 110)
            .Size = New Size(195, 12)
            .BackColor = Color.FromArgb(51, 65, 85)
        End With
        tarjeta.Controls.Add(barraBg)

        ' No fill is drawn for a missing average, so only the gray background shows. The average
        ' in degrees is used directly as a percentage, clamped to 0–100. For example, 73.6 → 74 →
        ' 195 × 74 / 100 = 144.3 → a 144 px fill, and anything above 100° fills all 195 px.
        If prom >= 0 Then
            Dim barraFill As New Panel
            Dim porcBarra As Integer = CInt(Math.Round(Math.Max(0, Math.Min(100, prom))))
            With barraFill
                .Location = New Point(0, 0)
                .Size = New Size(CInt(Math.Round(195 * porcBarra / 100)), 12)
                .BackColor = colorAcento
            End With
            barraBg.Controls.Add(barraFill)
        End If

        ' These labels sit under the two ends of the 195 px bar, which starts at x=240 and ends at
        ' x=435, to show its 0–100° scale.
        Dim lbl0 As New Label
        With lbl0
            .Text = "0°"
            .Font = New Font("Segoe UI", 7)
            .ForeColor = Color.FromArgb(100, 116, 139)
            .AutoSize = True
            .Location = New Point(240, 126)
        End With
        tarjeta.Controls.Add(lbl0)

        Dim lbl100 As New Label
        With lbl100
            .Text = "100°"
            .Font = New Font("Segoe UI", 7)
            .ForeColor = Color.FromArgb(100, 116, 139)
            .AutoSize = True
            .Location = New Point(407, 126)
        End With
        tarjeta.Controls.Add(lbl100)
    End Sub

    ''' <summary>
    ''' Same layout as the temperature card but 920 wide, with RPM units and a bar scaled to 4000
    ''' RPM. It has a fixed green accent color.
    ''' </summary>
    Private Sub CrearTarjetaFan(prom As Double, min_ As Double, max_ As Double, x As Integer, y As Integer)
        Dim tarjeta As New Panel
        With tarjeta
            .Location = New Point(x, y)
            .Size = New Size(ANCHO_PANEL, ALTO_TARJETA)
            .BackColor = C_TARJETA
        End With
        panelContenido.Controls.Add(tarjeta)

        Dim barra As New Panel
        With barra
            .Location = New Point(0, 0)
            .Size = New Size(6, ALTO_TARJETA)
            .BackColor = C_VERDE
        End With
        tarjeta.Controls.Add(barra)

        Dim lblTitulo As New Label
        With lblTitulo
            .Text = "FAN"
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
            .ForeColor = C_VERDE
            .AutoSize = True
            .Location = New Point(22, 14)
        End With
        tarjeta.Controls.Add(lblTitulo)

        Dim lblProm As New Label
        With lblProm
            .Text = If(prom < 0, "—", Math.Round(prom).ToString("0") & " RPM")
            .Font = New Font("Segoe UI", 32, FontStyle.Bold)
            .ForeColor = If(prom < 0, C_SUAVE, C_VERDE)
            .AutoSize = True
            .Location = New Point(20, 42)
        End With
        tarjeta.Controls.Add(lblProm)

        Dim lblPromLabel As New Label
        With lblPromLabel
            .Text = "promedio"
            .Font = New Font("Segoe UI", 9)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(24, 108)
        End With
        tarjeta.Controls.Add(lblPromLabel)

        Dim panelMinMax As New Panel
        With panelMinMax
            .Location = New Point(400, 40)
            .Size = New Size(280, 55)
            .BackColor = Color.FromArgb(20, 27, 38)
        End With
        tarjeta.Controls.Add(panelMinMax)

        Dim lblMaxLabel As New Label
        With lblMaxLabel
            .Text = "MÁX"
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(14, 8)
        End With
        panelMinMax.Controls.Add(lblMaxLabel)

        Dim lblMaxVal As New Label
        With lblMaxVal
            .Text = If(max_ < 0, "—", Math.Round(max_).ToString("0") & " RPM")
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = Color.FromArgb(248, 113, 113)
            .AutoSize = True
            .Location = New Point(14, 24)
        End With
        panelMinMax.Controls.Add(lblMaxVal)

        Dim lblMinLabel As New Label
        With lblMinLabel
            .Text = "MÍN"
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
            .ForeColor = C_SUAVE
            .AutoSize = True
            .Location = New Point(150, 8)
        End With
        panelMinMax.Controls.Add(lblMinLabel)

        Dim lblMinVal As New Label
        With lblMinVal
            .Text = If(min_ < 0, "—", Math.Round(min_).ToString("0") & " RPM")
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
            .ForeColor = C_VERDE
            .AutoSize = True
            .Location = New Point(150, 24)
        End With
        panelMinMax.Controls.Add(lblMinVal)

        Dim barraBg As New Panel
        With barraBg
            .Location = New Point(400, 110)
            .Size = New Size(490, 12)
            .BackColor = Color.FromArgb(51, 65, 85)
        End With
        tarjeta.Controls.Add(barraBg)

        If prom >= 0 Then
            ' The average is clamped to 0–4000, then converted to a percentage. For example, 2750
            ' RPM → 68.75 → 69 → 490 × 69 / 100 = 338.1 → a 338 px fill, while 5200 RPM is clamped
            ' and fills all 490 px.
            Const maxFan As Double = 4000
            Dim barraFill As New Panel
            Dim porcBarra As Integer = CInt(Math.Round(Math.Max(0, Math.Min(maxFan, prom)) / maxFan * 100))
            With barraFill
                .Location = New Point(0, 0)
                .Size = New Size(CInt(Math.Round(490 * porcBarra / 100)), 12)
                .BackColor = C_VERDE
            End With
            barraBg.Controls.Add(barraFill)
        End If

        Dim lbl0 As New Label
        With lbl0
            .Text = "0"
            .Font = New Font("Segoe UI", 7)
            .ForeColor = Color.FromArgb(100, 116, 139)
            .AutoSize = True
            .Location = New Point(400, 126)
        End With
        tarjeta.Controls.Add(lbl0)

        ' The end label sits near the right end of the 490 px bar, which runs from x=400 to x=890
        ' inside the 920 px card.
        Dim lbl4000 As New Label
        With lbl4000
            .Text = "4000 RPM"
            .Font = New Font("Segoe UI", 7)
            .ForeColor = Color.FromArgb(100, 116, 139)
            .AutoSize = True
            .Location = New Point(840, 126)
        End With
        tarjeta.Controls.Add(lbl4000)
    End Sub

    ''' <summary>
    ''' Handles the refresh button: fetches a new summary from the server and redraws whichever
    ''' period is currently highlighted.
    ''' </summary>
    Private Sub Refrescar(sender As Object, e As EventArgs)
        Try
            If cliente Is Nothing OrElse Not cliente.Conectado Then
                MessageBox.Show("No hay conexión con el servidor.", "Actualizar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' When the server returns Nothing, the previous summary is kept and simply redrawn.
            Dim nuevoResumen = cliente.ObtenerResumen()
            If nuevoResumen IsNot Nothing Then resumen = nuevoResumen

            ' The active period is recovered from the button colors that CargarPeriodo set. Color
            ' equality compares values, so a button whose BackColor came from C_CELESTE matches.
            ' If neither Semana nor Mes is highlighted, the default is "hoy".
            Dim periodoActivo As String = "hoy"
            If btnSemana.BackColor = C_CELESTE Then periodoActivo = "semana"
            If btnMes.BackColor = C_CELESTE Then periodoActivo = "mes"

            CargarPeriodo(periodoActivo)
            lblActualizado.Text = "Actualizado " & DateTime.Now.ToString("HH:mm:ss")
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Actualizar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Centers the whole form, borders included, in the primary screen's working area. For example,
    ''' with a 1920×1040 area at (0,0) and a 976×799 form: X = 960 − 488 = 472 and Y = 520 − 399.5 =
    ''' 120.5, which CInt rounds to 120. If anything throws, the empty Catch leaves the form at its
    ''' current location.
    ''' </summary>
    Private Sub CentrarEnPantalla()
        Try
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            Me.Location = New Point(area.X + CInt(area.Width / 2 - Me.Width / 2), area.Y + CInt(area.Height / 2 - Me.Height / 2))
        Catch ex As Exception

        End Try
    End Sub
End Class
