Namespace FolderSelect
	''' <summary>
	''' This Window wrapper class is used to wrap the hWnd of another application.
	''' </summary>
	Public Class WindowWrapper
		Implements System.Windows.Forms.IWin32Window

		''' <summary>
		''' Initializes a new instance of the WindowWrapper class.
		''' </summary>
		''' <param name="handle">Handle to wrap.</param>
		Public Sub New(handle As IntPtr)
			' The handle is stored as given. It is never checked or released, so the wrapper does
			' not own the window.
			_hwnd = handle
		End Sub

		''' <summary>
		''' Gets the handle to the window represented by the implementer.
		''' </summary>
		Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
			Get
				Return _hwnd
			End Get
		End Property

		Private _hwnd As IntPtr
	End Class

End Namespace
