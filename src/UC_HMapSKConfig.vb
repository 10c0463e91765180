' Presents HMapSK settings in a property grid, one of three pages at a time chosen from a combo
' box, and writes edits straight into My.Settings. Picking a combo entry creates a fresh wrapper
' object (general, layers or view definitions) and hands it to the grid. The grid then reads and
' writes the wrapper's properties through their attributes. Each wrapper holds no fields of its
' own: every getter reads a My.Settings value and every setter writes one back. A setter that
' rejects a value shows a message box instead, so the setting and the grid keep the old value. Two
' pages expose the same project-info layer setting, so an edit on one shows on the other.
Imports System.ComponentModel

''' <summary>
''' User control that pairs the combo box COMB_HMapSKProperties with the property grid
''' PG_HMapSKProperties. The page classes are nested below in the property_classes region.
''' </summary>
Public Class UC_HMapSKConfig
    ''' <summary>
    ''' Runs once when the control loads. It makes sure the grid shows a page without the user
    ''' having to pick one first.
    ''' </summary>
    Private Sub UC_HMapSKConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Setting SelectedIndex to 0 raises SelectedValueChanged, which fills the grid with the
        ' general page. With an empty combo the index stays -1 and the grid stays empty.
        If COMB_HMapSKProperties.Items.Count > 0 Then COMB_HMapSKProperties.SelectedIndex = 0
    End Sub
    Public Sub myFinalize()

    End Sub
    ''' <summary>
    ''' Maps the combo position to a page class: 0 is general, 1 is layers, 2 is view definitions.
    ''' The combo items must be kept in that order. Any other index, including -1 after the
    ''' selection is cleared, falls through the Select Case and leaves the grid's current object in
    ''' place.
    ''' </summary>
    Private Sub COMB_HMapProperties_SelectedValueChanged(sender As Object, e As EventArgs) Handles COMB_HMapSKProperties.SelectedValueChanged
        ' The selection is matched by position, not by item text, so renaming the combo entries
        ' has no effect on which page appears.
        Select Case COMB_HMapSKProperties.SelectedIndex
            Case 0
                ' A new instance on each selection costs nothing, because the page object only
                ' forwards to My.Settings. Every read therefore shows the current stored value.
                PG_HMapSKProperties.SelectedObject = New HMapSKSettings_allgemein()
            Case 1
                ' Layer names and layer colour indices for vehicles, diagrams, curves, the
                ' envelope and QuickDraw output.
                PG_HMapSKProperties.SelectedObject = New HMapSKSettings_Layer()
            Case 2
                ' View-field and approach-sight settings, including layer filter strings and the
                ' speed/distance lists.
                PG_HMapSKProperties.SelectedObject = New HMapSKSettings_SichtDefs()
        End Select
    End Sub
    Private Sub PG_HMapProperties_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PG_HMapSKProperties.PropertyValueChanged
    End Sub

    #Region "property_classes"
    ''' <summary>
    ''' General page: project info block name, its scale and layer, and the coordinate system that
    ''' diagrams are aligned to. The attributes on each property set the caption, help text and
    ''' group that the grid shows.
    ''' </summary>
    Friend Class HMapSKSettings_allgemein
        <DisplayName("ProjektInfoBlock"),
         Description("Name des Blocks, in welchem je Projekt die Daten und Verweise enthalten sind"),
         Category("Symbole")>
        Public Property ProjInfoBlockName As String
            Get
                ' Read-through getter. The grid shows whatever My.Settings holds at the time it
                ' refreshes.
                Return My.Settings.HMapSK_ProjInfoBlockName
            End Get
            Set(value As String)
                ' Accepts any text of length 1 or more; a single blank passes, since only Nothing
                ' and "" are refused. On refusal only the message appears, and the stored name is
                ' untouched.
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_ProjInfoBlockName = value Else MsgBox("kein Blockname angegeben")
            End Set
        End Property
        ''' <summary>
        ''' Scale factor for the project info block, grouped with the block name under Symbole.
        ''' </summary>
        <DisplayName("ProjektInfoBlock Skalierung"),
         Description("Skalierung des ProjektInfoBlocks"),
         Category("Symbole")>
        Public Property ProjInfoBlockScale As Double
            Get
                Return My.Settings.HMapSK_ProjInfoBlockScale
            End Get
            Set(value As Double)
                ' The check is strictly greater than zero: 0.5 is stored, while 0 and -1 give the
                ' message. NaN also fails the comparison and is refused.
                If value > 0 Then My.Settings.HMapSK_ProjInfoBlockScale = value Else MsgBox("Wert muss >0.0 sein")
            End Set
        End Property

        ''' <summary>
        ''' The same setting is exposed again on the layers page under ProjektInfo. Both properties
        ''' read and write HMapSK_ProjInfoBlockLayer.
        ''' </summary>
        <DisplayName("ProjektInfoBlock Layer"),
         Description("LayerName des ProjektInfoBlocks"),
         Category("Symbole")>
        Public Property ProjInfoBlockLayer As String
            Get
                Return My.Settings.HMapSK_ProjInfoBlockLayer
            End Get
            Set(value As String)
                ' Same non-empty rule as the block name, with a layer-specific message.
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_ProjInfoBlockLayer = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        ''' <summary>
        ''' Stored as a Short code from 0 to 2. The TypeConverter makes the grid show and accept the
        ''' three German display names instead of the numbers. DefaultValue(0S) lets the grid treat
        ''' 0 as the default value, for display and reset.
        ''' </summary>
        <Browsable(True),
         DisplayName("Koordinatensystem-Ausrichtung"),
         DefaultValue(0S),
         Description("Angabe des Koordinatensystems, zu welchem Diagramme auszurichten sind"),
         Category("Koordinatensystem"),
         TypeConverter(GetType(CoordinateSystemConverter))> Public Property CoordinateSystemUse As Short
            Get
                ' Returns the raw code. The converter's ConvertTo turns it into a display name for
                ' the grid.
                Return My.Settings.HMapSK_CoordinateSystemUse
            End Get
            Set(value As Short)
                ' Range 0 to 2 inclusive. The value -1, which ConvertFrom returns for unknown
                ' text, ends here with the message, and the old code stays.
                If value >= 0 AndAlso value <= 2 Then My.Settings.HMapSK_CoordinateSystemUse = value Else MsgBox("Wert muss zwischen 0 und 2 liegen")
            End Set
        End Property
        ''' <summary>
        ''' Converts between the Short codes and fixed display names for CoordinateSystemUse. It
        ''' also gives the grid a drop-down list of those names.
        ''' </summary>
        Public Class CoordinateSystemConverter
            Inherits StringConverter
            ''' <summary>
            ''' Codes, kept parallel to pArr: the entry at index i in pID is the code for the name
            ''' at index i in pArr. Both arrays must keep the same length and order.
            ''' </summary>
            Private pID As Short() = {0, 1, 2}
            ''' <summary>
            ''' Display names in code order: 0 is world, 1 is user-defined, 2 is the current view.
            ''' </summary>
            Private pArr As String() = {"Weltkoordinatensystem", "Benutzerdefiniertes Koordinatensystem", "aktuelle Ansicht"}

            ''' <summary>
            ''' Returning True makes the grid offer the values from GetStandardValues as a drop-down
            ''' list.
            ''' </summary>
            Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            ''' <summary>
            ''' The list holds the display strings, not the codes. Whatever the user picks reaches
            ''' ConvertFrom as one of these strings.
            ''' </summary>
            Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
                Return New TypeConverter.StandardValuesCollection(pArr)
            End Function

            ''' <summary>
            ''' Text to code: scans pArr for an exact match of the incoming string and returns the
            ''' code at the same index. "aktuelle Ansicht" matches at i = 2 and gives pID(2) = 2.
            ''' </summary>
            Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
                ' Starts at -1 so that text matching no entry comes back as -1. The setter's range
                ' check then refuses it.
                Dim aRes As Short = -1
                Dim lFnd As Boolean = False
                ' The loop bounds are taken from pID, so the loop relies on pArr being at least as
                ' long.
                For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                    If pArr(i) = CStr(value) Then
                        aRes = pID(i)
                        lFnd = True
                        Exit For
                    End If
                Next
                ' The Short is returned boxed as Object. The grid passes it on to the Short
                ' property setter.
                Return aRes
            End Function

            ''' <summary>
            ''' Code to text: converts the incoming value to a string and compares it with each
            ''' code's ToString. A value of 1 becomes "1", matches pID(1) and yields
            ''' "Benutzerdefiniertes Koordinatensystem".
            ''' </summary>
            Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
                Dim aRes As String = ""
                Dim lFnd As Boolean = False
                ' Same parallel-index walk as ConvertFrom, in the other direction.
                For i = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                    If pID(i).ToString = CStr(value) Then
                        aRes = pArr(i)
                        lFnd = True
                        Exit For
                    End If
                Next
                ' A code outside 0 to 2, for example 5 read from a hand-edited setting, has no
                ' name. It is handed to StringConverter's base conversion, so the grid shows the
                ' plain value.
                If Not lFnd Then aRes = CStr(MyBase.ConvertTo(context, culture, value, destinationType))
                Return aRes
            End Function
        End Class

    End Class
    ''' <summary>
    ''' Layers page. It pairs a layer name (non-empty text) with a colour index (1 to 255) for each
    ''' drawing group, and each group gets its own grid category.
    ''' </summary>
    Friend Class HMapSKSettings_Layer

        ''' <summary>
        ''' Second view of HMapSK_ProjInfoBlockLayer, also shown on the general page. Edits here and
        ''' there change the same setting.
        ''' </summary>
        <DisplayName("ProjektInfoBlock Layer"),
         Description("LayerName des ProjektInfoBlocks"),
         Category("ProjektInfo")>
        Public Property ProjInfoBlockLayer As String
            Get
                Return My.Settings.HMapSK_ProjInfoBlockLayer
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_ProjInfoBlockLayer = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        ''' <summary>
        ''' Layer for vehicle geometry. The setter follows the same non-empty rule used for every
        ''' layer name in this class.
        ''' </summary>
        <DisplayName("Fahrzeug Layer"),
        Description("LayerName der Fahrzeuge"),
        Category("Fahrzeuge")>
        Public Property FzgLayerName As String
            Get
                Return My.Settings.HMapSK_FzgLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_FzgLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        ''' <summary>
        ''' Colour index for the vehicle layer. It is a Short, unlike the text-based layer names.
        ''' </summary>
        <DisplayName("Fahrzeug LayerFarbe"),
        Description("Layerfarbe des Fahrzeuglayers"),
        Category("Fahrzeuge")>
        Public Property FzgLayerColor As Short
            Get
                Return My.Settings.HMapSK_FzgLayerColorIndex
            End Get
            Set(value As Short)
                ' Accepts 1 through 255: 1 and 255 are stored, while 0, 256 and negative numbers
                ' give the message. The same bounds are repeated in every colour setter of this
                ' class and of the view-definitions page.
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_FzgLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        ''' <summary>
        ''' The diagram axis, grid-line and text layers below share the Diagramm allgemein category.
        ''' Each comes as a name/colour pair with the same checks.
        ''' </summary>
        <DisplayName("Diagramm-Achse Layer"),
         Description("LayerName der Diagrammachsen"),
         Category("Diagramm allgemein")>
        Public Property DiagAchseLayerName As String
            Get
                Return My.Settings.HMapSK_DiagAchseLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagAchseLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Diagramm-Achse LayerFarbe"),
        Description("Layerfarbe der Diagrammachsen"),
        Category("Diagramm allgemein")>
        Public Property DiagAchseLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagAchseLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagAchseLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        <DisplayName("Diagramm-Raster Layer"),
         Description("LayerName der Diagrammrasterlinien"),
         Category("Diagramm allgemein")>
        Public Property DiagRasterLayerName As String
            Get
                Return My.Settings.HMapSK_DiagRasterLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagRasterLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Diagramm-Raster LayerFarbe"),
        Description("Layerfarbe der Diagrammrasterlinien"),
        Category("Diagramm allgemein")>
        Public Property DiagRasterLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagRasterLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagRasterLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property
        <DisplayName("Diagramm-Text Layer"),
         Description("LayerName der Diagrammbeschriftung"),
         Category("Diagramm allgemein")>
        Public Property DiagTextLayerName As String
            Get
                Return My.Settings.HMapSK_DiagTextLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagTextLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Diagramm-Text LayerFarbe"),
        Description("Layerfarbe der Diagrammbeschriftung"),
        Category("Diagramm allgemein")>
        Public Property DiagTextLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagTextLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagTextLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        <DisplayName("Lenkwinkel-Linie Layer"),
         Description("LayerName der Diagrammlinie für Lenkwinkel"),
         Category("Diagramm Lenkwinkel")>
        Public Property DiagLWLayerName As String
            Get
                Return My.Settings.HMapSK_DiagLWLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagLWLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Lenkwinkel-Linie LayerFarbe"),
        Description("Layerfarbe der Diagrammlinie für Lenkwinkel"),
        Category("Diagramm Lenkwinkel")>
        Public Property DiagLWLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagLWLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagLWLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        ''' <summary>
        ''' The display name MaxLinie Layer is used again under Diagramm Lenkzeit. The grid tells
        ''' the two apart only by their categories, and they are backed by different settings.
        ''' </summary>
        <DisplayName("MaxLinie Layer"),
         Description("LayerName der Diagrammlinie für Lenkwinkel-Maximalwert"),
         Category("Diagramm Lenkwinkel")>
        Public Property DiagLWMaxLayerName As String
            Get
                Return My.Settings.HMapSK_DiagLWMaxLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagLWMaxLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("MaxLinie LayerFarbe"),
        Description("Layerfarbe der Diagrammlinie für Lenkwinkel"),
        Category("Diagramm Lenkwinkel")>
        Public Property DiagLWMaxLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagLWMaxLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagLWMaxLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        <DisplayName("Lenkzeit-Linie Layer"),
         Description("LayerName der Diagrammlinie für Lenkzeit"),
         Category("Diagramm Lenkzeit")>
        Public Property DiagLZLayerName As String
            Get
                Return My.Settings.HMapSK_DiagLZLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagLZLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Lenkzeit-Linie LayerFarbe"),
        Description("Layerfarbe der Diagrammlinie für Lenkzeit"),
        Category("Diagramm Lenkzeit")>
        Public Property DiagLZLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagLZLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagLZLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        ''' <summary>
        ''' Maximum-line layer for the Lenkzeit diagram. It mirrors the Lenkwinkel pair above.
        ''' </summary>
        <DisplayName("MaxLinie Layer"),
         Description("LayerName der Diagrammlinie für Lenkzeit-MaximaLZert"),
         Category("Diagramm Lenkzeit")>
        Public Property DiagLZMaxLayerName As String
            Get
                Return My.Settings.HMapSK_DiagLZMaxLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_DiagLZMaxLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("MaxLinie LayerFarbe"),
        Description("Layerfarbe der Diagrammlinie für Lenkzeit"),
        Category("Diagramm Lenkzeit")>
        Public Property DiagLZMaxLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_DiagLZMaxLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_DiagLZMaxLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        <DisplayName("Schleppkurven Layer"),
         Description("LayerName der Schleppkurvenlinien"),
         Category("Schleppkurvenlinien")>
        Public Property SKCurveLayerName As String
            Get
                Return My.Settings.HMapSK_SKCurveLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SKCurveLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Schleppkurven LayerFarbe"),
        Description("Layerfarbe der Diagrammachsen"),
        Category("Schleppkurvenlinien")>
        Public Property SKCurveLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_SKCurveLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_SKCurveLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        <DisplayName("Lenkwinkelüberschreitung Layer"),
         Description("LayerName der Markierung von Lenkwinkelüberschreitungen auf Spur"),
         Category("Schleppkurvenlinien Lenkwinkelüberschreitung")>
        Public Property MarkLWMaxLayerName As String
            Get
                Return My.Settings.HMapSK_MarkLWMaxLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_MarkLWMaxLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Lenkwinkelüberschreitung LayerFarbe"),
        Description("Layerfarbe der Markierung von Lenkwinkelüberschreitungen auf Spur"),
        Category("Schleppkurvenlinien Lenkwinkelüberschreitung")>
        Public Property MarkLWMaxLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_MarkLWMaxLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_MarkLWMaxLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property
        ''' <summary>
        ''' The envelope layer is backed by HMapSK_FzgHuellkurveLayerName, which does not share the
        ''' property's name. Keep that in mind when searching for the setting.
        ''' </summary>
        <DisplayName("Hüllkurve Layer"),
         Description("LayerName der Hüllkurve"),
         Category("Schleppkurvenlinien Hüllkurve")>
        Public Property HuellkurveLayerName As String
            Get
                Return My.Settings.HMapSK_FzgHuellkurveLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_FzgHuellkurveLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property
        <DisplayName("Hüllkurve LayerFarbe"),
         Description("Layerfarbe der Hüllkurvendarstellung"),
         Category("Schleppkurvenlinien Hüllkurve")>
        Public Property HuellkurveLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_FzgHuellkurveLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_FzgHuellkurveLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property
        ''' <summary>
        ''' The suffix text is not a full layer name. Only Nothing and "" are refused.
        ''' </summary>
        <DisplayName("QuickDraw LayerSuffix"),
         Description("LayerName-Suffix für QuickDraw-Elemente"),
         Category("QuickDraw")>
        Public Property QuickDrawLayerSuffix As String
            Get
                Return My.Settings.HMapSK_QuickDrawLayerSuffix
            End Get
            Set(value As String)
                ' Unlike the layer names, an empty suffix is refused here with its own message.
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_QuickDrawLayerSuffix = value Else MsgBox("LayerName-Suffix ungültig")
            End Set
        End Property
        ''' <summary>
        ''' Plain on/off switch. The grid shows it as a True/False choice.
        ''' </summary>
        <DisplayName("QuickDraw DrawAngleAsText"),
         Description("Radwinkel als Texte einzeichnen"),
         Category("QuickDraw")>
        Public Property QuickDrawDrawAngleAsText As Boolean
            Get
                Return My.Settings.HMapSK_FzgDrawAngleAsText
            End Get
            Set(value As Boolean)
                ' Booleans need no check and are written through directly. The backing setting is
                ' HMapSK_FzgDrawAngleAsText, whose name differs from the property's.
                My.Settings.HMapSK_FzgDrawAngleAsText = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' View-definitions page: online recalculation switches, layer filters for the view field and
    ''' approach sight distances, and the result layers.
    ''' </summary>
    Friend Class HMapSKSettings_SichtDefs
        <DisplayName("Automatische Aktualisierung"),
         Description("Wenn aktiviert, dann werden die Sichtfeldlinien beim Bewegen des Fahrzeugs automatisch mitgerechnet.
VORSICHT: hohe Rechnerbelastung"), Category("Sichtfeld")>
        Public Property SichtFeldDrawOnline As Boolean
            Get
                ' Switch read elsewhere to decide whether view-field lines are recomputed while
                ' the vehicle is moved. This class only stores it.
                Return My.Settings.HMapSK_SichtFeldDrawOnline
            End Get
            Set(value As Boolean)
                My.Settings.HMapSK_SichtFeldDrawOnline = value
            End Set
        End Property

        ''' <summary>
        ''' The text may hold wildcard patterns and several entries separated by ';', for example
        ''' two layer patterns joined by ';'. The setter does not parse them.
        ''' </summary>
        <DisplayName("Fzg-Definitionslinien TAG LayerFilter"),
         Description("LayerName des Layers, auf welchem im Fahrzeugblock die Sichtlinien für Tag/beleuchtet definiert sind (WildChar erlaubt, Mehrfachangaben mit ';' getrennt)"), Category("Sichtfeld")>
        Public Property SichtFeldDefTagLayerNameFilter As String
            Get
                Return My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter
            End Get
            Set(value As String)
                ' Only emptiness is checked, so a malformed pattern list is stored as typed.
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        <DisplayName("Fzg-Definitionslinien NACHT LayerFilter"),
         Description("LayerName des Layers, auf welchem im Fahrzeugblock die Sichtlinien für Nacht/unbeleuchtet definiert sind (WildChar erlaubt, Mehrfachangaben mit ';' getrennt)"), Category("Sichtfeld")>
        Public Property SichtFeldDefNachtLayerNameFilter As String
            Get
                Return My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        ''' <summary>
        ''' Filter for the layers whose elements limit the view field. It follows the same storage
        ''' and emptiness rule as the two definition filters above.
        ''' </summary>
        <DisplayName("Grenzlinien LayerFilter"),
         Description("LayerNamer der Layer, deren Elemente die Grenzen der Beleuchtung darstellen (WildChar erlaubt, Mehrfachangaben mit ';' getrennt)"), Category("Sichtfeld")>
        Public Property SichtFeldGrenzenLayerNameFilter As String
            Get
                Return My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        ''' <summary>
        ''' Fixed result layer. Its description says it is used only while the suffix below is
        ''' empty.
        ''' </summary>
        <DisplayName("Ergebnislinien Layer"),
         Description("LayerName für resultierende Sichtfeldlinien"), Category("Sichtfeld")>
        Public Property SichtFeldErgLayerName As String
            Get
                Return My.Settings.HMapSK_SichtFeldErgLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtFeldErgLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        ''' <summary>
        ''' Suffix that, when not empty, switches result lines to the source layer name with this
        ''' suffix appended. An empty suffix is a valid, meaningful value here.
        ''' </summary>
        <DisplayName("Ergebnislinien Layer-Suffix"),
         Description("LayerNameSuffix für resultierende Sichtfeldlinien, wenn angegeben (nicht leer), dann wird der Ziellayer nicht von 'Ergebnislinien Layer' übernommen, sondern der ursprüngliche Layer der Sichtfelddefinitionslinie im Fzg mit diesem Suffix erweitert und mit gleichen Eigenschaften (Farbe/Linientyp/...) angelegt."),
         Category("Sichtfeld")>
        Public Property SichtFeldErgLayerNameSuffix As String
            Get
                Return My.Settings.HMapSK_SichtFeldErgLayerSuffix
            End Get
            Set(value As String)
                ' Trim removes surrounding blanks, so " _S " is stored as "_S". An all-blank entry
                ' is stored as "", which selects the fixed result layer. No message is shown for
                ' any text.
                My.Settings.HMapSK_SichtFeldErgLayerSuffix = value.Trim
            End Set
        End Property

        <DisplayName("Automatische Aktualisierung"),
         Description("Wenn aktiviert, dann werden die Anfahrtsichtweiten beim Bewegen des Fahrzeugs automatisch mitgerechnet.
VORSICHT: hohe Rechnerbelastung"), Category("Anfahrtsichtweiten")>
        Public Property SichtAnfahrtDrawOnline As Boolean
            Get
                ' Switch for recomputing approach sight distances while the vehicle moves. It is
                ' stored without any check.
                Return My.Settings.HMapSK_SichtAnfahrtDrawOnline
            End Get
            Set(value As Boolean)
                My.Settings.HMapSK_SichtAnfahrtDrawOnline = value
            End Set
        End Property

        <DisplayName("Anfahrtsichten VORNE"),
         Description("Anfahrtsichtweiten des entgegenkommenden Verkehrs.
Jeweils paarweise werte 'km/h' und 'm' jeweils durch ';' getrennt"), Category("Anfahrtsichtweiten")>
        Public Property SichtAnfahrtVORNE As String
            Get
                ' Per its description, a ';'-separated list of speed/distance pairs for oncoming
                ' traffic.
                Return My.Settings.HMapSK_SichtAnfahrtVORNE
            End Get
            Set(value As String)
                ' Stored exactly as typed, empty text included. This setter does not check the
                ' pair layout.
                My.Settings.HMapSK_SichtAnfahrtVORNE = value
            End Set
        End Property

        <DisplayName("Anfahrtsichten HINTEN"),
         Description("Anfahrtsichtweiten des nachfolgenden Verkehrs.
Jeweils paarweise werte 'km/h' und 'm' jeweils durch ';' getrennt"), Category("Anfahrtsichtweiten")>
        Public Property SichtAnfahrtHINTEN As String
            Get
                Return My.Settings.HMapSK_SichtAnfahrtHINTEN
            End Get
            Set(value As String)
                My.Settings.HMapSK_SichtAnfahrtHINTEN = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the result layer for the approach-sight geometry, with the same non-empty rule
        ''' as the other layer names.
        ''' </summary>
        <DisplayName("Ergebnislinien LayerName"),
         Description("LayerName für resultierende Anfahrtsichtweitengeometrie"), Category("Anfahrtsichtweiten-Layer")>
        Public Property SichtAnfahrtLayerName As String
            Get
                Return My.Settings.HMapSK_SichtAnfahrtLayerName
            End Get
            Set(value As String)
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtAnfahrtLayerName = value Else MsgBox("kein gültiger Layername angegeben")
            End Set
        End Property

        ''' <summary>
        ''' Colour index for that result layer, limited to 1 to 255 like the other colour setters.
        ''' </summary>
        <DisplayName("Ergebnislinien LayerFarbe"),
         Description("Layerfarbe für resultierende Anfahrtsichtweitengeometrie"), Category("Anfahrtsichtweiten-Layer")>
        Public Property SichtAnfahrtLayerColorIndex As Short
            Get
                Return My.Settings.HMapSK_SichtAnfahrtLayerColorIndex
            End Get
            Set(value As Short)
                If value > 0 AndAlso value < 256 Then My.Settings.HMapSK_SichtAnfahrtLayerColorIndex = value Else MsgBox("Wert muss zwischen 1 und 255 liegen")
            End Set
        End Property

        ''' <summary>
        ''' Browsable(False) hides this property from the grid. It can still be read and set from
        ''' code.
        ''' </summary>
        <DisplayName("Ergebnislinien LayerLineType"), Browsable(False),
         Description("LayerLinientyp für resultierende Anfahrtsichtweitengeometrie"), Category("Anfahrtsichtweiten-Layer")>
        Public Property SichtAnfahrtLayerLineType As String
            Get
                Return My.Settings.HMapSK_SichtAnfahrtLayerLineType
            End Get
            Set(value As String)
                ' Instead of a message, an empty or Nothing value resets the line type to
                ' "Continuous", so the stored value is never empty after a set.
                If Not (value Is Nothing) AndAlso value.Length > 0 Then My.Settings.HMapSK_SichtAnfahrtLayerLineType = value Else My.Settings.HMapSK_SichtAnfahrtLayerLineType = "Continuous"
            End Set
        End Property
    End Class
#End Region

End Class
