Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports Xunit

'The jobs share one working folder and one settings key
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests
    <Fact>
    Sub LocalInstall_CopiesTheProgramsFoldersIntoTheWorkingFolders()
        Dim Install = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim Working = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Directory.CreateDirectory(Path.Combine(Install, "Programs", "Updates"))
        Directory.CreateDirectory(Path.Combine(Working, "ADM100-200", "Updates"))
        ' Each file holds its own name as text, so the later check can tell which source landed at
        ' each place, including one inside the Updates subfolder.
        Dim Names = {"DeviceSelector.exe", "Devices.txt", "Updates/Menu.enc"}
        For Each Name In Names
            File.WriteAllText(Path.Combine(Install, "Programs", Name), Name)
        Next

        Using F As New Form1 With {.ProgramPath = Install, .BrandPath = Working}
            F.LocalInstall()
        End Using

        For Each Name In Names
            Assert.Equal(Name, File.ReadAllText(Path.Combine(Working, "ADM100-200", Name)))
        Next
    End Sub

    <Fact>
    Sub DownloadFailure_ShowsTheFirewallMessageAndOk()
        ClearWorkingFolder()
        ' Every web request now goes through a loopback port where nothing answers, so the
        ' download fails at once.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ClosedPort)

        Using F As New Form1
            ' Showing the form runs its start-up work, and the checks assume the failed download
            ' has been reported by the time Show returns.
            F.Show()
            Dim Lines = CType(F.Controls("ListBox1"), ListBox).Items.Cast(Of String)()
            Assert.Equal("Downloading ADM100-200 Configurator Menu System..Failed", Lines(0))
            Assert.Contains("Please check your firewall settings and internet connection", Lines)
            Assert.True(F.Controls("Button1").Visible)
        End Using
    End Sub

    <Fact>
    Sub DecodeByteArray_RefusesWhatIsNotAnEncodedFile()
        ' The timer closes every other open form each 200 ms, so a dialog the decoder opens cannot
        ' hold up the test.
        Using F As New Form1, MsgBoxCloser As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler MsgBoxCloser.Tick, Sub()
                                               ' The open forms are copied to a list first, since
                                               ' closing one changes the collection being walked.
                                               For Each Open In Application.OpenForms.Cast(Of Form)().ToList()
                                                   If Open IsNot F Then Open.Close()
                                               Next
                                           End Sub
            'Empty, a download cut short, and a firewall's page in its place
            Dim CutShort = UpdateServer.Program.Encode("DeviceSelector.exe", New Byte(59) {}).Take(100).ToArray()
            Dim FirewallPage = Text.Encoding.ASCII.GetBytes("<html>Blocked by the firewall</html>".PadRight(128))
            ' The cut download keeps 100 of 128 bytes (42 header bytes plus 60 data bytes, padded
            ' to two chunks), so it ends inside a chunk, and each input must give an empty name.
            For Each Download In {New Byte() {}, CutShort, FirewallPage}
                Assert.Equal("", F.DecodeByteArray(Download))
            Next
        End Using
    End Sub

    <Fact>
    Sub DecodeByteArray_TurnsAnEncodedFileBackIntoItsNameAndBytes()
        ' An upper bound of 64 * 70 gives 4481 bytes; with the 44 header bytes that makes 4525,
        ' padded to 71 chunks, so chunks 64 to 70 reuse the round counts of chunks 0 to 6.
        Dim Data(64 * 70) As Byte
        Dim Random As New Random(1)
        Random.NextBytes(Data)
        Dim Download = UpdateServer.Program.Encode("DeviceSelector.exe", Data)

        Using F As New Form1
            Assert.Equal("DeviceSelector.exe", F.DecodeByteArray(Download))
        End Using
        Assert.Equal(Data, Download)
    End Sub
End Class
