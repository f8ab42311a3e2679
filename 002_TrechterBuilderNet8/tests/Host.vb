Imports Inventor

''' <summary>
''' Plays the user at the CAD host stand-in: starts the host on a part, loads the add-in through its
''' start class, presses its ribbon button, selects entities, and answers the message boxes.
''' </summary>
Public Module Host
    Public Const Funnel As String = "Thickness 0.5" & vbLf & "SheetMetal" & vbLf &
        "Face -20,-20,40 20,-20,40 20,20,40 -20,20,40" & vbLf &
        "Face -5,-5,0 5,-5,0 20,-20,40 -20,-20,40" & vbLf &
        "Face 5,-5,0 5,5,0 20,20,40 20,-20,40" & vbLf &
        "Face 5,5,0 -5,5,0 -20,20,40 20,20,40" & vbLf &
        "Face -5,5,0 -5,-5,0 -20,-20,40 -20,20,40" & vbLf &
        "Face -5,-5,0 -5,5,0 5,5,0 5,-5,0"
    Public Const FlatPlate As String = "Thickness 0.5" & vbLf & "SheetMetal" & vbLf & "Face 0,0,0 40,0,0 40,30,0 0,30,0"

    Public Function StartHost(part As String) As Inventor.Application
        Dim app As New Inventor.Application()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".part")
        IO.File.WriteAllText(file, part)
        app.Documents.Open(file)
        Return app
    End Function

    ''' <summary>Activates the add-in and presses its ribbon button, as the host and the user do.</summary>
    Public Function OpenBuilder(app As Inventor.Application) As TrechterMain
        Dim addIn As New StandardAddInServer()
        addIn.Activate(New ApplicationAddInSite(app), True)
        Dim panel As RibbonPanel = Globals.RibbonPanel
        panel.CommandControls(1).ControlDefinition.Execute()
        addIn.Deactivate()
        Globals.oApp = app
        Return System.Windows.Forms.Application.OpenForms.OfType(Of TrechterMain)().Last()
    End Function

    ''' <summary>Sets the thickness and its table, as a run does.</summary>
    Public Sub UseThickness(cm As Double)
        Dim valid = True
        Globals.dblThickness = cm
        Globals.SetThicknessTable(valid)
    End Sub

    Public Function Part(app As Inventor.Application) As SurfaceBody
        Return app.ActiveDocument.ComponentDefinition.SurfaceBodies(1)
    End Function

    Public Function Tag(entity As Object) As String
        Return Globals.GetAttribute(entity.AttributeSets, "Tag")
    End Function

    Public Sub SelectOnly(app As Inventor.Application, ParamArray entities() As Object)
        app.ActiveDocument.SelectSet.Clear()
        For Each e In entities
            app.ActiveDocument.SelectSet.Select(e)
        Next
    End Sub

    Public Function Labels(app As Inventor.Application) As List(Of String)
        Dim texts As New List(Of String)
        For Each g As ClientGraphics In app.ActiveDocument.ComponentDefinition.ClientGraphicsCollection
            For Each n As GraphicsNode In g
                For Each t As TextGraphics In n
                    texts.Add(t.Text)
                Next
            Next
        Next
        Return texts
    End Function

    ''' <summary>
    ''' Runs the action while message boxes are answered with the given button text; returns each box's message.
    ''' </summary>
    Public Function Answering(action As Action, Optional answer As String = "OK") As List(Of String)
        Dim messages As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name <> "MessageBoxForm" Then Continue For
                                       Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                                       messages.Add(CStr(text))
                                       Dim button = f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = answer)
                                       button.PerformClick()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return messages
    End Function
End Module
