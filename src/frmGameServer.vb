Imports System.Windows.Forms

''' <summary>
''' Lets the player choose one of the game servers in GServer and starts the game client for it.
''' </summary>
Friend Class frmGameServer
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub cmbServer_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbServer.SelectedIndexChanged
        lblDescription.Text = GServer(cmbServer.SelectedIndex).Description
    End Sub

    ''' <summary>
    ''' Starts BinName from the updater's folder with the chosen server's id, address and tile set.
    ''' </summary>
    Private Sub btnPlay_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnPlay.Click
        With GServer(cmbServer.SelectedIndex)
            ServerID = .ID
            ServerAddress = .Address
            ServerTileSet = .TileSet
        End With
        Process.Start(My.Application.Info.DirectoryPath & "\" & BinName, ServerID & " " & ServerAddress & " " & ServerTileSet)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
