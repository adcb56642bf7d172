Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one location; locations form a tree through ParentLocation.</summary>
<Serializable()> _
Public Class LOCInfo
    Inherits ReadOnlyBase(Of LOCInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Fields default to empty strings, so the placeholder from EmptyLOCInfo has empty text
    ''' everywhere except its location.
    ''' </summary>
    Private _location As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' This holds the code of the parent location, and an empty value means this location is a root
    ''' of the tree.
    ''' </summary>
    Private _parentLocation As String = String.Empty
    Private _locType As String = String.Empty
    Private _status As String = String.Empty

    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    Public ReadOnly Property ParentLocation() As String
        Get
            Return _parentLocation
        End Get
    End Property

    Public ReadOnly Property LocType() As String
        Get
            Return _locType
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _location
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' Unlike the code, the look-up value comes from its own LOOKUP column.
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _location
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The comparison trims both sides, and a result of 0 is what ContainsCode treats as a
        ' match. Passing Nothing throws when ToString is called.
        Return _location.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>
    ''' The chain of parent locations, nearest first (this location first when includeMe); it
    ''' stops at a location without a known parent or when the chain comes back on itself.
    ''' </summary>
    Public Function GetMyAncestor(ByVal includeMe As Boolean) As List(Of String)
        Dim result As New List(Of String)
        ' With includeMe the list starts with this location's own code.
        If includeMe Then result.Add(_location)
        Dim parent As String = _parentLocation
        Dim info As LOCInfo = Nothing
        ' The walk stops on an empty parent, on a code already in the list, or on this location's
        ' own code. For example, if A has parent B, B has parent C and C has parent A, calling
        ' this on A gives B, C and then stops, because the next parent is A itself.
        While Not String.IsNullOrEmpty(parent) AndAlso Not result.Contains(parent) AndAlso parent <> _location
            result.Add(parent)
            ' An unknown parent is still added to the result, and the walk ends there because its
            ' own parent cannot be looked up.
            If Not LOCInfoList.ContainsCode(parent, info) Then Exit While
            parent = info.ParentLocation
        End While
        Return result
    End Function

    ''' <summary>Same columns and trimming as LOC.FetchObject.</summary>
    Friend Shared Function GetLOCInfo(ByVal dr As SafeDataReader) As LOCInfo
        Dim info As New LOCInfo
        ' Codes are trimmed at both ends, so the exact comparisons in GetMyAncestor between parent
        ' codes and location codes see no padding.
        info._location = dr.GetString("LOCATION").Trim
        info._descriptn = dr.GetString("DESCRIPTN").Trim
        info._lookup = dr.GetString("LOOKUP").Trim
        info._parentLocation = dr.GetString("PARENT_LOCATION").Trim
        info._locType = dr.GetString("LOC_TYPE").Trim
        info._status = dr.GetString("STATUS").Trim
        Return info
    End Function

    Friend Shared Function EmptyLOCInfo(Optional ByVal pLocation As String = "") As LOCInfo
        Return New LOCInfo With {._location = pLocation}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Locations of the current business entity, cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class LOCInfoList
    Inherits ReadOnlyListBase(Of LOCInfoList, LOCInfo)

    ''' <summary>
    ''' The loaded list and the business entity code it belongs to are shared across the process.
    ''' </summary>
    Private Shared _list As LOCInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetLOCInfoList() As LOCInfoList
        ' The list reloads when it is empty or the current entity code no longer matches. _DTB is
        ' updated first because the fetch filters on it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of LOCInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' _DTB is left as it was, and the empty list by itself makes the next read reload.
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown location gives the placeholder carrying only the code.</summary>
    Public Shared Function GetLOCInfo(ByVal pLocation As String) As LOCInfo
        Dim info As LOCInfo = Nothing
        ' The Boolean result is ignored because ContainsCode always sets info, either to the
        ' cached record or to the placeholder.
        ContainsCode(pLocation, info)
        Return info
    End Function

    Public Shared Function ContainsCode(ByVal pLocation As String, Optional ByRef RetInfo As LOCInfo = Nothing) As Boolean
        ' Each call scans the whole cached list, so a long ancestor walk costs one scan per level.
        For Each info As LOCInfo In GetLOCInfoList()
            If info.CompareTo(pLocation) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = LOCInfo.EmptyLOCInfo(pLocation)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known location.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The value of the property named in e.PropertyName is read from the target by late
        ' binding.
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' Nothing and an empty string both pass, and any other value must match a cached location
        ' after trimming.
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        ' The message fills the NOSUCHITEM resource with the LOC resource text and the value that
        ' failed.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LOC"), value)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are off and the list is writable while rows are added, and the list is read-only
        ' again once loading ends.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                ' Every location row of the cached entity is loaded, with no filter on type or
                ' status.
                cm.CommandText = "SELECT * FROM velvatix_LOCATION WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(LOCInfo.GetLOCInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
