<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optionen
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.S0063 = New System.Windows.Forms.CheckBox()
        Me.NewCatRename = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'S0063
        '
        Me.S0063.Location = New System.Drawing.Point(12, 12)
        Me.S0063.Name = "S0063"
        Me.S0063.Size = New System.Drawing.Size(360, 20)
        Me.S0063.TabIndex = 0
        Me.S0063.Text = "Hotfixes vor der Integration auswählen"
        '
        'NewCatRename
        '
        Me.NewCatRename.Location = New System.Drawing.Point(12, 38)
        Me.NewCatRename.Name = "NewCatRename"
        Me.NewCatRename.Size = New System.Drawing.Size(360, 20)
        Me.NewCatRename.TabIndex = 1
        Me.NewCatRename.Text = "Kataloge als 00, 0A, ... statt 000, 001, ... benennen"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 66)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(200, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Kataloge (Datum Anzahl, ...):"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(218, 66)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(154, 13)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "* *"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(297, 92)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'optionen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 127)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.NewCatRename)
        Me.Controls.Add(Me.S0063)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "optionen"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Optionen"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents S0063 As System.Windows.Forms.CheckBox
    Friend WithEvents NewCatRename As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
