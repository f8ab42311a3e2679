' Shared state and helpers for building sheet-metal plates in an Inventor part. Documents,
' per-plate items, the active thickness table and working lists live in shared fields that callers
' read and write. oApp and oDoc must be set before any geometry or feature call. SetThicknessTable
' must succeed before the hole helpers run, because they read ThicknessTable. Face roles are kept
' as string attributes and classified by keyword.
Imports Inventor
Public Class Globals

    Public Shared Property oApp As Inventor.Application
    Public Const GUID_LayoutBuilder As String = "d0e4a711-5b2d-4f2c-8c2d-d92f58a57e0f"

    Public Shared RibbonPanel As Inventor.RibbonPanel

    Public Shared SkeletonDoc As Inventor.PartDocument
    Public Shared AssyDoc As AssemblyDocument
    Public Shared oDoc As PartDocument
    ''' <summary>
    ''' Indexed from zero by plate number; DefineBaseface pairs entry PlateNR with face feature
    ''' PlateNR + 1, because Inventor collections count from one.
    ''' </summary>
    Public Shared PlateItems As List(Of PlateItem) = New List(Of PlateItem)

    Public Shared dblThickness As Double
    Public Shared oSMF As SheetMetalFeatures
    Public Shared CornerRoundEdges As List(Of Edge) = New List(Of Edge)

    Public Shared MinEdgeWidth As Double = 4
    ''' <summary>
    ''' Stays Nothing until SetThicknessTable matches a thickness; CalcHolePattern and
    ''' CreateHolePattern read it without a check.
    ''' </summary>
    Public Shared ThicknessTable As ThicknessTable

    Public Shared FlangeStartingWidth As Double = 1.5
    Public Shared ProcessedFaces As List(Of Face) = New List(Of Face)

    Public Shared progressbar As Inventor.ProgressBar
    Public Shared UserCancel As Boolean

    Public Shared osel As SelectSet

    ''' <summary>
    ''' Matches dblThickness by exact Double equality, so only 0.3, 0.5 and 1 give a table. Any
    ''' other value leaves ThicknessTable unchanged and sets ValidThickness to False. The flag is
    ''' never set to True here, so callers must start it as True.
    ''' </summary>
    Public Shared Sub SetThicknessTable(ByRef ValidThickness As Boolean)

        If dblThickness = 0.3 Then
            ThicknessTable = New ThicknessTable(5, 2.2, 1.4, 1.4, 30, 20, 1, "M12", 1.5, 10, 2.1)
        ElseIf dblThickness = 0.5 Then
            ThicknessTable = New ThicknessTable(6, 2.5, 1.4, 1.4, 30, 25, 1, "M12", 1.5, 10, 2.3)
        ElseIf dblThickness = 1 Then
            ThicknessTable = New ThicknessTable(8, 3, 1.8, 1.4, 32.5, 27.5, 1, "M16", 2, 20, 3.1)
        Else
            ValidThickness = False
        End If

    End Sub

    ''' <summary>
    ''' Stores val under AttribName in the set TrechterAttributes. The value "slot" is instead
    ''' appended to the face's existing Tag, so a face tagged "top" gets "top_slot". With no Tag a
    ''' message is shown and nothing is written. That path needs the set and the attribute to exist
    ''' already.
    ''' </summary>
    Public Shared Sub SetAttribute(oSets As Inventor.AttributeSets, AttribName As String, val As String)

        If (val = "slot") Then
            Dim strFaceTag As String = GetAttribute(oSets, "Tag")
            If (strFaceTag = "") Then
                MsgBox("Trefwoord slot toevoegen op een vlak dat al een ander trefwoord heeft")
                Return
            Else
                val = strFaceTag & "_" & val
                oSets.Item("TrechterAttributes").Item(AttribName).Value = val

                Return
            End If
        End If

        If Not oSets.NameIsUsed("TrechterAttributes") Then
            oSets.Add("TrechterAttributes", False)
        End If

        ' The attribute is deleted and re-added rather than assigned, so the stored type stays a
        ' string.
        If oSets.Item("TrechterAttributes").NameIsUsed(AttribName) Then
            oSets.Item("TrechterAttributes").Item(AttribName).Delete()
        End If

        oSets.Item("TrechterAttributes").Add(AttribName, ValueTypeEnum.kStringType, val)

    End Sub

    ''' <summary>
    ''' Gives the stored value in lowercase, or an empty string when the set or the attribute is
    ''' missing, since any exception is caught.
    ''' </summary>
    Public Shared Function GetAttribute(oSets As AttributeSets, AttribName As String) As String
        Dim strReturn As String
        Try
            strReturn = oSets.Item("TrechterAttributes").Item(AttribName).Value.ToString.ToLower

        Catch ex As Exception
            strReturn = ""
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Later checks overwrite earlier ones, so entry beats top, flat and open, and "slot" is
    ''' appended to the result. For example, "top_slot" gives "topslot" and "slot" alone gives
    ''' "noneslot". Matching is case-sensitive, which fits the lowercased output of GetAttribute.
    ''' </summary>
    Public Shared Function FindKeyWord(strTag As String) As String
        Dim strResult As String = "none"
        If (strTag.Contains("open")) Then strResult = "open"
        If (strTag.Contains("flat")) Then strResult = "flat"
        If (strTag.Contains("top")) Then strResult = "top"
        If (strTag.Contains("entry")) Then strResult = "entry"
        If (strTag.Contains("slot")) Then strResult += "slot"
        Return strResult
    End Function

    ''' <summary>
    ''' Picks the first face of the plate's face feature whose minimum distance to the derived face,
    ''' rounded to two decimals, equals dblThickness. If no face matches, the base face stays
    ''' unchanged.
    ''' </summary>
    Public Shared Sub DefineBaseface(PlateNR As Integer)

        Dim oFaceFeature As FaceFeature = oSMF.FaceFeatures(PlateNR + 1)

        'for each face of the baseface feature
        For Each oFace As Face In oFaceFeature.Faces
            'If the face has the thickness distance from the base face assign it to the plateitem
            If Math.Round(oApp.MeasureTools.GetMinimumDistance(PlateItems(PlateNR).GetDerivedFace(), oFace), 2) = dblThickness Then
                PlateItems(PlateNR).SetBaseFace(oFace)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the angle between two faces in degrees, widened to a 0-360 scale by two tests. The
    ''' first test asks whether points just off the faces along their normals are closer together
    ''' than the face points themselves. The second asks whether a long segment along Face1's normal
    ''' meets Face2's surface.
    ''' </summary>
    Public Shared Function CalculateAngle(Face1 As Face, Face2 As Face) As Double

        Dim oMT As MeasureTools = oApp.MeasureTools

        'Measure distance between the origins (point ID 0) of both faces
        Dim P1 As Object = GetComparisonPoints(Face1)
        Dim P2 As Object = GetComparisonPoints(Face2)
        Dim minDistOrigins As Double = oMT.GetMinimumDistance(P1(0), P2(0))

        'Measure distance between the points just off both faces along their normals (point ID 1)
        Dim minDistNormalPoints As Double = oMT.GetMinimumDistance(P1(1), P2(1))

        'Calculate original angle
        Dim angle As Double = (oMT.GetAngle(Face1, Face2) * 180) / Math.PI

        ' Define a line segment from the origin (Point 1) to the desired point (Point 3)
        Dim oLine As LineSegment = oApp.TransientGeometry.CreateLineSegment(P1(0), P1(2))
        Dim intersection As ObjectsEnumerator = oLine.IntersectWithSurface(Face2.Geometry, 0.0)

        'Convert angle to fit face normal, origin 0 degrees. 
        If minDistOrigins > minDistNormalPoints And intersection IsNot Nothing Then
            'Don't do ANYTHING
        ElseIf minDistOrigins > minDistNormalPoints And intersection Is Nothing Then
            angle = 180 - angle
        ElseIf minDistOrigins < minDistNormalPoints And intersection IsNot Nothing Then
            angle = 180 + angle
        ElseIf minDistOrigins < minDistNormalPoints And intersection Is Nothing Then
            angle = 360 - angle
        End If

        Return angle
    End Function

    ''' <summary>
    ''' Returns an untyped array: a point on the face, and that point moved 1/1000 and 9999 along
    ''' the face normal. The normal is evaluated at surface parameters (0, 0). CalculateAngle uses
    ''' index 1 for its distance test and index 2 as the end of its segment.
    ''' </summary>
    Public Shared Function GetComparisonPoints(Face As Face)

        Dim oTG As Inventor.TransientGeometry = oApp.TransientGeometry
        Dim distance As Double = 1 / 1000
        Dim normDist As Double = 9999

        'Get points
        Dim P1 As Inventor.Point = Face.PointOnFace 'Origin
        Dim NormalDirection(1) As Double : NormalDirection(0) = 0.0 : NormalDirection(1) = 0.0
        Dim FaceNormal(2) As Double : Face.Evaluator.GetNormal(NormalDirection, FaceNormal)
        Dim P2 As Inventor.Point = oTG.CreatePoint(P1.X + FaceNormal(0) * distance, P1.Y + FaceNormal(1) * distance, P1.Z + FaceNormal(2) * distance)
        Dim P3 As Inventor.Point = oTG.CreatePoint(P1.X + FaceNormal(0) * normDist, P1.Y + FaceNormal(1) * normDist, P1.Z + FaceNormal(2) * normDist)

        Return {P1, P2, P3}
    End Function

    ''' <summary>
    ''' Returns the hole count, the spacing and the first-hole offset through ByRef arguments. Short
    ''' lengths get one centered hole. Otherwise two layouts, with 10 or 5 kept clear at each end,
    ''' each take the fewest holes whose spacing stays within the maximum. The 10 layout wins only
    ''' when it needs fewer holes.
    ''' </summary>
    Public Shared Sub CalcHolePattern(HolePatternLength As Double, ByRef HoleQTY As Integer, ByRef HoleHOH As Double, ByRef HoleOffset As Double)
        Dim OffsetEnd As Double = 10
        Dim OffsetCorner As Double = 5
        Dim HoHMaxTrimmed As Double = ThicknessTable.GetMaximumHoH()
        Dim HoHMinTrimmed As Double = ThicknessTable.GetMinimumHoH()

        ' With the 0.3 table (max 30, min 20), a length of 25 is under 30 and gives one hole at
        ' 12.5.
        If HolePatternLength < (OffsetCorner * 2) + HoHMinTrimmed Then
            HoleQTY = 1
            HoleHOH = 0
            HoleOffset = HolePatternLength / 2
        Else
            Dim HolePatternCalc1 As Double = HolePatternLength - (OffsetEnd * 2)
            Dim HolePatternCalc2 As Double = HolePatternLength - (OffsetCorner * 2)
            Dim CalcResult1 As Integer = CInt(Math.Ceiling(HolePatternCalc1 / HoHMaxTrimmed) + 1)
            Dim CalcResult2 As Integer = CInt(Math.Ceiling(HolePatternCalc2 / HoHMaxTrimmed) + 1)

            ' Length 72: calc1 of 52 needs 3 holes and calc2 of 62 needs 4, so 3 holes 26 apart
            ' are kept. Length 100: both need 4, so the 5 layout gives a spacing of 30.
            If CalcResult1 < CalcResult2 Then
                HoleQTY = CalcResult1
                HoleHOH = HolePatternCalc1 / (CalcResult1 - 1)
            Else
                HoleQTY = CalcResult2
                HoleHOH = HolePatternCalc2 / (CalcResult2 - 1)

            End If

            ' Centers the pattern, so the offset equals the chosen margin: 10 for length 72 and 5
            ' for length 100.
            HoleOffset = (HolePatternLength - (HoleHOH * (HoleQTY - 1))) / 2

        End If

    End Sub

    ''' <summary>
    ''' Builds one seed feature at the first hole-center point. Unslotted, it is a drilled hole of
    ''' GatDia, dblThickness deep; slotted, it is a cut of the sketch's solid profile by
    ''' dblThickness, both in the boolPositive direction. A sketch-driven pattern then repeats the
    ''' seed over the sketch. A sketch with no hole centers creates nothing.
    ''' </summary>
    Public Shared Sub CreateHolePattern(oSketch As PlanarSketch, boolPositive As Boolean, slotted As Boolean)

        Dim oHoleFeature As HoleFeature = Nothing
        Dim count As Integer = 0
        Dim ExtrudeFeat As ExtrudeFeature = Nothing
        Dim oProfile As Profile = Nothing

        Dim oDirection As PartFeatureExtentDirectionEnum
        If boolPositive = True Then oDirection = PartFeatureExtentDirectionEnum.kPositiveExtentDirection
        If boolPositive = False Then oDirection = PartFeatureExtentDirectionEnum.kNegativeExtentDirection

        'for each sketchpoint check if it is a holecenter
        For Each oPoint As SketchPoint In oSketch.SketchPoints
            If oPoint.HoleCenter = True Then
                count += 1
                If Not slotted Then
                    'Define hole and add feature to component definition
                    Dim col As ObjectCollection = oApp.TransientObjects.CreateObjectCollection
                    col.Add(oPoint)
                    Dim oHoleDef As SketchHolePlacementDefinition = oDoc.ComponentDefinition.Features.HoleFeatures.CreateSketchPlacementDefinition(col)
                    oHoleFeature = oDoc.ComponentDefinition.Features.HoleFeatures.AddDrilledByDistanceExtent(oHoleDef, ThicknessTable.GetGatDia(), dblThickness, oDirection, True)
                Else
                    'Define slot in case trigger slot was found:
                    oProfile = oSketch.Profiles.AddForSolid
                    Dim oExtrudeDef As ExtrudeDefinition = oDoc.ComponentDefinition.Features.ExtrudeFeatures.CreateExtrudeDefinition(oProfile, PartFeatureOperationEnum.kCutOperation)
                    oExtrudeDef.SetDistanceExtent(dblThickness, oDirection)
                    ExtrudeFeat = oDoc.ComponentDefinition.Features.ExtrudeFeatures.Add(oExtrudeDef)
                End If
                Exit For
            End If
        Next

        If count > 0 Then
            Dim FeatCol As ObjectCollection = oApp.TransientObjects.CreateObjectCollection
            If Not slotted Then FeatCol.Add(oHoleFeature)
            If slotted Then FeatCol.Add(ExtrudeFeat)

            Dim oPNPS As SketchDrivenPatternFeatures = oDoc.ComponentDefinition.Features.SketchDrivenPatternFeatures
            Dim oPNPDef As SketchDrivenPatternDefinition = oPNPS.CreateDefinition(FeatCol, oSketch)
            oPNPS.Add(oPNPDef)
        End If
    End Sub

End Class
