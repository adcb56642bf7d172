' Read-only document-link rows are loaded from velvatix_DOCLINK for the current
' velvatixContext.CurrentBECode into one shared, cached DOLInfoList, and each row becomes a
' DOLInfo with its text fields trimmed. GetDOLInfoList fetches the list on first use, or whenever
' CurrentBECode differs from the code the cache was built for. GetDolDic indexes that same list by
' Id text, and ContainsCode, GetDOLInfo and GetDescription look items up through it.
' InvalidateCache, called on either class, drops both the list and the dictionary so the next
' lookup refetches. TransferOut writes a range of the cached items to an XML file.
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports VELVATIXDocuments

Namespace DM
<Serializable()> Partial Public Class DOLInfo
    Inherits Csla.ReadOnlyBase(Of DOLInfo)
    Implements IComparable, velvatix.Helper.IInfo

    ''' <summary>
    ''' Row key from the ID column; it is also the source of Code and of the dictionary key
    ''' DOLInfoList uses for lookups.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' DataObjectField(True, True) marks Id as the primary key and as an identity column for
    ''' designer data binding.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Friend Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Id becomes text through VB's implicit conversion, e.g. 42 gives "42". DOLInfoList uses the
    ''' same text as its dictionary key, so ContainsCode(info.Code) finds the item.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' LookUp and Description expose the reference and the title through IInfo, so code that only
    ''' knows IInfo can show them.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            LookUp = _reference
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _title
        End Get
    End Property

    'autofield
    Friend _docId As Integer

    Public Property DocId() As Integer
        Get
            Return _docId
        End Get
        Friend Set(ByVal value As Integer)
            _docId = value
        End Set
    End Property

    ''' <summary>
    ''' FetchObject fills each of these fields with surrounding spaces trimmed, so comparisons
    ''' against them need no further trimming.
    ''' </summary>
    Private _transType, _reference, _analD0, _analD1, _analD2, _analD3, _analD4, _analD5, _analD6 _
    , _analD7, _analD8, _analD9 As String
    Public Property Title() As String
        Get
            Return _title
        End Get
        Friend Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Friend Set(ByVal value As String)
            _transType = value
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return _reference
        End Get
        Friend Set(ByVal value As String)
            _reference = value
        End Set
    End Property

    Public Property AnalD0() As String
        Get
            Return _analD0
        End Get
        Friend Set(ByVal value As String)
            _analD0 = value
        End Set
    End Property

    Public Property AnalD1() As String
        Get
            Return _analD1
        End Get
        Friend Set(ByVal value As String)
            _analD1 = value
        End Set
    End Property

    Public Property AnalD2() As String
        Get
            Return _analD2
        End Get
        Friend Set(ByVal value As String)
            _analD2 = value
        End Set
    End Property

    Public Property AnalD3() As String
        Get
            Return _analD3
        End Get
        Friend Set(ByVal value As String)
            _analD3 = value
        End Set
    End Property

    Public Property AnalD4() As String
        Get
            Return _analD4
        End Get
        Friend Set(ByVal value As String)
            _analD4 = value
        End Set
    End Property

    Public Property AnalD5() As String
        Get
            Return _analD5
        End Get
        Friend Set(ByVal value As String)
            _analD5 = value
        End Set
    End Property

    Public Property AnalD6() As String
        Get
            Return _analD6
        End Get
        Friend Set(ByVal value As String)
            _analD6 = value
        End Set
    End Property

    Public Property AnalD7() As String
        Get
            Return _analD7
        End Get
        Friend Set(ByVal value As String)
            _analD7 = value
        End Set
    End Property

    Public Property AnalD8() As String
        Get
            Return _analD8
        End Get
        Friend Set(ByVal value As String)
            _analD8 = value
        End Set
    End Property

    Public Property AnalD9() As String
        Get
            Return _analD9
        End Get
        Friend Set(ByVal value As String)
            _analD9 = value
        End Set
    End Property

    ''' <summary>
    ''' Filled as a plain integer from the UPDATED column; no date conversion is done here.
    ''' </summary>
    Private _updated As Integer
    Public Property Updated() As Integer
        Get
            Return _updated
        End Get
        Friend Set(ByVal value As Integer)
            _updated = value
        End Set
    End Property

    Private _updatedBy As String
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Friend Set(ByVal value As String)
            _updatedBy = value
        End Set
    End Property

    Private _title, _keywords, _comments As String

    Public Property Keywords() As String
        Get
            Return _keywords
        End Get
        Friend Set(ByVal value As String)
            _keywords = value
        End Set
    End Property
    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Friend Set(ByVal value As String)
            _comments = value
        End Set
    End Property

    'smartnum
    Friend _value1, _value2, _value3 As SmartFloat

    ''' <summary>
    ''' The setter treats Nothing as an empty string and assigns Text only when Equals reports a
    ''' difference, so an unchanged value is not re-parsed; Value2, Value3 and the ExtDate
    ''' properties follow the same pattern.
    ''' </summary>
    Public Property Value1() As String
        Get
            Return _value1.SignedText
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _value1.Equals(value) Then
                _value1.Text = value
            End If
        End Set
    End Property

    'smartdate
    Friend _extDate1, _extDate2, _extDate3 As SmartDate
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate1.Equals(value) Then
                _extDate1.Text = value
            End If
        End Set
    End Property

    Public Property Value2() As String
        Get
            Return _value2.SignedText
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _value2.Equals(value) Then
                _value2.Text = value
            End If
        End Set
    End Property

    'smartdate
    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate2.Equals(value) Then
                _extDate2.Text = value
            End If
        End Set
    End Property

    Public Property Value3() As String
        Get
            Return _value3.SignedText
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _value3.Equals(value) Then
                _value3.Text = value
            End If
        End Set
    End Property

    'smartdate
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Friend Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate3.Equals(value) Then
                _extDate3.Text = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _id

    End Function
    ''' <summary>
    ''' Ordering is textual, not numeric: Id 10 becomes "10", which sorts before "9" because "1"
    ''' &lt; "9". obj is turned into text by its own ToString, so that result decides the
    ''' comparison.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer _
      Implements IComparable.CompareTo

        If _id.ToString < obj.ToString Then
            Return -1
        ElseIf _id.ToString > obj.ToString Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary> Invalidate Cache of parent List </summary>
    Public Sub InvalidateCache()

        ' Clears the shared list and dictionary held by DOLInfoList, not just this item, so every
        ' later lookup refetches from the database.
        DOLInfoList.InvalidateCache()

    End Sub


    ''' <summary>
    ''' Called by DOLInfoList.DataPortal_Fetch once per row; the reader must already be positioned
    ''' on a row.
    ''' </summary>
    Friend Shared Function GetDOLInfo(ByVal dr As Csla.Data.SafeDataReader) As DOLInfo

        Return New DOLInfo(dr)

    End Function

    ''' <summary>
    ''' Column names must match what SELECT * returns from velvatix_DOCLINK; SafeDataReader returns
    ''' empty strings for NULL text, so Trim never receives Nothing.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _id = dr.GetInt32("ID")
        _docId = dr.GetInt32("DOC_ID")
        _transType = dr.GetString("TRANS_TYPE").Trim
        _reference = dr.GetString("REFERENCE").Trim
        _analD0 = dr.GetString("ANAL_D0").Trim
        _analD1 = dr.GetString("ANAL_D1").Trim
        _analD2 = dr.GetString("ANAL_D2").Trim
        _analD3 = dr.GetString("ANAL_D3").Trim
        _analD4 = dr.GetString("ANAL_D4").Trim
        _analD5 = dr.GetString("ANAL_D5").Trim
        _analD6 = dr.GetString("ANAL_D6").Trim
        _analD7 = dr.GetString("ANAL_D7").Trim
        _analD8 = dr.GetString("ANAL_D8").Trim
        _analD9 = dr.GetString("ANAL_D9").Trim
        _updated = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").Trim
        _title = dr.GetString("TITLE").Trim
        _keywords = dr.GetString("KEYWORDS").Trim
        _comments = dr.GetString("COMMENTS").Trim
        ' EXT_DATE columns are read as integers and handed to SmartDate.Text through implicit
        ' string conversion.
        _extDate1.Text = dr.GetInt32("EXT_DATE1")
        _extDate2.Text = dr.GetInt32("EXT_DATE2")
        _extDate3.Text = dr.GetInt32("EXT_DATE3")
        ' Decimal values become text through implicit conversion, which formats them with the
        ' current culture before they reach Text.
        _value1.Text = dr.GetDecimal("VALUE1")
        _value2.Text = dr.GetDecimal("VALUE2")
        _value3.Text = dr.GetDecimal("VALUE3")

    End Sub
End Class



''' <summary>
''' Shared cache of every DOLInfo row for one CurrentBECode; instances come only through the data
''' portal from GetDOLInfoList.
''' </summary>
<Serializable()> Public Class DOLInfoList
    Inherits Csla.ReadOnlyListBase(Of DOLInfoList, DOLInfo)

#Region " Business Methods "
    ''' <summary>
    ''' Shared by all callers in the process; a reload replaces the list rather than modifying it.
    ''' </summary>
    Private Shared _list As DOLInfoList
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Writes the cached items whose ToString falls between Code_From and Code_To (inclusive,
    ''' compared as strings) to FileName as XML, and returns the number of rows written.
    ''' ObjectAdapter.Fill adds a column for each public property of the item.
    ''' </summary>
    Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
        Dim dt As New DataTable(GetType(DOL).ToString)
        Dim adapter As New Csla.Data.ObjectAdapter
        For Each By As DOLInfo In GetDOLInfoList()
            ' The comparison is textual: with Code_From "1" and Code_To "2", an item whose text is
            ' "15" is included, since "1" <= "15" <= "2".
            If By.ToString >= Code_From And By.ToString <= Code_To Then
                adapter.Fill(dt, By)
            End If
        Next
        ' These drop the CSLA status columns from the export; any exception from a removal is
        ' swallowed, so the file is still written.
        Try

            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try
        ' With attribute mapping, WriteXml emits each row as one element named after the table
        ' (the DOL type name), with the values as attributes.
        For Each column As DataColumn In dt.Columns
            column.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Only the data portal creates instances; recording the code here keeps _DTB in step with the
    ''' list being built.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetDOLInfoList() As DOLInfoList

        ' Reloads when nothing is cached or when the code has changed, e.g. after switching from
        ' code A to code B, the next call fetches B's rows and replaces the cache.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of DOLInfoList)(New FilterCriteria())
        End If
        Return _list

    End Function

    Public Shared Sub InvalidateCache()

        _list = Nothing
        _dolDic = Nothing

    End Sub

    ''' <summary>
    ''' Never returns Nothing; on a miss the result is a new, empty DOLInfo.
    ''' </summary>
    Public Shared Function GetDOLInfo(ByVal DOLCode As String) As DOLInfo
        Dim RetInfo As New DOLInfo
        ContainsCode(DOLCode, RetInfo)
        Return RetInfo
    End Function

    ''' <summary>
    ''' Returns the ToString text of the matched item, or of an empty DOLInfo when DOLCode is not
    ''' found.
    ''' </summary>
    Public Shared Function GetDescription(ByVal DOLCode As String) As String

        Return GetDOLInfo(DOLCode).ToString

    End Function

    ''' <summary>
    ''' Code is trimmed and matched against the Id text, so " 42 " finds Id 42. Code must not be
    ''' Nothing, because Trim is called on it. RetInfo receives the match, or a new empty DOLInfo on
    ''' a miss.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As DOLInfo _
                                        = Nothing) As Boolean

        Code = Code.Trim
        If GetDolDic.ContainsKey(Code) Then
            RetInfo = GetDolDic(Code)
            Return True
        Else
            RetInfo = New DOLInfo
            Return False
        End If

    End Function

    ''' <summary> Csla Required field Validation method </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Reads the validated property late-bound by name, so this rule works for any target whose
        ' property holds a link Id as text.
        Dim value As String = CallByName(Target, e.PropertyName, CallType.Get)
        If ContainsCode(value) Then Return True
        ' On failure, the rule message is built from the NOSUCHITEM resource, with the DOL
        ' resource text and the value that was not found.
        e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("DOL"), value)
        Return False
    End Function

#End Region

#Region " Data Access "


    ''' <summary>
    ''' Carries no data; it only selects this DataPortal_Fetch overload.
    ''' </summary>
    <Serializable()> Private Class FilterCriteria

    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' ReadOnlyListBase rejects Add while IsReadOnly is True and would raise a change event per
        ' row, so both are switched off during the load and restored afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ConnectionManager = ConnectionManager.GetManager

            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                cmd.CommandText = "SELECT * FROM velvatix_DOCLINK " & _
                                  "WHERE DTB=@DTB"
                ' Rows are limited to the code in _DTB, which GetDOLInfoList sets just before
                ' calling Fetch.
                cmd.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Dim infoItem = DOLInfo.GetDOLInfo(dr)
                        Add(infoItem)
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub
#End Region
    ''' <summary>
    ''' Index of the cached list by Id text; _dolDicList records which list object it was built
    ''' from.
    ''' </summary>
    Private Shared _dolDic As Dictionary(Of String, DOLInfo)
    Private Shared _dolDicList As DOLInfoList

    Private Shared Function GetDolDic() As Dictionary(Of String, DOLInfo)

        ' Compares against the list GetDOLInfoList returns, so the dictionary is rebuilt from
        ' the list whenever the list is reloaded for another entity.
        Dim lst As DOLInfoList = DOLInfoList.GetDOLInfoList
        ' The check compares object references, not contents, so any replaced list triggers a
        ' rebuild.
        If (_dolDic Is Nothing OrElse _dolDicList IsNot lst) Then
            _dolDic = New Dictionary(Of String, DOLInfo)
            _dolDicList = lst
            For Each itm As DOLInfo In lst
                ' The key is the Id converted to text, e.g. 42 gives "42"; Add throws if two rows
                ' share an Id.
                _dolDic.Add(itm.Id, itm)
            Next
        End If
        Return _dolDic

    End Function

End Class
End Namespace
