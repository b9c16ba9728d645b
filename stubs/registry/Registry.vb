' Stand-in for the game-server registry: listens on 127.0.0.1:5679 and, for each connection,
' reads the updater's request line, sends a type-255 ping line and reads the updater's echo of
' it, then answers with one type-4 packet a line of servers.txt
' (id,address,name,description,update address,tile set) and closes the connection.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Registry
    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 5679)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient(),
                  reader As New StreamReader(client.GetStream()),
                  writer As New StreamWriter(client.GetStream(), New UTF8Encoding(False))
                ' stubs/start only checks that the port is open: it sends nothing.
                If reader.ReadLine() Is Nothing Then Continue Do
                writer.WriteLine(ChrW(0) & ChrW(2) & ChrW(255) & "p")
                writer.Flush()
                reader.ReadLine()
                For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "servers.txt"))
                    Dim fields() As String = line.Split(","c)
                    ' Type 4, the five fields and the tile set as one character, each after a Chr(0).
                    Dim body As String = ChrW(4) & String.Join(ChrW(0), fields, 0, 5) & ChrW(0) & ChrW(CInt(fields(5)))
                    writer.Write(ChrW(body.Length \ 256) & ChrW(body.Length Mod 256) & body)
                Next
                writer.Flush()
            End Using
        Loop
    End Sub
End Module
