' The extension driven as Explorer drives it, through the example host's data object and menu
' reading. Tests that touch CommonApplicationData\Bitser must not overlap, so none run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit creates a new instance for every test, so folder, made and ext are fresh each time and
''' Dispose runs after each test.
''' </summary>
Public Class ExtensionTests
    Implements IDisposable

    Private Shared ReadOnly appData As String = _
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Bitser")
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly made As New List(Of String)
    Private ReadOnly ext As New FileContextMenuExt

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each dir As String In made
            Directory.Delete(dir, True)
        Next
    End Sub

    ' Creates dir, and removes it again when the test ends, with the parents that it needed.
    Private Sub MakeDirectory(dir As String)
        Dim top As String = Nothing
        Dim parent As String = dir
        While Not Directory.Exists(parent)
            top = parent
            parent = Path.GetDirectoryName(parent)
        End While
        Directory.CreateDirectory(dir)
        If top IsNot Nothing Then made.Add(top)
    End Sub

    ' Creates the named items in a temporary folder, a name ending in "/" as a folder.
    Private Function Items(ParamArray names As String()) As String()
        ' A second call in the same test finds folder existing and records nothing, so Dispose
        ' deletes it only once.
        MakeDirectory(folder)
        Dim paths As String() = names.Select(Function(n) Path.Combine(folder, n.TrimEnd("/"c))).ToArray()
        For i As Integer = 0 To names.Length - 1
            If names(i).EndsWith("/") Then Directory.CreateDirectory(paths(i)) Else File.WriteAllText(paths(i), "")
        Next
        Return paths
    End Function

    ' The extension's menu for the items, as the example host prints it.
    Private Function Menu(ParamArray names As String()) As List(Of String)
        Program.Initialize(ext, Items(names))
        Dim hMenu As IntPtr = NativeMethods.CreatePopupMenu()
        ' Every selection the tests build must produce the same 0x1B return, whichever entries end
        ' up shown.
        Assert.Equal(&H1B, ext.QueryContextMenu(hMenu, 0, Program.idCmdFirst, Program.idCmdLast, 0))
        Return Program.ReadMenu(hMenu)
    End Function

    ' Runs a click and returns the lines of the selection file that it wrote, then removes that.
    Private Function SelectionFile(click As Action) As String()
        ' The written file is found as the single file added during the click; Single fails if
        ' none or several appear.
        Dim working As String = Path.Combine(appData, "Working")
        MakeDirectory(working)
        Dim before As String() = Directory.GetFiles(working)
        click()
        Dim written As String = Directory.GetFiles(working).Except(before).Single()
        SelectionFile = File.ReadAllLines(written)
        File.Delete(written)
    End Function

    <Fact>
    Public Sub RegisterMakesExplorerFindTheHandlerAndUnregisterRemovesIt()
        Dim paths As String() = Items("a.txt", "d/")
        ' Remembers whether a handler was already registered, so Finally can restore the machine's
        ' registry state after Unregister.
        Dim wasRegistered As Boolean = Program.CreateHandler(paths(0)) IsNot Nothing
        Try
            FileContextMenuExt.Register(GetType(FileContextMenuExt))
            Assert.All(paths, Sub(p) Assert.IsType(Of FileContextMenuExt)(Program.CreateHandler(p)))
            FileContextMenuExt.Unregister(GetType(FileContextMenuExt))
            Assert.All(paths, Sub(p) Assert.Null(Program.CreateHandler(p)))
        Finally
            If wasRegistered Then FileContextMenuExt.Register(GetType(FileContextMenuExt))
        End Try
    End Sub

    <Fact>
    Public Sub MenuForAFile()
        ' Offsets are fixed per command rather than per position: entries hidden for a plain file
        ' leave gaps, such as 6 and 12, that other selections fill.
        Assert.Equal({"0 Bitser", "  9 Extract a.zip", "  10 Extract a.7z", "  11 Add to archive...", "  -", _
                      "  16 Hashes", "    20 All hashes", "    21 Bitser DATA MD5", "    22 Bitser DATA SHA-1", _
                      "    23 Bitser DATA SHA-256", "  -", "  19 Open Bitser"}, Menu("a.txt"))
    End Sub

    <Fact>
    Public Sub CommandStringsOfTheTopEntry()
        Assert.Equal("Bitser functions", Program.CommandString(ext, WinConstants.GCS_HELPTEXTW))
        Assert.Equal("Bitser", Program.CommandString(ext, WinConstants.GCS_VERBW))
    End Sub

    <Fact>
    Public Sub ClickWritesTheSelectionAndTheOffset()
        Dim paths As String() = Items("a.txt", "b.zip")
        Program.Initialize(ext, paths)
        Assert.Equal(paths.Concat({"9"}), SelectionFile(Sub() Program.Invoke(ext, "9")))
    End Sub

    <Fact>
    Public Sub ExtractEntriesOnlyWhenEveryItemIsAnArchive()
        ' x.ZIP shows that the archive check ignores the case of the extension.
        Assert.Contains("  6 Extract here", Menu("x.ZIP"))
        Assert.Contains("  3 Extract each archive here", Menu("y.zip", "z.7z"))
        Assert.DoesNotContain(Menu("y.zip", "a.txt"), Function(l) l.Contains("Extract each") OrElse l.Contains("Extract here"))
    End Sub

    <Fact>
    Public Sub SeveralItemsGetTheZipAnd7zSubmenuAndAnArchiveNamedAfterTheirFolder()
        Dim lines As List(Of String) = Menu("a.txt", "b.txt")
        Assert.Contains("    12 Zip", lines)
        ' With several items the proposed archive is named after their folder, not after the first
        ' item.
        Assert.Contains("  9 Extract " & Path.GetFileName(folder) & ".zip", lines)
        Assert.DoesNotContain("    12 Zip", Menu("a.txt"))
    End Sub

    <Fact>
    Public Sub FolderEntriesAndNoHashesWithoutAFile()
        Dim oneFolder As List(Of String) = Menu("d/")
        Assert.DoesNotContain("  16 Hashes", oneFolder)
        Assert.Contains("  17 Folder hashes", oneFolder)
        Assert.Contains("  18 Find duplicate files", oneFolder)
        ' Find duplicate files appears only when the selection is exactly one folder.
        Assert.DoesNotContain("  18 Find duplicate files", Menu("d/", "e/"))
    End Sub

    <Fact>
    Public Sub ArchiveNameIsMadeUniqueWhenTheFileExists()
        Items("a.zip")
        Assert.Contains("  9 Extract a-1.zip", Menu("a.txt"))
    End Sub

    <Fact>
    Public Sub DefaultOnlyAddsNothing()
        ' No Initialize precedes this call, so with CMF_DEFAULTONLY the handler returns 0 and
        ' inserts nothing without needing a selection.
        Dim hMenu As IntPtr = NativeMethods.CreatePopupMenu()
        Assert.Equal(0, ext.QueryContextMenu(hMenu, 0, Program.idCmdFirst, Program.idCmdLast, WinConstants.CMF_DEFAULTONLY))
        Assert.Empty(Program.ReadMenu(hMenu))
    End Sub

    <Fact>
    Public Sub SettingsNameTheTranslationAndMissingKeysComeBackAsKeys()
        Dim settings As String = Path.Combine(appData, "Data", "settings.txt")
        Dim translation As String = Path.Combine(Path.GetDirectoryName(GetType(FileContextMenuExt).Assembly.Location), _
                                                 "Resources", "Translations", "test.txt")
        Dim old As Byte() = If(File.Exists(settings), File.ReadAllBytes(settings), Nothing)
        MakeDirectory(Path.GetDirectoryName(settings))
        ' The settings file's first line names this translation file, which defines only key 6600,
        ' so the entry showing Daten uses that key.
        File.WriteAllText(translation, "6600=Daten" & vbLf)
        File.WriteAllText(settings, "test.txt" & vbLf)
        Try
            Dim lines As List(Of String) = Menu("a.txt")
            Assert.Contains("    21 Daten MD5", lines)
            ' Offset 19, which reads Open Bitser by default, shows its word as <1570> because that
            ' key is absent from the translation.
            Assert.Contains("  19 <1570> Bitser", lines)
        Finally
            File.Delete(translation)
            If old Is Nothing Then File.Delete(settings) Else File.WriteAllBytes(settings, old)
        End Try
    End Sub

    <Fact>
    Public Sub InitializeFailsWithoutItems()
        ' A null data object gives an ArgumentException, while a data object listing no paths
        ' gives a COMException with E_FAIL.
        Assert.Throws(Of ArgumentException)(Sub() ext.Initialize(IntPtr.Zero, IntPtr.Zero, IntPtr.Zero))
        Assert.Equal(WinConstants.E_FAIL, Assert.Throws(Of COMException)(Sub() Program.Initialize(ext, {})).HResult)
    End Sub

    <Fact>
    Public Sub ClickByVerbAndTheCommandsThatFail()
        Dim paths As String() = Items("a.txt")
        Program.Initialize(ext, paths)
        ' The verb vbdisplay selects offset 0; an unknown verb and offset 28 both fail with
        ' E_FAIL.
        Assert.Equal(paths.Concat({"0"}), SelectionFile(Sub() Program.Invoke(ext, "vbdisplay")))
        For Each command As String In {"other", "28"}
            Assert.Equal(WinConstants.E_FAIL, Assert.Throws(Of COMException)(Sub() Program.Invoke(ext, command)).HResult)
        Next
    End Sub

    <Fact>
    Public Sub ClickReadsTheUnicodeVerbOfTheExStructure()
        Dim paths As String() = Items("a.txt")
        Program.Initialize(ext, paths)
        Dim ici As New CMINVOKECOMMANDINFOEX
        ici.cbSize = CUInt(Marshal.SizeOf(ici))
        ici.fMask = WinConstants.CMIC_MASK_UNICODE
        ici.Verb = New IntPtr(28) ' fails if it is read instead of VerbW
        ici.VerbW = Marshal.StringToHGlobalUni("vbdisplay")
        Dim pici As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(ici))
        Try
            Marshal.StructureToPtr(ici, pici, False)
            Assert.Equal(paths.Concat({"0"}), SelectionFile(Sub() ext.InvokeCommand(pici)))
        Finally
            Marshal.FreeHGlobal(pici)
            Marshal.FreeHGlobal(ici.VerbW)
        End Try
    End Sub

    <Fact>
    Public Sub CommandStringNeedsRoomAndAnswersOnlyTheTopEntry()
        ' A five-character buffer is rejected with this HRESULT, and a request for offset 9 leaves
        ' the buffer's text untouched.
        Assert.Equal(&H8007007A, Assert.Throws(Of COMException)( _
            Function() Program.CommandString(ext, WinConstants.GCS_HELPTEXTW, 5)).HResult)
        Dim name As New StringBuilder("unchanged", 260)
        ext.GetCommandString(New UIntPtr(9), WinConstants.GCS_HELPTEXTW, IntPtr.Zero, name, 260)
        Assert.Equal("unchanged", name.ToString())
    End Sub
End Class
