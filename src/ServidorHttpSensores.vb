Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>Servidor HTTP para la app de Android (HttpListener): GET /nombre, GET /sensores,
''' POST /beep y POST /apagar; cualquier otra ruta responde 404. Atiende fuera del hilo de la
''' interfaz: los callbacks ya pasan al hilo de la UI por su cuenta.</summary>
Public Class ServidorHttpSensores

    ''' <summary>
    ''' The owner sets these callbacks. Responder calls them from thread-pool threads, so an unset
    ''' one throws and that request answers 500.
    ''' </summary>
    Public ObtenerNombre As Func(Of String)
    Public ObtenerDatos As Func(Of String)
    Public AlPedirBeep As Action
    Public AlPedirApagado As Action

    Private ReadOnly puerto As Integer
    Private listener As HttpListener

    Public Sub New(puerto As Integer)
        Me.puerto = puerto
    End Sub

    Public ReadOnly Property Activo As Boolean
        Get
            ' The field is copied to a local so that a concurrent Detener setting it to Nothing
            ' between the two checks cannot cause a null access.
            Dim l = listener
            Return l IsNot Nothing AndAlso l.IsListening
        End Get
    End Property

    ''' <summary>Abre el puerto y arranca el hilo que atiende. False si el puerto no se pudo abrir.</summary>
    Public Function Iniciar() As Boolean
        Try
            listener = New HttpListener()
            ' The "+" prefix binds every host name on the port. On Windows this may need
            ' administrator rights or a URL reservation, and otherwise Start throws and Iniciar
            ' returns False.
            listener.Prefixes.Add("http://+:" & puerto & "/")
            listener.Start()
        Catch ex As Exception
            listener = Nothing
            Return False
        End Try
        Dim hilo As New Thread(AddressOf Atender)
        ' A background thread does not keep the process alive after the rest of the program exits.
        hilo.IsBackground = True
        hilo.Start()
        Return True
    End Function

    Private Sub Atender()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch
                Exit Do
            End Try
            ' Each request runs on the thread pool, so a slow callback does not hold up accepting
            ' the next one.
            ThreadPool.QueueUserWorkItem(Sub(o) Responder(ctx))
        Loop
    End Sub

    Private Sub Responder(ctx As HttpListenerContext)
        Dim codigo As Integer = 200
        Dim tipo As String = "application/json; charset=utf-8"
        Dim cuerpo As String
        Try
            ' The trailing slash is removed and the path lower-cased, so "/Sensores/" matches
            ' "/sensores". The root path becomes empty and falls through to 404.
            Dim ruta As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
            Dim metodo As String = ctx.Request.HttpMethod.ToUpperInvariant()
            If metodo = "GET" AndAlso ruta = "/nombre" Then
                tipo = "text/plain; charset=utf-8"
                cuerpo = ObtenerNombre()
            ElseIf metodo = "GET" AndAlso ruta = "/sensores" Then
                cuerpo = ObtenerDatos()
            ElseIf metodo = "POST" AndAlso ruta = "/beep" Then
                AlPedirBeep()
                cuerpo = "{""ok"":true}"
            ElseIf metodo = "POST" AndAlso ruta = "/apagar" Then
                AlPedirApagado()
                cuerpo = "{""ok"":true}"
            Else
                codigo = 404
                cuerpo = "{""ok"":false,""error"":""no encontrado""}"
            End If
        Catch ex As Exception
            codigo = 500
            cuerpo = "{""ok"":false}"
        End Try
        ' Write failures, such as a client that already disconnected, are ignored and that
        ' response is lost.
        Try
            Dim datos As Byte() = Encoding.UTF8.GetBytes(cuerpo)
            ctx.Response.StatusCode = codigo
            ctx.Response.ContentType = tipo
            ctx.Response.ContentLength64 = datos.Length
            ctx.Response.OutputStream.Write(datos, 0, datos.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    Public Sub Detener()
        Try
            If listener IsNot Nothing Then listener.Close()
        Catch
        End Try
        ' The field is cleared even if Close failed, so Activo reports False and a later Iniciar
        ' builds a new listener.
        listener = Nothing
    End Sub
End Class
