Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>Los sensores del hwmon en la barra, el log, y los comandos de fan del teléfono.</summary>
Public Class PruebasSensores

    Public Shared Function Sensores() As String
        Using w As New WebClient()
            Return w.DownloadString("http://127.0.0.1:5059/sensores")
        End Using
    End Function

    <Fact>
    Public Sub LaBarraMuestraLosSensoresYSigueLosCambios()
        Using p As New Programa()
            p.EquipoDePrueba()
            p.Iniciar()
            ' "#3" de la placa gana a la CPU; la placa y el disco en verde, nada en rojo.
            Assert.Contains("SENSORES  CPU=52C  Cooler=1200RPM  Discos=nvme:41C", p.Log())
            Dim json = Sensores()
            Assert.Contains("""cpu"":52.0,""fan"":1200,""gpu"":null,""placa1"":38.0,""placa3"":52.0", json)
            Assert.Contains("""fanControl"":true", json)
            Assert.Contains("{""n"":""nvme"",""t"":41}", json)
            Assert.True(Programa.PixelesEnBarra(Programa.COLOR_VERDE, 0, 0.5) > 50)
            Assert.Equal(0, Programa.PixelesEnBarra(Programa.COLOR_ROJO, 0, 0.5))
            ' Un cambio del archivo se ve en la lectura siguiente: 85° pinta la CPU y la placa de rojo.
            File.WriteAllText(Path.Combine(p.Hwmon, "hwmon1", "temp3_input"), "85000")
            Programa.Esperar(Function() Sensores().Contains("""cpu"":85.0"), 6, "la lectura nueva")
            Threading.Thread.Sleep(500)
            Assert.True(Programa.PixelesEnBarra(Programa.COLOR_ROJO, 0, 0.5) > 50)
        End Using
    End Sub

    <Fact>
    Public Sub Fan100YFanAutoDelTelefonoCambianLosPwm()
        Using p As New Programa(), tel As New Telefono()
            p.EquipoDePrueba()
            p.Iniciar()
            tel.EsperarSaludo()
            Dim pwm = Path.Combine(p.Hwmon, "hwmon1", "pwm1")
            tel.Enviar("FAN100")
            Programa.Esperar(Function() File.ReadAllText(pwm).Trim() = "255", 6, "pwm1=255")
            Assert.Equal("1", File.ReadAllText(pwm & "_enable").Trim())
            Assert.Contains("FAN: aplicado al 100% en 1 controles", p.Log())
            tel.Enviar("FANAUTO")
            Programa.Esperar(Function() File.ReadAllText(pwm & "_enable").Trim() = "5", 6, "el modo original del chip")
        End Using
    End Sub

    <Fact>
    Public Sub SinHwmonQuedanGuionesYNingunError()
        Using p As New Programa()
            p.Iniciar()
            Assert.Contains("SENSORES  CPU=N/D  Cooler=N/D  Discos=N/D", p.Log())
            Assert.Contains("""cpu"":null,""fan"":null,""gpu"":null,""placa1"":null,""placa3"":null", Sensores())
            Assert.DoesNotContain("ERROR", p.Log())
            Assert.Equal(0, Programa.PixelesEnBarra(Programa.COLOR_VERDE, 0, 0.5))
        End Using
    End Sub
End Class
