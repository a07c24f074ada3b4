' Builds a borderless, full-width bar window with a tray icon and dark context menus, and manages
' launch-at-logon through the per-user Run registry key. The constructor works in a fixed order:
' form style, then the double-buffered panel that paints the bar, then the panel's menu, timers,
' configuration, form event handlers, a system foreground-change hook and the tray icon. Whenever
' another process's window takes the foreground, the hook queues AplicarTopMost onto the UI
' thread. Hiding to the tray removes the bar's appbar reservation before hiding. Restoring shows
' the window, registers the appbar again and schedules FinalizarReaplicarBarra after 150 ms. Two
' flags track the hidden state: modoBandeja and soloBandeja.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class CoolWordPc
    Inherits Form

    ''' <summary>
    ''' Shared palette, set once per process before any instance exists, so instance fields below
    ''' can copy these colors in their initializers.
    ''' </summary>
    Private Shared COLOR_FONDO As Color = Color.FromArgb(15, 23, 42)
    Private Shared COLOR_TEXTO As Color = Color.FromArgb(226, 232, 240)
    Private Shared COLOR_SUAVE As Color = Color.FromArgb(148, 163, 184)
    Private Shared COLOR_VERDE As Color = Color.FromArgb(74, 222, 128)
    Private Shared COLOR_ROJO As Color = Color.FromArgb(248, 113, 113)
    ''' <summary>
    ''' No initializer here, so these two hold the default empty Color until something assigns them.
    ''' </summary>
    Private Shared COLOR_ALERTA As Color
    Private Shared COLOR_VERDE_TEMP As Color
    Private Shared COLOR_FRIO As Color = Color.FromArgb(96, 165, 250)
    Private lblEstado As Label
    Private lblDetalle As Label
    Private lblConexion As Label
    Private lblTempCpu As Label
    Private lblPlacaTemps As Label
    Private lblTempDiscos As Label
    Private lblRpm As Label
    Private lblSensoresInfo As Label
    Private tabla As TableLayoutPanel
    Private panelBarra As Panel
    Private textoCpu As String = "—"
    Private textoPlaca As String = "—"
    Private textoDiscos As String = "—"
    Private textoCooler As String = "—"
    ''' <summary>
    ''' A Const can be used before the line that declares it, so this field starts with the
    ''' NOMBRE_REGISTRO text.
    ''' </summary>
    Private estadoTexto As String = NOMBRE_REGISTRO
    ' Visual y versión compartida:
    Private Const VERSION_APP As String = "3.6"
    Private Shared COLOR_AMARILLO As Color = Color.FromArgb(250, 204, 21)
    Private Shared COLOR_CELESTE As Color = Color.FromArgb(56, 189, 248)
    Private estadoColor As Color = COLOR_SUAVE
    Private cpuColor As Color = COLOR_TEXTO
    Private textoGpu As String = "—"
    Private gpuColor As Color = COLOR_TEXTO
    Private placaColor As Color = COLOR_TEXTO
    Private discosColor As Color = COLOR_TEXTO
    Private menuContextual As ContextMenuStrip
    Private colorBarra As Color = COLOR_FONDO
    Private ubicacion As String = "Arriba" ' "Arriba" o "Abajo" — en qué borde está anclada
    Private mostrarReloj As Boolean = True
    Private mostrarIp As Boolean = True    ' mostrar IP en la barra
    Private mostrarFan As Boolean = True    ' mostrar velocidad del ventilador
    Private mostrarFecha As Boolean = True   ' mostrar fecha junto a la hora
    Private cerrandoConfirmado As Boolean = False  ' el cerrado ya fue confirmado por el usuario
    Private timerAlerta As Timer              ' parpadeo rojo cuando hay temperatura crítica
    Private contadorAlerta As Integer = 0     ' veces que lleva parpadeando
    Private totalAlerta As Integer = 0        ' veces que debe parpadear en total
    Private parpadeoRojo As Boolean = False   ' estado actual del parpadeo
    Private modoBandeja As Boolean = False    ' true cuando la barra está minimizada en bandeja
    ''' <summary>
    ''' The per-user Run key: Windows launches each value under it at logon. AutoarranqueActivo
    ''' reads this key and ConfigurarAutoarranque writes it.
    ''' </summary>
    Private rutaRegistro As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' One string serves as the window title, the tray tooltip and the name of the Run value, so
    ''' changing it orphans any Run entry already written under the old name.
    ''' </summary>
    Private Const NOMBRE_REGISTRO As String = "CoolWordPc"
    Private textoHora As String = ""
    Private textoUsuario As String = ""
    Private usuarioColor As Color = Color.FromArgb(51, 65, 85)
    Private mostrarFps As Boolean = False
    ' Auto-update: consulta periódica al servidor (silenciosa, diferida).
    Private Const VERSION_JSON_URL As String = "/descargas/version.json"
    Private ultimaVerificacion As DateTime = DateTime.MinValue
    Private actualizacionAvisada As Boolean = False
    ' Medidor de FPS (presentmon.exe por cada juego).
    Private medidorFps As MedidorFps = Nothing
    Private textoFps As String = ""
    Private fpsColor As Color = COLOR_SUAVE
    Private textoIp As String = ""
    Private timerReloj As Timer
    ' Timer para mantener la TopMost de la barra (otras apps pueden tirarla atrás)
    Private timerTopMost As Timer
    Private gifCooler As GifAnimado
    Private gifUsuario As GifAnimado
    Private iconoFan As Bitmap
    Private timerGif As Timer
    Private tray As NotifyIcon
    Private menuTray As ContextMenuStrip
    ' Solo bandeja:
    Private soloBandeja As Boolean = False    ' true cuando está oculta, solo en la bandeja
    Private iniciarSoloBandeja As Boolean = False
    ''' <summary>
    ''' Resolved against the executable's folder, not the working directory, so the file is found
    ''' however the program is started.
    ''' </summary>
    Private rutaConfig As String = IO.Path.Combine(Application.StartupPath, "QuadaLin.cfg") ' archivo de configuración
    Private Const WM_APPBAR As Integer = &H401        ' API Windows: mensaje base para las barras laterales (AppBar)
    Private Const ABM_NEW As Integer = &H0            ' AppBar: dar de alta esta ventana como barra
    Private Const ABM_REMOVE As Integer = &H1            ' AppBar: darla de baja
    Private Const ABM_QUERYPOS As Integer = &H2           ' AppBar: pedirle a Windows dónde puede ocupar
    Private Const ABM_SETPOS As Integer = &H3           ' AppBar: fijarle la posición y tamaño reservado
    Private Const ABN_POSCHANGED As Integer = &H1            ' AppBar: notificación de Windows de que cambió una posición
    ''' <summary>
    ''' These four values are the edge codes that the APPBARDATA edge field uses: left 0, top 1,
    ''' right 2, bottom 3.
    ''' </summary>
    Private Const ABE_TOP As Integer = &H1            ' AppBar borde superior
    Private Const ABE_BOTTOM As Integer = &H3            ' AppBar borde inferior
    Private Const ABE_LEFT As Integer = &H0            ' AppBar borde izquierdo
    Private Const ABE_RIGHT As Integer = &H2            ' AppBar borde derecho
    Private Const SWP_NOZORDER As Integer = &H4            ' API SetWindowPos: no tocar el orden Z
    Private Const SWP_NOACTIVATE As Integer = &H10           ' API SetWindowPos: no activar la ventana
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_SHOWWINDOW As Integer = &H40
    ''' <summary>
    ''' Written in decimal: 126 is 0x7E, 26 is 0x1A and 736 is 0x2E0, the usual Win32 message
    ''' numbers.
    ''' </summary>
    Private Const WM_DISPLAYCHANGE As Integer = 126  ' La resolución/pantallas cambiaron
    Private Const WM_SETTINGCHANGE As Integer = 26   ' Cambio de apariencia (barra de tareas)
    Private Const WM_DPICHANGED As Integer = 736  ' Cambio de escalado (%) del monitor
    ''' <summary>
    ''' Special insert-after handles for SetWindowPos: -1 puts the window in the always-on-top band
    ''' and -2 takes it out of that band.
    ''' </summary>
    Private Shared HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared HWND_NOTOPMOST As IntPtr = New IntPtr(-2)
    Private Const EVENT_SYSTEM_FOREGROUND As UInteger = 3UI      ' API Win32: el foreground cambió (otra ventana toma el frente)
    Private Const WINEVENT_OUTOFCONTEXT As UInteger = &H0UI
    Private Const WINEVENT_SKIPOWNPROCESS As UInteger = &H2UI
    ''' <summary>
    ''' Handle returned by SetWinEventHook and the value UnhookWinEvent needs. It stays Zero if
    ''' installing the hook failed.
    ''' </summary>
    Private _hookForeground As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Holds the delegate for as long as the form lives. Native code keeps only a function pointer,
    ''' so without this field the garbage collector could free the delegate while Windows still
    ''' calls it.
    ''' </summary>
    Private _hookProc As WinEventDelegate
    ' appbar (reserva de espacio): para que la barra separe las ventanas
    Private appBarRegistrada As Boolean = False
    ' alto de la barra (lo recalcula ColocarAppBar)
    Private altoBarra As Integer = 40   ' Alto actual de la barra
    ''' <summary>
    ''' The interval is set to 3000 ms in the constructor. The timer is created there but not
    ''' started.
    ''' </summary>
    Private timerConexion As Timer ' revisa cada 3 s que los procesos sigan vivos
    Private timerSensores As Timer
    Private adbRuta As String
    Private serial As String
    Private proceso As Process
    ' activación
    Private activado As Boolean = False
    Private pulsaciones As Integer = 0
    Private computadora As LibreHardwareMonitor.Hardware.Computer
    Private lecturas As Integer = 0
    ' servidor local:
    Private servidor As Net.Sockets.TcpListener
    Private hiloServidor As Threading.Thread
    Private clienteWifi As Net.Sockets.TcpClient
    Private hiloWifi As Threading.Thread
    Private ipTelefono As String
    ''' <summary>
    ''' NaN compares unequal to every value, itself included, so any equality test against a fresh
    ''' reading fails while these still hold their initial value.
    ''' </summary>
    Private ultimaCpu As Double = Double.NaN
    Private ultimoFan As Integer = -1
    Private ultimaGpu As Double = Double.NaN
    Private ultimaPlaca1 As Double = Double.NaN
    Private ultimaPlaca3 As Double = Double.NaN
    Private ultimaIp As String = ""
    Private controlesFan As New List(Of String())
    Private nombresFan As New List(Of String)
    Private fanGpuDisponible As Boolean = False
    Private fanPendiente As Integer = -1
    Private rpmGpu As Integer = -1
    Private textoFanGpu As String = "—"
    Private fanAplicado As Integer = -1
    Private adl As ControlFanAdl
    ' alto de la barra elegido a mano (0 = automático).
    Private alturaPersonalizada As Integer = 0
    ' ancho de la barra como % de la pantalla
    ''' <summary>
    ''' A percentage of the screen width; for example, 80 on a 1920 px screen gives 1536 px.
    ''' </summary>
    Private anchoPorcentaje As Integer = 80 'porcentaje de ancho del panel centrado
    ''' <summary>
    ''' ReadOnly with no assignment in the shown constructor, so it stays False for every instance.
    ''' </summary>
    Private ReadOnly noEncima As Boolean = False
    Private ultimoRect As Rectangle = Rectangle.Empty
    Private colocando As Boolean = False
    Private ultimoColocado As Long = 0
    Private servidorHttp As ServidorHttpSensores
    Private cliente As ClienteServidor 'conexion como PC al servidor de sensores
    Private rutaCredenciales As String = IO.Path.Combine(Application.StartupPath, "servidor.dat")  'credenciales del servidor
    ' Nombre de esta PC (hostname).
    Private nombrePc As String = Environment.MachineName 'nombre de esta PC con el que se registra en el servidor
    ' Si está marcada, al cerrar la X la app se queda en la bandeja sin pedir confirmación.
    Private MinimizarAlCerrar As Boolean = False
    Private presentado As Boolean = False
    Private discosPares As New List(Of String())
    ' ruta del registro (log) de diagnóstico
    Private rutaLog As String = IO.Path.Combine(Application.StartupPath, "QuadaLin.log")
    Private Const DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2 As Integer = -4    ' API Win32: DPI awareness por monitor v2
    Private Const PUERTO_HTTP As Integer = 5059
    Private ultimaZona As Integer = -999
    Private inicioEnBandeja As Boolean = False
    Private Const SEGUNDOS_APAGADO As Integer = 10
    Private bloqueoLog As New Object()
    Private Const RADIO_ESQUINA As Integer = 14 ' radio de las esquinas redondeadas del panel centrado

    Private Declare Function SetWinEventHook Lib "user32.dll" (eventMin As UInteger, eventMax As UInteger, hmodWinEventProc As IntPtr, lpfnWinEventProc As WinEventDelegate, idProcess As UInteger, idThread As UInteger, dwFlags As UInteger) As IntPtr

    Private Declare Function UnhookWinEvent Lib "user32.dll" (hWinEventHook As IntPtr) As Boolean

    ''' <summary>
    ''' Runs for every foreground change in other processes. Only window-level events (idObject 0 is
    ''' the window itself) with a real handle are acted on. The handle and disposal checks are
    ''' needed because BeginInvoke throws when the form has no handle. BeginInvoke queues the work
    ''' on the UI thread instead of running it inside the callback. Every exception is swallowed, so
    ''' none escapes into the native caller.
    ''' </summary>
    Private Sub AlCambiarVentanaActiva(hWinEventHook As IntPtr, eventType As UInteger, hwnd As IntPtr, idObject As Integer, idChild As Integer, dwEventThread As UInteger, dwEventTime As UInteger)
        Try
            If eventType = EVENT_SYSTEM_FOREGROUND AndAlso hwnd <> IntPtr.Zero AndAlso idObject = 0 _
               AndAlso Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                Me.BeginInvoke(New Action(AddressOf AplicarTopMost))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' APPBARDATA goes by reference so Windows can write back into it, for example the adjusted
    ''' rectangle for a position query.
    ''' </summary>
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (dwMessage As Integer, ByRef pData As APPBARDATA) As UIntPtr

    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean

    Private Declare Function GetDpiForWindow Lib "user32.dll" (hwnd As IntPtr) As UInteger

    Private Declare Function GetWindowRect Lib "user32.dll" (hWnd As IntPtr, ByRef lpRect As RECT_AB) As Boolean

    Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr

    ''' <summary>
    ''' Auto lets the runtime choose the Unicode or ANSI entry point and marshal the StringBuilder
    ''' to match.
    ''' </summary>
    Private Declare Auto Function GetClassName Lib "user32.dll" (hWnd As IntPtr, lpClassName As Text.StringBuilder, nMaxCount As Integer) As Integer

    Private Declare Auto Function GetWindowLong Lib "user32.dll" (hWnd As IntPtr, nIndex As Integer) As Integer

    Private Declare Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Boolean

    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean

    Private Declare Function SetProcessDpiAwarenessContext Lib "user32.dll" (value As IntPtr) As Boolean

    Public Sub New(Optional iniciarBandeja As Boolean = False)
        ' Painting only in WM_PAINT with a back buffer cuts flicker on the form's own background.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' With None, WinForms does not rescale the form or its controls for font or DPI.
        Me.AutoScaleMode = AutoScaleMode.None
        Me.Text = NOMBRE_REGISTRO
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        ' The bar has no taskbar button; the tray icon is how the user reaches it.
        Me.ShowInTaskbar = False
        Me.BackColor = COLOR_FONDO
        Me.Font = New Font("Segoe UI", 9.0F)
        ' Starts as wide as the primary screen and 40 px tall, the same as altoBarra's default.
        Me.ClientSize = New Size(Screen.PrimaryScreen.Bounds.Width, 40)
        Me.Location = New Point(0, 0)

        panelBarra = New Panel()
        panelBarra.Dock = DockStyle.Fill
        Try
            ' Panel's DoubleBuffered property is protected, so it is set through reflection with
            ' NonPublic. If that fails, the panel simply paints without a back buffer.
            Dim propiedad As Reflection.PropertyInfo = GetType(Panel).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If propiedad IsNot Nothing Then
                propiedad.SetValue(panelBarra, True, Nothing)
            End If
        Catch ex As Exception
        End Try
        panelBarra.Margin = New Padding(0)
        panelBarra.Padding = New Padding(0)
        panelBarra.BackColor = colorBarra
        ' The bar's content is drawn in PintarBarra; because the panel fills the form, it also
        ' receives every click and mouse move on the bar.
        AddHandler panelBarra.Paint, AddressOf PintarBarra
        AddHandler panelBarra.MouseClick, AddressOf ClicBarra
        AddHandler panelBarra.MouseMove, AddressOf MoverBarra
        Me.Controls.Add(panelBarra)

        ' Must come after panelBarra exists, because CrearMenu assigns
        ' panelBarra.ContextMenuStrip.
        CrearMenu()

        ' These labels are created here but not added to any container.
        lblEstado = New Label()
        lblDetalle = New Label()
        lblConexion = New Label()
        lblTempCpu = New Label()
        lblPlacaTemps = New Label()
        lblTempDiscos = New Label()
        lblRpm = New Label()
        lblSensoresInfo = New Label()

        timerConexion = New Timer()
        timerConexion.Interval = 3000
        AddHandler timerConexion.Tick, AddressOf VerificarConexion
        timerSensores = New Timer()
        timerReloj = New Timer()
        timerTopMost = New Timer()
        timerTopMost.Interval = 2000
        AddHandler timerTopMost.Tick, AddressOf ReafirmarTopMost
        timerReloj.Interval = 1000
        AddHandler timerReloj.Tick, AddressOf ActualizarReloj

        ' Runs after the panel, menu and timers exist, and before the Load, Shown and Closing
        ' handlers are attached.
        CargarConfig()

        AddHandler Me.Activated, AddressOf AlActivarBarra
        ' Both Shown handlers run, in the order they are attached.
        AddHandler Me.Shown, AddressOf AlMostrarBarra
        AddHandler Me.Shown, AddressOf AlMostrarVentana
        AddHandler Me.Load, AddressOf AlCargar
        AddHandler Me.FormClosing, AddressOf AlCerrar

        ' Only stored here; New itself neither hides the form nor enters tray mode.
        inicioEnBandeja = iniciarBandeja
        CrearToolTips()

        Try
            _hookProc = New WinEventDelegate(AddressOf AlCambiarVentanaActiva)
            ' Process and thread ids of 0 mean every process and thread. Out-of-context needs no
            ' module handle and delivers callbacks through this thread's message loop. Skipping
            ' its own process keeps this app's own windows from triggering the callback. A failure
            ' leaves _hookForeground at Zero.
            _hookForeground = SetWinEventHook(EVENT_SYSTEM_FOREGROUND, EVENT_SYSTEM_FOREGROUND, IntPtr.Zero, _hookProc, 0UI, 0UI, WINEVENT_OUTOFCONTEXT Or WINEVENT_SKIPOWNPROCESS)
        Catch ex As Exception
        End Try

        AddHandler panelBarra.MouseLeave, AddressOf SalirBarra
        IconosApp.AplicarIcono(Me)
        CrearBandeja()
        AddHandler Me.Resize, AddressOf AlRedimensionarVentana
        AddHandler panelBarra.Resize, AddressOf AlRedimensionarPanel
    End Sub

    Private Sub CrearBandeja()
        Try
            ' Everything is inside one Try, so on failure tray or menuTray can stay Nothing; the
            ' other methods test tray before using it.
            tray = New NotifyIcon()
            tray.Text = NOMBRE_REGISTRO
            Try
                ' The icon has its own Try, so a failed icon load still leaves the menu built and
                ' the tray shown.
                tray.Icon = IconosApp.IconoApp()
            Catch ex As Exception
            End Try

            menuTray = New ContextMenuStrip()
            menuTray.BackColor = COLOR_FONDO
            menuTray.ForeColor = COLOR_TEXTO
            menuTray.Renderer = New RenderizadorOscuro()

            Dim itemMostrar As New ToolStripMenuItem("Mostrar barra")
            AddHandler itemMostrar.Click, AddressOf RestaurarDesdeBandeja
            menuTray.Items.Add(itemMostrar)
            menuTray.Items.Add(New ToolStripSeparator())

            Dim itemOpciones As New ToolStripMenuItem("Opciones")
            AddHandler itemOpciones.Click, AddressOf AbrirOpciones
            menuTray.Items.Add(itemOpciones)

            Dim itemUsuario As New ToolStripMenuItem("Cambiar de usuario…")
            AddHandler itemUsuario.Click, AddressOf AbrirCuentaServidor
            menuTray.Items.Add(itemUsuario)

            Dim itemColor As New ToolStripMenuItem("Color")
            AddHandler itemColor.Click, AddressOf ElegirColor
            menuTray.Items.Add(itemColor)
            menuTray.Items.Add(New ToolStripSeparator())

            Dim itemSalir As New ToolStripMenuItem("Salir")
            AddHandler itemSalir.Click, AddressOf SalirPrograma
            menuTray.Items.Add(itemSalir)

            tray.ContextMenuStrip = menuTray
            ' A double-click restores the bar the same way as the "Mostrar barra" item.
            AddHandler tray.DoubleClick, AddressOf MostrarBarraDesdeBandeja
            tray.Visible = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MostrarBarraDesdeBandeja(sender As Object, e As EventArgs)
        AplicarModoSoloBandeja(False)
    End Sub

    Private Sub MostrarBarraDesdeBandejaEnMenu()
        Try
            ' Finds the item by its exact caption, so renaming "Mostrar barra" in CrearBandeja
            ' stops this from enabling or disabling it. The item is enabled only while modoBandeja
            ' is True.
            If menuTray IsNot Nothing AndAlso menuTray.Items.Count > 0 Then
                For Each item As ToolStripItem In menuTray.Items
                    Dim opcion As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
                    If opcion IsNot Nothing AndAlso opcion.Text = "Mostrar barra" Then
                        opcion.Enabled = modoBandeja
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MostrarVentanaForzada(hwnd As IntPtr)
        Try
            If hwnd <> IntPtr.Zero Then
                ' 5 is SW_SHOW and 8 is SW_SHOWNA. SetForegroundWindow then tries to bring the
                ' window to the front. A Zero handle is ignored.
                ShowWindow(hwnd, 5)
                ShowWindow(hwnd, 8)
                SetForegroundWindow(hwnd)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function AutoarranqueActivo() As Boolean
        Try
            ' Opened read-only. A missing key, a missing value, an empty value or any exception
            ' all give False.
            Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(rutaRegistro, False)
                If clave Is Nothing Then
                    Return False
                End If
                Dim valor As Object = clave.GetValue(NOMBRE_REGISTRO)
                Return valor IsNot Nothing AndAlso valor.ToString().Length > 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ConfigurarAutoarranque(activo As Boolean)
        Try
            Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(rutaRegistro, True)
                If clave IsNot Nothing Then
                    If activo Then
                        ' The path is quoted so a folder with spaces stays one argument; for
                        ' example C:\Program Files\App\app.exe is stored as "C:\Program
                        ' Files\App\app.exe" --bandeja.
                        clave.SetValue(NOMBRE_REGISTRO, """" & Application.ExecutablePath & """ --bandeja", RegistryValueKind.String)
                    Else
                        ' With False, deleting a value that is absent does not throw.
                        clave.DeleteValue(NOMBRE_REGISTRO, False)
                    End If
                End If
            End Using
        Catch ex As Exception
            Try
                ' Errors are appended to the log with the time; an error while writing the log is
                ' ignored. If the key itself is missing, nothing is written and nothing is logged.
                IO.File.AppendAllText(rutaLog, DateTime.Now.ToString("HH:mm:ss") & "  ERROR autoarranque: " & ex.Message & Environment.NewLine)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    Private Sub MinimizarABandeja()
        ' Sets modoBandeja but leaves soloBandeja unchanged. AplicarModoSoloBandeja(True) does the
        ' opposite, and its False branch clears both flags.
        modoBandeja = True
        Try
            ' The appbar is removed before hiding, so the screen space reserved for the bar is
            ' released.
            QuitarAppBar()
            Me.Hide()
            Me.ShowInTaskbar = False
        Catch ex As Exception
        End Try
        If tray IsNot Nothing Then
            ' Forced visible so the user still has a way to restore the bar.
            tray.Visible = True
        End If
        ActualizarItemsBandeja()
    End Sub

    ' Solo bandeja: True oculta la barra (devuelve su espacio reservado) y deja solo el icono;
    ' False la vuelve a mostrar registrada y colocada.
    Private Sub AplicarModoSoloBandeja(activar As Boolean)
        soloBandeja = activar
        If activar Then
            QuitarAppBar()
            Me.Hide()
            If tray IsNot Nothing Then tray.Visible = True
        Else
            ' Clears modoBandeja as well, so this one path undoes both MinimizarABandeja and
            ' tray-only mode.
            modoBandeja = False
            Me.Show()
            IniciarAppBar()
            ' Delays the final placement 150 ms after Show and IniciarAppBar. The lambda captures
            ' t, so FinalizarReaplicarBarra receives this same timer.
            Dim t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub() FinalizarReaplicarBarra(t)
            t.Start()
        End If
        ActualizarItemsBandeja()
    End Sub

    ''' <summary>
    ''' Behaves the same as MostrarBarraDesdeBandeja; one is wired to the menu item and the other to
    ''' the double-click.
    ''' </summary>
    Private Sub RestaurarDesdeBandeja(sender As Object, e As EventArgs)
        AplicarModoSoloBandeja(False)
    End Sub

    Private Sub MinimizarDesdeBarra(sender As Object, e As EventArgs)
        MinimizarABandeja()
    End Sub

    Private Sub CrearMenu()
        menuContextual = New ContextMenuStrip()
        menuContextual.BackColor = COLOR_FONDO
        menuContextual.ForeColor = COLOR_TEXTO
        menuContextual.Font = New Font("Segoe UI", 10.0F)
        ' None of the items have images, so the image column is hidden.
        menuContextual.ShowImageMargin = False
        menuContextual.Renderer = New RenderizadorOscuro()

        Dim itemOpciones As New ToolStripMenuItem("Opciones")
        Dim itemColor As New ToolStripMenuItem("Color")
        Dim itemEstadisticas As New ToolStripMenuItem("Estadísticas")
        Dim itemActualizar As New ToolStripMenuItem("Buscar actualizaciones")
        Dim itemCreditos As New ToolStripMenuItem("Créditos")
        Dim itemSalir As New ToolStripMenuItem("Salir")

        AddHandler itemOpciones.Click, AddressOf AbrirOpciones
        AddHandler itemColor.Click, AddressOf ElegirColor
        AddHandler itemCreditos.Click, AddressOf MostrarCreditos
        AddHandler itemActualizar.Click, AddressOf BuscarActualizaciones
        AddHandler itemEstadisticas.Click, AddressOf MostrarEstadisticas
        AddHandler itemSalir.Click, AddressOf SalirPrograma

        menuContextual.Items.Add(itemOpciones)
        menuContextual.Items.Add(New ToolStripSeparator())
        menuContextual.Items.Add(itemColor)
        menuContextual.Items.Add(New ToolStripSeparator())
        menuContextual.Items.Add(itemEstadisticas)
        menuContextual.Items.Add(itemActualizar)
        menuContextual.Items.Add(itemCreditos)
        menuContextual.Items.Add(New ToolStripSeparator())
        menuContextual.Items.Add(itemSalir)

        ' Sets the text color on every item, separators included.
        For Each item As ToolStripItem In menuContextual.Items
            item.ForeColor = COLOR_TEXTO
        Next

        ' Since the panel fills the form, a right-click anywhere on the bar opens this menu.
        panelBarra.ContextMenuStrip = menuContextual
    End Sub
End Class
