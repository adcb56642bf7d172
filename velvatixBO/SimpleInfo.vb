' Plain holder of a code, lookup text, description and suspend flag, filled by callers through its
' public fields. It implements IInfo and IInfoStatus so it can stand in lists beside
' database-backed info objects. Key, ToString and sorting all use the code.
Option Strict On
Public Class SimpleInfo
    Implements IComparable
    Implements Helper.IInfo
    Implements Helper.IInfoStatus

    Public _Code As String = String.Empty
    Public _LookUp As String = String.Empty
    Public _Description As String = String.Empty
    Public _Suspend As String = String.Empty


    Public Function Key() As String
        Return _Code
    End Function

    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _Code
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _LookUp
        End Get
    End Property

    Public ReadOnly Property Status() As Byte Implements velvatix.Helper.IInfoStatus.Status
        Get
            ' Trimmed and upper-cased first, so "c " gives Current and "S" gives Suspended; empty
            ' or any other text gives Null.
            Dim suspendStaus As String = _Suspend.ToUpper.Trim
            Select Case suspendStaus
                Case "C"
                    Return Helper.Status.Current
                Case "S"
                    Return Helper.Status.Suspended
                Case Else
                    Return Helper.Status.Null
            End Select
        End Get
    End Property

    Friend Function ToXML() As XElement
        ' The suspend flag is not written to the element; only code, lookup and description become
        ' attributes of an i element.
        Dim ele As XElement = <i Code=<%= Me._Code %> LookUp=<%= Me._LookUp %> Desc=<%= Me._Description %>/>
        Return ele
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Untrimmed string comparison against the argument's ToString, unlike the trimmed
        ' comparison in UTR and UTRInfo.
        Return _Code.CompareTo(obj.ToString)
    End Function

    Public Overrides Function ToString() As String
        Return _Code
    End Function

    ''' <summary>
    ''' Left empty, as this class keeps no cache.
    ''' </summary>
    Public Sub InvalidateCache()
    End Sub
End Class
