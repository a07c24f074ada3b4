Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>El servidor HTTP de la app de Android (5059) y la configuración remota por WebSocket (5060).</summary>
Public Class PruebasServidores
    ''' <summary>
    ''' Fill color of the alarm bar, matched exactly when counting pixels; PruebasTelefono uses it
    ''' too.
    ''' </summary>
    Public Shared ReadOnly ROJO_ALARMA As Color = Color.FromArgb(180, 30, 30)

    ''' <summary>
    ''' Sends a POST with an empty body to a path on port 5059 and returns the response text.
    ''' </summary>
    Private Shared Function Post(ruta As String) As String
        Using w As New WebClient()
            Return w.UploadString("http://127.0.0.1:5059" & ruta, "")
        End Using
    End Function

    <Fact>
    Public Sub LaAppDeAndroidLeeLosSensoresYPideBeepYApagado()
        Using p As New Programa()
            p.EquipoDePrueba()
            p.Iniciar()
            ' El mismo documento que recibe el teléfono por 5057.
            Using c As New TcpClient("127.0.0.1", 5057), r As New StreamReader(c.GetStream())
                ' The line sent to each 5057 client must be byte-for-byte the same as the
                ' /sensores body.
                Assert.Equal(r.ReadLine(), PruebasSensores.Sensores())
            End Using
            Using w As New WebClient()
                Assert.Equal(Environment.MachineName, w.DownloadString("http://127.0.0.1:5059/nombre"))
                ' Any path the server does not know must fail with HTTP 404, which WebClient
                ' surfaces as a WebException.
                Dim ex = Assert.Throws(Of WebException)(Sub() w.DownloadString("http://127.0.0.1:5059/nada"))
                Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
            End Using
            Assert.Equal("{""ok"":true}", Post("/beep"))
            ' More than 1000 alarm-red pixels within 5 seconds shows that the beep reached the
            ' bar.
            Programa.Esperar(Function() Programa.PixelesEnBarra(ROJO_ALARMA) > 1000, 5, "la barra roja")
            Assert.Contains("ALARMA recibida", p.Log())
            Assert.Equal("{""ok"":true}", Post("/apagar"))
            Dim d = Programa.EsperarVentana("Apagado de emergencia")
            Programa.Clic(d.X + 290, d.Y + 166)   ' Cancelar
            Programa.Esperar(Function() p.Log().Contains("APAGADO cancelado por el usuario"), 5, "la cancelación")
            ' Cancelling the emergency dialog must leave no shutdown record file behind.
            Assert.False(File.Exists(p.Apagados))
        End Using
    End Sub

    <Fact>
    Public Sub ConElPuertoOcupadoElServidorHttpNoArranca()
        ' The listener takes port 5059 on every interface before the program starts, so its HTTP
        ' server cannot bind. Finally frees the port even if the assertion fails, so later tests
        ' can use it.
        Dim ocupado As New TcpListener(IPAddress.Any, 5059)
        ocupado.Start()
        Try
            Using p As New Programa()
                p.Iniciar()
                Assert.Contains("ERROR: no se pudo abrir el puerto 5059", p.Log())
            End Using
        Finally
            ocupado.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Makes one receive call into an 8192-byte buffer and decodes only the r.Count bytes actually
    ''' received.
    ''' </summary>
    Private Shared Function Recibir(ws As ClientWebSocket) As String
        Dim buffer(8191) As Byte
        Dim r = ws.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
        Return Encoding.UTF8.GetString(buffer, 0, r.Count)
    End Function

    ''' <summary>
    ''' Sends the line as a single complete text message and returns the reply that follows it.
    ''' </summary>
    Private Shared Function Mandar(ws As ClientWebSocket, linea As String) As String
        ws.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(linea)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
        Return Recibir(ws)
    End Function

    <Fact>
    Public Sub LaConfiguracionRemotaCambiaLaBarraYRechazaLoQueNoPuedeLeer()
        Using p As New Programa(), ws As New ClientWebSocket()
            p.Iniciar()
            ' Baseline count of text-colored pixels in that region while the IP is still shown; it
            ' is compared after verIp=0.
            Dim ipAntes = Programa.PixelesEnBarra(Programa.COLOR_TEXTO, 0.6, 1)
            ws.ConnectAsync(New Uri("ws://127.0.0.1:5060/"), CancellationToken.None).Wait()
            ' On connecting, the server first sends the current configuration, with the IP shown
            ' by default.
            Assert.Contains("verIp=1", Recibir(ws))
            Dim cfg = p.Archivo("QuadaLin.cfg")

            ' The reply carries the updated configuration, and the next assertion checks that it
            ' was also written to disk.
            Assert.Contains("verIp=0", Mandar(ws, "verIp=0"))
            Assert.Contains("verIp=0", File.ReadAllLines(cfg))
            Thread.Sleep(500)
            Assert.True(Programa.PixelesEnBarra(Programa.COLOR_TEXTO, 0.6, 1) < ipAntes)

            Mandar(ws, "color=-16711936")
            Thread.Sleep(500)
            Dim fondo = Programa.ColorEn(Programa.AnchoPantalla() \ 2, 20)
            ' After the color is applied, the background sampled at mid-screen, 20 pixels down,
            ' must be mostly green: G above 200 and R below 60.
            Assert.True(fondo.G > 200 AndAlso fondo.R < 60, fondo.ToString())

            ' A line without '=', an unknown key and an unreadable color must each get an ERROR
            ' reply, and the config file must stay byte-for-byte unchanged.
            Dim antes = File.ReadAllText(cfg)
            Assert.StartsWith("ERROR", Mandar(ws, "nada"))
            Assert.StartsWith("ERROR", Mandar(ws, "clave=1"))
            Assert.StartsWith("ERROR", Mandar(ws, "color=rojo"))
            Assert.Equal(antes, File.ReadAllText(cfg))

            ' Se aplica como en Opciones: solo el icono de la bandeja.
            Mandar(ws, "soloBandeja=1")
            ' soloBandeja=1 must hide the bar within 5 seconds, just as choosing it in Opciones
            ' would.
            Programa.Esperar(Function() Not PruebasBarra.BarraVisible(), 5, "la barra oculta")
        End Using
    End Sub
End Class
