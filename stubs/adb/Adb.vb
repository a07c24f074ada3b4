' STAND-IN de adb (Android Debug Bridge, programa del anfitrión que aquí no existe). Trabaja con archivos
' junto a este adb.exe que escribe quien prueba: devices.txt (una línea "serial<TAB>estado" por equipo) y
' SERIAL.log (el logcat de ese equipo, una línea por entrada). "reverse" anota el mapeo en reverse.txt.
Imports System.IO
Imports System.Threading

Module Adb
    Private ReadOnly carpeta As String = AppDomain.CurrentDomain.BaseDirectory

    Function Main(args As String()) As Integer
        If args.Length = 1 AndAlso args(0) = "devices" Then
            Console.WriteLine("List of devices attached")
            Dim lista As String = Path.Combine(carpeta, "devices.txt")
            If File.Exists(lista) Then
                For Each linea In File.ReadAllLines(lista)
                    If linea.Trim() <> "" Then Console.WriteLine(linea)
                Next
            End If
            Console.WriteLine()
            Return 0
        End If
        If args.Length < 3 OrElse args(0) <> "-s" Then
            Console.Error.WriteLine("adb: uso: devices | -s SERIAL logcat -c | -s SERIAL logcat -s TAG:I | -s SERIAL reverse tcp:A tcp:B")
            Return 1
        End If
        Dim registro As String = Path.Combine(carpeta, args(1) & ".log")
        If args(2) = "logcat" AndAlso args.Length = 4 AndAlso args(3) = "-c" Then
            File.WriteAllText(registro, "")
            Return 0
        End If
        If args(2) = "logcat" AndAlso args.Length = 5 AndAlso args(3) = "-s" Then
            Seguir(registro, args(4).Split(":"c)(0))
            Return 0
        End If
        If args(2) = "reverse" AndAlso args.Length = 5 Then
            File.AppendAllText(Path.Combine(carpeta, "reverse.txt"), args(1) & " " & args(3) & " " & args(4) & Environment.NewLine)
            Return 0
        End If
        Console.Error.WriteLine("adb: orden desconocida")
        Return 1
    End Function

    ' Imprime las líneas del TAG que ya hay y sigue lo que se agregue, hasta que lo maten o desaparezca su carpeta.
    Private Sub Seguir(registro As String, tag As String)
        Dim posicion As Long = 0
        Dim resto As String = ""
        Do While Directory.Exists(carpeta)
            If File.Exists(registro) Then
                Using fs As New FileStream(registro, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    If fs.Length < posicion Then posicion = 0
                    fs.Position = posicion
                    Dim nuevos(CInt(fs.Length - posicion) - 1) As Byte
                    posicion += fs.Read(nuevos, 0, nuevos.Length)
                    resto &= Text.Encoding.UTF8.GetString(nuevos)
                End Using
                Dim corte As Integer = resto.LastIndexOf(vbLf)
                If corte >= 0 Then
                    For Each linea In resto.Substring(0, corte).Split(ControlChars.Lf)
                        If linea.Contains(tag) Then Console.WriteLine(linea.TrimEnd(ControlChars.Cr))
                    Next
                    Console.Out.Flush()
                    resto = resto.Substring(corte + 1)
                End If
            End If
            Thread.Sleep(200)
        Loop
    End Sub
End Module
