' STAND-IN del servidor de cuentas de CoolWordPc (la API REST que el programa usa y que aquí no se puede
' tener). HttpListener en 127.0.0.1, puerto 3000 salvo que el segundo argumento diga otro; los datos en la
' carpeta del primer argumento:
'   cuentas.txt        una cuenta por línea: "email clave rol" (lo escribe quien prueba)
'   pcs.txt            las PCs vinculadas: "id codigo nombre"
'   historial-ID.txt   una lectura por línea: "fecha cpu gpu fan" (fecha yyyy-MM-ddTHH:mm:ss)
'   version.json       lo que sirve /descargas/version.json
' La última lectura y los comandos pendientes de cada PC quedan en memoria.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Answers HTTP requests on the loopback address one at a time: Main takes each context and runs
''' Atender under the candado lock, so the in-memory session tokens, last readings and per-PC
''' command queues are never touched by two requests at once, and they are lost when the process
''' ends. Atender parses the body as a JSON object, routes on path and method, and sends the
''' dictionary built by Ok or Falla, each carrying an ok flag; any exception becomes a 400 with its
''' message. Only POST api/pcs and GET resumen require a bearer token from api/login. Queued
''' commands are returned once by GET comandos and then removed, and Resumen aggregates the PC's
''' history file by period.
''' </summary>
Module ServidorCuentas
    Private carpeta As String
    Private ReadOnly json As New JavaScriptSerializer()
    Private ReadOnly sesiones As New Dictionary(Of String, String)
    Private ReadOnly ultimas As New Dictionary(Of Integer, String)
    Private ReadOnly comandos As New Dictionary(Of Integer, List(Of String))
    Private ReadOnly candado As New Object()

    Sub Main(args As String())
        carpeta = Path.GetFullPath(If(args.Length > 0, args(0), "."))
        Directory.CreateDirectory(carpeta)
        Dim puerto As String = If(args.Length > 1, args(1), "3000")
        Dim escucha As New HttpListener()
        escucha.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
        escucha.Start()
        Console.WriteLine("ServidorCuentas en http://127.0.0.1:" & puerto & " con datos en " & carpeta)
        Do
            Dim ctx As HttpListenerContext = escucha.GetContext()
            SyncLock candado
                Atender(ctx)
            End SyncLock
        Loop
    End Sub

    Private Sub Atender(ctx As HttpListenerContext)
        Dim codigo As Integer = 200
        Dim respuesta As Object
        Try
            Dim cuerpo As String
            Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                cuerpo = sr.ReadToEnd()
            End Using
            Dim datos = If(cuerpo.Trim() = "", New Dictionary(Of String, Object), json.Deserialize(Of Dictionary(Of String, Object))(cuerpo))
            Dim partes() As String = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim metodo As String = ctx.Request.HttpMethod
            Dim auth As String = If(ctx.Request.Headers("Authorization"), "")
            Dim email As String = Nothing
            If auth.StartsWith("Bearer ") Then sesiones.TryGetValue(auth.Substring(7), email)
            Dim ruta As String = String.Join("/", partes)

            If ruta = "api/ping" Then
                respuesta = Ok()
            ElseIf ruta = "descargas/version.json" AndAlso File.Exists(Path.Combine(carpeta, "version.json")) Then
                Enviar(ctx, 200, File.ReadAllText(Path.Combine(carpeta, "version.json")))
                Return
            ElseIf ruta = "api/login" AndAlso metodo = "POST" Then
                Dim cuenta = BuscarCuenta(CStr(Valor(datos, "email")), CStr(Valor(datos, "password")))
                If cuenta Is Nothing Then
                    codigo = 401 : respuesta = Falla("Email o contraseña incorrectos")
                Else
                    Dim token As String = Guid.NewGuid().ToString("N")
                    sesiones(token) = cuenta(0)
                    respuesta = Ok("token", token, "user", New Dictionary(Of String, Object) From {{"email", cuenta(0)}, {"rol", cuenta(2)}})
                End If
            ElseIf ruta = "api/pcs" AndAlso metodo = "POST" Then
                If email Is Nothing Then
                    codigo = 401 : respuesta = Falla("Falta el token")
                Else
                    respuesta = Ok("id", Vincular(CStr(Valor(datos, "codigo")), CStr(Valor(datos, "nombre"))))
                End If
            ElseIf partes.Length = 4 AndAlso partes(0) = "api" AndAlso partes(1) = "pcs" Then
                Dim id As Integer
                If Not Integer.TryParse(partes(2), id) OrElse Not PcExiste(id) Then
                    codigo = 404 : respuesta = Falla("PC desconocida")
                ElseIf partes(3) = "lectura" AndAlso metodo = "POST" Then
                    ultimas(id) = cuerpo
                    respuesta = Ok()
                ElseIf partes(3) = "historial" AndAlso metodo = "POST" Then
                    File.AppendAllText(Historial(id), String.Join(" ", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"), Numero(Valor(datos, "cpu")), Numero(Valor(datos, "gpu")), Numero(Valor(datos, "fan"))) & vbLf)
                    respuesta = Ok()
                ElseIf partes(3) = "comandos" AndAlso metodo = "GET" Then
                    Dim pendientes As New List(Of Object)
                    If comandos.ContainsKey(id) Then
                        For Each tipo In comandos(id)
                            pendientes.Add(New Dictionary(Of String, Object) From {{"tipo", tipo}})
                        Next
                        comandos.Remove(id)
                    End If
                    respuesta = Ok("comandos", pendientes)
                ElseIf partes(3) = "comandos" AndAlso metodo = "POST" Then
                    If Not comandos.ContainsKey(id) Then comandos(id) = New List(Of String)
                    comandos(id).Add(CStr(Valor(datos, "tipo")))
                    respuesta = Ok()
                ElseIf partes(3) = "resumen" AndAlso metodo = "GET" Then
                    If email Is Nothing Then
                        codigo = 401 : respuesta = Falla("Falta el token")
                    Else
                        respuesta = Resumen(id)
                    End If
                Else
                    codigo = 404 : respuesta = Falla("Ruta desconocida")
                End If
            Else
                codigo = 404 : respuesta = Falla("Ruta desconocida")
            End If
        Catch ex As Exception
            codigo = 400 : respuesta = Falla(ex.Message)
        End Try
        Enviar(ctx, codigo, json.Serialize(respuesta))
    End Sub

    Private Sub Enviar(ctx As HttpListenerContext, codigo As Integer, texto As String)
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(texto)
            ctx.Response.StatusCode = codigo
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    Private Function Ok(ParamArray pares As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object) From {{"ok", True}}
        For i As Integer = 0 To pares.Length - 1 Step 2
            d(CStr(pares(i))) = pares(i + 1)
        Next
        Return d
    End Function

    Private Function Falla(mensaje As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"ok", False}, {"error", mensaje}}
    End Function

    Private Function Valor(d As Dictionary(Of String, Object), clave As String) As Object
        Return If(d.ContainsKey(clave), d(clave), Nothing)
    End Function

    Private Function Numero(v As Object) As String
        Return Convert.ToDouble(If(v, -1), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function Lineas(archivo As String) As String()
        Dim ruta As String = Path.Combine(carpeta, archivo)
        Return If(File.Exists(ruta), File.ReadAllLines(ruta), New String() {})
    End Function

    Private Function BuscarCuenta(email As String, clave As String) As String()
        For Each linea In Lineas("cuentas.txt")
            Dim c() As String = linea.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If c.Length >= 3 AndAlso c(0) = email AndAlso c(1) = clave Then Return c
        Next
        Return Nothing
    End Function

    ' La misma PC (mismo codigo) conserva su id.
    Private Function Vincular(codigo As String, nombre As String) As Integer
        Dim ultimo As Integer = 0
        For Each linea In Lineas("pcs.txt")
            Dim p() As String = linea.Split(" "c)
            If p(1) = codigo Then Return Integer.Parse(p(0))
            ultimo = Math.Max(ultimo, Integer.Parse(p(0)))
        Next
        File.AppendAllText(Path.Combine(carpeta, "pcs.txt"), (ultimo + 1) & " " & codigo & " " & nombre & vbLf)
        Return ultimo + 1
    End Function

    Private Function PcExiste(id As Integer) As Boolean
        Return Lineas("pcs.txt").Any(Function(l) l.Split(" "c)(0) = id.ToString())
    End Function

    Private Function Historial(id As Integer) As String
        Return Path.Combine(carpeta, "historial-" & id & ".txt")
    End Function

    ' hoy, semana y mes: lecturas y cpu, gpu y fan _avg, _min y _max; las lecturas -1 no cuentan en las cifras.
    Private Function Resumen(id As Integer) As Dictionary(Of String, Object)
        Dim filas As New List(Of String())
        For Each linea In Lineas(Path.GetFileName(Historial(id)))
            Dim f() As String = linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length = 4 Then filas.Add(f)
        Next
        Dim r = Ok()
        Dim periodos As New Dictionary(Of String, DateTime) From {{"hoy", DateTime.Today}, {"semana", DateTime.Now.AddDays(-7)}, {"mes", DateTime.Now.AddDays(-30)}}
        Dim campos As String() = {"cpu", "gpu", "fan"}
        For Each periodo In periodos
            Dim enPeriodo = filas.Where(Function(f) DateTime.ParseExact(f(0), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) >= periodo.Value).ToList()
            Dim d As New Dictionary(Of String, Object) From {{"lecturas", enPeriodo.Count}}
            For k As Integer = 0 To 2
                Dim valores = enPeriodo.Select(Function(f) Double.Parse(f(k + 1), CultureInfo.InvariantCulture)).Where(Function(v) v <> -1).ToList()
                If valores.Count > 0 Then
                    d(campos(k) & "_avg") = Math.Round(valores.Average(), 1)
                    d(campos(k) & "_min") = valores.Min()
                    d(campos(k) & "_max") = valores.Max()
                End If
            Next
            r(periodo.Key) = d
        Next
        Return r
    End Function
End Module
