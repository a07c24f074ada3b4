' Reads hardware sensors through LibreHardwareMonitor each time LeerSensores runs. It reduces them
' to one CPU, GPU, board, disk and fan figure, which become the texts and colours the bar paints,
' a throttled report to the server and a periodic log line. A queued fan percentage is applied at
' the start of that same call, before any sensor is read. Separately, the code finds adb.exe and a
' ready device and keeps an adb logcat child process alive. It flips the on/off state each time a
' line containing BOTON1 arrives. Server credentials are stored with DPAPI and login runs on a
' background thread, while changes to the window go back through BeginInvoke.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.RegularExpressions
Imports LibreHardwareMonitor.Hardware

Partial Public Class CoolWordPc
    Inherits Form

    ' =============================================================================
    '   CoolWordPc  -  cliente Windows (WinForms / .NET Framework 4.x)
    '
    '   Se conecta al teléfono por USB (cable con depuración ADB activada) y lee
    '   en tiempo real las líneas que la app Android imprime bajo el tag "ObsaLix".
    '   También registra en un archivo log de texto cuándo el interruptor se
    '   enciende y cuándo se apaga (y a qué hora fue).
    ' =============================================================================

    Private Sub LeerSensores(sender As Object, e As EventArgs)
        ' Returns quietly until the hardware monitor exists, so a queued fan request is not used
        ' up before sensors can be read.
        If computadora Is Nothing Then Return

        ' Si hay un porcentaje de fan pendiente, se aplica en este mismo hilo.
        If fanPendiente <> -1 Then
            ' fanPendiente uses -1 for nothing queued and -2 for restoring automatic control; any
            ' other value is taken as a percentage.
            Dim pct = fanPendiente

            ' The request is copied and cleared first, so it is applied once; a value queued after
            ' this point waits for the next call.
            fanPendiente = -1
            If pct = -2 Then
                ' Restaurar en automático.
                RestaurarVentiladorAuto()
                ' Además volvemos el control propio de ADL a automático.
                If adl IsNot Nothing AndAlso adl.Disponible Then adl.RestaurarAuto()
                fanAplicado = -1
                RegistrarEvento("FAN: automatico restaurado")
            Else
                ' n counts the controls that took the percentage, and a successful ADL call adds
                ' one, so two controls plus ADL logs as 3.
                Dim n = AplicarVentilador(pct)
                ' También fijamos la velocidad desde el control de ADL.
                If adl IsNot Nothing AndAlso adl.Disponible Then
                    If adl.FijarPorcentaje(pct) Then
                        n += 1
                        RegistrarEvento("ADL fan -> " & pct & "% OK")
                    Else
                        RegistrarEvento("ADL fan error: " & adl.UltimoError)
                    End If
                End If

                ' fanAplicado stays at the percentage so each later pass shows it as "FAN x%";
                ' restoring sets it to -1, and nothing is shown then.
                fanAplicado = pct
                RegistrarEvento("FAN: aplicado al " & pct & "% en " & n & " controles")
            End If
        End If

        ' The whole reading is inside one Try, so a failing step leaves the previous texts in
        ' place and shows the error in the label instead.
        Try
            Dim cpu As Double = Double.NaN
            ' NaN means no reading yet; bestCore and bestGpu hold the priority of the sensor
            ' picked so far, and they start at -1 so even a priority-0 temperature is taken.
            Dim bestCore As Integer = -1
            Dim gpu As Double = Double.NaN
            Dim bestGpu As Integer = -1
            Dim fan As Integer = -1
            Dim placas As New List(Of String())
            Dim discos As New List(Of String())

            For Each hw As IHardware In computadora.Hardware
                ' Each Update has its own Try, so one device that fails does not stop the others
                ' from being read.
                Try : hw.Update() : Catch ex As Exception : End Try
                For Each subHardware As IHardware In hw.SubHardware
                    Try : subHardware.Update() : Catch ex As Exception : End Try
                    For Each s1 As ISensor In subHardware.Sensors
                        If s1.SensorType = SensorType.Fan Then
                            If s1.Value.HasValue Then
                                Dim n = CInt(Math.Round(CDbl(s1.Value.Value)))
                                ' The first fan reading found is kept, but a zero is replaced by
                                ' the first non-zero one: 0 then 1200 gives 1200, while 900 then
                                ' 1200 keeps 900.
                                If fan < 0 OrElse (n > 0 AndAlso fan = 0) Then fan = n
                            End If
                        End If
                    Next
                    ' Board temperatures come only from the sub-hardware of the motherboard,
                    ' stored as a name plus a whole-degree string.
                    If hw.HardwareType = HardwareType.Motherboard Then
                        For Each s2 As ISensor In subHardware.Sensors
                            If s2.SensorType = SensorType.Temperature Then
                                If s2.Value.HasValue Then placas.Add(New String() {s2.Name, CDbl(s2.Value.Value).ToString("0")})
                            End If
                        Next
                    End If
                Next
                For Each s As ISensor In hw.Sensors
                    If s.SensorType = SensorType.Temperature Then
                        If s.Value.HasValue AndAlso hw.HardwareType = HardwareType.Cpu Then
                            Dim nm = s.Name.ToLower()
                            Dim pr = 0
                            ' Package, Tctl or Tdie rank 2, core ranks 1 and anything else 0, and
                            ' only a strictly higher rank replaces the pick: "Core #1" at 55 then
                            ' "CPU Package" at 60 gives 60, and a later "Core #2" cannot replace
                            ' it.
                            If nm.Contains("package") OrElse nm.Contains("tctl") OrElse nm.Contains("tdie") Then
                                pr = 2
                            End If
                            If nm.Contains("core") Then pr = Math.Max(pr, 1)
                            If pr > bestCore Then
                                bestCore = pr
                                cpu = s.Value.Value
                            End If
                        End If
                    End If
                    If s.SensorType = SensorType.Fan Then
                        If s.Value.HasValue AndAlso (hw.HardwareType = HardwareType.GpuAmd OrElse hw.HardwareType = HardwareType.GpuNvidia) Then
                            Dim rpm As Integer = CInt(Math.Round(CDbl(s.Value.Value)))
                            ' rpmGpu is a field and is not cleared per pass, so it keeps the last
                            ' positive GPU fan speed across calls.
                            If rpm > 0 Then rpmGpu = rpm
                        End If
                    End If
                    ' A device's own fan only fills fan when nothing was found yet, GPU fans
                    ' included, so the first reading in traversal order wins.
                    If s.SensorType = SensorType.Fan Then
                        If s.Value.HasValue AndAlso fan < 0 Then
                            fan = CInt(Math.Round(CDbl(s.Value.Value)))
                        End If
                    End If
                Next
                If hw.HardwareType = HardwareType.GpuAmd OrElse hw.HardwareType = HardwareType.GpuNvidia Then
                    For Each s As ISensor In hw.Sensors
                        If s.SensorType = SensorType.Temperature Then
                            If s.Value.HasValue Then
                                Dim nm = s.Name.ToLower()
                                Dim prg = 0
                                ' Core ranks 2 and hot spot ranks 1, with the same rule that the
                                ' first sensor of the highest rank wins; a name containing both
                                ' stays at 2.
                                If nm.Contains("core") Then prg = 2
                                If nm.Contains("hot") Then prg = Math.Max(prg, 1)
                                If prg > bestGpu Then
                                    bestGpu = prg
                                    gpu = s.Value.Value
                                End If
                            End If
                        End If
                    Next
                End If
                ' Every temperature sensor of a drive adds a pair under the drive's name, so a
                ' drive with two sensors appears twice.
                If hw.HardwareType = HardwareType.Storage Then
                    For Each s As ISensor In hw.Sensors
                        If s.SensorType = SensorType.Temperature Then
                            If s.Value.HasValue Then
                                discos.Add(New String() {hw.Name, CDbl(s.Value.Value).ToString("0")})
                            End If
                        End If
                    Next
                End If
            Next

            Dim cpuRes As Double = Double.NaN
            For Each p In placas
                ' A board sensor whose name contains "#3" overrides the CPU value picked above,
                ' and the last such sensor wins: "Temperature #3" at 58 replaces a package reading
                ' of 61.
                If p(0).IndexOf("#3", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Double.TryParse(p(1), cpuRes) Then cpu = cpuRes
            Next

            ' SMART is queried only when LibreHardwareMonitor gave no storage temperature.
            If discos.Count = 0 Then discos = LeerDiscosSMART()
            Dim placa As Double = Double.NaN
            ' placa and disco become the hottest board and disk values, and they are used only to
            ' choose colours.
            For Each p In placas
                Dim vplaca As Double
                If Double.TryParse(p(1), vplaca) Then
                    If Double.IsNaN(placa) OrElse vplaca > placa Then placa = vplaca
                End If
            Next
            Dim disco As Double = Double.NaN
            For Each d In discos
                Dim vdisco As Double
                If Double.TryParse(d(1), vdisco) Then
                    If Double.IsNaN(disco) OrElse vdisco > disco Then disco = vdisco
                End If
            Next

            ' A missing value shows as "—"; the others are rounded to whole degrees with a degree
            ' sign.
            textoCpu = If(Double.IsNaN(cpu), "—", cpu.ToString("0") & "°")
            cpuColor = ColorPorTemp(cpu)
            textoGpu = If(Double.IsNaN(gpu), "—", gpu.ToString("0") & "°")
            gpuColor = ColorPorTemp(gpu)
            If placas.Count = 0 Then
                textoPlaca = "—"
            Else
                Dim partes As New List(Of String)()
                For Each p In placas
                    Dim nro As String = ""
                    ' The label uses the first run of digits in the sensor name, so "Temperature
                    ' #3" at 47 becomes "T3 47°". A name without digits shows only the value, and
                    ' the pieces are joined with two spaces.
                    Dim m As Match = Regex.Match(p(0), "\d+")
                    If m.Success Then nro = m.Value
                    If nro.Length > 0 Then
                        partes.Add("T" & nro & " " & p(1) & "°")
                    Else
                        partes.Add(p(1) & "°")
                    End If
                Next
                textoPlaca = String.Join("  ", partes.ToArray())
            End If
            If discos.Count = 0 Then
                textoDiscos = "—"
            Else
                Dim temps As New List(Of String)()
                For Each d In discos
                    temps.Add(d(1))
                Next
                ' Disk temperatures are joined with one degree sign at the end, for example
                ' "41/38°".
                textoDiscos = String.Join("/", temps.ToArray()) & "°"
            End If
            ' estadoTexto is overwritten only while a fan percentage is applied; otherwise it
            ' keeps what AlternarEstado last set.
            If fanAplicado >= 0 Then estadoTexto = "FAN " & fanAplicado & "%"
            Dim cooler As New List(Of String)()
            If fan >= 0 Then cooler.Add(fan.ToString())
            If rpmGpu >= 0 Then cooler.Add("G" & rpmGpu.ToString())
            ' The general fan speed comes first, then the GPU speed with a G prefix, for example
            ' "850/G1200".
            If cooler.Count = 0 Then textoCooler = "—" Else textoCooler = String.Join("/", cooler.ToArray())

            placaColor = ColorPorTemp(placa)
            discosColor = ColorPorTemp(disco)

            ultimaGpu = gpu
            ' Both are reset every pass, so a board sensor that disappears is reported to the
            ' server as -1 rather than as an old value; the last matching name wins.
            ultimaPlaca1 = Double.NaN
            ultimaPlaca3 = Double.NaN
            For Each p In placas
                Dim vp As Double
                If Double.TryParse(p(1), vp) Then
                    If p(0).IndexOf("#1", StringComparison.OrdinalIgnoreCase) >= 0 Then ultimaPlaca1 = vp
                    If p(0).IndexOf("#3", StringComparison.OrdinalIgnoreCase) >= 0 Then ultimaPlaca3 = vp
                End If
            Next

            ' Invalidate comes after the texts and colours are set, so the repaint uses this
            ' pass's values.
            panelBarra.Invalidate()

            ultimaCpu = cpu
            ultimoFan = fan
            discosPares = discos
            ' lecturas counts passes that got this far, and the log is written on passes 1, 5, 10,
            ' 15 and so on.
            lecturas += 1
            lblSensoresInfo.Text = "Sensores actualizados: " & DateTime.Now.ToString("HH:mm:ss")
            ' EnviarAlServidor limits itself to one report every 10 seconds, so calling it on
            ' every pass is fine.
            EnviarAlServidor(cpu, gpu, fan)
            If lecturas = 1 OrElse lecturas Mod 5 = 0 Then EscribirLogSensores(cpu, fan, discos)
        Catch ex As Exception
            lblSensoresInfo.Text = "Error de sensores: " & ex.Message
        End Try
    End Sub

    ' Envía los sensores actuales al servidor. Solo si hay una sesión activa;
    ' reporta como máximo una vez cada 10 segundos.
    Private Sub EnviarAlServidor(tempCpu As Double, tempGpu As Double, rpm As Integer)
        Try
            If cliente Is Nothing OrElse Not cliente.Activo Then Return
            ' ultimoEnvioServidor starts at DateTime.MinValue, so the first call is never held
            ' back.
            If (DateTime.Now - ultimoEnvioServidor).TotalSeconds < 10 Then Return
            ultimoEnvioServidor = DateTime.Now
            ' -1 marks a missing value in every field sent, and temperatures are rounded to whole
            ' degrees.
            Dim tc As String = If(Double.IsNaN(tempCpu), "-1", tempCpu.ToString("0"))
            Dim tg As String = If(Double.IsNaN(tempGpu), "-1", tempGpu.ToString("0"))
            Dim tp1 As String = If(Double.IsNaN(ultimaPlaca1), "-1", ultimaPlaca1.ToString("0"))
            Dim tp3 As String = If(Double.IsNaN(ultimaPlaca3), "-1", ultimaPlaca3.ToString("0"))
            Dim r As String = If(rpm < 0, "-1", rpm.ToString())
            ' Values are captured as strings before the thread starts, so later passes changing
            ' the fields do not affect this send; IsBackground lets the process exit without
            ' waiting for it.
            Dim th As New Threading.Thread(Sub() EnviarLecturaServidor(tc, tg, tp1, tp3, r))
            th.IsBackground = True
            th.Start()
        Catch ex As Exception
            RegistrarEvento("SERVIDOR envio: " & ex.Message)
        End Try
    End Sub
    Private ultimoEnvioServidor As DateTime

    ' Arranca el cliente hacia el servidor leyendo las credenciales guardadas.
    ' Si no hay credenciales completas, no inicia sesión y muestra la ventana.
    Private Sub ConectarServidor()
        Try
            Dim email As String = ""
            Dim pass As String = ""
            If File.Exists(rutaCredenciales) Then
                Try
                    Dim lineas = File.ReadAllLines(rutaCredenciales)
                    If lineas.Length >= 2 Then
                        email = lineas(0).Trim()
                        pass = DescifrarClave(lineas(1).Trim())
                    End If
                Catch ex As Exception
                End Try
            End If
            If email = "" OrElse pass = "" Then
                ' The window is queued on the UI thread.
                Me.BeginInvoke(New Action(AddressOf ConfigurarCuentaServidor))
                ' Returning here means no login thread starts unless both the email and the
                ' password are present.
                Return
            End If
            ' Login runs on a background thread, so the caller is not blocked while the server is
            ' detected and contacted.
            Dim hilo As New Threading.Thread(Sub() IniciarSesionGuardada(email, pass))
            hilo.IsBackground = True
            hilo.Start()
        Catch ex As Exception
            RegistrarEvento("SERVIDOR conectar: " & ex.Message)
        End Try
    End Sub

    ' Conexión automática con la cuenta guardada (hilo de fondo): detecta el servidor, inicia sesión,
    ' vincula la PC, arranca el envío automático y, 5 s después, la búsqueda silenciosa de actualizaciones.
    Private Sub IniciarSesionGuardada(email As String, pass As String)
        DetectarUrlServidor()
        Dim nuevo As New ClienteServidor()
        ' Remote shutdown and beep requests from the client are routed to this form's handlers.
        nuevo.AlPedirApagado = AddressOf ApagadoRemoto
        nuevo.AlPedirBeep = AddressOf AlarmaRemota
        Dim errL As String = ""
        If Not nuevo.IniciarSesion(email, pass, errL) Then
            RegistrarEvento("SERVIDOR login: " & errL)
            Return
        End If
        ' cliente is assigned only after login succeeds, so EnviarAlServidor has nothing to use
        ' until then; a failed link afterwards still leaves it assigned.
        cliente = nuevo
        Dim errR As String = ""
        If Not nuevo.VincularPc(nombrePc, "", VERSION_APP, errR) Then
            RegistrarEvento("SERVIDOR vincular: " & errR)
            Return
        End If
        RegistrarEvento("SERVIDOR: PC vinculada (id=" & nuevo.PcId.ToString() & ")")
        ' Automatic sending and the update check start only after both login and linking succeed.
        nuevo.IniciarEnvioAutomatico(Nothing)
        ChequearActualizacionDiferida()
    End Sub

    ' Guarda (y reutiliza las siguientes veces) la combinación de email y
    ' contraseña con la que se conecta sola a la cuenta del servidor.
    Public Sub GuardarCredenciales(email As String, password As String)
        Try
            ' Overwrites the whole file in the two-line layout ConectarServidor reads, and trims
            ' both values as the reader does.
            File.WriteAllText(rutaCredenciales, email.Trim() & vbCrLf & CifrarClave(password.Trim()))
            RegistrarEvento("SERVIDOR: credenciales guardadas")
        Catch ex As Exception
            RegistrarEvento("SERVIDOR guardar: " & ex.Message)
        End Try
    End Sub

    ' La clave de servidor.dat va cifrada para el usuario de Windows (DPAPI), en Base64.
    Private Shared Function CifrarClave(clave As String) As String
        ' CurrentUser scope means only the same Windows account can unprotect the bytes; no extra
        ' entropy is passed.
        Return Convert.ToBase64String(Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(clave), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function

    ' Lo inverso de CifrarClave; la clave de un servidor.dat anterior, guardada tal cual, se lee tal cual.
    Private Shared Function DescifrarClave(guardada As String) As String
        Try
            ' A plain-text line fails Base64 decoding or unprotecting and throws, which is how the
            ' Catch branch recognises it.
            Return System.Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(guardada), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Return guardada
        End Try
    End Function

    ' Registra de forma periódica las temperaturas y revoluciones en el log.
    Private Sub EscribirLogSensores(tempCpu As Double, rpm As Integer, discos As List(Of String()))
        Try
            ' A missing value is written as N/D, so a line looks like "… SENSORES  CPU=55C
            ' Cooler=850RPM  Discos=Disk A:41C | Disk B:38C".
            Dim cpuTxt As String = If(Double.IsNaN(tempCpu), "N/D", tempCpu.ToString("0") & "C")
            Dim cooler As String = If(rpm < 0, "N/D", rpm.ToString() & "RPM")
            Dim discosTxt As String = "N/D"
            If discos.Count > 0 Then
                Dim lista As New List(Of String)()
                For Each d In discos
                    lista.Add(d(0) & ":" & d(1) & "C")
                Next
                discosTxt = String.Join(" | ", lista.ToArray())
            End If
            ' Write errors are swallowed, so logging can never interrupt the sensor pass.
            File.AppendAllText(rutaLog, String.Format("{0}  SENSORES  CPU={1}  Cooler={2}  Discos={3}{4}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), cpuTxt, cooler, discosTxt, Environment.NewLine))
        Catch ex As Exception
        End Try
    End Sub

    ' =========================================================================
    '   DISCOS: si LibreHardwareMonitor no trae discos, se leen los datos SMART
    '   de Windows (WMI) con el atributo de temperatura 194 (o 190).
    ' =========================================================================
    Private Function LeerDiscosSMART() As List(Of String())
        Dim lista As New List(Of String())
        Try
            ' Any WMI failure ends the loop, and the list keeps the drives already collected
            ' before the error.
            Using searcher As New Management.ManagementObjectSearcher("root\wmi", "SELECT * FROM MSStorageDriver_ATAPISmartData")
                For Each disco As Management.ManagementBaseObject In searcher.Get()
                    Dim mo As Management.ManagementObject = CType(disco, Management.ManagementObject)
                    Dim nombre As String = NombreDiscoSMART(mo("InstanceName").ToString())
                    Dim temp As Integer = -1
                    Dim data As Byte() = TryCast(mo("VendorSpecific"), Byte())
                    ' The data is treated as a 2-byte header followed by 30 entries of 12 bytes,
                    ' which needs 2 + 30 × 12 = 362 bytes; the first byte of each entry is the
                    ' attribute id.
                    If data IsNot Nothing AndAlso data.Length >= (2 + 30 * 12) Then
                        For j As Integer = 0 To 29
                            Dim off = 2 + j * 12
                            Dim attr = data(off)
                            If attr = 194 OrElse attr = 190 Then
                                If temp < 0 Then
                                    ' Byte 5 of the first matching entry with a non-zero value is
                                    ' taken. If 194 and 190 are both present, whichever comes
                                    ' first in the table wins, and a drive without one is left
                                    ' out.
                                    Dim v = CInt(data(off + 5))
                                    If v > 0 Then temp = v
                                End If
                            End If
                        Next
                    End If
                    If temp > 0 Then lista.Add(New String() {nombre, temp.ToString()})
                Next
            End Using
        Catch ex As Exception
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Keeps the text after the first "Disk", cuts it at the first "___", turns underscores into
    ''' spaces and collapses double spaces: "IDE\DiskXYZ_ABC___1.0_0" becomes "XYZ ABC".
    ''' </summary>
    Private Function NombreDiscoSMART(instancia As String) As String
        Dim s As String = instancia
        Dim i As Integer = s.IndexOf("Disk", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then s = s.Substring(i + 4)
        Dim j As Integer = s.IndexOf("___")
        If j > 0 Then s = s.Substring(0, j)
        s = s.Replace("_", " ").Trim()
        While s.Contains("  ")
            s = s.Replace("  ", " ")
        End While
        Return s
    End Function

    Private Sub IniciarConexion()
        ' The adb path and the serial are cached in fields once found and reused on later calls.
        If adbRuta Is Nothing Then adbRuta = BuscarAdb()
        If adbRuta Is Nothing Then
            lblConexion.Text = "No encontré adb.exe (Android SDK platform-tools)."
            Return
        End If

        If serial Is Nothing Then serial = DetectarSerial()
        If serial Is Nothing Then
            lblConexion.Text = "Esperando un teléfono por USB con depuración activada…"
            Return
        End If

        ' Returns while a logcat process is still running, so a second one is never started.
        If proceso IsNot Nothing AndAlso Not proceso.HasExited Then Return

        Try
            ' The device log is cleared first so old BOTON1 lines are not replayed as toggles;
            ' this waits up to 3 s and then continues anyway.
            Dim limpiar = New ProcessStartInfo(adbRuta, "-s " & serial & " logcat -c")
            limpiar.UseShellExecute = False
            limpiar.CreateNoWindow = True
            Using p0 = Process.Start(limpiar)
                p0.WaitForExit(3000)
            End Using

            Dim psi = New ProcessStartInfo()
            psi.FileName = adbRuta
            ' The -s filter passes only the ObsaLix tag at info level or higher.
            psi.Arguments = "-s " & serial & " logcat -s ObsaLix:I"
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True

            proceso = New Process()
            proceso.StartInfo = psi
            ' The handler is attached before Start and BeginOutputReadLine, and lines then arrive
            ' on a background thread, which is why LineaRecibida marshals its work.
            AddHandler proceso.OutputDataReceived, AddressOf LineaRecibida
            proceso.Start()
            proceso.BeginOutputReadLine()
            lblConexion.Text = "Conectado al teléfono (" & serial & ")"
            ConfigurarAdbReverse()

        Catch ex As Exception
            lblConexion.Text = "Error al conectar: " & ex.Message
            ' Clearing proceso on failure lets the next VerificarConexion call try again from the
            ' start.
            proceso = Nothing
        End Try
    End Sub

    Private Sub DetenerProceso()
        Try
            ' Kill errors are swallowed, for example when the process exits between the check and
            ' the kill.
            If proceso IsNot Nothing AndAlso Not proceso.HasExited Then proceso.Kill()
        Catch ex As Exception
        End Try
        proceso = Nothing
    End Sub

    ''' <summary>
    ''' Because serial is kept once found, the waiting branch applies only until a device first
    ''' answers; after that an ended logcat is simply restarted with the same serial.
    ''' </summary>
    Private Sub VerificarConexion(sender As Object, e As EventArgs)
        If adbRuta Is Nothing Then adbRuta = BuscarAdb()
        ' If adb was not found, DetectarSerial's own Try turns the failed start into Nothing, so
        ' the waiting message is shown.
        If serial Is Nothing Then serial = DetectarSerial()
        If serial Is Nothing Then
            DetenerProceso()
            lblConexion.Text = "Esperando un teléfono por USB con depuración activada…"
            Return
        End If
        If proceso Is Nothing OrElse proceso.HasExited Then
            ' The ended process is disposed before IniciarConexion creates a new one.
            If proceso IsNot Nothing Then proceso.Dispose()
            proceso = Nothing
            IniciarConexion()
        End If
    End Sub

    Private Sub LineaRecibida(sender As Object, e As DataReceivedEventArgs)
        ' Null Data marks the end of the output stream.
        If e.Data Is Nothing Then Return
        ' Each line containing BOTON1, in any case, flips the state once, so two such lines leave
        ' it where it started.
        If e.Data.IndexOf("BOTON1", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Try
                ' BeginInvoke runs the toggle on the window's thread; the Catch covers the window
                ' handle no longer existing.
                Me.BeginInvoke(New Action(AddressOf AlternarEstado))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub AlternarEstado()
        activado = Not activado
        pulsaciones += 1
        ' estadoTexto is reset here, which replaces any "FAN x%" text until the next sensor pass
        ' writes it again.
        estadoTexto = NOMBRE_REGISTRO
        If activado Then
            estadoColor = COLOR_VERDE
        Else
            estadoColor = COLOR_TEXTO
        End If
        panelBarra.Invalidate()
        lblDetalle.Text = $"Pulsaciones: {pulsaciones}      Última señal: {DateTime.Now.ToString("HH:mm:ss")}"
        ' The log is written after the flip, so the line records the new state, for example
        ' "ACTIVADO  (pulsación 3)".
        EscribirLog()
    End Sub

    Private Sub EscribirLog()
        Try
            File.AppendAllText(rutaLog, String.Format("{0}  {1}  (pulsación {2}){3}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), If(activado, "ACTIVADO", "DESACTIVADO"), pulsaciones, Environment.NewLine))
        Catch ex As Exception
        End Try
    End Sub

    Private Function BuscarAdb() As String
        ' The two SDK install paths are checked before PATH, and the first file that exists is
        ' returned.
        Dim candidatos As String() = {
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Android\Sdk\platform-tools\adb.exe"),
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Android\platform-tools\adb.exe")}
        For Each c In candidatos
            If File.Exists(c) Then Return c
        Next
        Dim pathEnv As String = Environment.GetEnvironmentVariable("PATH")
        If pathEnv IsNot Nothing Then
            For Each dir As String In pathEnv.Split(";"c)
                Dim ruta As String = Path.Combine(dir, "adb.exe")
                If File.Exists(ruta) Then Return ruta
            Next
        End If
        Return Nothing
    End Function

    Private Function DetectarSerial() As String
        Try
            Dim psi = New ProcessStartInfo(adbRuta, "devices")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            Using p = Process.Start(psi)
                ' All output is read before waiting, so a full pipe cannot stall adb; the wait is
                ' capped at 4 s.
                Dim salida = p.StandardOutput.ReadToEnd()
                p.WaitForExit(4000)
                For Each linea In salida.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim partes = linea.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    ' Only a line whose second column is exactly "device" counts, which skips the
                    ' header and states such as unauthorized or offline; the first ready device is
                    ' returned.
                    If partes.Length >= 2 AndAlso partes(1) = "device" Then Return partes(0)
                Next
            End Using
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Sub AplicarEsquinasRedondeadas()
        Try
            ' The radius scales with DPI, so at 144 DPI a radius of 8 becomes 12; it never drops
            ' below 4 pixels.
            Dim radio As Integer = CInt(RADIO_ESQUINA * DpiBarra() / 96.0)
            If radio < 4 Then radio = 4
            Dim ruta As New GraphicsPath()
            Dim ancho As Integer = Me.Width, alto As Integer = Me.Height
            ' Four 90° arcs run clockwise from the top-left corner, and the -1 keeps the right and
            ' bottom arcs inside the window's width and height.
            ruta.AddArc(0, 0, radio * 2, radio * 2, 180, 90)
            ruta.AddArc(ancho - radio * 2 - 1, 0, radio * 2, radio * 2, 270, 90)
            ruta.AddArc(ancho - radio * 2 - 1, alto - radio * 2 - 1, radio * 2, radio * 2, 0, 90)
            ruta.AddArc(0, alto - radio * 2 - 1, radio * 2, radio * 2, 90, 90)
            ruta.CloseFigure()
            ' La región anterior y el trazo se liberan: se recalcula en cada cambio de tamaño.
            Dim anterior As Region = Me.Region
            Me.Region = New Region(ruta)
            ruta.Dispose()
            If anterior IsNot Nothing Then anterior.Dispose()
            Me.BackColor = COLOR_FONDO
        Catch ex As Exception
        End Try
    End Sub

    ' DPI horizontal de la barra (96 = 100 %); el Graphics que lo da se libera.
    Private Function DpiBarra() As Single
        Using g As Graphics = Me.CreateGraphics()
            ' Returns the horizontal DPI of a Graphics made for this window; Using disposes it
            ' even though the value is returned from inside the block.
            Return g.DpiX
        End Using
    End Function

    Private Function ColorPorTemp(t As Double) As Color
        ' The bands are: 80 or more is red, 60 to 80 is yellow, 40 to 60 is green and below 40 is
        ' light blue, so 65 gives yellow and 39.9 gives light blue; NaN or 0 and below get the
        ' soft colour.
        If Double.IsNaN(t) OrElse t <= 0 Then Return COLOR_SUAVE
        If t >= 80 Then Return COLOR_ROJO
        If t >= 60 Then Return COLOR_AMARILLO
        If t >= 40 Then Return COLOR_VERDE
        Return COLOR_CELESTE
    End Function

    Private Sub DetenerServidorHttp()
        Try
            ' Stops the HTTP server if one exists, and swallows errors so the rest of a shutdown
            ' can continue.
            If servidorHttp IsNot Nothing Then servidorHttp.Detener()
        Catch ex As Exception
        End Try
    End Sub

End Class
