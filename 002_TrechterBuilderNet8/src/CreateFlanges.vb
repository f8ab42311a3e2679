' Builds sheet-metal flange features on the base edges stored for each plate, then sketches hole
' or slot patterns on each built flange. Start merges the flange items of all plates into one
' list, marks those that cannot be built, and calls ProcessFlange plate by plate in two angle
' passes. ProcessFlange stores the created feature back in its FlangeItem. FlangeHolePattern must
' run afterwards, since it only acts on items with a stored flange and sketches on their front
' face, top edge and derived edges.
Imports Inventor

Public Class CreateFlanges

    ''' <summary>
    ''' Builds the flanges of all plates as one list. Flanges without a base edge or with angle 0
    ''' are skipped, and flanges up to 90 degrees are built before the steeper ones, each with the
    ''' number of its own plate.
    ''' </summary>
    Public Shared Sub Start()

        'This part we group all flanges regardless the plates underneath
        Dim FlangeItems As New List(Of FlangeItem)
        ' The merged list keeps plate order, so j in the passes below is the index ProcessFlange
        ' receives, while i there is the plate number.
        For i As Integer = 0 To PlateItems.Count - 1
            FlangeItems.AddRange(PlateItems(i).GetFlangeItems())
        Next

        'Flanges without base edge or with an angle of zero are marked as processed
        For i As Integer = 0 To PlateItems.Count
            For j As Integer = 0 To FlangeItems.Count - 1
                If FlangeItems(j).IsProcessed Then Continue For

                Dim oBaseEdge As Edge = FlangeItems(j).GetBaseEdge()
                ' Items marked processed here are skipped by both build passes, so a flange with
                ' no base edge or a zero angle is never created.
                If oBaseEdge Is Nothing Or FlangeItems(j).GetFlangeAngle = 0 Then
                    FlangeItems(j).SetProcessed(True)
                End If
            Next
        Next

        'First the flanges up to 90 degrees
        For i As Integer = 0 To PlateItems.Count - 1
            For j As Integer = 0 To FlangeItems.Count - 1
                ' The Contains test builds each flange only while i is its own plate, so the
                ' DefineBaseface call afterwards acts on the right plate; e.g. a flange of plate 1
                ' is skipped at i = 0 and built at i = 1.
                If Not FlangeItems(j).IsProcessed AndAlso PlateItems(i).GetFlangeItems().Contains(FlangeItems(j)) Then
                    If FlangeItems(j).GetFlangeAngle <= 90 Then
                        ProcessFlange(j, FlangeItems, i)
                    End If
                End If
            Next
        Next

        'Then the remaining flanges
        For i As Integer = 0 To PlateItems.Count - 1
            For j As Integer = 0 To FlangeItems.Count - 1
                ' Zero-angle items were already marked processed, so this pass only meets flanges
                ' above 90 degrees.
                If Not FlangeItems(j).IsProcessed AndAlso PlateItems(i).GetFlangeItems().Contains(FlangeItems(j)) Then

                    ProcessFlange(j, FlangeItems, i)

                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' i indexes the merged flange list; PlateNR is the plate that owns that flange.
    ''' </summary>
    Public Shared Sub ProcessFlange(ByVal i As Integer, FlangeItems As List(Of FlangeItem), ByVal PlateNR As Integer)

        'Case: baseedge ready, flangeangle known, found and distance known, transientedgecollection may be filled at once
        '      at that moment of creating the flange definition. dblWidth is easy to calculate.

        FlangeItems(i).SetProcessed(True)
        ' Marking processed before these exits keeps a joined item, or one without a base edge,
        ' from being tried again in the later pass of Start.
        If FlangeItems(i).IsTaggedAsJoined Then Exit Sub

        Dim oBaseEdge As Edge = FlangeItems(i).GetBaseEdge()
        If oBaseEdge Is Nothing Then Exit Sub


        Dim dblFlangeAngle As Double = FlangeItems(i).GetFlangeAngle
        ' Lengths are in Inventor's internal centimetres; times 10 gives the millimetre string for
        ' the definition, e.g. 2.5 becomes "25 mm".
        Dim dblFlangeLength As Double = FlangeItems(i).GetFlangeLength()
        Dim collEdges As EdgeCollection = oApp.TransientObjects.CreateEdgeCollection()
        collEdges.Add(oBaseEdge)

        Dim oFlangedef As FlangeDefinition

        'Create the flange feature
        oFlangedef = oSMF.FlangeFeatures.CreateFlangeDefinition(collEdges,
                                                                CStr(dblFlangeAngle),
                                                                dblFlangeLength * 10 & " mm")

        'new procedure to fill the width destination
        Dim dblDistance As Double = oApp.MeasureTools.GetMinimumDistance(oBaseEdge.StartVertex, oBaseEdge.StopVertex,
                                                                         InferredTypeEnum.kNoInference,
                                                                         InferredTypeEnum.kNoInference)
        Dim dblWidth1, dblWidth2 As Double
        dblWidth1 = 0
        ' An end is narrowed only when the neighbour at that end has a nonzero angle; otherwise
        ' the flange runs to that vertex. Example: edge 20, FlangeStartingWidth 4 gives an offset
        ' of 8 at each narrowed end, leaving 4 in the middle when both ends are narrowed.
        If Not FlangeItems(i).GetStartNeighbourFlange.GetFlangeAngle = 0 Then

            dblWidth1 = (dblDistance - FlangeStartingWidth) / 2

        End If

        dblWidth2 = 0
        If Not FlangeItems(i).GetStopNeighbourFlange.GetFlangeAngle = 0 Then

            dblWidth2 = (dblDistance - FlangeStartingWidth) / 2

        End If

        oFlangedef.SetOffsetDefaultWidthExtent(oBaseEdge.StartVertex, dblWidth1, oBaseEdge.StopVertex, dblWidth2)

        oFlangedef.CornerOptions.CornerReliefShape = CType(28419, CornerReliefShapeEnum)
        oFlangedef.BendOptions.BendReliefShape = CType(27908, BendReliefShapeEnum)

        'Add flange to model
        Dim oFlange As PartFeature = oSMF.FlangeFeatures.Add(oFlangedef)

        'The Add command returns the flange feature, which is stored in the FlangeItem
        FlangeItems(i).SetFlange(oFlange)
        'Clear edgecollection to prepair for the next loop
        collEdges.Clear()

        ' The plate geometry has just changed, so its base face is defined again after each flange
        ' is added.
        DefineBaseface(PlateNR)

    End Sub
    ''' <summary>
    ''' For each built flange, draws one offset construction line per derived edge on the flange's
    ''' front face, places dimensioned hole points along it, optionally a slot at the first point,
    ''' then passes the sketch to CreateHolePattern.
    ''' </summary>
    Public Shared Sub FlangeHolePattern()

        Dim FlangeItems As New List(Of FlangeItem)
        For i As Integer = 0 To PlateItems.Count - 1
            FlangeItems.AddRange(PlateItems(i).GetFlangeItems())
        Next

        For i As Integer = 0 To FlangeItems.Count - 1
            If Not IsNothing(FlangeItems(i).GetFlange) Then
                Dim sk = oDoc.ComponentDefinition.Sketches.Add(FlangeItems(i).GetFrontFace, False)
                sk.Edit()

                'Create geometric constraint and dimension constraint set and
                Dim geoConstraints As GeometricConstraints = sk.GeometricConstraints
                Dim dimConstraints As DimensionConstraints = sk.DimensionConstraints
                Dim skEntity As New List(Of SketchEntity)

                'Project the top edge of the flange to the face
                skEntity.Add(sk.AddByProjectingEntity(FlangeItems(i).GetTopEdge))

                'Highlight base connecting line by setting construction property to true == 1
                Dim Line1 As SketchLine = sk.SketchLines.Item(1)
                ' The first sketch line is the projected top edge; as construction it only serves
                ' as the reference for offset direction and parallelism.
                Line1.Construction = True

                'Add the hole pattern
                Dim oDerivedEdges As New List(Of Edge)
                oDerivedEdges.AddRange(FlangeItems(i).GetDerivedEdges())
                Dim objCol As ObjectCollection = oApp.TransientObjects.CreateObjectCollection
                Dim IsSlot As Boolean = False


                ' Contains is case-sensitive, so only a lowercase "slot" in the tag switches the
                ' first hole to a slot.
                If FlangeItems(i).GetTag.Contains("slot") Then
                    IsSlot = True
                End If
                For m As Integer = 0 To oDerivedEdges.Count - 1

                    Dim oTG As TransientGeometry = oApp.TransientGeometry

                    ' The document is updated before each projection after the first, so the
                    ' previous edge's sketch work is applied first.
                    If m > 0 Then oDoc.Update2(True)

                    'Project the entity
                    Dim ProjectedEdge As SketchEntity = sk.AddByProjectingEntity(oDerivedEdges.Item(m))

                    'Create line construction
                    Dim baseLine As SketchLine = ProjectedEdge

                    ' objCol holds only the current projected edge, so each offset copies exactly
                    ' one line.
                    If objCol.Count > 0 Then objCol.Remove(1)

                    objCol.Add(ProjectedEdge)

                    'Make Offset
                    Dim dblGatFlensAfstand As Double = CDbl(FlangeItems(i).GetFlangeLength()) - Globals.ThicknessTable.GetGatAfstandFlens()
                    ' The hole line lies at flange length minus the table's hole distance from the
                    ' projected edge, e.g. 3 − 1 = 2.
                    Dim Entities As SketchEntitiesEnumerator = sk.OffsetSketchEntitiesUsingDistance(objCol, dblGatFlensAfstand, True, False, True)
                    Dim Offset As SketchLine = Entities.Item(1)

                    Dim dblMid_1 As Double = Offset.Geometry.MidPoint.DistanceTo(Line1.Geometry.MidPoint)
                    Dim dblMid_2 As Double = baseLine.Geometry.MidPoint.DistanceTo(Line1.Geometry.MidPoint)
                    ' If the offset's midpoint is farther from the top line than the projected
                    ' edge's midpoint, it went away from the flange; it is deleted and redone with
                    ' the direction flag flipped so it lies between the edge and the top.
                    If dblMid_1 > dblMid_2 Then

                        Offset.Delete()
                        Entities = sk.OffsetSketchEntitiesUsingDistance(objCol, dblGatFlensAfstand, False, False, True)
                        Offset = Entities.Item(1)

                    End If

                    ' These connectors, made perpendicular to the projected edge below, hold the
                    ' offset's ends opposite the edge's ends.
                    Dim LineMP1 As SketchLine = sk.SketchLines.AddByTwoPoints(Offset.StartSketchPoint, ProjectedEdge.StartSketchPoint)
                    Dim LineMP2 As SketchLine = sk.SketchLines.AddByTwoPoints(Offset.EndSketchPoint, ProjectedEdge.EndSketchPoint)

                    Offset.Construction = True
                    LineMP1.Construction = True
                    LineMP2.Construction = True

                    'Set Perpendukar constraint to line 
                    geoConstraints.AddPerpendicular(LineMP1, ProjectedEdge, True, True)
                    geoConstraints.AddPerpendicular(LineMP2, ProjectedEdge, True, True)
                    geoConstraints.AddParallel(Line1, Offset, True, True)

                    ' This dimension locks the distance between the offset and the projected edge.
                    dimConstraints.AddOffset(Offset, ProjectedEdge, Offset.StartSketchPoint.Geometry, False, False)

                    Dim Start As Point2d = Offset.StartSketchPoint.Geometry
                    Dim EndP As Point2d = Offset.EndSketchPoint.Geometry

                    ' Rounded to two decimals before CalcHolePattern supplies count, spacing and
                    ' first position from it.
                    Dim fullLength As Double = Math.Round(Start.DistanceTo(EndP), 2)
                    Dim HoleCount As Integer = 0
                    Dim HoleFirstPos As Double = 0
                    Dim HoleSpacing As Double = 0

                    CalcHolePattern(fullLength, HoleCount, HoleSpacing, HoleFirstPos)

                    Dim HoleLine As LineSegment2d = oTG.CreateLineSegment2d(Start, EndP)
                    Dim HoleDir As Vector2d = HoleLine.Direction.AsVector
                    Dim HoleNext As Vector2d = HoleLine.Direction.AsVector
                    HoleDir.ScaleBy(HoleFirstPos)
                    ' The first hole sits HoleFirstPos along the unit direction from the offset's
                    ' start, e.g. start (0,0), direction (1,0), position 2 gives (2,0); the
                    ' dimension below holds that distance.
                    Dim HolePt As Point2d = oTG.CreatePoint2d(Start.X + HoleDir.X, Start.Y + HoleDir.Y)
                    Dim HoleSketchPointFirst As SketchPoint = sk.SketchPoints.Add(HolePt, True)
                    geoConstraints.AddCoincident(HoleSketchPointFirst, Offset)
                    dimConstraints.AddTwoPointDistance(Offset.StartSketchPoint, HoleSketchPointFirst, DimensionOrientationEnum.kAlignedDim, oTG.CreatePoint2d(Offset.StartSketchPoint.Geometry.X + 1, Offset.StartSketchPoint.Geometry.Y + 1), False)
                    Dim PreviousPoint, PatternPoint As SketchPoint

                    If IsSlot Then

                        ' The second slot centre lies 1.5 units further along the same direction,
                        ' and the slot width comes from GetGatDia.
                        HoleNext.ScaleBy(1.5)
                        Dim HolePt2 As Point2d = oTG.CreatePoint2d(HolePt.X + HoleNext.X, HolePt.Y + HoleNext.Y)

                        Dim slotline As SketchEntitiesEnumerator = sk.AddStraightSlotBySlotCenter(HolePt, HolePt2, Globals.ThicknessTable.GetGatDia)

                        ' Slot entities are taken by their position in the enumerator; these
                        ' constraints tie the slot to the first hole point and to the offset line.
                        geoConstraints.AddCoincident(HoleSketchPointFirst, slotline.Item(6))

                        dimConstraints.AddTwoLineAngle(Offset, slotline.Item(5), HolePt, False)
                        dimConstraints.AddOffset(slotline.Item(1), slotline.Item(3), slotline.Item(1).StartSketchPoint.Geometry, False, False)
                        dimConstraints.AddTwoPointDistance(slotline.Item(5).StartSketchPoint, slotline.Item(5).EndSketchPoint, DimensionOrientationEnum.kAlignedDim, slotline.Item(1).StartSketchPoint.Geometry, False)

                    End If


                    PreviousPoint = HoleSketchPointFirst
                    PatternPoint = Nothing
                    ' Starts at 1 because the first hole is already placed; a HoleCount of 0 or 1
                    ' adds no more points. Point n lies at HoleFirstPos + n·HoleSpacing, e.g.
                    ' first 2 and spacing 5 give 7 and 12.
                    For n As Integer = 1 To HoleCount - 1 Step 1
                        HoleDir = HoleLine.Direction.AsVector
                        HoleDir.ScaleBy(HoleFirstPos + (HoleSpacing * n))
                        HolePt = oTG.CreatePoint2d(Start.X + HoleDir.X, Start.Y + HoleDir.Y)
                        ' Each point is dimensioned from the one before it: the first pass
                        ' measures from the first hole point, later passes from the previous
                        ' pattern point.
                        If Not PatternPoint Is Nothing Then PreviousPoint = PatternPoint
                        PatternPoint = sk.SketchPoints.Add(HolePt, True)
                        geoConstraints.AddCoincident(PatternPoint, Offset)
                        dimConstraints.AddTwoPointDistance(PreviousPoint, PatternPoint, DimensionOrientationEnum.kAlignedDim, oTG.CreatePoint2d(PatternPoint.Geometry.X + 1, PatternPoint.Geometry.Y + 1), False)


                        '+ met HoleLine.Direction.AsVector als algheel eenheid waarde met schaal coefficient verzet punt verder op rechte lijn.
                    Next

                Next

                sk.ExitEdit()
                ' The sketch is left before CreateHolePattern builds features from it, with IsSlot
                ' passed on.
                CreateHolePattern(sk, True, IsSlot)
            End If

        Next
    End Sub

End Class
