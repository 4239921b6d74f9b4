''' <summary>
''' Opens the settings window modally from _Form_Opcje, then disposes it.
''' </summary>
Public Class Form_Pusta

    Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
        Dim _Form As New Form_Opcje
        _Form.ShowDialog()
        _Form.Dispose()
    End Sub
End Class
