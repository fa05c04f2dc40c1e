' Wraps static methods of an external assembly so the program can call them without a compile-time
' reference. Every wrapper except GetImageFromBytes repeats the same steps: read an install folder
' from a machine-wide registry value, falling back to a fixed Program Files path, then load the
' DLL from there, find the type by its full name, and call one method by name through reflection
' with the arguments packed into an Object array. No state is kept between calls, so each call
' resolves the path and type again. Errors are swallowed, and callers get the return type's
' default value instead of an exception.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection

Namespace WS
Public Module Wallpaper_Switcher

    ''' <summary>
    ''' Cypher Integration
    ''' </summary>
    ''' <param name="Icon">Icon as Text</param>
    ''' <param name="DefaultIcon">Choose one if missing icon on cypher</param>
    Public Function Cypher_GetIcon(ByVal Icon As String,
                                   Optional ByVal DefaultIcon As String = Nothing) As Icon

        ' Any runtime error jumps to L0, and the function then ends without a Return, so it yields
        ' Nothing. Such errors include a DLL that cannot be loaded, a type or method that cannot
        ' be found, arguments that do not match, or an exception thrown inside the invoked method.
        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing, CypherIcon As Icon
        Dim CypherCoreIntegrationClass As Type = Nothing

        ' A missing registry value selects the fixed default path. Otherwise the value is treated
        ' as a folder and the file name is appended, so a value of D:\Apps gives D:\Apps\ followed
        ' by the DLL name.
        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        ' Assembly.LoadFrom hands back the already-loaded assembly when it is given the same path
        ' again, so repeated calls do not load duplicate copies.
        CypherASS = Assembly.LoadFrom(CypherPath)

        ' GetType returns Nothing when the type is absent, and the later InvokeMember call on
        ' Nothing then raises an error that lands at L0.
        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")
        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "GetIcon"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""
        ' There are two slots, for the icon text and the fallback. DefaultIcon is passed even when
        ' it is Nothing, so the argument count still fits a two-parameter method.
        Dim CypherargsID(1) As Object

        CypherargsID(0) = Icon
        CypherargsID(1) = DefaultIcon
        ' The Object result is converted to Icon by late binding, and a result of any other type
        ' causes a cast error, which is routed to L0.
        CypherIcon = CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherargsID)

        Return CypherIcon

' Control reaches here only after an error. Falling through to End Function returns Nothing.
L0:
    End Function

    ''' <summary>
    ''' Sends a bitmap to the external assembly and returns the byte array it produces. On any
    ''' failure the result is Nothing.
    ''' </summary>
    Public Function Cypher_BytesfromImage(ByVal IMG As Bitmap) As Byte()

        On Error GoTo L0

        Dim CypherPath As String = Nothing
        Dim CypherASS As Assembly = Nothing
        Dim CypherCoreIntegrationClass As Type = Nothing
        Dim Bytes As Byte() = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)


        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")

        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "GetByteArrayFromImage"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                       Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""

        Dim CargsID(0) As Object
        CargsID(0) = IMG
        Bytes = CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CargsID)
        Return Bytes

L0:
    End Function

    ''' <summary>
    ''' Decodes encoded image bytes into a Bitmap locally, with no external call. Empty, null or
    ''' non-image data is caught and gives Nothing.
    ''' </summary>
    Function GetImageFromBytes(ByVal bytes() As Byte) As Bitmap
        Try
            ' The MemoryStream is deliberately not disposed, because an image created from a
            ' stream keeps reading that stream afterwards. Closing it here could break later
            ' drawing or saving of the bitmap.
            Return Image.FromStream(New System.IO.MemoryStream(bytes))
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Cypher Integration
    ''' </summary>
    Public Function PresetMode(ByVal Mode As Integer) As DialogResult

        ' On error the function returns the default DialogResult, which is 0 (None), so callers
        ' should treat None as a failed call.
        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing, customhandler As DialogResult
        Dim CypherCoreIntegrationClass As Type = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)

        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")
        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "PresetMode"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""
        Dim CypherargsID(0) As Object

        CypherargsID(0) = Mode
        ' The result is turned into an Integer with CInt and then widened to DialogResult. A
        ' returned 1 becomes OK and a returned 2 becomes Cancel.
        customhandler = CInt(CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherargsID))

        Return customhandler

L0:
    End Function
    ''' <summary>
    ''' The buttons PresetMode_Text asks Cypher for.
    ''' </summary>
    Public Enum PresetDialogFlags
        ''' <summary>
        ''' PresetMode_Text takes Mode as a plain Integer, so passing CInt(PresetDialogFlags.Ok)
        ''' sends 1 and passing OkCancel sends 0.
        ''' </summary>
        OkCancel = 0
        Ok = 1
    End Enum
    ''' <summary>
    ''' Cypher Integration
    ''' </summary>
    Public Function PresetMode_Text(ByVal Code As String,
                                    ByVal Mode As Integer,
                                    Optional ByVal Text As String = Nothing) As DialogResult

        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing, customhandler As DialogResult
        Dim CypherCoreIntegrationClass As Type = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)

        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")
        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "PresetMode_Text"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""
        ' There are three slots, matching Code, Mode and Text in that order. Text is still sent
        ' when it is Nothing.
        Dim CypherargsID(2) As Object

        CypherargsID(0) = Code
        CypherargsID(1) = Mode
        CypherargsID(2) = Text
        ' The same CInt-to-DialogResult conversion as PresetMode applies here, and an error
        ' likewise yields None.
        customhandler = CInt(CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherargsID))

        Return customhandler

L0:
    End Function
    ''' <summary>
    ''' On error this returns False. A failure to reach the external assembly therefore looks the
    ''' same as the process not running.
    ''' </summary>
    Public Function ProcessRunning(ByVal Application As String) As Boolean

        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing, customhandler As Boolean
        Dim CypherCoreIntegrationClass As Type = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)

        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")
        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        ' The invoked member name is ProcessesRunning, which differs from the wrapper's own name.
        ' Renaming either one must keep this string in step with the external type.
        Dim CyphermemberID As String = "ProcessesRunning"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""
        Dim CypherargsID(0) As Object

        CypherargsID(0) = Application
        ' CBool converts the late-bound result, and a value that cannot convert raises an error
        ' that goes to L0.
        customhandler = CBool(CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherargsID))

        Return customhandler

L0:
    End Function
    ''' <summary>
    ''' Asks the external assembly for an opacity-adjusted image. On error the result is Nothing.
    ''' </summary>
    Public Function SetOpacity(ByVal imgPic As Image, ByVal imgOpac As Double) As Image

        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing
        Dim CypherCoreIntegrationClass As Type = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)
        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")

        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "SetImageOpacity"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""

        Dim CypherParam(1) As Object
        CypherParam(0) = imgPic
        ' The opacity is forwarded unchanged as a Double, with no range check in this wrapper.
        CypherParam(1) = imgOpac

        ' The Object result is narrowed to Image by late binding when it is returned.
        Return CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherParam)

L0:
    End Function

    ''' <summary>
    ''' Cypher Integration
    ''' </summary>
    Public Sub Cypher_SingleInstance(ByVal ProcName As String, Optional ByVal Kill As Boolean = True)

        ' Kill defaults to True and is forwarded as the second argument. Because this is a Sub,
        ' errors simply end it silently and the caller gets no sign of failure.
        On Error GoTo L0

        Dim CypherASS As Assembly = Nothing
        Dim CypherPath As String = Nothing, customhandler As Boolean
        Dim CypherCoreIntegrationClass As Type = Nothing

        If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing) = Nothing Then
            CypherPath = "C:\Program Files\Pelronor\Launcher\Cypher.dll"
        Else
            CypherPath = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\") & "\Cypher.dll"
        End If
        CypherASS = Assembly.LoadFrom(CypherPath)

        CypherCoreIntegrationClass = CypherASS.GetType("Cypher.Cypher")
        Dim CyphertypeID As System.Type = CypherCoreIntegrationClass
        Dim CyphermemberID As String = "SingleInstance"
        Dim CypherflagsID As System.Reflection.BindingFlags = _
                        Reflection.BindingFlags.InvokeMethod
        Dim CypherbinderID As System.Reflection.Binder = System.Type.DefaultBinder
        Dim CypherbindingObj As Object = ""
        Dim CypherargsID(1) As Object

        CypherargsID(0) = ProcName
        CypherargsID(1) = Kill
        ' Any value returned by the invoked method is discarded, and only its side effects matter
        ' to callers.
        CyphertypeID.InvokeMember(CyphermemberID, CypherflagsID, CypherbinderID, CypherbindingObj, CypherargsID)

L0:
    End Sub

End Module
End Namespace
