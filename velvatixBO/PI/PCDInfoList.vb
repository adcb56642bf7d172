' Keeps a cached, read-only list of PCD reference records and offers lookup, validation, export
' and report helpers over it. GetPCDInfoList fetches, through the CSLA data portal, the
' velvatix_RFMSC rows whose VELVATIX_DB equals the current BE code and whose VELVATIX_TB is "PCE".
' Each row becomes a PCDInfo built from its KEY_FIELDS, LOOKUP and PSM_DATA columns. The list
' lives in a shared field and is fetched again after InvalidateCache or when the current BE code
' changes. GetPCDInfo, GetDescription and ContainsCode scan that list by trimmed code and fall
' back to an empty PCDInfo on a miss.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports Csla
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Linq.Expressions

Namespace PI
<Serializable()> _
 Public Class PCDInfo
    Inherits Csla.ReadOnlyBase(Of PCDInfo)
    Implements IComparable, velvatix.Helper.IInfo

    ''' <summary>
    ''' The fields start as empty strings, so an item made by EmptyPCDInfo returns "" rather than
    ''' Nothing from every property.
    ''' </summary>
    Private _pcCode As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _adjR As String = String.Empty
    Private _adjI As String = String.Empty
    Private _pcTemplate As String = String.Empty
    Private _ignoreZeroQty As String = String.Empty
    Private _pcCriteria As String = String.Empty


#Region " Properties "
    Public ReadOnly Property PcCode() As String
        Get
            Return _pcCode
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property AdjR() As String
        Get
            Return _adjR
        End Get
    End Property

    Public ReadOnly Property AdjI() As String
        Get
            Return _adjI
        End Get
    End Property

    Public ReadOnly Property PcTemplate() As String
        Get
            Return _pcTemplate
        End Get
    End Property

    Public ReadOnly Property IgnoreZeroQty() As Boolean
        Get
            ' Only "Y", in either case, gives True; an empty or any other stored value gives
            ' False.
            Return _ignoreZeroQty.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property PcCriteria() As String
        Get
            Return _pcCriteria
        End Get
    End Property

#End Region

    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this value for equality, so two items with the same code count as equal.
        Return _pcCode
    End Function

    ''' <summary>
    ''' The argument is converted with ToString and trimmed, and so is the own code. For example,
    ''' "AB  " against " AB" compares "AB" with "AB" and gives 0. The ordering follows Visual Basic
    ''' string comparison.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim IDO As String = IDObject.ToString
        Dim TB As String = IDO.Trim

        If _pcCode.Trim < TB Then
            Return -1
        ElseIf _pcCode.Trim > TB Then
            Return 1
        End If
        Return 0
    End Function

#Region "IInfo impl"

    ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _pcCode
        End Get
    End Property

    ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

    ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared list for every caller, not just this item; the next GetPCDInfoList call
    ''' fetches it again.
    ''' </summary>
    Public Sub InvalidateCache()

        PCDInfoList.InvalidateCache()

    End Sub

#End Region

    Friend Shared Function GetPCDInfo(ByVal dr As velvatix_RFMSC) As PCDInfo
        Return New PCDInfo(dr)
    End Function


    ''' <summary>
    ''' Only the code is set; every other field stays empty.
    ''' </summary>
    Friend Shared Function EmptyPCDInfo(Optional ByVal pPcCode As String = "") As PCDInfo
        Dim RetVal As New PCDInfo
        With RetVal
            ._pcCode = pPcCode
        End With
        Return RetVal
    End Function

#Region " Private Ctors "
    ''' <summary>
    ''' Each value is read by ClassSchema(Of PCD).GetSubData, using the field name and the source
    ''' column. TrimEnd drops trailing padding, so codes and texts carry no trailing spaces.
    ''' </summary>
    Private Sub New(ByVal _PCD As velvatix_RFMSC)

        _pcCode = ClassSchema(Of PCD).GetSubData("_pcCode", _PCD.KEY_FIELDS).TrimEnd
        _lookUp = ClassSchema(Of PCD).GetSubData("_lookUp", _PCD.LOOKUP).TrimEnd
        _descriptn = ClassSchema(Of PCD).GetSubData("_descriptn", _PCD.PSM_DATA).TrimEnd
        _adjR = ClassSchema(Of PCD).GetSubData("_adjR", _PCD.PSM_DATA).TrimEnd
        _adjI = ClassSchema(Of PCD).GetSubData("_adjI", _PCD.PSM_DATA).TrimEnd
        _adjI = ClassSchema(Of PCD).GetSubData("_adjI", _PCD.PSM_DATA).TrimEnd
        _ignoreZeroQty = ClassSchema(Of PCD).GetSubData("_ignoreZeroQty", _PCD.PSM_DATA).TrimEnd
        _pcTemplate = ClassSchema(Of PCD).GetSubData("_pcTemplate", _PCD.PSM_DATA).TrimEnd
        _pcCriteria = ClassSchema(Of PCD).GetSubData("_pcCriteria", _PCD.PSM_DATA).TrimEnd

    End Sub

    Private Sub New()
        ' Allow the Data Portal to access a 
        ' protected or private constructor of a 
        ' business class
    End Sub

#End Region

End Class

<Serializable()> _
    Public Class PCDInfoList
    Inherits Csla.ReadOnlyListBase(Of PCDInfoList, PCDInfo)


    <Serializable()> _
    Private Class FilterCriteria

        Public Sub New()
        End Sub

    End Class

#Region " Methods "

    ''' <summary>
    ''' _list is shared by all callers. _DTB holds the BE code that _list was loaded for, and
    ''' DataPortal_Fetch filters on it.
    ''' </summary>
    Private Shared _list As PCDInfoList
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Trasferisce gli oggetti PCD in un file XML
    ''' </summary>
    ''' <param name="FileName">File nel quale trasferire l'informazione</param>
    ''' <returns>Numero di righe trasferite</returns>
    ''' <remarks>Usata per test funzionali</remarks>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' The table is named after the PCD type. Codes are selected by an inclusive string range,
        ' and each selected code is loaded as a full PCD object before its row is added.
        Dim mDataTable As New DataTable(GetType(PCD).ToString)
        Dim Adapter As New Csla.Data.ObjectAdapter

        For Each PInfo As PCDInfo In GetPCDInfoList()
            If PInfo.Code >= Code_From AndAlso PInfo.Code <= Code_To Then
                Adapter.Fill(mDataTable, PCD.GetBO(PInfo.ToString))
            End If
        Next

        ' The CSLA status columns are dropped so only data is written. All removals share one Try,
        ' so a failure stops the remaining removals but the export still goes on.
        Try
            mDataTable.Columns.Remove("IsNew")
            mDataTable.Columns.Remove("IsValid")
            mDataTable.Columns.Remove("IsSavable")
            mDataTable.Columns.Remove("IsDeleted")
            mDataTable.Columns.Remove("IsDirty")
            mDataTable.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each Column As DataColumn In mDataTable.Columns
            ' Attribute mapping writes each row as one element with its values as attributes.
            Column.ColumnMapping = MappingType.Attribute
        Next

        mDataTable.WriteXml(FileName)

        ' The count of exported rows is returned; it is 0 when no code falls in the range.
        Return mDataTable.Rows.Count
    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)

        ' The cache is cleared first, so the report always reloads from the database.
        InvalidateCache()
        Dim list As List(Of PCDInfo) = GetPCDInfoList.ToList
        Dim shredder = New ObjectShredder(Of PCDInfo)()
        Dim final As New List(Of DataTable)
        final.Add(shredder.Shred(list, Nothing, LoadOption.OverwriteChanges))
        Return final

    End Function

    Private Sub New()
        ' The data portal runs this before DataPortal_Fetch, so the query uses the BE code current
        ' at creation.
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetPCDInfo(ByVal pPcCode As String) As PCDInfo
        ' The empty item has a blank code, not the requested one; ContainsCode replaces it with
        ' the match when there is one.
        Dim RetVal As PCDInfo = PCDInfo.EmptyPCDInfo
        ContainsCode(pPcCode, RetVal)
        Return RetVal
    End Function

    Public Shared Function GetDescription(ByVal pPcCode As String) As String
        Return GetPCDInfo(pPcCode).Description
    End Function

    Public Shared Function GetPCDInfoList() As PCDInfoList
        ' For example, if the list was loaded for BE "A" and the context now says "B", the list is
        ' fetched again for "B".
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of PCDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' This is a linear scan; the first item whose trimmed code equals the trimmed argument is
    ''' returned through RetInfo. On a miss RetInfo receives an empty item and the result is False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPcCode As String, Optional ByRef RetInfo As PCDInfo = Nothing) As Boolean

        Dim Info As PCDInfo = PCDInfo.EmptyPCDInfo
        Dim Criteria = From PCD As PCDInfo In GetPCDInfoList _
                       Where PCD.CompareTo(pPcCode) = 0
        For Each pi As PCDInfo In Criteria
            RetInfo = pi
            Return True
        Next

        RetInfo = Info
        Return False
    End Function

    ''' <summary>
    ''' This overload serves as a CSLA validation rule. It reads the property named in
    ''' e.PropertyName by late binding. An empty value passes, so the field is optional; an unknown
    ''' code fails and sets a localized NOSUCHITEM message naming PCD and the value.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

        If String.IsNullOrEmpty(value) Then
            Return True
        Else
            If PCDInfoList.ContainsCode(value) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PCD"), value)
                Return False
            End If
        End If

    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' List change events are suppressed and read-only is lifted only for the fill, because Add
        ' would otherwise be refused. Both are restored afterwards.
        RaiseListChangedEvents = False
        ' Set not read only during the fill
        IsReadOnly = False

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' The query has no ordering, so items keep whatever order the database returns.
            Dim Query = From _PCD As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                           Where _PCD.VELVATIX_DB = _DTB _
                             AndAlso _PCD.VELVATIX_TB = "PCE"
            Dim info As PCDInfo
            For Each rec As velvatix_RFMSC In Query
                info = PCDInfo.GetPCDInfo(rec)
                Add(info)
            Next
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
