' Stand-in for the vendor's Cypher.Cypher class (icons, image bytes, message boxes, process check, links).
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Drawing.Imaging
Imports System.IO

Namespace Cypher
    Public Class Cypher
        Public Shared PelronorBTN_OffLNK As String = "https://example.com/pelronor"
        Public Shared PelronorBTN_FacLNK As String = "https://example.com/pelronor/facebook"
        Public Shared PelronorBTN_TwiLNK As String = "https://example.com/pelronor/twitter"
        Public Shared PelronorBTN_OffLNK_WS As String = "https://example.com/pelronor/wallpaper-switcher"

        Private Shared ReadOnly IconColors As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase) From {
            {"Ico1", Color.RoyalBlue}, {"Ico2", Color.SeaGreen}, {"Ico3", Color.DarkOrange},
            {"Ico4", Color.Crimson}, {"Ico5", Color.MediumPurple}}

        ' A flat square of the name's colour; the default name's for an unknown name, else Ico3's.
        Public Shared Function GetIcon(name As String, defaultName As String) As Icon
            Dim c As Color
            If name Is Nothing OrElse Not IconColors.TryGetValue(name, c) Then
                If defaultName Is Nothing OrElse Not IconColors.TryGetValue(defaultName, c) Then c = IconColors("Ico3")
            End If
            Using bmp As New Bitmap(32, 32)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(c)
                End Using
                Return Icon.FromHandle(bmp.GetHicon())
            End Using
        End Function

        Public Shared Function GetByteArrayFromImage(image As Image) As Byte()
            Using ms As New MemoryStream()
                image.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function

        ' Mode 0 = OK/Cancel, 1 = OK. Shows the text, or the code when there is no text.
        Public Shared Function PresetMode_Text(code As String, mode As Integer, text As String) As DialogResult
            Dim buttons As MessageBoxButtons = If(mode = 0, MessageBoxButtons.OKCancel, MessageBoxButtons.OK)
            Return MessageBox.Show(If(String.IsNullOrEmpty(text), code, text), "Pelronor", buttons)
        End Function

        ' Mono names another mono-run program after the runtime ("mono-sgen"), so on Linux the
        ' command lines in /proc are also searched for an argument naming <name>.exe.
        Public Shared Function ProcessesRunning(name As String) As Boolean
            If Process.GetProcessesByName(name).Length > 0 Then Return True
            If Not Directory.Exists("/proc") Then Return False
            For Each dir As String In Directory.GetDirectories("/proc")
                Try
                    Dim args As String() = File.ReadAllText(Path.Combine(dir, "cmdline")).Split(ChrW(0))
                    For i As Integer = 1 To args.Length - 1
                        If String.Equals(Path.GetFileName(args(i)), name & ".exe", StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                Catch
                End Try
            Next
            Return False
        End Function
    End Class
End Namespace
