''' <summary>
''' Main window that, on loading, stores itself in the shared MainForm.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Load runs on first Show, so MainForm stays unset until the window is shown.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MainForm = Me
    End Sub
End Class
