Imports Inventor

''' <summary>
''' Draws an upper-case text label at a model point as client graphics on the document's component
''' definition, then refreshes the active view so it shows at once.
''' </summary>
Public Class CG_Label


    'client graphics
    Dim oClientGraphics As Inventor.ClientGraphics
    Public Sub New(ByVal oDoc As Document, ByVal strTag As String,
                    ByVal AnchorPoint As Inventor.Point,
                    ByVal R As Integer, ByVal G As Integer, ByVal B As Integer)

        With CType(oDoc.ComponentDefinition, ComponentDefinition)
            oClientGraphics = .ClientGraphicsCollection.Add(strTag)
        End With

        Dim oNode As GraphicsNode

        oNode = oClientGraphics.AddNode(1)

        ' Create a TextGraphics object.
        Dim oText As Inventor.TextGraphics
        oText = oNode.AddTextGraphics()

        strTag = RemoveNumbers(strTag)
        ' Set the attributes of the text.
        oText.Text = strTag.ToUpper
        oText.Anchor = AnchorPoint
        oText.HorizontalAlignment = HorizontalTextAlignmentEnum.kAlignTextCenter
        oText.VerticalAlignment = CType(25601, VerticalTextAlignmentEnum)
        oText.Bold = True
        oText.FontSize = 18
        oText.PutTextColor(R, G, B)
        oText.BurnThrough = False
        oText.DepthPriority = -10000000
        oApp.ActiveView.Update()
    End Sub
    ''' <summary>
    ''' Removes only digit runs that follow a non-digit. For example "flens12" becomes "flens" and
    ''' "3A4" becomes "3A", because leading digits stay.
    ''' </summary>
    Function RemoveNumbers(ByVal inputString As String) As String

        ' Define a regular expression to match numbers
        Dim pattern As String = "(?<=\D)\d+"

        ' Create a Regex object
        Dim regex As New System.Text.RegularExpressions.Regex(pattern)

        ' Remove numbers from the input string using the Regex object
        Dim cleanedString As String = regex.Replace(inputString, "")

        ' Return the cleaned string
        Return cleanedString

    End Function

End Class
