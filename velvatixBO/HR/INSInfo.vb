' Loads the insurance records of the current business entity from velvatix_HR_EMPL_INS into a
' shared, read-only cached list and answers lookups by line number or employee code. INSInfo is
' one row exposed through read-only properties, and INSInfoList holds the cache in shared fields
' keyed to the business-entity code in _DTB. GetINSInfoList fetches through the data portal, keeps
' only rows whose employee EMPInfoList recognises, and stores the result. GetINSDic indexes that
' list by line-number text for ContainsCode and GetINSInfo. InvalidateCache or a change of entity
' code forces the next read to fetch again.
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports Csla.Data
Imports Csla.Validation
Imports Csla
Imports velvatix.Helper

Namespace HR

    <Serializable()> _
    Partial Public Class INSInfo
        Inherits ReadOnlyBase(Of INSInfo)
        Implements IComparable, IInfo

#Region "Variables"

        ''' <summary>
        ''' Row key; GetIdValue, CompareTo and the IInfo Code property all read it, so it also keys
        ''' the dictionary cache.
        ''' </summary>
        Private _lineNo As Integer
        Private _insRegNo As String
        Private _insType As String
        Private _insStatus As String
        ''' <summary>
        ''' Date and numeric fields keep their framework wrappers, and the properties below turn
        ''' them into text for display.
        ''' </summary>
        Private _issuedDate As SmartDate
        Private _issuedBy As String
        Private _startDate As SmartDate
        Private _expiryDate As SmartDate
        Private _receivingDate As SmartDate
        Private _returnDate As SmartDate
        Private _emplCode As String
        Private _empPercent As SmartFloat
        Private _comPercent As SmartFloat
        Private _hospital As String
        Private _notes As String
        Private _extValue1 As SmartFloat
        Private _extValue2 As SmartFloat
        Private _extValue3 As SmartFloat
        Private _extValue4 As SmartFloat
        Private _extValue5 As SmartFloat
        Private _extDesc1 As String
        Private _extDesc2 As String
        Private _extDesc3 As String
        Private _extDesc4 As String
        Private _extDesc5 As String
        Private _extDate1 As SmartDate
        Private _extDate2 As SmartDate
        Private _extDate3 As SmartDate
        Private _extDate4 As SmartDate
        Private _extDate5 As SmartDate
        Private _updated As Integer
        Private _updatedBy As String

#End Region

#Region "Properties"

        Public ReadOnly Property LineNo() As Integer
            Get
                Return _lineNo
            End Get
        End Property

        Public ReadOnly Property InsRegNo() As String
            Get
                Return _insRegNo
            End Get
        End Property

        Public ReadOnly Property InsType() As String
            Get
                Return _insType
            End Get
        End Property

        Public ReadOnly Property InsStatus() As String
            Get
                Return _insStatus
            End Get
        End Property

        ''' <summary>
        ''' Uses the wrapper's own Text, while StartDate to ReturnDate use a fixed yyyy-MM-dd
        ''' pattern, so the two groups can format the same date differently.
        ''' </summary>
        Public ReadOnly Property IssuedDate() As String
            Get
                Return _issuedDate.Text
            End Get
        End Property

        Public ReadOnly Property IssuedBy() As String
            Get
                Return _issuedBy
            End Get
        End Property

        Public ReadOnly Property StartDate() As String
            Get
                Return _startDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property ExpiryDate() As String
            Get
                Return _expiryDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property ReceivingDate() As String
            Get
                Return _receivingDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property ReturnDate() As String
            Get
                Return _returnDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property EmplCode() As String
            Get
                Return _emplCode
            End Get
        End Property

        ''' <summary>
        ''' Runs an EMPInfoList lookup on every read instead of storing the name in this row.
        ''' </summary>
        Public ReadOnly Property EmplName() As String
            Get
                Return EMPInfoList.GetDescription(_emplCode)
            End Get
        End Property

        Public ReadOnly Property EmpPercent() As String
            Get
                Return _empPercent.Text
            End Get
        End Property

        Public ReadOnly Property ComPercent() As String
            Get
                Return _comPercent.Text
            End Get
        End Property

        Public ReadOnly Property Hospital() As String
            Get
                Return _hospital
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        Public ReadOnly Property ExtValue1() As String
            Get
                Return _extValue1.Text
            End Get
        End Property

        Public ReadOnly Property ExtValue2() As String
            Get
                Return _extValue2.Text
            End Get
        End Property

        Public ReadOnly Property ExtValue3() As String
            Get
                Return _extValue3.Text
            End Get
        End Property

        Public ReadOnly Property ExtValue4() As String
            Get
                Return _extValue4.Text
            End Get
        End Property

        Public ReadOnly Property ExtValue5() As String
            Get
                Return _extValue5.Text
            End Get
        End Property

        Public ReadOnly Property ExtDesc1() As String
            Get
                Return _extDesc1
            End Get
        End Property

        Public ReadOnly Property ExtDesc2() As String
            Get
                Return _extDesc2
            End Get
        End Property

        Public ReadOnly Property ExtDesc3() As String
            Get
                Return _extDesc3
            End Get
        End Property

        Public ReadOnly Property ExtDesc4() As String
            Get
                Return _extDesc4
            End Get
        End Property

        Public ReadOnly Property ExtDesc5() As String
            Get
                Return _extDesc5
            End Get
        End Property

        Public ReadOnly Property ExtDate1() As String
            Get
                Return _extDate1.Text
            End Get
        End Property

        Public ReadOnly Property ExtDate2() As String
            Get
                Return _extDate2.Text
            End Get
        End Property

        Public ReadOnly Property ExtDate3() As String
            Get
                Return _extDate3.Text
            End Get
        End Property

        Public ReadOnly Property ExtDate4() As String
            Get
                Return _extDate4.Text
            End Get
        End Property

        Public ReadOnly Property ExtDate5() As String
            Get
                Return _extDate5.Text
            End Get
        End Property

        Public ReadOnly Property Updated() As Integer
            Get
                Return _updated
            End Get
        End Property

        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property

#End Region

#Region "Overrides"

        ''' <summary>
        ''' The framework uses this value for identity, so two rows with the same line number count
        ''' as the same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _lineNo
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim target As String = IDObject.ToString
            Dim RetValue As String = target.Trim.ToInteger

            If _lineNo < RetValue Then
                Return -1
            ElseIf _lineNo > RetValue Then
                Return 1
            Else
                Return 0
            End If
        End Function
#End Region

#Region "IInfo Properties"

        ''' <summary>
        ''' Integer line number returned as text; GetINSDic stores rows under this exact text, so 12
        ''' is keyed as "12".
        ''' </summary>
        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _lineNo
            End Get
        End Property

        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _emplCode
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _insRegNo
            End Get
        End Property

        ''' <summary>
        ''' Clears the shared cache on the list class, not just this row, so every lookup afterwards
        ''' reloads.
        ''' </summary>
        Public Sub InvalidateCache()
            INSInfoList.InvalidateCache()
        End Sub
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Builds a row from the current position of an open reader; the caller moves the reader.
        ''' </summary>
        Friend Shared Function GetINSInfo(ByVal dr As SafeDataReader) As INSInfo
            Return New INSInfo(dr)
        End Function

        ''' <summary>
        ''' Makes a blank row that carries only a line number, used as the "not found" result of
        ''' lookups.
        ''' </summary>
        Friend Shared Function EmptyINSInfo(Optional ByVal pLineNo As String = "") As INSInfo
            Dim Info As New INSInfo()
            With Info
                ._lineNo = pLineNo
            End With
            Return Info
        End Function

#End Region
    End Class

    <Serializable()> _
    Public Class INSInfoList
        Inherits ReadOnlyListBase(Of INSInfoList, INSInfo)

#Region "Business logic"

        ''' <summary>
        ''' Shared cache for the whole process: _list is the filtered list, _DTB the entity code it
        ''' was loaded for, and _insDic an index built on top of _list.
        ''' </summary>
        Private Shared _list As INSInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object()
        Private Shared _insDic As Dictionary(Of String, INSInfo)

#End Region

#Region "Backup"

        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(Global.velvatix.BO.HR.INS).ToString)
            Dim da As New ObjectAdapter

            For Each Info As INSInfo In GetINSInfoList()
                If Info.LineNo >= Code_From.ToInteger AndAlso Info.LineNo <= Code_To.ToInteger Then
                    ' Loads each matching row as a full INS business object, keyed by
                    ' Info.ToString, and adds its public properties as a table row.
                    da.Fill(dt, Global.velvatix.BO.HR.INS.GetBO(Info.ToString))
                End If
            Next

            ' Drops the object-state columns from the export. Remove throws on a missing column,
            ' so the first missing one stops the later removals and the error is ignored.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try
            ' Writes every remaining column as an XML attribute instead of a child element.
            For Each Col As DataColumn In dt.Columns
                Col.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function

#End Region

#Region "Shared Properties"

        ''' <summary>
        ''' Clears the cache first so the report reads the database again, then converts the rows
        ''' into a single DataTable.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            InvalidateCache()
            Dim l As List(Of INSInfo) = GetINSInfoList.ToList
            Dim shredder As New ObjectShredder(Of INSInfo)
            Dim tables As New List(Of DataTable)
            tables.Add(shredder.Shred(l, Nothing, System.Data.LoadOption.OverwriteChanges))
            Return tables
        End Function

#End Region

        ''' <summary>
        ''' The data portal creates lists through this constructor, so _DTB is set to the current
        ''' entity before DataPortal_Fetch reads it.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

#Region "Shared Properties"

        ''' <summary>
        ''' Always returns a row: the cached one if the line number is found, otherwise a blank row
        ''' holding that number.
        ''' </summary>
        Public Shared Function GetINSInfo(ByVal pLineNo As String) As INSInfo
            Dim info As INSInfo = INSInfo.EmptyINSInfo(pLineNo.ToInteger)
            ContainsCode(pLineNo, info)
            Return info
        End Function

        ''' <summary>
        ''' Returns the insurance registration number of the row, or the blank row's empty value
        ''' when the line number is unknown.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pLineNo As String) As String
            Dim info As INSInfo = GetINSInfo(pLineNo)
            Return info.Description
        End Function

        ''' <summary>
        ''' Reloads when nothing is cached or the current entity code differs from the one the cache
        ''' was built for.
        ''' </summary>
        Public Shared Function GetINSInfoList() As INSInfoList
            If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    ' _DTB must be updated before Fetch because DataPortal_Fetch uses it as the
                    ' query parameter; the index is dropped so it is rebuilt from the new list.
                    _DTB = Context.velvatixContext.CurrentBECode
                    _insDic = Nothing
                    Dim fulllist As INSInfoList = Csla.DataPortal.Fetch(Of INSInfoList)(New FilterCriteria)
                    _list = ApplyDAG(fulllist)
                End SyncLock
            End If
            Return _list
        End Function

        ''' <summary>
        ''' Copies only the rows whose employee code EMPInfoList.ContainsCode accepts. The list is
        ''' opened for writing and its change events are paused while it is filled, then both are
        ''' restored.
        ''' </summary>
        Private Shared Function ApplyDAG(ByVal fulllist As INSInfoList) As INSInfoList
            Dim RetList As New INSInfoList
            With RetList
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each Info As INSInfo In fulllist
                    If EMPInfoList.ContainsCode(Info.EmplCode) Then .Add(Info)
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return RetList
        End Function

        ''' <summary>
        ''' Filters the cached list by employee code after trimming both sides, with a
        ''' case-sensitive match; " E01 " matches a stored "E01 ", but "e01" does not.
        ''' </summary>
        Public Shared Function GetINSInfoListByEmpl(ByVal pEmplCode As String) As INSInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            Dim RetList As New INSInfoList
            With RetList
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each Info As INSInfo In GetINSInfoList()
                    If Info.EmplCode.Trim.Equals(pEmplCode.Trim) Then .Add(Info)
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return RetList
        End Function

#End Region

#Region "Shared Functions"

        Public Shared Sub InvalidateCache()
            _list = Nothing
            _insDic = Nothing
        End Sub

        Public Shared Function ContainsCode(ByVal pLineNo As String, Optional ByRef RetInfo As INSInfo = Nothing) As Boolean
            RetInfo = INSInfo.EmptyINSInfo(spcExtensions.ToInteger(pLineNo))
            If GetINSDic.ContainsKey(pLineNo) Then
                RetInfo = GetINSDic()(pLineNo)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Validation-rule form: reads the named property of the target by reflection. An empty
        ''' value passes, and an unknown code sets a localized "no such item" message and fails the
        ''' rule.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim TargetCode As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(TargetCode) Then Return True
            If ContainsCode(TargetCode) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("INS"), TargetCode)
                Return False
            End If
        End Function

#End Region

#Region "Data Access"

        <Serializable()> _
        Private Class FilterCriteria
            Public Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Fills this list with every row of the current entity; IsReadOnly is lifted only while
        ''' rows are added.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            With Me
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                Using cn As New SqlConnection(Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlCommand = cn.CreateSQLCommand()
                        ' The query text is wrapped in an XElement and its trimmed Value is used
                        ' as the command.
                        cm.CommandText = New XElement("Script", _
                                                    "SELECT * FROM velvatix_HR_EMPL_INS WHERE DTB=@DTB").Value.Trim
                        cm.Parameters.AddWithValue("@DTB", _DTB)

                        Using dr As New SafeDataReader(cm.ExecuteReader)
                            While dr.Read
                                .Add(INSInfo.GetINSInfo(dr))
                            End While
                        End Using
                    End Using
                End Using
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
        End Sub

        ''' <summary>
        ''' Rebuilds the index from GetINSInfoList when it is missing or built for another entity.
        ''' Two rows with the same line number would make Add throw.
        ''' </summary>
        Private Shared Function GetINSDic() As Dictionary(Of String, INSInfo)
            If _insDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                Dim pList As INSInfoList = GetINSInfoList()
                _insDic = New Dictionary(Of String, INSInfo)
                For Each Info As INSInfo In pList
                    _insDic.Add(Info.Code, Info)
                Next
            End If
            Return _insDic
        End Function

#End Region

    End Class
End Namespace
