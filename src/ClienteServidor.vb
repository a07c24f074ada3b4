Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports LibreHardwareMonitor.Hardware
Imports System.Management
Imports System.Threading
Imports System.Web.Script.Serialization

''' <summary>
''' Cliente de conexión con el servidor CoolWordPc (API REST).
''' </summary>
Public Class ClienteServidor

    ' Opcional: solo se usa si el servidor local no responde.
    Public Const URL_NGROK As String = "https://tunel-remoto.example"

    ' Variable de entorno COOLWORDPC_SERVIDOR: si está puesta, es la única url local que se prueba y la que se usa.
    Public Shared ReadOnly URL_CONFIGURADA As String = If(Environment.GetEnvironmentVariable("COOLWORDPC_SERVIDOR"), "")

    ' Lista de urls locales a probar en orden. El de mayor prioridad va primero
    ' si responde.
    Public Shared URLS_LOCALES() As String = If(URL_CONFIGURADA <> "", New String() {URL_CONFIGURADA}, New String() {
        "http://192.168.100.220:3000",
        "http://servidor-local.example:3000"
    })

    ' Url local actual (se actualiza si el arranque detecta que el principal no responde)
    Public Shared _urlLocalActual As String = If(URL_CONFIGURADA <> "", URL_CONFIGURADA, "http://192.168.100.220:3000")

    Public Shared ReadOnly Property URL_LOCAL As String
        Get
            Return _urlLocalActual
        End Get
    End Property

    ' Url usada: la detectada al arranque (vacía hasta llamar a DetectarUrl).
    Private Shared _urlActiva As String = ""

    Public Shared ReadOnly Property URL_SERVIDOR As String
        Get
            If _urlActiva <> "" Then Return _urlActiva
            Return URL_LOCAL
        End Get
    End Property

    ''' <summary>
    ''' Detecta al arranque que url responde. Prueba cada url de URLS_LOCALES
    ''' en orden; si ninguna responde usa URL_NGROK como ultimo recurso.
    ''' Llamar UNA SOLA VEZ al arrancar la app. Despues se usa la url cacheada.
    ''' </summary>
    Public Shared Sub DetectarUrl()
        For Each u In URLS_LOCALES
            If Probar(u) Then
                _urlActiva = u
                _urlLocalActual = u
                Return
            End If
        Next
        If URL_CONFIGURADA = "" AndAlso Probar(URL_NGROK) Then
            _urlActiva = URL_NGROK
        Else
            ' Nada responde. Fallback a la url local actual; el HTTP fallara
            ' silencioso y la app seguira mostrando su UI.
            _urlActiva = _urlLocalActual
        End If
    End Sub

    ' Test rápido: probamos si la url responde (timeout corto)
    Private Shared Function Probar(url As String) As Boolean
        Try
            Dim req = CType(System.Net.WebRequest.Create(url & "/api/ping"), HttpWebRequest)
            req.Timeout = 3000
            req.ReadWriteTimeout = 3000
            req.Headers.Add("ngrok-skip-browser-warning", "true")
            Using res = CType(req.GetResponse(), HttpWebResponse)
                Using s = New StreamReader(res.GetResponseStream())
                    Return res.StatusCode = HttpStatusCode.OK
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private _token As String = ""
    Private _email As String = ""
    Private _rol As String = ""
    Private _pcId As Integer = 0
    Private _codigo As String = ""
    Private _activo As Boolean = False
    Private _ultimoOk As DateTime = DateTime.MinValue

    Private _hilo As Thread = Nothing
    Private _parar As Boolean = False

    ''' <summary>
    ''' True si hay sesión activa y el servidor ha respondido OK en los últimos 30 segundos
    ''' (o aún no hay ninguna respuesta registrada).
    ''' </summary>
    Public ReadOnly Property Conectado As Boolean
        Get
            If Not _activo OrElse _token = "" Then Return False
            If _ultimoOk <> DateTime.MinValue AndAlso Not ((DateTime.Now - _ultimoOk).TotalSeconds < 30) Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True si hay sesión iniciada y PC vinculada (flujo correcto completado).
    ''' </summary>
    Public ReadOnly Property Activo As Boolean
        Get
            Return _activo AndAlso _token <> "" AndAlso _pcId > 0
        End Get
    End Property

    Public ReadOnly Property Email As String
        Get
            Return _email
        End Get
    End Property

    Public ReadOnly Property Rol As String
        Get
            Return _rol
        End Get
    End Property

    Public ReadOnly Property PcId As Integer
        Get
            Return _pcId
        End Get
    End Property

    ' --- API REST ---

    Public Function IniciarSesion(email As String, password As String, ByRef errorMsg As String) As Boolean
        Try
            Dim json = "{""email"":""" & Escapar(email) & """,""password"":""" & Escapar(password) & """}"
            Dim respuesta = Peticion("POST", "/api/login", json, "")
            If respuesta Is Nothing Then
                errorMsg = "Sin conexión al servidor"
                Return False
            End If
            Dim dict = Deserializar(respuesta)
            If dict Is Nothing Then
                errorMsg = "Respuesta inválida del servidor"
                Return False
            End If
            If Not Boolean.Parse(dict("ok").ToString()) Then
                errorMsg = If(dict.ContainsKey("error"), dict("error").ToString(), "Credenciales incorrectas")
                Return False
            End If
            _token = dict("token").ToString()
            _email = email
            _rol = "user"
            Dim userInfo = TryCast(dict("user"), Dictionary(Of String, Object))
            If userInfo IsNot Nothing AndAlso userInfo.ContainsKey("rol") AndAlso userInfo("rol") IsNot Nothing Then
                _rol = userInfo("rol").ToString()
            End If
            errorMsg = ""
            Return True
        Catch ex As Exception
            errorMsg = ex.Message
            Return False
        End Try
    End Function

    Public Function VincularPc(nombre As String, urlTunel As String, version As String, ByRef errorMsg As String) As Boolean
        If _token = "" Then
            errorMsg = "No hay sesión activa"
            Return False
        End If
        Try
            Dim ipLocal = ObtenerIpLocal()
            _codigo = LimpiarCodigo(_email & nombre & ipLocal)
            Dim json = "{""nombre"":""" & Escapar(nombre) & """,""codigo"":""" & Escapar(_codigo) & """,""url"":""" & Escapar(urlTunel) & """,""version"":""" & Escapar(version) & """}"
            Dim respuesta = Peticion("POST", "/api/pcs", json, _token)
            If respuesta Is Nothing Then
                errorMsg = "Sin conexión"
                Return False
            End If
            Dim dict = Deserializar(respuesta)
            If dict Is Nothing OrElse Not Boolean.Parse(dict("ok").ToString()) Then
                errorMsg = If(dict IsNot Nothing AndAlso dict.ContainsKey("error"), dict("error").ToString(), "Error vinculando")
                Return False
            End If
            _pcId = Integer.Parse(dict("id").ToString())
            _activo = True
            _ultimoOk = DateTime.Now
            errorMsg = ""
            Return True
        Catch ex As Exception
            errorMsg = ex.Message
            Return False
        End Try
    End Function

    Public Function EnviarLectura(cpu As String, gpu As String, placa1 As String, placa3 As String, fan As String, discos As String, ip As String) As Boolean
        If Not _activo OrElse _pcId = 0 Then Return False

        Try
            ' Cada sensor tiene su campo propio en el JSON.
            Dim cpuN = NumeroOMenosUno(cpu)
            Dim gpuN = NumeroOMenosUno(gpu)
            Dim p1N = NumeroOMenosUno(placa1)
            Dim p3N = NumeroOMenosUno(placa3)
            Dim fanN = CInt(Math.Round(If(NumeroOMenosUno(fan) > 0, NumeroOMenosUno(fan), -1)))
            Dim json = "{""cpu"":" & cpuN.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",""gpu"":" & gpuN.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",""placa1"":" & p1N.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",""placa3"":" & p3N.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",""fan"":" & fanN.ToString() & ",""discos"":" & If(String.IsNullOrEmpty(discos), "[]", discos) & ",""ip"":""" & Escapar(ip) & """}"
            Dim respuesta = Peticion("POST", "/api/pcs/" & _pcId & "/lectura", json, "")
            If respuesta IsNot Nothing Then _ultimoOk = DateTime.Now
            ' Tambien guardamos al historial para las graficas (best-effort)
            Peticion("POST", "/api/pcs/" & _pcId & "/historial", json, "")
            Return respuesta IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ObtenerResumen() As Dictionary(Of String, Object)
        If Not _activo OrElse _pcId = 0 Then Return Nothing
        Try
            Dim respuesta = Peticion("GET", "/api/pcs/" & _pcId & "/resumen", Nothing, _token)
            If respuesta Is Nothing Then Return Nothing
            Return Deserializar(respuesta)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Consulta comandos pendientes en el servidor. Devuelve lista de strings con los tipos:
    ''' "beep", "apagar", etc.
    ''' </summary>
    Public Function BuscarComandos() As List(Of String)
        Dim resultado As New List(Of String)
        If Not _activo OrElse _pcId = 0 Then Return resultado
        Try
            Dim respuesta = Peticion("GET", "/api/pcs/" & _pcId & "/comandos", Nothing, "")
            If respuesta Is Nothing Then
                Log("    resp=Nothing")
                Return resultado
            End If
            Log("    resp=" & respuesta)
            Dim dict = Deserializar(respuesta)
            If dict Is Nothing Then
                Log("    JSON nulo")
                Return resultado
            End If
            If Not dict.ContainsKey("comandos") Then
                Log("    sin clave comandos")
                Return resultado
            End If
            Dim raw = dict("comandos")
            If raw Is Nothing Then
                Log("    comandos = Nothing")
                Return resultado
            End If
            Dim enumerable = TryCast(raw, System.Collections.IEnumerable)
            If enumerable Is Nothing Then
                Log("    comandos NO es enumerable: " & raw.GetType().Name)
                Return resultado
            End If
            Dim totalArr = 0
            For Each cmd In enumerable
                totalArr += 1
                Dim ch = TryCast(cmd, Dictionary(Of String, Object))
                If ch IsNot Nothing AndAlso ch.ContainsKey("tipo") Then
                    resultado.Add(ch("tipo").ToString())
                    Log("    tipo=" & ch("tipo").ToString())
                End If
            Next
            Log("    arr tenia " & totalArr & " items, extraidos: " & resultado.Count)
        Catch ex As Exception
            ' Silencioso
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Arranca el hilo que, cada 5s, envía la lectura devuelta por fnLectura (si la hay)
    ''' y consulta los comandos pendientes en el servidor.
    ''' </summary>
    Public Sub IniciarEnvioAutomatico(fnLectura As Func(Of String()))
        Log("HILO INICIADO - polling de comandos cada 5s")
        _parar = False
        _hilo = New Thread(
            Sub()
                While Not _parar
                    Try
                        If _activo Then
                            ' Mandar lectura si hay función
                            If fnLectura IsNot Nothing Then
                                Try
                                    Dim v = fnLectura.Invoke()
                                    If v IsNot Nothing AndAlso v.Length >= 7 Then
                                        EnviarLectura(v(0), v(1), v(2), v(3), v(4), v(5), v(6))
                                    End If
                                Catch
                                    ' se queda silencioso
                                End Try
                            End If

                            ' Polling de comandos
                            Try
                                If _activo Then
                                    Log("Polling (activo=True, pcId=" & _pcId & ")")
                                Else
                                    Log("Polling (activo=False)")
                                End If
                                Dim cmds = BuscarComandos()
                                Log("Comandos: " & cmds.Count)
                                For Each tipo In cmds
                                    Log("EJECUTANDO: " & tipo)
                                    If tipo = "beep" Then
                                        Beep()
                                        Log("BEEP terminado")
                                    ElseIf tipo = "apagar" Then
                                        Apagar()
                                        Log("APAGAR solicitado")
                                    End If
                                Next
                            Catch ex As Exception
                                Log("ERROR comandos: " & ex.Message)
                            End Try
                        End If
                    Catch
                    End Try
                    ' Esperar hasta 5s
                    Dim intentos = 1
                    While Not _parar AndAlso intentos <= 50
                        Thread.Sleep(100)
                        intentos += 1
                    End While
                End While
            End Sub)
        _hilo.IsBackground = True
        _hilo.Start()
    End Sub

    Public Sub Detener()
        _parar = True
        _activo = False
        _ultimoOk = DateTime.MinValue
    End Sub

    ' ===== Ejecutores de comandos =====
    Private Shared Sub Log(msg As String)
        Try
            Dim logPath = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "cliente.log")
            IO.File.AppendAllText(logPath, DateTime.Now.ToString("HH:mm:ss") & "  " & msg & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Notifica a la UI para que muestre una alerta visual (la form decide que hacer).
    ''' </summary>
    Public AlPedirBeep As Action

    ''' <summary>
    ''' Notifica a la UI que se ha pedido apagar el PC remoto.
    ''' </summary>
    Public AlPedirApagado As Action

    ''' <summary>
    ''' Dispara un beep del sistema.
    ''' </summary>
    Private Sub Beep()
        Log("BEEP: iniciando")
        If AlPedirBeep IsNot Nothing Then
            Try
                AlPedirBeep.Invoke()
                Log("BEEP: callback ejecutado")
                Return
            Catch ex As Exception
                Log("BEEP: error en callback: " & ex.Message)
            End Try
        End If
        ' Reproducir tono audible directamente
        Try
            ' Intento 1: Alarm02.wav del sistema si existe
            Dim wav = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Media\Alarm02.wav")
            If IO.File.Exists(wav) Then
                Using p As New Media.SoundPlayer(wav)
                    p.Play()
                    Return
                End Using
            End If
        Catch ex As Exception
        End Try
        Try
            ' Intento 2: tono programatico con API Beep() de kernel32.dll
            KernelBeep_(1200, 300)
            Threading.Thread.Sleep(120)
            KernelBeep_(1200, 300)
            Threading.Thread.Sleep(120)
            KernelBeep_(1500, 400)
        Catch ex As Exception
        End Try
    End Sub

    ' --- API Beep() de kernel32.dll (ultima opcion, funciona en XP) ---
    Private Declare Function MessageBeep_ Lib "user32.dll" Alias "MessageBeep" (uType As UInteger) As Boolean

    Private Declare Function KernelBeep_ Lib "kernel32.dll" Alias "Beep" (freq As Integer, dur As Integer) As Boolean

    ''' <summary>
    ''' Genera mediante SoundPlayer un WAV en memoria con un pitido de 1000Hz durante 0,7s
    ''' y lo reproduce. No usa Windows Media Player ni deja archivos en disco.
    ''' </summary>
    Private Shared Sub ReproducirTono()
        Try
            Const sampleRate As Integer = 22050
            Const durSeg As Double = 0.7
            Dim total As Integer = CInt(sampleRate * durSeg)
            Dim datos = New Byte(total * 2 - 1) {}
            For i As Integer = 0 To total - 1
                Dim envolvente = 1.0
                ' Fade in primeros 200 samples, fade out en los ultimos 200
                If i < 200 Then envolvente = i / 200.0
                If i > total - 200 Then envolvente = (total - i) / 200.0
                Dim val = Math.Sin(2 * Math.PI * 1000 * i / sampleRate) * 0.6 * envolvente
                Dim sample = CInt(val * 32767)
                If sample > 32767 Then sample = 32767
                If sample < -32768 Then sample = -32768
                Dim bytes = BitConverter.GetBytes(Convert.ToInt16(sample))
                datos(i * 2) = bytes(0)
                datos(i * 2 + 1) = bytes(1)
            Next
            Using ms As New IO.MemoryStream()
                Using bw As New IO.BinaryWriter(ms, System.Text.Encoding.ASCII, True)
                    bw.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
                    bw.Write(36 + datos.Length)
                    bw.Write(System.Text.Encoding.ASCII.GetBytes("WAVE"))
                    bw.Write(System.Text.Encoding.ASCII.GetBytes("fmt "))
                    bw.Write(16)
                    bw.Write(Convert.ToInt16(1))
                    bw.Write(Convert.ToInt16(1))
                    bw.Write(sampleRate)
                    bw.Write(44100)
                    bw.Write(Convert.ToInt16(2))
                    bw.Write(Convert.ToInt16(16))
                    bw.Write(System.Text.Encoding.ASCII.GetBytes("data"))
                    bw.Write(datos.Length)
                    bw.Write(datos)
                    bw.Flush()
                End Using
                ms.Position = 0
                Using player As New Media.SoundPlayer(ms)
                    player.Play()
                End Using
            End Using
        Catch ex As Exception
            ' Silencioso
        End Try
    End Sub

    ''' <summary>
    ''' Apaga el PC remoto.
    ''' </summary>
    Private Sub Apagar()
        Log("APAGAR: iniciando")
        If AlPedirApagado IsNot Nothing Then
            Try
                AlPedirApagado.Invoke()
                Log("APAGAR: callback ejecutado")
                Return
            Catch ex As Exception
                Log("APAGAR: error en callback: " & ex.Message)
            End Try
        End If
        Log("APAGAR: sin callback, shutdown directo")
        ' Sin callback: apagado silencioso directo
        Try
            Process.Start("shutdown", "/s /t 60 /c ""Apagado remoto desde CoolWordPc""")
        Catch ex As Exception
            Log("APAGAR: shutdown fallo: " & ex.Message)
        End Try
    End Sub


    Private Function Peticion(metodo As String, ruta As String, cuerpo As String, tok As String) As String
        Try
            Dim req = CType(System.Net.WebRequest.Create(URL_SERVIDOR & ruta), HttpWebRequest)
            req.Method = metodo
            req.Timeout = 8000
            req.ReadWriteTimeout = 8000
            req.ContentType = "application/json; charset=utf-8"
            req.Accept = "application/json"
            req.Headers.Add("ngrok-skip-browser-warning", "true")
            If tok <> "" Then
                req.Headers.Add("Authorization", "Bearer " & tok)
            End If
            If cuerpo IsNot Nothing Then
                Dim datos = Encoding.UTF8.GetBytes(cuerpo)
                req.ContentLength = datos.Length
                Using stream = req.GetRequestStream()
                    stream.Write(datos, 0, datos.Length)
                End Using
            End If
            Using response = CType(req.GetResponse(), HttpWebResponse)
                Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Try
                    Using reader = New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                        Return reader.ReadToEnd()
                    End Using
                Catch
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function Deserializar(txt As String) As Dictionary(Of String, Object)
        Try
            Dim ser As New JavaScriptSerializer()
            Return ser.Deserialize(Of Dictionary(Of String, Object))(txt)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Escapar(s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "").Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' Genera un codigo legible y estable para identificar el PC (max 20 chars + "_" + hash de 4 hex).
    ''' Combina email + nombre + ip para que persista entre reinicios.
    ''' </summary>
    Private Function LimpiarCodigo(s As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c In s.ToLower()
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Dim limpio = sb.ToString()
        ' Si quedó vacío, devolver "pc"
        If limpio.Length = 0 Then Return "pc"
        ' Hash estilo FNV sobre la cadena original
        Dim hash As ULong = &HFFFFFFFF811C9DC5UL
        For Each ch In s
            hash = hash Xor CULng(AscW(ch))
            hash = CULng((CDec(hash) * 16777619D) Mod 18446744073709551616D)
        Next
        Dim sufijo = (hash And 65535UL).ToString("x4")
        Dim maxLen = 20
        If limpio.Length > maxLen Then limpio = limpio.Substring(0, maxLen)
        Return limpio & "_" & sufijo
    End Function

    ''' <summary>
    ''' Devuelve lo que diga la cadena, o -1 si no hay nada medido.
    ''' Se usa para que el servidor sepa que no hay temperatura real disponible.
    ''' </summary>
    Private Function NumeroOMenosUno(s As String) As Double
        If s Is Nothing Then Return -1
        s = s.Trim().Replace("°C", "").Replace("C", "").Replace("--", "-1").Replace(",", ".")
        Dim resultado As Double
        If Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, resultado) Then
            Return resultado
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Devuelve la primera IP local no-loopback y no-link-local encontrada.
    ''' </summary>
    Public Shared Function ObtenerIpLocal() As String
        Try
            For Each ni In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso
                   ni.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback Then
                    For Each ua In ni.GetIPProperties().UnicastAddresses
                        If ua.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            Dim ip = ua.Address.ToString()
                            ' Omitimos link-local (169.254.x.x)
                            If Not ip.StartsWith("169.254.") Then
                                Return ip
                            End If
                        End If
                    Next
                End If
            Next
        Catch
        End Try
        Return ""
    End Function
End Class
