' Drives a form that works on the active Inventor part, called the skeleton, in two roles: tagging
' and building. On load, every face and edge of the skeleton's first body gets a "Number"
' attribute. The tag buttons write a "Tag" attribute onto selected faces or edges and draw
' matching labels as client graphics. The Start button walks the faces in the chosen number range
' and groups faces linked by edges tagged "join". For each group it derives the skeleton into a
' new sheet metal part, copies the tags across by number, and hands the group to the shared plate,
' face, flange and corner routines before placing the part in one new assembly. These steps pass
' state through shared variables such as SkeletonDoc, oDoc, PlateItems and ProcessedFaces, so they
' must run in the order shown.
Imports Inventor

Public Class TrechterMain
    Dim AppEvents As Inventor.ApplicationEvents
    ''' <summary>
    ''' First and last 1-based face numbers to build. They are filled from the face count on load
    ''' and read back from Num_Start and Num_End when Start is pressed.
    ''' </summary>
    Private startitem As Integer
    Private enditem As Integer

    ''' <summary>
    ''' Scratch lists for one part: the skeleton faces and edges whose Tag is copied to the derived
    ''' part. They are cleared before each run and again right after the copy.
    ''' </summary>
    Private ConnectedFaces As New List(Of Face)
    Private ConnectedEdges As New List(Of Edge)
    Public Sub New()
        MyBase.New()
        Me.Text = "Trechter Main"
        ' Set form size (width, height)
        Me.Size = New Size(800, 600)
        ' InitializeComponent runs after Text and Size are set, so any value it assigns to these
        ' wins.
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Labels exist only as client graphics on the skeleton, so they are removed when the form
    ''' closes. The collection is copied to a list first, because deleting while enumerating it
    ''' would change it under the loop.
    ''' </summary>
    Private Sub TrechterMain_Close() Handles Me.Closed
        ' Clear client graphics. ' Note: These can't be undone
        If SkeletonDoc IsNot Nothing AndAlso SkeletonDoc.ComponentDefinition.ClientGraphicsCollection.Count > 0 Then
            For Each g As Inventor.ClientGraphics In SkeletonDoc.ComponentDefinition.ClientGraphicsCollection.Cast(Of Inventor.ClientGraphics).ToList()
                g.Delete()
            Next
        End If
        ' Clear document reference, just in case.
        SkeletonDoc = Nothing
    End Sub
    Private Sub TrechterMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Attaches to an already running Inventor without starting one. oApp is set even when
        ' nothing is found, and the early exit leaves SkeletonDoc Nothing, which the checkbox
        ' handlers test before drawing.
        Dim obj As Object = ComObjectHelper.GetActiveObject("Inventor.Application", False)
        ' Check if we got something
        oApp = obj
        If Not obj Is Nothing Then
            SkeletonDoc = obj.ActiveDocument
        Else
            Console.WriteLine("Inventor application is not running.")
            Exit Sub
        End If
        osel = SkeletonDoc.SelectSet
        ' For a non-part document the form stays open with SkeletonDoc set, but nothing is
        ' numbered and no labels are drawn.
        If SkeletonDoc.DocumentType <> Inventor.DocumentTypeEnum.kPartDocumentObject Then
            MsgBox("current document is not a part")
            Exit Sub
        Else
            startitem = 1
            ' The default range covers every face of the first body, e.g. 1 to 24 for a body with
            ' 24 faces.
            enditem = SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1).Faces.Count
            ' Numbers must exist before labels are drawn and before Start, which uses them to map
            ' skeleton faces and edges onto the derived part.
            Call IndexPlatesAndEdges()
            Num_Start.Value = startitem
            Num_End.Value = enditem
            ' Setting Checked raises CheckedChanged only when the value changes. The explicit call
            ' that follows draws the labels when the box was already checked, and ManageCheckboxes
            ' deletes all graphics first, so running it twice draws no duplicates.
            CheckBox_ShowTags.Checked = True
            ManageCheckboxes()
        End If

    End Sub
    ''' <summary>
    ''' Numbers follow the body's enumeration order starting at 1, so a face's or edge's Number
    ''' equals its index in Faces.Item or Edges.Item. This runs on each load, so the numbers reflect
    ''' the order at that moment.
    ''' </summary>
    Public Sub IndexPlatesAndEdges()
        ' assign a number to plates and edges. Workaround for the Inventor bug that doubles a face after creating a baekoppeling (end condition reference)
        Dim i = 1
        For Each oFace As Inventor.Face In SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1).Faces
            SetAttribute(oFace.AttributeSets, "Number", i)
            i += 1
        Next
        i = 1
        For Each oEdge As Inventor.Edge In SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1).Edges
            SetAttribute(oEdge.AttributeSets, "Number", i)
            i += 1
        Next

    End Sub
    ''' <summary>
    ''' Appends at most one line per kind of problem to WarningText, however many edges show it:
    ''' edges that are not straight, and straight edges shorter than MinEdgeWidth. Lengths are in
    ''' Inventor's internal centimetres, hence the factor 10 in the millimetre text, e.g. 0.5 is
    ''' shown as 5mm.
    ''' </summary>
    Public Sub PrecheckPhase(ByRef WarningText As String)
        Dim bGeometry As Boolean = False
        Dim bSize As Boolean = False
        For Each e As Inventor.Edge In SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1).Edges
            If e.GeometryType <> Inventor.CurveTypeEnum.kLineSegmentCurve Then
                bGeometry = True
            Else
                Dim oLine As Inventor.LineSegment = e.Geometry
                If oLine.StartPoint.DistanceTo(oLine.EndPoint) < MinEdgeWidth Then
                    bSize = True
                End If
            End If
        Next
        If bGeometry = True Then
            WarningText = WarningText & "Warning, some edges are not straight" & vbLf
        End If
        If bSize = True Then
            WarningText = WarningText & "Warning, Some edges are smaller than " & MinEdgeWidth * 10 & "mm" & vbLf
        End If
    End Sub
    Public Sub Button_Start_Click(sender As Object, e As EventArgs) Handles Button_Start.Click
        ''this macro will create a trechterbuilder. It takes a sheetmetal part as input
        If SkeletonDoc.FullFileName = "" Then
            MsgBox("Save first")
            Exit Sub
        End If
        ' Only documents of the sheet metal part subtype pass; any other subtype is refused with
        ' the conversion prompt.
        If SkeletonDoc.DocumentSubType.DocumentSubTypeID <> "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}" Then
            MsgBox("Convert document to sheetmetal")
            Exit Sub
        End If
        Dim WarningText As String = ""
        Call PrecheckPhase(WarningText)
        ' Warnings do not stop the run by themselves. The user decides, and No ends the run before
        ' anything is created.
        If WarningText <> "" Then
            Dim Result = MessageBox.Show(WarningText & "Are you sure to continue? This will likely result in errors", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Result = DialogResult.No Then
                Exit Sub
            End If
        End If
        ' Resets all per-run state so a second run in the same session starts empty. PlateItems in
        ' particular must be empty, because CreatePlateItems indexes it from 0.
        startitem = Num_Start.Value
        enditem = Num_End.Value
        ProcessedFaces.Clear()
        oSMF = Nothing
        CornerRoundEdges.Clear()
        PlateItems.Clear()
        ConnectedFaces.Clear()
        ConnectedEdges.Clear()
        UserCancel = False
        ' The thickness is in internal units and rounded to two decimals, e.g. 0.29999 becomes
        ' 0.3. The same value is written into every new part below.
        dblThickness = Math.Round(SkeletonDoc.ComponentDefinition.Parameters.Item("Thickness").Value, 2)
        Dim bThicknesscheck = True
        ' SetThicknessTable clears bThicknesscheck through ByRef when it rejects the thickness.
        Call SetThicknessTable(bThicknesscheck)
        If bThicknesscheck = False Then
            MsgBox("Incorrect Thickness (valid = 3, 5, 10mm" & vbLf & "Please adjust and restart")
            Exit Sub
        End If
        Dim item As Integer
        Dim osbo = SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1)
        Dim strTag As String = ""

        ' One assembly per run collects every part built in the loop.
        AssyDoc = oApp.Documents.Add(Inventor.DocumentTypeEnum.kAssemblyDocumentObject, oApp.DesignProjectManager.ActiveDesignProject.TemplatesPath & "\Standard.iam", True)

        ' One progress step per face of the body, including faces outside the range, so the bar
        ' fills over the whole loop.
        Globals.progressbar = oApp.CreateProgressBar(False, osbo.Faces.Count, "TrechterBuilder", True)
        ' Cancel only sets UserCancel, which is checked at the top of each pass, so the part in
        ' progress is finished before the loop ends.
        AddHandler Globals.progressbar.OnCancel, AddressOf OnCancel
        For item = 1 To osbo.Faces.Count
            If UserCancel Then Exit For
            Globals.progressbar.UpdateProgress()
            If item >= startitem And item <= enditem Then
                ' Faces already absorbed into an earlier join group were built with that group.
                ' Each group therefore yields one part, started from its lowest-numbered face in
                ' the range.
                If ProcessedFaces.Contains(osbo.Faces.Item(item)) Then
                    Continue For
                End If
                strTag = ""
                ' Errors from reading the tag are swallowed and the face is still built. Faces
                ' whose tag contains open or entry, in any letter case, are skipped only as
                ' starting faces; a join walk from another face can still include them.
                Try
                    strTag = GetAttribute(osbo.Faces.Item(item).AttributeSets, "Tag")
                    If strTag.ToLower.Contains("open") Or strTag.ToLower.Contains("entry") Then
                        Continue For
                    End If
                Catch ex As Exception

                End Try


                ' Each group gets its own sheet metal part that derives the whole skeleton as a
                ' work surface, so faces can be addressed by the same numbers as in the skeleton.
                oDoc = oApp.Documents.Add(Inventor.DocumentTypeEnum.kPartDocumentObject, oApp.DesignProjectManager.ActiveDesignProject.TemplatesPath & "\Sheet Metal.ipt", True)
                oDoc.ComponentDefinition.Parameters.Item("Thickness").Value = dblThickness
                osel = oDoc.SelectSet
                Dim oDerivedPartUniformScaleDef As Inventor.DerivedPartUniformScaleDef
                oDerivedPartUniformScaleDef = oDoc.ComponentDefinition.ReferenceComponents.DerivedPartComponents.CreateUniformScaleDef(SkeletonDoc.FullFileName)
                If oDerivedPartUniformScaleDef.DeriveStyle <> Inventor.DerivedComponentStyleEnum.kDeriveAsWorkSurface Then
                    oDerivedPartUniformScaleDef.DeriveStyle = Inventor.DerivedComponentStyleEnum.kDeriveAsWorkSurface
                End If
                oDoc.ComponentDefinition.ReferenceComponents.DerivedPartComponents.Add(oDerivedPartUniformScaleDef)
                oApp.CommandManager.ControlDefinitions.Item("AppViewCubeHomeCmd").Execute()
                oApp.ActiveView.Fit(True)

                Dim JoinEdges As List(Of Edge) = New List(Of Edge)
                Dim CurrentFace As Face
                CurrentFace = osbo.Faces.Item(item)
                Dim i As Integer = 0
                ' Walks the join edges from this face on the skeleton, filling ProcessedFaces,
                ' ConnectedFaces and ConnectedEdges. FindConnectedFaces then adds every face on
                ' either side of those edges, so neighbouring tags are copied too.
                FindFacesToJoin(CurrentFace, JoinEdges, i)
                FindConnectedFaces()
                'copy attributes of face and edges
                Dim FaceList As List(Of Integer) = New List(Of Integer)
                Dim facenumber As Integer
                ' Each skeleton face's Tag goes to the derived face at the index given by its
                ' Number. This relies on the derived body listing faces in the same order as the
                ' skeleton.
                For Each f In ConnectedFaces
                    facenumber = GetAttribute(f.AttributeSets, "Number")
                    FaceList.Add(facenumber)
                    strTag = GetAttribute(f.AttributeSets, "Tag")
                    SetAttribute(oDoc.ComponentDefinition.WorkSurfaces.Item(1).SurfaceBodies.Item(1).Faces.Item(facenumber).AttributeSets, "Tag", strTag)
                Next
                Dim Edgenumber As Integer
                ' Edges are copied the same way, by their Number as index into the derived body's
                ' edges.
                For Each f In ConnectedEdges
                    Edgenumber = GetAttribute(f.AttributeSets, "Number")
                    strTag = GetAttribute(f.AttributeSets, "Tag")
                    SetAttribute(oDoc.ComponentDefinition.WorkSurfaces.Item(1).SurfaceBodies.Item(1).Edges.Item(Edgenumber).AttributeSets, "Tag", strTag)
                Next
                ConnectedFaces.Clear()
                ConnectedEdges.Clear()

                ' JoinEdges is reused as the visited-edge list for the walk over the derived part,
                ' so it has to start empty.
                JoinEdges.Clear()
                For Each s As Inventor.WorkSurface In oDoc.ComponentDefinition.WorkSurfaces
                    ' Hides the derived work surfaces so only the built sheet metal shows.
                    s.Visible = False
                Next
                Dim CurrentPlate As Face
                ' The start face in the derived part is taken at the same index, item, as in the
                ' skeleton.
                CurrentPlate = oDoc.ComponentDefinition.WorkSurfaces.Item(1).SurfaceBodies.Item(1).Faces.Item(item)
                i = 0
                CreatePlateItems(CurrentPlate, JoinEdges, i)
                ' Every plate gets its base sketch and Start in one pass. ProcessFace and
                ' FindNeighbours run only after all plates have been started.
                For i = 0 To PlateItems.Count - 1
                    Initialize(i)
                    CreateSketch.BaseSketch(i)
                    CreateFace.Start(item, i)

                Next

                For i = 0 To PlateItems.Count - 1
                    CreateFace.ProcessFace(i)
                Next
                CreateFace.FindNeighbours()

                For i = 0 To PlateItems.Count - 1
                    CreateHolePattern(PlateItems.Item(i).GetBaseSketch, False, False)
                Next
                If CheckBox_Horizontalize.Checked = True Then
                    Call HorizontalFlanges()
                End If
                oApp.CommandManager.ControlDefinitions.Item("AppViewCubeHomeCmd").Execute()
                oApp.ActiveView.Fit(True)
                ' Flanges, corner seams, flange holes and corner rounds follow in this fixed
                ' order, with UpdateFaceAndEdge between the steps that change the model.
                CreateFlanges.Start()
                UpdateFaceAndEdge()
                CreateCornerSeams()
                UpdateFaceAndEdge()
                CreateFlanges.FlangeHolePattern()
                UpdateFaceAndEdge()
                CreateCornerRound()
                ' Rebuild2(True) accepts errors and continues, so a failing feature does not halt
                ' the loop.
                oDoc.Rebuild2(True)
                ' Per-part lists must be emptied before the next group, or its plate items would
                ' carry over.
                CleanupPart()
                PlaceInAssembly() 'creates a sequence in assembly
                oApp.CommandManager.ControlDefinitions.Item("AppViewCubeHomeCmd").Execute()
                oApp.ActiveView.Fit(True)
            End If
        Next
        ' Also reached after a cancel, since Exit For leads here.
        Globals.progressbar.Close()
    End Sub

    ''' <summary>
    ''' Adds both faces of each gathered edge, skipping faces already listed. ConnectedEdges can
    ''' hold the same edge from two faces, and this check absorbs that.
    ''' </summary>
    Sub FindConnectedFaces()
        For Each e As Inventor.Edge In ConnectedEdges
            For Each f As Inventor.Face In e.Faces
                If Not ConnectedFaces.Contains(f) Then
                    ConnectedFaces.Add(f)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Depth-first walk over the skeleton. It marks the face as processed, records each edge not
    ''' yet crossed as a join, and recurses through every edge whose Tag contains "join"
    ''' (case-sensitive) into the face on its other side. An edge is put in JoinEdges before it is
    ''' crossed, so each join edge is crossed at most once; i counts the recursive calls.
    ''' </summary>
    Sub FindFacesToJoin(CurrentFace As Inventor.Face, ByRef JoinEdges As List(Of Edge), ByRef i As Integer)
        ProcessedFaces.Add(CurrentFace)
        ConnectedFaces.Add(CurrentFace)
        Dim strTag As String
        For Each e As Inventor.Edge In CurrentFace.Edges
            strTag = GetAttribute(e.AttributeSets, "Tag")
            If JoinEdges.Contains(e) Then
                Continue For
            End If
            ConnectedEdges.Add(e)
            If strTag.Contains("join") Then
                JoinEdges.Add(e)
                For Each o As Object In e.Faces
                    If o Is CurrentFace Then
                        Continue For
                    Else
                        i += 1
                        FindFacesToJoin(o, JoinEdges, i)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the same join graph as FindFacesToJoin, but on the derived part, whose edges only
    ''' carry "join" because the tag copy above ran first. A face already made a plate item, as where
    ''' joins form a ring, is not added again. i must always equal the index of the item just added:
    ''' it starts at 0 and is only raised by one before each recursive call.
    ''' </summary>
    Sub CreatePlateItems(CurrentFace As Inventor.Face, ByRef JoinEdges As List(Of Edge), ByRef i As Integer)
        Dim tempitem As New PlateItem
        PlateItems.Add(tempitem)
        PlateItems.Item(i).SetDerivedFace(CurrentFace)
        PlateItems.Item(i).SetFaceTag(FindKeyWord(GetAttribute(CurrentFace.AttributeSets, "Tag")))

        Dim strTag As String
        For Each e As Inventor.Edge In CurrentFace.Edges
            strTag = GetAttribute(e.AttributeSets, "Tag")
            If JoinEdges.Contains(e) Then
                Continue For
            End If
            If strTag.Contains("join") Then
                JoinEdges.Add(e)
                For Each o As Object In e.Faces
                    If o Is CurrentFace OrElse PlateItems.Exists(Function(p) p.GetDerivedFace() Is o) Then
                        Continue For
                    Else
                        i += 1
                        CreatePlateItems(o, JoinEdges, i)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Raised by the progress bar's cancel button. It only flags the loop to stop and shows the
    ''' message on the bar.
    ''' </summary>
    Sub OnCancel()
        UserCancel = True
        Globals.progressbar.Message = "Gebruiker heeft op cancel gedrukt, laatste onderdeel wordt afgerond"
        Globals.progressbar.UpdateProgress()
    End Sub

    ''' <summary>
    ''' Resets per-part state after each build, so the next group starts with empty PlateItems and
    ''' CornerRoundEdges.
    ''' </summary>
    Sub CleanupPart()
        oSMF = Nothing
        'work around to avoid modelstate problems (begbmerktypevlakeval)
        CornerRoundEdges.Clear()
        PlateItems.Clear()
    End Sub

    ''' <summary>
    ''' CreateMatrix gives an identity matrix, so each part is placed with no offset. Close(True)
    ''' closes the part without saving, and clearing oDoc leaves the next pass to create a fresh
    ''' one.
    ''' </summary>
    Public Sub PlaceInAssembly()
        Dim oMatrix As Matrix
        AssyDoc.Activate()
        oMatrix = oApp.TransientGeometry.CreateMatrix
        AssyDoc.ComponentDefinition.Occurrences.AddByComponentDefinition(oDoc.ComponentDefinition, oMatrix)
        oDoc.Activate()
        oDoc.Close(True)
        oDoc = Nothing
    End Sub

    Public Sub Button_Top_Click(sender As Object, e As EventArgs) Handles Button_Top.Click
        ' Face tags get a running number, e.g. top1, top2.
        AddTag("top", "face")
    End Sub
    Private Sub Button_Flat_Click(sender As Object, e As EventArgs) Handles Button_Flat.Click
        AddTag("flat", "face")
    End Sub

    Private Sub Button_Entry_Click(sender As Object, e As EventArgs) Handles Button_Entry.Click
        AddTag("entry", "face")
    End Sub
    Private Sub Button_Open_Click(sender As Object, e As EventArgs) Handles Button_Open.Click
        AddTag("open", "face")
    End Sub

    Private Sub Button_Slot_Click(sender As Object, e As EventArgs) Handles Button_Slot.Click
        ' Slot goes through AddTagSlot, which writes the bare word without a number.
        AddTagSlot("slot", "face")
    End Sub
    Private Sub Button_Join_Click(sender As Object, e As EventArgs) Handles Button_Join.Click
        ' Join is the only edge tag, and the one Start follows when grouping faces into a part.
        AddTag("join", "line")
    End Sub

    ' tag overview section
    Private Sub CheckBox_ShowTags_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_ShowTags.CheckedChanged
        If Not SkeletonDoc Is Nothing Then
            ManageCheckboxes()
        End If
    End Sub
    Private Sub CheckBox_PlateNumbers_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_PlateNumbers.CheckedChanged
        If Not SkeletonDoc Is Nothing Then
            ManageCheckboxes()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds all labels from scratch, since every client graphic is deleted first. Faces get a
    ''' label from the checked options, e.g. "7 - top2" with both boxes checked or "7" with numbers
    ''' only, while edges show their Tag. Empty labels are dropped by ShowGraphics.
    ''' </summary>
    Public Sub ManageCheckboxes()
        'reset graphics
        For Each g As Inventor.ClientGraphics In SkeletonDoc.ComponentDefinition.ClientGraphicsCollection.Cast(Of Inventor.ClientGraphics).ToList()
            g.Delete()
        Next
        oApp.ActiveView.Update()
        If CheckBox_ShowTags.Checked = True Or CheckBox_PlateNumbers.Checked = True Then
            Dim ObjTagDict = New Dictionary(Of Object, String)
            Dim strTag As String
            Dim strNumber As String
            Dim Label = ""
            Dim osbo = SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1)
            For Each FaceObj In osbo.Faces
                strTag = ""
                strNumber = ""
                Label = ""
                If CheckBox_ShowTags.Checked Then
                    strTag = GetAttribute(FaceObj.AttributeSets, "Tag")
                End If
                If CheckBox_PlateNumbers.Checked = True Then
                    strNumber = GetAttribute(FaceObj.AttributeSets, "Number")
                End If

                If CheckBox_ShowTags.Checked = True And CheckBox_PlateNumbers.Checked = True Then
                    If strTag <> "" Then Label = strNumber & " - " & strTag
                    If strTag = "" Then Label = strNumber
                End If
                If CheckBox_ShowTags.Checked = True And CheckBox_PlateNumbers.Checked = False Then
                    Label = strTag
                End If
                If CheckBox_ShowTags.Checked = False And CheckBox_PlateNumbers.Checked = True Then
                    Label = strNumber
                End If
                If CheckBox_ShowTags.Checked = False And CheckBox_PlateNumbers.Checked = False Then
                    Label = strTag
                End If
                ObjTagDict.Add(FaceObj, Label)
            Next
            For Each EdgeObj In osbo.Edges
                ObjTagDict.Add(EdgeObj, GetAttribute(EdgeObj.AttributeSets, "Tag"))
            Next
            Call ShowGraphics(ObjTagDict)
        End If

    End Sub
    ''' <summary>
    ''' Unlike AddTag, the old Tag is not deleted first, only its label graphic. The value handed to
    ''' SetAttribute is the bare word "slot".
    ''' </summary>
    Public Sub AddTagSlot(strTag As String, strType As String)
        Dim SelSet As SelectSet = SkeletonDoc.SelectSet
        Call FilterSelection(SelSet, strType)
        If SelSet.Count = 0 Then Exit Sub
        Dim NewTagDict As New Dictionary(Of Object, String)
        Dim OldTagDict As New Dictionary(Of Object, String)

        For Each x In SelSet
            NewTagDict.Add(x, strTag)
            OldTagDict.Add(x, GetAttribute(x.AttributeSets, "Tag"))

        Next
        Call DeleteGraphics(OldTagDict)

        For Each key In NewTagDict
            If key.Value = "" Then
                Continue For
            Else
                SetAttribute(key.Key.AttributeSets, "Tag", key.Value)
            End If
        Next
        ' update graphics
        If CheckBox_ShowTags.Checked = True Then
            ' ShowGraphics replaces the label "slot" with the Tag now stored, so the drawn text is
            ' whatever SetAttribute left.
            Call ShowGraphics(NewTagDict)
        End If
    End Sub

    ''' <summary>
    ''' Numbers the selection on from the highest number among unselected entities, e.g. with top1
    ''' and top2 elsewhere, two selected faces become top3 and top4. Selected entities are left out
    ''' of that search, so retagging a selection can reuse its own numbers.
    ''' </summary>
    Public Sub AddTag(strTag As String, strType As String)
        ' this subroutine adds tags to the selected shapes
        Dim SelSet As SelectSet = SkeletonDoc.SelectSet
        Call FilterSelection(SelSet, strType)
        If SelSet.Count = 0 Then Exit Sub
        Dim NewTagDict As New Dictionary(Of Object, String)
        Dim OldTagDict As New Dictionary(Of Object, String)
        Dim i As Integer = GetHighestTagInteger(SelSet, strTag, strType) + 1
        For Each x In SelSet
            NewTagDict.Add(x, strTag & i)
            OldTagDict.Add(x, GetAttribute(x.AttributeSets, "Tag"))
            i += 1
        Next

        ' Old tags and their labels are removed before the new ones are written, so no label of a
        ' previous tag stays behind.
        Call DeleteTags(OldTagDict)
        Call DeleteGraphics(OldTagDict)

        For Each key In NewTagDict
            If key.Value = "" Then
                Continue For
            Else
                SetAttribute(key.Key.AttributeSets, "Tag", key.Value)
            End If
        Next
        ' update graphics
        If CheckBox_ShowTags.Checked = True Then
            Call ShowGraphics(NewTagDict)
        End If

    End Sub

    ''' <summary>
    ''' Trims the document's own SelectSet in place, so the user's selection in Inventor changes
    ''' too. It counts down because removing item n shifts the later items, and counting up would
    ''' skip one after each removal. "face", "line" and "both" keep faces, edges or both; any other
    ''' string removes nothing.
    ''' </summary>
    Sub FilterSelection(oSel As SelectSet, strType As String)
        Dim iSelNum = oSel.Count
        For i As Integer = iSelNum To 1 Step -1
            If strType = "face" Then
                If Not oSel(i).type = ObjectTypeEnum.kFaceObject Then
                    oSel.Remove(i)
                End If
            End If
            If strType = "line" Then
                If Not oSel(i).type = ObjectTypeEnum.kEdgeObject Then
                    oSel.Remove(i)
                End If
            End If
            If strType = "both" Then
                If Not (oSel(i).type = ObjectTypeEnum.kEdgeObject Or oSel(i).type = ObjectTypeEnum.kFaceObject) Then
                    oSel.Remove(i)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Among unselected entities of the given kind, it strips the tag word (and "_slot" for faces)
    ''' and parses what is left, e.g. "top12_slot" gives 12 for "top". Tags leaving non-numeric text
    ''' are ignored, and 0 is returned when nothing matches, so numbering starts at 1. "both" takes
    ''' neither branch and returns 0.
    ''' </summary>
    Function GetHighestTagInteger(oSel As SelectSet, strTag As String, strType As String) As Integer
        ' this function returns the number of the last selected face or edge with a tag
        ' it will be used as starting point for numbering
        strTag = strTag.ToLower
        Dim osbo = SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1)
        Dim NumList As New List(Of Integer)
        Dim SelectedObjs As New List(Of Object)
        For Each x In oSel
            SelectedObjs.Add(x)
        Next
        If strType = "face" Then
            For Each FaceObj In osbo.Faces
                If SelectedObjs.Contains(FaceObj) Then
                    Continue For
                End If
                Dim strFullTag As String = GetAttribute(FaceObj.AttributeSets, "Tag")
                If strFullTag.Contains(strTag) Then
                    strFullTag = strFullTag.Replace(strTag, "")
                    strFullTag = strFullTag.Replace("_slot", "")
                    Try
                        If strFullTag <> "" Then
                            NumList.Add(CInt(strFullTag))
                        End If
                    Catch
                    End Try
                End If
            Next
        End If

        If strType = "line" Then
            For Each EdgeObj In osbo.Edges
                If SelectedObjs.Contains(EdgeObj) Then
                    Continue For
                End If
                Dim strFullTag As String = GetAttribute(EdgeObj.AttributeSets, "Tag")
                If strFullTag.Contains(strTag) Then
                    strFullTag = strFullTag.Replace(strTag, "")
                    Try
                        If strFullTag <> "" Then
                            NumList.Add(CInt(strFullTag))
                        End If
                    Catch
                    End Try
                End If
            Next
        End If
        If NumList.Count > 0 Then
            Return NumList.Max
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Removes the Tag attribute and the labels of the selected faces and edges; their Number
    ''' attribute is kept.
    ''' </summary>
    Private Sub Button_DeleteTags_Click(sender As Object, e As EventArgs) Handles Button_DeleteTags.Click
        Dim SelSet As SelectSet = SkeletonDoc.SelectSet
        Call FilterSelection(SelSet, "both")
        If SelSet.Count = 0 Then Exit Sub
        Dim TagDictList As New Dictionary(Of Object, String)
        For Each x In SelSet
            TagDictList.Add(x, GetAttribute(x.AttributeSets, "Tag"))
        Next
        If TagDictList.Count > 0 Then
            Call DeleteTags(TagDictList)
        End If
        If TagDictList.Count > 0 Then
            Call DeleteGraphics(TagDictList)
        End If
    End Sub
    ''' <summary>
    ''' Clears tags and labels on every face and edge of the first body.
    ''' </summary>
    Private Sub Button_ClearAllTags_Click(sender As Object, e As EventArgs) Handles Button_ClearAllTags.Click
        Dim TagDictList As New Dictionary(Of Object, String)
        Dim osbo = SkeletonDoc.ComponentDefinition.SurfaceBodies.Item(1)
        For Each FaceObj In osbo.Faces
            TagDictList.Add(FaceObj, GetAttribute(FaceObj.AttributeSets, "Tag"))
        Next
        For Each EdgeObj In osbo.Edges
            TagDictList.Add(EdgeObj, GetAttribute(EdgeObj.AttributeSets, "Tag"))
        Next
        Call DeleteTags(TagDictList)
        Call DeleteGraphics(TagDictList)
    End Sub
    ''' <summary>
    ''' Deletes only the "Tag" entry in the "TrechterAttributes" set, leaving the set and any Number
    ''' in place. Entities without it are passed over.
    ''' </summary>
    Public Sub DeleteTags(ObjTagList As Dictionary(Of Object, String))
        If ObjTagList.Count = 0 Then Exit Sub
        For Each EntObj In ObjTagList.Keys
            If EntObj.AttributeSets.NameIsUsed("TrechterAttributes") Then
                If EntObj.AttributeSets.Item("TrechterAttributes").NameIsUsed("Tag") Then
                    EntObj.AttributeSets.Item("TrechterAttributes").Item("Tag").Delete()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Faces get red labels at PointOnFace and edges orange ones at PointOnEdge, and entities with
    ''' an empty label are skipped. Errors while building a label are swallowed so one failing
    ''' entity does not stop the rest, and the view is refreshed once at the end.
    ''' </summary>
    Public Sub ShowGraphics(ObjTagList As Dictionary(Of Object, String))
        For Each i As KeyValuePair(Of Object, String) In ObjTagList
            If i.Value = "" Then
                Continue For
            End If
            Dim oEntity As Object = i.Key
            Dim strLabelText As String = i.Value
            If strLabelText = "slot" Then
                strLabelText = GetAttribute(oEntity.attributesets, "Tag")
            End If
            'determine placement in the faces
            Dim oStartPoint As Inventor.Point = Nothing
            Dim LabelR As Integer
            Dim LabelG As Integer
            Dim LabelB As Integer
            If oEntity.Type = ObjectTypeEnum.kFaceObject Then
                oStartPoint = oApp.TransientGeometry.CreatePoint(oEntity.PointOnFace.X, oEntity.PointOnFace.Y, oEntity.PointOnFace.Z)
                LabelR = 255
                LabelG = 0
                LabelB = 0
            ElseIf oEntity.Type = ObjectTypeEnum.kEdgeObject Then
                oStartPoint = oApp.TransientGeometry.CreatePoint(oEntity.PointOnEdge.X, oEntity.PointOnEdge.Y, oEntity.PointOnEdge.Z)
                LabelR = 255
                LabelG = 155
                LabelB = 0
            End If

            Try
                Dim oCG_Label As New CG_Label(SkeletonDoc, strLabelText, oStartPoint, LabelR, LabelG, LabelB)
            Catch
            End Try
        Next
        oApp.ActiveView.Update()
    End Sub

    ''' <summary>
    ''' Graphics are looked up by the tag text, or by "n - tag" as drawn with the plate numbers.
    ''' Entities without a matching graphic are ignored.
    ''' </summary>
    Public Sub DeleteGraphics(ObjTagList As Dictionary(Of Object, String))
        Dim oCompDef As Inventor.ComponentDefinition = SkeletonDoc.ComponentDefinition
        Dim oCGCol As Inventor.ClientGraphicsCollection = oCompDef.ClientGraphicsCollection
        ' With tags shown and no graphics present, there is nothing to delete.
        If CheckBox_ShowTags.Checked = True And oCGCol.Count = 0 Then Exit Sub
        For Each Entry In ObjTagList
            Dim TagString As String = Entry.Value
            If TagString <> "" Then
                ' Both names are tried, and a missing item only raises an error that is ignored.
                Try
                    oCompDef.ClientGraphicsCollection.Item(TagString).Delete()
                Catch
                End Try
                Try
                    oCompDef.ClientGraphicsCollection.Item(GetAttribute(Entry.Key.AttributeSets, "Number") & " - " & TagString).Delete()
                Catch
                End Try
            End If
        Next
        oApp.ActiveView.Update()
    End Sub

End Class
