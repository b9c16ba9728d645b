Imports System.IO

''' <summary>
''' The updater's jobs, run through its own modules and forms against the stand-ins that
''' stubs/start runs. Each test starts from the state that Sub Main sets up.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly Dir As String = Global.Update.My.MyProject.Application.Info.DirectoryPath
    ''' <summary>
    ''' These are the files the patch server hands out. The tests compare the updater's downloads
    ''' with them byte for byte.
    ''' </summary>
    Private ReadOnly Served As String = Path.Combine(Dir, "..", "..", "..", "..", "stubs", "patch", "upd")

    Public Sub New()
        ' Any relative path used during a test now points into Dir.
        Directory.SetCurrentDirectory(Dir)
        ' These files may be left over from an earlier test. File.Delete does not throw when a
        ' file is missing.
        For Each name As String In {"version.dat", "updfile.tmp", "UPD.BAT", "readme.txt", "tiles.dat", "ody.args", "7za.exe"}
            File.Delete(Path.Combine(Dir, name))
        Next
        ' The modules' shared state is rebuilt for each test: chat image and lines, main form, end
        ' flag, server count and the registry buffer.
        txtImage = New Bitmap(TextBoxWidth, TextBoxHeight)
        txtChat = New LinkedList(Of ChatText)
        fMain = New frmMain
        fMain.Show()
        blnEnd = False
        GameServerCount = 0
        SRData = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        fMain.Dispose()
    End Sub

    ''' <summary>
    ''' The first line is the version of the whole update. Each further line is "name,version", as
    ''' in "readme.txt,3".
    ''' </summary>
    Private Sub WriteVersionData(ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Dir, "version.dat"), lines)
    End Sub

    Private Function ReadVersionData() As String()
        Return File.ReadAllLines(Path.Combine(Dir, "version.dat"))
    End Function

    Private Shared Function Chat() As String
        Return String.Join(vbLf, txtChat.Select(Function(line) line.Text))
    End Function

    Private Shared Function Names(ByVal files As Collection) As String()
        ' The names come back in the order of the Collection.
        Return files.Cast(Of clsFile)().Select(Function(f) f.Name).ToArray()
    End Function

    ''' <summary>
    ''' Runs action while a timer answers, once each, the modal windows that it opens, as a person
    ''' would.
    ''' </summary>
    Private Shared Sub Answering(ByVal answer As Action(Of Form), ByVal action As Action)
        ' This list records dialogs already answered, so a dialog that stays open across ticks is
        ' answered only once.
        Dim answered As New List(Of Form)
        Using timer As New Timer()
            timer.Interval = 200
            AddHandler timer.Tick,
                Sub()
                    ' The Tick handler runs on this thread while a modal dialog's message loop
                    ' inside action is running. Each tick answers at most one dialog.
                    For Each f As Form In Application.OpenForms
                        If f.Modal And Not answered.Contains(f) Then
                            answered.Add(f)
                            answer(f)
                            Exit For
                        End If
                    Next
                End Sub
            ' If action opens no modal window, it simply runs to the end.
            timer.Start()
            action()
        End Using
    End Sub

    <Fact>
    Public Sub CheckForUpdates_ReportsNoUpdateWhenVersionsAndFilesMatch()
        ' The versions match the ones the server lists (readme.txt 3, tiles.dat 5), so nothing
        ' needs to be fetched.
        WriteVersionData("1.07", "readme.txt,3", "tiles.dat,5")
        CheckForUpdates()
        Assert.Contains("Current Version is 1.07", Chat())
        Assert.Contains("You are at the latest version, no update necessary...", Chat())
        Assert.True(blnDone)
    End Sub

    <Fact>
    Public Sub CompareFiles_LeavesOutFilesWhoseNameAndVersionMatch()
        ' readme.txt matches and is left out. tiles.dat differs (4 against 5) and is listed.
        ' old.dat is not on the server and is not listed.
        WriteVersionData("1.07", "readme.txt,3", "tiles.dat,4", "old.dat,1")
        CompareFiles()
        Assert.Equal({"tiles.dat"}, Names(colLatestFiles))
        Assert.Equal("1.07", LatestVersion)
        ' An empty answer leaves an empty updfile.tmp, which CompareFiles reports as a failed download.
        DownloadFile("empty.dat", "")
        Assert.Equal("", File.ReadAllText(Path.Combine(Dir, "updfile.tmp")))
    End Sub

    <Fact>
    Public Sub CheckForUpdates_ReplacesTheUpdaterWhenItsVersionDiffers()
        ' Version 1.06 against the server's 1.07 makes CheckForUpdates replace the updater.
        WriteVersionData("1.06", "readme.txt,3")
        ' Only starting UPD.BAT fails here: it needs Windows' command interpreter.
        Assert.ThrowsAny(Of Exception)(Sub() CheckForUpdates())
        Assert.Equal(File.ReadAllBytes(Path.Combine(Served, "upd.bin")), File.ReadAllBytes(Path.Combine(Dir, "updfile.tmp")))
        Assert.Contains("COPY /Y /B", File.ReadAllText(Path.Combine(Dir, "UPD.BAT")))
        ' Only the version line is raised. The file lines are kept as they were.
        Assert.Equal({"1.07", "readme.txt,3"}, ReadVersionData())
        ' A compressed updater stays where it was fetched, and the extractor comes beside it.
        Assert.ThrowsAny(Of Exception)(Sub() UpdateMe(True))
        Assert.Equal(File.ReadAllBytes(Path.Combine(Served, "upd.bin")), File.ReadAllBytes(Path.Combine(Dir, "updfile.tmp")))
        Assert.Equal(File.ReadAllBytes(Path.Combine(Served, "7za.exe")), File.ReadAllBytes(Path.Combine(Dir, "7za.exe")))
        ' The extraction command in UPD.BAT quotes the full path of the fetched updater.
        Assert.Contains("x -bd -y """ & Dir & "\updfile.tmp""", File.ReadAllText(Path.Combine(Dir, "UPD.BAT")))
    End Sub

    <Fact>
    Public Sub CheckForUpdates_ShowsWhatIsNewOnYes()
        ' With no file lines, every served file counts as changed. Every dialog is answered Yes,
        ' and the text of frmMessage is kept.
        WriteVersionData("1.07")
        Dim message As String = Nothing
        Answering(Sub(f)
                      If TypeOf f Is frmMessage Then message = DirectCast(f, frmMessage).txtMessage.Text
                      f.DialogResult = DialogResult.Yes
                  End Sub, AddressOf CheckForUpdates)
        ' The served file's LF line ends appear as CRLF in the message box.
        Assert.Contains(File.ReadAllText(Path.Combine(Served, "whatsnew.dat")).Replace(vbLf, vbCrLf), message)
    End Sub

    <Fact>
    Public Sub Update_DownloadsTheChangedFiles()
        WriteVersionData("1.07")
        CompareFiles()
        modUpdate.Update()
        For Each name As String In {"readme.txt", "tiles.dat"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(Served, name)), File.ReadAllBytes(Path.Combine(Dir, name)))
            Assert.Contains("Receiving update for " & name & "...done", Chat())
        Next
        ' version.dat is rewritten with the version of each file fetched.
        Assert.Equal({"1.07", "readme.txt,3", "tiles.dat,5"}, ReadVersionData())
        Assert.DoesNotContain("failed", Chat())
    End Sub

    <Fact>
    Public Sub Update_ReportsAFileTheServerLacks()
        WriteVersionData("1.07", "readme.txt,3", "tiles.dat,5")
        CompareFiles()
        ' The file is added under its name as the key, so Update also tries to fetch it.
        colLatestFiles.Add(New clsFile With {.Name = "missing.dat", .Version = "1"}, "missing.dat")
        modUpdate.Update()
        Assert.Contains("Error: incomplete file.", Chat())
        Assert.Contains("A few files failed to download. Please try again later..", Chat())
        ' The failed file is not written to version.dat, and the other lines stay.
        Assert.Equal({"1.07", "readme.txt,3", "tiles.dat,5"}, ReadVersionData())
    End Sub

    <Fact>
    Public Sub Update_KeepsTheFilesItDidNotFetchInVersionData()
        ' As after a run that fetched both files, with readme.txt changed on the server since.
        WriteVersionData("1.07", "readme.txt,2", "tiles.dat,5")
        CompareFiles()
        modUpdate.Update()
        ' readme.txt is raised to 3, and tiles.dat, which was not fetched, keeps its line.
        Assert.Equal({"1.07", "readme.txt,3", "tiles.dat,5"}, ReadVersionData())
        CompareFiles()
        ' A second comparison finds nothing more to fetch.
        Assert.Empty(Names(colLatestFiles))
    End Sub

    <Fact>
    Public Sub DoRegistry_ReadsTheServerList()
        DoRegistry()
        Assert.Equal(2, GameServerCount)
        ' The tile set is compared as text, though the registry sends it as one character.
        Assert.Equal({"Stand-in Server One", "127.0.0.1:5750", "1"}, {GServer(0).Name, GServer(0).Address, GServer(0).TileSet})
        Assert.Equal({"Stand-in Server Two", "127.0.0.1:5751", "2"}, {GServer(1).Name, GServer(1).Address, GServer(1).TileSet})
        Assert.Contains("Click continue to play!", Chat())
        Assert.True(fMain.btnOk.Enabled)
    End Sub

    <Fact>
    Public Sub ReadSRData_WaitsForWholePacketsAndGivesAMissingTileSetAsZero()
        ' The body has type 4, then five fields, each followed by Chr(0), and nothing after the
        ' fifth separator. It is 22 characters long.
        Dim body As String = Chr(4) & "7" & Chr(0) & "host" & Chr(0) & "Name" & Chr(0) & "Text" & Chr(0) & "url" & Chr(0)
        Dim packet As String = DoubleChar(body.Length) & body
        ' The first 9 characters are only part of the packet, so no server is added yet.
        ReadSRData(packet.Substring(0, 9))
        Assert.Equal(0, GameServerCount)
        ' The rest of the first packet and a whole second packet arrive together. Both are read,
        ' and the empty buffer shows that nothing was left over.
        ReadSRData(packet.Substring(9) & packet)
        Assert.Equal(2, GameServerCount)
        Assert.Equal({"7", "host", "Name", "Text", "url", "0"}, {GServer(1).ID, GServer(1).Address, GServer(1).Name, GServer(1).Description, GServer(1).UpdateURL, GServer(1).TileSet})
        Assert.Equal("", SRData)
        ' Without the fifth separator there is no tile set either.
        body = body.TrimEnd(Chr(0))
        ReadSRData(DoubleChar(body.Length) & body)
        Assert.Equal("0", GServer(2).TileSet)
    End Sub

    <Fact>
    Public Sub Continue_StartsTheGameForTheChosenServer()
        ' The server list must be loaded before btnOk opens frmGameServer as a modal dialog.
        DoRegistry()
        Dim description As String = Nothing
        Dim count As Integer
        Answering(Sub(f)
                      Dim dialog As frmGameServer = DirectCast(f, frmGameServer)
                      count = dialog.cmbServer.Items.Count
                      ' Choosing index 1 fires SelectedIndexChanged, which fills lblDescription.
                      dialog.cmbServer.SelectedIndex = 1
                      description = dialog.lblDescription.Text
                      dialog.btnPlay.PerformClick()
                  End Sub, AddressOf fMain.btnOk.PerformClick)
        Assert.Equal(2, count)
        Assert.Equal(GServer(1).Description, description)
        Assert.True(fMain.IsDisposed)
        Dim args As String = Path.Combine(Dir, "ody.args")
        ' The started program is waited on for up to 50 × 100 ms for ody.args to hold its
        ' arguments.
        For i As Integer = 1 To 50
            If File.Exists(args) AndAlso File.ReadAllText(args) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The expected text is ServerID, ServerAddress and ServerTileSet joined by spaces, as
        ' btnPlay_Click passes them.
        Assert.Equal("2 127.0.0.1:5751 2", File.ReadAllText(args).Trim())
    End Sub
End Class
