''' <summary>
''' Reads and writes string settings under HKCU\Software\JK, in a subkey named after the program or,
''' when Wspolny is set, the shared subkey Wspolne. Each call opens the key, creating it if needed,
''' and closes it itself.
''' </summary>
Public Module JK_Rejestry

    Private Function Klucz(Wspolny As Boolean) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & IIf(Wspolny, "Wspolne", Application.ProductName))
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String, Wspolny As Boolean)
        Using Key = Klucz(Wspolny)
            Key.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

    Public Function Rejestr_Odczytaj(Nazwa As String, Wspolny As Boolean) As String
        Dim Domyslna As String = ""
        For Each Par As String() In JK_Module1.DGV_Par_Dodatkowe
            ' A later entry with the same name wins; a name found neither in the list nor in the
            ' registry reads as an empty string.
            If Par(0) = Nazwa Then Domyslna = Par(1)
        Next
        Using Key = Klucz(Wspolny)
            Return Key.GetValue(Nazwa, Domyslna).ToString
        End Using
    End Function

    Public Function Rejestr_Czy_jest(Nazwa As String, Wspolny As Boolean) As Boolean
        Using Key = Klucz(Wspolny)
            Return Key.GetValue(Nazwa) IsNot Nothing
        End Using
    End Function

    Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
        Return Rejestr_Odczytaj("Sciezka_Optima", False)
    End Function
End Module
