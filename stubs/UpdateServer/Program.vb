'Stand-in for the update web site, which can't be had here.
'  UpdateServer PORT FOLDER     answers each GET on 127.0.0.1:PORT with the file of FOLDER named by the
'                               last segment of the request's path, 404 where there is none. The program
'                               reaches it through http_proxy=http://127.0.0.1:PORT with its URL unchanged.
'  UpdateServer encode IN OUT   writes IN as the .enc file that the site publishes: the inverse of
'                               Form1.DecodeByteArray in src/Form1.vb.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module Program
    'The same tables and key string as Form1's decoder
    Private ReadOnly New_Pos() As Integer = {35, 11, 23, 4, 56, 43, 51, 8, 54, 1, 25, 36, 45, 12, 31, 27, 7, 42, 2, 63, 47, 19, 6, 14, 21, 53, 58, 33, 28, 40, 38, 16, 18, 30, 61, 34, 3, 22, 48, 52, 37, 17, 13, 29, 15, 24, 46, 9, 32, 0, 49, 50, 59, 26, 44, 57, 5, 39, 60, 41, 62, 10, 55, 20}
    Private ReadOnly CheckFileType() As Byte = {49, 56, 100, 126, 124, 64, 54, 55, 100, 105, 38, 116, 70, 98, 101, 114, 36, 107, 116, 45}
    Private Const KeyString As String = "DECODING-KEY-PLACEHOLDER"

    Sub Main(Args() As String)
        If Args(0) = "encode" Then
            File.WriteAllBytes(Args(2), Encode(Path.GetFileName(Args(1)), File.ReadAllBytes(Args(1))))
        Else
            Serve(CInt(Args(0)), Args(1))
        End If
    End Sub

    Public Function Encode(FileName As String, Data() As Byte) As Byte()
        'CheckFileType, then each of the file name and the data's length in decimal behind its length byte, then the data
        Dim Plain As New List(Of Byte)(CheckFileType)
        For Each Header In {FileName, CStr(Data.Length)}
            Plain.Add(CByte(Header.Length))
            Plain.AddRange(Encoding.ASCII.GetBytes(Header))
        Next
        Plain.AddRange(Data)
        Dim Result(((Plain.Count + 63) \ 64) * 64 - 1) As Byte
        Plain.CopyTo(Result)

        'Chunk n was decoded by New_Pos(n Mod 64) rounds of key bits then reorder: undo each round in reverse
        Dim Key = Get_Key()
        For Start = 0 To Result.Length - 1 Step 64
            For Round = 1 To New_Pos((Start \ 64) Mod 64)
                Dim Moved(63) As Byte
                For Position = 0 To 63
                    Moved(New_Pos(Position)) = Result(Start + Position)
                Next
                For Position = 0 To 63 Step 2
                    'The decoder's key bit step swaps the bits of each pair where the pair's two key bytes differ: its own inverse
                    Dim Swap = Key(Position) Xor Key(Position + 1)
                    Result(Start + Position) = (Moved(Position) And Not Swap) Or (Moved(Position + 1) And Swap)
                    Result(Start + Position + 1) = (Moved(Position + 1) And Not Swap) Or (Moved(Position) And Swap)
                Next
            Next
        Next
        Return Result
    End Function

    Private Function Get_Key() As Byte()
        'The key string, doubled in length by a derived copy until it holds 64 bytes
        Dim Key As New List(Of Byte)(Encoding.ASCII.GetBytes(KeyString))
        Dim CopyTo = 63
        Do Until Key.Count >= 64
            Dim Added(Key.Count - 1) As Byte
            For Index = Key.Count - 1 To 0 Step -1
                Dim Result = (CopyTo Xor ((Key(Index) + CopyTo) And 255)) * 2
                If Result > 255 Then Result += 1
                Added(Index) = CByte(Result And 255)
                CopyTo = (CopyTo + 1) Mod 256
            Next
            Key.AddRange(Added)
        Loop
        Return Key.GetRange(0, 64).ToArray()
    End Function

    Private Sub Serve(Port As Integer, Folder As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("UpdateServer stand-in on 127.0.0.1:" & Port & ", serving " & Folder)
        Do
            Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream()
                Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                Dim Target = Reader.ReadLine().Split(" "c)(1).Split("?"c)(0)
                Do Until String.IsNullOrEmpty(Reader.ReadLine())
                Loop
                Dim FilePath = Path.Combine(Folder, Target.Substring(Target.LastIndexOf("/"c) + 1))
                Dim Found = File.Exists(FilePath)
                Dim Body = If(Found, File.ReadAllBytes(FilePath), Encoding.ASCII.GetBytes("Not found"))
                Dim Status = If(Found, "200 OK", "404 Not Found")
                Dim Head = Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Head, 0, Head.Length)
                Stream.Write(Body, 0, Body.Length)
            End Using
        Loop
    End Sub
End Module
