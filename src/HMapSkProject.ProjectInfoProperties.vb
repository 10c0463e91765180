' Holds the project-wide settings for the steering-time diagram as property-grid properties, along
' with stored reference points, a speed helper and a smoothing-distance helper. It also defines
' the converters and plain data records that go with these settings. Each setter checks the new
' value, writes it to a private backing field and calls saveValuesToProjInfoBlock, so every
' accepted change is persisted at once. A rejected value only raises a message box. The two
' StringConverter classes translate between the Short unit codes kept in the backing fields and
' the names the grid shows. TFzg, TFzgPkt and TSpFzg are field-only records for vehicle groups,
' vehicle types and track points.
Imports System.Math
Imports System.ComponentModel
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common


Partial Public Class HMapSkProject


    'Klasse für Projekt Globale Speicher
    '-----------------------------------
    Partial Public Class ProjectGlobalInfo
        'Globale Einstellungen
        '---------------------
        'Benutzerdefinierte Infos

        <Browsable(True),
        DefaultValue(10.0),
        DisplayName("DiagRaster X "),
        Description("Hilfsliniendistanz X-Achse"),
        Category("SK - Diagramm Lenkzeit")>
        Public Property DiagLZ_GridX As Double
            Get
                DiagLZ_GridX = pDiagLZ_GridX
            End Get
            Set(value As Double)
                ' Only strictly positive grid spacings are accepted; zero or a negative entry
                ' shows a message and leaves both the backing field and the saved block unchanged.
                If value > 0.0 Then
                    pDiagLZ_GridX = value
                    ' Passes Nothing as the transaction, unlike the reference-point setters below,
                    ' which hand over the caller's transaction.
                    saveValuesToProjInfoBlock(Nothing)
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue only tells the property grid which value counts as default (drawn non-bold,
        ''' used by Reset); it does not initialise pDiagLZ_GridY.
        ''' </summary>
        <Browsable(True),
        DefaultValue(10.0),
        DisplayName("DiagRaster Y "),
        Description("Hilfsliniendistanz Y-Achse"),
        Category("SK - Diagramm Lenkzeit")>
        Public Property DiagLZ_GridY As Double
            Get
                DiagLZ_GridY = pDiagLZ_GridY
            End Get
            Set(value As Double)
                ' Same rule as the X spacing: the value must be strictly positive or it is refused
                ' with a message.
                If value > 0.0 Then
                    pDiagLZ_GridY = value
                    saveValuesToProjInfoBlock(Nothing)
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        <Browsable(True),
        DefaultValue(1.0),
        DisplayName("Texthöhe Beschriftung "),
        Description("Texthöhe der Beschriftungen im Diagramm"),
        Category("SK - Diagramm Lenkzeit")>
        Public Property DiagLZ_TextSize As Double
            Get
                DiagLZ_TextSize = pDiagLZ_TextSize
            End Get
            Set(value As Double)
                ' The label text height must be strictly positive; zero would give invisible text,
                ' so it is rejected like the grid spacings.
                If value > 0.0 Then
                    pDiagLZ_TextSize = value
                    saveValuesToProjInfoBlock(Nothing)
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        <Browsable(True),
         DefaultValue(False),
         DisplayName("Aktiv "),
         Description("bei Status AKTIV wird das Diagramm upgedatet (so alle anderen Voraussetzungen/Einstellungen gültig sind)"),
         Category("SK - Diagramm Lenkzeit")>
        Public Property DiagLZ_Active As Boolean
            Get
                DiagLZ_Active = pDiagLZ_Active
            End Get
            Set(value As Boolean)
                ' No check is needed for a Boolean, so both states are stored and saved
                ' immediately.
                pDiagLZ_Active = value
                saveValuesToProjInfoBlock(Nothing)
            End Set
        End Property

        <Browsable(True),
        DefaultValue(0.0),
        DisplayName("Glättung-Abstand"),
        Description("Glättungsabstand in nachfolgenden Einheiten"),
        Category("SK - Diagramm Lenkzeit")>
        Public Property DiagLZ_GlaettDist As Double
            Get
                DiagLZ_GlaettDist = pDiagLZ_GlaettDist
            End Get
            Set(value As Double)
                ' Unlike the other numeric settings, zero is allowed here;
                ' getGlaettDistAsPositions then yields 0 positions.
                If value >= 0.0 Then
                    pDiagLZ_GlaettDist = value
                    saveValuesToProjInfoBlock(Nothing)
                Else
                    MsgBox("Wert muß >= 0.0 sein")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The TypeConverter lets the grid show "Meter" or "Spurschritte" while the property itself
        ''' stores the code 0 or 1.
        ''' </summary>
        <Browsable(True),
        DisplayName("Glättung-Einheit"),
        DefaultValue(0S),
        Description("Einheit der Glättung (m..Meter, s..Spurschritte)"),
        Category("SK - Diagramm Lenkzeit"),
        TypeConverter(GetType(GlaettDistUnitConverter))>
        Public Property DiagLZ_GlaettDistUnits As Short
            Get
                DiagLZ_GlaettDistUnits = pDiagLZ_GlaettDistUnits
            End Get
            Set(value As Short)
                ' The code is stored without a range check; -1, which the converter returns for
                ' unknown text, is kept and makes getGlaettDistAsPositions return 0.
                pDiagLZ_GlaettDistUnits = value
                saveValuesToProjInfoBlock(Nothing)
            End Set
        End Property

        '#######################################################################################################
        Public Function getAchseVerweisPos() As Point3d
            ' Returns the cached point from the backing field; nothing is read from the drawing.
            getAchseVerweisPos = pAchseVerweisPos
        End Function

        Public Sub setAchseVerweisPos(ByVal TrAct As Transaction, ByVal NewPnt As Point3d)
            ' Movements no larger than VerweisPosTolerance are ignored, so small jitter leaves the
            ' stored point and the saved block untouched; only a larger move replaces the point
            ' and triggers a save.
            If NewPnt.DistanceTo(pAchseVerweisPos) > VerweisPosTolerance Then
                pAchseVerweisPos = NewPnt
                ' Saves within the caller's open transaction instead of starting its own.
                saveValuesToProjInfoBlock(TrAct)
            End If
        End Sub

        Public Function getFzg1VerweisPos() As Point3d
            getFzg1VerweisPos = pFzg1VerweisPos
        End Function

        Public Sub setFzg1VerweisPos(ByVal TrAct As Transaction, ByVal NewPnt As Point3d)
            If NewPnt.DistanceTo(pFzg1VerweisPos) > VerweisPosTolerance Then
                pFzg1VerweisPos = NewPnt
                saveValuesToProjInfoBlock(TrAct)
            End If
        End Sub

        ''' <summary>
        ''' Read-only access to the stored reference points of the two diagrams.
        ''' </summary>
        Public Function getDiagLWVerweisPos() As Point3d
            getDiagLWVerweisPos = pDiagLWVerweisPos
        End Function
        Public Function getDiagLZVerweisPos() As Point3d
            getDiagLZVerweisPos = pDiagLZVerweisPos
        End Function


        '##########################################################################################################
        Public Function getSpeedMS() As Double
            Dim RetVal As Double = 0.0

            ' Converts the entered speed to metres per second; for example, code 0 with 50 km/h
            ' gives 50 / 3.6 ≈ 13.89 m/s.
            Select Case FzgSpeedUnits
                Case 0 'km/h
                    RetVal = FzgSpeed / 3.6
                Case 1 'm/s
                    RetVal = FzgSpeed
                ' Any other unit code falls through, so the function returns 0.0.
                Case Else

            End Select

            getSpeedMS = RetVal

        End Function

        Public Function getGlaettDistAsPositions() As Integer
            Dim RetVal As Integer = 0
            ' Translates the smoothing distance into a count of track positions, depending on the
            ' selected unit code.
            Select Case pDiagLZ_GlaettDistUnits
                Case 0 '"Meter"
                    ' Metres are divided by the segment spacing and truncated; for example, 2.5 m
                    ' with AchseSegDist 0.5 gives 5 positions, and 2.7 m gives Int(5.4) = 5.
                    RetVal = Int(pDiagLZ_GlaettDist / AchseSegDist)
                Case 1 '"Spurschritte"
                    ' Track steps are used directly and truncated, so 3.7 becomes 3.
                    RetVal = Int(pDiagLZ_GlaettDist)
            End Select
            ' A count above the quick-draw scroll control's Maximum is replaced by 0 rather than
            ' clamped, which switches smoothing off.
            If RetVal > AppLoad.HMapSkMainUI.HScroll_QuickDraw.Maximum Then RetVal = 0
            getGlaettDistAsPositions = RetVal
        End Function


        Public Sub setFzgPointsToDrawCurves(PntsToDraw As String)
            ' Saves only when the string actually differs, so repeated calls with the same text
            ' cause no write.
            If pFzgPointsToDrawCurves <> PntsToDraw Then
                pFzgPointsToDrawCurves = PntsToDraw
                saveValuesToProjInfoBlock(Nothing)
            End If
        End Sub
        Public Function getFzgPointsToDrawCurves() As String
            getFzgPointsToDrawCurves = pFzgPointsToDrawCurves
        End Function


    End Class 'ProjectGlobalInfo


    '############################################################################
    '# Typconverter für die Property FzgSpeedUnits im Projektglobalinfo-Datenblock
    '############################################################################
    Public Class SpeedUnitConverter
        Inherits StringConverter

        ''' <summary>
        ''' pID and pArr are parallel arrays: pID(i) is the stored code for the display name
        ''' pArr(i), so both must keep the same length and order.
        ''' </summary>
        Dim pID() As Short = {0, 1}
        Dim pArr() As String = {"km/h", "m/s"}


        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returning True makes the property grid offer pArr as a drop-down list.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(pArr)
        End Function

        ''' <summary>
        ''' Looks up the display text in pArr and returns the matching code; text that matches no
        ''' name yields -1.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim RetVal As Short = -1
            Dim Found As Boolean = False
            For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pArr(i) = CStr(value) Then
                    RetVal = pID(i)
                    Found = True
                    Exit For
                End If
            Next i
            ConvertFrom = RetVal
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            Dim RetVal As String = ""
            Dim Found As Boolean = False
            For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                ' Compares via strings, so a stored Short 1 matches "1" and is shown as "m/s".
                If pID(i).ToString = CStr(value) Then
                    RetVal = pArr(i)
                    Found = True
                    Exit For
                End If
            Next i
            If Not Found Then
                ' Values with no known code are left to the base StringConverter to turn into
                ' text.
                RetVal = MyBase.ConvertTo(context, culture, value, destinationType)
            End If
            ConvertTo = RetVal
        End Function

    End Class

    '############################################################################
    '# Typconverter für die Property DiagLZ_GlaettDistUnits im Projektglobalinfo-Datenblock
    '############################################################################
    Public Class GlaettDistUnitConverter
        Inherits StringConverter

        ''' <summary>
        ''' Same layout as SpeedUnitConverter: code 0 pairs with "Meter" and 1 with "Spurschritte",
        ''' matching the two cases in getGlaettDistAsPositions.
        ''' </summary>
        Dim pID() As Short = {0, 1}
        Dim pArr() As String = {"Meter", "Spurschritte"}


        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(pArr)
        End Function

        ''' <summary>
        ''' Unknown text gives -1, which DiagLZ_GlaettDistUnits stores unchecked.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim RetVal As Short = -1
            Dim Found As Boolean = False
            For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pArr(i) = CStr(value) Then
                    RetVal = pID(i)
                    Found = True
                    Exit For
                End If
            Next i
            ConvertFrom = RetVal
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            Dim RetVal As String = ""
            Dim Found As Boolean = False
            For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                ' The stored code is matched by its string form, so 0 is displayed as "Meter".
                If pID(i).ToString = CStr(value) Then
                    RetVal = pArr(i)
                    Found = True
                    Exit For
                End If
            Next i
            If Not Found Then
                RetVal = MyBase.ConvertTo(context, culture, value, destinationType)
            End If
            ConvertTo = RetVal
        End Function

    End Class

    '############################################################################
    '# Struktur für die Info der Fahrzeuggruppen
    '############################################################################
    Public Structure TFzg
        ''' <summary>
        ''' One record per vehicle group. Angles here are in degrees (Lw as text, LwMax as a
        ''' number), while the track records in TSpFzg use radians.
        ''' </summary>
        Public Nr As Integer       'FahrgruppenNummer
        Public Lw As String   'Lenkwinkel am Anfang der Fahrt (in Grad)  (String: Zuweisung von TheDocument.Options.DefaultValueDecimalDegrees (DecimalDewgrees: Buttom mit +/- wird angeführt)
        Public LwMax As Double   'Lenkwinkel am Anfang der Fahrt (in Grad)
        Public DRi As String  'Drehrichtung ("Rechts" oder "Links")
        'Lenkzeit: TimeSpan*10^6
        '=======================
        'Beispiel
        'Multiplikation mit 10^6   (*1000 000)
        'TimeSpan.MaxValue.Microseconds = 999
        'TimeSpan.MaxValue.Milliseconds = 999
        'TimeSpan.MaxValue.Seconds = 59
        'TimeSpan.MaxValue.Minutes = 59
        'TimeSpan.MaxValue.HauoirS = 23
        'TimeSpan.MaxValue.Days = 10675199
        'Bedeutet:  Gesamtanzahl der Sekunden als Double:  922 337 203 685,476 (9223372036854760000/10^7  (DIE LETZEN STELLEN SIND ABGEHACKT)
        '        Anzahl der Sekunden (Double) = 1/10^7 der Zahl --> 9223372036854760000
        Public LzMax As Double    'Lenkzeit insgesamt in Mikrosekunden (Dieser Wert ist ein mit 10^6 multipilierter TimeSpan.Microseconds-Wert, da ein Double-in AutoLisp nur genau bis zu einer bestimmten Anzahl von Stellen zurückgegeben bzw genommen wird)
        ''' <summary>
        ''' Worked example: 90 degrees of steering over a total of 30 m driven gives Dl = 3 degrees
        ''' per metre.
        ''' </summary>
        Public Dl As Double       'Drehlenkung (Lenkwinkel/gefahrene Meter insgesamt)
        Public Bez As String  'Text/Bezeichnung der Fahrt
        Public BlName As String  'Name des Datenblocks in der die Infos gesammelt werden für die Fahrzeuggruppen
        Public AcadHandle As String 'Handle am Acad-File für das Attribut - Wird für die Griffpunktverbindungslinie benötigt
        Public DrawOrder As Integer 'Zeichnungsordnung für die Groppe Fahrt
        Public FzgDef As HMapSkTools.FzgTools.cFZG

    End Structure


    '############################################################################
    '# Structur Je Fahrzeutyp in einer Queue (DATA_FZG_DEFINITION)
    '############################################################################
    Public Structure TFzgPkt
        ''' <summary>
        ''' One record per vehicle type. The two ObjectIds are cached so an update can reach the
        ''' existing outline entities directly; QuickDrawObjID2 is only relevant for full
        ''' construction.
        ''' </summary>
        Public Lvv As Double                                      'Lenkverzugszeit in Pos
        Public Br As Double                                       'Breite des Fahrzeutyps in Meter
        Public Typ As String                                      'hier wird der Radstand angegeben mit dem die Beschriftung bei Voll-Fzg erfolgt
        Public Bez As String                                      'Text/Bezeichnung der Fahrzeuggrupper
        Public QuickDrawObjID As ObjectId                         'für schnelleres updaten wird die ObjektID des Fahrzeugumrisses gemerkt/gespeichert
        Public QuickDrawObjID2 As ObjectId                        'für schnelleres updaten wird die ObjektID des Fahrzeugumrisses2 (bei Vollkonstruktion!!)
    End Structure

    '############################################################################
    '# Struktur für die Info für die ACadMittelpunktsLinie
    '############################################################################
    Public Structure TSpFzg
        ''' <summary>
        ''' Positions and Weg are in metres and angles in radians; values taken from TFzg.LwMax must
        ''' be converted from degrees before being stored here.
        ''' </summary>
        Public XG As Double                   'XG-Position in Metern
        Public YG As Double                   'YG-Position in Metern
        Public Ri As Double                   'Richtungswinkel in Rad
        Public Lw As Double                   'Lenkwinkel in Rad
        Public LwKorr As Double               'Korrekturwert für den Lenkwinkel falfs die ACad-Zeichnungs-Linien auseinanderklaffen!?!?!?
        Public LwGroupMax As Double           'Lenkwinkel am Ende der Spur
        Public Weg As Double                  'Weg in Metern (erst ab der Fahrtgruppe in der Übergangsdatei wird das Feld gefüllt - für die Verteilung aller Informationen)
        Public XS As Double                   'XS-Position in Metern
        Public YS As Double                   'YS-Position in Metern
    End Structure


End Class 'HMapSkProject
