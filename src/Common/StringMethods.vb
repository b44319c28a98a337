Namespace Common
Public Module StringMethods
	''' <summary>
	''' Two lower-case hex digits per byte. Example: {1, 171} gives "01ab".
	''' </summary>
	Public Function ToHexString(ByVal bytes As Byte()) As String
		Dim result As New System.Text.StringBuilder(bytes.Length * 2)
		For Each b As Byte In bytes
			result.Append(b.ToString("x2"))
		Next
		Return result.ToString()
	End Function
End Module
End Namespace
