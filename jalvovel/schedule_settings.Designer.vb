<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class schedule_settings
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(schedule_settings))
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
        Me.schedulename_box = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'day0
        '
        Me.day0.AutoSize = True
        Me.day0.Location = New System.Drawing.Point(83, 120)
        Me.day0.Name = "day0"
        Me.day0.Size = New System.Drawing.Size(62, 17)
        Me.day0.TabIndex = 7
        Me.day0.Text = "Sunday"
        Me.day0.UseVisualStyleBackColor = True
        '
        'day6
        '
        Me.day6.AutoSize = True
        Me.day6.Location = New System.Drawing.Point(13, 120)
        Me.day6.Name = "day6"
        Me.day6.Size = New System.Drawing.Size(68, 17)
        Me.day6.TabIndex = 6
        Me.day6.Text = "Saturday"
        Me.day6.UseVisualStyleBackColor = True
        '
        'day5
        '
        Me.day5.AutoSize = True
        Me.day5.Location = New System.Drawing.Point(314, 97)
        Me.day5.Name = "day5"
        Me.day5.Size = New System.Drawing.Size(54, 17)
        Me.day5.TabIndex = 5
        Me.day5.Text = "Friday"
        Me.day5.UseVisualStyleBackColor = True
        '
        'day4
        '
        Me.day4.AutoSize = True
        Me.day4.Location = New System.Drawing.Point(245, 97)
        Me.day4.Name = "day4"
        Me.day4.Size = New System.Drawing.Size(70, 17)
        Me.day4.TabIndex = 4
        Me.day4.Text = "Thursday"
        Me.day4.UseVisualStyleBackColor = True
        '
        'day3
        '
        Me.day3.AutoSize = True
        Me.day3.Location = New System.Drawing.Point(156, 97)
        Me.day3.Name = "day3"
        Me.day3.Size = New System.Drawing.Size(83, 17)
        Me.day3.TabIndex = 3
        Me.day3.Text = "Wednesday"
        Me.day3.UseVisualStyleBackColor = True
        '
        'day2
        '
        Me.day2.AutoSize = True
        Me.day2.Location = New System.Drawing.Point(83, 97)
        Me.day2.Name = "day2"
        Me.day2.Size = New System.Drawing.Size(67, 17)
        Me.day2.TabIndex = 2
        Me.day2.Text = "Tuesday"
        Me.day2.UseVisualStyleBackColor = True
        '
        'day1
        '
        Me.day1.AutoSize = True
        Me.day1.Location = New System.Drawing.Point(13, 97)
        Me.day1.Name = "day1"
        Me.day1.Size = New System.Drawing.Size(64, 17)
        Me.day1.TabIndex = 1
        Me.day1.Text = "Monday"
        Me.day1.UseVisualStyleBackColor = True
        '
        'time23
        '
        Me.time23.AutoSize = True
        Me.time23.Location = New System.Drawing.Point(308, 249)
        Me.time23.Name = "time23"
        Me.time23.Size = New System.Drawing.Size(53, 17)
        Me.time23.TabIndex = 31
        Me.time23.Text = "23:00"
        Me.time23.UseVisualStyleBackColor = True
        '
        'time22
        '
        Me.time22.AutoSize = True
        Me.time22.Location = New System.Drawing.Point(249, 249)
        Me.time22.Name = "time22"
        Me.time22.Size = New System.Drawing.Size(53, 17)
        Me.time22.TabIndex = 30
        Me.time22.Text = "22:00"
        Me.time22.UseVisualStyleBackColor = True
        '
        'time21
        '
        Me.time21.AutoSize = True
        Me.time21.Location = New System.Drawing.Point(190, 249)
        Me.time21.Name = "time21"
        Me.time21.Size = New System.Drawing.Size(53, 17)
        Me.time21.TabIndex = 29
        Me.time21.Text = "21:00"
        Me.time21.UseVisualStyleBackColor = True
        '
        'time20
        '
        Me.time20.AutoSize = True
        Me.time20.Location = New System.Drawing.Point(131, 249)
        Me.time20.Name = "time20"
        Me.time20.Size = New System.Drawing.Size(53, 17)
        Me.time20.TabIndex = 28
        Me.time20.Text = "20:00"
        Me.time20.UseVisualStyleBackColor = True
        '
        'time19
        '
        Me.time19.AutoSize = True
        Me.time19.Location = New System.Drawing.Point(72, 249)
        Me.time19.Name = "time19"
        Me.time19.Size = New System.Drawing.Size(53, 17)
        Me.time19.TabIndex = 27
        Me.time19.Text = "19:00"
        Me.time19.UseVisualStyleBackColor = True
        '
        'time18
        '
        Me.time18.AutoSize = True
        Me.time18.Location = New System.Drawing.Point(13, 249)
        Me.time18.Name = "time18"
        Me.time18.Size = New System.Drawing.Size(53, 17)
        Me.time18.TabIndex = 26
        Me.time18.Text = "18:00"
        Me.time18.UseVisualStyleBackColor = True
        '
        'time17
        '
        Me.time17.AutoSize = True
        Me.time17.Location = New System.Drawing.Point(308, 226)
        Me.time17.Name = "time17"
        Me.time17.Size = New System.Drawing.Size(53, 17)
        Me.time17.TabIndex = 25
        Me.time17.Text = "17:00"
        Me.time17.UseVisualStyleBackColor = True
        '
        'time16
        '
        Me.time16.AutoSize = True
        Me.time16.Location = New System.Drawing.Point(249, 226)
        Me.time16.Name = "time16"
        Me.time16.Size = New System.Drawing.Size(53, 17)
        Me.time16.TabIndex = 24
        Me.time16.Text = "16:00"
        Me.time16.UseVisualStyleBackColor = True
        '
        'time15
        '
        Me.time15.AutoSize = True
        Me.time15.Location = New System.Drawing.Point(190, 226)
        Me.time15.Name = "time15"
        Me.time15.Size = New System.Drawing.Size(53, 17)
        Me.time15.TabIndex = 23
        Me.time15.Text = "15:00"
        Me.time15.UseVisualStyleBackColor = True
        '
        'time14
        '
        Me.time14.AutoSize = True
        Me.time14.Location = New System.Drawing.Point(131, 226)
        Me.time14.Name = "time14"
        Me.time14.Size = New System.Drawing.Size(53, 17)
        Me.time14.TabIndex = 22
        Me.time14.Text = "14:00"
        Me.time14.UseVisualStyleBackColor = True
        '
        'time13
        '
        Me.time13.AutoSize = True
        Me.time13.Location = New System.Drawing.Point(72, 226)
        Me.time13.Name = "time13"
        Me.time13.Size = New System.Drawing.Size(53, 17)
        Me.time13.TabIndex = 21
        Me.time13.Text = "13:00"
        Me.time13.UseVisualStyleBackColor = True
        '
        'time12
        '
        Me.time12.AutoSize = True
        Me.time12.Location = New System.Drawing.Point(13, 226)
        Me.time12.Name = "time12"
        Me.time12.Size = New System.Drawing.Size(53, 17)
        Me.time12.TabIndex = 20
        Me.time12.Text = "12:00"
        Me.time12.UseVisualStyleBackColor = True
        '
        'time11
        '
        Me.time11.AutoSize = True
        Me.time11.Location = New System.Drawing.Point(308, 203)
        Me.time11.Name = "time11"
        Me.time11.Size = New System.Drawing.Size(53, 17)
        Me.time11.TabIndex = 19
        Me.time11.Text = "11:00"
        Me.time11.UseVisualStyleBackColor = True
        '
        'time10
        '
        Me.time10.AutoSize = True
        Me.time10.Location = New System.Drawing.Point(249, 203)
        Me.time10.Name = "time10"
        Me.time10.Size = New System.Drawing.Size(53, 17)
        Me.time10.TabIndex = 18
        Me.time10.Text = "10:00"
        Me.time10.UseVisualStyleBackColor = True
        '
        'time9
        '
        Me.time9.AutoSize = True
        Me.time9.Location = New System.Drawing.Point(190, 203)
        Me.time9.Name = "time9"
        Me.time9.Size = New System.Drawing.Size(53, 17)
        Me.time9.TabIndex = 17
        Me.time9.Text = "09:00"
        Me.time9.UseVisualStyleBackColor = True
        '
        'time8
        '
        Me.time8.AutoSize = True
        Me.time8.Location = New System.Drawing.Point(131, 203)
        Me.time8.Name = "time8"
        Me.time8.Size = New System.Drawing.Size(53, 17)
        Me.time8.TabIndex = 16
        Me.time8.Text = "08:00"
        Me.time8.UseVisualStyleBackColor = True
        '
        'time7
        '
        Me.time7.AutoSize = True
        Me.time7.Location = New System.Drawing.Point(72, 203)
        Me.time7.Name = "time7"
        Me.time7.Size = New System.Drawing.Size(53, 17)
        Me.time7.TabIndex = 15
        Me.time7.Text = "07:00"
        Me.time7.UseVisualStyleBackColor = True
        '
        'time6
        '
        Me.time6.AutoSize = True
        Me.time6.Location = New System.Drawing.Point(13, 203)
        Me.time6.Name = "time6"
        Me.time6.Size = New System.Drawing.Size(53, 17)
        Me.time6.TabIndex = 14
        Me.time6.Text = "06:00"
        Me.time6.UseVisualStyleBackColor = True
        '
        'time5
        '
        Me.time5.AutoSize = True
        Me.time5.Location = New System.Drawing.Point(308, 180)
        Me.time5.Name = "time5"
        Me.time5.Size = New System.Drawing.Size(53, 17)
        Me.time5.TabIndex = 13
        Me.time5.Text = "05:00"
        Me.time5.UseVisualStyleBackColor = True
        '
        'time4
        '
        Me.time4.AutoSize = True
        Me.time4.Location = New System.Drawing.Point(249, 180)
        Me.time4.Name = "time4"
        Me.time4.Size = New System.Drawing.Size(53, 17)
        Me.time4.TabIndex = 12
        Me.time4.Text = "04:00"
        Me.time4.UseVisualStyleBackColor = True
        '
        'time3
        '
        Me.time3.AutoSize = True
        Me.time3.Location = New System.Drawing.Point(190, 180)
        Me.time3.Name = "time3"
        Me.time3.Size = New System.Drawing.Size(53, 17)
        Me.time3.TabIndex = 11
        Me.time3.Text = "03:00"
        Me.time3.UseVisualStyleBackColor = True
        '
        'time2
        '
        Me.time2.AutoSize = True
        Me.time2.Location = New System.Drawing.Point(131, 180)
        Me.time2.Name = "time2"
        Me.time2.Size = New System.Drawing.Size(53, 17)
        Me.time2.TabIndex = 10
        Me.time2.Text = "02:00"
        Me.time2.UseVisualStyleBackColor = True
        '
        'time1
        '
        Me.time1.AutoSize = True
        Me.time1.Location = New System.Drawing.Point(72, 180)
        Me.time1.Name = "time1"
        Me.time1.Size = New System.Drawing.Size(53, 17)
        Me.time1.TabIndex = 9
        Me.time1.Text = "01:00"
        Me.time1.UseVisualStyleBackColor = True
        '
        'time0
        '
        Me.time0.AutoSize = True
        Me.time0.Location = New System.Drawing.Point(13, 180)
        Me.time0.Name = "time0"
        Me.time0.Size = New System.Drawing.Size(53, 17)
        Me.time0.TabIndex = 8
        Me.time0.Text = "00:00"
        Me.time0.UseVisualStyleBackColor = True
        '
        'save
        '
        Me.save.Location = New System.Drawing.Point(239, 290)
        Me.save.Name = "save"
        Me.save.Size = New System.Drawing.Size(75, 23)
        Me.save.TabIndex = 32
        Me.save.Text = "Save"
        Me.save.UseVisualStyleBackColor = True
        '
        'schedulename_box
        '
        Me.schedulename_box.Location = New System.Drawing.Point(54, 34)
        Me.schedulename_box.Name = "schedulename_box"
        Me.schedulename_box.Size = New System.Drawing.Size(128, 20)
        Me.schedulename_box.TabIndex = 1
        Me.schedulename_box.Text = "New Schedule"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Name:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(320, 290)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 33
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.time23)
        Me.Panel1.Controls.Add(Me.day0)
        Me.Panel1.Controls.Add(Me.time22)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.time21)
        Me.Panel1.Controls.Add(Me.day6)
        Me.Panel1.Controls.Add(Me.time20)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.time19)
        Me.Panel1.Controls.Add(Me.day5)
        Me.Panel1.Controls.Add(Me.time18)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.time17)
        Me.Panel1.Controls.Add(Me.day4)
        Me.Panel1.Controls.Add(Me.time16)
        Me.Panel1.Controls.Add(Me.schedulename_box)
        Me.Panel1.Controls.Add(Me.time15)
        Me.Panel1.Controls.Add(Me.day3)
        Me.Panel1.Controls.Add(Me.time14)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.time13)
        Me.Panel1.Controls.Add(Me.day2)
        Me.Panel1.Controls.Add(Me.time12)
        Me.Panel1.Controls.Add(Me.day1)
        Me.Panel1.Controls.Add(Me.time11)
        Me.Panel1.Controls.Add(Me.time0)
        Me.Panel1.Controls.Add(Me.time10)
        Me.Panel1.Controls.Add(Me.time1)
        Me.Panel1.Controls.Add(Me.time9)
        Me.Panel1.Controls.Add(Me.time2)
        Me.Panel1.Controls.Add(Me.time8)
        Me.Panel1.Controls.Add(Me.time3)
        Me.Panel1.Controls.Add(Me.time7)
        Me.Panel1.Controls.Add(Me.time4)
        Me.Panel1.Controls.Add(Me.time6)
        Me.Panel1.Controls.Add(Me.time5)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(390, 283)
        Me.Panel1.TabIndex = 20
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(10, 150)
        Me.Label4.Margin = New System.Windows.Forms.Padding(10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(363, 17)
        Me.Label4.TabIndex = 51
        Me.Label4.Text = "What times?"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(10, 67)
        Me.Label3.Margin = New System.Windows.Forms.Padding(10)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(363, 17)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "What days?"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 10)
        Me.Label2.Margin = New System.Windows.Forms.Padding(10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(365, 17)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "Schedule details"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'schedule_settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 319)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.save)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "schedule_settings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Schedule"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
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
    Friend WithEvents schedulename_box As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
