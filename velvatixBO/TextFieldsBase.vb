Imports velvatix.Helper

''' <summary>
''' A business object whose text and date setters work alike: Nothing is kept as an empty string, and
''' only a real change is stored and reported.
''' </summary>
<Serializable()>
Public MustInherit Class TextFieldsBase(Of T As TextFieldsBase(Of T))
    Inherits BusinessBase(Of T)

    Protected Sub SetText(ByRef field As String, ByVal value As String, ByVal name As String)
        CanWriteProperty(name, True)
        If value Is Nothing Then value = String.Empty
        If Not field.Equals(value) Then
            field = value
            PropertyHasChanged(name)
        End If
    End Sub

    Protected Sub SetDate(ByRef field As SmartDate, ByVal value As String, ByVal name As String)
        CanWriteProperty(name, True)
        If value Is Nothing Then value = String.Empty
        If Not field.Text.Equals(value) Then
            field.Text = value
            PropertyHasChanged(name)
        End If
    End Sub

End Class
