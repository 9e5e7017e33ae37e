<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExport))
        Me.bt_Close = New System.Windows.Forms.Button()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblDoc = New System.Windows.Forms.Label()
        Me.Barra = New System.Windows.Forms.ProgressBar()
        Me.InfoTxt = New System.Windows.Forms.TextBox()
        Me.lblNome = New System.Windows.Forms.Label()
        Me.bt_File = New System.Windows.Forms.Button()
        Me.oSave = New System.Windows.Forms.SaveFileDialog()
        Me.bt_Export = New System.Windows.Forms.Button()
        Me.Pan_XML = New System.Windows.Forms.Panel()
        Me.chkSign = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Pan_XML.SuspendLayout()
        Me.SuspendLayout()
        '
        'bt_Close
        '
        Me.bt_Close.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bt_Close.Location = New System.Drawing.Point(746, 346)
        Me.bt_Close.Name = "bt_Close"
        Me.bt_Close.Size = New System.Drawing.Size(97, 28)
        Me.bt_Close.TabIndex = 0
        Me.bt_Close.Text = "Fechar"
        Me.bt_Close.UseVisualStyleBackColor = True
        '
        'lblInfo
        '
        Me.lblInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblInfo.Location = New System.Drawing.Point(5, 346)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(628, 28)
        Me.lblInfo.TabIndex = 18
        Me.lblInfo.Text = "..."
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDoc
        '
        Me.lblDoc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDoc.BackColor = System.Drawing.SystemColors.Desktop
        Me.lblDoc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDoc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDoc.ForeColor = System.Drawing.SystemColors.Window
        Me.lblDoc.Location = New System.Drawing.Point(5, 9)
        Me.lblDoc.Name = "lblDoc"
        Me.lblDoc.Size = New System.Drawing.Size(838, 27)
        Me.lblDoc.TabIndex = 19
        Me.lblDoc.Text = "..."
        Me.lblDoc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Barra
        '
        Me.Barra.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Barra.Location = New System.Drawing.Point(5, 333)
        Me.Barra.Name = "Barra"
        Me.Barra.Size = New System.Drawing.Size(838, 10)
        Me.Barra.TabIndex = 20
        Me.Barra.Visible = False
        '
        'InfoTxt
        '
        Me.InfoTxt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InfoTxt.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.InfoTxt.Location = New System.Drawing.Point(5, 84)
        Me.InfoTxt.Multiline = True
        Me.InfoTxt.Name = "InfoTxt"
        Me.InfoTxt.Size = New System.Drawing.Size(838, 186)
        Me.InfoTxt.TabIndex = 23
        '
        'lblNome
        '
        Me.lblNome.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNome.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblNome.Location = New System.Drawing.Point(69, 54)
        Me.lblNome.Name = "lblNome"
        Me.lblNome.Size = New System.Drawing.Size(774, 27)
        Me.lblNome.TabIndex = 22
        Me.lblNome.Text = "..."
        Me.lblNome.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'bt_File
        '
        Me.bt_File.Image = CType(resources.GetObject("bt_File.Image"), System.Drawing.Image)
        Me.bt_File.Location = New System.Drawing.Point(5, 54)
        Me.bt_File.Name = "bt_File"
        Me.bt_File.Size = New System.Drawing.Size(62, 27)
        Me.bt_File.TabIndex = 21
        Me.bt_File.UseVisualStyleBackColor = True
        '
        'oSave
        '
        '
        'bt_Export
        '
        Me.bt_Export.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bt_Export.Location = New System.Drawing.Point(639, 346)
        Me.bt_Export.Name = "bt_Export"
        Me.bt_Export.Size = New System.Drawing.Size(101, 28)
        Me.bt_Export.TabIndex = 24
        Me.bt_Export.Text = "Exportar"
        Me.bt_Export.UseVisualStyleBackColor = True
        '
        'Pan_XML
        '
        Me.Pan_XML.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Pan_XML.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Pan_XML.Controls.Add(Me.chkSign)
        Me.Pan_XML.Location = New System.Drawing.Point(5, 276)
        Me.Pan_XML.Name = "Pan_XML"
        Me.Pan_XML.Size = New System.Drawing.Size(838, 51)
        Me.Pan_XML.TabIndex = 25
        '
        'chkSign
        '
        Me.chkSign.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSign.Location = New System.Drawing.Point(8, 3)
        Me.chkSign.Name = "chkSign"
        Me.chkSign.Size = New System.Drawing.Size(821, 41)
        Me.chkSign.TabIndex = 2
        Me.chkSign.Text = "Assinar XML"
        Me.chkSign.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(144, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Exportar para o ficheiro XML "
        '
        'frmExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(848, 377)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Pan_XML)
        Me.Controls.Add(Me.Barra)
        Me.Controls.Add(Me.bt_Export)
        Me.Controls.Add(Me.InfoTxt)
        Me.Controls.Add(Me.lblNome)
        Me.Controls.Add(Me.bt_File)
        Me.Controls.Add(Me.lblDoc)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.bt_Close)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "frmExport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Exportar Invoice CIUS"
        Me.Pan_XML.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bt_Close As System.Windows.Forms.Button
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lblDoc As System.Windows.Forms.Label
    Friend WithEvents Barra As System.Windows.Forms.ProgressBar
    Friend WithEvents InfoTxt As System.Windows.Forms.TextBox
    Friend WithEvents lblNome As System.Windows.Forms.Label
    Friend WithEvents bt_File As System.Windows.Forms.Button
    Friend WithEvents oSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents bt_Export As System.Windows.Forms.Button
    Friend WithEvents Pan_XML As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents chkSign As CheckBox
End Class
