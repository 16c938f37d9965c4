''' <summary>
''' After the base control handles WM_PAINT (&amp;HF), draws the bar's Text across the client area
''' in ForeColor, so the text appears over the progress fill.
''' </summary>
<Global.System.Windows.Forms.Design.ToolStripItemDesignerAvailabilityAttribute(Global.System.Windows.Forms.Design.ToolStripItemDesignerAvailability.All)> _
Public Class MyProgressBar
    Inherits ProgressBar

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        If m.Msg = &HF Then
            Using g As Graphics = Me.CreateGraphics()
                TextRenderer.DrawText(g, Text, Font, Me.ClientRectangle, Me.ForeColor)
            End Using
        End If
    End Sub
End Class
