' Hands out sequence numbers for document references from a numbering profile that has a code, a
' ledger, a format string, a stored next number and an auto-reset flag. Profiles are loaded from a
' SafeDataReader or sliced out of a packed SSRFMSC row. TakeNumber reads the stored number under a
' process-wide lock and can write back the following one. The Detect* methods first look for the
' highest matching reference already in a document table, guess its successor, and write that
' number back into the profile. They fall back to a reset to 1 or to the stored number when no
' reference is found. FormatedNumber, GetPrefix and GetWildCard all expand the same date and
' period tokens in the format, so the prefix they produce agrees.
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper

Namespace LA
    ''' <summary>
    ''' Read-only CSLA object keyed by code and ledger, sortable through CompareTo on the same
    ''' "code:ledger" text that GetIdValue produces.
    ''' </summary>
    <Serializable()> _
    Public Class SNInfo
        Inherits ReadOnlyBase(Of SNInfo)
        Implements Helper.IInfo, IComparable

#Region " Business Methods "

        ''' <summary>
        ''' Database and table keys of the source row; only the SSRFMSC constructor sets them, and
        ''' the other constructors leave them Nothing.
        ''' </summary>
        Private _SUNDB As String
        Private _SUNTB As String
        Private _code As String
        Private _ledger As String
        Private _description As String
        Private _mode As String
        ''' <summary>
        ''' Holds the stored next number; NextNumber exposes its Int value, and the constructors
        ''' fill it from text.
        ''' </summary>
        Private _nextNumber As Helper.SmartInt32
        Private _format As String
        ''' <summary>
        ''' Raw flag text; AutoReset reads it as a boolean.
        ''' </summary>
        Private _autoReset As String

        Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
            Get
                Return _code
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Ledger() As String
            Get
                ' CSLA authorization check; with the second argument True it throws instead of
                ' returning False when reading is not allowed.
                CanReadProperty("Ledger", True)

                Return _ledger
            End Get
        End Property

        ''' <summary>
        ''' The lookup value for IInfo is the ledger, not the code.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
            Get
                Return _ledger
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Mode() As String
            Get
                Return _mode
            End Get
        End Property

        Public ReadOnly Property NextNumber() As Integer
            Get
                Return _nextNumber.Int
            End Get
        End Property

        Public ReadOnly Property Format() As String
            Get
                Return _format
            End Get
        End Property

        Public ReadOnly Property AutoReset() As Boolean
            Get
                ' Only "Y" in any case counts as true. The field must have been loaded, because
                ' calling Equals on Nothing throws.
                Return _autoReset.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

#End Region

#Region " ID Value "

        Protected Overrides Function GetIdValue() As Object

            ' Trims both parts, so code "PO   " with ledger "A" gives "PO:A", the form CompareTo
            ' parses back.
            Return String.Format("{0}:{1}", _code.Trim(), _ledger.Trim())

        End Function

#End Region

#Region " IComparable Members "

        Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
            ' Splits "code:ledger" into the text before the first colon and each run after a
            ' colon. For example, "PO:A" gives "PO" then "A", and "PO:" gives "PO" then "". An ID
            ' with no colon yields one match, so values(1) fails.
            Dim values As MatchCollection = Regex.Matches(ID.ToString(), "(?<=[\:])[^\:]*|^[^\:]*")
            Dim _code As String = values(0).Value.Trim()
            Dim _ldg As String = values(1).Value.Trim()

            ' Orders by trimmed code first and compares ledgers only when the codes are equal,
            ' using VB string comparison operators.
            If Me._code.Trim() < _code Then
                Return -1

            ElseIf Me._code.Trim() > _code Then
                Return 1

            Else
                If Me._ledger.Trim() < _ldg Then
                    Return -1

                ElseIf Me._ledger.Trim() > _ldg Then
                    Return 1

                Else
                    Return 0

                End If

            End If

        End Function

#End Region

#Region " Invalid Cache "

        Public Sub InvalidateCache()
            ' Forwards to SNInfoList's shared cache invalidation; no field of this instance
            ' changes.
            SNInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetEmptySNInfo(ByVal pCode As String, ByVal pLedger As String) As SNInfo

            Return New SNInfo(pCode, pLedger)

        End Function

        Friend Shared Function GetSNInfo(ByVal dr As Csla.Data.SafeDataReader) As SNInfo

            Return New SNInfo(dr)

        End Function

        Friend Shared Function GetSNInfo(ByVal dr As SSRFMSC) As SNInfo

            Return New SNInfo(dr)

        End Function

        ''' <summary>
        ''' Like GetEmptySNInfo, this sets only code and ledger, through an object initializer on
        ''' the parameterless constructor; every other field stays Nothing.
        ''' </summary>
        Friend Shared Function EmptySNInfo(Optional ByVal pCode As String = "", Optional ByVal pLedger As String = "") As SNInfo
            Return New SNInfo() With {._code = pCode, ._ledger = pLedger}
        End Function

#End Region

#Region " Constructors "

        Private Sub New()


        End Sub

        Private Sub New(ByVal pCode As String, ByVal pLedger As String)
            ' require use of factory methods
            Me._code = pCode
            Me._ledger = pLedger
        End Sub

        Private Sub New(ByVal dr As Csla.Data.SafeDataReader)

            ' require use of factory methods
            _code = dr.GetString("SUN_CODE")
            _ledger = dr.GetString("SUN_LDG")
            _description = dr.GetString("SUN_DES")
            _mode = dr.GetString("SUN_MODE")
            ' The reader's string goes straight into the SmartInt32 field, so that type must
            ' accept a string assignment.
            _nextNumber = dr.GetString("SUN_NEXTNUM")
            _format = dr.GetString("SUN_FORMAT")
            _autoReset = dr.GetString("SUN_AUTORESET")

        End Sub

        Private Sub New(ByVal dr As SSRFMSC)

            ' require use of factory methods
            _SUNDB = dr.SUN_DB
            _SUNTB = dr.SUN_TB
            ' The packed layout SN writes (ClassSchema of SN).
            _code = BusinessRules.ClassSchema(Of SN).GetSubData("_code", dr.KEY_FIELDS).TrimEnd
            _ledger = BusinessRules.ClassSchema(Of SN).GetSubData("_ledger", dr.KEY_FIELDS).TrimEnd
            _description = BusinessRules.ClassSchema(Of SN).GetSubData("_description", dr.SUN_DATA).TrimEnd
            ' Code, ledger and description keep any leading spaces (TrimEnd only), while the
            ' remaining fields are trimmed on both sides.
            _mode = BusinessRules.ClassSchema(Of SN).GetSubData("_mode", dr.SUN_DATA).Trim
            _nextNumber.Text = BusinessRules.ClassSchema(Of SN).GetSubData("_nextNumber", dr.SUN_DATA).Trim
            _format = BusinessRules.ClassSchema(Of SN).GetSubData("_format", dr.SUN_DATA).Trim
            _autoReset = BusinessRules.ClassSchema(Of SN).GetSubData("_autoReset", dr.SUN_DATA).Trim

        End Sub

#End Region

        ''' <summary>
        ''' Doubles single quotes so the value can sit inside a single-quoted SQL literal; Nothing
        ''' passes through unchanged.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return Nothing
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Reads the stored number straight from the SSRFMSC profile row rather than from the
        ''' cached _nextNumber. The row is matched on the current BE code, table "SQN", _code in the
        ''' first five key characters and the current context ledger (not _ledger) in the sixth.
        ''' </summary>
        Private Function LastNumber() As Integer

            Dim query As String

            Dim xe As New XElement("Script")
            ' Takes the seven-character slice of SUN_DATA starting at position 32 as the number.
            xe.Add(vbLf & "SELECT SUBSTRING(SUN_DATA, 32, 7) AS NEXT_NUMBER FROM SSRFMSC WHERE (SUN_DB = '")
            xe.Add(SqlText(velvatix.Helper.Context.CurrentBECode))
            xe.Add("') AND (SUN_TB = 'SQN') AND SUBSTRING(KEY_FIELDS, 1, 5) = '")
            xe.Add(SqlText(_code))
            xe.Add("' AND SUBSTRING(KEY_FIELDS, 6, 1) = '")
            xe.Add(SqlText(velvatix.Helper.Context.CurrentLDG))
            xe.Add("'" & vbLf & "                          ")
            ' XElement.Value joins all added text pieces, so the query is the plain concatenation
            ' of the strings above.
            query = xe.Value

            Dim _iNum As Integer = SQLCommander.GetScalarInteger(query, "")
            Return _iNum

        End Function

        ''' <summary>
        ''' Shared by all instances, so only one thread in the process reads and advances any
        ''' profile at a time.
        ''' </summary>
        Private Shared _lockObj As Object = New Object()
        Public Function TakeNumber(Optional DoUpdate As Boolean = True) As String
            ' A profile with no code yields an empty reference without touching the database.
            If String.IsNullOrEmpty(_code) Then Return String.Empty

            SyncLock _lockObj
                Dim lastN As Integer = LastNumber()

                TextLogger.Debug("Current number determined by SN profile: {0}", lastN)


                If DoUpdate Then
                    ' Stores lastN + 1, so the profile always holds the next number to hand out
                    ' while this call returns lastN.
                    UpdateUsedNumber(lastN + 1)

                Else
                    TextLogger.Debug("DoUpdate = false. Last number of SN {0} unchanged", Code)
                End If

                ' Returns the number read before the update. For example, a stored 41 returns 41
                ' formatted and leaves 42 in the profile.
                Return FormatedNumber(lastN)
            End SyncLock
        End Function

        ''' <summary>
        ''' Formats 1 without writing anything to the profile.
        ''' </summary>
        Private Function ResetNumber() As String
            Dim number As Integer = 1
            Return FormatedNumber(number)
        End Function
        Private Function FormatedNumber(ByVal number As Integer) As String
            Try
                ' With no format, the bare number is returned, for example 7 gives "7".
                If String.IsNullOrEmpty(_format) Then
                    Return CStr(number)
                Else
                    TextLogger.Debug("Format sequence number with format string :{0}", _format)
                End If

                Dim format As String
                ' Tokens are swapped for literal text before String.Format runs. Any brace token
                ' left in the string would make String.Format throw.
                format = _format.Replace("{CP}", String.Format("{0:00}", SmartPeriod.CurrentPeriod.Period))

                If format.Contains("{M}") Then
                    format = format.Replace("{M}", String.Format("{0:00}", Today.Month))
                End If

                If format.Contains("{MM}") Then
                    format = format.Replace("{MM}", String.Format("{0:00}", Today.Month))
                End If

                If format.Contains("{MMM}") Then
                    format = format.Replace("{MMM}", String.Format("{0:MMM}", Today))
                End If

                ' {CY} becomes the last two digits of the current period's year, and {Y} below
                ' becomes the last digit of today's four-digit year.
                format = format.Replace("{CY}", SmartPeriod.CurrentPeriod.Year.ToString.Substring(2, 2))

                format = format.Replace("{Y}", Today.Year.ToString.Substring(3, 1))

                format = format.Replace("{YY}", String.Format("{0:00}", Today.Year.ToString.Substring(2, 2)))

                ' Example: format "INV{CP}-{0:00000}" with period 3 and number 42 expands to
                ' "INV03-{0:00000}" and returns "INV03-00042".
                Return String.Format(format, number)

            Catch ex As Exception
                ' Any failure, such as an unknown brace token, falls back to the bare number.
                Return CStr(number)
            End Try
        End Function

        ''' <summary>
        ''' Writes the number only when an SN profile with this code exists. It loads the profile
        ''' for the current context ledger, sets NextNumber as text and saves it through
        ''' SaveLastNumber.
        ''' </summary>
        Private Sub UpdateUsedNumber(ByVal usedNumber As Integer)
            If SN.Exists(_code) Then
                Dim snItem As SN
                If SN.Exists(_code) Then
                    snItem = SN.GetSN(_code, Helper.Context.CurrentLDG)
                Else
                    snItem = SN.NewSN(_code, Helper.Context.CurrentLDG)
                End If

                snItem.NextNumber = CStr(usedNumber)
                snItem.SaveLastNumber()
                TextLogger.Debug("Update used number '{0}'", usedNumber)
            End If
        End Sub

        ''' <summary>
        ''' Builds a SQL Server LIKE pattern from the expanded prefix plus one [0-9] class per digit
        ''' in the format's numeric part. For example, "INV{CP}-{0:00000}" in period 3 gives
        ''' "INV03-[0-9][0-9][0-9][0-9][0-9]".
        ''' </summary>
        Private Function GetWildCard() As String
            Dim prefix As String = GetPrefix()
            ' Counts the digits that directly follow a colon. "{0:00000}" gives 5, while a format
            ' such as "{0:D5}" gives 0, leaving no digit classes.
            Dim sequenceLength As Integer = Regex.Match(_format, "(?<=\:)[0-9]+").Value.Trim().Length
            Dim wildcard As String = "".PadRight(sequenceLength, "X"c).Replace("X", "[0-9]")

            Return prefix + wildcard
        End Function

        ''' <summary>
        ''' Expands the same tokens as FormatedNumber, so the prefix matches what that method writes
        ''' before the number.
        ''' </summary>
        Private Function GetPrefix() As String
            Dim format As String
            format = _format.Replace("{CP}", String.Format("{0:00}", SmartPeriod.CurrentPeriod.Period))

            If format.Contains("{M}") Then
                format = format.Replace("{M}", String.Format("{0:00}", Today.Month))
            End If

            If format.Contains("{MM}") Then
                format = format.Replace("{MM}", String.Format("{0:00}", Today.Month))
            End If

            If format.Contains("{MMM}") Then
                format = format.Replace("{MMM}", String.Format("{0:MMM}", Today))
            End If

            format = format.Replace("{CY}", SmartPeriod.CurrentPeriod.Year.ToString.Substring(2, 2))

            format = format.Replace("{Y}", Today.Year.ToString.Substring(3, 1))

            format = format.Replace("{YY}", String.Format("{0:00}", Today.Year.ToString.Substring(2, 2)))

            ' Greedy match up to the last "{". "INV03-{0:00000}" gives "INV03-", and a format with
            ' no "{" left gives an empty prefix.
            Return Regex.Match(format, ".+(?={)").Value
        End Function

        ''' <summary>
        ''' Returns the digit run after a colon, the same text whose length GetWildCard measures.
        ''' </summary>
        Private Function GetSuffix() As String
            Return Regex.Match(_format, "(?<=\:)[0-9]+").Value.Trim()
        End Function

        ''' <summary>
        ''' When a QD with this code exists, it runs that QD to find the latest used reference. Each
        ''' filter whose FilterFrom is "{P1}" is rewritten in place to "^=" plus the wildcard before
        ''' the SQL is built. Without a QD, it falls back to TakeNumber with the caller's DoUpdate.
        ''' </summary>
        Public Function DetectLatestNumberWithQD(ByVal DoUpdate As Boolean) As String
            If SQLBuilder.QD.Exists(Code) Then
                Dim _qd = SQLBuilder.QD.GetQD(Code)
                TextLogger.Debug("Determine next sequence number by QD: {0}", Code)
                For Each criteria In _qd.Filters
                    If criteria.FilterFrom.Equals("{P1}") Then
                        ' quick filter with prefix and suffix
                        Dim prefix As String = Me.GetWildCard()
                        criteria.FilterFrom = "^=" + prefix
                        TextLogger.Debug("Criteria :{0} = '{1}'", criteria.TreeCode, prefix)
                    End If
                Next

                Dim latestNumber As String = SQLCommander.GetScalarString(_qd.BuildSQL("", ""), "")
                TextLogger.Debug("QD '{0}' return last used number is '{1}'", Code, latestNumber)
                If Not String.IsNullOrEmpty(latestNumber) Then

                    ' The next reference is guessed from the latest stored string itself, not from
                    ' the profile's number.
                    Dim _nextNumberString As String = StrUtilities.GuessNextString(latestNumber)
                    TextLogger.Debug("Next number will be '{0}'", NextNumber)

                    Dim _prefix As String = GetPrefix()
                    ' The numeric part is written back only when the guessed reference still
                    ' starts with the current prefix. The guessed string is returned either way.
                    If _nextNumberString.StartsWith(_prefix) Then
                        Dim _nextNumberInt As Integer = System.Text.RegularExpressions.Regex.Replace(_nextNumberString, "^" & _prefix, String.Empty).ToInteger

                        UpdateUsedNumber(_nextNumberInt)
                    End If

                    Return _nextNumberString
                Else
                    ' With no matching record, auto-reset restarts at 1; otherwise the profile's
                    ' own number is taken.
                    If AutoReset Then
                        TextLogger.Debug("Auto reset sequence number")
                        Return ResetNumber()
                    Else
                        TextLogger.Debug("QD return no record. Next number will be determined by SN profile")
                        Return TakeNumber(DoUpdate)
                    End If
                End If
            Else
                Return TakeNumber(DoUpdate)
            End If
        End Function

        ''' <summary>
        ''' Looks up the sequence code for a movement type, finds the highest movement reference in
        ''' the SMMFMOV table of the current BE that matches the profile's wildcard, and returns its
        ''' guessed successor. "SYSTM" and types without a sequence return an empty string.
        ''' </summary>
        Public Shared Function DetectMovementLatestRef(ByVal MvmntType As String) As String
            Dim _sequence As String = String.Empty
            If String.IsNullOrEmpty(MvmntType) Then Return String.Empty
            If Not MvmntType.Equals("SYSTM") Then
                _sequence = PI.MDInfoList.GetMDinfo(MvmntType).SequenceCode
            End If

            If String.IsNullOrEmpty(_sequence) Then Return String.Empty

            Dim _sn As SNInfo = Nothing

            ' This overload looks the profile up by code alone; the ledger variants below also
            ' pass the current ledger.
            If SNInfoList.ContainsCode(_sequence, _sn) Then
                Dim lastRefStore As String
                Dim LatestRefStore As String

                Dim xeStore As New XElement("Script")
                xeStore.Add(vbLf & "SELECT MAX(MVMNT_REF) FROM SMMFMOV")
                xeStore.Add(velvatix.Helper.Context.CurrentBECode)
                xeStore.Add(" WHERE MVMNT_REF like '")
                xeStore.Add(SqlText(_sn.GetWildCard))
                xeStore.Add("'                                " & vbLf & "                            ")
                LatestRefStore = xeStore.Value.Trim()

                ' The result is the greatest reference matching the pattern, so the number read
                ' back belongs to the current prefix.
                lastRefStore = SQLCommander.GetScalarString(LatestRefStore, "")

                If Not String.IsNullOrEmpty(lastRefStore) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRefStore)
                    ' Removes every occurrence of the prefix, not just the leading one, before
                    ' converting the rest to an integer.
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    ' Stores the number of the reference being returned, unlike TakeNumber, which
                    ' stores one past the number it returns.
                    _sn.UpdateUsedNumber(number)
                    Return nextRef

                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        ' With no existing reference, the profile's number is returned but not
                        ' advanced, because DoUpdate is False.
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Prefers the journal type's TrefSequence and falls back to its SequenceCode; "SYSTM"
        ''' leaves the code empty, which yields an empty string.
        ''' </summary>
        Public Shared Function DetectLedgerLatestRef(ByVal JrnalType As String) As String
            Dim _sequence As String = String.Empty
            If String.IsNullOrEmpty(JrnalType) Then Return String.Empty
            If Not JrnalType.Equals("SYSTM") Then
                Dim jd As JDInfo = JDInfoList.GetJDInfo(JrnalType)
                _sequence = jd.TrefSequence
                If String.IsNullOrEmpty(_sequence) Then _sequence = jd.SequenceCode
            End If


            Return DetectLedgerLatestRefByCode(_sequence)

        End Function

        ''' <summary>
        ''' Same pattern as the movement lookup, but the table name is built from the ledger. Every
        ''' "A" in the ledger becomes "L", so ledger "A" gives "SALFLDG" followed by the BE code.
        ''' </summary>
        Public Shared Function DetectLedgerLatestRefByCode(ByVal _sequence As String) As String

            If String.IsNullOrEmpty(_sequence) Then Return String.Empty
            Dim isGetSn As Boolean
            Dim _sn As SNInfo = Nothing

            isGetSn = SNInfoList.ContainsCode(_sequence, Helper.Context.CurrentLDG, _sn)
            If isGetSn Then

                Dim lastRef As String
                Dim LatestRef As String

                Dim xe As New XElement("Script")
                xe.Add(vbLf & "SELECT MAX(TREFERENCE) FROM SA")
                xe.Add(Helper.Context.CurrentLDG.Replace("A", "L"))
                xe.Add("FLDG")
                xe.Add(velvatix.Helper.Context.CurrentBECode)
                xe.Add(" WHERE TREFERENCE like '")
                xe.Add(SqlText(_sn.GetWildCard))
                xe.Add("'                                " & vbLf & "                            ")
                LatestRef = xe.Value.Trim()
                lastRef = SQLCommander.GetScalarString(LatestRef, "")

                If Not String.IsNullOrEmpty(lastRef) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRef)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty


        End Function

        ''' <summary>
        ''' Same pattern against ORDER_NO in the velvatix_SO_HDR table of the current BE, with the
        ''' sequence taken from the transaction type's SeqCode.
        ''' </summary>
        Public Shared Function DetectSOHLatestRef(ByVal TransType As String) As String
            Dim _sequence As String = String.Empty
            If String.IsNullOrEmpty(TransType) Then Return String.Empty
            If Not TransType.Equals("SYSTM") Then
                _sequence = SO.SDInfoList.GetSDInfo(TransType).SeqCode
            End If

            If String.IsNullOrEmpty(_sequence) Then Return String.Empty

            Dim _sn As SNInfo = Nothing

            If SNInfoList.ContainsCode(_sequence, _sn) Then

                Dim lastRefStore As String
                Dim LatestRefStore As String

                Dim xeStore As New XElement("Script")
                xeStore.Add("SELECT MAX(ORDER_NO) FROM velvatix_SO_HDR")
                xeStore.Add(velvatix.Helper.Context.CurrentBECode)
                xeStore.Add(" WHERE ORDER_NO like '")
                xeStore.Add(SqlText(_sn.GetWildCard))
                xeStore.Add("'")
                LatestRefStore = xeStore.Value.Trim()

                lastRefStore = SQLCommander.GetScalarString(LatestRefStore, "")


                If Not String.IsNullOrEmpty(lastRefStore) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRefStore)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Same as DetectLedgerLatestRef but reads journal definitions from the RE namespace's
        ''' JDInfoList.
        ''' </summary>
        Public Shared Function DetectARJLedgerLatestRef(ByVal JrnalType As String) As String
            Dim _sequence As String = String.Empty
            If String.IsNullOrEmpty(JrnalType) Then Return String.Empty
            If Not JrnalType.Equals("SYSTM") Then
                Dim jd As RE.JDInfo = RE.JDInfoList.GetJDInfo(JrnalType)
                _sequence = jd.TrefSequence
                If String.IsNullOrEmpty(_sequence) Then _sequence = jd.SequenceCode
            End If


            Return DetectARJLedgerLatestRefByCode(_sequence)

        End Function

        ''' <summary>
        ''' Searches TREFERENCE in the velvatix_ARLDG table of the current BE; the profile is
        ''' matched on code and current ledger.
        ''' </summary>
        Public Shared Function DetectARJLedgerLatestRefByCode(ByVal _sequence As String) As String

            If String.IsNullOrEmpty(_sequence) Then Return String.Empty
            Dim isGetSn As Boolean
            Dim _sn As SNInfo = Nothing

            isGetSn = SNInfoList.ContainsCode(_sequence, Helper.Context.CurrentLDG, _sn)
            If isGetSn Then

                Dim lastRef As String
                Dim LatestRef As String

                Dim xe As New XElement("Script")
                xe.Add(vbLf & "SELECT MAX(TREFERENCE) FROM velvatix_ARLDG")
                xe.Add(velvatix.Helper.Context.CurrentBECode)
                xe.Add(" WHERE TREFERENCE like '")
                xe.Add(SqlText(_sn.GetWildCard))
                xe.Add("'                                " & vbLf & "                            ")
                LatestRef = xe.Value.Trim()

                lastRef = SQLCommander.GetScalarString(LatestRef, "")


                If Not String.IsNullOrEmpty(lastRef) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRef)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty

        End Function

        ''' <summary>
        ''' Searches REFERENCE_NO in the velvatix_MS_WO table of the current BE with the same
        ''' next-reference logic.
        ''' </summary>
        Public Shared Function DetectWOLatestRefByCode(ByVal _sequence As String) As String

            If String.IsNullOrEmpty(_sequence) Then Return String.Empty
            Dim isGetSn As Boolean
            Dim _sn As SNInfo = Nothing

            isGetSn = SNInfoList.ContainsCode(_sequence, Helper.Context.CurrentLDG, _sn)
            If isGetSn Then

                Dim lastRef As String
                Dim LatestRef As String

                Dim xe As New XElement("Script")
                xe.Add(vbLf & "SELECT MAX(REFERENCE_NO) FROM velvatix_MS_WO")
                xe.Add(velvatix.Helper.Context.CurrentBECode)
                xe.Add(" WHERE REFERENCE_NO like '")
                xe.Add(SqlText(_sn.GetWildCard))
                xe.Add("'                                " & vbLf & "                            ")
                LatestRef = xe.Value.Trim()

                lastRef = SQLCommander.GetScalarString(LatestRef, "")


                If Not String.IsNullOrEmpty(lastRef) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRef)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty

        End Function

        ''' <summary>
        ''' Searches PR_NO in the velvatix_PR_HDR table of the current BE with the same
        ''' next-reference logic.
        ''' </summary>
        Public Shared Function DetectLatestPrNoByCode(ByVal _sequence As String) As String


            If String.IsNullOrEmpty(_sequence) Then Return String.Empty
            Dim isGetSn As Boolean
            Dim _sn As SNInfo = Nothing

            isGetSn = SNInfoList.ContainsCode(_sequence, Helper.Context.CurrentLDG, _sn)
            If isGetSn Then

                Dim lastRef As String
                Dim LatestRef As String

                Dim xe As New XElement("Script")
                xe.Add(vbLf & "SELECT MAX(PR_NO) FROM velvatix_PR_HDR")
                xe.Add(velvatix.Helper.Context.CurrentBECode)
                xe.Add(" WHERE PR_NO like '")
                xe.Add(SqlText(_sn.GetWildCard))
                xe.Add("'                                " & vbLf & "                            ")
                LatestRef = xe.Value.Trim()

                lastRef = SQLCommander.GetScalarString(LatestRef, "")


                If Not String.IsNullOrEmpty(lastRef) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRef)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty

        End Function
        ''' <summary>
        ''' Searches RFQ_NO in the velvatix_PR_RFQHDR table of the current BE with the same
        ''' next-reference logic.
        ''' </summary>
        Public Shared Function DetectLatestRfqNoByCode(ByVal _sequence As String) As String


            If String.IsNullOrEmpty(_sequence) Then Return String.Empty
            Dim isGetSn As Boolean
            Dim _sn As SNInfo = Nothing

            isGetSn = SNInfoList.ContainsCode(_sequence, Helper.Context.CurrentLDG, _sn)
            If isGetSn Then

                Dim lastRef As String
                Dim LatestRef As String

                Dim xe As New XElement("Script")
                xe.Add(vbLf & "SELECT MAX(RFQ_NO) FROM velvatix_PR_RFQHDR")
                xe.Add(velvatix.Helper.Context.CurrentBECode)
                xe.Add(" WHERE RFQ_NO like '")
                xe.Add(SqlText(_sn.GetWildCard))
                xe.Add("'                                " & vbLf & "                            ")
                LatestRef = xe.Value.Trim()

                lastRef = SQLCommander.GetScalarString(LatestRef, "")


                If Not String.IsNullOrEmpty(lastRef) Then

                    Dim nextRef As String = StrUtilities.GuessNextString(lastRef)
                    Dim number As Integer = nextRef.Replace(_sn.GetPrefix, String.Empty).ToInteger()
                    _sn.UpdateUsedNumber(number)
                    Return nextRef
                Else
                    If (_sn.AutoReset) Then
                        Return _sn.ResetNumber()
                    Else
                        Return _sn.TakeNumber(False)
                    End If

                End If
            End If
            Return String.Empty

        End Function
    End Class
End Namespace
