' Stand-in for Optima's COM API (CDNHeal): the customer record.
Namespace CDNHeal
	Public Class Kontrahent
		Public Akronim, NipE, Nazwa1, Nazwa2, Nazwa3, Adres2 As String, Finalny As Integer, Adres As New Adres, NumerNIP As New NumerNIP
	End Class

	Public Class KontrahentClass : Inherits Kontrahent : End Class

	Public Class Adres
		Public Ulica, KodPocztowyZKreska, Miasto, Dodatkowe As String
	End Class

	Public Class NumerNIP
		' 0 when the number fails the Polish NIP checksum, else 1.
		Public Function SprawdzNIP(Prefiks As String, NIP As String) As Integer
			If Not NIP Like "##########" Then Return 0
			Dim s = 0
			For i = 0 To 8
				s += Val(NIP(i)) * Val("657234567"(i))
			Next
			Return If(s Mod 11 = Val(NIP(9)), 1, 0)
		End Function
	End Class
End Namespace
