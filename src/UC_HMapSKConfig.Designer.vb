<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_HMapSKConfig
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
        Me.PAN_Main = New System.Windows.Forms.Panel()
        Me.PG_HMapSKProperties = New System.Windows.Forms.PropertyGrid()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.COMB_HMapSKProperties = New System.Windows.Forms.ComboBox()
        Me.PAN_DistTop = New System.Windows.Forms.Panel()
        Me.PAN_Main.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_Main
        '
        Me.PAN_Main.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_Main.Controls.Add(Me.PG_HMapSKProperties)
        Me.PAN_Main.Controls.Add(Me.Panel2)
        Me.PAN_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_Main.Location = New System.Drawing.Point(0, 5)
        Me.PAN_Main.Name = "PAN_Main"
        Me.PAN_Main.Size = New System.Drawing.Size(461, 613)
        Me.PAN_Main.TabIndex = 6
        '
        'PG_HMapSKProperties
        '
        Me.PG_HMapSKProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_HMapSKProperties.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PG_HMapSKProperties.Location = New System.Drawing.Point(0, 24)
        Me.PG_HMapSKProperties.Name = "PG_HMapSKProperties"
        Me.PG_HMapSKProperties.Size = New System.Drawing.Size(459, 587)
        Me.PG_HMapSKProperties.TabIndex = 7
        Me.PG_HMapSKProperties.ToolbarVisible = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.Panel1)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(1)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(459, 24)
        Me.Panel2.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Eigenschaften:"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.COMB_HMapSKProperties)
        Me.Panel1.Location = New System.Drawing.Point(88, 1)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(1)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(370, 20)
        Me.Panel1.TabIndex = 5
        '
        'COMB_HMapSKProperties
        '
        Me.COMB_HMapSKProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.COMB_HMapSKProperties.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_HMapSKProperties.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.COMB_HMapSKProperties.FormattingEnabled = True
        Me.COMB_HMapSKProperties.IntegralHeight = False
        Me.COMB_HMapSKProperties.ItemHeight = 13
        Me.COMB_HMapSKProperties.Items.AddRange(New Object() {"allgemein", "Layer", "Sicht (Sichtfelder/Anfahrtsichten)"})
        Me.COMB_HMapSKProperties.Location = New System.Drawing.Point(0, 0)
        Me.COMB_HMapSKProperties.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.COMB_HMapSKProperties.Name = "COMB_HMapSKProperties"
        Me.COMB_HMapSKProperties.Size = New System.Drawing.Size(368, 21)
        Me.COMB_HMapSKProperties.TabIndex = 0
        '
        'PAN_DistTop
        '
        Me.PAN_DistTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DistTop.Location = New System.Drawing.Point(0, 0)
        Me.PAN_DistTop.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DistTop.Name = "PAN_DistTop"
        Me.PAN_DistTop.Size = New System.Drawing.Size(461, 5)
        Me.PAN_DistTop.TabIndex = 9
        '
        'UC_HMapSKConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.PAN_Main)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "UC_HMapSKConfig"
        Me.Size = New System.Drawing.Size(461, 618)
        Me.PAN_Main.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PAN_Main As Panel
    Friend WithEvents PG_HMapSKProperties As PropertyGrid
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents COMB_HMapSKProperties As ComboBox
    Friend WithEvents PAN_DistTop As Panel
End Class
