''' <summary>
''' Appends lines to one shared status window, creating and showing it again whenever it is missing
''' or was closed. A leading #C colours the text red and #P dark orange, and the two marker
''' characters are dropped. Each | becomes a line break, and every call ends with one.
''' </summary>
Public Module Module_Form_Status
    Private Form_Status As Form
    Private RTB As RichTextBox

    Public Sub Form_Status_Dodaj_Opis(Tekst As String, Czysc As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            RTB = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
            Form_Status = New Form With {.Name = "Form_Status", .Text = "Status", .ClientSize = New Size(500, 300)}
            Form_Status.Controls.Add(RTB)
            Form_Status.Show()
        End If
        If Czysc Then RTB.Clear()
        Dim Kolor As Color = Color.Black
        If Tekst.StartsWith("#C") Then Kolor = Color.Red
        If Tekst.StartsWith("#P") Then Kolor = Color.DarkOrange
        If Kolor <> Color.Black Then Tekst = Tekst.Substring(2)
        RTB.SelectionStart = RTB.TextLength
        RTB.SelectionColor = Kolor
        RTB.SelectedText = Tekst.Replace("|", vbLf) & vbLf
        RTB.ScrollToCaret()
    End Sub
End Module
