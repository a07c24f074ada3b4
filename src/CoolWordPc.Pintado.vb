Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Media
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports LibreHardwareMonitor.Hardware
Imports Microsoft.Win32
Imports System.Web.Script.Serialization

Partial Public Class CoolWordPc
    Inherits Form

    '===== Pintado de la barra =====
    Private Sub PintarBarra(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' This handler and ZonaEn repeat the same layout arithmetic (left margin, reserved right
        ' width, box fractions). Tooltips will point at the wrong box unless the two are changed
        ' together.
        Dim g As Graphics = e.Graphics
        Dim ancho As Integer = panelBarra.ClientSize.Width
        Dim alto As Integer = panelBarra.ClientSize.Height
        ' Si hay alarma ACTIVA, la BARRA ENTERA parpadea en rojo de fondo.
        If parpadeoRojo Then
            ' In alarm the 3D background is not drawn at all. The whole bar is cleared to solid
            ' red for this frame.
            g.Clear(Color.FromArgb(180, 30, 30))
        Else
            DibujarFondo3D(g, ancho, alto)
        End If
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' ---- distribución en zonas ----
        Dim x As Integer = 10
        Dim margenIzq As Integer = x
        Dim anchoIcono As Integer = 0

        ' 1) Icono / GIF del FAN
        If gifCooler IsNot Nothing AndAlso gifCooler.Cargado Then
            Try
                Dim cuadro As Bitmap = gifCooler.CuadroActual()
                If cuadro IsNot Nothing Then
                    ' The icon is at most 30 px and leaves 4 px above and below. On very short
                    ' bars it becomes 18 px, e.g. alto 34 gives 26 and alto 18 gives 10, which
                    ' becomes 18.
                    Dim tamGif As Integer = Math.Min(alto - 8, 30)
                    If tamGif < 12 Then tamGif = 18
                    ' Floating division centres the icon vertically, e.g. alto 34 and size 26 put
                    ' it at y 4.
                    g.DrawImage(cuadro, New RectangleF(margenIzq, CSng((alto - tamGif) / 2), tamGif, tamGif))
                    anchoIcono = tamGif + 6
                End If
            Catch ex As Exception
            End Try
        ElseIf iconoFan IsNot Nothing Then
            Try
                Dim tamIcono As Integer = Math.Min(alto - 8, 30)
                If tamIcono < 12 Then tamIcono = 18
                g.DrawImage(iconoFan, New RectangleF(margenIzq, CSng((alto - tamIcono) / 2), tamIcono, tamIcono))
                anchoIcono = tamIcono + 6
            Catch ex As Exception
            End Try
        End If
        ' x moves past the icon only when an image was actually drawn. If drawing throws, the
        ' sensors start at the bare margin.
        If anchoIcono > 0 Then x = margenIzq + anchoIcono

        ' 2) Ancho reservado a la derecha: hora + fecha + IP
        Dim reservado As Integer = 58   ' X de cerrar + separador
        Try
            Using fRes As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                ' The clock is reserved only when both mostrarReloj and mostrarFecha are set, the
                ' same conditions used when it is drawn further down.
                If mostrarReloj AndAlso mostrarFecha AndAlso textoHora.Length > 0 Then reservado += CInt(g.MeasureString(textoHora, fRes).Width) + 16
                If mostrarIp AndAlso textoIp.Length > 0 Then reservado += CInt(g.MeasureString("IP " & textoIp, fRes).Width) + 16
            End Using
        Catch ex As Exception
        End Try

        ' 3) Columnas geométricas en el espacio libre
        Dim anchoSensores As Integer = ancho - x * 2 - reservado
        ' Secciones: [Estado] [CPU] [GPU] [Placa] [Disco] [Fan]
        Dim fraccionesSensores() As Single = {0.0F, 0.16F, 0.31F, 0.42F, 0.58F, 0.8F}   ' 6 posiciones de caja
        ' Each box position is the running sum of the widths before it (0.16, 0.31, 0.42, 0.58,
        ' 0.80). Changing one width means shifting every later position, and ZonaEn's copy as
        ' well.
        Dim anchosSensores() As Single = {0.16F, 0.15F, 0.11F, 0.16F, 0.22F, 0.13F}    ' 6 anchos
        CalcularColumnas(g, anchoSensores, x, fraccionesSensores, anchosSensores)

        ' 4) Contenido textual/coloreado
        Dim titulos() As String
        ' Below 900 px of sensor space the disk title is shortened so the row still fits.
        If anchoSensores < 900 Then
            titulos = {"", "CPU", "GPU", "PLACA", "DISC", "FAN"}
        Else
            titulos = {"", "CPU", "GPU", "PLACA", "DISCOS", "FAN"}
        End If

        ' This assigns the field itself, so the alarm text stays until something else sets
        ' estadoTexto.
        If parpadeoRojo Then estadoTexto = "⚠ ALARMA"

        ' ---- Textos y colores de cada sección (estado = índice 0) ----
        Dim textos() As String = {estadoTexto, textoCpu, textoGpu, textoPlaca, textoDiscos, textoCooler}
        ' Texts, colours and titles are index-aligned with the six boxes. FAN always uses the
        ' fixed text colour.
        Dim colores() As Color = {estadoColor, cpuColor, gpuColor, placaColor, discosColor, COLOR_TEXTO}

        Using fuenteTitulo As New Font("Segoe UI", 7.0F, FontStyle.Bold), fuenteSensor As New Font("Segoe UI", 9.0F, FontStyle.Bold), fuenteEstado As New Font("Segoe UI", 9.5F, FontStyle.Bold)

            ' ---- Dibujo: estado SIN cajita (índice 0), luego los sensores ----
            For i As Integer = 0 To 5
                ' For example, with anchoSensores 1000 the CPU box starts at x + 160 and is 150 -
                ' 6 = 144 px wide. The 6 px leaves a gap before the next box.
                Dim xCaja As Integer = x + CInt(anchoSensores * fraccionesSensores(i))
                Dim anchoCaja As Integer = CInt(anchoSensores * anchosSensores(i)) - 6
                Dim xContenido As Integer = xCaja

                ' ---- Ícono + título de sensores (SOLO i >= 1; el estado no tiene) ----
                If i > 0 Then
                    ' The icon is clamped to 12..16 px, e.g. alto 34 gives 12 and alto 40 gives
                    ' 16.
                    Dim iconSz As Integer = Math.Max(12, Math.Min(16, alto - 22))
                    Dim iconY As Integer = CInt((alto - iconSz) / 2)
                    DibujarIcono(g, i, xCaja, iconY, iconSz, colores(i))
                    xContenido = xCaja + iconSz + 5

                    ' Título
                    Using b As New SolidBrush(COLOR_SUAVE)
                        Dim sz As SizeF = g.MeasureString(titulos(i), fuenteTitulo)
                        Dim yTitulo As Integer = CInt((alto - fuenteTitulo.Height) / 2 + 1)
                        g.DrawString(titulos(i), fuenteTitulo, b, xContenido, yTitulo)
                        xContenido += CInt(sz.Width) + 4
                    End Using
                End If

                ' ---- Contenido (estado = i 0: solo texto; el resto: ícono+etiqueta) ----
                If i <> 5 OrElse mostrarFan Then
                    Dim fuente As Font = If(i = 0, fuenteEstado, fuenteSensor)
                    Dim yTexto As Integer = CInt((alto - fuente.Height) / 2)
                    Using bTxt As New SolidBrush(colores(i))
                        Dim szT As SizeF = g.MeasureString(textos(i), fuente)
                        g.DrawString(textos(i), fuente, bTxt, xContenido, yTexto)

                        ' ---- Aviso de versión: solo en estado normal (en alarma estorba) ----
                        If i = 0 AndAlso Not parpadeoRojo Then
                            Using fVer As New Font("Segoe UI", 7.0F, FontStyle.Bold)
                                Using bVer As New SolidBrush(COLOR_AMARILLO)
                                    ' The version sits just after the measured status text, so it
                                    ' moves with the status length.
                                    Dim xVer As Integer = xContenido + CInt(szT.Width) + 6
                                    g.DrawString(VERSION_APP, fVer, bVer, xVer, CSng((alto - fVer.Height) / 2 + 1))
                                End Using
                            End Using
                        End If
                    End Using
                End If
            Next
        End Using

        ' ---- FPS ----
        If mostrarFps AndAlso textoFps.Length > 0 Then
            ' FPS is drawn 6 px after the end of the fan box, at 0.80 + 0.13 = 0.93 of
            ' anchoSensores.
            Dim xFps As Integer = x + CInt(anchoSensores * fraccionesSensores(5)) + CInt(anchoSensores * anchosSensores(5)) + 6
            Using fFps As New Font("Segoe UI", 9.0F, FontStyle.Bold)
                Using bFps As New SolidBrush(fpsColor)
                    g.DrawString(textoFps, fFps, bFps, xFps, CSng((alto - fFps.Height) / 2))
                End Using
            End Using
        End If

        ' ---- Derecha: X de cerrar ----
        Dim derX As Integer = ancho - 58

        ' ---- Estado de conexion (usuario + ICONO de celular) ----
        If textoUsuario.Length > 0 Then
            Using fUsuario As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                Using bUsuario As New SolidBrush(usuarioColor)
                    ' Right-side items are laid out leftwards from ancho - 58. Each one subtracts
                    ' its own width and then a gap, in the order user, phone icon, clock, IP.
                    derX -= CInt(g.MeasureString(textoUsuario, fUsuario).Width)
                    g.DrawString(textoUsuario, fUsuario, bUsuario, derX, CSng((alto - fUsuario.Height) / 2))
                    derX -= 6
                    Dim celularVisible As Boolean = (cliente IsNot Nothing AndAlso cliente.Conectado)
                    ' Icono celular a la izquierda del usuario, centrado en la barra.
                    Dim celHeight As Integer = Math.Min(16, alto - 8)
                    If celHeight < 10 Then celHeight = 12
                    Dim celY As Integer = CInt((alto - celHeight) / 2)
                    ' The animated phone is shown only while the client reports a connection.
                    ' Otherwise a cross in the connection colour takes its place.
                    If celularVisible AndAlso gifUsuario IsNot Nothing AndAlso gifUsuario.Cargado Then
                        Try
                            Dim frameU As Bitmap = gifUsuario.CuadroActual()
                            If frameU IsNot Nothing Then g.DrawImage(frameU, derX - celHeight, celY, celHeight, celHeight)
                        Catch
                        End Try
                    Else
                        ' SIN GIF: una cruz dibujada con pen de línea sólida,
                        ' color = estado de conexión.
                        Dim symSize As Integer = Math.Max(8, celHeight - 2)
                        Using penP As New Pen(usuarioColor, 2.0F)
                            ' This centres the cross within the celHeight-wide slot left of the
                            ' user text.
                            Dim cx As Integer = CInt(derX - celHeight + (celHeight - symSize) / 2)
                            Dim cy As Integer = CInt((alto - symSize) / 2)
                            g.DrawLine(penP, cx, cy, cx + symSize, cy + symSize)
                            g.DrawLine(penP, cx + symSize, cy, cx, cy + symSize)
                        End Using
                    End If
                    derX -= celHeight + 6
                End Using
            End Using
        End If

        ' ---- Reloj ----
        If mostrarReloj AndAlso mostrarFecha AndAlso textoHora.Length > 0 Then
            Using fHora As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                Using bHora As New SolidBrush(COLOR_TEXTO)
                    derX -= CInt(g.MeasureString(textoHora, fHora).Width)
                    g.DrawString(textoHora, fHora, bHora, derX, CSng((alto - fHora.Height) / 2))
                    derX -= 16
                End Using
            End Using
        End If

        ' ---- IP ----
        If mostrarIp AndAlso textoIp.Length > 0 Then
            Using fIp As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                Using bIpLbl As New SolidBrush(COLOR_SUAVE), bIp As New SolidBrush(COLOR_TEXTO)
                    Dim szLbl As SizeF = g.MeasureString("IP ", fIp)
                    Dim szIp As SizeF = g.MeasureString(textoIp, fIp)
                    derX -= CInt(szLbl.Width + szIp.Width)
                    Dim yIp As Integer = CInt((alto - fIp.Height) / 2)
                    g.DrawString("IP ", fIp, bIpLbl, derX, yIp)
                    g.DrawString(textoIp, fIp, bIp, derX + szLbl.Width, yIp)
                    derX -= 16
                End Using
            End Using
        End If

        ' ---- Botón cerrar ----
        Using bBtn As New SolidBrush(COLOR_SUAVE)
            Using fGlifo As New Font("Segoe UI", 10.0F, FontStyle.Bold)
                g.DrawString("✕", fGlifo, bBtn, ancho - 26, CSng((alto - fGlifo.Height) / 2))
                ' Both glyphs fall inside the hit areas used by ClicBarra and ZonaEn: the
                ' rightmost 30 px close, the next 28 px minimise.
                g.DrawString("—", fGlifo, bBtn, ancho - 50, CSng((alto - fGlifo.Height) / 2))
            End Using
        End Using
    End Sub

    Private Sub ClicBarra(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim ancho As Integer = panelBarra.ClientSize.Width
        ' These thresholds must match ZonaEn (100/101), the hand cursor in MoverBarra and the 58
        ' px reserved in PintarBarra.
        If e.X >= ancho - 30 Then
            Me.Close()
        ElseIf e.X >= ancho - 58 Then
            MinimizarABandeja()
        End If
    End Sub

    ' ===== ToolTips de la barra =====
    Protected WithEvents tipBarra As ToolTip
    Private Sub CrearToolTips()
        tipBarra = New ToolTip()
        tipBarra.InitialDelay = 350
        tipBarra.ReshowDelay = 120
        tipBarra.AutoPopDelay = 8000
        ' ShowAlways lets tips appear even when the bar is not the active window.
        tipBarra.ShowAlways = True
    End Sub

    ' ===== Hit-test: ¿en qué zona cayó el mouse? =====
    ' 0=fondo, 1=Estado, 2..5=sensores, 100=cerrar(✕), 101=minimizar(—)
    Private Function ZonaEn(ByVal x As Integer) As Integer
        Dim ancho As Integer = panelBarra.ClientSize.Width
        Dim alto As Integer = panelBarra.ClientSize.Height
        ' Botones
        If x >= ancho - 30 Then Return 100
        If x >= ancho - 58 Then Return 101
        ' Zona del icono/GIF → zona 0 (fondo).
        Dim margenIzq As Integer = 10
        Dim altoIcono As Integer = Math.Max(12, Math.Min(16, alto - 22))
        Dim desdeIcono As Integer = margenIzq
        ' Math.Max(30, altoIcono) is always 30 because altoIcono is at most 16. The icon zone is
        ' therefore the first margin + 42 px.
        If x < desdeIcono + Math.Max(30, altoIcono) + 12 Then Return 0
        ' Reloj a la derecha
        Dim reservado As Integer = 58
        Try
            Using f As New Font("Segoe UI", 8.5F, FontStyle.Bold), g As Graphics = panelBarra.CreateGraphics()
                If mostrarReloj AndAlso mostrarFecha AndAlso textoHora.Length > 0 Then reservado += CInt(g.MeasureString(textoHora, f).Width) + 16
                If mostrarIp AndAlso textoIp.Length > 0 Then reservado += CInt(g.MeasureString("IP " & textoIp, f).Width) + 16
            End Using
        Catch ex As Exception
        End Try
        Dim anchoSensores As Integer = ancho - desdeIcono * 2 - reservado
        ' 6 secciones de la misma forma que PintarBarra:
        ' [Estado] [CPU] [GPU] [Placa] [Disco] [FAN]
        Dim fFrac() As Single = {0.0F, 0.16F, 0.31F, 0.42F, 0.58F, 0.8F}        ' 6 posiciones de caja
        ' Recorrer desde el final para que las zonas sin contenido visible
        ' no se "coman" el hit-test de las anteriores.
        For i As Integer = 5 To 1 Step -1
            Dim xIni As Integer = desdeIcono + CInt(anchoSensores * fFrac(i))
            Dim xFin As Integer = If(i = 5, ancho - reservado, desdeIcono + CInt(anchoSensores * fFrac(Math.Min(5, i + 1))))
            If x >= xIni - 8 AndAlso x < xFin Then Return i
        Next
        ' Zona del reloj (hora + fecha) o IP si caen a la derecha
        If mostrarIp AndAlso textoIp.Length > 0 AndAlso x >= ancho - reservado - 20 Then Return 102
        If mostrarFecha Then Return 103
        Return -1
    End Function

    Private Function TextoTip(ByVal zona As Integer) As String
        Select Case zona
            Case 0 : Return "CoolWordPc 3.6" & Environment.NewLine & "Barra de sensores del equipo." & Environment.NewLine & "Equipo: " & nombrePc
            Case 1 : Return "CPU: temperatura del procesador" & Environment.NewLine & "Se lee del sensor Temp 3 de la placa (igual que AIDA64)." & Environment.NewLine & "Rojo >80°  ·  Verde 50-80°  ·  Claro <50°"
            Case 2 : Return "GPU: temperatura de la tarjeta gráfica" & Environment.NewLine & "Punto caliente (hotspot) del chip gráfico."
            Case 3 : Return "PLACA MADRE: temperaturas del motherboard" & Environment.NewLine & "T1 y T3 son los sensores del chip de supervisión."
            Case 4 : Return "DISCOS: temperatura de cada unidad" & Environment.NewLine & "Se lee por SMART (automonitoreo del disco)." & Environment.NewLine & "Rojo >80°  ·  Verde 50-80°  ·  Claro <50°"
            Case 5 : Return "FAN: velocidad del ventilador en RPM" & Environment.NewLine & "Revoluciones por minuto del cooler del CPU."
            Case 100 : Return "Cerrar CoolWordPc y liberar el espacio reservado"
            Case 101 : Return "Minimizar a la zona de notificaciones"
            Case 102 : Return "IP de esta PC en la red local" & Environment.NewLine & "Se usa para conectarse desde el celular."
            Case 103 : Return "Fecha y hora del sistema"
        End Select
        Return ""
    End Function

    Private Sub MoverBarra(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Cursor de mano en botones, flecha normal en el resto
        Dim ancho As Integer = panelBarra.ClientSize.Width
        If e.X >= ancho - 58 Then panelBarra.Cursor = Cursors.Hand Else panelBarra.Cursor = Cursors.Default
        ' Tooltips por zona
        Try
            If tipBarra Is Nothing Then Return
            Dim z As Integer = ZonaEn(e.X)
            ' The tooltip is touched only on a zone change, so it is not re-shown on every mouse
            ' move.
            If z <> ultimaZona Then
                ultimaZona = z
                Dim txt As String = TextoTip(z)
                If txt <> "" Then
                    tipBarra.SetToolTip(panelBarra, txt)
                    tipBarra.Active = True
                    tipBarra.Show(txt, panelBarra, e.X + 12, e.Y + 20, 8000)
                Else
                    ' The static tooltip is cleared as well, so stale text cannot pop up by
                    ' itself.
                    tipBarra.SetToolTip(panelBarra, "")
                    tipBarra.Hide(panelBarra)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub SalirBarra(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If tipBarra IsNot Nothing Then tipBarra.Hide(panelBarra)
            ' ZonaEn never returns -999, so the next move after re-entering always refreshes the
            ' tip.
            ultimaZona = -999
        Catch ex As Exception
        End Try
    End Sub

    ' ===== Constructor de celdas =====
    Private Function NuevaCelda(ByVal tabla As TableLayoutPanel, ByVal columna As Integer, ByVal titulo As String, _
                      ByVal textoInicial As String, ByVal tamanoFuente As Single, ByVal color As Color) As Label
        Dim celda As New Panel
        celda.Dock = DockStyle.Fill
        celda.BackColor = COLOR_FONDO
        celda.Margin = New Padding(4, 0, 4, 0)

        ' Etiqueta del dato
        Dim lValor As New Label
        ' The Fill value label is added before the Top title. WinForms docks the last-added
        ' control first, so the title claims its 18 px strip and the value fills the rest.
        ' Reversing the order would let the value cover the title.
        lValor.Text = textoInicial
        lValor.Dock = DockStyle.Fill
        lValor.Font = New Font("Segoe UI", tamanoFuente, FontStyle.Bold)
        lValor.ForeColor = color
        lValor.TextAlign = ContentAlignment.TopLeft
        lValor.AutoSize = False
        celda.Controls.Add(lValor)

        ' Título arriba (más tenue)
        Dim lTitulo As New Label
        lTitulo.Text = titulo
        lTitulo.Dock = DockStyle.Top
        lTitulo.Height = 18
        lTitulo.Font = New Font("Segoe UI", 8.0F, FontStyle.Bold)
        lTitulo.ForeColor = COLOR_SUAVE
        lTitulo.TextAlign = ContentAlignment.MiddleLeft
        celda.Controls.Add(lTitulo)

        tabla.Controls.Add(celda, columna, 0)
        ' The value label is returned so the caller can update it. The panel stays owned by the
        ' table.
        Return lValor
    End Function
    Private Function TituloSensor(ByVal texto As String, ByVal y As Integer) As Label
        ' The label is not added to any container here. The caller must add it.
        Dim l As New Label
        l.Text = texto
        l.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        l.ForeColor = Color.FromArgb(71, 85, 105)
        l.AutoSize = True
        l.Location = New Point(30, y)
        Return l
    End Function

    ' ===== Eventos =====
    Private Sub AlActivarBarra(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub AlMostrarVentana(ByVal sender As Object, ByVal e As EventArgs)
        ' Guardado "Ocultarla (solo icono en la bandeja)": arranca solo con el icono.
        If iniciarSoloBandeja Then AplicarModoSoloBandeja(True) : Return
        ' Ya no estamos en modo "solo bandeja" — Armado completo como al cargar
        iniciarSoloBandeja = False
        ColocarAppBar()
        ActualizarItemsBandeja()
        ' Si arrancó en bandeja, ocultamos ahora (no durante Load).
        If inicioEnBandeja Then
            ' The flag is cleared before minimising, so the deferred trip to the tray happens only
            ' once.
            inicioEnBandeja = False
            MinimizarABandeja()
        End If
    End Sub
    ' Sincroniza el estado habilitado de los items del menú
    Private Sub ActualizarItemsBandeja()
        Try
            ' This assumes the first tray item is a ToolStripMenuItem. A different type throws,
            ' and the catch leaves the menu unchanged.
            If menuTray Is Nothing OrElse menuTray.Items.Count = 0 Then Return
            Dim itemMostrar As ToolStripMenuItem = CType(menuTray.Items(0), ToolStripMenuItem)
            itemMostrar.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AlMostrarBarra(ByVal sender As Object, ByVal e As EventArgs)
        ' Forzar re-colocación UNA vez visible (VisibleChanged)
        Me.BeginInvoke(New Action(AddressOf ColocarAppBar))
        ' Segunda pasada con delay para asegurarse de que no puedan pisar la posición
        For Each ms As Integer In {40, 150}
            ' Each timer is one-shot: it stops and disposes itself on its first tick. Because t is
            ' declared inside the loop, each lambda captures its own timer.
            Dim t As New System.Windows.Forms.Timer() : t.Interval = ms
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   t.Dispose()
                                   ColocarAppBar()
                               End Sub
            t.Start()
        Next
    End Sub
    Private Sub AlCargar(ByVal sender As Object, ByVal e As EventArgs)
        ' ===== Altura de la barra adaptada al DPI del monitor =====
        Try
            Dim dpi As UInteger = GetDpiForWindow(Handle)
            If dpi = 0 Then dpi = 96UI
            ' Si el usuario fijó una altura personalizada (alturaPersonalizada ya cargada del JSON),
            ' se escala al DPI real. Con 0 = automática, el base es de 30 px a 96 DPI.
            If alturaPersonalizada >= 22 Then
                ' A custom height is scaled from 96 DPI, e.g. 28 at 120 DPI gives 35. The
                ' automatic 30 px gives 45 at 144 DPI.
                altoBarra = CInt(alturaPersonalizada * dpi / 96.0R)
            Else
                altoBarra = CInt(30UL * dpi / 96.0R)
            End If
            If altoBarra < 22 Then altoBarra = 22
        Catch ex As Exception
            altoBarra = 34
        End Try
        ' The result is never below 28. Any computed 22..27 is replaced by 34, as is a failed DPI
        ' query.
        If altoBarra < 28 Then altoBarra = 34
        Me.MinimumSize = New Size(0, 0)
        Me.MaximumSize = New Size(0, 0)
        ' The bar starts across the whole primary screen width. Its final position is set later by
        ' ColocarAppBar.
        Me.Bounds = New Rectangle(0, 0, Screen.PrimaryScreen.Bounds.Width, altoBarra)
        ' AppBar: la barra actuará como barra de tareas del SO
        IniciarAppBar()

        ' Cargar configuración ANTES de armar la barra
        CargarConfig()
        AplicarTopMost()
        ' Medidor de FPS guardado como activo: se arranca ya.
        If mostrarFps Then AplicarFps(True)

        ' Validar que ubicación sea una opción válida
        If ubicacion <> "Abajo" Then ubicacion = "Arriba"

        ' Cargar icono y GIF como miembros
        CargarIconoFan()
        CargarGif()
        ActualizarIp()

        ActualizarReloj(Nothing, EventArgs.Empty)
        timerReloj.Start()
        AplicarEsquinasRedondeadas()

        ' Arrancamos los sensores y la conexion
        IniciarSensores()
        IniciarConexionWifi()
        AsegurarFirewall()
        IniciarServidorSensores()
        IniciarAnuncioRed()
        timerConexion.Start()

        ' Barrido inicial de caches, en segundo plano.
        Dim hiloLimpieza As New System.Threading.Thread(AddressOf BarrerCachesViejosAlArrancar)
        ' Background threads do not keep the process alive after the form closes.
        hiloLimpieza.IsBackground = True
        hiloLimpieza.Start()

        ' Servidor para la app de Android.
        IniciarServidorHttp()

        ' Servidor de configuracion remota.
        Dim hiloCfgWs As New System.Threading.Thread(AddressOf IniciarServidorConfiguracionWebSocket)
        hiloCfgWs.IsBackground = True
        hiloCfgWs.Start()

        ' Conectar al servidor
        ConectarServidor()
    End Sub

    Private Sub AlCerrar(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' Interceptar el cierre solo si lo dispara el usuario (clic en la X),
        ' No cuando ya confirmamos salir desde el menú o el aviso de actualización.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not cerrandoConfirmado Then

            ' La X minimiza a la bandeja SOLO si el usuario así lo eligió en la configuración;
            ' si no, se pide confirmación antes de cerrar.
            If MinimizarAlCerrar Then
                ' Cancelling here skips every shutdown step below, so the servers and timers keep
                ' running while the bar sits in the tray.
                e.Cancel = True
                AplicarModoSoloBandeja(True)
                RegistrarEvento("BARRA minimizada a la bandeja (X)")
                Exit Sub
            Else
                Dim ask As DialogResult = MostrarConfirmacionCierre()
                If ask <> DialogResult.Yes Then
                    e.Cancel = True
                    Exit Sub
                End If
                ' The flag lets later close attempts skip the prompt.
                cerrandoConfirmado = True
            End If
        End If

        ' Apagamos todo ordenado antes de salir
        DetenerServidorHttp()   ' cerramos el servidor de la app Android
        ' Desenganchamos el listener de cambios de ventana antes de salir.
        Try
            If _hookForeground <> IntPtr.Zero Then
                ' The hook is released first so its callback cannot run during teardown. The
                ' handle is zeroed so a second close does not unhook again.
                UnhookWinEvent(_hookForeground)
                _hookForeground = IntPtr.Zero
            End If
        Catch
        End Try
        timerReloj.Stop()
        If timerAlerta IsNot Nothing Then timerAlerta.Stop() : timerAlerta.Dispose()
        If timerGif IsNot Nothing Then
            timerGif.Stop()
            If timerTopMost IsNot Nothing Then timerTopMost.Stop()
            timerGif.Dispose()
        End If
        If gifCooler IsNot Nothing Then gifCooler.Dispose()
        If iconoFan IsNot Nothing Then iconoFan.Dispose()
        ' Hiding the tray icon before disposing removes it from the notification area at once.
        If tray IsNot Nothing Then tray.Visible = False : tray.Dispose()
        QuitarAppBar()
        GuardarConfig()
        timerConexion.Stop()
        timerSensores.Stop()
        DetenerProceso()
        Try
            If servidor IsNot Nothing Then servidor.Stop()
        Catch
        End Try
        Try
            If computadora IsNot Nothing Then computadora.Close()
        Catch
        End Try
    End Sub

    Private Sub IniciarServidorSensores()
        ' Servidor TCP de sensores en el puerto 5057.
        Try
            ' The listener accepts connections on every interface. Failure is reported in the
            ' label instead of stopping the load.
            servidor = New TcpListener(System.Net.IPAddress.Any, 5057)
            servidor.Start()
            hiloServidor = New Thread(AddressOf BucleServidor)
            ' The accept loop is a background thread. AlCerrar stops the listener.
            hiloServidor.IsBackground = True
            hiloServidor.Start()
        Catch ex As Exception
            lblSensoresInfo.Text = "No pude abrir el puerto 5057: " & ex.Message
        End Try
    End Sub

End Class
