' Draws two diagrams into model space inside the caller's transaction, both along an x axis as
' long as the current alignment. LWDiag receives its y values in radians and plots them in
' degrees, while LZDiag plots its y values as given, starting from 0. Each nested class's
' updateDiag first erases the previous diagram of the current project. It then calls the shared
' private helpers for axis, grid, labels, limit lines and its own profile polyline, and collects
' every new entity into one collection. That collection is rotated about the anchor according to
' the coordinate-system setting, then tagged with XData holding an application name and the hex
' handle of the project info block reference, which delDiag later matches. The helpers read limits
' and sizes from HMapSkProject.HMapSkProjectCurrentShared and My.Settings, and choose their branch
' by the CallerType passed in.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports AcadApplication = Autodesk.AutoCAD.ApplicationServices.Core.Application


''' <summary>
''' Holds the shared helpers used by the nested LWDiag and LZDiag classes. Each draw helper returns
''' only the entities it appended, so the caller can merge, rotate and tag them as one group.
''' </summary>
Public Class HMapSKDiag

    ''' <summary>
    ''' draws script lines by Parameters
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="ModSp"></param>
    ''' <param name="Pnt0">AnchorPoint in double-precision 3D model space</param>
    ''' <param name="SpurLength">lenght of track in meters</param>
    ''' <param name="YMin">Min-Value for y</param>
    ''' <param name="YMax">Max-Value for y</param>
    Private Shared Function drawAchsen(ByVal TrAct As Transaction, _
        ByVal AcadDoc As Document, _
        ByVal ModSp As BlockTableRecord, _
        ByVal Pnt0 As Point3d, _
        ByVal CallerType As System.Type, _
        ByVal SpurLength As Double, _
        ByVal YMin As Double, _
        ByVal YMax As Double) As DBObjectCollection

        ' Stays empty when SpurLength is not positive, when the layer id is unusable, or when the
        ' caller type matches neither diagram. Exceptions are reported and the collection is
        ' returned as far as it got.
        Dim DbObjs As DBObjectCollection = New DBObjectCollection
        Try
            Dim loGeAchse As Line = Nothing ' Achse
            Dim loGeAux As Line = Nothing ' Linie der Fahrzeug-Links-/Rechts-Verschiebung LW oder LZ

            ' A non-positive track length draws nothing, since the axis length and all x positions
            ' derive from it.
            If SpurLength > 0 Then
                ' Achslinie
                Dim layDiag As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_DiagAchseLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagAchseLayerColorIndex)
                ' The id is checked before any entity is created, because both lines are placed on
                ' this layer.
                If layDiag.IsValid AndAlso layDiag.IsErased = False Then
                    ' The horizontal axis runs from the anchor to anchor plus SpurLength at the
                    ' anchor's Y. Z is forced to 0, so the diagram lies in the WCS XY plane until
                    ' rotateObjsToCoordinateSystem turns it.
                    loGeAchse = New Line(New Point3d(Pnt0.X, Pnt0.Y, 0), New Point3d(Pnt0.X + SpurLength, Pnt0.Y, 0))
                    loGeAchse.LayerId = layDiag

                    ' test for CallerType
                    Select Case CallerType.ToString
                        ' Branches match by the type's full name, so only GetType(LWDiag) or
                        ' GetType(LZDiag) produce a vertical axis. Any other type leaves loGeAux
                        ' Nothing.
                        Case GetType(HMapSKDiag.LWDiag).ToString
                            ' LwAchse min/max
                            Dim YMinNeu As Double = YMin * 180 / Math.PI
                            Dim YMaxNeu As Double = YMax * 180 / Math.PI

                            ' YMin and YMax come in as radians and become degrees, then the range
                            ' is only ever widened to the symmetric band of getFzgLwMinMax().
                            ' Example: data from -0.1 to 0.05 rad is -5.73 to 2.86 degrees; with a
                            ' limit of 10 the vertical axis runs from -10 to 10.
                            If YMinNeu > -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then YMinNeu = -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()
                            If YMaxNeu < HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then YMaxNeu = HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()

                            ' LwAchsen-Linie (<>)
                            loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + YMinNeu, 0), New Point3d(Pnt0.X, Pnt0.Y + YMaxNeu, 0))
                            loGeAux.LayerId = layDiag
                        ' The LZ vertical axis starts at YMin (LZDiag passes 0) and ends at
                        ' whichever of YMax and getFzgLzMinMax() is larger. Example: YMax 3.2 with
                        ' a limit of 4 gives a line from 0 to 4; YMax 5 gives 0 to 5.
                        Case GetType(HMapSKDiag.LZDiag).ToString

                            ' LzAchse min/max
                            If YMax >= HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax() Then
                                loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + YMin, 0), New Point3d(Pnt0.X, Pnt0.Y + YMax, 0))
                            Else
                                loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + YMin, 0), New Point3d(Pnt0.X, Pnt0.Y + HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax(), 0))
                            End If

                            ' LzAchsen-Linie (<>)
                            loGeAux.LayerId = layDiag

                        Case Else
                            ' no Line

                    End Select

                    ' Both lines are committed only as a pair. TypeOf ... Is Line is False for
                    ' Nothing, so with an unknown caller type neither line enters the drawing.
                    If TypeOf (loGeAchse) Is Line AndAlso TypeOf (loGeAux) Is Line Then
                        ' An entity becomes database-resident, and is committed or rolled back
                        ' with the transaction, only after it is appended to its owner and
                        ' registered here.
                        ModSp.AppendEntity(loGeAchse)
                        TrAct.AddNewlyCreatedDBObject(loGeAchse, True)
                        ModSp.AppendEntity(loGeAux)
                        TrAct.AddNewlyCreatedDBObject(loGeAux, True)

                        DbObjs.Add(loGeAchse)
                        DbObjs.Add(loGeAux)
                    Else
                        ' These lines were never added to the database, so the transaction does
                        ' not own them; they are disposed here to release the underlying objects.
                        If TypeOf (loGeAchse) Is Line Then loGeAchse.Dispose()
                        If TypeOf (loGeAux) Is Line Then loGeAux.Dispose()
                    End If

                Else
                    TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden '" + My.Settings.HMapSK_DiagAchseLayerName + "'")
                End If
            End If
        Catch ex As Exception
            ' Errors are reported rather than rethrown, so updateDiag carries on with the
            ' remaining parts of the diagram.
            TORTERIOMessaging.MessageAdd2("Achslinien konnten nicht erstellt werden", ex)
        End Try

        Return DbObjs
    End Function
    ''' <summary>
    ''' draws script lines by Parameters
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="ModSp"></param>
    ''' <param name="Pnt0">AnchorPoint in double-precision 3D model space</param>
    ''' <param name="SpurLength">lenght of track in meters</param>
    ''' <param name="RasterX">Spacing between lines in X-direction</param>
    ''' <param name="RasterY">Spacing between lines in Y-direction</param>
    ''' <param name="YMin">Min-Value for y</param>
    ''' <param name="YMax">Max-Value for y</param>
    Private Shared Function drawRaster(ByVal TrAct As Transaction, _
        ByVal AcadDoc As Document, _
        ByVal ModSp As BlockTableRecord, _
        ByVal Pnt0 As Point3d, _
        ByVal CallerType As System.Type, _
        ByVal SpurLength As Double, _
        ByVal RasterX As Double, _
        ByVal RasterY As Double, _
        ByVal YMin As Double, _
        ByVal YMax As Double) As DBObjectCollection

        ' Builds the grid. Vertical lines go at every RasterX step strictly inside the track
        ' length, and horizontal lines at every RasterY step above and below the axis within the
        ' widened y range. The axis position itself (y = 0) gets no grid line.
        Dim DbObjs As DBObjectCollection = New DBObjectCollection
        Try
            Dim loGeAux As Line = Nothing ' Linie der Fahrzeug-Links-/Rechts-Verschiebung
            Dim i As Double

            ' As in drawAchsen, a non-positive length yields an empty result.
            If SpurLength > 0 Then
                ' Rasterlinie
                Dim layDiag As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_DiagRasterLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagRasterLayerColorIndex)
                ' Every grid line goes on the raster layer, so nothing is drawn when its id is
                ' unusable.
                If layDiag.IsValid AndAlso layDiag.IsErased = False Then
                    ' x0 bounds the vertical lines: a line is drawn only while its x offset is
                    ' below SpurLength, so the track end gets none.
                    Dim x0 As Double = SpurLength
                    ' For a type matching neither case, ya and ye stay 0. The vertical lines then
                    ' have zero length, and the horizontal loop exits after its first pass without
                    ' drawing.
                    Dim ya As Double = 0
                    Dim ye As Double = 0
                    ' test for CallerType
                    Select Case CallerType.ToString
                        Case GetType(HMapSKDiag.LWDiag).ToString
                            ' LwAchse min/max
                            ya = YMin * 180 / Math.PI
                            ' Same degree conversion and widening as drawAchsen, so the grid
                            ' covers exactly the span of the vertical axis.
                            ye = YMax * 180 / Math.PI

                            ' Widening only: a data range already beyond the limit is kept as it
                            ' is.
                            If ya > -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then ya = -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()
                            If ye < HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then ye = HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()

                        Case GetType(HMapSKDiag.LZDiag).ToString

                            ' LzAchse min/max
                            ya = YMin
                            ' For LZ only the upper end is widened; ya stays YMin, which LZDiag
                            ' passes as 0, so no grid lines appear below the axis.
                            ye = YMax

                            If ye < HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax() Then ye = HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax()

                    End Select


                    ' 1. X-Richtung
                    ' positive X-Achse
                    i = RasterX
                    ' RasterX must be positive for this loop to end. Example: SpurLength 100 and
                    ' RasterX 20 give vertical lines at x offsets 20, 40, 60 and 80, each from ya
                    ' to ye.
                    Do Until i >= x0
                        ' Each vertical line spans the full y range, from the anchor's Y plus ya
                        ' up to plus ye.
                        loGeAux = New Line(New Point3d(Pnt0.X + i, Pnt0.Y + ya, 0), New Point3d(Pnt0.X + i, Pnt0.Y + ye, 0))

                        If TypeOf (loGeAux) Is Line Then
                            loGeAux.LayerId = layDiag

                            ModSp.AppendEntity(loGeAux)
                            TrAct.AddNewlyCreatedDBObject(loGeAux, True)

                            DbObjs.Add(loGeAux)

                            loGeAux = Nothing
                        End If

                        i = i + RasterX
                    Loop

                    ' 2. Y-Richtung
                    ' positive Y-Achse
                    i = RasterY
                    ' Positive and negative horizontals share one loop. i climbs from RasterY
                    ' while below ye, and iMinus descends from -RasterY while at or above ya, so a
                    ' line exactly at ya is drawn but none exactly at ye.
                    Dim iMinus As Double = -1 * RasterY
                    ' The loop body always runs once; RasterY must be positive for the exit test
                    ' to be reached.
                    Do
                        ' A positive line is drawn only while i is strictly below ye; the top of
                        ' the range is left free.
                        If i < ye Then
                            ' Create new Line Y-positive
                            loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + i, 0), New Point3d(Pnt0.X + SpurLength, Pnt0.Y + i, 0))

                            If TypeOf (loGeAux) Is Line Then
                                loGeAux.LayerId = layDiag

                                ModSp.AppendEntity(loGeAux)
                                TrAct.AddNewlyCreatedDBObject(loGeAux, True)
                                DbObjs.Add(loGeAux)

                                loGeAux = Nothing
                            End If
                            ' i advances only inside this branch, so once it reaches ye it stays
                            ' there and the branch is skipped on all later passes.
                            i = i + RasterY
                        End If

                        ' negative Parallele zur Achse
                        If iMinus >= ya Then
                            ' Create new Line Y-negative
                            loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + iMinus, 0), New Point3d(Pnt0.X + SpurLength, Pnt0.Y + iMinus, 0))

                            If TypeOf (loGeAux) Is Line Then
                                loGeAux.LayerId = layDiag

                                ModSp.AppendEntity(loGeAux)
                                TrAct.AddNewlyCreatedDBObject(loGeAux, True)
                                DbObjs.Add(loGeAux)

                                loGeAux = Nothing
                            End If
                        End If

                        ' iMinus moves down on every pass, whether or not a negative line was
                        ' drawn.
                        iMinus = iMinus - RasterY

                        ' Worked example: RasterY 5, ya -12 and ye 12 draw lines at 5, 10, -5 and
                        ' -10, then exit on the second pass with i = 15 and iMinus = -15. With ya
                        ' = 0 (LZ) no negative line is drawn, and the loop ends once i reaches ye.
                        If iMinus <= ya AndAlso i >= ye Then Exit Do

                    Loop
                Else
                    TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden '" + My.Settings.HMapSK_DiagRasterLayerName + "'")
                End If
            End If
        Catch ex As Exception
            ' Lines appended before the error stay in the drawing but are not returned, so they
            ' are neither rotated nor tagged.
            TORTERIOMessaging.MessageAdd2("Rasterlinien konnten nicht erstellt werden", ex)
        End Try

        Return DbObjs

    End Function
    ''' <summary>
    ''' draws text-objects into Drawing by Parameters
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="ModSp"></param>
    ''' <param name="MinY">Min-Value for y</param>
    ''' <param name="MaxY">Max-Value for y</param>
    ''' <param name="Pnt0">AnchorPoint in double-precision 3D model space</param>
    ''' <param name="SpurLength">lenght of track in meters</param>
    ''' <param name="RasterX">Spacing in X-direction</param>
    ''' <param name="RasterY">Spacing in Y-direction</param>
    Private Shared Function drawText(ByVal TrAct As Transaction, _
        ByVal AcadDoc As Document, _
        ByVal ModSp As BlockTableRecord, _
        ByVal Pnt0 As Point3d, _
        ByVal CallerType As System.Type, _
        ByVal SpurLength As Double, _
        ByVal RasterX As Double, _
        ByVal RasterY As Double, _
        ByVal MinY As Double, _
        ByVal MaxY As Double) As DBObjectCollection

        ' Places labels for the grid drawn by drawRaster, using the same ranges and stepping so
        ' each grid line gets one label, plus a title above the diagram. The text height comes
        ' from the project's per-diagram text size.
        Dim DbObjs As DBObjectCollection = New DBObjectCollection
        Try
            Dim i As Double

            ' A non-positive length draws no labels and no title.
            If SpurLength > 0 Then
                ' Text
                Dim layText As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_DiagTextLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagTextLayerColorIndex)
                ' All labels and the title share this text layer.
                If layText.IsValid AndAlso layText.IsErased = False Then
                    Dim ya As Double = 0
                    Dim ye As Double = 0
                    Dim x0 As Double = SpurLength
                    ' ho stays 0 for a caller type matching neither case, which gives zero-height
                    ' text.
                    Dim ho As Double = 0
                    ' test for CallerType
                    Select Case CallerType.ToString
                        Case GetType(HMapSKDiag.LWDiag).ToString
                            ' LwAchse min/max
                            ya = MinY * 180 / Math.PI
                            ' Same degree conversion and widening as drawRaster, so the labels
                            ' line up with the grid lines.
                            ye = MaxY * 180 / Math.PI

                            If ya > -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then ya = -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()
                            If ye < HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax() Then ye = HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()

                            ' LW labels use the DiagLW_TextSize of the project's global info.
                            ho = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_TextSize

                        Case GetType(HMapSKDiag.LZDiag).ToString
                            ' LzAchse min/max
                            ya = MinY
                            ye = MaxY

                            ' Only the top is widened for LZ, matching drawRaster.
                            If ye < HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax() Then ye = HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax()

                            ' LZ labels use DiagLZ_TextSize.
                            ho = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_TextSize

                    End Select

                    ' X-Achse von links 
                    i = RasterX
                    ' Same bound as the vertical grid lines: one label per line, none at the track
                    ' end.
                    Do Until i >= x0
                        Dim loGeText As DBText = New DBText

                        ' Top-left justification hangs each label below and to the right of its
                        ' position point.
                        loGeText.Height = ho
                        loGeText.HorizontalMode = TextHorizontalMode.TextLeft
                        loGeText.VerticalMode = TextVerticalMode.TextTop
                        ' Each x label sits half a text height right of its grid line and half a
                        ' height below the axis. Example: ho 2 and i 20 put it at the anchor plus
                        ' (21, -1).
                        TORTERIOAcTools2.Text.setTextPositionPoint(loGeText, New Point3d(Pnt0.X + i + ho / 2, Pnt0.Y - ho / 2, 0))


                        If TypeOf (loGeText) Is DBText Then
                            ' Shows the station offset with two decimals; the decimal separator
                            ' follows the current culture.
                            loGeText.TextString = Format(i, "0.00")
                            loGeText.LayerId = layText
                            ModSp.AppendEntity(loGeText)
                            TrAct.AddNewlyCreatedDBObject(loGeText, True)
                            DbObjs.Add(loGeText)

                            loGeText = Nothing
                        End If

                        i = i + RasterX
                    Loop


                    ' Y-Achse von unten 
                    i = RasterY
                    ' Y labels step exactly like the horizontal grid lines in drawRaster, with the
                    ' same exit rule.
                    Dim iMinus As Double = -1 * RasterY
                    Do
                        ' Same strict bound as the positive grid lines, so no label is placed at
                        ' ye.
                        If i < ye Then
                            ' positiv
                            Dim loGeText As DBText = New DBText

                            loGeText.Height = ho
                            ' Right-justified and vertically centred, so the text ends half a text
                            ' height left of the vertical axis, level with its grid line.
                            loGeText.HorizontalMode = TextHorizontalMode.TextRight
                            loGeText.VerticalMode = TextVerticalMode.TextVerticalMid

                            TORTERIOAcTools2.Text.setTextPositionPoint(loGeText, New Point3d(Pnt0.X - ho / 2, Pnt0.Y + i, 0))

                            If TypeOf (loGeText) Is DBText Then
                                loGeText.TextString = Format(i, "0.00")
                                loGeText.LayerId = layText
                                ModSp.AppendEntity(loGeText)
                                TrAct.AddNewlyCreatedDBObject(loGeText, True)
                                DbObjs.Add(loGeText)

                                loGeText = Nothing
                            End If
                            i = i + RasterY
                        End If

                        ' negative Parallele zur Achse
                        If iMinus >= ya Then
                            Dim loGeText As DBText = New DBText

                            loGeText.Height = ho
                            loGeText.HorizontalMode = TextHorizontalMode.TextRight
                            loGeText.VerticalMode = TextVerticalMode.TextVerticalMid

                            TORTERIOAcTools2.Text.setTextPositionPoint(loGeText, New Point3d(Pnt0.X - ho / 2, Pnt0.Y + iMinus, 0))

                            If TypeOf (loGeText) Is DBText Then
                                ' Negative labels print iMinus itself; on the LW diagram they read
                                ' as negative degree values such as -5.00.
                                loGeText.TextString = Format(iMinus, "0.00")
                                loGeText.LayerId = layText
                                ModSp.AppendEntity(loGeText)
                                TrAct.AddNewlyCreatedDBObject(loGeText, True)
                                DbObjs.Add(loGeText)

                                loGeText = Nothing
                            End If
                        End If

                        iMinus = iMinus - RasterY

                        ' Identical exit test to drawRaster, so the label count matches the grid
                        ' line count.
                        If iMinus <= ya AndAlso i >= ye Then Exit Do

                    Loop

                    ' The title is three label heights tall.
                    Dim loGeTextl As DBText = New DBText
                    loGeTextl.Height = 3 * ho
                    loGeTextl.HorizontalMode = TextHorizontalMode.TextLeft
                    loGeTextl.VerticalMode = TextVerticalMode.TextBottom
                    ' The title's baseline sits 1.5 title heights above the top of the range.
                    ' Example: ho 2 gives height 6, so the title sits at the anchor's Y plus ye
                    ' plus 9.
                    TORTERIOAcTools2.Text.setTextPositionPoint(loGeTextl, New Point3d(Pnt0.X, Pnt0.Y + ye + 1.5 * loGeTextl.Height, 0))

                    If TypeOf (loGeTextl) Is DBText Then
                        ' Compares the Type objects directly rather than by name; any type other
                        ' than LWDiag gets the second title.
                        If CallerType.Equals(GetType(HMapSKDiag.LWDiag)) Then
                            ' if it is a lwDiag
                            loGeTextl.TextString = "Diagramm Lenkwinkel"
                        Else
                            loGeTextl.TextString = "Diagramm Lenkzeit"
                        End If
                        loGeTextl.LayerId = layText
                        ModSp.AppendEntity(loGeTextl)
                        TrAct.AddNewlyCreatedDBObject(loGeTextl, True)
                        DbObjs.Add(loGeTextl)

                        loGeTextl = Nothing
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden '" + My.Settings.HMapSK_DiagTextLayerName + "'")
                End If
            End If
        Catch ex As Exception
            ' Labels appended before the error stay in the drawing but are not returned.
            TORTERIOMessaging.MessageAdd2("Achslinien konnten nicht erstellt werden", ex)
        End Try

        Return DbObjs

    End Function
    ''' <summary>
    ''' draws fzgmin/max lines by Parameters
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="ModSp"></param>
    ''' <param name="Pnt0">AnchorPoint in double-precision 3D model space</param>
    ''' <param name="SpurLength">lenght of track in meters</param>
    ''' <param name="YMinValue">Min-Value for y</param>
    ''' <param name="YMaxValue">Max-Value for y</param>
    ''' <param name="LayerName">name of layer: values given by My.Settings.HMapSK_DiagLWMaxLayerName and My.Settings.HMapSK_DiagLZMaxLayerName</param>
    ''' <param name="LayerColorIndex">color: values given by My.Settings.HMapSK_DiagLWMaxLayerColorIndex and My.Settings.HMapSK_DiagLZMaxLayerColorIndex</param>
    Private Shared Function drawMinMaxLines(ByVal TrAct As Transaction, _
        ByVal AcadDoc As Document, _
        ByVal ModSp As BlockTableRecord, _
        ByVal Pnt0 As Point3d, _
        ByVal CallerType As System.Type, _
        ByVal SpurLength As Double, _
        ByVal YMinValue As Double, _
        ByVal YMaxValue As Double, _
        ByVal LayerName As String, _
        ByVal LayerColorIndex As Int16) As DBObjectCollection

        ' Draws one horizontal line across the track at each limit value that is not zero. A zero
        ' means no line, which is how LZDiag suppresses the lower one by passing 0.
        Dim DbObjs As DBObjectCollection = New DBObjectCollection

        Try
            Dim loGeAux As Line = Nothing ' Linie der Fahrzeug-Links-/Rechts-Verschiebung

            ' A non-positive length draws no limit lines.
            If SpurLength > 0 Then
                ' Unlike the other helpers, the layer name and colour come from the caller, which
                ' has already appended the quick-draw suffix.
                Dim laydiag As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, LayerName, LayerColorIndex)
                If laydiag.IsValid AndAlso laydiag.IsErased = False Then
                    Dim x0 As Double = SpurLength
                    ' The limit values are used unchanged, with no unit conversion or widening;
                    ' LWDiag passes degree values.
                    Dim ya As Double = YMinValue
                    Dim ye As Double = YMaxValue

                    ' 2. Y-Richtung
                    ' positive Y-Min-Linie
                    If ya <> 0 Then
                        ' Placed at ya whatever its sign; LWDiag passes -getFzgLwMinMax(), which
                        ' puts this line below the axis.
                        loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + ya, 0), New Point3d(Pnt0.X + SpurLength, Pnt0.Y + ya, 0))
                        If TypeOf (loGeAux) Is Line Then
                            loGeAux.LayerId = laydiag

                            ModSp.AppendEntity(loGeAux)
                            TrAct.AddNewlyCreatedDBObject(loGeAux, True)
                            DbObjs.Add(loGeAux)

                            loGeAux = Nothing
                        End If
                    End If

                    ' positive Y-Max-Linie
                    If ye <> 0 Then
                        ' The upper limit line spans the same x range as the axis, from the anchor
                        ' to anchor plus SpurLength.
                        loGeAux = New Line(New Point3d(Pnt0.X, Pnt0.Y + ye, 0), New Point3d(Pnt0.X + SpurLength, Pnt0.Y + ye, 0))
                        If TypeOf (loGeAux) Is Line Then
                            loGeAux.LayerId = laydiag

                            ModSp.AppendEntity(loGeAux)
                            TrAct.AddNewlyCreatedDBObject(loGeAux, True)
                            DbObjs.Add(loGeAux)

                            loGeAux = Nothing
                        End If
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden '" & LayerName & "'")
                End If
            End If

        Catch ex As Exception
            ' Any line appended before the error stays in the drawing but is not returned.
            TORTERIOMessaging.MessageAdd2("Min-/Maxlinien konnten nicht erstellt werden", ex)
        End Try

        Return DbObjs

    End Function

    ''' <summary>
    ''' Rotates DbObjects according to the coordinate setttings
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="BasePnt">Base-Point for rotation = InsertPoint of the Cluster</param>
    ''' <param name="DbObjs">objects to rotate</param>
    ''' <returns>True, if rotation was finished without problems</returns>
    ''' <remarks></remarks>
    Private Shared Function rotateObjsToCoordinateSystem(ByVal TrAct As Transaction, _
    ByVal AcadDoc As Document, _
    ByVal BasePnt As Point3d, _
    ByVal DbObjs As DBObjectCollection) As Boolean

        ' Returns False for a null or empty collection and for any exception while transforming;
        ' objects turned before the exception stay turned. Returns True when the objects were
        ' transformed, or when setting 0 needs no transform.
        Dim success As Boolean = False

        ' Nothing to rotate means False, which neither caller inspects.
        If Not DbObjs Is Nothing AndAlso DbObjs.Count > 0 Then
            Try
                Dim start As Boolean = True

                Dim Mtrx As Matrix3d = Nothing

                ' The setting picks the target frame: 0 keeps the WCS geometry as drawn, 1 aligns
                ' it with the UCS X direction, and 2 turns it against the current view twist.
                Select Case My.Settings.HMapSK_CoordinateSystemUse
                    Case 0 ' WCS
                        start = False

                    Case 1 ' UCS
                        ' User coordinate system
                        ' transforming stuff to global coordinate system
                        Mtrx = Matrix3d.Rotation(AcadDoc.Database.Ucsxdir.AngleOnPlane(New Plane), New Vector3d(0, 0, 1), BasePnt)
                        start = True

                    Case 2 ' Astra / View
                        ' VIEWTWIST is read as a radian angle, and the objects are turned by its
                        ' negative about the same base point.
                        Dim viewtwist As Double = CDbl(AcadApplication.GetSystemVariable("VIEWTWIST"))
                        Mtrx = Matrix3d.Rotation(-1 * viewtwist, New Vector3d(0, 0, 1), BasePnt)
                        start = True

                End Select

                ' Transformieren, falls noetig
                If start Then
                    ' Every object gets the same matrix, so the diagram keeps its shape and only
                    ' its orientation changes.
                    For Each Dbo As DBObject In DbObjs
                        ' The cast to Entity holds for everything the draw helpers collect, since
                        ' each of them appends lines, texts or polylines.
                        CType(Dbo, Entity).TransformBy(Mtrx)
                    Next
                End If

                success = True
            Catch ex As Exception
                success = False

            End Try
        End If

        Return success

    End Function
    ''' <summary>
    ''' Sets EEDs to all Diagram elements
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="DbObjs">objects to set</param>
    ''' <returns>True, if EED was placed without problems</returns>
    ''' <remarks></remarks>
    Private Shared Function setEEDs(ByVal TrAct As Transaction, _
    ByVal AcadDoc As Document, _
    ByVal DbObjs As DBObjectCollection, _
    ByVal EEDAppStr As String) As Boolean

        ' Tags each object with XData. The first item is the application name, and the second is
        ' the project info block reference's handle as hex, which is the value delDiag reads back
        ' as values(1).
        Dim success As Boolean = False

        Try
            ' Assigning XData needs the application name to be registered in the drawing and the
            ' objects to be open for write. Otherwise the assignment throws and False is returned,
            ' possibly after some objects were already tagged.
            Using ioResBuf As ResultBuffer = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppStr), _
                        New TypedValue(DxfCode.ExtendedDataHandle, Hex(HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value)))

                ' One buffer serves all objects and is disposed when the Using block ends.
                For Each Dbo As DBObject In DbObjs
                    Dbo.XData = ioResBuf
                Next
            End Using

            success = True
        Catch ex As Exception
            success = False

        End Try

        Return success

    End Function
    ''' <summary>
    ''' Sets EEDs to the Diagram element of type Entity
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <param name="Ent">Entity-object</param>
    ''' <returns>True, if EED was placed without problems</returns>
    ''' <remarks></remarks>
    Private Shared Function setEEDs(ByVal TrAct As Transaction, _
    ByVal AcadDoc As Document, _
    ByVal Ent As Entity, _
    ByVal EEDAppStr As String) As Boolean

        ' Same tagging as the collection overload, for a single entity such as a station marker.
        Dim success As Boolean = False

        Try
            Using ioResBuf As ResultBuffer = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppStr), _
                        New TypedValue(DxfCode.ExtendedDataHandle, Hex(HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value)))
                ' Fails, and returns False, under the same conditions as the collection overload.
                Ent.XData = ioResBuf
            End Using

            success = True
        Catch ex As Exception
            success = False

        End Try

        Return success

    End Function

    ''' <summary>
    ''' Delete only Objects, that are connected with the current project (via XData-recognition)
    ''' </summary>
    ''' <param name="TrAct">actual Transaction</param>
    ''' <param name="AcadDoc">actual AutoCAD-document</param>
    ''' <remarks></remarks>
    Private Shared Sub delDiag(ByVal TrAct As Transaction, _
    ByVal AcadDoc As Document, _
    ByVal EEDAppName As String)

        ' The current project's handle in hex is the key. Only objects whose XData under
        ' EEDAppName holds exactly this string are erased, so diagrams tagged for other projects
        ' in the same drawing are kept.
        Dim hexProjectInfoBlRefID As String = Hex(HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value)
        If hexProjectInfoBlRefID.Length > 0 Then
            ' The selection finds candidates by application name only, which can include objects
            ' of any project; the handle test below narrows them.
            Dim ssetattribute As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByEEDAppName(AcadDoc.Editor, EEDAppName, False, "", True)

            ' A null or empty selection means there is nothing to erase.
            If Not ssetattribute Is Nothing AndAlso ssetattribute.GetObjectIds.Length > 0 Then
                For Each SSobj As SelectedObject In ssetattribute
                    If SSobj.ObjectId.IsValid AndAlso Not SSobj.ObjectId.IsErased Then
                        Try
                            Dim dbo As DBObject = Nothing
                            ' Opened for write because a match is erased in place, within the
                            ' caller's transaction.
                            dbo = TrAct.GetObject(SSobj.ObjectId, OpenMode.ForWrite)

                            Dim values As TypedValue()
                            ' An object without XData for this name makes this line throw; the
                            ' error is reported and the loop moves on.
                            values = dbo.GetXDataForApplication(EEDAppName).AsArray

                            ' values(0) holds the application name and values(1) the handle, in
                            ' the order setEEDs writes them.
                            If values(1).Value.ToString = hexProjectInfoBlRefID Then dbo.Erase(True)

                        Catch ex As Exception
                            ' A failure on one object is reported, and cleanup continues with the
                            ' next.
                            TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage von Diagramm-Elementen (XD)", ex)
                        End Try
                    End If
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' Builds and refreshes the LW diagram, whose profile plots getLw values in degrees over the
    ''' alignment stations.
    ''' </summary>
    Public Class LWDiag

        ''' <summary>
        ''' zeichnet einzelne Linien in ein neues Zeichnungsfile
        ''' </summary>
        ''' <param name="TrAct">laufende Transaktion</param>
        ''' <param name="AcadDoc">laufendes AutoCAD-Dokument</param>
        ''' <param name="ModSp"></param>
        Public Shared Sub updateDiag(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord)

            ' Erasing first makes updateDiag repeatable: a second call replaces the diagram
            ' instead of stacking a copy. It runs even when the diagram is inactive, so clearing
            ' DiagLW_Active removes the diagram on the next update.
            delDiag(TrAct, AcadDoc, "ISHXHMapSK_LWDiag")

            ' When the flag is off, only the erase above takes effect.
            If HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_Active Then
                ' Parameters
                Dim Spur As SortedList(Of Double, HMapSkTools.AlignmentTools.cAlignment.AlignmentPnt) = HMapSkProject.HMapSkProjectCurrentShared.Spur

                ' Nothing is drawn unless the project has alignment points in Spur.
                If Not Spur Is Nothing AndAlso Spur.Count > 0 Then
                    Dim ofzg() As HMapSkProject.TFzg = HMapSkProject.HMapSkProjectCurrentShared.Fzg
                    ' At least one entry in Fzg is also required.
                    If Not ofzg Is Nothing AndAlso ofzg.GetUpperBound(0) >= 0 Then

                        Dim dbObjs As DBObjectCollection = New DBObjectCollection

                        ' Anchorpoint
                        Dim pnt0 As Point3d = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getDiagLWVerweisPos()

                        ' Diagramm-Bezugspunkt bzw. Objekt-BasisPunkt
                        Dim ya As Double = 0
                        Dim ye As Double = 0

                        ' ya and ye start at 0. Once getLwMinMaxUsed returns True they are passed
                        ' on as the radian y-range, which the helpers convert to degrees and widen
                        ' to the Fzg limit.
                        If HMapSkProject.HMapSkProjectCurrentShared.getLwMinMaxUsed(Spur, ya, ye) Then

                            ' The x extent of every part is the length of the current alignment.
                            Dim spurLength As Double = HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.Length
                            ' Parts are drawn in this order: axis, grid, labels, limit lines,
                            ' profile. Each result is merged into dbObjs so the whole diagram can
                            ' be rotated and tagged together.
                            If spurLength > 0 Then
                                ' Achslinie: create the Line
                                Dim DBObjsAchse As DBObjectCollection = drawAchsen(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LWDiag), spurLength, ya, ye)
                                ' An empty or failed part adds nothing, and the remaining parts
                                ' are still drawn.
                                If Not DBObjsAchse Is Nothing AndAlso DBObjsAchse.Count > 0 Then
                                    For Each Dbo As DBObject In DBObjsAchse
                                        dbObjs.Add(Dbo)
                                    Next
                                End If

                                ' create Lines for RasterInteruption
                                Dim DbObjsRaster As DBObjectCollection = drawRaster(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LWDiag), spurLength, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_GridX, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_GridY, ya, ye)
                                If Not DbObjsRaster Is Nothing AndAlso DbObjsRaster.Count > 0 Then
                                    For Each Dbo As DBObject In DbObjsRaster
                                        dbObjs.Add(Dbo)
                                    Next
                                End If

                                ' create DBTexts for RasterInteruption
                                Dim DbObjsText As DBObjectCollection = drawText(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LWDiag), spurLength, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_GridX, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_GridY, ya, ye)
                                If Not DbObjsText Is Nothing AndAlso DbObjsText.Count > 0 Then
                                    For Each Dbo As DBObject In DbObjsText
                                        dbObjs.Add(Dbo)
                                    Next
                                End If

                                ' create Lines for Max,Min
                                Dim DbObjsMinMaxLine As DBObjectCollection = drawMinMaxLines(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LWDiag), spurLength, -1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax(), HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax(), My.Settings.HMapSK_DiagLWMaxLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagLWMaxLayerColorIndex)
                                ' The limit lines sit at plus and minus getFzgLwMinMax(), used
                                ' directly as degrees, the same way drawAchsen compares it with
                                ' converted values.
                                If Not DbObjsMinMaxLine Is Nothing AndAlso DbObjsMinMaxLine.Count > 0 Then
                                    For Each Dbo As DBObject In DbObjsMinMaxLine
                                        dbObjs.Add(Dbo)
                                    Next
                                End If

                                ' create Lines for Profile
                                Dim DbObjsProfile As DBObjectCollection = drawProfileLine(TrAct, AcadDoc, ModSp, pnt0, spurLength)
                                ' After this last part, dbObjs is rotated about pnt0 and tagged
                                ' with ISHXHMapSK_LWDiag. Rotation must wait until all parts
                                ' exist, and the tag is what lets delDiag erase them on the next
                                ' update.
                                If Not DbObjsProfile Is Nothing AndAlso DbObjsProfile.Count > 0 Then
                                    For Each Dbo As DBObject In DbObjsProfile
                                        dbObjs.Add(Dbo)
                                    Next
                                End If

                                ' Rotate according to coordinate system
                                rotateObjsToCoordinateSystem(TrAct, AcadDoc, pnt0, dbObjs)

                                ' Set EEDs Objects
                                setEEDs(TrAct, AcadDoc, dbObjs, "ISHXHMapSK_LWDiag")
                            End If
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' draws Diagram as Polylines
        ''' </summary>
        ''' <param name="TrAct">actual Transaction</param>
        ''' <param name="AcadDoc">actual AutoCAD-document</param>
        ''' <param name="ModSp">ModelSpace</param>
        ''' <param name="Pnt0">Startpoint</param>
        ''' <param name="SpurLength">Length of Path</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function drawProfileLine(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord, _
            ByVal Pnt0 As Point3d, _
            ByVal SpurLength As Double) As DBObjectCollection

            ' Stays empty when the length is not positive, the layer is unusable, or Spur yields
            ' fewer than two vertices.
            Dim DbObjs As DBObjectCollection = New DBObjectCollection

            Try
                ' SpurLength serves only as this guard; the x positions come from AchseSegDist.
                If SpurLength > 0 Then
                    ' Profil-Linie

                    ' Profil-Layer anlegen
                    Dim layDiag As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_DiagLWLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagLWLayerColorIndex)
                    ' The profile polyline goes on its own LW layer, separate from the axis and
                    ' grid.
                    If layDiag.IsValid AndAlso layDiag.IsErased = False Then
                        Dim profPts As Point3dCollection = New Point3dCollection
                        Dim bulges As DoubleCollection = New DoubleCollection

                        ' Reads the same Spur that updateDiag has already checked for being
                        ' non-empty.
                        Dim spur As SortedList(Of Double, HMapSkTools.AlignmentTools.cAlignment.AlignmentPnt) = HMapSkProject.HMapSkProjectCurrentShared.Spur
                        ' Runs to Count - 2, one vertex fewer than the alignment has points; Spur
                        ' must hold three or more points to yield a polyline.
                        For i As Integer = 0 To spur.Count - 2 'einer weniger als in der Trasse enthalten

                            ' Vertices are spaced AchseSegDist apart in x from the anchor.
                            ' Example: AchseSegDist 0.5 and i = 4 give an x offset of 2.0.
                            Dim diagX As Double = Pnt0.X + HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist * i
                            ' getLw(i) is converted from radians to degrees, matching the y axis;
                            ' 0.05 rad gives a y offset of about 2.86.
                            Dim diagY As Double = Pnt0.Y + HMapSkProject.HMapSkProjectCurrentShared.getLw(i) * 180 / System.Math.PI

                            'punktverbindung
                            profPts.Add(New Point3d(diagX, diagY, 0))

                            ' A zero bulge for each vertex keeps every segment straight.
                            bulges.Add(0.0) 'fuer Polylinie
                        Next

                        ' A polyline needs at least two vertices.
                        If profPts.Count > 1 Then
                            ' An open, simple, zero-width polyline. Its vertices are already
                            ' absolute because the anchor was added above.
                            Dim tmpPoly2d As Polyline2d = New Polyline2d(Poly2dType.SimplePoly, profPts, 0, False, 0, 0, bulges)
                            tmpPoly2d.LayerId = layDiag
                            ModSp.AppendEntity(tmpPoly2d)
                            TrAct.AddNewlyCreatedDBObject(tmpPoly2d, True)
                            DbObjs.Add(tmpPoly2d)
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden '" + My.Settings.HMapSK_DiagLWLayerName + "'")
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Achslinien konnten nicht erstellt werden", ex)
            End Try

            Return DbObjs

        End Function

        ''' <summary>
        ''' Draws Marker
        ''' </summary>
        ''' <param name="TrAct">active Transaction</param>
        ''' <param name="AcadDoc">active AutoCAD Document</param>
        ''' <param name="ModSp">ModelSpace</param>
        ''' <param name="StationM">distance[m] , defines the stationplace of marker</param>
        ''' <param name="DestLayID">Id of Layer, where marker will be put</param>
        ''' <remarks></remarks>
        Public Shared Sub drawStationPointer(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord, _
            ByVal StationM As Double, _
            ByVal DestLayID As ObjectId)

            ' Draws nothing while the LW diagram is inactive.
            If HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_Active Then
                ' Uses the same anchor as updateDiag, so the marker lands in the unrotated diagram
                ' coordinates.
                Dim diagStartPnt As Point3d = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getDiagLWVerweisPos()
                ' The marker is vertical at StationM and spans the symmetric limit band from
                ' -getFzgLwMinMax() to +getFzgLwMinMax(), matching the limit lines.
                Dim ptMinYAchsdist As Point3d = New Point3d((diagStartPnt.X + StationM), diagStartPnt.Y + (-1 * HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax()), 0)
                Dim ptMaxYAchsdist As Point3d = New Point3d((diagStartPnt.X + StationM), diagStartPnt.Y + HMapSkProject.HMapSkProjectCurrentShared.getFzgLwMinMax(), 0)

                Dim ptDiagLengthAchse As Line = New Line(ptMinYAchsdist, ptMaxYAchsdist)
                ' Database defaults are applied first, so the explicit colour and layer set below
                ' take precedence.
                ptDiagLengthAchse.SetDatabaseDefaults()
                ' Colour index 8 is set on the entity itself and overrides the colour of
                ' DestLayID.
                ptDiagLengthAchse.ColorIndex = 8 'grey
                ptDiagLengthAchse.LayerId = DestLayID
                ModSp.AppendEntity(ptDiagLengthAchse)
                TrAct.AddNewlyCreatedDBObject(ptDiagLengthAchse, True)
                ' Tagged under ISHXHMapSK_QD2 instead of the diagram's application name, so the
                ' delDiag call in updateDiag does not erase it.
                setEEDs(TrAct, AcadDoc, ptDiagLengthAchse, "ISHXHMapSK_QD2")
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Builds and refreshes the LZ diagram, whose profile points come ready-made from
    ''' getLzProfilePoints and whose y axis starts at 0.
    ''' </summary>
    Public Class LZDiag

        ''' <summary>
        ''' zeichnet einzelne Linien in ein neues Zeichnungsfile
        ''' </summary>
        ''' <param name="TrAct">laufende Transaktion</param>
        ''' <param name="AcadDoc">laufendes AutoCAD-Dokument</param>
        ''' <param name="ModSp"></param>
        Public Shared Sub updateDiag(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord)

            ' Erasing first makes updates repeatable, and removes the diagram even when
            ' DiagLZ_Active is off.
            delDiag(TrAct, AcadDoc, "ISHXHMapSK_LZDiag")

            ' When the flag is off, only the erase above takes effect.
            If HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_Active Then
                ' Parameters
                Dim Spur As SortedList(Of Double, HMapSkTools.AlignmentTools.cAlignment.AlignmentPnt) = HMapSkProject.HMapSkProjectCurrentShared.Spur

                ' Nothing is drawn without alignment points in Spur and at least one entry in Fzg.
                If Not Spur Is Nothing AndAlso Spur.Count > 0 Then
                    Dim ofzg() As HMapSkProject.TFzg = HMapSkProject.HMapSkProjectCurrentShared.Fzg
                    If Not ofzg Is Nothing AndAlso ofzg.GetUpperBound(0) >= 0 Then

                        Dim dbObjs As DBObjectCollection = New DBObjectCollection

                        ' Anchorpoint
                        Dim pnt0 As Point3d = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getDiagLZVerweisPos()

                        ' Diagramm-Bezugspunkt bzw. Objekt-BasisPunkt
                        Dim gsp As Double = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getSpeedMS()
                        ' ye starts at 0 and, after getLzProfilePoints, serves as the top of the y
                        ' range; the bottom is fixed at 0 for every LZ helper.
                        Dim ye As Double = 0
                        ' The profile points are obtained relative to pnt0 before any drawing, and
                        ' are handed unchanged to DrawProfileLine.
                        Dim ProfilePoints As Point3dCollection = HMapSkProject.HMapSkProjectCurrentShared.getLzProfilePoints(pnt0, ye)

                        ' Raster/SkriptLinien
                        Dim spurLength As Double = HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.Length
                        ' Unlike LWDiag, a non-positive alignment length is reported to the user.
                        If spurLength > 0 Then
                            ' Achslinie: create the Line
                            Dim DBObjsAchse As DBObjectCollection = drawAchsen(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LZDiag), spurLength, 0, ye)
                            ' Parts are merged in the same order as in LWDiag, so the whole
                            ' diagram is rotated and tagged as one group.
                            If Not DBObjsAchse Is Nothing AndAlso DBObjsAchse.Count > 0 Then
                                For Each Dbo As DBObject In DBObjsAchse
                                    dbObjs.Add(Dbo)
                                Next
                            End If

                            ' create Lines for RasterInteruption
                            Dim DbObjsRaster As DBObjectCollection = drawRaster(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LZDiag), spurLength, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_GridX, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_GridY, 0, ye)
                            If Not DbObjsRaster Is Nothing AndAlso DbObjsRaster.Count > 0 Then
                                For Each Dbo As DBObject In DbObjsRaster
                                    dbObjs.Add(Dbo)
                                Next
                            End If

                            ' create DBTexts for RasterInteruption
                            Dim DbObjsText As DBObjectCollection = drawText(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LZDiag), spurLength, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_GridX, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_GridY, 0, ye)
                            If Not DbObjsText Is Nothing AndAlso DbObjsText.Count > 0 Then
                                For Each Dbo As DBObject In DbObjsText
                                    dbObjs.Add(Dbo)
                                Next
                            End If

                            ' create Lines for Max,Min
                            Dim DbObjsMinMaxLine As DBObjectCollection = drawMinMaxLines(TrAct, AcadDoc, ModSp, pnt0, GetType(HMapSKDiag.LZDiag), spurLength, 0, HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax(), My.Settings.HMapSK_DiagLZMaxLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagLZMaxLayerColorIndex)
                            ' The lower value passed was 0, so drawMinMaxLines skipped it and only
                            ' the upper limit line at getFzgLzMinMax() was drawn.
                            If Not DbObjsMinMaxLine Is Nothing AndAlso DbObjsMinMaxLine.Count > 0 Then
                                For Each Dbo As DBObject In DbObjsMinMaxLine
                                    dbObjs.Add(Dbo)
                                Next
                            End If

                            ' create Lines for Profile
                            Dim DbObjsProfile As DBObjectCollection = DrawProfileLine(TrAct, AcadDoc, ModSp, ProfilePoints)
                            ' The profile comes from the precomputed points, not from Spur. It is
                            ' then rotated about pnt0 and tagged with ISHXHMapSK_LZDiag for the
                            ' next delDiag.
                            If Not DbObjsProfile Is Nothing AndAlso DbObjsProfile.Count > 0 Then
                                For Each Dbo As DBObject In DbObjsProfile
                                    dbObjs.Add(Dbo)
                                Next
                            End If

                            ' Rotate according to coordinate system
                            rotateObjsToCoordinateSystem(TrAct, AcadDoc, pnt0, dbObjs)

                            ' Set EEDs Objects
                            setEEDs(TrAct, AcadDoc, dbObjs, "ISHXHMapSK_LZDiag")
                        Else
                            ' Reached only when the alignment length is not positive.
                            TORTERIOMessaging.MessageAdd2("Lenkzeitdiagramm kann nicht berechnet werden")
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' draws Diagram as Polylines
        ''' </summary>
        ''' <param name="TrAct">actual Transaction</param>
        ''' <param name="AcadDoc">actual AutoCAD-document</param>
        ''' <param name="ModSp">ModelSpace</param>
        ''' <param name="ProfilePoints">Profilpoints</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function DrawProfileLine(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord, _
            ByVal ProfilePoints As Point3dCollection) As DBObjectCollection

            ' Turns the given points into one open, straight-segment Polyline2d. Fewer than two
            ' points are reported and give an empty result.
            Dim DbObjs As DBObjectCollection = New DBObjectCollection

            Try
                ' Null or single-point input cannot form a polyline.
                If Not ProfilePoints Is Nothing AndAlso ProfilePoints.Count > 1 Then

                    ' Profil-Layer anlegen
                    Dim layDiag As ObjectId = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_DiagLZLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_DiagLZLayerColorIndex)
                    ' An unusable layer id leaves the result empty without a message.
                    If layDiag.IsValid AndAlso layDiag.IsErased = False Then

                        Dim bulges As DoubleCollection = New DoubleCollection
                        ' One zero bulge per vertex keeps the bulge list as long as the vertex
                        ' list, with every segment straight.
                        For i As Integer = 0 To ProfilePoints.Count - 1
                            bulges.Add(0.0)
                        Next

                        'UrPoly: Diagramm-Line creation
                        Dim tmpPoly2d As New Polyline2d(Poly2dType.SimplePoly, ProfilePoints, 0, False, 0, 0, bulges)
                        tmpPoly2d.LayerId = layDiag
                        ModSp.AppendEntity(tmpPoly2d)
                        TrAct.AddNewlyCreatedDBObject(tmpPoly2d, True)
                        DbObjs.Add(tmpPoly2d)
                    End If
                Else
                    ' Reported here because an empty profile would otherwise leave the diagram
                    ' without its curve and without any message.
                    TORTERIOMessaging.MessageAdd2("Fehler bei Diagrammlinienerstellung (keine Punkte)")
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Diagrammlinienerstellung", ex)
            End Try

            Return DbObjs

        End Function

        ''' <summary>
        ''' Draws Marker
        ''' </summary>
        ''' <param name="TrAct">active Transaction</param>
        ''' <param name="AcadDoc">active AutoCAD Document</param>
        ''' <param name="ModSp">ModelSpace</param>
        ''' <param name="StationM">distance[m] , defines the stationplace of marker</param>
        ''' <param name="DestLayID">Id of Layer, where marker will be put</param>
        ''' <remarks></remarks>
        Public Shared Sub drawStationPointer(ByVal TrAct As Transaction, _
            ByVal AcadDoc As Document, _
            ByVal ModSp As BlockTableRecord, _
            ByVal StationM As Double, _
            ByVal DestLayID As ObjectId)

            ' Draws nothing while the LZ diagram is inactive.
            If HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_Active Then
                Dim diagStartPnt As Point3d = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getDiagLZVerweisPos()
                ' The LZ marker starts on the axis, because this diagram has no negative half.
                Dim ptMinYAchsdist As Point3d = New Point3d((diagStartPnt.X + StationM), diagStartPnt.Y, 0)
                ' It ends at getFzgLzMinMax(), the height of the upper limit line.
                Dim ptMaxYAchsdist As Point3d = New Point3d((diagStartPnt.X + StationM), diagStartPnt.Y + HMapSkProject.HMapSkProjectCurrentShared.getFzgLzMinMax(), 0)

                Dim ptDiagLengthAchse As Line = New Line(ptMinYAchsdist, ptMaxYAchsdist)
                ' Defaults first, so the colour and layer set below take precedence.
                ptDiagLengthAchse.SetDatabaseDefaults()
                ptDiagLengthAchse.ColorIndex = 8 'grey
                ptDiagLengthAchse.LayerId = DestLayID
                ModSp.AppendEntity(ptDiagLengthAchse)
                TrAct.AddNewlyCreatedDBObject(ptDiagLengthAchse, True)

                ' Same ISHXHMapSK_QD2 tag as the LW marker, so updateDiag's delDiag leaves it in
                ' place.
                setEEDs(TrAct, AcadDoc, ptDiagLengthAchse, "ISHXHMapSK_QD2")

            End If

        End Sub

    End Class

End Class
