''' <summary>
''' Lists the active databases from CDN.Bazy in a read-only grid, and ticks Licencja only where
''' Sprawdz_Licencje_Bazy returns False. Tabela_Select needs the connection from Ustal_Connection to
''' be open first.
''' </summary>
Public Class Form_Licencje_Baz
    Inherits Form_Pusta

    Sub New()
        Text = "Licencje baz"
        ClientSize = New Size(500, 400)
        Dim Tabela As DataTable = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
        Tabela.Columns.Add("Licencja", GetType(Boolean))
        For Each Row As DataRow In Tabela.Rows
            Row("Licencja") = Not Sprawdz_Licencje_Bazy(Row("Baz_NazwaBazy"))
        Next
        Dim DGV As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = Tabela, .ReadOnly = True, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Controls.Add(DGV)
        DGV.BringToFront()
    End Sub
End Class
