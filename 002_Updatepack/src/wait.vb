''' <summary>
''' Form whose load handler recolors the progress bar, and whose margin-change handler keeps pumping
''' messages until the form is hidden.
''' </summary>
Public Class wait

    Private Sub ProgressBar1_MarginChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProgressBar1.MarginChanged

        ' Exits only once Visible turns False, which DoEvents lets other handlers do meanwhile.
        Do While Me.Visible = True

            System.Windows.Forms.Application.DoEvents()
            Sleep(10)

        Loop

    End Sub

    Private Sub wait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Application.DoEvents()
        SendMessage(ProgressBar1.Handle, PBM_SETBARCOLOR, 0, RGB(83, 166, 166)) 'Balkenfarbe
        SendMessage(ProgressBar1.Handle, PBM_SETBKCOLOR, 0, RGB(255, 255, 255)) 'Hintergrund
    End Sub

End Class
