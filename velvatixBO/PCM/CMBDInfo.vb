' Loads the cost-management setup from one stored XML record and uses it to build and run the
' budget, EFC, forecast, commitment, VOWD, payment and paid value queries for a WBS item. The
' setup is cached in one shared instance per current business-entity code, and a change of that
' code causes a reload through the data portal. Each value kind has a query id and a sum-field
' name. A private builder cuts that query down to the one aggregate field whose code ends with the
' name. Shared entry points fetch the cached instance, pick the query by QryType, replace the
' parameter token in its filters with the WBS item or its subtree, and then run it as a scalar or
' as a per-WBS dictionary.
Imports velvatix.Helper
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.Reflection
Imports System.Xml.Linq
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.SQLBuilder


Namespace PCM

    <Serializable()> _
Public Class CMBDInfo
        Inherits Csla.ReadOnlyBase(Of CMBDInfo)
        Implements IComparable, IInfo



#Region " Private fields "

        ''' <summary>
        ''' Shared cache of the loaded setup; read and replaced only inside GetCMBDInfo under
        ''' _infoLock, and cleared by InvalidateCache.
        ''' </summary>
        Private Shared _info As CMBDInfo
        ''' <summary>
        ''' Business-entity code that _info was loaded for; DataPortal_Fetch filters on it, so it
        ''' must be set before the fetch runs.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared ReadOnly _infoLock As New Object()

        ''' <summary>
        ''' Each value kind has a query id (the QD field) and a sum-field name (the Sum field), both
        ''' filled from the XML attribute of the same name.
        ''' </summary>
        Private _budgetQD As String
        Private _budgetSum As String
        Private _efcQD As String
        Private _efcSum As String
        Private _forecastQD As String
        Private _forecastSum As String
        Private _commitmentQD As String
        Private _commitmentSum As String
        Private _vowdQD As String
        Private _vowdSum As String
        Private _paymentQD As String
        Private _paymentSum As String
        Private _paidQD As String
        Private _paidSum As String
        ''' <summary>
        ''' Token searched for inside filter FilterFrom text; FillParams and GetSumList use it to
        ''' find the filter that carries the WBS item.
        ''' </summary>
        Private _parameter As String = String.Empty
        Private _bILevel As String = String.Empty

#End Region

#Region " Properties "
        Public ReadOnly Property BudgetQD() As String
            Get
                Return _BudgetQD
            End Get

        End Property
        ''' <summary>
        ''' Loads the budget query and keeps only the first selected field that has an aggregate and
        ''' whose code ends with the leaf of BudgetSum, so the query yields one aggregated column;
        ''' if none matches, the query is left with no selected fields.
        ''' </summary>
        Private Function GetBudgetSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_budgetQD)
            ' The leaf is used unescaped as a regex with "$" appended, so it matches field codes
            ' ending in that text, e.g. leaf "AMOUNT" matches "T.AMOUNT". A Nothing _budgetSum (no
            ' setup loaded) throws here.
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_budgetSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        Public ReadOnly Property BudgetSum() As String
            Get
                Return _BudgetSum
            End Get

        End Property
        Public ReadOnly Property EfcQD() As String
            Get
                Return _efcQD
            End Get

        End Property
        Public ReadOnly Property EfcSum() As String
            Get
                Return _efcSum
            End Get

        End Property


        Public ReadOnly Property ForecastQD() As String
            Get
                Return _forecastQD
            End Get

        End Property

        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the forecast query and ForecastSum.
        ''' </summary>
        Private Function GetForecastSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_forecastQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_forecastSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        Public ReadOnly Property ForecastSum() As String
            Get
                Return _ForecastSum
            End Get

        End Property

        Public ReadOnly Property CommitmentQD() As String
            Get
                Return _commitmentQD
            End Get

        End Property

        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the commitment query and CommitmentSum.
        ''' </summary>
        Private Function GetCommitmentSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_commitmentQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_commitmentSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        Public ReadOnly Property CommitmentSum() As String
            Get
                Return _commitmentSum
            End Get

        End Property

        Public ReadOnly Property VowdQD() As String
            Get
                Return _vowdQD
            End Get

        End Property

        Public ReadOnly Property VowdSum() As String
            Get
                Return _vowdSum
            End Get

        End Property

        Public ReadOnly Property PaymentQD() As String
            Get
                Return _paymentQD
            End Get

        End Property
        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the payment query and PaymentSum.
        ''' </summary>
        Private Function GetPaymentSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_paymentQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_paymentSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        Public ReadOnly Property PaymentSum() As String
            Get
                Return _paymentSum
            End Get

        End Property

        Public ReadOnly Property PaidQD() As String
            Get
                Return _paidQD
            End Get

        End Property

        Public ReadOnly Property PaidSum() As String
            Get
                Return _paidSum
            End Get

        End Property

        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the paid query and PaidSum.
        ''' </summary>
        Private Function GetPaidSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_paidQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_paidSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the VOWD query and VowdSum.
        ''' </summary>
        Private Function GetVOWDSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_vowdQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_vowdSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        ''' <summary>
        ''' Same reduction as GetBudgetSumQD, applied to the EFC query and EfcSum.
        ''' </summary>
        Private Function GetEFCSumQD() As SQLBuilder.QD
            Dim qd As SQLBuilder.QD = SQLBuilder.QD.GetQD(_efcQD)
            Dim f As List(Of velvatix.BO.SQLBuilder.Field) = qd.Selected.Where(Function(s) Not String.IsNullOrEmpty(s.Agregate) AndAlso s.Code.MatchesRegExp(_efcSum.Trim.Leaf & "$", True)).Take(1).ToList
            qd.Selected.Clear()
            If f.Count > 0 Then
                qd.AddSelectedField(f.Item(0))
            End If
            Return qd
        End Function
        ''' <summary>
        ''' Returns the complete configured query for the selector, with all its selected fields and
        ''' the parameter token filled for WBIId; a selector not listed leaves qd as Nothing, which
        ''' FillParams skips, so Nothing is returned.
        ''' </summary>
        Public Shared Function GetQD(ByVal WBIId As String, ByVal selector As QryType) As SQLBuilder.QD
            Dim inf As CMBDInfo = CMBDInfo.GetCMBDInfo
            Dim qd As velvatix.BO.SQLBuilder.QD = Nothing
            Select Case selector
                Case QryType.PaymentValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.PaymentQD)
                Case QryType.BudgetValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.BudgetQD)
                Case QryType.CommitmentValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.CommitmentQD)
                Case QryType.ForecastValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.ForecastQD)
                Case QryType.PaidValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.PaidQD)
                Case QryType.EfcValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.EfcQD)
                Case QryType.VowdValue
                    qd = velvatix.BO.SQLBuilder.QD.GetQD(inf.VowdQD)
            End Select
            FillParams(qd, WBIId)
            Return qd
        End Function
        ''' <summary>
        ''' Dispatches to the per-kind reducer; a selector not listed returns the blank query
        ''' created first, whose empty QdId makes GetValueDic return an empty result.
        ''' </summary>
        Private Function GetSumQD(ByVal selector As QryType) As velvatix.BO.SQLBuilder.QD
            Dim qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.BlankQD("")
            Select Case selector
                Case QryType.BudgetValue
                    qd = GetBudgetSumQD()
                Case QryType.CommitmentValue
                    qd = GetCommitmentSumQD()
                Case QryType.PaymentValue
                    qd = GetPaymentSumQD()
                Case QryType.PaidValue
                    qd = GetPaidSumQD()
                Case QryType.VowdValue
                    qd = GetVOWDSumQD()
                Case QryType.ForecastValue
                    qd = GetForecastSumQD()
                Case QryType.EfcValue
                    qd = GetEfcSumQD()
            End Select
            Return qd
        End Function
        ''' <summary>
        ''' Turns the single-aggregate query into a grouped one: the first filter carrying the
        ''' parameter token is taken out of the filters and added as a second selected field. The
        ''' result then yields two columns, the aggregate at index 0 and the WBS field at index 1,
        ''' which is the layout GetValueDic checks for.
        ''' </summary>
        Private Function GetSumList(ByVal selector As QryType) As velvatix.BO.SQLBuilder.QD
            Dim qd As velvatix.BO.SQLBuilder.QD = GetSumQD(selector)
            Dim lst As List(Of velvatix.BO.SQLBuilder.Field) = qd.Filters.Where(Function(f) f.FilterFrom.Contains(_parameter)).Take(1).ToList
            If lst.Count > 0 Then
                qd.Filters.Remove(lst.Item(0))
                qd.AddSelectedField(lst.Item(0))
            End If
            Return qd
        End Function
        ''' <summary>
        ''' Builds a map from WBS id to value for every WBS the query returns. Any exception is
        ''' logged and the entries collected so far are returned; a duplicate key makes Add throw
        ''' and ends the loop that way.
        ''' </summary>
        Friend Function GetValueDic(ByVal selector As QryType) As Dictionary(Of String, Decimal)
            Dim res As New Dictionary(Of String, Decimal)
            Try
                Dim qd As velvatix.BO.SQLBuilder.QD = GetSumList(selector)
                If String.IsNullOrEmpty(qd.QdId) Then
                    Return res
                End If
                Dim Dt As DataTable = FlexelReporter.QD2Datatable(qd)
                ' Any shape other than exactly two columns is logged as a setup error and yields
                ' an empty map.
                If Dt IsNot Nothing AndAlso Dt.Columns.Count = 2 Then
                    ' When the grouping column is WBS_ID, its values are already ids and are used
                    ' as keys as they stand.
                    If Dt.Columns.Item(1).ColumnName.Equals("WBS_ID", StringComparison.OrdinalIgnoreCase) Then
                        For Each r As DataRow In Dt.Rows
                            Dim key As String = DNz(r(1), String.Empty)
                            ' A null value becomes the string "0", which converts to 0D.
                            Dim val As Decimal = DNz(r(0), CStr(0))
                            res.Add(key, val)
                        Next
                    Else
                        ' Otherwise column 1 holds WBS codes, which are trimmed and mapped to ids
                        ' through the code dictionary; rows whose code is not in it are dropped.
                        Dim infDic As Dictionary(Of String, WBIInfo) = WBIInfoList.GetWBICodeDic
                        For Each r As DataRow In Dt.Rows
                            Dim key As String = DNz(r(1), String.Empty).Trim
                            Dim val As Decimal = DNz(r(0), CStr(0))
                            If infDic.ContainsKey(key) Then
                                Dim wbiId As String = infDic.Item(key).WbsId
                                res.Add(wbiId, val)
                            End If
                        Next
                    End If
                Else
                    TextLogger.Log("Query {0} setup is not correct for Cost Management Module", qd.QdId)
                End If
            Catch ex As Exception
                TextLogger.Log("Error get value dictionary {0}", selector.ToString)
                TextLogger.Log(ex)
            End Try
            Return res
        End Function
        ''' <summary>
        ''' Computes one total for a WBS item: the reduced sum query, with its parameter filter
        ''' filled, is built into SQL and run as a scalar on the query's own connection string. On
        ''' any exception the error is logged and 0 is returned, the default of res.
        ''' </summary>
        Public Shared Function GetValue(ByVal WBIId As String, ByVal selector As QryType) As Decimal
            Dim res As Decimal
            Try
                Dim inf As CMBDInfo = CMBDInfo.GetCMBDInfo
                Dim qd As velvatix.BO.SQLBuilder.QD = inf.GetSumQD(selector)
                FillParams(qd, WBIId)
                Dim SQL As String = qd.BuildSQL("", "")
                res = SQLCommander.GetScalarDecimal(SQL, qd.MyDedicatedConStr)
            Catch ex As Exception
                TextLogger.Log("Error get value dictionary {0}", selector.ToString)
                TextLogger.Log(ex)
            End Try
            Return res
        End Function
        ''' <summary>
        ''' Rewrites, in place, each filter whose FilterFrom contains the parameter token. A WBS_ID
        ''' filter gets the token replaced by WBIId. Any other filter has its whole FilterFrom set
        ''' to "&lt;&lt;" plus the comma-joined WBS codes of the item's children and the item
        ''' itself.
        ''' </summary>
        Private Shared Sub FillParams(ByVal _QD As velvatix.BO.SQLBuilder.QD, ByVal WBIId As String)
            If _QD Is Nothing Then Return
            Dim inf As CMBDInfo = CMBDInfo.GetCMBDInfo
            For Each f As velvatix.BO.SQLBuilder.Field In _QD.Filters
                If f.FilterFrom.Contains(inf.Parameter) Then
                    If f.MyCode.Equals("WBS_ID", StringComparison.OrdinalIgnoreCase) Then
                        f.FilterFrom = f.FilterFrom.Replace(inf.Parameter, WBIId)
                    Else
                        ' Example: children with codes " 1.1", "1.2" and own code "1" give
                        ' FilterFrom "<<1.1,1.2,1". Distinct runs before the own code is added,
                        ' and only child codes are trimmed.
                        Dim ids As List(Of String) = WBIInfoList.GetChildrenOfWBI(WBIId, True).Select(Function(itm) itm.WbsCode.Trim).Distinct.ToList
                        ids.Add(WBI.GetWBI(WBIId).WbsCode)
                        ' Empty codes are dropped. If none remain, the filter keeps its text with
                        ' the token still in it.
                        Dim lst As String() = ids.Where(Function(code) Not String.IsNullOrEmpty(code)).ToArray
                        If lst.Count > 0 Then
                            f.FilterFrom = String.Format("<<{0}", String.Join(",", lst))
                        End If
                    End If
                End If
            Next
        End Sub

        Public ReadOnly Property Parameter() As String
            Get
                Return _parameter
            End Get

        End Property

        ''' <summary>
        ''' Stored as text from the XML and converted on each read.
        ''' </summary>
        Public ReadOnly Property BILevel() As Integer
            Get
                Return _bILevel.ToInteger
            End Get

        End Property

#End Region

#Region " ValueTypes and References Methods "

        ''' <summary>
        ''' Every instance reports the same id, which fits one shared cached setup object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return "CMBDInfo"
        End Function

        ''' <summary>
        ''' Returns 0 for any argument, so all instances compare as equal; IDObject must not be
        ''' Nothing because ToString is called on it.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim ident As String = IDObject.ToString
            Return 0
        End Function

        ''' <summary>
        ''' The IInfo members Code, LookUp and Description all return empty strings for this setup
        ''' object.
        ''' </summary>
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

        ''' <summary>
        ''' Only drops the cached reference; the next GetCMBDInfo call fetches again.
        ''' </summary>
        Public Overloads Shared Sub InvalidateCache()
            _info = Nothing
        End Sub

        Public Overloads Sub InvalidateCache1()
            InvalidateCache()
        End Sub

        ''' <summary>
        ''' Returns the cached setup, fetching it under the lock when none is cached or when the
        ''' current business-entity code differs from _DTB. _DTB is assigned before the fetch
        ''' because DataPortal_Fetch reads it to select the record.
        ''' </summary>
        Public Overloads Shared Function GetCMBDInfo() As CMBDInfo
            SyncLock _infoLock
                If _info Is Nothing OrElse Not _DTB.equals(Context.velvatixContext.CurrentBECode) Then
                    _info = Nothing
                    _DTB = Context.velvatixContext.CurrentBECode
                    _info = Csla.DataPortal.Fetch(Of CMBDInfo)(New Criteria())
                End If

                Return _info
            End SyncLock


        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so instances come only from the data portal via GetCMBDInfo.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Empty criteria; the record is selected by the shared _DTB, not by criteria values.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
        End Class

        ''' <summary>
        ''' Reads at most one setup row (table "BDF", key "BusDefPCM") for _DTB. If there is no row
        ''' or the XML fails to parse, the QD and Sum fields stay Nothing while Parameter and
        ''' BILevel stay empty, and the sum builders later throw inside the logged Try blocks.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim result = From _DEF In ctx.DataContext.velvatix_RFMSCs Where _DEF.VELVATIX_DB = _DTB AndAlso _DEF.VELVATIX_TB = "BDF" AndAlso _DEF.KEY_FIELDS = "BusDefPCM" Take 1
                For Each _recm As velvatix_RFMSC In result
                    ' Trailing null characters are stripped from the stored text before
                    ' XElement.Parse sees it.
                    Dim x As String = _recm.PSM_DATA.TrimEnd(vbNullChar)
                    Try
                        Dim xe As XElement = XElement.Parse(x)
                        ' A missing attribute gives Nothing, which DNz turns into an empty string
                        ' before trimming.
                        _budgetQD = DNz(xe.@_budgetQD, String.Empty).Trim
                        _BudgetSum = DNz(xe.@_budgetSum, String.Empty).Trim
                        _efcQD = DNz(xe.@_efcQD, String.Empty).Trim
                        _efcSum = DNz(xe.@_efcSum, String.Empty).Trim
                        _forecastQD = DNz(xe.@_forecastQD, String.Empty).Trim
                        _forecastSum = DNz(xe.@_forecastSum, String.Empty).Trim
                        _commitmentQD = DNz(xe.@_commitmentQD, String.Empty).Trim
                        _commitmentSum = DNz(xe.@_commitmentSum, String.Empty).Trim
                        _vowdQD = DNz(xe.@_vowdQD, String.Empty).Trim
                        _vowdSum = DNz(xe.@_vowdSum, String.Empty).Trim
                        _paymentQD = DNz(xe.@_paymentQD, String.Empty).Trim
                        _paymentSum = DNz(xe.@_paymentSum, String.Empty).Trim
                        _paidQD = DNz(xe.@_paidQD, String.Empty).Trim
                        _paidSum = DNz(xe.@_paidSum, String.Empty).Trim
                        _parameter = DNz(xe.@_parameter, String.Empty).Trim
                        _bILevel = DNz(xe.@_bILevel, String.Empty).Trim
                    Catch ex As Exception
                        TextLogger.Log(ex)
                    End Try
                Next
            End Using
        End Sub

#End Region

    End Class

End Namespace
