' Stores one settings record per short database code as a single row of the SSINSTAL table, where
' INS_TB holds the constant "DBA", INS_KEY holds the code and SUN_DATA holds every setting packed
' into one string. Shared factory methods go through the CSLA DataPortal to the private
' DataPortal_Create, Fetch, Insert, Update and Delete handlers. Insert and update share one
' routine that rebuilds the packed string and calls one insert-or-update procedure. New and cloned
' records are refused when the code already exists in the table. A delete is refused while any of
' six tables still refers to the code. After saves and shared deletes the DBInfoList cache is
' invalidated.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.PS.DB)
Imports velvatix.UsrMan
Imports velvatix.BO.ContextManager(Of velvatix.BO.REF_DATADataContext)
Imports System.Data.Linq
Imports System.Xml.Linq
Imports velvatix.Helper.SQLCommander
Imports velvatix.Helper.spcExtensions
Imports System.Linq.Expressions

Namespace PS
<Serializable()> _
Public Class DB
    Inherits BusinessBase(Of DB)
    Implements velvatix.Helper.IGenPartObject

#Region " Business Methods "

    ''' <summary>
    ''' Record-type value matched against the INS_TB column in every query here, so rows of other
    ''' types that share the table are never read or deleted.
    ''' </summary>
    Public Const INS_TB As String = "DBA"

    ''' <summary>
    ''' Packed copy of the whole SUN_DATA row, shared between fetch and save. Fetch fills it from
    ''' the row, and ExecuteInsertUpdate writes each field back into it, so sub-fields with no
    ''' property here keep the values they were read with.
    ''' </summary>
    Private _DATA As String = String.Empty

    Private _dbId As String = String.Empty
    ''' <summary>
    ''' Marked as the key column for data binding; it is read-only because it is set only by the
    ''' factory criteria, by fetch or by CloneDB.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property DbId() As String
        Get
            Return _dbId
        End Get
    End Property

    Private _description As String = String.Empty
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _description.Equals(value) Then
                _description = value
                PropertyHasChanged("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "B" for new objects, which satisfies the DateFormat rule of exactly A, B or C.
    ''' </summary>
    Private _dateFormat As String = "B"
    Public Property DateFormat() As String
        Get
            Return _dateFormat
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _dateFormat.Equals(value) Then
                _dateFormat = value
                PropertyHasChanged("DateFormat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These drive fields have no public property; they travel only between fetch and save through
    ''' the packed buffer.
    ''' </summary>
    Private _referenceFileDrive As String = String.Empty
    Private _ledgerFileDrive As String = String.Empty
    Private _salesOrderFileDrive As String = String.Empty
    Private _purchaseOrderFileDrive As String = String.Empty
    Private _inventoryFileDrive As String = String.Empty

    Private _reportTemplateDrive As String = String.Empty
    Public Property ReportTemplateDrive() As String
        Get
            Return _reportTemplateDrive
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _reportTemplateDrive.Equals(value) Then
                _reportTemplateDrive = value
                PropertyHasChanged("ReportTemplateDrive")
            End If
        End Set
    End Property

    Private _reportServer As String = String.Empty
    Public Property ReportServer() As String
        Get
            Return _reportServer
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _reportServer.Equals(value) Then
                _reportServer = value
                PropertyHasChanged("ReportServer")
            End If
        End Set
    End Property
    Private _printFileDrive As String = String.Empty

    ''' <summary>
    ''' Read-only status fields, loaded by fetch and written back unchanged on save.
    ''' </summary>
    Private _referenceCreated As String = String.Empty
    Public ReadOnly Property ReferenceCreated() As String
        Get
            Return _referenceCreated
        End Get
    End Property

    Private _ledgerCreated As String = String.Empty
    Public ReadOnly Property LedgerCreated() As String
        Get
            Return _ledgerCreated
        End Get
    End Property

    ''' <summary>
    ''' Stored as entered, but the getter normalises what callers see.
    ''' </summary>
    Private _decimalPlaces As String = String.Empty
    Public Property DecimalPlaces() As String
        Get
            ' Blank or whitespace reads as "2". A numeric value passes through CInt and back to a
            ' string, so a stored "03" reads as "3". Anything else is returned as stored.
            If String.IsNullOrEmpty(_decimalPlaces.Trim) Then
                Return "2"
            ElseIf IsNumeric(_decimalPlaces) Then
                Return CInt(_decimalPlaces)
            Else
                Return _decimalPlaces
            End If
        End Get
        Set(ByVal value As String)
            ' Null and empty both collapse to String.Empty, so setting Nothing after "" raises no
            ' change notification.
            If String.IsNullOrEmpty(value) Then value = String.Empty
            If Not _decimalPlaces.Equals(value) Then
                _decimalPlaces = value
                PropertyHasChanged("DecimalPlaces")
            End If
        End Set
    End Property

    Private _decimalSeparator As String = String.Empty
    Public Property DecimalSeparator() As String
        Get
            ' Blank or whitespace reads as "."; the stored field stays blank until a value is set.
            If String.IsNullOrEmpty(_decimalSeparator.Trim) Then
                Return "."
            Else
                Return _decimalSeparator
            End If
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _decimalSeparator.Equals(value) Then
                _decimalSeparator = value
                PropertyHasChanged("DecimalSeparator")
            End If
        End Set
    End Property

    Private _thousandSeparator As String = String.Empty
    Public Property ThousandSeparator() As String
        Get
            Return _thousandSeparator
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _thousandSeparator.Equals(value) Then
                _thousandSeparator = value
                PropertyHasChanged("ThousandSeparator")
            End If
        End Set
    End Property

    Private _primaryBudget As String = String.Empty
    Public Property PrimaryBudget() As String
        Get
            Return _primaryBudget
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _primaryBudget.Equals(value) Then
                _primaryBudget = value
                PropertyHasChanged("PrimaryBudget")
            End If
        End Set
    End Property

    Private _commitmentLedger As String = String.Empty
    Public Property CommitmentLedger() As String
        Get
            Return _commitmentLedger
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _commitmentLedger.Equals(value) Then
                _commitmentLedger = value
                PropertyHasChanged("CommitmentLedger")
            End If
        End Set
    End Property

    Private _dataAccessGroup As String = String.Empty
    Public Property DataAccessGroup() As String
        Get
            Return _dataAccessGroup
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _dataAccessGroup.Equals(value) Then
                _dataAccessGroup = value
                PropertyHasChanged("DataAccessGroup")
            End If
        End Set
    End Property

    Private _sunbusinessDecimalPlaces As String = String.Empty
    Public Property SunbusinessDecimalPlaces() As String
        Get
            Return _sunbusinessDecimalPlaces
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _sunbusinessDecimalPlaces.Equals(value) Then
                _sunbusinessDecimalPlaces = value
                PropertyHasChanged("SunbusinessDecimalPlaces")
            End If
        End Set
    End Property

    Private _homeDDB As String = String.Empty
    Public Property HomeDDB() As String
        Get
            Return _homeDDB
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _homeDDB.Equals(value) Then
                _homeDDB = value
                PropertyHasChanged("HomeDDB")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for object identity and equality, so two instances with the same code
    ''' compare as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _dbId

    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Only the DateFormat pattern anchors both alternatives. The other patterns anchor only the
    ''' blank alternative, so a value passes when any one character matches the class: for
    ''' DecimalPlaces, "5" and "12" pass while "x" fails.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ValidationRules.AddRule( _
                    AddressOf CommonRules.StringMaxLength, _
                    New CommonRules.MaxLengthRuleArgs("DbId", 3))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.StringMaxLength, _
                    New CommonRules.MaxLengthRuleArgs("Description", 30))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("DateFormat", "^[ABC]$|^\s*$"))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("DecimalPlaces", "[0-9]{1}|^\s*$"))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("DecimalSeparator", "[\-\,\.]{1}|^\s*$"))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("ThousandSeparator", "[\,\.]{1}|^\s*$"))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("PrimaryBudget", "[B-K]{1}|^\s*$"))

        ValidationRules.AddRule( _
                    AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs("CommitmentLedger", "[B-K]{1}|^\s*$"))

        ' Custom rule handler from DAInfoList, attached to the DataAccessGroup property without
        ' extra arguments.
        ValidationRules.AddRule( _
                   AddressOf DAInfoList.ContainsDAG, "DataAccessGroup")

        ValidationRules.AddRule( _
                   AddressOf CommonRules.RegExMatch, _
                   New CommonRules.RegExRuleArgs("SunbusinessDecimalPlaces", "[0-9]{1}|^\s*$"))

    End Sub

    ''' <summary>
    ''' Registers this class's rules first and then lets the base class add its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Skips DataPortal_Create, so the id stays empty and no rules have been checked on the
    ''' returned object.
    ''' </summary>
    Public Shared Function BlankDB() As DB
        Return New DB()
    End Function

    ''' <summary>
    ''' Checks for an existing key against the database through ExistsCommand rather than the cached
    ''' list, then lets the portal run DataPortal_Create with the given code.
    ''' </summary>
    Public Shared Function NewDB(ByVal dbId As String) As DB

        If KeyDuplicated(dbId) = True Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), dbId)
        End If

        Return DataPortal.Create(Of DB)(New Criteria(dbId))

    End Function
    Public Shared Function NewBO(ByVal dbId As String) As DB
        Return NewDB(dbId)
    End Function

    ''' <summary>
    ''' When no row matches, fetch leaves every field at its initial value, including an empty id
    ''' and DateFormat "B".
    ''' </summary>
    Public Shared Function GetDB(ByVal dbId As String) As DB
        Return DataPortal.Fetch(Of DB)(New Criteria(dbId))
    End Function
    Public Shared Function SysGetDB(ByVal dbId As String) As DB
        Return DataPortal.Fetch(Of DB)(New Criteria(dbId))
    End Function
    Public Shared Function GetBO(ByVal dbId As String) As DB
        Return GetDB(dbId)
    End Function
    ''' <summary>
    ''' ReferenceCheck throws before anything is removed; an empty code skips the check and goes
    ''' straight to the delete.
    ''' </summary>
    Public Shared Sub DeleteDB(ByVal dbId As String)
        ReferenceCheck(dbId)
        DataPortal.Delete(New Criteria(dbId))
        DBInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' ApplyEdit commits any open edit level before the base save runs. As with CSLA's Save,
    ''' callers should keep the returned instance. The cache invalidation and the
    ''' SetGlobalParameters call run only when the base save returns without throwing.
    ''' </summary>
    Public Overrides Function Save() As DB
        ApplyEdit()
        Dim ret As DB = MyBase.Save
        DBInfoList.InvalidateCache()
        CD.SetGlobalParameters("")
        Return ret
    End Function

    ''' <summary>
    ''' The clone copies every field, including the packed buffer. Its id is then replaced directly,
    ''' with no PropertyHasChanged call, so MarkNew makes the next save an insert and CheckRules is
    ''' run explicitly. A code longer than 3 characters, for example, leaves the clone invalid.
    ''' </summary>
    Public Function CloneDB(ByVal CloningCode As String) As DB

        If KeyDuplicated(CloningCode) = True Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), CloningCode)
        End If

        Dim cln As DB
        cln = MyBase.Clone()
        cln._dbId = CloningCode
        cln.MarkNew()
        cln.ValidationRules.CheckRules()
        Return cln

    End Function

    ''' <summary>
    ''' Runs on the client side of the portal and touches no database; it only sets the key and
    ''' evaluates rules.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _dbId = criteria.DbId
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Only the first matching row is used, because of the Exit For below.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = GetDataContext()
            Dim result = From info In _
                         ctx.DataContext.SSINSTALs _
                         Where info.INS_TB = INS_TB _
                         AndAlso info.INS_KEY = criteria.DbId

            For Each info In result

                _DATA = info.SUN_DATA.TrimEnd

                ' The id is read from the row key, not from the packed data, and all values are
                ' trimmed at the end before use.
                _dbId = GetSubData("_dbId", info.INS_KEY).TrimEnd
                _description = GetSubData("_description", _DATA).TrimEnd
                _dateFormat = GetSubData("_dateFormat", _DATA).TrimEnd
                _referenceFileDrive = GetSubData("_referenceFileDrive", _DATA).TrimEnd
                _ledgerFileDrive = GetSubData("_ledgerFileDrive", _DATA).TrimEnd
                _salesOrderFileDrive = GetSubData("_salesOrderFileDrive", _DATA).TrimEnd
                _purchaseOrderFileDrive = GetSubData("_purchaseOrderFileDrive", _DATA).TrimEnd
                _inventoryFileDrive = GetSubData("_inventoryFileDrive", _DATA).TrimEnd
                _reportTemplateDrive = GetSubData("_reportTemplateDrive", _DATA).TrimEnd
                _reportServer = GetSubData("_reportServer", _DATA).TrimEnd
                _printFileDrive = GetSubData("_printFileDrive", _DATA).TrimEnd
                _referenceCreated = GetSubData("_referenceCreated", _DATA).TrimEnd
                _ledgerCreated = GetSubData("_ledgerCreated", _DATA).TrimEnd
                _decimalPlaces = GetSubData("_decimalPlaces", _DATA).TrimEnd
                _decimalSeparator = GetSubData("_decimalSeparator", _DATA).TrimEnd
                ' Unlike the other fields this one is not trimmed, so trailing spaces in the
                ' sub-field are kept.
                _thousandSeparator = GetSubData("_thousandSeparator", _DATA)
                _primaryBudget = GetSubData("_primaryBudget", _DATA).TrimEnd
                _commitmentLedger = GetSubData("_commitmentLedger", _DATA).TrimEnd
                ' Trimmed on both sides, so leading spaces are dropped too before the
                ' DataAccessGroup rule runs on it.
                _dataAccessGroup = GetSubData("_dataAccessGroup", _DATA).Trim
                _sunbusinessDecimalPlaces = GetSubData("_sunbusinessDecimalPlaces", _DATA).TrimEnd
                _homeDDB = GetSubData("_homeDDB", _DATA).TrimEnd
                Exit For
            Next

            ' Rules run after loading so that stored values which break the current patterns show
            ' as broken rules at once.
            ValidationRules.CheckRules()

        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()

        ExecuteInsertUpdate()

    End Sub

    ''' <summary>
    ''' Shared by insert and update. A new object starts with an empty buffer, so the fills and
    ''' SetSubData calls build it from scratch, while a fetched or cloned object overwrites its
    ''' existing buffer in place.
    ''' </summary>
    Private Sub ExecuteInsertUpdate()

        Using ctx = GetDataContext()
            ' The arguments place INS_TB at position 1 and the id at position 4, each 3 characters
            ' wide with space fill, before the named sub-fields are written.
            StrUtilities.Fill(_DATA, 1, 3, INS_TB, " "c)
            StrUtilities.Fill(_DATA, 4, 3, _dbId, " "c)
            SetSubData("_dbId", _dbId, _DATA)
            SetSubData("_description", _description, _DATA)
            SetSubData("_dateFormat", _dateFormat, _DATA)
            SetSubData("_referenceFileDrive", _referenceFileDrive, _DATA)
            SetSubData("_ledgerFileDrive", _ledgerFileDrive, _DATA)
            SetSubData("_salesOrderFileDrive", _salesOrderFileDrive, _DATA)
            SetSubData("_purchaseOrderFileDrive", _purchaseOrderFileDrive, _DATA)
            SetSubData("_inventoryFileDrive", _inventoryFileDrive, _DATA)
            SetSubData("_reportTemplateDrive", _reportTemplateDrive, _DATA)
            SetSubData("_reportServer", _reportServer, _DATA)
            SetSubData("_printFileDrive", _printFileDrive, _DATA)
            SetSubData("_referenceCreated", _referenceCreated, _DATA)
            SetSubData("_ledgerCreated", _ledgerCreated, _DATA)
            SetSubData("_decimalPlaces", _decimalPlaces, _DATA)
            SetSubData("_decimalSeparator", _decimalSeparator, _DATA)
            SetSubData("_thousandSeparator", _thousandSeparator, _DATA)
            SetSubData("_primaryBudget", _primaryBudget, _DATA)
            SetSubData("_commitmentLedger", _commitmentLedger, _DATA)
            SetSubData("_dataAccessGroup", _dataAccessGroup, _DATA)
            SetSubData("_sunbusinessDecimalPlaces", _sunbusinessDecimalPlaces, _DATA)
            SetSubData("_homeDDB", _homeDDB, _DATA)

            ' A single procedure call covers both insert and update, keyed by the record type and
            ' the id.
            ctx.DataContext.velvatix_SSINSTAL_InsertUpdate(INS_TB, _dbId, _DATA)
        End Using

    End Sub

    Protected Overrides Sub DataPortal_Update()

        ExecuteInsertUpdate()

    End Sub
    ''' <summary>
    ''' Deletes by the object's current id through the same routine as the shared DeleteDB, but runs
    ''' no reference check and does not invalidate the cache.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_dbId))
    End Sub

    ''' <summary>
    ''' Every matching row is queued for deletion and removed in one SubmitChanges call; no match
    ''' means nothing is deleted and no error is raised.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = GetDataContext()
            Dim result = From info In _
                         ctx.DataContext.SSINSTALs _
                         Where info.INS_TB = INS_TB _
                         AndAlso info.INS_KEY = criteria.DbId
            For Each info In result
                ctx.DataContext.SSINSTALs.DeleteOnSubmit(info)
            Next
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

#End Region

#Region "Shared Method"

    ''' <summary>
    ''' Answers from the cached DBInfoList rather than the database, so it can lag behind a change
    ''' until the cache is invalidated. The found entry is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal dbId As String) As Boolean
        Dim key As String = dbId
        Dim info As DBInfo = Nothing
        Return DBInfoList.ContainsCode(key, info)
    End Function

    ''' <summary>
    ''' Runs ExistsCommand through the data portal, so the count query executes where the portal
    ''' runs data access.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal dbId As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand) _
                                        (New ExistsCommand(dbId))
        Return cmd.Exists
    End Function

    ''' <summary>
    ''' Throws a plain Exception with a localised message, not a business-rule exception, when the
    ''' code is still referenced.
    ''' </summary>
    Public Shared Sub ReferenceCheck(ByVal DBCode As String)

        If String.IsNullOrEmpty(DBCode) Then
            Exit Sub
        End If

        If IsReferenceDataExists(DBCode) Then
            Throw New Exception(SatResourceProxy.ResStr("ReferenceExits"))
        End If

    End Sub

    ''' <summary>
    ''' Checks six tables in turn and returns True at the first non-zero count, so the later queries
    ''' run only when the earlier ones find nothing. The code is embedded with single quotes
    ''' doubled, so O'B becomes O''B inside the SQL literal. The value of the XML literal is trimmed
    ''' to give the statement text.
    ''' </summary>
    Private Shared Function IsReferenceDataExists(ByVal DBCode As String) As Boolean

        Dim sqlData As String = String.Empty
        Dim XScript As XElement

        XScript = <Script>Select Count(*) from SSRFMSC WHERE SUN_DB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If

        XScript = <Script>Select Count(*) from SSRFACC WHERE SUN_DB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If


        XScript = <Script>Select Count(*) from SSRFADD WHERE SUN_DB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If

        XScript = <Script>Select Count(*) from SSRFITM WHERE SUN_DB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If

        ' These two tables name their code column VELVATIX_DB and DTB instead of SUN_DB.
        XScript = <Script>Select Count(*) from velvatix_RFMSC WHERE VELVATIX_DB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If

        XScript = <Script>Select Count(*) from velvatix_HR_EMPL WHERE DTB = '<%= DBCode.Replace("'", "''") %>'</Script>

        sqlData = XScript.Value.Trim

        If GetScalarInteger(sqlData, "") > 0 Then
            Return True
        End If

        Return False

    End Function

#End Region

#Region " Nested Classes "

    ''' <summary>
    ''' Serializable so it can cross the data portal; it carries only the code used to select the
    ''' row.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public DbId As String
        Public Sub New(ByVal dbId As String)
            Me.DbId = dbId
        End Sub
    End Class

    ''' <summary>
    ''' Runs one count query where the portal executes it. The caller reads Exists from the command
    ''' object the portal returns.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Public SunDb As String = String.Empty
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property
        Public Sub New(ByVal dbId As String)
            SunDb = dbId
        End Sub
        Protected Overrides Sub DataPortal_Execute()
            Using ctx = GetDataContext()
                Dim result = From info In _
                             ctx.DataContext.SSINSTALs _
                             Where info.INS_TB = INS_TB _
                             AndAlso info.INS_KEY = SunDb
                ' True when any row of this record type has the given key.
                mExists = result.Count > 0
            End Using
        End Sub
    End Class

#End Region

#Region " Util "

    ''' <summary>
    ''' Interface entry points that forward to CloneDB and GetDB, so cloning still refuses a
    ''' duplicate key.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneDB(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetDB(id)
    End Function


    ''' <summary>
    ''' Fixed list of the four commands offered for this object type.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return {"Create", _
          "Amend", _
          "Delete", _
          "Examine"}
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies the list that the generic interface shows for querying this object type.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return DBInfoList.GetDBInfoList
    End Function

#End Region

End Class
End Namespace
