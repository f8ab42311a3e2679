Public Class UserAddTag

    Public Shared Sub AddTop(strTag As String)
        Dim ilogicAuto = GetiLogicAddin()
        If ilogicAuto Is Nothing Then
            MessageBox.Show("Could not find ilogic automation plugin! Unable to complete actions!",
                            "Plugin Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub
        End If
        If oApp.ActiveDocument.DocumentType <> Inventor.DocumentTypeEnum.kPartDocumentObject Then
            MsgBox("Niet een part document")
            Exit Sub
        End If
        Dim oPartCompDocument As Inventor.PartDocument
        oPartCompDocument = CType(oApp.ActiveDocument, Inventor.PartDocument)
        ' Documents that cannot be modified are skipped without a message.
        If Not (oPartCompDocument.IsModifiable) Then

            Exit Sub
        End If
        Dim oSelectSet As Inventor.SelectSet
        oSelectSet = oPartCompDocument.SelectSet

        Dim FaceList As New List(Of Inventor.Face)
        ' Only faces are named; other selected entities are passed over.
        For Each ds In oSelectSet
            If TypeOf ds Is Inventor.Face Then FaceList.Add(ds)
        Next

        For i = 0 To FaceList.Count - 1

            ' Names are zero-based, so with strTag "Top" and three selected faces they become
            ' "Top0", "Top1" and "Top2".
            addNameToFace(oPartCompDocument, FaceList.Item(i), strTag & i)

        Next
        Dim oUIMgr = oApp.UserInterfaceManager
        For Each oDWin As Inventor.DockableWindow In oUIMgr.DockableWindows
            If oDWin.InternalName = "ilogic.treeeditor" Then
                ' Hiding and reshowing the iLogic tree editor forces it to redraw, so the new face
                ' names show up without reopening the window.
                oDWin.Visible = False
                oDWin.Visible = True
            End If
        Next
    End Sub
    Shared Sub addNameToFace(doc As Inventor.PartDocument, face As Inventor.Face, ByVal name As String)

        'attribute names
        Dim setName As String = "iLogicEntityNameSet"
        Dim entityNameAttname As String = "iLogicEntityName"

        Dim attEntityName As Inventor.Attribute = GetAttribute(face, setName, entityNameAttname)
        attEntityName.Value = name ' assign name to face


        Dim orderedAssetsAttName As String = "iLogicEntityNamesOrdered"
        Dim attNamedEntities As Inventor.Attribute = GetAttribute(doc, setName, orderedAssetsAttName)

        ' The ordered list is rebuilt only when the new name is not already one of its entries.
        If (vbTab & attNamedEntities.Value).contains(vbTab & Name & vbTab) = False Then
            Dim allNamedAttributes As Inventor.AttributesEnumerator = doc.AttributeManager.FindAttributes(setName, entityNameAttname)
            Dim allNamesString As String = ""
            For Each att As Inventor.Attribute In allNamedAttributes

                ' The list is one tab-separated string of every face name in the document, ending
                ' in a tab.
                allNamesString = allNamesString & att.Value & vbTab

            Next att

            attNamedEntities.Value = allNamesString
        End If


    End Sub
    ''' <summary>
    ''' Creates a missing attribute set or an empty string attribute, so callers can set Value
    ''' directly.
    ''' </summary>
    Public Shared Function GetAttribute(objectWithAttributes As Object, attSetName As String, attName As String) As Inventor.Attribute
        Dim oAttributeSet As Inventor.AttributeSet
        If objectWithAttributes.AttributeSets.NameIsUsed(attSetName) Then
            oAttributeSet = objectWithAttributes.AttributeSets.Item(attSetName)
        Else
            oAttributeSet = objectWithAttributes.AttributeSets.Add(attSetName)
        End If

        If oAttributeSet.NameIsUsed(attName) Then
            GetAttribute = oAttributeSet.Item(attName)
        Else
            GetAttribute = oAttributeSet.Add(attName, Inventor.ValueTypeEnum.kStringType, "")
        End If
        Return GetAttribute
    End Function
    Public Shared Sub CreateRule(strTag As String, i As Integer, FaceList As List(Of Inventor.Face), oDoc As Inventor.PartDocument, iLogicAuto As Object)
        Dim RuleName As String = "Aldetra_TemporaryRule"
        ' The rule names the face strTag & "_" & (i + 1), so strTag "Top" with i 0 gives "Top_1".
        ' Chr(34) wraps it in quotes as a string literal inside the rule.
        Dim RuleText As String = "Dim iLogicAuto = iLogicVb.Automation" & vbLf _
                                 & "Dim namedEntities = iLogicAuto.GetNamedEntities(ThisDoc.Document)" & vbLf _
                                 & "Dim f = ThisDoc.Document.SelectSet(1)" & vbLf _
                                 & "namedEntities.SetName(f, " & Chr(34) & strTag & "_" & i + 1 & Chr(34) & ")"

        Dim oRuleObj As Object
        Dim oSelectSet As Inventor.SelectSet
        'if there is a rule with the same name -> delete it
        oRuleObj = iLogicAuto.GetRule(oDoc, RuleName)
        ' Any leftover rule with this name is removed before a new one with the same name is
        ' added.
        If Not oRuleObj Is Nothing Then
            iLogicAuto.DeleteRule(oDoc, RuleName)
        End If

        'add new rule
        iLogicAuto.Addrule(oDoc, RuleName, "")
        oRuleObj = iLogicAuto.GetRule(oDoc, RuleName)

        'set the text of the rule
        oRuleObj.Text = RuleText
        oSelectSet = oDoc.SelectSet

        oSelectSet.Clear()
        ' The rule text reads SelectSet(1), so the selection is cleared first and holds only the
        ' target face; the user's earlier selection is lost.
        oSelectSet.Select(FaceList.Item(i))

        iLogicAuto.RunRule(oDoc, RuleName)
        ' The rule is deleted right after it runs, so it does not stay in the document.
        iLogicAuto.DeleteRule(oDoc, RuleName)
    End Sub
    Public Shared Function GetiLogicAddin() As Object
        'Returns a reference to the iLogicAutmotion object from any standalone exe that wants to use it

        'This function uses (and demonstrates) the *recommended* method for obtaining
        'a reference to the iLogicVb.Automation object. It's called the Addin pattern method

        'The recommended way to get a reference to iLogicVb.Automation is to use the Addin pattern provided by Inventor.
        'This consists of asking the application to provide a reference to the "ApplicationAddin object" for iLogic.
        'In other words, we define which AddIn we want (iLogic) by using its AddinId in CLSID form.
        'NOTE: If you want a ref to the ilogicAddin in order to add an event handler, then skip the "Activate" line
        'and get it directly from this function call. You will then later call .Activate() to fire the ilogicAddin up

        On Error GoTo ErrHand

        Dim ilogicAddin As Inventor.ApplicationAddIn
        ' Note: The ID here represents iLogic in all version of inventor.
        '   That is why it is not version specific. It is just a unique
        '   ID and any other ID's (made up) would work for this purpose.
        ' Note: This particular CLSID is for iLogic.
        '   Inventor does not know what it represents other than
        '   it was registered at install time as the progID for iLogic

        ilogicAddin = oApp.ApplicationAddIns.ItemById("{3bdd8d79-2179-4b11-8a5a-257b1c0263ac}")
        ' Nothing is returned when iLogic is not registered with Inventor.
        If ilogicAddin Is Nothing Then
            Return Nothing
        End If

        'Activate the addin to load (start) iLogic, add handlers, etc...
        ilogicAddin.Activate()

        'Only now can we get to the iLogicVb.Automation object via the addin object
        Return ilogicAddin.Automation
ErrHand:
        Return GetiLogicAddin
    End Function
End Class
