' Holds read-only UDRL entries, each parsed from a velvatix_RFMSC row whose KEY_FIELDS and
' PSM_DATA are split into fields through ClassSchema(Of UDRL). UDRLInfoList loads the rows for the
' current business-entity code and table "UDR", keeps only entries the user's DAG can access, and
' caches both the list and a code-keyed dictionary in shared fields. Both caches are rebuilt when
' the business-entity code changes or InvalidateCache is called. Lookups go through the dictionary
' and fall back to an empty placeholder carrying only the requested code. The list can also be
' exported by code range to XML, or shredded into a DataTable for reporting.
Imports Csla
Imports System.Linq

Namespace SQLBuilder
    <Serializable()> _
 Public Class UDRLInfo
        Inherits ReadOnlyBase(Of UDRLInfo)
        Implements System.IComparable, velvatix.Helper.IInfo

        Private _udrl As String = String.Empty
        Private _name As String = String.Empty
        Private _dag As String = String.Empty
        Private _dataColumn As String = String.Empty
        Private _qdId As String = String.Empty
        Private _target As String = String.Empty
        ''' <summary>
        ''' Raw flag text from PSM_DATA, interpreted only through the Close property.
        ''' </summary>
        Private _close As String = String.Empty

        Public ReadOnly Property Udrl() As String
            Get
                Return _udrl
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Dag() As String
            Get
                Return _dag
            End Get
        End Property
        Public ReadOnly Property DataColumn() As String
            Get
                Return _dataColumn
            End Get
        End Property
        Public ReadOnly Property QdId() As String
            Get
                Return _qdId
            End Get
        End Property

        Public ReadOnly Property Target() As String
            Get
                Return _target
            End Get
        End Property

        ''' <summary>
        ''' The comparison ignores case, so "Y" or "y" gives True, and "N", "" or any other text
        ''' gives False.
        ''' </summary>
        Public ReadOnly Property Close() As Boolean
            Get
                Return _close.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' CSLA identity is the code alone, so two entries with the same code count as the same
        ''' object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _udrl
        End Function

#Region " iComparable "

        ''' <summary>
        ''' Compares the trimmed code with the trimmed ToString of the argument, so the argument
        ''' must not be Nothing. The VB string operators make the ordering follow the project's
        ''' Option Compare setting.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim id As String = IDObject.ToString
            Dim pId As String = id.Trim
            If _udrl.Trim < pId Then
                Return -1
            ElseIf _udrl.Trim > pId Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region " IInfo Members "


        ''' <summary>
        ''' The IInfo mapping is Code to the UDRL code, LookUp to the QD id and Description to the
        ''' name.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _udrl
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _qdId
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Clears the shared list cache, so every caller sees a reload on its next access, not just
        ''' this entry.
        ''' </summary>
        Public Sub InvalidateCache()
            UDRLInfoList.InvalidateCache()
        End Sub

#End Region

        Friend Shared Function GetUDRLInfo(ByVal dr As velvatix_RFMSC) As UDRLInfo
            Return New UDRLInfo(dr)
        End Function

        ''' <summary>
        ''' The placeholder carries only the code, with all other fields empty and Close False, so
        ''' callers always get a non-Nothing object.
        ''' </summary>
        Friend Shared Function EmptyUDRLInfo(Optional ByVal pUdrl As String = "") As UDRLInfo
            Dim empUdrl As New UDRLInfo
            With empUdrl
                ._udrl = pUdrl
            End With
            Return empUdrl
        End Function

        Private Sub New(ByVal _row As velvatix_RFMSC)
            ' The key is trimmed on both sides while the data fields are only right-trimmed, so
            ' leading spaces in the names and columns survive. Dictionary lookups rely on this
            ' trimmed code.
            _udrl = BusinessRules.ClassSchema(Of UDRL).GetSubData("_udrl", _row.KEY_FIELDS).Trim
            _name = BusinessRules.ClassSchema(Of UDRL).GetSubData("_name", _row.PSM_DATA).TrimEnd
            _dag = BusinessRules.ClassSchema(Of UDRL).GetSubData("_dag", _row.PSM_DATA).TrimEnd
            _dataColumn = BusinessRules.ClassSchema(Of UDRL).GetSubData("_dataColumn", _row.PSM_DATA).TrimEnd
            _qdId = BusinessRules.ClassSchema(Of UDRL).GetSubData("_qdId", _row.PSM_DATA).TrimEnd
            _close = BusinessRules.ClassSchema(Of UDRL).GetSubData("_close", _row.PSM_DATA).TrimEnd
            _target = BusinessRules.ClassSchema(Of UDRL).GetSubData("_target", _row.PSM_DATA).TrimEnd
        End Sub

        Private Sub New()
        End Sub

    End Class


    <Serializable()> _
    Public Class UDRLInfoList
        Inherits ReadOnlyListBase(Of UDRLInfoList, UDRLInfo)

        ''' <summary>
        ''' _SUNTB selects the rows of table "UDR". _DTB records which business-entity code the
        ''' shared cache was loaded for.
        ''' </summary>
        Private Const _SUNTB As String = "UDR"
        Private Shared _DTB As String = String.Empty
        Private Shared _list As UDRLInfoList
        ''' <summary>
        ''' These shared fields hold one cache per application domain, shared by every caller.
        ''' </summary>
        Private Shared _udrlDic As Generic.Dictionary(Of String, UDRLInfo)

        ''' <summary>
        ''' Walks the cached list, keeps codes inside the inclusive string range and loads each full
        ''' UDRL through GetBO to fill one table. For example, with a range of "A" to "M", code "B"
        ''' is exported and "N" is not. Returns the number of rows written.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New System.Data.DataTable(GetType(UDRL).ToString)
            Dim objAdapter As New Data.ObjectAdapter

            For Each param In UDRLInfoList.GetUDRLInfoList
                If param.Code >= Code_From AndAlso param.Code <= Code_To Then
                    objAdapter.Fill(dt, UDRL.GetBO(param.ToString))
                End If
            Next

            Try
                ' These CSLA state columns are removed before export. If one is absent, the
                ' exception is swallowed and the removals after it in this block are skipped.
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try


            For Each coli As System.Data.DataColumn In dt.Columns
                ' Mapping every column to an attribute writes each row as a single element whose
                ' values are attributes.
                coli.ColumnMapping = System.Data.MappingType.Attribute
            Next
            dt.WriteXml(FileName)

            Return dt.Rows.Count
        End Function
        Public Shared Function GetMyReportDataset() As List(Of System.Data.DataTable)
            ' Invalidating first forces a fresh fetch, so the report reflects current rows and the
            ' current DAG access.
            UDRLInfoList.InvalidateCache()
            Dim objList As List(Of UDRLInfo) = UDRLInfoList.GetUDRLInfoList().ToList
            Dim shred As New velvatix.BO.ObjectShredder(Of UDRLInfo)
            Dim dt As New List(Of System.Data.DataTable)
            dt.Add(shred.Shred(objList, Nothing, System.Data.LoadOption.OverwriteChanges))
            Return dt
        End Function


        Private Sub New()
            _DTB = Helper.Context.velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetUDRLInfo(ByVal pUdrl As String) As UDRLInfo
            Dim udrlInfo As UDRLInfo = UDRLInfo.EmptyUDRLInfo(pUdrl)
            ContainsCode(pUdrl, udrlInfo)
            GetUDRLInfo = udrlInfo
        End Function

        Public Shared Function GetDescription(ByVal pUdrl As String) As String
            GetDescription = GetUDRLInfo(pUdrl).Description
        End Function


        Public Shared Function GetUDRLInfoList() As UDRLInfoList
            ' Reloads when nothing is cached or the business-entity code has changed since the
            ' last load. It clears the dictionary so the dictionary is rebuilt from the new list.
            If _list Is Nothing Or Not _DTB = Helper.Context.velvatixContext.CurrentBECode Then
                _DTB = Helper.Context.velvatixContext.CurrentBECode
                _udrlDic = Nothing
                _list = DataPortal.Fetch(Of UDRLInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
            _udrlDic = Nothing
        End Sub

        ''' <summary>
        ''' Lookup uses the exact key with the default case-sensitive Dictionary comparer and no
        ''' trimming of pUdrl. When the code is absent, the function returns its default False and
        ''' RetInfo receives the placeholder.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pUdrl As String, Optional ByRef RetInfo As UDRLInfo = Nothing) As Boolean
            Dim empUDRL As UDRLInfo = UDRLInfo.EmptyUDRLInfo(pUdrl)
            If GetUDRLDic.ContainsKey(pUdrl) Then
                RetInfo = GetUDRLDic.Item(pUdrl)
                ContainsCode = True
            Else
                RetInfo = empUDRL
            End If
        End Function

        ''' <summary>
        ''' When DEF Entries Validation, it would be used to conduct Code validation
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Reads the validated property by name through late binding. An empty or missing value
            ' counts as valid, and only a non-empty unknown code fails.
            Dim objValue As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(objValue) Then
                Return True
            End If
            If ContainsCode(objValue) Then
                Return True
            Else
                ' The failure message is built from resource strings, with the resource text for
                ' UDRL and the offending value.
                e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), _
                                              velvatix.Helper.SatResourceProxy.ResStr("UDRL"), objValue)
                Return False
            End If

        End Function

#Region "Data Access"

        <Serializable()> _
 Private Class FilterCriteria

            Public Sub New()
            End Sub
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' List events are suspended and the list is unlocked so Add can run during loading.
            ' Both are restored after the loop.
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx As velvatix.BO.ContextManager(Of REF_DATADataContext) = velvatix.BO.ContextManager(Of REF_DATADataContext).GetDataContext
                Dim _innerQuery = From _UDRL In ctx.DataContext.velvatix_RFMSCs
                                Where _UDRL.VELVATIX_DB = _DTB AndAlso _UDRL.VELVATIX_TB = _SUNTB
                For Each _data As velvatix_RFMSC In _innerQuery
                    Dim newEntity As UDRLInfo = BO.SQLBuilder.UDRLInfo.GetUDRLInfo(_data)
                    ' Entries the current user's DAG cannot access are dropped. Because the list
                    ' is shared, the cache reflects the access of whoever triggered the load.
                    If velvatix.UsrMan.DAG.CanAccess(newEntity.Dag) Then
                        Add(newEntity)
                    End If
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
        Private Shared Function GetUDRLDic() As Generic.Dictionary(Of String, UDRLInfo)
            ' When the business-entity code has changed, GetUDRLInfoList reloads the list before
            ' the dictionary is refilled. Add throws on a duplicate code, so each code must appear
            ' once in the loaded list.
            If _udrlDic Is Nothing OrElse Not _DTB = Helper.Context.velvatixContext.CurrentBECode Then
                Dim UDRLits As UDRLInfoList = GetUDRLInfoList()
                _udrlDic = New Generic.Dictionary(Of String, UDRLInfo)
                For Each UDRLit As UDRLInfo In UDRLits
                    _udrlDic.Add(UDRLit.Code, UDRLit)
                Next
            End If
            Return _udrlDic
        End Function


#End Region

    End Class

End Namespace
