' Stand-in for the CAD program's API (stubs/README.md): Autodesk.AutoCAD.Windows (Window, PaletteSet as a real
' Windows Forms window with one tab per palette, DockSides).

Namespace Autodesk.AutoCAD.Windows

    <Flags>
    Public Enum DockSides
        None = 0
        Left = &H1000
        Right = &H2000
        Top = &H4000
        Bottom = &H8000
    End Enum

    ' A top-level window of the CAD program. It is backed by a Form that is created on first use
    ' (the main window and the document windows are never shown; a palette set is).
    Partial Public Class Window
        Public Enum State
            Normal = 0
            Minimized = 1
            Maximized = 2
            Hidden = 3
        End Enum

        Private _form As Form

        Protected Overridable Function CreateForm() As Form
            Return New Form With {.Text = "AcadHost", .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual}
        End Function

        Public ReadOnly Property HostForm As Form
            Get
                If _form Is Nothing Then _form = CreateForm()
                Return _form
            End Get
        End Property

        Protected ReadOnly Property FormCreated As Boolean
            Get
                Return _form IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Handle As IntPtr
            Get
                Return HostForm.Handle
            End Get
        End Property

        Public Property Text As String
            Get
                Return HostForm.Text
            End Get
            Set(value As String)
                HostForm.Text = value
            End Set
        End Property

        Public Overridable Property Visible As Boolean
            Get
                Return _form IsNot Nothing AndAlso Not _form.IsDisposed AndAlso _form.Visible
            End Get
            Set(value As Boolean)
                HostForm.Visible = value
            End Set
        End Property

        Public Property DeviceIndependentLocation As System.Windows.Point
            Get
                Return New System.Windows.Point(HostForm.Location.X, HostForm.Location.Y)
            End Get
            Set(value As System.Windows.Point)
                HostForm.Location = New System.Drawing.Point(CInt(value.X), CInt(value.Y))
            End Set
        End Property

        Public Property Size As System.Drawing.Size
            Get
                Return HostForm.Size
            End Get
            Set(value As System.Drawing.Size)
                HostForm.Size = value
            End Set
        End Property

        Public Property WindowState As State
            Get
                If _form Is Nothing OrElse Not _form.Visible Then Return State.Hidden
                Select Case _form.WindowState
                    Case FormWindowState.Minimized : Return State.Minimized
                    Case FormWindowState.Maximized : Return State.Maximized
                    Case Else : Return State.Normal
                End Select
            End Get
            Set(value As State)
                Select Case value
                    Case State.Hidden : HostForm.Visible = False
                    Case State.Minimized : HostForm.WindowState = FormWindowState.Minimized
                    Case State.Maximized : HostForm.WindowState = FormWindowState.Maximized
                    Case Else : HostForm.WindowState = FormWindowState.Normal
                End Select
            End Set
        End Property

        Public Overridable Sub Close()
            If _form IsNot Nothing AndAlso Not _form.IsDisposed Then _form.Hide()
        End Sub

        Public Overridable Sub Dispose()
            If _form IsNot Nothing AndAlso Not _form.IsDisposed Then _form.Dispose()
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _form IsNot Nothing AndAlso _form.IsDisposed
            End Get
        End Property
    End Class

    ' A palette set: a tool window with one tab per palette added with Add(name, control).
    ' Docked sets stand at the left or right edge of the screen; floating sets where they were put.
    Partial Public Class PaletteSet
        Inherits Window
        Implements IEnumerable

        Private ReadOnly _name As String
        Private _tabs As TabControl
        Private _dock As DockSides = DockSides.Left
        Private _dockEnabled As DockSides = DockSides.Left Or DockSides.Right
        Private _floatLocation As New System.Drawing.Point(100, 100)

        ''' <summary>
        ''' The toolId argument is ignored, so nothing about the set is kept or restored between
        ''' sessions, unlike the CAD program, which stores a palette set's settings under this Guid.
        ''' </summary>
        Public Sub New(name As String, toolId As Guid)
            _name = name
            HostForm.Text = name
        End Sub

        Protected Overrides Function CreateForm() As Form
            Dim f As New Form With {.FormBorderStyle = FormBorderStyle.SizableToolWindow, .ShowInTaskbar = False,
                                    .StartPosition = FormStartPosition.Manual, .Size = New System.Drawing.Size(300, 700)}
            _tabs = New TabControl With {.Dock = DockStyle.Fill}
            f.Controls.Add(_tabs)
            ' closing the window hides the palette set (it stays loaded), as in the CAD program
            AddHandler f.FormClosing, Sub(s, e)
                                          If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : f.Hide()
                                      End Sub
            Return f
        End Function

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property TabControl As TabControl
            Get
                Dim f = HostForm
                Return _tabs
            End Get
        End Property

        ' Returns the palette (the tab page).
        Public Function Add(name As String, control As Control) As TabPage
            ' Palettes here are Windows Forms TabPage objects, and Item and the enumerator hand
            ' out the same pages, where the CAD program's Add and indexer give
            ' Autodesk.AutoCAD.Windows.Palette objects.
            Dim page As New TabPage(name)
            control.Dock = DockStyle.Fill
            page.Controls.Add(control)
            TabControl.TabPages.Add(page)
            Return page
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return TabControl.TabPages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As TabPage
            Get
                Return TabControl.TabPages(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return TabControl.TabPages.GetEnumerator()
        End Function

        ' Makes the palette with this index the current tab and brings the set to the front.
        Public Sub Activate(index As Integer)
            If index < 0 OrElse index >= Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            TabControl.SelectedIndex = index
            If HostForm.Visible Then HostForm.Activate()
        End Sub

        Public Overrides Property Visible As Boolean
            Get
                Return MyBase.Visible
            End Get
            Set(value As Boolean)
                If value Then PlaceByDock()
                MyBase.Visible = value
            End Set
        End Property

        Public Property Dock As DockSides
            Get
                Return _dock
            End Get
            Set(value As DockSides)
                If value <> DockSides.None AndAlso (value And _dockEnabled) = 0 Then Throw New ArgumentException("docking to this side is not enabled")
                If _dock = DockSides.None Then _floatLocation = HostForm.Location
                _dock = value
                PlaceByDock()
            End Set
        End Property

        Public Property DockEnabled As DockSides
            Get
                Return _dockEnabled
            End Get
            Set(value As DockSides)
                _dockEnabled = value
                If _dock <> DockSides.None AndAlso (_dock And value) = 0 Then Dock = DockSides.None
            End Set
        End Property

        Public Property MinimumSize As System.Drawing.Size
            Get
                Return HostForm.MinimumSize
            End Get
            Set(value As System.Drawing.Size)
                HostForm.MinimumSize = value
            End Set
        End Property

        ' The size of the palette area (the current tab's client size).
        Public ReadOnly Property PaletteSize As System.Drawing.Size
            Get
                Dim t = TabControl
                If t.SelectedTab IsNot Nothing Then Return t.SelectedTab.ClientSize
                Return t.ClientSize
            End Get
        End Property


        Public Overrides Sub Close()
            MyBase.Close()
        End Sub

        Private Sub PlaceByDock()
            Dim scr = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
            Select Case _dock
                Case DockSides.Left
                    HostForm.Location = New System.Drawing.Point(scr.Left, scr.Top)
                    HostForm.Height = scr.Height
                Case DockSides.Right
                    HostForm.Location = New System.Drawing.Point(scr.Right - HostForm.Width, scr.Top)
                    HostForm.Height = scr.Height
                Case DockSides.Top
                    HostForm.Location = New System.Drawing.Point(scr.Left, scr.Top)
                Case DockSides.Bottom
                    HostForm.Location = New System.Drawing.Point(scr.Left, scr.Bottom - HostForm.Height)
                Case Else
                    HostForm.Location = _floatLocation
            End Select
        End Sub
    End Class

End Namespace
