Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.9.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "Funktion zum automatischen Speichern von My.Settings"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property TORTERIOAcadAppsPath() As String
            Get
                Return CType(Me("TORTERIOAcadAppsPath"),String)
            End Get
            Set
                Me("TORTERIOAcadAppsPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<TORTERIOAcadAppsPath>\Symbols\HMapSK\")>  _
        Public Property HMapSKSymbolDir() As String
            Get
                Return CType(Me("HMapSKSymbolDir"),String)
            End Get
            Set
                Me("HMapSKSymbolDir") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("HMapSK_Project.dwg")>  _
        Public Property HMapSK_ProjInfoBlockName() As String
            Get
                Return CType(Me("HMapSK_ProjInfoBlockName"),String)
            End Get
            Set
                Me("HMapSK_ProjInfoBlockName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property HMapSK_ProjInfoBlockScale() As Double
            Get
                Return CType(Me("HMapSK_ProjInfoBlockScale"),Double)
            End Get
            Set
                Me("HMapSK_ProjInfoBlockScale") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_PROJ_B_LP$_____$ProjektInformation")>  _
        Public Property HMapSK_ProjInfoBlockLayer() As String
            Get
                Return CType(Me("HMapSK_ProjInfoBlockLayer"),String)
            End Get
            Set
                Me("HMapSK_ProjInfoBlockLayer") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SKFZ_B_LP$_____$Fahrzeug")>  _
        Public Property HMapSK_FzgLayerName() As String
            Get
                Return CType(Me("HMapSK_FzgLayerName"),String)
            End Get
            Set
                Me("HMapSK_FzgLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("50")>  _
        Public Property HMapSK_FzgLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_FzgLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_FzgLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("$HMapSK_QD")>  _
        Public Property HMapSK_QuickDrawLayerSuffix() As String
            Get
                Return CType(Me("HMapSK_QuickDrawLayerSuffix"),String)
            End Get
            Set
                Me("HMapSK_QuickDrawLayerSuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_L_LP$_____$DiagrammAchse")>  _
        Public Property HMapSK_DiagAchseLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagAchseLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagAchseLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("7")>  _
        Public Property HMapSK_DiagAchseLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagAchseLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagAchseLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_T_LP$_____$DiagrammBeschriftung")>  _
        Public Property HMapSK_DiagTextLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagTextLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagTextLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("7")>  _
        Public Property HMapSK_DiagTextLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagTextLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagTextLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_P_LP$_____$DiagrammLenkwinkel")>  _
        Public Property HMapSK_DiagLWLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagLWLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagLWLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("74")>  _
        Public Property HMapSK_DiagLWLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagLWLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagLWLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_P_LP$_____$DiagrammLenkwinkelMax")>  _
        Public Property HMapSK_DiagLWMaxLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagLWMaxLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagLWMaxLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("74")>  _
        Public Property HMapSK_DiagLWMaxLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagLWMaxLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagLWMaxLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_P_LP$_____$DiagrammLenkzeit")>  _
        Public Property HMapSK_DiagLZLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagLZLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagLZLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_P_LP$_____$DiagrammLenkzeitMax")>  _
        Public Property HMapSK_DiagLZMaxLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagLZMaxLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagLZMaxLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("214")>  _
        Public Property HMapSK_DiagLZMaxLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagLZMaxLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagLZMaxLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("214")>  _
        Public Property HMapSK_DiagLZLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagLZLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagLZLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SDIA_L_LP$_____$DiagrammRaster")>  _
        Public Property HMapSK_DiagRasterLayerName() As String
            Get
                Return CType(Me("HMapSK_DiagRasterLayerName"),String)
            End Get
            Set
                Me("HMapSK_DiagRasterLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("253")>  _
        Public Property HMapSK_DiagRasterLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_DiagRasterLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_DiagRasterLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property HMapSK_CoordinateSystemUse() As Short
            Get
                Return CType(Me("HMapSK_CoordinateSystemUse"),Short)
            End Get
            Set
                Me("HMapSK_CoordinateSystemUse") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SA___P_LP$_____$Schleppkurve")>  _
        Public Property HMapSK_SKCurveLayerName() As String
            Get
                Return CType(Me("HMapSK_SKCurveLayerName"),String)
            End Get
            Set
                Me("HMapSK_SKCurveLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("3")>  _
        Public Property HMapSK_SKCurveLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_SKCurveLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_SKCurveLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("_Schraffur")>  _
        Public Property HMapSK_FzgHatchOnlySuffix() As String
            Get
                Return CType(Me("HMapSK_FzgHatchOnlySuffix"),String)
            End Get
            Set
                Me("HMapSK_FzgHatchOnlySuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("SK_FZ_FzgAll_")>  _
        Public Property HMapSK_BlockZusammenStellungPrefix() As String
            Get
                Return CType(Me("HMapSK_BlockZusammenStellungPrefix"),String)
            End Get
            Set
                Me("HMapSK_BlockZusammenStellungPrefix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("_Region")>  _
        Public Property HMapSK_FzgRegionOnlySuffix() As String
            Get
                Return CType(Me("HMapSK_FzgRegionOnlySuffix"),String)
            End Get
            Set
                Me("HMapSK_FzgRegionOnlySuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SA___L_LP$_____$SchleppkurveLenkwinkelUeberschreitung")>  _
        Public Property HMapSK_MarkLWMaxLayerName() As String
            Get
                Return CType(Me("HMapSK_MarkLWMaxLayerName"),String)
            End Get
            Set
                Me("HMapSK_MarkLWMaxLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property HMapSK_MarkLWMaxLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_MarkLWMaxLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_MarkLWMaxLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_AL_SKFZ_L___$_____$FzgSichtFeldlinienDefinitionTag*")>  _
        Public Property HMapSK_SichtFeldDefTagLayerNameFilter() As String
            Get
                Return CType(Me("HMapSK_SichtFeldDefTagLayerNameFilter"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldDefTagLayerNameFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SFRS_L_LP$_____$FzgSichtFeldlinienErgebnis")>  _
        Public Property HMapSK_SichtFeldErgLayerName() As String
            Get
                Return CType(Me("HMapSK_SichtFeldErgLayerName"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldErgLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_AL_SKFZ_L___$_____$FzgSichtFeldlinienDefinitionNacht*")>  _
        Public Property HMapSK_SichtFeldDefNachtLayerNameFilter() As String
            Get
                Return CType(Me("HMapSK_SichtFeldDefNachtLayerNameFilter"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldDefNachtLayerNameFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_AL_SKFZ_L___$_____$FzgSichtFeldlinienGrenze")>  _
        Public Property HMapSK_SichtFeldGrenzenLayerNameFilter() As String
            Get
                Return CType(Me("HMapSK_SichtFeldGrenzenLayerNameFilter"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldGrenzenLayerNameFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>  _
        Public Property HMapSK_AuthDate() As String
            Get
                Return CType(Me("HMapSK_AuthDate"),String)
            End Get
            Set
                Me("HMapSK_AuthDate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property HMapSK_AuthCode() As String
            Get
                Return CType(Me("HMapSK_AuthCode"),String)
            End Get
            Set
                Me("HMapSK_AuthCode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ZUI|||ZUI|||ZUI|||ZUI")>  _
        Public Property HMapSK_DriveKeyForward() As String
            Get
                Return CType(Me("HMapSK_DriveKeyForward"),String)
            End Get
            Set
                Me("HMapSK_DriveKeyForward") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ZHB|||ZHB|||ZHB|||ZHB")>  _
        Public Property HMapSK_DriveKeyLeft() As String
            Get
                Return CType(Me("HMapSK_DriveKeyLeft"),String)
            End Get
            Set
                Me("HMapSK_DriveKeyLeft") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("IJM|||IJM|||IJM|||IJM")>  _
        Public Property HMapSK_DriveKeyRight() As String
            Get
                Return CType(Me("HMapSK_DriveKeyRight"),String)
            End Get
            Set
                Me("HMapSK_DriveKeyRight") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("BNM|||BNM|||BNM|||BNM")>  _
        Public Property HMapSK_DriveKeyBack() As String
            Get
                Return CType(Me("HMapSK_DriveKeyBack"),String)
            End Get
            Set
                Me("HMapSK_DriveKeyBack") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property HMapSK_SichtFeldErgLayerSuffix() As String
            Get
                Return CType(Me("HMapSK_SichtFeldErgLayerSuffix"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldErgLayerSuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property HMapSK_SichtFeldDrawOnline() As Boolean
            Get
                Return CType(Me("HMapSK_SichtFeldDrawOnline"),Boolean)
            End Get
            Set
                Me("HMapSK_SichtFeldDrawOnline") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30;60;50;85;60;110;70;145;80;185;90;230;100;280;120;380;130;460")>  _
        Public Property HMapSK_SichtAnfahrtVORNE() As String
            Get
                Return CType(Me("HMapSK_SichtAnfahrtVORNE"),String)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtVORNE") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30;60;50;85;60;110;70;145;80;185;90;230;100;280;120;380;130;460")>  _
        Public Property HMapSK_SichtAnfahrtHINTEN() As String
            Get
                Return CType(Me("HMapSK_SichtAnfahrtHINTEN"),String)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtHINTEN") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property HMapSK_SichtAnfahrtDrawOnline() As Boolean
            Get
                Return CType(Me("HMapSK_SichtAnfahrtDrawOnline"),Boolean)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtDrawOnline") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_AL_SKFZ_L___$_____$FzgSichtAnfahrt")>  _
        Public Property HMapSK_SichtAnfahrtLayerName() As String
            Get
                Return CType(Me("HMapSK_SichtAnfahrtLayerName"),String)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property HMapSK_SichtAnfahrtLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_SichtAnfahrtLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Continuous")>  _
        Public Property HMapSK_SichtAnfahrtLayerLineType() As String
            Get
                Return CType(Me("HMapSK_SichtAnfahrtLayerLineType"),String)
            End Get
            Set
                Me("HMapSK_SichtAnfahrtLayerLineType") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property HMapSK_FzgDrawAngleAsText() As Boolean
            Get
                Return CType(Me("HMapSK_FzgDrawAngleAsText"),Boolean)
            End Get
            Set
                Me("HMapSK_FzgDrawAngleAsText") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property HMapSK_QuickDrawAutoPAN() As Boolean
            Get
                Return CType(Me("HMapSK_QuickDrawAutoPAN"),Boolean)
            End Get
            Set
                Me("HMapSK_QuickDrawAutoPAN") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property HMapSK_SichtFeldDrawOnline_Hatch() As Boolean
            Get
                Return CType(Me("HMapSK_SichtFeldDrawOnline_Hatch"),Boolean)
            End Get
            Set
                Me("HMapSK_SichtFeldDrawOnline_Hatch") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_ST_SFRS_L_LP$_____$FzgSichtFeldSchraffurErgebnis")>  _
        Public Property HMapSK_SichtFeldErgLayerName_Hatch() As String
            Get
                Return CType(Me("HMapSK_SichtFeldErgLayerName_Hatch"),String)
            End Get
            Set
                Me("HMapSK_SichtFeldErgLayerName_Hatch") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P_SK_AL_SKHK_F___$_____$FzgHuellKurve")>  _
        Public Property HMapSK_FzgHuellkurveLayerName() As String
            Get
                Return CType(Me("HMapSK_FzgHuellkurveLayerName"),String)
            End Get
            Set
                Me("HMapSK_FzgHuellkurveLayerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("230")>  _
        Public Property HMapSK_FzgHuellkurveLayerColorIndex() As Short
            Get
                Return CType(Me("HMapSK_FzgHuellkurveLayerColorIndex"),Short)
            End Get
            Set
                Me("HMapSK_FzgHuellkurveLayerColorIndex") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property UCMainFirstStart() As Boolean
            Get
                Return CType(Me("UCMainFirstStart"),Boolean)
            End Get
            Set
                Me("UCMainFirstStart") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.TORTERIO.HMapSkNET.My.MySettings
            Get
                Return Global.TORTERIO.HMapSkNET.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
