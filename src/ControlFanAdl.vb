' Controls a GPU's fan through the native ADL library atiadlxx.dll using P/Invoke. Inicializar
' must run first: it loads the DLL through the shared PrepararDll, creates the ADL context, and
' stores the index of the first present adapter with the matching vendor id. LeerPorcentaje,
' LeerRango, FijarPorcentaje and RestaurarAuto each check Disponible, then pass that index with
' thermal controller 0 to the Overdrive5 calls. Failures return -1, a default range or False, and
' some of them leave a message in UltimoError. Cerrar destroys the context and clears the index,
' so later calls see no adapter until Inicializar runs again.
Imports System.Runtime.InteropServices

Public Class ControlFanAdl
    Private Const ADL_ERR As Integer = 0
    Private Const ADL_OK As Integer = 0
    ''' <summary>
    ''' Passed as the thermal controller index to every Overdrive5 call, so only controller 0 is
    ''' ever read or set.
    ''' </summary>
    Private Const ADL_FANSPEED_INDEX As Integer = 0
    ' Tipo de velocidad (porcentaje o RPM) y marca de velocidad fijada por el usuario de ADLFanSpeedValue.
    Private Const ADL_SPEED_TYPE_PERCENT As Integer = 1
    Private Const ADL_SPEED_TYPE_RPM As Integer = 2
    Private Const ADL_FLAG_USER_DEFINED_SPEED As Integer = 1

    ''' <summary>
    ''' Set as soon as the ADL context exists, even if the adapter lookup then fails, so Cerrar
    ''' still destroys the context.
    ''' </summary>
    Private inicializado As Boolean = False
    ''' <summary>
    ''' -1 means no adapter has been chosen; Disponible requires a value of zero or more.
    ''' </summary>
    Private adapterIndex As Integer = -1
    ''' <summary>
    ''' Written only on failure paths and never cleared, so after a later success it may still
    ''' describe an older failure.
    ''' </summary>
    Private _error As String = ""

    Private Declare Unicode Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibraryW" (ByVal lpFileName As String) As IntPtr
    Private Declare Ansi Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    Private Declare Ansi Function ADL_Main_Control_Create Lib "atiadlxx.dll" (ByVal callback As IntPtr, ByVal enumConnectedAdapters As Integer) As Integer
    Private Declare Ansi Function ADL_Main_Control_Destroy Lib "atiadlxx.dll" () As Integer
    Private Declare Ansi Function ADL_Adapter_NumberOfAdapters_Get Lib "atiadlxx.dll" (ByRef numAdapters As Integer) As Integer
    Private Declare Ansi Function ADL_Adapter_AdapterInfo_Get Lib "atiadlxx.dll" (ByVal info As IntPtr, ByVal size As Integer) As Integer
    Private Declare Ansi Function ADL_Overdrive5_Temperature_Get Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByVal thermalControllerIndex As Integer, ByRef temperature As AdlPmActivity) As Integer
    Private Declare Ansi Function ADL_Overdrive5_FanSpeed_Get Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByVal thermalControllerIndex As Integer, ByRef fanSpeed As AdlFanSpeedValue) As Integer
    Private Declare Ansi Function ADL_Overdrive5_FanSpeed_Set Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByVal thermalControllerIndex As Integer, ByRef fanSpeed As AdlFanSpeedValue) As Integer
    Private Declare Ansi Function ADL_Overdrive5_FanSpeedInfo_Get Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByVal thermalControllerIndex As Integer, ByRef info As AdlFanSpeedInfo) As Integer
    Private Declare Ansi Function ADL_Overdrive5_FanSpeedToDefault_Set Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByVal thermalControllerIndex As Integer) As Integer
    Private Declare Ansi Function ADL_Overdrive5_ODParameters_Get Lib "atiadlxx.dll" (ByVal adapterIndex As Integer, ByRef params As IntPtr) As Integer

    ''' <summary>
    ''' Shared by all instances: after one successful load the path is cached, and later calls to
    ''' PrepararDll return True at once.
    ''' </summary>
    Private Shared rutaAdl As String = ""

    Private Shared Function PrepararDll() As Boolean
        If rutaAdl <> "" Then Return True
        Try
            ' Pointer size picks the folder that matches the process bitness: System for a 64-bit
            ' process and SystemX86 for a 32-bit one.
            Dim esx64 As Boolean = IntPtr.Size = 8
            Dim candidatas As String() = If(esx64,
                New String() {IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "atiadlxx.dll"),
                              "atiadlxx.dll"},
                New String() {IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), "atiadlxx.dll"),
                              "atiadlxx.dll"})
            For Each ruta As String In candidatas
                ' For the bare name in the list, File.Exists checks the current directory.
                If IO.File.Exists(ruta) Then
                    If LoadLibrary(ruta) <> IntPtr.Zero Then
                        rutaAdl = ruta
                        Return True
                    End If
                End If
            Next
            ' The last attempt lets Windows search its normal DLL paths when no candidate file was
            ' found or loaded.
            If LoadLibrary("atiadlxx.dll") <> IntPtr.Zero Then
                rutaAdl = "atiadlxx.dll"
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True only after Inicializar has chosen an adapter and before Cerrar runs; every fan method
    ''' checks it first.
    ''' </summary>
    Public ReadOnly Property Disponible As Boolean
        Get
            Return inicializado AndAlso adapterIndex >= 0
        End Get
    End Property
    Public ReadOnly Property UltimoError As String
        Get
            Return _error
        End Get
    End Property

    Public Function Inicializar() As Boolean
        Try
            If Not PrepararDll() Then
                _error = "no se pudo cargar atiadlxx.dll"
                Return False
            End If
            ' If this returns nonzero, the method stops before setting inicializado, so Cerrar
            ' will not call Destroy.
            Dim resultado As Integer = ADL_Main_Control_Create(IntPtr.Zero, 1)
            If resultado <> ADL_OK Then
                _error = "ADL_Main_Control_Create = " & resultado.ToString()
                Return False
            End If
            inicializado = True

            Dim numAdapters As Integer = 0
            resultado = ADL_Adapter_NumberOfAdapters_Get(numAdapters)
            If resultado <> ADL_OK OrElse numAdapters <= 0 Then
                _error = "sin adaptadores"
                Return False
            End If

            ' The buffer holds numAdapters records back to back; for example, 3 adapters need
            ' three times Marshal.SizeOf of AdlAdapterInfo.
            Dim tamanioInfo As Integer = Marshal.SizeOf(GetType(AdlAdapterInfo)) * numAdapters
            Dim ptrInfo As IntPtr = Marshal.AllocHGlobal(tamanioInfo)
            Try
                resultado = ADL_Adapter_AdapterInfo_Get(ptrInfo, tamanioInfo)
                If resultado <> ADL_OK Then
                    _error = "AdapterInfo_Get = " & resultado.ToString()
                    Return False
                End If
                Dim tamanioUnElemento As Integer = Marshal.SizeOf(GetType(AdlAdapterInfo))
                For n As Integer = 0 To numAdapters - 1
                    ' Each record is read at the base address plus n times the record size, so the
                    ' managed layout must match the native one exactly.
                    Dim ptrElemento As New IntPtr(ptrInfo.ToInt64() + (n * tamanioUnElemento))
                    Dim info As AdlAdapterInfo = CType(Marshal.PtrToStructure(ptrElemento, GetType(AdlAdapterInfo)), AdlAdapterInfo)
                    ' The first present adapter with this vendor id and a non-negative index is
                    ' chosen, and any later ones are ignored.
                    If info.Present = 1 AndAlso info.VendorID = 4098 AndAlso info.AdapterIndex >= 0 Then
                        ' AMD vendor id 0x1002 = 4098
                        adapterIndex = info.AdapterIndex
                        Exit For
                    End If
                Next
            Finally
                ' This also runs on the early Return inside the Try, so the buffer is freed on
                ' every path.
                Marshal.FreeHGlobal(ptrInfo)
            End Try

            If adapterIndex < 0 Then
                _error = "no se encontro GPU AMD"
                Return False
            End If
            Return True
        Catch ex As Exception
            _error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Speed field after requesting the percent type. It returns -1 when no adapter is
    ''' available, on a nonzero result, or on an exception.
    ''' </summary>
    Public Function LeerPorcentaje() As Integer
        If Not Disponible Then Return -1
        Try
            Dim velocidad As New AdlFanSpeedValue()
            velocidad.Size = Marshal.SizeOf(GetType(AdlFanSpeedValue))
            velocidad.SpeedType = ADL_SPEED_TYPE_PERCENT
            Dim resultado As Integer = ADL_Overdrive5_FanSpeed_Get(adapterIndex, ADL_FANSPEED_INDEX, velocidad)
            If resultado = ADL_OK Then
                Return velocidad.Speed
            End If
        Catch ex As Exception
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' On success this returns {0, MaxRpm}, with a floor of 1, so a MaxRpm of 0 gives {0, 1}. When
    ''' no adapter is available, or on a failure or exception, it falls back to {0, 100}.
    ''' </summary>
    Public Function LeerRango() As Integer()
        If Not Disponible Then Return New Integer() {0, 100}
        Try
            Dim info As New AdlFanSpeedInfo()
            info.Size = Marshal.SizeOf(GetType(AdlFanSpeedInfo))
            Dim resultado As Integer = ADL_Overdrive5_FanSpeedInfo_Get(adapterIndex, ADL_FANSPEED_INDEX, info)
            If resultado = ADL_OK Then
                Return New Integer() {0, Math.Max(1, info.MaxRpm)}
            End If
        Catch ex As Exception
        End Try
        Return New Integer() {0, 100}
    End Function

    Public Function FijarPorcentaje(ByVal porcentaje As Integer) As Boolean
        If Not Disponible Then Return False
        Try
            Dim rango() As Integer = LeerRango()
            Dim maximoRpm As Integer = rango(1)
            ' The percent is clamped to 0..100 and scaled to RPM: 45 with a maximum of 3200 gives
            ' 1440, 150 gives 3200, and -5 gives 0. With the {0, 100} fallback, the RPM sent
            ' equals the clamped percent. Math.Round rounds halves to even.
            Dim rpm As Integer = CInt(Math.Round(Math.Max(0, Math.Min(100, porcentaje)) / 100.0 * maximoRpm))

            Dim fanSpeed As New AdlFanSpeedValue()
            fanSpeed.Size = Marshal.SizeOf(GetType(AdlFanSpeedValue))
            fanSpeed.SpeedType = ADL_SPEED_TYPE_RPM
            fanSpeed.Speed = rpm
            ' Marks the speed as user-defined; RestaurarAuto calls FanSpeedToDefault_Set to return
            ' the controller to its default.
            fanSpeed.Flags = ADL_FLAG_USER_DEFINED_SPEED

            Dim resultado As Integer = ADL_Overdrive5_FanSpeed_Set(adapterIndex, ADL_FANSPEED_INDEX, fanSpeed)
            If resultado <> ADL_OK Then
                _error = "FanSpeed_Set = " & resultado.ToString()
                Return False
            End If
            Return True
        Catch ex As Exception
            _error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike FijarPorcentaje, a failure here leaves UltimoError unchanged and only returns False.
    ''' </summary>
    Public Function RestaurarAuto() As Boolean
        If Not Disponible Then Return False
        Try
            Dim resultado As Integer = ADL_Overdrive5_FanSpeedToDefault_Set(adapterIndex, ADL_FANSPEED_INDEX)
            Return (resultado = ADL_OK)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Can be called more than once: Destroy runs only while inicializado is set, any exception is
    ''' swallowed, and both fields are reset afterwards.
    ''' </summary>
    Public Sub Cerrar()
        Try
            If inicializado Then
                ADL_Main_Control_Destroy()
            End If
        Catch ex As Exception
        End Try
        inicializado = False
        adapterIndex = -1
    End Sub

    ''' <summary>
    ''' The sequential Ansi layout mirrors the native adapter record. Each ByValTStr field is an
    ''' inline 256-byte array, so the field order and sizes set the stride used in Inicializar.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure AdlAdapterInfo
        Public Size As Integer
        Public AdapterIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public UDID As String
        Public BusNumber As Integer
        Public DeviceNumber As Integer
        Public FunctionNumber As Integer
        Public VendorID As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DisplayName As String
        Public Present As Integer
        Public Exist As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DriverPath As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DriverPathExt As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public PNPString As String
        Public OSDisplayIndex As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure AdlPmActivity
        Public Size As Integer
        Public CurrentValue As Integer
        Public MinimumValue As Integer
        Public MaximumValue As Integer
        Public Flags As Integer
    End Structure

    ''' <summary>
    ''' Callers set Size and SpeedType before a Get, and all four fields before a Set. Speed is read
    ''' back after a Get.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure AdlFanSpeedValue
        Public Size As Integer
        Public SpeedType As Integer
        Public Speed As Integer
        Public Flags As Integer
    End Structure

    ''' <summary>
    ''' Only Size is set before the call, and LeerRango reads only MaxRpm afterwards.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure AdlFanSpeedInfo
        Public Size As Integer
        Public Flags As Integer
        Public MinPercent As Integer
        Public MaxPercent As Integer
        Public MinRpm As Integer
        Public MaxRpm As Integer
    End Structure

End Class
