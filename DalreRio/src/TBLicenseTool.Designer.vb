<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TBLicenseTool
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.B_activateOnline = New System.Windows.Forms.Button()
        Me.L_licStatus = New System.Windows.Forms.Label()
        Me.T_licenseKey = New System.Windows.Forms.TextBox()
        Me.L_licenseKey = New System.Windows.Forms.Label()
        Me.L_lic3 = New System.Windows.Forms.Label()
        Me.L_lic2 = New System.Windows.Forms.Label()
        Me.T_user = New System.Windows.Forms.TextBox()
        Me.L_user = New System.Windows.Forms.Label()
        Me.L_code = New System.Windows.Forms.Label()
        Me.B_request = New System.Windows.Forms.Button()
        Me.T_code = New System.Windows.Forms.TextBox()
        Me.L_lic1 = New System.Windows.Forms.Label()
        Me.B_activatePaste = New System.Windows.Forms.Button()
        Me.P_lic1 = New System.Windows.Forms.Label()
        Me.P_lic3 = New System.Windows.Forms.Label()
        Me.P_lic2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'B_activateOnline
        '
        Me.B_activateOnline.Enabled = False
        Me.B_activateOnline.Location = New System.Drawing.Point(174, 292)
        Me.B_activateOnline.Name = "B_activateOnline"
        Me.B_activateOnline.Size = New System.Drawing.Size(134, 24)
        Me.B_activateOnline.TabIndex = 13
        Me.B_activateOnline.Text = "Activate online"
        Me.B_activateOnline.UseVisualStyleBackColor = True
        Me.B_activateOnline.Visible = False
        '
        'L_licStatus
        '
        Me.L_licStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_licStatus.Location = New System.Drawing.Point(34, 325)
        Me.L_licStatus.Name = "L_licStatus"
        Me.L_licStatus.Size = New System.Drawing.Size(354, 30)
        Me.L_licStatus.TabIndex = 15
        Me.L_licStatus.Text = "Your software runs in demo mode. You can test the functionallity for 5 minutes by " & _
    "using address 15/7/1."
        Me.L_licStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'T_licenseKey
        '
        Me.T_licenseKey.Location = New System.Drawing.Point(36, 266)
        Me.T_licenseKey.Name = "T_licenseKey"
        Me.T_licenseKey.Size = New System.Drawing.Size(337, 20)
        Me.T_licenseKey.TabIndex = 12
        '
        'L_licenseKey
        '
        Me.L_licenseKey.Location = New System.Drawing.Point(34, 243)
        Me.L_licenseKey.Name = "L_licenseKey"
        Me.L_licenseKey.Size = New System.Drawing.Size(100, 20)
        Me.L_licenseKey.TabIndex = 11
        Me.L_licenseKey.Text = "License key"
        Me.L_licenseKey.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'L_lic3
        '
        Me.L_lic3.Location = New System.Drawing.Point(34, 203)
        Me.L_lic3.Name = "L_lic3"
        Me.L_lic3.Size = New System.Drawing.Size(345, 30)
        Me.L_lic3.TabIndex = 10
        Me.L_lic3.Text = "Activate online or paste your license key and click ""Activate by pasting"" to unlo" & _
    "ck your software."
        '
        'L_lic2
        '
        Me.L_lic2.Location = New System.Drawing.Point(34, 148)
        Me.L_lic2.Name = "L_lic2"
        Me.L_lic2.Size = New System.Drawing.Size(345, 45)
        Me.L_lic2.TabIndex = 8
        Me.L_lic2.Text = "You can pay directly in our online shop or by invoice." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "When" & _
    " your payment is complete, your license key will be" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "sent to you by ma" & _
    "il."
        '
        'T_user
        '
        Me.T_user.Location = New System.Drawing.Point(139, 88)
        Me.T_user.Name = "T_user"
        Me.T_user.Size = New System.Drawing.Size(234, 20)
        Me.T_user.TabIndex = 5
        '
        'L_user
        '
        Me.L_user.Location = New System.Drawing.Point(34, 88)
        Me.L_user.Name = "L_user"
        Me.L_user.Size = New System.Drawing.Size(100, 20)
        Me.L_user.TabIndex = 3
        Me.L_user.Text = "User name"
        Me.L_user.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'L_code
        '
        Me.L_code.Location = New System.Drawing.Point(34, 58)
        Me.L_code.Name = "L_code"
        Me.L_code.Size = New System.Drawing.Size(100, 20)
        Me.L_code.TabIndex = 2
        Me.L_code.Text = "Request code"
        Me.L_code.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'B_request
        '
        Me.B_request.Enabled = False
        Me.B_request.Location = New System.Drawing.Point(139, 114)
        Me.B_request.Name = "B_request"
        Me.B_request.Size = New System.Drawing.Size(134, 24)
        Me.B_request.TabIndex = 6
        Me.B_request.Text = "Buy/Request license"
        Me.B_request.UseVisualStyleBackColor = True
        '
        'T_code
        '
        Me.T_code.Location = New System.Drawing.Point(139, 58)
        Me.T_code.Name = "T_code"
        Me.T_code.ReadOnly = True
        Me.T_code.Size = New System.Drawing.Size(234, 20)
        Me.T_code.TabIndex = 4
        '
        'L_lic1
        '
        Me.L_lic1.Location = New System.Drawing.Point(34, 3)
        Me.L_lic1.Name = "L_lic1"
        Me.L_lic1.Size = New System.Drawing.Size(345, 45)
        Me.L_lic1.TabIndex = 1
        Me.L_lic1.Text = "Fill in an user name of minimum 6 characters." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Click ""Buy/Request"" an" & _
    "d continue to our online shop." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The license you buy will only be" & _
    " working on one PC."
        '
        'B_activatePaste
        '
        Me.B_activatePaste.Enabled = False
        Me.B_activatePaste.Location = New System.Drawing.Point(34, 292)
        Me.B_activatePaste.Name = "B_activatePaste"
        Me.B_activatePaste.Size = New System.Drawing.Size(134, 24)
        Me.B_activatePaste.TabIndex = 14
        Me.B_activatePaste.Text = "Activate by pasting"
        Me.B_activatePaste.UseVisualStyleBackColor = True
        '
        'P_lic1
        '
        Me.P_lic1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.P_lic1.ForeColor = System.Drawing.Color.White
        Me.P_lic1.Image = My.Resources.Resources.Gray
        Me.P_lic1.Location = New System.Drawing.Point(4, 3)
        Me.P_lic1.Margin = New System.Windows.Forms.Padding(0)
        Me.P_lic1.Name = "P_lic1"
        Me.P_lic1.Size = New System.Drawing.Size(26, 26)
        Me.P_lic1.TabIndex = 0
        Me.P_lic1.Text = "1"
        Me.P_lic1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'P_lic3
        '
        Me.P_lic3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.P_lic3.ForeColor = System.Drawing.Color.White
        Me.P_lic3.Image = My.Resources.Resources.Gray
        Me.P_lic3.Location = New System.Drawing.Point(4, 203)
        Me.P_lic3.Margin = New System.Windows.Forms.Padding(0)
        Me.P_lic3.Name = "P_lic3"
        Me.P_lic3.Size = New System.Drawing.Size(26, 26)
        Me.P_lic3.TabIndex = 9
        Me.P_lic3.Text = "3"
        Me.P_lic3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'P_lic2
        '
        Me.P_lic2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.P_lic2.ForeColor = System.Drawing.Color.White
        Me.P_lic2.Image = My.Resources.Resources.Blue
        Me.P_lic2.Location = New System.Drawing.Point(4, 148)
        Me.P_lic2.Margin = New System.Windows.Forms.Padding(0)
        Me.P_lic2.Name = "P_lic2"
        Me.P_lic2.Size = New System.Drawing.Size(26, 26)
        Me.P_lic2.TabIndex = 10
        Me.P_lic2.Text = "2"
        Me.P_lic2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TBLicenseTool
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.BackgroundImage = My.Resources.Resources.DalreRio
        Me.Controls.Add(Me.B_activateOnline)
        Me.Controls.Add(Me.L_licStatus)
        Me.Controls.Add(Me.L_lic1)
        Me.Controls.Add(Me.B_activatePaste)
        Me.Controls.Add(Me.P_lic1)
        Me.Controls.Add(Me.T_licenseKey)
        Me.Controls.Add(Me.T_code)
        Me.Controls.Add(Me.L_licenseKey)
        Me.Controls.Add(Me.B_request)
        Me.Controls.Add(Me.L_lic3)
        Me.Controls.Add(Me.L_code)
        Me.Controls.Add(Me.P_lic3)
        Me.Controls.Add(Me.L_user)
        Me.Controls.Add(Me.L_lic2)
        Me.Controls.Add(Me.T_user)
        Me.Controls.Add(Me.P_lic2)
        Me.Name = "TBLicenseTool"
        Me.Size = New System.Drawing.Size(392, 358)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents L_licStatus As System.Windows.Forms.Label
    Friend WithEvents B_activatePaste As System.Windows.Forms.Button
    Friend WithEvents T_licenseKey As System.Windows.Forms.TextBox
    Friend WithEvents L_licenseKey As System.Windows.Forms.Label
    Friend WithEvents L_lic3 As System.Windows.Forms.Label
    Friend WithEvents P_lic3 As System.Windows.Forms.Label
    Friend WithEvents L_lic2 As System.Windows.Forms.Label
    Friend WithEvents P_lic2 As System.Windows.Forms.Label
    Friend WithEvents T_user As System.Windows.Forms.TextBox
    Friend WithEvents L_user As System.Windows.Forms.Label
    Friend WithEvents L_code As System.Windows.Forms.Label
    Friend WithEvents B_request As System.Windows.Forms.Button
    Friend WithEvents T_code As System.Windows.Forms.TextBox
    Friend WithEvents L_lic1 As System.Windows.Forms.Label
    Friend WithEvents P_lic1 As System.Windows.Forms.Label
    Friend WithEvents B_activateOnline As System.Windows.Forms.Button

End Class
