' Loads and caches the settings of the current business unit and offers shared checks that decide
' whether a period or a date is open. GetLDInfo keeps one instance in a shared field keyed by
' velvatixContext.CurrentBECode and fetches again through the CSLA DataPortal when the unit code
' changes or the cache has been cleared. DataPortal_Fetch reads each setting by name out of the
' SUN_DATA text of the first matching SSRFMSCs row. The Friend ContainsValidPeriod and
' ContainsValidDate read those settings together with the current user's group, and their public
' overloads wrap them as validation rules that read the property by name and fill e.Description
' when the value is rejected.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports velvatix.Helper.FA
Imports velvatix.BO.LA
Imports Csla
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.BusinessRules.RuleHelper
Imports System.Linq

Namespace LA
    <Serializable()> _
    Partial Public Class LDInfo
        Inherits BusinessBase(Of LDInfo)

#Region " Business Methods "
        ''' <summary>
        ''' Shared cached instance returned by GetLDInfo; it is valid only together with _sunDB, and
        ''' InvalidateCache sets it to Nothing to force the next fetch.
        ''' </summary>
        Private Shared _ld As LDInfo
        Private SUNTB As String

        Private _currentPeriod As SmartPeriod
        Private _maxPeriod As SmartInt32
        Private _fromPeriod As String
        Private _toPeriod As String
        Private _fromDate As SmartDate
        Private _toDate As SmartDate
        Private _forceJL As String
        Private _jLFormat As String
        Private _forceJS As String
        Private _baseAmountCode As String
        Private _convTolerance As SmartFloat
        Private _consolidateRate As SmartFloat
        Private _balanceBy As String
        Private _balanceByTCode As String
        Private _otherAmountBalancing As String
        Private _discountND As String
        Private _sequenceND As String
        Private _dayBookND As String
        Private _roughMode As String
        Private _taxND As String
        Private _paymentTermND As String
        Private _ratioCode As String
        Private _excludeFinalValue As String
        Private _cdSequence As String
        Public ReadOnly Property CdSequence() As String
            Get
                Return _cdSequence
            End Get
        End Property
        Private _diSequence As String
        Public ReadOnly Property DiSequence() As String
            Get
                Return _diSequence
            End Get
        End Property
        Private _gpSequence As String
        Public ReadOnly Property GpSequence() As String
            Get
                Return _gpSequence
            End Get
        End Property
        Private _gdSequence As String
        Public ReadOnly Property GdSequence() As String
            Get
                Return _gdSequence
            End Get
        End Property


        Public ReadOnly Property RatioCode() As String
            Get
                Return _ratioCode
            End Get
        End Property
        ''' <summary>
        ''' The lookup runs on every read of this property; the result is not stored on the
        ''' instance.
        ''' </summary>
        Public ReadOnly Property RatioInfo() As BO.FA.SRInfo
            Get
                Return BO.FA.SRInfoList.GetSRInfo(_ratioCode)
            End Get
        End Property
        ''' <summary>
        ''' Only an exact upper-case Y counts here and in ForceJL, while the settings read at 431
        ''' and 439 also accept a lower-case y.
        ''' </summary>
        Public ReadOnly Property ExcludeFinalValue() As Boolean
            Get
                Return _excludeFinalValue = "Y"
            End Get
        End Property
        Public ReadOnly Property FromPeriod() As SmartPeriod
            Get
                Return New SmartPeriod(_fromPeriod)
            End Get
        End Property
        Public ReadOnly Property ToPeriod() As SmartPeriod
            Get
                Dim sPeriod As SmartPeriod = SmartPeriod.StringToPeriod(_toPeriod)
                Return sPeriod
            End Get
        End Property
        Public ReadOnly Property FromDate() As DateTime
            Get
                Return _fromDate.Date
            End Get
        End Property
        Public ReadOnly Property ToDate() As DateTime
            Get
                Return _toDate.Date
            End Get
        End Property
        Public ReadOnly Property FromPeriodValue() As String
            Get
                Return New SmartPeriod(_fromPeriod).DBValue
            End Get
        End Property
        Public ReadOnly Property ToPeriodValue() As String
            Get
                Dim sPeriod As SmartPeriod = SmartPeriod.StringToPeriod(_toPeriod)
                Return sPeriod.DBValue
            End Get
        End Property

        Public ReadOnly Property FromDateValue() As String
            Get
                Return _fromDate.DBValueInt
            End Get
        End Property
        Public ReadOnly Property ToDateValue() As String
            Get
                Return _toDate.DBValueInt
            End Get
        End Property

        Public ReadOnly Property ForceJL() As Boolean
            Get
                Return _forceJL = "Y"
            End Get
        End Property

        Public ReadOnly Property JLFormat() As String
            Get
                Return _jLFormat
            End Get
        End Property

        Public ReadOnly Property ForceJS() As String
            Get
                Return _forceJS
            End Get
        End Property

        Public ReadOnly Property BaseAmountCode() As String
            Get
                Return _baseAmountCode
            End Get
        End Property

        Public ReadOnly Property ConvTolerance() As Decimal
            Get
                Return _convTolerance.Float
            End Get
        End Property

        Public ReadOnly Property ConsolidateRate() As Decimal
            Get
                Return _consolidateRate.Float
            End Get
        End Property

        Public ReadOnly Property BalanceBy() As String
            Get
                Return _balanceBy
            End Get
        End Property

        Public ReadOnly Property BalanceByTCode() As String
            Get
                Return _balanceByTCode
            End Get
        End Property

        Public ReadOnly Property NeedBalanceByRF() As Boolean
            Get
                ' True when the upper-cased balance setting matches the pattern RF.
                Return _balanceBy.ToUpper().MatchesRegExp("RF", True)
            End Get
        End Property

        Public ReadOnly Property NeedBalanceByOtherAmt() As Boolean
            Get
                ' The pattern Y|A makes either letter switch on balancing by the other amount.
                Return _otherAmountBalancing.MatchesRegExp("Y|A", True)
            End Get
        End Property
        Public ReadOnly Property DiscountND() As String
            Get
                Return _discountND
            End Get
        End Property
        Public ReadOnly Property SequenceND() As String
            Get
                Return _sequenceND
            End Get
        End Property

        Public ReadOnly Property DayBookND() As String
            Get
                Return _dayBookND
            End Get
        End Property

        Public ReadOnly Property RoughMode() As String
            Get
                Return _roughMode
            End Get
        End Property

        Public ReadOnly Property TaxND() As String
            Get
                Return _taxND
            End Get
        End Property
        Public ReadOnly Property PaymentTermND() As String
            Get
                Return _paymentTermND
            End Get
        End Property

        Private _clientND As String
        Public ReadOnly Property ClientND() As String
            Get
                Return _clientND
            End Get
        End Property

        Private _extendDepnPeriodForRemaingOfTheFirstPeriod As String
        Public ReadOnly Property ExtendDepnPeriodForRemainingOfTheFirstPeriod() As Boolean
            Get

            Return _extendDepnPeriodForRemaingOfTheFirstPeriod.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private _useSystemDateAsAllocPeriod As String
        Public ReadOnly Property UseSystemDateAsAllocPeriod() As Boolean
            Get

            Return _useSystemDateAsAllocPeriod.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            ' The CSLA identity is the unit code and the current period joined by a colon.
            Return String.Format("{0}:{1}", _sunDB, _currentPeriod)
        End Function

        ''' <summary>
        ''' Rejects a period whose number exceeds velvatixContext.MaxNumberOfPeriods, so with a
        ''' maximum of 12 a period numbered 13 fails with PERIOD_TOO_BIG. A period number of 0 is
        ''' accepted without the limit check. Any exception while reading or parsing the value gives
        ''' the fixed text Period is not valid.
        ''' </summary>
        Public Shared Function PeriodValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim sPeriod As SmartPeriod
            Try
                sPeriod = New SmartPeriod
                sPeriod.Text = CallByName(Target, e.PropertyName, CallType.Get)
                If sPeriod.Period = 0 Then Return True
                If sPeriod.Period > velvatixContext.MaxNumberOfPeriods Then
                    e.Description = SatResourceProxy.ResStr("PERIOD_TOO_BIG")
                    Return False
                End If
                Return True
            Catch ex As Exception
                e.Description = "Period is not valid"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Resolves the group of the current user in two steps: the user definition is fetched by
        ''' user code, then the group is looked up by its RoleId.
        ''' </summary>
        Friend Shared Function GetUserGroupInfo() As OGInfo
            Dim userDef As OD
            userDef = OD.GetOD(velvatixContext.CurrentUserCode)
            Return OGInfoList.GetOGInfo(userDef.RoleId)
        End Function

        ''' <summary>
        ''' The order matters: the maximum-period check throws before the override is considered, so
        ''' even a user who may override closing periods cannot pass a period above MaxNumOfPeriod;
        ''' after that the override returns True without a range check.
        ''' </summary>
        Friend Shared Function ContainsValidPeriod(ByVal SPeriod As SmartPeriod) As Boolean
            Dim ld As LDInfo = LDInfo.GetLDInfo()
            If SPeriod.Period > MaxNumOfPeriod() Then Throw New Exception(SatResourceProxy.ResStr("PERIOD_TOO_BIG"))

            ' get group type of this user
            Dim userGroup As OGInfo = GetUserGroupInfo()

            ' firstly check whether user has the right to override closing period
            If userGroup.OverrideClosingPeriod Then
                Return True
            End If

            ' then check whether the selected period
            ' is within the valid range or outside
            If String.IsNullOrEmpty(ld.FromPeriod.Text) Then
                If String.IsNullOrEmpty(ld.ToPeriod.Text) Then
                    Return True
                Else
                    Return SPeriod <= ld.ToPeriod
                End If
            Else
                If String.IsNullOrEmpty(ld.ToPeriod.Text) Then
                    Return SPeriod >= ld.FromPeriod
                Else
                    Return SPeriod >= ld.FromPeriod And SPeriod <= ld.ToPeriod
                End If
            End If

        End Function

        Public Shared Function ContainsValidPeriod(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim sPeriod As New SmartPeriod
            ' Reading and parsing the value happen before the Try, so only errors from the range
            ' check, such as the PERIOD_TOO_BIG exception, are turned into the description.
            sPeriod.Text = CallByName(Target, e.PropertyName, CallType.Get)
            Try
                If ContainsValidPeriod(sPeriod) Then Return True
                ' PERIODNOTOPEN is formatted with the period text so the message can name the
                ' rejected period.
                e.Description = String.Format(SatResourceProxy.ResStr("PERIODNOTOPEN"), sPeriod.Text)
                Return False
            Catch ex As Exception
                e.Description = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as the period check but without a maximum: the override is checked first,
        ''' and empty from or to dates leave that side open. Because everything is inside the Try,
        ''' any failure, including loading the user group or the settings, makes the date count as
        ''' not open instead of raising an error.
        ''' </summary>
        Friend Shared Function ContainsValidDate(ByVal SDate As SmartDate) As Boolean
            Try

                ' If the user may override closing dates, do not check the range.
                If GetUserGroupInfo.OverrideClosingDate Then
                    Return True
                End If

                Dim ldInfoObj As LDInfo = GetLDInfo()

                With ldInfoObj
                    If ._fromDate.IsEmpty Then
                        If ._toDate.IsEmpty Then Return True
                        Return (SDate <= ._toDate)
                    Else
                        If ._toDate.IsEmpty Then Return (SDate >= ._fromDate)
                        Return (SDate >= ._fromDate AndAlso SDate <= ._toDate)
                    End If
                End With
            Catch ex As Exception
                Return False
            End Try

        End Function

        Public Shared Function ContainsValidDate(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            ' The property named in e.PropertyName is read by late binding and parsed into a new
            ' SmartDate before the range check.
            If ContainsValidDate(New SmartDate() With {.Text = CallByName(Target, e.PropertyName, CallType.Get)}) Then Return True
            ' String.Format is called without arguments, so the DATENOTOPEN text is used as it
            ' stands.
            e.Description = String.Format(SatResourceProxy.ResStr("DATENOTOPEN"))
            Return False
        End Function

        Public Shared Function CurrentPeriod() As SmartPeriod
            Return GetLDInfo._currentPeriod
        End Function

        Public Shared Function CurrentPeriod(ByVal DBCode As String) As SmartPeriod
            ' Goes through the uncached GetLDInfo overload, so every call fetches the settings of
            ' the given unit again and leaves the shared cache untouched.
            Return GetLDInfo(DBCode)._currentPeriod
        End Function

        Public Shared Function MaxNumOfPeriod() As Integer
            Dim num As Integer = GetLDInfo()._maxPeriod.Int
            ' A stored maximum that reads as 0 falls back to 12 periods; a stored 13 is returned
            ' unchanged.
            If num = 0 Then
                Return 12
            Else
                Return num
            End If
        End Function

        ''' <summary>
        ''' Unit code the cached _ld belongs to. The cache check compares it with
        ''' velvatixContext.CurrentBECode.
        ''' </summary>
        Private Shared _sunDB As String = String.Empty
        ''' <summary>
        ''' Guards the cache test, fetch and read in GetLDInfo; it is created once in the shared
        ''' constructor.
        ''' </summary>
        Private Shared _lockObj As Object

        Shared Sub New()
            _lockObj = New Object
        End Sub

        ''' <summary>
        ''' Every caller receives the same shared instance for the current unit; when CurrentBECode
        ''' differs from the cached unit code, the cached instance is replaced by a fresh fetch.
        ''' </summary>
        Public Shared Function GetLDInfo() As LDInfo
            Try

                    ' The test, the fetch and the read all run inside the lock, so the cache key
                    ' and data are always seen together.
                    SyncLock _lockObj
                        If _ld Is Nothing OrElse _sunDB <> velvatixContext.CurrentBECode Then
                            ' The data is cleared before the unit code is written, so a failed
                            ' fetch leaves nothing cached and the next call loads again.
                            _ld = Nothing
                            _sunDB = velvatixContext.CurrentBECode
                            _ld = DataPortal.Fetch(Of LDInfo)(New LDInfo.Criteria(_sunDB))
                        End If
                        Return _ld
                    End SyncLock
            Catch ex As Exception
            ' On any failure the error is passed on to the caller; nothing is stored in the cache.
            Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetches a separate instance for the given unit on each call, bypassing the shared cache
        ''' and its lock; the argument is cast to String for the criteria.
        ''' </summary>
        Private Shared Function GetLDInfo(ByVal DBCode As Object) As LDInfo
            Dim tmpLD As LDInfo = DataPortal.Fetch(Of LDInfo)(New LDInfo.Criteria(CType(DBCode, String)))
            Return tmpLD
        End Function

        ''' <summary>
        ''' Only the cached instance is cleared; _sunDB keeps its value, but the Nothing test in
        ''' GetLDInfo still forces a new fetch on the next call.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _ld = Nothing
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Carries the unit code to DataPortal_Fetch; it is marked Serializable so the DataPortal
        ''' can pass it along. The parameterless constructor takes the current unit code from the
        ''' context.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria

            Public _DTB As String = String.Empty
            Public Sub New()
                Me._DTB = velvatixContext.CurrentBECode
            End Sub

            Public Sub New(ByVal DBCode As String)
                Me._DTB = DBCode
            End Sub

        End Class

        ''' <summary>
        ''' Selects rows whose SUN_DB and KEY_FIELDS both equal the criteria unit code and whose
        ''' SUN_TB equals SUNTB, and reads settings from the first of them only. If no row matches,
        ''' no field is assigned.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim result = From _LDR In ctx.DataContext.SSRFMSCs Where _LDR.SUN_DB = Nz(criteria._DTB, _sunDB) AndAlso _LDR.SUN_TB = Me.SUNTB AndAlso _LDR.KEY_FIELDS = Nz(criteria._DTB, _sunDB)

                For Each _LDR In result
                    ' Loading LD Info 
                    Dim sunData As String = _LDR.SUN_DATA.TrimEnd
                    Dim strValue As String

                    strValue = ClassSchema(Of LD).GetSubData("_currentPeriod", sunData).Trim
                    If String.IsNullOrEmpty(strValue) Then
                        ' A blank stored current period is replaced by the text T, so
                        ' _currentPeriod is never left blank after a row is found.
                        Me._currentPeriod.Text = "T"
                    Else
                        Me._currentPeriod.Text = strValue
                    End If
                    ' MaxNumOfPeriod reads this value and treats 0 as 12.
                    Me._maxPeriod.Text = ClassSchema(Of LD).GetSubData("_maxPeriod", sunData).Trim

                    Me._fromPeriod = ClassSchema(Of LD).GetSubData("_fromPeriod", sunData).Trim
                    Me._toPeriod = ClassSchema(Of LD).GetSubData("_toPeriod", sunData).Trim

                    Me._fromDate.Text = ClassSchema(Of LD).GetSubData("_fromDate", sunData).Trim
                    Me._toDate.Text = ClassSchema(Of LD).GetSubData("_toDate", sunData).Trim

                    Me._forceJL = ClassSchema(Of LD).GetSubData("_forceJL", sunData).Trim
                    Me._jLFormat = ClassSchema(Of LD).GetSubData("_jLFormat", sunData).Trim
                    Me._forceJS = ClassSchema(Of LD).GetSubData("_forceJS", sunData).Trim

                    Me._baseAmountCode = ClassSchema(Of LD).GetSubData("_baseAmountCode", sunData).Trim
                    Me._convTolerance.Text = ClassSchema(Of LD).GetSubData("_convTolerance", sunData).Trim
                    ' The stored tolerance is scaled down by 1000 after parsing, so a stored 25
                    ' becomes 0.025.
                    Me._convTolerance.Float = Me._convTolerance.Float / 1000
                    Me._consolidateRate.Text = ClassSchema(Of LD).GetSubData("_consolidateRate", sunData).Trim
                    Me._roughMode = ClassSchema(Of LD).GetSubData("_roughMode", sunData).Trim

                    Me._balanceBy = ClassSchema(Of LD).GetSubData("_balanceBy", sunData).Trim
                    Me._balanceByTCode = ClassSchema(Of LD).GetSubData("_balanceByTCode", sunData).Trim
                    Me._otherAmountBalancing = ClassSchema(Of LD).GetSubData("_otherAmountBalancing", sunData).Trim

                    Me._discountND = ClassSchema(Of LD).GetSubData("_discountND", sunData).Trim
                    Me._sequenceND = ClassSchema(Of LD).GetSubData("_sequenceND", sunData).Trim
                    Me._dayBookND = ClassSchema(Of LD).GetSubData("_dayBookND", sunData).Trim
                    Me._taxND = ClassSchema(Of LD).GetSubData("_taxND", sunData).Trim
                    Me._paymentTermND = ClassSchema(Of LD).GetSubData("_paymentTermND", sunData).Trim
                    Me._ratioCode = ClassSchema(Of LD).GetSubData("_ratioCode", sunData).Trim
                    Me._excludeFinalValue = ClassSchema(Of LD).GetSubData("_excludeFinalValue", sunData).Trim
                    Me._cdSequence = ClassSchema(Of LD).GetSubData("_cdSequence", sunData).Trim
                    Me._diSequence = ClassSchema(Of LD).GetSubData("_diSequence", sunData).Trim
                    Me._gpSequence = ClassSchema(Of LD).GetSubData("_gpSequence", sunData).Trim
                    Me._gdSequence = ClassSchema(Of LD).GetSubData("_gdSequence", sunData).Trim

                    Me._clientND = ClassSchema(Of LD).GetSubData("_clientND", sunData).Trim

                    Me._extendDepnPeriodForRemaingOfTheFirstPeriod = ClassSchema(Of LD).GetSubData("_extendDepnPeriodForRemaingOfTheFirstPeriod", sunData).Trim

                    Me._useSystemDateAsAllocPeriod = ClassSchema(Of LD).GetSubData("_useSystemDateAsAllocPeriod", sunData).Trim
                    ' Leaving after the first row makes that row's values final even if the query
                    ' returns more than one row.
                    Exit For
                Next

            End Using

        End Sub

#End Region

#End Region

    End Class

End Namespace
