' Read-only view of one location row, built from an SSRFMSC record by unpacking SUN_DATA with the
' same ClassSchema(Of LO) field names that LO uses, so the two classes must change together when a
' field is added or renamed. Instances come from GetLOInfo for real rows or EmptyLOInfo for
' placeholders. The hierarchy helpers walk LOInfoList.GetLOInfoList_Full to find a location's root
' and every location below it, and Status turns the suspend flag into an InfoStatusEnum value.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports System.Linq

Namespace PB
<Serializable()> _
Public Class LOInfo
    Inherits ReadOnlyBase(Of LOInfo)
    Implements IInfo, IInfoStatus, IComparable

#Region " Business Methods "

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LocationCode() As String
        Get
            Return _locationCode
        End Get
    End Property
    Private _locationCode As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _locationCode
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated

        End Get

    End Property
    Private _updated As String = String.Empty

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' The stored text is passed through VNI2UniCode on every read, while the field keeps
            ' the text as loaded.
            Return VNI2UniCode(_descriptn)
        End Get
    End Property
    Private _descriptn As String = String.Empty

    Public ReadOnly Property Suppressstocktaking() As String
        Get
            Return _suppressstocktaking
        End Get
    End Property
    Private _suppressstocktaking As String = String.Empty

    Public ReadOnly Property AllowNegativeQty() As String
        Get
            Return _allowNegativeQty
        End Get
    End Property
    Private _allowNegativeQty As String = String.Empty

    Public ReadOnly Property ParentLocationCode() As String
        Get
            Return _parentLocationCode
        End Get
    End Property
    Private _parentLocationCode As String = String.Empty

    Public ReadOnly Property GlAcc() As String
        Get
            Return _glAcc
        End Get
    End Property
    Private _glAcc As String = String.Empty

    Public ReadOnly Property ReceiptAcc() As String
        Get
            Return _receiptAcc
        End Get
    End Property
    Private _receiptAcc As String = String.Empty

    Public ReadOnly Property PurchAcc() As String
        Get
            Return _purchAcc
        End Get
    End Property
    Private _purchAcc As String = String.Empty

    ''' <summary>
    ''' For IInfo, LookUp returns the suppress-stock-taking value.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _suppressstocktaking
        End Get
    End Property

    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property
    Private _suspend As String = String.Empty

    Public ReadOnly Property Dag() As String
        Get
            Return _dag
        End Get
    End Property
    Private _dag As String = String.Empty

    Public ReadOnly Property Status() As Byte Implements IInfoStatus.Status
        Get

            ' Trimmed and upper-cased first, so "s" and " S " both count as suspended; any other
            ' value, including empty, means active.
            Select Case _suspend.Trim.ToUpper
                Case "S"
                    Return InfoStatusEnum.Suspended

                Case "C"
                    Return InfoStatusEnum.Closed

                Case Else
                    Return InfoStatusEnum.Active
            End Select

        End Get
    End Property

    Friend _rootLocation As String = String.Empty

#End Region

#Region " Validation Rules "

    Protected Overrides Function GetIdValue() As Object
        Return _locationCode
    End Function



#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Orders by location code against ID.ToString, so a plain code string can be passed as the
    ''' argument.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        If _locationCode < ID.ToString Then
            Return -1
        ElseIf _locationCode > ID.ToString Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Sub InvalidateCache()
        LOInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetLOInfo(ByVal dr As SSRFMSC) As LOInfo
        Return New LOInfo(dr)
    End Function

    ''' <summary>
    ''' The key and update text are trimmed, and each field is read from the raw SUN_DATA and
    ''' trimmed.
    ''' </summary>
    Private Sub New(ByVal dr As SSRFMSC)
        _locationCode = dr.KEY_FIELDS.Trim
        _updated = dr.UPDATED.Trim
        _descriptn = ClassSchema(Of LO).GetSubData("_descriptn", dr.SUN_DATA).Trim()
        _suppressstocktaking = ClassSchema(Of LO).GetSubData("_suppressstocktaking", dr.SUN_DATA).Trim()
        _allowNegativeQty = ClassSchema(Of LO).GetSubData("_allowNegativeQty", dr.SUN_DATA).Trim()
        _parentLocationCode = ClassSchema(Of LO).GetSubData("_parentLocationCode", dr.SUN_DATA).Trim()
        _glAcc = ClassSchema(Of LO).GetSubData("_glAcc", dr.SUN_DATA).Trim()
        _purchAcc = ClassSchema(Of LO).GetSubData("_purchAcc", dr.SUN_DATA).Trim()
        _receiptAcc = ClassSchema(Of LO).GetSubData("_receiptAcc", dr.SUN_DATA).Trim()
        _suspend = ClassSchema(Of LO).GetSubData("_suspend", dr.SUN_DATA).Trim()
        _dag = ClassSchema(Of LO).GetSubData("_dag", dr.SUN_DATA).Trim()
    End Sub

    ''' <summary>
    ''' Placeholder with only the code set; every other field is empty, so Status reports Active.
    ''' </summary>
    Friend Shared Function EmptyLOInfo(ByVal pLoc As String) As LOInfo
        Dim obj As New LOInfo
        obj._locationCode = pLoc
        Return obj
    End Function

    Private Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Returns the root's whole subtree, or this location's own subtree when no root is found, so
    ''' siblings and cousins under the same root are included.
    ''' </summary>
    Public Function GetLocationFamily() As List(Of LOInfo)
        Dim _root = GetMyRoot()
        If _root Is Nothing OrElse String.IsNullOrEmpty(_root.Code) Then _root = Me
        Dim result As New List(Of LOInfo)
        For Each itm In _root.GetMyDecendants
            result.Add(itm)
        Next
        Return result
    End Function

    Public Function GetLocationFamilyStr() As List(Of String)
        ' Distinct drops any code that appears more than once in the family.
        Return (From itm In GetLocationFamily Select itm.LocationCode).Distinct.ToList
    End Function

    ''' <summary>
    ''' Climbs parent links through LOInfoList.ContainsCode and returns the topmost ancestor found,
    ''' or Nothing when there is no usable parent. Example: C under B under A, with A having no
    ''' parent, gives A; if B's parent is missing from the list, C gets B.
    ''' </summary>
    Private Function GetMyRoot() As LOInfo
        Dim parent As LOInfo = Nothing
        If Not String.IsNullOrEmpty(_parentLocationCode) AndAlso _parentLocationCode <> _locationCode Then
            If LOInfoList.ContainsCode(_parentLocationCode, parent) Then
                Dim tem As LOInfo = parent.GetMyRoot()
                If tem Is Nothing Then Return parent Else Return tem
            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a depth-first list that starts with this item and follows each child with its own
    ''' subtree, in list order; an entry naming itself as parent is skipped so it does not recurse
    ''' into itself. Example: A with children B and C, and D under B, gives A, B, D, C when B comes
    ''' before C in the list.
    ''' </summary>
    Friend Function GetMyDecendants() As List(Of LOInfo)
        Dim result As New List(Of LOInfo)
        result.Add(Me)
        For Each loitm As LOInfo In LOInfoList.GetLOInfoList_Full()
            If loitm.ParentLocationCode = LocationCode AndAlso loitm.LocationCode <> LocationCode Then
                For Each i As LOInfo In loitm.GetMyDecendants()
                    result.Add(i)
                Next
            End If
        Next
        Return result
    End Function


End Class
End Namespace
