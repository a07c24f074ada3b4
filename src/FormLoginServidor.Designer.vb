Partial Class FormLoginServidor
    Inherits Form

    Private txtEmail As TextBox
    Private txtPass As TextBox
    Private btnConectar As Button
    Private btnCancelar As Button
    Private lblEstado As Label
    Private chkRecordar As CheckBox

End Class
