Imports System.IO
Imports Xunit

''' <summary>El medidor de FPS (PresentMon, con su stand-in y un archivo de tiempos de frame).</summary>
Public Class PruebasFps

    ''' <summary>
    ''' Opens Opciones from the program's menu and waits for the window whose title is exactly
    ''' "Opciones" (the pattern is anchored). The clicks are offsets from that window's top-left
    ''' corner, so any change to the dialog layout moves the target points.
    ''' </summary>
    Private Shared Sub ActivarEnOpciones()
        Programa.Menu(Programa.ItemMenu.Opciones)
        Dim o = Programa.EsperarVentana("^Opciones$")
        Programa.Clic(o.X + 24, o.Y + 516)    ' FPS de la GPU (PresentMon)
        Programa.Clic(o.X + 274, o.Y + 641)   ' Guardar
    End Sub

    ''' <summary>
    ''' Copies the PresentMon.exe built with the tests into the program's folder, and writes
    ''' frames.txt next to it with the milliseconds per frame to report.
    ''' </summary>
    Private Shared Sub PonerPresentMon(p As Programa, msPorFrame As String)
        File.Copy(Path.Combine(Programa.Compilado, "PresentMon.exe"), p.Archivo("PresentMon.exe"))
        File.WriteAllText(p.Archivo("frames.txt"), msPorFrame)
    End Sub

    <Fact>
    Public Sub OpcionesActivaLosFpsYElReinicioLosVuelveAArrancar()
        Using p As New Programa()
            ' 16.67 ms per frame gives 1000 / 16.67 ≈ 60 FPS, which the bar is expected to show in
            ' green.
            PonerPresentMon(p, "16.67")
            p.Iniciar()
            ActivarEnOpciones()
            Programa.Esperar(Function() Programa.PixelesEnBarra(Programa.COLOR_VERDE) > 20, 10, "FPS 60 en verde")
            ' Saving in Opciones must also persist the setting to QuadaLin.cfg, so a restart
            ' starts the meter again.
            Assert.Contains("verFps=1", File.ReadAllLines(p.Archivo("QuadaLin.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub GuardadoActivoArrancaElMedidorYLosFramesLentosSeVenEnRojo()
        Using p As New Programa()
            PonerPresentMon(p, "40")
            ' With verFps=1 already in the config, the meter has to start at launch without anyone
            ' opening Opciones.
            File.WriteAllLines(p.Archivo("QuadaLin.cfg"), {"verFps=1"})
            p.Iniciar()
            ' 40 ms per frame gives 1000 / 40 = 25 FPS, which counts as slow and is drawn in red.
            Programa.Esperar(Function() Programa.PixelesEnBarra(Programa.COLOR_ROJO, 0.3, 1) > 20, 10, "FPS 25 en rojo")
            ' PresentMon termina solo (o falla): la barra deja de mostrar la última medida.
            Process.GetProcessById(Programa.Pid(p.Archivo("PresentMon.exe"))).Kill()
            Programa.Esperar(Function() Programa.PixelesEnBarra(Programa.COLOR_ROJO, 0.3, 1) = 0, 10, "FPS sin datos")
        End Using
    End Sub

    <Fact>
    Public Sub SinPresentMonAvisaYQuedaApagado()
        Using p As New Programa()
            p.Iniciar()
            ActivarEnOpciones()
            ' With no PresentMon.exe present, enabling the option raises a dialog titled "FPS"
            ' that must be accepted. After it, the saved value stays at 0.
            Programa.Aceptar("^FPS$")
            Assert.Contains("verFps=0", File.ReadAllLines(p.Archivo("QuadaLin.cfg")))
        End Using
    End Sub
End Class
