' STAND-IN de PresentMon.exe (herramienta de Windows que mide los frames presentados). Imprime por la
' salida estándar la cabecera CSV y luego una fila por frame con los tiempos en ms de frames.txt (junto a
' este ejecutable, uno por línea, que se repiten), a ese mismo ritmo, hasta que lo detengan.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Module PresentMon
    Function Main(args As String()) As Integer
        Dim archivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "frames.txt")
        Dim tiempos As New List(Of Double)
        If File.Exists(archivo) Then
            For Each linea In File.ReadAllLines(archivo)
                Dim ms As Double
                If Double.TryParse(linea.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, ms) AndAlso ms > 0 Then tiempos.Add(ms)
            Next
        End If
        Console.WriteLine("Application,ProcessID,SwapChainAddress,Runtime,SyncInterval,PresentFlags,msBetweenPresents")
        Console.Out.Flush()
        If tiempos.Count = 0 Then
            Console.Error.WriteLine("PresentMon: frames.txt sin tiempos")
            Thread.Sleep(Timeout.Infinite)
        End If
        Dim i As Integer = 0
        Do
            Dim ms As Double = tiempos(i Mod tiempos.Count)
            Thread.Sleep(CInt(Math.Round(ms)))
            Console.WriteLine("juego.exe,4242,0x0,DXGI,1,0," & ms.ToString(CultureInfo.InvariantCulture))
            Console.Out.Flush()
            i += 1
        Loop
    End Function
End Module
