Imports System.IO
Imports System.Text

Partial Public Class CoolWordPc
    Inherits Form

#Region "Alerta (parpadeo rojo)"

    ''' <summary>
    ''' Repaints the bar so its paint code picks up the current alert state; does nothing while
    ''' panelBarra is still unassigned.
    ''' </summary>
    Private Sub RefrescarBarra_Alerta(s As Object, e As EventArgs)
        If panelBarra IsNot Nothing Then panelBarra.Invalidate()
    End Sub

    ''' <summary>
    ''' Each tick flips parpadeoRojo, so one visible blink takes two ticks; ParpadearAlerta sets
    ''' totalAlerta to twice the requested blinks, e.g. 6 blinks give 12 ticks of 260 ms, about 3.1
    ''' seconds.
    ''' </summary>
    Private Sub TimerAlerta_Tick(sender As Object, e As EventArgs)
        contadorAlerta += 1
        parpadeoRojo = Not parpadeoRojo
        panelBarra.Invalidate()
        ' On the last tick the timer is released and the flag forced back to False so the bar does
        ' not stay red; setting timerAlerta to Nothing tells ParpadearAlerta there is nothing left
        ' to stop.
        If contadorAlerta >= totalAlerta Then
            timerAlerta.Stop()
            timerAlerta.Dispose()
            timerAlerta = Nothing
            parpadeoRojo = False
            panelBarra.Invalidate()
        End If
    End Sub
#End Region

#Region "Servidor (Turso)"

    Private Function ObtenerNombrePc() As String
        Return nombrePc
    End Function

    Private Function ObtenerJsonSensores() As String
        Return JsonSensores()
    End Function

    ''' <summary>
    ''' BeginInvoke queues SonarAlarma on the UI thread and returns at once, so a network thread can
    ''' call this; it throws when the form has no handle yet or is disposed, and that case is
    ''' dropped.
    ''' </summary>
    Private Sub PedirAlarmaEnUi()
        Try
            Me.BeginInvoke(New Action(AddressOf SonarAlarma))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PedirApagadoEnUi()
        Try
            Me.BeginInvoke(New Action(AddressOf ApagadoEmergencia))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sleeps the calling thread for five seconds before the update check, so it has to run on a
    ''' worker thread rather than the UI thread; any error is ignored.
    ''' </summary>
    Private Sub ChequearActualizacionDiferida()
        Try
            Threading.Thread.Sleep(5000)
            ChequearActualizacionSilenciosa()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub DetectarUrlServidor()
        ClienteServidor.DetectarUrl()
    End Sub

    ''' <summary>
    ''' Runs on the background thread started by SonarAlarma; catching here turns a playback failure
    ''' into a log line instead of an unhandled exception on that thread.
    ''' </summary>
    Private Sub SonarSirenaSegura()
        Try
            ReproducirSirena()
        Catch ex As Exception
            RegistrarEvento("SIRENA error: " & ex.Message)
        End Try
    End Sub

    Private Sub RegistrarAutoInfo(msg As String)
        RegistrarEvento("AUTO " & msg)
    End Sub

    Private Sub RegistrarAutoError(msg As String)
        RegistrarEvento("AUTO " & msg)
    End Sub

    ''' <summary>
    ''' Shows the login dialog and, on success, stores the credentials, replaces the server client,
    ''' logs in, links this PC and starts automatic sending, logging the outcome of each step.
    ''' </summary>
    Private Sub ConfigurarCuentaServidor()
        Dim errLogin As String, errVincular As String
        Try
            Using frm As New FormLoginServidor("", "")
                If frm.ShowDialog(Me) = DialogResult.OK AndAlso frm.Conectado Then
                    ' Credentials are written before the login attempt below, so they stay saved
                    ' even if that login fails; the password goes through CifrarClave and the two
                    ' values are separated by CRLF.
                    File.WriteAllText(rutaCredenciales, frm.Email & vbCrLf & CifrarClave(frm.Password))
                    RegistrarEvento("SERVIDOR: cuenta configurada (" & frm.Email & ")")
                    If cliente IsNot Nothing Then cliente.Detener()
                    cliente = New ClienteServidor()
                    cliente.AlPedirApagado = AddressOf ApagadoRemoto
                    cliente.AlPedirBeep = AddressOf AlarmaRemota
                    errLogin = ""
                    If cliente.IniciarSesion(frm.Email, frm.Password, errLogin) Then
                        errVincular = ""
                        If cliente.VincularPc(nombrePc, "", VERSION_APP, errVincular) Then
                            RegistrarEvento("SERVIDOR: PC vinculada (id=" & cliente.PcId.ToString() & ")")
                            cliente.IniciarEnvioAutomatico(Nothing)
                            Return
                        End If
                        RegistrarEvento("SERVIDOR vincular: " & errVincular)
                        Return
                    End If
                    RegistrarEvento("SERVIDOR login: " & errLogin)
                    ' Only a failed login clears cliente; a failed link keeps the logged-in client
                    ' without starting automatic sending.
                    cliente = Nothing
                    Return
                End If
                RegistrarEvento("SERVIDOR: cuenta cancelada")
            End Using
        Catch ex As Exception
            RegistrarEvento("SERVIDOR login UI: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the disk list as a JSON array with quoted temperature text, e.g. one pair
    ''' {"SSD","41"} gives [{"nombre":"SSD","temp":"41"}], and sends it with the other readings and
    ''' the local IP; with no disks it sends "[]".
    ''' </summary>
    Private Sub EnviarLecturaServidor(cpu As String, gpu As String, placa1 As String, placa3 As String, fan As String)
        Dim discosJson As String
        Dim sb As StringBuilder
        Try
            discosJson = "[]"
            If discosPares IsNot Nothing AndAlso discosPares.Count > 0 Then
                sb = New StringBuilder()
                sb.Append("[")
                For i As Integer = 0 To discosPares.Count - 1
                    If i > 0 Then
                        sb.Append(",")
                    End If
                    sb.Append("{""nombre"":""" & EscaparJson(discosPares(i)(0)) & """,""temp"":""" & discosPares(i)(1) & """}")
                Next
                sb.Append("]")
                discosJson = sb.ToString()
            End If
            cliente.EnviarLectura(cpu, gpu, placa1, placa3, fan, discosJson, ObtenerIpLocal())
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Barra"
    ''' <summary>
    ''' Handler for a one-shot timer: stopping and disposing it first keeps it from firing again,
    ''' and the IsDisposed check skips the work if the form closed while the timer waited.
    ''' </summary>
    Private Sub FinalizarReaplicarBarra(temporizador As Timer)
        temporizador.Stop()
        temporizador.Dispose()
        Try
            If Not IsDisposed Then
                ColocarAppBar()
                AplicarEsquinasRedondeadas()
                MostrarVentanaForzada(Handle)
                BringToFront()
                panelBarra.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FinalizarColocarBarra(temporizador As Timer)
        temporizador.Stop()
        temporizador.Dispose()
        ColocarAppBar()
    End Sub
#End Region

#Region "Apagado"
    ''' <summary>
    ''' Holds the state of a shutdown countdown window: each tick decrements Segundos and updates
    ''' the label, reaching zero or pressing the shutdown button sets Confirmado to True, cancel
    ''' sets it to False, and each path closes Ventana.
    ''' </summary>
    Private Class CuentaRegresivaApagado
        Public Etiqueta As Label
        Public Segundos As Integer
        Public Temporizador As Timer
        Public Ventana As Form
        Public Confirmado As Boolean

        Public Sub Temporizador_Tick(sender As Object, e As EventArgs)
            Segundos -= 1
            Etiqueta.Text = "Apagando en " & CStr(Segundos) & " segundos…"
            If Segundos <= 0 Then
                Temporizador.Stop()
                Confirmado = True
                Ventana.Close()
            End If
        End Sub

        Public Sub BotonApagar_Click(sender As Object, e As EventArgs)
            Temporizador.Stop()
            Confirmado = True
            Ventana.Close()
        End Sub

        Public Sub BotonCancelar_Click(sender As Object, e As EventArgs)
            Temporizador.Stop()
            Confirmado = False
            Ventana.Close()
        End Sub

        ''' <summary>
        ''' Every close path, including the countdown's own Ventana.Close, ends here and releases
        ''' the timer; closing from the title bar leaves Confirmado False unless a button or the
        ''' countdown set it.
        ''' </summary>
        Public Sub Ventana_FormClosing(sender As Object, e As FormClosingEventArgs)
            Temporizador.Stop()
            Temporizador.Dispose()
        End Sub
    End Class
#End Region

#Region "Mail"
    Private Sub OpcionEnviarMailSoporte_Click(s As Object, e As EventArgs)
        Try
            ' Link mailto: se puede redactar y enviar sin esperar
            ' que el cliente de correo termine.
            Dim psi As New ProcessStartInfo("mailto:soporte@ejemplo.example") With {
                .UseShellExecute = True
            }
            ' UseShellExecute must be True so the mailto link goes to the system's default mail
            ' handler instead of being run as an executable.
            Process.Start(psi)
        Catch ex As Exception
            ' Si no hay cliente de correo configurado, no pasa nada.
        End Try
    End Sub
#End Region

#Region "Donaciones"
    Private Sub BotonPayPal_Click(s As Object, e As EventArgs)
        Try
            Dim psi As New ProcessStartInfo("https://paypal.me/donacionesejemplo") With {
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            ' Si falla no pasa nada.
        End Try
    End Sub
#End Region

#Region "Enlace de PayPal"
    Private Sub EnlacePayPal_Click(s As Object, e As EventArgs)
        Try
            Dim psi As New ProcessStartInfo("https://paypal.me/donacionesejemplo") With {
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            ' Si falla no pasa nada.
        End Try
    End Sub
#End Region

#Region "Mercado Pago"
    Private Sub OpcionMercadoPago_Click(s As Object, e As EventArgs)
        Try
            Clipboard.SetText("alias.ejemplo.mp")
            MessageBox.Show("Alias copiado: alias.ejemplo.mp", "MercadoPago", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Si falla el clipboard no pasa nada.
        End Try
    End Sub
#End Region

#Region "AppBar"
    ''' <summary>
    ''' Managed copy of the Win32 structure used with the shell's app bar messages; field order and
    ''' sizes must stay as they are because it is marshalled as a sequential block, and cbSize must
    ''' hold its marshalled size.
    ''' </summary>
    Private Structure APPBARDATA
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT_AB
        Public lParam As IntPtr
    End Structure

    Private Structure RECT_AB
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Signature of the Win32 window event hook callback; a delegate instance handed to native code
    ''' must stay referenced while the hook is active or it can be collected.
    ''' </summary>
    Private Delegate Sub WinEventDelegate(hWinEventHook As IntPtr, eventType As UInteger, hwnd As IntPtr, idObject As Integer, idChild As Integer, dwEventThread As UInteger, dwmsEventTime As UInteger)
#End Region
End Class
