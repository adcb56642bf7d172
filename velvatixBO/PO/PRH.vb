' Holds one purchase requisition header as an editable CSLA business object, together with its
' list of PRD detail lines. Loading goes through the data portal: one row is read from the header
' table named with the current business-entity code, and FetchObject copies its columns into
' fields. Save checks the header and every line, writes the header through an insert-or-update
' stored procedure, then saves each changed line under the header's key. Deleting removes the
' header row and all detail rows with that key. Import methods build unsaved headers from
' spreadsheet or DataTable data grouped by PrNo, and cached PRHInfoList data is invalidated
' whenever headers are written.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Numeric
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports System.Text
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA
Imports System.Linq


Namespace PO
<Serializable()> _
Partial Public Class PRH
    Inherits BusinessBase(Of PRH)
    Implements IGenPartObject
    Implements IComparable

#Region " Business Properties and Methods "

#Region " Properties and corresponding Fields "
    'Primary key
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Primary key. It has no setter, so it is only assigned directly by DataPortal_Create,
    ''' FetchObject, ClonePRH, ApplyPreset and UpdatePrNo, and none of these marks the object dirty.
    ''' The attribute marks it as a key that is not database-generated for data-bound designers.
    ''' </summary>
    Private _prNo As String = String.Empty
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PrNo() As String
        Get
            Return (_prNo)
        End Get
    End Property


    Private _reqType As String = String.Empty
    Public Property ReqType() As String
        Get
            Return (_reqType)
        End Get
        Set(ByVal value As String)
            ' Every setter follows this pattern: CanWriteProperty(True) throws when the current
            ' user may not write the calling property, Nothing becomes an empty string so the
            ' field is never null, and only a real change calls PropertyHasChanged, which marks
            ' the object dirty and reruns that property's rules.
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _reqType.Equals(value) Then
                _reqType = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The lookup runs again on each call, so the result follows the current ReqType code and
    ''' whatever PRTInfoList holds at that moment.
    ''' </summary>
    Public Function GetReqType() As PRTInfo
        Return PRTInfoList.GetPRTInfo(_reqType)
    End Function

    ''' <summary>
    ''' Date fields are kept as SmartDate and exposed as text. FetchObject fills them from integer
    ''' columns through CStr, and AddInsertParameters sends their DBValue.
    ''' </summary>
    Private _dateRequest As New velvatix.Helper.SmartDate
    Public Property DateRequest() As String
        Get
            Return _dateRequest.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _dateRequest.Equals(value) Then
                _dateRequest.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _dateRequired As New velvatix.Helper.SmartDate
    Public Property DateRequired() As String
        Get
            Return _dateRequired.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _dateRequired.Equals(value) Then
                _dateRequired.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _depCharged As String = String.Empty
    Public Property DepCharged() As String
        Get
            Return (_depCharged)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _depCharged.Equals(value) Then
                _depCharged = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _requestedBy As String = String.Empty
    Public Property RequestedBy() As String
        Get
            Return (_requestedBy)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _requestedBy.Equals(value) Then
                _requestedBy = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _requestedFor As String = String.Empty
    Public Property RequestedFor() As String
        Get
            Return (_requestedFor)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _requestedFor.Equals(value) Then
                _requestedFor = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _telephone As String = String.Empty
    Public Property Telephone() As String
        Get
            Return (_telephone)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _telephone.Equals(value) Then
                _telephone = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _deliverTo As String = String.Empty
    Public Property DeliverTo() As String
        Get
            Return (_deliverTo)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _deliverTo.Equals(value) Then
                _deliverTo = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ctrAwardNo As String = String.Empty
    Public Property CtrAwardNo() As String
        Get
            Return (_ctrAwardNo)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrAwardNo.Equals(value) Then
                _ctrAwardNo = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _accntCode As String = String.Empty
    Public Property AccntCode() As String
        Get
            Return (_accntCode)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _fund As String = String.Empty
    Public Property Fund() As String
        Get
            Return (_fund)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _fund.Equals(value) Then
                _fund = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _budgetCode As String = String.Empty
    Public Property BudgetCode() As String
        Get
            Return (_budgetCode)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _budgetCode.Equals(value) Then
                _budgetCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _afeNo As String = String.Empty
    Public Property AfeNo() As String
        Get
            Return (_afeNo)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _afeNo.Equals(value) Then
                _afeNo = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vendorCriteria1 As String = String.Empty
    Public Property VendorCriteria1() As String
        Get
            Return (_vendorCriteria1)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorCriteria1.Equals(value) Then
                _vendorCriteria1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vendorCriteria2 As String = String.Empty
    Public Property VendorCriteria2() As String
        Get
            Return (_vendorCriteria2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorCriteria2.Equals(value) Then
                _vendorCriteria2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vendorCriteria3 As String = String.Empty
    Public Property VendorCriteria3() As String
        Get
            Return (_vendorCriteria3)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorCriteria3.Equals(value) Then
                _vendorCriteria3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vendorCriteria4 As String = String.Empty
    Public Property VendorCriteria4() As String
        Get
            Return (_vendorCriteria4)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorCriteria4.Equals(value) Then
                _vendorCriteria4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vendorCriteria5 As String = String.Empty
    Public Property VendorCriteria5() As String
        Get
            Return (_vendorCriteria5)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorCriteria5.Equals(value) Then
                _vendorCriteria5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _reqDate1 As New velvatix.Helper.SmartDate
    Public Property ReqDate1() As String
        Get
            Return _reqDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _reqDate1.Equals(value) Then
                _reqDate1.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _reqDate2 As New velvatix.Helper.SmartDate
    Public Property ReqDate2() As String
        Get
            Return _reqDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _reqDate2.Equals(value) Then
                _reqDate2.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _reqDate3 As New velvatix.Helper.SmartDate
    Public Property ReqDate3() As String
        Get
            Return _reqDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _reqDate3.Equals(value) Then
                _reqDate3.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _reqDate4 As New velvatix.Helper.SmartDate
    Public Property ReqDate4() As String
        Get
            Return _reqDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _reqDate4.Equals(value) Then
                _reqDate4.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr0 As String = String.Empty
    Public Property NcPr0() As String
        Get
            Return (_ncPr0)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr0.Equals(value) Then
                _ncPr0 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr1 As String = String.Empty
    Public Property NcPr1() As String
        Get
            Return (_ncPr1)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr1.Equals(value) Then
                _ncPr1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr2 As String = String.Empty
    Public Property NcPr2() As String
        Get
            Return (_ncPr2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr2.Equals(value) Then
                _ncPr2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr3 As String = String.Empty
    Public Property NcPr3() As String
        Get
            Return (_ncPr3)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr3.Equals(value) Then
                _ncPr3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr4 As String = String.Empty
    Public Property NcPr4() As String
        Get
            Return (_ncPr4)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr4.Equals(value) Then
                _ncPr4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr5 As String = String.Empty
    Public Property NcPr5() As String
        Get
            Return (_ncPr5)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr5.Equals(value) Then
                _ncPr5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr6 As String = String.Empty
    Public Property NcPr6() As String
        Get
            Return (_ncPr6)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr6.Equals(value) Then
                _ncPr6 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr7 As String = String.Empty
    Public Property NcPr7() As String
        Get
            Return (_ncPr7)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr7.Equals(value) Then
                _ncPr7 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr8 As String = String.Empty
    Public Property NcPr8() As String
        Get
            Return (_ncPr8)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr8.Equals(value) Then
                _ncPr8 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _ncPr9 As String = String.Empty
    Public Property NcPr9() As String
        Get
            Return (_ncPr9)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr9.Equals(value) Then
                _ncPr9 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prStatus As String = String.Empty
    Public Property PrStatus() As String
        Get
            Return (_prStatus)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _prStatus.Equals(value) Then
                _prStatus = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _updated As New velvatix.Helper.SmartDate
    ''' <summary>
    ''' Read-only and filled only from the UPDATED column on fetch. Saving sends the current time
    ''' instead of this field, so the shown value changes only after the object is fetched again.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property

    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' Editable, but AddInsertParameters sends the current user code for UPDATED_BY rather than
    ''' this value, so an edit here is not stored.
    ''' </summary>
    Public Property UpdatedBy() As String
        Get
            Return (_updatedBy)
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged()
            End If
        End Set
    End Property

#End Region

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two PRH objects with the same PrNo count
    ''' as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return (_prNo)
    End Function

    ''' <summary>
    ''' Both sides are trimmed before comparing with Visual Basic's string operators. For example, a
    ''' PrNo of " PR001 " compared with "PR002" gives -1, and compared with "PR001" gives 0. The
    ''' argument is turned into text with ToString, so Nothing cannot be compared.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim objectVal As String = IDObject.ToString()
        Dim objectTrimmed As String = objectVal.Trim()
        If _prNo.Trim < objectTrimmed Then
            Return -1
        ElseIf _prNo.Trim > objectTrimmed Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The header's own rules are checked first, then each line's. Lines creates an empty list on
    ''' first read, so with no lines the header's rules alone decide.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If Not MyBase.IsValid Then Return False
            ' Now check the validity of children
            If Not Lines Is Nothing Then
                For Each item As PRD In Lines
                    If Not item.IsValid Then Return False
                Next
            End If
            Return True
        End Get
    End Property

    Public Function BrokenRulesMsg() As String
        If IsValid Then Return String.Empty
        Dim sb As New Global.System.Text.StringBuilder
        ' Find the issue of this object BO
        If Not IsValid Then
            sb.Append(BrokenRulesCollection.ToString())
            sb.AppendLine()
            ' Find the issue of the children
            For Each item As PRD In Lines
                If Not item.IsValid Then
                    ' The format text is looked up through SatResourceProxy, so any translation
                    ' must keep the {0} placeholder for the line number.
                    sb.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), item.LineNo)
                    sb.AppendLine()
                    sb.AppendFormat("---- {0}", item.BrokenRulesCollection.ToString())
                    sb.AppendLine()
                End If
            Next
        End If
        Return sb.ToString()
    End Function

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' For each field in the class schema, up to three rules are added, with priorities 0, 1 and 2.
    ''' Required runs first, then the regex pattern, then the lookup-code check, so CSLA runs
    ''' cheaper checks before the lookup.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        '************* Add shared common rules for this object type *********************
        AddSharedCommonRules()

        '************* Apply attributes defined rules *************
        For Each field As velvatix.BO.BusinessRules.ClassField In _
            velvatix.BO.BusinessRules.ClassSchema(Of PRH)._fieldList

            If field.Required Then
                ValidationRules.AddRule( _
                    AddressOf CommonRules.StringRequired, _
                    field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
            ' The live-code check is added only for fields whose name is a code in CATMAPInfoList.
            ' Other fields get no lookup validation.
            If CATMAPInfoList.ContainsCode(field.FieldName) Then
                ValidationRules.AddRule( _
                    AddressOf LKUInfoList.ContainsLiveCode, _
                    field.FieldName, 2)
            End If

        Next

        ' Add remaining (Common) business rules 
        MyBase.AddBusinessRules()

    End Sub

#End Region

    ''' <summary>
    ''' The constructor is private, so instances come only from the factories and the data portal.
    ''' It captures the business-entity code once, and DataPortal_Insert later uses that captured
    ''' code, while fetch and delete read the code from the context at call time.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Creates the object without DataPortal_Create, so PrNo stays empty and no validation rules
    ''' have been checked yet.
    ''' </summary>
    Public Shared Function BlankPRH() As PRH
        Return New PRH()
    End Function


    ''' <summary>
    ''' KeyDuplicated queries the database before any object is built, and BusinessRuleStop is given
    ''' the message with the requested number. DataPortal.Create then runs DataPortal_Create, which
    ''' stores the key and checks the rules.
    ''' </summary>
    Public Shared Function NewPRH(ByVal pPrNo As String) As PRH
        'Precautious Duplicate prefix
        If KeyDuplicated(pPrNo) Then ExceptionThower.BusinessRuleStop("Purchase Requisition #{0} already exists. Please use another PR No", pPrNo)

        Return DataPortal.Create(Of PRH)(New Criteria(pPrNo))
    End Function
    ''' <summary>
    ''' Surrounding spaces are removed before delegating. A Nothing ID fails at Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As PRH
        Dim newId As String = ID.Trim
        Return NewPRH(newId)
    End Function
    ''' <summary>
    ''' The key is passed through without trimming. If no row matches, the returned object keeps its
    ''' default empty fields.
    ''' </summary>
    Public Shared Function GetPRH(ByVal pPrNo As String) As PRH
        Return Csla.DataPortal.Fetch(Of PRH)(New Criteria(pPrNo))
    End Function
    ''' <summary>
    ''' Trims the ID before fetching, so " PR1 " and "PR1" load the same header.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As PRH
        Dim cusId As String = ID.Trim
        Return GetPRH(cusId)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object first, and removes both the header and its detail
    ''' rows.
    ''' </summary>
    Public Shared Sub DeletePRH(ByVal pPrNo As String)
        DataPortal.Delete(New Criteria(pPrNo))
    End Sub

    ''' <summary>
    ''' Fails when nothing has changed or when the header or any line is invalid. Callers must keep
    ''' the returned object, because CSLA's Save returns the saved instance. The header is written
    ''' first. Then each line in the saved header's Lines is given its PrNo, and only savable lines
    ''' are saved, each replaced in that list by its saved instance.
    ''' </summary>
    Public Overrides Function Save() As PRH
        ' IsSavable depends on the overridden IsValid, so a single invalid line blocks the whole
        ' save with the INVALID message, formatted with the PRH resource name.
        If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PRH")))
        ' CSLA refuses to save an object that still has open edit levels, so pending BeginEdit
        ' levels are committed first.
        ApplyEdit()
        ' Force re-calculate cache
        PRHInfoList.InvalidateCache()

        ' The data portal sends a new object to DataPortal_Insert, an existing one to
        ' DataPortal_Update (which runs the same stored procedure), and an object marked deleted
        ' to DataPortal_DeleteSelf.
        Dim retVal As PRH = MyBase.Save()

        'Save Child List
        If Not retVal.Lines Is Nothing Then
            ' An index loop is used instead of For Each so that each saved line can be written
            ' back into the same list position.
            For i As Integer = 0 To retVal.Lines.Count - 1
                Dim item As PRD = retVal.Lines(i)
                ' Store child key before saving
                item.UpdateChildPrNoBeforeImporting(retVal.PrNo)
                ' Lines that are not savable, such as unchanged ones, still receive the header's
                ' PrNo but are not written.
                If item.IsSavable Then
                    item.ApplyEdit()
                    retVal.Lines(i) = item.Save()
                End If
            Next
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' The copy is made with CSLA's Clone and gets the trimmed new key directly, bypassing the
    ''' setter checks. Its lines keep their old PrNo until Save copies the header key into each of
    ''' them.
    ''' </summary>
    Public Function ClonePRH(ByVal ID As String) As PRH
        Dim ret As PRH = MyBase.Clone
        Dim newCustomer As String = ID.Trim
        ret._prNo = newCustomer
        ' Must change state as not- deleted to Insert to databasee
        ret.MarkNew()
        ' Rules are checked again because the key changed without going through a setter.
        ret.ValidationRules.CheckRules()
        ' Apply edit to prevent system applies old state of the object
        ret.ApplyEdit()
        Return ret
    End Function

#Region " Data Access "

    ''' <summary>
    ''' Carries the key through the data portal. It must be serializable because the data portal may
    ''' send it to a server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _prNo As String = String.Empty
        Public Sub New(ByVal pPrNo As String)
            _prNo = pPrNo
        End Sub
    End Class

    'Please choose whether you want to run the code in server or in local machine
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Runs on the client because of RunLocal. Checking the rules right away makes required
        ' fields show as broken on a new object before any input.
        _prNo = criteria._prNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads only the first matching row, with the key passed as a parameter and Nothing sent as an
    ''' empty string. If nothing matches, MarkOld is not called and the fields stay at their
    ''' defaults.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cmdHeader As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand()
                cmdHeader.CommandType = CommandType.Text
                cmdHeader.CommandText = "SELECT * FROM velvatix_PR_HDR" & Context.velvatixContext.CurrentBECode & _
                    " WHERE PR_NO = @PR_NO"
                cmdHeader.Parameters.AddWithValue("@PR_NO", If(criteria._prNo, String.Empty))

                ' SafeDataReader lets the typed getters below read database nulls without
                ' throwing.
                Using drHeader As SafeDataReader = New SafeDataReader(cmdHeader.ExecuteReader)
                    If drHeader.Read Then
                        FetchObject(drHeader)
                        ' Even though the object is fetched from DB so it is already " old", but 
                        '   applying this "MarkOld" method will refresh the CSLA variable state as
                        '   well as set "MarkedDeleted" to False AND THIS IS IMPORTANT!
                        '   We don't want a fetched object is marked as deleted 
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fields are assigned directly, not through the properties, so loading does not mark the
    ''' object dirty or trigger authorization checks.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        With dr
            ' TrimEnd removes trailing padding from the stored text. Text is trimmed at both ends
            ' again when it is saved.
            _prNo = .GetString("PR_NO").TrimEnd
            _reqType = .GetString("REQ_TYPE").TrimEnd
            ' Date columns are read as integers and their text is handed to SmartDate.
            _dateRequest.Text = CStr(.GetInt32("DATE_REQUEST"))
            _dateRequired.Text = CStr(.GetInt32("DATE_REQUIRED"))
            _depCharged = .GetString("DEP_CHARGED").TrimEnd
            _requestedBy = .GetString("REQUESTED_BY").TrimEnd
            _requestedFor = .GetString("REQUESTED_FOR").TrimEnd
            _telephone = .GetString("TELEPHONE").TrimEnd
            _deliverTo = .GetString("DELIVER_TO").TrimEnd
            _ctrAwardNo = .GetString("CTR_AWARD_NO").TrimEnd
            _accntCode = .GetString("ACCNT_CODE").TrimEnd
            _fund = .GetString("FUND").TrimEnd
            _budgetCode = .GetString("BUDGET_CODE").TrimEnd
            _afeNo = .GetString("AFE_NO").TrimEnd
            _vendorCriteria1 = .GetString("VENDOR_CRITERIA1").TrimEnd
            _vendorCriteria2 = .GetString("VENDOR_CRITERIA2").TrimEnd
            _vendorCriteria3 = .GetString("VENDOR_CRITERIA3").TrimEnd
            _vendorCriteria4 = .GetString("VENDOR_CRITERIA4").TrimEnd
            _vendorCriteria5 = .GetString("VENDOR_CRITERIA5").TrimEnd
            _reqDate1.Text = CStr(.GetInt32("REQ_DATE1"))
            _reqDate2.Text = CStr(.GetInt32("REQ_DATE2"))
            _reqDate3.Text = CStr(.GetInt32("REQ_DATE3"))
            _reqDate4.Text = CStr(.GetInt32("REQ_DATE4"))
            _ncPr0 = .GetString("NC_PR0").TrimEnd
            _ncPr1 = .GetString("NC_PR1").TrimEnd
            _ncPr2 = .GetString("NC_PR2").TrimEnd
            _ncPr3 = .GetString("NC_PR3").TrimEnd
            _ncPr4 = .GetString("NC_PR4").TrimEnd
            _ncPr5 = .GetString("NC_PR5").TrimEnd
            _ncPr6 = .GetString("NC_PR6").TrimEnd
            _ncPr7 = .GetString("NC_PR7").TrimEnd
            _ncPr8 = .GetString("NC_PR8").TrimEnd
            _ncPr9 = .GetString("NC_PR9").TrimEnd
            _prStatus = .GetString("PR_STATUS").TrimEnd
            _updated.Text = CStr(.GetInt32("UPDATED"))
            _updatedBy = .GetString("UPDATED_BY").TrimEnd
        End With
    End Sub

#End Region

End Class

#Region " Part of BO"

Partial Public Class PRH

    ''' <summary>
    ''' Shared by every PRH in the process, so inserts and updates run one at a time within this
    ''' process.
    ''' </summary>
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' The procedure name is built from the business-entity code captured in the constructor. For
    ''' example, a code of A1 gives velvatix_PRHA1_InsertUpdate.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using mgr As ConnectionManager = ConnectionManager.GetManager()
                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("velvatix_PRH{0}_InsertUpdate", _DTB)
                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parameter names must match the stored procedure's. Text values are trimmed and dates are
    ''' sent as DBValue. UPDATED and UPDATED_BY always take the current time and current user code,
    ''' not the object's Updated and UpdatedBy values.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@PR_NO", _prNo.Trim)
        cm.Parameters.AddWithValue("@REQ_TYPE", _reqType.Trim)
        cm.Parameters.AddWithValue("@DATE_REQUEST", _dateRequest.DBValue)
        cm.Parameters.AddWithValue("@DATE_REQUIRED", _dateRequired.DBValue)
        cm.Parameters.AddWithValue("@DEP_CHARGED", _depCharged.Trim)
        cm.Parameters.AddWithValue("@REQUESTED_BY", _requestedBy.Trim)
        cm.Parameters.AddWithValue("@REQUESTED_FOR", _requestedFor.Trim)
        cm.Parameters.AddWithValue("@TELEPHONE", _telephone.Trim)
        cm.Parameters.AddWithValue("@DELIVER_TO", _deliverTo.Trim)
        cm.Parameters.AddWithValue("@CTR_AWARD_NO", _ctrAwardNo.Trim)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@FUND", _fund.Trim)
        cm.Parameters.AddWithValue("@BUDGET_CODE", _budgetCode.Trim)
        cm.Parameters.AddWithValue("@AFE_NO", _afeNo.Trim)
        cm.Parameters.AddWithValue("@VENDOR_CRITERIA1", _vendorCriteria1.Trim)
        cm.Parameters.AddWithValue("@VENDOR_CRITERIA2", _vendorCriteria2.Trim)
        cm.Parameters.AddWithValue("@VENDOR_CRITERIA3", _vendorCriteria3.Trim)
        cm.Parameters.AddWithValue("@VENDOR_CRITERIA4", _vendorCriteria4.Trim)
        cm.Parameters.AddWithValue("@VENDOR_CRITERIA5", _vendorCriteria5.Trim)
        cm.Parameters.AddWithValue("@REQ_DATE1", _reqDate1.DBValue)
        cm.Parameters.AddWithValue("@REQ_DATE2", _reqDate2.DBValue)
        cm.Parameters.AddWithValue("@REQ_DATE3", _reqDate3.DBValue)
        cm.Parameters.AddWithValue("@REQ_DATE4", _reqDate4.DBValue)
        cm.Parameters.AddWithValue("@NC_PR0", _ncPr0.Trim)
        cm.Parameters.AddWithValue("@NC_PR1", _ncPr1.Trim)
        cm.Parameters.AddWithValue("@NC_PR2", _ncPr2.Trim)
        cm.Parameters.AddWithValue("@NC_PR3", _ncPr3.Trim)
        cm.Parameters.AddWithValue("@NC_PR4", _ncPr4.Trim)
        cm.Parameters.AddWithValue("@NC_PR5", _ncPr5.Trim)
        cm.Parameters.AddWithValue("@NC_PR6", _ncPr6.Trim)
        cm.Parameters.AddWithValue("@NC_PR7", _ncPr7.Trim)
        cm.Parameters.AddWithValue("@NC_PR8", _ncPr8.Trim)
        cm.Parameters.AddWithValue("@NC_PR9", _ncPr9.Trim)
        cm.Parameters.AddWithValue("@PR_STATUS", _prStatus.Trim)
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode)
    End Sub

    ''' <summary>
    ''' Reuses the insert path because the stored procedure both inserts and updates.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Used when a deleted object is saved, and deletes by the object's current PrNo.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_prNo))
    End Sub


    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = "DELETE velvatix_PR_HDR" & Context.velvatixContext.CurrentBECode & _
                            " WHERE PR_NO = @PR_NO" & _
                            " " & vbLf & "DELETE velvatix_PR_DET" & Context.velvatixContext.CurrentBECode & _
                            " WHERE PR_NO = @PR_NO"
                cmd.Parameters.AddWithValue("@PR_NO", If(criteria._prNo, String.Empty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears the cached header list after data portal work that runs on the server. Save also
    ''' clears it before writing, which covers saves that run locally.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Invalid the cache 
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PRHInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached PRHInfoList, while KeyDuplicated counts rows in the database
    ''' directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pPrNo As String) As Boolean
        Return PRHInfoList.ContainsCode(pPrNo)

    End Function
    ''' <summary>
    ''' Single quotes in the key are doubled before being placed in the SQL text, so O'Neil becomes
    ''' 'O''Neil'. A Nothing key becomes an empty string. Trim removes the whitespace around the XML
    ''' literal, and any count above 0 means the key is already taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pPrNo As String) As Boolean
        Dim sql As String = (<SqlText>SELECT COUNT(*) FROM velvatix_PR_HDR<%= Context.velvatixContext.CurrentBECode %> WHERE PR_NO = '<%= If(pPrNo, String.Empty).Replace("'", "''") %>'</SqlText>).Value.Trim

        Return SQLCommander.GetScalarInteger(sql, "") > 0

    End Function


    ''' <summary>
    ''' The IGenPartObject members delegate to the typed clone and fetch methods above.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePRH(newId)
    End Function
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function
    ''' <summary>
    ''' Returns the standard reference commands with "RQH" added. If the standard list has 5
    ''' entries, the result has 6.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim tmpList As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands().ToList
        tmpList.Add("RQH")
        Return tmpList.ToArray
    End Function
   
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(PRH).ToString
    End Function
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(PRH).ToString.Leaf
    End Function

    ''' <summary>
    ''' Gives the header list from PRHInfoList as the query list for IGenPartObject.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return PRHInfoList.GetPRHInfoList()
    End Function

    ''' <summary>
    ''' Does nothing unless ReqType matches a code in PRTInfoList. A new number is taken from that
    ''' type's sequence only when PrNo is empty or "?". The five vendor criteria go through the
    ''' setters, so they mark the object dirty. All rules are checked again afterwards because the
    ''' key may have changed without a setter.
    ''' </summary>
    Public Sub ApplyPreset()

        Dim pr As PRTInfo = Nothing
        If PRTInfoList.ContainsCode(_reqType, pr) Then

            'Must be a new object
            If String.IsNullOrEmpty(_prNo) OrElse _prNo = "?" Then _prNo = SNInfo.DetectLatestPrNoByCode(pr.PrSequence)

            VendorCriteria1 = pr.VCriteria1
            VendorCriteria2 = pr.VCriteria2
            VendorCriteria3 = pr.VCriteria3
            VendorCriteria4 = pr.VCriteria4
            VendorCriteria5 = pr.VCriteria5

            ValidationRules.CheckRules()

        End If

    End Sub

    ''' <summary>
    ''' Unlike ApplyPreset, this replaces only the "?" placeholder and leaves an empty PrNo
    ''' unchanged.
    ''' </summary>
    Public Sub UpdatePrNo()
        If _prNo = "?" Then
            Dim pr As PRTInfo = Nothing
            If PRTInfoList.ContainsCode(_reqType, pr) Then
                _prNo = SNInfo.DetectLatestPrNoByCode(pr.PrSequence)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Created lazily by Lines, so callers always get a list and never Nothing.
    ''' </summary>
    Private _lines As List(Of PRD) = Nothing

    Public ReadOnly Property Lines() As List(Of BO.PO.PRD)
        Get
            If _lines Is Nothing Then _lines = New List(Of PRD)
            Return _lines
        End Get
    End Property

    ''' <summary>
    ''' Name of the header column whose value groups rows into headers and matches detail rows to
    ''' them.
    ''' </summary>
    Const _joinCol As String = "PrNo"
    Friend _join As String = String.Empty


    ''' <summary>
    ''' Reads the "H" mapping range as header rows and the "D" range as detail rows, then imports
    ''' them together.
    ''' </summary>
    Public Shared Function ImportFromExcelFile(ByVal FileName As String) As PRHList

        Dim m_Excel As New ExcelReader(FileName)

        Dim dtHD As DataTable, dtDT As DataTable
        dtHD = m_Excel.ReadMappingRanges("H")
        dtDT = m_Excel.ReadMappingRanges("D")
        Return ImportFromDataTable(dtHD, dtDT)

    End Function

    ''' <summary>
    ''' The headers and lines are built in memory but not saved; callers must save them.
    ''' </summary>
    Public Shared Function ImportFromDataTable(ByVal header As DataTable, ByVal detail As DataTable) As PRHList
        TextLogger.Debug("Importing to PR Header table:")
        TextLogger.Debug(header)

        TextLogger.Debug("Importing to PR Detail table:")
        TextLogger.Debug(detail)

        ' CheckJoin checks the header and detail tables against each other before any object is
        ' built.
        CheckJoin(header, detail)

        Dim coll As New PRHList
        ' Builds one PRH per distinct PrNo value, keyed by that value.
        Dim objDic As Dictionary(Of String, PRH) = header.Build_PRHs(_joinCol)

        ' Now import the details into the object dictionary before creating the BOs
        For Each item As KeyValuePair(Of String, PRH) In objDic
            ' Each header takes the detail rows that carry its key.
            item.Value.ImportDetailTable(detail, item.Key)

        Next

        ' Now Add these object to the collection
        For Each item As KeyValuePair(Of String, PRH) In objDic
            ' Headers are added to the collection in the dictionary's enumeration order.
            coll.Add(item.Value)
        Next

        TextLogger.Debug("Creating {0} PR", coll.Count)
        Return coll

    End Function
End Class

#End Region

End Namespace
