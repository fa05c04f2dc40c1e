' Sets and records the desktop background color and lets the user pick a solid color for each
' wallpaper slot. SetDesktopColor applies a color for the session through SetSysColors and writes
' it as decimal "R G B" text to the Background value under Control Panel\Colors. GetRgbColor turns
' such text back into an OLE color integer. The picker seeds a ColorDialog's custom colors from
' Background and the stored WallOne_Solid and WallTwo_Solid strings, then saves the chosen color
' in the same "R G B" form under "Wall" plus the slot name. Read and parse failures fall back to
' black rather than raising.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports Pelronor.Common.StringExtensions

Namespace WS

    ''' <summary>
    ''' Provides functionality for setting desktop color to a prespecified desktop color
    ''' </summary>
    Public Class DesktopColor
        ''' <summary>
        ''' Desktop element index for SetSysColors, sent in a one-element array paired with one
        ''' color.
        ''' </summary>
        Private Const Color_Desktop As Integer = 1
        Friend Const RegControlPanelColors As String = "HKEY_CURRENT_USER\Control Panel\Colors"

        ''' <summary>
        ''' Takes parallel arrays: cElements element indexes and their matching COLORREF values.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)> _
        Private Shared Function SetSysColors(ByVal cElements As Integer, _
                                             ByVal lpaElements As Integer(), _
                                             ByVal lpaRgbValues As Integer()) As Boolean
        End Function

        Public Shared Function SetDesktopColor(newColor As Color) As Boolean
            Try
                ' Nothing for a Color is the empty default, which is rejected through the thrown
                ' exception and returns False; named colors such as Color.Black do not equal it
                ' and pass.
                If newColor <> Nothing Then
                    Dim aElement As Integer() = New Integer() {Color_Desktop}
                    ' ToWin32 packs the color as 0x00BBGGRR and drops alpha.
                    Dim aRgbValues As Integer() = New Integer() {ColorTranslator.ToWin32(newColor)}

                    ' The Boolean result is not used; the registry value is written either way,
                    ' since SetSysColors alone lasts only for the session.
                    Call SetSysColors(aElement.Length, aElement, aRgbValues)

                    ' Source: http://www.pcmag.com/encyclopedia_term/0,2542,t=HKEY+CURRENT+USER&i=47949,00.asp
                    ' HKEY_CURRENT_USER\Control Panel\Colors
                    ' Name: Background
                    ' Data: default value varies between versions

                    Registry.SetValue(DesktopColor.RegControlPanelColors, _
                                                  "Background", _
                                                  String.Format("{0} {1} {2}", _
                                                                newColor.R, _
                                                                newColor.G, _
                                                                newColor.B), _
                                                  RegistryValueKind.String)

                    Return True
                Else
                    Throw New System.Exception
                End If
            Catch ex As System.Exception
                Console.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Input typically formatted as such: "1 2 3"
        ''' </summary>
        Public Shared Function GetRgbColor(ByVal rgbString As String) As Integer
            Try
                ' In VB, "" = Nothing is True, so both empty and Nothing input reach the Catch and
                ' yield 0.
                If rgbString = Nothing Then Throw New System.Exception

                Dim firstThreeIntegers(2) As Integer
                Dim index As Integer = 0

                Using t As TextReader = New StringReader(rgbString)
                    Using Parser As New TextFieldParser(t)

                        With Parser
                            .SetDelimiters(" ")

                            ' The first three numeric fields, over all lines, are kept;
                            ' non-numeric ones are skipped and later ones ignored, so "10 x 20 30
                            ' 40" gives 10, 20 and 30.
                            While Parser.EndOfData = False
                                Dim Fields As String() = Parser.ReadFields

                                For Each Field In Fields
                                    If index > 2 Then
                                        Exit For
                                    ElseIf IsNumeric(Field) Then
                                        firstThreeIntegers(index) = CInt(Field)
                                        index += 1
                                    End If
                                Next
                            End While

                            ' The array always holds three elements, so missing fields stay 0: "10
                            ' 20" gives R10 G20 B0.
                            If firstThreeIntegers.Count = 3 Then
                                ' For an unnamed color, ToOle gives 0x00BBGGRR: "255 0 0" returns
                                ' 255 and "0 0 255" returns 16711680. A component above 255 makes
                                ' FromArgb throw, which the Catch turns into 0.
                                Return ColorTranslator.ToOle(Color.FromArgb(firstThreeIntegers(0), _
                                                                           firstThreeIntegers(1), _
                                                                           firstThreeIntegers(2)))
                            Else
                                Console.WriteLine(firstThreeIntegers.Count.ToString)
                                Return 0 'First column in a 24x10 grid of basic (standard) colors
                                         'are custom color selections.
                            End If
                        End With
                    End Using
                End Using
            Catch ex As System.Exception
                Console.WriteLine(ex.ToString)
                ' In this encoding, 0 is black.
                Return 0    'default black
            End Try
        End Function

        ''' <summary>
        ''' Show RGB color selector sitewise
        ''' </summary>
        Public Shared Function DisplaySolidBackgroundColorPicker() As Boolean
            ' Uses the switcher form's CurrentWallaperSlot as the slot name.
            Return DisplaySolidBackgroundColorPicker(My.Forms.Switcher.CurrentWallaperSlot)
        End Function

        ''' <summary>
        ''' Shows Desktop Color RGB-Value picker.  
        ''' Reads and saves user preferences to registry.
        ''' </summary>
        ''' <param name="wallpaperSlot"></param>
        Public Shared Function DisplaySolidBackgroundColorPicker(wallpaperSlot As String) As Boolean
            Try
                Using colorPicker As New ColorDialog
                    With colorPicker
                        ' Color.FromArgb(x).ToArgb returns x unchanged, so each entry is the
                        ' 0x00BBGGRR value that ColorDialog custom colors use. A missing key makes
                        ' GetValue return Nothing, which GetRgbColor maps to black.
                        .CustomColors = New Integer() {Color.FromArgb(GetRgbColor( _
                                                                        CType(Registry.GetValue(RegControlPanelColors, _
                                                                                                "Background", _
                                                                                                "0"), String))).ToArgb, _
                                                      Color.FromArgb(GetRgbColor( _
                                                                        CType(Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", _
                                                                                                "WallOne_Solid", _
                                                                                                "0"), String))).ToArgb, _
                                                      Color.FromArgb(GetRgbColor( _
                                                                        CType(Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", _
                                                                                                "WallTwo_Solid", _
                                                                                                "0"), String))).ToArgb}
                        .FullOpen = True

                        If .CustomColors.Count > 0 Then
                            ' Reverses the byte order so the dialog opens on the desktop color: a
                            ' red desktop is stored as 255, read back as B=255, ToOle turns that
                            ' into 16711680, and FromArgb of that has R=255.
                            .Color = Color.FromArgb(ColorTranslator.ToOle(Color.FromArgb(.CustomColors(0))))
                        End If

                        ' Cancel writes nothing but still returns True; False comes only from an
                        ' exception.
                        If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                            Dim currentBgColor As Color = colorPicker.Color

                            ' Picking red for slot "One" writes WallOne_Solid = "255 0 0", the
                            ' value the custom colors read back.
                            Registry.SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", _
                                              "Wall" & wallpaperSlot & "_Solid", _
                                              currentBgColor.R & " " & _
                                              currentBgColor.G & " " & _
                                              currentBgColor.B, _
                                              RegistryValueKind.String)
                        End If
                    End With
                End Using
                Return True
            Catch ex As System.Exception
                Console.WriteLine(ex.ToString)
                Return False
            End Try
        End Function
    End Class

End Namespace
