' Holds a read-only copy of one velvatix_RFMSC reference line, unpacked from KEY_FIELDS and
' PSM_DATA with the same ClassSchema layout EPD writes. Instances come only from the Friend
' factories, either from a data row or as an empty placeholder carrying just a key. They share
' EPD's "EphId:LineNo" identity and ordering. The IInfo members present EphId, LineNo and Source
' as a generic code, lookup and description.
Imports System
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace HR
<Serializable()> Public Class EPDInfo
    Inherits ReadOnlyBase(Of EPDInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo

#Region " Business Methods "

    Public ReadOnly Property EphCode() As String
        Get
            Return _ephCode
        End Get
    End Property

    Private _ephCode As String = String.Empty

    Public ReadOnly Property EphSub() As String
        Get
            Return _ephSub
        End Get
    End Property
    Private _ephSub As String = String.Empty

    Public ReadOnly Property EphId() As String
        Get
            Return _ephId
        End Get
    End Property
    Private _ephId As String = String.Empty

    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property
    Private _lineNo As String = String.Empty

    Public ReadOnly Property Target() As String
        Get
            Return _target
        End Get
    End Property
    Private _target As String = String.Empty

    Public ReadOnly Property Source() As String
        Get
            Return _source
        End Get
    End Property
    Private _source As String = String.Empty


    ''' <summary>
    ''' Trimmed as in EPD, so an EPDInfo and an EPD with the same key both report an ID such as
    ''' "A01:003".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}:{1}", _ephId.Trim(), _lineNo.Trim())

    End Function

    ''' <summary>
    ''' Same parsing and string order as EPD.CompareTo: the argument must contain a colon, and
    ''' LineNo "10" sorts before "9".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim ms As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xEphId As String = ms(0).Value.Trim
        Dim xlineNo As String = ms(1).Value.Trim

        If Me._ephId.Trim < xEphId Then
            Return -1
        ElseIf Me._ephId.Trim > xEphId Then
            Return 1
        End If

        If Me._lineNo.Trim < xlineNo Then
            Return -1
        ElseIf Me._lineNo.Trim > xlineNo Then
            Return 1
        End If

        Return 0

    End Function

#End Region

#Region "My Methods as Iinfo"

    ''' <summary>
    ''' Code maps to EphId, LookUp to LineNo and Description to Source; Target is not exposed
    ''' through IInfo.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _ephId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _source
        End Get
    End Property
#End Region

#Region "TU"
    ''' <summary>
    ''' Clears the shared EPDInfoList cache, the same cache EPD clears on save.
    ''' </summary>
    Public Sub InvalidateCache()
        EPDInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetEPDInfo(ByVal dr As velvatix_RFMSC) As EPDInfo
        Return New EPDInfo(dr)
    End Function

    ''' <summary>
    ''' Only the key is filled; EphCode, EphSub, Target and Source stay empty, and both parameters
    ''' default to empty strings.
    ''' </summary>
    Friend Shared Function EmptyEPDInfo(Optional ByVal pEphId As String = "", Optional ByVal pLineNo As String = "") As EPDInfo
        Dim info As EPDInfo = New EPDInfo
        With info
            ._ephId = pEphId
            ._lineNo = pLineNo
        End With
        Return info
    End Function

    ''' <summary>
    ''' Unpacks in the same order as EPD.DataPortal_Fetch, but PSM_DATA is not trimmed before fields
    ''' are cut from it; each value is trimmed at the end.
    ''' </summary>
    Private Sub New(ByVal dr As velvatix_RFMSC)
        _ephId = ClassSchema(Of EPD).GetSubData("_ephId", dr.KEY_FIELDS).TrimEnd
        _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId).TrimEnd
        _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId).TrimEnd
        _lineNo = ClassSchema(Of EPD).GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd
        _target = ClassSchema(Of EPD).GetSubData("_target", dr.PSM_DATA).TrimEnd
        _source = ClassSchema(Of EPD).GetSubData("_source", dr.PSM_DATA).TrimEnd
    End Sub

    Private Sub New()
    End Sub

#End Region

End Class
End Namespace
