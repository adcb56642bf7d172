' Keeps a bill of materials header as one row of the shared SSRFMSC table, found by the current
' business entity code in SUN_DB, the constant BMH in SUN_TB and the packed id in KEY_FIELDS.
' Description and status are packed into SUN_DATA and unpacked again through ClassSchema field
' layouts. Shared factory methods go through the CSLA DataPortal to the private DataPortal_
' handlers, and Save and DeleteBOM both clear the BOMInfoList and BOMDETInfoList caches. A nested
' command checks the database for the key before creation, and the IGenPartObject members let
' generic code clone, fetch and list these objects.
#Region " Imports "

Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla.Validation
Imports System.ComponentModel

Imports velvatix
Imports velvatix.BO.BusinessRules
Imports velvatix.Data
Imports velvatix.Helper
Imports velvatix.Parameters


#End Region

Namespace EAM


    <Serializable()> _
    Public Class BOM


        Inherits Csla.BusinessBase(Of BOM)
        Implements velvatix.Helper.IGenPartObject
        Implements IComparable

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Set from the current context when the object is built; every query and write filters
        ''' SUN_DB by it, so reads and writes stay within the entity that was current at that
        ''' moment.
        ''' </summary>
        Private _DTB As String = String.Empty ' _companyId At SUN.DB
        ''' <summary>
        ''' Tag for header rows in SUN_TB; deletion also removes rows tagged "BMD" whose keys share
        ''' the header key prefix.
        ''' </summary>
        Friend Const BMH As String = "BMH" ' SUN.TB
        ' field: database/table/key

#Region "Primary Keys "

        Private _bomId As String = String.Empty ' S/G/ID (50 chars)

#End Region

#Region "Table Fields "

        Private _descriptn As String = String.Empty '  (50 chars)

        Private _status As String = String.Empty '  (50 chars)

        '_BOMDetails
        Public _BOMDetails As BOMDETInfoList = Nothing

#End Region

        ''' <summary>
        ''' Holds the packed SUN_DATA string that DataPortal_Insert builds with SetSubData before it
        ''' is passed to the stored procedure.
        ''' </summary>
        Private _data As String = String.Empty

#Region "Property Accessors"

        ''' <summary>
        ''' Read-only because the key is set only from Criteria during create or fetch, or by
        ''' CloneBOM.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property BomId() As String
            Get
                Return _bomId
            End Get
        End Property

        Public Property Descriptn() As String
            Get
                Return (_descriptn)
            End Get
            Set(ByVal Value As String)
                ' With True, CanWriteProperty throws when writing is not allowed; Nothing is
                ' stored as an empty string, and PropertyHasChanged runs only on a real change, so
                ' setting the same value again leaves IsDirty untouched.
                CanWriteProperty("Descriptn", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _descriptn.Equals(Value) Then
                    _descriptn = Value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property


        Public Property Status() As String
            Get
                Return (_status)
            End Get
            Set(ByVal Value As String)
                ' Same guard, null handling and change detection as Descriptn.
                CanWriteProperty("Status", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _status.Equals(Value) Then
                    _status = Value
                    PropertyHasChanged("Status")
                End If
            End Set
        End Property



#End Region

        ''' <summary>
        ''' CSLA uses this value as the object identity; it is the untrimmed key.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _bomId
        End Function

        ''' <summary>
        ''' Trims both sides before comparing, so "B10 " and "B10" compare equal; a Nothing argument
        ''' throws on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim sIdCtr = IDObject.ToString()
            Dim id As String = sIdCtr.Trim()
            If _bomId.Trim() < id Then
                Return -1
            ElseIf _bomId.Trim() > id Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            'Common rules between Wizard and Business Rules
            AddSharedCommonRules()

            'Wizard Rules
            Dim field As ClassField

            ' Rules come from the ClassSchema field list: each required field gets StringRequired
            ' at priority 0, and each field with a regex pattern gets RegExMatch at priority 1.
            For Each field In ClassSchema(Of BOM)._fieldList
                If field.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName, 0)
                If Not String.IsNullOrEmpty(field.RegexPattern) Then
                    Dim args As New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern)
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, args, 1)
                End If
            Next

            MyBase.AddBusinessRules()
        End Sub

        Private Sub AddSharedCommonRules()
        End Sub

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Private so that instances come only from the factories, the DataPortal or cloning.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub

        Public Shared Function BlankBOM() As BOM
            ' Skips the DataPortal, the duplicate check and rule checking.
            Return New BOM()
        End Function

        Public Shared Function NewBOM(ByVal pBomId As String) As BOM
            ' The existence check queries the database through ExistsCommand; a duplicate raises a
            ' SecurityException with the localized NOACCESS text rather than a validation error.
            If KeyDuplicated(pBomId) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("BOM")))
            Return DataPortal.Create(Of BOM)(New Criteria(pBomId))
        End Function

        Public Shared Function NewBO(ByVal ID As String) As BOM
            ' Trims the id before delegating, unlike NewBOM, so " X " becomes "X".
            Dim id__1 As String = ID.Trim()
            Return NewBOM(id__1)
        End Function

        Public Shared Function GetBOM(ByVal pBomId As String) As BOM
            ' If no row matches, DataPortal_Fetch leaves every field empty, and an object with an
            ' empty BomId comes back instead of an error.
            Return DataPortal.Fetch(Of BOM)(New Criteria(pBomId))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As BOM
            Dim id__1 As String = ID.Trim()
            Return GetBOM(id__1)
        End Function

        Public Shared Sub DeleteBOM(ByVal pBomId As String)
            DataPortal.Delete(New Criteria(pBomId))
            BOMInfoList.InvalidateCache()
            BOMDETInfoList.InvalidateCache()
        End Sub

        ''' <summary>
        ''' Unchanged or invalid objects are refused with ValidationException. ApplyEdit commits
        ''' pending edit levels, and the caches are cleared before the base save runs, so they are
        ''' cleared even when that save then fails.
        ''' </summary>
        Public Overrides Function Save() As BOM
            If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("BOM")))
            ApplyEdit()
            BOMInfoList.InvalidateCache()
            BOMDETInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneBOM(ByVal ID As String) As BOM
            Dim Newone As BOM = MyBase.Clone '()
            Dim idc As String = ID.Trim()
            Newone._bomId = idc
            ' The details are fetched by this object's BomId, so the clone carries the source's
            ' detail lines under its new key.
            Newone._BOMDetails = BOMDETInfoList.GetBOMDETInfoList_ByBomId(BomId)
            ' MarkNew makes the clone's next Save insert a row instead of updating one, and the
            ' rules are rechecked against the new key.
            Newone.MarkNew() ' Indicate that this will be a new row
            Newone.ValidationRules.CheckRules()
            Newone.ApplyEdit()
            Return Newone
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the caller's side; it only assigns the key and runs the
        ''' rules, with no database access.
        ''' </summary>
        <Csla.RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _bomId = criteria._bomId
            ValidationRules.CheckRules()
        End Sub

        'Wizard Backward-compatibility Methods --- Creates a Data context 
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                For Each row As SSRFMSC In (From _BOM In ctx.DataContext.SSRFMSCs Where _BOM.SUN_DB = Me._DTB AndAlso _BOM.SUN_TB = BMH AndAlso _BOM.KEY_FIELDS = criteria._bomId)
                    ' Each field is cut out of KEY_FIELDS or SUN_DATA by its schema layout, and
                    ' TrimEnd drops trailing spaces.
                    _bomId = ClassSchema(Of BOM).GetSubData("_bomId", row.KEY_FIELDS).TrimEnd
                    _descriptn = ClassSchema(Of BOM).GetSubData("_descriptn", row.SUN_DATA).TrimEnd
                    _status = ClassSchema(Of BOM).GetSubData("_status", row.SUN_DATA).TrimEnd
                Next
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim kf As String = String.Empty
                ClassSchema(Of BOM).SetSubData("_bomId", _bomId, kf)
                ClassSchema(Of BOM).SetSubData("_descriptn", _descriptn, _data)
                ClassSchema(Of BOM).SetSubData("_status", _status, _data)
                ' Sends the entity code, table tag, packed key, an empty string, today's date
                ' converted by ToSunDate and the packed data to the InsertUpdate procedure.
                ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, BMH, kf, String.Empty, Today.ToSunDate, _data)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' Updates make the same procedure call as inserts.
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' A Save on an object marked for deletion arrives here and deletes by the object's own
            ' key.
            DataPortal_Delete(New Criteria(_bomId))
        End Sub

        'Wizard Backward-compatibility Methods
        ' To delete a branch  _BOM -> _BomDet
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim sx As String = String.Empty
                ClassSchema(Of BOM).SetSubData("_bomId", criteria._bomId, sx)
                ' With a packed key K, the pattern K* matches K itself and any longer key starting
                ' with K, which covers the detail rows filed under this header.
                sx &= "*"

                ' SSRFMSC test whether to use DB = _DTB
                Dim ssr As IQueryable(Of SSRFMSC) = (From _BOM In ctx.DataContext.SSRFMSCs Where _BOM.SUN_DB = Me._DTB AndAlso (_BOM.SUN_TB = BMH OrElse _BOM.SUN_TB = "BMD") AndAlso _BOM.KEY_FIELDS Like sx)
                ' All matched BMH and BMD rows are removed in a single SubmitChanges.
                ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(ssr)
                ctx.DataContext.SubmitChanges()
            End Using
        End Sub
#End Region

#Region " OnDeserialized Method "

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' Only when running on the server, and only BOMInfoList is cleared here; the detail
            ' cache is left alone.
            If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                BOMInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so it can travel to the server through the DataPortal.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _bomId As String = String.Empty

            Public Sub New(ByVal pBomId As String)
                _bomId = pBomId
            End Sub
        End Class

#End Region

#Region " Exists Command "

        Public Shared Function Exists(ByVal pBomId As String) As Boolean
            Const IDN As String = "BomId"
            Dim idValue As String = pBomId
            Dim info As BOMInfo = Nothing
            ' Consults the cached BOMInfoList instead of the database, so it can disagree with
            ' KeyDuplicated until that cache is invalidated.
            Return BOMInfoList.ContainsCode(idValue, info)
        End Function

        Public Shared Function KeyDuplicated(ByVal pBomId As String) As Boolean
            ' The command runs through the DataPortal, so the query happens wherever the portal
            ' executes it, and its result comes back with the command.
            Dim result As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pBomId))
            Return result.Exists
        End Function

        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            Public _DTB As String = String.Empty ' _companyId At SUN.DB
            Public _bomId As String = String.Empty ' S/G/ID (50 chars)

            Private mExists As Boolean
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Public Sub New(ByVal pBomId As String)
                ' The entity code is taken when the command is built on the calling side and is
                ' serialized with it.
                _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                _bomId = pBomId
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                    Dim result As IQueryable(Of SSRFMSC) = (From _row In ctx.DataContext.SSRFMSCs Where _row.SUN_DB = Me._DTB AndAlso _row.SUN_TB = BMH AndAlso _row.KEY_FIELDS = Me._bomId)
                    ' True when at least one header row in this entity has exactly this key.
                    mExists = (result.Count > 0)
                End Using
            End Sub

        End Class
#End Region

#Region "Movements, Achives & Inventory: Utiles para todos "

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Generic callers get the same clone as CloneBOM, with its new id and copied details.
            Return CloneBOM(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            ' Interface calls reach GetBO, which trims the id before fetching.
            Return getBO1(id)
        End Function

#End Region

#Region "IGenPartObject"

        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(BOM).ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(BOM).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return BOMInfoList.GetBOMInfoList
        End Function

#End Region

    End Class



End Namespace
