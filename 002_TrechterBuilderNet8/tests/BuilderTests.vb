Imports Inventor

''' <summary>
''' Opening the builder stores a Number attribute on each face and edge, in collection order.
''' </summary>
Public Class OpenBuilderTests
    <Fact>
    Public Sub RibbonButtonOpensTheBuilderWithFacesAndEdgesNumbered()
        Dim app = StartHost(Funnel)
        Dim form = OpenBuilder(app)
        Assert.Equal("TrechterBuilder", form.Text)
        ' Num_Start and Num_End cover the funnel's face numbers, 1 to 6.
        Assert.Equal(1D, form.Num_Start.Value)
        Assert.Equal(6D, form.Num_End.Value)
        Dim body = Part(app)
        Assert.Equal({"1", "2", "3", "4", "5", "6"}, body.Faces.Cast(Of Face).Select(Function(f) Globals.GetAttribute(f.AttributeSets, "Number")))
        Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CStr(i)), body.Edges.Cast(Of Edge).Select(Function(f) Globals.GetAttribute(f.AttributeSets, "Number")))
        form.Close()
    End Sub

    <Fact>
    Public Sub BuilderRefusesADocumentThatIsNotAPart()
        Dim app = StartHost(Funnel)
        ' The added assembly gives the builder a non-part document, and the only outcome checked
        ' is the refusal message.
        app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        Dim messages = Answering(Sub() OpenBuilder(app))
        Assert.Equal({"current document is not a part"}, messages)
    End Sub
End Class
