Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Public Class Win32NaturalComparer

    Implements IComparer(Of Integer)
    ' Implement this method to map StringComparer.Compare to 
    ' StrCmpLogicalW so that sorting is always natural.
    Public Function Compare(ByVal x As Integer, ByVal y As Integer) As Integer Implements System.Collections.Generic.IComparer(Of Integer).Compare

        ' The integers become strings, and StrCmpLogicalW compares digit runs by numeric
        ' value, so 9 sorts before 10. It reads the minus sign as text, so a negative sorts
        ' before a positive here, and two negatives are compared the other way round.
        If (x < 0) <> (y < 0) Then Return x.CompareTo(y)
        If x < 0 Then Return StrCmpLogicalW(y, x)
        Return StrCmpLogicalW(x, y)
    End Function 'Compare

    ' Declare the StrCmpLogicalW method from Win32
    <DllImport("shlwapi.dll", CharSet:=CharSet.Unicode)> _
    Private Shared Function StrCmpLogicalW(ByVal x As String, ByVal y As String) As Integer
    End Function 'StrCmpLogicalW

End Class 'Win32NaturalComparer
