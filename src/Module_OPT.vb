' Connects to the CDNBase application and resolves contractors for documents the rest of the
' program creates. JK_OPT_Wielofirmowosc fills a form's database combo box according to
' _Licencja_WersjaNr. JK_CDN_LogowanieAutomatyczne reads the combo text or the registry to pick a
' database, then logs in and stores the result in the shared JK_OPT_Application and JK_OPT_Login
' fields. JK_OPT_Dodaj_KNT and JK_OPT_Uzyj_KNT_Nieokreslony open sessions from JK_OPT_Login, so
' they need a successful login first. Wylogowanie releases the application object, so the next
' login must create a new one.
Imports System.IO.File
Imports System.Text    'do Encodingu
Imports System.Globalization.DateTimeFormatInfo

Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Roboczy_LogPath
Imports JK_Bibliotekax_4.JK_Roboczy_Log
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.module_Okno_Informacyjne_Naglowki_Faktur_Optima
Imports JK_Bibliotekax_4.JK_Pobierz_Dane
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4


Module Module_OPT

    ''' <summary>
    ''' Replaced with a fresh ApplicationClass on every login and set to Nothing by Wylogowanie.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application
    ''' <summary>
    ''' Caches the !NIEOKREŚLONY! contractor after its first lookup, so later calls reuse and
    ''' overwrite the same object.
    ''' </summary>
    Public JK_OPT_Nieokreslony = Nothing
    Public JK_OPT_Login
    Public JK_OPT_Sesja


    ''' <summary>
    ''' _Form is late-bound and must expose ComboBox_Bazy_Wielofirmowosc and TS_Srodkowy. Each combo
    ''' item has the form "Baz_Nazwa;Baz_NazwaBazy", except in the single-database case, which
    ''' JK_CDN_LogowanieAutomatyczne splits on ';'.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(_Form)
        Dim JK_Progres As New JK_Bibliotekax_4.JK_Progres

        Try
            ' At licence value 1 or below the combo shows only the configured database and cannot
            ' be changed.
            _Form.ComboBox_Bazy_Wielofirmowosc.Enabled = (_Licencja_WersjaNr > 1)

            If (_Licencja_WersjaNr <= 1) Then
                _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(_Serwer_Baza_Akronim)
                _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            End If

            ' Adds a toolbar button that opens the per-database licence dialog, JK_Licencje_Baz.
            If (_Licencja_WersjaNr > 1) Then
                _Form.TS_Srodkowy.Visible = True
                _Form.TS_Srodkowy.Items.Add("", My.Resources.KONFIGURACJA_16x16)
                Dim b1 As ToolStripButton = _Form.TS_Srodkowy.Items(0)
                AddHandler b1.Click, AddressOf JK_Licencje_Baz
                _Form.TS_Srodkowy.Items(0).Name = "Konfig"
            End If

            ' Between 2 and 998 the licence value caps how many databases are listed. For example,
            ' with value 3 and five active databases where the second fails the check, the first,
            ' third and fourth are added and the loop stops.
            If (_Licencja_WersjaNr > 1 And _Licencja_WersjaNr < 999) Then
                '************************************************************
                JK_Progres_Pokaz_Center_Form(_Form, JK_Progres)
                '************************************************************

                Dim DataTable_Bazy = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
                '************************************************************

                Application.DoEvents()

                Dim ile As Integer = 0
                For Each DataRow_Baza As DataRow In DataTable_Bazy.Rows
                    Application.DoEvents()
                    ' Only databases for which Sprawdz_Licencje_Bazy returns False are listed and
                    ' counted toward the cap.
                    If Sprawdz_Licencje_Bazy(DataRow_Baza("Baz_NazwaBazy")) = False Then
                        Application.DoEvents()
                        ile = ile + 1
                        _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(DataRow_Baza("Baz_Nazwa") & ";" & DataRow_Baza("Baz_NazwaBazy"))
                        If ile >= _Licencja_WersjaNr Then
                            Exit For
                        End If
                    End If
                Next
                Application.DoEvents()
                '************************************************************
                Sprawdz_Licencje_Bazy(_Serwer_Baza)
                '************************************************************
                Application.DoEvents()

                If _Form.ComboBox_Bazy_Wielofirmowosc.Items.Count > 0 Then
                    _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
                End If

                JK_Progres_Ukryj(JK_Progres)
            End If

            ' At exactly 999 every active database is listed, with no per-database check and no
            ' cap.
            If (_Licencja_WersjaNr = 999) Then
                Application.DoEvents()
                '************************************************************
                Dim DataTable_Bazy = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
                '************************************************************
                For Each DataRow_Baza As DataRow In DataTable_Bazy.Rows
                    Application.DoEvents()

                    _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(DataRow_Baza("Baz_Nazwa") & ";" & DataRow_Baza("Baz_NazwaBazy"))
                    Application.DoEvents()

                Next
            End If
           
            

        Catch ex As Exception
            ' Any exception is reported through the status form instead of being thrown to the
            ' caller.
            Form_Status_Dodaj_Blad()
        End Try
    End Sub

    Sub JK_Licencje_Baz()
        Dim _Formx As New Form_Licencje_Baz
        _Formx.JK_Status_Bar.Visible = False
        _Formx.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns True only when login completed and the application reported no HASP error text.
    ''' Every failure is written to the status form rather than thrown.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(_Moduly As String, _ComboBox_Bazy_Wielofirmowosc As ComboBox) As Boolean
        JK_CDN_LogowanieAutomatyczne = False
        Form_Status_Dodaj_Opis("Rozpoczynam logowanie do Optimy...", False)

        Try
            Dim Nakladka_Operator As String = Rejestr_Odczytaj("Nakladka_Operator", False)
            ' The stored password passes through JK_Kr before it is used for login.
            Dim Nakladka_Haslo As String = JK_Kr(Rejestr_Odczytaj("Nakladka_Haslo", False), False, "")

            Dim Bazy() As String

            Dim Serwer_Baza_Akronim As String = ""

            If _Licencja_WersjaNr > 1 Then

                ' With a combo box, the part before ';' is used, which is Baz_Nazwa for items
                ' added by JK_OPT_Wielofirmowosc.
                If IsNothing(_ComboBox_Bazy_Wielofirmowosc) = False Then
                    Bazy = _ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    Serwer_Baza_Akronim = Bazy(0)
                Else
                    ' The "CDN_" prefix is removed from the registry value, so "CDN_Firma" becomes
                    ' "Firma".
                    Serwer_Baza_Akronim = Strings.Replace(Rejestr_Odczytaj("Serwer_Baza_Akronim", False), "CDN_", "")

                End If
            Else
                Serwer_Baza_Akronim = Strings.Replace(Rejestr_Odczytaj("Serwer_Baza_Akronim", False), "CDN_", "")

            End If
            Rejestr_Odczytaj_Sciezka_Optima()

            ' Both the process working directory and My.Computer's current directory are set to
            ' the registry path before the application object is created.
            System.Environment.CurrentDirectory = Rejestr_Odczytaj_Sciezka_Optima()
            My.Computer.FileSystem.CurrentDirectory = Rejestr_Odczytaj_Sciezka_Optima()

            JK_OPT_Application = New CDNBase.ApplicationClass

            ' A non-blank Serwer_HASP registry value is passed to the application. A blank or
            ' missing value leaves the default.
            If Rejestr_Czy_jest("Serwer_HASP", False) Then
                Dim _HASPKey As String = (Rejestr_Odczytaj("Serwer_HASP", False)).ToString.Trim
                If Not _HASPKey = "" Then
                    JK_OPT_Application.HASPServerCommandLine = _HASPKey
                End If
            End If


            ' The registry key is only seeded when absent. Once it exists, later _Moduly values
            ' are ignored and the stored value wins, even when it is empty.
            If Not Rejestr_Czy_jest("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False) Then
                If Not _Moduly.Trim = "" Then
                    Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", _Moduly, False)
                Else
                    Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "", False)
                End If
            End If

            Try
                If Not (Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False)).ToString.Trim = "" Then
                    ' The list is upper-cased and split on ';' but the items are not trimmed. So
                    ' "kb;ha+" sets Modul_KB and Modul_HAplus, while "KB; HA" matches only KB
                    ' because " HA" fits no case.
                    Dim Wymagane_Moduly() As String = (Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False)).ToString.Trim.ToUpper.Split(";")

                    Dim Modul_KP As Boolean = False
                    Dim Modul_KH As Boolean = False
                    Dim Modul_FA As Boolean = False
                    Dim Modul_ST As Boolean = False
                    Dim Modul_HA As Boolean = False
                    Dim Modul_PAKIET As Boolean = False
                    Dim Modul_PAKIETplus As Boolean = False
                    Dim Modul_ANL As Boolean = False
                    Dim Modul_CRM As Boolean = False
                    Dim Modul_CRMplus As Boolean = False
                    Dim Modul_KHplus As Boolean = False
                    Dim Modul_DET As Boolean = False
                    Dim Modul_BIU As Boolean = False
                    Dim Modul_SRW As Boolean = False
                    Dim Modul_OBD As Boolean = False
                    Dim Modul_KB As Boolean = False
                    Dim Modul_KBplus As Boolean = False
                    Dim Modul_HAplus As Boolean = False

                    For Each Wymagany_Modul As String In Wymagane_Moduly
                        Select Case Wymagany_Modul
                            Case "KP"
                                Modul_KP = True
                            Case "KH"
                                Modul_KH = True
                            Case "ST"
                                Modul_ST = True
                            Case "FA"
                                Modul_FA = True
                            ' "MAG" and "HA" set the same flag; unknown codes are ignored.
                            Case "MAG", "HA"
                                Modul_HA = True
                            Case "PK"
                                Modul_PAKIET = True
                            Case "PK+"
                                Modul_PAKIETplus = True
                            Case "ANL"
                                Modul_ANL = True
                            Case "CRM"
                                Modul_CRM = True
                            Case "CRM+"
                                Modul_CRMplus = True
                            Case "KH+"
                                Modul_KHplus = True
                            Case "DET"
                                Modul_DET = True
                            Case "BIU"
                                Modul_BIU = True
                            Case "SRW"
                                Modul_SRW = True
                            Case "OBD"
                                Modul_OBD = True
                            Case "KB"
                                Modul_KB = True
                            Case "KB+"
                                Modul_KBplus = True
                            Case "HA+"
                                Modul_HAplus = True
                        End Select
                    Next

                    ' The flags are passed in an order different from their declarations: KHplus
                    ' follows KH and CRMplus comes last. That order must be kept when this call
                    ' changes.
                    JK_OPT_Login = JK_OPT_Application.Login(Nakladka_Operator, Nakladka_Haslo, Serwer_Baza_Akronim, Modul_KP, Modul_KH, Modul_KHplus, Modul_ST, Modul_FA, Modul_HA, Modul_PAKIET, Modul_PAKIETplus, Modul_CRM, Modul_ANL, Modul_DET, Modul_BIU, Modul_SRW, Modul_OBD, Modul_KB, Modul_KBplus, Modul_HAplus, Modul_CRMplus)

                Else
                    ' With an empty module list, login uses the operator's own module settings.
                    JK_OPT_Login = JK_OPT_Application.Login(Nakladka_Operator, Nakladka_Haslo, Serwer_Baza_Akronim)
                End If
            Catch ex As Exception
                If Not IsNothing(ex.InnerException) Then
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False)
                Else
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message, False)
                End If
                JK_OPT_Login = JK_OPT_Application.Login(Nakladka_Operator, Nakladka_Haslo, Serwer_Baza_Akronim)
            End Try

            ' Success is decided solely by HASPErrorDesc being blank after Login returns.
            If Not (JK_OPT_Application.HASPErrorDesc).Trim = "" Then
                Form_Status_Dodaj_Opis("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & (JK_OPT_Application.HASPErrorDesc).Trim, False)
            Else
                JK_CDN_LogowanieAutomatyczne = True
                Form_Status_Dodaj_Opis("Logowanie do Optimy poprawne.", False)
            End If

        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy! " & vbCrLf & ex.Message, False)
        End Try
    End Function

    ''' <summary>
    ''' Clears the login, unlocks and then drops the application object, and swallows any error.
    ''' JK_OPT_Nieokreslony is not reset here.
    ''' </summary>
    Public Sub Wylogowanie()
        Try
            JK_OPT_Login = Nothing
            JK_OPT_Application.UnlockApp()
            JK_OPT_Application = Nothing
            Form_Status_Dodaj_Opis("Wylogowano z Optimy.", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the shared !NIEOKREŚLONY! contractor with its NIP, name and address overwritten by
    ''' the arguments. Nothing is saved here. Needs JK_OPT_Login on first use, when the lookup by
    ''' Knt_Kod fills the cache.
    ''' </summary>
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(ByVal _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)
        Dim Kontrahent_Teraz
        If IsNothing(JK_OPT_Nieokreslony) Then

            Dim Roboczy_Session = JK_OPT_Login.CreateSession
            JK_OPT_Nieokreslony = Roboczy_Session.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        End If

        Kontrahent_Teraz = JK_OPT_Nieokreslony


        ' Spaces and hyphens are removed, so "123-456 78 90" becomes "1234567890".
        Kontrahent_Teraz.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim
        ' The name is split into 50-character pieces. A 120-character name gives Nazwa1 with
        ' characters 1–50, Nazwa2 with 51–100 and Nazwa3 with 101–120, and anything past 150 is
        ' dropped.
        Kontrahent_Teraz.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        Kontrahent_Teraz.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        Kontrahent_Teraz.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)


        ' Only the chosen address fields are written. Fields not written keep whatever an earlier
        ' call put on the shared object.
        If _czy_Dodatkowe = True Then
            Kontrahent_Teraz.Adres.Dodatkowe = _Dodatkowe.Trim
        Else
            Kontrahent_Teraz.Adres.Ulica = _Ulica.Trim
            Kontrahent_Teraz.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            Kontrahent_Teraz.Adres.Miasto = _Miasto.Trim
        End If


        Return Kontrahent_Teraz

    End Function
    ''' <summary>
    ''' Returns either a newly saved contractor keyed by NIP or the shared placeholder. It falls
    ''' back to the placeholder on request, on an empty NIP, on a NIP rejected by SprawdzNIP, or on
    ''' any exception while adding.
    ''' </summary>
    Public Function JK_OPT_Dodaj_KNT(ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)

        Dim Kontrahent_Teraz

        If _czy_Nieokreslony = True Then

            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False)

            Kontrahent_Teraz = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

        Else

            ' The cleaned NIP decides whether a new contractor is attempted. An input of only
            ' spaces or hyphens becomes empty.
            Dim NIP As String = _NIP.Replace(" ", "").Replace("-", "").Trim
            If Not NIP = "" Then
                Try
                    Dim Roboczy_Session = JK_OPT_Login.CreateSession
                    Dim Kontrahenci As Object = Roboczy_Session.CreateObject("CDN.Kontrahenci")
                    Kontrahent_Teraz = Kontrahenci.addNew

                    ' A result of 0 from SprawdzNIP is treated as an invalid NIP. The placeholder
                    ' then gets an empty NIP because NIP is cleared first.
                    If Kontrahent_Teraz.NumerNIP.SprawdzNIP("", NIP) = 0 Then
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & NIP & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False)
                        NIP = ""
                        Kontrahent_Teraz = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                    Else
                        ' The NIP also serves as the akronim, which is the Knt_Kod used to reload
                        ' the record after saving.
                        Kontrahent_Teraz.Akronim = NIP
                        Kontrahent_Teraz.NipE = NIP
                        Kontrahent_Teraz.Finalny = 0
                        Kontrahent_Teraz.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                        Kontrahent_Teraz.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                        Kontrahent_Teraz.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

                        If _czy_Dodatkowe = True Then
                            Kontrahent_Teraz.Adres.Dodatkowe = _Dodatkowe.Trim
                        Else
                            Kontrahent_Teraz.Adres.Ulica = _Ulica.Trim
                            Kontrahent_Teraz.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            Kontrahent_Teraz.Adres.Miasto = _Miasto.Trim
                        End If

                        ' Saving the session writes the new contractor. A failure here, such as an
                        ' existing akronim, goes to the catch and falls back to the placeholder.
                        Roboczy_Session.Save()

                        Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & NIP, False)

                        ' Reloads the saved record by its akronim so the caller gets the stored
                        ' contractor instead of the addNew object.
                        Kontrahent_Teraz = Roboczy_Session.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Kontrahent_Teraz.Akronim & "'")

                    End If
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
                    ' Unlike the invalid-NIP path, these fallbacks pass the original _NIP, so the
                    ' placeholder keeps the caller's raw NIP after cleaning.
                    Kontrahent_Teraz = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                End Try
            Else
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
                Kontrahent_Teraz = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            End If

        End If

        Return Kontrahent_Teraz

    End Function

End Module
