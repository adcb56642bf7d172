Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace HR

''' <summary>
''' Read-only contract extension row (velvatix_HR_EMPL_CONTRACT_EXT) for lists. Identity and Code
''' are the contract number without its version, as in ECE.
''' </summary>
<Serializable()> _
Public Class ECEInfo
    Inherits Csla.ReadOnlyBase(Of ECEInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Holds only the contract-number part of CTR_NO, trimmed and without the version. It serves as
    ''' the identity, as Code, and as the key that CompareTo and ECEInfoList.ContainsCode match on.
    ''' </summary>
    Private _ctrNo As String = String.Empty
    Private _version As String = String.Empty
    Private _emplCode As String = String.Empty

    Public ReadOnly Property CtrNo() As String
        Get
            Return _ctrNo
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return _version
        End Get
    End Property
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _ctrNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Compares ordinally, so the match is case-sensitive. Both sides are trimmed, so a key
        ' written "C1 " equals "C1". The argument is read through ToString, so a plain key string
        ' is the expected input.
        Return String.CompareOrdinal(_ctrNo.Trim, IDObject.ToString.Trim)
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _ctrNo
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' Runs the EMPInfoList lookup on each read, so the text follows the employee list's
            ' current state.
            Return EMPInfoList.GetDescription(_emplCode)
        End Get
    End Property

    Friend Shared Function GetECEInfo(ByVal dr As SafeDataReader) As ECEInfo
        Return New ECEInfo(dr)
    End Function

    ''' <summary>
    ''' Only the contract number is set here, and version and employee stay empty.
    ''' ECEInfoList.ContainsCode hands this back on a miss.
    ''' </summary>
    Friend Shared Function EmptyECEInfo(Optional ByVal pCtrNo As String = "") As ECEInfo
        Return New ECEInfo With {._ctrNo = pCtrNo}
    End Function

    Private Sub New()
    End Sub

    ''' <summary>CTR_NO holds contract number and version in ELC's key layout.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' The one CTR_NO column carries both key parts, split by ELC's schema layout. A row
        ' therefore yields a contract number and a version only if it follows ELC's key format.
        Dim s As String = dr.GetString("CTR_NO")
        _ctrNo = ClassSchema(Of ELC).GetSubData("_ctrNo", s).Trim
        _version = ClassSchema(Of ELC).GetSubData("_version", s).Trim
        ' Only trailing spaces are cut here, unlike the trimmed key parts above.
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
    End Sub

End Class

End Namespace
