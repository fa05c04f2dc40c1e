Imports System.IO

Namespace WS.Api

    ''' <summary>
    ''' Storage-side helpers of the Switcher form.
    ''' </summary>
    Public Class Logic

        ''' <summary>
        ''' Created by the window it serves, which its one member does not need.
        ''' </summary>
        Public Sub New(ByVal form As Switcher)
        End Sub

        ''' <summary>
        ''' The per-user folder WSAppData names, created when missing.
        ''' </summary>
        Public Shared ReadOnly Property AppData As String
            Get
                Dim folder As String = CStr(Startup.WSAppData)
                If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

    End Class

End Namespace
