' Fetches a list of game servers from a registry over TCP and fills GServer with it. DoRegistry
' connects and sends one length-prefixed request. It then reads lines, passing each to ReadSRData,
' until the socket drops, the stream ends or blnEnd is set. Afterwards it either enables the main
' form's OK button or reports that no servers are online and calls DeInitialize. ReadSRData keeps
' unfinished input in SRData between calls and answers some packets through SendSR, which writes
' only while SRConnected is set.
Imports System.IO
Imports System.Net.Sockets

Module modRegistry
    Public OverrideSRAddress As String = "192.168.1.1"
    Public SRConnected As Boolean
    Public SRReceivedList As Boolean
    Public SRSocket As TcpClient
    Public SRStream As NetworkStream
    Public SRData As String = ""

    Public Connected As Boolean = False

    Public Sub DoRegistry()
        Dim inData As String
        Dim SR As StreamWriter = Nothing
        Dim SRR As StreamReader = Nothing
        SRSocket = New TcpClient
        PrintChat("Connecting to server registry...", Brushes.Cyan, True)
        Try
            SRSocket.Connect("server.gameregistry.example", 5679)
            If SRSocket.Connected Then
                SRConnected = True
                SRStream = SRSocket.GetStream
                SR = New StreamWriter(SRStream)
                SRR = New StreamReader(SRStream)
                PrintChat("Receiving server list....", Brushes.Magenta, True)
                inData = Chr(3) & Chr(1)
                SR.WriteLine(DoubleChar(inData.Length) & inData)
                SR.Flush()
                ' DoEvents lets the window handle messages between lines, and a Nothing from
                ' ReadLine marks the end of the stream.
                Do Until Not SRSocket.Connected Or blnEnd
                    Application.DoEvents()
                    inData = SRR.ReadLine
                    If inData Is Nothing Then Exit Do
                    ReadSRData(inData)
                Loop
                If blnEnd Then DeInitialize()
                PrintChat("Disconnected from server registry...", Brushes.Magenta, True)
                ' GameServerCount only grows through code 4 packets handled in ReadSRData.
                If GameServerCount = 0 Then
                    MessageBox.Show("There are currently no servers online.", "The Odyssey Online Classic", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DeInitialize()
                Else
                    PrintChat("Click continue to play!", Brushes.White, True)
                    blnDone = True
                    fMain.btnOk.Enabled = True
                End If
            Else
                MessageBox.Show("Error connecting to server registry!", "The Odyssey Online Classic", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DeInitialize()
            End If
        Catch ex As Exception When TypeOf ex Is SocketException Or TypeOf ex Is IOException
            MessageBox.Show("Error connecting to server registry!", "The Odyssey Online Classic", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DeInitialize()
        Finally
            ' Cleanup runs on every path, including after DeInitialize, and clearing SRConnected
            ' stops SendSR from writing to the closed stream.
            If SR IsNot Nothing Then SR.Close() : SR.Dispose()
            If SRR IsNot Nothing Then SRR.Close() : SRR.Dispose()
            If SRStream IsNot Nothing Then SRStream.Close() : SRStream.Dispose()
            SRSocket.Client.Close() : SRSocket.Close()
            SRConnected = False
        End Try
        ClientSocket = Nothing
    End Sub


    Private Sub SendSR(ByVal st As String)
        ' Nothing is sent for an empty string; otherwise the text gets the same DoubleChar length
        ' prefix that ReadSRData expects on incoming packets.
        If SRConnected And st.Length > 0 Then
            SyncLock SRStream
                ' The final True leaves SRStream open when the writer is disposed, so the reader
                ' in DoRegistry keeps working; the UTF-8 encoding writes no byte-order mark.
                Using SWriter As StreamWriter = New StreamWriter(SRStream, New System.Text.UTF8Encoding(False), 1024, True)
                    SWriter.WriteLine(DoubleChar(st.Length) & st)
                    SWriter.Flush()
                End Using
            End SyncLock
        End If
    End Sub

    Public Sub ReadSRData(ByRef inData As String)
        Dim iTemp As Integer
        Dim iSize As Integer
        Dim sPak As String
        Dim s() As String
        Dim sTempData As String
        SRData = SRData & inData
        ' Each packet is a two-character size read by GetInt, then that many characters. For
        ' example, if the size decodes to 4 and seven characters are buffered, characters 3 to 6
        ' form the packet and the rest stays in SRData. If fewer characters than the size follow,
        ' the loop stops and waits for the next line.
        Do While SRData.Length >= 3
            iSize = GetInt(Mid(SRData, 1, 2))
            If (SRData.Length - 2) >= iSize Then
                sPak = Mid(SRData, 3, iSize)
                SRData = Mid(SRData, iSize + 3)
                ' A zero-size packet is dropped; otherwise the first character is the code and the
                ' rest is the payload.
                If iSize > 0 Then
                    iTemp = Asc(Mid(sPak, 1, 1))
                    If sPak.Length > 1 Then
                        sPak = Mid(sPak, 2)
                    Else
                        sPak = ""
                    End If

                    Select Case iTemp
                        Case 4
                            s = sPak.Split(Chr(0))
                            ' Entries beyond the 255th are read and discarded.
                            If GameServerCount < 255 Then
                                GameServerCount += 1
                                sTempData = sPak
                                GServer(GameServerCount - 1).ID = s(0)
                                ' Each step drops the text up to and including the next Chr(0).
                                ' IndexOf is zero-based, so one +1 gives Mid's one-based position
                                ' and the other skips the separator. For "a" & Chr(0) & "b",
                                ' IndexOf gives 1 and Mid from 3 leaves "b".
                                sTempData = Mid(sTempData, sTempData.IndexOf(Chr(0).ToString) + 1 + 1)
                                GServer(GameServerCount - 1).Address = s(1)
                                sTempData = Mid(sTempData, sTempData.IndexOf(Chr(0).ToString) + 1 + 1)
                                GServer(GameServerCount - 1).Name = s(2)
                                sTempData = Mid(sTempData, sTempData.IndexOf(Chr(0).ToString) + 1 + 1)
                                GServer(GameServerCount - 1).Description = s(3)
                                sTempData = Mid(sTempData, sTempData.IndexOf(Chr(0).ToString) + 1 + 1)
                                GServer(GameServerCount - 1).UpdateURL = s(4)
                                ' The tile set is the single character after the fifth separator,
                                ' stored as its code. Chr(7) becomes "7", and a missing character or
                                ' separator gives "0".
                                sTempData = Mid(sTempData, sTempData.IndexOf(Chr(0).ToString) + 1 + 1, 1)
                                If sTempData.Length = 1 And s.Length > 5 Then
                                    GServer(GameServerCount - 1).TileSet = CStr(Asc(sTempData.Chars(0)))
                                Else
                                    GServer(GameServerCount - 1).TileSet = "0"
                                End If
                            End If
                        Case 255
                            ' A code 255 packet has its payload sent straight back to the
                            ' registry.
                            SendSR(sPak)
                    End Select
                End If
            Else
                Exit Do
            End If
        Loop
    End Sub


End Module
