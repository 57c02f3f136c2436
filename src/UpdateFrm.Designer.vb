<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateFrm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents cmd_Cancel As System.Windows.Forms.Button
	Public WithEvents cmd_Update As System.Windows.Forms.Button
	Public WithEvents ProgBar As System.Windows.Forms.ProgressBar
	Public WithEvents lbl_Msgs As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateFrm))
		Me.cmd_Cancel = New System.Windows.Forms.Button
		Me.cmd_Update = New System.Windows.Forms.Button
		Me.ProgBar = New System.Windows.Forms.ProgressBar
		Me.lbl_Msgs = New System.Windows.Forms.Label
		Me.SuspendLayout()
		Me.cmd_Cancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmd_Cancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmd_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmd_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.cmd_Cancel.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmd_Cancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmd_Cancel.Location = New System.Drawing.Point(177, 43)
		Me.cmd_Cancel.Name = "cmd_Cancel"
		Me.cmd_Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmd_Cancel.Size = New System.Drawing.Size(93, 28)
		Me.cmd_Cancel.TabIndex = 3
		Me.cmd_Cancel.Text = "&Cancel"
		Me.cmd_Cancel.UseVisualStyleBackColor = False
		Me.cmd_Update.BackColor = System.Drawing.SystemColors.Control
		Me.cmd_Update.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmd_Update.Enabled = False
		Me.cmd_Update.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.cmd_Update.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmd_Update.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmd_Update.Location = New System.Drawing.Point(38, 43)
		Me.cmd_Update.Name = "cmd_Update"
		Me.cmd_Update.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmd_Update.Size = New System.Drawing.Size(93, 28)
		Me.cmd_Update.TabIndex = 2
		Me.cmd_Update.Text = "&Update"
		Me.cmd_Update.UseVisualStyleBackColor = False
		Me.ProgBar.Location = New System.Drawing.Point(12, 12)
		Me.ProgBar.Name = "ProgBar"
		Me.ProgBar.Size = New System.Drawing.Size(285, 25)
		Me.ProgBar.TabIndex = 4
		Me.lbl_Msgs.BackColor = System.Drawing.Color.Transparent
		Me.lbl_Msgs.Cursor = System.Windows.Forms.Cursors.Default
		Me.lbl_Msgs.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lbl_Msgs.ForeColor = System.Drawing.Color.Red
		Me.lbl_Msgs.Location = New System.Drawing.Point(18, 84)
		Me.lbl_Msgs.Name = "lbl_Msgs"
		Me.lbl_Msgs.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lbl_Msgs.Size = New System.Drawing.Size(285, 71)
		Me.lbl_Msgs.TabIndex = 5
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmd_Cancel
		Me.ClientSize = New System.Drawing.Size(312, 164)
		Me.Controls.Add(Me.cmd_Cancel)
		Me.Controls.Add(Me.cmd_Update)
		Me.Controls.Add(Me.ProgBar)
		Me.Controls.Add(Me.lbl_Msgs)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimumSize = New System.Drawing.Size(318, 177)
		Me.Name = "UpdateFrm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Nurse's Aide (XP) Program Update"
		Me.ResumeLayout(False)
	End Sub
#End Region 
End Class
