' Holds one read-only record built from a stored row, with its key split into an asset code and a
' subcode and its other values read out of the row's data text. GetAAInfo is the only code here
' that fills the fields, and the private constructor leaves callers with it or EmptyAAInfo.
' GetIdValue joins code and subcode as "code:subcode", and CompareTo parses that same form back,
' so sorting and the list's ID lookups share one key format.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.Linq.Dynamic
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions

Namespace FA
<Serializable()> _
Public Class AAInfo
    Inherits ReadOnlyBase(Of AAInfo)
    Implements IInfo, IComparable

    Private _assetCode As String = String.Empty
    Private _assetSubCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _updated As String = String.Empty
    Private _descriptn As String = String.Empty


    Private _analT0 As String = String.Empty
    Private _analT1 As String = String.Empty
    Private _analT2 As String = String.Empty
    Private _analT3 As String = String.Empty
    Private _analT4 As String = String.Empty
    Private _analT5 As String = String.Empty
    Private _analT6 As String = String.Empty
    Private _analT7 As String = String.Empty
    Private _analT8 As String = String.Empty
    Private _analT9 As String = String.Empty

    ''' <summary>
    ''' Kept as text and scaled only when Factor is read.
    ''' </summary>
    Private _factor As String = String.Empty

#Region "Property"

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _assetCode
        End Get
    End Property


    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetSubCode() As String
        Get
            Return _assetSubCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property AnalT0() As String
        Get
            Return _analT0
        End Get
    End Property

    Public ReadOnly Property AnalT1() As String
        Get
            Return _analT1
        End Get
    End Property

    Public ReadOnly Property AnalT2() As String
        Get
            Return _analT2
        End Get
    End Property

    Public ReadOnly Property AnalT3() As String
        Get
            Return _analT3
        End Get
    End Property

    Public ReadOnly Property AnalT4() As String
        Get
            Return _analT4
        End Get
    End Property

    Public ReadOnly Property AnalT5() As String
        Get
            Return _analT5
        End Get
    End Property

    Public ReadOnly Property AnalT6() As String
        Get
            Return _analT6
        End Get
    End Property

    Public ReadOnly Property AnalT7() As String
        Get
            Return _analT7
        End Get
    End Property

    Public ReadOnly Property AnalT8() As String
        Get
            Return _analT8
        End Get
    End Property

    Public ReadOnly Property AnalT9() As String
        Get
            Return _analT9
        End Get
    End Property

    ''' <summary>
    ''' Divides the stored number by 100000, so a stored "250000" reads as 2.5; the text must
    ''' convert with CDec, so an empty value, as on EmptyAAInfo, throws here.
    ''' </summary>
    Public ReadOnly Property Factor() As Decimal
        Get
            Return CDec(_factor) / 100000D
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Identity used for CSLA equality; code "A1" with subcode "S2" gives "A1:S2", the form
    ''' ContainsID and CompareTo expect.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", Me._assetCode, Me._assetSubCode)
    End Function

    ''' <summary>
    ''' ID may be another AAInfo or a string, since only its text is used; ordering is by code
    ''' first, then by subcode.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        ' The regex's first match is the text before the first colon, so "A1:S2" yields "A1".
        Dim idCode As String = Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        ' The second match is the text right after that colon, "S2" here; with no colon there is
        ' no second match and the subcode compares as empty.
        Dim idSubCode As String = Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        If _assetCode < idCode Then
            Return -1
        ElseIf _assetCode > idCode Then
            Return 1
        ElseIf _assetSubCode < idSubCode Then
            Return -1
        ElseIf _assetSubCode > idSubCode Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Clears the shared list cache, so the next GetAAInfoList call fetches again.
    ''' </summary>
    Public Sub InvalidateCache()
        AAInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Key values come from KEY_FIELDS and the rest from SUN_DATA, each fetched by field name
    ''' through ClassSchema(Of AA).GetSubData; TrimEnd drops trailing padding so comparisons and the
    ''' ID carry none.
    ''' </summary>
    Friend Shared Function GetAAInfo(ByVal dr As SSRFMSC) As AAInfo
        Dim info As New AAInfo
        Dim sun_data As String = dr.SUN_DATA
        With info
            ._assetCode = ClassSchema(Of AA).GetSubData("_assetCode", dr.KEY_FIELDS).TrimEnd
            ._assetSubCode = ClassSchema(Of AA).GetSubData("_assetSubCode", dr.KEY_FIELDS).TrimEnd
            ' LOOKUP and UPDATED are used as stored columns, not taken from SUN_DATA.
            ._lookup = dr.LOOKUP.TrimEnd

            ._updated = dr.UPDATED.TrimEnd
            ._descriptn = ClassSchema(Of AA).GetSubData("_descriptn", sun_data).TrimEnd

            ._analT0 = ClassSchema(Of AA).GetSubData("_analT0", sun_data).TrimEnd
            ._analT1 = ClassSchema(Of AA).GetSubData("_analT1", sun_data).TrimEnd
            ._analT2 = ClassSchema(Of AA).GetSubData("_analT2", sun_data).TrimEnd
            ._analT3 = ClassSchema(Of AA).GetSubData("_analT3", sun_data).TrimEnd
            ._analT4 = ClassSchema(Of AA).GetSubData("_analT4", sun_data).TrimEnd
            ._analT5 = ClassSchema(Of AA).GetSubData("_analT5", sun_data).TrimEnd
            ._analT6 = ClassSchema(Of AA).GetSubData("_analT6", sun_data).TrimEnd
            ._analT7 = ClassSchema(Of AA).GetSubData("_analT7", sun_data).TrimEnd
            ._analT8 = ClassSchema(Of AA).GetSubData("_analT8", sun_data).TrimEnd
            ._analT9 = ClassSchema(Of AA).GetSubData("_analT9", sun_data).TrimEnd


            ._factor = ClassSchema(Of AA).GetSubData("_factor", sun_data).TrimEnd
        End With
        Return info
    End Function

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Returns an instance with every field empty; Factor on it throws because an empty string does
    ''' not convert.
    ''' </summary>
    Public Shared Function EmptyAAInfo() As AAInfo
        Return New AAInfo
    End Function

End Class
End Namespace
