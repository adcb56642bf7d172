' Keeps one shared, lazily fetched list of mail templates for the current BE code, plus a
' dictionary keyed by template code that is built from that list. Both are rebuilt when either is
' empty or the context's BE code differs from the cached _DTB, and InvalidateCache clears both.
' The fetch keeps only rows for that BE with table "MCT" that pass DAG.CanAccess. Lookup,
' validation, XML export and report methods all read through this cache.
Imports System.Collections.Generic
Imports velvatix.Helper
Imports Csla

Namespace Mail
<Serializable()> _
Public Class MCTInfoList : Inherits ReadOnlyListBase(Of MCTInfoList, MCTInfo)

#Region " Shared Methods "

  Private Shared _list As MCTInfoList
  Private Shared _DTB As String = String.Empty
  ''' <summary>
  ''' Exports each cached template whose code lies between Code_From and Code_To, inclusive by
  ''' string comparison. Each full MCT object is loaded and written as an XML row, and the row count
  ''' is returned.
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, _
                                     ByVal Code_To As String, _
                                     ByVal FileName As String) As Integer
    Dim FC As New System.Data.DataTable(GetType(velvatix.BO.Mail.MCT).ToString)

    Dim OA As New Csla.Data.ObjectAdapter
    For Each info As velvatix.BO.Mail.MCTInfo In GetMCTInfoList()
      If info.Code < Code_From OrElse info.Code > Code_To Then Continue For
      OA.Fill(FC, velvatix.BO.Mail.MCT.GetBO(info.ToString))
    Next

    ' If a column is absent, Remove throws and the removals after it are skipped. The exception is
    ' swallowed, so the export still goes ahead.
    Try
      FC.Columns.Remove("IsNew")
      FC.Columns.Remove("IsValid")
      FC.Columns.Remove("IsSavable")
      FC.Columns.Remove("IsDeleted")
      FC.Columns.Remove("IsDirty")
      FC.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception
      ' do nothing
    End Try

    For Each cln As System.Data.DataColumn In FC.Columns
      cln.ColumnMapping = System.Data.MappingType.Attribute
    Next
    FC.WriteXml(FileName)

    Return (FC.Rows.Count)

  End Function

  ''' <summary>
  ''' Clears the cache first, so the report always reflects a fresh fetch.
  ''' </summary>
  Public Shared Function GetMyReportDataset() As List(Of System.Data.DataTable)
    InvalidateCache()

    Dim list As List(Of MCTInfo) = GetMCTInfoList().ToList
    Dim ds As New ObjectShredder(Of MCTInfo)
    Dim dt As New List(Of System.Data.DataTable)
    dt.Add(ds.Shred(list, Nothing, System.Data.LoadOption.OverwriteChanges))
    Return dt
  End Function

  ''' <summary>
  ''' Each new instance records the current BE code as the cache key.
  ''' </summary>
  Private Sub New()
    _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
  End Sub

  ''' <summary>
  ''' Never returns Nothing: an unknown code yields an empty template carrying that code.
  ''' </summary>
  Public Shared Function GetMCTInfo(ByVal pTemplateCode As String) As MCTInfo
    Dim retInfo As MCTInfo = MCTInfo.EmptyMCTInfo(pTemplateCode)
    ContainsCode(pTemplateCode, retInfo)
    Return retInfo
  End Function

  Public Shared Function GetDescription(ByVal pTemplateCode As String) As String
    Return GetMCTInfo(pTemplateCode).Description
  End Function

  Public Shared Function GetMCTInfoList() As MCTInfoList

    Dim execute_fetch As Boolean = False
    ' Or evaluates both sides. A BE change counts as a miss even when the list exists.
    If _list Is Nothing Or _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then execute_fetch = True
    If execute_fetch Then
      _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
      ' Clears the dictionary with the list, so it is rebuilt from the new list.
      _mctDic = Nothing
      _list = DataPortal.Fetch(Of MCTInfoList)(New FilterCriteria())
    End If
    Return _list

  End Function

  Public Shared Sub InvalidateCache()
    _list = Nothing
    _mctDic = Nothing
  End Sub

  ''' <summary>
  ''' The lookup is exact and case-sensitive, while cached codes are trimmed, so padded input is not
  ''' found.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal pTemplateCode As String, Optional ByRef RetInfo As MCTInfo = Nothing) As Boolean
    RetInfo = MCTInfo.EmptyMCTInfo(pTemplateCode)
    If GetMCTDic.ContainsKey(pTemplateCode) Then
      RetInfo = GetMCTDic().Item(pTemplateCode)
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Validation rule that reads the target property by late binding. Empty values pass, and unknown
  ''' codes fail with a localized message.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

    Dim sBEColumn As String = CallByName(Target, e.PropertyName, CallType.Get)

    'The system ignores a reference to an empty BE. This kind of validation makes sense to the other rule to show up...
    If String.IsNullOrEmpty(sBEColumn) Then Return True

    Dim RetInfo As velvatix.BO.Mail.MCTInfo = Nothing
    If velvatix.BO.Mail.MCTInfoList.ContainsCode(sBEColumn, RetInfo) Then
      Return True
    Else
      e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), velvatix.Helper.SatResourceProxy.ResStr("MCT"), sBEColumn)
      Return False
    End If
  End Function
#End Region

#Region " Criteria "

  <Serializable()> _
  Private Class FilterCriteria

  End Class

#End Region

#Region " Data Access "

  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

    ' Notifications are off and the list is unlocked only while rows are added, then both are
    ' restored.
    Me.RaiseListChangedEvents = False
    Me.IsReadOnly = False

    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim result = From _MCT In ctx.DataContext.velvatix_RFMSCs Where _MCT.VELVATIX_DB = _DTB AndAlso _MCT.VELVATIX_TB = "MCT"


            For Each _MCT As velvatix_RFMSC In result
                Dim info As MCTInfo = MCTInfo.GetMCTInfo(_MCT)
                ' Rows the user cannot access are left out, so every lookup treats them as
                ' missing.
                If velvatix.UsrMan.DAG.CanAccess(info.Dag) Then Me.Add(info)
            Next

        End Using

    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub

#End Region

#Region " Private "

  Private Shared _mctDic As Generic.Dictionary(Of String, MCTInfo)

  Private Shared Function GetMCTDic() As Generic.Dictionary(Of String, MCTInfo)
    ' Add throws if two cached templates share a code.
    If _mctDic Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then
      Dim items As MCTInfoList = GetMCTInfoList()
      _mctDic = New Generic.Dictionary(Of String, MCTInfo)
      For Each item As MCTInfo In items
        _mctDic.Add(item.Code, item)
      Next
    End If
    Return _mctDic
  End Function

#End Region

End Class
End Namespace
