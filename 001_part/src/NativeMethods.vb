''' <summary>
''' The Windows API calls of this project.
''' </summary>
Friend Class NativeMethods

	''' <summary>
	''' What SHGetFileInfo reports of a file; with the flag &amp;H100 (SHGFI_ICON) IconHandle holds
	''' its icon.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
	Friend Structure SHFILEINFO
		Public IconHandle As IntPtr
		Public IconIndex As Integer
		Public Attributes As UInteger
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
		Public DisplayName As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
		Public TypeName As String
	End Structure

	<DllImport("shell32", CharSet:=CharSet.Auto)>
	Friend Shared Function SHGetFileInfo(Path As String, FileAttributes As UInteger, ByRef FileInfo As SHFILEINFO, FileInfoSize As UInteger, Flags As UInteger) As IntPtr
	End Function

End Class
