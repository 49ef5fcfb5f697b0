<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Initial_Setup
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Initial_Setup))
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.ServerRadio = New System.Windows.Forms.RadioButton()
		Me.AgentRadio = New System.Windows.Forms.RadioButton()
		Me.Button1 = New System.Windows.Forms.Button()
		Me.Button2 = New System.Windows.Forms.Button()
		Me.Panel2 = New System.Windows.Forms.Panel()
		Me.Panel1.SuspendLayout()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(20, 58)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(295, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "No configuration detected, what role will this computer have?"
		'
		'Panel1
		'
		Me.Panel1.BackColor = System.Drawing.SystemColors.Window
		Me.Panel1.Controls.Add(Me.Label2)
		Me.Panel1.Controls.Add(Me.ServerRadio)
		Me.Panel1.Controls.Add(Me.AgentRadio)
		Me.Panel1.Controls.Add(Me.Label1)
		Me.Panel1.Location = New System.Drawing.Point(98, 12)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(371, 171)
		Me.Panel1.TabIndex = 3
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(18, 17)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(209, 29)
		Me.Label2.TabIndex = 3
		Me.Label2.Text = "Jalvovel Setup"
		'
		'ServerRadio
		'
		Me.ServerRadio.AutoSize = True
		Me.ServerRadio.Location = New System.Drawing.Point(49, 123)
		Me.ServerRadio.Name = "ServerRadio"
		Me.ServerRadio.Size = New System.Drawing.Size(56, 17)
		Me.ServerRadio.TabIndex = 2
		Me.ServerRadio.TabStop = True
		Me.ServerRadio.Text = "Server"
		Me.ServerRadio.UseVisualStyleBackColor = True
		'
		'AgentRadio
		'
		Me.AgentRadio.AutoSize = True
		Me.AgentRadio.Location = New System.Drawing.Point(49, 88)
		Me.AgentRadio.Name = "AgentRadio"
		Me.AgentRadio.Size = New System.Drawing.Size(53, 17)
		Me.AgentRadio.TabIndex = 1
		Me.AgentRadio.TabStop = True
		Me.AgentRadio.Text = "Agent"
		Me.AgentRadio.UseVisualStyleBackColor = True
		'
		'Button1
		'
		Me.Button1.Location = New System.Drawing.Point(313, 189)
		Me.Button1.Name = "Button1"
		Me.Button1.Size = New System.Drawing.Size(75, 23)
		Me.Button1.TabIndex = 4
		Me.Button1.Text = "Next"
		Me.Button1.UseVisualStyleBackColor = True
		'
		'Button2
		'
		Me.Button2.Location = New System.Drawing.Point(394, 189)
		Me.Button2.Name = "Button2"
		Me.Button2.Size = New System.Drawing.Size(75, 23)
		Me.Button2.TabIndex = 5
		Me.Button2.Text = "Cancel"
		Me.Button2.UseVisualStyleBackColor = True
		'
		'Panel2
		'
		Me.Panel2.BackColor = System.Drawing.SystemColors.ControlDark
		Me.Panel2.Location = New System.Drawing.Point(13, 13)
		Me.Panel2.Name = "Panel2"
		Me.Panel2.Size = New System.Drawing.Size(79, 170)
		Me.Panel2.TabIndex = 6
		'
		'Initial_Setup
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(481, 222)
		Me.Controls.Add(Me.Panel2)
		Me.Controls.Add(Me.Button2)
		Me.Controls.Add(Me.Button1)
		Me.Controls.Add(Me.Panel1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Initial_Setup"
		Me.Text = "Jalvovel.NET"
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Panel1 As System.Windows.Forms.Panel
	Friend WithEvents Button1 As System.Windows.Forms.Button
	Friend WithEvents Button2 As System.Windows.Forms.Button
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents ServerRadio As System.Windows.Forms.RadioButton
	Friend WithEvents AgentRadio As System.Windows.Forms.RadioButton
	Friend WithEvents Panel2 As System.Windows.Forms.Panel
End Class
