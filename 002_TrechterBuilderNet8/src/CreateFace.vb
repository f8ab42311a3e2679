Imports Inventor

Public Class CreateFace
    Public Shared Sub Start(i As Integer, PlateNR As Integer)

        ' Uses the plate's base sketch and only its first profile (the collection is 1-based).
        Dim oSk As PlanarSketch = PlateItems(PlateNR).GetBaseSketch

        'Zoek de rechthoek in de Profiles collection
        Dim oProfile As Profile = oSk.Profiles.Item(1)

        'Define a face feature
        Dim oSMCdef As SheetMetalComponentDefinition = oDoc.ComponentDefinition
        oSMF = oSMCdef.Features
        Dim oFaceFeatureDef As FaceFeatureDefinition = oSMF.FaceFeatures.CreateFaceFeatureDefinition(oProfile)

        'Add the face feature
        Dim oFaceFeature As FaceFeature = oSMF.FaceFeatures.Add(oFaceFeatureDef)
        ' Feature name holds both numbers, for example i = 2 and PlateNR = 0 give "Plaat 2:0".
        oFaceFeature.Name = "Plaat " & i & ":" & PlateNR

    End Sub
    Public Shared Sub ProcessFace(ByVal PlateNR As Integer)

        'define BaseFace
        DefineBaseface(PlateNR:=PlateNR)

        ' Only the outer loop is searched for base edges; inner loops such as cut-outs are
        ' skipped.
        For Each oLoop As EdgeLoop In PlateItems(PlateNR).GetBaseFace().EdgeLoops
            'loop = binnenste vormgeving van voorste vlak

            If oLoop.IsOuterEdgeLoop = True Then
                DefineEdges(oLoop, PlateNR)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns a multiple of dblThickness that DefineEdges uses as its match radius at this vertex.
    ''' With no edge of either tested curve type at the vertex it returns 1, so the radius is one
    ''' thickness.
    ''' </summary>
    Public Shared Function CalcOffsetToDerivedEdge(ByVal oEdge As Edge, ByVal TargetVertex As Vertex) As Double

        'when Flange is chosen to coincide, it may be another Flange that is more or less coincides
        'Is that coincided Flange already created, another edge also exists on that location.
        'Therefore the offset value -in case of multiple plates- is relevant
        'Calc the required distance depends the possible existence of 3 angle edges

        'is Vertex has angle edge. if one or more exists then offset value changes
        Dim oEdges As Edges = TargetVertex.Edges
        Dim dblLines As New List(Of Double)

        For Each oVertexEdge As Edge In oEdges
            ' Circular arc edges are read through Radius and SweepAngle.
            If oVertexEdge.CurveType = CurveTypeEnum.kCircularArcCurve Then

                'angle edge recogniced
                Dim oConnected As EdgeCollection = oVertexEdge.TangentiallyConnectedEdges
                For Each item In oConnected
                    ' Only an arc tangent to the edge being tested decides the result, and the
                    ' first such arc returns at once without looking at the line edges.
                    If item Is oEdge Then
                        'We find the value that describes the offset property

                        Dim dblRadius As Double = oVertexEdge.Geometry.radius
                        Dim dblSweepAngle As Double = oVertexEdge.Geometry.SweepAngle

                        ' Arc case with thickness 0.2, radius 0.2 and a sweep of pi/2 (Math.Tan
                        ' expects radians): L1 = tan(pi/4) * 0.4 = 0.4, L2 = sqrt(0.04 + 0.16) =
                        ' 0.447, offset = 0.447 / 0.2 * 1.1 = 2.46.
                        Dim L1 As Double = Math.Tan(dblSweepAngle / 2) * (dblRadius + dblThickness)
                        Dim L2 As Double = Math.Sqrt(dblThickness ^ 2 + L1 ^ 2) 'pythagoras math rule
                        Return (L2 / dblThickness) * 1.1 'exit result

                    End If
                Next


            ElseIf oVertexEdge.CurveType = CurveTypeEnum.kLineSegmentCurve Then
                dblLines.Add(oVertexEdge.StartVertex.Point.DistanceTo(oVertexEdge.StopVertex.Point))
            End If

        Next
        'find the max value edge
        If dblLines.Count = 0 Then

            Return 1

        Else

            ' Line case: with a longest line of 0.2 and a thickness of 0.2 the result is 1 + 0.2 /
            ' 0.2 * 1.1 = 2.1. Zero thickness would divide by zero.
            Return 1 + (dblLines.Max / dblThickness * 1.1)

        End If

    End Function
    ''' <summary>
    ''' Gives each flange of the plate its base edge, taken from the first loop edge that is
    ''' parallel to the flange contour and lies near its end points.
    ''' </summary>
    Public Shared Sub DefineEdges(ByVal oLoop As EdgeLoop, ByVal PlateNR As Integer)

        'Set BaseEdges on the FlangeItems of the PlatItems collection
        Dim FlangeItems As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems()
        For index As Integer = 0 To FlangeItems.Count - 1

            Dim SketchEntities As List(Of SketchEntity) = FlangeItems(index).GetFlangeContourEntities()
            Dim BaseEdgeFound As Boolean = False
            For Each oEdge As Edge In oLoop.Edges

                If BaseEdgeFound Then Continue For 'only one base edge is allowed per sketchEntity

                'The baseedge should be parallel with the current SketchEnity
                'Sometimes more than one profile drawn of which the first one can't be used 
                'to that link all elements. Profile drawn per element is the answer

                Dim dblAngle As Double = Math.Round(oApp.MeasureTools.GetAngle(oEdge, SketchEntities(0)) * 180 / Math.PI, 3)

                If dblAngle = 0 Then

                    Dim dblOffset As Double = 1 'indicating the multiplicity value for the thickness at the start vertex
                    Dim dblOffsetStop As Double = 1 'indicating the multiplicity value for the thickness at the stop vertex

                    'When more than one plate is used, then the flanges sometimes needed to be joined to each other.
                    'When the flanges are not perfecty align in the vertical way they joined with a CornerRoundfeature
                    'These cornerroundfeatures require to apply the CornerRoundEdges because of the tapering angle 
                    'of the corners.
                    'In a straight line that follows the contour, as you move up you'll see that a point grows from circumference to the center
                    'The center of circumference is the place that is joined with the circumference of the next line.
                    'Because of this the center of the circumference should be kept outside the join. 
                    'The more the outer edges of the flanges need to be extended the more the circumference faces outwards
                    'To compensate this the circumference should be moved outwards to a center further away from the join
                    'making the corner "standing up" so the tip of the "corner" not stick into the connection part of 
                    'other flange

                    If PlateItems.Count > 1 Then

                        dblOffset = CalcOffsetToDerivedEdge(oEdge, oEdge.StartVertex)
                        dblOffsetStop = CalcOffsetToDerivedEdge(oEdge, oEdge.StopVertex)

                    End If


                    'We should select the right edge. Because the thapered width of the edges, we should take
                    'the one closer to the CornerRoundEdge 
                    Dim i As Integer = 0
                    Dim dblLength1 As Double = Math.Round(oEdge.StartVertex.Point.DistanceTo(SketchEntities(0).StartSketchPoint.Geometry3d), 3)
                    Dim dblLength2 As Double = Math.Round(oEdge.StartVertex.Point.DistanceTo(SketchEntities(0).EndSketchPoint.Geometry3d), 3)
                    Dim dblLength3 As Double = Math.Round(oEdge.StopVertex.Point.DistanceTo(SketchEntities(0).StartSketchPoint.Geometry3d), 3)
                    Dim dblLength4 As Double = Math.Round(oEdge.StopVertex.Point.DistanceTo(SketchEntities(0).EndSketchPoint.Geometry3d), 3)

                    ' Each end point of the edge within factor * thickness of an end of the first
                    ' contour entity scores 1. Two hits, usually both edge ends, are enough to
                    ' accept the edge.
                    If dblLength1 <= dblOffset * dblThickness Then i += 1
                    If dblLength2 <= dblOffset * dblThickness Then i += 1
                    If dblLength3 <= dblOffsetStop * dblThickness Then i += 1
                    If dblLength4 <= dblOffsetStop * dblThickness Then i += 1

                    ' When the contour has more entities, the last one is tested the same way and
                    ' its hits add to the same count.
                    If SketchEntities.Count > 1 Then

                        Dim L As Integer = SketchEntities.Count - 1

                        'De entiteiten met een geheel getal liggen loodrecht op elkaar. De laaste entiteit van tegenoverliggend profiel. Laatste wordt gebruikt.
                        'Daarvoor gaan we de layer van zowel StartVertex.point als StopVertex.point testen.
                        Dim dblLength5 As Double 'StartVertex.point.DistanceTo( Sketch.StartPoint)
                        Dim dblLength6 As Double 'StartVertex.point.DistanceTo( Sketch.EndPoint)
                        Dim dblLength7 As Double 'StopVertex.point.DistanceTo( Sketch.StartPoint)
                        Dim dblLength8 As Double 'StopVertex.point.DistanceTo( Sketch.EndPoint)

                        dblLength5 = Math.Round(oEdge.StartVertex.Point.DistanceTo(SketchEntities(L).StartSketchPoint.Geometry3d), 3)
                        dblLength6 = Math.Round(oEdge.StartVertex.Point.DistanceTo(SketchEntities(L).EndSketchPoint.Geometry3d), 3)
                        dblLength7 = Math.Round(oEdge.StopVertex.Point.DistanceTo(SketchEntities(L).StartSketchPoint.Geometry3d), 3)
                        dblLength8 = Math.Round(oEdge.StopVertex.Point.DistanceTo(SketchEntities(L).EndSketchPoint.Geometry3d), 3)

                        If dblLength5 <= dblOffset * dblThickness Then i += 1
                        If dblLength6 <= dblOffset * dblThickness Then i += 1
                        If dblLength7 <= dblOffsetStop * dblThickness Then i += 1
                        If dblLength8 <= dblOffsetStop * dblThickness Then i += 1

                    End If

                    ' The first edge that reaches two hits wins, and BaseEdgeFound stops later
                    ' edges from replacing it.
                    If i >= 2 Then
                        FlangeItems(index).SetBaseEdge(oEdge)
                        FlangeItems(index).SetBaseStartPoint(oEdge.StartVertex.Point)
                        FlangeItems(index).SetBaseStopPoint(oEdge.StopVertex.Point)
                        BaseEdgeFound = True

                    End If
                    'End of angle between BaseEdge and First skentch line
                End If
            Next

        Next
    End Sub
    ''' <summary>
    ''' Picks the derived-edge end point closest to PrimBasePoint out of four candidates: both ends
    ''' of the first derived edge and both ends of the last one. DerivedEdges must not be empty;
    ''' with a single edge, iLast is 0 and that edge's ends are tested twice.
    ''' </summary>
    Public Shared Sub SetDerivedPoint(ByVal i As Integer, ByVal FlangeItems As List(Of FlangeItem), ByVal PrimBasePoint As Inventor.Point, strType As String)

        'Finds derived point for basepointprimaire base is the basepoint of the current flange 
        'and then calculates the distance to the end points of the first and last derived edge
        'Minimal distance of derived point is supposed matching, because of the point reference

        'Beware: Derived ponts are "borrowed" points on circle positions of edges. Because this is not the exact edge
        'the derived edge is not going to touch the derived point, But it will be very near because both have to be
        'on the same circle.

        Dim DerivedEdges As List(Of Edge) = FlangeItems(i).GetDerivedEdges()

        Dim iLast As Integer = DerivedEdges.Count - 1

        Dim dblLength1 As Double = Math.Round(PrimBasePoint.DistanceTo(DerivedEdges.Item(0).StartVertex.Point), 3)
        Dim dblLength2 As Double = Math.Round(PrimBasePoint.DistanceTo(DerivedEdges.Item(0).StopVertex.Point), 3)
        Dim dblLength3 As Double = Math.Round(PrimBasePoint.DistanceTo(DerivedEdges.Item(iLast).StopVertex.Point), 3)
        Dim dblLength4 As Double = Math.Round(PrimBasePoint.DistanceTo(DerivedEdges.Item(iLast).StartVertex.Point), 3)

        Dim arLength() As Double = {dblLength1, dblLength2, dblLength3, dblLength4}


        Dim lowestIndex As Integer = 0

        For n As Integer = 1 To arLength.Length - 1
            ' Strict less-than, so on equal distances the earlier candidate wins.
            If arLength(n) < arLength(lowestIndex) Then
                lowestIndex = n
            End If
        Next
        Dim thisPoint As Inventor.Point = Nothing

        Select Case lowestIndex
            Case 0

                thisPoint = DerivedEdges(0).StartVertex.Point


            Case 1

                thisPoint = DerivedEdges(0).StopVertex.Point


            Case 2

                thisPoint = DerivedEdges(iLast).StopVertex.Point


            Case 3

                thisPoint = DerivedEdges(iLast).StartVertex.Point


        End Select


        ' strType must be exactly "Start" or "Stop"; any other value stores nothing.
        If strType = "Start" Then

            FlangeItems(i).SetDerivedStartPoint(thisPoint)

        End If
        If strType = "Stop" Then

            FlangeItems(i).SetDerivedStopPoint(thisPoint)

        End If
    End Sub
    ''' <summary>
    ''' The flanges of all plates go into one list, so i and j index that combined list and not a
    ''' plate's own flanges.
    ''' </summary>
    Public Shared Sub FindNeighbours()

        'Connecting FlangeItems with each other when the DerivedPoints are identical with each other
        'Make the connection by marking the NeighborFlange property of the FlanegItem
        'Derived points are the points at the connecting side of the neightboring flange

        'Also make sure that the edge that coincide the Derived and Primairy base are processed.
        'A neighbouring can becoincide two way because the are always one point to corespond with the neigbouring point
        Dim FlangeItems As New List(Of FlangeItem)
        For i As Integer = 0 To PlateItems.Count - 1
            FlangeItems.AddRange(PlateItems(i).GetFlangeItems())
        Next
        ' Every derived point is set in this first pass before any neighbour search, because
        ' SetNeighbour reads the derived points of the other flanges.
        For i As Integer = 0 To FlangeItems.Count - 1
            If FlangeItems(i).IsTaggedAsJoined Then Continue For
            'Set point whith FlangeItems, and index, Baseedge, StartPoint and StopPoint"
            Dim thisBaseEdge As Edge = FlangeItems(i).GetBaseEdge()
            SetDerivedPoint(i, FlangeItems, thisBaseEdge.StartVertex.Point, "Start")
            SetDerivedPoint(i, FlangeItems, thisBaseEdge.StopVertex.Point, "Stop")
        Next
        For i As Integer = 0 To FlangeItems.Count - 1
            If FlangeItems(i).IsTaggedAsJoined Then Continue For

            'Set Neighbour("Start") and Neighbour("Stop") to all FlangeItems
            SetNeighbour(i, FlangeItems, FlangeItems.Item(i).GetDerivedStartPoint(), strType:="Start")
            SetNeighbour(i, FlangeItems, FlangeItems.Item(i).GetDerivedStopPoint(), strType:="Stop")


        Next

    End Sub
    ''' <summary>
    ''' Links flange i to the first other non-joined flange whose derived start or stop point
    ''' matches PrimDerivedPoint after rounding to 0.001. Later matches are ignored.
    ''' </summary>
    Public Shared Sub SetNeighbour(ByVal i As Integer, ByVal FlangeItems As List(Of FlangeItem), ByVal PrimDerivedPoint As Inventor.Point, strType As String)

        'Finds neighboureing base
        'For each base in FlangeItems get FlangeItemsplus DerivedStartPoint and DerivedStopPoint
        'Set neighbourflange for each Flangeitem (based on item 1)
        'Calculate lenght between primairy derivedpoint and all points from other found DerivedStartPoints en DerivedStopPointsFlangeItems

        For j As Integer = 0 To FlangeItems.Count - 1
            If FlangeItems(j).IsTaggedAsJoined Then Continue For

            If i <> j Then

                Dim SecDerivedStartPoint As Inventor.Point = FlangeItems(j).GetDerivedStartPoint()
                Dim SecDerivedStopPoint As Inventor.Point = FlangeItems(j).GetDerivedStopPoint()
                Dim dblLength1 As Double = Math.Round(PrimDerivedPoint.DistanceTo(SecDerivedStartPoint), 3)
                Dim dblLength2 As Double = Math.Round(PrimDerivedPoint.DistanceTo(SecDerivedStopPoint), 3)

                'We prefere to have the DerivedStartPoint (or DerivedStopPoint) the same point as the primairy, 
                'but if not this means that baseedge point coincide with other point of the found derived base 

                If dblLength1 = 0 Or dblLength2 = 0 Then
                    Dim ConnectEdges As New List(Of Edge)
                    If strType = "Start" Then
                        FlangeItems(i).SetStartNeighbourFlange(FlangeItems(j))
                        ' Every edge meeting at the base edge's matching vertex becomes a
                        ' candidate for a corner round.
                        ConnectEdges.AddRange(FlangeItems(i).GetBaseEdge.StartVertex.Edges.Cast(Of Edge)())
                    Else
                        FlangeItems(i).SetStopNeighbourFlange(FlangeItems(j))
                        ConnectEdges.AddRange(FlangeItems(i).GetBaseEdge.StopVertex.Edges.Cast(Of Edge)())
                    End If

                    CheckForCornerRound(i, j, ConnectEdges, FlangeItems)
                    Exit For

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Collects corner-round edges only when both linked flanges have angle 0.
    ''' </summary>
    Public Shared Sub CheckForCornerRound(ByVal i As Integer, j As Integer, ConnectEdges As List(Of Edge), ByVal FlangeItems As List(Of FlangeItem))


        'If flangeitems are connected and the are both 0 degrees
        'then corner round element may be applied.
        'The possible edge can be found by scanning of the vertex.point of the baseedge of the FaceItem
        'if the edge is not yet in the cornerroundreggistry then it is added.


        If FlangeItems(i).GetFlangeAngle = 0 Then
            If FlangeItems(j).GetFlangeAngle = 0 Then


                For Each oEdge As Edge In ConnectEdges

                    'Check for every connected edge the size. It may happen that the thickness is same size as the corener round edge length.
                    If Math.Round(oEdge.StartVertex.Point.DistanceTo(oEdge.StopVertex.Point), 2) = dblThickness Then

                        'Check if the edge not already part of the cornerround feature
                        If Not CornerRoundEdges.Contains(oEdge) Then
                            CornerRoundEdges.Add(oEdge)

                        End If

                    End If
                Next

            End If

        End If

    End Sub

End Class
