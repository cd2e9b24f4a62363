Imports System.IO
Imports System.Reflection
Imports Xunit

'Starts of the built program, which ends with End, run as a child process under Mono
Public Class StartTests
    <Fact>
    Sub Download_ClearsTheOlderVersionThenWritesAndRunsTheMenuProgram()
        ClearWorkingFolder()
        ' GetAllSettings gives Nothing when the key has no values, and the key is deleted only
        ' when it exists, so the start begins with no settings.
        If GetAllSettings("DeviceSelector", "Brand") IsNot Nothing Then DeleteSetting("DeviceSelector")
        Directory.CreateDirectory(Path.Combine(ProductFolder, "Updates"))
        ' The older version's files, with one .con file in Updates that is expected to survive the
        ' clearing.
        For Each Name In {"ProdVer_0.9.Ver", "Old.exe", "Old.txt", "Updates/Old.enc", "Updates/Old.txt", "Updates/Old.dat", "Updates/Kept.con"}
            File.WriteAllText(Path.Combine(ProductFolder, Name), "old")
        Next

        Dim Output = RunWithUpdateServer()

        Assert.Contains("DeviceSelector stand-in running in " & ProductFolder, Output)
        Assert.Equal(File.ReadAllBytes(Path.Combine(TestFolder, "DeviceSelector.exe")), File.ReadAllBytes(Path.Combine(ProductFolder, "DeviceSelector.exe")))
        Dim Version = GetType(Form1).Assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)().InformationalVersion
        ' The separator after ProductFolder is cut off with the + 1, and ordinal sorting makes the
        ' order independent of culture; under Mono the separator is '/', matching the expected
        ' names.
        Dim Left = Directory.GetFiles(ProductFolder, "*", SearchOption.AllDirectories).Select(Function(F) F.Substring(ProductFolder.Length + 1)).OrderBy(Function(F) F, StringComparer.Ordinal)
        ' Exactly three files must remain: the new menu program, a version marker named from the
        ' tested assembly's informational version, and the .con file.
        Assert.Equal({"DeviceSelector.exe", "ProdVer_" & Version & ".Ver", "Updates/Kept.con"}, Left)
        Assert.Equal(10, GetAllSettings("DeviceSelector", "Brand").GetLength(0))
        Assert.Equal("ZalsaTra", GetSetting("DeviceSelector", "Brand", "Name"))
        Assert.Equal("Disabled", GetSetting("DeviceSelector", "Program", "Update"))
    End Sub

    <Fact>
    Sub InstalledCopy_IsRunWithoutTheUpdateSite()
        InstallByDownload()
        ' The default proxy port answers nothing, so this start can only succeed by running the
        ' copy the first start installed.
        Assert.Contains("DeviceSelector stand-in running in " & ProductFolder, Run(""))
    End Sub

    <Fact>
    Sub Remove_DeletesTheWorkingFilesAndTheSettings()
        InstallByDownload()
        ' Extra .txt and .enc files that the download did not write, so removal is checked beyond
        ' its own output.
        File.WriteAllText(Path.Combine(ProductFolder, "Devices.txt"), "")
        File.WriteAllText(Path.Combine(ProductFolder, "Updates", "Menu.enc"), "")

        ' The /remove argument makes the Startup handler call Form1.Remove and cancel before any
        ' window opens.
        Run("/remove")

        For Each Pattern In {"*.exe", "*.txt", "*.enc"}
            Assert.Empty(Directory.GetFiles(ProductFolder, Pattern, SearchOption.AllDirectories))
        Next
        ' GetSetting returns its empty default when the value is missing, so an empty string means
        ' WorkingPath was deleted.
        Assert.Equal("", GetSetting("DeviceSelector", "Brand", "WorkingPath"))
    End Sub

    <Fact>
    Sub Ok_EndsTheProgram()
        ClearWorkingFolder()
        ' With the proxy on the closed port the download fails, which leaves the window open
        ' showing its button.
        Using Child = Launch("ApmConfigurator.exe", "", ClosedPort)
            ' The --sync option waits until a visible window with that title exists; the first of
            ' the newline-separated ids is used.
            Dim Window = Xdotool("search --sync --onlyvisible --name ""ADM100-200 Configurator""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)(0)
            ' The geometry output's last token is width x height, for example 492x252 giving {492,
            ' 252}.
            Dim Size = Xdotool("getwindowgeometry " & Window).Split(" "c).Last().Trim().Split("x"c).Select(AddressOf Integer.Parse).ToArray()
            'Click where the designer puts Ok, on the window's scale, until the program ends or a minute has passed
            For Tries = 1 To 60
                ' Designer point 233,227 on a 492 by 252 window is scaled to the real size, so a
                ' 984 by 504 window is clicked at 466,454.
                Xdotool("mousemove --window " & Window & " " & Size(0) * 233 \ 492 & " " & Size(1) * 227 \ 252 & " click 1")
                If Child.WaitForExit(1000) Then Exit For
            Next
            Assert.True(Child.HasExited)
            Assert.Equal(0, Child.ExitCode)
        End Using
    End Sub
End Class

Module Start
    ''' <summary>
    ''' The program's working folder under the machine-wide application data folder, cleared and
    ''' inspected by the tests.
    ''' </summary>
    Public ReadOnly ProductFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZalsaTra", "ADM100-200")
    ''' <summary>
    ''' The built programs are expected beside the test assembly in its output folder.
    ''' </summary>
    Public ReadOnly TestFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Requests sent through a proxy on this loopback port find nothing listening and fail.
    ''' </summary>
    Public Const ClosedPort As Integer = 9
    Public Const UpdateServerPort As Integer = 8766

    Sub ClearWorkingFolder()
        If Directory.Exists(ProductFolder) Then Directory.Delete(ProductFolder, True)
    End Sub

    Function Launch(Program As String, Arguments As String, ProxyPort As Integer) As Process
        ' The path is quoted for spaces; shell execution is off so standard output can be
        ' redirected and environment variables set.
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(TestFolder, Program) & """ " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Mono's path mapping lets Windows-style backslashes and letter case in the program's
        ' paths resolve on this file system.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The http_proxy variable routes each web request of the child through the given loopback
        ' port.
        Info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & ProxyPort
        Return Process.Start(Info)
    End Function

    'Runs the program to its end, a minute at most, and returns what it and the menu program printed
    Function Run(Arguments As String, Optional ProxyPort As Integer = ClosedPort) As String
        Using Child = Launch("ApmConfigurator.exe", Arguments, ProxyPort)
            ' Reading starts before the wait so a full output pipe cannot stall the child.
            Dim Output = Child.StandardOutput.ReadToEndAsync()
            ' After a minute the child is killed; the pending read then ends and returns what was
            ' printed so far.
            If Not Child.WaitForExit(60000) Then Child.Kill()
            Return Output.Result
        End Using
    End Function

    'A start with the stand-in update web site publishing the stand-in menu program; the site is stopped after it
    Function RunWithUpdateServer() As String
        Dim Site = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' The server answers a request by the last path segment, so the file must carry the name
        ' the program asks for.
        File.WriteAllBytes(Path.Combine(Site, "DeviceSelector.enc"), UpdateServer.Program.Encode("DeviceSelector.exe", File.ReadAllBytes(Path.Combine(TestFolder, "DeviceSelector.exe"))))
        Using Server = Launch("UpdateServer.exe", UpdateServerPort & " " & Site, ClosedPort)
            ' The server prints its line only after Listener.Start, so reading it waits until the
            ' port accepts connections.
            Server.StandardOutput.ReadLine() 'it is listening
            Try
                ' The program runs with its proxy on the server's port, so its unchanged update
                ' URL reaches the local site.
                Return Run("", UpdateServerPort)
            Finally
                ' The server loops forever, so it is killed, and the wait frees the port before
                ' the next test.
                Server.Kill()
                Server.WaitForExit()
            End Try
        End Using
    End Function

    'A first start in an empty working folder
    Sub InstallByDownload()
        ClearWorkingFolder()
        RunWithUpdateServer()
    End Sub

    Function Xdotool(Arguments As String) As String
        ' The timeout bounds each xdotool call at a minute, and ReadToEnd returns once the tool
        ' exits.
        Using Tool = Process.Start(New ProcessStartInfo("timeout", "60 xdotool " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return Tool.StandardOutput.ReadToEnd()
        End Using
    End Function
End Module
