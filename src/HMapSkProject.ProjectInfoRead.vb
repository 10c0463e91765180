' Copies one attribute of the project-info block into the matching ProjectGlobalInfo field, chosen
' by the attribute's tag, and reports whether the stored value differed. Text tags are stored
' verbatim. Numeric tags are parsed with Val after commas become dots. Unit and yes/no tags are
' taken from the first letter. The four reference tags store the attribute's text position,
' subject to a distance tolerance. Each call handles a single attribute, so reading a whole block
' needs one call per attribute, with the returned flags combined by the caller.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.HMapSkNET.HMapSkDatenLeser.AchsElementReader
Imports TORTERIO.HMapSkNET.HMapSkDatenLeser
Imports TORTERIO.HMapSkNET.TORTERIOAcTools2.Blocks
Imports TORTERIOAcTools2.Layout

Partial Public Class HMapSkProject

#Region "Dokumenteneigenschaften"
   Partial Public Class ProjectGlobalInfo

            ''' <summary>
            ''' Lesen der Information aus dem Projektinfo-Block
            ''' </summary>
            ''' <returns>true wenn geändert</returns>
            Private Function getValuesFromProjInfoBlock(ByVal AttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference) As Boolean
                ' Starts False, so an unrecognised tag, or a value equal to the stored one, makes
                ' the function return False and leaves every field untouched.
                Dim hasChanged As Boolean = False
                Dim tag As String = AttRef.Tag
                ' AttributeReference derives from DBText, so the cast always succeeds, and
                ' TextString yields the attribute's displayed value.
                Dim str As String = CType(AttRef, DBText).TextString
                ' The position is computed for every tag, but only the four reference cases below
                ' use it.
                Dim pt As Point3d = TORTERIOAcTools2.Text.getTextPositionPoint(AttRef)

                ' The tag is upper-cased before matching, so "Projekt" and "PROJEKT" both match.
                ' The BlockAttName_ constants can only match if they are themselves upper-case.
                Select Case tag.ToUpper
                    Case "PROJEKT"
                        If Not pProjName = str Then
                            pProjName = str
                            hasChanged = True
                        End If
                    Case "PROJEKT2"
                        If Not pProjName2 = str Then
                            pProjName2 = str
                            hasChanged = True
                        End If
                    Case "VERSION"
                        If Not pVersion = str Then
                            pVersion = str
                            hasChanged = True
                        End If
                    Case "DATUM"
                        If Not pDate = str Then
                            pDate = str
                            hasChanged = True
                        End If
                    Case "ERSTELLER"
                        If Not pUser = str Then
                            pUser = str
                            hasChanged = True
                        End If
                    Case "ACHSE_SEGDIST"
                        ' Val only accepts a dot as the decimal separator and stops at the first
                        ' character it cannot read, so the comma is replaced first. For example,
                        ' "12,5 m" becomes 12.5, while text starting with a letter becomes 0 and
                        ' overwrites a nonzero stored value.
                        If Not pAchseSegDist = Val(Replace(str, ",", ".")) Then
                            pAchseSegDist = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "FZG_SPEED"
                        If Not pFzgSpeed = Val(Replace(str, ",", ".")) Then
                            pFzgSpeed = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "FZG_SPEEDUNIT"
                        ' Any text starting with K, such as "km/h", gives 0. Anything else,
                        ' including an empty string, gives 1. IIf returns Object, which is
                        ' converted to Short here.
                        Dim tmp As Short = IIf(str.ToUpper.StartsWith("K"), 0, 1)
                        If Not pFzgSpeedUnits = tmp Then
                            pFzgSpeedUnits = tmp
                            hasChanged = True
                        End If
                    Case "ZUGPKT_FZGNR"
                        ' Int rounds down before CInt. For example, "3,7" gives 3 and "-1,5" gives
                        ' -2, so fractional input never reaches the integer field.
                        If Not pZugPktFzgNr = CInt(Int(Val(Replace(str, ",", ".")))) Then
                            pZugPktFzgNr = Int(Val(Replace(str, ",", ".")))
                            hasChanged = True
                        End If
                    Case "ZUGPKT_LAENGE"
                        If Not pZugPktLaenge = Val(Replace(str, ",", ".")) Then
                            pZugPktLaenge = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "ZUGPKT_BREITE"
                        If Not pZugPktBreite = Val(Replace(str, ",", ".")) Then
                            pZugPktBreite = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLW_GRIDX"
                        If Not pDiagLW_GridX = Val(Replace(str, ",", ".")) Then
                            pDiagLW_GridX = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLW_GRIDY"
                        If Not pDiagLW_GridY = Val(Replace(str, ",", ".")) Then
                            pDiagLW_GridY = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLW_TEXTSIZE"
                        If Not pDiagLW_TextSize = Val(Replace(str, ",", ".")) Then
                            pDiagLW_TextSize = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLW_ACTIVE"
                        ' The flag is true unless the trimmed text starts with N. So "Nein" or "
                        ' n" switch it off, while "Ja", an empty string or any other word switch
                        ' it on.
                        If Not pDiagLW_Active = Not (str.Trim.ToUpper.StartsWith("N")) Then
                            pDiagLW_Active = Not (str.Trim.ToUpper.StartsWith("N"))
                            hasChanged = True
                        End If

                    Case "DIAGLZ_GRIDX"
                        If Not pDiagLZ_GridX = Val(Replace(str, ",", ".")) Then
                            pDiagLZ_GridX = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLZ_GRIDY"
                        If Not pDiagLZ_GridY = Val(Replace(str, ",", ".")) Then
                            pDiagLZ_GridY = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLZ_TEXTSIZE"
                        If Not pDiagLZ_TextSize = Val(Replace(str, ",", ".")) Then
                            pDiagLZ_TextSize = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLZ_ACTIVE"
                        ' Uses the same rule as DIAGLW_ACTIVE: only text starting with N, after
                        ' trimming, makes the flag false.
                        If Not pDiagLZ_Active = Not (str.Trim.ToUpper.StartsWith("N")) Then
                            pDiagLZ_Active = Not (str.Trim.ToUpper.StartsWith("N"))
                            hasChanged = True
                        End If
                    Case "DIAGLZ_GLAETTDIST"
                        If Not pDiagLZ_GlaettDist = Val(Replace(str, ",", ".")) Then
                            pDiagLZ_GlaettDist = Val(Replace(str, ",", "."))
                            hasChanged = True
                        End If
                    Case "DIAGLZ_GLAETTDISTUNITS"
                        ' Text starting with M gives 0, and everything else, including an empty
                        ' string, gives 1. This mirrors the K rule used for the speed unit.
                        Dim tmp As Short = IIf(str.ToUpper.StartsWith("M"), 0, 1)
                        If Not pDiagLZ_GlaettDistUnits = tmp Then
                            pDiagLZ_GlaettDistUnits = tmp
                            hasChanged = True
                        End If
                    Case BlockAttName_AchseVerweis
                        ' Positions are compared by distance rather than equality. A shift of up
                        ' to VerweisPosTolerance is therefore not reported as a change, and the
                        ' previously stored point is kept.
                        If pAchseVerweisPos.DistanceTo(pt) > VerweisPosTolerance Then
                            pAchseVerweisPos = pt
                            hasChanged = True
                        End If
                    Case BlockAttName_FzgVerweis
                        ' Uses the same tolerance rule as the axis reference. A point moved by
                        ' more than VerweisPosTolerance replaces the stored vehicle reference
                        ' position.
                        If pFzg1VerweisPos.DistanceTo(pt) > VerweisPosTolerance Then
                            pFzg1VerweisPos = pt
                            hasChanged = True
                        End If
                    Case BlockAttName_DiagLwVerweis
                        If pDiagLWVerweisPos.DistanceTo(pt) > VerweisPosTolerance Then
                            pDiagLWVerweisPos = pt
                            hasChanged = True
                        End If
                    Case BlockAttName_DiagLzVerweis
                        If pDiagLZVerweisPos.DistanceTo(pt) > VerweisPosTolerance Then
                            pDiagLZVerweisPos = pt
                            hasChanged = True
                        End If
                    Case "FZG_SKNAMES"
                        ' The whole string is compared and stored verbatim, with no trimming or
                        ' case folding, so a change only in letter case still counts as changed.
                        If Not pFzgPointsToDrawCurves = str Then
                            pFzgPointsToDrawCurves = str
                            hasChanged = True
                        End If
                End Select
                ' Returns True only when the tag matched a case and that field was overwritten by
                ' this call.
                Return hasChanged
            End Function
        End Class
#End Region
End Class
