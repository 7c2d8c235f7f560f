' Wraps file, folder, shell and registry operations for a Windows desktop program behind small
' functions, many of which report failure through a Boolean or Nothing instead of throwing. Path
' helpers such as AddBackslash, GetFilePath and GetFileName are reused by the bulk move, copy,
' delete and directory functions to build target paths. Icon lookups go from a path or URL through
' GetShellIcon, GetFileIconImage and GetAssociatedProgram to WPF image sources, with downloaded
' site icons kept in a module-wide cache. INI access calls the kernel32 profile functions
' directly, and the remaining functions locate cloud sync folders and test write access against
' the current user's access rules.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Text
Imports Microsoft.Win32
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Security.Principal
Imports System.Security.AccessControl

Public Module modFile

	''' <summary>
	''' Declared with VBByRefStr so each String is passed as a writable Unicode buffer; WriteIni is
	''' its caller in this module.
	''' </summary>
	<DllImport("kernel32", EntryPoint:="WritePrivateProfileStringW", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)>
	Private Function WritePrivateProfileString( _
		<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String,
		<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
		<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String,
	 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
	End Function

	''' <summary>
	''' lpReturnedString must already hold nSize characters of room, because the function writes
	''' into that buffer in place and returns the count of characters copied; ReadIni supplies a
	''' buffer of 1024 spaces.
	''' </summary>
	<DllImport("kernel32", EntryPoint:="GetPrivateProfileStringW", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)>
	Private Function GetPrivateProfileString( _
	    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, _
	    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
	    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String,
	    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String,
	    ByVal nSize As Integer, _
	 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
	End Function

	''' <summary>
	''' DropBox is 0 and SkyLive is 1 by position, and OneDrive is set to 1 as well, so both names
	''' are the same value and GoogleDrive follows as 2.
	''' </summary>
	Enum CloudFolderIdConstants
		DropBox
		SkyLive
		OneDrive = 1
		GoogleDrive
	End Enum

	''' <summary>
	''' Maps a favicon URL to its converted image for GetShellIconImage. It is private and only ever
	''' added to, so entries stay for the life of the process, and a failed download is not stored.
	''' </summary>
	Private IconImageCache As Dictionary(Of String, ImageSource) = New Dictionary(Of String, ImageSource)

	''' <summary>
	''' A non-empty Separator is appended only when Path lacks it, and Path must then not be
	''' Nothing. Otherwise trailing whitespace is trimmed and the platform separator is added,
	''' unless Path already ends with either separator.
	''' </summary>
	Public Function AddBackslash(Path As String, Optional Separator As String = Nothing) As String
		If Len(Separator) Then
			Return If(Path.EndsWith(Separator), Path, Path & Separator)
		Else
			If Path Is Nothing Then Return Nothing

			Dim bs As String = IO.Path.DirectorySeparatorChar.ToString
			Dim bsAlt As String = IO.Path.AltDirectorySeparatorChar.ToString

			Path = Path.TrimEnd()

			If Path.EndsWith(bs) OrElse Path.EndsWith(bsAlt) Then
				Return Path
			Else
				' Keeps a path's existing style: on Windows "C:/data" becomes "C:/data/", while
				' "C:\data " becomes "C:\data\".
				If Path.Contains(bsAlt) Then
					Return Path & bsAlt
				Else
					Return Path & bs
				End If
			End If
		End If
	End Function

	''' <summary>
	''' With a non-empty Separator exactly one trailing copy is removed; otherwise every trailing
	''' primary or alternate separator is trimmed, so "C:\a\\/" becomes "C:\a" and "C:\" becomes
	''' "C:".
	''' </summary>
	Public Function RemoveBackslash(Path As String, Optional Separator As String = Nothing) As String
		If Len(Separator) Then
			Return If(Path.EndsWith(Separator), Path.Substring(0, Path.Length - Separator.Length), Path)
		Else
			If Path Is Nothing Then Return Nothing

			Dim bs As String = IO.Path.DirectorySeparatorChar.ToString
			Dim bsAlt As String = IO.Path.AltDirectorySeparatorChar.ToString

			' Unlike AddBackslash, trailing whitespace is not trimmed first, so a separator
			' followed by a space stays.
			Path = Path.TrimEnd(CChar(bs), CChar(bsAlt))

			Return Path
		End If
	End Function

	Public Function FileExists(File As String) As Boolean

		Return IO.File.Exists(File)

	End Function

	''' <summary>
	''' Lists matching file paths in SourcePath. An IOException, including a missing folder, yields
	''' an empty list; other exception types reach the caller.
	''' </summary>
	Public Function GetFiles(SourcePath As String,
							Optional FilePattern As String = "*.*",
							Optional SearchOption As FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly) As List(Of String)

		Dim List As List(Of String) = New List(Of String)

		Try
			List.AddRange(My.Computer.FileSystem.GetFiles(SourcePath, SearchOption, FilePattern))
		Catch ex As IO.IOException
		End Try

		Return List

	End Function

	''' <summary>
	''' Deletes one file, to the Recycle Bin unless DeletePermanently is set, and reports success by
	''' whether the file is gone afterwards, so a file that never existed also gives True. Any
	''' exception gives False.
	''' </summary>
	Public Function DeleteFile(File As String,
	 Optional ShowConfirm As Boolean = False,
	 Optional DeletePermanently As Boolean = False,
	 Optional SupressCancelError As Boolean = False) As Boolean

		Try
			Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
			Dim mRecycle As FileIO.RecycleOption = FileIO.RecycleOption.SendToRecycleBin
			Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

			If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
			If DeletePermanently Then mRecycle = FileIO.RecycleOption.DeletePermanently
			' With SupressCancelError set, a user cancel throws and the Catch below returns False;
			' without it the cancel is silent and the final existence check returns False.
			If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException

			If IO.File.Exists(File) Then
				My.Computer.FileSystem.DeleteFile(File, mUIOption, mRecycle, mUI)
			End If

			Return Not IO.File.Exists(File)
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Deletes every top-level file matching the wildcard name in File. Each match is deleted
	''' separately; a failing file sets Success to False but the loop goes on, and no matches at all
	''' returns True.
	''' </summary>
	Public Function DeleteFiles(File As String,
	Optional ShowConfirm As Boolean = False,
	Optional DeletePermanently As Boolean = False,
	Optional SupressCancelError As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
		Dim mRecycle As FileIO.RecycleOption = FileIO.RecycleOption.SendToRecycleBin
		Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

		If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
		If DeletePermanently Then mRecycle = FileIO.RecycleOption.DeletePermanently
		If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException
		Try
			Dim TheFiles As List(Of String)
			TheFiles = New List(Of String)
			' File is split into folder and pattern: "C:\tmp\*.log" lists "C:\tmp" for the pattern
			' "*.log".
			TheFiles.AddRange(My.Computer.FileSystem.GetFiles(GetFilePath(File), FileIO.SearchOption.SearchTopLevelOnly, GetFileName(File)))
			For Each TheFile As String In TheFiles
				Try
					My.Computer.FileSystem.DeleteFile(TheFile, mUIOption, mRecycle, mUI)
				Catch ex As Exception
					Success = False
				End Try
			Next
		Catch ex As IO.IOException
			Success = False
		End Try
		Return Success
	End Function

	''' <summary>
	''' Moves one file through My.Computer.FileSystem with the chosen dialogs. A destination equal
	''' to the source, compared without case, is skipped and counts as success; any exception
	''' returns False.
	''' </summary>
	Public Function MoveFile(SourceFile As String, DestFile As String,
			Optional ShowConfirm As Boolean = False,
			Optional SupressCancelError As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
		Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

		If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
		If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException

		Try
			If Not DestFile.Equals(SourceFile, StringComparison.InvariantCultureIgnoreCase) Then
				My.Computer.FileSystem.MoveFile(SourceFile, DestFile, mUIOption, mUI)
			End If
		Catch ex As Exception
			Success = False
		End Try

		Return Success
	End Function

	''' <summary>
	''' Moves top-level files matching FilePattern into DestPath, keeping each file name. A failure
	''' on one file sets the result to False without stopping the rest, and an IOException while
	''' listing, such as a missing source folder, also returns False.
	''' </summary>
	Public Function MoveFiles(SourcePath As String, DestPath As String,
	 Optional FilePattern As String = "*.*",
	 Optional ShowConfirm As Boolean = False,
	 Optional SupressCancelError As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
		Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

		If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
		If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException
		Try
			Dim TheFiles As List(Of String)
			TheFiles = New List(Of String)
			TheFiles.AddRange(My.Computer.FileSystem.GetFiles(SourcePath, FileIO.SearchOption.SearchTopLevelOnly, FilePattern))
			For Each TheFile As String In TheFiles
				Try
					' AddBackslash makes "D:\out" and "D:\out\" both yield "D:\out\name.ext".
					Dim DestFile As String = AddBackslash(DestPath) & GetFileName(TheFile)
					My.Computer.FileSystem.MoveFile(TheFile, DestFile, mUIOption, mUI)
				Catch ex As Exception
					Success = False
				End Try
			Next
		Catch ex As IO.IOException
			Success = False
		End Try

		Return Success
	End Function

	''' <summary>
	''' Same flow as MoveFiles but copies, so the source files stay in place.
	''' </summary>
	Public Function CopyFiles(SourcePath As String, DestPath As String,
	 Optional FilePattern As String = "*.*",
	 Optional ShowConfirm As Boolean = False,
	 Optional SupressCancelError As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
		Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

		If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
		If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException

		Try
			Dim TheFiles As List(Of String)
			TheFiles = New List(Of String)
			TheFiles.AddRange(My.Computer.FileSystem.GetFiles(SourcePath, FileIO.SearchOption.SearchTopLevelOnly, FilePattern))
			For Each TheFile As String In TheFiles
				Try
					Dim DestFile As String = AddBackslash(DestPath) & GetFileName(TheFile)
					My.Computer.FileSystem.CopyFile(TheFile, DestFile, mUIOption, mUI)
				Catch ex As Exception
					Success = False
				End Try
			Next
		Catch ex As IO.IOException
			Success = False
		End Try

		Return Success
	End Function

	''' <summary>
	''' Renames or moves File to NewFile, optionally replacing an existing target first. The result
	''' is taken from the final existence check, not from Success: True when File is gone and
	''' NewFile exists. Success only reaches the caller, as False, when an exception occurs.
	''' </summary>
	Public Function RenameFile(File As String, NewFile As String, Optional Overwrite As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Try
			If IO.File.Exists(File) Then

				' A bare name has an empty directory part, so "new.txt" for "C:\a\old.txt" becomes
				' "C:\a\new.txt".
				If GetFilePath(NewFile).Length = 0 Then
					NewFile = IO.Path.Combine(GetFilePath(File), NewFile)
				End If

				If Overwrite Then
					' DeleteFile is called with its defaults, so an existing target goes to the
					' Recycle Bin; it also returns True when no target exists, which lets the move
					' go ahead.
					If DeleteFile(NewFile) Then
						IO.File.Move(File, NewFile)
					Else
						Success = False
					End If
				Else
					If Not IO.File.Exists(NewFile) Then
						IO.File.Move(File, NewFile)
					Else
						Success = False
					End If
				End If
			End If

			Return (Not IO.File.Exists(File) AndAlso IO.File.Exists(NewFile))
		Catch ex As Exception

			Success = False

		End Try

		Return Success

	End Function

	''' <summary>
	''' Each character the platform forbids in file names becomes "_", and NoDots then removes every
	''' dot, the extension's included: "a:b.txt" gives "a_b.txt", or "a_btxt" with NoDots.
	''' </summary>
	Public Function GetValidFilename(FileName As String, Optional NoDots As Boolean = False) As String

		Dim c As Char() = Path.GetInvalidFileNameChars()
		For Each ic As Char In c
			FileName = FileName.Replace(CStr(ic), "_")
		Next

		If NoDots Then
			FileName = FileName.Replace(".", "")
		End If

		Return FileName
	End Function

	''' <summary>
	''' Splits File into folder and name, cleans the name with GetValidFilename, replaces invalid
	''' path characters in the folder with "_", then joins both again with Path.Combine.
	''' </summary>
	Public Function GetValidFile(File As String, Optional NoDots As Boolean = False) As String

		Dim FileName As String = Path.GetFileName(File)
		Dim Folder As String = Path.GetDirectoryName(File)

		FileName = GetValidFilename(FileName, NoDots)

		Dim c As Char() = Path.GetInvalidPathChars
		For Each ic As Char In c
			Folder = Folder.Replace(CStr(ic), "_")
		Next

		If NoDots Then
			FileName = FileName.Replace(".", "")
		End If

		Return Path.Combine(Folder, FileName)
	End Function

	''' <summary>
	''' True when the name part has no invalid file name character and the folder part has no
	''' invalid path character; Enumerable.Intersect treats each string as a sequence of characters.
	''' </summary>
	Public Function IsValidFilename(Filename As String, Optional NoDots As Boolean = False) As Boolean

		Dim NameOnly As String = Path.GetFileName(Filename)
		Dim Folder As String = Path.GetDirectoryName(Filename)

		Return _
		(Not Enumerable.Intersect(NameOnly, Path.GetInvalidFileNameChars).Any AndAlso
		Not Enumerable.Intersect(Folder, Path.GetInvalidPathChars).Any)
	End Function

	''' <summary>
	''' Returns the directory part from Path.GetDirectoryName, e.g. "C:\a\b.txt" gives "C:\a", or
	''' "C:\a\" with AddDirectorySeparatorChar; a bare name gives an empty string.
	''' </summary>
	Public Function GetFilePath(File As String, Optional AddDirectorySeparatorChar As Boolean = False) As String

		Dim FilePath As String = Path.GetDirectoryName(File)

		If AddDirectorySeparatorChar Then
			FilePath &= Path.DirectorySeparatorChar
		End If

		Return FilePath
	End Function

	''' <summary>
	''' Get the Last folder of Path
	''' </summary>
	''' <param name="Path"></param>
	''' <param name="LastId">0: Last</param>
	''' <returns></returns>
	Public Function GetLastFolder(Path As String, Optional LastId As Integer = 0) As String

		Dim TrimChars As Char() = {"\"c}

		' Trailing backslashes are trimmed before splitting, so "C:\a\b\" yields {"C:", "a", "b"}
		' and the default returns "b". Only backslash is treated as a separator.
		Dim ar As String() = Path.TrimEnd(TrimChars).Split("\"c)
		' Any nonzero LastId goes to CollectionX.Peek as a negative index; Math.Abs makes 2 and -2
		' the same request.
		If LastId Then
			Return CollectionX.Peek(ar, -Math.Abs(LastId))
		Else
			Return ar.Last
		End If
	End Function

	Public Function GetFileName(File As String) As String

		Return Path.GetFileName(File)

	End Function

	''' <summary>
	''' Nothing stays Nothing. Quotes are removed before taking the name without extension, so
	''' C:\x\report.txt wrapped in double quotes gives "report".
	''' </summary>
	Public Function GetFileTitle(File As String) As String

		If File Is Nothing Then
			Return Nothing
		End If

		File = File.Replace(ControlChars.Quote, "")

		Dim Title As String = Path.GetFileNameWithoutExtension(File)

		Return Title
	End Function

	Public Function GetFileExtension(File As String) As String

		Return Path.GetExtension(File)

	End Function

	Public Function ChangeFileExtension(File As String, Extension As String) As String

		Return Path.ChangeExtension(File, Extension)

	End Function

	''' <summary>
	''' Returns the length in bytes, or 0 for an empty or missing path; File must not be Nothing
	''' since its Length is read first.
	''' </summary>
	Public Function GetFileSize(File As String) As ULong

		Dim Size As ULong = 0

		If File.Length Then
			If IO.File.Exists(File) Then
				Size = My.Computer.FileSystem.GetFileInfo(File).Length
			End If
		End If

		Return Size

	End Function

	''' <summary>
	''' Reads the whole file with the given encoding, or Encoding.Default when none is passed. A
	''' missing file and a read error both return Nothing, while an existing empty file returns an
	''' empty string.
	''' </summary>
	Public Function GetFileText(File As String, Optional Encoding As Encoding = Nothing) As String

		Dim Text As String = Nothing

		Try
			If IO.File.Exists(File) Then

				If Encoding Is Nothing Then
					Encoding = Encoding.Default
				End If

				Text = IO.File.ReadAllText(File, Encoding)

			End If
		Catch ex As Exception

		End Try

		Return Text
	End Function

	''' <summary>
	''' Reads the file as code page 1252 through GetFileText.
	''' </summary>
	Public Function GetFileTextAnsi(File As String) As String

		Dim e As Encoding = Encoding.GetEncoding(1252)

		Return GetFileText(File, e)

	End Function

	''' <summary>
	''' Returns the full content, or Nothing for a missing file or a read error.
	''' </summary>
	Public Function GetFileBytes(File As String) As Byte()

		Dim Bytes() As Byte = Nothing

		Try
			If IO.File.Exists(File) Then
				Bytes = IO.File.ReadAllBytes(File)
			End If
		Catch ex As Exception

		End Try

		Return Bytes
	End Function

	''' <summary>
	''' Writes Text in code page 1252 through SaveFileText.
	''' </summary>
	Public Function SaveFileTextAnsi(Text As String, File As String, Optional Append As Boolean = False) As Boolean

		Dim e As Encoding = Encoding.GetEncoding(1252)

		Return SaveFileText(Text, File, Append, e)

	End Function

	''' <summary>
	''' The bytes go to the Byte() overload of SaveFileText, which writes them as given.
	''' </summary>
	Public Function SaveFileTextAnsi(Text As Byte(), File As String, Optional Append As Boolean = False) As Boolean

		Dim e As Encoding = Encoding.GetEncoding(1252)

		Return SaveFileText(Text, File, Append, e)

	End Function

	''' <summary>
	''' StreamWriter creates the file when it is missing, and otherwise overwrites it or, with
	''' Append, adds to its end. Any exception, such as a missing folder or a locked file, returns
	''' False.
	''' </summary>
	Public Function SaveFileText(Text As String, File As String, Optional Append As Boolean = False, Optional Encoding As Encoding = Nothing) As Boolean

		Dim Success As Boolean

		Try

			If Encoding Is Nothing Then
				Encoding = Encoding.Default
			End If

			Using writer As IO.StreamWriter = New IO.StreamWriter(File, Append, Encoding)
				writer.Write(Text)
			End Using

			Success = True

		Catch ex As Exception
			Success = False
		End Try

		Return Success
	End Function

	Public Function SaveFileText(Text As Byte(), File As String, Optional Append As Boolean = False, Optional Encoding As Encoding = Nothing) As Boolean

		Dim Success As Boolean

		Try
			' The bytes are written as given. They replace any existing content, or with Append
			' follow it.
			My.Computer.FileSystem.WriteAllBytes(File, Text, Append)
			Success = True
		Catch ex As Exception
			Success = False
		End Try

		Return Success
	End Function

	''' <summary>
	''' Reads the file description from the version resource; a missing file or an error gives
	''' Nothing. File must not be Nothing, since its Length is read first.
	''' </summary>
	Public Function GetFileDescription(File As String) As String

		Dim Descr As String = Nothing

		If File.Length Then
			If IO.File.Exists(File) Then
				Try
					Descr = FileVersionInfo.GetVersionInfo(File).FileDescription
				Catch
				End Try
			End If
		End If

		Return Descr
	End Function

	''' <summary>
	''' Converts the shell-associated icon of an existing file into a WPF ImageSource; a missing
	''' file gives Nothing.
	''' </summary>
	Public Function GetFileIconImage(File As String) As ImageSource

		Dim BitmapSource As ImageSource = Nothing

		If IO.File.Exists(File) Then
			' The Using block disposes the System.Drawing icon once the WPF bitmap has been built
			' from its handle.
			Using icon As System.Drawing.Icon = GetFileIcon(File)
				BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
						 icon.Handle,
						 System.Windows.Int32Rect.Empty,
						 System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
			End Using
		End If

		Return BitmapSource
	End Function

	''' <summary>
	''' Icon.ExtractAssociatedIcon returns the icon the shell shows for the file; the caller owns
	''' the result and should dispose it.
	''' </summary>
	Public Function GetFileIcon(File As String) As System.Drawing.Icon

		Dim icon As System.Drawing.Icon = Nothing

		If IO.File.Exists(File) Then

			icon = System.Drawing.Icon.ExtractAssociatedIcon(File)

		End If

		Return icon
	End Function

	''' <summary>
	''' Tries to open the file for reading and writing with both locked; any failure to open,
	''' including a denied permission, counts as in use. A missing file counts as not in use.
	''' </summary>
	Public Function IsFileInUse(fullFilePath As String) As Boolean
		Dim result As Boolean = False
		If IO.File.Exists(fullFilePath) Then
			Dim fileNum = FreeFile()
			Try
				FileOpen(fileNum, fullFilePath, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
			Catch
				result = True
			Finally
				' FileClose releases the number taken from FreeFile on both paths.
				FileClose(fileNum)
			End Try
		End If
		Return result
	End Function

#Region "Directory Management"

	''' <summary>
	''' Appends each backslash-separated part of SubDirectory to Directory in turn, creating every
	''' missing level unless DontCreateSubDirectories is set. A failed creation shows a message box
	''' and the loop goes on with the next part. E.g. "C:\Base" with "a\b" creates "C:\Base\a", then
	''' "C:\Base\a\b", and returns "C:\Base\a\b\".
	''' </summary>
	Public Function AddAndCheckDirectories(Directory As String, SubDirectory As String, Optional DontCreateSubDirectories As Boolean = False) As String

		If Not String.IsNullOrEmpty(SubDirectory) Then
			Dim ar As String() = Split(SubDirectory, "\")
			For i As Integer = 0 To UBound(ar)
				Directory = IO.Path.Combine(Directory, ar(i))
				If Not DontCreateSubDirectories Then
					If Not IO.Directory.Exists(Directory) Then
						Try
							IO.Directory.CreateDirectory(Directory)
						Catch ex As Exception

							MsgBox(String.Format("Error in creating directory '{0}':", Directory) & vbCrLf & ex.Message.ToString, MsgBoxStyle.Exclamation)

						End Try
					End If
				End If
			Next
		End If

		Return AddBackslash(Directory)

	End Function

	''' <summary>
	''' Creates the folder, parents included, when it is missing. Returns it with a trailing
	''' separator, or Nothing for an empty input or a failed creation.
	''' </summary>
	Public Function CreateDirectory(Directory As String) As String

		If Not String.IsNullOrEmpty(Directory) Then
			If Not IO.Directory.Exists(Directory) Then
				Try
					IO.Directory.CreateDirectory(Directory)
				Catch ex As Exception

					Directory = Nothing

				End Try
			End If
		End If

		Return If(String.IsNullOrEmpty(Directory), Nothing, AddBackslash(Directory))

	End Function

	''' <summary>
	''' NewDirectoryName is a plain name, not a path. On success the new full path is rebuilt from
	''' the old folder's parent and returned with a trailing separator; on failure Nothing is
	''' returned and ErrorMessage holds the exception text. A folder that doesn't exist is returned
	''' unchanged apart from the separator.
	''' </summary>
	Public Function RenameDirectory(Directory As String, NewDirectoryName As String, Optional ByRef ErrorMessage As String = Nothing) As String

		ErrorMessage = Nothing

		If Not String.IsNullOrEmpty(Directory) Then
			If IO.Directory.Exists(Directory) Then
				Try
					My.Computer.FileSystem.RenameDirectory(Directory, NewDirectoryName)
					' Trailing separators are removed first, so GetParent works on "C:\a\b" and
					' yields "C:\a" for an input of "C:\a\b\".
					Directory = IO.Directory.GetParent(RemoveBackslash(Directory)).ToString
					Directory = IO.Path.Combine(Directory, NewDirectoryName)
				Catch ex As Exception
					Directory = Nothing
					ErrorMessage = ex.Message
				End Try
			End If
		End If

		Return If(String.IsNullOrEmpty(Directory), Nothing, AddBackslash(Directory))

	End Function

	''' <summary>
	''' Nothing or an empty string gives False without touching the file system.
	''' </summary>
	Public Function DirectoryExists(Directory As String) As Boolean
		If String.IsNullOrEmpty(Directory) Then
			Return False
		Else
			Return System.IO.Directory.Exists(Directory)
		End If
	End Function

	''' <summary>
	''' Deletes the folder with the same option mapping as DeleteFile and reports whether it is gone
	''' afterwards; a folder that never existed gives True, and any exception gives False.
	''' </summary>
	Public Function DeleteDirectory(Directory As String, Optional ShowConfirm As Boolean = False, Optional DeletePermanently As Boolean = False, Optional SupressCancelError As Boolean = False) As Boolean

		Try
			Dim mUIOption As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs
			Dim mRecycle As FileIO.RecycleOption = FileIO.RecycleOption.SendToRecycleBin
			Dim mUI As FileIO.UICancelOption = FileIO.UICancelOption.DoNothing

			If ShowConfirm Then mUIOption = FileIO.UIOption.AllDialogs
			If DeletePermanently Then mRecycle = FileIO.RecycleOption.DeletePermanently
			If SupressCancelError Then mUI = FileIO.UICancelOption.ThrowException

			If System.IO.Directory.Exists(Directory) Then
				My.Computer.FileSystem.DeleteDirectory(Directory, mUIOption, mRecycle, mUI)
			End If

			Return Not System.IO.Directory.Exists(Directory)
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Empties a folder but keeps it: first every top-level file through DeleteFile, then every
	''' top-level subfolder through DeleteDirectory. The first failure stops the work and returns
	''' False, leaving the remaining items in place. A missing folder yields empty lists and returns
	''' True.
	''' </summary>
	Public Function CleanDirectory(Directory As String, Optional ShowConfirm As Boolean = False, Optional DeletePermanently As Boolean = False, Optional SupressCancelError As Boolean = False) As Boolean

		Dim Success As Boolean = True

		Try

			' Uses GetFiles with its default top-level search; its Catch turns a missing folder
			' into an empty list.
			Dim FilesInDirectory As List(Of String) = GetFiles(Directory, "*.*")

			For Each fileobj In FilesInDirectory
				If Not DeleteFile(fileobj.ToString, ShowConfirm, DeletePermanently, SupressCancelError) Then
					'However, when you specify UICancelOption.ThrowException, an exception will be thrown if the user chooses to cancel the 
					'delete. To handle this exception, use a "Try"catch statement when you call the DeleteFile method, and include code to 
					'handle the exception when it is thrown.

					Success = False
					Exit For
				End If
			Next

			If Success Then

				Dim SubDirectories = GetFolders(Directory)

				For Each SubDirectory In SubDirectories

					If Not DeleteDirectory(SubDirectory.ToString, ShowConfirm, DeletePermanently, SupressCancelError) Then
						Success = False
						Exit For

					End If

				Next

			End If

		Catch ex As Exception
			Success = False
		End Try

		Return Success

	End Function

	''' <summary>
	''' Like GetFiles but for subfolders: FilePattern is matched against folder names, and an
	''' IOException yields an empty list.
	''' </summary>
	Public Function GetFolders(SourcePath As String,
						Optional FilePattern As String = "*.*",
						Optional SearchOption As FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly) As List(Of String)

		Dim List As List(Of String) = New List(Of String)

		Try
			List.AddRange(My.Computer.FileSystem.GetDirectories(SourcePath, SearchOption, FilePattern))
		Catch ex As IO.IOException
		End Try

		Return List

	End Function

	''' <summary>
	''' Recursively copies the folder tree, creating destination folders as needed. Returns True
	''' when everything was copied.
	''' </summary>
	Public Function CopyDirectory(sourcePath As String, destinationPath As String) As Boolean

		Try

			Dim sourceDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(sourcePath)

			If Not IO.Directory.Exists(destinationPath) Then
				IO.Directory.CreateDirectory(destinationPath)
			End If

			For Each fileSystemInfo As IO.FileSystemInfo In sourceDirectory.GetFileSystemInfos
				Dim destinationFileName As String = Path.Combine(destinationPath, fileSystemInfo.Name)
				If TypeOf fileSystemInfo Is IO.FileInfo Then
					' Existing destination files are overwritten. An exception, here or in a
					' subfolder, stops the copy and leaves whatever was copied so far.
					IO.File.Copy(fileSystemInfo.FullName, destinationFileName, True)
				Else
					' A failed nested copy returns False up through each level without copying the
					' remaining entries.
					If Not CopyDirectory(fileSystemInfo.FullName, destinationFileName) Then Return False
				End If
			Next

			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Moves the contents of sourcePath into destinationPath, creating it when missing: top-level
	''' files first, then each subfolder as a whole, and finally deletes the emptied source folder.
	''' A name clash, or any other exception, returns False, and whatever was moved so far stays at
	''' the destination.
	''' </summary>
	Public Function MoveDirectory(sourcePath As String, destinationPath As String) As Boolean

		Try

			Dim destinationDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(destinationPath)

			If Not destinationDirectory.Exists Then
				destinationDirectory.Create()
			End If

			Dim sourceDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(sourcePath)

			For Each file As IO.FileInfo In sourceDirectory.GetFiles()
				file.MoveTo(Path.Combine(destinationPath, file.Name))
			Next

			For Each directory As IO.DirectoryInfo In sourceDirectory.GetDirectories()
				directory.MoveTo(Path.Combine(destinationPath, directory.Name))
			Next

			' Delete runs without recursion, so it only succeeds once both loops have left the
			' source empty.
			sourceDirectory.Delete()

			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

#End Region 'Directory Management

	''' <summary>
	''' Creates a .lnk file in ShortcutFolder through the late-bound WScript.Shell COM object.
	''' Returns the shortcut's full path, or Nothing with ErrorMessage set when any step throws.
	''' </summary>
	Public Function CreateShortCut(ShortcutFolder As String, ShortcutName As String, ShortcutTarget As String,
											Optional ShortcutHotKey As String = Nothing,
											Optional ShortCutDescription As String = Nothing,
											Optional ByRef ErrorMessage As String = Nothing) As String

		ErrorMessage = Nothing

		Dim shortcutPath As String

		Try

			Dim myShell As Object = CreateObject("WScript.Shell")

			' ChangeFileExtension replaces any extension on the name, so "Report.txt" becomes
			' "Report.lnk".
			shortcutPath = Path.Combine(ShortcutFolder, ChangeFileExtension(ShortcutName, "lnk"))

			Dim scriptObj As Object = myShell.CreateShortcut(shortcutPath)

			With scriptObj
				.TargetPath = ShortcutTarget
				.WindowStyle = 1
				.Hotkey = ShortcutHotKey
				.Description = ShortCutDescription
				' The working directory is the shortcut's own folder, not the target's.
				.WorkingDirectory = ShortcutFolder

				' The icon comes from the program registered for the target's extension, e.g.
				' ".txt", at icon index 0; when no association is found, explorer.exe is used.
				Dim IconFile As String = GetFileExtension(ShortcutTarget)
				Dim ImageFile As String = GetAssociatedProgram(IconFile)
				If ImageFile Is Nothing Then
					ImageFile = "explorer.exe"
				End If

				.IconLocation = ImageFile & ", 0"

				.Save()
			End With

		Catch ex As Exception
			ErrorMessage = ex.Message
			shortcutPath = Nothing
		End Try

		Return shortcutPath

	End Function

	''' <summary>
	''' Builds an icon for a path or a URL. For a URL with a DNS host name, the site's favicon is
	''' downloaded over plain HTTP, converted and cached; if that gives nothing, the icon of the
	''' program registered for HTTP is used instead. A string without "://" goes to GetShellIcon,
	''' while a URL whose host is not a DNS name, such as an IP address, returns Nothing.
	''' </summary>
	Public Function GetShellIconImage(Path As String) As ImageSource

		Dim ImageSource As ImageSource = Nothing

		If Not String.IsNullOrEmpty(Path) Then

			If InStr(Path, "://") Then
				Dim ur As Uri = New Uri(Path)
				If ur.HostNameType = UriHostNameType.Dns Then
					Dim x As String = "http://" & ur.Host & "/favicon.ico"
					If IconImageCache.ContainsKey(x) Then
						ImageSource = IconImageCache(x)
					Else

						Dim request As WebRequest = WebRequest.Create(x)
						Dim response As HttpWebResponse = Nothing
						Try

							response = CType(request.GetResponse(), HttpWebResponse)

							Dim receiveStream As IO.Stream = response.GetResponseStream()

							Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(receiveStream)

							' GDI+ decodes the download, and re-encoding it as BMP into a memory
							' stream lets the WPF BitmapImage load it.
							Dim iconImage = New BitmapImage()
							iconImage.BeginInit()
							Dim memoryStream = New IO.MemoryStream()
							' Save to a memory stream...
							img.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Bmp)
							img.Dispose()
							' Rewind the stream...
							memoryStream.Seek(0, IO.SeekOrigin.Begin)
							' Tell the WPF image to use this stream...
							iconImage.StreamSource = memoryStream
							iconImage.EndInit()

							' Passing through a System.Drawing bitmap lets MakeTransparent run
							' before the WPF image is rebuilt and cached.
							Dim bm As System.Drawing.Bitmap = GetBitmapFromBitmapSource(iconImage)
							With bm
								.MakeTransparent()
							End With
							iconImage = GetBitmapImageFromBitmap(bm)

							' Only a successful conversion is cached; an exception skips this
							' line, so the next call tries the download again.
							IconImageCache.Add(x, iconImage)

							ImageSource = iconImage

						Catch ex As Exception
						Finally
							' Closing the response closes its stream and frees the connection.
							If response IsNot Nothing Then response.Close()
						End Try
					End If

					' Fallback for when neither the cache nor the download gave an image.
					If ImageSource Is Nothing Then
						Dim rkApp As RegistryKey = Nothing
						Try
							rkApp = Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)
							' The default command is lowercased and Trim removes its first and
							' last quote; if arguments follow the program, the text is cut after
							' the last ".exe", so a quoted program followed by a quoted "%1" ends
							' as a bare path such as c:\b\b.exe.
							Path = rkApp.GetValue(Nothing).ToString.ToLower.Trim(""""c)
							If Not Path.EndsWith("exe") Then
								Path = Path.Substring(0, Path.LastIndexOf(".exe") + 4)
							End If

							ImageSource = GetFileIconImage(Path)

						Catch ex As Exception
						Finally
							If rkApp IsNot Nothing Then rkApp.Close()
						End Try


					End If
				End If

			Else
				' A non-URL string is passed to the shell; errors, including Nothing returned by
				' GetShellIcon, leave the result Nothing.
				Try
					Using icon As System.Drawing.Icon = GetShellIcon(Path)
						ImageSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
								 icon.Handle,
								 System.Windows.Int32Rect.Empty,
								 BitmapSizeOptions.FromEmptyOptions)
					End Using
				Catch ex As Exception
				End Try
			End If
		End If

		Return ImageSource
	End Function

	''' <summary>
	''' Returns a System.Drawing.Icon for a path the shell accepts, or Nothing when the shell call
	''' returns zero.
	''' </summary>
	Public Function GetShellIcon(Path As String) As System.Drawing.Icon

		'Returns the icon that that is associated with the link path
		'"A link path is the path to a shell link file and doesn't
		'necessarily heve to be a real file."

		'First you need to declare an instance of the structure...

		'Then declare an instance for the structure, provide
		'information about the structure in the parameter,
		'will add the icon handle to the structure itself.
		Dim fi As New NativeMethods.SHFILEINFO

		'declare a new instance of intptr
		Dim ip As IntPtr
		' The &H100 flag is the shell's request for an icon handle, returned in fi.IconHandle; a
		' zero return means the call failed.
		ip = NativeMethods.SHGetFileInfo(Path, 0, fi, System.Runtime.InteropServices.Marshal.SizeOf(fi), &H100)

		If ip <> IntPtr.Zero Then

			' Icon's non-public constructor taking an IntPtr is located by reflection and invoked
			' with the handle from fi, wrapping that handle in an Icon object.
			Dim args() As System.Type = New Type() {GetType(IntPtr)}
			Dim icon_from_handle As System.Reflection.ConstructorInfo =
			GetType(System.Drawing.Icon).GetConstructor(
			System.Reflection.BindingFlags.NonPublic Or
			System.Reflection.BindingFlags.Instance, Nothing, args,
			Nothing)

			Dim arguments() As Object = New Object() {
			fi.IconHandle}

			Dim icon As System.Drawing.Icon = icon_from_handle.Invoke(arguments)
			Return icon

		End If

		Return Nothing

	End Function

#Region "Helpers"

	''' <summary>
	''' Scales a byte count by powers of 1024 to TB, GB, MB, KB or B and rounds to a whole number
	''' with digit grouping, e.g. 1,600,000 bytes is about 1.53 MB and prints "2 MB". Counts of 1024
	''' TB and more stay in TB.
	''' </summary>
	Public Function FormatBytes(BytesCaller As ULong) As String

		Dim NumberOfBytes As Double

		Dim byteResults As String = Nothing

		Try

			Select Case BytesCaller
				Case Is >= 1099511627776
					NumberOfBytes = BytesCaller / 1099511627776
					byteResults = FormatNumber(NumberOfBytes, 0, , , True) & " TB"

				Case 1073741824 To 1099511627775 '1 GB to 1023 GB
					NumberOfBytes = BytesCaller / 1073741824
					byteResults = FormatNumber(NumberOfBytes, 0, , , True) & " GB"

				Case 1048576 To 1073741823 '1 MB to 1023 MB
					NumberOfBytes = BytesCaller / 1048576
					byteResults = FormatNumber(NumberOfBytes, 0, , , True) & " MB"

				Case 1024 To 1048575 '1 KB to 1023 KB
					NumberOfBytes = BytesCaller / 1024
					byteResults = FormatNumber(NumberOfBytes, 0, , , True) & " KB"

				' Plain byte counts use the unit "B " with a trailing space.
				Case 0 To 1023 '0 bytes to 1023 bytes
					NumberOfBytes = BytesCaller
					byteResults = FormatNumber(NumberOfBytes, 0, , , True) & " B "

			End Select

		Catch
		End Try

		Return byteResults 'Return formatted number of bytes.

	End Function

	''' <summary>
	''' Looks up the program for an extension in HKEY_CLASSES_ROOT: the extension key's default
	''' value gives a ProgID, whose default value becomes ProgramType and whose shell\open\command
	''' value gives the command line. A missing key or value at any step returns Nothing, possibly
	''' after ProgramType was already set.
	''' </summary>
	Public Function GetAssociatedProgram(FileExtension As String, Optional ByRef ProgramType As String = Nothing) As String

		ProgramType = Nothing
		Dim programPath As String = Nothing

		Try

			' Both "txt" and ".txt" are accepted.
			If Not FileExtension.StartsWith(".") Then
				FileExtension = "." + FileExtension
			End If

			Dim progId As String
			Try
				Dim rkApp As RegistryKey = Registry.ClassesRoot.OpenSubKey(FileExtension)
				progId = rkApp.GetValue(Nothing).ToString
				rkApp.Close()
				rkApp = Nothing
			Catch
				Return programPath
			End Try

			Dim ProgramName As String
			Try
				Dim rkApp As RegistryKey = Registry.ClassesRoot.OpenSubKey(progId)
				ProgramType = rkApp.GetValue(Nothing).ToString
				rkApp.Close()
				rkApp = Nothing

				rkApp = Registry.ClassesRoot.OpenSubKey(progId & "\shell\open\command")
				ProgramName = rkApp.GetValue(Nothing).ToString
				rkApp.Close()
				rkApp = Nothing
			Catch
				Return programPath
			End Try

			' A quoted command yields the text inside its first pair of quotes, so a quoted
			' C:\P\app.exe followed by "%1" gives C:\P\app.exe.
			If ProgramName.Substring(0, 1) = """" Then
				programPath = Split(ProgramName, """")(1)
			Else
				' An unquoted command is cut before " %1" and stripped of quotes, so C:\P\app.exe
				' %1 gives C:\P\app.exe; an empty command throws at the Substring above, and the
				' outer Catch returns Nothing.
				programPath = ProgramName
				Dim k As Integer = programPath.IndexOf(" %1")
				If k > 0 Then
					programPath = programPath.Substring(0, k)
				End If
				programPath = programPath.Replace("""", "")
			End If

		Catch ex As Exception
		End Try

		Return programPath
	End Function

	''' <summary>
	''' Returns only the ProgID description that GetAssociatedProgram sets through its ByRef
	''' argument.
	''' </summary>
	Public Function GetAssociatedProgramType(FileExtension As String) As String
		Dim ProgramType As String = Nothing
		GetAssociatedProgram(FileExtension, ProgramType)
		Return ProgramType
	End Function

	''' <summary>
	''' Writes Value under Section and Key of the INI file through the kernel32 call; its return
	''' value and errors are ignored.
	''' </summary>
	Public Sub WriteIni(IniFileName As String, Section As String, Key As String, Value As String)

		WritePrivateProfileString(Section, Key, Value, IniFileName)

	End Sub

	''' <summary>
	''' value is a buffer of 1024 spaces that the API overwrites, and ResultLength is the count of
	''' characters copied, so Left cuts off the unused rest. A missing key yields DefaultValue, and
	''' longer values are truncated to fit the buffer.
	''' </summary>
	Public Function ReadIni(IniFileName As String, Section As String, Key As String, DefaultValue As String) As String
		Dim value As String = Space(1024)
		Dim ResultLength As Long

		ResultLength = GetPrivateProfileString(Section, Key, DefaultValue, value, Len(value), IniFileName)
		Return Microsoft.VisualBasic.Left$(value, ResultLength)
	End Function

#End Region 'Helpers

#Region "Cloud Drives"

	''' <summary>
	''' Finds the local folder of a cloud sync client for the chosen id; DropBox is the default, and
	''' an id without a case returns Nothing. Only the GoogleDrive branch writes anything, a copy of
	''' its database file.
	''' </summary>
	Public Function GetCloudFolderPath(Optional CloudFolderId As CloudFolderIdConstants = CloudFolderIdConstants.DropBox) As String

		Dim Path As String = Nothing

		Select Case CloudFolderId
			Case CloudFolderIdConstants.DropBox

				' The roaming AppData location is tried first, then the local one.
				Dim FileHostDb = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Dropbox\host.db")
				If Not FileExists(FileHostDb) Then
					FileHostDb = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Dropbox\host.db")
				End If

				If FileExists(FileHostDb) Then
					Dim hostData As String() = IO.File.ReadAllLines(FileHostDb)
					' The second line of host.db is Base64 text decoded as ASCII into the path; a
					' file with fewer than two lines throws to the caller.
					Dim data As Byte() = Convert.FromBase64String(hostData(1))
					Path = Encoding.ASCII.GetString(data)
				End If

			Case CloudFolderIdConstants.SkyLive

				' This case also serves OneDrive, which has the same enum value. When the registry
				' value is absent, the path defaults to a OneDrive folder under Documents, whether
				' or not it exists.
				Path = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\SkyDrive", "UserFolder", Nothing), String)
				If Path Is Nothing Then
					Path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "OneDrive")
				End If

			Case CloudFolderIdConstants.GoogleDrive

				Dim filename = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google\Drive\sync_config.db")

				If FileExists(filename) Then

					' The database is copied to temp.db in the current working directory,
					' replacing any earlier copy, and that copy is read as ASCII text.
					IO.File.Copy(filename, "temp.db", True)

					Path = File.ReadAllText("temp.db", Encoding.ASCII)

					' Keeps the text from 29 characters after the start of the marker to the end
					' of the file; if the marker is missing, IndexOf gives -1 and the text from
					' index 28 on is kept.
					Path = Path.Substring(Path.IndexOf("local_sync_root_pathvalue") + 29)

				End If

		End Select

		Return Path

	End Function

	''' <summary>
	''' DirectoryExists also handles a Nothing path, returning False.
	''' </summary>
	Public Function CloudFolderExists(Optional CloudFolderId As CloudFolderIdConstants = CloudFolderIdConstants.DropBox) As Boolean
		Dim Path = GetCloudFolderPath(CloudFolderId)

		Return DirectoryExists(Path)

	End Function

	''' <summary>
	''' Loads a PNG from the Images folder beside the application; OneDrive shares SkyLive's case.
	''' An id without a case leaves Path as Nothing, which Path.Combine rejects with an exception.
	''' The returned image belongs to the caller to dispose.
	''' </summary>
	Public Function CloudFolderImage(Optional CloudFolderId As CloudFolderIdConstants = CloudFolderIdConstants.DropBox) As System.Drawing.Image
		Dim Path As String = Nothing

		Select Case CloudFolderId

			Case CloudFolderIdConstants.DropBox

				Path = "DropBox.png"

			Case CloudFolderIdConstants.SkyLive

				Path = "OneDrive.png"

			Case CloudFolderIdConstants.GoogleDrive

				Path = "GoogleDrive.png"

		End Select

		Return System.Drawing.Image.FromFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Images", Path))

	End Function


#End Region 'Cloud Drives

#Region "File Permissions"

	''' <summary>
	''' Checks the file to see if the user identified by the current identity
	''' has write access.
	''' </summary>
	''' <param name="filename">The full path and name of the file to be checked</param>
	''' <returns>True if the user has write access, false otherwise.</returns>
	Public Function IsFileWriteable(ByVal FileName As String) As Boolean
		' If the file doesn't exist, return false.
		If File.Exists(FileName) Then
			' Create a file info object around the filename
			Dim fi As New FileInfo(FileName)

			' First, check to see if the file has the readonly attribute set.
			' This saves us checking through the ACL.
			If fi.IsReadOnly Then
				Return False
			End If

			' Otherwise, get the identity of the current user
			Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent()

			' Get the access control list for the user and enumerate the rules
			' looking for any Deny ACEs
			Dim acl As AuthorizationRuleCollection = fi.GetAccessControl.GetAccessRules(True, True, GetType(SecurityIdentifier))
			' The first rule naming the current user's own SID decides: a Deny that includes all
			' Write bits returns False, and an Allow that includes them returns True. Rules
			' granted through groups do not match this comparison, so without a direct rule the
			' result is False.
			For i As Integer = 0 To acl.Count - 1
				Dim rule As FileSystemAccessRule = DirectCast(acl(i), FileSystemAccessRule)

				' If we find one that matches the identity we are looking for
				If currentUser.User.Equals(rule.IdentityReference) Then

					' Check to see if the access control is deny
					If AccessControlType.Deny.Equals(rule.AccessControlType) Then

						' The deny overrides any allow. So if the FileSystemRights match
						' what we are checking for, then deny write access.
						If (FileSystemRights.Write And rule.FileSystemRights) = FileSystemRights.Write Then
							Return False
						End If
					ElseIf AccessControlType.Allow.Equals(rule.AccessControlType) Then
						' (you can set to true for any right you want to check for)
						' We don't just return true, because we would still need to check
						' each ACE to ensure no Deny ACEs.

						If (FileSystemRights.Write And rule.FileSystemRights) = FileSystemRights.Write Then
							Return True
						End If
					End If
				End If
			Next
		Else
			Return False
		End If

		' Reached when no rule for the user decided the result.
		Return False
	End Function

	''' <summary>
	''' Checks a folder to see if the user identified by the current identity
	''' has write access.
	''' </summary>
	''' <param name="FolderName">The full path and name of the folder to be checked</param>
	''' <returns>True if the user has write access, false otherwise.</returns>
	Public Function IsFolderWriteable(ByVal FolderName As String) As Boolean

		' If the folder doesn't exist, return false.
		If Directory.Exists(FolderName) Then

			' Otherwise, get the identity of the current user
			Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent()

			' Same rule walk as IsFileWriteable, but folders get no read-only attribute check
			' first.
			Dim di As New DirectoryInfo(FolderName)

			' Get the access control list for the user and enumerate the rules
			' looking for any Deny ACEs
			Dim acl As AuthorizationRuleCollection = di.GetAccessControl.GetAccessRules(True, True, GetType(SecurityIdentifier))
			' As for files, the first matching Deny or Allow rule for the user's own SID that
			' covers all Write bits decides, and without one the result is False.
			For i As Integer = 0 To acl.Count - 1
				Dim rule As FileSystemAccessRule = DirectCast(acl(i), FileSystemAccessRule)

				' If we find one that matches the identity we are looking for
				If currentUser.User.Equals(rule.IdentityReference) Then

					' Check to see if the access control is deny
					If AccessControlType.Deny.Equals(rule.AccessControlType) Then
						' The deny overrides any allow. So if the FileSystemRights match
						' what we are checking for, then deny write access.
						If (FileSystemRights.Write And rule.FileSystemRights) = FileSystemRights.Write Then
							Return False
						End If
					ElseIf AccessControlType.Allow.Equals(rule.AccessControlType) Then
						' (you can set to true for any right you want to check for)
						' We don't just return true, because we would still need to check
						' each ACE to ensure no Deny ACEs.

						If (FileSystemRights.Write And rule.FileSystemRights) = FileSystemRights.Write Then
							Return True
						End If
					End If
				End If
			Next
		Else
			Return False
		End If

		Return False

	End Function

#End Region


End Module
