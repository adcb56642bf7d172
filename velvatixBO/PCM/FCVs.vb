' Loads the forecast lines of a WBS with a SQL script filtered on the current business entity,
' site, record type "E" and a WBS id prefix. It then pads the list with phasing-month rows across
' a period window held in shared min/max periods. Post saves the edited lines one by one, and
' saving is refused when the current business entity is not the one the list was created under.
' LabelInfo is a shared label dictionary parsed from an XML record and reloaded whenever the
' current business entity changes.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities

Namespace PCM
<Serializable()>
Public Class FCVs
    Inherits BusinessListBase(Of FCVs, FCV)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Set by GetFCVs_ByWbsId before AddCalendars runs, so each added phasing row carries this WBS
    ''' id; it stays empty for a list made by NewFCVs.
    ''' </summary>
    Public _wbsId As String = String.Empty
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Shared, so the min/max window applies to every FCVs list in the application domain, not just
    ''' one instance.
    ''' </summary>
    Private Shared _minPeriod As New SmartPeriod
    Private Shared _maxPeriod As New SmartPeriod

    Public Shared Property MinPeriod() As String
        Get
            ' An unset period defaults to text "1". The result is a four-digit year, a dash and a
            ' two-digit period.
            If _minPeriod.Period = 0 Then _minPeriod.Text = "1"
            Return String.Format("{0:0000}-{1:00}", _minPeriod.Year, _minPeriod.Period)
        End Get
        Set(ByVal Value As String)
            ' A null value falls back to "1".
            _minPeriod.Text = Nz(Value, "1")
        End Set
    End Property
    Public Shared Property MaxPeriod() As String
        Get
            If _maxPeriod.Period = 0 Then _maxPeriod.Text = "12"
            Return String.Format("{0:0000}-{1:00}", _maxPeriod.Year, _maxPeriod.Period)
        End Get
        Set(ByVal Value As String)
            _maxPeriod.Text = Nz(Value, "12")
            ' When max falls before min, max is clamped to min's sun-period value.
            If _maxPeriod.CompareTo(_minPeriod) < 0 Then _maxPeriod.Text = _minPeriod.ToSunPeriod
        End Set
    End Property
    Private Sub Check_SavingTarget()
        ' _DTB is captured in the constructor, so a list fetched under one business entity cannot
        ' be posted after the context switches to another.
        If Not _DTB.Equals(Context.velvatixContext.CurrentBECode) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The list is created for Business Entity {0}. You can not save it to {1}"), _DTB, Context.velvatixContext.CurrentBECode)
        End If
    End Sub
    ''' <summary>
    ''' Returns the number of dirty, non-zero-level lines attempted. The counter also rises when a
    ''' save throws, because the exception is only logged and the loop goes on.
    ''' </summary>
    Public Overloads Function Post() As Integer

        Check_SavingTarget()
        TextLogger.Flush()
        Dim SaveCounter As Integer = 0
        Dim PostedWbs As FCVs = NewFCVs()
        For Each item As FCV In Me
            ' Level-0 rows and unchanged rows are never saved.
            If item.Level = 0 OrElse Not item.IsDirty Then Continue For
            Try
                ' A new row with a phasing amount takes that amount as its Amount and saves
                ' itself.
                If item.IsNew AndAlso item._phasingAmt.Float <> 0 Then
                    item.Amount = item._phasingAmt.Float
                    item.ApplyEdit()
                    item.Save()
                ElseIf item._phasingAmt.Float <> 0 Then
                    Dim FCVClone As FCV = item.CloneFCV
                    PostedWbs.Add(FCVClone)
                    FCVClone.Amount = item._phasingAmt.Float
                    FCVClone.Save()
                Else
                    item.ApplyEdit()
                    item.Save()
                End If
            Catch ex As Exception
                TextLogger.Log(ex.Message)
            End Try

            SaveCounter += 1

        Next
        Return SaveCounter
    End Function
    ''' <summary>
    ''' ObjectShredder flattens all lines into one DataTable, which is returned as the only element
    ''' of the list.
    ''' </summary>
    Public Overloads Function ToReportDataset() As List(Of DataTable)
        Dim wbsList As List(Of FCV) = Me.ToList
        Dim shredder As New ObjectShredder(Of FCV)
        Dim tables As New List(Of DataTable)
        tables.Add(shredder.Shred(wbsList, Nothing, System.Data.LoadOption.OverwriteChanges))
        Return tables

    End Function
#Region "Constructors & Factories"
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub
    Public Shared Function NewFCVs() As FCVs
        Return New FCVs
    End Function
    Public Shared Function GetFCVs_ByWbsId(ByVal pWbsId As String) As FCVs
        ' The XML literal builds the SQL. Single quotes in pWbsId are doubled, and the trailing %
        ' makes it a prefix match, so "A1" also picks up "A1.2". Rows come back in EFFECTIVE_DATE
        ' order.
        Dim Script = <Script>SELECT * FROM velvatix_WBI_FORECAST WHERE DTB='<%= Context.velvatixContext.CurrentBECode %>' 
AND SITE='<%= Context.velvatixContext.MySite %>' AND REC_TYPE='<%= "E" %>' AND WBS_ID like '<%= Replace(pWbsId, "'", "''") %>%' ORDER BY EFFECTIVE_DATE</Script>.Value.Trim

        Dim list = GetByScript(Script)
        list._wbsId = pWbsId
        ' Must follow the _wbsId assignment, because the phasing rows read it.
        list.AddCalendars()
        Return list
    End Function
    Private Overloads Shared Function GetByScript(ByVal Script As String) As FCVs
        Return DataPortal.Fetch(Of FCVs)(New FilterCriteria(Script))
    End Function
    ''' <summary>
    ''' Fills unset defaults, then walks period by period from the earlier of MinPeriod and the
    ''' earliest fetched month up to max. A period before min gets a phasing row only if a fetched
    ''' line already falls in it. Every period from min to max gets a new phasing row, whether or
    ''' not data exists there.
    ''' </summary>
    Public Shadows Sub AddCalendars()
        If _minPeriod.Period = 0 Then _minPeriod.Text = "1"
        If _maxPeriod.Period = 0 Then _maxPeriod.Text = "+36"


        ' The query orders by SDate, so element 0 is the earliest month; CInt then compares it
        ' with the sun-period integer.
        Dim listCalendars = (From _fcv In Me Order By _fcv.SDate Select _fcv.YearMonth).Distinct.ToList
        Dim eventualMinPeriod As Integer = New SmartPeriod(MinPeriod).ToSunPeriod
        If listCalendars.Count > 0 Then
            eventualMinPeriod = Math.Min(eventualMinPeriod, CInt(listCalendars(0)))
        End If
        Dim spr As New SmartPeriod(eventualMinPeriod)
        Do While spr.ToSunPeriod <= _maxPeriod.ToSunPeriod
            If Not (spr.ToSunPeriod < _minPeriod.ToSunPeriod AndAlso Not listCalendars.Contains(spr.ToSunPeriod.ToString)) Then
                Dim phasing = FCV.NewPhasingMonth(spr.ToSunPeriod, _wbsId)
                phasing._id = GetNextId()
                Me.Add(phasing)
            End If
            ' Advances one period per pass; without it the loop would never end.
            spr.periodSpan(1)
        Loop

    End Sub
    Public Sub AddCalendar(ByVal Prd As SmartPeriod)
        ' Only non-zero-level rows count, so a phasing row is added unless a data line already
        ' covers that period.
        Dim found As Integer = (From line In Me Where line.Level <> 0 AndAlso line.Calendar = Prd.ToSunPeriod.ToString).Count
        If found = 0 Then
            Dim phasing = FCV.NewPhasingMonth(Prd.ToSunPeriod, _wbsId)
            phasing._id = GetNextId()
            Me.Add(phasing)
        End If
    End Sub
    ''' <summary>
    ''' Unsaved rows get descending negative ids. With existing ids -1 and -3, the smallest is -3,
    ''' so -4 is returned; with no negative ids, -1 is returned.
    ''' </summary>
    Friend Function GetNextId() As Integer
        Dim listIdNegative = (From line In Me Where line._id < 0 Order By line._id Take 1)
        If listIdNegative.Count > 0 Then
            Return listIdNegative(0)._id - 1
        Else
            Return -1
        End If
    End Function
#End Region

#Region "Friend Data Access"

#Region "Data Access"

    ''' <summary>
    ''' Carries the finished SQL text through the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _sqlTex As String = String.Empty
        Public Sub New(ByVal sqlText As String)
            _sqlTex = sqlText
        End Sub

    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List-changed events are silenced while rows are bulk-added and turned back on after the
        ' fetch.
        RaiseListChangedEvents = False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            ExecuteFetch(cn.Connection, criteria)
        End Using
        RaiseListChangedEvents = True
    End Sub
    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)
        Using cmd As SqlCommand = cn.CreateSQLCommand
            cmd.CommandText = criteria._sqlTex.Trim
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                Do While dr.Read
                    Dim wbs As FCV = FCV.GetFCV(dr, False)
                    Me.Add(wbs)
                Loop
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Left empty because Post saves each item itself.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

    End Sub

#End Region ' Data Access

#End Region

#Region "IQueryWorkSheet"

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return ""
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "Phasing"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "FCVPhasing"
    End Function

    ''' <summary>
    ''' Supplies the command names this worksheet offers.
    ''' </summary>
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Amend", _
                             "Examine", "Delete", "|", _
                             "Post", PCMAction._Finish, "|", _
                             "Report", "Document"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' zPostOption is ignored; the result is Post's count.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return Post()
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub


#End Region

End Class


#Region "LabelsInfo"

''' <summary>
''' Holds a shared dictionary of PCM labels, loaded once per business entity and looked up by label
''' id.
''' </summary>
<Serializable()> _
Public Class LabelInfo
    Inherits Csla.ReadOnlyBase(Of LabelInfo)
    Implements IComparable, velvatix.Helper.IInfo
    ''' <summary>
    ''' _info is the cached instance; the shared _DTB records which business entity it was loaded
    ''' for.
    ''' </summary>
    Private Shared _info As LabelInfo
    Private _dictionary As New Dictionary(Of String, String)
    Private Shared _DTB As String = String.Empty
#Region "Factory Methods"
    Public Shared Function GetLabel(ByVal LabelID As String) As String
        Dim _di As Dictionary(Of String, String) = GetLabelInfo._dictionary
        ' A missing id falls back to the resource string for that id.
        If _di.ContainsKey(LabelID) Then Return _di.Item(LabelID) Else Return SatResourceProxy.ResStr(LabelID)
    End Function
    Public Shared Function HasLabel(ByVal LabelID As String) As Boolean
        Return GetLabelInfo._dictionary.ContainsKey(LabelID)
    End Function
    Protected Overrides Function GetIdValue() As Object
        Return "PCMLabelInfo"
    End Function
    ''' <summary>
    ''' Every comparison returns 0 regardless of the argument.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sid As String = IDObject.ToString
        Return 0
    End Function
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return String.Empty
        End Get
    End Property
#End Region

    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub

    Public Sub InvalidateCache1()
        LabelInfo.InvalidateCache()
    End Sub
    Friend Shared Function GetLabelInfo() As LabelInfo
        ' The cache reloads when it is empty or the current business entity differs from the one
        ' it was loaded for.
        If _info Is Nothing OrElse Not _DTB.Equals(Helper.Context.velvatixContext.CurrentBECode) Then
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _info = DataPortal.Fetch(Of LabelInfo)(New Criteria())
        End If
        Return _info
    End Function
    Private Sub New()
    End Sub


#Region "Data Access"
    <Serializable()> _
   Private Class Criteria
    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using Pac_DB = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Take(1) means only the first matching "LAB"/"PCMLabel" record is read.
            Dim listLabels = (From _LBL In Pac_DB.DataContext.velvatix_RFMSCs Where _LBL.VELVATIX_DB = _DTB AndAlso _LBL.VELVATIX_TB = "LAB" AndAlso _LBL.KEY_FIELDS = "PCMLabel").Take(1)
            For Each LabelRec In listLabels
                Dim attVal As String = LabelRec.PSM_DATA.TrimEnd
                _dictionary.Clear()
                Try
                    Dim xlabelRecord = XElement.Parse(attVal)
                    For Each attLabel In xlabelRecord.Attributes
                        ' Empty attributes are skipped. If two attribute names normalize to the
                        ' same key, Add throws; the exception is logged, and the dictionary keeps
                        ' the entries added before it.
                        If Not String.IsNullOrEmpty(attLabel.Value) Then _dictionary.Add(NormalizeName(attLabel.Name.ToString), attLabel.Value.Trim)
                    Next
                Catch ex As Exception
                    TextLogger.Log(ex)
                End Try
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Each character after an underscore is uppercased, then all underscores are removed, so
    ''' "cost_code" becomes "costCode". The first character is left as is.
    ''' </summary>
    Private Shared Function NormalizeName(ByVal _fieldName As String) As String
        For Each m As Match In Regex.Matches(_fieldName, "_[A-Z,a-z,0-9]")
            _fieldName = _fieldName.Replace(m.Value, m.Value.ToUpper())

        Next
        Return _fieldName.Replace("_", String.Empty)

    End Function

#End Region
End Class

#End Region


End Namespace
