Partial Public Class ALOG

    ''' <summary>As Log(source, activity, DTB); a change posted from a form names the form and its
    ''' data id in the activity.</summary>
    Public Shared Sub Log(ByVal source As Object, ByVal pActivity As String, ByVal DTB As String, ByVal postingForm As PostingFormInfo)
        If postingForm IsNot Nothing Then pActivity = String.Format("{0} (form {1})", pActivity, postingForm)
        Log(source, pActivity, DTB)
    End Sub
End Class
