' One test a job of the program (start, settings, loading the report, import from the button,
' import behind the refused login, grouped receipts), then the rules the import rests on.
Public Class Testy
    ''' <summary>
    ''' A new temporary folder for each Nowy_Form1 call; Csv and Tabela use the latest one.
    ''' </summary>
    Private Katalog As String

    ' Form1 as the program creates it, with the settings saved on a copy of the sample company.
    Private Function Nowy_Form1() As Form1
        ' The test host has no entry assembly, so Application.ProductName in the library names the library.
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\JK_Bibliotekax_4")
            For Each n In k.GetValueNames
                k.DeleteValue(n)
            Next
        End Using
        Katalog = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        ' Tests write to a copy, never to the sample file beside the test assembly.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firma_Demo.xml"), IO.Path.Combine(Katalog, "Firma_Test.xml"))
        Rejestr_Zapisz("Serwer_Baza_Akronim", "Firma_Test", False)
        Rejestr_Zapisz("Sciezka_Optima", Katalog, False)
        Rejestr_Zapisz("Nakladka_Operator", "ADMIN", False)
        ' Clearing the status window here keeps earlier tests' messages out of Status().
        Form_Status_Dodaj_Opis("", True)
        Nowy_Form1 = New Form1
        Nowy_Form1.Show()
    End Function

    ''' <summary>
    ''' Writes the report header and the given rows to raport.csv in Katalog, replacing any earlier
    ''' file, and returns its path.
    ''' </summary>
    Private Function Csv(ParamArray Wiersze() As String) As String
        Csv = IO.Path.Combine(Katalog, "raport.csv")
        IO.File.WriteAllLines(Csv, {"invoice_number,tax_point_date,vendor,v_nip,c_nip,address,postal_code,city,Location,tax_rate,cena_netto,tax_amount"}.Concat(Wiersze), Text.Encoding.UTF8)
    End Function

    ' Clicks the button and answers each modal window it opens with Akcja.
    Private Sub Przy_Oknie(Przycisk As Button, Akcja As Action(Of Form))
        ' The Windows Forms timer ticks inside the message loop of the modal window that the click
        ' opens, so Akcja runs on that window every 100 ms while it stays open.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim o = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal)
                                   If o IsNot Nothing Then Akcja(o)
                               End Sub
            t.Start()
            Przycisk.PerformClick()
        End Using
    End Sub

    ' Picks the file in the file dialog; closes the error message window.
    Private Sub Wczytaj(f As Form1, Plik As String)
        Przy_Oknie(f.Button_Wczytaj, Sub(o)
                                         If o.Text = "Błąd" Then o.Close() : Return
                                         ' The dialog must be a form holding a ComboBox that shows
                                         ' *.csv and an Open button; First throws when either is
                                         ' missing.
                                         o.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "*.csv").Text = Plik
                                         o.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                     End Sub)
    End Sub

    ' Module_OPT's own login: the HASP licence server refuses, but the login stays for the tries behind it.
    Private Function Zaloguj() As Boolean
        ' Finds the public JK_CDN_LogowanieAutomatyczne on Module_OPT in Form1's assembly by name
        ' and calls it as a shared method; its Object result is converted to Boolean on return.
        Return GetType(Form1).Assembly.GetType("JK_ImportVAT_UberEATS.Module_OPT").GetMethod("JK_CDN_LogowanieAutomatyczne").Invoke(Nothing, {"KB;KP", Nothing})
    End Function

    Private Function Tabela(Nazwa As String) As DataRowCollection
        Dim ds As New DataSet
        ' Reads the company file afresh, so it shows what the stub's last Save wrote; a table that
        ' was never written gives an empty row collection.
        ds.ReadXml(IO.Path.Combine(Katalog, "Firma_Test.xml"))
        Return If(ds.Tables.Contains(Nazwa), ds.Tables(Nazwa).Rows, New DataTable().Rows)
    End Function

    Private Function Status() As String
        Return Application.OpenForms("Form_Status").Controls(0).Text
    End Function

    <Fact> Sub Start_otwiera_wersje_DEMO_z_zapisana_firma()
        Using f = Nowy_Form1()
            Assert.Contains("[DEMO ver.", f.Text)
            Assert.Equal({"Firma_Test"}, f.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
        End Using
    End Sub

    <Fact> Sub Ustawienia_z_okna_opcji_czyta_import()
        Using f = Nowy_Form1()
            ' The registry was emptied, so SPRZEDAŻ here is the default from a DGV_Par_Dodatkowe
            ' entry.
            Assert.Equal("SPRZEDAŻ", Rejestr_Odczytaj("Podrejestr", False))
            Przy_Oknie(f._Form_Opcje, Sub(o)
                                          For Each r As DataGridViewRow In o.Controls.OfType(Of DataGridView).Single.Rows
                                              If r.Cells(0).Value = "Podrejestr" Then r.Cells(1).Value = "UBER"
                                              If r.Cells(0).Value = "Nakladka_Haslo" Then r.Cells(1).Value = "tajne"
                                          Next
                                          o.Controls.OfType(Of Button).Single.PerformClick()
                                      End Sub)
            ' The stored value differs from the typed one, yet JK_Kr decrypts it back, so _Haslo
            ' values are saved encrypted.
            Assert.NotEqual("tajne", Rejestr_Odczytaj("Nakladka_Haslo", False))
            Assert.Equal("tajne", JK_Kr(Rejestr_Odczytaj("Nakladka_Haslo", False), False, ""))
            Wczytaj(f, Csv("FV/1,2024-05-14,Bistro,,,,,,Warszawa,0.23,100.00,23.00"))
            Zaloguj()
            f.Dodaj_Vat(0)
            Assert.Equal("UBER", Tabela("RejestryVat")(0)("VaN_Rejestr"))
        End Using
    End Sub

    <Fact> Sub Wczytanie_pliku_bierze_10_wierszy_wersji_DEMO()
        Using f = Nowy_Form1()
            ' Twelve rows are written; the table keeps 10, and the button counts them.
            Wczytaj(f, Csv(Enumerable.Range(1, 12).Select(Function(i) "FV/" & i & ",2024-05-14,Bistro,,,,,,Warszawa,0.23,10.00,2.30").ToArray))
            Assert.Equal(10, f._DataTable.Rows.Count)
            Assert.True(f.Button_Zapisz.Enabled)
            Assert.Equal("Rozpocznij import, liczba faktur + paragonów: 10", f.Button_Zapisz.Text)
            ' A row that opens a quote and never closes it cannot be parsed; the load then leaves
            ' the import disabled with its plain caption.
            Wczytaj(f, Csv("""FV/1,2024-05-14"))
            Assert.False(f.Button_Zapisz.Enabled)
            Assert.Equal("Rozpocznij import", f.Button_Zapisz.Text)
        End Using
    End Sub

    <Fact> Sub Import_z_przycisku_konczy_odmowa_serwera_HASP()
        Using f = Nowy_Form1()
            ' 1234563218 passes the stub's NIP check: 1·6+2·5+3·7+4·2+5·3+6·4+3·5+2·6+1·7 = 118,
            ' and 118 mod 11 = 8, the last digit.
            Wczytaj(f, Csv("FV/1,2024-05-14,Bistro,1234563218,,,,,Warszawa,0.23,100.00,23.00"))
            ' Through the button the import meets the HASP refusal: the status names the error and
            ' no entry is saved.
            f.Button_Zapisz.PerformClick()
            Assert.Contains("HASPError", Status())
            Assert.Equal(0, Tabela("RejestryVat").Count)
        End Using
    End Sub

    <Fact> Sub Import_zaklada_kontrahentow_i_odrzuca_duplikaty()
        Using f = Nowy_Form1()
            ' The quoted vendor keeps its comma, and PL 123-456-32-18 becomes customer code
            ' 1234563218; Kawiarnia, with NIP 123, is saved under the code !NIEOKREŚLONY! but
            ' keeps its own name.
            Wczytaj(f, Csv("FV/1,2024-05-14,""Bistro, Sp. z o.o."",PL 123-456-32-18,,ul. Prosta 1,00-001,Warszawa,Warszawa,0.23,100.00,23.00",
                           "FV/2,2024-05-15,Kawiarnia,123,,,,,Warszawa,0.23,10.00,2.30"))
            Assert.False(Zaloguj())
            f.Dodaj_Vat(0)
            Dim v = Tabela("RejestryVat")
            Assert.Equal(2, v.Count)
            Assert.Equal({"1234563218", "Bistro, Sp. z o.o.", "2"}, {v(0)("VaN_PodmiotKod"), v(0)("VaN_PodmiotNazwa"), v(0)("VaN_Typ")})
            Assert.Equal("00-001", Tabela("Kontrahenci")(1)("Knt_KodPocztowy"))
            Assert.Equal({"!NIEOKREŚLONY!", "Kawiarnia"}, {v(1)("VaN_PodmiotKod"), v(1)("VaN_PodmiotNazwa")})
            ' A second import of the same rows adds nothing and reports the duplicates.
            f.Dodaj_Vat(0)
            Assert.Equal(2, Tabela("RejestryVat").Count)
            Assert.Contains("duplikacja", Status())
        End Using
    End Sub

    <Fact> Sub Paragony_bez_NIP_w_zapisie_miesiaca_po_stawkach()
        Using f = Nowy_Form1()
            CType(f.Controls("CheckBox_GrupujParagon"), CheckBox).Checked = True
            Wczytaj(f, Csv("FV/1,2024-02-10,Bistro,1234563218,,,,,Warszawa,0.23,100.00,23.00",
                           "P/1,2024-02-10,Klient,,,,,,Warszawa,0.08,10.00,0.80",
                           "P/2,2024-02-20,Klient,,,,,,Warszawa,0.08,20.50,1.64",
                           "P/3,2024-02-21,Klient,,,,,,Warszawa,0.23,10.00,2.30",
                           "P/4,2024-03-01,Klient,,,,,,Warszawa,0.08,5.00,0.40"))
            Zaloguj()
            Dim n As Integer
            f.Dodaj_Vat(n)
            f.Dodaj_VatPA(n)
            Dim v = Tabela("RejestryVat"), e = Tabela("ElementyVat")
            ' The invoice with a NIP stays its own entry, while the receipts become one entry a
            ' month.
            Assert.Equal({"FV/1", "Paragony z 2024-02", "Paragony z 2024-03"}, v.Cast(Of DataRow).Select(Function(r) r("VaN_Dokument")))
            ' A month's entry is dated its last day, 2024-02-29 in the leap February. February's
            ' 8% receipts add up to 10.00 + 20.50 = 30.5 net and 0.80 + 1.64 = 2.44 VAT, and
            ' Skip(1) passes over the invoice's element.
            Assert.Equal({"2024-02-29", "Paragony z 2024-02", "2024-03-31"}, {v(1)("VaN_DataZap"), v(1)("VaN_PodmiotNazwa"), v(2)("VaN_DataZap")})
            ' One element a rate in each month's entry.
            Assert.Equal({"8 30.5 2.44", "23 10 2.3", "8 5 0.4"}, e.Cast(Of DataRow).Skip(1).Select(Function(r) r("VaT_Stawka") & " " & r("VaT_Netto") & " " & r("VaT_VAT")))
            ' n, shared by both calls, ends at 5, the number of rows written.
            Assert.Equal(5, n)
        End Using
    End Sub

    <Fact> Sub Stawka_kwoty_kategoria_i_typ_zapisu()
        Using f = Nowy_Form1()
            ' An import set to zakup gives VaN_Typ 1, where the sales imports above give 2.
            Rejestr_Zapisz("Import <SPRZEDAZ/ZAKUP>", "zakup", False)
            ' Cutting "Uber -" from "Uber - Kraków" gives the category Kraków, while the
            ' description keeps the whole location.
            Rejestr_Zapisz("Wycinaj z lokalizacji", "Uber -", False)
            Wczytaj(f, Csv("FV/1,2024-05-14,A,,,,,,Uber - Kraków,0.23,100.00,23.00",
                           "FV/2,2024-05-14,B,,,,,,Uber - Kraków,,50.00,",
                           "FV/3,2024-05-14,C,,,,,,Uber - Kraków,0.23,,1.00"))
            Zaloguj()
            f.Dodaj_Vat(0)
            Dim v = Tabela("RejestryVat"), e = Tabela("ElementyVat")
            Assert.Equal({"FV/1", "FV/2"}, v.Cast(Of DataRow).Select(Function(r) r("VaN_Dokument")))
            Assert.Equal({"1", "Kraków", "Uber - Kraków"}, {v(0)("VaN_Typ"), v(0)("VaN_Kategoria"), v(0)("VaN_KategoriaOpis")})
            ' The rate 0.23 is saved as 23, and FV/2's missing rate and VAT as 0 with flag 1.
            Assert.Equal({"23", "2", "1"}, {e(0)("VaT_Stawka"), e(0)("VaT_Flaga"), e(0)("VaT_Odliczenia")})
            Assert.Equal({"0", "1", "0", "0"}, {e(1)("VaT_Stawka"), e(1)("VaT_Flaga"), e(1)("VaT_Odliczenia"), e(1)("VaT_VAT")})
        End Using
    End Sub
End Class
