<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKLenkWinkelSteuerung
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_HMapSKLenkWinkelSteuerung))
        Me.PIC_Achse = New System.Windows.Forms.PictureBox
        Me.TXT_LenkWinkel = New System.Windows.Forms.TextBox
        Me.L_FontVorlage = New System.Windows.Forms.Label
        CType(Me.PIC_Achse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PIC_Achse
        '
        Me.PIC_Achse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PIC_Achse.BackColor = System.Drawing.Color.Red
        Me.PIC_Achse.Location = New System.Drawing.Point(20, 18)
        Me.PIC_Achse.Name = "PIC_Achse"
        Me.PIC_Achse.Size = New System.Drawing.Size(160, 32)
        Me.PIC_Achse.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PIC_Achse.TabIndex = 0
        Me.PIC_Achse.TabStop = False
        Me.PIC_Achse.Visible = False
        '
        'TXT_LenkWinkel
        '
        Me.TXT_LenkWinkel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_LenkWinkel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_LenkWinkel.Enabled = False
        Me.TXT_LenkWinkel.Location = New System.Drawing.Point(60, 1)
        Me.TXT_LenkWinkel.Name = "TXT_LenkWinkel"
        Me.TXT_LenkWinkel.Size = New System.Drawing.Size(80, 20)
        Me.TXT_LenkWinkel.TabIndex = 2
        Me.TXT_LenkWinkel.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'L_FontVorlage
        '
        Me.L_FontVorlage.AutoSize = True
        Me.L_FontVorlage.BackColor = System.Drawing.Color.Red
        Me.L_FontVorlage.Location = New System.Drawing.Point(1, 1)
        Me.L_FontVorlage.Name = "L_FontVorlage"
        Me.L_FontVorlage.Size = New System.Drawing.Size(0, 13)
        Me.L_FontVorlage.TabIndex = 3
        Me.L_FontVorlage.Visible = False
        '
        'UC_HMapSKLenkWinkelSteuerung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.L_FontVorlage)
        Me.Controls.Add(Me.TXT_LenkWinkel)
        Me.Controls.Add(Me.PIC_Achse)
        Me.MinimumSize = New System.Drawing.Size(140, 50)
        Me.Name = "UC_HMapSKLenkWinkelSteuerung"
        Me.Size = New System.Drawing.Size(200, 50)
        CType(Me.PIC_Achse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PIC_Achse As System.Windows.Forms.PictureBox
    Friend WithEvents TXT_LenkWinkel As System.Windows.Forms.TextBox
    Friend WithEvents L_FontVorlage As System.Windows.Forms.Label

End Class
