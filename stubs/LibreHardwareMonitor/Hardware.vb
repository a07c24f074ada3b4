' STAND-IN de la biblioteca LibreHardwareMonitor (ningún registro la sirve aquí): solo los miembros que
' llama CoolWordPc, con el trabajo real hecho sobre el árbol hwmon de Linux. La raíz es /sys/class/hwmon
' o la carpeta que diga la variable de entorno QUADALIN_HWMON; cada subcarpeta es un chip con su archivo
' "name", tempN_input (milésimas de grado), tempN_label, fanN_input (rpm), pwmN (0 a 255) y pwmN_enable.
Imports System.IO

Namespace LibreHardwareMonitor.Hardware

    Public Enum SensorType
        Temperature
        Fan
        Control
    End Enum

    Public Enum HardwareType
        Cpu
        GpuAmd
        GpuNvidia
        Motherboard
        SuperIO
        Storage
    End Enum

    Public Interface IControl
        Sub SetSoftware(value As Single)
        Sub SetDefault()
    End Interface

    Public Interface ISensor
        ReadOnly Property Name As String
        ReadOnly Property SensorType As SensorType
        ReadOnly Property Value As Single?
        ReadOnly Property Hardware As IHardware
        ReadOnly Property Control As IControl
    End Interface

    Public Interface IHardware
        ReadOnly Property Name As String
        ReadOnly Property HardwareType As HardwareType
        ReadOnly Property Sensors As ISensor()
        ReadOnly Property SubHardware As IHardware()
        Sub Update()
    End Interface

    ''' <summary>El equipo: un IHardware por chip de hwmon (la placa lleva su chip como SubHardware).</summary>
    Public Class Computer
        Public Property Hardware As IHardware() = New IHardware() {}

        ''' <summary>
        ''' Unlike the library, whose Open only starts the hardware groups switched on through its
        ''' Is...Enabled properties, this stub turns every folder with a readable name file under
        ''' QUADALIN_HWMON or /sys/class/hwmon into hardware.
        ''' </summary>
        Public Sub Open()
            Dim raiz As String = Environment.GetEnvironmentVariable("QUADALIN_HWMON")
            If String.IsNullOrEmpty(raiz) Then raiz = "/sys/class/hwmon"
            Dim lista As New List(Of IHardware)
            If Directory.Exists(raiz) Then
                For Each carpeta In Directory.GetDirectories(raiz).OrderBy(Function(c) c, StringComparer.Ordinal)
                    Dim nombre As String = Chip.Leer(Path.Combine(carpeta, "name"))
                    If nombre Is Nothing Then Continue For
                    Select Case nombre
                        Case "coretemp", "k10temp" : lista.Add(New Chip(carpeta, nombre, HardwareType.Cpu, False))
                        Case "amdgpu" : lista.Add(New Chip(carpeta, nombre, HardwareType.GpuAmd, False))
                        Case "nouveau" : lista.Add(New Chip(carpeta, nombre, HardwareType.GpuNvidia, False))
                        Case "nvme", "drivetemp" : lista.Add(New Chip(carpeta, nombre, HardwareType.Storage, False))
                        Case Else : lista.Add(New Placa(New Chip(carpeta, nombre, HardwareType.SuperIO, True)))
                    End Select
                Next
            End If
            Hardware = lista.ToArray()
        End Sub

        ''' <summary>
        ''' Close here only empties Hardware, while the library's Close also releases the drivers
        ''' and resources it opened.
        ''' </summary>
        Public Sub Close()
            Hardware = New IHardware() {}
        End Sub
    End Class

    ''' <summary>La placa madre: sin sensores propios, su chip de supervisión es el SubHardware.</summary>
    Friend Class Placa
        Implements IHardware
        Private ReadOnly chipPlaca As Chip

        Public Sub New(c As Chip)
            chipPlaca = c
        End Sub

        Public ReadOnly Property Name As String Implements IHardware.Name
            Get
                Return "Motherboard"
            End Get
        End Property
        Public ReadOnly Property HardwareType As HardwareType Implements IHardware.HardwareType
            Get
                Return HardwareType.Motherboard
            End Get
        End Property
        Public ReadOnly Property Sensors As ISensor() Implements IHardware.Sensors
            Get
                Return New ISensor() {}
            End Get
        End Property
        Public ReadOnly Property SubHardware As IHardware() Implements IHardware.SubHardware
            Get
                Return New IHardware() {chipPlaca}
            End Get
        End Property
        Public Sub Update() Implements IHardware.Update
        End Sub
    End Class

    ''' <summary>Un chip de hwmon y sus sensores.</summary>
    Friend Class Chip
        Implements IHardware
        Private ReadOnly _nombre As String
        Private ReadOnly _tipo As HardwareType
        Private ReadOnly _sensores As New List(Of Sensor)

        Public Sub New(carpeta As String, nombre As String, tipo As HardwareType, nombresNumerados As Boolean)
            _nombre = nombre
            _tipo = tipo
            Dim prefijos = New String() {"temp", "fan", "pwm"}
            Dim tipos = New SensorType() {SensorType.Temperature, SensorType.Fan, SensorType.Control}
            Dim genericos = New String() {"Temperature #", "Fan #", "Fan Control #"}
            For k As Integer = 0 To 2
                Dim indices As New List(Of Integer)
                For Each archivo In Directory.GetFiles(carpeta, prefijos(k) & "*")
                    Dim m = Text.RegularExpressions.Regex.Match(Path.GetFileName(archivo), "^" & prefijos(k) & "(\d+)" & If(k = 2, "$", "_input$"))
                    If m.Success Then indices.Add(Integer.Parse(m.Groups(1).Value))
                Next
                indices.Sort()
                For Each i In indices
                    Dim etiqueta As String = If(nombresNumerados, Nothing, Leer(Path.Combine(carpeta, prefijos(k) & i & "_label")))
                    If String.IsNullOrEmpty(etiqueta) Then etiqueta = genericos(k) & i
                    Dim archivoValor As String = Path.Combine(carpeta, prefijos(k) & i & If(k = 2, "", "_input"))
                    _sensores.Add(New Sensor(Me, etiqueta, tipos(k), archivoValor))
                Next
            Next
            Update()
        End Sub

        Friend Shared Function Leer(ruta As String) As String
            Try
                If File.Exists(ruta) Then Return File.ReadAllText(ruta).Trim()
            Catch
            End Try
            Return Nothing
        End Function

        Public ReadOnly Property Name As String Implements IHardware.Name
            Get
                Return _nombre
            End Get
        End Property
        Public ReadOnly Property HardwareType As HardwareType Implements IHardware.HardwareType
            Get
                Return _tipo
            End Get
        End Property
        Public ReadOnly Property Sensors As ISensor() Implements IHardware.Sensors
            Get
                Return _sensores.ToArray()
            End Get
        End Property
        Public ReadOnly Property SubHardware As IHardware() Implements IHardware.SubHardware
            Get
                Return New IHardware() {}
            End Get
        End Property

        Public Sub Update() Implements IHardware.Update
            For Each s In _sensores
                s.Releer()
            Next
        End Sub
    End Class

    ''' <summary>Un archivo de hwmon. Los de control (pwmN) llevan un Control que escribe pwmN y pwmN_enable.</summary>
    Friend Class Sensor
        Implements ISensor, IControl
        Private ReadOnly _chip As Chip
        Private ReadOnly _nombre As String
        Private ReadOnly _tipo As SensorType
        Private ReadOnly _archivo As String
        Private ReadOnly _modoOriginal As String
        Private _valor As Single?

        Public Sub New(c As Chip, nombre As String, tipo As SensorType, archivo As String)
            _chip = c
            _nombre = nombre
            _tipo = tipo
            _archivo = archivo
            If tipo = SensorType.Control Then _modoOriginal = Chip.Leer(archivo & "_enable")
        End Sub

        Friend Sub Releer()
            Dim crudo As Double
            Dim texto As String = Chip.Leer(_archivo)
            If texto Is Nothing OrElse Not Double.TryParse(texto, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, crudo) Then
                _valor = Nothing
            ElseIf _tipo = SensorType.Temperature Then
                _valor = CSng(crudo / 1000.0)
            ElseIf _tipo = SensorType.Control Then
                _valor = CSng(crudo * 100.0 / 255.0)
            Else
                _valor = CSng(crudo)
            End If
        End Sub

        Public ReadOnly Property Name As String Implements ISensor.Name
            Get
                Return _nombre
            End Get
        End Property
        Public ReadOnly Property SensorType As SensorType Implements ISensor.SensorType
            Get
                Return _tipo
            End Get
        End Property
        Public ReadOnly Property Value As Single? Implements ISensor.Value
            Get
                Return _valor
            End Get
        End Property
        Public ReadOnly Property Hardware As IHardware Implements ISensor.Hardware
            Get
                Return _chip
            End Get
        End Property
        Public ReadOnly Property Control As IControl Implements ISensor.Control
            Get
                Return If(_tipo = SensorType.Control, Me, Nothing)
            End Get
        End Property

        Public Sub SetSoftware(value As Single) Implements IControl.SetSoftware
            File.WriteAllText(_archivo & "_enable", "1")
            File.WriteAllText(_archivo, CInt(Math.Round(Math.Max(0, Math.Min(100, value)) * 255 / 100)).ToString())
        End Sub

        Public Sub SetDefault() Implements IControl.SetDefault
            If _modoOriginal IsNot Nothing Then File.WriteAllText(_archivo & "_enable", _modoOriginal)
        End Sub
    End Class
End Namespace
