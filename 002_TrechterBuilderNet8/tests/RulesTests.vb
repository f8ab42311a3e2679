Imports Inventor

Public Class RulesTests
    <Fact>
    Public Sub KeywordsFollowTheirPriorityAndSlotIsAppended()
        ' top1entry yields entry, so entry wins over top; a slot tag appends slot to whatever
        ' keyword is found, and finding none gives none.
        Assert.Equal({"open", "flat", "topslot", "noneslot", "entry", "none"},
                     {"open2", "flat1", "top3_slot", "slot", "top1entry", ""}.Select(AddressOf Globals.FindKeyWord))
    End Sub

    <Fact>
    Public Sub ThicknessTableIsChosenByExactThickness()
        Dim valid = True
        Globals.dblThickness = 1
        ' valid is set by the call and read back: at 1 the table reads 8.0, 1.8 and 32.5, while
        ' 0.4 clears valid and keeps the previous table object.
        Globals.SetThicknessTable(valid)
        Assert.True(valid)
        Assert.Equal({8.0, 1.8, 32.5}, {Globals.ThicknessTable.GetFlensbreedte, Globals.ThicknessTable.GetGatDia, Globals.ThicknessTable.GetMaximumHoH})
        Dim table = Globals.ThicknessTable
        Globals.dblThickness = 0.4
        Globals.SetThicknessTable(valid)
        Assert.False(valid)
        Assert.Same(table, Globals.ThicknessTable)
    End Sub

    <Fact>
    Public Sub HolePatternPicksSingleEndOrCornerLayout()
        UseThickness(0.5)
        Dim Pattern = Function(length As Double)
                          Dim qty As Integer, hoh As Double, offset As Double
                          Globals.CalcHolePattern(length, qty, hoh, offset)
                          Return Tuple.Create(qty, hoh, offset)
                      End Function
        ' Length 30 gives one hole at 15, the middle; 75 gives 10 + 2 × 27.5 = 65, leaving 10 at
        ' the far end too; 40 gives 5 + 30 = 35, which is again 5 short of the end.
        Assert.Equal(Tuple.Create(1, 0.0, 15.0), Pattern(30))
        Assert.Equal(Tuple.Create(3, 27.5, 10.0), Pattern(75))
        Assert.Equal(Tuple.Create(2, 30.0, 5.0), Pattern(40))
    End Sub

    <Fact>
    Public Sub FlangeLengthFollowsTheAngleWithinItsBounds()
        UseThickness(0.3)
        Assert.Equal(5.0, ManageFlangeItems.GetFlangeLength(0))
        ' At thickness 0.3, 30 degrees gives 10 - 0.3 / tan 30 = 10 - 0.52 = 9.48; 0 and 90 give
        ' 5, and 20 gives 10.
        Assert.Equal(Math.Round(10 - 0.3 / Math.Tan(Math.PI / 6), 2), ManageFlangeItems.GetFlangeLength(30))
        Assert.Equal(5.0, ManageFlangeItems.GetFlangeLength(90))
        Assert.Equal(10.0, ManageFlangeItems.GetFlangeLength(20))
    End Sub

    <Fact>
    Public Sub AngleBetweenFacesCoversItsFourCases()
        Dim app = StartHost("Thickness 0.5" & vbLf &
            "Face 0,0,0 10,0,0 10,10,0 0,10,0" & vbLf &
            "Face 20,0,0 20,0,10 20,10,10 20,10,0" & vbLf &
            "Face 5,0,15 15,0,5 15,10,5 5,10,15" & vbLf &
            "Face 30,0,0 30,10,0 30,10,10 30,0,10")
        Globals.oApp = app
        Dim faces = Part(app).Faces
        Assert.Equal({90.0, 225.0, 270.0}, Enumerable.Range(2, 3).Select(Function(i) Math.Round(Globals.CalculateAngle(faces(1), faces(i)), 6)))
        ' The funnel's top plate meets each side at an acute corner: outside, 360 less the side's slope.
        Dim plates = Part(StartHost(Funnel)).Faces
        ' atan2(40, 15) is about 69.44 degrees, so the expected angle is about 290.56.
        Assert.Equal(360 - Math.Atan2(40, 15) * 180 / Math.PI, Globals.CalculateAngle(plates(1), plates(2)), 6)
    End Sub
End Class
