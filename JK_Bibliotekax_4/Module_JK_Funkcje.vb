''' <summary>
''' Helpers for null values, per-user encryption of stored text and error reporting to the status
''' window.
''' </summary>
Public Module Module_JK_Funkcje

    Public Function JK_Null(Wartosc As Object, Domyslna As Object) As Object
        If Wartosc Is Nothing OrElse IsDBNull(Wartosc) Then Return Domyslna
        Return Wartosc
    End Function

    Public Function JK_Kr(Tekst As String, Szyfruj As Boolean, Klucz As String) As String
        ' Empty text stays empty both ways; the Klucz bytes are the DPAPI entropy, so decryption
        ' needs the same key and the same Windows user.
        If Tekst = "" Then Return ""
        Dim Entropia As Byte() = System.Text.Encoding.UTF8.GetBytes(Klucz)
        ' The encrypted bytes are returned as Base64 so they can be kept as a registry string.
        If Szyfruj Then Return Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(Tekst), Entropia, DataProtectionScope.CurrentUser))
        Return System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(Tekst), Entropia, DataProtectionScope.CurrentUser))
    End Function

    Public Sub Form_Status_Dodaj_Blad()
        ' Relies on Err, which a VB Catch block fills with the caught exception.
        Form_Status_Dodaj_Opis("#C" & Err.Description, False)
    End Sub
End Module
