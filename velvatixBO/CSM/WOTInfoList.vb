Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace CSM

''' <summary>Summary of one service work order type (a WOT reference row).</summary>
<Serializable()> _
Public Class WOTInfo
    Inherits ReadOnlyBase(Of WOTInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Key of the work order type, loaded from KEY_FIELDS with trailing spaces removed; CompareTo
    ''' also trims leading spaces before matching.
    ''' </summary>
    Private _woType As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _dag As String = String.Empty

    Public ReadOnly Property WoType() As String
        Get
            Return _woType
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _woType
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _dag
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _woType
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed, so "AB " and " AB" compare equal (0). The ordering is
        ' String.CompareTo on the trimmed texts.
        Return _woType.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Unpacks the layout WOT.DataPortal_Insert writes: key in KEY_FIELDS, the rest in PSM_DATA.</summary>
    Friend Shared Function GetWOTInfo(ByVal row As velvatix_RFMSC) As WOTInfo
        Dim data As String = row.PSM_DATA.TrimEnd
        Dim info As New WOTInfo
        ' The key comes from KEY_FIELDS while the description and the LookUp value come from the
        ' trimmed PSM_DATA; every value has its trailing padding removed.
        info._woType = ClassSchema(Of WOT).GetSubData("_woType", row.KEY_FIELDS).TrimEnd
        info._descriptn = ClassSchema(Of WOT).GetSubData("_descriptn", data).TrimEnd
        info._dag = ClassSchema(Of WOT).GetSubData("_dag", data).TrimEnd
        Return info
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Service work order types of the current business entity, cached until invalidated or the
''' entity changes.
''' </summary>
<Serializable()> _
Public Class WOTInfoList
    Inherits ReadOnlyListBase(Of WOTInfoList, WOTInfo)

    Private Shared _list As WOTInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetWOTInfoList() As WOTInfoList
        ' The shared list is reloaded when it has been invalidated or when the current business
        ' entity differs from the one it was loaded for.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' _DTB is set before the fetch because DataPortal_Fetch filters rows on it.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of WOTInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pWoType As String) As Boolean
        ' Loads the list first if needed. The match uses CompareTo, so padding on either side does
        ' not matter.
        Return GetWOTInfoList.Any(Function(info) info.CompareTo(pWoType) = 0)
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events are held back and the list is opened for adding only while rows are
        ' loaded.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows of the captured business entity and of the WOT table code are turned into
            ' infos.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = WOT.zz
                Add(WOTInfo.GetWOTInfo(row))
            Next
        End Using
        ' The list is made read-only again after loading, and change events are turned back on.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
