<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Evat_TokenSelect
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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Evat_TokenSelect))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Cmd_Active = New System.Windows.Forms.Button()
        Me.Cmd_Close = New System.Windows.Forms.Button()
        Me.usrText_IPAddr = New System.Windows.Forms.TextBox()
        Me.DataGridViewInfo = New System.Windows.Forms.DataGridView()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txt_TokenSubject = New System.Windows.Forms.RichTextBox()
        Me.Panel1.SuspendLayout()
        CType(Me.DataGridViewInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Panel1.Controls.Add(Me.Cmd_Active)
        Me.Panel1.Controls.Add(Me.Cmd_Close)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(1, 230)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.Panel1.Size = New System.Drawing.Size(732, 28)
        Me.Panel1.TabIndex = 89
        '
        'Cmd_Active
        '
        Me.Cmd_Active.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Cmd_Active.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Cmd_Active.Dock = System.Windows.Forms.DockStyle.Right
        Me.Cmd_Active.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.Cmd_Active.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Cmd_Active.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Cmd_Active.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.Cmd_Active.Location = New System.Drawing.Point(566, 2)
        Me.Cmd_Active.Name = "Cmd_Active"
        Me.Cmd_Active.Size = New System.Drawing.Size(90, 26)
        Me.Cmd_Active.TabIndex = 105
        Me.Cmd_Active.Text = "CHỌN"
        Me.Cmd_Active.UseVisualStyleBackColor = False
        '
        'Cmd_Close
        '
        Me.Cmd_Close.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Cmd_Close.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Cmd_Close.Dock = System.Windows.Forms.DockStyle.Right
        Me.Cmd_Close.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.Cmd_Close.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Cmd_Close.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Cmd_Close.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.Cmd_Close.Location = New System.Drawing.Point(656, 2)
        Me.Cmd_Close.Name = "Cmd_Close"
        Me.Cmd_Close.Size = New System.Drawing.Size(76, 26)
        Me.Cmd_Close.TabIndex = 65
        Me.Cmd_Close.Text = "ĐÓNG"
        Me.Cmd_Close.UseVisualStyleBackColor = False
        '
        'usrText_IPAddr
        '
        Me.usrText_IPAddr.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.usrText_IPAddr.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.usrText_IPAddr.Dock = System.Windows.Forms.DockStyle.Top
        Me.usrText_IPAddr.Enabled = False
        Me.usrText_IPAddr.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.usrText_IPAddr.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.usrText_IPAddr.Location = New System.Drawing.Point(1, 1)
        Me.usrText_IPAddr.Multiline = True
        Me.usrText_IPAddr.Name = "usrText_IPAddr"
        Me.usrText_IPAddr.ReadOnly = True
        Me.usrText_IPAddr.Size = New System.Drawing.Size(732, 22)
        Me.usrText_IPAddr.TabIndex = 104
        Me.usrText_IPAddr.Text = ".: GarlaRen - chọn chứng thư số "
        '
        'DataGridViewInfo
        '
        Me.DataGridViewInfo.AllowUserToAddRows = False
        Me.DataGridViewInfo.AllowUserToDeleteRows = False
        Me.DataGridViewInfo.AllowUserToResizeColumns = False
        Me.DataGridViewInfo.AllowUserToResizeRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.DataGridViewInfo.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewInfo.BackgroundColor = System.Drawing.Color.White
        Me.DataGridViewInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridViewInfo.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DataGridViewInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewInfo.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewInfo.Dock = System.Windows.Forms.DockStyle.Left
        Me.DataGridViewInfo.GridColor = System.Drawing.Color.WhiteSmoke
        Me.DataGridViewInfo.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewInfo.MultiSelect = False
        Me.DataGridViewInfo.Name = "DataGridViewInfo"
        Me.DataGridViewInfo.ReadOnly = True
        Me.DataGridViewInfo.RowHeadersVisible = False
        Me.DataGridViewInfo.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.DataGridViewInfo.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewInfo.Size = New System.Drawing.Size(460, 207)
        Me.DataGridViewInfo.TabIndex = 90
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txt_TokenSubject)
        Me.Panel2.Controls.Add(Me.DataGridViewInfo)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(1, 23)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(732, 207)
        Me.Panel2.TabIndex = 105
        '
        'txt_TokenSubject
        '
        Me.txt_TokenSubject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txt_TokenSubject.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_TokenSubject.Location = New System.Drawing.Point(460, 0)
        Me.txt_TokenSubject.Name = "txt_TokenSubject"
        Me.txt_TokenSubject.ReadOnly = True
        Me.txt_TokenSubject.Size = New System.Drawing.Size(272, 207)
        Me.txt_TokenSubject.TabIndex = 106
        Me.txt_TokenSubject.Text = ""
        '
        'Evat_TokenSelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.ClientSize = New System.Drawing.Size(734, 259)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.usrText_IPAddr)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Evat_TokenSelect"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        CType(Me.DataGridViewInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents usrText_IPAddr As TextBox
    Friend WithEvents DataGridViewInfo As DataGridView
    Friend WithEvents Cmd_Close As Button
    Friend WithEvents Cmd_Active As Button
    Friend WithEvents Panel2 As Panel
    Friend WithEvents txt_TokenSubject As RichTextBox
End Class
