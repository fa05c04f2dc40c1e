Imports WallpaperSwitcher
#Region "Imports"

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

#End Region

Namespace Global.Pelronor.Common

	Friend NotInheritable Class Misc

	End Class

	''' <summary>
	''' I/O related functions.
	''' </summary>
	''' <remarks>Extensively used, but not appropriate to be called by other extension sub-methods.</remarks>
	Friend NotInheritable Class IoFunctions
		''' <summary>
		''' Each filter entry is a display name followed by "|" and its patterns, with patterns
		''' separated by ";". "All Files" comes last and matches everything.
		''' </summary>
		Public Const IoDialogFilter As String = "Text Documents|*.txt;*.rtf;*.doc;*.docx;*.xls;*.xlsx|Image Files|*.jpg;*.bmp;*.gif;*.jpeg;*.png|Music Files|*.mp3;*.ogg;*.wma|Video Files|*.3gp;*.mpg;*.mp4;*.wmv|Executables|*.exe;*.com|Compressed Files|*.zip;*.7z;*.bz2;*.gzip;*.rar;*.tar|All Files|*"
		''' <summary>
		''' Private so the class cannot be instantiated; it exposes only shared members.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Writes contents to path. When path is null, empty or only spaces, the user picks a
		''' destination instead. Encoding defaults to UTF-8, which File.WriteAllText writes with a
		''' byte order mark.
		''' </summary>
		Public Shared Sub SaveToFile(contents As String, Optional path As String = Nothing, Optional encoding As Encoding = Nothing)
			Dim bGotFile As Boolean = False

			If encoding Is Nothing Then
				encoding = Encoding.UTF8
			End If

			If path.IsLogicallyEmpty Then
				Using sfd As New SaveFileDialog
					sfd.Title = "Select Save Destination"
					sfd.Filter = IoDialogFilter

					If sfd.ShowDialog = DialogResult.OK Then
						path = sfd.FileName
						bGotFile = True
					End If
				End Using
			Else
				bGotFile = True
			End If

			' Cancelling the dialog leaves bGotFile False, so nothing is written and no error is
			' raised.
			If Not bGotFile Then
				Return
			End If

			' An existing file at path is overwritten, not appended to.
			File.WriteAllText(path, contents, encoding)
		End Sub
	End Class

	''' <summary>
	''' A module containing string-specific extension subs.
	''' </summary>
	Module StringExtensions

#Region "Logical Comparison"

		''' <summary>
		''' Determine if a specified string is "logically empty," such as a null/empty string or a string with only whitespace characters.
		''' </summary>
		''' <param name="str">The string to be determined.</param>
		''' <returns>True if the string is logically empty, false otherwise.</returns>
		<Extension()> _
		Public Function IsLogicallyEmpty(str As String) As Boolean
			' Only the space character counts as blank here. "   " is empty, but a tab or newline
			' makes the string non-empty.
			Return str Is Nothing OrElse
				   str = String.Empty OrElse
				   str = New String(CChar(" "), str.Length)
		End Function

		''' <summary>
		''' Determine if a specified string is "logically empty," such as a null/empty string or a string with only whitespace characters.
		''' </summary>
		''' <param name="str">The string to be determined.</param>
		''' <param name="disregardWhitespace">Disregards the process of determination of whitespace-only string.</param>
		''' <returns>True if the string is logically empty, false otherwise.</returns>
		<Extension()>
		Public Function IsLogicallyEmpty(str As String, Optional disregardWhitespace As Boolean = False) As Boolean
			' With disregardWhitespace True, only null and "" count as empty, so "   " returns
			' False.
			Return str Is Nothing OrElse
				str = String.Empty OrElse
				(Not disregardWhitespace AndAlso
				 str = New String(CChar(" "), str.Length))
		End Function

		''' <summary>
		''' Convert a string to a boolean value.
		''' </summary>
		''' <param name="str">The string to be converted from.</param>
		''' <returns>The converted value.</returns>
		<Extension()>
		Public Function AsBoolean(str As String) As Boolean
			If str.IsLogicallyEmpty Then
				' Nothing converts to False in a Boolean function, so a blank string yields False.
				Return Nothing
			Else
				' Only "true" in any letter case, or "1", yields True. Every other value, such as
				' "yes" or "0", yields False.
				Select Case str.ToLower
					Case "true"
						Return True
					Case "1"
						Return True
					Case Else
						Return False
				End Select
			End If
		End Function

#End Region

		''' <summary>
		''' Surround a string with a character, either conditionally or unconditionally.
		''' </summary>
		<Extension()> _
		Public Function SurroundWith(str As String, character As Char, Optional unconditional As Boolean = True) As String
			Return str.SurroundWith(character.ToString, unconditional)
		End Function

		''' <summary>
		''' Surround a string with a character, either conditionally or unconditionally.
		''' </summary>
		<Extension()> _
		Public Function SurroundWith(str As String, character As String, Optional unconditional As Boolean = True) As String
			' In unconditional mode the character is always added to both ends. Otherwise each end
			' gets it only if missing. For example, with a quote, conditional turns "a" into
			' "\"a\"", while "\"a" only gains the closing quote.
			Dim surroundedString As String = str

			If unconditional OrElse (Not unconditional AndAlso Not surroundedString.StartsWith(character)) Then
				surroundedString = character + surroundedString
			End If

			If unconditional OrElse (Not str.EndsWith(character)) Then
				surroundedString += character
			End If

			Return surroundedString
		End Function

		<Extension()> _
		Public Function SurroundWithQuotes(str As String, Optional unconditional As Boolean = True) As String
			Return str.SurroundWith("""", unconditional)
		End Function

		<Extension()> _
		Public Sub SaveToFile(contents As String, Optional path As String = Nothing, Optional encoding As Encoding = Nothing)
			' Lets callers write text.SaveToFile(), with the same dialog and encoding rules as
			' IoFunctions.SaveToFile.
			IoFunctions.SaveToFile(contents, path, encoding)
		End Sub

		<Extension()> _
		Public Function NthIndexOf(str As String, character As Char, nth As Integer, Optional caseSensitive As Boolean = True) As Integer
			' nth is 1-based. In "a,b,c", the 2nd ',' is at index 3. A value of nth below 1, or
			' fewer matches than nth, returns -1.
			Dim nthOcc As Integer = 0

			' Case-insensitive matching lowercases both the string and the character with the
			' current culture.
			If Not caseSensitive Then
				str = str.ToLower
				character = Char.ToLower(character)
			End If

			For index As Integer = 0 To str.Length - 1
				If str(index) = character Then
					nthOcc += 1

					If nthOcc = nth Then
						Return index
					End If
				End If
			Next

			Return -1
		End Function

		''' <summary>
		''' Counts the occurrences of a character in a string. By default, the comparison is case-sensitive.
		''' </summary>
		<Extension()> _
		Public Function OccurrenceOf(str As String, character As Char, Optional caseSensitive As Boolean = True) As Integer
			Dim nOcc As Integer = 0

			' A null or empty string returns 0 rather than throwing.
			If str IsNot Nothing AndAlso str.Count > 0 Then
				If Not caseSensitive Then
					str = str.ToLower
					character = Char.ToLower(character)
				End If

				For index As Integer = 0 To str.Count - 1
					If str(index) = character Then
						nOcc += 1
					End If
				Next
			End If

			Return nOcc
		End Function

	End Module

	''' <summary>
	''' Path Extensions for checking the existence, property, file or folder type, and file occurrence of a path. This class can not be inherited.
	''' </summary>
	Friend NotInheritable Class PathExtensions
		''' <summary>
		''' Private so the class cannot be instantiated; it exposes only shared members.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Determines whether the specified path is valid.
		''' </summary>
		''' <param name="path">The path to check.</param>
		''' <returns>True if path exists, false otherwise.</returns>
		Public Shared Function PathExists(path As String) As Boolean
			' Any exception during the check is treated as "does not exist", and False is
			' returned.
			Try
				If Not path.IsLogicallyEmpty Then
					If File.Exists(path) OrElse Directory.Exists(path) Then
						Return True
					End If
				End If
			Catch ex As Exception

			End Try

			Return False
		End Function

		Public Shared Function IsPathDirectory(path As String) As Boolean
			Try
				' Testing for a file first means a path naming a file returns False. A missing
				' path also returns False.
				If File.Exists(path) Then
					Return False
				ElseIf Directory.Exists(path) Then
					Return True
				End If
			Catch ex As Exception

			End Try

			Return False
		End Function

		''' <summary>
		''' Looks for name occurrence of a specified file or directory in a specified directory.
		''' </summary>
		''' <param name="directory">The path of the directory to look.</param>
		''' <param name="name">The name of the file or directory to look for.</param>
		''' <returns>Integer value of how many filename occurrence found.</returns>
		Public Shared Function GetNameOccurrence(directory As String, name As String) As Integer
			If PathExists(directory) Then
				For Each fsEntry As String In IO.Directory.GetFileSystemEntries(directory)

				Next
			End If

			Return 0
		End Function

		''' <summary>
		''' Determines the time property of a specified path and returns its value.
		''' </summary>
		''' <param name="path">The path to check.</param>
		''' <param name="timeProperty">The time to return of a specified path.</param>
		''' <returns>The time of the specified time property.</returns>
		Public Shared Function GetPathTime(path As String, timeProperty As PathTime) As DateTime
			Dim resultTime As DateTime

			Try
				' DateTime.MinValue is returned when the path is neither a file nor a directory,
				' or when reading fails. The times read are local times.
				resultTime = New DateTime(0)

				If File.Exists(path) Then
					Select Case timeProperty
						Case PathTime.Creation
							resultTime = IO.File.GetCreationTime(path)
						Case PathTime.LastWrite
							resultTime = IO.File.GetLastWriteTime(path)
						Case PathTime.LastAccessed
							resultTime = IO.File.GetLastAccessTime(path)
					End Select
				ElseIf IO.Directory.Exists(path) Then
					Select Case timeProperty
						Case PathTime.Creation
							resultTime = IO.Directory.GetCreationTime(path)
						Case PathTime.LastWrite
							resultTime = IO.Directory.GetLastWriteTime(path)
						Case PathTime.LastAccessed
							resultTime = IO.Directory.GetLastAccessTime(path)
					End Select
				End If

				Return resultTime
			Catch ex As Exception
				Return New DateTime(0)
			End Try
		End Function

		''' <summary>
		''' Sets the time property of a specified path.
		''' </summary>
		''' <param name="path">The path to set.</param>
		''' <param name="newDate">The new date to set.</param>
		''' <param name="timeProperty">The time to set of a specified path.</param>
		Public Shared Function SetPathTime(path As String, newDate As DateTime, timeProperty As PathTime) As Boolean
			' True only means no exception occurred. A path that is neither a file nor a directory
			' changes nothing and still returns True.
			Try
				If File.Exists(path) Then
					Select Case timeProperty
						Case PathTime.Creation
							IO.File.SetCreationTime(path, newDate)
						Case PathTime.LastWrite
							IO.File.SetLastWriteTime(path, newDate)
						Case PathTime.LastAccessed
							IO.File.SetLastAccessTime(path, newDate)
					End Select
				ElseIf IO.Directory.Exists(path) Then
					Select Case timeProperty
						Case PathTime.Creation
							IO.Directory.SetCreationTime(path, newDate)
						Case PathTime.LastWrite
							IO.Directory.SetLastWriteTime(path, newDate)
						Case PathTime.LastAccessed
							IO.Directory.SetLastAccessTime(path, newDate)
					End Select
				End If

				Return True
			Catch ex As IOException
				' An IOException shows an error box before returning False. Other exceptions
				' return False silently.
				MessageBox.Show("Cannot access customPath.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Catch ex As Exception

			End Try

			Return False
		End Function

		Enum PathTime
			Creation
			LastAccessed
			LastWrite
		End Enum
	End Class

	''' <summary>
	''' Registry extensions.
	''' </summary>
	Module RegistryExtensions

		<Extension()> _
		Public Function GetStringValue(key As Microsoft.Win32.RegistryKey, value As String, defaultValue As String) As String
			Return ""
		End Function

	End Module

End Namespace
