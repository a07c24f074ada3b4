Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class CoolWordPc
    Inherits Form

    ' ==========================================================================
    '   CONFIGURACION REMOTA por WebSocket (puerto 5060).
    '   HttpListener de Mono no trae WebSocket: se escucha con TcpListener y se
    '   hace el handshake y los frames de texto de la RFC 6455, un cliente tras otro.
    '   Cada mensaje es una línea "clave=valor" de QuadaLin.cfg.
    ' ==========================================================================

    Private Shared ReadOnly CLAVES_CONFIG As String() = {"color", "ubicacion", "reloj", "altura", "anchoPct", "verIp", "verFan", "verFecha", "soloBandeja", "verFps"}

    ''' <summary>
    ''' Never returns once the port is open: it loops forever on a blocking accept, so calling it on
    ''' the UI thread would freeze the form. Clients are served strictly one after another. The
    ''' Using closes each connection when its handler returns or throws, and the catch logs the
    ''' error and goes back to accepting, so one bad client does not stop the server. If the port
    ''' cannot be opened, the error is logged and nothing listens.
    ''' </summary>
    Private Sub IniciarServidorConfiguracionWebSocket()
        Dim escucha As TcpListener
        Try
            escucha = New TcpListener(IPAddress.Any, 5060)
            escucha.Start()
            RegistrarEvento("CONFIG WebSocket escuchando en puerto 5060")
        Catch ex As Exception
            RegistrarEvento("ERROR: no se pudo abrir el puerto 5060: " & ex.Message)
            Return
        End Try
        Do
            Try
                Using c As TcpClient = escucha.AcceptTcpClient()
                    AtenderClienteConfiguracion(c.GetStream())
                End Using
            Catch ex As Exception
                RegistrarEvento("CONFIG WebSocket: " & ex.Message)
            End Try
        Loop
    End Sub

    Private Sub AtenderClienteConfiguracion(ns As NetworkStream)
        ' Handshake: cabeceras HTTP hasta la línea vacía, se responde con la clave aceptada.
        Dim cabeceras As New StringBuilder()
        ' Reads one byte at a time so that nothing past the blank line that ends the headers is
        ' taken from the stream. A client that closes before that line simply ends the session.
        Do Until cabeceras.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = ns.ReadByte()
            If b < 0 Then Return
            cabeceras.Append(ChrW(b))
        Loop
        Dim m = RegularExpressions.Regex.Match(cabeceras.ToString(), "Sec-WebSocket-Key:\s*(\S+)", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return
        ' The client's key plus the fixed GUID from RFC 6455, hashed with SHA-1 and
        ' Base64-encoded, is what the browser checks in Sec-WebSocket-Accept. Any other value
        ' makes it drop the connection.
        Dim clave As String = m.Groups(1).Value & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
        Dim aceptada As String = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(clave)))
        Dim respuesta As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                          "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & aceptada & vbCrLf & vbCrLf)
        ns.Write(respuesta, 0, respuesta.Length)

        ' GuardarConfig runs on the UI thread through Invoke so that the file exists before it is
        ' read. The client's first message is then the whole file, with lines joined by LF.
        If Not File.Exists(rutaConfig) Then Me.Invoke(New Action(AddressOf GuardarConfig))
        EnviarTextoWebSocket(ns, String.Join(vbLf, File.ReadAllLines(rutaConfig)))
        ' Each text message is answered with either the updated file or an error line. A close
        ' frame, or a Nothing from the reader, ends the session.
        Do
            Dim mensaje As String = LeerTextoWebSocket(ns)
            If mensaje Is Nothing Then Return
            EnviarTextoWebSocket(ns, AplicarLineaConfiguracion(mensaje))
        Loop
    End Sub

    ' Reemplaza la línea de esa clave en QuadaLin.cfg, la barra lo relee y lo aplica como Opciones;
    ' responde con la configuración entera o con un error sin tocar nada.
    Private Function AplicarLineaConfiguracion(linea As String) As String
        ' Only the ends of the line are trimmed. "color = 5" splits into the key "color " and is
        ' rejected, and a value that itself contains '=' gives three parts and is rejected too.
        ' Key matching against CLAVES_CONFIG is case-sensitive.
        linea = linea.Trim()
        Dim p() As String = linea.Split("="c)
        If p.Length <> 2 OrElse Array.IndexOf(CLAVES_CONFIG, p(0)) < 0 Then
            Return "ERROR: se espera clave=valor con una clave de QuadaLin.cfg"
        End If
        If p(0) = "color" AndAlso Not Integer.TryParse(p(1), Nothing) Then Return "ERROR: color es un entero ARGB"
        Dim lineas As New List(Of String)(File.ReadAllLines(rutaConfig))
        ' The first line that begins with "key=" is replaced. If the key is missing from the file,
        ' the line is appended at the end.
        Dim i As Integer = lineas.FindIndex(Function(l) l.StartsWith(p(0) & "="))
        If i >= 0 Then lineas(i) = linea Else lineas.Add(linea)
        File.WriteAllLines(rutaConfig, lineas)
        Me.Invoke(New Action(Sub()
                                 ' The FPS flag and the location are captured before CargarConfig
                                 ' rereads the file. This way only a real change restarts the
                                 ' meter or registers the bar on a new edge. Height and tray-only
                                 ' mode are reapplied only when that key was sent.
                                 Dim fpsAntes As Boolean = mostrarFps, ubicacionAntes As String = ubicacion
                                 CargarConfig()
                                 If mostrarFps <> fpsAntes Then AplicarFps(mostrarFps)
                                 If p(0) = "soloBandeja" Then AplicarModoSoloBandeja(iniciarSoloBandeja)
                                 If p(0) = "altura" Then AplicarAlturaPersonalizada()
                                 If ubicacion <> ubicacionAntes Then AplicarUbicacion()
                                 ColocarAppBar()
                                 panelBarra.Invalidate()
                             End Sub))
        RegistrarEvento("CONFIG remota: " & linea)
        Return String.Join(vbLf, lineas)
    End Function

    ' Lee un mensaje de texto (los frames del cliente vienen enmascarados); Nothing si el cliente cierra.
    Private Function LeerTextoWebSocket(ns As Stream) As String
        Do
            Dim b0 As Integer = ns.ReadByte()
            Dim b1 As Integer = ns.ReadByte()
            If b0 < 0 OrElse b1 < 0 Then Return Nothing
            ' A 7-bit length of 126 means a 2-byte big-endian length follows, and 127 means an
            ' 8-byte one. For example, 126 followed by 0x01 0x2C gives 1*256+44 = 300.
            Dim largo As Long = b1 And &H7F
            If largo >= 126 Then
                Dim extendido(If(largo = 126, 1, 7)) As Byte
                LeerExacto(ns, extendido)
                largo = 0
                For Each x As Byte In extendido
                    largo = largo * 256 + x
                Next
            End If
            Dim mascara(3) As Byte
            ' The mask stays all zero when the mask bit is clear, so the XOR below then leaves the
            ' data unchanged.
            If (b1 And &H80) <> 0 Then LeerExacto(ns, mascara)
            Dim datos(CInt(largo) - 1) As Byte
            LeerExacto(ns, datos)
            For j As Integer = 0 To datos.Length - 1
                datos(j) = datos(j) Xor mascara(j Mod 4)
            Next
            ' Only opcode 1 (text) and opcode 8 (close) return. Any other frame, such as a ping or
            ' a continuation, is read in full and dropped, and the loop waits for the next frame.
            Select Case b0 And &HF
                Case 1 : Return Encoding.UTF8.GetString(datos)
                Case 8 : Return Nothing
            End Select
        Loop
    End Function

    Private Sub LeerExacto(ns As Stream, buffer As Byte())
        Dim leidos As Integer = 0
        While leidos < buffer.Length
            ' Stream.Read may return fewer bytes than asked, so it loops until the buffer is full.
            ' A return of 0 means the peer closed, and the exception goes up to the accept loop's
            ' catch.
            Dim n As Integer = ns.Read(buffer, leidos, buffer.Length - leidos)
            If n <= 0 Then Throw New EndOfStreamException()
            leidos += n
        End While
    End Sub

    Private Sub EnviarTextoWebSocket(ns As Stream, texto As String)
        Dim datos As Byte() = Encoding.UTF8.GetBytes(texto)
        ' 0x81 sets FIN and the text opcode, so each message goes out as a single unmasked frame.
        Dim cabecera As New List(Of Byte) From {&H81}
        If datos.Length < 126 Then
            cabecera.Add(CByte(datos.Length))
        Else
            ' 126 marks the two-byte big-endian length form. A 300-byte reply is sent as 0x81,
            ' 126, 0x01, 0x2C.
            cabecera.AddRange(New Byte() {126, CByte(datos.Length >> 8 And &HFF), CByte(datos.Length And &HFF)})
        End If
        ns.Write(cabecera.ToArray(), 0, cabecera.Count)
        ns.Write(datos, 0, datos.Length)
    End Sub

    ' Barrido inicial: borra los *.log propios junto al ejecutable que nadie escribió en más de 30 días.
    Private Sub BarrerCachesViejosAlArrancar()
        Dim borrados As Integer = 0
        Try
            For Each archivo As String In Directory.GetFiles(Application.StartupPath, "*.log")
                ' Age is measured from the last write time. A file last written 31 days ago is
                ' deleted, and one written exactly 30 days ago is kept.
                If (DateTime.Now - File.GetLastWriteTime(archivo)).TotalDays > 30 Then
                    File.Delete(archivo)
                    borrados += 1
                End If
            Next
        Catch ex As Exception
            ' An exception stops the sweep at that file, but the summary line below still logs how
            ' many files had been deleted up to then.
            RegistrarEvento("Barrido de caches: " & ex.Message)
        End Try
        RegistrarEvento("Barrido de caches: " & borrados & " archivos viejos borrados")
    End Sub

End Class
