' Makes a WinForms ListView double buffered and, each time its native window handle is created,
' asks uxtheme's SetWindowTheme to give that window the explorer theme, so a recreated handle is
' themed again.
Imports System.Runtime.InteropServices

Namespace NativeControls
''' <summary>
''' Simple native listview with visual style support and double buffered.
''' </summary>
''' <seealso cref="http://www.codeguru.com/vb/gen/vb_controls/article.php/c12101/The-Power-of-VB-and-Windows-Shell-Style-ComboBoxes-Not-What-You-Might-Think.htm"></seealso>
''' <seealso cref="http://bytes.com/topic/c-sharp/answers/760676-windows-vista-xp-themes-listview-treeview-controls"></seealso>
Public Class NativeListView
	Inherits ListView

	''' <summary>
	''' https://msdn.microsoft.com/en-us/library/windows/desktop/bb759827(v=vs.85).aspx
	''' </summary>
	<DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", CharSet:=CharSet.Auto)>
	Public Shared Function SetWindowTheme(hWnd As System.IntPtr, appname As String, subidlist As String) As Integer
	End Function

	Public Sub New()
		DoubleBuffered = True
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)

		Try
			' Nothing for the sub-ID list leaves the application name alone to pick the theme; any
			' exception from the call is swallowed, so the list still works unthemed.
			SetWindowTheme(Me.Handle, "explorer", Nothing)
		Catch ex As Exception

		End Try
	End Sub

End Class
End Namespace
