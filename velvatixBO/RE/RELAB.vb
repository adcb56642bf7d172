' Keeps one record of twenty-five string settings for each context code, stored as a single
' compressed XML element in the velvatix_RFMSCs table under the table code ZRL. The constructor
' captures the context code into _DTB, and every data access filters on it. The shared factories
' route through the CSLA DataPortal to DataPortal_Create, to DataPortal_Fetch or to the nested
' ExistsCommand. Fetch decompresses the stored text, parses it and copies each XML attribute into
' its backing field. Save goes through DataPortal_Insert or DataPortal_Update, which rebuild the
' same attributes, compress them and pass them to velvatix_RFMSC_InsertUpdate. NewRELabels refuses
' to run once a row exists, so callers create the record once and load it afterwards with GetLBL.
Imports System.Linq
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Xml.Linq

Namespace RE
''' <summary>
''' Implements IGenPartObject so generic code can load the object through GetBO and list its
''' commands; the ID arguments those calls pass are not used to select data.
''' </summary>
<Serializable()> _
Public Class RELAB
    Inherits BusinessBase(Of RELAB)
    Implements IGenPartObject, IComparable
    ''' <summary>
    ''' Context code read from velvatixContext.CurrentBECode when the instance is constructed.
    ''' DataPortal_Fetch matches it against both VELVATIX_DB and KEY_FIELDS, and DataPortal_Insert
    ''' writes it back, so the object reads and writes the row of the context it was built in.
    ''' </summary>
    Private _DTB As String = String.Empty

#Region "Properties"
    ''' <summary>
    ''' Value stored in VELVATIX_TB that keeps these rows apart from the other rows in
    ''' velvatix_RFMSCs; Fetch, Insert and ExistsCommand all filter or write with it.
    ''' </summary>
    Public Const ZRL As String = "ZRL"

    Private _ctrExtDesc0 As String = String.Empty
    ''' <summary>
    ''' Each of the ten CtrExtDesc setters follows the same pattern. CanWriteProperty with True
    ''' throws when the current user may not write the property, and Nothing becomes an empty
    ''' string. PropertyHasChanged marks the object dirty and reruns its rules, but it fires only
    ''' when the value really differs, so assigning the same text leaves IsDirty unchanged.
    ''' </summary>
    Public Property CtrExtDesc0() As String
        Get
            Return _ctrExtDesc0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc0.Equals(value) Then
                _ctrExtDesc0 = value
                PropertyHasChanged("CtrExtDesc0")
            End If
        End Set
    End Property
    Private _ctrExtDesc1 As String = String.Empty
    Public Property CtrExtDesc1() As String
        Get
            Return _ctrExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc1.Equals(value) Then
                _ctrExtDesc1 = value
                PropertyHasChanged("CtrExtDesc1")
            End If
        End Set
    End Property
    Private _ctrExtDesc2 As String = String.Empty
    Public Property CtrExtDesc2() As String
        Get
            Return _ctrExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc2.Equals(value) Then
                _ctrExtDesc2 = value
                PropertyHasChanged("CtrExtDesc2")
            End If
        End Set
    End Property
    Private _ctrExtDesc3 As String = String.Empty
    Public Property CtrExtDesc3() As String
        Get
            Return _ctrExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc3.Equals(value) Then
                _ctrExtDesc3 = value
                PropertyHasChanged("CtrExtDesc3")
            End If
        End Set
    End Property
    Private _ctrExtDesc4 As String = String.Empty
    Public Property CtrExtDesc4() As String
        Get
            Return _ctrExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc4.Equals(value) Then
                _ctrExtDesc4 = value
                PropertyHasChanged("CtrExtDesc4")
            End If
        End Set
    End Property
    Private _ctrExtDesc5 As String = String.Empty
    Public Property CtrExtDesc5() As String
        Get
            Return _ctrExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc5.Equals(value) Then
                _ctrExtDesc5 = value
                PropertyHasChanged("CtrExtDesc5")
            End If
        End Set
    End Property
    Private _ctrExtDesc6 As String = String.Empty
    Public Property CtrExtDesc6() As String
        Get
            Return _ctrExtDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc6.Equals(value) Then
                _ctrExtDesc6 = value
                PropertyHasChanged("CtrExtDesc6")
            End If
        End Set
    End Property
    Private _ctrExtDesc7 As String = String.Empty
    Public Property CtrExtDesc7() As String
        Get
            Return _ctrExtDesc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc7.Equals(value) Then
                _ctrExtDesc7 = value
                PropertyHasChanged("CtrExtDesc7")
            End If
        End Set
    End Property
    Private _ctrExtDesc8 As String = String.Empty
    Public Property CtrExtDesc8() As String
        Get
            Return _ctrExtDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc8.Equals(value) Then
                _ctrExtDesc8 = value
                PropertyHasChanged("CtrExtDesc8")
            End If
        End Set
    End Property
    Private _ctrExtDesc9 As String = String.Empty
    Public Property CtrExtDesc9() As String
        Get
            Return _ctrExtDesc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc9.Equals(value) Then
                _ctrExtDesc9 = value
                PropertyHasChanged("CtrExtDesc9")
            End If
        End Set
    End Property

    Private _proPrice1 As String = String.Empty
    ''' <summary>
    ''' The five ProPrice setters make no CanWriteProperty call, so no per-property write check
    ''' applies to them; they still turn Nothing into an empty string and raise PropertyHasChanged
    ''' only on a real change. Values are kept as text, not as numbers.
    ''' </summary>
    Public Property ProPrice1() As String
        Get
            Return _proPrice1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _proPrice1.Equals(value) Then
                _proPrice1 = value
                PropertyHasChanged("ProPrice1")
            End If
        End Set
    End Property

    Private _proPrice2 As String = String.Empty
    Public Property ProPrice2() As String
        Get
            Return _proPrice2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _proPrice2.Equals(value) Then
                _proPrice2 = value
                PropertyHasChanged("ProPrice2")
            End If
        End Set
    End Property

    Private _proPrice3 As String = String.Empty
    Public Property ProPrice3() As String
        Get
            Return _proPrice3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _proPrice3.Equals(value) Then
                _proPrice3 = value
                PropertyHasChanged("ProPrice3")
            End If
        End Set
    End Property

    Private _proPrice4 As String = String.Empty
    Public Property ProPrice4() As String
        Get
            Return _proPrice4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _proPrice4.Equals(value) Then
                _proPrice4 = value
                PropertyHasChanged("ProPrice4")
            End If
        End Set
    End Property

    Private _proPrice As String = String.Empty
    Public Property ProPrice() As String
        Get
            Return _proPrice
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _proPrice.Equals(value) Then
                _proPrice = value
                PropertyHasChanged("ProPrice")
            End If
        End Set
    End Property

    Private _proExtDesc0 As String = String.Empty
    ''' <summary>
    ''' The ProExtDesc0 to ProExtDesc9 setters repeat the CtrExtDesc pattern, write check included;
    ''' each backing field's name is also its XML attribute name in DataPortal_Fetch and
    ''' DataPortal_Insert.
    ''' </summary>
    Public Property ProExtDesc0() As String
        Get
            Return _proExtDesc0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc0.Equals(value) Then
                _proExtDesc0 = value
                PropertyHasChanged("ProExtDesc0")
            End If
        End Set
    End Property
    Private _proExtDesc1 As String = String.Empty
    Public Property ProExtDesc1() As String
        Get
            Return _proExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc1.Equals(value) Then
                _proExtDesc1 = value
                PropertyHasChanged("ProExtDesc1")
            End If
        End Set
    End Property
    Private _proExtDesc2 As String = String.Empty
    Public Property ProExtDesc2() As String
        Get
            Return _proExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc2.Equals(value) Then
                _proExtDesc2 = value
                PropertyHasChanged("ProExtDesc2")
            End If
        End Set
    End Property
    Private _proExtDesc3 As String = String.Empty
    Public Property ProExtDesc3() As String
        Get
            Return _proExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc3.Equals(value) Then
                _proExtDesc3 = value
                PropertyHasChanged("ProExtDesc3")
            End If
        End Set
    End Property
    Private _proExtDesc4 As String = String.Empty
    Public Property ProExtDesc4() As String
        Get
            Return _proExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc4.Equals(value) Then
                _proExtDesc4 = value
                PropertyHasChanged("ProExtDesc4")
            End If
        End Set
    End Property
    Private _proExtDesc5 As String = String.Empty
    Public Property ProExtDesc5() As String
        Get
            Return _proExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc5.Equals(value) Then
                _proExtDesc5 = value
                PropertyHasChanged("ProExtDesc5")
            End If
        End Set
    End Property
    Private _proExtDesc6 As String = String.Empty
    Public Property ProExtDesc6() As String
        Get
            Return _proExtDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc6.Equals(value) Then
                _proExtDesc6 = value
                PropertyHasChanged("ProExtDesc6")
            End If
        End Set
    End Property
    Private _proExtDesc7 As String = String.Empty
    Public Property ProExtDesc7() As String
        Get
            Return _proExtDesc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc7.Equals(value) Then
                _proExtDesc7 = value
                PropertyHasChanged("ProExtDesc7")
            End If
        End Set
    End Property
    Private _proExtDesc8 As String = String.Empty
    Public Property ProExtDesc8() As String
        Get
            Return _proExtDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc8.Equals(value) Then
                _proExtDesc8 = value
                PropertyHasChanged("ProExtDesc8")
            End If
        End Set
    End Property
    Private _proExtDesc9 As String = String.Empty
    Public Property ProExtDesc9() As String
        Get
            Return _proExtDesc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProExtDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _proExtDesc9.Equals(value) Then
                _proExtDesc9 = value
                PropertyHasChanged("ProExtDesc9")
            End If
        End Set
    End Property


  ''' <summary>
  ''' Holds the uncompressed XML text. DataPortal_Fetch fills it from the stored column before
  ''' parsing, and DataPortal_Insert fills it from the built element before compressing.
  ''' </summary>
  Private _data As String = String.Empty

#End Region


  ''' <summary>
  ''' Returns the same constant for every instance, because the record is chosen by the context code
  ''' rather than by any key held in the object.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("RELAB")
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim other As String = IDObject.ToString()
    Return 0
  End Function

#Region "Factory Methods"

  ''' <summary>
  ''' Private so instances come only from the factories or from the DataPortal, which creates
  ''' objects through this constructor. Because _DTB is read here, a fetch run on the data portal
  ''' side takes the code from the context there.
  ''' </summary>
  Private Sub New()
    _DTB = velvatixContext.CurrentBECode()
    ' Prevent direct creation
  End Sub

  ''' <summary>
  ''' Returns an instance without going through the DataPortal: no rules are checked and no row is
  ''' read, so every property starts empty.
  ''' </summary>
  Public Shared Function BlankLBL() As RELAB
    Return New RELAB
  End Function

  ''' <summary>
  ''' Creates a new record only when none exists for the context code. If ExistsCommand finds a ZRL
  ''' row, it throws SecurityException with the localized NOACCESS text formatted with the RELabels
  ''' name. The create path runs DataPortal_Create locally and reads nothing from the database.
  ''' </summary>
  Public Shared Function NewRELabels() As RELAB
    If KeyDuplicated() Then
      Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("RELabels")))
    End If
    Return DataPortal.Create(Of RELAB)(New Criteria)
  End Function

  ''' <summary>
  ''' The ID argument is ignored because each context code has one record, so this forwards to
  ''' NewRELabels and keeps its duplicate check.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As RELAB
    Return RELAB.NewRELabels
  End Function

  ''' <summary>
  ''' Loads the record for the current context code through DataPortal_Fetch. When no matching row
  ''' exists, an object is still returned, with every property empty.
  ''' </summary>
  Public Shared Function GetLBL() As RELAB
    Return DataPortal.Fetch(Of RELAB)(New Criteria)
  End Function
  ''' <summary>
  ''' Ignores ID for the same reason as NewBO and forwards to GetLBL.
  ''' </summary>
  Public Shared Function GetBO(ByVal ID As String) As RELAB
    Return RELAB.GetLBL
  End Function

  Public Shared Sub DeletePOLabels()
    DataPortal.Delete(New Criteria)
  End Sub

#End Region

#Region "Persistence Overrides"
  ''' <summary>
  ''' Throws on an unchanged object instead of returning it, so callers should check IsDirty first.
  ''' A dirty object whose IsSavable is false, for example because a rule is broken, fails with the
  ''' INVALID message. ApplyEdit commits any open BeginEdit level before the base Save sends the
  ''' object to DataPortal_Insert when it is new, or to DataPortal_Update otherwise.
  ''' </summary>
  Public Overrides Function Save() As RELAB
    If Not Me.IsDirty Then
      Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    End If

    If Not Me.IsSavable Then
      Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("RELabels")))
    End If
    Me.ApplyEdit()
    Return MyBase.Save()
  End Function

  ''' <summary>
  ''' RunLocal keeps creation on the client. Nothing is read and the fields stay empty; CheckRules
  ''' evaluates whatever validation rules the object has, so IsValid is current before the first
  ''' edit.
  ''' </summary>
  <RunLocal()> _
  Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    Me.ValidationRules.CheckRules()
  End Sub

  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    ' Criteria carries nothing; the row is picked by _DTB, set in the constructor.
    Using dc = ContextManager(Of REF_DATADataContext).GetDataContext
      ' Take 1 limits the query to one row, matching the context code in both VELVATIX_DB and
      ' KEY_FIELDS under table code ZRL. With no match, the loop body never runs and all
      ' properties stay empty.
      Dim q As IQueryable(Of velvatix_RFMSC) = (From _HRLab In dc.DataContext.velvatix_RFMSCs _
        Where _HRLab.VELVATIX_DB = _DTB AndAlso _HRLab.VELVATIX_TB = ZRL AndAlso _
          _HRLab.KEY_FIELDS = _DTB _
          Take 1)

      For Each _HRLab As velvatix_RFMSC In q
        ' Trailing whitespace is trimmed from the stored column before decompression. Decompress
        ' sits outside the Try, so a failure there reaches the caller instead of being logged.
        _data = _HRLab.PSM_DATA.TrimEnd
        _data = Compressor.Decompress(_data)
        Try
          ' Every attribute name read here must match one written in DataPortal_Insert. A missing
          ' attribute gives Nothing from the @ axis and is passed through Nz with String.Empty
          ' before Trim.
          Dim xhline As XElement = XElement.Parse(_data)
          ' Fields are assigned directly rather than through the setters, so loading neither
          ' checks write permissions nor marks the object dirty.
          _proExtDesc0 = Nz(xhline.@_proExtDesc0, String.Empty).Trim
          _proExtDesc1 = Nz(xhline.@_proExtDesc1, String.Empty).Trim
          _proExtDesc2 = Nz(xhline.@_proExtDesc2, String.Empty).Trim
          _proExtDesc3 = Nz(xhline.@_proExtDesc3, String.Empty).Trim
          _proExtDesc4 = Nz(xhline.@_proExtDesc4, String.Empty).Trim
          _proExtDesc5 = Nz(xhline.@_proExtDesc5, String.Empty).Trim
          _proExtDesc6 = Nz(xhline.@_proExtDesc6, String.Empty).Trim
          _proExtDesc7 = Nz(xhline.@_proExtDesc7, String.Empty).Trim
          _proExtDesc8 = Nz(xhline.@_proExtDesc8, String.Empty).Trim
          _proExtDesc9 = Nz(xhline.@_proExtDesc9, String.Empty).Trim
          _proPrice1 = Nz(xhline.@_proPrice1, String.Empty).Trim
          _proPrice2 = Nz(xhline.@_proPrice2, String.Empty).Trim
          _proPrice3 = Nz(xhline.@_proPrice3, String.Empty).Trim
          _proPrice4 = Nz(xhline.@_proPrice4, String.Empty).Trim
          _proPrice = Nz(xhline.@_proPrice, String.Empty).Trim
          _ctrExtDesc0 = Nz(xhline.@_ctrExtDesc0, String.Empty).Trim
          _ctrExtDesc1 = Nz(xhline.@_ctrExtDesc1, String.Empty).Trim
          _ctrExtDesc2 = Nz(xhline.@_ctrExtDesc2, String.Empty).Trim
          _ctrExtDesc3 = Nz(xhline.@_ctrExtDesc3, String.Empty).Trim
          _ctrExtDesc4 = Nz(xhline.@_ctrExtDesc4, String.Empty).Trim
          _ctrExtDesc5 = Nz(xhline.@_ctrExtDesc5, String.Empty).Trim
          _ctrExtDesc6 = Nz(xhline.@_ctrExtDesc6, String.Empty).Trim
          _ctrExtDesc7 = Nz(xhline.@_ctrExtDesc7, String.Empty).Trim
          _ctrExtDesc8 = Nz(xhline.@_ctrExtDesc8, String.Empty).Trim
          _ctrExtDesc9 = Nz(xhline.@_ctrExtDesc9, String.Empty).Trim
        Catch ex As Exception
          ' Malformed XML is logged and swallowed. Parsing fails before any field is assigned, so
          ' the object comes back with all properties empty and no error is raised.
          TextLogger.Log(ex)
        End Try
      Next
    End Using
  End Sub

  ''' <summary>
  ''' Builds one XML element named dt whose attributes carry all twenty-five trimmed field values.
  ''' It stores the element's text in _data, compresses it and writes it with
  ''' velvatix_RFMSC_InsertUpdate. The With block is used only by the ._data assignment.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()

    Using dc = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim db As String = _DTB
      With Me
        Dim xhline = <dt
                       _proExtDesc0=<%= _proExtDesc0.Trim %>
                       _proExtDesc1=<%= _proExtDesc1.Trim %>
                       _proExtDesc2=<%= _proExtDesc2.Trim %>
                       _proExtDesc3=<%= _proExtDesc3.Trim %>
                       _proExtDesc4=<%= _proExtDesc4.Trim %>
                       _proExtDesc5=<%= _proExtDesc5.Trim %>
                       _proExtDesc6=<%= _proExtDesc6.Trim %>
                       _proExtDesc7=<%= _proExtDesc7.Trim %>
                       _proExtDesc8=<%= _proExtDesc8.Trim %>
                       _proExtDesc9=<%= _proExtDesc9.Trim %>
                       _proPrice1=<%= _proPrice1.Trim %>
                       _proPrice2=<%= _proPrice2.Trim %>
                       _proPrice3=<%= _proPrice3.Trim %>
                       _proPrice4=<%= _proPrice4.Trim %>
                       _proPrice=<%= _proPrice.Trim %>
                       _ctrExtDesc0=<%= _ctrExtDesc0.Trim %>
                       _ctrExtDesc1=<%= _ctrExtDesc1.Trim %>
                       _ctrExtDesc2=<%= _ctrExtDesc2.Trim %>
                       _ctrExtDesc3=<%= _ctrExtDesc3.Trim %>
                       _ctrExtDesc4=<%= _ctrExtDesc4.Trim %>
                       _ctrExtDesc5=<%= _ctrExtDesc5.Trim %>
                       _ctrExtDesc6=<%= _ctrExtDesc6.Trim %>
                       _ctrExtDesc7=<%= _ctrExtDesc7.Trim %>
                       _ctrExtDesc8=<%= _ctrExtDesc8.Trim %>
                       _ctrExtDesc9=<%= _ctrExtDesc9.Trim %>
                       />
        ._data = xhline.ToString

        ' Passes _DTB twice together with ZRL, the same values DataPortal_Fetch filters on, then
        ' an empty string, Today passed through ToSunDate, and the compressed XML; the procedure's
        ' result is not inspected.
        dc.DataContext.velvatix_RFMSC_InsertUpdate(Me._DTB, ZRL, db, String.Empty, Today.ToSunDate, Compressor.Compress(_data))

      End With
    End Using

  End Sub

  ''' <summary>
  ''' Existing objects are written exactly as new ones, both through velvatix_RFMSC_InsertUpdate, so
  ''' each save rewrites the whole stored XML.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria)
  End Sub

  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

  End Sub

#End Region
#Region "Methods"

  ''' <summary>
  ''' Gives the same answer as KeyDuplicated, for callers that only want to know whether the record
  ''' is there.
  ''' </summary>
  Public Shared Function Exists() As Boolean
    Return KeyDuplicated()
  End Function

  ''' <summary>
  ''' Runs ExistsCommand through the DataPortal and returns its flag; NewRELabels calls this before
  ''' every create.
  ''' </summary>
  Public Shared Function KeyDuplicated() As Boolean
    Dim dc As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)

    Return dc.Exists
  End Function

#End Region

#Region "Criteria"
  ''' <summary>
  ''' Has no members; it only selects which DataPortal method runs, while the row key comes from
  ''' _DTB.
  ''' </summary>
  <Serializable()> _
    Private Class Criteria
  End Class
#End Region

#Region "Exists Command"
  ''' <summary>
  ''' Command that checks whether any ZRL row exists for the context code captured in its
  ''' constructor.
  ''' </summary>
  <Serializable()> _
  Private Class ExistsCommand
    Inherits CommandBase

    ''' <summary>
    ''' Set on the caller's side in the constructor; it travels with the serialized command, so
    ''' DataPortal_Execute uses the caller's context code.
    ''' </summary>
    Public _DTB As String = String.Empty

    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists

      End Get
    End Property

    Public Sub New()
      _DTB = velvatixContext.CurrentBECode()
    End Sub

    Protected Overrides Sub DataPortal_Execute()
      Using dc = ContextManager(Of REF_DATADataContext).GetDataContext
        ' This filter does not check KEY_FIELDS, unlike DataPortal_Fetch, so any ZRL row stored
        ' for the code counts.
        Dim q = From _row In dc.DataContext.velvatix_RFMSCs _
                    Where _row.VELVATIX_DB = Me._DTB AndAlso _row.VELVATIX_TB = ZRL
        ' Count over the filtered rows sets mExists, which the Exists property then reports to
        ' KeyDuplicated.
        mExists = q.Count > 0
      End Using
    End Sub

    Private mExists As Boolean

  End Class
#End Region
#Region "IGenPart Members"

  Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
    Return Me
  End Function

  ''' <summary>
  ''' Passes id to GetBO, which ignores it, so every call loads the current context's record.
  ''' </summary>
  Public Function getBO1(ByVal id As String) As Object
    Return RELAB.GetBO(id)
  End Function

  Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
    Return getBO1(id)
  End Function

  ''' <summary>
  ''' Returns a one-element array, so Amend is the only command offered.
  ''' </summary>
  Public Function myCommands() As String() Implements IGenPartObject.myCommands
    Dim s(0) As String
    s(0) = "Amend"
    Return s
  End Function

  Public Function myFullName() As String Implements IGenPartObject.myFullName
    Return GetType(RELAB).ToString
  End Function

  Public Function myName() As String Implements IGenPartObject.myName
    Return GetType(RELAB).ToString.Leaf
  End Function

  Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    Return Nothing
  End Function


#End Region

End Class
End Namespace
