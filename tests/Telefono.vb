Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>El teléfono de las pruebas: escucha en 5058 como la app, y el PC se le conecta (tras su sondeo).</summary>
Public Class Telefono
    Implements IDisposable

    ''' <summary>
    ''' Listens on 5058 from construction until Dispose, so only one Telefono can exist at a time.
    ''' </summary>
    Private ReadOnly escucha As New TcpListener(IPAddress.Any, 5058)
    Private cliente As TcpClient
    Private lector As StreamReader

    Public Sub New()
        escucha.Start()
    End Sub

    ''' <summary>Espera la conexión que saluda ({"tipo":"hola"...}) y devuelve ese saludo.</summary>
    Public Function EsperarSaludo() As String
        ' Polls for up to 60 seconds, sleeping 100 ms whenever no connection is pending. Each
        ' accepted connection gets 5 seconds to send a line.
        Dim limite = DateTime.Now.AddSeconds(60)
        Do While DateTime.Now < limite
            If Not escucha.Pending() Then Threading.Thread.Sleep(100) : Continue Do
            Dim c = escucha.AcceptTcpClient()
            c.ReceiveTimeout = 5000
            Dim r As New StreamReader(c.GetStream(), Encoding.UTF8)
            Try
                Dim linea = r.ReadLine()
                ' A connection that closes or times out without a line is dropped, and the loop
                ' waits for the next one. The first connection that sends a line is kept for Leer
                ' and Enviar.
                If linea IsNot Nothing Then
                    cliente = c : lector = r
                    Return linea
                End If
            Catch
            End Try
            c.Close()
        Loop
        Throw New TimeoutException("El PC no se conectó al teléfono")
    End Function

    ''' <summary>
    ''' Leer and Enviar need a prior successful EsperarSaludo, because until then cliente and lector
    ''' are Nothing.
    ''' </summary>
    Public Function Leer() As String
        Return lector.ReadLine()
    End Function

    Public Sub Enviar(comando As String)
        ' Commands are newline-terminated UTF-8, one per line.
        Dim b = Encoding.UTF8.GetBytes(comando & vbLf)
        cliente.GetStream().Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' Closes the kept connection if there is one, then stops listening so port 5058 is free for
    ''' the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If cliente IsNot Nothing Then cliente.Close()
        escucha.Stop()
    End Sub
End Class
