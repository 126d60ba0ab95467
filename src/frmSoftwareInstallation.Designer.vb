<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSoftwareInstallation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSoftwareInstallation))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblSelect = New System.Windows.Forms.Label
        Me.btnOk = New System.Windows.Forms.Button
        Me.picWindowsXP = New System.Windows.Forms.PictureBox
        Me.picWindowsVista = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(395, 28)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "If the following message appears next..."
        '
        'lblSelect
        '
        Me.lblSelect.AutoSize = True
        Me.lblSelect.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSelect.Location = New System.Drawing.Point(56, 464)
        Me.lblSelect.Name = "lblSelect"
        Me.lblSelect.Size = New System.Drawing.Size(262, 28)
        Me.lblSelect.TabIndex = 2
        Me.lblSelect.Text = "Select ""Continue Anyway"""
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOk.Location = New System.Drawing.Point(360, 501)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(112, 24)
        Me.btnOk.TabIndex = 36
        Me.btnOk.Text = "OK"
        '
        'picWindowsXP
        '
        Me.picWindowsXP.BackColor = System.Drawing.SystemColors.Window
        Me.picWindowsXP.Image = CType(resources.GetObject("picWindowsXP.Image"), System.Drawing.Image)
        Me.picWindowsXP.Location = New System.Drawing.Point(48, 56)
        Me.picWindowsXP.Name = "picWindowsXP"
        Me.picWindowsXP.Size = New System.Drawing.Size(419, 399)
        Me.picWindowsXP.TabIndex = 37
        Me.picWindowsXP.TabStop = False
        '
        'picWindowsVista
        '
        Me.picWindowsVista.BackColor = System.Drawing.SystemColors.Window
        Me.picWindowsVista.Image = CType(resources.GetObject("picWindowsVista.Image"), System.Drawing.Image)
        Me.picWindowsVista.Location = New System.Drawing.Point(48, 56)
        Me.picWindowsVista.Name = "picWindowsVista"
        Me.picWindowsVista.Size = New System.Drawing.Size(419, 399)
        Me.picWindowsVista.TabIndex = 38
        Me.picWindowsVista.TabStop = False
        '
        'frmSoftwareInstallation
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(520, 539)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lblSelect)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.picWindowsXP)
        Me.Controls.Add(Me.picWindowsVista)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSoftwareInstallation"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calmeren Setup"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents lblSelect As System.Windows.Forms.Label
    Friend WithEvents picWindowsXP As System.Windows.Forms.PictureBox
    Friend WithEvents picWindowsVista As System.Windows.Forms.PictureBox
End Class
