Imports System.Math
Imports TORTERIO.HMapSkNET.TORTERIOAcTools2
Imports TORTERIO.HMapSkNET.HMapSkTools

Partial Public Class HMapSkProject

    ''' <summary>
    ''' Places every vehicle at track point SpNr (1 to Count-2) from the values at SpNr - 1, the
    ''' follow-up of getFirstPosition. The tow point of LpFzg is set as there: Lvv along the
    ''' direction Spur(SpNr) -> Spur(SpNr + 1) and Br to its left, Ri the reverse of that
    ''' direction; so Spur(SpNr + 1) must exist. Higher-numbered parts hang at the XS/YS of the
    ''' part before and are dragged: the point XS/YS moves from its place at SpNr - 1 towards the
    ''' new XG/YG, so it lies on the line from XG/YG to its old place, at the length of FP(j, 1).
    ''' Lower-numbered parts are chained backwards as in getFirstPosition. Only column SpNr is
    ''' written (LwKorr and LwGroupMax stay as they are), so calling it again gives the same values.
    ''' </summary>
    Private Sub getAllPktForSpNr(ByVal Spur As IList(Of AlignmentTools.cAlignment.AlignmentPnt), ByVal SpNr As Integer)

        Dim SpPnt(2) As Double
        Dim P2(2) As Double

        SpPnt(0) = Spur.Item(SpNr).X
        SpPnt(1) = Spur.Item(SpNr).Y
        SpPnt(2) = 0

        P2(0) = Spur.Item(SpNr + 1).X
        P2(1) = Spur.Item(SpNr + 1).Y
        P2(2) = 0

        'Lenkpunkt-Fahrzeug wie in getFirstPosition, Richtung Spur(SpNr) -> Spur(SpNr + 1)
        Dim LangAng As Double = TORTERIOMath.getAngle(SpPnt, P2)
        Dim PktNeu() As Double = TORTERIOMath.getPolarPoint(SpPnt, FP(LpFzg, LpNr).Lvv, LangAng)
        PktNeu = TORTERIOMath.getPolarPoint(PktNeu, FP(LpFzg, LpNr).Br, LangAng + PI / 2)

        FzSp(LpFzg, SpNr).XG = PktNeu(0)
        FzSp(LpFzg, SpNr).YG = PktNeu(1)
        FzSp(LpFzg, SpNr).Ri = TORTERIOMath.AngKorr(LangAng + PI)
        FzSp(LpFzg, SpNr).Lw = 0

        PktNeu = getFahrzeugpunkt(LpFzg, 1, SpNr)
        FzSp(LpFzg, SpNr).XS = PktNeu(0)
        FzSp(LpFzg, SpNr).YS = PktNeu(1)

        Dim j As Integer
        'Nachläufer: XG/YG = XS/YS des Vorgängers, XS/YS wird nachgeschleppt (Länge bleibt)
        For j = (LpFzg + 1) To Fzg.GetUpperBound(0)
            FzSp(j, SpNr).XG = FzSp(j - 1, SpNr).XS
            FzSp(j, SpNr).YG = FzSp(j - 1, SpNr).YS

            Dim PG(2) As Double
            PG(0) = FzSp(j, SpNr).XG
            PG(1) = FzSp(j, SpNr).YG
            Dim PSAlt(2) As Double
            PSAlt(0) = FzSp(j, SpNr - 1).XS
            PSAlt(1) = FzSp(j, SpNr - 1).YS

            ' getFahrzeugpunkt puts XS at the angle Ri + Atan2(Br, Lvv) from XG/YG, so Ri is turned
            ' back by that much to put XS on the line towards its old place. If XG/YG lies on the
            ' old XS/YS (no direction), the previous heading is kept.
            Dim Ri As Double = FzSp(j, SpNr - 1).Ri
            If PG(0) <> PSAlt(0) OrElse PG(1) <> PSAlt(1) Then
                Ri = TORTERIOMath.getAngle(PG, PSAlt) - Atan2(FP(j, 1).Br, FP(j, 1).Lvv)
            End If
            FzSp(j, SpNr).Ri = TORTERIOMath.AngKorr(Ri)
            'Lenkwinkel = Knickwinkel zum Vorgänger (in getFirstPosition 0, da gleiche Richtung)
            FzSp(j, SpNr).Lw = TORTERIOMath.AngKorr(FzSp(j, SpNr).Ri - FzSp(j - 1, SpNr).Ri)
            'Weg: in getFirstPosition 0, hier um den Weg des Anhängepunktes XG/YG weiterzählen
            FzSp(j, SpNr).Weg = FzSp(j, SpNr - 1).Weg + Sqrt((PG(0) - FzSp(j, SpNr - 1).XG) ^ 2 + (PG(1) - FzSp(j, SpNr - 1).YG) ^ 2)

            PktNeu = getFahrzeugpunkt(j, 1, SpNr)
            FzSp(j, SpNr).XS = PktNeu(0)
            FzSp(j, SpNr).YS = PktNeu(1)
        Next

        'Fahrzeuge vor dem Lenkpunkt-Fahrzeug im Rücklauf wie in getFirstPosition
        For j = (LpFzg - 1) To 1 Step -1
            FzSp(j, SpNr).XS = FzSp(j + 1, SpNr).XG
            FzSp(j, SpNr).YS = FzSp(j + 1, SpNr).YG
            FzSp(j, SpNr).Ri = TORTERIOMath.AngKorr(FzSp(j + 1, SpNr).Ri)
            FzSp(j, SpNr).Lw = 0.0
            PktNeu = getFahrzeugpunktVonXS(j, 1, SpNr)
            FzSp(j, SpNr).XG = PktNeu(0)
            FzSp(j, SpNr).YG = PktNeu(1)
        Next

    End Sub

End Class
