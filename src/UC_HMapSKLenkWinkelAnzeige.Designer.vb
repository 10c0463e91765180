<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKLenkWinkelAnzeige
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
        Me.L_LenkWinkel = New System.Windows.Forms.Label()
        Me.PAN_LWLeft = New System.Windows.Forms.Panel()
        Me.PAN_LWRight = New System.Windows.Forms.Panel()
        Me.PAN_LWLeft.SuspendLayout()
        Me.SuspendLayout()
        '
        'L_LenkWinkel
        '
        Me.L_LenkWinkel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_LenkWinkel.AutoSize = True
        Me.L_LenkWinkel.BackColor = System.Drawing.SystemColors.Window
        Me.L_LenkWinkel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.L_LenkWinkel.Location = New System.Drawing.Point(3, 0)
        Me.L_LenkWinkel.MinimumSize = New System.Drawing.Size(20, 15)
        Me.L_LenkWinkel.Name = "L_LenkWinkel"
        Me.L_LenkWinkel.Size = New System.Drawing.Size(20, 20)
        Me.L_LenkWinkel.TabIndex = 0
        Me.L_LenkWinkel.Text = "0°"
        Me.L_LenkWinkel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.L_LenkWinkel.UseCompatibleTextRendering = True
        '
        'PAN_LWLeft
        '
        Me.PAN_LWLeft.BackColor = System.Drawing.SystemColors.Window
        Me.PAN_LWLeft.Controls.Add(Me.L_LenkWinkel)
        Me.PAN_LWLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.PAN_LWLeft.Location = New System.Drawing.Point(0, 0)
        Me.PAN_LWLeft.Name = "PAN_LWLeft"
        Me.PAN_LWLeft.Size = New System.Drawing.Size(200, 63)
        Me.PAN_LWLeft.TabIndex = 1
        '
        'PAN_LWRight
        '
        Me.PAN_LWRight.BackColor = System.Drawing.SystemColors.Window
        Me.PAN_LWRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_LWRight.Location = New System.Drawing.Point(200, 0)
        Me.PAN_LWRight.Name = "PAN_LWRight"
        Me.PAN_LWRight.Size = New System.Drawing.Size(200, 63)
        Me.PAN_LWRight.TabIndex = 2
        '
        'UC_HMapSKLenkWinkelAnzeige
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.PAN_LWRight)
        Me.Controls.Add(Me.PAN_LWLeft)
        Me.Name = "UC_HMapSKLenkWinkelAnzeige"
        Me.Size = New System.Drawing.Size(400, 63)
        Me.PAN_LWLeft.ResumeLayout(False)
        Me.PAN_LWLeft.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_LenkWinkel As System.Windows.Forms.Label
    Friend WithEvents PAN_LWLeft As System.Windows.Forms.Panel
    Friend WithEvents PAN_LWRight As System.Windows.Forms.Panel

End Class
