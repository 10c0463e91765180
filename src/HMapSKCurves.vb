Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Draws open 2D polylines into model space, one for each entry of the project's ";"-separated list
''' of "variant,point" pairs, with vertices from HMapSKFzg.getFahrzeugpunkt for each step.
''' updateCurves first erases earlier polylines whose XData under EEDAppName holds the current
''' project block reference handle. It then checks the list and the shared Spur, Fzg and tree-view
''' data, draws every entry on one layer, and finally tags all new polylines in one step. Tag and
''' handle link the curves to one project, so a rerun replaces only that project's curves.
''' </summary>
Public Class HMapSKCurves

    ''' <summary>
    ''' The same name is used to write the XData and to select it again, so changing it leaves
    ''' existing drawings' curves undeleted.
    ''' </summary>
    Friend Const EEDAppName As String = "ISHXHMapSK_SKCurve"

    Public Shared Sub updateCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef ModSp As BlockTableRecord, ByVal isQuickDraw As Boolean)
        ' Deletion runs before any check, so curves are removed even when no new ones are drawn.
        delCurves(TrAct, AcadDoc, EEDAppName)
        If HMapSKProject.SharedInstance.TreeViewFzgPktList.Replace(";", "").Length > 0 Then
            ' At least two Spur entries are required; Fzg only needs one.
            If Not HMapSKSpur.Spur Is Nothing AndAlso HMapSKSpur.Spur.GetUpperBound(0) > 0 Then
                If Not HMapSKFzg.Fzg Is Nothing AndAlso Not HMapSKFzg.Fzg.GetUpperBound(0) < 0 Then
                    If Not HMapSKProject.FzgTreeView.Nodes Is Nothing AndAlso HMapSKProject.FzgTreeView.Nodes.Count > 0 Then
                        Dim objsc As New DBObjectCollection
                        Dim isFirstTurn As Boolean = True
                        Dim SKCurveLayId As New ObjectId
                        For Each FPS As String In HMapSKProject.SharedInstance.TreeViewFzgPktList.Split(";")
                            Try
                                ' The layer is created once, on the first entry; quick-draw mode
                                ' uses the layer name plus a suffix.
                                If isFirstTurn Then
                                    If isQuickDraw Then
                                        SKCurveLayId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_SKCurveLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_SKCurveLayerColorIndex, -1, 0.0, "", True, True, 0)
                                    Else
                                        SKCurveLayId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_SKCurveLayerName, My.Settings.HMapSK_SKCurveLayerColorIndex, -1, 0.0, "", True, True, 0)
                                    End If
                                    isFirstTurn = False
                                End If
                                ' If the layer could not be created, no further entry is tried.
                                If SKCurveLayId.IsValid AndAlso Not SKCurveLayId.IsErased Then
                                    ' The parsed part goes through Val and Int, so "2.7" gives 2
                                    ' and non-numeric text gives 0.
                                    Dim fzgvar As Integer = CInt(Int(Val(TORTERIOString.TORTERIO_StringPart(FPS, 0, ","))))
                                    Dim fzgpkt As Integer = CInt(Int(Val(TORTERIOString.TORTERIO_StringPart(FPS, 1, ","))))

                                    Dim PktVert As New Point3dCollection
                                    Dim PktBul As New DoubleCollection
                                    ' The last three Spur indices are skipped; an upper bound of
                                    ' 10 gives steps 1 to 7, so 7 vertices.
                                    For z As Integer = 1 To HMapSKSpur.Spur.GetUpperBound(0) - 3
                                        Dim Pkt As Double() = HMapSKFzg.getFahrzeugpunkt(fzgvar, fzgpkt, z)
                                        PktVert.Add(New Point3d(Pkt(0), Pkt(1), 0.0))
                                        ' Bulge 0 makes every segment straight.
                                        PktBul.Add(0)
                                    Next
                                    ' The polyline is open (closed False), with zero widths and
                                    ' elevation.
                                    Dim SKCurvPol As New Polyline2d(Poly2dType.SimplePoly, PktVert, 0, False, 0, 0, PktBul)

                                    If Not SKCurvPol Is Nothing Then
                                        SKCurvPol.LayerId = SKCurveLayId
                                        ModSp.AppendEntity(SKCurvPol)
                                        TrAct.AddNewlyCreatedDBObject(SKCurvPol, True)
                                        ' Kept so setEEDs can tag all curves of this run together.
                                        objsc.Add(SKCurvPol)
                                    End If
                                Else
                                    Call TORTERIOMessaging.MessageAdd("Layer für Schleppkurvenlinien konnte nicht erstellt werden", "TORTERIO.HMapSkNET.HMapSKCurves.updateCurves", Nothing, 255, False, Nothing)
                                    Exit For
                                End If
                            Catch ex As Exception
                                ' An error in one entry is logged and the loop continues with the
                                ' next entry.
                                Call TORTERIOMessaging.MessageAdd("Schleppkurvenlinien konnten nicht vollständig erstellt werden", "TORTERIO.HMapSkNET.HMapSKCurves.updateCurves", ex, 255, False, Nothing)
                            End Try
                        Next
                        ' Tagging is skipped when nothing was drawn.
                        If objsc.Count > 0 Then
                            setEEDs(TrAct, AcadDoc, objsc, EEDAppName)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Erases only objects with this XData application name whose second XData item equals the
    ''' current project handle; with an empty handle nothing is erased.
    ''' </summary>
    Private Shared Sub delCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal EEDAppName As String)
        Dim ProjBlRefCOMHandle As String = HMapSKProject.ProjBlRefCOMHandle
        If ProjBlRefCOMHandle.Length > 0 Then
            Dim ed As Editor = AcadDoc.Editor
            Dim SSByEEDAppName As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByEEDAppName(ed, EEDAppName, False, "")
            If Not SSByEEDAppName Is Nothing AndAlso SSByEEDAppName.Count > 0 Then
                For Each EntId As SelectedObject In SSByEEDAppName
                    If EntId.ObjectId.IsValid AndAlso Not EntId.ObjectId.IsErased Then
                        Try
                            Dim DbObj As DBObject = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, EntId.ObjectId, OpenMode.ForWrite)
                            Dim TVA As TypedValue() = DbObj.GetXDataForApplication(EEDAppName).AsArray
                            ' Index 0 is the application name and index 1 the handle, in the order
                            ' setEEDs writes them.
                            If TVA(1).Value.ToString = ProjBlRefCOMHandle Then
                                DbObj.Erase(True)
                            End If
                        Catch ex As Exception
                            Call TORTERIOMessaging.MessageAdd("Fehler bei Abfrage von Schleppkurven-Elementen (XD)", "TORTERIO.HMapSkNET.HMapSKCurves.delCurves", ex, 255, False, Nothing)
                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the same two-item buffer, application name then project handle, to every object;
    ''' returns False if any assignment throws. The XData name must already be registered for the
    ''' assignment to succeed.
    ''' </summary>
    Private Shared Function setEEDs(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef DbObjs As DBObjectCollection, ByVal EEDAppStr As String) As Boolean
        setEEDs = False
        Try
            Using newBuf As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppStr), New TypedValue(DxfCode.ExtendedDataHandle, HMapSKProject.ProjBlRefCOMHandle))
                For Each DbObj As DBObject In DbObjs
                    DbObj.XData = newBuf
                Next
            End Using
            setEEDs = True
        Catch
            setEEDs = False
        End Try
    End Function


End Class
