''' <summary>
''' Splits the lines of the old panel file into statements, keys and values, and converts the
''' names and colours they hold.
''' </summary>
Public Module Parse
	''' <summary>
	''' The text before a ";" comment, trimmed. A header keeps its brackets.
	''' </summary>
	Public Function InStatment(ByVal line As String) As String
		Return Trim(SplitLeft(line, ";"))
	End Function

	''' <summary>
	''' Splits at the first "=": subject is the key trimmed and in lower case, value the rest
	''' trimmed in its own case.
	''' </summary>
	Public Sub SplitStatment(ByVal statement As String, ByRef subject As String, ByRef value As String)
		subject = Trim(SplitLeft(statement, "=")).ToLower
		value = Trim(SplitRight(statement, "="))
	End Sub

	''' <summary>
	''' The part before the first sep, or all of s without one.
	''' </summary>
	Public Function SplitLeft(ByVal s As String, ByVal sep As String) As String
		Dim i As Integer = InStr(s, sep)
		If i = 0 Then Return s
		Return Left(s, i - 1)
	End Function

	''' <summary>
	''' The part after the first sep, or "" without one.
	''' </summary>
	Public Function SplitRight(ByVal s As String, ByVal sep As String) As String
		Dim i As Integer = InStr(s, sep)
		If i = 0 Then Return ""
		Return Mid(s, i + Len(sep))
	End Function

	''' <summary>
	''' Adds ext to a name that has no extension of its own.
	''' </summary>
	Public Function AddExtension(ByVal name As String, ByVal ext As String) As String
		If Path.HasExtension(name) Then Return name
		Return name & ext
	End Function

	''' <summary>
	''' "#RRGGBB" to an opaque colour.
	''' </summary>
	Public Function ToColorRgb(ByVal text As String) As Color
		Return ColorTranslator.FromHtml(text)
	End Function

	''' <summary>
	''' The colour as "#RRGGBB" in upper-case hex.
	''' </summary>
	Public Function HexColor(ByVal col As Color) As String
		Return String.Format("#{0:X2}{1:X2}{2:X2}", col.R, col.G, col.B)
	End Function
End Module
