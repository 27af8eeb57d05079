<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.chckWinAuth = New System.Windows.Forms.CheckBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblPwd = New System.Windows.Forms.Label()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.cboDB = New System.Windows.Forms.ComboBox()
        Me.lblDB = New System.Windows.Forms.Label()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.btnFolder = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnEnd = New System.Windows.Forms.Button()
        Me.chckWhichDB = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(25, 27)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(43, 13)
        Me.lblServer.TabIndex = 0
        Me.lblServer.Text = "Server:"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(86, 24)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(233, 21)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = "."
        '
        'chckWinAuth
        '
        Me.chckWinAuth.AutoSize = True
        Me.chckWinAuth.Checked = True
        Me.chckWinAuth.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chckWinAuth.Location = New System.Drawing.Point(44, 60)
        Me.chckWinAuth.Name = "chckWinAuth"
        Me.chckWinAuth.Size = New System.Drawing.Size(69, 17)
        Me.chckWinAuth.TabIndex = 1
        Me.chckWinAuth.Text = "Win auth"
        Me.chckWinAuth.UseVisualStyleBackColor = True
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(25, 94)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(33, 13)
        Me.lblUser.TabIndex = 3
        Me.lblUser.Text = "User:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(86, 91)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(184, 21)
        Me.txtUser.TabIndex = 2
        '
        'lblPwd
        '
        Me.lblPwd.AutoSize = True
        Me.lblPwd.Location = New System.Drawing.Point(25, 120)
        Me.lblPwd.Name = "lblPwd"
        Me.lblPwd.Size = New System.Drawing.Size(31, 13)
        Me.lblPwd.TabIndex = 5
        Me.lblPwd.Text = "Pwd:"
        '
        'txtPwd
        '
        Me.txtPwd.Location = New System.Drawing.Point(86, 117)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwd.Size = New System.Drawing.Size(184, 21)
        Me.txtPwd.TabIndex = 3
        '
        'btnLogin
        '
        Me.btnLogin.Location = New System.Drawing.Point(305, 115)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(122, 23)
        Me.btnLogin.TabIndex = 6
        Me.btnLogin.Text = "Přihlásit"
        Me.btnLogin.UseVisualStyleBackColor = True
        '
        'cboDB
        '
        Me.cboDB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDB.Enabled = False
        Me.cboDB.FormattingEnabled = True
        Me.cboDB.Location = New System.Drawing.Point(86, 176)
        Me.cboDB.Name = "cboDB"
        Me.cboDB.Size = New System.Drawing.Size(255, 21)
        Me.cboDB.TabIndex = 7
        '
        'lblDB
        '
        Me.lblDB.AutoSize = True
        Me.lblDB.Location = New System.Drawing.Point(25, 179)
        Me.lblDB.Name = "lblDB"
        Me.lblDB.Size = New System.Drawing.Size(24, 13)
        Me.lblDB.TabIndex = 8
        Me.lblDB.Text = "Db:"
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = True
        Me.lblFolder.Location = New System.Drawing.Point(25, 206)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(41, 13)
        Me.lblFolder.TabIndex = 9
        Me.lblFolder.Text = "Folder:"
        '
        'txtFolder
        '
        Me.txtFolder.Enabled = False
        Me.txtFolder.Location = New System.Drawing.Point(86, 203)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(369, 21)
        Me.txtFolder.TabIndex = 10
        '
        'btnFolder
        '
        Me.btnFolder.Enabled = False
        Me.btnFolder.Location = New System.Drawing.Point(461, 202)
        Me.btnFolder.Name = "btnFolder"
        Me.btnFolder.Size = New System.Drawing.Size(34, 23)
        Me.btnFolder.TabIndex = 11
        Me.btnFolder.Text = "..."
        Me.btnFolder.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(405, 313)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(101, 23)
        Me.btnOK.TabIndex = 12
        Me.btnOK.Text = "Dále >>"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnEnd
        '
        Me.btnEnd.Location = New System.Drawing.Point(298, 313)
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(101, 23)
        Me.btnEnd.TabIndex = 13
        Me.btnEnd.Text = "Konec"
        Me.btnEnd.UseVisualStyleBackColor = True
        '
        'chckWhichDB
        '
        Me.chckWhichDB.AutoSize = True
        Me.chckWhichDB.Location = New System.Drawing.Point(305, 91)
        Me.chckWhichDB.Name = "chckWhichDB"
        Me.chckWhichDB.Size = New System.Drawing.Size(138, 17)
        Me.chckWhichDB.TabIndex = 14
        Me.chckWhichDB.Text = "Pouze podporované DB"
        Me.chckWhichDB.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(518, 348)
        Me.Controls.Add(Me.chckWhichDB)
        Me.Controls.Add(Me.btnEnd)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnFolder)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.lblFolder)
        Me.Controls.Add(Me.lblDB)
        Me.Controls.Add(Me.cboDB)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.txtPwd)
        Me.Controls.Add(Me.lblPwd)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.chckWinAuth)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblServer)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Form1"
        Me.Text = "Aplikace skriptů"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents chckWinAuth As System.Windows.Forms.CheckBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblPwd As System.Windows.Forms.Label
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents cboDB As System.Windows.Forms.ComboBox
    Friend WithEvents lblDB As System.Windows.Forms.Label
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnFolder As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnEnd As System.Windows.Forms.Button
    Friend WithEvents chckWhichDB As System.Windows.Forms.CheckBox

End Class
