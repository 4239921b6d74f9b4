''' <summary>
''' Keeps the program's one SQL Server connection and the registry settings it is built from.
''' Ustal_Connection must run first: it may keep offering the options window until a company acronym
''' is set, then opens the connection and stores success as a Boolean in the form's Tag.
''' Tabela_Select then builds a query from its parts and fills a DataTable on that connection.
''' </summary>
Public Module Module_JK_Tabele
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    Public _Serwer, _Serwer_Baza, _Serwer_Baza_Akronim, _Serwer_User, _Serwer_Haslo As String
    Public _Serwer_Integrated_Security As Boolean
    Public Connection_Baza As SqlClient.SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlClient.SqlCommand

    Private Sub Wczytaj_Ustawienia()
        _Serwer = Rejestr_Odczytaj("Serwer", False)
        _Serwer_Baza = Rejestr_Odczytaj("Serwer_Baza", False)
        _Serwer_Baza_Akronim = Rejestr_Odczytaj("Serwer_Baza_Akronim", False)
        _Serwer_User = Rejestr_Odczytaj("Serwer_User", False)
        _Serwer_Haslo = JK_Kr(Rejestr_Odczytaj("Serwer_Haslo", False), False, "")
        ' Any casing of TRUE selects Windows authentication; anything else, empty included, uses
        ' the stored user and the decrypted password.
        _Serwer_Integrated_Security = Rejestr_Odczytaj("Serwer_Integrated_Security", False).ToUpper = "TRUE"
    End Sub

    Public Sub Ustal_Connection(_Form As Form, Pokaz_Opcje As Boolean)
        Wczytaj_Ustawienia()
        ' Stops once an acronym is saved or when the window is closed without OK.
        Do While _Serwer_Baza_Akronim = "" And Pokaz_Opcje
            Using _Form_Opcje As New Form_Opcje
                If _Form_Opcje.ShowDialog() <> DialogResult.OK Then Exit Do
            End Using
            Wczytaj_Ustawienia()
        Loop
        Dim OK As Boolean = _Serwer_Baza_Akronim <> ""
        ' With no server name, no connection is tried and the Tag reflects only the acronym check.
        If OK And _Serwer <> "" Then
            Try
                Connection_Baza = New SqlClient.SqlConnection("Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo))
                Connection_Baza.Open()
                Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand With {.Connection = Connection_Baza, .CommandTimeout = 15, .CommandType = CommandType.Text}
            Catch ex As Exception
                Form_Status_Dodaj_Blad()
                OK = False
            End Try
        End If
        _Form.Tag = OK
    End Sub

    Public Function Tabela_Select(Kolumny As String, Tabela As String, Warunek As String, Sortowanie As String, Wszystkie As Boolean, Ile As Integer) As DataTable
        ' Example: Ile 5, Kolumny "a, b", Tabela "T", Warunek "x = 1" and Sortowanie "a" give
        ' SELECT TOP 5 a, b FROM T WHERE x = 1 ORDER BY a; Ile 0 or less adds no TOP.
        Dim Polecenie As String = "SELECT " & IIf(Ile > 0, "TOP " & Ile & " ", "") & Kolumny & " FROM " & Tabela
        If Warunek <> "" Then Polecenie &= " WHERE " & Warunek
        If Sortowanie <> "" Then Polecenie &= " ORDER BY " & Sortowanie
        Tabela_Select = New DataTable
        Using Adapter As New SqlClient.SqlDataAdapter(Polecenie, Connection_Baza)
            Adapter.Fill(Tabela_Select)
        End Using
    End Function

    Public Sub Tabela_STAT()
        _Serwer_Baza = Connection_Baza.Database
    End Sub
End Module
