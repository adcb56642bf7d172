' Shows any non-null object in a modal property grid with every item collapsed and a caption that
' defaults to "Properties", then disposes the dialog once it closes.
Imports ComponentFactory.Krypton.Toolkit

Public Class PropertiesDialog


    Public Shared Sub ShowPropertiesOf(ByRef _object As Object)
        ShowPropertiesOf(_object, "Properties")
    End Sub

    Public Shared Sub ShowPropertiesOf(ByRef _object As Object, ByVal Header As String)
        If _object Is Nothing Then Exit Sub
        Dim dlg As New PropertiesDialog
        dlg.Text = Header
        dlg.PropertyGrid1.SelectedObject = _object
        dlg.PropertyGrid1.CollapseAllGridItems()
        dlg.ShowDialog()
        dlg.Dispose()
    End Sub

End Class
