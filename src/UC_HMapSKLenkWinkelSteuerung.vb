' A user control that keeps one angle in radians plus two limit angles, an integer number, a
' position, a segment distance and a speed, and shows them as text in TXT_LenkWinkel. Each public
' setter stores its value and calls updateGraphics, which rebuilds that text and invalidates the
' control so it repaints. The degree properties read and write the same radian fields, so setting
' either form changes both. The text layout depends on whether AchsNummer is 1, and resizing also
' forces a repaint.
Imports System.Drawing.Graphics

Public Class UC_HMapSKLenkWinkelSteuerung
    Dim pAchsNr As Integer
    Dim pLW As Double
    Dim pLwMax As Double
    Dim pLwGroupMax As Double
    Dim pFirstCall As Boolean
    Dim pRadImgSize As Size
    Dim pRadRotPnt As Point
    Dim pRadRotPnt_Dist As Double
    Dim pRadRotPnt_Ang As Double
    Dim pSpurPos As Double
    Dim pSpurSegDist As Double
    Dim pSpeedMS As Double

    Public Property LW() As Double
        Set(ByVal value As Double)
            ' Setting the same value again skips the text rebuild and repaint.
            If pLW <> value Then
                pLW = value
                Call updateGraphics()
            End If
        End Set
        Get
            LW = pLW
        End Get
    End Property

    Public Property LWDegree() As Double
        Set(ByVal value As Double)
            ' The comparison is in degrees, and the value is stored in radians, so 90 is stored as
            ' about 1.5708.
            If LWDegree <> value Then
                pLW = (value * Math.PI) / 180
                Call updateGraphics()
            End If
        End Set
        Get
            LWDegree = pLW * 180 / Math.PI
        End Get
    End Property

    Public Property LWMax() As Double
        Set(ByVal value As Double)
            If pLwMax <> value Then
                pLwMax = value
                Call updateGraphics()
            End If
        End Set
        Get
            LWMax = pLwMax
        End Get
    End Property

    Public Property LWMaxDegree() As Double
        Set(ByVal value As Double)
            If LWMaxDegree <> value Then
                pLwMax = value * Math.PI / 180
                Call updateGraphics()
            End If
        End Set
        Get
            LWMaxDegree = pLwMax * 180 / Math.PI
        End Get
    End Property

    Public Property LwGroupMax() As Double
        Set(ByVal value As Double)
            If pLwGroupMax <> value Then
                pLwGroupMax = value
                Call updateGraphics()
            End If
        End Set
        Get
            LwGroupMax = pLwGroupMax
        End Get
    End Property

    Public Property LwGroupMaxDegree() As Double
        Set(ByVal value As Double)
            If LwGroupMaxDegree <> value Then
                pLwGroupMax = value * Math.PI / 180
                Call updateGraphics()
            End If
        End Set
        Get
            LwGroupMaxDegree = pLwGroupMax * 180 / Math.PI
        End Get
    End Property

    Public Property AchsNummer() As Integer
        Set(ByVal value As Integer)
            ' Zero and negative values are ignored. pAchsNr therefore keeps its previous value,
            ' which starts at 0 and selects the short text layout.
            If value > 0 AndAlso value <> pAchsNr Then
                pAchsNr = value
                Call updateGraphics()
            End If
        End Set
        Get
            AchsNummer = pAchsNr
        End Get
    End Property

    Public Property LWInputEnable() As Boolean
        Set(ByVal value As Boolean)
            TXT_LenkWinkel.Enabled = value
        End Set
        Get
            LWInputEnable = TXT_LenkWinkel.Enabled
        End Get
    End Property

    Public Property SpurPos() As Double
        Set(ByVal value As Double)
            ' Unlike the angle setters, this setter redraws even when the value is unchanged.
            pSpurPos = value
            Call updateGraphics()
        End Set
        Get
            SpurPos = pSpurPos
        End Get
    End Property

    Public Property SpurSegDist() As Double
        Set(ByVal value As Double)
            ' Values of zero or less are silently ignored. pSpurSegDist starts at 0, so
            ' updateGraphics also checks it before dividing.
            If value > 0 Then
                pSpurSegDist = value
                Call updateGraphics()
            Else

            End If
        End Set
        Get
            SpurSegDist = pSpurSegDist
        End Get
    End Property

    Public Property SpeedMS() As Double
        Set(ByVal value As Double)
            pSpeedMS = value
            Call updateGraphics()
        End Set
        Get
            SpeedMS = pSpeedMS
        End Get
    End Property

    Private ReadOnly Property SpurPosSEC() As Double
        Get
            ' Gives the position divided by the speed, for example 30 m at 10 m/s gives 3. IIf
            ' evaluates both branches, so the division runs even when the speed is 0; with Doubles
            ' that does not throw, and the result is then discarded for 0.
            SpurPosSEC = IIf(SpurPos > 0 And pSpeedMS > 0, SpurPos / pSpeedMS, 0)
        End Get
    End Property

    Private Sub updateGraphics()
        Dim TXTStr As String
        ' Only number 1 shows the position line. For example, position 10, segment distance 5,
        ' speed 4, LW 0.1 and group max 0.5236 give "10.00m (2): 5.73°/30.00°(2.5s)".
        If pAchsNr = 1 Then
            TXTStr = ""
            If SpurPosSEC > 0 Then
                TXTStr = "(" & Format(SpurPosSEC, "#0.0") & "s)"
            End If

            TXT_LenkWinkel.Text = _
             Format(SpurPos, "0.00") & "m (" & Format(Val(IIf(pSpurSegDist > 0, (pSpurPos / pSpurSegDist), 0)), "0") & "): " & _
             Format(LWDegree, "0.00") & "°/" & Format(LwGroupMaxDegree, "0.00") & "°" & TXTStr
        Else
            ' Other numbers show only the two degree values, with no degree sign after the second
            ' one.
            TXT_LenkWinkel.Text = _
             Format(LWDegree, "0.00") & "°/" & Format(LwGroupMaxDegree, "0.00")
        End If

        ' Invalidate only queues a repaint. Any drawing happens later in the paint cycle.
        Call Me.Invalidate()
    End Sub

    Private Sub TXT_LenkWinkel_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXT_LenkWinkel.TextChanged

    End Sub

    Private Sub UC_HMapSKLenkWinkelSteuerung_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Repaints at the new size without changing any stored value.
        Call Me.Invalidate()
    End Sub
End Class
