''' <summary>Renderer de los dos menús oscuros (el de la barra y el de la bandeja): fondo oscuro,
''' texto claro, el ítem bajo el mouse resaltado y separadores oscuros.</summary>
Public Class RenderizadorOscuro
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Shared palette for every override: C_FONDO fills strip, margin and separator backgrounds,
    ''' C_RESALTE draws the border, the hovered item and separator lines, and text uses C_TEXTO or
    ''' C_INACTIVO for disabled items.
    ''' </summary>
    Private Shared ReadOnly C_FONDO As Color = Color.FromArgb(15, 23, 42)
    Private Shared ReadOnly C_RESALTE As Color = Color.FromArgb(51, 65, 85)
    Private Shared ReadOnly C_TEXTO As Color = Color.FromArgb(226, 232, 240)
    Private Shared ReadOnly C_INACTIVO As Color = Color.FromArgb(100, 116, 139)

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(C_FONDO)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
        ' The icon column gets the same dark fill as the strip instead of the base renderer's own
        ' margin colours.
        OnRenderToolStripBackground(e)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        Using p As New Pen(C_RESALTE)
            ' Width - 1 and Height - 1 keep the one-pixel outline inside the strip, because
            ' DrawRectangle reaches one pixel past the given width and height.
            e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
        End Using
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        ' A disabled item is never highlighted, even while hovered, so it keeps the plain
        ' background.
        Using b As New SolidBrush(If(e.Item.Selected AndAlso e.Item.Enabled, C_RESALTE, C_FONDO))
            e.Graphics.FillRectangle(b, New Rectangle(Point.Empty, e.Item.Size))
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        e.TextColor = If(e.Item.Enabled, C_TEXTO, C_INACTIVO)
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        Using b As New SolidBrush(C_FONDO), p As New Pen(C_RESALTE)
            e.Graphics.FillRectangle(b, New Rectangle(Point.Empty, e.Item.Size))
            ' The line is inset 4 px on each side at mid-height: a 100x7 separator gets a line
            ' from x 4 to x 96 at y 3.
            e.Graphics.DrawLine(p, 4, e.Item.Height \ 2, e.Item.Width - 4, e.Item.Height \ 2)
        End Using
    End Sub
End Class
