' Loads category/code rows from table SSRFANV for the caller's current business entity
' (CurrentBECode) and serves them from shared caches for lookups and validation rules.
' DataPortal_Fetch turns every row into an NCInfo. GetNCInfoList_Full keeps that full list in
' _list, tagged with the entity in _DTB. GetNCDicByCategory builds per-category dictionaries from
' it, tagged with _ncDicDTB. The public factories and lookups read these caches, and most of them
' drop items whose DataAccessGroup fails UsrMan.DAG.CanAccess. Both caches are rebuilt when the
' entity changes or InvalidateCache clears them.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports System.Linq
Imports velvatix.Helper

Namespace LA

#Region " NCInfo "

''' <summary>
''' Immutable row object whose identity is "category:code", the same string form that CompareTo
''' parses back.
''' </summary>
<Serializable()> _
Public Class NCInfo
    Inherits ReadOnlyBase(Of NCInfo)
    Implements IInfo, IInfoStatus, IComparable

#Region " Business Methods "

   Private _category As String = String.Empty
   Public ReadOnly Property Category() As String
      Get
         Return _category
      End Get
   End Property
   Private _code As String = String.Empty
   Public ReadOnly Property Code() As String Implements IInfo.Code
      Get
         Return _code
      End Get
   End Property
   Private _lookup As String = String.Empty
   Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
      Get
         Return _lookup
      End Get
   End Property
   Private _name As String = String.Empty
   Private ReadOnly Property IInfo_Description() As String Implements IInfo.Description
      Get
         ' Description and IInfo.Description both pass the stored name through
         ' StrUtilities.VNI2UniCode, while Descriptn returns it unconverted.
         Return StrUtilities.VNI2UniCode(_name)
      End Get
   End Property
   Public ReadOnly Property Description() As String
      Get
         Return StrUtilities.VNI2UniCode(_name)
      End Get
   End Property
   Public ReadOnly Property Descriptn() As String
      Get
         Return _name
      End Get
   End Property

   Private _prohbPost As String = String.Empty
   Public ReadOnly Property ProhbPost() As String
      Get
         Return _prohbPost
      End Get
   End Property
   ''' <summary>
   ''' A trimmed PROHB_POST of "Y" in any letter case gives Closed; any other value, including
   ''' empty, gives Active.
   ''' </summary>
   Public ReadOnly Property Status() As Byte Implements IInfoStatus.Status
       Get
           If _prohbPost.Trim.ToUpper = "Y" Then
               Return eStatus.Closed
           Else
               Return eStatus.Active
           End If
       End Get
   End Property
   Private _data1 As String = String.Empty
   Public ReadOnly Property DataAccessGroup() As String
      Get
         Return _data1
      End Get
   End Property
   Private _budgetCheck As String = String.Empty
   Public ReadOnly Property BudgetCheck() As String
      Get
         Return _budgetCheck
      End Get
   End Property
   Private _budgetStop As String = String.Empty
   Public ReadOnly Property BudgetStop() As Boolean
      Get
         ' Passing True makes CSLA raise an exception when reading is denied, instead of returning
         ' False.
         CanReadProperty("BudgetStop", True)
         ' Unlike Status, this is a case-sensitive match, so only an uppercase "Y" counts as True.
         Return _budgetStop = "Y"
      End Get
    End Property

#Region "Overrides"
   Protected Overrides Function GetIdValue() As Object
      Return _category & ":" & _code
   End Function
#End Region
#Region "Compare"
   ''' <summary>
   ''' Compares against an ID of the form "category:code", by category first and then by code, both
   ''' trimmed and compared as strings.
   ''' </summary>
   Public Function CompareTo(ID As Object) As Integer Implements System.IComparable.CompareTo
      Dim tnc As Integer
      Dim code1, code2 As String
      ' For "AB:100", the match at position 0 comes from the anchored branch and yields "AB". The
      ' next match can only start right after a colon, yielding "100".
      code1 = Regex.Match(ID.ToString(), "(?<=[\:])[^\:]*|^[^\:]*").ToString()
      ' With no colon, as in "AB", NextMatch fails and ToString gives an empty string, so code2
      ' compares as empty.
      code2 = Regex.Match(ID.ToString(), "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString()
      tnc = _category.Trim.CompareTo(code1.Trim())
      If tnc <> 0 Then Return tnc
      tnc = _code.Trim.CompareTo(code2.Trim())
      Return tnc
   End Function
#End Region
   ''' <summary>
   ''' Clears the shared caches of the whole list, not anything held by this instance.
   ''' </summary>
   Public Sub InvalidateCache()
        NCInfoList.InvalidateCache()
   End Sub
   Friend Shared Function GetNCInfo(ByVal dr As SafeDataReader) As NCInfo
      Return New NCInfo(dr)
   End Function
   Friend Shared Function EmptyNCInfo() As NCInfo
      Return New NCInfo
   End Function
   Private Sub New()
      ' prevent direct creation
   End Sub
   ''' <summary>
   ''' Every column is trimmed here, so dictionary keys and the comparisons elsewhere work on
   ''' trimmed values.
   ''' </summary>
   Private Sub New(ByVal dr As SafeDataReader)
      _category = dr.GetString("CATEGORY").Trim
      _code = dr.GetString("CODE").Trim
      _lookup = dr.GetString("LOOKUP").Trim()
      _name = dr.GetString("NAME").Trim
      _prohbPost = dr.GetString("PROHB_POST").Trim
      _budgetCheck = dr.GetString("BUDGET_CHECK").Trim
      _budgetStop = dr.GetString("BUDGET_STOP").Trim
      _data1 = dr.GetString("DATA_1").Trim
   End Sub

#End Region

End Class

#End Region

#Region " NCInfoList "

<Serializable()> _
Public Class NCInfoList
   Inherits ReadOnlyListBase(Of NCInfoList, NCInfo)

#Region " Business Methods "
    <Serializable()>
    Private Class FilterCriteria
        Public _Category As String = String.Empty
        Public Sub New()
        End Sub

        Public Sub New(ByVal Category As String)
            _Category = Category
        End Sub
    End Class

#End Region

#Region " Lookup Function "

#Region " Transfer "
    ''' <summary>
    ''' Writes every accessible item whose code lies between Code_From and Code_To, inclusive, to an
    ''' XML file and returns how many rows were written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, _
                           ByVal Code_To As String, _
                           ByVal FileName As String) As Integer
        Dim dt As DataTable = New DataTable(GetType(NC).ToString)
        Dim adapter As New Csla.Data.ObjectAdapter()

        For Each info As NCInfo In NCInfoList.GetNCInfoList()
            ' The range test is a VB string comparison, so it is lexical. With "100" to "200", the
            ' code "1500" is included and "30" is not.
            If info.Code >= Code_From And info.Code <= Code_To Then
                ' ObjectAdapter adds a column for each public property of the loaded NC object,
                ' including CSLA state properties.
                adapter.Fill(dt, NC.GetNC(info.Category, info.Code))
            End If
        Next
        ' Drops the CSLA state columns. If one Remove throws, the exception is swallowed and the
        ' removals after it are skipped.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        Dim dc As DataColumn

        ' Attribute mapping writes each row as one element, with its values as attributes.
        For Each dc In dt.Columns
            dc.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
#End Region

#End Region

#Region " Constructor "

    Private Shared _list As NCInfoList
    ''' <summary>
    ''' Entity code that _list was loaded for. A different current entity forces a reload.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As Object = New Object() 'create an object for locking
    Private Sub New()
        ' The shared _DTB is written only under the lock in GetNCInfoList_Full, together with the
        ' list it was loaded for.
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Returns a new list on each call, holding only the cached items whose DataAccessGroup the
    ''' current user can access. The shared cache is left unchanged.
    ''' </summary>
    Public Shared Function GetNCInfoList() As NCInfoList
        Dim tl As NCInfoList = GetNCInfoList_Full()
        Dim rel As New NCInfoList()
        ' The list is read-only outside loading, so it is opened for Add with events muted and
        ' closed again afterwards.
        rel.RaiseListChangedEvents = False
        rel.IsReadOnly = False
        For Each nc As NCInfo In tl
            If UsrMan.DAG.CanAccess(nc.DataAccessGroup) Then
                rel.Add(nc)
            End If
        Next
        rel.RaiseListChangedEvents = True
        rel.IsReadOnly = True

        Return rel
    End Function

    ''' <summary>
    ''' Returns the unfiltered cached list, fetching it again when it is empty or was loaded for
    ''' another entity.
    ''' </summary>
    Private Shared Function GetNCInfoList_Full() As NCInfoList
        '' create an instance of the NCInfoList and re load the list again
        '' prevent the list.empty or null
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            ' _DTB records the business entity of the list; DataPortal_Fetch binds the caller's
            ' current entity as the SUN_DB parameter.
            SyncLock (_lockObj)
                ' The entity tag is written together with the fetch under the lock, so the tag and
                ' the list describe the same entity.
                _DTB = Context.velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of NCInfoList)(New FilterCriteria())
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Function GetNCInfoListByCategory(ByVal Category As String) As NCInfoList
        ' Clears both caches when the list cache belongs to another entity. The dictionary is then
        ' rebuilt from a fresh fetch.
        If _DTB <> Context.velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim rel As New NCInfoList()
        rel.RaiseListChangedEvents = False
        rel.IsReadOnly = False

        For Each pair As KeyValuePair(Of String, NCInfo) In GetNCDicByCategory(Category)
            If UsrMan.DAG.CanAccess(pair.Value.DataAccessGroup) Then
                rel.Add(pair.Value)
            End If
        Next
        rel.RaiseListChangedEvents = True
        rel.IsReadOnly = True

        Return rel
    End Function

    ''' <summary>
    ''' Returns an empty NCInfo (all fields empty strings), never Nothing, when the code is absent.
    ''' No access-group check is applied here.
    ''' </summary>
    Public Shared Function GetNCInfo(ByVal Category As String, ByVal Code As String) As NCInfo
        Dim rel As NCInfo = NCInfo.EmptyNCInfo
        If GetNCDicByCategory(Category).ContainsKey(Code) Then
            rel = GetNCDicByCategory(Category).Item(Code)
        End If
        Return rel
    End Function

    ''' <summary>
    ''' Nulls both caches. The next lookup refetches from the database; _DTB is left as it is.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _ncDic = Nothing
    End Sub
    ''' <summary>
    ''' Determine if the code exists in the category, this function also make sure that the category 
    ''' belongs to the caller
    ''' </summary>
    ''' <param name="Category">Category</param>
    ''' <param name="code">Account Number</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ContainsCode(ByVal Category As String, ByVal code As String, Optional ByRef RetInfo As NCInfo = Nothing) As Boolean
        If String.IsNullOrEmpty(Category) Then
            Return False
        End If

        ' RetInfo is filled whenever the code exists, even when access is then denied and False is
        ' returned.
        If GetNCDicByCategory(Category).ContainsKey(code) Then
            RetInfo = GetNCDicByCategory(Category).Item(code)
            If UsrMan.DAG.CanAccess(RetInfo.DataAccessGroup) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Also converts the "No Description" resource text when the code is absent.
    ''' </summary>
    Public Shared Function GetDescription(ByVal Cat As String, ByVal Code As String) As String
        Return GetDescriptn(Cat, Code).ToUnicode
    End Function

    Public Shared Function GetDescriptn(ByVal Cat As String, ByVal Code As String) As String
        If GetNCDicByCategory(Cat).ContainsKey(Code) Then
            Return GetNCDicByCategory(Cat).Item(Code).Descriptn
        Else
            Return SatResourceProxy.ResStr("No Description")
        End If
    End Function
#End Region

#Region " Analytical Rule "
    ''' <summary>
    ''' Validation rule that accepts a null, empty or whitespace-only property value. Any other
    ''' value must pass ContainsLiveCode.
    ''' </summary>
    Public Shared Function LiveOrEmptyCode(Of T, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        ' CStr of Nothing gives Nothing, which is replaced by an empty string, so a null property passes as blank.
        Dim Code As String = If(CStr(CallByName(Target, e.PropertyName, CallType.Get)), String.Empty).TrimEnd()
        Dim Cat As String = e.AnalysisCategory
        If String.IsNullOrEmpty(Code) Then
            Return True
        End If
        If String.IsNullOrEmpty(Code.Trim) Then
            Return True
        End If
        Return ContainsLiveCode(Target, e)
    End Function

    ''' <summary>
    ''' Rule check: reads the property named by e.PropertyName and looks it up in the category given
    ''' by AnalRuleArg. On failure it puts the message in e.Description and returns False.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim Code As String
        Dim Cat As String

        Code = CStr(CallByName(Target, e.PropertyName, CallType.Get)).Trim
        Cat = DirectCast(e, AnalRuleArg).AnalysisCategory.Trim

        Dim AttItem As NDInfo = NDInfoList.GetNDInfo(Cat)
        ' A category with no description, or one marked NonValidated, accepts any code without a
        ' lookup.
        If String.IsNullOrEmpty(AttItem.Description) OrElse AttItem.NonValidated Then
            Return True
        End If
        If (GetNCDicByCategory(Cat)).ContainsKey(Code) Then
            Dim nc As NCInfo = (GetNCDicByCategory(Cat)).Item(Code)
            If UsrMan.DAG.CanAccess(nc.DataAccessGroup) Then
                ' Only a Closed status is rejected, and Status yields Closed only for PROHB_POST
                ' "Y".
                Select Case nc.Status
                    Case eStatus.Closed
                        e.Description = String.Format(SatResourceProxy.ResStr("CLOSED"), SatResourceProxy.ResStr("NC"), Code)
                        Return False
                    Case eStatus.Suspended
                        e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), SatResourceProxy.ResStr("NC"), Code)
                        Return False
                End Select
                Return True
            Else
                ' An inaccessible code gets the same NOSUCHITEM message as a missing one.
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), StrUtilities.Nz(AttItem.Description, Cat), Code)
                Return False
            End If
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), StrUtilities.Nz(AttItem.Description, Cat), Code)
            Return False
        End If
    End Function
#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Dim Parent As XNamespace = XNamespace.Get("")
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                cm.CommandType = CommandType.Text

                If String.IsNullOrEmpty(criteria._Category) Then
                    ' The XElement only joins the string parts. Value gives "SELECT * FROM SSRFANV
                    ' WHERE SUN_DB=@SUN_DB ORDER BY CATEGORY,CODE".
                    cm.CommandText = New XElement(Parent.GetName("Script"), _
                                                   "SELECT * FROM SSRFANV WHERE ", _
                                                   "SUN_DB=@SUN_DB ORDER BY CATEGORY,CODE" _
                                                   ).Value.Trim
                    cm.Parameters.AddWithValue("@SUN_DB", Context.velvatixContext.CurrentBECode)
                Else
                    cm.CommandText = New XElement(Parent.GetName("Script"), _
                                                   "SELECT * FROM SSRFANV WHERE ", _
                                                   "SUN_DB=@SUN_DB AND ", _
                                                   "CATEGORY=@CATEGORY ORDER BY CATEGORY,CODE" _
                                                   ).Value.Trim
                    cm.Parameters.AddWithValue("@SUN_DB", Context.velvatixContext.CurrentBECode)
                    cm.Parameters.AddWithValue("@CATEGORY", criteria._Category)
                End If

                Using dr As New SafeDataReader(cm.ExecuteReader)
                    Dim item As NCInfo
                    While dr.Read()
                        item = NCInfo.GetNCInfo(dr)
                        Me.Add(item)
                    End While
                End Using
            End Using
        End Using
        ' Restores the read-only state and list events that were switched off for loading.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Dictionary "
   ''' <summary>
   ''' Outer key is the category exactly as the caller passed it. Inner key is the trimmed code.
   ''' </summary>
   Private Shared _ncDic As Dictionary(Of String, Dictionary(Of String, NCInfo))
   Private Shared _ncDicDTB As String = String.Empty
   Private Shared Function GetNCDicByCategory(ByVal pCategory As String) As Dictionary(Of String, NCInfo)
      ' SyncLock is re-entrant on the same thread, so the nested lock in GetNCInfoList_Full does
      ' not block while this lock is held.
      SyncLock (_lockObj)
      ' A change of entity discards every category dictionary built for the previous entity.
      If _ncDic Is Nothing OrElse _ncDicDTB <> Context.velvatixContext.CurrentBECode Then
         _ncDic = New Dictionary(Of String, Dictionary(Of String, NCInfo))
         _ncDicDTB = Context.velvatixContext.CurrentBECode
      End If

      If Not _ncDic.ContainsKey(pCategory) Then
         Dim tl As NCInfoList = GetNCInfoList_Full()
         Dim newdic As Dictionary(Of String, NCInfo) = New Dictionary(Of String, NCInfo)()
         ' Each category is built once and cached, even when it has no codes, so an unknown
         ' category yields an empty dictionary.
         _ncDic.Add(pCategory, newdic)
         ' Matching ignores case and surrounding spaces on the requested category. So "ab" and "AB
         ' " get separate cache entries with the same contents.
         For Each nc As NCInfo In From info As NCInfo In tl Where info.Category.Equals(pCategory.Trim, StringComparison.OrdinalIgnoreCase) Order By info.Code
            ' Dictionary keys are case-sensitive, so codes differing only in case stay distinct. A
            ' code repeated within one category would make Add throw.
            newdic.Add(nc.Code, nc)
         Next
         Return newdic
      End If
      Return _ncDic.Item(pCategory)
      End SyncLock
   End Function
#End Region

End Class

#End Region
End Namespace
