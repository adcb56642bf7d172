' Provides read-only meter-reading rows and the list that loads them from a meter table chosen by
' the current business entity. The list's shared factories build SQL text and wrap it in
' FilterCriteria. They hand it to the data portal, whose DataPortal_Fetch runs the query and turns
' each row into a METERInfo through GetMETERInfo. The shared _DTB code is refreshed from the
' context before the equipment query runs and is appended to the table name. The list also answers
' a query worksheet with fixed command, icon and file names, and can flatten its items into a
' DataTable for reports.
Imports System.Xml.Linq
Imports Csla.Data
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Imports System.Data.SqlClient

Namespace EAM
<Serializable()> _
Partial Public Class METERInfo
    Inherits ReadOnlyBase(Of METERInfo)
    Implements IComparable
    Implements IInfo
    ''' <summary>
    ''' The line number is the identity of a reading: GetIdValue, CompareTo and the IInfo Code all
    ''' derive from it.
    ''' </summary>
    Private _lineNo As Integer
    Private _equNo As String
    ''' <summary>
    ''' Date, time and meter values are kept in Smart wrappers; the public properties expose dates
    ''' and times as Text and the meter and delta values as Float.
    ''' </summary>
    Private _readingDate As SmartDate
    Private _readingTime As SmartTime
    Private _meter As SmartFloat
    Private _delta As SmartFloat
    Private _meter2 As SmartFloat
    Private _delta2 As SmartFloat
    Private _recType As String
    Private _woNum As String
    Private _taskNum As String
    Private _notes As String
    Private _readBy As String
    Private _updatedBy As String
    Private _updated As SmartDate
#Region "Property"
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property
    Public ReadOnly Property EquNo() As String
        Get
            Return _equNo
        End Get
    End Property
    Public ReadOnly Property ReadingDate() As String
        Get
            Return _readingDate.Text
        End Get
    End Property
    Public ReadOnly Property ReadingTime() As String
        Get
            Return _readingTime.Text
        End Get
    End Property
    Public ReadOnly Property Meter() As Decimal
        Get
            Return _meter.Float
        End Get
    End Property
    Public ReadOnly Property Delta() As Decimal
        Get
            Return _delta.Float
        End Get
    End Property
    Public ReadOnly Property Meter2() As Decimal
        Get
            Return _meter2.Float
        End Get
    End Property
    Public ReadOnly Property Delta2() As Decimal
        Get
            Return _delta2.Float
        End Get
    End Property
    Public ReadOnly Property RecType() As String
        Get
            Return _recType
        End Get
    End Property
    Public ReadOnly Property WoNum() As String
        Get
            Return _woNum
        End Get
    End Property
    Public ReadOnly Property TaskNum() As String
        Get
            Return _taskNum
        End Get
    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property ReadBy() As String
        Get
            Return _readBy
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
#End Region
#Region "Implementation"
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim targetStr As String = IDObject.ToString
        Dim target As Integer = targetStr.Trim.ToInteger
        If _lineNo < target Then
            Return -1
        ElseIf _lineNo > target Then
            Return 1
        End If
        Return 0
    End Function
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _lineNo
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _equNo
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _notes
        End Get
    End Property


    Public Sub InvalidateCache()
        METERInfoList.InvalidateCache()
    End Sub


#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Builds one item from the reader's current row; DataPortal_Fetch calls this once after each
    ''' successful Read.
    ''' </summary>
    Friend Shared Function GetMETERInfo(ByVal dr As SafeDataReader) As METERInfo
        Return New METERInfo(dr)
    End Function

    ''' <summary>
    ''' Creates an item whose only set value is the line number, defaulting to 0; no reading values
    ''' are loaded.
    ''' </summary>
    Friend Shared Function EmptyMETERInfo(Optional pLineNo As Integer = 0) As METERInfo
        Dim mInfo As New METERInfo
        With mInfo
            ._lineNo = pLineNo
        End With
        Return mInfo
    End Function


#End Region
End Class
<Serializable()> _
Public Class METERInfoList
    Inherits ReadOnlyListBase(Of METERInfoList, METERInfo)
    Implements IQueryWorkSheet

#Region "Properties"
    ''' <summary>
    ''' Flattens the list's current items into a single DataTable through ObjectShredder, passing
    ''' Nothing as the target table and OverwriteChanges as the load option, and returns it as a
    ''' one-element list.
    ''' </summary>
    Public Function GetMyReportDataset() As List(Of DataTable)
        ' using shredder class
        InvalidateCache()
        Dim shredder As ObjectShredder(Of METERInfo)

        Dim list As List(Of METERInfo) = Me.ToList( _
            )

        shredder = New ObjectShredder(Of METERInfo)()

        Dim tableList As New List(Of DataTable)()

        tableList.Add(shredder.Shred(list, _
            Nothing, LoadOption.OverwriteChanges))

        Return tableList
    End Function

#End Region
#Region "Shared Method"
    ''' <summary>
    ''' This value is shared by every list and is overwritten each time a list is constructed. The
    ''' equipment query refreshes it from the current business entity before appending it to the table name.
    ''' </summary>
    Shared _DTB As String = String.Empty
    ''' <summary>
    ''' The constructor is private, so lists come only from the shared factories and the data
    ''' portal; every construction overwrites the shared _DTB with the current business-entity code.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode()
    End Sub
    Public Shared Function EmptyMETERInfoList() As METERInfoList
        Dim metList As New METERInfoList
        Return metList
    End Function

    ''' <summary>
    ''' Reads every reading for one equipment number from the meter table whose name ends in the
    ''' current entity code, so a code of "01" queries velvatix_EAM_METER01.
    ''' </summary>
    Public Shared Function GetMETERInfoList_ByEQU(EquNo As String) As METERInfoList
        Dim sql As XElement
        _DTB = Context.velvatixContext.CurrentBECode()
        ' A Nothing equipment number becomes an empty string, and each single quote is doubled so
        ' the value stays inside the SQL literal: O'B is sent as 'O''B'.
        sql = <Script>SELECT * FROM velvatix_EAM_METER<%= _DTB %> WHERE EQU_NO='<%= If(EquNo, String.Empty).Replace("'", "''") %>'</Script>
        Return DataPortal.Fetch(Of METERInfoList)(New FilterCriteria(sql))
    End Function
    ''' <summary>
    ''' The whole statement comes from the query descriptor's BuildSQL with two empty arguments;
    ''' this method adds no filter of its own.
    ''' </summary>
    Public Shared Function GetMETERInfoList_ByQD(_qd As velvatix.BO.SQLBuilder.QD) As METERInfoList
        Dim sql As String = String.Empty
        sql = _qd.BuildSQL(String.Empty, String.Empty)
        Return DataPortal.Fetch(Of METERInfoList)(New FilterCriteria((sql)))
    End Function


    Public Shared Sub InvalidateCache()
    End Sub

#End Region
#Region "Data Access"

    ''' <summary>
    ''' Carries the finished SQL text from a factory to DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _sqlText As String = String.Empty
        Public Sub New(sql As String)
            _sqlText = sql
        End Sub
    End Class
    ''' <summary>
    ''' Shared across all lists, so only one fetch at a time fills a list within the process.
    ''' </summary>
    Private Shared _lockObj As New Object()

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Empty SQL leaves the list with no items and no query is run.
        If String.IsNullOrEmpty(criteria._sqlText) Then Exit Sub

        SyncLock _lockObj
            ' Change events are suppressed and the read-only flag lifted so Add can append rows;
            ' both are restored once the reader is drained.
            RaiseListChangedEvents = False
            IsReadOnly = False

            ' Opens its own SqlConnection rather than going through a ConnectionManager, and the
            ' Using blocks close reader, command and connection in reverse order.
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm = cn.CreateSQLCommand
                    cm.CommandText = criteria._sqlText
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Me.Add(METERInfo.GetMETERInfo(dr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End SyncLock
    End Sub
#End Region

#Region "IQueryWorkSheet"
    ''' <summary>
    ''' Translates a shortcut into a command name through the shared Action mapping.
    ''' </summary>
    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "Meter"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "MeterReading"
    End Function

    ''' <summary>
    ''' The worksheet offers exactly three commands: Create, Delete and Report.
    ''' </summary>
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return {"Create", "Delete", "Report"}
    End Function

    ''' <summary>
    ''' Reports the full type name of EQU, not of this list.
    ''' </summary>
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(EQU).ToString
    End Function

    ''' <summary>
    ''' Returns 0 whatever the post option is.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub
#End Region
End Class
End Namespace
