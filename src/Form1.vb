Imports System.IO
Imports System.Net
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class Form1
    'Special brand name changes
    Const BrandInstallName As String = "ADM100-200 Configurator"
    Const Brand As String = "ZalsaTra"

    Const BrandProdFamilyName As String = "ADM100-200"
    Const BrandProdCodeName As String = "ADM100-200"
    Const BrandWebSite = ("www.zalsatra.example")
    Const BrandWebUpdate As Boolean = True  'If True, then the download site for the updates will be an internet source (URL)
    'If False, then the download site for the updates will be from a file copied down from an installation path set during the build of the Master/NSIS installer
    Const BrandUpdateWebSite = ("http://dorderia.example/apm/downloads/ADM100.net4.61/")
    Const BrandFullInstall = True

    Public CommonPath As String   'Path to the users Common files folder
    Public ProgramPath As String  'Path to the programs files folder
    Public BrandPath As String  'Path to the programs working files folder

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim returned As String

        CommonPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        ProgramPath = Application.StartupPath
        BrandPath = CommonPath & "\" & Brand
        'Set the brand name
        SaveSetting("DeviceSelector", "Brand", "BrandInstallName", BrandInstallName)
        SaveSetting("DeviceSelector", "Brand", "Name", Brand)
        SaveSetting("DeviceSelector", "Brand", "ProdFamilyName", BrandProdFamilyName)
        SaveSetting("DeviceSelector", "Brand", "ProdCodeName", BrandProdCodeName)
        SaveSetting("DeviceSelector", "Brand", "Website", BrandWebSite)
        SaveSetting("DeviceSelector", "Brand", "WebUpdate", BrandWebUpdate)
        SaveSetting("DeviceSelector", "Brand", "UpdateWebSite", BrandUpdateWebSite)
        SaveSetting("DeviceSelector", "Brand", "FullInstall", BrandFullInstall)
        SaveSetting("DeviceSelector", "Brand", "WorkingPath", BrandPath)
        SaveSetting("DeviceSelector", "Brand", "InstallPath", ProgramPath)

        'See if the Working Path for the Brand is on the machine, if not, create it
        returned = Dir(BrandPath, FileAttribute.Directory)
        If returned = "" Then
            MkDir(BrandPath)
        End If

        'See if the product path is on the machine, if not, create it
        returned = Dir(BrandPath & "\" & BrandProdFamilyName, FileAttribute.Directory)
        If returned = "" Then
            MkDir(BrandPath & "\" & BrandProdFamilyName)
        End If
        System.IO.Directory.SetCurrentDirectory(BrandPath & "\" & BrandProdFamilyName)

        'See if the Updates brand path is available
        returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\Updates", FileAttribute.Directory)
        If returned = "" Then
            MkDir(BrandPath & "\" & BrandProdFamilyName & "\Updates")
        End If


        'Find the product version of the installer
        Dim Version As String
        Version = Application.ProductVersion

        'Check if we have already unzipped this version before
        returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\" & "ProdVer_" & Version & ".Ver", FileAttribute.Normal)
        If returned = "" Then
            'This is a different version to previous one, so clear out the old files

            'Clear the old EncFiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\Updates\*.enc", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\Updates\" & returned)
                End If
                returned = Dir()
            Loop

            'Clear the old Txtfiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\Updates\*.txt", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\Updates\" & returned)
                End If
                returned = Dir()
            Loop

            'Clear the old Datfiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\Updates\*.dat", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\Updates\" & returned)
                End If
                returned = Dir()
            Loop

            'Clear the old Exefiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\*.exe", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\" & returned)
                End If
                returned = Dir()
            Loop

            'Clear the old Txtfiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\*.txt", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\" & returned)
                End If
                returned = Dir()
            Loop

            'Clear the old Verfiles
            returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\*.Ver", FileAttribute.Normal)
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    Kill(BrandPath & "\" & BrandProdFamilyName & "\" & returned)
                End If
                returned = Dir()
            Loop

            My.Computer.FileSystem.WriteAllText(BrandPath & "\" & BrandProdFamilyName & "\" & "ProdVer_" & Version & ".Ver", Version, False)
        End If

        returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", FileAttribute.Normal)

        If Not returned = "" Then
            'There is a local copy of the DeviceSelector app, so run it
            Shell(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", vbNormalFocus)
            End
        End If

        'This is the first run on this machine, and there is not an installed copy of DeviceSelector on the machine,
        'so we need to check to see is there is a local copy of the update files in the installed programs area, in which case we can copy them into position.
        'They will have been downloaded and left there as part of the install process, at least for the DeviceSelector file and latest dll's for the project
        ' other files will need to be downloaded during the setup process in debug mode.
        LocalInstall()

        returned = Dir(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", FileAttribute.Normal)
        If Not returned = "" Then
            'There is a local copy of the DeviceSelector app, so run it
            Shell(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", vbNormalFocus)
            End
        End If

        'Set the window title
        Text = BrandInstallName

        'Set our brand file for the app icon
        If Not Dir(ProgramPath & "\Brand.ico", FileAttribute.Directory) = "" Then
            Me.Icon = New Icon(ProgramPath & "\Brand.Ico")
        End If

        'Let the user know something is happening
        Show()
        [Select]()
        Focus()

        ListBox1.Items.Add(Mid("Downloading ADM100-200 Configurator Menu System..............", 1, 49))
        My.Application.DoEvents()

        Dim client As New WebClient

        Dim bytDownload() As Byte
        Try
            'Download the encoded menu system file
            bytDownload = client.DownloadData(BrandUpdateWebSite & "DeviceSelector.enc")
        Catch exp As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("ADM100-200 Configurator has been unable to download the required")
            ListBox1.Items.Add(" nessasary files")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall settings and internet connection")
            Button1.Visible = True
            Return
        End Try
        ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Done"

        'Check the intergity of the downloaded file
        ListBox1.Items.Add("Menu System Integrity Check......................")
        My.Application.DoEvents()
        returned = DecodeByteArray(bytDownload)
        If Not returned = "DeviceSelector.exe" Then
            'The file has been corrupted, possibly replaced, by something like a firewall. so terminate giving the error information

            'Write the file for research
            My.Computer.FileSystem.WriteAllBytes(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.html", bytDownload, False)
            System.Diagnostics.Process.Start(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.html", 1)
            Focus()

            ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("The downloaded files have been corrupted, or replaced, usually")
            ListBox1.Items.Add(" with a warning message by a firewall")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Return
        End If

        ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Done"

        ListBox1.Items.Add("Preparing Menu System Files......................")
        My.Application.DoEvents()
        Try
            'The file seems ok, so proceeed and extract the files
            My.Computer.FileSystem.WriteAllBytes(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", bytDownload, False)

        Catch exp As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("ADM100-200 Configurator has been unable to prepare the menu")
            ListBox1.Items.Add(" system files")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Return
        End Try
        ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Done"

        SaveSetting("DeviceSelector", "Program", "Update", "Disabled")

        ListBox1.Items.Add("Running Menu System..............................")
        My.Application.DoEvents()

        Try
            'The extracted file seems ok, so proceeed and run it
            Shell(BrandPath & "\" & BrandProdFamilyName & "\DeviceSelector.exe", vbNormalFocus)

        Catch exp As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) = ListBox1.Items(ListBox1.Items.Count - 1) + "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("ADM100-200 Configurator has been unable to run the menu")
            ListBox1.Items.Add(" system")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Return
        End Try
        End
    End Sub

    Public Sub LocalInstall()
        'Gets the Update files from the Installed programs folder
        If Not Dir(ProgramPath & "\Programs\DeviceSelector.exe", FileAttribute.Normal) = "" Then
            'Copy over the default files first
            Dim returned As String
            Dim filename(1000) As String
            Dim i As Short
            Dim index As Short

            returned = Dir(ProgramPath & "\Programs\*.*", FileAttribute.Normal)
            i = 0
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    i = i + 1
                    filename(i) = returned
                End If
                returned = Dir()
            Loop

            For index = 1 To i
                Try
                    FileCopy(ProgramPath & "\Programs\" & filename(index), BrandPath & "\" & BrandProdFamilyName & "\" & filename(index))
                Catch Ex As Exception

                End Try
            Next

            'Copy over the default update files first
            returned = Dir(ProgramPath & "\Programs\Updates\*.*", FileAttribute.Normal)
            i = 0
            Do Until returned = ""
                If Not Mid(returned, 1, 1) = "." Then
                    i = i + 1
                    filename(i) = returned
                End If
                returned = Dir()
            Loop

            For index = 1 To i
                Try
                    FileCopy(ProgramPath & "\Programs\Updates\" & filename(index), BrandPath & "\" & BrandProdFamilyName & "\Updates\" & filename(index))
                Catch Ex As Exception
                End Try
            Next

            'Leave the downloads in the programs update folder


            Return
        End If
    End Sub

    Public Sub Remove()
        'Removes the brand and path from registry and clears files from system
        Dim CommonPath As String  'Program path to the users Common files folder

        Dim FilePath As String  'File path to the programs working files folder for a specific brand name (Product and revision location)

        Dim returned As String
        Dim returned2 As String
        Dim returned3 As String

        CommonPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)

        FilePath = GetSetting("DeviceSelector", "Brand", "WorkingPath", CommonPath)

        'Remove the config data
        'Check to see if there is a working directory
        returned = Dir(FilePath, FileAttribute.Directory)
        If Not returned = "" Then
            'There is a working folder so check to see if its got our data folder
            returned = Dir(FilePath & "\" & BrandProdFamilyName, FileAttribute.Directory)
            If Not returned = "" Then
                'There is a data folder there so check to see if its got our data files
                returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates", FileAttribute.Directory)
                If Not returned2 = "" Then
                    'There is a down and update folder there so clear the files, firstly the enc, downloads
                    Try
                        returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.enc", FileAttribute.Normal)
                        Do Until returned3 = ""
                            Kill(FilePath & "\" & BrandProdFamilyName & "\Updates\" & returned3)
                            returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.enc", FileAttribute.Normal)
                        Loop
                    Catch Ex As Exception
                    End Try

                    Try
                        'Then the txt updates
                        returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.txt", FileAttribute.Normal)
                        Do Until returned3 = ""
                            Kill(FilePath & "\" & BrandProdFamilyName & "\Updates\" & returned3)
                            returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.txt", FileAttribute.Normal)
                        Loop
                    Catch Ex As Exception
                    End Try

                    Try
                        'Then the dat defaults
                        returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.dat", FileAttribute.Normal)
                        Do Until returned3 = ""
                            Kill(FilePath & "\" & BrandProdFamilyName & "\Updates\" & returned3)
                            returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.dat", FileAttribute.Normal)
                        Loop
                    Catch Ex As Exception
                    End Try

                    Try
                        'Then the con conections
                        returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.con", FileAttribute.Normal)
                        Do Until returned3 = ""
                            Kill(FilePath & "\" & BrandProdFamilyName & "\Updates\" & returned3)
                            returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.con", FileAttribute.Normal)
                        Loop
                    Catch Ex As Exception
                    End Try

                    Try
                        'Check to see if there is anything in the folder and remove the folder if there is not
                        returned3 = Dir(FilePath & "\" & BrandProdFamilyName & "\Updates\*.*", FileAttribute.Directory)
                        If returned3 = "" Then RmDir(FilePath & "\" & BrandProdFamilyName & "\" & returned2)
                    Catch Ex As Exception
                    End Try

                End If

                'Main package directory files
                Try
                    'the exe's
                    returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.exe", FileAttribute.Normal)
                    Do Until returned2 = ""
                        Kill(FilePath & "\" & BrandProdFamilyName & "\" & returned2)
                        returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.exe", FileAttribute.Normal)
                    Loop
                Catch Ex As Exception
                End Try

                Try
                    'then the txt main files
                    returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.txt", FileAttribute.Normal)
                    Do Until returned2 = ""
                        Kill(FilePath & "\" & BrandProdFamilyName & "\" & returned2)
                        returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.txt", FileAttribute.Normal)
                    Loop
                Catch Ex As Exception
                End Try

                Try
                    'then con
                    returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.con", FileAttribute.Normal)
                    Do Until returned2 = ""
                        Kill(FilePath & "\" & BrandProdFamilyName & "\" & returned2)
                        returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.con", FileAttribute.Normal)
                    Loop
                Catch Ex As Exception
                End Try

                Try
                    returned2 = Dir(FilePath & "\" & BrandProdFamilyName & "\*.*", FileAttribute.Directory)
                    If returned2 = "" Then
                        RmDir(FilePath & "\" & returned)
                    End If
                Catch Ex As Exception
                End Try

            End If

            Try
                returned = Dir(FilePath & "\*.*", FileAttribute.Directory)
                If returned = "" Then
                    RmDir(FilePath)
                End If
            Catch Ex As Exception
            End Try
        End If

        'Delete any settting for the brand
        DeleteSetting("DeviceSelector")
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        End
    End Sub

    Private New_Pos() As Integer = {35, 11, 23, 4, 56, 43, 51, 8, 54, 1, 25, 36, 45, 12, 31, 27, 7, 42, 2, 63, 47, 19, 6, 14, 21, 53, 58, 33, 28, 40, 38, 16, 18, 30, 61, 34, 3, 22, 48, 52, 37, 17, 13, 29, 15, 24, 46, 9, 32, 0, 49, 50, 59, 26, 44, 57, 5, 39, 60, 41, 62, 10, 55, 20}

    Public CheckFileType() As Byte = {49, 56, 100, 126, 124, 64, 54, 55, 100, 105, 38, 116, 70, 98, 101, 114, 36, 107, 116, 45}

    Private Key() As Byte

    Public Function DecodeByteArray(ByRef EncodedFile() As Byte) As String
        'Takes an encoded Byte array from the ByRef EncodedFile, decodes it and places the file contents
        'back into the EncodedFile with a return of the supplied filename if sucessfull, "" if not successful
        Dim TempArray() As Byte                         'Temporary array for holding decoded data
        Dim tempArray2() As Byte = Nothing
        Dim Counter As Long                             'temp counter
        Dim FileName As String                          'The unencoded file name
        Dim LengthOfData As String                      'Unencoded length including spaces of the original data
        Dim OrigFileData() As Byte = Nothing            'The output array to contain the original file data

        If EncodedFile.Length < 50 Then
            MsgBox("File not long enough to be valid", MsgBoxStyle.Exclamation, "Error")
            Return ""
        End If

        If (EncodedFile.Length Mod 64) <> 0 Then
            MsgBox("File not a valid encoded file", MsgBoxStyle.Exclamation, "Error")
            Return ""
        End If

        'Start to decode it
        TempArray = DecodeArray(EncodedFile)

        'Need to check the decoded array to see if we have the correct checkfile type
        'Check if we have a valid array by comparing the 20 char's at the beginning with the check type file
        'Copy the first 20 bytes to compare
        ReDim tempArray2(CheckFileType.Length - 1)
        Array.Copy(TempArray, tempArray2, CheckFileType.Length)
        If Not ArrayCompare(tempArray2, CheckFileType) Then
            MsgBox("File not a valid encoded file", MsgBoxStyle.Exclamation, "Error")
            Return ""
        End If

        'If we get here, then we are at the setup bit of the file, so break out each bit and give it a sensible name.
        'The first bit we get will be formed as
        'Number of characters in header data (ie. filename)
        'Header data (filename)
        'Number of characters of data following that may be all file data or more headers
        'file data

        'We should get here with TemArray being in the correct position for reading data
        'Start with the file name:
        ReDim tempArray2(TempArray(CheckFileType.Length) - 1)
        Array.ConstrainedCopy(TempArray, CheckFileType.Length + 1, tempArray2, 0, TempArray(CheckFileType.Length))
        FileName = System.Text.Encoding.ASCII.GetString(tempArray2)
        Counter = CheckFileType.Length + tempArray2.Length + 1

        'Get the length of the data
        ReDim tempArray2(TempArray(Counter) - 1)
        Array.ConstrainedCopy(TempArray, Counter + 1, tempArray2, 0, TempArray(Counter))
        LengthOfData = System.Text.Encoding.ASCII.GetString(tempArray2)
        Counter = Counter + tempArray2.Length + 1

        'Get the file data
        ReDim OrigFileData(Val(LengthOfData) - 1)
        Array.ConstrainedCopy(TempArray, Counter, OrigFileData, 0, Val(LengthOfData))
        EncodedFile = OrigFileData
        Return FileName
    End Function

    Private Function DecodeArray(ByVal ArrayToDecode() As Byte) As Byte()
        'Takes a byte array and decodes it.
        'Returns the decoded Byte array
        'Works on chunks of 64 bytes and an start from a new key
        Dim TempArray() As Byte = Nothing
        Dim WorkingArray(0 To 63) As Byte
        Dim counter As Long
        Dim counter2 As Long
        Dim ChunkCounter As Integer

        Key = Get_Key()

        For counter = 0 To (ArrayToDecode.Length - 1) Step 64

            For counter2 = 0 To 63
                If (counter + counter2) < ArrayToDecode.Length Then
                    WorkingArray(counter2) = ArrayToDecode(counter + counter2)
                Else
                    WorkingArray(counter2) = 0
                End If 'End if (counter + counter2) < ArrayToDecode.Length 
            Next counter2

            Decode(WorkingArray, ChunkCounter)

            ReDim Preserve TempArray(counter + 63)
            WorkingArray.CopyTo(TempArray, counter)

            If ChunkCounter = 63 Then
                ChunkCounter = 0
            Else
                ChunkCounter = ChunkCounter + 1
            End If

        Next counter
        Return TempArray
    End Function

    Private Sub Decode(ByRef WorkingArray() As Byte, ByVal Counter As Byte)
        Dim limit As Byte
        Dim loopCount As Byte

        limit = New_Pos(Counter)
        For loopCount = 1 To limit
            'Perform the decode for each number of set
            Decode_KeyBit(WorkingArray)
            Decode_Reorder(WorkingArray)
        Next loopCount
    End Sub

    Private Sub Decode_Reorder(ByRef WorkingArray() As Byte)
        Dim WorkingArray2(0 To 63) As Byte
        Dim counter As Byte

        For counter = 0 To 63
            WorkingArray2(counter) = WorkingArray(New_Pos(counter))
        Next counter
        WorkingArray = WorkingArray2
    End Sub

    Private Sub Decode_KeyBit(ByRef WorkingArray() As Byte)
        Dim counter As Byte
        Dim workingByte1 As Byte
        Dim workingByte2 As Byte
        Dim KeyByte1 As Byte
        Dim KeyByte2 As Byte
        Dim NB1XORKB2 As Byte
        Dim NB2XORKB2 As Byte
        Dim NB1DONE As Byte
        Dim NB2DONE As Byte
        'Splits the array into pairs and inverts the bits based on the key at that point
        For counter = 0 To 63 Step 2
            workingByte1 = WorkingArray(counter)
            workingByte2 = WorkingArray(counter + 1)
            KeyByte1 = Key(counter)
            KeyByte2 = Key(counter + 1)
            NB1XORKB2 = CByte((workingByte1 And KeyByte2) + (workingByte2 And (255 - KeyByte2)))
            NB2XORKB2 = CByte((workingByte2 And KeyByte2) + (workingByte1 And (255 - KeyByte2)))
            NB1DONE = CByte((NB1XORKB2 And KeyByte1) + (NB2XORKB2 And (255 - KeyByte1)))
            NB2DONE = CByte((NB2XORKB2 And KeyByte1) + (NB1XORKB2 And (255 - KeyByte1)))
            WorkingArray(counter) = NB1DONE
            WorkingArray(counter + 1) = NB2DONE
        Next counter
    End Sub

    Private Function Get_Key() As Byte()
        'This routine will generate a Key array for decoding
        Dim strEncoder As String
        Dim Key(63) As Byte
        Dim Key1(128) As Byte
        Dim count As Integer
        Dim copy As Integer
        Dim CopyTo As Integer
        Dim t2 As Integer
        Dim Last As Integer
        Dim ResB4 As Integer
        Dim Result As Integer

        strEncoder = "DECODING-KEY-PLACEHOLDER"

        'Fill the array with the basic key

        Last = Len(strEncoder)
        'Fill the array with the key string
        For count = 1 To Last
            Key1(count - 1) = Asc(Mid(strEncoder, count, 1))
        Next count

        'Extend the key array to 64 bytes
        CopyTo = 63
        Do Until Last >= 64
            For copy = (Last - 1) To 0 Step -1
                ResB4 = (Key1(copy) + CopyTo) And 255
                Result = (CopyTo Xor ResB4)
                Result = Result * 2
                If Result > 255 Then Result = Result + 1
                Result = Result And 255
                Key1(Last + copy) = CByte(Result)
                CopyTo = CopyTo + 1
                If CopyTo = 256 Then CopyTo = 0
            Next copy
            Last = 2 * Last  'just doubles the length of the key instead of the +1 as used in some of my routines
        Loop

        'Shorten the array to 64 bytes
        For t2 = 0 To 63
            Key(t2) = Key1(t2)
        Next t2

        Return Key

    End Function

    Private Function ArrayCompare(ByVal Array1() As Byte, ByVal Array2() As Byte) As Boolean
        Dim i As Long

        If Not Array1.Length = Array2.Length Then Return False

        For i = 0 To Array1.Length - 1
            If Not Array1(i) = Array2(i) Then Return False
        Next i

        Return True

    End Function
End Class
