<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDOSOutput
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
        Me.LblIP = New System.Windows.Forms.Label()
        Me.TxtIP = New System.Windows.Forms.TextBox()
        Me.LblUser = New System.Windows.Forms.Label()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.LblPassword = New System.Windows.Forms.Label()
        Me.TxtPassword = New System.Windows.Forms.TextBox()
        Me.ChkShadow = New System.Windows.Forms.CheckBox()
        Me.BtnSalva = New System.Windows.Forms.Button()
        Me.LblJob = New System.Windows.Forms.Label()
        Me.TxtJob = New System.Windows.Forms.TextBox()
        Me.BtnEsegui = New System.Windows.Forms.Button()
        Me.txtOutputs = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'LblIP
        '
        Me.LblIP.AutoSize = True
        Me.LblIP.Location = New System.Drawing.Point(12, 15)
        Me.LblIP.Name = "LblIP"
        Me.LblIP.Size = New System.Drawing.Size(89, 13)
        Me.LblIP.TabIndex = 0
        Me.LblIP.Text = "Server di backup"
        '
        'TxtIP
        '
        Me.TxtIP.Location = New System.Drawing.Point(110, 12)
        Me.TxtIP.Name = "TxtIP"
        Me.TxtIP.Size = New System.Drawing.Size(160, 20)
        Me.TxtIP.TabIndex = 1
        '
        'LblUser
        '
        Me.LblUser.AutoSize = True
        Me.LblUser.Location = New System.Drawing.Point(12, 41)
        Me.LblUser.Name = "LblUser"
        Me.LblUser.Size = New System.Drawing.Size(39, 13)
        Me.LblUser.TabIndex = 2
        Me.LblUser.Text = "Utente"
        '
        'TxtUser
        '
        Me.TxtUser.Location = New System.Drawing.Point(110, 38)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New System.Drawing.Size(160, 20)
        Me.TxtUser.TabIndex = 3
        '
        'LblPassword
        '
        Me.LblPassword.AutoSize = True
        Me.LblPassword.Location = New System.Drawing.Point(12, 67)
        Me.LblPassword.Name = "LblPassword"
        Me.LblPassword.Size = New System.Drawing.Size(53, 13)
        Me.LblPassword.TabIndex = 4
        Me.LblPassword.Text = "Password"
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(110, 64)
        Me.TxtPassword.Name = "TxtPassword"
        Me.TxtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPassword.Size = New System.Drawing.Size(160, 20)
        Me.TxtPassword.TabIndex = 5
        '
        'ChkShadow
        '
        Me.ChkShadow.AutoSize = True
        Me.ChkShadow.Location = New System.Drawing.Point(110, 90)
        Me.ChkShadow.Name = "ChkShadow"
        Me.ChkShadow.Size = New System.Drawing.Size(140, 17)
        Me.ChkShadow.TabIndex = 6
        Me.ChkShadow.Text = "Usa Shadow Copy (VSS)"
        Me.ChkShadow.UseVisualStyleBackColor = True
        '
        'BtnSalva
        '
        Me.BtnSalva.Image = Global.B100Agent.My.Resources.Resources.save
        Me.BtnSalva.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BtnSalva.Location = New System.Drawing.Point(290, 10)
        Me.BtnSalva.Name = "BtnSalva"
        Me.BtnSalva.Size = New System.Drawing.Size(90, 28)
        Me.BtnSalva.TabIndex = 7
        Me.BtnSalva.Text = "Salva"
        Me.BtnSalva.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.BtnSalva.UseVisualStyleBackColor = True
        '
        'LblJob
        '
        Me.LblJob.AutoSize = True
        Me.LblJob.Location = New System.Drawing.Point(12, 119)
        Me.LblJob.Name = "LblJob"
        Me.LblJob.Size = New System.Drawing.Size(24, 13)
        Me.LblJob.TabIndex = 8
        Me.LblJob.Text = "Job"
        '
        'TxtJob
        '
        Me.TxtJob.Location = New System.Drawing.Point(110, 116)
        Me.TxtJob.Name = "TxtJob"
        Me.TxtJob.Size = New System.Drawing.Size(160, 20)
        Me.TxtJob.TabIndex = 9
        '
        'BtnEsegui
        '
        Me.BtnEsegui.Location = New System.Drawing.Point(290, 112)
        Me.BtnEsegui.Name = "BtnEsegui"
        Me.BtnEsegui.Size = New System.Drawing.Size(90, 28)
        Me.BtnEsegui.TabIndex = 10
        Me.BtnEsegui.Text = "Esegui"
        Me.BtnEsegui.UseVisualStyleBackColor = True
        '
        'txtOutputs
        '
        Me.txtOutputs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOutputs.Location = New System.Drawing.Point(12, 148)
        Me.txtOutputs.Multiline = True
        Me.txtOutputs.Name = "txtOutputs"
        Me.txtOutputs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtOutputs.Size = New System.Drawing.Size(600, 290)
        Me.txtOutputs.TabIndex = 11
        '
        'frmDOSOutput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 450)
        Me.Controls.Add(Me.txtOutputs)
        Me.Controls.Add(Me.BtnEsegui)
        Me.Controls.Add(Me.TxtJob)
        Me.Controls.Add(Me.LblJob)
        Me.Controls.Add(Me.BtnSalva)
        Me.Controls.Add(Me.ChkShadow)
        Me.Controls.Add(Me.TxtPassword)
        Me.Controls.Add(Me.LblPassword)
        Me.Controls.Add(Me.TxtUser)
        Me.Controls.Add(Me.LblUser)
        Me.Controls.Add(Me.TxtIP)
        Me.Controls.Add(Me.LblIP)
        Me.Name = "frmDOSOutput"
        Me.Text = "B100 Agent"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblIP As System.Windows.Forms.Label
    Friend WithEvents TxtIP As System.Windows.Forms.TextBox
    Friend WithEvents LblUser As System.Windows.Forms.Label
    Friend WithEvents TxtUser As System.Windows.Forms.TextBox
    Friend WithEvents LblPassword As System.Windows.Forms.Label
    Friend WithEvents TxtPassword As System.Windows.Forms.TextBox
    Friend WithEvents ChkShadow As System.Windows.Forms.CheckBox
    Friend WithEvents BtnSalva As System.Windows.Forms.Button
    Friend WithEvents LblJob As System.Windows.Forms.Label
    Friend WithEvents TxtJob As System.Windows.Forms.TextBox
    Friend WithEvents BtnEsegui As System.Windows.Forms.Button
    Friend WithEvents txtOutputs As System.Windows.Forms.TextBox
End Class
