' Maintains budget ledger definitions held as rows of the SSRFMSCs reference table, each tagged
' "BUD" in SUN_TB and scoped by SUN_DB. The editable BD object is created, fetched, saved and
' deleted through the CSLA data portal. It unpacks and repacks its fields from the row's
' KEY_FIELDS, SUN_DATA and UPDATED strings using the layout held by ClassSchema(Of BD). BDInfo is
' the read-only counterpart built from the same rows with the same layout, and Save clears the
' BDInfoList cache so lists reflect the change. Shared helpers check for duplicates in the
' database, refuse some deletes and switch the client's current ledger.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Data
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports velvatix.UsrMan


Namespace LA
<Serializable()> Partial Public Class BD
  Inherits BusinessBase(Of BD)
  Implements IGenPartObject
#Region " Business Methods "
  Private Const ClassNameShort As String = "BD"
  ''' <summary>
  ''' Value of SUN_TB that marks a row as a budget definition; every query and the insert procedure
  ''' pass it.
  ''' </summary>
  Private Const STR_BUD As String = "BUD"
  Private _budgetCode As String
  Private _DTB As String
  Private SUN_TB As String
  ''' <summary>
  ''' Raw SUN_DATA of the fetched row; DataPortal_Insert calls SetSubData on it for each edited
  ''' field before handing it to the stored procedure.
  ''' </summary>
  Private data As String
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property BudgetCode() As String
    Get
      CanReadProperty("BudgetCode", True)
      Return _budgetCode
    End Get
  End Property
  Private _lookup As String
  ''' <summary>
  ''' Setters here turn Nothing into an empty string and raise PropertyHasChanged only when the
  ''' value differs, so assigning the same text leaves the object clean.
  ''' </summary>
  Public Property Lookup() As String
    Get
      CanReadProperty("Lookup", True)
      Return _lookup
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Lookup", True)
      If value Is Nothing Then value = String.Empty
      If Not _lookup.Equals(value) Then
        _lookup = value
        PropertyHasChanged("Lookup")
      End If
    End Set
  End Property
  Private _descriptn As String
  Public Property Descriptn() As String
    Get
      CanReadProperty("Descriptn", True)
      Return _descriptn
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Descriptn", True)
      If value Is Nothing Then value = String.Empty
      If Not _descriptn.Equals(value) Then
        _descriptn = value
        PropertyHasChanged("Descriptn")
      End If
    End Set
  End Property
  Private _dag As String
  Public Property Dag() As String
    Get
      CanReadProperty("Dag", True)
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
  Private _allowsUnbalanceJournal As String
  Public Property AllowsUnbalanceJournal() As String
    Get
      Return _allowsUnbalanceJournal
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _allowsUnbalanceJournal.Equals(value) Then
        _allowsUnbalanceJournal = value
        PropertyHasChanged("AllowsUnbalanceJournal")
      End If
    End Set
  End Property
  Private _updated As SmartDate
  ''' <summary>
  ''' Backed by a SmartDate but read and written as text through its Text property.
  ''' </summary>
  Public Property Updated() As String
    Get
      CanReadProperty("Updated", True)
      Return _updated.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Updated", True)
      If value Is Nothing Then value = String.Empty
      If Not _updated.Equals(value) Then
        _updated.Text = value
        PropertyHasChanged("Updated")
      End If
    End Set
  End Property
#End Region
#Region " Validation Rules "
  ''' <summary>
  ''' CSLA uses this value as the object's identity, so two BD objects with the same budget code
  ''' compare as equal.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _budgetCode
  End Function
  Private Sub AddSharedCommonRules()
    Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "BudgetCode")
    ' BudgetCode must be exactly one capital letter from B to K: "C" passes, while "A", "L" or
    ' "BC" fail.
    Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("BudgetCode", "^[B-K]$"))
    ' Accepts a single "Y", a single whitespace character, or the empty string; "N" or "YY" fail.
    Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("AllowsUnbalanceJournal", "^[Y\s]{1}$|^$"))
    Me.ValidationRules.AddRule(AddressOf DAInfoList.ContainsDAG, "Dag")
  End Sub
  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()
    MyBase.AddBusinessRules()
  End Sub
  Protected Overrides Sub AddAuthorizationRules()

  End Sub
#End Region
#Region " Factory Methods "
  Public Shared Function BlankBD() As BD
    Return New BD()
  End Function

  ''' <summary>
  ''' Asks the database through KeyDuplicated before creating, so a code already stored stops with
  ''' the NOACCESS message instead of producing a second row.
  ''' </summary>
  Public Shared Function NewBD(ByVal Code As String) As BD
    If KeyDuplicated(Code) Then
      Dim msg = SatResourceProxy.ResStr("NOACCESS")
      ExceptionThower.BusinessRuleStop(msg, Code)
    End If
    Return CSLA.DataPortal.Create(Of BD)(New Criteria(Code))
  End Function
  Public Shared Shadows Function NewBO(ByVal ID As String) As BD
    Return NewBD(ID)
  End Function
  Public Shared Function GetBD(ByVal Code As String) As BD
    Return CSLA.DataPortal.Fetch(Of BD)(New Criteria(Code))
  End Function
  Public Shared Shadows Function GetBO(ByVal ID As String) As BD
    Return GetBD(ID)
  End Function
  ''' <summary>
  ''' "H" is refused outright, the code SwitchLedger reserves for the hold file; any other code goes
  ''' through ContainsData first, so a ledger whose table has rows is not removed.
  ''' </summary>
  Public Shared Sub DeleteBD(ByVal Code As String)
    If Code = "H" Then
      ExceptionThower.BusinessRuleStop("Deleting Hold Ledger is not allowed")
      Return
    End If
    If (ContainsData(Code)) Then
      ExceptionThower.BusinessRuleStop("Can not delete budget, containing data")
      Return
    End If

    CSLA.DataPortal.Delete(New Criteria(Code))
  End Sub
#End Region
#Region " CSLA Save Overrides "
  ''' <summary>
  ''' Refuses a clean or invalid object with a ValidationException. It clears the BDInfoList cache
  ''' so the next list read sees the change, then commits pending edits with ApplyEdit before the
  ''' base save runs insert or update.
  ''' </summary>
  Public Overloads Overrides Function Save() As BD
    If Not Me.IsDirty Then
      Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    End If
    If Not Me.IsSavable Then
      Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("BD")))
    End If
    BDInfoList.InvalidateCache()
    Me.ApplyEdit()
    Return MyBase.Save()
  End Function
  ''' <summary>
  ''' The clone keeps every field but the code. MarkNew makes the next Save insert rather than
  ''' update, and the rules run again because the new code must again match B to K.
  ''' </summary>
  Public Function CloneBD(ByVal Code As String) As BD
    Dim BO As BD = MyBase.Clone()
    BO._budgetCode = Code
    BO.MarkNew()
    BO.ValidationRules.CheckRules()
    Return BO
  End Function
#End Region
#Region " Data Access "
  ''' <summary>
  ''' RunLocal keeps creation on the client; only the code is set before the rules run.
  ''' </summary>
  <RunLocal()> _
  Private Sub DataPortal_Create(ByVal criteria As Criteria)
    _budgetCode = criteria.BudgetCode
    ValidationRules.CheckRules()
  End Sub
  <Serializable()> _
  Private Class Criteria
    Public BudgetCode As String
    Public Sub New(ByVal BudgetCode As String)
      Me.BudgetCode = BudgetCode
    End Sub
  End Class
  ''' <summary>
  ''' Reads at most one row for this code; if none matches, the fields keep their defaults and the
  ''' rules are still checked.
  ''' </summary>
  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim q = From info In ctx.DataContext.SSRFMSCs _
                Where info.SUN_TB = STR_BUD _
                    And info.SUN_DB = _DTB _
                    And info.KEY_FIELDS = criteria.BudgetCode _
                Select info

      For Each row In q.Take(1)
        ' KEY_FIELDS, SUN_DATA and UPDATED are fixed-layout strings; GetSubData pulls each named
        ' field out of them using the layout registered for BD.
        _budgetCode = ClassSchema(Of BD).GetSubData("_budgetCode", row.KEY_FIELDS).TrimEnd()
        data = row.SUN_DATA.TrimEnd
        _descriptn = ClassSchema(Of BD).GetSubData("_descriptn", data).TrimEnd
        _dag = ClassSchema(Of BD).GetSubData("_dag", data).TrimEnd
        _allowsUnbalanceJournal = ClassSchema(Of BD).GetSubData("_allowsUnbalanceJournal", data).TrimEnd
        _lookup = row.LOOKUP.TrimEnd
        _updated.Text = ClassSchema(Of BD).GetSubData("_updated", row.UPDATED)
        Exit For
      Next

      ValidationRules.CheckRules()
    End Using
  End Sub

  Protected Overrides Sub DataPortal_Insert()
    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
      ClassSchema(Of BD).SetSubData("_descriptn", _descriptn, data)
      ClassSchema(Of BD).SetSubData("_dag", _dag, data)
      ClassSchema(Of BD).SetSubData("_allowsUnbalanceJournal", _allowsUnbalanceJournal, data)

      ' The same stored procedure serves insert and update, stamping the row with today's date
      ' converted by ToSunDate; DataPortal_Update simply calls this method.
      ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, STR_BUD, _budgetCode, _lookup, Today.ToSunDate, data)
    End Using
  End Sub

  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_budgetCode))
  End Sub
  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim q = From info In ctx.DataContext.SSRFMSCs _
                Where info.SUN_TB = STR_BUD _
                    AndAlso info.SUN_DB = _DTB _
                    AndAlso info.KEY_FIELDS = criteria.BudgetCode _
                Select info

      ' Every row matching the tag, SUN_DB and code is removed in one SubmitChanges.
      ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(q)
      ctx.DataContext.SubmitChanges()
    End Using
  End Sub
#End Region
#Region " Exists "
  ''' <summary>
  ''' Looks only in the cached BDInfoList, so a code saved since the list was loaded may be missed
  ''' until the cache is cleared; KeyDuplicated asks the database instead.
  ''' </summary>
  Public Shared Function Exists(ByVal BudgetCode As String) As Boolean
    Dim strCode As String = BudgetCode
    Dim info As BDInfo = Nothing
    Return BDInfoList.ContainsCode(strCode, info)
  End Function

  Public Shared Function KeyDuplicated(ByVal BudgetCode As String) As Boolean
    Dim result As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(BudgetCode))
    Return result.Exists
  End Function
  <Serializable()> _
  Private Class ExistsCommand
    Inherits CommandBase
    Public SunDb As String = String.Empty
    Public _BudgetCode As String = String.Empty
    Public ReadOnly Property Exists As Boolean
      Get
        Return mExists
      End Get
    End Property
    Private mExists As Boolean
    Public Sub New(ByVal BudgetCode As String)
      ' The current BE code is read here on the caller's side and travels with the serialized
      ' command, so the count query uses the caller's context wherever the portal runs it.
      SunDb = Context.CurrentBECode
      _BudgetCode = BudgetCode
    End Sub
    Protected Overrides Sub DataPortal_Execute()
      Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
        Dim q = From _row In ctx.DataContext.SSRFMSCs _
                Where _row.SUN_DB = SunDb _
                  AndAlso _row.SUN_TB = STR_BUD _
                  AndAlso _row.KEY_FIELDS = _BudgetCode
        mExists = q.Count > 0
      End Using
    End Sub
  End Class
#End Region
#Region " Private Methods "
  ''' <summary>
  ''' Counts rows in the ledger's own table, named SA + ledger + FLDG + current BE code, with every
  ''' "A" in the ledger replaced by "L"; ledger "C" with BE code "XYZ" gives SACFLDGXYZ. Both parts
  ''' must be letters, digits or underscores first, and any failure in the check or the query
  ''' returns False.
  ''' </summary>
  Private Shared Function ContainsData(ByVal pLedger As String) As Boolean
    Try
      If Not Regex.IsMatch(pLedger & Context.CurrentBECode, "^[A-Za-z0-9_]+$") Then Return False
      Dim sqlString = <Script>
                        SELECT COUNT(*) FROM SA<%= pLedger.Replace("A", "L") %>FLDG<%= Context.CurrentBECode %>
                      </Script>
      Dim sql = sqlString.Value.Trim
      Return SQLCommander.GetScalarInteger(sql, "") > 0
    Catch e As Exception
      Return False
    End Try
  End Function
#End Region
#Region " IGenPartObject "
  Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
    Return CloneBD(newId)
  End Function

  Function getBO1(ByVal id As String) As Object
    Return GetBO(id)
  End Function


  Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
    Return getBO1(id)
  End Function

  ''' <summary>
  ''' Commands the generic part framework offers for this object.
  ''' </summary>
  Function myCommands() As String() Implements IGenPartObject.myCommands
    Return New String() {"Create", "Amend", "Examine", "Delete"}
  End Function

  Function myFullName() As String Implements IGenPartObject.myFullName
    Return Me.GetType.ToString
  End Function

  Function myName() As String Implements IGenPartObject.myName
    Return ClassNameShort
  End Function

  Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    Return BDInfoList.GetBDInfoList()
  End Function
#End Region
#Region "Switch Budget"

  ''' <summary>
  ''' The code is trimmed and upper-cased first, so " c " becomes "C". "A" is accepted without a
  ''' lookup, "H" is refused as the hold file, and any other code must be in the cached list. The
  ''' client context key "LDG" is written only when the code differs from Context.CurrentLDG.
  ''' </summary>
  Public Shared Sub SwitchLedger(ByVal pLedger As String)
    pLedger = Nz(pLedger, String.Empty).Trim.ToUpper

    If String.IsNullOrEmpty(pLedger) Then
      ExceptionThower.BusinessRuleStop("Enter the Budget code you want to switch to")
    ElseIf pLedger = "H" Then
      ExceptionThower.BusinessRuleStop("Ledger {0} is used as Hold file", pLedger)
    ElseIf pLedger = "A" OrElse Exists(pLedger) Then
      If pLedger <> Context.CurrentLDG Then
        CSLA.ApplicationContext.ClientContext.Item("LDG") = pLedger
      End If
    Else
      ExceptionThower.BusinessRuleStop("InvalidLedger")
    End If
  End Sub
#End Region
End Class

''' <summary>
''' Read-only entry of a budget list, filled by FetchBDInfo from the same stored row layout as BD.
''' </summary>
<Serializable()> Public Class BDInfo
  Inherits ReadOnlyBase(Of BDInfo)
  Implements IInfo, IComparable

#Region " Business Methods "
  Private _budgetCode As String = String.Empty
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _budgetCode
    End Get
  End Property
  Private _descriptn As String = String.Empty
  ''' <summary>
  ''' IInfo.LookUp is served from the Dag value.
  ''' </summary>
  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _dag
    End Get
  End Property
  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property
  Private _dag As String = String.Empty
  Public ReadOnly Property Dag As String
    Get
      Return _dag
    End Get
  End Property
  Private _updated As String = String.Empty
  Private _allowsUnbalanceJournal As String = String.Empty

  ''' <summary>
  ''' Turns the stored flag into a Boolean by matching it against "Y".
  ''' </summary>
  Public ReadOnly Property AllowsUnbalanceJournal As Boolean
    Get
      Return _allowsUnbalanceJournal.MatchesRegExp("Y", True)
    End Get
  End Property
  Public ReadOnly Property Updated() As String
    Get
      Return _updated
    End Get
  End Property
#End Region
#Region "IComparable"
  Protected Overrides Function GetIdValue() As Object
    Return _budgetCode
  End Function
  ''' <summary>
  ''' Compares the budget code with the argument's string form using VB string operators, returning
  ''' -1, 0 or 1.
  ''' </summary>
  Public Function CompareTo(ByVal ID As Object) As Integer _
                                        Implements System.IComparable.CompareTo
    Dim other As String = ID.ToString
    If _budgetCode < other Then
      Return -1
    ElseIf _budgetCode > other Then
      Return 1
    Else
      Return 0
    End If
  End Function
#End Region


#Region " Factory Methods "
  ''' <summary>
  ''' Each new instance refreshes the shared _DTB with the current BE code.
  ''' </summary>
  Private Sub New() ' prevent direct creation
    _DTB = Context.CurrentBECode
  End Sub
  ''' <summary>
  ''' A Nothing code becomes an empty string through Nz.
  ''' </summary>
  Public Shared Function EmptyBDInfo(Optional ByVal BudgetCode As String = "") As BDInfo
    Dim obj As New BDInfo
    obj._budgetCode = BudgetCode.Nz(String.Empty)

    Return obj
  End Function

  Friend Shared Function FetchBDInfo(ByVal dr As SSRFMSC) As BDInfo
    Dim obj As New BDInfo
    With obj
      Dim data As String = dr.SUN_DATA
      ._budgetCode = ClassSchema(Of BD).GetSubData("_budgetCode", dr.KEY_FIELDS).TrimEnd
      ._descriptn = ClassSchema(Of BD).GetSubData("_descriptn", data).TrimEnd
      ._dag = ClassSchema(Of BD).GetSubData("_dag", data).TrimEnd
      ._allowsUnbalanceJournal = ClassSchema(Of BD).GetSubData("_allowsUnbalanceJournal", data).TrimEnd
      ' Unlike the other fields, the date text is trimmed at both ends.
      ._updated = ClassSchema(Of BD).GetSubData("_updated", dr.UPDATED).Trim
    End With
    Return obj
  End Function
#End Region
#Region " Budget table caching "
  Private Shared _budgetTable As DataTable = Nothing
  Private Shared _DTB As String = String.Empty
  ''' <summary>
  ''' Clears the shared budget table and the BDInfoList cache together, so both are rebuilt on next
  ''' use.
  ''' </summary>
  Public Shadows Sub InvalidateCache()
    _budgetTable = Nothing
    BDInfoList.InvalidateCache()
  End Sub
#End Region
End Class

End Namespace
