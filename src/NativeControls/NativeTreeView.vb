' Follows the same pattern for a TreeView: double buffering is turned on in the constructor, and
' OnHandleCreated applies the explorer theme through uxtheme after the base call, ignoring any
' exception the call throws.
Imports System.Runtime.InteropServices

Namespace NativeControls
''' <summary>
''' Simple native TreeView with visual style support and double buffered.
''' </summary>
''' <seealso cref="http://bytes.com/topic/c-sharp/answers/760676-windows-vista-xp-themes-listview-treeview-controls"></seealso>
Public Class NativeTreeView
	Inherits TreeView

	<DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", CharSet:=CharSet.Auto)>
	Public Shared Function SetWindowTheme(hWnd As System.IntPtr, appname As String, subidlist As String) As Integer
	End Function

	Public Sub New()
		DoubleBuffered = True
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)
		Try
			SetWindowTheme(Me.Handle, "explorer", Nothing)
		Catch ex As Exception

		End Try
	End Sub

End Class
End Namespace
