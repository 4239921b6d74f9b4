' Stand-in for Optima's COM API (CDNRVAT): a VAT register entry and its rows.
Namespace CDNRVAT
	Public Class VAT
		Public Podmiot, Kategoria, FormaPlatnosci As Object, NipE, Dokument, KategoriaOpis, Rejestr As String, JPK_FA, Typ As Integer, DataZap, DataOpe, DataWys As Date, Elementy As New VATElementy
		Friend Sesja As CDNBase.AdoSession

		' The VaN_ID of saved entries with the same document and customer code, "" when none.
		Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
			Dim l As New List(Of String)
			For Each r As DataRow In Sesja.Login.Dane.Tables("RejestryVat").Rows
				If r("VaN_Dokument") & "" = Dokument AndAlso r("VaN_PodmiotKod") & "" = Podmiot.Akronim Then l.Add(r("VaN_ID"))
			Next
			Return String.Join(", ", l)
		End Function
	End Class

	Public Class VATClass : Inherits VAT : End Class

	Public Class VATElementy
		Friend Lista As New List(Of VATElement)

		Public Function AddNew() As VATElement
			AddNew = New VATElement
			Lista.Add(AddNew)
		End Function
	End Class

	Public Class VATElement
		Public Stawka As Double, Flaga, Odliczenia, RodzajZakupu As Integer, Netto, VAT As Decimal
	End Class
End Namespace
