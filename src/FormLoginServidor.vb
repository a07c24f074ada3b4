''' <summary>
''' Shows a modal dialog that collects an email or user name and a password for the server account,
''' with every control built in code and the text boxes prefilled from the constructor arguments.
''' When Conectar is clicked, the input is checked and then passed to ClienteServidor.IniciarSesion
''' on the UI thread. Only a successful login fills Email, Password, Recordar and Conectado, and the
''' dialog then closes with DialogResult.OK after a short pause. A caller should check for OK before
''' reading these properties. Cancel, Esc or a failed login leave them at their initial values.
''' </summary>
Public Class FormLoginServidor

    Public Property Email As String = ""
    Public Property Password As String = ""
    Public Property Recordar As Boolean = True
    Public Property Conectado As Boolean = False

    ''' <summary>
    ''' The arguments only prefill the text boxes. Email and Password stay empty until a login
    ''' succeeds.
    ''' </summary>
    Public Sub New(correoActual As String, passActual As String)
        Text = "CoolWordPc - Cuenta del servidor"
        ClientSize = New Size(420, 330)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(15, 23, 42)
        ForeColor = Color.FromArgb(226, 232, 240)
        Font = New Font("Segoe UI", 9)

        Dim ico As New PictureBox With {.Size = New Size(48, 48), .Location = New Point(20, 16), .SizeMode = PictureBoxSizeMode.Zoom}
        ' Any failure while extracting the executable's icon is swallowed, so the picture box
        ' stays blank and the dialog still opens.
        Try
            Dim iconApp = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If iconApp IsNot Nothing Then
                ico.Image = iconApp.ToBitmap()
            End If
        Catch ex As Exception
        End Try
        Controls.Add(ico)

        Dim lblTitulo As New Label With {
            .Text = "Cuenta del servidor",
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = Color.FromArgb(248, 250, 252),
            .AutoSize = True,
            .Location = New Point(78, 18)
        }
        Controls.Add(lblTitulo)

        Dim lblSub As New Label With {
            .Text = "Conectá esta PC para enviar temperaturas al celular.",
            .ForeColor = Color.FromArgb(148, 163, 184),
            .AutoSize = True,
            .Location = New Point(80, 46)
        }
        Controls.Add(lblSub)

        Dim lblEmail As New Label With {.Text = "Email o usuario:", .AutoSize = True, .ForeColor = Color.FromArgb(203, 213, 225)}
        lblEmail.Location = New Point(24, 92)
        Controls.Add(lblEmail)

        ' These are form-level fields, not locals, because Conectar_Click reads them later.
        txtEmail = New TextBox With {.Location = New Point(24, 114), .Size = New Size(372, 26)}
        txtEmail.BackColor = Color.FromArgb(30, 41, 59)
        txtEmail.ForeColor = Color.FromArgb(241, 245, 249)
        txtEmail.BorderStyle = BorderStyle.FixedSingle
        txtEmail.Text = correoActual
        Controls.Add(txtEmail)

        Dim lblPass As New Label With {.Text = "Contraseña:", .AutoSize = True, .ForeColor = Color.FromArgb(203, 213, 225)}
        lblPass.Location = New Point(24, 152)
        Controls.Add(lblPass)

        txtPass = New TextBox With {.Location = New Point(24, 174), .Size = New Size(372, 26)}
        txtPass.BackColor = Color.FromArgb(30, 41, 59)
        txtPass.ForeColor = Color.FromArgb(241, 245, 249)
        txtPass.BorderStyle = BorderStyle.FixedSingle
        txtPass.UseSystemPasswordChar = True
        txtPass.Text = passActual
        Controls.Add(txtPass)

        chkRecordar = New CheckBox With {
            .Text = "Recordar y conectar automáticamente al iniciar Windows",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(148, 163, 184),
            .Checked = True,
            .Location = New Point(24, 210)
        }
        Controls.Add(chkRecordar)

        ' lblEstado starts empty and red. Conectar_Click recolors it for progress, success and
        ' error.
        lblEstado = New Label With {.Text = "", .AutoSize = True, .ForeColor = Color.FromArgb(248, 113, 113), .Location = New Point(24, 240)}
        Controls.Add(lblEstado)

        btnConectar = New Button With {.Text = "Conectar", .Size = New Size(180, 34), .Location = New Point(24, 272)}
        btnConectar.FlatStyle = FlatStyle.Flat
        btnConectar.FlatAppearance.BorderSize = 0
        btnConectar.BackColor = Color.FromArgb(56, 189, 248)
        btnConectar.ForeColor = Color.FromArgb(8, 17, 31)
        btnConectar.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        AddHandler btnConectar.Click, AddressOf Conectar_Click
        Controls.Add(btnConectar)

        btnCancelar = New Button With {.Text = "Cancelar", .Size = New Size(180, 34), .Location = New Point(216, 272)}
        btnCancelar.FlatStyle = FlatStyle.Flat
        btnCancelar.FlatAppearance.BorderColor = Color.FromArgb(51, 65, 85)
        btnCancelar.BackColor = Color.FromArgb(15, 23, 42)
        btnCancelar.ForeColor = Color.FromArgb(148, 163, 184)
        AddHandler btnCancelar.Click, Sub(s, e)
                                          Me.DialogResult = DialogResult.Cancel
                                          Me.Close()
                                      End Sub
        Controls.Add(btnCancelar)

        ' Enter runs Conectar and Esc runs the Cancel handler.
        AcceptButton = btnConectar
        CancelButton = btnCancelar
    End Sub

    Private Sub Conectar_Click(sender As Object, e As EventArgs)
        ' Only the email is trimmed. The password is kept exactly as typed, spaces included.
        Dim correo = txtEmail.Text.Trim()
        Dim pass = txtPass.Text

        If correo = "" Then lblEstado.Text = "Ingresá tu email o usuario" : Return
        ' A password shorter than three characters is rejected before any call is made. For
        ' example, "ab" stops here and "abc" goes on.
        If pass.Length < 3 Then lblEstado.Text = "La contraseña es muy corta" : Return

        ' The button is disabled so a second click cannot start another attempt while the blocking
        ' call runs. Refresh repaints the form now, because no messages are processed until
        ' IniciarSesion returns.
        btnConectar.Enabled = False
        btnConectar.Text = "Conectando…"
        lblEstado.ForeColor = Color.FromArgb(148, 163, 184)
        lblEstado.Text = "Verificando credenciales…"
        Refresh()

        ' If IniciarSesion returns False, the text left in msg is shown. If msg is still empty, a
        ' generic message is used instead.
        Dim msg As String = ""
        Dim cli = New ClienteServidor()
        Try
            If cli.IniciarSesion(correo, pass, msg) Then
                Email = correo
                Password = pass
                Recordar = chkRecordar.Checked
                Conectado = True
                lblEstado.ForeColor = Color.FromArgb(34, 197, 94)
                ' cli.Email and cli.Rol are read from the client after login, so they can differ
                ' from what was typed.
                lblEstado.Text = "✓ Conectado como " & cli.Email & " (" & cli.Rol & ")"
                btnConectar.Text = "Conectado"
                Refresh()
                ' The 700 ms delay keeps the green confirmation visible before closing. The timer
                ' stops on its first tick, so OK is set and Close runs only once. The button stays
                ' disabled in the meantime.
                Dim t As New Timer With {.Interval = 700}
                AddHandler t.Tick, Sub(s2, e2)
                                       t.Stop()
                                       Me.DialogResult = DialogResult.OK
                                       Me.Close()
                                   End Sub
                t.Start()
            Else
                lblEstado.ForeColor = Color.FromArgb(248, 113, 113)
                lblEstado.Text = "✗ " & If(msg = "", "No se pudo conectar", msg)
                btnConectar.Enabled = True
                btnConectar.Text = "Conectar"
            End If
        Catch ex As Exception
            lblEstado.ForeColor = Color.FromArgb(248, 113, 113)
            lblEstado.Text = "✗ " & ex.Message
            btnConectar.Enabled = True
            btnConectar.Text = "Conectar"
        End Try
    End Sub

End Class
