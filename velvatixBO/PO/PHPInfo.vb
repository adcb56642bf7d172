' Holds one read-only PHP record as a set of trimmed strings, built from a velvatix_RFMSC row
' whose KEY_FIELDS supply the trans type and whose PSM_DATA supplies every other field, each cut
' out by ClassSchema(Of PHP).GetSubData. Only the Friend factories create instances: GetPHPInfo
' wraps a fetched row, while EmptyPHPInfo makes a placeholder holding just a trans type. The trans
' type serves as identity, as the IInfo code and as the key CompareTo matches on, and the
' description is looked up in PDInfoList by that same key. Cache invalidation is passed on to the
' shared PHPInfoList cache.
Imports Csla

Imports Csla.Validation

Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace PO

<Serializable()> _
Public Class PHPInfo
    Inherits ReadOnlyBase(Of PHPInfo)
    Implements System.IComparable, velvatix.Helper.IInfo

#Region " Properties and Methods "

#Region " Properties "
    ''' <summary>
    ''' Every field starts as String.Empty, so a placeholder from EmptyPHPInfo returns empty strings
    ''' rather than Nothing for each field it does not set.
    ''' </summary>
    Private _transType As String = String.Empty
    Public ReadOnly Property TransType() As String
        Get
            Return _transType
        End Get
    End Property


    Private _supplier As String = String.Empty

    Public ReadOnly Property Supplier() As String
        Get
            Return _supplier
        End Get
    End Property

    Private _delAddr As String = String.Empty
    Public ReadOnly Property DelAddr() As String
        Get
            Return _delAddr
        End Get
    End Property

    Private _orderDate As String = String.Empty
    Public ReadOnly Property OrderDate() As String
        Get
            Return _orderDate
        End Get
    End Property

    Private _secondRef As String = String.Empty
    Public ReadOnly Property SecondRef() As String
        Get
            Return _secondRef
        End Get
    End Property

    Private _delDate As String = String.Empty
    Public ReadOnly Property DelDate() As String
        Get
            Return _delDate
        End Get
    End Property
    Private _ackRef As String = String.Empty
    Public ReadOnly Property AckRef() As String
        Get
            Return _ackRef
        End Get
    End Property

    Private _ackDate As String = String.Empty
    Public ReadOnly Property AckDate() As String
        Get
            Return _ackDate
        End Get
    End Property

    Private _invDate As String = String.Empty
    Public ReadOnly Property InvDate() As String
        Get
            Return _invDate
        End Get
    End Property

    Private _suppInvRef As String = String.Empty
    Public ReadOnly Property SuppInvRef() As String
        Get
            Return _suppInvRef
        End Get
    End Property
    Private _paymentDate As String = String.Empty
    Public ReadOnly Property PaymentDate() As String
        Get
            Return _paymentDate
        End Get
    End Property

    Private _comments As String = String.Empty
    Public ReadOnly Property Comments() As String
        Get
            Return _comments
        End Get
    End Property

    Private _analM0 As String = String.Empty
    Public ReadOnly Property AnalM0() As String
        Get
            Return _analM0
        End Get
    End Property

    Private _analM1 As String = String.Empty
    Public ReadOnly Property AnalM1() As String
        Get
            Return _analM1
        End Get
    End Property

    Private _analM2 As String = String.Empty
    Public ReadOnly Property AnalM2() As String
        Get
            Return _analM2
        End Get
    End Property

    Private _analM3 As String = String.Empty
    Public ReadOnly Property AnalM3() As String
        Get
            Return _analM3
        End Get
    End Property

    Private _analM4 As String = String.Empty
    Public ReadOnly Property AnalM4() As String
        Get
            Return _analM4
        End Get
    End Property

    Private _analM5 As String = String.Empty
    Public ReadOnly Property AnalM5() As String
        Get
            Return _analM5
        End Get
    End Property

    Private _analM6 As String = String.Empty
    Public ReadOnly Property AnalM6() As String
        Get
            Return _analM6
        End Get
    End Property
    Private _analM7 As String = String.Empty
    Public ReadOnly Property AnalM7() As String
        Get
            Return _analM7
        End Get
    End Property

    Private _analM8 As String = String.Empty
    Public ReadOnly Property AnalM8() As String
        Get
            Return _analM8
        End Get
    End Property

    Private _analM9 As String = String.Empty
    Public ReadOnly Property AnalM9() As String
        Get
            Return _analM9
        End Get
    End Property
#End Region

#Region " Implementation "
    ' Return the unique ID value
    Protected Overrides Function GetIdValue() As Object
        ' CSLA's ReadOnlyBase builds object identity from this value, so two records with the same
        ' trans type count as the same object.
        Return _transType
    End Function

    ''' <summary>
    ''' Orders by trans type against any object's string form, so callers can pass a plain code
    ''' string instead of another PHPInfo; IDObject must not be Nothing because ToString is called
    ''' on it.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim _key As String = IDObject.ToString
        Dim bKey As String = _key.Trim
        ' Both sides are trimmed first, so a stored "AB" against an argument of "AB  " fails both
        ' tests and returns 0; the VB string operators follow the project's Option Compare
        ' setting.
        If _transType.Trim < bKey Then Return -1
        If _transType.Trim > bKey Then Return 1
        Return 0
    End Function
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _transType
        End Get
    End Property

    ''' <summary>
    ''' There is no lookup text for this type, so the IInfo lookup is always empty.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            ' The description is not stored here; each read asks PDInfoList by trans type, so
            ' every call repeats that lookup.
            Return PDInfoList.GetDescription(_transType)
        End Get
    End Property

    ''' <summary>
    ''' Although called on an instance, it clears the shared list cache, so every caller's next list
    ''' request reloads from the database.
    ''' </summary>
    Public Sub InvalidateCache()
        PHPInfoList.InvalidateCache()
    End Sub
#End Region

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Used by PHPInfoList during its fetch to turn each selected row into an item.
    ''' </summary>
    Friend Shared Function GetPHPInfo(ByVal dr As velvatix_RFMSC) As PHPInfo
        Return New PHPInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder carrying only the trans type, with all other fields empty; PHPInfoList
    ''' returns one when a code is not found, so its lookups never yield Nothing.
    ''' </summary>
    Friend Shared Function EmptyPHPInfo(Optional ByVal pTransType As String = "") As PHPInfo
        Dim x As New PHPInfo
        With x
            ._transType = pTransType
        End With
        Return x
    End Function

    Private Sub New(ByVal Row As velvatix_RFMSC)
        ' GetSubData picks the slice named by the field from the given data, and TrimEnd drops
        ' trailing padding but keeps any leading spaces, which only CompareTo ignores.
        _transType = (ClassSchema(Of PHP).GetSubData("_transType", Row.KEY_FIELDS)).TrimEnd
        _supplier = (ClassSchema(Of PHP).GetSubData("_supplier", Row.PSM_DATA)).TrimEnd
        _delAddr = (ClassSchema(Of PHP).GetSubData("_delAddr", Row.PSM_DATA)).TrimEnd
        _orderDate = (ClassSchema(Of PHP).GetSubData("_orderDate", Row.PSM_DATA)).TrimEnd
        _secondRef = (ClassSchema(Of PHP).GetSubData("_secondRef", Row.PSM_DATA)).TrimEnd
        _delDate = (ClassSchema(Of PHP).GetSubData("_delDate", Row.PSM_DATA)).TrimEnd
        _ackRef = (ClassSchema(Of PHP).GetSubData("_ackRef", Row.PSM_DATA)).TrimEnd
        _ackDate = (ClassSchema(Of PHP).GetSubData("_ackDate", Row.PSM_DATA)).TrimEnd
        _invDate = (ClassSchema(Of PHP).GetSubData("_invDate", Row.PSM_DATA)).TrimEnd
        _suppInvRef = (ClassSchema(Of PHP).GetSubData("_suppInvRef", Row.PSM_DATA)).TrimEnd
        _paymentDate = (ClassSchema(Of PHP).GetSubData("_paymentDate", Row.PSM_DATA)).TrimEnd
        _comments = (ClassSchema(Of PHP).GetSubData("_comments", Row.PSM_DATA)).TrimEnd


        ' The ten analysis fields are read the same way, each by its own field name in the PHP
        ' schema.
        _analM0 = (ClassSchema(Of PHP).GetSubData("_analM0", Row.PSM_DATA)).TrimEnd
        _analM1 = (ClassSchema(Of PHP).GetSubData("_analM1", Row.PSM_DATA)).TrimEnd
        _analM2 = (ClassSchema(Of PHP).GetSubData("_analM2", Row.PSM_DATA)).TrimEnd
        _analM3 = (ClassSchema(Of PHP).GetSubData("_analM3", Row.PSM_DATA)).TrimEnd
        _analM4 = (ClassSchema(Of PHP).GetSubData("_analM4", Row.PSM_DATA)).TrimEnd
        _analM5 = (ClassSchema(Of PHP).GetSubData("_analM5", Row.PSM_DATA)).TrimEnd
        _analM6 = (ClassSchema(Of PHP).GetSubData("_analM6", Row.PSM_DATA)).TrimEnd
        _analM7 = (ClassSchema(Of PHP).GetSubData("_analM7", Row.PSM_DATA)).TrimEnd
        _analM8 = (ClassSchema(Of PHP).GetSubData("_analM8", Row.PSM_DATA)).TrimEnd
        _analM9 = (ClassSchema(Of PHP).GetSubData("_analM9", Row.PSM_DATA)).TrimEnd


    End Sub

    ''' <summary>
    ''' Private so that instances come only from the factories above.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
    End Sub

#End Region

End Class

End Namespace
