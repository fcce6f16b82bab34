''' <summary>
''' Orders names naturally: runs of digits compare by their numeric value, so "file9" sorts
''' before "file10".
''' </summary>
Public Class sortExplorer
	Implements IComparer
	
	Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
		Dim tx As String
		Dim ty As String
		Dim ix As Integer
		Dim iy As Integer
		tx = x.ToString
		ty = y.ToString
		
		' Stops as soon as either string runs out, and any leftover text is then compared by
		' its length below.
		While tx.Length > 0 And ty.Length > 0
			If Char.IsDigit(tx, 0) Then
				' element in x is number
				If Char.IsDigit(ty, 0) Then
					' element in y is also number
					ix = 1
					iy = 1
					
					' find out how many digits
					While ix < tx.Length AndAlso Char.IsDigit(tx, ix)
						ix = ix + 1
					End While
					
					While iy < ty.Length AndAlso Char.IsDigit(ty, iy)
						iy = iy + 1
					End While
					
					' check if the numbers differ. if so return the difference
					If Decimal.Parse(tx.Substring(0, ix)) <> Decimal.Parse(ty.Substring(0, iy)) Then
						' Equal values written with different digit counts, such as "07" and
						' "7", fall through and the rest of the names decides.
						Return If(Decimal.Parse(tx.Substring(0, ix)) > Decimal.Parse(ty.Substring(0, iy)), 1, -1) ' > comparison
					End If
					
					' otherwise shorten
					tx = tx.Substring(ix)
					ty = ty.Substring(iy)
				Else
					' y is text, therefore x < y (or > ;))
					Return -1
				End If
			Else
				' x is text
				If Char.IsDigit(ty, 0) Then
					' y is number, therefore x > y
					Return 1
				Else
					' both text
					If tx(0) <> ty(0) Then
						Return String.Compare(tx(0), ty(0))
					End If
				End If
				tx = tx.Substring(1)
				ty = ty.Substring(1)
			End If
		End While
		
		' When one name is a prefix of the other, the longer one sorts after it.
		If tx.Length <> ty.Length Then
			Return If(tx.Length > ty.Length, 1, -1) ' > comparison
		End If
		
		Return 0
	End Function
End Class
