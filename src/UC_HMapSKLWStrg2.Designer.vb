<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKLWStrg2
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
        Me.UC_HMapSKLWStrg = New UC_HMapSKLenkWinkelSteuerung()
        Me.TXT_KeyLeft = New System.Windows.Forms.TextBox()
        Me.TXT_KeyRight = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TXT_KeyForward = New System.Windows.Forms.TextBox()
        Me.TXT_KeyBack = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'UC_HMapSKLWStrg
        '
        Me.UC_HMapSKLWStrg.AchsNummer = 1
        Me.UC_HMapSKLWStrg.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UC_HMapSKLWStrg.Location = New System.Drawing.Point(0, 0)
        Me.UC_HMapSKLWStrg.LW = 0.0R
        Me.UC_HMapSKLWStrg.LWDegree = 0.0R
        Me.UC_HMapSKLWStrg.LWInputEnable = False
        Me.UC_HMapSKLWStrg.LWMax = 1.5707963267948966R
        Me.UC_HMapSKLWStrg.LWMaxDegree = 90.0R
        Me.UC_HMapSKLWStrg.MinimumSize = New System.Drawing.Size(140, 50)
        Me.UC_HMapSKLWStrg.Name = "UC_HMapSKLWStrg"
        Me.UC_HMapSKLWStrg.Size = New System.Drawing.Size(241, 52)
        Me.UC_HMapSKLWStrg.SpurPos = 0.0R
        Me.UC_HMapSKLWStrg.SpurSegDist = 0.0R
        Me.UC_HMapSKLWStrg.TabIndex = 0
        '
        'TXT_KeyLeft
        '
        Me.TXT_KeyLeft.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_KeyLeft.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_KeyLeft.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_KeyLeft.Location = New System.Drawing.Point(244, 14)
        Me.TXT_KeyLeft.Name = "TXT_KeyLeft"
        Me.TXT_KeyLeft.Size = New System.Drawing.Size(32, 20)
        Me.TXT_KeyLeft.TabIndex = 1
        Me.TXT_KeyLeft.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TXT_KeyRight
        '
        Me.TXT_KeyRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_KeyRight.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_KeyRight.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_KeyRight.Location = New System.Drawing.Point(308, 14)
        Me.TXT_KeyRight.Name = "TXT_KeyRight"
        Me.TXT_KeyRight.Size = New System.Drawing.Size(32, 20)
        Me.TXT_KeyRight.TabIndex = 3
        Me.TXT_KeyRight.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Location = New System.Drawing.Point(240, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1, 52)
        Me.Panel1.TabIndex = 5
        '
        'TXT_KeyForward
        '
        Me.TXT_KeyForward.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_KeyForward.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_KeyForward.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_KeyForward.Location = New System.Drawing.Point(276, 3)
        Me.TXT_KeyForward.Name = "TXT_KeyForward"
        Me.TXT_KeyForward.Size = New System.Drawing.Size(32, 20)
        Me.TXT_KeyForward.TabIndex = 6
        Me.TXT_KeyForward.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TXT_KeyBack
        '
        Me.TXT_KeyBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_KeyBack.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_KeyBack.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_KeyBack.Location = New System.Drawing.Point(276, 29)
        Me.TXT_KeyBack.Name = "TXT_KeyBack"
        Me.TXT_KeyBack.Size = New System.Drawing.Size(32, 20)
        Me.TXT_KeyBack.TabIndex = 7
        Me.TXT_KeyBack.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'UC_HMapSKLWStrg2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.TXT_KeyBack)
        Me.Controls.Add(Me.TXT_KeyForward)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TXT_KeyRight)
        Me.Controls.Add(Me.TXT_KeyLeft)
        Me.Controls.Add(Me.UC_HMapSKLWStrg)
        Me.MinimumSize = New System.Drawing.Size(260, 50)
        Me.Name = "UC_HMapSKLWStrg2"
        Me.Size = New System.Drawing.Size(340, 52)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents UC_HMapSKLWStrg As UC_HMapSKLenkWinkelSteuerung
    Friend WithEvents TXT_KeyLeft As System.Windows.Forms.TextBox
    Friend WithEvents TXT_KeyRight As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TXT_KeyForward As System.Windows.Forms.TextBox
    Friend WithEvents TXT_KeyBack As System.Windows.Forms.TextBox

End Class
