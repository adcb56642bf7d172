' Provides read-only candidate records for the current business entity, cached in shared state so
' lookups avoid repeated database reads. CDDInfoList.GetCDDInfoList fills the cache through
' DataPortal_Fetch, which builds a CDDInfo from each velvatix_HR_CDD row and keeps only rows that
' DAG.CanAccess allows. It then runs three grouped queries over velvatix_HR_INTERVIEW and writes
' interview counts and the best rating into the loaded objects. The shared _list, _cddDic and _DTB
' are rebuilt when CurrentBECode no longer matches _DTB, or after InvalidateCache. GetCDDDic
' indexes the cached list by code for ContainsCode, GetCDDInfo and GetDescription.
Imports System.ComponentModel
Imports System.Resources
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.UsrMan
Imports System.Data.SqlClient

Namespace HR
''' <summary>
''' Immutable snapshot of one candidate row; only the Friend interview and rating fields change
''' after construction, and only CDDInfoList sets them.
''' </summary>
<Serializable()> _
Public Class CDDInfo
    Inherits ReadOnlyBase(Of CDDInfo)
    Implements IComparable, velvatix.Helper.IInfo, IDocLink

#Region " Business Properties and Methods "

    Private _cddCode As String = String.Empty
    ''' <summary>
    ''' Count of interview lines whose IV_STATUS is empty, set by GetCDDInfoList; stays 0 when the
    ''' candidate has no such lines.
    ''' </summary>
    Friend _interviews As Integer
    ''' <summary>
    ''' Count of interview lines whose IV_STATUS is 'Finished', set by GetCDDInfoList; 0 when none
    ''' exist.
    ''' </summary>
    Friend _finishedInterviews As Integer
    ''' <summary>
    ''' Highest RATE over all of the candidate's interview lines regardless of status; 0 when the
    ''' candidate has no interviews.
    ''' </summary>
    Friend _rating As Decimal
    Private _cddName As String = String.Empty
    Private _firstName As String = String.Empty
    Private _midName As String = String.Empty
    Private _lastName As String = String.Empty
    Private _gender As String = String.Empty
    ''' <summary>
    ''' Loaded from an integer column through its Text property; Dob exposes only the text form.
    ''' </summary>
    Private _dob As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _maritalStatus As String = String.Empty
    Private _ethnic As String = String.Empty
    Private _nationality As String = String.Empty
    Private _idCardNo As String = String.Empty
    Private _passportNo As String = String.Empty
    Private _currentAddr As String = String.Empty
    Private _currentCity As String = String.Empty
    Private _permanentAddr As String = String.Empty
    Private _permanentCity As String = String.Empty
    Private _homeTel As String = String.Empty
    Private _cellPhone As String = String.Empty
    Private _im As String = String.Empty
    Private _email As String = String.Empty
    Private _agent As String = String.Empty
    Private _applyTo As String = String.Empty
    Private _notes As String = String.Empty
    Private _tags As String = String.Empty
    Private _emplCode As String = String.Empty
    ''' <summary>
    ''' Raw status text from the HIRED column; Hired interprets it together with _emplCode.
    ''' </summary>
    Private _hired As String = String.Empty
    ''' <summary>
    ''' Filled from the integer APPLY_PERIOD column through Text; ApplyPeriod returns that text.
    ''' </summary>
    Private _applyPeriod As SmartPeriod = New SmartPeriod()
    Private _applyDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _availableDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    ''' <summary>
    ''' The ten NC_CDD columns are stored trimmed and returned unchanged by NcCdd0 through NcCdd9.
    ''' </summary>
    Private _ncCdd0 As String = String.Empty
    Private _ncCdd1 As String = String.Empty
    Private _ncCdd2 As String = String.Empty
    Private _ncCdd3 As String = String.Empty
    Private _ncCdd4 As String = String.Empty
    Private _ncCdd5 As String = String.Empty
    Private _ncCdd6 As String = String.Empty
    Private _ncCdd7 As String = String.Empty
    Private _ncCdd8 As String = String.Empty
    Private _ncCdd9 As String = String.Empty
    Private _updated As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' Access-group value checked by DAG.CanAccess in DataPortal_Fetch; rows that fail the check
    ''' never enter the list.
    ''' </summary>
    Private _dag As String = String.Empty


    ' AS BASE-CLASS REQUIREMENT
    Public ReadOnly Property CddCode() As String
        Get
            Return _cddCode
        End Get
    End Property
    Public ReadOnly Property Interviews() As Integer
        Get
            Return _interviews
        End Get
    End Property
    Public ReadOnly Property FinishedInterviews() As Integer
        Get
            Return _finishedInterviews
        End Get
    End Property
    Public ReadOnly Property Rating() As Decimal
        Get
            Return _rating
        End Get
    End Property
    Public ReadOnly Property CddName() As String
        Get
            Return _cddName
        End Get
    End Property
    Public ReadOnly Property FirstName() As String
        Get
            Return _firstName
        End Get
    End Property
    Public ReadOnly Property MidName() As String
        Get
            Return _midName
        End Get
    End Property
    Public ReadOnly Property LastName() As String
        Get
            Return _lastName
        End Get
    End Property
    Public ReadOnly Property Gender() As String
        Get
            Return _gender
        End Get
    End Property
    Public ReadOnly Property Dob() As String
        Get
            Return _dob.Text
        End Get
    End Property
    Public ReadOnly Property MaritalStatus() As String
        Get
            Return _maritalStatus
        End Get
    End Property
    Public ReadOnly Property Ethnic() As String
        Get
            Return _ethnic
        End Get
    End Property
    Public ReadOnly Property Nationality() As String
        Get
            Return _nationality
        End Get
    End Property
    Public ReadOnly Property IdCardNo() As String
        Get
            Return _idCardNo
        End Get
    End Property
    Public ReadOnly Property PassportNo() As String
        Get
            Return _passportNo
        End Get
    End Property
    Public ReadOnly Property CurrentAddr() As String
        Get
            Return _currentAddr
        End Get
    End Property
    Public ReadOnly Property CurrentCity() As String
        Get
            Return _currentCity
        End Get
    End Property
    Public ReadOnly Property PermanentAddr() As String
        Get
            Return _permanentAddr
        End Get
    End Property
    Public ReadOnly Property PermanentCity() As String
        Get
            Return _permanentCity
        End Get
    End Property
    Public ReadOnly Property HomeTel() As String
        Get
            Return _homeTel
        End Get
    End Property
    Public ReadOnly Property CellPhone() As String
        Get
            Return _cellPhone
        End Get
    End Property
    Public ReadOnly Property Im() As String
        Get
            Return _im
        End Get
    End Property
    Public ReadOnly Property Email() As String
        Get
            Return _email
        End Get
    End Property
    Public ReadOnly Property Agent() As String
        Get
            Return _agent
        End Get
    End Property
    Public ReadOnly Property ApplyTo() As String
        Get
            Return _applyTo
        End Get
    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property Tags() As String
        Get
            Return _tags
        End Get
    End Property
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    ''' <summary>
    ''' A non-empty employee code counts as hired whatever the status says; otherwise only "H" in
    ''' any case does. For example, code "" with status "h" gives True, code "" with "R" gives
    ''' False, and code "E01" with "" gives True.
    ''' </summary>
    Public ReadOnly Property Hired() As Boolean
        Get
            If String.IsNullOrEmpty(_emplCode) Then
                Return _hired.Equals("H", StringComparison.OrdinalIgnoreCase)
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the unprocessed status text, unlike Hired, which also takes the employee code into
    ''' account.
    ''' </summary>
    Public ReadOnly Property HiredStatus() As String
        Get
            Return _hired
        End Get
    End Property
    Public ReadOnly Property ApplyPeriod() As String
        Get
            Return _applyPeriod.Text
        End Get
    End Property
    Public ReadOnly Property ApplyDate() As String
        Get
            Return _applyDate.Text
        End Get
    End Property
    Public ReadOnly Property AvailableDate() As String
        Get
            Return _availableDate.Text
        End Get
    End Property
    Public ReadOnly Property NcCdd0() As String
        Get
            Return _ncCdd0
        End Get
    End Property
    Public ReadOnly Property NcCdd1() As String
        Get
            Return _ncCdd1
        End Get
    End Property
    Public ReadOnly Property NcCdd2() As String
        Get
            Return _ncCdd2
        End Get
    End Property
    Public ReadOnly Property NcCdd3() As String
        Get
            Return _ncCdd3
        End Get
    End Property
    Public ReadOnly Property NcCdd4() As String
        Get
            Return _ncCdd4
        End Get
    End Property
    Public ReadOnly Property NcCdd5() As String
        Get
            Return _ncCdd5
        End Get
    End Property
    Public ReadOnly Property NcCdd6() As String
        Get
            Return _ncCdd6
        End Get
    End Property
    Public ReadOnly Property NcCdd7() As String
        Get
            Return _ncCdd7
        End Get
    End Property
    Public ReadOnly Property NcCdd8() As String
        Get
            Return _ncCdd8
        End Get
    End Property
    Public ReadOnly Property NcCdd9() As String
        Get
            Return _ncCdd9
        End Get
    End Property
    ''' <summary>
    ''' Always formatted as yyyy-MM-dd, independent of the SmartDate's own text format.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property
    Public ReadOnly Property Dag() As String
        Get
            Return _dag
        End Get
    End Property

    ' As for Ibo.Base
    Protected Overrides Function GetIdValue() As Object
        ' The candidate code serves as this object's identity value for the base class.
        Return _cddCode
    End Function

    ''' <summary>
    ''' Accepts any object and compares against its ToString() text. Both sides are trimmed, and VB
    ''' string comparison applies. A Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim rhs As String = IDObject.ToString()
        Dim value = rhs.Trim()
        ' Example: code "C001 " against "C002" trims to "C001" and returns -1; against " C001" it
        ' returns 0.
        Return If(_cddCode.Trim() < value, -1, If(_cddCode.Trim() > value, 1, 0))
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _cddCode
        End Get
    End Property

    ''' <summary>
    ''' The lookup text is the position the candidate applied to, not the name.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _applyTo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _cddName
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared list cache for every caller, not just this object; the next lookup reloads
    ''' from the database.
    ''' </summary>
    Public Sub InvalidateCache()
        CDDInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Business Rules & Authorization "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Reads the reader's current row, so the caller must already have advanced it with Read.
    ''' </summary>
    Friend Shared Function GetCDDInfo(ByVal dr As SafeDataReader) As CDDInfo
        Return New CDDInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder with only the code set; every other field keeps its default (empty
    ''' strings, zero counts). This lets lookups return an object instead of Nothing for unknown
    ''' codes.
    ''' </summary>
    Public Shared Function EmptyCDDInfo(Optional pCddCode As String = "") As CDDInfo
        Return New CDDInfo With {._cddCode = pCddCode}
    End Function
    ' Prevents direct creation.
    Private Sub New(ByVal dr As SafeDataReader)
        ' Each string column is end-trimmed to remove padding, so stored codes match trimmed
        ' values elsewhere; SafeDataReader yields empty strings for database nulls.
        _cddCode = dr.GetString("CDD_CODE").TrimEnd()
        _cddName = dr.GetString("CDD_NAME").TrimEnd()
        _firstName = dr.GetString("FIRST_NAME").TrimEnd()
        _midName = dr.GetString("MID_NAME").TrimEnd()
        _lastName = dr.GetString("LAST_NAME").TrimEnd()
        _gender = dr.GetString("GENDER").TrimEnd()
        ' The integer date column is assigned to Text through implicit conversion; the same
        ' pattern loads the apply, available and updated dates.
        _dob.Text = dr.GetInt32("DOB")
        _maritalStatus = dr.GetString("MARITAL_STATUS").TrimEnd()
        _ethnic = dr.GetString("ETHNIC").TrimEnd()
        _nationality = dr.GetString("NATIONALITY").TrimEnd()
        _idCardNo = dr.GetString("ID_CARD_NO").TrimEnd()
        _passportNo = dr.GetString("PASSPORT_NO").TrimEnd()
        _currentAddr = dr.GetString("CURRENT_ADDR").TrimEnd()
        _currentCity = dr.GetString("CURRENT_CITY").TrimEnd()
        _permanentAddr = dr.GetString("PERMANENT_ADDR").TrimEnd()
        _permanentCity = dr.GetString("PERMANENT_CITY").TrimEnd()
        _homeTel = dr.GetString("HOME_TEL").TrimEnd()
        _cellPhone = dr.GetString("CELL_PHONE").TrimEnd()
        _im = dr.GetString("IM").TrimEnd()
        _email = dr.GetString("EMAIL").TrimEnd()
        _agent = dr.GetString("AGENT").TrimEnd()
        _applyTo = dr.GetString("APPLY_TO").TrimEnd()
        _notes = dr.GetString("NOTES").TrimEnd()
        _tags = dr.GetString("TAGS").TrimEnd()
        ' A non-empty employee code makes Hired True regardless of the HIRED column.
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd()
        _hired = dr.GetString("HIRED").TrimEnd()
        _applyPeriod.Text = dr.GetInt32("APPLY_PERIOD")
        _applyDate.Text = dr.GetInt32("APPLY_DATE")
        _availableDate.Text = dr.GetInt32("AVAILABLE_DATE")
        _ncCdd0 = dr.GetString("NC_CDD0").TrimEnd()
        _ncCdd1 = dr.GetString("NC_CDD1").TrimEnd()
        _ncCdd2 = dr.GetString("NC_CDD2").TrimEnd()
        _ncCdd3 = dr.GetString("NC_CDD3").TrimEnd()
        _ncCdd4 = dr.GetString("NC_CDD4").TrimEnd()
        _ncCdd5 = dr.GetString("NC_CDD5").TrimEnd()
        _ncCdd6 = dr.GetString("NC_CDD6").TrimEnd()
        _ncCdd7 = dr.GetString("NC_CDD7").TrimEnd()
        _ncCdd8 = dr.GetString("NC_CDD8").TrimEnd()
        _ncCdd9 = dr.GetString("NC_CDD9").TrimEnd()
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd()
        _dag = dr.GetString("DAG").TrimEnd()
    End Sub

    ''' <summary>
    ''' Used only by EmptyCDDInfo's object initializer; outside code must go through the factories.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Builds "type#code"; for code C001 the result is the transaction type, then '#', then C001.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType(), _cddCode)
    End Function
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' Derives the type from the editable CDD class rather than CDDInfo, so references made
        ' from this read-only object use the CDD type name.
        Return GetType(CDD).ToString.Leaf
    End Function

    Public Sub CheckInterviewable()
        ' Stops with a business-rule error naming the candidate and code whenever Hired is True;
        ' otherwise it returns without effect.
        If Hired Then ExceptionThower.BusinessRuleStop("Candidate {0} ({1}) has been hired", _cddName, _cddCode)
    End Sub

End Class

''' <summary>
''' Shared, per-business-entity cache of candidate records. Instances come from the data portal, and
''' static members hold the cached list and its code index.
''' </summary>
<Serializable()> _
Public Class CDDInfoList
    Inherits ReadOnlyListBase(Of CDDInfoList, CDDInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Cached list for the entity in _DTB; Nothing means the next GetCDDInfoList call reloads it.
    ''' </summary>
    Private Shared _list As CDDInfoList
    ''' <summary>
    ''' Entity code the cache belongs to; DataPortal_Fetch and the interview queries filter on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Serializes cache rebuilds so concurrent callers run only one database load.
    ''' </summary>
    Private Shared _lockObj As New Object

#Region " Business Methods "

    ''' <summary>
    ''' BackOffice utility
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        ' The table is named after the CDD type, and WriteXml uses that name for each row element.
        Dim dtb As New System.Data.DataTable(GetType(CDD).ToString)
        Dim adp As New ObjectAdapter

        For Each rowinfo As CDDInfo In GetCDDInfoList()
            ' The range is inclusive and uses string comparison. From "C010" to "C020" includes
            ' "C015" and also "C01A", because '1' sorts before '2'.
            If rowinfo.Code >= Code_From AndAlso rowinfo.Code <= Code_To Then
                ' Loads the full editable record for each code in range, so export covers more
                ' fields than CDDInfo holds.
                adp.Fill(dtb, CDD.GetBO(rowinfo.ToString))
            End If
        Next

        Try
            ' Removes the object state columns that ObjectAdapter copies from the business
            ' object's properties, so only data fields are exported; any exception from a removal
            ' is ignored.
            dtb.Columns.Remove("IsNew")
            dtb.Columns.Remove("IsValid")
            dtb.Columns.Remove("IsSavable")
            dtb.Columns.Remove("IsDeleted")
            dtb.Columns.Remove("IsDirty")
            dtb.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
            'ignore this
        End Try
        For Each col As System.Data.DataColumn In dtb.Columns
            ' Attribute mapping writes each field as an attribute of its row element instead of a
            ' child element.
            col.ColumnMapping = System.Data.MappingType.Attribute
        Next
        dtb.WriteXml(FileName)
        ' Returns the number of exported rows; when no code falls in range the file is still
        ' written and 0 is returned.
        Return dtb.Rows.Count

    End Function

    ''' <summary>
    ''' Shreds this instance's items into a single DataTable and wraps it in a one-element list for
    ''' callers that expect several tables.
    ''' </summary>
    Public Function GetDataset() As List(Of DataTable)
        Dim myData = Me.ToList
        Dim shredder As New ObjectShredder(Of CDDInfo)
        Dim tables As New List(Of DataTable)
        tables.Add( _
            shredder.Shred(myData, Nothing, System.Data.LoadOption.OverwriteChanges))
        Return tables
    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)

        ' Clears the cache first, so the report reflects current candidate rows and current
        ' interview counts.
        InvalidateCache()
        Dim myData = GetCDDInfoList.ToList
        Dim shredder As New ObjectShredder(Of CDDInfo)
        Dim tables As New List(Of DataTable)
        tables.Add( _
            shredder.Shred(myData, Nothing, System.Data.LoadOption.OverwriteChanges))
        Return tables

    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Carries no data; the fetch filters on the shared _DTB instead.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' Every new list rebinds _DTB to the current entity, including lists created by the data
        ' portal and by EmptyCDDInfoList.
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' Never returns Nothing: an unknown code yields a placeholder carrying that code, and a known
    ''' code yields the cached object through the ByRef argument.
    ''' </summary>
    Public Shared Function GetCDDInfo(ByVal pCddCode As String) As CDDInfo

        Dim ReturnInfo = CDDInfo.EmptyCDDInfo(pCddCode)

        ContainsCode(pCddCode, ReturnInfo)

        Return ReturnInfo

    End Function
    Public Shared Function GetDescription(ByVal pCddCode As String) As String

        ' Returns the candidate name, or an empty string for unknown codes, because the
        ' placeholder's name is empty.
        Return (GetCDDInfo(pCddCode)).Description

    End Function
    Public Shared Function EmptyCDDInfoList() As CDDInfoList

        ' Drops the cache when the entity changed; the constructor then points _DTB at the current
        ' entity.
        If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()

        Return New CDDInfoList()

    End Function
    ''' <summary>
    ''' Double-checked locking. A fast check outside the lock avoids contention, and a second check
    ''' inside prevents a reload when another thread rebuilt the cache while this one waited.
    ''' </summary>
    Public Shared Function GetCDDInfoList() As CDDInfoList

        Dim result As CDDInfoList = _list
        If (result Is Nothing _
             Or _DTB <> Context.velvatixContext.CurrentBECode) Then
            SyncLock (_lockObj)
                result = _list
                If (result Is Nothing _
                     Or _DTB <> Context.velvatixContext.CurrentBECode) Then
                _list = Nothing
                ' Clearing the dictionary as well makes GetCDDDic reindex from the new list
                ' instead of returning objects from the old entity.
                _cddDic = Nothing
                ' Set before the fetch, because DataPortal_Fetch reads _DTB as its query
                ' parameter.
                _DTB = Context.velvatixContext.CurrentBECode
                result = Csla.DataPortal.Fetch(Of CDDInfoList)(New FilterCriteria())

                ' The XML literal serves as a string builder; Value concatenates the added text.
                ' The entity code is embedded directly, so its single quotes are doubled.
                Dim script As XElement = <Script></Script>
                script.Add("SELECT CDD_CODE, COUNT(LINE_NO) as INTERVIEWS")
                script.Add(" FROM velvatix_HR_INTERVIEW")
                script.Add(" WHERE DTB='" & _DTB.Replace("'", "''"))
                ' Only lines with an empty IV_STATUS are counted here; finished lines are counted
                ' separately below.
                script.Add("' AND IV_STATUS=''")
                script.Add(" GROUP BY CDD_CODE")
                Dim sql As String = script.Value.Trim
                Dim dtb = SQLCommander.Extract(sql, "", 0)
                Dim KeyValue As New Dictionary(Of String, Integer)
                For Each r As DataRow In dtb.Rows
                    Dim cddCode As String = StrUtilities.DNz(r.Item("CDD_CODE"), String.Empty).Trim
                    ' DNz substitutes 0 for a null count; the text is converted to Integer when
                    ' added. For example, "3" is stored as 3.
                    Dim interviews As String = StrUtilities.DNz(r.Item("INTERVIEWS"), 0).Trim
                    ' If two rows trim to the same code, the first count is kept.
                    If Not KeyValue.ContainsKey(cddCode) Then KeyValue.Add(cddCode, interviews)
                Next

                script = <Script></Script>
                script.Add("SELECT CDD_CODE, COUNT(LINE_NO) as INTERVIEWS")
                script.Add(" FROM velvatix_HR_INTERVIEW")
                script.Add(" WHERE DTB='" & _DTB.Replace("'", "''"))
                ' Same query shape as above but restricted to finished lines, giving
                ' FinishedInterviews.
                script.Add("' AND IV_STATUS='Finished'")
                script.Add(" GROUP BY CDD_CODE")
                sql = script.Value.Trim
                dtb = SQLCommander.Extract(sql, "", 0)
                Dim FinishedKeyValue As New Dictionary(Of String, Integer)
                For Each r As DataRow In dtb.Rows
                    Dim cddCode As String = StrUtilities.DNz(r.Item("CDD_CODE"), String.Empty).Trim
                    Dim interviews As String = StrUtilities.DNz(r.Item("INTERVIEWS"), 0).Trim
                    If Not FinishedKeyValue.ContainsKey(cddCode) Then FinishedKeyValue.Add(cddCode, interviews)
                Next

                script = <Script></Script>
                ' Takes the highest RATE over every interview line of the entity, not only
                ' finished ones.
                script.Add("SELECT CDD_CODE, Max(RATE) as RATING")
                script.Add(" FROM velvatix_HR_INTERVIEW")
                script.Add(" WHERE DTB='" & _DTB.Replace("'", "''"))
                script.Add("' GROUP BY CDD_CODE")
                sql = script.Value.Trim
                dtb = SQLCommander.Extract(sql, "", 0)
                Dim RatingKeyValue As New Dictionary(Of String, Decimal)
                For Each r As DataRow In dtb.Rows
                    Dim cddCode As String = StrUtilities.DNz(r.Item("CDD_CODE"), String.Empty).Trim
                    ' The rating text is converted to Decimal when added to the dictionary; a null
                    ' rate becomes 0.
                    Dim rating As String = StrUtilities.DNz(r.Item("RATING"), 0).Trim
                    If Not RatingKeyValue.ContainsKey(cddCode) Then RatingKeyValue.Add(cddCode, rating)
                Next

                ' Writes the counts into objects already held by the read-only list; candidates
                ' absent from a dictionary keep 0.
                For Each cddInfo As CDDInfo In result
                    If KeyValue.ContainsKey(cddInfo.CddCode) Then
                        cddInfo._interviews = KeyValue.Item(cddInfo.CddCode)
                    End If
                    If FinishedKeyValue.ContainsKey(cddInfo.CddCode) Then
                        cddInfo._finishedInterviews = FinishedKeyValue.Item(cddInfo.CddCode)
                    End If
                    If RatingKeyValue.ContainsKey(cddInfo.CddCode) Then
                        cddInfo._rating = RatingKeyValue.Item(cddInfo.CddCode)
                    End If
                Next

                ' The list is published only after all counts are filled, so threads reading _list
                ' outside the lock never see a half-filled list.
                _list = result
                End If
            End SyncLock
        End If
        Return result

    End Function
    ''' <summary>
    ''' Leaves _DTB unchanged; clearing the two references is enough to force a reload on next use.
    ''' </summary>
    Public Shared Sub InvalidateCache()

        _list = Nothing
        _cddDic = Nothing

    End Sub
    ''' <summary>
    ''' RetInfo is always assigned: a placeholder first, then the cached object on a hit. Matching
    ''' is exact and case-sensitive, so "c001" does not find "C001".
    ''' </summary>
    Public Shared Function ContainsCode(pCddCode As String, Optional ByRef RetInfo As CDDInfo = Nothing) As Boolean

        RetInfo = CDDInfo.EmptyCDDInfo(pCddCode)

        ' Each GetCDDDic call may reload the cache if the entity changed between calls.
        If GetCDDDic.ContainsKey(pCddCode) Then

            RetInfo = GetCDDDic.Item(pCddCode)
            Return True

        End If

        Return False

    End Function
    ''' <summary>
    ''' Validation-rule form: reads the named property late-bound through CallByName. An empty value
    ''' passes, so the rule only checks codes that are filled in.
    ''' </summary>
    Public Shared Function ContainsCode(Target As Object, e As Validation.RuleArgs) As Boolean

        Dim pCddCode As String = CallByName(Target, e.PropertyName, CallType.Get)

        If String.IsNullOrEmpty(pCddCode) Then
            Return True
        End If

        If ContainsCode(pCddCode) Then
            Return True
        Else
            ' On failure the rule message is built from localized resource strings and names the
            ' missing code.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CDD"), pCddCode)
            Return False
        End If

    End Function
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' The read-only list is unlocked only for loading, with change events suppressed, and then
        ' relocked.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                Dim script As XElement = <Script></Script>
                ' Here the entity code is sent as a parameter, unlike the interview queries, which
                ' embed it in the SQL text.
                script.Add("SELECT * FROM velvatix_HR_CDD WHERE DTB=@DTB")
                cm.CommandText = script.Value.Trim
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Dim myInfo = CDDInfo.GetCDDInfo(dr)
                        ' Rows the current user cannot access are skipped. Every cache consumer,
                        ' including ContainsCode, therefore treats those codes as nonexistent.
                        If DAG.CanAccess(myInfo.Dag) Then
                            Me.Add(myInfo)
                        End If
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region " Queries "

    ''' <summary>
    ''' Code index built from the cached list; Dictionary.Add throws if two loaded candidates share
    ''' a code.
    ''' </summary>
    Private Shared _cddDic As Dictionary(Of String, CDDInfo)
    Private Shared Function GetCDDDic() As Dictionary(Of String, CDDInfo)

        ' Reindexes when the index is missing or the entity changed; GetCDDInfoList itself resets
        ' _DTB during a reload.
        If _cddDic Is Nothing OrElse
            _DTB <> Context.velvatixContext.CurrentBECode Then
            Dim list = GetCDDInfoList()
            _cddDic = New Dictionary(Of String, CDDInfo)
            For Each value As CDDInfo In list
                _cddDic.Add(value.Code, value)
            Next
        End If
        Return _cddDic

    End Function

#End Region

#Region " IQueryWorkSheet "


    ''' <summary>
    ''' Maps the lock shortcuts locally and passes every other shortcut to the shared Action
    ''' mapping.
    ''' </summary>
    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        '
        ' DO NOT remove this CommandOf Override, it is necessary
        ' if you want to use BulkLock/BulkUnLock for this type
        '
        If shortcut = "L" Then Return ("Lock")
        If shortcut = "UL" Then Return ("UnLock")
        '
        Return velvatix.Helper.Action.CommandOf(shortcut)

    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "CDD"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "Candidate"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' The "|" entries sit between groups of command names.
        Return New String() {"Create", "Amend", "Delete", "|", "Interview", "Hired", "Reject", "|", "Document"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToClassSchemaName
    End Function

    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        ' Always returns 0 whatever the option.
        Return 0
    End Function

    ''' <summary>
    ''' Has no body, so calling it changes nothing.
    ''' </summary>
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

#End Region

End Class
End Namespace
