' Runs the updater window: the FileDownloader held in dl raises events that this form turns into
' chat lines, version bookkeeping and two hand-drawn progress bars. Each bar is rebuilt as a fresh
' bitmap cut from the picBars sprite sheet. In that sheet, the strips at y 0 and 23 are the empty
' file and total bars, and the strips at y 46 and 69 are their filled versions. When a file
' succeeds, its version is copied from colLatestFiles into colCurrentFiles and saved; when all
' downloads complete, the bars are cleared and CompareLocalFiles runs. The OK button then opens a
' game-server picker built from GServer.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class frmMain
	Inherits System.Windows.Forms.Form

#Region "Upgrade Support "
	Private Shared m_vb6FormDefInstance As frmMain
	Private Shared m_InitializingDefInstance As Boolean
	''' <summary>
	''' Creates the form again whenever the stored one is missing or disposed; the flag set around
	''' New tells the constructor to register itself as the default.
	''' </summary>
	Public Shared Property DefInstance() As frmMain
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmMain()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmMain)
			m_vb6FormDefInstance = Value
		End Set
	End Property
#End Region

	Public Sub New()
		MyBase.New()
		' Only the first qualifying instance becomes the default: one made through DefInstance, or
		' one made directly when frmMain declares the assembly's entry point. Reflection failures
		' are swallowed so construction still finishes.
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				Try
					'For the start-up form, the first instance created is the default instance.
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Disposes the form as soon as it has closed.
	''' </summary>
	Private Sub ReleaseResources(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
		Dispose(True)
	End Sub

    ''' <summary>
    ''' WithEvents connects the dl_ handlers below to whichever downloader is assigned here.
    ''' </summary>
    Public WithEvents dl As FileDownloader
	
	Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
		' While the update is not done, this only sets blnEnd and leaves the window open; once
		' done, it ends the whole process with exit code 0.
		If blnDone = False Then
			blnEnd = True
		Else
			System.Environment.Exit(0)
		End If
	End Sub
	
	Private Sub btnOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOk.Click
		' Fills the picker with the first GameServerCount entries of GServer and preselects index
		' 0, which needs at least one server; with none, an error is shown instead. Either way
		' this form closes after the dialog returns.
		If GameServerCount > 0 Then 
			Dim frmGameSer As New frmGameServer
			Dim i As Integer
			For i = 0 To GameServerCount - 1
				frmGameSer.cmbServer.Items.Add(GServer(i).Name)
			Next i
			frmGameSer.cmbServer.SelectedIndex = 0
			frmGameSer.ShowDialog()
		Else
			MessageBox.Show("Error: There are no game servers currently running!", "The Odyssey Online Classic", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
		End If	
		Me.Close()
	End Sub
	
	' Keep the form moveable without a titlebar.
	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		MyBase.WndProc(m)
		' 0x84 is WM_NCHITTEST: a point the base class reports as client area (1) is reported as
		' caption (2) instead, so Windows drags the window from anywhere inside it.
		If m.Msg = &H84 Then
			If m.Result.ToInt32 = &H1 Then m.Result = CType(&H2, IntPtr)
		End If
	End Sub

	Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		'On Error Resume Next
		Dim g As Graphics = e.Graphics
		' Draws txtImage at its own size at TextBoxLeft, TextBoxTop on every repaint.
		g.DrawImage(txtImage, TextBoxLeft, TextBoxTop, txtImage.Width, txtImage.Height)
        'On Error GoTo 0
	End Sub

    Private Sub dl_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles dl.Completed
        ' Both percentages are reset, then each bar gets only its empty strip, so no fill or
        ' caption remains before CompareLocalFiles runs.
        Call ChangeTotalPercent(0.0F, "")
        Call ChangePercent(0.0F, "")

        Dim bmp As Drawing.Bitmap = New Drawing.Bitmap(ProgressBar1Width, ProgressBar1Height)
        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
        Try
            g.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 0, ProgressBar1Width, ProgressBar1Height), GraphicsUnit.Pixel)
            Me.pCurrent.Image = bmp
            bmp = New Drawing.Bitmap(ProgressBar2Width, ProgressBar2Height)
            ' The first Graphics is released before one is made for the second bitmap, since
            ' Finally only disposes the latest g.
            g.Dispose()
            g = Drawing.Graphics.FromImage(bmp)
            g.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 23, ProgressBar2Width, ProgressBar2Height), GraphicsUnit.Pixel)
            Me.pTotal.Image = bmp
        Finally
            If (g IsNot Nothing) Then g.Dispose()
        End Try

        Call CompareLocalFiles()
    End Sub

    Private Sub dl_FileDownloadFailed(ByVal sender As Object, ByVal e As System.Exception) Handles dl.FileDownloadFailed
        Call PrintChat("Error: incomplete file.", Brushes.LightSalmon, True)
    End Sub

    Private Sub dl_FileDownloadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles dl.FileDownloadStarted
        Call PrintChat("Receiving update for " & dl.CurrentFile.Name & "...", Brushes.Cyan, True)
    End Sub

    Private Sub dl_FileDownloadSucceeded(ByVal sender As Object, ByVal e As System.EventArgs) Handles dl.FileDownloadSucceeded
        Dim exists As Boolean = False
        Dim File As clsFile = Nothing
        ' The record is looked up in colLatestFiles by name; a matching entry in colCurrentFiles
        ' takes its version, otherwise the record is appended, so a name already present is not
        ' added twice before SaveVersionData runs.
        File = colLatestFiles(dl.CurrentFile.Name)
        For Each CurrentFile As clsFile In colCurrentFiles
            If CurrentFile.Name = File.Name Then
                CurrentFile.Version = File.Version
                exists = True
                Exit For
            End If
        Next
        If exists = False Then
            colCurrentFiles.Add(File)
        End If
        Call PrintChat("done", Brushes.Cyan, False)
        Call ChangePercent(0.0F, "")
        Call SaveVersionData()

    End Sub

    Private Sub dl_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dl.ProgressChanged
        ' The static flag makes a nested ProgressChanged return at once while a redraw is under
        ' way; it is cleared only at the very end.
        Static p_Rendering As Boolean
        If p_Rendering Then Exit Sub 'prevents stack overflow
        p_Rendering = True
        ' ChangePercent runs only when the file percentage differs from fileProgress, and
        ' ChangeTotalPercent only when progress is supported and dl(5) differs from totalProgress.
        ' The drawing below runs on every call using fileProgress, totalProgress and their
        ' strings.
        If Not fileProgress = dl.CurrentFilePercentage(5) Then
            Call ChangePercent(CSng(dl.CurrentFilePercentage(5)), String.Format("{0} of {1} ({2}%) - {3}/s", _
                FileDownloader.FormatSizeBinary(dl.CurrentFileProgress, 2), FileDownloader.FormatSizeBinary(dl.CurrentFileSize, 2), _
                dl.CurrentFilePercentage(0), FileDownloader.FormatSizeBinary(dl.DownloadSpeed, 2)))
        End If

        If dl.SupportsProgress = True And Not totalProgress = dl(5) Then
            Call ChangeTotalPercent(CSng(dl(5)), String.Format("Total Update - {0} of {1} ({2}%)", _
                FileDownloader.FormatSizeBinary(dl.TotalProgress, 2), FileDownloader.FormatSizeBinary(dl.TotalSize, 2), dl(0)))
        End If

        'On Error Resume Next

        Dim bmp As Drawing.Bitmap = New Drawing.Bitmap(ProgressBar1Width, ProgressBar1Height)
        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
        Try
            g.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 0, ProgressBar1Width, ProgressBar1Height), GraphicsUnit.Pixel)
            Dim width As Single
            If fileProgress > 0.0 Then
                ' Fill width scales with the percentage: at 40 with a 200-pixel bar, 80 pixels of
                ' the filled strip at y 46 cover the empty one. A value above 100 gives a width
                ' beyond the bar, and the fill is skipped.
                width = ((fileProgress / 100) * ProgressBar1Width)
                If width > 0.0 Then
                    If width <= ProgressBar1Width Then
                        g.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 46, CInt(width), ProgressBar1Height), GraphicsUnit.Pixel)
                    End If
                End If
                ' The caption is centred over the whole bar in the form's font; at zero progress
                ' neither fill nor caption is drawn.
                With Me
                    Using sf As New Drawing.StringFormat
                        sf.Alignment = Drawing.StringAlignment.Center
                        sf.LineAlignment = Drawing.StringAlignment.Center
                        g.DrawString(fileString, .Font, Brushes.White, New Rectangle(0, 0, ProgressBar1Width, ProgressBar1Height), sf)
                    End Using
                End With
            End If
            ' The previous bitmap is disposed only after the PictureBox holds the new one, so each
            ' tick frees the image it replaced.
            Dim old As Drawing.Image = pCurrent.Image
            pCurrent.Image = bmp
            If old IsNot Nothing Then old.Dispose()
        Finally
            If (g IsNot Nothing) Then g.Dispose()
        End Try

        Dim bmp2 As Drawing.Bitmap = New Drawing.Bitmap(ProgressBar2Width, ProgressBar2Height)
        Dim g2 As Drawing.Graphics = Drawing.Graphics.FromImage(bmp2)
        Try
            g2.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 23, ProgressBar2Width, ProgressBar2Height), GraphicsUnit.Pixel)
            Dim width As Single
            If totalProgress > 0.0 Then
                ' The total bar uses the same scaling with its filled strip at y 69: 25 percent of
                ' a 300-pixel bar fills 75 pixels.
                width = ((totalProgress / 100) * ProgressBar2Width)
                If width > 0.0 Then
                    If width <= ProgressBar2Width Then
                        g2.DrawImage(picBars.Image, 0, 0, New Rectangle(0, 69, CInt(width), ProgressBar2Height), GraphicsUnit.Pixel)
                    End If
                End If
                With Me
                    Using sf As New Drawing.StringFormat
                        sf.Alignment = Drawing.StringAlignment.Center
                        sf.LineAlignment = Drawing.StringAlignment.Center
                        g2.DrawString(totalString, .Font, Brushes.White, New Rectangle(0, 0, ProgressBar2Width, ProgressBar2Height), sf)
                    End Using
                End With
            End If
            Dim old As Drawing.Image = Me.pTotal.Image
            Me.pTotal.Image = bmp2
            If old IsNot Nothing Then old.Dispose()
        Finally
            If (g2 IsNot Nothing) Then g2.Dispose()
        End Try
        'On Error GoTo 0
        p_Rendering = False
    End Sub

End Class
