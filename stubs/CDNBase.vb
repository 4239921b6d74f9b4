' Stand-in for Optima's COM API (CDNBase: application, login, session): the host program cannot run
' here. A company is the DataSet file <company>.xml in the current folder.
Namespace CDNBase
	Public Class Application
		Public HASPServerCommandLine As String
		' Stand-in for Optima's HASP licence server: it always refuses.
		Public ReadOnly Property HASPErrorDesc As String = "Serwer licencji HASP odmówił dostępu: brak licencji Optimy."

		''' <summary>
		''' Uzytkownik, Haslo and Moduly are ignored in this stub, so any operator and password open
		''' the company file, whereas Optima's login rejects a wrong operator or password.
		''' </summary>
		Public Function Login(Uzytkownik As String, Haslo As String, Firma As String, ParamArray Moduly() As Object) As Logowanie
			Return New Logowanie(IO.Path.Combine(Environment.CurrentDirectory, Firma & ".xml"))
		End Function

		' The company file is written at each Save: nothing is held open.
		Public Sub UnlockApp()
		End Sub
	End Class

	Public Class ApplicationClass : Inherits Application : End Class

	Public Class Logowanie
		Friend Dane As New DataSet, Plik As String

		Friend Sub New(_Plik As String)
			Plik = _Plik
			For Each s In ("Kontrahenci:Knt_Kod,Knt_Nip,Knt_Finalny,Knt_Nazwa1,Knt_Nazwa2,Knt_Nazwa3,Knt_Ulica,Knt_KodPocztowy,Knt_Miasto,Knt_Dodatkowe|Kategorie:Kat_KodOgolny|FormyPlatnosci:FPl_Nazwa|" &
				"RejestryVat:VaN_ID,VaN_Dokument,VaN_PodmiotKod,VaN_PodmiotNazwa,VaN_PodmiotNip,VaN_Typ,VaN_Rejestr,VaN_Kategoria,VaN_KategoriaOpis,VaN_DataZap,VaN_DataOpe,VaN_DataWys,VaN_FormaPlatnosci,VaN_JPK_FA|" &
				"ElementyVat:VaT_VaNID,VaT_Stawka,VaT_Flaga,VaT_Odliczenia,VaT_RodzajZakupu,VaT_Netto,VaT_VAT").Split("|"c)
				Dim t = Dane.Tables.Add(s.Split(":"c)(0))
				For Each k In s.Split(":"c)(1).Split(","c)
					t.Columns.Add(k)
				Next
			Next
			Dane.ReadXml(Plik)
		End Sub

		Public Function CreateSession() As AdoSession
			Return New AdoSession With {.Login = Me}
		End Function
	End Class

	Public Class AdoSession
		Friend Login As Logowanie, Nowe As New List(Of Object)

		Public Function CreateObject(Nazwa As String) As Kolekcja
			Return New Kolekcja With {.Sesja = Me, .Tabela = Login.Dane.Tables(Mid(Nazwa, 5))}
		End Function

		Public Sub Save()
			Dim d = Login.Dane
			For Each o In Nowe
				If TypeOf o Is CDNHeal.Kontrahent Then
					Dim k As CDNHeal.Kontrahent = o
					For Each r As DataRow In d.Tables("Kontrahenci").Rows
						If r(0) & "" = k.Akronim Then Throw New Exception("Kontrahent o kodzie " & k.Akronim & " już istnieje!")
					Next
					Dodaj(d.Tables("Kontrahenci"), k.Akronim, k.NipE, k.Finalny, k.Nazwa1, k.Nazwa2, k.Nazwa3, k.Adres.Ulica, k.Adres.KodPocztowyZKreska, k.Adres.Miasto, k.Adres.Dodatkowe)
				Else
					' The customer's code, name and NIP are taken as they are now.
					Dim v As CDNRVAT.VAT = o, p As CDNHeal.Kontrahent = v.Podmiot, id = d.Tables("RejestryVat").Rows.Count + 1
					Dodaj(d.Tables("RejestryVat"), id, v.Dokument, p.Akronim, p.Nazwa1 & p.Nazwa2 & p.Nazwa3, p.NipE, v.Typ, v.Rejestr, If(v.Kategoria Is Nothing, "", v.Kategoria("Kat_KodOgolny")), v.KategoriaOpis,
						Format(v.DataZap, "yyyy-MM-dd"), Format(v.DataOpe, "yyyy-MM-dd"), Format(v.DataWys, "yyyy-MM-dd"), If(v.FormaPlatnosci Is Nothing, "", v.FormaPlatnosci("FPl_Nazwa")), v.JPK_FA)
					For Each e In v.Elementy.Lista
						Dodaj(d.Tables("ElementyVat"), id, e.Stawka, e.Flaga, e.Odliczenia, e.RodzajZakupu, e.Netto, e.VAT)
					Next
				End If
			Next
			Nowe.Clear()
			d.WriteXml(Login.Plik)
		End Sub

		' Every value as text, numbers in the invariant culture.
		Private Shared Sub Dodaj(t As DataTable, ParamArray w() As Object)
			t.Rows.Add(w.Select(Function(x) If(TypeOf x Is IFormattable, CType(x, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture), x & "")).ToArray)
		End Sub
	End Class

	Public Class Kolekcja
		Friend Sesja As AdoSession, Tabela As DataTable

		Public Function Item(Filtr As String) As Object
			Dim w = Tabela.Select(Filtr)
			If w.Length = 0 Then Throw New Exception("Nie znaleziono: " & Filtr)
			Dim r = w(0)
			If Tabela.TableName <> "Kontrahenci" Then Return r
			Return New CDNHeal.KontrahentClass With {.Akronim = r(0) & "", .NipE = r(1) & "", .Finalny = Val(r(2) & ""), .Nazwa1 = r(3) & "", .Nazwa2 = r(4) & "", .Nazwa3 = r(5) & "",
				.Adres = New CDNHeal.Adres With {.Ulica = r(6) & "", .KodPocztowyZKreska = r(7) & "", .Miasto = r(8) & "", .Dodatkowe = r(9) & ""}}
		End Function

		Public Function AddNew() As Object
			If Tabela.TableName = "Kontrahenci" Then AddNew = New CDNHeal.KontrahentClass Else AddNew = New CDNRVAT.VATClass With {.Sesja = Sesja}
			Sesja.Nowe.Add(AddNew)
		End Function
	End Class
End Namespace
