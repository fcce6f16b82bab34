Public Class willkommen

    Private Sub willkommen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim args(My.Application.CommandLineArgs.Count - 1) As String
        My.Application.CommandLineArgs.CopyTo(args, 0)
        ' The command line is the folder of an XP source, so its case is kept.
        cmdline = Join(args)
        If cmdline = Nothing Then cmdline = ""
        If cmdline <> "" Then
            ' Automatic integration: autointegrate runs all its steps in its Load and ends.
            Me.Opacity = 0
            Me.ShowInTaskbar = False
            autointegrate.Show()
        End If
    End Sub

    Private Sub Integrieren(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        doupdate.TabControl1.SelectTab(0)
        Me.Hide()
        doupdate.Show()
    End Sub

    Private Sub Installieren(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        doupdate.TabControl1.SelectTab(2)
        Me.Hide()
        doupdate.Show()
    End Sub

    Private Sub Beenden(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Close()
    End Sub
End Class
