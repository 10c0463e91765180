<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_DrivePerKey
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.UC_HMapSKDrivePerKey = New UC_HMapSKDrivePerKey()
        Me.SuspendLayout()
        '
        'UC_HMapSKDrivePerKey
        '
        Me.UC_HMapSKDrivePerKey.AchsenToShow = 3
        Me.UC_HMapSKDrivePerKey.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_HMapSKDrivePerKey.Location = New System.Drawing.Point(0, 0)
        Me.UC_HMapSKDrivePerKey.Name = "UC_HMapSKDrivePerKey"
        Me.UC_HMapSKDrivePerKey.Size = New System.Drawing.Size(452, 285)
        Me.UC_HMapSKDrivePerKey.TabIndex = 0
        '
        'F_DrivePerKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(452, 285)
        Me.Controls.Add(Me.UC_HMapSKDrivePerKey)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.Name = "F_DrivePerKey"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "HMapSK - Fahrsteuerung"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UC_HMapSKDrivePerKey As UC_HMapSKDrivePerKey
End Class
