Imports System.Threading
Imports System.Security.Principal
Imports System.IO

Public Module ProgramaCoolWordPc
    ''' <summary>
    ''' The mutex is kept in a module field so the instance lock stays referenced for the whole run.
    ''' </summary>
    Private mutexBarra As Mutex = Nothing

    Private Declare Function SetProcessDpiAwarenessContext Lib "user32.dll" (ByVal value As IntPtr) As Boolean
    Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    ''' <summary>Comprueba si el proceso actual se ejecuta con permisos de administrador.</summary>
    Public Function EsAdministrador() As Boolean
        Try
            Dim id As New WindowsPrincipal(WindowsIdentity.GetCurrent())
            ' Under UAC a non-elevated token of an admin account reports False, so this
            ' effectively checks elevation.
            Return id.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Busca la ruta de ADB en el PC (SDK de Android, Program Files, PATH...).
    ''' Devuelve Nothing si no se encuentra.</summary>
    Public Function BuscarAdbPc() As String
        Dim posibles() As String = {
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Android\Sdk\platform-tools\adb.exe"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Android\platform-tools\adb.exe")
        }
        For Each c In posibles
            If File.Exists(c) Then Return c
        Next
        ' Buscar en el PATH
        Dim pathVar As String = Environment.GetEnvironmentVariable("PATH")
        If pathVar IsNot Nothing Then
            ' An empty PATH entry yields plain "adb.exe", which is resolved against the current
            ' directory.
            For Each dir As String In pathVar.Split(";"c)
                Dim rutaCompleta As String = Path.Combine(dir, "adb.exe")
                If File.Exists(rutaCompleta) Then Return rutaCompleta
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>Indica si hay un dispositivo Android conectado por USB</summary>
    Public Function TelefonoConectado(adb As String) As Boolean
        If adb Is Nothing Then Return False
        Try
            Dim start As New ProcessStartInfo(adb, "devices")
            start.UseShellExecute = False
            start.CreateNoWindow = True
            start.RedirectStandardOutput = True
            Using proc As Process = Process.Start(start)
                ' The output is read to the end before WaitForExit, so adb can never block on a
                ' full output pipe.
                Dim salida As String = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit(4000)
                For Each linea In salida.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
                    Dim partes() As String = linea.Trim().Split({" "c, Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
                    ' Each line is "serial<TAB>state" and only the state "device" counts. The
                    ' header and unauthorized or offline entries never match.
                    If partes.Length >= 2 AndAlso partes(1) = "device" Then Return True
                Next
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>Comprueba si el puerto local 5057 está libre.</summary>
    Public Function PuertoLibre() As Boolean
        Dim l As System.Net.Sockets.TcpListener = Nothing
        Try
            ' This only tests whether loopback can be bound right now. The listener is stopped at
            ' once, so another program can still take the port afterwards.
            l = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 5057)
            l.Start()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Try
                If l IsNot Nothing Then l.Stop()
            Catch
            End Try
        End Try
    End Function

    <STAThread>
    Public Sub Main()
        ' Activa el DPI-Awareness para que Windows muestre los controles nítidos y
        ' no los estire borrosos en pantallas de alta resolución (125%, 150%, etc.).
        ' En versiones recientes de Windows 10 usa la API moderna; cae a la clásica si no está.
        Try
            ' If the newer API is missing, the call throws and the older one is used instead.
            SetProcessDpiAwarenessContext(New IntPtr(-4))
        Catch
            Try
                SetProcessDPIAware()
            Catch
            End Try
        End Try

        ' Aislamiento de instancia única: solo puede abrirse una instancia de CoolWordPc
        Dim creadoNuevo As Boolean
        ' The first instance owns the mutex. Any later instance returns here without showing
        ' anything.
        mutexBarra = New Mutex(True, "CoolWordPc_Barra_Unica", creadoNuevo)
        If Not creadoNuevo Then Return

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Detectar si se pide arrancar minimizado en la bandeja (autoarranque con Windows)
        Dim arrancarOculto As Boolean = False
        For Each a In Environment.GetCommandLineArgs()
            ' The match is case-insensitive and the argument may appear in any position.
            If a.ToLower() = "--bandeja" Then arrancarOculto = True
        Next

        ' Only exceptions on the UI thread reach this handler. Failures writing the log are
        ' ignored.
        AddHandler Application.ThreadException,
            New ThreadExceptionEventHandler(Sub(sender, e)
                                                Try
                                                    File.AppendAllText(Path.Combine(Application.StartupPath, "QuadaLin.log"),
                                                        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  ERROR NO CONTROLADO: " &
                                                        e.Exception.Message & Environment.NewLine & e.Exception.StackTrace & Environment.NewLine)
                                                Catch
                                                End Try
                                            End Sub)

        ' Con --barra se abre directamente el formulario principal sin pedir elevación.
        For Each a In Environment.GetCommandLineArgs()
            ' --barra skips the elevation check entirely.
            If a.ToLower() = "--barra" Then
                Application.Run(New CoolWordPc(arrancarOculto))
                Exit Sub
            End If
        Next

        ' Pedir permisos de administrador antes de mostrar la interfaz:
        ' se relanza el ejecutable elevado y se cierra esta instancia.
        If Not EsAdministrador() Then
            ' If the UAC prompt is declined, the program exits without showing any window.
            Try
                Dim infoElevar As New ProcessStartInfo(Application.ExecutablePath)
                infoElevar.Verb = "runas"
                infoElevar.UseShellExecute = True
                infoElevar.WorkingDirectory = Application.StartupPath
                ' Only --bandeja is forwarded to the elevated instance; other arguments are
                ' dropped.
                If arrancarOculto Then infoElevar.Arguments = "--bandeja"
                Process.Start(infoElevar)
            Catch ex As Exception
                ' El usuario ha rechazado el prompt UAC o hay alguna restricción
            End Try
            ' Liberar mutex antes de cerrar: el proceso elevado es el que va a correr
            mutexBarra.ReleaseMutex()
            mutexBarra.Close()
            ' This path runs whether or not the elevated launch succeeded.
            Exit Sub
        End If

        ' Ya elevado: directamente al formulario principal.
        Application.Run(New CoolWordPc(arrancarOculto))
    End Sub
End Module
