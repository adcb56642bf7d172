' Holds one staff requisition row, loading it by DTB and REQ_ID, and writing it back through a
' single stored procedure for both insert and update. Factory methods route through the CSLA
' DataPortal with a private Criteria carrying the integer ID, which reaches DataPortal_Create,
' _Fetch or _Delete. Insert first derives the next REQ_ID from the current maximum, then shares
' the parameter builder with update. Validation rules are assembled at construction from the
' ClassSchema field list rather than written per property. Saving and every server-side portal
' call clear the HRQInfoList cache so list views re-query after changes.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.Action
Imports velvatix.Helper.Enums
Imports System.Data.SqlClient
Imports velvatix.Helper.Context
Imports System.Security
Imports velvatix.BO.BusinessRules
Imports Csla.Validation
Imports velvatix.BO.HR

Namespace HR
''' <summary>
''' Editable CSLA business object for one staff recruitment request row in velvatix_HR_REQUISITION,
''' keyed by DTB plus REQ_ID. Dates and the quantity are exposed as text through Smart types. Every
''' string property turns Nothing into an empty string.
''' </summary>
<Serializable()> _
Partial Public Class HRQ
    Inherits BusinessBase(Of HRQ)
    Implements IGenPartObject
    Implements IComparable
    Implements IDocLink

    ''' <summary>
    ''' Partition key used in the WHERE clause of every fetch, insert-ID and delete statement; a
    ''' Nothing value is sent as an empty string.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' Kept as a String although the database column and Criteria use Int32, so reads and writes
    ''' rely on implicit conversion between the two.
    ''' </summary>
    Private _reqId As String
    Private _reqNo As String = String.Empty
    ''' <summary>
    ''' Date fields are stored in the table as integers and exposed as text; DBValue supplies the
    ''' value written back.
    ''' </summary>
    Private _reqDate As velvatix.Helper.SmartDate
    Private _dueDate As velvatix.Helper.SmartDate
    Private _wloId As String = String.Empty
    Private _wrkLocation As String = String.Empty
    ''' <summary>
    ''' Quantity also round-trips as text through the Smart type, read with GetInt32 and written via
    ''' DBValue.
    ''' </summary>
    Private _qty As SmartInt32
    Private _reqReason1 As String = String.Empty
    Private _reqReason2 As String = String.Empty
    Private _reqReason3 As String = String.Empty
    Private _reqReason4 As String = String.Empty
    Private _wrkTime As String = String.Empty
    Private _ageFrom As String = String.Empty
    Private _ageTo As String = String.Empty
    Private _gender As String = String.Empty
    Private _education As String = String.Empty
    Private _skill As String = String.Empty
    Private _experience As String = String.Empty
    Private _lang As String = String.Empty
    Private _it As String = String.Empty
    Private _extReq1 As String = String.Empty
    Private _extReq2 As String = String.Empty
    Private _extReq3 As String = String.Empty
    Private _extReq4 As String = String.Empty
    Private _submitBy As String = String.Empty
    Private _approvedBy As String = String.Empty
    Private _apprDate As velvatix.Helper.SmartDate
    ''' <summary>
    ''' Filled only by FetchObject; saves never send these, since the writer substitutes the current
    ''' user and today's date.
    ''' </summary>
    Private _updatedBy As String = String.Empty
    Private _updated As velvatix.Helper.SmartDate
    Private _userData As String = String.Empty


#Region " Business Properties and Methods "

    ''' <summary>
    ''' Marks ReqId as the key field for data-bound designers; it has no setter because the ID comes
    ''' from Criteria, the fetched row, or the insert step.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ReqId() As String
        Get
            Return _reqId
        End Get
    End Property

    Public Property ReqNo() As String
        Get
            Return _reqNo
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws instead of returning False when the user may not
            ' write this property, so no assignment happens without permission.
            CanWriteProperty("ReqNo", True)
            ' Nothing is turned into an empty string before comparing, so the field never holds
            ' Nothing and later Trim calls in AddInsertParameters cannot fail on it.
            If value Is Nothing Then value = String.Empty
            ' Only a real change assigns and calls PropertyHasChanged, which marks the object
            ' dirty and reruns rules; re-entering the same text leaves IsDirty untouched.
            If Not _reqNo.Equals(value) Then
                _reqNo = value
                PropertyHasChanged("ReqNo")
            End If
        End Set
    End Property

    Public Property ReqDate() As String
        Get
            Return _reqDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReqDate", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison goes through the Smart type's Equals against the incoming text, and
            ' the new value is stored through its Text property rather than replacing the
            ' structure.
            If Not _reqDate.Equals(value) Then
                _reqDate.Text = value
                PropertyHasChanged("ReqDate")
            End If
        End Set
    End Property

    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DueDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _dueDate.Equals(value) Then
                _dueDate.Text = value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property

    Public Property WloId() As String
        Get
            Return _wloId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WloId", True)
            If value Is Nothing Then value = String.Empty
            If Not _wloId.Equals(value) Then
                _wloId = value
                PropertyHasChanged("WloId")
            End If
        End Set
    End Property

    Public Property WrkLocation() As String
        Get
            Return _wrkLocation
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WrkLocation", True)
            If value Is Nothing Then value = String.Empty
            If Not _wrkLocation.Equals(value) Then
                _wrkLocation = value
                PropertyHasChanged("WrkLocation")
            End If
        End Set
    End Property

    Public Property Qty() As String
        Get
            Return _qty.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Qty", True)
            If value Is Nothing Then value = String.Empty
            ' Same Smart-type pattern as the dates: empty text is passed through to Text rather
            ' than rejected here, so any format check rests on the schema-driven rules.
            If Not _qty.Equals(value) Then
                _qty.Text = value
                PropertyHasChanged("Qty")
            End If
        End Set
    End Property

    Public Property ReqReason1() As String
        Get
            Return _reqReason1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReqReason1", True)
            If value Is Nothing Then value = String.Empty
            If Not _reqReason1.Equals(value) Then
                _reqReason1 = value
                PropertyHasChanged("ReqReason1")
            End If
        End Set
    End Property

    Public Property ReqReason2() As String
        Get
            Return _reqReason2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReqReason2", True)
            If value Is Nothing Then value = String.Empty
            If Not _reqReason2.Equals(value) Then
                _reqReason2 = value
                PropertyHasChanged("ReqReason2")
            End If
        End Set
    End Property

    Public Property ReqReason3() As String
        Get
            Return _reqReason3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReqReason3", True)
            If value Is Nothing Then value = String.Empty
            If Not _reqReason3.Equals(value) Then
                _reqReason3 = value
                PropertyHasChanged("ReqReason3")
            End If
        End Set
    End Property

    Public Property ReqReason4() As String
        Get
            Return _reqReason4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReqReason4", True)
            If value Is Nothing Then value = String.Empty
            If Not _reqReason4.Equals(value) Then
                _reqReason4 = value
                PropertyHasChanged("ReqReason4")
            End If
        End Set
    End Property

    Public Property WrkTime() As String
        Get
            Return _wrkTime
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WrkTime", True)
            If value Is Nothing Then value = String.Empty
            If Not _wrkTime.Equals(value) Then
                _wrkTime = value
                PropertyHasChanged("WrkTime")
            End If
        End Set
    End Property

    Public Property AgeFrom() As String
        Get
            Return _ageFrom
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AgeFrom", True)
            If value Is Nothing Then value = String.Empty
            If Not _ageFrom.Equals(value) Then
                _ageFrom = value
                PropertyHasChanged("AgeFrom")
            End If
        End Set
    End Property

    Public Property AgeTo() As String
        Get
            Return _ageTo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AgeTo", True)
            If value Is Nothing Then value = String.Empty
            If Not _ageTo.Equals(value) Then
                _ageTo = value
                PropertyHasChanged("AgeTo")
            End If
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return _gender
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Gender", True)
            If value Is Nothing Then value = String.Empty
            If Not _gender.Equals(value) Then
                _gender = value
                PropertyHasChanged("Gender")
            End If
        End Set
    End Property

    Public Property Education() As String
        Get
            Return _education
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Education", True)
            If value Is Nothing Then value = String.Empty
            If Not _education.Equals(value) Then
                _education = value
                PropertyHasChanged("Education")
            End If
        End Set
    End Property

    Public Property Skill() As String
        Get
            Return _skill
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Skill", True)
            If value Is Nothing Then value = String.Empty
            If Not _skill.Equals(value) Then
                _skill = value
                PropertyHasChanged("Skill")
            End If
        End Set
    End Property

    Public Property Experience() As String
        Get
            Return _experience
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Experience", True)
            If value Is Nothing Then value = String.Empty
            If Not _experience.Equals(value) Then
                _experience = value
                PropertyHasChanged("Experience")
            End If
        End Set
    End Property

    Public Property Lang() As String
        Get
            Return _lang
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lang", True)
            If value Is Nothing Then value = String.Empty
            If Not _lang.Equals(value) Then
                _lang = value
                PropertyHasChanged("Lang")
            End If
        End Set
    End Property

    Public Property It() As String
        Get
            Return _it
        End Get
        Set(ByVal value As String)
            CanWriteProperty("It", True)
            If value Is Nothing Then value = String.Empty
            If Not _it.Equals(value) Then
                _it = value
                PropertyHasChanged("It")
            End If
        End Set
    End Property

    Public Property ExtReq1() As String
        Get
            Return _extReq1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtReq1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extReq1.Equals(value) Then
                _extReq1 = value
                PropertyHasChanged("ExtReq1")
            End If
        End Set
    End Property

    Public Property ExtReq2() As String
        Get
            Return _extReq2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtReq2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extReq2.Equals(value) Then
                _extReq2 = value
                PropertyHasChanged("ExtReq2")
            End If
        End Set
    End Property

    Public Property ExtReq3() As String
        Get
            Return _extReq3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtReq3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extReq3.Equals(value) Then
                _extReq3 = value
                PropertyHasChanged("ExtReq3")
            End If
        End Set
    End Property

    Public Property ExtReq4() As String
        Get
            Return _extReq4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtReq4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extReq4.Equals(value) Then
                _extReq4 = value
                PropertyHasChanged("ExtReq4")
            End If
        End Set
    End Property

    Public Property SubmitBy() As String
        Get
            Return _submitBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SubmitBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _submitBy.Equals(value) Then
                _submitBy = value
                PropertyHasChanged("SubmitBy")
            End If
        End Set
    End Property

    Public Property ApprovedBy() As String
        Get
            Return _approvedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprovedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _approvedBy.Equals(value) Then
                _approvedBy = value
                PropertyHasChanged("ApprovedBy")
            End If
        End Set
    End Property

    Public Property ApprDate() As String
        Get
            Return _apprDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprDate", True)
            If value Is Nothing Then value = String.Empty
            ' CloneHRQ assigns this property with an empty string, so clones pass through this
            ' setter, its permission check and change tracking.
            If Not _apprDate.Equals(value) Then
                _apprDate.Text = value
                PropertyHasChanged("ApprDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Audit fields are read-only: their values come from the last fetch and are refreshed only by
    ''' fetching again after a save.
    ''' </summary>
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public Property UserData() As String
        Get
            Return _userData
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UserData", True)
            If value Is Nothing Then value = String.Empty
            If Not _userData.Equals(value) Then
                _userData = value
                PropertyHasChanged("UserData")
            End If
        End Set
    End Property


    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same REQ_ID text
    ''' are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _reqId
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument is turned to text, trimmed and passed through ToInteger, and that result is
        ' held as a String for the comparison.
        Dim lsObjID = IDObject.ToString
        Dim lsReqID As String = lsObjID.Trim.ToInteger
        ' Both sides are compared as strings after trimming, returning -1, 1 or 0; the sign
        ' follows string ordering of the two ID texts.
        If _reqId.Trim < lsReqID Then
            CompareTo = -1
        ElseIf _reqId.Trim > lsReqID Then
            CompareTo = 1
        Else
            CompareTo = 0
        End If
    End Function

#End Region ' Business Properties and Methods

#Region " Masterfile Validation Rules"

    ''' <summary>
    ''' Empty hook kept for rules shared by editable and read-only property cases; AddBusinessRules
    ''' calls it first.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' to add common rules that could be used in both read/write 
        ' or read only property case (like necessary for getting error msg
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' One pass over the schema field list builds every rule, so adding a field to the schema
        ' with Required, a regex or a lookup mapping changes validation without touching this
        ' class.
        For Each fld In ClassSchema(Of HRQ)._fieldList
            If fld.Required Then
                ' Priority 0: required check runs first, so a blank field reports "required"
                ' before pattern or lookup rules are considered.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _
                    fld.FieldName, 0)
            End If
            ' Priority 1 pattern match is added only when the schema supplies a non-empty regex;
            ' an empty pattern adds no rule.
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs( _
                    fld.FieldName, fld.RegexPattern), 1)
            End If

            ' Fields with a CATMAPInfoList code mapping also get a lookup rule at priority 2,
            ' checked against LKUInfoList live codes after the required and pattern rules.
            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            End If
        Next
        ' Base rules are added after the schema rules, keeping any rules it defines in addition to
        ' these.
        MyBase.AddBusinessRules()
    End Sub

#End Region


#Region " Factory Methods "

    ''' <summary>
    ''' Constructs directly without DataPortal.Create, so no ID is assigned and DataPortal_Create's
    ''' initial rule check is skipped.
    ''' </summary>
    Public Shared Function BlankHRQ() As HRQ
        Return New HRQ()
    End Function

    Public Shared Function NewHRQ(ByVal pReqId As Integer) As HRQ
        ' The database is queried for an existing row before creating, and a duplicate is reported
        ' as a SecurityException built from the NOACCESS and HRQ resource strings.
        If KeyDuplicated(pReqId) Then
            Throw New SecurityException( _
                String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("HRQ")))
        Else
            ' Create runs locally via DataPortal_Create, which stores the ID and checks rules
            ' immediately so the new object shows its broken rules at once.
            Return DataPortal.Create(Of HRQ)(New Criteria(pReqId))
        End If
    End Function

    Public Shared Function NewBO(ByVal ID As String) As HRQ
        ' The trimmed text is converted implicitly to Integer for NewHRQ; non-numeric text fails
        ' that conversion with an exception before any database call.
        Dim lsID As String = ID.Trim
        Return NewHRQ(lsID)
    End Function


    ''' <summary>
    ''' Fetch returns an object even when no row matches; see DataPortal_Fetch for what such an
    ''' object contains.
    ''' </summary>
    Public Shared Function GetHRQ(ByVal pReqId As Integer) As HRQ
        Return DataPortal.Fetch(Of HRQ)(New Criteria(pReqId))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As HRQ
        Dim lsID As String = ID.Trim
        Return GetHRQ(lsID)
    End Function

    Public Shared Sub DeleteHRQ(ByVal pReqId As Integer)
        DataPortal.Delete(New Criteria(pReqId))
    End Sub

    ''' <summary>
    ''' Overrides Save to fail early with resource-based messages: first when nothing changed, then
    ''' when rules are broken or the object is otherwise not savable.
    ''' </summary>
    Public Overrides Function Save() As HRQ
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New Validation.ValidationException( _
                String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("HRQ")))
        End If
        ' ApplyEdit commits any open BeginEdit level so the values being saved are the edited
        ' ones.
        Me.ApplyEdit()

        ' Cache is cleared on the calling side before the save goes through the data portal; the
        ' server side clears again in DataPortal_OnDataPortalInvokeComplete.
        HRQInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    Public Function CloneHRQ(ByVal ID As String) As HRQ
        Dim lObject As HRQ
        ' Clone gives a full copy; the following steps reset the ID to 0 and clear approval so the
        ' copy starts as an unapproved record.
        lObject = MyBase.Clone
        Dim lsID = "0"
        lObject._reqId = lsID.ToInteger
        lObject._approvedBy = String.Empty
        lObject.ApprDate = String.Empty
        ' MarkNew makes the next Save take the insert path, where DataPortal_Insert replaces the 0
        ' ID with MAX(REQ_ID)+1.
        lObject.MarkNew()
        lObject.ApplyEdit()
        Return lObject
    End Function

#End Region ' Factory Methods

#Region " Data Access & Data Persistence "

    ''' <summary>
    ''' Serializable so the criteria can travel across the data portal; it only carries the integer
    ''' REQ_ID, while DTB comes from the object's field.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _reqId As Integer
        Public Sub New(ByVal pReqId As Integer)
            Me._reqId = pReqId
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it sets the ID and checks rules without
    ''' touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _reqId = criteria._reqId
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_HR_REQUISITION WHERE DTB=@DTB AND REQ_ID=@REQ_ID"
                ' If() with a second argument sends an empty string when _DTB is Nothing, so the
                ' parameter is never null.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@REQ_ID", criteria._reqId)

                Using dr As SafeDataReader = New SafeDataReader(cm.ExecuteReader)
                    ' Only the first row is read; because DTB plus REQ_ID select a single record,
                    ' at most one row is expected.
                    If dr.Read Then
                        FetchObject(dr)
                    End If
                    ' MarkOld runs whether or not a row was read, so a missing ID yields an object
                    ' with default fields that a later Save would send through DataPortal_Update.
                    MarkOld()
                End Using
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' The integer ID is stored into the String field by implicit conversion, e.g. 42 becomes
        ' "42".
        _reqId = dr.GetInt32("REQ_ID")
        _reqNo = dr.GetString("REQ_NO").TrimEnd()
        ' Dates and quantity are read as integers and assigned to the Smart types' Text, so their
        ' text form comes from that integer.
        _reqDate.Text = dr.GetInt32("REQ_DATE")
        _dueDate.Text = dr.GetInt32("DUE_DATE")
        _wloId = dr.GetString("WLO_ID").TrimEnd()
        _wrkLocation = dr.GetString("WRK_LOCATION").TrimEnd()
        _qty.Text = dr.GetInt32("QTY")
        _reqReason1 = dr.GetString("REQ_REASON1").TrimEnd()
        _reqReason2 = dr.GetString("REQ_REASON2").TrimEnd()
        _reqReason3 = dr.GetString("REQ_REASON3").TrimEnd()
        _reqReason4 = dr.GetString("REQ_REASON4").TrimEnd()
        _wrkTime = dr.GetString("WRK_TIME").TrimEnd()
        ' Age bounds are trimmed on both sides while the other text columns only lose trailing
        ' padding.
        _ageFrom = dr.GetString("AGE_FROM").Trim()
        _ageTo = dr.GetString("AGE_TO").Trim()
        _gender = dr.GetString("GENDER").TrimEnd()
        _education = dr.GetString("EDUCATION").TrimEnd()
        _skill = dr.GetString("SKILL").TrimEnd()
        _experience = dr.GetString("EXPERIENCE").TrimEnd()
        _lang = dr.GetString("LANG").TrimEnd()
        _it = dr.GetString("IT").TrimEnd()
        _extReq1 = dr.GetString("EXT_REQ1").TrimEnd()
        _extReq2 = dr.GetString("EXT_REQ2").TrimEnd()
        _extReq3 = dr.GetString("EXT_REQ3").TrimEnd()
        _extReq4 = dr.GetString("EXT_REQ4").TrimEnd()
        _submitBy = dr.GetString("SUBMIT_BY").TrimEnd()
        _approvedBy = dr.GetString("APPROVED_BY").TrimEnd()
        _apprDate.Text = dr.GetInt32("APPR_DATE")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd()
        ' Audit values are loaded here and nowhere else in the class, which is why the read-only
        ' properties reflect the last fetch.
        _updated.Text = dr.GetInt32("UPDATED")
        _userData = dr.GetString("USER_DATA").TrimEnd()
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                With cm
                    .CommandType = CommandType.Text
                    ' New IDs are one more than the highest REQ_ID within this DTB, so numbering
                    ' is per partition.
                    .CommandText = "SELECT MAX(REQ_ID) FROM velvatix_HR_REQUISITION WHERE DTB=@DTB"
                    .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    ' DNz is given 0 as the fallback for the scalar result; a maximum of 41 yields
                    ' 42 on the next line.
                    Dim liNextID As String = DNz(cm.ExecuteScalar, 0)
                    _reqId = liNextID + 1
                End With
            End Using
            ' Second command on the same ConnectionManager, run after the ID has been assigned so
            ' AddInsertParameters sends the new REQ_ID.
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_HRQ_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the full parameter list shared by insert and update; text is trimmed on both ends
    ''' before sending.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        ' The String ID is trimmed and passed through ToInteger so the parameter matches the
        ' integer column.
        cm.Parameters.AddWithValue("@REQ_ID", _reqId.Trim.ToInteger)
        cm.Parameters.AddWithValue("@REQ_NO", _reqNo.Trim)
        cm.Parameters.AddWithValue("@REQ_DATE", _reqDate.DBValue)
        cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
        cm.Parameters.AddWithValue("@WLO_ID", _wloId.Trim)
        cm.Parameters.AddWithValue("@WRK_LOCATION", _wrkLocation.Trim)
        cm.Parameters.AddWithValue("@QTY", _qty.DBValue)
        cm.Parameters.AddWithValue("@REQ_REASON1", _reqReason1.Trim)
        cm.Parameters.AddWithValue("@REQ_REASON2", _reqReason2.Trim)
        cm.Parameters.AddWithValue("@REQ_REASON3", _reqReason3.Trim)
        cm.Parameters.AddWithValue("@REQ_REASON4", _reqReason4.Trim)
        cm.Parameters.AddWithValue("@WRK_TIME", _wrkTime.Trim)
        cm.Parameters.AddWithValue("@AGE_FROM", _ageFrom.Trim)
        cm.Parameters.AddWithValue("@AGE_TO", _ageTo.Trim)
        cm.Parameters.AddWithValue("@GENDER", _gender.Trim)
        cm.Parameters.AddWithValue("@EDUCATION", _education.Trim)
        cm.Parameters.AddWithValue("@SKILL", _skill.Trim)
        cm.Parameters.AddWithValue("@EXPERIENCE", _experience.Trim)
        cm.Parameters.AddWithValue("@LANG", _lang.Trim)
        cm.Parameters.AddWithValue("@IT", _it.Trim)
        cm.Parameters.AddWithValue("@EXT_REQ1", _extReq1.Trim)
        cm.Parameters.AddWithValue("@EXT_REQ2", _extReq2.Trim)
        cm.Parameters.AddWithValue("@EXT_REQ3", _extReq3.Trim)
        cm.Parameters.AddWithValue("@EXT_REQ4", _extReq4.Trim)
        cm.Parameters.AddWithValue("@SUBMIT_BY", _submitBy.Trim)
        cm.Parameters.AddWithValue("@APPROVED_BY", _approvedBy.Trim)
        cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
        ' Audit columns are stamped from the current user code and today's date via ToSunDate
        ' instead of the loaded _updatedBy/_updated values.
        cm.Parameters.AddWithValue("@UPDATED_BY", CurrentUserCode())
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@USER_DATA", _userData.Trim)
    End Sub

    ''' <summary>
    ''' Update sends the same procedure and parameters as insert, but keeps the existing REQ_ID
    ''' instead of computing a new one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_HRQ_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Used by CSLA when a deleted-marked object is saved; the String ID is converted implicitly
    ''' for the integer Criteria.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_reqId))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                ' Removes the row matching DTB and REQ_ID; no matching row simply deletes nothing.
                cm.CommandText = "DELETE velvatix_HR_REQUISITION WHERE DTB=@DTB AND REQ_ID = @REQ_ID"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@REQ_ID", criteria._reqId)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after each data portal operation, including fetches, not only writes.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete( _
        ByVal e As Csla.DataPortalEventArgs)

        ' Only where the portal runs on the server is the cache cleared here, covering the server
        ' process in addition to the client-side clear in Save.
        If ApplicationContext.ExecutionLocation = _
            ApplicationContext.ExecutionLocations.Server Then
            HRQInfoList.InvalidateCache()
        End If
    End Sub

#End Region ' Data Access & Data Persistence

#Region " Other Methods "

    ''' <summary>
    ''' Answers from the HRQInfoList lookup, while KeyDuplicated queries the table directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pReqId As String) As Boolean

        Return HRQInfoList.ContainsCode(pReqId, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pReqId As String) As Boolean
        Dim lsSQL As String
        Dim liReqId As Integer
        ' TryParse leaves liReqId at 0 when the text is not an integer, so such input checks for
        ' REQ_ID 0.
        Integer.TryParse(pReqId, liReqId)
        ' DTB comes from CurrentBECode(), not from _DTB, with single quotes doubled before it is
        ' concatenated into the statement text.
        lsSQL = "SELECT COUNT(*) FROM velvatix_HR_REQUISITION WHERE DTB=" & _
        "'" & Replace(CurrentBECode(), "'", "''") & "'" & _
        " " & "AND REQ_ID=" & liReqId

        ' A count above zero means a row with this ID already exists in the current partition.
        Return SQLCommander.GetScalarInteger(lsSQL, "") > 0
    End Function

#End Region ' Other Methods

#Region "Interface Implementation"

    ''' <summary>
    ''' Interface entry for generic screens; it returns the copy produced by CloneHRQ, which is new,
    ''' ID 0 and unapproved.
    ''' </summary>
    Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneHRQ(newId)
    End Function

    ''' <summary>
    ''' Delegates to GetBO, so the ID text is trimmed and converted before fetching.
    ''' </summary>
    Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO

        Return GetBO(id)
    End Function

    Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    ''' <summary>
    ''' Full type name; myName below returns it passed through Leaf.
    ''' </summary>
    Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(HRQ).ToString
    End Function

    Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(HRQ).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies the list that generic screens query, taken from HRQInfoList.GetHRQInfoList.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return HRQInfoList.GetHRQInfoList
    End Function

    ''' <summary>
    ''' Reference text for document links: the Leaf of the type name, a '#', then ReqNo.
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _reqNo)
    End Function

    ''' <summary>
    ''' Transaction type is the same Leaf text of the type name used as the prefix in
    ''' Get_DOL_Reference.
    ''' </summary>
    Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return String.Format(Me.GetType.ToString.Leaf)
    End Function
#End Region

End Class
End Namespace
