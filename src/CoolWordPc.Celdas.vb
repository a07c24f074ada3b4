' Lays out and draws the cells of a desktop bar, and keeps that bar above other windows except
' while another window fills the screen. CalcularColumnas measures the status text and five
' labelled values, then returns each cell's left edge and width as fractions of the usable width.
' DibujarIcono paints a small vector icon for cell types 1 to 5, the same indexes the column
' arrays use. AplicarTopMost and ReafirmarTopMost both ask HayFullscreen whether the foreground
' window covers its monitor, and lower or raise the bar in the z-order to match. ReafirmarTopMost
' also re-docks the bar through ColocarAppBar and repaints panelBarra when the window size no
' longer matches CalcularRectBarra.
Partial Public Class CoolWordPc
    Inherits Form

#Region "Celdas e iconos"
    ' Calcula los anchos y las posiciones de las celdas
    Private Sub CalcularColumnas(g As Graphics, util As Integer, margen As Integer, ByRef fx As Single(), ByRef fw As Single())
        ' Any failure while measuring falls back to the fixed fractions in the Catch, so the
        ' caller always gets six-element fx and fw arrays.
        Try
            ' Index 0 has no label because it holds the status and version; indexes 1 to 5 follow
            ' the icon types used by DibujarIcono, and both arrays must keep this order.
            Dim etiquetas As String() = New String() {"", "CPU", "GPU", "PLACA", "DISCOS", "FAN"}
            Dim valores As String() = New String() {estadoTexto, textoCpu, textoGpu, textoPlaca, textoDiscos, textoCooler}
            Dim anchosBase As Integer() = New Integer(5) {}

            Using fuenteEtiqueta As New Font("Segoe UI", 7, FontStyle.Bold),
        fuenteValBold As New Font("Segoe UI", 9, FontStyle.Bold),
        fuenteVer As New Font("Segoe UI", 7, FontStyle.Bold)

                For i As Integer = 0 To 5
                    Dim ancho As Integer

                    ' For the first cell, the bold status text plus the smaller version string,
                    ' each padded by 8 pixels, sets the width.
                    If i = 0 Then
                        ' Primera celda: estado + versión
                        ancho = CInt(Math.Round(g.MeasureString(valores(0), fuenteValBold).Width)) + 8
                        ancho += CInt(Math.Round(g.MeasureString(VERSION_APP, fuenteVer).Width)) + 8
                    Else
                        ' Otra celda: relleno + largo etiqueta + separador + largo valor + margen
                        ancho = 18
                        ancho += CInt(Math.Round(g.MeasureString(etiquetas(i), fuenteEtiqueta).Width)) + 4
                        ancho += CInt(Math.Round(g.MeasureString(valores(i), fuenteValBold).Width)) + 10
                    End If

                    ' A floor of 30 pixels keeps an empty value from collapsing its cell. For
                    ' example, a label measuring 20 and a value measuring 40 give 18 + 24 + 50 =
                    ' 92.
                    anchosBase(i) = Math.Max(30, ancho)
                Next
            End Using

            Dim anchoTotal As Integer = 0
            For i As Integer = 0 To 5
                anchoTotal += anchosBase(i)
            Next

            ' The scale only shrinks. With util 600 and a natural total of 800, every cell is
            ' multiplied by 0.75, so a 120-pixel cell becomes 90. When the total fits, cells keep
            ' their natural width and any spare space is left after the last cell.
            Dim escala As Double = If(anchoTotal > util, util / Math.Max(1.0, anchoTotal), 1.0)

            fx = New Single(5) {}
            fw = New Single(5) {}

            ' Each position accumulates the rounded widths, so fx(i + 1) equals fx(i) + fw(i) and
            ' the cells never overlap. Rounding can make the last edge differ from util by a pixel
            ' or two.
            Dim posX As Integer = 0
            For i As Integer = 0 To 5
                Dim w As Integer = CInt(Math.Round(anchosBase(i) * escala))
                ' The results are fractions of util rather than pixels. If util is 0, the scale is
                ' 0, so every width and position comes out 0.
                fx(i) = CSng(posX / Math.Max(1.0, util))
                fw(i) = CSng(w / Math.Max(1.0, util))
                posX += w
            Next

        Catch ex As Exception
            ' respaldo: proporciones fijas
            fx = New Single() {0.0F, 0.16F, 0.31F, 0.42F, 0.58F, 0.8F}
            ' In the fallback, each fx is the previous fx plus its fw, so the cells stay
            ' contiguous and end at 0.93 of the width.
            fw = New Single() {0.16F, 0.15F, 0.11F, 0.16F, 0.22F, 0.13F}
        End Try
    End Sub
    ' Icono dibujado de cada celda (tipo: 1=cpu,2=gpu,3=placa,4=discos,5=fan)
    Private Sub DibujarIcono(g As Graphics, tipo As Integer, x As Integer, y As Integer, lado As Integer, color As Color)
        Using bg As New SolidBrush(Color.FromArgb(150, COLOR_SUAVE))
            ' A drawing exception is swallowed so one icon cannot abort the caller's paint. A tipo
            ' outside 1 to 5 draws nothing.
            Try
                Select Case tipo

                    Case 1 ' CPU
                        Using core As New SolidBrush(Color.FromArgb(200, COLOR_CELESTE))
                            ' The core covers 62% of the side and is centred. With lado 20, lado2
                            ' is 12 and borde is 4.
                            Dim lado2 As Integer = CInt(lado * 0.62)
                            Dim borde As Integer = CInt((lado - lado2) / 2)
                            g.FillRectangle(core, x + borde, y + borde, lado2, lado2)
                        End Using
                        Using pata As New Pen(Color.FromArgb(160, COLOR_CELESTE), 1.2F)
                            Dim n As Integer = 3
                            Dim larga As Integer = CInt(lado * 0.14)
                            ' Three pins per edge sit at quarters of the side. With lado 20, paso
                            ' is 5, the pins fall at 5, 10 and 15, and each is CInt(2.8) = 3 long.
                            Dim paso As Single = CSng(lado / (n + 1))
                            For i As Integer = 1 To n
                                Dim off As Integer = x + CInt(paso * i)
                                g.DrawLine(pata, off, y, off, y + larga)
                                g.DrawLine(pata, off, y + lado - larga, off, y + lado)
                                g.DrawLine(pata, x, y + CInt(paso * i), x + larga, y + CInt(paso * i))
                                g.DrawLine(pata, x + lado - larga, y + CInt(paso * i), x + lado, y + CInt(paso * i))
                            Next
                            g.DrawRectangle(pata, x + CInt(lado * 0.19), y + CInt(lado * 0.19), CInt(lado * 0.62), CInt(lado * 0.62))
                        End Using

                    Case 2 ' GPU
                        Using fan As New SolidBrush(Color.FromArgb(200, COLOR_VERDE))
                            ' The card body is a band 56% of the side tall, with two fan rings
                            ' side by side and a connector line below it.
                            g.FillRectangle(fan, x, y + CInt(lado * 0.22), lado, CInt(lado * 0.56))
                        End Using
                        Using aro As New Pen(Color.FromArgb(220, COLOR_VERDE), 1.4F)
                            g.DrawEllipse(aro, x + CInt(lado * 0.12), y + CInt(lado * 0.3), CInt(lado * 0.34), CInt(lado * 0.34))
                            g.DrawEllipse(aro, x + CInt(lado * 0.54), y + CInt(lado * 0.3), CInt(lado * 0.34), CInt(lado * 0.34))
                            g.DrawLine(aro, x + CInt(lado * 0.15), y + CInt(lado * 0.78), x + CInt(lado * 0.85), y + CInt(lado * 0.78))
                        End Using

                    Case 3 ' PLACA
                        Using board As New SolidBrush(Color.FromArgb(180, COLOR_TEXTO))
                            ' Dark sockets are filled on a board that covers 80% of the height.
                            g.FillRectangle(board, x, y + CInt(lado * 0.1), lado, CInt(lado * 0.8))
                        End Using
                        Using socket As New SolidBrush(Color.FromArgb(160, COLOR_FONDO))
                            g.FillRectangle(socket, x + CInt(lado * 0.12), y + CInt(lado * 0.22), CInt(lado * 0.28), CInt(lado * 0.28))
                            g.FillRectangle(socket, x + CInt(lado * 0.55), y + CInt(lado * 0.3), CInt(lado * 0.3), CInt(lado * 0.14))
                            g.FillRectangle(socket, x + CInt(lado * 0.12), y + CInt(lado * 0.62), CInt(lado * 0.72), CInt(lado * 0.12))
                        End Using

                    Case 4 ' DISCOS
                        Using disco As New SolidBrush(Color.FromArgb(190, COLOR_FRIO))
                            ' Three background-coloured lines over the disk body suggest the label
                            ' area, and the last line stops at mid-width.
                            g.FillRectangle(disco, x, y + CInt(lado * 0.14), lado, CInt(lado * 0.7))
                        End Using
                        Using linea As New Pen(Color.FromArgb(200, COLOR_FONDO), 1.0F)
                            g.DrawLine(linea, x + CInt(lado * 0.08), y + CInt(lado * 0.32), x + CInt(lado * 0.92), y + CInt(lado * 0.32))
                            g.DrawLine(linea, x + CInt(lado * 0.08), y + CInt(lado * 0.5), x + CInt(lado * 0.92), y + CInt(lado * 0.5))
                            g.DrawLine(linea, x + CInt(lado * 0.08), y + CInt(lado * 0.68), x + CInt(lado * 0.5), y + CInt(lado * 0.68))
                        End Using

                    Case 5 ' VENTILADOR
                        Dim cx As Single = CSng(x + lado / 2)
                        Dim cy As Single = CSng(y + lado / 2)
                        ' Half a pixel is taken off the radius so blade tips drawn with a
                        ' 1.3-pixel pen stay inside the lado box.
                        Dim r As Single = CSng(lado / 2 - 0.5)
                        Using palas As New Pen(Color.FromArgb(210, COLOR_TEXTO), 1.3F)
                            For i As Integer = 0 To 3
                                ' Four blades sit at 0, 90, 180 and 270 degrees. Because the y
                                ' axis points down, increasing angles turn clockwise on screen.
                                Dim angulo As Double = Math.PI / 2 * i
                                Dim px As Single = cx + CSng(Math.Cos(angulo) * r)
                                Dim py As Single = cy + CSng(Math.Sin(angulo) * r)
                                g.DrawLine(palas, cx, cy, px, py)
                                ' Each blade gets an arc on a circle of 0.75 r, starting 15
                                ' degrees past the blade and spanning 55 degrees, which makes the
                                ' blades look curved.
                                g.DrawArc(palas, cx - r * 0.75F, cy - r * 0.75F, r * 1.5F, r * 1.5F, CSng(angulo * 180 / Math.PI) + 15, 55)
                            Next
                        End Using
                        Using centro As New SolidBrush(Color.FromArgb(230, COLOR_TEXTO))
                            g.FillEllipse(centro, cx - r * 0.22F, cy - r * 0.22F, r * 0.44F, r * 0.44F)
                        End Using
                End Select
            Catch ex As Exception
            End Try
        End Using
    End Sub
#End Region
    Private Sub AplicarTopMost()
        Try
            ' A disposed form has no usable Handle, so the method returns before touching it.
            If Me.IsDisposed Then Return
            If Not HayFullscreen() Then
                If Not Me.TopMost Then Me.TopMost = True
                ' NOSIZE, NOMOVE and NOACTIVATE keep the size and position and do not activate the
                ' window, so only the z-order changes; the call re-raises the bar even when TopMost
                ' was already set.
                SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE)
            Else
                ' Leaving the topmost band lets a fullscreen window cover the bar; the explicit
                ' HWND_NOTOPMOST call changes the z-order even when TopMost was already False.
                If Me.TopMost Then Me.TopMost = False
                SetWindowPos(Me.Handle, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when a different, non-shell foreground window covers its monitor's working
    ''' area to within 4 pixels and lacks both style bits in the mask. Any failure counts as not
    ''' fullscreen.
    ''' </summary>
    Private Function HayFullscreen() As Boolean
        Try
            Dim hwndFg As IntPtr = GetForegroundWindow()
            If hwndFg = IntPtr.Zero Then Return False
            ' The bar itself never counts as fullscreen, so activating it cannot push it out of
            ' the topmost band.
            If hwndFg = Me.Handle Then Return False
            Dim sb As New System.Text.StringBuilder(256)
            GetClassName(hwndFg, sb, 256)
            Dim clase As String = sb.ToString()
            ' The taskbar and the desktop windows can span the whole screen, so they are excluded
            ' by class name.
            If clase = "Shell_TrayWnd" OrElse clase = "Progman" OrElse clase = "WorkerW" Then Return False
            Dim fgRect As RECT_AB
            If Not GetWindowRect(hwndFg, fgRect) Then
                Return False
            End If
            Dim pantalla As Screen = Screen.FromHandle(hwndFg)
            If pantalla Is Nothing Then pantalla = Screen.PrimaryScreen
            ' If the working area is empty or larger than the monitor, the full monitor bounds are
            ' used instead.
            Dim areaTrabajo As Rectangle = pantalla.WorkingArea
            If areaTrabajo.Width <= 0 OrElse areaTrabajo.Height <= 0 Then
                areaTrabajo = pantalla.Bounds
            End If
            If areaTrabajo.Width > pantalla.Bounds.Width OrElse areaTrabajo.Height > pantalla.Bounds.Height Then
                areaTrabajo = pantalla.Bounds
            End If
            Dim fw As Integer = fgRect.Right - fgRect.Left
            Dim fh As Integer = fgRect.Bottom - fgRect.Top
            ' For example, with a 1920x1040 working area, a 1918x1040 window passes, but a
            ' 1900-wide window does not.
            If fw < areaTrabajo.Width - 4 OrElse fh < areaTrabajo.Height - 4 Then Return False
            Dim estiloVentana As Integer = GetWindowLong(hwndFg, -16)
            ' Both bits of the mask must be set for the window to count as bordered. A large
            ' bordered window, such as a maximized one, is therefore not treated as fullscreen.
            Dim tieneBorde As Boolean = (estiloVentana And &HC00000) = &HC00000
            If tieneBorde Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub ReafirmarTopMost(sender As Object, e As EventArgs)
        Try
            ' Nothing is done while the form is hidden, disposed or in either tray mode, so a
            ' hidden bar is never raised or re-docked.
            If Me.IsDisposed OrElse Not Me.Visible OrElse modoBandeja OrElse soloBandeja Then Return
            AplicarTopMost()
            ' Re-docking happens only when no fullscreen window is in front, so the bar does not
            ' claim screen space over a game or video.
            If Not HayFullscreen() Then
                Dim rectDeseado As Rectangle = CalcularRectBarra()
                Dim rectActual As RECT_AB
                If GetWindowRect(Me.Handle, rectActual) Then
                    Dim anchoActual As Integer = rectActual.Right - rectActual.Left
                    Dim alturaActual As Integer = rectActual.Bottom - rectActual.Top

                    ' Only the size is compared. A bar that has moved but kept its size is left
                    ' where it is.
                    If anchoActual <> rectDeseado.Width OrElse
               alturaActual <> rectDeseado.Height Then

                        ' ColocarAppBar runs before Invalidate, so the repaint uses the corrected
                        ' bounds.
                        ColocarAppBar()
                        panelBarra.Invalidate()
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
End Class
