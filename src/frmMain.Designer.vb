<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.gbDatabase = New System.Windows.Forms.GroupBox()
        Me.cmdConnection = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.rbSA = New System.Windows.Forms.RadioButton()
        Me.rbWA = New System.Windows.Forms.RadioButton()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.gbSearch = New System.Windows.Forms.GroupBox()
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.rbTriggers = New System.Windows.Forms.RadioButton()
        Me.rbProcedures = New System.Windows.Forms.RadioButton()
        Me.rbViews = New System.Windows.Forms.RadioButton()
        Me.rbTables = New System.Windows.Forms.RadioButton()
        Me.gbLists = New System.Windows.Forms.GroupBox()
        Me.lstList = New System.Windows.Forms.ListBox()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.lblDonate = New System.Windows.Forms.Label()
        Me.cmdDonate = New System.Windows.Forms.PictureBox()
        Me.cmdHome = New System.Windows.Forms.PictureBox()
        Me.lvwResult = New System.Windows.Forms.ListView()
        Me.rtbResult = New System.Windows.Forms.RichTextBox()
        Me.pbLogo = New System.Windows.Forms.PictureBox()
        Me.gbDatabase.SuspendLayout()
        Me.gbSearch.SuspendLayout()
        Me.gbLists.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.cmdDonate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdHome, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gbDatabase
        '
        Me.gbDatabase.Controls.Add(Me.cmdConnection)
        Me.gbDatabase.Controls.Add(Me.txtPassword)
        Me.gbDatabase.Controls.Add(Me.txtUser)
        Me.gbDatabase.Controls.Add(Me.txtDatabase)
        Me.gbDatabase.Controls.Add(Me.txtServer)
        Me.gbDatabase.Controls.Add(Me.rbSA)
        Me.gbDatabase.Controls.Add(Me.rbWA)
        Me.gbDatabase.Controls.Add(Me.lblPassword)
        Me.gbDatabase.Controls.Add(Me.lblServer)
        Me.gbDatabase.Controls.Add(Me.lblUser)
        Me.gbDatabase.Controls.Add(Me.lblDatabase)
        Me.gbDatabase.Location = New System.Drawing.Point(8, 48)
        Me.gbDatabase.Name = "gbDatabase"
        Me.gbDatabase.Size = New System.Drawing.Size(264, 168)
        Me.gbDatabase.TabIndex = 0
        Me.gbDatabase.TabStop = False
        Me.gbDatabase.Text = "Database Information"
        '
        'cmdConnection
        '
        Me.cmdConnection.Location = New System.Drawing.Point(184, 120)
        Me.cmdConnection.Name = "cmdConnection"
        Me.cmdConnection.Size = New System.Drawing.Size(64, 40)
        Me.cmdConnection.TabIndex = 9
        Me.cmdConnection.TabStop = False
        Me.cmdConnection.Text = "Test"
        Me.cmdConnection.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(80, 88)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(168, 20)
        Me.txtPassword.TabIndex = 3
        '
        'txtUser
        '
        Me.txtUser.Enabled = False
        Me.txtUser.Location = New System.Drawing.Point(80, 64)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(168, 20)
        Me.txtUser.TabIndex = 2
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(80, 40)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(168, 20)
        Me.txtDatabase.TabIndex = 1
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(80, 16)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(168, 20)
        Me.txtServer.TabIndex = 0
        '
        'rbSA
        '
        Me.rbSA.AutoSize = True
        Me.rbSA.Location = New System.Drawing.Point(16, 144)
        Me.rbSA.Name = "rbSA"
        Me.rbSA.Size = New System.Drawing.Size(151, 17)
        Me.rbSA.TabIndex = 8
        Me.rbSA.TabStop = True
        Me.rbSA.Text = "SQL Server Authentication"
        Me.rbSA.UseVisualStyleBackColor = True
        '
        'rbWA
        '
        Me.rbWA.AutoSize = True
        Me.rbWA.Checked = True
        Me.rbWA.Location = New System.Drawing.Point(16, 120)
        Me.rbWA.Name = "rbWA"
        Me.rbWA.Size = New System.Drawing.Size(140, 17)
        Me.rbWA.TabIndex = 4
        Me.rbWA.TabStop = True
        Me.rbWA.Text = "Windows Authentication"
        Me.rbWA.UseVisualStyleBackColor = True
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(16, 96)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 7
        Me.lblPassword.Text = "Password"
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(16, 24)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(38, 13)
        Me.lblServer.TabIndex = 4
        Me.lblServer.Text = "Server"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(16, 72)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(60, 13)
        Me.lblUser.TabIndex = 6
        Me.lblUser.Text = "User Name"
        '
        'lblDatabase
        '
        Me.lblDatabase.AutoSize = True
        Me.lblDatabase.Location = New System.Drawing.Point(16, 48)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(53, 13)
        Me.lblDatabase.TabIndex = 5
        Me.lblDatabase.Text = "Database"
        '
        'gbSearch
        '
        Me.gbSearch.Controls.Add(Me.cmdSearch)
        Me.gbSearch.Controls.Add(Me.txtSearch)
        Me.gbSearch.Controls.Add(Me.rbTriggers)
        Me.gbSearch.Controls.Add(Me.rbProcedures)
        Me.gbSearch.Controls.Add(Me.rbViews)
        Me.gbSearch.Controls.Add(Me.rbTables)
        Me.gbSearch.Location = New System.Drawing.Point(280, 48)
        Me.gbSearch.Name = "gbSearch"
        Me.gbSearch.Size = New System.Drawing.Size(264, 168)
        Me.gbSearch.TabIndex = 1
        Me.gbSearch.TabStop = False
        Me.gbSearch.Text = "Search Criteria"
        '
        'cmdSearch
        '
        Me.cmdSearch.Enabled = False
        Me.cmdSearch.Location = New System.Drawing.Point(168, 128)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(75, 23)
        Me.cmdSearch.TabIndex = 9
        Me.cmdSearch.Text = "Search"
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'txtSearch
        '
        Me.txtSearch.Enabled = False
        Me.txtSearch.Location = New System.Drawing.Point(16, 128)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(144, 20)
        Me.txtSearch.TabIndex = 8
        '
        'rbTriggers
        '
        Me.rbTriggers.AutoSize = True
        Me.rbTriggers.Enabled = False
        Me.rbTriggers.Location = New System.Drawing.Point(16, 96)
        Me.rbTriggers.Name = "rbTriggers"
        Me.rbTriggers.Size = New System.Drawing.Size(100, 17)
        Me.rbTriggers.TabIndex = 7
        Me.rbTriggers.TabStop = True
        Me.rbTriggers.Text = "Search Triggers"
        Me.rbTriggers.UseVisualStyleBackColor = True
        '
        'rbProcedures
        '
        Me.rbProcedures.AutoSize = True
        Me.rbProcedures.Enabled = False
        Me.rbProcedures.Location = New System.Drawing.Point(16, 72)
        Me.rbProcedures.Name = "rbProcedures"
        Me.rbProcedures.Size = New System.Drawing.Size(150, 17)
        Me.rbProcedures.TabIndex = 6
        Me.rbProcedures.TabStop = True
        Me.rbProcedures.Text = "Search Stored Procedures"
        Me.rbProcedures.UseVisualStyleBackColor = True
        '
        'rbViews
        '
        Me.rbViews.AutoSize = True
        Me.rbViews.Enabled = False
        Me.rbViews.Location = New System.Drawing.Point(16, 48)
        Me.rbViews.Name = "rbViews"
        Me.rbViews.Size = New System.Drawing.Size(90, 17)
        Me.rbViews.TabIndex = 5
        Me.rbViews.TabStop = True
        Me.rbViews.Text = "Search Views"
        Me.rbViews.UseVisualStyleBackColor = True
        '
        'rbTables
        '
        Me.rbTables.AutoSize = True
        Me.rbTables.Enabled = False
        Me.rbTables.Location = New System.Drawing.Point(16, 24)
        Me.rbTables.Name = "rbTables"
        Me.rbTables.Size = New System.Drawing.Size(132, 17)
        Me.rbTables.TabIndex = 4
        Me.rbTables.TabStop = True
        Me.rbTables.Text = "Search Table Columns"
        Me.rbTables.UseVisualStyleBackColor = True
        '
        'gbLists
        '
        Me.gbLists.Controls.Add(Me.lstList)
        Me.gbLists.Location = New System.Drawing.Point(552, 48)
        Me.gbLists.Name = "gbLists"
        Me.gbLists.Size = New System.Drawing.Size(240, 168)
        Me.gbLists.TabIndex = 2
        Me.gbLists.TabStop = False
        Me.gbLists.Text = "Table List"
        '
        'lstList
        '
        Me.lstList.Enabled = False
        Me.lstList.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstList.FormattingEnabled = True
        Me.lstList.ItemHeight = 14
        Me.lstList.Location = New System.Drawing.Point(8, 16)
        Me.lstList.Name = "lstList"
        Me.lstList.Size = New System.Drawing.Size(224, 144)
        Me.lstList.TabIndex = 10
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlMain.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlMain.Controls.Add(Me.lblDonate)
        Me.pnlMain.Controls.Add(Me.cmdDonate)
        Me.pnlMain.Controls.Add(Me.cmdHome)
        Me.pnlMain.Location = New System.Drawing.Point(8, 8)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(784, 32)
        Me.pnlMain.TabIndex = 3
        '
        'lblDonate
        '
        Me.lblDonate.Location = New System.Drawing.Point(224, 0)
        Me.lblDonate.Name = "lblDonate"
        Me.lblDonate.Size = New System.Drawing.Size(446, 30)
        Me.lblDonate.TabIndex = 4
        Me.lblDonate.Text = "Free software is never free! If you like this tool and want to see more free targ" & _
    "eted tools like this one, please consider sending a one time donation to the aut" & _
    "hors at Miromex Software."
        '
        'cmdDonate
        '
        Me.cmdDonate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdDonate.Image = CType(resources.GetObject("cmdDonate.Image"), System.Drawing.Image)
        Me.cmdDonate.Location = New System.Drawing.Point(688, 3)
        Me.cmdDonate.Name = "cmdDonate"
        Me.cmdDonate.Size = New System.Drawing.Size(80, 24)
        Me.cmdDonate.TabIndex = 5
        Me.cmdDonate.TabStop = False
        '
        'cmdHome
        '
        Me.cmdHome.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdHome.Image = CType(resources.GetObject("cmdHome.Image"), System.Drawing.Image)
        Me.cmdHome.Location = New System.Drawing.Point(-2, -2)
        Me.cmdHome.Name = "cmdHome"
        Me.cmdHome.Size = New System.Drawing.Size(112, 32)
        Me.cmdHome.TabIndex = 4
        Me.cmdHome.TabStop = False
        '
        'lvwResult
        '
        Me.lvwResult.Enabled = False
        Me.lvwResult.FullRowSelect = True
        Me.lvwResult.HideSelection = False
        Me.lvwResult.Location = New System.Drawing.Point(8, 344)
        Me.lvwResult.Name = "lvwResult"
        Me.lvwResult.Size = New System.Drawing.Size(784, 97)
        Me.lvwResult.TabIndex = 12
        Me.lvwResult.UseCompatibleStateImageBehavior = False
        Me.lvwResult.View = System.Windows.Forms.View.Details
        '
        'rtbResult
        '
        Me.rtbResult.Enabled = False
        Me.rtbResult.Location = New System.Drawing.Point(8, 224)
        Me.rtbResult.Name = "rtbResult"
        Me.rtbResult.Size = New System.Drawing.Size(784, 296)
        Me.rtbResult.TabIndex = 11
        Me.rtbResult.Text = ""
        '
        'pbLogo
        '
        Me.pbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
        Me.pbLogo.Location = New System.Drawing.Point(-2, -2)
        Me.pbLogo.Name = "pbLogo"
        Me.pbLogo.Size = New System.Drawing.Size(112, 32)
        Me.pbLogo.TabIndex = 4
        Me.pbLogo.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(798, 527)
        Me.Controls.Add(Me.rtbResult)
        Me.Controls.Add(Me.lvwResult)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.gbLists)
        Me.Controls.Add(Me.gbSearch)
        Me.Controls.Add(Me.gbDatabase)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SQL Server Search Tool"
        Me.gbDatabase.ResumeLayout(False)
        Me.gbDatabase.PerformLayout()
        Me.gbSearch.ResumeLayout(False)
        Me.gbSearch.PerformLayout()
        Me.gbLists.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.cmdDonate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdHome, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbDatabase As System.Windows.Forms.GroupBox
    Friend WithEvents gbSearch As System.Windows.Forms.GroupBox
    Friend WithEvents gbLists As System.Windows.Forms.GroupBox
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents cmdHome As System.Windows.Forms.PictureBox
    Friend WithEvents cmdDonate As System.Windows.Forms.PictureBox
    Friend WithEvents lblDonate As System.Windows.Forms.Label
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents rbSA As System.Windows.Forms.RadioButton
    Friend WithEvents rbWA As System.Windows.Forms.RadioButton
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents rbTriggers As System.Windows.Forms.RadioButton
    Friend WithEvents rbProcedures As System.Windows.Forms.RadioButton
    Friend WithEvents rbViews As System.Windows.Forms.RadioButton
    Friend WithEvents rbTables As System.Windows.Forms.RadioButton
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lstList As System.Windows.Forms.ListBox
    Friend WithEvents lvwResult As System.Windows.Forms.ListView
    Friend WithEvents rtbResult As System.Windows.Forms.RichTextBox
    Friend WithEvents pbLogo As System.Windows.Forms.PictureBox
    Friend WithEvents cmdConnection As System.Windows.Forms.Button

End Class
