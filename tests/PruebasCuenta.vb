Imports System.Drawing
Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>La cuenta del servidor (con su stand-in en 127.0.0.1:3000): login, conexión automática,
''' lecturas, comandos, estadísticas y actualizaciones.</summary>
Public Class PruebasCuenta
    ''' <summary>
    ''' Servidor writes each such string as one line of cuentas.txt; the mail and key match the
    ''' servidor.dat that the Programa constructor writes, so a start with that file signs in
    ''' without the dialog.
    ''' </summary>
    Private Const CUENTA As String = "ana@ejemplo.example clave1 user"

    ''' <summary>
    ''' UploadString sends a POST; for tipo "beep" and pc 1 the body {"tipo":"beep"} goes to
    ''' /api/pcs/1/comandos.
    ''' </summary>
    Private Shared Sub Encolar(tipo As String, Optional pc As Integer = 1)
        Using w As New WebClient()
            w.UploadString("http://127.0.0.1:3000/api/pcs/" & pc & "/comandos", "{""tipo"":""" & tipo & """}")
        End Using
    End Sub

    <Fact>
    Public Sub ElPrimerArranqueAbreElLoginYGuardaLaCuenta()
        Using p As New Programa()
            Dim datos = p.Servidor(CUENTA)
            ' Deleted after the constructor wrote it, so this start has no saved account and must
            ' open the login dialog.
            File.Delete(p.Archivo("servidor.dat"))
            p.Iniciar()
            Dim d = Programa.EsperarVentana("Cuenta del servidor")
            ' The field offsets (124 for mail, 184 for key) are relative to the dialog's top-left
            ' corner found by EsperarVentana.
            Programa.Clic(d.X + 100, d.Y + 124)
            Programa.Escribir("ana@ejemplo.example")
            Programa.Clic(d.X + 100, d.Y + 184)
            Programa.Escribir("mala1")
            Programa.Tecla("Return")
            Threading.Thread.Sleep(1500)
            ' El error del servidor en rojo en el diálogo, y nada guardado.
            Using b = Programa.Captura()
                Dim rojos = 0
                ' Scans a 373 × 23 pixel band of the dialog, counting only exact COLOR_ROJO
                ' pixels.
                For x = d.X + 24 To d.X + 396
                    For y = d.Y + 240 To d.Y + 262
                        If b.GetPixel(x, y).ToArgb() = Programa.COLOR_ROJO.ToArgb() Then rojos += 1
                    Next
                Next
                Assert.True(rojos > 10)
            End Using
            Assert.False(File.Exists(p.Archivo("servidor.dat")))
            Programa.Clic(d.X + 100, d.Y + 184)
            ' xdotool takes several keys in one call: End then five BackSpace erase the five
            ' characters of "mala1".
            Programa.Tecla("End BackSpace BackSpace BackSpace BackSpace BackSpace")
            Programa.Escribir("clave1")
            Programa.Tecla("Return")
            Programa.Esperar(Function() p.Log().Contains("SERVIDOR: PC vinculada (id=1)"), 10, "la vinculación")
            ' La cuenta queda guardada con la clave cifrada, y el arranque siguiente entra solo con ella.
            Assert.Equal("ana@ejemplo.example", File.ReadAllLines(p.Archivo("servidor.dat"))(0))
            Assert.DoesNotContain("clave1", File.ReadAllText(p.Archivo("servidor.dat")))
            ' The file of linked PCs must begin with id 1, matching the id in the log line awaited
            ' above.
            Assert.StartsWith("1 ", File.ReadAllText(Path.Combine(datos, "pcs.txt")))
            ' "Uss: ana@…" en verde a la derecha de la barra.
            Programa.Esperar(Function() Programa.PixelesEnBarra(Programa.COLOR_VERDE, 0.6, 1) > 20, 5, "el usuario en la barra")
            p.Reiniciar()
            ' Splitting on the message gives one more piece than occurrences, so Length = 3 means
            ' it was logged twice: once before and once after the kill and restart in the same
            ' folder.
            Programa.Esperar(Function() p.Log().Split({"SERVIDOR: PC vinculada (id=1)"}, StringSplitOptions.None).Length = 3, 20, "la conexión automática con la clave guardada")
        End Using
    End Sub

    <Fact>
    Public Sub ConLaCuentaGuardadaEntraSolaEnviaLecturasYAtiendeComandos()
        Using p As New Programa()
            Dim datos = p.Servidor(CUENTA)
            p.EquipoDePrueba()
            p.Iniciar()
            Programa.Esperar(Function() p.Log().Contains("SERVIDOR: PC vinculada (id=1)"), 15, "la conexión automática")
            Dim historial = Path.Combine(datos, "historial-1.txt")
            ' 52 and 1200 are the temp3_input of 52000 and the fan1_input of 1200 written by
            ' EquipoDePrueba.
            Programa.Esperar(Function() File.Exists(historial) AndAlso File.ReadAllText(historial).Contains(" 52 -1 1200"), 15, "una lectura en el historial")

            Encolar("beep")
            Programa.Esperar(Function() Programa.PixelesEnBarra(PruebasServidores.ROJO_ALARMA) > 1000, 10, "la barra roja")

            Encolar("apagar")
            Programa.EsperarVentana("Apagado de emergencia", 10)
            Programa.Esperar(Function() File.Exists(p.Apagados), 15, "el apagado")
            ' Because Programa puts its own shutdown.exe first in PATH, the arguments land in
            ' apagados.txt.
            Assert.Equal("/s /f /t 0", File.ReadAllText(p.Apagados).Trim())

            Encolar("apagar")
            Dim d = Programa.EsperarVentana("Apagado de emergencia", 10)
            Programa.Clic(d.X + 290, d.Y + 166)   ' Cancelar
            Programa.Esperar(Function() p.Log().Contains("APAGADO cancelado por el usuario"), 5, "la cancelación")
            ' Cerrar el diálogo con la X también cancela.
            Encolar("apagar")
            Programa.EsperarVentana("Apagado de emergencia", 10)
            Programa.CerrarConLaX("Apagado de emergencia")
            ' Three pieces mean two "APAGADO cancelado" lines: the Cancelar button and the closing
            ' X.
            Programa.Esperar(Function() p.Log().Split({"APAGADO cancelado"}, StringSplitOptions.None).Length = 3, 5, "la segunda cancelación")
            Threading.Thread.Sleep(10000)
            ' After a 10 s wait, a single line in apagados.txt shows that neither cancelled
            ' request ran shutdown later.
            Assert.Single(File.ReadAllLines(p.Apagados))
        End Using
    End Sub

    <Fact>
    Public Sub CambiarDeUsuarioDesdeLaBandejaVinculaLaOtraCuentaYDejaLaAnterior()
        Using p As New Programa()
            Dim datos = p.Servidor(CUENTA, "beto@ejemplo.example clave2 admin")
            p.Iniciar()
            Programa.Esperar(Function() p.Log().Contains("SERVIDOR: PC vinculada (id=1)"), 15, "la conexión automática")
            Programa.MenuBandeja(Programa.ItemBandeja.CambiarDeUsuario)
            Dim d = Programa.EsperarVentana("Cuenta del servidor")
            Programa.Clic(d.X + 100, d.Y + 124)
            Programa.Tecla("End") : Programa.Tecla("--repeat 25 BackSpace")
            Programa.Escribir("beto@ejemplo.example")
            Programa.Clic(d.X + 100, d.Y + 184)
            Programa.Tecla("End") : Programa.Tecla("--repeat 10 BackSpace")
            Programa.Escribir("clave2")
            Programa.Tecla("Return")
            Programa.Esperar(Function() p.Log().Contains("SERVIDOR: PC vinculada (id=2)"), 10, "la otra cuenta")
            Assert.Contains("SERVIDOR: cuenta actualizada (beto@ejemplo.example)", p.Log())
            Assert.Equal("beto@ejemplo.example", File.ReadAllLines(p.Archivo("servidor.dat"))(0))
            Assert.DoesNotContain("clave2", File.ReadAllText(p.Archivo("servidor.dat")))
            ' La cuenta anterior ya no consulta sus comandos; la nueva sí.
            Encolar("beep", 1)
            ' Seven seconds without an "ALARMA recibida" line is taken as PC 1 no longer polling
            ' its queue.
            Threading.Thread.Sleep(7000)
            Assert.DoesNotContain("ALARMA recibida", p.Log())
            Encolar("beep", 2)
            Programa.Esperar(Function() p.Log().Contains("ALARMA recibida"), 10, "la alarma de la otra cuenta")
        End Using
    End Sub

    Private Shared Function Panel(e As Rectangle) As String
        ' Crops a 920 × 560 area offset by (20, 140) from the window and returns it as Base64 PNG,
        ' so any changed pixel makes two results unequal; the crop must fit inside the screenshot
        ' or Clone throws.
        Using b = Programa.Captura(), recorte = b.Clone(New Rectangle(e.X + 20, e.Y + 140, 920, 560), b.PixelFormat), ms As New MemoryStream()
            recorte.Save(ms, Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub EstadisticasMuestraLosPeriodosDelServidorYActualizarRecarga()
        Using p As New Programa()
            Dim datos = p.Servidor(CUENTA)
            p.Iniciar()
            Programa.Esperar(Function() p.Log().Contains("SERVIDOR: PC vinculada (id=1)"), 15, "la conexión automática")
            Dim historial = Path.Combine(datos, "historial-1.txt")
            Dim f = "yyyy-MM-ddTHH:mm:ss"
            ' Entries 20 days, 3 days and 5 minutes old fall into different periods, so each
            ' period's panel should show different data.
            File.WriteAllLines(historial, {
                DateTime.Now.AddDays(-20).ToString(f) & " 90 80 3000",
                DateTime.Now.AddDays(-3).ToString(f) & " 70 60 2000",
                DateTime.Now.AddMinutes(-5).ToString(f) & " 50 -1 1000"})
            Programa.Menu(Programa.ItemMenu.Estadisticas)
            ' Matching only "sticas - " avoids the accented letter in the window name.
            Dim e = Programa.EsperarVentana("sticas - ")
            Dim hoy = Panel(e)
            Programa.Clic(e.X + 180, e.Y + 108)
            Dim semana = Panel(e)
            Programa.Clic(e.X + 300, e.Y + 108)
            Dim mes = Panel(e)
            Assert.NotEqual(hoy, semana)
            Assert.NotEqual(semana, mes)
            ' A new line with the current time, so the panel must change after Actualizar reloads.
            File.AppendAllText(historial, DateTime.Now.ToString(f) & " 20 30 500" & vbLf)
            Programa.Clic(e.X + 750, e.Y + 716)   ' Actualizar
            Assert.NotEqual(mes, Panel(e))
        End Using
    End Sub

    ' "Descargar ahora?": No (el botón de la derecha del aviso).
    Private Shared Sub NoDescargar()
        Dim r = Programa.EsperarVentana("^Actualizacion disponible$", 20)
        ' The No button is taken at 73% of the notice width and 20 px above its bottom edge.
        Programa.Clic(r.X + CInt(r.Width * 0.73), r.Bottom - 20)
        Programa.Esperar(Function() Programa.Ventana("^Actualizacion disponible$") Is Nothing, 5, "el cierre del aviso")
    End Sub

    <Fact>
    Public Sub LasActualizacionesSeAvisanSolasYAlBuscarlas()
        Using p As New Programa()
            Dim version = Path.Combine(p.Servidor(CUENTA), "version.json")
            File.WriteAllText(version, "{""version"":""3.7"",""archivos"":{""barra"":{""url"":""/descargas/QuadaLin.exe""}}}")
            p.Iniciar()
            NoDescargar()   ' la búsqueda silenciosa, 5 s después de conectar
            Programa.Menu(Programa.ItemMenu.BuscarActualizaciones)
            NoDescargar()
            ' With version 3.6 and no files, searching again must show the plain Actualizaciones
            ' message instead of the download prompt.
            File.WriteAllText(version, "{""version"":""3.6""}")
            Programa.Menu(Programa.ItemMenu.BuscarActualizaciones)
            Programa.Aceptar("^Actualizaciones$")
        End Using
    End Sub

    <Fact>
    Public Sub SinServidorEstadisticasYActualizacionesAvisanQueNoHayConexion()
        Using p As New Programa()
            p.Iniciar()
            Programa.Menu(Programa.ItemMenu.Estadisticas)
            Programa.Aceptar("^Estad.*sticas$")
            Programa.Menu(Programa.ItemMenu.BuscarActualizaciones)
            Programa.Aceptar("^Actualizaciones$")
            Assert.Contains("SERVIDOR login: Sin conexión al servidor", p.Log())
        End Using
    End Sub
End Class
