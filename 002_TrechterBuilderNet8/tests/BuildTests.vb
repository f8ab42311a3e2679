Imports Inventor

Public Class BuildTests
    Function Run(partText As String, Optional tags As Action(Of SurfaceBody) = Nothing) As Inventor.Application
        Dim app = StartHost(partText)
        If tags IsNot Nothing Then tags(Part(app))
        Dim form = OpenBuilder(app)
        form.Button_Start.PerformClick()
        form.Close()
        Return app
    End Function

    Shared Function Assembly(app As Inventor.Application) As AssemblyDocument
        Return app.Documents.Cast(Of Document).OfType(Of AssemblyDocument).Single()
    End Function

    <Fact>
    Public Sub FlatPlateBuildsOnePartWithBorderHolesAndRounds()
        Dim app = Run(FlatPlate)
        Dim occurrence As ComponentOccurrence = Assembly(app).ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence).Single()
        Dim features = occurrence.Definition.Features
        Dim face As FaceFeature = features.FaceFeatures(1)
        Assert.Equal(52 * 42, face.Area, 6)
        Dim hole As HoleFeature = features.HoleFeatures(1)
        Assert.Equal(1.4, hole.Diameter)
        Assert.Equal(6, features.SketchDrivenPatternFeatures(1).ElementCount)
        Dim round As CornerRoundFeature = features.CornerRoundFeatures(1)
        Assert.Equal(4, round.Definition.EdgeSets.Single().edges.Count)
        Assert.Equal(1.0, round.Definition.EdgeSets.Single().radius)
    End Sub

    <Fact>
    Public Sub ChecksStopTheRunBeforeAnythingIsBuilt()
        Dim Check = Function(partText As String, unsaved As Boolean, answer As String)
                        Dim app = StartHost(partText)
                        If unsaved Then app.ActiveDocument.FullFileName = ""
                        Dim form = OpenBuilder(app)
                        Dim messages = Answering(Sub() form.Button_Start.PerformClick(), answer)
                        form.Close()
                        Assert.Equal(1, app.Documents.Count)
                        Return messages.Single()
                    End Function
        Assert.Equal("Save first", Check(FlatPlate, True, "OK"))
        Assert.Equal("Convert document to sheetmetal", Check(FlatPlate.Replace("SheetMetal", ""), False, "OK"))
        Assert.Equal("Incorrect Thickness (valid = 3, 5, 10mm" & vbLf & "Please adjust and restart", Check(FlatPlate.Replace("0.5", "0.4"), False, "OK"))
        Assert.StartsWith("Warning, Some edges are smaller than 40mm", Check(FlatPlate.Replace("0,30,0", "0,3,0").Replace("40,30,0", "40,3,0"), False, "No"))
    End Sub

    <Fact>
    Public Sub CancelStopsAfterThePartInProgress()
        Dim plates = FlatPlate & vbLf & "Face 0,0,10 40,0,10 40,30,10 0,30,10" & vbLf & "Face 0,0,20 40,0,20 40,30,20 0,30,20"
        Dim app = StartHost(plates)
        Dim bar As ProgressBar = Nothing
        AddHandler app.ProgressBarCreated, Sub(b)
                                               bar = b
                                               AddHandler b.Updated, Sub() If b.Step = 2 AndAlso Not b.Closed Then b.Cancel()
                                           End Sub
        Dim form = OpenBuilder(app)
        form.Button_Start.PerformClick()
        form.Close()
        Assert.Equal(2, Assembly(app).ComponentDefinition.Occurrences.Count)
        Assert.Equal("Gebruiker heeft op cancel gedrukt, laatste onderdeel wordt afgerond", bar.Message)
        Assert.True(bar.Closed)
    End Sub
End Class
