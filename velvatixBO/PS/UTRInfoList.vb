' Provides read-only lookup of UTR records, meaning SSINSTAL rows whose INS_TB is "UTR", and
' exposes the list to the query worksheet through IQueryWorkSheet. GetUTRInfoList fetches through
' the CSLA data portal, which runs DataPortal_Fetch. ContainsCode, GetUTRInfo and GetDescription
' all go through that fetch. Nothing is kept between calls, so every lookup reads the table again.
Option Strict Off
Option Explicit On 
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla
Imports Csla.Data

Namespace PS
<Serializable()> _
Public Class UTRInfoList
    Inherits ReadOnlyListBase(Of UTRInfoList, UTRInfo)
    Implements IQueryWorkSheet

#Region " Business Methods "

    ''' <summary>
    ''' Serves both as the INS_TB filter in DataPortal_Fetch and as the isolated file name.
    ''' </summary>
    Private Const _SUNTB As String = "UTR"

#Region "Extension Interface"
#End Region
#End Region

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both paths return ret, because ContainsCode fills it by reference with either the match or
    ''' an empty UTRInfo.
    ''' </summary>
    Public Shared Function GetUTRInfo(ByVal pOdCode As String) As UTRInfo
        Dim ret As UTRInfo = UTRInfo.EmptyUTRInfo()
        If ContainsCode(pOdCode, ret) Then Return ret
        Return ret
    End Function

    Public Shared Function GetDescription(ByVal pOdCode As String) As String
        Return GetUTRInfo(pOdCode).Description
    End Function

    Public Shared Function EmptyUTRInfoList() As UTRInfoList
        Return New UTRInfoList()
    End Function

    Public Shared Function GetUTRInfoList() As UTRInfoList
        Return DataPortal.Fetch(Of UTRInfoList)(New FilterCriteria())
    End Function

    Public Shared Sub InvalidateCache()
    End Sub

    ''' <summary>
    ''' Scans the freshly fetched list with UTRInfo.CompareTo and stops at the first match. With no
    ''' match, RetInfo gets an empty record and the function returns its default, False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pOdCode As String, _
                        Optional ByRef RetInfo As UTRInfo = Nothing) As Boolean

        Dim vv As UTRInfo = UTRInfo.EmptyUTRInfo

        For Each _found As UTRInfo In GetUTRInfoList.Where(Function(info) info.CompareTo(pOdCode) = 0)
            RetInfo = _found
            Return True
        Next
        RetInfo = vv
    End Function

#Region "Data Access"
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List events are suppressed and the read-only flag is lifted so Add works while loading.
        ' Both are restored once the data context is disposed.
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using _context As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The query is deferred and runs when the For Each enumerates it, while the context is
            ' still open.
            Dim result = From _row In _context.DataContext.SSINSTALs _
                        Where _row.INS_TB = _SUNTB
            For Each _saninstal As SSINSTAL In result
                Dim _info As UTRInfo = UTRInfo.GetUTRInfo(_saninstal)
                Me.Add(_info)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

  

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "ODUI"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return _SUNTB
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return {"Clear"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(UsrMan.OD).ToString()
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub
End Class
End Namespace
