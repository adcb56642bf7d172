' Holds a read-only view of one real-estate property row (PROInfo) and a shared, cached list of
' such views (PROInfoList) for the current data context code and site. Lookups such as GetPROInfo,
' GetDescription and ContainsCode all read through GetPROInfoList, which reloads the cache when it
' is empty or when CurrentBECode() differs from the code it was loaded for. After each reload,
' every property with a contract number gets its client id and Trans flag copied from CTRInfoList.
' The list type also exports chosen properties to an XML file and builds five report tables for a
' range of property ids.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports System.Data.Linq.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports velvatix.UsrMan
Imports velvatix.BO.Sys
Imports velvatix.Helper.RulesDictionary_Helpers

Namespace RE
<Serializable()> _
Partial Public Class PROInfo
    Inherits ReadOnlyBase(Of PROInfo)
    Implements IComparable, IInfo, IDocLink

    ''' <summary>
    ''' Data access group of the row; DataPortal_Fetch keeps a row only when DAG.CanAccess accepts
    ''' this value.
    ''' </summary>
    Private _dag As String
    Private _propertyId As String
    Private _caption As String
    Private _market As String
    Private _propType As String
    Private _propLocation As String
    Private _isPromote As String
    Private _priceType As String
    ''' <summary>
    ''' Amounts are kept as SmartFloat; each property below exposes either its Float value or its
    ''' Text form.
    ''' </summary>
    Private _price As velvatix.Helper.SmartFloat
    Private _price1 As velvatix.Helper.SmartFloat
    Private _price2 As velvatix.Helper.SmartFloat
    Private _price3 As velvatix.Helper.SmartFloat
    Private _price4 As velvatix.Helper.SmartFloat
    Private _age As String
    Private _status As String
    ''' <summary>
    ''' Dates are kept as SmartDate and exposed only through their Text, so consumers receive
    ''' strings, not date values.
    ''' </summary>
    Private _agRecvDate As velvatix.Helper.SmartDate
    Private _agExprDate As velvatix.Helper.SmartDate
    Private _saleMethod As String
    Private _branch As String
    Private _negotiator As String
    Private _notes As String
    Private _street As String
    Private _townCity As String
    Private _countryState As String
    Private _zipPostcode As String
    Private _longLat As String
    Private _owner As String
    Private _oLegalRep As String
    Private _purchaser As String
    Private _pLegalRep As String
    Private _descriptn As String
    Private _shortDesc As String
    Private _built As String
    Private _plotArea As velvatix.Helper.SmartFloat
    Private _plotAreaUnit As String
    Private _plotAreaText As String
    Private _floorArea As velvatix.Helper.SmartFloat
    Private _floorAreaUnit As String
    Private _floorAreaText As String
    Private _floors As Integer
    Private _bathrooms As Integer
    Private _bedrooms As Integer
    Private _livingArea As Integer
    Private _garages As Integer
    Private _targetClosingDate As velvatix.Helper.SmartDate
    Private _closedBy As String
    Private _contrNo As String
    Private _contrDate As velvatix.Helper.SmartDate
    Private _sellingPrice As velvatix.Helper.SmartFloat
    Private _feesAmt As velvatix.Helper.SmartFloat
    Private _vatRate As velvatix.Helper.SmartFloat
    Private _discount As velvatix.Helper.SmartFloat
    Private _analP0 As String
    Private _analP1 As String
    Private _analP2 As String
    Private _analP3 As String
    Private _analP4 As String
    Private _analP5 As String
    Private _analP6 As String
    Private _analP7 As String
    Private _analP8 As String
    Private _analP9 As String
    Private _extDesc01 As String
    Private _extDesc02 As String
    Private _extDesc03 As String
    Private _extDesc04 As String
    Private _extDesc05 As String
    Private _extDesc06 As String
    Private _extDesc07 As String
    Private _extDesc08 As String
    Private _extDesc09 As String
    Private _extDesc10 As String
    Private _updated As velvatix.Helper.SmartDate
    Private _updatedBy As String
    Private _locked As String

#Region " Business Methods "

    ''' <summary>
    ''' The IInfo members map Code to the property id, LookUp to the location and Description to the
    ''' caption; GetDescription relies on the last of these.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _propertyId
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _propLocation
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _caption
        End Get
    End Property
    Public ReadOnly Property Dag As String
        Get
            Return _dag
        End Get
    End Property
    Public ReadOnly Property PropertyId As String
        Get
            Return _propertyId
        End Get
    End Property
    Public ReadOnly Property Caption As String
        Get
            Return _caption
        End Get
    End Property
    Public ReadOnly Property Market As String
        Get
            Return _market
        End Get
    End Property
    Public ReadOnly Property PropType As String
        Get
            Return _propType
        End Get
    End Property
    Public ReadOnly Property PropLocation As String
        Get
            Return _propLocation
        End Get
    End Property
    Public ReadOnly Property IsPromote As String
        Get
            Return _isPromote
        End Get
    End Property
    Public ReadOnly Property PriceType As String
        Get
            Return _priceType
        End Get
    End Property
    Public ReadOnly Property Price As Decimal
        Get
            Return _price.Float
        End Get
    End Property
    Public ReadOnly Property Price1 As Decimal
        Get
            Return _price1.Float
        End Get
    End Property
    Public ReadOnly Property Price2 As Decimal
        Get
            Return _price2.Float
        End Get
    End Property

    Public ReadOnly Property Price3 As String
        Get
            Return _price3.Float
        End Get
    End Property
    Public ReadOnly Property Price4 As String
        Get
            Return _price4.Float
        End Get
    End Property
    Public ReadOnly Property Age As String
        Get
            Return _age
        End Get
    End Property
    Public ReadOnly Property Status As String
        Get
            Return _status
        End Get
    End Property
    Public ReadOnly Property AgRecvDate As String
        Get
            Return _agRecvDate.Text
        End Get
    End Property
    Public ReadOnly Property AgExprDate As String
        Get
            Return _agExprDate.Text
        End Get
    End Property
    Public ReadOnly Property SaleMethod As String
        Get
            Return _saleMethod
        End Get
    End Property
    Public ReadOnly Property Branch As String
        Get
            Return _branch
        End Get
    End Property
    Public ReadOnly Property Negotiator As String
        Get
            Return _negotiator
        End Get
    End Property
    Public ReadOnly Property Notes As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property Street As String
        Get
            Return _street
        End Get
    End Property
    Public ReadOnly Property TownCity As String
        Get
            Return _townCity
        End Get
    End Property
    Public ReadOnly Property CountryState As String
        Get
            Return _countryState
        End Get
    End Property
    Public ReadOnly Property ZipPostcode As String
        Get
            Return _zipPostcode
        End Get
    End Property
    Public ReadOnly Property LongLat As String
        Get
            Return _longLat
        End Get
    End Property
    Public ReadOnly Property Owner As String
        Get
            Return _owner
        End Get
    End Property
    Public ReadOnly Property OLegalRep As String
        Get
            Return _oLegalRep
        End Get
    End Property
    Public ReadOnly Property Purchaser As String
        Get
            Return _purchaser
        End Get
    End Property
    Public ReadOnly Property PLegalRep As String
        Get
            Return _pLegalRep
        End Get
    End Property
    Public ReadOnly Property Descriptn As String
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property ShortDesc As String
        Get
            Return _shortDesc
        End Get
    End Property
    Public ReadOnly Property Built As String
        Get
            Return _built
        End Get
    End Property
    Public ReadOnly Property PlotArea As Decimal
        Get
            Return _plotArea.Float
        End Get
    End Property
    Public ReadOnly Property PlotAreaUnit As String
        Get
            Return _plotAreaUnit
        End Get
    End Property
    Public ReadOnly Property PlotAreaText As String
        Get
            Return _plotAreaText
        End Get
    End Property
    Public ReadOnly Property FloorArea As Decimal
        Get
            Return _floorArea.Float
        End Get
    End Property
    Public ReadOnly Property FloorAreaUnit As String
        Get
            Return _floorAreaUnit
        End Get
    End Property
    Public ReadOnly Property FloorAreaText As String
        Get
            Return _floorAreaText
        End Get
    End Property
    Public ReadOnly Property Floors As Integer
        Get
            Return _floors
        End Get
    End Property
    Public ReadOnly Property Bathrooms As Integer
        Get
            Return _bathrooms
        End Get
    End Property
    Public ReadOnly Property Bedrooms As Integer
        Get
            Return _bedrooms
        End Get
    End Property
    Public ReadOnly Property LivingArea As Integer
        Get
            Return _livingArea
        End Get
    End Property
    Public ReadOnly Property Garages As Integer
        Get
            Return _garages
        End Get
    End Property
    Public ReadOnly Property TargetClosingDate As String
        Get
            Return _targetClosingDate.Text
        End Get
    End Property
    Public ReadOnly Property ClosedBy As String
        Get
            Return _closedBy
        End Get
    End Property
    Public ReadOnly Property ContrNo As String
        Get
            Return _contrNo
        End Get
    End Property
    Public ReadOnly Property ContrDate As String
        Get
            Return _contrDate.Text
        End Get
    End Property
    Public ReadOnly Property SellingPrice As String
        Get
            Return _sellingPrice.Text
        End Get
    End Property
    Public ReadOnly Property FeesAmt As Decimal
        Get
            Return _feesAmt.Float
        End Get
    End Property
    Public ReadOnly Property VatRate As String
        Get
            Return _vatRate.Text
        End Get
    End Property
    Public ReadOnly Property Discount As Decimal
        Get
            Return _discount.Float
        End Get
    End Property
    Public ReadOnly Property AnalP0 As String
        Get
            Return _analP0
        End Get
    End Property
    Public ReadOnly Property AnalP1 As String
        Get
            Return _analP1
        End Get
    End Property
    Public ReadOnly Property AnalP2 As String
        Get
            Return _analP2
        End Get
    End Property
    Public ReadOnly Property AnalP3 As String
        Get
            Return _analP3
        End Get
    End Property
    Public ReadOnly Property AnalP4 As String
        Get
            Return _analP4
        End Get
    End Property
    Public ReadOnly Property AnalP5 As String
        Get
            Return _analP5
        End Get
    End Property
    Public ReadOnly Property AnalP6 As String
        Get
            Return _analP6
        End Get
    End Property
    Public ReadOnly Property AnalP7 As String
        Get
            Return _analP7
        End Get
    End Property
    Public ReadOnly Property AnalP8 As String
        Get
            Return _analP8
        End Get
    End Property
    Public ReadOnly Property AnalP9 As String
        Get
            Return _analP9
        End Get
    End Property
    Public ReadOnly Property ExtDesc01 As String
        Get
            Return _extDesc01
        End Get
    End Property
    Public ReadOnly Property ExtDesc02 As String
        Get
            Return _extDesc02
        End Get
    End Property
    Public ReadOnly Property ExtDesc03 As String
        Get
            Return _extDesc03
        End Get
    End Property
    Public ReadOnly Property ExtDesc04 As String
        Get
            Return _extDesc04
        End Get
    End Property
    Public ReadOnly Property ExtDesc05 As String
        Get
            Return _extDesc05
        End Get
    End Property
    Public ReadOnly Property ExtDesc06 As String
        Get
            Return _extDesc06
        End Get
    End Property
    Public ReadOnly Property ExtDesc07 As String
        Get
            Return _extDesc07
        End Get
    End Property
    Public ReadOnly Property ExtDesc08 As String
        Get
            Return _extDesc08
        End Get
    End Property
    Public ReadOnly Property ExtDesc09 As String
        Get
            Return _extDesc09
        End Get
    End Property
    Public ReadOnly Property ExtDesc10 As String
        Get
            Return _extDesc10
        End Get
    End Property
    Public ReadOnly Property Updated As String
        Get
            Return _updated.Text
        End Get
    End Property
    Public ReadOnly Property UpdatedBy As String
        Get
            Return _updatedBy
        End Get
    End Property
    Public ReadOnly Property Locked As String
        Get
            Return _locked
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared PROInfoList cache, so calling it on any one instance forces a full reload
    ''' on the next list access.
    ''' </summary>
    Public Sub InvalidateCache()
        PROInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' CSLA uses the property id as this object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _propertyId
    End Function

#End Region

#Region "CTR link, internal"

    ''' <summary>
    ''' Friend so that PROInfoList.GetPROInfoList can fill it after a fetch; it is only set for
    ''' properties whose ContrNo is not empty.
    ''' </summary>
    Friend _clientId As String
    Public ReadOnly Property ClientId As String
        Get
            Return _clientId
        End Get
    End Property

    Friend _clientName As String
    Public ReadOnly Property ClientName As String
        Get
            Return _clientName
        End Get
    End Property

    ''' <summary>
    ''' Copied from the matching contract's Trans during a list reload; stays False when the
    ''' property has no contract number.
    ''' </summary>
    Friend _trans As Boolean
    Public ReadOnly Property Trans As Boolean
        Get
            Return _trans
        End Get
    End Property

#End Region

#Region "Comparable"

    ''' <summary>
    ''' Compares the trimmed property id with the trimmed text of the argument using Visual Basic
    ''' string operators, so "P1 " and " P1" compare equal (result 0). Both the argument and
    ''' _propertyId must be non-Nothing, since ToString and Trim are called on them.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim _str As String = IDObject.ToString()
        Dim _stringTrimmed As String = _str.Trim()

        If _propertyId.Trim() < _stringTrimmed Then
            Return -1
        ElseIf _propertyId.Trim() > _stringTrimmed Then
            Return 1
        End If

        Return 0

    End Function

#End Region

#Region "GoogleMaps"

    ''' <summary>
    ''' Builds a map search URL: coordinates win when present, otherwise the address parts are
    ''' joined as the query.
    ''' </summary>
    Public Function MyGoogleMapUrl() As String
        Dim url As String = "http://maps.google.com/maps?q="
        If Not String.IsNullOrEmpty(_longLat) Then
            ' Coordinates are appended trimmed; a whitespace-only value therefore gives an empty
            ' query.
            url &= _longLat.Trim
        Else
            ' Each non-empty address part has spaces turned into "+" and is followed by ",+"; for
            ' example, street "1 High St" and town "York" give the query "1+High+St,+York,+". With
            ' no parts at all, the URL ends with an empty query.
            Dim sb As New Text.StringBuilder
            sb.Append(url)
            If Not String.IsNullOrEmpty(_street) Then sb.Append(_street.Replace(" ", "+") & ",+")
            If Not String.IsNullOrEmpty(_townCity) Then sb.Append(_townCity.Replace(" ", "+") & ",+")
            If Not String.IsNullOrEmpty(_countryState) Then sb.Append(_countryState.Replace(" ", "+") & ",+")
            If Not String.IsNullOrEmpty(_zipPostcode) Then sb.Append(_zipPostcode.Replace(" ", "+") & ",+")
            url = sb.ToString
        End If

        Return url
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps one velvatix_REM_PROPERTY row; DataPortal_Fetch calls this for every row it loads.
    ''' </summary>
    Friend Shared Function GetPROInfo(ByVal dr As velvatix_REM_PROPERTY) As PROInfo
        Return New PROInfo(dr)
    End Function

    ''' <summary>
    ''' Creates a placeholder with only the id set; its other strings stay Nothing and its counts
    ''' stay zero. Lookups return this placeholder instead of Nothing when no row matches.
    ''' </summary>
    Public Shared Function EmptyPROInfo(Optional ByVal pPropertyId As String = "") As PROInfo
        Dim ret As New PROInfo
        With ret
            ._propertyId = pPropertyId
        End With
        Return ret
    End Function

#End Region

#Region "DocLink"
    ''' <summary>
    ''' Document-link reference is the fixed prefix plus the id, so id "P100" gives "PRO#P100".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("PRO#{0}", _propertyId)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "PRO"
    End Function
#End Region

End Class

''' <summary>
''' Read-only collection of PROInfo objects, kept in a shared cache keyed by the data context code;
''' it also serves as a query worksheet source.
''' </summary>
<Serializable()> _
Public Class PROInfoList
    Inherits ReadOnlyListBase(Of PROInfoList, PROInfo)
    Implements IQueryWorkSheet

#Region " Shared factory methods "

    ''' <summary>
    ''' Carries no values; the fetch always filters on _DTB and MySite() instead.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Const _SUNTB As String = ""
    ''' <summary>
    ''' Data context code that the cached _list was loaded for; GetPROInfoList compares it with
    ''' CurrentBECode() to decide whether to reload.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Loads each full PRO by code, turns it into an XElement and appends it under the root element
    ''' in input order, then saves the file. An empty code sequence produces a file with only the
    ''' root element.
    ''' </summary>
    Public Shared Sub TransferOut(PPRCodes As IEnumerable(Of String), XFileName As String)
        Dim dox As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"))
        dox.Add(<PROs><%= _SUNTB %></PROs>)
        With dox
            For Each _PPR In PPRCodes
                Dim _PRO = PRO.GetPRO(_PPR)
                Dim xelm = _PRO.ToXElement
                .Root.Add(xelm)
            Next
            .Save(XFileName)
        End With
    End Sub

    ''' <summary>
    ''' Returns five tables for property ids between PFrom and PTo, inclusive in the database's
    ''' string ordering. The tables are named PRO, PRF, PRR, PRE and PRI, in that order, and every
    ''' query is restricted to the current data context code and site.
    ''' </summary>
    Public Shared Function GetMyReportDataset(Optional PFrom As String = "0", Optional PTo As String = "zzzzzzzzzzzzzzz") As List(Of DataTable)
        ' An empty upper bound narrows the range to the single id PFrom.
        If String.IsNullOrEmpty(PTo) Then PTo = PFrom
        ' Single quotes are doubled so the values can sit inside SQL string literals; for example,
        ' O'Neil becomes O''Neil.
        PFrom = If(PFrom, String.Empty).Replace("'", "''")
        PTo = If(PTo, String.Empty).Replace("'", "''")
        Dim rl As New List(Of DataTable)
        Dim _qs As String = String.Empty

        ' The XML literal only holds the SQL text; its Value, with the embedded expressions filled
        ' in, becomes the query string.
        _qs = <script>
SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = '<%= CurrentBECode() %>' AND SITE='<%= MySite() %>' AND (PROPERTY_ID BETWEEN '<%= PFrom %>' AND '<%= PTo %>')
                      </script>.Value.Trim
        Dim _PRO = SecureSQLCommander.Extract(_qs, GetType(PRO).ToString, "")
        _PRO.TableName = "PRO"
        rl.Add(_PRO)

        _qs = <script>
SELECT * FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB = '<%= CurrentBECode() %>' AND SITE='<%= MySite() %>' AND (PROPERTY_ID BETWEEN '<%= PFrom %>' AND '<%= PTo %>')
                      </script>.Value.Trim
        Dim _PRF = SecureSQLCommander.Extract(_qs, GetType(PRF).ToString, "")
        _PRF.TableName = "PRF"
        rl.Add(_PRF)

        ' The left outer join keeps rooms that have no matching room type, and their type columns
        ' come back null; the join matches on SITE, ROOM_TYPE and DTB.
        _qs = <script>
SELECT r.*, rt.ROOM_TYPE, rt.LOOKUP, rt.DESCRIPTN, rt.IMG
FROM  velvatix_REM_PROPERTY_ROOMS r LEFT OUTER JOIN velvatix_REM_ROOM_TYPE rt ON r.SITE = rt.SITE AND r.ROOM_TYPE = rt.ROOM_TYPE AND r.DTB = rt.DTB
WHERE r.DTB = '<%= CurrentBECode() %>' AND r.SITE='<%= MySite() %>' AND (PROPERTY_ID BETWEEN '<%= PFrom %>' AND '<%= PTo %>')
</script>.Value.Trim
        Dim _PRR = SecureSQLCommander.Extract(_qs, GetType(PRR).ToString, "")
        _PRR.TableName = "PRR"
        rl.Add(_PRR)

        _qs = <script>
SELECT * FROM velvatix_REM_PROPERTY_EVENT WHERE DTB = '<%= CurrentBECode() %>' AND SITE='<%= MySite() %>' AND (PROPERTY_ID BETWEEN '<%= PFrom %>' AND '<%= PTo %>')
                      </script>.Value.Trim
        Dim _PRE = SecureSQLCommander.Extract(_qs, GetType(PRE).ToString, "")
        _PRE.TableName = "PRE"
        rl.Add(_PRE)

        _qs = <script>
SELECT * FROM velvatix_REM_PROPERTY_IMAGES WHERE DTB = '<%= CurrentBECode() %>' AND SITE='<%= MySite() %>' AND (PROPERTY_ID BETWEEN '<%= PFrom %>' AND '<%= PTo %>')
                      </script>.Value.Trim
        Dim _PRI = SecureSQLCommander.Extract(_qs, GetType(PRI).ToString, "")
        _PRI.TableName = "PRI"
        rl.Add(_PRI)

        Return rl
    End Function
    ''' <summary>
    ''' Runs when the data portal creates the list and records the current data context code as the
    ''' one being loaded.
    ''' </summary>
    Private Sub New()
        _DTB = CurrentBECode()
    End Sub

    ''' <summary>
    ''' Shared cache of the whole list; every caller in the process reads the same instance until it
    ''' is invalidated or the context code changes.
    ''' </summary>
    Private Shared _list As PROInfoList

    ''' <summary>
    ''' Never returns Nothing. For an unknown id it returns the placeholder from EmptyPROInfo, whose
    ''' caption and other fields are unset; ContainsCode replaces crInfo through its ByRef argument.
    ''' </summary>
    Public Shared Function GetPROInfo(ByVal pPropertyId As String) As PROInfo
        Dim crInfo As PROInfo = PROInfo.EmptyPROInfo(pPropertyId)
        ContainsCode(pPropertyId, crInfo)
        Return crInfo
    End Function

    ''' <summary>
    ''' For an unknown id this returns the placeholder's caption, which is Nothing.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pPropertyId As String) As String
        Return GetPROInfo(pPropertyId).Description

    End Function

    ''' <summary>
    ''' Return a list of PROInfo objects within the current data context 
    ''' </summary>
    ''' <returns>PROInfoList object containing list of PROInfo objects</returns>
    Public Shared Function GetPROInfoList() As PROInfoList

        ' Reloads when nothing is cached or the context has changed; for example, switching the
        ' current code from A to B refetches the list for B.
        If _list Is Nothing OrElse _DTB <> CurrentBECode() Then
            _DTB = CurrentBECode()
            _list = DataPortal.Fetch(Of PROInfoList)(New FilterCriteria())
            ' Clears the contract cache first, so the client data copied below comes from fresh
            ' contract data that matches this reload.
            CTRInfoList.InvalidateCache()
            For Each proInfo In _list
                ' Only properties with a contract number look up their contract; the rest keep a
                ' Nothing client id and a False Trans.
                If Not String.IsNullOrEmpty(proInfo.ContrNo) Then
                    Dim ctr = CTRInfoList.GetCTRInfo(proInfo.ContrNo)
                    proInfo._clientId = ctr.ClientId
                    proInfo._trans = ctr.Trans
                End If
            Next
        End If

        Return _list

    End Function

    ''' <summary>
    ''' Force a reload of cached property list on next reference
    ''' </summary>
    Public Shared Sub InvalidateCache()

        ' The next GetPROInfoList call refetches from the database; _DTB is left as it is.
        _list = Nothing

    End Sub

    ''' <summary>
    ''' Scans the cached list linearly using PROInfo.CompareTo, so matching ignores leading and
    ''' trailing spaces. It returns on the first match, which means duplicate ids resolve to the
    ''' first row in fetch order. Through RetInfo it hands back the match, or a fresh placeholder
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPropertyId As String, Optional ByRef RetInfo As PROInfo = Nothing) As Boolean

        Dim _info As PROInfo = PROInfo.EmptyPROInfo(pPropertyId)

        ' Reading GetPROInfoList here can itself trigger a full reload of the cache.
        For Each Info As PROInfo In GetPROInfoList.Where(Function(i) i.CompareTo(pPropertyId) = 0)
            RetInfo = Info
            Return True
        Next
        RetInfo = _info
        Return False

    End Function

    ''' <summary>
    ''' Validation-rule form of the check: it reads the rule's target property by name with late
    ''' binding, then looks that value up.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

        Dim pPropertyId As String = CallByName(Target, e.PropertyName, CallType.Get)
        ' An empty or Nothing value passes this rule; only a non-empty id that is not in the list
        ' fails.
        If String.IsNullOrEmpty(pPropertyId) Then Return True

        If ContainsCode(pPropertyId) Then
            Return True
        Else
            ' The failure message is built from the NOSUCHITEM resource, filled with the localized
            ' PRO label and the id that was not found.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PRO"), pPropertyId)
            Return False
        End If

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Fills the list from the database for _DTB and the current site. Change events are suppressed
    ''' and read-only mode is lifted only while rows are being added.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        ' The context manager is disposed when the Using block ends, including when the query
        ' throws.
        Using ctx = ContextManager(Of REDataContext).GetDataContext
            Dim _query = From _PRO In ctx.DataContext.velvatix_REM_PROPERTies Where _PRO.DTB = _DTB AndAlso _PRO.SITE = MySite()
            For Each _PRO In _query
                Dim info As PROInfo = PROInfo.GetPROInfo(_PRO)
                ' Rows whose access group the current user cannot access are left out of the list.
                If DAG.CanAccess(info.Dag) Then
                    Me.Add(info)
                End If
            Next
        End Using

        ' Restores read-only mode and change events after loading, so callers cannot add items
        ' later.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region "QueryWorkSheet"
    ''' <summary>
    ''' Worksheet hooks return fixed values; CommandOf gives an empty string whatever shortcut is
    ''' passed.
    ''' </summary>
    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return String.Empty
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "PRO"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "PropertyList"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' Returns a fixed array of eight entries, two of which are "|".
        Return {"Examine", "Report", "GoogleMaps", "|", "PropertyEvent", "Transactions", "|", "Document"}
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        ' Name comes from the ToClassSchemaName extension applied to the runtime type.
        Return Me.GetType.ToClassSchemaName
    End Function
    ''' <summary>
    ''' Posts nothing and returns 0 whatever option is passed.
    ''' </summary>
    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        'nothing to unlock
    End Sub

#End Region
End Class
End Namespace
