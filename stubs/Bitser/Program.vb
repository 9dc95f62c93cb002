' Stand-in for the application Bitser.exe, which the extension starts with the argument
' "from-contextmenu-<selection file>". It prints what that file holds, and does nothing else.
Module Program
    Sub Main(args As String())
        Dim lines As String() = IO.File.ReadAllLines(args(0).Substring("from-contextmenu-".Length))
        For Each selected As String In lines.Take(lines.Length - 1)
            Console.WriteLine("Bitser: selected " & selected)
        Next
        Console.WriteLine("Bitser: command " & lines.Last())
    End Sub
End Module
