<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class autointegrate
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pbar1 = New System.Windows.Forms.ProgressBar()
        Me.title = New System.Windows.Forms.Label()
        Me.detail = New System.Windows.Forms.Label()
        Me.stat = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'pbar1
        '
        Me.pbar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbar1.Location = New System.Drawing.Point(12, 9)
        Me.pbar1.Name = "pbar1"
        Me.pbar1.Size = New System.Drawing.Size(388, 23)
        Me.pbar1.TabIndex = 0
        '
        'title
        '
        Me.title.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.title.Location = New System.Drawing.Point(9, 38)
        Me.title.Name = "title"
        Me.title.Size = New System.Drawing.Size(388, 13)
        Me.title.TabIndex = 1
        Me.title.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'detail
        '
        Me.detail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.detail.Location = New System.Drawing.Point(9, 51)
        Me.detail.Name = "detail"
        Me.detail.Size = New System.Drawing.Size(388, 13)
        Me.detail.TabIndex = 2
        Me.detail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'stat
        '
        Me.stat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stat.Location = New System.Drawing.Point(12, 64)
        Me.stat.Name = "stat"
        Me.stat.Size = New System.Drawing.Size(388, 13)
        Me.stat.TabIndex = 3
        Me.stat.Text = "0 %"
        Me.stat.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'autointegrate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(412, 86)
        Me.ControlBox = False
        Me.Controls.Add(Me.stat)
        Me.Controls.Add(Me.detail)
        Me.Controls.Add(Me.title)
        Me.Controls.Add(Me.pbar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "autointegrate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Alravex's Updatepack - Automatische Integration"
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents pbar1 As System.Windows.Forms.ProgressBar
    Public WithEvents title As System.Windows.Forms.Label
    Public WithEvents detail As System.Windows.Forms.Label
    Public WithEvents stat As System.Windows.Forms.Label
End Class
