Partial Class FormOpciones
    Inherits Form

    Private chkReloj As CheckBox
    Private chkIp As CheckBox
    Private chkFan As CheckBox
    Private chkFecha As CheckBox
    Private numSeg As NumericUpDown
    Private cboUbicacion As ComboBox
    Private chkAutoarranque As CheckBox
    Private numAltura As NumericUpDown
    Private numAncho As NumericUpDown
    Private chkArranque As CheckBox
    Private chkMinimizarAlCerrar As CheckBox
    Private rdbMostrarBarra As RadioButton
    Private rdbOcultarBarra As RadioButton
    Private chkTop As CheckBox
    Private chkFps As CheckBox

End Class
