' Holds the state gathered for one flange of an Inventor API model as a plain record with no logic
' of its own. Each private field has a matching getter and setter that read or replace it
' directly, with no checks. Any order of calls therefore works, and a getter called before its
' setter returns Nothing for object fields, False for the flags and 0 for the numbers. Items refer
' to each other through the start and stop neighbour fields, so a set of items can be walked from
' one flange to the next.
Imports Inventor

Public Class FlangeItem

    ''' <summary>
    ''' Identifier for this item; nothing here checks that it is unique, so callers that rely on it
    ''' must keep duplicates apart themselves.
    ''' </summary>
    Private ID As String

    ''' <summary>
    ''' Both flags start False on every new instance and change only through their setters, so a
    ''' fresh item always reads as not processed and not joined.
    ''' </summary>
    Private Processed As Boolean = False
    Private TaggedAsJoined As Boolean = False

    ''' <summary>
    ''' The three lists are held by reference: each setter stores the caller's list object itself,
    ''' so items added or removed later through either side show up in both, and each list stays
    ''' Nothing until set.
    ''' </summary>
    Private ProjectedEntities As List(Of SketchEntity)
    Private FlangeContourEntities As List(Of SketchEntity)
    Private CenterLineEntities As List(Of SketchEntity)

    ''' <summary>
    ''' Tag and face for the neighbouring flange; GetTag and SetTag read and write NeighbourTag, not
    ''' ID.
    ''' </summary>
    Private NeighbourTag As String
    Private NeighbourFace As Face
    Private DerivedEdges As List(Of Edge)
    Private BaseEdge As Edge
    ''' <summary>
    ''' Plain numbers with no unit or range check; each reads 0 until its setter runs.
    ''' </summary>
    Private NeighbourAngle As Double
    Private FlangeLength As Double
    Private FlangeAngle As Double

    ''' <summary>
    ''' Defaults to False, so horizontalizing stays off unless a caller turns it on with
    ''' SetAllowHorizontalize.
    ''' </summary>
    Private AllowHorizontalize As Boolean = False

    ''' <summary>
    ''' Dimension constraints stored for later lookup; each is Nothing until its setter runs.
    ''' </summary>
    Private FlangeContourDimension As DimensionConstraint
    Private CenterLineDimension As DimensionConstraint

    ''' <summary>
    ''' Start and stop points come in base and derived pairs, each with its own getter and setter,
    ''' so setting one pair leaves the other unchanged.
    ''' </summary>
    Private BaseStartPoint As Point
    Private BaseStopPoint As Point
    Private DerivedStartPoint As Point
    Private DerivedStopPoint As Point

    ''' <summary>
    ''' The flange feature together with the faces and edges kept alongside it; all are stored as
    ''' given and stay Nothing until set.
    ''' </summary>
    Private oFlange As FlangeFeature
    Private FrontFace As Face
    Private TopFace As Face
    Private TopEdge As Edge
    Private StartSeamEdge As Edge
    Private StopSeamEdge As Edge
    Private StartCornerEdge As Edge
    Private StopCornerEdge As Edge

    ''' <summary>
    ''' Links to the items at the start and stop ends; they refer to other FlangeItem objects
    ''' themselves, so following them moves from item to item, and an unset link is Nothing.
    ''' </summary>
    Private StartNeighbourFlange As FlangeItem
    Private StopNeighbourFlange As FlangeItem


    '' ID Getter/Setter
    Public Function GetID() As String
        Return ID
    End Function

    Public Sub SetID(ByVal strID As String)
        ID = strID
    End Sub

    '' Processed Getter/Setter
    Public Function IsProcessed() As Boolean
        Return Processed
    End Function

    ''' <summary>
    ''' The parameter has the same name as the field, so Me is needed to assign the field; without
    ''' it the value would be written back to the parameter and the field would stay unchanged.
    ''' </summary>
    Public Sub SetProcessed(ByVal Processed As Boolean)
        Me.Processed = Processed
    End Sub

    '' TaggedAsJoined Getter/Setter
    Public Function IsTaggedAsJoined() As Boolean
        Return TaggedAsJoined
    End Function

    Public Sub SetTaggedAsJoined(ByVal TaggedAsJoined As Boolean)
        Me.TaggedAsJoined = TaggedAsJoined
    End Sub

    '' Projected Entities Getter/Setter
    Public Function GetProjectedEntities() As List(Of SketchEntity)
        Return ProjectedEntities
    End Function

    ''' <summary>
    ''' Stores the passed list object itself, so passing Nothing clears the field.
    ''' </summary>
    Public Sub SetProjectedEntities(ByVal oCol As List(Of SketchEntity))
        ProjectedEntities = oCol
    End Sub

    '' Flange Contour Entities Getter/Setter
    Public Function GetFlangeContourEntities() As List(Of SketchEntity)
        Return FlangeContourEntities
    End Function

    Public Sub SetFlangeContourEntities(ByVal oCol As List(Of SketchEntity))
        FlangeContourEntities = oCol
    End Sub

    '' Center Line Entities Getter/Setter
    Public Function GetCenterLineEntities() As List(Of SketchEntity)
        Return CenterLineEntities
    End Function

    Public Sub SetCenterLineEntities(ByVal oCol As List(Of SketchEntity))
        CenterLineEntities = oCol
    End Sub

    '' Tag Getter/Setter
    Public Function GetTag() As String
        Return NeighbourTag
    End Function

    Public Sub SetTag(ByVal strTag As String)
        NeighbourTag = strTag
    End Sub

    '' DerivedEdgeCollection Getter/Setter
    Public Function GetDerivedEdges() As List(Of Edge)
        Return DerivedEdges
    End Function

    Public Sub SetDerivedEdges(ByVal oEdgeCol As List(Of Edge))
        DerivedEdges = oEdgeCol
    End Sub

    '' Base Edge Getter/Setter
    Public Function GetBaseEdge() As Edge
        Return BaseEdge
    End Function

    Public Sub SetBaseEdge(ByVal BaseEdge As Edge)
        Me.BaseEdge = BaseEdge
    End Sub

    '' Neighbour Angle Getter/Setter
    Public Function GetNeighbourAngle() As Double
        Return NeighbourAngle
    End Function

    ''' <summary>
    ''' Stored as is with no unit conversion or normalisation, so 90 stays 90 and 6.28 stays 6.28.
    ''' </summary>
    Public Sub SetNeighbourAngle(ByVal Angle As Double)
        NeighbourAngle = Angle
    End Sub

    '' Neighbour Face Getter/Setter
    Public Function GetNeighbourFace() As Face
        Return NeighbourFace
    End Function

    Public Sub SetNeighbourFace(ByVal Face As Face)
        NeighbourFace = Face
    End Sub

    '' FlangeLength Getter/Setter
    Public Function GetFlangeLength() As String
        Return FlangeLength
    End Function

    Public Sub SetFlangeLength(ByVal Length As String)
        FlangeLength = Length
    End Sub

    '' FlangeAngle Getter/Setter
    Public Function GetFlangeAngle() As Double
        Return FlangeAngle
    End Function

    Public Sub SetFlangeAngle(ByVal Angle As Double)
        FlangeAngle = Angle
    End Sub

    '' Allow Horizontalize Getter/Setter
    Public Function GetAllowHorizontalize() As Boolean
        Return AllowHorizontalize
    End Function

    Public Sub SetAllowHorizontalize(ByVal Horizontalize As Boolean)
        AllowHorizontalize = Horizontalize
    End Sub

    '' FlangeContour Dimension Constraint Getter/Setter
    Public Function GetFlangeContourDimension() As DimensionConstraint
        Return FlangeContourDimension
    End Function

    Public Sub SetFlangeContourDimension(ByVal oDim As DimensionConstraint)
        FlangeContourDimension = oDim
    End Sub

    '' Center Line Dimension Constraint Getter/Setter
    Public Function GetCenterLineDimension() As DimensionConstraint
        Return CenterLineDimension
    End Function

    Public Sub SetCenterLineDimension(ByVal oDim As DimensionConstraint)
        CenterLineDimension = oDim
    End Sub

    '' Base Start Point Getter/Setter
    Public Function GetBaseStartPoint() As Point
        Return BaseStartPoint
    End Function

    Public Sub SetBaseStartPoint(ByVal StartPoint As Point)
        BaseStartPoint = StartPoint
    End Sub

    '' Derived Start Point Getter/Setter
    Public Function GetDerivedStartPoint() As Point
        Return DerivedStartPoint
    End Function

    Public Sub SetDerivedStartPoint(ByVal StartPoint As Point)
        DerivedStartPoint = StartPoint
    End Sub

    '' Base Stop Point Getter/Setter
    Public Function GetBaseStopPoint() As Point
        Return BaseStopPoint
    End Function

    Public Sub SetBaseStopPoint(ByVal StopPoint As Point)
        BaseStopPoint = StopPoint
    End Sub

    '' Derived Stop Point Getter/Setter
    Public Function GetDerivedStopPoint() As Point
        Return DerivedStopPoint
    End Function

    Public Sub SetDerivedStopPoint(ByVal StopPoint As Point)
        DerivedStopPoint = StopPoint
    End Sub

    '' Flange Feature Getter/Setter
    Public Function GetFlange() As FlangeFeature
        Return oFlange
    End Function

    ''' <summary>
    ''' Me.oFlange targets the field because the parameter of the same name hides it.
    ''' </summary>
    Public Sub SetFlange(ByVal oFlange As FlangeFeature)
        Me.oFlange = oFlange
    End Sub

    '' Front Face Getter/Setter
    Public Function GetFrontFace() As Face
        Return FrontFace
    End Function

    Public Sub SetFrontFace(ByVal FrontFace As Face)
        Me.FrontFace = FrontFace
    End Sub

    '' Top Face Getter/Setter
    Public Function GetTopFace() As Face
        Return TopFace
    End Function

    Public Sub SetTopFace(ByVal TopFace As Face)
        Me.TopFace = TopFace
    End Sub

    '' Top Edge Getter/Setter
    Public Function GetTopEdge() As Edge
        Return TopEdge
    End Function

    Public Sub SetTopEdge(ByVal TopEdge As Edge)
        Me.TopEdge = TopEdge
    End Sub

    '' Start Seam Edge Getter/Setter
    Public Function GetStartSeamEdge() As Edge
        Return StartSeamEdge
    End Function

    Public Sub SetStartSeamEdge(ByVal StartSeamEdge As Edge)
        Me.StartSeamEdge = StartSeamEdge
    End Sub

    '' Stop Seam Edge Getter/Setter
    Public Function GetStopSeamEdge() As Edge
        Return StopSeamEdge
    End Function

    Public Sub SetStopSeamEdge(ByVal StopSeamEdge As Edge)
        Me.StopSeamEdge = StopSeamEdge
    End Sub

    '' Start Corner Edge Getter/Setter
    Public Function GetStartCornerEdge() As Edge
        Return StartCornerEdge
    End Function

    Public Sub SetStartCornerEdge(ByVal StartCornerEdge As Edge)
        Me.StartCornerEdge = StartCornerEdge
    End Sub

    '' Stop Corner Edge Getter/Setter
    Public Function GetStopCornerEdge() As Edge
        Return StopCornerEdge
    End Function

    Public Sub SetStopCornerEdge(ByVal StopCornerEdge As Edge)
        Me.StopCornerEdge = StopCornerEdge
    End Sub

    '' Start Neighbour Flange Getter/Setter
    Public Function GetStartNeighbourFlange() As FlangeItem
        Return StartNeighbourFlange
    End Function

    ''' <summary>
    ''' Overwrites any earlier start neighbour and changes only this item; the other item's own
    ''' links are left as they were.
    ''' </summary>
    Public Sub SetStartNeighbourFlange(ByVal FlangeItem As FlangeItem)
        StartNeighbourFlange = FlangeItem
    End Sub

    '' Stop Neighbour Flange Getter/Setter
    Public Function GetStopNeighbourFlange() As FlangeItem
        Return StopNeighbourFlange
    End Function

    ''' <summary>
    ''' Works like the start link: only this item's StopNeighbourFlange changes.
    ''' </summary>
    Public Sub SetStopNeighbourFlange(ByVal FlangeItem As FlangeItem)
        StopNeighbourFlange = FlangeItem
    End Sub

End Class
