''' <summary>
''' Holds a field mapping; Name shows the description followed by a key built from the mandatory
''' flag and Id.
''' </summary>
Public Class Mapping
    Public Property Id As String
    Public Property Descriptn As String

    Public ReadOnly Property Name As String
        Get
            Return String.Format("{0} ({1})", _descriptn, GetFieldMapRange)
        End Get
    End Property

    Public Function GetFieldMapRange() As String
        ' With Id "7", a flag of exactly "Y" gives "d__7"; any other flag gives "f__7".
        Return String.Format("{0}__{1}", If(_isMandatory.Equals("Y"), "d", "f"), _id)
    End Function

    Public Property MapTo As String
    Public Property IsMandatory As String
End Class
