Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Downloads the files of Files one after another into LocalDirectory on a worker thread, and
''' raises its events on the thread that called Start.
''' </summary>
Friend Class FileDownloader

    Public Class FileInfo
        Public ReadOnly Path As String
        Public ReadOnly Name As String

        Public Sub New(ByVal path As String)
            Me.Path = path
            Name = path.Substring(path.LastIndexOf("/"c) + 1)
        End Sub
    End Class

    ''' <summary>
    ''' Each event is raised through m_Context.Send. For each file the order is FileDownloadStarted,
    ''' then one ProgressChanged for each chunk read, then either FileDownloadSucceeded or
    ''' FileDownloadFailed. Completed comes once at the end, and only if Stop was not called.
    ''' </summary>
    Public Event FileDownloadStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FileDownloadSucceeded(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FileDownloadFailed(ByVal sender As Object, ByVal e As Exception)
    Public Event Completed(ByVal sender As Object, ByVal e As EventArgs)

    Public ReadOnly Files As New List(Of FileInfo)
    Public ReadOnly SupportsProgress As Boolean
    ''' <summary>
    ''' A file that already exists there under the same Name is overwritten, because the output
    ''' stream opens with FileMode.Create.
    ''' </summary>
    Public LocalDirectory As String

    ''' <summary>
    ''' This is captured anew by each Start. Send blocks the worker thread until the handler has
    ''' returned on the thread that called Start.
    ''' </summary>
    Private m_Context As SynchronizationContext
    Private m_Busy As Boolean
    ''' <summary>
    ''' Stop sets this flag. The worker checks it before each file and before each chunk, so a stop
    ''' takes effect after the chunk in progress at most.
    ''' </summary>
    Private m_Stop As Boolean
    Private m_CurrentFile As FileInfo
    Private m_CurrentFileProgress As Long
    ''' <summary>
    ''' This holds the response's ContentLength, which is -1 when the server sends no length. It
    ''' stays 0 until the response arrives.
    ''' </summary>
    Private m_CurrentFileSize As Long
    Private m_CurrentFileStarted As DateTime
    Private m_TotalProgress As Long
    Private m_TotalSize As Long

    ''' <summary>
    ''' With progress support, the sizes of all files are asked for before the first byte, so
    ''' TotalSize is known from the start.
    ''' </summary>
    Public Sub New(ByVal supportsProgress As Boolean)
        Me.SupportsProgress = supportsProgress
    End Sub

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return m_Busy
        End Get
    End Property

    Public ReadOnly Property CurrentFile() As FileInfo
        Get
            Return m_CurrentFile
        End Get
    End Property

    Public ReadOnly Property CurrentFileProgress() As Long
        Get
            Return m_CurrentFileProgress
        End Get
    End Property

    Public ReadOnly Property CurrentFileSize() As Long
        Get
            Return m_CurrentFileSize
        End Get
    End Property

    Public ReadOnly Property TotalProgress() As Long
        Get
            Return m_TotalProgress
        End Get
    End Property

    Public ReadOnly Property TotalSize() As Long
        Get
            Return m_TotalSize
        End Get
    End Property

    ''' <summary>
    ''' Bytes a second of the current file since it started.
    ''' </summary>
    Public ReadOnly Property DownloadSpeed() As Long
        Get
            Dim seconds As Double = (DateTime.Now - m_CurrentFileStarted).TotalSeconds
            If seconds <= 0 Then Return 0
            ' For example, 1048576 bytes read after 4 seconds gives 262144.
            Return CLng(m_CurrentFileProgress / seconds)
        End Get
    End Property

    Public ReadOnly Property CurrentFilePercentage(ByVal decimals As Integer) As Double
        Get
            Return Percentage(m_CurrentFileProgress, m_CurrentFileSize, decimals)
        End Get
    End Property

    ''' <summary>
    ''' The percentage of all files.
    ''' </summary>
    Default Public ReadOnly Property TotalPercentage(ByVal decimals As Integer) As Double
        Get
            Return Percentage(m_TotalProgress, m_TotalSize, decimals)
        End Get
    End Property

    Private Shared Function Percentage(ByVal part As Long, ByVal whole As Long, ByVal decimals As Integer) As Double
        ' This covers an unknown size (-1), and a TotalSize of 0 when SupportsProgress is False.
        ' Both give 0 rather than a division by zero.
        If whole <= 0 Then Return 0
        ' For example, 512 of 2048 gives 25.
        Return Math.Round(part / whole * 100, decimals)
    End Function

    ''' <summary>
    ''' A size in binary units, for example 1536 with 2 decimals gives "1.5 KiB".
    ''' </summary>
    Public Shared Function FormatSizeBinary(ByVal size As Long, ByVal decimals As Integer) As String
        Dim units() As String = {"B", "KiB", "MiB", "GiB", "TiB"}
        Dim value As Double = size
        Dim unit As Integer = 0
        ' The loop divides until the value is below 1024 or TiB is reached. Anything larger stays
        ' in TiB, so 5 × 1024^5 bytes gives "5120 TiB".
        Do While value >= 1024 And unit < units.Length - 1
            value /= 1024
            unit += 1
        Loop
        ' Math.Round rounds a value halfway between two results to the even one.
        Return Math.Round(value, decimals) & " " & units(unit)
    End Function

    Public Sub Start()
        ' A second Start while the worker runs is ignored.
        If m_Busy Then Exit Sub
        ' The WinForms context posts to the calling thread's message loop. That thread must keep
        ' pumping messages, or every Send blocks the worker.
        m_Context = New WindowsFormsSynchronizationContext()
        m_Stop = False
        m_Busy = True
        Dim worker As New Thread(AddressOf DownloadAll)
        ' As a background thread, the worker does not keep the process alive on exit.
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        ' No event reports the stop itself. IsBusy stays True until the worker reaches the end of
        ' DownloadAll.
        m_Stop = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Each event waits until its handlers have run on the caller's
    ''' thread, so they read the state of the file it is raised for.
    ''' </summary>
    Private Sub DownloadAll()
        m_TotalProgress = 0
        m_TotalSize = 0
        ' One HEAD request is sent for each file before any download starts. Files whose size
        ' cannot be read add 0, so TotalSize can be smaller than TotalProgress grows to.
        If SupportsProgress Then
            For Each file As FileInfo In Files
                m_TotalSize += GetSize(file)
            Next
        End If

        For Each file As FileInfo In Files
            If m_Stop Then Exit For
            m_CurrentFile = file
            ' The per-file state is reset before FileDownloadStarted, so its handlers see zeros
            ' and the new CurrentFile.
            m_CurrentFileProgress = 0
            m_CurrentFileSize = 0
            m_CurrentFileStarted = DateTime.Now
            m_Context.Send(Sub(state) RaiseEvent FileDownloadStarted(Me, EventArgs.Empty), Nothing)
            Try
                ' Resources are opened in order: response, then input, then output. A request that
                ' fails therefore creates no local file.
                Using response As WebResponse = WebRequest.Create(file.Path).GetResponse(),
                      input As Stream = response.GetResponseStream(),
                      output As New FileStream(Path.Combine(LocalDirectory, file.Name), FileMode.Create)
                    m_CurrentFileSize = response.ContentLength
                    Dim buffer(8191) As Byte
                    Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                    Do While count > 0 And Not m_Stop
                        output.Write(buffer, 0, count)
                        m_CurrentFileProgress += count
                        m_TotalProgress += count
                        ' The event is raised once per chunk of up to 8192 bytes.
                        m_Context.Send(Sub(state) RaiseEvent ProgressChanged(Me, EventArgs.Empty), Nothing)
                        count = input.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
                ' A stop leaves the partial file on disk and raises neither FileDownloadSucceeded
                ' nor FileDownloadFailed.
                If m_Stop Then Exit For
                ' The check is skipped when the length is unknown (-1). With a length of 1000 and
                ' only 600 bytes read, the IOException lands in the Catch below. The 600 bytes
                ' stay counted in TotalProgress.
                If m_CurrentFileSize >= 0 And m_CurrentFileProgress <> m_CurrentFileSize Then
                    Throw New IOException("Incomplete file: " & file.Name)
                End If
                m_Context.Send(Sub(state) RaiseEvent FileDownloadSucceeded(Me, EventArgs.Empty), Nothing)
            Catch ex As Exception
                ' Any failure for this file, including the request itself, is reported here, and
                ' the loop moves on to the next file.
                m_Context.Send(Sub(state) RaiseEvent FileDownloadFailed(Me, ex), Nothing)
            End Try
        Next

        If Not m_Stop Then m_Context.Send(Sub(state) RaiseEvent Completed(Me, EventArgs.Empty), Nothing)
        ' This flag is cleared only after the Completed handlers have returned. Inside those
        ' handlers IsBusy is still True, and a call to Start there does nothing.
        m_Busy = False
    End Sub

    Private Shared Function GetSize(ByVal file As FileInfo) As Long
        Try
            Dim request As WebRequest = WebRequest.Create(file.Path)
            request.Method = "HEAD"
            Using response As WebResponse = request.GetResponse()
                ' A negative (unknown) length counts as 0.
                Return Math.Max(response.ContentLength, 0)
            End Using
        Catch ex As WebException
            ' Only a WebException is turned into 0. Other exceptions leave GetSize.
            Return 0
        End Try
    End Function
End Class
