Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTipMain As System.Windows.Forms.ToolTip
    Public WithEvents btnBrowser As System.Windows.Forms.Button
	Public WithEvents picBars As System.Windows.Forms.PictureBox
    Public WithEvents btnOk As System.Windows.Forms.Button
	Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents lblVerInfo As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnBrowser = New System.Windows.Forms.Button
        Me.picBars = New System.Windows.Forms.PictureBox
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblVerInfo = New System.Windows.Forms.Label
        Me.pCurrent = New System.Windows.Forms.PictureBox
        Me.pTotal = New System.Windows.Forms.PictureBox
        CType(Me.picBars, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pCurrent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pTotal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnBrowser
        '
        Me.btnBrowser.BackColor = System.Drawing.SystemColors.Control
        Me.btnBrowser.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnBrowser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowser.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnBrowser.Location = New System.Drawing.Point(104, 264)
        Me.btnBrowser.Name = "btnBrowser"
        Me.btnBrowser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnBrowser.Size = New System.Drawing.Size(89, 33)
        Me.btnBrowser.TabIndex = 3
        Me.btnBrowser.Text = "Homepage"
        Me.btnBrowser.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnBrowser.UseVisualStyleBackColor = False
        '
        'picBars
        '
        Me.picBars.BackColor = System.Drawing.SystemColors.Control
        Me.picBars.Cursor = System.Windows.Forms.Cursors.Default
        Me.picBars.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picBars.Image = CType(resources.GetObject("picBars.Image"), System.Drawing.Image)
        Me.picBars.Location = New System.Drawing.Point(8, 40)
        Me.picBars.Name = "picBars"
        Me.picBars.Size = New System.Drawing.Size(287, 92)
        Me.picBars.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picBars.TabIndex = 2
        Me.picBars.TabStop = False
        Me.picBars.Visible = False
        '
        'btnOk
        '
        Me.btnOk.BackColor = System.Drawing.SystemColors.Control
        Me.btnOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOk.Enabled = False
        Me.btnOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOk.Location = New System.Drawing.Point(200, 264)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOk.Size = New System.Drawing.Size(97, 33)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Continue >>"
        Me.btnOk.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(8, 264)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(89, 33)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'lblVerInfo
        '
        Me.lblVerInfo.BackColor = System.Drawing.Color.Black
        Me.lblVerInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblVerInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVerInfo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblVerInfo.Location = New System.Drawing.Point(1, 301)
        Me.lblVerInfo.Name = "lblVerInfo"
        Me.lblVerInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblVerInfo.Size = New System.Drawing.Size(296, 17)
        Me.lblVerInfo.TabIndex = 4
        Me.lblVerInfo.Text = "The Odyssey Online Updater Version: 1.05"
        Me.lblVerInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pCurrent
        '
        Me.pCurrent.BackColor = System.Drawing.Color.Transparent
        Me.pCurrent.Location = New System.Drawing.Point(7, 202)
        Me.pCurrent.Name = "pCurrent"
        Me.pCurrent.Size = New System.Drawing.Size(287, 23)
        Me.pCurrent.TabIndex = 5
        Me.pCurrent.TabStop = False
        '
        'pTotal
        '
        Me.pTotal.BackColor = System.Drawing.Color.Transparent
        Me.pTotal.Location = New System.Drawing.Point(7, 234)
        Me.pTotal.Name = "pTotal"
        Me.pTotal.Size = New System.Drawing.Size(287, 22)
        Me.pTotal.TabIndex = 6
        Me.pTotal.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(300, 320)
        Me.ControlBox = False
        Me.Controls.Add(Me.pTotal)
        Me.Controls.Add(Me.pCurrent)
        Me.Controls.Add(Me.btnBrowser)
        Me.Controls.Add(Me.picBars)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblVerInfo)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "The Odyssey Online Classic"
        CType(Me.picBars, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pCurrent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pTotal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
	Friend WithEvents pCurrent As System.Windows.Forms.PictureBox
	Friend WithEvents pTotal As System.Windows.Forms.PictureBox
#End Region 
End Class
