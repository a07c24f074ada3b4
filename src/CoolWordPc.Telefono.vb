Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports LibreHardwareMonitor.Hardware

Partial Public Class CoolWordPc
    Inherits Form

    ' ==========================================================================
    '   PUENTE WIFI con la app del teléfono.
    '   El PC anuncia su IP por UDP (5056) y se conecta por TCP al teléfono
    '   (puerto 5058) para enviarle temperaturas en JSON y recibir comandos.
    ' ==========================================================================

    ' ---------- WIFI: servidor y conexión ----------

    ' Bucle del servidor TCP: envía una línea JSON a cada cliente que se conecta
    Private Sub BucleServidor()
        ' Each accepted client gets one JSON line with the current readings and is closed right
        ' away by the Using block; an IOException only loses that client, while any other error,
        ' such as the listener being stopped, ends the loop.
        Do
            Try
                Using c As TcpClient = servidor.AcceptTcpClient()
                    Dim ns As NetworkStream = c.GetStream()
                    Dim buf As Byte()
                    buf = Encoding.UTF8.GetBytes(JsonSensores() & vbLf)
                    ns.Write(buf, 0, buf.Length)
                    ns.Flush()
                End Using
            Catch ex As IOException
                ' El cliente se fue mientras se escribía: se sigue atendiendo a los demás.
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    ' --- WIFI: arranque del puente ---
    Private Sub IniciarConexionWifi()
        hiloWifi = New Thread(AddressOf BucleWifi)
        hiloWifi.IsBackground = True
        hiloWifi.Start()
    End Sub

    ''' <summary>
    ''' Runs every two seconds: when not connected it tries the last known phone address and scans
    ''' the network if that fails; once connected it sends the greeting once and then a sensor line
    ''' on each pass.
    ''' </summary>
    Private Sub BucleWifi()
        Do
            Try
                If clienteWifi Is Nothing Then
                    Dim ip = ipTelefono
                    ' The remembered IP is tried first because the scan below can take close to a
                    ' minute; ipTelefono is overwritten by the scan result even when that result
                    ' is Nothing.
                    If ip Is Nothing OrElse Not IntentarConectar(ip) Then
                        ip = BuscarTelefono()
                        ipTelefono = ip
                        If ip IsNot Nothing Then IntentarConectar(ip)
                    End If
                End If

                If clienteWifi IsNot Nothing Then
                    ' CerrarClienteWifi resets presentado, so the greeting from JsonHola is sent
                    ' once per connection, before any sensor line.
                    If Not presentado Then
                        EnviarLinea(JsonHola())
                        presentado = True
                    End If
                    EnviarLinea(JsonSensores())
                End If
            Catch ex As Exception
                ' Any send error drops the connection; the next pass after the two second pause
                ' starts reconnecting.
                CerrarClienteWifi()
            End Try
            Thread.Sleep(2000)
        Loop
    End Sub

    ''' <summary>
    ''' Connects to port 5058 with an 800 ms limit; on success it publishes the client in
    ''' clienteWifi, starts a reader thread for that connection and updates the status label through
    ''' BeginInvoke, since this runs off the UI thread.
    ''' </summary>
    Private Function IntentarConectar(ip As String) As Boolean
        If ip Is Nothing Then Return False
        Dim c As New TcpClient()
        Try
            Dim ar = c.BeginConnect(ip, 5058, Nothing, Nothing)
            ' WaitOne returning False means the attempt is still pending and closing the client
            ' abandons it; a refused connection instead completes the wait and surfaces as an
            ' exception from EndConnect, handled by the Catch.
            If Not ar.AsyncWaitHandle.WaitOne(800) Then
                c.Close()
                Return False
            End If
            c.EndConnect(ar)
            clienteWifi = c
            Dim lector As New Thread(AddressOf LeerDeTelefono)
            lector.IsBackground = True
            lector.Start()
            Me.BeginInvoke(New Action(Sub() lblConexion.Text = "Conectado al teléfono (" & ip & ")"))
            Return True
        Catch ex As Exception
            c.Close()
            Return False
        End Try
    End Function

    ' --- WIFI: lectura de comandos desde el teléfono ---
    Private Sub LeerDeTelefono()
        ' The client is captured once so this reader keeps working on its own connection even if
        ' clienteWifi is later replaced.
        Dim c = clienteWifi
        Try
            If c Is Nothing Then Return
            Dim ns As NetworkStream = c.GetStream()
            Dim buf() As Byte = New Byte(511) {}
            Dim pendiente As String = ""
            Do
                Dim n As Integer
                Try
                    ' Read blocks until data arrives, and zero bytes means the phone closed the
                    ' connection; a read error returns at once, which also skips the close at the
                    ' end of the method.
                    n = ns.Read(buf, 0, buf.Length)
                Catch
                    Return
                End Try
                If n <= 0 Then Exit Do
                ' Bytes accumulate in pendiente and are split on line feeds, so commands cut
                ' across reads stay whole: reading "BE" and then "EP\nFAN" runs BEEP once and
                ' keeps "FAN" for the next read.
                pendiente &= Encoding.UTF8.GetString(buf, 0, n)
                Dim idx As Integer = pendiente.IndexOf(vbLf)
                Do While idx >= 0
                    Dim linea = pendiente.Substring(0, idx).Trim()
                    pendiente = pendiente.Substring(idx + 1)
                    If linea.Length > 0 Then ProcesarComando(linea)
                    idx = pendiente.IndexOf(vbLf)
                Loop
            Loop
        Catch ex As Exception
            RegistrarEvento("WIFI lector excepcion: " & ex.Message)
        End Try
        ' Solo cierra la conexión si sigue siendo la suya (el bucle Wi-Fi puede haber conectado otra).
        If clienteWifi Is c Then CerrarClienteWifi()
    End Sub

    ''' <summary>
    ''' Commands are matched case-insensitively after trimming; exact names are tried first, and
    ''' only FAN100 and BEEP have a fallback that accepts them anywhere inside a longer line.
    ''' </summary>
    Private Sub ProcesarComando(linea As String)
        Dim up = linea.Trim().ToUpperInvariant()

        Select Case up
            Case "FAN100"
                fanPendiente = 100
                RegistrarEvento("FAN: 100% en cola")
            Case "FANAUTO"
                ' -2 is the value stored for automatic mode; both fan commands are only queued in
                ' fanPendiente here, not applied.
                fanPendiente = -2
                RegistrarEvento("FAN: AUTO en cola")
            Case "BEEP"
                ' Se ejecuta en el hilo de la interfaz; si el Form no existe
                ' todavía o está cerrándose, se ignora.
                Try
                    Me.BeginInvoke(New Action(AddressOf SonarAlarma))
                Catch
                End Try
            Case "APAGADO"
                Try
                    Me.BeginInvoke(New Action(AddressOf ApagadoEmergencia))
                Catch
                End Try
            Case "BOTON1"
                Try
                    Me.BeginInvoke(New Action(AddressOf AlternarEstado))
                Catch
                End Try

            Case Else

                ' FAN100 is checked before BEEP, so a line containing both queues the fan change
                ' only; e.g. "CMD FAN100" sets fanPendiente to 100.
                If up.Contains("FAN100") Then
                    fanPendiente = 100
                    RegistrarEvento("FAN: 100% en cola (contiene)")

                ElseIf up.Contains("BEEP") Then
                    Try
                        Me.BeginInvoke(New Action(AddressOf SonarAlarma))
                    Catch
                    End Try
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Runs on the UI thread: the siren plays on a background thread because PlaySync blocks, while
    ''' the red blink uses a UI timer.
    ''' </summary>
    Private Sub SonarAlarma()
        Try
            RegistrarEvento("ALARMA recibida del telefono")

            Dim hilo As New Threading.Thread(AddressOf SonarSirenaSegura)
            hilo.IsBackground = True
            hilo.Start()

            ParpadearAlerta(6)

        Catch ex As Exception
            RegistrarEvento("ERROR alarma: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Plays the Windows alarm sound synchronously, blocking its thread until the sound ends; when
    ''' the file is absent it falls back to a short console beep.
    ''' </summary>
    Private Sub ReproducirSirena()
        Dim rutaWav As String =
            System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.Windows),
                "Media\Alarm01.wav")

        If Not System.IO.File.Exists(rutaWav) Then
            Try
                Console.Beep(1800, 300)
                Threading.Thread.Sleep(150)
            Catch
            End Try
            Return
        End If

        Try
            Using reproductor As New System.Media.SoundPlayer(rutaWav)
                reproductor.PlaySync()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Restarting resets the count, so a new alarm during a running blink starts a full new
    ''' sequence instead of extending the old one; the previous timer is stopped before being
    ''' replaced.
    ''' </summary>
    Private Sub ParpadearAlerta(veces As Integer)
        Try
            If timerAlerta IsNot Nothing Then
                timerAlerta.Stop()
            End If

            contadorAlerta = 0
            totalAlerta = veces * 2
            parpadeoRojo = True

            timerAlerta = New System.Windows.Forms.Timer()
            timerAlerta.Interval = 260

            AddHandler timerAlerta.Tick, AddressOf TimerAlerta_Tick
            timerAlerta.Start()

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Callbacks from the server client arrive off the UI thread; they are marshalled like the
    ''' phone commands, but failures are logged instead of ignored.
    ''' </summary>
    Private Sub AlarmaRemota()
        Try
            Me.BeginInvoke(New Action(AddressOf SonarAlarma))
        Catch ex As Exception
            RegistrarEvento("ALARMA callback: " & ex.Message)
        End Try
    End Sub

    Private Sub ApagadoRemoto()
        Try
            Me.BeginInvoke(New Action(AddressOf ApagadoEmergencia))
        Catch ex As Exception
            RegistrarEvento("APAGAR callback: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Flashes the bar for SEGUNDOS_APAGADO blinks, then asks for confirmation; if anything in this
    ''' path throws, the Catch still attempts the shutdown, so an error alone does not cancel the
    ''' request.
    ''' </summary>
    Private Sub ApagadoEmergencia()
        Try
            RegistrarEvento("APAGADO DE EMERGENCIA solicitado desde el telefono")
            ParpadearAlerta(SEGUNDOS_APAGADO)
            If Not MostrarDialogoApagado() Then
                RegistrarEvento("APAGADO cancelado por el usuario")
                Return
            End If
            EjecutarApagado()
        Catch ex As Exception
            RegistrarEvento("ERROR apagado: " & ex.Message)
            Try
                EjecutarApagado()
            Catch
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Builds a modal countdown dialog in code and returns True only when the countdown reaches
    ''' zero or the user presses the shutdown button; any other close leaves decision at its initial
    ''' False.
    ''' </summary>
    Private Function MostrarDialogoApagado() As Boolean
        Dim decision As Boolean = False
        Dim dlg As New Form()
        dlg.Text = "CoolWordPc - Apagado de emergencia"
        dlg.ClientSize = New Size(440, 210)
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.StartPosition = FormStartPosition.Manual
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.TopMost = True
        dlg.ShowInTaskbar = False
        dlg.BackColor = COLOR_FONDO
        dlg.ForeColor = COLOR_TEXTO
        dlg.Font = New Font("Segoe UI", 9.0F)

        Dim lblTitulo As New Label()
        lblTitulo.Text = "⚠  APAGADO DE EMERGENCIA"
        lblTitulo.Font = New Font("Segoe UI", 13.0F, FontStyle.Bold)
        lblTitulo.ForeColor = COLOR_ROJO
        lblTitulo.AutoSize = True
        lblTitulo.Location = New Point(22, 18)
        dlg.Controls.Add(lblTitulo)

        Dim lblDesc As New Label()
        lblDesc.Text = "El teléfono solicitó apagar el equipo."
        lblDesc.ForeColor = COLOR_TEXTO
        lblDesc.AutoSize = True
        lblDesc.Location = New Point(22, 56)
        dlg.Controls.Add(lblDesc)

        Dim lblAviso As New Label()
        lblAviso.Text = "Se cerrarán todos los programas sin guardar."
        lblAviso.ForeColor = COLOR_SUAVE
        lblAviso.AutoSize = True
        lblAviso.Location = New Point(22, 78)
        dlg.Controls.Add(lblAviso)

        Dim restantes As Integer = SEGUNDOS_APAGADO
        Dim lblCuenta As New Label()
        lblCuenta.Text = "Apagando en " & SEGUNDOS_APAGADO & " segundos…"
        lblCuenta.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        lblCuenta.ForeColor = COLOR_AMARILLO
        lblCuenta.AutoSize = True
        lblCuenta.Location = New Point(22, 108)
        dlg.Controls.Add(lblCuenta)

        Dim timerCuenta As New System.Windows.Forms.Timer()
        timerCuenta.Interval = 1000
        AddHandler timerCuenta.Tick,
            Sub()
                ' With SEGUNDOS_APAGADO at 10, the first nine ticks show 9 down to 1 and the tenth
                ' tick confirms, about ten seconds after Start; ShowDialog's message loop keeps
                ' this UI timer ticking.
                restantes -= 1
                If restantes <= 0 Then
                    timerCuenta.Stop()
                    decision = True
                    dlg.DialogResult = DialogResult.OK
                    dlg.Close()
                Else
                    lblCuenta.Text = "Apagando en " & restantes & " segundos…"
                End If
            End Sub

        Dim btnNow As New Button()
        btnNow.Text = "Apagar ahora"
        btnNow.Location = New Point(78, 148)
        btnNow.Size = New Size(140, 38)
        btnNow.BackColor = COLOR_ROJO
        btnNow.ForeColor = Color.FromArgb(8, 16, 31)
        btnNow.FlatStyle = FlatStyle.Flat
        btnNow.FlatAppearance.BorderSize = 0
        btnNow.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        AddHandler btnNow.Click,
            Sub()
                timerCuenta.Stop()
                decision = True
                dlg.DialogResult = DialogResult.OK
                dlg.Close()
            End Sub
        dlg.Controls.Add(btnNow)

        Dim btnCancel As New Button()
        btnCancel.Text = "Cancelar"
        btnCancel.Location = New Point(228, 148)
        btnCancel.Size = New Size(130, 38)
        btnCancel.BackColor = Color.FromArgb(30, 41, 59)
        btnCancel.ForeColor = COLOR_TEXTO
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(51, 65, 85)
        AddHandler btnCancel.Click,
            Sub()
                timerCuenta.Stop()
                decision = False
                dlg.DialogResult = DialogResult.Cancel
                dlg.Close()
            End Sub
        dlg.Controls.Add(btnCancel)

        ' Stops the countdown on every close path, including the title bar close box, so the timer
        ' cannot set decision after the user has chosen.
        AddHandler dlg.FormClosing,
            Sub()
                timerCuenta.Stop()
            End Sub

        dlg.AcceptButton = btnNow
        dlg.CancelButton = btnCancel
        IconosApp.AplicarIcono(dlg)
        UtilForm.CentrarEnPantalla(dlg)
        timerCuenta.Start()
        dlg.ShowDialog()
        dlg.Dispose()

        Return decision
    End Function


    ''' <summary>
    ''' Saves configuration and removes the app bar before shutdown.exe runs, since /s /f /t 0 shuts
    ''' down at once and forces programs closed without waiting for them.
    ''' </summary>
    Private Sub EjecutarApagado()
        Try
            GuardarConfig()

            QuitarAppBar()

            Dim psi As New ProcessStartInfo("shutdown.exe", "/s /f /t 0")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            Process.Start(psi)

            RegistrarEvento("APAGADO ejecutado")

        Catch ex As Exception
            RegistrarEvento("ERROR al apagar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called from the UI, Wi-Fi, reader and sensor threads; the lock keeps lines from interleaving
    ''' in the file, and any write failure is dropped so logging cannot throw.
    ''' </summary>
    Private Sub RegistrarEvento(texto As String)
        SyncLock bloqueoLog
            Try
                File.AppendAllText(
                    rutaLog,
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") &
                    "  " & texto & Environment.NewLine
                )
            Catch
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Reads clienteWifi once so a concurrent CerrarClienteWifi cannot null it mid-call; write
    ''' errors are not caught here and reach BucleWifi, which closes the connection.
    ''' </summary>
    Private Sub EnviarLinea(texto As String)
        Dim c = clienteWifi
        If c Is Nothing OrElse Not c.Connected Then Return
        Dim datos = Encoding.UTF8.GetBytes(texto & vbLf)
        Dim ns As NetworkStream = c.GetStream()
        ns.Write(datos, 0, datos.Length)
        ns.Flush()
    End Sub

    Private Sub CerrarClienteWifi()
        Try
            If clienteWifi IsNot Nothing Then clienteWifi.Close()
        Catch
        End Try
        ' Cleared even when Close throws, so the next BucleWifi pass sees no connection and
        ' presentado reset for a new greeting.
        clienteWifi = Nothing
        presentado = False
    End Sub

    ' --- WIFI: búsqueda del teléfono en la red local ---
    Private Function BuscarTelefono() As String
        ' Takes the first three octets of the PC's IPv4 as a /24 prefix and probes hosts 1 to 255
        ' in order at up to 200 ms each, so the lowest address answering on 5058 wins and a full
        ' scan can take about 51 seconds.
        Dim miIp = ObtenerIpLocal()
        If miIp Is Nothing Then Return Nothing
        Dim partes = miIp.Split("."c)
        If partes.Length <> 4 Then Return Nothing
        Dim prefijo = partes(0) & "." & partes(1) & "." & partes(2) & "."
        Dim encontrado As String = Nothing
        Dim candado = New Object()

        Try
            Dim hallado As String = Nothing
            For i As Integer = 1 To 255
                Try
                    If EsTelefono(prefijo & i.ToString()) Then
                        SyncLock candado
                            If hallado Is Nothing Then hallado = prefijo & i.ToString()
                        End SyncLock
                    End If
                Catch
                End Try
            Next
            encontrado = hallado
        Catch
        End Try

        Return encontrado
    End Function

    ''' <summary>
    ''' Counts a host as the phone only if a TCP connection to 5058 completes within 200 ms; a
    ''' refused connection also completes the wait but makes EndConnect throw, which returns False.
    ''' </summary>
    Private Function EsTelefono(ip As String) As Boolean
        Dim c As New TcpClient()
        Try
            Dim ar = c.BeginConnect(ip, 5058, Nothing, Nothing)
            If ar.AsyncWaitHandle.WaitOne(200) Then
                c.EndConnect(ar)
                c.Close()
                Return True
            End If
            c.Close()
        Catch
            c.Close()
        End Try
        Return False
    End Function

    ' --- WIFI: regla de firewall para permitir el puerto 5057 ---
    Private Sub AsegurarFirewall()
        Try
            ' Adds an inbound allow rule for TCP 5057 through netsh; both output streams are read
            ' to the end so the child cannot block on a full pipe, and the wait is capped at five
            ' seconds.
            Dim psi As New ProcessStartInfo("netsh",
                "advfirewall firewall add rule name=""CoolWordPc 5057"" dir=in action=allow protocol=TCP localport=5057")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Using p = Process.Start(psi)
                p.StandardOutput.ReadToEnd()
                p.StandardError.ReadToEnd()
                p.WaitForExit(5000)
            End Using
        Catch
        End Try
    End Sub

    ' --- WIFI: anuncio broadcast UDP cada 2 s en la red local ---
    Private Sub IniciarAnuncioRed()
        Dim h As New Thread(AddressOf AnunciarRed)
        h.IsBackground = True
        h.Start()
    End Sub

    Private Sub AnunciarRed()
        ' The address is read once at thread start, so the announcement keeps the old IP if the
        ' network changes.
        Dim miIp = ObtenerIpLocal()
        If String.IsNullOrEmpty(miIp) Then Return

        ' Payload is UTF-8 text with three fields separated by '|': a fixed tag, the PC's IPv4 and
        ' the port 5057.
        Dim paquete As Byte() = Encoding.UTF8.GetBytes("QUADALIN|" & miIp & "|5057")
        Dim destino As New List(Of IPEndPoint)
        ' Sent to the limited broadcast address and, when the IP has four parts, to the /24
        ' directed broadcast, every two seconds for the life of the process.
        destino.Add(New IPEndPoint(IPAddress.Broadcast, 5056))

        Dim partes = miIp.Split("."c)
        If partes.Length = 4 Then
            Try
                destino.Add(New IPEndPoint(IPAddress.Parse(partes(0) & "." & partes(1) & "." & partes(2) & ".255"), 5056))
            Catch
            End Try
        End If

        Try
            Using u As New UdpClient()
                u.EnableBroadcast = True
                Do
                    For Each dst In destino
                        Try
                            u.Send(paquete, paquete.Length, dst)
                        Catch
                        End Try
                    Next
                    Thread.Sleep(2000)
                Loop
            End Using
        Catch
        End Try
    End Sub

    ' --- WIFI: IP LAN del PC (descarta loopback y direcciones 169.254.x) ---
    Private Function ObtenerIpLocal() As String
        ' Returns the first IPv4 found on an up, non-loopback interface in enumeration order,
        ' skipping link-local 169.254 addresses; with several adapters the first listed wins, and
        ' Nothing means no usable address.
        Try
            For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up AndAlso
                   ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    For Each ua As UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                        If ua.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            Dim ip = ua.Address.ToString()
                            If Not ip.StartsWith("169.254.") Then
                                Return ip
                            End If
                        End If
                    Next
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ' --- WIFI: presentación JSON inicial con nombre e info del equipo ---
    Private Function JsonHola() As String
        ' Greeting sent once per phone connection; names pass through EscaparJson and the version
        ' is a fixed string.
        Dim s As New StringBuilder()
        s.Append("{""tipo"":""hola""")
        s.Append(",""nombre"":""" & EscaparJson(nombrePc) & """")
        s.Append(",""equipo"":""" & EscaparJson(Environment.MachineName) & """")
        s.Append(",""version"":""2.0""}")
        Return s.ToString()
    End Function

    ' --- WIFI: datos de sensores en JSON hacia el teléfono ---
    Private Function JsonSensores() As String
        Dim s As New StringBuilder()
        s.Append("{""cpu"":")
        ' Missing readings are NaN and become JSON null; numbers use invariant culture with one
        ' decimal so a comma locale cannot produce "45,5".
        If Double.IsNaN(ultimaCpu) Then s.Append("null") Else s.Append(ultimaCpu.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture))
        s.Append(",""fan"":")
        If ultimoFan < 0 Then s.Append("null") Else s.Append(ultimoFan.ToString(System.Globalization.CultureInfo.InvariantCulture))
        s.Append(",""gpu"":")
        If Double.IsNaN(ultimaGpu) Then s.Append("null") Else s.Append(ultimaGpu.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture))
        s.Append(",""placa1"":")
        If Double.IsNaN(ultimaPlaca1) Then s.Append("null") Else s.Append(ultimaPlaca1.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture))
        s.Append(",""placa3"":")
        If Double.IsNaN(ultimaPlaca3) Then s.Append("null") Else s.Append(ultimaPlaca3.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture))
        s.Append(",""ip"":""" & EscaparJson(textoIp) & """")
        s.Append(",""fanControl"":")
        ' fanControl tells the phone whether any fan control was found at sensor startup; fanGpu
        ' reports whether the separate GPU fan control initialised.
        If controlesFan.Count > 0 Then s.Append("true") Else s.Append("false")
        s.Append(",""fanGpu"":")
        If fanGpuDisponible Then s.Append("true") Else s.Append("false")
        s.Append(",""discos"":[")
        Dim discos As List(Of String()) = Me.discosPares
        ' discosPares must not be Nothing here; each temperature is inserted unquoted as t, so it
        ' must already be valid JSON number text, unlike EnviarLecturaServidor, which sends it as
        ' a string.
        For i = 0 To discos.Count - 1
            If i > 0 Then s.Append(",")
            s.Append("{""n"":""" & EscaparJson(discos(i)(0)) & """,""t"":" & discos(i)(1) & "}")
        Next
        s.Append("]}")
        Return s.ToString()
    End Function

    ' --- WIFI: escapa caracteres inválidos para JSON ---
    Private Function EscaparJson(s As String) As String
        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again; CR, LF and tab become spaces so a value cannot break the
        ' one-line-per-message framing.
        If s Is Nothing Then Return ""
        Dim b As String = "\"
        Dim q As String = """"
        Dim r = s.Replace(b, b & b).Replace(q, b & q)
        r = r.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
        Return r
    End Function

    ' --- ADB: redirige el puerto 5057 del teléfono hacia el PC ---
    Private Sub ConfigurarAdbReverse()
        Try
            ' Maps the device's TCP 5057 back to the PC's 5057 for the device with the given
            ' serial; the call waits at most four seconds.
            Dim psi As New ProcessStartInfo(adbRuta, "-s """ & serial & """ reverse tcp:5057 tcp:5057")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Using p = Process.Start(psi)
                p.WaitForExit(4000)
            End Using
        Catch
        End Try
    End Sub

    ' --- SENSORES: carga los sensores en un hilo de segundo plano ---
    Private Sub IniciarSensores()
        Dim hilo As New Thread(AddressOf CargarSensores)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    ' --- SENSORES: abre la biblioteca de hardware, anota los controles de fan y arranca la lectura ---
    Private Sub CargarSensores()
        ' Opens the hardware library on this background thread and records each fan control as a
        ' name pair and a display string; a failure here is logged and the GPU fan setup below
        ' still runs.
        Try
            Dim equipo As New Computer()
            equipo.Open()
            computadora = equipo
            For Each s As ISensor In ControlesVentilador()
                controlesFan.Add(New String() {s.Hardware.Name, s.Name})
                nombresFan.Add(s.Hardware.Name & " / " & s.Name)
            Next
            RegistrarEvento("SENSORES: " & equipo.Hardware.Length & " dispositivos, " & controlesFan.Count & " controles de fan")
        Catch ex As Exception
            RegistrarEvento("ERROR sensores: " & ex.Message)
        End Try
        ' Control propio del fan de las placas AMD (ADL); sin atiadlxx.dll queda no disponible.
        adl = New ControlFanAdl()
        ' fanGpuDisponible is True only when initialisation succeeds and the control reports
        ' itself available.
        fanGpuDisponible = adl.Inicializar() AndAlso adl.Disponible
        Try
            ' The Forms timer has to be configured and started on the UI thread, so this is
            ' marshalled there; the immediate LeerSensores call fills the readings without waiting
            ' for the first two second tick.
            Me.BeginInvoke(New Action(Sub()
                                          timerSensores.Interval = 2000
                                          AddHandler timerSensores.Tick, AddressOf LeerSensores
                                          timerSensores.Start()
                                          LeerSensores(Nothing, EventArgs.Empty)
                                      End Sub))
        Catch
        End Try
    End Sub

    ' --- SENSORES: todos los controles de fan (con su subhardware) ---
    Private Function ControlesVentilador() As List(Of ISensor)
        Dim lista As New List(Of ISensor)
        For Each hw As IHardware In computadora.Hardware
            ' Each hardware item is examined together with its subhardware, so controls exposed by
            ' nested devices are included; only Control sensors with a non-null Control object
            ' qualify.
            For Each h As IHardware In New IHardware() {hw}.Concat(hw.SubHardware)
                For Each s As ISensor In h.Sensors
                    If s.SensorType = SensorType.Control AndAlso s.Control IsNot Nothing Then lista.Add(s)
                Next
            Next
        Next
        Return lista
    End Function

    ' --- FAN: fija todos los controles al porcentaje (negativo = automático); devuelve cuántos lo tomaron ---
    Private Function AplicarVentilador(porcentaje As Integer) As Integer
        Dim n As Integer = 0
        For Each s As ISensor In ControlesVentilador()
            Try
                If porcentaje < 0 Then s.Control.SetDefault() Else s.Control.SetSoftware(porcentaje)
                n += 1
            Catch ex As Exception
                RegistrarEvento("FAN error en " & s.Name & ": " & ex.Message)
            End Try
        Next
        Return n
    End Function

    Private Sub RestaurarVentiladorAuto()
        AplicarVentilador(-1)
    End Sub

End Class
