Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>Los enlaces con el teléfono: el puente Wi-Fi, el servidor TCP 5057 con su anuncio UDP, y USB por adb.</summary>
Public Class PruebasTelefono

    <Fact>
    Public Sub ElPuenteWifiSaludaMandaSensoresYRecibeComandos()
        Using p As New Programa(), tel As New Telefono()
            p.EquipoDePrueba()
            p.Iniciar()
            ' The first line the PC sends over the bridge is a greeting that carries this
            ' machine's name.
            Assert.StartsWith("{""tipo"":""hola"",""nombre"":""" & Environment.MachineName, tel.EsperarSaludo())
            ' The line after the greeting is the sensor document, holding the test machine's CPU
            ' and fan values.
            Assert.StartsWith("{""cpu"":52.0,""fan"":1200", tel.Leer())
            tel.Enviar("BEEP")
            Programa.Esperar(Function() Programa.PixelesEnBarra(PruebasServidores.ROJO_ALARMA) > 1000, 5, "la barra roja")
            ' The alarm blinks and then clears by itself; the red count has to drop back to zero
            ' within 10 seconds.
            Programa.Esperar(Function() Programa.PixelesEnBarra(PruebasServidores.ROJO_ALARMA) = 0, 10, "el fin del parpadeo")
            tel.Enviar("BOTON1")
            Programa.Esperar(Function() p.Log().Contains("ACTIVADO  (pulsación 1)"), 5, "ACTIVADO")
        End Using
    End Sub

    <Fact>
    Public Sub ElServidor5057DaUnaLineaYElAnuncioLlegaPorUdp()
        ' The UDP socket binds port 5056 before the program starts, so the first announcement
        ' cannot be missed.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Any, 5056)), p As New Programa()
            p.Iniciar()
            ' Clientes que se cortan (RST) antes de leer su línea no detienen el servidor.
            For i = 1 To 20
                Using ido As New TcpClient("127.0.0.1", 5057)
                    ido.LingerState = New LingerOption(True, 0)
                End Using
            Next
            ' Gives the server time to handle the 20 aborted connections before the real client
            ' connects.
            Threading.Thread.Sleep(1000)
            ' The 5-second receive timeout makes a missing line fail the test instead of hanging
            ' it.
            Using c As New TcpClient("127.0.0.1", 5057) With {.ReceiveTimeout = 5000}, r As New StreamReader(c.GetStream())
                ' No hwmon is set up here, so the CPU value is null. The Null that follows shows
                ' the server closes after exactly one line.
                Assert.StartsWith("{""cpu"":null", r.ReadLine())
                Assert.Null(r.ReadLine())
            End Using
            udp.Client.ReceiveTimeout = 5000
            Dim desde As New IPEndPoint(IPAddress.Any, 0)
            ' The announcement datagram must match this text exactly, including port 5057, where
            ' the TCP server listens.
            Assert.Equal("QUADALIN|10.77.0.1|5057", Encoding.UTF8.GetString(udp.Receive(desde)))
        End Using
    End Sub

    ' BuscarAdb ve Android/Sdk/platform-tools/adb.exe (MONO_IOMAP); Mono lo ejecuta con la ruta tal cual,
    ' con barras invertidas: el stand-in está en los dos lugares y sus archivos junto a esa ruta.
    Private Shared Sub PrepararAdb(p As Programa, dispositivos As String)
        Directory.CreateDirectory(Path.Combine(p.Adb, "Android", "Sdk", "platform-tools"))
        File.Copy(Path.Combine(Programa.Compilado, "adb.exe"), Path.Combine(p.Adb, "Android", "Sdk", "platform-tools", "adb.exe"))
        File.Copy(Path.Combine(Programa.Compilado, "adb.exe"), Path.Combine(p.Adb, "Android\Sdk\platform-tools\adb.exe"))
        ' Device list in adb's format: serial, tab, state, line feed. The program reads it through
        ' the copied adb.exe.
        File.WriteAllText(Path.Combine(p.Adb, "devices.txt"), dispositivos)
    End Sub

    <Fact>
    Public Sub PorUsbCadaBoton1AlternaElEstado()
        Using p As New Programa()
            PrepararAdb(p, "EMU1" & vbTab & "device" & vbLf)
            p.Iniciar()
            Dim logcat = Path.Combine(p.Adb, "EMU1.log")
            ' Waits up to 15 seconds for the program to set up the reverse forward on the
            ' authorized device.
            Programa.Esperar(Function() File.Exists(Path.Combine(p.Adb, "reverse.txt")), 15, "adb reverse")
            Assert.Equal("EMU1 tcp:5057 tcp:5057", File.ReadAllText(Path.Combine(p.Adb, "reverse.txt")).Trim())
            ' Only lines tagged ObsaLix count as button presses. Each appended line looks like new
            ' logcat output.
            File.AppendAllText(logcat, "I ObsaLix: BOTON1" & vbLf)
            Programa.Esperar(Function() p.Log().Contains("ACTIVADO  (pulsación 1)"), 10, "ACTIVADO")
            Threading.Thread.Sleep(500)
            Assert.True(Programa.PixelesEnBarra(Programa.COLOR_VERDE, 0, 0.2) > 20)
            ' The OtraApp line is ignored, so this append must register only as the second press,
            ' which turns the state off again.
            File.AppendAllText(logcat, "I OtraApp: BOTON1" & vbLf & "I ObsaLix: BOTON1" & vbLf)
            Programa.Esperar(Function() p.Log().Contains("DESACTIVADO  (pulsación 2)"), 10, "DESACTIVADO")
            ' Lets the bar repaint before checking that the green indicator is gone.
            Threading.Thread.Sleep(500)
            Assert.Equal(0, Programa.PixelesEnBarra(Programa.COLOR_VERDE, 0, 0.2))
        End Using
    End Sub

    <Fact>
    Public Sub UnEquipoSinAutorizarNoSeUsa()
        Using p As New Programa()
            PrepararAdb(p, "EMU2" & vbTab & "unauthorized" & vbLf)
            p.Iniciar()
            File.AppendAllText(Path.Combine(p.Adb, "EMU2.log"), "I ObsaLix: BOTON1" & vbLf)
            ' Nothing can be waited for here, because the test checks that nothing happens; 8
            ' seconds leaves room for several device polls.
            Threading.Thread.Sleep(8000)
            ' A device in the "unauthorized" state gets no reverse forward, and its presses are
            ' never read.
            Assert.False(File.Exists(Path.Combine(p.Adb, "reverse.txt")))
            Assert.DoesNotContain("ACTIVADO", p.Log())
        End Using
    End Sub
End Class
