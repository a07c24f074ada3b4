' Turns the main form into a Windows application desktop toolbar docked to the top or bottom of
' the primary screen, and also handles its settings file, close dialog, images, status text and
' background painting. CargarConfig fills the layout fields, IniciarAppBar registers the window
' once with ABM_NEW, and ColocarAppBar asks Windows for space, reserves a full-width strip and
' moves the window into it. WndProc runs placement again after display, settings or DPI changes,
' and after ABN_POSCHANGED notifications, which are debounced through ultimoColocado.
' appBarRegistrada, colocando, ultimoColocado and ultimoRect are shared between these steps. The
' text updaters cache the last shown strings and invalidate panelBarra only when one changes.
Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Class CoolWordPc
    Inherits Form

    'Confirmación antes de cerrar.
    Private Function MostrarConfirmacionCierre() As DialogResult
        ' Only the Sí button gives DialogResult.Yes. Esc gives No through CancelButton, and
        ' closing with the title bar box gives Cancel, so callers should test for Yes. Using
        ' disposes the dialog after ShowDialog returns.
        Using f As New Form
            f.Text = NOMBRE_REGISTRO
            f.ClientSize = New Size(380, 160)
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            ' Manual start position leaves placement to the call made just before ShowDialog.
            f.StartPosition = FormStartPosition.Manual
            f.MaximizeBox = False
            f.MinimizeBox = False
            f.ShowInTaskbar = False
            f.TopMost = True
            f.BackColor = COLOR_FONDO
            f.ForeColor = COLOR_TEXTO
            f.Font = New Font("Segoe UI", 9)

            Dim pregunta As New Label
            pregunta.Text = "¿Desea cerrar CoolWordPc?"
            pregunta.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            pregunta.ForeColor = Color.FromArgb(248, 250, 252)
            pregunta.AutoSize = True
            pregunta.Location = New Point(24, 30)
            f.Controls.Add(pregunta)

            Dim detalle As New Label
            detalle.Text = "La barra dejará de mostrar los sensores."
            detalle.ForeColor = COLOR_SUAVE
            detalle.AutoSize = True
            detalle.Location = New Point(24, 62)
            f.Controls.Add(detalle)

            Dim si As New Button
            si.Text = "Sí"
            si.DialogResult = DialogResult.Yes
            si.Location = New Point(140, 100)
            si.Size = New Size(100, 36)
            si.BackColor = COLOR_ROJO
            si.ForeColor = Color.FromArgb(8, 16, 31)
            si.FlatStyle = FlatStyle.Flat
            si.FlatAppearance.BorderSize = 0
            si.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            f.Controls.Add(si)

            Dim no As New Button
            no.Text = "No"
            no.DialogResult = DialogResult.No
            no.Location = New Point(248, 100)
            no.Size = New Size(100, 36)
            no.BackColor = Color.FromArgb(30, 41, 59)
            no.ForeColor = COLOR_TEXTO
            no.FlatStyle = FlatStyle.Flat
            no.FlatAppearance.BorderColor = Color.FromArgb(51, 65, 85)
            f.Controls.Add(no)

            ' Enter presses Sí and Esc presses No.
            f.AcceptButton = si
            f.CancelButton = no

            IconosApp.AplicarIcono(f)
            UtilForm.CentrarEnPantalla(f)

            Return f.ShowDialog()
        End Using
    End Function

    ''' <summary>
    ''' Reads rutaConfig as key=value lines. A line with no '=' or more than one gives a split
    ''' length other than 2 and is skipped, and unknown keys fall through every branch. Keys are
    ''' compared case-sensitively.
    ''' </summary>
    Private Sub CargarConfig()
        Try
            If File.Exists(rutaConfig) Then
                For Each l In File.ReadAllLines(rutaConfig)
                    Dim p() As String = l.Split(New Char() {"="c})
                    If p.Length = 2 Then
                        If p(0) = "color" Then
                            'color de la barra
                            colorBarra = Color.FromArgb(Integer.Parse(p(1)))
                            panelBarra.BackColor = colorBarra
                        ElseIf p(0) = "topmost" Then
                            'ignorado
                        ElseIf p(0) = "ubicacion" Then
                            ' Any value other than exactly "Abajo" falls back to "Arriba".
                            If p(1) = "Abajo" Then
                                ubicacion = "Abajo"
                            Else
                                ubicacion = "Arriba"
                            End If
                        ElseIf p(0) = "reloj" Then
                            ' Boolean keys are true only for the exact text "1".
                            mostrarReloj = (p(1) = "1")
                        ElseIf p(0) = "altura" Then
                            ' On a parse failure TryParse sets the target to 0 rather than leaving
                            ' it unchanged. For anchoPct that later clamps to 40%.
                            Integer.TryParse(p(1), alturaPersonalizada)
                        ElseIf p(0) = "anchoPct" Then
                            Integer.TryParse(p(1), anchoPorcentaje)
                        ElseIf p(0) = "noEncima" Then
                            'ignorado
                        ElseIf p(0) = "verIp" Then
                            mostrarIp = (p(1) = "1")
                        ElseIf p(0) = "verFan" Then
                            mostrarFan = (p(1) = "1")
                        ElseIf p(0) = "verFecha" Then
                            mostrarFecha = (p(1) = "1")
                        ElseIf p(0) = "soloBandeja" Then
                            iniciarSoloBandeja = (p(1) = "1")
                        ElseIf p(0) = "verFps" Then
                            mostrarFps = (p(1) = "1")
                        End If
                    End If
                Next
            End If
            ' Runs whether or not the file existed.
            AplicarTopMost()
            'noEncima no sale de la configuración: manda siempre, por encima de lo que haya en el archivo.
            If timerTopMost IsNot Nothing Then
                If noEncima Then
                    timerTopMost.Stop()
                Else
                    timerTopMost.Start()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file on every call, and write failures are swallowed. "topmost" is
    ''' written but ignored on load, noEncima is never written, and the soloBandeja line comes from
    ''' the soloBandeja field while CargarConfig loads it into iniciarSoloBandeja.
    ''' </summary>
    Private Sub GuardarConfig()
        Try
            File.WriteAllLines(rutaConfig, _
                New String() { _
                    "color=" & colorBarra.ToArgb().ToString(), _
                    "topmost=" & If(TopMost, "1", "0"), _
                    "ubicacion=" & ubicacion, _
                    "reloj=" & If(mostrarReloj, "1", "0"), _
                    "altura=" & alturaPersonalizada.ToString(), _
                    "anchoPct=" & anchoPorcentaje.ToString(), _
                    "verIp=" & If(mostrarIp, "1", "0"), _
                    "verFan=" & If(mostrarFan, "1", "0"), _
                    "verFecha=" & If(mostrarFecha, "1", "0"), _
                    "soloBandeja=" & If(soloBandeja, "1", "0"), _
                    "verFps=" & If(mostrarFps, "1", "0")})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the APPBARDATA shared by every SHAppBarMessage call: cbSize must equal the struct
    ''' size, and Windows posts notifications to this window with WM_APPBAR, which WndProc handles.
    ''' Any ubicacion other than "Abajo" selects the top edge.
    ''' </summary>
    Private Function DatosAppBar() As APPBARDATA
        Dim ab As New APPBARDATA
        ab.cbSize = Marshal.SizeOf(GetType(APPBARDATA))
        ab.hWnd = Me.Handle
        ab.uCallbackMessage = WM_APPBAR
        If ubicacion = "Abajo" Then
            ab.uEdge = ABE_BOTTOM
        Else
            ab.uEdge = ABE_TOP
        End If
        Return ab
    End Function

    ''' <summary>
    ''' The flag makes ABM_NEW go out at most once. It is set without checking the API's return
    ''' value, and placement follows at once.
    ''' </summary>
    Private Sub IniciarAppBar()
        If appBarRegistrada Then Return
        Try
            Dim ab As APPBARDATA = DatosAppBar()
            SHAppBarMessage(ABM_NEW, ab)
            appBarRegistrada = True
            ColocarAppBar()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Computes the bar rectangle from screen geometry alone, without asking the appbar API. With a
    ''' 1920 px monitor and anchoPorcentaje 80, pct is 0.8, margenX is round(1920*0.2/2)=192 and w
    ''' is 1536. A value of 20 clamps to 0.4 (w=768), and anything above 100 gives full width.
    ''' </summary>
    Private Function CalcularRectBarra() As Rectangle
        Try
            Dim monitor As Screen = Screen.PrimaryScreen
            If monitor Is Nothing Then Return New Rectangle(0, 0, 100, altoBarra)
            Dim mr As Rectangle = monitor.Bounds
            Dim anchoMon As Integer = mr.Width
            Dim altoMon As Integer = mr.Height
            Dim mBottom As Boolean = (ubicacion = "Abajo")
            Dim pct As Double = Math.Max(0.4, Math.Min(1.0, anchoPorcentaje / 100.0))
            Dim margenX As Integer = CInt(Math.Round(anchoMon * (1.0 - pct) / 2.0))

            Dim x As Integer = margenX
            Dim w As Integer = anchoMon - margenX * 2
            Dim h As Integer = altoBarra
            Dim y As Integer = 0

            If mBottom Then
                y = altoMon - h
                Dim wa As Rectangle = monitor.WorkingArea
                ' With a 40 px bottom taskbar on a 1080 px screen, wa.Bottom is 1040, so the bar
                ' sits at 1040-h, just above the taskbar.
                If wa.Bottom < altoMon Then
                    y = wa.Bottom - h
                End If
            Else
                Dim wa As Rectangle = monitor.WorkingArea
                ' A working area starting below 0 means something occupies the top edge, so the
                ' bar goes under it.
                If wa.Top > 0 Then
                    y = wa.Top
                End If
            End If

            Return New Rectangle(x, y, w, h)
        Catch ex As Exception
            ' On any failure a 100 px wide rectangle at the origin is returned.
            Return New Rectangle(0, 0, 100, altoBarra)
        End Try
    End Function

    ''' <summary>
    ''' Any call made while a placement is already running returns at once, for example one reaching
    ''' WndProc during the API calls. Finally clears the flag even if placement throws.
    ''' </summary>
    Private Sub ColocarAppBar()
        If Not appBarRegistrada Then Return
        If colocando Then Return
        colocando = True
        Try
            ColocarAppBarInterno()
        Finally
            colocando = False
        End Try
    End Sub

    ''' <summary>
    ''' Proposes a bar-high strip at the chosen edge, lets ABM_QUERYPOS adjust it around the taskbar
    ''' and other appbars, forces the height back to altoBarra, and reserves that strip across the
    ''' full monitor width with ABM_SETPOS. Only after that is the window moved to the percentage
    ''' width.
    ''' </summary>
    Private Sub ColocarAppBarInterno()
        Try
            Dim abActual As APPBARDATA = DatosAppBar()
            Dim mBottom As Boolean = (ubicacion = "Abajo")

            ' ===== Paso 1: Preguntar a Windows por el espacio de trabajo disponible =====
            ' Le decimos que reserve la barra completa para obtener el area libre restante
            Dim pct As Double = Math.Max(0.4, Math.Min(1.0, anchoPorcentaje / 100.0))
            Dim anchoMon As Integer = Screen.PrimaryScreen.Bounds.Width
            Dim margenX As Integer = CInt(Math.Round(anchoMon * (1.0 - pct) / 2.0))

            abActual.rc.Left = margenX
            abActual.rc.Right = anchoMon - margenX
            If mBottom Then
                ' On a 1080 px screen with altoBarra 36, the proposed strip is 1044..1080.
                abActual.rc.Top = Screen.PrimaryScreen.Bounds.Height - altoBarra
                abActual.rc.Bottom = Screen.PrimaryScreen.Bounds.Height
            Else
                abActual.rc.Top = 0
                abActual.rc.Bottom = altoBarra
            End If

            ' The code relies on QUERYPOS writing the adjusted rectangle back into abActual.rc.
            SHAppBarMessage(ABM_QUERYPOS, abActual)

            Dim altoDeseado As Integer = altoBarra

            ' Windows actualiza abActual.rc con el espacio libre luego de QUERYPOS.
            ' Lo intervenimos para exigirle que la altura siempre sea la de la barra
            If abActual.rc.Bottom - abActual.rc.Top > 0 Then
                If mBottom Then
                    abActual.rc.Top = abActual.rc.Bottom - altoDeseado
                Else
                    abActual.rc.Bottom = abActual.rc.Top + altoDeseado
                End If
            Else
                ' Correccion de fallback si no hay espacio o la API se pierde
                If mBottom Then
                    abActual.rc.Top = abActual.rc.Bottom - altoDeseado
                Else
                    abActual.rc.Bottom = abActual.rc.Top + altoDeseado
                End If
            End If

            ' The reservation spans the whole monitor width even when the visible bar is narrower,
            ' so other windows do not use the side gaps of the strip.
            abActual.rc.Left = 0
            abActual.rc.Right = anchoMon

            ' ===== Paso 2: Decirle a Windows que nadie mas use ese espacio =====
            ' Llamando a SETPOS con el rectangulo ajustado, las demas ventanas sabran
            ' que no deben ocupar esa franja de la pantalla
            SHAppBarMessage(ABM_SETPOS, abActual)

            ' ===== Paso 3: Posicionar nuestra ventana visual físicamente =====
            ' Usamos los valores confirmados por la API y aplicamos el ancho porcentual.
            Dim x As Integer = margenX
            ' y and h come from the rectangle as left by SETPOS, which may adjust it again.
            Dim y As Integer = abActual.rc.Top
            Dim w As Integer = anchoMon - (margenX * 2)
            Dim h As Integer = abActual.rc.Bottom - abActual.rc.Top

            ' Clears MinimumSize so WinForms does not block a height smaller than a previous
            ' minimum.
            Me.MinimumSize = New Size(0, 0)
            SetWindowPos(Me.Handle, IntPtr.Zero, x, y, w, h, 24)
            ' The form's own Width and Height are set too, and the native move is repeated
            ' afterwards, so both the form properties and the window end at x, y, w, h.
            Me.Width = w
            Me.Height = h
            SetWindowPos(Me.Handle, IntPtr.Zero, x, y, w, h, 24)

            Dim rectReal As RECT_AB
            ' Reads back the real window rectangle and repeats the move once if any coordinate
            ' differs.
            If GetWindowRect(Me.Handle, rectReal) Then
                If rectReal.Left <> x OrElse rectReal.Top <> y _
                   OrElse rectReal.Right - rectReal.Left <> w _
                   OrElse rectReal.Bottom - rectReal.Top <> h Then
                    SetWindowPos(Me.Handle, IntPtr.Zero, x, y, w, h, 24)
                End If
            End If

            AplicarTopMost()
            ' Timestamp read by WndProc's 1.5 s debounce.
            ultimoColocado = Environment.TickCount
            Dim nuevo As New Rectangle(x, y, w, h)
            ' Repaints and logs only when the geometry actually changed, so repeated placements at
            ' the same spot leave the log unchanged. A log line looks like "14:05:09  BARRA Abajo
            ' -> 192,1004 1536x36".
            If nuevo <> ultimoRect Then
                ultimoRect = nuevo
                If panelBarra IsNot Nothing Then
                    panelBarra.Invalidate()
                    panelBarra.Update()
                End If
                'registro simple: la geometría real en la que quedó la barra
                Try
                    File.AppendAllText(rutaLog, _
                        DateTime.Now.ToString("HH:mm:ss") & "  BARRA " & ubicacion & " -> " & _
                        x & "," & y & " " & w & "x" & h & Environment.NewLine)
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ABM_REMOVE releases the reserved strip. The flag is cleared even if the call throws, so
    ''' IniciarAppBar can register again later.
    ''' </summary>
    Private Sub QuitarAppBar()
        If Not appBarRegistrada Then Return
        Try
            Dim ab As APPBARDATA = DatosAppBar()
            SHAppBarMessage(ABM_REMOVE, ab)
        Catch ex As Exception
        End Try
        appBarRegistrada = False
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Try
            'DPI por monitor: evita que Windows escale la ventana y asi se coloca pixel-perfect.
            SetProcessDpiAwarenessContext(New IntPtr(DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2))
        Catch ex As Exception
        End Try
    End Sub

    'Capturar cambios de pantalla/resolucion/DPI y los mensajes de la API AppBar para reacomodar la barra.
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' ABN_POSCHANGED triggers placement only if more than 1500 ms have passed since the last
        ' one. With a placement at tick 10000, a notification at 10800 is ignored and one at 11600
        ' re-places the bar.
        If m.Msg = WM_APPBAR Then
            Try
                'wParam = 1 (ABN_POSCHANGED): cambió el espacio de trabajo.
                'Anti-bucle: si acabamos de posicionar hace menos de 1.5s, ignoramos
                'el rebote para que no se mueva ni una vez más.
                If m.WParam.ToInt32() = ABN_POSCHANGED Then
                    Dim ahora As Long = Environment.TickCount
                    If ahora - ultimoColocado > 1500 Then
                        ultimoColocado = ahora
                        ColocarAppBar()
                    End If
                End If
            Catch ex As Exception
            End Try
        ElseIf m.Msg = WM_DISPLAYCHANGE OrElse m.Msg = WM_SETTINGCHANGE OrElse m.Msg = WM_DPICHANGED Then
            Try
                ' The stamp is set first, so the position notifications caused by this placement
                ' fall inside the 1.5 s window and are ignored.
                ultimoColocado = Environment.TickCount
                ColocarAppBar()
            Catch ex As Exception
            End Try
        End If
        ' Every message, including WM_APPBAR, still reaches the base handler.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Tries three files under ico in order (PNG, GIF, then the icon at 32x32), and the first one
    ''' found wins. If none exists iconoFan stays as it was, and on an exception it becomes Nothing.
    ''' </summary>
    Private Sub CargarIconoFan()
        Try
            'prioridad: PNG (fan_estatico.png)
            Dim pngPath As String = Path.Combine(Application.StartupPath, "ico\fan_estatico.png")
            If File.Exists(pngPath) Then
                Dim img As New Bitmap(pngPath)
                ' Copying into a new Bitmap lets the file-backed image be disposed, releasing the
                ' file lock that GDI+ holds on images loaded from a path.
                iconoFan = New Bitmap(img.Width, img.Height)
                Using gr As Drawing.Graphics = Drawing.Graphics.FromImage(iconoFan)
                    gr.DrawImageUnscaled(img, 0, 0)
                End Using
                img.Dispose()
                Exit Sub
            End If

            'fallback: GIF
            Dim gifPath As String = Path.Combine(Application.StartupPath, "ico\fan.gif")
            If File.Exists(gifPath) Then
                Dim img As New Bitmap(gifPath)
                ' Only the GIF's current frame, the first one after loading, is copied, so the
                ' icon is static.
                iconoFan = New Bitmap(img.Width, img.Height)
                Using gr As Drawing.Graphics = Drawing.Graphics.FromImage(iconoFan)
                    gr.DrawImageUnscaled(img, 0, 0)
                End Using
                img.Dispose()
                Exit Sub
            End If

            'fallback: el icono de la app
            Dim icoPath As String = Path.Combine(Application.StartupPath, "ico\QuadaLin.ico")
            If File.Exists(icoPath) Then
                Using icono As New Icon(icoPath, 32, 32)
                    iconoFan = icono.ToBitmap()
                End Using
            End If
        Catch ex As Exception
            iconoFan = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The Return inside the first Try leaves the whole Sub, so a cooler GIF that fails to load
    ''' also skips loading gifUsuario. An exception in the first block, however, lands in its Catch
    ''' and the second block still runs.
    ''' </summary>
    Private Sub CargarGif()
        ' GIF animado del cooler
        Try
            Dim rutaGifCooler As String = Path.Combine(Application.StartupPath, "ico\fan.gif")
            gifCooler = New GifAnimado(rutaGifCooler)
            If gifCooler Is Nothing OrElse Not gifCooler.Cargado Then
                gifCooler = Nothing
                Return
            End If
            timerGif = New Timer
            ' Every 120 ms, about 8 times a second, ActualizarGif invalidates panelBarra.
            timerGif.Interval = 120
            AddHandler timerGif.Tick, AddressOf ActualizarGif
            timerGif.Start()
        Catch ex As Exception
            gifCooler = Nothing
        End Try

        ' GIF que se mostrará si hay usuario conectado
        Try
            Dim rutaGifUsuario As String = Path.Combine(Application.StartupPath, "ico\wifi_conectado.gif")
            gifUsuario = New GifAnimado(rutaGifUsuario)
            If gifUsuario Is Nothing OrElse Not gifUsuario.Cargado Then
                gifUsuario = Nothing
            End If
        Catch ex As Exception
            gifUsuario = Nothing
        End Try
    End Sub

    ' Tick de timerGif: se repinta la barra para que avance el GIF del cooler.
    Private Sub ActualizarGif(sender As Object, e As EventArgs)
        panelBarra.Invalidate()
    End Sub

    ' Al cambiar de tamaño la ventana o el panel, las esquinas redondeadas siguen y se repinta.
    Private Sub AlRedimensionarVentana(sender As Object, e As EventArgs)
        ' The corner shape is recomputed for the new size before the repaint.
        AplicarEsquinasRedondeadas()
        panelBarra.Invalidate()
    End Sub

    Private Sub AlRedimensionarPanel(sender As Object, e As EventArgs)
        ' A panel resize goes through the same path as a window resize.
        AlRedimensionarVentana(sender, e)
    End Sub

    Private Sub ActualizarIp()
        Try
            Dim ip As String = ""
            For Each red In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If red.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso _
                   red.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback Then
                    For Each direccion In red.GetIPProperties().UnicastAddresses
                        If direccion.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            Dim s As String = direccion.Address.ToString()
                            If s.StartsWith("169.254.") Then Continue For
                            If s.StartsWith("192.168.") OrElse s.StartsWith("10.") OrElse s.StartsWith("172.") Then
                                ip = s
                            ElseIf ip.Length = 0 Then
                                ip = s
                            End If
                        End If
                    Next
                End If
            Next
            ' With no match ip stays empty. The panel is invalidated only when the text changes.
            If ip <> textoIp Then
                textoIp = ip
                panelBarra.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds each displayed value, compares it with its cached field, and invalidates only on a
    ''' difference. Several Invalidate calls in one tick merge into a single repaint.
    ''' </summary>
    Private Sub ActualizarReloj(ByVal sender As Object, ByVal e As EventArgs)
        Try
            'la barra se repinta SOLO si cambia lo que se muestra
            Dim hora As String = "Hs " & DateTime.Now.ToString("HH:mm")

            Dim usuario As String = ""
            If cliente IsNot Nothing AndAlso cliente.Email <> "" Then
                usuario = "Uss: " & cliente.Email
                ' The 24-character cut includes the "Uss: " prefix, leaving 19 characters of the
                ' email.
                If usuario.Length > 24 Then usuario = usuario.Substring(0, 24)
            End If
            Dim uColor As Color = If(cliente IsNot Nothing AndAlso cliente.Conectado, COLOR_VERDE, Color.FromArgb(51, 65, 85))
            If uColor <> usuarioColor Then
                usuarioColor = uColor
                panelBarra.Invalidate()
            End If

            'FPS: con el medidor pedido; si PresentMon terminó, Fps es -1 y se ve "FPS -"
            If mostrarFps AndAlso medidorFps IsNot Nothing Then
                Dim fps As Double = medidorFps.Fps
                Dim txt As String
                ' A negative reading shows "FPS -". Otherwise the value is rounded, so 59.6 shows
                ' "FPS 60".
                If fps < 0 Then txt = "FPS -" Else txt = "FPS " & Math.Round(fps).ToString("0")
                ' When FPS display is off or no meter exists, textoFps and fpsColor keep their
                ' last values.
                Dim col As Color = MedidorFps.ColorPorFps(fps)
                If txt <> textoFps Then
                    textoFps = txt
                    panelBarra.Invalidate()
                End If
                If col <> fpsColor Then
                    fpsColor = col
                    panelBarra.Invalidate()
                End If
            End If

            If usuario <> textoUsuario Then
                textoUsuario = usuario
                panelBarra.Invalidate()
            End If
            If hora <> textoHora Then
                textoHora = hora
                panelBarra.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub IniciarServidorHttp()
        Try
            ' A new server is built only when none exists or the current one is inactive, so calls
            ' made while it is active do nothing. All four callbacks are attached before Iniciar.
            If servidorHttp Is Nothing OrElse Not servidorHttp.Activo Then
                servidorHttp = New ServidorHttpSensores(PUERTO_HTTP)
                servidorHttp.ObtenerNombre = AddressOf ObtenerNombrePc
                servidorHttp.ObtenerDatos = AddressOf ObtenerJsonSensores
                servidorHttp.AlPedirBeep = AddressOf PedirAlarmaEnUi
                servidorHttp.AlPedirApagado = AddressOf PedirApagadoEnUi
                If servidorHttp.Iniciar() Then
                    RegistrarEvento("HTTP escuchando en puerto " & PUERTO_HTTP)
                Else
                    RegistrarEvento("ERROR: no se pudo abrir el puerto " & PUERTO_HTTP)
                End If
            End If
        Catch ex As Exception
            RegistrarEvento("ERROR servidor HTTP: " & ex.Message)
        End Try
    End Sub

    ' Pinta el fondo con borde redondeado y relieve 3D.
    Private Sub DibujarFondo3D(ByVal g As Drawing.Graphics, ByVal ancho As Integer, ByVal alto As Integer)
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim r As Integer = CInt(Math.Min(14, Math.Min(ancho, alto) / 2))

            g.Clear(COLOR_FONDO)
            Using camino As New Drawing2D.GraphicsPath
                camino.AddArc(0, 0, r * 2, r * 2, 180, 90)
                camino.AddArc(ancho - r * 2 - 1, 0, r * 2, r * 2, 270, 90)
                camino.AddArc(ancho - r * 2 - 1, alto - r * 2 - 1, r * 2, r * 2, 0, 90)
                camino.AddArc(0, alto - r * 2 - 1, r * 2, r * 2, 90, 90)
                camino.CloseFigure()

                ' The caller's clip is saved and restored in Finally, so it survives a drawing
                ' failure. The outline is drawn afterwards, outside the clip, so its full pen
                ' width shows.
                Dim clipAnt As Drawing.Region = g.Clip
                g.SetClip(camino)
                Try
                    Dim arriba As Color = Aclarar(colorBarra, 26)
                    Dim abajo As Color = Oscurecer(colorBarra, 30)
                    ' Math.Max(1, …) is there because LinearGradientBrush throws on a zero-width
                    ' or zero-height rectangle.
                    Dim rect As New Rectangle(0, 0, Math.Max(1, ancho), Math.Max(1, alto))
                    Using grad As New Drawing2D.LinearGradientBrush(rect, arriba, abajo, Drawing2D.LinearGradientMode.Vertical)
                        g.FillRectangle(grad, 0, 0, ancho, alto)
                    End Using

                    Using penLuz As New Pen(Aclarar(colorBarra, 70), 1)
                        ' Two light lines along the top and two dark lines along the bottom,
                        ' between the corner arcs, give the raised look.
                        g.DrawLine(penLuz, r, 0, ancho - r, 0)
                        g.DrawLine(penLuz, r, 1, ancho - r, 1)
                    End Using
                    Using penSombra As New Pen(Oscurecer(colorBarra, 75), 1)
                        g.DrawLine(penSombra, r, alto - 1, ancho - r, alto - 1)
                        g.DrawLine(penSombra, r, alto - 2, ancho - r, alto - 2)
                    End Using
                Finally
                    g.Clip = clipAnt
                End Try

                Using penBorde As New Pen(Aclarar(colorBarra, 60), 1.4F)
                    g.DrawPath(penBorde, camino)
                End Using
                Using penSombra2 As New Pen(Oscurecer(colorBarra, 70), 1)
                    Using caminoSombra As New Drawing2D.GraphicsPath
                        ' The shadow outline is the same shape shifted 1 px inward at the top and
                        ' left and 1 px up at the bottom.
                        caminoSombra.AddArc(1, 1, r * 2, r * 2, 180, 90)
                        caminoSombra.AddArc(ancho - r * 2 - 1, 1, r * 2, r * 2, 270, 90)
                        caminoSombra.AddArc(ancho - r * 2 - 1, alto - r * 2 - 2, r * 2, r * 2, 0, 90)
                        caminoSombra.AddArc(1, alto - r * 2 - 2, r * 2, r * 2, 90, 90)
                        caminoSombra.CloseFigure()
                        g.DrawPath(penSombra2, caminoSombra)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' If any drawing step fails, the bar is painted as a flat colorBarra.
            g.Clear(colorBarra)
        End Try
    End Sub

    ' Aclara u oscurece un color en la cantidad indicada.
    Private Function Aclarar(ByVal c As Color, ByVal pct As Integer) As Color
        ' pct is an absolute step added to each channel, not a percentage, and the result is
        ' clamped at 255 with alpha kept: R=240 with pct 26 gives 255.
        Return Color.FromArgb(c.A, Math.Min(255, c.R + pct), Math.Min(255, c.G + pct), Math.Min(255, c.B + pct))
    End Function
    Private Function Oscurecer(ByVal c As Color, ByVal pct As Integer) As Color
        ' Subtracts the same step from each channel with a floor of 0, so R=20 with pct 30 gives
        ' 0.
        Return Color.FromArgb(c.A, Math.Max(0, c.R - pct), Math.Max(0, c.G - pct), Math.Max(0, c.B - pct))
    End Function

End Class
