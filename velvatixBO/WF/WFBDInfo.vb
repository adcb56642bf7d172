' Loads a workflow administrator list from the XML of one settings-table row and caches the result
' as a single shared read-only object for the current BE code. GetWFBDInfo returns the cached
' instance while its stored code matches the context's current code. Otherwise it records the new
' code in the shared _DTB field and fetches through the data portal, and the fetch reads that same
' field as its query parameter. InvalidateCache clears the instance so the next call reloads it.
' ImWFAdmin checks the current user's code, then the user's role id, against the list.
Option Strict On

Imports System.Xml.Linq
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.UsrMan

Namespace WF


<Serializable()> _
Public Class WFBDInfo
    Inherits CSLA.ReadOnlyBase(Of WFBDInfo)
    Implements IComparable, IInfo

#Region "Static Part"
    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub

    Public Sub InvalidateCache1()
        InvalidateCache()
    End Sub

    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object
    Private Shared _info As WFBDInfo
    Public Shared Function GetWFBDInfo() As WFBDInfo
        SyncLock (_lockObj)
            ' The cache is reused only when an instance exists and was loaded for the same code. A
            ' Nothing current code never equals _DTB, so every such call reloads.
            If (Not _info Is Nothing) AndAlso (_DTB.Equals(velvatix.Helper.Context.velvatixContext.CurrentBECode)) Then
            Else
                ' This has to run before the fetch, because DataPortal_Fetch passes _DTB as @DTB.
                _DTB = DNz(velvatix.Helper.Context.velvatixContext.CurrentBECode, String.Empty)
                _info = DataPortal.Fetch(Of WFBDInfo)(New Criteria())
            End If
            Return _info
        End SyncLock
    End Function
#End Region

#Region " Business Properties and Methods "

    Private Sub New()
    End Sub

    Private _WFAdmin As String = String.Empty

    Public ReadOnly Property WFAdmin() As String
        Get
            Return _WFAdmin
        End Get
    End Property

#End Region

#Region "Data Access"

    <Serializable()> _
    Private Class Criteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                ' Only the database code is a parameter; the embedded expressions are constant
                ' strings.
                cm.CommandText = (<SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@DTB AND VELVATIX_TB='<%= "BDW" %>' AND KEY_FIELDS= '<%= "BusDefWF" %>' </SqlText>).Value.Trim
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' Only the first matching row is used. With no row, WFAdmin stays empty.
                    If dr.Read Then
                        FetchObject(dr)
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        Dim metaXMLString As String = dr.GetString("PSM_DATA").TrimEnd
        Try
            Dim root As XElement = XElement.Parse(metaXMLString)
            ' If the attribute is absent, reading Value on Nothing throws. The exception is logged
            ' and WFAdmin keeps its empty default.
            _WFAdmin = DNz(root.Attribute("_WFAdmin").Value, String.Empty).Trim

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

#End Region

    Public Function ImWFAdmin() As Boolean
        Dim ADMs As List(Of String)
        Dim admin As String
        Dim arr() As String
        ' For example, "<<U1, R2|U3" becomes "U1, R2|U3", which splits and trims to U1, R2 and U3.
        admin = WFAdmin.Replace("<<", String.Empty)
        arr = admin.Split(New Char() {","c, "|"c, ";"c})

        ADMs = (From str As String In arr Select str.Trim).ToList()

        Dim userCode As String = velvatix.Helper.Context.velvatixContext.CurrentUserCode
        ' A match on the user code wins first. The role lookup runs only when the code is not
        ' listed, and an empty role id gives False.
        If ADMs.Contains(userCode) Then
            Return True
        Else
            Dim roleid = ODInfoList.GetODInfo(userCode).RoleId
            If Not String.IsNullOrEmpty(roleid) Then
                Return ADMs.Contains(roleid)
            Else
                Return False
            End If
        End If
    End Function



    Protected Overrides Function GetIdValue() As Object
        ' A constant id gives every instance the same identity.
        Return "WFBDInfo"
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim other As String = IDObject.ToString
        Return 0
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return String.Empty
        End Get
    End Property

End Class

End Namespace
