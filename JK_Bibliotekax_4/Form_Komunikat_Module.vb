''' <summary>
''' Builds a message window in code: a fixed 400×160 dialog with an optional red background and
''' error icon, the text in a label and up to two buttons laid out from the right. The second button
''' answers Cancel and the first OK, and when Sekundy is positive a timer closes the window with
''' Domyslny. A non-modal window is shown and Domyslny is returned at once; only the modal path
''' waits for the answer and then disposes the form.
''' </summary>
Public Module Form_Komunikat_Module

    Public Enum _Tlo
        Czerwony
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK
    End Enum

    Public Function JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Tytul As String, Tekst As String, Button1 As String, Button1_Ikona As _Button_Ikona, Button2 As String, Button2_Ikona As _Button_Ikona, Modalny As Boolean, Sekundy As Integer, Domyslny As DialogResult) As DialogResult
        Dim _Form As New Form With {.Text = Tytul, .ClientSize = New Size(400, 160), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False}
        If Tlo = _Tlo.Czerwony Then _Form.BackColor = Color.Red : _Form.ForeColor = Color.White
        If Ikona = _Ikona.Blad Then _Form.Controls.Add(New PictureBox With {.Image = SystemIcons.Error.ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
        _Form.Controls.Add(New Label With {.Text = Tekst, .Location = New Point(56, 12), .Size = New Size(332, 100)})
        ' 313 = 400 − 12 − 75 puts the first placed button 12 pixels from the right edge, and each
        ' placed button moves X left by 81, so Button2 sits at 313 and Button1 at 232.
        Dim X As Integer = 313
        Dim Dodaj_Button = Sub(_Tekst As String, _Ikona_B As _Button_Ikona, Wynik As DialogResult)
                               ' A button with neither text nor icon is skipped without moving X,
                               ' so a lone Button1 takes the rightmost slot.
                               If _Tekst = "" And _Ikona_B = _Button_Ikona.Brak Then Return
                               _Form.Controls.Add(New Button With {.Text = IIf(_Tekst = "", _Ikona_B.ToString, _Tekst), .DialogResult = Wynik, .Location = New Point(X, 125), .Size = New Size(75, 23), .BackColor = SystemColors.Control, .ForeColor = SystemColors.ControlText})
                               X -= 81
                           End Sub
        Dodaj_Button(Button2, Button2_Ikona, DialogResult.Cancel)
        Dodaj_Button(Button1, Button1_Ikona, DialogResult.OK)
        If Sekundy > 0 Then
            Dim Zegar As New Timer With {.Interval = Sekundy * 1000}
            AddHandler Zegar.Tick, Sub()
                                       Zegar.Stop()
                                       _Form.DialogResult = Domyslny
                                       _Form.Close()
                                   End Sub
            AddHandler _Form.FormClosed, Sub() Zegar.Dispose()
            Zegar.Start()
        End If
        If Not Modalny Then
            _Form.Show()
            Return Domyslny
        End If
        JK_Komunikat = _Form.ShowDialog()
        _Form.Dispose()
    End Function
End Module
