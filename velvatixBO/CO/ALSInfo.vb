' Loads allocation-source records for the current business entity and turns each into a query that
' feeds journal lines. ALSInfoList keeps one shared, lazily fetched list and reloads it when the
' current business-entity code changes or InvalidateCache clears it. Each ALSInfo is built from a
' reference row whose PSM_DATA holds its settings as XML attributes. MyQD parses the stored query
' XML once and trims its selected fields by the consolidation flags. FillJI then runs that query
' for a period and appends the non-zero rows to a journal.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Linq

Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports System.Xml.Linq
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.SQLBuilder
Imports VBcrpt = Microsoft.VisualBasic

Namespace CO

  <Serializable()> _
  Public Class ALSInfo
    Inherits Csla.ReadOnlyBase(Of ALSInfo)
    Implements IComparable, IInfo
#Region " Business Methods "
    ''' <summary>
    ''' Cached query definition; only MyQD assigns it, so it is built at most once per instance.
    ''' </summary>
    Private _Qd As QD = Nothing
    Private _alsCode As String = String.Empty
    Private _transLevel As Boolean = False
    Private _descriptn As String = String.Empty
    Private _sourceDTB As String = String.Empty
    Private _sourceLDG As String = String.Empty
    ''' <summary>
    ''' _consAccnt and _consT0 default to True while T1 to T9 default to False; these defaults
    ''' survive only on EmptyALSInfo objects or when XML parsing stops before reaching the field.
    ''' </summary>
    Private _consAccnt As Boolean = True
    Private _consT0 As Boolean = True
    Private _consT1 As Boolean
    Private _consT2 As Boolean
    Private _consT3 As Boolean
    Private _consT4 As Boolean
    Private _consT5 As Boolean
    Private _consT6 As Boolean
    Private _consT7 As Boolean
    Private _consT8 As Boolean
    Private _consT9 As Boolean

    ''' <summary>
    ''' Raw query-definition XML, parsed lazily by MyQD rather than in the constructor.
    ''' </summary>
    Private _myQd As String = String.Empty
    Private _updated As String = String.Empty

    ''' <summary>
    ''' Appends the source rows for one period to pJI, creating a system-generated journal when the
    ''' caller passes Nothing; because pJI is ByRef the caller receives the new journal.
    ''' </summary>
    Friend Sub FillJI(ByVal pPeriod As SmartPeriod, _
                      ByRef pJI As BO.LA.JI)
      If IsNothing(pJI) Then
        pJI = BO.LA.JI.NewSystemGeneratedJI("ALRUN")
      End If
      ' The period filter is applied to the clone, not to the cached _Qd, so repeated runs for
      ' different periods start from the same definition.
      Dim outQD As QD = MyQD.Clone
      RAL.DecoratePeriodFilter(pPeriod, outQD)
      Dim sql As String = outQD.BuildSQL(SourceDTB, SourceLDG)
      Dim dt As DataTable = SQLCommander.Extract(sql, "", 0)
      Dim jlist As List(Of LA.JILine) = DataTableExtensions.Build_JILines(dt, True)
      TextLogger.Log(SatResourceProxy.ResStr("..:|Allocation Source {0} |:.."), _alsCode)
      For Each jln As LA.JILine In jlist
        ' Zero lines are dropped, and each kept line gets SourceAmount copied from SAmount before
        ' being added.
        If Not jln.IsZero Then
          jln.SourceAmount = jln.SAmount
          pJI.AddLine(jln)
        End If
      Next
      ' Counts the whole journal, so if the caller passed a journal that already had lines, no
      ' message is logged even when this source added nothing.
      If pJI.Count = 0 Then TextLogger.Log(SatResourceProxy.ResStr("Allocation source is zero"))
    End Sub

    ''' <summary>
    ''' Any parse or decoration failure falls back to a blank definition for this code, and that
    ''' blank is cached, so the XML is not retried on this instance.
    ''' </summary>
    Friend Function MyQD() As QD
      If _Qd Is Nothing Then
        Try
          Dim xe As XElement = XElement.Parse(_myQd)
          _Qd = QD.NewQD(xe)
          _Qd.Descriptn = _descriptn.ToUnicode
          DecorateSourceData(_Qd)
        Catch ex As Exception
          _Qd = QD.BlankQD(_alsCode)
        End Try
      End If
      Return _Qd
    End Function

    ''' <summary>
    ''' At transaction level every column is selected. Otherwise existing ANAL_T fields are removed,
    ''' CONV_CODE is added, and each dimension not consolidated is added back. Example: ConsAccnt
    ''' False with all ConsT flags True selects CONV_CODE and ACCNT_CODE plus the non-ANAL_T fields
    ''' already there.
    ''' </summary>
    Private Sub DecorateSourceData(ByRef pQD As QD)
      If TransLevel Then
        pQD.Selected.Clear()
        pQD.AddSelectedField("*")
      Else
        'remove anal levels more than what selected
        Dim selFields As New List(Of Field)
        ' Matches are collected first and removed in a second loop, because removing from a
        ' standard .NET collection while For Each enumerates it is not allowed.
        For Each fld As Field In pQD.Selected
          If fld.MyCode.StartsWith("ANAL_T") Then
            selFields.Add(fld)
          End If
        Next
        For Each fld As Field In selFields
          pQD.Selected.Remove(fld)
        Next

        pQD.AddSelectedField("LA\CONV_CODE")
        If Not ConsAccnt Then pQD.AddSelectedField("LA\ACCNT_CODE")
        If Not ConsT0 Then pQD.AddSelectedField("LA\ANAL_T0")
        If Not ConsT1 Then pQD.AddSelectedField("LA\ANAL_T1")
        If Not ConsT2 Then pQD.AddSelectedField("LA\ANAL_T2")
        If Not ConsT3 Then pQD.AddSelectedField("LA\ANAL_T3")
        If Not ConsT4 Then pQD.AddSelectedField("LA\ANAL_T4")
        If Not ConsT5 Then pQD.AddSelectedField("LA\ANAL_T5")
        If Not ConsT6 Then pQD.AddSelectedField("LA\ANAL_T6")
        If Not ConsT7 Then pQD.AddSelectedField("LA\ANAL_T7")
        If Not ConsT8 Then pQD.AddSelectedField("LA\ANAL_T8")
        If Not ConsT9 Then pQD.AddSelectedField("LA\ANAL_T9")
      End If
    End Sub

    Public ReadOnly Property AlsCode() As String
      Get
        Return _alsCode
      End Get
    End Property
    Public ReadOnly Property TransLevel() As Boolean
      Get
        Return _transLevel
      End Get
    End Property
    Public ReadOnly Property Descriptn() As String
      Get
        Return _descriptn
      End Get
    End Property
    Public ReadOnly Property SourceDTB() As String
      Get
        Return _sourceDTB
      End Get
    End Property
    Public ReadOnly Property SourceLDG() As String
      Get
        Return _sourceLDG
      End Get
    End Property
    Public ReadOnly Property ConsAccnt() As Boolean
      Get
        Return _consAccnt
      End Get
    End Property
    Public ReadOnly Property ConsT0() As Boolean
      Get
        Return _consT0
      End Get
    End Property
    Public ReadOnly Property ConsT1() As Boolean
      Get
        Return _consT1
      End Get
    End Property
    Public ReadOnly Property ConsT2() As Boolean
      Get
        Return _consT2
      End Get
    End Property
    Public ReadOnly Property ConsT3() As Boolean
      Get
        Return _consT3
      End Get
    End Property
    Public ReadOnly Property ConsT4() As Boolean
      Get
        Return _consT4
      End Get
    End Property
    Public ReadOnly Property ConsT5() As Boolean
      Get
        Return _consT5
      End Get
    End Property
    Public ReadOnly Property ConsT6() As Boolean
      Get
        Return _consT6
      End Get
    End Property
    Public ReadOnly Property ConsT7() As Boolean
      Get
        Return _consT7
      End Get
    End Property
    Public ReadOnly Property ConsT8() As Boolean
      Get
        Return _consT8
      End Get
    End Property
    Public ReadOnly Property ConsT9() As Boolean
      Get
        Return _consT9
      End Get
    End Property
    Public ReadOnly Property Updated() As String
      Get
        Return _updated
      End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
      Return _alsCode
    End Function

    ''' <summary>
    ''' Trims both codes and compares them with the string operators, so the file's Option Compare
    ''' setting decides the ordering. Example: "A01 " against "A01" gives 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      Dim id As String = IDObject.ToString
      Dim tid As String = id.Trim
      If _alsCode.Trim < tid Then
        Return -1
      ElseIf _alsCode.Trim > tid Then
        Return 1
      Else
        Return 0
      End If
    End Function

    Public ReadOnly Property Code As String Implements IInfo.Code
      Get
        Return _alsCode
      End Get
    End Property

    ''' <summary>
    ''' Always empty; this type has no lookup value.
    ''' </summary>
    Public ReadOnly Property LookUp As String Implements IInfo.LookUp
      Get
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property Description As String Implements IInfo.Description
      Get
        Return _descriptn
      End Get
    End Property

    ''' <summary>
    ''' Clears the shared list cache for every instance, not just this one.
    ''' </summary>
    Public Sub InvalidateCache()
      ALSInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetALSInfo(ByVal dr As velvatix_RFMSC) As ALSInfo
      Return New ALSInfo(dr)
    End Function

    ''' <summary>
    ''' Gives an object carrying only the code, with every other field at its default; lookups
    ''' return it when no stored record matches.
    ''' </summary>
    Friend Shared Function EmptyALSInfo(Optional ByVal pAlsCode As String = "") As ALSInfo
      Dim o As New ALSInfo
      With o
        ._alsCode = pAlsCode
      End With
      Return o
    End Function


    ''' <summary>
    ''' KEY_FIELDS becomes the code. On any failure the row is logged and fields assigned before the
    ''' failing attribute keep their values. Because _transLevel is read last, an earlier failure
    ''' leaves it False.
    ''' </summary>
    Private Sub New(ByVal _row As velvatix_RFMSC)
      Dim str As String = _row.PSM_DATA.TrimEnd
      _alsCode = _row.KEY_FIELDS.Trim
      _updated = _row.UPDATED
      Try
        Dim el As XElement = XElement.Parse(str)

        ' Only the description keeps leading spaces; the other attributes are trimmed on both
        ' sides.
        _descriptn = el.@_descriptn.Nz.TrimEnd
        _sourceDTB = el.@_sourceDTB.Nz.Trim
        _sourceLDG = el.@_sourceLDG.Nz.Trim
        _consAccnt = CBool(el.@_consAccnt.Nz.Trim)
        _consT0 = CBool(el.@_consT0.Nz.Trim)
        _consT1 = CBool(el.@_consT1.Nz.Trim)
        _consT2 = CBool(el.@_consT2.Nz.Trim)
        _consT3 = CBool(el.@_consT3.Nz.Trim)
        _consT4 = CBool(el.@_consT4.Nz.Trim)
        _consT5 = CBool(el.@_consT5.Nz.Trim)
        _consT6 = CBool(el.@_consT6.Nz.Trim)
        _consT7 = CBool(el.@_consT7.Nz.Trim)
        _consT8 = CBool(el.@_consT8.Nz.Trim)
        _consT9 = CBool(el.@_consT9.Nz.Trim)
        _myQd = el.@_myQd.Nz.Trim

        _transLevel = CBool(el.@_transLevel.Nz.Trim)
      Catch ex As Exception
        TextLogger.Log("Parsing ALS failed. row data: {0}", str)
        TextLogger.Log(ex)
      End Try
    End Sub

    Private Sub New()
      ' require use of factory method 
    End Sub

#End Region

#Region " Factory Methods "


#End Region

  End Class

  <Serializable()> _
  Public Class ALSInfoList
    Inherits Csla.ReadOnlyListBase(Of ALSInfoList, ALSInfo)
    ''' <summary>
    ''' Used both as the table filter in DataPortal_Fetch and as the resource key naming the item in
    ''' the missing-code message.
    ''' </summary>
    Private Const _SUNTB As String = "ALS"
    ''' <summary>
    ''' One cached list shared by the process; _DTB records which business-entity code it was loaded
    ''' for.
    ''' </summary>
    Private Shared _list As ALSInfoList
    Private Shared _DTB As String = String.Empty
#Region " Business Methods "
    ''' <summary>
    ''' Exports the full business objects whose codes fall in the inclusive string range. Example:
    ''' "A" to "C" takes "B1" but not "C1", since "C1" sorts after "C". Returns the number of rows
    ''' written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
      Dim dt As New DataTable(GetType(ALS).ToString)
      Dim ads As New ObjectAdapter

      For Each itm As ALSInfo In GetALSInfoList()
        If (itm.Code >= Code_From AndAlso itm.Code <= Code_To) Then
          ads.Fill(dt, ALS.GetBO(itm.ToString))
        End If
      Next
      ' All removals share one Try, so the first missing column ends the removals silently and the
      ' export goes on with the columns still present.
      Try
        dt.Columns.Remove("IsNew")
        dt.Columns.Remove("IsValid")
        dt.Columns.Remove("IsSavable")
        dt.Columns.Remove("IsDeleted")
        dt.Columns.Remove("IsDirty")
        dt.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try
      ' Writes every column as an XML attribute instead of a child element.
      For Each c As DataColumn In dt.Columns
        c.ColumnMapping = MappingType.Attribute
      Next
      dt.WriteXml(FileName)
      Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Forces a reload so the report reflects current data, then shreds the list into a single
    ''' DataTable.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
      InvalidateCache()
      Dim l As List(Of ALSInfo) = GetALSInfoList.ToList
      With l
        Dim s As New ObjectShredder(Of ALSInfo)
        Dim list As New List(Of DataTable)
        list.Add(s.Shred(l, Nothing, LoadOption.OverwriteChanges))
        Return list
      End With
    End Function

    Private Sub New()
      _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Always returns an object: the stored record when the code matches, otherwise an empty one
    ''' carrying the requested code.
    ''' </summary>
    Public Shared Function GetALSInfo(ByVal pAlsCode As String) As ALSInfo
      Dim inf As ALSInfo = ALSInfo.EmptyALSInfo(pAlsCode)
      ContainsCode(pAlsCode, inf)
      Return inf
    End Function

    Public Shared Function GetDescription(ByVal pAlsCode As String) As String
      Return GetALSInfo(pAlsCode).Description
    End Function

    Public Shared Function GetALSInfoList() As ALSInfoList
      ' Reloads when nothing is cached or the current business entity differs from the one the
      ' cache was loaded for. _DTB is updated before the fetch because DataPortal_Fetch filters on
      ' it.
      If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
        _DTB = velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of ALSInfoList)(New FilterCriteria())
      End If
      Return _list
    End Function

    Public Shared Sub InvalidateCache()
      _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns True on the first trimmed-code match. With no match RetInfo gets an empty object,
    ''' and the function ends without a Return, so it yields False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pAlsCode As String, _
                                        Optional ByRef RetInfo As ALSInfo = Nothing) As Boolean
      Dim inf As ALSInfo = ALSInfo.EmptyALSInfo(pAlsCode)
      Dim res = From inf1 As ALSInfo In GetALSInfoList _
                    Where inf1.CompareTo(pAlsCode) = 0
      For Each itm In res
        RetInfo = itm
        Return True
      Next
      RetInfo = inf
    End Function
    ''' <summary>
    ''' Validation-rule form. It reads the property named in e through late binding, treats a null
    ''' or empty code as valid, and otherwise sets the missing-item message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
      Dim pCode As String = CallByName(Target, e.PropertyName, CallType.Get)
      If String.IsNullOrEmpty(pCode) Then Return True
      If ContainsCode(pCode) Then Return True
      e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), pCode)
      Return False
    End Function


#End Region

#Region " Data Access & Factory Methods "

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' Change events are suppressed and the list is unlocked while rows for the current entity and
    ''' the ALS table are added, then both are restored.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
      Me.RaiseListChangedEvents = False
      IsReadOnly = False
      Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
        Dim res = From _ALS As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                  Where _ALS.VELVATIX_DB = _DTB AndAlso _ALS.VELVATIX_TB = _SUNTB
        For Each itm In res
          Dim inf As ALSInfo = ALSInfo.GetALSInfo(itm)
          Me.Add(inf)
        Next
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub


#End Region

  End Class

End Namespace
