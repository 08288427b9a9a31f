''' <summary>
''' Shows the plug-in's description, version and author. Closing it lets the menu open it again.
''' </summary>
Public Class frmAbout

    Public Sub New()
        InitializeComponent()
        Dim plugin As New mwHYDROGEIOSInterface
        Text = "About " & plugin.Name
        lblAbout.Text = plugin.Description & vbCrLf & "Version " & plugin.Version & vbCrLf & plugin.Author
    End Sub

    Private Sub frmAbout_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Aboutcreated = False
    End Sub
End Class
