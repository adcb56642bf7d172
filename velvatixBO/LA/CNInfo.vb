' Caches, per current business entity, a read-only list of currency records (CNInfo) loaded by a
' stored procedure, and answers lookups by code through a dictionary built from that list.
' GetCNInfoList refetches when nothing is cached or the entity code has changed, and GetCNDic
' rebuilds its dictionary whenever the list instance changes, so InvalidateCache only has to drop
' both references. The account lookups take a journal line's currency, pick a daily or period
' converter by the currency's UseDaily flag, and fall back to the currency's own account when the
' converter's account is blank. CNInfo also turns a currency's decimal places into numeric format
' strings, and TransferOut writes a range of full business objects to an XML file.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.PS
Imports velvatix.BO.DataAccess

Namespace LA

    <Serializable()> _
    Public Class CNInfoList
        Inherits ReadOnlyListBase(Of CNInfoList, CNInfo)

#Region " Export / Import "

        Private Shared _DTB As String = String.Empty

#Region " Factory Methods "

        ''' <summary>
        ''' Walks the cached list rather than querying a range, so only codes known to the current
        ''' entity are exported; both bounds are inclusive VB string comparisons, e.g. From "A" To
        ''' "C" takes "B" and "C" but not "CA". Each matching code is reloaded as a full CN object
        ''' and appended as a row by ObjectAdapter; the return value is the number of rows written.
        ''' </summary>
        Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
            Dim dt As New DataTable(GetType(CN).ToString)
            Dim a As New ObjectAdapter
            For Each l As CNInfo In GetCNInfoList()
                If l.Code >= Code_From And l.Code <= Code_To Then
                    a.Fill(dt, CN.GetBO(l.Code))
                End If
            Next
            ' All six removals share one Try, so if one column is absent the exception is
            ' swallowed and the columns listed after it stay in the output.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try
            ' Mapping every column as an attribute makes WriteXml emit one element per row with
            ' the values as attributes instead of child elements.
            For Each c As DataColumn In dt.Columns
                c.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reached through the data portal during fetch; it records the current entity code in the
        ''' shared field once more.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetCNInfoList() As CNInfoList
            ' A reload happens when nothing is cached or the current entity differs from the
            ' cached one; _DTB is set before the fetch because ExecuteFetch passes it to the
            ' stored procedure.
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = Context.velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of CNInfoList)(New FilterCriteria())
                End SyncLock
            End If
            Return _list
        End Function

#End Region

        ''' <summary>
        ''' Never returns Nothing: it starts from a blank info carrying the code, and ContainsCode
        ''' overwrites it through ByRef with the cached entry or with a blank info for the trimmed
        ''' code, e.g. " USD " yields the cached "USD" entry when present.
        ''' </summary>
        Public Shared Function GetCNInfo(Code As String) As CNInfo
            GetCNInfo = CNInfo.EmptyCNInfo(Code)
            ContainsCode(Code, GetCNInfo)

        End Function

#End Region

#Region "Miscellaneous"
        ''' <summary>
        ''' Dropping both references is enough: the next GetCNInfoList refetches, and GetCNDic then
        ''' sees a new list instance and rebuilds.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _cnDic = Nothing
        End Sub

        ''' <summary>
        ''' The code is trimmed at both ends because FetchObject trimmed the keys; matching is
        ''' case-sensitive since the dictionary uses the default comparer. On a miss RetInfo gets a
        ''' blank info, so callers can read its properties without a null check.
        ''' </summary>
        Public Shared Function ContainsCode(code As String, Optional ByRef RetInfo As CNInfo = Nothing) As Boolean
            code = code.Trim
            If CNInfoList.GetCNDic.ContainsKey(code) Then
                RetInfo = CNInfoList.GetCNDic.Item(code)
                Return True
            Else
                RetInfo = CNInfo.EmptyCNInfo(code.TrimEnd)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Validation-rule form: reads the property named in e through late binding and, when the
        ''' code is unknown, sets the broken-rule text from the NOSUCHITEM resource filled with the
        ''' CN label and the offending value.
        ''' </summary>
        Public Shared Function ContainsCode(Target As Object, e As Validation.RuleArgs) As Boolean
            Dim s As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)
            If CNInfoList.ContainsCode(s) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CN"), s)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns an EmptyConverter for a blank code, an unknown code or any exception during
        ''' lookup; otherwise UseDaily chooses DCInfoList keyed by the line's date, else CVInfoList
        ''' keyed by its period, both also given the line's account code.
        ''' </summary>
        Public Shared Function GetConverter(CurrencyCode As String, line As BO.ICurrencyConvertable) As ICurrencyConverter
            Dim CNInfo As CNInfo
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return New EmptyConverter(CurrencyCode)
            End If
            Try
                CNInfo = CNInfo.EmptyCNInfo()
                If CNInfoList.ContainsCode(CurrencyCode, CNInfo) Then
                    If CNInfo.UseDaily Then
                        Return DCInfoList.GetConverter(CurrencyCode, line.SDate, line.AccntCode)
                    Else
                        Return CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New EmptyConverter(CurrencyCode)
        End Function

        ''' <summary>
        ''' Resolution order: a blank or unknown currency gives an empty string; else the
        ''' converter's account is used when it is non-blank after trimming; else the currency's own
        ''' GainAcctReal. LossAcctReal and NetAcctReal below follow the same steps.
        ''' </summary>
        Public Shared Function GainAcctReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            Dim CNInfo As CNInfo = Nothing
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode, CNInfo) Then
                Return String.Empty
            End If
            If CNInfo.UseDaily Then

                retValue = DCInfoList.GetConverter(CurrencyCode, line.SDate, line.AccntCode).GainAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then

                    Return retValue

                End If
            Else
                retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).GainAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then
                    Return retValue
                End If
            End If
            retValue = GetCNInfo(CurrencyCode).GainAcctReal
            Return retValue
        End Function

        ''' <summary>
        ''' Same resolution as GainAcctReal, reading the loss account from the converter and then
        ''' from the currency.
        ''' </summary>
        Public Shared Function LossAcctReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            Dim CNInfo As CNInfo = Nothing
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode, CNInfo) Then
                Return String.Empty
            End If
            If CNInfo.UseDaily Then
                retValue = DCInfoList.GetConverter(CurrencyCode, line.SDate, line.AccntCode).LossAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then
                    Return retValue
                End If
            Else
                retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).LossAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then
                    Return retValue
                End If
            End If
            retValue = GetCNInfo(CurrencyCode).LossAcctReal
            Return retValue
        End Function

        ''' <summary>
        ''' Same resolution as GainAcctReal, reading the net account from the converter and then
        ''' from the currency.
        ''' </summary>
        Public Shared Function NetAcctReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            Dim CNInfo As CNInfo = Nothing
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode, CNInfo) Then
                Return String.Empty
            End If
            If CNInfo.UseDaily Then
                retValue = DCInfoList.GetConverter(CurrencyCode, line.SDate, line.AccntCode).NetAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then
                    Return retValue
                End If
            Else
                retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).NetAcctReal
                If Not String.IsNullOrEmpty(retValue.Trim) Then
                    Return retValue
                End If
            End If
            retValue = GetCNInfo(CurrencyCode).NetAcctReal
            Return retValue
        End Function

        ''' <summary>
        ''' The non-realised lookups ignore UseDaily and always ask the period-based CVInfoList,
        ''' then fall back to the currency's own account.
        ''' </summary>
        Public Shared Function NetAcctNonReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode) Then
                Return String.Empty
            End If


            retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).NetAcctNonReal
            If Not String.IsNullOrEmpty(retValue.Trim) Then
                Return retValue
            End If
            retValue = GetCNInfo(CurrencyCode).NetAcctNonReal
            Return retValue
        End Function

        Public Shared Function GainAcctNonReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode) Then
                Return String.Empty
            End If

            retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).GainAcctNonReal
            If Not String.IsNullOrEmpty(retValue.Trim) Then
                Return retValue
            End If

            retValue = GetCNInfo(CurrencyCode).GainAcctNonReal
            Return retValue
        End Function

        Public Shared Function LossAcctNonReal(line As JLine) As String
            Dim CurrencyCode As String = line.ConvCode
            Dim retValue As String = String.Empty
            If String.IsNullOrEmpty(CurrencyCode) Then
                Return String.Empty
            End If
            If Not CNInfoList.ContainsCode(CurrencyCode) Then
                Return String.Empty
            End If


            retValue = CVInfoList.GetConverter(CurrencyCode, line.SPeriod, line.AccntCode).LossAcctNonReal
            If Not String.IsNullOrEmpty(retValue.Trim) Then
                Return retValue
            End If

            retValue = GetCNInfo(CurrencyCode).LossAcctNonReal
            Return retValue
        End Function

#End Region

#Region "Dataportal"

#Region " Criteria "

        ''' <summary>
        ''' Carries no fields; which entity is fetched comes from the shared _DTB.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria

        End Class

#End Region

#Region "DataPortal_Fetch"

        ''' <summary>
        ''' The list is read-only to callers, so the fetch lifts IsReadOnly and suppresses
        ''' ListChanged events while adding rows, then restores both.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As FilterCriteria)

            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteFetch(cn, criteria)
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

        Private Sub ExecuteFetch(cn As SqlConnection, criteria As FilterCriteria)
            Using cmd As SqlCommand = cn.CreateSQLCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "velvatix_CNs_Select"
                cmd.Parameters.AddWithValue("@SUN_DB", _DTB)
                ' Each row becomes one CNInfo through the reader factory, kept in the order the
                ' procedure returns them.
                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    While dr.Read()
                        Me.Add(CNInfo.GetCNInfo(dr))
                    End While
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "CNInfos"
        ''' <summary>
        ''' Shared by all callers of the current process; replaced on entity change or invalidation.
        ''' </summary>
        Private Shared _list As CNInfoList
        ''' <summary>
        ''' Guards both the refetch in GetCNInfoList and the dictionary build in GetCNDic.
        ''' </summary>
        Private Shared _lockObj As New Object
        Private Shared _cnDic As Dictionary(Of String, CNInfo)
        ''' <summary>
        ''' The list instance _cnDic was built from, compared by reference to detect a refetch.
        ''' </summary>
        Private Shared _dicList As CNInfoList

        Private Shared Function GetCNDic() As Dictionary(Of String, CNInfo)
            ' The dictionary is rebuilt whenever the current list is not the one it was built
            ' from. Dictionary.Add throws if two rows share a code after
            ' trimming, so codes must be unique per entity.
            Dim cnList As CNInfoList = CNInfoList.GetCNInfoList
            SyncLock _lockObj
                If _cnDic Is Nothing OrElse _dicList IsNot cnList Then
                    Dim dic As New Dictionary(Of String, CNInfo)
                    For Each info As CNInfo In cnList
                        dic.Add(info.Code, info)
                    Next
                    _cnDic = dic
                    _dicList = cnList
                End If
                Return _cnDic
            End SyncLock
        End Function

#End Region


    End Class

    ''' <summary>
    ''' Immutable record of one currency, filled only from a data reader row or as a blank
    ''' placeholder from EmptyCNInfo.
    ''' </summary>
    <Serializable()> _
    Public Class CNInfo
        Inherits ReadOnlyBase(Of CNInfo)
        Implements velvatix.Helper.IInfo
        Implements IComparable

#Region " Business Methods "

        Private _code As String = String.Empty
        Public ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _lookup As String = String.Empty
        Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _lookup
            End Get
        End Property

        Private _convName As String = String.Empty
        Public ReadOnly Property ConvName As String
            Get
                Return _convName
            End Get
        End Property

        ''' <summary>
        ''' IInfo description is the conversion name.
        ''' </summary>
        Public ReadOnly Property Description As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _convName
            End Get
        End Property

        ''' <summary>
        ''' Always 0; no status is loaded from the data.
        ''' </summary>
        Public ReadOnly Property Status As Byte
            Get
                Return 0
            End Get
        End Property
        Private _currName As String = String.Empty
        Public ReadOnly Property CurrName As String
            Get
                Return _currName
            End Get
        End Property

        Private _useDaily As String = String.Empty
        ''' <summary>
        ''' True only for "Y" in any case with surrounding spaces ignored; anything else, including
        ''' blank, means period rates are used.
        ''' </summary>
        Public ReadOnly Property UseDaily As Boolean
            Get
                Return _useDaily.ToUpper.Trim = "Y"
            End Get
        End Property

        Private _dayLimit As Integer = 0
        Public ReadOnly Property DayLimit As Integer
            Get
                Return _dayLimit
            End Get
        End Property

        Private _netAcctReal As String = String.Empty
        Public ReadOnly Property NetAcctReal As String
            Get
                ' CSLA authorization check; the True argument makes it throw when reading is
                ' denied instead of returning False.
                CanReadProperty("NetAcctReal", True)
                Return _netAcctReal
            End Get
        End Property

        Private _lossAcctReal As String = String.Empty
        Public ReadOnly Property LossAcctReal As String
            Get
                CanReadProperty("LossAcctReal", True)
                Return _lossAcctReal
            End Get
        End Property

        Private _gainAcctReal As String = String.Empty
        Public ReadOnly Property GainAcctReal As String
            Get
                CanReadProperty("GainAcctReal", True)
                Return _gainAcctReal
            End Get
        End Property

        Private _netAcctNonReal As String = String.Empty
        Public ReadOnly Property NetAcctNonReal As String
            Get
                CanReadProperty("NetAcctNonReal", True)
                Return _netAcctNonReal
            End Get
        End Property

        Private _lossAcctNonReal As String = String.Empty
        Public ReadOnly Property LossAcctNonReal As String
            Get
                CanReadProperty("LossAcctNonReal", True)
                Return _lossAcctNonReal
            End Get
        End Property

        Private _gainAcctNonReal As String = String.Empty
        Public ReadOnly Property GainAcctNonReal As String
            Get
                CanReadProperty("GainAcctNonReal", True)
                Return _gainAcctNonReal
            End Get
        End Property
        Private _paymentAc As String = String.Empty
        Public ReadOnly Property PaymentAc As String
            Get
                CanReadProperty("PaymentAc", True)
                Return _paymentAc
            End Get
        End Property
        Private _debitAc As String = String.Empty
        Public ReadOnly Property DebitAc As String
            Get
                CanReadProperty("DebitAc", True)
                Return _debitAc
            End Get
        End Property

        Private _decPlaces As String = String.Empty
        ''' <summary>
        ''' The column is kept as text and handed to Nz with 2 as its second argument; the Integer
        ''' result comes from VB conversion of what Nz returns.
        ''' </summary>
        Public ReadOnly Property DecPlaces As Integer
            Get
                CanReadProperty("DecPlaces", True)
                Return Nz(_decPlaces, 2)
            End Get
        End Property

        Private _currUnitName As String = String.Empty
        Public ReadOnly Property CurrUnitName As String
            Get
                CanReadProperty("CurrUnitName", True)
                Return _currUnitName
            End Get
        End Property

        Private _currGender As String = String.Empty
        Public ReadOnly Property CurrGender As String
            Get
                CanReadProperty("CurrGender", True)
                Return _currGender
            End Get
        End Property

        ''' <summary>
        ''' The code is the CSLA identity, so two infos with the same code are treated as equal.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _code
        End Function

        ''' <summary>
        ''' Orders by code with VB string operators against ID.ToString, so ID may be a plain code
        ''' string.
        ''' </summary>
        Public Function CompareTo(ID As Object) As Integer Implements IComparable.CompareTo
            If _code < ID.ToString Then
                Return -1
            ElseIf _code > ID.ToString Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Instance method, but it clears the shared cache for every caller.
        ''' </summary>
        Public Sub InvalidateCache()
            CNInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetCNInfo(dr As SafeDataReader) As CNInfo
            Return New CNInfo(dr)
        End Function

        ''' <summary>
        ''' Blank placeholder: only the code is set, text fields stay empty, UseDaily is False and
        ''' DayLimit is 0.
        ''' </summary>
        Friend Shared Function EmptyCNInfo(Optional code As String = "") As CNInfo
            Dim ret As New CNInfo
            ret._code = code
            Return ret
        End Function
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Example: DecPlaces 2 gives "#,##0.00;#,##0.00;-", whose negative section has no minus so
        ''' negatives print unsigned and zero prints "-"; 0 places gives "#,###;#,###;-".
        ''' </summary>
        Public Shared Function getFormatString(pConvCode As String) As String
            Dim decPlaceString As String = CNInfoList.GetCNInfo(pConvCode).DecPlaces
            Dim o As DBInfo = Context.velvatixContext.CurrentBusinessEntity

            getFormatString = "d"
            ' decPlaceString holds the Integer as text; Case 0 and PadLeft rely on VB converting
            ' it back to a number.
            Select Case decPlaceString
                Case 0
                    getFormatString = "#,###;#,###;-"
                Case Else
                    getFormatString = "#,##0." & "".PadLeft(decPlaceString, "0") & ";#,##0." & "".PadLeft(decPlaceString, "0") & ";-"
            End Select
            Return getFormatString
        End Function

        ''' <summary>
        ''' Example: DecPlaces 3 gives "#,##0.000;-#,##0.000;", which keeps the minus on negatives;
        ''' 0 places gives the single section "#,###", for which .NET adds the minus itself.
        ''' </summary>
        Public Shared Function getFormatStringWithSign(pConvCode As String) As String
            Dim decPlaceString As String = CNInfoList.GetCNInfo(pConvCode).DecPlaces
            Dim o As DBInfo = Context.velvatixContext.CurrentBusinessEntity
            Dim tS As String = o.ThousandSeparator
            Dim ds As String = o.DecimalSeparator
            getFormatStringWithSign = "d"
            Select Case decPlaceString
                Case 0
                    getFormatStringWithSign = "#,###"
                Case Else
                    getFormatStringWithSign = "#,##0." & "".PadLeft(decPlaceString, "0") & ";-#,##0." & "".PadLeft(decPlaceString, "0") & ";"
            End Select
            Return getFormatStringWithSign
        End Function
#End Region

#Region " Constructors "

        Private Sub New(dr As SafeDataReader)
            Fetch(dr)
        End Sub

        Private Sub New()
            ' force use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the row's own columns first, then runs FetchChildren.
        ''' </summary>
        Private Sub Fetch(dr As SafeDataReader)

            FetchObject(dr)
            FetchChildren(dr)

        End Sub

        Private Sub FetchObject(dr As SafeDataReader)
            ' Every text column is trimmed, so dictionary keys, UseDaily and account fallbacks
            ' compare without padding.
            _code = dr.GetString("CODE").Trim
            _lookup = dr.GetString("LOOKUP").Trim
            _convName = dr.GetString("CONV_NAME").Trim
            _currName = dr.GetString("CURR_NAME").Trim
            _useDaily = dr.GetString("USE_DAILY").Trim
            _dayLimit = dr.GetInt32("DAY_LIMIT")
            _netAcctReal = dr.GetString("NET_ACCT_REAL").Trim
            _lossAcctReal = dr.GetString("LOSS_ACCT_REAL").Trim
            _gainAcctReal = dr.GetString("GAIN_ACCT_REAL").Trim
            _netAcctNonReal = dr.GetString("NET_ACCT_NON_REAL").Trim
            _lossAcctNonReal = dr.GetString("LOSS_ACCT_NON_REAL").Trim
            _gainAcctNonReal = dr.GetString("GAIN_ACCT_NON_REAL").Trim
            _paymentAc = dr.GetString("PAYMENT_AC").Trim
            _debitAc = dr.GetString("DEBIT_AC").Trim
            _decPlaces = dr.GetString("DEC_PLACES").Trim
            _currUnitName = dr.GetString("CURR_UNIT_NAME").Trim
            _currGender = dr.GetString("CURR_GENDER").Trim
        End Sub

        Private Sub FetchChildren(dr As SafeDataReader)

        End Sub

#End Region

    End Class

End Namespace
