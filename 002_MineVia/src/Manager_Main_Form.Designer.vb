<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Manager_Main_Form
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Manager_Main_Form))
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.SeeYouByeButton = New System.Windows.Forms.Button
        Me.WelcomeIntroButton = New System.Windows.Forms.Button
        Me.LinkUpButton = New System.Windows.Forms.Button
        Me.LinkDownButton = New System.Windows.Forms.Button
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.NotifyConSndTimesCountTextBox = New System.Windows.Forms.TextBox
        Me.NotifyMsgSndTimesCountTextBox = New System.Windows.Forms.TextBox
        Me.NotifyMsgCheckBox = New MineVia.My_CheckBox
        Me.NotifyConnectCheckBox = New MineVia.My_CheckBox
        Me.UnavailableCheckBox = New MineVia.My_CheckBox
        Me.MsgListSelectButton = New System.Windows.Forms.Button
        Me.SendButton = New System.Windows.Forms.Button
        Me.ToComboBox = New System.Windows.Forms.ComboBox
        Me.InputTextBox = New System.Windows.Forms.TextBox
        Me.LogTextBox = New System.Windows.Forms.TextBox
        Me.MainTabControl = New System.Windows.Forms.TabControl
        Me.Ask1Button = New System.Windows.Forms.Button
        Me.Ask2Button = New System.Windows.Forms.Button
        Me.Ask3Button = New System.Windows.Forms.Button
        Me.BlueMsgButton = New System.Windows.Forms.Button
        Me.ConfirmMsgButton = New System.Windows.Forms.Button
        Me.RelateNameButton = New System.Windows.Forms.Button
        Me.DebugButton = New System.Windows.Forms.Button
        Me.ClearBlueButton = New System.Windows.Forms.Button
        Me.CloseInactiveTabsButton = New System.Windows.Forms.Button
        Me.AxWindowsMediaPlayer1 = New AxWMPLib.AxWindowsMediaPlayer
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Splitter1
        '
        Me.Splitter1.BackColor = System.Drawing.Color.DarkGoldenrod
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(0, 367)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(609, 63)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        'SeeYouByeButton
        '
        Me.SeeYouByeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SeeYouByeButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(138, Byte), Integer), CType(CType(218, Byte), Integer))
        Me.SeeYouByeButton.Location = New System.Drawing.Point(5, 402)
        Me.SeeYouByeButton.Name = "SeeYouByeButton"
        Me.SeeYouByeButton.Size = New System.Drawing.Size(54, 23)
        Me.SeeYouByeButton.TabIndex = 11
        Me.SeeYouByeButton.Text = "SeeYouBye"
        Me.SeeYouByeButton.UseVisualStyleBackColor = False
        '
        'WelcomeIntroButton
        '
        Me.WelcomeIntroButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.WelcomeIntroButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(138, Byte), Integer), CType(CType(218, Byte), Integer))
        Me.WelcomeIntroButton.Location = New System.Drawing.Point(5, 373)
        Me.WelcomeIntroButton.Name = "WelcomeIntroButton"
        Me.WelcomeIntroButton.Size = New System.Drawing.Size(55, 23)
        Me.WelcomeIntroButton.TabIndex = 10
        Me.WelcomeIntroButton.Text = "WelcomeIntro"
        Me.WelcomeIntroButton.UseVisualStyleBackColor = False
        '
        'LinkUpButton
        '
        Me.LinkUpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkUpButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(96, Byte), Integer), CType(CType(172, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.LinkUpButton.Location = New System.Drawing.Point(72, 373)
        Me.LinkUpButton.Name = "LinkUpButton"
        Me.LinkUpButton.Size = New System.Drawing.Size(52, 23)
        Me.LinkUpButton.TabIndex = 9
        Me.LinkUpButton.Text = "Link"
        Me.LinkUpButton.UseVisualStyleBackColor = False
        '
        'LinkDownButton
        '
        Me.LinkDownButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkDownButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(96, Byte), Integer), CType(CType(172, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.LinkDownButton.Location = New System.Drawing.Point(72, 402)
        Me.LinkDownButton.Name = "LinkDownButton"
        Me.LinkDownButton.Size = New System.Drawing.Size(52, 23)
        Me.LinkDownButton.TabIndex = 8
        Me.LinkDownButton.Text = "Cmd"
        Me.LinkDownButton.UseVisualStyleBackColor = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.AxWindowsMediaPlayer1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.NotifyConSndTimesCountTextBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.NotifyMsgSndTimesCountTextBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.NotifyMsgCheckBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.NotifyConnectCheckBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.UnavailableCheckBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.MsgListSelectButton)
        Me.SplitContainer1.Panel1.Controls.Add(Me.SendButton)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ToComboBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.InputTextBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.LogTextBox)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.AutoScroll = True
        Me.SplitContainer1.Panel2.Controls.Add(Me.MainTabControl)
        Me.SplitContainer1.Size = New System.Drawing.Size(609, 367)
        Me.SplitContainer1.SplitterDistance = 302
        Me.SplitContainer1.TabIndex = 12
        '
        'NotifyConSndTimesCountTextBox
        '
        Me.NotifyConSndTimesCountTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NotifyConSndTimesCountTextBox.BackColor = System.Drawing.Color.PaleGreen
        Me.NotifyConSndTimesCountTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.NotifyConSndTimesCountTextBox.Location = New System.Drawing.Point(100, 270)
        Me.NotifyConSndTimesCountTextBox.MaxLength = 1
        Me.NotifyConSndTimesCountTextBox.Name = "NotifyConSndTimesCountTextBox"
        Me.NotifyConSndTimesCountTextBox.Size = New System.Drawing.Size(13, 20)
        Me.NotifyConSndTimesCountTextBox.TabIndex = 23
        Me.NotifyConSndTimesCountTextBox.Text = "1"
        '
        'NotifyMsgSndTimesCountTextBox
        '
        Me.NotifyMsgSndTimesCountTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NotifyMsgSndTimesCountTextBox.BackColor = System.Drawing.Color.PaleGreen
        Me.NotifyMsgSndTimesCountTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.NotifyMsgSndTimesCountTextBox.Location = New System.Drawing.Point(4, 270)
        Me.NotifyMsgSndTimesCountTextBox.MaxLength = 1
        Me.NotifyMsgSndTimesCountTextBox.Name = "NotifyMsgSndTimesCountTextBox"
        Me.NotifyMsgSndTimesCountTextBox.Size = New System.Drawing.Size(13, 20)
        Me.NotifyMsgSndTimesCountTextBox.TabIndex = 22
        Me.NotifyMsgSndTimesCountTextBox.Text = "1"
        '
        'NotifyMsgCheckBox
        '
        Me.NotifyMsgCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NotifyMsgCheckBox.AutoSize = True
        Me.NotifyMsgCheckBox.BackColor = System.Drawing.Color.PaleGreen
        Me.NotifyMsgCheckBox.Checked = True
        Me.NotifyMsgCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.NotifyMsgCheckBox.Location = New System.Drawing.Point(22, 271)
        Me.NotifyMsgCheckBox.Name = "NotifyMsgCheckBox"
        Me.NotifyMsgCheckBox.Size = New System.Drawing.Size(73, 17)
        Me.NotifyMsgCheckBox.TabIndex = 21
        Me.NotifyMsgCheckBox.Text = "notify msg"
        Me.NotifyMsgCheckBox.UseVisualStyleBackColor = False
        '
        'NotifyConnectCheckBox
        '
        Me.NotifyConnectCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NotifyConnectCheckBox.AutoSize = True
        Me.NotifyConnectCheckBox.BackColor = System.Drawing.Color.PaleGreen
        Me.NotifyConnectCheckBox.Checked = True
        Me.NotifyConnectCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.NotifyConnectCheckBox.Location = New System.Drawing.Point(119, 271)
        Me.NotifyConnectCheckBox.Name = "NotifyConnectCheckBox"
        Me.NotifyConnectCheckBox.Size = New System.Drawing.Size(87, 17)
        Me.NotifyConnectCheckBox.TabIndex = 15
        Me.NotifyConnectCheckBox.Text = "notify conect"
        Me.NotifyConnectCheckBox.UseVisualStyleBackColor = False
        '
        'UnavailableCheckBox
        '
        Me.UnavailableCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UnavailableCheckBox.AutoSize = True
        Me.UnavailableCheckBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(138, Byte), Integer), CType(CType(218, Byte), Integer))
        Me.UnavailableCheckBox.Location = New System.Drawing.Point(212, 273)
        Me.UnavailableCheckBox.Name = "UnavailableCheckBox"
        Me.UnavailableCheckBox.Size = New System.Drawing.Size(66, 17)
        Me.UnavailableCheckBox.TabIndex = 14
        Me.UnavailableCheckBox.Text = "לא זמין"
        Me.UnavailableCheckBox.UseVisualStyleBackColor = False
        '
        'MsgListSelectButton
        '
        Me.MsgListSelectButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MsgListSelectButton.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsgListSelectButton.Location = New System.Drawing.Point(129, 294)
        Me.MsgListSelectButton.Name = "MsgListSelectButton"
        Me.MsgListSelectButton.Size = New System.Drawing.Size(70, 21)
        Me.MsgListSelectButton.TabIndex = 13
        Me.MsgListSelectButton.Text = "Msg Select"
        Me.MsgListSelectButton.UseVisualStyleBackColor = False
        '
        'SendButton
        '
        Me.SendButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SendButton.BackColor = System.Drawing.Color.White
        Me.SendButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SendButton.Location = New System.Drawing.Point(81, 294)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(40, 21)
        Me.SendButton.TabIndex = 11
        Me.SendButton.Text = "Send"
        Me.SendButton.UseVisualStyleBackColor = False
        '
        'ToComboBox
        '
        Me.ToComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ToComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToComboBox.FormattingEnabled = True
        Me.ToComboBox.Items.AddRange(New Object() {"Everyone", "Single"})
        Me.ToComboBox.Location = New System.Drawing.Point(3, 295)
        Me.ToComboBox.Name = "ToComboBox"
        Me.ToComboBox.Size = New System.Drawing.Size(74, 21)
        Me.ToComboBox.TabIndex = 10
        '
        'InputTextBox
        '
        Me.InputTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InputTextBox.Location = New System.Drawing.Point(3, 318)
        Me.InputTextBox.Multiline = True
        Me.InputTextBox.Name = "InputTextBox"
        Me.InputTextBox.Size = New System.Drawing.Size(292, 45)
        Me.InputTextBox.TabIndex = 9
        Me.InputTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LogTextBox
        '
        Me.LogTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogTextBox.Location = New System.Drawing.Point(3, -2)
        Me.LogTextBox.Multiline = True
        Me.LogTextBox.Name = "LogTextBox"
        Me.LogTextBox.ReadOnly = True
        Me.LogTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogTextBox.Size = New System.Drawing.Size(297, 269)
        Me.LogTextBox.TabIndex = 8
        '
        'MainTabControl
        '
        Me.MainTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainTabControl.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.MainTabControl.Location = New System.Drawing.Point(0, 0)
        Me.MainTabControl.Multiline = True
        Me.MainTabControl.Name = "MainTabControl"
        Me.MainTabControl.SelectedIndex = 0
        Me.MainTabControl.Size = New System.Drawing.Size(299, 363)
        Me.MainTabControl.TabIndex = 0
        '
        'Ask1Button
        '
        Me.Ask1Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Ask1Button.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Ask1Button.Location = New System.Drawing.Point(227, 373)
        Me.Ask1Button.Name = "Ask1Button"
        Me.Ask1Button.Size = New System.Drawing.Size(56, 23)
        Me.Ask1Button.TabIndex = 13
        Me.Ask1Button.Text = "Ask Y/N"
        Me.Ask1Button.UseVisualStyleBackColor = False
        '
        'Ask2Button
        '
        Me.Ask2Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Ask2Button.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Ask2Button.Location = New System.Drawing.Point(227, 402)
        Me.Ask2Button.Name = "Ask2Button"
        Me.Ask2Button.Size = New System.Drawing.Size(69, 23)
        Me.Ask2Button.TabIndex = 15
        Me.Ask2Button.Text = "Ask Combo"
        Me.Ask2Button.UseVisualStyleBackColor = False
        '
        'Ask3Button
        '
        Me.Ask3Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Ask3Button.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Ask3Button.Location = New System.Drawing.Point(290, 373)
        Me.Ask3Button.Name = "Ask3Button"
        Me.Ask3Button.Size = New System.Drawing.Size(59, 23)
        Me.Ask3Button.TabIndex = 16
        Me.Ask3Button.Text = "Ask Text"
        Me.Ask3Button.UseVisualStyleBackColor = False
        '
        'BlueMsgButton
        '
        Me.BlueMsgButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BlueMsgButton.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.BlueMsgButton.Location = New System.Drawing.Point(151, 373)
        Me.BlueMsgButton.Name = "BlueMsgButton"
        Me.BlueMsgButton.Size = New System.Drawing.Size(56, 23)
        Me.BlueMsgButton.TabIndex = 17
        Me.BlueMsgButton.Text = "BlueMsg"
        Me.BlueMsgButton.UseVisualStyleBackColor = False
        '
        'ConfirmMsgButton
        '
        Me.ConfirmMsgButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ConfirmMsgButton.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.ConfirmMsgButton.Location = New System.Drawing.Point(151, 402)
        Me.ConfirmMsgButton.Name = "ConfirmMsgButton"
        Me.ConfirmMsgButton.Size = New System.Drawing.Size(70, 23)
        Me.ConfirmMsgButton.TabIndex = 18
        Me.ConfirmMsgButton.Text = "ConfirmMsg"
        Me.ConfirmMsgButton.UseVisualStyleBackColor = False
        '
        'RelateNameButton
        '
        Me.RelateNameButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RelateNameButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(138, Byte), Integer), CType(CType(218, Byte), Integer))
        Me.RelateNameButton.Location = New System.Drawing.Point(520, 373)
        Me.RelateNameButton.Name = "RelateNameButton"
        Me.RelateNameButton.Size = New System.Drawing.Size(84, 23)
        Me.RelateNameButton.TabIndex = 19
        Me.RelateNameButton.Text = "Relate Name"
        Me.RelateNameButton.UseVisualStyleBackColor = False
        '
        'DebugButton
        '
        Me.DebugButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DebugButton.BackColor = System.Drawing.Color.PaleVioletRed
        Me.DebugButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.DebugButton.Location = New System.Drawing.Point(520, 401)
        Me.DebugButton.Name = "DebugButton"
        Me.DebugButton.Size = New System.Drawing.Size(84, 23)
        Me.DebugButton.TabIndex = 20
        Me.DebugButton.Text = "Reset All"
        Me.DebugButton.UseVisualStyleBackColor = False
        '
        'ClearBlueButton
        '
        Me.ClearBlueButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ClearBlueButton.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.ClearBlueButton.Location = New System.Drawing.Point(302, 402)
        Me.ClearBlueButton.Name = "ClearBlueButton"
        Me.ClearBlueButton.Size = New System.Drawing.Size(47, 23)
        Me.ClearBlueButton.TabIndex = 21
        Me.ClearBlueButton.Text = "Clear"
        Me.ClearBlueButton.UseVisualStyleBackColor = False
        '
        'CloseInactiveTabsButton
        '
        Me.CloseInactiveTabsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseInactiveTabsButton.BackColor = System.Drawing.Color.PaleVioletRed
        Me.CloseInactiveTabsButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.CloseInactiveTabsButton.Location = New System.Drawing.Point(430, 401)
        Me.CloseInactiveTabsButton.Name = "CloseInactiveTabsButton"
        Me.CloseInactiveTabsButton.Size = New System.Drawing.Size(84, 23)
        Me.CloseInactiveTabsButton.TabIndex = 22
        Me.CloseInactiveTabsButton.Text = "Close Inactive"
        Me.CloseInactiveTabsButton.UseVisualStyleBackColor = False
        '
        'AxWindowsMediaPlayer1
        '
        Me.AxWindowsMediaPlayer1.Enabled = True
        Me.AxWindowsMediaPlayer1.Location = New System.Drawing.Point(22, 11)
        Me.AxWindowsMediaPlayer1.Name = "AxWindowsMediaPlayer1"
        Me.AxWindowsMediaPlayer1.OcxState = CType(resources.GetObject("AxWindowsMediaPlayer1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWindowsMediaPlayer1.Size = New System.Drawing.Size(259, 217)
        Me.AxWindowsMediaPlayer1.TabIndex = 24
        Me.AxWindowsMediaPlayer1.Visible = False
        '
        'Manager_Main_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(609, 430)
        Me.Controls.Add(Me.CloseInactiveTabsButton)
        Me.Controls.Add(Me.ClearBlueButton)
        Me.Controls.Add(Me.ConfirmMsgButton)
        Me.Controls.Add(Me.BlueMsgButton)
        Me.Controls.Add(Me.Ask3Button)
        Me.Controls.Add(Me.Ask2Button)
        Me.Controls.Add(Me.Ask1Button)
        Me.Controls.Add(Me.SeeYouByeButton)
        Me.Controls.Add(Me.LinkUpButton)
        Me.Controls.Add(Me.WelcomeIntroButton)
        Me.Controls.Add(Me.LinkDownButton)
        Me.Controls.Add(Me.DebugButton)
        Me.Controls.Add(Me.RelateNameButton)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Splitter1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(8, 223)
        Me.Name = "Manager_Main_Form"
        Me.Text = "ObreZo Feedback Manager"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents SeeYouByeButton As System.Windows.Forms.Button
    Friend WithEvents WelcomeIntroButton As System.Windows.Forms.Button
    Friend WithEvents LinkUpButton As System.Windows.Forms.Button
    Friend WithEvents LinkDownButton As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents InputTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LogTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Ask1Button As System.Windows.Forms.Button
    Friend WithEvents MainTabControl As System.Windows.Forms.TabControl
    Friend WithEvents ToComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Ask2Button As System.Windows.Forms.Button
    Friend WithEvents Ask3Button As System.Windows.Forms.Button
    Friend WithEvents SendButton As System.Windows.Forms.Button
    Friend WithEvents MsgListSelectButton As System.Windows.Forms.Button
    Friend WithEvents UnavailableCheckBox As MineVia.My_CheckBox
    Friend WithEvents BlueMsgButton As System.Windows.Forms.Button
    Friend WithEvents ConfirmMsgButton As System.Windows.Forms.Button
    Friend WithEvents RelateNameButton As System.Windows.Forms.Button
    Friend WithEvents NotifyConnectCheckBox As MineVia.My_CheckBox
    Friend WithEvents NotifyMsgCheckBox As MineVia.My_CheckBox
    Friend WithEvents DebugButton As System.Windows.Forms.Button
    Friend WithEvents NotifyMsgSndTimesCountTextBox As System.Windows.Forms.TextBox
    Friend WithEvents NotifyConSndTimesCountTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ClearBlueButton As System.Windows.Forms.Button
    Friend WithEvents CloseInactiveTabsButton As System.Windows.Forms.Button
    Friend WithEvents AxWindowsMediaPlayer1 As AxWMPLib.AxWindowsMediaPlayer

End Class
