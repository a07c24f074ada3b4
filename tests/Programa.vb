Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit

' Los programas comparten puertos: las pruebas corren de a una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Una copia propia de la compilación, con QuadaLin.exe arrancado como lo arranca Main
''' (--barra) dentro de la red privada, y lo que se lee de él: su log, su configuración y la pantalla.</summary>
Public Class Programa
    Implements IDisposable

    Public Shared ReadOnly Compilado As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly COLOR_VERDE As Color = Color.FromArgb(74, 222, 128)
    Public Shared ReadOnly COLOR_ROJO As Color = Color.FromArgb(248, 113, 113)
    Public Shared ReadOnly COLOR_TEXTO As Color = Color.FromArgb(226, 232, 240)
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "quadalin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Hwmon As String
    Public ReadOnly Apagados As String
    Private proceso As Process
    Private ReadOnly extras As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Carpeta, "path"))
        For Each copia In {"QuadaLin.exe", "LibreHardwareMonitorLib.dll"}
            File.Copy(Path.Combine(Compilado, copia), Path.Combine(Carpeta, copia))
        Next
        Dim stub As String = Path.Combine(Carpeta, "path", "shutdown.exe")
        File.Copy(Path.Combine(Compilado, "shutdown.exe"), stub)
        Ejecutar("chmod", "+x " & stub)
        Apagados = Path.Combine(Carpeta, "path", "apagados.txt")
        Hwmon = Path.Combine(Carpeta, "hwmon")
        ' Con una cuenta guardada el arranque no abre el login (la prueba de la cuenta la borra).
        File.WriteAllLines(Archivo("servidor.dat"), {"ana@ejemplo.example", "clave1"})
    End Sub

    ''' <summary>LocalApplicationData del programa (XDG_DATA_HOME), donde queda el stand-in de adb y sus archivos.</summary>
    Public ReadOnly Property Adb As String
        Get
            Return Path.Combine(Carpeta, "datos")
        End Get
    End Property

    ''' <summary>Escribe un chip de hwmon: nombre y archivos ("temp1_input", "45000"...).</summary>
    Public Sub Chip(carpetaChip As String, nombre As String, ParamArray archivos As String())
        Dim c As String = Path.Combine(Hwmon, carpetaChip)
        Directory.CreateDirectory(c)
        File.WriteAllText(Path.Combine(c, "name"), nombre & vbLf)
        For i As Integer = 0 To archivos.Length - 1 Step 2
            File.WriteAllText(Path.Combine(c, archivos(i)), archivos(i + 1) & vbLf)
        Next
    End Sub

    ''' <summary>El equipo de la prueba de sensores: CPU, placa con fan y control, y un disco NVMe.</summary>
    Public Sub EquipoDePrueba()
        Chip("hwmon0", "coretemp", "temp1_input", "45000", "temp1_label", "Package id 0")
        Chip("hwmon1", "nct6775", "temp1_input", "38000", "temp3_input", "52000", "fan1_input", "1200", "pwm1", "128", "pwm1_enable", "5")
        Chip("hwmon2", "nvme", "temp1_input", "41000")
    End Sub

    Public Sub Iniciar(Optional esperarSensores As Boolean = True)
        Dim psi As New ProcessStartInfo("mono", "QuadaLin.exe --barra") With {.WorkingDirectory = Carpeta, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("QUADALIN_HWMON") = Hwmon
        psi.EnvironmentVariables("COOLWORDPC_SERVIDOR") = "http://127.0.0.1:3000"
        psi.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(Carpeta, "datos")
        psi.EnvironmentVariables("PATH") = Path.Combine(Carpeta, "path") & ":" & Environment.GetEnvironmentVariable("PATH")
        proceso = Process.Start(psi)
        If esperarSensores Then Esperar(Function() Log().Contains("SENSORES  CPU="), 40, "la primera lectura de sensores")
        Thread.Sleep(1500)
    End Sub

    ''' <summary>Termina el programa (sin cerrarlo: como un corte) y lo arranca otra vez en la misma carpeta.</summary>
    Public Sub Reiniciar()
        proceso.Kill() : proceso.WaitForExit(5000)
        Iniciar(False)
    End Sub

    ''' <summary>El id del proceso con ese texto en su línea de órdenes (pgrep -f).</summary>
    Public Shared Function Pid(lineaDeOrdenes As String) As Integer
        Return Integer.Parse(Ejecutar("pgrep", "-f """ & lineaDeOrdenes & """").Split(ControlChars.Lf)(0))
    End Function

    Public ReadOnly Property Vivo As Boolean
        Get
            Return proceso IsNot Nothing AndAlso Not proceso.HasExited
        End Get
    End Property

    ''' <summary>Arranca el stand-in del servidor de cuentas en el puerto 3000 con sus datos en servidor/.</summary>
    Public Function Servidor(ParamArray cuentas As String()) As String
        Dim datos As String = Path.Combine(Carpeta, "servidor")
        Directory.CreateDirectory(datos)
        File.WriteAllLines(Path.Combine(datos, "cuentas.txt"), cuentas)
        extras.Add(Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Compilado, "ServidorCuentas.exe") & """ """ & datos & """ 3000") With {.UseShellExecute = False, .RedirectStandardOutput = True}))
        Esperar(Function() PuertoAbierto(3000), 20, "el servidor de cuentas")
        Return datos
    End Function

    Public Function Archivo(nombre As String) As String
        Return Path.Combine(Carpeta, nombre)
    End Function

    Public Function Log() As String
        Return If(File.Exists(Archivo("QuadaLin.log")), File.ReadAllText(Archivo("QuadaLin.log")), "")
    End Function

    Public Shared Sub Esperar(condicion As Func(Of Boolean), segundos As Integer, que As String)
        Dim limite = DateTime.Now.AddSeconds(segundos)
        Do Until condicion()
            If DateTime.Now > limite Then Throw New TimeoutException("No llegó " & que)
            Thread.Sleep(250)
        Loop
    End Sub

    Public Shared Function PuertoAbierto(puerto As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", puerto)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function Ejecutar(programa As String, argumentos As String) As String
        Using p = Process.Start(New ProcessStartInfo(programa, argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return salida.Trim()
        End Using
    End Function

    ' ---- La pantalla (Xvfb) ----

    Public Shared Function Captura() As Bitmap
        Dim png As String = Path.Combine(Path.GetTempPath(), "captura-" & Guid.NewGuid().ToString("N") & ".png")
        Ejecutar("import", "-window root " & png)
        Dim b As New Bitmap(png)
        File.Delete(png)
        Return b
    End Function

    ''' <summary>Cuántos píxeles de ese color exacto hay en la franja de la barra (arriba), entre x0 y x1 (fracciones del ancho).</summary>
    Public Shared Function PixelesEnBarra(c As Color, Optional x0 As Double = 0, Optional x1 As Double = 1) As Integer
        Using b = Captura()
            Dim n As Integer = 0
            For y As Integer = 0 To 29
                For x As Integer = CInt(b.Width * x0) To CInt(b.Width * x1) - 1
                    If b.GetPixel(x, y).ToArgb() = c.ToArgb() Then n += 1
                Next
            Next
            Return n
        End Using
    End Function

    Public Shared Function ColorEn(x As Integer, y As Integer) As Color
        Using b = Captura()
            Return b.GetPixel(x, y)
        End Using
    End Function

    Public Shared Function AnchoPantalla() As Integer
        Using b = Captura()
            Return b.Width
        End Using
    End Function

    Public Shared Sub Clic(x As Integer, y As Integer, Optional boton As Integer = 1)
        Ejecutar("xdotool", "mousemove " & x & " " & y & " click " & boton)
        Thread.Sleep(700)
    End Sub

    ''' <summary>Alto en pantalla de cada ítem del menú de la barra abierto con clic derecho en (400, 15).</summary>
    Public Enum ItemMenu
        Opciones = 27
        Color = 56
        Estadisticas = 85
        BuscarActualizaciones = 107
        Creditos = 129
    End Enum

    ''' <summary>Alto en pantalla de cada ítem del menú de la bandeja (icono de trayer abajo a la derecha).</summary>
    Public Enum ItemBandeja
        MostrarBarra = 770
        Opciones = 799
        CambiarDeUsuario = 820
    End Enum

    Public Shared Sub Menu(item As ItemMenu)
        Clic(400, 15, 3)
        Clic(420, item)
    End Sub

    Public Shared Sub MenuBandeja(item As ItemBandeja)
        Clic(1585, 885, 3)
        Clic(1400, item)
    End Sub

    Public Shared Sub Tecla(tecla As String)
        Ejecutar("xdotool", "key " & tecla)
        Thread.Sleep(500)
    End Sub

    ''' <summary>Activa con un clic el aviso (MessageBox) con ese título y lo acepta con Enter.</summary>
    Public Shared Sub Aceptar(titulo As String)
        Dim r = EsperarVentana(titulo)
        Clic(r.X + 3, r.Y + 3)
        Tecla("Return")
    End Sub

    Public Shared Sub Escribir(texto As String)
        Ejecutar("xdotool", "type --delay 20 """ & texto & """")
    End Sub

    ''' <summary>La ventana visible más grande con ese nombre (expresión regular; cada control de Mono es
    ''' también una ventana con su texto): su rectángulo, o Nothing.</summary>
    Public Shared Function Ventana(titulo As String) As Rectangle?
        Dim mayor As Rectangle? = Nothing
        For Each id In Ejecutar("xdotool", "search --onlyvisible --name """ & titulo & """").Split(ControlChars.Lf)
            If id.Trim() = "" Then Continue For
            Dim g = Ejecutar("xdotool", "getwindowgeometry --shell " & id)
            Dim v = g.Split(ControlChars.Lf).Select(Function(l) l.Split("="c)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0), Function(p) Integer.Parse(p(1)))
            If Not mayor.HasValue OrElse v("WIDTH") * v("HEIGHT") > mayor.Value.Width * mayor.Value.Height Then mayor = New Rectangle(v("X"), v("Y"), v("WIDTH"), v("HEIGHT"))
        Next
        Return mayor
    End Function

    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(nombre As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XInternAtom(pantalla As IntPtr, nombre As String, soloSiExiste As Boolean) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XSendEvent(pantalla As IntPtr, ventana As IntPtr, propagar As Boolean, mascara As IntPtr, evento As Long()) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XCloseDisplay(pantalla As IntPtr) As Integer
    End Function

    ''' <summary>Cierra con la X las ventanas con ese nombre: les manda lo que manda el gestor de ventanas
    ''' (WM_DELETE_WINDOW; bajo Xvfb no hay gestor).</summary>
    Public Shared Sub CerrarConLaX(titulo As String)
        Dim pantalla = XOpenDisplay(IntPtr.Zero)
        For Each id In Ejecutar("xdotool", "search --onlyvisible --name """ & titulo & """").Split(ControlChars.Lf)
            If id.Trim() = "" Then Continue For
            ' XClientMessageEvent de 64 bits: type, serial, send_event, display, window, message_type, format, data.
            Dim evento(23) As Long
            evento(0) = 33
            evento(4) = Long.Parse(id)
            evento(5) = XInternAtom(pantalla, "WM_PROTOCOLS", False).ToInt64()
            evento(6) = 32
            evento(7) = XInternAtom(pantalla, "WM_DELETE_WINDOW", False).ToInt64()
            XSendEvent(pantalla, New IntPtr(evento(4)), False, IntPtr.Zero, evento)
        Next
        XCloseDisplay(pantalla)
        Thread.Sleep(700)
    End Sub

    Public Shared Function EsperarVentana(titulo As String, Optional segundos As Integer = 15) As Rectangle
        Dim r As Rectangle? = Nothing
        Esperar(Function()
                    r = Ventana(titulo)
                    Return r.HasValue
                End Function, segundos, "la ventana " & titulo)
        Thread.Sleep(500)
        Return r.Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In extras.Concat({proceso})
            Try
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill() : p.WaitForExit(5000)
            Catch
            End Try
        Next
        Thread.Sleep(300)
        Try
            Directory.Delete(Carpeta, True)
        Catch
        End Try
    End Sub
End Class
