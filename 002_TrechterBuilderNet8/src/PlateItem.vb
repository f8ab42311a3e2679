' Holds one plate's working state: its flange items, derived face, face tag, base face and base
' sketch, each read and written through a get/set pair. Globals.DefineBaseface sets the base face
' by measuring from the derived face, so the derived face must be set first.
Imports Inventor

Public Class PlateItem

    Private FlangeItems As List(Of FlangeItem) = New List(Of FlangeItem)
    Private DerivedFace As Face
    Private FaceTag As String
    Private BaseFace As Face
    Private BaseSketch As PlanarSketch

    ''' <summary>
    ''' Returns the list itself rather than a copy, so changes made by callers alter this plate's
    ''' flange items.
    ''' </summary>
    Public Function GetFlangeItems() As List(Of FlangeItem)
        Return FlangeItems
    End Function

    Public Sub AddFlangeItem()
        Me.FlangeItems.Add(New FlangeItem)
    End Sub

    Public Function GetDerivedFace() As Face
        Return Me.DerivedFace
    End Function

    Public Sub SetDerivedFace(DerivedFace As Face)
        Me.DerivedFace = DerivedFace
    End Sub

    Public Function GetFaceTag() As String
        Return Me.FaceTag
    End Function

    Public Sub SetFaceTag(FaceTag As String)
        Me.FaceTag = FaceTag
    End Sub

    Public Function GetBaseFace() As Face
        Return Me.BaseFace
    End Function

    Public Sub SetBaseFace(BaseFace As Face)
        Me.BaseFace = BaseFace
    End Sub

    Public Function GetBaseSketch() As PlanarSketch
        Return Me.BaseSketch
    End Function

    Public Sub SetBaseSketch(BaseSketch As PlanarSketch)
        Me.BaseSketch = BaseSketch
    End Sub

End Class
