' Shows a message window whose OK button closes it. A shared default instance is built the first
' time DefInstance is read, and rebuilt once the form is disposed, which the Closed handler does
' on every close.
Imports System.Windows.Forms

Friend Class frmMessage
    Inherits System.Windows.Forms.Form

    Private Shared m_vb6FormDefInstance As frmMessage
    Private Shared m_InitializingDefInstance As Boolean

    Public Shared Property DefInstance() As frmMessage
        Get
            ' A disposed form cannot be shown again, so a closed default instance is replaced by a
            ' new one.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmMessage()
                m_InitializingDefInstance = False
            End If
            Return m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmMessage)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            ' The flag is set only while the DefInstance getter is constructing, so that instance
            ' claims the shared slot before the getter assigns it.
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
        InitializeComponent()
    End Sub

    Private Sub ReleaseResources(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Me.Dispose(True)
    End Sub

    Private Sub btnOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
End Class
