''' <summary>
''' Upgrades an old panel file to the new format, with the needle images that lie beside the program.
''' </summary>
Module Program
	Function Main(ByVal args As String()) As Integer
		If args.Length < 2 Then
			Console.Error.WriteLine("usage: example <old panel file> <new panel file>")
			Return 1
		End If
		Using cfg As New CPanelCfg
			cfg.NeedleDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "needle")
			cfg.ReadFromFile(args(0))
			cfg.Upgrade(args(1))
		End Using
		Console.WriteLine(args(1))
		Return 0
	End Function
End Module
