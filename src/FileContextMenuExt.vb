' Adds a cascading submenu to the Windows Explorer context menu for files and folders and hands
' the chosen command to a separate executable. The shell first calls Initialize, which reads the
' CF_HDROP file list into selectedFiles. QueryContextMenu then loads translated labels, checks the
' selection (how many files and folders, and whether every file has a listed archive extension)
' and builds nested popup menus whose command IDs are fixed offsets from idCmdFirst. When an item
' is picked, InvokeCommand stores its offset, and OnVerbDisplayFileName writes the selected paths
' plus that offset to a timestamped text file and starts the executable beside this assembly with
' that file's path. Register and Unregister attach the handler to all files and to directories at
' COM registration time.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Reflection

''' <summary>
''' The fixed GUID is the CLSID the shell uses to create this handler; with ClassInterfaceType.None
''' only the implemented IShellExtInit and IContextMenu interfaces are exposed, so the shell reaches
''' every member below through those two.
''' </summary>
<Guid("1E25BCD5-F299-496A-911D-51FB901F7F40"), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True)> _
Public Class FileContextMenuExt
    Implements IShellExtInit
    Implements IContextMenu

    ' Selected files
    Private selectedFiles As System.Collections.Specialized.StringCollection
    ' Archive file extensions
    Private ArcFormat As System.Collections.Specialized.StringCollection

    ' The name of the menu item as it will appear in the context menu.
    Private menuText As String = "Bitser"

    ' The language-independent name of the command.  This can be specified
    ' by the handler.  Providing this allows an application to programmatically
    ' find this command using the application's IContextMenu object.
    ' This name MUST be ANSI and must not contain spaces.
    Private verb As String = "vbdisplay"

    ' The language-independent name of the command specified above, but 
    ' as a Unicode string.
    Private verbCanonicalName As String = "Bitser"

    ' The Help text for the menu item.  This text will appear in Windows
    ' Explorer's status bar when the menu item is selected.
    Private verbHelpText As String = "Bitser functions"

    'store ID of menu item added to contextual menu
    Private IDM_DISPLAY As UInt32 = 0

    'store ID of menu item clicked by user
    Private intIDMenuItemSelected As Integer

    'store language strings
    Private lstLanguage As New List(Of String)


    ' Method invoked when user clicks in FileExplorerContextMenu
    Private Sub OnVerbDisplayFileName(ByVal hWnd As IntPtr)
        ' Any exception from writing the list or starting the process is swallowed here, so a
        ' failed launch never surfaces as an error to the shell process hosting this handler.
        Try
            ' The timestamp format yields sixteen digits ending in hundredths of a second, so two
            ' invocations only share a file name if they fall within the same hundredth of a
            ' second.
            Dim SelItemsFilePath As String = _
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & _
                "\Bitser\Working\SelectedItems-" & DateTime.Now.ToString("yyyyMMddHHmmssff") & ".txt"

            ' The list must be written before the executable starts, because the process receives
            ' only this file's path and nothing else about the selection or the chosen command.
            CreateSelectedFilesTextFile(SelItemsFilePath)

            'set application path
            Dim myAppPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\Bitser.exe"

            ' The executable is looked up in the folder holding this assembly; if it is absent,
            ' the click does nothing.
            If File.Exists(myAppPath) Then
                ' The whole argument is wrapped in double quotes so a list path containing spaces
                ' arrives as one argument, with a fixed marker placed in front of the path.
                Process.Start(myAppPath, _
                    """" & "from-contextmenu-" & SelItemsFilePath & """")
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes one selected path per line in the order Initialize collected them, then a final line
    ''' with the menu offset from InvokeCommand; for two files and offset 21 the file has three
    ''' lines: path one, path two, then 21.
    ''' </summary>
    Private Sub CreateSelectedFilesTextFile(strDestFullPath As String)
        Dim swTextFile As StreamWriter = Nothing
        Try
            ' The inner Try swallows any I/O error, while the outer Finally disposes the writer if
            ' the error struck before it was closed.
            Try
                swTextFile = File.CreateText(strDestFullPath)

                For intCounter As Integer = 0 To selectedFiles.Count - 1
                    swTextFile.WriteLine(selectedFiles(intCounter))
                Next

                ' Writing the offset after every path keeps the final line as the command offset
                ' and every earlier line as a path.
                swTextFile.WriteLine(intIDMenuItemSelected)
                swTextFile.Close()
                ' Clearing the reference after Close lets the Finally block skip a second disposal
                ' on the success path.
                swTextFile = Nothing

            Catch ex As Exception

            End Try
        Finally
            If swTextFile IsNot Nothing Then
                swTextFile.Dispose()
            End If
        End Try
    End Sub

#Region "Register-/UnregisterShellExtContextMenuHandler"

    ' The Register and Unregister methods are called when this assembly
    ' is registered or unregistered with regasm. They register this class
    ' as a Shell context-menu handler for all files and for directories.
    <ComRegisterFunction()> _
    Public Shared Sub Register(ByVal t As Type)
        Try

            ' The asterisk key applies the handler to files of every type.
            ShellExtReg.RegisterShellExtContextMenuHandler( _
                t, _
                "*", _
                "BitserShellExt.FileContextMenuExt")

            ' A second registration under the Directory key makes the menu appear for folders too,
            ' which QueryContextMenu counts separately from files.
            ShellExtReg.RegisterShellExtContextMenuHandler( _
                    t, _
                    "Directory", _
                    "BitserShellExt.FileContextMenuExt")
        Catch ex As Exception
            ' Rethrowing lets the registration tool report the failure.
            Throw
        End Try
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unregister(t As Type)
        Try
            ' Removes both keys added by Register, in the same order.
            ShellExtReg.UnregisterShellExtContextMenuHandler(t, "*")
            ShellExtReg.UnregisterShellExtContextMenuHandler(t, "Directory")
        Catch ex As Exception
            ' The message goes to the console before rethrowing so a command-line registration run
            ' shows the cause.
            Console.WriteLine(ex.Message)
            Throw
        End Try
    End Sub

#End Region

    ' Initialize the context menu handler
    ' Allows Shell to initialize a context menu extension
    ' Any items in the data object are passed for the extension's use
    ' Initialize can be called more than once
#Region "IShellExtInit implementation"
    ''' <summary>
    ''' The shell calls this before QueryContextMenu with a data object describing the selection;
    ''' each successful call replaces selectedFiles, so only the latest selection is kept.
    ''' </summary>
    Public Sub Initialize(pidlFolder As IntPtr, _
                            pDataObj As IntPtr, _
                            hKeyProgID As IntPtr) Implements IShellExtInit.Initialize
        ' A null data object is rejected with an argument error and no selection is stored.
        If pDataObj = IntPtr.Zero Then
            Throw New ArgumentException()
        End If

        Dim dataObject As System.Runtime.InteropServices.ComTypes.IDataObject
        ' The format asks for the CF_HDROP file list for the whole content (lindex -1) delivered
        ' as a global memory handle, the form DragQueryFile reads.
        Dim fmt As New System.Runtime.InteropServices.ComTypes.FORMATETC()
        fmt.cfFormat = CShort(WinConstants.CF_HDROP)
        fmt.ptd = IntPtr.Zero
        fmt.dwAspect = System.Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fmt.lindex = -1
        fmt.tymed = System.Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL

        Dim stg As New System.Runtime.InteropServices.ComTypes.STGMEDIUM()

        ' Wraps the raw IUnknown pointer in a runtime callable wrapper so GetData can be called
        ' through the managed IDataObject interface.
        dataObject = DirectCast(Marshal.GetObjectForIUnknown(pDataObj), System.Runtime.InteropServices.ComTypes.IDataObject)
        ' GetData runs before the Try, so if it throws there is no storage medium to release.
        dataObject.GetData(fmt, stg)

        Try
            ' Get a pointer to the actual data.
            Dim pDropFiles As IntPtr = stg.unionmember

            ' Make sure it returned a valid pointer.
            If pDropFiles = IntPtr.Zero Then
                ' An empty handle is treated as a bad argument; the Finally block still releases
                ' the medium.
                Throw New ArgumentException()
            End If

            ' Determine how many files are involved in this operation.
            Dim nFiles As UInteger = _
                NativeMethods.DragQueryFile(pDropFiles, UInteger.MaxValue, Nothing, 0)

            Dim intIdx As UInteger
            ' DragQueryFile with index UInteger.MaxValue (0xFFFFFFFF) returned the number of
            ' dropped items rather than a name; only a positive count reads names, and a zero
            ' count fails with E_FAIL below.
            If nFiles > 0 Then
                ' A new collection is created on each successful call, replacing any earlier
                ' selection.
                selectedFiles = New System.Collections.Specialized.StringCollection
                ' Get the names of the selected files.
                Dim fileName As New StringBuilder(260)
                For intIdx = 0 To nFiles - 1
                    ' DragQueryFile returns the number of characters copied, so a zero result
                    ' skips that index instead of adding an empty name; the same 260-character
                    ' buffer is reused for every index.
                    If 0 <> NativeMethods.DragQueryFile(pDropFiles, intIdx, fileName, fileName.Capacity) Then
                        selectedFiles.Add(fileName.ToString)
                    End If
                Next

                ' Failing with E_FAIL when no name could be read reports the error to the shell
                ' rather than leaving an empty selection for QueryContextMenu, which indexes
                ' selectedFiles(0).
                If selectedFiles.Count = 0 Then
                    Marshal.ThrowExceptionForHR(WinConstants.E_FAIL)
                End If
            Else
                Marshal.ThrowExceptionForHR(WinConstants.E_FAIL)
            End If
        Finally
            ' ReleaseStgMedium frees the global memory GetData handed over, on both the success
            ' and the failure paths.
            NativeMethods.ReleaseStgMedium(stg)
        End Try

    End Sub
#End Region

#Region "IContextMenu implementation"

    ' Adds commands to a shortcut menu
    Public Function QueryContextMenu(hMenu As IntPtr, _
                                    iMenu As UInteger, _
                                    idCmdFirst As UInteger, _
                                    idCmdLast As UInteger, _
                                    uFlags As UInteger) As Integer _
                                    Implements IContextMenu.QueryContextMenu

        ' If the flags include CMF_DEFAULTONLY then we shouldn't do anything.
        If (WinConstants.CMF_DEFAULTONLY And uFlags) <> 0 Then
            ' Returning a success code of 0 tells the shell that no command IDs were used, since
            ' nothing is added for a default-only query.
            Return WinError.MAKE_HRESULT(WinError.SEVERITY_SUCCESS, WinError.FACILITY_NULL, _
                    WinError.NOERROR)
        End If

        'get language strings from Resources\Translations\<file>.txt
        Dim objReader As StreamReader = Nothing
        Try
            Dim strValue As String
            ' Only the first line of the shared settings file is read; it names the translation
            ' file, for example en.txt, which GetLangStrings opens from the translations folder
            ' beside this assembly.
            Dim strSettingsFile As String = _
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & _
                "\Bitser\Data\settings.txt"
            objReader = New StreamReader(strSettingsFile)
            strValue = objReader.ReadLine()
            GetLangStrings(strValue)
            objReader.Close()
            objReader = Nothing
        Catch ex As Exception
            ' Any failure opening or reading the settings falls back to en.txt; GetLangStrings
            ' itself never throws, so a missing translation file just leaves labels shown as
            ' placeholders such as <6610>.
            GetLangStrings("en.txt")
        Finally
            If objReader IsNot Nothing Then
                objReader.Dispose()
            End If
        End Try


        ' Each label comes from GetMsg by numeric key, so changing a key here changes which
        ' translated line appears.
        Dim strPSMsg, strBitserData, strArchive, strExtract As String
        strPSMsg = GetMsg("6610") 'Preserve the original


        'get text for commands marked by "6", 6 means context menu
        strBitserData = GetMsg("6600") 'Bitser DATA
        strArchive = GetMsg("6540") 'Archive
        strExtract = GetMsg("6550") 'Extract


        'assign main menu item Id
        Dim IDMenuIDBase As UInt32 = idCmdFirst

        'create bitser main popup menu
        Dim popupMenu As IntPtr = NativeMethods.CreatePopupMenu()

        ' Every command ID below is idCmdFirst plus a fixed offset from 0 to 23; InvokeCommand
        ' receives that offset back and passes it to the executable, so these offsets must stay
        ' stable. The hash submenu uses offset 20 for its first entry and 21 to 23 for MD5, SHA-1
        ' and SHA-256.
        If Not NativeMethods.InsertMenuItem(popupMenu, 0, True, _
                                         miBitser(IDMenuIDBase + 20, _
                                                  MFS.MFS_ENABLED, _
                                                  IntPtr.Zero, _
                                                  GetMsg("6590"))) Then
            ' The method stops at the first failed insertion and returns the last Win32 error as
            ' an HRESULT; items already inserted are not removed.
            Return Marshal.GetHRForLastWin32Error()
        End If

        'message digest sub menus
        If Not NativeMethods.InsertMenuItem(popupMenu, 1, True, _
                                            miBitser(IDMenuIDBase + 21, _
                                                     MFS.MFS_ENABLED, _
                                                     IntPtr.Zero, _
                                                     strBitserData & " MD5")) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        If Not NativeMethods.InsertMenuItem(popupMenu, 2, True, _
                                           miBitser(IDMenuIDBase + 22, _
                                                    MFS.MFS_ENABLED, _
                                                    IntPtr.Zero, _
                                                    strBitserData & " SHA-1")) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        If Not NativeMethods.InsertMenuItem(popupMenu, 3, True, _
                                           miBitser(IDMenuIDBase + 23, _
                                                    MFS.MFS_ENABLED, _
                                                    IntPtr.Zero, _
                                                    strBitserData & " SHA-256")) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        'separator for the popupmenu
        Dim miSeparator As New MENUITEMINFO
        ' A separator needs only size, mask and type; this one structure is inserted at positions
        ' 3, 8 and 12 of the archive submenu.
        miSeparator.cbSize = CType(Marshal.SizeOf(miSeparator), _
                                UInteger)
        miSeparator.fMask = MIIM.MIIM_TYPE
        miSeparator.fType = MFT.MFT_SEPARATOR

        'find out whether multiple files are selected
        Dim intIdx, intDircount, intFileCount As Integer
        Dim bolMultipleFiles, bolArchiveList As Boolean

        ' selectedFiles.Count - 1 is above 0 only for two or more items, so a single file or
        ' folder counts as a single selection.
        intIdx = selectedFiles.Count - 1
        If intIdx > 0 Then
            bolMultipleFiles = True
        End If

        ' bolArchiveList starts True and is cleared by the first folder or the first file whose
        ' extension is not listed; for a.zip and b.RAR it stays True, for a.zip and notes.txt it
        ' becomes False.
        bolArchiveList = True
        intDircount = 0
        intFileCount = 0
        ' ArcFormat is rebuilt here because the loop below looks up extensions in it.
        SetArcFormats()

        For intIdx = 0 To selectedFiles.Count - 1
            'check if selected item is directory
            If Directory.Exists(selectedFiles(intIdx)) Then
                ' Folders and files are counted separately; the counts decide below whether the
                ' hash submenu, the folder command and the single-folder command appear.
                intDircount += 1
                bolArchiveList = False
            Else
                intFileCount += 1
                If bolArchiveList = True Then
                    ' The lowercased extension must match a listed entry exactly, so x.tar.gz
                    ' matches through .gz, while a file with no extension gives an empty string
                    ' that never matches.
                    If ArcFormat.IndexOf(Path.GetExtension(selectedFiles(intIdx)).ToLower) = -1 Then
                        bolArchiveList = False
                    End If
                End If

            End If
        Next

        'popup for archive menu
        Dim archivePopupMenu = NativeMethods.CreatePopupMenu()

        ' The extract entries and their options submenu appear only when every selected item is a
        ' file with a listed extension.
        If bolArchiveList = True Then
            Dim ArchiveOptionsMenu As IntPtr
            ' This options submenu carries offsets 1 and 2 and hangs from the third extract entry
            ' of whichever branch runs below.
            ArchiveOptionsMenu = NativeMethods.CreatePopupMenu()
            If Not NativeMethods.InsertMenuItem(ArchiveOptionsMenu, 0, True, _
                                 miBitser(IDMenuIDBase + 1, _
                                          MFS.MFS_ENABLED, _
                                          IntPtr.Zero, _
                                          strPSMsg)) Then
                Return Marshal.GetHRForLastWin32Error()
            End If
            ' The second option places the Archive label between backslashes after the preserve
            ' text.
            If Not NativeMethods.InsertMenuItem(ArchiveOptionsMenu, 1, True, _
                           miBitser(IDMenuIDBase + 2, _
                                    MFS.MFS_ENABLED, _
                                    IntPtr.Zero, _
                                    strPSMsg & " + \" & strArchive & "\")) Then
                Return Marshal.GetHRForLastWin32Error()
            End If


            ' With several archives the extract entries use offsets 3 to 5, with one archive 6 to
            ' 8, so the offset alone tells the two cases apart.
            If bolMultipleFiles = True Then
                Dim ExtractToPath As String = GetMsg("6530")
                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 0, True, _
                                            miBitser(IDMenuIDBase + 3, _
                                                     MFS.MFS_ENABLED, _
                                                     IntPtr.Zero, _
                                                     ExtractToPath)) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If

                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 1, True, _
                                            miBitser(IDMenuIDBase + 4, _
                                                     MFS.MFS_ENABLED, _
                                                     IntPtr.Zero, _
                                                     ExtractToPath & " + \ " & strArchive & "\")) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If

                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 2, True, _
                                            miBitser(IDMenuIDBase + 5, _
                                                     MFS.MFS_ENABLED, _
                                                     ArchiveOptionsMenu, _
                                                    GetMsg("6531") & "...")) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If
            Else
                Dim ExtractToPath As String = GetMsg("6510")
                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 0, True, _
                                            miBitser(IDMenuIDBase + 6, _
                                                     MFS.MFS_ENABLED, _
                                                     IntPtr.Zero, _
                                                     ExtractToPath)) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If

                ' For one archive the label adds the file name without its extension, e.g. backup
                ' for C:\data\backup.zip.
                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 1, True, _
                                            miBitser(IDMenuIDBase + 7, _
                                                     MFS.MFS_ENABLED, _
                                                     IntPtr.Zero, _
                                                     ExtractToPath & " + \ " & _
                                                     Path.GetFileNameWithoutExtension(selectedFiles(0)) & _
                                                     " \")) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If

                If Not NativeMethods.InsertMenuItem(archivePopupMenu, 2, True, _
                                            miBitser(IDMenuIDBase + 8, _
                                                     MFS.MFS_ENABLED, _
                                                     ArchiveOptionsMenu, _
                                                     GetMsg("6520") & "...")) Then
                    Return Marshal.GetHRForLastWin32Error()
                End If
            End If



            ' This separator closes the extract block and, like the extract entries, is added only
            ' for an all-archive selection.
            If Not NativeMethods.InsertMenuItem(archivePopupMenu, 3, True, miSeparator) Then
                Return Marshal.GetHRForLastWin32Error()
            End If

        End If

        ' The ZIP and 7z entries (offsets 9 and 10) show the file name GetArchiveDestFilePathFull
        ' proposes, already given a numeric suffix if that name exists, e.g. report-1.zip when
        ' report.zip is taken.
        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 4, True, _
                                        miBitser(IDMenuIDBase + 9, _
                                                  MFS.MFS_ENABLED, _
                                                  IntPtr.Zero, _
                                                  strExtract & " " & _
                                                  Path.GetFileName(GetArchiveDestFilePathFull(".zip")))) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 5, True, _
                                        miBitser(IDMenuIDBase + 10, _
                                                  MFS.MFS_ENABLED, _
                                                  IntPtr.Zero, _
                                                  strExtract & " " & _
                                                  Path.GetFileName(GetArchiveDestFilePathFull(".7z")))) Then
            Return Marshal.GetHRForLastWin32Error()
        End If
        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 6, True, _
                                        miBitser(IDMenuIDBase + 11, _
                                                  MFS.MFS_ENABLED, _
                                                  IntPtr.Zero, _
                                                  GetMsg("6560"))) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        ' The format submenu with offsets 12 to 14 exists only for multiple selections and hangs
        ' from the archive submenu entry at offset 15.
        If bolMultipleFiles = True Then
            Dim zippopupMenu = NativeMethods.CreatePopupMenu()

            If Not NativeMethods.InsertMenuItem(zippopupMenu, 0, True, _
                                                  miBitser(IDMenuIDBase + 12, _
                                                           MFS.MFS_ENABLED, _
                                                           IntPtr.Zero, _
                                                           "Zip")) Then
                Return Marshal.GetHRForLastWin32Error()
            End If

            If Not NativeMethods.InsertMenuItem(zippopupMenu, 1, True, _
                                                  miBitser(IDMenuIDBase + 13, _
                                                           MFS.MFS_ENABLED, _
                                                           IntPtr.Zero, _
                                                           "7z")) Then
                Return Marshal.GetHRForLastWin32Error()
            End If
            If Not NativeMethods.InsertMenuItem(zippopupMenu, 2, True, _
                                                  miBitser(IDMenuIDBase + 14, _
                                                           MFS.MFS_ENABLED, _
                                                           IntPtr.Zero, _
                                                           GetMsg("6580"))) Then
                Return Marshal.GetHRForLastWin32Error()
            End If

            If Not NativeMethods.InsertMenuItem(archivePopupMenu, 7, True, _
                                             miBitser(IDMenuIDBase + 15, _
                                                      MFS.MFS_ENABLED, _
                                                      zippopupMenu, _
                                                      GetMsg("6570"))) Then
                Return Marshal.GetHRForLastWin32Error()
            End If
        End If

        ' This separator is always added, ending the archive section before the file and folder
        ' commands.
        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 8, True, miSeparator) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        ' The hash submenu built first (offsets 20 to 23) is attached at offset 16 only when at
        ' least one plain file is selected.
        If intFileCount > 0 Then
            If Not NativeMethods.InsertMenuItem(archivePopupMenu, 9, True, _
                                                    miBitser(IDMenuIDBase + 16, _
                                                            MFS.MFS_ENABLED, _
                                                            popupMenu, _
                                                            GetMsg("8050"))) Then
                Return Marshal.GetHRForLastWin32Error()
            End If
        End If

        ' Offset 17 appears whenever at least one folder is selected.
        If intDircount > 0 Then
            If Not NativeMethods.InsertMenuItem(archivePopupMenu, 10, True, _
                                         miBitser(IDMenuIDBase + 17, _
                                                MFS.MFS_ENABLED, _
                                                IntPtr.Zero, _
                                                GetMsg("6710"))) Then
                Return Marshal.GetHRForLastWin32Error()
            End If
        End If

        ' Offset 18 appears only when the selection is exactly one folder and no files.
        If intDircount = 1 And intFileCount = 0 Then
            If Not NativeMethods.InsertMenuItem(archivePopupMenu, 11, True, _
                                         miBitser(IDMenuIDBase + 18, _
                                                MFS.MFS_ENABLED, _
                                                IntPtr.Zero, _
                                                GetMsg("6680"))) Then
                Return Marshal.GetHRForLastWin32Error()
            End If

        End If

        ' A final separator always precedes the last entry.
        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 12, True, miSeparator) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        ' The last entry, offset 19, is always present.
        If Not NativeMethods.InsertMenuItem(archivePopupMenu, 13, True, _
                                        miBitser(IDMenuIDBase + 19, _
                                                 MFS.MFS_ENABLED, _
                                                 IntPtr.Zero, _
                                                 GetMsg("1570") & " Bitser")) Then
            Return Marshal.GetHRForLastWin32Error()
        End If

        ' The whole tree hangs from one item inserted into the shell's menu at position iMenu with
        ' command ID idCmdFirst itself (offset 0); the success value returned afterwards carries
        ' 27 in its code field, which the shell reads as the span of IDs used from idCmdFirst and
        ' which covers offsets 0 to 23.
        If Not NativeMethods.InsertMenuItem(hMenu, iMenu, True, _
                                        miBitser(IDMenuIDBase, _
                                                 MFS.MFS_ENABLED, _
                                                 archivePopupMenu, _
                                                 "Bitser")) Then
            Return Marshal.GetHRForLastWin32Error()
        End If




        ' The return value indicates that we successfully added the context 
        ' menu items.
        Return WinError.MAKE_HRESULT(WinError.SEVERITY_SUCCESS, _
                                        WinError.FACILITY_NULL, _
                                        27)

    End Function

    ''' <summary>
    ''' Builds one string menu item: the mask always selects state, ID and type, and adds
    ''' MIIM_SUBMENU with hSubMenu only when a submenu handle is passed, so IntPtr.Zero means a
    ''' plain command.
    ''' </summary>
    Private Function miBitser(uintWID As UInt32, _
                    fState As MFS, _
                    ptrSubmenu As IntPtr, _
                    strText As String) As MENUITEMINFO

        miBitser = New MENUITEMINFO
        ' cbSize must hold the structure's marshaled size so the menu API knows which fields are
        ' present.
        miBitser.cbSize = CType(Marshal.SizeOf(miBitser), UInteger)
        If ptrSubmenu = IntPtr.Zero Then
            miBitser.fMask = MIIM.MIIM_STATE Or MIIM.MIIM_ID Or _
                            MIIM.MIIM_TYPE
        Else
            miBitser.fMask = MIIM.MIIM_STATE Or MIIM.MIIM_ID Or _
                             MIIM.MIIM_SUBMENU Or _
                            MIIM.MIIM_TYPE
            miBitser.hSubMenu = ptrSubmenu
        End If

        miBitser.wID = uintWID
        miBitser.fType = MFT.MFT_STRING
        ' With MFT_STRING, dwTypeData is marshaled as the item's label text.
        miBitser.dwTypeData = strText
        miBitser.fState = fState

        Return miBitser
    End Function

    ' CMINVOKECOMMANDINFO structure.
    Public Sub InvokeCommand(pici As IntPtr) _
                                 Implements IContextMenu.InvokeCommand
        ' fExBuffer records whether the extended Unicode form of the structure was supplied.
        Dim fExBuffer As Boolean = False
        ' pici is a pointer to a CMINVOKECOMMANDINFO structure (or 
        ' CMINVOKECOMMANDINFOEX).
        Dim ici As CMINVOKECOMMANDINFO = _
            CType(Marshal.PtrToStructure(pici, _
                      GetType(CMINVOKECOMMANDINFO)), _
                  CMINVOKECOMMANDINFO)

        Dim ici2 As New CMINVOKECOMMANDINFOEX()
        ' For those structures which are large enough, look to see if 
        ' unicode information is available.
        If ici.cbSize = Marshal.SizeOf(GetType(CMINVOKECOMMANDINFOEX)) AndAlso _
            (ici.fMask And WinConstants.CMIC_MASK_UNICODE) <> 0 Then
            ' Only a structure whose cbSize equals the extended size and which sets
            ' CMIC_MASK_UNICODE is reread as CMINVOKECOMMANDINFOEX; otherwise the ANSI fields are
            ' used.
            fExBuffer = True
            ici2 = CType(Marshal.PtrToStructure(pici, GetType(CMINVOKECOMMANDINFOEX)), _
                CMINVOKECOMMANDINFOEX)
        End If

        ' A verb with a nonzero high word is a pointer to a string; a high word of zero means the
        ' low word holds a menu offset, so Verb 0x00000015 is offset 21, the entry labelled with
        ' MD5.
        If Not fExBuffer AndAlso NativeMethods.HighWord(ici.Verb.ToInt32) <> _
                0 Then
            ' Only the verb field's value is accepted by name; any other string fails with E_FAIL.
            If Marshal.PtrToStringAnsi(ici.Verb) = verb Then
                OnVerbDisplayFileName(ici.hwnd)
            Else
                ' If lpcmi->lpVerb really points to a string, 
                ' Marshal.PtrToStringAnsi() is used to return a string.
                Marshal.ThrowExceptionForHR(WinConstants.E_FAIL)

            End If
        ElseIf fExBuffer AndAlso NativeMethods.HighWord(ici2.VerbW.ToInt32) <> 0 Then
            ' The Unicode verb is compared with the same verb field used for the ANSI case.
            If Marshal.PtrToStringUni(ici2.VerbW) = verb Then
                OnVerbDisplayFileName(ici.hwnd)
            Else
                ' If pici->lpVerb really points to a string, 
                ' Marshal.PtrToStringUni() is used to return a string.
                Marshal.ThrowExceptionForHR(WinConstants.E_FAIL)
            End If

        Else
            ' The low word is the offset from idCmdFirst assigned in QueryContextMenu, not an
            ' absolute ID, and it is stored as is for the last line of the list file.
            intIDMenuItemSelected = NativeMethods.LowWord(ici.Verb.ToInt32)

            Select Case intIDMenuItemSelected
                ' Every offset up to 27 takes the same path; the only difference between commands
                ' is the stored offset written into the list file.
                Case Is <= 27
                    OnVerbDisplayFileName(ici.hwnd)
                Case Else
                    ' Larger offsets do not belong to this handler and fail with E_FAIL.
                    Marshal.ThrowExceptionForHR(WinConstants.E_FAIL)
            End Select
        End If

    End Sub

    ' Gets information about a shortcut menu command, 
    ' including the help string and the language-independent, 
    ' or canonical, name for the command.
    Public Sub GetCommandString(idCmd As UIntPtr, _
                                    uFlags As UInteger, _
                                    pReserved As IntPtr, _
                                    pszName As StringBuilder, _
                                    cchMax As UInteger) _
                                    Implements IContextMenu.GetCommandString
        ' Make sure that the correct menu item is being referenced.
        If idCmd.ToUInt32 <> IDM_DISPLAY Then
            ' Only offset 0, the top-level item, gets a canonical name or help text; for every
            ' other offset the buffer is left untouched.
            Return
        End If


        ' Only the Unicode requests are answered; any other flag value, ANSI requests included,
        ' falls through with no effect.
        Select Case uFlags
            Case WinConstants.GCS_VERBW
                ' Need to check length of string to be copied to buffer.
                ' as well as the explorer requested buffer size.
                If verbCanonicalName.Length > cchMax - 1 Then
                    ' cchMax counts characters including the terminator, so the text may be at
                    ' most cchMax - 1 long; the six-character canonical name needs cchMax of 7 or
                    ' more. A shorter buffer raises HRESULT 0x8007007A, the Win32
                    ' insufficient-buffer error.
                    Marshal.ThrowExceptionForHR(&H8007007A)
                Else
                    ' Clearing before Append keeps any text already in the caller's buffer from
                    ' prefixing the name.
                    pszName.Clear()
                    pszName.Append(verbCanonicalName)
                End If

            Case WinConstants.GCS_HELPTEXTW
                ' Need to check length of string to be copies and the 
                ' desired buffer size.
                ' Only useful if a help string is being provided.
                If verbHelpText.Length > cchMax - 1 Then
                    ' The same size rule applies to the help text, which needs cchMax greater than
                    ' its length.
                    Marshal.ThrowExceptionForHR(&H8007007A)
                Else
                    pszName.Clear()
                    pszName.Append(verbHelpText)
                End If
        End Select


    End Sub

#End Region

    ''' <summary>
    ''' Loads key=value lines from a translation file beside this assembly into lstLanguage as
    ''' alternating key and value entries after a leading &lt;?&gt; entry; returns True on success
    ''' and False on any error without throwing.
    ''' </summary>
    Friend Function GetLangStrings(strLanguageFile As String) As Boolean
        Dim swLanguageStrings As StreamReader = Nothing
        Try
            Try
                Dim arrStrLine As String()
                Dim strLine As String
                Dim strAppPath As String
                ' Entries are only appended, never replaced; GetMsg relies on each key sitting
                ' directly before its value.
                lstLanguage.Add("<?>")

                'set application path
                strAppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                'open translation text file
                swLanguageStrings = New StreamReader(strAppPath & _
                                         "\Resources\Translations\" & strLanguageFile)

                While swLanguageStrings.EndOfStream = False
                    strLine = swLanguageStrings.ReadLine()
                    ' Lines that split into anything other than exactly two parts are skipped, so
                    ' blank lines, lines without an equals sign and values holding a further
                    ' equals sign are ignored; 6540=Archive adds 6540 and then Archive.
                    arrStrLine = strLine.Split(New [Char]() {"="c})
                    If arrStrLine.Length = 2 Then
                        lstLanguage.AddRange(arrStrLine)
                    End If
                End While

                ' Setting the reader to Nothing after Close stops the Finally block from disposing
                ' it again.
                swLanguageStrings.Close()
                swLanguageStrings = Nothing
                Return True
            Catch ex As Exception
                ' Errors are reported only through the False result; lstLanguage keeps the <?>
                ' entry and any pairs read before the failure.
                Return False
            End Try
        Finally
            If swLanguageStrings IsNot Nothing Then
                swLanguageStrings.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks a key up in lstLanguage and returns the entry after it: with {&lt;?&gt;, 6540,
    ''' Archive}, GetMsg("6540") finds index 1 and returns index 2, Archive, while an unknown key
    ''' such as 9999 returns &lt;9999&gt;.
    ''' </summary>
    Friend Function GetMsg(strLangIdx As String) As String
        Dim intLangIdx As Integer
        intLangIdx = lstLanguage.IndexOf(strLangIdx)
        If intLangIdx <> -1 Then
            Return lstLanguage(intLangIdx + 1)
        Else
            Return "<" & strLangIdx & ">"
        End If
    End Function

    ''' <summary>
    ''' Proposes the archive path shown in the menu labels; any exception, such as an empty
    ''' selection making selectedFiles(0) fail, yields an empty string.
    ''' </summary>
    Friend Function GetArchiveDestFilePathFull(strExt As String) As String
        Try

            Dim strDestPath, strSrcFilePath, strSrcParentPath As String
            Dim strSrcFilePathArr() As String
            Dim strSrcFileNameNoExt, strDrive As String
            Dim strSrcFilePathArrNoDrive() As String

            ' One item: the archive takes that item's name without extension and sits in its
            ' parent folder.
            If selectedFiles.Count <= 1 Then
                strSrcFilePath = selectedFiles(0)

                strSrcParentPath = Path.GetDirectoryName(strSrcFilePath)
                strSrcFileNameNoExt = Path.GetFileNameWithoutExtension(strSrcFilePath)

                strSrcFilePathArr = strSrcFilePath.Split(Path.DirectorySeparatorChar)

                ' Two parts after splitting on the separator means the item sits directly in a
                ' drive root, whose parent path already ends in a separator, so the drive part is
                ' joined directly: C:\report.pdf gives C:\report.zip, while C:\data\report.pdf
                ' gives C:\data\report.zip.
                If strSrcFilePathArr.Length = 2 Then
                    strDestPath = strSrcFilePathArr(0) & _
                        Path.DirectorySeparatorChar & _
                        strSrcFileNameNoExt & strExt
                Else
                    strDestPath = strSrcParentPath & _
                        Path.DirectorySeparatorChar & _
                        strSrcFileNameNoExt & strExt
                End If
            Else
                ' Several items: the name comes only from the first item's location, so the other
                ' selected items do not affect the proposal.
                strSrcFilePath = selectedFiles(0)
                strSrcParentPath = Path.GetDirectoryName(strSrcFilePath)
                ' Removing :\ from the root leaves the drive letter, e.g. C from C:\.
                strDrive = Path.GetPathRoot(strSrcFilePath).Replace(":\", Nothing)

                strSrcFilePathArrNoDrive = strSrcFilePath.Split(Path.DirectorySeparatorChar)

                ' With the first item at a drive root the name is Archive- plus the drive letter,
                ' e.g. C:\Archive-C.zip; otherwise it is the parent folder's own name, so
                ' C:\data\a.txt gives C:\data\data.zip.
                If strSrcFilePathArrNoDrive.Length = 2 Then
                    strDestPath = strSrcFilePathArrNoDrive(0) & _
                        "\Archive-" & strDrive & strExt
                Else
                    strDestPath = strSrcParentPath & _
                        Path.DirectorySeparatorChar & _
                        strSrcFilePathArrNoDrive(strSrcFilePathArrNoDrive.Length - 2) & strExt
                End If
            End If

            ' The proposal then gets a numeric suffix if needed so it names nothing that already
            ' exists.
            strDestPath = GetUniqueFullPathFromFullFilePath(strDestPath)
            Return strDestPath

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the given path if neither a file nor a folder has that name; otherwise it tries
    ''' name-1, name-2 and so on in the same folder with the same extension, e.g. C:\data\data.zip,
    ''' then C:\data\data-1.zip. Any exception returns the last path tried.
    ''' </summary>
    Friend Function GetUniqueFullPathFromFullFilePath(strFullFilePath As String) As String
        Try
            Dim intSeqNo As Integer = 1
            Dim strFileNameNoExt, CurrentPath, strExt As String

            strFileNameNoExt = Path.GetFileNameWithoutExtension(strFullFilePath)

            CurrentPath = Path.GetDirectoryName(strFullFilePath)
            ' GetDirectoryName of a file in a root already ends with a separator (C:\), so one is
            ' added only when missing.
            If CurrentPath.EndsWith(Path.DirectorySeparatorChar) = False Then
                CurrentPath = CurrentPath & Path.DirectorySeparatorChar
            End If

            strExt = Path.GetExtension(strFullFilePath)

            ' Folders are checked as well as files, so a folder with the archive's name also
            ' forces a suffix.
            Do While File.Exists(strFullFilePath) Or _
                  Directory.Exists(strFullFilePath)
                strFullFilePath = CurrentPath & _
                                    strFileNameNoExt & "-" & _
                                    intSeqNo.ToString & strExt
                intSeqNo += 1
            Loop
            Return strFullFilePath
        Catch ex As Exception
            Return strFullFilePath
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the list of lowercase, dot-prefixed extensions that QueryContextMenu treats as
    ''' archives; entries must stay lowercase because lookups lowercase the file's extension and
    ''' match exactly.
    ''' </summary>
    Friend Sub SetArcFormats()
        ArcFormat = New System.Collections.Specialized.StringCollection
        With ArcFormat
            .Add(".zip")
            .Add(".7z")
            .Add(".exe")
            .Add(".rar")
            .Add(".iso")
            .Add(".msi")
            .Add(".doc")
            .Add(".xls")
            .Add(".ppt")
            .Add(".tar")
            .Add(".gzip")
            .Add(".cab")
            .Add(".zipx")
            .Add(".z")
            .Add(".taz")
            .Add(".cpio")
            .Add(".rpm")
            .Add(".deb")
            .Add(".lzh")
            .Add(".lha")
            .Add(".001")
            .Add(".chm")
            .Add(".chw")
            .Add(".hxs")
            .Add(".bz2")
            .Add(".bzip2")
            .Add(".tbz2")
            .Add(".tbz")
            .Add(".wim")
            .Add(".swm")
            .Add(".dmg")
            .Add(".xar")
            .Add(".hfs")
            .Add(".gz")
            .Add(".tgz")
            .Add(".xz")
            .Add(".vhd")
            .Add(".mslz")
            .Add(".swf")
            .Add(".flv")
            .Add(".sfs")
            .Add(".bz")
            .Add(".cbz")
            .Add(".cbr")
            .Add(".arj")
        End With
    End Sub
End Class
