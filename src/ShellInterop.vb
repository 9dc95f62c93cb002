' The shell's COM interfaces and the Windows API declarations, constants and structures that
' FileContextMenuExt uses. Values and layouts as the Windows API documentation gives them.

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
Guid("000214e8-0000-0000-c000-000000000046")> _
Public Interface IShellExtInit
    ''' <summary>
    ''' pDataObj is a raw IUnknown pointer, so the handler itself must obtain the IDataObject from
    ''' it; failures come back as exceptions.
    ''' </summary>
    Sub Initialize(pidlFolder As IntPtr, pDataObj As IntPtr, hKeyProgID As IntPtr)
End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
Guid("000214e4-0000-0000-c000-000000000046")> _
Public Interface IContextMenu
    ''' <summary>
    ''' PreserveSig keeps the HRESULT as the return value, so success codes with a nonzero code
    ''' part, such as the 0x1B the tests expect, reach the caller.
    ''' </summary>
    <PreserveSig()> _
    Function QueryContextMenu(hMenu As IntPtr, iMenu As UInteger, idCmdFirst As UInteger, _
                              idCmdLast As UInteger, uFlags As UInteger) As Integer
    ''' <summary>
    ''' A raw pointer lets callers pass either CMINVOKECOMMANDINFO or the larger EX structure, told
    ''' apart by the cbSize each carries first.
    ''' </summary>
    Sub InvokeCommand(pici As IntPtr)
    ''' <summary>
    ''' The StringBuilder is marshalled as a wide buffer of cchMax characters; a failing call throws
    ''' a COMException.
    ''' </summary>
    Sub GetCommandString(idCmd As UIntPtr, uFlags As UInteger, pReserved As IntPtr, _
                         <MarshalAs(UnmanagedType.LPWStr)> pszName As StringBuilder, _
                         cchMax As UInteger)
End Interface

Public NotInheritable Class NativeMethods
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
    Public Shared Function DragQueryFile(hDrop As IntPtr, iFile As UInteger, _
                                         lpszFile As StringBuilder, cch As Integer) As UInteger
    End Function

    <DllImport("ole32.dll")> _
    Public Shared Sub ReleaseStgMedium(ByRef pmedium As ComTypes.STGMEDIUM)
    End Sub

    <DllImport("user32.dll")> _
    Public Shared Function CreatePopupMenu() As IntPtr
    End Function

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why an insertion failed.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function InsertMenuItem(hMenu As IntPtr, uItem As UInteger, _
                                          <MarshalAs(UnmanagedType.Bool)> fByPosition As Boolean, _
                                          ByRef mii As MENUITEMINFO) _
                                          As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Masking after the arithmetic shift drops sign bits: 0x00050003 gives 5, and -1 gives 65535
    ''' rather than -1.
    ''' </summary>
    Public Shared Function HighWord(number As Integer) As Integer
        Return (number >> 16) And &HFFFF
    End Function

    Public Shared Function LowWord(number As Integer) As Integer
        Return number And &HFFFF
    End Function
End Class

Public NotInheritable Class WinConstants
    Public Const CF_HDROP As UInteger = 15
    Public Const E_FAIL As Integer = &H80004005
    Public Const CMF_DEFAULTONLY As UInteger = &H1
    Public Const CMIC_MASK_UNICODE As UInteger = &H4000
    Public Const GCS_VERBW As UInteger = &H4
    Public Const GCS_HELPTEXTW As UInteger = &H5
End Class

Public NotInheritable Class WinError
    Public Const SEVERITY_SUCCESS As Integer = 0
    Public Const FACILITY_NULL As Integer = 0
    Public Const NOERROR As Integer = 0

    ''' <summary>
    ''' sev shifted to bit 31 makes any failure code negative; sev 0, fac 0, code 5 gives 5.
    ''' </summary>
    Public Shared Function MAKE_HRESULT(sev As Integer, fac As Integer, code As Integer) As Integer
        Return (sev << 31) Or (fac << 16) Or code
    End Function
End Class

<Flags()> _
Public Enum MIIM As UInteger
    MIIM_STATE = &H1
    MIIM_ID = &H2
    MIIM_SUBMENU = &H4
    MIIM_TYPE = &H10
End Enum

Public Enum MFS As UInteger
    MFS_ENABLED = &H0
End Enum

Public Enum MFT As UInteger
    MFT_STRING = &H0
    MFT_SEPARATOR = &H800
End Enum

''' <summary>
''' Field order must match the native structure, since callers set cbSize from Marshal.SizeOf;
''' Unicode makes dwTypeData a wide string.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Public Structure MENUITEMINFO
    Public cbSize As UInteger
    Public fMask As MIIM
    Public fType As MFT
    Public fState As MFS
    Public wID As UInteger
    Public hSubMenu As IntPtr
    Public hbmpChecked As IntPtr
    Public hbmpUnchecked As IntPtr
    Public dwItemData As UIntPtr
    Public dwTypeData As String
    Public cch As UInteger
    Public hbmpItem As IntPtr
End Structure

<StructLayout(LayoutKind.Sequential)> _
Public Structure CMINVOKECOMMANDINFO
    Public cbSize As UInteger
    Public fMask As UInteger
    Public hwnd As IntPtr
    Public Verb As IntPtr
    Public Parameters As IntPtr
    Public Directory As IntPtr
    Public nShow As Integer
    Public dwHotKey As UInteger
    Public hIcon As IntPtr
End Structure

''' <summary>
''' The first nine fields repeat CMINVOKECOMMANDINFO, so a reader can use the shared prefix and
''' check cbSize before touching the Unicode fields.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure CMINVOKECOMMANDINFOEX
    Public cbSize As UInteger
    Public fMask As UInteger
    Public hwnd As IntPtr
    Public Verb As IntPtr
    Public Parameters As IntPtr
    Public Directory As IntPtr
    Public nShow As Integer
    Public dwHotKey As UInteger
    Public hIcon As IntPtr
    Public Title As IntPtr
    ''' <summary>
    ''' Read instead of Verb when fMask has CMIC_MASK_UNICODE, as the EX-structure test checks.
    ''' </summary>
    Public VerbW As IntPtr
    Public ParametersW As IntPtr
    Public DirectoryW As IntPtr
    Public TitleW As IntPtr
    Public ptInvokeX As Integer
    Public ptInvokeY As Integer
End Structure
