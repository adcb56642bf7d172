' Loads read-only work order preset records from a shared reference table and caches them for the
' current business-entity code. WOTPInfoList.GetWOTPInfoList fetches through DataPortal_Fetch,
' which selects velvatix_RFMSCs rows whose VELVATIX_DB equals that code and whose VELVATIX_TB is
' "WOP", and builds each WOTPInfo by pulling named fields out of the row's KEY_FIELDS and PSM_DATA
' strings. A shared dictionary keyed by Code is built lazily from that list and answers
' ContainsCode and GetWOTPInfo. Both caches are cleared together by InvalidateCache and reloaded
' when the current code changes.
#Region " Imports "

Imports Csla
Imports Csla.Data
Imports System.Text
Imports System.Linq
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context


Imports velvatix.BO.BusinessRules

#End Region
Namespace CSM
#Region " WOTPInfo (Read Only Class) "

    ''' <summary>
    ''' WOTPInfo (Read Only Class).
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class WOTPInfo
        Inherits ReadOnlyBase(Of WOTPInfo)
        Implements System.IComparable, IInfo


#Region " Business Properties and Methods "

        ''' <summary>
        ''' Preset key, returned by GetIdValue and Code and compared in CompareTo. Every field
        ''' starts as String.Empty, so an instance from EmptyWOTPInfo returns empty strings from
        ''' every property except WoType.
        ''' </summary>
        Private _woType As String = String.Empty
        Private _referenceNo As String = String.Empty
        Private _clientId As String = String.Empty
        Private _contactId As String = String.Empty
        Private _clientName As String = String.Empty
        ''' <summary>
        ''' Held as text on both load paths: the reader path turns the integer column into digits
        ''' with CStr, while the packed-row path keeps the extracted segment as it is after TrimEnd.
        ''' </summary>
        Private _woDate As String = String.Empty
        Private _woTime As String = String.Empty
        Private _woDueDate As String = String.Empty
        Private _woDueTime As String = String.Empty
        Private _locCode As String = String.Empty
        Private _equCode As String = String.Empty
        Private _partNo As String = String.Empty
        Private _serialNo As String = String.Empty
        Private _barCode As String = String.Empty
        Private _equDesc As String = String.Empty
        Private _problem As String = String.Empty
        Private _remedy As String = String.Empty
        Private _worNotes As String = String.Empty
        Private _receivedBy As String = String.Empty
        Private _processBy As String = String.Empty
        ''' <summary>
        ''' The five extension dates follow the same rule as _woDate: integer columns converted by
        ''' CStr on the reader path.
        ''' </summary>
        Private _extDate1 As String = String.Empty
        Private _extDate2 As String = String.Empty
        Private _extDate3 As String = String.Empty
        Private _extDate4 As String = String.Empty
        Private _extDate5 As String = String.Empty
        ''' <summary>
        ''' Extension values come from decimal columns on the reader path; CStr formats them with
        ''' the current culture, so the decimal separator depends on the thread's culture.
        ''' </summary>
        Private _extValue1 As String = String.Empty
        Private _extValue2 As String = String.Empty
        Private _extValue3 As String = String.Empty
        Private _extValue4 As String = String.Empty
        Private _extValue5 As String = String.Empty
        ''' <summary>
        ''' Ten plain string slots, each filled from the matching NC_WO column or the field of the
        ''' same name in the packed data.
        ''' </summary>
        Private _ncWo0 As String = String.Empty
        Private _ncWo1 As String = String.Empty
        Private _ncWo2 As String = String.Empty
        Private _ncWo3 As String = String.Empty
        Private _ncWo4 As String = String.Empty
        Private _ncWo5 As String = String.Empty
        Private _ncWo6 As String = String.Empty
        Private _ncWo7 As String = String.Empty
        Private _ncWo8 As String = String.Empty
        Private _ncWo9 As String = String.Empty

        Public ReadOnly Property WoType() As String
            Get
                Return _woType
            End Get
        End Property


        Public ReadOnly Property ReferenceNo() As String
            Get
                Return _referenceNo
            End Get
        End Property

        Public ReadOnly Property ClientId() As String
            Get
                Return _clientId
            End Get
        End Property

        Public ReadOnly Property ContactId() As String
            Get
                Return _contactId
            End Get
        End Property

        Public ReadOnly Property ClientName() As String
            Get
                Return _clientName
            End Get
        End Property

        Public ReadOnly Property WoDate() As String
            Get
                Return _woDate
            End Get
        End Property

        Public ReadOnly Property WoTime() As String
            Get
                Return _woTime
            End Get
        End Property

        Public ReadOnly Property WoDueDate() As String
            Get
                Return _woDueDate
            End Get
        End Property

        Public ReadOnly Property WoDueTime() As String
            Get
                Return _woDueTime
            End Get
        End Property

        Public ReadOnly Property LocCode() As String
            Get
                Return _locCode
            End Get
        End Property

        Public ReadOnly Property EquCode() As String
            Get
                Return _equCode
            End Get
        End Property

        Public ReadOnly Property PartNo() As String
            Get
                Return _partNo
            End Get
        End Property

        Public ReadOnly Property SerialNo() As String
            Get
                Return _serialNo
            End Get
        End Property

        Public ReadOnly Property BarCode() As String
            Get
                Return _barCode
            End Get
        End Property

        Public ReadOnly Property EquDesc() As String
            Get
                Return _equDesc
            End Get
        End Property

        Public ReadOnly Property Problem() As String
            Get
                Return _problem
            End Get
        End Property

        Public ReadOnly Property Remedy() As String
            Get
                Return _remedy
            End Get
        End Property

        Public ReadOnly Property WorNotes() As String
            Get
                Return _worNotes
            End Get
        End Property

        Public ReadOnly Property ReceivedBy() As String
            Get
                Return _receivedBy
            End Get
        End Property

        Public ReadOnly Property ProcessBy() As String
            Get
                Return _processBy
            End Get
        End Property

        Public ReadOnly Property ExtDate1() As String
            Get
                Return _extDate1
            End Get
        End Property

        Public ReadOnly Property ExtDate2() As String
            Get
                Return _extDate2
            End Get
        End Property

        Public ReadOnly Property ExtDate3() As String
            Get
                Return _extDate3
            End Get
        End Property

        Public ReadOnly Property ExtDate4() As String
            Get
                Return _extDate4
            End Get
        End Property

        Public ReadOnly Property ExtDate5() As String
            Get
                Return _extDate5
            End Get
        End Property

        Public ReadOnly Property ExtValue1() As String
            Get
                Return _extValue1
            End Get
        End Property

        Public ReadOnly Property ExtValue2() As String
            Get
                Return _extValue2
            End Get
        End Property

        Public ReadOnly Property ExtValue3() As String
            Get
                Return _extValue3
            End Get
        End Property

        Public ReadOnly Property ExtValue4() As String
            Get
                Return _extValue4
            End Get
        End Property

        Public ReadOnly Property ExtValue5() As String
            Get
                Return _extValue5
            End Get
        End Property

        Public ReadOnly Property NcWo0() As String
            Get
                Return _ncWo0
            End Get
        End Property

        Public ReadOnly Property NcWo1() As String
            Get
                Return _ncWo1
            End Get
        End Property

        Public ReadOnly Property NcWo2() As String
            Get
                Return _ncWo2
            End Get
        End Property

        Public ReadOnly Property NcWo3() As String
            Get
                Return _ncWo3
            End Get
        End Property

        Public ReadOnly Property NcWo4() As String
            Get
                Return _ncWo4
            End Get
        End Property

        Public ReadOnly Property NcWo5() As String
            Get
                Return _ncWo5
            End Get
        End Property

        Public ReadOnly Property NcWo6() As String
            Get
                Return _ncWo6
            End Get
        End Property

        Public ReadOnly Property NcWo7() As String
            Get
                Return _ncWo7
            End Get
        End Property

        Public ReadOnly Property NcWo8() As String
            Get
                Return _ncWo8
            End Get
        End Property

        Public ReadOnly Property NcWo9() As String
            Get
                Return _ncWo9
            End Get
        End Property


        ''' <summary>
        ''' The Key 
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            ' The base class uses this value as the object's identity, so two infos with the same
            ' _woType count as the same object.
            Return _woType
        End Function

        ''' <summary>
        ''' The argument is turned into its string form and trimmed, and both sides are trimmed
        ''' before comparing; for example a _woType of "AB " against the argument " AB" returns 0. A
        ''' Nothing argument raises NullReferenceException at ToString. The string relational
        ''' operators follow the project's Option Compare setting.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            'Trasforma il parametro in un tipo gestito
            Dim newID As String = IDObject.ToString()
            Dim newID_Trimmed As String = newID.Trim()

            'Esegue il confronto e restituisce il risultato

            If _woType.Trim < newID_Trimmed Then
                ' Any negative result is always exactly -1, and any positive one +1.
                Return -1

            ElseIf _woType.Trim > newID_Trimmed Then
                Return +1

            Else
                Return 0

            End If

        End Function

        ''' <summary>
        ''' The Key 
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                ' Exposes the key through IInfo. GetWOTPDic keys its dictionary on this value.
                Return _woType
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                ' No lookup text is kept for presets, so every instance returns an empty string
                ' here.
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Una descrizione sintentica
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                ' The same localized text is returned for every preset, whatever its code and
                ' whether or not it was found, so GetDescription gives one result for any
                ' argument.
                Return ResStr("Work Order Preset")
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the shared list, which clears both the cached list and the code dictionary
        ''' for all callers, not just this instance.
        ''' </summary>
        Public Sub InvalidateCache()
            WOTPInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Used by DataPortal_Fetch for each row of the reference-table query.
        ''' </summary>
        Friend Shared Function GetWOTPInfo(ByVal dr As velvatix_RFMSC) As WOTPInfo
            Return New WOTPInfo(dr)
        End Function

        ''' <summary>
        ''' Builds from a reader positioned on a row with the column names read in the reader
        ''' constructor.
        ''' </summary>
        Friend Shared Function GetWOTPInfo(ByVal dr As SafeDataReader) As WOTPInfo
            Return New WOTPInfo(dr)
        End Function

        ''' <summary>
        ''' Creates a placeholder that carries only the code. ContainsCode hands it back when a code
        ''' is not found, so lookups never yield Nothing. Called with no argument, the key is empty
        ''' too.
        ''' </summary>
        Friend Shared Function EmptyWOTPInfo(Optional ByVal pWoType As String = "") As WOTPInfo
            Dim newWOTPInfo As New WOTPInfo
            With newWOTPInfo
                ._woType = pWoType
            End With
            Return newWOTPInfo
        End Function

        Private Sub New(ByVal dr As velvatix_RFMSC)
            ' The key comes from KEY_FIELDS and every other field from PSM_DATA. Each field is
            ' read by passing its field name as a literal string to ClassSchema(Of
            ' WOTP).GetSubData, so these literals must stay in step with the names that schema
            ' knows.
            _woType = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_woType", dr.KEY_FIELDS).TrimEnd()
            ' Trailing spaces are removed once from the whole data string before any field is
            ' read; each extracted segment is then trimmed at the end again.
            Dim data As String = dr.PSM_DATA.TrimEnd()
            _referenceNo = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_referenceNo", data).TrimEnd
            _clientId = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_clientId", data).TrimEnd
            _contactId = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_contactId", data).TrimEnd
            _clientName = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_clientName", data).TrimEnd
            _woDate = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_woDate", data).TrimEnd
            _woTime = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_woTime", data).TrimEnd
            _woDueDate = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_woDueDate", data).TrimEnd
            _woDueTime = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_woDueTime", data).TrimEnd
            _locCode = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_locCode", data).TrimEnd
            _equCode = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_equCode", data).TrimEnd
            _partNo = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_partNo", data).TrimEnd
            _serialNo = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_serialNo", data).TrimEnd
            _barCode = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_barCode", data).TrimEnd
            _equDesc = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_equDesc", data).TrimEnd
            _problem = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_problem", data).TrimEnd
            _remedy = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_remedy", data).TrimEnd
            _worNotes = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_worNotes", data).TrimEnd
            _receivedBy = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_receivedBy", data).TrimEnd
            _processBy = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_processBy", data).TrimEnd
            _extDate1 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extDate1", data).TrimEnd
            _extDate2 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extDate2", data).TrimEnd
            _extDate3 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extDate3", data).TrimEnd
            _extDate4 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extDate4", data).TrimEnd
            _extDate5 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extDate5", data).TrimEnd
            _extValue1 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extValue1", data).TrimEnd
            _extValue2 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extValue2", data).TrimEnd
            _extValue3 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extValue3", data).TrimEnd
            _extValue4 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extValue4", data).TrimEnd
            _extValue5 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_extValue5", data).TrimEnd
            _ncWo0 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo0", data).TrimEnd
            _ncWo1 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo1", data).TrimEnd
            _ncWo2 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo2", data).TrimEnd
            _ncWo3 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo3", data).TrimEnd
            _ncWo4 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo4", data).TrimEnd
            _ncWo5 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo5", data).TrimEnd
            _ncWo6 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo6", data).TrimEnd
            _ncWo7 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo7", data).TrimEnd
            _ncWo8 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo8", data).TrimEnd
            _ncWo9 = velvatix.BO.BusinessRules.ClassSchema(Of WOTP).GetSubData("_ncWo9", data).TrimEnd
        End Sub

        ''' <summary>
        ''' SafeDataReader gives an empty string for a null text column and zero for a null numeric
        ''' one, so a null WO_DATE becomes "0" and a null EXT_VALUE1 becomes "0". Numeric
        ''' conversions are not trimmed because CStr adds no padding.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            _woType = dr.GetString("WO_TYPE").TrimEnd
            _referenceNo = dr.GetString("REFERENCE_NO").TrimEnd
            _clientId = dr.GetString("CLIENT_ID").TrimEnd
            _contactId = dr.GetString("CONTACT_ID").TrimEnd
            _clientName = dr.GetString("CLIENT_NAME").TrimEnd
            _woDate = CStr(dr.GetInt32("WO_DATE"))
            _woTime = dr.GetString("WO_TIME").TrimEnd
            _woDueDate = CStr(dr.GetInt32("WO_DUE_DATE"))
            _woDueTime = dr.GetString("WO_DUE_TIME").TrimEnd
            _locCode = dr.GetString("LOC_CODE").TrimEnd
            _equCode = dr.GetString("EQU_CODE").TrimEnd
            _partNo = dr.GetString("PART_NO").TrimEnd
            _serialNo = dr.GetString("SERIAL_NO").TrimEnd
            _barCode = dr.GetString("BAR_CODE").TrimEnd
            _equDesc = dr.GetString("EQU_DESC").TrimEnd
            _problem = dr.GetString("PROBLEM").TrimEnd
            _remedy = dr.GetString("REMEDY").TrimEnd
            _worNotes = dr.GetString("WOR_NOTES").TrimEnd
            _receivedBy = dr.GetString("RECEIVED_BY").TrimEnd
            _processBy = dr.GetString("PROCESS_BY").TrimEnd
            _extDate1 = CStr(dr.GetInt32("EXT_DATE1"))
            _extDate2 = CStr(dr.GetInt32("EXT_DATE2"))
            _extDate3 = CStr(dr.GetInt32("EXT_DATE3"))
            _extDate4 = CStr(dr.GetInt32("EXT_DATE4"))
            _extDate5 = CStr(dr.GetInt32("EXT_DATE5"))
            _extValue1 = CStr(dr.GetDecimal("EXT_VALUE1"))
            _extValue2 = CStr(dr.GetDecimal("EXT_VALUE2"))
            _extValue3 = CStr(dr.GetDecimal("EXT_VALUE3"))
            _extValue4 = CStr(dr.GetDecimal("EXT_VALUE4"))
            _extValue5 = CStr(dr.GetDecimal("EXT_VALUE5"))
            _ncWo0 = dr.GetString("NC_WO0").TrimEnd
            _ncWo1 = dr.GetString("NC_WO1").TrimEnd
            _ncWo2 = dr.GetString("NC_WO2").TrimEnd
            _ncWo3 = dr.GetString("NC_WO3").TrimEnd
            _ncWo4 = dr.GetString("NC_WO4").TrimEnd
            _ncWo5 = dr.GetString("NC_WO5").TrimEnd
            _ncWo6 = dr.GetString("NC_WO6").TrimEnd
            _ncWo7 = dr.GetString("NC_WO7").TrimEnd
            _ncWo8 = dr.GetString("NC_WO8").TrimEnd
            _ncWo9 = dr.GetString("NC_WO9").TrimEnd
        End Sub

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region


    End Class
#End Region

#Region " WOTPInfoList (Read Only List) "

    ''' <summary>
    ''' WOTPInfoList (Read Only List).
    ''' </summary>
    <Serializable()> _
    Public Class WOTPInfoList
        Inherits ReadOnlyListBase(Of WOTPInfoList, WOTPInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Table discriminator that picks this class's rows out of the shared VELVATIX_TB column in
        ''' the query.
        ''' </summary>
        Private Const _SUNTB As String = "WOP"
        ''' <summary>
        ''' One cached list shared by every caller, valid only for the code held in _DTB.
        ''' </summary>
        Private Shared _list As WOTPInfoList
        ''' <summary>
        ''' Business-entity code the cache was loaded for. It is compared with the current context
        ''' code to decide when to reload, and it is the filter value in the fetch query.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Shared lock object that keeps concurrent fetches from filling lists at the same time.
        ''' </summary>
        Private Shared _lockObj As New Object

        'Temporaneo...
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

            ' Exports every preset whose Code lies from Code_From through Code_To, bounds
            ' included, to an XML file, and returns the number of rows written.
            Dim dt As New DataTable(GetType(WOTP).ToString())
            Dim oa As New Csla.Data.ObjectAdapter()
            Dim CustomerInfo As WOTPInfo
            For Each CustomerInfo In GetWOTPInfoList()
                ' compareFromStr is -1 only when the code sorts before Code_From, and compareToStr
                ' is 1 only when it sorts after Code_To. With bounds "A" and "C", "B" gives 1 and
                ' -1 and is kept, while "D" gives 1 and 1 and is skipped.
                Dim compareFromStr As Integer = If(CustomerInfo.Code < Code_From, -1, 1)
                Dim compareToStr As Integer = If(CustomerInfo.Code > Code_To, 1, -1)
                If (compareFromStr >= 0 AndAlso compareToStr <= 0) Then
                    ' Each selected preset is reloaded as a full WOTP object, keyed by the info's
                    ' ToString text, and ObjectAdapter.Fill appends its public properties to the
                    ' table as one row.
                    oa.Fill(dt, WOTP.GetBO(CustomerInfo.ToString()))
                End If
            Next

            ' Removes the framework state columns so they are not exported.
            ' DataColumnCollection.Remove throws when a name is absent, and the empty Catch then
            ' also skips every removal after the failing one.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            ' Mapping every column as an attribute writes each row as a single XML element
            ' carrying its values as attributes.
            For Each dataColumn As DataColumn In dt.Columns
                dataColumn.ColumnMapping = MappingType.Attribute
            Next

            ' WriteXml creates the file at FileName and replaces any file already there.
            dt.WriteXml(FileName)

            Return dt.Rows.Count
        End Function

        Public Shared Function GetMyReportDataset() As List(Of System.Data.DataTable)
            ' Dropping the cache first makes the report reflect the database at the time of the
            ' call rather than the last cached load.
            InvalidateCache()
            Dim list As List(Of WOTPInfo) = GetWOTPInfoList.ToList

            Dim shredder1 As New ObjectShredder(Of WOTPInfo)
            Dim dt1 As New List(Of DataTable)
            ' The list is passed to ObjectShredder.Shred, and the single resulting table is
            ' returned wrapped in a list.
            dt1.Add(shredder1.Shred(list, Nothing, System.Data.LoadOption.OverwriteChanges))

            Dim dst As List(Of DataTable) = dt1
            Return dst

            'von List(of T) ein Dataset erzeugen
        End Function

        ''' <summary>
        ''' Never returns Nothing: an unknown code yields the empty placeholder carrying pWoType,
        ''' and a known code yields the cached instance.
        ''' </summary>
        Public Shared Function GetWOTPInfo(ByVal pWoType As String) As WOTPInfo
            Dim ChildInfo As WOTPInfo = WOTPInfo.EmptyWOTPInfo(pWoType)
            ContainsCode(pWoType, ChildInfo)
            Return ChildInfo
        End Function

        Public Shared Function GetDescription(ByVal pWoType As String) As String
            ' Because Description does not depend on the preset, this returns the same text for
            ' known and unknown codes.
            Return GetWOTPInfo(pWoType).Description
        End Function

        ''' <summary>
        ''' Reloads when nothing is cached or when the context code differs from _DTB; for example a
        ''' switch from code "A" to "B" triggers a new fetch. The dictionary is cleared so it is
        ''' rebuilt from the new list.
        ''' </summary>
        Public Shared Function GetWOTPInfoList() As WOTPInfoList
            If _list Is Nothing _
            Or _DTB <> velvatixContext.CurrentBECode() Then
                ' _DTB is updated before the fetch because DataPortal_Fetch filters on it.
                _DTB = velvatixContext.CurrentBECode()
                _list = DataPortal.Fetch(Of WOTPInfoList)(New FilterCriteria())
                _wotpDic = Nothing
            End If
            Return _list
        End Function

        ''' <summary>
        ''' The next GetWOTPInfoList or GetWOTPDic call reloads from the database.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _wotpDic = Nothing
        End Sub

        ''' <summary>
        ''' RetInfo is always reassigned: first to an empty placeholder, then to the cached info on
        ''' a hit. The match is exact and uses the dictionary's default comparer; stored codes had
        ''' trailing spaces trimmed, so "AB " does not match "AB". On a miss the function reaches
        ''' its end and returns the default False.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pWoType As String, Optional ByRef RetInfo As WOTPInfo = Nothing) As Boolean
            RetInfo = WOTPInfo.EmptyWOTPInfo(pWoType)
            If GetWOTPDic.ContainsKey(pWoType) Then
                RetInfo = GetWOTPDic.Item(pWoType)
                Return True
            Else
            End If
        End Function

        ''' <summary>
        ''' Validation rule form. It reads the property named in e.PropertyName from Target by late
        ''' binding. An empty or Nothing value passes, and any other value must be a known preset
        ''' code, otherwise a localized NOSUCHITEM message with the item name and the value is set
        ''' on e.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim str As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(str) Then
                Return True
            ElseIf ContainsCode(str, Nothing) Then
                Return True
            Else
                e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("WOTP"), str)
                Return False
            End If
        End Function

#End Region

#Region " Data Access Portal "

        Private Sub New() ' require use of factory method
            ' The data portal builds the list through this constructor, which records the current
            ' context code in the shared _DTB used by the fetch.
            _DTB = velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Carries no properties: the fetch depends only on the shared _DTB. It is marked
        ''' serializable because the data portal passes it along.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
            ' criteria properties
        End Class

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            SyncLock _lockObj

                ' Change events are suppressed and the list is briefly made writable so rows can
                ' be added, then both settings are restored once loading ends.
                Me.RaiseListChangedEvents = False
                Me.IsReadOnly = False

                ' The data context comes from ContextManager and is disposed when the Using block
                ' ends, so the query must be fully read inside it.
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                    ' The query runs lazily, when the For Each below enumerates it, and returns
                    ' only rows for the current business entity and the "WOP" table.
                    Dim q As IQueryable(Of velvatix_RFMSC) = From _WOTP In ctx.DataContext.velvatix_RFMSCs
                                                 Where _WOTP.VELVATIX_DB = _DTB AndAlso _WOTP.VELVATIX_TB = _SUNTB

                    Dim info As WOTPInfo
                    For Each dr As velvatix_RFMSC In q
                        info = WOTPInfo.GetWOTPInfo(dr)
                        Me.Add(info)
                    Next

                End Using

                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True

            End SyncLock
        End Sub

        ''' <summary>
        ''' Code-to-info index over the cached list; it holds the same instances as _list and is
        ''' cleared whenever the list is reloaded.
        ''' </summary>
        Private Shared _wotpDic As Dictionary(Of String, WOTPInfo)

        Private Shared Function GetWOTPDic() As Dictionary(Of String, WOTPInfo)
            ' Rebuilt when missing or when the context code changed. Calling GetWOTPInfoList
            ' inside the loop reloads the list in that case. Dictionary.Add throws
            ' ArgumentException if two loaded rows share the same Code.
            If _wotpDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
                Dim d As New Dictionary(Of String, WOTPInfo)
                For Each item As WOTPInfo In GetWOTPInfoList()
                    d.Add(item.Code, item)
                Next
                _wotpDic = d
            End If
            Return _wotpDic
        End Function

#End Region

    End Class
#End Region

End Namespace
