' Writes and removes the registry entries under HKEY_CLASSES_ROOT that make Explorer load a
' context-menu handler: <fileType>\shellex\ContextMenuHandlers\<friendlyName>, whose default
' value is the handler's CLSID.
Friend NotInheritable Class ShellExtReg

    Public Shared Sub RegisterShellExtContextMenuHandler(t As Type, fileType As String, _
                                                         friendlyName As String)
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey( _
                fileType & "\shellex\ContextMenuHandlers\" & friendlyName)
            key.SetValue(Nothing, t.GUID.ToString("B"))
        End Using
    End Sub

    ' The friendly name is not known here, so every handler entry naming t's CLSID is removed.
    Public Shared Sub UnregisterShellExtContextMenuHandler(t As Type, fileType As String)
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey( _
                fileType & "\shellex\ContextMenuHandlers", True)
            If key Is Nothing Then Return
            For Each name As String In key.GetSubKeyNames()
                Dim clsid As Object
                Using handler As RegistryKey = key.OpenSubKey(name)
                    clsid = handler.GetValue(Nothing)
                End Using
                If String.Equals(CStr(clsid), t.GUID.ToString("B"), _
                                 StringComparison.OrdinalIgnoreCase) Then
                    key.DeleteSubKeyTree(name)
                End If
            Next
        End Using
    End Sub
End Class
