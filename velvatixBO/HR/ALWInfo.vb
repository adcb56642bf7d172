' Read-only snapshot of one contract allowance row, used as an item of ALWInfoList. It mirrors
' ALW's fields without setters and keeps the same 'ctrNo:allowanceCode' identity and ordering.
' Items come only from the Friend factories, one building from a data reader and one filling just
' the key. The IInfo members present the allowance code, lookup and description in a generic
' code-list shape.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports System.Text.RegularExpressions


Namespace HR

<Serializable()> _
Partial Public Class ALWInfo
    Inherits ReadOnlyBase(Of ALWInfo)
    Implements IComparable, IInfo

#Region " Business Properties and Methods "

    Private _ctrNo As String
    Public ReadOnly Property CtrNo() As String
        Get
            Return _ctrNo
        End Get
    End Property

    Private _allowanceCode As String
    Public ReadOnly Property AllowanceCode() As String
        Get
            Return _allowanceCode
        End Get
    End Property

    ''' <summary>
    ''' Has no property of its own; it is exposed only through IInfo.LookUp.
    ''' </summary>
    Private _lookup As String

    Private _descriptn As String
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Private _suspend As String
    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property

    Private _submitDate As SmartDate
    Public ReadOnly Property SubmitDate() As String
        Get
            Return _submitDate.Text
        End Get
    End Property

    Private _applyDate As SmartDate
    Public ReadOnly Property ApplyDate() As String
        Get
            Return _applyDate.Text
        End Get
    End Property

    Private _expiryDate As SmartDate
    Public ReadOnly Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
    End Property

    Private _alwValue1 As SmartFloat
    Public ReadOnly Property AlwValue1() As String
        Get
            ' Returns the SmartFloat text as it is, without the grouping and five-decimal
            ' formatting that ALW applies.
            Return _alwValue1.Text
        End Get
    End Property

    Private _alwValue2 As SmartFloat
    Public ReadOnly Property AlwValue2() As String
        Get
            Return _alwValue2.Text
        End Get
    End Property

    Private _alwValue3 As SmartFloat
    Public ReadOnly Property AlwValue3() As String
        Get
            Return _alwValue3.Text
        End Get
    End Property

    Private _alwValue4 As SmartFloat
    Public ReadOnly Property AlwValue4() As String
        Get
            Return _alwValue4.Text
        End Get
    End Property

    Private _alwValue5 As SmartFloat
    Public ReadOnly Property AlwValue5() As String
        Get
            Return _alwValue5.Text
        End Get
    End Property

    Private _updatedBy As String
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Private _updated As SmartFloat
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

#End Region

#Region "Business Methods"

    Protected Overloads Overrides Function GetIdValue() As Object
        ' Trims both key parts, so they must not be Nothing. The result matches ALW's identity for
        ' the same row, e.g. 'C01:HOUSE'.
        Return String.Format("{0}:{1}", _ctrNo.Trim, _allowanceCode.Trim)
    End Function

    ''' <summary>
    ''' Same parsing and ordering as ALW.CompareTo: contract number first, then allowance code. The
    ''' ID must contain a colon or Item(1) throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ctrNo As String = idFields.Item(0).Value.Trim
        Dim allowanceCode As String = idFields.Item(1).Value.Trim

        If _ctrNo.Trim < ctrNo Then Return -1
        If _ctrNo.Trim > ctrNo Then Return 1
        If _allowanceCode.Trim < allowanceCode Then Return -1
        If _allowanceCode.Trim > allowanceCode Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Only the allowance code is reported as Code, so two contracts with the same allowance show
    ''' the same code.
    ''' </summary>
    Public ReadOnly Property Code As String Implements IInfo.Code
        Get
            Return _allowanceCode
        End Get
    End Property

    Public ReadOnly Property LookUp As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property


#End Region

#Region " Refresh "

    ''' <summary>
    ''' Delegates to the shared list cache; any item clears the whole list, not just itself.
    ''' </summary>
    Public Sub InvalidateCache()
        ALWInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Data Access "


    ''' <summary>
    ''' Friend so that only code inside this assembly creates items from a reader.
    ''' </summary>
    Friend Shared Function GetALWInfo(ByVal dr As SafeDataReader) As ALWInfo
        Return New ALWInfo(dr)
    End Function

    ''' <summary>
    ''' Sets only the two key fields; the other fields keep their defaults. The empty-string
    ''' defaults keep GetIdValue from failing on Nothing.
    ''' </summary>
    Friend Shared Function EmptyALWInfo(Optional ByVal pCtrNo As String = "", Optional ByVal pAllowanceCode As String = "") As ALWInfo
        Return New ALWInfo With {._ctrNo = pCtrNo, ._allowanceCode = pAllowanceCode}
    End Function


#End Region

End Class

End Namespace
