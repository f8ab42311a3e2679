Imports Inventor

Public Class FlangeRulesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts at thickness 0.5 with no
    ''' PlateItems.
    ''' </summary>
    Sub New()
        UseThickness(0.5)
        Globals.PlateItems.Clear()
    End Sub

    <Fact>
    Public Sub PlateAndNeighbourTagsChooseTheFlangeAngle()
        ' Two faces share the edge at x 40: a flat plate and a plate rising to z 20.
        Dim app = StartHost("Thickness 0.5" & vbLf & "Face 0,0,0 40,0,0 40,30,0 0,30,0" & vbLf & "Face 40,30,0 40,0,0 60,0,20 60,30,20")
        Globals.oApp = app
        Globals.osel = app.ActiveDocument.SelectSet
        Dim body = Part(app)
        Dim a = Math.Round(Globals.CalculateAngle(body.Faces(1), body.Faces(2)), 2)
        ' AngleFor retags both faces, rebuilds PlateItems as one plate on face 1, runs
        ' Initialize(0) and returns the angle of the flange facing face 2.
        Dim AngleFor = Function(plate As String, neighbour As String)
                           Globals.SetAttribute(body.Faces(1).AttributeSets, "Tag", plate)
                           Globals.SetAttribute(body.Faces(2).AttributeSets, "Tag", neighbour)
                           Globals.PlateItems.Clear()
                           Globals.PlateItems.Add(New PlateItem())
                           Globals.PlateItems(0).SetDerivedFace(body.Faces(1))
                           Globals.PlateItems(0).SetFaceTag(Globals.FindKeyWord(plate))
                           ManageFlangeItems.Initialize(0)
                           Return Globals.PlateItems(0).GetFlangeItems().Single(Function(f) f.GetNeighbourFace() Is body.Faces(2)).GetFlangeAngle()
                       End Function
        ' Plain tags halve the corner; for a = 225, this gives 180 - 112.5 = 67.5.
        Assert.Equal(180 - a / 2, AngleFor("x", "y"))
        ' A top or flat plate against an entry or slot neighbour mirrors the excess over 180: for
        ' a = 225, that is 180 - 45 = 135.
        Assert.Equal(180 - (a - 180), AngleFor("top1", "entry1"))
        Assert.Equal(180 - (a - 180), AngleFor("flat1", "top2_slot"))
        ' A top plate beside an open or untagged neighbour gets angle 0, while an entry plate
        ' takes the full angle.
        Assert.Equal(0.0, AngleFor("top1", "open1"))
        Assert.Equal(0.0, AngleFor("top1", "y"))
        Assert.Equal(a, AngleFor("entry1", "top1"))
    End Sub

    ''' <summary>
    ''' Appends one plate tagged none with a single flange item; the constructor's clear makes it
    ''' index 0.
    ''' </summary>
    Function Flange(neighbourAngle As Double) As FlangeItem
        Globals.PlateItems.Add(New PlateItem())
        Globals.PlateItems(0).SetFaceTag("none")
        Globals.PlateItems(0).AddFlangeItem()
        Dim f = Globals.PlateItems(0).GetFlangeItems()(0)
        f.SetNeighbourAngle(neighbourAngle)
        Return f
    End Function

    <Fact>
    Public Sub FlangeLengthTakesTheShorterOnAnOpenCornerAndTheLongerOnAClosedOne()
        Dim f = Flange(200)
        ' With neighbour angle 200, the flange keeps 60 and takes the shorter of the lengths for
        ' 60 and 100.
        ManageFlangeItems.AdjustFlangeAngleAndLength(0, 60, 0)
        Assert.Equal(Math.Min(ManageFlangeItems.GetFlangeLength(60), ManageFlangeItems.GetFlangeLength(100)), CDbl(f.GetFlangeLength()))
        Assert.Equal(60.0, f.GetFlangeAngle())
        f.SetNeighbourAngle(100)
        ManageFlangeItems.AdjustFlangeAngleAndLength(0, 60, 0)
        ' At neighbour angle 100, the length is the longer of those for 60 and 200.
        Assert.Equal(Math.Max(ManageFlangeItems.GetFlangeLength(60), ManageFlangeItems.GetFlangeLength(200)), CDbl(f.GetFlangeLength()))
    End Sub

    <Fact>
    Public Sub SeamEdgesPairWithTheNeighbourEndOnTheStartPoint()
        Dim app = StartHost(Funnel)
        Dim edges = Part(app).Edges
        Dim main As New FlangeItem(), other As New FlangeItem()
        main.SetStartSeamEdge(edges(1))
        main.SetDerivedStartPoint(New Inventor.Point(1, 2, 3))
        other.SetStartSeamEdge(edges(2))
        other.SetStopSeamEdge(edges(3))
        ' This start point differs from main's by 0.001 in Z yet still matches it, pairing edges 1
        ' and 2.
        other.SetDerivedStartPoint(New Inventor.Point(1, 2, 3.001))
        other.SetDerivedStopPoint(New Inventor.Point(9, 9, 9))
        Assert.Equal({edges(1), edges(2)}, PlateFinish.CollectSeamEdges(main, other))
        other.SetDerivedStartPoint(New Inventor.Point(9, 9, 9))
        other.SetDerivedStopPoint(New Inventor.Point(1, 2, 3))
        ' A match on the stop point pairs main's edge with the neighbour's stop seam edge instead.
        Assert.Equal({edges(1), edges(3)}, PlateFinish.CollectSeamEdges(main, other))
        other.SetDerivedStopPoint(New Inventor.Point(1, 2, 4))
        ' A stop point 1 away matches nothing, leaving only main's own edge.
        Assert.Equal({edges(1)}, PlateFinish.CollectSeamEdges(main, other))
    End Sub

    <Fact>
    Public Sub CornerRoundRadiusChoosesTheDefaultSetItsOwnSetOrNone()
        Dim hinge = "Thickness 0.5" & vbLf & "Face 0,0,0 40,0,0 40,30,0 0,30,0" & vbLf & "Face 60,30,20 60,0,20 40,0,0 40,30,0"
        Dim app = StartHost(hinge)
        Globals.oApp = app
        Dim body = Part(app)
        ' This is the tangent of half the outside angle between the hinge faces.
        Dim tangent = Math.Tan((360 - Globals.CalculateAngle(body.Faces(1), body.Faces(2))) / 2 * Math.PI / 180)
        Dim edge = body.Faces(1).Edges.Cast(Of Edge).Single(Function(e) e.Faces.Count = 2)
        Dim main As New FlangeItem(), neighbour As New FlangeItem()
        main.SetFlangeAngle(90) : main.SetFlangeLength(5)
        neighbour.SetFlangeAngle(0) : neighbour.SetFlangeLength(1)
        Dim Round = Function(radius As Double, m As FlangeItem, n As FlangeItem)
                        ' Puts a 2 by 2 face at z -d, where d = radius / tangent, and uses it as
                        ' both flanges' top face.
                        Dim d = radius / tangent
                        Dim far = StartHost(String.Format(Globalization.CultureInfo.InvariantCulture, "Face 39,14,{0} 41,14,{0} 41,16,{0} 39,16,{0}", -d))
                        n.SetTopFace(Part(far).Faces(1))
                        m.SetTopFace(Part(far).Faces(1))
                        Globals.oApp = app
                        Dim edges As New EdgeCollection()
                        Dim definition As New CornerRoundDefinition()
                        PlateFinish.ProcessCornerRound(m, n, edge, edges, definition)
                        Return Tuple.Create(edges.Count, definition.EdgeSets.Select(Function(x) x.radius).ToArray())
                    End Function
        ' Radius 2 adds the edge to the shared collection with no edge set of its own; 0.5 gets
        ' its own set instead; 0.05 gets neither; swapping main and neighbour also gives neither.
        Assert.Equal(Tuple.Create(1, New Double() {}), Round(2, main, neighbour))
        Dim own = Round(0.5, main, neighbour)
        Assert.Equal(0, own.Item1)
        Assert.Equal({0.5}, own.Item2)
        Assert.Equal(Tuple.Create(0, New Double() {}), Round(0.05, main, neighbour))
        Assert.Equal(Tuple.Create(0, New Double() {}), Round(2, neighbour, main))
    End Sub
End Class
