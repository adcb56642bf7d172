Imports Csla.Data
Imports velvatix.Helper

Namespace HR

''' <summary>
''' Read-only employee extension row (velvatix_HR_EMPL_EXT) for lists. Identity and Code are the
''' employee code.
''' </summary>
<Serializable()> _
Public Class EEXInfo
    Inherits Csla.ReadOnlyBase(Of EEXInfo)
    Implements IComparable, IInfo

    Private _emplCode As String = String.Empty
    Private _empDesc0 As String = String.Empty

    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property EmpDesc0() As String
        Get
            Return _empDesc0
        End Get
    End Property

    ''' <summary>
    ''' Identity is the employee code alone, so two rows with the same code count as the same
    ''' object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _emplCode
    End Function

    ''' <summary>
    ''' Compares ordinally after trimming both sides, so "E01 " against "E01" gives 0, and upper
    ''' case sorts before lower case.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Return String.CompareOrdinal(_emplCode.Trim, IDObject.ToString.Trim)
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _empDesc0
        End Get
    End Property
    ''' <summary>
    ''' The description comes from the employee list, not from this row. The row's own EMP_DESC0 is
    ''' exposed through LookUp.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return EMPInfoList.GetDescription(_emplCode)
        End Get
    End Property

    Friend Shared Function GetEEXInfo(ByVal dr As SafeDataReader) As EEXInfo
        Return New EEXInfo(dr)
    End Function

    ''' <summary>
    ''' Gives an instance that carries only the key, which EEXInfoList.ContainsCode returns when no
    ''' row matches. EmpDesc0 stays empty.
    ''' </summary>
    Friend Shared Function EmptyEEXInfo(Optional ByVal pEmplCode As String = "") As EEXInfo
        Return New EEXInfo With {._emplCode = pEmplCode}
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trailing padding is removed so that the exact code match in EEXInfoList.ContainsCode works
    ''' against unpadded keys.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _empDesc0 = dr.GetString("EMP_DESC0").TrimEnd
    End Sub

End Class

End Namespace
