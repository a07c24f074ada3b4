Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>La barra: arranque, menú, Opciones, Color, cerrar, bandeja y barrido de logs viejos.</summary>
Public Class PruebasBarra
    ''' <summary>
    ''' These colors are matched as exact ARGB values against screenshot pixels, so a pixel
    ''' differing by one unit is not counted; the assertions below therefore use lower bounds such
    ''' as more than 100 instead of exact counts.
    ''' </summary>
    Private Shared ReadOnly COLOR_SUAVE As Color = Color.FromArgb(148, 163, 184)
    Private Shared ReadOnly COLOR_AMARILLO As Color = Color.FromArgb(250, 204, 21)
    Private Shared ReadOnly RESALTE As Color = Color.FromArgb(51, 65, 85)
    Private Shared ReadOnly FONDO_MENU As Color = Color.FromArgb(15, 23, 42)

    ''' <summary>
    ''' Samples one pixel at half the screen width and y = 15, inside the 30-pixel strip that
    ''' PixelesEnBarra scans; anything other than pure black there is taken as the bar being shown.
    ''' </summary>
    Public Shared Function BarraVisible() As Boolean
        Return Programa.ColorEn(Programa.AnchoPantalla() \ 2, 15).ToArgb() <> Color.Black.ToArgb()
    End Function

    <Fact>
    Public Sub ArrancaConLaBarraYSuMenuOscuro()
        ' Disposing Programa kills every started process and deletes the temporary folder, even
        ' when an assertion throws.
        Using p As New Programa()
            p.Iniciar()
            ' Títulos de las celdas en el gris suave y la versión en amarillo.
            Assert.True(Programa.PixelesEnBarra(COLOR_SUAVE, 0, 0.5) > 100)
            ' The range 0 to 0.2 limits the count to the left fifth of the width, so on a
            ' 1600-pixel screen x runs from 0 to 319.
            Assert.True(Programa.PixelesEnBarra(COLOR_AMARILLO, 0, 0.2) > 10)
            ' Clic derecho: menú oscuro con el ítem bajo el mouse resaltado.
            Programa.Clic(400, 15, 3)
            ' Moving the pointer without clicking goes through Ejecutar, which has no built-in
            ' pause as Clic does, hence the explicit 500 ms sleep before sampling.
            Programa.Ejecutar("xdotool", "mousemove 420 27")
            Threading.Thread.Sleep(500)
            ' y = 27 is the Opciones row of ItemMenu, so (560, 30) should show the hover color,
            ' while y = 66 lies away from the hovered row and should show the plain menu
            ' background.
            Assert.Equal(RESALTE.ToArgb(), Programa.ColorEn(560, 30).ToArgb())
            Assert.Equal(FONDO_MENU.ToArgb(), Programa.ColorEn(560, 66).ToArgb())
            ' Créditos, y en él el alias de MercadoPago se copia y se avisa.
            Programa.Clic(420, Programa.ItemMenu.Creditos)
            ' The ".*" lets the pattern match the title whatever bytes the accented letter has in
            ' the window name.
            Dim creditos = Programa.EsperarVentana("^Cr.*ditos$")
            Programa.Clic(creditos.X + 60, creditos.Y + 388)
            Programa.Aceptar("^MercadoPago$")
            ' Ventana returns Nothing only when no visible window matches, so this click must have
            ' closed the credits window.
            Programa.Clic(creditos.X + 440, creditos.Y + 438)
            Assert.Null(Programa.Ventana("^Cr.*ditos$"))
        End Using
    End Sub

    <Fact>
    Public Sub OpcionesSeGuardanYElProximoArranqueQuedaSoloEnLaBandeja()
        Using p As New Programa()
            p.Iniciar()
            Programa.Menu(Programa.ItemMenu.Opciones)
            Dim o = Programa.EsperarVentana("^Opciones$")
            Programa.Clic(o.X + 45, o.Y + 180)    ' Ocultarla (solo icono en la bandeja)
            Programa.Clic(o.X + 24, o.Y + 432)    ' IP
            Programa.Clic(o.X + 274, o.Y + 641)   ' Guardar
            ' The 700 ms pause inside Clic is the only wait before reading; if the file is not
            ' written yet, ReadAllLines throws and the test fails.
            Dim cfg = File.ReadAllLines(p.Archivo("QuadaLin.cfg"))
            Assert.Contains("soloBandeja=1", cfg)
            Assert.Contains("verIp=0", cfg)
            Assert.False(BarraVisible())
        End Using
    End Sub

    <Fact>
    Public Sub ConSoloBandejaGuardadoArrancaSinBarraYOpcionesLoMuestra()
        Using p As New Programa()
            ' Written before Iniciar so the first start already reads it; Iniciar still waits up
            ' to 40 s for the first sensor line in the log, so sensors must be logged even with
            ' the bar hidden.
            File.WriteAllLines(p.Archivo("QuadaLin.cfg"), {"soloBandeja=1", "verIp=0"})
            p.Iniciar()
            Assert.False(BarraVisible())
            ' Menú de la bandeja → Opciones: "Ocultarla" sigue elegida y Guardar no la olvida.
            Programa.MenuBandeja(Programa.ItemBandeja.Opciones)
            Dim o = Programa.EsperarVentana("^Opciones$")
            ' Nothing is changed in the dialog, so the saved values can only come from what it
            ' loaded.
            Programa.Clic(o.X + 274, o.Y + 641)
            Assert.Contains("soloBandeja=1", File.ReadAllLines(p.Archivo("QuadaLin.cfg")))
            Assert.Contains("verIp=0", File.ReadAllLines(p.Archivo("QuadaLin.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub ColorGuardaElColorElegido()
        Using p As New Programa()
            p.Iniciar()
            Programa.Menu(Programa.ItemMenu.Color)
            Dim d = Programa.EsperarVentana("^Color$")
            Programa.Clic(d.X + 14, d.Y + 54)    ' el rojo de los colores base
            Programa.Clic(d.X + 38, d.Y + 280)   ' OK
            ' A fresh folder has no QuadaLin.cfg, so its appearance marks the save.
            Programa.Esperar(Function() File.Exists(p.Archivo("QuadaLin.cfg")), 5, "QuadaLin.cfg")
            ' Color.Red is ARGB FF FF 00 00, which as a signed Integer is -65536, so the expected
            ' line is "color=-65536".
            Assert.Contains("color=" & Color.Red.ToArgb(), File.ReadAllLines(p.Archivo("QuadaLin.cfg")))
            Dim fondo = Programa.ColorEn(Programa.AnchoPantalla() \ 2, 20)
            ' Loose bounds on R and G instead of exact equality; the message shows the sampled
            ' color if it fails.
            Assert.True(fondo.R > 200 AndAlso fondo.G < 80, fondo.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub LaCruzPideConfirmacionYNoLaDejaAbierta()
        Using p As New Programa()
            p.Iniciar()
            Dim ancho = Programa.AnchoPantalla()
            Programa.Clic(ancho - 15, 15)
            ' El botón "Sí" (rojo) del diálogo centrado.
            Programa.Esperar(Function() Programa.ColorEn(ancho \ 2, 900 \ 2 + 38).ToArgb() = Programa.COLOR_ROJO.ToArgb(), 10, "la confirmación")
            Programa.Tecla("Escape")
            ' The pause gives the program time to exit if Escape had been taken as confirmation.
            Threading.Thread.Sleep(1500)
            Assert.True(p.Vivo)
            Assert.True(BarraVisible())
            Programa.Clic(ancho - 15, 15)
            Programa.Esperar(Function() Programa.ColorEn(ancho \ 2, 900 \ 2 + 38).ToArgb() = Programa.COLOR_ROJO.ToArgb(), 10, "la confirmación")
            Programa.Tecla("Return")
            Programa.Esperar(Function() Not p.Vivo, 15, "el cierre")
        End Using
    End Sub

    <Fact>
    Public Sub ElGuionLaMandaALaBandejaYMostrarBarraLaTrae()
        Using p As New Programa()
            p.Iniciar()
            Programa.Clic(Programa.AnchoPantalla() - 45, 15)
            Assert.False(BarraVisible())
            Programa.MenuBandeja(Programa.ItemBandeja.MostrarBarra)
            ' AddressOf turns BarraVisible into the Func(Of Boolean) that Esperar polls.
            Programa.Esperar(AddressOf BarraVisible, 5, "la barra")
        End Using
    End Sub

    <Fact>
    Public Sub ElBarridoBorraLosLogsViejosYDejaLosRecientes()
        Using p As New Programa()
            File.WriteAllText(p.Archivo("viejo.log"), "x")
            ' 40 days back puts this file past the age the sweep removes, while reciente.log keeps
            ' the current time.
            File.SetLastWriteTime(p.Archivo("viejo.log"), DateTime.Now.AddDays(-40))
            File.WriteAllText(p.Archivo("reciente.log"), "x")
            p.Iniciar()
            Assert.False(File.Exists(p.Archivo("viejo.log")))
            Assert.True(File.Exists(p.Archivo("reciente.log")))
            ' The expected count of exactly 1 means no other file in the fresh folder may be old
            ' enough to be swept.
            Assert.Contains("Barrido de caches: 1 archivos viejos borrados", p.Log())
        End Using
    End Sub
End Class
