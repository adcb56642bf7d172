' Maps one keyed record of the shared velvatix_RFMSC table to an editable CSLA business object,
' WOT, and to a read-only projection, WOTInfo. WOT's factory methods go through the CSLA data
' portal. Create fills only the key. Fetch unpacks one row's KEY_FIELDS and PSM_DATA through
' ClassSchema(Of WOT). Insert and Update pack the fields back and make one stored call. Rows are
' scoped by the entity code captured when a WOT is constructed and by the fixed WOTType tag. Save
' and server-side portal calls invalidate the WOTInfoList cache, and WOTInfo unpacks the same row
' format, exposing the stored colors as System.Drawing.Color values.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.ComponentModel

Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports Csla.Security

Imports velvatix.Helper
Imports velvatix.Helper.Action
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.BusinessRules

Namespace EAM
    <Serializable()> _
    Public Class WOT
        Inherits BusinessBase(Of WOT)
        Implements IGenPartObject,IComparable

#Region " Static Fields "
        ''' <summary>
        ''' Per-instance entity code, read from the current context in the constructor. Every fetch,
        ''' insert and delete filters or writes rows with it, so an instance keeps the code that was
        ''' current when it was built. A clone made by CloneWOT copies the same value.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Fixed tag written to and matched against VELVATIX_TB, which keeps this type's rows apart
        ''' from other rows stored in velvatix_RFMSC.
        ''' </summary>
        Friend Const WOTType As String = "EWT"
#End Region
        
#Region " Business Properties and Methods "
        
        'Primary Key List
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property WoType() As String
            Get
                Return _woType
            End Get
        End Property
        ''' <summary>
        ''' The key is set only by DataPortal_Create, DataPortal_Fetch and CloneWOT; no public
        ''' setter exists.
        ''' </summary>
        Private _woType As String = String.Empty
        
        Public Property Lookup() As String
            Get
                return _lookup
            End Get
            Set(ByVal Value As String)
                ' Each setter below follows this pattern. CanWriteProperty(True) checks write
                ' permission. Nothing becomes an empty string, so no field is ever Nothing.
                ' PropertyHasChanged, which marks the object dirty and rechecks that property's
                ' rules, runs only when the value really differs.
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _lookup.Equals(Value) Then
                    _lookup = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _lookup As String = String.Empty
        
        Public Property Descriptn() As String
            Get
                return _descriptn
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(Value) Then
                    _descriptn = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _descriptn As String = String.Empty
        
        Public Property DocTemplate() As String
            Get
                return _docTemplate
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _docTemplate.Equals(Value) Then
                    _docTemplate = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _docTemplate As String = String.Empty
        
        Public Property MvmntType() As String
            Get
                return _mvmntType
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntType.Equals(Value) Then
                    _mvmntType = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _mvmntType As String = String.Empty
        
        Public Property SeqNumbering() As String
            Get
                return _seqNumbering
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _seqNumbering.Equals(Value) Then
                    _seqNumbering = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _seqNumbering As String = String.Empty
        
        ''' <summary>
        ''' Kept as text here; WOTInfo.BackGroundColor parses it with ColorTranslator.FromHtml, so
        ''' it must be text that method accepts, such as #FF8800 or a named color.
        ''' </summary>
        Public Property BackGroundColor() As String
            Get
                return _backGroundColor
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _backGroundColor.Equals(Value) Then
                    _backGroundColor = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _backGroundColor As String = String.Empty
        
        ''' <summary>
        ''' Same text rule as BackGroundColor; WOTInfo.FontColor parses it with FromHtml.
        ''' </summary>
        Public Property FontColor() As String
            Get
                return _fontColor
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _fontColor.Equals(Value) Then
                    _fontColor = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _fontColor As String = String.Empty
        
        Public Property Dag() As String
            Get
                return _dag
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _dag.Equals(Value) Then
                    _dag = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Private _dag As String = String.Empty
        
        ''' <summary>
        ''' Returns the WoType value
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _woType
        End Function

#End Region
        
#Region " Validation Rules "
        ''' <summary>
        ''' Compares the trimmed key with the trimmed ToString text of the argument. For example,
        ''' key "A1 " against "A1" returns 0, and "A1" against "B" returns -1. The argument must not
        ''' be Nothing, because ToString is called on it.
        ''' </summary>
        Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim idObjStr As String = IDObject.ToString
            Dim IDObjectT1 As String = idObjStr.Trim
            If _woType.Trim < IDObjectT1 Then
                Return -1
            ElseIf _woType.Trim > IDObjectT1 Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Private Sub AddSharedCommonRules()
        End Sub
        
        Protected Overrides Sub AddBusinessRules()
            ' add common code to setup validation rules here
            AddSharedCommonRules() 
            ' add class-specific rules here
            For Each field As ClassField In ClassSchema(Of WOT)._FieldList
                ' Rules are generated from the schema field list rather than written per property.
                ' Required fields get StringRequired at priority 0, fields with a pattern get
                ' RegExMatch at priority 1, and fields known to CATMAPInfoList get a live-code
                ' lookup at priority 2. Presence is therefore ordered before format, and format
                ' before the lookup.
                If field.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName, 0)
                If Not String.IsNullOrEmpty(field.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, new CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
                If CATMAPInfoList.ContainsCode(field.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            Next
            MyBase.AddBusinessRules()
        End Sub
        
#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "
        
        ''' <summary>
        ''' Private, so instances come only from the factories, the data portal or cloning; it fixes
        ''' _DTB for the object's lifetime.
        ''' </summary>
        Private Sub New() 
            _DTB= velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Returns an instance with every field empty, skipping the duplicate-key check and portal
        ''' call that NewWOT performs.
        ''' </summary>
        Public Shared Function BlankWOT() As WOT
            Return New WOT()
        End Function
        
        Public Shared Function NewWOT(byval pWoType As String) As WOT
            ' A key that already has a row for the current entity code is refused with a
            ' SecurityException, whose message is built from the NOACCESS and WOT resource
            ' strings. The key is not trimmed here, unlike in NewBO.
            If KeyDuplicated(pWoType) Then
                Throw New System.Security.SecurityException(String.Format(Velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), Velvatix.Helper.SatResourceProxy.ResStr("WOT")))
            End If

            ' DataPortal_Create is marked RunLocal, so the object is built in the calling process
            ' and all rules run once with only the key set.
            return DataPortal.Create(Of WOT)(New Criteria(pWoType))
        End Function
        
        Public Shared Function NewBO(ID As String) As WOT
             ' Trims before delegating, so " X1 " and "X1" reach the duplicate check and the key
             ' as the same value.
             Return NewWOT(ID.Trim)
        End Function

        Public Shared Function GetWOT(byval pWoType As String) As WOT
            ' The key is passed untrimmed to an exact equality filter on KEY_FIELDS; GetBO trims
            ' it first.
            return DataPortal.Fetch(Of WOT)(New Criteria(pWoType))
        End Function

        Public Shared Function GetBO(ID As String) As WOT
             Return GetWOT(ID.Trim)
        End Function

        Public Shared Sub DeleteWOT(byval pWoType As String)
            ' Removes every matching row, not only the first one that Fetch would read.
            DataPortal.Delete(New Criteria(pWoType))
        End Sub
        
        ''' <summary>
        ''' Saves the instance to the data store.
        ''' </summary>
        ''' <remarks>
        ''' Throws ValidationException when the object is not dirty or not valid.
        ''' </remarks>
        Public Overrides Function Save() As WOT
            ' The dirty check comes first, so an unchanged but invalid object reports NOTDIRTY
            ' rather than INVALID.
            If Not IsDirty Then Throw New ValidationException(Velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
            If Not (Me.IsSavable) Then Throw New ValidationException(String.Format(Velvatix.Helper.SatResourceProxy.ResStr("INVALID"),Velvatix.Helper.SatResourceProxy.ResStr("WOT")))
            ' ApplyEdit commits any open edit level before the save, and the cache is cleared
            ' before the write. Callers must keep the object returned by MyBase.Save, since CSLA
            ' returns the saved instance.
            ApplyEdit()
            velvatix.BO.EAM.WOTInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneWOT(id As String) As WOT
            ' Clone deep-copies every field, including _DTB, before the key is replaced with the
            ' trimmed id.
            Dim result As WOT = MyBase.Clone
            'set the fields which are unique
            result._woType = id.Trim
            'force the object to think it has been marked 
            'so that SaveObject will use a single copy of
            'all of the code necessary to insert the object
            'into the database
            result.MarkNew
            result.ApplyEdit()
            return result
        End Function

#Region " Concurrency Code "
        ''' <Summary>
        ''' Retrieves a Default WOT to be added to DB
        ''' </Summary>
        <RunLocal()>
        Private Sub DataPortal_Create(criteria As Criteria)
            ' Only the key is copied. CheckRules then flags every required schema field that is
            ' still empty, so a new object starts unsavable while any such field is blank.
            _woType = criteria._woType
            ValidationRules.CheckRules()
        End Sub

        Private Sub DataPortal_Fetch(criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim tmp As String
                ' Matches on entity code, type tag and exact key, and Exit For reads only the
                ' first match. If nothing matches, every field, the key included, keeps its empty
                ' default and no error is raised.
                For Each obj As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs.Where( _
                    Function(_WOT) _WOT.VELVATIX_DB = _DTB _
                    AndAlso _WOT.VELVATIX_TB = WOTType _
                    AndAlso _WOT.KEY_FIELDS = criteria._woType)
                    ' PSM_DATA carries all non-key fields packed in one string, while the key is
                    ' unpacked from KEY_FIELDS. Each value is right-trimmed, so trailing spaces do
                    ' not survive a save and reload.
                    tmp = obj.PSM_DATA.TrimEnd()
                    _woType = ClassSchema(of WOT).GetSubData("_woType",obj.KEY_FIELDS).TrimEnd()
                    _descriptn = ClassSchema(of WOT).GetSubData("_descriptn",tmp).TrimEnd()
                    _docTemplate = ClassSchema(of WOT).GetSubData("_docTemplate",tmp).TrimEnd()
                    _mvmntType = ClassSchema(of WOT).GetSubData("_mvmntType",tmp).TrimEnd()
                    _seqNumbering = ClassSchema(of WOT).GetSubData("_seqNumbering",tmp).TrimEnd()
                    _dag = ClassSchema(of WOT).GetSubData("_dag",tmp).TrimEnd()
                    _backGroundColor = ClassSchema(of WOT).GetSubData("_backGroundColor",tmp).TrimEnd()
                    _fontColor = ClassSchema(of WOT).GetSubData("_fontColor",tmp).TrimEnd()
                    _lookup = ClassSchema(of WOT).GetSubData("_lookup",tmp).TrimEnd()
                    Exit For
                    'if conditions are satisfied should return only one object for update it's a dangerous logic
                Next
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim tmp As String
                ' SetSubData gets xti for the key and tmp for the other fields, mirroring the
                ' KEY_FIELDS/PSM_DATA split that Fetch and WOTInfo read back.
                Dim xti As string = String.Empty
                tmp = string.Empty
                ClassSchema(Of WOT).SetSubData("_woType" ,_WoType,xti)
                ClassSchema(Of WOT).SetSubData("_descriptn" ,_descriptn,tmp)
                ClassSchema(Of WOT).SetSubData("_docTemplate" ,_docTemplate,tmp)
                ClassSchema(Of WOT).SetSubData("_mvmntType" ,_mvmntType,tmp)
                ClassSchema(Of WOT).SetSubData("_seqNumbering" ,_seqNumbering,tmp)
                ClassSchema(Of WOT).SetSubData("_dag" ,_dag,tmp)
                ClassSchema(Of WOT).SetSubData("_backGroundColor" ,_backGroundColor,tmp)
                ClassSchema(Of WOT).SetSubData("_fontColor" ,_fontColor,tmp)
                ClassSchema(Of WOT).SetSubData("_lookup" ,_lookup,tmp)
                ' One stored call writes the row, taking entity code, type tag, packed key,
                ' DocTemplate, today's date passed through ToSunDate, and packed data.
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB,WOTType,xti _
                    ,_docTemplate,Today.ToSunDate, tmp)
            End Using
        End Sub
        
        Protected Overrides Sub DataPortal_Update()
             ' Update reuses Insert, so saving an existing object and saving a new one send the
             ' same stored call.
             DataPortal_Insert
        End Sub
        
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Rebuilds criteria from the current key so DeleteSelf and DeleteWOT share one query.
            DataPortal_Delete(New Criteria(_woType))
        End Sub

        Private Sub DataPortal_Delete(criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim pList = ctx.DataContext.velvatix_RFMSCs.Where( _
                    Function(_WOT) _WOT.VELVATIX_DB = _DTB _
                    AndAlso _WOT.VELVATIX_TB = WOTType _
                    AndAlso _WOT.KEY_FIELDS = criteria._woType)
                ' DeleteAllOnSubmit only queues the rows; nothing reaches the database until
                ' SubmitChanges.
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(pList)
                ctx.DataContext.SubmitChanges
            End Using
        End Sub
        
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As Csla.DataPortalEventArgs) 
            ' Runs after each portal operation; the location check limits this invalidation to the
            ' server side, alongside the call Save makes before saving.
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then WOTInfoList.InvalidateCache
        End Sub
#End Region

#End Region

#Region " Exists "
        'Checks if the specific object exists in the DB
        Public Shared Function Exists(byval pWoType As String) As Boolean
            ' Answers through WOTInfoList, whose cache Save and the portal invalidate, whereas
            ' KeyDuplicated counts rows in the table directly.
            return WOTInfoList.ContainsCode(pWoType, Nothing)
        End Function
        
        Public Shared Function KeyDuplicated(byVal pWoType As String) As Boolean
            ' The key is embedded with single quotes doubled and Nothing treated as empty; for
            ' example, O'K becomes 'O''K'. The entity code is read from the context at call time,
            ' not from an instance's _DTB.
            Dim Sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %>' AND VELVATIX_TB='<%= WOTType %>' AND KEY_FIELDS='<%= If(pWoType, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
            ' Any count above zero means the key is already taken.
            Return SQLCommander.GetScalarInteger(Sql, "") > 0
        End Function
#End Region

#Region " Criteria "
        ''' <summary>
        ''' Serializable so it can cross the data portal; it carries only the key.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _woType As String = String.Empty
            Sub New( byVal pwoType As String)
                _woType = pWoType
            End Sub
        End Class
#End Region


#Region " IGenPartObject Members "

        ''' <summary>
        ''' Delegates to CloneWOT, which trims id and marks the copy new.
        ''' </summary>
        Public Function CloneBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneWot(id)
        End Function
        ''' <summary>
        ''' Goes through GetBO, so the id is trimmed before fetching.
        ''' </summary>
        Public Function GetBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(Wot).ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(Wot).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return WotInfoList.GetWOTInfoList
        End Function

#End Region
    End Class

    
    ''' <summary>
    ''' Read-only counterpart built from a table row through GetWOTInfo. It unpacks the same fields
    ''' with the WOT schema as WOT.DataPortal_Fetch does, so both classes must change together when
    ''' a field is added.
    ''' </summary>
    <Serializable()> _
    Public Class WOTInfo
        Inherits ReadOnlyBase(Of WOTInfo)
        Implements IComparable,IInfo
        
#Region " Business Properties "
        
        Public ReadOnly Property WoType() As String
            Get
                return _woType
            End Get
        End Property
        Private _woType As String = String.Empty
        
        Public ReadOnly Property Descriptn() As String
            Get
                return _descriptn
            End Get
        End Property
        Private _descriptn As String = String.Empty
        
        Public ReadOnly Property DocTemplate() As String
            Get
                ' WoType is handed to Nz as the alternative to the stored template.
                return Nz(_docTemplate,WoType)
            End Get
        End Property
        Private _docTemplate As String = String.Empty
        
        Public ReadOnly Property MvmntType() As String
            Get
                return _mvmntType
            End Get
        End Property
        Private _mvmntType As String = String.Empty
        
        Public ReadOnly Property SeqNumbering() As String
            Get
                return _seqNumbering
            End Get
        End Property
        Private _seqNumbering As String = String.Empty
        
        Public ReadOnly Property BackGroundColor() As System.Drawing.Color
            Get
                Dim result As System.Drawing.Color
                ' An empty stored string yields the default Color, Color.Empty, without calling
                ' FromHtml. Any other text is parsed on each read; for example, "#FF0000" gives
                ' red. Text FromHtml cannot parse raises an exception from this getter.
                If String.IsNullOrEmpty(_backGroundColor) Then
                    Return result
                End If

                Return ColorTranslator.FromHtml(_backGroundColor)
            End Get
        End Property
        Private _backGroundColor As String = String.Empty
        
        Public ReadOnly Property FontColor() As System.Drawing.Color
            Get
                Dim result As System.Drawing.Color
                ' Same rule as BackGroundColor: empty gives Color.Empty, anything else goes
                ' through FromHtml.
                If String.IsNullOrEmpty(_fontColor) Then
                    Return result
                End If

                Return ColorTranslator.FromHtml(_fontColor)
            End Get
        End Property
        Private _fontColor As String = String.Empty
        
        Public ReadOnly Property Dag() As String
            Get
                return _dag
            End Get
        End Property
        Private _dag As String = String.Empty
        
        ''' <summary>
        ''' Returns the WoType value
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _woType
        End Function

#End Region

#Region " IComparable "
        ''' <summary>
        ''' Same ordering as WOT.CompareTo, so WOT and WOTInfo sort alike by trimmed key.
        ''' </summary>
        Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim idObjStr As String = IDObject.ToString
            Dim IDObjectT1 As String = idObjStr.Trim
            If _WoType.Trim < IDObjectT1 Then
                Return -1
            ElseIf _WoType.Trim > IDObjectT1 Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' The IInfo members map code, lookup and description onto the key, _lookup and _descriptn.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _WoType
            End Get
        End Property
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _lookup 
            End Get
        End Property
        Private _lookup As String = String.Empty
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn  
            End Get
        End Property

#End Region


#Region " Exists "
        ''' <summary>
        ''' Calls the shared WOTInfoList.InvalidateCache, so it acts on the type-wide cache rather
        ''' than on this item.
        ''' </summary>
        Public Sub InvalidateCache()
             WOTInfoList.InvalidateCache()
        End Sub
#End Region

#Region " Factory Methods "

        Friend Shared Function GetWOTInfo(ByVal dr As velvatix_RFMSC) As WOTInfo 
            Return New WOTInfo(dr)
        End Function

        ''' <summary>
        ''' Builds a placeholder with only the key set. For example, EmptyWOTInfo("X1") has Code
        ''' "X1", empty description and lookup, and both colors Color.Empty.
        ''' </summary>
        Friend Shared Function EmptyWOTInfo(Optional ByVal pWoType As String = "") As WOTInfo
            Dim result As New WOTInfo
            With result
                ._woType = pWoType
            End With
            Return result
        End Function

        Private Sub New(ByVal _WOT As velvatix_RFMSC) 
            ' The key comes from KEY_FIELDS and the rest from right-trimmed PSM_DATA, exactly as
            ' in WOT.DataPortal_Fetch; no database or context access happens here.
            _WoType = ClassSchema(Of WOT).GetSubData("_woType",_WOT.KEY_FIELDS).TrimEnd()
            Dim tmp As String = _WOT.PSM_DATA.TrimEnd()
            _descriptn = ClassSchema(Of WOT).GetSubData("_descriptn",tmp).TrimEnd()
            _docTemplate = ClassSchema(Of WOT).GetSubData("_docTemplate",tmp).TrimEnd()
            _mvmntType = ClassSchema(Of WOT).GetSubData("_mvmntType",tmp).TrimEnd()
            _seqNumbering = ClassSchema(Of WOT).GetSubData("_seqNumbering",tmp).TrimEnd()
            _dag = ClassSchema(Of WOT).GetSubData("_dag",tmp).TrimEnd()
            _backGroundColor = ClassSchema(Of WOT).GetSubData("_backGroundColor",tmp).TrimEnd()
            _fontColor = ClassSchema(Of WOT).GetSubData("_fontColor",tmp).TrimEnd()
            _lookup = ClassSchema(Of WOT).GetSubData("_lookup",tmp).TrimEnd()
        End Sub
        ''' <summary>
        ''' Used by EmptyWOTInfo; leaves every field at its empty default.
        ''' </summary>
        Private Sub New() 
        End Sub
#End Region

    End Class

End Namespace
