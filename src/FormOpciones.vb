''' <summary>
''' Shows a modal options dialog that receives the current settings through its constructor and
''' builds each control in code, clamping numeric values into the range of each NumericUpDown. The
''' read-only properties read the controls' current state directly, so they reflect the user's edits
''' even after Cancel. The caller should check DialogResult before applying them. Guardar and
''' Cancelar close the dialog only through their DialogResult values. The start position is set to
''' Manual, and the dialog is centered by UtilForm.CentrarEnPantalla when the Load event fires.
''' </summary>
Public Class FormOpciones

    Public ReadOnly Property SiempreVisible As Boolean
        Get
            Return chkTop.Checked
        End Get
    End Property

    Public ReadOnly Property VerReloj As Boolean
        Get
            Return chkReloj.Checked
        End Get
    End Property

    Public ReadOnly Property VerIp As Boolean
        Get
            Return chkIp.Checked
        End Get
    End Property

    Public ReadOnly Property VerFan As Boolean
        Get
            Return chkFan.Checked
        End Get
    End Property

    ''' <summary>
    ''' The null check lets this property be read even if chkFps was never created. It then reports
    ''' False.
    ''' </summary>
    Public ReadOnly Property VerFps As Boolean
        Get
            Return chkFps IsNot Nothing AndAlso chkFps.Checked
        End Get
    End Property

    Public ReadOnly Property VerFecha As Boolean
        Get
            Return chkFecha.Checked
        End Get
    End Property

    ''' <summary>
    ''' The NumericUpDown limits keep this in the range 1 to 60, so CInt on its Decimal value cannot
    ''' overflow.
    ''' </summary>
    Public ReadOnly Property Segundos As Integer
        Get
            Return CInt(numSeg.Value)
        End Get
    End Property

    Public ReadOnly Property Ubicacion As String
        Get
            ' If nothing is selected, this returns "Arriba". The constructor always selects an
            ' item, so normally only "Arriba" or "Abajo" comes back.
            If cboUbicacion.SelectedItem Is Nothing Then Return "Arriba"
            Return cboUbicacion.SelectedItem.ToString()
        End Get
    End Property

    Public ReadOnly Property AlturaBarra As Integer
        Get
            Return CInt(numAltura.Value)
        End Get
    End Property

    Public ReadOnly Property AnchoBarra As Integer
        Get
            Return CInt(numAncho.Value)
        End Get
    End Property

    Public ReadOnly Property IniciarConWindows As Boolean
        Get
            ' The constructor always creates chkArranque, so for a dialog built here the second
            ' branch is only reached if that field is Nothing.
            If chkArranque IsNot Nothing Then Return chkArranque.Checked
            Return chkAutoarranque.Checked
        End Get
    End Property

    Public ReadOnly Property IniciarSoloBandeja As Boolean
        Get
            ' True means the user chose to start with only the tray icon. The two radio buttons
            ' share the form as their container, so only one can be checked.
            Return rdbOcultarBarra IsNot Nothing AndAlso rdbOcultarBarra.Checked
        End Get
    End Property

    Public ReadOnly Property MinimizarAlCerrar As Boolean
        Get
            ' No constructor argument feeds this checkbox, and it always starts unchecked. It
            ' returns True only when the user ticks it in this session.
            Return chkMinimizarAlCerrar IsNot Nothing AndAlso chkMinimizarAlCerrar.Checked
        End Get
    End Property

    Public Sub New(tope As Boolean,
                    segundos As Integer,
                    ubicacionActual As String,
                    reloj As Boolean,
                    verIp As Boolean,
                    verFan As Boolean,
                    verFecha As Boolean,
                    autoarranque As Boolean,
                    nombreEquipo As String,
                    alturaActual As Integer,
                    anchoActual As Integer,
                    Optional soloBandejaActual As Boolean = False,
                    Optional verFps As Boolean = False)

        Me.Text = "Opciones"
        ClientSize = New Size(460, 700)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(15, 23, 42)
        ForeColor = Color.FromArgb(226, 232, 240)
        Font = New Font("Segoe UI", 9)

        Dim lblTitulo As New Label With {.Text = "Opciones", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(248, 250, 252), .AutoSize = True}
        lblTitulo.Location = New Point(18, 12)
        Controls.Add(lblTitulo)

        ' ==== INICIO ====
        Dim lblSecInicio As New Label With {.Text = "INICIO", .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.FromArgb(56, 189, 248), .AutoSize = True}
        lblSecInicio.Location = New Point(18, 48)
        Controls.Add(lblSecInicio)

        Dim sep1 As New Label With {.BorderStyle = BorderStyle.Fixed3D}
        sep1.Location = New Point(70, 56)
        sep1.Size = New Size(370, 2)
        Controls.Add(sep1)

        chkArranque = New CheckBox With {.Text = "Cargar CoolWordPc al iniciar Windows", .AutoSize = True}
        chkArranque.ForeColor = ForeColor
        chkArranque.Checked = autoarranque
        chkArranque.Location = New Point(24, 72)
        Controls.Add(chkArranque)

        chkMinimizarAlCerrar = New CheckBox With {.Text = "El botón ""Cerrar"" minimiza a la bandeja del sistema", .AutoSize = True}
        chkMinimizarAlCerrar.ForeColor = ForeColor
        chkMinimizarAlCerrar.Checked = False
        chkMinimizarAlCerrar.Location = New Point(24, 96)
        Controls.Add(chkMinimizarAlCerrar)

        Dim lblAlInicio As New Label With {.Text = "Al iniciar CoolWordPc:", .ForeColor = Color.FromArgb(148, 163, 184), .AutoSize = True}
        lblAlInicio.Location = New Point(24, 128)
        Controls.Add(lblAlInicio)

        rdbMostrarBarra = New RadioButton With {.Text = "Mostrar la barra visible", .AutoSize = True}
        rdbMostrarBarra.ForeColor = ForeColor
        ' Both radio buttons take their state from soloBandejaActual, so exactly one starts
        ' checked.
        rdbMostrarBarra.Checked = Not soloBandejaActual
        rdbMostrarBarra.Location = New Point(40, 150)
        Controls.Add(rdbMostrarBarra)

        rdbOcultarBarra = New RadioButton With {.Text = "Ocultarla (solo icono en la bandeja)", .AutoSize = True}
        rdbOcultarBarra.ForeColor = ForeColor
        rdbOcultarBarra.Location = New Point(40, 172)
        rdbOcultarBarra.Checked = soloBandejaActual
        Controls.Add(rdbOcultarBarra)

        ' ==== BARRA ====
        Dim lblSecBarra As New Label With {.Text = "BARRA", .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.FromArgb(56, 189, 248), .AutoSize = True}
        lblSecBarra.Location = New Point(18, 226)
        Controls.Add(lblSecBarra)

        Dim sep2 As New Label With {.BorderStyle = BorderStyle.Fixed3D}
        sep2.Location = New Point(70, 234)
        sep2.Size = New Size(370, 2)
        Controls.Add(sep2)

        Dim lblUbic As New Label With {.Text = "Ubicación de la barra:", .ForeColor = ForeColor, .AutoSize = True}
        lblUbic.Location = New Point(18, 254)
        Controls.Add(lblUbic)

        ' DropDownList limits the choice to the two listed items. If ubicacionActual matches
        ' neither item, SelectedIndex stays -1 and is reset to 0. For example, "Izquierda" becomes
        ' "Arriba".
        cboUbicacion = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboUbicacion.Items.AddRange({"Arriba", "Abajo"})
        cboUbicacion.Location = New Point(230, 250)
        cboUbicacion.Size = New Size(200, 24)
        cboUbicacion.BackColor = Color.FromArgb(30, 41, 59)
        cboUbicacion.ForeColor = ForeColor
        cboUbicacion.FlatStyle = FlatStyle.Flat
        cboUbicacion.SelectedItem = ubicacionActual
        If cboUbicacion.SelectedIndex < 0 Then cboUbicacion.SelectedIndex = 0
        Controls.Add(cboUbicacion)

        Dim lblAlt As New Label With {.Text = "Altura (px):", .ForeColor = ForeColor, .AutoSize = True}
        lblAlt.Location = New Point(18, 338)
        Controls.Add(lblAlt)

        numAltura = New NumericUpDown With {.Minimum = 22, .Maximum = 60}
        ' Setting Value outside Minimum or Maximum would throw, hence the clamp. Heights below 22
        ' become 30, not 22. For example, 10 gives 30, 80 gives 60 and 40 stays 40.
        numAltura.Value = Math.Max(22, Math.Min(60, If(alturaActual >= 22, alturaActual, 30)))
        numAltura.Location = New Point(110, 334)
        numAltura.Size = New Size(52, 24)
        Controls.Add(numAltura)

        Dim lblAnc As New Label With {.Text = "Ancho:", .ForeColor = ForeColor, .AutoSize = True}
        lblAnc.Location = New Point(18, 302)
        Controls.Add(lblAnc)

        numAncho = New NumericUpDown With {.Minimum = 40, .Maximum = 100}
        ' Here the value is simply clamped to 40 through 100, the percentage range stated by the
        ' hint label. For example, 120 gives 100 and 0 gives 40.
        numAncho.Value = Math.Max(40, Math.Min(100, anchoActual))
        numAncho.Location = New Point(70, 298)
        numAncho.Size = New Size(55, 24)
        Controls.Add(numAncho)

        Dim lblAnchoHint As New Label With {.Text = "% del ancho de pantalla", .ForeColor = Color.FromArgb(148, 163, 184), .AutoSize = True}
        lblAnchoHint.Location = New Point(132, 302)
        Controls.Add(lblAnchoHint)

        Dim lblInfo As New Label With {.Text = "Mostrar en la barra:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(56, 189, 248), .AutoSize = True}
        lblInfo.Location = New Point(18, 402)
        Controls.Add(lblInfo)

        chkIp = CrearCheck("IP", 18, 426, verIp)
        chkFan = CrearCheck("FAN (RPM)", 150, 426, verFan)
        chkFecha = CrearCheck("Fecha y hora", 290, 426, verFecha)
        ' chkFps is created between the others but placed at y=510, below the two-row grid at 426
        ' and 454.
        chkFps = CrearCheck("FPS de la GPU (PresentMon)", 18, 510, verFps)
        chkReloj = CrearCheck("Reloj activo", 18, 454, reloj)
        chkTop = CrearCheck("Barra siempre visible", 150, 454, tope)
        ' chkTop is still created and keeps the passed tope value while hidden. Because the user
        ' cannot change it, SiempreVisible returns the caller's value unchanged.
        chkTop.Visible = False

        Dim lblSeg As New Label With {.Text = "Actualizar sensores cada (segundos):", .ForeColor = ForeColor, .AutoSize = True}
        lblSeg.Location = New Point(18, 570)
        Controls.Add(lblSeg)

        numSeg = New NumericUpDown With {.Minimum = 1, .Maximum = 60}
        ' This uses the same clamping as the bar size. For example, 0 seconds becomes 1 and 90
        ' becomes 60.
        numSeg.Value = Math.Max(1, Math.Min(60, segundos))
        numSeg.Location = New Point(360, 566)
        numSeg.Size = New Size(70, 24)
        Controls.Add(numSeg)

        Dim btnOk As New Button With {.Text = "Guardar", .Location = New Point(224, 622), .Size = New Size(100, 38)}
        ' Giving the buttons a DialogResult makes a click close the modal dialog with that result,
        ' with no Click handler needed.
        btnOk.DialogResult = DialogResult.OK
        btnOk.BackColor = Color.FromArgb(56, 189, 248)
        btnOk.ForeColor = Color.FromArgb(8, 16, 31)
        btnOk.FlatStyle = FlatStyle.Flat
        btnOk.FlatAppearance.BorderSize = 0
        btnOk.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        Controls.Add(btnOk)

        Dim btnCancel As New Button With {.Text = "Cancelar", .Location = New Point(332, 622), .Size = New Size(100, 38)}
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.BackColor = Color.FromArgb(30, 41, 59)
        btnCancel.ForeColor = Color.FromArgb(226, 232, 240)
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(51, 65, 85)
        Controls.Add(btnCancel)

        AcceptButton = btnOk
        CancelButton = btnCancel
        ' The dialog is centered on Load because StartPosition is Manual and no location is set in
        ' the constructor.
        AddHandler Load, Sub(s2, e2) UtilForm.CentrarEnPantalla(Me)
        IconosApp.AplicarIcono(Me)
    End Sub

    ''' <summary>
    ''' Creates a checkbox in the dialog's text color, places it at the given coordinates, sets its
    ''' initial state and adds it to the form. It returns the checkbox so the caller can store it in
    ''' a field that a property reads later.
    ''' </summary>
    Private Function CrearCheck(texto As String, x As Integer, y As Integer, valor As Boolean) As CheckBox
        Dim c As New CheckBox With {.Text = texto, .ForeColor = ForeColor, .AutoSize = True}
        c.Location = New Point(x, y)
        c.Checked = valor
        Controls.Add(c)
        Return c
    End Function

End Class
