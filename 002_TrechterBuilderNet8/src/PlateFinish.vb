' Adds finishing features to the sheet-metal part after the flange features and their edges are in
' place. CreateCornerSeams gathers the flange items of all plates. Where both a flange and its
' start neighbour have a feature, it seams the two seam edges that meet at their shared point,
' using a 0.1 gap. CreateCornerRound builds one corner-round definition from CornerRoundEdges at
' the GetAfronding radius, collects corner edges of flanges whose neighbour has no feature, and
' lets ProcessCornerRound size edges where both have one. Failures when adding either feature are
' ignored.
Imports Inventor

Public Class PlateFinish

    Public Shared Sub CreateCornerSeams()

        Dim oCompDef As SheetMetalComponentDefinition = oDoc.ComponentDefinition
        Dim oSheetFeatures As SheetMetalFeatures = oCompDef.Features

        'retrieve flangeItems
        Dim oFlangeItems As New List(Of FlangeItem)
        For i As Integer = 0 To PlateItems.Count - 1
            oFlangeItems.AddRange(PlateItems(i).GetFlangeItems)
        Next

        For j As Integer = 0 To oFlangeItems.Count - 1

            If oFlangeItems(j).GetFlange Is Nothing Then
                Continue For
            End If

            'create seamEdge corner for start
            Dim NeighbourFlange As FlangeItem = oFlangeItems(j).GetStartNeighbourFlange
            If oFlangeItems(j).GetStartNeighbourFlange.GetFlange IsNot Nothing Then
                Dim CornerEdges As New List(Of Edge)
                CornerEdges.AddRange(CollectSeamEdges(oFlangeItems(j), NeighbourFlange))
                Dim oEdgeCollection As EdgeCollection = oApp.TransientObjects.CreateEdgeCollection
                ' Relies on CollectSeamEdges having matched a neighbour endpoint, so that a second
                ' edge is present.
                oEdgeCollection.Add(CornerEdges(0))
                oEdgeCollection.Add(CornerEdges(1))
                Dim CornrDef As CornerDefinition

                CornrDef = oSheetFeatures.CornerFeatures.CreateCornerDefinition(oEdgeCollection, False)
                CornrDef.GapWidth = 0.1

                ' A corner that Inventor refuses to build is skipped, and the loop continues with
                ' the next flange.
                Try
                    oSheetFeatures.CornerFeatures.Add(CornrDef)
                Catch
                End Try

            End If
        Next

    End Sub

    ''' <summary>
    ''' The main flange's start seam edge always comes first. The neighbour's start seam edge
    ''' follows if its derived start point coincides with the main start point to two decimals;
    ''' otherwise its stop seam edge follows if its stop point coincides. When neither matches, only
    ''' one edge is returned.
    ''' </summary>
    Public Shared Function CollectSeamEdges(ByVal MainFlange As FlangeItem, ByVal neighbourFlange As FlangeItem) As List(Of Edge)

        Dim CornerEdges As New List(Of Edge)
        CornerEdges.Add(MainFlange.GetStartSeamEdge)
        Dim oStartPointMain As Point = MainFlange.GetDerivedStartPoint
        Dim oStartPoint As Point = neighbourFlange.GetDerivedStartPoint
        Dim oStopPoint As Point = neighbourFlange.GetDerivedStopPoint

        If Math.Round(oStartPoint.DistanceTo(oStartPointMain), 2) = 0 Then
            CornerEdges.Add(neighbourFlange.GetStartSeamEdge)
        ElseIf Math.Round(oStopPoint.DistanceTo(oStartPointMain), 2) = 0 Then
            CornerEdges.Add(neighbourFlange.GetStopSeamEdge)
        End If

        Return CornerEdges

    End Function


    Public Shared Sub CreateCornerRound()
        Dim oCompDef As SheetMetalComponentDefinition = oDoc.ComponentDefinition
        Dim oSheetFeatures As SheetMetalFeatures = oCompDef.Features
        Dim oEdgeCollection As EdgeCollection = oApp.TransientObjects.CreateEdgeCollection
        Dim CornRDef As CornerRoundDefinition

        For j As Integer = 0 To CornerRoundEdges.Count - 1
            oEdgeCollection.Add(CornerRoundEdges(j))
        Next

        ' The definition is created before the loop, with the globally collected edges and the
        ' standard GetAfronding radius.
        CornRDef = oSheetFeatures.CornerRoundFeatures.CreateCornerRoundDefinition(oEdgeCollection, Globals.ThicknessTable.GetAfronding)

        For k As Integer = 0 To PlateItems.Count - 1
            Dim oPlateItem As PlateItem = PlateItems(k)
            Dim oFlangeItems As List(Of FlangeItem) = oPlateItem.GetFlangeItems
            For i As Integer = 0 To oFlangeItems.Count - 1

                If oFlangeItems(i).GetFlange Is Nothing Then
                    Continue For
                End If
                Dim FlangeItemStart As FlangeItem = oFlangeItems(i).GetStartNeighbourFlange
                Dim FlangeItemStop As FlangeItem = oFlangeItems(i).GetStopNeighbourFlange
                Dim StartCornerEdge As Edge = oFlangeItems(i).GetStartCornerEdge
                Dim StopCornerEdge As Edge = oFlangeItems(i).GetStopCornerEdge


                'check StartNeighbour face anglers
                If FlangeItemStart.GetFlange Is Nothing Then
                    ' A corner next to a neighbour without a flange feature goes into the
                    ' standard-radius collection.
                    oEdgeCollection.Add(StartCornerEdge)
                Else
                    ProcessCornerRound(oFlangeItems(i), FlangeItemStart, StartCornerEdge, oEdgeCollection, CornRDef)
                End If

                'check StopNeighbour face anglers
                If FlangeItemStop.GetFlange Is Nothing Then
                    oEdgeCollection.Add(StopCornerEdge)
                Else
                    ProcessCornerRound(oFlangeItems(i), FlangeItemStop, StopCornerEdge, oEdgeCollection, CornRDef)
                End If

            Next
        Next

        Try
            oSheetFeatures.CornerRoundFeatures.Add(CornRDef)
        Catch
        End Try

    End Sub

    Public Shared Sub ProcessCornerRound(ByVal MainFlange As FlangeItem, ByVal neighbour As FlangeItem, ByVal edge As Edge, ByRef oEdges As EdgeCollection, ByRef cornerdef As CornerRoundDefinition)
        ' Height is the sine of the angle times the flange length plus the cosine times the
        ' thickness. Example: at 90 degrees it is just the length; at 0 it is just the thickness.
        Dim NeighbourHoogte As Double = Math.Sin(neighbour.GetFlangeAngle * Math.PI / 180) * neighbour.GetFlangeLength + Math.Sin((90 - neighbour.GetFlangeAngle) * Math.PI / 180) * dblThickness
        Dim MainHoogte As Double = Math.Sin(MainFlange.GetFlangeAngle * Math.PI / 180) * MainFlange.GetFlangeLength + Math.Sin((90 - MainFlange.GetFlangeAngle) * Math.PI / 180) * dblThickness
        Dim dblDistance As Double = oApp.MeasureTools.GetMinimumDistance(neighbour.GetTopFace, edge)

        ' Only the higher of the two flanges rounds its corner edge.
        If MainHoogte > NeighbourHoogte Then

            ' Example: a face angle of 270 gives a half angle of 45, whose tangent is 1, so the
            ' radius equals the measured distance. A face angle of 90 gives 135, whose tangent is
            ' negative, so nothing is added.
            Dim HalfAngle As Double = (360 - CalculateAngle(edge.Faces(1), edge.Faces(2))) / 2

            Dim dblAfronding As Double = Math.Round(Math.Tan(HalfAngle * Math.PI / 180) * dblDistance, 2)

            ' A radius above the standard adds the edge to the standard-radius collection. A
            ' radius above 0.1 but not above the standard gets its own edge set at that radius. A
            ' radius of 0.1 or less leaves the edge unrounded.
            If dblAfronding > Globals.ThicknessTable.GetAfronding Then

                oEdges.Add(edge)
            ElseIf dblAfronding > 0.1 Then
                'define rest sheet in to cornerRound
                Dim oEdgeColl As EdgeCollection = oApp.TransientObjects.CreateEdgeCollection
                oEdgeColl.Add(edge)
                cornerdef.AddEdgeSet(oEdgeColl, dblAfronding)
            End If
        End If


    End Sub

End Class
