' Stand-in for the Jet text driver (Mono has no OleDb): SELECT [TOP n] * FROM [file] on a UTF-8 CSV
' file in the Data Source folder; header row = column names, every value text, empty = DBNull.
Namespace OleDb
	Public Class OleDbConnection : Implements IDisposable
		Friend Folder As String

		Public Sub New(Polaczenie As String)
			For Each s In Polaczenie.Split(";"c)
				If s.Trim.StartsWith("Data Source=", StringComparison.OrdinalIgnoreCase) Then Folder = s.Trim.Substring(12)
			Next
		End Sub

		Public Sub Open()
		End Sub

		Public Sub Close()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub
	End Class

	Public Class OleDbCommand : Implements IDisposable
		Friend Zapytanie As String, Polaczenie As OleDbConnection

		Public Sub New(_Zapytanie As String, _Polaczenie As OleDbConnection)
			Zapytanie = _Zapytanie
			Polaczenie = _Polaczenie
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub
	End Class

	Public Class OleDbDataAdapter : Implements IDisposable
		Private Polecenie As OleDbCommand

		Public Sub New(_Polecenie As OleDbCommand)
			Polecenie = _Polecenie
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

		Public Function Fill(Tabela As DataTable) As Integer
			' Only SELECT [TOP n] * FROM [file] is read here, so a column list or a WHERE clause
			' is ignored, whereas OleDbDataAdapter passes the whole query to the provider.
			Dim m = Text.RegularExpressions.Regex.Match(Polecenie.Zapytanie, "SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.+)\]", Text.RegularExpressions.RegexOptions.IgnoreCase)
			Fill = 0
			Dim ile = If(m.Groups(2).Success, CInt(m.Groups(2).Value), Integer.MaxValue)
			Using p As New FileIO.TextFieldParser(IO.Path.Combine(Polecenie.Polaczenie.Folder, m.Groups(3).Value), Text.Encoding.UTF8)
				p.SetDelimiters(",")
				Dim n = p.ReadFields()
				For Each k In n
					Tabela.Columns.Add(k)
				Next
				Do While Fill < ile AndAlso Not p.EndOfData
					Dim f = p.ReadFields(), r = Tabela.NewRow
					For i = 0 To Math.Min(n.Length, f.Length) - 1
						If f(i) <> "" Then r(i) = f(i)
					Next
					Tabela.Rows.Add(r)
					Fill += 1
				Loop
			End Using
		End Function
	End Class
End Namespace
