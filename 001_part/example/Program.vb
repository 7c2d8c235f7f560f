''' <summary>
''' Calls a few jobs of modFile as a caller would. The module needs WPF, so this runs on Windows
''' only.
''' </summary>
Module Program

	Sub Main()
		Dim folder As String = AddBackslash(IO.Path.Combine(IO.Path.GetTempPath(), "modFileExample"))
		CreateDirectory(folder)
		Console.WriteLine("Folder: " & folder & " (last folder " & GetLastFolder(folder) & ")")

		Dim file As String = folder & GetValidFilename("notes:today.txt")
		Console.WriteLine("File: " & file & " (title " & GetFileTitle(file) & ", extension " & GetFileExtension(file) & ")")

		If SaveFileText("Hello from modFile", file) Then
			Console.WriteLine("Read back: " & GetFileText(file))
		End If

		For Each found As String In GetFiles(folder, "*.txt")
			Console.WriteLine(GetFileName(found) & ": " & FormatBytes(GetFileSize(found)))
		Next
	End Sub

End Module
