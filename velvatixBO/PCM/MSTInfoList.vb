' Keeps a shared, lazily loaded list of every MSTInfo for the current business-entity code and
' reloads it when that code changes. Lookups compare each cached item against a key-only probe
' through MSTInfo.CompareTo. The list also feeds an XML export by code range and a report table.
Imports Csla
Imports System.Linq

Imports velvatix.BO.ACM
Imports velvatix.Linq
Imports velvatix.Helper
Imports System.Collections.Generic

Namespace PCM

	<Serializable()> _
	Public Class MSTInfoList
		Inherits ReadOnlyListBase(Of MSTInfoList, MSTInfo)

#Region " Properties "
		Private Const _SUNTB As String = "PTI"
#End Region

#Region " Factory Methods "

		''' <summary>
		''' The shared cache; _DTB records the entity code it was loaded for.
		''' </summary>
		Private Shared _list As MSTInfoList
		Private Sub New()
			' DataPortal.Fetch creates the instance through this constructor, so _DTB also follows
			' the current code.
			_DTB = Context.velvatixContext.CurrentBECode
		End Sub

#End Region

#Region "Methods"
		Private Shared _DTB As String = String.Empty

		Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
			Dim dat As New DataTable(GetType(MST).ToString)
			Dim OA As New Csla.Data.ObjectAdapter
			For Each bel In GetMSTInfoList()
				' The range check uses string comparison and includes both ends; with the range
				' "A" to "C", "B2" is kept but "C1" is skipped because it sorts after "C".
				If bel.Code < Code_From OrElse bel.Code > Code_To Then Continue For
				OA.Fill(dat, MST.GetBO(bel.ToString))
			Next
			' All of these removals share one Try, so the first one that throws skips the removals
			' after it.
			Try
				dat.Columns.Remove("IsNew")
				dat.Columns.Remove("IsValid")
				dat.Columns.Remove("IsSavable")
				dat.Columns.Remove("IsDeleted")
				dat.Columns.Remove("IsDirty")
				dat.Columns.Remove("BrokenRulesCollection")
			Catch ex As Exception
			End Try
			For Each col As DataColumn In dat.Columns
				col.ColumnMapping = MappingType.Attribute
			Next
			dat.WriteXml(FileName)
			Return dat.Rows.Count
		End Function

		Public Shared Function GetMyReportDataset() As List(Of DataTable)
			' Always reloads, so the report shows fresh data.
			InvalidateCache()
			Dim infos As List(Of MSTInfo) = velvatix.BO.PCM.MSTInfoList.GetMSTInfoList().ToList
			Dim shredder As New ObjectShredder(Of MSTInfo)
			Dim result As New List(Of DataTable)
			result.Add(shredder.Shred(infos, Nothing, LoadOption.OverwriteChanges))
			Return result
		End Function

		Public Shared Function GetMSTInfo(ByVal pCode As String, ByVal pLineNo As String) As MSTInfo
			Dim r As MSTInfo = MSTInfo.EmptyMSTInfo(pCode, pLineNo)
			Dim s As String = r.ToString
			' A missing entry returns the blank placeholder from ContainsID, not a probe that
			' carries the requested key.
			ContainsID(s, r)
			Return r
		End Function

		Public Shared Function GetMSTInfoList() As MSTInfoList
			' The list is reloaded when nothing is cached or when the entity code has changed
			' since the last load.
			If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
				_DTB = Context.velvatixContext.CurrentBECode
				_list = DataPortal.Fetch(Of MSTInfoList)(New FilterCriteria)
			End If
			Return _list
		End Function

		Public Shared Function GetMSTInfoListByCode(ByVal pPTD As String) As MSTInfoList
			' The argument is trimmed but the item codes are not. The order is by LineNo as a
			' string, so "10" sorts before "2".
			Dim MSInfoList As List(Of MSTInfo) = (GetMSTInfoList.Where(Function(inf) inf.Code.Equals(pPTD.Trim))).OrderBy(Function(inf) inf.LineNo).ToList
			Dim result As New MSTInfoList
			With result
				' The list is unlocked only while items are added, and it is returned read-only
				' again.
				.RaiseListChangedEvents = False
				.IsReadOnly = False
				For Each list As MSTInfo In MSInfoList
					.Add(list)
				Next
				.IsReadOnly = True
				.RaiseListChangedEvents = True
			End With
			Return result
		End Function


		Public Shared Sub InvalidateCache()
			_list = Nothing
		End Sub

		Public Shared Function ContainsCode(ByVal pCode As String, ByVal pLineNo As String, Optional ByRef RetInfo As MSTInfo = Nothing) As Boolean
			Dim elem As MSTInfo = MSTInfo.EmptyMSTInfo(pCode, pLineNo)
			Dim retvalue As Boolean
			Dim count As IEnumerable(Of MSTInfo) = (From info In GetMSTInfoList() Where info.CompareTo(elem) = 0)
			For Each ret As MSTInfo In count
				RetInfo = ret
				retvalue = True
				Exit For
			Next
			' When nothing matches, the probe comes back and still carries the requested code and
			' line.
			If Not retvalue Then RetInfo = elem
			Return retvalue
		End Function

		Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As MSTInfo = Nothing) As Boolean
			Dim elem As MSTInfo = MSTInfo.EmptyMSTInfo
			Dim retvalue As Boolean
			Dim count As IEnumerable(Of MSTInfo) = (From info In GetMSTInfoList() Where info.CompareTo(ID) = 0)
			For Each ret As MSTInfo In count
				RetInfo = ret
				retvalue = True
				Exit For
			Next
			If Not retvalue Then RetInfo = elem
			Return retvalue
		End Function

#End Region

#Region " Data Access "

		<Serializable()> _
		Private Class FilterCriteria

		End Class

		Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
			RaiseListChangedEvents = False
			IsReadOnly = False

			Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
				' Loads only rows for the current entity code whose table tag is "MST".
				Dim result = From p In ctx.DataContext.velvatix_RFMSCs Where p.VELVATIX_DB = _DTB AndAlso p.VELVATIX_TB = "MST"
				Dim info As MSTInfo
				For Each p In result
					info = MSTInfo.GetMSTInfo(p)
					Me.Add(info)
				Next
			End Using

			IsReadOnly = True
			RaiseListChangedEvents = True
		End Sub


#End Region

	End Class

End Namespace
