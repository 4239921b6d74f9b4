''' <summary>
''' Settings editor that reads the ten fixed names, plus the name of each DGV_Par_Dodatkowe entry,
''' from the program's registry key into a grid whose name column is read-only; Zapisz writes every
''' row back. Values whose names end in _Haslo are decrypted with JK_Kr for display and encrypted
''' again on save, so the grid shows plain text. Zapisz ends with DialogResult OK, which
''' Ustal_Connection checks.
''' </summary>
Public Class Form_Opcje
    Inherits Form

    Dim DGV As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    Sub New()
        Text = "Opcje"
        ClientSize = New Size(600, 400)
        StartPosition = FormStartPosition.CenterScreen
        DGV.Columns.Add("Parametr", "Parametr")
        DGV.Columns.Add("Wartosc", "Wartość")
        DGV.Columns(0).ReadOnly = True
        Dim Parametry As New List(Of String) From {"Serwer_Baza_Akronim", "Sciezka_Optima", "Nakladka_Operator", "Nakladka_Haslo", "Serwer_HASP", "Serwer", "Serwer_Baza", "Serwer_User", "Serwer_Haslo", "Serwer_Integrated_Security"}
        For Each Par As String() In JK_Module1.DGV_Par_Dodatkowe
            Parametry.Add(Par(0))
        Next
        For Each Nazwa As String In Parametry
            Dim Wartosc As String = Rejestr_Odczytaj(Nazwa, False)
            If Nazwa.EndsWith("_Haslo") Then Wartosc = JK_Kr(Wartosc, False, "")
            DGV.Rows.Add(Nazwa, Wartosc)
        Next
        Dim Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom, .Height = 30}
        AddHandler Button_Zapisz.Click, AddressOf Zapisz
        Controls.Add(DGV)
        Controls.Add(Button_Zapisz)
    End Sub

    Private Sub Zapisz(sender As Object, e As EventArgs)
        ' EndEdit commits a cell still in edit mode; without it the last typed value would not be
        ' saved.
        DGV.EndEdit()
        For Each Row As DataGridViewRow In DGV.Rows
            Dim Nazwa As String = Row.Cells(0).Value
            Dim Wartosc As String = JK_Null(Row.Cells(1).Value, "")
            If Nazwa.EndsWith("_Haslo") Then Wartosc = JK_Kr(Wartosc, True, "")
            Rejestr_Zapisz(Nazwa, Wartosc, False)
        Next
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
