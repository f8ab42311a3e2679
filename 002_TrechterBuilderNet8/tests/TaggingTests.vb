Imports Inventor

''' <summary>
''' xUnit creates a new instance for each test, so each gets its own funnel host and open builder;
''' Dispose closes the form unless the test already did.
''' </summary>
Public Class TaggingTests
    Implements IDisposable

    ReadOnly app As Inventor.Application = StartHost(Funnel)
    ReadOnly form As TrechterMain = OpenBuilder(app)
    ReadOnly body As SurfaceBody = Part(app)

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not form.IsDisposed Then form.Close()
    End Sub

    Function Face(n As Integer) As Face
        Return body.Faces(n)
    End Function

    <Fact>
    Public Sub TopTagsContinueAfterTheHighestAndDropEntitiesOfTheWrongKind()
        SelectOnly(app, Face(2), Face(3))
        form.Button_Top.PerformClick()
        ' Numbering continues from the highest top tag, so the two faces become top1 and top2.
        Assert.Equal({"top1", "top2"}, {Tag(Face(2)), Tag(Face(3))})
        SelectOnly(app, Face(4), body.Edges(1))
        form.Button_Top.PerformClick()
        ' The edge is removed from the selection and left untagged, while face 4 continues the
        ' count as top3.
        Assert.Equal(1, app.ActiveDocument.SelectSet.Count)
        Assert.Equal("top3", Tag(Face(4)))
        Assert.Equal("", Tag(body.Edges(1)))
        Assert.Equal(3, Labels(app).Where(Function(t) t = "TOP").Count())
        SelectOnly(app, Face(5))
        form.Button_Flat.PerformClick()
        ' Pressing Open after Flat leaves open1, so the later keyword replaces the earlier one.
        form.Button_Open.PerformClick()
        Assert.Equal("open1", Tag(Face(5)))
        SelectOnly(app, Face(6))
        form.Button_Entry.PerformClick()
        Assert.Equal("entry1", Tag(Face(6)))
    End Sub

    <Fact>
    Public Sub SlotIsAddedToAnExistingTagOnly()
        SelectOnly(app, Face(2))
        form.Button_Top.PerformClick()
        form.Button_Slot.PerformClick()
        ' Slot appends _slot to an existing tag; on the untagged face 3 it shows the message and
        ' sets nothing.
        Assert.Equal("top1_slot", Tag(Face(2)))
        SelectOnly(app, Face(3))
        Dim messages = Answering(Sub() form.Button_Slot.PerformClick())
        Assert.Equal({"Trefwoord slot toevoegen op een vlak dat al een ander trefwoord heeft"}, messages)
        Assert.Equal("", Tag(Face(3)))
    End Sub

    <Fact>
    Public Sub JoinTagsSelectedEdges()
        SelectOnly(app, body.Edges(5), body.Edges(6), Face(2))
        form.Button_Join.PerformClick()
        ' Join numbers the selected edges in selection order and ignores the face.
        Assert.Equal({"join1", "join2", ""}, {Tag(body.Edges(5)), Tag(body.Edges(6)), Tag(Face(2))})
    End Sub

    <Fact>
    Public Sub DeleteSelectedAndClearAllRemoveTagsAndLabelsButKeepNumbers()
        SelectOnly(app, Face(2), Face(3))
        form.Button_Top.PerformClick()
        SelectOnly(app, body.Edges(5))
        form.Button_Join.PerformClick()
        SelectOnly(app, Face(2))
        ' Deleting removes only the selected face's tag and label; clearing all removes every tag
        ' and label, but the Number attribute stays.
        form.Button_DeleteTags.PerformClick()
        Assert.Equal({"", "top2"}, {Tag(Face(2)), Tag(Face(3))})
        Assert.Equal({"TOP", "JOIN"}, Labels(app).ToArray())
        form.Button_ClearAllTags.PerformClick()
        Assert.Equal("", Tag(Face(3)) & Tag(body.Edges(5)))
        Assert.Empty(Labels(app))
        Assert.Equal("3", Globals.GetAttribute(Face(3).AttributeSets, "Number"))
    End Sub

    <Fact>
    Public Sub LabelsFollowTheBoxesAndGoWhenTheWindowCloses()
        SelectOnly(app, Face(2))
        form.Button_Top.PerformClick()
        form.CheckBox_PlateNumbers.Checked = True
        ' With both boxes on, a tagged plate reads its number, a dash and its tag; hiding tags
        ' leaves plain numbers, and turning numbers off removes all labels.
        Assert.Equal({"1", "2 - TOP", "3", "4", "5", "6"}, Labels(app).ToArray())
        form.CheckBox_ShowTags.Checked = False
        Assert.Equal({"1", "2", "3", "4", "5", "6"}, Labels(app).ToArray())
        form.CheckBox_PlateNumbers.Checked = False
        Assert.Empty(Labels(app))
        form.CheckBox_ShowTags.Checked = True
        form.Close()
        ' Closing the window removes any labels still shown.
        Assert.Empty(Labels(app))
    End Sub

    <Fact>
    Public Sub HighestTagNumberSkipsOtherKindsSlotsAndNonNumbers()
        Globals.SetAttribute(Face(2).AttributeSets, "Tag", "top7_slot")
        Globals.SetAttribute(Face(3).AttributeSets, "Tag", "flat9")
        Globals.SetAttribute(Face(4).AttributeSets, "Tag", "topx")
        Globals.SetAttribute(Face(5).AttributeSets, "Tag", "top8")
        SelectOnly(app, Face(5))
        ' With these four tags and face 5 selected, asking for TOP on faces returns 7, and asking
        ' for top on both returns 0.
        Assert.Equal(7, form.GetHighestTagInteger(app.ActiveDocument.SelectSet, "TOP", "face"))
        Assert.Equal(0, form.GetHighestTagInteger(app.ActiveDocument.SelectSet, "top", "both"))
    End Sub

    <Fact>
    Public Sub LabelsDropDigitsThatFollowLetters()
        Dim label As New CG_Label(app.ActiveDocument, "x", app.TransientGeometry.CreatePoint(), 0, 0, 0)
        ' RemoveNumbers drops digits that follow a letter but keeps leading ones: flens12 becomes
        ' flens, and 3A4 becomes 3A.
        Assert.Equal({"flens", "3A", "2 - top"}, {label.RemoveNumbers("flens12"), label.RemoveNumbers("3A4"), label.RemoveNumbers("2 - top1")})
    End Sub
End Class

''' <summary>
''' AddTop names the selected faces Top0 and Top1 in selection order through the iLogicEntityNameSet
''' attribute set, skips the edge, and lists the names in order on the document, each ended by a
''' tab.
''' </summary>
Public Class ILogicNameTests
    <Fact>
    Public Sub SelectedFacesAreNamedInOrder()
        Dim app = StartHost(Funnel)
        Globals.oApp = app
        SelectOnly(app, Part(app).Faces(2), Part(app).Edges(1), Part(app).Faces(4))
        UserAddTag.AddTop("Top")
        Dim names = Part(app).Faces.Cast(Of Face).Select(Function(f) UserAddTag.GetAttribute(f, "iLogicEntityNameSet", "iLogicEntityName").Value)
        Assert.Equal({"", "Top0", "", "Top1", "", ""}, names)
        Assert.Equal("Top0" & vbTab & "Top1" & vbTab, UserAddTag.GetAttribute(app.ActiveDocument, "iLogicEntityNameSet", "iLogicEntityNamesOrdered").Value)
    End Sub

    <Fact>
    Public Sub NamingNeedsTheRulesAddInAndAPart()
        Dim app = StartHost(Funnel)
        Globals.oApp = app
        app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        ' With the rules add-in present, the part check fires; after the add-in is removed, its
        ' message appears even though an assembly is active, so the add-in lookup comes first.
        Assert.Equal({"Niet een part document"}, Answering(Sub() UserAddTag.AddTop("Top")))
        app.ApplicationAddIns.Remove(ApplicationAddIns.ILogicId)
        Assert.Equal({"Could not find ilogic automation plugin! Unable to complete actions!"}, Answering(Sub() UserAddTag.AddTop("Top")))
    End Sub

    <Fact>
    Public Sub TemporaryRuleRunsOnTheChosenFaceAndIsRemoved()
        Dim app = StartHost(Funnel)
        Globals.oApp = app
        Dim auto As ILogicAutomation = UserAddTag.GetiLogicAddin()
        Dim faces = Part(app).Faces.Cast(Of Face).ToList()
        ' Index 2 in the zero-based list is the third face, whose rule text uses the one-based
        ' name Top_3; the rule runs once on that face and is gone afterwards.
        UserAddTag.CreateRule("Top", 2, faces, app.ActiveDocument, auto)
        Dim run = auto.Runs.Single()
        Assert.Same(faces(2), run.selection.Single())
        Assert.Contains("""Top_3""", run.text)
        Assert.Equal(0, auto.RuleCount(app.ActiveDocument))
    End Sub
End Class
