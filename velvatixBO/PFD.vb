' Maps one row of the form data table to a CSLA editable business object. Property setters turn
' Nothing into empty text, check write permission and mark the object dirty only on a real change.
' Shared factory methods go through DataPortal, which calls the DataPortal_ methods here to read,
' insert, update or delete the row, with table and procedure names suffixed by _DTB. Save
' compresses Data only for the write and invalidates the PFDInfoList cache. Ids come either from a
' locked MAX+1 read or from an identity output parameter, chosen by the shared _isIdentity flag.
Imports System.Security
Imports velvatix.BO.Validation
Imports velvatix.BO.Authorization
Imports velvatix.BO.DataAccess
Imports Csla
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports FlexCel.Core
Imports System.ComponentModel
Imports FlexCel.XlsAdapter
Imports velvatix.Helper
Imports System.Xml.Linq

''' <summary>
''' Form record kept in velvatix_FORM_DATA plus a table suffix. After GetPFD, _data holds the
''' stored text decompressed once. Save compresses it again just before writing.
''' </summary>
<System.Serializable()> _
Public Class PFD
    Inherits BusinessBase(Of PFD)
    Implements IComparable, iVariableBag, IDocLink, IXML

    Private Shared _isIdentity As Boolean
    ''' <summary>
    ''' Suffix appended to table and stored procedure names in the data portal methods, whereas the
    ''' navigation queries and KeyDuplicated use the current business entity code.
    ''' </summary>
    Private _DTB As String

    Private _formDataId As Integer
    Private _pbfCode As String
    Private _reference As String
    Private _version As String
    Private _descriptn As String
    Private _status As String
    ''' <summary>
    ''' Holds uncompressed form text while the object is in memory; it holds compressed text only
    ''' during Save.
    ''' </summary>
    Private _data As String
    Private _cellNotes As String
    Private _updated As SmartDate
    Private _updatedTime As SmartTime
    Private _updatedBy As String
    Private _workStation As String
    Private _locked As String
    Private _flag1 As String
    Private _flag2 As String
    Private _flag3 As String
    Private _flag4 As String
    Private _flag5 As String
    Private _documentDate As SmartDate
    Private _accntCode As String
    Private _clientCode As String
    Private _emplCode As String
    Private _assetCode As String
    Private _itemCode As String
    Private _location As String
    Private _contractCode As String
    Private _partNo As String
    Private _barCode As String
    Private _serialNo As String
    Private _docValue1 As SmartFloat
    Private _docValue2 As SmartFloat
    Private _docValue3 As SmartFloat
    Private _docValue4 As SmartFloat
    Private _docValue5 As SmartFloat
    ''' <summary>
    ''' Public, and written directly by the import methods. X in any case makes ExcelFormat true and
    ''' enables GetXls.
    ''' </summary>
    Public _dataFormat As String
    Private _ref1 As String
    Private _ref2 As String
    Private _ref3 As String
    Private _ref4 As String
    Private _ref5 As String
    ''' <summary>
    ''' Settable through RawData, but neither read by FetchObject nor sent by the insert and update
    ''' parameters.
    ''' </summary>
    Private _rawData As String

    ''' <summary>
    ''' Queries SQL Server's TableHasIdentity property for the current business entity's table. The
    ''' flag is cached only when the answer is 1. A table without an identity column, or an empty
    ''' business entity code, leaves it False, so the check repeats on each call.
    ''' </summary>
    Shared Sub CheckTableIsIdentity()
        If _isIdentity Then Return

        Dim biz = Context.velvatixContext.CurrentBECode
        If String.IsNullOrEmpty(biz) Then Return

        Dim sqlx = <Script>SELECT OBJECTPROPERTY(object_id('velvatix_FORM_DATA<%= biz %>'), 'TableHasIdentity')</Script>.Value.Trim
        If SQLCommander.GetScalarInteger(sqlx, "") = 1 Then
            _isIdentity = True
        End If
    End Sub

    ''' <summary>
    ''' Serializes the MAX+1 id read together with its insert, and also updates, among threads of
    ''' this process; it does not coordinate separate processes.
    ''' </summary>
    Private Shared _lockObj As New Object()


#Region "Properties"
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property FormDataId() As Integer
        Get
            Return _formDataId
        End Get
    End Property

    Public Property PbfCode() As String
        Get
            Return _pbfCode
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws when the current user may not write the property;
            ' the same pattern repeats in the setters below.
            CanWriteProperty("PbfCode", True)
            If value Is Nothing Then value = String.Empty
            ' Only a differing value calls PropertyHasChanged, which marks the object dirty so
            ' Save will write; assigning the same text leaves Save a no-op.
            If Not _pbfCode.Equals(value) Then
                _pbfCode = value
                PropertyHasChanged("PbfCode")
            End If
        End Set
    End Property
    Function GetPbfInfo() As PBFInfo
        Return PBFInfoList.GetPBFInfo(_pbfCode)
    End Function

    Public Property Reference() As String
        Get
            Return _reference
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Reference", True)
            If value Is Nothing Then value = String.Empty
            If Not _reference.Equals(value) Then
                _reference = value
                PropertyHasChanged("Reference")
            End If
        End Set
    End Property

    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Version", True)
            If value Is Nothing Then value = String.Empty
            If Not _version.Equals(value) Then
                _version = value
                PropertyHasChanged("Version")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Unlike most setters, Descriptn and Status do not check write permission, so any
            ' caller may change them.
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    Public Property Data() As String
        Get
            Return _data
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Data", True)
            ' Expected to hold uncompressed text; Save does the compression.
            If value Is Nothing Then value = String.Empty
            If Not _data.Equals(value) Then
                _data = value
                PropertyHasChanged("Data")
            End If
        End Set
    End Property

    Public Property CellNotes() As String
        Get
            Return _cellNotes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CellNotes", True)
            If value Is Nothing Then value = String.Empty
            If Not _cellNotes.Equals(value) Then
                _cellNotes = value
                PropertyHasChanged("CellNotes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whatever is set here is replaced in the database by the current date on insert or update,
    ''' because the parameters use Now.
    ''' </summary>
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            ' Compares through SmartDate.Equals with the text, then stores the text and leaves
            ' parsing to SmartDate.
            If Not _updated.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Public Property UpdatedTime() As String
        Get
            Return _updatedTime.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatedTime", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedTime.Equals(value) Then
                _updatedTime.Text = value
                PropertyHasChanged("UpdatedTime")
            End If
        End Set
    End Property

    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property

    Public Property WorkStation() As String
        Get
            Return _workStation
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkStation", True)
            If value Is Nothing Then value = String.Empty
            If Not _workStation.Equals(value) Then
                _workStation = value
                PropertyHasChanged("WorkStation")
            End If
        End Set
    End Property

    Public Property Locked() As String
        Get
            Return _locked
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Locked", True)
            If value Is Nothing Then value = String.Empty
            If Not _locked.Equals(value) Then
                _locked = value
                PropertyHasChanged("Locked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The record counts as locked only when Locked is Y in any case; any other text, including
    ''' empty, means unlocked.
    ''' </summary>
    Public Function IsLocked() As Boolean
        Return _locked.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Property Flag1() As String
        Get
            Return _flag1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag1", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag1.Equals(value) Then
                _flag1 = value
                PropertyHasChanged("Flag1")
            End If
        End Set
    End Property

    Public Property Flag2() As String
        Get
            Return _flag2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag2", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag2.Equals(value) Then
                _flag2 = value
                PropertyHasChanged("Flag2")
            End If
        End Set
    End Property

    Public Property Flag3() As String
        Get
            Return _flag3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag3", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag3.Equals(value) Then
                _flag3 = value
                PropertyHasChanged("Flag3")
            End If
        End Set
    End Property

    Public Property Flag4() As String
        Get
            Return _flag4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag4", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag4.Equals(value) Then
                _flag4 = value
                PropertyHasChanged("Flag4")
            End If
        End Set
    End Property

    Public Property Flag5() As String
        Get
            Return _flag5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag5", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag5.Equals(value) Then
                _flag5 = value
                PropertyHasChanged("Flag5")
            End If
        End Set
    End Property
    Public Property DocumentDate() As String
        Get
            Return _documentDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocumentDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _documentDate.Equals(value) Then
                _documentDate.Text = value
                PropertyHasChanged("DocumentDate")
            End If
        End Set
    End Property

    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Public Property ClientCode() As String
        Get
            Return _clientCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClientCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _clientCode.Equals(value) Then
                _clientCode = value
                PropertyHasChanged("ClientCode")
            End If
        End Set
    End Property

    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmplCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _emplCode.Equals(value) Then
                _emplCode = value
                PropertyHasChanged("EmplCode")
            End If
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    Public Property ContractCode() As String
        Get
            Return _contractCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContractCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _contractCode.Equals(value) Then
                _contractCode = value
                PropertyHasChanged("ContractCode")
            End If
        End Set
    End Property

    Public Property PartNo() As String
        Get
            Return _partNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _partNo.Equals(value) Then
                _partNo = value
                PropertyHasChanged("PartNo")
            End If
        End Set
    End Property

    Public Property BarCode() As String
        Get
            Return _barCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BarCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _barCode.Equals(value) Then
                _barCode = value
                PropertyHasChanged("BarCode")
            End If
        End Set
    End Property

    Public Property SerialNo() As String
        Get
            Return _serialNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SerialNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _serialNo.Equals(value) Then
                _serialNo = value
                PropertyHasChanged("SerialNo")
            End If
        End Set
    End Property

    Public Property DocValue1() As String
        Get
            ' Returns SignedText while the setter assigns plain Text; DocValue2 to DocValue5
            ' behave the same way.
            Return _docValue1.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _docValue1.Equals(value) Then
                _docValue1.Text = value
                PropertyHasChanged("DocValue1")
            End If
        End Set
    End Property

    Public Property DocValue2() As String
        Get
            Return _docValue2.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _docValue2.Equals(value) Then
                _docValue2.Text = value
                PropertyHasChanged("DocValue2")
            End If
        End Set
    End Property

    Public Property DocValue3() As String
        Get
            Return _docValue3.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _docValue3.Equals(value) Then
                _docValue3.Text = value
                PropertyHasChanged("DocValue3")
            End If
        End Set
    End Property

    Public Property DocValue4() As String
        Get
            Return _docValue4.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _docValue4.Equals(value) Then
                _docValue4.Text = value
                PropertyHasChanged("DocValue4")
            End If
        End Set
    End Property

    Public Property DocValue5() As String
        Get
            Return _docValue5.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _docValue5.Equals(value) Then
                _docValue5.Text = value
                PropertyHasChanged("DocValue5")
            End If
        End Set
    End Property

    Public ReadOnly Property ExcelFormat() As Boolean
        Get
            ' Format X in any case marks the record as holding a workbook; GetXls returns Nothing
            ' for every other format.
            Return _dataFormat.Equals("X", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Property Ref1() As String
        Get
            Return _ref1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ref1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ref1.Equals(value) Then
                _ref1 = value
                PropertyHasChanged("Ref1")
            End If
        End Set
    End Property

    Public Property Ref2() As String
        Get
            Return _ref2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ref2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ref2.Equals(value) Then
                _ref2 = value
                PropertyHasChanged("Ref2")
            End If
        End Set
    End Property

    Public Property Ref3() As String
        Get
            Return _ref3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ref3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ref3.Equals(value) Then
                _ref3 = value
                PropertyHasChanged("Ref3")
            End If
        End Set
    End Property

    Public Property Ref4() As String
        Get
            Return _ref4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ref4", True)
            If value Is Nothing Then value = String.Empty
            If Not _ref4.Equals(value) Then
                _ref4 = value
                PropertyHasChanged("Ref4")
            End If
        End Set
    End Property

    Public Property Ref5() As String
        Get
            Return _ref5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ref5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ref5.Equals(value) Then
                _ref5 = value
                PropertyHasChanged("Ref5")
            End If
        End Set
    End Property

    Public Property RawData() As String
        Get
            Return _rawData
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RawData", True)
            If value Is Nothing Then value = String.Empty
            If Not _rawData.Equals(value) Then
                _rawData = value
                PropertyHasChanged("RawData")
            End If
        End Set
    End Property

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' CSLA uses this id for object identity; new records all share 0 until they are inserted.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _formDataId
    End Function

    ''' <summary>
    ''' Compares by id against any object whose text converts to an integer. For id 40 and the
    ''' argument 42, or the text " 42 ", the result is -1. Non-numeric text makes the implicit
    ''' conversion throw.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer _
        Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim myNumber As Integer = ID.Trim
        If _formDataId < myNumber Then Return -1
        If _formDataId > myNumber Then Return 1
        Return 0
    End Function
#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Registers no rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Constructs the object directly, without the data portal or rule checks, leaving fields at
    ''' their defaults.
    ''' </summary>
    Public Shared Function BlankPFD() As PFD
        Return New PFD
    End Function

    ''' <summary>
    ''' Refuses an id that already exists in the current business entity's table, reporting it as a
    ''' SecurityException; otherwise DataPortal.Create runs DataPortal_Create locally. Id 0 is the
    ''' usual value for a record whose id is assigned on insert.
    ''' </summary>
    Public Shared Function NewPFD(ByVal pFormDataId As Integer) As PFD
        If KeyDuplicated(pFormDataId) Then _
            Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PFD")))

        Return DataPortal.Create(Of PFD) _
            (New Criteria(pFormDataId))
    End Function
    Public Shared Function NewBO(ID As String) As PFD
        ' Implicit conversion from the trimmed text; non-numeric text throws.
        Dim x As Integer = ID.Trim
        Return NewPFD(x)
    End Function

    ''' <summary>
    ''' After the fetch, _data is decompressed once, so every other member can treat it as plain
    ''' text. An id with no matching row returns an object that was never marked old.
    ''' </summary>
    Public Shared Function GetPFD(ByVal pFormDataId As Integer) As PFD
        Dim pfd As PFD = DataPortal.Fetch(Of PFD) _
            (New Criteria(pFormDataId))
        pfd._data = Compressor.Decompress(pfd._data)
        Return pfd
    End Function
    Public Shared Function GetBO(ID As String) As PFD
        Dim x As Integer = ID.Trim
        Return GetPFD(x)
    End Function

    Public Shared Sub DeletePFD(ByVal pFormDataId As Integer)
        ' The row is deleted first, so the audit entry is written only if the delete did not
        ' throw.
        DataPortal.Delete(New Criteria(pFormDataId))
        ALOG.Log("USER_FORM", pFormDataId, "Delete form", "Delete")
    End Sub

    ''' <summary>
    ''' Leaves an unchanged record untouched; otherwise sets the version to Hold and saves through
    ''' Save, which applies its own version rule.
    ''' </summary>
    Public Function Hold() As PFD
        If Not MyBase.IsDirty Then
            TextLogger.Log("form is not changed. no need to save")
            Return Me
        End If

        _version = "Hold"


        Return Save()
    End Function

    ''' <summary>
    ''' Writes the record if it has changed. The order matters: commit pending edits, drop the list
    ''' cache, stamp the work station, compress Data just for the base save, then restore plain text
    ''' and log. The returned object may be a different instance from this one, so callers should
    ''' keep the result.
    ''' </summary>
    Public Overrides Function Save() As PFD
        If Not MyBase.IsDirty Then
            TextLogger.Log("form is not changed. no need to save")
            Return Me
        End If


        ' A version matching Hold is replaced by 1 before writing.
        If _version.MatchesRegExp("Hold", True) Then
            _version = 1
        End If
        ' Invalid data stops the save with a ValidationException before anything is committed or
        ' compressed.
        If Not MyBase.IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PFD")))
        End If

        MyBase.ApplyEdit()
        PFDInfoList.InvalidateCache()

        ' Outside a web request the machine name is recorded; inside one, the client address is
        ' recorded.
        If System.Web.HttpContext.Current Is Nothing Then
            _workStation = My.Computer.Name
        Else
            _workStation = System.Web.HttpContext.Current.Request.UserHostAddress
        End If

        ' Compressed only for the write. Afterwards this instance and the returned one hold
        ' the uncompressed text again, even if the base save throws.
        Dim plainData As String = _data
        _data = Compressor.Compress(_data)
        Dim x As PFD = Nothing
        Try
            x = MyBase.Save()
        Finally
            _data = plainData
        End Try
        x._data = plainData
        ' Logged only after a successful save; an exception above skips it.
        ALOG.Log(Me, "SaveForm", "", Nothing)
        Return x
    End Function

    ''' <summary>
    ''' Produces an unsaved copy through CSLA's Clone, then resets id, ownership, status, lock,
    ''' flags and version so the copy inserts as a fresh record. With CalculateNextSeq, a reference
    ''' generated from the form's report template is written into the Reference cell of the clone's
    ''' workbook.
    ''' </summary>
    Public Function ClonePFD(ByVal ID As String, Optional ByVal CalculateNextSeq As Boolean = False) As PFD
        Dim clone As PFD = MyBase.Clone()

        clone._formDataId = 0
        clone._updatedBy = Context.velvatixContext.CurrentUserCode
        clone.Status = String.Empty
        clone._locked = String.Empty
        clone.WorkStation = My.Computer.Name
        clone.Flag1 = String.Empty
        clone.Flag2 = String.Empty
        clone.Flag3 = String.Empty
        clone.Flag4 = String.Empty
        clone.Flag5 = String.Empty
        clone.Version = String.Empty

        If CalculateNextSeq Then
            Dim next_ref As String = RunCreateEmptyExcel()

            If next_ref IsNot Nothing Then
                Dim xls As XlsFile = clone.GetXls
                xls.WriteCellValue("Reference", next_ref)
            End If
        End If

        ' MarkNew makes the next save an insert, and id 0 lets that insert assign a new id.
        clone.MarkNew()
        clone.ValidationRules.CheckRules()
        clone.ApplyEdit()
        Return clone
    End Function
    ''' <summary>
    ''' Generates the form's report template in memory and reads its named ranges. The name
    ''' Reference is tried first, then REFERENCE; Nothing means neither exists.
    ''' </summary>
    Private Function RunCreateEmptyExcel() As String
        Dim xls2 As New XlsFile(True)
        FlexelReporter.CreateReportInMemory(xls2, GetPbfInfo.ReportTemplate, Nothing)

        Dim dic = XlsExtensions.GetSingleNameRange2Dic(xls2)
        Dim next_ref As String = dic.GetValueByKey("Reference", Nothing)
        If next_ref Is Nothing Then
            next_ref = dic.GetValueByKey("REFERENCE", Nothing)
        End If
        Return next_ref
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the calling side. Creation only checks validation rules and
    ''' leaves fields unset.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cm = ConnectionManager.GetManager()
            Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                ' The id is an integer taken from Criteria, so it is placed into the query text
                ' directly.
                cmd.CommandText = <SqlText>SELECT * FROM velvatix_FORM_DATA<%= _DTB %> WHERE FORM_DATA_ID = <%= criteria._formDataId %></SqlText>.Value.Trim()

                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader())
                    ' When no row matches, the object is not marked old and stays a new record.
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies one row into fields without going through property setters, so there are no
    ''' permission checks or dirty marks. Text columns have trailing spaces trimmed, while
    ''' DATA_FORMAT is taken as is. Integer date and time columns are assigned to the Text of
    ''' SmartDate and SmartTime.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _formDataId = dr.GetInt32("FORM_DATA_ID")
        _pbfCode = dr.GetString("PBF_CODE").TrimEnd
        _reference = dr.GetString("REFERENCE").TrimEnd
        _version = dr.GetString("VERSION").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        _data = dr.GetString("DATA").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedTime.Text = dr.GetInt32("UPDATED_TIME")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _workStation = dr.GetString("WORK_STATION").TrimEnd
        _locked = dr.GetString("LOCKED").TrimEnd
        _flag1 = dr.GetString("FLAG1").TrimEnd
        _flag2 = dr.GetString("FLAG2").TrimEnd
        _flag3 = dr.GetString("FLAG3").TrimEnd
        _flag4 = dr.GetString("FLAG4").TrimEnd
        _flag5 = dr.GetString("FLAG5").TrimEnd
        _documentDate.Text = dr.GetInt32("DOCUMENT_DATE")
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _clientCode = dr.GetString("CLIENT_CODE").TrimEnd
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _contractCode = dr.GetString("CONTRACT_CODE").TrimEnd
        _partNo = dr.GetString("PART_NO").TrimEnd
        _barCode = dr.GetString("BAR_CODE").TrimEnd
        _serialNo = dr.GetString("SERIAL_NO").TrimEnd
        _docValue1.Text = dr.GetDecimal("DOC_VALUE1")
        _docValue2.Text = dr.GetDecimal("DOC_VALUE2")
        _docValue3.Text = dr.GetDecimal("DOC_VALUE3")
        _docValue4.Text = dr.GetDecimal("DOC_VALUE4")
        _docValue5.Text = dr.GetDecimal("DOC_VALUE5")
        _dataFormat = dr.GetString("DATA_FORMAT")
        _ref1 = dr.GetString("REF1").TrimEnd
        _ref2 = dr.GetString("REF2").TrimEnd
        _ref3 = dr.GetString("REF3").TrimEnd
        _ref4 = dr.GetString("REF4").TrimEnd
        _ref5 = dr.GetString("REF5").TrimEnd
        _cellNotes = dr.GetString("CELL_NOTES").TrimEnd
    End Sub

    ''' <summary>
    ''' Inserts the row, allocating the id in one of two ways depending on _isIdentity.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cm = ConnectionManager.GetManager()

            If Not _isIdentity Then
                SyncLock _lockObj
                    Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = <Script>SELECT MAX(FORM_DATA_ID) FROM velvatix_FORM_DATA<%= _DTB %></Script>.Value.Trim

                        ' The next id is one above the highest existing id; with a highest id of
                        ' 41, the new record gets 42.
                        _formDataId = DNz(cmd.ExecuteScalar, 0).ToInteger + 1
                    End Using

                    Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                        cmd.CommandType = CommandType.StoredProcedure
                        ' Procedure set 1 receives the id as input, whereas set 2 in the other
                        ' branch returns it.
                        cmd.CommandText = String.Format("velvatix_PFD1{0}_Insert", _DTB)
                        AddInsertParameters(cmd)
                        cmd.ExecuteNonQuery()
                    End Using
                End SyncLock


            Else
                Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("velvatix_PFD2{0}_Insert", _DTB)
                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                    ' Reads back the id the database assigned, through the output parameter.
                    _formDataId = cmd.Parameters("@FORM_DATA_ID").Value
                End Using
            End If

        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        If _isIdentity Then
            cm.Parameters.AddWithValue("@FORM_DATA_ID", _formDataId).Direction = ParameterDirection.Output
        Else
            cm.Parameters.AddWithValue("@FORM_DATA_ID", _formDataId)
        End If
        AddInsertUpdateParameters(cm)
    End Sub
    Private Sub AddUpdateParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@FORM_DATA_ID", _formDataId)
        AddInsertUpdateParameters(cm)
    End Sub
    Private Sub AddInsertUpdateParameters(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@PBF_CODE", _pbfCode.Trim)
        cm.Parameters.AddWithValue("@REFERENCE", _reference.Trim)
        cm.Parameters.AddWithValue("@VERSION", _version.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        ' Data is passed untrimmed because at this point it holds the compressed text.
        cm.Parameters.AddWithValue("@DATA", _data)
        ' The updated date and time always come from the clock at save time, and the Updated and
        ' UpdatedTime properties are ignored; for example, 14:05:09 is sent as 140509.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_TIME", String.Format("{0:HHmmss}", Now))
        cm.Parameters.AddWithValue("@UPDATED_BY", Nz(_updatedBy, Context.velvatixContext.CurrentUserCode))
        cm.Parameters.AddWithValue("@WORK_STATION", _workStation.Trim)
        cm.Parameters.AddWithValue("@LOCKED", _locked.Trim)
        cm.Parameters.AddWithValue("@FLAG1", _flag1.Trim)
        cm.Parameters.AddWithValue("@FLAG2", _flag2.Trim)
        cm.Parameters.AddWithValue("@FLAG3", _flag3.Trim)
        cm.Parameters.AddWithValue("@FLAG4", _flag4.Trim)
        cm.Parameters.AddWithValue("@FLAG5", _flag5.Trim)
        cm.Parameters.AddWithValue("@DOCUMENT_DATE", _documentDate.DBValue)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@CLIENT_CODE", _clientCode.Trim)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_CODE", _contractCode.Trim)
        cm.Parameters.AddWithValue("@PART_NO", _partNo.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@SERIAL_NO", _serialNo.Trim)
        cm.Parameters.AddWithValue("@DOC_VALUE1", _docValue1.DBValue)
        cm.Parameters.AddWithValue("@DOC_VALUE2", _docValue2.DBValue)
        cm.Parameters.AddWithValue("@DOC_VALUE3", _docValue3.DBValue)
        cm.Parameters.AddWithValue("@DOC_VALUE4", _docValue4.DBValue)
        cm.Parameters.AddWithValue("@DOC_VALUE5", _docValue5.DBValue)
        cm.Parameters.AddWithValue("@DATA_FORMAT", _dataFormat)
        cm.Parameters.AddWithValue("@REF1", _ref1.Trim)
        cm.Parameters.AddWithValue("@REF2", _ref2.Trim)
        cm.Parameters.AddWithValue("@REF3", _ref3.Trim)
        cm.Parameters.AddWithValue("@REF4", _ref4.Trim)
        cm.Parameters.AddWithValue("@REF5", _ref5.Trim)
        cm.Parameters.AddWithValue("@CELL_NOTES", _cellNotes.Trim)

    End Sub
    ''' <summary>
    ''' Updates run under the same lock as id allocation, so an update does not overlap an
    ''' in-process MAX+1 insert.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        Using cm = ConnectionManager.GetManager()
            SyncLock _lockObj
                Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("velvatix_PFD1{0}_Update", _DTB)
                    AddUpdateParameters(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Using
    End Sub

    ''' <summary>
    ''' Deletes this object's own row through the criteria-based delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_formDataId))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cm = ConnectionManager.GetManager()
            Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()
                cmd.CommandText = <SqlText>DELETE velvatix_FORM_DATA<%= _DTB %> WHERE FORM_DATA_ID = <%= criteria._formDataId %></SqlText>.Value.Trim()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete( _
        ByVal e As Csla.DataPortalEventArgs)
        ' Only the server side clears the cache, so the process that holds the data also drops its
        ' cached list.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PFDInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Converts the id text with ToInteger and checks the current business entity's table.
    ''' </summary>
    Public Shared Function Exists(ByVal pFormDataId As String) As Boolean
        Return KeyDuplicated(pFormDataId.ToInteger)
    End Function

    Public Shared Function KeyDuplicated(ByVal pFormDataId As Integer) As Boolean

        ' Counts rows with this id; any count above zero means the id is taken.
        Dim cmd As String = <SqlText>SELECT COUNT(*) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE FORM_DATA_ID =<%= pFormDataId %></SqlText>.Value.Trim()
        Return SQLCommander.GetScalarInteger(cmd, "") > 0
    End Function
#End Region

    ''' <summary>
    ''' Serializable so it can travel through the data portal; it carries only the id.
    ''' </summary>
    <System.Serializable()> _
    Private Class Criteria
        Public _formDataId As Integer
        Public Sub New(ByVal pFormDataId As Integer)
            _formDataId = pFormDataId
        End Sub
    End Class

End Class
