' Maintains a payment-term record (PTD) stored as one row of the shared velvatix_RFMSCs reference
' table. Each row is identified by the current business-entity code, the table marker bfx and the
' key field. Shared factories go through the CSLA DataPortal: NewPTD checks the key with
' ExistsCommand before creating, GetPTD fetches, and Save validates and then writes through one
' insert-or-update call. ClassSchema(Of PTD) packs field values into, and unpacks them from, the
' KEY_FIELDS and PSM_DATA strings, so the field names passed to it must match the private field
' names. The PTDInfoList cache is dropped on each save and after each server-side portal call.
Imports Csla
Imports Csla.Validation
Imports Csla.Security
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace RE
<Serializable()> _
Public Class PTD
    Inherits BusinessBase(Of PTD)
    Implements IGenPartObject
    Implements IComparable

#Region "    Constants and Variables"

    ''' <summary>
    ''' Business-entity code read when the object is constructed. Every query and write filters on
    ''' it, so a PTD only sees rows of the entity that was current at construction.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Used both as the VELVATIX_TB value that marks payment-term rows and as the resource key for
    ''' the entity name in messages.
    ''' </summary>
    Public Const bfx As String = "PTD"

#End Region

    Private _code As String = String.Empty
    ''' <summary>
    ''' Marks Code as the key for data-bound controls. It has no setter because the key is fixed by
    ''' create, fetch or clone.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property


    Private _description As String = String.Empty
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Description", True)
            ' Nothing is stored as empty so the Equals call below never runs on Nothing, and
            ' assigning an unchanged value does not mark the object dirty.
            If value Is Nothing Then value = String.Empty
            If Not _description.Equals(value) Then
                _description = value
                PropertyHasChanged("Description")
            End If
        End Set
    End Property


    Private _lookUp As String = String.Empty
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookUp", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookUp.Equals(value) Then
                _lookUp = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Holds the flag text that is persisted in PSM_DATA: "Y" for True, empty for False. Reading is
    ''' case-insensitive, so a stored "y" also reads as True.
    ''' </summary>
    Private _taxInFirst As String = String.Empty
    Public Property TaxInFirst() As Boolean
        Get
            Return _taxInFirst.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("TaxInFirst", True)
            ' Compares against the current Boolean value, so setting True when "y" is already
            ' stored changes nothing and leaves the object clean.
            If Not TaxInFirst.Equals(value) Then
                If value Then
                    _taxInFirst = "Y"
                Else
                    _taxInFirst = String.Empty
                End If
                PropertyHasChanged("TaxInFirst")
            End If
        End Set
    End Property


#Region "    Public (shadowing) functions"

    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    ''' <summary>
    ''' Compares the code with the trimmed text of the argument, so the string " 30D " matches a PTD
    ''' coded "30D".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim wDOM As String = IDObject.ToString
        wDOM = wDOM.Trim
        Return _code.CompareTo(wDOM)

    End Function 'CompareTo

#End Region

#Region "    Validation Rules"

    Private Sub AddSharedCommonRules()

        '  no shared rule for this one

    End Sub

    Protected Overrides Sub _
           AddBusinessRules()

        AddSharedCommonRules()
        ' Rules are generated from the schema rather than written per field. Each field may get a
        ' required check, a pattern check and, when its name is found in CATMAPInfoList, a
        ' live-code check against LKUInfoList. Priorities 0, 1 and 2 order them in that sequence.
        For Each wField As ClassField In ClassSchema(Of PTD)._fieldList
            If wField.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, wField.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(wField.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(wField.FieldName, wField.RegexPattern), 1)
            End If

            Dim wCatInfo As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(wField.FieldName, wCatInfo) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, wField.FieldName, 2)
            End If


        Next

        MyBase.AddBusinessRules()
    End Sub


#End Region


    ''' <summary>
    ''' Private so objects come only from the factories, the data portal or cloning. Reading
    ''' CurrentBECode here fixes the entity scope for the object's lifetime.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = velvatixContext.CurrentBECode


    End Sub
    ''' <summary>
    ''' Returns an object with an empty code, without the data portal, the duplicate check or a rule
    ''' check.
    ''' </summary>
    Public Shared Function BlankPTD() As PTD
        Return New PTD
    End Function

    ''' <summary>
    ''' pCode is used exactly as given; NewBO is the path that trims it. A key that already exists
    ''' for this entity is rejected before the data portal creates the object.
    ''' </summary>
    Public Shared Function NewPTD(ByVal pCode As String) As PTD

        ' KeyDuplicated queries the database rather than the cached list, so it also sees rows
        ' added since the cache was loaded.
        If KeyDuplicated(pCode) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(bfx)))
        End If
        Return DataPortal.Create(Of PTD)(New Criteria(pCode))

    End Function

    Public Shared Function NewBO(ByVal ID As String) As PTD
        Dim wDOM As String = ID.Trim()
        Return NewPTD(wDOM)
    End Function

    ''' <summary>
    ''' If no row matches, the returned object keeps its empty defaults rather than failing.
    ''' </summary>
    Public Shared Function GetPTD(ByVal pCode As String) As PTD

        Return DataPortal.Fetch(Of PTD)(New Criteria(pCode))

    End Function

    Public Shared Function GetBO(ByVal ID As String) As PTD
        Dim wDOM As String = ID.Trim()
        Return GetPTD(wDOM)
    End Function

    Public Shared Sub DeletePTD(ByVal pCode As String)

        DataPortal.Delete(New Criteria(pCode))
    End Sub

    ''' <summary>
    ''' A clean or invalid object is rejected with a ValidationException before anything is sent.
    ''' ApplyEdit commits any pending edit level first, and the client-side cache is cleared before
    ''' the base Save sends the object through the data portal.
    ''' </summary>
    Public Overrides Function Save() As PTD


        If Not Me.IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(bfx)))
        End If

        ApplyEdit()
        PTDInfoList.InvalidateCache()
        Return MyBase.Save

    End Function

    ''' <summary>
    ''' Copies this object under a new trimmed key; for example, ClonePTD(" 30D ") yields code "30D"
    ''' with the same description, lookup and flag. MarkNew makes the copy new and dirty, so Save
    ''' accepts it, and CheckRules re-evaluates validity for the new key.
    ''' </summary>
    Public Function ClonePTD(ByVal ID As String) As PTD

        Dim obj As PTD
        obj = MyBase.Clone()
        Dim wDOM As String = ID.Trim
        obj._code = wDOM
        obj.MarkNew()
        obj.ValidationRules.CheckRules()
        obj.ApplyEdit()
        Return obj

    End Function

    ''' <summary>
    ''' Carries the key across the data portal, so it must stay serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _code As String = String.Empty
        Public Sub New(ByVal pCode As String)
            _code = pCode
        End Sub
    End Class
    ''' <summary>
    ''' RunLocal keeps creation on the caller's side with no database access: only the key is set,
    ''' and a first rule check makes IsValid reflect empty required fields.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

        _code = criteria._code


        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' Selects rows matching entity, table marker and key. If several match, the last one read
        ' wins; if none match, the fields stay empty.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim singleQ = From _PTD In ctx.DataContext.velvatix_RFMSCs _
                            Where _
                                _PTD.VELVATIX_DB = _DTB AndAlso _
                                _PTD.VELVATIX_TB = PTD.bfx AndAlso _
                                _PTD.KEY_FIELDS = criteria._code
            For Each wPTD In singleQ
                ' The packed payload is kept in _data so the unpacked fields can be written back
                ' into it on save.
                _data = wPTD.PSM_DATA.TrimEnd
                ' The key comes from KEY_FIELDS and the other fields are cut from PSM_DATA.
                ' TrimEnd strips the padding so the setters' equality checks and the "Y" test work
                ' on the bare values.
                _code = ClassSchema(Of PTD).getSubData("_code", wPTD.KEY_FIELDS).TrimEnd
                _description = ClassSchema(Of PTD).getSubData("_description", _data).TrimEnd
                _lookUp = ClassSchema(Of PTD).getSubData("_lookUp", _data).TrimEnd
                _taxInFirst = ClassSchema(Of PTD).getSubData("_taxInFirst", _data).TrimEnd
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Packed record payload shared between fetch and insert; it stays empty for an object that was
    ''' never fetched.
    ''' </summary>
    Private _data As String = String.Empty
    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim wKey As String = String.Empty

            ' Each field is written into its slot by schema name: the code into the key string,
            ' the rest into the payload. LookUp is also passed to the procedure on its own, along
            ' with today's date converted by ToSunDate.
            ClassSchema(Of PTD).setSubData("_code", _code, wKey)
            ClassSchema(Of PTD).setSubData("_description", _description, _data)
            ClassSchema(Of PTD).setSubData("_lookUp", _lookUp, _data)
            ClassSchema(Of PTD).setSubData("_taxInFirst", _taxInFirst, _data)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, PTD.bfx, wKey, _lookUp, Today().ToSunDate, _data)


        End Using
    End Sub

    ''' <summary>
    ''' Update reuses Insert, so new and existing objects are written through the same
    ''' velvatix_RFMSC_InsertUpdate call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()


    End Sub
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_code))
    End Sub

    ''' <summary>
    ''' Removes every row matching entity, marker and key. When none match, SubmitChanges has
    ''' nothing to delete and no error is raised.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim singleQ = From _PTD In ctx.DataContext.velvatix_RFMSCs _
                            Where _
                                _PTD.VELVATIX_DB = _DTB AndAlso _
                                _PTD.VELVATIX_TB = PTD.bfx AndAlso _
                                _PTD.KEY_FIELDS = criteria._code

            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(singleQ)
            ctx.DataContext.SubmitChanges()
        End Using

    End Sub

    Protected Overrides Sub _
       DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Runs only where the data portal executes on the server, clearing that process's cached
        ' PTDInfoList after each portal operation. The client copy is cleared in Save.
        If ApplicationContext.ExecutionLocation = _
           ApplicationContext.ExecutionLocations.Server Then
            PTDInfoList.InvalidateCache()
        End If
    End Sub


    ''' <summary>
    ''' Answers from the cached PTDInfoList, so a row written since the cache loaded is not seen.
    ''' KeyDuplicated queries the database instead.
    ''' </summary>
    Public Shared Function Exists(ByVal pCode As String) As Boolean

        Dim wCreditorInfo As PTDInfo = Nothing
        Return PTDInfoList.ContainsCode(pCode, wCreditorInfo)

    End Function

    Public Shared Function KeyDuplicated(ByVal pCode As String) As Boolean

        Dim cmd As ExistsCommand
        ' The command travels through the data portal, so the query runs wherever the portal
        ' executes and the answer comes back in the command's Exists property.
        cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pCode))
        Return cmd.Exists

    End Function
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _code As String = String.Empty
        Public Sub New(ByVal pCode As String)

            ' The entity code is read on the caller's side before the command is serialized, so
            ' the check runs against the caller's entity.
            _DTB = velvatixContext.CurrentBECode
            _code = pCode
        End Sub


        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Protected Overrides Sub _
          DataPortal_Execute()

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim singleQ = From _row In ctx.DataContext.velvatix_RFMSCs _
                                Where _
                                _row.VELVATIX_DB = _DTB AndAlso _
                                _row.VELVATIX_TB = PTD.bfx AndAlso _
                                _row.KEY_FIELDS = _code

                ' Any count above zero is reported as an existing key.
                mExists = singleQ.Count > 0
            End Using

        End Sub
    End Class


    ''' <summary>
    ''' These IGenPartObject members expose the factories and type metadata to generic code that
    ''' handles reference objects without knowing their type.
    ''' </summary>
    Public Function CloneBO(ByVal newID As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePTD(newID)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Appends "|" and "Test" to a copy of the standard reference command list, so the shared list
    ''' itself is left unchanged.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim x As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
        x.Add("|")
        x.Add("Test")
        Return x.ToArray

    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        'DON'T REPLACE this piece of code with typeof( ).ToString
        Return GetType(PTD).ToString
    End Function

    ''' <summary>
    ''' Leaf is applied to the full type name.
    ''' </summary>
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(PTD).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the whole cached PTDInfo list.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return PTDInfoList.GetPTDInfoList
    End Function
End Class
End Namespace
