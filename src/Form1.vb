''' <summary>
''' Reads a CSV of invoice and receipt rows into a DataTable and posts them as VAT register records
''' through the CDN COM objects. Wczytaj_PLIK fills _DataTable. Zapisz_PLIK logs in and calls
''' Dodaj_Vat, which writes one record per row. When receipt grouping is checked, Dodaj_Vat takes
''' only rows with a v_nip, and Zapisz_PLIK then calls Dodaj_VatPA, which sums the rows without one
''' into a single record per month. Both look up or create the counterparty through Dodaj_KNT, which
''' falls back to Uzyj_KNT_Nieokreslony; that fallback is cached in pom_NIEOKRESLONY and shared by
''' every record that uses it.
''' </summary>
Public Class Form1
	Inherits JK_Bibliotekax_4.Form_Pusta
	Public GenerujDokumenty_BLAD As Boolean = False

	''' <summary>
	''' Progress window shown while the CSV is read; it is hidden on both the success and the error
	''' path.
	''' </summary>
	Public JK_Progres As New JK_Bibliotekax_4.JK_Progres
	''' <summary>
	''' Rows from the last CSV read. It is replaced on every load, and both Dodaj methods read
	''' columns such as v_nip, vendor, invoice_number, tax_rate, cena_netto, tax_amount,
	''' tax_point_date and Location from it by name.
	''' </summary>
	Public _DataTable As New DataTable
	''' <summary>
	''' Late-bound collection taken from sesja_KNT in Dodaj_KNT; new counterparties are added
	''' through it.
	''' </summary>
	Dim Podmioty
	''' <summary>
	''' Copied from the licence flag in Form1_Load, though the import methods read _Czy_Wersja_Demo
	''' directly.
	''' </summary>
	Public demo As Boolean = True
	Public _load As Boolean = True
	''' <summary>
	''' Session used only to create counterparties; its Save commits a new counterparty separately
	''' from the session that holds the VAT record.
	''' </summary>
	Dim sesja_KNT As CDNBase.AdoSession
	Dim WartosciParagonów

	''' <summary>
	''' The first three names in the pair list are the same keys that Dodaj_Vat and Dodaj_VatPA
	''' later read with Rejestr_Odczytaj, so renaming one here breaks that lookup.
	''' </summary>
	Sub New()
		MyBase.New()

		' To wywołanie jest wymagane przez konstruktor.
		InitializeComponent()

		' Po wywołaniu elementu InitializeComponent() dodaj wszelkie dodatkowe inicjowania.
		JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe = New ArrayList From {
			New String() {"Import <SPRZEDAZ/ZAKUP>", "SPRZEDAZ"},
			New String() {"Podrejestr", "SPRZEDAŻ"},
			New String() {"Wycinaj z lokalizacji", "Restauracja Przykładowa® -"},
			New String() {"Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "KB;KP"}
			}

		JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)

		' Both flags are set before Ustal_Connection is called, so the connection setup runs with
		' them already in place.
		JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
		JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
		JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True)

		' When the form's Tag equals False after the connection setup, End stops the whole process
		' and the form is never shown.
		If Tag = False Then
			End
		End If
	End Sub


	Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		JK_Status_Bar.Visible = True
		TSL_Status.TextAlign = ContentAlignment.MiddleLeft
		demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo
		' Stores a value under Parametry2, built from the current time passed twice through JK_Kr.
		JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
		Me.Text = "Import VAT z UberEATS [" & JK_Bibliotekax_4.Module_JK_Licencja._Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"
		JK_OPT_Wielofirmowosc(Me)
		My.Application.DoEvents()
		' Cleared only after the multi-company setup and DoEvents have run.
		_load = False

		TSL_Status.Visible = True
		TSL_Status.Text = ""
	End Sub

	''' <summary>
	''' Returns the counterparty for a CSV row. When the unspecified-counterparty option is checked,
	''' the fallback from Uzyj_KNT_Nieokreslony is always used. Otherwise v_nip is normalised, and
	''' an empty or invalid NIP, or any error, also leads to the fallback. A valid NIP creates and
	''' saves a new counterparty, which is then read back from the database.
	''' </summary>
	Public Function Dodaj_KNT(pom_tab_TraNag_row) As CDNHeal.Kontrahent
		Dim _Kontrahent_KNT As CDNHeal.Kontrahent = New CDNHeal.KontrahentClass

		If RadioButton_Nieokreslony.Checked = True Then
			JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False)
			_Kontrahent_KNT = Uzyj_KNT_Nieokreslony(_Kontrahent_KNT, pom_tab_TraNag_row)
		Else
			' Strips spaces, dashes and "PL"; for example "PL 123-456-78-90" becomes "1234567890".
			' A null cell becomes "" through the & "" concatenation.
			Dim pom_nip As String = (pom_tab_TraNag_row("v_nip") & "").ToString.Replace(" ", "").Replace("-", "").Replace("PL", "").Trim
			If pom_nip <> "" Then
				sesja_KNT = JK_OPT_Login.CreateSession
				Try
					sesja_KNT = JK_OPT_Login.CreateSession
					' The new record lives only in sesja_KNT until sesja_KNT.Save runs below.
					Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
					_Kontrahent_KNT = Podmioty.addNew
					' A return of 0 from SprawdzNIP is treated as an invalid NIP; the counterparty
					' just added to the session is then replaced by the fallback and not saved.
					If _Kontrahent_KNT.NumerNIP.SprawdzNIP("", pom_nip) = 0 Then
						JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & pom_nip & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False)
						pom_nip = ""
						_Kontrahent_KNT = Uzyj_KNT_Nieokreslony(_Kontrahent_KNT, pom_tab_TraNag_row)
					Else
						If pom_nip <> "" Then
							' Both the acronym and the NipE field take the normalised NIP, so the
							' read-back by Knt_Kod finds the record under that value.
							_Kontrahent_KNT.Akronim = pom_nip
							_Kontrahent_KNT.NipE = pom_nip
							_Kontrahent_KNT.Finalny = 0
						Else
							_Kontrahent_KNT.Akronim = Mid((pom_tab_TraNag_row("v_nip") & "").ToString.Replace(" ", "").Replace("-", "").Replace("PL", "").Trim, 1, 20)
							_Kontrahent_KNT.Finalny = 1
						End If
						' The vendor name is split into 50-character slices. Mid returns "" past
						' the end, so a 70-character name fills Nazwa1 with characters 1–50,
						' Nazwa2 with 51–70 and leaves Nazwa3 empty.
						_Kontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 1, 50)
						_Kontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 51, 50)
						_Kontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 101, 50)

						_Kontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row("address") & "").ToString
						_Kontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row("postal_code") & "").ToString
						_Kontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row("city") & "").ToString
						' Saving must come before the lookup below, or the Knt_Kod query would not
						' find the new counterparty.
						sesja_KNT.Save()

						JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row("vendor") & "").ToString.Trim & " , NIP: " & pom_nip, False)
						' The saved counterparty is fetched again by acronym, with apostrophes
						' doubled so the filter string stays well formed.
						_Kontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & _Kontrahent_KNT.Akronim.Replace("'", "''") & "'")
					End If
				Catch ex As Exception
					JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row("vendor") & "").ToString.Trim & " , NIP: " & pom_nip & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
					_Kontrahent_KNT = Uzyj_KNT_Nieokreslony(_Kontrahent_KNT, pom_tab_TraNag_row)
				End Try
			Else
				' Reached when the normalised NIP is empty.
				JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row("vendor") & "").ToString.Trim & " , NIP: " & pom_nip & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
				_Kontrahent_KNT = Uzyj_KNT_Nieokreslony(_Kontrahent_KNT, pom_tab_TraNag_row)
			End If
		End If
		Return _Kontrahent_KNT
	End Function
	''' <summary>
	''' Cache for the fallback counterparty, filled on first use. Every later call gets the same
	''' object back with its NIP, name and address overwritten from the newest row.
	''' </summary>
	Public pom_NIEOKRESLONY
	''' <summary>
	''' The passed-in rKontrahent_KNT is discarded and replaced by the cached fallback. NipE is
	''' taken from c_nip, not v_nip, with only spaces and dashes removed; a DBNull cell gives ""
	''' through ToString.
	''' </summary>
	Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As DataRow) As CDNHeal.Kontrahent
		If IsNothing(pom_NIEOKRESLONY) Then pom_NIEOKRESLONY = JK_OPT_Uzyj_KNT_Nieokreslony(False, "", "", "", "", "", "")
		rKontrahent_KNT = pom_NIEOKRESLONY
		rKontrahent_KNT.NipE = (pom_tab_TraNag_row("c_nip")).ToString.Replace(" ", "").Replace("-", "").Trim
		rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 1, 50)
		rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 51, 50)
		rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row("vendor") & "").ToString.Trim, 101, 50)
		rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row("address") & "").ToString
		rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row("postal_code") & "").ToString
		rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row("city") & "").ToString

		Return rKontrahent_KNT
	End Function

	Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
		Wczytaj_PLIK()
	End Sub

	Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
		Zapisz_PLIK()
	End Sub
	''' <summary>
	''' Runs only when login with the KB and KP modules to the selected database succeeds. The
	''' counter starts at 0 and is passed ByRef through both import steps, so progress numbering
	''' continues across them. The button is then disabled until another file is read.
	''' </summary>
	Private Sub Zapisz_PLIK()
		If JK_CDN_LogowanieAutomatyczne("KB;KP", ComboBox_Bazy_Wielofirmowosc) = True Then
			Dim pom_licznik As Integer = 0

			Dodaj_Vat(pom_licznik)
			If CheckBox_GrupujParagon.Checked = True Then
				' Only reached with grouping checked; without it Dodaj_Vat has already taken every
				' row.
				Dodaj_VatPA(pom_licznik)
			End If

			Wylogowanie()
			Me.Button_Zapisz.Enabled = False

		End If
	End Sub

	Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' Reconnects the shared SQL connection to the database named after ";" in the combo text,
        ' but only for licence level 2 or higher.
        If JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            Dim Bazy() As String = Me.ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
            ' The combo text must contain ";" with the database name after it, or Bazy(1)
            ' throws.
            Dim connection_String As String = "Data Source=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer & ";Initial Catalog=" & Bazy(1) & ";" & IIf(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_User & ";password=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo).ToString
            ' A failed close is ignored, for example when the old connection was never opened.
            Try
                JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Close()
            Catch ex As Exception
            End Try
            JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza = New System.Data.SqlClient.SqlConnection(connection_String)
            JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Open()

            ' The shared command is rebuilt so it points at the new connection, with a 15-second
            ' timeout and plain-text commands.
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection = JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text

            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_STAT()
        End If
	End Sub

	''' <summary>
	''' Clears the previous data and disables import before showing the dialog. A cancelled dialog
	''' leaves FileName at its preset "*.csv", which is how the check below skips reading.
	''' </summary>
	Private Sub Wczytaj_PLIK()

		Button_Zapisz.Text = "Rozpocznij import"
		_DataTable = New DataTable
		Me.Button_Zapisz.Enabled = False

		OpenFileDialog1.Filter = "Plik CSV|*.csv"
		OpenFileDialog1.FileName = "*.csv"
		OpenFileDialog1.ShowDialog()

		Me.Refresh()
		If OpenFileDialog1.FileName <> "*.csv" Then
			JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

			Try

				Dim Str1 As String = OpenFileDialog1.FileName
                ' The Jet text driver takes the folder as Data Source and the file name as the
                ' table. HDR=Yes reads column names from the first line, IMEX=1 reads mixed
                ' columns as text, and CharacterSet=65001 reads the file as UTF-8.
                Dim ConStr2 As String = "Provider=Microsoft.Jet.OLEDB.4.0;" &
                    "Data Source=" & Str1.Replace(OpenFileDialog1.SafeFileName, "") & ";" &
                    "Extended Properties=" &
                    """Text;HDR=Yes;IMEX=1;FORMAT=CSVDelimited;CharacterSet=65001"""

                ' Demo licences read only the first 10 rows. A doubled ".csv.csv" in the file name
                ' is collapsed to one ".csv" so the table name matches.
                Dim Query1 As String = "SELECT " & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & OpenFileDialog1.SafeFileName.Replace(".csv.csv", ".csv") & "]"
                Using Connection_Baza1 As New OleDb.OleDbConnection(ConStr2)
                    Connection_Baza1.Open()

                    Using Cmd1 As OleDb.OleDbCommand = New OleDb.OleDbCommand(Query1, Connection_Baza1)
                        ' Define ADO.NET data provider classes.
                        Using Adapter1 As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(Cmd1)

                            ' Fill the DataTable from CSV data.

                            Adapter1.Fill(_DataTable)

                            ' Clean up objects.
                            Adapter1.Dispose()
                            Cmd1.Dispose()
                            Connection_Baza1.Close()
                            Connection_Baza1.Dispose()
                        End Using
                    End Using
                End Using


                ' The count shown covers all rows, invoices and receipts together, before any
                ' v_nip split.
                Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count
                Button_Zapisz.Refresh()

                Me.Button_Zapisz.Enabled = True
                My.Application.DoEvents()

			Catch ex As Exception
				' On any read error the message is shown and the button text reset; the button
				' stays disabled, so nothing can be imported from a partial table.
				JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
				JK_Bibliotekax_4.Form_Komunikat_Module.JK_Komunikat(JK_Bibliotekax_4.Form_Komunikat_Module._Tlo.Czerwony, JK_Bibliotekax_4.Form_Komunikat_Module._Ikona.Blad, "Błąd", ex.Message, "", JK_Bibliotekax_4.Form_Komunikat_Module._Button_Ikona.Brak, "", JK_Bibliotekax_4.Form_Komunikat_Module._Button_Ikona.OK, True, -1, DialogResult.OK)
				Button_Zapisz.Text = "Rozpocznij import"
			End Try
			JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
		End If
	End Sub

	''' <summary>
	''' Writes one VAT record with one element per row. With grouping checked, only rows with a
	''' non-null v_nip are taken. Each row runs in its own Try, so a failure is logged and the loop
	''' moves on to the next row.
	''' </summary>
	Public Sub Dodaj_Vat(ByRef licznik As Integer)
		'#########################################################
		If _DataTable.Rows.Count > 0 Then
			Dim pam_ilr As Integer = _DataTable.Rows.Count
			' pam_ilr counts all rows, not only the filtered ones, so the progress text reads "(n
			' z total)" against the whole file.
			JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & pam_ilr & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False)
			Dim tabela() As DataRow
			If CheckBox_GrupujParagon.Checked = True Then
				tabela = _DataTable.Select("not v_nip is null")
			Else
				tabela = _DataTable.Select()
			End If
			'######################################################
			For Each row As DataRow In tabela
				licznik = licznik + 1


				Try
                    TSL_Status.TextAlign = ContentAlignment.MiddleLeft
                    TSL_Status.Font = New Font(TSL_Status.Font.SystemFontName, 8, FontStyle.Regular)
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & licznik & " z " & pam_ilr & " ) Generuję zapisy VAT dla kontrahenta: " & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("vendor"), "").ToString.Trim, False)
                    TSL_Status.Text = "(" & licznik & " z " & pam_ilr & " ) Generuję zapisy VAT dla kontrahenta: " & vbCrLf & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("vendor"), "").ToString.Trim
                    TS_Lewy.Refresh()

                    My.Application.DoEvents()


                    ' A fresh session for each document means the Save below commits only this
                    ' row's record.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession


                    Dim _VAT_KNT As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    '##################################################
                    Dim _Kontrahent_KNT As CDNHeal.Kontrahent
                    ' Looks up an existing counterparty by its normalised NIP. Item throws when no
                    ' match is found, and that path creates one through Dodaj_KNT. An empty v_nip
                    ' goes straight to Dodaj_KNT, which then uses the fallback.
                    If JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null((row("v_nip")), "").ToString.Trim <> "" Then
                        Try
                            _Kontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null((row("v_nip")), "").ToString.Trim.Replace(" ", "").Replace("-", "").Replace("PL", "").Trim.Replace("'", "''") & "'")
                        Catch ex As Exception
                            _Kontrahent_KNT = Dodaj_KNT(row)
                        End Try
                    Else
                        _Kontrahent_KNT = Dodaj_KNT(row)
                    End If


                    _VAT_KNT.Podmiot = _Kontrahent_KNT
                    _VAT_KNT.NipE = _Kontrahent_KNT.NipE
					_VAT_KNT.Dokument = row("invoice_number")
					_VAT_KNT.JPK_FA = 1


					Try
                        ' The category is found by general code, using Location with the
                        ' configured prefix cut out. If none matches, the exception is swallowed
                        ' and the record is saved without a category, while KategoriaOpis still
                        ' gets the full Location.
                        _VAT_KNT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodOgolny='" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("Location").ToString.Replace(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wycinaj z lokalizacji", False), ""), "").ToString.Trim.Replace("'", "''") & "'")
                    Catch ex As Exception

                    End Try

                    _VAT_KNT.KategoriaOpis = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("Location"), "").ToString.Trim

                    ' Type 2 when the import parameter equals SPRZEDAZ, ignoring case and spaces;
                    ' any other value gives 1.
                    _VAT_KNT.Typ = CInt(IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Import <SPRZEDAZ/ZAKUP>", False).ToString.Trim.ToUpper = "SPRZEDAZ", 2, 1))
                    _VAT_KNT.Rejestr = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podrejestr", False).ToString.Trim
                    ' Entry, operation and issue dates all come from tax_point_date.
                    _VAT_KNT.DataZap = Format((CDate(row("tax_point_date"))), "yyyy-MM-dd")
                    _VAT_KNT.DataOpe = Format((CDate(row("tax_point_date"))), "yyyy-MM-dd")
                    _VAT_KNT.DataWys = Format((CDate(row("tax_point_date"))), "yyyy-MM-dd")
                    _VAT_KNT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")


                    Dim pom_VAT_ELM As CDNRVAT.VATElement
                    '##################################################3
                    pom_VAT_ELM = _VAT_KNT.Elementy.AddNew
					' tax_rate is a fraction scaled to percent: "0.23" becomes "0,23", then 0.23,
					' then 23. A blank rate gives Stawka 0, Flaga 1 and Odliczenia 0; any other
					' value gives Flaga 2 and Odliczenia 1.
					pom_VAT_ELM.Stawka = CDbl(IIf((row("tax_rate") & "").ToString.Replace(".", ",").Trim = "", 0, (row("tax_rate") & "").ToString.Replace(".", ","))) * 100
					pom_VAT_ELM.Flaga = CInt(IIf((row("tax_rate") & "").ToString.Replace(".", ",").Trim = "", 1, 2))
					pom_VAT_ELM.Odliczenia = CInt(IIf((row("tax_rate") & "").ToString.Replace(".", ",").Trim = "", 0, 1))
                    pom_VAT_ELM.RodzajZakupu = 4

					' cena_netto has no blank guard, so an empty cell throws and the row is logged
					' as an error, while a blank tax_amount below becomes 0.
					pom_VAT_ELM.Netto = CDec(CDbl((row("cena_netto") & "").ToString.Replace(".", ",")))

					pom_VAT_ELM.VAT = CDec(CDbl(IIf((row("tax_amount") & "").ToString.Replace(".", ",").Trim = "", 0, (row("tax_amount") & "").ToString.Replace(".", ",").Trim)))


					' An empty string means no duplicate was found. Otherwise the record is not
					' saved, and the returned document list is logged.
					Dim tesVAT As String = _VAT_KNT.SprawdzDuplikatVATEx(0)
                    If tesVAT = "" Then
                        JK_OPT_Sesja.Save()
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & tesVAT, False)
                    End If
                Catch ex As Exception
                    ' The inner exception's message is added when present, since COM errors often
                    ' carry the detail there.
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False)
                    End If
                End Try


			Next

			If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
				JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False)
			End If
			My.Application.DoEvents()
		End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Logs a progress line for each row without a v_nip, then writes one record per month of
    ''' tax_point_date, with one element per VAT rate holding the summed net and VAT amounts. All
    ''' months share one Try, so an error in one month stops the months after it.
    ''' </summary>
    Public Sub Dodaj_VatPA(ByRef licznik As Integer)
        Dim _VAT_Paragony As Double
        Dim _VAT_Paragony_VAT As Double

        If _DataTable.Rows.Count > 0 Then
            Dim pam_ilr As Integer = _DataTable.Rows.Count
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & pam_ilr & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False)
            Dim tabela() As DataRow
            If CheckBox_GrupujParagon.Checked = True Then
                tabela = _DataTable.Select("v_nip is null")
            Else
                tabela = _DataTable.Select()
            End If
            ' This loop only advances the shared counter and prints progress; the records are
            ' built in the grouped loop below.
            For Each row As DataRow In tabela
                licznik = licznik + 1
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & licznik & " z " & pam_ilr & " ) Generuję zapisy VAT dla kontrahenta: " & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("vendor"), "").ToString.Trim, False)
                TSL_Status.Text = "(" & licznik & " z " & pam_ilr & " ) Generuję zapisy VAT dla kontrahenta: " & vbCrLf & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row("vendor"), "").ToString.Trim
                TS_Lewy.Refresh()
                My.Application.DoEvents()
            Next

            Try
                ' One entry a month of the tax point, with one element a VAT rate.
                For Each tabela_miesiac As DataRow() In tabela.GroupBy(Function(r) Format(CDate(r("tax_point_date")), "yyyy-MM")).Select(Function(g) g.ToArray)

                    ' Each month gets its own session and is committed by the single Save after
                    ' its rate elements are added.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession

                    Dim _VAT_KNT As CDNRVAT.VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    '##################################################
                    Dim _Kontrahent_KNT = Dodaj_KNT(tabela_miesiac(0))
                    ' The label is built from the month's last day formatted as yyyy-MM, so it
                    ' names the same month as the rows.
                    _Kontrahent_KNT.Nazwa1 = "Paragony z " & Format((CDate(Format((CDate(tabela_miesiac(0)("tax_point_date"))), "yyyy-MM-01"))).AddMonths(1).AddDays(-1), "yyyy-MM")
                    _Kontrahent_KNT.Nazwa2 = ""
                    _Kontrahent_KNT.Nazwa3 = ""
                    _Kontrahent_KNT.Adres2 = ""
                    _VAT_KNT.Podmiot = _Kontrahent_KNT
                    _VAT_KNT.NipE = _Kontrahent_KNT.NipE
                    _VAT_KNT.Dokument = "Paragony z " & Format((CDate(Format((CDate(tabela_miesiac(0)("tax_point_date"))), "yyyy-MM-01"))).AddMonths(1).AddDays(-1), "yyyy-MM")
                    _VAT_KNT.JPK_FA = 1


                    Try
                        _VAT_KNT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodOgolny='" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(tabela_miesiac(0)("Location").ToString.Replace(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wycinaj z lokalizacji", False), ""), "").ToString.Trim.Replace("'", "''") & "'")
                    Catch ex As Exception

                    End Try

                    _VAT_KNT.KategoriaOpis = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(tabela_miesiac(0)("Location"), "").ToString.Trim

                    ' Always type 2 here; the import-type parameter used by Dodaj_Vat is not read.
                    _VAT_KNT.Typ = 2
                    _VAT_KNT.Rejestr = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podrejestr", False).ToString.Trim
                    ' A row from any day of a month is turned into that month's 1st, moved one
                    ' month ahead, then one day back, giving the month's last day; all three dates
                    ' use it.
                    _VAT_KNT.DataZap = CDate(Format((CDate(tabela_miesiac(0)("tax_point_date"))), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    _VAT_KNT.DataOpe = CDate(Format((CDate(tabela_miesiac(0)("tax_point_date"))), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    _VAT_KNT.DataWys = CDate(Format((CDate(tabela_miesiac(0)("tax_point_date"))), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    _VAT_KNT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")


                    Dim pom_VAT_ELM As CDNRVAT.VATElement


                    '##################################################3
                    For Each stawka In tabela_miesiac.GroupBy(Function(r) CDbl(IIf((r("tax_rate") & "").ToString.Replace(".", ",").Trim = "", 0, (r("tax_rate") & "").ToString.Replace(".", ",").Trim)))
                        _VAT_Paragony = 0
                        _VAT_Paragony_VAT = 0
                        For Each row As DataRow In stawka
                            ' Sums the rows at this rate, with blank cells counted as 0. Swapping "." for ","
                            ' lets CDbl read "12.50" as 12.5 when the current culture uses a decimal comma.
                            _VAT_Paragony += CDbl(IIf((row("cena_netto") & "").ToString.Replace(".", ",").Trim = "", 0, (row("cena_netto") & "").ToString.Replace(".", ",").Trim))
                            _VAT_Paragony_VAT += CDbl(IIf((row("tax_amount") & "").ToString.Replace(".", ",").Trim = "", 0, (row("tax_amount") & "").ToString.Replace(".", ",").Trim))
                        Next
                        pom_VAT_ELM = _VAT_KNT.Elementy.AddNew
                        ' The rate key is a fraction, so 0.23 gives 23. No Flaga is set here,
                        ' unlike in Dodaj_Vat.
                        pom_VAT_ELM.Stawka = stawka.Key * 100
                        pom_VAT_ELM.Odliczenia = 1
                        pom_VAT_ELM.RodzajZakupu = 4

                        pom_VAT_ELM.Netto = _VAT_Paragony
                        pom_VAT_ELM.VAT = _VAT_Paragony_VAT
                    Next
                    ' No duplicate check is made before this Save.
                    JK_OPT_Sesja.Save()
                Next
            Catch ex As Exception
                If Not IsNothing(ex.InnerException) Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
                Else
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False)
                End If
            End Try

            If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False)
            End If
            My.Application.DoEvents()
        End If
		' Clears the status text whether or not any rows were processed.
		TSL_Status.Visible = True
		TSL_Status.Text = ""
	End Sub

End Class
