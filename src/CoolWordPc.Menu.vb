Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class CoolWordPc
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs at most once per 24 hours. It shows the dialog only once per run, because
    ''' actualizacionAvisada is never cleared here. It also needs an active server client.
    ''' </summary>
    Private Sub ChequearActualizacionSilenciosa()
        Try
            If actualizacionAvisada Then Exit Sub
            If cliente Is Nothing OrElse Not cliente.Activo Then Exit Sub

            If (DateTime.Now - ultimaVerificacion).TotalHours < 24 Then Exit Sub ' intervalo: 24h

            ' The timestamp is updated before the request, so a failed or empty check also waits
            ' the full 24 hours before trying again.
            ultimaVerificacion = DateTime.Now
            Dim datos = ObtenerVersionDisponible()
            If datos Is Nothing OrElse Not datos.ContainsKey("version") Then Exit Sub

            Dim nuevaVersion As String = datos("version").ToString()
            ' A result of 0 or less means the installed version is equal or newer. A version
            ' string that cannot be parsed also returns 0, so it is treated as up to date.
            If EsVersionMayor(VERSION_APP, nuevaVersion) <= 0 Then Exit Sub ' ya está actualizado

            ' The flag is set before the dialog is shown, so declining the download does not bring
            ' the prompt back in the same run.
            actualizacionAvisada = True

            Dim notas As String = ""
            If datos.ContainsKey("notas") Then notas = datos("notas").ToString()

            MostrarDialogoActualizacion(VERSION_APP, nuevaVersion, notas, datos)

        Catch ex As Exception
            RegistrarEvento("Auto-update error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog opens on the current bar color. Only OK repaints the bar and writes the
    ''' configuration, and Cancel leaves both untouched.
    ''' </summary>
    Private Sub ElegirColor(sender As Object, e As EventArgs)
        Using dlg As New ColorDialog()
            dlg.Color = colorBarra
            dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                colorBarra = dlg.Color
                panelBarra.BackColor = colorBarra
                panelBarra.Invalidate()
                GuardarConfig()
            End If
        End Using
    End Sub

    ' ================================= CUENTA DEL SERVIDOR =================================

    Private Sub AbrirCuentaServidor(sender As Object, e As EventArgs)
        Try
            Dim emailGuardado As String = ""
            Dim passGuardado As String = ""
            If File.Exists(rutaCredenciales) Then
                ' línea 1 = email, línea 2 = clave
                Try
                    Dim datos() As String = File.ReadAllLines(rutaCredenciales)
                    If datos.Length >= 2 Then
                        emailGuardado = datos(0).Trim()
                        passGuardado = DescifrarClave(datos(1).Trim())
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Abrir el login del servidor
            Using login As New FormLoginServidor(emailGuardado, passGuardado)
                ' Credentials are written only when the dialog returns OK and reports a
                ' connection. Cancelling keeps the previous account and client as they were.
                If login.ShowDialog(Me) = DialogResult.OK AndAlso login.Conectado Then
                    ' Guardamos la cuenta
                    File.WriteAllText(rutaCredenciales, login.Email & vbCrLf & CifrarClave(login.Password))
                    RegistrarEvento("SERVIDOR: cuenta actualizada (" & login.Email & ")")

                    ' Crear cliente al servidor Apps (el de la cuenta anterior deja de consultar)
                    If cliente IsNot Nothing Then cliente.Detener()
                    cliente = New ClienteServidor()
                    ' The remote shutdown and alarm callbacks are attached before login, so they
                    ' are in place as soon as the client starts talking to the server.
                    cliente.AlPedirApagado = AddressOf ApagadoRemoto
                    cliente.AlPedirBeep = AddressOf AlarmaRemota

                    ' Inicio de sesión y luego registramos esta PC con su nombre.
                    Dim errL As String = ""
                    If cliente.IniciarSesion(login.Email, login.Password, errL) Then
                        Dim errR As String = ""
                        ' Linking registers this PC under nombrePc with the app version. Only
                        ' after a successful link does automatic sending start. If linking fails,
                        ' the client stays logged in but sends nothing.
                        If cliente.VincularPc(nombrePc, "", VERSION_APP, errR) Then
                            Me.RegistrarEvento("SERVIDOR: PC vinculada (id=" & cliente.PcId.ToString & ")")
                            ' Arranca el envío automático
                            cliente.IniciarEnvioAutomatico(Nothing)
                            MessageBox.Show("Cuenta conectada." & Environment.NewLine & "Esta PC enviará sus temperaturas al celular.", NOMBRE_REGISTRO, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            MessageBox.Show("Login OK pero no se pudo vincular la PC:" & Environment.NewLine & errR, NOMBRE_REGISTRO, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Else
                        RegistrarEvento("SERVIDOR login: " & errL)
                        ' After a failed login the field is cleared, so the update and statistics
                        ' checks that test for Nothing treat the app as disconnected.
                        cliente = Nothing
                        MessageBox.Show("No se pudo conectar:" & Environment.NewLine & errL, NOMBRE_REGISTRO, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End Using
        Catch ex As Exception
            RegistrarEvento("SERVIDOR cuenta: " & ex.Message)
        End Try
    End Sub

    Private Sub AbrirOpciones(sender As Object, e As EventArgs)
        ' Pausamos los timers (el GIF + el TopMost) mientras está abierto el cuadro.
        If timerTopMost IsNot Nothing Then timerTopMost.Stop()
        If timerGif IsNot Nothing Then timerGif.Stop()

        ' El alto que muestra el cuadro (0 = automático se ve como 30); solo si cambia se aplica.
        Dim alturaMostrada As Integer = If(alturaPersonalizada >= 22, alturaPersonalizada, 30)
        ' The interval is passed in whole seconds with a minimum of 1. 2000 ms gives 2, and 500 ms
        ' gives 1.
        Using dlg As New FormOpciones(Me.TopMost, CInt(Math.Max(1, timerSensores.Interval / 1000)), ubicacion, mostrarReloj, mostrarIp, mostrarFan, mostrarFecha, AutoarranqueActivo(), nombrePc, alturaMostrada, anchoPorcentaje, soloBandeja, mostrarFps)
            If dlg.ShowDialog(Me) = DialogResult.OK Then

                ' frecuencia
                timerSensores.Interval = dlg.Segundos * 1000
                ' secciones
                mostrarReloj = dlg.VerReloj
                mostrarIp = dlg.VerIp
                mostrarFan = dlg.VerFan
                mostrarFecha = dlg.VerFecha

                ' Each setting is applied to the running bar first. GuardarConfig at the end
                ' writes all of them in one go.
                ConfigurarAutoarranque(dlg.IniciarConWindows)
                iniciarSoloBandeja = dlg.IniciarSoloBandeja
                MinimizarAlCerrar = dlg.MinimizarAlCerrar

                ' Medidor de FPS (presentmon.exe por juego).
                If dlg.VerFps <> mostrarFps Then
                    AplicarFps(dlg.VerFps)
                End If

                ' Solo bandeja: se aplica al vuelo sin reiniciar la app.
                If dlg.IniciarSoloBandeja Then
                    AplicarModoSoloBandeja(True)
                    RegistrarEvento("BARRA ocultada (solo bandeja)")
                Else
                    AplicarModoSoloBandeja(False)
                End If

                ' Alto personalizado (lo que el usuario eligió, en px lógicos/96).
                If dlg.AlturaBarra <> alturaMostrada Then
                    alturaPersonalizada = dlg.AlturaBarra
                    AplicarAlturaPersonalizada()
                End If

                ' Ancho personalizado (% de la pantalla).
                If dlg.AnchoBarra <> anchoPorcentaje Then
                    anchoPorcentaje = dlg.AnchoBarra
                    Try
                        ColocarAppBar()
                        AplicarEsquinasRedondeadas()
                    Catch ex As Exception
                    End Try
                End If
                ' TopMost
                AplicarTopMost()

                ' ubicación de la barra (top / bottom)
                If dlg.Ubicacion <> ubicacion Then
                    ubicacion = dlg.Ubicacion
                    AplicarUbicacion()
                End If
                GuardarConfig()
                panelBarra.Invalidate()
            End If
        End Using

        ' Al cerrar el cuadro, reanudamos los timers que pausamos arriba.
        Try
            If timerGif IsNot Nothing Then timerGif.Start()
            If timerTopMost IsNot Nothing Then timerTopMost.Start()
        Catch ex As Exception
        End Try
    End Sub


    ' Alto personalizado (px lógicos/96) escalado al DPI; la barra se recoloca.
    Private Sub AplicarAlturaPersonalizada()
        Try
            ' The logical height is scaled to the bar's DPI, with 22 physical pixels as the
            ' minimum. 30 at 144 DPI gives 45, and 0 gives 0, which is raised to 22.
            altoBarra = CInt(Math.Round(alturaPersonalizada * DpiBarra() / 96.0))
            If altoBarra < 22 Then altoBarra = 22
            ColocarAppBar()
            AplicarEsquinasRedondeadas()
        Catch ex As Exception
        End Try
    End Sub

    ' La barra se registra de nuevo en su borde (ubicacion) y se coloca.
    Private Sub AplicarUbicacion()
        Try
            ' The bar is unregistered and the flag is reset so that IniciarAppBar registers it
            ' again on the edge now held in ubicacion. ColocarAppBar then positions it there.
            QuitarAppBar()
            appBarRegistrada = False
            IniciarAppBar()
            ColocarAppBar()
        Catch ex As Exception
            Try
                ' Errors are appended straight to the log file with a time stamp, and a failure to
                ' write that file is ignored too.
                File.AppendAllText(rutaLog, DateTime.Now.ToString("HH:mm:ss") & "  ERROR ubicacion: " & ex.Message & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub

    ' ================================= FPS DE JUEGOS ===================================

    Private Sub AplicarFps(activar As Boolean)
        ' Activa o desactiva el medidor de FPS (presentmon.exe por juego).
        Try
            If activar Then
                ' The meter is created the first time it is needed and reused after that.
                ' mostrarFps becomes True only when Iniciar reports success. On failure it is
                ' forced to False and the meter's last error is shown, or a generic text if that
                ' is empty.
                If medidorFps Is Nothing Then medidorFps = New MedidorFps()
                Dim exitoso = medidorFps.Iniciar("")
                If exitoso Then
                    mostrarFps = True
                    RegistrarEvento("FPS: medidor activado")
                Else
                    mostrarFps = False
                    Dim msgError As String = medidorFps.UltimoError
                    If msgError = "" Then msgError = "Error desconocido"
                    MessageBox.Show("No se pudo iniciar PresentMon." & Environment.NewLine & msgError & Environment.NewLine & Environment.NewLine & "Verifica que PresentMon.exe este junto a QuadaLin.exe.", "FPS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Else
                If medidorFps IsNot Nothing Then medidorFps.Detener()
                mostrarFps = False
                ' The FPS text is cleared so that the repaint below no longer draws the last
                ' reading.
                textoFps = ""
                RegistrarEvento("FPS: medidor desactivado")
            End If
            panelBarra.Invalidate()
        Catch ex As Exception
            RegistrarEvento("FPS error: " & ex.Message)
        End Try
    End Sub

    ' ================================= AUTO-UPDATE SILENCIOSO ===================================

    Private Function ObtenerVersionDisponible() As Dictionary(Of String, Object)
        ' Consulta el version.json del servidor silenciosamente (sin mostrar nada al usuario).
        ' Devuelve el diccionario o Nothing si falla.
        Try
            ' The URL is the server base joined with the relative path of the version file.
            ' Connect and read timeouts are both 8 seconds, so a slow server cannot stall the
            ' caller for long.
            Dim url As String = ClienteServidor.URL_SERVIDOR & VERSION_JSON_URL
            Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            req.Timeout = 8000
            req.ReadWriteTimeout = 8000
            req.Headers.Add("ngrok-skip-browser-warning", "true")

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Dim json As String = reader.ReadToEnd()
                    Dim ser As New JavaScriptSerializer()
                    ' The JSON object becomes a dictionary of string keys. Nested objects come
                    ' back as nested dictionaries, which MostrarDialogoActualizacion relies on.
                    ' Any network or parse error is logged and returns Nothing.
                    Return ser.Deserialize(Of Dictionary(Of String, Object))(json)
                End Using
            End Using
        Catch ex As Exception
            RegistrarEvento("Update check error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function EsVersionMayor(actual As String, nueva As String) As Integer
        ' Devuelve >0 si nueva > actual, 0 si igual, <0 si actual > nueva
        Try
            Dim partesActual = actual.Split("."c)
            Dim partesNueva = nueva.Split("."c)

            ' Missing parts count as 0 and parts are compared as numbers, not text. "1.2" against
            ' "1.10" compares 2 with 10 and returns 1, and "1.2" against "1.2.0" returns 0.
            Dim count = Math.Max(partesActual.Length, partesNueva.Length)
            For i As Integer = 0 To count - 1
                Dim a = If(i < partesActual.Length, Integer.Parse(partesActual(i)), 0)
                Dim b = If(i < partesNueva.Length, Integer.Parse(partesNueva(i)), 0)
                If a <> b Then Return b.CompareTo(a)
            Next
            Return 0
        Catch
            Return 0
        End Try
    End Function

    Private Sub BuscarActualizaciones(sender As Object, e As EventArgs)
        ' Acción manual del menú: consulta el servidor y muestra el diálogo de actualización.
        Try
            ' This manual check tests Conectado, while the silent check tests Activo. Unlike the
            ' silent check, it ignores the 24-hour interval and actualizacionAvisada.
            If cliente Is Nothing OrElse Not cliente.Conectado Then
                MessageBox.Show("No hay conexion con el servidor." & Environment.NewLine & "No se puede verificar actualizaciones.", "Actualizaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim datos = ObtenerVersionDisponible()
            If datos Is Nothing OrElse Not datos.ContainsKey("version") Then
                MessageBox.Show("No se pudo consultar el servidor de actualizaciones.", "Actualizaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim nuevaVersion As String = datos("version").ToString()
            Dim notas As String = If(datos.ContainsKey("notas"), datos("notas").ToString(), "")

            ' A result of 0 or less, including the 0 returned for unparsable versions, shows the
            ' "up to date" message with both version strings.
            Dim comp As Integer = EsVersionMayor(VERSION_APP, nuevaVersion)
            If comp <= 0 Then
                MessageBox.Show("Estas actualizado." & Environment.NewLine & Environment.NewLine & "Version instalada: " & VERSION_APP & Environment.NewLine & "Version disponible: " & nuevaVersion, "Actualizaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            MostrarDialogoActualizacion(VERSION_APP, nuevaVersion, notas, datos)

        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Actualizaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarDialogoActualizacion(vActual As String, vNueva As String, notas As String, datos As Dictionary(Of String, Object))
        Dim url As String = ""
        Try
            ' The download URL is read from the path archivos → barra → url and joined to the
            ' server base. A missing "archivos" key throws and is swallowed, which leaves the URL
            ' empty.
            Dim archivos = TryCast(datos("archivos"), Dictionary(Of String, Object))
            If archivos IsNot Nothing Then
                Dim barra = TryCast(archivos("barra"), Dictionary(Of String, Object))
                If barra IsNot Nothing AndAlso barra.ContainsKey("url") Then
                    url = ClienteServidor.URL_SERVIDOR & barra("url").ToString()
                End If
            End If
        Catch
        End Try

        Dim msg As String = "Version instalada: " & vActual & Environment.NewLine & "Version disponible: " & vNueva & Environment.NewLine
        If notas <> "" Then msg &= Environment.NewLine & notas
        msg &= Environment.NewLine & Environment.NewLine & "Descargar ahora?"

        Dim r As DialogResult = MessageBox.Show(msg, "Actualizacion disponible", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
        ' Answering Yes with no URL closes the dialog and does nothing else. Otherwise the URL is
        ' opened through the shell, which normally means the default browser.
        If r = DialogResult.Yes AndAlso url <> "" Then
            Try
                Dim psi As New ProcessStartInfo(url)
                psi.UseShellExecute = True
                Process.Start(psi)
            Catch ex As Exception
                MessageBox.Show("No se pudo abrir el navegador: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub MostrarEstadisticas(sender As Object, e As EventArgs)
        ' Abre el panel de historial leyendo del server.
        ' El server es el dueño de toda la data; la app solo consulta y muestra.
        Try
            If cliente Is Nothing OrElse Not cliente.Conectado Then
                MessageBox.Show("No hay conexión con el servidor." & Environment.NewLine & "Las estadísticas necesitan el servidor activo.", "Estadísticas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The summary is fetched before the form opens. The client is also handed to the form,
            ' so it can make its own queries while it is open.
            Dim resumen As Dictionary(Of String, Object) = cliente.ObtenerResumen()
            Using formEst As New FormEstadisticas(resumen, nombrePc, cliente)
                IconosApp.AplicarIcono(formEst)
                formEst.ShowDialog(Me)
            End Using

        Catch ex As Exception
            MessageBox.Show("Error al abrir estadísticas: " & ex.Message, "Estadísticas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Sub MostrarCreditos(sender As Object, e As EventArgs)
        ' The dialog is built entirely in code, with fixed pixel positions inside a 520x480 client
        ' area. The Using disposes the form and its controls when it closes.
        Using f As New Form()
            f.Text = "Créditos"
            With f
                .ClientSize = New Size(520, 480)
                .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
                .StartPosition = FormStartPosition.Manual
                .MaximizeBox = False
                .MinimizeBox = False
                .ShowInTaskbar = False
                .BackColor = COLOR_FONDO
                .ForeColor = COLOR_TEXTO
                .Font = New Font("Segoe UI", 9.0!)
            End With

            ' Logo (pelnevo_logo.png)
            Dim logo As New PictureBox()
            With logo
                .Size = New Size(64, 64)
                .Location = New Point(28, 24)
                .SizeMode = PictureBoxSizeMode.Zoom
                .BackColor = Color.Transparent
            End With
            ' The logo comes from the ico folder beside the executable, or from the app icon when
            ' that file is missing or fails to load. If the icon fails as well, the logo is left
            ' empty.
            Try
                Dim appDir As String = Application.StartupPath
                Dim rutaLogo As String = Path.Combine(appDir, "ico\pelnevo_logo.png")
                If File.Exists(rutaLogo) Then
                    logo.Image = Image.FromFile(rutaLogo)
                Else
                    logo.Image = IconosApp.IconoApp().ToBitmap()
                End If
            Catch ex As Exception
                Try
                    logo.Image = IconosApp.IconoApp().ToBitmap()
                Catch
                End Try
            End Try
            f.Controls.Add(logo)

            ' Nombre de la app + versión a la derecha del logo
            Dim lblApp As New Label()
            lblApp.Text = NOMBRE_REGISTRO
            lblApp.Font = New Font("Segoe UI", 17.0!, FontStyle.Bold)
            lblApp.ForeColor = ColorTranslator.FromHtml("#F8FAFC")
            lblApp.AutoSize = True
            lblApp.Location = New Point(108, 28)
            f.Controls.Add(lblApp)

            Dim lblVer As New Label()
            lblVer.Text = VERSION_APP
            lblVer.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
            lblVer.ForeColor = COLOR_AMARILLO
            lblVer.AutoSize = True
            lblVer.Location = New Point(111, 62)
            f.Controls.Add(lblVer)

            ' Línea separadora
            Dim sep As New Panel()
            With sep
                .Location = New Point(28, 106)
                .Size = New Size(464, 1)
                .BackColor = ColorTranslator.FromHtml("#334155")
            End With
            f.Controls.Add(sep)

            ' Créditos
            Dim lblDesarrollado = New Label()
            lblDesarrollado.Text = "Desarrollado por"
            lblDesarrollado.ForeColor = COLOR_SUAVE
            lblDesarrollado.AutoSize = True
            lblDesarrollado.Location = New Point(28, 128)
            f.Controls.Add(lblDesarrollado)

            Dim lblEmpresa = New Label()
            lblEmpresa.Text = "PELNEVO"
            lblEmpresa.Font = New Font("Segoe UI", 13.0!, FontStyle.Bold)
            lblEmpresa.ForeColor = COLOR_CELESTE
            lblEmpresa.AutoSize = True
            lblEmpresa.Location = New Point(28, 150)
            f.Controls.Add(lblEmpresa)

            Dim lblTag = New Label()
            lblTag.Text = "• Desarrollo de software imaginativo •"
            lblTag.Font = New Font("Segoe UI", 7.5F, FontStyle.Bold)
            lblTag.ForeColor = ColorTranslator.FromHtml("#64748B")
            lblTag.AutoSize = True
            lblTag.Location = New Point(28, 178)
            f.Controls.Add(lblTag)

            Dim lblCiudad = New Label()
            lblCiudad.Text = "Ciudad Ejemplo, País Ejemplo"
            lblCiudad.ForeColor = COLOR_TEXTO
            lblCiudad.AutoSize = True
            lblCiudad.Location = New Point(28, 204)
            f.Controls.Add(lblCiudad)

            ' Contacto
            Dim lblContacto = New Label()
            lblContacto.Text = "Contacto"
            lblContacto.ForeColor = COLOR_SUAVE
            lblContacto.AutoSize = True
            lblContacto.Location = New Point(28, 244)
            f.Controls.Add(lblContacto)

            Dim lnkMail = New LinkLabel()
            lnkMail.Text = "contacto@soporte.example"
            lnkMail.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
            lnkMail.LinkColor = COLOR_CELESTE
            lnkMail.ActiveLinkColor = COLOR_AMARILLO
            lnkMail.VisitedLinkColor = COLOR_CELESTE
            lnkMail.LinkBehavior = LinkBehavior.HoverUnderline
            lnkMail.AutoSize = True
            lnkMail.Location = New Point(28, 266)
            AddHandler lnkMail.Click, AddressOf OpcionEnviarMailSoporte_Click
            f.Controls.Add(lnkMail)

            ' Donaciones
            Dim lblDonar = New Label()
            lblDonar.Text = "¿Te resulta útil? Invitame un café"
            lblDonar.ForeColor = COLOR_SUAVE
            lblDonar.AutoSize = True
            lblDonar.Location = New Point(28, 308)
            f.Controls.Add(lblDonar)

            Dim btnPayPal = New Button()
            btnPayPal.Text = "  Donar con PayPal  "
            btnPayPal.Location = New Point(28, 336)
            btnPayPal.Size = New Size(180, 40)
            btnPayPal.BackColor = ColorTranslator.FromHtml("#0070BA")
            btnPayPal.ForeColor = Color.White
            btnPayPal.FlatStyle = FlatStyle.Flat
            btnPayPal.FlatAppearance.BorderSize = 0
            btnPayPal.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
            btnPayPal.Cursor = Cursors.Hand
            AddHandler btnPayPal.Click, AddressOf BotonPayPal_Click
            f.Controls.Add(btnPayPal)

            Dim lnkPal = New LinkLabel()
            lnkPal.Text = "paypal.me/usuarioejemplo"
            lnkPal.LinkColor = COLOR_CELESTE
            lnkPal.ActiveLinkColor = COLOR_AMARILLO
            lnkPal.VisitedLinkColor = COLOR_CELESTE
            lnkPal.LinkBehavior = LinkBehavior.HoverUnderline
            lnkPal.AutoSize = True
            lnkPal.Location = New Point(220, 346)
            AddHandler lnkPal.Click, AddressOf EnlacePayPal_Click
            f.Controls.Add(lnkPal)

            ' MercadoPago
            Dim lnkMP = New LinkLabel()
            lnkMP.Text = "MercadoPago:  alias.ejemplo.mp"
            lnkMP.LinkColor = ColorTranslator.FromHtml("#00B4D8")
            lnkMP.ActiveLinkColor = COLOR_AMARILLO
            lnkMP.VisitedLinkColor = ColorTranslator.FromHtml("#00B4D8")
            lnkMP.LinkBehavior = LinkBehavior.HoverUnderline
            lnkMP.AutoSize = True
            lnkMP.Location = New Point(28, 382)
            AddHandler lnkMP.Click, AddressOf OpcionMercadoPago_Click
            f.Controls.Add(lnkMP)

            Dim lblHint = New Label()
            lblHint.Text = "(tocá para copiar el alias)"
            lblHint.ForeColor = ColorTranslator.FromHtml("#64748B")
            lblHint.Font = New Font("Segoe UI", 7.0!, FontStyle.Italic)
            lblHint.AutoSize = True
            lblHint.Location = New Point(28, 402)
            f.Controls.Add(lblHint)

            ' Botón Cerrar
            Dim btnCerrar = New Button()
            btnCerrar.Text = "Cerrar"
            btnCerrar.Location = New Point(390, 420)
            btnCerrar.Size = New Size(100, 36)
            btnCerrar.BackColor = ColorTranslator.FromHtml("#1E293B")
            btnCerrar.ForeColor = COLOR_TEXTO
            btnCerrar.FlatStyle = FlatStyle.Flat
            btnCerrar.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#334155")
            btnCerrar.DialogResult = System.Windows.Forms.DialogResult.OK
            f.Controls.Add(btnCerrar)

            ' The same button is both the accept and the cancel button, so Enter and Esc both
            ' close the dialog.
            f.AcceptButton = btnCerrar
            f.CancelButton = btnCerrar

            IconosApp.AplicarIcono(f)
            UtilForm.CentrarEnPantalla(f)
            f.ShowDialog()
            ' La imagen del logo no se libera con el PictureBox: se libera aquí (y el archivo queda libre).
            If logo.Image IsNot Nothing Then logo.Image.Dispose()
        End Using
    End Sub

    Private Sub SalirPrograma(sender As Object, e As EventArgs)
        ' liberar FPS antes de cerrar
        Try
            ' The FPS meter is stopped and disposed before the form closes, and the field is
            ' cleared. Errors here are ignored so that Close is always reached.
            If medidorFps IsNot Nothing Then
                medidorFps.Detener()
                medidorFps.Dispose()
                medidorFps = Nothing
            End If
        Catch
        End Try
        Me.Close()
    End Sub

End Class
