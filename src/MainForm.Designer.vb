Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Component objects

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.CloseButton = New System.Windows.Forms.Button
        Me.ApplyButton = New System.Windows.Forms.Button
        Me.TORDAVIKLink = New System.Windows.Forms.LinkLabel
        Me.CopyrightLabel = New System.Windows.Forms.Label
        Me.ClassNameTextBox = New System.Windows.Forms.TextBox
        Me.ServerNameTextBox = New System.Windows.Forms.TextBox
        Me.ServerListBox = New System.Windows.Forms.ListBox
        Me.RemServer = New System.Windows.Forms.Button
        Me.AddServer = New System.Windows.Forms.Button
        Me.ClearServer = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.SearchButton = New System.Windows.Forms.Button
        Me.StatusBox = New System.Windows.Forms.TextBox
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox
        Me.rbClassSelectSingle = New System.Windows.Forms.RadioButton
        Me.rbClassSelectList = New System.Windows.Forms.RadioButton
        Me.rbServerSelectSingle = New System.Windows.Forms.RadioButton
        Me.rbServerSelectList = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.PictureUp = New System.Windows.Forms.PictureBox
        Me.PictureLeft = New System.Windows.Forms.PictureBox
        Me.QueryServer = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.CheckBox4 = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.BounceCheckBox = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureUp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CloseButton.Location = New System.Drawing.Point(664, 448)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(80, 24)
        Me.CloseButton.TabIndex = 5
        Me.CloseButton.Text = "Close"
        '
        'ApplyButton
        '
        Me.ApplyButton.BackColor = System.Drawing.SystemColors.Control
        Me.ApplyButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ApplyButton.ForeColor = System.Drawing.Color.Navy
        Me.ApplyButton.Location = New System.Drawing.Point(600, 208)
        Me.ApplyButton.Name = "ApplyButton"
        Me.ApplyButton.Size = New System.Drawing.Size(160, 32)
        Me.ApplyButton.TabIndex = 4
        Me.ApplyButton.Text = "Proceed"
        Me.ApplyButton.UseVisualStyleBackColor = False
        '
        'TORDAVIKLink
        '
        Me.TORDAVIKLink.LinkColor = System.Drawing.Color.Navy
        Me.TORDAVIKLink.Location = New System.Drawing.Point(336, 456)
        Me.TORDAVIKLink.Name = "TORDAVIKLink"
        Me.TORDAVIKLink.Size = New System.Drawing.Size(100, 16)
        Me.TORDAVIKLink.TabIndex = 6
        Me.TORDAVIKLink.TabStop = True
        Me.TORDAVIKLink.Text = "Sample Tools"
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.Location = New System.Drawing.Point(16, 456)
        Me.CopyrightLabel.Name = "CopyrightLabel"
        Me.CopyrightLabel.Size = New System.Drawing.Size(314, 16)
        Me.CopyrightLabel.TabIndex = 21
        Me.CopyrightLabel.Text = "Copyright© Sample Tools 2009.  All Rights Reserved."
        '
        'ClassNameTextBox
        '
        Me.ClassNameTextBox.Location = New System.Drawing.Point(352, 32)
        Me.ClassNameTextBox.Name = "ClassNameTextBox"
        Me.ClassNameTextBox.Size = New System.Drawing.Size(192, 20)
        Me.ClassNameTextBox.TabIndex = 3
        '
        'ServerNameTextBox
        '
        Me.ServerNameTextBox.Location = New System.Drawing.Point(8, 32)
        Me.ServerNameTextBox.Name = "ServerNameTextBox"
        Me.ServerNameTextBox.Size = New System.Drawing.Size(160, 20)
        Me.ServerNameTextBox.TabIndex = 0
        '
        'ServerListBox
        '
        Me.ServerListBox.Enabled = False
        Me.ServerListBox.Location = New System.Drawing.Point(240, 32)
        Me.ServerListBox.Name = "ServerListBox"
        Me.ServerListBox.Size = New System.Drawing.Size(160, 147)
        Me.ServerListBox.Sorted = True
        Me.ServerListBox.TabIndex = 6
        '
        'RemServer
        '
        Me.RemServer.Enabled = False
        Me.RemServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RemServer.Location = New System.Drawing.Point(176, 64)
        Me.RemServer.Name = "RemServer"
        Me.RemServer.Size = New System.Drawing.Size(56, 23)
        Me.RemServer.TabIndex = 4
        Me.RemServer.Text = "<<"
        '
        'AddServer
        '
        Me.AddServer.Enabled = False
        Me.AddServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AddServer.Location = New System.Drawing.Point(176, 32)
        Me.AddServer.Name = "AddServer"
        Me.AddServer.Size = New System.Drawing.Size(56, 23)
        Me.AddServer.TabIndex = 3
        Me.AddServer.Text = ">>"
        '
        'ClearServer
        '
        Me.ClearServer.Enabled = False
        Me.ClearServer.Location = New System.Drawing.Point(176, 96)
        Me.ClearServer.Name = "ClearServer"
        Me.ClearServer.Size = New System.Drawing.Size(56, 23)
        Me.ClearServer.TabIndex = 5
        Me.ClearServer.Text = "Clear"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(352, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(208, 16)
        Me.Label3.TabIndex = 40
        Me.Label3.Text = "Example:  MICROSOFT|Baseboard|1.0"
        '
        'SearchButton
        '
        Me.SearchButton.Enabled = False
        Me.SearchButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchButton.Location = New System.Drawing.Point(8, 32)
        Me.SearchButton.Name = "SearchButton"
        Me.SearchButton.Size = New System.Drawing.Size(112, 23)
        Me.SearchButton.TabIndex = 1
        Me.SearchButton.Text = "Load classes from:"
        '
        'StatusBox
        '
        Me.StatusBox.AcceptsTab = True
        Me.StatusBox.BackColor = System.Drawing.SystemColors.Control
        Me.StatusBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.StatusBox.Font = New System.Drawing.Font("Times New Roman", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusBox.ForeColor = System.Drawing.Color.DarkSlateBlue
        Me.StatusBox.Location = New System.Drawing.Point(440, 254)
        Me.StatusBox.Multiline = True
        Me.StatusBox.Name = "StatusBox"
        Me.StatusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.StatusBox.Size = New System.Drawing.Size(328, 186)
        Me.StatusBox.TabIndex = 2
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.CheckOnClick = True
        Me.CheckedListBox1.Enabled = False
        Me.CheckedListBox1.Location = New System.Drawing.Point(8, 64)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(336, 139)
        Me.CheckedListBox1.Sorted = True
        Me.CheckedListBox1.TabIndex = 2
        '
        'rbClassSelectSingle
        '
        Me.rbClassSelectSingle.Location = New System.Drawing.Point(400, 120)
        Me.rbClassSelectSingle.Name = "rbClassSelectSingle"
        Me.rbClassSelectSingle.Size = New System.Drawing.Size(144, 24)
        Me.rbClassSelectSingle.TabIndex = 4
        Me.rbClassSelectSingle.Text = "Single Class Removal"
        '
        'rbClassSelectList
        '
        Me.rbClassSelectList.Location = New System.Drawing.Point(400, 144)
        Me.rbClassSelectList.Name = "rbClassSelectList"
        Me.rbClassSelectList.Size = New System.Drawing.Size(152, 24)
        Me.rbClassSelectList.TabIndex = 5
        Me.rbClassSelectList.Text = "Multiple Class Removal"
        '
        'rbServerSelectSingle
        '
        Me.rbServerSelectSingle.Location = New System.Drawing.Point(24, 64)
        Me.rbServerSelectSingle.Name = "rbServerSelectSingle"
        Me.rbServerSelectSingle.Size = New System.Drawing.Size(104, 24)
        Me.rbServerSelectSingle.TabIndex = 1
        Me.rbServerSelectSingle.Text = "Single Server"
        '
        'rbServerSelectList
        '
        Me.rbServerSelectList.Location = New System.Drawing.Point(24, 88)
        Me.rbServerSelectList.Name = "rbServerSelectList"
        Me.rbServerSelectList.Size = New System.Drawing.Size(104, 24)
        Me.rbServerSelectList.TabIndex = 2
        Me.rbServerSelectList.Text = "Multiple Servers"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.PictureUp)
        Me.GroupBox1.Controls.Add(Me.PictureLeft)
        Me.GroupBox1.Controls.Add(Me.QueryServer)
        Me.GroupBox1.Controls.Add(Me.ClassNameTextBox)
        Me.GroupBox1.Controls.Add(Me.rbClassSelectSingle)
        Me.GroupBox1.Controls.Add(Me.SearchButton)
        Me.GroupBox1.Controls.Add(Me.CheckedListBox1)
        Me.GroupBox1.Controls.Add(Me.rbClassSelectList)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(568, 224)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Classes to Remove"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(360, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 16)
        Me.Label5.TabIndex = 44
        Me.Label5.Text = "Single Class ID"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(136, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 16)
        Me.Label4.TabIndex = 43
        Me.Label4.Text = "Server Name"
        '
        'PictureUp
        '
        Me.PictureUp.Image = CType(resources.GetObject("PictureUp.Image"), System.Drawing.Image)
        Me.PictureUp.Location = New System.Drawing.Point(448, 88)
        Me.PictureUp.Name = "PictureUp"
        Me.PictureUp.Size = New System.Drawing.Size(24, 16)
        Me.PictureUp.TabIndex = 42
        Me.PictureUp.TabStop = False
        Me.PictureUp.Visible = False
        '
        'PictureLeft
        '
        Me.PictureLeft.Image = CType(resources.GetObject("PictureLeft.Image"), System.Drawing.Image)
        Me.PictureLeft.Location = New System.Drawing.Point(360, 147)
        Me.PictureLeft.Name = "PictureLeft"
        Me.PictureLeft.Size = New System.Drawing.Size(24, 16)
        Me.PictureLeft.TabIndex = 41
        Me.PictureLeft.TabStop = False
        '
        'QueryServer
        '
        Me.QueryServer.Location = New System.Drawing.Point(128, 32)
        Me.QueryServer.MaxLength = 150
        Me.QueryServer.Name = "QueryServer"
        Me.QueryServer.Size = New System.Drawing.Size(216, 20)
        Me.QueryServer.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.CheckBox4)
        Me.GroupBox2.Controls.Add(Me.AddServer)
        Me.GroupBox2.Controls.Add(Me.RemServer)
        Me.GroupBox2.Controls.Add(Me.ServerListBox)
        Me.GroupBox2.Controls.Add(Me.rbServerSelectList)
        Me.GroupBox2.Controls.Add(Me.ServerNameTextBox)
        Me.GroupBox2.Controls.Add(Me.rbServerSelectSingle)
        Me.GroupBox2.Controls.Add(Me.ClearServer)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(16, 248)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(416, 192)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Servers to Clean"
        '
        'CheckBox4
        '
        Me.CheckBox4.Location = New System.Drawing.Point(24, 128)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(200, 40)
        Me.CheckBox4.TabIndex = 7
        Me.CheckBox4.Text = "Add all servers under specified site to server list."
        Me.CheckBox4.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'CheckBox1
        '
        Me.CheckBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBox1.Location = New System.Drawing.Point(600, 168)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(88, 16)
        Me.CheckBox1.TabIndex = 3
        Me.CheckBox1.Text = "LIVE Run"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(568, 448)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 24)
        Me.Button1.TabIndex = 24
        Me.Button1.Text = "Clear Status"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(464, 448)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(88, 24)
        Me.Button2.TabIndex = 25
        Me.Button2.Text = "Copy Status"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(600, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 72)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "After a server is cleaned, the sms_executive service must be stopped and started t" & _
            "o avoid dataloader warnings.  Would you like this to be done automatically?"
        '
        'BounceCheckBox
        '
        Me.BounceCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BounceCheckBox.Location = New System.Drawing.Point(600, 88)
        Me.BounceCheckBox.Name = "BounceCheckBox"
        Me.BounceCheckBox.Size = New System.Drawing.Size(168, 16)
        Me.BounceCheckBox.TabIndex = 27
        Me.BounceCheckBox.Text = "Restart Service"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(600, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(176, 40)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Until you check the box below, the application will perform a test run, but not a" & _
            "ffect to your site."
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(780, 487)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.StatusBox)
        Me.Controls.Add(Me.CopyrightLabel)
        Me.Controls.Add(Me.TORDAVIKLink)
        Me.Controls.Add(Me.ApplyButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.BounceCheckBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(200, 200)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "<no app name entered>"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.PictureUp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
