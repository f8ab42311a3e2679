Imports Inventor

''' <summary>
''' Each test drives a whole build from a text part description and then reads the assembly the run
''' produced.
''' </summary>
Public Class BuildTests
    ''' <summary>
    ''' Tags are applied to the skeleton before the builder opens, so they are in place when Start
    ''' is pressed.
    ''' </summary>
    Function Run(partText As String, Optional tags As Action(Of SurfaceBody) = Nothing) As Inventor.Application
        Dim app = StartHost(partText)
        If tags IsNot Nothing Then tags(Part(app))
        Dim form = OpenBuilder(app)
        form.Button_Start.PerformClick()
        form.Close()
        Return app
    End Function

    Shared Function Assembly(app As Inventor.Application) As AssemblyDocument
        ' Single() makes the lookup fail the test when the run left no assembly or more than one.
        Return app.Documents.Cast(Of Document).OfType(Of AssemblyDocument).Single()
    End Function

    <Fact>
    Public Sub FlatPlateBuildsOnePartWithBorderHolesAndRounds()
        Dim app = Run(FlatPlate)
        Dim occurrence As ComponentOccurrence = Assembly(app).ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence).Single()
        Dim features = occurrence.Definition.Features
        Dim face As FaceFeature = features.FaceFeatures(1)
        ' The skeleton face is 40 by 30, so the asserted 52 by 42 face is 12 larger in each
        ' direction.
        Assert.Equal(52 * 42, face.Area, 6)
        Dim hole As HoleFeature = features.HoleFeatures(1)
        Assert.Equal(1.4, hole.Diameter)
        ' Six holes come from one sketch-driven pattern, and the four rounded edges get radius
        ' 1.0.
        Assert.Equal(6, features.SketchDrivenPatternFeatures(1).ElementCount)
        Dim round As CornerRoundFeature = features.CornerRoundFeatures(1)
        Assert.Equal(4, round.Definition.EdgeSets.Single().edges.Count)
        Assert.Equal(1.0, round.Definition.EdgeSets.Single().radius)
    End Sub

    <Fact>
    Public Sub ChecksStopTheRunBeforeAnythingIsBuilt()
        ' Each case starts its own host; unsaved blanks FullFileName so the document counts as
        ' never saved, and answer is the text of the message-box button that gets clicked.
        Dim Check = Function(partText As String, unsaved As Boolean, answer As String)
                        Dim app = StartHost(partText)
                        If unsaved Then app.ActiveDocument.FullFileName = ""
                        Dim form = OpenBuilder(app)
                        Dim messages = Answering(Sub() form.Button_Start.PerformClick(), answer)
                        form.Close()
                        ' One document afterwards means no assembly or part was created.
                        Assert.Equal(1, app.Documents.Count)
                        Return messages.Single()
                    End Function
        Assert.Equal("Save first", Check(FlatPlate, True, "OK"))
        ' Without the SheetMetal line, the part is not sheet metal.
        Assert.Equal("Convert document to sheetmetal", Check(FlatPlate.Replace("SheetMetal", ""), False, "OK"))
        ' 0.5 is an accepted thickness; 0.4 is not.
        Assert.Equal("Incorrect Thickness (valid = 3, 5, 10mm" & vbLf & "Please adjust and restart", Check(FlatPlate.Replace("0.5", "0.4"), False, "OK"))
        ' The plate becomes 40 by 3, which puts two edges under the warning's limit; answering No
        ' ends the run.
        Assert.StartsWith("Warning, Some edges are smaller than 40mm", Check(FlatPlate.Replace("0,30,0", "0,3,0").Replace("40,30,0", "40,3,0"), False, "No"))
    End Sub

    <Fact>
    Public Sub CancelStopsAfterThePartInProgress()
        ' Three plates are stacked at z 0, 10 and 20, and each is built as its own part.
        Dim plates = FlatPlate & vbLf & "Face 0,0,10 40,0,10 40,30,10 0,30,10" & vbLf & "Face 0,0,20 40,0,20 40,30,20 0,30,20"
        Dim app = StartHost(plates)
        Dim bar As ProgressBar = Nothing
        AddHandler app.ProgressBarCreated, Sub(b)
                                               bar = b
                                               ' Cancelling at step 2 still leaves two of the three
                                               ' occurrences: the part in progress is finished and
                                               ' no later one starts.
                                               AddHandler b.Updated, Sub() If b.Step = 2 AndAlso Not b.Closed Then b.Cancel()
                                           End Sub
        Dim form = OpenBuilder(app)
        form.Button_Start.PerformClick()
        form.Close()
        Assert.Equal(2, Assembly(app).ComponentDefinition.Occurrences.Count)
        Assert.Equal("Gebruiker heeft op cancel gedrukt, laatste onderdeel wordt afgerond", bar.Message)
        Assert.True(bar.Closed)
    End Sub

    ''' <summary>
    ''' Face 1 is the top at z 60, faces 2 to 5 are walls from z 35 to 60, faces 6 to 9 slope down
    ''' to a 12 by 10 bottom, and face 10 is that bottom.
    ''' </summary>
    Const Hopper As String = "Thickness 0.5" & vbLf & "SheetMetal" & vbLf &
        "Face -25,-20,60 25,-20,60 25,20,60 -25,20,60" & vbLf &
        "Face -25,-20,35 25,-20,35 25,-20,60 -25,-20,60" & vbLf &
        "Face 25,-20,35 25,20,35 25,20,60 25,-20,60" & vbLf &
        "Face 25,20,35 -25,20,35 -25,20,60 25,20,60" & vbLf &
        "Face -25,20,35 -25,-20,35 -25,-20,60 -25,20,60" & vbLf &
        "Face -6,-5,0 6,-5,0 25,-20,35 -25,-20,35" & vbLf &
        "Face 6,-5,0 6,5,0 25,20,35 25,-20,35" & vbLf &
        "Face 6,5,0 -6,5,0 -25,20,35 25,20,35" & vbLf &
        "Face -6,5,0 -6,-5,0 -25,-20,35 -25,20,35" & vbLf &
        "Face -6,-5,0 -6,5,0 6,5,0 6,-5,0"

    ''' <summary>
    ''' In both the funnel and the hopper, the first and last faces are the top and bottom
    ''' rectangles; once tagged open they become no part, so the funnel yields four parts from six
    ''' faces.
    ''' </summary>
    Shared Sub OpenTopAndBottom(body As SurfaceBody)
        Globals.SetAttribute(body.Faces(1).AttributeSets, "Tag", "open1")
        Globals.SetAttribute(body.Faces(body.Faces.Count).AttributeSets, "Tag", "open2")
    End Sub

    Shared Function Parts(app As Inventor.Application) As List(Of SheetMetalFeatures)
        Return Assembly(app).ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence).Select(Function(o) o.Definition.Features).ToList()
    End Function

    Shared Function Flanges(features As SheetMetalFeatures) As List(Of FlangeDefinition)
        Return features.FlangeFeatures.Cast(Of FlangeFeature).Select(Function(f) f.Definition).ToList()
    End Function

    <Fact>
    Public Sub FunnelBuildsOnePartPerSideWithFlangesOnItsSlopingEdges()
        Dim app = Run(Funnel, AddressOf OpenTopAndBottom)
        Dim skeleton As SurfaceBody = app.Documents(1).ComponentDefinition.SurfaceBodies(1)
        ' The expected angle is half the rounded angle between two neighbouring sides, subtracted
        ' from 180.
        Dim expected = 180 - Math.Round(Globals.CalculateAngle(skeleton.Faces(2), skeleton.Faces(3)), 2) / 2
        Assert.Equal(4, Parts(app).Count)
        For Each features In Parts(app)
            Assert.Equal(1, features.FaceFeatures.Count)
            Dim defs = Flanges(features)
            Assert.Equal(2, defs.Count)
            For Each d In defs
                Assert.Equal(Math.Round(expected, 2), d.Angle, 6)
                Assert.Equal(ManageFlangeItems.GetFlangeLength(Math.Round(expected, 2)), d.Length, 6)
                ' Different end heights place each flange on a sloping side edge, not on the level
                ' edges at the open top and bottom.
                Assert.NotEqual(d.Edge.StartVertex.Point.Z, d.Edge.StopVertex.Point.Z, 3)
            Next
            Assert.Equal(2, features.HoleFeatures.Count)
            Assert.Equal(2, features.SketchDrivenPatternFeatures.Count)
            Assert.Equal(1, features.CornerRoundFeatures.Count)
        Next
    End Sub

    <Fact>
    Public Sub JoinedSidesBuildAsOnePartWithoutAFlangeOnTheJoin()
        Dim app = Run(Funnel, Sub(body)
                                  OpenTopAndBottom(body)
                                  ' Tagging only the edge between faces 2 and 3 merges those two
                                  ' sides: three parts result, and the merged one keeps just its
                                  ' two outer flanges.
                                  Dim join = body.Edges.Cast(Of Edge).Single(Function(e) e.Faces.Cast(Of Face).Contains(body.Faces(2)) AndAlso e.Faces.Cast(Of Face).Contains(body.Faces(3)))
                                  Globals.SetAttribute(join.AttributeSets, "Tag", "join1")
                              End Sub)
        Dim joined = Parts(app).Single(Function(f) f.FaceFeatures.Count = 2)
        Assert.Equal(3, Parts(app).Count)
        Assert.Equal(2, Flanges(joined).Count)
        Assert.Equal({"Plaat 2:0", "Plaat 2:1"}, joined.FaceFeatures.Cast(Of FaceFeature).Select(Function(f) f.Name))
        ' Four sides joined all round make a ring, built once as one part.
        app = Run(Funnel, Sub(body)
                              OpenTopAndBottom(body)
                              ' Every edge off faces 1 and 6 is a sloping edge; joining all four
                              ' closes the sides into one ring part.
                              For Each e In body.Edges.Cast(Of Edge).Where(Function(x) Not x.Faces.Cast(Of Face).Contains(body.Faces(1)) AndAlso Not x.Faces.Cast(Of Face).Contains(body.Faces(6)))
                                  Globals.SetAttribute(e.AttributeSets, "Tag", "join")
                              Next
                          End Sub)
        Assert.Equal({"Plaat 2:0", "Plaat 2:1", "Plaat 2:2", "Plaat 2:3"}, Parts(app).Single().FaceFeatures.Cast(Of FaceFeature).Select(Function(f) f.Name))
    End Sub

    <Fact>
    Public Sub SlotTaggedSidesGetSlotsInTheirFlanges()
        Dim app = Run(Funnel, Sub(body)
                                  OpenTopAndBottom(body)
                                  For i = 2 To 5
                                      Globals.SetAttribute(body.Faces(i).AttributeSets, "Tag", "top" & i & "_slot")
                                  Next
                              End Sub)
        For Each features In Parts(app)
            Assert.Equal(0, features.HoleFeatures.Count)
            Assert.Equal(2, features.ExtrudeFeatures.Count)
            Assert.All(features.ExtrudeFeatures.Cast(Of ExtrudeFeature), Sub(x) Assert.Equal(PartFeatureExtentDirectionEnum.kPositiveExtentDirection, x.Definition.Direction))
            Assert.Equal(2, features.SketchDrivenPatternFeatures.Count)
        Next
    End Sub

    ''' <summary>
    ''' Builds the hopper, checks that no part keeps work points, user coordinate systems or
    ''' non-parametric base features, and returns the flanges whose edge ends differ in Z by under
    ''' 0.001.
    ''' </summary>
    Shared Function HopperFlangesOnLevelEdges(horizontal As Boolean) As List(Of FlangeFeature)
        Dim app = StartHost(Hopper)
        OpenTopAndBottom(Part(app))
        Dim form = OpenBuilder(app)
        form.CheckBox_Horizontalize.Checked = horizontal
        form.Button_Start.PerformClick()
        form.Close()
        For Each o As ComponentOccurrence In Assembly(app).ComponentDefinition.Occurrences
            Assert.Equal(0, o.Definition.WorkPoints.Count + o.Definition.UserCoordinateSystems.Count)
            Assert.Empty(o.Definition.Features.Cast(Of PartFeature).OfType(Of NonParametricBaseFeature))
        Next
        Return Assembly(app).ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence).SelectMany(Function(o) o.Definition.Features.FlangeFeatures.Cast(Of FlangeFeature)) _
            .Where(Function(f) Math.Abs(f.Definition.Edge.StartVertex.Point.Z - f.Definition.Edge.StopVertex.Point.Z) < 0.001).ToList()
    End Function

    <Fact>
    Public Sub HorizontalFlangesLevelTheFlangesOnLevelEdgesAndLeaveNoHelpers()
        Dim plain = HopperFlangesOnLevelEdges(False)
        Dim levelled = HopperFlangesOnLevelEdges(True)
        ' Walls meet the sloping plates along four level edges at z 35, and each side gets one
        ' flange there: eight in all.
        Assert.Equal(8, levelled.Count)
        Assert.All(plain, Sub(f) Assert.NotEqual(90.0, f.Definition.Angle))
        For Each f In levelled
            Dim normal(2) As Double
            f.Faces(1).Evaluator.GetNormal({0.0, 0.0}, normal)
            Assert.Equal(1.0, Math.Abs(normal(2)), 6)
        Next
        ' The walls (faces 2-5) are built first; the sloping plates lean 23.2 and 28.5 degrees out.
        Assert.Equal({90.0, 90.0, 90.0, 90.0, 66.8, 61.5, 66.8, 61.5}, levelled.Select(Function(f) f.Definition.Angle))
    End Sub

    <Fact>
    Public Sub OpenBoxBuildsEveryPlateWithoutFlangesOnItsRim()
        Dim app = Run("Thickness 0.5" & vbLf & "SheetMetal" & vbLf &
            "Face 0,0,0 0,30,0 40,30,0 40,0,0" & vbLf &
            "Face 0,0,0 40,0,0 40,0,20 0,0,20" & vbLf &
            "Face 40,0,0 40,30,0 40,30,20 40,0,20" & vbLf &
            "Face 40,30,0 0,30,0 0,30,20 40,30,20" & vbLf &
            "Face 0,30,0 0,0,0 0,0,20 0,30,20")
        ' With no top, the floor has flanges on all four edges and each wall on only three,
        ' because its rim edge at z 20 has no neighbour.
        Assert.Equal({4, 3, 3, 3, 3}, Parts(app).Select(Function(f) f.FlangeFeatures.Count))
        ' Floor and walls meet at 270 degrees, which halves to 135, so every flange is at 180 -
        ' 135 = 45.
        Assert.All(Parts(app).SelectMany(AddressOf Flanges), Sub(d) Assert.Equal(180 - 270 / 2, d.Angle))
    End Sub
End Class
