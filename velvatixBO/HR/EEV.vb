Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace HR
''' <summary>
''' Editable employee event (velvatix_HR_EVENT), keyed by DTB and LINE_NO. Its event type (EVT)
''' names the values EvValue0..30, dates EvDate1..15, descriptions EvDesc1..9 and analysis codes
''' NcEv0..9. The line number comes from an identity column when the table has one
''' (CheckTableIsIdentity), otherwise one above the highest of the entity.
''' </summary>
<Serializable()> _
Public Class EEV
    Inherits TextFieldsBase(Of EEV)
    Implements IComparable

    ''' <summary>
    ''' The business entity is captured when the object is constructed. Every fetch, update, delete
    ''' and lock statement of this instance uses it, even if the context's entity changes later.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Set from the criteria on create and from the row on fetch. On insert it is replaced by the
    ''' computed or identity value.
    ''' </summary>
    Private _lineNo As Integer
    Private _eventType As String = String.Empty
    Private _eventDate As New SmartDate
    Private _emplCode As String = String.Empty
    Private _docNo As String = String.Empty
    Private _issuedDate As New SmartDate
    Private _effectiveDate As New SmartDate
    Private _wrkLocation As String = String.Empty
    Private _assetCode As String = String.Empty
    Private _accntCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _notes As String = String.Empty
    ''' <summary>
    ''' 31 slots, indexes 0 to 30, which back EvValue0..EvValue30 and the columns
    ''' EV_VALUE0..EV_VALUE30.
    ''' </summary>
    Private _evValue(30) As SmartFloat
    ''' <summary>
    ''' 16 slots, of which index 0 is never used. Indexes 1 to 15 back EvDate1..EvDate15.
    ''' </summary>
    Private _evDate(15) As SmartDate
    ''' <summary>
    ''' Ten empty strings, indexes 0 to 9, for NcEv0..NcEv9.
    ''' </summary>
    Private _ncEv() As String = Enumerable.Repeat(String.Empty, 10).ToArray
    ''' <summary>
    ''' Ten slots, of which index 0 is never used. Indexes 1 to 9 back EvDesc1..EvDesc9.
    ''' </summary>
    Private _evDesc() As String = Enumerable.Repeat(String.Empty, 10).ToArray
    ''' <summary>
    ''' Becomes "Y" through LockMe or when a locked row is loaded. Save refuses while it matches
    ''' "Y".
    ''' </summary>
    Private _locked As String = String.Empty
    Private _lockedBy As String = String.Empty
    Private _updated As New SmartDate
    Private _updatedBy As String = String.Empty

    ''' <summary>
    ''' Shared by every instance and never reset. After CheckTableIsIdentity finds an identity
    ''' column, DataPortal_Insert leaves line numbering to the table.
    ''' </summary>
    Private Shared _isIdentity As Boolean
    ''' <summary>
    ''' Serializes the max-plus-one numbering and the insert inside this process only.
    ''' </summary>
    Private Shared ReadOnly _lockObj As New Object

#Region " Properties "

    ''' <summary>
    ''' The property name is built from the index, e.g. idx 7 gives "EvValue7", so rule and change
    ''' notices reach the matching EvValue property. With True, CanWriteProperty raises when writing
    ''' is not allowed. A write of the same value is ignored and leaves the object's dirty state
    ''' alone.
    ''' </summary>
    Private Sub SetValue(ByVal idx As Integer, ByVal value As Decimal)
        CanWriteProperty("EvValue" & idx, True)
        If _evValue(idx).Float <> value Then
            _evValue(idx).Float = value
            PropertyHasChanged("EvValue" & idx)
        End If
    End Sub

    ''' <summary>
    ''' Marks LineNo as the key and identity field for data-binding designers. It has no setter
    ''' because only the factories, the fetch and the insert assign it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property
    Public Property EventType() As String
        Get
            Return _eventType
        End Get
        Set(ByVal value As String)
            SetText(_eventType, value, "EventType")
        End Set
    End Property
    Public Property EventDate() As String
        Get
            ' Dates are exposed and set as text through SmartDate, and SetDate handles the
            ' conversion.
            Return _eventDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_eventDate, value, "EventDate")
        End Set
    End Property
    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal value As String)
            SetText(_emplCode, value, "EmplCode")
        End Set
    End Property
    Public Property DocNo() As String
        Get
            Return _docNo
        End Get
        Set(ByVal value As String)
            SetText(_docNo, value, "DocNo")
        End Set
    End Property
    Public Property IssuedDate() As String
        Get
            Return _issuedDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_issuedDate, value, "IssuedDate")
        End Set
    End Property
    Public Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_effectiveDate, value, "EffectiveDate")
        End Set
    End Property
    Public Property WrkLocation() As String
        Get
            Return _wrkLocation
        End Get
        Set(ByVal value As String)
            SetText(_wrkLocation, value, "WrkLocation")
        End Set
    End Property
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            SetText(_assetCode, value, "AssetCode")
        End Set
    End Property
    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            SetText(_accntCode, value, "AccntCode")
        End Set
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            SetText(_descriptn, value, "Descriptn")
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            SetText(_notes, value, "Notes")
        End Set
    End Property
    Public Property EvValue0() As Decimal
        Get
            Return _evValue(0).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(0, value)
        End Set
    End Property
    Public Property EvValue1() As Decimal
        Get
            Return _evValue(1).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(1, value)
        End Set
    End Property
    Public Property EvValue2() As Decimal
        Get
            Return _evValue(2).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(2, value)
        End Set
    End Property
    Public Property EvValue3() As Decimal
        Get
            Return _evValue(3).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(3, value)
        End Set
    End Property
    Public Property EvValue4() As Decimal
        Get
            Return _evValue(4).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(4, value)
        End Set
    End Property
    Public Property EvValue5() As Decimal
        Get
            Return _evValue(5).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(5, value)
        End Set
    End Property
    Public Property EvValue6() As Decimal
        Get
            Return _evValue(6).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(6, value)
        End Set
    End Property
    Public Property EvValue7() As Decimal
        Get
            Return _evValue(7).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(7, value)
        End Set
    End Property
    Public Property EvValue8() As Decimal
        Get
            Return _evValue(8).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(8, value)
        End Set
    End Property
    Public Property EvValue9() As Decimal
        Get
            Return _evValue(9).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(9, value)
        End Set
    End Property
    Public Property EvValue10() As Decimal
        Get
            Return _evValue(10).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(10, value)
        End Set
    End Property
    Public Property EvValue11() As Decimal
        Get
            Return _evValue(11).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(11, value)
        End Set
    End Property
    Public Property EvValue12() As Decimal
        Get
            Return _evValue(12).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(12, value)
        End Set
    End Property
    Public Property EvValue13() As Decimal
        Get
            Return _evValue(13).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(13, value)
        End Set
    End Property
    Public Property EvValue14() As Decimal
        Get
            Return _evValue(14).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(14, value)
        End Set
    End Property
    Public Property EvValue15() As Decimal
        Get
            Return _evValue(15).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(15, value)
        End Set
    End Property
    Public Property EvValue16() As Decimal
        Get
            Return _evValue(16).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(16, value)
        End Set
    End Property
    Public Property EvValue17() As Decimal
        Get
            Return _evValue(17).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(17, value)
        End Set
    End Property
    Public Property EvValue18() As Decimal
        Get
            Return _evValue(18).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(18, value)
        End Set
    End Property
    Public Property EvValue19() As Decimal
        Get
            Return _evValue(19).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(19, value)
        End Set
    End Property
    Public Property EvValue20() As Decimal
        Get
            Return _evValue(20).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(20, value)
        End Set
    End Property
    Public Property EvValue21() As Decimal
        Get
            Return _evValue(21).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(21, value)
        End Set
    End Property
    Public Property EvValue22() As Decimal
        Get
            Return _evValue(22).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(22, value)
        End Set
    End Property
    Public Property EvValue23() As Decimal
        Get
            Return _evValue(23).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(23, value)
        End Set
    End Property
    Public Property EvValue24() As Decimal
        Get
            Return _evValue(24).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(24, value)
        End Set
    End Property
    Public Property EvValue25() As Decimal
        Get
            Return _evValue(25).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(25, value)
        End Set
    End Property
    Public Property EvValue26() As Decimal
        Get
            Return _evValue(26).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(26, value)
        End Set
    End Property
    Public Property EvValue27() As Decimal
        Get
            Return _evValue(27).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(27, value)
        End Set
    End Property
    Public Property EvValue28() As Decimal
        Get
            Return _evValue(28).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(28, value)
        End Set
    End Property
    Public Property EvValue29() As Decimal
        Get
            Return _evValue(29).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(29, value)
        End Set
    End Property
    Public Property EvValue30() As Decimal
        Get
            Return _evValue(30).Float
        End Get
        Set(ByVal value As Decimal)
            SetValue(30, value)
        End Set
    End Property
    Public Property EvDate1() As String
        Get
            Return _evDate(1).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(1), value, "EvDate1")
        End Set
    End Property
    Public Property EvDate2() As String
        Get
            Return _evDate(2).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(2), value, "EvDate2")
        End Set
    End Property
    Public Property EvDate3() As String
        Get
            Return _evDate(3).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(3), value, "EvDate3")
        End Set
    End Property
    Public Property EvDate4() As String
        Get
            Return _evDate(4).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(4), value, "EvDate4")
        End Set
    End Property
    Public Property EvDate5() As String
        Get
            Return _evDate(5).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(5), value, "EvDate5")
        End Set
    End Property
    Public Property EvDate6() As String
        Get
            Return _evDate(6).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(6), value, "EvDate6")
        End Set
    End Property
    Public Property EvDate7() As String
        Get
            Return _evDate(7).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(7), value, "EvDate7")
        End Set
    End Property
    Public Property EvDate8() As String
        Get
            Return _evDate(8).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(8), value, "EvDate8")
        End Set
    End Property
    Public Property EvDate9() As String
        Get
            Return _evDate(9).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(9), value, "EvDate9")
        End Set
    End Property
    Public Property EvDate10() As String
        Get
            Return _evDate(10).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(10), value, "EvDate10")
        End Set
    End Property
    Public Property EvDate11() As String
        Get
            Return _evDate(11).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(11), value, "EvDate11")
        End Set
    End Property
    Public Property EvDate12() As String
        Get
            Return _evDate(12).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(12), value, "EvDate12")
        End Set
    End Property
    Public Property EvDate13() As String
        Get
            Return _evDate(13).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(13), value, "EvDate13")
        End Set
    End Property
    Public Property EvDate14() As String
        Get
            Return _evDate(14).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(14), value, "EvDate14")
        End Set
    End Property
    Public Property EvDate15() As String
        Get
            Return _evDate(15).Text
        End Get
        Set(ByVal value As String)
            SetDate(_evDate(15), value, "EvDate15")
        End Set
    End Property
    Public Property NcEv0() As String
        Get
            Return _ncEv(0)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(0), value, "NcEv0")
        End Set
    End Property
    Public Property NcEv1() As String
        Get
            Return _ncEv(1)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(1), value, "NcEv1")
        End Set
    End Property
    Public Property NcEv2() As String
        Get
            Return _ncEv(2)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(2), value, "NcEv2")
        End Set
    End Property
    Public Property NcEv3() As String
        Get
            Return _ncEv(3)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(3), value, "NcEv3")
        End Set
    End Property
    Public Property NcEv4() As String
        Get
            Return _ncEv(4)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(4), value, "NcEv4")
        End Set
    End Property
    Public Property NcEv5() As String
        Get
            Return _ncEv(5)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(5), value, "NcEv5")
        End Set
    End Property
    Public Property NcEv6() As String
        Get
            Return _ncEv(6)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(6), value, "NcEv6")
        End Set
    End Property
    Public Property NcEv7() As String
        Get
            Return _ncEv(7)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(7), value, "NcEv7")
        End Set
    End Property
    Public Property NcEv8() As String
        Get
            Return _ncEv(8)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(8), value, "NcEv8")
        End Set
    End Property
    Public Property NcEv9() As String
        Get
            Return _ncEv(9)
        End Get
        Set(ByVal value As String)
            SetText(_ncEv(9), value, "NcEv9")
        End Set
    End Property
    Public Property EvDesc1() As String
        Get
            Return _evDesc(1)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(1), value, "EvDesc1")
        End Set
    End Property
    Public Property EvDesc2() As String
        Get
            Return _evDesc(2)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(2), value, "EvDesc2")
        End Set
    End Property
    Public Property EvDesc3() As String
        Get
            Return _evDesc(3)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(3), value, "EvDesc3")
        End Set
    End Property
    Public Property EvDesc4() As String
        Get
            Return _evDesc(4)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(4), value, "EvDesc4")
        End Set
    End Property
    Public Property EvDesc5() As String
        Get
            Return _evDesc(5)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(5), value, "EvDesc5")
        End Set
    End Property
    Public Property EvDesc6() As String
        Get
            Return _evDesc(6)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(6), value, "EvDesc6")
        End Set
    End Property
    Public Property EvDesc7() As String
        Get
            Return _evDesc(7)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(7), value, "EvDesc7")
        End Set
    End Property
    Public Property EvDesc8() As String
        Get
            Return _evDesc(8)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(8), value, "EvDesc8")
        End Set
    End Property
    Public Property EvDesc9() As String
        Get
            Return _evDesc(9)
        End Get
        Set(ByVal value As String)
            SetText(_evDesc(9), value, "EvDesc9")
        End Set
    End Property
    Public ReadOnly Property Locked() As String
        Get
            Return _locked
        End Get
    End Property
    Public ReadOnly Property LockedBy() As String
        Get
            Return _lockedBy
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' The identity is the line number alone. DTB is fixed per instance and is not part of it.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument is turned into its trimmed string and converted with ToInteger, so both a
        ' number and text such as " 12" compare against the line number.
        Return _lineNo.CompareTo(IDObject.ToString.Trim.ToInteger)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Employee and event-type codes are checked against EMPInfoList.ContainsLiveCode and
    ''' EVTInfoList.ContainsCode at priority 1.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsLiveCode, "EmplCode", 1)
        ValidationRules.AddRule(AddressOf EVTInfoList.ContainsCode, "EventType", 1)
        ' Adds a required-text rule at priority 0 and a regex rule at priority 1 for each schema
        ' field flagged for them. CSLA evaluates lower priorities first.
        For Each fld As ClassField In ClassSchema(Of EEV)._fieldList
            If fld.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, fld.FieldName, 0)
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
        Next
        ' Base-class rules are added after this class's own rules.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept private so objects come only from the factories through the DataPortal.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function NewEEV(ByVal pLineNo As Integer) As EEV
        ' Goes through DataPortal_Create, which only records the line number and checks rules.
        ' Nothing is read from the table.
        Return DataPortal.Create(Of EEV)(New Criteria(pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As EEV
        ' A null ID is treated as an empty string. Nz then applies 0 as its fallback, and the
        ' result is turned into an Integer.
        Return NewEEV(Nz(If(ID, String.Empty).Trim, 0).ToInteger)
    End Function

    Public Shared Function GetEEV(ByVal pLineNo As Integer) As EEV
        Return DataPortal.Fetch(Of EEV)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As EEV
        ' The ID is trimmed and converted with ToInteger before the fetch. The row is looked up in
        ' the current context's entity.
        Return GetEEV(ID.Trim.ToInteger)
    End Function

    Public Shared Sub DeleteEEV(ByVal pLineNo As Integer)
        ' Deletes by line number in the entity of the new instance the portal builds. The event
        ' list cache is then dropped so it reloads.
        DataPortal.Delete(New Criteria(pLineNo))
        EEVInfoList.InvalidateCache()
    End Sub

    ''' <summary>A locked (released) event is refused; unchanged or invalid ones raise as usual.</summary>
    Public Overrides Function Save() As EEV
        ' The lock check runs first, so a released event is refused even when it has valid
        ' changes.
        If _locked.MatchesRegExp("Y", True) Then ExceptionThower.BusinessRuleStop("This event has been released, no further editing")
        ' A clean object raises NOTDIRTY. An object with broken rules raises INVALID, formatted
        ' with the EEV resource text.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EEV")))
        ' ApplyEdit commits any pending edit level before saving. The list cache is cleared before
        ' the save, so it reloads on next use even if the save then fails.
        ApplyEdit()
        EEVInfoList.InvalidateCache()
        ' As usual in CSLA, the saved object is returned, and callers should keep that instance.
        Return MyBase.Save()
    End Function

    ''' <summary>Releases the event: it is marked locked by the current user, at once in the table.</summary>
    Public Function LockMe() As Boolean
        ' A new object has no row yet, so there is nothing to lock.
        If IsNew Then Return False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' Writes straight to the table, apart from Save. UPDATED and UPDATED_BY are not
                ' touched, and the object's dirty state does not change.
                cm.CommandText = "UPDATE velvatix_HR_EVENT SET LOCKED='Y', LOCKED_BY=@LOCKED_BY WHERE DTB=@DTB AND LINE_NO=@LINE_NO"
                cm.Parameters.AddWithValue("@LOCKED_BY", velvatixContext.CurrentUserCode)
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
                ' When no row matches, for example after someone else deleted it, False is
                ' returned and the in-memory lock fields keep their old values.
                If cm.ExecuteNonQuery() = 0 Then Return False
            End Using
        End Using
        ' Mirrors the new table state in memory, so a later Save on this instance is refused.
        _locked = "Y"
        _lockedBy = velvatixContext.CurrentUserCode
        EEVInfoList.InvalidateCache()
        Return True
    End Function

    ''' <summary>
    ''' Checks the line number in the context's current entity, not in an instance's captured _DTB.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "SELECT COUNT(*) FROM velvatix_HR_EVENT WHERE DTB=@DTB AND LINE_NO=@LINE_NO"
                cm.Parameters.AddWithValue("@DTB", velvatixContext.CurrentBECode)
                cm.Parameters.AddWithValue("@LINE_NO", pLineNo)
                Return CInt(cm.ExecuteScalar) > 0
            End Using
        End Using
    End Function

    ''' <summary>True when an event of one of the types already carries one of the document numbers.</summary>
    Public Shared Function DocNo_Exists(ByVal eventTypes As String(), ByVal docNos As List(Of String)) As Boolean
        ' A null or empty type list or document list answers False without touching the database.
        If eventTypes Is Nothing OrElse eventTypes.Length = 0 OrElse docNos Is Nothing OrElse docNos.Count = 0 Then Return False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                Dim types As New List(Of String), nos As New List(Of String)
                ' Each value gets its own parameter. For types {"A","B"} and documents {"D1"} the
                ' text becomes EVENT_TYPE IN (@T0,@T1) AND DOC_NO IN (@N0), and no value is put
                ' into the SQL text itself. SQL Server limits how many parameters one command may
                ' carry.
                For i As Integer = 0 To eventTypes.Length - 1
                    types.Add("@T" & i)
                    cm.Parameters.AddWithValue("@T" & i, eventTypes(i))
                Next
                For i As Integer = 0 To docNos.Count - 1
                    nos.Add("@N" & i)
                    cm.Parameters.AddWithValue("@N" & i, docNos(i))
                Next
                ' Counts across every employee of the current entity. One row that matches any
                ' type together with any document number is enough.
                cm.CommandText = String.Format("SELECT COUNT(*) FROM velvatix_HR_EVENT WHERE DTB=@DTB AND EVENT_TYPE IN ({0}) AND DOC_NO IN ({1})", String.Join(",", types.ToArray), String.Join(",", nos.ToArray))
                cm.Parameters.AddWithValue("@DTB", velvatixContext.CurrentBECode)
                Return CInt(cm.ExecuteScalar) > 0
            End Using
        End Using
    End Function

    ''' <summary>Remembers once found that LINE_NO of velvatix_HR_EVENT is an identity column.</summary>
    Public Shared Sub CheckTableIsIdentity()
        ' Once the answer is true it is kept for the process. A false answer is queried again on
        ' every call.
        If _isIdentity Then Exit Sub
        ' OBJECTPROPERTY with TableHasIdentity returns 1 when the table has any identity column.
        If SQLCommander.GetScalarInteger("SELECT OBJECTPROPERTY(object_id('velvatix_HR_EVENT'), 'TableHasIdentity')", "") = 1 Then _isIdentity = True
    End Sub

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Carries only the line number. The business entity comes from the instance's _DTB.
        ''' </summary>
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, because it needs no database work.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ' Running the rules at once gives a new object its broken rules, such as empty required
        ' fields, so IsSavable stays false until they are filled.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' When no row matches, the fields keep their defaults, LineNo stays 0 and MarkOld is never
    ''' called. The object then stays new, and a later Save would insert it.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_HR_EVENT WHERE DTB=@DTB AND LINE_NO=@LINE_NO"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        _lineNo = dr.GetInt32("LINE_NO")
                        _eventType = dr.GetString("EVENT_TYPE").TrimEnd
                        ' Dates are stored as integer columns and handed to SmartDate through its
                        ' Text.
                        _eventDate.Text = dr.GetInt32("EVENT_DATE")
                        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
                        _docNo = dr.GetString("DOC_NO").TrimEnd
                        _issuedDate.Text = dr.GetInt32("ISSUED_DATE")
                        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
                        _wrkLocation = dr.GetString("WRK_LOCATION").TrimEnd
                        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
                        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
                        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
                        _notes = dr.GetString("NOTES").TrimEnd
                        ' These loops follow the column naming: EV_VALUE0..30, EV_DATE1..15,
                        ' NC_EV0..9 and EV_DESC1..9. The index ranges must match the array sizes
                        ' above.
                        For i As Integer = 0 To 30
                            _evValue(i).Float = dr.GetDecimal("EV_VALUE" & i)
                        Next
                        For i As Integer = 1 To 15
                            _evDate(i).Text = dr.GetInt32("EV_DATE" & i)
                        Next
                        For i As Integer = 0 To 9
                            _ncEv(i) = dr.GetString("NC_EV" & i).TrimEnd
                        Next
                        For i As Integer = 1 To 9
                            _evDesc(i) = dr.GetString("EV_DESC" & i).TrimEnd
                        Next
                        _locked = dr.GetString("LOCKED").TrimEnd
                        _lockedBy = dr.GetString("LOCKED_BY").TrimEnd
                        _updated.Text = dr.GetInt32("UPDATED")
                        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
                        ' Marks the object as existing and clean, so a later Save updates this row
                        ' instead of inserting.
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>The data columns and their values, in table order (key columns left out).</summary>
    Private Function DataColumns() As List(Of KeyValuePair(Of String, Object))
        ' Insert and Update share this list, so adding a column here writes it on both paths. DTB
        ' and LINE_NO are left out because each path adds them in its own way.
        Dim c As New List(Of KeyValuePair(Of String, Object))
        Dim add = Sub(name As String, value As Object) c.Add(New KeyValuePair(Of String, Object)(name, value))
        ' Text values are trimmed both ends before writing. Dates go out through DBValue.
        add("EVENT_TYPE", _eventType.Trim) : add("EVENT_DATE", _eventDate.DBValue) : add("EMPL_CODE", _emplCode.Trim)
        add("DOC_NO", _docNo.Trim) : add("ISSUED_DATE", _issuedDate.DBValue) : add("EFFECTIVE_DATE", _effectiveDate.DBValue)
        add("WRK_LOCATION", _wrkLocation.Trim) : add("ASSET_CODE", _assetCode.Trim) : add("ACCNT_CODE", _accntCode.Trim)
        add("DESCRIPTN", _descriptn.Trim) : add("NOTES", _notes.Trim)
        For i As Integer = 0 To 30
            add("EV_VALUE" & i, _evValue(i).Float)
        Next
        For i As Integer = 1 To 15
            add("EV_DATE" & i, _evDate(i).DBValue)
        Next
        For i As Integer = 0 To 9
            add("NC_EV" & i, _ncEv(i).Trim)
        Next
        For i As Integer = 1 To 9
            add("EV_DESC" & i, _evDesc(i).Trim)
        Next
        ' Lock fields are written back as held in memory, so an update keeps the loaded lock
        ' state.
        add("LOCKED", _locked) : add("LOCKED_BY", _lockedBy)
        ' Every insert and update stamps today's date and the current user, whatever was loaded.
        ' The in-memory Updated and UpdatedBy are not refreshed.
        add("UPDATED", Today.ToSunDate) : add("UPDATED_BY", velvatixContext.CurrentUserCode)
        Return c
    End Function

    Protected Overrides Sub DataPortal_Insert()
        ' Built outside the lock so that only the numbering and the insert run inside it.
        Dim cols As List(Of KeyValuePair(Of String, Object)) = DataColumns()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            ' Reading MAX and inserting are done under one lock, so two inserts from this process
            ' cannot take the same number. Other processes are not covered by it.
            SyncLock _lockObj
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    If Not _isIdentity Then
                        ' The next line number is one above the entity's highest, e.g. 41 gives
                        ' 42. An entity with no rows falls back to 0 and gets 1.
                        cm.CommandText = "SELECT MAX(LINE_NO) FROM velvatix_HR_EVENT WHERE DTB=@DTB"
                        cm.Parameters.AddWithValue("@DTB", _DTB)
                        _lineNo = CInt(DNz(cm.ExecuteScalar, 0)) + 1
                        ' Cleared so @DTB is not added twice when the loop below adds it again
                        ' from cols.
                        cm.Parameters.Clear()
                        ' LINE_NO is sent only when the table numbers nothing itself. An identity
                        ' column would reject an explicit value.
                        cols.Insert(0, New KeyValuePair(Of String, Object)("LINE_NO", _lineNo))
                    End If
                    ' DTB goes to the front, so the column list starts with DTB, then LINE_NO when
                    ' present, then the data columns.
                    cols.Insert(0, New KeyValuePair(Of String, Object)("DTB", _DTB))
                    ' Parameter names are "@" plus the column name, and the VALUES list is built
                    ' from the same names, so both stay in step.
                    For Each kv In cols
                        cm.Parameters.AddWithValue("@" & kv.Key, kv.Value)
                    Next
                    cm.CommandText = String.Format("INSERT INTO velvatix_HR_EVENT ({0}) VALUES ({1})", _
                        String.Join(", ", cols.Select(Function(kv) kv.Key).ToArray), String.Join(", ", cols.Select(Function(kv) "@" & kv.Key).ToArray))
                    If _isIdentity Then
                        ' The identity query is appended to the same batch, so SCOPE_IDENTITY
                        ' returns the value of this insert, which becomes the object's line
                        ' number.
                        cm.CommandText &= "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                        _lineNo = CInt(cm.ExecuteScalar)
                    Else
                        cm.ExecuteNonQuery()
                    End If
                End Using
            End SyncLock
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Every data column is rewritten each time, not only the changed ones, and UPDATED is
        ' stamped again.
        Dim cols As List(Of KeyValuePair(Of String, Object)) = DataColumns()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                For Each kv In cols
                    cm.Parameters.AddWithValue("@" & kv.Key, kv.Value)
                Next
                ' The key parameters come after the data parameters. Their names cannot collide,
                ' because DataColumns has no DTB or LINE_NO.
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
                cm.CommandText = String.Format("UPDATE velvatix_HR_EVENT SET {0} WHERE DTB=@DTB AND LINE_NO=@LINE_NO", _
                    String.Join(", ", cols.Select(Function(kv) kv.Key & "=@" & kv.Key).ToArray))
                ' The affected-row count is ignored, so updating a row that no longer exists
                ' raises nothing.
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes the row under this instance's own entity and line number, through the same path
        ' as DeleteEEV.
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "DELETE FROM velvatix_HR_EVENT WHERE DTB=@DTB AND LINE_NO=@LINE_NO"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
                ' Deleting a missing row raises nothing, because the affected-row count is not
                ' checked.
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
