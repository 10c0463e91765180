<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKDrivePerKey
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
        Me.PAN_LWStrg = New System.Windows.Forms.Panel
        Me.UC_HMapSKLWStrg_03 = New UC_HMapSKLWStrg2
        Me.UC_HMapSKLWStrg_02 = New UC_HMapSKLWStrg2
        Me.UC_HMapSKLWStrg_01 = New UC_HMapSKLWStrg2
        Me.PAN_YesNoHelp = New System.Windows.Forms.Panel
        Me.CMD_Help = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.PAN_MidHor = New System.Windows.Forms.Panel
        Me.PAN_Top = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.TXT_ForwardBack_Value = New System.Windows.Forms.TextBox
        Me.TXT_LenkwinkelAenderung_Value = New System.Windows.Forms.TextBox
        Me.SCR_ForwardSteps = New System.Windows.Forms.HScrollBar
        Me.Label3 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.SCR_LenkWinkel = New System.Windows.Forms.HScrollBar
        Me.Label2 = New System.Windows.Forms.Label
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.PAN_Control = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.TXT_LWStrgAnzahl = New System.Windows.Forms.TextBox
        Me.CHK_KeysDefineEnable = New System.Windows.Forms.CheckBox
        Me.CMD_ResetLWxInfos = New System.Windows.Forms.Button
        Me.PAN_LWStrg.SuspendLayout()
        Me.PAN_YesNoHelp.SuspendLayout()
        Me.PAN_Top.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PAN_Control.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_LWStrg
        '
        Me.PAN_LWStrg.Controls.Add(Me.UC_HMapSKLWStrg_03)
        Me.PAN_LWStrg.Controls.Add(Me.UC_HMapSKLWStrg_02)
        Me.PAN_LWStrg.Controls.Add(Me.UC_HMapSKLWStrg_01)
        Me.PAN_LWStrg.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_LWStrg.Location = New System.Drawing.Point(0, 152)
        Me.PAN_LWStrg.Name = "PAN_LWStrg"
        Me.PAN_LWStrg.Size = New System.Drawing.Size(408, 180)
        Me.PAN_LWStrg.TabIndex = 0
        '
        'UC_HMapSKLWStrg_03
        '
        Me.UC_HMapSKLWStrg_03.AchsNummer = 3
        Me.UC_HMapSKLWStrg_03.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UC_HMapSKLWStrg_03.Dock = System.Windows.Forms.DockStyle.Top
        Me.UC_HMapSKLWStrg_03.KeyDefineOn = True
        Me.UC_HMapSKLWStrg_03.Location = New System.Drawing.Point(0, 120)
        Me.UC_HMapSKLWStrg_03.LW = 0
        Me.UC_HMapSKLWStrg_03.LWDegree = 0
        Me.UC_HMapSKLWStrg_03.LWInputEnable = False
        Me.UC_HMapSKLWStrg_03.LWMax = 1.5707963267948966
        Me.UC_HMapSKLWStrg_03.LWMaxDegree = 90
        Me.UC_HMapSKLWStrg_03.MinimumSize = New System.Drawing.Size(260, 50)
        Me.UC_HMapSKLWStrg_03.Name = "UC_HMapSKLWStrg_03"
        Me.UC_HMapSKLWStrg_03.Size = New System.Drawing.Size(408, 60)
        Me.UC_HMapSKLWStrg_03.SpurPos = 0
        Me.UC_HMapSKLWStrg_03.SpurSegDist = 0
        Me.UC_HMapSKLWStrg_03.TabIndex = 2
        '
        'UC_HMapSKLWStrg_02
        '
        Me.UC_HMapSKLWStrg_02.AchsNummer = 2
        Me.UC_HMapSKLWStrg_02.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UC_HMapSKLWStrg_02.Dock = System.Windows.Forms.DockStyle.Top
        Me.UC_HMapSKLWStrg_02.KeyDefineOn = True
        Me.UC_HMapSKLWStrg_02.Location = New System.Drawing.Point(0, 60)
        Me.UC_HMapSKLWStrg_02.LW = 0
        Me.UC_HMapSKLWStrg_02.LWDegree = 0
        Me.UC_HMapSKLWStrg_02.LWInputEnable = False
        Me.UC_HMapSKLWStrg_02.LWMax = 1.5707963267948966
        Me.UC_HMapSKLWStrg_02.LWMaxDegree = 90
        Me.UC_HMapSKLWStrg_02.MinimumSize = New System.Drawing.Size(260, 50)
        Me.UC_HMapSKLWStrg_02.Name = "UC_HMapSKLWStrg_02"
        Me.UC_HMapSKLWStrg_02.Size = New System.Drawing.Size(408, 60)
        Me.UC_HMapSKLWStrg_02.SpurPos = 0
        Me.UC_HMapSKLWStrg_02.SpurSegDist = 0
        Me.UC_HMapSKLWStrg_02.TabIndex = 1
        '
        'UC_HMapSKLWStrg_01
        '
        Me.UC_HMapSKLWStrg_01.AchsNummer = 1
        Me.UC_HMapSKLWStrg_01.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UC_HMapSKLWStrg_01.Dock = System.Windows.Forms.DockStyle.Top
        Me.UC_HMapSKLWStrg_01.KeyDefineOn = True
        Me.UC_HMapSKLWStrg_01.Location = New System.Drawing.Point(0, 0)
        Me.UC_HMapSKLWStrg_01.LW = 0
        Me.UC_HMapSKLWStrg_01.LWDegree = 0
        Me.UC_HMapSKLWStrg_01.LWInputEnable = False
        Me.UC_HMapSKLWStrg_01.LWMax = 1.5707963267948966
        Me.UC_HMapSKLWStrg_01.LWMaxDegree = 90
        Me.UC_HMapSKLWStrg_01.MinimumSize = New System.Drawing.Size(260, 50)
        Me.UC_HMapSKLWStrg_01.Name = "UC_HMapSKLWStrg_01"
        Me.UC_HMapSKLWStrg_01.Size = New System.Drawing.Size(408, 60)
        Me.UC_HMapSKLWStrg_01.SpurPos = 0
        Me.UC_HMapSKLWStrg_01.SpurSegDist = 0
        Me.UC_HMapSKLWStrg_01.TabIndex = 0
        '
        'PAN_YesNoHelp
        '
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Help)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Cancel)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_OK)
        Me.PAN_YesNoHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_YesNoHelp.Location = New System.Drawing.Point(0, 332)
        Me.PAN_YesNoHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_YesNoHelp.Name = "PAN_YesNoHelp"
        Me.PAN_YesNoHelp.Size = New System.Drawing.Size(408, 24)
        Me.PAN_YesNoHelp.TabIndex = 1
        '
        'CMD_Help
        '
        Me.CMD_Help.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_Help.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Help.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Help.Location = New System.Drawing.Point(0, 2)
        Me.CMD_Help.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Help.Name = "CMD_Help"
        Me.CMD_Help.Size = New System.Drawing.Size(61, 22)
        Me.CMD_Help.TabIndex = 2
        Me.CMD_Help.Text = "Hilfe"
        Me.CMD_Help.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Cancel.Location = New System.Drawing.Point(63, 2)
        Me.CMD_Cancel.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(60, 22)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Abbruch"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(125, 2)
        Me.CMD_OK.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(283, 22)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'PAN_MidHor
        '
        Me.PAN_MidHor.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_MidHor.Location = New System.Drawing.Point(0, 148)
        Me.PAN_MidHor.Name = "PAN_MidHor"
        Me.PAN_MidHor.Size = New System.Drawing.Size(408, 4)
        Me.PAN_MidHor.TabIndex = 2
        '
        'PAN_Top
        '
        Me.PAN_Top.Controls.Add(Me.Panel1)
        Me.PAN_Top.Controls.Add(Me.Splitter1)
        Me.PAN_Top.Controls.Add(Me.PAN_Control)
        Me.PAN_Top.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_Top.Location = New System.Drawing.Point(0, 0)
        Me.PAN_Top.Name = "PAN_Top"
        Me.PAN_Top.Size = New System.Drawing.Size(408, 148)
        Me.PAN_Top.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.TXT_ForwardBack_Value)
        Me.Panel1.Controls.Add(Me.TXT_LenkwinkelAenderung_Value)
        Me.Panel1.Controls.Add(Me.SCR_ForwardSteps)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.SCR_LenkWinkel)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(282, 148)
        Me.Panel1.TabIndex = 3
        '
        'TXT_ForwardBack_Value
        '
        Me.TXT_ForwardBack_Value.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ForwardBack_Value.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_ForwardBack_Value.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ForwardBack_Value.Enabled = False
        Me.TXT_ForwardBack_Value.Location = New System.Drawing.Point(238, 41)
        Me.TXT_ForwardBack_Value.Name = "TXT_ForwardBack_Value"
        Me.TXT_ForwardBack_Value.Size = New System.Drawing.Size(43, 20)
        Me.TXT_ForwardBack_Value.TabIndex = 7
        Me.TXT_ForwardBack_Value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TXT_LenkwinkelAenderung_Value
        '
        Me.TXT_LenkwinkelAenderung_Value.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_LenkwinkelAenderung_Value.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_LenkwinkelAenderung_Value.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_LenkwinkelAenderung_Value.Enabled = False
        Me.TXT_LenkwinkelAenderung_Value.Location = New System.Drawing.Point(238, 0)
        Me.TXT_LenkwinkelAenderung_Value.Name = "TXT_LenkwinkelAenderung_Value"
        Me.TXT_LenkwinkelAenderung_Value.Size = New System.Drawing.Size(43, 20)
        Me.TXT_LenkwinkelAenderung_Value.TabIndex = 6
        Me.TXT_LenkwinkelAenderung_Value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SCR_ForwardSteps
        '
        Me.SCR_ForwardSteps.Dock = System.Windows.Forms.DockStyle.Top
        Me.SCR_ForwardSteps.Location = New System.Drawing.Point(0, 62)
        Me.SCR_ForwardSteps.Minimum = 1
        Me.SCR_ForwardSteps.Name = "SCR_ForwardSteps"
        Me.SCR_ForwardSteps.Size = New System.Drawing.Size(280, 18)
        Me.SCR_ForwardSteps.TabIndex = 5
        Me.SCR_ForwardSteps.Value = 1
        '
        'Label3
        '
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(0, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(280, 20)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Vorwärts-/Rückwärtsbewegung je Tastendruck"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 38)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(280, 4)
        Me.Panel2.TabIndex = 3
        '
        'SCR_LenkWinkel
        '
        Me.SCR_LenkWinkel.Dock = System.Windows.Forms.DockStyle.Top
        Me.SCR_LenkWinkel.Location = New System.Drawing.Point(0, 20)
        Me.SCR_LenkWinkel.Maximum = 90
        Me.SCR_LenkWinkel.Minimum = 1
        Me.SCR_LenkWinkel.Name = "SCR_LenkWinkel"
        Me.SCR_LenkWinkel.Size = New System.Drawing.Size(280, 18)
        Me.SCR_LenkWinkel.TabIndex = 1
        Me.SCR_LenkWinkel.Value = 5
        '
        'Label2
        '
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(280, 20)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Lenkwinkeländerung je Tastendruck"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Location = New System.Drawing.Point(282, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(4, 148)
        Me.Splitter1.TabIndex = 2
        Me.Splitter1.TabStop = False
        '
        'PAN_Control
        '
        Me.PAN_Control.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_Control.Controls.Add(Me.CMD_ResetLWxInfos)
        Me.PAN_Control.Controls.Add(Me.Label1)
        Me.PAN_Control.Controls.Add(Me.TXT_LWStrgAnzahl)
        Me.PAN_Control.Controls.Add(Me.CHK_KeysDefineEnable)
        Me.PAN_Control.Dock = System.Windows.Forms.DockStyle.Right
        Me.PAN_Control.Location = New System.Drawing.Point(286, 0)
        Me.PAN_Control.MinimumSize = New System.Drawing.Size(100, 2)
        Me.PAN_Control.Name = "PAN_Control"
        Me.PAN_Control.Size = New System.Drawing.Size(122, 148)
        Me.PAN_Control.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(-2, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "LenkStrg-Anzahl:"
        '
        'TXT_LWStrgAnzahl
        '
        Me.TXT_LWStrgAnzahl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_LWStrgAnzahl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_LWStrgAnzahl.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_LWStrgAnzahl.Enabled = False
        Me.TXT_LWStrgAnzahl.Location = New System.Drawing.Point(92, 24)
        Me.TXT_LWStrgAnzahl.Name = "TXT_LWStrgAnzahl"
        Me.TXT_LWStrgAnzahl.Size = New System.Drawing.Size(27, 20)
        Me.TXT_LWStrgAnzahl.TabIndex = 1
        Me.TXT_LWStrgAnzahl.Text = "1"
        Me.TXT_LWStrgAnzahl.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CHK_KeysDefineEnable
        '
        Me.CHK_KeysDefineEnable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_KeysDefineEnable.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_KeysDefineEnable.Appearance = System.Windows.Forms.Appearance.Button
        Me.CHK_KeysDefineEnable.FlatAppearance.CheckedBackColor = System.Drawing.Color.RoyalBlue
        Me.CHK_KeysDefineEnable.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CHK_KeysDefineEnable.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_KeysDefineEnable.Location = New System.Drawing.Point(1, 1)
        Me.CHK_KeysDefineEnable.Name = "CHK_KeysDefineEnable"
        Me.CHK_KeysDefineEnable.Size = New System.Drawing.Size(118, 22)
        Me.CHK_KeysDefineEnable.TabIndex = 0
        Me.CHK_KeysDefineEnable.Text = "Tastendefinition"
        Me.CHK_KeysDefineEnable.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.CHK_KeysDefineEnable.UseVisualStyleBackColor = True
        '
        'CMD_ResetLWxInfos
        '
        Me.CMD_ResetLWxInfos.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ResetLWxInfos.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_ResetLWxInfos.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ResetLWxInfos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ResetLWxInfos.Location = New System.Drawing.Point(1, 58)
        Me.CMD_ResetLWxInfos.Name = "CMD_ResetLWxInfos"
        Me.CMD_ResetLWxInfos.Size = New System.Drawing.Size(118, 22)
        Me.CMD_ResetLWxInfos.TabIndex = 3
        Me.CMD_ResetLWxInfos.Text = "Reset LWxInfos"
        Me.CMD_ResetLWxInfos.UseVisualStyleBackColor = True
        '
        'UC_HMapSKDrivePerKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.PAN_Top)
        Me.Controls.Add(Me.PAN_MidHor)
        Me.Controls.Add(Me.PAN_LWStrg)
        Me.Controls.Add(Me.PAN_YesNoHelp)
        Me.Name = "UC_HMapSKDrivePerKey"
        Me.Size = New System.Drawing.Size(408, 356)
        Me.PAN_LWStrg.ResumeLayout(False)
        Me.PAN_YesNoHelp.ResumeLayout(False)
        Me.PAN_Top.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PAN_Control.ResumeLayout(False)
        Me.PAN_Control.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_LWStrg As System.Windows.Forms.Panel
    Friend WithEvents UC_HMapSKLWStrg_03 As UC_HMapSKLWStrg2
    Friend WithEvents UC_HMapSKLWStrg_02 As UC_HMapSKLWStrg2
    Friend WithEvents UC_HMapSKLWStrg_01 As UC_HMapSKLWStrg2
    Friend WithEvents PAN_YesNoHelp As System.Windows.Forms.Panel
    Friend WithEvents CMD_Help As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents PAN_MidHor As System.Windows.Forms.Panel
    Friend WithEvents PAN_Top As System.Windows.Forms.Panel
    Friend WithEvents PAN_Control As System.Windows.Forms.Panel
    Friend WithEvents CHK_KeysDefineEnable As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TXT_LWStrgAnzahl As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SCR_LenkWinkel As System.Windows.Forms.HScrollBar
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents SCR_ForwardSteps As System.Windows.Forms.HScrollBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TXT_LenkwinkelAenderung_Value As System.Windows.Forms.TextBox
    Friend WithEvents TXT_ForwardBack_Value As System.Windows.Forms.TextBox
    Friend WithEvents CMD_ResetLWxInfos As System.Windows.Forms.Button

End Class
