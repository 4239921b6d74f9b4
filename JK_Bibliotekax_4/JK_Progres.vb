''' <summary>
''' A borderless, always-on-top "please wait" box with no taskbar entry. The module below centres it
''' over a given form and shows it, then repaints it at once so the text appears even while the
''' caller keeps the UI thread busy. Hiding keeps the box for reuse.
''' </summary>
Public Class JK_Progres
    Inherits Form

    Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(200, 50)
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle})
    End Sub
End Class

Public Module module_jk_progres

    Public Sub JK_Progres_Pokaz_Center_Form(_Form As Form, Progres As JK_Progres)
        Progres.Location = New Point(_Form.Left + (_Form.Width - Progres.Width) \ 2, _Form.Top + (_Form.Height - Progres.Height) \ 2)
        Progres.Show()
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(Progres As JK_Progres)
        Progres.Hide()
    End Sub
End Module
