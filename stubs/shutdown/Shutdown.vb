' STAND-IN de shutdown.exe: no apaga nada, anota sus argumentos (una línea por llamada) en apagados.txt
' junto a este ejecutable. Las corridas y las pruebas lo ponen primero en el PATH.
Imports System.IO

Module Shutdown
    Function Main(args As String()) As Integer
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "apagados.txt"), String.Join(" ", args) & Environment.NewLine)
        Return 0
    End Function
End Module
