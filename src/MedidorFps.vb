Imports System.Threading
Imports System.IO
Imports System.Globalization

''' <summary>Mide los FPS de la aplicación activa usando PresentMon.exe en modo CSV.
''' PresentMon captura los frames presentados por el sistema (ETW) y saca el tiempo
''' entre frames, sin necesitar inyectarse en ningún proceso.</summary>
Public Class MedidorFps
    Implements IDisposable

    Private _activo As Boolean = False
    ''' <summary>
    ''' _lock guards _fps and _aplicacion, which the reader thread writes while callers read them.
    ''' </summary>
    Private _fps As Double = -1.0    ' -1 = sin datos
    Private _aplicacion As String = ""
    Private _error As String = ""
    Private _proc As Process = Nothing
    Private _hiloLector As Thread = Nothing
    ''' <summary>
    ''' Detener sets this flag and both reader threads poll it. It is only checked between lines, so
    ''' a blocked ReadLine ends only when the stream closes.
    ''' </summary>
    Private _cancelar As Boolean = False
    Private _rutaPresentMon As String = ""
    Private _lock As New Object()

    Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef processId As Integer) As Integer

    ''' <summary>¿PresentMon está ejecutándose y funcionando?</summary>
    Public ReadOnly Property Activo As Boolean
        Get
            Return _activo
        End Get
    End Property

    ''' <summary>FPS actuales. Devuelve -1 si no hay datos o PresentMon no funciona.</summary>
    Public ReadOnly Property Fps As Double
        Get
            SyncLock _lock
                Return _fps
            End SyncLock
        End Get
    End Property

    ''' <summary>Nombre de la aplicación que tiene el foco</summary>
    Public ReadOnly Property Aplicacion As String
        Get
            SyncLock _lock
                Return _aplicacion
            End SyncLock
        End Get
    End Property

    ''' <summary>Último error producido (vacío si todo va bien)</summary>
    Public ReadOnly Property UltimoError As String
        Get
            Return _error
        End Get
    End Property

    ''' <summary>Devuelve la ruta de PresentMon.exe o "" si no está en la carpeta
    ''' de la aplicación ni en el directorio actual</summary>
    Public Shared Function BuscarPresentMon() As String
        Try
            Dim candidatos() As String = {
                Path.Combine(Application.StartupPath, "PresentMon.exe"),
                Path.Combine(Application.StartupPath, "PresentMon-2.6.0-x64.exe"),
                Path.Combine(Environment.CurrentDirectory, "PresentMon.exe")
            }
            For Each c In candidatos
                If File.Exists(c) Then Return c
            Next
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>Arranca PresentMon y el lector en hilo. Devuelve True si se pudo iniciar</summary>
    Public Function Iniciar(Optional rutaExe As String = "") As Boolean
        ' Calling Iniciar while already running is a no-op that returns True, and rutaExe is
        ' ignored.
        If _activo Then Return True
        _error = ""
        _fps = -1.0
        _aplicacion = ""
        ' Determinar la ruta del ejecutable
        _rutaPresentMon = If(rutaExe <> "", rutaExe, BuscarPresentMon())
        If _rutaPresentMon = "" OrElse Not File.Exists(_rutaPresentMon) Then
            _error = "PresentMon.exe no encontrado"
            Return False
        End If
        Try
            _cancelar = False
            ' Parámetros:
            '  --output_stdout       => emite el CSV por la salida estándar
            '  --stop_existing_session => cierra sesiones anteriores (evita bloqueos)
            '  --terminate_after_timed --timed 3600 => salida automática a los 60 min
            '  --no_track_display --no_track_input --no_track_gpu => minimizar overhead
            Dim start As New ProcessStartInfo()
            start.FileName = _rutaPresentMon
            start.Arguments = "--output_stdout --stop_existing_session --terminate_after_timed --timed 3600 --no_track_display --no_track_input --no_track_gpu"
            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            start.RedirectStandardError = True
            start.CreateNoWindow = True
            start.WindowStyle = ProcessWindowStyle.Hidden
            _proc = New Process()
            _proc.StartInfo = start
            _proc.EnableRaisingEvents = True
            If Not _proc.Start() Then
                _error = "No se pudo iniciar PresentMon"
                Return False
            End If
            _activo = True
            ' Hilo para leer stdout (el CSV)
            _hiloLector = New Thread(AddressOf LeerSalida)
            _hiloLector.IsBackground = True
            _hiloLector.Name = "FpsLector"
            _hiloLector.Start()
            ' Hilo para vaciar stderr (diagnósticos)
            Dim hiloErr As New Thread(Sub()
                                          Try
                                              While Not _cancelar AndAlso Not _proc.HasExited
                                                  If _proc.StandardError.ReadLine() Is Nothing Then Return
                                              End While
                                          Catch
                                          End Try
                                      End Sub)
            hiloErr.IsBackground = True
            hiloErr.Name = "FpsErr"
            hiloErr.Start()
            Return True
        Catch ex As Exception
            _error = "Error al iniciar: " & ex.Message
            ' Detener kills any started process and resets state, so a later Iniciar starts clean.
            Detener()
            Return False
        End Try
    End Function

    Private Sub LeerSalida()
        ' PresentMon emite CSV línea a línea. Primera línea = cabecera, el resto son filas de datos.
        Dim indiceMs As Integer = -1
        Dim indiceProc As Integer = -1
        Dim indicePid As Integer = -1
        Dim esCabecera As Boolean = True
        Try
            While Not _cancelar
                If _proc Is Nothing OrElse _proc.HasExited Then Exit While
                Dim linea As String = _proc.StandardOutput.ReadLine()
                If linea Is Nothing Then Exit While
                If esCabecera Then
                    esCabecera = False
                    ' This assumes no field contains a comma, since the split ignores CSV quoting.
                    Dim campos() As String = linea.Split(","c)
                    For i As Integer = 0 To campos.Length - 1
                        Dim nombre As String = campos(i).Trim()
                        If nombre = "msBetweenPresents" Then indiceMs = i
                        If nombre = "ProcessID" Then indicePid = i
                        ' If both columns are present, the later one wins.
                        If nombre = "Application" OrElse nombre = "ProcessName" Then indiceProc = i
                    Next
                Else
                    If indiceMs >= 0 Then
                        Dim campos() As String = linea.Split(","c)
                        If campos.Length > indiceMs Then
                            Dim textoMs As String = campos(indiceMs).Trim()
                            Dim ms As Double
                            ' Invariant culture parses "16.67" regardless of the locale's decimal
                            ' separator. Zero, negative or unparseable values are skipped, which
                            ' also avoids dividing by zero.
                            If Double.TryParse(textoMs, NumberStyles.Float, CultureInfo.InvariantCulture, ms) AndAlso ms > 0 AndAlso EsDeLaVentanaActiva(campos, indicePid) Then
                                ' Example: 16.67 ms between presents gives about 60 fps.
                                Dim fpsMomento As Double = 1000.0 / ms
                                Dim nombreApp As String = ""
                                If indiceProc >= 0 AndAlso campos.Length > indiceProc Then
                                    nombreApp = campos(indiceProc).Trim()
                                End If
                                ' Suavizado exponencial (EMA) para evitar saltos bruscos
                                SyncLock _lock
                                    ' The first valid sample after start or Detener is taken as
                                    ' is, since -1 marks no data.
                                    If _fps < 0 Then
                                        _fps = fpsMomento
                                    Else
                                        ' Each row weighs 30%. Example: a previous value of 60 and
                                        ' a row of 30 give 60*0.7 + 30*0.3 = 51.
                                        _fps = _fps * 0.7 + fpsMomento * 0.3
                                    End If
                                    ' Only rows of the active window's process feed the average
                                    ' (all rows where that can't be asked). The name is that of the
                                    ' latest row that carried one.
                                    If nombreApp <> "" Then _aplicacion = nombreApp
                                End SyncLock
                            End If
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            _error = "Error leyendo CSV: " & ex.Message
        End Try
        ' PresentMon terminó (solo, a los 60 min, o por un fallo): sin datos y sin medidor, así Iniciar lo vuelve a arrancar.
        SyncLock _lock
            _fps = -1.0
            _aplicacion = ""
        End SyncLock
        _activo = False
    End Sub

    ''' <summary>¿La fila es del proceso de la ventana activa? Sin columna ProcessID o sin esa consulta
    ''' (fuera de Windows) cuenta toda fila.</summary>
    Private Shared Function EsDeLaVentanaActiva(campos() As String, indicePid As Integer) As Boolean
        If indicePid < 0 OrElse campos.Length <= indicePid Then Return True
        Try
            Dim pid As Integer = 0
            GetWindowThreadProcessId(GetForegroundWindow(), pid)
            Return pid = 0 OrElse campos(indicePid).Trim() = pid.ToString()
        Catch
            Return True
        End Try
    End Function

    Public Sub Detener()
        _activo = False
        _cancelar = True
        Try
            If _proc IsNot Nothing Then
                If Not _proc.HasExited Then
                    ' Killing PresentMon closes its pipes, so a ReadLine blocked in either thread
                    ' returns Nothing and the loop ends.
                    Try : _proc.Kill() : Catch : End Try
                End If
                _proc.Dispose()
            End If
        Catch
        End Try
        _proc = Nothing
        Try
            ' The wait for the reader is at most 1.5 s. The stderr thread is not joined; it is a
            ' background thread.
            If _hiloLector IsNot Nothing AndAlso _hiloLector.IsAlive Then _hiloLector.Join(1500)
        Catch
        End Try
        _hiloLector = Nothing
        ' The values are reset after the reader stops or the wait times out.
        SyncLock _lock
            _fps = -1.0
            _aplicacion = ""
        End SyncLock
    End Sub

    ''' <summary>Color para el indicador de FPS</summary>
    Public Shared Function ColorPorFps(fps As Double) As Color
        ' Below 0 means no data. Then come three bands: 50 and above, 30 up to 50, and below 30.
        ' Example: 29.9 falls in the last band.
        If fps < 0 Then Return Color.FromArgb(148, 163, 184)
        If fps >= 50 Then Return Color.FromArgb(74, 222, 128)
        If fps >= 30 Then Return Color.FromArgb(250, 204, 21)
        Return Color.FromArgb(248, 113, 113)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Detener()
    End Sub
End Class
