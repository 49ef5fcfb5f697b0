<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Reporting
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Reporting))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.emailaddress = New System.Windows.Forms.TextBox()
        Me.day0 = New System.Windows.Forms.CheckBox()
        Me.day6 = New System.Windows.Forms.CheckBox()
        Me.day5 = New System.Windows.Forms.CheckBox()
        Me.day4 = New System.Windows.Forms.CheckBox()
        Me.day3 = New System.Windows.Forms.CheckBox()
        Me.day2 = New System.Windows.Forms.CheckBox()
        Me.day1 = New System.Windows.Forms.CheckBox()
        Me.time23 = New System.Windows.Forms.CheckBox()
        Me.time22 = New System.Windows.Forms.CheckBox()
        Me.time21 = New System.Windows.Forms.CheckBox()
        Me.time20 = New System.Windows.Forms.CheckBox()
        Me.time19 = New System.Windows.Forms.CheckBox()
        Me.time18 = New System.Windows.Forms.CheckBox()
        Me.time17 = New System.Windows.Forms.CheckBox()
        Me.time16 = New System.Windows.Forms.CheckBox()
        Me.time15 = New System.Windows.Forms.CheckBox()
        Me.time14 = New System.Windows.Forms.CheckBox()
        Me.time13 = New System.Windows.Forms.CheckBox()
        Me.time12 = New System.Windows.Forms.CheckBox()
        Me.time11 = New System.Windows.Forms.CheckBox()
        Me.time10 = New System.Windows.Forms.CheckBox()
        Me.time9 = New System.Windows.Forms.CheckBox()
        Me.time8 = New System.Windows.Forms.CheckBox()
        Me.time7 = New System.Windows.Forms.CheckBox()
        Me.time6 = New System.Windows.Forms.CheckBox()
        Me.time5 = New System.Windows.Forms.CheckBox()
        Me.time4 = New System.Windows.Forms.CheckBox()
        Me.time3 = New System.Windows.Forms.CheckBox()
        Me.time2 = New System.Windows.Forms.CheckBox()
        Me.time1 = New System.Windows.Forms.CheckBox()
        Me.time0 = New System.Windows.Forms.CheckBox()
        Me.save = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.clear = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.smtp_port = New System.Windows.Forms.TextBox()
        Me.subject = New System.Windows.Forms.TextBox()
        Me.emailfrom = New System.Windows.Forms.TextBox()
        Me.smtp_server = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 63)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Send report to:"
        '
        'emailaddress
        '
        Me.emailaddress.Location = New System.Drawing.Point(131, 60)
        Me.emailaddress.Name = "emailaddress"
        Me.emailaddress.Size = New System.Drawing.Size(230, 20)
        Me.emailaddress.TabIndex = 2
        '
        'day0
        '
        Me.day0.AutoSize = True
        Me.day0.Location = New System.Drawing.Point(83, 253)
        Me.day0.Name = "day0"
        Me.day0.Size = New System.Drawing.Size(62, 17)
        Me.day0.TabIndex = 16
        Me.day0.Text = "Sunday"
        Me.day0.UseVisualStyleBackColor = True
        '
        'day6
        '
        Me.day6.AutoSize = True
        Me.day6.Location = New System.Drawing.Point(13, 253)
        Me.day6.Name = "day6"
        Me.day6.Size = New System.Drawing.Size(68, 17)
        Me.day6.TabIndex = 15
        Me.day6.Text = "Saturday"
        Me.day6.UseVisualStyleBackColor = True
        '
        'day5
        '
        Me.day5.AutoSize = True
        Me.day5.Location = New System.Drawing.Point(321, 230)
        Me.day5.Name = "day5"
        Me.day5.Size = New System.Drawing.Size(54, 17)
        Me.day5.TabIndex = 14
        Me.day5.Text = "Friday"
        Me.day5.UseVisualStyleBackColor = True
        '
        'day4
        '
        Me.day4.AutoSize = True
        Me.day4.Location = New System.Drawing.Point(245, 230)
        Me.day4.Name = "day4"
        Me.day4.Size = New System.Drawing.Size(70, 17)
        Me.day4.TabIndex = 13
        Me.day4.Text = "Thursday"
        Me.day4.UseVisualStyleBackColor = True
        '
        'day3
        '
        Me.day3.AutoSize = True
        Me.day3.Location = New System.Drawing.Point(156, 230)
        Me.day3.Name = "day3"
        Me.day3.Size = New System.Drawing.Size(83, 17)
        Me.day3.TabIndex = 12
        Me.day3.Text = "Wednesday"
        Me.day3.UseVisualStyleBackColor = True
        '
        'day2
        '
        Me.day2.AutoSize = True
        Me.day2.Location = New System.Drawing.Point(83, 230)
        Me.day2.Name = "day2"
        Me.day2.Size = New System.Drawing.Size(67, 17)
        Me.day2.TabIndex = 10
        Me.day2.Text = "Tuesday"
        Me.day2.UseVisualStyleBackColor = True
        '
        'day1
        '
        Me.day1.AutoSize = True
        Me.day1.Location = New System.Drawing.Point(13, 230)
        Me.day1.Name = "day1"
        Me.day1.Size = New System.Drawing.Size(64, 17)
        Me.day1.TabIndex = 9
        Me.day1.Text = "Monday"
        Me.day1.UseVisualStyleBackColor = True
        '
        'time23
        '
        Me.time23.AutoSize = True
        Me.time23.Location = New System.Drawing.Point(308, 382)
        Me.time23.Name = "time23"
        Me.time23.Size = New System.Drawing.Size(53, 17)
        Me.time23.TabIndex = 43
        Me.time23.Text = "23:00"
        Me.time23.UseVisualStyleBackColor = True
        '
        'time22
        '
        Me.time22.AutoSize = True
        Me.time22.Location = New System.Drawing.Point(249, 382)
        Me.time22.Name = "time22"
        Me.time22.Size = New System.Drawing.Size(53, 17)
        Me.time22.TabIndex = 42
        Me.time22.Text = "22:00"
        Me.time22.UseVisualStyleBackColor = True
        '
        'time21
        '
        Me.time21.AutoSize = True
        Me.time21.Location = New System.Drawing.Point(190, 382)
        Me.time21.Name = "time21"
        Me.time21.Size = New System.Drawing.Size(53, 17)
        Me.time21.TabIndex = 41
        Me.time21.Text = "21:00"
        Me.time21.UseVisualStyleBackColor = True
        '
        'time20
        '
        Me.time20.AutoSize = True
        Me.time20.Location = New System.Drawing.Point(131, 382)
        Me.time20.Name = "time20"
        Me.time20.Size = New System.Drawing.Size(53, 17)
        Me.time20.TabIndex = 40
        Me.time20.Text = "20:00"
        Me.time20.UseVisualStyleBackColor = True
        '
        'time19
        '
        Me.time19.AutoSize = True
        Me.time19.Location = New System.Drawing.Point(72, 382)
        Me.time19.Name = "time19"
        Me.time19.Size = New System.Drawing.Size(53, 17)
        Me.time19.TabIndex = 39
        Me.time19.Text = "19:00"
        Me.time19.UseVisualStyleBackColor = True
        '
        'time18
        '
        Me.time18.AutoSize = True
        Me.time18.Location = New System.Drawing.Point(13, 382)
        Me.time18.Name = "time18"
        Me.time18.Size = New System.Drawing.Size(53, 17)
        Me.time18.TabIndex = 38
        Me.time18.Text = "18:00"
        Me.time18.UseVisualStyleBackColor = True
        '
        'time17
        '
        Me.time17.AutoSize = True
        Me.time17.Location = New System.Drawing.Point(308, 359)
        Me.time17.Name = "time17"
        Me.time17.Size = New System.Drawing.Size(53, 17)
        Me.time17.TabIndex = 37
        Me.time17.Text = "17:00"
        Me.time17.UseVisualStyleBackColor = True
        '
        'time16
        '
        Me.time16.AutoSize = True
        Me.time16.Location = New System.Drawing.Point(249, 359)
        Me.time16.Name = "time16"
        Me.time16.Size = New System.Drawing.Size(53, 17)
        Me.time16.TabIndex = 36
        Me.time16.Text = "16:00"
        Me.time16.UseVisualStyleBackColor = True
        '
        'time15
        '
        Me.time15.AutoSize = True
        Me.time15.Location = New System.Drawing.Point(190, 359)
        Me.time15.Name = "time15"
        Me.time15.Size = New System.Drawing.Size(53, 17)
        Me.time15.TabIndex = 35
        Me.time15.Text = "15:00"
        Me.time15.UseVisualStyleBackColor = True
        '
        'time14
        '
        Me.time14.AutoSize = True
        Me.time14.Location = New System.Drawing.Point(131, 359)
        Me.time14.Name = "time14"
        Me.time14.Size = New System.Drawing.Size(53, 17)
        Me.time14.TabIndex = 34
        Me.time14.Text = "14:00"
        Me.time14.UseVisualStyleBackColor = True
        '
        'time13
        '
        Me.time13.AutoSize = True
        Me.time13.Location = New System.Drawing.Point(72, 359)
        Me.time13.Name = "time13"
        Me.time13.Size = New System.Drawing.Size(53, 17)
        Me.time13.TabIndex = 33
        Me.time13.Text = "13:00"
        Me.time13.UseVisualStyleBackColor = True
        '
        'time12
        '
        Me.time12.AutoSize = True
        Me.time12.Location = New System.Drawing.Point(13, 359)
        Me.time12.Name = "time12"
        Me.time12.Size = New System.Drawing.Size(53, 17)
        Me.time12.TabIndex = 32
        Me.time12.Text = "12:00"
        Me.time12.UseVisualStyleBackColor = True
        '
        'time11
        '
        Me.time11.AutoSize = True
        Me.time11.Location = New System.Drawing.Point(308, 336)
        Me.time11.Name = "time11"
        Me.time11.Size = New System.Drawing.Size(53, 17)
        Me.time11.TabIndex = 31
        Me.time11.Text = "11:00"
        Me.time11.UseVisualStyleBackColor = True
        '
        'time10
        '
        Me.time10.AutoSize = True
        Me.time10.Location = New System.Drawing.Point(249, 336)
        Me.time10.Name = "time10"
        Me.time10.Size = New System.Drawing.Size(53, 17)
        Me.time10.TabIndex = 30
        Me.time10.Text = "10:00"
        Me.time10.UseVisualStyleBackColor = True
        '
        'time9
        '
        Me.time9.AutoSize = True
        Me.time9.Location = New System.Drawing.Point(190, 336)
        Me.time9.Name = "time9"
        Me.time9.Size = New System.Drawing.Size(53, 17)
        Me.time9.TabIndex = 29
        Me.time9.Text = "09:00"
        Me.time9.UseVisualStyleBackColor = True
        '
        'time8
        '
        Me.time8.AutoSize = True
        Me.time8.Location = New System.Drawing.Point(131, 336)
        Me.time8.Name = "time8"
        Me.time8.Size = New System.Drawing.Size(53, 17)
        Me.time8.TabIndex = 28
        Me.time8.Text = "08:00"
        Me.time8.UseVisualStyleBackColor = True
        '
        'time7
        '
        Me.time7.AutoSize = True
        Me.time7.Location = New System.Drawing.Point(72, 336)
        Me.time7.Name = "time7"
        Me.time7.Size = New System.Drawing.Size(53, 17)
        Me.time7.TabIndex = 27
        Me.time7.Text = "07:00"
        Me.time7.UseVisualStyleBackColor = True
        '
        'time6
        '
        Me.time6.AutoSize = True
        Me.time6.Location = New System.Drawing.Point(13, 336)
        Me.time6.Name = "time6"
        Me.time6.Size = New System.Drawing.Size(53, 17)
        Me.time6.TabIndex = 26
        Me.time6.Text = "06:00"
        Me.time6.UseVisualStyleBackColor = True
        '
        'time5
        '
        Me.time5.AutoSize = True
        Me.time5.Location = New System.Drawing.Point(308, 313)
        Me.time5.Name = "time5"
        Me.time5.Size = New System.Drawing.Size(53, 17)
        Me.time5.TabIndex = 25
        Me.time5.Text = "05:00"
        Me.time5.UseVisualStyleBackColor = True
        '
        'time4
        '
        Me.time4.AutoSize = True
        Me.time4.Location = New System.Drawing.Point(249, 313)
        Me.time4.Name = "time4"
        Me.time4.Size = New System.Drawing.Size(53, 17)
        Me.time4.TabIndex = 24
        Me.time4.Text = "04:00"
        Me.time4.UseVisualStyleBackColor = True
        '
        'time3
        '
        Me.time3.AutoSize = True
        Me.time3.Location = New System.Drawing.Point(190, 313)
        Me.time3.Name = "time3"
        Me.time3.Size = New System.Drawing.Size(53, 17)
        Me.time3.TabIndex = 23
        Me.time3.Text = "03:00"
        Me.time3.UseVisualStyleBackColor = True
        '
        'time2
        '
        Me.time2.AutoSize = True
        Me.time2.Location = New System.Drawing.Point(131, 313)
        Me.time2.Name = "time2"
        Me.time2.Size = New System.Drawing.Size(53, 17)
        Me.time2.TabIndex = 22
        Me.time2.Text = "02:00"
        Me.time2.UseVisualStyleBackColor = True
        '
        'time1
        '
        Me.time1.AutoSize = True
        Me.time1.Location = New System.Drawing.Point(72, 313)
        Me.time1.Name = "time1"
        Me.time1.Size = New System.Drawing.Size(53, 17)
        Me.time1.TabIndex = 21
        Me.time1.Text = "01:00"
        Me.time1.UseVisualStyleBackColor = True
        '
        'time0
        '
        Me.time0.AutoSize = True
        Me.time0.Location = New System.Drawing.Point(13, 313)
        Me.time0.Name = "time0"
        Me.time0.Size = New System.Drawing.Size(53, 17)
        Me.time0.TabIndex = 20
        Me.time0.Text = "00:00"
        Me.time0.UseVisualStyleBackColor = True
        '
        'save
        '
        Me.save.Location = New System.Drawing.Point(238, 426)
        Me.save.Name = "save"
        Me.save.Size = New System.Drawing.Size(75, 23)
        Me.save.TabIndex = 50
        Me.save.Text = "Save"
        Me.save.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(319, 426)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 51
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'clear
        '
        Me.clear.Location = New System.Drawing.Point(12, 426)
        Me.clear.Name = "clear"
        Me.clear.Size = New System.Drawing.Size(75, 23)
        Me.clear.TabIndex = 52
        Me.clear.Text = "Clear"
        Me.clear.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.SystemColors.Control
        Me.Button2.Location = New System.Drawing.Point(276, 164)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(85, 23)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Test"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.smtp_port)
        Me.Panel1.Controls.Add(Me.subject)
        Me.Panel1.Controls.Add(Me.emailfrom)
        Me.Panel1.Controls.Add(Me.smtp_server)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.time23)
        Me.Panel1.Controls.Add(Me.Button2)
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.time22)
        Me.Panel1.Controls.Add(Me.day0)
        Me.Panel1.Controls.Add(Me.time21)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.time20)
        Me.Panel1.Controls.Add(Me.day6)
        Me.Panel1.Controls.Add(Me.time19)
        Me.Panel1.Controls.Add(Me.time18)
        Me.Panel1.Controls.Add(Me.day5)
        Me.Panel1.Controls.Add(Me.time17)
        Me.Panel1.Controls.Add(Me.time16)
        Me.Panel1.Controls.Add(Me.day4)
        Me.Panel1.Controls.Add(Me.time15)
        Me.Panel1.Controls.Add(Me.time14)
        Me.Panel1.Controls.Add(Me.day3)
        Me.Panel1.Controls.Add(Me.time13)
        Me.Panel1.Controls.Add(Me.time12)
        Me.Panel1.Controls.Add(Me.day2)
        Me.Panel1.Controls.Add(Me.time11)
        Me.Panel1.Controls.Add(Me.time10)
        Me.Panel1.Controls.Add(Me.day1)
        Me.Panel1.Controls.Add(Me.time9)
        Me.Panel1.Controls.Add(Me.time8)
        Me.Panel1.Controls.Add(Me.time7)
        Me.Panel1.Controls.Add(Me.time6)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.time5)
        Me.Panel1.Controls.Add(Me.time4)
        Me.Panel1.Controls.Add(Me.emailaddress)
        Me.Panel1.Controls.Add(Me.time3)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.time2)
        Me.Panel1.Controls.Add(Me.time0)
        Me.Panel1.Controls.Add(Me.time1)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(389, 415)
        Me.Panel1.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 89)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 13)
        Me.Label5.TabIndex = 59
        Me.Label5.Text = "Subject:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 37)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 13)
        Me.Label4.TabIndex = 58
        Me.Label4.Text = "Send report from:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 141)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(95, 13)
        Me.Label3.TabIndex = 57
        Me.Label3.Text = "SMTP Server port:"
        '
        'smtp_port
        '
        Me.smtp_port.Location = New System.Drawing.Point(131, 138)
        Me.smtp_port.Name = "smtp_port"
        Me.smtp_port.Size = New System.Drawing.Size(53, 20)
        Me.smtp_port.TabIndex = 5
        '
        'subject
        '
        Me.subject.Location = New System.Drawing.Point(131, 86)
        Me.subject.Name = "subject"
        Me.subject.Size = New System.Drawing.Size(230, 20)
        Me.subject.TabIndex = 3
        '
        'emailfrom
        '
        Me.emailfrom.Location = New System.Drawing.Point(131, 34)
        Me.emailfrom.Name = "emailfrom"
        Me.emailfrom.Size = New System.Drawing.Size(230, 20)
        Me.emailfrom.TabIndex = 1
        '
        'smtp_server
        '
        Me.smtp_server.Location = New System.Drawing.Point(131, 112)
        Me.smtp_server.Name = "smtp_server"
        Me.smtp_server.Size = New System.Drawing.Size(230, 20)
        Me.smtp_server.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 115)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(114, 13)
        Me.Label2.TabIndex = 53
        Me.Label2.Text = "SMTP Server address:"
        '
        'Label9
        '
        Me.Label9.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(10, 283)
        Me.Label9.Margin = New System.Windows.Forms.Padding(10)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(365, 17)
        Me.Label9.TabIndex = 52
        Me.Label9.Text = "What times to send the report?"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(10, 200)
        Me.Label8.Margin = New System.Windows.Forms.Padding(10)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(365, 17)
        Me.Label8.TabIndex = 51
        Me.Label8.Text = "What days to send the report?"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(10, 10)
        Me.Label6.Margin = New System.Windows.Forms.Padding(10)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(365, 17)
        Me.Label6.TabIndex = 49
        Me.Label6.Text = "Email settings"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Reporting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(399, 457)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.clear)
        Me.Controls.Add(Me.save)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Reporting"
        Me.ShowInTaskbar = False
        Me.Text = "Reporting"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents emailaddress As System.Windows.Forms.TextBox
    Friend WithEvents day0 As System.Windows.Forms.CheckBox
    Friend WithEvents day6 As System.Windows.Forms.CheckBox
    Friend WithEvents day5 As System.Windows.Forms.CheckBox
    Friend WithEvents day4 As System.Windows.Forms.CheckBox
    Friend WithEvents day3 As System.Windows.Forms.CheckBox
    Friend WithEvents day2 As System.Windows.Forms.CheckBox
    Friend WithEvents day1 As System.Windows.Forms.CheckBox
    Friend WithEvents time23 As System.Windows.Forms.CheckBox
    Friend WithEvents time22 As System.Windows.Forms.CheckBox
    Friend WithEvents time21 As System.Windows.Forms.CheckBox
    Friend WithEvents time20 As System.Windows.Forms.CheckBox
    Friend WithEvents time19 As System.Windows.Forms.CheckBox
    Friend WithEvents time18 As System.Windows.Forms.CheckBox
    Friend WithEvents time17 As System.Windows.Forms.CheckBox
    Friend WithEvents time16 As System.Windows.Forms.CheckBox
    Friend WithEvents time15 As System.Windows.Forms.CheckBox
    Friend WithEvents time14 As System.Windows.Forms.CheckBox
    Friend WithEvents time13 As System.Windows.Forms.CheckBox
    Friend WithEvents time12 As System.Windows.Forms.CheckBox
    Friend WithEvents time11 As System.Windows.Forms.CheckBox
    Friend WithEvents time10 As System.Windows.Forms.CheckBox
    Friend WithEvents time9 As System.Windows.Forms.CheckBox
    Friend WithEvents time8 As System.Windows.Forms.CheckBox
    Friend WithEvents time7 As System.Windows.Forms.CheckBox
    Friend WithEvents time6 As System.Windows.Forms.CheckBox
    Friend WithEvents time5 As System.Windows.Forms.CheckBox
    Friend WithEvents time4 As System.Windows.Forms.CheckBox
    Friend WithEvents time3 As System.Windows.Forms.CheckBox
    Friend WithEvents time2 As System.Windows.Forms.CheckBox
    Friend WithEvents time1 As System.Windows.Forms.CheckBox
    Friend WithEvents time0 As System.Windows.Forms.CheckBox
    Friend WithEvents save As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents clear As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents smtp_server As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents smtp_port As System.Windows.Forms.TextBox
    Friend WithEvents subject As System.Windows.Forms.TextBox
    Friend WithEvents emailfrom As System.Windows.Forms.TextBox
End Class
