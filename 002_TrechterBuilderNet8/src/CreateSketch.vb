' Builds the base sketch of one plate in an Inventor part. BaseSketch projects each flange's edges
' onto the plate face, offsets them into a flange contour and, for straight closed flanges, into
' centerlines, then places hole center points along those centerlines. Each sketch entity carries
' a "Tag" attribute holding its flange index; LinkEntities copies that tag from projected lines to
' derived lines, and FlangeItem_SketchEntities hands the tagged lists to the matching FlangeItem.
' The helpers depend on BaseSketch's order: contour dimensions need the projected and contour
' lists, centerline dimensions need the centerline list, and AddCenterHoles reads the centerline
' dimension values. Plates, the part document and the application come from the shared PlateItems,
' oDoc and oApp.
Imports Inventor

Public Class CreateSketch

    ''' <summary>
    ''' Creates the plate's sketch on its derived face and registers it on the PlateItem. The sketch
    ''' stays in edit mode from here until ExitEdit at the end, so every helper called below adds to
    ''' an open sketch.
    ''' </summary>
    Public Shared Sub BaseSketch(PlateNR As Integer)

        Dim oPlate As PlateItem
        oPlate = PlateItems(PlateNR)
        Dim oFlangeItems As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        Dim oSketch As PlanarSketch
        oSketch = oDoc.ComponentDefinition.Sketches.Add(oPlate.GetDerivedFace)
        Dim oGeoms As GeometricConstraints = oSketch.GeometricConstraints
        oPlate.SetBaseSketch(oSketch)

        oSketch.Edit()

        'projecteerd alles ineerste keer,open en gesloten
        Dim oDerivedEdges As New List(Of Edge)
        Dim ProjectedEntities As New List(Of SketchEntity)
        For i As Integer = 0 To oFlangeItems.Count - 1
            oDerivedEdges = oFlangeItems(i).GetDerivedEdges
            For Each oEdge In oDerivedEdges
                Dim oSketchEntity As SketchEntity = oSketch.AddByProjectingEntity(oEdge)
                ' The tag is the flange's index in oFlangeItems, stored as text.
                ' FlangeItem_SketchEntities later matches it against CStr of each index, so both
                ' must use the same list order.
                Call SetAttribute(oSketchEntity.AttributeSets, "Tag", CStr(i))
                ProjectedEntities.Add(oSketchEntity)
            Next
        Next
        FlangeItem_SketchEntities(ProjectedEntities, "Projected", PlateNR)

        ' Create inner contour from outer to get Flange contours
        Dim ProjectedArea As Double
        Dim oProfil As Profile
        ' The profile of the projected loop gives the reference area before the offset. The
        ' projected lines are then made construction, so the next profile is formed by the offset
        ' lines alone.
        oProfil = oSketch.Profiles.AddForSolid
        ProjectedArea = oProfil.RegionProperties.Area
        For Each oEntity As SketchEntity In ProjectedEntities
            oEntity.Construction = True
        Next
        Dim oObjectColl1 As ObjectCollection
        oObjectColl1 = oApp.TransientObjects.CreateObjectCollection
        oObjectColl1.Add(ProjectedEntities(0))
        Dim oLines As SketchEntitiesEnumerator
        ' Only the first projected entity is passed, with the fourth argument True, so the offset
        ' follows the whole connected loop. The third argument picks the side.
        oLines = oSketch.OffsetSketchEntitiesUsingDistance(oObjectColl1, 0.01, True, True, True)
        oSketch.UpdateProfiles()

        oProfil = oSketch.Profiles.AddForSolid
        ' If the offset loop encloses less area than the projected loop, it went inward. It is
        ' then deleted and redone on the other side, so the contour ends up outside the projected
        ' edges.
        If ProjectedArea > oProfil.RegionProperties.Area Then
            For i As Integer = 1 To oLines.Count
                oLines.Item(i).Delete()
            Next
            oLines = oSketch.OffsetSketchEntitiesUsingDistance(oObjectColl1, 0.01, False, True, True)
        End If
        Dim ContourEntities As List(Of SketchEntity)
        ContourEntities = New List(Of SketchEntity)
        For Each oLine As SketchEntity In oLines
            ContourEntities.Add(oLine)
        Next

        ' Every tangent constraint in the sketch is deleted before the contour lines are tagged
        ' and given per-flange collinear, parallel and offset constraints.
        For Each oConstraint As GeometricConstraint In oGeoms
            If oConstraint.Type = ObjectTypeEnum.kTangentConstraintObject Then
                oConstraint.Delete()
            End If
        Next

        'Save
        LinkEntities(ProjectedEntities, ContourEntities)
        FlangeItem_SketchEntities(ContourEntities, "FlangeContour", PlateNR)

        'Create 1st dimensions from contour
        AddDimensionsToContour(oSketch, PlateNR)
        ' The update lets the contour dimension values set in AddDimensionsToContour move the
        ' geometry before centerlines are offset and compared against the contour.
        oDoc.Update()

        'create centerlines using offset
        Dim CenterLineEntities As New List(Of SketchEntity)
        For i As Integer = 0 To ProjectedEntities.Count - 1
            Dim AttribTag As Integer
            AttribTag = CInt(GetAttribute(ProjectedEntities(i).AttributeSets, "Tag"))
            ' Centerlines are made only for flanges with angle 0 whose tag lacks "open". Every
            ' other flange keeps an empty centerline list, which the dimension and hole steps
            ' skip.
            If oFlangeItems(AttribTag).GetFlangeAngle <> 0 Then Continue For
            If oFlangeItems(AttribTag).GetTag.Contains("open") Then Continue For

            oObjectColl1.Clear()
            oObjectColl1.Add(ProjectedEntities(i))
            ' Example: a flange length of 40 and a GetGatAfstandFlens value of 15 put the
            ' centerline 25 from the projected edge.
            Dim CenterLineDistance As Double = CDbl(oFlangeItems(AttribTag).GetFlangeLength) - Globals.ThicknessTable.GetGatAfstandFlens

            oLines = oSketch.OffsetSketchEntitiesUsingDistance(oObjectColl1, CenterLineDistance, True, False, True) '<< length of line
            ' These casts require every projected entity of a straight closed flange to be a
            ' SketchLine.
            Dim oProjectedLine As SketchLine = ProjectedEntities(i)
            Dim oNewLine As SketchLine = oLines(1)
            Dim ContourLine As SketchLine = oFlangeItems(AttribTag).GetFlangeContourEntities(0)
            Dim Dist1 As Double = oNewLine.Geometry.MidPoint.DistanceTo(ContourLine.Geometry.MidPoint)
            Dim Dist2 As Double = oProjectedLine.Geometry.MidPoint.DistanceTo(ContourLine.Geometry.MidPoint)
            ' The centerline must lie between the projected edge and the contour. Example: if the
            ' projected midpoint is 5 from the first contour line's midpoint and the new line's
            ' midpoint is 8, the offset went the wrong way and is redone on the other side.
            If Dist1 > Dist2 Then
                oNewLine.Delete()
                oLines = oSketch.OffsetSketchEntitiesUsingDistance(oObjectColl1, CenterLineDistance, False, False, True) '<< length of line
                oNewLine = oLines(1)
            End If
            CenterLineEntities.Add(oNewLine)
            ' Two construction lines join the centerline ends to the projected line ends and are
            ' held perpendicular to it. This keeps the centerline level with the projected line's
            ' ends when its dimension later moves it.
            Dim ConstrLine1 As SketchLine = oSketch.SketchLines.AddByTwoPoints(oNewLine.StartSketchPoint, ProjectedEntities(i).StartSketchPoint)
            Dim ConstrLine2 As SketchLine = oSketch.SketchLines.AddByTwoPoints(oNewLine.EndSketchPoint, ProjectedEntities(i).EndSketchPoint)
            ConstrLine1.Construction = True
            ConstrLine2.Construction = True

            'perpendicular copy lines
            oGeoms.AddPerpendicular(ConstrLine1, ProjectedEntities(i), True, True)
            oGeoms.AddPerpendicular(ConstrLine2, ProjectedEntities(i), True, True)
        Next

        For Each oLine As SketchEntity In CenterLineEntities
            oLine.Construction = True
        Next
        ' Centerlines get their tags the same nearest-midpoint way as the contour lines, and are
        ' then handed to the flanges and dimensioned.
        LinkEntities(ProjectedEntities, CenterLineEntities)
        FlangeItem_SketchEntities(CenterLineEntities, "CenterLine", PlateNR)
        AddDimensionsToCenterlines(oSketch, PlateNR)
        oDoc.Update()

        ' Holes go in last because they are placed along centerlines whose offset dimensions are
        ' now set. The final profile and update rebuild the sketch before edit mode is left.
        AddCenterHoles(oSketch, PlateNR)
        oSketch.UpdateProfiles()

        oProfil = oSketch.Profiles.AddForSolid
        oDoc.Update()
        oSketch.ExitEdit()
    End Sub

    ''' <summary>
    ''' Places hole center points along each centerline of every closed flange whose centerline
    ''' dimension exists and is not 0. Each point is coincident with its centerline and dimensioned
    ''' from the previous point; the first is dimensioned from the centerline start.
    ''' </summary>
    Public Shared Sub AddCenterHoles(oSketch As PlanarSketch, PlateNR As Integer)
        Dim oGeoms As GeometricConstraints = oSketch.GeometricConstraints
        Dim oDimens As DimensionConstraints = oSketch.DimensionConstraints
        Dim oFlanges As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems

        For i As Integer = 0 To oFlanges.Count - 1
            If oFlanges(i).GetTag.Contains("open") Then Continue For 'geen gat in open flens

            If oFlanges(i).GetCenterLineDimension Is Nothing Then Continue For
            If oFlanges(i).GetCenterLineDimension.Parameter.Value = 0 Then Continue For

            Dim CtrSketchLines As New List(Of SketchEntity)
            CtrSketchLines = oFlanges(i).GetCenterLineEntities()
            For j As Integer = 0 To CtrSketchLines.Count - 1
                ' Points run from the start point P1 toward the end point P0, and the centerline
                ' length Dist decides the pattern.
                Dim P1 As Point2d = CtrSketchLines(j).StartSketchPoint.Geometry 'P1 moet 100mm zijn
                Dim P0 As Point2d = CtrSketchLines(j).EndSketchPoint.Geometry
                Dim Dist As Double = P1.DistanceTo(P0)
                Dim AantalGaten As Integer = 0
                Dim HartOpHart As Double = 0
                Dim Afstand As Double = 0
                ' After this call, AantalGaten is read as the number of points, Afstand as the
                ' first point's distance from P1 and HartOpHart as the spacing of the rest.
                CalcHolePattern(Dist, AantalGaten, HartOpHart, Afstand)

                'create points along the centerline
                Dim TG As TransientGeometry = oApp.TransientGeometry
                Dim Line As LineSegment2d = TG.CreateLineSegment2d(P1, P0)
                ' Direction is a unit vector, so scaling it by Afstand gives a point exactly
                ' Afstand along the line from P1.
                Dim Vect As Vector2d = Line.Direction.AsVector
                Vect.ScaleBy(Afstand)
                Dim PointX As Point2d = TG.CreatePoint2d(P1.X + Vect.X, P1.Y + Vect.Y)
                ' The True argument makes the sketch point a hole center.
                Dim SketchPoint As SketchPoint = oSketch.SketchPoints.Add(PointX, True)
                oGeoms.AddCoincident(SketchPoint, CtrSketchLines(j))
                ' The text point, 1 unit right and up from the start point, only places the
                ' dimension's label; the dimension itself fixes the first point's distance from
                ' the centerline start.
                oDimens.AddTwoPointDistance(CtrSketchLines(j).StartSketchPoint, SketchPoint, DimensionOrientationEnum.kAlignedDim, TG.CreatePoint2d(CtrSketchLines(j).StartSketchPoint.Geometry.X + 1, CtrSketchLines(j).StartSketchPoint.Geometry.Y + 1), False)
                Dim SkPt1 As SketchPoint = SketchPoint
                Dim SkPt2 As SketchPoint = Nothing
                ' The first point is placed even when AantalGaten is 0 or 1; in that case this
                ' loop adds nothing.
                For k As Integer = 1 To AantalGaten - 1
                    'create all other points
                    Vect = Line.Direction.AsVector
                    ' The first point is at Afstand from P1, and each further point is HartOpHart
                    ' farther along. With Afstand 50, HartOpHart 100 and AantalGaten 3, points fall
                    ' at 50, 150 and 250.
                    Vect.ScaleBy(Afstand + HartOpHart * k)
                    PointX = TG.CreatePoint2d(P1.X + Vect.X, P1.Y + Vect.Y)
                    ' SkPt1 trails one point behind, so each new point is dimensioned to the point
                    ' before it rather than to P1.
                    If SkPt2 IsNot Nothing Then SkPt1 = SkPt2
                    SkPt2 = oSketch.SketchPoints.Add(PointX, True)
                    oGeoms.AddCoincident(SkPt2, CtrSketchLines(j))
                    oDimens.AddTwoPointDistance(SkPt1, SkPt2, DimensionOrientationEnum.kAlignedDim, TG.CreatePoint2d(SkPt2.Geometry.X + 1, SkPt2.Geometry.Y + 1), False)
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Gives every secondary entity the Tag of the primary entity whose midpoint is nearest its
    ''' own. Both lists must hold SketchLines. Ties go to the earlier primary because the test is
    ''' strict.
    ''' </summary>
    Public Shared Sub LinkEntities(PrimaryEntities As List(Of SketchEntity), SecondaryEntities As List(Of SketchEntity))
        'secondaryentities krijgt tag van closest primaryentity
        For Each oSecondaryEntity As SketchEntity In SecondaryEntities
            ' 99999 is the start value, so only a primary closer than that can win.
            Dim shortestDistance As Double = 99999
            Dim closestLine As SketchEntity = Nothing
            Dim closestEntityTag As String = ""
            For Each oPrimaryEntity As SketchEntity In PrimaryEntities
                Dim oFirstLine As SketchLine = oSecondaryEntity
                Dim oSecondLine As SketchLine = oPrimaryEntity
                Dim dist As Double = oFirstLine.Geometry.MidPoint.DistanceTo(oSecondLine.Geometry.MidPoint)
                If dist < shortestDistance Then
                    shortestDistance = dist
                    ' closestLine is always the secondary itself; only the tag changes as nearer
                    ' primaries are found.
                    closestLine = oSecondaryEntity
                    closestEntityTag = GetAttribute(oPrimaryEntity.AttributeSets, "Tag")
                End If
            Next
            SetAttribute(closestLine.AttributeSets, "Tag", closestEntityTag)
        Next
    End Sub

    ''' <summary>
    ''' Splits entities by tag: flange i receives every entity whose Tag equals CStr(i), and the
    ''' type string chooses which list is replaced. A flange with no match gets an empty list,
    ''' entities whose tag matches no index are dropped, and an unknown type changes nothing.
    ''' Example: tags "0","1","0" give flange 0 two entities and flange 1 one.
    ''' </summary>
    Public Shared Sub FlangeItem_SketchEntities(oEntities As List(Of SketchEntity), type As String, PlateNR As Integer)
        Dim oFlanges As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems()
        For i As Integer = 0 To oFlanges.Count - 1
            Dim TagEntities As New List(Of SketchEntity)
            For Each oEntity As SketchEntity In oEntities
                Dim AttribTag As String = GetAttribute(oEntity.AttributeSets, "Tag")
                If AttribTag = CStr(i) Then TagEntities.Add(oEntity)
            Next
            If type = "FlangeContour" Then oFlanges(i).SetFlangeContourEntities(TagEntities)
            If type = "Projected" Then oFlanges(i).SetProjectedEntities(TagEntities)
            If type = "CenterLine" Then oFlanges(i).SetCenterLineEntities(TagEntities)
        Next
    End Sub

    ''' <summary>
    ''' Runs two passes. The first ties each flange's contour lines collinear, parallel to the first
    ''' projected line and dimensioned from it; the second drives those dimensions, so every
    ''' constraint exists before any value changes.
    ''' </summary>
    Public Shared Sub AddDimensionsToContour(oSketch As PlanarSketch, PlateNR As Integer)
        Dim oFlanges As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        Dim TG As TransientGeometry = oApp.TransientGeometry
        Dim oGeoms As GeometricConstraints = oSketch.GeometricConstraints
        Dim oDimens As DimensionConstraints = oSketch.DimensionConstraints
        For i As Integer = 0 To oFlanges.Count - 1
            Dim oSource, oContour As New List(Of SketchEntity)
            oSource = oFlanges(i).GetProjectedEntities
            oContour = oFlanges(i).GetFlangeContourEntities
            If oContour.Count > 1 Then
                For j As Integer = 1 To oContour.Count - 1
                    oGeoms.AddCollinear(oContour(0), oContour(j), True, True)
                Next
            End If
            oGeoms.AddParallel(oContour(0), oSource(0), True, True)
            ' If the offset dimension can't be added, the error is swallowed and the flange keeps
            ' whatever contour dimension it had. The second pass skips the flange when that
            ' dimension is Nothing.
            Try
                Dim oDim As DimensionConstraint
                oDim = oDimens.AddOffset(oSource(0), oContour(0), oSource(0).StartSketchPoint.Geometry, False, False)
                oFlanges(i).SetFlangeContourDimension(oDim)
            Catch ex As Exception
            End Try
        Next
        For i As Integer = 0 To oFlanges.Count - 1
            Dim oDim As DimensionConstraint = Nothing
            oDim = oFlanges(i).GetFlangeContourDimension
            If oDim Is Nothing Then Continue For
            ' Straight closed flanges get their flange length as the offset. Open or angled
            ' flanges get 0, which puts the contour on the projected edge.
            If oFlanges(i).GetFlangeAngle = 0 Then
                If oFlanges(i).GetTag.Contains("open") Then
                    oDim.Parameter.Value = 0
                Else
                    oDim.Parameter.Value = CDbl(oFlanges(i).GetFlangeLength)
                End If
            Else
                oDim.Parameter.Value = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors AddDimensionsToContour for centerlines, skipping flanges that BaseSketch gave no
    ''' centerline. There is no Try here, so a failing offset dimension raises its error to the
    ''' caller.
    ''' </summary>
    Public Shared Sub AddDimensionsToCenterlines(oSketch As PlanarSketch, PlateNR As Integer)
        Dim oFlanges As List(Of FlangeItem) = PlateItems(PlateNR).GetFlangeItems
        Dim oGeoms As GeometricConstraints = oSketch.GeometricConstraints
        Dim oDimens As DimensionConstraints = oSketch.DimensionConstraints
        For i As Integer = 0 To oFlanges.Count - 1
            Dim oSource, oCenterline As New List(Of SketchEntity)
            oSource = oFlanges(i).GetProjectedEntities
            oCenterline = oFlanges(i).GetCenterLineEntities
            If oCenterline.Count = 0 Then Continue For

            If oCenterline.Count > 1 Then
                For j As Integer = 1 To oCenterline.Count - 1
                    oGeoms.AddCollinear(oCenterline(0), oCenterline(j), True, True)
                Next
            End If
            Dim oDim As DimensionConstraint
            oDim = oDimens.AddOffset(oSource(0), oCenterline(0), oSource(0).StartSketchPoint.Geometry, False, False)
            oFlanges(i).SetCenterLineDimension(oDim)
        Next
        For i As Integer = 0 To oFlanges.Count - 1
            Dim oDim As DimensionConstraint = Nothing
            oDim = oFlanges(i).GetCenterLineDimension
            If oDim Is Nothing Then Continue For
            If oFlanges(i).GetFlangeAngle = 0 Then
                ' This is the same distance BaseSketch used for the offset, so the dimension holds
                ' the centerline where it was placed. A value of 0 makes AddCenterHoles skip the
                ' flange.
                oDim.Parameter.Value = CDbl(oFlanges(i).GetFlangeLength) - Globals.ThicknessTable.GetGatAfstandFlens
            Else
                oDim.Parameter.Value = 0
            End If
        Next
    End Sub

End Class
