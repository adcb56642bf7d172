' Provides cached, read-only access to employee appraisal detail rows for the current business
' entity. EADInfoList loads every row of that entity's detail table through DataPortal_Fetch and
' keeps the result in a shared list. The list is rebuilt when the entity code changes or
' InvalidateCache clears it. A second shared dictionary, keyed by line number, serves single-item
' lookups in GetEADInfo and ContainsCode; on a miss these hand back a blank EADInfo carrying only
' the requested line number. EADInfo holds one row's values, and the list can also export a range
' of rows to XML, turn the rows into a report table and answer the IQueryWorkSheet calls.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace HR
<Serializable()> _
Partial Public Class EADInfo : Inherits ReadOnlyBase(Of EADInfo) : Implements IComparable : Implements IInfo
#Region " Properties "
  ''' <summary>
  ''' Callers cannot set these values; EmptyEADInfo sets just _lineNo and leaves every other field
  ''' at its default.
  ''' </summary>
  Private _lineNo As Integer
  Private _appraisalNo As Integer
  Private _code As String
  Private _descriptn As String
  Private _descriptn1 As String
  Private _notes As String
  Private _rating As SmartFloat
  Private _supervisorRating As SmartFloat
  Private _actionBy As String
  Private _updatedBy As String
  ''' <summary>
  ''' Date fields are exposed through their Text rather than as dates.
  ''' </summary>
  Private _updated As Helper.SmartDate
  Private _aprComment1 As String
  Private _aprDate1 As Helper.SmartDate
  Private _aprResult1 As String
  Private _aprComment2 As String
  Private _aprDate2 As Helper.SmartDate
  Private _aprResult2 As String
  Private _aprComment3 As String
  Private _aprDate3 As Helper.SmartDate
  Private _aprResult3 As String
  Private _aprComment4 As String
  Private _aprDate4 As Helper.SmartDate
  Private _aprResult4 As String
  Private _aprComment5 As String
  Private _aprDate5 As Helper.SmartDate
  Private _aprResult5 As String

  Public ReadOnly Property LineNo() As Integer
    Get
      Return _lineNo
    End Get
  End Property
  Public ReadOnly Property AppraisalNo() As Integer
    Get
      Return _appraisalNo
    End Get
  End Property
  ''' <summary>
  ''' Not stored on the row: each read looks up the header for _appraisalNo through EAHInfoList.
  ''' </summary>
  Public ReadOnly Property EmplName() As String
    Get
      Return EAHInfoList.GetEAHInfo(_appraisalNo).EmplName
    End Get
  End Property
  Public ReadOnly Property Descriptn() As String
    Get
      Return _descriptn
    End Get
  End Property
  Public ReadOnly Property Descriptn1() As String
    Get
      Return _descriptn1
    End Get
  End Property
  Public ReadOnly Property Notes() As String
    Get
      Return _notes
    End Get
  End Property
  Public ReadOnly Property Rating() As Decimal
    Get
      Return _rating.Float
    End Get
  End Property
  Public ReadOnly Property SupervisorRating() As Decimal
    Get
      Return _supervisorRating.Float
    End Get
  End Property
  Public ReadOnly Property ActionBy() As String
    Get
      Return _actionBy
    End Get
  End Property
  ''' <summary>
  ''' Status returns the stored _updatedBy value.
  ''' </summary>
  Public ReadOnly Property Status() As String
    Get
      Return _updatedBy
    End Get
  End Property
  Public ReadOnly Property Updated() As String
    Get
      Return _updated.Text
    End Get
  End Property
  Public ReadOnly Property AprComment1() As String
    Get
      Return _aprComment1
    End Get
  End Property
  Public ReadOnly Property AprDate1() As String
    Get
      Return _aprDate1.Text
    End Get
  End Property
  Public ReadOnly Property AprResult1() As String
    Get
      Return _aprResult1
    End Get
  End Property
  Public ReadOnly Property AprComment2() As String
    Get
      Return _aprComment2
    End Get
  End Property
  Public ReadOnly Property AprDate2() As String
    Get
      Return _aprDate2.Text
    End Get
  End Property
  Public ReadOnly Property AprResult2() As String
    Get
      Return _aprResult2
    End Get
  End Property
  Public ReadOnly Property AprComment3() As String
    Get
      Return _aprComment3
    End Get
  End Property
  Public ReadOnly Property AprDate3() As String
    Get
      Return _aprDate3.Text
    End Get
  End Property
  Public ReadOnly Property AprResult3() As String
    Get
      Return _aprResult3
    End Get
  End Property
  Public ReadOnly Property AprComment4() As String
    Get
      Return _aprComment4
    End Get
  End Property
  Public ReadOnly Property AprDate4() As String
    Get
      Return _aprDate4.Text
    End Get
  End Property
  Public ReadOnly Property AprResult4() As String
    Get
      Return _aprResult4
    End Get
  End Property
  Public ReadOnly Property AprComment5() As String
    Get
      Return _aprComment5
    End Get
  End Property
  Public ReadOnly Property AprDate5() As String
    Get
      Return _aprDate5.Text
    End Get
  End Property
  Public ReadOnly Property AprResult5() As String
    Get
      Return _aprResult5
    End Get
  End Property
  Protected Overloads Overrides Function GetIdValue() As Object
    Return String.Format("{0:00000000}", _lineNo)
  End Function
#End Region
  ''' <summary>
  ''' The argument is compared through its trimmed string form, so an integer or a numeric string
  ''' compares by number; with _lineNo 5 and " 7 " the result is -1.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim _CompareWith As String
    Dim _comparand As Integer
    _CompareWith = IDObject.ToString
    _comparand = _CompareWith.Trim.ToInteger
    If _lineNo < _comparand Then
      Return -1
    ElseIf _lineNo > _comparand Then
      Return 1
    Else
      Return 0
    End If
  End Function
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _code
    End Get
  End Property
  ''' <summary>
  ''' Returns the appraisal number converted to text, so 12 becomes "12".
  ''' </summary>
  Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
    Get
      Return _appraisalNo
    End Get
  End Property
  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property
  ''' <summary>
  ''' Clears the shared list and dictionary for all instances, not just this one.
  ''' </summary>
  Public Sub InvalidateCache()
    EADInfoList.InvalidateCache()
  End Sub
#Region " Factory "
  ''' <summary>
  ''' DataPortal_Fetch calls this once per row; the row mapping is done by the constructor that
  ''' takes the reader.
  ''' </summary>
  Friend Shared Function GetEADInfo(ByVal dr As Csla.Data.SafeDataReader) As EADInfo
    Return New EADInfo(dr)
  End Function

  ''' <summary>
  ''' Builds the placeholder returned on lookup misses.
  ''' </summary>
  Friend Shared Function EmptyEADInfo(Optional ByVal pLineNo As Integer = 0) As EADInfo
    Dim _Info As EADInfo = New EADInfo
    With _Info
      ._lineNo = pLineNo
    End With
    Return _Info
  End Function
#End Region
End Class
<Serializable()> _
Public Class EADInfoList : Inherits ReadOnlyListBase(Of EADInfoList, EADInfo) : Implements IQueryWorkSheet
  ''' <summary>
  ''' Shared cache of all rows for the entity code held in _DTB.
  ''' </summary>
  Private Shared _list As EADInfoList
  ''' <summary>
  ''' Line-number lookup built from the cached list; keys are line numbers as strings, such as "42".
  ''' </summary>
  Private Shared _eadDic As Dictionary(Of String, EADInfo)
  ''' <summary>
  ''' Entity code the dictionary was built for. It is tracked apart from _DTB so the dictionary
  ''' detects an entity change on its own.
  ''' </summary>
  Private Shared _eadDicDTB As String = String.Empty
  Private Shared _DTB As String = String.Empty 'cache the database name
  ''' <summary>
  ''' Guards only the list reload in GetEADInfoList.
  ''' </summary>
  Private Shared _lockObj As New Object
  ''' <summary>
  ''' Writes the EAD objects whose Code lies between Code_From and Code_To, inclusive, to an XML
  ''' file and returns the row count. Each match's ToString text goes to EAD.GetBO, and
  ''' ObjectAdapter fills the result into _dt.
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    Dim _dt As New DataTable(GetType(EAD).ToString)
    Dim _ad As New ObjectAdapter
    For Each _e In EADInfoList.GetEADInfoList
      ' Codes compare as strings, so a range "1" to "5" also takes "10".
      If _e.Code < Code_From OrElse _e.Code > Code_To Then Continue For
      _ad.Fill(_dt, EAD.GetBO(_e.ToString))
    Next
    ' Removes the CSLA state columns. DataColumnCollection.Remove throws when a name is absent,
    ' and because every removal shares one Try, a missing name ends the block at that point.
    Try
      _dt.Columns.Remove("IsNew")
      _dt.Columns.Remove("IsValid")
      _dt.Columns.Remove("IsSavable")
      _dt.Columns.Remove("IsDeleted")
      _dt.Columns.Remove("IsDirty")
      _dt.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception
    End Try
    ' With every column mapped as an attribute, WriteXml emits each row as one element that
    ' carries its values as attributes.
    For Each _c As DataColumn In _dt.Columns
      _c.ColumnMapping = MappingType.Attribute
    Next

    _dt.WriteXml(FileName)
    Return _dt.Rows.Count
  End Function
  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    ' Invalidating first forces a fresh database read, so the report reflects the table at the
    ' time of the call.
    EADInfoList.InvalidateCache()
    Dim _EADs As List(Of EADInfo) = EADInfoList.GetEADInfoList.ToList()
    Dim _Shred As New ObjectShredder(Of EADInfo)
    Dim _dts As New List(Of DataTable)
    ' Shred turns the EADInfo items into one DataTable, which is the only entry in the returned
    ' list.
    _dts.Add(_Shred.Shred(_EADs, Nothing, LoadOption.OverwriteChanges))
    Return _dts
  End Function
#Region " factory "
  ''' <summary>
  ''' Creation goes through the factories or the data portal. The entity code recorded here later
  ''' becomes the table suffix in DataPortal_Fetch.
  ''' </summary>
  Private Sub New()
    _DTB = Context.velvatixContext.CurrentBECode
  End Sub

  ''' <summary>
  ''' Returns the cached item if found; otherwise it returns a placeholder whose LineNo equals
  ''' pLineNo.
  ''' </summary>
  Public Shared Function GetEADInfo(ByVal pLineNo As Integer) As EADInfo
    Dim Info As EADInfo = EADInfo.EmptyEADInfo(pLineNo)
    EADInfoList.ContainsCode(pLineNo, Info)
    Return Info
  End Function

  ''' <summary>
  ''' For an unknown line this is the placeholder's unset description.
  ''' </summary>
  Public Shared Function GetDescription(ByVal pLineNo As Integer) As String
    Return EADInfoList.GetEADInfo(pLineNo).Description
  End Function
  Public Shared Function GetEADInfoListByAppraisalNo(ByVal pAppraisalNo As Integer) As EADInfoList
    ' Builds a new list on each call; its items are the same objects held in the cached list,
    ' which stays unchanged.
    If _DTB <> Context.velvatixContext.CurrentBECode Then EADInfoList.InvalidateCache()

    Dim acL As New EADInfoList
    ' List events are off and the list is unlocked only while adding, then both are restored, so
    ' bound controls see a single finished list.
    acL.RaiseListChangedEvents = False
    acL.IsReadOnly = False
    For Each _AcItm As EADInfo In EADInfoList.GetEADInfoList
      If _AcItm.AppraisalNo = pAppraisalNo Then
        acL.Add(_AcItm)
      End If
    Next
    acL.IsReadOnly = True
    acL.RaiseListChangedEvents = True

    Return acL

  End Function

  Public Shared Function EmptyEADInfoList() As EADInfoList
    ' The constructor called next records the current entity code in _DTB.
    If _DTB <> Context.velvatixContext.CurrentBECode Then EADInfoList.InvalidateCache()
    Return New EADInfoList
  End Function

  Public Shared Function GetEADInfoList() As EADInfoList
    ' Reload when nothing is cached or the current business entity has changed. The check runs
    ' inside the lock, so a caller waits for a reload in progress.
    SyncLock _lockObj
      If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
        _DTB = Context.velvatixContext.CurrentBECode
        ' The data portal creates the instance through the private constructor, which sets _DTB
        ' again before DataPortal_Fetch reads it.
        _list = DataPortal.Fetch(Of EADInfoList)(New FilterCriteria)
      End If
      Return _list
    End SyncLock
  End Function
  ''' <summary>
  ''' Runs without taking the lock; the next GetEADInfoList or GetEADDic call reloads from the
  ''' database.
  ''' </summary>
  Public Shared Sub InvalidateCache()
    _list = Nothing
    _eadDic = Nothing

  End Sub
  ''' <summary>
  ''' RetInfo is reset to the placeholder before the lookup, so callers hold a non-Nothing object
  ''' even on a miss. pLineNo becomes its string key, so 42 looks up "42", and a miss returns False.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As EADInfo = Nothing) As Boolean
    RetInfo = EADInfo.EmptyEADInfo(pLineNo)
    If GetEADDic.ContainsKey(pLineNo) Then
      RetInfo = GetEADDic.Item(pLineNo)
      Return True
    End If

  End Function
  ''' <summary>
  ''' CSLA rule handler that reads the named property of Target late-bound and passes when it is
  ''' empty. Text such as "12a" fails the Integer conversion, and larger numbers overflow. In both
  ''' cases, as for an unknown line number, it sets e.Description to the not-found message and
  ''' returns False.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
    Dim TempStr As String = CallByName(Target, e.PropertyName, CallType.Get)
    If String.IsNullOrEmpty(TempStr) Then
      Return True
    End If
    Dim pLineNo As Integer
    Try
      pLineNo = CType(TempStr, Integer)
    Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
      e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("EAD"), TempStr)
      Return False
    End Try
    If ContainsCode(pLineNo) Then
      Return True
    Else
      e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("EAD"), TempStr)
      Return False
    End If
  End Function
#End Region
#Region " Data Access "

  <Serializable()> _
  Private Class FilterCriteria
    Public Sub New()
    End Sub
  End Class

  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    ' List events are off and the list is unlocked while loading; both are restored after the
    ' reader closes.
    RaiseListChangedEvents = False
    IsReadOnly = False
    Using connection As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
      connection.Open()
      Using command As SqlClient.SqlCommand = connection.CreateSQLCommand
        ' The table name is the fixed prefix followed by the entity code in _DTB, so each entity
        ' reads its own detail table.
        command.CommandText = <SqlText>SELECT * FROM velvatix_HR_APPRDET<%= _DTB %></SqlText>.Value.Trim
        Using dr As New Csla.Data.SafeDataReader(command.ExecuteReader)
          While dr.Read
            Dim obj As EADInfo = EADInfo.GetEADInfo(dr)
            Me.Add(obj)
          End While
        End Using
      End Using
    End Using
    IsReadOnly = True
    RaiseListChangedEvents = True
  End Sub

#End Region

#Region " Lookup Dictionary "
  Private Shared Function GetEADDic() As Dictionary(Of String, EADInfo)
    ' Rebuilt when absent or when the entity code differs from the one it was built for. The loop
    ' can itself trigger a reload of the list.
    If _eadDic Is Nothing OrElse _eadDicDTB <> Context.velvatixContext.CurrentBECode Then
      _eadDicDTB = Context.velvatixContext.CurrentBECode
      _eadDic = New Dictionary(Of String, EADInfo)
      For Each _eadInfo As EADInfo In EADInfoList.GetEADInfoList
        ' Dictionary.Add throws on a repeated key, so two rows with the same LineNo make the build
        ' fail.
        _eadDic.Add(_eadInfo.LineNo, _eadInfo)
      Next
    End If
    Return _eadDic
  End Function
#End Region

#Region " EF, IQueryWorkSheet "
  Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
    ' Only "L" is resolved here, to "Lock"; every other shortcut goes to Helper.Action.CommandOf.
    If shortcut = "L" Then Return "Lock"
    Return Helper.Action.CommandOf(shortcut)
  End Function
  Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
    Return String.Empty
  End Function
  Public Function IconName() As String Implements IQueryWorkSheet.IconName
    Return "EAD"
  End Function
  Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
    Return "EmployeeAppraisal_Details"
  End Function
  Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
    ' Command names in order, with "|" entries between them.
    Return {"Amend", "|", "Lock", "|", "Document"}
  End Function
  Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
    Return Me.GetType.ToClassSchemaName
  End Function
  ''' <summary>
  ''' Posts nothing and returns 0 whatever zPostOption is.
  ''' </summary>
  Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
    Return 0
  End Function

  Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

  End Sub
#End Region
End Class
End Namespace
