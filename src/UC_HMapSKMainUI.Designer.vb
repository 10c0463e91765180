<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKMainUI
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Components = New System.ComponentModel.Container
        PAN_HMapSKMain = New System.Windows.Forms.Panel
        Label5 = New System.Windows.Forms.Label
        Label9 = New System.Windows.Forms.Label
        Panel13 = New System.Windows.Forms.Panel
        CHK_AnfahrtSichtDraw = New System.Windows.Forms.CheckBox
        Panel12 = New System.Windows.Forms.Panel
        COMB_AnfahrtSichtVorne = New System.Windows.Forms.ComboBox
        Panel11 = New System.Windows.Forms.Panel
        COMB_AnfahrtSichtHinten = New System.Windows.Forms.ComboBox
        Label10 = New System.Windows.Forms.Label
        Label12 = New System.Windows.Forms.Label
        Label8 = New System.Windows.Forms.Label
        Panel10 = New System.Windows.Forms.Panel
        CMD_TestDriveReset = New System.Windows.Forms.Button
        CMD_TestDrive = New System.Windows.Forms.Button
        CMD_ShowErrMsgs = New System.Windows.Forms.Button
        Panel9 = New System.Windows.Forms.Panel
        Label7 = New System.Windows.Forms.Label
        Panel7 = New System.Windows.Forms.Panel
        CHK_QuckDrawSichtfeldschraffur = New System.Windows.Forms.CheckBox
        CHK_QuckDrawSichtfeldlinien = New System.Windows.Forms.CheckBox
        CMD_FzgSichtfeldErase = New System.Windows.Forms.Button
        CMD_FzgSichtfeldDraw = New System.Windows.Forms.Button
        Panel8 = New System.Windows.Forms.Panel
        COMB_SichtFeldType = New System.Windows.Forms.ComboBox
        Panel5 = New System.Windows.Forms.Panel
        Label6 = New System.Windows.Forms.Label
        Panel1 = New System.Windows.Forms.Panel
        Panel6 = New System.Windows.Forms.Panel
        PAN_HMapSK_FzgList = New System.Windows.Forms.Panel
        TREE_FzgStruktur = New System.Windows.Forms.TreeView
        PAN_HMapSK_QuickDraw = New System.Windows.Forms.Panel
        CHK_ShowAngleOnWheels = New System.Windows.Forms.CheckBox
        CHK_FzgDraw_QuickDraw_HoldCenter = New System.Windows.Forms.CheckBox
        CMD_FzgDraw_QuickDrawClear = New System.Windows.Forms.Button
        CMD_HMapSKQD_fixQDObject = New System.Windows.Forms.Button
        Me.UC_HMapSKLenkWinkelSteuerung = New TORTERIO.HMapSkNET.UC_HMapSKLenkWinkelSteuerung
        Panel3 = New System.Windows.Forms.Panel
        HScroll_QuickDraw = New System.Windows.Forms.HScrollBar
        Label1 = New System.Windows.Forms.Label
        PAN_HMapSK_Draw = New System.Windows.Forms.Panel
        CMD_FzgDrawSingle_LWUeberSchreitungen = New System.Windows.Forms.Button
        CMD_FzgDrawSingle_HatchOnly = New System.Windows.Forms.Button
        CMD_FzgDrawSingle_RegionOnly = New System.Windows.Forms.Button
        Panel4 = New System.Windows.Forms.Panel
        TXT_FzgPosStepSize = New System.Windows.Forms.TextBox
        TXT_FzgPosStart = New System.Windows.Forms.TextBox
        TXT_FzgPosEnd = New System.Windows.Forms.TextBox
        Label2 = New System.Windows.Forms.Label
        CMD_FzgDrawSingle = New System.Windows.Forms.Button
        Panel2 = New System.Windows.Forms.Panel
        Label4 = New System.Windows.Forms.Label
        L_FzgPosEnd = New System.Windows.Forms.Label
        L_FzgPosStart = New System.Windows.Forms.Label
        Label3 = New System.Windows.Forms.Label
        Label11 = New System.Windows.Forms.Label
        PAN_HMapDGM = New System.Windows.Forms.Panel
        CMD_HMapSK_ProjBlock_SetFzgVerweis = New System.Windows.Forms.Button
        CMD_HMapSK_ProjBlock_SetAchseVerweis = New System.Windows.Forms.Button
        CMD_HMapSK_ProjBlockCreate = New System.Windows.Forms.Button
        CMD_HMapSK_ProjBlockSelect = New System.Windows.Forms.Button
        CHK_PanVisible_DGM = New System.Windows.Forms.CheckBox
        L_HMapSKMain = New System.Windows.Forms.Label
        L_Dummy = New System.Windows.Forms.Label
        PAN_HMapSKMain_Properties = New System.Windows.Forms.Panel
        PG_HMapSKMain = New System.Windows.Forms.PropertyGrid
        CMD_HMapSKProperties_SaveAsDefaults = New System.Windows.Forms.Button
        Panel14 = New System.Windows.Forms.Panel
        CHK_PanVisible_Properties = New System.Windows.Forms.CheckBox
        Label18 = New System.Windows.Forms.Label
        TTMain = New System.Windows.Forms.ToolTip(Components)
        Splitter1 = New System.Windows.Forms.Splitter
        PAN_HMapSKMain.SuspendLayout()
        Panel13.SuspendLayout()
        Panel12.SuspendLayout()
        Panel11.SuspendLayout()
        Panel10.SuspendLayout()
        Panel7.SuspendLayout()
        Panel8.SuspendLayout()
        PAN_HMapSK_FzgList.SuspendLayout()
        PAN_HMapSK_QuickDraw.SuspendLayout()
        Panel3.SuspendLayout()
        PAN_HMapSK_Draw.SuspendLayout()
        Panel4.SuspendLayout()
        Panel2.SuspendLayout()
        PAN_HMapDGM.SuspendLayout()
        PAN_HMapSKMain_Properties.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_HMapSKMain
        '
        PAN_HMapSKMain.BackColor = System.Drawing.SystemColors.Control
        PAN_HMapSKMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapSKMain.Controls.Add(Me.Label5)
        PAN_HMapSKMain.Controls.Add(Me.Label9)
        PAN_HMapSKMain.Controls.Add(Me.Panel13)
        PAN_HMapSKMain.Controls.Add(Me.Label8)
        PAN_HMapSKMain.Controls.Add(Me.Panel10)
        PAN_HMapSKMain.Controls.Add(Me.Panel9)
        PAN_HMapSKMain.Controls.Add(Me.Label7)
        PAN_HMapSKMain.Controls.Add(Me.Panel7)
        PAN_HMapSKMain.Controls.Add(Me.Panel5)
        PAN_HMapSKMain.Controls.Add(Me.Label6)
        PAN_HMapSKMain.Controls.Add(Me.Panel1)
        PAN_HMapSKMain.Controls.Add(Me.Panel6)
        PAN_HMapSKMain.Controls.Add(Me.PAN_HMapSK_FzgList)
        PAN_HMapSKMain.Controls.Add(Me.PAN_HMapSK_QuickDraw)
        PAN_HMapSKMain.Controls.Add(Me.Label1)
        PAN_HMapSKMain.Controls.Add(Me.PAN_HMapSK_Draw)
        PAN_HMapSKMain.Controls.Add(Me.Label11)
        PAN_HMapSKMain.Controls.Add(Me.PAN_HMapDGM)
        PAN_HMapSKMain.Controls.Add(Me.CHK_PanVisible_DGM)
        PAN_HMapSKMain.Controls.Add(Me.L_HMapSKMain)
        PAN_HMapSKMain.Dock = System.Windows.Forms.DockStyle.Top
        PAN_HMapSKMain.Location = New System.Drawing.Point(0, 8)
        PAN_HMapSKMain.Name = "PAN_HMapSKMain"
        PAN_HMapSKMain.Size = New System.Drawing.Size(290, 445)
        PAN_HMapSKMain.TabIndex = 2
        '
        'Label5
        '
        Label5.BackColor = System.Drawing.Color.Transparent
        Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label5.Location = New System.Drawing.Point(7, 352)
        Label5.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(185, 14)
        Label5.TabIndex = 26
        Label5.Text = "Fahrzeugpunkte - Schleppkurven"
        '
        'Label9
        '
        Label9.BackColor = System.Drawing.Color.Transparent
        Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label9.Location = New System.Drawing.Point(6, 177)
        Label9.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label9.Name = "Label9"
        Label9.Size = New System.Drawing.Size(102, 14)
        Label9.TabIndex = 36
        Label9.Text = "Anfahrtsichtweite"
        '
        'Panel13
        '
        Panel13.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel13.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel13.Controls.Add(Me.CHK_AnfahrtSichtDraw)
        Panel13.Controls.Add(Me.Panel12)
        Panel13.Controls.Add(Me.Panel11)
        Panel13.Controls.Add(Me.Label10)
        Panel13.Controls.Add(Me.Label12)
        Panel13.Location = New System.Drawing.Point(3, 183)
        Panel13.Name = "Panel13"
        Panel13.Size = New System.Drawing.Size(281, 52)
        Panel13.TabIndex = 35
        '
        'CHK_AnfahrtSichtDraw
        '
        CHK_AnfahrtSichtDraw.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_AnfahrtSichtDraw.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        CHK_AnfahrtSichtDraw.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_AnfahrtSichtDraw.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_AnfahrtSichtDraw.Location = New System.Drawing.Point(215, 11)
        CHK_AnfahrtSichtDraw.Name = "CHK_AnfahrtSichtDraw"
        CHK_AnfahrtSichtDraw.Size = New System.Drawing.Size(65, 32)
        CHK_AnfahrtSichtDraw.TabIndex = 41
        CHK_AnfahrtSichtDraw.Text = "in QD zeichnen"
        CHK_AnfahrtSichtDraw.TextAlign = System.Drawing.ContentAlignment.TopLeft
        TTMain.SetToolTip(CHK_AnfahrtSichtDraw, "Wenn aktiviert, werden Anfahrtssichtweiten im QuickDraw-Modus mitgezeichnet")
        CHK_AnfahrtSichtDraw.UseVisualStyleBackColor = True
        '
        'Panel12
        '
        Panel12.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel12.Controls.Add(Me.COMB_AnfahrtSichtVorne)
        Panel12.Location = New System.Drawing.Point(52, 8)
        Panel12.Name = "Panel12"
        Panel12.Size = New System.Drawing.Size(157, 20)
        Panel12.TabIndex = 38
        TTMain.SetToolTip(Panel12, "Geschwindigkeit des von entgegenkommenden Verkehrs." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alternativ kann der Wert überschrieben werden und bestimmt" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dann die Distanz" & _
                " in Meter")
        '
        'COMB_AnfahrtSichtVorne
        '
        COMB_AnfahrtSichtVorne.Dock = System.Windows.Forms.DockStyle.Fill
        COMB_AnfahrtSichtVorne.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        COMB_AnfahrtSichtVorne.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        COMB_AnfahrtSichtVorne.FormattingEnabled = True
        COMB_AnfahrtSichtVorne.Location = New System.Drawing.Point(0, 0)
        COMB_AnfahrtSichtVorne.Name = "COMB_AnfahrtSichtVorne"
        COMB_AnfahrtSichtVorne.Size = New System.Drawing.Size(155, 21)
        COMB_AnfahrtSichtVorne.TabIndex = 0
        TTMain.SetToolTip(COMB_AnfahrtSichtVorne, "Geschwindigkeit des von entgegenkommenden Verkehrs." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alternativ kann der Wert überschrieben werden und bestimmt" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dann die Distanz" & _
                " in Meter")
        '
        'Panel11
        '
        Panel11.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel11.Controls.Add(Me.COMB_AnfahrtSichtHinten)
        Panel11.Location = New System.Drawing.Point(52, 29)
        Panel11.Name = "Panel11"
        Panel11.Size = New System.Drawing.Size(157, 20)
        Panel11.TabIndex = 37
        TTMain.SetToolTip(Panel11, "Geschwindigkeit des von hinten ankommenden Verkehrs" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alternativ kann der Wert überschrieben werden und bestimmt" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dann die" & _
                " Distanz in Meter")
        '
        'COMB_AnfahrtSichtHinten
        '
        COMB_AnfahrtSichtHinten.Dock = System.Windows.Forms.DockStyle.Fill
        COMB_AnfahrtSichtHinten.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        COMB_AnfahrtSichtHinten.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        COMB_AnfahrtSichtHinten.FormattingEnabled = True
        COMB_AnfahrtSichtHinten.Location = New System.Drawing.Point(0, 0)
        COMB_AnfahrtSichtHinten.Name = "COMB_AnfahrtSichtHinten"
        COMB_AnfahrtSichtHinten.Size = New System.Drawing.Size(155, 21)
        COMB_AnfahrtSichtHinten.TabIndex = 0
        TTMain.SetToolTip(COMB_AnfahrtSichtHinten, "Geschwindigkeit des von hinten ankommenden Verkehrs" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alternativ kann der Wert überschrieben werden und bestimmt" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dann die" & _
                " Distanz in Meter")
        '
        'Label10
        '
        Label10.BackColor = System.Drawing.Color.Transparent
        Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label10.Location = New System.Drawing.Point(3, 11)
        Label10.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label10.Name = "Label10"
        Label10.Size = New System.Drawing.Size(102, 14)
        Label10.TabIndex = 39
        Label10.Text = "vorne:"
        '
        'Label12
        '
        Label12.BackColor = System.Drawing.Color.Transparent
        Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label12.Location = New System.Drawing.Point(3, 29)
        Label12.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label12.Name = "Label12"
        Label12.Size = New System.Drawing.Size(102, 14)
        Label12.TabIndex = 40
        Label12.Text = "hinten:"
        '
        'Label8
        '
        Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label8.Location = New System.Drawing.Point(180, 20)
        Label8.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label8.Name = "Label8"
        Label8.Size = New System.Drawing.Size(41, 12)
        Label8.TabIndex = 34
        Label8.Text = "Tools"
        '
        'Panel10
        '
        Panel10.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel10.Controls.Add(Me.CMD_TestDriveReset)
        Panel10.Controls.Add(Me.CMD_TestDrive)
        Panel10.Controls.Add(Me.CMD_ShowErrMsgs)
        Panel10.Location = New System.Drawing.Point(177, 26)
        Panel10.Name = "Panel10"
        Panel10.Size = New System.Drawing.Size(107, 34)
        Panel10.TabIndex = 33
        '
        'CMD_TestDriveReset
        '
        CMD_TestDriveReset.BackColor = System.Drawing.SystemColors.Control
        CMD_TestDriveReset.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_TestDriveReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_TestDriveReset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_TestDriveReset.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_TestDriveReset.Image = My.Resources.Resources.HMapSK_LenkRad02_16x16
        CMD_TestDriveReset.Location = New System.Drawing.Point(24, 11)
        CMD_TestDriveReset.Margin = New System.Windows.Forms.Padding(0, 1, 1, 1)
        CMD_TestDriveReset.Name = "CMD_TestDriveReset"
        CMD_TestDriveReset.Size = New System.Drawing.Size(24, 20)
        CMD_TestDriveReset.TabIndex = 16
        TTMain.SetToolTip(CMD_TestDriveReset, "Zurücksetzen der Informationen der selbstlenkenden Achsen")
        CMD_TestDriveReset.UseVisualStyleBackColor = False
        '
        'CMD_TestDrive
        '
        CMD_TestDrive.BackColor = System.Drawing.SystemColors.Control
        CMD_TestDrive.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_TestDrive.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_TestDrive.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_TestDrive.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_TestDrive.Image = My.Resources.Resources.HMapSK_LenkRad01_16x16
        CMD_TestDrive.Location = New System.Drawing.Point(1, 11)
        CMD_TestDrive.Margin = New System.Windows.Forms.Padding(0, 1, 1, 1)
        CMD_TestDrive.Name = "CMD_TestDrive"
        CMD_TestDrive.Size = New System.Drawing.Size(24, 20)
        CMD_TestDrive.TabIndex = 15
        TTMain.SetToolTip(CMD_TestDrive, "Manuelle Fzg-/Lenkungssteuerung über Tastatur")
        CMD_TestDrive.UseVisualStyleBackColor = False
        '
        'CMD_ShowErrMsgs
        '
        CMD_ShowErrMsgs.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_ShowErrMsgs.BackColor = System.Drawing.SystemColors.Control
        CMD_ShowErrMsgs.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_ShowErrMsgs.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_ShowErrMsgs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_ShowErrMsgs.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_ShowErrMsgs.Image = My.Resources.Resources.TORTERIO_MsgErrShow
        CMD_ShowErrMsgs.Location = New System.Drawing.Point(80, 11)
        CMD_ShowErrMsgs.Margin = New System.Windows.Forms.Padding(0, 1, 1, 1)
        CMD_ShowErrMsgs.Name = "CMD_ShowErrMsgs"
        CMD_ShowErrMsgs.Size = New System.Drawing.Size(24, 20)
        CMD_ShowErrMsgs.TabIndex = 13
        TTMain.SetToolTip(CMD_ShowErrMsgs, "Fehler-/Meldungsausgaben anzeigen")
        CMD_ShowErrMsgs.UseVisualStyleBackColor = False
        '
        'Panel9
        '
        Panel9.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel9.BackColor = System.Drawing.SystemColors.MenuHighlight
        Panel9.Location = New System.Drawing.Point(3, 237)
        Panel9.Name = "Panel9"
        Panel9.Size = New System.Drawing.Size(282, 7)
        Panel9.TabIndex = 32
        '
        'Label7
        '
        Label7.BackColor = System.Drawing.Color.Transparent
        Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label7.Location = New System.Drawing.Point(6, 135)
        Label7.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label7.Name = "Label7"
        Label7.Size = New System.Drawing.Size(140, 14)
        Label7.TabIndex = 31
        Label7.Text = "Fahrzeug Sichtbereiche"
        '
        'Panel7
        '
        Panel7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel7.Controls.Add(Me.CHK_QuckDrawSichtfeldschraffur)
        Panel7.Controls.Add(Me.CHK_QuckDrawSichtfeldlinien)
        Panel7.Controls.Add(Me.CMD_FzgSichtfeldErase)
        Panel7.Controls.Add(Me.CMD_FzgSichtfeldDraw)
        Panel7.Controls.Add(Me.Panel8)
        Panel7.Location = New System.Drawing.Point(3, 141)
        Panel7.Name = "Panel7"
        Panel7.Size = New System.Drawing.Size(282, 35)
        Panel7.TabIndex = 30
        '
        'CHK_QuckDrawSichtfeldschraffur
        '
        CHK_QuckDrawSichtfeldschraffur.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_QuckDrawSichtfeldschraffur.AutoSize = True
        CHK_QuckDrawSichtfeldschraffur.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_QuckDrawSichtfeldschraffur.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_QuckDrawSichtfeldschraffur.Location = New System.Drawing.Point(215, 20)
        CHK_QuckDrawSichtfeldschraffur.Name = "CHK_QuckDrawSichtfeldschraffur"
        CHK_QuckDrawSichtfeldschraffur.Size = New System.Drawing.Size(12, 11)
        CHK_QuckDrawSichtfeldschraffur.TabIndex = 38
        TTMain.SetToolTip(CHK_QuckDrawSichtfeldschraffur, "Wenn aktiviert, werden die Sichtfeldschraffuren im QuickDraw-Modus mitgezeichnet")
        CHK_QuckDrawSichtfeldschraffur.UseVisualStyleBackColor = True
        '
        'CHK_QuckDrawSichtfeldlinien
        '
        CHK_QuckDrawSichtfeldlinien.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_QuckDrawSichtfeldlinien.AutoSize = True
        CHK_QuckDrawSichtfeldlinien.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_QuckDrawSichtfeldlinien.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_QuckDrawSichtfeldlinien.Location = New System.Drawing.Point(215, 10)
        CHK_QuckDrawSichtfeldlinien.Name = "CHK_QuckDrawSichtfeldlinien"
        CHK_QuckDrawSichtfeldlinien.Size = New System.Drawing.Size(12, 11)
        CHK_QuckDrawSichtfeldlinien.TabIndex = 37
        TTMain.SetToolTip(CHK_QuckDrawSichtfeldlinien, "Wenn aktiviert, werden die Sichtfeldlinien im QuickDraw-Modus mitgezeichnet")
        CHK_QuckDrawSichtfeldlinien.UseVisualStyleBackColor = True
        '
        'CMD_FzgSichtfeldErase
        '
        CMD_FzgSichtfeldErase.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgSichtfeldErase.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgSichtfeldErase.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgSichtfeldErase.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgSichtfeldErase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgSichtfeldErase.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgSichtfeldErase.Image = My.Resources.Resources.FzgEraseSichtfeld01_16x16
        CMD_FzgSichtfeldErase.Location = New System.Drawing.Point(255, 11)
        CMD_FzgSichtfeldErase.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgSichtfeldErase.Name = "CMD_FzgSichtfeldErase"
        CMD_FzgSichtfeldErase.Size = New System.Drawing.Size(24, 20)
        CMD_FzgSichtfeldErase.TabIndex = 34
        TTMain.SetToolTip(CMD_FzgSichtfeldErase, "Elemente von Sichtfeld-Ergebnislayer löschen")
        CMD_FzgSichtfeldErase.UseVisualStyleBackColor = False
        '
        'CMD_FzgSichtfeldDraw
        '
        CMD_FzgSichtfeldDraw.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgSichtfeldDraw.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgSichtfeldDraw.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgSichtfeldDraw.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgSichtfeldDraw.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgSichtfeldDraw.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgSichtfeldDraw.Image = My.Resources.Resources.FzgDrawSichtfeld01_16x16
        CMD_FzgSichtfeldDraw.Location = New System.Drawing.Point(232, 11)
        CMD_FzgSichtfeldDraw.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgSichtfeldDraw.Name = "CMD_FzgSichtfeldDraw"
        CMD_FzgSichtfeldDraw.Size = New System.Drawing.Size(24, 20)
        CMD_FzgSichtfeldDraw.TabIndex = 33
        TTMain.SetToolTip(CMD_FzgSichtfeldDraw, "Sichtfeldlinien von Fahrzeug zeichnen")
        CMD_FzgSichtfeldDraw.UseVisualStyleBackColor = False
        '
        'Panel8
        '
        Panel8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel8.Controls.Add(Me.COMB_SichtFeldType)
        Panel8.Location = New System.Drawing.Point(2, 11)
        Panel8.Name = "Panel8"
        Panel8.Size = New System.Drawing.Size(207, 20)
        Panel8.TabIndex = 32
        '
        'COMB_SichtFeldType
        '
        COMB_SichtFeldType.Dock = System.Windows.Forms.DockStyle.Fill
        COMB_SichtFeldType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        COMB_SichtFeldType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        COMB_SichtFeldType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        COMB_SichtFeldType.FormattingEnabled = True
        COMB_SichtFeldType.Items.AddRange(New Object() {"Tag (beleuchtet)", "Nacht (unbeleuchtet)", "Alle"})
        COMB_SichtFeldType.Location = New System.Drawing.Point(0, 0)
        COMB_SichtFeldType.Name = "COMB_SichtFeldType"
        COMB_SichtFeldType.Size = New System.Drawing.Size(205, 21)
        COMB_SichtFeldType.TabIndex = 0
        '
        'Panel5
        '
        Panel5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel5.BackColor = System.Drawing.SystemColors.MenuHighlight
        Panel5.Location = New System.Drawing.Point(3, 343)
        Panel5.Name = "Panel5"
        Panel5.Size = New System.Drawing.Size(282, 7)
        Panel5.TabIndex = 29
        '
        'Label6
        '
        Label6.BackColor = System.Drawing.Color.Transparent
        Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label6.Location = New System.Drawing.Point(6, 248)
        Label6.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(128, 14)
        Label6.TabIndex = 24
        Label6.Text = "Fahrzeug Schnellansicht"
        '
        'Panel1
        '
        Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel1.BackColor = System.Drawing.SystemColors.MenuHighlight
        Panel1.Location = New System.Drawing.Point(3, 126)
        Panel1.Name = "Panel1"
        Panel1.Size = New System.Drawing.Size(282, 7)
        Panel1.TabIndex = 28
        '
        'Panel6
        '
        Panel6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel6.BackColor = System.Drawing.SystemColors.MenuHighlight
        Panel6.Location = New System.Drawing.Point(3, 63)
        Panel6.Name = "Panel6"
        Panel6.Size = New System.Drawing.Size(282, 7)
        Panel6.TabIndex = 27
        '
        'PAN_HMapSK_FzgList
        '
        PAN_HMapSK_FzgList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        PAN_HMapSK_FzgList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapSK_FzgList.Controls.Add(Me.TREE_FzgStruktur)
        PAN_HMapSK_FzgList.Location = New System.Drawing.Point(3, 358)
        PAN_HMapSK_FzgList.Name = "PAN_HMapSK_FzgList"
        PAN_HMapSK_FzgList.Size = New System.Drawing.Size(282, 86)
        PAN_HMapSK_FzgList.TabIndex = 25
        '
        'TREE_FzgStruktur
        '
        TREE_FzgStruktur.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        TREE_FzgStruktur.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        TREE_FzgStruktur.CheckBoxes = True
        TREE_FzgStruktur.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        TREE_FzgStruktur.Location = New System.Drawing.Point(2, 10)
        TREE_FzgStruktur.Name = "TREE_FzgStruktur"
        TREE_FzgStruktur.Size = New System.Drawing.Size(276, 73)
        TREE_FzgStruktur.TabIndex = 22
        '
        'PAN_HMapSK_QuickDraw
        '
        PAN_HMapSK_QuickDraw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        PAN_HMapSK_QuickDraw.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapSK_QuickDraw.Controls.Add(Me.CHK_ShowAngleOnWheels)
        PAN_HMapSK_QuickDraw.Controls.Add(Me.CHK_FzgDraw_QuickDraw_HoldCenter)
        PAN_HMapSK_QuickDraw.Controls.Add(Me.CMD_FzgDraw_QuickDrawClear)
        PAN_HMapSK_QuickDraw.Controls.Add(Me.CMD_HMapSKQD_fixQDObject)
        PAN_HMapSK_QuickDraw.Controls.Add(Me.UC_HMapSKLenkWinkelSteuerung)
        PAN_HMapSK_QuickDraw.Controls.Add(Me.Panel3)
        PAN_HMapSK_QuickDraw.Location = New System.Drawing.Point(3, 254)
        PAN_HMapSK_QuickDraw.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        PAN_HMapSK_QuickDraw.Name = "PAN_HMapSK_QuickDraw"
        PAN_HMapSK_QuickDraw.Size = New System.Drawing.Size(282, 86)
        PAN_HMapSK_QuickDraw.TabIndex = 23
        '
        'CHK_ShowAngleOnWheels
        '
        CHK_ShowAngleOnWheels.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_ShowAngleOnWheels.BackColor = System.Drawing.Color.Transparent
        CHK_ShowAngleOnWheels.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        CHK_ShowAngleOnWheels.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_ShowAngleOnWheels.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_ShowAngleOnWheels.Location = New System.Drawing.Point(226, 34)
        CHK_ShowAngleOnWheels.Name = "CHK_ShowAngleOnWheels"
        CHK_ShowAngleOnWheels.Size = New System.Drawing.Size(16, 16)
        CHK_ShowAngleOnWheels.TabIndex = 42
        CHK_ShowAngleOnWheels.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        TTMain.SetToolTip(CHK_ShowAngleOnWheels, "Wenn aktiviert, werden Einschlagwinkel an der" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Radposition beschriftet")
        CHK_ShowAngleOnWheels.UseVisualStyleBackColor = False
        '
        'CHK_FzgDraw_QuickDraw_HoldCenter
        '
        CHK_FzgDraw_QuickDraw_HoldCenter.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_FzgDraw_QuickDraw_HoldCenter.AutoSize = True
        CHK_FzgDraw_QuickDraw_HoldCenter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_FzgDraw_QuickDraw_HoldCenter.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_FzgDraw_QuickDraw_HoldCenter.Location = New System.Drawing.Point(215, 16)
        CHK_FzgDraw_QuickDraw_HoldCenter.Name = "CHK_FzgDraw_QuickDraw_HoldCenter"
        CHK_FzgDraw_QuickDraw_HoldCenter.Size = New System.Drawing.Size(12, 11)
        CHK_FzgDraw_QuickDraw_HoldCenter.TabIndex = 28
        TTMain.SetToolTip(CHK_FzgDraw_QuickDraw_HoldCenter, "AutoPAN: wenn aktiviert, wird während des Veränderns der Schnellansicht" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "das aktive Fenster so 'gepant', dass der Zoomausschnitt" & _
                " gleich bleibt, der" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Bildschirm der Bewegung des Fahrzeuges folgt. ")
        CHK_FzgDraw_QuickDraw_HoldCenter.UseVisualStyleBackColor = True
        '
        'CMD_FzgDraw_QuickDrawClear
        '
        CMD_FzgDraw_QuickDrawClear.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgDraw_QuickDrawClear.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgDraw_QuickDrawClear.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgDraw_QuickDrawClear.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgDraw_QuickDrawClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgDraw_QuickDrawClear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgDraw_QuickDrawClear.Image = My.Resources.Resources.HMapSK_QuickDrawClear02_16x16
        CMD_FzgDraw_QuickDrawClear.Location = New System.Drawing.Point(231, 11)
        CMD_FzgDraw_QuickDrawClear.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgDraw_QuickDrawClear.Name = "CMD_FzgDraw_QuickDrawClear"
        CMD_FzgDraw_QuickDrawClear.Size = New System.Drawing.Size(24, 20)
        CMD_FzgDraw_QuickDrawClear.TabIndex = 14
        CMD_FzgDraw_QuickDrawClear.UseVisualStyleBackColor = False
        '
        'CMD_HMapSKQD_fixQDObject
        '
        CMD_HMapSKQD_fixQDObject.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_HMapSKQD_fixQDObject.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSKQD_fixQDObject.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSKQD_fixQDObject.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSKQD_fixQDObject.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSKQD_fixQDObject.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSKQD_fixQDObject.Image = My.Resources.Resources.HMapSK_Stempel
        CMD_HMapSKQD_fixQDObject.Location = New System.Drawing.Point(254, 11)
        CMD_HMapSKQD_fixQDObject.Margin = New System.Windows.Forms.Padding(1)
        CMD_HMapSKQD_fixQDObject.Name = "CMD_HMapSKQD_fixQDObject"
        CMD_HMapSKQD_fixQDObject.Size = New System.Drawing.Size(24, 20)
        CMD_HMapSKQD_fixQDObject.TabIndex = 27
        TTMain.SetToolTip(CMD_HMapSKQD_fixQDObject, "aktualisierbare Elemente fixieren, die Elemente folgen dann keinen Modifikationen" & _
                " mehr")
        CMD_HMapSKQD_fixQDObject.UseVisualStyleBackColor = False
        '
        'UC_HMapSKLenkWinkelSteuerung
        '
        Me.UC_HMapSKLenkWinkelSteuerung.AchsNummer = 1
        Me.UC_HMapSKLenkWinkelSteuerung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UC_HMapSKLenkWinkelSteuerung.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UC_HMapSKLenkWinkelSteuerung.Location = New System.Drawing.Point(2, 33)
        Me.UC_HMapSKLenkWinkelSteuerung.LW = 0
        Me.UC_HMapSKLenkWinkelSteuerung.LWDegree = 0
        Me.UC_HMapSKLenkWinkelSteuerung.LwGroupMax = 0
        Me.UC_HMapSKLenkWinkelSteuerung.LwGroupMaxDegree = 0
        Me.UC_HMapSKLenkWinkelSteuerung.LWInputEnable = False
        Me.UC_HMapSKLenkWinkelSteuerung.LWMax = 1.5707963267948966
        Me.UC_HMapSKLenkWinkelSteuerung.LWMaxDegree = 90
        Me.UC_HMapSKLenkWinkelSteuerung.MinimumSize = New System.Drawing.Size(100, 50)
        Me.UC_HMapSKLenkWinkelSteuerung.Name = "UC_HMapSKLenkWinkelSteuerung"
        Me.UC_HMapSKLenkWinkelSteuerung.Size = New System.Drawing.Size(276, 50)
        Me.UC_HMapSKLenkWinkelSteuerung.SpeedMS = 0
        Me.UC_HMapSKLenkWinkelSteuerung.SpurPos = 0
        Me.UC_HMapSKLenkWinkelSteuerung.SpurSegDist = 0
        Me.UC_HMapSKLenkWinkelSteuerung.TabIndex = 26
        '
        'Panel3
        '
        Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel3.Controls.Add(Me.HScroll_QuickDraw)
        Panel3.Location = New System.Drawing.Point(2, 11)
        Panel3.Name = "Panel3"
        Panel3.Size = New System.Drawing.Size(207, 20)
        Panel3.TabIndex = 24
        '
        'HScroll_QuickDraw
        '
        HScroll_QuickDraw.Dock = System.Windows.Forms.DockStyle.Fill
        HScroll_QuickDraw.Location = New System.Drawing.Point(0, 0)
        HScroll_QuickDraw.Name = "HScroll_QuickDraw"
        HScroll_QuickDraw.Size = New System.Drawing.Size(205, 18)
        HScroll_QuickDraw.TabIndex = 24
        '
        'Label1
        '
        Label1.BackColor = System.Drawing.Color.Transparent
        Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label1.Location = New System.Drawing.Point(6, 72)
        Label1.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(102, 14)
        Label1.TabIndex = 20
        Label1.Text = "Fahrzeug zeichnen"
        '
        'PAN_HMapSK_Draw
        '
        PAN_HMapSK_Draw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        PAN_HMapSK_Draw.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapSK_Draw.Controls.Add(Me.CMD_FzgDrawSingle_LWUeberSchreitungen)
        PAN_HMapSK_Draw.Controls.Add(Me.CMD_FzgDrawSingle_HatchOnly)
        PAN_HMapSK_Draw.Controls.Add(Me.CMD_FzgDrawSingle_RegionOnly)
        PAN_HMapSK_Draw.Controls.Add(Me.Panel4)
        PAN_HMapSK_Draw.Controls.Add(Me.CMD_FzgDrawSingle)
        PAN_HMapSK_Draw.Controls.Add(Me.Panel2)
        PAN_HMapSK_Draw.Location = New System.Drawing.Point(3, 78)
        PAN_HMapSK_Draw.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        PAN_HMapSK_Draw.Name = "PAN_HMapSK_Draw"
        PAN_HMapSK_Draw.Size = New System.Drawing.Size(282, 45)
        PAN_HMapSK_Draw.TabIndex = 19
        '
        'CMD_FzgDrawSingle_LWUeberSchreitungen
        '
        CMD_FzgDrawSingle_LWUeberSchreitungen.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgDrawSingle_LWUeberSchreitungen.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgDrawSingle_LWUeberSchreitungen.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgDrawSingle_LWUeberSchreitungen.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgDrawSingle_LWUeberSchreitungen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgDrawSingle_LWUeberSchreitungen.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgDrawSingle_LWUeberSchreitungen.Image = My.Resources.Resources.FzgDrawLWUE01_16x16
        CMD_FzgDrawSingle_LWUeberSchreitungen.Location = New System.Drawing.Point(254, 10)
        CMD_FzgDrawSingle_LWUeberSchreitungen.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgDrawSingle_LWUeberSchreitungen.Name = "CMD_FzgDrawSingle_LWUeberSchreitungen"
        CMD_FzgDrawSingle_LWUeberSchreitungen.Size = New System.Drawing.Size(24, 31)
        CMD_FzgDrawSingle_LWUeberSchreitungen.TabIndex = 37
        TTMain.SetToolTip(CMD_FzgDrawSingle_LWUeberSchreitungen, "Lenkwinkelüberschreitungen in Spur einzeichnen")
        CMD_FzgDrawSingle_LWUeberSchreitungen.UseVisualStyleBackColor = False
        '
        'CMD_FzgDrawSingle_HatchOnly
        '
        CMD_FzgDrawSingle_HatchOnly.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgDrawSingle_HatchOnly.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgDrawSingle_HatchOnly.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgDrawSingle_HatchOnly.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgDrawSingle_HatchOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgDrawSingle_HatchOnly.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgDrawSingle_HatchOnly.Image = My.Resources.Resources.FzgDrawAsHatch03_16x16
        CMD_FzgDrawSingle_HatchOnly.Location = New System.Drawing.Point(231, 10)
        CMD_FzgDrawSingle_HatchOnly.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgDrawSingle_HatchOnly.Name = "CMD_FzgDrawSingle_HatchOnly"
        CMD_FzgDrawSingle_HatchOnly.Size = New System.Drawing.Size(24, 31)
        CMD_FzgDrawSingle_HatchOnly.TabIndex = 36
        TTMain.SetToolTip(CMD_FzgDrawSingle_HatchOnly, "gedeckte Fläche rechnen")
        CMD_FzgDrawSingle_HatchOnly.UseVisualStyleBackColor = False
        '
        'CMD_FzgDrawSingle_RegionOnly
        '
        CMD_FzgDrawSingle_RegionOnly.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgDrawSingle_RegionOnly.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgDrawSingle_RegionOnly.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgDrawSingle_RegionOnly.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgDrawSingle_RegionOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgDrawSingle_RegionOnly.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgDrawSingle_RegionOnly.Image = My.Resources.Resources.FzgDrawAsRegion01_16x16
        CMD_FzgDrawSingle_RegionOnly.Location = New System.Drawing.Point(208, 10)
        CMD_FzgDrawSingle_RegionOnly.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgDrawSingle_RegionOnly.Name = "CMD_FzgDrawSingle_RegionOnly"
        CMD_FzgDrawSingle_RegionOnly.Size = New System.Drawing.Size(24, 31)
        CMD_FzgDrawSingle_RegionOnly.TabIndex = 38
        TTMain.SetToolTip(CMD_FzgDrawSingle_RegionOnly, "Hüllkurve rechnen (VORSICHT, kann zu hoher Berechnungszeit führen)")
        CMD_FzgDrawSingle_RegionOnly.UseVisualStyleBackColor = False
        '
        'Panel4
        '
        Panel4.BackColor = System.Drawing.SystemColors.ControlDark
        Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel4.Controls.Add(Me.TXT_FzgPosStepSize)
        Panel4.Controls.Add(Me.TXT_FzgPosStart)
        Panel4.Controls.Add(Me.TXT_FzgPosEnd)
        Panel4.Controls.Add(Me.Label2)
        Panel4.Location = New System.Drawing.Point(2, 24)
        Panel4.Name = "Panel4"
        Panel4.Size = New System.Drawing.Size(169, 17)
        Panel4.TabIndex = 35
        '
        'TXT_FzgPosStepSize
        '
        TXT_FzgPosStepSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        TXT_FzgPosStepSize.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        TXT_FzgPosStepSize.Location = New System.Drawing.Point(132, -1)
        TXT_FzgPosStepSize.Name = "TXT_FzgPosStepSize"
        TXT_FzgPosStepSize.Size = New System.Drawing.Size(34, 21)
        TXT_FzgPosStepSize.TabIndex = 31
        TXT_FzgPosStepSize.Text = "1"
        TXT_FzgPosStepSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        TTMain.SetToolTip(TXT_FzgPosStepSize, "Schrittweite (Positionen) für Fzg.-Zeichnen")
        '
        'TXT_FzgPosStart
        '
        TXT_FzgPosStart.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        TXT_FzgPosStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        TXT_FzgPosStart.Location = New System.Drawing.Point(46, -1)
        TXT_FzgPosStart.Name = "TXT_FzgPosStart"
        TXT_FzgPosStart.Size = New System.Drawing.Size(38, 21)
        TXT_FzgPosStart.TabIndex = 27
        TXT_FzgPosStart.Text = "0"
        TXT_FzgPosStart.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        TTMain.SetToolTip(TXT_FzgPosStart, "SpurPositionsstart für Fzg.-Zeichnen")
        '
        'TXT_FzgPosEnd
        '
        TXT_FzgPosEnd.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        TXT_FzgPosEnd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        TXT_FzgPosEnd.Location = New System.Drawing.Point(86, -1)
        TXT_FzgPosEnd.Name = "TXT_FzgPosEnd"
        TXT_FzgPosEnd.Size = New System.Drawing.Size(38, 21)
        TXT_FzgPosEnd.TabIndex = 28
        TXT_FzgPosEnd.Text = "0"
        TXT_FzgPosEnd.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        TTMain.SetToolTip(TXT_FzgPosEnd, "SpurPositionsende für Fzg.-Zeichnen")
        '
        'Label2
        '
        Label2.BackColor = System.Drawing.Color.Transparent
        Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label2.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Label2.Location = New System.Drawing.Point(0, 1)
        Label2.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(46, 14)
        Label2.TabIndex = 20
        Label2.Text = "Pos.:"
        '
        'CMD_FzgDrawSingle
        '
        CMD_FzgDrawSingle.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CMD_FzgDrawSingle.BackColor = System.Drawing.SystemColors.Control
        CMD_FzgDrawSingle.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_FzgDrawSingle.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_FzgDrawSingle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_FzgDrawSingle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_FzgDrawSingle.Image = My.Resources.Resources.FzgDraw01_16x16
        CMD_FzgDrawSingle.Location = New System.Drawing.Point(185, 10)
        CMD_FzgDrawSingle.Margin = New System.Windows.Forms.Padding(1)
        CMD_FzgDrawSingle.Name = "CMD_FzgDrawSingle"
        CMD_FzgDrawSingle.Size = New System.Drawing.Size(24, 31)
        CMD_FzgDrawSingle.TabIndex = 14
        TTMain.SetToolTip(CMD_FzgDrawSingle, "Fahrzeug an angegebener Position zeichnen")
        CMD_FzgDrawSingle.UseVisualStyleBackColor = False
        '
        'Panel2
        '
        Panel2.BackColor = System.Drawing.SystemColors.ControlDark
        Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Panel2.Controls.Add(Me.Label4)
        Panel2.Controls.Add(Me.L_FzgPosEnd)
        Panel2.Controls.Add(Me.L_FzgPosStart)
        Panel2.Controls.Add(Me.Label3)
        Panel2.Location = New System.Drawing.Point(2, 10)
        Panel2.Name = "Panel2"
        Panel2.Size = New System.Drawing.Size(169, 18)
        Panel2.TabIndex = 34
        '
        'Label4
        '
        Label4.BackColor = System.Drawing.Color.Transparent
        Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label4.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Label4.Location = New System.Drawing.Point(0, -1)
        Label4.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(47, 14)
        Label4.TabIndex = 33
        Label4.Text = "MinMax::"
        '
        'L_FzgPosEnd
        '
        L_FzgPosEnd.BackColor = System.Drawing.Color.Transparent
        L_FzgPosEnd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        L_FzgPosEnd.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        L_FzgPosEnd.Location = New System.Drawing.Point(86, -1)
        L_FzgPosEnd.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        L_FzgPosEnd.Name = "L_FzgPosEnd"
        L_FzgPosEnd.Size = New System.Drawing.Size(38, 14)
        L_FzgPosEnd.TabIndex = 30
        L_FzgPosEnd.Text = "-1"
        L_FzgPosEnd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        TTMain.SetToolTip(L_FzgPosEnd, "SpurSchritte max.")
        '
        'L_FzgPosStart
        '
        L_FzgPosStart.BackColor = System.Drawing.Color.Transparent
        L_FzgPosStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        L_FzgPosStart.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        L_FzgPosStart.Location = New System.Drawing.Point(46, -1)
        L_FzgPosStart.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        L_FzgPosStart.Name = "L_FzgPosStart"
        L_FzgPosStart.Size = New System.Drawing.Size(38, 14)
        L_FzgPosStart.TabIndex = 29
        L_FzgPosStart.Text = "-1"
        L_FzgPosStart.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        TTMain.SetToolTip(L_FzgPosStart, "SpurSchritte min.")
        '
        'Label3
        '
        Label3.BackColor = System.Drawing.Color.Transparent
        Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label3.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Label3.Location = New System.Drawing.Point(132, -2)
        Label3.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(38, 14)
        Label3.TabIndex = 32
        Label3.Text = "|---->"
        Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label11
        '
        Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label11.Location = New System.Drawing.Point(6, 20)
        Label11.Margin = New System.Windows.Forms.Padding(6, 6, 3, 0)
        Label11.Name = "Label11"
        Label11.Size = New System.Drawing.Size(150, 12)
        Label11.TabIndex = 16
        Label11.Text = "Projekt erstellen/selektieren"
        '
        'PAN_HMapDGM
        '
        PAN_HMapDGM.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapDGM.Controls.Add(Me.CMD_HMapSK_ProjBlock_SetFzgVerweis)
        PAN_HMapDGM.Controls.Add(Me.CMD_HMapSK_ProjBlock_SetAchseVerweis)
        PAN_HMapDGM.Controls.Add(Me.CMD_HMapSK_ProjBlockCreate)
        PAN_HMapDGM.Controls.Add(Me.CMD_HMapSK_ProjBlockSelect)
        PAN_HMapDGM.Location = New System.Drawing.Point(3, 26)
        PAN_HMapDGM.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        PAN_HMapDGM.Name = "PAN_HMapDGM"
        PAN_HMapDGM.Size = New System.Drawing.Size(172, 34)
        PAN_HMapDGM.TabIndex = 15
        TTMain.SetToolTip(PAN_HMapDGM, "Projektblock erstellen, Projektblock in Zeichnung selektieren")
        '
        'CMD_HMapSK_ProjBlock_SetFzgVerweis
        '
        CMD_HMapSK_ProjBlock_SetFzgVerweis.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSK_ProjBlock_SetFzgVerweis.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSK_ProjBlock_SetFzgVerweis.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSK_ProjBlock_SetFzgVerweis.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Image = My.Resources.Resources.HMapSK_ProjBlockSelect_SetFzgVerweis_16x16
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Location = New System.Drawing.Point(75, 11)
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Margin = New System.Windows.Forms.Padding(1)
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Name = "CMD_HMapSK_ProjBlock_SetFzgVerweis"
        CMD_HMapSK_ProjBlock_SetFzgVerweis.Size = New System.Drawing.Size(24, 20)
        CMD_HMapSK_ProjBlock_SetFzgVerweis.TabIndex = 17
        TTMain.SetToolTip(CMD_HMapSK_ProjBlock_SetFzgVerweis, "Verweis zu Fzg festlegen")
        CMD_HMapSK_ProjBlock_SetFzgVerweis.UseVisualStyleBackColor = False
        '
        'CMD_HMapSK_ProjBlock_SetAchseVerweis
        '
        CMD_HMapSK_ProjBlock_SetAchseVerweis.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSK_ProjBlock_SetAchseVerweis.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSK_ProjBlock_SetAchseVerweis.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSK_ProjBlock_SetAchseVerweis.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Image = My.Resources.Resources.HMapSK_ProjBlockSelect_SetAchseVerweis_16x16
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Location = New System.Drawing.Point(52, 11)
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Margin = New System.Windows.Forms.Padding(1)
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Name = "CMD_HMapSK_ProjBlock_SetAchseVerweis"
        CMD_HMapSK_ProjBlock_SetAchseVerweis.Size = New System.Drawing.Size(24, 20)
        CMD_HMapSK_ProjBlock_SetAchseVerweis.TabIndex = 16
        TTMain.SetToolTip(CMD_HMapSK_ProjBlock_SetAchseVerweis, "Verweis zu Achse festlegen")
        CMD_HMapSK_ProjBlock_SetAchseVerweis.UseVisualStyleBackColor = False
        '
        'CMD_HMapSK_ProjBlockCreate
        '
        CMD_HMapSK_ProjBlockCreate.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSK_ProjBlockCreate.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSK_ProjBlockCreate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSK_ProjBlockCreate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSK_ProjBlockCreate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSK_ProjBlockCreate.Image = My.Resources.Resources.HMapSK_ProjBlockNew01_16x16
        CMD_HMapSK_ProjBlockCreate.Location = New System.Drawing.Point(2, 11)
        CMD_HMapSK_ProjBlockCreate.Margin = New System.Windows.Forms.Padding(1)
        CMD_HMapSK_ProjBlockCreate.Name = "CMD_HMapSK_ProjBlockCreate"
        CMD_HMapSK_ProjBlockCreate.Size = New System.Drawing.Size(24, 20)
        CMD_HMapSK_ProjBlockCreate.TabIndex = 11
        TTMain.SetToolTip(CMD_HMapSK_ProjBlockCreate, "Projekt-Info-Block einsetzen")
        CMD_HMapSK_ProjBlockCreate.UseVisualStyleBackColor = False
        '
        'CMD_HMapSK_ProjBlockSelect
        '
        CMD_HMapSK_ProjBlockSelect.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSK_ProjBlockSelect.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSK_ProjBlockSelect.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSK_ProjBlockSelect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSK_ProjBlockSelect.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSK_ProjBlockSelect.Image = My.Resources.Resources.HMapSK_ProjBlockSelect02_16x16
        CMD_HMapSK_ProjBlockSelect.Location = New System.Drawing.Point(25, 11)
        CMD_HMapSK_ProjBlockSelect.Margin = New System.Windows.Forms.Padding(0, 1, 1, 1)
        CMD_HMapSK_ProjBlockSelect.Name = "CMD_HMapSK_ProjBlockSelect"
        CMD_HMapSK_ProjBlockSelect.Size = New System.Drawing.Size(24, 20)
        CMD_HMapSK_ProjBlockSelect.TabIndex = 12
        TTMain.SetToolTip(CMD_HMapSK_ProjBlockSelect, "Projekt-Info-Block aktiv setzen")
        CMD_HMapSK_ProjBlockSelect.UseVisualStyleBackColor = False
        '
        'CHK_PanVisible_DGM
        '
        CHK_PanVisible_DGM.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_PanVisible_DGM.Appearance = System.Windows.Forms.Appearance.Button
        CHK_PanVisible_DGM.BackColor = System.Drawing.SystemColors.ControlDark
        CHK_PanVisible_DGM.FlatAppearance.BorderSize = 0
        CHK_PanVisible_DGM.FlatAppearance.CheckedBackColor = System.Drawing.SystemColors.ControlDark
        CHK_PanVisible_DGM.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CHK_PanVisible_DGM.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_PanVisible_DGM.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_PanVisible_DGM.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        CHK_PanVisible_DGM.Location = New System.Drawing.Point(265, -4)
        CHK_PanVisible_DGM.Name = "CHK_PanVisible_DGM"
        CHK_PanVisible_DGM.Size = New System.Drawing.Size(28, 20)
        CHK_PanVisible_DGM.TabIndex = 14
        CHK_PanVisible_DGM.UseVisualStyleBackColor = False
        '
        'L_HMapSKMain
        '
        L_HMapSKMain.BackColor = System.Drawing.SystemColors.ControlDark
        L_HMapSKMain.Dock = System.Windows.Forms.DockStyle.Top
        L_HMapSKMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        L_HMapSKMain.ForeColor = System.Drawing.SystemColors.InactiveBorder
        L_HMapSKMain.Location = New System.Drawing.Point(0, 0)
        L_HMapSKMain.Margin = New System.Windows.Forms.Padding(0)
        L_HMapSKMain.Name = "L_HMapSKMain"
        L_HMapSKMain.Size = New System.Drawing.Size(288, 18)
        L_HMapSKMain.TabIndex = 1
        L_HMapSKMain.Text = "HMapSK"
        '
        'L_Dummy
        '
        L_Dummy.BackColor = System.Drawing.SystemColors.Control
        L_Dummy.Dock = System.Windows.Forms.DockStyle.Top
        L_Dummy.Location = New System.Drawing.Point(0, 0)
        L_Dummy.Name = "L_Dummy"
        L_Dummy.Size = New System.Drawing.Size(290, 8)
        L_Dummy.TabIndex = 15
        '
        'PAN_HMapSKMain_Properties
        '
        PAN_HMapSKMain_Properties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        PAN_HMapSKMain_Properties.Controls.Add(Me.PG_HMapSKMain)
        PAN_HMapSKMain_Properties.Controls.Add(Me.CMD_HMapSKProperties_SaveAsDefaults)
        PAN_HMapSKMain_Properties.Controls.Add(Me.Panel14)
        PAN_HMapSKMain_Properties.Controls.Add(Me.CHK_PanVisible_Properties)
        PAN_HMapSKMain_Properties.Controls.Add(Me.Label18)
        PAN_HMapSKMain_Properties.Dock = System.Windows.Forms.DockStyle.Fill
        PAN_HMapSKMain_Properties.Location = New System.Drawing.Point(0, 457)
        PAN_HMapSKMain_Properties.MinimumSize = New System.Drawing.Size(2, 150)
        PAN_HMapSKMain_Properties.Name = "PAN_HMapSKMain_Properties"
        PAN_HMapSKMain_Properties.Size = New System.Drawing.Size(290, 193)
        PAN_HMapSKMain_Properties.TabIndex = 16
        '
        'PG_HMapSKMain
        '
        PG_HMapSKMain.Dock = System.Windows.Forms.DockStyle.Fill
        PG_HMapSKMain.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        PG_HMapSKMain.Location = New System.Drawing.Point(0, 24)
        PG_HMapSKMain.Name = "PG_HMapSKMain"
        PG_HMapSKMain.Size = New System.Drawing.Size(288, 145)
        PG_HMapSKMain.TabIndex = 18
        PG_HMapSKMain.ToolbarVisible = False
        '
        'CMD_HMapSKProperties_SaveAsDefaults
        '
        CMD_HMapSKProperties_SaveAsDefaults.BackColor = System.Drawing.SystemColors.Control
        CMD_HMapSKProperties_SaveAsDefaults.Dock = System.Windows.Forms.DockStyle.Bottom
        CMD_HMapSKProperties_SaveAsDefaults.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        CMD_HMapSKProperties_SaveAsDefaults.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CMD_HMapSKProperties_SaveAsDefaults.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CMD_HMapSKProperties_SaveAsDefaults.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CMD_HMapSKProperties_SaveAsDefaults.Location = New System.Drawing.Point(0, 169)
        CMD_HMapSKProperties_SaveAsDefaults.Margin = New System.Windows.Forms.Padding(1)
        CMD_HMapSKProperties_SaveAsDefaults.Name = "CMD_HMapSKProperties_SaveAsDefaults"
        CMD_HMapSKProperties_SaveAsDefaults.Size = New System.Drawing.Size(288, 22)
        CMD_HMapSKProperties_SaveAsDefaults.TabIndex = 21
        CMD_HMapSKProperties_SaveAsDefaults.Text = "Als Vorgaben speichern"
        CMD_HMapSKProperties_SaveAsDefaults.UseVisualStyleBackColor = False
        CMD_HMapSKProperties_SaveAsDefaults.Visible = False
        '
        'Panel14
        '
        Panel14.Dock = System.Windows.Forms.DockStyle.Top
        Panel14.Location = New System.Drawing.Point(0, 18)
        Panel14.Name = "Panel14"
        Panel14.Size = New System.Drawing.Size(288, 6)
        Panel14.TabIndex = 20
        '
        'CHK_PanVisible_Properties
        '
        CHK_PanVisible_Properties.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        CHK_PanVisible_Properties.Appearance = System.Windows.Forms.Appearance.Button
        CHK_PanVisible_Properties.BackColor = System.Drawing.SystemColors.ControlDark
        CHK_PanVisible_Properties.FlatAppearance.BorderSize = 0
        CHK_PanVisible_Properties.FlatAppearance.CheckedBackColor = System.Drawing.SystemColors.ControlDark
        CHK_PanVisible_Properties.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        CHK_PanVisible_Properties.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CHK_PanVisible_Properties.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CHK_PanVisible_Properties.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        CHK_PanVisible_Properties.Location = New System.Drawing.Point(265, -4)
        CHK_PanVisible_Properties.Name = "CHK_PanVisible_Properties"
        CHK_PanVisible_Properties.Size = New System.Drawing.Size(28, 20)
        CHK_PanVisible_Properties.TabIndex = 17
        CHK_PanVisible_Properties.UseVisualStyleBackColor = False
        CHK_PanVisible_Properties.Visible = False
        '
        'Label18
        '
        Label18.BackColor = System.Drawing.SystemColors.ControlDark
        Label18.Dock = System.Windows.Forms.DockStyle.Top
        Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label18.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Label18.Location = New System.Drawing.Point(0, 0)
        Label18.Margin = New System.Windows.Forms.Padding(0)
        Label18.Name = "Label18"
        Label18.Size = New System.Drawing.Size(288, 18)
        Label18.TabIndex = 16
        Label18.Text = "HMapSK-Eigenschaften"
        '
        'Splitter1
        '
        Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Splitter1.Location = New System.Drawing.Point(0, 453)
        Splitter1.Name = "Splitter1"
        Splitter1.Size = New System.Drawing.Size(290, 4)
        Splitter1.TabIndex = 18
        Splitter1.TabStop = False
        '
        'UC_HMapSKMainUI
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(PAN_HMapSKMain_Properties)
        Me.Controls.Add(Splitter1)
        Me.Controls.Add(PAN_HMapSKMain)
        Me.Controls.Add(L_Dummy)
        Me.MinimumSize = New System.Drawing.Size(280, 650)
        Me.Name = "UC_HMapSKMainUI"
        Me.Size = New System.Drawing.Size(290, 650)
        PAN_HMapSKMain.ResumeLayout(False)
        Panel13.ResumeLayout(False)
        Panel12.ResumeLayout(False)
        Panel11.ResumeLayout(False)
        Panel10.ResumeLayout(False)
        Panel7.ResumeLayout(False)
        Panel7.PerformLayout()
        Panel8.ResumeLayout(False)
        PAN_HMapSK_FzgList.ResumeLayout(False)
        PAN_HMapSK_QuickDraw.ResumeLayout(False)
        PAN_HMapSK_QuickDraw.PerformLayout()
        Panel3.ResumeLayout(False)
        PAN_HMapSK_Draw.ResumeLayout(False)
        Panel4.ResumeLayout(False)
        Panel4.PerformLayout()
        Panel2.ResumeLayout(False)
        PAN_HMapDGM.ResumeLayout(False)
        PAN_HMapSKMain_Properties.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_HMapSKMain As System.Windows.Forms.Panel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents PAN_HMapDGM As System.Windows.Forms.Panel
    Friend WithEvents CMD_HMapSK_ProjBlockCreate As System.Windows.Forms.Button
    Friend WithEvents CMD_HMapSK_ProjBlockSelect As System.Windows.Forms.Button
    Friend WithEvents CHK_PanVisible_DGM As System.Windows.Forms.CheckBox
    Friend WithEvents L_HMapSKMain As System.Windows.Forms.Label
    Friend WithEvents L_Dummy As System.Windows.Forms.Label
    Friend WithEvents PAN_HMapSKMain_Properties As System.Windows.Forms.Panel
    Friend WithEvents PG_HMapSKMain As System.Windows.Forms.PropertyGrid
    Friend WithEvents CMD_HMapSKProperties_SaveAsDefaults As System.Windows.Forms.Button
    Friend WithEvents Panel14 As System.Windows.Forms.Panel
    Friend WithEvents CHK_PanVisible_Properties As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PAN_HMapSK_Draw As System.Windows.Forms.Panel
    Friend WithEvents CMD_FzgDraw_QuickDrawClear As System.Windows.Forms.Button
    Friend WithEvents TXT_FzgPosStart As System.Windows.Forms.TextBox
    Friend WithEvents CMD_FzgDrawSingle As System.Windows.Forms.Button
    Friend WithEvents TTMain As System.Windows.Forms.ToolTip
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents HScroll_QuickDraw As System.Windows.Forms.HScrollBar
    Friend WithEvents UC_HMapSKLenkWinkelSteuerung As TORTERIO.HMapSkNET.UC_HMapSKLenkWinkelSteuerung
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents L_FzgPosStart As System.Windows.Forms.Label
    Friend WithEvents TXT_FzgPosEnd As System.Windows.Forms.TextBox
    Friend WithEvents L_FzgPosEnd As System.Windows.Forms.Label
    Friend WithEvents TXT_FzgPosStepSize As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TREE_FzgStruktur As System.Windows.Forms.TreeView
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PAN_HMapSK_QuickDraw As System.Windows.Forms.Panel
    Friend WithEvents PAN_HMapSK_FzgList As System.Windows.Forms.Panel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents CMD_HMapSKQD_fixQDObject As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents CMD_FzgDrawSingle_LWUeberSchreitungen As System.Windows.Forms.Button
    Friend WithEvents CMD_FzgDrawSingle_HatchOnly As System.Windows.Forms.Button
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents CMD_FzgDrawSingle_RegionOnly As System.Windows.Forms.Button
    Friend WithEvents CMD_ShowErrMsgs As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Friend WithEvents CMD_FzgSichtfeldDraw As System.Windows.Forms.Button
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents COMB_SichtFeldType As System.Windows.Forms.ComboBox
    Friend WithEvents CMD_FzgSichtfeldErase As System.Windows.Forms.Button
    Friend WithEvents Panel9 As System.Windows.Forms.Panel
    Friend WithEvents CMD_TestDrive As System.Windows.Forms.Button
    Friend WithEvents CMD_HMapSK_ProjBlock_SetFzgVerweis As System.Windows.Forms.Button
    Friend WithEvents CMD_HMapSK_ProjBlock_SetAchseVerweis As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Panel10 As System.Windows.Forms.Panel
    Friend WithEvents CMD_TestDriveReset As System.Windows.Forms.Button
    Friend WithEvents Panel12 As System.Windows.Forms.Panel
    Friend WithEvents COMB_AnfahrtSichtVorne As System.Windows.Forms.ComboBox
    Friend WithEvents Panel11 As System.Windows.Forms.Panel
    Friend WithEvents COMB_AnfahrtSichtHinten As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Panel13 As System.Windows.Forms.Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CHK_FzgDraw_QuickDraw_HoldCenter As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_QuckDrawSichtfeldlinien As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_QuckDrawSichtfeldschraffur As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_AnfahrtSichtDraw As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_ShowAngleOnWheels As System.Windows.Forms.CheckBox

End Class
