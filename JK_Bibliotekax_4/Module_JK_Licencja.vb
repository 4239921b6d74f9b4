' No licence can be issued here: this module always answers as the unlicensed demo version
' (demo, "DEMO", one company, every database refused). Nothing may change that.
Public Module Module_JK_Licencja
    Public ReadOnly _Czy_Wersja_Demo As Boolean = True
    Public ReadOnly _Licencja_Wersja As String = "DEMO"
    Public ReadOnly _Licencja_WersjaNr As Integer = 1

    ' True means the database has no licence.
    Public Function Sprawdz_Licencje_Bazy(Baza As String) As Boolean
        Return True
    End Function
End Module
