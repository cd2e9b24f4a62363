'Stand-in for DeviceSelector.exe, the maker's menu program, which can't be had here:
'it prints one line that names it and its current folder, and exits.
Module Program
    Sub Main()
        Console.WriteLine("DeviceSelector stand-in running in " & Environment.CurrentDirectory)
    End Sub
End Module
