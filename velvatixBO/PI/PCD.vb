' Implements a CSLA editable business object for one record keyed by a code. The record is stored
' as a row in the shared velvatix_RFMSC table, tagged with the "PCE" table value and the database
' code captured when the object is constructed. Scalar fields are packed into and read back from
' the row's KEY_FIELDS, LOOKUP and PSM_DATA strings through ClassSchema(Of PCD)
' SetSubData/GetSubData. The criteria XML is parsed lazily into a SQLBuilder.QD cached in _Qd,
' which feeds IsDirty, IsValid and Save. Factories go through DataPortal, a nested ExistsCommand
' checks the database for the key before creation, and saves invalidate the PCDInfoList cache.
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports Csla
Namespace PI
<Serializable()> _
Public Class PCD
    Inherits BusinessBase(Of PCD)
    Implements IGenPartObject
    Implements IComparable

    ''' <summary>
    ''' Filled once by the private constructor from the current context. _DTB scopes every fetch and
    ''' delete, and it is the first argument of the insert/update call.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty

 
    ''' <summary>
    ''' This is the VELVATIX_TB value that separates these rows from other kinds in the shared
    ''' table. Fetch, delete, insert and ExistsCommand all use it, so changing it would orphan rows
    ''' that are already stored.
    ''' </summary>
    Friend Const STR_PCE As String = "PCE"
    
    Private _pcCode As String = String.Empty
Private _lookUp As String = String.Empty
Private _descriptn As String = String.Empty
Private _adjR As String = String.Empty
Private _adjI As String = String.Empty
''' <summary>
''' Kept as text; the IgnoreZeroQty property maps only "Y" (any case) to True, so empty or any other
''' stored value reads as False.
''' </summary>
Private _ignoreZeroQty As String = String.Empty
''' <summary>
''' Holds the criteria XML text that MyQD parses. Save overwrites it with the serialized QD just
''' before persisting.
''' </summary>
Private _pcCriteria As String = String.Empty
Private _pcTemplate As String = String.Empty
''' <summary>
''' Cache for the parsed criteria; Nothing means the next MyQD access rebuilds it from _pcCriteria.
''' </summary>
Private _Qd As SQLBuilder.QD = Nothing
''' <summary>
''' There is no setter; the key is assigned only by DataPortal_Create, DataPortal_Fetch and
''' ClonePCD, and GetIdValue returns it as the object identity.
''' </summary>
<System.ComponentModel.DataObjectField(True, False)> _
Public ReadOnly Property PcCode() As String
            Get
                Return _pcCode
            End Get
        End Property


Public Property LookUp() As String
            Get
                Return _lookUp
            End Get
            Set(ByVal Value As String)
                ' Because the second argument is True, an unauthorized write throws instead of
                ' returning False. A Nothing value is turned into an empty string, so Equals never
                ' runs on Nothing and PropertyHasChanged fires only on a real change.
                CanWriteProperty("LookUp", True)
                If value Is Nothing Then value = String.Empty
                If Not _lookUp.Equals(value) Then
                    _lookUp = value
                    PropertyHasChanged("LookUp")
                End If
            End Set
        End Property


Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

    Public Property AdjR() As String
        Get
            Return _adjR
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AdjR", True)
            If value Is Nothing Then value = String.Empty
            If Not _adjR.Equals(value) Then
                _adjR = value
                PropertyHasChanged("AdjR")
            End If
        End Set
    End Property

    Public Property AdjI() As String
        Get
            Return _adjI
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AdjI", True)
            If value Is Nothing Then value = String.Empty
            If Not _adjI.Equals(value) Then
                _adjI = value
                PropertyHasChanged("AdjI")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter compares with the getter, so setting False on an empty field leaves it empty
    ''' rather than writing "N"; only True, or False after "Y", changes the stored text.
    ''' </summary>
    Public Property IgnoreZeroQty() As Boolean
        Get
            Return _ignoreZeroQty.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal Value As Boolean)
            If Not IgnoreZeroQty.Equals(Value) Then
                If Value Then
                    _ignoreZeroQty = "Y"
                Else
                    _ignoreZeroQty = "N"
                End If
                PropertyHasChanged("IgnoreZeroQty")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clearing _Qd on change makes the next MyQD call reparse the new XML instead of returning the
    ''' stale query definition.
    ''' </summary>
    Public Property PcCriteria() As String
        Get
            Return _pcCriteria
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _pcCriteria.Equals(Value) Then
                _pcCriteria = Value
                _Qd = Nothing 'This will ask for a new QD
                PropertyHasChanged("PcCriteria")
            End If
        End Set
    End Property

    Public Property PcTemplate() As String
        Get
            Return _pcTemplate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PcTemplate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _pcTemplate.Equals(Value) Then
                _pcTemplate = Value
                PropertyHasChanged("PcTemplate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the query definition on first use. If parsing or GetQD fails, it falls back to
    ''' BlankQD. Every call then resets AnalQ0 to "_ME" and copies the current description, so a
    ''' Descriptn edit shows up in the QD without a reparse.
    ''' </summary>
    Public ReadOnly Property MyQD As SQLBuilder.QD
        Get
            If _Qd Is Nothing Then
                Try
                    Dim xD As XElement = XElement.Parse(_pcCriteria)
                    _Qd = SQLBuilder.QD.GetQD(xD)
                Catch ex As Exception
                    _Qd = BlankQD()
                    _Qd.Descriptn = _descriptn
                End Try
            End If
            _Qd.AnalQ0 = "_ME"
            _Qd.Descriptn = _descriptn
            Return _Qd
        End Get
    End Property

    ''' <summary>
    ''' Default query keyed by the current code: it has the fixed filter literals shown on
    ''' "_ME\MVMNT_DATE" and selects all fields.
    ''' </summary>
    Private Function BlankQD() As SQLBuilder.QD
        Dim tmpQD As SQLBuilder.QD = SQLBuilder.QD.BlankQD(_pcCode)
        tmpQD.Descriptn = _descriptn
        tmpQD.AnalQ0 = "_ME"
        tmpQD.AddFilter("_ME\MVMNT_DATE", "SDN", "1900001", "T")
        tmpQD.AddSelectedField("*")
        Return tmpQD
    End Function
Protected Overrides Function GetIdValue() As Object
        Return _pcCode
    End Function

    ''' <summary>
    ''' Compares the trimmed code with the trimmed ToString of the argument, so "AB " and " AB" give
    ''' 0. A Nothing argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim IDTrimed As String = ID.Trim
        If _pcCode.Trim < IDTrimed Then
            Return -1
        ElseIf _pcCode.Trim > IDTrimed Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Editing the query definition alone makes the object dirty and savable. Reading this property
    ''' may build _Qd through MyQD.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse MyQD.IsDirty
        End Get
    End Property

    ''' <summary>
    ''' The object is valid only when the CSLA rules pass and the QD also reports it is valid for
    ''' SQL.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso MyQD.IsValidForSQL
        End Get
    End Property
    ''' <summary>
    ''' AdjR and AdjI must each be a code that MDInfoList.ContainsCode accepts.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf MDInfoList.ContainsCode, "AdjR")
        ValidationRules.AddRule(AddressOf MDInfoList.ContainsCode, "AdjI")
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' These rules come from the schema field list: required fields at priority 0, regex checks
        ' at 1, and lookup-code checks at 2 for fields that CATMAPInfoList lists.
        For Each clsF As BusinessRules.ClassField In BusinessRules.ClassSchema(Of PCD)._fieldList
            If clsF.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, clsF.FieldName, 0)
            If Not String.IsNullOrEmpty(clsF.RegexPattern) Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(clsF.FieldName, clsF.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(clsF.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, clsF.FieldName, 2)
        Next
        MyBase.AddBusinessRules()

    End Sub

    ''' <summary>
    ''' Private, so instances come only from the shared factories or the data portal, and context
    ''' values are captured at construction.
    ''' </summary>
    Private Sub New()

        _DTB = Context.velvatixContext.CurrentBECode()
        _SITE = Context.velvatixContext.MySite()

    End Sub
    Public Shared Function BlankPCD() As PCD

        Return New PCD()

    End Function

    ''' <summary>
    ''' Runs ExistsCommand against the database first and throws a SecurityException carrying the
    ''' NOACCESS message if the key is already stored, so no second row is created under the same
    ''' key.
    ''' </summary>
    Public Shared Function NewPCD(ByVal pPcCode As String) As PCD

        If KeyDuplicated(pPcCode) Then Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PCD")))

        Return DataPortal.Create(Of PCD)(New Criteria(pPcCode))

    End Function
    ''' <summary>
    ''' NewBO and GetBO trim the ID, so " X1 " becomes "X1"; NewPCD and GetPCD pass the key through
    ''' unchanged.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As PCD
        Dim PK As String = ID.Trim()
        Return NewPCD(PK)
    End Function

    Public Shared Function GetPCD(ByVal pPcCode As String) As PCD

        Return DataPortal.Fetch(Of PCD)(New Criteria(pPcCode))

    End Function
     Public Shared Function GetBO(ByVal ID As String) As PCD
        Dim PK As String = ID.Trim()
        Return GetPCD(PK)
    End Function      

       ''' <summary>
       ''' Deletes by key directly through the portal without fetching the object first.
       ''' </summary>
       Public Shared Sub DeletePCD(ByVal pPcCode As String)

        DataPortal.Delete(New Criteria(pPcCode))

    End Sub

    ''' <summary>
    ''' CloneQD first rebinds the query definition to this code, then the dirty and savable checks
    ''' run. _pcCriteria is written straight to the field, which skips the setter, so _Qd is not
    ''' cleared. Callers must use the returned instance, because CSLA Save hands back the updated
    ''' object.
    ''' </summary>
    Public Overrides Function Save() As PCD

         _Qd = MyQD.CloneQD(PcCode)
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PCD")))
        _pcCriteria = MyQD.ToXElement().ToString
        ApplyEdit()
        PCDInfoList.InvalidateCache()
        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' CSLA Clone gives a deep copy. Replacing the key and calling MarkNew makes the next save
    ''' insert a new row. CheckRules reevaluates validation for the copy.
    ''' </summary>
    Public Function ClonePCD(ByVal ID As String) As PCD
        Dim clonedPCD As PCD = MyBase.Clone
        Dim PK As String = ID.Trim()

        clonedPCD._pcCode = PK
        clonedPCD.MarkNew()

        clonedPCD.ValidationRules.CheckRules()
        clonedPCD.ApplyEdit()

        Return clonedPCD
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the caller without any database access; it only sets the key and
    ''' runs the rules, so required fields show as broken from the start.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _pcCode = criteria._pcCode
        ValidationRules.CheckRules()
    End Sub

#Region " Data Access "


    ''' <summary>
    ''' Only the first matching row is read (Exit For). If no row matches, every field keeps its
    ''' empty default. Each packed value is cut out of its column by GetSubData and right-trimmed.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Dim tmpStr As String
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim lstPCs = From _PCD As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                         Where _PCD.VELVATIX_DB = _DTB AndAlso _
                            _PCD.VELVATIX_TB = STR_PCE AndAlso _
                            _PCD.KEY_FIELDS = criteria._pcCode

            For Each r As velvatix_RFMSC In lstPCs
                tmpStr = r.PSM_DATA.TrimEnd
                _pcCode = ClassSchema(Of PCD).GetSubData("_pcCode", r.KEY_FIELDS).TrimEnd
                _lookUp = ClassSchema(Of PCD).GetSubData("_lookUp", r.LOOKUP).TrimEnd
                _descriptn = ClassSchema(Of PCD).GetSubData("_descriptn", tmpStr).TrimEnd
                _adjR = ClassSchema(Of PCD).GetSubData("_adjR", tmpStr).TrimEnd
                _adjI = ClassSchema(Of PCD).GetSubData("_adjI", tmpStr).TrimEnd
                _ignoreZeroQty = ClassSchema(Of PCD).GetSubData("_ignoreZeroQty", tmpStr).TrimEnd
                _pcTemplate = ClassSchema(Of PCD).GetSubData("_pcTemplate", tmpStr).TrimEnd
                _pcCriteria = ClassSchema(Of PCD).GetSubData("_pcCriteria", tmpStr).TrimEnd
            Exit For
            Next
        End Using

    End Sub

   ''' <summary>
   ''' Packs the key into tmpKF and the remaining fields into tmpPSM, then calls a single
   ''' insert/update routine with today's date converted by ToSunDate.
   ''' </summary>
   Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim tmpKF As String = String.Empty
            Dim tmpPSM As String = String.Empty
            ClassSchema(Of PCD).SetSubData("_pcCode", _pcCode, tmpKF)
            ClassSchema(Of PCD).SetSubData("_descriptn", _descriptn, tmpPSM)
            ClassSchema(Of PCD).SetSubData("_adjR", _adjR, tmpPSM)
            ClassSchema(Of PCD).SetSubData("_adjI", _adjI, tmpPSM)
            ClassSchema(Of PCD).SetSubData("_ignoreZeroQty", _ignoreZeroQty, tmpPSM)
            ClassSchema(Of PCD).SetSubData("_pcTemplate", _pcTemplate, tmpPSM)
            ClassSchema(Of PCD).SetSubData("_pcCriteria", _pcCriteria, tmpPSM)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_PCE, tmpKF, _lookUp, Today.ToSunDate(), tmpPSM)
        End Using

    End Sub

    ''' <summary>
    ''' Update reuses the insert path because the same InsertUpdate call writes both new and
    ''' existing rows.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()

    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_pcCode))
    End Sub

    ''' <summary>
    ''' Uses the same filter as the fetch, so every row stored under this key for the current
    ''' database is removed in one SubmitChanges.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        'Same as Select for deletion 
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim qPcd = From _PCD As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
 Where _PCD.VELVATIX_DB = _DTB AndAlso _
    _PCD.VELVATIX_TB = STR_PCE AndAlso _
    _PCD.KEY_FIELDS = criteria._pcCode
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(qPcd)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' On the server, every portal operation clears the info-list cache, so lists reread data after
    ''' creates, fetches, saves and deletes.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PCDInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached PCDInfoList, while KeyDuplicated queries the database through
    ''' ExistsCommand.
    ''' </summary>
    Public Shared Function Exists(ByVal pPcCode As String) As Boolean

        Return PCDInfoList.ContainsCode(pPcCode)

    End Function

    Public Shared Function KeyDuplicated(ByVal pPcCode As String) As Boolean

        Dim existsCommand As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pPcCode))
        Return existsCommand.Exists

    End Function

#Region " Class Criteria "

    ''' <summary>
    ''' Carries the key through the data portal, which is why it is serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _pcCode As String = String.Empty

        Public Sub New(ByVal pPcCode As String)
            _pcCode = pPcCode
        End Sub
    End Class
#End Region

#Region " Class ExistsCommand "

    ''' <summary>
    ''' ExistsCommand is used to verify if the table has the same logic key. This prevents two objects from being inserted with identical keys.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Captured in the constructor on the calling side and serialized with the command, so the
        ''' server-side query uses the caller's database code.
        ''' </summary>
        Public _DTB As String = String.Empty

        ' declare variables for all parameters and 
        ' set to default values
        Public _pcCode As String = String.Empty

        Private mExists As Boolean

        ' public constructor takes any parameters
        Public Sub New(ByVal pPcCode As String)
            _DTB = Context.velvatixContext.CurrentBECode()
            _pcCode = pPcCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()

            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim qRow = From _row In ctx.DataContext.velvatix_RFMSCs _
                  Where _row.VELVATIX_DB = _DTB AndAlso _
                     _row.VELVATIX_TB = STR_PCE AndAlso _
                     _row.KEY_FIELDS = _pcCode
                ' True when at least one row matches the database code, the "PCE" tag and the key.
                mExists = qRow.Count > 0
            End Using
        End Sub


        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

    End Class
#End Region
    ''' <summary>
    ''' Adapters for IGenPartObject that forward to ClonePCD and to the shared GetBO, which trims
    ''' the ID.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePCD(newId)
    End Function


    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO 'Atention New Name to avoid Error 98
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from the standard reference commands and appends the "|" and "Test" entries.
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands 
        Dim tmpList As Generic.List(Of String) = velvatix.Helper.Action.StandardReferenceCommands().ToList()
        tmpList.Add("|")
        tmpList.Add("Test")
        Return tmpList.ToArray()
    End Function

    ''' <summary>
    ''' myFullName returns the full type name, and myName passes that same string through Leaf.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(PCD).ToString()
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(PCD).ToString().Leaf()
    End Function

    ''' <summary>
    ''' Returns the list produced by PCDInfoList.GetPCDInfoList.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return PCDInfoList.GetPCDInfoList()
    End Function
End Class
End Namespace
