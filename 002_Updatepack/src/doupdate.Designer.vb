<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class doupdate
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
        Me.components = New System.ComponentModel.Container()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.browse = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox()
        Me.title = New System.Windows.Forms.Label()
        Me.detail = New System.Windows.Forms.Label()
        Me.stat = New System.Windows.Forms.Label()
        Me.pbar1 = New System.Windows.Forms.ProgressBar()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.CheckedListBox2 = New System.Windows.Forms.CheckedListBox()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.version = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.ComboBox3 = New System.Windows.Forms.ComboBox()
        Me.CheckedListBox3 = New System.Windows.Forms.CheckedListBox()
        Me.ListView2 = New System.Windows.Forms.ListView()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.ListView3 = New System.Windows.Forms.ListView()
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader()
        Me.add = New System.Windows.Forms.Button()
        Me.remove = New System.Windows.Forms.Button()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.FolderBrowse = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFile = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(0, 55)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(560, 400)
        '
        'TabPage1: integrate into an XP source
        '
        Me.TabPage1.Controls.AddRange(New System.Windows.Forms.Control() {Me.ComboBox1, Me.browse, Me.CheckedListBox1, Me.title, Me.detail, Me.stat, Me.pbar1, Me.Button2, Me.Button3, Me.Button6, Me.Button5, Me.Button1})
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Text = "Integrieren"
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Location = New System.Drawing.Point(10, 10)
        Me.ComboBox1.Size = New System.Drawing.Size(440, 21)
        Me.browse.Location = New System.Drawing.Point(456, 9)
        Me.browse.Size = New System.Drawing.Size(85, 23)
        Me.browse.Text = "Durchsuchen"
        Me.CheckedListBox1.Items.AddRange(New Object() {"Dateien kopieren", "Cabinet-Dateien entpacken", "Addons integrieren", "Dateien komprimieren", "Setup-Listen bearbeiten", "Kataloge und svcpack.inf", "Cabinet-Dateien packen"})
        Me.CheckedListBox1.Location = New System.Drawing.Point(10, 40)
        Me.CheckedListBox1.Size = New System.Drawing.Size(531, 139)
        Me.CheckedListBox1.Enabled = False
        Me.title.Location = New System.Drawing.Point(10, 190)
        Me.title.Size = New System.Drawing.Size(531, 13)
        Me.detail.Location = New System.Drawing.Point(10, 206)
        Me.detail.Size = New System.Drawing.Size(531, 13)
        Me.pbar1.Location = New System.Drawing.Point(10, 224)
        Me.pbar1.Size = New System.Drawing.Size(531, 23)
        Me.stat.Location = New System.Drawing.Point(10, 252)
        Me.stat.Size = New System.Drawing.Size(531, 13)
        Me.stat.Text = "0 %"
        Me.stat.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Button2.Location = New System.Drawing.Point(10, 340)
        Me.Button2.Size = New System.Drawing.Size(85, 23)
        Me.Button2.Text = "Optionen"
        Me.Button3.Enabled = False
        Me.Button3.Location = New System.Drawing.Point(100, 340)
        Me.Button3.Size = New System.Drawing.Size(85, 23)
        Me.Button3.Text = "Addons"
        Me.Button6.Location = New System.Drawing.Point(276, 340)
        Me.Button6.Size = New System.Drawing.Size(85, 23)
        Me.Button6.Text = "Zurück"
        Me.Button5.Enabled = False
        Me.Button5.Location = New System.Drawing.Point(366, 340)
        Me.Button5.Size = New System.Drawing.Size(85, 23)
        Me.Button5.Text = "Start"
        Me.Button1.Location = New System.Drawing.Point(456, 340)
        Me.Button1.Size = New System.Drawing.Size(85, 23)
        Me.Button1.Text = "Abbrechen"
        '
        'TabPage2: choose the hotfixes
        '
        Me.TabPage2.Controls.AddRange(New System.Windows.Forms.Control() {Me.ComboBox2, Me.CheckedListBox2, Me.Label8, Me.Label5, Me.Label6, Me.ListView1, Me.Button7, Me.Button4})
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Text = "Hotfixes"
        Me.ComboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox2.Location = New System.Drawing.Point(10, 10)
        Me.ComboBox2.Size = New System.Drawing.Size(180, 21)
        Me.CheckedListBox2.Location = New System.Drawing.Point(10, 40)
        Me.CheckedListBox2.Size = New System.Drawing.Size(180, 274)
        Me.Label8.Location = New System.Drawing.Point(10, 320)
        Me.Label8.Size = New System.Drawing.Size(180, 13)
        Me.Label5.Location = New System.Drawing.Point(200, 10)
        Me.Label5.Size = New System.Drawing.Size(341, 13)
        Me.Label5.Text = "Beschreibung des Updates:"
        Me.Label6.Location = New System.Drawing.Point(200, 28)
        Me.Label6.Size = New System.Drawing.Size(341, 80)
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.version, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(200, 114)
        Me.ListView1.Size = New System.Drawing.Size(341, 200)
        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.ColumnHeader1.Text = "Datei"
        Me.version.Text = "Version"
        Me.ColumnHeader2.Text = "Neuer in"
        Me.ColumnHeader3.Text = "Version"
        Me.Button7.Location = New System.Drawing.Point(366, 340)
        Me.Button7.Size = New System.Drawing.Size(85, 23)
        Me.Button7.Text = "OK"
        Me.Button4.Location = New System.Drawing.Point(456, 340)
        Me.Button4.Size = New System.Drawing.Size(85, 23)
        Me.Button4.Text = "Abbrechen"
        '
        'TabPage3: install on this system
        '
        Me.TabPage3.Controls.AddRange(New System.Windows.Forms.Control() {Me.ComboBox3, Me.PictureBox2, Me.CheckedListBox3, Me.Label11, Me.Label14, Me.Label13, Me.ListView2, Me.Button10, Me.Button8, Me.Button9})
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Text = "Installieren"
        Me.ComboBox3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox3.Location = New System.Drawing.Point(10, 10)
        Me.ComboBox3.Size = New System.Drawing.Size(150, 21)
        Me.PictureBox2.Location = New System.Drawing.Point(168, 10)
        Me.PictureBox2.Size = New System.Drawing.Size(22, 22)
        Me.PictureBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CheckedListBox3.Location = New System.Drawing.Point(10, 40)
        Me.CheckedListBox3.Size = New System.Drawing.Size(180, 274)
        Me.Label11.Location = New System.Drawing.Point(10, 320)
        Me.Label11.Size = New System.Drawing.Size(180, 13)
        Me.Label14.Location = New System.Drawing.Point(200, 10)
        Me.Label14.Size = New System.Drawing.Size(341, 13)
        Me.Label13.Location = New System.Drawing.Point(200, 28)
        Me.Label13.Size = New System.Drawing.Size(341, 80)
        Me.ListView2.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7})
        Me.ListView2.FullRowSelect = True
        Me.ListView2.Location = New System.Drawing.Point(200, 114)
        Me.ListView2.Size = New System.Drawing.Size(341, 200)
        Me.ListView2.View = System.Windows.Forms.View.Details
        Me.ColumnHeader4.Text = "Datei"
        Me.ColumnHeader5.Text = "Version"
        Me.ColumnHeader6.Text = "Neuer in"
        Me.ColumnHeader7.Text = "Version"
        Me.Button10.Location = New System.Drawing.Point(276, 340)
        Me.Button10.Size = New System.Drawing.Size(85, 23)
        Me.Button10.Text = "Zurück"
        Me.Button8.Location = New System.Drawing.Point(366, 340)
        Me.Button8.Size = New System.Drawing.Size(85, 23)
        Me.Button8.Text = "Installieren"
        Me.Button9.Location = New System.Drawing.Point(456, 340)
        Me.Button9.Size = New System.Drawing.Size(85, 23)
        Me.Button9.Text = "Abbrechen"
        '
        'TabPage4: add-ons
        '
        Me.TabPage4.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label15, Me.ListView3, Me.add, Me.remove, Me.LinkLabel1, Me.LinkLabel2, Me.LinkLabel3, Me.Button12})
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Text = "Addons"
        Me.Label15.Location = New System.Drawing.Point(10, 10)
        Me.Label15.Size = New System.Drawing.Size(531, 13)
        Me.Label15.Text = "Addons hinzufügen (Dialog oder Drag and Drop):"
        Me.ListView3.AllowDrop = True
        Me.ListView3.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11})
        Me.ListView3.FullRowSelect = True
        Me.ListView3.Location = New System.Drawing.Point(10, 28)
        Me.ListView3.Size = New System.Drawing.Size(531, 250)
        Me.ListView3.View = System.Windows.Forms.View.Details
        Me.ColumnHeader8.Text = "Titel"
        Me.ColumnHeader8.Width = 200
        Me.ColumnHeader9.Text = "Version"
        Me.ColumnHeader10.Text = "Größe"
        Me.ColumnHeader11.Text = "Webseite"
        Me.ColumnHeader11.Width = 200
        Me.add.Location = New System.Drawing.Point(10, 284)
        Me.add.Size = New System.Drawing.Size(85, 23)
        Me.add.Text = "Hinzufügen"
        Me.remove.Location = New System.Drawing.Point(100, 284)
        Me.remove.Size = New System.Drawing.Size(85, 23)
        Me.remove.Text = "Entfernen"
        Me.LinkLabel1.Location = New System.Drawing.Point(10, 316)
        Me.LinkLabel1.Size = New System.Drawing.Size(120, 13)
        Me.LinkLabel1.Text = "MSFN-Forum"
        Me.LinkLabel2.Location = New System.Drawing.Point(136, 316)
        Me.LinkLabel2.Size = New System.Drawing.Size(120, 13)
        Me.LinkLabel2.Text = "Addon-Forum"
        Me.LinkLabel3.Location = New System.Drawing.Point(262, 316)
        Me.LinkLabel3.Size = New System.Drawing.Size(120, 13)
        Me.LinkLabel3.Text = "Addons herunterladen"
        Me.Button12.Location = New System.Drawing.Point(456, 340)
        Me.Button12.Size = New System.Drawing.Size(85, 23)
        Me.Button12.Text = "Zurück"
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Size = New System.Drawing.Size(560, 55)
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        '
        'OpenFile
        '
        Me.OpenFile.Multiselect = True
        '
        'doupdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 455)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "doupdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Alravex's Updatepack"
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
End Class
