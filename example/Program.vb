' Example host. On Windows, regasm registers the extension and Explorer creates the registered
' handler and calls it; neither runs here, so this program does their part:
'   Example register | unregister
'   Example PATH... [--click=OFFSET|VERB]
Public Module Program
    ''' <summary>
    ''' Command ids start at 1, so ReadMenu subtracts idCmdFirst to print offsets: an entry given id
    ''' 10 prints as 9, and 9 is what Invoke later passes back.
    ''' </summary>
    Public Const idCmdFirst As UInteger = 1
    Public Const idCmdLast As UInteger = &H7FFF
    Private Const CMF_NORMAL As UInteger = 0

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example register | unregister | PATH... [--click=OFFSET|VERB]")
            Return 1
        End If
        Select Case args(0)
            Case "register"
                FileContextMenuExt.Register(GetType(FileContextMenuExt))
                Console.WriteLine("Registered the context-menu handler for files (*) and folders (Directory).")
            Case "unregister"
                FileContextMenuExt.Unregister(GetType(FileContextMenuExt))
                Console.WriteLine("Unregistered the context-menu handler.")
            Case Else
                ' The element found here is the only one left out of paths, so every other
                ' argument is handed to the handler as a path.
                Dim click As String = args.FirstOrDefault(Function(a) a.StartsWith("--click="))
                Dim paths As String() = args.Where(Function(a) a IsNot click).ToArray()
                ' Only the first path decides whether the file or the Directory handler list is
                ' searched.
                Dim handler As Object = CreateHandler(paths(0))
                If handler Is Nothing Then
                    Console.WriteLine("No context-menu handler is registered for " & paths(0))
                    Return 1
                End If
                Dim contextMenu As IContextMenu = DirectCast(handler, IContextMenu)
                Initialize(DirectCast(handler, IShellExtInit), paths)
                Dim menu As IntPtr = NativeMethods.CreatePopupMenu()
                ' QueryContextMenu is PreserveSig, so its HRESULT comes back as a value and is
                ' printed rather than thrown.
                Dim hr As Integer = contextMenu.QueryContextMenu(menu, 0, idCmdFirst, idCmdLast, CMF_NORMAL)
                Console.WriteLine("QueryContextMenu: 0x" & hr.ToString("X8"))
                For Each line As String In ReadMenu(menu)
                    Console.WriteLine(line)
                Next
                ' GetCommandString and InvokeCommand are not PreserveSig, so their failures arrive
                ' as COMExceptions carrying the code in HResult; only the click is caught.
                Console.WriteLine("Help text: " & CommandString(contextMenu, WinConstants.GCS_HELPTEXTW))
                If click IsNot Nothing Then
                    Try
                        Invoke(contextMenu, click.Substring("--click=".Length))
                        Console.WriteLine("InvokeCommand: done")
                    Catch ex As Exception
                        Console.WriteLine("InvokeCommand failed: 0x" & ex.HResult.ToString("X8"))
                    End Try
                End If
        End Select
        Return 0
    End Function

    ' Like Explorer: the handler that HKEY_CLASSES_ROOT names for the item's type, created from
    ' the extension's assembly by its CLSID (there is no COM activation here), or Nothing.
    Public Function CreateHandler(path As String) As Object
        ' Folders are looked up under Directory and everything else under *, the two keys named in
        ' the message Main prints after register.
        Dim fileType As String = If(Directory.Exists(path), "Directory", "*")
        Using handlers As RegistryKey = Registry.ClassesRoot.OpenSubKey(fileType & "\shellex\ContextMenuHandlers")
            If handlers Is Nothing Then Return Nothing
            For Each name As String In handlers.GetSubKeyNames()
                Using handler As RegistryKey = handlers.OpenSubKey(name)
                    Dim clsid As New Guid(CStr(handler.GetValue(Nothing)))
                    ' Only classes in the extension's own assembly can match, so entries for other
                    ' handlers under the same key are passed over; the first matching subkey wins.
                    Dim t As Type = GetType(FileContextMenuExt).Assembly.GetTypes() _
                        .FirstOrDefault(Function(x) x.IsClass AndAlso x.GUID = clsid)
                    If t IsNot Nothing Then Return Activator.CreateInstance(t)
                End Using
            Next
        End Using
        Return Nothing
    End Function

    ' Hands the paths over as Explorer does: a data object with a CF_HDROP list, as an IUnknown.
    Public Sub Initialize(handler As IShellExtInit, paths As String())
        ' GetIUnknownForObject hands out a counted IUnknown pointer, and the Release in Finally
        ' drops that count after Initialize returns, so a handler that keeps the object must take
        ' its own reference.
        Dim pDataObj As IntPtr = Marshal.GetIUnknownForObject(New DropFilesDataObject(paths))
        Try
            handler.Initialize(IntPtr.Zero, pDataObj, IntPtr.Zero)
        Finally
            Marshal.Release(pDataObj)
        End Try
    End Sub

    ' One line an entry: its offset (id minus idCmdFirst) and text, its submenu indented below.
    Public Function ReadMenu(hMenu As IntPtr, Optional indent As String = "") As List(Of String)
        Dim lines As New List(Of String)
        For position As Integer = 0 To GetMenuItemCount(hMenu) - 1
            Dim mii As New MENUITEMINFO
            mii.cbSize = CUInt(Marshal.SizeOf(mii))
            mii.fMask = MIIM.MIIM_ID Or MIIM.MIIM_SUBMENU Or MIIM.MIIM_TYPE
            ' dwTypeData is marshalled as a native copy of this string, so 260 spaces give
            ' GetMenuItemInfo a writable buffer as large as cch declares.
            mii.dwTypeData = New String(" "c, 260)
            mii.cch = 260
            GetMenuItemInfo(hMenu, CUInt(position), True, mii)
            ' Example: a string item with id 10 inside a submenu prints as two spaces, then 9 and
            ' its text; a separator prints only its indent and a dash.
            lines.Add(indent & If(mii.fType = MFT.MFT_SEPARATOR, "-", (mii.wID - idCmdFirst) & " " & mii.dwTypeData))
            ' Each submenu level adds two spaces, so lines with four spaces belong to a submenu
            ' inside a submenu.
            If mii.hSubMenu <> IntPtr.Zero Then lines.AddRange(ReadMenu(mii.hSubMenu, indent & "  "))
        Next
        Return lines
    End Function

    ' What GetCommandString gives for the top entry (offset 0).
    Public Function CommandString(handler As IContextMenu, flags As UInteger, Optional cch As Integer = 260) As String
        ' Capacity and cchMax are both cch, so the handler sees the real buffer size; idCmd 0 asks
        ' about the top entry.
        Dim name As New StringBuilder(cch)
        handler.GetCommandString(UIntPtr.Zero, flags, IntPtr.Zero, name, CUInt(cch))
        Return name.ToString()
    End Function

    ' As after a click: lpVerb holds the command's offset, or points to an ANSI verb.
    Public Sub Invoke(handler As IContextMenu, command As String)
        Dim offset As Integer
        Dim isOffset As Boolean = Integer.TryParse(command, offset)
        Dim ici As New CMINVOKECOMMANDINFO
        ici.cbSize = CUInt(Marshal.SizeOf(ici))
        ' An offset is stored as the pointer value itself, while a verb needs an ANSI copy because
        ' fMask stays 0, without CMIC_MASK_UNICODE.
        ici.Verb = If(isOffset, New IntPtr(offset), Marshal.StringToHGlobalAnsi(command))
        ' The structure is copied to unmanaged memory for the raw-pointer InvokeCommand;
        ' StructureToPtr gets False because the new block holds nothing to free.
        Dim pici As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(ici))
        Try
            Marshal.StructureToPtr(ici, pici, False)
            handler.InvokeCommand(pici)
        Finally
            Marshal.FreeHGlobal(pici)
            If Not isOffset Then Marshal.FreeHGlobal(ici.Verb)
        End Try
    End Sub

    <DllImport("user32.dll")> _
    Private Function GetMenuItemCount(hMenu As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
    Private Function GetMenuItemInfo(hMenu As IntPtr, uItem As UInteger, _
                                     <MarshalAs(UnmanagedType.Bool)> fByPosition As Boolean, _
                                     ByRef mii As MENUITEMINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
End Module

' Explorer's data object for the selection: GetData answers CF_HDROP with a TYMED_HGLOBAL
' DROPFILES block of Unicode paths. The extension asks for nothing else.
Public Class DropFilesDataObject
    Implements IDataObject
    ''' <summary>
    ''' Raised through ThrowExceptionForHR, so a COM caller receives this HRESULT for any request
    ''' other than CF_HDROP with HGLOBAL among its accepted media.
    ''' </summary>
    Private Const DV_E_FORMATETC As Integer = &H80040064
    Private ReadOnly paths As String()

    Public Sub New(paths As String())
        Me.paths = paths
    End Sub

    Public Sub GetData(ByRef format As FORMATETC, ByRef medium As STGMEDIUM) Implements IDataObject.GetData
        If format.cfFormat <> WinConstants.CF_HDROP OrElse (format.tymed And TYMED.TYMED_HGLOBAL) = 0 Then
            Marshal.ThrowExceptionForHR(DV_E_FORMATETC)
        End If
        ' DROPFILES: pFiles (20, the header's size), pt, fNC, fWide = 1; then each path and its
        ' NUL, and one more NUL.
        Dim list As String = String.Concat(paths.Select(Function(p) p & vbNullChar)) & vbNullChar
        ' Example: paths C:\a and C:\b give C:\a NUL C:\b NUL NUL, 11 characters, so 20 plus 22
        ' bytes are allocated.
        medium.unionmember = Marshal.AllocHGlobal(20 + list.Length * 2)
        ' Integers are 4 bytes, so these five fill the 20 header bytes in field order and the list
        ' starts right after them.
        Marshal.Copy(New Integer() {20, 0, 0, 0, 1}, 0, medium.unionmember, 5)
        Marshal.Copy(list.ToCharArray(), 0, medium.unionmember + 20, list.Length)
        medium.tymed = TYMED.TYMED_HGLOBAL
        ' With no pUnkForRelease, the receiver of the medium owns the block and is the one to free
        ' it.
        medium.pUnkForRelease = Nothing
    End Sub

    Public Sub GetDataHere(ByRef format As FORMATETC, ByRef medium As STGMEDIUM) Implements IDataObject.GetDataHere
        Throw New NotImplementedException()
    End Sub

    Public Function QueryGetData(ByRef format As FORMATETC) As Integer Implements IDataObject.QueryGetData
        Throw New NotImplementedException()
    End Function

    Public Function GetCanonicalFormatEtc(ByRef formatIn As FORMATETC, ByRef formatOut As FORMATETC) As Integer _
        Implements IDataObject.GetCanonicalFormatEtc
        Throw New NotImplementedException()
    End Function

    Public Sub SetData(ByRef formatIn As FORMATETC, ByRef medium As STGMEDIUM, release As Boolean) Implements IDataObject.SetData
        Throw New NotImplementedException()
    End Sub

    Public Function EnumFormatEtc(direction As DATADIR) As IEnumFORMATETC Implements IDataObject.EnumFormatEtc
        Throw New NotImplementedException()
    End Function

    Public Function DAdvise(ByRef pFormatetc As FORMATETC, advf As ADVF, adviseSink As IAdviseSink, _
                            ByRef connection As Integer) As Integer Implements IDataObject.DAdvise
        Throw New NotImplementedException()
    End Function

    Public Sub DUnadvise(connection As Integer) Implements IDataObject.DUnadvise
        Throw New NotImplementedException()
    End Sub

    Public Function EnumDAdvise(ByRef enumAdvise As IEnumSTATDATA) As Integer Implements IDataObject.EnumDAdvise
        Throw New NotImplementedException()
    End Function
End Class
