Option Strict On
Option Explicit On

Imports System.Net.Sockets
Imports System.Text
Imports System.IO

''' <summary>
''' Runs a game patcher at startup. It fetches a manifest from the patch server and compares it with
''' the local version.dat record. It then either replaces its own executable through a generated
''' batch file or downloads the changed game files. Main builds the chat bitmap and the form, then
''' calls CheckForUpdates, which drives CompareFiles, DownloadFile, UpdateMe or Update in turn.
''' Downloads land in updfile.tmp in the application folder, which each step deletes, refills and
''' reads. State is shared through module fields: the two file collections, the version strings, and
''' the blnEnd flag that both wait loops poll and that leads to EndUpdate ending the process.
''' </summary>
Module modUpdate
    Public OkToUpdate As Boolean
    Public CurrentVersion As String
    Public LatestVersion As String
    Public Success As Int32

    Private _colLatestFiles As Collection = Nothing
    Private _colCurrentFiles As Collection = Nothing

    ''' <summary>
    ''' Creates the collection on first read, so callers never get Nothing. After CompareFiles it
    ''' holds, keyed by file name, only the manifest entries whose name and version differ from
    ''' version.dat, which is the set Update downloads.
    ''' </summary>
    Public Property colLatestFiles() As Collection
        Get
            If _colLatestFiles Is Nothing Then _colLatestFiles = New Collection
            Return _colLatestFiles
        End Get
        Set(ByVal value As Collection)
            _colLatestFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Entries read from version.dat, keyed by name. SaveVersionData writes them back as
    ''' name,version lines.
    ''' </summary>
    Public Property colCurrentFiles() As Collection
        Get
            If _colCurrentFiles Is Nothing Then _colCurrentFiles = New Collection
            Return _colCurrentFiles
        End Get
        Set(ByVal value As Collection)
            _colCurrentFiles = value
        End Set
    End Property

    Public ClientSocket As New TcpClient
    Public ClientSocketState As Int32 = 0

    ''' <summary>
    ''' A single double-quote character, used to wrap paths in UPD.BAT so folders containing spaces
    ''' still parse as one argument.
    ''' </summary>
    Public vbQuote As String = """"


    ''' <summary>
    ''' Indexes 0 through 255, so there are 256 slots.
    ''' </summary>
    Public GServer(255) As GameServerData
    Public GameServerCount As Int32

    ''' <summary>
    ''' txtImage is the rendered chat area and txtChat holds its lines, newest first. Main creates
    ''' both before the form so PrintChat can draw at once.
    ''' </summary>
    Public txtImage As System.Drawing.Bitmap
    Public txtChat As LinkedList(Of ChatText)

    Public fMain As frmMain

    ''' <summary>
    ''' Written only by ChangePercent and ChangeTotalPercent; nothing in this module draws them.
    ''' </summary>
    Public fileProgress As Single
    Public fileString As String

    Public totalProgress As Single
    Public totalString As String

    Public updMessage As String = ""

#Region "Constants"
    ''' <summary>
    ''' Shown in the form's version label, and used as the current version when version.dat has no
    ''' first line.
    ''' </summary>
    Public Const CompiledVersion As String = "1.07"
    Public Const TitleString As String = "The Odyssey Online Classic"
    Public Const ServerIP As String = "patch.example"
    Public Const ServerPath As String = "/upd/"
    Public Const BinName As String = "ody.exe"
    Public Const SRAddress As String = "chat.example"

    ''' <summary>
    ''' PrintChat uses these for both the chat bitmap size and the rectangle it invalidates on
    ''' fMain.
    ''' </summary>
    Public Const TextBoxLeft As Integer = 8
    Public Const TextBoxTop As Integer = 35
    Public Const TextBoxWidth As Integer = 285
    Public Const TextBoxHeight As Integer = 156

    Public Const ProgressBar1Left As Integer = 7
    Public Const ProgressBar1Top As Integer = 202
    Public Const ProgressBar1Width As Integer = 287
    Public Const ProgressBar1Height As Integer = 23

    Public Const ProgressBar2Left As Integer = 7
    Public Const ProgressBar2Top As Integer = 234
    Public Const ProgressBar2Width As Integer = 287
    Public Const ProgressBar2Height As Integer = 23

    Public Const BLACKNESS As System.Drawing.CopyPixelOperation = Drawing.CopyPixelOperation.Blackness
    Public Const WHITENESS As Integer = &HFF0062
    Public Const SRCCOPY As CopyPixelOperation = Drawing.CopyPixelOperation.SourceCopy
    Public Const SYNCHRONIZE As Integer = &H100000
    Public Const INFINITE As Integer = -1

    Public Const WM_NCLBUTTONDOWN As Integer = &HA1
#End Region

    ''' <summary>
    ''' blnEnd is polled by the loops in DownloadFile and Update and, once True, leads to EndUpdate.
    ''' blnDone is cleared when CheckForUpdates starts and set when it finishes.
    ''' </summary>
    Public blnEnd As Boolean
    Public blnDone As Boolean

    ''' <summary>
    ''' Update sets TotalLength to the summed manifest size in bytes and TotalTime to its start time
    ''' in seconds since midnight.
    ''' </summary>
    Public TotalPos As Int32
    Public TotalLength As Int32
    Public TotalTime As Int32
    Public Retries As Int32
    ''' <summary>
    ''' Second field of the manifest's first line; it selects the 7za extraction path in UpdateMe.
    ''' </summary>
    Public updCompressed As Boolean

    Public hdcForm As Int32
    Public hdcBars As Int32

    Public ServerID As String
    Public ServerAddress As String
    Public ServerTileSet As String

    Public downloader As FileDownloader

    Public Structure GameServerData
        Public ID As String
        Public Name As String
        Public Address As String
        Public Description As String
        Public UpdateURL As String
        Public TileSet As String
        ''' <summary>
        ''' Returns an instance whose strings are empty rather than the Nothing a default structure
        ''' holds.
        ''' </summary>
        Public Shared Function CreateInstance() As GameServerData
            Dim result As New GameServerData()
            result.ID = String.Empty
            result.Name = String.Empty
            result.Address = String.Empty
            result.Description = String.Empty
            result.UpdateURL = String.Empty
            result.TileSet = String.Empty
            Return result
        End Function
    End Structure

    ''' <summary>
    ''' One chat line and the brush it is drawn with.
    ''' </summary>
    Public Structure ChatText
        Public Property Text As String
        Public Property Color As System.Drawing.Brush

        Sub New(ByVal lineText As String, ByVal lineColor As System.Drawing.Brush)
            Text = lineText
            Color = lineColor
        End Sub
    End Structure

    <STAThread()>
    Public Sub Main()
        ' Visual styles must be set before any form is created. The bitmap and list come next
        ' because PrintChat, called during CheckForUpdates, draws into them.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        txtImage = New System.Drawing.Bitmap(TextBoxWidth, TextBoxHeight)
        txtChat = New LinkedList(Of ChatText)

        fMain = New frmMain
        fMain.lblVerInfo.Text = "The Odyssey Online Updater Version: " & CompiledVersion
        fMain.Show()

        vbQuote = """"c.ToString()
        ' Sets the working directory to the executable's folder, because UPD.BAT and version.dat
        ' are opened by relative path in UpdateMe.
        System.IO.Directory.SetCurrentDirectory(My.Application.Info.DirectoryPath)

        ' The whole update runs here, before Application.Run. The form stays responsive only
        ' through the DoEvents calls in the download loops, and UpdateMe or EndUpdate may end the
        ' process before the message loop starts.
        CheckForUpdates()
        DoRegistry()

        Application.Run(fMain)
    End Sub

    ''' <summary>
    ''' Ensures version.dat exists and reads both file lists. It then replaces the updater when the
    ''' manifest version differs, and otherwise downloads the changed files.
    ''' </summary>
    Public Sub CheckForUpdates()
        Dim Input As String = ""
        Dim Message As New StringBuilder
        blnDone = False
        blnEnd = False

        fMain.btnOk.Enabled = False

        ' An empty version.dat makes CompareFiles fall back to CompiledVersion and keep every
        ' manifest file in the download list.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\version.dat") = False Then
            Dim FileHandle As Int32 = FreeFile()
            FileOpen(FileHandle, My.Application.Info.DirectoryPath & "\version.dat", OpenMode.Output)
            FileClose(FileHandle)
        End If

        CompareFiles()
        ' Trimming drops stray spaces around the version text so the comparison below is not
        ' thrown off by them.
        LatestVersion = LatestVersion.Trim
        CurrentVersion = CurrentVersion.Trim
        PrintChat("Current Version is " & CurrentVersion, Brushes.White)


        ' A differing, non-empty manifest version means the updater itself is replaced. UpdateMe
        ' ends the process, so nothing after it in this branch runs.
        If CurrentVersion <> LatestVersion And LatestVersion <> "" Then
            PrintChat("Downloading new version of updater...", Brushes.Magenta)
            My.Computer.Network.DownloadFile("http://patch.example/upd/upd.bin", "updfile.tmp")

            If updCompressed = False Then
                UpdateMe(False)
            Else
                UpdateMe(True)
            End If
        Else

            PrintChat("Updater is at latest version, checking other files...", Brushes.White)
            ' Any entry left in colLatestFiles is a file whose name or version changed.
            If colLatestFiles.Count > 0 Then
                If MessageBox.Show("Would you like to read about what is new in this update?", TitleString, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    ' DownloadFile leaves the text in updfile.tmp, which is read line by line with
                    ' CRLF restored for the text box.
                    DownloadFile("whatsnew.dat", "Retrieving what's new info...")
                    With frmMessage.DefInstance
                        FileOpen(1, "updfile.tmp", OpenMode.Input)
                        Message = New StringBuilder("")
                        Do While Not EOF(1)
                            Input = LineInput(1)
                            Message.Append(Input & Chr(13) & Chr(10))
                        Loop
                        frmMessage.DefInstance.txtMessage.Text = Message.ToString()
                        FileClose(1)

                        ' Puts the caret at the start so the dialog opens at the top of the text.
                        frmMessage.DefInstance.txtMessage.SelectionStart = 0
                        frmMessage.DefInstance.ShowDialog()
                    End With
                End If

                Update()
                PrintChat("Update complete, you are at the lastest version...", Brushes.White)
            Else
                PrintChat("You are at the latest version, no update necessary...", Brushes.White)
            End If
        End If

        blnDone = True
        System.IO.Directory.SetCurrentDirectory(My.Application.Info.DirectoryPath)
    End Sub

    ''' <summary>
    ''' Lines are kept newest first; with NewLine False the text is appended to the newest line
    ''' instead of adding one. On Error Resume Next lets later steps run even when one fails, such
    ''' as appending when no line exists yet.
    ''' </summary>
    Public Sub PrintChat(ByRef st As String, ByRef Color As Brush, Optional ByVal NewLine As Boolean = True)
        On Error Resume Next

        If NewLine Then
            txtChat.AddFirst(New ChatText(st, Color))
        Else
            txtChat.First.Value = New ChatText(txtChat.First.Value.Text & st, txtChat.First.Value.Color)
        End If

        ' The bitmap is rebuilt from scratch on every call, and the old one is disposed first to
        ' release its resources.
        If txtImage IsNot Nothing Then txtImage.Dispose()
        txtImage = New Bitmap(TextBoxWidth, TextBoxHeight)
        Using g As Graphics = Graphics.FromImage(txtImage)
            Dim Pos As Single
            Dim c As Single
            Dim Size As SizeF
            Dim ChatLine As ChatText

            Size = g.MeasureString("A", fMain.Font)
            c = Size.Height
            ' Drawing starts one line height above the bottom and moves up, so the newest line
            ' sits at the bottom. If a line measures 13 pixels, rows land at 143, 130 and so on
            ' down to 13, so 11 lines fit and older ones are not drawn.
            Pos = TextBoxHeight - c

            For Each ChatLine In txtChat
                If Pos > 0 Then
                    g.DrawString(ChatLine.Text, fMain.Font, ChatLine.Color, 0, Pos)
                    Pos -= c
                Else
                    Exit For
                End If
            Next
        End Using

        ' Only the chat rectangle is invalidated, so the form repaints just that area.
        fMain.Invalidate(New System.Drawing.Rectangle(TextBoxLeft, TextBoxTop, TextBoxWidth, TextBoxHeight))

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Rebuilds both collections from the server manifest and version.dat, then leaves in
    ''' colLatestFiles only the files that need downloading.
    ''' </summary>
    Public Sub CompareFiles()
        Dim Input As String = ""
        Dim CharSplit() As String
        Dim ch As String = ""

        Dim LatestFile As clsFile
        Dim CurrentFile As clsFile

        ' Emptied one item at a time from the front; Collection indexes are 1-based.
        Do While colCurrentFiles.Count > 0
            colCurrentFiles.Remove(1)
        Loop

        Do While colLatestFiles.Count > 0
            colLatestFiles.Remove(1)
        Loop

        ' Deleting first means a failed connection leaves an empty updfile.tmp, which the reader
        ' below treats as a download error, rather than an older file.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\updfile.tmp") = True Then
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\updfile.tmp")
        End If

        DownloadFile("upd.dat", "Downloading file versions...")
        If blnEnd = True Then
            EndUpdate()
        End If

        ' The first manifest line is version, compressed flag, override address and an optional
        ' message. For example, "1.08,False,,Welcome" splits into four parts, so its upper bound
        ' of 3 sets updMessage to Welcome. Later lines containing a comma are read as name,
        ' version, size, checksum, compressed flag and extension.
        Using Reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\updfile.tmp")
            With Reader
                If Not .EndOfStream = True Then
                    ch = .ReadLine()

                    If ch.IndexOf(","c) >= 0 Then
                        CharSplit = ch.Split(","c)

                        LatestVersion = CharSplit(0)
                        ' CBool accepts True/False text or a number and throws on anything else.
                        updCompressed = CBool(CharSplit(1))
                        OverrideSRAddress = CharSplit(2)
                        If CharSplit.GetUpperBound(0) > 2 Then
                            updMessage = CharSplit(3)
                        End If

                        Do While Not .EndOfStream = True
                            ch = .ReadLine()

                            If ch.IndexOf(","c) >= 0 Then
                                CharSplit = ch.Split(","c)
                                LatestFile = New clsFile
                                LatestFile.Name = CharSplit(0)
                                LatestFile.Version = CharSplit(1)
                                LatestFile.Size = CInt(CharSplit(2))
                                LatestFile.CheckSum = CharSplit(3)
                                LatestFile.Compressed = CBool(CharSplit(4))
                                LatestFile.Extension = CharSplit(5)

                                ' Keyed by name, so a repeated name in the manifest makes Add
                                ' throw.
                                colLatestFiles.Add(LatestFile, LatestFile.Name)
                            End If
                        Loop
                    End If
                Else
                    ' End stops the process at once, with no further cleanup.
                    MessageBox.Show("There was an error downloading the update file. Try again later.", TitleString, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End
                End If
            End With
        End Using

        My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\updfile.tmp")

        ' version.dat holds the version recorded at the last update on its first line, then one
        ' name,version line per installed file.
        Using Reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\version.dat")
            With Reader
                If Not .EndOfStream = True Then
                    CurrentVersion = .ReadLine()

                    Do While Not .EndOfStream = True
                        ch = .ReadLine()
                        CharSplit = ch.Split(","c)

                        CurrentFile = New clsFile()
                        CurrentFile.Name = CharSplit(0)
                        CurrentFile.Version = CharSplit(1)
                        colCurrentFiles.Add(CurrentFile, CurrentFile.Name)
                    Loop
                End If
            End With
        End Using

        ' True only when version.dat had no lines and no earlier value was set. The file is
        ' rewritten empty and the compiled version is used instead.
        If CurrentVersion Is Nothing Then
            Dim FileHandle As Int32 = FreeFile()
            FileOpen(FileHandle, My.Application.Info.DirectoryPath & "\version.dat", OpenMode.Output)
            FileClose(FileHandle)

            CurrentVersion = CompiledVersion
        End If

        ' Removes all similar files between Latest and Current
        For Each tmpFile As clsFile In colLatestFiles
            ' A match needs both name and version to be equal, so a file listed locally at version
            ' 1 and on the server at version 2 stays in the download list.
            LatestFile = tmpFile
            For Each tmpCurrentFile As clsFile In colCurrentFiles
                CurrentFile = tmpCurrentFile
                If LatestFile.Name = CurrentFile.Name _
                And LatestFile.Version = CurrentFile.Version _
                Then
                    colLatestFiles.Remove(LatestFile.Name)
                End If
            Next
        Next

        LatestFile = Nothing
    End Sub

    ''' <summary>
    ''' Counts how many manifest entries now exist as files in the application folder; only
    ''' existence is checked.
    ''' </summary>
    Public Sub CompareLocalFiles()
        Dim Found As Boolean
        Dim FilePath As String
        Dim FoundCount As Int32 = 0

        Dim LatestFile As clsFile

        For Each tmpFile As clsFile In colLatestFiles
            LatestFile = tmpFile
            FilePath = My.Application.Info.DirectoryPath & "\" & LatestFile.Name
            Found = My.Computer.FileSystem.FileExists(FilePath)
            If Found Then
                FoundCount += 1
            End If
        Next
        ' Version data is saved before the count is checked, so it is written even when files are
        ' missing.
        SaveVersionData()

        ' For example, three entries with two files present gives 2 against 3, so the failure
        ' message is shown and the temporary files are removed.
        If FoundCount <> colLatestFiles.Count Then
            PrintChat("A few files failed to download. Please try again later..", Brushes.Red)
            DeInitialize()
        End If
    End Sub

    ''' <summary>
    ''' Removes the temporary files an update may leave behind, skipping any that are absent.
    ''' </summary>
    Public Sub DeInitialize()
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\updfile.exe") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\updfile.exe")
        End If
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\updfile.tmp") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\updfile.tmp")
        End If
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\update.bat") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\update.bat")
        End If
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\close.com") = True Then
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\close.com")
        End If

    End Sub

    ''' <summary>
    ''' Seconds is ByRef, so the caller's variable is left holding only the leftover seconds. For
    ''' 3725 the split is 1 hour, 2 minutes and 5 seconds, and it returns "1 hour 2 minutes". For
    ''' 125 it returns "3 minutes", and for 1 it returns "1 second".
    ''' </summary>
    Public Function FormatTime(ByRef Seconds As Int32) As String
        Dim Ret As String = String.Empty
        Dim Hours As Int32
        Dim Minutes As Int32

        Hours = CType(Math.Floor(Seconds / 3600), Integer)
        Minutes = CType(Math.Floor((Seconds - Hours * 3600) / 60), Integer)
        Seconds = CInt(Math.Floor(CDec(Seconds - Hours * 3600 - Minutes * 60)))

        If Hours > 0 Then
            If Hours > 1 Then
                Ret = CStr(Hours) & " hours"
            Else
                Ret = CStr(Hours) & " hour"
            End If

            If Minutes > 0 Then
                If Minutes > 1 Then
                    Ret = Ret & " " & CStr(Minutes) & " minutes"
                Else
                    Ret = Ret & " " & CStr(Minutes) & " minute"
                End If
            End If
        Else
            If Minutes > 0 Then
                Ret = CStr(Minutes + 1) & " minutes"
            Else
                If Seconds = 1 Then
                    Ret = CStr(Seconds) & " second"
                Else
                    Ret = CStr(Seconds) & " seconds"
                End If
            End If
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Overwrites version.dat in the layout CompareFiles reads. Any exception ends the method
    ''' quietly.
    ''' </summary>
    Public Sub SaveVersionData()
        Dim tmpFile As clsFile
        Try
            Using Writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(My.Application.Info.DirectoryPath & "\version.dat", False)
                With Writer
                    .WriteLine(CurrentVersion)
                    For Each tmpFile In colCurrentFiles
                        .WriteLine(tmpFile.Name & "," & tmpFile.Version)
                    Next
                End With
            End Using
        Catch ex As System.Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Writes UPD.BAT and records LatestVersion in version.dat. It then starts the batch hidden and
    ''' ends the process so the batch can overwrite the executable.
    ''' </summary>
    Public Sub UpdateMe(Optional ByRef Compressed As Boolean = False)
        Dim CharSplit() As String
        Dim ch As String = ""
        Dim VersionString As String = ""
        Dim FileHandle As Int32
        Dim tmpFile As clsFile

        ' The compressed form needs 7za.exe next to the updater so the batch can extract
        ' updfile.tmp.
        If Compressed = True Then
            PrintChat("Downloading new updater...", Brushes.Magenta)
            My.Computer.Network.DownloadFile("http://patch.example/upd/7za.exe", My.Application.Info.DirectoryPath & "\7za.exe")
        End If

        FileHandle = FreeFile()
        ' A relative path, so the batch lands in the working directory Main set to the
        ' executable's folder.
        FileOpen(FileHandle, "UPD.BAT", OpenMode.Output)

        PrintLine(FileHandle, "@ECHO OFF")
        ' ping with one echo and a 500 ms timeout serves as a short pause before the delete that
        ' follows.
        PrintLine(FileHandle, "PING 1.1.1.1 -n 1 -w 500 >NUL")
        PrintLine(FileHandle, "DEL " & vbQuote & My.Application.Info.DirectoryPath & vbQuote & "\odyssey.exe" & vbQuote)

        If Compressed = False Then
            PrintLine(FileHandle, "COPY /Y /B " & vbQuote & My.Application.Info.DirectoryPath & "\updfile.tmp " & vbQuote & " " & vbQuote & My.Application.Info.DirectoryPath & "\odyssey.exe" & vbQuote)
        Else
            ' x extracts, -bd hides the progress indicator and -y answers yes to prompts, so
            ' overwriting needs no input.
            PrintLine(FileHandle, vbQuote & My.Application.Info.DirectoryPath & "\" & "7za.exe" & vbQuote & " x -bd -y " & vbQuote & My.Application.Info.DirectoryPath & "\updfile.tmp" & vbQuote)
            PrintLine(FileHandle, "DEL " & vbQuote & My.Application.Info.DirectoryPath & "\7za.exe" & vbQuote)
        End If

        PrintLine(FileHandle, "DEL " & vbQuote & My.Application.Info.DirectoryPath & "\updfile.tmp" & vbQuote)
        PrintLine(FileHandle, "PING 1.1.1.1 -n 1 -w 500 >NUL")
        ' Launches the new executable; the batch then deletes itself.
        PrintLine(FileHandle, vbQuote & My.Application.Info.DirectoryPath & "\odyssey.exe" & vbQuote)
        PrintLine(FileHandle, "DEL " & vbQuote & My.Application.Info.DirectoryPath & "\Upd.bat" & vbQuote)
        FileClose(FileHandle)

        ' Reloads the installed-file list from version.dat so the file can be rewritten with the
        ' new version on its first line while keeping the file entries.
        Do While colCurrentFiles.Count > 0
            colCurrentFiles.Remove(1)
        Loop

        FileHandle = FreeFile()
        FileOpen(FileHandle, "version.dat", OpenMode.Input)
        If Not EOF(FileHandle) Then
            VersionString = LineInput(FileHandle)
            Do While Not EOF(FileHandle)
                ch = LineInput(FileHandle)
                CharSplit = ch.Split(","c)

                tmpFile = New clsFile()
                tmpFile.Name = CharSplit(0)
                tmpFile.Version = CharSplit(1)
                colCurrentFiles.Add(tmpFile, tmpFile.Name)
            Loop
        End If
        FileClose(FileHandle)

        FileHandle = FreeFile()
        FileOpen(FileHandle, My.Application.Info.DirectoryPath & "\version.dat", OpenMode.Output)
        ' Writing LatestVersion first means the next run sees matching versions and moves on to
        ' the file check instead of replacing the updater again.
        PrintLine(FileHandle, LatestVersion)
        For Each tmpFile In colCurrentFiles
            PrintLine(FileHandle, tmpFile.Name & "," & tmpFile.Version)
        Next
        tmpFile = Nothing

        FileClose(FileHandle)

        ' Started hidden; End then stops this process so its executable is free to be replaced.
        Dim Proc As New ProcessStartInfo("UPD.BAT")
        Proc.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start(Proc)

        End
    End Sub

    ''' <summary>
    ''' Fetches ServerPath plus FileName with a hand-written HTTP GET on port 80 and stores the
    ''' body, as text, in updfile.tmp.
    ''' </summary>
    Public Sub DownloadFile(ByVal FileName As String, ByRef Message As String)

        Dim bConnected As Boolean
        Dim ReadData As String
        Dim SendData As String
        Dim ReadStream As StreamReader
        Dim WriteStream As StreamWriter
        Dim RawData As New StringBuilder

        ReadData = ""
        SendData = ServerPath & FileName

        PrintChat("Connecting to patch server ..", Brushes.Magenta)

        Using TCPSck As New TcpClient
            Try
                TCPSck.Connect(ServerIP, 80)
            Catch ex As SocketException
                ' An unreachable server leaves TCPSck unconnected.
            End Try

            If TCPSck.Connected Then
                Dim NetStream As NetworkStream = TCPSck.GetStream()
                WriteStream = New StreamWriter(NetStream)
                ReadStream = New StreamReader(NetStream, Encoding.ASCII)

                PrintChat(Message, Brushes.Magenta)

                'Send the Message
                WriteStream.WriteLine("GET " & SendData & " HTTP/1.1")
                WriteStream.WriteLine("Host: patch.example")
                ' Connection: close makes the server end the stream after the body, which lets
                ' ReadLine return Nothing and end the loop.
                WriteStream.WriteLine("Connection: close")
                WriteStream.WriteLine("Accept: */*")
                WriteStream.WriteLine("")

                WriteStream.Flush()

                ' Cleared before reading so the append-mode write below starts a fresh file.
                If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\updfile.tmp") = True Then
                    My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\updfile.tmp")
                End If

                bConnected = False

                ' DoEvents keeps the form repainting between lines, and blnEnd lets a cancel stop
                ' the read early.
                Do While Not blnEnd And TCPSck.Connected
                    System.Windows.Forms.Application.DoEvents()
                    ReadData = ReadStream.ReadLine()

                    If ReadData Is Nothing Then
                        Exit Do
                    End If

                    ' Headers are skipped: bConnected turns True at the first empty line, which
                    ' ends the HTTP header block, and every later line is kept as body.
                    If bConnected = False Then
                        If ReadData = "" Then
                            bConnected = True
                        End If
                    Else
                        RawData.AppendLine(ReadData)
                    End If
                Loop

                WriteStream.Close()
                NetStream.Close()

                ' Collapses doubled line breaks in one pass, so body lines a, empty, b come out as
                ' a then b.
                RawData.Replace(System.Environment.NewLine() & System.Environment.NewLine(), System.Environment.NewLine())

                If RawData.Length > 0 Then
                    Using Writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(My.Application.Info.DirectoryPath & "\updfile.tmp", True)
                        With Writer
                            ' WriteLine adds one more line break after the body.
                            .WriteLine(RawData)
                        End With
                    End Using
                End If

                If blnEnd = True Then
                    EndUpdate()
                End If
            End If
        End Using

        ' Nothing received leaves an empty updfile.tmp, which the callers read as a failed download.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\updfile.tmp") = False Then
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\updfile.tmp", "", False)
        End If
    End Sub

    ''' <summary>
    ''' Stops any running FileDownloader, deletes the temporary files and ends the process, so
    ''' callers never resume after it.
    ''' </summary>
    Public Sub EndUpdate()
        If fMain.dl IsNot Nothing Then fMain.dl.Stop()
        DeInitialize()
        End
    End Sub

    Public Function GetInt(ByRef Chars As String) As Int32
        ' Reads a 16-bit value from two characters, high byte first: Chr(1) followed by Chr(44)
        ' gives 1*256+44 = 300.
        GetInt = Asc(Mid(Chars, 1, 1)(0)) * 256 + Asc(Mid(Chars, 2, 1)(0))
    End Function

    Public Function DoubleChar(ByRef Num As Int32) As String
        ' Inverse of GetInt: 300 becomes Chr(1) and Chr(44), and 65535 becomes Chr(255) and
        ' Chr(255).
        DoubleChar = Chr(CInt(Math.Floor(Num / 256))).ToString() + Chr(Num Mod 256).ToString()
    End Function

    Public Sub ChangePercent(ByRef Percent As Single, ByRef st As String)
        ' Only stores the values in module fields; nothing here draws them.
        fileProgress = Percent
        fileString = st
    End Sub

    Public Sub ChangeTotalPercent(ByRef Percent As Single, ByRef st As String)
        totalProgress = Percent
        totalString = st
    End Sub

    ''' <summary>
    ''' Downloads every entry left in colLatestFiles through FileDownloader into the application
    ''' folder, waiting in a DoEvents loop, then records LatestVersion as current.
    ''' </summary>
    Public Sub Update()
        Dim Input As String = ""
        Dim tmpFile As clsFile
        Dim fTmp As clsFile
        Dim Total As Int32 = colLatestFiles.Count

        TotalLength = 0
        TotalPos = 0

        For Each tmpFile In colLatestFiles
            ' Sum of manifest sizes; for example, files of 1000 and 2500 bytes give 3500.
            TotalLength = TotalLength + tmpFile.Size
        Next

        ' Seconds since midnight, taken as the start time.
        TotalTime = CInt(DateTime.Now.TimeOfDay.TotalSeconds())

        PrintChat("Updating " & CStr(Total) & " files ...", Brushes.White)
        PrintChat("Total update size: " & CStr(TotalLength) & " bytes", Brushes.White)

        fMain.dl = New FileDownloader(True)
        fMain.dl.LocalDirectory = My.Application.Info.DirectoryPath

        For Each fTmp In colLatestFiles
            fMain.dl.Files.Add(New FileDownloader.FileInfo("http://patch.example/upd/" & fTmp.Name))
        Next

        PrintChat("Processing files...", Brushes.LawnGreen)
        fMain.dl.Start()

        ' Polls rather than blocks so the form keeps processing messages. blnEnd leaves the loop
        ' early, and EndUpdate then ends the process.
        Do While fMain.dl.IsBusy And Not blnEnd
            System.Windows.Forms.Application.DoEvents()
        Loop

        If blnEnd = True Then
            EndUpdate()
        End If

        ' Clears the total progress, then stores LatestVersion so SaveVersionData writes it as the
        ' first line of version.dat.
        ChangeTotalPercent(0.0F, "")
        CurrentVersion = LatestVersion
        SaveVersionData()
    End Sub

End Module
