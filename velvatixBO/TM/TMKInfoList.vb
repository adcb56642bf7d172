' Keeps a cached, read-only list of TMK key records for the current business entity code and site,
' and answers lookups, key queries and exports from it. GetTMKInfoList is the entry point:
' whenever the cache is empty or the context has changed, it refetches through the CSLA data
' portal, which constructs the list and runs DataPortal_Fetch. ContainsCode, ContainsID and
' GetTMKInfo search the cached list, while the GetTMKKeys overloads query the table directly.
' TransferOut writes a code range to an XML file, and GetMyReportDataset flattens a fresh copy
' into a DataTable.
Imports System.Web
Imports CSLA
Imports System.Data.Linq
Imports VELVATIXInterface.Helper
Imports VELVATIX.Data
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.IO.IsolatedStorage
Imports Microsoft.VisualBasic

Namespace TM

  <Serializable()> _
  Public Class TMKInfoList
    Inherits Csla.ReadOnlyListBase(Of TMKInfoList, TMKInfo)

#Region " Factory Methods "



    ''' <summary>
    ''' Code_From and Code_To bound an inclusive string comparison, so codes "A10" through "B"
    ''' include "A9", which sorts after "A10". Returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
      Dim b As New System.Data.DataTable(GetType(TMK).ToString)
      Dim adapter As New Csla.Data.ObjectAdapter


      For Each s As TMKInfo In GetTMKInfoList()
        If s.Code >= Code_From AndAlso s.Code <= Code_To Then
          ' Each matching record is loaded as a full TMK business object by its ToString ID, and
          ' the adapter adds one row built from its properties.
          adapter.Fill(b, TMK.GetBO(s.ToString))
        End If
      Next
      Try
        ' Removes CSLA state properties from the export; if one is absent, Remove throws, the
        ' later removals are skipped and the export continues.
        b.Columns.Remove("IsNew")
        b.Columns.Remove("IsValid")
        b.Columns.Remove("IsSavable")
        b.Columns.Remove("IsDeleted")
        b.Columns.Remove("IsDirty")
        b.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try


      For Each col As System.Data.DataColumn In b.Columns
        ' Attribute mapping makes WriteXml emit each row as one element carrying its values as
        ' attributes.
        col.ColumnMapping = System.Data.MappingType.Attribute
      Next
      b.WriteXml(FileName)

      Return b.Rows.Count

    End Function


#Region "Summary  report"

    Public Shared Function GetMyReportDataset() As List(Of System.Data.DataTable)
      ' Clearing the cache first makes the report read current database rows.
      InvalidateCache()
      Dim data As List(Of TMKInfo)
      data = GetTMKInfoList.ToList
      Dim sh = New ObjectShredder(Of TMKInfo)()
      Dim t As New List(Of System.Data.DataTable)
      t.Add(sh.Shred(data, Nothing, System.Data.LoadOption.OverwriteChanges))
      Return t
    End Function

#End Region


    Private Sub New()
      ' Runs when the data portal creates the list; DataPortal_Fetch filters on these captured
      ' values, and _SITE is later compared to detect a site change.
      _DTB = velvatixContext.CurrentBECode
      _SITE = velvatixContext.MySite
    End Sub

    Public Shared Function GetTMKInfo(ByVal pExtDataType As String, ByVal pKeys As String) As TMKInfo
      Dim retInfo As TMKInfo = TMKInfo.EmptyTMKInfo(pExtDataType, pKeys)
      'should be ID of BO
      Dim strID As String = retInfo.ToString
      ' When nothing matches, retInfo becomes an empty info with blank type and keys, not the one
      ' built from the arguments.
      ContainsID(strID, retInfo)
      Return retInfo
    End Function

    Public Shared Function GetTMKInfoList() As TMKInfoList

      ' The business entity code and the site are compared here, so the list is fetched again
      ' when either differs from the one stored for the cached list.
      If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode OrElse _list._SITE <> velvatixContext.MySite Then
        _DTB = velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of TMKInfoList)(New FilterCriteria())
      End If

      Return _list
    End Function

    ''' <summary>
    ''' Shared by all instances and compared by the cache check in GetTMKInfoList.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    Private Shared _list As TMKInfoList
    Public Shared Sub InvalidateCache()
      _list = Nothing
    End Sub
    Public Shared Function GetTMKKeys(ByVal TMKTable As String) As Dictionary(Of String, Integer)
      Dim xm As XElement = New XElement("Script")
      xm.Add(vbLf + "     SELECT Distinct(KEYS) FROM velvatix_TM_KEYS " & _
                          "WHERE DTB='")
      xm.Add(velvatixContext.CurrentBECode)
      xm.Add("' AND SITE='")
      xm.Add(velvatixContext.MySite)
      xm.Add("' AND EXT_DATA_TYPE='")
      ' A null table name becomes empty, and single quotes are doubled so the value stays inside
      ' the SQL string literal.
      xm.Add(If(TMKTable, String.Empty).Replace("'", "''"))
      xm.Add("' " & _
              "ORDER BY KEYS " + vbLf + "                          ")
      ' XElement.Value concatenates the added text nodes; Trim drops the leading newline and
      ' trailing padding.
      Dim strCmd As String = xm.Value.Trim
      Dim dt As System.Data.DataTable = SQLCommander.Extract(strCmd, "", 0)
      Dim dict As New Dictionary(Of String, Integer)
      For Each row As System.Data.DataRow In dt.Rows
        ' Values are trimmed and used only as keys, each mapped to 0; Add throws if two values are
        ' equal after trimming.
        dict.Add(row.Field(Of String)(0).Trim, 0)
      Next
      Return dict

    End Function

    Public Shared Function GetTMKKeys(ByVal TMKTables() As String) As Dictionary(Of String, Integer)
      ' Returning early avoids a query ending in an empty IN list.
      If TMKTables.Count = 0 Then Return New Dictionary(Of String, Integer)
      Dim strTmkTables As String = String.Join(",", TMKTables.Select(Function(t) QuoteExtDataType(t)))
      Dim xm As XElement = New XElement("Script")
      xm.Add(vbLf + "     SELECT Distinct(KEYS) FROM velvatix_TM_KEYS " & _
                          "WHERE DTB='")
      xm.Add(velvatixContext.CurrentBECode)
      xm.Add("' AND SITE='")
      xm.Add(velvatixContext.MySite)
      xm.Add("' AND EXT_DATA_TYPE IN (")
      xm.Add(strTmkTables)
      xm.Add(") " & _
              "ORDER BY KEYS " + vbLf + "                          ")
      Dim strCmd As String = xm.Value.Trim
      Dim dt As System.Data.DataTable = SQLCommander.Extract(strCmd, "", 0)
      Dim dict As New Dictionary(Of String, Integer)
      For Each row As System.Data.DataRow In dt.Rows
        dict.Add(row.Field(Of String)(0).Trim, 0)
      Next
      Return dict

    End Function

    Private Shared Function QuoteExtDataType(ByVal value As String) As String
      Dim s As String = If(value, String.Empty)
      Dim trimmed As String = s.Trim
      ' A value already wrapped in quotes is unwrapped and its doubled quotes restored, so 'O''K'
      ' and O'K both become 'O''K'; unwrapped values keep their surrounding spaces.
      If trimmed.Length >= 2 AndAlso trimmed.StartsWith("'") AndAlso trimmed.EndsWith("'") Then
        s = trimmed.Substring(1, trimmed.Length - 2).Replace("''", "'")
      End If
      Return "'" & s.Replace("'", "''") & "'"
    End Function


    Public Shared Function ContainsCode(ByVal pExtDataType As String, ByVal pKeys As String, Optional ByRef RetInfo As TMKInfo = Nothing) As Boolean
      Dim crInfo As TMKInfo = TMKInfo.EmptyTMKInfo(pExtDataType, pKeys)
      For Each info As TMKInfo In _
        From res In GetTMKInfoList() _
        Where res.CompareTo(crInfo) = 0
        RetInfo = info
        Return True
      Next

      ' Without a match the probe is returned, so callers still get an info holding the requested
      ' type and keys.
      RetInfo = crInfo
      Return False
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As TMKInfo = Nothing) As Boolean
      Dim crInfo As TMKInfo = TMKInfo.EmptyTMKInfo("", "")
      For Each info As TMKInfo In _
        From res In GetTMKInfoList() _
        Where res.CompareTo(ID) = 0
        RetInfo = info
        Return True
      Next

      RetInfo = crInfo
      Return False
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria


    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
      ' Change events are suppressed and the read-only lock lifted only while rows are added, then
      ' both are restored.
      RaiseListChangedEvents = False
      IsReadOnly = False
      Using cm As ConnectionManager = ConnectionManager.GetManager()
        Using cmd As SqlCommand = cm.Connection.CreateSQLCommand()

          Dim xm As XElement = New XElement("Script")
          xm.Add(vbLf + "                                         SELECT * FROM velvatix_TM_KEYS " & _
                                    "WHERE DTB='")
          xm.Add(_DTB)
          xm.Add("' AND SITE='")
          xm.Add(_SITE)
          xm.Add("'" + vbLf + "                                     ")
          cmd.CommandText = xm.Value.Trim

          ' SafeDataReader gives default values instead of DBNull, and each row becomes one
          ' TMKInfo.
          Using reader As New Csla.Data.SafeDataReader(cmd.ExecuteReader())
            While reader.Read()
              Dim info As TMKInfo = TMKInfo.GetTMKInfo(reader)
              Add(info)
            End While
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class
End Namespace
