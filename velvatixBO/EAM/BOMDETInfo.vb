Imports Csla
Imports System.Text.RegularExpressions
Imports UsrMan.Authorization
Imports Csla.DataPortalClient
Imports velvatix.Helper

Namespace EAM
<Serializable()> _
Public Partial Class BOMDETInfo
    Inherits ReadOnlyBase(Of BOMDETInfo)
    Implements IComparable, IInfo

    Private _bomId As String        ' This value should come imperatively from DBase !
    Private _lineNo As String        ' This value should come imperatively from DBase !

    Private _itemCode As String        ' This value should come imperatively from DBase !
    Private _quantity As SmartFloat        ' This value should come imperatively from DBase !
    Private _storeRoom As String        ' This value should come imperatively from DBase !

    ' This value should come imperatively from DBase !
    Friend _descriptn As String

    ' This value should come imperatively from DBase !
    Public ReadOnly Property BomId As String
        Get
            Return _bomId
        End Get
    End Property

    ' This value should come imperatively from DBase !
    Public ReadOnly Property LineNo As String
        Get
            Return _lineNo
        End Get
    End Property

    ' This value should come imperatively from DBase !
    Public ReadOnly Property ItemCode As String
        Get
            Return _itemCode
        End Get
    End Property


    ' This value should come imperatively from DBase !
    Public ReadOnly Property Quantity As String
        Get
            Return _quantity.Text
        End Get
    End Property

    ' This value should come imperatively from DBase !
    Public ReadOnly Property StoreRoom As String
        Get
            Return _storeRoom
        End Get
    End Property


    ' Must be overridden in case of multiprimary key
    Protected Overrides Function GetIdValue() As Object
        ' Same "bomId:lineNo" format as the editable object, so IDs from either side match.
        Return String.Format("{0}:{1}", _bomId.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim MyKey As String = IDObject.ToString
        ' The argument's ToString must contain a colon, or there is no second part and indexing
        ' fails.
        Dim PartKeys As MatchCollection = Regex.Matches(MyKey, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim argbomId = PartKeys(0).Value.Trim
        Dim arglineNo = PartKeys(1).Value.Trim

        If _bomId.Trim < argbomId Then Return -1
        If _bomId.Trim > argbomId Then Return 1
        If _lineNo.Trim < arglineNo Then Return -1
        If _lineNo.Trim > arglineNo Then Return 1

        Return 0
    End Function

    ' This value should come imperatively from DBase !
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            ' Code is the line number alone. It is unique only within one bill; the full identity
            ' is bomId:lineNo.
            Return _lineNo
        End Get
    End Property

    ' LookUp should be a field of minimal length, but unique !
    ' This does not apply on Description which has a complicated composition sometimes !
    ' Moreover, for the moment, LookUp has to be a String !
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _itemCode
        End Get
    End Property

    ' This value should come imperatively from DBase !
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Clears the whole shared list cache, not just this entry.
        BOMDETInfoList.InvalidateCache()
    End Sub

#Region "  Data Access "

    Friend Shared Function GetBOMDETInfo(dr As SSRFMSC) As BOMDETInfo
        Return New BOMDETInfo(dr)
    End Function

    ''' <summary>
    ''' Only the key fields are set here; every other field is left unset. The key parameters
    ''' default to empty strings so that GetIdValue can still trim them.
    ''' </summary>
    Friend Shared Function EmptyBOMDETInfo(Optional pBomId As String = "", Optional pLineNo As String = "") As BOMDETInfo
        Dim empty As New BOMDETInfo
        With empty
            ._bomId = pBomId
            ._lineNo = pLineNo
        End With
        Return empty
    End Function

#End Region   ' Data Access


End Class
End Namespace
