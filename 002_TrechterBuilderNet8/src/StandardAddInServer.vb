Imports Inventor

''' <summary>
''' The add-in's start: the host calls Activate when it loads the add-in and Deactivate when it unloads it.
''' </summary>
<System.Runtime.InteropServices.Guid("3217439e-81a8-420d-8b6e-6ae1fced0242")>
Public Class StandardAddInServer
    Implements ApplicationAddInServer

    ''' <summary>
    ''' WithEvents lets the Handles clause below receive the button's OnExecute; setting the field
    ''' to Nothing in Deactivate drops that hook.
    ''' </summary>
    Private WithEvents LayoutBuilderButton As ButtonDefinition

    Public Sub Activate(addInSiteObject As ApplicationAddInSite, firstTime As Boolean) Implements ApplicationAddInServer.Activate
        oApp = addInSiteObject.Application
        LayoutBuilderButton = oApp.CommandManager.ControlDefinitions.AddButtonDefinition("Layout Builder", "TrechterBuilder:LayoutBuilder", CommandTypesEnum.kShapeEditCmdType, GUID_LayoutBuilder)
        ' The panel goes on the Part ribbon's Tools tab, reusing the button's GUID as its client
        ' id, and is kept in Globals so that Deactivate can delete it.
        Globals.RibbonPanel = oApp.UserInterfaceManager.Ribbons("Part").RibbonTabs("id_TabTools").RibbonPanels.Add("TrechterBuilder", "TrechterBuilder:Panel", GUID_LayoutBuilder)
        Globals.RibbonPanel.CommandControls.AddButton(LayoutBuilderButton, True)
    End Sub

    Public Sub Deactivate() Implements ApplicationAddInServer.Deactivate
        Globals.RibbonPanel.Delete()
        Globals.RibbonPanel = Nothing
        LayoutBuilderButton = Nothing
        oApp = Nothing
    End Sub

    Private Sub LayoutBuilderButton_OnExecute(Context As NameValueMap) Handles LayoutBuilderButton.OnExecute
        ' Every click builds a new ButtonActions instance, so no instance is reused from one press
        ' to the next.
        Call New ButtonActions().Button_LayoutBuilder_Execute()
    End Sub

End Class
