' A CSLA editable business object for one reference record, held as a row in velvatix_RFMSC and
' identified by the current business-entity code, the constant table tag and a key string. The
' three editable properties are packed into and unpacked from that row's PSM_DATA text by
' ClassSchema SetSubData/GetSubData, and the key into KEY_FIELDS. The shared factory methods go
' through DataPortal, which calls the DataPortal_ methods below. Both Save and server-side portal
' completion invalidate the TBDInfoList cache. Validation rules are built from the ClassSchema
' field list.
Imports Csla
Imports Csla.Serialization
Imports Csla.Data
Imports Csla.Validation
Imports System.ComponentModel

Imports velvatix.Helper
Imports velvatix.Helper.Context

<Serializable()> Public Class TBD

	Inherits BusinessBase(Of TBD)
	Implements IGenPartObject
	Implements IComparable
	Implements IDocLink

	''' <summary>
	''' Filled from velvatixContext.CurrentBECode in the constructor, so each object keeps the
	''' business entity it was created under. Every fetch, insert and delete filters or writes
	''' VELVATIX_DB with it.
	''' </summary>
	Private _DTB As String = String.Empty

	''' <summary>
	''' Written to or matched against VELVATIX_TB in every query and write, to tell these rows apart
	''' from other record types in the same table.
	''' </summary>
	Friend Const xx As String = "TBD"

	Private _tbdCode As String = String.Empty
	Private _tableName As String = String.Empty
	Private _dag As String = String.Empty
	Private _suspend As String = String.Empty

	#Region " Properties and Methods "

	' property declarations and database interactions

	<System.ComponentModel.DataObjectField(True, False)> _
	Public ReadOnly Property TbdCode() As String
		Get
			Return _tbdCode
		End Get
	End Property

	Public Property TableName() As String
		Get
			Return _tableName
		End Get
		Set(ByVal value As String)
			' The setters follow one pattern: check write rights, turn Nothing into an empty
			' string so the backing field is never null and Equals is safe, and only mark the
			' object changed when the value really differs.
			CanWriteProperty("TableName", True)
			If value Is Nothing Then value = String.Empty
			If Not _tableName.Equals(value) Then
				_tableName = value
				PropertyHasChanged("TableName")
			End If
		End Set
	End Property

	Public Property Dag() As String
		Get
			Return _dag
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Dag", True)
			If value Is Nothing Then value = String.Empty
			If Not _dag.Equals(value) Then
				_dag = value
				PropertyHasChanged("Dag")
			End If
		End Set
	End Property

	Public Property Suspend() As String
		Get
			Return _suspend
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Suspend", True)
			If value Is Nothing Then value = String.Empty
			If Not _suspend.Equals(value) Then
				_suspend = value
				PropertyHasChanged("Suspend")
			End If
		End Set
	End Property

    #End Region 'Properties

	Protected Overrides Function GetIdValue() As Object
        Return _tbdCode
	End Function

	''' <summary>
	''' Compares the trimmed code with the argument's trimmed ToString text using VB string
	''' operators. For example, code " A1 " against "B" compares "A1" with "B" and returns -1. A
	''' Nothing argument throws on ToString.
	''' </summary>
	Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim argString As String = IDObject.ToString()
        Dim idstring As String = argString.Trim

        If _tbdCode.Trim < idstring Then Return -1
        If _tbdCode.Trim > idstring Then Return 1

        Return 0
    End Function

	#Region "Common Rules"
	Private Sub AddSharedCommonRules()
	End Sub
	#End Region 'Common Rules for DataEntry and SelectionCriteria


	#Region " Business Rules "

	' rules are implemented by overriding the AddBusinessRules sub in Validation Rules region 
	' and adding new rules to the collection.

	#Region " Validation Rules "

	' begin with calls to the base class validation rules(i.e. StringRequired)
	' as required.
	' don't actually trap for name.Length = 50 or more, suggest using maxlength attribute of textbox as 
	' a better solution.
	Protected Overrides Sub AddBusinessRules()
		' add other validation rules
		AddSharedCommonRules()

		' Required fields get StringRequired at priority 0, and fields with a pattern get
		' RegExMatch at priority 1, so the format check is ordered after the presence check.
		For Each fld As BusinessRules.ClassField In BusinessRules.ClassSchema(Of TBD)._fieldList
			If fld.Required Then
				ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
			End If
			If Not String.IsNullOrEmpty(fld.RegexPattern) Then
				ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
			End If
		Next


		MyBase.AddBusinessRules()
	End Sub

	#End Region ' Validation Rules

	#End Region 'Business Rules

	#Region " Factory Methods "

	''' <summary>
	''' Private, so instances come only from the factories or DataPortal.
	''' </summary>
	Private Sub New()
		Me._DTB = velvatixContext.CurrentBECode
	End Sub

	Public Shared Function BlankTBD() As TBD
		Return New TBD
	End Function

	Public Shared Function NewTBD(ByVal pTbdCode As String) As TBD
		' Refuses to create a record whose key already exists for the current business entity and
		' raises a SecurityException built from the NOACCESS resource text. NewTBD passes the key
		' through untrimmed, but NewBO trims it first.
		If KeyDuplicated(pTbdCode) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TBD")))
        Return DataPortal.Create(Of TBD)(New Criteria(pTbdCode))
	End Function

    Public Shared Function NewBO(ByVal ID As String) As TBD
        Dim myId As String = ID.Trim()

        Return NewTBD(myId)
    End Function

	Public Shared Function GetTBD(ByVal pTbdCode As String) As TBD
        Return DataPortal.Fetch(Of TBD)(New Criteria(pTbdCode))
	End Function

    Public Shared Function GetBO(ByVal ID As String) As TBD
        Dim myId As String = ID.Trim()

        Return GetTBD(myId)
    End Function

	Public Shared Sub DeleteTBD(ByVal pTbdCode As String)
        DataPortal.Delete(New Criteria(pTbdCode))
	End Sub

    ''' <summary>
    ''' Save first requires unsaved changes and then a valid object. ApplyEdit commits any open edit
    ''' levels before the cache is cleared and the base save runs.
    ''' </summary>
    Public Overrides Function Save() As TBD
		If Not IsDirty Then
			Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
		End If
		If Not IsSavable Then
			Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TBD")))
		End If
		ApplyEdit()
		TBDInfoList.InvalidateCache()
		Return MyBase.Save()
	End Function

	''' <summary>
	''' Deep-copies this object and gives the copy the trimmed new code, so " X9 " becomes "X9".
	''' MarkNew makes its save go through DataPortal_Insert, and rules are rechecked for the new
	''' key.
	''' </summary>
	Public Function CloneTBD(ByVal ID As String) As TBD
		Dim tmp As TBD = Clone()
        Dim myId As String = ID.Trim()

        tmp._tbdCode = myId
		tmp.MarkNew()
		tmp.ValidationRules.CheckRules()
		tmp.ApplyEdit()
		Return tmp
	End Function

	<CSLA.RunLocal()> _
	Private Sub DataPortal_Create(ByVal criteria As Criteria)
		_tbdCode = criteria._tbdCode
		ValidationRules.CheckRules()
	End Sub

	Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Dim sSearch As String
        Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' If no row matches, the fields stay empty. If several match, the last one read wins.
            ' The code comes from KEY_FIELDS, and the other fields come from PSM_DATA, with
            ' trailing padding trimmed.
            Dim _TBD = From _UTD In CTX.DataContext.velvatix_RFMSCs Where _UTD.VELVATIX_DB = _DTB AndAlso _UTD.VELVATIX_TB = xx AndAlso _UTD.KEY_FIELDS = criteria._tbdCode
            For Each _UTD1 In _TBD
                sSearch = _UTD1.PSM_DATA.TrimEnd
                _tbdCode = ClassSchema(Of TBD).GetSubData("_tbdCode", _UTD1.KEY_FIELDS).TrimEnd
                _tableName = ClassSchema(Of TBD).GetSubData("_tableName", sSearch).TrimEnd
                _dag = ClassSchema(Of TBD).GetSubData("_dag", sSearch).TrimEnd
                _suspend = ClassSchema(Of TBD).GetSubData("_suspend", sSearch).TrimEnd
			Next
		End Using
	End Sub

	Protected Overrides Sub DataPortal_Insert()
		Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim sKey As String = String.Empty
            Dim sData As String = String.Empty

            ' The key goes into sKey, and the three data fields go together into sData. _dag is
            ' also passed on its own as a separate argument.
            ClassSchema(Of TBD).SetSubData("_tbdCode", _tbdCode, sKey)
            ClassSchema(Of TBD).SetSubData("_tableName", _tableName, sData)
            ClassSchema(Of TBD).SetSubData("_dag", _dag, sData)
            ClassSchema(Of TBD).SetSubData("_suspend", _suspend, sData)

            CTX.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, xx, sKey, _dag, Today.ToSunDate, sData)
		End Using
	End Sub

	Protected Overrides Sub DataPortal_Update()
		' An update takes the same write path as an insert.
		DataPortal_Insert()
	End Sub

	Protected Overrides Sub DataPortal_DeleteSelf()
		' Deletes through the criteria path, using this object's current code.
		DataPortal_Delete(New Criteria(_tbdCode))
	End Sub

	Private Sub DataPortal_Delete(ByVal criteria As Criteria)
		Using cnn = ContextManager(Of REF_DATADataContext).GetDataContext()
			Dim TBD = From _UTD In cnn.DataContext.velvatix_RFMSCs _
				Where _UTD.VELVATIX_DB = _DTB AndAlso _UTD.VELVATIX_TB = xx AndAlso _UTD.KEY_FIELDS = criteria._tbdCode
			' Removes every row matching the three-part key, not only the first.
			cnn.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(TBD)
			cnn.DataContext.SubmitChanges()
		End Using
	End Sub

	Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
		' The guard limits this invalidation to calls that complete on the server. Save has
		' already cleared the cache on the caller's side before the portal call.
		If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
			TBDInfoList.InvalidateCache()
		End If
	End Sub

	#End Region 'Factory Methods

	#Region " Nested Classes "

	<Serializable()> _
    Private Class Criteria
		Public _tbdCode As String = String.Empty
		Public Sub New(ByVal pTbdCode As String)
			_tbdCode = pTbdCode
		End Sub
    End Class


	#End Region 'Nested Classes


    ''' <summary>
    ''' Looks only at TBDInfoList's cache and never triggers a fetch. The matched info in temp is
    ''' discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal pTbdCode As String) As Boolean
        Dim myKey As String = pTbdCode
        Dim temp As TBDInfo = Nothing
        'check caches without causing a datafetch
        Return TBDInfoList.ContainsCode(myKey, temp)
    End Function

    Public Shared Function KeyDuplicated(ByVal pTbdCode As String) As Boolean
        ' Counts rows with the same entity, table tag and key, using SQL text in which each single
        ' quote is doubled, so O'K is sent as O''K. The entity code is read from the context at
        ' call time rather than from _DTB.
        Dim safeDb As String = If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''")
        Dim safeCode As String = If(pTbdCode, String.Empty).Replace("'", "''")
        Dim sSql As String = (<SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= safeDb %>' AND VELVATIX_TB='<%= xx %>' AND KEY_FIELDS='<%= safeCode %>' </SqlText>).Value.Trim
        Return SQLCommander.GetScalarInteger(sSql, "") > 0
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneTBD(newId)
    End Function

    Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Extends the standard reference commands with a separator, two build commands, another
        ' separator and Import.
        Dim lst = StandardReferenceCommands().ToList
        lst.Add("Seperator")
        lst.Add("BuildTable")
        lst.Add("BuildDatabase")
        lst.Add("Seperator")
        lst.Add("Import")
        Return lst.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(TBD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(TBD).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return TBDInfoList.GetTBDInfoList
    End Function

    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Joins the transaction type and the code with "#", so type T and code A1 give "T#A1".
        Return String.Format("{0}#{1}", Get_TransType(), _tbdCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(TBD).ToString.Leaf
    End Function

End Class
