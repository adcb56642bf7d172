' Holds one read-only lookup entry: category, code, an alternate code, two descriptions, a status
' and a data access group. It is built either from a velvatix_LOOKUP record, whose STATUS column
' carries both the group and the status, or from a DataRow that takes its category and code length
' from a CATEGORYInfo. Its identity is the string "category:code", and CompareTo parses a string
' of that shape to order entries by category and then by code. InvalidateCache uses the entry's
' category to decide which list cache to clear.
Imports System.Text.RegularExpressions
Imports velvatix.Helper

<Serializable()> _
Public Class LOOKUPInfo
    Inherits Csla.ReadOnlyBase(Of LOOKUPInfo)
    Implements IComparable, velvatix.Helper.IInfo, velvatix.Helper.IInfoStatus


#Region " Properties and Methods "

    Private _lookupCategory As String = String.Empty

    Public ReadOnly Property LookupCategory() As String
        Get
            Return _lookupCategory
        End Get
    End Property

    Private _code As String = String.Empty

    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _code
        End Get
    End Property

    Private _lookupAlt As String = String.Empty

    Public ReadOnly Property LookupAlt() As String
        Get
            Return _lookupAlt
        End Get
    End Property

    Private _descriptn As String = String.Empty

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Private _descriptn1 As String = String.Empty

    Public ReadOnly Property Descriptn1() As String
        Get
            Return _descriptn1
        End Get
    End Property

    Private _status As String = String.Empty

    ''' <summary>
    ''' The stored letter is trimmed and upper-cased, so "c " maps to Current and "S" maps to
    ''' Suspense. Any other value, including an empty one, returns 0.
    ''' </summary>
    Public ReadOnly Property Status As Byte Implements velvatix.Helper.IInfoStatus.Status
        Get
            Select Case _status.ToUpper.Trim
                Case "C" : Return velvatix.Helper.ActiveStatus.Current
                Case "S" : Return velvatix.Helper.ActiveStatus.Suspense
                Case Else : Return 0
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw stored status text rather than the mapped byte that Status returns.
    ''' </summary>
    Public ReadOnly Property Suspense() As String
        Get
            Return _status
        End Get
    End Property


    Private _dag As String = String.Empty

    Public ReadOnly Property DataAccessGroup() As String
        Get
            Return _dag
        End Get
    End Property


    Protected Overrides Function GetIdValue() As Object
        ' Both parts are trimmed, so category "CTY " with code "01" gives "CTY:01". CompareTo
        ' expects its argument to have this same shape.
        Return String.Format("{0}:{1}", _lookupCategory.Trim, _code.Trim)

    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim result As Integer
        Dim IDValue As String = IDObject.ToString
        Dim vals As MatchCollection
        ' The pattern matches the text before the first colon and each run that follows a colon,
        ' so "CTY:01" yields "CTY" and "01". The argument's ToString must contain a colon, or no
        ' second match exists for vals(1). Any segments after the second are ignored.
        vals = Regex.Matches(IDValue, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim valLookupCategory As String = vals(0).Value.Trim ' lookupCategory
        Dim valCode As String = vals(1).Value.Trim ' code

        ' Category decides the order first. Code only breaks ties between entries in the same
        ' category.
        result = _lookupCategory.Trim.CompareTo(valLookupCategory)
        If result <> 0 Then Return result

        result = _code.Trim.CompareTo(valCode)
        Return result

    End Function


    ''' <summary>
    ''' Get the LookupAlt property
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookupAlt
        End Get
    End Property

    ''' <summary>
    ''' Get the Descriptn property
    ''' </summary>
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Categories with a non-empty InfoQdID clear the QD cache of LOOKUPInfoList. All other
        ' categories clear its plain cache.
        Dim cat As CATEGORYInfo = CATEGORYInfoList.GetCATEGORYInfo(_lookupCategory)
        If Not String.IsNullOrEmpty(cat.InfoQdID) Then LOOKUPInfoList.InvalidateQDCache() _
        Else LOOKUPInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Constructor "

    Friend Shared Function GetLOOKUPInfo(ByVal dr As velvatix_LOOKUP) As LOOKUPInfo
        Return New LOOKUPInfo(dr)
    End Function

    Friend Shared Function GetLOOKUPInfo(ByVal cat As CATEGORYInfo, ByVal dr As DataRow, ByVal cols As Dictionary(Of String, Integer)) As LOOKUPInfo
        Return New LOOKUPInfo(cat, dr, cols)
    End Function

    ''' <summary>
    ''' Used to create an empty object. Mainly used for binding to form.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function EmptyLOOKUPInfo(Optional ByVal pCategory As String = "" _
                                           , Optional ByVal pCode As String = "") As LOOKUPInfo
        ' Only category and code are set. Every other field stays String.Empty, so Status returns
        ' 0.
        Dim info As New LOOKUPInfo
        With info
            ._lookupCategory = pCategory
            ._code = pCode
        End With
        Return info

    End Function

    Private Sub New(ByVal _LOOKUP As velvatix_LOOKUP)
        _lookupCategory = _LOOKUP.LOOKUP_CATEGORY.Trim()
        _code = _LOOKUP.CODE.Trim()
        _lookupAlt = _LOOKUP.LOOKUP_ALT.Trim()
        _descriptn = _LOOKUP.DESCRIPTN.Trim()
        _descriptn1 = _LOOKUP.DESCRIPTN1.Trim()
        ' The single STATUS column holds a combined value. GetSubData pulls out the "_dag" and
        ' "_status" pieces, as laid out by the LOOKUP schema.
        Dim mixed As String = _LOOKUP.STATUS
        _dag = ClassSchema(Of LOOKUP).GetSubData("_dag", mixed).Trim()
        _status = ClassSchema(Of LOOKUP).GetSubData("_status", mixed).Trim()
    End Sub

    Private Sub New(ByVal cat As CATEGORYInfo, ByVal row As DataRow, ByVal cols As Dictionary(Of String, Integer))
        ' The category comes from cat, not from the row. Only columns listed in cols are read, so
        ' any absent column leaves its field as String.Empty.
        _lookupCategory = cat.LookupCategory

        Dim LOOKUPLen As Integer = cat.Len

        ' The code is fitted to the category's length with space padding and then trimmed.
        If cols.ContainsKey("Code") Then _
        _code = Str.FitRight(StrUtilities.DNz(row.Item("Code"), String.Empty), LOOKUPLen, " "c).Trim

        If cols.ContainsKey("LookupAlt") Then _
        _lookupAlt = StrUtilities.DNz(row.Item("LookupAlt"), String.Empty).Trim

        If cols.ContainsKey("Descriptn") Then _
        _descriptn = StrUtilities.DNz(row.Item("Descriptn"), String.Empty).Trim

        If cols.ContainsKey("Descriptn1") Then _
        _descriptn1 = StrUtilities.DNz(row.Item("Descriptn1"), String.Empty).Trim

        If cols.ContainsKey("Status") Then _
        _status = StrUtilities.DNz(row.Item("Status"), String.Empty).Trim


    End Sub

    ''' <summary>
    ''' Used by EmptyLOOKUPInfo. All fields keep their String.Empty defaults.
    ''' </summary>
    Private Sub New()
        ' prevent nonusable object from being created in memory
    End Sub

#End Region

End Class
