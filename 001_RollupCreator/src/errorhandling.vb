''' <summary>
''' Dialog form that shows an exception's message and stack trace, built through the constructor
''' that takes the exception. The user can end the whole program or dismiss the dialog with an
''' Ignore result, and the two links open mail and a web page through the shell.
''' </summary>
Public Class errorhandling

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("mailto:author@mail.example")
    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start("http://www.german-nlite.de/index.php?showforum=60")
    End Sub

    Private Sub errorhandling_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The icon is copied from the first form in the application's open-forms list.
        Me.Icon = Application.OpenForms(0).Icon
    End Sub
    Public Sub New(ByVal Ex As Exception)
        InitializeComponent()
        TextBox1.Text = Ex.Message & vbNewLine & vbNewLine & Ex.StackTrace
    End Sub

    ''' <summary>
    ''' The End statement stops the process at once, so no code after the dialog's caller runs.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        End
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' The result is set before Dispose so that a caller waiting on ShowDialog reads Ignore and
        ' can carry on.
        DialogResult = Windows.Forms.DialogResult.Ignore
        Dispose()
    End Sub
End Class
