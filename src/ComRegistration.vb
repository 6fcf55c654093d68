Imports Microsoft.Win32

' The registry entries that an ActiveX control needs beyond those that the registration tool writes for any COM class.
Module ComRegistration

    ' OLEMISC_RECOMPOSEONRESIZE Or OLEMISC_INSIDEOUT Or OLEMISC_ACTIVATEWHENVISIBLE Or OLEMISC_SETCLIENTSITEFIRST
    Private Const MiscStatus As Integer = &H1 Or &H80 Or &H100 Or &H20000

    Friend Sub RegisterControl(ByVal t As Type)
        Using key = Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"))
            key.CreateSubKey("Control").Close()
            Using status = key.CreateSubKey("MiscStatus")
                status.SetValue("", MiscStatus.ToString())
            End Using
        End Using
    End Sub

    Friend Sub UnregisterControl(ByVal t As Type)
        Using key = Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), True)
            If key Is Nothing Then Return
            key.DeleteSubKey("Control", False)
            key.DeleteSubKey("MiscStatus", False)
        End Using
    End Sub

End Module
