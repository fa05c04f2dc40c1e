Namespace FolderSelect
	''' <summary>
	''' A folder picker owned by the window whose handle it is given. Windows Forms'
	''' FolderBrowserDialog does the work.
	''' </summary>
	Public Class FolderSelectDialog
		Implements IDisposable

		Private ReadOnly _dialog As New FolderBrowserDialog With {.ShowNewFolderButton = True}

		''' <summary>
		''' The text shown above the folder tree.
		''' </summary>
		Public Property Title() As String
			Get
				Return _dialog.Description
			End Get
			Set(value As String)
				_dialog.Description = value
			End Set
		End Property

		''' <summary>
		''' The folder selected when the dialog opens.
		''' </summary>
		Public Property InitialDirectory() As String
			Get
				Return _dialog.SelectedPath
			End Get
			Set(value As String)
				_dialog.SelectedPath = value
			End Set
		End Property

		Public ReadOnly Property SelectedPath() As String
			Get
				Return _dialog.SelectedPath
			End Get
		End Property

		''' <summary>
		''' Shows the dialog over the window hWndOwner. True when a folder was chosen.
		''' </summary>
		Public Function ShowDialog(hWndOwner As IntPtr) As Boolean
			Return _dialog.ShowDialog(New WindowWrapper(hWndOwner)) = DialogResult.OK
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			_dialog.Dispose()
		End Sub
	End Class

End Namespace
