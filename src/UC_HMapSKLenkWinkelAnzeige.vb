' Displays a steering angle, held in radians, as a horizontal bar whose left panel width follows
' the angle, and turns a panel red when the angle passes the limit. Setting LW or LWMax clamps the
' value to [-π, π] and then calls recalcControls, as does resizing. recalcControls sizes and
' colours the panels and sets the label text. The paint handler then writes the value in degrees.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Interop


Imports TORTERIO.HMapSkNET.Allgemein.WinApiEnvironment
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D


Public Class UC_HMapSKLenkWinkelAnzeige

    ''' <summary>
    ''' Original panel colour, captured from PAN_LWLeft on the first recalcControls call and
    ''' restored when the angle is back inside the limit.
    ''' </summary>
    Dim pPANBackGround As Color
    Private pLW As Double = 0.0
    Private pLWMax As Double = (Math.PI)
    Dim tFirstAccess As Boolean = True

    ' Reacts to resize: recalculates the controls
    ' and centers the angle label vertically.
    Private Sub UC_HMapSKLenkWinkelAnzeige_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

        recalcControls()

        L_LenkWinkel.Top = CInt((Height - L_LenkWinkel.Height) / 2)

    End Sub

    Property LW() As Double
        Get
            Return pLW
        End Get
        Set(value As Double)
            ' Out-of-range values are clamped, not rejected, so -4.0 is stored as -π.
            If value < -Math.PI Or value > Math.PI Then
                If value < -Math.PI Then value = -Math.PI
                If value > Math.PI Then value = Math.PI
            End If
            pLW = value
            Me.recalcControls()
        End Set
    End Property
    Property LWMax() As Double
        Get
            Return pLWMax
        End Get
        Set(value As Double)
            If value < -Math.PI Or value > Math.PI Then
                If value < -Math.PI Then value = -Math.PI
                If value > Math.PI Then value = Math.PI
            End If
            pLWMax = value
            Me.recalcControls()
        End Set
    End Property
    ''' <summary>
    ''' Converts radians to degrees, so π/4 reads as 45.
    ''' </summary>
    ReadOnly Property LWDegree() As Double
        Get
            Return pLW / Math.PI * 180.0
        End Get
    End Property
    ReadOnly Property LWMaxDegree() As Double
        Get
            Return pLWMax / Math.PI * 180.0
        End Get
    End Property

    ' Updates the panels and the label with the current steering angle
    Private Sub recalcControls()
        If tFirstAccess Then
            pPANBackGround = PAN_LWLeft.BackColor
            tFirstAccess = False
        End If

        SuspendLayout()

        ' Share of the width for the left panel
        Dim tVerhälnis As Double = (180.0 + LWDegree) / 360.0
        ' The angle range -180..180 degrees maps onto 0..full width: at 90 degrees the ratio is
        ' 270/360 = 0.75, so a 300-pixel control gives a 225-pixel left panel.
        PAN_LWLeft.Width = CInt(Me.Width * tVerhälnis)
        ' Below -LWMax the right panel turns red; above +LWMax the left one does.
        If pLW < -pLWMax Then
            PAN_LWRight.BackColor = Color.Red
        Else
            PAN_LWRight.BackColor = pPANBackGround
        End If
        If pLW > pLWMax Then
            PAN_LWLeft.BackColor = Color.Red
        Else
            PAN_LWLeft.BackColor = pPANBackGround
        End If

        ResumeLayout()

        L_LenkWinkel.Text = Format(Me.LWDegree, "0.00") & "°"
        PAN_LWLeft.Invalidate()
        Invalidate()

    End Sub

    ' Draws the angle value at the edge of the left panel
    Private Sub UCPaint(sender As Object, e As PaintEventArgs) Handles PAN_LWLeft.Paint, Me.Paint

        ' The text is placed half a label width left of the left panel's right edge, following the
        ' bar's end.
        e.Graphics.DrawString(Format(Me.LWDegree, "0.00") & "°", Me.L_LenkWinkel.Font, Brushes.DarkBlue, CShort(PAN_LWLeft.Width - L_LenkWinkel.Width / 2), CShort((PAN_LWLeft.Height - L_LenkWinkel.Height) / 2))

    End Sub

End Class
