''' <summary>
''' Creates and shows a new TrechterMain form on every layout-builder button call.
''' </summary>
Public Class ButtonActions

    Public Sub Button_LayoutBuilder_Execute()

        Dim oEinwurfTrechter As New TrechterMain
        oEinwurfTrechter.Show()

    End Sub

End Class
