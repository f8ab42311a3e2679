' Builds and tunes the flange data of each plate in an Inventor sheet-metal part, working on the
' shared PlateItems list indexed by plate number. Initialize chains a plate's face edges into
' flange items, records each item's neighbour face, angle and tag, and maps the plate/neighbour
' tag pair to a flange angle that AdjustFlangeAngleAndLength turns into a length through
' GetFlangeLength. HorizontalFlanges later revisits eligible flanges, and
' AttemptSetFlangeHorizontal measures a correction with temporary bodies and coordinate systems,
' deletes them, and stores the corrected angle through AdjustFlangeAngleAndLength again. Once
' flange features exist, UpdateFaceAndEdge refreshes the faces and edges of each flange, which the
' corner code reads.
Imports Inventor

Public Class ManageFlangeItems

    ''' <summary>
    ''' Depth-first walk that moves PrimEdge from AllEdges into ParallelEdges, then recurses into
    ''' each edge at either vertex that is still in AllEdges and meets PrimEdge at an angle rounding
    ''' to 0 degrees. Removing the edge before recursing stops the walk from revisiting it and
    ''' looping forever. Edges at any other angle stay in AllEdges for a later chain.
    ''' </summary>
    Public Shared Sub LoopThroughParallelEdges(ByVal PrimEdge As Edge, ByRef ParallelEdges As List(Of Edge), ByRef AllEdges As List(Of Edge))
        ParallelEdges.Add(PrimEdge)
        AllEdges.Remove(PrimEdge)

        For Each oEdge As Edge In PrimEdge.StartVertex.Edges
            If AllEdges.Contains(oEdge) Then
                ' GetAngle returns radians; converting to degrees and rounding to three decimals
                ' makes tiny numeric noise count as parallel, e.g. 0.0004 degrees rounds to 0.
                Dim dblAngle As Double = Math.Round(oApp.MeasureTools.GetAngle(PrimEdge, oEdge) * 180 / Math.PI, 3)
                If dblAngle = 0 Then
                    LoopThroughParallelEdges(oEdge, ParallelEdges, AllEdges)
                End If
            End If
        Next
        For Each oEdge As Edge In PrimEdge.StopVertex.Edges
            If AllEdges.Contains(oEdge) Then
                Dim dblAngle As Double = Math.Round(oApp.MeasureTools.GetAngle(PrimEdge, oEdge) * 180 / Math.PI, 3)
                If dblAngle = 0 Then
                    LoopThroughParallelEdges(oEdge, ParallelEdges, AllEdges)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flange items get indexes 0 to n-1 in the order their chains are found, and IDs of the form
    ''' PlateNR:x, e.g. "2:0" and "2:1" for plate 2.
    ''' </summary>
    Public Shared Sub Initialize(ByVal PlateNR As Integer)

        Dim oPlateItem As PlateItem = PlateItems(PlateNR)
        Dim EdgeCollection As New List(Of Edge)
        Dim tempEdges As New List(Of Edge)

        Dim dblAngle As Double = 0
        For Each oedge As Edge In oPlateItem.GetDerivedFace.Edges
            EdgeCollection.Add(oedge)
        Next

        'First, collect edges in flangeItems
        Dim x As Integer = 0
        ' Each pass seeds a chain with the first unused edge. The walk removes the whole chain
        ' from EdgeCollection, so the loop ends once every edge of the derived face belongs to
        ' exactly one flange item.
        While EdgeCollection.Count > 0
            Dim oEdge As Edge = EdgeCollection(0)
            LoopThroughParallelEdges(oEdge, tempEdges, EdgeCollection)
            oPlateItem.AddFlangeItem()
            oPlateItem.GetFlangeItems(x).SetID(PlateNR & ":" & x)
            ' ToList hands the item its own list, which is needed because tempEdges is cleared and
            ' reused on the next pass.
            oPlateItem.GetFlangeItems(x).SetDerivedEdges(tempEdges.ToList)
            ' Only the seed edge's Tag attribute decides the joined flag; the other edges in the
            ' chain are not checked.
            If GetAttribute(oEdge.AttributeSets, "Tag").Contains("join") Then
                oPlateItem.GetFlangeItems(x).SetTaggedAsJoined(True)
            End If
            tempEdges.Clear()
            x += 1
        End While

        'then determine Neighbourface and angle
        Dim oFlangeItems As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        For i As Integer = 0 To oFlangeItems.Count - 1

            tempEdges = oFlangeItems(i).GetDerivedEdges
            Dim oEdge1 As Edge = tempEdges(0)
            Dim TagKeyWord As String = ""
            ' The neighbour is a face on the item's first edge other than the plate face; if more
            ' than one qualifies, the last one visited sets the face, angle and tag.
            For Each oface As Face In oEdge1.Faces
                If Not oface Is oPlateItem.GetDerivedFace Then
                    oFlangeItems(i).SetNeighbourFace(oface)
                    dblAngle = CalculateAngle(oPlateItem.GetDerivedFace, oface)
                    ' A zero result is stored as 180, so the tag cases and
                    ' AdjustFlangeAngleAndLength below receive 180 instead of 0.
                    If dblAngle = 0 Then
                        dblAngle = 180
                    End If
                    oFlangeItems(i).SetNeighbourAngle(Math.Round(dblAngle, 2))
                    TagKeyWord = FindKeyWord(GetAttribute(oface.AttributeSets, "Tag"))
                End If
            Next

            ' A flange whose first edge has no other face keeps an empty tag and stays flat.
            oFlangeItems(i).SetTag(TagKeyWord)

        Next

        'Then adjust flangeAngle
        For j As Integer = 0 To oFlangeItems.Count - 1

            dblAngle = oFlangeItems(j).GetNeighbourAngle
            Dim tag As String = oFlangeItems(j).GetTag()
            ' Replaces the current selection with the neighbour face and the plate face.
            osel.Clear()
            osel.Select(oFlangeItems(j).GetNeighbourFace)
            osel.Select(oPlateItem.GetDerivedFace)
            Dim PlateItemTag As String = FindKeyWord(GetAttribute(oPlateItem.GetDerivedFace.AttributeSets, "Tag"))
            ' Stripping "slot" lets slotted faces share the plain cases, e.g. plate tag "topslot"
            ' with flange tag "flat" gives the key "top/flat".
            tag = tag.Replace("slot", "")
            PlateItemTag = PlateItemTag.Replace("slot", "")
            Dim combinedKey As String = PlateItemTag & "/" & tag
            ' Zero results leave the flange unbent. Same-kind pairs and none/none halve the
            ' neighbour angle a as 180 - a/2, e.g. 120 gives 120 and 90 gives 135, and may later
            ' be horizontalized. Mixed pairs mirror a across 180 as 360 - a, e.g. 200 gives 160. A
            ' key matching no case, such as one that starts with "entry", keeps the neighbour
            ' angle unchanged.
            Select Case combinedKey

                Case "top/none"
                    dblAngle = 0 'do nothing
                Case "top/flat"
                    dblAngle = 0 'do nothing
                Case "top/top"
                    dblAngle = 180 - dblAngle / 2
                    oFlangeItems(j).SetAllowHorizontalize(True)
                Case "top/entry"
                    dblAngle = 180 - (dblAngle - 180)
                Case "top/open"
                    dblAngle = 0 'do nothing
                Case "flat/none"
                    dblAngle = 0 'do nothing
                Case "flat/flat"
                    dblAngle = 180 - dblAngle / 2 'opgang rechtdoor
                    oFlangeItems(j).SetAllowHorizontalize(True)
                Case "flat/top"
                    dblAngle = 180 - (dblAngle - 180)
                Case "flat/entry"
                    dblAngle = 180 - (dblAngle - 180)
                Case "flat/open"
                    dblAngle = 0 'do nothing
                Case "none/none"
                    dblAngle = 180 - dblAngle / 2
                    oFlangeItems(j).SetAllowHorizontalize(True)
                Case "none/flat"
                    dblAngle = 180 - (dblAngle - 180)
                Case "none/top"
                    dblAngle = 180 - (dblAngle - 180)
                Case "none/entry"
                    dblAngle = 180 - (dblAngle - 180)
                Case "none/open"
                    dblAngle = 0 'do nothing
            End Select

            ' Stores both the chosen angle and its derived length on item j.
            AdjustFlangeAngleAndLength(j, dblAngle, PlateNR)

        Next

    End Sub

    ''' <summary>
    ''' Computes two candidate lengths: one for the flange angle and one for the angle left toward
    ''' the neighbour, 360 minus the neighbour angle minus the flange angle. With a neighbour of 180
    ''' or more the shorter one is kept; otherwise the longer. Example: a neighbour of 90 with a
    ''' flange of 135 leaves 135 for the second candidate, so both lengths are equal.
    ''' </summary>
    Public Shared Sub AdjustFlangeAngleAndLength(i As Integer, dblAngle As Double, PlateNR As Integer)

        Dim oFlangeItems As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        Dim dblLength As Double = Math.Round(GetFlangeLength(dblAngle), 2)
        ' A neighbour of 200 with a flange of 160 leaves 0 degrees here, which GetFlangeLength
        ' handles through its infinity fallback.
        Dim FlangeLengthNeighbour As Double = Math.Round(GetFlangeLength(360 - oFlangeItems(i).GetNeighbourAngle - dblAngle), 2)

        'determine which has the longest length
        If oFlangeItems(i).GetNeighbourAngle >= 180 Then
            If FlangeLengthNeighbour < dblLength Then
                dblLength = FlangeLengthNeighbour
            End If
        Else
            If FlangeLengthNeighbour > dblLength Then
                dblLength = FlangeLengthNeighbour
            End If
        End If

        If PlateItems(PlateNR).GetFaceTag.Contains("flat") Then
            DoeMoeilijkeDingen()
        End If

        ' The stored length is always the one derived from dblAngle, and the same dblAngle is
        ' stored as the flange angle.
        oFlangeItems(i).SetFlangeLength(dblLength)
        oFlangeItems(i).SetFlangeAngle(dblAngle)

    End Sub

    Public Shared Sub DoeMoeilijkeDingen()

    End Sub


    ''' <summary>
    ''' Starts from GetFlensbreedte (w) divided by the sine of the angle. For angles strictly
    ''' between 0 and 90 it also subtracts the thickness over the tangent. Example: at 30 degrees
    ''' the result is 2w minus about 1.732 times the thickness; at 90 it is w. Angles between 180
    ''' and 360 have a negative sine, and that negative result is returned unchanged.
    ''' </summary>
    Public Shared Function GetFlangeLength(dblAngle As Double) As Double
        Dim dblLength As Double = Globals.ThicknessTable.GetFlensbreedte
        dblLength = dblLength / Math.Sin(dblAngle * Math.PI / 180)
        If dblAngle > 0 And dblAngle < 90 Then
            dblLength = dblLength - dblThickness / Math.Tan(dblAngle * Math.PI / 180)
        End If

        ' At exactly 0 degrees the sine is 0, so a non-zero width gives infinity and falls back to
        ' w. At 180 degrees the sine is only about 1e-16, so the huge finite result is capped at
        ' 10 instead.
        If Double.IsInfinity(dblLength) Then
            dblLength = Globals.ThicknessTable.GetFlensbreedte
        ElseIf dblLength > 10 Then
            dblLength = 10
        End If
        Return Math.Round(dblLength, 2)
    End Function

    ''' <summary>
    ''' Visits every flange of every plate. Joined flanges, flanges without horizontalize permission
    ''' and flanges with angle 0 are skipped. The rest are only tried when their base edge's angle
    ''' to the document's third work plane rounds to 0 degrees.
    ''' </summary>
    Public Shared Sub HorizontalFlanges()
        For i As Integer = 0 To PlateItems.Count - 1
            Dim oFlangeItems As List(Of FlangeItem) = PlateItems(i).GetFlangeItems
            For f As Integer = 0 To oFlangeItems.Count - 1
                If oFlangeItems(f).IsTaggedAsJoined Then
                    Continue For
                ElseIf oFlangeItems(f).GetAllowHorizontalize = False Then
                    Continue For
                End If
                Dim dblAngle As Double = oFlangeItems(f).GetFlangeAngle
                If dblAngle = 0 Then
                    Continue For
                End If
                Dim BaseEdge As Edge = oFlangeItems(f).GetBaseEdge
                Dim MeasureTools As MeasureTools = oApp.MeasureTools
                Dim Angle As Double = Math.Round(MeasureTools.GetAngle(BaseEdge, oDoc.ComponentDefinition.WorkPlanes(3)) * 180 / Math.PI, 2)
                If Angle = 0 Then
                    AttemptSetFlangeHorizontal(f, dblAngle, BaseEdge, i)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds two thin blocks the length of the target edge. One is placed on the edge and the
    ''' adjacent flange side and then rotated by dblAngle about the edge. The other is laid in a
    ''' plane through the edge and a point offset from the base face. The angles between their faces
    ''' give a correction that is added to or subtracted from dblAngle. Every temporary feature,
    ''' work point and coordinate system is deleted before the result is used.
    ''' </summary>
    Public Shared Sub AttemptSetFlangeHorizontal(ByVal i As Integer, dblAngle As Double, TargetEdge As Edge, PlateNR As Integer)
        Dim oFlangeItems As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        Dim dblOriginalAngle As Double = 0
        Dim TestAngleOne As Double = 0
        Dim TestAngleTwo As Double = 0
        Dim EdgeLength As Double

        Dim oTransientBrep As TransientBRep = oApp.TransientBRep
        Dim oTransGeo As TransientGeometry = oApp.TransientGeometry
        ''create bodies for calculation

        EdgeLength = TargetEdge.StartVertex.Point.DistanceTo(TargetEdge.StopVertex.Point)
        Dim BasePoint As Point = oTransGeo.CreatePoint(0, 0, 0)
        ' The block runs from the origin to (EdgeLength, -10, 0.0001), so it lies along local X,
        ' reaches 10 into negative Y and is nearly flat in Z.
        Dim OffPoint As Point = oTransGeo.CreatePoint(EdgeLength, -10, 0.0001)
        Dim box As Box = oTransGeo.CreateBox
        box.Extend(BasePoint)
        box.Extend(OffPoint)
        Dim oBody1 As SurfaceBody = oTransientBrep.CreateSolidBlock(box)
        Dim oBody2 As SurfaceBody = oTransientBrep.CreateSolidBlock(box)

        'create workPoints
        Dim OWP1 As WorkPoint = oDoc.ComponentDefinition.WorkPoints.AddByPoint(TargetEdge.StartVertex, False)
        Dim OWP2 As WorkPoint = oDoc.ComponentDefinition.WorkPoints.AddByPoint(TargetEdge.StopVertex, False)
        Dim OWP3 As WorkPoint = Nothing

        'create UCS
        For Each oEdge As Edge In TargetEdge.StartVertex.Edges
            If oEdge Is TargetEdge Then
                'do nothing
            ElseIf Math.Round(oEdge.StartVertex.Point.DistanceTo(oEdge.StopVertex.Point), 2) = dblThickness Then
                'do nothing
            ElseIf Math.Round(oEdge.StartVertex.Point.DistanceTo(TargetEdge.StartVertex.Point), 2) > 0 Then
                OWP3 = oDoc.ComponentDefinition.WorkPoints.AddByPoint(oEdge.StartVertex, False)
            Else
                OWP3 = oDoc.ComponentDefinition.WorkPoints.AddByPoint(oEdge.StopVertex, False)
            End If
        Next

        Dim oUcsDef As UserCoordinateSystemDefinition = oDoc.ComponentDefinition.UserCoordinateSystems.CreateDefinition
        oUcsDef.SetByThreePoints(OWP1, OWP2, OWP3)
        Dim oUcs As UserCoordinateSystem = oDoc.ComponentDefinition.UserCoordinateSystems.Add(oUcsDef)
        Dim oMatrix As Matrix = oUcs.Transformation
        ' The UCS transformation moves the block from the origin onto the target edge.
        oTransientBrep.Transform(oBody1, oMatrix)

        'rotate body to part angle
        Dim oLineSegment As LineSegment = TargetEdge.Geometry
        Dim AxisVector As Vector = oLineSegment.Direction.AsVector
        ' oMatrix is reset to a rotation of dblAngle degrees about the edge direction through its
        ' start point, and applied on top of the UCS placement.
        oMatrix.SetToRotation(dblAngle * Math.PI / 180, AxisVector, TargetEdge.StartVertex.Point)
        oTransientBrep.Transform(oBody1, oMatrix)

        'Create baseFeature
        Dim oBaseFeature As NonParametricBaseFeature
        oBaseFeature = oDoc.ComponentDefinition.Features.NonParametricBaseFeatures.Add(oBody1)

        'determine thickness and offset Point to check in the BaseFace part (import .point?)
        Dim dblDistance As Double = -10
        Dim originPoint As Point = OWP1.Point
        Dim values(1) As Double
        values(0) = 0
        values(1) = 0

        Dim normalvector(2) As Double
        ' Takes the base face normal at parameters (0,0) and moves 10 units against it from the
        ' edge start. Forcing Z back to OWP1's Z keeps the offset point level with the edge.
        ' Example: for a normal of (0,0,1), the offset is straight down and returns to OWP1
        ' itself.
        PlateItems(PlateNR).GetBaseFace.Evaluator.GetNormal(values, normalvector)
        Dim OffsetPoint As Point = oTransGeo.CreatePoint(originPoint.X + normalvector(0) * dblDistance, originPoint.Y + normalvector(1) * dblDistance, originPoint.Z + normalvector(2) * dblDistance)
        Dim oOffPoint2 As Point = oTransGeo.CreatePoint(OffsetPoint.X, OffsetPoint.Y, OWP1.Point.Z)

        Dim oOWP4 As WorkPoint = oDoc.ComponentDefinition.WorkPoints.AddFixed(oOffPoint2, False)
        ' An offset point that coincides with OWP1, as with a horizontal base face, cannot define
        ' a second plane. In that case all items made so far are removed and the flange keeps its
        ' values.
        If Math.Round(oOffPoint2.DistanceTo(OWP1.Point), 2) = 0 Then
            oBaseFeature.Delete(False, False, False)
            OWP1.Delete(False)
            OWP2.Delete(False)
            OWP3.Delete(False)
            oUcs.Delete(False, False)
            oOWP4.Delete(False)

            Exit Sub
        End If

        'Create Ucs2
        Dim oUcsDef2 As UserCoordinateSystemDefinition = oDoc.ComponentDefinition.UserCoordinateSystems.CreateDefinition
        ' The second UCS spans the edge and the level offset point, so oBody2 is the reference
        ' block to compare against.
        oUcsDef2.SetByThreePoints(OWP1, OWP2, oOWP4)

        'transform a second body foor angle to baseFace comparing
        Dim oUCS2 As UserCoordinateSystem = oDoc.ComponentDefinition.UserCoordinateSystems.Add(oUcsDef2)
        Dim oMatrix2 As Matrix = oUCS2.Transformation
        oTransientBrep.Transform(oBody2, oMatrix2)
        Dim oBaseFeature2 As NonParametricBaseFeature
        oBaseFeature2 = oDoc.ComponentDefinition.Features.NonParametricBaseFeatures.Add(oBody2)

        'Find flat faces in bodies Create edgeCollection for function
        Dim oFaBase As Face = oBaseFeature2.Faces(1)
        Dim oFaceOne As Face = oBaseFeature.Faces(2)
        Dim oFaceTwo As Face = oBaseFeature.Faces(1)

        TestAngleOne = Math.Round(CalculateAngle(oFaceOne, oFaBase), 2)
        TestAngleTwo = Math.Round(CalculateAngle(oFaceTwo, oFaBase), 2)
        ' The size of the correction is the MeasureTools angle between face one and the reference
        ' face, in degrees rounded to two decimals.
        dblOriginalAngle = Math.Round(oApp.MeasureTools.GetAngle(oFaceOne, oFaBase) * 180 / Math.PI, 2)

        'delete unecsesary items
        oBaseFeature.Delete(False, False, False)
        oBaseFeature2.Delete(False, False, False)
        OWP1.Delete(False)
        OWP2.Delete(False)
        OWP3.Delete(False)
        oUcs.Delete(False, False)
        oOWP4.Delete(False)
        oUCS2.Delete(False, False)

        ' When TestAngleOne is 0, the flange already lines up with the reference and its stored
        ' values are left unchanged.
        If TestAngleOne = 0 Then
            'Do nothing
        Else
            If TestAngleOne < TestAngleTwo Then
                dblAngle = dblAngle + dblOriginalAngle
            Else
                dblAngle = dblAngle - dblOriginalAngle
            End If

            'check angle vor flange folding over plate (anglder)
            Dim NeighbourAngle As Double = oFlangeItems(i).GetNeighbourAngle
            ' Rejects a corrected angle that leaves less than 30 degrees toward the plate or
            ' toward the neighbour face. Example: with a neighbour of 90, an angle of 135 leaves
            ' 45 and 45 and is accepted; 100 leaves 80 and 10 and is rejected.
            If 180 - dblAngle < 30 Then
                Exit Sub
            ElseIf NeighbourAngle - (180 - dblAngle) < 30 Then
                Exit Sub
            End If

            AdjustFlangeAngleAndLength(i, dblAngle, PlateNR)
        End If
    End Sub


    ''' <summary>
    ''' DefineBaseface runs for all plates first because FindFrontFace and FindTopFace measure
    ''' against GetBaseFace. Flanges without a feature are skipped.
    ''' </summary>
    Public Shared Sub UpdateFaceAndEdge()
        For j As Integer = 0 To PlateItems.Count - 1
            DefineBaseface(j)
        Next

        For s As Integer = 0 To PlateItems.Count - 1
            Dim oFlangeItems As List(Of FlangeItem) = PlateItems(s).GetFlangeItems
            Dim oFlangeItem As FlangeItem
            For i As Integer = 0 To oFlangeItems.Count - 1
                oFlangeItem = oFlangeItems(i)
                Dim oFlange As FlangeFeature = oFlangeItem.GetFlange
                If oFlange Is Nothing Then
                    Continue For
                End If
                'update frontface
                oFlangeItem.SetFrontFace(FindFrontFace(oFlange, s))

                'update topface
                oFlangeItem.SetTopFace(FindTopFace(oFlange, s))

                'update Topedge
                Dim oTopFace As Face = oFlangeItem.GetTopFace
                ' FindTopEdge reads GetFrontFace, so SetFrontFace must come before this line.
                oFlangeItem.SetTopEdge(FindTopEdge(oTopFace, oFlangeItem))
                Dim oTopEdge As Edge = oFlangeItem.GetTopEdge
                Dim StartVertex As Vertex = oTopEdge.StartVertex
                Dim EndVertex As Vertex = oTopEdge.StopVertex
                ' Orients the top edge so StartVertex is the end nearer GetBaseStartPoint.
                ' Example: if the stop vertex is 0.5 away and the start vertex is 3, the two are
                ' swapped.
                If oFlangeItem.GetBaseStartPoint.DistanceTo(oTopEdge.StartVertex.Point) > oFlangeItem.GetBaseStartPoint.DistanceTo(oTopEdge.StopVertex.Point) Then
                    StartVertex = oTopEdge.StopVertex
                    EndVertex = oTopEdge.StartVertex
                End If

                'Find sidekantEdge en opVormEdge 
                Dim oCornerEdge As Edge = Nothing
                Dim oSeamEdge As Edge = Nothing
                FindSideEdges(StartVertex, oTopEdge, oCornerEdge, oSeamEdge)
                oFlangeItem.SetStartCornerEdge(oCornerEdge)
                oFlangeItem.SetStartSeamEdge(oSeamEdge)

                ' Reset so a start-side edge does not carry over into the stop-side results when
                ' FindSideEdges finds nothing.
                oCornerEdge = Nothing
                oSeamEdge = Nothing
                FindSideEdges(EndVertex, oTopEdge, oCornerEdge, oSeamEdge)
                oFlangeItem.SetStopCornerEdge(oCornerEdge)
                oFlangeItem.SetStopSeamEdge(oSeamEdge)

            Next
        Next

    End Sub

    ''' <summary>
    ''' Sorts every other edge at the vertex: one whose length rounds to dblThickness becomes
    ''' CornerEdge, and any other becomes SeamEdge. The last edge of each kind wins, and a kind that
    ''' is not found leaves the ByRef argument as passed.
    ''' </summary>
    Public Shared Sub FindSideEdges(ByVal oVertex As Vertex, ByVal TopEdge As Edge, ByRef CornerEdge As Edge, ByRef SeamEdge As Edge)
        For Each oEdge As Edge In oVertex.Edges
            If oEdge Is TopEdge Then
            ElseIf Math.Round(oEdge.StartVertex.Point.DistanceTo(oEdge.StopVertex.Point), 2) = dblThickness Then
                CornerEdge = oEdge
            Else
                SeamEdge = oEdge
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the faces whose area, rounded to two decimals, is largest. MaxArea starts at 0 because
    ''' Nothing is 0 for a Double, so faces with zero area are never collected.
    ''' </summary>
    Public Shared Function FindFrontFace(ByVal oFlange As FlangeFeature, PlateNR As Integer) As Face

        Dim MaxArea As Double = Nothing
        Dim FaceArea As Double = Nothing
        Dim oFaceCollection As New List(Of Face)
        For Each oface As Face In oFlange.Faces

            FaceArea = Math.Round(oface.Evaluator.Area, 2)
            If FaceArea > MaxArea Then
                oFaceCollection.Clear()
                oFaceCollection.Add(oface)
                MaxArea = FaceArea
            ElseIf FaceArea = MaxArea Then
                oFaceCollection.Add(oface)
            End If
        Next

        'if there are 2 or 3 potential frontFaces, choose the one closest to base face 
        While oFaceCollection.Count > 1


            Dim BasePoint As Point = PlateItems(PlateNR).GetBaseFace.PointOnFace
            Dim DistOne As Double = Math.Round(BasePoint.DistanceTo(oFaceCollection(0).GetClosestPointTo(BasePoint)), 2)
            Dim DistTwo As Double = Math.Round(BasePoint.DistanceTo(oFaceCollection(1).GetClosestPointTo(BasePoint)), 2)

            If DistOne < DistTwo Then
                oFaceCollection.RemoveAt(1)
            Else
                oFaceCollection.RemoveAt(0)
            End If

        End While

        Return oFaceCollection(0)


    End Function

    ''' <summary>
    ''' Picks the face whose minimum distance to the base face is largest. Faces touching the base
    ''' face never win because MaxDist starts at 0, a tie keeps the earlier face, and Nothing is
    ''' returned when every distance is 0.
    ''' </summary>
    Public Shared Function FindTopFace(ByVal oFlange As FlangeFeature, PlateNR As Integer) As Face


        Dim MaxDist As Double = Nothing
        Dim Distance As Double = Nothing
        Dim TopFace As Face = Nothing
        'Find TopFace (Flat face maximum distance to base face)
        For Each OFace As Face In oFlange.Faces
            Distance = oApp.MeasureTools.GetMinimumDistance(OFace, PlateItems(PlateNR).GetBaseFace)
            If Distance > MaxDist Then
                MaxDist = Distance
                TopFace = OFace
            End If
        Next
        Return TopFace

    End Function


    ''' <summary>
    ''' Returns the first top-face edge that also bounds the stored front face, or Nothing when no
    ''' edge does.
    ''' </summary>
    Public Shared Function FindTopEdge(ByVal topface As Face, FlangeItem As FlangeItem) As Edge
        'Find topEdge (face+edge adjacent to new front and base face)
        For Each oedge As Edge In topface.Edges
            For Each oface1 As Face In oedge.Faces
                If oface1 Is FlangeItem.GetFrontFace Then
                    Return oedge
                End If
            Next
        Next
        Return Nothing
    End Function

End Class
