''' <summary>Utilidades compartidas por los formularios.</summary>
Public Module UtilForm
    ''' <summary>Centra el formulario en el área de trabajo de la pantalla principal.</summary>
    Public Sub CentrarEnPantalla(f As Form)
        Try
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            f.Location = New Point(area.X + CInt(area.Width / 2 - f.Width / 2), area.Y + CInt(area.Height / 2 - f.Height / 2))
        Catch ex As Exception
        End Try
    End Sub
End Module
